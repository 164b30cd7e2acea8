''' <summary>
''' Edytor komórki siatki w postaci rozwijanego, wielowierszowego pola tekstowego. Text to tekst
''' tego pola, a jego zmiany zgłasza TextChanged. Po rozwinięciu pole dostaje tekst wartości (Value);
''' Ctrl+Enter przyjmuje Value i zwija edytor. Przy utracie fokusu i zatwierdzeniu komórki Value
''' jest przyjmowane tylko, gdy tekst się zmienił, a AbortOnLostFocus jest False.
''' </summary>
<System.ComponentModel.ToolboxItem(False)> _
Public Class WelnonexDataGridTextBox
    Inherits WelnonexDataGridEditor
    Private WithEvents tekst As TextBox
    Private linie As Integer = 8
    Private porzuc As Boolean = True
    Private poczatek As String

    Public Sub New()
        MyBase.New(New TextBox, New Zasoby().Rozne.Images(0), "")
        tekst = Me.Editor
        tekst.Multiline = True
        tekst.AcceptsReturn = True
        tekst.ScrollBars = ScrollBars.Vertical
        DropDownLines = linie
    End Sub

    Public Property AbortOnLostFocus() As Boolean
        Get
            Return porzuc
        End Get
        Set(ByVal Value As Boolean)
            porzuc = Value
        End Set
    End Property

    ''' <summary>
    ''' Liczba wierszy tekstu widocznych w rozwiniętym edytorze; wyznacza EditorHeight.
    ''' </summary>
    Public Property DropDownLines() As Integer
        Get
            Return linie
        End Get
        Set(ByVal Value As Integer)
            linie = Value
            EditorHeight = tekst.Font.Height * linie + 6
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return tekst.Text
        End Get
        Set(ByVal Value As String)
            tekst.Text = Value
        End Set
    End Property

    Protected Friend Overrides Sub KoniecEdycji()
        If EditorVisible AndAlso Not porzuc AndAlso Text <> poczatek Then OnChange(New AcceptEventArgs(Value))
        MyBase.KoniecEdycji()
    End Sub

    Private Sub tekst_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tekst.TextChanged
        OnTextChanged(e)
    End Sub

    Private Sub tekst_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tekst.KeyDown
        If e.KeyCode = Keys.Enter AndAlso e.Control Then
            OnChange(New AcceptEventArgs(Value))
            HideEditorBox()
            e.Handled = True
        End If
    End Sub

    Private Sub WelnonexDataGridTextBox_EditorVisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.EditorVisibleChanged
        If EditorVisible Then
            poczatek = DisplayString(Value)
            Text = poczatek
            tekst.SelectionStart = poczatek.Length
        End If
    End Sub
End Class
