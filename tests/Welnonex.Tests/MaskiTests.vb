Imports System.Globalization
Imports System.Reflection

' Testy masek (Maskownica, WelnonexTextBox, kolumny siatki) i filtru FiltrPola.
Public Class MaskiTests
    Implements IDisposable

    ''' <summary>
    ''' The field initializer runs before the constructor body, so this holds the thread's culture
    ''' from before the switch to InvariantCulture, and Dispose restores it after each test.
    ''' </summary>
    Private ReadOnly kultura As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Public Sub New()
        ' Invariant culture makes the expected texts exact: "1,234.50" for N2, "01/31/2024" as
        ' date input and "12.00" in the grid.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = kultura
    End Sub

    ''' <summary>
    ''' Eight companies with Id 1..8 in list order. Kod values feed the "99-999" mask tests, and
    ''' O'Brien checks that an apostrophe survives quoting in filters.
    ''' </summary>
    Private Shared Function Firmy() As DataTable
        Dim tb As New DataTable("Firmy")
        tb.Columns.Add("Id", GetType(Integer))
        tb.Columns.Add("Nazwa", GetType(String))
        tb.Columns.Add("Kod", GetType(String))
        tb.Columns.Add("Obrot", GetType(Decimal))
        Dim i As Integer = 0
        For Each f In {"Alfa|00-950|1234.5", "Beta|12-345|10", "Cezar|12-999|12", "Delta|30-001|-3", "Echo|31-000|0", "Epsilon|45-100|100", "Kappa|80-200|7", "O'Brien|90-000|12"}
            Dim p() As String = f.Split("|"c)
            i += 1
            ' Obrot is parsed with the invariant culture, so "1234.5" and "-3" do not depend on
            ' the thread culture.
            tb.Rows.Add(i, p(0), p(1), Decimal.Parse(p(2), CultureInfo.InvariantCulture))
        Next
        Return tb
    End Function

    ''' <summary>Nazwy firm, które przechodzą przez filtr (RowFilter).</summary>
    Private Shared Function Przechodza(ByVal filtr As String) As String
        ' Sorting by Nazwa makes the joined result independent of row order; an empty filter lets
        ' all eight names through.
        Dim dv As New DataView(Firmy()) With {.RowFilter = filtr, .Sort = "Nazwa"}
        Return String.Join(",", dv.Cast(Of DataRowView).Select(Function(r) CStr(r("Nazwa"))))
    End Function

    ''' <summary>Wiersze filtru "od|do|wyłącz;..." wpisane wprost do jego tabeli.</summary>
    Private Shared Function Filtr(ByVal pole As String, ByVal maska As String, ByVal wiersze As String) As FiltrPola
        Dim fp As New FiltrPola With {.NazwaPola = pole, .Maska = maska}
        ' Reflection reads a non-public instance field as a DataTable so rows can be put in
        ' without opening the window; if that field is renamed, GetField returns Nothing and
        ' GetValue throws NullReferenceException.
        Dim tb As DataTable = CType(GetType(FiltrPola).GetField("tb", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(fp), DataTable)
        ' The Where drops empty segments, so "" adds no rows and a trailing ";" is harmless;
        ' "Beta||1" becomes Od "Beta", Do DBNull, excluded True.
        For Each w In wiersze.Split(";"c).Where(Function(x) x > "")
            Dim p() As String = w.Split("|"c)
            ' Empty Od or Do is stored as DBNull rather than "", and the third value is True only
            ' for "1".
            tb.Rows.Add(If(p(0) = "", DBNull.Value, p(0)), If(p(1) = "", DBNull.Value, p(1)), p(2) = "1")
        Next
        Return fp
    End Function

    ''' <summary>
    ''' Okno filtru otwarte przyciskiem; zegar wykonuje akcję na jego siatce i zamyka je przyciskiem
    ''' o podanym tekście albo klawiszem Esc.
    ''' </summary>
    Private Shared Sub Okno(ByVal fp As FiltrPola, ByVal akcja As Action(Of WelnonexDataGrid), ByVal przycisk As String)
        ' Holds an exception thrown inside the tick so it can be rethrown on the test's own stack
        ' after the window closes.
        Dim blad As Exception = Nothing
        ' The timer polls every 200 ms until a form titled "Filtr" is open.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   Dim okno As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Text = "Filtr")
                                   If okno Is Nothing Then Return
                                   ' Stopping before the action keeps the action from running
                                   ' twice if another tick arrives while the window is still open.
                                   t.Stop()
                                   Try
                                       akcja(okno.Controls.OfType(Of WelnonexDataGrid).Single)
                                   Catch ex As Exception
                                       blad = ex
                                   End Try
                                   If przycisk = "Esc" Then
                                       ' Escape naciśnięty na przycisku OK (siatka zatrzymuje Escape dla siebie).
                                       Dim ok As Button = okno.Controls.OfType(Of Button).First
                                       ok.Focus()
                                       ' WM_KEYDOWN with Keys.Escape goes through the focused OK
                                       ' button's PreProcessMessage, as a key press on that button
                                       ' would.
                                       ok.PreProcessMessage(Message.Create(ok.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero))
                                   Else
                                       ' Single throws unless exactly one button carries the given
                                       ' text, so a renamed caption fails the test here.
                                       okno.Controls.OfType(Of Button).Single(Function(b) b.Text = przycisk).PerformClick()
                                   End If
                               End Sub
            t.Start()
            ' The filter control's only button opens the window; the timer must already be running
            ' to act on it.
            fp.Controls.OfType(Of Button).Single.PerformClick()
        End Using
        ' Rethrowing after the Using also disposes the timer when the action failed.
        If blad IsNot Nothing Then Throw blad
    End Sub

    ''' <summary>Znaki wpisane z klawiatury (WM_CHAR do okna pola).</summary>
    Private Shared Sub Pisz(ByVal c As Control, ByVal tekst As String)
        ' WndProc is protected, so it is reached by reflection; each character goes through the
        ' control's own message handling as if typed.
        Dim wp As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each z As Char In tekst
            ' &H102 is WM_CHAR; wParam carries the UTF-16 code of the character from AscW.
            wp.Invoke(c, New Object() {Message.Create(c.Handle, &H102, New IntPtr(AscW(z)), IntPtr.Zero)})
        Next
    End Sub

    Private Shared Function Dane(ByVal dg As WelnonexDataGrid) As DataTable
        ' The grid's DataSource must be a DataSet and DataMember a table name in it; any other
        ' source type throws InvalidCastException.
        Return CType(dg.DataSource, DataSet).Tables(dg.DataMember)
    End Function

    <Fact>
    Public Sub FiltrPola_OknoFiltrujeFirmy()
        Dim pole As New TextBox
        ' PoleTextBox links the plain text box; the asserts below show it disabled while a filter
        ' is set and enabled once it is cleared.
        Dim fp As New FiltrPola With {.NazwaPola = "Nazwa", .NazwaPolaOpis = "Firma", .PoleTextBox = pole}
        Using f As New Form
            f.Controls.AddRange(New Control() {fp, pole})
            f.Show()
            Dim bt As Button = fp.Controls.OfType(Of Button).Single
            ' The tooltip is read by reflection to check that it always shows OpisFiltru for the
            ' button.
            Dim tp As ToolTip = CType(GetType(FiltrPola).GetField("_tpInfo", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(fp), ToolTip)
            ' Esc w pustym oknie porzuca nowy wiersz; wyjście z siatki, kliknięcie w Od po powrocie i Wyczyść
            ' zamykają potem okno bez filtru.
            Okno(fp, Sub(dg)
                         ' Column style 1 is the Od column of the filter grid.
                         Dim od As Control = CType(dg.TableStyles(0).GridColumnStyles(1), WelnonexDataGridTextBoxColumn).TextBox
                         od.PreProcessMessage(Message.Create(od.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero))
                         Dim czysc As Button = dg.FindForm.Controls.OfType(Of Button).Single(Function(b) b.Text = "&Wyczyść")
                         czysc.Focus()
                         dg.Focus()
                         ' lParam packs y into the high word and x into the low word, aiming 2 px
                         ' inside the cell at row 0, column 1; wParam 1 marks the left button as
                         ' down.
                         Dim r As Rectangle = dg.GetCellBounds(0, 1)
                         ' &H201 is WM_LBUTTONDOWN, sent straight to the grid's WndProc.
                         GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dg, New Object() {Message.Create(dg.Handle, &H201, New IntPtr(1), New IntPtr((r.Y + 2) << 16 Or (r.X + 2)))})
                         czysc.Focus()
                     End Sub, "&Wyczyść")
            ' Concatenating both values checks in one assert that the SQL and the description are
            ' both empty.
            Assert.Equal("", fp.FiltrSql & fp.OpisFiltru)
            ' Test pokazuje opis i filtr w dwóch komunikatach; drugi zegar je odczytuje i zamyka.
            Dim komunikaty As New List(Of String)
            Okno(fp, Sub(dg)
                         ' Rows are Od, Do, excluded. Alfa..Delta admits Alfa, Beta, Cezar, Delta,
                         ' and excluding Beta..Cezar leaves Alfa and Delta, as asserted below.
                         Dane(dg).Rows.Add("Alfa", "Delta", False)
                         Dane(dg).Rows.Add("Beta", "Cezar", True)
                         Using t As Timer = ZbieraczUwag(komunikaty)
                             dg.FindForm.Controls.OfType(Of Button).Single(Function(b) b.Text = "&Test").PerformClick()
                         End Using
                     End Sub, "&OK")
            Assert.Equal("Alfa,Delta", Przechodza(fp.FiltrSql))
            ' Included ranges get "=" followed by two spaces, excluded ones "≠", and rows are
            ' joined with "oraz" behind the NazwaPolaOpis prefix.
            Assert.Equal("Firma: =  [Alfa … Delta] oraz ≠ [Beta … Cezar]", fp.OpisFiltru)
            Assert.Equal({fp.OpisFiltru, fp.FiltrSql}, komunikaty)
            Assert.Equal(fp.OpisFiltru, tp.GetToolTip(bt))
            ' A set filter shows a 14x14 button image; after clearing, the asserts below expect
            ' 16x16.
            Assert.Equal(New Size(14, 14), bt.Image.Size)
            Assert.False(pole.Enabled)
            ' Wyczyść i Escape usuwają wiersze.
            Dim ile As Integer
            ' Records the row count while the window is open: the two rows accepted earlier,
            ' before Wyczyść removes them.
            Okno(fp, Sub(dg) ile = Dane(dg).Rows.Count, "&Wyczyść")
            Assert.Equal(2, ile)
            Assert.True(fp.IsEmpty)
            Assert.Equal("", tp.GetToolTip(bt))
            Assert.Equal(New Size(16, 16), bt.Image.Size)
            Assert.True(pole.Enabled)
            ' An Od equal to Do gives an exact match, so only Beta passes.
            Okno(fp, Sub(dg) Dane(dg).Rows.Add("Beta", "Beta", False), "&OK")
            Assert.Equal("Beta", Przechodza(fp.FiltrSql))
            ' The window opens with the one Beta row; closing it with Esc leaves the filter empty.
            Okno(fp, Sub(dg) ile = Dane(dg).Rows.Count, "Esc")
            Assert.Equal(1, ile)
            Assert.True(fp.IsEmpty)
            Assert.True(pole.Enabled)
            ' Esc w pustym oknie, potem litera wpisana w Od i OK: filtr tej litery, jak bez Esc.
            Okno(fp, Sub(dg)
                         Dim od As Control = CType(dg.TableStyles(0).GridColumnStyles(1), WelnonexDataGridTextBoxColumn).TextBox
                         od.PreProcessMessage(Message.Create(od.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero))
                         ' K typed in Od with Do empty gives ≥ K: Kappa, and O'Brien because "O"
                         ' sorts after "K".
                         Pisz(od, "K")
                         dg.FindForm.Controls.OfType(Of Button).Single(Function(b) b.Text = "&OK").Focus()
                     End Sub, "&OK")
            Assert.Equal("Kappa,O'Brien", Przechodza(fp.FiltrSql))
        End Using
    End Sub

    ''' <summary>
    ''' Included rows combine by OR and excluded rows by AND NOT: in the first case Alfa..Cezar
    ''' admits Alfa, Beta, Cezar, and excluding Beta with no Do removes everything from Beta up,
    ''' shown as "&lt; Beta", leaving Alfa.
    ''' </summary>
    <Theory>
    <InlineData("Alfa|Cezar|0;Beta||1", "Alfa", "F: =  [Alfa … Cezar] oraz < Beta")>
    <InlineData("Alfa|Cezar|0;Kappa|O|0;Beta|Beta|1", "Alfa,Cezar,Kappa", "F: =  [Alfa … Cezar] oraz =  [Kappa … O] oraz ≠ Beta")>
    <InlineData("|Beta|0", "Alfa,Beta", "F: ≤ Beta")>
    <InlineData("Kappa||0;|Beta|0", "Alfa,Beta,Kappa,O'Brien", "F: ≥ Kappa oraz ≤ Beta")>
    <InlineData("|Delta|1", "Echo,Epsilon,Kappa,O'Brien", "F: > Delta")>
    <InlineData("E*||0", "Echo,Epsilon", "F: = E*")>
    <InlineData("*a||1", "Cezar,Echo,Epsilon,O'Brien", "F: ≠ *a")>
    <InlineData("O'Brien|O'Brien|0", "O'Brien", "F: = O'Brien")>
    <InlineData("||0;||1", "Alfa,Beta,Cezar,Delta,Echo,Epsilon,Kappa,O'Brien", "")>
    <InlineData("Kappa||0;||0", "Kappa,O'Brien", "F: ≥ Kappa")>
    <InlineData("", "Alfa,Beta,Cezar,Delta,Echo,Epsilon,Kappa,O'Brien", "")>
    Public Sub FiltrPola_Reguly(ByVal wiersze As String, ByVal firmy As String, ByVal opis As String)
        ' An empty mask means no fixed characters; rows with both bounds empty ("||0;||1") add
        ' nothing to the SQL or the description.
        Dim fp As FiltrPola = Filtr("Nazwa", "", wiersze)
        fp.NazwaPolaOpis = "F"
        Assert.Equal(firmy, Przechodza(fp.FiltrSql))
        Assert.Equal(opis, fp.OpisFiltru)
    End Sub

    <Fact>
    Public Sub FiltrPola_MaskaZeStalymiZnakami()
        Dim fp As New FiltrPola With {.NazwaPola = "Kod", .Maska = "99-999"}
        Using f As Form = Forma(fp)
            ' Wpisywane w siatce okna: stałe znaki wstawiają się same, litery nie wchodzą, znaki globalne tak.
            Okno(fp, Sub(dg)
                         ' Each entry is row|column|typed. In "12a345" the letter is dropped and
                         ' the dash inserted, giving 12-345; "12-999" goes into Do; "3*" keeps its
                         ' wildcard.
                         For Each k In {"0|1|12a345", "0|2|12-999", "1|1|3*"}
                             Dim p() As String = k.Split("|"c)
                             dg.CurrentCell = New DataGridCell(CInt(p(0)), CInt(p(1)))
                             Pisz(CType(dg.TableStyles(0).GridColumnStyles(CInt(p(1))), WelnonexDataGridTextBoxColumn).TextBox, p(2))
                         Next
                         ' Moving to another cell commits the last edit before OK is clicked.
                         dg.CurrentCell = New DataGridCell(2, 1)
                     End Sub, "&OK")
            ' Both bounds of a range join with AND; ranges and LIKE patterns join with OR.
            Assert.Equal("((Kod >= '12-345' AND Kod <= '12-999') OR (Kod LIKE '3%'))", fp.FiltrSql.Trim)
            ' 12-345..12-999 matches Beta and Cezar, and LIKE '3%' matches Delta (30-001) and Echo
            ' (31-000).
            Assert.Equal("Beta,Cezar,Delta,Echo", Przechodza(fp.FiltrSql))
            Assert.Equal("Kod: =  [12-345 … 12-999] oraz = 3*", fp.OpisFiltru)
        End Using
        ' Wartości zapisane bez stałych znaków też dostają maskę.
        Assert.Equal("Kod >= '12-345'", Filtr("Kod", "99-999", "12345||0").FiltrSql.Trim.Trim("("c, ")"c))
    End Sub

    <Fact>
    Public Sub FiltrPola_WpisaneIOdRazuOK()
        ' A lower-case field name is used as given in the SQL, while NazwaPolaOpis only labels the
        ' description.
        Dim fp As New FiltrPola With {.NazwaPola = "firma", .NazwaPolaOpis = "Firma"}
        Using f As Form = Forma(fp)
            ' K wpisane w Do nowego wiersza, bez Tab i Enter fokus przechodzi na OK.
            Okno(fp, Sub(dg)
                         ' Cell (0, 2) is Do in the new row, so K becomes an upper bound: ≤ K.
                         dg.CurrentCell = New DataGridCell(0, 2)
                         Pisz(CType(dg.TableStyles(0).GridColumnStyles(2), WelnonexDataGridTextBoxColumn).TextBox, "K")
                         dg.FindForm.Controls.OfType(Of Button).Single(Function(b) b.Text = "&OK").Focus()
                     End Sub, "&OK")
            ' The leading space and parentheses are part of the expected text, so this compares
            ' FiltrSql without Trim.
            Assert.Equal(" (firma <= 'K')", fp.FiltrSql)
            Assert.Equal("Firma: ≤ K", fp.OpisFiltru)
        End Using
    End Sub

    ''' <summary>
    ''' Example: with mask "99-999", typing "1a2345*6" drops the letter, the asterisk and the 6 that
    ''' has no place left, giving "12-345" and, without the dash, "12345".
    ''' </summary>
    <Theory>
    <InlineData("99-999", "1a2345*6", "12-345", "12345", "Kod = '12-345'")>
    <InlineData("*99-999", "12*", "12*", "12*", "Kod LIKE '12%'")>
    <InlineData("AA 9", "x1y2", "xy 2", "xy2", "Kod = 'xy 2'")>
    <InlineData("", "a*b?", "a*b?", "a*b?", "Kod LIKE 'a%b_'")>
    Public Sub WelnonexTextBox_PisanieWgMaski(ByVal maska As String, ByVal pisane As String, ByVal tekst As String, ByVal bez_maski As String, ByVal filtr As String)
        Dim t As New WelnonexTextBox
        t.Formatowanie.Maska = maska
        Using f As New Form
            f.Controls.Add(t)
            f.Show()
            ' With an empty mask, "a*b?" keeps both wildcards and becomes LIKE with % and _.
            Pisz(t, pisane)
            Assert.Equal(tekst, t.Text)
            Assert.Equal(bez_maski, t.TextBezMaski)
            ' SaZnakiGlobalne must be True exactly in the cases whose filter uses LIKE.
            Assert.Equal(filtr.Contains("LIKE"), t.Formatowanie.SaZnakiGlobalne)
            Assert.Equal(filtr, t.FiltrSql("Kod"))
        End Using
    End Sub

    <Fact>
    Public Sub WelnonexTextBox_FormatPrzyWyjsciuIWejsciu()
        Dim t As New WelnonexTextBox, d As New WelnonexTextBox, inne As New TextBox With {.Top = 60}
        t.Formatowanie.TypDanych = TypyWartosci.Liczba : t.Formatowanie.Format = "N2"
        d.Formatowanie.TypDanych = TypyWartosci.Data : d.Formatowanie.Format = "yyyy-MM-dd" : d.Top = 30
        Using f As New Form
            f.Controls.AddRange(New Control() {t, d, inne})
            f.Show()
            t.Text = "1234.5" : d.Text = "01/31/2024"
            ' Focusing t, then d, then the plain box makes both formatted boxes lose focus, which
            ' triggers their display formats.
            t.Focus() : d.Focus() : inne.Focus()
            Assert.Equal("1,234.50", t.Text)
            Assert.Equal("2024-01-31", d.Text)
            Assert.Equal("Obrot = 1234.50", t.FiltrSql("Obrot"))
            Assert.Equal(New Date(2024, 1, 31), d.Formatowanie.Value)
            ' On entering again, the number is shown without group separators and the date in the
            ' invariant input form.
            t.Focus()
            Assert.Equal("1234.50", t.Text)
            d.Focus()
            Assert.Equal("01/31/2024", d.Text)
            ' Znak globalny dopisywany sam.
            t.Formatowanie.TypDanych = TypyWartosci.Tekst : t.Formatowanie.ZnakiGlobalne = ZnakiGlobalneAkcja.NaKoncu
            ' NaKoncu appends the wildcard itself, so a plain "E" filters as a prefix.
            t.Text = "E"
            Assert.Equal("Nazwa LIKE 'E%'", t.FiltrSql("Nazwa"))
        End Using
    End Sub

    <Fact>
    Public Sub WelnonexDataGrid_MaskaPrzyWejsciuIWyjsciuZKomorki()
        Dim tb As DataTable = Firmy()
        ' AcceptChanges stores the unmasked "12345" as the row's original value; entering the cell
        ' rewrites it as "12-345".
        tb.Rows(0)("Kod") = "12345"
        tb.AcceptChanges()
        Dim kod As New WelnonexDataGridTextBoxColumn With {.MappingName = "Kod", .Maska = "99-999"}
        Dim obrot As New WelnonexDataGridTextBoxColumn With {.MappingName = "Obrot"}
        Dim ts As New DataGridTableStyle With {.MappingName = "Firmy"}
        ts.GridColumnStyles.AddRange(New DataGridColumnStyle() {New WelnonexDataGridTextBoxColumn With {.MappingName = "Nazwa"}, kod, obrot})
        Dim dg As New WelnonexDataGrid With {.Dock = DockStyle.Fill}
        dg.TableStyles.Add(ts)
        Dim zmieniona As DataGridCell
        ' Records PoprzedniaKomorka at the moment the event fires, that is, the cell that was
        ' edited.
        AddHandler dg.ZmianaWartosciKomorkiEvent, Sub(s, e) zmieniona = dg.PoprzedniaKomorka
        Using f As New Form With {.Width = 500}
            f.Controls.Add(dg)
            dg.DataSource = tb
            f.Show()
            dg.Focus()
            dg.CurrentCell = New DataGridCell(0, 1)
            Assert.Equal("12-345", tb.Rows(0)("Kod"))
            Assert.Equal("12-345", kod.TextBox.Text)
            kod.TextBox.Text = "98765"
            ' Leaving the cell commits "98765" through the mask as "98-765" and raises the event
            ' for (0, 1).
            dg.CurrentCell = New DataGridCell(1, 1)
            Assert.Equal(New DataGridCell(0, 1), zmieniona)
            Assert.Equal("98-765", tb.Rows(0)("Kod"))
            Assert.Equal(New DataGridCell(1, 1), dg.PoprzedniaKomorka)
            ' Ostatnia widoczna kolumna: Mono wypełnia pole nową komórką, zanim siatka zgłosi zmianę;
            ' samo przejście przez nowy wiersz go nie dodaje.
            dg.CurrentCell = New DataGridCell(7, 2)
            ' Row 8 is the new row after the eight data rows; stepping into it and back must not
            ' append a row.
            dg.CurrentCell = New DataGridCell(8, 2)
            dg.CurrentCell = New DataGridCell(7, 2)
            Assert.Equal(8, tb.Rows.Count)
            ' Row 6 is Kappa, whose Obrot of 7 must stay unchanged in the last visible column.
            Assert.Equal(7D, tb.Rows(6)("Obrot"))
        End Using
    End Sub

    <Fact>
    Public Sub KolumnaZlaczenia_PokazujeSformatowanaWartoscRodzica()
        Dim ds As New DataSet
        Dim fr As DataTable = Firmy()
        fr.Rows(2)("Kod") = "12999"
        Dim faktury As New DataTable("Faktury")
        faktury.Columns.Add("Nr", GetType(String))
        faktury.Columns.Add("IdFirmy", GetType(Integer))
        faktury.Rows.Add("F/1", 1)
        faktury.Rows.Add("F/2", 3)
        faktury.Rows.Add("F/3", 99)
        ds.Tables.AddRange(New DataTable() {fr, faktury})
        ' createConstraints False lets invoice F/3 point to Id 99, which has no parent company.
        Dim rel As DataRelation = ds.Relations.Add("FirmaFaktury", fr.Columns("Id"), faktury.Columns("IdFirmy"), False)
        ' This column shows the parent's Obrot through the relation, formatted N2 as a number.
        Dim obrot As New WelnonexDataGridJoinTextBoxColumn(rel, WelnonexDataGridJoinTextBoxColumn.RelationTypeEnum.Parent, fr.Columns("Obrot")) With {.MappingName = "IdFirmy", .Format = "N2"}
        obrot.Formatowanie.TypDanych = TypyWartosci.Liczba
        Dim kod As New WelnonexDataGridJoinTextBoxColumn With {.Relation = rel, .RelatedColumn = fr.Columns("Kod"), .MappingName = "Nr", .Maska = "99-999"}
        Dim ts As New DataGridTableStyle With {.MappingName = "Faktury"}
        ts.GridColumnStyles.AddRange(New DataGridColumnStyle() {obrot, kod})
        Dim dg As New WelnonexDataGrid With {.Dock = DockStyle.Fill}
        dg.TableStyles.Add(ts)
        Using f As New Form
            f.Controls.Add(dg)
            dg.DataSource = ds
            dg.DataMember = "Faktury"
            f.Show()
            ' F/1 points to Id 1, Alfa, so 1234.5 becomes "1,234.50" under the invariant culture.
            Assert.Equal("1,234.50", dg(0, 0))
            ' F/2 points to Id 3, Cezar, with Obrot 12; its Kod "12999" is shown through the mask
            ' as "12-999".
            Assert.Equal("12.00", dg(1, 0))
            Assert.Equal("12-999", dg(1, 1))
            ' Brak wiersza nadrzędnego.
            Assert.Equal("", dg(2, 0))
        End Using
    End Sub
End Class
