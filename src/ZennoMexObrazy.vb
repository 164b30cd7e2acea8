Imports System.Drawing.Imaging
Imports System.IO

Partial Public Module ZennoMex
    ''' <summary>
    ''' Zapisuje do strumienia JPEG z prostokąta _rect bitmapy (Rectangle.Empty - cała bitmapa),
    ''' przeskalowany tak, by dłuższy bok miał _max_bok pikseli (0 - bez skalowania), z jakością
    ''' _jakosc (0..100).
    ''' </summary>
    Public Sub CreateJpgThumbnail(ByVal _bmp As Bitmap, ByVal _rect As Rectangle, ByVal _max_bok As Integer, ByVal _jakosc As Single, ByVal _stream As Stream)
        If _rect.IsEmpty Then _rect = New Rectangle(0, 0, _bmp.Width, _bmp.Height)
        Dim skala As Double = 1
        If _max_bok > 0 Then skala = _max_bok / Math.Max(_rect.Width, _rect.Height)
        Using miniatura As New Bitmap(CInt(_rect.Width * skala), CInt(_rect.Height * skala))
            Using gr As Graphics = Graphics.FromImage(miniatura)
                gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                gr.DrawImage(_bmp, New Rectangle(0, 0, miniatura.Width, miniatura.Height), _rect, GraphicsUnit.Pixel)
            End Using
            Dim parametry As New EncoderParameters(1)
            parametry.Param(0) = New EncoderParameter(Encoder.Quality, CLng(_jakosc))
            miniatura.Save(_stream, ImageCodecInfo.GetImageEncoders().First(Function(k) k.FormatID = ImageFormat.Jpeg.Guid), parametry)
        End Using
    End Sub
End Module
