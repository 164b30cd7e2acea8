''' <summary>
''' Pomocniczy pomiar czasu: StartPom zaczyna pomiar, StopPom podaje czas od startu w sekundach.
''' </summary>
Public NotInheritable Class Stoper
    Private Shared start As Long

    Public Shared Sub StartPom()
        start = Environment.TickCount
    End Sub

    Public Shared Function StopPom() As Double
        Return (Environment.TickCount - start) / 1000
    End Function
End Class
