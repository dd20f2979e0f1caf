' Un test per ogni lavoro di shared/JOBS.md, attraverso il codice del programma come lo unisce
' il programma stesso, sullo stand-in di SQL Server (stubs/) con i dati di prova.
Public Class LavoriTest

    <Fact>
    Public Sub SceltaProfilo_UnoDirettoPiuDalDialogoNessunoAnnullato()
        Pulisci()
        Dim strA = IO.Path.Combine(Application.StartupPath, "a.cfg")
        Dim strB = IO.Path.Combine(Application.StartupPath, "B.cfg")
        Dim strScelto As String = Nothing
        ' The files are written in Application.StartupPath, the folder SceltaFileCfg is expected
        ' to scan. With B.cfg alone the result must come back without ConDialoghi, so no dialog
        ' may open.
        Try
            IO.File.WriteAllText(strB, "")
            Assert.Equal(strB, Program.SceltaFileCfg())
            IO.File.WriteAllText(strA, "")
            ' With two profiles a frmScegliCfg dialog is expected. Its OK button is pressed from
            ' the timer, and a.cfg, written second, must be the one chosen.
            ConDialoghi(Sub(d) CType(d, frmScegliCfg).btnOk.PerformClick(), Sub() strScelto = Program.SceltaFileCfg())
            Assert.Equal(strA, strScelto)
        Finally
            IO.File.Delete(strA)
            IO.File.Delete(strB)
        End Try
        ' After Finally deletes both files, any dialog that opens is cancelled, and SceltaFileCfg
        ' must then return an empty string rather than Nothing.
        ConDialoghi(Sub(d) d.DialogResult = DialogResult.Cancel, Sub() strScelto = Program.SceltaFileCfg())
        Assert.Equal("", strScelto)
    End Sub

    <Fact>
    Public Sub ControlloConnessione_ProfiloInChiaroECodificato()
        ' Both stored profiles, plain and encoded, must yield a connection string that opens the
        ' sytacfg database once passed through PulisciConnString.
        For Each strProfilo In {"SytaVan.cfg", "SytaVan_codificato.cfg"}
            Dim strConn = New CfgHelper().LeggiStringaConnessione(IO.Path.Combine(Radice, "stubs", "profili", strProfilo))
            Using oCn As New SqlConnection(CfgHelper.PulisciConnString(strConn))
                oCn.Open()
                Assert.Equal("sytacfg", oCn.Database)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub FinestraPrincipale_ElencaLeAziendeECaricaLaPrima()
        Pulisci()
        Using f = ApriMain()
            ' ApriMain is expected to fill cmbAzienda with DataRowView items read from column
            ' azcodaz and to select the first company on opening.
            Assert.Equal({"DITTA1", "DITTA2", "DITTA3"}, f.cmbAzienda.Items.Cast(Of DataRowView)().Select(Function(r) CStr(r("azcodaz"))))
            Assert.Equal("DITTA1", f.strDbCorrente)
            Assert.True(f.btnLeggi.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub CaricaAzienda_AggiungeTbCodiva27ERicaricaLaMappatura()
        ' Ricarica restores the seed data so tb_codiva27 is added to a known database. The XML is
        ' written before the form opens so that its mapping is the one loaded.
        Ricarica()
        IO.File.WriteAllText(IO.Path.Combine(Application.StartupPath, "Tabciva_DITTA1.xml"),
                             "<Tabciva db=""DITTA1""><Riga CodIvaVecchio=""22"" CodIvaNuovo=""122"" Note=""movord"" /></Tabciva>")
        Using f = ApriMain()
            ' The new column is expected to be NOT NULL with default 0 and a column comment;
            ' Valori joins the three values with "-".
            Assert.Equal("NO-0-nuovo codiva IVA DL 10/2026", Valori("ditta1",
                "SELECT is_nullable, column_default, col_description('dbo.tabciva'::regclass, ordinal_position) FROM information_schema.columns " &
                "WHERE table_name = 'tabciva' AND column_name = 'tb_codiva27'"))
            Assert.Equal("0,0", Valori("ditta1", "SELECT tb_codiva27 FROM tabciva WHERE tb_codciva IN (4, 22)"))
            ' dicCiva is expected to hold 12 entries for the seeded ditta1.
            Assert.Equal(12, f.dicCiva.Count)
            ' Row 0 comes from the XML written above, as old code, its description, new code, its
            ' description and note, in the grid's column order.
            Assert.Equal("22|IVA 22%|122|IVA 22% DL 10/2026|movord", String.Join("|", f.dgvIva.Rows(0).Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value)))
            Assert.True(f.dgvIva.Rows(0).Cells(frmMain.nColOld).ReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub CambioAzienda_SalvaPrimaLaMappaturaCorrente()
        Pulisci()
        Using f = ApriMain()
            f.AggiungiRiga(22, 122, "movord")
            f.cmbAzienda.SelectedIndex = 1
            ' Switching to the second company must write DITTA1's file with the row just added
            ' before strDbCorrente moves to DITTA2.
            Assert.Equal("22>122", RigheXml("DITTA1"))
            Assert.Equal("DITTA2", f.strDbCorrente)
            ' DITTA3 non ha stringa di connessione: avvisa e non carica nulla
            ConDialoghi(Sub(d) d.DialogResult = DialogResult.OK, Sub() f.cmbAzienda.SelectedIndex = 2)
            ' DITTA2's file exists but holds no Riga, because its grid was empty when the switch
            ' left it; with DITTA3 failing, strDbCorrente is cleared.
            Assert.Equal("", RigheXml("DITTA2"))
            Assert.Equal("", f.strDbCorrente)
        End Using
    End Sub

    <Fact>
    Public Sub Griglia_RifiutaLaRigaNonValidaESalvaQuellaBuona()
        Pulisci()
        Using f = ApriMain()
            Dim n As Integer = f.dgvIva.Rows.Add("22", "", "222", "", "")
            Dim e As New DataGridViewCellCancelEventArgs(0, n)
            ' The handlers are called directly with hand-made event args, so validation runs at
            ' once. 222 differs from 22 in tb_inded and must be rejected with exactly this
            ' message.
            f.dgvIva_RowValidating(f.dgvIva, e)
            Assert.True(e.Cancel)
            Assert.Equal("Cod. IVA nuovo 222 non compatibile con il vecchio 22: differisce per % indeducibilita' (tb_inded).", f.dgvIva.Rows(n).ErrorText)
            f.dgvIva.Rows(n).Cells(frmMain.nColNew).Value = "122"
            e = New DataGridViewCellCancelEventArgs(0, n)
            f.dgvIva_RowValidating(f.dgvIva, e)
            Assert.False(e.Cancel)
            ' RowValidated is called only after validation passed; it must save the row and make
            ' the old-code cell read-only.
            f.dgvIva_RowValidated(f.dgvIva, New DataGridViewCellEventArgs(0, n))
            Assert.Equal("22>122", RigheXml("DITTA1"))
            Assert.True(f.dgvIva.Rows(n).Cells(frmMain.nColOld).ReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub Ricerca_FiltraPerCodiceEDescrizioneERestituisceIlCodice()
        Pulisci()
        Using f = ApriMain()
            Dim n As Integer = f.dgvIva.Rows.Add("41", "", "", "", "")
            f.dgvIva.CurrentCell = f.dgvIva.Rows(n).Cells(frmMain.nColNew)
            Dim lstVisti As New List(Of String)
            ' Codici reads the Codice column of the dialog's DefaultView, so each call shows the
            ' effect of the filter just typed.
            Dim Codici = Function(c As frmCercaIva) String.Join(",", c.dttElenco.DefaultView.Cast(Of DataRowView)().Select(Function(r) r("Codice")))
            ConDialoghi(Sub(d)
                            Dim c = CType(d, frmCercaIva)
                            c.txtFiltro.Text = "12"
                            lstVisti.Add(Codici(c))
                            c.txtFiltro.Text = "Esente"
                            lstVisti.Add(Codici(c))
                            ' Under filter "Esente" the view is 41,141, so row 1 is 141, which
                            ' must be copied back with its description into the new-code cells.
                            c.dgvElenco.CurrentCell = c.dgvElenco.Rows(1).Cells(0)
                            c.btnOk.PerformClick()
                        End Sub, Sub() f.ApriRicerca())
            Assert.Equal({"122", "41,141"}, lstVisti)
            Assert.Equal("141", f.dgvIva.Rows(n).Cells(frmMain.nColNew).Value)
            Assert.Equal("Esente art. 10 DL 10/2026", f.dgvIva.Rows(n).Cells(frmMain.nColNewDesc).Value)
            ' F5 mentre si scrive il codice: la ricerca parte dal testo digitato
            n = f.dgvIva.Rows.Add("10", "", "", "", "")
            f.dgvIva.Focus()
            f.dgvIva.CurrentCell = f.dgvIva.Rows(n).Cells(frmMain.nColNew)
            f.dgvIva.BeginEdit(True)
            f.dgvIva.EditingControl.Text = "11"
            ConDialoghi(Sub(d)
                            lstVisti.Add(CType(d, frmCercaIva).txtFiltro.Text)
                            CType(d, frmCercaIva).btnOk.PerformClick()
                        End Sub, Sub() f.dgvIva.EditingControl.PreProcessMessage(Message.Create(f.dgvIva.EditingControl.Handle, &H100, New IntPtr(Keys.F5), IntPtr.Zero)))
            Assert.Equal("11", lstVisti.Last())
            Assert.Equal("110", f.dgvIva.Rows(n).Cells(frmMain.nColNew).Value)
        End Using
    End Sub

    <Fact>
    Public Sub Elimina_RisalvaLaMappaturaSenzaLaRiga()
        Pulisci()
        Using f = ApriMain()
            f.AggiungiRiga(4, 104)
            f.AggiungiRiga(22, 122)
            f.dgvIva.CurrentCell = f.dgvIva.Rows(0).Cells(frmMain.nColNew)
            ' The current cell is on row 0 (4>104), so confirming with Yes must drop that row and
            ' leave only 22>122 in the saved file.
            ConDialoghi(Sub(d) d.DialogResult = DialogResult.Yes, Sub() f.btnElimina.PerformClick())
            Assert.Equal("22>122", RigheXml("DITTA1"))
        End Using
    End Sub

    <Fact>
    Public Sub Scansione_TrovaICodiciInUsoEApreIlLog()
        Ricarica()
        Dim oContesto = Threading.SynchronizationContext.Current
        Using f = ApriMain()
            f.cmbAzienda.SelectedIndex = 1
            ' The scan is expected to finish asynchronously, so a
            ' WindowsFormsSynchronizationContext lets its continuations run on this thread while
            ' Attendi pumps messages until pnlTop is enabled again.
            Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            Try
                ConDialoghi(Sub(d) d.DialogResult = DialogResult.OK,
                            Sub()
                                f.btnLeggi.PerformClick()
                                Attendi(Function() f.pnlTop.Enabled)
                            End Sub)
            Finally
                ' The earlier context is restored even if the wait fails, so later code on this
                ' thread is not affected.
                Threading.SynchronizationContext.SetSynchronizationContext(oContesto)
            End Try
            ' 0, 99, 1999, 555 (non in tabciva), mm_accodiva 222, moviva, ttordini e abbonam (assente) restano fuori
            Assert.Equal("4>;10>110;22>122;41>", RigheXml("DITTA2"))
            ' Row 3 is the 41 mapping, which must carry the note of the table where it was found.
            Assert.Equal("impreven", f.dgvIva.Rows(3).Cells(frmMain.nColNote).Value)
            Dim strLog = IO.File.ReadAllText(f.oLog.strPath)
            ' The log must record the one-row result and the BSVEBOLL option that still uses code
            ' 22.
            Assert.Contains("Risultato: 1 righe", strLog)
            Assert.Contains("BSVEBOLL | OPZIONI | CodIvaOmaggi | 22", strLog)
        End Using
    End Sub

    <Fact>
    Public Sub Aggiornamento_ControllaRiscriveLeRigheFiltrateERitornaIndietroSeFallisce()
        Ricarica()
        Using f = ApriMain()
            f.AggiungiRiga(4, 104)
            f.AggiungiRiga(10, 110)
            f.AggiungiRiga(22, 222)
            f.AggiungiRiga(41, 141)
            Dim lstMap As List(Of KeyValuePair(Of Integer, Integer)) = Nothing
            Dim bOk As Boolean = True
            ' 22>222 is incompatible, so ControllaMappatura must fail after a confirmed dialog and
            ' set row 2's error; after the fix to 122 it passes and fills lstMap.
            ConDialoghi(Sub(d) d.DialogResult = DialogResult.OK, Sub() bOk = f.ControllaMappatura(lstMap))
            Assert.False(bOk)
            Assert.StartsWith("Cod. IVA nuovo 222 non compatibile con il vecchio 22", f.dgvIva.Rows(2).ErrorText)
            f.dgvIva.Rows(2).Cells(frmMain.nColNew).Value = "122"
            Assert.True(f.ControllaMappatura(lstMap))

            Dim strPrima As String = Fotografia()
            f.dicTabCondizioni("anagra") = "colonna_assente = 1"
            ' A condition on a missing column makes the anagra update throw inside Aggiorna's
            ' transaction. The unchanged snapshot shows the rollback also undid the tabciva
            ' updates made before it.
            Assert.ThrowsAny(Of SqlException)(Sub() Aggiorna(f, lstMap))
            Assert.Equal(strPrima, Fotografia())

            f.dicTabCondizioni.Remove("anagra")
            Aggiorna(f, lstMap)
            ' Each part between slashes is one query of Fotografia, in its order: tabciva, movord,
            ' testmag, movmag, impreven, anagra, testff.
            Assert.Equal("104,110,122,141 / 122,22,104 / 110,10,10 / 122-222,22-222,22-222 / 141,41 / 122-104,110- / 22", Fotografia())

            ' tabciva che non si riesce a rileggere non svuota la mappatura salvata alla chiusura
            Valori("sytacfg", "ALTER DATABASE ditta1 ALLOW_CONNECTIONS false")
            ' Pools are cleared so no connection already open to ditta1 lets the reread succeed.
            SqlConnection.ClearAllPools()
            Try
                ConDialoghi(Sub(d) d.DialogResult = DialogResult.OK, Sub() f.ControllaMappatura(lstMap))
            Finally
                ' Connections are re-allowed in Finally so a failure here does not leave ditta1
                ' closed for the tests that follow.
                Valori("sytacfg", "ALTER DATABASE ditta1 ALLOW_CONNECTIONS true")
                SqlConnection.ClearAllPools()
            End Try
            f.Close()
            ' The file saved on Close must still hold all four pairs, even though the last reread
            ' of tabciva failed.
            Assert.Equal("4>104;10>110;22>122;41>141", RigheXml("DITTA1"))
        End Using
    End Sub

    ' La transazione di btnAggiorna_Click, chiamata come fa il pulsante dopo il controllo della data
    Private Sub Aggiorna(f As frmMain, lstMap As List(Of KeyValuePair(Of Integer, Integer)))
        Using oCn As New SqlConnection(f.strConnAzienda)
            oCn.Open()
            Dim oTx As SqlTransaction = oCn.BeginTransaction()
            ' All commands share oTx; any exception rolls it back and is rethrown, which is what
            ' lets the test compare snapshots before and after a failure.
            Try
                For Each oCoppia In lstMap
                    ' Each pair sets tb_codiva27 of the old code to the new one; SqlClient sends
                    ' this parameterized command as sp_executesql.
                    Using oCmd As New SqlCommand("UPDATE tabciva SET tb_codiva27 = @nuovo WHERE tb_codciva = @vecchio", oCn, oTx)
                        oCmd.Parameters.AddWithValue("@nuovo", oCoppia.Value)
                        oCmd.Parameters.AddWithValue("@vecchio", oCoppia.Key)
                        oCmd.ExecuteNonQuery()
                    End Using
                Next
                f.AggiornaCodiciInTabelle(oCn, oTx, lstMap)
                f.AggiornaAltreTabelle(oCn, oTx)
                oTx.Commit()
            Catch
                oTx.Rollback()
                Throw
            End Try
        End Using
    End Sub

    ' tabciva, movord (solo 'C'), testmag e movmag (dal 2027 con tipo bolla in tabtpbf), impreven ('E'), anagra, testff
    Private Function Fotografia() As String
        ' Valori joins each query's rows, and the queries are joined by " / " in this fixed order,
        ' so a change in any table alters the string.
        Return String.Join(" / ", {"SELECT tb_codiva27 FROM tabciva WHERE tb_codciva IN (4, 10, 22, 41) ORDER BY tb_codciva",
                                   "SELECT mo_codiva FROM movord ORDER BY mo_riga",
                                   "SELECT tm_codiva FROM testmag ORDER BY tm_numdoc",
                                   "SELECT mm_codiva, mm_accodiva FROM movmag ORDER BY mm_numdoc",
                                   "SELECT ipr_codese FROM impreven ORDER BY ipr_id",
                                   "SELECT an_codiva, an_codese FROM anagra WHERE an_conto <= 2 ORDER BY an_conto",
                                   "SELECT tf_codiva FROM testff"}.Select(Function(s) Valori("ditta1", s)))
    End Function

    <Fact>
    Public Sub Chiusura_SalvaLaMappatura()
        Pulisci()
        ' No Using here: Close itself must save the mapping, and the file is read only after
        ' closing.
        Dim f = ApriMain()
        f.AggiungiRiga(10, 110)
        f.Close()
        Assert.Equal("10>110", RigheXml("DITTA1"))
    End Sub
End Class
