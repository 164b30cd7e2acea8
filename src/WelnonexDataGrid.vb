' Extends the WinForms DataGrid so that edits made in the grid are tracked row by row and handed
' to an optional DataAdapter, with events raised before and after each step. The grid resolves the
' DataTable behind its DataSource and listens to that table's ColumnChanged, RowChanged and
' RowDeleted events and to the CurrencyManager's PositionChanged. A row touched by editing is kept
' in zm_wiersz. When the position moves or focus leaves the grid, that row is checked, and if it
' is added, modified or deleted the row-change events fire around zapisz_zmiany. Column widths are
' fitted to the client area from relative-width descriptions on every resize and when the hosting
' form loads. Cells of WelnonexDataGridTextBoxColumn columns pass through the column's formatter
' on entry and exit, and column widths can be saved to and restored from a parameter list as XML.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Data.Common
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The bound table, the currency manager and the previous position are worked out again each time
''' the data source or the binding context changes; the grid implements IZapisywalnyDoRejestru
''' through CzytajZRejestru and ZapiszDoRejestru.
''' </summary>
Public Class WelnonexDataGrid
    Inherits DataGrid
    Implements IZapisywalnyDoRejestru


    Private poprz_kom As DataGridCell
    'zapamiętuje poprzednio odczytaną komórkę - pozwala nam reagować
    'na zmiany w komórkach.

    Private g_dt_adapter As DataAdapter
    'DataAdapter do aktualizacji tabeli źródłowej.

    Private WithEvents g_tabela As DataTable
    'tabela na której pracuje nasz DataGrid.

    Private WithEvents bind As CurrencyManager
    'wskaźnik po tabeli, dzięki niemu możemy manipulować wierszami i zawartością.

    Private zmieniony_wiersz As DataRow
    'wiersz, którego zawartość zmieniamy, gdy jest to wiersz delete'owany,
    'automatycznie (w DbDataAdapter.Update), to nie moge już pobrać jego
    'zawartości.

    Private tstyle As DataGridTableStyle
    'style obecnej tabelki

    Private modyfikowany_wiersz As Integer
    'nr wiersza, w którym modyfikujemy komórkę.

    Private szer_kolumn() As SzerKolumn
    'obiekt przechowujący szerokości kolumn - aby można było
    'używać tego obiektu w VS.Net


    Public Event ZmianaWierszaEvent As GridZmianaWierszaEventHandler
    'zdarzenie zgłaszane przy zmianie aktywnego rekordu

    Public Event ZmianaWartosciWierszaEvent As GridZmianaWartosciWierszaEventHandler
    'zdarzenie zgłaszane przy zmianie wartości w wierszu - może być obsłużone po to, aby
    'dać możliwość dopełnienia formularza obliczeń.

    Public Event DodanieWierszaEvent As GridZmianaWartosciWierszaEventHandler
    'zdarzenie zgłaszane przy dodaniu nowego wiersza

    Public Event ZmianaWartosciKomorkiEvent As GridZmianaWartosciKomorkiEventHandler
    'zdarzenie zgłaszane przy zmianie wartości komórki.

    Public Event PoZmianieWartosciWierszaEvent As GridZmianaWartosciWierszaEventHandler
    'zdarzenie zgłaszane po zmianie wartości w wierszu (jest to duplikat zdarzenia ZmianaWartosciWiersza, w tym sensie,
    'że to zdarzenie jest przeznaczone do programisty (jeżli tego nie obsłużymy, to nic się nie stanie. Obstukanie
    'tego zdarzenia pozwala nam wykonać jakiś dodatkowy kod po prostu za pomocą dodania funkcji obsługi zdarzenia.
    'zdarzenie ZmianaWartosciWiersza jest używane przez WelnonexDataGrid (a że jest to control, to dobrze jest zostawić mu
    'możliwość doebrania się do obliczeń.

    Public Event PoUsunieciuWierszaEvent As GridZmianaWartosciWierszaEventHandler
    'zdarzenie zgłaszane po usunięciu danego wiersza.

    Public Enum GdzieSkoczyc
        Poczatek
        Koniec
    End Enum


    ''' <summary>
    ''' The form that hosts the grid, found once the control has a parent. Because it is declared
    ''' WithEvents, assigning it hooks fm_Load, which refits the columns after the layout is final.
    ''' </summary>
    Private WithEvents fm As Form

    ''' <summary>
    ''' The row waiting to be checked for changes. ColumnStartedEditing and RowChanged set it, and
    ''' czy_zmiana_wartosci_wiersza clears it after the check.
    ''' </summary>
    Private zm_wiersz As DataRow
    ''' <summary>
    ''' Position seen at the last PositionChanged. It is reset to -1 whenever the binding is set up
    ''' again, so the first position report after that raises no ZmianaWierszaEvent.
    ''' </summary>
    Private poprz_wiersz As Integer
    ''' <summary>
    ''' Set when a cell edit begins and cleared when the pending row is checked; it tells the Leave
    ''' handler that the row edit still has to be ended.
    ''' </summary>
    Private dirty As Boolean


#Region "metody i właściwości"
    ''' <summary>
    ''' Resolves the table through GetSourceTable and returns it through _tb, then picks the table
    ''' style whose mapping name equals the table name. Returns Nothing when the grid has no styles
    ''' or no resolvable table.
    ''' </summary>
    Private Shared Function active_table_style(ByVal _dg As DataGrid, ByRef _tb As System.Data.DataTable) As System.Windows.Forms.DataGridTableStyle
        If _dg.TableStyles.Count = 0 Then Return Nothing
        _tb = GetSourceTable(_dg)
        If _tb Is Nothing Then Return Nothing
        If _dg.DataSource Is Nothing Then 'wielotabelowe źródło danych.
            Return _dg.TableStyles(0)
        Else
            Return _dg.TableStyles(_tb.TableName)
        End If
    End Function

    ''' <summary>
    ''' Builds the width description from the column styles themselves, so this is the overload the
    ''' Resize handler reaches (Me converts to DataGrid). A column takes part only if reflection
    ''' finds an AutomatycznaSzerokosc property with a non-zero value. Its SzerokoscWzgledna becomes
    ''' the relative width. The designer-set SzerokosciWzgledneKolumn array is not consulted here.
    ''' </summary>
    Public Shared Sub DopasujKolumny(ByVal _dg As DataGrid)
        Dim tb As DataTable = Nothing
        Dim ts As DataGridTableStyle = active_table_style(_dg, tb)
        If Not ts Is Nothing Then

            'wczytanie opisu z automatycznymi szerokościami kolumn:
            Dim sk As New ArrayList, cs As DataGridColumnStyle
            Dim pr As PropertyInfo
            For Each cs In ts.GridColumnStyles
                'jezeli podklasa ustawila AutomatycznaSzerokosc
                pr = GetProperty(cs, "AutomatycznaSzerokosc", ObslugaBledu.Cicha)
                ' When GetProperty returns Nothing, the column style has no such property and
                ' keeps its own width.
                If Not pr Is Nothing Then
                    ' CInt turns the value into a number, so any non-zero number, or True (which
                    ' is -1), enables automatic width.
                    If Not CInt(pr.GetValue(cs, Nothing)) = 0 Then
                        sk.Add(New SzerKolumn(cs, CSng(GetPropertyValue(cs, "SzerokoscWzgledna", ObslugaBledu.Brak_reakcji))))
                    End If
                End If
            Next

            ' When no column qualifies nothing is resized. ToArray(Type) yields the SzerKolumn()
            ' that the table-style overload expects.
            If sk.Count > 0 Then DopasujKolumny(ts, sk.ToArray(GetType(SzerKolumn)))
        End If
    End Sub

    Public Shared Sub DopasujKolumny(ByVal _dg As DataGrid, ByVal _opis() As SzerKolumn)
        Dim tb As DataTable = Nothing
        Dim ts As DataGridTableStyle = active_table_style(_dg, tb)
        DopasujKolumny(ts, _opis)
    End Sub

    ''' <summary>
    ''' Does nothing without a style, without columns or with an empty description. Otherwise the
    ''' available width is the grid's client width minus the row header width minus 2 pixels, and
    ''' the header width is added back when row headers are hidden. Example: client 600, header 35,
    ''' headers visible gives 563, hidden gives 598. That width and _opis go to
    ''' Kontrolki.dopasuj_kolumny.
    ''' </summary>
    Public Shared Sub DopasujKolumny(ByVal _ts As DataGridTableStyle, _
        ByVal _opis() As SzerKolumn)

        If _ts Is Nothing OrElse _ts.GridColumnStyles.Count = 0 Then
        ElseIf _opis.Length = 0 Then
        Else
            Dim g_size As Drawing.Size = _ts.DataGrid.ClientSize
            Dim co_width As Integer = g_size.Width - _ts.RowHeaderWidth - 2
            'jesli nie ma naglowkow, to odejmuj jeszcze mniej ;-)
            If Not _ts.RowHeadersVisible Then co_width += _ts.RowHeaderWidth

            Kontrolki.dopasuj_kolumny( _
                _ts.GridColumnStyles, _
                co_width, _
                _opis)
        End If
    End Sub

    ''' <summary>
    ''' Always uses the first table style, whatever table is bound at the time.
    ''' </summary>
    Public Shared Sub DopasujOstatniaKolumne(ByVal _dg As DataGrid)
        If _dg Is Nothing OrElse _dg.TableStyles.Count = 0 Then
        Else
            DopasujOstatniaKolumne(_dg.TableStyles(0))
        End If
    End Sub

    Public Shared Sub DopasujOstatniaKolumne(ByVal _ts As DataGridTableStyle)
        If _ts Is Nothing OrElse _ts.GridColumnStyles.Count = 0 Then
        Else
            ' Describes only the last column, with relative width 0; what a zero relative width
            ' produces is decided by Kontrolki.dopasuj_kolumny.
            DopasujKolumny(_ts, New SzerKolumn() {New SzerKolumn(_ts.GridColumnStyles.Item(_ts.GridColumnStyles.Count - 1), 0.0!)})
        End If
    End Sub

    ''' <summary>
    ''' Performs the same style lookup as active_table_style inline: the style named after the
    ''' resolved table, or the first style when DataSource is Nothing. Any missing piece makes the
    ''' call do nothing.
    ''' </summary>
    Public Sub DopasujKolumny(ByVal _opis() As SzerKolumn)
        Dim tb As DataTable
        Dim ts As DataGridTableStyle

        If Me.TableStyles.Count = 0 Then
        Else
            tb = WelnonexDataGrid.GetSourceTable(Me)
            If tb Is Nothing Then
            Else
                If Me.DataSource Is Nothing Then 'wielotabelowe źródło danych.
                    ts = Me.TableStyles(0)
                Else
                    ts = Me.TableStyles(tb.TableName)
                End If
                If ts Is Nothing Then
                Else
                    DopasujKolumny(ts, _opis)
                End If
            End If
        End If
    End Sub

    Public Sub DopasujOstatniaKolumne()
        DopasujOstatniaKolumne(Me)
    End Sub

    ''' <summary>
    ''' Fits the columns from the designer-set SzerokosciWzgledneKolumn rather than from the
    ''' reflection-built list used on resize.
    ''' </summary>
    Public Sub DopasujKolumny()
        DopasujKolumny(szer_kolumn)
    End Sub

    ''' <summary>
    ''' Maps the grid's DataSource to one table. A DataView gives its Table, and a DataTable is
    ''' returned as is. A DataSet gives the table named by DataMember. A BindingSource over a
    ''' DataSet, either directly or through one more BindingSource, gives the table or relation
    ''' child named by its DataMember. Other source types give Nothing, and unsupported
    ''' BindingSource chains throw NotImplementedException.
    ''' </summary>
    Public Shared Function GetSourceTable(ByVal _dg As System.Windows.Forms.DataGrid) As System.Data.DataTable
        If _dg.DataSource Is Nothing Then Return Nothing

        Dim src As Object = _dg.DataSource
        If BaseClass(src, GetType(DataView)) Then
            If CType(_dg.DataSource, DataView).Table Is Nothing Then
                Return Nothing
            Else
                Return CType(_dg.DataSource, DataView).Table
            End If
        ElseIf BaseClass(src, GetType(System.Data.DataTable)) Then
            Return CType(_dg.DataSource, DataTable)
        ElseIf BaseClass(src, GetType(System.Data.DataSet)) Then
            ' For a DataSet, DataMember can be a navigation path such as "Parent.RelName". The
            ' part after the last dot is then taken as a relation name and its child table is
            ' used. A name without a dot (i = -1) is used directly as the table name.
            Dim tab_name As String = _dg.DataMember
            If tab_name = "" Then
                Return Nothing
            End If
            Dim i As Int32 = tab_name.LastIndexOf(".")
            If tab_name = "" Then Throw New NullReferenceException("Nie ustawiono DataMember.")
            Try
                If i >= 0 Then tab_name = CType(_dg.DataSource, DataSet).Relations(tab_name.Substring(i + 1)).ChildTable.TableName
            Catch ex As Exception
                tab_name = ""
            End Try
            Return CType(_dg.DataSource, DataSet).Tables(tab_name)
        ElseIf BaseClass(src, GetType(System.Windows.Forms.BindingSource)) Then
            Dim zrodlo As BindingSource = CType(_dg.DataSource, System.Windows.Forms.BindingSource)
            If zrodlo.DataSource Is Nothing Or zrodlo.DataMember = "" Then Return Nothing
            If BaseClass(zrodlo.DataSource, GetType(DataSet)) Then
                Dim ds As DataSet = CType(zrodlo.DataSource, DataSet)
                Dim tab_name As String = zrodlo.DataMember
                If tab_name = "" Then Return Nothing
                ' DataMember is tried first as a table name and then as a relation name whose
                ' child table is returned.
                If ds.Tables.IndexOf(tab_name) >= 0 Then
                    Return ds.Tables(tab_name)
                ElseIf ds.Relations.IndexOf(tab_name) >= 0 Then
                    Return ds.Relations(tab_name).ChildTable
                Else
                    Return Nothing
                End If
            ElseIf BaseClass(zrodlo.DataSource, GetType(BindingSource)) Then
                Dim bs As BindingSource = CType(zrodlo.DataSource, BindingSource)
                If Not BaseClass(bs.DataSource, GetType(DataSet)) Then
                    Throw New NotImplementedException
                Else
                    Dim ds As DataSet = CType(bs.DataSource, DataSet)
                    Dim tab_name As String = zrodlo.DataMember
                    If tab_name = "" Then Return Nothing
                    If ds.Tables.IndexOf(tab_name) >= 0 Then
                        Return ds.Tables(tab_name)
                    ElseIf ds.Relations.IndexOf(tab_name) >= 0 Then
                        Return ds.Relations(tab_name).ChildTable
                    Else
                        Return Nothing
                    End If
                End If
            Else
                Throw New NotImplementedException
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Serialized as content so the SzerKolumn entries made in the designer are written to
    ''' generated code; ShouldSerializeSzerokosciWzgledneKolumn leaves the property out when it is
    ''' empty.
    ''' </summary>
    <Category("Layout"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Property SzerokosciWzgledneKolumn() As SzerKolumn()
        Get
            Return szer_kolumn
        End Get
        Set(ByVal Value() As SzerKolumn)
            szer_kolumn = Value
        End Set
    End Property

    ''' <summary>
    ''' Designer convention by name: this decides whether SzerokosciWzgledneKolumn is serialized at
    ''' all.
    ''' </summary>
    Private Function ShouldSerializeSzerokosciWzgledneKolumn() As Boolean
        Return Not szer_kolumn Is Nothing AndAlso szer_kolumn.Length > 0
    End Function

    ''' <summary>
    ''' Without an adapter zapisz_zmiany does nothing, so edits stay only in the DataTable.
    ''' </summary>
    <Category("Data"), _
    Description("Umożliwia automatyczną aktualizację przy edycji")> _
    Public Property GridDataAdapter() As DataAdapter
        Get
            Return g_dt_adapter
        End Get
        Set(ByVal Value As DataAdapter)
            g_dt_adapter = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads -1 when no currency manager is bound, and writing is then ignored. Otherwise writing
    ''' moves the CurrencyManager, which raises PositionChanged and with it the row-change handling.
    ''' </summary>
    <Browsable(False), Description("Pozycja w "), DesignerSerializationVisibility( _
     DesignerSerializationVisibility.Hidden)> _
    Public Property Pozycja() As Int32
        Get
            If Not bind Is Nothing Then
                Return bind.Position
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Int32)
            If Not bind Is Nothing Then
                bind.Position = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns poprz_kom, which CurrentCellChanged sets to the newly current cell; that cell is
    ''' exited through its formatter on the next cell change.
    ''' </summary>
    <Browsable(False), Description("Współrzędne komórki, z której nastąpiło wyjście")> _
    Public ReadOnly Property PoprzedniaKomorka() As DataGridCell
        Get
            Return poprz_kom
        End Get
    End Property

    Private Function ShouldSerializeGridDataAdapter() As Boolean
        Return Not g_dt_adapter Is Nothing
    End Function

    ''' <summary>
    ''' Pozycja is the CurrencyManager position at the moment the event is raised; Wiersz can be
    ''' Nothing.
    ''' </summary>
    Public Class ZmianaWierszaEventArgs
        Inherits EventArgs
        Public ReadOnly Pozycja As Integer
        Public ReadOnly Wiersz As DataRow

        Public Sub New(ByVal _pozycja As Integer, ByVal _wiersz As DataRow)
            Me.Wiersz = _wiersz
            Me.Pozycja = _pozycja
        End Sub

    End Class


    ''' <summary>
    ''' The parameterless constructor leaves both the row and the column Nothing.
    ''' </summary>
    Public Class ZmianaWartosciKomorkiEventArgs
        Inherits EventArgs
        Public ReadOnly Wiersz As DataRow
        Public ReadOnly Kolumna As DataColumn

        Public Sub New()
            MyBase.New()
            Wiersz = Nothing
        End Sub

        Public Sub New(ByVal _wiersz As DataRow, ByVal _kolumna As DataColumn)
            Wiersz = _wiersz
            Kolumna = _kolumna
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Runs only until fm is found. If the grid is not yet inside a form, it climbs to the topmost
    ''' ancestor and subscribes this same handler to that ancestor's ParentChanged. The search is
    ''' then repeated when the ancestor is placed somewhere, and FindForm is always asked of the
    ''' grid itself.
    ''' </summary>
    Private Sub WelnonexDataGrid_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        'Procedura ta jest wywoływana, gdy sama kontrolka laduje na formularzu.
        If DesignMode Then Exit Sub
        If fm Is Nothing Then
            If FindForm() Is Nothing Then
                If CType(sender, Control).Parent IsNot Nothing Then
                    Dim ctrl As Control = CType(sender, Control).Parent
                    Do While Not ctrl.Parent Is Nothing
                        ctrl = ctrl.Parent
                    Loop
                    AddHandler ctrl.ParentChanged, AddressOf WelnonexDataGrid_ParentChanged
                End If
            Else
                fm = FindForm()
            End If
        End If
    End Sub

    Private Sub fm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles fm.Load
        'ta procedura jest wywoływana po załadowaniu formularza (włącznie ze wszystkimi SZCZEGÓŁAMI!!!. Jest to
        'generalnie najczęściej używany spsób przeskalowywania kolumn.
        OnResize(e)
    End Sub

    ''' <summary>
    ''' Runs on every size change, including the explicit OnResize calls from fm_Load and
    ''' CzytajZRejestru.
    ''' </summary>
    Private Sub WelnonexDataGrid_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        'po resize dopasujemy kolumny.
        DopasujKolumny(Me)
    End Sub

    Protected Overridable Sub OnZmianaWiersza(ByVal e As WelnonexDataGrid.ZmianaWierszaEventArgs)
        RaiseEvent ZmianaWierszaEvent(Me, e)
    End Sub

    ''' <summary>
    ''' Records the row number of the cell last entered. It then commits the row's edit with EndEdit
    ''' before any handler sees the change, and raises the event. It is called from ColumnChanged
    ''' while in_changing is set, so column changes made in here are not reported again.
    ''' </summary>
    Protected Overridable Sub OnZmianaWartosciKomorki(ByVal e As WelnonexDataGrid.ZmianaWartosciKomorkiEventArgs)
        modyfikowany_wiersz = poprz_kom.RowNumber
        e.Wiersz.EndEdit()
        RaiseEvent ZmianaWartosciKomorkiEvent(Me, e)
    End Sub

    ''' <summary>
    ''' The order matters. ZmianaWartosciWierszaEvent handlers can finish the row before
    ''' zapisz_zmiany sends the table changes to the adapter, and PoZmianieWartosciWierszaEvent
    ''' handlers see the state after saving. modyfikowany_wiersz is then reset to -1.
    ''' </summary>
    Protected Overridable Sub OnZmianaWartosciWiersza(ByVal e As WelnonexDataGrid.ZmianaWierszaEventArgs)
        RaiseEvent ZmianaWartosciWierszaEvent(Me, e)
        zapisz_zmiany()
        RaiseEvent PoZmianieWartosciWierszaEvent(Me, e)
        modyfikowany_wiersz = -1
    End Sub

    ''' <summary>
    ''' A new row is saved right after the DodanieWierszaEvent handlers have run, so they can fill
    ''' it in first.
    ''' </summary>
    Protected Overridable Sub OnDodanieWiersza(ByVal e As WelnonexDataGrid.ZmianaWierszaEventArgs)
        RaiseEvent DodanieWierszaEvent(Me, e)
        zapisz_zmiany()
    End Sub

#Region "Obsługa zdarzeń"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Pending changes are written to the database before base disposal, provided an
        ' adapter and a table are set; not from the finalizer, and base disposal runs even if
        ' the write fails.
        Try
            If disposing Then zapisz_zmiany()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the table, which rewires the table event handlers through WithEvents. If a style
    ''' named after the table exists, it is kept in tstyle for cell formatting. The binding is then
    ''' set up again exactly as on a binding context change.
    ''' </summary>
    Private Sub WelnonexDataGrid_DataSourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DataSourceChanged
        If DesignMode Then Exit Sub
        If sender Is Nothing Then Throw New NullReferenceException("Nie ustawiono DataSource.")

        g_tabela = Nothing
        If Not DataSource Is Nothing Then
            g_tabela = GetSourceTable(Me)
            If Not g_tabela Is Nothing Then
                If Not Me.TableStyles(g_tabela.TableName) Is Nothing Then
                    tstyle = TableStyles(g_tabela.TableName)
                End If
            End If
        End If
        WelnonexDataGrid_BindingContextChanged(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Gets the CurrencyManager for DataSource from the BindingContext, using DataMember when one
    ''' is set. With a DataMember only DataSet sources are accepted, and other sources throw
    ''' NotImplementedException. Without one, a failed lookup leaves bind as Nothing. Resetting
    ''' poprz_wiersz to -1 and running the position handler once records the current row without
    ''' raising ZmianaWierszaEvent.
    ''' </summary>
    Private Sub WelnonexDataGrid_BindingContextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BindingContextChanged
        If DesignMode Then Exit Sub
        If DataSource Is Nothing Then Exit Sub

        If Me.DataMember > "" Then 'Ale jeśli podano DataMember, to używamy go.
            bind = Me.BindingContext(Me.DataSource, Me.DataMember)
            If Not TypeOf Me.DataSource Is DataSet Then
                Throw New NotImplementedException("Nie obsługuję źródła danych typu " + DataSource.GetType.ToString)
            End If
        Else
            Try
                bind = Me.BindingContext(Me.DataSource)
            Catch ex As Exception
                bind = Nothing
            End Try
        End If

        poprz_wiersz = -1

        If Not bind Is Nothing Then
            bind_PositionChanged(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs the row-change sequence only for a pending row that is Added, Modified or Deleted. A
    ''' new row abandoned before it was committed is still Detached and is dropped silently. The
    ''' pending row and the dirty flag are cleared in every case.
    ''' </summary>
    Private Sub czy_zmiana_wartosci_wiersza()
        If Not zm_wiersz Is Nothing AndAlso (Not zm_wiersz.RowState = DataRowState.Detached And Not zm_wiersz.RowState = DataRowState.Unchanged) Then
            OnZmianaWartosciWiersza(New ZmianaWierszaEventArgs(bind.Position, zm_wiersz))
            zm_wiersz = Nothing
        End If
        zm_wiersz = Nothing
        dirty = False
    End Sub

    'przechwycenie zdarzenia przesunięcia się po wierszach...
    Private Sub bind_PositionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bind.PositionChanged
        ' Ignores empty lists, position -1, items that are not DataRowView, and rows that are
        ' Detached (an uncommitted new row) or Deleted.
        If DesignMode Then Exit Sub
        If bind.Count = 0 Or bind.Position < 0 Then Exit Sub
        If Not TypeOf bind.Current Is DataRowView Then Exit Sub
        Dim dr As DataRow = CType(bind.Current, DataRowView).Row
        If dr.RowState = DataRowState.Detached Or dr.RowState = DataRowState.Deleted Then Exit Sub

        ' ZmianaWierszaEvent for the row just entered is raised first, and only when a previous
        ' position is known. The pending edit of the row being left is checked and saved after it.
        If poprz_wiersz > -1 Then
            If TypeOf bind.Current Is DataRowView Then
                OnZmianaWiersza(New ZmianaWierszaEventArgs(bind.Position, dr))
            Else
                OnZmianaWiersza(New ZmianaWierszaEventArgs(bind.Position, Nothing))
            End If
        End If

        'czy zmieniono wartość w komórce:
        czy_zmiana_wartosci_wiersza()

        poprz_wiersz = bind.Position
    End Sub

    ''' <summary>
    ''' The grid commits the cell being edited in its OnLeave (under Mono only after raising Leave),
    ''' so the row is ended after it.
    ''' </summary>
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        WelnonexDataGrid_Leave(Me, e)
    End Sub

    ''' <summary>
    ''' If an edit is in progress, ends the pending row's edit. If that row is still Detached (a new
    ''' row not yet in the table), EndCurrentEdit on the currency manager commits it, which in turn
    ''' fires RowChanged. After that the pending row is checked and saved as on a position change.
    ''' </summary>
    Private Sub WelnonexDataGrid_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        If DesignMode Then Exit Sub
        'Jeżeli trwa edycja.
        If dirty Then
            'DataGrid powinno przeprowadzić EndEdit - tak mu poradzimy ;-)
            zm_wiersz.EndEdit()
            If zm_wiersz.RowState = DataRowState.Detached Then
                bind.EndCurrentEdit()
            End If

        End If
        czy_zmiana_wartosci_wiersza()
        dirty = False
    End Sub

    ''' <summary>
    ''' Marks the grid dirty and takes the current row as pending before the base class starts
    ''' editing. This needs bind to be set and its current item to be a DataRowView.
    ''' </summary>
    Protected Overrides Sub ColumnStartedEditing(ByVal bounds As System.Drawing.Rectangle)
        dirty = True
        zm_wiersz = CType(bind.Current, DataRowView).Row
        MyBase.ColumnStartedEditing(bounds)
    End Sub

    ''' <summary>
    ''' Same as the Rectangle overload, for edits started through a hosted control.
    ''' </summary>
    Protected Overrides Sub ColumnStartedEditing(ByVal editingControl As System.Windows.Forms.Control)
        dirty = True
        zm_wiersz = CType(bind.Current, DataRowView).Row
        MyBase.ColumnStartedEditing(editingControl)
    End Sub

    Private Sub g_tabela_ColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) Handles g_tabela.ColumnChanged
        ' Static flag guarding against re-entry: while one cell change is being handled, column
        ' changes it causes, through EndEdit, handlers or formatter writes, are ignored.
        Static in_changing As Boolean = False
        If in_changing Then Exit Sub

        If Not moj_rekord(e.Row) Then Exit Sub

        Dim oryginalna As Object
        Dim czy_zm As Boolean

        ' A change is reported only for rows of this grid and only when the proposed value differs
        ' from the row's Original version. A new row has no Original, so it is compared with
        ' DBNull. Examples: DBNull against DBNull is no change, 5 against DBNull is a change, 5
        ' against 5 is no change.
        If e.Row.HasVersion(DataRowVersion.Original) Then
            oryginalna = e.Row.Item(e.Column, DataRowVersion.Original)
        Else
            oryginalna = System.DBNull.Value
        End If
        If TypeOf e.ProposedValue Is System.DBNull And TypeOf oryginalna Is DBNull Then
            czy_zm = False
        ElseIf TypeOf e.ProposedValue Is System.DBNull Or TypeOf oryginalna Is DBNull Then
            czy_zm = True
        Else
            czy_zm = Not e.ProposedValue.Equals(oryginalna)
        End If

        If czy_zm Then
            Dim ev As ZmianaWartosciKomorkiEventArgs
            in_changing = True
            ev = New ZmianaWartosciKomorkiEventArgs(e.Row, e.Column)
            Try
                OnZmianaWartosciKomorki(ev)
            Catch ex As Exception
                Throw ex
            Finally
                ' The flag is cleared even when a handler throws, so later changes are still
                ' reported.
                in_changing = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Any row change makes the row pending. For an added row, the current DataRowView's edit is
    ''' ended first, and any error there is rethrown as DataException with the original message.
    ''' Then DodanieWierszaEvent is raised and the table saved.
    ''' </summary>
    Private Sub g_tabela_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles g_tabela.RowChanged
        zm_wiersz = e.Row
        Try
            If e.Action = DataRowAction.Add AndAlso bind.Position >= 0 AndAlso bind.Count > 0 Then
                CType(bind.Current, DataRowView).EndEdit()
            End If
        Catch ex As Exception
            Throw New System.Data.DataException("Błąd w WelnonexDataGrid podczas RowChanged: " + ex.Message)
        End Try
        If e.Action = DataRowAction.Add Then OnDodanieWiersza(New ZmianaWierszaEventArgs(bind.Position, e.Row))
    End Sub

    ''' <summary>
    ''' Saves first so the deletion reaches the adapter. It then runs the full row-change sequence,
    ''' which saves again only if changes remain, and finally raises PoUsunieciuWierszaEvent with
    ''' the same position and row.
    ''' </summary>
    Private Sub g_tabela_RowDeleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles g_tabela.RowDeleted
        zapisz_zmiany()
        OnZmianaWartosciWiersza(New ZmianaWierszaEventArgs(bind.Position, e.Row))
        RaiseEvent PoUsunieciuWierszaEvent(Me, New ZmianaWierszaEventArgs(bind.Position, e.Row))
    End Sub

#End Region

#Region "Funkcje dostepne dla sterowania z programu"

    ''' <summary>
    ''' Uses the grid's own list manager (DataSource with DataMember), so the row is the one shown
    ''' as current, in the view's order (also when sorted).
    ''' </summary>
    Public Function AktualnyWiersz() As DataRow
        Dim bm As BindingManagerBase = Me.BindingContext(Me.DataSource, Me.DataMember)
        Dim i As Integer = bm.Position

        If TypeOf Me.DataSource Is DataView Then
            ' A DataView source is indexed directly by the manager's position, so the row follows
            ' the view's current sort.
            Return CType(Me.DataSource, DataView)(i).Row
        ElseIf TypeOf Me.DataSource Is DataTable OrElse TypeOf Me.DataSource Is DataSet Then
            Return CType(bm.Current, DataRowView).Row
        Else
            ' Other source types, BindingSource included, give Nothing.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Koniec moves to Count - 1, which is -1 for an empty list. Poczatek, and Koniec without a
    ''' DataSource, move to 0. Both go through Pozycja, so nothing happens while no currency manager
    ''' is bound.
    ''' </summary>
    Public Sub Skocz(ByVal _gdzie As GdzieSkoczyc)
        Select Case _gdzie
            Case GdzieSkoczyc.Poczatek
                Pozycja = 0
            Case GdzieSkoczyc.Koniec
                If DataSource Is Nothing Then
                    Pozycja = 0
                Else : Pozycja = bind.Count - 1
                End If
        End Select
    End Sub

    Public Sub Skocz(ByVal _nr_poz As Int32)
        Pozycja = _nr_poz
    End Sub

    ''' <summary>
    ''' Adds up the widths of the columns before _cs, giving its x offset in pixels from the first
    ''' column; the row header and horizontal scrolling are not counted. Example: widths 80, 120 and
    ''' 60 give 200 for the third column. A column not in the style gets the total width of all
    ''' columns.
    ''' </summary>
    Public Function PozycjaKolumny(ByVal _ts As DataGridTableStyle, ByVal _cs As DataGridColumnStyle) As Integer
        Dim ret As Integer = 0
        For Each Cs As DataGridColumnStyle In _ts.GridColumnStyles
            If Cs Is _cs Then Exit For
            ret += Cs.Width
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Always uses the first table style, not necessarily the one being shown.
    ''' </summary>
    Public Function PozycjaKolumny(ByVal _cs As DataGridColumnStyle) As Integer
        Return PozycjaKolumny(TableStyles(0), _cs)
    End Function

    ''' <summary>
    ''' Finds the column by its mapping name in the first table style.
    ''' </summary>
    Public Function PozycjaKolumny(ByVal _nk As String) As Integer
        Return PozycjaKolumny(TableStyles(0).GridColumnStyles(_nk))
    End Function


#End Region

    ''' <summary>
    ''' Calls WykonajUpdate only when an adapter and a table are set and GetChanges reports pending
    ''' changes. The whole table is passed, so all its pending changes are sent together, not just
    ''' one row.
    ''' </summary>
    Private Sub zapisz_zmiany(Optional ByVal _wiersz As DataRow = Nothing)
        If DesignMode Then Exit Sub
        If Not g_dt_adapter Is Nothing AndAlso Not g_tabela Is Nothing AndAlso _
            Not g_tabela.GetChanges Is Nothing Then
            WykonajUpdate(g_dt_adapter, g_tabela)
        End If
    End Sub

    ''' <summary>
    ''' Gives the committed cell value to the column's formatter, runs its exit logic and writes the
    ''' formatter's text back into the cell. That write goes through the table, so ColumnChanged can
    ''' raise ZmianaWartosciKomorkiEvent when the text differs from the original value.
    ''' </summary>
    Private Sub mask_wyjdz(ByVal kom_ As DataGridCell)
        'wyjście z komórki
        If tstyle IsNot Nothing Then
            ' Only WelnonexDataGridTextBoxColumn cells are handled. Other column kinds are
            ' left as they are.
            If TypeOf tstyle.GridColumnStyles(kom_.ColumnNumber) Is WelnonexDataGridTextBoxColumn Then
                With CType(tstyle.GridColumnStyles(kom_.ColumnNumber), WelnonexDataGridTextBoxColumn).Formatowanie
                    'pole widoczne - Mono już edytuje w nim nową komórkę tej kolumny, pusta komórka - nie
                    'ma czego maskować; tekstem wyjścia jest zatwierdzona wartość komórki (nie tekst pola)
                    If .TextBox.Visible OrElse TypeOf Me(kom_) Is DBNull Then Exit Sub
                    .Value = Me(kom_)
                    .text_box_Leave(Nothing, Nothing)
                    Me(kom_) = .TextBox.Text
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the cell value into the formatter's text box, runs its enter logic and writes the
    ''' result back into the cell. Like mask_wyjdz, the write passes through ColumnChanged.
    ''' </summary>
    Private Sub mask_wejdz(ByVal kom_ As DataGridCell)
        'wejście w komórkę
        If tstyle IsNot Nothing Then
            If TypeOf tstyle.GridColumnStyles(kom_.ColumnNumber) Is WelnonexDataGridTextBoxColumn Then
                With CType(tstyle.GridColumnStyles(kom_.ColumnNumber), WelnonexDataGridTextBoxColumn).Formatowanie
                    ' An empty (DBNull) cell is left as it is, dates are shown as short date strings.
                    ' Date cells get the formatter's Data written back, all others its text.
                    If TypeOf Me(kom_) Is DBNull Then
                        Exit Sub
                    ElseIf TypeOf (Me(CurrentCell)) Is DateTime Then
                        .TextBox.Text = CDate(Me(kom_)).ToShortDateString
                    Else
                        .TextBox.Text = CStr(Me(kom_))
                    End If
                    .text_box_wewn_Enter(Nothing, Nothing)
                    If TypeOf Me(kom_) Is DateTime Then
                        Me(kom_) = .Data
                    Else
                        Me(kom_) = .TextBox.Text
                    End If
                End With
            End If
        End If
    End Sub

    Private Sub WelnonexDataGrid_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CurrentCellChanged
        'wyjście z poprzedniej komórki (o ile jej wiersz jeszcze jest - porzucony nowy wiersz znika) i wejście w bieżącą
        If poprz_kom.RowNumber < ListManager.Count Then mask_wyjdz(poprz_kom)
        ' The new cell is stored before it is entered, so OnZmianaWartosciKomorki, reached through
        ' the formatter's write, takes its row number from this cell.
        poprz_kom = CurrentCell
        mask_wejdz(poprz_kom)
    End Sub

    ''' <summary>
    ''' DataSet and DataTable sources accept every row. An unfiltered DataView accepts every row,
    ''' while a filtered one accepts only the rows it currently shows, found by a linear search. A
    ''' DataRow array accepts its own members, and any other source accepts every row.
    ''' </summary>
    Private Function moj_rekord(ByVal _r As DataRow) As Boolean
        'Metoda sprawdza, czy wiersz jest rekordem należącym do tego DataGrid.
        'istotne, gdy DataSource jest DataSet, DataView lub typ tablicowy.
        'W pewnych przypadkach to miejsce powinno być przedefiniowane,
        'po zainstalowaniu własnych filtrów itp.

        If TypeOf DataSource Is DataSet Or TypeOf DataSource Is DataTable Then
            Return True
        ElseIf TypeOf DataSource Is DataView Then
            Dim dv As DataView = CType(DataSource, DataView)
            If dv.RowFilter = "" Then Return True
            Dim i As Int32
            For i = 0 To dv.Count - 1
                If dv.Item(i).Row Is _r Then Return True
            Next
        ElseIf TypeOf DataSource Is DataRow() Then
            Dim wiersze() As DataRow = DataSource
            Return Array.IndexOf(Of Data.DataRow)(wiersze, _r) >= 0
        Else
            'domyślnie każdy wiersz może być rekordem.
            Return True
        End If

        ' Reached only when a filtered DataView does not show the row.
        Return False
    End Function

#Region "zapis do rejestru"
    ''' <summary>
    ''' Reads the XML stored under _nazwa + ":Kolumny" into a DsKontrolki set and applies each saved
    ''' width, sorted by modul, to the style and column with the same names. Columns listed in
    ''' szer_kolumn take the saved width only when their relative width is positive; all other
    ''' columns always take it. Any error, such as a missing entry or an unknown style or column,
    ''' silently stops the remaining entries. OnResize then refits the columns.
    ''' </summary>
    Public Sub CzytajZRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String) Implements IZapisywalnyDoRejestru.CzytajZRejestru
        Dim ds As New Welnonex.DsKontrolki

        Dim stringR As New IO.StringReader(_reg.PobParam(_nazwa + ":Kolumny"))
        Try
            ds.ReadXml(stringR)
            Dim tstyle As DataGridTableStyle, columnstyle As DataGridColumnStyle, sz As SzerKolumn
            Dim crows() As DataRow, crow As DsKontrolki.KolumnyRow, x As Integer

            crows = ds.Kolumny.Select("", "modul")

            For x = 0 To crows.Length - 1
                crow = crows(x)
                tstyle = TableStyles(crow.ModulNZ)
                columnstyle = tstyle.GridColumnStyles(crow.NazwaNZ)
                If szer_kolumn Is Nothing Then
                    columnstyle.Width = crow.SzerokoscNz
                Else
                    Dim znaleziona As Boolean = False
                    For Each sz In szer_kolumn
                        If sz.Kolumna Is columnstyle Then
                            znaleziona = True
                            If sz.SzerokoscWzgledna > 0 Then
                                columnstyle.Width = crow.SzerokoscNz
                            End If
                            Exit For
                        End If
                    Next
                    If Not znaleziona Then
                        columnstyle.Width = crow.SzerokoscNz
                    End If
                End If
            Next

        Catch ex As Exception
        End Try
        OnResize(Nothing)
    End Sub

    ''' <summary>
    ''' Writes one row per column of every table style, holding the style MappingName, the column
    ''' MappingName and the Width. Any column that Array.IndexOf finds in szer_kolumn is skipped.
    ''' Nothing is written when no rows result, so an earlier saved entry is left unchanged.
    ''' </summary>
    Public Sub ZapiszDoRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String) Implements IZapisywalnyDoRejestru.ZapiszDoRejestru
        Dim ds As New Welnonex.DsKontrolki
        Dim tabela As DsKontrolki.KolumnyDataTable = ds.Kolumny
        Dim ts As DataGridTableStyle
        Dim cs As DataGridColumnStyle

        Dim kol As DsKontrolki.KolumnyRow

        For Each ts In TableStyles
            For Each cs In ts.GridColumnStyles
                If Not szer_kolumn Is Nothing AndAlso Array.IndexOf(szer_kolumn, cs) >= 0 Then
                Else
                    kol = tabela.NewKolumnyRow
                    kol.Modul = ts.MappingName
                    kol.Nazwa = cs.MappingName
                    kol.Szerokosc = cs.Width
                    tabela.Rows.Add(kol)
                End If
            Next
        Next

        If tabela.Count > 0 Then
            Dim sb As New System.Text.StringBuilder
            Dim sw As New IO.StringWriter(sb)
            ds.WriteXml(sw)
            _reg.ZapiszParam(_nazwa + ":Kolumny", sb.ToString)
        End If
    End Sub
#End Region

#Region "Delegaty i zdarzenia"

    ''' <summary>
    ''' Signatures for the grid's events; row-level events share ZmianaWierszaEventArgs, cell-level
    ''' ones use ZmianaWartosciKomorkiEventArgs.
    ''' </summary>
    Public Delegate Sub GridZmianaWierszaEventHandler(ByVal sender As Object, _
                            ByVal e As WelnonexDataGrid.ZmianaWierszaEventArgs)

    Public Delegate Sub GridZmianaWartosciWierszaEventHandler(ByVal sender As Object, ByVal e As ZmianaWierszaEventArgs)
    Public Delegate Sub GridZmianaWartosciKomorkiEventHandler(ByVal sender As Object, ByVal e As ZmianaWartosciKomorkiEventArgs)
#End Region


End Class
