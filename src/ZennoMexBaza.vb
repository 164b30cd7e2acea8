Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Funkcje pomocnicze baz danych: połączenia z SQL Server i z tabelami FoxPro (sterownik ODBC
''' Visual FoxPro), odczyt, zapis i polecenia SQL z obsługą błędów wg ObslugaBledu.
''' </summary>
Partial Public Module ZennoMex

    ''' <summary>
    ''' Łańcuch połączenia z bazą SQL Server (Nothing jak pusty tekst). Pusty użytkownik - logowanie
    ''' zintegrowane Windows.
    ''' </summary>
    Public Function ConnStr(ByVal _serwer As String, ByVal _baza As String, ByVal _uzytkownik As String, ByVal _haslo As String) As String
        Dim b As New SqlConnectionStringBuilder
        b.DataSource = nzS(_serwer)
        b.InitialCatalog = nzS(_baza)
        If _uzytkownik = "" Then
            b.IntegratedSecurity = True
        Else
            b.UserID = _uzytkownik
            b.Password = nzS(_haslo)
        End If
        Return b.ConnectionString
    End Function

    ''' <summary>
    ''' Łańcuch połączenia ODBC z wolnymi tabelami (.dbf) w katalogu _sciezka przez sterownik
    ''' Visual FoxPro; rekordy usunięte są pomijane.
    ''' </summary>
    Public Function FoxConnStr(ByVal _sciezka As String) As String
        Return "Driver={Microsoft Visual FoxPro Driver};SourceType=DBF;SourceDB=" & _sciezka & ";Exclusive=No;Collate=Machine;Deleted=Yes"
    End Function

    ''' <summary>
    ''' Prawda, gdy połączenie istnieje i jest otwarte.
    ''' </summary>
    Public Function ConnOtwarte(ByVal _conn As IDbConnection) As Boolean
        Return _conn IsNot Nothing AndAlso (_conn.State And ConnectionState.Open) = ConnectionState.Open
    End Function

    ''' <summary>
    ''' Otwiera połączenie; przy błędzie reaguje wg _obsl i zwraca fałsz.
    ''' </summary>
    Public Function OtworzConn(ByVal _conn As IDbConnection, ByVal _obsl As ObslugaBledu) As Boolean
        Try
            _conn.Open()
            Return True
        Catch ex As Exception
            ObsluzBlad(_obsl, "Brak możliwości otwarcia połączenia z bazą danych ^+" & _conn.Database & "^-.", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wypełnia tabelę przez adapter. Zwraca liczbę wczytanych wierszy albo -1 przy błędzie.
    ''' </summary>
    Public Function WykonajFill(ByVal _adapter As DbDataAdapter, ByVal _tabela As DataTable, ByVal _obsl As ObslugaBledu) As Integer
        Try
            Return _adapter.Fill(_tabela)
        Catch ex As Exception
            ObsluzBlad(_obsl, "Brak możliwości pobrania danych do tabeli ^+" & _tabela.TableName & "^-.", ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Zapisuje zmiany tabeli przez adapter (DbDataAdapter - samą tabelę, inny IDataAdapter - jej
    ''' DataSet). Zwraca liczbę zapisanych wierszy albo -1 przy błędzie.
    ''' </summary>
    Public Function WykonajUpdate(ByVal _adapter As IDataAdapter, ByVal _tabela As DataTable, Optional ByVal _obsl As ObslugaBledu = ObslugaBledu.Standard) As Integer
        Try
            If TypeOf _adapter Is DbDataAdapter Then Return CType(_adapter, DbDataAdapter).Update(_tabela)
            Return _adapter.Update(_tabela.DataSet)
        Catch ex As Exception
            ObsluzBlad(_obsl, "Brak możliwości zapisania zmian w tabeli ^+" & _tabela.TableName & "^-.", ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Ładuje zmiany tabeli do bazy danych przez adapter. Prawda, gdy zapis się udał.
    ''' </summary>
    Public Function LadujTabele(ByVal _tabela As DataTable, ByVal _adapter As IDataAdapter, ByVal _obsl As ObslugaBledu) As Boolean
        Return WykonajUpdate(_adapter, _tabela, _obsl) >= 0
    End Function

    ''' <summary>
    ''' Wykonuje polecenie SQL na otwartym połączeniu; _czas - limit czasu w sekundach.
    ''' </summary>
    Public Function WykonajSQL(ByVal _sql As String, ByVal _conn As IDbConnection, ByVal _obsl As ObslugaBledu, Optional ByVal _czas As Integer = 30) As Boolean
        Dim cmd As IDbCommand = _conn.CreateCommand
        cmd.CommandText = _sql
        cmd.CommandTimeout = _czas
        Return WykonajSQL(cmd, _obsl)
    End Function

    ''' <summary>
    ''' Wykonuje polecenie; przy błędzie reaguje wg _obsl i zwraca fałsz.
    ''' </summary>
    Public Function WykonajSQL(ByVal _polecenie As IDbCommand, Optional ByVal _obsl As ObslugaBledu = ObslugaBledu.Standard) As Boolean
        Try
            _polecenie.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ObsluzBlad(_obsl, "Błąd wykonania polecenia:|^I+" & _polecenie.CommandText & "^I-", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prawda, gdy wśród tabel otwartego połączenia FoxPro jest tabela o tej nazwie (bez .dbf,
    ''' wielkość liter bez znaczenia).
    ''' </summary>
    Public Function JestTabelaFox(ByVal _nazwa As String, ByVal _conn As DbConnection) As Boolean
        Try
            For Each w As DataRow In _conn.GetSchema("Tables").Rows
                If String.Compare(CStr(w("TABLE_NAME")), _nazwa, True) = 0 Then Return True
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

End Module
