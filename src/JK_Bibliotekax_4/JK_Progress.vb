' Small progress window with one label.
Public Class JK_Progress
    Inherits Form

    Public Label As New System.Windows.Forms.Label

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        TopMost = True
        ' A manual start position lets JK_Progres_Pokaz_Center_Form place the window itself.
        StartPosition = FormStartPosition.Manual
        Size = New Size(260, 70)
        Label.Dock = DockStyle.Fill
        Label.TextAlign = ContentAlignment.MiddleCenter
        Controls.Add(Label)
    End Sub
End Class

Public Module module_jk_progres
    Public Sub JK_Progres_Pokaz_Center_Form(ByVal _Forma As Form, ByVal _Progres As JK_Progress)
        ' Centres the window over the form. For example, a form at Left 100 with Width 800 and a
        ' window of Width 260 gives Left 100 + 270 = 370; integer division drops half pixels.
        _Progres.Location = New Point(_Forma.Left + (_Forma.Width - _Progres.Width) \ 2, _Forma.Top + (_Forma.Height - _Progres.Height) \ 2)
        _Progres.Show()
        ' Refresh paints the window at once, before the caller's long work blocks the UI thread.
        _Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal _Progres As JK_Progress)
        _Progres.Hide()
    End Sub
End Module
