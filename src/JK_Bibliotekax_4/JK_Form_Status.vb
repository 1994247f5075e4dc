' Status window: one line for each step; the two-character prefix picks the colour of the line.
Public Class JK_Form_Status
    Inherits Form

    Public RTB_Opis As New RichTextBox

    Public Sub New()
        Text = "Status"
        Size = New Size(600, 350)
        RTB_Opis.Dock = DockStyle.Fill
        RTB_Opis.ReadOnly = True
        Controls.Add(RTB_Opis)
    End Sub

    Public Sub Dodaj_Opis(ByVal _Opis As String)
        Dim kolor As Color = Color.Black
        ' Mid takes the first two characters, and also works on shorter text. For example,
        ' "#ZDone" prints "Done" in green, while "Done" stays black.
        Select Case Mid(_Opis, 1, 2)
            Case "#C" : kolor = Color.Red
            Case "#Z" : kolor = Color.Green
            Case "#N" : kolor = Color.Blue
            Case "#P" : kolor = Color.DarkMagenta
        End Select
        ' The prefix is cut only when it was recognised, so text starting with any other "#x" is
        ' printed in full and in black.
        If kolor <> Color.Black Then _Opis = Mid(_Opis, 3)
        ' The caret goes to the end first, so SelectionColor applies to the appended line and not
        ' to earlier ones.
        RTB_Opis.SelectionStart = RTB_Opis.TextLength
        RTB_Opis.SelectionColor = kolor
        RTB_Opis.AppendText(_Opis & vbLf)
        RTB_Opis.ScrollToCaret()
        ' Refresh repaints at once, so each line shows during a long operation running on the UI
        ' thread.
        RTB_Opis.Refresh()
    End Sub
End Class

Public Module Module_Form_Status
    Public _Form_Status As JK_Form_Status

    Public Sub Form_Status_Dodaj_Opis(ByVal _Opis As String, ByVal _Wyczysc As Boolean)
        ' A new window is made when none exists yet or when the user has closed the last one,
        ' since closing a form shown with Show disposes it.
        If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then _Form_Status = New JK_Form_Status
        If Not _Form_Status.Visible Then _Form_Status.Show()
        _Form_Status.Dodaj_Opis(_Opis)
    End Sub
End Module
