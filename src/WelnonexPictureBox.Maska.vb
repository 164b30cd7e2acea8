Option Strict On
Option Explicit On

Partial Public Class WelnonexPictureBox
    ''' <summary>
    ''' Część obrazu pod maską jako nowa bitmapa o wymiarach maski w pikselach obrazu. Obraz jest
    ''' obracany wokół środka maski o -MaskAngle, tak by obrócona maska stała prosto.
    ''' </summary>
    Public Function MaskedImage() As Bitmap
        Dim r As Rectangle = maska_na_image()
        Dim bmp As New Bitmap(r.Width, r.Height)
        Using gr As Graphics = Graphics.FromImage(bmp)
            gr.TranslateTransform(CSng(r.Width / 2), CSng(r.Height / 2))
            gr.RotateTransform(-kat_maski)
            gr.TranslateTransform(CSng(-r.X - r.Width / 2), CSng(-r.Y - r.Height / 2))
            gr.DrawImage(Image, image_rect())
        End Using
        Return bmp
    End Function
End Class
