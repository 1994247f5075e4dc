' Stand-in of the maker's licence check, compiled into JK_Bibliotekax_4. The real check can't be
' had here, so this one always refuses: demo version, level 0, and no database is licensed. Only a
' test's own call changes these fields.
Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_Wersja As String = "DEMO"
    Public _Licencja_WersjaNr As Integer = 0

    ' True means the database has no licence.
    Public Function Sprawdz_Licencje_Bazy(ByVal _Baza As String, ByVal _Pokaz_Komunikat As Boolean) As Boolean
        Return True
    End Function
End Module
