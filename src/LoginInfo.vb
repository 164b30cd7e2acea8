''' <summary>
''' Dane logowania: użytkownik i hasło (pusty użytkownik - logowanie zintegrowane Windows).
''' </summary>
Public Class LoginInfo
    Public Property Uzytkownik As String
    Public Property Haslo As String
End Class
