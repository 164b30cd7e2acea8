''' <summary>
''' Wspólne listy obrazków kontrolek. Obrazki są pustymi zaślepkami 16 x 16 tworzonymi w kodzie.
''' </summary>
Public Class Zasoby
    ''' <summary>
    ''' Obrazki różne: 0 - przycisk rozwijania edytora komórki siatki.
    ''' </summary>
    Public ReadOnly Rozne As ImageList = lista(1)
    ''' <summary>
    ''' Dyski i foldery: 0 - dysk wymienny, 1 - dysk stały, 2 - dysk sieciowy, 3 - CD,
    ''' 4 - folder, 5 - folder otwarty.
    ''' </summary>
    Public ReadOnly DyskiPliki16 As ImageList = lista(6)

    Public Sub New()
    End Sub

    Private Shared Function lista(ByVal _ile As Integer) As ImageList
        Dim il As New ImageList
        il.ImageSize = New Size(16, 16)
        For i As Integer = 1 To _ile
            il.Images.Add(New Bitmap(16, 16))
        Next
        Return il
    End Function
End Class
