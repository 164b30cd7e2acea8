Imports Welnonex.Synchronizator

''' <summary>
''' Synchronizator bez serwera: SQL Server pod nieużywanym portem (połączenie odrzucone), bez
''' sterownika FoxPro. Pierwsza nieudana próba trwa do limitu połączenia (15 s); następne z tym
''' samym łańcuchem kończą się od razu, bo pula SqlClient pamięta błąd przez kilka sekund -
''' dlatego zadania wymagające serwera są w jednym teście.
''' </summary>
Public Class SynchroTests

    Private Function NowySynchro() As Synchronizator
        Return New Synchronizator("127.0.0.1,1", "Welnonex", "sa", "x", Path.GetTempPath, ObslugaBledu.Cicha)
    End Function

    ' Monitor zamknięty: bez okna, pasków i tekstu.
    Private Sub MonitorZamkniety()
        Assert.Empty(Application.OpenForms.OfType(Of Monitor))
        Assert.False(Monitor.PasekZapalony)
        Assert.Equal(0, Monitor.LiczbaLiniiTekstu)
    End Sub

    <Fact>
    Public Sub SerwerNieOdpowiada()
        Dim s = NowySynchro()
        s.PokazacMonitor = True
        s.Modul = "Test"
        Dim d As Date, c As Long, b As Boolean
        Assert.Equal(StanSynchronizacji.Blad, s.StanSynchro("", "t", "t"))
        Assert.Equal("Brak możliwości otwarcia połączenia z bazą danych 127.0.0.1,1.Welnonex/sa.", s.KomunikatBledu)
        Assert.False(s.PotwImport("", "t", "tabeli t", b, False, True))
        Assert.False(s.PoczSynchro(""))
        Assert.False(s.KoniecSynchro("", True))
        Assert.False(s.OstSynchro("", d))
        Assert.False(s.CzasSynchro("", c))
        Assert.False(s.TworzTabeleZFox("t", "t", GdyIstnieje.Usun))
        Assert.False(s.KopiujTabeleFox("t", "t"))
        Assert.False(s.KopiujTabeleDoFox("t", "t"))
        Assert.False(s.Podlaczony)
        Assert.Equal("Test", s.Modul)

        ' Zadania modułów same ustalają moduł, którego wiersze Synchronizacja czytają.
        Assert.Equal(StanSynchronizacji.Blad, s.StanSynchroMPK())
        Assert.Equal("MPK", s.Modul)
        Assert.False(s.SynchroKontr(7, 3))
        Assert.Equal("Kontrahenci", s.Modul)
        s.Rok = 2023
        Assert.False(s.WymaganeSynchroFk(d, c, b))
        Assert.Equal("FK", s.Modul)
        s.Modul = "Test"
        Assert.False(s.SynchrObrotyFk())
        Assert.Equal("FK", s.Modul)
        Assert.False(s.SynchroFOX("kontrahe", "Kontrahenci2", 1, "Aktualizacja", Nothing))
        Assert.Equal("Kontrahenci2", s.Modul)
        ' Każde zadanie, które wyszło wcześniej z bloku Using, zamknęło swój monitor.
        MonitorZamkniety()
    End Sub

    ' Jak SynchrObrotyFkDoMs: miesiąc w zagnieżdżonym bloku przesuwa pasek roku o swoje 4 kroki.
    <Fact>
    Public Sub ZagniezdzonyMonitorPrzekazujeKroki()
        Using New MonitorCloser("Rok")
            Monitor.ZapalPasek(48)
            For miesiac = 1 To 2
                Using New MonitorCloser("Miesiąc")
                    Monitor.ZapalPasek(4)
                    Monitor.ZwiekszPasek(4)
                End Using
                Dim pasek = Application.OpenForms.OfType(Of Monitor).Single.Controls.OfType(Of ProgressBar).Single
                Assert.Equal({4 * miesiac, 48}, {pasek.Value, pasek.Maximum})
            Next
        End Using
        MonitorZamkniety()
    End Sub

    <Fact>
    Public Sub RokKsiegowy()
        Dim s = NowySynchro()
        s.PokazacMonitor = True
        Assert.Throws(Of ArgumentException)(Sub() s.Rok = 0)
        Assert.Throws(Of ArgumentException)(Sub() s.Rok = -2023)
        ' Bez roku import obrotów FK nie rusza (przed łączeniem z serwerem), a pokazany monitor
        ' zamyka się mimo wyjątku.
        Assert.Throws(Of ArgumentNullException)(Function() s.SynchrObrotyFk())
        MonitorZamkniety()
    End Sub

    <Fact>
    Public Sub TworzTabeleBezNazwy()
        Dim s = NowySynchro()
        Assert.False(s.TworzTabeleZFox("", "t"))
        Assert.Equal("Brak nazwy tabeli SQL lub FOX.", s.KomunikatBledu)
        ' Czas operacji liczony od jej początku, nie od startu systemu.
        Assert.InRange(s.Stoper, 0, 1)
    End Sub

End Class
