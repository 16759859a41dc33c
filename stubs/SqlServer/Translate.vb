' Stand-in for SQL Server: a minimal TDS 7.4 server that hands statements on to PostgreSQL. Not the real product.
' Translate.vb: turns the few T-SQL forms the service uses into PostgreSQL and puts parameter values in as literals.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Rewrites the T-SQL batches the service sends into PostgreSQL statements. Prepare masks quoted
''' text and drops comments, rewrites T-SQL forms, splices parameter values in as quoted literals,
''' splits on semicolons, turns a leading TOP n into LIMIT n, then restores the masked text.
''' </summary>
Public Module Translate
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Const RO As RegexOptions = RegexOptions.IgnoreCase
    Private Const ExprPat As String = "(?:[^(),]|\((?:[^()]|\([^()]*\))*\))+"

    ' Splits a batch into PostgreSQL statements. params: lower-case name (with @) -> value; ddl: schema mode.
    Public Function Prepare(sql As String, params As Dictionary(Of String, Object), ddl As Boolean) As List(Of String)
        Dim lits As New List(Of String)
        Dim s As String = Mask(sql, lits)
        If ddl Then s = Regex.Replace(s, "^\s*GO\s*$", ";", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        s = TranslateCode(s, ddl)
        If params IsNot Nothing Then
            ' Parameter values go into the statement text as literals; SQL Server instead receives
            ' them as typed values kept apart from the text.
            s = Regex.Replace(s, "@@?[A-Za-z_#][A-Za-z0-9_@#$]*",
                Function(m As Match) As String
                    If m.Value.StartsWith("@@") Then Return m.Value
                    Dim key As String = m.Value.ToLowerInvariant()
                    If Not params.ContainsKey(key) Then Return m.Value
                    lits.Add(ToLiteral(params(key)))
                    Return Chr(1) & (lits.Count - 1).ToString(Inv) & Chr(2)
                End Function)
        End If
        Dim result As New List(Of String)
        For Each part As String In s.Split(";"c)
            Dim st As String = part.Trim()
            If st = "" Then Continue For
            Dim m As Match = Regex.Match(st, "^(select\s+(?:distinct\s+)?)top\s*\(?\s*(\d+)\s*\)?\s*", RO)
            If m.Success Then st = m.Groups(1).Value & st.Substring(m.Length) & " LIMIT " & m.Groups(2).Value
            st = Regex.Replace(st, Chr(1) & "(\d+)" & Chr(2), Function(x As Match) lits(CInt(x.Groups(1).Value)))
            result.Add(st)
        Next
        Return result
    End Function

    ' SET options and USE have no PostgreSQL meaning here; they are answered with a plain DONE.
    Public Function IsIgnorable(stmt As String, ddl As Boolean) As Boolean
        If ddl AndAlso Regex.IsMatch(stmt, "^\s*(set|use)\s", RO) Then Return True
        ' SET NOCOUNT, XACT_ABORT, ROWCOUNT, TRANSACTION ISOLATION and the other listed options
        ' are accepted and ignored here, while SQL Server applies them to the session.
        Return Regex.IsMatch(stmt, "^\s*set\s+(nocount|ansi_\w+|quoted_identifier|arithabort|concat_null_yields_null|textsize|xact_abort|implicit_transactions|language|dateformat|datefirst|numeric_roundabort|lock_timeout|deadlock_priority|cursor_close_on_commit|transaction\s+isolation|rowcount|fmtonly|no_browsetable)\b", RO)
    End Function

    ' Replaces string literals and quoted identifiers by Chr(1) n Chr(2) (kept in lits) and drops comments.
    Private Function Mask(sql As String, lits As List(Of String)) As String
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            If c = "'"c OrElse c = """"c Then
                Dim j As Integer = i + 1
                While j < sql.Length
                    If sql(j) = c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = c Then
                            j += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    j += 1
                End While
                Dim lit As String = sql.Substring(i, Math.Min(j + 1, sql.Length) - i)
                ' N'...' (national string) -> '...'
                If c = "'"c AndAlso sb.Length > 0 AndAlso Char.ToUpperInvariant(sb(sb.Length - 1)) = "N"c AndAlso
                   (sb.Length = 1 OrElse Not (Char.IsLetterOrDigit(sb(sb.Length - 2)) OrElse sb(sb.Length - 2) = "_"c)) Then
                    sb.Length -= 1
                End If
                sb.Append(Chr(1)).Append(lits.Count.ToString(Inv)).Append(Chr(2))
                lits.Add(lit)
                i = j + 1
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim e As Integer = sql.IndexOf("*/", i + 2)
                i = If(e < 0, sql.Length, e + 2)
                sb.Append(" ")
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function TranslateCode(s As String, ddl As Boolean) As String
        s = Regex.Replace(s, "\[([^\]]*)\]", Function(m As Match) As String
                                                   Dim n As String = m.Groups(1).Value
                                                   If Regex.IsMatch(n, "^[A-Za-z_][A-Za-z0-9_]*$") Then Return n
                                                   Return """" & n.Replace("""", """""") & """"
                                               End Function)
        s = Regex.Replace(s, "\bdbo\s*\.\s*", "", RO)
        s = Regex.Replace(s, "\bgetdate\s*\(\s*\)", "LOCALTIMESTAMP", RO)
        s = Regex.Replace(s, "\bconvert\s*\(\s*varchar\s*,\s*(" & ExprPat & ")\s*,\s*101\s*\)", "to_char($1, 'MM/DD/YYYY')", RO)
        If ddl Then
            s = Regex.Replace(s, "\b(n?varchar|varbinary)\s*\(\s*max\s*\)", Function(m As Match) If(m.Groups(1).Value.ToLower() = "varbinary", "bytea", "text"), RO)
            s = Regex.Replace(s, "\bvarbinary\b(\s*\(\s*\d+\s*\))?", "bytea", RO)
            s = Regex.Replace(s, "\bnvarchar\b", "varchar", RO)
            s = Regex.Replace(s, "\b(datetime2|datetime|smalldatetime)\b(\s*\(\s*\d+\s*\))?", "timestamp", RO)
            s = Regex.Replace(s, "\bbit\b", "smallint", RO)
            s = Regex.Replace(s, "\bidentity\b(\s*\(\s*-?\d+\s*,\s*-?\d+\s*\))?", "generated by default as identity", RO)
        End If
        Return s
    End Function

    ' A parameter value as a quoted literal that PostgreSQL converts by context.
    Public Function ToLiteral(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
        ' NUL characters are removed from string values, while SQL Server stores them as given.
        If TypeOf v Is String Then Return "'" & CStr(v).Replace(Chr(0), "").Replace("'", "''") & "'"
        If TypeOf v Is Boolean Then Return If(CBool(v), "'1'", "'0'")
        If TypeOf v Is DateTime Then Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv) & "'"
        If TypeOf v Is Byte() Then
            Dim b As Byte() = CType(v, Byte())
            Return "'\x" & Convert.ToHexString(b) & "'"
        End If
        If TypeOf v Is Double Then Return "'" & CDbl(v).ToString("R", Inv) & "'"
        If TypeOf v Is Single Then Return "'" & CSng(v).ToString("R", Inv) & "'"
        Return "'" & Convert.ToString(v, Inv).Replace("'", "''") & "'"
    End Function
End Module
