Imports System.Globalization

''' <summary>
''' TextBox z maską i formatem (Formatowanie) oraz z warunkiem filtru na swój tekst (FiltrSql).
''' </summary>
Public Class WelnonexTextBox
    Inherits TextBox
    Private formatowanie_ As Maskownica

    Public Sub New()
        formatowanie_ = New Maskownica(Me)
    End Sub

    <System.ComponentModel.Category("Formatowanie"), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Formatowanie() As Maskownica
        Get
            Return formatowanie_
        End Get
    End Property

    ''' <summary>Nic nie wpisano (poza stałymi znakami maski).</summary>
    Public Function IsEmpty() As Boolean
        Return TextBezMaski = ""
    End Function

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property TextZnakiGlobalneZMaska() As String
        Get
            Return formatowanie_.TextZnakiGlobalneZMaska
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property TextBezMaski() As String
        Get
            Return formatowanie_.TextBezMaski
        End Get
    End Property

    ''' <summary>
    ''' Warunek na pole _pole, zarazem WHERE i DataView.RowFilter: ze znakami globalnymi
    ''' _pole LIKE 'E%' (* na %, ? na _), dla liczby (TypDanych Liczba) _pole = 12.5,
    ''' dla tekstu _pole = 'tekst' (apostrofy podwojone).
    ''' </summary>
    Public Function FiltrSql(ByVal _pole As String) As String
        Dim t As String = TextZnakiGlobalneZMaska.Replace("'", "''"), v As Object = formatowanie_.Value
        If formatowanie_.SaZnakiGlobalne Then Return _pole & " LIKE '" & t.Replace("*", "%").Replace("?", "_") & "'"
        If TypeOf v Is Decimal Then Return _pole & " = " & CDec(v).ToString(CultureInfo.InvariantCulture)
        Return _pole & " = '" & t & "'"
    End Function
End Class
