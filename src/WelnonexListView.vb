Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Win32
''' <summary>
''' Adds column fitting and saving of column widths to a list view. The shared DopasujKolumny
''' overloads hand the columns, a target width and an array of SzerKolumn entries to
''' Kontrolki.dopasuj_kolumny. The instance methods call them with Me, and OnResize calls them on
''' every resize. Width persistence goes through IZapisywalnyDoRejestru: ZapiszDoRejestru writes the
''' index, text and width of user-sized columns as XML into one parameter, and CzytajZRejestru reads
''' it back, applies the widths that still fit and then refits the columns.
''' </summary>
Public Class WelnonexListView : Inherits ListView : Implements IZapisywalnyDoRejestru


    ''' <summary>
    ''' Passes a single entry for the last column with the value 0, so only that column is described
    ''' to the fitting routine.
    ''' </summary>
    Public Shared Sub DopasujOstatniaKolumne(ByVal _lv As ListView)
        If _lv Is Nothing OrElse _lv.Columns.Count = 0 Then Return
        DopasujKolumny(_lv, New SzerKolumn() {New SzerKolumn(_lv.Columns(_lv.Columns.Count - 1), 0)})
    End Sub
    Public Shared Sub DopasujKolumny(ByVal _lv As ListView)
        ' When no column uses relative width, ustal_liste_szer_wzgl returns Nothing, and Nothing
        ' is passed on.
        DopasujKolumny(_lv, ustal_liste_szer_wzgl(_lv))
    End Sub
    Public Shared Sub DopasujKolumny(ByVal _lv As ListView, ByVal _opis As SzerKolumn())
        If _lv Is Nothing OrElse _lv.Columns.Count = 0 Then Return
        ' The width handed over is the client width plus the vertical scroll bar width.
        Kontrolki.dopasuj_kolumny(_lv.Columns, _lv.ClientSize.Width + SystemInformation.VerticalScrollBarWidth, _opis)
    End Sub
    Public Sub DopasujOstatniaKolumne()
        DopasujOstatniaKolumne(Me)
    End Sub
    Public Sub DopasujKolumny()
        DopasujKolumny(Me)
    End Sub
    Public Sub DopasujKolumny(ByVal _opis As SzerKolumn())
        DopasujKolumny(Me, _opis)
    End Sub
    ''' <summary>
    ''' Collects the WelnonexColumnHeader columns set to relative width. It returns Nothing when
    ''' there are none.
    ''' </summary>
    Private Shared Function ustal_liste_szer_wzgl(ByVal _lv As ListView) As SzerKolumn()
        Dim lista As New ArrayList
        For Each clt As ColumnHeader In _lv.Columns
            ' Plain ColumnHeader columns and WelnonexColumnHeader columns with any other
            ' AutomatycznaSzerokosc setting are left out.
            If TypeOf clt Is WelnonexColumnHeader AndAlso CType(clt, WelnonexColumnHeader).AutomatycznaSzerokosc = AutomatycznaSzerokoscEnum.Wzglednie Then
                lista.Add(New SzerKolumn(clt, CType(clt, WelnonexColumnHeader).SzerokoscWzgledna))
            End If
        Next
        If lista.Count > 0 Then
            Return CType(lista.ToArray(GetType(SzerKolumn)), SzerKolumn())
        Else
            Return Nothing
        End If
    End Function


#Region " AutoDo/ZRejestru "
    Sub CzytajZRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String) _
    Implements IZapisywalnyDoRejestru.CzytajZRejestru
        Dim ds As New DsKontrolki
        Dim linia As String
        Dim indeks As Integer
        ' An empty or missing parameter skips parsing, but the columns are still refitted at the
        ' end.
        linia = _reg.PobParam(_nazwa & ":Kolumny")
        Dim sr As IO.StringReader = New IO.StringReader(linia)
        If linia > "" Then
            With ds
                Try
                    ' Any error while parsing or applying is swallowed; widths already applied
                    ' before it stay.
                    .ReadXml(sr)
                    ' A row applies only when its index is in range and the column at that index
                    ' has the stored text; a row with index 2 and name "Rozmiar" sets a width only
                    ' if column 2 is titled "Rozmiar".
                    For Each nkol As DsKontrolki.KolumnyRow In .Kolumny.Rows
                        indeks = nkol.IndexNZ
                        If indeks >= 0 And indeks < Me.Columns.Count Then
                            Dim col As ColumnHeader = Me.Columns(indeks)
                            If col.Text = nkol.NazwaNZ Then
                                Dim mozna_zmieniac As Boolean = True
                                If TypeOf col Is WelnonexColumnHeader Then
                                    ' Only columns sized by the user take saved widths; relative
                                    ' or other automatic columns keep their own.
                                    mozna_zmieniac = CType(col, WelnonexColumnHeader).AutomatycznaSzerokosc = AutomatycznaSzerokoscEnum.WgUzytkownika
                                End If
                                If mozna_zmieniac Then
                                    col.Width = nkol.SzerokoscNz
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End With
        End If
        ' OnResize refits the columns through DopasujKolumny after the saved widths are applied.
        Me.OnResize(Nothing)
    End Sub
    Sub ZapiszDoRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String) _
    Implements IZapisywalnyDoRejestru.ZapiszDoRejestru
        Dim ds As New DsKontrolki
        With ds
            Dim DataTableKolumny As DsKontrolki.KolumnyDataTable = .Kolumny
            For Each col As ColumnHeader In Me.Columns
                Dim mozna_zapisac As Boolean = True
                If TypeOf col Is WelnonexColumnHeader Then
                    ' The same rule as in CzytajZRejestru applies: plain ColumnHeader columns and
                    ' WgUzytkownika columns are saved, and other columns are not.
                    mozna_zapisac = CType(col, WelnonexColumnHeader).AutomatycznaSzerokosc = AutomatycznaSzerokoscEnum.WgUzytkownika
                End If
                If mozna_zapisac Then
                    Dim newkol As DsKontrolki.KolumnyRow = DataTableKolumny.NewKolumnyRow
                    newkol.Index = col.Index
                    newkol.Nazwa = col.Text
                    newkol.Szerokosc = col.Width
                    DataTableKolumny.Rows.Add(newkol)
                End If
            Next
            ' With no columns to save an empty string is stored, which CzytajZRejestru skips.
            If DataTableKolumny.Count = 0 Then
                _reg.ZapiszParam(_nazwa & ":Kolumny", "")
            Else
                Dim SB As New System.Text.StringBuilder
                Dim SW As New IO.StringWriter(SB)
                ' The whole dataset is written as XML into the string builder, and that text
                ' becomes the parameter value.
                .WriteXml(SW)
                _reg.ZapiszParam(_nazwa & ":Kolumny", SB.ToString)
            End If
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Columns are refitted before the base handler runs, on every size change.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        DopasujKolumny(Me)
        MyBase.OnResize(e)
    End Sub

End Class
