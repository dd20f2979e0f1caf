' Stand-in di SQL Server per SytaVan (stubs/TdsServer): NON e' SQL Server. Ascolta su 127.0.0.1,
' parla il protocollo TDS 7.4 quanto basta al SqlClient del programma e passa ogni istruzione a
' PostgreSQL, che fa il lavoro vero. Impostazioni (variabili d'ambiente): TDS_PORTA (14330),
' PG_PORTA (54330), PG_UTENTE (postgres).
Module Program
    Sub Main()
        Dim nPorta As Integer = CInt(If(Environment.GetEnvironmentVariable("TDS_PORTA"), "14330"))
        Dim strPg As String = "Host=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("PG_PORTA"), "54330") &
            ";Username=" & If(Environment.GetEnvironmentVariable("PG_UTENTE"), "postgres") & ";Pooling=false;Database="
        Dim oListener As New TcpListener(IPAddress.Loopback, nPorta)
        oListener.Start()
        Console.WriteLine("TdsServer in ascolto su 127.0.0.1:" & nPorta)
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim oThr As New Thread(Sub() Call New Sessione(oClient, strPg).Servi())
            oThr.IsBackground = True
            oThr.Start()
        Loop
    End Sub
End Module
