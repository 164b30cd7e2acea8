Imports Microsoft.VisualBasic

''' <summary>Kontrolki .NET i ich cechy.</summary>
Friend Module KontrolkiPrywatne

	''' <summary>
	''' Friend, so these strings are visible only inside this assembly.
	''' </summary>
	Friend Const wrt_nazwa As String = "wartosc"
	Friend Const opis_nazwa As String = "opis"

End Module
