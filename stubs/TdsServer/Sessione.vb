' Stand-in di SQL Server per SytaVan (stubs/TdsServer): una connessione TDS del client, servita
' con una connessione PostgreSQL propria (database = Initial Catalog) e la sua transazione.
Imports System.Numerics

''' <summary>
''' Serves one TDS client connection over its own PostgreSQL connection. Servi reads each
''' reassembled message and dispatches it by packet type. Each handler builds a Risposta token
''' stream, and Invia splits it into packets of the size agreed at login. Unlike SQL Server, the
''' login never checks credentials, the prelogin refuses encryption, and every statement is
''' rewritten by Traduttore and run on PostgreSQL. oTx holds the one open transaction, which Esegui
''' passes to every command.
''' </summary>
Public Class Sessione
    Private Shared ReadOnly arrCollation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly oClient As TcpClient
    Private ReadOnly oStream As NetworkStream
    Private ReadOnly strPgBase As String
    Private oPg As NpgsqlConnection
    Private oTx As NpgsqlTransaction
    Private nPacchetto As Integer = 4096
    Private nTxId As Long

    Public Sub New(oCl As TcpClient, strPg As String)
        oClient = oCl
        oStream = oCl.GetStream()
        strPgBase = strPg
    End Sub

    Public Sub Servi()
        Try
            Do
                Dim nTipo, nStato As Byte
                Dim arrDati() As Byte = LeggiMessaggio(nTipo, nStato)
                If arrDati Is Nothing Then Exit Do
                ' Il reset della connessione del pool annulla una transazione rimasta aperta.
                If (nStato And &H18) <> 0 AndAlso oTx IsNot Nothing Then oTx.Rollback() : oTx = Nothing
                Select Case nTipo
                    Case &H12 : RispondiPrelogin()
                    Case &H10 : Login(arrDati)
                    Case &H1 : Batch(arrDati)
                    Case &H3 : Rpc(arrDati)
                    Case &HE : Transazione(arrDati)
                    Case &H6
                        Dim oRisp As New Risposta
                        oRisp.Done(&HFD, &H20, 0, 0)
                        Invia(oRisp)
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Finally
            If oPg IsNot Nothing Then oPg.Dispose()
            oClient.Close()
        End Try
    End Sub

    Private Function LeggiMessaggio(ByRef nTipo As Byte, ByRef nStato As Byte) As Byte()
        Dim oMs As New MemoryStream
        Do
            Dim arrHead(7) As Byte
            If Not LeggiTutto(arrHead, 8) Then Return Nothing
            If oMs.Length = 0 Then nTipo = arrHead(0) : nStato = arrHead(1)
            Dim nLen As Integer = arrHead(2) * 256 + arrHead(3) - 8
            Dim arrCorpo(nLen - 1) As Byte
            If Not LeggiTutto(arrCorpo, nLen) Then Return Nothing
            oMs.Write(arrCorpo, 0, nLen)
            If (arrHead(1) And 1) <> 0 Then Return oMs.ToArray()
        Loop
    End Function

    Private Function LeggiTutto(arr() As Byte, nLen As Integer) As Boolean
        Dim nLetti As Integer = 0
        While nLetti < nLen
            Dim n As Integer = oStream.Read(arr, nLetti, nLen - nLetti)
            If n <= 0 Then Return False
            nLetti += n
        End While
        Return True
    End Function

    ' Spezza la risposta in pacchetti di tipo 4 della dimensione concordata.
    Private Sub Invia(oRisp As Risposta)
        Dim arrDati() As Byte = oRisp.ToArray()
        Dim nPos As Integer = 0, nId As Integer = 1
        Do
            Dim nParte As Integer = Math.Min(nPacchetto - 8, arrDati.Length - nPos)
            Dim bUltimo As Boolean = nPos + nParte >= arrDati.Length
            Dim nTot As Integer = nParte + 8
            Dim arrHead() As Byte = {4, If(bUltimo, 1, 0), CByte(nTot \ 256), CByte(nTot Mod 256), 0, 1, CByte(nId Mod 256), 0}
            oStream.Write(arrHead, 0, 8)
            oStream.Write(arrDati, nPos, nParte)
            nPos += nParte : nId += 1
            If bUltimo Then Exit Do
        Loop
    End Sub

    Private Sub RispondiPrelogin()
        ' VERSION, ENCRYPTION = non supportata, INSTOPT, THREADID, MARS = no
        Dim oRisp As New Risposta
        oRisp.Byte_(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF)
        oRisp.Byte_(16, 0, 0, 0, 0, 0, 2, 0, 0)
        Invia(oRisp)
    End Sub

    Private Sub Login(arr() As Byte)
        ' Only the packet size and the database name are read from the login, so user name and
        ' password are ignored and any login to an existing database succeeds, whereas SQL Server
        ' rejects bad credentials.
        nPacchetto = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(arr, 8)))
        Dim strDb As String = Encoding.Unicode.GetString(arr, BitConverter.ToUInt16(arr, 68), BitConverter.ToUInt16(arr, 70) * 2)
        Dim oRisp As New Risposta
        Try
            oPg = New NpgsqlConnection(strPgBase & strDb.ToLowerInvariant())
            oPg.Open()
            ' I tipi si rileggono a ogni login: --reseed ricrea i database e con loro gli OID (citext).
            oPg.ReloadTypes()
        Catch ex As Exception
            oPg = Nothing
            oRisp.Errore(4060, "Cannot open database """ & strDb & """ requested by the login. " & ex.Message)
            oRisp.Done(&HFD, 2, 0, 0)
            Invia(oRisp)
            Return
        End Try
        oRisp.EnvStringa(1, strDb)
        oRisp.Byte_(&HE3) : oRisp.Parola(8) : oRisp.Byte_(7, 5) : oRisp.Byte_(arrCollation) : oRisp.Byte_(0)
        Dim oAck As New Risposta
        oAck.Byte_(1, &H74, 0, 0, 4)
        oAck.BVarchar("TdsServer")
        oAck.Byte_(15, 0, 0, 0)
        oRisp.Byte_(&HAD) : oRisp.Parola(oAck.Length) : oRisp.Byte_(oAck.ToArray())
        oRisp.EnvStringa(4, nPacchetto.ToString())
        oRisp.Done(&HFD, 0, 0, 0)
        Invia(oRisp)
    End Sub

    Private Shared Function SaltaHeaders(arr() As Byte) As Integer
        Return BitConverter.ToInt32(arr, 0)
    End Function

    Private Sub Batch(arr() As Byte)
        Dim nPos As Integer = SaltaHeaders(arr)
        Esegui(Encoding.Unicode.GetString(arr, nPos, arr.Length - nPos), New List(Of NpgsqlParameter), False)
    End Sub

    ' RPC: solo sp_executesql (id 10), con parametri nvarchar, int, bit, float.
    Private Sub Rpc(arr() As Byte)
        Dim nPos As Integer = SaltaHeaders(arr)
        Dim nSwitch As Integer = BitConverter.ToUInt16(arr, nPos)
        Dim nProc As Integer = BitConverter.ToUInt16(arr, nPos + 2)
        If nSwitch <> &HFFFF OrElse nProc <> 10 Then
            Dim oRisp As New Risposta
            oRisp.Errore(2812, "Only sp_executesql is supported by this stand-in.")
            oRisp.Done(&HFE, 2, 0, 0)
            Invia(oRisp)
            Return
        End If
        nPos += 6
        Dim lstNomi As New List(Of String), lstValori As New List(Of Object)
        While nPos < arr.Length
            Dim nNome As Integer = arr(nPos)
            lstNomi.Add(Encoding.Unicode.GetString(arr, nPos + 1, nNome * 2).TrimStart("@"c))
            nPos += 1 + nNome * 2 + 1
            Dim nTipo As Byte = arr(nPos)
            nPos += 1
            Select Case nTipo
                Case &H26, &H68, &H6D
                    Dim nLen As Integer = arr(nPos + 1)
                    nPos += 2
                    Select Case If(nLen = 0, 0, nTipo * 100 + nLen)
                        Case 0 : lstValori.Add(DBNull.Value)
                        Case &H26 * 100 + 1 : lstValori.Add(CInt(arr(nPos)))
                        Case &H26 * 100 + 2 : lstValori.Add(BitConverter.ToInt16(arr, nPos))
                        Case &H26 * 100 + 4 : lstValori.Add(BitConverter.ToInt32(arr, nPos))
                        Case &H26 * 100 + 8 : lstValori.Add(BitConverter.ToInt64(arr, nPos))
                        Case &H68 * 100 + 1 : lstValori.Add(arr(nPos) <> 0)
                        Case &H6D * 100 + 4 : lstValori.Add(BitConverter.ToSingle(arr, nPos))
                        Case Else : lstValori.Add(BitConverter.ToDouble(arr, nPos))
                    End Select
                    nPos += nLen
                Case &HE7, &HEF
                    Dim nMax As Integer = BitConverter.ToUInt16(arr, nPos)
                    nPos += 7
                    If nMax = &HFFFF Then
                        Dim nTot As ULong = BitConverter.ToUInt64(arr, nPos)
                        nPos += 8
                        If nTot = ULong.MaxValue Then
                            lstValori.Add(DBNull.Value)
                        Else
                            Dim oSb As New StringBuilder
                            Do
                                Dim nParte As Integer = BitConverter.ToInt32(arr, nPos)
                                nPos += 4
                                If nParte = 0 Then Exit Do
                                oSb.Append(Encoding.Unicode.GetString(arr, nPos, nParte))
                                nPos += nParte
                            Loop
                            lstValori.Add(oSb.ToString())
                        End If
                    Else
                        Dim nLen As Integer = BitConverter.ToUInt16(arr, nPos)
                        nPos += 2
                        If nLen = &HFFFF Then
                            lstValori.Add(DBNull.Value)
                        Else
                            lstValori.Add(Encoding.Unicode.GetString(arr, nPos, nLen))
                            nPos += nLen
                        End If
                    End If
                Case Else
                    Dim oRisp As New Risposta
                    oRisp.Errore(8016, "Parameter type 0x" & nTipo.ToString("X2") & " is not supported by this stand-in.")
                    oRisp.Done(&HFE, 2, 0, 0)
                    Invia(oRisp)
                    Return
            End Select
        End While
        ' Parametri 0 e 1 di sp_executesql: istruzione e dichiarazione dei parametri.
        Dim lstPar As New List(Of NpgsqlParameter)
        For i As Integer = 2 To lstNomi.Count - 1
            lstPar.Add(New NpgsqlParameter(lstNomi(i), lstValori(i)))
        Next
        Esegui(CStr(lstValori(0)), lstPar, True)
    End Sub

    Private Sub Esegui(strSql As String, lstPar As List(Of NpgsqlParameter), bRpc As Boolean)
        Dim oRisp As New Risposta
        Dim nDone As Byte = If(bRpc, CByte(&HFF), CByte(&HFD))
        Try
            Using oCmd As New NpgsqlCommand(Traduttore.Traduci(strSql), oPg, oTx)
                oCmd.Parameters.AddRange(lstPar.ToArray())
                Using oRdr As NpgsqlDataReader = oCmd.ExecuteReader()
                    Dim bRisultati As Boolean = False
                    Do
                        If oRdr.FieldCount > 0 Then
                            bRisultati = True
                            Dim nRighe As Long = oRisp.Risultato(oRdr)
                            oRisp.Done(nDone, &H11, &HC1, nRighe)
                        End If
                    Loop While oRdr.NextResult()
                    If Not bRisultati Then oRisp.Done(nDone, &H11, &HC5, Math.Max(0, oRdr.RecordsAffected))
                End Using
            End Using
            If bRpc Then oRisp.Byte_(&H79, 0, 0, 0, 0)
            oRisp.Done(If(bRpc, CByte(&HFE), CByte(&HFD)), 0, 0, 0)
        Catch ex As Exception
            oRisp = New Risposta
            ' Every PostgreSQL failure is reported as error 50000, severity 16, with PostgreSQL's
            ' own message, whereas SQL Server gives each error its own number and severity.
            oRisp.Errore(50000, ex.Message)
            oRisp.Done(If(bRpc, CByte(&HFE), CByte(&HFD)), 2, 0, 0)
        End Try
        Invia(oRisp)
    End Sub

    ' Richieste del transaction manager: 5 begin, 7 commit, 8 rollback.
    Private Sub Transazione(arr() As Byte)
        Dim nPos As Integer = SaltaHeaders(arr)
        Dim nRichiesta As Integer = BitConverter.ToUInt16(arr, nPos)
        Dim oRisp As New Risposta
        Try
            Select Case nRichiesta
                Case 5
                    oTx = oPg.BeginTransaction()
                    nTxId += 1
                    oRisp.Byte_(&HE3) : oRisp.Parola(11) : oRisp.Byte_(8, 8) : oRisp.Byte_(BitConverter.GetBytes(nTxId)) : oRisp.Byte_(0)
                Case 7, 8
                    If oTx IsNot Nothing Then
                        If nRichiesta = 7 Then oTx.Commit() Else oTx.Rollback()
                        oTx = Nothing
                    End If
                    oRisp.Byte_(&HE3) : oRisp.Parola(11) : oRisp.Byte_(CByte(nRichiesta + 2), 0, 8) : oRisp.Byte_(BitConverter.GetBytes(nTxId))
            End Select
            oRisp.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            oTx = Nothing
            oRisp = New Risposta
            oRisp.Errore(3902, ex.Message)
            oRisp.Done(&HFD, 2, 0, 0)
        End Try
        Invia(oRisp)
    End Sub
End Class

' Token di risposta TDS, in little-endian.
Public Class Risposta
    Private ReadOnly oMs As New MemoryStream

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(oMs.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return oMs.ToArray()
    End Function

    Public Sub Byte_(ParamArray arr() As Byte)
        oMs.Write(arr, 0, arr.Length)
    End Sub

    Public Sub Parola(n As Integer)
        Byte_(CByte(n And &HFF), CByte((n >> 8) And &HFF))
    End Sub

    Public Sub BVarchar(str As String)
        Byte_(CByte(str.Length))
        Byte_(Encoding.Unicode.GetBytes(str))
    End Sub

    Public Sub EnvStringa(nTipo As Byte, str As String)
        Byte_(&HE3)
        Parola(1 + 1 + str.Length * 2 + 1)
        Byte_(nTipo)
        BVarchar(str)
        Byte_(0)
    End Sub

    Public Sub Done(nToken As Byte, nStato As Integer, nCmd As Integer, nRighe As Long)
        Byte_(nToken)
        Parola(nStato)
        Parola(nCmd)
        Byte_(BitConverter.GetBytes(nRighe))
    End Sub

    Public Sub Errore(nNumero As Integer, strMsg As String)
        If strMsg.Length > 4000 Then strMsg = strMsg.Substring(0, 4000)
        Dim oE As New Risposta
        oE.Byte_(BitConverter.GetBytes(nNumero))
        oE.Byte_(1, 16)
        oE.Parola(strMsg.Length) : oE.Byte_(Encoding.Unicode.GetBytes(strMsg))
        oE.BVarchar("TdsServer")
        oE.Byte_(0)
        oE.Byte_(BitConverter.GetBytes(1))
        Byte_(&HAA) : Parola(oE.Length) : Byte_(oE.ToArray())
    End Sub

    ' COLMETADATA e ROW di un risultato; le righe si leggono prima per conoscere la scala dei decimali.
    Public Function Risultato(oRdr As NpgsqlDataReader) As Long
        Dim nCol As Integer = oRdr.FieldCount
        Dim lstRighe As New List(Of Object())
        While oRdr.Read()
            Dim arrVal(nCol - 1) As Object
            oRdr.GetValues(arrVal)
            lstRighe.Add(arrVal)
        End While
        Byte_(&H81) : Parola(nCol)
        Dim arrScala(nCol - 1) As Integer
        Dim arrTipo(nCol - 1) As Type
        For i As Integer = 0 To nCol - 1
            arrTipo(i) = oRdr.GetFieldType(i)
            Byte_(0, 0, 0, 0, 1, 0)
            Select Case Type.GetTypeCode(arrTipo(i))
                Case TypeCode.Int16 : Byte_(&H26, 2)
                Case TypeCode.Int32 : Byte_(&H26, 4)
                Case TypeCode.Int64 : Byte_(&H26, 8)
                Case TypeCode.Boolean : Byte_(&H68, 1)
                ' A real (Single) column is described and sent as an 8-byte float, whereas SQL
                ' Server describes real with length 4.
                Case TypeCode.Single, TypeCode.Double : Byte_(&H6D, 8)
                Case TypeCode.DateTime : Byte_(&H6F, 8)
                Case TypeCode.Decimal
                    Dim k As Integer = i
                    arrScala(i) = lstRighe.Select(Function(r) If(TypeOf r(k) Is Decimal, CInt((Decimal.GetBits(CDec(r(k)))(3) >> 16) And &HFF), 0)).DefaultIfEmpty(0).Max()
                    ' Precision is always 38, and the scale is the largest found among the rows (0
                    ' with no rows), not the column's declared precision and scale as SQL Server
                    ' sends them.
                    Byte_(&H6A, 17, 38, CByte(arrScala(i)))
                Case Else
                    ' Every other column type, such as GUIDs or dates with offset, is sent as
                    ' nvarchar(max) text made by Convert.ToString, whereas SQL Server sends each
                    ' column in its own type.
                    arrTipo(i) = GetType(String)
                    Byte_(&HE7, &HFF, &HFF)
                    Byte_(&H9, &H4, &HD0, &H0, &H34)
            End Select
            BVarchar(oRdr.GetName(i))
        Next
        For Each arrVal As Object() In lstRighe
            Byte_(&HD1)
            For i As Integer = 0 To nCol - 1
                Dim oVal As Object = arrVal(i)
                Dim bNullo As Boolean = oVal Is Nothing OrElse IsDBNull(oVal)
                Select Case Type.GetTypeCode(arrTipo(i))
                    Case TypeCode.Int16 : If bNullo Then Byte_(0) Else Byte_(2) : Byte_(BitConverter.GetBytes(CShort(oVal)))
                    Case TypeCode.Int32 : If bNullo Then Byte_(0) Else Byte_(4) : Byte_(BitConverter.GetBytes(CInt(oVal)))
                    Case TypeCode.Int64 : If bNullo Then Byte_(0) Else Byte_(8) : Byte_(BitConverter.GetBytes(CLng(oVal)))
                    Case TypeCode.Boolean : If bNullo Then Byte_(0) Else Byte_(1, If(CBool(oVal), CByte(1), CByte(0)))
                    Case TypeCode.Single, TypeCode.Double : If bNullo Then Byte_(0) Else Byte_(8) : Byte_(BitConverter.GetBytes(CDbl(oVal)))
                    Case TypeCode.DateTime
                        If bNullo Then
                            Byte_(0)
                        Else
                            Dim dt As DateTime = CDate(oVal)
                            Byte_(8)
                            Byte_(BitConverter.GetBytes(CInt((dt.Date - New DateTime(1900, 1, 1)).TotalDays)))
                            Byte_(BitConverter.GetBytes(CUInt(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))))
                        End If
                    Case TypeCode.Decimal
                        If bNullo Then
                            Byte_(0)
                        Else
                            Dim d As Decimal = CDec(oVal)
                            Dim arrNum(15) As Byte
                            Dim arrInt() As Byte = New BigInteger(Math.Abs(d) * CDec(Math.Pow(10, arrScala(i)))).ToByteArray()
                            Array.Copy(arrInt, arrNum, Math.Min(16, arrInt.Length))
                            Byte_(17, If(d < 0, CByte(0), CByte(1)))
                            Byte_(arrNum)
                        End If
                    Case Else
                        If bNullo Then
                            Byte_(&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF)
                        Else
                            Dim arrStr() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(oVal, Globalization.CultureInfo.InvariantCulture))
                            Byte_(BitConverter.GetBytes(CLng(arrStr.Length)))
                            If arrStr.Length > 0 Then Byte_(BitConverter.GetBytes(arrStr.Length)) : Byte_(arrStr)
                            Byte_(0, 0, 0, 0)
                        End If
                End Select
            Next
        Next
        Return lstRighe.Count
    End Function
End Class
