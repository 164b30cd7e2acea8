Imports System.Globalization

''' <summary>Rodzaj wartości pola: decyduje o formacie (Format) i o wartości (Value).</summary>
Public Enum TypyWartosci
    Tekst
    Liczba
    Data
End Enum

''' <summary>Czy znak globalny * dopisuje się sam na końcu tekstu (wpisane znaki liczą się zawsze).</summary>
Public Enum ZnakiGlobalneAkcja
    ''' <summary>Nigdy.</summary>
    Nie
    ''' <summary>Do niepustego tekstu bez * na końcu (np. E = E*).</summary>
    NaKoncu
End Enum

''' <summary>
''' Maska i format tekstu pola TextBox (bez pola - samej wartości: New(TypDanych), Value, ToString).
''' Język maski (Maska):
'''   9 - cyfra, A - litera, X - dowolny znak,
'''   każdy inny znak - stały: przy pisaniu wstawia się sam, a TextBezMaski go pomija
'''   (np. 99-999: wpisane 12345 daje 12-345);
'''   * na początku nie należy do maski, tylko dopuszcza w tekście znaki globalne * i ?.
''' Tekst ze znakiem globalnym zostaje taki, jak wpisany (maska go nie kształtuje).
''' Format - format liczby lub daty (jak w ToString), nakładany przy wyjściu z pola i zdejmowany przy wejściu.
''' </summary>
Public Class Maskownica
    Private WithEvents text_box As TextBox
    Private maska_ As String = ""
    Private format_ As String = ""
    Private typ_danych As TypyWartosci = TypyWartosci.Tekst
    Private znaki_gl As ZnakiGlobalneAkcja = ZnakiGlobalneAkcja.Nie

    Public Sub New(ByVal _text_box As TextBox)
        text_box = _text_box
    End Sub

    Public Sub New(ByVal _typ As TypyWartosci)
        text_box = New TextBox
        typ_danych = _typ
    End Sub

    Public Property Maska() As String
        Get
            Return maska_
        End Get
        Set(ByVal Value As String)
            maska_ = Value & ""
        End Set
    End Property

    Public Property Format() As String
        Get
            Return format_
        End Get
        Set(ByVal Value As String)
            format_ = Value & ""
        End Set
    End Property

    Public Property TypDanych() As TypyWartosci
        Get
            Return typ_danych
        End Get
        Set(ByVal Value As TypyWartosci)
            typ_danych = Value
        End Set
    End Property

    Public Property ZnakiGlobalne() As ZnakiGlobalneAkcja
        Get
            Return znaki_gl
        End Get
        Set(ByVal Value As ZnakiGlobalneAkcja)
            znaki_gl = Value
        End Set
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property TextBox() As TextBox
        Get
            Return text_box
        End Get
    End Property

    ''' <summary>Tekst pola bez stałych znaków maski.</summary>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property TextBezMaski() As String
        Get
            Return bez_maski(text_box.Text)
        End Get
    End Property

    ''' <summary>Tekst z maską i ze znakiem globalnym dopisanym wg ZnakiGlobalne.</summary>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property TextZnakiGlobalneZMaska() As String
        Get
            Dim t As String = z_maska()
            If znaki_gl = ZnakiGlobalneAkcja.NaKoncu AndAlso t > "" AndAlso Not t.EndsWith("*") Then t &= "*"
            Return t
        End Get
    End Property

    ''' <summary>Czy w tekście (TextZnakiGlobalneZMaska) jest znak globalny * lub ?.</summary>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property SaZnakiGlobalne() As Boolean
        Get
            Return globalne(TextZnakiGlobalneZMaska)
        End Get
    End Property

    ''' <summary>Data zapisana w tekście, DBNull gdy tekst nie jest datą.</summary>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property Data() As Object
        Get
            If IsDate(z_maska()) Then Return CDate(z_maska())
            Return DBNull.Value
        End Get
    End Property

    ''' <summary>
    ''' Wartość pola wg TypDanych: tekst z maską, Decimal albo Date; DBNull dla pustego
    ''' (i dla tekstu, który nie jest liczbą lub datą).
    ''' </summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Value() As Object
        Get
            Dim t As String = z_maska(), d As Decimal
            If t = "" Then Return DBNull.Value
            Select Case typ_danych
                Case TypyWartosci.Liczba
                    If Decimal.TryParse(t, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return d
                    Return DBNull.Value
                Case TypyWartosci.Data
                    Return Data
            End Select
            Return t
        End Get
        Set(ByVal Value As Object)
            If IsDBNull(Value) OrElse Value Is Nothing Then
                text_box.Text = ""
            ElseIf TypeOf Value Is Date Then
                text_box.Text = CDate(Value).ToShortDateString
            Else
                text_box.Text = Value.ToString
            End If
        End Set
    End Property

    ''' <summary>Wartość z maską i formatem.</summary>
    Public Overrides Function ToString() As String
        Return DodajFormat(z_maska(), typ_danych, format_)
    End Function

    ''' <summary>
    ''' Tekst w formacie _format: liczba (TypyWartosci.Liczba) albo data zapisana tekstem
    ''' (pozostałe typy); inny tekst i pusty format - bez zmian.
    ''' </summary>
    Public Shared Function DodajFormat(ByVal _tekst As String, ByVal _typ As TypyWartosci, ByVal _format As String) As String
        Dim d As Decimal
        If _format = "" Then Return _tekst
        If _typ = TypyWartosci.Liczba Then
            If Decimal.TryParse(_tekst, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return d.ToString(_format)
        ElseIf IsDate(_tekst) Then
            Return CDate(_tekst).ToString(_format)
        End If
        Return _tekst
    End Function

    ''' <summary>Wyjście z pola: tekst z maską i formatem.</summary>
    Public Sub text_box_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles text_box.Leave
        ustaw(ToString)
    End Sub

    ''' <summary>Wejście do pola: tekst do edycji - z maską, bez formatu.</summary>
    Public Sub text_box_wewn_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles text_box.Enter
        Dim v As Object = Value
        If IsDBNull(v) OrElse typ_danych = TypyWartosci.Tekst Then
            ustaw(z_maska())
        ElseIf typ_danych = TypyWartosci.Data Then
            ustaw(CDate(v).ToShortDateString)
        Else
            ustaw(v.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Pisanie: znaki globalne tylko przy masce z * na początku; bez nich każdy znak musi
    ''' pasować do swojego miejsca maski, a stałe znaki wstawiają się same.
    ''' </summary>
    Private Sub text_box_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles text_box.KeyPress
        Dim w As String = wzor(), t As String = text_box.Text
        If w = "" OrElse text_box.ReadOnly OrElse Char.IsControl(e.KeyChar) Then Return
        If globalne(e.KeyChar) Then
            e.Handled = Not maska_.StartsWith("*")
            Return
        End If
        If globalne(t) Then Return
        e.Handled = True
        Dim przed As String = t.Substring(0, text_box.SelectionStart) & e.KeyChar
        Dim surowy As String = bez_maski(przed & t.Substring(text_box.SelectionStart + text_box.SelectionLength))
        Dim miejsca As String = New String(w.Where(Function(m) Not stala(m)).ToArray)
        If surowy.Length > miejsca.Length Then Return
        For k As Integer = 0 To surowy.Length - 1
            If Not (miejsca(k) = "X"c OrElse If(miejsca(k) = "9"c, Char.IsDigit(surowy(k)), Char.IsLetter(surowy(k)))) Then Return
        Next
        text_box.Text = z_maska_surowego(surowy)
        text_box.SelectionStart = z_maska_surowego(surowy.Substring(0, bez_maski(przed).Length)).Length
    End Sub

    Private Sub ustaw(ByVal _tekst As String)
        If text_box.Text <> _tekst Then text_box.Text = _tekst
    End Sub

    Private Function wzor() As String
        If maska_.StartsWith("*") Then Return maska_.Substring(1)
        Return maska_
    End Function

    Private Shared Function stala(ByVal _m As Char) As Boolean
        Return "9AX".IndexOf(_m) < 0
    End Function

    Private Shared Function globalne(ByVal _tekst As String) As Boolean
        Return _tekst.IndexOfAny(New Char() {"*"c, "?"c}) >= 0
    End Function

    Private Function bez_maski(ByVal _tekst As String) As String
        Dim w As String = wzor(), wynik As String = "", i As Integer = 0
        For Each z As Char In _tekst
            ' stałe znaki maski, których w tekście nie ma, są pomijane
            Do While i < w.Length AndAlso stala(w(i)) AndAlso w(i) <> z
                i += 1
            Loop
            If i >= w.Length OrElse Not stala(w(i)) Then wynik &= z
            i += 1
        Next
        Return wynik
    End Function

    ''' <summary>Tekst pola z maską (ze znakami globalnymi - bez zmian).</summary>
    Private Function z_maska() As String
        If globalne(text_box.Text) Then Return text_box.Text
        Return z_maska_surowego(TextBezMaski)
    End Function

    Private Function z_maska_surowego(ByVal _surowy As String) As String
        Dim w As String = wzor(), wynik As String = "", j As Integer = 0
        For i As Integer = 0 To w.Length - 1
            If j >= _surowy.Length Then Exit For
            If stala(w(i)) Then
                wynik &= w(i)
            Else
                wynik &= _surowy(j) : j += 1
            End If
        Next
        Return wynik & _surowy.Substring(j)
    End Function
End Class
