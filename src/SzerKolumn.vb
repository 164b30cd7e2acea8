Imports System.Windows.Forms

''' <summary>
''' Przechowuje opis dotycz¹cy dopasowania kolumny
''' ListView lub DataGrid.
''' </summary>
Public Class SzerKolumn
	''' <summary>Kolumna dopasowywana do list¹ nadrzêdn¹.</summary>
	Public Kolumna As Object
	''' <summary>Unormowana szerokoœæ kolumny.
	''' (patrz opis akcji <see cref="M:Welnonex.Kontrolki.DopasujKolumny">Kontrolki.DopasujKolumny</see>)</summary>
	Public SzerokoscWzgledna As Single
	''' <summary>Ustawia kolumnê i szerokoœæ kolumny.</summary>
	''' <param name="_kolumna">Kolumna</param>
	''' <param name="_szer_wzgl">Unormowana szerokoœæ kolumny.
	''' Patrz: 
	'''  <see cref="M:Welnonex.Kontrolki.DopasujKolumny">Kontrolki.DopasujKolumny</see></param>
	Public Sub New(ByVal _kolumna As Object, ByVal _szer_wzgl As Single)
		' Nothing fails both TypeOf tests, so a missing column also throws
		' InvalidCastException.
		If Not (TypeOf _kolumna Is DataGridColumnStyle Or _
		  TypeOf _kolumna Is ColumnHeader) Then _
		  Throw New System.InvalidCastException( _
			"Tylko szerokoœci kolumn DataGrid lub ListView.")
		' Both fields are public, so this check holds only at construction, and
		' dopasuj_kolumny overwrites the width.
		Me.Kolumna = _kolumna
		Me.SzerokoscWzgledna = _szer_wzgl
	End Sub

	''' <summary>
	''' Przygotowuje tablicê opisów powoduj¹c powiêkszanie
	''' siê ostatniej kolumny listy do koñca listy.
	''' </summary>
	''' <param name="_lv">Lista.</param>
	''' <returns>Tablica opisów.</returns>
	Public Shared Function OstKolumnaDopasowana(ByVal _lv As System.Windows.Forms.ListView) As SzerKolumn()
		' Zero marks the last column as the one that takes the leftover width. A list with no
		' columns gives index -1, and the indexer throws.
		Return New SzerKolumn() { _
		 New SzerKolumn(_lv.Columns(_lv.Columns.Count - 1), 0.0F) _
		}
	End Function

	''' <summary>
	''' Tworzy rozszerzalny opis tekstowy zawieraj¹cy nazwê kolumny
	''' i jej unomowan¹ szerokoœæ.
	''' </summary>
	''' <returns>Rozszerzalny opis tekstowy.</returns>
	<System.Diagnostics.CodeAnalysis.SuppressMessage( _
	 "Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
	Public Overrides Function ToString() As String
		' Yields header text, a colon and the relative width, for example "Name: 25".
		Return CType( _
		  ZennoMex.GetPropertyValue(Me.Kolumna, "Text", ObslugaBledu.Brak_reakcji), String) + _
		  ": " + Me.SzerokoscWzgledna.ToString()
	End Function
End Class

''' <summary>
''' Przechowuje opis dotycz¹cy dopasowania kolumny
''' ListView.
''' </summary>
Public Class SzerKolumnListView
	Inherits SzerKolumn
	''' <summary>Ustawia kolumnê i unormowana szerokoœæ kolumny.</summary>
	''' <param name="_kolumna"> Kolumna</param>
	''' <param name="_szer_wzgl"> Unormowana szerokoœæ kolumny.
	''' Patrz: <see cref="M:Welnonex.Kontrolki.DopasujKolumny">Kontrolki.DopasujKolumny</see></param>
	Public Sub New(ByVal _kolumna As ColumnHeader, ByVal _szer_wzgl As Single)
		' The ColumnHeader parameter moves the type check to compile time. The base check
		' still runs.
		MyBase.New(_kolumna, _szer_wzgl)
	End Sub
End Class

''' <summary>
''' Przechowuje opis dotycz¹cy dopasowania kolumny
''' DataGrid.
''' </summary>
Public Class SzerKolumnDataGrid
	Inherits SzerKolumn
	''' <summary>Ustawia kolumnê i unormowana szerokoœæ kolumny.</summary>
	''' <param name="_kolumna"> Kolumna</param>
	''' <param name="_szer_wzgl"> Unormowana szerokoœæ kolumny.
	''' Patrz: <see cref="M:Welnonex.Kontrolki.DopasujKolumny">Kontrolki.DopasujKolumny</see></param>
	Public Sub New(ByVal _kolumna As DataGridColumnStyle, ByVal _szer_wzgl As Single)
		MyBase.New(_kolumna, _szer_wzgl)
	End Sub
End Class
