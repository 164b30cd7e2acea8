''' <summary>
''' Wspólne funkcje pomocnicze biblioteki: komunikaty, refleksja, konwersje.
''' </summary>
Public Module ZennoMex

    ''' <summary>
    ''' Sposób reakcji na błąd. Wartości zapisywane liczbowo (CType(2, ObslugaBledu)) - nie zmieniać.
    ''' </summary>
    Public Enum ObslugaBledu
        ''' <summary>Pokazuje komunikat.</summary>
        Standard = 0
        ''' <summary>Bez komunikatu.</summary>
        Cicha = 1
        ''' <summary>Bez komunikatu i bez żadnej reakcji.</summary>
        Brak_reakcji = 2
        ''' <summary>Wyjątek przekazywany do wywołującego.</summary>
        PrzekazWyjatek = 3
    End Enum

End Module
