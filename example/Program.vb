''' <summary>
''' Przykład biblioteki: jedno okno z jej kontrolkami wypełnionymi danymi zrobionymi w kodzie.
''' </summary>
Module Program

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on the UI thread; without it, clipboard and
    ''' drag-and-drop on the controls fail.
    ''' </summary>
    <STAThread()>
    Sub Main()
        ' This must run before any control is created, or the controls are drawn without the
        ' system theme.
        Application.EnableVisualStyles()
        ' This shows the window and processes its messages, and it returns only after the window
        ' closes.
        Application.Run(New OknoPrzykladu)
    End Sub

End Module

Public Class OknoPrzykladu
    Inherits Form

    ''' <summary>
    ''' Field initializers run before the constructor body, so both tables are already filled when
    ''' New reads firmy.Rows.Count.
    ''' </summary>
    Private ReadOnly firmy As DataTable = TabelaFirm()
    Private ReadOnly zlecenia As DataTable = TabelaZlecen()

    Public Sub New()
        Text = "Welnonex - przykład"
        ClientSize = New Size(760, 520)

        Dim pasek As New WelnonexStatusBar With {.ShowPanels = True}
        ' The count is read once, so the panel shows "Firm: 4" and does not follow later changes
        ' to the rows.
        Dim opis As New ColorStatusBarPanel With {.Text = "Firm: " & firmy.Rows.Count, .BackColor = Color.Navy, .ForeColor = Color.Yellow, .AutoSize = StatusBarPanelAutoSize.Contents}
        Dim postep As New ProgressStatusBarPanel With {.Min = 0, .Max = 10, .Width = 200}
        pasek.Panels.AddRange(New StatusBarPanel() {opis, postep})
        ' Panel postępu rysuje się, gdy zna już swój pasek: wartość po dodaniu.
        postep.Value = 7

        Dim zakladki As New WelnonexTabControl With {.Dock = DockStyle.Fill}
        Dim stronaListy As New TabPage("Listy")
        Dim stronaSiatki As New TabPage("Siatka")
        Dim stronaObrazu As New TabPage("Obraz")
        ' The order of the array is the order of the tabs from left to right.
        zakladki.TabPages.AddRange(New TabPage() {stronaListy, stronaSiatki, stronaObrazu})

        ' Listy nad tabelą firm: wartością jest Id, widać nazwę.
        Dim combo As New WelnonexComboBox With {.Location = New Point(10, 10), .Width = 240}
        combo.UstalZrodlo(firmy, "Id", "Nazwa")
        ' The value 2 matches the Id of the second row of firmy.
        combo.Value = 2
        Dim lista As New WelnonexListBox With {.Location = New Point(10, 45), .Height = 160, .DrawMode = DrawMode.OwnerDrawFixed}
        ' The Id column is narrow and right-aligned so that the numbers line up.
        lista.Columns.Add(New WelnonexColumnHeader("", 40, "Id", "", HorizontalAlignment.Right))
        lista.Columns.Add(New WelnonexColumnHeader("", 200, "Nazwa"))
        lista.SetColumns(0, 0, 1)
        lista.ZrodloListy = firmy
        Dim pole As New TextBox With {.Location = New Point(400, 10), .Width = 200}
        ' The filter gets the text box to work with through PoleTextBox, so both controls are
        ' placed on the same page.
        Dim filtr As New FiltrPola With {.Location = New Point(610, 10), .Naglowek = "Firma", .NazwaPola = "Nazwa", .PoleTextBox = pole}
        stronaListy.Controls.AddRange(New Control() {combo, lista, pole, filtr})

        ' Siatka zleceń: firma wybierana z listy, uwagi w dużym polu tekstowym.
        Dim siatka As New WelnonexDataGrid With {.Dock = DockStyle.Fill}
        ' The DataGrid applies a table style only when MappingName equals the name of the bound
        ' table, here "Zlecenia".
        Dim styl As New DataGridTableStyle With {.MappingName = zlecenia.TableName}
        Dim kolNumer As New DataGridTextBoxColumn With {.MappingName = "Numer", .HeaderText = "Numer", .Width = 80}
        Dim kolFirma As New WelnonexDataGridComboBoxColumn With {.MappingName = "Firma", .HeaderText = "Firma", .Width = 200}
        ' Each integer in Zlecenia.Firma is looked up by Id and shown by Nazwa: order Z/2 has
        ' Firma 3, so its cell shows "Piekarnia Kłos".
        kolFirma.CreateStandardColumns(firmy.Columns("Id"), firmy.Columns("Nazwa"))
        kolFirma.ZrodloListy = firmy
        Dim kolUwagi As New WelnonexDataGridBigTextBoxColumn With {.MappingName = "Uwagi", .HeaderText = "Uwagi", .Width = 300, .DropDownLines = 5}
        styl.GridColumnStyles.AddRange(New DataGridColumnStyle() {kolNumer, kolFirma, kolUwagi})
        siatka.TableStyles.Add(styl)
        ' The table styles are added before the data source is set, so the grid uses the custom
        ' columns from the start.
        siatka.DataSource = zlecenia
        stronaSiatki.Controls.Add(siatka)

        Dim obraz As New WelnonexPictureBox With {.Dock = DockStyle.Fill, .Image = Rysunek()}
        stronaObrazu.Controls.Add(obraz)

        ' The status bar is added last, so it is docked first and takes the bottom edge, and the
        ' Fill-docked tabs take only the space left over.
        Controls.Add(zakladki)
        Controls.Add(pasek)
    End Sub

    Private Shared Function TabelaFirm() As DataTable
        Dim t As New DataTable("Firmy")
        t.Columns.Add("Id", GetType(Integer))
        t.Columns.Add("Nazwa", GetType(String))
        ' The Ids run from 1 to 4 in the order of the rows, and the other tables refer to
        ' companies by these numbers.
        For Each w As Object() In {New Object() {1, "Elektromont"}, New Object() {2, "Budimex Serwis"}, New Object() {3, "Piekarnia Kłos"}, New Object() {4, "Transbud"}}
            t.Rows.Add(w)
        Next
        Return t
    End Function

    Private Shared Function TabelaZlecen() As DataTable
        Dim t As New DataTable("Zlecenia")
        t.Columns.Add("Numer", GetType(String))
        t.Columns.Add("Firma", GetType(Integer))
        t.Columns.Add("Uwagi", GetType(String))
        t.Rows.Add("Z/1", 1, "Montaż instalacji")
        t.Rows.Add("Z/2", 3, "Przegląd pieca")
        ' Z/3 has an empty string, not DBNull, so its notes cell shows an empty value instead of a
        ' null.
        t.Rows.Add("Z/3", 2, "")
        Return t
    End Function

    ''' <summary>Obraz rysowany w kodzie: niebo, słońce i dom.</summary>
    Private Shared Function Rysunek() As Bitmap
        ' Using disposes only the Graphics object, while the bitmap outlives the block and is
        ' handed to the picture box.
        Dim b As New Bitmap(400, 300)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.SkyBlue)
            ' The ground fills the bottom 80 pixels, from y 220 to 300.
            g.FillRectangle(Brushes.ForestGreen, 0, 220, 400, 80)
            g.FillEllipse(Brushes.Gold, 300, 30, 60, 60)
            g.FillRectangle(Brushes.Firebrick, 120, 140, 120, 100)
            ' The roof spans x 110 to 250, 10 pixels wider than the walls on each side, and its
            ' peak is at y 80.
            g.FillPolygon(Brushes.SaddleBrown, New Point() {New Point(110, 140), New Point(180, 80), New Point(250, 140)})
        End Using
        Return b
    End Function

End Class
