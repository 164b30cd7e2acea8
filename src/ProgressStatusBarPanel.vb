' Draws a status bar panel as a progress bar. Setting Min, Max, Value, BackColor or ForeColor
' calls repaint, which stores the parent status bar in sb, invalidates it and pumps pending
' messages. The parent then raises DrawItem, and sb_DrawItem picks colors from where Value falls
' relative to Min and Max and fills a width proportional to progress. EndInit also captures the
' parent, so a panel set up by designer code is drawn before any value changes.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Public Class ProgressStatusBarPanel
  Inherits StatusBarPanel
  Implements ISupportInitialize

#Region "Fields"
  ''' <summary>
  ''' DrawItem is handled only once this is assigned, in EndInit or repaint; until then the panel is
  ''' not drawn by this class.
  ''' </summary>
  Private WithEvents sb As StatusBar

  'Fields
  Private min_ As Double
  Private max_ As Double
  Private value_ As Double

  Private less_than_min_color As Color
  Private min_color As Color
  Private min_to_max_color As Color

  Private max_color As Color
  Private greater_than_max_color As Color
  Private back_color As Color = SystemColors.Control
  Private fore_color As Color = Color.Blue

#End Region

  'Constructor
  Public Sub New()
    ' Goes through the shadowing Style setter, which forces OwnerDraw on the base panel so the
    ' status bar raises DrawItem for it.
    Me.Style = StatusBarPanelStyle.OwnerDraw
    min_ = 0
    max_ = 0
    value_ = 0
  End Sub

  'Style property
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
  Public Overloads Property Style() As StatusBarPanelStyle
    Get
      ' The getter always reports OwnerDraw and the setter ignores the value passed in, so the
      ' style cannot be changed.
      Return StatusBarPanelStyle.OwnerDraw
    End Get
    Set(ByVal Value As StatusBarPanelStyle)
      MyBase.Style = StatusBarPanelStyle.OwnerDraw
    End Set
  End Property

  'Value properties
  <DefaultValue(0)> _
  Public Property Min() As Double
    Get
      Return min_
    End Get
    Set(ByVal Value As Double)
      min_ = Value
      repaint()
    End Set
  End Property

  <DefaultValue(0)> _
  Public Property Max() As Double
    Get
      Return max_
    End Get
    Set(ByVal Value As Double)
      ' Setting Max also zeroes Min and Value, so set Max first: setting Min = 5 and then Max = 10
      ' leaves Min at 0.
      min_ = 0
      max_ = Value
      value_ = 0
      repaint()
    End Set
  End Property

  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
  Public Property Value() As Double
    Get
      Return value_
    End Get
    Set(ByVal Value As Double)
      ' Value is not clamped, and values outside Min..Max select the less-than-min or
      ' greater-than-max colors when drawn.
      value_ = Value
      repaint()
    End Set
  End Property

  'Color properties for when the Max and Min values are different
  <Category("Appearance")> _
  Public Property LessThanMinColor() As Color
    Get
      Return less_than_min_color
    End Get
    Set(Value As Color)
      ' The state color setters do not repaint, so a new color shows at the next redraw.
      less_than_min_color = Value
    End Set
  End Property

  ''' <summary>
  ''' The designer writes each state color only when it is set, and an empty state color falls back
  ''' to the panel colors when drawing.
  ''' </summary>
  Private Function ShouldSerializeLessThanMinColor() As Boolean
    Return Not less_than_min_color.IsEmpty
  End Function

  <Category("Appearance")> _
  Public Property MinColor() As Color
    Get
      Return min_color
    End Get
    Set(Value As Color)
      min_color = Value
    End Set
  End Property

  Private Function ShouldSerializeMinColor() As Boolean
    Return Not min_color.IsEmpty
  End Function

  <Category("Appearance")> _
  Public Property MinToMaxColor() As Color
    Get
      Return min_to_max_color
    End Get
    Set(Value As Color)
      min_to_max_color = Value
    End Set
  End Property

  Private Function ShouldSerializeMinToMaxColor() As Boolean
    Return Not min_to_max_color.IsEmpty
  End Function

  <Category("Appearance")> _
  Public Property MaxColor() As Color
    Get
      Return max_color
    End Get
    Set(Value As Color)
      max_color = Value
    End Set
  End Property

  Private Function ShouldSerializeMaxColor() As Boolean
    Return Not max_color.IsEmpty
  End Function

  <Category("Appearance")> _
  Public Property GreaterThanMaxColor() As Color
    Get
      Return greater_than_max_color
    End Get
    Set(Value As Color)
      greater_than_max_color = Value
    End Set
  End Property

  Private Function ShouldSerializeGreaterThanMaxColor() As Boolean
    Return Not greater_than_max_color.IsEmpty
  End Function

  'Back color for when Min = Max
  <Category("Appearance")> _
  Public Overloads Property BackColor() As Color
    Get
      Return back_color
    End Get
    Set(Value As Color)
      Me.back_color = Value
      repaint()
    End Set
  End Property

  Private Function ShouldSerializeBackColor() As Boolean
    ' Serialized only when it differs from the field's initial value, which matches the getter's
    ' default.
    Return Not Me.back_color.Equals(SystemColors.Control)
  End Function

  'Fore color for when Min = Max
  <Category("Appearance")> _
  Public Overloads Property ForeColor() As Color
    Get
      Return Me.fore_color
    End Get
    Set(Value As Color)
      Me.fore_color = Value
      repaint()
    End Set
  End Property

  Private Function ShouldSerializeForeColor() As Boolean
    Return Not Me.fore_color.Equals(Color.Blue)
  End Function

  Public Sub Zwieksz()
    Me.Value = Me.Value + 1
  End Sub

  Public Sub Hide()
    ' Zeroing all three makes Max <= Min, so DrawItem paints only the default background.
    Me.min_ = 0
    Me.max_ = 0
    Me.value_ = 0
    Me.repaint()
  End Sub

  Private Sub ISupportInitialize_BeginInit() Implements ISupportInitialize.BeginInit
    MyBase.BeginInit()
  End Sub

  Private Sub ISupportInitialize_EndInit() Implements ISupportInitialize.EndInit
    MyBase.EndInit()
    ' Designer code adds the panel to its status bar before EndInit, so the parent is known here.
    If Me.Parent IsNot Nothing Then sb = Me.Parent
  End Sub

  'Private
  Private Sub repaint()
    ' With no parent there is nothing to invalidate; otherwise sb is taken here as well, for
    ' panels added after EndInit or without the designer.
    If Me.Parent Is Nothing Then
      Exit Sub
    End If
    sb = Me.Parent
    Me.Parent.Invalidate()
    ' Processes queued messages, including the paint from Invalidate, so the bar updates even
    ' while the caller runs a long loop on the UI thread.
    Application.DoEvents()
  End Sub

  Private Sub sb_DrawItem(ByVal sender As Object, ByVal sbdevent As StatusBarDrawItemEventArgs) Handles sb.DrawItem
    Dim back_color As Color = Me.back_color
    Dim fore_color As Color = Me.fore_color
    Dim gr As Graphics = sbdevent.Graphics

    ' only draw if this panel is owner drawn
    If sbdevent.Panel IsNot Me Then
      ' DrawItem fires for every owner-drawn panel on the bar, so only this panel is painted here.
      Exit Sub
    End If

    'Nothing to draw if they are equal
    If max_ <= min_ Then
      ' An empty or inverted range would make the division below zero or negative.
      sbdevent.DrawBackground()
      Exit Sub
    End If

    Dim panel_back_color As Color = Me.back_color
    Dim panel_fore_color As Color
    ' Figure out the panel's BackColor and ForeColor.
    If value_ < min_ Then
      panel_back_color = less_than_min_color
    ElseIf value_ = min_ Then
      panel_back_color = min_color
    ElseIf min_ < value_ And value_ < Me.Max Then
      panel_fore_color = min_to_max_color
    ElseIf value_ = max_ Then
      panel_fore_color = max_color
    ElseIf value_ > max_ Then
      panel_fore_color = greater_than_max_color
    End If

    ' Use the default if these are empty
    If panel_back_color.IsEmpty Then
      panel_back_color = Me.back_color
    End If
    If panel_fore_color.IsEmpty Then
      panel_fore_color = Me.fore_color
    End If

    'Fall back to the status bar's colors if still empty
    If panel_back_color.IsEmpty Then
      panel_back_color = Parent.BackColor
    End If
    If panel_fore_color.IsEmpty Then
      panel_fore_color = Parent.ForeColor
    End If

    'We are ready to draw, find the width of the rectangle of the foreground region
    Dim filled_part As Double = Math.Max(Math.Min(value_, max_), min_) - min_

    ' Scales to the panel's width: with bounds 200 wide and a range of 10, 5 gives 100 pixels.
    Dim width As Integer = CInt(sbdevent.Bounds.Width * filled_part / (max_ - min_))

    'fill progress
    Using b As New SolidBrush(panel_fore_color)
      gr.FillRectangle(b, sbdevent.Bounds.Left, sbdevent.Bounds.Top, width, sbdevent.Bounds.Height)
    End Using
    'fill background up to the right edge of the panel
    Using b As New SolidBrush(panel_back_color)
      ' The background starts one pixel past the fill and covers the rest of the panel's width.
      gr.FillRectangle(b, sbdevent.Bounds.Left + width + 1, sbdevent.Bounds.Top, sbdevent.Bounds.Width - width - 1, sbdevent.Bounds.Height)
    End Using
  End Sub

End Class
