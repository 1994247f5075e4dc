Imports JK_Bibliotekax_4.JK_Rejestry

' Settings of the program: every setting of DGV_Par_Dodatkowe with its current value.
Public Class Form2

    ''' <summary>
    ''' Each entry of DGV_Par_Dodatkowe is a {name, default} array, so each row shows the setting's
    ''' name and its stored value, or its default when nothing has been stored yet.
    ''' </summary>
    Private Sub Form2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each p As String() In JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe
            DGV_Parametry.Rows.Add(p(0), Rejestr_Odczytaj(p(0), False))
        Next
    End Sub

    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        ' EndEdit commits a cell that is still being edited, so its new value is saved too.
        DGV_Parametry.EndEdit()
        For Each r As DataGridViewRow In DGV_Parametry.Rows
            ' Appending "" turns an empty cell (Nothing) into an empty string.
            Dim wartosc As String = r.Cells(1).Value & ""
            ' A value is written only when it differs from what is read now, so a setting never
            ' saved and left at its default stays unsaved.
            If wartosc <> Rejestr_Odczytaj(r.Cells(0).Value, False) Then Rejestr_Zapisz(r.Cells(0).Value, wartosc, False)
        Next
        ' Setting DialogResult closes the form when it was shown with ShowDialog.
        DialogResult = DialogResult.OK
    End Sub
End Class
