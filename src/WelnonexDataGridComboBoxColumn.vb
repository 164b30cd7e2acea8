''' <summary>
''' Grid column that hosts WelnonexDataGridComboBox. Almost every member passes straight through to
''' that editor.
''' </summary>
Public Class WelnonexDataGridComboBoxColumn
    Inherits WelnonexDataGridEditorColumn
    ''' <summary>
    ''' The column's editor, held in a typed field so its Resize, DeleteValue and TextChanged events
    ''' can be handled here.
    ''' </summary>
    Friend WithEvents list_box As WelnonexDataGridComboBox
    Private Sub list_box_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles list_box.Resize
        ' Works together with the editor's own Resize handler to keep the height tied to the item
        ' count and line limit.
        list_box.ustal_wysokosc()
    End Sub
    Public Sub New()
        MyBase.New(New WelnonexDataGridComboBox)
        ' EditControl hands back the editor passed to the base constructor.
        list_box = Me.EditControl
    End Sub
    ''' <summary>
    ''' Matches the editor's initial limit of 8 rows.
    ''' </summary>
    <System.ComponentModel.DefaultValue(8), System.ComponentModel.Category("Display")> _
    Public Property DropDownLines() As Integer
        Get
            Return list_box.DropDownLines
        End Get
        Set(ByVal Value As Integer)
            list_box.DropDownLines = Value
        End Set
    End Property
    ''' <summary>
    ''' Shadows the base member so reads and writes go to the editor. Setting StylTekstu later
    ''' overwrites this value, so the last of the two writes wins.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True), System.ComponentModel.Category("Behavior")> _
    Public Shadows Property GridCellReadOnly() As Boolean
        Get
            Return list_box.GridCellReadOnly
        End Get
        Set(ByVal Value As Boolean)
            list_box.GridCellReadOnly = Value
        End Set
    End Property
    <System.ComponentModel.Category("Behavior")> _
    Public Property StylTekstu() As WelnonexComboBox.Styl
        Get
            Return list_box.StylTekstu
        End Get
        Set(ByVal Value As WelnonexComboBox.Styl)
            list_box.StylTekstu = Value
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
    Public ReadOnly Property Columns() As ListColumnHeaderCollection
        Get
            Return list_box.Columns
        End Get
    End Property

    <System.ComponentModel.DefaultValue(True), System.ComponentModel.Category("Layout"), System.ComponentModel.Description("Automatyczne ustalanie szerokości na podstawie listy kolumn.")> _
    Public Property AutoSzerokosc() As Boolean
        Get
            Return list_box.AutoSzerokosc
        End Get
        Set(ByVal Value As Boolean)
            list_box.AutoSzerokosc = Value
        End Set
    End Property
    Public Shadows Property Items() As ListBox.ObjectCollection
        Get
            Return list_box.Items
        End Get
        Set(ByVal Value As ListBox.ObjectCollection)
            ' Items are appended to the existing list without clearing it first, then the height
            ' is recomputed.
            For Each it As Object In Value
                list_box.Items.Add(it)
            Next
            list_box.ustal_wysokosc()
        End Set
    End Property
    <System.ComponentModel.DefaultValue(False), System.ComponentModel.Category("Data"), System.ComponentModel.Description("Automatyczna aktualizacja listy.")> _
    Public Property AutoRefresh() As Boolean
        Get
            Return list_box.AutoRefresh
        End Get
        Set(ByVal Value As Boolean)
            list_box.AutoRefresh = Value
        End Set
    End Property
    <System.ComponentModel.Category("Data"), System.ComponentModel.Description("Tabela źródłowa do wypełnienia listy.")> _
    Public Property ZrodloListy() As Object
        Get
            Return list_box.ZrodloListy
        End Get
        Set(ByVal Value As Object)
            ' When no list columns exist yet, standard columns are created before the source is
            ' set, so the loaded list has columns to show.
            If list_box.Columns.Count = 0 Then Me.CreateStandardColumns()
            list_box.ZrodloListy = Value
        End Set
    End Property
    ''' <summary>
    ''' Designer convention: the source is written to generated code only when one is set.
    ''' </summary>
    Private Function ShouldSerializeZrodloListy() As Boolean
        Return Not ZrodloListy Is Nothing
    End Function
    <System.ComponentModel.Category("Data"), System.ComponentModel.Description("Tabela źródłowa do wypełnienia listy."), System.ComponentModel.DefaultValue("")> _
    Public Property ZrodloListyFiltr() As String
        Get
            Return list_box.ZrodloListyFiltr
        End Get
        Set(ByVal Value As String)
            ' Same column bootstrap as ZrodloListy, so setting a filter first still leaves the
            ' list with columns.
            If list_box.Columns.Count = 0 Then Me.CreateStandardColumns()
            list_box.ZrodloListyFiltr = Value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the property grid and never serialized. The shown columns are expected to come
    ''' from the SetColumns and CreateStandardColumns calls.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property ShowColumns() As WelnonexColumnHeader()
        Get
            Return list_box.ShowColumns
        End Get
        Set(ByVal Value As WelnonexColumnHeader())
            list_box.ShowColumns = Value
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
    Public Property BoundColumn() As WelnonexColumnHeader
        Get
            Return list_box.BoundColumn
        End Get
        Set(ByVal Value As WelnonexColumnHeader)
            list_box.BoundColumn = Value
        End Set
    End Property
    Private Function ShouldSerializeBoundColumn() As Boolean
        Return Not BoundColumn Is Nothing
    End Function

    Public Sub CreateOneColumn()
        list_box.CreateOneColumn()
    End Sub

    Public Overloads Sub CreateStandardColumns()
        list_box.CreateStandardColumns()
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

    Public Overloads Sub DodajPozycje(ByVal _wartosc As Object, ByVal _opis As String)
        ' The editor's DodajPozycje recomputes the height itself after adding.
        list_box.DodajPozycje(_wartosc, _opis)
    End Sub
    Public Sub Laduj()
        list_box.Laduj()
    End Sub
    Public Sub Przeladuj()
        ' The editor clears the list and then loads it again, which also recomputes the height.
        list_box.Przeladuj()
    End Sub

    Private Sub list_box_DeleteValue(ByVal sender As Object, ByVal e As System.EventArgs) Handles list_box.DeleteValue
        ' When the editor signals a deletion, the column's Value is cleared.
        Value = Nothing
    End Sub

    Private Sub list_box_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles list_box.TextChanged
    End Sub
End Class
