Imports Microsoft.Win32

' The program's settings, kept in the registry of the current user (Mono keeps one per user).
Public Module JK_Rejestry

    Public Function Rejestr_Klucz() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\JK_Bibliotekax_4\" & Application.ProductName)
    End Function

    Public Function Rejestr_Odczytaj(ByVal _Nazwa As String, Optional ByVal _Pokaz_Blad As Boolean = False) As String
        Using klucz = Rejestr_Klucz()
            Return klucz.GetValue(_Nazwa, "").ToString
        End Using
    End Function

    Public Sub Rejestr_Zapisz(ByVal _Nazwa As String, ByVal _Wartosc As String)
        Using klucz = Rejestr_Klucz()
            klucz.SetValue(_Nazwa, _Wartosc)
        End Using
    End Sub

End Module
