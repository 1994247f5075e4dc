''' <summary>
''' Shows a standard message box for the library, such as JK_Blad's error reports, and returns the
''' result of the box.
''' </summary>
Public Module Form_Komunikat_Module
    ' A message with its header as the caption; "|" in the text is a line break.
    Public Function JK_Komunikat(Optional ByVal _Forma As Form = Nothing, Optional ByVal _Obraz As Image = Nothing,
                                 Optional ByVal _Naglowek As String = "", Optional ByVal _Tresc As String = "",
                                 Optional ByVal _Przycisk1 As String = "", Optional ByVal _Wynik1 As DialogResult = DialogResult.OK,
                                 Optional ByVal _Przycisk2 As String = "", Optional ByVal _Wynik2 As DialogResult = DialogResult.Cancel,
                                 Optional ByVal _Blad As Boolean = False, Optional ByVal _Czas As Integer = -1,
                                 Optional ByVal _Domyslny As DialogResult = DialogResult.OK, Optional ByVal _Ikona As Integer = -1) As DialogResult
        ' The box has only an OK button, so the result is DialogResult.OK. _Blad set to True picks
        ' the error icon; otherwise the information icon is shown.
        Return MessageBox.Show(_Tresc.Replace("|", vbCrLf), _Naglowek, MessageBoxButtons.OK, IIf(_Blad, MessageBoxIcon.Error, MessageBoxIcon.Information))
    End Function
End Module
