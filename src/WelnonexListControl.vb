Imports Kontrolki
Imports System.Reflection
Imports System.ComponentModel

Public Class WelnonexListControl

    Private auto_refresh As Boolean
    Private zrodlo_listy As Object
    Private WithEvents kolumny As ListColumnHeaderCollection
    Private WithEvents list_ctrl As ListControl
    Private WithEvents list_ctrl_i As IWelnonexListControl
    Private lista As Object
    Private WithEvents auto_refresh_table As DataTable
    Private kolumna_zwiazana As WelnonexColumnHeader
    Private zrodlo_wartosci As ItemTable
    Private kolumny_widoczne() As WelnonexColumnHeader
    Private zrodlo_listy_filtr As String = ""
    Private enum_to_long As Boolean

    Public Event ColumnsChanged(ByVal sender As Object, ByVal e As ColumnsChangedEventArgs)
    Public Event SelectedIndexChanged As EventHandler
    Public Event Resize As EventHandler

    Private pominac_SelectedValueChanged As Boolean = False
    ' True while the key follows text typed into the control; that text is then not rewritten.
    Friend Pisanie As Boolean = False

    ''' <summary>
    ''' Dodaj kontrolkę do klasy WelnonexListControl.
    ''' </summary>
    ''' <param name="_list"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal _list As ListControl)

        ' The control must implement IWelnonexListControl. Otherwise this throws before any field
        ' is set.
        If _list.GetType.GetInterface(GetType(IWelnonexListControl).Name) Is Nothing Then Throw New System.ArgumentException("Kontrolka powinna implementować interface " & GetType(IWelnonexListControl).Name & ".")

        Me.list_ctrl = _list
        Me.list_ctrl_i = CType(_list, IWelnonexListControl)

        ' Only WelnonexComboBox and WelnonexListBox are accepted. Their Items collection is kept
        ' in lista for adding and clearing.
        If TypeOf Me.list_ctrl Is WelnonexComboBox Then
            Me.lista = CType(_list, ComboBox).Items
        ElseIf TypeOf Me.list_ctrl Is WelnonexListBox Then
            Me.lista = CType(_list, ListBox).Items
        Else
            Throw New InvalidCastException("Błędny typ kontrolki.")
        End If

        Me.zrodlo_wartosci = New ItemTable(Me)
        Me.kolumny = New ListColumnHeaderCollection


        ' Przypisanie domyślnej kolumny przechowującej klucze do wartości
        ' łączonej kontrolki.

        Dim dc As New DataColumn("id", GetType(Integer))
        dc.AutoIncrement = True
        dc.AutoIncrementSeed = 0
        dc.AutoIncrementStep = 1


        ' Przypisanie domyślnej kolumny przechowującej opisy kluczy.

        dc = New DataColumn("wartosc")

        Me.auto_refresh = False

    End Sub

    ''' <summary>
    ''' Ustaw, czy ma być aktualizowana lista pozycji kontrolki z
    ''' danych źródła listy, bez przy każdej zmianie zawartości
    ''' tabeli źródła.
    '''</summary>
    Friend Property AutoRefresh() As Boolean
        Get
            Return Me.auto_refresh
        End Get
        Set(ByVal Value As Boolean)
            Me.auto_refresh = Value

            ' A DataRow array has no single DataTable whose RowChanged event could be watched.
            If TypeOf Me.zrodlo_listy Is DataRow() And Me.auto_refresh Then
                Throw New ArgumentException("Źródło danych typu tablica obiektów DataRow nie może być na bieżąco aktualizowane.")
            Else
                ' Assigning auto_refresh_table, a WithEvents field, moves the RowChanged handler
                ' to the new table. Assigning Nothing detaches it.
                Me.podlacz_tabele()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Obsługa zdarzenia zmiany w tabeli źródłowej.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub dt_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs) Handles auto_refresh_table.RowChanged
        ' Only committed changes, raised by AcceptChanges, rebuild the list. Rows that are added
        ' or edited but not yet accepted do not appear.
        If e.Action = DataRowAction.Commit Then
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Tabela źródłowa, w której WelnonexListControl wykrywa zmiany i aktualizuje się.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property AutoRefreshTable() As DataTable
        Get
            Return Me.auto_refresh_table
        End Get
    End Property


    ''' <summary>
    ''' Liczba kolumn.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property ColumnCount() As Integer
        Get
            Return Me.kolumny.Count
        End Get
    End Property

    ''' <summary>
    ''' Kolekcja kolumn listy.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Columns() As ListColumnHeaderCollection
        Get
            Return Me.kolumny
        End Get
    End Property

    ''' <summary>
    ''' Kolumna zwiazana z kontrolka.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BoundColumn() As WelnonexColumnHeader
        Get
            ' With no BoundColumn set, the first column is used. With no columns, the result is
            ' Nothing.
            If Me.kolumny.Count = 0 Then
                Return Nothing
            ElseIf Me.kolumna_zwiazana Is Nothing Then
                Return Me.kolumny(0)
            Else
                Return Me.kolumna_zwiazana
            End If
        End Get
        Set(ByVal Value As WelnonexColumnHeader)
            Me.kolumna_zwiazana = Value
        End Set
    End Property

    ''' <summary>
    ''' Źródło pozycji znajdujących się w kontrolce.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Obiekt z pozycjami listy.</returns>
    ''' <remarks></remarks>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Items() As WelnonexListControl.ItemTable
        Get
            Return Me.zrodlo_wartosci
        End Get
    End Property

    ''' <summary>
    ''' Liczba pozycji w liście kontrolki.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return Me.zrodlo_wartosci.Count
        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Me.zrodlo_wartosci.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Automatyczna szerokosc kontrolki, uwzgledniajaca widocznosc
    ''' kolumn oraz szerokosc suwaka. Wysokosc musi byc ustalona w
    ''' projekcie.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Nie uwzglednia bordera.</remarks>
    Public ReadOnly Property AutoWidth() As Integer
        Get
            ' Each column with a positive width adds its width plus 1. For example, widths 0, 80
            ' and 120 give 81 + 121 = 202, and the vertical scroll bar width is added to that.
            Dim w As Integer = 0

            Dim c As WelnonexColumnHeader
            For Each c In Me.kolumny
                If c.Width > 0 Then
                    w += c.Width + 1
                End If
            Next

            Return w + SystemInformation.VerticalScrollBarWidth
        End Get
    End Property

    ''' <summary>
    ''' Nakaz wyświetlenia kolumny w liście. Powoduje ustawienie jednoelementowej
    ''' tablicy jako tablicy kolumn do wyświetlenia.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ShowColumn() As WelnonexColumnHeader
        Set(ByVal Value As WelnonexColumnHeader)
            ' Nothing is ignored, and the previous visible columns stay.
            If Not Value Is Nothing Then Me.kolumny_widoczne = New WelnonexColumnHeader() {Value}
        End Set
    End Property

    Public ReadOnly Property ShowColumnIndex() As Integer
        Get
            ' This throws when no visible columns are set.
            Return Me.ShowColumns(0).Index
        End Get
    End Property

    ''' <summary>
    ''' Ustaw, które kolumny mają być widoczne w kontrolce.
    ''' </summary>
    ''' <value>Indeks kolumny.</value>
    ''' <remarks></remarks>
    Public Property ShowColumns() As WelnonexColumnHeader()
        Get
            Return Me.kolumny_widoczne
        End Get
        Set(ByVal Value() As WelnonexColumnHeader)
            Me.kolumny_widoczne = Value
        End Set
    End Property

    ''' <summary>
    ''' Indeksator.
    ''' </summary>
    ''' <param name="_index">Indeks/wartosc klucza.</param>
    ''' <value>Pozycja kontrolki.</value>
    ''' <returns>Pozycja kontrolki.</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal _index As Integer) As WelnonexComboBoxItem
        Get
            ' Position is mapped to a key and then to the item. A position without a key gives
            ' Nothing.
            Dim k As Object = Me.zrodlo_wartosci.GetKeyByIndex(_index)
            If k Is Nothing Then Return Nothing

            Return Me.zrodlo_wartosci(k)
        End Get
    End Property

    ''' <summary>
    ''' Źródło wartości.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property ZrodloListy() As Object 'DataView
        Get
            Return Me.zrodlo_listy
        End Get
        Set(ByVal Value As Object)
            ' Nothing is ignored, and the source stays as it was.
            If Not Value Is Nothing Then
                If TypeOf Value Is DataTable Or TypeOf Value Is DataView Or TypeOf Value Is DataRow() Or TypeOf Value Is Array Or TypeOf Value Is ZrodloDanychListyDelegate Or TypeOf Value Is Type Then
                    Me.zrodlo_listy = Value

                    ' Only DataTable and DataView sources keep auto refresh here. To watch the
                    ' table behind a delegate source, set AutoRefresh after this property; its
                    ' setter calls podlacz_tabele, which handles delegates.
                    If Not TypeOf Value Is DataTable And Not TypeOf Value Is DataView Then Me.auto_refresh = False
                Else
                    Throw New System.ArgumentException("Jedynie obiekt DataTable, DataView lub tablica obiektów typu DataRow mogą być użyte jako źródło do WelnonexComboBox.")
                End If

                ' This only reattaches the watched table. The items are not refilled here.
                Me.podlacz_tabele()
            End If
        End Set
    End Property

    Friend Property ZrodloListyFiltr() As String
        Get
            Return Me.zrodlo_listy_filtr
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored, and "" means no filter.
            If Not Value Is Nothing Then Me.zrodlo_listy_filtr = Value
        End Set
    End Property

    Friend Property SelectedIndex() As Integer
        Get
            Return Me.list_ctrl.SelectedIndex
        End Get
        Set(ByVal Value As Integer)
            ' Any exception from the control is swallowed, so a rejected index leaves the
            ' selection as it was.
            Try
                If Not Me.list_ctrl.SelectedIndex = Value Then
                    Me.list_ctrl.SelectedIndex = Value
                End If
            Catch ex As Exception
                Dim s As String = ex.Message
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Własność ukrywająca mechanizm przechowywania wartości.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Private Property Value() As Object
        Get
            Return Me.wartosc_ctrl
        End Get
        Set(ByVal Value As Object)

            ' DBNull is treated as no selection.
            If Value Is DBNull.Value Then Value = Nothing

            ' This returns early when the key is unchanged. That stops the control from raising
            ' ValueChanged again, which would re-enter list_ctrl_i_ValueChanged.
            If Object.Equals(Me.wartosc_ctrl, Value) Then Return

            ' Sprawdzenie, czy jest to możliwa wartość, w wypadku
            ' chwilowego błędnego ustawienia właściswości Storage
            ' przez programistę. W takiej sytuacji żadna pozycja
            ' nie powinna być zaznaczona.

            Dim idx As Integer = Me.PozycjaWgWartosci(Value)

            ' A key that has no item clears the selection, so the control never holds a key the
            ' list cannot show.
            If idx >= 0 Then
                ' Ustalenie, pod jakim kluczem w słowniku znajduje się dana wartość

                Me.wartosc_ctrl = Value
            Else
                ' Nie znaleziono pasującej wartości - nikt nie jest wybrany.

                Me.wartosc_ctrl = Nothing 'Nie powodować kolejnego zdarzenia zmiany wartosci.
            End If
        End Set
    End Property

    Friend Property Text() As String
        Get
            Return Me.OpisWgWartosci(Me.wartosc_ctrl)
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Me.wartosc_ctrl = Nothing
            Else
                ' An unknown text gives Nothing, so no item is selected.
                Me.wartosc_ctrl = Me.zrodlo_wartosci.GetTextKey(Value)
            End If
        End Set
    End Property

    Friend Property EnumToLong() As Boolean
        Get
            Return Me.enum_to_long
        End Get
        Set(ByVal Value As Boolean)
            Me.enum_to_long = Value
        End Set
    End Property

    Public Sub CreateStandardColumns()
        Me.CreateStandardColumns("", "")
    End Sub

    ''' <summary>
    ''' Stwórz dwuelementową hierarchię kolumn, pierwsza pustą, a druga
    ''' ustawiona jako kolumna widoczna.
    ''' </summary>
    ''' <param name="_bind_column">Kolumna do przypisania kontrolce.</param>
    ''' <param name="_show_column">Zawartość kolumny wyświetlanej.</param>
    ''' <remarks></remarks>
    Public Sub CreateStandardColumns(ByVal _bind_column As DataColumn, ByVal _show_column As DataColumn)
        Me.Columns.Clear()
        Me.Clear()

        ' Column 0 holds the key and column 1 holds the shown text.
        Me.Columns.Add(New WelnonexColumnHeader("", 0, _bind_column))
        Me.Columns.Add(New WelnonexColumnHeader("", 1, _show_column))
        Me.BoundColumn = Me.Columns(0)
        Me.ShowColumn = Me.Columns(1)

        ' The field is assigned directly, so the auto-refresh table is not reattached here.
        Me.zrodlo_listy = _bind_column.Table
    End Sub

    ''' <summary>
    ''' Stwórz dwuelementową hierarchię kolumn, pierwsza pustą, a druga
    ''' ustawiona jako kolumna widoczna.
    ''' </summary>
    ''' <param name="_bind_column">Nazwa kolumny do przypisania kontrolce.</param>
    ''' <param name="_show_column">Nazwa kolumny wyswietlanej.</param>
    ''' <remarks></remarks>
    Public Sub CreateStandardColumns(ByVal _bind_column As String, ByVal _show_column As String)
        Me.Columns.Clear()

        Me.Columns.Add(New WelnonexColumnHeader("", 0, _bind_column))
        Me.Columns.Add(New WelnonexColumnHeader("", 1, _show_column))
        Me.BoundColumn = Me.Columns(0)
        Me.ShowColumn = Me.Columns(1)
    End Sub

    ''' <summary>
    ''' Stwórz jedynie kolumnę bez mapowania.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateOneColumn()
        Me.Columns.Clear()
        Me.Columns.Add(New WelnonexColumnHeader("", 1))

        Me.BoundColumn = Me.Columns(0)
        Me.ShowColumn = Me.Columns(0)
    End Sub

    ''' <summary>
    ''' Ustawia kolumne związaną z kontrolka i kolumny, które mają być wyświetlane.
    ''' </summary>
    ''' <param name="_bound_column_idx">Indeks kolumny związanej z kontrolka.</param>
    ''' <param name="_show_column_idxs">Indeksy kolumn, które mają być wyświetlane.</param>
    ''' <remarks></remarks>
    Public Sub SetColumns(ByVal _bound_column_idx As Integer, ByVal ParamArray _show_column_idxs() As Integer)
        Me.BoundColumn = Me.Columns(_bound_column_idx)
        Me.SetShowColumns(_show_column_idxs)
    End Sub

    Public Sub SetShowColumns(ByVal ParamArray _show_column_idxs() As Integer)
        ' ShowColumns is set to Nothing first. Any index outside the column range leaves it
        ' Nothing, and an empty argument list leaves it an empty array. In both cases table
        ' sources then fill nothing.
        Dim new_list(_show_column_idxs.Length - 1) As WelnonexColumnHeader
        Me.ShowColumns = Nothing

        Dim i As Integer
        For i = 0 To _show_column_idxs.Length - 1
            If _show_column_idxs(i) < 0 Or _show_column_idxs(i) >= Me.Columns.Count Then Exit Sub
            new_list(i) = Me.Columns(_show_column_idxs(i))
        Next

        Me.ShowColumns = new_list
    End Sub

    Public Function NormalizeValue(ByVal _v As Object) As Object
        Return Me.zrodlo_wartosci.NormalizeValue(_v)
    End Function

    Public Function NewComboBoxItem() As WelnonexComboBoxItem
        Return New WelnonexComboBoxItem(Me)
    End Function

    ''' <summary>
    ''' Ustaw ponownie źródło listy.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Refresh()
        ' The current key is read before the list is cleared, and restored after Fill through the
        ' Value setter. If that key is gone from the refreshed source, the selection is cleared
        ' (the control keeps the key across Clear and Fill, so Nothing is set instead).
        ' Resize is raised because the item set and column widths may have changed.
        Dim v As Object = Me.Value
        Me.BeginUpdate()

        Me.Clear()
        Me.Fill()
        Me.Value = If(Me.PozycjaWgWartosci(v) < 0, Nothing, v)

        Me.EndUpdate()
        RaiseEvent Resize(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Opis pozycji o podanym kluczu.
    ''' </summary>
    ''' <param name="_wartosc">Wartosc klucza pozycji.</param>
    ''' <returns>Opis pozycji o podanym kluczu.</returns>
    ''' <remarks></remarks>
    Friend Function OpisWgWartosci(ByVal _wartosc As Object) As String
        Return Me.zrodlo_wartosci.GetKeyText(_wartosc)
    End Function

    ''' <summary>
    ''' Pozycja listy o podanym kluczu.
    ''' </summary>
    ''' <param name="_wartosc">Wartosc klucza pozycji.</param>
    ''' <returns>Indeks pozycji o podanym kluczu.</returns>
    ''' <remarks>Jezeli klucz nie jest znaleziony, funkcja zwraca -1.</remarks>
    Friend Function PozycjaWgWartosci(ByVal _wartosc As Object) As Integer
        ' Nothing is never a key, so it always gives -1.
        If _wartosc Is Nothing Then Return -1

        Return Me.zrodlo_wartosci.GetKeyIndex(_wartosc)
    End Function

    ''' <summary>
    ''' Wartosc klucza wyswietlanego napisu.
    ''' </summary>
    ''' <param name="_opis"></param>
    ''' <returns>Wartosc klucza wyswietlanego napisu. Jezeli
    ''' wyswietlany napis nie zostanie znaleziony, to zwracane
    ''' jest Nothing.</returns>
    ''' <remarks></remarks>
    Friend Function WartoscWgOpisu(ByVal _opis As String) As Object
        ' In VB, Nothing compared with "" is equal, so both return Nothing.
        If _opis = "" Then
            Return Nothing
        End If

        Return Me.zrodlo_wartosci.GetTextKey(_opis)
    End Function

    ''' <summary>
    ''' Obsługa zdarzenia zmiany w kolekcji kolumn - aktualizowana liczba kolumn.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub kolumny_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles kolumny.ListChanged
        ' The total width is passed so listeners can resize the control.
        RaiseEvent ColumnsChanged(Me, New ColumnsChangedEventArgs(e.ListChangedType, e.NewIndex, Me.AutoWidth))
    End Sub

    Friend Sub BeginUpdate()
        If TypeOf Me.list_ctrl Is WelnonexComboBox Then
            CType(Me.list_ctrl, WelnonexComboBox).BeginUpdate()
        ElseIf TypeOf Me.list_ctrl Is WelnonexListBox Then
            CType(Me.list_ctrl, WelnonexListBox).BeginUpdate()
        End If
    End Sub

    Friend Sub EndUpdate()
        If TypeOf Me.list_ctrl Is WelnonexComboBox Then
            CType(Me.list_ctrl, WelnonexComboBox).EndUpdate()
        ElseIf TypeOf Me.list_ctrl Is WelnonexListBox Then
            CType(Me.list_ctrl, WelnonexListBox).EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Wyczyszczenie wszystkich pozycji listy i słowników przechowujących jej zawartość.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Clear()
        ' The key tables are cleared together with the control's items, so positions start again
        ' at 0 on the next Fill.
        Me.zrodlo_wartosci.Clear()

        Dim items As PropertyInfo = ZennoMex.GetProperty(Me.list_ctrl, "Items", ObslugaBledu.PrzekazWyjatek)

        ZennoMex.RunMethod(items.GetValue(Me.list_ctrl, Nothing), "Clear", ObslugaBledu.PrzekazWyjatek)
        ZennoMex.RunMethod(Me.lista, "Clear", ObslugaBledu.PrzekazWyjatek)
    End Sub

    ''' <summary>
    ''' Wypełnienie listy wartościami pochodzącymi z tabeli.
    ''' </summary>
    ''' <remarks>Tabela musi być już podpięta do kontrolki.</remarks>
    Friend Sub Fill()
        ' Without a source or columns nothing is filled, and BeginUpdate is not called.
        If Me.zrodlo_listy Is Nothing Then Exit Sub
        If Me.kolumny.Count = 0 Then Exit Sub

        Dim c As WelnonexColumnHeader
        Dim lista_sk As ArrayList = Nothing

        Me.BeginUpdate()

        If TypeOf Me.zrodlo_listy Is DataTable Then
            ' Table-based sources need at least one visible column, and every visible column needs
            ' a mapping. Otherwise Fill leaves the list empty and raises no error. Every early
            ' exit or throw after BeginUpdate calls EndUpdate to keep the pair balanced.
            If Not Me.kolumny_ustawione Then
                Me.EndUpdate()
                Exit Sub
            End If

            Dim wiersze As System.Collections.ICollection
            If Me.zrodlo_listy_filtr = "" Then
                wiersze = CType(Me.zrodlo_listy, DataTable).Rows
            Else
                ' The filter uses DataTable.Select expression syntax. An empty string means all
                ' rows.
                wiersze = CType(Me.zrodlo_listy, DataTable).Select(Me.zrodlo_listy_filtr)
            End If

            For Each d As DataRow In wiersze
                ' A deleted row stays in Rows until its deletion is accepted; auto refresh runs while
                ' AcceptChanges commits the rows one by one.
                If d.RowState = DataRowState.Deleted Then Continue For
                lista_sk = New ArrayList

                For Each c In Me.Columns
                    ' Every column, not only the visible ones, must have a source column, because
                    ' each one becomes a value of the item.
                    If c.ColumnMapping = "" Then Me.EndUpdate() : Throw New System.NullReferenceException("Nie ustalono kolumny źródłowej dla kolumny listy.")
                    lista_sk.Add(d.Item(c.ColumnMapping))
                Next

                Me.DodajPozycje(lista_sk)
            Next
        ElseIf TypeOf Me.zrodlo_listy Is DataView Then
            If Not Me.kolumny_ustawione Then
                Me.EndUpdate()
                Exit Sub
            End If

            If Not Me.zrodlo_listy_filtr = "" Then
                Me.EndUpdate()
                Throw New NotImplementedException("Nie zaimplementowano filtrowania dla źródła typu DataView.")
            End If

            For Each dw As DataRowView In CType(Me.zrodlo_listy, DataView)
                lista_sk = New ArrayList

                For Each c In Me.Columns
                    If c.ColumnMapping = "" Then Me.EndUpdate() : Throw New System.NullReferenceException("Nie ustalono kolumny źródłowej dla kolumny listy.")
                    lista_sk.Add(dw.Row.Item(c.ColumnMapping))
                Next

                Me.DodajPozycje(lista_sk)
            Next

        ElseIf TypeOf Me.zrodlo_listy Is DataRow() Then
            If Not Me.kolumny_ustawione Then
                Me.EndUpdate()
                Exit Sub
            End If

            If Not Me.zrodlo_listy_filtr = "" Then
                Me.EndUpdate()
                Throw New NotImplementedException("Nie zaimplementowano filtrowania dla źródła typu tablica DataRow.")
            End If

            For Each d As DataRow In CType(Me.zrodlo_listy, DataRow())
                lista_sk = New ArrayList
                For Each c In Me.Columns
                    If c.ColumnMapping = "" Then Me.EndUpdate() : Throw New System.NullReferenceException("Nie ustalono kolumny źródłowej dla kolumny listy.")
                    lista_sk.Add(d.Item(c.ColumnMapping))
                Next
                Me.DodajPozycje(lista_sk)
            Next

        ElseIf TypeOf Me.zrodlo_listy Is Array Then
            Dim a As Array = CType(Me.zrodlo_listy, Array)
            Dim liczba_kolumn As Integer

            If a.Rank > 2 Then Me.EndUpdate() : Throw New ArgumentException("Tablica źródłowa nie może mieć więcej niż dwa wymiary.")
            If Not Me.zrodlo_listy_filtr = "" Then Me.EndUpdate() : Throw New NotImplementedException("Nie zaimplementowano filtrowania dla źródła typu DataBiew.")
            ' A two-dimensional array is enumerated row by row, and all values of one row form one
            ' item. For example, a 3×2 array gives 3 items of 2 strings each. A one-dimensional
            ' array gives one single-string item per element. Nothing becomes "".
            If a.Rank = 2 Then
                liczba_kolumn = a.GetLength(1)

                ' Liczba kolumn - źródeł danych w tablicy nie może być mniejsza od liczby
                ' kolumn listy - nadmiarowe kolumny źródeł danych będą ignorowane.
                If liczba_kolumn < Me.ColumnCount Then Me.EndUpdate() : Throw New ArgumentException("Liczba kolumn w tabeli źródłowej jest mniejsza od liczby kolumn listy.")
            Else
                liczba_kolumn = 1
            End If

            Dim i As Integer = 0
            For Each v In a
                If i Mod liczba_kolumn = 0 Then
                    lista_sk = New ArrayList
                    ' Resetting i here keeps it between 0 and liczba_kolumn - 1.
                    i = 0
                End If

                If v Is Nothing Then
                    lista_sk.Add("")
                Else
                    lista_sk.Add(v.ToString())
                End If

                If i Mod liczba_kolumn = liczba_kolumn - 1 Then
                    Me.DodajPozycje(lista_sk)
                End If

                i += 1
            Next

        ElseIf TypeOf Me.zrodlo_listy Is ZrodloDanychListyDelegate Then
            Dim zrodlo_danych As ZrodloDanychListyDelegate = CType(Me.zrodlo_listy, ZrodloDanychListyDelegate)
            ' The delegate is called on every Fill, so the rows always come from its current
            ' result. This branch does not check for visible columns.
            Dim tabela_zrodlowa As DataTable = zrodlo_danych.Invoke(FunkcjaZrodlaDanychListy.PozycjeListy)

            For Each wiersz_zrodlowy As DataRow In tabela_zrodlowa.Rows
                lista_sk = New ArrayList

                For Each c In Me.Columns
                    If c.ColumnMapping = "" Then Me.EndUpdate() : Throw New System.NullReferenceException("Nie ustalono kolumny źródłowej dla kolumny listy.")
                    lista_sk.Add(wiersz_zrodlowy.Item(c.ColumnMapping))
                Next

                Me.DodajPozycje(lista_sk)
            Next
        ElseIf TypeOf Me.zrodlo_listy Is Type Then
            Dim typ_enum As Type = CType(Me.zrodlo_listy, Type)

            ' Only enum types give items; any other Type leaves the list empty. With one column
            ' the description serves as both key and text. Otherwise the enum value is the key.
            If typ_enum.BaseType Is GetType(System.Enum) Then
                Dim enum_o As System.Enum
                Dim txt As String

                For Each enum_o In [Enum].GetValues(typ_enum)
                    txt = ZennoMex.OpisEnum(enum_o)

                    If Me.Columns.Count = 1 Then
                        Me.DodajPozycje(txt, txt)
                    Else
                        Me.DodajPozycje(enum_o, txt)
                    End If
                Next
            End If
        Else
            ' Any other source type throws.
            Throw New NotImplementedException("Nie zaimplementowano źródła danych typu: " & Me.zrodlo_listy.GetType.Name & ".")
        End If

        ' The combo keeps its key while its items are cleared and filled again, so the position of
        ' that key is set again here.
        Me.SelectedIndex = Me.PozycjaWgWartosci(Me.Value)
        Me.EndUpdate()
    End Sub

    Private Function kolumny_ustawione() As Boolean
        If Me.kolumny_widoczne Is Nothing Then Return False
        If Me.kolumny_widoczne.Length = 0 Then Return False

        Dim c As WelnonexColumnHeader
        For Each c In Me.kolumny_widoczne
            If c.ColumnMapping = "" Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Dodaj pozycje do kontrolki.
    ''' </summary>
    ''' <param name="_wartosc">Wartosc klucza dodawanej pozycji.</param>
    ''' <remarks></remarks>
    Friend Sub DodajPozycje(ByVal _wartosc As Object)
        ' The text is the key converted by CStr.
        Me.DodajPozycje(_wartosc, CStr(_wartosc))
    End Sub

    ''' <summary>
    ''' Dodaj pozycje do kontrolki.
    ''' </summary>
    ''' <param name="_wartosc">Klucz.</param>
    ''' <param name="_opis">Opis klucza.</param>
    ''' <remarks></remarks>
    Friend Sub DodajPozycje(ByVal _wartosc As Object, ByVal _opis As String)
        ' Default columns are created on the first add. They have empty mappings.
        If Me.Columns.Count = 0 Then Me.CreateStandardColumns()
        ' With EnumToLong on, enum keys are stored as Long, so they match numeric keys from data.
        If Me.enum_to_long And TypeOf _wartosc Is System.Enum Then _wartosc = CType(_wartosc, Long)

        ' A duplicate key is skipped silently, and the first item with that key stays.
        If Me.zrodlo_wartosci.Contains(_wartosc) Then Exit Sub
        Me.DodajPozycje(New Object() {_wartosc, _opis})
    End Sub

    ''' <summary>
    ''' Tworzenie nowego ComboBoxItem z podanych wartosci, w
    ''' ktorym pierwsza jest wartoscia klucza, a druga wartoscia wyswietlana.
    ''' </summary>
    ''' <param name="_kolumny">Ciąg wartości klucza oraz opisu.</param>
    ''' <remarks></remarks>
    Friend Sub DodajPozycje(ByVal _kolumny As ArrayList)
        Me.DodajPozycje(_kolumny.ToArray)
    End Sub

    ''' <summary>
    ''' Utworzenie i dodanie wielokolumnowej pozycji kontrolki.
    ''' </summary>
    ''' <param name="_kolumny">Ciąg wartości klucza oraz opisu.</param>
    ''' <remarks></remarks>
    Friend Sub DodajPozycje(ByVal _kolumny() As Object)
        Dim pozycja As WelnonexComboBoxItem

        ' The control shows the item's ToString. Its position must match the position kept in
        ' index_table, so an item the table skipped (a duplicate or Nothing key) is not shown.
        pozycja = Me.zrodlo_wartosci.Add(_kolumny)
        If Me.zrodlo_wartosci.GetKeyValue(pozycja.Value) Is pozycja Then Me.lista_add(pozycja.ToString())
    End Sub

    ''' <summary>
    ''' Utworzenie i dodanie pozycji kontrolki.
    ''' </summary>
    ''' <param name="_wartosc"></param>
    ''' <remarks></remarks>
    Public Sub DodajPozycje(ByVal _wartosc As WelnonexComboBoxItem)
        ' As above: an item the table skipped is not shown.
        Me.zrodlo_wartosci.Add(_wartosc)
        If Me.zrodlo_wartosci.GetKeyValue(_wartosc.Value) Is _wartosc Then Me.lista_add(_wartosc.ToString())
    End Sub

    ''' <summary>
    ''' Skoczenie do pierwszej pozycji listy.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SkoczNaPoczatek()
        If Me.zrodlo_wartosci.Count > 0 Then
            ' Setting Value raises the control's change events, so text and index follow.
            Me.Value = Me.zrodlo_wartosci.GetKeyByIndex(0)
        End If
    End Sub
    Private Sub lista_add(ByVal _s As String)
        ' The IList path adds the text directly. Any other collection is reached by calling its
        ' Add method through reflection.
        If TypeOf Me.lista Is IList Then
            CType(Me.lista, IList).Add(_s)
        Else
            ZennoMex.RunMethod(Me.lista, "Add", ObslugaBledu.PrzekazWyjatek, _s)
        End If
    End Sub

    ''' <summary>
    ''' The selected key is held by the control, not by this class. Every read and write of Value
    ''' goes to the control.
    ''' </summary>
    Private Property wartosc_ctrl() As Object
        Get
            Return CType(Me.list_ctrl, IWelnonexListControl).Value
        End Get
        Set(ByVal Value As Object)
            CType(Me.list_ctrl, IWelnonexListControl).Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Podłączenie tabeli do kontrolki.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function podlacz_tabele() As Boolean
        ' Auto refresh needs a source. A DataView is watched through its underlying table, and a
        ' delegate is asked for its table with TabelaZrodlowa.
        If Me.auto_refresh And Not Me.zrodlo_listy Is Nothing Then
            If TypeOf Me.zrodlo_listy Is DataTable Then
                Me.auto_refresh_table = CType(Me.zrodlo_listy, DataTable)
            ElseIf TypeOf Me.zrodlo_listy Is DataView Then
                Me.auto_refresh_table = CType(Me.zrodlo_listy, DataView).Table
            ElseIf TypeOf Me.zrodlo_listy Is ZrodloDanychListyDelegate Then
                Me.auto_refresh_table = CType(Me.zrodlo_listy, ZrodloDanychListyDelegate).Invoke(FunkcjaZrodlaDanychListy.TabelaZrodlowa)
            End If
        Else
            Me.auto_refresh_table = Nothing
        End If
    End Function

    ''' <summary>
    ''' Index -1 has no key, so clearing the selection in the control leaves Value as it was. The
    ''' Equals check stops a loop with the Value setter.
    ''' </summary>
    Private Sub list_ctrl_i_SelectedRowChanged(ByVal sender As Object, ByVal e As EventArgs) Handles list_ctrl_i.SelectedRowChanged

        Dim key As Object = Me.zrodlo_wartosci.GetKeyByIndex(Me.list_ctrl.SelectedIndex)
        If key Is Nothing OrElse key.Equals(Me.Value) Then Exit Sub

        Me.Value = key
    End Sub

    Private Sub list_ctrl_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles list_ctrl.TextChanged
        Dim v As Object = Me.WartoscWgOpisu(Me.list_ctrl.Text)

        ' The value changes only when both the key and its description differ. Typed text that
        ' matches the current item's description therefore keeps the current key, even if another
        ' key has the same text.
        If Not Object.Equals(Me.Value, v) And Not Me.OpisWgWartosci(v) = Me.OpisWgWartosci(Me.Value) Then
            Me.Pisanie = True
            Me.Value = v
            Me.Pisanie = False
        End If

        Dim t As String = Me.Text
    End Sub


    ''' <summary>
    ''' This keeps text, key and position in step after a value change. Each step writes only when
    ''' the value differs, which ends the chain of change events. If two items share a text, the key
    ''' read back from that text is the first one, so Value can move to that earlier key.
    ''' </summary>
    Private Sub list_ctrl_i_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles list_ctrl_i.ValueChanged
        Dim s As String = Me.zrodlo_wartosci.GetKeyText(Me.Value)
        If Not Me.Text = s Then Me.Text = s

        Dim v As Object = Me.zrodlo_wartosci.GetTextKey(s)
        If Not Object.Equals(v, Me.Value) Then Me.Value = v

        Dim idx As Integer = Me.zrodlo_wartosci.GetKeyIndex(Me.Value)
        If Not idx = Me.SelectedIndex Then Me.SelectedIndex = idx
    End Sub


    ''' <summary>
    ''' Four maps are kept in step. The base Hashtable maps a normalized key to its item. key_table
    ''' maps the key to its position, index_table maps the position back to the key, and
    ''' text_value_table maps the shown text to the key. All keys pass through NormalizeValue before
    ''' they are stored or looked up.
    ''' </summary>
    Public Class ItemTable
        Inherits Hashtable

        Private key_table As Hashtable
        Private text_value_table As Hashtable
        Private index_table As Hashtable
        Private owner As WelnonexListControl

        Public Sub New(ByVal _owner As WelnonexListControl)
            Me.owner = _owner


            Me.key_table = New Hashtable
            Me.text_value_table = New Hashtable
            Me.index_table = New Hashtable

        End Sub

        ''' <summary>
        ''' Czyszczenie wszystkich słowników.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Sub Clear()
            MyBase.Clear()
            Me.key_table.Clear()
            Me.index_table.Clear()
            Me.text_value_table.Clear()
        End Sub

        ''' <summary>
        ''' Dodanie pojedynczej wartosci do podanej pozycji.
        ''' </summary>
        ''' <param name="_item">Źródłowy obiekt kontrolki.</param>
        ''' <remarks></remarks>
        Public Overloads Sub Add(ByVal _item As WelnonexComboBoxItem)
            Dim t As String = Me.GetItemText(_item)
            Dim v As Object = Me.NormalizeValue(_item.Value)

            ' Contains goes through the ContainsKey override, which returns False for Nothing. A
            ' Nothing key then fails in key_table.Add, the Catch swallows it, and the item is not
            ' stored.
            If Me.Contains(v) Then
                Exit Sub
            End If

            ' Dodanie domyślne jako główny klucz słownikowy dodawanego obiektu.
            ' Drugi klucz jest napisem, a pierwszy liczbą.
            Try
                ' Positions come from Count before MyBase.Add, so the first item gets 0, the next
                ' 1, and so on. Both key_table and index_table must be filled before the base add,
                ' or every position would be off by one.
                Me.key_table.Add(v, Me.Count)

                ' When several items share one text, the first one added keeps the text-to-key
                ' entry. A lookup by that text always returns the first key.
                If Not Me.text_value_table.Contains(t) Then
                    Me.text_value_table.Add(t, v)
                End If


                Me.index_table.Add(Me.Count, v)
                MyBase.Add(v, _item)
            Catch ex2 As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Dodanie kompletnej pozycji do kontrolki.
        ''' </summary>
        ''' <param name="_row">Tablica pozycji. </param>
        ''' <returns>Nowy obiekt ComboBoxItem.</returns>
        ''' <remarks></remarks>
        Public Overloads Function Add(ByVal _row As Array) As WelnonexComboBoxItem
            Dim p As New WelnonexComboBoxItem(Me.owner)
            Dim v As Object
            For Each v In _row
                p.Add(v)
            Next
            Me.Add(p)

            Return p
        End Function

        ''' <summary>
        ''' Pobranie indeksu obiektu o zadanej wartości klucza.
        ''' </summary>
        ''' <param name="_key">Wartosc klucza.</param>
        ''' <returns>Indeks klucza lub -1 jezeli nie zostanie znaleziony.</returns>
        ''' <remarks></remarks>
        Public Function GetKeyIndex(ByVal _key As Object) As Integer
            If _key Is Nothing Then Return -1

            ' The key is normalized first, so an Int32 key finds an item stored under Int64.
            Dim r As Object = Me.key_table(Me.NormalizeValue(_key))

            If r Is Nothing Then Return -1

            Return r
        End Function

        Public Function GetKeyByIndex(ByVal _index As Integer) As Object
            ' An unknown position, including -1, gives Nothing.
            Return Me.index_table(_index)
        End Function

        ''' <summary>
        ''' Pobierz elementy podanej pozycji.
        ''' </summary>
        ''' <param name="_key">Wartosc klucza.</param>
        ''' <returns>Elementy dla podanego klucza.</returns>
        ''' <remarks></remarks>
        Public Function GetKeyValue(ByVal _key As Object) As WelnonexComboBoxItem
            If _key Is Nothing Then Return Nothing

            Return CType(Me.Item(Me.NormalizeValue(_key)), WelnonexComboBoxItem)
        End Function

        ''' <summary>
        ''' Pobierz elementy pozycji o podanym indeksie.
        ''' </summary>
        ''' <param name="_index">Indeks pozycji.</param>
        ''' <returns>Elementy pozycji o podanym indeksie.</returns>
        ''' <remarks></remarks>
        Public Function GetIndexValue(ByVal _index As Integer) As WelnonexComboBoxItem
            Dim k As Object = Me.GetKeyByIndex(_index)
            If k Is Nothing Then Return Nothing

            Return CType(Me.Item(Me.NormalizeValue(k)), WelnonexComboBoxItem)
        End Function

        ''' <summary>
        ''' Pobranie opisu skojarzonego z danym kluczem.
        ''' </summary>
        ''' <param name="_key">Wartosc klucza.</param>
        ''' <returns>Opis klucza.</returns>
        ''' <remarks></remarks>
        Public Function GetKeyText(ByVal _key As Object) As String
            ' Nothing or an unknown key gives "", never Nothing.
            If _key Is Nothing Then Return ""

            Dim r As WelnonexComboBoxItem = CType(Me.Item(Me.NormalizeValue(_key)), WelnonexComboBoxItem)

            If r Is Nothing Then Return ""

            Return GetItemText(r)
        End Function

        Public Function GetTextKey(ByVal _text As String) As Object
            ' Hashtable rejects a Nothing key, so callers must not pass Nothing. Text and
            ' WartoscWgOpisu guard against it before calling.
            Return Me.text_value_table(_text)
        End Function

        Public Function GetItemText(ByVal _item As WelnonexComboBoxItem) As String
            Return _item.ToString
        End Function

        ''' <summary>
        ''' Sprawdzenie, czy zawiera podany klucz.
        ''' </summary>
        ''' <param name="_key">Wartość klucza.</param>
        ''' <returns>Prawda, jeżeli sprawdzana tablica zawiera podany klucz.</returns>
        ''' <remarks></remarks>
        Public Overrides Function ContainsKey(ByVal _key As Object) As Boolean
            ' Lookup goes through key_table with the normalized key. A Nothing key is never
            ' contained.
            If _key Is Nothing Then Return False

            Return Not Me.key_table(Me.NormalizeValue(_key)) Is Nothing
        End Function

        ''' <summary>
        ''' Wartość znormalizowana - przez kolumnę Nullable dla wszystkich typów liczbowych otrzymywany jest
        ''' Int64 lub Double.
        ''' </summary>
        ''' <param name="_v"></param>
        ''' <returns></returns>
        Public Function NormalizeValue(ByVal _v As Object) As Object
            ' Byte, Int16 and Int32 become Int64, and Single becomes Double, so a key read from a
            ' nullable numeric column matches one given as a plain literal. Hashtable treats Int32
            ' 5 and Int64 5 as different keys. After this step both map to 5L. Other types, such
            ' as Decimal, Double or String, pass through unchanged.
            If TypeOf _v Is Byte OrElse TypeOf _v Is Int16 OrElse TypeOf _v Is Int32 Then
                Return CType(_v, Int64)
            ElseIf TypeOf _v Is Single Then
                Return CType(_v, Double)
            End If

            Return _v
        End Function
    End Class

    ''' <summary>
    ''' Obiekt zdarzenia zmiany kolekcji kolumn.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ColumnsChangedEventArgs
        Inherits ListChangedEventArgs
        ''' <summary>
        ''' This is the AutoWidth value at the time of the column change.
        ''' </summary>
        Public SummaryWidth As Integer

        Public Sub New(ByVal _change_type As ListChangedType, ByVal _index As Integer, ByVal _sw As Integer)
            MyBase.New(_change_type, _index)
            Me.SummaryWidth = _sw
        End Sub
    End Class

End Class
