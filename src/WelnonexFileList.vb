' Lists the files of one directory, one row per matching file, with columns for name, type
' description, size and modification date. Setting Path clears the list, reads the directory
' through Dir, keeps the files that match any mask from Filtr and fills the other columns
' according to the CoPokazac flags. CoPokazac hides a column by giving it width zero and reloads a
' list that has a path. Filtr only rebuilds the mask collection, so a new filter takes effect on
' the next Path, CoPokazac or Laduj call. WelnonexDirTree sets Path each time its selection
' changes.
Imports System.ComponentModel
Imports System.IO
Public Class WelnonexFileList : Inherits System.Windows.Forms.ListView
    <System.Flags()> _
        Enum CoPokazacEnum
            Nazwa = 1
            Opis = 2
            Rozmiar = 4
            DataModyfikacji = 8
        End Enum
    ''' <summary>
    ''' These are the widths a column gets back when its CoPokazac bit is set; a cleared bit gives
    ''' width 0.
    ''' </summary>
    Private Const szer_nazwa As Integer = 150
    Private Const szer_opis As Integer = 150
    Private Const szer_rozmiar As Integer = 80
    Private Const szer_data As Integer = 100
    Private Dim sciezka As String
    Private Dim filtr_ As String
    ''' <summary>
    ''' Holds the masks split out of filtr_; an empty collection means every file is listed.
    ''' </summary>
    Private Dim col_filtr As New Collection
    ''' <summary>
    ''' Starts as Nazwa only, so after construction the description, size and date columns keep
    ''' their full widths but get empty values until CoPokazac is set.
    ''' </summary>
    Private Dim co_pokazac As CoPokazacEnum

    Public Sub New()
        MyBase.New()
        chNazwa = New System.Windows.Forms.ColumnHeader()
        chNazwa.Text = "Nazwa"
        chNazwa.Width = szer_nazwa
        chOpis = New System.Windows.Forms.ColumnHeader()
        chOpis.Text = "Opis"
        chOpis.Width = szer_opis
        chRozmiar = New System.Windows.Forms.ColumnHeader()
        chRozmiar.Text = "Rozmiar"
        chRozmiar.Width = szer_rozmiar
        chData = New System.Windows.Forms.ColumnHeader()
        chData.Text = "Data modyfikacji"
        chData.Width = szer_data
        ' The column order here matches the order in which laduj_liste adds subitems: name,
        ' description, size, date.
        Me.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chNazwa, Me.chOpis, Me.chRozmiar, Me.chData})
        Me.lista_ikon = New ImageList
        Me.co_pokazac = CoPokazacEnum.Nazwa
    End Sub
    <Category("Behavior")> _
    <Description("Lista masek plików oddzielonych " & ChrW(&H9C) & "rednikami.")> _
    Public Property Filtr() As String
        Get
            Return Me.filtr_
        End Get
        Set(ByVal tm As String)
            ' Nothing compares as an empty string here, so a Nothing value is also stored as "".
            If tm > "" Then
                filtr_ = tm
            Else
                filtr_ = ""
            End If
            col_filtr = New Collection
            If filtr_.Length > 0 Then
                ' Masks are kept exactly as written between the semicolons, spaces included;
                ' "*.txt;*.doc" gives "*.txt" and "*.doc".
                Dim arr() As String = filtr_.Split(";"c)
                For Each pom As String In arr
                    col_filtr.Add(pom)
                Next
            End If
        End Set
    End Property
    <Category("Behavior")> _
    <Description("Informacje, które zostan¹ pokazane w trybie Details.")> _
    Public Property CoPokazac() As CoPokazacEnum
        Get
            Return co_pokazac
        End Get
        Set(ByVal tm As CoPokazacEnum)
            co_pokazac = tm
            Me.BeginUpdate()
            ' Only the Opis, Rozmiar and DataModyfikacji bits change widths; the name column keeps
            ' its width whatever the Nazwa bit says.
            If (co_pokazac And CoPokazacEnum.Opis) = 0 Then
                chOpis.Width = 0
            Else
                chOpis.Width = szer_opis
            End If
            If (co_pokazac And CoPokazacEnum.Rozmiar) = 0 Then
                chRozmiar.Width = 0
            Else
                chRozmiar.Width = szer_rozmiar
            End If
            If (co_pokazac And CoPokazacEnum.DataModyfikacji) = 0 Then
                chData.Width = 0
            Else
                chData.Width = szer_data
            End If
            ' A loaded list is read again, so a column switched on gets its values.
            If sciezka > "" Then laduj_liste(sciezka)
            Me.EndUpdate()
        End Set
    End Property
    <Browsable(False)> _
    Public Property Path() As String
        Get
            Return sciezka
        End Get
        Set(ByVal tm As String)
            sciezka = tm
            Me.BeginUpdate()
            ' An empty path leaves the current items in place.
            If sciezka > "" Then
                laduj_liste(sciezka)
            End If
            Me.EndUpdate()
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property FileName() As String
        Get
            If SelectedItems.Count > 0 Then
                ' Only the first selected item counts; its text is the bare file name that Dir
                ' returned.
                Return DodajPalke(Me.Path) & SelectedItems(0).Text
            End If
            Return ""
        End Get
    End Property
    Public Sub Laduj()
        ' Reads the current Path again, for example after Filtr has changed.
        laduj_liste(Path)
    End Sub
    Private Function laduj_liste(ByVal _sciezka As String) As Boolean
        ' The list is cleared before the read, so a failed read leaves it empty and only beeps.
        Me.Items.Clear()
        Dim plik_wl As String
        Try
            ' Dir() at the end of the loop continues this search, so nothing inside the loop may
            ' start another Dir search.
            plik_wl = Dir(DodajPalke(_sciezka) & "*.*", FileAttribute.Normal)
        Catch ex As Exception
            Beep()
            Return False
        End Try
        While plik_wl > ""
            Dim pasuje As Boolean = False
            Dim plik As FileInfo = New FileInfo(DodajPalke(_sciezka) & plik_wl)
            ' Directories that the search returns are skipped.
            If (plik.Attributes And FileAttributes.Directory) = 0 Then
                If col_filtr.Count > 0 Then
                    For Each fl As String In col_filtr
                        Dim kropka As Integer
                        Dim nazwa, rozsz As String
                        ' The mask is split at its last dot. The name part is matched against the
                        ' file name without its extension (the whole name for a mask without a dot),
                        ' and the part after the dot against the extension. For example, "a*.txt"
                        ' matches "abc.txt", and "readme" matches only a file named "readme" with no
                        ' extension. "*." accepts any extension.
                        kropka = fl.LastIndexOf(".")
                        If kropka = -1 Then
                            nazwa = fl : rozsz = ""
                        Else
                            nazwa = fl.Substring(0, kropka)
                            If kropka >= fl.Length - 1 Then
                                rozsz = ""
                            Else
                                rozsz = fl.Substring(kropka + 1)
                            End If
                        End If
                        ' With the mask "*.tx?", nazwa is "*" and rozsz is "tx?", so "Notes.TXT"
                        ' passes because "NOTES" Like "*" and ".TXT" Like ".TX?" both hold.
                        If If(kropka = -1, plik.Name, System.IO.Path.GetFileNameWithoutExtension(plik.Name)).ToUpper Like nazwa.ToUpper And (plik.Extension.ToUpper Like ("." & rozsz.ToUpper) _
                           Or rozsz = "") Then
                            pasuje = True
                            Exit For
                        End If
                    Next
                Else
                    ' With no masks every file matches.
                    pasuje = True
                End If
                If pasuje Then
                    Dim plik_lvi As New ListViewItem(plik_wl)
                    ' An empty subitem is still added when a bit is off, to keep the columns aligned.
                    If (Me.co_pokazac And CoPokazacEnum.Opis) > 0 Then
                        plik_lvi.SubItems.Add(znajdz_opis(plik_wl))
                    Else
                        plik_lvi.SubItems.Add("")
                    End If
                    If (Me.co_pokazac And CoPokazacEnum.Rozmiar) > 0 Then
                        ' The size is bytes divided by 1000 as a Double in the general format:
                        ' 1536 bytes show as "1.536 kb", with the decimal separator of the current
                        ' culture.
                        plik_lvi.SubItems.Add((plik.Length / 1000).ToString("G") & " kb")
                    Else
                        plik_lvi.SubItems.Add("")
                    End If
                    If (Me.co_pokazac And CoPokazacEnum.DataModyfikacji) > 0 Then
                        ' The short date uses the current culture's format and leaves out the
                        ' time.
                        plik_lvi.SubItems.Add(plik.LastWriteTime.ToShortDateString)
                    Else
                        plik_lvi.SubItems.Add("")
                    End If
                    plik_lvi.ImageIndex = znajdz_ikone(plik_wl)
                    Me.Items.Add(plik_lvi)
                End If
            End If
            plik_wl = Dir()
        End While
        Return True
    End Function
    ''' <summary>
    ''' Opens the registry key under HKEY_CLASSES_ROOT named by the file's extension, such as
    ''' ".txt", and returns what PobParam gives for an empty name. Any exception while opening the
    ''' key gives an empty description.
    ''' </summary>
    Private Function znajdz_opis(ByVal _plik As String) As String
        ' The FileInfo is built from the bare name only to read its extension; its full path is
        ' never used.
        Dim plik As New FileInfo(_plik)
        Dim rozszerzenie As String = plik.Extension
        Dim opis As TBListaParametrowReg
        Try
            opis = New TBListaParametrowReg(Microsoft.Win32.Registry.ClassesRoot, rozszerzenie)
        Catch
            Return ""
        End Try
        Return opis.PobParam("")
    End Function
    Private Function znajdz_ikone(ByVal _plik As String) As Integer
        Dim plik As New FileInfo(_plik)
        Dim rozszerzenie As String = plik.Extension
        Return -1
    End Function
    ''' <summary>
    ''' The column headers are created in the constructor; CoPokazac changes only their widths.
    ''' </summary>
    Private chNazwa As System.Windows.Forms.ColumnHeader
    Private chOpis As System.Windows.Forms.ColumnHeader
    Private chRozmiar As System.Windows.Forms.ColumnHeader
    Private chData As System.Windows.Forms.ColumnHeader
    Private lista_ikon As System.Windows.Forms.ImageList
End Class
