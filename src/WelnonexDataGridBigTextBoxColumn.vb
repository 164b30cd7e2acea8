''' <summary>
''' Grid column whose editor is a WelnonexDataGridTextBox that stays open when focus leaves it.
''' Every text change is copied into the editor's Value. DropDownLines is read from and written to
''' the editor.
''' </summary>
Public Class WelnonexDataGridBigTextBoxColumn
    Inherits WelnonexDataGridEditorColumn
    Private WithEvents edit_box As WelnonexDataGridTextBox
    Public Sub New()
        MyBase.New(New WelnonexDataGridTextBox)
        edit_box = Me.EditControl
        edit_box.AbortOnLostFocus = False
    End Sub
    <System.ComponentModel.Category("Display")> _
    Public Property DropDownLines() As Integer
        Get
            Return edit_box.DropDownLines
        End Get
        Set(ByVal Value As Integer)
            edit_box.DropDownLines = Value
        End Set
    End Property
    Private Sub edit_box_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles edit_box.TextChanged
        edit_box.Value = edit_box.Text
    End Sub
End Class
