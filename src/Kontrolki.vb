#Region " Using directives "
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Collections
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
#End Region


''' <summary>Enumeracja wspólnych u¿ytych w programie sta³ych.</summary>
Public Module Kontrolki

	''' <summary>
	''' Reakcja formularza na naciœniêcie klawisza Enter.
	''' </summary>
	Public Enum EnterAction
		''' <summary>Standardowa reakcja - fokus przechodzi na kolejn¹ kontrolkê na formularzu.</summary>
		Standard
		''' <summary>Wstrzymanie do zatwierdzenia zmian w kontrolce edytuj¹cej.</summary>
		Validate
		''' <summary>
		''' Reakcja emuluj¹ca naciœniêcie klawisza "Tab"
		''' (fokus przechodzi na kolejn¹ kontrolkê na formularzu).
		''' </summary>
		Tab
	End Enum

#Region " Sta³e generowania id w mianownByID na formularzach "
#Region " ListView "
	''' <summary>Funkcje pobierania danych dla kontrolek wyœwietlaj¹cych listy.</summary>
	Public Enum FunkcjaZrodlaDanychListy
		''' <summary>Pobieranie pe³nej tabeli Ÿród³owej (dla przycisków edycji).</summary>
		TabelaZrodlowa
		''' <summary>Pobieranie listy pozycji wybranych na liœcie (dla przycisków kasowania).</summary>
		PozycjeListy
	End Enum

	''' <summary>
	''' One delegate serves both cases: the full source table for edit buttons or the selected
	''' rows for delete buttons, chosen by _funkcja.
	''' </summary>
	Public Delegate Function ZrodloDanychListyDelegate(ByVal _funkcja As FunkcjaZrodlaDanychListy) As DataTable
#End Region
#End Region

	''' <summary>
	''' Sets column widths so the columns in _kolekcja fill _szerokosc pixels. In _opis, a
	''' positive SzerokoscWzgledna is a percentage of the free width. Zero marks a column that
	''' takes what is left. A negative value, like a column with no descriptor, keeps its
	''' current width. Zero and positive entries are rewritten in place, so a reused array means
	''' something different on the next call.
	''' </summary>
	Friend Sub dopasuj_kolumny( _
		ByVal _kolekcja As ICollection, _
		ByVal _szerokosc As Single, _
		ByVal _opis() As SzerKolumn _
	)
		Dim kolumna_1 As Object
		Dim opis_kol As SzerKolumn

		'Jeœli nie podano opisu kolumn
		If _opis Is Nothing OrElse _opis.Length = 0 Then _
		  Return

		'Odejmij od dostêpnej szerokoœci szerokoœæ kolumn o szerokoœciach sta³ych
		Const odstep As Integer = 1
		' Room for a vertical scroll bar is always reserved, shown or not.
		Dim szer As Integer = System.Windows.Forms.SystemInformation.VerticalScrollBarWidth
		For Each kolumna_1 In _kolekcja
			Dim znalazlem As Boolean = False
			For Each opis_kol In _opis
				' Only zero or positive descriptors make a column resizable. Negative ones
				' count as fixed.
				If kolumna_1 Is opis_kol.Kolumna And opis_kol.SzerokoscWzgledna >= 0.0F Then
					znalazlem = True
					Exit For
				End If
			Next opis_kol
			' Each fixed column costs its width plus one pixel of gap.
			If Not znalazlem Then _
			  szer += CInt(ZennoMex.GetPropertyValue(kolumna_1, "Width", ObslugaBledu.Brak_reakcji)) + odstep
		Next kolumna_1
		' From here szer holds the free width. For example, 500 wide, a 17 pixel scroll bar
		' and one fixed 100 pixel column give 500 - 118 - 1 = 381.
		szer = CInt(_szerokosc - szer - 1)

		'Jeœli szerokoœæ bezwzglêdna jest wiêksza od zera
		If szer > 0 Then
			'Zlicz kolumny za¿¹dam¹cego dostosowania i wylicz sumê ich szerokoœci wzglêdnych
			Dim il_za As Integer = 0
			Dim szer_wzgl As Single = 0.0F
			For Each opis_kol In _opis
				Select Case Math.Sign(opis_kol.SzerokoscWzgledna)
					Case -1
						'Nic
					Case 0
						il_za += 1
					Case 1
						szer_wzgl += opis_kol.SzerokoscWzgledna
				End Select
			Next opis_kol

			'Okreœl przelicznik procentowy
			Dim przel As Single
			' Each fill column reserves 5 percent. When percentages plus reserves exceed 100,
			' przel scales the percentages down to 100 minus the reserves. For example, a sum
			' of 120 with one fill column gives przel 120/95, so the percentages sum to 95 and
			' 5 remain for the fill column.
			If szer_wzgl + il_za * 5 > 100.0F Then
				przel = szer_wzgl / (100 - il_za * 5)
			Else
				przel = 1.0F
			End If

			'Dla kolumn o staej szerokoci i kolumn za¿¹dam¹cego dostosowania:
			Dim il_wyzn As Integer = 0
			Dim kolumna_za As Object = Nothing
			For Each opis_kol In _opis
				Select Case Math.Sign(opis_kol.SzerokoscWzgledna)
					Case -1
						'Pomiñ
						Exit Select
					' The share is only recorded here. The width comes from the remainder step
					' below.
					Case 0
						'Wylicz szerokoœæ wzglêdn¹ dla kolumn za¿¹dam¹cego dostosowania:
						If il_wyzn < il_za Then _
						  opis_kol.SzerokoscWzgledna = (100.0F - szer_wzgl / przel) / il_za
						'Zapamiêtaj kolumnê na której nastêpi resztkowe dopasowanie
						'(gdy szerokoœæ wyznaczona > 100 lub < 100)
						il_wyzn += 1
						' With several fill columns, only the last one in _opis is resized in
						' this call.
						kolumna_za = opis_kol.Kolumna
					' For example, 25 percent of 381 free pixels gives width 95.
					Case 1
						'Przeskaluj szerokoœæ wzglêdn¹
						If przel > 1.0F Then _
						  opis_kol.SzerokoscWzgledna /= przel
						'Dopasowanie szerokoœci kolumny o ustalonej szerokoœci wzglêdnej
						Utility.UtilityReflections.SetPropertyValue(opis_kol.Kolumna, "Width", _
						  CInt(opis_kol.SzerokoscWzgledna * szer / 100.0F), ObslugaBledu.Brak_reakcji)
				End Select
			Next opis_kol

			'Jeœli istnieje kolumna za¿¹dam¹cego dostosowania:
			'(resztkowe dopasowanie)
			If Not kolumna_za Is Nothing Then
				' The fill column gets the exact remainder, so pixels lost to CInt on the
				' percentage columns end up here.
				szer = System.Windows.Forms.SystemInformation.VerticalScrollBarWidth
				For Each kolumna_1 In _kolekcja
					If kolumna_1 Is kolumna_za Then _
					  Continue For
					szer += CInt(ZennoMex.GetPropertyValue(kolumna_1, "Width", ObslugaBledu.Brak_reakcji)) + odstep
				Next kolumna_1
				Utility.UtilityReflections.SetPropertyValue(kolumna_za, "Width", CInt(_szerokosc - szer - 1), ObslugaBledu.Brak_reakcji)
			End If

		Else
			'Brak miejsca - wyzeruj szerokoœci opisanych kolumn
			For Each opis_kol In _opis
				' With no free width, every described column is set to zero, negative ones
				' included.
				Utility.UtilityReflections.SetPropertyValue(opis_kol.Kolumna, "Width", 0, ObslugaBledu.Brak_reakcji)
			Next opis_kol
		End If

	End Sub

#Region " Dopasowywanie szerokoœci kolumn do szerokoœci wzglêdnych "
#Region " ListView "
	''' <summary>
	''' Powiêksza szerokoœæ ostatniej kolumny listy tak,
	''' aby poszerzya siê do koñca listy.
	''' </summary>
	''' <param name="_lv">Lista.</param>
	<System.Diagnostics.CodeAnalysis.SuppressMessage( _
	 "Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")> _
	Public Sub DopasujOstatniaKolumne(ByVal _lv As System.Windows.Forms.ListView)
		WelnonexListView.DopasujOstatniaKolumne(_lv)
	End Sub

	''' <summary>
	''' Dopasowywanie szerokoœci wzglêdnej kolumn do szerokoœci okna.
	''' </summary>
	''' <param name="_lv">Lista.</param>
	''' <param name="_opis">Opisy kolumn 
	'''  (po jednym dla ka¿dej kolumny lub dla kolumny ostatniej).</param>
	''' <example>
	'''  <p>Unormowana szerokoœæ lub szerokoœci wzglêdne kolumn,
	'''  w jakich maj¹ zostaæ rozci¹gniête ColumnHeadery ListView.</p>
	'''  <list type="bullet">
	'''      <item>
	'''    <p>Ostatni element reprezentuje ostatni¹ kolumnê, która ma siê dopasowaæ
	'''      do aktualnej szerokoœci kontrolki.</p>
	'''      <p>Wartoœæ 0 oznacza kolumnê o ustalonej szerokoœci.</p>
	'''    <p>Wartoœæ ujemna oznacza kolumnê, która ma siê dopasowaæ do aktualnej
	'''      szerokoœci kontrolki.</p>
	'''  </item>
	'''  <item>
	'''    <p>Wartoœci dodatnie oznaczaj¹ procent szerokoœci
	'''      przeznaczonej na kolumnê.</p>
	'''    <p>Suma elementów nie powinna przekraczaæ 100.</p>
	'''    <p>Ka¿dy element reprezentuje jedn¹ kolumnê.</p>
	'''  </item>
	'''  <list>
	'''  <example>
	'''    <code>
	'''      DopasujKolumny(lvDane, _
	'''        New SzerKolumnListView() {_
	'''          New SzerKolumnListView(chNazwa, ..6),_
	'''          New SzerKolumnListView(chUwagi, -1)_
	'''        })
	'''    </code>
	'''  </example>
	<System.Diagnostics.CodeAnalysis.SuppressMessage( _
	 "Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")> _
	Public Sub DopasujKolumny( _
	 ByVal _lv As System.Windows.Forms.ListView, _
	 ByVal _opis() As SzerKolumn _
	)
		WelnonexListView.DopasujKolumny(_lv, _opis)
	End Sub
#End Region

#Region " DataGrid "
	''' <summary>
	''' Powiêksza szerokoœæ ostatniej kolumny siatki danych tak,
	''' aby poszerzya siê do koñca listy.
	''' </summary>
	''' <param name="_dg">Siatka danych.</param>
	<System.Diagnostics.CodeAnalysis.SuppressMessage( _
	 "Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")> _
	Public Sub DopasujOstatniaKolumne(ByVal _dg As System.Windows.Forms.DataGrid)
		WelnonexDataGrid.DopasujOstatniaKolumne(_dg)
	End Sub

	''' <summary>
	''' Dopasowywanie szerokoœci wzglêdnej kolumn do szerokoœci okna.
	''' </summary>
	''' <param name="_dg">Siatka danych.</param>
	''' <param name="_opis">Opisy kolumn 
	'''  (po jednym dla ka¿dej kolumny lub dla kolumny ostatniej).</param>
	''' <example>
	'''  <p>Unormowana szerokoœæ lub szerokoœci wzglêdne kolumn,
	'''  w jakich maj¹ zostaæ rozci¹gniête ColumnHeadery DataGrid.</p>
	'''  <list type="bullet">
	'''      <item>
	'''    <p>Ostatni element reprezentuje ostatni¹ kolumnê, która ma siê dopasowaæ
	'''      do aktualnej szerokoœci kontrolki.</p>
	'''      <p>Wartoœæ 0 oznacza kolumnê o ustalonej szerokoœci.</p>
	'''    <p>Wartoœæ ujemna oznacza kolumnê, która ma siê dopasowaæ do aktualnej
	'''      szerokoœci kontrolki.</p>
	'''  </item>
	'''  <item>
	'''    <p>Wartoœci dodatnie oznaczaj¹ procent szerokoœci
	'''      przeznaczonej na kolumnê.</p>
	'''    <p>Suma elementów nie powinna przekraczaæ 100.</p>
	'''    <p>Ka¿dy element reprezentuje jedn¹ kolumnê.</p>
	'''  </item>
	'''  <list>
	'''  <example>
	'''    <code>
	'''      DopasujKolumny(dgDane, _
	'''        New SzerKolumnDataGrid() {_
	'''          New SzerKolumnDataGrid(tsc2.GridColumnStyles(2 + ckPokazFK.Checked), ..5),_
	'''          New SzerKolumnDataGrid(tsc2.GridColumnStyles(3 + ckPokazFK.Checked), .-1)_
	'''        })
	'''    </code>
	'''  </example>
	<System.Diagnostics.CodeAnalysis.SuppressMessage( _
	 "Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")> _
	Public Sub DopasujKolumny( _
	 ByVal _dg As System.Windows.Forms.DataGrid, _
	 ByVal _opis() As SzerKolumn _
	)
		WelnonexDataGrid.DopasujKolumny(_dg, _opis)
	End Sub
#End Region
#End Region

#Region " Dopasowywanie kontrolek do kolumn "
	''' <summary>
	''' Uwa¿a kontrolkê za edytor kolumny listy
	''' i ustawia jej pozycjê i szerokoœæ
	''' tak, aby odpowiada³a pozycji i szerokoœci kolumny.
	''' </summary>
	''' <param name="_ch">Kolumna listy.</param>
	''' <param name="_ct">Kontrolka reprezentuj¹ca kolumnê.</param>
	<System.Diagnostics.CodeAnalysis.SuppressMessage( _
	 "Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")> _
	Public Sub DopasujKontrolkeDoKolumny( _
	 ByVal _ch As System.Windows.Forms.ColumnHeader, _
	 ByVal _ct As Control _
	)
		Dim lv As ListView = _ch.ListView
		' A header not added to a list has no ListView, and the editor is left unchanged.
		If lv Is Nothing Then _
		  Exit Sub
		Dim lewy As Integer = 0
		Dim ch As ColumnHeader
		' Offsets follow the order of lv.Columns, not the display order after columns are
		' reordered.
		For Each ch In lv.Columns
			If ch Is _ch Then
				' ClientRectangle.Left is zero for a Control, so this adds lv.Left. The result
				' is in the list's parent coordinates.
				lewy += lv.ClientRectangle.Left + _
				  lv.Left
				_ct.Left = lewy
				_ct.Width = ch.Width
				Exit For
			End If
			lewy += ch.Width
		Next ch
	End Sub

	''' <summary>
	''' Uwa¿a kontrolkê za edytor kolumny w siatce danych
	''' i ustawia jej pozycjê i szerokoœæ
	''' tak, aby odpowiada³a pozycji i szerokoœci kolumny.
	''' </summary>
	''' <param name="_cs">Kolumna siatki.</param>
	''' <param name="_ct">Kontrolka reprezentuj¹ca kolumnê.</param>
	<System.Diagnostics.CodeAnalysis.SuppressMessage( _
	 "Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")> _
	Public Sub DopasujKontrolkeDoKolumny( _
	 ByVal _cs As System.Windows.Forms.DataGridColumnStyle _
	 , ByVal _ct As Control _
	)
		Dim tsc As DataGridTableStyle = _cs.DataGridTableStyle
		If tsc Is Nothing Then _
		  Exit Sub
		Dim lewy As Integer = 0
		Dim cs As DataGridColumnStyle
		For Each cs In tsc.GridColumnStyles
			If cs Is _cs Then
				lewy += tsc.DataGrid.ClientRectangle.Left + _
				  tsc.DataGrid.Left
				' Grid columns start after the row header when it is visible.
				If tsc.RowHeadersVisible Then _
				  lewy += tsc.RowHeaderWidth
				' Subtracts the Left of the editor's parent. An editor without a parent keeps
				' the grid-based value.
				If Not _ct.Parent Is Nothing Then _
				  lewy -= _ct.Parent.Left
				_ct.Left = lewy
				_ct.Width = cs.Width
				Exit For
			End If
			lewy += cs.Width
		Next
	End Sub
#End Region

End Module
