' Wraps an inner combo control, CBox, in a user control that forwards most data, appearance and
' loading members to it and re-raises its events. A click on bt can also open a modal form of the
' type held in FormKatalog. That form is built with the containing form, the current Value and
' then the ParametryForm items as constructor arguments. Handlers can take part at three points:
' they may supply their own form in BeforeFormCreate, see the form in BeforeFormClick before it is
' shown, and read it in AfterFormClick once it closes with OK or Yes.
Imports System.Data
Imports System.ComponentModel

<DefaultEvent("SelectedIndexChanged")> Partial Public Class WelnonexComboFormBoxNew
  Inherits System.Windows.Forms.UserControl

  ''' <summary>
  ''' Type converter that shows a DataColumn by its ColumnName, or "(none)" when the value is
  ''' Nothing.
  ''' </summary>
  Public Class DataColumnNameConverter
    Inherits TypeConverter

    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
      If sourceType Is GetType(String) Then
        Return True
      End If
      Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destType As Type) As Boolean
      If destType Is GetType(String) Then
        Return True
      End If
      Return MyBase.CanConvertTo(context, destType)
    End Function

    ' This function overrides the ConvertFrom method of TypeConverter. 
    Public Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
      Return MyBase.ConvertFrom(context, culture, value)
    End Function

    ' This function overrides the ConvertTo method of TypeConverter.
    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
      If destinationType Is GetType(String) Then
        If value Is Nothing Then
          Return "(none)"
        End If
        ' Any value that reaches this line must be a DataColumn, or the CType cast throws an
        ' InvalidCastException.
        Return CType(value, DataColumn).ColumnName
      End If
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ' This function indicates that this object does not support properties.
    Public Overloads Overrides Function GetPropertiesSupported(ByVal context As ITypeDescriptorContext) As Boolean
      ' Returning False stops a property grid from expanding the column into sub-properties.
      Return False
    End Function

  End Class ' DataColumnNameConverter 

  ''' <summary>
  ''' A handler of BeforeFormCreate may set Form on the instance it receives to supply its own form.
  ''' If it stays Nothing, the form is built from FormKatalog instead.
  ''' </summary>
  Public Class FormClickEventArgs
    Inherits EventArgs
    Public Form As Form
    Public Sub New()
    End Sub
    Public Sub New(ByVal _form As Form)
      Form = _form
    End Sub
  End Class

  ''' <summary>
  ''' In a bt click these fire in order: BeforeFormCreate, then BeforeFormClick, then
  ''' AfterFormClick.
  ''' </summary>
  Public Event BeforeFormCreate(ByVal sender As Object, ByVal e As FormClickEventArgs)
  Public Event BeforeFormClick(ByVal sender As Object, ByVal e As FormClickEventArgs)
  Public Event AfterFormClick(ByVal sender As Object, ByVal e As FormClickEventArgs)

  Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

  ''' <summary>
  ''' Raised both by the Value setter and by every selection change in CBox.
  ''' </summary>
  Public Event ValueChanged As EventHandler
  Public Event FormLoad As EventHandler

  Private WithEvents bind As Binding

  Private typ_formularza As System.Type

  Private styl_tekstu As WelnonexComboBox.Styl


  ''' <summary>
  ''' Extra constructor arguments for the FormKatalog form. They are passed after the parent form
  ''' and the current value.
  ''' </summary>
  Private param() As Object

  <Category("Data")> Public ReadOnly Property Columns() As ListColumnHeaderCollection
    Get
      Return CBox.Columns()
    End Get
  End Property

  <Category("Data")> Public Property BoundColumn() As WelnonexColumnHeader
    Get
      Return CBox.BoundColumn()
    End Get
    Set(ByVal Value As WelnonexColumnHeader)
      CBox.BoundColumn = Value
    End Set
  End Property

  <Category("Behavior"), DefaultValue(False)> Public Property AutoDropDown() As Boolean
    Get
      Return CBox.AutoDropDown
    End Get
    Set(ByVal Value As Boolean)
      CBox.AutoDropDown = Value
    End Set
  End Property

  <Category("Behavior")> Public Property StylTekstu() As WelnonexComboBox.Styl
    Get
      Return styl_tekstu
    End Get
    Set(ByVal Value As WelnonexComboBox.Styl)
      styl_tekstu = Value
      Select Case styl_tekstu
        Case WelnonexComboBox.Styl.Edytowalny
          CBox.DropDownStyle = ComboBoxStyle.DropDown
        Case WelnonexComboBox.Styl.TylkoLista
          CBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' TylkoListaZModyfikacjaTekstu uses the same editor style as Edytowalny. Only StylTekstu
        ' keeps the two apart. Values not listed leave DropDownStyle as it was.
        Case WelnonexComboBox.Styl.TylkoListaZModyfikacjaTekstu
          CBox.DropDownStyle = ComboBoxStyle.DropDown
      End Select
    End Set
  End Property

  <Category("Appearance")> Public Property BackColor() As System.Drawing.Color
    Get
      Return CBox.BackColor
    End Get
    Set(ByVal Value As System.Drawing.Color)
      CBox.BackColor = Value
    End Set
  End Property

  <Category("Appearance")> Public Property ButtonBackColor() As System.Drawing.Color
    Get
      Return bt.BackColor
    End Get
    Set(ByVal Value As System.Drawing.Color)
      bt.BackColor = Value
    End Set
  End Property

  <Category("Appearance")> Public Overloads Property Font() As System.Drawing.Font
    Get
      Return CBox.Font()
    End Get
    Set(ByVal Value As System.Drawing.Font)
      CBox.Font = Value
    End Set
  End Property

  <Category("Data"), DefaultValue(False)> Public Property AutoRefresh() As Boolean
    Get
      Return CBox.AutoRefresh()
    End Get
    Set(ByVal Value As Boolean)
      CBox.AutoRefresh() = Value
    End Set
  End Property

  <Category("Data"), TypeConverter("System.Windows.Forms.Design.DataSourceConverter, System.Design, Version=1.0.3300.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> _
    Public Property ZrodloListy() As Object
    Get
      Return CBox.ZrodloListy()
    End Get
    Set(ByVal Value As Object)
      CBox.ZrodloListy = Value
    End Set
  End Property

  <Browsable(False), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), Bindable(True)> Public Property Value() As Object
    Get
      Return CBox.Value()
    End Get
    Set(ByVal Value As Object)
      ' The assignment and the event happen only on a real change, judged by Object.Equals.
      ' Setting 5 when Value is already 5 does nothing, and Nothing to Nothing is also no change.
      ' The event's EventArgs is Nothing here.
      If Not System.Object.Equals(CBox.Value(), Value) Then
        CBox.Value = Value
        RaiseEvent ValueChanged(Me, Nothing)
      End If

    End Set
  End Property

  <Browsable(False)> Public Overrides Property Text() As String
    Get
      Return CBox.Text
    End Get
    Set(ByVal Value As String)
      CBox.Text = Value
    End Set
  End Property

  <Browsable(False), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property SelectedValue() As Object
    Get
      Return CBox.SelectedValue
    End Get
    Set(ByVal Value As Object)
      CBox.SelectedValue = Value
    End Set
  End Property

  <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), Browsable(False)> Public Property ListaMRU() As ListaMRU
    Get
      Return CBox.ListaMRU
    End Get
    Set(ByVal Value As ListaMRU)
      CBox.ListaMRU = Value
    End Set
  End Property


  <Browsable(False)> Public Property FormKatalog() As System.Type
    Get
      Return typ_formularza
    End Get
    Set(ByVal Value As System.Type)
      typ_formularza = Value
    End Set
  End Property

  <Browsable(False)> Public Property ParametryForm() As Object()
    Get
      Return param
    End Get
    Set(ByVal Value As Object())
      param = Value
    End Set
  End Property

  Public ReadOnly Property AutoRefreshTable() As DataTable
    Get
      Return CBox.AutoRefreshTable
    End Get
  End Property

  ''' <summary>
  ''' Designer ShouldSerialize convention: the property is written to designer code only when it is
  ''' not Nothing.
  ''' </summary>
  Private Function ShouldSerializeFormKatalog() As Boolean
    Return Not (Me.typ_formularza Is Nothing)
  End Function

  Private Function ShouldSerializeParametryForm() As Boolean
    Return Not (Me.param Is Nothing)
  End Function


  Private Function ShouldSerializeZrodloListy() As Boolean
    Return Not (Me.ZrodloListy Is Nothing)
  End Function

  Public Sub CreateStandardColumns()
    CBox.CreateStandardColumns()
  End Sub

  Public Sub CreateStandardColumns(ByVal _bind_column As DataColumn, ByVal _show_column As DataColumn)
    CBox.CreateStandardColumns(_bind_column, _show_column)
  End Sub

  ''' <summary>
  ''' _col_danych is an index into Columns and becomes the bound column. The remaining indexes
  ''' choose which columns are shown.
  ''' </summary>
  Public Sub SetColumns(ByVal _col_danych As Integer, ByVal ParamArray _col_widoczne() As Integer)
    CBox.BoundColumn = CBox.Columns(_col_danych)
    CBox.SetShowColumns(_col_widoczne)
  End Sub

  Public Sub SetShowColumns(ByVal ParamArray _col_widoczne As Integer())
    CBox.SetShowColumns(_col_widoczne)
  End Sub

  Public Overridable Sub Laduj()
    ' When ZennoMex.IsNull reports the source as null, nothing happens and the current items stay.
    ' Otherwise the items are cleared before CBox.Laduj runs.
    If Not (ZennoMex.IsNull(CBox.ZrodloListy)) Then
      Clear()
      CBox.Laduj()
    End If
  End Sub


  Public Sub Clear()
    CBox.Clear()
  End Sub

  Public Sub Przeladuj()
    CBox.Przeladuj()
  End Sub

  Public Sub DodajPozycje(ByVal _wartosc As Object, ByVal _opis As String)
    CBox.DodajPozycje(_wartosc, _opis)
  End Sub

  Public Sub DodajPozycje(ByVal _wartosci As Object())
    CBox.DodajPozycje(_wartosci)
  End Sub

  Public Sub DodajDoMRU()
    CBox.DodajDoMRU()
  End Sub

  ''' <summary>
  ''' Runs whenever CBox raises FormLoad. Loading comes first, so FormLoad handlers see the list
  ''' already filled. An override that does not call the base skips both steps.
  ''' </summary>
  Protected Overridable Sub OnFormLoad()
    Laduj()
    RaiseEvent FormLoad(Me, New System.EventArgs)
  End Sub

  Private Sub CBox_FormLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBox.FormLoad
    OnFormLoad()
  End Sub

  Private Sub bt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bt.Click
    If Not (typ_formularza Is Nothing) Then
      ' fc_e is created with Form set to Nothing. Later, at the Dispose check, it tells whether a
      ' handler supplied the form.
      Dim fc_e As FormClickEventArgs = New FormClickEventArgs
      RaiseEvent BeforeFormCreate(Me, fc_e)
      Dim form As Form = fc_e.Form
      Dim i As Integer
      If form Is Nothing Then
        Dim lista() As Object
        ' Two slots are reserved for the parent form and the value. With param Nothing, ReDim
        ' lista(1) gives 2 elements and the loop runs from 0 to -1, so it copies nothing. With 3
        ' params, ReDim lista(4) gives 5 elements and the loop copies param(0..2) into
        ' lista(2..4).
        If param Is Nothing Then
          ReDim lista(1)
        Else
          ReDim lista(param.Length + 1)
        End If
        ' ParentForm is Nothing when the control sits on no form, and it is passed on as Nothing.
        lista(0) = Me.ParentForm()
        lista(1) = CBox.Value()
        For i = 0 To lista.Length - 3
          lista(i + 2) = param(i)
        Next
        ' Activator.CreateInstance picks the FormKatalog constructor whose parameters match this
        ' argument list, and throws if none matches.
        form = CType(Activator.CreateInstance(typ_formularza, lista), Form)
      Else
        ' A form supplied by a handler keeps any owner it already has. Otherwise it gets the form
        ' that contains this control.
        If form.Owner() Is Nothing Then
          form.Owner = FindForm()
        End If
      End If


      RaiseEvent BeforeFormClick(Me, New FormClickEventArgs(form))
      ' ShowDialog blocks until the form closes, so the following steps run after the user has
      ' finished with it.
      Dim res As Windows.Forms.DialogResult = form.ShowDialog()

      ' Only OK or Yes raise AfterFormClick. Cancel, No and any other result end without an event.
      If res = System.Windows.Forms.DialogResult.OK Or res = System.Windows.Forms.DialogResult.Yes Then
        RaiseEvent AfterFormClick(Me, New FormClickEventArgs(form))
      End If
      ' A form created here from FormKatalog is released once the handlers have read it.
      If fc_e.Form Is Nothing Then form.Dispose()

    Else
      ' Without FormKatalog the click goes straight to AfterFormClick, and handlers must accept a
      ' Form of Nothing.
      RaiseEvent AfterFormClick(Me, New FormClickEventArgs(Nothing))

    End If

  End Sub

  Private Sub WelnonexComboFormBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize


  End Sub

  ''' <summary>
  ''' Every CBox selection change raises ValueChanged here, without the equality check that the
  ''' Value setter uses.
  ''' </summary>
  Private Sub cb_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBox.SelectedIndexChanged
    RaiseEvent ValueChanged(Me, New System.EventArgs)

    'dlaczego tego nie bylo :/
    RaiseEvent SelectedIndexChanged(Me, New System.EventArgs)
  End Sub

  Public Sub New()
    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    bt.Text = Chr(188)
    ' Setting TabStop to False makes the Tab key skip bt, so keyboard focus moves only through the
    ' combo part.
    bt.TabStop = False

    ' Add any initialization after the InitializeComponent() call.
  End Sub

End Class
