' Stand-in for Microsoft SQL Server: one database = one SQLite file (Mono.Data.Sqlite) in the data folder.
' Runs rewritten T-SQL and gives results with SQL Server column types.
Public Enum SqlType
    Int
    Bit
    Float
    Dec
    DateTime
    NVarChar
    NVarMax
End Enum

Public Class Column
    Public Name As String, Type As SqlType, Size As Integer = 4, Prec As Byte = 18, Scale As Byte = 0
End Class

''' <summary>The outcome of one statement: a result set, a row count, or an error.</summary>
Public Class Result
    Public Columns As List(Of Column), Rows As New List(Of Object())
    Public Count As Long = -1, CurCmd As Integer, ErrNo As Integer, Err As String
End Class

Public Class Store
    Implements IDisposable
    Public Shared DataDir As String
    Private ReadOnly con As SqliteConnection
    Private Shared ReadOnly IsoDate As New Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2}(\.\d{1,7})?)?$")
    Private Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("ZF_SQL_TRACE") = "1"

    Public Shared Function FileFor(database As String) As String
        ' Names are lower-cased and other characters become '_', so names such as 'a b' and 'a_b'
        ' share one file, where SQL Server keeps them as separate databases.
        Dim name = Regex.Replace(database.ToLowerInvariant(), "[^a-z0-9_.\-]", "_")
        Return Path.Combine(DataDir, name & ".db")
    End Function

    Public Sub New(database As String)
        ' SQLite creates a missing file on open, so any database name works here, while SQL Server
        ' refuses a login to a database that does not exist.
        con = New SqliteConnection("Data Source=" & FileFor(database) & ";Version=3;Journal Mode=WAL;Default Timeout=30")
        con.Open()
        Using cmd = con.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=30000"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        con.Dispose()
    End Sub

    ''' <summary>Runs the statements of a batch, stopping at the first error (the last result then).</summary>
    Public Function Run(batch As String, params As Dictionary(Of String, Object)) As List(Of Result)
        Dim results As New List(Of Result)
        Try
            ' Any error ends the batch here, while SQL Server goes on to the next statement after
            ' many statement-level errors, such as a constraint violation.
            For Each stmt In TSql.SplitBatch(batch)
                Dim sql = TSql.Rewrite(stmt, AddressOf IdentCurrent)
                If Trace Then Console.WriteLine("SQL> " & String.Concat(stmt).Trim() & If(sql Is Nothing, "", "  =>  " & sql))
                If sql IsNot Nothing Then results.Add(RunOne(sql, TSql.FirstWord(stmt), params))
            Next
        Catch ex As Exception
            results.Add(Failure(ex))
        End Try
        Return results
    End Function

    Private Function RunOne(sql As String, first As String, params As Dictionary(Of String, Object)) As Result
        Dim res As New Result
        Using cmd = con.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then
                For Each p In params
                    cmd.Parameters.Add(New SqliteParameter(p.Key, If(p.Value, DBNull.Value)))
                Next
            End If
            Using r = cmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    res.CurCmd = &HC1
                    Dim decl(r.FieldCount - 1) As String
                    For i = 0 To r.FieldCount - 1 : decl(i) = r.GetDataTypeName(i) : Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For i = 0 To r.FieldCount - 1
                            If r.IsDBNull(i) Then
                                row(i) = Nothing
                            Else
                                Try
                                    row(i) = r.GetValue(i)
                                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                                    row(i) = r.GetString(i)
                                End Try
                            End If
                        Next
                        res.Rows.Add(row)
                    End While
                    res.Columns = New List(Of Column)
                    For i = 0 To r.FieldCount - 1
                        Dim col = i
                        res.Columns.Add(ColumnFor(r.GetName(i), decl(i), res.Rows.Select(Function(x) x(col))))
                        For Each row In res.Rows
                            row(i) = Coerce(row(i), res.Columns(i))
                        Next
                    Next
                    res.Count = res.Rows.Count
                Else
                    r.Close()
                    Select Case first
                        Case "INSERT" : res.CurCmd = &HC3 : res.Count = r.RecordsAffected
                        Case "DELETE" : res.CurCmd = &HC4 : res.Count = r.RecordsAffected
                        Case "UPDATE" : res.CurCmd = &HC5 : res.Count = r.RecordsAffected
                    End Select
                End If
            End Using
        End Using
        Return res
    End Function

    ''' <summary>The SQL Server type of a result column: from its declared type, else from its values.</summary>
    Private Shared Function ColumnFor(name As String, decl As String, values As IEnumerable(Of Object)) As Column
        Dim c As New Column With {.Name = name, .Type = SqlType.NVarChar}
        Dim d = If(decl, "").ToLowerInvariant()
        Dim m = Regex.Match(d, "\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)")
        If d = "" Then
            Dim vs = values.Where(Function(v) v IsNot Nothing).ToList()
            ' Without a declared type the column type follows the returned values, so one query
            ' can give int in one run and bigint or nvarchar in another; SQL Server fixes result
            ' types from the query alone.
            If vs.Count > 0 AndAlso vs.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Boolean) Then
                c.Type = SqlType.Int
                If vs.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then c.Size = 8
            ElseIf vs.Count > 0 AndAlso vs.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                c.Type = SqlType.Float
            ElseIf vs.Count > 0 AndAlso vs.All(Function(v) TypeOf v Is Date OrElse (TypeOf v Is String AndAlso IsoDate.IsMatch(CStr(v)))) Then
                c.Type = SqlType.DateTime
            ElseIf vs.Any(Function(v) TypeOf v Is String AndAlso CStr(v).Length > 4000) Then
                c.Type = SqlType.NVarMax
            End If
        ElseIf d.Contains("bigint") Then
            c.Type = SqlType.Int : c.Size = 8
        ElseIf d.Contains("date") OrElse d.Contains("time") Then
            c.Type = SqlType.DateTime
        ElseIf d.Contains("int") Then
            c.Type = SqlType.Int : c.Size = If(d.Contains("smallint"), 2, If(d.Contains("tinyint"), 1, 4))
        ElseIf d.StartsWith("bit") OrElse d.StartsWith("bool") Then
            c.Type = SqlType.Bit
        ElseIf d.StartsWith("dec") OrElse d.StartsWith("numeric") Then
            c.Type = SqlType.Dec
            If m.Success Then c.Prec = CByte(m.Groups(1).Value) : c.Scale = CByte(If(m.Groups(2).Success, m.Groups(2).Value, "0"))
        ElseIf d.Contains("float") OrElse d.Contains("real") OrElse d.Contains("double") Then
            c.Type = SqlType.Float
        ElseIf d.Contains("text") OrElse (m.Success AndAlso CLng(m.Groups(1).Value) > 4000) Then
            c.Type = SqlType.NVarMax
        End If
        Return c
    End Function

    ''' <summary>A value as the .NET type that the column's TDS writer expects (Nothing for NULL).</summary>
    Private Shared Function Coerce(v As Object, c As Column) As Object
        If v Is Nothing Then Return Nothing
        Dim inv = CultureInfo.InvariantCulture
        Select Case c.Type
            Case SqlType.Int : Return If(TypeOf v Is Boolean, If(CBool(v), 1L, 0L), System.Convert.ToInt64(v, inv))
            Case SqlType.Bit
                If TypeOf v Is String Then Return CStr(v) = "1" OrElse String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase)
                Return System.Convert.ToDouble(v, inv) <> 0
            Case SqlType.Float : Return System.Convert.ToDouble(v, inv)
            Case SqlType.Dec : Return System.Convert.ToDecimal(v, inv)
            Case SqlType.DateTime : Return If(TypeOf v Is Date, v, ParseDate(System.Convert.ToString(v, inv)))
            Case Else
                ' Dates in text columns take the yyyy-MM-dd HH:mm:ss.fff form, unlike SQL Server's
                ' default datetime-to-text conversion (style 0), which puts the month name first.
                If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
                Return System.Convert.ToString(v, inv)
        End Select
    End Function

    ''' <summary>Text in a datetime column as SQL Server reads it: '' is 1900-01-01, else ISO or US form.</summary>
    Public Shared Function ParseDate(s As String) As Date
        If s.Trim() = "" Then Return New Date(1900, 1, 1)
        Dim d As Date
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
           Date.TryParse(s, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, d) Then Return d
        Throw New FormatException("Conversion failed when converting date and/or time from character string.")
    End Function

    ''' <summary>IDENT_CURRENT('table'): the last identity value, the seed 1 for an identity table that has had
    ''' no rows, NULL for a table without identity or an unknown table.</summary>
    Private Function IdentCurrent(table As String) As String
        Using cmd = con.CreateCommand()
            cmd.Parameters.Add(New SqliteParameter("@t", table))
            cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE name = 'sqlite_sequence'"
            If CLng(cmd.ExecuteScalar()) > 0 Then
                cmd.CommandText = "SELECT seq FROM sqlite_sequence WHERE name = @t COLLATE NOCASE"
                Dim seq = cmd.ExecuteScalar()
                If seq IsNot Nothing AndAlso Not IsDBNull(seq) Then Return CStr(seq)
            End If
            cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = @t COLLATE NOCASE AND sql LIKE '%AUTOINCREMENT%'"
            Return If(CLng(cmd.ExecuteScalar()) > 0, "1", "NULL")
        End Using
    End Function

    ''' <summary>An error as SQL Server words it where SQLite's message has a SQL Server counterpart.</summary>
    Public Shared Function Failure(ex As Exception) As Result
        ' Errors with no mapping below keep SQLite's wording and get number 50000, which SQL
        ' Server reserves for user-raised messages.
        Dim msg = ex.Message.Split(ControlChars.Lf).Last().Trim(), n = 50000
        Dim m = Regex.Match(msg, "^no such table: (?:main\.)?(.*)$")
        If m.Success Then msg = "Invalid object name '" & m.Groups(1).Value & "'." : n = 208
        m = Regex.Match(msg, "^no such column: (.*)$")
        If m.Success Then msg = "Invalid column name '" & m.Groups(1).Value & "'." : n = 207
        m = Regex.Match(msg, "^near ""(.*)"": syntax error$")
        If m.Success Then msg = "Incorrect syntax near '" & m.Groups(1).Value & "'." : n = 102
        If msg.StartsWith("Conversion failed") Then n = 241
        Return New Result With {.Err = msg, .ErrNo = n}
    End Function
End Class
