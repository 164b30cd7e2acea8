Imports System.ComponentModel
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' Kontrolki list (WelnonexComboBox, WelnonexListBox, WelnonexListButton, WelnonexComboFormBoxNew,
''' WelnonexComboBoxDb), rejestr (TBListaParametrowReg) i lista MRU.
''' </summary>
Public Class ListyTests

    ''' <summary>
    ''' Registry path under HKEY_CURRENT_USER that is shared by the registry and MRU tests. Every
    ''' test that writes here removes the whole subtree in its Finally block, so each run starts
    ''' without stored values.
    ''' </summary>
    Private Const KLUCZ As String = "Software\WelnonexTests\Listy"

    ''' <summary>
    ''' Enum used as a list source in Zasada_ZrodloEnum. That test expects "Czerwony kolor|Zielony",
    ''' so a member's Description text is shown when present and the member name is shown otherwise.
    ''' </summary>
    Enum Kolor
        <Description("Czerwony kolor")> Czerwony = 1
        Zielony = 2
    End Enum

    ''' <summary>Formularz katalogu otwierany przyciskiem WelnonexComboFormBoxNew; zamyka się sam.</summary>
    Public Class Katalog
        Inherits Form
        ''' <summary>
        ''' These fields hold the constructor arguments so the test can inspect what the combo
        ''' passed in. ComboFormBoxNew_PrzyciskOtwieraFormKatalog expects Rodzic to be the host
        ''' form, Wartosc to be the current key (2L), and Param and Wynik to come from ParametryForm
        ''' {"p", wynik}.
        ''' </summary>
        Public Rodzic As Form, Wartosc As Object, Param As String, Wynik As DialogResult
        Public Sub New(ByVal r As Form, ByVal w As Object, ByVal p As String, ByVal wynik As DialogResult)
            Rodzic = r : Wartosc = w : Param = p : Me.Wynik = wynik
        End Sub
        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            ' Setting DialogResult is deferred with BeginInvoke until the modal loop is running.
            ' Assigning it on a form shown modally closes that form. The chosen result, OK or
            ' Cancel, decides whether AfterFormClick is raised.
            BeginInvoke(Sub() DialogResult = Wynik)
        End Sub
    End Class

    ''' <summary>
    ''' The table is named "T" so that the DataGridTableStyle with MappingName "T" in the registry
    ''' test applies to it. AcceptChanges leaves the three rows Unchanged, so the AutoRefresh tests
    ''' see only rows they add or delete afterwards as pending changes.
    ''' </summary>
    Private Shared Function Tabela() As DataTable
        Dim dt As New DataTable("T")
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nazwa")
        dt.Rows.Add(1, "Jeden") : dt.Rows.Add(2, "Dwa") : dt.Rows.Add(3, "Trzy")
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>Teksty pozycji pokazanych przez kontrolkę (ComboBox.Items / ListBox.Items).</summary>
    Private Shared Function Teksty(ByVal pozycje As IList) As String
        ' Each item's ToString is joined with "|" so a whole list can be compared with one string.
        ' An item with an empty description gives an empty segment, which is why
        ' Zasada_KolejnoscDodajPozycje expects a trailing "|".
        Return String.Join("|", pozycje.Cast(Of Object).Select(Function(o) o.ToString))
    End Function

    ''' <summary>Komunikat okna (mysz, klawiatura) przez WndProc kontrolki, jak z systemu.</summary>
    Private Shared Sub Msg(ByVal c As Control, ByVal m As Integer, ByVal wp As Integer, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0)
        ' lParam packs the client coordinates with y in the high word and x in the low word, as
        ' Windows does for mouse messages. For example, x = 5 and y = 15 give (15 << 16) Or 5 =
        ' 983045. Reading c.Handle creates the window handle if it does not exist yet.
        Dim ms As Message = Message.Create(c.Handle, m, New IntPtr(wp), New IntPtr((y << 16) Or x))
        ' WndProc is protected, so it is reached through reflection on the runtime type. Invoke
        ' still dispatches virtually, so the control's own override handles the message.
        c.GetType.GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {ms})
        ' Pumps the queue so that work the handler posted, such as BeginInvoke calls or focus
        ' changes, finishes before the caller asserts.
        Application.DoEvents()
    End Sub

    Private Shared Sub UsunKlucz()
        ' The False argument makes a missing key a no-op, so cleanup does not throw when a test
        ' failed before writing anything.
        Registry.CurrentUser.DeleteSubKeyTree(KLUCZ, False)
    End Sub

    ''' <summary>
    ''' Each case fills the same combo from a different kind of source and checks the shown
    ''' descriptions, Count, and lookup by key. DataView is sorted by nazwa ("Dwa|Jeden|Trzy").
    ''' DataRow keeps only id &gt; 1. Filtr hides id 2 after binding.
    ''' </summary>
    <Theory>
    <InlineData("DataTable", "Jeden|Dwa|Trzy", "Jeden")>
    <InlineData("DataView", "Dwa|Jeden|Trzy", "Jeden")>
    <InlineData("DataRow", "Dwa|Trzy", "Trzy")>
    <InlineData("Filtr", "Jeden|Trzy", "Trzy")>
    <InlineData("Delegat", "Jeden|Dwa|Trzy", "Trzy")>
    <InlineData("Tablica1", "Jeden|Dwa", "Dwa")>
    <InlineData("Tablica2", "Jeden|Dwa", "Dwa")>
    <InlineData("DodajPozycje", "Jeden|Dwa", "Dwa")>
    Public Sub ComboBox_WypelniaSieZeZrodla(ByVal rodzaj As String, ByVal oczekiwane As String, ByVal tekst As String)
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            Dim dt As DataTable = Tabela()
            ' The key is derived from the expected text: "Jeden" gives 1, "Dwa" gives 2, anything
            ' else gives 3. The array cases below override it with string keys, because array
            ' sources hold strings.
            Dim klucz As Object = If(tekst = "Jeden", 1, If(tekst = "Dwa", 2, 3))
            Select Case rodzaj
                Case "DataTable" : cb.UstalZrodlo(dt, dt.Columns("id"), dt.Columns("nazwa"))
                Case "DataView" : cb.UstalZrodlo(New DataView(dt, "", "nazwa", DataViewRowState.CurrentRows), "id", "nazwa")
                Case "DataRow" : cb.UstalZrodlo(dt.Select("id > 1"), "id", "nazwa")
                Case "Filtr" : cb.UstalZrodlo(dt, "id", "nazwa") : cb.ZrodloListyFiltr = "id <> 2"
                Case "Delegat"
                    cb.CreateStandardColumns("id", "nazwa")
                    cb.ZrodloListy = New ZrodloDanychListyDelegate(Function(fn) dt)
                Case "Tablica1"
                    cb.CreateOneColumn()
                    cb.ZrodloListy = New String() {"Jeden", "Dwa"}
                    klucz = "Dwa"
                Case "Tablica2"
                    cb.CreateStandardColumns()
                    cb.ZrodloListy = New String(,) {{"1", "Jeden"}, {"2", "Dwa"}}
                    klucz = "2"
                Case "DodajPozycje"
                    cb.CreateStandardColumns()
                    cb.DodajPozycje(1, "Jeden")
                    cb.DodajPozycje(2, "Dwa")
            End Select

            Assert.Equal(oczekiwane, Teksty(CType(cb, ComboBox).Items))
            ' Count must match the number of "|" segments. For example, "Dwa|Trzy" splits into 2
            ' parts, so Count must be 2.
            Assert.Equal(oczekiwane.Split("|"c).Length, cb.Count)
            cb.Value = klucz
            Assert.Equal(tekst, cb.Text)
            ' The base ComboBox items are the description strings themselves, so SelectedItem
            ' equals the displayed text.
            Assert.Equal(tekst, CType(cb, ComboBox).SelectedItem)
        End Using
    End Sub

    ''' <summary>
    ''' Key, text and index must stay paired whichever of them is set: Value, SelectedIndex or Text.
    ''' </summary>
    <Fact>
    Public Sub ComboBox_WartoscITekstWParze()
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            cb.UstalZrodlo(Tabela(), "id", "nazwa")
            Dim zmiany As New List(Of Object)
            AddHandler cb.ValueChanged, Sub() zmiany.Add(cb.Value)

            cb.Value = 2
            ' ValueChanged fires exactly once, and the Integer key 2 comes back as Long 2L. Keys
            ' read from an Integer column are held as Int64.
            Assert.Equal(New Object() {2L}, zmiany.ToArray)
            Assert.Equal("Dwa", cb.Text)
            Assert.Equal(1, cb.SelectedIndex)
            Assert.Equal("Dwa", cb.OpisWgWartosci(2))

            ' Wybór pozycji na liście (jak myszą) ustawia Value.
            cb.SelectedIndex = 2
            ' Choosing index 2 through the base ComboBox updates the key to the third row's id.
            Assert.Equal(3L, cb.Value)
            Assert.Equal("Trzy", cb.Text)

            ' Wpisany opis ustawia klucz.
            cb.Text = "Jeden"
            ' Assigning a description that exists in the list resolves its key and moves the
            ' selection to that item.
            Assert.Equal(1L, cb.Value)
            Assert.Equal(0, cb.SelectedIndex)
            Assert.False(cb.IsEmpty)
        End Using
    End Sub

    ''' <summary>
    ''' Runs the out-of-list case twice: once without a null entry, and once with NullValue 0 and
    ''' NullText "(brak)".
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ComboBox_WartoscSpozaListy_NullValueINullText(ByVal z_null As Boolean)
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            cb.UstalZrodlo(Tabela(), "id", "nazwa")
            cb.Value = 2
            If z_null Then
                cb.NullValue = 0
                cb.NullText = "(brak)"
                ' Przeladuj rebuilds the list so the NullText entry appears as item 0 before the
                ' real rows. Afterwards Value already reports NullValue (0L).
                cb.Przeladuj()
                Assert.Equal("(brak)|Jeden|Dwa|Trzy", Teksty(CType(cb, ComboBox).Items))
                Assert.Equal(0L, cb.Value)
                ' The value is restored to a real item so that the following assignment of 99
                ' starts from a valid selection, as in the other case.
                cb.Value = 2
            End If

            ' 99 matches no key. With a null entry the combo falls back to NullValue at index 0;
            ' without one it becomes empty, with Nothing, "" and index -1.
            cb.Value = 99
            If z_null Then
                Assert.Equal(0L, cb.Value)
                Assert.Equal("(brak)", cb.Text)
                Assert.Equal(0, cb.SelectedIndex)
            Else
                Assert.Null(cb.Value)
                Assert.True(cb.IsEmpty)
                Assert.Equal("", cb.Text)
                Assert.Equal(-1, cb.SelectedIndex)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Checks that StylTekstu sets DropDownStyle and that Enter moves focus only when EnterToTab is
    ''' on. The TextBox is the next control that receives focus.
    ''' </summary>
    <Fact>
    Public Sub ComboBox_StylTekstuIEnterToTab()
        Dim cb As New WelnonexComboBox, tb As New TextBox
        Using f As Form = Forma(cb, tb)
            cb.UstalZrodlo(Tabela(), "id", "nazwa")
            cb.StylTekstu = WelnonexComboBox.Styl.TylkoLista
            Assert.Equal(ComboBoxStyle.DropDownList, cb.DropDownStyle)
            cb.StylTekstu = WelnonexComboBox.Styl.TylkoListaZModyfikacjaTekstu
            Assert.Equal(ComboBoxStyle.DropDown, cb.DropDownStyle)

            Dim zatwierdzone As Integer = 0
            AddHandler cb.Validated, Sub() zatwierdzone += 1
            cb.Value = 2
            cb.Focus()
            ' &H100 is WM_KEYDOWN, and Keys.Enter is its virtual-key code in wParam.
            Msg(cb, &H100, Keys.Enter)
            ' Without EnterToTab, Enter leaves focus on the combo.
            Assert.True(cb.Focused)

            cb.EnterToTab = True
            Msg(cb, &H100, Keys.Enter)
            Assert.True(tb.Focused)
            ' Validated fires once, only when Enter moves focus away, and the key survives
            ' validation unchanged.
            Assert.Equal(1, zatwierdzone)
            Assert.Equal(2L, cb.Value)
        End Using
    End Sub

    ''' <summary>
    ''' AutoRefresh follows the source table. Plain row edits are not applied; the list is rebuilt
    ''' when the table commits its changes.
    ''' </summary>
    <Fact>
    Public Sub ComboBox_AutoRefreshPoZatwierdzeniuZmian()
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            Dim dt As DataTable = Tabela()
            cb.StylTekstu = WelnonexComboBox.Styl.TylkoLista
            cb.UstalZrodlo(dt, "id", "nazwa")
            cb.AutoRefresh = True
            ' AutoRefreshTable exposes the table being watched, and it is cleared when AutoRefresh
            ' is switched off (see the end of the test).
            Assert.Same(dt, cb.AutoRefreshTable)
            cb.Value = 3

            dt.Rows.Add(4, "Cztery")
            ' Adding a row without AcceptChanges does not refresh the list yet, so Count stays 3.
            Assert.Equal(3, cb.Count)
            dt.AcceptChanges()
            ' After the commit, "Cztery" is appended and the selected key 3 is still shown at
            ' index 2.
            Assert.Equal("Jeden|Dwa|Trzy|Cztery", Teksty(CType(cb, ComboBox).Items))
            ' Wybór zostaje widoczny po odświeżeniu.
            Assert.Equal(3L, cb.Value)
            Assert.Equal("Trzy", cb.Text)
            Assert.Equal(2, cb.SelectedIndex)

            ' Usunięty wiersz znika po zatwierdzeniu (AcceptChanges zatwierdza wiersze po kolei).
            dt.Rows(1).Delete()
            dt.AcceptChanges()
            ' The deleted row "Dwa" disappears after the commit, and the selection "Trzy" stays
            ' shown.
            Assert.Equal("Jeden|Trzy|Cztery", Teksty(CType(cb, ComboBox).Items))
            Assert.Equal("Trzy", cb.Text)

            cb.AutoRefresh = False
            Assert.Null(cb.AutoRefreshTable)
        End Using
    End Sub

    ''' <summary>
    ''' Simulates typing over the fully selected description. Edytowalny resolves "Jeden" to key 1L.
    ''' TylkoListaZModyfikacjaTekstu keeps "Xyz" as text with no key, because no item has that
    ''' description.
    ''' </summary>
    <Theory>
    <InlineData(WelnonexComboBox.Styl.Edytowalny, "Jeden", 1L)>
    <InlineData(WelnonexComboBox.Styl.TylkoListaZModyfikacjaTekstu, "Xyz", Nothing)>
    Public Sub ComboBox_PisanieNaWybranejPozycji(ByVal styl As WelnonexComboBox.Styl, ByVal wpisany As String, ByVal klucz As Object)
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            cb.StylTekstu = styl
            cb.UstalZrodlo(Tabela(), "id", "nazwa")
            cb.Value = 2
            cb.Focus()
            ' SelectAll makes the first typed character replace "Dwa" rather than be inserted into
            ' it.
            cb.SelectAll()
            ' Tekst wpisany na zaznaczony opis zostaje; klucz idzie za tekstem (Nothing, gdy brak pozycji).
            For Each z As Char In wpisany
                ' &H102 is WM_CHAR, and wParam carries the character code of the typed character.
                Msg(cb, &H102, AscW(z))
            Next
            Assert.Equal(wpisany, cb.Text)
            Assert.Equal(klucz, cb.Value)
        End Using
    End Sub

    ''' <summary>
    ''' When the selected row is deleted and committed, the rebuilt list no longer holds key 2, so
    ''' the selection is cleared to Nothing and "".
    ''' </summary>
    <Fact>
    Public Sub ComboBox_AutoRefreshPoUsunieciuWybranegoWiersza()
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            Dim dt As DataTable = Tabela()
            cb.UstalZrodlo(dt, "id", "nazwa")
            cb.AutoRefresh = True
            cb.Value = 2
            ' Wybrany wiersz usunięty z tabeli: po odświeżeniu wybór jest pusty.
            dt.Rows(1).Delete()
            dt.AcceptChanges()
            Assert.Equal("Jeden|Trzy", Teksty(CType(cb, ComboBox).Items))
            Assert.Null(cb.Value)
            Assert.Equal("", cb.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Writes MRU entries in one control instance and reads them back in a fresh one through the
    ''' same registry key and parameter name "mru".
    ''' </summary>
    <Fact>
    Public Sub ComboBox_ListaMRU_WyborZapamietanyMiedzyUruchomieniami()
        Try
            Dim reg As New TBListaParametrowReg(Registry.CurrentUser, KLUCZ)
            Dim cb As New WelnonexComboBox, tb As New TextBox
            Using f As Form = Forma(cb, tb)
                cb.CreateStandardColumns()
                cb.ListaMRU = New ListaMRU(reg, "mru")
                cb.DodajPozycje(1, "Jeden")
                cb.DodajPozycje(2, "Dwa")
                cb.Focus()
                cb.Value = 2
                ' Focus is moved away after choosing key 2. The second run shows "Dwa" in the list
                ' even though it is never added as an item there.
                tb.Focus()
                Application.DoEvents()
                ' Wiersz podany przez obsługę AddToMRU jest zapisywany tak, jak go podano.
                AddHandler cb.AddToMRU, Sub(s, e) e.Linia = New String() {"1", "Jeden (MRU)"}
                cb.Value = 1
                ' DodajDoMRU records the current key 1 explicitly, which makes it the most recent
                ' entry.
                cb.DodajDoMRU()
            End Using

            ' Następne uruchomienie: lista z MRU, ostatni wybór pierwszy.
            Dim cb2 As New WelnonexComboBox
            Using f As Form = Forma(cb2)
                cb2.CreateStandardColumns()
                cb2.ListaMRU = New ListaMRU(reg, "mru")
                ' The list is built from the MRU alone, with the latest choice first.
                Assert.Equal("Jeden (MRU)|Dwa", Teksty(CType(cb2, ComboBox).Items))
                ' Keys loaded back from the registry are strings, so the lookup uses "2", not 2.
                cb2.Value = "2"
                Assert.Equal("Dwa", cb2.Text)
            End Using
        Finally
            UsunKlucz()
        End Try
    End Sub

    <Fact>
    Public Sub ComboBox_ListaMRU_UsuwaWierszeBezOpisu()
        Try
            Dim reg As New TBListaParametrowReg(Registry.CurrentUser, KLUCZ)
            ' The stored value holds lines separated by vbLf, each line being a key and a
            ' description separated by vbTab. Line "2" has an empty description, and line "3" has
            ' no tab at all.
            reg.ZapiszParam("mru", "1" & vbTab & "Jeden" & vbLf & "2" & vbTab & vbLf & "3" & vbLf & "4" & vbTab & "Cztery")
            Dim cb As New WelnonexComboBox
            cb.CreateStandardColumns()
            Dim mru As New ListaMRU(reg, "mru")
            ' ListaMRU on its own counts every stored line, including the incomplete ones.
            Assert.Equal(4, mru.Count)
            cb.ListaMRU = mru
            ' Assigning the MRU to a two-column combo drops the lines without a description, so 4
            ' lines become 2.
            Assert.Equal(2, mru.Count)
            Assert.Equal("Jeden|Cztery", Teksty(CType(cb, ComboBox).Items))
            ' The pruned list is written back to the registry in the same tab/line-feed format.
            Assert.Equal("1" & vbTab & "Jeden" & vbLf & "4" & vbTab & "Cztery", reg.PobParam("mru"))
        Finally
            UsunKlucz()
        End Try
    End Sub

    ''' <summary>
    ''' Every control type stores its settings through the same TBListaParametrowReg. Each value is
    ''' changed after saving, and reading it back must restore the saved state.
    ''' </summary>
    <Fact>
    Public Sub Rejestr_ZapisIOdczytUstawienKontrolek()
        Dim reg As New TBListaParametrowReg(Registry.CurrentUser, KLUCZ)
        Dim cb As New WelnonexComboBox
        Dim dg As New WelnonexDataGrid With {.Width = 400, .Height = 100}
        Dim lv As New WelnonexListView With {.View = View.Details, .Top = 150, .Width = 300}
        Dim tv As New WelnonexTreeView With {.Name = "tv", .Top = 250}
        Try
            Using f As Form = Forma(cb, dg, lv, tv)
                ' Brak parametru lub klucza: pusty tekst; odczyt z HKEY_CLASSES_ROOT nie tworzy klucza.
                Assert.Equal("", reg.PobParam("brak"))
                Assert.Equal("", New TBListaParametrowReg(Registry.ClassesRoot, ".welnonextest").PobParam(""))
                ' Reading from HKEY_CLASSES_ROOT must not create the key as a side effect.
                Assert.Null(Registry.ClassesRoot.OpenSubKey(".welnonextest"))

                cb.UstalZrodlo(Tabela(), "id", "nazwa")
                cb.Value = 2
                cb.ZapiszDoRejestru(Me, reg, "cb")
                ' The combo stores the description, not the key. Reading it back resolves "Dwa" to
                ' key 2L.
                Assert.Equal("Dwa", reg.PobParam("cb"))
                cb.Value = 1
                cb.CzytajZRejestru(Me, reg, "cb")
                Assert.Equal(2L, cb.Value)

                ' MappingName "T" matches the table name from Tabela, so these column styles apply
                ' to the bound table.
                Dim ts As New DataGridTableStyle With {.MappingName = "T"}
                ts.GridColumnStyles.Add(New DataGridTextBoxColumn With {.MappingName = "id", .Width = 50})
                ts.GridColumnStyles.Add(New DataGridTextBoxColumn With {.MappingName = "nazwa", .Width = 60})
                dg.TableStyles.Add(ts)
                dg.DataSource = Tabela()
                dg.ZapiszDoRejestru(Me, reg, "dg")
                ts.GridColumnStyles(0).Width = 10
                ts.GridColumnStyles(1).Width = 20
                dg.CzytajZRejestru(Me, reg, "dg")
                Assert.Equal(50, ts.GridColumnStyles(0).Width)
                Assert.Equal(60, ts.GridColumnStyles(1).Width)

                lv.Columns.Add("A", 40)
                lv.Columns.Add("B", 70)
                lv.ZapiszDoRejestru(Me, reg, "lv")
                lv.Columns(0).Width = 5
                lv.Columns(1).Width = 6
                lv.CzytajZRejestru(Me, reg, "lv")
                Assert.Equal(40, lv.Columns(0).Width)
                Assert.Equal(70, lv.Columns(1).Width)

                tv.Nodes.Add("X").Nodes.Add("Y")
                tv.Nodes.Add("Z")
                ' Tree paths use "\" between node texts. "X\Y" selects child Y under root X.
                tv.SelectedPath = "X\Y"
                tv.SavePath(reg)
                ' Selecting Z first ensures that LoadPath really restores the selection instead of
                ' leaving it unchanged.
                tv.SelectedNode = tv.Nodes(1)
                tv.LoadPath(reg)
                Assert.Equal("X\Y", tv.SelectedPath)
            End Using

            ' Odczyt między uruchomieniami: nowy obiekt czyta te same wartości.
            Dim ds As New DsKontrolki
            ' A new TBListaParametrowReg reads the stored ListView layout as DataSet XML under
            ' "lv:Kolumny". Row 1 describes column "B" with width 70 and index 1.
            ds.ReadXml(New StringReader(New TBListaParametrowReg(Registry.CurrentUser, KLUCZ).PobParam("lv:Kolumny")))
            Dim r As DsKontrolki.KolumnyRow = ds.Kolumny.Rows(1)
            Assert.Equal({"", "B", "70", "1"}, {r.ModulNZ, r.NazwaNZ, CStr(r.SzerokoscNz), CStr(r.IndexNZ)})
        Finally
            UsunKlucz()
        End Try
    End Sub

    ''' <summary>
    ''' Three columns with widths 0, 60 and 50. The items show nazwa and kwota joined with ", ", and
    ''' the key is the id.
    ''' </summary>
    <Fact>
    Public Sub ListBox_KolumnyWartoscIZatwierdzenie()
        Dim lb As New WelnonexListBox With {.DrawMode = DrawMode.OwnerDrawFixed, .AutoSzerokosc = False, .Width = 200, .Height = 60, .BorderStyle = BorderStyle.None}
        Using f As Form = Forma(lb)
            lb.Columns.Add(New WelnonexColumnHeader("", 0, "id"))
            lb.Columns.Add(New WelnonexColumnHeader("", 60, "nazwa"))
            lb.Columns.Add(New WelnonexColumnHeader("", 50, "kwota", "", HorizontalAlignment.Right))
            lb.SetColumns(0, 1, 2)
            Dim dt As New DataTable
            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("nazwa")
            dt.Columns.Add("kwota", GetType(Decimal))
            dt.Rows.Add(1, "Jeden", 10D) : dt.Rows.Add(2, "Dwa", 20D) : dt.Rows.Add(3, "Trzy", 30D)
            lb.ZrodloListy = dt
            Assert.Equal(3, lb.Count)
            Assert.Equal("Jeden, 10", lb.Items(0))

            ' Kolumny rysowane przez kontrolkę: kreska po kolumnie nazwy, kwota przy prawej krawędzi.
            Dim bmp As New Bitmap(200, 60)
            lb.DrawToBitmap(bmp, New Rectangle(0, 0, 200, 60))
            ' ciemne counts the x positions in the range [x0, x1) where any pixel of the first
            ' item row has red below 100, which is treated as dark.
            Dim ciemne = Function(x0 As Integer, x1 As Integer) Enumerable.Range(x0, x1 - x0).Count(Function(x) Enumerable.Range(0, lb.ItemHeight).Any(Function(y) bmp.GetPixel(x, y).R < 100))
            ' The whole height of the first row is dark at x = 60, which is the separator line
            ' right after the 60-pixel name column.
            Assert.True(Enumerable.Range(0, lb.ItemHeight).All(Function(y) bmp.GetPixel(60, y).R < 100))
            Assert.True(ciemne(0, 59) > 0)
            ' No dark pixels between the separator and x = 150. Together with the check on 180–199
            ' below, this shows the amount is drawn against the right edge.
            Assert.Equal(0, ciemne(61, 150))
            Assert.True(ciemne(180, 200) > 0)

            Dim zatwierdzone As New List(Of Object)
            AddHandler lb.Validated, Sub() zatwierdzone.Add(lb.Value)
            lb.Value = 3
            ' Assigning key 3 selects the third row, index 2.
            Assert.Equal(2, lb.SelectedIndex)
            Assert.Equal("Trzy, 30", lb.OpisWgWartosci(lb.Value))

            ' Kliknięcie pozycji i Enter zatwierdzają wybór.
            Dim y0 As Integer = lb.ItemHeight + 2
            ' &H201 and &H202 are the left-button down and up messages; wParam 1 marks the left
            ' button as pressed.
            Msg(lb, &H201, 1, 5, y0)
            Msg(lb, &H202, 0, 5, y0)
            Assert.Equal(2L, lb.Value)
            ' A click raises Validated with the new key even though focus never leaves the list.
            Assert.Equal(2L, zatwierdzone.Last)
            lb.SelectedIndex = 0
            ' &H101 is WM_KEYUP. Releasing Enter on index 0 validates with key 1L.
            Msg(lb, &H101, Keys.Enter)
            Assert.Equal(1L, zatwierdzone.Last)
        End Using
    End Sub

    ''' <summary>
    ''' The button opens a popup list directly under itself. Click is raised only after an item is
    ''' chosen, not when the popup opens.
    ''' </summary>
    <Fact>
    Public Sub ListButton_WyborZListyPodPrzyciskiem()
        Dim bt As New WelnonexListButton With {.Top = 10}
        bt.CreateStandardColumns()
        bt.DodajPozycje(1, "Jeden")
        bt.DodajPozycje(2, "Dwa")
        bt.DodajPozycje(3, "Trzy")
        Using f As Form = Forma(bt)
            Dim klikniecia As New List(Of Object)
            AddHandler bt.Click, Sub() klikniecia.Add(bt.Value)
            bt.PerformClick()
            Application.DoEvents()
            Dim okno As Form = bt.ListBox.FindForm
            Assert.True(okno.Visible)
            ' The popup's top edge is at the button's bottom edge in screen coordinates.
            Assert.Equal(bt.PointToScreen(Point.Empty).Y + bt.Height, okno.Top)
            ' The popup height is three item heights plus 2 pixels.
            Assert.Equal(bt.ListBox.ItemHeight * 3 + 2, okno.Height)
            Assert.Empty(klikniecia)

            Dim y0 As Integer = bt.ListBox.ItemHeight + 2
            ' The click lands on the second popup row, so Click reports key 2L and the popup
            ' hides.
            Msg(bt.ListBox, &H201, 1, 5, y0)
            Msg(bt.ListBox, &H202, 0, 5, y0)
            Assert.Equal(New Object() {2L}, klikniecia.ToArray)
            Assert.False(okno.Visible)
        End Using
    End Sub

    ''' <summary>
    ''' The button inside the combo opens FormKatalog modally. AfterFormClick is raised only when
    ''' the form closes with OK.
    ''' </summary>
    <Theory>
    <InlineData(DialogResult.OK, True)>
    <InlineData(DialogResult.Cancel, False)>
    Public Sub ComboFormBoxNew_PrzyciskOtwieraFormKatalog(ByVal wynik As DialogResult, ByVal zdarzenie As Boolean)
        Dim cf As New WelnonexComboFormBoxNew
        cf.CreateStandardColumns()
        cf.DodajPozycje(1, "Jeden")
        cf.DodajPozycje(2, "Dwa")
        cf.FormKatalog = GetType(Katalog)
        cf.ParametryForm = New Object() {"p", wynik}
        cf.StylTekstu = WelnonexComboBox.Styl.TylkoLista
        Using f As Form = Forma(cf)
            ' StylTekstu is passed on to the inner WelnonexComboBox, where TylkoLista gives
            ' DropDownList.
            Assert.Equal(ComboBoxStyle.DropDownList, cf.Controls.OfType(Of WelnonexComboBox).Single.DropDownStyle)
            cf.Value = 2
            Assert.Equal("Dwa", cf.Text)
            Dim otwarty As Katalog = Nothing
            AddHandler cf.AfterFormClick, Sub(s, e) otwarty = e.Form
            ' The inner Button is clicked directly. ShowDialog returns once Katalog sets its
            ' result.
            cf.Controls.OfType(Of Button).Single.PerformClick()
            Assert.Equal(zdarzenie, otwarty IsNot Nothing)
            If zdarzenie Then
                Assert.Same(f, otwarty.Rodzic)
                Assert.Equal(2L, otwarty.Wartosc)
                Assert.Equal("p", otwarty.Param)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Fill succeeds with nothing to do when no SQL is set. An ODBC connection is rejected, and a
    ''' SqlConnection to an unreachable server ends with an empty list.
    ''' </summary>
    <Fact>
    Public Sub ComboBoxDb_BezSerwera()
        Dim cb As New WelnonexComboBoxDb
        cb.CreateStandardColumns("id", "nazwa")
        Assert.True(cb.Fill())
        cb.SQL = "SELECT id, nazwa FROM T"
        cb.Connection = New Odbc.OdbcConnection()
        Assert.Throws(Of NotImplementedException)(Function() cb.Fill())

        ' SqlConnection: lista wypełniana przy ładowaniu formularza; serwer nie odpowiada - komunikat.
        cb.Connection = New SqlClient.SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=2;User ID=x;Password=y")
        Dim komunikat As String = Nothing
        ' The forms Timer ticks on the UI thread, including inside a modal loop. Every 100 ms it
        ' closes the newest modal window after saving its caption, which lets Forma return.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim okno As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(o) o.Modal)
                               If okno Is Nothing Then Return
                               komunikat = okno.Text
                               okno.Close()
                           End Sub
        t.Start()
        Using f As Form = Forma(cb)
            t.Stop()
            ' A modal window must have appeared before Forma returned, otherwise komunikat stays
            ' Nothing.
            Assert.NotNull(komunikat)
            Assert.Equal(0, cb.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Zasada_NormalizacjaKluczy()
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            cb.CreateStandardColumns()
            cb.DodajPozycje(5L, "Pięć")
            cb.DodajPozycje(CShort(7), "Siedem")
            cb.DodajPozycje(1.5!, "Półtora")
            cb.DodajPozycje(CByte(9), "Dziewięć")
            ' Both the Integer 5 and the Long 7L are found, because lookups are normalized in the
            ' same way as stored keys.
            Assert.True(cb.Items.ContainsKey(5))
            Assert.True(cb.Items.ContainsKey(7L))

            cb.Value = 5
            Assert.Equal(5L, cb.Value)
            Assert.Equal("Pięć", cb.Text)
            cb.Value = 7
            Assert.Equal(7L, cb.Value)
            cb.Value = 1.5R
            Assert.Equal(1.5R, cb.Value)
            cb.Value = 9
            Assert.Equal("Dziewięć", cb.Text)
            ' Decimal nie jest sprowadzany do Int64.
            cb.Value = 5D
            Assert.Null(cb.Value)
        End Using
    End Sub

    ''' <summary>
    ''' Duplicate keys keep only the first row, while duplicate descriptions are kept. Here key 1
    ''' maps to "A" and key 3 also shows "A".
    ''' </summary>
    <Fact>
    Public Sub Zasada_DuplikatyKluczyITekstow()
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            Dim dt As New DataTable
            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("nazwa")
            dt.Rows.Add(1, "A") : dt.Rows.Add(1, "B") : dt.Rows.Add(2, "C") : dt.Rows.Add(3, "A")
            cb.UstalZrodlo(dt, "id", "nazwa")
            ' Powtórzony klucz: zostaje pierwsza pozycja, lista i słowniki się zgadzają.
            Assert.Equal("A|C|A", Teksty(CType(cb, ComboBox).Items))
            ' Re-adding key 2 ("D") or key 1 ("E") is ignored, so the list and Count stay
            ' unchanged.
            cb.DodajPozycje(2, "D")
            Dim p As WelnonexComboBoxItem = cb.NewComboBoxItem()
            p.Add(1) : p.Add("E")
            cb.DodajPozycje(p)
            Assert.Equal("A|C|A", Teksty(CType(cb, ComboBox).Items))
            Assert.Equal(3, cb.Count)
            cb.Value = 2
            Assert.Equal("C", cb.Text)
            Assert.Equal(1, cb.SelectedIndex)
            ' Wspólny tekst: klucz odczytany z tekstu to pierwszy z nich.
            cb.Value = 3
            Assert.Equal(1L, cb.Value)
            Assert.Equal(0, cb.SelectedIndex)
        End Using
    End Sub

    ''' <summary>
    ''' Items are kept in the order added, whatever DodajPozycje overload is used. A key given
    ''' without a description is shown as its own text ("3").
    ''' </summary>
    <Fact>
    Public Sub Zasada_KolejnoscDodajPozycje()
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            cb.CreateStandardColumns()
            cb.DodajPozycje("b", "Bez")
            cb.DodajPozycje(3)
            cb.DodajPozycje(New Object() {"a", "Akacja"})
            Dim p As WelnonexComboBoxItem = cb.NewComboBoxItem()
            p.Add(10) : p.Add("Dziesięć")
            cb.DodajPozycje(p)
            Assert.Equal("Bez|3|Akacja|Dziesięć", Teksty(CType(cb, ComboBox).Items))
            For i As Integer = 0 To 3
                ' GetKeyIndex is the inverse of GetKeyByIndex for each position 0–3.
                Assert.Equal(i, cb.Items.GetKeyIndex(cb.Items.GetKeyByIndex(i)))
            Next
            ' String keys stay strings, while Integer keys 3 and 10 are stored as 3L and 10L.
            Assert.Equal(New Object() {"b", 3L, "a", 10L}, Enumerable.Range(0, 4).Select(Function(i) cb.Items.GetKeyByIndex(i)).ToArray)
            cb.SelectedIndex = 2
            Assert.Equal("a", cb.Value)
            ' Opis Nothing pokazywany jako pusty tekst.
            cb.DodajPozycje(4, Nothing)
            Assert.Equal("Bez|3|Akacja|Dziesięć|", Teksty(CType(cb, ComboBox).Items))
        End Using
    End Sub

    ''' <summary>
    ''' An enum type as the source uses the enum values as keys. Only an exact enum value matches
    ''' until EnumToLong is on.
    ''' </summary>
    <Fact>
    Public Sub Zasada_ZrodloEnum()
        Dim cb As New WelnonexComboBox
        Using f As Form = Forma(cb)
            cb.CreateStandardColumns()
            cb.ZrodloListy = GetType(Kolor)
            Assert.Equal("Czerwony kolor|Zielony", Teksty(CType(cb, ComboBox).Items))
            cb.Value = Kolor.Zielony
            Assert.Equal(Kolor.Zielony, cb.Value)
            ' 2L is not Kolor.Zielony, so the lookup fails and Value becomes Nothing.
            cb.Value = 2L
            Assert.Null(cb.Value)

            ' EnumToLong: klucze Long spotykają się z liczbami z danych.
            cb.EnumToLong = True
            ' Przeladuj rebuilds the keys as Long, so the Integer 2 (widened to 2L) now finds
            ' "Zielony".
            cb.Przeladuj()
            cb.Value = 2
            Assert.Equal("Zielony", cb.Text)

            ' Jedna kolumna: kluczem jest opis.
            cb.CreateOneColumn()
            cb.ZrodloListy = GetType(Kolor)
            cb.Value = "Czerwony kolor"
            Assert.Equal(0, cb.SelectedIndex)
        End Using
    End Sub

    ''' <summary>
    ''' Column 0 is hidden with width 0, and SetShowColumns shows columns 1 and 2. An array source
    ''' must have exactly two dimensions and at least as many columns as defined; surplus columns
    ''' are ignored.
    ''' </summary>
    <Fact>
    Public Sub Zasada_ZrodloTablicaKontrolaKolumn()
        Dim cb As New WelnonexComboBox
        cb.Columns.Add(New WelnonexColumnHeader("", 0))
        cb.Columns.Add(New WelnonexColumnHeader("", 50))
        cb.Columns.Add(New WelnonexColumnHeader("", 50))
        cb.SetShowColumns(1, 2)
        ' The array has 2 columns but 3 are defined, so ArgumentException is thrown.
        Assert.Throws(Of ArgumentException)(Sub() cb.ZrodloListy = New String(,) {{"1", "a"}})
        Assert.Throws(Of ArgumentException)(Sub() cb.ZrodloListy = New String(0, 0, 0) {})
        cb.ZrodloListy = New String(,) {{"1", "a", "x", "nadmiar"}, {"2", "b", "y", "nadmiar"}}
        ' Columns 1 and 2 of each row are shown joined with ", ".
        Assert.Equal("a, x|b, y", Teksty(CType(cb, ComboBox).Items))
        ' Filtering is not supported for an array source.
        Assert.Throws(Of NotImplementedException)(Sub() cb.ZrodloListyFiltr = "x = 1")
    End Sub

End Class
