Imports System.ComponentModel

''' <summary>
''' ComboBox do wyświetlania wartości kontrolek z bazy danych.
''' </summary>
''' <remarks></remarks>
<ComponentModel.DefaultEvent("ValueChanged"), DebuggerDisplay("Name={Name}, Count={Count}, Value={Value}, Text={Text}")> _
Public Class WelnonexComboBox
  Inherits ComboBox
  Implements IWelnonexListControl, IWelnonexEditorControl, IZapisywalnyDoRejestru

#Region "Pola"
  
  ''' <summary>
  ''' Lista pozycji listy.
  ''' </summary>
  ''' <remarks></remarks>
  Protected WithEvents Lista As WelnonexListControl
  
  ''' <summary>
  ''' Aktualnie ustalona wartość listy.
  ''' </summary>
  ''' <remarks></remarks>
  Private wartosc_cb As Object
  
  ''' <summary>
  ''' Formularz do którego należy kontrolka.
  ''' </summary>
  Private WithEvents fm As Form
  Private WithEvents tc As TabControl
  Private WithEvents tp As TabPage


  ''' <summary>
  ''' Czy naciśnięcie Entera powoduje przejście na następne pole.
  ''' </summary>
  ''' <remarks></remarks>
  Private enter_to_tab As Boolean = False

  ''' <summary>
  ''' Styl kontrolki.
  ''' </summary>
  Private styl_tekstu As Styl

  ''' <summary>
  ''' Czy automatycznie rozwijamy listę po wejściu na kontrolkę.
  ''' </summary>
  Private auto_drop_down As Boolean = False

  ''' <summary>
  ''' Dodatkowa pusta pozycja listy ze stałą wartością.
  ''' </summary>
  Private null_value As Object
  ''' <summary>
  ''' Opis dodatkowej pewtej wartości.
  ''' </summary>
  Private null_text As String = ""

  ''' <summary>
  ''' Lista ostatnio używanych elementów.
  ''' </summary>
  Private mru As ListaMRU

  ''' <summary>
  ''' Oznacza, że warość listy została zmieniona.
  ''' </summary>
  ''' <remarks></remarks>
  Public Event ValueChanged As EventHandler Implements IWelnonexListControl.ValueChanged
  ''' <summary>
  ''' Zdarzenie używane na kontrolkach master-detail, spowodowane zmianą aktualnego wiersza.
  ''' </summary>
  ''' <remarks></remarks>
  Public Event SelectedRowChanged As EventHandler Implements IWelnonexListControl.SelectedRowChanged

  Public Event AddToMRU(ByVal sender As Object, ByVal e As AddToMRUEventArgs)

  Public Class AddToMRUEventArgs
    Public Linia As String()
    Public Sub New(ByVal _linia As String())
      Linia = _linia
    End Sub
  End Class

  Public Enum Styl
    Edytowalny = 0
    TylkoLista = 1
    TylkoListaZModyfikacjaTekstu = 2
  End Enum

  ' Powinny być w Lista, ale nie mogę ich przechwycić.
  Public Event FormLoad As EventHandler
  Public Event FormActivated As EventHandler
  Public Event FormEnter As EventHandler


#End Region

#Region "Obsługa rejestru udostępnień"

  Public Sub CzytajZRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String) Implements IZapisywalnyDoRejestru.CzytajZRejestru
    ' Only Text is restored, not Value.
    Text = _reg.PobParam(_nazwa)
    ' In list-only mode, text that does not match any list value is blanked so no stale
    ' description is shown.
    If styl_tekstu = Styl.TylkoLista Then
      ' W przypadku gdy wartością jest Null ustaw tekst na pusty.
      If Value Is Nothing Then Text = ""
    End If
  End Sub

  Public Sub ZapiszDoRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String) Implements IZapisywalnyDoRejestru.ZapiszDoRejestru
    ' The stored parameter is the displayed text, so a later read brings it back by description.
    _reg.ZapiszParam(_nazwa, Text)
  End Sub

#End Region

#Region "Dane"


  ''' <summary>
  ''' Kolumny listy.
  ''' </summary>
  ''' <remarks></remarks>
  <System.ComponentModel.Category("Data"), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
  Public ReadOnly Property Columns() As ListColumnHeaderCollection
    Get
      Return Lista.Columns
    End Get
  End Property

  <System.ComponentModel.Category("Data")> _
  Public Property BoundColumn() As WelnonexColumnHeader
    Get
      Return Lista.BoundColumn
    End Get
    Set(ByVal value As WelnonexColumnHeader)
      Lista.BoundColumn = value
    End Set
  End Property
  <System.ComponentModel.Category("Data"), DefaultValue(False)> _
  Public Property EnumToLong() As Boolean
    Get
      Return Lista.EnumToLong
    End Get
    Set(ByVal value As Boolean)
      Lista.EnumToLong = value
    End Set
  End Property

  Private Function ShouldSerializeBoundColumn() As Boolean
    ' BoundColumn is serialised only once it has been set.
    Return BoundColumn IsNot Nothing
  End Function

  ''' <summary>
  ''' Kolumna wyświetlana na liście.
  ''' </summary>
  ''' <remarks></remarks>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> _
  Public WriteOnly Property ShowColumn() As Welnonex.WelnonexColumnHeader
    Set(ByVal Value As Welnonex.WelnonexColumnHeader)
      Lista.ShowColumn = Value
    End Set
  End Property

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
  Public Property ShowColumns() As Welnonex.WelnonexColumnHeader()
    Get
      Return Lista.ShowColumns
    End Get
    Set(ByVal Value As Welnonex.WelnonexColumnHeader())
      Lista.ShowColumns = Value
    End Set
  End Property
  ''' <summary>
  ''' Wyłącza standardową właściwość Enbled.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Category("Behavior"), [DefaultValue](False)> _
  Public Overloads Property [ReadOnly]() As Boolean
    Get
      ' ReadOnly is Enabled inverted, so a read-only control is also greyed out and cannot take
      ' focus.
      Return Not Me.Enabled
    End Get
    Set(ByVal Value As Boolean)
      Me.Enabled = Not Value
    End Set
  End Property
  ''' <summary>
  ''' Czy naciśnięcie Entera powoduje przejście na następne pole.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Category("Behavior"), Description("Naci" & ChrW(156) & "niêcie Entera spowoduje przej" & ChrW(156) & "cie do nastêpnego pola"), DefaultValue(False)> _
  Public Property EnterToTab() As Boolean
    Get
      Return Me.enter_to_tab
    End Get
    Set(ByVal Value As Boolean)
      Me.enter_to_tab = Value
    End Set
  End Property

  ''' <summary>
  ''' Styl kontrolki, od tego zależy czy możemy w powstawać dowolne wartości.
  ''' </summary>
  ''' <remarks></remarks>
  <Category("Behavior")> _
  Public Property StylTekstu() As Styl
    Get
      Return styl_tekstu
    End Get
    Set(ByVal Value As Styl)
      styl_tekstu = Value
      ' TylkoListaZModyfikacjaTekstu uses the same editable DropDown style as Edytowalny; only
      ' list-only mode uses DropDownList.
      Select Case styl_tekstu
        Case Styl.Edytowalny
          DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown
        Case Styl.TylkoLista
          DropDownStyle = Windows.Forms.ComboBoxStyle.DropDownList
        Case Styl.TylkoListaZModyfikacjaTekstu
          DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown
      End Select
    End Set
  End Property
  Private Function ShouldSerializeStylTekstu() As Boolean
    ' Edytowalny is the default (0), so only other styles are written by the designer.
    Return Me.styl_tekstu <> Styl.Edytowalny
  End Function


  ''' <summary>
  ''' Automatyczne rozwijanie listy po wejściu na kontrolkę.
  ''' </summary>
  ''' <remarks></remarks>
  <Category("Behavior"), Description("Automatycznie rozwija listę po po wejściu kursora."), DefaultValue(False)> _
  Public Property AutoDropDown() As Boolean
    Get
      Return Me.auto_drop_down
    End Get
    Set(ByVal Value As Boolean)
      Me.auto_drop_down = Value
    End Set
  End Property

  ''' <summary>
  ''' Używane, gdy chcemy dodać opcjonalną pustą pozycję.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), _
   System.ComponentModel.Description("Warto" & ChrW(156) & "æ dodatkowej pustej warto" & ChrW(156) & "ci.")> _
  Public Property NullValue() As Object
    Get
      Return null_value
    End Get
    Set(ByVal Value As Object)
      null_value = Value

      ' Gdy wartością jest null, ustaw ją na nullValue
      If Lista.Items.ContainsKey(null_value) Then
        If Me.Value Is Nothing Then Me.Value = null_value
      End If
    End Set
  End Property
  <DefaultValue(""), Description("Opis dodatkowej pustej wartości."), Category("Behavior")> _
  Public Property NullText() As String
    Get
      Return Me.null_text
    End Get
    Set(ByVal Value As String)
      Me.null_text = Value
    End Set
  End Property

  ''' <summary>
  ''' Ustawia automatyczne śledzenie zmian w źródle danych listy.
  ''' </summary>
  ''' <remarks></remarks>
  <Category("Data"), Description("Lista wartości śledzi zmiany w źródle danych do listy."), _
   DefaultValue(False)> _
  Public Property AutoRefresh() As Boolean
    Get
      Return Lista.AutoRefresh
    End Get
    Set(ByVal Value As Boolean)
      Lista.AutoRefresh = Value
    End Set
  End Property

  <Category("Data"), System.ComponentModel.Description("Tabela źródłowa do wypełnienia listy."), Browsable(False)> _
  Public Property ZrodloListy() As Object
    Get
      Return Lista.ZrodloListy
    End Get
    Set(ByVal Value As Object)
      ' Nothing is ignored and the previous source stays. Any other value clears the items and
      ' refills them from the new source.
      If (Value IsNot Nothing) Then
        Lista.ZrodloListy = Value
        Lista.Clear()
        wypelnij()
      End If
    End Set
  End Property
  Private Function ShouldSerializeZrodloListy() As Boolean
    Return ZrodloListy IsNot Nothing
  End Function

  <Browsable(False), Category("Data"), System.ComponentModel.Description("Filtr danych z tabeli " & ChrW(159) & "ród³owej."), System.ComponentModel.DefaultValue("")> _
  Public Property ZrodloListyFiltr() As String
    Get
      Return Lista.ZrodloListyFiltr
    End Get
    Set(ByVal Value As String)
      ' Nothing is ignored. Changing the filter clears the items and refills them.
      If (Value IsNot Nothing) Then
        Lista.ZrodloListyFiltr = Value
        Lista.Clear()
        wypelnij()
      End If
    End Set
  End Property

  <Category("Data"), System.ComponentModel.Description("Tabela źródłowa do wypełnienia listy.")> _
  Public Property ListaMRU() As ListaMRU
    Get
      Return mru
    End Get
    Set(ByVal Value As ListaMRU)
      Me.mru = Value

      ' Setting the MRU list replaces whatever items the list already held.
      Me.Lista.Clear()

      If Not Me.mru Is Nothing Then
        ' Usuwamy elementy z pustymi opisami, to nie mogłoby nastąpić.
        Dim i As Integer
        Dim usuwal As Boolean = False
        ' Walk backwards so that removing an entry does not shift the indices still to be visited.
        ' A row is dropped when it is too short to hold the shown column or when its shown text is
        ' empty.
        For i = Me.mru.Count - 1 To 0 Step -1
          If Me.mru(i).Count <= Me.Lista.ShowColumnIndex OrElse Me.mru(i)(Me.Lista.ShowColumnIndex).ToString = "" Then
            Me.mru.Remove(i)
            usuwal = True
          End If
        Next

        ' Przepisuje pozycje z mru do listy.
        Dim l As System.Collections.ArrayList
        For Each l In Me.mru
          Try
            ' Each MRU row is added on its own. A row that fails is skipped without stopping the
            ' rest.
            Me.Lista.DodajPozycje(l)
          Catch
          End Try
        Next
        ' The store is written back only when at least one row was removed.
        If usuwal Then Me.mru.Save()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Czy zapisywać tę właściwość w formularzu.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ShouldSerializeListaMRU() As Boolean
    Return Me.ListaMRU IsNot Nothing
  End Function

  ''' <summary>
  ''' Zwraca lokalną tabelę kontrolki.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Browsable(False)> _
  Public ReadOnly Property AutoRefreshTable() As System.Data.DataTable
    Get
      Return Lista.AutoRefreshTable
    End Get
  End Property

#End Region

#Region "Dane wyświetlane"


  ''' <summary>
  ''' Ustawianie lub wyciąganie wartości kontrolki.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Value() As Object Implements IWelnonexEditorControl.Value, IWelnonexListControl.Value


    Get
      Return Me.wartosc_cb
    End Get

    Set(ByVal Value As Object)

      ' Wsciekle unikalny przypadek.
      ' Dodajemy wersję ze zwyklym Values.Compare, żeby nie było znnowu, że czegoś nie można bindować.
      ' To powoduje, że nie można mieć w tabeli nullow, ale ja nie mam.
      If Not Object.Equals(wartosc_cb, Value) Then

        ' Lookup order when the value changes: the exact key from the list (normalised by Lista),
        ' then NullValue if that entry exists, otherwise Nothing. A value that is not on the list
        ' never stays stored. Assigning a value equal to the current one does nothing and raises
        ' no event.
        If Lista.Items.ContainsKey(Value) Then
          ' Gdy wartość istnieje na liście, ustaw ją.
          wartosc_cb = Lista.NormalizeValue(Value)

        ElseIf Lista.Items.ContainsKey(null_value) Then
          ' Gdy istnieje null_value, ustaw ją.
          wartosc_cb = null_value

        Else
          wartosc_cb = Nothing

        End If

        ' ValueChanged fires before Text is refreshed. Handlers that read Text at this point still
        ' see the previous description.
        RaiseEvent ValueChanged(Me, New System.EventArgs)

        ' Text the user is typing stays as typed; the key only follows it.
        If Not Lista.Pisanie Then Me.Text = Lista.Text

      End If

    End Set

  End Property

#Region "Właściwości obsługi IWelnonexEditorControl"
  Private Property PokazacNull() As Boolean Implements IWelnonexEditorControl.PokazacNull
    Get
      ' Always True; assignments are ignored.
      Return True
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Jeszcze lepsza wersja Addressof.
  ''' </summary>
  ''' <remarks></remarks>
  Public Overrides Property Text() As String Implements IWelnonexEditorControl.Text
    Get
      ' Reads and writes from another thread are marshalled to the UI thread with Invoke, which
      ' blocks until the UI thread runs them.
      If Me.InvokeRequired Then
        Return CStr(Me.Invoke(Function() MyBase.Text))
      Else
        Return MyBase.Text
      End If
    End Get
    Set(ByVal Value As String)
      If Me.InvokeRequired Then
        Me.Invoke(Sub() MyBase.Text = Value)
      Else
        MyBase.Text = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Zwraca listę wszystkich dostępnych pozycji
  ''' </summary>
  ''' <remarks></remarks>
  <Browsable(False)> _
  Public ReadOnly Property Items() As WelnonexListControl.ItemTable Implements IWelnonexListControl.Items
    Get
      Return Lista.Items
    End Get
  End Property

  ''' <summary>
  ''' Zwraca ilość rzeczywistych pozycji listy.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <Browsable(False)> _
  Public ReadOnly Property Count() As Integer Implements IWelnonexListControl.Count
    Get
      Return Lista.Count
    End Get
  End Property

  <Browsable(False)> _
  Public ReadOnly Property IsEmpty() As Boolean
    Get
      ' True when no value is selected, including when a value not on the list was assigned and no
      ' empty entry exists.
      Return Value Is Nothing
    End Get
  End Property


#End Region

#Region "Metody"

  ''' <summary>
  ''' Czyści zawartość kontrolki.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Clear() Implements IWelnonexListControl.Clear
    Lista.Clear()
  End Sub

  ''' <summary>
  ''' Rozpoczyna wypełnianie listy.
  ''' </summary>
  ''' <remarks></remarks>
  Public Overridable Sub Laduj() Implements IWelnonexListControl.Fill
    wypelnij()
  End Sub

  ''' <summary>
  ''' Tworzy standardowe kolumny.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub CreateStandardColumns() Implements IWelnonexListControl.CreateStandardColumns
    Lista.CreateStandardColumns()
  End Sub
  Public Sub CreateStandardColumns(ByVal _bind_column As System.Data.DataColumn, ByVal _show_column As System.Data.DataColumn) Implements IWelnonexListControl.CreateStandardColumns
    Lista.CreateStandardColumns(_bind_column, _show_column)
  End Sub
  Public Sub CreateStandardColumns(ByVal _bind_column As String, ByVal _show_column As String) Implements IWelnonexListControl.CreateStandardColumns
    Lista.CreateStandardColumns(_bind_column, _show_column)
  End Sub
  Public Sub CreateOneColumn() Implements IWelnonexListControl.CreateOneColumn
    Lista.CreateOneColumn()
  End Sub

  ''' <summary>
  ''' Ustala indeksy kolumn, które będą wyświetlane na liście. Liczone od 0.
  ''' </summary>
  ''' <remarks></remarks>
  Public Overloads Sub SetShowColumns(ByVal _c1 As Integer)
    Lista.SetShowColumns(New Integer() {_c1})
  End Sub
  Public Overloads Sub SetShowColumns(ByVal _c1 As Integer, ByVal _c2 As Integer)
    Lista.SetShowColumns(New Integer() {_c1, _c2})
  End Sub
  Public Overloads Sub SetShowColumns(ByVal _c1 As Integer, ByVal _c2 As Integer, ByVal _c3 As Integer)
    Lista.SetShowColumns(New Integer() {_c1, _c2, _c3})
  End Sub
  Public Overloads Sub SetShowColumns(ByVal _cols As Integer())
    Lista.SetShowColumns(_cols)
  End Sub
  ''' <summary>
  ''' Przeładowuje kontrolkę bez kasowania ustawień jak
  ''' np. Clear() czy CreateColumns().
  ''' </summary>
  ''' <remarks></remarks>
  Public Overridable Sub Przeladuj()
    ' Order matters: the list is cleared and the value reset, then the empty entry is added so it
    ' comes before the loaded items, then Laduj fills the rest.
    Lista.Clear()
    Value = Nothing

    ' Dodaje nullText
    If null_text > "" Then
      ' An empty-entry text requires NullValue to be set; the entry is added with it either way.
      If null_value Is Nothing Then
        BladPrg("Proszê ustaliæ NullValue dla kontrolki [" & Me.Name & "].")
      End If
      Me.DodajPozycje(null_value, null_text)
      Value = null_value
    End If

    Laduj()
  End Sub

  Public Sub UstalZrodlo(ByVal _zrodlo_listy As Object, ByVal _pole_wartosci As System.Data.DataColumn, ByVal _pole_widoczne As System.Data.DataColumn)
    CreateStandardColumns(_pole_wartosci, _pole_widoczne)
    ZrodloListy = _zrodlo_listy
  End Sub
  Public Sub UstalZrodlo(ByVal _zrodlo_listy As Object, ByVal _pole_wartosci As String, ByVal _pole_widoczne As String)
    CreateStandardColumns(_pole_wartosci, _pole_widoczne)
    ZrodloListy = _zrodlo_listy
  End Sub


  ''' <summary>
  ''' Dodaje do listy pozycję z odpowiednimi wartością i tekstem.
  ''' </summary>
  ''' <remarks></remarks>
  Public Overloads Sub DodajPozycje(ByVal _wartosc As Object, ByVal _opis As String)
    Lista.DodajPozycje(_wartosc, _opis)
  End Sub
  ''' <summary>
  ''' Dodaje do listy pozycję gdzie opis jest zamieniany na tekst
  ''' </summary>
  ''' <remarks></remarks>
  Public Overloads Sub DodajPozycje(ByVal _wartosc As Object)
    Lista.DodajPozycje(_wartosc)
  End Sub
  Public Overloads Sub DodajPozycje(ByVal ParamArray _wartosci As Object())
    Lista.DodajPozycje(_wartosci)
  End Sub
  Public Overloads Sub DodajPozycje(ByVal _wartosc As WelnonexComboBoxItem)
    Lista.DodajPozycje(_wartosc)
  End Sub
  ''' <summary>
  ''' Wybiera pierwszą pozycję dostępną dla użytkownika.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub SkoczNaPoczatek()
    Lista.SkoczNaPoczatek()
  End Sub

  Public Sub DodajDoMRU()
    ' Nothing is added when no value is selected or no MRU list is attached.
    If Me.Value Is Nothing Then Exit Sub
    If Me.mru Is Nothing Then Exit Sub
    ' Handlers of AddToMRU may fill Linia themselves. When they do, that line is stored as given.
    Dim mre As New AddToMRUEventArgs(Nothing)
    RaiseEvent AddToMRU(Me, mre)

    Dim opis As String

    If Me.Lista.Items.GetKeyValue(Me.Value) IsNot Nothing Then

      Try
        ' Wypełniamy MRU informacją o wyborze, tylko, gdy to nie robiliśmy.
        If mre.Linia Is Nothing Then
          Dim cbi As Welnonex.WelnonexComboBoxItem = Me.Lista.Items.GetKeyValue(Me.Value)
          ' One string per column of the selected item. For example, an item with columns 5 and
          ' "Warszawa" gives {"5", "Warszawa"}.
          Dim linia(cbi.Count - 1) As String
          Dim i As Integer
          For i = 0 To cbi.Count - 1
            linia(i) = cbi(i).ToString
          Next
          mre.Linia = linia
        End If
      Catch ex As Exception
        opis = ex.Message
        ' Bez linii nie ma czego dopisać do MRU.
        Exit Sub
      End Try

      OnDodajDoMRU(mre.Linia)
      Me.ListaMRU.Add(mre.Linia)

    End If
  End Sub
  Public Sub OnDodajDoMRU(ByVal _zapisy As String())
    If Me.mru Is Nothing Then Exit Sub
    If _zapisy Is Nothing OrElse _zapisy.Length = 0 Then Exit Sub
  End Sub

  Public Function NewComboBoxItem() As WelnonexComboBoxItem
    Return Lista.NewComboBoxItem()
  End Function

  Public Function OpisWgWartosci(ByVal _wartosc As Object) As String Implements IWelnonexListControl.OpisWgWartosci
    Return Lista.OpisWgWartosci(_wartosc)
  End Function

#End Region


#Region "Konstruktory"
  ''' <summary>
  ''' Lista is created first because almost every property delegates to it, including properties set
  ''' by the designer.
  ''' </summary>
  Public Sub New()
    Lista = New WelnonexListControl(Me)
    ' OwnerDrawFixed makes OnDrawItem paint each row through DrawListItem.
    Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
  End Sub

#End Region

#Region "Metody prywatne"
  ''' <summary>
  ''' Do znalezienia przodka.
  ''' </summary>
  ''' <remarks></remarks>
  Private WithEvents pnt As Control

  ''' <summary>
  ''' Szukanie formularza lub zakładki, na której jest kontrolka.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
    ' Parents are only tracked at run time.
    If Me.DesignMode Then Exit Sub
    szukaj_form()
  End Sub

  Private Sub pnt_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnt.ParentChanged
    If Me.DesignMode Then Exit Sub
    szukaj_form()
  End Sub
  Private Sub tp_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tp.ParentChanged
    ' The tab page can be placed in a TabControl after the control was found, so tc is refreshed
    ' here.
    If Me.tp.Parent IsNot Nothing Then
      Me.tc = Me.tp.Parent
    End If
  End Sub

  ''' <summary>
  ''' While the control is not yet on a form, it keeps its nearest parent in pnt and listens to that
  ''' parent's ParentChanged. Each time the chain grows, it climbs to the top, noting any TabPage
  ''' and its TabControl. Once FindForm succeeds, fm is set and the form's events are hooked through
  ''' WithEvents.
  ''' </summary>
  Private Sub szukaj_form()
    If (Me.FindForm) IsNot Nothing Then
      fm = Me.FindForm
    Else
      If Me.pnt Is Nothing Then
        Me.pnt = Me.Parent
        If TypeOf Me.pnt Is TabPage Then
          Me.tp = Me.pnt
          Me.tc = Me.tp.Parent
        End If
      Else
        If Me.pnt.Parent IsNot Nothing Then
          Do
            Me.pnt = Me.pnt.Parent
            If TypeOf Me.pnt Is TabPage Then
              Me.tp = Me.pnt
              Me.tc = Me.tp.Parent
            End If
          Loop While Me.pnt.Parent IsNot Nothing
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Zdarzenie wyzwalane przez kontrolkę obsługującą, gdy obsługiwany formularz się załaduje.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overridable Sub OnFormLoad()
    RaiseEvent FormLoad(Me, New System.EventArgs)
  End Sub


  ''' <summary>
  ''' Zdarzenie wyzwalane przez kontrolkę obsługującą, gdy obsługiwany formularz zostanie uaktywniony.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overridable Sub OnFormActivated()
    Me.focusy()
    RaiseEvent FormActivated(Me, New System.EventArgs)
  End Sub

  ''' <summary>
  ''' Zdarzenie wyzwalane przez kontrolkę obsługującą, gdy obsługiwany formularz zostanie tematem focusa.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overridable Sub OnFormEnter()
    Me.focusy()
    RaiseEvent FormEnter(Me, New System.EventArgs)
  End Sub

  ''' <summary>
  ''' Ustawia fokus na odpowiednich kontrolkach.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub focusy()
    ' Nothing happens when no control is found. Otherwise focus passes through this control before
    ' returning to the control found.
    Dim ctrl As Control = ZnajdzAktywnaKontrolke(fm)
    If ctrl Is Nothing Then Exit Sub
    Me.Focus()
    ctrl.Focus()
  End Sub

  Private Overloads Sub fm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles fm.Load
    OnFormLoad()
  End Sub

  Private Overloads Sub fm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles fm.Activated
    ' VB keeps a Static local in an instance method separately for each instance. Only the first
    ' Activated of the form refocuses and raises FormActivated.
    Static first_run As Boolean = False
    If Not first_run Then
      OnFormActivated()
      first_run = True
    End If
  End Sub

  Private Overloads Sub fm_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles fm.Enter
    OnFormEnter()
  End Sub

  Private Sub tc_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tc.SelectedIndexChanged
    ' Selecting the tab page that holds this control is treated like the form gaining focus.
    If Me.tc.SelectedTab Is Me.tp Then OnFormEnter()
  End Sub

  Private Sub Lista_ColumnsChanged(ByVal sender As Object, ByVal e As Welnonex.WelnonexListControl.ColumnsChangedEventArgs) Handles Lista.ColumnsChanged

    ' The drop-down width only ever grows. It fits the total column width and is never narrower
    ' than the control.
    If Me.DropDownWidth < e.SummaryWidth Then Me.DropDownWidth = e.SummaryWidth
    WelnonexComboBox_SizeChanged(Me, Nothing)

  End Sub

  Private Sub WelnonexComboBox_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
    If Me.DropDownWidth < Me.Width Then Me.DropDownWidth = Me.Width

  End Sub

  ''' <summary>
  ''' Malowanie listy.
  ''' </summary>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)

    WelnonexListBox.DrawListItem(e, Lista)

  End Sub

  Private Sub WelnonexComboBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    Select Case e.KeyCode
      ' Validating may not fire when the field is empty, so Enter runs it directly.
      Case Windows.Forms.Keys.Enter ' Validating może nie następować, gdy pole jest puste.
        WelnonexComboBox_Validating(Me, New CancelEventArgs)
        ' Marking the key handled stops the beep.
        e.Handled = True ' Żeby nie było pipania.
        If Me.enter_to_tab Then
          ' The arguments mean forward, tab stops only, nested containers, and wrapping past the
          ' last control.
          Me.Parent.SelectNextControl(Me, True, True, True, True)
        End If
    End Select
    ' Any key press clears the flag, so a later click no longer opens the list.
    po_wejsciu = False
  End Sub
  Private po_wejsciu As Boolean = False
  Private Sub WelnonexComboBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter
    po_wejsciu = True
  End Sub

  Private Sub WelnonexComboBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    ' Only the first mouse press after entering the control opens the list. Later presses, or a
    ' key press first, leave it closed.
    If po_wejsciu Then Me.DroppedDown = True
    po_wejsciu = False
  End Sub

  Private Sub WelnonexComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SelectedIndexChanged
    ' SelectedRowChanged is raised on every SelectedIndexChanged of the base ComboBox.
    RaiseEvent SelectedRowChanged(Me, New System.EventArgs)
  End Sub

  ''' <summary>
  ''' Wymuszenie wartości.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub WelnonexComboBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
    Dim str As String
    Dim opis As String
    Select Case styl_tekstu
      Case Styl.Edytowalny
        ' Nic nie trzeba robić :-)
      Case Styl.TylkoLista
        Me.Value = wartosc_cb
      Case Styl.TylkoListaZModyfikacjaTekstu
        str = Me.Text
        opis = Lista.OpisWgWartosci(wartosc_cb)

        If opis <> str Then
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Dodanie wpisu do listy MRU przy zatwierdzeniu wyboru.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub WelnonexComboBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Validated
    ' Each successful validation records the current value in the MRU list.
    DodajDoMRU()
  End Sub

  ''' <summary>
  ''' Wypełnienie listy, z podanego żródła.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub wypelnij()
    ' The designer never fills the list.
    If Me.DesignMode Then Exit Sub
    Lista.Fill()
    If Me.wartosc_cb IsNot Nothing Then
      Value = wartosc_cb
    End If
  End Sub

#End Region

End Class
