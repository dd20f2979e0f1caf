Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' ====== Controlli della form (creati via codice) ======
    Public cmbAzienda As System.Windows.Forms.ComboBox
    Public btnLeggi As System.Windows.Forms.Button
    Public btnElimina As System.Windows.Forms.Button
    Public lblHelp As System.Windows.Forms.Label
    Public pnlHeader As System.Windows.Forms.Panel
    Public btnAggiorna As System.Windows.Forms.Button
    Public dgvIva As System.Windows.Forms.DataGridView
    Public lblStato As System.Windows.Forms.Label
    Public pnlTop As System.Windows.Forms.Panel
    Public pnlGrid As System.Windows.Forms.Panel
    Public pnlBottom As System.Windows.Forms.Panel

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.SuspendLayout()
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(272, 221)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.ResumeLayout(False)

    End Sub

End Class
