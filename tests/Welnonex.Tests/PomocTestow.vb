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

End Module
