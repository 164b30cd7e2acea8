' A PictureBox that draws its image scaled to fit and centred, and lets the user draw, move,
' resize, rotate, delete and zoom into a cropping mask laid over it, then save the result. The
' mask is kept as fractions 0..1 of the image plus an angle, so each paint recomputes disp_rect,
' the on-screen image rectangle, and the mouse handlers convert pixels to mask fractions through
' it. Setting Mask or MaskAngle rebuilds the handle paths, repaints and raises MaskChanged.
' MouseDown picks a size_state and anchors mouse_p, each left-button MouseMove applies that mode
' and advances the anchor, and MouseUp clears mouse_p to end the drag.
Option Strict On
Option Explicit On 
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class WelnonexPictureBox
    Inherits PictureBox
    ''' <summary>
    ''' Written by paint_ on every on-screen paint, or by przelicz_hot_spots while still empty;
    ''' under Stany.Zoom it holds the fitted mask area rather than the whole image.
    ''' </summary>
    Private disp_rect As Rectangle
    ''' <summary>
    ''' Handle squares around the mask in display pixels, rotated with it; przelicz_hot_spots builds
    ''' N, S, E, W, NE and SW, and MouseDown hit-tests them through path_contains.
    ''' </summary>
    Private hspot_NW, hspot_N, hspot_NE, hspot_E As GraphicsPath
    Private hspot_SE, hspot_S, hspot_SW, hspot_W As GraphicsPath
    ''' <summary>
    ''' True only while the pointer is over the control in Stany.Kadrowanie; paint_ draws the
    ''' handles only then.
    ''' </summary>
    Private kadrowanie_aktywne As Boolean = False
    ''' <summary>
    ''' When False and Stan is Stany.Normalny, OnPaint leaves drawing to the base PictureBox.
    ''' </summary>
    Private fit_proportionally As Boolean = True
    Private mask_proportionally As Boolean = True
    ''' <summary>
    ''' Target width/height ratio in image pixels; it constrains the mask only when above 0 and
    ''' mask_proportionally is set.
    ''' </summary>
    Private mask_proportions As Single   'proporcje maski
    Private maska As RectangleF = RectangleF.Empty      'maska, współrzędne 0..1
    ''' <summary>
    ''' Degrees, clockwise on screen, about the mask centre; user rotations are folded by
    ''' normalizuj_kat_maski.
    ''' </summary>
    Private kat_maski As Single
    ''' <summary>
    ''' Read only by paint_, to swap the fitted width and height when a rotated mask is zoomed at
    ''' ±90 or ±270.
    ''' </summary>
    Private kat_wyswietlania_maski As Single
    Private stan_ As Stany
    Public Event MaskChanged As EventHandler
    ''' <summary>
    ''' Half the side of a handle square, so each handle is 10x10 px.
    ''' </summary>
    Private Const marker_dxy As Integer = 5
    ''' <summary>
    ''' Minimum distance in pixels from the mask centre for a rotation step to count, as the angle
    ''' of a point near the centre jumps with tiny moves.
    ''' </summary>
    Private Const r_min As Integer = 5
    ''' <summary>
    ''' An empty value means no drag is in progress: MouseUp sets it to Nothing and MouseMove then
    ''' does nothing.
    ''' </summary>
    Private mouse_p As Point            'pozycja myszy w ostatnim MouseMove
    Private size_state As size_states '- co będzie skalować maskę podczas MouseMove
    ''' <summary>
    ''' Restored by a double click that leaves Stany.Zoom.
    ''' </summary>
    Private poprz_stan As Stany 'na czas zoomu
    Public Enum Stany
        Normalny = 0    'stan normalny
        Kadrowanie = 1  'maska jest ustawiona
        PokazMaske = 2  'pokaż maskę - do wykonywania zdjęć
        Zoom = 3        'pokazywanie zdjęcia w maksymalnym powiększeniu
    End Enum
    Private Enum size_states
        none 'nie zmieniano
        no_mask 'nie ma maski
        move 'przesunięcie
        sizeN
        sizeE
        sizeS
        sizeW
        sizeNW 'narożniki
        sizeNE
        sizeSE
        sizeSW
        rotate ' obracanie maski
    End Enum

#Region "Właściwości"
    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(True)> Public Property FitProportionally As Boolean
        Get
            Return fit_proportionally
        End Get
        Set(ByVal Value As Boolean)
            fit_proportionally = Value
        End Set
    End Property
    ''' <summary>
    ''' Turning it on re-derives the height from the width through the Mask setter, which also
    ''' raises MaskChanged.
    ''' </summary>
    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(True)> Public Property MaskProportionally As Boolean
        Get
            Return mask_proportionally
        End Get
        Set(ByVal Value As Boolean)
            If Me.DesignMode Then Exit Property
            mask_proportionally = Value
            If mask_proportions > 0 And mask_proportionally Then
                Dim m As RectangleF = maska
                ' wsp_prop turns the pixel ratio into fraction units: ratio 1.5 on a 400x200 image
                ' gives 0.75, so width 0.3 yields height 0.4, that is 120x80 px.
                m.Height = m.Width / wsp_prop()
                Mask = m
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property MaskProportions As Single
        Get
            If Me.DesignMode Then Return Me.mask_proportions
            ' The getter computes the ratio of the current mask and leaves the stored value. On a
            ' 400x200 image, a 0.25x0.5 mask gives 0.5*2 = 1.
            Return maska.Width / maska.Height * Image.Width / Image.Height
        End Get
        Set(ByVal Value As Single)
            If Me.DesignMode Then Exit Property
            mask_proportions = Value
            ' Keeps the location and width and derives the height, the same rule the Mask setter
            ' applies.
            If Not maska.IsEmpty Then Mask = New RectangleF(maska.Location, New SizeF(maska.Width, maska.Width / wsp_prop()))
        End Set
    End Property
    ''' <summary>
    ''' Every mask change, by code or mouse, goes through this setter.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property Mask As RectangleF
        Get
            Return maska
        End Get
        Set(ByVal Value As RectangleF)
            ' Equality is tested before the ratio adjustment, so the stored mask can differ from
            ' the value assigned, and re-assigning it raises no event.
            If maska <> Value Then
                maska = Value
                If Me.DesignMode Then Exit Property
                If Not maska.IsEmpty Then
                    If mask_proportions > 0 And mask_proportionally Then maska.Height = maska.Width / wsp_prop()
                    przelicz_hot_spots()
                End If
                Invalidate()
                RaiseEvent MaskChanged(Me, New EventArgs)
            End If
        End Set
    End Property
    ''' <summary>
    ''' No normalising here: only user rotations pass through normalizuj_kat_maski.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property MaskAngle As Single
        Get
            Return kat_maski
        End Get
        Set(ByVal Value As Single)
            If Me.DesignMode Then Exit Property
            If kat_maski <> Value Then
                kat_maski = Value
                przelicz_hot_spots()
                Invalidate()
                RaiseEvent MaskChanged(Me, New EventArgs)
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(False), System.ComponentModel.DefaultValue(0)> Public Property MaskDisplayAngle() As Single
        Get
            Return kat_wyswietlania_maski
        End Get
        Set(ByVal value As Single)
            If Me.DesignMode Then Exit Property
            ' VB Mod keeps the sign, so -450 becomes -90 and 450 becomes 90; only the Stany.Zoom
            ' drawing reads this value, hence the conditional repaint.
            kat_wyswietlania_maski = value Mod 360
            If Me.Stan = Stany.Zoom Then Invalidate()
        End Set
    End Property
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Property Stan() As Stany
        Get
            Return stan_
        End Get
        Set(ByVal value As Stany)
            If Me.DesignMode Then Exit Property
            ' Other states differ on screen only when a mask exists, so without one only a change
            ' to Stany.Normalny repaints.
            If stan_ <> value Then
                stan_ = value
                If Stan = Stany.Normalny Then
                    Invalidate()
                Else
                    If Not Mask.IsEmpty Then Invalidate()
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property OryginalProportions As Single
        Get
            If Image Is Nothing Then Return 0
            ' Width over height of the image, 0 when there is none.
            Return CSng(Image.Width / Image.Height)
        End Get
    End Property
#End Region

#Region "publiczne"

    Public Sub ShowMask()
        Stan = Stany.PokazMaske
    End Sub

    ''' <summary>
    ''' An empty _okno means the image size; the window is then scaled up until the image fits at
    ''' full pixel size in its larger direction.
    ''' </summary>
    Public Sub Save(ByVal _stream As Stream, ByVal _okno As Size, ByVal _kompresja_JPG As Single)
        If _okno.IsEmpty Then _okno = Image.Size
        ' Example: an 800x600 image and a 400x400 window give kw = max(2, 1.5) = 2, a 800x800
        ' bitmap, and the image drawn 800x600 between white bands.
        Dim kw As Single = CSng(Math.Max(Image.Width / _okno.Width, Image.Height / _okno.Height))
        _okno.Width = CInt(_okno.Width * kw)
        _okno.Height = CInt(_okno.Height * kw)

        Using bmp As New Bitmap(_okno.Width, _okno.Height, PixelFormat.Format32bppArgb), gr As Graphics = Drawing.Graphics.FromImage(bmp)
            ' Offscreen drawing in Stany.PokazMaske, so the washed-out surround and the mask
            ' outline appear in the output while disp_rect stays untouched.
            paint_(gr, New Rectangle(New Point(0, 0), _okno), Stany.PokazMaske, False)
            ZennoMex.CreateJpgThumbnail(bmp, Rectangle.Empty, Math.Max(_okno.Width, _okno.Height), _kompresja_JPG, _stream)
        End Using
        ' The stream is flushed but not closed here; the caller keeps it.
        _stream.Flush()

    End Sub

    Public Sub SaveMaskedImage(ByVal _stream As Stream, ByVal _kompresja_JPG As Single)
        ' Same encoder call as Save, given the bitmap from MaskedImage and 0 where Save passes the
        ' longer side.
        ZennoMex.CreateJpgThumbnail(MaskedImage(), Rectangle.Empty, 0, _kompresja_JPG, _stream)
    End Sub

#End Region

#Region "malowanie"

    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        ' The custom path also recomputes disp_rect, which the mouse handlers depend on.
        If fit_proportionally Or Stan <> Stany.Normalny Then
            MyBase.OnPaintBackground(pe)
            paint_(pe.Graphics, Nothing, Stan, True)
        Else
            MyBase.OnPaint(pe)
        End If
    End Sub

    ''' <summary>
    ''' With _malowac_zrodlo True it paints the control, updating disp_rect and drawing handles;
    ''' with False it fits the whole image into _drect on white for Save.
    ''' </summary>
    Private Sub paint_(ByVal _gr As Graphics, ByVal _drect As Rectangle, ByVal _stan As Stany, ByVal _malowac_zrodlo As Boolean)
        If Me.DesignMode Then Return

        If Not Image Is Nothing Then
            ' Reads the live Stan rather than _stan, and the switch to Stany.Kadrowanie persists
            ' and triggers a new Invalidate.
            If Stan = Stany.Zoom And maska.IsEmpty Then Stan = Stany.Kadrowanie
            Dim src_r As Rectangle
            ' In zoom the source is the mask's unrotated rectangle in image pixels, so the masked
            ' area fills the control.
            If Stan = Stany.Zoom Then src_r = maska_na_image() Else src_r = image_rect()

            Dim mn As Single
            If _malowac_zrodlo Then
                'obliczyć najlepszą wielkość i pozycję image w PictureBox i zachować ją w 'disp_rect'
                mn = Math.Min(CSng(Width / src_r.Width), CSng(Height / src_r.Height))
                ' Example: a 400x300 control and an 800x400 source give mn = min(0.5, 0.75) = 0.5,
                ' so 400x200 placed at (0, 50).
                disp_rect.Width = CInt(src_r.Width * mn)
                disp_rect.Height = CInt(src_r.Height * mn)
                disp_rect.X = CInt((Width - disp_rect.Width) / 2)
                disp_rect.Y = CInt((Height - disp_rect.Height) / 2)
                _drect = disp_rect
            Else
                ' Offscreen output always uses the whole image, whatever the state.
                src_r = image_rect()
                Dim dr As Rectangle = _drect
                _gr.FillRectangle(Brushes.White, _drect)
                mn = Math.Min(CSng(dr.Width / src_r.Width), CSng(dr.Height / src_r.Height))
                dr.Width = CInt(src_r.Width * mn)
                dr.Height = CInt(src_r.Height * mn)
                ' Centring ignores _drect.X and _drect.Y, which Save passes as 0.
                dr.X = CInt((_drect.Width - dr.Width) / 2)
                dr.Y = CInt((_drect.Height - dr.Height) / 2)
                _drect = dr
            End If

            ' A rotated mask cannot be a plain source rectangle, so the zoom draws the bitmap from
            ' MaskedImage instead.
            If _malowac_zrodlo And Stan = Stany.Zoom And kat_maski <> 0 Then
                ' At exactly 90 or 270 (or -90, -270) the fit uses swapped image width and height.
                If Math.Abs(kat_wyswietlania_maski) = 90 Or Math.Abs(kat_wyswietlania_maski) = 270 Then
                    Dim mnx As Single = CSng(Math.Min(Height / Image.Width, Width / Image.Height))
                    _drect.Width = CInt(Image.Height * mnx)
                    _drect.Height = CInt(Image.Width * mnx)
                    _drect.X = CInt((Width - _drect.Width) / 2)
                    _drect.Y = CInt((Height - _drect.Height) / 2)
                End If
                ' Built per paint and disposed right after drawing.
                Dim b As Bitmap = MaskedImage()
                _gr.DrawImage(b, _drect, New Rectangle(0, 0, b.Width, b.Height), GraphicsUnit.Pixel)
                b.Dispose()
            Else
                _gr.DrawImage(Image, _drect, src_r, GraphicsUnit.Pixel)
            End If

            ' Uses the _stan argument, so Save gets the overlay even when the control is in
            ' another state.
            If (_stan = Stany.Kadrowanie Or _stan = Stany.PokazMaske) And Not maska.IsEmpty Then
                Dim m As Rectangle = maska_na_rect(maska, _drect)
                Dim br1 As Brush = New SolidBrush(Color.FromArgb(150, 255, 255, 255))

                Dim reg As New Region(_drect)
                Dim gpath As GraphicsPath = rotate_rectangle(m, kat_maski, m)

                gpath.CloseAllFigures()
                ' XOR of the drawn image area with the rotated mask leaves everything outside the
                ' mask, which then gets a 150-alpha white wash.
                reg.Xor(gpath)
                _gr.FillRegion(br1, reg) 'wypełnienie regionu
                _gr.DrawPath(Pens.Black, gpath)

                ' Blue edge handles resize, the red NE handle deletes the mask and the yellow SW
                ' handle rotates it, as MouseDown maps them.
                If _malowac_zrodlo And kadrowanie_aktywne Then
                    Dim c As Color = Color.SteelBlue
                    Dim br As Brush = New SolidBrush(Color.FromArgb(150, c.R, c.G, c.B))
                    _gr.FillPath(br, hspot_N) : _gr.FillPath(br, hspot_S) : _gr.FillPath(br, hspot_E) : _gr.FillPath(br, hspot_W)
                    br.Dispose()
                    c = Color.Red
                    Using br_ne As New SolidBrush(Color.FromArgb(150, c.R, c.G, c.B))
                        _gr.FillPath(br_ne, hspot_NE)
                    End Using
                    c = Color.Yellow
                    Using br_sw As New SolidBrush(Color.FromArgb(150, c.R, c.G, c.B))
                        _gr.FillPath(br_sw, hspot_SW)
                    End Using
                End If
                br1.Dispose() : reg.Dispose() : gpath.Dispose()

            End If
        End If
    End Sub

#End Region

#Region "myszka"

    Private Sub WelnonexPictureBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Clicks are ignored in Stany.Normalny.
        If Stan <> Stany.Kadrowanie And Stan <> Stany.PokazMaske And Stan <> Stany.Zoom Then Exit Sub
        Dim p As New Point(e.X, e.Y)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim mask_disp_rect As Rectangle = maska_na_disp()
            ' WinForms first delivers the same press with Clicks = 1, so the first click has
            ' already set a drag mode.
            If e.Clicks = 2 Then 'podwójne kliknięcie
                If maska.IsEmpty Then Exit Sub
                If path_contains(hspot_SW, p) Then 'obracanie
                    ' Snaps to the nearest multiple of 45: 37 gives Round(0.82) = 1, so 45.
                    MaskAngle = CInt(Math.Round(kat_maski / 45)) * 45
                    normalizuj_kat_maski()
                ElseIf (Stan = Stany.Kadrowanie Or Stan = Stany.PokazMaske) And mask_disp_rect.Contains(p) Then 'Zbliżenie
                    poprz_stan = Stan
                    Stan = Stany.Zoom
                ElseIf Stan = Stany.Zoom Then 'wyłączyć zbliżenie
                    Stan = poprz_stan
                End If
            End If
            ' After entering zoom Stan is Stany.Zoom, so no drag mode is chosen.
            If Stan <> Stany.Kadrowanie Then Exit Sub

            If maska.IsEmpty Then
                size_state = size_states.no_mask
            Else
                ' Move is set first so that a handle hit below overrides it, because handles
                ' overlap the mask edges. A press outside the mask and handles changes nothing.
                If mask_disp_rect.Contains(p) Then size_state = size_states.move Else size_state = size_states.none
                If path_contains(hspot_NE, p) Then 'usunięcie maski
                    Mask = RectangleF.Empty
                    ' Reset through the field, so only the Mask setter above raises MaskChanged.
                    kat_maski = 0
                    size_state = size_states.no_mask
                    ' OnValidated follows each mask change made by the mouse, here and in
                    ' MouseMove.
                    MyBase.OnValidated(New EventArgs)
                ElseIf path_contains(hspot_N, p) Then
                    size_state = size_states.sizeN
                ElseIf path_contains(hspot_S, p) Then
                    size_state = size_states.sizeS
                ElseIf path_contains(hspot_W, p) Then
                    size_state = size_states.sizeW
                ElseIf path_contains(hspot_E, p) Then
                    size_state = size_states.sizeE
                ElseIf path_contains(hspot_SW, p) Then
                    size_state = size_states.rotate
                End If
                ' Cursor angles are relative to the mask, so kat_to_cursor turns them with it; for
                ' none the cursor is left as it was.
                Select Case size_state
                    Case size_states.no_mask
                        Cursor = Cursors.Hand
                    Case size_states.move
                        Cursor = Cursors.SizeAll
                    Case size_states.sizeN, size_states.sizeS
                        Cursor = kat_to_cursor(90)
                    Case size_states.sizeW, size_states.sizeE
                        Cursor = kat_to_cursor(0)
                    Case size_states.rotate
                        Cursor = kat_to_cursor(135)
                End Select
            End If
            ' The drag anchor: for no_mask it is one fixed corner of the new rectangle.
            mouse_p = p
        Else
            If Not maska.IsEmpty Then
                If path_contains(hspot_SW, p) Then 'obracanie
                    ' Right click on SW turns by 45 within 0..180: 135 becomes 0, 170 becomes 35;
                    ' VB Mod keeps a negative angle negative.
                    MaskAngle = (kat_maski + 45) Mod 180
                    normalizuj_kat_maski()
                End If
            End If
        End If
    End Sub

    Private Sub WelnonexPictureBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Only left-button drags in Stany.Kadrowanie change the mask; every step is built on the
        ' copy m and committed at the end.
        If Stan <> Stany.Kadrowanie Then Exit Sub
        If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
        Dim p As New Point(e.X, e.Y) 'pozycja myszy
        Dim dobrze As Boolean = True
        If Not mouse_p.IsEmpty Then
            Dim m As RectangleF = maska 'maska w poprzednim stanie
            Dim mask_disp_rect As Rectangle = maska_na_disp()

            Select Case size_state
                Case size_states.no_mask 'nowa maska
                    ' The new mask spans the anchor and the pointer in disp_rect fractions:
                    ' disp_rect (0, 50, 400, 200), anchor (100, 100) and pointer (200, 150) give
                    ' (0.25, 0.25, 0.25, 0.25).
                    m.X = CSng((Math.Min(mouse_p.X, e.X) - disp_rect.X) / disp_rect.Width)
                    m.Y = CSng((Math.Min(mouse_p.Y, e.Y) - disp_rect.Y) / disp_rect.Height)
                    m.Width = CSng(Math.Abs(e.X - mouse_p.X) / disp_rect.Width)
                    m.Height = CSng(Math.Abs(e.Y - mouse_p.Y) / disp_rect.Height)
                Case size_states.move
                    ' Moves by the delta since the last accepted point, as mouse_p advances after
                    ' each committed step.
                    m.X += CSng((e.X - mouse_p.X) / disp_rect.Width)
                    m.Y += CSng((e.Y - mouse_p.Y) / disp_rect.Height)
                Case size_states.sizeN
                    m.Height += CSng((mouse_p.Y - e.Y) / disp_rect.Height)
                    ' Y comes from the old mask so the bottom edge stays put; a proportional width
                    ' grows to the right from X.
                    m.Y = maska.Y + maska.Height - m.Height
                    If mask_proportions > 0 And mask_proportionally Then m.Width = m.Height * wsp_prop()
                Case size_states.sizeS
                    m.Height += CSng((e.Y - mouse_p.Y) / disp_rect.Height)
                    If mask_proportions > 0 And mask_proportionally Then m.Width = m.Height * wsp_prop()
                Case size_states.sizeW
                    m.Width += CSng((mouse_p.X - e.X) / disp_rect.Width)
                    ' X comes from the old mask so the right edge stays put.
                    m.X = maska.X + maska.Width - m.Width
                    If mask_proportions > 0 And mask_proportionally Then m.Height = m.Width / wsp_prop()
                Case size_states.sizeE
                    m.Width += CSng((e.X - mouse_p.X) / disp_rect.Width)
                    If mask_proportions > 0 And mask_proportionally Then m.Height = m.Width / wsp_prop()
                Case size_states.rotate
                    ' The centre of the unrotated mask is also the point it rotates about.
                    Dim maska_s As Point = New Point(CInt(mask_disp_rect.X + mask_disp_rect.Width / 2), CInt(mask_disp_rect.Y + mask_disp_rect.Height / 2))
                    Dim ko As PointF = kart_to_bieg(mouse_p, maska_s)
                    'różnica kątów mouse_p i e względem środka maski = kąt obrotu
                    Dim kn As PointF = kart_to_bieg(p, maska_s)
                    ' A step with either point within r_min of the centre is dropped without
                    ' advancing mouse_p.
                    If ko.X < r_min Or kn.X < r_min Then
                        dobrze = False
                    Else
                        ' IEEERemainder folds the difference into -180..180, so crossing Atan2's
                        ' ±180 seam turns 179 to -179 into a 2 degree step instead of -358.
                        MaskAngle += CSng(Math.IEEERemainder(kn.Y - ko.Y, 360))
                        Me.normalizuj_kat_maski()
                        Cursor = kat_to_cursor(135)
                    End If
            End Select
            ' While rotated the bounds check is skipped; otherwise a step that would push any edge
            ' outside 0..1 is refused and mouse_p stays, so the mask halts at the image border.
            If (m.X >= 0 And m.X <= 1 And m.Y >= 0 And m.Y <= 1 And m.Right >= 0 And m.Right <= 1 And m.Bottom >= 0 And m.Bottom <= 1) _
             Or kat_maski <> 0 Then
                Mask = m
                MyBase.OnValidated(New EventArgs)
            Else
                dobrze = False
            End If
            ' For no_mask the anchor never moves, keeping the first corner fixed.
            If Not size_state = size_states.no_mask And dobrze Then mouse_p = p
        End If
    End Sub

    ''' <summary>
    ''' One shift of 180 folds angles from -270 up to below 360 into -90 up to below 180; a
    ''' rectangle turned 180 about its centre covers the same area.
    ''' </summary>
    Private Sub normalizuj_kat_maski()
        If kat_maski >= 180 Then
            MaskAngle -= 180
        ElseIf kat_maski < -90 Then
            MaskAngle += 180
        End If
    End Sub

    Private Sub WelnonexPictureBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' Only the drag started in Stany.Kadrowanie is ended here; without a mask the Hand cursor
        ' stays to invite drawing one.
        If Stan <> Stany.Kadrowanie Then Exit Sub
        If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
        If Not maska.IsEmpty Then Cursor = Cursors.Arrow
        mouse_p = Nothing
    End Sub

    Private Sub WelnonexPictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        If Stan = Stany.Kadrowanie Then
            ' Repaint so paint_ shows the handles.
            kadrowanie_aktywne = True
            If maska.IsEmpty Then
                Cursor = Cursors.Hand
            Else
                Cursor = Cursors.Arrow
                Invalidate()
            End If
        Else
            Cursor = Cursors.Arrow
        End If
    End Sub

    Private Sub WelnonexPictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        If Stan <> Stany.Kadrowanie Then Exit Sub
        ' Repaint so the handles disappear.
        kadrowanie_aktywne = False
        If Not maska.IsEmpty Then Invalidate()
    End Sub

#End Region

#Region "private"

    Private Sub przelicz_hot_spots()
        ' Before the first paint disp_rect is fitted to the whole image like paint_ does, so
        ' handles exist at once; this needs an image.
        If disp_rect.IsEmpty Then
            Dim _min As Double = Math.Min(Me.Width / Image.Width, Me.Height / Image.Height)
            disp_rect.Width = CInt(Image.Width * _min)
            disp_rect.Height = CInt(Image.Height * _min)
            disp_rect.X = CInt((Me.Width - disp_rect.Width) / 2)
            disp_rect.Y = CInt((Me.Height - disp_rect.Height) / 2)
        End If
        Dim mask_disp_rect As Rectangle = maska_na_disp()
        Dim maska_r As Rectangle = maska_na_rect(maska, disp_rect)
        ' Each handle is a square centred on an edge midpoint or corner of the unrotated mask,
        ' then turned with kat_maski about the mask centre so it follows the drawn outline.
        hspot_N = Me.rotate_rectangle(New Rectangle(mask_disp_rect.X + CInt(mask_disp_rect.Width / 2) - marker_dxy, mask_disp_rect.Y - marker_dxy, 2 * marker_dxy, 2 * marker_dxy), kat_maski, maska_r)
        hspot_S = Me.rotate_rectangle(New Rectangle(mask_disp_rect.X + CInt(mask_disp_rect.Width / 2) - marker_dxy, mask_disp_rect.Y + mask_disp_rect.Height - marker_dxy, 2 * marker_dxy, 2 * marker_dxy), kat_maski, maska_r)
        hspot_W = Me.rotate_rectangle(New Rectangle(mask_disp_rect.X - marker_dxy, mask_disp_rect.Y + CInt(mask_disp_rect.Height / 2) - marker_dxy, 2 * marker_dxy, 2 * marker_dxy), kat_maski, maska_r)
        hspot_E = Me.rotate_rectangle(New Rectangle(mask_disp_rect.X + mask_disp_rect.Width - marker_dxy, mask_disp_rect.Y + CInt(mask_disp_rect.Height / 2) - marker_dxy, 2 * marker_dxy, 2 * marker_dxy), kat_maski, maska_r)
        hspot_NE = Me.rotate_rectangle(New Rectangle(mask_disp_rect.Right - marker_dxy, mask_disp_rect.Y - marker_dxy, 2 * marker_dxy, 2 * marker_dxy), kat_maski, maska_r)
        hspot_SW = Me.rotate_rectangle(New Rectangle(mask_disp_rect.X - marker_dxy, mask_disp_rect.Bottom - marker_dxy, 2 * marker_dxy, 2 * marker_dxy), kat_maski, maska_r)
    End Sub

    Private Function image_rectF() As RectangleF
        Return Image.GetBounds(GraphicsUnit.Pixel)
    End Function

    ''' <summary>
    ''' Rounds the pixel bounds from GetBounds to integers.
    ''' </summary>
    Private Function image_rect() As Rectangle
        Dim _rect As RectangleF = image_rectF()
        Return New Rectangle(CInt(_rect.X), CInt(_rect.Y), CInt(_rect.Width), CInt(_rect.Height))
    End Function

    ''' <summary>
    ''' Maps fractions onto _r: mask (0.25, 0.25, 0.5, 0.5) on (0, 50, 400, 200) gives (100, 100,
    ''' 200, 100).
    ''' </summary>
    Private Function maska_na_rect(ByVal _m As RectangleF, ByVal _r As Rectangle) As Rectangle
        'zwraca prostokąt na _r
        Return New Rectangle(CInt(_m.X * _r.Width + _r.X), CInt(_m.Y * _r.Height + _r.Y), CInt(_m.Width * _r.Width), CInt(_m.Height * _r.Height))
    End Function

    Private Function maska_na_rect(ByVal _m As RectangleF, ByVal _r As RectangleF) As Rectangle
        'zwraca prostokąt na _r
        Return New Rectangle(CInt(_m.X * _r.Width + _r.X), CInt(_m.Y * _r.Height + _r.Y), CInt(_m.Width * _r.Width), CInt(_m.Height * _r.Height))
    End Function

    Private Function maska_na_disp() As Rectangle
        Return maska_na_rect(maska, disp_rect)
    End Function

    Private Function maska_na_image() As Rectangle
        Return maska_na_rect(maska, image_rect())
    End Function

    ''' <summary>
    ''' The reverse mapping, against the image's pixel size with no offset.
    ''' </summary>
    Private Function rect_na_maska(ByVal _rect As Rectangle) As RectangleF

        Return New RectangleF(CSng(_rect.X / Image.Width), CSng(_rect.Y / Image.Height), CSng(_rect.Width / Image.Width), CSng(_rect.Height / Image.Height))
    End Function

    ''' <summary>
    ''' Ratio in fraction units, which differ from pixels by the image's aspect; returns 0 with no
    ''' image.
    ''' </summary>
    Private Function wsp_prop() As Single
        If Image Is Nothing Then Return 0 'maska nie ograniczana proporcjami obrazu
        Return mask_proportions / Image.Width * Image.Height
    End Function

    ''' <summary>
    ''' Rotates _r about its own centre.
    ''' </summary>
    Private Function rotate_rectangle(ByVal _r As Rectangle, ByVal _angle As Single) As GraphicsPath
        Return rotate_rectangle(_r, _angle, _r)
    End Function

    ''' <summary>
    ''' Rotates _r about the centre of _rect_centr.
    ''' </summary>
    Private Function rotate_rectangle(ByVal _r As Rectangle, ByVal _angle As Single, ByVal _rect_centr As Rectangle) As GraphicsPath
        Return Me.rotate_rectangle(New RectangleF(CSng(_r.X), CSng(_r.Y), CSng(_r.Width), CSng(_r.Height)), _angle, New PointF(CSng(_rect_centr.X + _rect_centr.Width / 2), CSng(_rect_centr.Y + _rect_centr.Height / 2)))
    End Function

    Private Function rotate_rectangle(ByVal _r As RectangleF, ByVal _angle As Single, ByVal _rect_centr As RectangleF) As GraphicsPath
        Return Me.rotate_rectangle(_r, _angle, New PointF(_rect_centr.X + _rect_centr.Width / 2, _rect_centr.Y + _rect_centr.Height / 2))
    End Function

    Private Function rotate_rectangle(ByVal _r As RectangleF, ByVal _angle As Single, ByVal _centr As PointF) As GraphicsPath
        'obraca prostokąt _r wokół _centr o _angle, zwraca GraphicsPath
        Dim pkt(3) As Point
        ' Corners run top-left, bottom-left, bottom-right, top-right and are rounded to whole
        ' pixels before rotating.
        pkt(0) = New Point(CInt(_r.X), CInt(_r.Y))
        pkt(1) = New Point(CInt(_r.X), CInt(_r.Bottom))
        pkt(2) = New Point(CInt(_r.Right), CInt(_r.Bottom))
        pkt(3) = New Point(CInt(_r.Right), CInt(_r.Y))

        Dim gpath As New GraphicsPath(pkt, New Byte() {CByte(1), 1, 1, 1})
        Dim m As New System.Drawing.Drawing2D.Matrix
        ' With the y axis pointing down, positive angles turn clockwise on screen.
        m.RotateAt(_angle, New PointF(_centr.X, _centr.Y))
        gpath.Transform(m)
        m.Dispose()

        Return gpath
    End Function

    Private Function path_contains(ByVal _rect_path As GraphicsPath, ByVal _p As Point) As Boolean
        ' Tests the axis-aligned bounds of the path, so a rotated handle's hit area is a little
        ' larger than its drawn shape.
        Return _rect_path.GetBounds.Contains(New PointF(CSng(_p.X), CSng(_p.Y)))
    End Function

    Private Function kat_to_cursor(ByVal _kat As Single) As Cursor
        ' Adding 180 keeps k positive for the mask angles allowed by normalizuj_kat_maski. With
        ' mask angle 30 and _kat 0, k is 150, which rounds to 135 and gives SizeNWSE.
        Dim k As Single = _kat - kat_maski + 180
        ' Raises k by 180 when negative; any value other than 0, 45, 90 or 135 after Mod 180
        ' throws.
        If k < 0 Then k += 180
        k = CSng(Math.Round(k / 45) * 45)
        ' Mod 180 folds 180 back to 0.
        k = k Mod 180 '_kat = 0 i _kat = 180 dają ten sam kursor
        Select Case k
            Case 0
                Return Cursors.SizeWE
            Case 45
                Return Cursors.SizeNESW
            Case 90
                Return Cursors.SizeNS
            Case 135
                Return Cursors.SizeNWSE
            Case Else
                Throw New InvalidOperationException("Niewłaściwy kąt.")
        End Select
    End Function

    ''' <summary>
    ''' X is the distance in pixels and Y is an angle in degrees, growing clockwise on screen. A
    ''' point 10 px left of the centre gives (10, 0); 10 px below gives (10, -90), 10 px above
    ''' (10, 90). Only differences between nearby calls are used.
    ''' </summary>
    Private Function kart_to_bieg(ByVal _rec As Point, ByVal _srodek As Point) As PointF
        'odwrotność Polar Coordinates. Jako X zwraca odległość, jako Y zwraca kąt
        Dim r As Double = Math.Sqrt((_rec.X - _srodek.X) ^ 2 + (_rec.Y - _srodek.Y) ^ 2)
        ' Too close to the centre: the angle is reported as 0, and MouseMove drops such steps.
        If r < r_min Then Return New PointF(CSng(r), 0)
        Dim dx As Double = _srodek.X - _rec.X
        Dim dy As Double = _srodek.Y - _rec.Y
        Dim fi As Double
        ' Atan2 returns -180..180, so a caller comparing angles must fold their difference.
        fi = System.Math.Atan2(dy, dx) * 180 / Math.PI
        Return New PointF(CSng(r), CSng(fi))
    End Function

#End Region

End Class
