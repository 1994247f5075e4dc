''' <summary>
''' Holds the program's settings list and the three switches that route errors. JK_Blad sends each
''' error to JK_Bledy.log next to the program, to a Form_Pusta's bottom status label, and to a
''' message box, each only when its switch is on.
''' </summary>
Public Module JK_Module1
    ' Settings of the program: {name, default} pairs.
    Public DGV_Par_Dodatkowe As New ArrayList
    ' Where errors reported through JK_Blad go.
    Public _Bledy_Do_Logu As Boolean = False
    Public _Bledy_Do_Komunikatu As Boolean = False
    Public _Bledy_Do_Statusu As Boolean = False

    Public Sub JK_Blad(ByVal _Opis As String, ByVal _Forma As Form)
        If _Bledy_Do_Logu Then IO.File.AppendAllText(IO.Path.Combine(Application.StartupPath, "JK_Bledy.log"), Now.ToString & " " & _Opis & vbCrLf)
        ' Only a Form_Pusta gets the status text; any other form, or Nothing, gets none.
        If _Bledy_Do_Statusu And TypeOf _Forma Is Form_Pusta Then CType(_Forma, Form_Pusta).TSL_Status.Text = _Opis
        If _Bledy_Do_Komunikatu Then JK_Komunikat(, , "Błąd!", _Opis, "", , "", , True, -1, DialogResult.OK, -1)
    End Sub
End Module
