Namespace Utility

    ''' <summary>
    ''' Operacje na składowych obiektów przez refleksję.
    ''' </summary>
    Public Class UtilityReflections

        ''' <summary>
        ''' Ustawia wartość publicznej właściwości obiektu o podanej nazwie; błąd obsługuje wg obsl.
        ''' </summary>
        Public Shared Sub SetPropertyValue(ByVal obj As Object, ByVal nazwa As String, ByVal wartosc As Object, ByVal obsl As ObslugaBledu)
            Try
                GetProperty(obj, nazwa, ObslugaBledu.PrzekazWyjatek).SetValue(obj, wartosc, Nothing)
            Catch ex As Exception
                ObsluzBlad(obsl, "Brak możliwości ustawienia właściwości ^+" & nazwa & "^-.", ex)
            End Try
        End Sub

    End Class

End Namespace
