Imports System.Globalization
Imports System.Reflection

' Testy masek (Maskownica, WelnonexTextBox, kolumny siatki) i filtru FiltrPola.
Public Class MaskiTests
    Implements IDisposable

    Private ReadOnly kultura As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = kultura
    End Sub

    Private Shared Function Firmy() As DataTable
        Dim tb As New DataTable("Firmy")
        tb.Columns.Add("Id", GetType(Integer))
        tb.Columns.Add("Nazwa", GetType(String))
        tb.Columns.Add("Kod", GetType(String))
        tb.Columns.Add("Obrot", GetType(Decimal))
        Dim i As Integer = 0
        For Each f In {"Alfa|00-950|1234.5", "Beta|12-345|10", "Cezar|12-999|12", "Delta|30-001|-3", "Echo|31-000|0", "Epsilon|45-100|100", "Kappa|80-200|7", "O'Brien|90-000|12"}
            Dim p() As String = f.Split("|"c)
            i += 1
            tb.Rows.Add(i, p(0), p(1), Decimal.Parse(p(2), CultureInfo.InvariantCulture))
        Next
        Return tb
    End Function

    ''' <summary>Nazwy firm, które przechodzą przez filtr (RowFilter).</summary>
    Private Shared Function Przechodza(ByVal filtr As String) As String
        Dim dv As New DataView(Firmy()) With {.RowFilter = filtr, .Sort = "Nazwa"}
        Return String.Join(",", dv.Cast(Of DataRowView).Select(Function(r) CStr(r("Nazwa"))))
    End Function

    ''' <summary>Wiersze filtru "od|do|wyłącz;..." wpisane wprost do jego tabeli.</summary>
    Private Shared Function Filtr(ByVal pole As String, ByVal maska As String, ByVal wiersze As String) As FiltrPola
        Dim fp As New FiltrPola With {.NazwaPola = pole, .Maska = maska}
        Dim tb As DataTable = CType(GetType(FiltrPola).GetField("tb", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(fp), DataTable)
        For Each w In wiersze.Split(";"c).Where(Function(x) x > "")
            Dim p() As String = w.Split("|"c)
            tb.Rows.Add(If(p(0) = "", DBNull.Value, p(0)), If(p(1) = "", DBNull.Value, p(1)), p(2) = "1")
        Next
        Return fp
    End Function

    ''' <summary>Okno filtru otwarte przyciskiem; zegar wykonuje w nim akcję i zamyka je przyciskiem o podanym tekście.</summary>
    Private Shared Sub Okno(ByVal fp As FiltrPola, ByVal akcja As Action(Of DataTable), ByVal przycisk As String)
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   Dim okno As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Text = "Filtr")
                                   If okno Is Nothing Then Return
                                   t.Stop()
                                   Dim dg As WelnonexDataGrid = okno.Controls.OfType(Of WelnonexDataGrid).Single
                                   akcja(CType(dg.DataSource, DataSet).Tables(dg.DataMember))
                                   okno.Controls.OfType(Of Button).Single(Function(b) b.Text = przycisk).PerformClick()
                               End Sub
            t.Start()
            fp.Controls.OfType(Of Button).Single.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub FiltrPola_OknoFiltrujeFirmy()
        Dim pole As New TextBox
        Dim fp As New FiltrPola With {.NazwaPola = "Nazwa", .NazwaPolaOpis = "Firma", .PoleTextBox = pole}
        Using f As New Form
            f.Controls.AddRange(New Control() {fp, pole})
            f.Show()
            Dim bt As Button = fp.Controls.OfType(Of Button).Single
            Dim tp As ToolTip = CType(GetType(FiltrPola).GetField("_tpInfo", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(fp), ToolTip)
            Okno(fp, Sub(tb)
                         tb.Rows.Add("Alfa", "Delta", False)
                         tb.Rows.Add("Beta", "Cezar", True)
                     End Sub, "&OK")
            Assert.Equal("Alfa,Delta", Przechodza(fp.FiltrSql))
            Assert.Equal("Firma: =  [Alfa … Delta] oraz ≠ [Beta … Cezar]", fp.OpisFiltru)
            Assert.Equal(fp.OpisFiltru, tp.GetToolTip(bt))
            Assert.Equal(New Size(14, 14), bt.Image.Size)
            Assert.False(pole.Enabled)
            ' Wyczyść usuwa wiersze.
            Dim ile As Integer
            Okno(fp, Sub(tb) ile = tb.Rows.Count, "&Wyczyść")
            Assert.Equal(2, ile)
            Assert.True(fp.IsEmpty)
            Assert.Equal("", tp.GetToolTip(bt))
            Assert.Equal(New Size(16, 16), bt.Image.Size)
            Assert.True(pole.Enabled)
        End Using
    End Sub

    <Theory>
    <InlineData("Alfa|Cezar|0;Beta||1", "Alfa", "F: =  [Alfa … Cezar] oraz < Beta")>
    <InlineData("Alfa|Cezar|0;Kappa|O|0;Beta|Beta|1", "Alfa,Cezar,Kappa", "F: =  [Alfa … Cezar] oraz =  [Kappa … O] oraz ≠ Beta")>
    <InlineData("|Beta|0", "Alfa,Beta", "F: ≤ Beta")>
    <InlineData("Kappa||0;|Beta|0", "Alfa,Beta,Kappa,O'Brien", "F: ≥ Kappa oraz ≤ Beta")>
    <InlineData("|Delta|1", "Echo,Epsilon,Kappa,O'Brien", "F: > Delta")>
    <InlineData("E*||0", "Echo,Epsilon", "F: = E*")>
    <InlineData("*a||1", "Cezar,Echo,Epsilon,O'Brien", "F: ≠ *a")>
    <InlineData("O'Brien|O'Brien|0", "O'Brien", "F: = O'Brien")>
    <InlineData("||0;||1", "Alfa,Beta,Cezar,Delta,Echo,Epsilon,Kappa,O'Brien", "")>
    <InlineData("", "Alfa,Beta,Cezar,Delta,Echo,Epsilon,Kappa,O'Brien", "")>
    Public Sub FiltrPola_Reguly(ByVal wiersze As String, ByVal firmy As String, ByVal opis As String)
        Dim fp As FiltrPola = Filtr("Nazwa", "", wiersze)
        fp.NazwaPolaOpis = "F"
        Assert.Equal(firmy, Przechodza(fp.FiltrSql))
        Assert.Equal(opis, fp.OpisFiltru)
    End Sub

    <Fact>
    Public Sub FiltrPola_MaskaZeStalymiZnakami()
        Dim fp As FiltrPola = Filtr("Kod", "99-999", "12345|12-999|0;30001|30001|0")
        Assert.Equal("((Kod >= '12-345' AND Kod <= '12-999') OR (Kod >= '30-001' AND Kod <= '30-001'))", fp.FiltrSql.Trim)
        Assert.Equal("Beta,Cezar,Delta", Przechodza(fp.FiltrSql))
        Assert.Equal("Kod: =  [12-345 … 12-999] oraz = 30-001", fp.OpisFiltru)
    End Sub
End Class
