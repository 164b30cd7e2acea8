Imports System.Data.SqlClient

''' <summary>
''' Operacje na tabelach bazy SQL Server.
''' </summary>
Public NotInheritable Class WelnonexSql

    ''' <summary>
    ''' Prawda, gdy w bazie otwartego połączenia jest tabela o tej nazwie.
    ''' </summary>
    Public Shared Function JestTabela(ByVal _nazwa As String, ByVal _conn As SqlConnection) As Boolean
        Dim cmd As New SqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME=@nazwa AND TABLE_TYPE='BASE TABLE'", _conn)
        cmd.Parameters.AddWithValue("@nazwa", _nazwa)
        Return CInt(cmd.ExecuteScalar) > 0
    End Function

    ''' <summary>
    ''' Usuwa tabelę; przy błędzie reaguje wg _obsl i zwraca fałsz.
    ''' </summary>
    Public Shared Function UsunTabele(ByVal _nazwa As String, ByVal _conn As SqlConnection, ByVal _obsl As ObslugaBledu) As Boolean
        Dim cmd As New SqlCommand("DECLARE @s nvarchar(300) SET @s = N'DROP TABLE ' + QUOTENAME(@nazwa) EXEC (@s)", _conn)
        cmd.Parameters.AddWithValue("@nazwa", _nazwa)
        Return WykonajSQL(cmd, _obsl)
    End Function

End Class
