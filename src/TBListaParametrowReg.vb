Imports Microsoft.Win32

''' <summary>
''' Lista parametrów (wartości nazwanych) podklucza rejestru. Odczyt nie tworzy podklucza, więc
''' działa także na kluczach tylko do odczytu (np. HKEY_CLASSES_ROOT); zapis tworzy go, gdy go brak.
''' </summary>
Public Class TBListaParametrowReg

    Private klucz As RegistryKey
    Private podklucz As String

    ''' <param name="_klucz">Klucz nadrzędny, np. Registry.CurrentUser.</param>
    ''' <param name="_podklucz">Ścieżka podklucza z parametrami.</param>
    Public Sub New(ByVal _klucz As RegistryKey, ByVal _podklucz As String)
        klucz = _klucz
        podklucz = _podklucz
    End Sub

    ''' <summary>
    ''' Wartość parametru jako tekst; "" gdy nie ma podklucza lub parametru. Nazwa "" oznacza
    ''' wartość domyślną podklucza.
    ''' </summary>
    Public Function PobParam(ByVal _nazwa As String) As String
        Using k As RegistryKey = klucz.OpenSubKey(podklucz)
            If k Is Nothing Then Return ""
            Return CStr(k.GetValue(_nazwa, ""))
        End Using
    End Function

    ''' <summary>
    ''' Zapisuje parametr jako tekst.
    ''' </summary>
    Public Sub ZapiszParam(ByVal _nazwa As String, ByVal _wartosc As String)
        Using k As RegistryKey = klucz.CreateSubKey(podklucz)
            k.SetValue(_nazwa, _wartosc)
        End Using
    End Sub

End Class
