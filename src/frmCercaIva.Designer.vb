Partial Class frmCercaIva
    Inherits System.Windows.Forms.Form

    Public txtFiltro As System.Windows.Forms.TextBox
    Public dgvElenco As System.Windows.Forms.DataGridView
    Public btnOk As System.Windows.Forms.Button
    Public btnAnnulla As System.Windows.Forms.Button

End Class
