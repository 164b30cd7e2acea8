Imports System.Data.Odbc

''' <summary>
''' Odczyt danych FoxPro przez sterownik ODBC Visual FoxPro do DataTable. Fill otwiera połączenie,
''' jeśli jest zamknięte, i zamyka je po odczycie; wiersze dochodzą przez LoadDataRow (zdarzenia
''' RowChanged Add i Commit dla każdego wiersza, jak przy DataAdapter.Fill).
''' KonwersjaFox: teksty bez spacji, którymi FoxPro dopełnia pola z prawej, a puste daty (sterownik
''' podaje je jako 30.12.1899) jako Null. DodacNrRek: kolumna NrRek z numerem rekordu (od 1,
''' w kolejności odczytu).
''' </summary>
Public Class WelnonexFoxDataAdapter
    Private polecenie As New OdbcCommand

    Public Property KonwersjaFox As Boolean = True
    Public Property DodacNrRek As Boolean = True
    Public Property ObslugaBledu As ObslugaBledu = ObslugaBledu.Standard

    Public Sub New()
    End Sub

    Public Sub New(ByVal _select As String, ByVal _sciezka_fox As String)
        polecenie = New OdbcCommand(_select, New OdbcConnection(FoxConnStr(_sciezka_fox)))
    End Sub

    Public ReadOnly Property SelectCommand() As OdbcCommand
        Get
            Return polecenie
        End Get
    End Property

    Public Property SelectSql() As String
        Get
            Return polecenie.CommandText
        End Get
        Set(ByVal Value As String)
            polecenie.CommandText = Value
        End Set
    End Property

    Public Property Connection() As OdbcConnection
        Get
            Return polecenie.Connection
        End Get
        Set(ByVal Value As OdbcConnection)
            polecenie.Connection = Value
        End Set
    End Property

    Public Property CommandTimeout() As Integer
        Get
            Return polecenie.CommandTimeout
        End Get
        Set(ByVal Value As Integer)
            polecenie.CommandTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Dopisuje do tabeli wiersze zapytania SelectSql (kolumny wg nazw, brakujące dodaje).
    ''' Zwraca liczbę wierszy albo -1 przy błędzie; OperacjaPrzerwanaException z obsługi zdarzeń
    ''' tabeli przechodzi dalej.
    ''' </summary>
    Public Function Fill(ByVal _tabela As DataTable) As Integer
        Dim otworzyc As Boolean = Not ConnOtwarte(Connection)
        If otworzyc AndAlso Not OtworzConn(Connection, ObslugaBledu) Then Return -1
        Dim rd As OdbcDataReader = Nothing
        Try
            rd = polecenie.ExecuteReader
            Dim kol(rd.FieldCount - 1) As Integer
            For i As Integer = 0 To rd.FieldCount - 1
                kol(i) = _tabela.Columns.IndexOf(rd.GetName(i))
                If kol(i) < 0 Then kol(i) = _tabela.Columns.Add(rd.GetName(i), rd.GetFieldType(i)).Ordinal
            Next
            If DodacNrRek AndAlso Not _tabela.Columns.Contains("NrRek") Then
                With _tabela.Columns.Add("NrRek", GetType(Integer))
                    .AutoIncrement = True
                    .AutoIncrementSeed = 1
                End With
            End If
            Dim n As Integer
            Do While rd.Read
                ' Nothing w kolumnie spoza zapytania daje jej wartość domyślną (NrRek - kolejny numer).
                Dim w(_tabela.Columns.Count - 1) As Object
                For i As Integer = 0 To kol.Length - 1
                    w(kol(i)) = konwertuj(rd.GetValue(i))
                Next
                _tabela.LoadDataRow(w, True)
                n += 1
            Loop
            Return n
        Catch ex As OperacjaPrzerwanaException
            Throw
        Catch ex As Exception
            ObsluzBlad(ObslugaBledu, "Brak możliwości pobrania danych FoxPro:|^I+" & SelectSql & "^I-", ex)
            Return -1
        Finally
            If rd IsNot Nothing Then rd.Close()
            If otworzyc Then Connection.Close()
        End Try
    End Function

    Private Function konwertuj(ByVal _wartosc As Object) As Object
        If KonwersjaFox Then
            If TypeOf _wartosc Is String Then Return CStr(_wartosc).TrimEnd
            If TypeOf _wartosc Is Date AndAlso CDate(_wartosc) = #12/30/1899# Then Return DBNull.Value
        End If
        Return _wartosc
    End Function

End Class
