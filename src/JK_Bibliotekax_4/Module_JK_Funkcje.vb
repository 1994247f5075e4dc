Public Module Module_JK_Funkcje
    ' Reversible: each UTF-8 byte is XORed with the key, the result kept as Base64.
    Public Function JK_Kr(ByVal _Tekst As String, ByVal _Szyfruj As Boolean, ByVal _Klucz As String) As String
        If _Klucz = "" Then _Klucz = "JK_Bibliotekax_4"
        Dim b() As Byte = If(_Szyfruj, Text.Encoding.UTF8.GetBytes(_Tekst), Convert.FromBase64String(_Tekst))
        For i As Integer = 0 To b.Length - 1
            b(i) = b(i) Xor CByte(AscW(_Klucz(i Mod _Klucz.Length)) And 255)
        Next
        Return If(_Szyfruj, Convert.ToBase64String(b), Text.Encoding.UTF8.GetString(b))
    End Function

    Public Function JK_Null(ByVal _Wartosc As Object, ByVal _Domyslna As Object) As Object
        If _Wartosc Is Nothing OrElse IsDBNull(_Wartosc) Then Return _Domyslna
        Return _Wartosc
    End Function

    ' Lets the windows repaint between steps of a long operation.
    Public Sub oo()
        Application.DoEvents()
    End Sub
End Module
