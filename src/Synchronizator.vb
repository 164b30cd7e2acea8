' Copies FoxPro tables, read over ODBC, into SQL Server tables and back, and keeps bookkeeping of
' each copy per module and period in the SQL table Synchronizacja. Every bookkeeping method first
' calls pob_dane_synchro, which reloads the shared dt_sync and da_sync pair. PoczSynchro writes a
' lock (Kto, Komputer, PoczSynchro), KoniecSynchro clears it and stamps Wykonano, and StanSynchro
' and PotwImport compare Wykonano with the .dbf file's last write time. KopiujTabeleFox does the
' copy in four progress phases and raises events between them so callers can reshape rows in
' memory. SynchroFOX, the FK methods and the Kontrahenci and MPK methods chain these pieces with
' their own row handlers, and Modul must be set before any bookkeeping call.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports Welnonex.ZennoMex

''' <summary>
''' One instance holds one SQL connection and one FoxPro ODBC connection for its lifetime. The
''' synchronisation methods share dt_sync, da_sync, r and the progress counters, so calls on the
''' same instance work through the same state.
''' </summary>
Public Class Synchronizator
#Region " Zmienne prywatne "
    ''' <summary>
    ''' Connection settings, kept as given. sciezka_fox is the FoxPro directory and also the base of
    ''' the .dbf path whose write time is compared with Wykonano.
    ''' </summary>
    Private serwer, baza, uzyt, haslo, sciezka_fox As String
    Private rok_ As Integer
    Private modul_ As String
    ''' <summary>
    ''' Created in _new but opened only on demand by otworz_sql and otworz_fox; SynchrObrotyFkDoMs
    ''' closes both at its end.
    ''' </summary>
    Private conn_sql As SqlConnection
    Private conn_fox As OdbcConnection
    ''' <summary>
    ''' Rows handled by the last Fill or Update of a copy. After KopiujTabeleFox it holds the count
    ''' written to the target, which the summary text reports for every phase.
    ''' </summary>
    Private lrek As Integer
    ''' <summary>
    ''' Accumulated elapsed time in milliseconds, built from Environment.TickCount differences;
    ''' Stoper exposes it in seconds, so 2500 reads as 2.5.
    ''' </summary>
    Private stoper_ As Long
    Private obsluga_bledow As ObslugaBledu = ObslugaBledu.Standard
    ''' <summary>
    ''' Error text set just before a step that can fail, so it describes the step that failed; read
    ''' through KomunikatBledu.
    ''' </summary>
    Private komunikat As String
    Private pokazac_mon As Boolean
    ''' <summary>
    ''' Fraction of the record count between progress updates; the default 0.01 set in _new moves
    ''' the bar once per 1% of the rows.
    ''' </summary>
    Private skok_zapisu As Single
    Private konwersja_fox As Boolean
    ''' <summary>
    ''' Optional full Fox SELECT used instead of SELECT * when KopiujTabeleFox reads; the record
    ''' count used for progress still counts the whole table.
    ''' </summary>
    Private fox_sql As String
    Private sciezka_firma_na_serwerze As String
#End Region

#Region " Zmienne związane z synchronizacjami "
    ''' <summary>
    ''' Holds the Synchronizacja rows for the current module and period, refilled by every
    ''' pob_dane_synchro call; callers work on Rows(0).
    ''' </summary>
    Private dt_sync As New DataTable
    ''' <summary>
    ''' Rebuilt on each pob_dane_synchro; the command builder attached to it gives WykonajUpdate and
    ''' LadujTabele the commands that write dt_sync edits back.
    ''' </summary>
    Private da_sync As SqlDataAdapter
    Private cb_sync As SqlCommandBuilder
    ''' <summary>
    ''' Current Synchronizacja row, shared across methods and reassigned by each method that reads
    ''' dt_sync.
    ''' </summary>
    Private r As DataRow
    ''' <summary>
    ''' Declared WithEvents so that sql_adp_RowUpdating counts rows while KopiujTabeleFox writes to
    ''' SQL. KopiujTabeleDoFox declares a local adapter of the same name, whose events no handler
    ''' here receives.
    ''' </summary>
    Private WithEvents sql_adp As SqlDataAdapter
    ''' <summary>
    ''' Row counter shared by the read and write progress handlers; reset to 0 before each Fill and
    ''' each Update.
    ''' </summary>
    Private ile As Integer
    ''' <summary>
    ''' Rows per progress step, kept at 1 or more; for example 5000 rows times 0.01 gives 50.
    ''' </summary>
    Private skok_odczytu_zapisu As Integer
    ''' <summary>
    ''' Number of phase steps KopiujTabeleFox adds to its outer bar: after reading, after processing
    ''' in memory, after clearing the target and after writing.
    ''' </summary>
    Private Const KopiujTabeleFox_LiczbaFaz As Integer = 4
    ''' <summary>
    ''' Cleared when the user picks Ignore in przetworz_obroty. From then on bad a3 values are set
    ''' to 0 without a question for the rest of this object's life.
    ''' </summary>
    Private pytac_o_bledy As Boolean = True
#End Region

#Region " Constructors and so on "
    Public Sub New(ByVal serwer_ As String, ByVal baza_ As String, ByVal uzyt_ As String, ByVal haslo_ As String, ByVal sciezka_fox_ As String)
        _new(serwer_, baza_, uzyt_, haslo_, sciezka_fox_)
    End Sub

    ''' <summary>
    ''' obsluga_bledow is set before _new runs; the first constructor leaves the field at
    ''' ObslugaBledu.Standard.
    ''' </summary>
    Public Sub New(ByVal serwer_ As String, ByVal baza_ As String, ByVal uzyt_ As String, ByVal haslo_ As String, ByVal sciezka_fox_ As String, ByVal _bledy As ObslugaBledu)
        obsluga_bledow = _bledy
        _new(serwer_, baza_, uzyt_, haslo_, sciezka_fox_)
    End Sub

    ''' <summary>
    ''' Takes the server and database name from BazaSqlInfo and the user and password from
    ''' LoginInfo, then builds the same connections as the other constructors.
    ''' </summary>
    Public Sub New(ByVal _baza_info As BazaSqlInfo, ByVal _login As LoginInfo, ByVal _sciezka_fox As String, ByVal _bledy As ObslugaBledu)
        obsluga_bledow = _bledy
        _new(_baza_info.Serwer, _baza_info.Nazwa, _login.Uzytkownik, _login.Haslo, _sciezka_fox)
    End Sub

    ''' <summary>
    ''' Every constructor ends here. It stores the settings, resets the timer, sets the defaults (a
    ''' 1% progress step, Fox conversion on) and creates both connections without opening them.
    ''' </summary>
    Private Sub _new(ByVal serwer_ As String, ByVal baza_ As String, ByVal uzyt_ As String, ByVal haslo_ As String, ByVal sciezka_fox_ As String)
        serwer = serwer_
        baza = baza_
        uzyt = uzyt_
        haslo = haslo_
        sciezka_fox = sciezka_fox_
        stoper_ = 0
        skok_zapisu = 0.01
        konwersja_fox = True

        conn_sql = New SqlConnection(ConnStr(serwer, baza, uzyt, haslo))
        conn_fox = New OdbcConnection(FoxConnStr(sciezka_fox))
    End Sub

    Public Sub Close()
        Finalize()
    End Sub
#End Region

#Region " Właściwości "
    Public ReadOnly Property Podlaczony() As Boolean
        Get
            ' And evaluates both sides, so both connections are always checked; the result is True
            ' only when both are open.
            Return (ConnOtwarte(conn_sql) And ConnOtwarte(conn_fox))
        End Get
    End Property

    Public Property FoxSql() As String
        Get
            Return fox_sql
        End Get
        Set(ByVal Value As String)
            fox_sql = Value
        End Set
    End Property
    Public Property SciezkaFirmaNaSerwerze() As String
        Get
            Return sciezka_firma_na_serwerze
        End Get
        Set(ByVal Value As String)
            sciezka_firma_na_serwerze = Value
        End Set
    End Property

    Public Property Rok() As Integer
        Get
            Return rok_
        End Get
        Set(ByVal Value As Integer)
            ' Rok feeds the FK period keys and Fox table names, so zero or negative years are
            ' refused here. SynchrObrotyFkMs still checks rok_ = 0, because the field starts at 0
            ' until Rok is set.
            If Value <= 0 Then Throw New ArgumentException("Błędny rok księgowy.")
            rok_ = Value
        End Set
    End Property

    <System.ComponentModel.Description("Synchronizowany moduł.")> _
    Public Property Modul() As String
        Get
            Return modul_
        End Get
        Set(ByVal Value As String)
            modul_ = Value
        End Set
    End Property

    <System.ComponentModel.Description("Liczba przetworzonych rekordow.")> _
    Public ReadOnly Property LiczbaRekordow() As Long
        Get
            Return lrek
        End Get
    End Property

    <System.ComponentModel.Description("Podaje czas trwania operacji w sekundach.")> _
    Public Property Stoper() As Double
        Get
            Return stoper_ / 1000
        End Get
        Set(ByVal Value As Double)
            ' Setting a value in seconds stores milliseconds, so Stoper = 0 resets the accumulated
            ' time.
            stoper_ = Value * 1000
        End Set
    End Property

    Public Property ObslugaBledow() As ObslugaBledu
        Get
            Return obsluga_bledow
        End Get
        Set(ByVal Value As ObslugaBledu)
            obsluga_bledow = Value
        End Set
    End Property

    Public ReadOnly Property KomunikatBledu() As String
        Get
            Return komunikat
        End Get
    End Property

    Public Property PokazacMonitor() As Boolean
        Get
            Return pokazac_mon
        End Get
        Set(ByVal Value As Boolean)
            pokazac_mon = Value
        End Set
    End Property

    Public Property SkokPrzyZapisie() As Single
        Get
            Return skok_zapisu
        End Get
        Set(ByVal Value As Single)
            skok_zapisu = Value
        End Set
    End Property

    <System.ComponentModel.Description("Konwersja tekstów i dat na postać Windows i odwrotnie."), System.ComponentModel.Category("Dane")> _
   Public Property KonwersjaFox() As Boolean
        Get
            Return konwersja_fox
        End Get
        Set(ByVal Value As Boolean)
            If konwersja_fox = Value Then
                Exit Property
            End If
            konwersja_fox = Value
        End Set
    End Property
#End Region

#Region " Zdarzenia "
    ''' <summary>
    ''' KopiujTabeleFox raises these in phase order: after reading from Fox, after marking the rows
    ''' deleted in memory, after clearing the target, during writing every skok_odczytu_zapisu rows,
    ''' and after writing.
    ''' </summary>
    Public Event PoPobraniuZeZrodla(ByVal sender As Object, ByVal e As SynchrKopiowaniePoPobraniu)
    Public Event PoPrzetworzeniuDanych(ByVal sender As Object, ByVal e As SynchrKopiowaniePoPrzetworzeniu)
    Public Event PoUsunieciuDanychWCelu(ByVal sender As Object, ByVal e As SynchrKopiowaniePoUsunieciuWCelu)
    Public Event PrzyZapisieDoCelu(ByVal sender As Object, ByVal e As SynchrKopiowaniePrzyZapisieDoCelu)
    Public Event PoZapisieDoCelu(ByVal sender As Object, ByVal e As SynchrKopiowaniePoZapisieDoCelu)

    ''' <summary>
    ''' Czas is the number of milliseconds spent reading. Tabela is the very DataTable that is then
    ''' written, so edits made by a handler reach the target once the handler calls AcceptChanges.
    ''' </summary>
    Public Class SynchrKopiowaniePoPobraniu
        Inherits System.EventArgs
        Public ReadOnly Czas As Double
        Public ReadOnly Tabela As DataTable
        Public Sub New(ByVal _czas As Double, ByVal _tabela As DataTable)
            Czas = _czas
            Tabela = _tabela
        End Sub
    End Class

    Public Class SynchrKopiowaniePoPrzetworzeniu
        Inherits System.EventArgs
        Public ReadOnly Czas As Double
        Public ReadOnly Tabela As DataTable
        Public Sub New(ByVal _czas As Double, ByVal _tabela As DataTable)
            Czas = _czas
            Tabela = _tabela
        End Sub
    End Class

    Public Class SynchrKopiowaniePoUsunieciuWCelu
        Inherits System.EventArgs
        Public ReadOnly Czas As Double
        Public Sub New(ByVal _czas As Double)
            Czas = _czas
        End Sub
    End Class

    ''' <summary>
    ''' IleWczytano is the running count of rows passed to the SQL adapter so far.
    ''' </summary>
    Public Class SynchrKopiowaniePrzyZapisieDoCelu
        Inherits System.EventArgs
        Public ReadOnly IleWczytano As Long
        Public Sub New(ByVal _ile_wczytano As Long)
            IleWczytano = _ile_wczytano
        End Sub
    End Class

    Public Class SynchrKopiowaniePoZapisieDoCelu
        Inherits System.EventArgs
        Public ReadOnly Czas As Double
        Public Sub New(ByVal _czas As Double)
            Czas = _czas
        End Sub
    End Class

#End Region

#Region " Synchronizacja - niskopoziomowe operacje "
    ' Zwraca stan synchronizacji dla podanego okresu modułu.
    Public Function StanSynchro(ByVal _okres As String, ByVal _tabela_fox As String, ByVal _tabela_sql As String) As StanSynchronizacji
        ' After reading the bookkeeping row, the checks run in this order: a lock gives WTrakcie
        ' or Przerwana, no Wykonano gives FoxNowszy, a .dbf written after Wykonano gives
        ' FoxNowszy, an empty SQL table gives SqlPusty, equal times give Aktualne, and a later
        ' Wykonano gives SqlNowszy.
        If Not pob_dane_synchro(_okres) Then Return StanSynchronizacji.Blad
        If dt_sync.Rows.Count > 0 Then
            r = dt_sync.Rows(0)
            ' Any one of the three lock fields counts as a lock, even when the other two are
            ' empty.
            If nzS(r("Kto")) > "" Or nzS(r("Komputer")) > "" Or Not (r("PoczSynchro") Is DBNull.Value) Then
                Dim kiedy As Date
                ' Age is measured from PoczSynchro, the start of the run (PoczSynchro clears
                ' Wykonano). Without it kiedy is Date's default value and the state is Przerwana.
                ' WTrakcie is returned only when the start crosses no more than two day boundaries
                ' before now.
                If Not r("PoczSynchro") Is DBNull.Value Then kiedy = CDate(r("PoczSynchro"))
                If DateDiff(DateInterval.Day, kiedy, Now) > 2 Then Return Synchronizator.StanSynchronizacji.Przerwana
                Return StanSynchronizacji.WTrakcie
            End If

            If r("Wykonano") Is DBNull.Value Then Return StanSynchronizacji.FoxNowszy

            Try
                ' The .dbf file's last write time stands for the Fox side. A write after the last
                ' successful copy means Fox holds newer data.
                If CDate(r("Wykonano")) < IO.File.GetLastWriteTime(pelna_tabela_fox(_tabela_fox)) Then Return StanSynchronizacji.FoxNowszy
                Dim il_rek As Integer
                Dim cmd As New SqlCommand("SELECT COUNT(*) FROM [" & _tabela_sql & "]", conn_sql)
                Try
                    ' If the count fails, the error goes through BladPrg and il_rek stays 0, so
                    ' the state falls through to SqlPusty.
                    il_rek = cmd.ExecuteScalar
                Catch ex As Exception
                    BladPrg(ex.Message)
                End Try
                If il_rek = 0 Then Return StanSynchronizacji.SqlPusty
                If CDate(r("Wykonano")) = IO.File.GetLastWriteTime(pelna_tabela_fox(_tabela_fox)) Then Return StanSynchronizacji.Aktualne
                Return StanSynchronizacji.SqlNowszy
            Catch ex As Exception
                Uwaga("Brak możliwości ustalenia stanu synchronizacji:|" & ex.Message)
                Return StanSynchronizacji.Blad
            End Try
        End If

        ' No bookkeeping row exists yet for this module and period, so the module is treated as
        ' needing a copy.
        Return StanSynchronizacji.FoxNowszy
    End Function

    ' Zwraca rzeczywisty czas zakonczenie ostatniej synchronizacji dla podanego okresu modułu.
    Public Function OstSynchro(ByVal _okres As String, ByRef _kiedy As Date) As Boolean
        If Not pob_dane_synchro(_okres) Then Return False
        ' With no row, or no Wykonano, the result is still True, but _kiedy is Nothing
        ' (Date.MinValue), which SynchroFOX's day count treats as very old.
        If dt_sync.Rows.Count = 0 OrElse dt_sync.Rows(0).Item("Wykonano") Is DBNull.Value Then _kiedy = Nothing : Return True
        _kiedy = dt_sync.Rows(0).Item("Wykonano")
        Return True
    End Function

    ''' <summary>
    ''' Decides whether an import should run and, with _auto_pocz, writes the lock. A lock left by
    ''' anyone is shown to the user: agreeing clears and saves it, declining sets _nalezy_importowac
    ''' to False. Without a lock, _bezwarunkowo forces the import; otherwise the import runs only
    ''' when Wykonano is empty or older than the .dbf write time. The result is False only when
    ''' reading or saving the bookkeeping fails.
    ''' </summary>
    Public Function PotwImport(ByVal _okres As String, ByVal _tabela_fox As String, ByVal _info As String, ByRef _nalezy_importowac As Boolean, _
          Optional ByVal _bezwarunkowo As Boolean = False, Optional ByVal _auto_pocz As Boolean = False) As Boolean
        _nalezy_importowac = True
        If Not pob_dane_synchro(_okres) Then Return False

        Dim pocz_synchro As String
        If dt_sync.Rows.Count > 0 Then
            r = dt_sync.Rows(0)
            If nzS(r("Kto")) > "" Or nzS(r("Komputer")) > "" Or Not (r("PoczSynchro") Is DBNull.Value) Then
                If r("PoczSynchro") Is DBNull.Value Then
                    pocz_synchro = _
                     "nieznanej"
                Else
                    Dim d As Date
                    d = r("PoczSynchro")
                    pocz_synchro = d.ToString("dd.MM.yyyy HH:mm")
                End If

                Dim t As String
                t = "Użytkownik ^+" & CStr(r("Kto")) & "^- na komputerze ^+" & CStr(r("Komputer")) & _
                       "^- pozostawił informację o rozpoczęciu importu " & _info & "^I- o godzinie ^I+" & pocz_synchro & "^I-.|"
                t &= "Czy jesteś pewnien, że nikt nie wykonuje obecnie importu " & _info & " i chcesz rozpocząć import?"

                If TakNie(t) Then
                    r("Kto") = DBNull.Value
                    r("Komputer") = DBNull.Value
                    r("PoczSynchro") = DBNull.Value
                    ' The cleared lock is saved at once, and _nalezy_importowac stays True, so the
                    ' import goes ahead.
                    If Not LadujTabele(dt_sync, da_sync, obsluga_bledow) Then Return False
                Else
                    _nalezy_importowac = False
                End If
            Else
                If _bezwarunkowo Then
                    _nalezy_importowac = True
                ElseIf r("Wykonano") Is DBNull.Value Then
                    _nalezy_importowac = True
                ElseIf CDate(r("Wykonano")) = IO.File.GetLastWriteTime(pelna_tabela_fox(_tabela_fox)) Then
                    _nalezy_importowac = False
                ElseIf CDate(r("Wykonano")) < IO.File.GetLastWriteTime(pelna_tabela_fox(_tabela_fox)) Then
                    _nalezy_importowac = True
                Else
                    _nalezy_importowac = False
                End If
            End If
        Else
            _nalezy_importowac = True ' nie ma jeszcze żadnej informacji o synchronizacji danego modułu
        End If

        ' With _auto_pocz the lock is written here, so the caller must finish with KoniecSynchro
        ' to release it.
        If _nalezy_importowac And _auto_pocz Then
            If Not PoczSynchro(_okres) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns, in seconds, the duration of the last run as stored by KoniecSynchro, or 0 when it
    ''' is unknown; callers use it to estimate the finish time.
    ''' </summary>
    Public Function CzasSynchro(ByVal _okres As String, ByRef czas As Long) As Boolean
        If Not pob_dane_synchro(_okres) Then Return False
        If dt_sync.Rows.Count > 0 Then
            r = dt_sync.Rows(0)
            If r("CzasSynchro") Is DBNull.Value Then czas = 0 Else czas = r("CzasSynchro")
        Else
            czas = 0
        End If
        Return True
    End Function

    ' Rozpoczecie synchronizacji modułu
    Public Function PoczSynchro(ByVal _okres As String) As Boolean
        ' Creates the bookkeeping row on first use, then stamps the user, the computer and the
        ' start time and clears Wykonano. Until KoniecSynchro runs, StanSynchro sees the lock and
        ' can no longer report Aktualne.
        If Not pob_dane_synchro(_okres) Then Return False

        If dt_sync.Rows.Count > 0 Then
            r = dt_sync.Rows(0)
        Else
            r = dt_sync.NewRow
            r("Modul") = modul_
            ' An empty period leaves Okres null, which matches the filter without Okres in
            ' pob_dane_synchro.
            If _okres > "" Then r("Okres") = _okres
            dt_sync.Rows.Add(r)
        End If

        r("Kto") = SystemInformation.UserName
        r("Komputer") = SystemInformation.ComputerName
        r("PoczSynchro") = Now
        r("Wykonano") = DBNull.Value

        ' True only when at least one row was written.
        Return WykonajUpdate(da_sync, dt_sync, obsluga_bledow) > 0
    End Function

    Public Function KoniecSynchro(ByVal _okres As String, ByVal _wynik As Boolean) As Boolean
        If Not pob_dane_synchro(_okres) Then Return False
        ' KoniecSynchro needs the row that PoczSynchro creates.
        If dt_sync.Rows.Count = 0 Then Throw New InvalidOperationException("Synchronizacja nie została rozpoczęta.")

        r = dt_sync.Rows(0)
        ' SladKto and SladKomp keep who finished the run, after Kto and Komputer are cleared.
        r("SladKto") = SystemInformation.UserName
        r("SladKomp") = SystemInformation.ComputerName
        r("Kto") = DBNull.Value
        r("Komputer") = DBNull.Value
        If Not (r("PoczSynchro") Is DBNull.Value) Then
            ' Duration in seconds from the start stamp: a start at 10:00:00 that ends at 10:02:30
            ' stores 150. A run without a start stamp keeps the previous value.
            r("CzasSynchro") = DateDiff(DateInterval.Second, CDate(r("PoczSynchro")), Now)
            r("PoczSynchro") = DBNull.Value
        End If

        If _wynik Then  ' synchronizacja udana
            r("Wykonano") = Now
        Else            ' synchronizacja nieudana
            r("Wykonano") = DBNull.Value
        End If

        Return WykonajUpdate(da_sync, dt_sync, obsluga_bledow) > 0
    End Function

    ''' <summary>
    ''' Each bookkeeping method starts here. It opens SQL, checks Modul and refills dt_sync with the
    ''' module's rows, filtered by Okres only when a period is given. Without a period, all rows of
    ''' the module are loaded and callers use the first one. Returns False when the connection or
    ''' the Fill fails.
    ''' </summary>
    Private Function pob_dane_synchro(ByVal _okres As String) As Boolean
        komunikat = "Brak możliwości otwarcia połączenia z bazą danych " & pelna_tabela_sql("") & "."
        If Not otworz_sql() Then Return False
        If Modul = "" Then Throw New ArgumentNullException("Nie ustalono nazwy synchronizowanego modułu.")
        Dim s As String
        If _okres = "" Then
            s = "SELECT * FROM Synchronizacja WHERE Modul=@modul"
        Else
            s = "SELECT * FROM Synchronizacja WHERE Modul=@modul And Okres=@okres"
        End If
        Dim cmd As New SqlCommand(s, conn_sql)
        cmd.Parameters.AddWithValue("@modul", Modul)
        If _okres <> "" Then cmd.Parameters.AddWithValue("@okres", _okres)
        da_sync = New SqlDataAdapter(cmd)
        cb_sync = New SqlCommandBuilder(da_sync)
        ' Clearing first means no rows from an earlier module or period remain in dt_sync.
        dt_sync.Clear()
        Return WykonajFill(da_sync, dt_sync, obsluga_bledow) >= 0
    End Function

    ''' <summary>
    ''' The values act as bits: Usun (2) and UsunIZachowajIndeksy (3 = 2 + 1) both carry bit 2,
    ''' which TworzTabeleZFox tests to decide whether an existing table is replaced.
    ''' </summary>
    Public Enum GdyIstnieje
        NicNieRob = 0
        Usun = 2
        UsunIZachowajIndeksy = 3
    End Enum

    ' Jeśli mozliwe jest utworzenie albo istnieje już tablica o wskazanej nazwie, to funkcja zwraca prawdę, jeśli się nie udało - to fałsz
    Public Function TworzTabeleZFox(ByVal tabela_fox_ As String, ByVal tabela_sql_ As String, Optional ByVal _gdy_istnieje As GdyIstnieje = GdyIstnieje.NicNieRob) As Boolean
        Dim wynik As Boolean = False
        Dim pomiar As Long = Environment.TickCount
        komunikat = "Brak nazwy tabeli SQL lub FOX."
        If tabela_sql_ = "" Or tabela_fox_ = "" Then ObsluzBlad(obsluga_bledow, komunikat) : GoTo koniec

        pomiar = Environment.TickCount
        Using monit As New MonitorCloser("Tworzenie tabeli SQL z FOX'a", , Not pokazac_mon)
            Monitor.Zapal("Tworzenie tabeli " & tabela_sql_ & " w bazie danych " & baza & "|z tabeli FoxPro " & _
             tabela_fox_, "Tworzenie tabeli SQL z FOX'a")

            komunikat = "Brak możliwości otwarcia połączenia z bazą danych " & pelna_tabela_sql("") & "."
            If Not otworz_sql() Then ObsluzBlad(obsluga_bledow, komunikat) : GoTo koniec

            Dim stara_tabela As String = ""
            If WelnonexSql.JestTabela(tabela_sql_, conn_sql) Then
                ' For NicNieRob, 0 And 2 gives 0; for UsunIZachowajIndeksy, 3 And 2 gives 2.
                If (_gdy_istnieje And GdyIstnieje.Usun) > 0 Then
                    If _gdy_istnieje = GdyIstnieje.UsunIZachowajIndeksy Then
                        ' The old table is renamed to its name plus NumerUnikalny, which frees the
                        ' name for CREATE TABLE. It is dropped only after the new table exists, so
                        ' a failed create leaves it under the new name.
                        stara_tabela = tabela_sql_ & NumerUnikalny.ToString
                        Dim cmd As New SqlCommand("EXEC sp_rename @stara, @nowa", conn_sql)
                        cmd.Parameters.AddWithValue("@stara", tabela_sql_)
                        cmd.Parameters.AddWithValue("@nowa", stara_tabela)
                        Try
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            komunikat = "Brak możliwości zmiany nazwy tabeli z " & tabela_sql_ & " na " & stara_tabela & "."
                            ObsluzBlad(obsluga_bledow, komunikat)
                            GoTo koniec
                        End Try
                    Else
                        If Not WelnonexSql.UsunTabele(tabela_sql_, conn_sql, obsluga_bledow) Then
                            komunikat = "Brak możliwości usunięcia tabeli " & pelna_tabela_sql(tabela_sql_)
                            ObsluzBlad(obsluga_bledow, komunikat)
                            GoTo koniec
                        End If
                    End If
                Else
                    wynik = True ' sprawdzamy tylko czy jest
                    GoTo koniec
                End If
            End If

            If Not otworz_fox() Then
                komunikat = "Brak możliwości otwarcia połączenia z FoxPro: " & sciezka_fox
                ObsluzBlad(obsluga_bledow, komunikat)
                GoTo koniec
            End If
            Dim cmd_fox As New OdbcCommand("SELECT * FROM [" & tabela_fox_ & "]", conn_fox)
            Dim rd_fox As OdbcDataReader
            Dim sch_tab As DataTable
            Try
                ' Only the schema is read; the reader is closed without fetching rows.
                rd_fox = cmd_fox.ExecuteReader
                sch_tab = rd_fox.GetSchemaTable
                rd_fox.Close()
            Catch ex As Exception
                komunikat = "Brak możliwości przejrzenia struktury tabeli FoxPro " & pelna_tabela_fox(tabela_fox_) & "."
                ObsluzBlad(ObslugaBledow, komunikat)
                GoTo koniec
            End Try

            Dim polecenie As String = ""
            Dim w As DataRow
            Dim pre, post As Integer
            Dim t As Type
            For Each w In sch_tab.Rows
                ' Appends ",name type" for each column; Substring(1) later drops the leading
                ' comma.
                polecenie &= "," & CStr(w("ColumnName")) & " "
                t = w("DataType")
                Select Case t.Name
                    Case GetType(String).Name
                        ' Strings longer than 1,000,000 characters become text; shorter ones
                        ' become nvarchar of the same size.
                        If CInt(w("ColumnSize")) > 1000000 Then
                            polecenie &= "text"
                        Else
                            polecenie &= "nvarchar (" & CType(w("ColumnSize"), Integer).ToString & ")"
                        End If
                    Case GetType(Decimal).Name
                        ' Whole decimals map by precision: 4 digits or fewer give smallint, up to
                        ' 9 give int, up to 18 give bigint, and more give decimal. A scale of
                        ' exactly 2 becomes money, and other scales keep decimal(p,s), so
                        ' precision 8 with scale 3 gives decimal(8,3).
                        pre = CType(w("NumericPrecision"), Integer)
                        post = CType(w("NumericScale"), Integer)
                        If post = 0 Then
                            Select Case pre
                                Case Is <= 4
                                    polecenie &= "smallint"
                                Case Is <= 9
                                    polecenie &= "int"
                                Case Is <= 18
                                    polecenie &= "bigint"
                                Case Else
                                    polecenie &= "decimal"
                            End Select
                        ElseIf post = 2 Then
                            polecenie &= "money"
                        Else
                            polecenie &= "decimal(" & pre.ToString & "," & post.ToString & ")"
                        End If
                    Case GetType(Boolean).Name
                        polecenie &= "bit"
                    Case GetType(System.DateTime).Name
                        polecenie &= "datetime"
                    Case GetType(Integer).Name
                        polecenie &= "int"
                    Case GetType(Double).Name
                        polecenie &= "float"
                    Case GetType(Byte()).Name
                        polecenie &= "image"
                    Case Else

                End Select
            Next

            polecenie = "CREATE TABLE [" & tabela_sql_ & "] (" & polecenie.Substring(1) & ")"
            If Not WykonajSQL(polecenie, conn_sql, obsluga_bledow) Then
                komunikat = "Brak możliwości utworzenia tabeli " & pelna_tabela_sql(tabela_sql_) & "."
                ObsluzBlad(obsluga_bledow, komunikat)
                GoTo koniec
            End If
            ' The result of the drop is not checked; wynik is True once the new table exists.
            If stara_tabela > "" Then WelnonexSql.UsunTabele(stara_tabela, conn_sql, obsluga_bledow)
            wynik = True
        End Using

koniec:
        ' TickCount difference in milliseconds.
        stoper_ += Environment.TickCount - pomiar
        Return wynik
    End Function

    <System.ComponentModel.Description("czas_na_komunikat_: 0 - nie wyświetla komunikatu, <0 - wyświetla na stałe")> _
    Public Function KopiujTabeleFox(ByVal _tabela_fox As String, ByVal _tabela_sql As String, _
     Optional ByVal _dopisac As Boolean = False, Optional ByVal _czas_na_komunikat As Integer = -1, _
       Optional ByVal _strukt_z_Foxa As Boolean = True) As Boolean
        ' Same as the six-argument overload, with an empty filter.
        Return KopiujTabeleFox(_tabela_fox, _tabela_sql, _dopisac, _czas_na_komunikat, _strukt_z_Foxa, "")
    End Function
    ' Jeśli _dopisac, to nic nie usuwa i jest tworzona nowa tabela o nazwie _tablica_sql. Jeśli nie _dopisac, to dane w tabeli _tablica_sql będą usunięte i nie zostaną utworzone.
    ' czas_na_komunikat_: 0 - nie wyświetla komunikatu, <0 - wyświetla na stałe
    Public Function KopiujTabeleFox(ByVal _tabela_fox As String, ByVal _tabela_sql As String, _
                  ByVal _dopisac As Boolean, ByVal _czas_na_komunikat As Integer, ByVal _strukt_z_Foxa As Boolean, _
                  ByVal _filtr As String) As Boolean

        ' Copies one Fox table into SQL in four phases. It fills the rows into memory, raises
        ' PoPobraniuZeZrodla, marks every row deleted, clears the target unless _dopisac is set,
        ' and then pushes the rows through an adapter whose DeleteCommand holds an INSERT. The
        ' Deleted state makes Update send each row to DeleteCommand, bound to the row's original
        ' values. Any step can end the copy with False, and by then the target may already be
        ' cleared.
        Dim fox_adp As New WelnonexFoxDataAdapter
        Dim dt As New DataTable
        Using monit As New MonitorCloser("Pompowanie danych z Fox'a z " & _tabela_fox & " do " & _tabela_sql, , Not pokazac_mon)
            Dim s As String
            Dim nr_tekstu As Integer
            ' nr_tekstu records which monitor line the phase texts go to; 0 means the first line
            ' was reused.
            If pokazac_mon Then
                s = "Pobranie rekordów do pamięci"
                nr_tekstu = Monitor.LiczbaLiniiTekstu

                If nr_tekstu = 0 Then
                    Monitor.ZmienTekst(s)
                Else
                    nr_tekstu = Monitor.DodajTekst(s)
                End If
            End If
            If Not otworz_sql() Then Return False
            If Not otworz_fox() Then Return False

            If Not JestTabelaFox(_tabela_fox, conn_fox) Then komunikat = "Brak tabeli źródłowej FoxPro " & pelna_tabela_fox(_tabela_fox) & "." : ObsluzBlad(obsluga_bledow, komunikat) : Return False

            ' The outer bar gets four steps only when no bar is lit yet, so a caller that already
            ' lit a larger bar keeps it.
            If Not Monitor.PasekZapalony Then Monitor.ZapalPasek(KopiujTabeleFox_LiczbaFaz)

            Dim sel As String
            If fox_sql = "" Then
                sel = "SELECT * FROM [" & _tabela_fox & "]"
            Else
                sel = fox_sql
            End If
            fox_adp = New WelnonexFoxDataAdapter(sel, sciezka_fox)
            fox_adp.CommandTimeout = 600
            fox_adp.KonwersjaFox = konwersja_fox
            fox_adp.DodacNrRek = False
            fox_adp.ObslugaBledu = obsluga_bledow
            ' The count drives the read progress bar and always covers the whole table.
            Dim cmd As New OdbcCommand("SELECT COUNT(*) FROM [" & _tabela_fox & "]", conn_fox)
            Dim liczba_rekordow As Long
            Try
                liczba_rekordow = cmd.ExecuteScalar
            Catch ex As Exception
                ObsluzBlad(obsluga_bledow, "", ex)
                Return False
            End Try
            ' Counts rows as the Fill commits them; the handler is removed after the Fill.
            ' Exceptions thrown by the handler land in the Catch blocks below.
            AddHandler dt.RowChanged, AddressOf fox_adp_RowAdded
            Dim pomiar As Long = Environment.TickCount
            Monitor.ZapalPasek(liczba_rekordow)
            ' Example: 5000 rows with the default 0.01 give a step of 50, while 30 rows give 0.3,
            ' which rounds to 0 and is raised to 1. With no rows, the previous step is kept.
            If liczba_rekordow > 0 Then skok_odczytu_zapisu = liczba_rekordow * skok_zapisu
            If skok_odczytu_zapisu <= 0 Then skok_odczytu_zapisu = 1
            ile = 0
            Try
                lrek = fox_adp.Fill(dt)
                ' A negative count from the Fox adapter signals failure.
                If lrek < 0 Then Return False
            Catch ex As OperacjaPrzerwanaException
                Return False
            Catch ex As Exception
                komunikat = "Brak możliwości pobrania danych z tabeli FoxPro " & pelna_tabela_fox(_tabela_fox) & "."
                ObsluzBlad(obsluga_bledow, komunikat, ex)
                Return False
            End Try
            RemoveHandler dt.RowChanged, AddressOf fox_adp_RowAdded
            Monitor.ZgasPasek()

            Dim czas As Long = Environment.TickCount - pomiar
            ' Each ZwiekszPasek after a phase is one of the KopiujTabeleFox_LiczbaFaz steps of the bar. A
            ' False from the monitor ends the copy.
            If Not Monitor.ZwiekszPasek Then Return False
            ' A handler can stop the copy by throwing OperacjaPrzerwanaException; any other
            ' exception is rethrown to the caller.
            Try
                RaiseEvent PoPobraniuZeZrodla(Me, New SynchrKopiowaniePoPobraniu(czas, dt))
            Catch ex As OperacjaPrzerwanaException
                Return False
            Catch ex As Exception
                Throw ex
            End Try

            If pokazac_mon Then
                If nr_tekstu > 0 Then
                    Monitor.ZmienLinie("Kasowanie rekordów w pamięci.|Liczba rekordów: " & lrek.ToString, nr_tekstu)
                Else
                    nr_tekstu = Monitor.DodajTekst("Kasowanie rekordów w pamięci.|Liczba rekordów: " & lrek.ToString)
                End If
                If nr_tekstu < 0 Then Return False
            End If
            pomiar = Environment.TickCount
            Dim i As Integer
            ' Marking every row Deleted makes the later Update call DeleteCommand once per row.
            ' Walking from the end keeps the indexes valid in case Delete removes a row outright,
            ' as it does for rows in the Added state.
            For i = lrek - 1 To 0 Step -1
                dt.Rows(i).Delete()
            Next
            Dim czas_przetw As Long = Environment.TickCount - pomiar
            If Not Monitor.ZwiekszPasek Then Return False
            RaiseEvent PoPrzetworzeniuDanych(Me, New SynchrKopiowaniePoPrzetworzeniu(czas_przetw, dt))

            ' The target is created from the Fox schema only when it is missing; an existing table
            ' is left as it is.
            If Not WelnonexSql.JestTabela(_tabela_sql, conn_sql) Then
                If Not TworzTabeleZFox(_tabela_fox, _tabela_sql) Then Return False
            End If

            Dim czas_usun As Long
            ' Without _dopisac the whole target is emptied. SynchrObrotyFkMs passes True after
            ' deleting a single month itself.
            If Not _dopisac Then
                If Not Monitor.ZmienLinie("Usuwanie rekordów z tabeli SQL.|Liczba rekordów: " & lrek.ToString, nr_tekstu) Then Return False
                Dim cmd_sql As New SqlCommand("DELETE FROM [" & _tabela_sql & "]", conn_sql)
                cmd_sql.CommandTimeout = 600
                pomiar = Environment.TickCount
                komunikat = "Brak możliwości usunięcia istniejących danych z tabeli docelowej " & pelna_tabela_sql(_tabela_sql) & "."
                If Not WykonajSQL(cmd_sql, obsluga_bledow) Then Return False
                czas_usun = Environment.TickCount - pomiar
            End If
            If Not Monitor.ZwiekszPasek Then Return False
            RaiseEvent PoUsunieciuDanychWCelu(Me, New SynchrKopiowaniePoUsunieciuWCelu(czas_usun))

            If Not Monitor.ZmienLinie("Przenoszenie rekordów do tabeli SQL.|Liczba rekordów: " & lrek.ToString, nr_tekstu) Then Return False

            ' With _strukt_z_Foxa the INSERT names only the Fox schema's columns, with
            ' placeholders @p1 to @pn in schema order. Otherwise the builder's own INSERT over all
            ' SQL columns is used.
            If _strukt_z_Foxa Then
                ' Swapping the table name in the Fox select text gives the SQL select that the
                ' command builder works from.
                sel = fox_adp.SelectSql.Replace("[" & _tabela_fox & "]", "[" & _tabela_sql & "]")
                sql_adp = New SqlDataAdapter(New SqlCommand(sel, conn_sql))
                Dim rd_fox As OdbcDataReader
                Dim sch_tab As DataTable
                Try
                    If Not ConnOtwarte(fox_adp.Connection) Then OtworzConn(fox_adp.Connection, obsluga_bledow)
                    rd_fox = fox_adp.SelectCommand.ExecuteReader
                    sch_tab = rd_fox.GetSchemaTable
                    rd_fox.Close()
                Catch ex As Exception
                    komunikat = "Brak możliwości przejrzenia struktury tabeli FoxPro " & pelna_tabela_fox(_tabela_fox) & ": " & vbCr & ex.Message
                    ObsluzBlad(ObslugaBledow, komunikat)
                    Return False
                Finally
                    ' The Fox adapter's connection is closed whether or not the schema read
                    ' succeeded.
                    fox_adp.Connection.Close()
                End Try

                sel = "INSERT INTO [" & _tabela_sql & "] ("
                Dim w As DataRow
                For Each w In sch_tab.Rows
                    sel &= "[" & CStr(w("ColumnName")) & "],"
                Next
                sel = Left(sel, sel.Length - 1) & ") VALUES ("
                i = 0
                For Each w In sch_tab.Rows
                    i += 1
                    sel &= "@p" & i.ToString & ","
                Next
                sel = Left(sel, sel.Length - 1) & ")"
                Dim cb As New SqlCommandBuilder(sql_adp)
                ' The builder's INSERT is taken for its parameters, and its text is then replaced
                ' with the one built above.
                sql_adp.DeleteCommand = cb.GetInsertCommand
                sql_adp.DeleteCommand.CommandText = sel
                ' Parameters whose source column is missing from the Fox schema are removed.
                ' Walking backwards keeps each removal from shifting the parameters still to be
                ' checked.
                For i = sql_adp.DeleteCommand.Parameters.Count - 1 To 0 Step -1
                    Dim p As SqlParameter = sql_adp.DeleteCommand.Parameters(i)
                    If sch_tab.Select("ColumnName='" & p.SourceColumn & "'").Length = 0 Then
                        sql_adp.DeleteCommand.Parameters.Remove(p)
                    End If
                Next
            Else
                sql_adp = New SqlDataAdapter("SELECT * FROM [" & _tabela_sql & "]", conn_sql)
                Dim cb As New SqlCommandBuilder(sql_adp)
                sql_adp.DeleteCommand = cb.GetInsertCommand
            End If
            pomiar = Environment.TickCount
            Monitor.ZapalPasek(lrek)
            skok_odczytu_zapisu = lrek * skok_zapisu
            If skok_odczytu_zapisu <= 0 Then skok_odczytu_zapisu = 1
            ile = 0
            ' Rows are sent in batches of 100, while RowUpdating still fires for each row and
            ' drives sql_adp_RowUpdating.
            sql_adp.UpdateBatchSize = 100
            Try
                ' Update returns the number of rows sent, which replaces the read count in lrek.
                lrek = sql_adp.Update(dt)
            Catch ex As OperacjaPrzerwanaException
                Return False
            Catch ex As Exception
                komunikat = "Brak możliwości zapisania danych do tabeli docelowej " & pelna_tabela_sql(_tabela_sql) & ":" & vbCr & ex.Message
                ObsluzBlad(ObslugaBledow, komunikat)
                Return False
            End Try
            dt.Dispose()
            Monitor.ZgasPasek()
            Dim czas_zapis As Long = Environment.TickCount - pomiar
            If Not Monitor.ZwiekszPasek Then Return False
            RaiseEvent PoZapisieDoCelu(Me, New SynchrKopiowaniePoZapisieDoCelu(czas_zapis))

            ' pomiar is reused to hold the total of the four phases in milliseconds, which is
            ' added to stoper_ below.
            pomiar = czas + czas_przetw + czas_usun + czas_zapis

            s = "CZASY:||"
            s &= String.Format("Pobrano {0} rekordów z Fox'a w czasie {1} sekund|", lrek, czas / 1000)
            s &= String.Format("Przetworzono (skasowano) {0} rekordów w pamięci w czasie {1} sekund|", lrek, czas_przetw / 1000)
            s &= String.Format("Skasowano {0} rekordów z tabeli SQL w czasie {1} sekund|", lrek, czas_usun / 1000)
            s &= String.Format("Zapisano {0} rekordów w czasie {1} sekund||", lrek, czas_zapis / 1000)
            s &= String.Format("^+Łączny czas: {0} sekund^-", pomiar / 1000)
            ' 0 suppresses the summary; any other value is passed to Uwaga as its display time.
            If _czas_na_komunikat <> 0 Then Uwaga(s, _czas_na_komunikat)

            stoper_ += pomiar
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Handles RowChanged during the Fill and reacts only to Commit actions. Every
    ''' skok_odczytu_zapisu rows it advances the bar by that many, so a step of 50 fires at rows 50,
    ''' 100 and 150. A False from the monitor throws OperacjaPrzerwanaException, which
    ''' KopiujTabeleFox catches around the Fill.
    ''' </summary>
    Private Sub fox_adp_RowAdded(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Action <> DataRowAction.Commit Then Exit Sub
        ile += 1
        If ile Mod skok_odczytu_zapisu = 0 Then
            If Not Monitor.ZwiekszPasek(skok_odczytu_zapisu) Then Throw New OperacjaPrzerwanaException()
        End If
    End Sub

    ''' <summary>
    ''' Runs for each row before it is sent. Every skok_odczytu_zapisu rows it raises
    ''' PrzyZapisieDoCelu with the running count and advances the bar; a False from the monitor
    ''' throws OperacjaPrzerwanaException, which ends the Update.
    ''' </summary>
    Private Sub sql_adp_RowUpdating(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlRowUpdatingEventArgs) Handles sql_adp.RowUpdating
        ile += 1
        If ile Mod skok_odczytu_zapisu = 0 Then
            RaiseEvent PrzyZapisieDoCelu(Me, New SynchrKopiowaniePrzyZapisieDoCelu(ile))
            If Not Monitor.ZwiekszPasek(skok_odczytu_zapisu) Then Throw New OperacjaPrzerwanaException()
        End If
    End Sub

    ' czas_na_komunikat_: 0 - nie wyświetla komunikatu, <0 - wyświetla na stałe
    <System.ComponentModel.Description("czas_na_komunikat_: 0 - nie wyświetla komunikatu, <0 - wyświetla na stałe")> _
    Public Function KopiujTabeleDoFox(ByVal tabela_fox_ As String, ByVal tabela_sql_ As String, Optional ByVal dopisac_ As Boolean = False, Optional ByVal czas_na_komunikat_ As Integer = -1) As Boolean
        ' Copies in the reverse direction, from SQL into an existing Fox table, using the same
        ' delete-then-Update pattern with an OdbcCommandBuilder INSERT as DeleteCommand. Both
        ' tables must exist. Errors are shown with Uwaga rather than through obsluga_bledow, and
        ' the bar has four fixed steps set directly by ZmienPasek.
        Dim dt As New DataTable

        Using monit As New MonitorCloser("Pompowanie danych z SqlSrv do Fox'a", , Not pokazac_mon)
            Monitor.Zapal("Zassanie rekordów do pamięci", "Pompowanie danych z SqlSrv do Fox'a")
            If Not otworz_sql() Then Return False
            If Not otworz_fox() Then Return False
            If Not WelnonexDataLib.JestTabelaFox(tabela_fox_, conn_fox) Then
                ZennoMex.Uwaga("Brak docelowej tabeli FoxPro ^+" & tabela_fox_ & "^-.")
                Return False
            End If
            If Not WelnonexSql.JestTabela(tabela_sql_, conn_sql) Then
                ZennoMex.Uwaga("Brak tabeli ^+" & tabela_sql_ & "^- w bazie danych ^+" & baza & "^- serwera SQL.")
                Return False
            End If
            Monitor.ZapalPasek(4)
            Dim s As String = "SELECT * FROM [" & tabela_sql_ & "]"
            Dim sql_adp As New SqlDataAdapter(s, conn_sql)
            Dim pomiar As Long = Environment.TickCount
            Try
                ' The Fill accepts the rows, leaving them Unchanged so they can be marked Deleted
                ' below.
                lrek = sql_adp.Fill(dt)
            Catch ex As Exception
                ZennoMex.Uwaga(ex.Message)
                Return False
            End Try

            Dim czas_pob As Long = Environment.TickCount - pomiar

            If Not Monitor.ZmienPasek(1) Then Return False
            If Not Monitor.ZmienTekst("Kasowanie rekordów w pamięci.|Liczba rekordów: " & lrek.ToString) Then Return False
            pomiar = Environment.TickCount
            Dim i As Integer
            For i = lrek - 1 To 0 Step -1
                dt.Rows(i).Delete()
            Next
            Dim czas_przetw As Long = Environment.TickCount - pomiar

            If Not Monitor.ZmienPasek(2) Then Return False
            If Not WelnonexDataLib.JestTabelaFox(tabela_fox_, conn_fox) Then
                ZennoMex.Uwaga("Brak w katalogu ^+" & sciezka_fox & "^- tabeli ^+" & tabela_fox_ & "^-.")
                Return False
            End If

            Dim czas_usun As Long
            ' Without dopisac_, all Fox rows are deleted first.
            If Not dopisac_ Then
                If Not Monitor.ZmienTekst("Usuwanie rekordów z tabeli SQL.|Liczba rekordów: " & lrek.ToString) Then Return False
                Dim cmd_fox As New OdbcCommand("DELETE FROM " & tabela_fox_, conn_fox)
                pomiar = Environment.TickCount
                If Not WykonajSQL(cmd_fox) Then Return False
                czas_usun = Environment.TickCount - pomiar
            End If

            If Not Monitor.ZmienPasek(3) Then Return False
            If Not Monitor.ZmienTekst("Przenoszenie rekordów do tabeli SQL.|Liczba rekordów: " & lrek.ToString) Then Return False

            ' Swapping the table name in the SQL select gives a Fox select with the same columns
            ' for the builder.
            s = sql_adp.SelectCommand.CommandText.Replace("[" & tabela_sql_ & "]", "[" & tabela_fox_ & "]")
            Dim fox_adp As New OdbcDataAdapter(New OdbcCommand(s, conn_fox))
            Dim cb As New OdbcCommandBuilder(fox_adp)
            fox_adp.DeleteCommand = cb.GetInsertCommand

            pomiar = Environment.TickCount
            Try
                lrek = fox_adp.Update(dt)
            Catch ex As Exception
                ZennoMex.Uwaga("^W[8]" & ex.Message)
                Return False
            End Try
            Dim czas_zapis As Long = Environment.TickCount - pomiar
            If Not Monitor.ZmienPasek(4) Then Return False

            pomiar = czas_pob + czas_przetw + czas_usun + czas_zapis
            s = "CZASY:||"
            s &= String.Format("Zassano {0} rekordów z Fox'a w czasie {1} sekund|", lrek, czas_pob / 1000)
            s &= String.Format("Przetworzono (skasowano) {0} rekordów w pamięci w czasie {1} sekund|", lrek, czas_przetw / 1000)
            s &= String.Format("Skasowano {0} rekordów z tabeli SQL w czasie {1} sekund|", lrek, czas_usun / 1000)
            s &= String.Format("Zapisano {0} rekordów w czasie {1} sekund||", lrek, czas_zapis / 1000)
            s &= String.Format("^+Łączny czas: {0} sekund^-", pomiar / 1000)
            If czas_na_komunikat_ <> 0 Then ZennoMex.Uwaga(s, czas_na_komunikat_)

            stoper_ += pomiar
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Runs one guarded copy for modules keyed by their SQL table name. modul_ becomes _tabela_sql,
    ''' the state and the last success are read, and the copy runs between PoczSynchro and
    ''' KoniecSynchro when it is needed. _przetw_rek is attached to PoPobraniuZeZrodla only for this
    ''' one copy. The result is also True when no copy was needed.
    ''' </summary>
    Public Function SynchroFOX(ByVal _tabela_fox As String, ByVal _tabela_sql As String, ByVal _ile_max_dni As Integer, _
          ByVal _komunikat As String, ByVal _przetw_rek As PoPobraniuZeZrodlaEventHandler) As Boolean
        modul_ = _tabela_sql
        Dim wynik As Boolean = False
        Dim stan As StanSynchronizacji = StanSynchro("", _tabela_fox, _tabela_sql)
        If stan = Synchronizator.StanSynchronizacji.Blad Then Return False
        Dim kiedy As Date
        If Not OstSynchro("", kiedy) Then Return False

        ' VB gives And precedence over Or, so the FoxNowszy test is paired with the age test.
        ' Example: FoxNowszy with the last success 3 days ago and a limit of 7 gives 3 >= 7, which
        ' is False, so nothing is copied; a limit of 0 copies. Aktualne, SqlNowszy and WTrakcie
        ' copy only when the limit is negative.
        If _ile_max_dni < 0 Or _
            stan = Synchronizator.StanSynchronizacji.SqlPusty Or _
            stan = Synchronizator.StanSynchronizacji.FoxNowszy And DateDiff(DateInterval.Day, kiedy, Now) >= _ile_max_dni Or _
            stan = Synchronizator.StanSynchronizacji.Przerwana Or _
            _ile_max_dni < 0 Then

            Using monit As New MonitorCloser(_komunikat, , Not pokazac_mon)
                Dim czas As Long
                Monitor.ZmienTekst("Proszę czekać")
                If Not CzasSynchro("", czas) Then Return False
                ' The estimate is padded by 10%, so a previous run of 120 s gives an end 132 s
                ' from now.
                czas = CInt(czas * 1.1)
                If czas > 0 And pokazac_mon Then
                    kiedy = DateAdd(DateInterval.Second, czas, Now)
                    Monitor.ZmienTekst("Proszę czekać, koniec ok. " & kiedy.ToShortTimeString)
                End If
                If Not PoczSynchro("") Then Return False
                If _przetw_rek IsNot Nothing Then AddHandler PoPobraniuZeZrodla, _przetw_rek
                ' Clears the target, shows no summary message and uses the SELECT * column layout.
                Dim ok_ As Boolean = KopiujTabeleFox(_tabela_fox, _tabela_sql, False, 0, False)
                If _przetw_rek IsNot Nothing Then RemoveHandler PoPobraniuZeZrodla, _przetw_rek
                ' The lock is released whether the copy succeeded or not. On failure Wykonano
                ' stays empty, so the next StanSynchro reports FoxNowszy.
                If Not KoniecSynchro("", ok_) Then Return False
                If Not ok_ Then Return False
                wynik = True
            End Using
        Else
            wynik = True
        End If
        Return wynik
    End Function
#End Region

#Region " Synchronizacja Fk "
    ' Date = kiedy [przed Now] - oznacza kiedy była ostatnia synchronizacja rozrachunków FK.
    ' Jeśli funkcja zwraca False, to jego wartość jest niewiarygodna.
    Public Function OstSynchroFk(ByRef _kiedy As Date) As Boolean
        ' Starts at Nothing (Date.MinValue) and keeps the latest of the twelve months; months
        ' never synchronised leave it unchanged.
        _kiedy = Nothing
        modul_ = "FK"
        Dim k As Date
        Dim ms As Integer
        For ms = 1 To 12
            If Not OstSynchroFkMs(ms, k) Then Return False
            If k > _kiedy Then _kiedy = k
        Next
        Return True
    End Function

    ' Date = kiedy [przed Now] - oznacza kiedy była ostatnia synchronizacja rozrachunków FK.
    ' Jeśli funkcja zwraca False, to jego wartość jest niewiarygodna.
    Public Function OstSynchroFkMs(ByVal _ms As Integer, ByRef _kiedy As Date) As Boolean
        modul_ = "FK"
        ' The period key is the year followed by the month in two digits, so month 3 ends in 03.
        Return OstSynchro(Rok.ToString & _ms.ToString("00"), _kiedy)
    End Function

    ''' <summary>
    ''' Checks each month in order and sums the stored durations of the months that need a copy into
    ''' _ile_sekund as an estimate. _wynik is True when any month needs a copy, and _ost_synchro
    ''' receives the latest success over all months.
    ''' </summary>
    Public Function WymaganeSynchroFk(ByRef _ost_synchro As Date, ByRef _ile_sekund As Long, ByRef _wynik As Boolean) As Boolean
        _wynik = False
        Dim ile_sekund As Long
        If Not OstSynchroFk(_ost_synchro) Then Return False
        _ile_sekund = 0
        modul_ = "FK"
        Dim ms As Integer
        Dim pot As Boolean
        For ms = 1 To 12
            If Not WymaganeSynchroFkMs(ms, ile_sekund, pot) Then Return False
            If pot Then
                _wynik = True
                _ile_sekund += ile_sekund
            Else
                If ile_sekund < 0 Then
                    ' Za mało danych, żeby można było określić rzeczywiste czasy.
                    Exit For
                End If
            End If
        Next
        Return True
    End Function

    Public Function WymaganeSynchroFkMs(ByVal _ms As Integer, ByRef _ile_sekund As Long, ByRef _wynik As Boolean) As Boolean
        Dim okr As String = Rok.ToString & _ms.ToString("00")
        _ile_sekund = 0
        ' The Fox table name is fk__ plus the last two digits of the year and the month; the SQL
        ' target is always ObrotyFk.
        Dim stan As Synchronizator.StanSynchronizacji = StanSynchro(okr, "fk__" & okr.Substring(2), "ObrotyFk")
        ' Aktualne, SqlNowszy, SqlPusty and WTrakcie all count as not needing a copy here.
        If stan = Synchronizator.StanSynchronizacji.FoxNowszy Or stan = Synchronizator.StanSynchronizacji.Przerwana Then
            If Not CzasSynchro(okr, _ile_sekund) Then Return False
            _wynik = True
        ElseIf stan = Synchronizator.StanSynchronizacji.Blad Then
            Return False
        Else
            _wynik = False
        End If
        Return True
    End Function

    Public Function SynchrObrotyFk(Optional ByVal _bezwarunkowo As Boolean = False) As Boolean
        ' All twelve months.
        Return SynchrObrotyFkDoMs(12, _bezwarunkowo)
    End Function

    ' Synchronizuje moduł Fk od miesiąca 1 do podanego w argumencie _ms. _ms = 0 - nie synchronizuje.
    Public Function SynchrObrotyFkDoMs(ByVal _ms As Integer, ByVal _bezwarunkowo As Boolean) As Boolean
        Dim ms As Integer
        Dim wynik As Boolean = False
        Using monit As New MonitorCloser("Import obrotów FK", , Not pokazac_mon)
            Monitor.ZmienTekst("Proszę czekać")
            ' 48 steps equal 12 months times 4 phases, which is what the months add. If the bar
            ' cannot be lit, wynik stays False.
            If Not Monitor.ZapalPasek(48) Then
            Else
                modul_ = "FK"
                For ms = 1 To _ms
                    ' Stops at the first month that fails; the months before it stay imported.
                    If Not SynchrObrotyFkMs(ms, _bezwarunkowo) Then GoTo zamknij
                Next
                wynik = True
            End If
zamknij:
            ' Both connections are closed at the end on every path, and errors from closing are
            ' ignored.
            Try
                conn_sql.Close()
                conn_fox.Close()
            Catch ex As Exception
            End Try
        End Using
        Return wynik
    End Function

    ''' <summary>
    ''' Imports one FK month into ObrotyFk. PotwImport decides and writes the lock, the month's rows
    ''' are deleted from ObrotyFk, the Fox table for the month is appended with przetworz_obroty as
    ''' the row handler, and KoniecSynchro records the outcome.
    ''' </summary>
    Public Function SynchrObrotyFkMs(ByVal _ms As Integer, ByVal _bezwarunkowo As Boolean) As Boolean
        Dim wynik As Boolean = False
        Using monit As New MonitorCloser("Import obrotów FK", , Not pokazac_mon)
            Monitor.ZmienTekst("Proszę czekać ...")
            If rok_ = 0 Then Throw New ArgumentNullException("Nie ustawiono roku księgowego w obiekcie Synchronizator.")
            If Not Monitor.ZapalPasek(KopiujTabeleFox_LiczbaFaz) Then Return False
            Welnonex.Stoper.StartPom()
            Dim okr As String = Rok.ToString & _ms.ToString("00")
            Dim s As String = _ms.ToString("00") & "." & Rok.ToString
            Monitor.ZmienNaglowek("Import obrotów FK - Miesiąc: " & s)
            s = "Miesiąc: ^+" & s & "^-"
            Dim czas_synchro As Long
            If Not CzasSynchro(okr, czas_synchro) Then Return False
            ' Shows an end estimate from the last stored duration, without the 10% padding used in
            ' SynchroFOX.
            If czas_synchro > 0 Then
                Dim kiedy As Date
                kiedy = DateAdd(DateInterval.Second, czas_synchro, Now)
                s &= ", koniec ok. " & kiedy.ToString("HH:mm")
            End If
            If Not Monitor.ZmienTekst(s) Then Return False
            Dim tabela_fox As String = "fk__" & Rok.ToString.Substring(2) & _ms.ToString("00")
            Dim nalezy_importowac As Boolean
            ' With _auto_pocz True, the lock is written inside PotwImport whenever the import goes
            ' ahead.
            If Not PotwImport(okr, tabela_fox, "obrotów miesiąca " & Rok.ToString & "." & _ms.ToString("00"), nalezy_importowac, _bezwarunkowo, True) Then Return False
            If nalezy_importowac Then
                ' Only this month's rows are removed, so KopiujTabeleFox is called with _dopisac
                ' True and the rest of ObrotyFk is kept.
                s = "DELETE FROM ObrotyFk WHERE rok=" & rok_.ToString & " And miesiac=" & _ms.ToString
                If Not WykonajSQL(s, conn_sql, obsluga_bledow, 300) Then Return False
                AddHandler PoPobraniuZeZrodla, AddressOf przetworz_obroty
                Dim res As Boolean = KopiujTabeleFox(tabela_fox, "ObrotyFk", True, 0)
                RemoveHandler PoPobraniuZeZrodla, AddressOf przetworz_obroty
                If Not KoniecSynchro(okr, res) Then Return False
                If Not res Then Return False
            Else
                ' A skipped month still advances the bar by its four phases, so the 48-step bar
                ' stays in line.
                If Not Monitor.ZwiekszPasek(KopiujTabeleFox_LiczbaFaz) Then Return False
            End If
            Welnonex.Stoper.StopPom()
            wynik = True
        End Using
        Return wynik
    End Function

    ''' <summary>
    ''' Cleans the FK rows in place before they are written. Blank year, month and period fields
    ''' become null, rok and zarok pass through Rok2000, text fields are trimmed, and a3 must parse
    ''' as a Long or it becomes 0.
    ''' </summary>
    Private Sub przetworz_obroty(ByVal sender As Object, ByVal e As SynchrKopiowaniePoPobraniu)
        Dim w As DataRow
        For Each w In e.Tabela.Rows
            If Not w.IsNull("rok") Then
                If CStr(w("rok")).Trim = "" Then
                    w("rok") = DBNull.Value
                Else
                    w("rok") = Rok2000(CStr(w("rok"))).ToString
                End If
            End If
            If Not w.IsNull("miesiac") AndAlso CStr(w("miesiac")).Trim = "" Then w("miesiac") = DBNull.Value
            If Not w.IsNull("zarok") Then
                If CStr(w("zarok")).Trim = "" Then
                    w("zarok") = DBNull.Value
                Else
                    w("zarok") = Rok2000(CStr(w("zarok"))).ToString
                End If
            End If
            If Not w("zamies") Is DBNull.Value AndAlso w("zamies").ToString.Trim = "" Then w("zamies") = DBNull.Value
            If Not w("konto") Is DBNull.Value Then w("konto") = w("konto").ToString.Trim
            If Not w("a2") Is DBNull.Value Then w("a2") = w("a2").ToString.Trim
            If Not w("a1") Is DBNull.Value Then w("a1") = w("a1").ToString.Trim
            If Not w("mpk") Is DBNull.Value Then w("mpk") = w("mpk").ToString.Trim
            If Not w("opis") Is DBNull.Value Then w("opis") = w("opis").ToString.Trim
            If Not w("a3") Is DBNull.Value Then
                If nzS(w("a3")).Trim = "" Then
                    w("a3") = DBNull.Value
                Else
                    Try
                        ' The parse only validates: the parsed value is discarded and the text
                        ' stays as it is.
                        Dim l As Long = Long.Parse(CStr(w("a3")))
                    Catch ex As Exception
                        If pytac_o_bledy Then
                            Dim s As String
                            s = "Dokument ^+" & nzS(w("jak")) & "^- nr ^+" & nzS(w("a1")) & "^- ma nieprawidłowy nr wg segregatora: [^+" & w("a3").ToString.Trim & "^-].|"
                            s &= "Inne informacje:|"
                            s &= "    Konto: ^+" & nzS(w("konto")) & "^-|"
                            s &= "    Kontrahent: ^+" & nzS(w("a2")) & "^-|"
                            s &= "    Wn: ^+" & nzD(w("wn")).ToString("n") & "^-|"
                            s &= "    Ma: ^+" & nzD(w("ma")).ToString("n") & "^-|"
                            s &= "    Rejestr: ^+" & nzS(w("rej")) & "." & nzS(w("rejn")) & "^-|"
                            s &= "    MPK: ^+" & nzS(w("mpk")) & "^-|"
                            s &= "    Opis: ^I+" & nzS(w("opis")) & "^I-|"
                            s &= "Przyjęto nr wg segregatora o wartości ^+0^-. Ewentualnie można dokonać korekty w systemie FK i wykonać ponownie import danych z FK. Zaimportowany zostanie jedynie korygowany miesiąc."
                            Dim d As New PytekOpcje(MessageBoxButtons.AbortRetryIgnore, MessageBoxDefaultButton.Button2, MessageBoxIcon.Information)
                            ' Abort ends the whole copy, because KopiujTabeleFox catches
                            ' OperacjaPrzerwanaException around this event. Ignore stops further
                            ' questions, and Retry goes on with a3 set to 0.
                            Dim r As DialogResult = ZennoMex.Pytek(s, d, "Import FK", "&Przerwij", "&Ok", "&Nie pytaj", 1, 2)
                            Select Case r
                                Case DialogResult.Abort
                                    Throw New OperacjaPrzerwanaException("Przerwane przez użytkownika.")
                                Case DialogResult.Retry
                                Case DialogResult.Ignore
                                    pytac_o_bledy = False
                            End Select
                        End If
                        w("a3") = 0
                    End Try
                End If
            End If
        Next
        ' AcceptChanges makes the edited values the originals, and those are what the Update bound
        ' to DeleteCommand writes. Without it, the deleted rows would carry the values as they
        ' were read from Fox.
        e.Tabela.AcceptChanges()
    End Sub
#End Region

#Region " Kontrahenci "
    Public Function OstSynchroKontr(ByRef _kiedy As Date) As Boolean
        ' "Kontrahenci" is both the Modul key and the SQL table name that SynchroFOX copies into
        ' modul_, so both paths use the same bookkeeping row.
        modul_ = "Kontrahenci"
        Return OstSynchro("", _kiedy)
    End Function

    Public Function StanSynchroKontr() As StanSynchronizacji
        modul_ = "Kontrahenci"
        Return StanSynchro("", "kontrahe", "Kontrahenci")
    End Function

    Public Function SynchroKontr(ByVal _ile_max_dni As Integer) As Boolean
        Return SynchroFOX("kontrahe", "Kontrahenci", _ile_max_dni, "Aktualizacja listy kontrahentów", AddressOf przetworz_kontr)
    End Function

    ''' <summary>
    ''' Asks the user only inside a window: when _ile_max_dni_monit is positive and smaller than
    ''' _ile_max_dni_auto, data aged between the two limits brings up a question. With limits of 30
    ''' and 7 and the last update 10 days ago, the user is asked; declining returns True without
    ''' copying, and accepting forces the import. Outside the window the call falls back to
    ''' wykonaj_sync_kontr, which is forced only when _ile_max_dni_auto is negative.
    ''' </summary>
    Public Function SynchroKontr(ByVal _ile_max_dni_auto As Integer, ByVal _ile_max_dni_monit As Integer) As Boolean
        If _ile_max_dni_monit > 0 And _ile_max_dni_monit < _ile_max_dni_auto Then
            Dim stan As StanSynchronizacji = StanSynchroKontr()
            If stan <> StanSynchronizacji.Aktualne And stan <> StanSynchronizacji.SqlNowszy Then
                Dim kiedy As Date
                If Not OstSynchroKontr(kiedy) Then Return False
                If kiedy.AddDays(_ile_max_dni_monit) <= Date.Now.Date And kiedy.AddDays(_ile_max_dni_auto) >= Date.Now.Date Then
                    If Not TakNie("Lista kontrahentów jest nieaktualna. Ostatnia aktualizacja miała miejsce ^+" & kiedy.ToShortDateString & "^-.|Czy chcesz zaktualizować listę kontrahentów teraz?") Then
                        Return True
                    Else
                        Return wykonaj_sync_kontr(True)
                    End If
                End If
            End If
        End If
        Dim bezwarunkowo As Boolean = False
        If _ile_max_dni_auto < 0 Then bezwarunkowo = True : _ile_max_dni_auto = 0
        Return wykonaj_sync_kontr(bezwarunkowo)
    End Function

    ''' <summary>
    ''' PotwImport handles a lock left by anyone and the timestamp check, and SynchroFOX does the
    ''' copy itself.
    ''' </summary>
    Private Function wykonaj_sync_kontr(ByVal _bezwarunkowo As Boolean) As Boolean
        modul_ = "Kontrahenci"
        Dim nalezy_importowac As Boolean = False
        If Not PotwImport("", "kontrahe", "(aktualizacji) kontrahentów", nalezy_importowac, _bezwarunkowo) Then
            Return False
        Else
            If Not nalezy_importowac Then Return True
            ' The lock written here makes StanSynchro inside SynchroFOX report WTrakcie, so a
            ' negative day limit forces the copy.
            If Not PoczSynchro("") Then Return False
            Dim ok As Boolean = SynchroFOX("kontrahe", "Kontrahenci", -1, "Aktualizacja listy kontrahentów", AddressOf przetworz_kontr)
            ' The result of this KoniecSynchro is not checked; ok is returned as it is.
            KoniecSynchro("", ok)
            Return ok
        End If

    End Function

    ' Ta procedura służy do wyciągania nazwy i numeru rachunku bankowego.
    Private Sub przetworz_kontr(ByVal sender As Object, ByVal e As SynchrKopiowaniePoPobraniu)
        e.Tabela.Columns.Add("Nazwa", GetType(String))
        e.Tabela.Columns.Add("NrRachunku", GetType(String))
        Dim w As DataRow
        For Each w In e.Tabela.Rows
            ' nazwa1 "ABC ", an empty nazwa2 and nazwa4 "X" give "ABC  X": the inner double space
            ' stays, because the outer Trim applies only to the ends of the joined text.
            w("nazwa") = (NzS(w("nazwa1")).Trim & " " & NzS(w("nazwa2")).Trim & " " & NzS(w("nazwa4")).Trim).Trim
            w("symbol_k") = NzS(w("symbol_k")).Trim
            If Not w.IsNull("adr_bank") Then w("adr_bank") = NzS(w("adr_bank")).Trim
            If Not w.IsNull("adres") Then w("adres") = NzS(w("adres")).Trim
            If Not w.IsNull("miasto") Then w("miasto") = NzS(w("miasto")).Trim
            If Not w.IsNull("poczta") Then w("poczta") = NzS(w("poczta")).Trim
            If Not w.IsNull("nazwa3") Then w("nazwa3") = NzS(w("nazwa3")).Trim
            If Not w.IsNull("nr_konto") Then
                ' Spaces are removed throughout, so "12 3456 78" becomes "12345678".
                w("NrRachunku") = w("nr_konto").ToString.Trim.Replace(" ", "")
            End If
        Next
        ' As in przetworz_obroty, the edits must become the original values before KopiujTabeleFox
        ' marks the rows deleted.
        e.Tabela.AcceptChanges()
    End Sub
#End Region

#Region " MPK "
    Public Function OstSynchroMPK(ByRef _kiedy As Date) As Boolean
        modul_ = "MPK"
        Return OstSynchro("", _kiedy)
    End Function

    Public Function StanSynchroMPK() As StanSynchronizacji
        modul_ = "MPK"
        Return StanSynchro("", "mpk", "MPK")
    End Function

    Public Function SynchroMPK(ByVal _ile_max_dni As Integer) As Boolean
        Return SynchroFOX("mpk", "MPK", _ile_max_dni, "Aktualizacja katalogu MPK", AddressOf przetworz_mpk)
    End Function

    ' Ta procedura służy do upraszczania nazw MPK.
    Private Sub przetworz_mpk(ByVal sender As Object, ByVal e As SynchrKopiowaniePoPobraniu)
        Dim w As DataRow
        For Each w In e.Tabela.Rows
            ' Both columns are reassigned on every row, whether null or not, unlike the
            ' IsNull-guarded fields in przetworz_kontr.
            w("mpk") = NzS(w("mpk")).Trim
            w("nazwa_mpk") = NzS(w("nazwa_mpk")).Trim
        Next
        e.Tabela.AcceptChanges()
    End Sub
#End Region

    ''' <summary>
    ''' StanSynchro returns these values. SynchroFOX copies on SqlPusty, on Przerwana and on
    ''' FoxNowszy that is old enough, while WymaganeSynchroFkMs copies on FoxNowszy and Przerwana.
    ''' </summary>
    Public Enum StanSynchronizacji
        Aktualne ' tabela sql jest zgodna z tabelą fox
        FoxNowszy ' tabela fox jest nowsza od tabeli sql
        SqlNowszy ' tabela sql jest nowsza od tabeli fox
        SqlPusty ' tabela sql jest pusta
        WTrakcie ' w tej chwili jest wykonywana synchro
        ''' <summary>
        ''' Started and not finished, judged from the age of PoczSynchro.
        ''' </summary>
        Przerwana
        ''' <summary>
        ''' The bookkeeping could not be read, or the timestamps could not be compared.
        ''' </summary>
        Blad
    End Enum
    ''' <summary>
    ''' Opens only a closed connection, so repeated calls reuse the one already open.
    ''' </summary>
    Private Function otworz_sql() As Boolean
        If ConnOtwarte(conn_sql) Then Return True

        Return OtworzConn(conn_sql, obsluga_bledow)
    End Function

    Private Function otworz_fox() As Boolean
        ' An empty Fox path counts as success, and nothing is opened.
        If sciezka_fox = "" Then Return True
        If ConnOtwarte(conn_fox) Then Return True

        Return OtworzConn(conn_fox, obsluga_bledow)
    End Function

    Private Function pelna_tabela_fox(ByVal _tabela As String) As String
        ' Path of the .dbf file whose last write time StanSynchro and PotwImport compare with
        ' Wykonano.
        Return DodajPalke(sciezka_fox) & _tabela & ".dbf"
    End Function

    Private Function pelna_tabela_sql(ByVal _tabela As String) As String
        ' An empty table name gives server.database/user for connection messages; otherwise the
        ' result is server.database.table.
        If _tabela = "" Then
            Return serwer & "." & baza & "/" & uzyt
        Else
            Return serwer & "." & baza & "." & _tabela
        End If
    End Function

End Class
