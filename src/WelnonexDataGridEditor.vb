''' <summary>
''' Dane przyjęcia wartości w edytorze komórki siatki.
''' </summary>
Public Class AcceptEventArgs
    Inherits EventArgs
    Public ReadOnly Value As Object

    Public Sub New(ByVal _value As Object)
        Value = _value
    End Sub
End Class

''' <summary>
''' Pole edycji komórki siatki z rozwijanym edytorem. Pole pokazuje tekst wartości komórki
''' (DisplayString) i przycisk z obrazkiem. Przycisk, klawisz F4 albo pisanie w polu tylko do
''' odczytu (GridCellReadOnly) rozwija edytor (Editor) pod polem, w oknie bez ramki będącym
''' kontrolką siatki; gdy pod polem brak miejsca, okno staje nad nim. OnChange przyjmuje wartość i
''' przekazuje ją kolumnie zdarzeniem Change, Delete w polu tylko do odczytu zgłasza DeleteValue.
''' Utrata fokusu przez edytor i zatwierdzenie komórki kończą edycję (KoniecEdycji), Escape zwija
''' edytor bez przyjmowania wartości.
''' </summary>
<System.ComponentModel.ToolboxItem(False)> _
Public Class WelnonexDataGridEditor
    Inherits Control

    Private WithEvents pole As New TextBox
    Private WithEvents przycisk As New Button
    Private WithEvents edytor As Control
    Private okno As New OknoEdytora
    Private wartosc As Object
    Private rozwiniety As Boolean
    Private szer_edytora As Integer
    Private wys_edytora As Integer = 100

    Public Event EditorVisibleChanged As EventHandler
    Public Event DeleteValue As EventHandler
    ''' <summary>
    ''' Zgłaszane przez OnChange z przyjętą wartością.
    ''' </summary>
    Public Event Change(ByVal sender As Object, ByVal e As AcceptEventArgs)

    Public Sub New(ByVal _editor As Control, ByVal _obraz As Image, ByVal _tekst As String)
        edytor = _editor
        pole.BorderStyle = BorderStyle.None
        pole.ReadOnly = True
        pole.BackColor = SystemColors.Window
        pole.Dock = DockStyle.Fill
        przycisk.Image = _obraz
        przycisk.Text = _tekst
        przycisk.Dock = DockStyle.Right
        przycisk.Width = 18
        przycisk.TabStop = False
        Controls.Add(pole)
        Controls.Add(przycisk)
        okno.Visible = False
        okno.Controls.Add(edytor)
    End Sub

    Public ReadOnly Property Editor() As Control
        Get
            Return edytor
        End Get
    End Property

    ''' <summary>
    ''' Szerokość rozwiniętego edytora; 0 oznacza szerokość pola.
    ''' </summary>
    Public Property EditorWidth() As Integer
        Get
            If szer_edytora > 0 Then Return szer_edytora
            Return Width
        End Get
        Set(ByVal Value As Integer)
            szer_edytora = Value
        End Set
    End Property

    Public Property EditorHeight() As Integer
        Get
            Return wys_edytora
        End Get
        Set(ByVal Value As Integer)
            wys_edytora = Value
        End Set
    End Property

    Public ReadOnly Property EditorVisible() As Boolean
        Get
            Return rozwiniety
        End Get
    End Property

    ''' <summary>
    ''' Gdy True, w polu nie można pisać: wartość zmienia tylko edytor, a pisanie go rozwija.
    ''' </summary>
    Public Property GridCellReadOnly() As Boolean
        Get
            Return pole.ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            pole.ReadOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Wartość komórki; pole pokazuje jej DisplayString.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property Value() As Object
        Get
            Return wartosc
        End Get
        Set(ByVal Value As Object)
            wartosc = Value
            pole.Text = DisplayString(Value)
        End Set
    End Property

    Public Overridable Function DisplayString(ByVal _val As Object) As String
        If IsNothing(_val) OrElse IsDBNull(_val) Then Return ""
        Return _val.ToString
    End Function

    Public Overridable Sub Clear()
        Value = Nothing
    End Sub

    ''' <summary>
    ''' Rozmiar okna edytora wyliczony z proponowanego (EditorWidth x EditorHeight).
    ''' </summary>
    Protected Overridable Function OnWindowSize(ByVal _size As Size) As Size
        Return _size
    End Function

    ''' <summary>
    ''' Przyjęcie wartości: pole pokazuje ją, a kolumna zapisuje do komórki (zdarzenie Change).
    ''' </summary>
    Protected Overridable Sub OnChange(ByVal e As AcceptEventArgs)
        Value = e.Value
        RaiseEvent Change(Me, e)
    End Sub

    ''' <summary>
    ''' Koniec edycji komórki: tekst wpisany w pole (gdy nie jest tylko do odczytu) zostaje przyjęty,
    ''' edytor jest zwijany.
    ''' </summary>
    Protected Friend Overridable Sub KoniecEdycji()
        If Not GridCellReadOnly AndAlso pole.Text <> DisplayString(wartosc) Then OnChange(New AcceptEventArgs(pole.Text))
        HideEditorBox()
    End Sub

    Private Sub rozwin()
        If rozwiniety OrElse Parent Is Nothing Then Exit Sub
        Dim r As Size = OnWindowSize(New Size(EditorWidth, EditorHeight))
        Dim y As Integer = Bottom
        If y + r.Height > Parent.ClientSize.Height AndAlso Top >= r.Height Then y = Top - r.Height
        If okno.Parent IsNot Parent Then Parent.Controls.Add(okno)
        okno.Bounds = New Rectangle(Left, y, r.Width, r.Height)
        edytor.Bounds = okno.ClientRectangle
        rozwiniety = True
        okno.Visible = True
        okno.BringToFront()
        RaiseEvent EditorVisibleChanged(Me, EventArgs.Empty)
        edytor.Focus()
    End Sub

    ''' <summary>
    ''' Zwija edytor bez przyjmowania wartości; fokus wraca do pola.
    ''' </summary>
    Public Sub HideEditorBox()
        If Not rozwiniety Then Exit Sub
        rozwiniety = False
        If okno.ContainsFocus AndAlso Visible Then pole.Focus()
        okno.Visible = False
        RaiseEvent EditorVisibleChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        pole.Focus()
    End Sub

    Private Sub przycisk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles przycisk.Click
        rozwin()
    End Sub

    Private Sub pole_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles pole.KeyDown
        If e.KeyCode = Keys.F4 Then
            rozwin()
            e.Handled = True
        ElseIf e.KeyCode = Keys.Delete AndAlso GridCellReadOnly Then
            RaiseEvent DeleteValue(Me, EventArgs.Empty)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Znak wpisany w pole tylko do odczytu rozwija edytor; edytor tekstowy dostaje ten znak.
    ''' </summary>
    Private Sub pole_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles pole.KeyPress
        If Not GridCellReadOnly OrElse Char.IsControl(e.KeyChar) Then Exit Sub
        rozwin()
        If TypeOf edytor Is TextBoxBase Then CType(edytor, TextBoxBase).AppendText(e.KeyChar)
        e.Handled = True
    End Sub

    Private Sub edytor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles edytor.KeyDown
        If e.KeyCode = Keys.Escape Then
            HideEditorBox()
            e.Handled = True
        End If
    End Sub

    Private Sub edytor_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles edytor.Leave
        If rozwiniety Then KoniecEdycji()
    End Sub

    ''' <summary>
    ''' Okno rozwiniętego edytora. Klawisze trafiają wprost do edytora, z pominięciem obsługi
    ''' klawiszy siatki (strzałki, Enter, Escape, Tab).
    ''' </summary>
    Private Class OknoEdytora
        Inherits Panel

        Protected Overrides Function ProcessKeyPreview(ByRef m As Message) As Boolean
            Return False
        End Function

        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            Return False
        End Function
    End Class
End Class
