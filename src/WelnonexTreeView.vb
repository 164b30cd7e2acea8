' TreeView that selects nodes by a separator-delimited text path, by tag or by node text. It can
' save and restore the selected path through a TBListaParametrowReg, keyed by form type and
' control name. The shared methods work on any TreeView, and the instance members pass Me to them.
' SelectedPath reads FullPath and writes through SelectPath, so a saved path is read back with the
' same separator.
Imports System.ComponentModel

Public Class WelnonexTreeView
   Inherits TreeView

   '/////////////////////////////// obiektowo¶æ ///////////////////////////////
   ''' <summary>
   ''' Zaznacza wêze³ wg. ¶cie¿ki.
   ''' </summary>
   Public Shared Sub SelectPath(ByVal _tv As TreeView, ByVal _path As String)
      ' Each segment is matched, ignoring case, among the nodes of the current level, and a match
      ' moves the search down to that node's children. A segment with no match is skipped and the
      ' search stays on that level, so the deepest matched node is selected: with separator "\"
      ' and path "A\X\C", where A has a child C, C is selected.
      If _path = "" Then Exit Sub
      Dim lista() As String = _path.Split(_tv.PathSeparator)

      Dim kolekcja As TreeNodeCollection = _tv.Nodes
      If kolekcja Is Nothing OrElse kolekcja.Count = 0 Then Exit Sub

      Dim wezel As TreeNode = Nothing
      For Each nazwa As String In lista
         For Each temp As TreeNode In kolekcja
            If temp.Text.ToUpper = nazwa.ToUpper Then
               kolekcja = temp.Nodes
               wezel = temp
               Exit For
            End If
         Next
      Next
      If wezel IsNot Nothing Then _tv.SelectedNode = wezel
   End Sub

   Public Shared Sub SelectNode(ByVal _tv As TreeView, ByVal _tag As Object)
      Dim fnode As TreeNode = FindByTag(_tv, _tag)
      If fnode Is Nothing Then Exit Sub
      fnode.EnsureVisible()
      _tv.SelectedNode = fnode
   End Sub
   Protected Shared Function FindByTag(ByVal _tv As TreeView, ByVal _tag As Object) As TreeNode
      If _tag Is Nothing Then Return Nothing
      If _tv.Nodes Is Nothing OrElse _tv.Nodes.Count = 0 Then Return Nothing

      Return szukaj_tag(_tv.Nodes, _tag)
   End Function
   ''' <summary>
   ''' Searches depth-first, parent before children, and returns the first node whose Tag matches by
   ''' Object.Equals, so boxed numbers and strings compare by value.
   ''' </summary>
   Private Shared Function szukaj_tag(ByVal _wezly As TreeNodeCollection, ByVal _tag As Object) As TreeNode
      Dim znaleziony As TreeNode
      For Each x As TreeNode In _wezly
         If Object.Equals(x.Tag, _tag) Then Return x
         If x.Nodes.Count > 0 Then
            znaleziony = szukaj_tag(x.Nodes, _tag)
            If znaleziony IsNot Nothing Then Return znaleziony
         End If
      Next
      Return Nothing
   End Function
   ''' <summary>
   ''' Unlike SelectPath, matching here is case-sensitive and covers every level, returning the
   ''' first match in depth-first order; EnsureVisible expands its parents.
   ''' </summary>
   Public Shared Sub SelectNode(ByVal _tv As TreeView, ByVal _text As String)
      If _text = "" Then Exit Sub
      If _tv.Nodes Is Nothing OrElse _tv.Nodes.Count = 0 Then Exit Sub

      Dim fnode As TreeNode = szukaj_text(_tv.Nodes, _text)
      If fnode IsNot Nothing Then
         fnode.EnsureVisible()
         _tv.SelectedNode = fnode
      End If
   End Sub
   Private Shared Function szukaj_text(ByVal _wezly As TreeNodeCollection, ByVal _text As String) As TreeNode
      Dim znaleziony As TreeNode
      For Each x As TreeNode In _wezly
         If x.Text = _text Then Return x
         If x.Nodes.Count > 0 Then
            znaleziony = szukaj_text(x.Nodes, _text)
            If znaleziony IsNot Nothing Then Return znaleziony
         End If
      Next
      Return Nothing
   End Function
   ''' <summary>
   ''' _tag is typed Object, so this call binds to the tag search even when a string is passed in.
   ''' </summary>
   Public Sub SelectNode(ByVal _tag As Object)
      WelnonexTreeView.SelectNode(Me, _tag)
   End Sub
   Public Function FindByTag(ByVal _tag As Object) As TreeNode
      Return WelnonexTreeView.FindByTag(Me, _tag)
   End Function


   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
   Public Property SelectedPath() As String
      Get
         If SelectedNode Is Nothing Then Return ""
         Return SelectedNode.FullPath
      End Get
      Set(ByVal Value As String)
         SelectPath(Me, Value)
      End Set
   End Property

   ''' <summary>
   ''' The key joins the form's full type name, the control Name and ":Path", so each tree on each
   ''' form type has its own entry. A tree that is not on a form saves nothing.
   ''' </summary>
   Public Sub SavePath(ByVal _reg As TBListaParametrowReg)
      If FindForm() Is Nothing Then Exit Sub
      _reg.ZapiszParam(FindForm.GetType.ToString & ":" & Name & ":Path", SelectedPath)
   End Sub

   Public Sub LoadPath(ByVal _reg As TBListaParametrowReg)
      If FindForm() Is Nothing Then Exit Sub
      Dim s As String = _reg.PobParam(FindForm.GetType.ToString & ":" & Name & ":Path")

      ' When the stored path is already selected, assigning it would not change the selection.
      ' AfterSelect is raised here so handlers still run; with no node selected there is none to
      ' report.
      If SelectedNode IsNot Nothing AndAlso SelectedPath = s Then
         OnAfterSelect(New TreeViewEventArgs(SelectedNode))
      Else
         SelectedPath = s
      End If
   End Sub

End Class
