' Draws a status bar panel in its own colours and font, and uses the parent status bar's back
' colour, fore colour or font for any value left unset. The constructor makes the panel
' owner-drawn. Each property setter stores its value and calls repaint, which records the parent
' status bar in sb and invalidates it. DrawItem is reached through the sb_DrawItem handler once
' repaint or EndInit has set sb, or directly from WelnonexStatusBar's OnDrawItem override.
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Drawing

Public Class ColorStatusBarPanel
    Inherits StatusBarPanel
    Implements System.ComponentModel.ISupportInitialize

    Private font_ As Font
    ''' <summary>
    ''' Color.Empty marks a colour as unset, and DrawItem then takes the parent's colour instead.
    ''' </summary>
    Private back_color As System.Drawing.Color = Color.Empty
    Private fore_color As System.Drawing.Color = Color.Empty
    Private WithEvents sb As System.Windows.Forms.StatusBar

    Public Sub New()
        MyBase.New
        Style = StatusBarPanelStyle.OwnerDraw
    End Sub

    Public Overloads Property Font() As Font
        Get
            Return font_
        End Get
        Set(ByVal Value As Font)
            font_ = Value
            repaint()
        End Set
    End Property

    ''' <summary>
    ''' The designer writes Font out only when one has been assigned, because an unset font is
    ''' inherited at draw time.
    ''' </summary>
    Private Function ShouldSerializeFont() As Boolean
        Return (Font IsNot Nothing)
    End Function

    Public Property BackColor() As System.Drawing.Color
        Get
            Return back_color
        End Get
        Set(ByVal Value As System.Drawing.Color)
            back_color = Value
            repaint()
        End Set
    End Property

    Public Property ForeColor() As System.Drawing.Color
        Get
            Return fore_color
        End Get
        Set(ByVal Value As System.Drawing.Color)
            fore_color = Value
            repaint()
        End Set
    End Property

    ''' <summary>
    ''' Fills the panel bounds with the back colour, then draws the text on one line at the top of
    ''' the bounds, at an x chosen from the panel's Alignment. Parent must be set whenever a colour
    ''' or the font is left unset.
    ''' </summary>
    Public Sub DrawItem(ByVal sbdevent As System.Windows.Forms.StatusBarDrawItemEventArgs)
        Dim back_col As System.Drawing.Color = back_color
        Dim fore_col As System.Drawing.Color = fore_color
        Dim fnt As System.Drawing.Font = font_
        Dim sbpan As StatusBarPanel = sbdevent.Panel
        If back_col.IsEmpty Then back_col = Parent.BackColor
        If fore_col.IsEmpty Then fore_col = Parent.ForeColor
        If fnt Is Nothing Then fnt = Parent.Font
        Using b As New SolidBrush(back_col)
            sbdevent.Graphics.FillRectangle(b, sbdevent.Bounds)
        End Using
        Dim x As Integer
        Select Case sbpan.Alignment
            Case HorizontalAlignment.Left
                x = sbdevent.Bounds.Left
            Case HorizontalAlignment.Center
                ' The text is measured within the bounds width, and half the leftover space is
                ' added. Example: Left 100, Width 200 and text 80 wide give x = 100 + 60 = 160,
                ' and right alignment would give 220.
                x = CType(sbdevent.Bounds.Left + (sbdevent.Bounds.Width - sbdevent.Graphics.MeasureString(sbpan.Text, fnt, sbdevent.Bounds.Width).Width) / 2, Integer)
            Case HorizontalAlignment.Right
                x = CType(sbdevent.Bounds.Left + sbdevent.Bounds.Width - sbdevent.Graphics.MeasureString(sbpan.Text, fnt, sbdevent.Bounds.Width).Width, Integer)
        End Select
        Using b As New SolidBrush(fore_col)
            sbdevent.Graphics.DrawString(sbpan.Text, fnt, b, x, sbdevent.Bounds.Top)
        End Using
    End Sub

    Private Sub sb_DrawItem(ByVal sender As Object, ByVal sbdevent As System.Windows.Forms.StatusBarDrawItemEventArgs) Handles sb.DrawItem
        ' sb is only hooked by EndInit or the first repaint call, and only events for this panel
        ' are drawn.
        If sbdevent.Panel Is Me Then DrawItem(sbdevent)
    End Sub

    Private Sub ISupportInitialize_BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        MyBase.BeginInit()
    End Sub

    Private Sub ISupportInitialize_EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        MyBase.EndInit()
        ' Designer code adds the panel to its status bar before EndInit, so the parent is known here
        ' even when no property of this class is set.
        If Parent IsNot Nothing Then sb = Parent
    End Sub

    ''' <summary>
    ''' Does nothing until the panel belongs to a status bar. Assigning sb hooks its DrawItem event,
    ''' and DoEvents lets the pending repaint run before the setter returns.
    ''' </summary>
    Private Sub repaint()
        If Parent Is Nothing Then Exit Sub
        sb = Parent
        Parent.Invalidate()
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
