' Testy dopasowania kolumn, paska stanu, zakładek, drzewa i nagłówków kolumn.
Public Class KontrolkiTests

    Private Shared Function Lista(szer As Integer, ParamArray kolumny() As ColumnHeader) As ListView
        ' Details view is needed for headers to show and take widths. Left 10 is the offset that
        ' DopasujKontrolkeDoKolumny_ListView adds to the column position (10 + 50 = 60).
        Dim lv As New ListView With {.View = View.Details, .Width = szer, .Left = 10}
        lv.Columns.AddRange(kolumny)
        Return lv
    End Function

    ''' <summary>Suma szerokości i odstępów po jednym pikselu: kolumna dopełniająca zajmuje resztę.</summary>
    Private Shared Function Zajete(lv As ListView) As Integer
        ' Each column adds one extra pixel, so after fitting, Zajete must equal ClientSize.Width
        ' exactly.
        Return lv.Columns.Cast(Of ColumnHeader).Sum(Function(c) c.Width + 1)
    End Function

    <Fact> Public Sub DopasujKolumny_ListView_ProcentIReszta()
        Dim a As New ColumnHeader With {.Text = "Nazwa", .Width = 50}
        Dim b As New ColumnHeader With {.Text = "Uwagi", .Width = 50}
        Dim c As New ColumnHeader With {.Text = "Kod", .Width = 100}
        Dim lv = Lista(400, a, b, c)
        Using f = Forma(lv)
            Dim cw = lv.ClientSize.Width
            ' a gets 25 percent, b with 0 becomes the filler, and c has no description, so it
            ' keeps 100. The expected width of a is 25 percent of cw - 102: for cw 396 that is
            ' CInt(25 * 294 / 100) = CInt(73.5) = 74, since CInt rounds to even.
            Kontrolki.DopasujKolumny(lv, New SzerKolumn() {New SzerKolumnListView(a, 25), New SzerKolumnListView(b, 0)})
            Assert.Equal(CInt(25.0F * (cw - 102) / 100.0F), a.Width)
            Assert.Equal(100, c.Width)
            Assert.Equal(cw, Zajete(lv))
            ' Widening a by 30 and calling DopasujOstatniaKolumne must take those 30 pixels from
            ' the last column c (100 to 70), not from filler b.
            a.Width += 30
            Kontrolki.DopasujOstatniaKolumne(lv)
            Assert.Equal(70, c.Width)
            Assert.Equal(cw, Zajete(lv))
        End Using
    End Sub

    <Fact> Public Sub WelnonexListView_PrzyZmianieRozmiaru()
        Dim a As New WelnonexColumnHeader("Nazwa", 50) With {.AutomatycznaSzerokosc = AutomatycznaSzerokoscEnum.Wzglednie, .SzerokoscWzgledna = 40}
        Dim k As New WelnonexColumnHeader("Kod", 60)
        Dim u As New WelnonexColumnHeader("Uwagi", 50) With {.AutomatycznaSzerokosc = AutomatycznaSzerokoscEnum.Wzglednie, .SzerokoscWzgledna = 0}
        Dim lv As New WelnonexListView With {.View = View.Details, .Width = 250}
        lv.Columns.AddRange(New ColumnHeader() {a, k, u})
        Using f = Forma(lv)
            ' On each resize the list refits itself: a takes 40 percent of cw - 62 (k's 60 plus
            ' 2), k keeps 60, and u with 0 fills the rest.
            For Each szer In {300, 500}
                lv.Width = szer
                Dim cw = lv.ClientSize.Width
                Assert.Equal(CInt(40.0F * (cw - 62) / 100.0F), a.Width)
                Assert.Equal(60, k.Width)
                Assert.Equal(cw, Zajete(lv))
            Next
            ' Opisy powstają przy każdej zmianie od nowa: nagłówek zachowuje swoje 0.
            Assert.Equal(0.0F, u.SzerokoscWzgledna)
        End Using
    End Sub

    <Fact> Public Sub DopasujKolumny_Reguly()
        Dim a As New ColumnHeader With {.Text = "A", .Width = 50}
        Dim b As New ColumnHeader With {.Text = "B", .Width = 50}
        Dim c As New ColumnHeader With {.Text = "C", .Width = 70}
        Dim d As New ColumnHeader With {.Text = "D", .Width = 100}
        Dim lv = Lista(500, a, b, c, d)
        Using f = Forma(lv)
            Dim cw = lv.ClientSize.Width
            ' Procenty ponad 100 bez kolumny dopełniającej: przeskalowane do 100 (60+60 -> 50+50).
            ' Kolumna z wartością ujemną i kolumna bez opisu zachowują szerokość.
            Dim wolne = cw - 173
            ' Worked case: with cw 496, free space is 496 - 173 = 323, so a and b each get about
            ' 161; the ±1 range allows for rounding.
            Kontrolki.DopasujKolumny(lv, New SzerKolumn() {New SzerKolumn(a, 60), New SzerKolumn(b, 60), New SzerKolumn(c, -1)})
            Assert.InRange(a.Width, wolne \ 2 - 1, wolne \ 2 + 1)
            Assert.Equal(a.Width, b.Width)
            Assert.Equal(70, c.Width)
            Assert.Equal(100, d.Width)
            ' Z kolumną dopełniającą: procenty do 95, 5 zostaje dla niej, a reszta pikseli trafia do niej.
            Dim opis = New SzerKolumn() {New SzerKolumn(a, 60), New SzerKolumn(b, 60), New SzerKolumn(c, 0)}
            Kontrolki.DopasujKolumny(lv, opis)
            ' 0.475 is half of 95 percent, the two 60s scaled down to sum to 95. With cw 496 that
            ' gives about (496 - 102) * 0.475 = 187 each.
            Assert.InRange(a.Width, (cw - 102) * 0.475 - 1, (cw - 102) * 0.475 + 1)
            Assert.Equal(a.Width, b.Width)
            Assert.Equal(cw, Zajete(lv))
            ' The filler's description is rewritten with the 5 percent left to it, compared to 3
            ' decimals.
            Assert.Equal(5.0F, opis(2).SzerokoscWzgledna, 3)
            ' Brak wolnego miejsca: wszystkie opisane kolumny, także ujemne, dostają zero.
            d.Width = cw
            Kontrolki.DopasujKolumny(lv, New SzerKolumn() {New SzerKolumn(a, 30), New SzerKolumn(b, 0), New SzerKolumn(c, -1)})
            ' Expected widths are listed in column order a, b, c, d.
            Assert.Equal({0, 0, 0, cw}, lv.Columns.Cast(Of ColumnHeader).Select(Function(x) x.Width).ToArray())
        End Using
    End Sub

    Private Shared Function Siatka(ByRef ts As DataGridTableStyle) As DataGrid
        Dim tb As New DataTable("Firmy")
        tb.Columns.Add("Nazwa") : tb.Columns.Add("Miasto") : tb.Columns.Add("Uwagi")
        tb.Rows.Add("Alfa", "Łódź", "")
        ' The row header width of 30 and the three 50-wide columns are the numbers the offsets and
        ' widths in the DataGrid tests are built from.
        ts = New DataGridTableStyle With {.MappingName = "Firmy", .RowHeaderWidth = 30}
        For Each n In {"Nazwa", "Miasto", "Uwagi"}
            ts.GridColumnStyles.Add(New DataGridTextBoxColumn With {.MappingName = n, .HeaderText = n, .Width = 50})
        Next
        ' Left 20 is the grid offset used by DopasujKontrolkeDoKolumny_DataGrid.
        Dim dg As New DataGrid With {.Left = 20, .Width = 400}
        dg.TableStyles.Add(ts)
        dg.DataSource = tb
        Return dg
    End Function

    <Fact> Public Sub DopasujKolumny_DataGrid()
        Dim ts As DataGridTableStyle = Nothing
        Dim dg = Siatka(ts)
        Dim k = ts.GridColumnStyles
        Using f = Forma(dg)
            ' Obszar kolumn: klient bez nagłówka wierszy, 2 pikseli i paska przewijania.
            Dim obszar = dg.ClientSize.Width - 30 - 2 - SystemInformation.VerticalScrollBarWidth
            ' Column 0 gets 50 percent and column 2 is the filler, while column 1 keeps 50. With
            ' obszar 300, column 0 would get CInt(50 * 248 / 100) = 124.
            Kontrolki.DopasujKolumny(dg, New SzerKolumn() {New SzerKolumnDataGrid(k(0), 50), New SzerKolumnDataGrid(k(2), 0)})
            Assert.Equal(CInt(50.0F * (obszar - 52) / 100.0F), k(0).Width)
            Assert.Equal(50, k(1).Width)
            ' Kolumna dopełniająca bierze resztę: szerokości i odstępy po pikselu wypełniają obszar.
            Assert.Equal(obszar, k(0).Width + k(1).Width + k(2).Width + 3)
            ' After column 1 is widened to 80, the last column must absorb the change so the sum
            ' still equals obszar.
            k(1).Width = 80
            Kontrolki.DopasujOstatniaKolumne(dg)
            Assert.Equal(obszar, k(0).Width + k(1).Width + k(2).Width + 3)
            Assert.Equal(80, k(1).Width)
        End Using
    End Sub

    <Fact> Public Sub DopasujKontrolkeDoKolumny_ListView()
        Dim b As New ColumnHeader With {.Width = 70}
        Dim lv = Lista(300, New ColumnHeader With {.Width = 50}, b, New ColumnHeader With {.Width = 30})
        Dim tx As New TextBox With {.Left = 1, .Width = 5}
        Using f = Forma(lv, tx)
            ' b follows the first 50-pixel column and the list sits at Left 10, so the text box
            ' must move to 60 and take b's 70 width.
            Kontrolki.DopasujKontrolkeDoKolumny(b, tx)
            Assert.Equal({60, 70}, {tx.Left, tx.Width})
            ' Nagłówek spoza listy nie rusza kontrolki.
            Kontrolki.DopasujKontrolkeDoKolumny(New ColumnHeader With {.Width = 90}, tx)
            Assert.Equal({60, 70}, {tx.Left, tx.Width})
        End Using
    End Sub

    <Fact> Public Sub DopasujKontrolkeDoKolumny_DataGrid()
        Dim ts As DataGridTableStyle = Nothing
        Dim dg = Siatka(ts)
        Dim tx As New TextBox
        Dim panel As New Panel With {.Left = 5, .Top = 250, .Width = 500}
        panel.Controls.Add(tx)
        Using f = Forma(dg, panel)
            ts.GridColumnStyles(1).Width = 60
            ' Względem panelu edytora: 20 + 30 (nagłówek wierszy) + 50 - 5.
            Kontrolki.DopasujKontrolkeDoKolumny(ts.GridColumnStyles(1), tx)
            ' Column 1 is 60 wide, so the box must take width 60 at the offset in the comment
            ' above.
            Assert.Equal({95, 60}, {tx.Left, tx.Width})
            ts.RowHeadersVisible = False
            Kontrolki.DopasujKontrolkeDoKolumny(ts.GridColumnStyles(2), tx)
            ' With row headers hidden, column 2 starts after 50 + 60 = 110 pixels, so Left = 20 +
            ' 110 - 5 = 125 and width 50.
            Assert.Equal({20 + 110 - 5, 50}, {tx.Left, tx.Width})
        End Using
    End Sub

    <Fact> Public Sub SzerKolumn_ToStringIKontrolaTypu()
        Dim lv = Lista(200, New ColumnHeader With {.Text = "Nazwa"}, New ColumnHeader With {.Text = "Uwagi"})
        ' ToString gives the header text, a colon and the percentage.
        Assert.Equal("Nazwa: 25", New SzerKolumn(lv.Columns(0), 25).ToString())
        ' OstKolumnaDopasowana must yield a single description: the list's last column with 0,
        ' i.e. as filler.
        Assert.Equal("Uwagi: 0", SzerKolumn.OstKolumnaDopasowana(lv).Single().ToString())
        ' A control that is not a column header must make the constructor throw
        ' InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Function() New SzerKolumn(New TextBox, 10))
    End Sub

    ' ---------- Pasek stanu ----------

    Private Shared Function Rysuj(sb As StatusBar) As Bitmap
        ' The caller owns and disposes the returned bitmap.
        Dim bmp As New Bitmap(sb.Width, sb.Height)
        sb.DrawToBitmap(bmp, New Rectangle(0, 0, sb.Width, sb.Height))
        Return bmp
    End Function

    ''' <summary>Liczy piksele w danym kolorze w prostokącie.</summary>
    Private Shared Function Ile(bmp As Bitmap, r As Rectangle, kolor As Color) As Integer
        Dim n = 0
        ' The rectangle is clipped to the bitmap, so any part outside it counts nothing.
        For x = Math.Max(r.Left, 0) To Math.Min(r.Right, bmp.Width) - 1
            For y = Math.Max(r.Top, 0) To Math.Min(r.Bottom, bmp.Height) - 1
                ' Compared as ARGB because Color equality also compares names, so a named colour
                ' would never equal a pixel read back.
                If bmp.GetPixel(x, y).ToArgb() = kolor.ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function

    Private Shared Function Pasek(ByRef cp As ColorStatusBarPanel, ByRef pp As ProgressStatusBarPanel) As WelnonexStatusBar
        ' ShowPanels must be on for the panels to be drawn at all.
        Dim sb As New WelnonexStatusBar With {.ShowPanels = True}
        cp = New ColorStatusBarPanel With {.Text = "WWW", .Width = 150}
        ' The progress panel follows the 150-wide colour panel: yellow background, green fill.
        pp = New ProgressStatusBarPanel With {.Width = 200, .BackColor = Color.Yellow, .MinToMaxColor = Color.Green}
        sb.Panels.AddRange(New StatusBarPanel() {cp, pp})
        Return sb
    End Function

    ''' <summary>Prostokąt panelu, który pasek podaje przy rysowaniu.</summary>
    Private Shared Function Granice(sb As StatusBar, panel As StatusBarPanel) As Rectangle
        Dim g As Rectangle
        ' Captures the bounds the bar passes to DrawItem for this panel during one render; stays
        ' empty if the panel is never drawn through DrawItem.
        Dim h As StatusBarDrawItemEventHandler = Sub(s, e) If e.Panel Is panel Then g = e.Bounds
        AddHandler sb.DrawItem, h
        Rysuj(sb).Dispose()
        RemoveHandler sb.DrawItem, h
        Return g
    End Function

    <Fact> Public Sub StatusBar_ColorStatusBarPanel()
        Dim cp As ColorStatusBarPanel = Nothing, pp As ProgressStatusBarPanel = Nothing
        Dim sb = Pasek(cp, pp)
        Using f = Forma(sb)
            Dim g = Granice(sb, pp)
            cp.BackColor = Color.Red
            cp.ForeColor = Color.Blue
            ' Area 0..140 lies inside the 150-wide colour panel; x 135 is near its right edge,
            ' clear of the text, so it shows the background.
            Dim panel As New Rectangle(0, 0, 140, sb.Height)
            Dim maly As Integer
            Using bmp = Rysuj(sb)
                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(135, sb.Height \ 2).ToArgb())
                maly = Ile(bmp, panel, Color.Blue)
                Assert.True(maly > 0)
            End Using
            ' A larger bold font must draw more than twice as many blue pixels.
            cp.Font = New Font(FontFamily.GenericSansSerif, 16, FontStyle.Bold)
            Using bmp = Rysuj(sb)
                Assert.True(Ile(bmp, panel, Color.Blue) > 2 * maly)
            End Using
            ' Bez własnych kolorów panel bierze kolory paska.
            cp.BackColor = Color.Empty
            Using bmp = Rysuj(sb)
                Assert.Equal(sb.BackColor.ToArgb(), bmp.GetPixel(135, sb.Height \ 2).ToArgb())
            End Using
            ' Zwykły pasek jak w kodzie projektanta: panel bez ustawionych kolorów rysuje się po EndInit.
            Dim zwykly As New StatusBar With {.ShowPanels = True}
            Dim cz As New ColorStatusBarPanel With {.Text = "WWW", .Width = 150}
            CType(cz, System.ComponentModel.ISupportInitialize).BeginInit()
            zwykly.Panels.Add(cz)
            CType(cz, System.ComponentModel.ISupportInitialize).EndInit()
            f.Controls.Add(zwykly)
            Using bmp = Rysuj(zwykly)
                Assert.True(Ile(bmp, panel, zwykly.ForeColor) > 0)
            End Using
        End Using
    End Sub

    <Fact> Public Sub StatusBar_ProgressStatusBarPanel()
        Dim cp As ColorStatusBarPanel = Nothing, pp As ProgressStatusBarPanel = Nothing
        Dim sb = Pasek(cp, pp)
        Using f = Forma(sb)
            Dim g = Granice(sb, pp)
            ' Max 4 and two Zwieksz calls give Value 2, half the range, so the left quarter must
            ' be green fill and the right three quarters still yellow.
            pp.Max = 4
            pp.Zwieksz()
            pp.Zwieksz()
            Assert.Equal(2.0, pp.Value)
            Dim y = g.Top + g.Height \ 2
            Using bmp = Rysuj(sb)
                Assert.Equal(Color.Green.ToArgb(), bmp.GetPixel(g.Left + g.Width \ 4, y).ToArgb())
                Assert.Equal(Color.Yellow.ToArgb(), bmp.GetPixel(g.Left + g.Width * 3 \ 4, y).ToArgb())
            End Using
            ' Hide must reset Min, Max and Value to zero, after which the panel shows only the
            ' bar's background.
            pp.Hide()
            Assert.Equal({0.0, 0.0, 0.0}, {pp.Min, pp.Max, pp.Value})
            Using bmp = Rysuj(sb)
                Assert.Equal(sb.BackColor.ToArgb(), bmp.GetPixel(g.Left + g.Width \ 4, y).ToArgb())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Range 2..12 is probed at 15 and 60 percent of the panel width. Below Min, at Min, at Max and
    ''' above Max the panel takes a single state colour. At 7 the fill reaches (7 - 2) / 10 = 50
    ''' percent, so 15 percent is green and 60 percent yellow.
    ''' </summary>
    <Theory>
    <InlineData(1, "Orange", "Orange")>
    <InlineData(2, "Pink", "Pink")>
    <InlineData(7, "Green", "Yellow")>
    <InlineData(12, "Navy", "Navy")>
    <InlineData(20, "Purple", "Purple")>
    Public Sub ProgressStatusBarPanel_KoloryWgStanu(wartosc As Double, przy15 As String, przy60 As String)
        Dim cp As ColorStatusBarPanel = Nothing, pp As ProgressStatusBarPanel = Nothing
        Dim sb = Pasek(cp, pp)
        Using f = Forma(sb)
            Dim g = Granice(sb, pp)
            pp.LessThanMinColor = Color.Orange
            pp.MinColor = Color.Pink
            pp.MaxColor = Color.Navy
            pp.GreaterThanMaxColor = Color.Purple
            ' Max zeruje Min, więc najpierw Max (zakres 2..12).
            pp.Max = 12
            pp.Min = 2
            pp.Value = wartosc
            Dim y = g.Top + g.Height \ 2
            Using bmp = Rysuj(sb)
                Assert.Equal(Color.FromName(przy15).ToArgb(), bmp.GetPixel(g.Left + g.Width * 15 \ 100, y).ToArgb())
                Assert.Equal(Color.FromName(przy60).ToArgb(), bmp.GetPixel(g.Left + g.Width * 60 \ 100, y).ToArgb())
            End Using
        End Using
    End Sub

    ' ---------- Zakładki ----------

    Private Shared Function Zakladki(ByRef strony() As TabPage) As WelnonexTabControl
        ' Names p1..p3 let SelectTab and the theories find pages by name.
        Dim tc As New WelnonexTabControl With {.Size = New Size(400, 200), .BackTabColor = Color.SteelBlue, .SelectedTabColor = Color.LightGreen}
        strony = {New TabPage("Pierwsza") With {.Name = "p1"}, New TabPage("Druga") With {.Name = "p2"}, New TabPage("Trzecia") With {.Name = "p3"}}
        tc.TabPages.AddRange(strony)
        Return tc
    End Function

    ''' <summary>Zrzut ekranu kontrolki po jej przemalowaniu.</summary>
    Private Shared Function Zrzut(c As Control) As Bitmap
        ' CopyFromScreen reads the screen, not the control, so Refresh and DoEvents must paint it
        ' first, and the form must be visible and not covered.
        c.Refresh()
        Application.DoEvents()
        Dim bmp As New Bitmap(c.Width, c.Height)
        Using g = Graphics.FromImage(bmp)
            g.CopyFromScreen(c.PointToScreen(Point.Empty), Point.Empty, c.Size)
        End Using
        Return bmp
    End Function

    <Fact> Public Sub TabControl_MalujeWlasneZakladki()
        Dim s() As TabPage = Nothing
        Dim tc = Zakladki(s)
        Using f = Forma(tc)
            tc.SelectTab(1)
            Using bmp = Zrzut(tc)
                Dim r0 = tc.GetTabRect(0), r1 = tc.GetTabRect(1), r2 = tc.GetTabRect(2)
                ' The unselected tab must be mostly Wheat and the selected one mostly LightGreen,
                ' each over a third of its pixels.
                Assert.True(Ile(bmp, r0, Color.Wheat) > r0.Width * r0.Height \ 3)
                Assert.True(Ile(bmp, r1, Color.LightGreen) > r1.Width * r1.Height \ 3)
                ' Pas za ostatnią zakładką ma kolor tła zakładek.
                Assert.Equal(Color.SteelBlue.ToArgb(), bmp.GetPixel(r2.Right + 20, r2.Top + r2.Height \ 2).ToArgb())
                tc.HideTab(s(0))
            End Using
            Using bmp = Zrzut(tc)
                ' Ukryta strona jest na końcu, a jej zakładka zamalowana tłem.
                Dim r = tc.GetTabRect(2)
                Assert.Same(s(0), tc.TabPages(2))
                Assert.Equal(0, Ile(bmp, r, Color.Wheat))
                Assert.True(Ile(bmp, r, Color.SteelBlue) > r.Width * r.Height \ 2)
                ' Kliknięcie w miejsce ukrytej zakładki jej nie wybiera.
                Dim klik As New MouseEventArgs(MouseButtons.Left, 1, r.Left + r.Width \ 2, r.Top + r.Height \ 2, 0)
                ' OnMouseDown is protected, so it is invoked through reflection to click the
                ' centre of the hidden tab's rectangle.
                GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tc, {klik})
                Assert.Same(s(1), tc.SelectedTab)
            End Using
            ' Z listą obrazków strona bez obrazka (ImageIndex -1) też się maluje.
            tc.ImageList = New ImageList
            tc.ImageList.Images.Add(New Bitmap(16, 16))
            Using bmp = Zrzut(tc)
                Dim r = tc.GetTabRect(0)
                Assert.True(Ile(bmp, r, Color.LightGreen) > r.Width * r.Height \ 3)
            End Using
        End Using
    End Sub

    <Fact> Public Sub TabControl_SelectTabHideTabShowTab()
        Dim s() As TabPage = Nothing
        Dim tc = Zakladki(s)
        Using f = Forma(tc)
            tc.SelectTab(2)
            Assert.Same(s(2), tc.SelectedTab)
            tc.SelectTab(s(1))
            Assert.Same(s(1), tc.SelectedTab)
            tc.SelectTab("p1")
            Assert.Same(s(0), tc.SelectedTab)
            ' An unknown name must leave the selection unchanged.
            tc.SelectTab("brak")
            Assert.Same(s(0), tc.SelectedTab)
            tc.HideTab(s(1))
            ' HideTab moves the page to the end. Hiding s(2) then moves it behind s(1), and
            ' ShowTab(s(2)) puts it back before the hidden s(1).
            Assert.Equal({s(0), s(2), s(1)}, tc.TabPages.Cast(Of TabPage).ToArray())
            tc.HideTab(s(2))
            Assert.Equal({s(0), s(1), s(2)}, tc.TabPages.Cast(Of TabPage).ToArray())
            tc.ShowTab(s(2))
            Assert.Equal({s(0), s(2), s(1)}, tc.TabPages.Cast(Of TabPage).ToArray())
            Assert.Same(s(0), tc.SelectedTab)
            ' Strona dodana po usunięciu innej też jest zarejestrowana.
            tc.TabPages.Remove(s(0))
            Dim nowa As New TabPage("Czwarta")
            tc.TabPages.Add(nowa)
            tc.HideTab(s(2))
            Assert.Equal({nowa, s(1), s(2)}, tc.TabPages.Cast(Of TabPage).ToArray())
        End Using
    End Sub

    ''' <summary>Po ukryciu wybranej strony wybór przechodzi na najbliższą widoczną przed nią, a gdy jej brak - za nią.</summary>
    <Theory>
    <InlineData(1, "", "p1")>
    <InlineData(2, "", "p2")>
    <InlineData(0, "", "p2")>
    <InlineData(1, "p1", "p3")>
    <InlineData(0, "p2", "p3")>
    Public Sub TabControl_WyborPoUkryciuWybranej(wybrana As Integer, ukryta As String, oczekiwana As String)
        Dim s() As TabPage = Nothing
        Dim tc = Zakladki(s)
        Using f = Forma(tc)
            ' Worked case: wybrana 0 with p2 hidden gives order p1, p3, p2. Hiding p1 leaves no
            ' visible page before it, so p3 after it is chosen.
            If ukryta <> "" Then tc.HideTab(s.Single(Function(p) p.Name = ukryta))
            tc.SelectTab(s(wybrana))
            tc.HideTab(s(wybrana))
            Assert.Equal(oczekiwana, tc.SelectedTab.Name)
        End Using
    End Sub

    ' ---------- Drzewo ----------

    Private Shared Function Drzewo(ByRef wezly() As WelnonexTreeNode) As WelnonexTreeView
        ' The two Mazowsze nodes under different roots, tagged MZ and MZ2, make the text and path
        ' lookups ambiguous. Each node is built with the node whose Nodes it is then added to.
        Dim pl As New WelnonexTreeNode("Polska", "PL", Nothing)
        Dim mz As New WelnonexTreeNode("Mazowsze", "MZ", pl)
        Dim wa As New WelnonexTreeNode("Warszawa", "WA", mz)
        Dim de As New WelnonexTreeNode("Niemcy", "DE", Nothing)
        Dim mz2 As New WelnonexTreeNode("Mazowsze", "MZ2", de)
        pl.Nodes.Add(mz) : mz.Nodes.Add(wa) : de.Nodes.Add(mz2)
        Dim tv As New WelnonexTreeView With {.Height = 200}
        tv.Nodes.AddRange({pl, de})
        wezly = {pl, mz, wa, de, mz2}
        Return tv
    End Function

    <Fact> Public Sub TreeView_SelectPathSelectNodeFindByTag()
        Dim w() As WelnonexTreeNode = Nothing
        Dim tv = Drzewo(w)
        Using f = Forma(tv)
            ' Bez zapisanej ścieżki i wybranego węzła LoadPath nie zgłasza AfterSelect bez węzła.
            tv.SelectedNode = Nothing
            ' Any AfterSelect raised for a node without text, or with no node, fails inside this
            ' handler.
            AddHandler tv.AfterSelect, Sub(s, e) Assert.NotNull(e.Node.Text)
            ' The registry key is expected not to exist, so no path has been saved.
            tv.LoadPath(New TBListaParametrowReg(Microsoft.Win32.Registry.CurrentUser, "Software\WelnonexTests\Brak"))
            ' Sciezka joins texts from the root with /, and Poziom counts from 1 at the root.
            Assert.Equal({"Polska/Mazowsze/Warszawa", "Niemcy/Mazowsze"}, {w(2).Sciezka, w(4).Sciezka})
            Assert.Equal({1, 2, 3}, {w(0).Poziom, w(1).Poziom, w(2).Poziom})
            ' Ścieżka bez względu na wielkość liter.
            WelnonexTreeView.SelectPath(tv, "niemcy\MAZOWSZE")
            Assert.Same(w(4), tv.SelectedNode)
            ' Po znaczniku i po tekście (tekst z uwzględnieniem wielkości liter, pierwszy w głąb).
            tv.SelectNode("WA")
            Assert.Same(w(2), tv.SelectedNode)
            ' By text, the depth-first search must find Polska's Mazowsze before Niemcy's.
            WelnonexTreeView.SelectNode(tv, "Mazowsze")
            Assert.Same(w(1), tv.SelectedNode)
            WelnonexTreeView.SelectNode(tv, CObj("DE"))
            Assert.Same(w(3), tv.SelectedNode)
            ' Lowercase text and an unknown key match nothing and must leave w(3) selected.
            WelnonexTreeView.SelectNode(tv, "mazowsze")
            tv.SelectNode("brak")
            Assert.Same(w(3), tv.SelectedNode)
            Assert.Same(w(4), tv.FindByTag("MZ2"))
            Assert.Null(tv.FindByTag("XX"))
        End Using
    End Sub

    ''' <summary>
    ''' Every row starts with w(4) selected. As the rows show, a segment with no match is skipped
    ''' and the next segment is looked up at the same level. When no segment matches, the selection
    ''' stays on w(4).
    ''' </summary>
    <Theory>
    <InlineData("Polska\Brak\Mazowsze", 1)>
    <InlineData("Polska\Mazowsze\Brak", 1)>
    <InlineData("Brak\Niemcy", 3)>
    <InlineData("Brak\Inny", 4)>
    Public Sub TreeView_SelectPathZBrakujacymOdcinkiem(sciezka As String, oczekiwany As Integer)
        Dim w() As WelnonexTreeNode = Nothing
        Dim tv = Drzewo(w)
        Using f = Forma(tv)
            tv.SelectedNode = w(4)
            WelnonexTreeView.SelectPath(tv, sciezka)
            Assert.Same(w(oczekiwany), tv.SelectedNode)
        End Using
    End Sub

    ' ---------- Nagłówki kolumn ----------

    <Fact> Public Sub ListColumnHeaderCollection_IndexZdarzeniaClone()
        Dim kol As New ListColumnHeaderCollection
        Dim zdarzenia As New List(Of String)
        ' Records the change type and NewIndex of each event; Clear is expected to raise a single
        ' Reset with index -1.
        AddHandler kol.ListChanged, Sub(s, e) zdarzenia.Add(e.ListChangedType.ToString() & e.NewIndex)
        ' The arguments are text, width, mapping, format and alignment, as the Clone assertion
        ' reads them back.
        Dim a As New WelnonexColumnHeader("Kod", 40, "kod", "0000", HorizontalAlignment.Right)
        kol.Add(a)
        kol.AddRange({New WelnonexColumnHeader("Nazwa", 100), New WelnonexColumnHeader("Miasto", 80)})
        Assert.Equal({0, 1, 2}, kol.Cast(Of WelnonexColumnHeader).Select(Function(c) c.Index).ToArray())
        Dim drugi As New ListColumnHeaderCollection
        ' AddRange also accepts another collection of headers.
        drugi.AddRange(kol)
        Assert.Equal(3, drugi.Count)
        kol.Clear()
        Assert.Equal({"ItemAdded0", "ItemAdded1", "ItemAdded2", "Reset-1"}, zdarzenia)
        Assert.Equal(0, kol.Count)

        ' Clone must be a separate object carrying text, width, alignment, format and column
        ' mapping.
        Dim k = a.Clone()
        Assert.NotSame(a, k)
        Assert.Equal({"Kod", "40", "Right", "0000", "kod"}, {k.Text, k.Width.ToString(), k.TextAlign.ToString(), k.Format, k.ColumnMapping})
    End Sub
End Class
