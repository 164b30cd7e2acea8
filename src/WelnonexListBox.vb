' Owner-drawn, multi-column list box that hands its data, columns and lookups to a
' WelnonexListControl created with it, and exposes that control's members as its own. The shared
' DrawListItem paints each row column by column from such a control. Setting ZrodloListy or
' ZrodloListyFiltr refills the list once ShowColumns is set. Selection changes update Value and
' raise SelectedRowChanged, while a click or Enter raises Validated. A column change can resize
' the box to the columns' total width.
Imports System.ComponentModel

Public Class WelnonexListBox
   Inherits ListBox
   Implements IWelnonexListControl, IWelnonexEditorControl

   ''' <summary>
   ''' Columns are laid out left to right from x = 0. Each drawn column gets its Width minus one
   ''' pixel for a separator, and the last column stretches to the end of the row. Example: row
   ''' width 200 and column widths 50, 80, 100 give rectangles at x 0 (49 wide), 50 (79 wide) and
   ''' 130 (70 wide), with lines drawn at x 50 and 130.
   ''' </summary>
   Public Shared Sub DrawListItem(ByVal _e As DrawItemEventArgs, ByVal _lista As WelnonexListControl)
      _e.DrawBackground()
      ' Index is negative when there is no item to draw, so only the background is painted.
      If _e.Index < 0 Then Exit Sub
      Dim x As Integer = 0
      Dim col_idx As Integer = 0
      ' Indexes past the list control's row count are skipped, so only rows held by that control
      ' are painted.
      If _e.Index >= _lista.Count Then Exit Sub
      Dim row As WelnonexComboBoxItem = _lista.Item(_e.Index)
      For Each co As WelnonexColumnHeader In _lista.Columns
         Dim last As Boolean = (col_idx >= _lista.ColumnCount - 1)
         ' Zero-width columns are not drawn and take no space, but col_idx still advances so that
         ' row values stay matched to their columns.
         If co.Width > 0 Then
            Dim rect As New RectangleF(x, _e.Bounds.Y, _e.Bounds.Width, _e.Bounds.Height)
            rect.Width = co.Width - 1
            If last Then rect.Width = _e.Bounds.Width - x Else rect.Width = co.Width - 1
            Dim txt As String
            Dim val As Object
            ' A Nothing value makes GetType throw; the cell then shows empty, and with val cleared
            ' no format is applied.
            Try
               val = row(col_idx)
               If val.GetType() Is GetType(Date) Then
                  txt = CType(val, Date).ToShortDateString
               Else
                  txt = val.ToString
               End If
            Catch
               val = Nothing
               txt = ""
            End Try

            If co.Format > "" AndAlso val IsNot Nothing Then
               ' Types are matched by short name. The seven numeric types listed get the number
               ' format; everything else, dates included, gets the text format.
               Select Case val.GetType.Name
                  Case GetType(Byte).Name, _
                       GetType(Short).Name, _
                       GetType(Integer).Name, _
                       GetType(Long).Name, _
                       GetType(Single).Name, _
                       GetType(Double).Name, _
                       GetType(Decimal).Name
                     txt = Maskownica.DodajFormat(txt, TypyWartosci.Liczba, co.Format)
                  Case Else
                     txt = Maskownica.DodajFormat(txt, TypyWartosci.Tekst, co.Format)
               End Select
            End If

            If co.TextAlign = HorizontalAlignment.Right Then
               ' Right-aligned text that is too wide loses characters from the left until it fits,
               ' which keeps the end of a number visible. The rectangle is then shifted so the
               ' text ends at the column's right edge.
               Do While _e.Graphics.MeasureString(txt, _e.Font).Width > rect.Width
                  If txt = "" Then Exit Do
                  txt = txt.Substring(1)
               Loop
               Dim v_width As Single = _e.Graphics.MeasureString(txt, _e.Font).Width
               rect.Location = New PointF(rect.X + rect.Width - v_width, rect.Y)
            End If

            Using pedzel As New SolidBrush(_e.ForeColor)
               _e.Graphics.DrawString(txt, _e.Font, pedzel, rect)
            End Using
            x += co.Width
            If Not last Then
               _e.Graphics.DrawLine(Pens.Black, x, _e.Bounds.Y, x, _e.Bounds.Bottom)
            End If
         End If
         col_idx += 1
      Next
   End Sub

   '/////////////////////////////// obiektowo¶æ ///////////////////////////////
   Friend WithEvents lista As WelnonexListControl
   ''' <summary>
   ''' When True, each column change sets the box width to the columns' total width.
   ''' </summary>
   Private auto_szerokosc As Boolean = True

   Public Sub New()
      MyBase.New()
      lista = New WelnonexListControl(Me)
   End Sub

   <Category("Data"), Description("Automatyczne aktualizowanie listy.")> _
   Public Property AutoRefresh() As Boolean
      Get
         Return lista.AutoRefresh
      End Get
      Set(ByVal Value As Boolean)
         lista.AutoRefresh = Value
      End Set
   End Property

   <Category("Layout"), Description("Automatyczne ustalanie szeroko" & ChrW(&H9C) & "ci na podstawie listy kolumn."), DefaultValue(True)> _
   Public Property AutoSzerokosc() As Boolean
      Get
         Return auto_szerokosc
      End Get
      Set(ByVal Value As Boolean)
         auto_szerokosc = Value
      End Set
   End Property

   <Description("Kolumny listy."), Category("Data")> _
   Public ReadOnly Property Columns() As ListColumnHeaderCollection
      Get
         Return lista.Columns
      End Get
   End Property

   <Category("Data"), Description("Tabela " & ChrW(&H9F) & "ród³owa do wype³nienia listy.")> _
   Public Property ZrodloListy() As Object
      Get
         Return lista.ZrodloListy
      End Get
      Set(ByVal Value As Object)
         ' Nothing is ignored and the previous source is kept; any other value causes a refill.
         If Value Is Nothing Then Exit Property
         lista.ZrodloListy = Value

         wypelnij()
      End Set
   End Property

   <Description("Filtr danych z tabeli " & ChrW(&H9F) & "ród³owej."), Category("Data")> _
   Public Property ZrodloListyFiltr() As String
      Get
         Return lista.ZrodloListyFiltr
      End Get
      Set(ByVal Value As String)
         If Value Is Nothing Then Exit Property
         lista.ZrodloListyFiltr = Value

         wypelnij()
      End Set
   End Property

   Public Property ShowColumns() As WelnonexColumnHeader()
      Get
         Return lista.ShowColumns
      End Get
      Set(ByVal Value() As WelnonexColumnHeader)
         lista.ShowColumns = Value
      End Set
   End Property
   Public Property BoundColumn() As WelnonexColumnHeader
      Get
         Return lista.BoundColumn
      End Get
      Set(ByVal Value As WelnonexColumnHeader)
         lista.BoundColumn = Value
      End Set
   End Property

   Private wartosc_cb As Object
   Public Property Value() As Object Implements IWelnonexListControl.Value, IWelnonexEditorControl.Value
      Get
         Return Me.wartosc_cb
      End Get
      Set(ByVal Value As Object)
         ' An equal value does not raise ValueChanged, so assigning the current value again is
         ' silent.
         If Not Object.Equals(wartosc_cb, Value) Then
            wartosc_cb = Value
            RaiseEvent ValueChanged(Me, New EventArgs)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Reachable only through IWelnonexEditorControl; it always reports True and discards
   ''' assignments.
   ''' </summary>
   Private Property PokazacNull() As Boolean Implements IWelnonexEditorControl.PokazacNull
      Get
         Return True
      End Get
      Set(ByVal Value As Boolean)
      End Set
   End Property

   Public Overrides Property Text() As String Implements IWelnonexEditorControl.Text
      Get
         Return MyBase.Text
      End Get
      Set(ByVal Value As String)
         ' The setter only turns the text into a value through the list control's lookup and
         ' assigns Value; MyBase.Text itself is not assigned here.
         If MyBase.Text <> Value Then
            Me.Value = Me.lista.WartoscWgOpisu(Value)
         End If
      End Set
   End Property

   Public Event ValueChanged As EventHandler Implements IWelnonexListControl.ValueChanged
   Public Event SelectedRowChanged As EventHandler Implements IWelnonexListControl.SelectedRowChanged

   Public Function OpisWgWartosci(ByVal _wartosc As Object) As String Implements IWelnonexListControl.OpisWgWartosci
      Return lista.OpisWgWartosci(_wartosc)
   End Function

   Public Sub CreateOneColumn() Implements IWelnonexListControl.CreateOneColumn
      lista.CreateOneColumn()
   End Sub
   Public Sub CreateStandardColumns() Implements IWelnonexListControl.CreateStandardColumns
      lista.CreateStandardColumns()
   End Sub
   Public Sub CreateStandardColumns(ByVal _bound_column As System.Data.DataColumn, ByVal _show_column As System.Data.DataColumn) Implements IWelnonexListControl.CreateStandardColumns
      lista.CreateStandardColumns(_bound_column, _show_column)
   End Sub
   Public Sub CreateStandardColumns(ByVal _bound_column As String, ByVal _show_column As String) Implements IWelnonexListControl.CreateStandardColumns
      lista.CreateStandardColumns(_bound_column, _show_column)
   End Sub

   Public ReadOnly Property Count() As Integer Implements IWelnonexListControl.Count
      Get
         Return lista.Count
      End Get
   End Property
   ''' <summary>
   ''' Pozycje listy jako IWelnonexListControl.Items; Items zostaje kolekcją ListBox.
   ''' </summary>
   Private ReadOnly Property Pozycje() As WelnonexListControl.ItemTable Implements IWelnonexListControl.Items
      Get
         Return lista.Items
      End Get
   End Property
   Public Sub SetColumns(ByVal _bound_column_idx As Integer, ByVal ParamArray _show_column_idxs() As Integer)
      lista.SetColumns(_bound_column_idx, _show_column_idxs)
   End Sub
   Public Sub SetShowColumns(ByVal ParamArray _show_column_idxs() As Integer)
      lista.SetShowColumns(_show_column_idxs)
   End Sub

   Public Sub DodajPozycje(ByVal _wartosc As Object, ByVal _opis As String)
      lista.DodajPozycje(_wartosc, _opis)
   End Sub

   Public Sub Laduj() Implements IWelnonexListControl.Fill
      lista.Fill()
   End Sub
   ''' <summary>
   ''' Unlike Laduj, which calls the list control's Fill, this calls its Refresh.
   ''' </summary>
   Public Sub Przeladuj()
      lista.Refresh()
   End Sub

   Public Sub Clear() Implements IWelnonexListControl.Clear
      lista.Clear()
   End Sub

   Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
      DrawListItem(e, lista)
   End Sub

   ''' <summary>
   ''' A mouse click sets this flag so that the next selection change raises Validated once. The
   ''' flag is cleared after that, or by any key release.
   ''' </summary>
   Private byl_click As Boolean = False
   Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
      byl_click = True
   End Sub
   Protected Overrides Sub OnSelectedIndexChanged(ByVal e As System.EventArgs)
      MyBase.OnSelectedIndexChanged(e)

      If byl_click Then
         MyBase.OnValidated(New EventArgs)
         byl_click = False
      End If
   End Sub
   Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
      byl_click = False
      ' Enter with at least one selected item confirms the choice by raising Validated.
      If e.KeyCode = Keys.Enter And SelectedItems.Count > 0 Then
         MyBase.OnValidated(New EventArgs)
      End If
   End Sub

   Public Property EnumToLong() As Boolean
      Get
         Return Me.lista.EnumToLong
      End Get
      Set(ByVal Value As Boolean)
         Me.lista.EnumToLong = Value
      End Set
   End Property

   ''' <summary>
   ''' Resize notifications from the list control are passed on as a resize of this box.
   ''' </summary>
   Private Sub lista_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles lista.Resize
      MyBase.OnResize(New EventArgs)
   End Sub

   ''' <summary>
   ''' Value is set through its field, so ValueChanged is not raised here. The change is reported by
   ''' SelectedRowChanged instead, with Value holding the first selected ListBox item, or Nothing
   ''' when none is selected.
   ''' </summary>
   Private Sub WelnonexListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SelectedIndexChanged
      If SelectedItems.Count = 0 Then
         Me.wartosc_cb = Nothing
      Else
         Me.wartosc_cb = SelectedItems(0)
      End If
      RaiseEvent SelectedRowChanged(Me, New EventArgs)
   End Sub

   Private Sub lista_ColumnsChanged(ByVal sender As Object, ByVal e As WelnonexListControl.ColumnsChangedEventArgs) Handles lista.ColumnsChanged
      If Not auto_szerokosc Then Exit Sub

      Me.Width = e.SummaryWidth
   End Sub

   ''' <summary>
   ''' Refills are skipped in the designer and until ShowColumns has at least one column, so setting
   ''' the source before the columns does not fill the list.
   ''' </summary>
   Private Sub wypelnij()
      If Me.DesignMode Then Exit Sub

      If Me.ShowColumns Is Nothing OrElse Me.ShowColumns.Length = 0 Then Exit Sub
      Me.lista.Fill()
   End Sub

End Class
