''' <summary>
''' Wyjątek kończący operację przerwaną przez użytkownika (np. przyciskiem Przerwij monitora).
''' </summary>
Public Class OperacjaPrzerwanaException
    Inherits Exception

    Public Sub New()
        MyBase.New("Operacja została przerwana.")
    End Sub

    Public Sub New(ByVal _tekst As String)
        MyBase.New(_tekst)
    End Sub
End Class
