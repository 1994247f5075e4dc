Public Module JK_Rejestry
    ' One key of the current user for the program.
    Private Function Klucz() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\JK\" & Application.ProductName)
    End Function

    ' A missing value reads as its default from DGV_Par_Dodatkowe, else "".
    Public Function Rejestr_Odczytaj(ByVal _Nazwa As String, ByVal _Globalnie As Boolean) As String
        Using k As RegistryKey = Klucz()
            Dim w As Object = k.GetValue(_Nazwa)
            If w IsNot Nothing Then Return w.ToString
        End Using
        For Each p As String() In DGV_Par_Dodatkowe
            If p(0) = _Nazwa Then Return p(1)
        Next
        Return ""
    End Function

    Public Sub Rejestr_Zapisz(ByVal _Nazwa As String, ByVal _Wartosc As String, ByVal _Globalnie As Boolean)
        Using k As RegistryKey = Klucz()
            k.SetValue(_Nazwa, _Wartosc)
        End Using
    End Sub
End Module
