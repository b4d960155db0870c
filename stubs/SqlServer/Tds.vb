' Stand-in for Microsoft SQL Server: one client connection speaking TDS 7.x ([MS-TDS]) to SqlClient:
' PRELOGIN (no encryption), LOGIN7 (an SSPI token is accepted unchecked), SQL batches, RPC sp_executesql,
' attention; answers with SQL Server's tokens.
Imports System.Net.Sockets

Public Class Session
    Private ReadOnly sock As Socket, stream As NetworkStream
    Private packetSize As Integer = 4096
    Private db As Store, dbName As String
    Private ReadOnly w As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Latin As Encoding = Encoding.GetEncoding(28591)

    Public Sub New(s As Socket)
        sock = s : stream = New NetworkStream(s, True)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Batch(msg)
                    Case &H3 : Rpc(msg)
                    ' The request has already run to completion, so the attention is only
                    ' acknowledged, while SQL Server cancels a request that is still running.
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                    Case Else : Throw New IOException("unsupported TDS packet type " & type)
                End Select
                Send()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.WriteLine("connection failed: " & ex.ToString())
        Finally
            If db IsNot Nothing Then db.Dispose()
            stream.Dispose()
        End Try
    End Sub

    ' ---- packets ----
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim all As New MemoryStream(), h(7) As Byte, first = True
        Do
            If Not ReadFully(h) Then Return Nothing
            Dim body(((CInt(h(2)) << 8) Or h(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            all.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return all.ToArray()
        Loop
    End Function

    Private Function ReadFully(buf As Byte()) As Boolean
        Dim n = 0
        While n < buf.Length
            Dim k = stream.Read(buf, n, buf.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ''' <summary>Sends what the token writer holds as one tabular-result message, split into packets.</summary>
    Private Sub Send()
        Dim ms = DirectCast(w.BaseStream, MemoryStream), data = ms.ToArray(), pos = 0, id = 1
        ms.SetLength(0)
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos), last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = CByte(If(last, 1, 0)) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255)
            p(6) = CByte(id And 255)
            Array.Copy(data, pos, p, 8, n)
            stream.Write(p, 0, p.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ' ---- token writers ----
    Private Sub BVarChar(s As String)
        w.Write(CByte(s.Length)) : w.Write(s.ToCharArray())
    End Sub

    Private Sub Token(type As Byte, body As Action(Of BinaryWriter))
        Dim ms As New MemoryStream(), bw As New BinaryWriter(ms, Encoding.Unicode)
        body(bw) : bw.Flush()
        w.Write(type) : w.Write(CUShort(ms.Length)) : w.Write(ms.ToArray())
    End Sub

    Private Sub EnvChange(kind As Byte, newValue As Byte(), oldValue As Byte(), Optional binary As Boolean = False)
        Token(&HE3, Sub(b)
                        b.Write(kind)
                        b.Write(CByte(If(binary, newValue.Length, newValue.Length \ 2))) : b.Write(newValue)
                        b.Write(CByte(If(binary, oldValue.Length, oldValue.Length \ 2))) : b.Write(oldValue)
                    End Sub)
    End Sub

    Private Sub EnvChange(kind As Byte, newValue As String, oldValue As String)
        EnvChange(kind, Encoding.Unicode.GetBytes(newValue), Encoding.Unicode.GetBytes(oldValue))
    End Sub

    Private Sub Done(tok As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(tok) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(CULng(Math.Max(count, 0)))
    End Sub

    Private Sub [Error](message As String, number As Integer)
        Token(&HAA, Sub(b)
                        ' Severity is always 16 and state 1, with a fixed server name and line
                        ' number 1, where SQL Server reports each error's own severity, state,
                        ' instance name and line.
                        b.Write(number) : b.Write(CByte(1)) : b.Write(CByte(16))
                        b.Write(CUShort(message.Length)) : b.Write(message.ToCharArray())
                        b.Write(CByte(8)) : b.Write("ZALTEFEN".ToCharArray()) : b.Write(CByte(0)) : b.Write(1)
                    End Sub)
    End Sub

    ' ---- login ----
    Private Sub Prelogin()
        ' Options VERSION, ENCRYPTION (NOT_SUP), INSTOPT, MARS (off); data follows the 21-byte option table.
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(m As Byte())
        Dim field = Function(off As Integer) Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, off), 2 * BitConverter.ToUInt16(m, off + 2))
        dbName = field(68) : If dbName = "" Then dbName = "master"
        Dim requested = BitConverter.ToInt32(m, 8)
        Try
            db = New Store(dbName)
        Catch ex As Exception
            [Error]("Cannot open database """ & dbName & """ requested by the login. " & ex.Message, 4060)
            Done(&HFD, 2, 0, 0) : Return
        End Try
        ' No credential is checked: user name, password and any SSPI token are ignored, where SQL
        ' Server rejects a failed login with error 18456.
        Console.WriteLine("login: database " & dbName & If(BitConverter.ToUInt16(m, 80) > 0, " (SSPI token accepted)", ""))
        EnvChange(1, dbName, "master")
        EnvChange(7, Collation, New Byte() {}, True)
        EnvChange(2, "us_english", "")
        EnvChange(4, requested.ToString(), packetSize.ToString())
        Token(&HAD, Sub(b)
                        ' The client's requested TDS version is echoed back as the server's,
                        ' whereas SQL Server answers with a version it chose itself.
                        b.Write(CByte(1)) : b.Write(New Byte() {m(7), m(6), m(5), m(4)})
                        b.Write(CByte(20)) : b.Write("Microsoft SQL Server".ToCharArray())
                        b.Write(New Byte() {15, 0, 7, &HD0})
                    End Sub)
        Done(&HFD, 0, 0, 0)
        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
    End Sub

    ' ---- requests ----
    Private Sub Batch(m As Byte())
        Dim h = BitConverter.ToInt32(m, 0)
        WriteResults(db.Run(Encoding.Unicode.GetString(m, h, m.Length - h), Nothing), &HFD)
    End Sub

    Private Sub Rpc(m As Byte())
        Dim pos = BitConverter.ToInt32(m, 0)
        While pos < m.Length
            Dim n = BitConverter.ToUInt16(m, pos), name As String
            pos += 2
            If n = &HFFFF Then
                ' Only procedure id 10 (sp_executesql) is known; calls by other ids, such as
                ' sp_prepare or sp_execute, get error 2812, unlike SQL Server.
                name = If(BitConverter.ToUInt16(m, pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(m, pos)) : pos += 2
            Else
                name = Encoding.Unicode.GetString(m, pos, 2 * n) : pos += 2 * n
            End If
            pos += 2
            Dim values As New List(Of Object), names As New List(Of String)
            While pos < m.Length AndAlso m(pos) <> &H80 AndAlso m(pos) <> &HFF
                names.Add(Encoding.Unicode.GetString(m, pos + 1, 2 * m(pos)).ToLowerInvariant())
                pos += 2 + 2 * m(pos)
                values.Add(ReadValue(m, pos))
            End While
            pos += 1
            If name.ToLowerInvariant().EndsWith("sp_executesql") AndAlso values.Count > 0 Then
                Dim params As New Dictionary(Of String, Object)
                ' The parameter declaration string (values(1)) is skipped, so values bind with the
                ' types they arrived in; output parameters are never sent back.
                For i = 2 To values.Count - 1 : params(names(i)) = values(i) : Next
                WriteResults(db.Run(CStr(values(0)), params), &HFF)
                w.Write(CByte(&H79)) : w.Write(0)
            Else
                [Error]("Could not find stored procedure '" & name & "'.", 2812)
            End If
            Done(&HFE, If(pos < m.Length, 1, 0), &HE0, 0)
        End While
    End Sub

    ''' <summary>Result sets and counts as DONE (batch) or DONEINPROC (RPC) tokens; an error ends them.</summary>
    Private Sub WriteResults(results As List(Of Result), doneToken As Byte)
        For k = 0 To results.Count - 1
            Dim r = results(k), more = If(k < results.Count - 1 OrElse doneToken = &HFF, 1, 0)
            If r.Err IsNot Nothing Then
                [Error](r.Err, r.ErrNo) : Done(doneToken, 2 Or more, 0, 0) : Return
            End If
            If r.Columns IsNot Nothing Then
                w.Write(CByte(&H81)) : w.Write(CUShort(r.Columns.Count))
                For Each c In r.Columns
                    ' Every column is reported as nullable with user type 0, whatever the table
                    ' declares, unlike SQL Server's column metadata.
                    w.Write(0) : w.Write(CUShort(1)) : TypeInfo(c) : BVarChar(Left(c.Name, 128))
                Next
                For Each row In r.Rows
                    w.Write(CByte(&HD1))
                    For i = 0 To row.Length - 1 : Value(r.Columns(i), row(i)) : Next
                Next
            End If
            Done(doneToken, more Or If(r.Count >= 0, &H10, 0), r.CurCmd, r.Count)
        Next
        If results.Count = 0 AndAlso doneToken = &HFD Then Done(&HFD, 0, 0, 0)
    End Sub

    Private Shared Function DecLen(prec As Integer) As Byte
        Return CByte(If(prec <= 9, 5, If(prec <= 19, 9, If(prec <= 28, 13, 17))))
    End Function

    Private Sub TypeInfo(c As Column)
        Select Case c.Type
            Case SqlType.Int : w.Write(New Byte() {&H26, CByte(c.Size)})
            Case SqlType.Bit : w.Write(New Byte() {&H68, 1})
            Case SqlType.Float : w.Write(New Byte() {&H6D, 8})
            Case SqlType.Dec : w.Write(New Byte() {&H6A, DecLen(c.Prec), c.Prec, c.Scale})
            Case SqlType.DateTime : w.Write(New Byte() {&H6F, 8})
            ' Every text column goes out as nvarchar(4000) or nvarchar(max) in this collation,
            ' whatever its declared type and length.
            Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(If(c.Type = SqlType.NVarMax, &HFFFF, 8000))) : w.Write(Collation)
        End Select
    End Sub

    Private Sub Value(c As Column, v As Object)
        If v Is Nothing Then
            If c.Type = SqlType.NVarMax Then
                w.Write(ULong.MaxValue)
            ElseIf c.Type = SqlType.NVarChar Then
                w.Write(UShort.MaxValue)
            Else
                w.Write(CByte(0))
            End If
            Return
        End If
        Select Case c.Type
            Case SqlType.Int
                w.Write(CByte(c.Size))
                Select Case c.Size
                    Case 1 : w.Write(CByte(v))
                    Case 2 : w.Write(CShort(v))
                    Case 4 : w.Write(CInt(v))
                    Case Else : w.Write(CLng(v))
                End Select
            Case SqlType.Bit : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case SqlType.Float : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case SqlType.Dec
                Dim d = Decimal.Round(CDec(v), c.Scale), bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ c.Scale)))
                Dim len = DecLen(c.Prec)
                w.Write(len) : w.Write(CByte(If(d < 0, 0, 1)))
                For i = 0 To (len - 1) \ 4 - 1 : w.Write(If(i < 3, bits(i), 0)) : Next
            Case SqlType.DateTime
                Dim d = CDate(v), base = New Date(1900, 1, 1)
                w.Write(CByte(8)) : w.Write(CInt((d.Date - base).TotalDays))
                w.Write(CUInt(Math.Min(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
            Case SqlType.NVarChar
                Dim b = Encoding.Unicode.GetBytes(Left(CStr(v), 4000))
                w.Write(CUShort(b.Length)) : w.Write(b)
            Case SqlType.NVarMax
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                w.Write(CULng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub

    ''' <summary>One RPC parameter value (TYPE_INFO + data) as a value SQLite binds: Long, Double, String,
    ''' or Nothing. Dates become 'yyyy-MM-dd HH:mm:ss.fff' text, bits 0/1.</summary>
    Private Shared Function ReadValue(m As Byte(), ByRef pos As Integer) As Object
        Dim t = m(pos), start = pos, p = pos + 1, len As Integer
        Select Case t
            Case &H30, &H32 : len = 1
            Case &H34 : len = 2
            Case &H38, &H3A : len = 4
            Case &H7F, &H3E, &H3D : len = 8
            Case &H26, &H68, &H6D, &H6F : p += 1 : len = m(p) : p += 1
            Case &H6A, &H6C : p += 3 : len = m(p) : p += 1
            ' Non-Unicode text is decoded as Latin-1 rather than with the collation's code page
            ' 1252, so bytes 0x80 to 0x9F differ.
            Case &HE7, &HEF, &HA7, &HAF
                Dim max = BitConverter.ToUInt16(m, p) : p += 7
                Dim data As Byte() = Nothing
                If max = &HFFFF Then
                    If BitConverter.ToUInt64(m, p) <> ULong.MaxValue Then
                        p += 8 : Dim ms As New MemoryStream()
                        Do
                            Dim n = BitConverter.ToInt32(m, p) : p += 4
                            If n = 0 Then Exit Do
                            ms.Write(m, p, n) : p += n
                        Loop
                        data = ms.ToArray()
                    Else
                        p += 8
                    End If
                Else
                    Dim n = BitConverter.ToUInt16(m, p) : p += 2
                    If n <> &HFFFF Then data = New Byte(n - 1) {} : Array.Copy(m, p, data, 0, n) : p += n
                End If
                pos = p
                If data Is Nothing Then Return Nothing
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode, Latin).GetString(data)
            Case Else
                ' Types such as uniqueidentifier, varbinary, date or datetime2 are refused here,
                ' while SQL Server accepts them as parameters.
                Throw New NotSupportedException("parameter type 0x" & Hex(t) & " is not supported")
        End Select
        pos = p + len
        If len = 0 Then Return Nothing
        Select Case t
            Case &H26, &H30, &H34, &H38, &H7F, &H68, &H32
                Select Case len
                    Case 1 : Return CLng(m(p))
                    Case 2 : Return CLng(BitConverter.ToInt16(m, p))
                    Case 4 : Return CLng(BitConverter.ToInt32(m, p))
                    Case Else : Return BitConverter.ToInt64(m, p)
                End Select
            Case &H6D, &H3E : Return BitConverter.ToDouble(m, p)
            Case &H6A, &H6C
                Dim b(11) As Byte
                Array.Copy(m, p + 1, b, 0, Math.Min(12, len - 1))
                Dim d As New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), m(p) = 0, m(start + 3))
                ' Decimal parameters become Double, so digits beyond what a Double holds are lost,
                ' where SQL Server keeps the exact value.
                Return CDbl(d)
            Case Else ' datetime / smalldatetime
                If len = 4 Then Return IsoDate(New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, p)).AddMinutes(BitConverter.ToUInt16(m, p + 2)))
                Return IsoDate(New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(m, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, p + 4) / 0.3)))
        End Select
    End Function

    Private Shared Function IsoDate(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Class
