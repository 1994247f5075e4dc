<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DGV_Parametry = New System.Windows.Forms.DataGridView()
        Me.Kolumna_Nazwa = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Kolumna_Wartosc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.Button_Anuluj = New System.Windows.Forms.Button()
        CType(Me.DGV_Parametry, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGV_Parametry
        '
        Me.DGV_Parametry.AllowUserToAddRows = False
        Me.DGV_Parametry.AllowUserToDeleteRows = False
        Me.DGV_Parametry.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_Parametry.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Kolumna_Nazwa, Me.Kolumna_Wartosc})
        Me.DGV_Parametry.Location = New System.Drawing.Point(12, 12)
        Me.DGV_Parametry.Name = "DGV_Parametry"
        Me.DGV_Parametry.RowHeadersVisible = False
        Me.DGV_Parametry.Size = New System.Drawing.Size(560, 300)
        Me.DGV_Parametry.TabIndex = 0
        '
        'Kolumna_Nazwa
        '
        Me.Kolumna_Nazwa.HeaderText = "Parametr"
        Me.Kolumna_Nazwa.Name = "Kolumna_Nazwa"
        Me.Kolumna_Nazwa.ReadOnly = True
        Me.Kolumna_Nazwa.Width = 330
        '
        'Kolumna_Wartosc
        '
        Me.Kolumna_Wartosc.HeaderText = "Wartość"
        Me.Kolumna_Wartosc.Name = "Kolumna_Wartosc"
        Me.Kolumna_Wartosc.Width = 210
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Zapisz.Location = New System.Drawing.Point(386, 322)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(90, 28)
        Me.Button_Zapisz.TabIndex = 1
        Me.Button_Zapisz.Text = "Zapisz"
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'Button_Anuluj
        '
        Me.Button_Anuluj.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Anuluj.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button_Anuluj.Location = New System.Drawing.Point(482, 322)
        Me.Button_Anuluj.Name = "Button_Anuluj"
        Me.Button_Anuluj.Size = New System.Drawing.Size(90, 28)
        Me.Button_Anuluj.TabIndex = 2
        Me.Button_Anuluj.Text = "Anuluj"
        Me.Button_Anuluj.UseVisualStyleBackColor = True
        '
        'Form2
        '
        Me.AcceptButton = Me.Button_Zapisz
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button_Anuluj
        Me.ClientSize = New System.Drawing.Size(584, 362)
        Me.Controls.Add(Me.Button_Anuluj)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Controls.Add(Me.DGV_Parametry)
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Ustawienia"
        CType(Me.DGV_Parametry, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV_Parametry As System.Windows.Forms.DataGridView
    Friend WithEvents Kolumna_Nazwa As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Kolumna_Wartosc As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Button_Zapisz As System.Windows.Forms.Button
    Friend WithEvents Button_Anuluj As System.Windows.Forms.Button
End Class
