' WinForms controls share one message queue under Mono: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Pomoc testów wspólna dla klas testowych.</summary>
Friend Module PomocTestow

    ''' <summary>Pokazuje formularz z kontrolkami w znanym miejscu ekranu.</summary>
    Friend Function Forma(ParamArray kontrolki() As Control) As Form
        Dim f As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .Size = New Size(600, 400)}
        f.Controls.AddRange(kontrolki)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Uruchomiony zegar, który odczytuje do listy tekst każdego okna Uwaga i je zamyka.</summary>
    Friend Function ZbieraczUwag(ByVal komunikaty As List(Of String)) As Timer
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim u As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Text = "Uwaga")
                               If u Is Nothing Then Return
                               komunikaty.Add(u.Controls.OfType(Of ColorLabel).Single.Text)
                               u.Close()
                           End Sub
        t.Start()
        Return t
    End Function

End Module
