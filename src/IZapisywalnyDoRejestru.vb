''' <summary>
''' Kontrolka zapisująca i odczytująca swoje ustawienia przez TBListaParametrowReg.
''' </summary>
Public Interface IZapisywalnyDoRejestru
    Sub CzytajZRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String)
    Sub ZapiszDoRejestru(ByVal sender As Object, ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String)
End Interface
