Partial Class frmScegliCfg
    Inherits System.Windows.Forms.Form

    Public cmbCfg As System.Windows.Forms.ComboBox
    Public btnOk As System.Windows.Forms.Button
    Public btnAnnulla As System.Windows.Forms.Button
    Public lblInfo As System.Windows.Forms.Label

End Class
