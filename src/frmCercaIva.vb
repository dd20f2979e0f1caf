' Builds a modal dialog entirely in code for choosing one VAT code from a list passed in. The
' constructor copies the list into a DataTable whose sorted DefaultView feeds the grid. Typing in
' the search box rewrites that view's RowFilter, and Up/Down in the box move the grid selection.
' OK, Enter or a double-click run Conferma, which stores the current row's code in CodiceScelto
' and closes the dialog with OK.
''' <summary>
''' Maschera per la ricerca/scelta del codice IVA.
''' Mostra una griglia filtrabile con campo di ricerca in cima (per codice o
''' descrizione) e restituisce il codice scelto nel campo CodiceScelto.
''' </summary>
Public Class frmCercaIva

    ''' <summary>
    ''' The DefaultView of this table is both the grid's data source and the target of the filter,
    ''' so searching never removes rows from the table itself.
    ''' </summary>
    Public dttElenco As DataTable

    ''' <summary>
    ''' -1 remains when the dialog closes without Conferma running, e.g. through Annulla or Esc.
    ''' </summary>
    Public CodiceScelto As Integer = -1

    Public Sub New(lstCiva As List(Of frmMain.CivaInfo), strIniziale As String)
        Dim color_Firma As Color

        color_Firma = Color.FromArgb(24, 52, 92)

        ' Finestra
        Me.Text = "Business Experience - Ricerca codice IVA"
        Me.Font = New Font("Segoe UI", 9.0!)
        Me.BackColor = Color.FromArgb(245, 247, 250)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(560, 470)
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedDialog

        ' DataTable con tutti i codici iva (codice + descrizione)
        dttElenco = New DataTable
        dttElenco.Columns.Add("Codice", GetType(Integer))
        dttElenco.Columns.Add("Descrizione", GetType(String))
        For Each civa In lstCiva
            dttElenco.Rows.Add(civa.nCodice, civa.strDescr)
        Next
        ' The grid lists codes in ascending order whatever the list order was, and grid row
        ' positions follow this sorted, filtered view.
        dttElenco.DefaultView.Sort = "Codice ASC"

        ' Barra di intestazione scura
        Dim pnlHead As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 48,
            .BackColor = color_Firma
        }
        Dim lblTitolo As New Label With {
            .Text = "Ricerca codice IVA",
            .Left = 16,
            .Top = 6,
            .AutoSize = True,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 12.0!),
            .BackColor = Color.Transparent
        }
        Dim lblSottoTitolo As New Label With {
            .Text = "Business Experience ERP  |  Example Software",
            .Left = 18,
            .Top = 28,
            .AutoSize = True,
            .ForeColor = Color.FromArgb(190, 205, 225),
            .Font = New Font("Segoe UI", 8.5!),
            .BackColor = Color.Transparent
        }
        pnlHead.Controls.AddRange(New Control() {lblTitolo, lblSottoTitolo})

        ' campo ricerca
        Dim lblFiltro As New Label With {
            .Text = "Cerca (codice o descrizione)",
            .Left = 16,
            .Top = 60,
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 9.0!)
        }
        txtFiltro = New TextBox With {
            .Left = 16,
            .Top = 82,
            .Width = 528
        }

        ' griglia codici IVA
        dgvElenco = New DataGridView With {
            .Left = 16,
            .Top = 114,
            .Width = 528,
            .Height = 300,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = True,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
            .GridColor = Color.FromArgb(220, 224, 230),
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
            .ColumnHeadersHeight = 32
        }
        dgvElenco.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(231, 236, 244)
        dgvElenco.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(31, 45, 70)
        dgvElenco.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.0!)
        dgvElenco.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(231, 236, 244)
        dgvElenco.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
        dgvElenco.DefaultCellStyle.SelectionBackColor = Color.FromArgb(0, 90, 158)
        dgvElenco.DefaultCellStyle.SelectionForeColor = Color.White
        dgvElenco.RowTemplate.Height = 24
        dgvElenco.DataSource = dttElenco.DefaultView
        ' Fill weights are set only if the bound columns already exist here. They follow the table
        ' order, giving Codice about one fifth of the width and Descrizione four fifths.
        If dgvElenco.Columns.Count > 1 Then
            dgvElenco.Columns(0).FillWeight = 20
            dgvElenco.Columns(1).FillWeight = 80
        End If

        ' OK has no DialogResult of its own, so the dialog closes only when Conferma finds a
        ' current row; with an empty grid, OK keeps it open.
        btnOk = New Button With {
            .Text = "OK",
            .Left = 380,
            .Top = 428,
            .Width = 80,
            .Height = 28
        }
        ' DialogResult.Cancel makes a click close the dialog with CodiceScelto still -1.
        btnAnnulla = New Button With {
            .Text = "Annulla",
            .Left = 466,
            .Top = 428,
            .Width = 78,
            .Height = 28,
            .DialogResult = DialogResult.Cancel
        }

        ' Handlers are attached before the initial text is assigned at the end, so the strIniziale
        ' filter is applied when the dialog opens.
        AddHandler txtFiltro.TextChanged, AddressOf txtFiltro_TextChanged
        AddHandler txtFiltro.KeyDown, AddressOf txtFiltro_KeyDown
        AddHandler btnOk.Click, AddressOf btnOk_Click
        AddHandler dgvElenco.CellDoubleClick, AddressOf dgvElenco_CellDoubleClick

        ' Enter in the search box therefore goes through btnOk_Click and Conferma, and Esc acts as
        ' Annulla.
        Me.AcceptButton = btnOk
        Me.CancelButton = btnAnnulla
        Me.Controls.AddRange(New Control() {lblFiltro, txtFiltro, dgvElenco, btnOk, btnAnnulla, pnlHead})

        ' filtro iniziale
        txtFiltro.Text = If(strIniziale, "").Trim
    End Sub

    ''' <summary>
    ''' Escapes text for a DataView LIKE pattern. Quotes are doubled to stay inside the string
    ''' literal, and [, ], % and * are wrapped in brackets so they match literally. For example,
    ''' "10%" becomes "10[%]".
    ''' </summary>
    Public Overridable Function EscapeLike(strVal As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each c In strVal
            Select Case c
                Case "'"c
                    sb.Append("''")
                Case "["c
                    sb.Append("[[]")
                Case "]"c
                    sb.Append("[]]")
                Case "%"c
                    sb.Append("[%]")
                Case "*"c
                    sb.Append("[*]")
                Case Else
                    sb.Append(c)
            End Select
        Next

        Return sb.ToString
    End Function

    Public Overridable Sub txtFiltro_TextChanged(sender As Object, e As EventArgs)
        Dim strFiltro As String
        strFiltro = EscapeLike(txtFiltro.Text.Trim)
        ' A non-empty search keeps rows whose code, as text, starts with it or whose description
        ' contains it. For example, "22" keeps codes 22 and 220 and any description with "22" in
        ' it.
        If strFiltro.Length = 0 Then
            'nessun filtro = mostra tutti
            dttElenco.DefaultView.RowFilter = ""
        Else
            'ricerca per codice (partenza) oppure per descrizione (contiene)
            dttElenco.DefaultView.RowFilter = "Convert(Codice, 'System.String') LIKE '" & strFiltro & "%' OR Descrizione LIKE '%" & strFiltro & "%'"
        End If
    End Sub

    ''' <summary>
    ''' Up and Down are marked handled so they move only the grid selection and not the text box.
    ''' </summary>
    Public Overridable Sub txtFiltro_KeyDown(sender As Object, e As KeyEventArgs)
        'le frecce su/giu' nella casella ricerca sposta la selezione nella griglia
        If dgvElenco.RowCount = 0 Then
            Return
        End If
        Dim nRiga As Integer
        nRiga = If(dgvElenco.CurrentRow Is Nothing, 0, dgvElenco.CurrentRow.Index)

        If e.KeyCode = Keys.Down Then
            ' The new index is clamped to the first and last row, so repeated presses stop at the
            ' ends of the filtered list.
            dgvElenco.CurrentCell = dgvElenco.Rows(Math.Min(nRiga + 1, dgvElenco.RowCount - 1)).Cells(0)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Up Then
            dgvElenco.CurrentCell = dgvElenco.Rows(Math.Max(nRiga - 1, 0)).Cells(0)
            e.Handled = True
        End If
    End Sub

    Public Overridable Sub btnOk_Click(sender As Object, e As EventArgs)
        Conferma()
    End Sub

    Public Overridable Sub dgvElenco_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 for the header row, so double-clicking a column header does not confirm.
        If e.RowIndex >= 0 Then
            Conferma()
        End If
    End Sub

    ''' <summary>
    ''' Called by both OK and double-click. It does nothing when no row is current, leaving the
    ''' dialog open.
    ''' </summary>
    Public Overridable Sub Conferma()
        If dgvElenco.CurrentRow Is Nothing Then
            Return
        End If
        ' The grid is bound to a DataView, so the bound item is the DataRowView of the visible,
        ' filtered row, not a row found by grid index.
        Dim drv As DataRowView = TryCast(dgvElenco.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing Then
            Return
        End If
        CodiceScelto = Convert.ToInt32(drv("Codice"))
        ' Setting DialogResult on a dialog shown modally closes it and returns OK to the caller,
        ' which can then read CodiceScelto.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
