' Reads a database connection string from the first line of a text file, which may be plain or
' encoded with the per-character shift-and-XOR scheme that Decodifica reverses.
' LeggiStringaConnessione drives the path. It reads the first line and asks EConnStringInChiaro
' whether it already looks like a connection string. If not, it rereads the whole file, strips a
' trailing CRLF with TogliCrLfFinale, decodes it and keeps the first non-empty line.
' PulisciConnString stands apart and only removes Provider entries from a string it is given.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions


Public Class CfgHelper
    ''' <summary>
    '''    Legge la stringa di connessione da file
    '''    Il file può essere in chiaro, oppure criptato bytex
    '''    legge solo la prima riga
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function LeggiStringaConnessione(ByVal strPath As String) As String
        Dim strConnectionString As String = ""
        Dim strText() As String

        ' The file is read with the system ANSI code page; only the first line is needed for the
        ' plain-text test.
        Using objReader As New System.IO.StreamReader(strPath, System.Text.Encoding.Default)
            strConnectionString = objReader.ReadLine
        End Using
        ' An empty file makes ReadLine return Nothing, so the result is an empty string rather
        ' than an exception further down.
        If strConnectionString Is Nothing Then
            Return ""
        End If
        'tolgo un eventuale CRLF
        strConnectionString = TogliCrLfFinale(strConnectionString)

        If EConnStringInChiaro(strConnectionString) Then
            Return strConnectionString.Trim
        Else
            'decodifico
            Using objReader As New System.IO.StreamReader(strPath, System.Text.Encoding.Default)
                strConnectionString = objReader.ReadToEnd
            End Using
            'tolgo un eventuale CRLF
            strConnectionString = TogliCrLfFinale(strConnectionString)

            ' The Boolean result is not checked. On an exception the text stays as read, and the
            ' first line of the raw text is returned.
            Decodifica(strConnectionString)

            ' Splitting happens after decoding, so the decoded line breaks decide the result;
            ' empty entries are dropped, so leading blank lines are skipped.
            strText = strConnectionString.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)

            If strText.Length = 0 Then
                strConnectionString = ""
            Else
                strConnectionString = strText(0)
            End If
            Return strConnectionString.Trim
        End If

    End Function

    ''' <summary>
    '''    valuta se una stringa di connessione è in chiaro
    ''' </summary>
    ''' <param name="strConn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function EConnStringInChiaro(ByVal strConn As String) As Boolean
        Dim strAppo As String
        Dim nPos As Integer

        ' This is a case-insensitive substring test. For example, "data source=srv;..."
        ' upper-cases to contain DATA SOURCE and counts as plain. SERVER appearing anywhere, even
        ' inside a value, also counts.
        strAppo = strConn.ToUpper
        nPos = strAppo.IndexOf("SERVER")
        If nPos = -1 Then
            nPos = strAppo.IndexOf("DATA SOURCE")
            Return Not (nPos = -1)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    '''    toglie un eventuale CRLF dalla fine della stringa
    ''' </summary>
    ''' <param name="strVal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function TogliCrLfFinale(ByVal strVal As String) As String

        ' Only one final CR+LF pair is removed; a lone LF or CR, or a second pair before it, is
        ' kept.
        If strVal.Length >= 2 Then
            If strVal.Substring(strVal.Length - 2) = vbCrLf Then
                Return strVal.Substring(0, strVal.Length - 2)
            End If
        End If

        Return strVal
    End Function

    ''' <summary>
    '''    decodifica una chiave criptata
    ''' </summary>
    ''' <param name="strPwd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Decodifica(ByRef strPwd As String) As Boolean
        Dim nKey As Integer, nAsc As Integer
        Dim i As Integer
        Dim sb As New StringBuilder
        ' strPwd is ByRef and is replaced only after every character converts, so an exception
        ' leaves the caller's string unchanged and returns False.
        Try
            If strPwd.Length = 0 Then
                Return True
            End If

            ' The key comes from the text length, halved until it is below 128. For example, 300
            ' characters give 150, then 75.
            nKey = strPwd.Length

            While nKey >= 128
                nKey /= 2
            End While

            If nKey = 0 Then
                nKey = 1
            End If

            For i = 0 To strPwd.Length - 1
                ' Each character code is first reduced by its position modulo the key, then XORed
                ' with the key. With key 75, position 0 is only XORed, while position 76 has 1
                ' subtracted first.
                nAsc = Asc(strPwd(i)) - (i Mod nKey)
                nAsc = nAsc Xor nKey
                sb.Append(Chr(nAsc))
            Next

            'restituisco la stringa decriptata
            strPwd = sb.ToString
            Return True
        Catch ex As Exception
            MessageBox.Show("Error in CfgHelper.Decodifica" & vbCrLf & "Error: " & ex.ToString)
            Return False
        End Try
    End Function

    Public Shared Function PulisciConnString(strConn As String) As String
        Dim strConnNew As String

        ' The Provider entry is removed together with its value, and $1 keeps the separator before
        ' it. For example, "Provider=SQLOLEDB;Data Source=x" becomes ";Data Source=x", and "A=1;
        ' Provider=P;B=2" becomes "A=1;;B=2".
        strConnNew = Regex.Replace(strConn, "(^|;)\s*Provider\s*=\s*[^;]*", "$1", RegexOptions.IgnoreCase)

        ' Only leading and trailing semicolons and spaces are trimmed, so the first example above
        ' ends as "Data Source=x", while an inner ";;" stays.
        strConnNew = strConnNew.Trim(";"c, " "c)

        Return strConnNew
    End Function
End Class
