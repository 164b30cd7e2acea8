Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Wspólne funkcje pomocnicze biblioteki: komunikaty, refleksja, konwersje.
''' </summary>
Public Module ZennoMex

    ''' <summary>
    ''' Sposób reakcji na błąd. Wartości zapisywane liczbowo - nie zmieniać.
    ''' </summary>
    Public Enum ObslugaBledu
        ''' <summary>Pokazuje komunikat.</summary>
        Standard = 0
        ''' <summary>Bez komunikatu.</summary>
        Cicha = 1
        ''' <summary>Bez komunikatu i bez żadnej reakcji.</summary>
        Brak_reakcji = 2
        ''' <summary>Wyjątek przekazywany do wywołującego.</summary>
        PrzekazWyjatek = 3
    End Enum

    ''' <summary>
    ''' Reakcja na błąd: Standard - komunikat (tekst i treść wyjątku), Cicha i Brak_reakcji - nic,
    ''' PrzekazWyjatek - zgłasza podany wyjątek, a bez niego nowy z tekstem.
    ''' </summary>
    Public Sub ObsluzBlad(ByVal obsl As ObslugaBledu, ByVal tekst As String, Optional ByVal ex As Exception = Nothing)
        Select Case obsl
            Case ObslugaBledu.Standard
                If ex IsNot Nothing Then tekst = If(tekst > "", tekst & "|", "") & ex.Message
                Uwaga(tekst)
            Case ObslugaBledu.PrzekazWyjatek
                If ex Is Nothing Then ex = New Exception(tekst)
                Throw ex
        End Select
    End Sub

#Region " Refleksja "
    Private Const Skladowe As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly

    ' Najbardziej pochodna klasa obiektu deklarująca składową o tej nazwie, dzięki czemu
    ' składowa przesłonięta (Shadows, np. WelnonexComboBox.Items) nie jest niejednoznaczna.
    Private Function Deklarujacy(ByVal obj As Object, ByVal nazwa As String, ByVal rodzaj As MemberTypes) As Type
        Dim t As Type = obj.GetType
        Do Until t Is Nothing OrElse t.GetMember(nazwa, rodzaj, Skladowe).Length > 0
            t = t.BaseType
        Loop
        If t Is Nothing Then Throw New MissingMemberException(obj.GetType.FullName, nazwa)
        Return t
    End Function

    ''' <summary>
    ''' Publiczna właściwość obiektu o podanej nazwie (z najbardziej pochodnej klasy, która ją deklaruje).
    ''' Gdy jej nie ma, błąd wg obsl i wynik Nothing.
    ''' </summary>
    Public Function GetProperty(ByVal obj As Object, ByVal nazwa As String, ByVal obsl As ObslugaBledu) As PropertyInfo
        Try
            Return Deklarujacy(obj, nazwa, MemberTypes.Property).GetProperty(nazwa, Skladowe)
        Catch ex As Exception
            ObsluzBlad(obsl, "Brak właściwości ^+" & nazwa & "^-.", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wartość właściwości obiektu o podanej nazwie; przy błędzie (obsłużonym wg obsl) Nothing.
    ''' </summary>
    Public Function GetPropertyValue(ByVal obj As Object, ByVal nazwa As String, ByVal obsl As ObslugaBledu) As Object
        Try
            Return GetProperty(obj, nazwa, ObslugaBledu.PrzekazWyjatek).GetValue(obj, Nothing)
        Catch ex As Exception
            ObsluzBlad(obsl, "Brak możliwości odczytania właściwości ^+" & nazwa & "^-.", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wywołuje publiczną metodę obiektu o podanej nazwie z podanymi argumentami i zwraca jej wynik;
    ''' przy błędzie (obsłużonym wg obsl) Nothing.
    ''' </summary>
    Public Function RunMethod(ByVal obj As Object, ByVal nazwa As String, ByVal obsl As ObslugaBledu, ByVal ParamArray args() As Object) As Object
        Try
            Return Deklarujacy(obj, nazwa, MemberTypes.Method).InvokeMember(nazwa, Skladowe Or BindingFlags.InvokeMethod, Nothing, obj, args)
        Catch ex As Exception
            ObsluzBlad(obsl, "Brak możliwości wykonania metody ^+" & nazwa & "^-.", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Czy obiekt jest klasy typ albo klasy z niej pochodnej (Nothing - False).
    ''' </summary>
    Public Function BaseClass(ByVal obj As Object, ByVal typ As Type) As Boolean
        Return typ.IsInstanceOfType(obj)
    End Function
#End Region

#Region " Konwersje "
    ''' <summary>
    ''' Opis wartości wyliczenia: atrybut Description pola, a bez niego nazwa wartości.
    ''' </summary>
    Public Function OpisEnum(ByVal wartosc As [Enum]) As String
        Dim pole As FieldInfo = wartosc.GetType.GetField(wartosc.ToString)
        Dim opis As DescriptionAttribute = Nothing
        If pole IsNot Nothing Then opis = CType(Attribute.GetCustomAttribute(pole, GetType(DescriptionAttribute)), DescriptionAttribute)
        If opis Is Nothing Then Return wartosc.ToString
        Return opis.Description
    End Function

    ''' <summary>
    ''' Czy wartość jest pusta: Nothing albo DBNull.
    ''' </summary>
    Public Function IsNull(ByVal obj As Object) As Boolean
        Return obj Is Nothing OrElse TypeOf obj Is DBNull
    End Function

    ''' <summary>
    ''' Tekst wartości; Nothing i DBNull dają "".
    ''' </summary>
    Public Function nzS(ByVal obj As Object) As String
        If IsNull(obj) Then Return ""
        Return obj.ToString
    End Function

    ''' <summary>
    ''' Liczba z wartości; Nothing i DBNull dają 0.
    ''' </summary>
    Public Function nzD(ByVal obj As Object) As Decimal
        If IsNull(obj) Then Return 0D
        Return CDec(obj)
    End Function

    ''' <summary>
    ''' Ścieżka zakończona dokładnie jednym znakiem \.
    ''' </summary>
    Public Function DodajPalke(ByVal sciezka As String) As String
        Return sciezka.TrimEnd("\"c) & "\"
    End Function

    ''' <summary>
    ''' Rok zapisany dwiema cyframi zamienia na czterocyfrowy wg kalendarza bieżącej kultury
    ''' (Calendar.TwoDigitYearMax, zwykle 2029: "05" - 2005, "95" - 1995); rok czterocyfrowy zostaje.
    ''' </summary>
    Public Function Rok2000(ByVal rok As String) As Integer
        Return Globalization.CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(CInt(rok))
    End Function

    Private ostatni_numer As Long

    ''' <summary>
    ''' Liczba niepowtarzalna (wg czasu, w programie rosnąca), np. do nazwy tabeli tymczasowej.
    ''' </summary>
    Public Function NumerUnikalny() As Long
        ostatni_numer = Math.Max(ostatni_numer + 1, Date.Now.Ticks)
        Return ostatni_numer
    End Function

    ''' <summary>
    ''' Kontrolka aktywna wewnątrz kontrolki (po kolejnych ActiveControl w głąb); Nothing, gdy brak.
    ''' </summary>
    Public Function ZnajdzAktywnaKontrolke(ByVal ctrl As Control) As Control
        Dim aktywna As Control = Nothing
        Do While TypeOf ctrl Is ContainerControl AndAlso CType(ctrl, ContainerControl).ActiveControl IsNot Nothing
            ctrl = CType(ctrl, ContainerControl).ActiveControl
            aktywna = ctrl
        Loop
        Return aktywna
    End Function
#End Region

#Region " Komunikaty "
    ''' <summary>
    ''' Przyciski, przycisk domyślny i ikona okna Pytek.
    ''' </summary>
    Public Class PytekOpcje
        Public Przyciski As MessageBoxButtons
        Public Domyslny As MessageBoxDefaultButton
        Public Ikona As MessageBoxIcon

        Public Sub New(ByVal _przyciski As MessageBoxButtons, ByVal _domyslny As MessageBoxDefaultButton, ByVal _ikona As MessageBoxIcon)
            Przyciski = _przyciski
            Domyslny = _domyslny
            Ikona = _ikona
        End Sub
    End Class

    ' Napisy przycisków wg wartości DialogResult (OK, Cancel, Abort, Retry, Ignore, Yes, No).
    Private ReadOnly napisy() As String = {"", "OK", "Anuluj", "&Przerwij", "&Ponów", "&Ignoruj", "&Tak", "&Nie"}

    ''' <summary>
    ''' Komunikat z przyciskiem OK. Tekst może zawierać kody ColorLabel.
    ''' </summary>
    ''' <param name="sekundy">0 - nie pokazuje nic, mniej niż 0 - okno do zamknięcia przez użytkownika,
    ''' więcej niż 0 - okno zamyka się samo po tylu sekundach.</param>
    Public Sub Uwaga(ByVal tekst As String, Optional ByVal sekundy As Integer = -1)
        If sekundy <> 0 Then Okno(tekst, "Uwaga", New PytekOpcje(MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, MessageBoxIcon.Warning), {}, 0, 0, sekundy)
    End Sub

    ''' <summary>
    ''' Pytanie z przyciskami Tak i Nie (Esc - Nie); True, gdy wybrano Tak.
    ''' </summary>
    Public Function TakNie(ByVal tekst As String) As Boolean
        Return Okno(tekst, "Pytanie", New PytekOpcje(MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button1, MessageBoxIcon.Question), {}, 0, 0) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Komunikat o błędzie programisty (np. nieustawiona właściwość kontrolki).
    ''' </summary>
    Public Sub BladPrg(ByVal tekst As String)
        Okno(tekst, "Błąd programu", New PytekOpcje(MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, MessageBoxIcon.Error), {}, 0, 0)
    End Sub

    ''' <summary>
    ''' Pytanie z przyciskami wg opcji i własnymi napisami na nich. Każdy przycisk zwraca wynik
    ''' jak w MessageBox (np. AbortRetryIgnore: 1 - Abort, 2 - Retry, 3 - Ignore).
    ''' </summary>
    ''' <param name="przycisk1">Napis przycisku 1 ("" - zwykły napis); podobnie przycisk2 i przycisk3.</param>
    ''' <param name="przycisk_esc">Numer przycisku (od 1) naciskanego klawiszem Esc.</param>
    ''' <param name="przycisk_enter">Numer przycisku (od 1) naciskanego klawiszem Enter.</param>
    Public Function Pytek(ByVal tekst As String, ByVal opcje As PytekOpcje, ByVal tytul As String, ByVal przycisk1 As String, ByVal przycisk2 As String, ByVal przycisk3 As String, _
                          ByVal przycisk_esc As Integer, ByVal przycisk_enter As Integer) As DialogResult
        Return Okno(tekst, tytul, opcje, {przycisk1, przycisk2, przycisk3}, przycisk_esc, przycisk_enter)
    End Function

    ' Wspólne okno komunikatów: ikona, ColorLabel z tekstem i przyciski. esc i enter to numery
    ' przycisków (0: Esc - ostatni, Enter - domyślny); sekundy > 0 zamykają okno po tym czasie.
    Private Function Okno(ByVal tekst As String, ByVal tytul As String, ByVal opcje As PytekOpcje, ByVal etykiety() As String, _
                          ByVal esc As Integer, ByVal enter As Integer, Optional ByVal sekundy As Integer = -1) As DialogResult
        Dim wyniki() As DialogResult
        Select Case opcje.Przyciski
            Case MessageBoxButtons.OKCancel : wyniki = {DialogResult.OK, DialogResult.Cancel}
            Case MessageBoxButtons.AbortRetryIgnore : wyniki = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
            Case MessageBoxButtons.YesNoCancel : wyniki = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Case MessageBoxButtons.YesNo : wyniki = {DialogResult.Yes, DialogResult.No}
            Case MessageBoxButtons.RetryCancel : wyniki = {DialogResult.Retry, DialogResult.Cancel}
            Case Else : wyniki = {DialogResult.OK}
        End Select
        Dim ikona As Icon = Nothing
        Select Case opcje.Ikona
            Case MessageBoxIcon.Error : ikona = SystemIcons.Error
            Case MessageBoxIcon.Question : ikona = SystemIcons.Question
            Case MessageBoxIcon.Warning : ikona = SystemIcons.Warning
            Case MessageBoxIcon.Information : ikona = SystemIcons.Information
        End Select

        Using fm As New Form, opis As New ColorLabel, zegar As New Timer
            fm.Text = tytul
            fm.FormBorderStyle = FormBorderStyle.FixedDialog
            fm.MaximizeBox = False
            fm.MinimizeBox = False
            fm.ShowInTaskbar = False
            fm.StartPosition = FormStartPosition.CenterScreen
            opis.Text = tekst
            opis.Location = New Point(12, 12)
            If ikona IsNot Nothing Then
                fm.Controls.Add(New PictureBox With {.Image = ikona.ToBitmap, .Bounds = New Rectangle(12, 12, 32, 32)})
                opis.Left = 56
            End If
            opis.Size = opis.GetPreferredSize(Size.Empty)
            fm.Controls.Add(opis)

            Dim y As Integer = Math.Max(opis.Bottom, 44) + 12
            Dim szer As Integer = Math.Max(opis.Right + 12, wyniki.Length * 87 + 12)
            Dim przyciski(wyniki.Length - 1) As Button
            For i As Integer = 0 To wyniki.Length - 1
                przyciski(i) = New Button With {.DialogResult = wyniki(i), .Bounds = New Rectangle(szer - (wyniki.Length - i) * 87, y, 75, 23)}
                przyciski(i).Text = If(i < etykiety.Length AndAlso etykiety(i) > "", etykiety(i), napisy(wyniki(i)))
                fm.Controls.Add(przyciski(i))
            Next
            fm.ClientSize = New Size(szer, y + 35)
            Dim domyslny As Integer = Math.Min(CInt(opcje.Domyslny) >> 8, wyniki.Length - 1)
            fm.ActiveControl = przyciski(domyslny)
            fm.AcceptButton = przyciski(If(enter > 0, enter - 1, domyslny))
            fm.CancelButton = przyciski(If(esc > 0, esc, wyniki.Length) - 1)

            If sekundy > 0 Then
                zegar.Interval = sekundy * 1000
                AddHandler zegar.Tick, Sub() fm.Close()
                zegar.Start()
            End If
            Return fm.ShowDialog()
        End Using
    End Function
#End Region

End Module
