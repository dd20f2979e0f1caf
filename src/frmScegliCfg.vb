' Modal dialog for choosing one profile from a list of full paths. The combo shows only file
' names, and the OK handler maps the selected position back to the matching path in arrFile. The
' caller reads FileScelto after ShowDialog returns OK, and it stays empty on cancel.
Imports System.Windows.Forms

Public Class frmScegliCfg

    Public FileScelto As String = ""
    Public arrFile As String()

    Public Sub New(arrFileCfg As String())
        arrFile = arrFileCfg

        Text = "Scelta profilo (.cfg)"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Drawing.Size(420, 110)

        lblInfo = New Label() With {.Text = "Sono presenti più file .cfg. Scegli quello da utilizzare:", .Left = 12, .Top = 12, .Width = 396, .AutoSize = False}

        cmbCfg = New ComboBox() With {.Left = 12, .Top = 36, .Width = 396, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Items are added in arrFile order, so combo index i always corresponds to arrFile(i).
        For Each f In arrFile
            cmbCfg.Items.Add(IO.Path.GetFileName(f)) ' mostro solo il nome
        Next
        ' Preselecting the first entry means OK always yields a path; an empty array would make
        ' this assignment throw.
        cmbCfg.SelectedIndex = 0

        btnOk = New Button() With {.Text = "OK", .Left = 252, .Top = 72, .Width = 75, .DialogResult = DialogResult.OK}
        btnAnnulla = New Button() With {.Text = "Annulla", .Left = 333, .Top = 72, .Width = 75, .DialogResult = DialogResult.Cancel}

        AddHandler btnOk.Click, AddressOf btnOk_Click
        AcceptButton = btnOk
        CancelButton = btnAnnulla

        Controls.AddRange(New Control() {lblInfo, cmbCfg, btnOk, btnAnnulla})
    End Sub

    Overridable Sub btnOk_Click(sender As Object, e As EventArgs)
        ' Ricostruisco il percorso completo a partire dalla cartella degli arrFile
        FileScelto = arrFile(cmbCfg.SelectedIndex)
    End Sub

End Class
