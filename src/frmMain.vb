' Maps the VAT codes of a chosen company database to new codes in a grid, then rewrites them
' across that database. Choosing a company loads its tabciva rows into dicCiva, adding tb_codiva27
' first if it is missing. It also restores the grid from a per-company XML file, which each
' confirmed or deleted row, company switch and form close rewrites. The read button scans the
' configured fields on a worker thread and appends rows for codes in use. The update button
' rereads tabciva, revalidates every row, asks about a backup and applies all changes in one
' transaction, while bCaricamento and bAnnullaInCorso keep grid handlers idle during programmatic
' grid changes.
Imports System.Data.SqlClient

''' <summary>
''' The form keeps its state in public fields: strConnAzienda and strDbCorrente are empty whenever
''' no company is loaded, and the handlers that touch the database or the XML return early in that
''' case.
''' </summary>
Public Class frmMain
    ' ============================================================
    ' AggiornaCodIva27 (LanteVo.exe)
    ' Aggiornamento codici IVA - DL 10/2026
    '
    ' Legge la tabella tabciva nel database dell'azienda scelta e
    ' ne aggiorna la colonna tb_codiva27 (nuovo codice IVA DL 10/2026).
    ' Serve a impostare la mappatura dei codici vecchi/nuovi.
    '
    ' Le aziende vengono prese dalla tabella "aziende" del database
    ' cfg, da cui si ricava la stringa di connessione (az_adoconnect).
    '
    ' Il lavoro viene suddiviso in 3 sezioni (ripetibili anche in
    ' sequenza):
    '   1) Mappatura dei codici IVA: leggendo l'archivio si cercano
    '      i codici IVA usati in tutte le tabelle, in modo da avere
    '      una griglia da verificare. Le righe mappate sono salvate
    '      in Tabciva_<azienda>.xml accanto all'eseguibile e, alla
    '      riapertura, la mappatura viene ricaricata cosi' com'e'.
    '                     (lo schema della tabella tabciva viene
    '                      aggiornato con la colonna tb_codiva27
    '                      eventualmente mancante)
    '   2) Controllo della mappatura: se esistono delle anomalie
    '      (codice vecchio mancante, codice nuovo non valido o non
    '      compatibile nei dati "fiscali" - tipo imposta, natura,
    '      aliquota e % di indeducibilita') l'aggiornamento non
    '      viene eseguito e viene indicato nel log il punto in
    '      griglia da correggere.
    '   3) Aggiornamento: si esegue l'update della tabella tabciva e
    '      di tutte le tabelle elencate (sostituzioni previo backup).
    ' ============================================================
    ' Indici delle colonne della griglia
    Public Const nColOld As Integer = 0
    ''' <summary>
    ''' Column indices of dgvIva; they must match the order in which CostruisciUi adds the five
    ''' columns, because cells are read and written by these numbers.
    ''' </summary>
    Public Const nColOldDesc As Integer = 1
    Public Const nColNew As Integer = 2
    Public Const nColNewDesc As Integer = 3
    Public Const nColNote As Integer = 4
    ''' <summary>
    ''' Upper bound for a code: CodiceValido accepts 0 to 9999, and the editing TextBox of the two
    ''' code columns is limited to 4 characters to match.
    ''' </summary>
    Public Const nCodMax As Integer = 9999
    ' Estrazione dei campi con IVA (codice tabella, codice campo)
    Public Const strQueryCampi As String = "SELECT * FROM Campi where (cb_descampo like '%iva%' or cb_descampo like '%esenz%' ) and cb_tipocampo = 3 and cb_size = 2 " &
             " and cb_nomcampo not like '%cau%' and cb_nomcampo not like '%rtac%' and (cb_nomcampo not like '%contr%' or cb_nomtab = 'nncontras') " &
              " and cb_nomcampo not like '%ann%' and cb_nomcampo not like '%nreg%' and cb_nomcampo not like '%giva%' " &
             " and cb_nomcampo not like '%caus%' and cb_nomtab not like 'tt%' and cb_nomcampo not like '%esco%' " &
             " and cb_nomcampo not like '%valu%' and cb_nomcampo not like '%topag%' and cb_nomcampo not like '%dage%' and cb_nomcampo not like '%codtec%' " &
             " and cb_nomcampo not like '%lis%' and cb_nomtab not like 'privacy%' and cb_nomtab not like 'stuc%' " &
             " and cb_nomtab not in (" &
                "'ritenut', 'd7percip', 'stuform', 'scaden', 'tabduri', 'tabdich', 'tabdire', 'scadenec', 'tabatti', 'tabcaaf', 'tabcauc', " &
                "'tabciva', 'zzattivit', 'tabrivi', 'tabrepc', 'tabregi', 'tabpres', 'tabprea', 'prinot', 'moviva', 'tabpriv', 'tabriel', " &
                "'movmagts', 'movivafig', 'articotc', 'imppn', 'femovmag', 'fedatiiva', 'efrighe', 'articotc', 'tabtecn' )"

    ' Campi aggiuntivi da analizzare, non compresi nella tabella campi perche' con tipologia o descrizione campo non standard
    Public arrCampiExtra() As String = {"impreven.ipr_codese", "tabpeac.tb_codivarigastornoom", "tabpeve.tb_codivarigastornoom", "Imprevmov.ivm_codiva", "tabpeve.tb_ivacdp"}

    ' Dictionary delle condizioni aggiuntive da inserire nell'update delle tabelle
    Public dicTabCondizioni As New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"movord", "mo_flevas = 'C'"},
        {"acconti", "ac_tmannofatt = 0"},
        {"testord", "td_flevas = 'N'"},
        {"testprb", "tm_flevas = 'N'"},
        {"movprb", "mm_npsalcon = 'C'"},
        {"testoff", "td_flevas = 'N' AND td_abband = 'N' AND td_annull = 'N'"},
        {"movoff", "mo_flevas = 'C' AND td_flevas = 'N' AND td_abband = 'N' AND td_annull = 'N'"},
        {"nncontras", "nnc_datascan > '20261231' and NNC_STATUS in ('C', 'A')"},
        {"nnrinnovi", "nnr_datascad > '20261231' and nnr_statusp in ('C', 'S')"},
        {"nnricambi", "ri_fatturato = 'N'"},
        {"testmag", "tm_datdoc >= '20270101'"},
        {"movmag", "tm_datdoc >= '20270101'"},
        {"testpar", "tm_tipork = '3' AND tm_flfatt = 'N'"},
        {"movpar", "testpar.tm_tipork = '3' AND testpar.tm_flfatt = 'N'"},
        {"ordlist", "ol_stato <> 'T'"},
        {"movrda", "rda_stato <> 'T'"},
        {"testrda", "ol_stato <> 'T'"},
        {"testrdo", "ol_stato <> 'T'"},
        {"nnmovctra", "nnr_fatturato <> 'S'"},
        {"nnprepag", "nnp_fatturato <> 'S'"},
        {"impreven", "ipr_status IN ('E', 'A')"},
        {"imprevmov", "ivm_vocefatt <> 'S'"}
    }

    ' Dictionary delle FROM aggiuntive da inserire nell'update delle tabelle
    Public dicTabFrom As New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"testrdo", "FROM testrdo INNER JOIN movrdo ON testrdo.codditt = movrdo.codditt AND testrdo.to_rdotipork = movrdo.rdo_rdotipork " & vbCrLf &
                    "                  AND testrdo.to_rdoanno = movrdo.rdo_rdoanno AND testrdo.to_rdoserie = movrdo.rdo_rdoserie AND testrdo.to_rdonum = movrdo.rdo_rdonum" & vbCrLf &
                    "                  INNER JOIN ordlist ON ordlist.codditt = movrdo.codditt AND ordlist.ol_progr = movrdo.rdo_progr"},
        {"testrda", "FROM testrda INNER JOIN ordlist ON testrda.codditt = ordlist.codditt AND testrda.td_tipork = ordlist.ol_rdatipork " & vbCrLf &
                    "                  AND testrda.td_anno = ordlist.ol_rdaanno AND testrda.td_serie = ordlist.ol_rdaserie AND testrda.td_numrda = ordlist.ol_rdanum"},
        {"testmag", "FROM testmag INNER JOIN tabtpbf ON testmag.codditt = tabtpbf.codditt AND testmag.tm_tipobf = tabtpbf.tb_codtpbf"},
        {"movmag", "FROM testmag INNER JOIN movmag ON testmag.codditt = movmag.codditt AND testmag.tm_tipork = movmag.mm_tipork AND testmag.tm_anno = movmag.mm_anno AND testmag.tm_serie = movmag.mm_serie AND testmag.tm_numdoc = movmag.mm_numdoc INNER JOIN tabtpbf ON testmag.codditt = tabtpbf.codditt AND testmag.tm_tipobf = tabtpbf.tb_codtpbf"},
        {"movpar", "FROM testpar INNER JOIN movpar ON testpar.codditt = movpar.codditt AND testpar.tm_tipork = movpar.mm_tipork AND testpar.tm_anno = movpar.mm_anno AND testpar.tm_serie = movpar.mm_serie AND testpar.tm_numdoc = movpar.mm_numdoc"},
        {"movoff", "FROM testoff INNER JOIN movoff ON testoff.codditt = movoff.codditt AND testoff.td_tipork = movoff.mo_tipork AND testoff.td_anno = movoff.mo_anno AND testoff.td_serie = movoff.mo_serie AND testoff.td_numord = movoff.mo_numord AND testoff.td_vers = movoff.mo_vers"}
    }

    ' Elenco delle tabelle escluse dall'update
    Public arrTabNoUpdate() As String = {"testff"}

    ' Codici IVA scartati
    Public arrCodiciScartati() As Integer = {99, 1999}

    ' Elenco dei campi da non modificare
    Public arrCampiNoUpdate() As String = {"movmag.mm_accodiva", "movprb.mm_accodiva"}

    ' Query finale per verificare l'impostazione di un codice IVA in opzioni i registro
    Public Const strQueryFinaleLog As String = "select rp_liv1, rp_liv2, rp_nomprop, rp_valprop from regprop where rp_nomprop like '%iva%' and rp_liv1 <> 'BS--HELP' and rp_liv1 <> 'BN__CIVA' and rp_valprop <> '0' and rp_valprop <> '-1' and rp_valprop not like '%/%' and rp_nomprop not in ('ControlloPIvaCodFis', 'EsplosioneDbRicorsiva', 'ParivaDelegato', 'NumeroRegIvaZeroTS', 'ContoIvaSplitPayment', 'ContropIvaSplitPayment')"

    ' Connection string del database cfg (accesso alla tabella aziende)
    Public strConnCfg As String

    ' Nome del profilo (utente) in uso
    Public strProfilo As String

    ' Connection string dell'azienda attualmente caricata
    Public strConnAzienda As String = ""
    ' Nome del database (=codice azienda) di cui e' caricata la tabella tabciva
    Public strDbCorrente As String = ""

    ' Elenco dei codici IVA letti da tabciva: chiave = codice, valore = dati del codice
    Public dicCiva As New Dictionary(Of Integer, CivaInfo)

    ' File di log della lettura, aggiornamento ed errore
    Public oLog As Logger

    ''' <summary>
    ''' True while code fills or clears the grid or binds the combo; RowValidating, RowValidated,
    ''' SalvaXml and cmbAzienda_SelectedIndexChanged return at once while it is set, so every place
    ''' that sets it resets it in a Finally or the form would stop saving.
    ''' </summary>
    Public bCaricamento As Boolean = False
    ' True mentre la griglia viene ripulita da un annullamento: in tal caso
    ' gli handler di validazione della griglia devono uscire subito
    ' (senza ri-triggerare le validazioni ne' eventuali MessageBox).
    Public bAnnullaInCorso As Boolean = False

    ' Voce dell'elenco codici IVA usato per i controlli e la costruzione XML
    Public Class CivaInfo
        Public nCodice As Integer
        ''' <summary>
        ''' Left empty when tb_desciva is NULL, which is also what DescrizioneCiva returns for
        ''' unknown codes.
        ''' </summary>
        Public strDescr As String = ""
        ''' <summary>
        ''' New code read from tb_codiva27; it stays -1 when the column is missing, NULL or not
        ''' greater than zero, and AggiungiRiga then leaves the new-code cell blank.
        ''' </summary>
        Public nCodice27 As Integer = -1
        ''' <summary>
        ''' The four fiscal fields are kept as trimmed text and compared as text by ValidaRiga, so
        ''' values must match character for character to count as compatible.
        ''' </summary>
        Public strTipIva As String = ""
        Public strNaturaIva As String = ""
        Public strAliq As String = ""
        Public strInded As String = ""
    End Class

    ''' <summary>
    ''' The cfg connection string is cleaned with CfgHelper before being stored; strProfilo must be
    ''' set before CostruisciUi because the subtitle label shows it.
    ''' </summary>
    Public Sub New(strConn As String, strNomeProfilo As String)
        strConnCfg = CfgHelper.PulisciConnString(strConn)
        strProfilo = strNomeProfilo
        CostruisciUi()
        ' The icon is taken from the executable file; any failure is ignored and the form keeps
        ' its current icon.
        Try
            Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds every panel, the grid with its five columns and all event wiring in code; it must run
    ''' only once, since a second call would add the controls and attach each handler again.
    ''' </summary>
    Public Sub CostruisciUi()
        Dim cHeader As Color = Color.FromArgb(24, 52, 92)
        Dim cAccent As Color = Color.FromArgb(239, 242, 247)

        Me.Text = "Business - Aggiornamento codici IVA"
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.BackColor = Color.FromArgb(245, 247, 250)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New System.Drawing.Size(900, 620)
        Me.MinimumSize = New System.Drawing.Size(760, 460)

        ' --- Header ---
        pnlHeader = New System.Windows.Forms.Panel With {
            .Dock = DockStyle.Top, .Height = 60, .BackColor = cHeader}
        Dim lblTitolo As New Label With {
            .Text = "Aggiornamento codici IVA - DL 10/2026", .Left = 16, .Top = 8,
            .AutoSize = True, .ForeColor = Color.White, .Font = New System.Drawing.Font("Segoe UI Semibold", 13.0!),
            .BackColor = Color.Transparent}
        Dim lblSottotit As New Label With {
            .Text = "Business ERP  |  SytaVan  |  Profilo: " & strProfilo,
            .Left = 18, .Top = 35, .AutoSize = True, .ForeColor = Color.FromArgb(190, 205, 225),
            .Font = New System.Drawing.Font("Segoe UI", 8.5!), .BackColor = Color.Transparent}
        pnlHeader.Controls.AddRange(New Control() {lblTitolo, lblSottotit})

        ' --- Pannello azienda (SEMPRE ACCESSIBILE per cambiare azienda in corso d'opera) ---
        pnlTop = New System.Windows.Forms.Panel With {.Dock = DockStyle.Top, .Height = 46}
        Dim lblAzienda As New Label With {
            .Text = "Azienda", .Left = 16, .Top = 14, .AutoSize = True, .Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!)}
        ' CausesValidation=False: sul combo non scattano mai le validazioni della griglia
        cmbAzienda = New ComboBox With {.Left = 80, .Top = 10, .Width = 210,
                                        .DropDownStyle = ComboBoxStyle.DropDownList,
                                        .CausesValidation = False}
        pnlTop.Controls.AddRange(New Control() {lblAzienda, cmbAzienda})

        ' --- Pannello comandi della griglia ---
        pnlGrid = New System.Windows.Forms.Panel With {.Dock = DockStyle.Top, .Height = 46}
        ' The read, update and delete buttons start disabled; only CaricaAziendaSelezionata
        ' enables them, after a company has loaded without errors.
        btnLeggi = New Button With {.Text = "Leggi cod. IVA usati", .Left = 16, .Top = 9, .Width = 170, .Height = 28,
                                    .Enabled = False}
        lblHelp = New Label With {.Text = "F5 o doppio clic su un codice: ricerca nell'elenco IVA",
                 .Left = 200, .Top = 15, .AutoSize = True, .ForeColor = Color.FromArgb(90, 100, 115)}
        pnlGrid.Controls.AddRange(New Control() {btnLeggi, lblHelp})

        ' --- Pannello pulsanti inferiori + stato ---
        pnlBottom = New System.Windows.Forms.Panel With {.Dock = DockStyle.Bottom, .Height = 104}
        ' CausesValidation=False means focus moving to this button does not trigger the grid's
        ' validation, so a row that fails ValidaRiga can still be discarded with it.
        btnElimina = New Button With {.Text = "Elimina riga / Annulla inserimento", .Left = 16, .Top = 10, .Width = 230, .Height = 28,
                                      .Enabled = False, .CausesValidation = False}
        btnAggiorna = New Button With {.Text = "Aggiorna tabelle DB Azienda", .Left = 258, .Top = 10, .Width = 220, .Height = 28,
                                       .Enabled = False}
        lblStato = New Label With {.Left = 16, .Top = 50, .Width = 860, .Height = 48, .AutoSize = False,
                                   .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        pnlBottom.Controls.AddRange(New Control() {btnElimina, btnAggiorna, lblStato})

        ' --- Griglia ---
        dgvIva = New DataGridView With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True,
            .AllowUserToResizeRows = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2, .RowHeadersVisible = True, .RowHeadersWidth = 28,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle, .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
            .GridColor = Color.FromArgb(220, 224, 230), .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
            .ColumnHeadersHeight = 32}
        ' These header colors take effect because EnableHeadersVisualStyles is False in the grid
        ' initializer above.
        dgvIva.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(231, 236, 244)
        dgvIva.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(31, 45, 70)
        dgvIva.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!)
        dgvIva.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(231, 236, 244)
        dgvIva.RowHeadersDefaultCellStyle.BackColor = Color.FromArgb(231, 236, 244)
        dgvIva.RowHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(231, 236, 244)
        dgvIva.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
        dgvIva.DefaultCellStyle.SelectionBackColor = Color.FromArgb(0, 90, 158)
        dgvIva.DefaultCellStyle.SelectionForeColor = Color.White
        dgvIva.RowTemplate.Height = 24
        ' The two description columns are ReadOnly and filled only by AggiornaDescrizioni or
        ' AggiungiRiga; the note column receives the first table where the scan found the code,
        ' but remains editable.
        dgvIva.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "colOld", .HeaderText = "Cod. IVA vecchio", .FillWeight = 12, .SortMode = DataGridViewColumnSortMode.NotSortable})
        dgvIva.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "colOldDesc", .HeaderText = "Descrizione IVA vecchio", .FillWeight = 27, .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.NotSortable})
        dgvIva.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "colNew", .HeaderText = "Cod. IVA nuovo", .FillWeight = 12, .SortMode = DataGridViewColumnSortMode.NotSortable})
        dgvIva.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "colNewDesc", .HeaderText = "Descrizione IVA nuovo", .FillWeight = 27, .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.NotSortable})
        dgvIva.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "colNote", .HeaderText = "Prima tabella in cui è stato trovato", .FillWeight = 22,
            .SortMode = DataGridViewColumnSortMode.NotSortable})
        ' Shaded background marks the read-only description columns.
        dgvIva.Columns(nColOldDesc).DefaultCellStyle.BackColor = cAccent
        dgvIva.Columns(nColNewDesc).DefaultCellStyle.BackColor = cAccent

        ' --- Ordine di aggancio per il docking ---
        Me.Controls.AddRange(New Control() {dgvIva, pnlBottom, pnlGrid, pnlTop, pnlHeader})

        ' Handlers are attached here with AddHandler because the controls are created at run time
        ' and their fields are not declared WithEvents.
        AddHandler Me.Load, AddressOf frmMain_Load
        AddHandler Me.FormClosing, AddressOf frmMain_FormClosing
        AddHandler cmbAzienda.SelectedIndexChanged, AddressOf cmbAzienda_SelectedIndexChanged
        AddHandler btnLeggi.Click, AddressOf btnLeggi_Click
        AddHandler btnAggiorna.Click, AddressOf btnAggiorna_Click
        AddHandler btnElimina.Click, AddressOf btnElimina_Click
        ' Durante l'annullamento bAnnullaInCorso sopprime le validazioni della griglia
        AddHandler btnElimina.MouseDown, AddressOf btnElimina_MouseDown
        ' MouseLeave clears bAnnullaInCorso when the pointer leaves the button after MouseDown
        ' without a click, so grid validation resumes normally.
        AddHandler btnElimina.MouseLeave, AddressOf btnElimina_MouseLeave
        ' RowValidating blocks leaving an invalid row; RowValidated then locks the old code of the
        ' accepted row and saves the XML.
        AddHandler dgvIva.RowValidating, AddressOf dgvIva_RowValidating
        AddHandler dgvIva.RowValidated, AddressOf dgvIva_RowValidated
        AddHandler dgvIva.CellEndEdit, AddressOf dgvIva_CellEndEdit
        AddHandler dgvIva.UserDeletedRow, AddressOf dgvIva_UserDeletedRow
        AddHandler dgvIva.CellDoubleClick, AddressOf dgvIva_CellDoubleClick
        AddHandler dgvIva.EditingControlShowing, AddressOf dgvIva_EditingControlShowing
        AddHandler dgvIva.DataError, AddressOf dgvIva_DataError
    End Sub

    ' ============================================================
    ' F5: apre l'elenco di ricerca se focus su griglia cod. IVA
    ' ============================================================
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        ' F5 opens the search only when the grid, or its cell editor while a code is typed, has
        ' the focus; returning True marks the key as handled so it goes no further.
        If keyData = Keys.F5 AndAlso dgvIva.ContainsFocus Then
            ApriRicerca()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' ============================================================
    ' Lascia un messaggio nella barra di stato
    ' ============================================================
    Public Sub ImpostaStato(strMsg As String, Optional bErrore As Boolean = False)
        ' Errors are shown in red; normal messages use the default text color.
        lblStato.ForeColor = If(bErrore, Color.Firebrick, SystemColors.ControlText)
        lblStato.Text = strMsg
    End Sub

    ' ============================================================
    ' Carica elenco aziende dalla tabella "aziende" (database cfg)
    ' ============================================================
    Public Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim oDt As New DataTable
            Using oCn As New SqlConnection(strConnCfg)
                oCn.Open()
                Using oAda As New SqlDataAdapter("SELECT azcodaz, az_adoconnect FROM aziende ORDER BY azcodaz", oCn)
                    oAda.Fill(oDt)
                End Using
            End Using
            bCaricamento = True
            ' The combo shows azcodaz and its value is az_adoconnect; CaricaAziendaSelezionata
            ' reads both columns from the selected DataRowView.
            cmbAzienda.DisplayMember = "azcodaz"
            cmbAzienda.ValueMember = "az_adoconnect"
            cmbAzienda.DataSource = oDt
            bCaricamento = False
            ' CaricaAziendaSelezionata is called directly rather than relying on a change event
            ' from setting the index, so the first company is always loaded.
            If oDt.Rows.Count > 0 Then
                cmbAzienda.SelectedIndex = 0
                CaricaAziendaSelezionata()
            Else
                ImpostaStato("Nessuna azienda presente nella tabella aziende.", True)
            End If
        Catch ex As Exception
            ' Reset here too, in case the failure happened while the flag was set during binding.
            bCaricamento = False
            MessageBox.Show("Errore nella lettura della tabella aziende:" & vbCrLf &
                            ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ============================================================
    ' Salvataggio modifiche griglia in XML
    ' ============================================================
    Public Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        ' EndEdit commits a cell still in edit mode so its value is included in the XML written on
        ' close.
        dgvIva.EndEdit()
        SalvaXml()
    End Sub

    ' ============================================================
    ' Cambio azienda: salva la mappatura corrente ed elabora la
    ' nuova azienda selezionata (legge tabciva e ricarica l'XML)
    ' ============================================================
    Public Sub cmbAzienda_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Ignored while the combo is being bound in frmMain_Load.
        If bCaricamento Then Return
        dgvIva.EndEdit()
        ' The current grid is saved before loading the new company, because strDbCorrente still
        ' names the previous company here and CaricaAziendaSelezionata clears it.
        SalvaXml()
        CaricaAziendaSelezionata()
    End Sub

    ' ============================================================
    ' Legge la tabella tabciva dal database dell'azienda scelta
    ' (stringa di connessione presa da az_adoconnect), carica l'XML
    ' della mappatura dei codici IVA ed abilita gli altri pannelli.
    ' ============================================================
    Public Sub CaricaAziendaSelezionata()
        ' The selected item is a row of the aziende DataTable bound in frmMain_Load; Nothing when
        ' the list is empty.
        Dim oRowV = TryCast(cmbAzienda.SelectedItem, DataRowView)

        ' Ripulisce la griglia, il log e resetta l'azienda in uso
        bCaricamento = True
        ' Clearing the grid with bCaricamento set keeps the validation handlers and SalvaXml from
        ' running on the rows being removed.
        Try
            dgvIva.Rows.Clear()
        Finally
            bCaricamento = False
        End Try
        ' Company state and buttons are reset before anything can fail, so after any early return
        ' no company counts as loaded and the buttons stay disabled.
        strDbCorrente = ""
        strConnAzienda = ""
        btnLeggi.Enabled = False
        btnAggiorna.Enabled = False
        btnElimina.Enabled = False

        ' With no selection the form stays empty.
        If oRowV Is Nothing Then Return

        Dim strAz As String = Convert.ToString(oRowV("azcodaz")).Trim()
        Dim strConn As String = Convert.ToString(oRowV("az_adoconnect")).Trim()

        ' A company without a connection string cannot be loaded; the user is asked to pick
        ' another one.
        If strConn.Length = 0 Then
            ImpostaStato("L'azienda " & strAz & " non ha una stringa di connessione (az_adoconnect). Scegliere un'altra azienda.", True)
            MessageBox.Show("L'azienda " & strAz & " non ha una stringa di connessione (az_adoconnect)." & vbCrLf &
                            "Scegliere un'altra azienda.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim strConnAz As String
        ' Decoding, log creation and the schema change share one Try: any failure leaves the
        ' company unloaded, shows the error and returns.
        Try
            ' Decodifica della stringa di connessione
            Dim oCfg As New CfgHelper
            ' When CfgHelper does not report the string as plain text, Decodifica is called on it;
            ' the string is then cleaned with PulisciConnString. The log created next is needed by
            ' AssicuraColonnaCodIva27, which records the column it adds.
            If Not oCfg.EConnStringInChiaro(strConn) Then oCfg.Decodifica(strConn)
            strConnAz = CfgHelper.PulisciConnString(strConn)

            ' File di log dedicato alla singola azienda
            oLog = New Logger(System.IO.Path.Combine(Application.StartupPath, "Tabciva_" & NomeFileSicuro(strAz) & ".log"))

            ' The column is added in its own transaction, committed at once, so it exists before
            ' CaricaTabCiva reads tabciva; on failure the change is rolled back and the exception
            ' handled below.
            Me.Cursor = Cursors.WaitCursor
            ' La colonna tb_codiva27 viene aggiunta subito, se mancante
            Using oCn As New SqlConnection(strConnAz)
                oCn.Open()
                Dim oTx As SqlTransaction = oCn.BeginTransaction()
                Try
                    AssicuraColonnaCodIva27(oCn, oTx)
                    oTx.Commit()
                Catch
                    oTx.Rollback()
                    Throw
                End Try
            End Using
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            If oLog IsNot Nothing Then oLog.Scrivi("ERRORE accesso db azienda " & strAz & ": " & ex.Message)
            ImpostaStato("Database dell'azienda " & strAz & " non utilizzabile: " & ex.Message, True)
            MessageBox.Show("Impossibile accedere al database dell'azienda " & strAz & "." & vbCrLf & vbCrLf &
                            ex.Message & vbCrLf & vbCrLf &
                            "Scegliere un'altra azienda dall'elenco.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        Me.Cursor = Cursors.Default

        Try
            ' Connection and company name are stored first because CaricaTabCiva opens
            ' strConnAzienda and CaricaMappaDaXml finds its file through PathXml, which uses
            ' strDbCorrente.
            strConnAzienda = strConnAz
            strDbCorrente = strAz
            CaricaTabCiva()
            CaricaMappaDaXml()
            ' Buttons are enabled only after tabciva and the XML mapping have both loaded.
            btnLeggi.Enabled = True
            btnAggiorna.Enabled = True
            btnElimina.Enabled = True
            ImpostaStato("Azienda " & strAz & ": " & dicCiva.Count & " codici IVA in tabciva, " &
                         NumRigheGriglia() & " righe di mappatura.")
            ' Focus goes to the empty insertion row, ready for a new old code.
            PosizionaSuNuovaRiga()
        Catch ex As Exception
            ' On failure the company is marked unloaded again; the buttons stay disabled from the
            ' reset above.
            strDbCorrente = ""
            strConnAzienda = ""
            ImpostaStato("Errore nel caricamento dell'azienda " & strAz & ": " & ex.Message, True)
            MessageBox.Show("Errore nel caricamento dell'azienda " & strAz & ":" & vbCrLf &
                            ex.Message & vbCrLf & vbCrLf &
                            "Scegliere un'altra azienda dall'elenco.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Nome di file sicuro (rimuove i caratteri non ammessi nei nomi di file)
    Public Function NomeFileSicuro(strNome As String) As String
        ' Each character that is invalid in a Windows file name is replaced with an underscore,
        ' e.g. a company code A:B becomes A_B.
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            strNome = strNome.Replace(c, "_"c)
        Next
        Return strNome
    End Function

    ' Percorso del file XML della mappatura per l'azienda corrente
    Public Function PathXml() As String
        ' Each company has its own XML file next to the executable, e.g. company 001 uses
        ' Tabciva_001.xml; the log uses the same name with .log.
        Return System.IO.Path.Combine(Application.StartupPath, "Tabciva_" & NomeFileSicuro(strDbCorrente) & ".xml")
    End Function

    ' ============================================================
    ' Carica i codici IVA presenti nella tabella tabciva dell'azienda
    ' selezionata insieme a descrizione e dati "fiscali"
    ' (tipo, natura, aliquota e % di indeducibilita')
    ' ============================================================
    Public Sub CaricaTabCiva()
        ' dicCiva is replaced only after a complete read, so codes removed from tabciva no longer
        ' count as valid and a failed reread keeps the codes already loaded.
        Dim dicNuovo As New Dictionary(Of Integer, CivaInfo)
        Using oCn As New SqlConnection(strConnAzienda)
            oCn.Open()
            ' La colonna tb_codiva27 puo' non esistere ancora
            Dim bHa27 As Boolean
            ' COL_LENGTH returns NULL when the column does not exist, as in a tabciva not yet
            ' extended with tb_codiva27.
            Using oCmd As New SqlCommand("SELECT COL_LENGTH('tabciva', 'tb_codiva27')", oCn)
                bHa27 = Not IsDBNull(oCmd.ExecuteScalar())
            End Using
            ' tb_codiva27 is appended only when present, so whenever it is read it sits at ordinal
            ' 6.
            Dim strSql As String = "SELECT tb_codciva, tb_desciva, tb_tipiva, tb_natura, tb_aliq, tb_inded" &
                                   If(bHa27, ", tb_codiva27", "") & " FROM tabciva ORDER BY tb_codciva"
            Using oCmd As New SqlCommand(strSql, oCn)
                Using oRdr As SqlDataReader = oCmd.ExecuteReader()
                    While oRdr.Read()
                        Dim oCi As New CivaInfo
                        oCi.nCodice = Convert.ToInt32(oRdr(0))
                        oCi.strDescr = If(IsDBNull(oRdr(1)), "", Convert.ToString(oRdr(1)).Trim())
                        oCi.strTipIva = Convert.ToString(oRdr(2)).Trim()
                        oCi.strNaturaIva = Convert.ToString(oRdr(3)).Trim()
                        oCi.strAliq = Convert.ToString(oRdr(4)).Trim()
                        oCi.strInded = Convert.ToString(oRdr(5)).Trim()
                        ' Zero, the column default, and NULL both mean not mapped, so nCodice27
                        ' stays -1 for them.
                        If bHa27 AndAlso Not IsDBNull(oRdr(6)) AndAlso Convert.ToInt32(oRdr(6)) > 0 Then
                            oCi.nCodice27 = Convert.ToInt32(oRdr(6))
                        End If
                        ' Assignment by key means a repeated code would replace the earlier entry
                        ' instead of raising an error.
                        dicNuovo(oCi.nCodice) = oCi
                    End While
                End Using
            End Using
        End Using
        dicCiva = dicNuovo
    End Sub

    ' Descrizione di un codice IVA presente in tabciva
    Public Function DescrizioneCiva(nCod As Integer) As String
        Dim oCi As CivaInfo = Nothing
        ' An unknown code gives an empty description, which is how the grid shows codes missing
        ' from tabciva.
        If dicCiva.TryGetValue(nCod, oCi) Then Return oCi.strDescr
        Return ""
    End Function

    ' Numero di righe (escluso riga di inserimento) presenti in griglia
    Public Function NumRigheGriglia() As Integer
        ' The placeholder insertion row, present because AllowUserToAddRows is True, is not
        ' counted.
        Return dgvIva.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Count()
    End Function

    ' ============================================================
    ' CONTROLLI E PULIZIA DEL CODICE IVA E MOVIMENTAZIONE MANUALE
    ' ============================================================
    Public Function Testo(oRow As DataGridViewRow, nCol As Integer) As String
        ' Convert.ToString turns an empty cell value (Nothing) into an empty string, so callers
        ' can test Length without null checks.
        Return Convert.ToString(oRow.Cells(nCol).Value).Trim()
    End Function

    Public Function CodiceValido(strCod As String, strEtichetta As String, ByRef nCod As Integer, ByRef strErr As String) As Boolean
        ' Text must parse as an Integer in 0..9999 and exist in dicCiva: e.g. 12345 fails the
        ' range, abc fails parsing, and a valid number absent from tabciva fails the second test;
        ' strErr is prefixed with strEtichetta.
        If Not Integer.TryParse(strCod, nCod) OrElse nCod < 0 OrElse nCod > nCodMax Then
            strErr = strEtichetta & ": inserire un numero da 0 a " & nCodMax & "."
            Return False
        End If
        If Not dicCiva.ContainsKey(nCod) Then
            strErr = strEtichetta & " " & nCod & " non presente in tabciva."
            Return False
        End If
        Return True
    End Function

    ' ============================================================
    ' Controllo completo di una riga: codice vecchio obbligatorio,
    ' codici validi e compatibilita' "fiscale" tra il codice vecchio
    ' e quello nuovo (tipo IVA, natura, aliquota, % di indeducibilita')
    ' Ritorna True per riga valida
    ' ============================================================
    Public Function ValidaRiga(oRow As DataGridViewRow, ByRef strErr As String) As Boolean
        ' Checks run in a fixed order and stop at the first failure: old code present, old code
        ' valid, old code not repeated, and, only if a new code is given, new code valid and
        ' fiscally equal to the old one. An empty new code passes here; ControllaMappatura rejects
        ' it before an update.
        Dim strOld As String = Testo(oRow, nColOld)
        Dim strNew As String = Testo(oRow, nColNew)
        If strOld.Length = 0 Then
            strErr = "Cod. IVA vecchio obbligatorio."
            Return False
        End If
        Dim nOld, nNew As Integer
        If Not CodiceValido(strOld, "Cod. IVA vecchio", nOld, strErr) Then Return False

        ' Il codice vecchio non deve essere gia' presente in un'altra riga
        For Each o As DataGridViewRow In dgvIva.Rows
            If o.IsNewRow OrElse o Is oRow Then Continue For
            ' Cell text is compared with the normalized number, which works because
            ' AggiornaDescrizioni rewrites entries such as 007 as 7.
            If Testo(o, nColOld) = nOld.ToString() Then
                strErr = "Cod. IVA vecchio " & nOld.ToString() & " già presente in griglia."
                Return False
            End If
        Next

        If strNew.Length > 0 Then
            If Not CodiceValido(strNew, "Cod. IVA nuovo", nNew, strErr) Then Return False

            ' Controllo compatibilita' "fiscale" tra il codice vecchio e quello nuovo
            Dim oCiOld = dicCiva(nOld)
            Dim oCiNew = dicCiva(nNew)
            Dim lstDiffer As New List(Of String)
            ' All four fields must match exactly; e.g. old 22 and new 122 with equal rate but a
            ' different tb_tipiva fail with a message naming tipo IVA.
            If oCiOld.strTipIva <> oCiNew.strTipIva Then lstDiffer.Add("tipo IVA (tb_tipiva)")
            If oCiOld.strNaturaIva <> oCiNew.strNaturaIva Then lstDiffer.Add("natura IVA (tb_natura)")
            If oCiOld.strAliq <> oCiNew.strAliq Then lstDiffer.Add("aliquota IVA (tb_aliq)")
            If oCiOld.strInded <> oCiNew.strInded Then lstDiffer.Add("% indeducibilita' (tb_inded)")
            If lstDiffer.Count > 0 Then
                strErr = "Cod. IVA nuovo " & nNew.ToString() &
                         " non compatibile con il vecchio " & nOld.ToString() &
                         ": differisce per " & String.Join(", ", lstDiffer) & "."
                Return False
            End If
        End If
        ' strErr is cleared on success because callers reuse the same variable across rows.
        strErr = ""
        Return True
    End Function

    Public Sub AggiornaDescrizioni(oRow As DataGridViewRow)
        Dim nCod As Integer
        ' Each code cell that parses as an Integer is rewritten in canonical form, e.g. 0022
        ' becomes 22, and its description is looked up; text that does not parse keeps its value
        ' and gets an empty description.
        Dim strCod As String = Testo(oRow, nColOld)
        If Integer.TryParse(strCod, nCod) Then
            oRow.Cells(nColOld).Value = nCod.ToString()
            oRow.Cells(nColOldDesc).Value = DescrizioneCiva(nCod)
        Else
            oRow.Cells(nColOldDesc).Value = ""
        End If
        strCod = Testo(oRow, nColNew)
        If Integer.TryParse(strCod, nCod) Then
            oRow.Cells(nColNew).Value = nCod.ToString()
            oRow.Cells(nColNewDesc).Value = DescrizioneCiva(nCod)
        Else
            oRow.Cells(nColNewDesc).Value = ""
        End If
    End Sub

    Public Sub BloccaCodiceVecchio(oRow As DataGridViewRow)
        ' Una volta inserito un codice vecchio non e' piu' consentito modificarlo
        oRow.Cells(nColOld).ReadOnly = True
        oRow.Cells(nColOld).Style.BackColor = SystemColors.Control
    End Sub

    ' ============================================================
    ' Aggiunge in griglia una riga con codice vecchio, codice nuovo
    ' (se >= 0) e nota; il codice vecchio viene bloccato
    ' ============================================================
    Public Function AggiungiRiga(nOld As Integer, nNew As Integer, Optional strNote As String = "") As DataGridViewRow
        ' A negative nNew, such as the -1 of an unmapped code, leaves both new-code cells blank;
        ' Rows.Add returns the index used to lock the old code.
        Dim strNew As String = If(nNew >= 0, nNew.ToString(), "")
        Dim nIndex As Integer = dgvIva.Rows.Add(nOld.ToString(), DescrizioneCiva(nOld), strNew,
                                                If(nNew >= 0, DescrizioneCiva(nNew), ""), strNote)
        Dim oRow As DataGridViewRow = dgvIva.Rows(nIndex)
        BloccaCodiceVecchio(oRow)
        Return oRow
    End Function

    Public Sub PosizionaSuNuovaRiga()
        ' Focus sulla prima cella dell'ultima riga (riga di inserimento)
        If dgvIva.RowCount > 0 Then
            ' Any exception from setting CurrentCell is ignored and the selection stays where it
            ' was.
            Try
                dgvIva.CurrentCell = dgvIva.Rows(dgvIva.RowCount - 1).Cells(nColOld)
            Catch
            End Try
        End If
    End Sub

    Public Sub dgvIva_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs)
        ' Skipped while code fills or clears the grid, or while a delete is in progress, so
        ' neither a validation message nor a cancelled focus move interrupts those operations.
        If bCaricamento OrElse bAnnullaInCorso Then Return
        If e.RowIndex < 0 Then Return
        Dim oRow As DataGridViewRow = dgvIva.Rows(e.RowIndex)
        ' The empty insertion row is never validated.
        If oRow.IsNewRow Then Return
        Dim strErr As String = ""
        If ValidaRiga(oRow, strErr) Then
            oRow.ErrorText = ""
            ImpostaStato("")
        Else
            oRow.ErrorText = strErr
            ImpostaStato("Riga " & (e.RowIndex + 1) & ": " & strErr & " (correggere o eliminare la riga)", True)
            ' Cancelling keeps the user on the row until it is corrected or removed with the
            ' delete button; the reason appears as the row error icon and in the status bar.
            e.Cancel = True
        End If
    End Sub

    Public Sub dgvIva_RowValidated(sender As Object, e As DataGridViewCellEventArgs)
        If bCaricamento OrElse bAnnullaInCorso Then Return
        If e.RowIndex < 0 Then Return
        Dim oRow As DataGridViewRow = dgvIva.Rows(e.RowIndex)
        If oRow.IsNewRow Then Return
        ' Reached only for a row that passed RowValidating; its old code becomes fixed and the
        ' whole grid is written to the XML, so every committed row is saved at once.
        BloccaCodiceVecchio(oRow)
        SalvaXml()
    End Sub

    Public Sub dgvIva_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        Dim oRow As DataGridViewRow = dgvIva.Rows(e.RowIndex)
        If oRow.IsNewRow Then Return
        ' Normalizes both codes and refreshes their descriptions after each edit of a real row.
        AggiornaDescrizioni(oRow)
    End Sub

    Public Sub dgvIva_UserDeletedRow(sender As Object, e As DataGridViewRowEventArgs)
        ' Rows removed with the Delete key are dropped from the XML right away.
        ImpostaStato("")
        SalvaXml()
    End Sub

    ' ============================================================
    ' ANNULLAMENTO DELLA RIGA CORRENTE
    ' - riga di inserimento in corso (cod. vecchio non ancora confermato):
    '   l'inserimento viene annullato
    ' - riga gia' inserita (cod. vecchio non piu' modificabile): l'utente
    '   conferma la cancellazione ed il record viene eliminato dalla griglia
    ' ============================================================
    Public Sub btnElimina_Click(sender As Object, e As EventArgs)
        ' Set first so any validation raised by the edits and removals below returns without
        ' acting.
        bAnnullaInCorso = True
        Try
            If dgvIva.CurrentCell Is Nothing Then Return

            ' Uscita immediata dalla modalita' di modifica (scarta eventuali
            ' modifiche non confermate) per evitare RowValidating, eventuali
            ' MessageBox indesiderati e dirty flag sulla riga corrente
            dgvIva.CancelEdit()
            ' Ripristina immediatamente eventuali modifiche non confermate
            If dgvIva.CurrentCell IsNot Nothing AndAlso dgvIva.IsCurrentRowDirty Then
                dgvIva.CancelEdit()
            End If

            Dim oCell = dgvIva.CurrentCell
            If oCell Is Nothing Then Return
            Dim oRow As DataGridViewRow = oCell.OwningRow

            ' On the insertion row CancelEdit has already discarded the typed values, so nothing
            ' is left to remove, and the Return also skips the final SalvaXml.
            If oRow.IsNewRow Then
                ' Nessun dato salvato in griglia: annullo semplicemente l'ultimo inserimento
                ImpostaStato("Inserimento annullato.")
                Return
            End If

            ' Riga gia' inserita: conferma con l'utente prima della cancellazione
            Dim bEraConfermato As Boolean = oRow.Cells(nColOld).ReadOnly
            If bEraConfermato Then
                If MessageBox.Show("Eliminare la riga con codice IVA vecchio " & Testo(oRow, nColOld) & "?",
                                   Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.Yes Then
                    Return
                End If
            End If

            ' Cancellazione della riga corrente
            oRow.ErrorText = ""
            ' If the direct removal throws, the current cell is released and the row is removed by
            ' index instead, unless it is the insertion row.
            Try
                dgvIva.Rows.Remove(oRow)
            Catch
                ' La cella corrente puo' impedire la rimozione diretta:
                ' rilascio il focus e riprovo con la rimozione per indice
                dgvIva.CurrentCell = Nothing
                If Not oRow.IsNewRow AndAlso oRow.Index >= 0 Then dgvIva.Rows.RemoveAt(oRow.Index)
            End Try
            ImpostaStato(If(bEraConfermato, "Riga eliminata.", "Inserimento della riga annullato."))

        Catch ex As Exception
            ImpostaStato("Impossibile eliminare la riga: " & ex.Message, True)
        Finally
            ' Cleared in Finally so grid validation resumes even after an error or an early
            ' return.
            bAnnullaInCorso = False
        End Try

        ' The XML is saved after the flag is reset, and only when no Return was taken inside the
        ' Try.
        SalvaXml()
    End Sub

    ' I flag bAnnullaInCorso evitano che le validazioni della griglia
    ' partano durante l'uscita tramite il btnElimina (MouseDown/MouseLeave
    ' al posto di Enter per non interferire con l'ordine di Click)
    Public Sub btnElimina_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ' MouseDown comes before Click, so the flag is already set when focus leaves the grid and
        ' its validation would run.
        bAnnullaInCorso = True
    End Sub

    Public Sub btnElimina_MouseLeave(sender As Object, e As EventArgs)
        bAnnullaInCorso = False
    End Sub

    ' ============================================================
    ' Apertura del file di log
    ' ============================================================
    Public Sub ApriFileLog()
        ' The log file exists only after a scan or an update has written to it.
        If oLog Is Nothing OrElse Not System.IO.File.Exists(oLog.strPath) Then
            MessageBox.Show("Il file di log non esiste ancora (viene creato alla prima elaborazione).",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Notepad is tried first with the quoted path; if it cannot start, the file is opened
            ' through the shell with its associated program, and only if that fails too is an
            ' error shown.
            Dim oInfo As New ProcessStartInfo("notepad.exe", """" & oLog.strPath & """")
            oInfo.UseShellExecute = False
            Process.Start(oInfo)
        Catch ex As Exception
            Try
                Process.Start(oLog.strPath)
            Catch ex2 As Exception
                MessageBox.Show("Impossibile aprire il file di log:" & vbCrLf & ex2.Message,
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Try
    End Sub

    ' Nasconde la finestra di errore standard di fine cella/riga: i messaggi sono
    ' gestiti dallo stato e dal testo d'errore della riga
    Public Sub dgvIva_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Suppresses the grid's default exception dialog; problems are reported through the row
        ' ErrorText and the status label instead.
        e.ThrowException = False
    End Sub

    ' ============================================================
    ' Blocca i caratteri non numerici nelle maschere di input della
    ' griglia (colonne dei codici IVA)
    ' ============================================================
    Public Sub dgvIva_EditingControlShowing(sender As Object, e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs)
        ' Only TextBox editors are handled, which covers every column of this grid.
        Dim oTb = TryCast(e.Control, TextBox)
        If oTb Is Nothing Then Return
        ' Rimozione di eventuale handler precedente (il controllo viene riusato)
        RemoveHandler oTb.KeyPress, AddressOf TbSoloCifre_KeyPress
        ' Code columns get a 4-character limit matching nCodMax plus the digits-only filter; the
        ' note column gets the TextBox default limit and no filter, which is why the handler is
        ' removed first from the shared editor.
        If dgvIva.CurrentCell.ColumnIndex = nColOld OrElse dgvIva.CurrentCell.ColumnIndex = nColNew Then
            oTb.MaxLength = 4
            AddHandler oTb.KeyPress, AddressOf TbSoloCifre_KeyPress
        Else
            oTb.MaxLength = 32767
        End If
    End Sub

    Public Sub TbSoloCifre_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
        ' Control characters such as Backspace pass so editing keys keep working; any other
        ' non-digit keystroke is discarded.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    ' ============================================================
    ' Apertura dell'elenco dei codici IVA (doppio clic sulle celle
    ' cod. vecchio / cod. nuovo)
    ' ============================================================
    Public Sub dgvIva_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Header double clicks (RowIndex -1) are ignored; ApriRicerca itself checks the column and
        ' the read-only state.
        If e.RowIndex < 0 Then Return
        ApriRicerca()
    End Sub

    ' Apre la form di ricerca se la cella corrente e' di una delle
    ' colonne dei codici IVA e non di sola lettura
    Public Sub ApriRicerca()
        Dim oCell = dgvIva.CurrentCell
        ' The search opens only on an editable old- or new-code cell with tabciva loaded, so a
        ' locked old code cannot be changed this way.
        If oCell Is Nothing OrElse oCell.ReadOnly Then Return
        If oCell.ColumnIndex <> nColOld AndAlso oCell.ColumnIndex <> nColNew Then Return
        If dicCiva.Count = 0 Then Return
        Dim bEditing As Boolean = dgvIva.IsCurrentCellInEditMode
        ' While editing, the typed text is more current than the cell value, so it becomes the
        ' starting search text.
        Dim strCod As String = If(bEditing, dgvIva.EditingControl.Text,
                                  Convert.ToString(oCell.Value))
        ' The row index is kept so the row can be found again after the modal dialog closes.
        Dim nRigaIndex As Integer = oCell.RowIndex
        Using f As New frmCercaIva(dicCiva.Values.ToList(), strCod)
            If f.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Return
            If bEditing Then
                ' Scrivo nel controllo di editing e lo chiudo: il commit
                ' passa attraverso le validazioni standard della griglia
                dgvIva.EditingControl.Text = f.CodiceScelto.ToString()
                dgvIva.EndEdit()
            Else
                ' Outside edit mode the value is written directly, so CellEndEdit does not fire
                ' and descriptions are refreshed here; the insertion row is skipped, as in
                ' CellEndEdit.
                oCell.Value = f.CodiceScelto.ToString()
                If nRigaIndex >= 0 AndAlso nRigaIndex < dgvIva.RowCount AndAlso _
                   Not dgvIva.Rows(nRigaIndex).IsNewRow Then
                    AggiornaDescrizioni(dgvIva.Rows(nRigaIndex))
                End If
            End If
        End Using
    End Sub

    ' ============================================================
    ' IMPOSTAZIONE DEL CODICE IVA NUOVO: caricamento e salvataggio
    ' dell'XML della mappatura (una riga per codice IVA vecchio)
    ' ============================================================
    Public Sub SalvaXml()
        ' Nothing is written while the grid is being filled or when no company is loaded, so a
        ' company's file is not overwritten with a partial or empty grid.
        If bCaricamento OrElse strDbCorrente.Length = 0 Then Return
        Try
            Dim oRoot As New System.Xml.Linq.XElement("Tabciva", _
                New System.Xml.Linq.XAttribute("db", strDbCorrente))
            Dim strErr As String = ""
            For Each oRow As DataGridViewRow In dgvIva.Rows
                If oRow.IsNewRow Then Continue For
                ' Vengono salvate soltanto le righe compilate e valide
                If Not ValidaRiga(oRow, strErr) Then Continue For
                ' Each row becomes a Riga element under the Tabciva root (attribute db = company
                ' code), e.g. CodIvaVecchio 22, CodIvaNuovo 122, Note movord; rows failing
                ' ValidaRiga are left out and so do not return after a reload.
                oRoot.Add(New System.Xml.Linq.XElement("Riga",
                    New System.Xml.Linq.XAttribute("CodIvaVecchio", Testo(oRow, nColOld)),
                    New System.Xml.Linq.XAttribute("CodIvaNuovo", Testo(oRow, nColNew)),
                    New System.Xml.Linq.XAttribute("Note", Testo(oRow, nColNote))))
            Next
            Dim oDoc As New System.Xml.Linq.XDocument(New System.Xml.Linq.XDeclaration("1.0", "utf-8", "yes"), oRoot)
            oDoc.Save(PathXml())
        Catch ex As Exception
            ' A failed save is reported only in the status bar and does not interrupt the caller.
            ImpostaStato("Errore nel salvataggio di " & PathXml() & ": " & ex.Message, True)
        End Try
    End Sub

    Public Sub CaricaMappaDaXml()
        ' The flag keeps SalvaXml and the validation handlers idle while rows are re-created, and
        ' the Finally resets it even when the file is missing or cannot be read.
        bCaricamento = True
        Try
            dgvIva.Rows.Clear()
            ' Without a file the grid stays empty, as for a company never mapped before.
            If Not System.IO.File.Exists(PathXml()) Then Return
            Dim oDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(PathXml())
            For Each oEl As System.Xml.Linq.XElement In oDoc.Root.Elements("Riga")
                Dim nOld As Integer
                ' A Riga without a numeric CodIvaVecchio is skipped; a missing or empty
                ' CodIvaNuovo becomes -1, shown as a blank cell. Codes are not checked here, so
                ' one absent from tabciva shows an empty description and fails validation later.
                If Not Integer.TryParse(oEl.Attribute("CodIvaVecchio")?.Value, nOld) Then Continue For
                Dim nNew As Integer
                If Not Integer.TryParse(oEl.Attribute("CodIvaNuovo")?.Value, nNew) Then nNew = -1
                AggiungiRiga(nOld, nNew, oEl.Attribute("Note")?.Value)
            Next
        Finally
            bCaricamento = False
        End Try
    End Sub

    ' ============================================================
    ' Se l'utente sceglie "Riparti dall'inizio" cancello l'XML e la
    ' griglia, come se l'utility venisse avviata per la prima volta.
    ' Ritorna True se la cancellazione e' andata a buon fine
    ' ============================================================
    Public Function RipartiDallInizio() As Boolean
        Try
            ' The file is deleted first; if that fails the grid is left untouched and False makes
            ' btnLeggi_Click stop.
            If System.IO.File.Exists(PathXml()) Then System.IO.File.Delete(PathXml())
        Catch ex As Exception
            MessageBox.Show("Impossibile cancellare il file " & PathXml() & ":" & vbCrLf & ex.Message,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
        ' Clearing under bCaricamento keeps SalvaXml from writing the emptied grid; the file is
        ' already gone.
        bCaricamento = True
        Try
            dgvIva.Rows.Clear()
        Finally
            bCaricamento = False
        End Try
        Return True
    End Function

    ' ============================================================
    ' SCANSIONE DEL DB PER ARRICCHIRE LA GRIGLIA
    ' Cicla le tabelle individuate per ricercare l'uso dei codici iva
    ' sfruttando l'elenco dei campi presenti nella tabella Campi del
    ' database dei files di configurazione.
    ' Inserisce i codici iva ritrovati nella griglia per poi poterne decidere
    ' la sostituzione.
    ' ============================================================

    ' Ritorna, per ogni codice IVA usato e presente in tabciva, la prima
    ' tabella in cui il codice e' stato trovato.
    Public Function LeggiCodIvaUsati(oProg As IProgress(Of String)) As SortedDictionary(Of Integer, String)
        ' Keys are kept sorted, so new rows are later appended in ascending code order.
        Dim dicCod As New SortedDictionary(Of Integer, String)
        oLog.Scrivi("===== Inizio lettura codici IVA usati - azienda " & strDbCorrente & " =====")
        ' Runs on a worker thread started by btnLeggi_Click; it reads dicCiva and writes oLog but
        ' never touches controls, reporting progress only through oProg.
        Dim lstCampi As List(Of KeyValuePair(Of String, String)) = CaricaElencoCampi()
        Using oCn As New SqlConnection(strConnAzienda)
            oCn.Open()
            Dim nCnt As Integer = 0
            For Each oCp As KeyValuePair(Of String, String) In lstCampi
                nCnt += 1
                Dim strTabella As String = oCp.Key
                Dim strCampo As String = oCp.Value
                ' Report delivers the message to the UI thread where oProg was created, e.g.
                ' Lettura 3/40: movord.mo_codiva.
                oProg.Report("Lettura " & nCnt.ToString() & "/" & lstCampi.Count.ToString() & ": " & strTabella & "." & strCampo)
                Try
                    ' Se tabella o campo non esistono nel DB aziende la lettura salta in silenzio
                    Using oCmd As New SqlCommand("SELECT COL_LENGTH(@t, @c)", oCn)
                        oCmd.Parameters.AddWithValue("@t", strTabella)
                        oCmd.Parameters.AddWithValue("@c", strCampo)
                        ' Continue For inside Using disposes the command before moving to the next
                        ' field.
                        If IsDBNull(oCmd.ExecuteScalar()) Then Continue For
                    End Using
                    ' Estrazione delle frequenze dei codici IVA usati (esclusi gli scartati)
                    Dim strCampoQ As String = "[" & strCampo.Replace("]", "]]") & "]"
                    ' Identifiers are bracket-quoted with any closing bracket doubled, because
                    ' table and field names come from data and cannot be passed as parameters.
                    Dim strTabQ As String = "[" & strTabella.Replace("]", "]]") & "]"
                    ' One grouped query per field returns each distinct non-NULL, non-zero code
                    ' with its row count; the counts are summed only for the log line.
                    Dim strSqlVal As String = "SELECT " & strCampoQ & ", COUNT(*) FROM " & strTabQ &
                        " WHERE " & strCampoQ & " IS NOT NULL AND " & strCampoQ & " <> 0 GROUP BY " & strCampoQ
                    Dim nOccorrenze As Long = 0
                    Using oCmd As New SqlCommand(strSqlVal, oCn)
                        ' Five-minute timeout, since the grouped query reads the whole table.
                        oCmd.CommandTimeout = 300
                        Using oRdr As SqlDataReader = oCmd.ExecuteReader()
                            While oRdr.Read()
                                nOccorrenze += Convert.ToInt64(oRdr(1))
                                Dim nCod As Integer
                                ' Text conversion handles both numeric and character columns;
                                ' values that do not parse are ignored.
                                If Integer.TryParse(Convert.ToString(oRdr(0)).Trim(), nCod) Then
                                    ' A code is kept only if non-zero, not in arrCodiciScartati
                                    ' and present in tabciva; only the first table that yields it
                                    ' is recorded, since later fields never replace an existing
                                    ' key.
                                    If nCod <> 0 AndAlso Not arrCodiciScartati.Contains(nCod) AndAlso dicCiva.ContainsKey(nCod) Then
                                        If Not dicCod.ContainsKey(nCod) Then dicCod.Add(nCod, strTabella)
                                    End If
                                End If
                            End While
                        End Using
                    End Using
                    oLog.Scrivi("Tabella: " & strTabella & "  Campo: " & strCampo & "  record con cod. IVA impostato: " & nOccorrenze)
                Catch ex As Exception
                    ' An error on one field is logged and the scan continues with the next field.
                    oLog.Scrivi("Tabella: " & strTabella & "  Campo: " & strCampo & "  ERRORE: " & ex.Message)
                End Try
            Next
        End Using
        oLog.Scrivi("Codici IVA usati presenti in tabciva: " & String.Join(", ", dicCod.Keys.Select(Function(n) n.ToString())))

        ' Log della query finale sulle opzioni di registro (db cfg)
        Try
            ' The registry-options query runs against the cfg database and its result is only
            ' written to the log for manual review; a failure here is logged without stopping the
            ' scan.
            oLog.ScriviRiga(New String("-"c, 50))
            oLog.Scrivi("Query finale (db .cfg):")
            oLog.Scrivi("opzioni di registro da controllare")
            oLog.Scrivi(strQueryFinaleLog)
            oLog.Scrivi("opzioni di registro da controllare")

            ' carico la query finale dal db cfg
            Dim dtFinaRisultato As New DataTable
            Using oCn As New SqlConnection(strConnCfg)
                oCn.Open()
                Using oAda As New SqlDataAdapter(strQueryFinaleLog, oCn)
                    oAda.Fill(dtFinaRisultato)
                End Using
            End Using

            ' Tengo solo le righe il cui valore contiene almeno una cifra
            Dim lstFinaRig As List(Of DataRow) = _
                dtFinaRisultato.Rows.Cast(Of DataRow)().Where( _
                    Function(r)
                        ' Rows whose rp_valprop contains no digit are dropped; the header line
                        ' still lists every column of the full result.
                        Dim s As String = Convert.ToString(r("rp_valprop"))
                        Return s.Any(Function(ch) Char.IsDigit(ch))
                    End Function).ToList()
            oLog.Scrivi("Risultato: " & lstFinaRig.Count & " righe")
            oLog.Scrivi("   " & String.Join(" | ", dtFinaRisultato.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
            For Each oRw As DataRow In lstFinaRig
                oLog.Scrivi("   " & String.Join(" | ", oRw.ItemArray.Select(Function(o) Convert.ToString(o).Trim())))
            Next
        Catch ex As Exception
            oLog.Scrivi("ERRORE query finale: " & ex.Message)
        End Try
        oLog.Scrivi("===== Fine lettura =====")
        Return dicCod
    End Function

    ' Lettura dei codici IVA usati nelle tabelle (con log dettagliato) ed
    ' aggiunta, in fondo alla griglia, delle righe mancanti dei codici emersi.
    ' Delle righe esistenti viene impostata solo la nota, se vuota.
    Public Async Sub btnLeggi_Click(sender As Object, e As EventArgs)
        ' EndEdit commits any pending edit before the row count and the XML are used.
        dgvIva.EndEdit()
        If strDbCorrente.Length = 0 Then Return

        ' Se in griglia ci sono gia' dei record chiedo all'utente se aggiornare
        ' (aggiunte di record mancanti senza modificare quelli gia' esistenti) o
        ' ripartire dall'inizio (file xml e griglia cancellati).
        If NumRigheGriglia() > 0 Then
            Dim dla As DialogResult = MessageBox.Show(
                "La griglia contiene già dei record." & vbCrLf & vbCrLf &
                "Sì = aggiorna: aggiunge solo i codici non ancora presenti (le righe esistenti non vengono modificate)." & vbCrLf &
                "No = riparti dall'inizio: cancella il file " & System.IO.Path.GetFileName(PathXml()) & " e la griglia, poi esegue una nuova elaborazione completa." & vbCrLf &
                "Annulla = nessuna operazione.",
                Me.Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            ' Cancel stops; No clears file and grid through RipartiDallInizio and stops if the
            ' file could not be deleted; Yes continues with the grid as it is.
            If dla = Windows.Forms.DialogResult.Cancel Then Return
            If dla = Windows.Forms.DialogResult.No AndAlso Not RipartiDallInizio() Then Return
        End If

        ' il log viene ricreato per ogni scansione
        Try
            ' The log is deleted so it holds only this scan; if deletion fails the error is shown
            ' but the scan still runs.
            If System.IO.File.Exists(oLog.strPath) Then System.IO.File.Delete(oLog.strPath)
        Catch ex As Exception
            ImpostaStato("Impossibile cancellare il file di log: " & ex.Message, True)
        End Try
        ' All input is disabled during the scan so company, grid and buttons cannot change while
        ' the worker reads the database; the Finally below re-enables them.
        pnlTop.Enabled = False
        pnlGrid.Enabled = False
        pnlBottom.Enabled = False
        dgvIva.Enabled = False
        ' Created on the UI thread so the messages reported by the worker reach ImpostaStato
        ' there.
        Dim oProg As New Progress(Of String)(Sub(strMsg) ImpostaStato(strMsg))
        Try
            ' Lettura dei record in un task separato cosi' da non bloccare la UI
            Dim dicCodUsati As SortedDictionary(Of Integer, String) =
                Await Task.Run(Function() LeggiCodIvaUsati(oProg))

            ' Righe gia' presenti in griglia, per codice IVA vecchio (chiave)
            Dim dicEsistenti As New Dictionary(Of Integer, DataGridViewRow)
            ' After the Await the method continues on the UI thread, where the grid is read and
            ' extended.
            For Each oRow As DataGridViewRow In dgvIva.Rows
                If oRow.IsNewRow Then Continue For
                Dim nOld As Integer
                ' Existing rows are indexed by old code so the scan never adds a second row for
                ' the same code.
                If Integer.TryParse(Testo(oRow, nColOld), nOld) Then dicEsistenti(nOld) = oRow
            Next

            ' Aggiunta in coda della griglia dei soli codici IVA non ancora
            ' presenti; delle righe gia' mostrate si imposta solo la nota vuota.
            ' Il codice IVA nuovo viene preso da tb_codiva27 di tabciva
            ' mentre come nota avrò la tabella da cui e' stato preso.
            Dim nAggiunte As Integer = 0
            ' Rows are added with bCaricamento set; it is reset in the Finally before SalvaXml,
            ' which would otherwise return without writing.
            bCaricamento = True
            Try
                For Each kv As KeyValuePair(Of Integer, String) In dicCodUsati
                    Dim oEsist As DataGridViewRow = Nothing
                    If dicEsistenti.TryGetValue(kv.Key, oEsist) Then
                        ' Riga gia' presente: imposto la tabella solo se la nota e' vuota
                        If Testo(oEsist, nColNote).Length = 0 Then
                            oEsist.Cells(nColNote).Value = kv.Value
                        End If
                        Continue For
                    End If
                    ' New rows take tb_codiva27 as the suggested new code, blank when not set, and
                    ' the first table found as note; e.g. code 22 first found in movord with
                    ' tb_codiva27 0 becomes old 22, new blank, note movord.
                    AggiungiRiga(kv.Key, dicCiva(kv.Key).nCodice27, kv.Value)
                    nAggiunte += 1
                Next
            Finally
                bCaricamento = False
            End Try
            ' The extended grid is saved once, then focus returns to the insertion row.
            SalvaXml()
            PosizionaSuNuovaRiga()

            oLog.Scrivi("Righe aggiunte in griglia: " & nAggiunte & " (codici usati trovati: " & dicCodUsati.Count & ")")
            ImpostaStato("Lettura completata: " & dicCodUsati.Count & " codici usati, " &
                         nAggiunte & " aggiunti alla griglia. Log: " & oLog.strPath)
            ' The log is opened for review after each successful scan.
            ApriFileLog()
        Catch ex As Exception
            ' Exceptions thrown inside the worker surface here through the Await.
            oLog.Scrivi("ERRORE: " & ex.ToString())
            ImpostaStato("Errore durante la lettura: " & ex.Message, True)
        Finally
            pnlTop.Enabled = True
            pnlGrid.Enabled = True
            pnlBottom.Enabled = True
            dgvIva.Enabled = True
        End Try
    End Sub

    ' ============================================================
    '                  AGGIORNAMENTO DATABASE
    ' ============================================================

    ' Aggiorna il database dell'azienda selezionata:
    ' - prima dell'update viene effettuato il controllo della
    '   mappatura (compatibilita' tra vecchio e nuovo codice IVA)
    ' - si chiede conferma dell'avvenuto backup, altrimenti si blocca
    ' - aggiorna tabciva.tb_codiva27 ed anche il codice iva vecchio->codice iva nuovo su tutte le tabelle
    ' - Operazione atomica: se uno step fallisce rollback totale.
    '   di basilare importanza e' quindi il processo di backup
    Public Sub btnAggiorna_Click(sender As Object, e As EventArgs)
        ' EndEdit commits a pending edit so the checks below see it.
        dgvIva.EndEdit()
        If strDbCorrente.Length = 0 Then Return
        ' L'aggiornamento e' consentito dal 01/01/2027, salvo presenza del
        ' file text.txt o test.txt accanto all'eseguibile.
        If Not (System.IO.File.Exists(System.IO.Path.Combine(Application.StartupPath, "text.txt")) OrElse _
                System.IO.File.Exists(System.IO.Path.Combine(Application.StartupPath, "test.txt"))) AndAlso _
           Date.Today < New Date(2027, 1, 1) Then
            ' Shown when neither text.txt nor test.txt exists next to the executable and the PC
            ' date is earlier than the date in the condition.
            MessageBox.Show("L'aggiornamento è consentito solo con data del PC uguale o successiva al 01/01/2027." & vbCrLf &
                            "Data attuale: " & Date.Today.ToString("dd/MM/yyyy"),
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Se non e' mappato niente non faccio assolutamente nulla
        If NumRigheGriglia() = 0 Then
            MessageBox.Show("La mappatura dei codici IVA è vuota.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Controllo della validità della mappatura
        Dim lstMap As List(Of KeyValuePair(Of Integer, Integer)) = Nothing
        ' ControllaMappatura rereads tabciva, revalidates every row and fills lstMap with one
        ' old/new pair per row; any anomaly stops here with nothing written.
        If Not ControllaMappatura(lstMap) Then Return

        ' Backup check
        If MessageBox.Show("ATTENZIONE: prima di procedere eseguire un BACKUP del database dell'azienda " &
                           strDbCorrente & "." & vbCrLf & vbCrLf &
                           "L'operazione aggiorna tabciva.tb_codiva27 e sostituisce i vecchi codici IVA " &
                           "con i nuovi in tutte le tabelle individuate (" & lstMap.Count & " codici)." &
                           vbCrLf & vbCrLf &
                           "Il backup e' stato eseguito? Procedere con l'aggiornamento?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.Yes Then
            ' Any answer other than Yes, including the default No selected with Button2, ends
            ' here.
            Return
        End If

        Me.Cursor = Cursors.WaitCursor
        Try
            Using oCn As New SqlConnection(strConnAzienda)
                oCn.Open()
                ' One transaction covers tabciva, every table update and AggiornaAltreTabelle; the
                ' first failing command rolls everything back and the exception reaches the outer
                ' Catch.
                Dim oTx As SqlTransaction = oCn.BeginTransaction()
                Try
                    oLog.Scrivi("===== Aggiornamento tabciva.tb_codiva27 - azienda " & strDbCorrente & " =====")

                    ' Aggiornamento tabciva (colonna tb_codiva27 con il nuovo codice)
                    For Each oCoppia As KeyValuePair(Of Integer, Integer) In lstMap
                        ' Every pair is written to tabciva, including pairs whose old and new
                        ' codes are equal; a zero row count is logged as a warning rather than
                        ' raised as an error.
                        Using oCmd As New SqlCommand("UPDATE tabciva SET tb_codiva27 = @nuovo WHERE tb_codciva = @vecchio", oCn, oTx)
                            oCmd.Parameters.AddWithValue("@nuovo", oCoppia.Value)
                            oCmd.Parameters.AddWithValue("@vecchio", oCoppia.Key)
                            oLog.Scrivi("Query: UPDATE tabciva SET tb_codiva27 = " & oCoppia.Value & " WHERE tb_codciva = " & oCoppia.Key)
                            Dim nRigheCiva As Integer = oCmd.ExecuteNonQuery()
                            oLog.Scrivi("tabciva: " & oCoppia.Key & " -> " & oCoppia.Value &
                                        "  (righe aggiornate: " & nRigheCiva & ")" &
                                        If(nRigheCiva = 0, "  ATTENZIONE: codice non presente nel db azienda", ""))
                        End Using
                    Next

                    ' Aggiornamento delle tabelle fiscali individuate dalla scansione
                    AggiornaCodiciInTabelle(oCn, oTx, lstMap)

                    ' Aggiornamento delle tabelle a struttura particolare (es. testff)
                    AggiornaAltreTabelle(oCn, oTx)

                    ' Commit happens only after every step above succeeded.
                    oTx.Commit()
                    oLog.Scrivi("===== Aggiornamento completato =====")
                Catch
                    ' Rollback then rethrow, so the outer Catch logs the full exception and tells
                    ' the user no change was applied.
                    oTx.Rollback()
                    Throw
                End Try
            End Using
            ImpostaStato("Aggiornamento completato sul database " & strDbCorrente & ".")
            ApriFileLog()
            MessageBox.Show("Aggiornamento completato.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            oLog.Scrivi("ERRORE aggiornamento (rollback eseguito): " & ex.ToString())
            ImpostaStato("Errore durante l'aggiornamento: " & ex.Message, True)
            MessageBox.Show("Errore durante l'aggiornamento (nessuna modifica applicata):" & vbCrLf & ex.Message,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ' ============================================================
    ' CONTROLLO DELLA MAPPATURA
    ' Verifica ogni riga della griglia (codici validi e compatibili,
    ' codice IVA nuovo compilato) e costruisce la lista delle coppie
    ' codice vecchio/codice nuovo.
    ' Le anomalie vengono segnalate nel log e l'aggiornamento non viene
    ' eseguito. Ritorna True se la mappatura e' valida.
    ' ============================================================
    Public Function ControllaMappatura(ByRef lstMap As List(Of KeyValuePair(Of Integer, Integer))) As Boolean
        ' lstMap is always replaced with a new list; when False is returned it may hold only some
        ' pairs and the caller does not use it.
        lstMap = New List(Of KeyValuePair(Of Integer, Integer))
        Dim lstErr As New List(Of String)
        Dim oCellErr As DataGridViewCell = Nothing

        ' Rilettura delle caratteristiche dei codici IVA (ultime versioni)
        Try
            ' tabciva is reread so the compatibility check uses current database values, not those
            ' loaded when the company was opened.
            CaricaTabCiva()
        Catch ex As Exception
            MessageBox.Show("Impossibile rileggere tabciva dal database dell'azienda " & strDbCorrente & ":" & vbCrLf & ex.Message,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        For Each oRow As DataGridViewRow In dgvIva.Rows
            If oRow.IsNewRow Then Continue For
            ' Descriptions are refreshed from the reread data before each row is validated.
            AggiornaDescrizioni(oRow)
            Dim strErr As String = ""
            ' nColErr selects the cell to focus: nColOld for old-code problems, nColNew when the
            ' message concerns the new code or the new code is missing.
            Dim nColErr As Integer = nColOld
            If Not ValidaRiga(oRow, strErr) Then
                ' Anomalia sul codice nuovo: la cella da correggere e' quella del codice nuovo
                If strErr.StartsWith("Cod. IVA nuovo", StringComparison.OrdinalIgnoreCase) Then nColErr = nColNew
            ElseIf Testo(oRow, nColNew).Length = 0 Then
                ' Codice IVA vecchio senza mappatura: non aggiornabile
                strErr = "Cod. IVA vecchio " & Testo(oRow, nColOld) & " senza mappatura: codice IVA nuovo non compilato."
                nColErr = nColNew
            End If
            ' A faulty row gets its error icon; only the first faulty cell is remembered for
            ' focusing.
            If strErr.Length > 0 Then
                oRow.ErrorText = strErr
                lstErr.Add("Riga " & (oRow.Index + 1) & ": " & strErr)
                If oCellErr Is Nothing Then oCellErr = oRow.Cells(nColErr)
            Else
                oRow.ErrorText = ""
                ' Riga valida: aggiungo la coppia alla mappatura
                lstMap.Add(New KeyValuePair(Of Integer, Integer)(Integer.Parse(Testo(oRow, nColOld)), Integer.Parse(Testo(oRow, nColNew))))
            End If
        Next

        ' With no anomalies every non-insertion row has produced a pair in lstMap.
        If lstErr.Count = 0 Then
            oLog.Scrivi("Controllo mappatura superato: " & lstMap.Count & " codici IVA mappati correttamente.")
            Return True
        End If

        ' La mappatura presenta delle anomalie, mi posiziono sulla prima cella errata
        ' e salvo tutto l'elenco delle anomalie sul log che così può essere rivisto.
        oLog.Scrivi("===== Controllo mappatura NON superato - azienda " & strDbCorrente &
                    " (" & lstErr.Count & " anomalie) =====")
        For Each strErr As String In lstErr
            oLog.Scrivi(strErr)
        Next
        Dim oMsg As New System.Text.StringBuilder
        oMsg.AppendLine("Mappatura codici IVA non valida: " & lstErr.Count & " anomalie. Aggiornamento NON eseguito.")
        oMsg.AppendLine()
        ' The message box lists at most 15 anomalies: e.g. with 20 it shows 15 lines and a note of
        ' 5 more, while the log holds all 20.
        For Each strErr As String In lstErr.Take(15)
            oMsg.AppendLine(strErr)
        Next
        If lstErr.Count > 15 Then
            oMsg.AppendLine("... altre " & (lstErr.Count - 15) & " anomalie (vedi log " &
                            System.IO.Path.GetFileName(oLog.strPath) & ").")
        End If
        ' Durante lo spostamento sulla cella errata bAnnullaInCorso
        ' sopprime le validazioni della griglia
        If oCellErr IsNot Nothing Then
            ' Moving CurrentCell away from an invalid row would raise RowValidating; the flag
            ' suppresses it so focus can reach the first faulty cell.
            bAnnullaInCorso = True
            Try
                Try
                    dgvIva.CurrentCell = oCellErr
                Catch
                End Try
            Finally
                bAnnullaInCorso = False
            End Try
        End If
        ImpostaStato("Controllo mappatura non superato: " & lstErr.Count & " anomalie (dettaglio nel log).", True)
        MessageBox.Show(oMsg.ToString(),
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
    End Function

    ' Aggiunge la colonna tb_codiva27 alla tabella tabciva se non presente,
    ' rispecchiando il tipo e la dimensione della colonna tb_codciva.
    ' La colonna viene creata NOT NULL con valore di default 0.
    Public Sub AssicuraColonnaCodIva27(oCn As SqlConnection, oTx As SqlTransaction)
        ' Returns at once when the column already exists, so the method can run on every company
        ' load.
        Using oCmd As New SqlCommand("SELECT COL_LENGTH('tabciva', 'tb_codiva27')", oCn, oTx)
            If Not IsDBNull(oCmd.ExecuteScalar()) Then Return
        End Using
        ' Estrae tipo e dimensione della colonna tb_codciva
        Dim strTipo As String = ""
        Dim strSchema As String = "dbo"
        ' Reads the type of tb_codciva in the schema that owns tabciva, so the new column gets the
        ' same type.
        Using oCmd As New SqlCommand("SELECT c.DATA_TYPE, c.CHARACTER_MAXIMUM_LENGTH, " &
                                     "c.NUMERIC_PRECISION, c.NUMERIC_SCALE, " &
                                     "OBJECT_SCHEMA_NAME(OBJECT_ID('tabciva')) " &
                                     "FROM INFORMATION_SCHEMA.COLUMNS c " &
                                     "WHERE c.TABLE_NAME = 'tabciva' AND c.COLUMN_NAME = 'tb_codciva' " &
                                     "AND c.TABLE_SCHEMA = OBJECT_SCHEMA_NAME(OBJECT_ID('tabciva'))", oCn, oTx)
            Using oRdr As SqlDataReader = oCmd.ExecuteReader()
                ' A missing tb_codciva raises an exception, which makes the caller roll back and
                ' report the company as unusable.
                If Not oRdr.Read() Then
                    Throw New InvalidOperationException("Colonna tabciva.tb_codciva non trovata.")
                End If
                strTipo = Convert.ToString(oRdr(0))
                strSchema = Convert.ToString(oRdr(4))
                ' Length or precision is appended only for types that need it: e.g. varchar with
                ' length 4 gives varchar(4), length -1 gives varchar(max), decimal 4,0 gives
                ' decimal(4,0), while int stays bare.
                Select Case strTipo.ToLower()
                    Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                        Dim nLen As Integer = Convert.ToInt32(oRdr(1))
                        strTipo &= "(" & If(nLen = -1, "max", nLen.ToString()) & ")"
                    Case "decimal", "numeric"
                        strTipo &= "(" & Convert.ToInt32(oRdr(2)) & "," & Convert.ToInt32(oRdr(3)) & ")"
                End Select
            End Using
        End Using
        ' NOT NULL with DEFAULT 0 fills existing rows with 0, which CaricaTabCiva reads as not
        ' mapped.
        Dim strSql As String = "ALTER TABLE [" & strSchema & "].[tabciva] ADD [tb_codiva27] " & strTipo & " NOT NULL" &
                               " CONSTRAINT [DF_tabciva_tb_codiva27] DEFAULT 0"
        Using oCmd As New SqlCommand(strSql, oCn, oTx)
            oCmd.ExecuteNonQuery()
        End Using
        oLog.Scrivi("Creata colonna: " & strSql)
        ' Stores the column description as the MS_Description extended property, with description
        ' text and schema passed as parameters.
        Using oCmd As New SqlCommand("EXEC sp_addextendedproperty @name = N'MS_Description', @value = @desc, " &
                                     "@level0type = N'SCHEMA', @level0name = @schema, @level1type = N'TABLE', " &
                                     "@level1name = N'tabciva', @level2type = N'COLUMN', " &
                                     "@level2name = N'tb_codiva27'", oCn, oTx)
            oCmd.Parameters.AddWithValue("@desc", "nuovo codiva IVA DL 10/2026")
            oCmd.Parameters.AddWithValue("@schema", strSchema)
            oCmd.ExecuteNonQuery()
        End Using
        oLog.Scrivi("Descrizione colonna tb_codiva27 impostata.")
    End Sub

    ' ============================================================
    '          UPDATE DELLE TABELLE FISCALI INDIVIDUATE
    ' ============================================================

    ' Restituisce l'elenco (tabella, campo) dei campi con codice IVA
    ' individuati tramite strQueryCampi e arrCampiExtra
    Public Function CaricaElencoCampi() As List(Of KeyValuePair(Of String, String))
        Dim lstCampi As New List(Of KeyValuePair(Of String, String))
        Dim dtCampi As New DataTable

        ' caricamento della tabella campi dal db cfg, filtrata
        ' con la query strQueryCampi
        oLog.Scrivi("Query campi: " & strQueryCampi)
        ' Candidate fields come from the cfg database's Campi table filtered by strQueryCampi, on
        ' a connection of their own, separate from any company transaction.
        Using oCn As New SqlConnection(strConnCfg)
            oCn.Open()
            Using oAda As New SqlDataAdapter(strQueryCampi, oCn)
                oAda.Fill(dtCampi)
            End Using
        End Using

        Dim nScartatiTabciva As Integer = 0
        For Each oRw As DataRow In dtCampi.Rows
            Dim strTabella As String = Convert.ToString(oRw("cb_nomtab")).Trim()
            Dim strCampoOrig As String = Convert.ToString(oRw("cb_nomcampo")).Trim()
            ' cb_nomcampo may carry a table prefix; only the part after the last dot is kept, e.g.
            ' movord.mo_codiva gives mo_codiva, and a name without a dot stays whole.
            Dim strCampo As String = strCampoOrig.Substring(strCampoOrig.LastIndexOf("."c) + 1)

            ' tabciva non si tocca: il dizionario tb_codciva -> tb_codiva27
            ' va usato soltanto per trascodificare i valori delle altre tabelle
            If String.Equals(strTabella, "tabciva", StringComparison.OrdinalIgnoreCase) Then
                oLog.Scrivi("Scartato campo di tabciva: " & strCampoOrig)
                nScartatiTabciva += 1
                Continue For
            End If

            ' Esclusione dei campi elencati in arrCampiNoUpdate
            If CampoEscluso(strTabella, strCampo) Then Continue For
            ' Non raccolgo coppie tabella/campo duplicate
            If Not CampoPresente(lstCampi, strTabella, strCampo) Then lstCampi.Add(New KeyValuePair(Of String, String)(strTabella, strCampo))
        Next
        ' Pairs already collected are skipped case-insensitively, so a field listed twice is
        ' scanned and updated once.
        oLog.Scrivi("Campi da tabella campi: " & lstCampi.Count & " (scartati riferiti a tabciva: " & nScartatiTabciva & ")")
        ' Campi aggiuntivi non coperti dalla query su Campi
        For Each strCampoExt As String In arrCampiExtra
            ' Each extra entry must be exactly table.field; it is added unless excluded by
            ' arrCampiNoUpdate or already present, e.g. tabpeve.tb_ivacdp adds the pair tabpeve,
            ' tb_ivacdp.
            Dim arrParti() As String = strCampoExt.Split("."c)
            If arrParti.Length = 2 AndAlso Not CampoEscluso(arrParti(0), arrParti(1)) _
                    AndAlso Not CampoPresente(lstCampi, arrParti(0), arrParti(1)) Then lstCampi.Add(New KeyValuePair(Of String, String)(arrParti(0), arrParti(1)))
        Next
        oLog.Scrivi("Campi da analizzare: " & lstCampi.Count)
        Return lstCampi
    End Function

    ' Verifica se il campo e' elencato in arrCampiNoUpdate
    Public Function CampoEscluso(strTab As String, strCampo As String) As Boolean
        ' Case-insensitive match on table.field, e.g. MOVMAG.MM_ACCODIVA is excluded just like
        ' movmag.mm_accodiva.
        Return arrCampiNoUpdate.Contains(strTab & "." & strCampo, StringComparer.OrdinalIgnoreCase)
    End Function

    ' Verifica se la coppia tabella/campo e' gia' presente nell'elenco
    Public Function CampoPresente(lstCampi As List(Of KeyValuePair(Of String, String)), strTab As String, strCampo As String) As Boolean
        ' Linear search, case-insensitive on both table and field.
        Return lstCampi.Any(Function(k) String.Equals(k.Key, strTab, StringComparison.OrdinalIgnoreCase) AndAlso _
                String.Equals(k.Value, strCampo, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Sostituisce i codici IVA vecchi con i nuovi in tutte le colonne fiscali
    ' individuate. Un solo UPDATE per colonna con CASE sostituisce tutte le
    ' coppie vecchio/nuovo, nella connessione e transazione ricevute.
    Public Sub AggiornaCodiciInTabelle(oCn As SqlConnection, oTx As SqlTransaction, lstMap As List(Of KeyValuePair(Of Integer, Integer)))
        ' Pairs with old code 0 and pairs mapping a code to itself are dropped, e.g. 5 to 25 and 7
        ' to 7 leave only 5 to 25.
        Dim lstDaSostituire As List(Of KeyValuePair(Of Integer, Integer)) =
            lstMap.Where(Function(k) k.Key <> 0 AndAlso k.Key <> k.Value).ToList()
        oLog.Scrivi("--- Sostituzione codici IVA nelle tabelle (" & lstDaSostituire.Count & " codici da sostituire) ---")
        If lstDaSostituire.Count = 0 Then Return
        ' All pairs go into one CASE so each row is translated from its original value in a single
        ' statement; separate updates per pair would let a chain such as 5 to 25 then 25 to 30
        ' rewrite rows already changed.
        Dim oWhen As New System.Text.StringBuilder
        For Each kv As KeyValuePair(Of Integer, Integer) In lstDaSostituire
            oWhen.Append(" WHEN " & kv.Key.ToString() & " THEN " & kv.Value.ToString())
        Next
        ' The IN list limits the update to rows holding one of the old codes, e.g. IN (5,12).
        Dim strIn As String = String.Join(",", lstDaSostituire.Select(Function(k) k.Key.ToString()))

        Dim nRigheTot As Integer = 0
        ' elenco dei campi delle tabelle fiscali
        For Each oCp As KeyValuePair(Of String, String) In CaricaElencoCampi()
            ' Le tabelle in arrTabNoUpdate sono escluse dall'update
            If arrTabNoUpdate.Contains(oCp.Key, StringComparer.OrdinalIgnoreCase) Then
                oLog.Scrivi("Tabella esclusa (gestione particolare): " & oCp.Key & "." & oCp.Value)
                Continue For
            End If
            ' Verifico la presenza di tabella e colonna nel db azienda
            Using oCmd As New SqlCommand("SELECT COL_LENGTH(@t, @c)", oCn, oTx)
                ' The existence check uses the same connection and transaction, as SqlCommand
                ' requires while a transaction is open on the connection.
                oCmd.Parameters.AddWithValue("@t", oCp.Key)
                oCmd.Parameters.AddWithValue("@c", oCp.Value)
                If IsDBNull(oCmd.ExecuteScalar()) Then
                    oLog.Scrivi("Saltato (tabella o campo non presente nel db azienda): " & oCp.Key & "." & oCp.Value)
                    Continue For
                End If
            End Using
            ' Nome tabella e campo qualificati
            Dim strTab As String = "[" & oCp.Key.Replace("]", "]]") & "]"
            Dim strCol As String = "[" & oCp.Value.Replace("]", "]]") & "]"
            ' tento il prelevamento della condizione aggiuntiva
            Dim strExtraCond As String = ""
            Dim strCond As String = Nothing
            ' Extra conditions are matched by table name ignoring case, and appended with AND
            ' inside parentheses.
            If dicTabCondizioni.TryGetValue(oCp.Key, strCond) AndAlso Not String.IsNullOrEmpty(strCond) Then
                strExtraCond = " AND (" & strCond & ")"
            End If
            ' tento il prelevamento della FROM aggiuntiva
            Dim strExtraFrom As String = ""
            Dim strFrom As String = Nothing
            ' An extra FROM turns the statement into UPDATE with joins, so conditions can refer to
            ' joined tables, e.g. testmag columns for movmag.
            If dicTabFrom.TryGetValue(oCp.Key, strFrom) AndAlso Not String.IsNullOrEmpty(strFrom) Then
                strExtraFrom = " " & strFrom
            End If
            Dim strCampoFull As String = strTab & "." & strCol
            ' E.g. movord, mo_codiva, pair 5 to 25: UPDATE [movord] SET [movord].[mo_codiva] =
            ' CASE [movord].[mo_codiva] WHEN 5 THEN 25 ELSE [movord].[mo_codiva] END WHERE
            ' [movord].[mo_codiva] IN (5) AND (mo_flevas = 'C').
            Dim strSql As String = "UPDATE " & strTab & " SET " & strCampoFull & " =" & _
                                   " CASE " & strCampoFull & oWhen.ToString() & " ELSE " & strCampoFull & " END" & strExtraFrom & _
                                   " WHERE " & strCampoFull & " IN (" & strIn & ")" & strExtraCond
            Using oCmd As New SqlCommand(strSql, oCn, oTx)
                ' One-hour timeout per statement, for large tables.
                oCmd.CommandTimeout = 3600
                oLog.Scrivi("Query: " & strSql)
                Dim nRighe As Integer = oCmd.ExecuteNonQuery()
                nRigheTot += nRighe
                ' Substring(4) drops the leading AND from the condition shown in the log.
                oLog.Scrivi(oCp.Key & "." & oCp.Value & ": righe aggiornate " & nRighe &
                            If(strExtraCond.Length > 0, "  (condizione:" & strExtraCond.Substring(4) & ")", ""))
            End Using
        Next
        oLog.Scrivi("--- Totale righe aggiornate nelle tabelle: " & nRigheTot & " ---")
    End Sub

    ' ============================================================
    ' ALTRE TABELLE A STRUTTURA PARTICOLARE (es. testff)
    ' Attualmente non viene eseguita alcuna operazione.
    ' ============================================================
    Public Sub AggiornaAltreTabelle(oCn As SqlConnection, oTx As SqlTransaction)
    End Sub

End Class
