''' <summary>
''' Drop-down editor for a grid cell that hosts a WelnonexListBox and passes most list settings
''' straight through to it. Whenever the item count, line limit, source, font or size changes,
''' ustal_wysokosc recomputes the editor height. Every selection change sends the list's value to
''' OnChange and raises SelectedIndexChanged. A left-click selection closes the box at once.
''' Keyboard selection only closes it on Enter. Each time the box is shown, the mouse flag is
''' cleared and the list is positioned on the cell's current Value.
''' </summary>
Friend Class WelnonexDataGridComboBox
    Inherits WelnonexDataGridEditor
    Friend WithEvents list_box As WelnonexListBox
    ''' <summary>
    ''' True when the last MouseDown in the list used the left button. While it is set, the next
    ''' selection change hides the editor.
    ''' </summary>
    Private select_mysza As Boolean
    ''' <summary>
    ''' Upper limit on visible rows. The initial 8 matches the DefaultValue(8) declared on the
    ''' column's DropDownLines.
    ''' </summary>
    Private max_l_wierszy As Integer = 8
    Private styl_tekstu As WelnonexComboBox.Styl = WelnonexComboBox.Styl.Edytowalny
    Public Sub New()
        MyBase.New(New WelnonexListBox, New Zasoby().Rozne.Images(0), "")
        ' Keeping the editor in a WithEvents field is what lets the Handles list_box handlers
        ' below receive its events.
        list_box = Me.Editor
        ' With fixed owner-draw every row shares ItemHeight, which ustal_wysokosc multiplies by
        ' the row count.
        list_box.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
        list_box.Cursor = Windows.Forms.Cursors.Arrow
        list_box.EnumToLong = True
        ' ustal_wysokosc counts one pixel of border on each side.
        list_box.BorderStyle = BorderStyle.FixedSingle
    End Sub
    Public Overloads ReadOnly Property Items() As ListBox.ObjectCollection
        Get
            Return list_box.Items
        End Get
    End Property
    Public Property AutoRefresh() As Boolean
        Get
            Return list_box.AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            list_box.AutoRefresh = Value
        End Set
    End Property
    Public ReadOnly Property Columns() As ListColumnHeaderCollection
        Get
            Return list_box.Columns
        End Get
    End Property
    Public Property AutoSzerokosc() As Boolean
        Get
            Return list_box.AutoSzerokosc
        End Get
        Set(ByVal Value As Boolean)
            list_box.AutoSzerokosc = Value
        End Set
    End Property
    Public Property ZrodloListy() As Object
        Get
            Return list_box.ZrodloListy
        End Get
        Set(ByVal Value As Object)
            list_box.ZrodloListy = Value
            ' A new source changes the item count, so the height is recomputed at once.
            ustal_wysokosc()
        End Set
    End Property
    <System.ComponentModel.Category("Data"), System.ComponentModel.Description("Filtr danych z tabeli źródłowej."), System.ComponentModel.Browsable(False), System.ComponentModel.DefaultValue("")> _
    Public Property ZrodloListyFiltr() As String
        Get
            Return list_box.ZrodloListyFiltr
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored, so the previous filter stays in force.
            If Not Value Is Nothing Then
                list_box.ZrodloListyFiltr = Value
            End If
        End Set
    End Property
    <System.ComponentModel.Category("Behavior")> _
    Public Property StylTekstu() As WelnonexComboBox.Styl
        Get
            Return styl_tekstu
        End Get
        Set(ByVal Value As WelnonexComboBox.Styl)
            styl_tekstu = Value
            ' Only the TylkoLista style makes the grid cell read-only. This overwrites any
            ' GridCellReadOnly value set earlier.
            GridCellReadOnly = (styl_tekstu = WelnonexComboBox.Styl.TylkoLista)
        End Set
    End Property
    Public Property ShowColumns() As WelnonexColumnHeader()
        Get
            Return list_box.ShowColumns
        End Get
        Set(ByVal Value As WelnonexColumnHeader())
            list_box.ShowColumns = Value
        End Set
    End Property
    Public Property BoundColumn() As WelnonexColumnHeader
        Get
            Return list_box.BoundColumn
        End Get
        Set(ByVal Value As WelnonexColumnHeader)
            list_box.BoundColumn = Value
        End Set
    End Property
    Public Property DropDownWidth() As Integer
        Get
            Return EditorWidth
        End Get
        Set(ByVal Value As Integer)
            EditorWidth = Value
        End Set
    End Property

    Public Property DropDownLines() As Integer
        Get
            Return max_l_wierszy
        End Get
        Set(ByVal Value As Integer)
            max_l_wierszy = Value
            ' Raising or lowering the limit takes effect immediately, capped by the current item
            ' count.
            ustal_wysokosc()
        End Set
    End Property

    Public Overloads Sub DodajPozycje(ByVal _wartosc As Object, ByVal _opis As String)
        list_box.DodajPozycje(_wartosc, _opis)
        ustal_wysokosc()
    End Sub

    Public Overloads Sub CreateStandardColumns()
        list_box.CreateStandardColumns()
    End Sub

    Public Sub CreateOneColumn()
        list_box.CreateOneColumn()
    End Sub

    Public Overloads Sub CreateStandardColumns(ByVal _bound_column As System.Data.DataColumn, ByVal _show_column As System.Data.DataColumn)
        list_box.CreateStandardColumns(_bound_column, _show_column)
    End Sub

    Public Overloads Sub SetColumns(ByVal _bound_column_idx As Integer, ByVal ParamArray _show_column_idxs() As Integer)
        list_box.SetColumns(_bound_column_idx, _show_column_idxs)
    End Sub

    Public Overloads Sub SetShowColumns(ByVal ParamArray _show_column_idxs() As Integer)
        list_box.SetShowColumns(_show_column_idxs)
    End Sub

    Public Sub Laduj()
        list_box.Laduj()
        ' Loading changes the item count, so the height follows.
        ustal_wysokosc()
    End Sub

    Public Sub Przeladuj()
        Me.Clear()
        Me.Laduj()
    End Sub
    Public Overrides Sub Clear()
        list_box.Clear()
    End Sub
    Private Sub list_box_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles list_box.Resize
        ustal_wysokosc()
    End Sub
    Public Overloads Overrides Function DisplayString(ByVal _val As Object) As String
        ' Nothing and DBNull show as empty text. Any other value is shown as the description the
        ' list finds for it.
        If IsNothing(_val) OrElse IsDBNull(_val) Then
            Return ""
        End If
        Return (list_box.OpisWgWartosci(_val))
    End Function
    Protected Overrides Function OnWindowSize(ByVal _size As System.Drawing.Size) As System.Drawing.Size
        ' With AutoSzerokosc the drop-down is as wide as the list box but never narrower than this
        ' control. For example, list 120 and Width 150 gives 150.
        If AutoSzerokosc Then
            Dim es As System.Drawing.Size = MyBase.OnWindowSize(_size)
            es.Width = list_box.Width
            If es.Width < Width Then es.Width = Width
            Return es
        Else
            Return MyBase.OnWindowSize(_size)
        End If
    End Function
    Private Sub WelnonexDataGridComboBox_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FontChanged
        ustal_wysokosc()
    End Sub

    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Private Sub list_box_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles list_box.SelectedIndexChanged
        ' This runs for mouse and keyboard selection alike, so the cell value follows the
        ' highlighted row even while the box stays open.
        OnChange(New AcceptEventArgs(list_box.Value))
        If select_mysza Then HideEditorBox()
        RaiseEvent SelectedIndexChanged(sender, e)
    End Sub
    Private Sub WelnonexDataGridComboBox_EditorVisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.EditorVisibleChanged
        ' Reset on each showing, so a click made during an earlier opening cannot make keyboard
        ' selection close the box. The list starts at the cell's value.
        If Me.EditorVisible Then
            select_mysza = False
            list_box.Value = Value
        End If
    End Sub
    Private Sub list_box_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles list_box.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' Enter accepts the current value even when the selection did not change. Marking
                ' it handled keeps the key from reaching anything else.
                OnChange(New AcceptEventArgs(list_box.Value))
                HideEditorBox()
                e.Handled = True
            Case Else
        End Select
    End Sub
    Private Sub list_box_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles list_box.MouseDown
        ' A right-click clears the flag, so it does not close the box on the following selection.
        select_mysza = (e.Button = Windows.Forms.MouseButtons.Left)
    End Sub

    Friend Sub ustal_wysokosc()
        ' Rows = min(max_l_wierszy, item count), at least 1. For example, ItemHeight 13, limit 8
        ' and 3 items give 13*3+2 = 41. An empty list gives 15.
        Dim linie As Integer = max_l_wierszy
        If (linie > list_box.Items.Count) Then
            linie = list_box.Items.Count
        End If
        If linie = 0 Then
            linie = 1
        End If
        EditorHeight = list_box.ItemHeight * linie + 2
    End Sub
End Class
