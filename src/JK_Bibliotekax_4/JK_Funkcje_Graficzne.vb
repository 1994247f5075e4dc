''' <summary>
''' Walks a control's whole tree recursively and gives each Button found handlers that turn it light
''' sky blue under the mouse and back to the system colour afterwards.
''' </summary>
Public Class JK_Funkcje_Graficzne
    ' Buttons of the form change colour under the mouse.
    Public Shared Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal _Kontrolka As Control)
        For Each c As Control In _Kontrolka.Controls
            If TypeOf c Is Button Then
                AddHandler c.MouseEnter, Sub(s, e) CType(s, Button).BackColor = Color.LightSkyBlue
                AddHandler c.MouseLeave, Sub(s, e) CType(s, Button).BackColor = SystemColors.Control
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(c)
        Next
    End Sub
End Class
