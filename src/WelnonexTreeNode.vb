''' <summary>
''' Tree node that stores a string tag and its depth (1 for a root, the parent's depth plus one
''' otherwise). It also keeps a slash-joined path of node texts from the root down to itself.
''' </summary>
Public Class WelnonexTreeNode
   Inherits Windows.Forms.TreeNode

   Public Sciezka As String, Poziom As Integer

   Public Sub New(ByVal tekst_ As String, ByVal tag_ As String, ByVal rodzic_ As WelnonexTreeNode)
      MyBase.New(tekst_)

      Me.Tag = tag_
      If rodzic_ Is Nothing Then
         Me.Poziom = 1
         Me.Sciezka = Me.Text
      Else
         Me.Poziom = rodzic_.Poziom + 1
         Me.Sciezka = rodzic_.Sciezka & "/" & Me.Text
      End If
   End Sub

End Class
