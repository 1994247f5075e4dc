' Base form of the programs: a status strip at the top (server and database) and one at the bottom.
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip
    Public TSL_Baza As New ToolStripStatusLabel
    Public SS_Dolny As New StatusStrip
    Public TSL_Status As New ToolStripStatusLabel
    Public _Form_Opcje As New Panel

    Public Sub New()
        SS_Gorny.Dock = DockStyle.Top
        SS_Gorny.Items.Add(TSL_Baza)
        TSL_Status.Spring = True
        SS_Dolny.Items.Add(TSL_Status)
        _Form_Opcje.Size = New Size(0, 0)
        Controls.Add(_Form_Opcje)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub
End Class
