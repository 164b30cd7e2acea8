''' <summary>
''' Położenie bazy danych SQL Server: serwer i nazwa bazy.
''' </summary>
Public Class BazaSqlInfo
    Public Property Serwer As String
    Public Property Nazwa As String
End Class
