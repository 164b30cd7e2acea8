''' <summary>
''' Tests the message dialogs, the error handler, ColorLabel and WelnonexComboBox.Clear. Most tests
''' run a blocking call through Pokazane: a 300 ms WinForms timer ticks inside the dialog's own
''' message loop. On that tick it reads the last open form's ColorLabel text and hands the form to a
''' callback, which presses a button (found by Przycisk) or closes the form so the call can return.
''' ColorLabel formatting is checked by rendering the label to a bitmap and counting dark pixels.
''' </summary>
Public Class KomunikatyTests

    ' Wykonuje dzialanie; okno komunikatu, które ono pokaże, dostaje po chwili odpowiedz.
    ' Wynik: tekst okna (Nothing - okna nie było).
    Private Shared Function Pokazane(dzialanie As Action, odpowiedz As Action(Of Form)) As String
        ' Stays Nothing when no dialog appears: dzialanie then returns without pumping messages,
        ' and the timer is disposed before it ever ticks.
        Dim tekst As String = Nothing
        ' A Windows Forms timer ticks on the UI thread's message loop, so the tick can only run
        ' while a modal dialog started by dzialanie is pumping messages. The 300 ms give that
        ' dialog time to be created.
        Using t As New Timer With {.Interval = 300}
            AddHandler t.Tick, Sub()
                                   ' Stops first so the handler runs once; a second tick could
                                   ' pick up another form after the dialog has closed.
                                   t.Stop()
                                   ' The dialog is taken to be the most recently opened form.
                                   ' Single on the next line throws unless that form holds exactly
                                   ' one ColorLabel.
                                   Dim f As Form = Application.OpenForms.Cast(Of Form).Last
                                   tekst = f.Controls.OfType(Of ColorLabel).Single.Text
                                   ' The callback must close the dialog, otherwise dzialanie never
                                   ' returns and the test hangs.
                                   odpowiedz(f)
                               End Sub
            t.Start()
            dzialanie()
        End Using
        Return tekst
    End Function

    Private Shared Function Przycisk(f As Form, napis As String) As Button
        ' Single throws unless exactly one button carries this caption, compared exactly,
        ' including the ampersand of the mnemonic.
        Return f.Controls.OfType(Of Button).Single(Function(b) b.Text = napis)
    End Function

    ''' <summary>
    ''' Each row names either a caption to press, or Esc/Enter for the form's
    ''' CancelButton/AcceptButton, together with the DialogResult Pytek must return. The three
    ''' custom captions stand in for Abort, Retry and Ignore, in that order.
    ''' </summary>
    <Theory>
    <InlineData("&Przerwij", DialogResult.Abort)>
    <InlineData("&Ok", DialogResult.Retry)>
    <InlineData("&Nie pytaj", DialogResult.Ignore)>
    <InlineData("Esc", DialogResult.Abort)>
    <InlineData("Enter", DialogResult.Retry)>
    Sub PytekZwracaWynikNacisnietegoPrzycisku(napis As String, wynik As DialogResult)
        ' Jak w Synchronizator.przetworz_obroty: Esc - przycisk 1, Enter - przycisk 2.
        Dim opcje As New PytekOpcje(MessageBoxButtons.AbortRetryIgnore, MessageBoxDefaultButton.Button2, MessageBoxIcon.Information)
        Dim r As DialogResult
        ' r is assigned inside the lambda, which Pokazane runs synchronously, so it is set before
        ' the assertions below.
        Dim tekst As String = Pokazane(Sub() r = Pytek("Nr ^+x^-.|Dalej?", opcje, "Import FK", "&Przerwij", "&Ok", "&Nie pytaj", 1, 2),
            Sub(f)
                Select Case napis
                    Case "Esc" : f.CancelButton.PerformClick()
                    Case "Enter" : f.AcceptButton.PerformClick()
                    Case Else : Przycisk(f, napis).PerformClick()
                End Select
            End Sub)
        ' The label keeps the raw text, so the formatting codes ^+, ^- and | are still present in
        ' ColorLabel.Text.
        Assert.Equal("Nr ^+x^-.|Dalej?", tekst)
        Assert.Equal(wynik, r)
    End Sub

    <Fact>
    Sub TakNieOdpowiadaWgPrzycisku()
        Dim r As Boolean
        ' Pressing Tak must give True; pressing the form's CancelButton must give False.
        Pokazane(Sub() r = TakNie("Zaktualizować?"), Sub(f) Przycisk(f, "&Tak").PerformClick())
        Assert.True(r)
        Pokazane(Sub() r = TakNie("Zaktualizować?"), Sub(f) f.CancelButton.PerformClick())
        Assert.False(r)
    End Sub

    <Fact>
    Sub UwagaZCzasemZamykaSieSamaAZeroNicNiePokazuje()
        ' Safety timer: if a timed Uwaga does not close itself, this closes the last open form
        ' after 5 s so the test ends instead of hanging. The 4000 ms bound would then fail.
        Using awaryjny As New Timer With {.Interval = 5000}
            AddHandler awaryjny.Tick, Sub() Application.OpenForms.Cast(Of Form).LastOrDefault?.Close()
            awaryjny.Start()
            Dim sw As Stopwatch = Stopwatch.StartNew
            ' A time of zero must return at once, within 500 ms, without a window.
            Uwaga("nic", 0)
            Assert.InRange(sw.ElapsedMilliseconds, 0L, 500L)
            sw.Restart()
            ' With 1 s the call must block for about a second, at least 900 ms, and return well
            ' before the safety timer fires.
            Uwaga("^+Łączny czas^-: 1 s", 1)
            Assert.InRange(sw.ElapsedMilliseconds, 900L, 4000L)
        End Using
    End Sub

    <Fact>
    Sub ObsluzBladWgTrybu()
        Dim ex As New InvalidOperationException("zła wartość")
        ' Standard shows the message joined to the exception message with |, or the exception
        ' message alone when the message is empty.
        Assert.Equal("Błąd zapisu|zła wartość", Pokazane(Sub() ObsluzBlad(ObslugaBledu.Standard, "Błąd zapisu", ex), Sub(f) f.Close()))
        Assert.Equal("zła wartość", Pokazane(Sub() ObsluzBlad(ObslugaBledu.Standard, "", ex), Sub(f) f.Close()))
        ' Cicha and Brak_reakcji show no window, so Pokazane returns Nothing.
        Assert.Null(Pokazane(Sub() ObsluzBlad(ObslugaBledu.Cicha, "x", ex), Sub(f) f.Close()))
        Assert.Null(Pokazane(Sub() ObsluzBlad(ObslugaBledu.Brak_reakcji, "x", ex), Sub(f) f.Close()))
        ' PrzekazWyjatek rethrows the very exception object passed in; called without one, it
        ' throws an exception whose message is the given text.
        Assert.Same(ex, Assert.Throws(Of InvalidOperationException)(Sub() ObsluzBlad(ObslugaBledu.PrzekazWyjatek, "x", ex)))
        Assert.Equal("Brak tabeli", Assert.ThrowsAny(Of Exception)(Sub() ObsluzBlad(ObslugaBledu.PrzekazWyjatek, "Brak tabeli")).Message)
    End Sub

    ' Ciemne punkty etykiety z tekstem narysowanej na bitmapie.
    Private Shared Function Atrament(tekst As String) As Point()
        ' A 300 by 80 label in black on white; every pixel darker than brightness 0.5 counts as
        ' ink, so an empty result means nothing was drawn.
        Using l As New ColorLabel With {.Text = tekst, .Size = New Size(300, 80), .BackColor = Color.White, .ForeColor = Color.Black},
              b As New Bitmap(300, 80)
            l.DrawToBitmap(b, New Rectangle(0, 0, 300, 80))
            Return (From x In Enumerable.Range(0, 300) From y In Enumerable.Range(0, 80)
                    Where b.GetPixel(x, y).GetBrightness < 0.5 Select New Point(x, y)).ToArray
        End Using
    End Function

    <Fact>
    Sub ColorLabelKodyFormatujaANieSaTekstem()
        ' UsunFormatowanie must drop ^+, ^-, ^I+, ^I- and ^W[8] and turn | into vbCrLf.
        Assert.Equal("Błąd ODBC:" & vbCrLf & "HY000: gruby kursywa", ColorLabel.UsunFormatowanie("Błąd ODBC:^W[8]|HY000: ^+gruby^- ^I+kursywa^I-"))
        ' Text made only of codes and line breaks must draw no ink.
        Assert.Empty(Atrament("^+^-^I+^I-|^W[8]|"))
        Dim zwykly = Atrament("WWW"), gruby = Atrament("^+WWW^-"), kursywa = Atrament("^I+WWW^I-"), dwa = Atrament("WWW|WWW")
        Assert.NotEmpty(zwykly)
        ' Bold must draw more ink than plain text, italic must draw at different pixels, and two
        ' lines must keep the same right edge while spanning more than twice the height.
        Assert.True(gruby.Length > zwykly.Length)
        Assert.NotEqual(zwykly, kursywa)
        Assert.Equal(zwykly.Max(Function(p) p.X), dwa.Max(Function(p) p.X))
        Assert.True(dwa.Max(Function(p) p.Y) - dwa.Min(Function(p) p.Y) > 2 * (zwykly.Max(Function(p) p.Y) - zwykly.Min(Function(p) p.Y)))
        ' ^W[n] poszerza okno komunikatu dla długiego tekstu.
        Dim dlugi As String = String.Join(" ", Enumerable.Repeat("słowo", 200))
        ' The same 200 words with a ^W[8] prefix must prefer a width over 1.5 times that of the
        ' plain label.
        Using waski As New ColorLabel With {.Text = dlugi}, szeroki As New ColorLabel With {.Text = "^W[8]" & dlugi}
            Assert.True(szeroki.GetPreferredSize(Size.Empty).Width > 1.5 * waski.GetPreferredSize(Size.Empty).Width)
        End Using
    End Sub

    <Fact>
    Sub ClearWelnonexComboBoxMimoPrzeslonietegoItems()
        ' WelnonexComboBox.Items przesłania ComboBox.Items; Clear szuka Items przez refleksję.
        Using c As New WelnonexComboBox
            c.DodajPozycje(1, "Jeden")
            c.DodajPozycje(2, "Dwa")
            Assert.Equal(2, CType(c, ComboBox).Items.Count)
            ' Items is shadowed, so the base list is read through a ComboBox cast; both it and
            ' c.Count must drop from 2 to 0.
            c.Clear()
            Assert.Equal(0, c.Count)
            Assert.Equal(0, CType(c, ComboBox).Items.Count)
        End Using
    End Sub

End Class
