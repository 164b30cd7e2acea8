''' <summary>
''' Works as a drop-down picker: clicking the button shows a borderless form, okno, just below it,
''' holding the WelnonexListBox, and the choice is committed when the list box is validated.
''' OnCreateControl must run first, because it places the list box in okno and finds the owning form
''' frm_gl, which OnClick uses for the height cap. Click is raised only after a value is stored in
''' Value, not on the click that opens the list. Escape, the list box losing focus, or leaving the
''' popup hides it.
''' </summary>
Public Class WelnonexListButton
    Inherits System.Windows.Forms.Button

    Public WithEvents ListBox As Welnonex.WelnonexListBox

    Sub New()
        MyBase.New()
        pokaz_pojedyncza_linie = True
        ' Both objects exist from construction, so CreateStandardColumns and DodajPozycje can fill
        ' the list before the button has a handle.
        ListBox = New Welnonex.WelnonexListBox
        okno = New System.Windows.Forms.Form
    End Sub


    Dim val As Object


    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Value() As Object
        Get
            Return val
        End Get
        Set(ByVal Value As Object)
            val = Value
        End Set
    End Property

    Dim drop_down_with As Integer
    <System.ComponentModel.Category("Appearance")> _
    Public Property DropDownWith() As Integer
        Get
            Return drop_down_with
        End Get
        Set(ByVal Value As Integer)
            drop_down_with = Value
        End Set
    End Property

    Dim pokaz_pojedyncza_linie As Boolean
    <System.ComponentModel.Category("Behavior"), _
    System.ComponentModel.DefaultValue(True)> _
    Public Property PokazPojedynczaLinie() As Boolean
        Get
            Return pokaz_pojedyncza_linie
        End Get
        Set(ByVal Value As Boolean)
            pokaz_pojedyncza_linie = Value
        End Set
    End Property

    Public Sub CreateStandardColumns()
        ListBox.CreateStandardColumns()
    End Sub

    Public Sub Clear()
        ListBox.Clear()
    End Sub

    Public Sub DodajPozycje(ByVal _wartosc As Object, ByVal _opis As String)
        ListBox.DodajPozycje(_wartosc, _opis)
    End Sub

    Private WithEvents frm_gl As System.Windows.Forms.Form
    Private WithEvents okno As System.Windows.Forms.Form
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        If Not Me.DesignMode() Then
            ' An empty list does nothing and raises no Click.
            If ListBox.Items.Count = 0 Then
                Return
            End If
            ' With one item and PokazPojedynczaLinie False, the only value is taken at once and
            ' Click is raised without showing the popup.
            If ListBox.Items.Count = 1 And Not pokaz_pojedyncza_linie Then
                val = ListBox.lista(0).Value
                MyBase.OnClick(e)
                Return
            End If
            Dim polozenie As System.Drawing.Point
            ' The position is recomputed on each click, since the button may have moved since
            ' OnCreateControl.
            polozenie = Me.PointToScreen(New System.Drawing.Point(0, 0))
            okno.Left = polozenie.X
            okno.Top = polozenie.Y + Me.Height
            ' DropDownWith is only a minimum: a value of 80 on a 120-pixel button gives a
            ' 120-pixel popup.
            okno.Width = drop_down_with
            If okno.Width < Me.Width Then
                okno.Width = Me.Width
            End If
            ' The extra 2 pixels allow for the single-line border, so ItemHeight 13 with 5 items
            ' gives 67, capped at the height of the form holding the button.
            okno.Height = Math.Min(ListBox.ItemHeight * ListBox.Items.Count + 2, frm_gl.Height)
            okno.Show()

            ' Focusing the list box is what later lets its Validated and LostFocus handlers commit
            ' the choice or hide the popup.
            ListBox.Focus()
        End If
    End Sub

    Private Sub ListBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox.Validated
        val = ListBox.Value
        Me.Focus()
        ' Click is raised here, after Value is stored, so Click handlers read the new choice.
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()

        If Not Me.DesignMode() Then
            ListBox.SelectionMode = System.Windows.Forms.SelectionMode.One
            ListBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            ListBox.Dock = System.Windows.Forms.DockStyle.Fill
            frm_gl = Me.FindForm
            okno.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            ' KeyPreview lets okno_KeyDown see Escape before the list box does, and the Owner set
            ' below keeps the popup above frm_gl.
            okno.KeyPreview = True
            okno.ShowInTaskbar = False
            okno.Controls.Add(ListBox)
            okno.Owner = frm_gl
            Dim polozenie As System.Drawing.Point
            polozenie = Me.PointToScreen(New System.Drawing.Point(0, 0))
            okno.Left = polozenie.X
            okno.Top = polozenie.Y + Me.Height
            ' Showing at zero size and hiding again creates the popup's window and the list box's
            ' handle before the first real drop-down; DoEvents then handles the messages this
            ' queued.
            okno.Width = 0
            okno.Height = 0
            okno.Show()
            okno.Hide()
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    Private Sub ListBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox.LostFocus
        schowaj()
    End Sub

    Private Sub frm_gl_KeyDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.KeyEventArgs) Handles frm_gl.KeyDown
        If e.KeyCode = System.Windows.Forms.Keys.Escape Then
            schowaj()
        End If

    End Sub

    Private Sub okno_KeyDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.KeyEventArgs) Handles okno.KeyDown
        If e.KeyCode = System.Windows.Forms.Keys.Escape Then
            okno.Hide()
        End If
    End Sub

    Private Sub okno_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles okno.Leave
        schowaj()
    End Sub

    ''' <summary>
    ''' Shared by the list box LostFocus, okno Leave and frm_gl Escape handlers, while okno_KeyDown
    ''' hides okno directly.
    ''' </summary>
    Private Sub schowaj()
        okno.Hide()
    End Sub
End Class
