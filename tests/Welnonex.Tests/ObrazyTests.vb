Imports System.Drawing.Drawing2D

''' <summary>
''' WelnonexPictureBox (maska myszą, zoom, zapis JPG) i WelnonexFileList (pliki folderu wg masek).
''' </summary>
Public Class ObrazyTests

    ''' <summary>Dostęp do procedur myszy kontrolki, tak jak wywołuje je system.</summary>
    Private Class Obraz : Inherits WelnonexPictureBox
        ''' <summary>
        ''' Down and up at the same point; klik is the Clicks count, so 2 stands for the second
        ''' click of a double click.
        ''' </summary>
        Public Sub Wcisnij(ByVal x As Integer, ByVal y As Integer, Optional ByVal przycisk As MouseButtons = MouseButtons.Left, Optional ByVal klik As Integer = 1)
            OnMouseDown(New MouseEventArgs(przycisk, klik, x, y, 0))
            OnMouseUp(New MouseEventArgs(przycisk, klik, x, y, 0))
        End Sub
        Public Sub Przeciagnij(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
            ' A drag has a single move event, straight to the end point.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
        End Sub
        Public Sub Wejdz()
            OnMouseEnter(EventArgs.Empty)
        End Sub
        ''' <summary>Punkt maski na ekranie (0..1 w osiach maski), obrócony o MaskAngle wokół jej środka.</summary>
        Public Function Punkt(ByVal fx As Single, ByVal fy As Single) As Point
            ' Mask holds fractions of the control, so it is scaled to pixels: mask (0.3, 0.2,
            ' 0.55, 0.6) on 400x200 is 120,40,220,120, and Punkt(0, 1) at angle 0 is (120, 160).
            Dim m As RectangleF = Mask
            Dim r As New RectangleF(m.X * Width, m.Y * Height, m.Width * Width, m.Height * Height)
            Dim p() As PointF = {New PointF(r.X + fx * r.Width, r.Y + fy * r.Height)}
            Dim mx As New Matrix
            mx.RotateAt(MaskAngle, New PointF(r.X + r.Width / 2, r.Y + r.Height / 2))
            mx.TransformPoints(p)
            Return Point.Round(p(0))
        End Function
    End Class

    ''' <summary>Obraz 400x200: górna połowa czerwona, dolna niebieska; kontrolka tej samej wielkości na pokazanej formie.</summary>
    Private Function NowyObraz(ByVal f As Form) As Obraz
        Dim bmp As New Bitmap(400, 200)
        Using gr As Graphics = Graphics.FromImage(bmp)
            gr.Clear(Color.Blue)
            gr.FillRectangle(Brushes.Red, 0, 0, 400, 100)
        End Using
        Dim pb As New Obraz With {.Image = bmp, .Location = New Point(0, 0), .Size = New Size(400, 200)}
        f.ClientSize = New Size(400, 200)
        f.Controls.Add(pb)
        f.Show()
        ' Refresh paints once before Stan switches the control to cropping.
        pb.Refresh()
        pb.Stan = WelnonexPictureBox.Stany.Kadrowanie
        Return pb
    End Function

    Private Shared Sub RownaMaska(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal m As RectangleF)
        ' Compares all four mask values at once with the tolerance comparer.
        Assert.Equal(New Single() {x, y, w, h}, New Single() {m.X, m.Y, m.Width, m.Height}, New Przybliz())
    End Sub

    Private Class Przybliz : Implements IEqualityComparer(Of Single)
        Public Overloads Function Equals(ByVal a As Single, ByVal b As Single) As Boolean Implements IEqualityComparer(Of Single).Equals
            ' 0.003 allows about one pixel of rounding: 1 px is 0.0025 of the 400 px width.
            Return Math.Abs(a - b) < 0.003
        End Function
        Public Overloads Function GetHashCode(ByVal a As Single) As Integer Implements IEqualityComparer(Of Single).GetHashCode
            ' Equality is approximate, so one constant hash keeps close values from being split by
            ' hashing and leaves the decision to Equals.
            Return 0
        End Function
    End Class

    <Fact>
    Public Sub Maska_myszka_rysowana_przesuwana_skalowana_obracana_i_zapisana()
        Using f As New Form
            Dim pb As Obraz = NowyObraz(f)
            pb.Wejdz()
            ' 100..300 by 50..150 px on 400x200 gives x 0.25, y 0.25, width 0.5, height 0.5.
            pb.Przeciagnij(100, 50, 300, 150)
            RownaMaska(0.25, 0.25, 0.5, 0.5, pb.Mask)
            ' A drag inside the mask by (20, 10) px moves it by 0.05 on both axes.
            pb.Przeciagnij(150, 100, 170, 110) 'przesunięcie
            RownaMaska(0.3, 0.3, 0.5, 0.5, pb.Mask)
            ' The E handle sits at the right edge, x = (0.3 + 0.5) * 400 = 320, y = 110 at mid
            ' height; 20 px more adds 0.05 to the width.
            pb.Przeciagnij(320, 110, 340, 110) 'uchwyt E
            RownaMaska(0.3, 0.3, 0.55, 0.5, pb.Mask)
            ' The N handle sits at x 230, y 60; raising it 20 px moves the top to 0.2 and grows
            ' the height to 0.6, so the bottom stays at 160 px.
            pb.Przeciagnij(230, 60, 230, 40) 'uchwyt N - dolna krawędź stoi
            RownaMaska(0.3, 0.2, 0.55, 0.6, pb.Mask)
            pb.Przeciagnij(20, 180, 20, 170) 'poza maską i uchwytami - bez zmian
            RownaMaska(0.3, 0.2, 0.55, 0.6, pb.Mask)
            pb.Refresh()

            ' Żółty uchwyt: przeciągnięcie o 10 stopni (z lewej u dołu i z prawej u góry, przez przekątną),
            ' dwuklik zaokrągla do 45, prawy klik +45.
            Dim sw As Point
            ' Each pair is a starting angle and a drag in degrees; the bottom-left corner is swung
            ' around the mask centre (230, 100).
            For Each k As Single() In {New Single() {0, 10}, New Single() {170, -10}}
                pb.MaskAngle = k(0)
                sw = pb.Punkt(0, 1)
                Dim mx As New Matrix
                mx.RotateAt(k(1), New PointF(230, 100))
                Dim cel() As Point = {sw}
                mx.TransformPoints(cel)
                pb.Przeciagnij(sw.X, sw.Y, cel(0).X, cel(0).Y)
                ' One degree of slack covers rounding the target to whole pixels.
                Assert.InRange(pb.MaskAngle, k(0) + k(1) - 1, k(0) + k(1) + 1)
            Next
            sw = pb.Punkt(0, 1)
            ' A double click rounds about 160 degrees to 180, which falls back to 0 in the range
            ' [-90, 180).
            pb.Wcisnij(sw.X, sw.Y, , 2)
            Assert.Equal(0, pb.MaskAngle)
            ' Szybki drugi prawy klik (Clicks = 2) nie może otworzyć okna; takie okno zamyka zegar.
            Dim obce As Integer = 0
            ' Any form other than the test form that opens during the right clicks is counted and
            ' closed by the timer.
            Using t As New Timer With {.Interval = 300, .Enabled = True}
                AddHandler t.Tick, Sub()
                                       For Each o As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot f).ToArray
                                           obce += 1 : o.Close()
                                       Next
                                   End Sub
                For klik As Integer = 1 To 2
                    sw = pb.Punkt(0, 1)
                    pb.Wcisnij(sw.X, sw.Y, MouseButtons.Right, klik)
                Next
            End Using
            Assert.Equal(0, obce)
            ' Each of the two right clicks adds 45, so 0 becomes 90.
            Assert.Equal(90, pb.MaskAngle)

            ' Obraz pod maską obrócony o 90: 220x120 px, lewa strona z górnej (czerwonej) połowy obrazu.
            Using ms As New MemoryStream
                pb.SaveMaskedImage(ms, 90)
                ms.Position = 0
                Using b As New Bitmap(ms)
                    ' The mask is 0.55 * 400 = 220 by 0.6 * 200 = 120 px, and the saved image
                    ' keeps that size.
                    Assert.Equal(New Size(220, 120), b.Size)
                    Assert.True(b.GetPixel(20, 60).R > 200 And b.GetPixel(20, 60).B < 60)
                    Assert.True(b.GetPixel(200, 60).B > 200 And b.GetPixel(200, 60).R < 60)
                End Using
            End Using

            ' Dwuklik w masce: zoom (cała kontrolka to obrócony obraz pod maską, z lewej czerwony) i z powrotem.
            pb.Wcisnij(230, 100, , 2)
            ' The double click at the mask centre (230, 100) switched the control to zoom.
            Assert.Equal(WelnonexPictureBox.Stany.Zoom, pb.Stan)
            Using bz As New Bitmap(400, 200)
                pb.DrawToBitmap(bz, New Rectangle(0, 0, 400, 200))
                Assert.True(bz.GetPixel(60, 150).R > 200 And bz.GetPixel(60, 150).B < 60)
            End Using
            pb.Wcisnij(200, 100, , 2)
            Assert.Equal(WelnonexPictureBox.Stany.Kadrowanie, pb.Stan)

            ' Czerwony uchwyt usuwa maskę.
            Dim ne As Point = pb.Punkt(1, 0)
            ' Punkt(1, 0) is the top-right corner of the mask, which carries the red handle.
            pb.Wcisnij(ne.X, ne.Y)
            Assert.True(pb.Mask.IsEmpty)
            Assert.Equal(0, pb.MaskAngle)
        End Using
    End Sub

    <Fact>
    Public Sub Save_zapisuje_ksztalt_okna_w_skali_obrazu()
        Using f As New Form
            Dim pb As Obraz = NowyObraz(f)
            pb.Mask = New RectangleF(0.25, 0.25, 0.5, 0.5)
            ' Okno rośnie lub maleje tak, by obraz 400x200 zmieścił się w nim w swojej skali.
            For Each okno As Size() In {({New Size(100, 100), New Size(400, 400)}), ({Size.Empty, New Size(400, 200)}), ({New Size(1000, 1000), New Size(400, 400)})}
                Using ms As New MemoryStream
                    pb.Save(ms, okno(0), 90)
                    ms.Position = 0
                    Using b As New Bitmap(ms)
                        Assert.Equal(okno(1), b.Size)
                        ' The 400x200 image sits at y 100..300 of the 400x400 bitmap, so (200, 40)
                        ' is in the white band and (200, 160) is red inside the mask.
                        If okno(1).Height = 400 Then
                            ' Obraz 400x200 na środku, białe pasy nad i pod nim, poza maską biały welon.
                            Assert.True(b.GetPixel(200, 40).GetBrightness > 0.9)
                            Assert.True(b.GetPixel(200, 160).R > 200 And b.GetPixel(200, 160).G < 60)
                            ' (20, 160) is red but outside the mask, so the white veil lifts green
                            ' above 100.
                            Assert.True(b.GetPixel(20, 160).G > 100)
                        End If
                    End Using
                End Using
                ' Dalej zapis przy powiększeniu z maską obróconą o 90: nadal cały obraz.
                pb.MaskAngle = 90
                ' Later passes save with a 90-degree mask in zoom, and the expected sizes stay the
                ' same.
                pb.Stan = WelnonexPictureBox.Stany.Zoom
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Maska_w_obrazie_proporcje_i_zakres_kata()
        Using f As New Form
            Dim pb As Obraz = NowyObraz(f)
            ' The end point at x 450 lies beyond the 400 px image, so no mask is set.
            pb.Przeciagnij(300, 100, 450, 150) 'poza obraz - odrzucona
            Assert.True(pb.Mask.IsEmpty)
            pb.Przeciagnij(100, 50, 300, 150)
            ' A 200 px move to the right would push the mask past the right edge (0.75 + 0.5 > 1),
            ' so it stays put.
            pb.Przeciagnij(200, 100, 400, 100) 'przesunięcie poza prawą krawędź - odrzucone
            RownaMaska(0.25, 0.25, 0.5, 0.5, pb.Mask)

            ' Proporcje 1 na obrazie 400x200: szerokość 0.25 daje wysokość 0.5 (100x100 px).
            pb.Mask = New RectangleF(0.25, 0.25, 0.25, 0.2)
            pb.MaskProportions = 1
            ' Proportion 1 on a 400x200 image: width 0.25 is 100 px, so the height becomes 100 px,
            ' which is 0.5.
            RownaMaska(0.25, 0.25, 0.25, 0.5, pb.Mask)
            ' The E handle at x 200 widens the mask to 0.3 (120 px), and the height follows to 120
            ' px, which is 0.6.
            pb.Przeciagnij(200, 100, 220, 100) 'uchwyt E ciągnie wysokość
            RownaMaska(0.25, 0.25, 0.3, 0.6, pb.Mask)
            Assert.Equal(1, pb.MaskProportions, 2)
            pb.MaskProportionally = False
            ' The S handle at (160, 170) moves up 10 px, giving a height of 0.55 without keeping
            ' the proportion.
            pb.Przeciagnij(160, 170, 160, 160) 'uchwyt S bez proporcji
            RownaMaska(0.25, 0.25, 0.3, 0.55, pb.Mask)
            pb.MaskProportionally = True 'wraca proporcja 1
            RownaMaska(0.25, 0.25, 0.3, 0.6, pb.Mask)
            pb.MaskProportions = 2
            ' Proportion 2 halves 120 px to 60 px of height, which is 0.3.
            RownaMaska(0.25, 0.25, 0.3, 0.3, pb.Mask)

            ' Odczyt proporcji bez maski zostawia proporcje 2 (w pikselach).
            pb.Mask = RectangleF.Empty
            ' Reading MaskProportions while there is no mask must not change the stored value of
            ' 2.
            Dim odczyt As Single = pb.MaskProportions
            pb.Mask = New RectangleF(0.2, 0.2, 0.6, 0.3)
            ' 0.6 * 400 = 240 px wide at proportion 2 gives 120 px, which is 0.6 of the height.
            RownaMaska(0.2, 0.2, 0.6, 0.6, pb.Mask)

            ' Kąt zostaje w [-90, 180): dwuklik zaokrągla, prawy klik dodaje 45 modulo 180.
            For Each k As Single() In {New Single() {170, 0}, New Single() {-130, 45}, New Single() {-100, -90}}
                ' Double clicks: 170 rounds to 180 and wraps to 0, -130 rounds to -135 and wraps
                ' to 45, -100 rounds to -90.
                pb.MaskAngle = k(0)
                Dim sw As Point = pb.Punkt(0, 1)
                pb.Wcisnij(sw.X, sw.Y, , 2)
                Assert.Equal(k(1), pb.MaskAngle)
            Next
            ' Right clicks: 135 + 45 = 180 wraps to 0, -45 + 45 = 0, and 90 + 45 = 135.
            For Each k As Single() In {New Single() {135, 0}, New Single() {-45, 0}, New Single() {90, 135}}
                pb.MaskAngle = k(0)
                Dim sw As Point = pb.Punkt(0, 1)
                pb.Wcisnij(sw.X, sw.Y, MouseButtons.Right)
                Assert.Equal(k(1), pb.MaskAngle)
            Next
        End Using
    End Sub

    Private Function Folder() As String
        ' A Guid in the name gives each call its own folder, so tests do not share files.
        Dim fld As String = Path.Combine(Path.GetTempPath(), "WelnonexObrazy" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(fld)
        For Each n As String In {"a.txt", "b.TXT", "abc.doc", "readme", "readme.txt"}
            ' New Byte(n) {} has n + 1 elements: a.txt gets 1536 bytes and the other files 10
            ' bytes.
            File.WriteAllBytes(Path.Combine(fld, n), New Byte(If(n = "a.txt", 1535, 9)) {})
            File.SetLastWriteTime(Path.Combine(fld, n), New Date(2020, 5, 17))
        Next
        ' The folder "pod.txt" matches "*.txt" by name and must not appear among the files.
        Directory.CreateDirectory(Path.Combine(fld, "pod.txt"))
        Return fld
    End Function

    <Fact>
    Public Sub FileList_pokazuje_pliki_folderu_z_kolumnami()
        Dim fld As String = Folder()
        Try
            Using f As New Form, fl As New WelnonexFileList With {.View = View.Details}
                f.Controls.Add(fl)
                f.Show()
                fl.Filtr = "*.txt;readme"
                fl.CoPokazac = WelnonexFileList.CoPokazacEnum.Nazwa Or WelnonexFileList.CoPokazacEnum.Opis Or WelnonexFileList.CoPokazacEnum.Rozmiar Or WelnonexFileList.CoPokazacEnum.DataModyfikacji
                fl.Path = fld
                Dim el = fl.Items.Cast(Of ListViewItem).OrderBy(Function(i) i.Text).ToList
                ' b.TXT is listed, so masks match without regard to case; abc.doc and the pod.txt
                ' folder are not.
                Assert.Equal({"a.txt", "b.TXT", "readme", "readme.txt"}, el.Select(Function(i) i.Text))
                ' 1536 bytes are shown as 1.536 kb, formatted with the current culture.
                Assert.Equal({1.536.ToString("G") & " kb", New Date(2020, 5, 17).ToShortDateString}, {el(0).SubItems(2).Text, el(0).SubItems(3).Text})
                fl.CoPokazac = WelnonexFileList.CoPokazacEnum.Nazwa Or WelnonexFileList.CoPokazacEnum.DataModyfikacji
                ' Hidden columns keep a width of 0; Nazwa and DataModyfikacji keep 150 and 100.
                Assert.Equal({150, 0, 0, 100}, fl.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Width))
                fl.Laduj()
                ' After reloading, the hidden columns' sub-items are empty and only the date is
                ' filled.
                Assert.Equal({"", "", New Date(2020, 5, 17).ToShortDateString}, fl.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(s) s.Text))
            End Using
        Finally
            Directory.Delete(fld, True)
        End Try
    End Sub

    <Theory>
    <InlineData("*.txt", "a.txt|b.TXT|readme.txt")>
    <InlineData("readme", "readme")>
    <InlineData("readme.txt;a.*", "a.txt|readme.txt")>
    <InlineData("a*.txt;readme", "a.txt|readme")>
    <InlineData("*.", "a.txt|abc.doc|b.TXT|readme|readme.txt")>
    <InlineData("", "a.txt|abc.doc|b.TXT|readme|readme.txt")>
    Public Sub FileList_maski_z_rozszerzeniem_i_bez(ByVal filtr As String, ByVal pliki As String)
        Dim fld As String = Folder()
        Try
            Using fl As New WelnonexFileList With {.Filtr = filtr}
                fl.Path = fld
                ' OrdinalIgnoreCase ordering puts abc.doc before b.TXT, matching the expected
                ' strings.
                Assert.Equal(pliki, String.Join("|", fl.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).OrderBy(Function(t) t, StringComparer.OrdinalIgnoreCase)))
            End Using
        Finally
            Directory.Delete(fld, True)
        End Try
    End Sub

    ''' <summary>
    ''' Drzewo z korzeniem "/" (węzeł "", jak dysk z LadujDyski) i jego folderem z folderem tymczasowym
    ''' (jeszcze nie wczytanym; Dir nie czyta "\" pod Mono), w którym są alfa/a1 i pusta beta.
    ''' Komunikaty Uwaga zbiera ZbieraczUwag.
    ''' </summary>
    Private Function Drzewo(ByVal akcja As Action(Of WelnonexDirTree, String)) As List(Of String)
        Dim komunikaty As New List(Of String)
        Dim fld As String = Path.Combine(Path.GetTempPath(), "WelnonexDrzewo" & Guid.NewGuid.ToString("N"))
        ' Creating alfa/a1 also creates alfa; beta stays empty.
        Directory.CreateDirectory(Path.Combine(fld, "alfa", "a1"))
        Directory.CreateDirectory(Path.Combine(fld, "beta"))
        Try
            Using dt As New WelnonexDirTree, f As Form = Forma(dt), t As Timer = ZbieraczUwag(komunikaty)
                ' Element 1 of the "/" split is the first folder under the root; the empty child
                ' node stands for children not yet loaded.
                dt.Nodes.Add("").Nodes.Add(fld.Split("/"c)(1)).Nodes.Add("")
                akcja(dt, fld)
            End Using
        Finally
            Directory.Delete(fld, True)
        End Try
        Return komunikaty
    End Function

    <Fact>
    Public Sub DirTree_wczytany_folder_bez_podfolderow()
        ' Pierwsze szukanie wczytuje pustą betę; drugie przechodzi przez nią tak samo.
        Dim komunikaty = Drzewo(Sub(dt, k)
                                    ' Each search for the missing x under beta produces one
                                    ' message, so two are expected.
                                    dt.Path = k & "/beta/x"
                                    dt.Path = k & "/beta/x"
                                End Sub)
        Assert.Equal(2, komunikaty.Count)
    End Sub

    <Fact>
    Public Sub DirTree_komunikat_nazywa_szukana_sciezke()
        Dim brak As String = Nothing
        Dim komunikaty = Drzewo(Sub(dt, k)
                                    dt.Path = k & "/alfa/a1"
                                    brak = k & "/alfa/brak"
                                    dt.Path = brak
                                    ' After a failed search the tree stays on the last path it
                                    ' found, written with backslashes.
                                    Assert.Equal(k.Replace("/", "\") & "\alfa\a1", dt.Path)
                                End Sub)
        ' The message ends with the searched path between the "^+" and "^-" markers, followed by a
        ' period.
        Assert.EndsWith("^+" & brak & "^-.", komunikaty.Single)
    End Sub

End Class
