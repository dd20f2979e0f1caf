' Stand-in di SQL Server per SytaVan (stubs/TdsServer): riscrive il T-SQL del programma dove
' PostgreSQL differisce. COL_LENGTH, OBJECT_ID, OBJECT_SCHEMA_NAME e sp_addextendedproperty
' sono funzioni e procedure PostgreSQL caricate da stubs/seed.
Public Module Traduttore
    Public Function Traduci(strSql As String) As String
        ' [nome] -> "nome" in minuscolo, come i nomi senza virgolette di PostgreSQL; i letterali restano.
        Dim oSb As New StringBuilder
        Dim i As Integer = 0
        While i < strSql.Length
            Dim c As Char = strSql(i)
            If c = "'"c Then
                Dim j As Integer = strSql.IndexOf("'"c, i + 1)
                While j >= 0 AndAlso j + 1 < strSql.Length AndAlso strSql(j + 1) = "'"c
                    j = strSql.IndexOf("'"c, j + 2)
                End While
                If j < 0 Then j = strSql.Length - 1
                oSb.Append(strSql, i, j - i + 1)
                i = j + 1
            ElseIf c = "["c Then
                Dim j As Integer = strSql.IndexOf("]"c, i + 1)
                While j >= 0 AndAlso j + 1 < strSql.Length AndAlso strSql(j + 1) = "]"c
                    j = strSql.IndexOf("]"c, j + 2)
                End While
                If j < 0 Then j = strSql.Length
                oSb.Append(""""c).Append(strSql.Substring(i + 1, j - i - 1).Replace("]]", "]").Replace("""", """""").ToLowerInvariant()).Append(""""c)
                i = j + 1
            Else
                oSb.Append(c)
                i += 1
            End If
        End While
        strSql = oSb.ToString()

        ' EXEC proc @a = v, ... -> CALL proc(a => v, ...)
        Dim oM As Match = Regex.Match(strSql, "^\s*EXEC(?:UTE)?\s+(\w+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If oM.Success Then
            Return "CALL " & oM.Groups(1).Value & "(" & Regex.Replace(oM.Groups(2).Value, "@(\w+)\s*=(?!>)", "$1 =>") & ")"
        End If

        ' UPDATE t SET t.c = e [FROM f] WHERE w: PostgreSQL vuole la colonna senza tabella, e la FROM
        ' di SQL Server, che nomina t, diventa una sottoquery sulle righe di t che la join seleziona.
        oM = Regex.Match(strSql, "^\s*UPDATE\s+(\S+)\s+SET\s+\S+\.(\S+)\s*=(.*?)(?:\s+FROM\s+(.*?))?\s+WHERE\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If oM.Success Then
            Dim strTab As String = oM.Groups(1).Value
            strSql = "UPDATE " & strTab & " SET " & oM.Groups(2).Value & " =" & oM.Groups(3).Value
            If oM.Groups(4).Success Then
                Return strSql & " WHERE " & strTab & ".ctid IN (SELECT " & strTab & ".ctid FROM " & oM.Groups(4).Value & " WHERE " & oM.Groups(5).Value & ")"
            End If
            Return strSql & " WHERE " & oM.Groups(5).Value
        End If
        Return strSql
    End Function
End Module
