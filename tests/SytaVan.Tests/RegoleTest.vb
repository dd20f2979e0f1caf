' Le regole su cui poggiano i lavori: CfgHelper, ValidaRiga/CodiceValido, CaricaElencoCampi.
Public Class RegoleTest

    ''' <summary>
    ''' Plain-text connection strings are expected to be recognised from either keyword style, while
    ''' the encoded profile file read with the default encoding is not.
    ''' </summary>
    <Fact>
    Public Sub CfgHelper_RiconosceIlTestoInChiaroETogliUnSoloCrLf()
        Dim oCfg As New CfgHelper
        Assert.True(oCfg.EConnStringInChiaro("data source=srv;Initial Catalog=db"))
        Assert.True(oCfg.EConnStringInChiaro("Server=srv;Database=db"))
        Assert.False(oCfg.EConnStringInChiaro(IO.File.ReadAllText(IO.Path.Combine(Radice, "stubs", "profili", "SytaVan_codificato.cfg"), Text.Encoding.Default)))
        ' Two trailing CrLf pairs become one, so only a single CrLf is stripped; a lone Lf is left
        ' untouched.
        Assert.Equal("a" & vbCrLf, oCfg.TogliCrLfFinale("a" & vbCrLf & vbCrLf))
        Assert.Equal("a" & vbLf, oCfg.TogliCrLfFinale("a" & vbLf))
    End Sub

    <Fact>
    Public Sub CfgHelper_LeggeLaPrimaRigaEIlFileVuoto()
        Dim strFile = IO.Path.GetTempFileName()
        Try
            ' An empty file must yield an empty string rather than fail.
            IO.File.WriteAllText(strFile, "")
            Assert.Equal("", New CfgHelper().LeggiStringaConnessione(strFile))
            ' Only the first line counts: its surrounding spaces are trimmed and the second line
            ' is ignored.
            IO.File.WriteAllText(strFile, " Server=srv;Database=db " & vbCrLf & "Server=altro" & vbCrLf)
            Assert.Equal("Server=srv;Database=db", New CfgHelper().LeggiStringaConnessione(strFile))
        Finally
            ' Runs even when an assertion fails, so the temp file is always removed.
            IO.File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub PulisciConnString_TogliIlProviderEIPuntiEVirgolaEsterni()
        Assert.Equal("Data Source=x", CfgHelper.PulisciConnString("Provider=SQLOLEDB.1;Data Source=x;"))
        ' The provider segment matches regardless of case and spaces; its neighbouring semicolons
        ' stay inside, giving ";;", and only the outer ones are trimmed.
        Assert.Equal("A=1;;B=2", CfgHelper.PulisciConnString("A=1; provider = P;B=2"))
    End Sub

    <Fact>
    Public Sub ValidaRiga_OgniRegolaConIlSuoMessaggio()
        Using f As New frmMain(Conn("sytacfg"), "SytaVan")
            f.strConnAzienda = Conn("ditta2")
            f.CaricaTabCiva()
            ' This "22" row stays in the grid so the duplicate check further down has something to
            ' find.
            f.dgvIva.Rows.Add("22", "", "", "", "")
            ' Old code goes in the first column and new code in the third; strErr starts as "?" so
            ' an empty result proves ValidaRiga overwrote it.
            Dim Errore = Function(strOld As String, strNew As String) As String
                             Dim n As Integer = f.dgvIva.Rows.Add(strOld, "", strNew, "", "")
                             Dim strErr As String = "?"
                             f.ValidaRiga(f.dgvIva.Rows(n), strErr)
                             ' Removing the row keeps each case from being seen as a duplicate by
                             ' later cases.
                             f.dgvIva.Rows.RemoveAt(n)
                             Return strErr
                         End Function
            Assert.Equal("Cod. IVA vecchio obbligatorio.", Errore("", "122"))
            Assert.Equal("Cod. IVA vecchio: inserire un numero da 0 a 9999.", Errore("-1", ""))
            Assert.Equal("Cod. IVA vecchio: inserire un numero da 0 a 9999.", Errore("10000", ""))
            Assert.Equal("Cod. IVA vecchio 555 non presente in tabciva.", Errore("555", ""))
            Assert.Equal("Cod. IVA vecchio 22 già presente in griglia.", Errore("22", "122"))
            Assert.Equal("Cod. IVA nuovo 1234 non presente in tabciva.", Errore("10", "1234"))
            Assert.Equal("Cod. IVA nuovo 41 non compatibile con il vecchio 4: differisce per tipo IVA (tb_tipiva), natura IVA (tb_natura), aliquota IVA (tb_aliq).", Errore("4", "41"))
            Assert.Equal("", Errore("0", ""))
            Assert.Equal("", Errore("10", "110"))
        End Using
    End Sub

    <Fact>
    Public Sub CaricaElencoCampi_SenzaDoppioniNeCampiEsclusiConGliExtra()
        Using f As New frmMain(Conn("sytacfg"), "SytaVan")
            f.oLog = New Logger(IO.Path.GetTempFileName())
            ' Assert.Equal compares the sequences in order, so both the order and the absence of
            ' duplicates are checked.
            Assert.Equal({"movord.mo_codiva", "movmag.mm_codiva", "testmag.tm_codiva", "anagra.an_codiva", "anagra.an_codese",
                          "testff.tf_codiva", "impreven.ipr_codese", "abbonam.ab_codiva", "tabpeac.tb_codivarigastornoom",
                          "tabpeve.tb_codivarigastornoom", "Imprevmov.ivm_codiva", "tabpeve.tb_ivacdp"},
                         f.CaricaElencoCampi().Select(Function(k) k.Key & "." & k.Value))
        End Using
    End Sub
End Class
