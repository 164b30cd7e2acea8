Imports System.Reflection
Imports Mono.Data.Sqlite

''' <summary>
''' Drives WelnonexDataGrid and its column styles on real, shown forms. Each test builds its grid
''' through Siatka and disposes the form in Finally, even when an assertion fails.
''' </summary>
Public Class SiatkaTests

    ''' <summary>
    ''' Builds a table with ile rows whose Id and Kod both equal the row number. Opis holds one
    ''' letter per row: ChrW(96 + 1) gives "a" for row 1, and row 2 gets "b", as the later asserts
    ''' expect. With ile = 0 the loop does not run and the table stays empty.
    ''' </summary>
    Private Shared Function Tabela(ByVal ile As Integer) As DataTable
        Dim tb As New DataTable("T")
        tb.Columns.Add("Id", GetType(Long))
        tb.Columns.Add("Kod", GetType(Long))
        tb.Columns.Add("Opis", GetType(String))
        tb.PrimaryKey = New DataColumn() {tb.Columns("Id")}
        For i As Integer = 1 To ile
            tb.Rows.Add(i, i, ChrW(96 + i))
        Next
        ' Leaves every row Unchanged, so the state changes that the event and save tests log start
        ' from a clean table.
        tb.AcceptChanges()
        Return tb
    End Function

    ''' <summary>Siatka z podanymi kolumnami na pokazanym formularzu.</summary>
    Private Shared Function Siatka(ByVal tb As DataTable, ByVal ParamArray kolumny() As DataGridColumnStyle) As WelnonexDataGrid
        Dim f As New Form With {.Width = 500, .Height = 300}
        Dim dg As New WelnonexDataGrid With {.Dock = DockStyle.Fill}
        ' MappingName must equal the table name "T", or DataGrid ignores this style and shows its
        ' own default columns.
        Dim ts As New DataGridTableStyle With {.MappingName = tb.TableName}
        ts.GridColumnStyles.AddRange(kolumny)
        dg.TableStyles.Add(ts)
        f.Controls.Add(dg)
        dg.DataSource = tb
        ' Showing the form and pumping messages before returning lets the grid lay itself out
        ' before a test sets CurrentCell.
        f.Show()
        Application.DoEvents()
        Return dg
    End Function

    ''' <summary>
    ''' The cell stores the key and the editor shows the matching name, for example Kod 2 is shown
    ''' as "Dwa".
    ''' </summary>
    Private Shared Function KolumnaListy() As WelnonexDataGridComboBoxColumn
        Dim kol As New WelnonexDataGridComboBoxColumn With {.MappingName = "Kod"}
        kol.DodajPozycje(1, "Jeden")
        kol.DodajPozycje(2, "Dwa")
        kol.DodajPozycje(3, "Trzy")
        Return kol
    End Function

    ''' <summary>Wywołuje chronioną metodę OnXxx kontrolki, tak jak robi to jej okno.</summary>
    Private Shared Sub Zdarzenie(ByVal c As Control, ByVal metoda As String, ByVal e As EventArgs)
        ' The method is looked up by the exact runtime type of e, so e must be exactly the type in
        ' the OnXxx signature, such as MouseEventArgs or KeyPressEventArgs.
        c.GetType.GetMethod(metoda, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {e.GetType}, Nothing).Invoke(c, New Object() {e})
    End Sub

    Private Shared Function Pole(ByVal kol As WelnonexDataGridEditorColumn) As TextBox
        ' The cell editor hosts a TextBox, which Pole returns, and a Button, which Rozwin clicks
        ' to open the drop-down part. The asserts on EditorVisible show that opening.
        Return kol.EditControl.Controls.OfType(Of TextBox).First
    End Function

    Private Shared Sub Rozwin(ByVal kol As WelnonexDataGridEditorColumn)
        kol.EditControl.Controls.OfType(Of Button).First.PerformClick()
    End Sub

    <Fact>
    Public Sub KolumnaListy_MyszEnterDeleteIOpis()
        Dim tb As DataTable = Tabela(2)
        Dim kol As WelnonexDataGridComboBoxColumn = KolumnaListy()
        ' Limits the open list to two rows, which gives the height checked below: ItemHeight * 2 +
        ' 2.
        kol.DropDownLines = 2
        Dim dg As WelnonexDataGrid = Siatka(tb, kol)
        Try
            ' Entering the Kod cell of row 0 shows the editor with the text for key 1.
            dg.CurrentCell = New DataGridCell(0, 0)
            Dim ed As WelnonexDataGridEditor = kol.EditControl
            Assert.True(ed.Visible)
            Assert.Equal("Jeden", Pole(kol).Text)
            Rozwin(kol)
            Dim lb As WelnonexListBox = CType(ed.Editor, WelnonexListBox)
            Assert.True(ed.EditorVisible)
            Assert.Equal(0, lb.SelectedIndex)
            Assert.Equal(lb.ItemHeight * 2 + 2, lb.Height)
            ' Kliknięcie drugiej pozycji.
            Dim y As Integer = lb.ItemHeight + 3
            ' y = ItemHeight + 3 falls inside the second item. For example, with ItemHeight 13 it
            ' gives y = 16, which is past the first item's 0–12 range. Index 1 maps to key 2, and
            ' the mouse-up writes it to the row and closes the list.
            Zdarzenie(lb, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, y, 0))
            Zdarzenie(lb, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, y, 0))
            Assert.Equal(2L, tb.Rows(0)("Kod"))
            Assert.False(ed.EditorVisible)
            Assert.Equal("Dwa", Pole(kol).Text)
            ' Strzałki zostawiają listę otwartą, Enter ją zamyka.
            Rozwin(kol)
            ' Moving the selection alone keeps the list open. Index 2 is "Trzy", which Enter
            ' commits as key 3.
            lb.SelectedIndex = 2
            Assert.True(ed.EditorVisible)
            Zdarzenie(lb, "OnKeyDown", New KeyEventArgs(Keys.Enter))
            Assert.False(ed.EditorVisible)
            Assert.Equal(3L, tb.Rows(0)("Kod"))
            ' Delete in the text field clears the cell to DBNull and empties the shown text.
            Zdarzenie(Pole(kol), "OnKeyDown", New KeyEventArgs(Keys.Delete))
            Assert.Equal(DBNull.Value, tb.Rows(0)("Kod"))
            Assert.Equal("", Pole(kol).Text)
        Finally
            dg.FindForm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub KolumnaListy_StylTekstu()
        Dim tb As DataTable = Tabela(2)
        Dim kol As WelnonexDataGridComboBoxColumn = KolumnaListy()
        ' In the editable style, text typed into the field is matched to a key. Here "3" maps to
        ' key 3.
        kol.StylTekstu = WelnonexComboBox.Styl.Edytowalny
        Dim dg As WelnonexDataGrid = Siatka(tb, kol)
        Try
            ' Pole edytowalne: wpisany tekst trafia do komórki przy zejściu z niej.
            dg.CurrentCell = New DataGridCell(0, 0)
            Pole(kol).Text = "3"
            ' Leaving the cell is what commits the typed text into row 0.
            dg.CurrentCell = New DataGridCell(1, 0)
            Assert.Equal(3L, tb.Rows(0)("Kod"))
            ' TylkoLista: pisanie rozwija listę, a komórki nie zmienia.
            kol.StylTekstu = WelnonexComboBox.Styl.TylkoLista
            Assert.True(kol.GridCellReadOnly)
            Zdarzenie(Pole(kol), "OnKeyPress", New KeyPressEventArgs("1"c))
            Assert.True(kol.EditControl.EditorVisible)
            ' Row 1 still holds Kod 2 after the typed "1". Row 0 still shows "Trzy", the value
            ' committed earlier.
            dg.CurrentCell = New DataGridCell(0, 0)
            Assert.Equal(2L, tb.Rows(1)("Kod"))
            Assert.Equal("Trzy", Pole(kol).Text)
        Finally
            dg.FindForm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub KolumnaDuzegoTekstu_TekstTrafiaDoKomorki()
        Dim tb As DataTable = Tabela(2)
        Dim kol As New WelnonexDataGridBigTextBoxColumn With {.MappingName = "Opis", .DropDownLines = 3}
        Dim dg As WelnonexDataGrid = Siatka(tb, kol)
        Try
            dg.CurrentCell = New DataGridCell(0, 0)
            ' A key press opens the multi-line editor and appends the key to the cell text: "a" +
            ' "x" gives "ax".
            Zdarzenie(Pole(kol), "OnKeyPress", New KeyPressEventArgs("x"c))
            Dim tx As TextBox = CType(kol.EditControl.Editor, TextBox)
            Assert.True(kol.EditControl.EditorVisible)
            Assert.True(tx.Multiline)
            Assert.Equal("ax", tx.Text)
            tx.AppendText(vbCrLf & "y")
            ' Leaving the row commits the whole multi-line text, line break included.
            dg.CurrentCell = New DataGridCell(1, 0)
            Assert.Equal("ax" & vbCrLf & "y", tb.Rows(0)("Opis"))
            ' Escape porzuca tekst.
            Rozwin(kol)
            tx.Text = "z"
            ' Escape closes the editor and drops "z", so row 1 keeps "b".
            Zdarzenie(tx, "OnKeyDown", New KeyEventArgs(Keys.Escape))
            Assert.False(kol.EditControl.EditorVisible)
            dg.CurrentCell = New DataGridCell(0, 0)
            Assert.Equal("b", tb.Rows(1)("Opis"))
        Finally
            dg.FindForm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AutoZapis_ZmianyWBazieSqlite()
        ' GetTempFileName creates an empty file, which SQLite opens as a new database. The outer
        ' Finally deletes the file whatever the outcome.
        Dim plik As String = Path.GetTempFileName()
        Dim cs As String = "Data Source=" & plik
        Try
            Using cn As New SqliteConnection(cs)
                cn.Open()
                Using cmd As New SqliteCommand("CREATE TABLE T (Id INTEGER PRIMARY KEY, Kod INTEGER, Opis TEXT); INSERT INTO T VALUES (1, 1, 'a'); INSERT INTO T VALUES (2, 2, 'b'); INSERT INTO T VALUES (3, 3, 'c');", cn)
                    cmd.ExecuteNonQuery()
                End Using
                Dim da As New SqliteDataAdapter("SELECT * FROM T", cn)
                ' The command builder derives the UPDATE, INSERT and DELETE commands from the
                ' SELECT, using the Id primary key.
                Dim cb As New SqliteCommandBuilder(da)
                Dim tb As New DataTable("T")
                da.Fill(tb)
                Dim kol As WelnonexDataGridComboBoxColumn = KolumnaListy()
                Dim dg As WelnonexDataGrid = Siatka(tb, kol)
                ' With an adapter set, the grid writes row changes to the database itself.
                dg.GridDataAdapter = da
                Dim stany As New List(Of DataRowState)
                AddHandler dg.ZmianaWartosciWierszaEvent, Sub(s, e) stany.Add(e.Wiersz.RowState)
                AddHandler dg.PoZmianieWartosciWierszaEvent, Sub(s, e) stany.Add(e.Wiersz.RowState)
                Try
                    dg.CurrentCell = New DataGridCell(0, 0)
                    Rozwin(kol)
                    Dim lb As WelnonexListBox = CType(kol.EditControl.Editor, WelnonexListBox)
                    lb.SelectedIndex = 2
                    Zdarzenie(lb, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                    dg.CurrentCell = New DataGridCell(1, 0)
                    ' The row is Modified when ZmianaWartosciWiersza fires and Unchanged by
                    ' PoZmianieWartosciWiersza, so it was saved between the two events.
                    Assert.Equal("Modified,Unchanged", String.Join(",", stany))
                    ' The delete and the add are saved without moving the current cell. A second
                    ' connection then sees row 3 gone, row 4 present, and row 1 holding key 3.
                    tb.Rows(2).Delete()
                    tb.Rows.Add(4, 2, "d")
                    Using cn2 As New SqliteConnection(cs)
                        cn2.Open()
                        ' The ordered subquery fixes the order of the concatenated Id:Kod pairs.
                        Using cmd As New SqliteCommand("SELECT group_concat(Id || ':' || Kod, ',') FROM (SELECT * FROM T ORDER BY Id)", cn2)
                            Assert.Equal("1:3,2:2,4:2", cmd.ExecuteScalar())
                        End Using
                    End Using
                    ' No pending changes remain, so every saved change was also accepted in the
                    ' table.
                    Assert.Null(tb.GetChanges)
                Finally
                    dg.FindForm.Dispose()
                End Try
            End Using
        Finally
            File.Delete(plik)
        End Try
    End Sub

    <Fact>
    Public Sub Zdarzenia_KolejnoscIDane()
        Dim tb As DataTable = Tabela(3)
        Dim dg As WelnonexDataGrid = Siatka(tb, New DataGridTextBoxColumn With {.MappingName = "Opis"})
        Dim log As New List(Of String)
        ' Formats a row as Id plus RowState, for example "2Unchanged". A deleted row's current Id
        ' cannot be read, so only "Deleted" is written.
        Dim opis As Func(Of DataRow, String) = Function(r) If(r.RowState = DataRowState.Deleted, "", CStr(r("Id"))) & r.RowState.ToString
        AddHandler dg.ZmianaWartosciKomorkiEvent, Sub(s, e) log.Add("K" & e.Kolumna.ColumnName & "=" & CStr(e.Wiersz(e.Kolumna)))
        AddHandler dg.ZmianaWierszaEvent, Sub(s, e) log.Add("W" & e.Pozycja & ":" & opis(e.Wiersz))
        AddHandler dg.ZmianaWartosciWierszaEvent, Sub(s, e) log.Add("ZW" & e.Pozycja & ":" & opis(e.Wiersz))
        AddHandler dg.PoZmianieWartosciWierszaEvent, Sub(s, e) log.Add("PZ:" & opis(e.Wiersz))
        AddHandler dg.DodanieWierszaEvent, Sub(s, e) log.Add("D:" & opis(e.Wiersz))
        AddHandler dg.PoUsunieciuWierszaEvent, Sub(s, e) log.Add("U:" & opis(e.Wiersz))
        Try
            ' The indexer writes Opis of row 0, which fires the cell event with the new value.
            dg(0, 0) = "x"
            ' Leaving row 0 logs the row change for the new position first. Then come the
            ' value-change events for the modified row that was left. Moving on to position 2 logs
            ' only W, because row 2 was not modified.
            dg.Pozycja = 1
            dg.Pozycja = 2
            tb.Rows.Add(4, 4, "d")
            tb.Rows(0).Delete()
            Assert.Equal({"KOpis=x", "W1:2Unchanged", "ZW1:1Modified", "PZ:1Modified", "W2:3Unchanged", "D:4Added"}, log.Take(6))
            ' Only the first six and the last three entries are checked. Entries logged between
            ' them are not compared.
            Assert.Equal({"ZW0:Deleted", "PZ:Deleted", "U:Deleted"}, log.Skip(log.Count - 3))
        Finally
            dg.FindForm.Dispose()
        End Try
    End Sub

    <Theory>
    <InlineData(0, False)>
    <InlineData(3, False)>
    <InlineData(3, True)>
    Public Sub Skocz_NaKonceTabeli(ByVal ile As Integer, ByVal przez_zbior As Boolean)
        ' With ile = 0 both jumps leave Pozycja at -1, which is Math.Min(-1, 0). With 3 rows,
        ' Koniec gives 2 and Poczatek gives 0.
        Dim tb As DataTable = Tabela(ile)
        Dim dg As WelnonexDataGrid = Siatka(tb, New DataGridTextBoxColumn With {.MappingName = "Opis"})
        Try
            If przez_zbior Then
                ' Tabela zbioru wskazana przez DataMember.
                Dim ds As New DataSet
                ds.Tables.Add(tb)
                ' Rebinds through a DataSet with DataMember "T", so the jumps are also checked on
                ' that kind of binding.
                dg.SetDataBinding(ds, "T")
            End If
            dg.Skocz(WelnonexDataGrid.GdzieSkoczyc.Koniec)
            Assert.Equal(ile - 1, dg.Pozycja)
            If ile > 0 Then Assert.Same(tb.Rows(ile - 1), dg.AktualnyWiersz)
            dg.Skocz(WelnonexDataGrid.GdzieSkoczyc.Poczatek)
            Assert.Equal(Math.Min(ile - 1, 0), dg.Pozycja)
            If ile > 0 Then Assert.Same(tb.Rows(0), dg.AktualnyWiersz)
            If ile > 0 Then
                ' Posortowana jak kliknięciem nagłówka: na pozycji 0 ostatni wiersz tabeli.
                CType(CType(dg.BindingContext(dg.DataSource, dg.DataMember), CurrencyManager).List, DataView).Sort = "Id DESC"
                Assert.Same(tb.Rows(ile - 1), dg.AktualnyWiersz)
            End If
        Finally
            dg.FindForm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub GetSourceTable_RodzajeZrodel()
        Dim ds As New DataSet
        Dim rodzic As DataTable = ds.Tables.Add("Rodzic")
        rodzic.Columns.Add("Id", GetType(Integer))
        Dim dzieci As DataTable = ds.Tables.Add("Dzieci")
        dzieci.Columns.Add("IdR", GetType(Integer))
        ds.Relations.Add("RD", rodzic.Columns(0), dzieci.Columns(0))
        Dim bs As New BindingSource(ds, "Rodzic")
        ' A plain DataGrid is enough here, because GetSourceTable is Shared and takes the grid as
        ' an argument.
        Dim dg As New DataGrid
        Dim zrodlo As Func(Of Object, String, DataTable) = Function(src, czlon)
                                                               dg.SetDataBinding(src, czlon)
                                                               Return WelnonexDataGrid.GetSourceTable(dg)
                                                           End Function
        Assert.Same(rodzic, zrodlo(rodzic, ""))
        Assert.Same(rodzic, zrodlo(New DataView(rodzic), ""))
        ' A DataView with no table, a DataSet without a member, a missing relation, and a
        ' BindingSource over a table with an empty member all give Nothing.
        Assert.Null(zrodlo(New DataView(), ""))
        Assert.Same(rodzic, zrodlo(ds, "Rodzic"))
        ' A relation path in the member resolves to the child table.
        Assert.Same(dzieci, zrodlo(ds, "Rodzic.RD"))
        Assert.Null(zrodlo(ds, ""))
        Assert.Null(zrodlo(ds, "Rodzic.Brak"))
        Assert.Same(rodzic, zrodlo(bs, ""))
        Assert.Same(dzieci, zrodlo(New BindingSource(bs, "RD"), ""))
        Assert.Null(zrodlo(New BindingSource(rodzic, ""), ""))
        ' A BindingSource nested over another BindingSource with a column member raises
        ' NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Function() zrodlo(New BindingSource(New BindingSource(rodzic, ""), "Id"), ""))
    End Sub

    <Fact>
    Public Sub DopasowanieKolumn_WgAutomatycznejSzerokosci()
        ' A relative auto width with SzerokoscWzgledna 0 lets the grid replace the initial 50. The
        ' fixed column keeps 100.
        Dim auto As New WelnonexDataGridTextBoxColumn With {.MappingName = "Opis", .Width = 50, .AutomatycznaSzerokosc = AutomatycznaSzerokoscEnum.Wzglednie, .SzerokoscWzgledna = 0}
        Dim stala As New WelnonexDataGridTextBoxColumn With {.MappingName = "Id", .Width = 100}
        Dim dg As WelnonexDataGrid = Siatka(Tabela(2), stala, auto)
        Try
            Dim w As Integer = auto.Width
            Assert.NotEqual(50, w)
            ' The extra 100 pixels of form width all go to the auto column. For example, a width
            ' of 380 grows to 480.
            dg.FindForm.Width += 100
            Application.DoEvents()
            Assert.Equal(w + 100, auto.Width)
            Assert.Equal(100, stala.Width)
        Finally
            dg.FindForm.Dispose()
        End Try
    End Sub

End Class
