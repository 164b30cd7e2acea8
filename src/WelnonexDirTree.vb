' Shows the logical drives as root nodes of a sorted tree and reads each folder's visible
' subfolders only when a node is expanded or a path search passes through it. Each new node
' carries one empty-text child as a placeholder; laduj_gdy_trzeba spots it and has laduj replace
' it with the real subfolders read through Dir. Path and Text both go through znajdz_sciezke,
' which walks the path one segment at a time from the roots and selects the node it finds. Each
' selection sends the node's full path to the GdzieStatus control's Text and to the linked
' WelnonexFileList's Path. LadujDyski has to run first, since it is the only method here that adds
' root nodes.
Imports System.IO
Imports Scripting
Imports System.Windows.Forms
Public Class WelnonexDirTree : Inherits System.Windows.Forms.TreeView
    Dim ikony As Zasoby
    Dim akt_sciezka_status As System.Windows.Forms.Control
    Dim lista_plikow As WelnonexFileList
    Public Sub New()
        MyBase.New()
        ' With sorting on, each level shows its nodes alphabetically whatever order they are added
        ' in; lookups go by text, so the order does not affect them.
        Me.Sorted = True
    End Sub
    ''' <summary>
    ''' Selects the first root node whose upper-cased text compares at or above "C:" as a string;
    ''' with roots "A:", "C:", "D:" that picks "C:". The Path setter calls it for an empty path.
    ''' </summary>
    Public Overloads Sub Init(ByVal _dysk As Char)
        Dim n As TreeNode = Nothing
        For Each n In Me.Nodes
            If n.Text.ToUpper >= "C:" Then Exit For
        Next
        Me.SelectedNode = n
    End Sub
    <System.ComponentModel.Category("Behavior")> _
    Public Property GdzieStatus() As System.Windows.Forms.Control
        Get
            Return akt_sciezka_status
        End Get
        Set(ByVal tm As System.Windows.Forms.Control)
            akt_sciezka_status = tm
        End Set
    End Property
    <System.ComponentModel.Category("Behavior")> _
    Public Property ListaPlikow() As WelnonexFileList
        Get
            Return lista_plikow
        End Get
        Set(ByVal tm As WelnonexFileList)
            lista_plikow = tm
        End Set
    End Property
    <System.ComponentModel.Browsable(False), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Overloads ReadOnly Property Nodes() As System.Windows.Forms.TreeNodeCollection
        Get
            Return MyBase.Nodes
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public Property Path() As String
        Get
            ' With no selection the path is an empty string, which the file list's Path setter
            ' treats as nothing to load.
            If IsNothing(Me.SelectedNode) Then Return ""
            ' FullPath joins node texts with the tree's PathSeparator; drive roots hold texts like
            ' "C:", so with the default separator a folder node gives "C:\Windows".
            Return Me.SelectedNode.FullPath
        End Get
        Set(ByVal tm As String)
            ' In the designer nothing is searched; the jump still copies the current Path into the
            ' base Text.
            If DesignMode Then GoTo EndSet
            ' An empty path selects a drive through Init instead of searching.
            If tm = "" Then Init(" "c) : GoTo EndSet
            ' Updating is suspended so the tree does not redraw while the search loads nodes level
            ' by level.
            Me.BeginUpdate()
            Me.znajdz_sciezke(tm)
            Me.EndUpdate()
EndSet:
            ' The base Text takes the resulting selection, not the input, so after a failed search
            ' it still holds the previous path.
            MyBase.Text = Path
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property Text() As String
        Get
            Return Path
        End Get
        Set(ByVal tm As String)
            ' The base Text is set first so the designer keeps the value; outside design mode Path
            ' then searches and overwrites the base Text with the path actually selected.
            MyBase.Text = tm
            If DesignMode Then Return
            Me.Path = tm
        End Set
    End Property
    Private Sub WelnonexDirTree_AfterSelect(ByVal sender As Object, _
                        ByVal e As System.Windows.Forms.TreeViewEventArgs) _
                        Handles Me.AfterSelect
        ' Setting SelectedNode anywhere, including inside znajdz_sciezke, raises this handler, so
        ' the status control and the file list follow every selection.
        If Not akt_sciezka_status Is Nothing Then akt_sciezka_status.Text = Path
        If Not lista_plikow Is Nothing AndAlso TypeOf lista_plikow Is WelnonexFileList Then
            ' The file list reads the whole directory in its Path setter.
            lista_plikow.Path = Path
        End If
    End Sub
    Private Sub WelnonexDirTree_AfterExpand(ByVal sender As Object, _
                   ByVal e As System.Windows.Forms.TreeViewEventArgs) _
                   Handles Me.AfterExpand
        ' Loading runs before the icon test, so a folder found to have no visible subfolders keeps
        ' image 4 after expanding.
        laduj_gdy_trzeba(e.Node)
        ' Images 0 to 3 belong to drive nodes and are never switched here; folder nodes move
        ' between 4 when collapsed and 5 when expanded with children.
        If e.Node.ImageIndex > 3 And e.Node.Nodes.Count > 0 Then
            e.Node.ImageIndex = 5
            e.Node.SelectedImageIndex = 5
        End If
    End Sub
    Private Sub WelnonexDirTree_AfterCollapse(ByVal sender As Object, _
                   ByVal e As System.Windows.Forms.TreeViewEventArgs) _
                   Handles Me.AfterCollapse
        If e.Node.ImageIndex > 3 Then
            e.Node.ImageIndex = 4
            e.Node.SelectedImageIndex = 4
        End If
    End Sub
    Public Sub LadujDyski()
        If DesignMode Then Return
        ' The FileSystemObject is created by its ProgID and cast to the interop type; it is used
        ' only to read each drive's type for the icon.
        Dim fso As Scripting.FileSystemObject = CType(CreateObject("Scripting.FileSystemObject"), Scripting.FileSystemObject)
        Dim nowy_fld As TreeNode
        ' Each call builds a new Zasoby; the image indexes set on nodes refer to its DyskiPliki16
        ' list.
        Me.ikony = New Zasoby
        Me.ImageList = Me.ikony.DyskiPliki16
        For Each dr As String In System.IO.Directory.GetLogicalDrives
            ' GetLogicalDrives returns roots like "C:\"; keeping two characters gives "C:", which
            ' becomes the node text and the first segment znajdz_sciezke has to match.
            dr = dr.Substring(0, 2)
            nowy_fld = nowy_node(dr)
            Dim dysk As Scripting.Drive = fso.GetDrive(dr)
            ' Removable drives get image 0, remote ones 2 and CD-ROM 3; fixed, RAM-disk, unknown
            ' and any other type get 1.
            Select Case dysk.DriveType
                Case Scripting.DriveTypeConst.UnknownType
                    nowy_fld.ImageIndex = 1
                Case Scripting.DriveTypeConst.Removable
                    nowy_fld.ImageIndex = 0
                Case Scripting.DriveTypeConst.Fixed
                    nowy_fld.ImageIndex = 1
                Case Scripting.DriveTypeConst.Remote
                    nowy_fld.ImageIndex = 2
                Case Scripting.DriveTypeConst.CDRom
                    nowy_fld.ImageIndex = 3
                Case Scripting.DriveTypeConst.RamDisk
                    nowy_fld.ImageIndex = 1
                Case Else
                    nowy_fld.ImageIndex = 1
            End Select
            nowy_fld.SelectedImageIndex = nowy_fld.ImageIndex
            Me.Nodes.Add(nowy_fld)
        Next
    End Sub

    ''' <summary>
    ''' A text with a colon after its first character is a drive root and starts with image 1; any
    ''' other text is a folder with image 4. The empty child gives the node an expand button before
    ''' its folder has been read, and laduj_gdy_trzeba reads exactly that one empty child as not yet
    ''' loaded.
    ''' </summary>
    Private Function nowy_node(ByVal _fld As String) As TreeNode
        Dim nowy_fld As New TreeNode(_fld)
        If _fld.IndexOf(":") > 0 Then
            nowy_fld.ImageIndex = 1
            nowy_fld.SelectedImageIndex = 1
        Else
            nowy_fld.ImageIndex = 4
            nowy_fld.SelectedImageIndex = 4
        End If
        nowy_fld.Nodes.Add("")
        Return nowy_fld
    End Function

    Private Function znajdz_sciezke(ByVal _sciezka As String) As System.Windows.Forms.TreeNode
        ' The path is split on the platform separator, so "C:\Windows\System32" gives "C:",
        ' "Windows" and "System32", and each segment must equal a node text when case is ignored.
        Dim tablica_folderow() As String = _sciezka.Split(System.IO.Path.DirectorySeparatorChar)
        ' The walk starts at the tree itself, so the first segment is looked up among the drive
        ' roots.
        Dim wezel As Object = Me
        For Each tfld As String In tablica_folderow
            wezel = znajdz_folder(wezel, tfld)
            If wezel Is Nothing Then
                ' A segment that is not found stops the walk with a message naming the whole input
                ' path; the selection stays as it was, and nodes loaded on the way stay loaded.
                Uwaga("B³êdna " & ChrW(&H9C) & "cie¿ka ^+" & _sciezka & "^-.")
                Return Nothing
            End If
        Next
        If TypeOf wezel Is TreeNode Then
            ' Selecting raises AfterSelect, which passes the path on; the found node is not
            ' expanded.
            Me.SelectedNode = CType(wezel, TreeNode)
            Return CType(wezel, TreeNode)
        End If
        Return Nothing
    End Function
    Private Function laduj_gdy_trzeba(ByVal _node As Object) As Boolean
        ' The tree's own roots are added by LadujDyski, so the tree never needs loading.
        If _node Is Me Then Return True
        Dim n As TreeNode = CType(_node, TreeNode)
        ' Only a single child with empty text counts as the placeholder; any other set of children
        ' counts as loaded, including none at all.
        If n.Nodes.Count = 1 AndAlso n.Nodes(0).Text = "" Then
            Return laduj(n)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the child of a tree or node whose text matches _fld when case is ignored, reading
    ''' the node's folders first if needed. A failed read returns Nothing, which znajdz_sciezke
    ''' reports as a wrong path.
    ''' </summary>
    Private Function znajdz_folder(ByVal _node As Object, ByVal _fld As String) As TreeNode
        Dim znaleziony As TreeNode = Nothing
        Dim czy_znaleziono As Boolean = False
        Dim nn As TreeNodeCollection
        If TypeOf _node Is TreeView Then
            nn = CType(_node, TreeView).Nodes
        Else
            nn = CType(_node, TreeNode).Nodes
        End If
        If laduj_gdy_trzeba(_node) = False Then Return Nothing
        ' The loop variable is declared outside the loop, so czy_znaleziono is what tells a real
        ' match from whatever node the loop leaves in znaleziony.
        For Each znaleziony In nn
            If znaleziony.Text.ToUpper = _fld.ToUpper Then
                czy_znaleziono = True
                Exit For
            End If
        Next
        If czy_znaleziono Then Return znaleziony
        Return Nothing
    End Function

    Private Function laduj(ByVal _n As TreeNode) As Boolean
        If Not _n Is Nothing Then
            ' The placeholder is cleared before reading; if the read fails the node keeps no
            ' children, and laduj_gdy_trzeba then counts it as loaded and does not read it again.
            _n.Nodes.Clear()
        End If
        Dim sciezka As String
        Dim nazwa As String
        Dim folder As System.IO.FileInfo
        sciezka = DodajPalke(_n.FullPath)
        Try
            ' Each Dir() below continues the most recent Dir search, so nothing inside the loop
            ' may start another Dir search.
            nazwa = Dir(sciezka & "*.*", FileAttribute.Directory)
        Catch ex As Exception
            ' Any exception from starting the search is reported with the node's path, and the
            ' False result makes znajdz_folder return Nothing.
            Uwaga("B³êdna " & ChrW(&H9C) & "cie¿ka lub nie istniej¹cy dysk: ^+" & _n.FullPath & "^-.")
            Return False
        End Try
        While nazwa > ""
            folder = New System.IO.FileInfo(sciezka & nazwa)
            ' Only directories without the Hidden and System attributes get nodes: "Not attributes
            ' And Hidden" is nonzero exactly when the Hidden bit is clear, and the same holds for
            ' System.
            If (folder.Attributes And FileAttributes.Directory) > 0 And (Not folder.Attributes And FileAttributes.Hidden) > 0 And (Not folder.Attributes And FileAttributes.System) > 0 Then
                _n.Nodes.Add(nowy_node(nazwa))
            End If
            nazwa = Dir()
        End While
        Return True
    End Function

End Class
