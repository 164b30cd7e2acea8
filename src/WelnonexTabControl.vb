' Provides a tab control that paints its own tab strip and can hide pages without discarding them.
' Each added page is registered in strony with a visibility flag. HideTab and ShowTab change that
' flag and call przetworz_strony, which rebuilds TabPages with visible pages first and hidden
' pages after them. Hidden pages therefore stay in TabPages at the end of the strip. There WndProc
' paints over their tabs in the strip colour, and the Selecting handler refuses to select them.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.ComponentModel

Public Class WelnonexTabControl
    Inherits TabControl

    Private Const promien As Integer = 6
    Private Const min_padding_x As Integer = 3
    Private Const min_padding_y As Integer = 3
    ''' <summary>
    ''' dxr pushes the right side of the tab outline 3 pixels past the tab rectangle, and
    ''' min_padding adds it twice to the horizontal padding.
    ''' </summary>
    Private Const dxl As Integer = 0
    Private Const dxr As Integer = 3

    ''' <summary>
    ''' Every registered page in registration order, keyed by the string form of its registration
    ''' number; hidden pages stay registered here.
    ''' </summary>
    Private strony As New Collection
    ''' <summary>
    ''' Registration number of the next page; it only grows, so a key is never reused after a removal.
    ''' </summary>
    Private nastepny_lp As Integer = 0
    ''' <summary>
    ''' Stays empty until it is set, and BackTabColor reports SystemColors.Control in the meantime.
    ''' </summary>
    Private cl_tab_back As System.Drawing.Color
    Private cl_selected_tab As System.Drawing.Color = System.Drawing.SystemColors.Control
    Private cl_unselected_tab As System.Drawing.Color = System.Drawing.Color.Wheat
    Private cl_selected_tab_text As System.Drawing.Color = System.Drawing.SystemColors.ControlText
    Private cl_unselected_tab_text As System.Drawing.Color = System.Drawing.SystemColors.ControlDarkDark
    ''' <summary>
    ''' Is True while przetworz_strony rebuilds TabPages, so the ControlAdded, ControlRemoved and
    ''' Selecting handlers ignore the removals and additions that the rebuild makes.
    ''' </summary>
    Private przetwarzanie_stron As Boolean = False

    Public Sub New()
        MyBase.New()
        ' Starts at the minimum horizontal padding and keeps the base control's vertical padding.
        Padding = New Point(min_padding().X, Padding.Y)
    End Sub

    <Category("Appearance")> _
    Public Property BackTabColor() As Color
        Get
            If cl_tab_back.IsEmpty Then Return SystemColors.Control
            Return cl_tab_back
        End Get
        Set(ByVal Value As Color)
            cl_tab_back = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance")> _
    Public Property BackPageColor() As Color
        Get
            Return BackColor
        End Get
        Set(ByVal Value As Color)
            BackColor = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance")> _
    Public Property SelectedTabColor() As Color
        Get
            Return cl_selected_tab
        End Get
        Set(ByVal Value As Color)
            cl_selected_tab = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance")> _
    Public Property SelectedTabTextColor() As Color
        Get
            Return cl_selected_tab_text
        End Get
        Set(ByVal Value As Color)
            cl_selected_tab_text = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance")> _
    Public Property UnselectedTabColor() As Color
        Get
            Return cl_unselected_tab
        End Get
        Set(ByVal Value As Color)
            cl_unselected_tab = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance")> _
    Public Property UnselectedTabTextColor() As Color
        Get
            Return cl_unselected_tab_text
        End Get
        Set(ByVal Value As Color)
            cl_unselected_tab_text = Value
            Me.Invalidate()
        End Set
    End Property

    <Category("Behavior")> _
    Public Overloads Property Padding() As Point
        Get
            Return MyBase.Padding
        End Get
        Set(ByVal Value As Point)
            ' Horizontal padding below the minimum is raised to it, and vertical padding is kept
            ' as given. Example: (4, 5) becomes (9, 5), since min_padding().X is 3 + 0 + 3 + 3 =
            ' 9.
            If (Value.X < min_padding.X) Then
                MyBase.Padding = New Point(min_padding.X, Value.Y)
            Else
                MyBase.Padding = Value
            End If
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Padding is written out only when it differs from the minimum, (9, 3).
    ''' </summary>
    Private Function ShouldSerializePadding() As Boolean
        Return Not Padding.Equals(min_padding())
    End Function

    ' Each colour is written out only when it differs from its field's initial value.
    Private Function ShouldSerializeSelectedTabColor() As Boolean
        Return Not SelectedTabColor.Equals(System.Drawing.SystemColors.Control)
    End Function

    Private Function ShouldSerializeUnselectedTabColor() As Boolean
        Return Not UnselectedTabColor.Equals(System.Drawing.Color.Wheat)
    End Function

    Private Function ShouldSerializeSelectedTabTextColor() As Boolean
        Return Not SelectedTabTextColor.Equals(System.Drawing.SystemColors.ControlText)
    End Function

    Private Function ShouldSerializeUnselectedTabTextColor() As Boolean
        Return Not UnselectedTabTextColor.Equals(System.Drawing.SystemColors.ControlDarkDark)
    End Function

    Private Function min_padding() As Point
        Return New Point(min_padding_x + dxl + dxr + dxr, min_padding_y)
    End Function

    ''' <summary>
    ''' After the base handles message 15, paints over the tab strip with a new Graphics: first the
    ''' strip background, then every tab.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        If m.Msg = 15 Then
            Using g As Graphics = Me.CreateGraphics
                Dim r As Rectangle = New Rectangle(0, 0, Me.Bounds.Width, Me.Bounds.Height)
                ' With pages present, only the strip height is filled (first tab height plus 2),
                ' and with no pages the whole control is filled.
                If Me.TabPages.Count > 0 Then r.Height = Me.GetTabRect(0).Height + 2
                Using br As New SolidBrush(Me.BackTabColor)
                    g.FillRectangle(br, r)
                End Using
                ' Unselected tabs are drawn from last to first, so each tab is drawn over the one
                ' to its right. Tabs of hidden pages are only erased.
                For i As Integer = Me.TabPages.Count - 1 To 0 Step -1
                    If i <> Me.SelectedIndex Then
                        If strona_widoczna(Me.TabPages.Item(i)) Then
                            paint_tab(g, i)
                        Else
                            draw_back(g, i)
                        End If
                    End If
                Next
                Dim index As Integer = MyBase.SelectedIndex
                ' The selected tab is drawn last so that it lies over its neighbours.
                If index >= 0 Then paint_tab(g, index)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Erases the tab area, fills the outline in the selected or unselected colour, and draws the
    ''' text and optional image. Example: tab Left 10 and Padding.X 9 give text_x = CInt(10 + 4.5 -
    ''' 0 + 2) = CInt(16.5) = 16, since CInt rounds halves to even.
    ''' </summary>
    Private Sub paint_tab(ByVal _g As Graphics, ByVal _index As Integer)
        Dim st As TabPage = Me.TabPages.Item(_index)
        Dim text As String = st.Text
        Dim pic As Image = Nothing
        Dim rect As Rectangle = Me.GetTabRect(_index)
        Dim rect2 As Rectangle = New Rectangle(rect.Left, rect.Top - 2, rect.Width, rect.Height + 1)
        Dim text_x As Integer = CInt(rect.Left + MyBase.Padding.X / 2 - dxl + 2)
        Dim text_y As Integer = CInt(rect.Top + MyBase.Padding.Y / 2)
        ' An image moves the text right by the image width plus Padding.X, and the image itself is
        ' drawn last, offset from the tab's corner by the padding.
        If Me.ImageList IsNot Nothing AndAlso st.ImageIndex >= 0 Then
            pic = Me.ImageList.Images.Item(st.ImageIndex)
            text_x += pic.Size.Width + MyBase.Padding.X
        End If
        draw_back(_g, _index)
        Dim pen As New Pen(Me.BackTabColor)
        ' When the last page is selected, two short strokes in the strip colour are drawn at the
        ' lower right corner of this tab's outline.
        If Me.SelectedIndex = Me.TabPages.Count - 1 Then
            _g.DrawLine(pen, rect2.Right + dxr - 4, rect2.Bottom - 1, rect2.Right + dxr - 2, rect2.Bottom - 1)
            _g.DrawLine(pen, rect2.Right + dxr - 2, rect2.Bottom, rect2.Right + dxr, rect2.Bottom)
        End If
        pen.Dispose()
        ' The selected tab is made 2 pixels taller, while unselected tabs and their text are moved
        ' 1 pixel lower.
        If _index = Me.SelectedIndex Then
            rect2.Height += 2
            Using b As Brush = New SolidBrush(cl_selected_tab), tb As Brush = New SolidBrush(cl_selected_tab_text)
                rysuj_zakladke(_g, b, rect2)
                _g.DrawString(text, Me.Font, tb, text_x, text_y)
            End Using
        Else
            rect2.Location = New Point(rect2.Left, rect2.Top + 1)
            Using b As Brush = New SolidBrush(cl_unselected_tab), tb As Brush = New SolidBrush(cl_unselected_tab_text)
                rysuj_zakladke(_g, b, rect2)
                text_y += 1
                _g.DrawString(text, Me.Font, tb, text_x, text_y)
            End Using
        End If
        If pic IsNot Nothing Then _g.DrawImage(pic, rect2.Left + MyBase.Padding.X, rect2.Top + MyBase.Padding.Y)
    End Sub

    ''' <summary>
    ''' Erases a tab's area in the strip colour, 1 pixel wider on each side and reaching 2 pixels
    ''' above the tab rectangle.
    ''' </summary>
    Private Sub draw_back(ByVal _g As Graphics, ByVal _index As Integer)
        Dim rect As Rectangle = Me.GetTabRect(_index)
        Using b As New SolidBrush(Me.BackTabColor)
            _g.FillRectangle(b, rect.X - 1, rect.Y - 2, rect.Width + 2, rect.Height + 2)
        End Using
    End Sub

    ''' <summary>
    ''' Fills the outline from obrys with the given brush. It then draws fixed strokes with White
    ''' and LightGray pens on the left and top edges and with Silver, DimGray, Gray and DarkGray
    ''' pens on the right and lower right edges.
    ''' </summary>
    Private Sub rysuj_zakladke(ByVal _g As Graphics, ByVal _br As Brush, ByVal _r As Rectangle)
        Dim bg As Brush = New SolidBrush(SystemColors.Control)
        _g.FillPolygon(_br, obrys(_r))

        _g.DrawArc(Pens.LightGray, _r.Left - promien - dxl, _r.Bottom - 12, 9, 11, 0, 85)
        _g.DrawArc(Pens.White, _r.Left - promien - dxl + 1, _r.Bottom - 12, 9, 11, 0, 85)
        _g.DrawLine(Pens.White, _r.Left + promien - dxl - 2, _r.Bottom - promien - 1, _r.Left + promien - dxl - 2, _r.Top + promien)
        _g.DrawArc(Pens.White, _r.Left + promien - dxl - 2, _r.Top, 11, 11, 180, 90)
        _g.DrawLine(Pens.LightGray, _r.Left + promien - dxl - 3, _r.Bottom - promien - 1, _r.Left + promien - dxl - 3, _r.Top + promien)
        _g.DrawArc(Pens.LightGray, _r.Left + promien - dxl - 3, _r.Top, 11, 11, 180, 90)
        _g.DrawArc(Pens.DimGray, _r.Right - 18 + dxr + 2, _r.Top, 11, 11, 270, 90)
        _g.DrawArc(Pens.Silver, _r.Right - 18 + dxr + 1, _r.Top, 11, 11, 270, 90)
        _g.DrawLine(Pens.White, _r.Left + 12 - dxl - 5, _r.Top + 1, _r.Right - 12 + dxr + 2, _r.Top + 1)
        _g.DrawLine(Pens.LightGray, _r.Left + 12 - dxl - 3, _r.Top, _r.Right - 12 + dxr + 3, _r.Top)
        _g.DrawLine(Pens.DarkGray, _r.Right - 12 + dxr + 4, _r.Top, _r.Right - 12 + dxr + 4, _r.Top + 1)
        _g.DrawLine(Pens.Silver, _r.Right - promien + dxr, _r.Bottom - promien + 2, _r.Right - promien + dxr, _r.Top + promien)
        _g.DrawLine(Pens.DimGray, _r.Right - promien + dxr + 1, _r.Bottom - promien + 2, _r.Right - promien + dxr + 1, _r.Top + promien)
        _g.DrawLine(Pens.Silver, _r.Right - promien + dxr + 1, _r.Bottom - 3, _r.Right - promien + dxr + 1, _r.Bottom - 2)
        _g.DrawLine(Pens.Gray, _r.Right - promien + dxr + 1, _r.Bottom - 3, _r.Right - promien + dxr + 2, _r.Bottom - 3)
        _g.DrawLine(Pens.DimGray, _r.Right - promien + dxr + 2, _r.Bottom - 3, _r.Right - promien + dxr + 2, _r.Bottom - 2)
        _g.DrawLine(Pens.DarkGray, _r.Right - promien + dxr + 2, _r.Bottom - 3, _r.Right - promien + dxr + 3, _r.Bottom - 2)
        _g.DrawLine(Pens.Silver, _r.Right - promien + dxr + 2, _r.Bottom - 1, _r.Right - promien + dxr + 3, _r.Bottom - 1)
        _g.DrawLine(Pens.DimGray, _r.Right - promien + dxr + 3, _r.Bottom - 1, _r.Right - promien + dxr + 4, _r.Bottom - 1)
        bg.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the eight-point tab outline. It rises from the bottom left, narrows by promien toward
    ''' the top, runs across the top and widens again to end dxr - 1 pixels past the right edge.
    ''' Example: rectangle (10, 0, 50, 20) gives (9,20), (15,14), (14,5), (16,1), (54,1), (58,4),
    ''' (57,14), (62,20).
    ''' </summary>
    Private Function obrys(ByVal _r As Rectangle) As PointF()
        Dim pnts(7) As PointF

        pnts(0) = New PointF(_r.Left - dxl - 1, _r.Bottom - 0)
        pnts(1) = New PointF(_r.Left + promien - dxl - 1, _r.Bottom - promien)
        pnts(2) = New PointF(_r.Left + promien - dxl - 2, _r.Top + promien - 1)
        pnts(3) = New PointF(_r.Left + 12 - dxl - 6, _r.Top + 1)
        pnts(4) = New PointF(_r.Right - 12 + dxr + 3, _r.Top + 1)
        pnts(5) = New PointF(_r.Right - promien + dxr + 1, _r.Top + promien - 2)
        pnts(6) = New PointF(_r.Right - promien + dxr, _r.Bottom - promien)
        pnts(7) = New PointF(_r.Right + dxr - 1, _r.Bottom - 0)

        Return pnts
    End Function

    Public Sub SelectTab(ByVal indeks As Integer)
        SelectedTab = Me.TabPages(indeks)
    End Sub

    Public Sub SelectTab(ByVal strona As System.Windows.Forms.TabPage)
        SelectedTab = strona
    End Sub

    ''' <summary>
    ''' Selects the first page whose Name matches, and leaves the selection unchanged if none
    ''' matches.
    ''' </summary>
    Public Sub SelectTab(ByVal nazwa As String)
        For Each t As TabPage In TabPages
            If t.Name = nazwa Then
                SelectedTab = t
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds only when a registered page that is currently visible gets hidden. Pages that are
    ''' unknown or already hidden are ignored.
    ''' </summary>
    Public Sub HideTab(ByVal _tp As TabPage)
        For Each sr As opis_strony In strony
            If sr.strona Is _tp Then
                If sr.widoczna Then
                    sr.widoczna = False
                    przetworz_strony()
                End If
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds only when a registered hidden page becomes visible.
    ''' </summary>
    Public Sub ShowTab(ByVal _tp As TabPage)
        For Each sr As opis_strony In strony
            If sr.strona Is _tp Then
                If Not sr.widoczna Then
                    sr.widoczna = True
                    przetworz_strony()
                End If
                Exit Sub
            End If
        Next
    End Sub

    Public Sub HideUnselected()
    End Sub

    ''' <summary>
    ''' Registers a page added outside a rebuild as visible, under the next number. The string key
    ''' must be unique in the collection.
    ''' </summary>
    Private Sub WelnonexTabControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        If przetwarzanie_stron Then Exit Sub
        If TypeOf e.Control Is TabPage Then
            Dim opis As New opis_strony(nastepny_lp, CType(e.Control, TabPage))
            nastepny_lp += 1
            strony.Add(opis, opis.lp.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Drops the registration of a page removed outside a rebuild, because the rebuild's own
    ''' removals must not unregister pages it is about to add back.
    ''' </summary>
    Private Sub WelnonexTabControl_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlRemoved
        If przetwarzanie_stron Then Exit Sub
        For Each sr As opis_strony In strony
            If sr.strona Is e.Control Then
                strony.Remove(sr.lp.ToString)
                Exit For
            End If
        Next
    End Sub

    Private Sub WelnonexTabControl_Selecting(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlCancelEventArgs) Handles Me.Selecting
        ' Hidden pages stay in TabPages, so a click where their erased tab lies must not select them.
        If przetwarzanie_stron Then Exit Sub
        If e.TabPage IsNot Nothing AndAlso Not strona_widoczna(e.TabPage) Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Finds the page by reference in strony. A page that is not registered, or Nothing, falls
    ''' through and yields False, so WndProc erases its tab and Selecting cancels it.
    ''' </summary>
    Private Function strona_widoczna(ByVal _tp As TabPage) As Boolean
        For Each sr As opis_strony In strony
            If sr.strona Is _tp Then
                Return sr.widoczna
            End If
        Next
    End Function

    ''' <summary>
    ''' Rebuilds TabPages from strony and keeps a visible page selected. All pages are removed, then
    ''' visible pages are added back in registration order, followed by hidden ones.
    ''' </summary>
    Private Sub przetworz_strony()
        Dim SelTab As TabPage = SelectedTab
        przetwarzanie_stron = True
        While TabPages.Count > 0
            TabPages.Remove(TabPages(0))
        End While
        For Each sr As opis_strony In strony
            If sr.widoczna Then TabPages.Add(sr.strona)
        Next
        For Each sr As opis_strony In strony
            If Not sr.widoczna Then TabPages.Add(sr.strona)
        Next

        ' If the old selection is hidden, the nearest visible page before it in registration order
        ' is chosen, otherwise the nearest one after it; Collection indices start at 1. Example:
        ' with pages A, B and C, and A selected and just hidden, ind = 1, the backward loop does
        ' not run and leaves i = 0, and the forward loop picks B.
        If TabPages.Count > 0 Then
            If strona_widoczna(SelTab) Then
                SelectedTab = SelTab
            Else
                Dim ind As Integer
                For ind = 1 To strony.Count
                    Dim sr As opis_strony = CType(strony(ind), opis_strony)
                    If sr.strona Is SelTab Then Exit For
                Next
                ' ind past strony.Count means the previously selected page was not among the
                ' registrations, and BladPrg is then called.
                If ind > strony.Count Then
                    ZennoMex.BladPrg("Nie znaleziono strony.")
                End If
                Dim i As Integer
                For i = ind - 1 To 1 Step -1
                    Dim sr As opis_strony = CType(strony(i), opis_strony)
                    If strona_widoczna(sr.strona) Then
                        SelectedTab = sr.strona
                        Exit For
                    End If
                Next
                ' i ends below 1 only when the backward loop found no visible page, since Exit For
                ' leaves i at the chosen index.
                If i < 1 Then
                    For i = ind + 1 To strony.Count
                        Dim sr As opis_strony = CType(strony(i), opis_strony)
                        If strona_widoczna(sr.strona) Then
                            SelectedTab = sr.strona
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        przetwarzanie_stron = False
    End Sub

    ''' <summary>
    ''' Holds the registration record for one page. widoczna starts True, so a newly added page is
    ''' visible.
    ''' </summary>
    Private Class opis_strony
        ''' <summary>
        ''' Registration number, also used as the collection key.
        ''' </summary>
        Public lp As Integer
        Public strona As TabPage
        Public widoczna As Boolean
        Public Sub New(ByVal _lp As Integer, ByVal _strona As TabPage)
            lp = _lp
            strona = _strona
            widoczna = True
        End Sub
    End Class
End Class
