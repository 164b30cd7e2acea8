Imports System.Data.Common

''' <summary>
''' Operacje na danych FoxPro.
''' </summary>
Public NotInheritable Class WelnonexDataLib

    ''' <summary>
    ''' To samo co ZennoMex.JestTabelaFox.
    ''' </summary>
    Public Shared Function JestTabelaFox(ByVal _nazwa As String, ByVal _conn As DbConnection) As Boolean
        Return ZennoMex.JestTabelaFox(_nazwa, _conn)
    End Function

End Class
