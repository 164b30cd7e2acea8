''' <summary>
''' Lista ostatnio używanych pozycji (MRU): wiersze wartości (ArrayList napisów), najnowszy
''' pierwszy. Przechowywana między uruchomieniami w jednym parametrze TBListaParametrowReg:
''' wiersze rozdzielone znakiem vbLf, wartości w wierszu znakiem vbTab.
''' </summary>
Public Class ListaMRU
    Inherits CollectionBase

    Private reg As TBListaParametrowReg
    Private nazwa As String
    Private maks As Integer

    ''' <param name="_reg">Miejsce przechowywania listy.</param>
    ''' <param name="_nazwa">Nazwa parametru z listą.</param>
    ''' <param name="_maks">Największa liczba pamiętanych wierszy.</param>
    Public Sub New(ByVal _reg As TBListaParametrowReg, ByVal _nazwa As String, Optional ByVal _maks As Integer = 10)
        reg = _reg
        nazwa = _nazwa
        maks = _maks
        For Each linia As String In reg.PobParam(nazwa).Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
            InnerList.Add(New ArrayList(linia.Split(vbTab)))
        Next
    End Sub

    Default Public ReadOnly Property Item(ByVal _index As Integer) As ArrayList
        Get
            Return CType(InnerList(_index), ArrayList)
        End Get
    End Property

    Public Sub Remove(ByVal _index As Integer)
        RemoveAt(_index)
    End Sub

    ''' <summary>
    ''' Dodaje wiersz na początek listy, usuwa taki sam wiersz dodany wcześniej i wiersze ponad
    ''' największą liczbę, po czym zapisuje listę.
    ''' </summary>
    Public Sub Add(ByVal _linia As String())
        Dim l As String = String.Join(vbTab, _linia)
        For i As Integer = Count - 1 To 0 Step -1
            If String.Join(vbTab, Me(i).ToArray) = l Then RemoveAt(i)
        Next
        InnerList.Insert(0, New ArrayList(_linia))
        Do While Count > maks
            RemoveAt(maks)
        Loop
        Save()
    End Sub

    Public Sub Save()
        reg.ZapiszParam(nazwa, String.Join(vbLf, (From w As ArrayList In InnerList Select String.Join(vbTab, w.ToArray)).ToArray))
    End Sub

End Class
