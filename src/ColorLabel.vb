Imports System.Text.RegularExpressions

''' <summary>
''' Etykieta rysująca tekst z kodami formatowania:
''' | - nowa linia, ^+ i ^- - pogrubienie włącz/wyłącz, ^I+ i ^I- - kursywa włącz/wyłącz,
''' ^W[n] - szerokość tekstu n cali (dla długich komunikatów, np. treści wyjątku; bez kodu 4 cale),
''' dłuższe wiersze są zawijane.
''' </summary>
Public Class ColorLabel
    Inherits Label

    ' Kody formatowania; Regex.Split stawia je na nieparzystych pozycjach wyniku.
    Private Const Kody As String = "(\^I?[+-]|\^W\[\d*\]|\||\r?\n)"

    ' Kawałki tekstu z ich stylem; nowa linia to vbCrLf. Kod ^W[n] ustawia szerokosc.
    Private Shared Function Kawalki(ByVal tekst As String, ByRef szerokosc As Integer) As List(Of KeyValuePair(Of String, FontStyle))
        Dim wynik As New List(Of KeyValuePair(Of String, FontStyle))
        Dim styl As FontStyle = FontStyle.Regular
        Dim czesci() As String = Regex.Split(If(tekst, ""), Kody)
        For i As Integer = 0 To czesci.Length - 1
            Dim s As String = czesci(i)
            If i Mod 2 = 0 Then
                If s <> "" Then wynik.Add(New KeyValuePair(Of String, FontStyle)(s, styl))
            ElseIf s.StartsWith("^W") Then
                szerokosc = CInt(Val(s.Substring(3)))
            ElseIf s.StartsWith("^") Then
                Dim f As FontStyle = If(s.Length = 3, FontStyle.Italic, FontStyle.Bold)
                styl = If(s.EndsWith("+"), styl Or f, styl And Not f)
            Else
                wynik.Add(New KeyValuePair(Of String, FontStyle)(vbCrLf, styl))
            End If
        Next
        Return wynik
    End Function

    ''' <summary>
    ''' Tekst bez kodów formatowania; | staje się znakiem nowej linii.
    ''' </summary>
    Public Shared Function UsunFormatowanie(ByVal tekst As String) As String
        Return String.Concat(Kawalki(tekst, 0).Select(Function(k) k.Key))
    End Function

    ' Układa tekst w wierszach o szerokości szer (rysuje, gdy rysuj) i zwraca zajęty rozmiar.
    Private Function Uloz(ByVal g As Graphics, ByVal szer As Single, ByVal rysuj As Boolean) As Size
        Dim x, y, wys, max_x As Single
        Using sf As StringFormat = CType(StringFormat.GenericTypographic.Clone, StringFormat), pedzel As New SolidBrush(ForeColor)
            sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
            For Each k As KeyValuePair(Of String, FontStyle) In Kawalki(Text, 0)
                Using f As New Font(Font, k.Value)
                    wys = Math.Max(wys, f.GetHeight(g))
                    If k.Key = vbCrLf Then
                        y += wys
                        x = 0
                        wys = 0
                        Continue For
                    End If
                    For Each slowo As String In Regex.Split(k.Key, "(?<= )")
                        Dim w As Single = g.MeasureString(slowo, f, PointF.Empty, sf).Width
                        If x > 0 AndAlso x + w > szer Then
                            y += wys
                            x = 0
                        End If
                        If rysuj Then g.DrawString(slowo, f, pedzel, x, y, sf)
                        x += w
                        max_x = Math.Max(max_x, x)
                    Next
                End Using
            Next
        End Using
        Return New Size(CInt(Math.Ceiling(max_x)), CInt(Math.Ceiling(y + wys)))
    End Function

    ''' <summary>
    ''' Rozmiar tekstu: bez zawijania, najwyżej ^W[n] cali szerokości (bez kodu 4 cale).
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size
        Dim cale As Integer = 4
        Kawalki(Text, cale)
        Using g As Graphics = CreateGraphics()
            Return Uloz(g, Math.Min(Uloz(g, Single.MaxValue, False).Width, cale * g.DpiX), False)
        End Using
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Uloz(e.Graphics, ClientSize.Width, True)
    End Sub

End Class
