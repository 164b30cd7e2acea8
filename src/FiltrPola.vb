Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlTypes
Imports Microsoft.VisualBasic
Public Class FiltrPola
    Inherits System.Windows.Forms.UserControl

    Private WithEvents f As Form
    Private WithEvents dg As WelnonexDataGrid
    Private WithEvents bind As CurrencyManager
    Dim dgc_wod, dgc_wdo As WelnonexDataGridTextBoxColumn
    Dim dgc_wylacz As DataGridBoolColumn
    Dim dbt As DataGridTableStyle
    Dim ds As DataSet
    Dim tb As DataTable
    Private WithEvents bt_ok As System.Windows.Forms.Button
    Private WithEvents bt_czysc As System.Windows.Forms.Button
    Private WithEvents bt_test As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The table name "dane" must match the table style MappingName and the grid DataMember set
        ' in btStart_Click, or the grid will not show these columns.
        tb = New DataTable
        With tb
            .TableName = "dane"
            .Columns.Add(New DataColumn("wod", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("wdo", System.Type.GetType("System.String")))
            .Columns.Add(New DataColumn("wylacz", System.Type.GetType("System.Boolean")))
            ' New rows start as not excluded, so the CBool(w("wylacz")) calls never meet DBNull
            ' for rows added through the grid.
            .Columns.Item("wylacz").DefaultValue = False
        End With
        ds = New DataSet
        With ds
            .Tables.Add(tb)
        End With

    End Sub
    Private maska_str, nagl_str As String
    Private szer_kol As Integer
    Private text_box As TextBox
    Private nzw_pola As String
    Private nzw_pola_opis As String
    Private WithEvents opis As ColorLabel
    '' Przyjmuje nagłówek filtra np. Firma
    <System.ComponentModel.Description("Nagłówek okienka z filtrem."), _
    System.ComponentModel.Category("Appearance")> _
    Public Property Naglowek() As String
        Get
            Return Me.nagl_str
        End Get
        Set(ByVal Value As String)
            Me.nagl_str = Value
        End Set
    End Property
    ' Przyjmuje nazwę pole w bazie danych stosowane w funkcji where
    <System.ComponentModel.Description("Nazwa filtrowanego pola w bazie danych."), _
    System.ComponentModel.Category("Formatowanie")> _
    Public Property NazwaPola() As String
        Get
            Return Me.nzw_pola
        End Get
        Set(ByVal Value As String)
            Me.nzw_pola = Value
        End Set
    End Property
    ' Przyjmuje opisową nazwę pola w bazie danych
    <System.ComponentModel.Description("Nazwa opisowa filtrowanego pola w bazie danych."), _
    System.ComponentModel.Category("Formatowanie")> _
    Public Property NazwaPolaOpis() As String
        Get
            Return Me.nzw_pola_opis
        End Get
        Set(ByVal Value As String)
            Me.nzw_pola_opis = Value
        End Set
    End Property
    ' Przyjmuje maskę wprowadzania np. MCutyCyfry
    <System.ComponentModel.Description("Maska wprowadzania danych."), _
    System.ComponentModel.Category("Formatowanie")> _
    Public Property Maska() As String
        Get
            Return Me.maska_str
        End Get
        Set(ByVal Value As String)
            Me.maska_str = Value
        End Set
    End Property
    <System.ComponentModel.Description("Szerokość maskowanej kolumny."), _
    System.ComponentModel.Category("Formatowanie")> _
    Public Property SzerokoscKolumny() As Integer
        Get
            Return Me.szer_kol
        End Get
        Set(ByVal Value As Integer)
            Me.szer_kol = Value
        End Set
    End Property
    <System.ComponentModel.Description("Szerokość maskowanej kolumny."), _
    System.ComponentModel.Category("Formatowanie")> _
    Public Property PoleTextBox() As TextBox
        Get
            Return Me.text_box
        End Get
        Set(ByVal Value As TextBox)
            Me.text_box = Value
        End Set
    End Property
    <System.ComponentModel.Description("Ustalono filtr."), _
    System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property JestFiltr() As Boolean
        Get
            ' Counts every row, including rows whose bounds are both empty, so this can be True
            ' while FiltrSql and OpisFiltru are still empty.
            Return (tb.Rows.Count > 0)
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
    System.ComponentModel.Description("Pusty filtr.")> _
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return (tb Is Nothing OrElse tb.Rows.Count = 0)
        End Get
    End Property
    ' Właściwość Filtr zwraca opis filtru np. Firma = Alfa 
    <System.ComponentModel.Description("Opis filtru wynikowego."), _
    System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property OpisFiltru() As String
        Get
            ' These boxes are never shown. They only apply Maska to each stored value so the
            ' summary shows it in masked form.
            Dim wod, wdo As New WelnonexTextBox
            Dim nzw As String
            Dim w As DataRow
            Dim nierowne, wielokropek As Char
            ' Unicode ≠, shown for an excluded single value or range.
            nierowne = ChrW(8800)
            ' Unicode horizontal ellipsis, placed between the two bounds of a range.
            wielokropek = ChrW(8230)
            ' Unicode ≤ and ≥, used for an included range open on one side.
            Dim mniejsze_rowne As Char = ChrW(8804)
            Dim wieksze_rowne As Char = ChrW(8805)

            If tb Is Nothing Then Return ""
            If tb.Rows.Count = 0 Then Return ""
            nzw = nzw_pola_opis
            If nzw = "" Then nzw = nzw_pola
            If nzw = "" Then Return ""
            wod.Formatowanie.Maska = Maska : wod.Formatowanie.ZnakiGlobalne = ZnakiGlobalneAkcja.Nie
            wdo.Formatowanie.Maska = Maska : wdo.Formatowanie.ZnakiGlobalne = ZnakiGlobalneAkcja.Nie

            OpisFiltru = "Dla wartości " & nzw & ", które: "
            OpisFiltru = nzw & ": "

            With tb
                For Each w In .Rows
                    wod.Text = ""
                    wdo.Text = ""
                    If Not TypeOf w("wod") Is DBNull Then wod.Text = w("wod")
                    If Not TypeOf w("wdo") Is DBNull Then wdo.Text = w("wdo")

                    ' Rows with both bounds empty add nothing to the summary.
                    If Not wod.IsEmpty() Or Not wdo.IsEmpty() Then
                        '' filtr uproszczony, gdy brak znaków globalnych lub owe same
                        '' np. E* = 'E*' gdy nie stosujemy znaków globalnych w filtrze
                        If wod.Formatowanie.SaZnakiGlobalne = True Or wod.Text = wdo.Text Then
                            '' = Firma
                            If CBool(w("wylacz")) Then
                                OpisFiltru = OpisFiltru & nierowne & " " & wod.TextZnakiGlobalneZMaska
                            Else
                                OpisFiltru = OpisFiltru & "= " & wod.TextZnakiGlobalneZMaska
                            End If
                        ElseIf Not wod.IsEmpty() And Not wdo.IsEmpty() Then
                            '' od wartości = E* do wartości = K*
                            If CBool(w("wylacz")) Then
                                OpisFiltru = OpisFiltru & nierowne
                            Else
                                OpisFiltru = OpisFiltru & "= "
                            End If
                            OpisFiltru = OpisFiltru & " [" & wod.TextZnakiGlobalneZMaska & " " & wielokropek & " " & wdo.TextZnakiGlobalneZMaska & "]"
                        ElseIf wod.IsEmpty() Then
                            If CBool(w("wylacz")) Then
                                OpisFiltru = OpisFiltru & "> "
                            Else
                                OpisFiltru = OpisFiltru & mniejsze_rowne & " "
                            End If
                            OpisFiltru = OpisFiltru & wdo.TextZnakiGlobalneZMaska
                        ElseIf wdo.IsEmpty() Then
                            If CBool(w("wylacz")) Then
                                OpisFiltru = OpisFiltru & "< "
                            Else
                                OpisFiltru = OpisFiltru & wieksze_rowne & " "
                            End If
                            OpisFiltru = OpisFiltru & wod.TextZnakiGlobalneZMaska
                        End If
                        OpisFiltru = OpisFiltru & " oraz "
                    End If
                Next
            End With
            ' Every row appends " oraz " (six characters), so the last one is cut off. For
            ' example, "Firma: = A oraz ≠ B oraz " becomes "Firma: = A oraz ≠ B".
            If OpisFiltru.EndsWith(" oraz ") Then
                OpisFiltru = OpisFiltru.Substring(0, OpisFiltru.Length - 6)
            End If
            ' Rows whose bounds are all empty describe nothing, as JestFiltr notes.
            If OpisFiltru = nzw & ": " Then OpisFiltru = ""

        End Get
    End Property
    '' Właściwość Filtr zwraca filtr np. Firma like Alfa$%
    <System.ComponentModel.Description("Filtr wynikowy."), _
    System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property FiltrSql() As String
        Get
            Dim w As DataRow
            Dim Filtr As String = ""
            Dim od, do_ As New WelnonexTextBox
            If tb Is Nothing Then Return ""
            If nzw_pola = "" Then Return ""

            od.Formatowanie.Maska = Maska : od.Formatowanie.ZnakiGlobalne = ZnakiGlobalneAkcja.Nie
            do_.Formatowanie.Maska = Maska : do_.Formatowanie.ZnakiGlobalne = ZnakiGlobalneAkcja.Nie

            ' Included rows go first, each as " OR (...)". Excluded rows follow, each as " AND NOT
            ' (...)". For example, included A..C and excluded B give "(f >= A AND f <= C) AND NOT
            ' (f >= B AND f <= B)" once the leading OR is removed.
            For Each w In tb.Rows
                If CBool(w("wylacz")) = False Then
                    od.Text = "" : do_.Text = ""
                    If Not TypeOf w("wod") Is DBNull Then od.Text = w("wod")
                    If Not TypeOf w("wdo") Is DBNull Then do_.Text = w("wdo")

                    If filtr_od_do(od, do_) > "" Then Filtr = Filtr & " OR (" & filtr_od_do(od, do_)
                End If
            Next
            ' Several included rows are bracketed together, so the excluded rows apply to all of them.
            If Filtr.LastIndexOf(" OR (") > 0 Then Filtr = " OR (" & Filtr.Substring(4) & ")"
            For Each w In tb.Rows
                If CBool(w("wylacz")) Then
                    od.Text = "" : do_.Text = ""
                    If Not TypeOf w("wod") Is DBNull Then od.Text = w("wod")
                    If Not TypeOf w("wdo") Is DBNull Then do_.Text = w("wdo")

                    If filtr_od_do(od, do_) > "" Then Filtr = Filtr & " AND NOT (" & filtr_od_do(od, do_)
                End If
            Next
            ' The text can only begin with " OR" or " AND", so at least three characters are
            ' present. When every row is excluded, the result starts with " NOT (".
            If Filtr > "" Then
                If Filtr.Substring(0, 3) = " OR" Then
                    Filtr = Filtr.Substring(3)
                Else
                    If Filtr.Substring(0, 4) = " AND" Then
                        Filtr = Filtr.Substring(4)
                    End If
                End If
            End If
            Return Filtr
        End Get
    End Property
    Public Sub OpisPola(ByVal _nazwa_db As String, ByVal _opis As String)
        NazwaPola = _nazwa_db
        NazwaPolaOpis = _opis
    End Sub
    '' Metoda filtr_od_do zwraca filtr np. dzialy >= D  to str_od = D
    ''                          dzialy <= G     str_do = G
    ''                   za tym wyrażeniem nie stawiasz or ani and
    Private Function filtr_od_do(ByVal od_ As WelnonexTextBox, ByVal do_ As WelnonexTextBox) As String
        Dim str As String = ""
        If od_.TextBezMaski > "" Or do_.TextBezMaski > "" Then
            If od_.TextBezMaski > "" Then
                ' The field condition comes out as an equality. Changing "=" to ">=" makes it a
                ' lower bound, and "<=" below makes it an upper bound. Only the operator after the
                ' field name is replaced, an "=" inside the value stays.
                str = str & Strings.Replace(od_.FiltrSql(nzw_pola), nzw_pola & " = ", nzw_pola & " >= ", 1, 1)
            End If
            If do_.TextBezMaski > "" Then
                If od_.TextBezMaski > "" Then str = str & " AND "
                str = str & Strings.Replace(do_.FiltrSql(nzw_pola), nzw_pola & " = ", nzw_pola & " <= ", 1, 1)
            End If
            str = str & ")"
        End If
        Return str
    End Function
    Private Sub btStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btStart.Click
        Dim wynik As DialogResult
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FiltrPola))
        ' A new dialog is built on each click, but tb and ds live as long as the control, so rows
        ' entered earlier are shown again.
        f = New Form()
        f.SuspendLayout()
        f.Text = "Filtr"
        If nagl_str > "" Then f.Text = nagl_str
        f.Size = New System.Drawing.Size(400, 300)
        f.StartPosition = FormStartPosition.CenterParent
        f.Icon = CType(resources.GetObject("Form.Icon"), System.Drawing.Icon)
        f.ShowInTaskbar = False

        dg = New WelnonexDataGrid
        dg.Location = New Point(10, 10)
        ' Leaves 10 pixels on each side and 50 pixels at the bottom for the button row.
        dg.Size = New Size(f.ClientSize.Width - 20, f.ClientSize.Height - 30 - 30)
        dg.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        dg.CaptionVisible = False
        f.Controls.Add(dg)

        bt_ok = New System.Windows.Forms.Button
        ' Integer position, so CenterParent and the mirrored Wyczyść button stay symmetric. With a
        ' client width of 380, OK sits at x = 60 and Wyczyść at 380 - 60 - 100 = 220.
        bt_ok.Location = New Point((f.ClientSize.Width - 200) / 3, dg.Size.Height + 20)
        bt_ok.Size = New Size(100, 30)
        bt_ok.Text = "&OK"
        bt_ok.DialogResult = System.Windows.Forms.DialogResult.OK
        f.Controls.Add(bt_ok)

        bt_czysc = New System.Windows.Forms.Button
        bt_czysc.Location = New Point(f.ClientSize.Width - bt_ok.Location.X - 100, dg.Size.Height + 20)
        bt_czysc.Size = New Size(100, 30)
        bt_czysc.Text = "&Wyczyść"
        f.Controls.Add(bt_czysc)

        bt_test = New System.Windows.Forms.Button
        bt_test.Location = New Point(5, dg.Size.Height + 20)
        bt_test.Size = New Size(30, 30)
        bt_test.Text = "&Test"
        f.Controls.Add(bt_test)

        dgc_wod = New WelnonexDataGridTextBoxColumn
        With dgc_wod
            .MappingName = "wod"
            .Maska = "*" & maska_str : .Formatowanie.ZnakiGlobalne = ZnakiGlobalneAkcja.Nie
            .HeaderText = "Od"
            .NullText = ""
            .Width = 100
            If szer_kol > 0 Then .Width = szer_kol
        End With
        dgc_wdo = New WelnonexDataGridTextBoxColumn
        With dgc_wdo
            .MappingName = "wdo"
            .Maska = "*" & maska_str : .Formatowanie.ZnakiGlobalne = ZnakiGlobalneAkcja.Nie
            .HeaderText = "Do"
            .NullText = ""
            .Width = 100
            If szer_kol > 0 Then .Width = szer_kol
        End With
        dgc_wylacz = New DataGridBoolColumn
        With dgc_wylacz
            .MappingName = "wylacz"
            .HeaderText = "Z wyjątkiem"
            .AllowNull = False
        End With
        dbt = New DataGridTableStyle
        With dbt
            ' The column order wylacz, wod, wdo is relied on by dg_CurrentCellChanged, which reads
            ' indexes 0, 1 and 2.
            .GridColumnStyles.AddRange(New DataGridColumnStyle() {dgc_wylacz, dgc_wod, dgc_wdo})
            .MappingName = "dane"
        End With
        With dg.TableStyles
            .Add(dbt)
        End With
        dg.DataSource = ds
        dg.DataMember = "dane"
        bind = dg.BindingContext(ds, "dane")
        ' Escape triggers Wyczyść, which clears every row.
        f.CancelButton = bt_czysc
        f.ResumeLayout()
        wynik = f.ShowDialog()
        ' Under Mono a button's DialogResult closes the dialog before its Click runs, so Wyczyść
        ' clears the rows after f_Closed. The state is brought up to date once more here.
        f_Closed(f, EventArgs.Empty)
        ' Everything needed is in tb, so the dialog with its grid and buttons is released.
        f.Dispose()

    End Sub

    ''' <summary>
    ''' Kursor zaczyna w kolumnie Od. Pod Mono komórka z polem wyboru, do której tylko weszła siatka,
    ''' przy wyjściu i tak zapisuje wartość, a w pustej tabeli jej wiersza jeszcze nie ma - ta edycja
    ''' jest porzucana.
    ''' </summary>
    Private Sub f_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles f.Load
        dg.EndEdit(dgc_wylacz, 0, True)
        dg.CurrentCell = New DataGridCell(0, 1)
    End Sub

    ''' <summary>
    ''' Gdy Escape porzuci pusty nowy wiersz, pod Mono siatka nie ma żadnego wiersza, a jej bieżąca komórka zostaje
    ''' w wierszu 0 z fokusem w edytorze - siatka wraca wtedy na nowy wiersz, jak w f_Load. Przy wyjściu z siatki
    ''' aktywna jest już inna kontrolka okna i siatka zostaje bez wiersza (zob. dg_LeaveMouseDown).
    ''' </summary>
    Private Sub bind_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles bind.ListChanged
        If bind.Count = 0 AndAlso dg.Contains(f.ActiveControl) Then f_Load(f, e)
    End Sub

    ''' <summary>
    ''' Gdy wyjście z siatki porzuci pusty nowy wiersz, pod Mono zostaje w komórce z polem wyboru wiersza 0,
    ''' którego nie ma; powrót do siatki zaczyna tam edycję, którą wyjście lub kliknięcie by zapisało - jest ona
    ''' porzucana, jak w f_Load.
    ''' </summary>
    Private Sub dg_LeaveMouseDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles dg.Leave, dg.MouseDown
        If dg.Pozycja < 0 Then dg.EndEdit(dgc_wylacz, 0, True)
    End Sub

    ''' <summary>
    ''' Runs however the dialog closed, so the tooltip, icon and linked text box always match the
    ''' rows now in tb.
    ''' </summary>
    Private Sub f_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles f.Closed
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FiltrPola))
        tpInfo.SetToolTip(Me.btStart, OpisFiltru)
        If Not text_box Is Nothing Then
            ' The linked text box is usable only while no filter rows exist.
            text_box.Enabled = tb.Rows.Count = 0
        End If
        If tb.Rows.Count = 0 Then
            btStart.Image = CType(resources.GetObject("btStart.Image"), System.Drawing.Bitmap)
        Else
            btStart.Image = CType(resources.GetObject("btStartCzerw.Image"), System.Drawing.Bitmap)
        End If
    End Sub

    Private Sub bt_canc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_czysc.Click
        tb.Rows.Clear()
    End Sub

    Private Sub bt_test_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_test.Click
        ZennoMex.Uwaga(OpisFiltru)
        ZennoMex.Uwaga(FiltrSql)
    End Sub

    Private Sub dg_CurrentCellChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dg.CurrentCellChanged
        Dim dgc As WelnonexDataGridTextBoxColumn
        Dim af As Maskownica

        Dim cc As DataGridCell = dg.CurrentCell()
        ' Column 2 is Do. The Od value of the same row is loaded into the Od column's formatter.
        ' If it holds wildcards, the cursor jumps back to column 0, so a wildcard value is never
        ' given an upper bound.
        If cc.ColumnNumber = 2 Then
            dgc = CType(dg.TableStyles.Item(0).GridColumnStyles.Item(1), WelnonexDataGridTextBoxColumn)
            af = dgc.Formatowanie
            af.TextBox.Text = ""
            If Not TypeOf dg.Item(dg.CurrentCell.RowNumber, dg.CurrentCell.ColumnNumber - 1) Is DBNull Then
                af.TextBox.Text = dg.Item(dg.CurrentCell.RowNumber, dg.CurrentCell.ColumnNumber - 1)
            End If
            If af.SaZnakiGlobalne Then _
                dg.CurrentCell = New DataGridCell(dg.CurrentCell.RowNumber, 0)
        End If
    End Sub

    Private Sub dg_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles dg.Validated

    End Sub
End Class
