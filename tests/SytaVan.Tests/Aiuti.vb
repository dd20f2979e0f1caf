' Aiuti dei test di SytaVan: connessioni allo stand-in di SQL Server (stubs/servizi.sh, porta
' TDS_PORTA), ricarica dei dati di prova, attesa sul ciclo dei messaggi e risposta ai dialoghi
' modali da un timer, come farebbe l'utente.
Public Module Aiuti
    Public ReadOnly Radice As String = TrovaRadice()

    Public Function Conn(strDb As String) As String
        Return "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("TDS_PORTA"), "14330") &
            ";Initial Catalog=" & strDb & ";User ID=sa;Password=sytavan"
    End Function

    Private Function TrovaRadice() As String
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.Directory.Exists(IO.Path.Combine(strDir, "stubs", "seed"))
            strDir = IO.Path.GetDirectoryName(strDir.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Return strDir
    End Function

    ' Toglie mappature e log lasciati accanto all'exe dai test precedenti
    Public Sub Pulisci()
        For Each strFile In IO.Directory.GetFiles(Application.StartupPath, "Tabciva_*")
            IO.File.Delete(strFile)
        Next
    End Sub

    ' Ricarica i dati di prova (stubs/servizi.sh --reseed); le connessioni del pool sono cadute
    Public Sub Ricarica()
        Using p = Process.Start(New ProcessStartInfo("bash", """" & IO.Path.Combine(Radice, "stubs", "servizi.sh") & """ --reseed") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        SqlConnection.ClearAllPools()
        Pulisci()
    End Sub

    ' Righe del risultato, con le colonne unite da "-" e le righe da ","
    Public Function Valori(strDb As String, strSql As String) As String
        Dim lst As New List(Of String)
        Using oCn As New SqlConnection(Conn(strDb)), oCmd As New SqlCommand(strSql, oCn)
            oCn.Open()
            Using oRdr = oCmd.ExecuteReader()
                While oRdr.Read()
                    lst.Add(String.Join("-", Enumerable.Range(0, oRdr.FieldCount).Select(Function(i) Convert.ToString(oRdr(i)))))
                End While
            End Using
        End Using
        Return String.Join(",", lst)
    End Function

    ' Le righe di Tabciva_<azienda>.xml come "vecchio>nuovo", separate da ";"
    Public Function RigheXml(strAz As String) As String
        Dim oDoc = Xml.Linq.XDocument.Load(IO.Path.Combine(Application.StartupPath, "Tabciva_" & strAz & ".xml"))
        Return String.Join(";", oDoc.Root.Elements("Riga").Select(Function(x) x.Attribute("CodIvaVecchio").Value & ">" & x.Attribute("CodIvaNuovo").Value))
    End Function

    ' La finestra principale come la apre Program.Main, sul profilo di prova
    Public Function ApriMain() As frmMain
        Dim f As New frmMain(Conn("sytacfg"), "SytaVan")
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' Esegue azione; ogni dialogo modale che intanto si apre passa una volta a risposta
    Public Sub ConDialoghi(risposta As Action(Of Form), azione As Action)
        Dim lstVisti As New List(Of Form)
        Using oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso Not lstVisti.Contains(x)).ToList()
                                            lstVisti.Add(f)
                                            risposta(f)
                                        Next
                                    End Sub
            oTimer.Start()
            azione()
        End Using
    End Sub

    ' Fa girare i messaggi finche' la condizione non e' vera (al massimo un minuto)
    Public Sub Attendi(cond As Func(Of Boolean))
        Dim oOra = Stopwatch.StartNew()
        While Not cond() AndAlso oOra.Elapsed.TotalSeconds < 60
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(cond())
    End Sub
End Module
