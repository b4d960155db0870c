' Stand-in for Microsoft SQL Server: turns the T-SQL forms that ZalteFen's SQL uses into SQLite SQL.
' Anything else passes through unchanged.
Public Module TSql
    Private ReadOnly TextTypes As String() = {"NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT"}
    Private ReadOnly UsDate As New Regex("^(\d{1,2})/(\d{1,2})/(\d{4})(?: (\d{1,2}):(\d{2})(?::(\d{2}))? ?([AP]M)?)?$", RegexOptions.IgnoreCase)
    Private Const Tables As String = "(SELECT name COLLATE NOCASE AS table_name, 'dbo' AS table_schema, 'BASE TABLE' AS table_type FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%')"

    ''' <summary>Tokens: whitespace, 'strings' (N prefix dropped), [names], "names", words, numbers, single characters.
    ''' Comments become a blank; @parameters are lower-cased (T-SQL names are case-insensitive).</summary>
    Public Function Tokenize(s As String) As List(Of String)
        Dim t As New List(Of String), i = 0
        While i < s.Length
            Dim c = s(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < s.Length AndAlso Char.IsWhiteSpace(s(j)) : j += 1 : End While
            ElseIf c = "-"c AndAlso j < s.Length AndAlso s(j) = "-"c Then
                j = s.IndexOf(ControlChars.Lf, i) : If j < 0 Then j = s.Length
                t.Add(" ") : i = j : Continue While
            ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "*"c Then
                j = s.IndexOf("*/", i + 2) : j = If(j < 0, s.Length, j + 2)
                t.Add(" ") : i = j : Continue While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < s.Length AndAlso s(j) = "'"c) Then
                If c <> "'"c Then i += 1 : j += 1
                Do
                    j = s.IndexOf("'"c, j) : If j < 0 Then j = s.Length : Exit Do
                    j += 1
                    If j < s.Length AndAlso s(j) = "'"c Then j += 1 Else Exit Do
                Loop
            ElseIf c = "["c Then
                j = s.IndexOf("]"c, i) : j = If(j < 0, s.Length, j + 1)
            ElseIf c = """"c Then
                j = s.IndexOf(""""c, j) : j = If(j < 0, s.Length, j + 1)
            ElseIf Char.IsDigit(c) Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
            ElseIf Char.IsLetter(c) OrElse "_@#$".IndexOf(c) >= 0 Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
            End If
            Dim tok = s.Substring(i, j - i)
            If tok.StartsWith("@") AndAlso Not tok.StartsWith("@@") Then tok = tok.ToLowerInvariant()
            t.Add(tok) : i = j
        End While
        Return t
    End Function

    ''' <summary>A word in upper case, without brackets; other tokens as they are.</summary>
    Public Function Up(tok As String) As String
        If tok.StartsWith("[") Then tok = tok.Trim("["c, "]"c)
        Return tok.ToUpperInvariant()
    End Function

    Private Function NextSig(t As List(Of String), i As Integer) As Integer
        i += 1
        While i < t.Count AndAlso (t(i).Trim() = "") : i += 1 : End While
        Return i
    End Function

    Private Function PrevSig(t As List(Of String), i As Integer) As Integer
        i -= 1
        While i >= 0 AndAlso t(i).Trim() = "" : i -= 1 : End While
        Return i
    End Function

    Private Function Tok(t As List(Of String), i As Integer) As String
        Return If(i >= 0 AndAlso i < t.Count, Up(t(i)), "")
    End Function

    Private Function MatchParen(t As List(Of String), open As Integer) As Integer
        Dim depth = 0
        For k = open To t.Count - 1
            If t(k) = "(" Then depth += 1
            If t(k) = ")" Then depth -= 1 : If depth = 0 Then Return k
        Next
        Throw New FormatException("Incorrect syntax: missing ')'.")
    End Function

    ''' <summary>Splits a batch into statements: at ';', at GO lines, and where a new statement begins
    ''' without a separator (T-SQL allows that: INSERT ... INSERT ...).</summary>
    Public Function SplitBatch(sql As String) As List(Of List(Of String))
        Dim result As New List(Of List(Of String)), cur As New List(Of String)
        Dim depth = 0, first = "", prev = "", seenSelect = False, seenSet = False
        ' GO is a separator for client tools, not T-SQL, and SQL Server rejects it; here a line
        ' holding only GO ends a statement.
        For Each t In Tokenize(Regex.Replace(sql, "^\s*GO\s*$", ";", RegexOptions.Multiline Or RegexOptions.IgnoreCase))
            Dim u = Up(t), starts = False
            If t = "(" Then depth += 1
            If t = ")" Then depth -= 1
            If depth = 0 AndAlso first <> "" AndAlso Not t.StartsWith("[") AndAlso prev <> "." Then
                Select Case u
                    Case ";" : starts = True
                    Case "INSERT", "CREATE", "DROP", "ALTER", "TRUNCATE", "USE", "DECLARE", "PRINT", "EXEC", "EXECUTE", "BEGIN", "COMMIT", "ROLLBACK", "IF"
                        starts = True
                    Case "DELETE", "UPDATE" : starts = prev <> "ON"
                    Case "SELECT"
                        starts = Not {"UNION", "ALL", "EXCEPT", "INTERSECT", "AS"}.Contains(prev) AndAlso
                                 Not (first = "INSERT" AndAlso Not seenSelect) AndAlso first <> "CREATE"
                    Case "SET" : starts = Not (first = "UPDATE" AndAlso Not seenSet) AndAlso prev <> "DELETE" AndAlso prev <> "UPDATE"
                End Select
            End If
            If starts Then
                result.Add(cur) : cur = New List(Of String) : first = "" : seenSelect = False : seenSet = False
            End If
            If t = ";" Then Continue For
            cur.Add(t)
            If t.Trim() <> "" Then
                If first = "" Then first = u
                If u = "SELECT" OrElse u = "VALUES" Then seenSelect = True
                If u = "SET" Then seenSet = True
                prev = u
            End If
        Next
        result.Add(cur)
        result.RemoveAll(Function(s) String.Concat(s).Trim() = "")
        Return result
    End Function

    Public Function FirstWord(t As List(Of String)) As String
        Return Tok(t, NextSig(t, -1))
    End Function

    ''' <summary>One statement in SQLite's SQL, or Nothing for a statement that has no SQLite counterpart
    ''' and no effect here (SET, USE, PRINT). identCurrent gives IDENT_CURRENT('table') as a literal.</summary>
    Public Function Rewrite(stmt As List(Of String), identCurrent As Func(Of String, String)) As String
        Dim t As New List(Of String)(stmt)
        Dim first = FirstWord(t)
        ' These statements have no effect here: USE keeps the session's database, PRINT sends no
        ' message, and SET options such as NOCOUNT or IDENTITY_INSERT change nothing.
        If {"SET", "USE", "PRINT"}.Contains(first) Then Return Nothing
        If first = "TRUNCATE" Then
            ' As a DELETE, the SQLite table keeps its identity counter, whereas SQL Server's
            ' TRUNCATE TABLE resets the identity to its seed.
            Dim k = NextSig(t, -1) : t(k) = "DELETE" : k = NextSig(t, k) : t(k) = "FROM"
        End If
        Dim i = 0
        While i < t.Count
            Dim u = Up(t(i)), nx = NextSig(t, i)
            If (u = "DBO" AndAlso Tok(t, i + 1) = ".") OrElse
               (u = "INFORMATION_SCHEMA" AndAlso Tok(t, i + 1) = "." AndAlso Tok(t, i + 2) = "TABLES") Then
                t(i + 1) = "" : If u <> "DBO" Then t(i + 2) = Tables
                t(i) = ""
            ElseIf u = "TOP" AndAlso {"SELECT", "DISTINCT"}.Contains(Tok(t, PrevSig(t, i))) Then
                Dim k = nx, n = t(nx)
                If n = "(" Then k = MatchParen(t, nx) : n = String.Concat(t.GetRange(nx + 1, k - nx - 1))
                For m = i To k : t(m) = "" : Next
                Dim depth = 0, e = k + 1
                While e < t.Count AndAlso Not (t(e) = ")" AndAlso depth = 0)
                    If t(e) = "(" Then depth += 1
                    If t(e) = ")" Then depth -= 1
                    e += 1
                End While
                t.Insert(e, " LIMIT " & n & " ")
            ElseIf Tok(t, nx) = "(" AndAlso Not t(i).StartsWith("[") Then
                Dim close = MatchParen(t, nx)
                Select Case u
                    Case "DATEPART"
                        Dim k = NextSig(t, nx), part = Tok(t, k)
                        k = NextSig(t, k)
                        For m = i + 1 To k : t(m) = "" : Next
                        Dim fmt As String
                        ' Parts not listed, such as WEEKDAY, WEEK, QUARTER or DAYOFYEAR, fall to
                        ' seconds, where SQL Server returns that part.
                        Select Case part
                            Case "YEAR", "YY", "YYYY" : fmt = "%Y"
                            Case "MONTH", "MM", "M" : fmt = "%m"
                            Case "DAY", "DD", "D" : fmt = "%d"
                            Case "HOUR", "HH" : fmt = "%H"
                            Case "MINUTE", "MI", "N" : fmt = "%M"
                            Case Else : fmt = "%S"
                        End Select
                        t(i) = "CAST(strftime('" & fmt & "', " : t(close) = ") AS INTEGER)"
                    Case "LEN" : t(i) = "length(rtrim" : t(close) = "))"
                    Case "IDENT_CURRENT"
                        Dim name = String.Concat(t.GetRange(nx + 1, close - nx - 1)).Trim().Trim("'"c)
                        If name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(4)
                        t(i) = identCurrent(name.Trim("["c, "]"c))
                        For m = i + 1 To close : t(m) = "" : Next
                    Case "NVARCHAR"
                        If Tok(t, NextSig(t, nx)) = "MAX" Then t(NextSig(t, nx)) = "2147483647"
                End Select
            ElseIf t(i).StartsWith("'") AndAlso UsDate.IsMatch(t(i).Trim("'"c)) Then
                Dim d As Date
                If Date.TryParse(t(i).Trim("'"c), CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, d) Then
                    t(i) = "'" & d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
                End If
            End If
            i += 1
        End While
        If first = "CREATE" AndAlso Tok(t, NextSig(t, NextSig(t, -1))) = "TABLE" Then Return CreateTable(t)
        Return String.Concat(t).Trim()
    End Function

    ''' <summary>CREATE TABLE: an IDENTITY column becomes INTEGER PRIMARY KEY AUTOINCREMENT (any other primary
    ''' key constraint is dropped), text columns compare case-insensitively (COLLATE NOCASE), and what follows
    ''' the column list (ON [PRIMARY]) is dropped.</summary>
    Private Function CreateTable(t As List(Of String)) As String
        Dim open = t.IndexOf("("), close = MatchParen(t, open)
        Dim defs As New List(Of List(Of String)), cur As New List(Of String), depth = 0
        For k = open + 1 To close - 1
            If t(k) = "(" Then depth += 1
            If t(k) = ")" Then depth -= 1
            If t(k) = "," AndAlso depth = 0 Then defs.Add(cur) : cur = New List(Of String) Else cur.Add(t(k))
        Next
        defs.Add(cur)
        Dim hasIdentity = defs.Any(Function(d) d.Any(Function(x) Up(x) = "IDENTITY"))
        Dim outDefs As New List(Of String)
        For Each d In defs
            Dim w = d.Where(Function(x) x.Trim() <> "").Select(Function(x) Up(x)).ToList()
            If w.Count = 0 Then Continue For
            If d.Any(Function(x) Up(x) = "IDENTITY") Then
                ' The IDENTITY seed and increment are dropped, so numbering starts at 1 and steps
                ' by 1, and IDENT_CURRENT gives 1 for an empty table whatever seed SQL Server
                ' would report.
                outDefs.Add(d.First(Function(x) x.Trim() <> "") & " INTEGER PRIMARY KEY AUTOINCREMENT")
            ElseIf hasIdentity AndAlso (w(0) = "PRIMARY" OrElse (w(0) = "CONSTRAINT" AndAlso w.Contains("PRIMARY"))) Then
                Continue For
            ElseIf w.Count > 1 AndAlso TextTypes.Contains(w(1)) AndAlso w(0) <> "CONSTRAINT" Then
                ' SQLite's NOCASE folds only ASCII letters, so accented letters compare
                ' case-sensitively, unlike SQL_Latin1_General_CP1_CI_AS.
                outDefs.Add(String.Concat(d).Trim() & " COLLATE NOCASE")
            Else
                outDefs.Add(String.Concat(d).Trim())
            End If
        Next
        Return String.Concat(t.GetRange(0, open)).Trim() & " (" & String.Join(", ", outDefs) & ")"
    End Function
End Module
