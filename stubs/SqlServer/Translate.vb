' Stand-in for SQL Server used by this project's examples and tests:
' the few T-SQL rewrites applied before a statement is handed to SQLite.
Public Module Translate
    Private ReadOnly Rx3Part As New Regex("(?<![\w\]\.@])(\[\w+\]|[A-Za-z_]\w*)\s*\.\s*(?:\[dbo\]|dbo)?\s*\.\s*(?=[\[A-Za-z_])", RegexOptions.IgnoreCase)
    Private ReadOnly RxDbo As New Regex("(?<![\w\]\.@])(?:\[dbo\]|dbo)\s*\.\s*(?=[\[A-Za-z_])", RegexOptions.IgnoreCase)
    Private ReadOnly RxIsNull As New Regex("(?<![\w@])ISNULL(\s*\()", RegexOptions.IgnoreCase)
    Private ReadOnly RxDate As New Regex("^'(\d{1,2})/(\d{1,2})/(\d{4})(?:\s+(\d{1,2}):(\d{2})(?::(\d{2})(\.\d+)?)?\s*([AaPp][Mm])?)?'$")
    Private ReadOnly RxAlias As New Regex("^(\s*)((?:DISTINCT|ALL)\s+)?(\[[^\]]+\]|[A-Za-z_]\w*)\s*=(?![=<>])\s*(.*?)(\s*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private ReadOnly RxGo As New Regex("^[ \t]*GO[ \t]*;?[ \t]*\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    Private ReadOnly ListEnd As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "INTO", "LIMIT", "SELECT", "WINDOW"}

    ''' <summary>Splits a script into batches on lines consisting of GO.</summary>
    Public Function SplitGo(text As String) As String()
        ' Only a line holding just GO, with an optional semicolon, splits the script; GO followed
        ' by a repeat count, which sqlcmd and SSMS accept, is not matched and stays inside the
        ' batch text.
        Return RxGo.Split(text).Where(Function(b) b.Trim().Length > 0).ToArray()
    End Function

    ''' <summary>Rewrites T-SQL into SQLite's dialect. Databases named in three-part names go into dbs;
    ''' the connection's own database (mainDb) becomes "main".</summary>
    Public Function ToSqlite(sql As String, mainDb As String, dbs As HashSet(Of String)) As String
        Dim lits As New List(Of String)
        Dim masked = Mask(sql, lits)
        masked = Rx3Part.Replace(masked, Function(m)
                                             Dim db = m.Groups(1).Value.Trim("["c, "]"c)
                                             If String.Equals(db, mainDb, StringComparison.OrdinalIgnoreCase) Then Return "main."
                                             dbs.Add(db)
                                             Return db & "."
                                         End Function)
        masked = RxDbo.Replace(masked, "")
        ' ISNULL becomes SQLite's IFNULL, which returns whichever argument is not null in its own
        ' type; SQL Server's ISNULL converts the result to the first argument's type, so a longer
        ' replacement string there is cut short.
        masked = RxIsNull.Replace(masked, "IFNULL$1")
        masked = RewriteAliases(masked)
        Return Regex.Replace(masked, ChrW(1) & "(\d+)" & ChrW(2), Function(m) FixDate(lits(CInt(m.Groups(1).Value))))
    End Function

    ' Replaces string literals and comments by placeholders so the rewrites never look inside them.
    Private Function Mask(sql As String, lits As List(Of String)) As String
        Dim sb As New StringBuilder
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim j = -1
            If c = "'"c Then
                j = i + 1
                While j < sql.Length
                    If sql(j) = "'"c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 1 Else Exit While
                    End If
                    j += 1
                End While
                j = Math.Min(j + 1, sql.Length)
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                j = sql.IndexOf(ChrW(10), i)
                If j < 0 Then j = sql.Length
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                j = If(j < 0, sql.Length, j + 2)
            End If
            If j < 0 Then
                sb.Append(c) : i += 1
            Else
                sb.Append(ChrW(1)).Append(lits.Count).Append(ChrW(2))
                lits.Add(sql.Substring(i, j - i))
                i = j
            End If
        End While
        Return sb.ToString()
    End Function

    ' '12/18/2026' -> '2026-12-18' (time kept, as HH:MM:SS).
    Private Function FixDate(lit As String) As String
        ' Every quoted literal of the form m/d/yyyy, with or without a time, is rewritten to
        ' yyyy-MM-dd text even where it is never used as a date, and it is always read month
        ' first; SQL Server keeps a string literal as written and reads date strings by its
        ' DATEFORMAT setting.
        Dim m = RxDate.Match(lit)
        If Not m.Success Then Return lit
        Dim s = $"'{m.Groups(3).Value}-{CInt(m.Groups(1).Value):00}-{CInt(m.Groups(2).Value):00}"
        If m.Groups(4).Success Then
            Dim h = CInt(m.Groups(4).Value)
            Dim ampm = m.Groups(8).Value.ToUpperInvariant()
            If ampm = "PM" AndAlso h < 12 Then h += 12
            If ampm = "AM" AndAlso h = 12 Then h = 0
            Dim sec = If(m.Groups(6).Success, m.Groups(6).Value, "00")
            s &= $" {h:00}:{m.Groups(5).Value}:{sec}{m.Groups(7).Value}"
        End If
        Return s & "'"
    End Function

    ' Turns "Alias = expr" select items into "expr AS Alias", level by level (subqueries first).
    Private Function RewriteAliases(s As String) As String
        ' rewrite the inside of every top-level parenthesis first
        Dim sb As New StringBuilder
        Dim depth = 0, start = 0
        For i = 0 To s.Length - 1
            If s(i) = "("c Then
                If depth = 0 Then sb.Append(s, start, i + 1 - start) : start = i + 1
                depth += 1
            ElseIf s(i) = ")"c AndAlso depth > 0 Then
                depth -= 1
                If depth = 0 Then sb.Append(RewriteAliases(s.Substring(start, i - start))) : start = i
            End If
        Next
        If depth > 0 Then sb.Append(RewriteAliases(s.Substring(start))) Else sb.Append(s, start, s.Length - start)
        s = sb.ToString()
        ' now the select lists at this level
        Dim result As New StringBuilder
        Dim pos = 0
        For Each m As Match In Regex.Matches(s, "\bSELECT\b", RegexOptions.IgnoreCase)
            If m.Index < pos OrElse DepthAt(s, m.Index) <> 0 Then Continue For
            Dim listStart = m.Index + m.Length
            ' find end of list and the top-level commas
            Dim items As New List(Of String)
            Dim d = 0, itemStart = listStart, i = listStart
            While i < s.Length
                Dim c = s(i)
                If c = "("c Then
                    d += 1
                ElseIf c = ")"c Then
                    If d = 0 Then Exit While
                    d -= 1
                ElseIf d = 0 AndAlso c = ";"c Then
                    Exit While
                ElseIf d = 0 AndAlso c = ","c Then
                    items.Add(s.Substring(itemStart, i - itemStart)) : itemStart = i + 1
                ElseIf d = 0 AndAlso Char.IsLetter(c) AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) OrElse s(i - 1) = "_"c OrElse s(i - 1) = "@"c OrElse s(i - 1) = "["c OrElse s(i - 1) = "."c)) Then
                    Dim w = Regex.Match(s.Substring(i), "^\w+").Value
                    If ListEnd.Contains(w) Then Exit While
                    i += w.Length - 1
                ElseIf c = "["c Then
                    Dim k = s.IndexOf("]"c, i)
                    If k > 0 Then i = k
                End If
                i += 1
            End While
            items.Add(s.Substring(itemStart, i - itemStart))
            result.Append(s, pos, listStart - pos)
            result.Append(String.Join(",", items.Select(Function(it)
                                                            Dim a = RxAlias.Match(it)
                                                            If Not a.Success OrElse a.Groups(4).Value.Length = 0 Then Return it
                                                            Return a.Groups(1).Value & a.Groups(2).Value & a.Groups(4).Value & " AS " & a.Groups(3).Value & a.Groups(5).Value
                                                        End Function)))
            pos = i
        Next
        result.Append(s, pos, s.Length - pos)
        Return result.ToString()
    End Function

    Private Function DepthAt(s As String, index As Integer) As Integer
        Dim d = 0
        For i = 0 To index - 1
            If s(i) = "("c Then d += 1 Else If s(i) = ")"c AndAlso d > 0 Then d -= 1
        Next
        Return d
    End Function
End Module
