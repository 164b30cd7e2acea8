''' <summary>
''' Okno postępu długich operacji: nagłówek, linie tekstu (z kodami ColorLabel, linie łączone
''' znakiem |), pasek postępu i przycisk Przerwij. Okno jest jedno, więc wszystkie składowe są
''' wspólne (Shared). Otwiera je i zamyka MonitorCloser; ukryty monitor tylko pamięta stan.
''' Paski tworzą stos: ZapalPasek kładzie nowy, ZgasPasek wraca do poprzedniego.
''' Funkcje logiczne (i DodajTekst wartością -1) odpowiadają fałszem, gdy użytkownik przerwał.
''' </summary>
Public Class Monitor
    Inherits Form

    Private Shared okno As Monitor
    Private Shared ukryty, przerwano As Boolean
    Private Shared poziom As Integer
    Private Shared naglowek As String = ""
    Private Shared linie As New List(Of String)
    ' Każdy pasek to {wartość, maksimum}.
    Private Shared paski As New List(Of Integer())

    Private opis As New ColorLabel
    Private pasek As New ProgressBar
    Private WithEvents btPrzerwij As New Button

    Private Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 150)
        opis.Dock = DockStyle.Fill
        pasek.Dock = DockStyle.Bottom
        btPrzerwij.Dock = DockStyle.Bottom
        btPrzerwij.Text = "&Przerwij"
        Controls.AddRange(New Control() {opis, pasek, btPrzerwij})
    End Sub

    Private Sub btPrzerwij_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btPrzerwij.Click
        przerwano = True
        btPrzerwij.Enabled = False
    End Sub

    ''' <summary>
    ''' Pokazuje stan w oknie (gdy monitor nie jest ukryty) i obsługuje zdarzenia okna, np.
    ''' kliknięcie Przerwij. Zwraca fałsz po przerwaniu.
    ''' </summary>
    Private Shared Function pokaz() As Boolean
        If Not ukryty Then
            If okno Is Nothing Then okno = New Monitor
            okno.Text = naglowek
            okno.opis.Text = String.Join("|", linie.ToArray)
            okno.pasek.Visible = paski.Count > 0
            If paski.Count > 0 Then
                Dim p() As Integer = paski(paski.Count - 1)
                okno.pasek.Maximum = p(1)
                okno.pasek.Value = Math.Min(p(0), p(1))
            End If
            If Not okno.Visible Then okno.Show()
            okno.Refresh()
            Application.DoEvents()
        End If
        Return Not przerwano
    End Function

    ''' <summary>
    ''' Otwarcie przez MonitorCloser: tylko zewnętrzny ustala nagłówek, tekst i widoczność.
    ''' Zwraca liczbę pasków, do której Zamknij wraca.
    ''' </summary>
    Friend Shared Function Otworz(ByVal _naglowek As String, ByVal _tekst As String, ByVal _ukryj As Boolean) As Integer
        poziom += 1
        If poziom = 1 Then
            ukryty = _ukryj
            przerwano = False
            Zapal(_tekst, _naglowek)
        End If
        Return paski.Count
    End Function

    Friend Shared Sub Zamknij(ByVal _liczba_paskow As Integer)
        ' Kroki paska zapalonego w bloku przechodzą na pasek pod nim (np. miesiąc na 48 kroków roku).
        If _liczba_paskow > 0 AndAlso paski.Count > _liczba_paskow Then paski(_liczba_paskow - 1)(0) += paski(_liczba_paskow)(0)
        If paski.Count > _liczba_paskow Then paski.RemoveRange(_liczba_paskow, paski.Count - _liczba_paskow)
        poziom -= 1
        If poziom > 0 Then pokaz() : Exit Sub
        If okno IsNot Nothing Then okno.Dispose()
        okno = Nothing
        linie.Clear()
        paski.Clear()
        ukryty = False
        przerwano = False
    End Sub

    ''' <summary>
    ''' Pokazuje monitor z tekstem (pusty - bez linii) i nagłówkiem.
    ''' </summary>
    Public Shared Sub Zapal(ByVal _tekst As String, Optional ByVal _naglowek As String = Nothing)
        If _naglowek IsNot Nothing Then naglowek = _naglowek
        linie.Clear()
        If _tekst > "" Then linie.Add(_tekst)
        pokaz()
    End Sub

    Public Shared Sub ZmienNaglowek(ByVal _naglowek As String)
        naglowek = _naglowek
        pokaz()
    End Sub

    ''' <summary>
    ''' Zastępuje cały tekst jedną linią.
    ''' </summary>
    Public Shared Function ZmienTekst(ByVal _tekst As String) As Boolean
        linie.Clear()
        linie.Add(_tekst)
        Return pokaz()
    End Function

    ''' <summary>
    ''' Dodaje linię tekstu i zwraca jej numer (od 0) albo -1 po przerwaniu.
    ''' </summary>
    Public Shared Function DodajTekst(ByVal _tekst As String) As Integer
        linie.Add(_tekst)
        If Not pokaz() Then Return -1
        Return linie.Count - 1
    End Function

    ''' <summary>
    ''' Zmienia linię o numerze _nr (od 0); brakujące linie dodaje.
    ''' </summary>
    Public Shared Function ZmienLinie(ByVal _tekst As String, ByVal _nr As Integer) As Boolean
        Do While linie.Count <= _nr
            linie.Add("")
        Loop
        linie(_nr) = _tekst
        Return pokaz()
    End Function

    Public Shared ReadOnly Property LiczbaLiniiTekstu() As Integer
        Get
            Return linie.Count
        End Get
    End Property

    ''' <summary>
    ''' Zapala nowy pasek od 0 do _maks (na stosie nad zapalonym).
    ''' </summary>
    Public Shared Function ZapalPasek(ByVal _maks As Integer) As Boolean
        paski.Add(New Integer() {0, _maks})
        Return pokaz()
    End Function

    Public Shared Function ZwiekszPasek(Optional ByVal _ile As Integer = 1) As Boolean
        If paski.Count > 0 Then paski(paski.Count - 1)(0) += _ile
        Return pokaz()
    End Function

    Public Shared Function ZmienPasek(ByVal _wartosc As Integer) As Boolean
        If paski.Count > 0 Then paski(paski.Count - 1)(0) = _wartosc
        Return pokaz()
    End Function

    ''' <summary>
    ''' Gasi ostatnio zapalony pasek; widać znów poprzedni.
    ''' </summary>
    Public Shared Sub ZgasPasek()
        If paski.Count > 0 Then paski.RemoveAt(paski.Count - 1)
        pokaz()
    End Sub

    Public Shared ReadOnly Property PasekZapalony() As Boolean
        Get
            Return paski.Count > 0
        End Get
    End Property

End Class

''' <summary>
''' Otwiera Monitor na czas bloku Using (pokazuje go, chyba że _ukryj) i zamyka przy Dispose.
''' Zagnieżdżony MonitorCloser korzysta z monitora zewnętrznego i przy Dispose gasi tylko
''' paski zapalone w swoim bloku, przekazując kroki pierwszego z nich paskowi pod nim.
''' </summary>
Public Class MonitorCloser
    Implements IDisposable

    Private liczba_paskow As Integer
    Private zamkniety As Boolean

    Public Sub New(ByVal _naglowek As String, Optional ByVal _tekst As String = "", Optional ByVal _ukryj As Boolean = False)
        liczba_paskow = Monitor.Otworz(_naglowek, _tekst, _ukryj)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If zamkniety Then Exit Sub
        zamkniety = True
        Monitor.Zamknij(liczba_paskow)
    End Sub

End Class
