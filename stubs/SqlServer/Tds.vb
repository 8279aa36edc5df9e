' Stand-in for SQL Server used by this project's examples and tests:
' the server side of the TDS protocol (prelogin, login, SQL batches, sp_executesql RPCs, results, errors).
Public Class TdsConnection
    Public Shared User As String = "sa", Password As String = "", DefaultDb As String = "Warehouse"
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private packetSize As Integer = 4096
    Private session As SqlSession
    Private buf As New MemoryStream
    Private w As New BinaryWriter(buf, Encoding.Unicode)

    Public Sub New(c As TcpClient)
        client = c
        net = c.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    ' The client's prelogin options are never read, so the same reply goes out
                    ' whatever the client asked for. SQL Server negotiates encryption and the
                    ' other options from them.
                    Case &H12 : Prelogin()
                    Case &H10 : If Not Login(msg) Then Exit Do
                    Case 1 : Batch(msg)
                    Case 3 : Rpc(msg)
                    ' Attention is answered at once with a DONE carrying the
                    ' attention-acknowledged bit (0x20), and nothing is cancelled. Each request
                    ' has already finished before the next message is read, whereas SQL Server
                    ' stops the running request.
                    Case 6 : Done(&HFD, &H20, 0) : Flush()
                    Case 14 : Transaction(msg)
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("connection error: " & ex.ToString())
        Finally
            session?.Dispose()
            client.Close()
        End Try
    End Sub

    ' ---- packets ----
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim all As New MemoryStream
        Dim hdr(7) As Byte
        Do
            If Not ReadFull(hdr, 8) Then Return Nothing
            type = hdr(0)
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(len - 9) As Byte
            If Not ReadFull(body, len - 8) Then Return Nothing
            all.Write(body, 0, body.Length)
            If (hdr(1) And 1) <> 0 Then Return all.ToArray()
        Loop
    End Function

    Private Function ReadFull(b As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim r = net.Read(b, got, n - got)
            If r <= 0 Then Return False
            got += r
        End While
        Return True
    End Function

    ' Sends the buffered tokens as one tabular-result message, split into packets.
    Private Sub Flush()
        Dim data = buf.ToArray()
        buf.SetLength(0)
        Dim off = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - off)
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(off + n >= data.Length, 1, 0)
            p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            p(6) = CByte(id And &HFF)
            Array.Copy(data, off, p, 8, n)
            net.Write(p, 0, p.Length)
            off += n : id += 1
        Loop While off < data.Length
        net.Flush()
    End Sub

    ' ---- token helpers ----
    Private Sub BVarChar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub USVarChar(s As String)
        w.Write(CUShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub Done(token As Byte, status As Integer, count As Long, Optional curCmd As Integer = 0)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Sub EnvChange(type As Byte, newVal As Byte(), oldVal As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + newVal.Length + oldVal.Length))
        w.Write(type) : w.Write(CByte(newVal.Length \ If(type = 7 OrElse type >= 8, 1, 2))) : w.Write(newVal)
        w.Write(CByte(oldVal.Length \ If(type = 7 OrElse type >= 8, 1, 2))) : w.Write(oldVal)
    End Sub

    Private Sub ErrorToken(number As Integer, cls As Byte, text As String)
        Dim body As New MemoryStream
        Dim bw As New BinaryWriter(body)
        bw.Write(number) : bw.Write(CByte(1)) : bw.Write(cls)
        bw.Write(CUShort(text.Length)) : bw.Write(Encoding.Unicode.GetBytes(text))
        bw.Write(CByte(0)) : bw.Write(CByte(0)) : bw.Write(1)
        w.Write(CByte(&HAA)) : w.Write(CUShort(body.Length)) : w.Write(body.ToArray())
    End Sub

    ' ---- login ----
    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS; then terminator
        Dim opts = {New Byte() {16, 0, 15, &HA0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens = New Byte() {0, 1, 2, 4}
        Dim off = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.Write(tokens(i)) : w.Write(CByte(off >> 8)) : w.Write(CByte(off And &HFF))
            w.Write(CByte(0)) : w.Write(CByte(opts(i).Length))
            off += opts(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In opts : w.Write(o) : Next
        Flush()
    End Sub

    Private Shared Function LoginString(m As Byte(), at As Integer, Optional pwd As Boolean = False) As String
        Dim off = BitConverter.ToUInt16(m, at), len = BitConverter.ToUInt16(m, at + 2) * 2
        Dim b(len - 1) As Byte
        Array.Copy(m, off, b, 0, len)
        If pwd Then
            For i = 0 To len - 1
                Dim x = b(i) Xor &HA5
                b(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    Private Function Login(m As Byte()) As Boolean
        Dim size = BitConverter.ToInt32(m, 8)
        If size >= 512 AndAlso size <= 32767 Then packetSize = size
        Dim userName = LoginString(m, 40), pwd = LoginString(m, 44, True), db = LoginString(m, 68)
        ' Only the single user and password given on the command line are accepted. SQL Server
        ' checks the login against its own logins.
        If userName <> User OrElse pwd <> Password Then
            ErrorToken(18456, 14, $"Login failed for user '{userName}'.")
            Done(&HFD, 2, 0) : Flush()
            Return False
        End If
        If db = "" Then db = DefaultDb
        Try
            session = New SqlSession(db)
        Catch ex As Exception
            ErrorToken(4060, 11, $"Cannot open database ""{db}"" requested by the login. The login failed. ({ex.Message})")
            Done(&HFD, 2, 0) : Flush()
            Return False
        End Try
        EnvChange(1, Encoding.Unicode.GetBytes(db), Encoding.Unicode.GetBytes("master"))
        EnvChange(7, Collation, New Byte() {})
        EnvChange(2, Encoding.Unicode.GetBytes("us_english"), New Byte() {})
        ' LOGINACK: interface SQL, TDS 7.4, program name, version 16.0
        Dim name = "SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4}) : BVarChar(name) : w.Write(New Byte() {16, 0, 15, &HA0})
        EnvChange(4, Encoding.Unicode.GetBytes(packetSize.ToString()), Encoding.Unicode.GetBytes("4096"))
        If (m(27) And &H10) <> 0 Then w.Write(CByte(&HAE)) : w.Write(CByte(&HFF))
        Done(&HFD, 0, 0) : Flush()
        Return True
    End Function

    ' ---- requests ----
    Private Shared Function SkipHeaders(m As Byte()) As Integer
        Return If(m.Length >= 4, BitConverter.ToInt32(m, 0), 0)
    End Function

    Private Sub Batch(m As Byte())
        Dim off = SkipHeaders(m)
        Run(Encoding.Unicode.GetString(m, off, m.Length - off), Nothing, False)
    End Sub

    Private Sub Rpc(m As Byte())
        Dim r As New BinaryReader(New MemoryStream(m), Encoding.Unicode)
        r.BaseStream.Position = SkipHeaders(m)
        Dim nameLen = r.ReadUInt16()
        Dim proc As String
        If nameLen = &HFFFF Then
            Dim id = r.ReadUInt16()
            proc = If(id = 10, "sp_executesql", "#" & id)
        Else
            proc = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < m.Length
            Dim b = r.ReadByte()
            If b = &H80 OrElse b = &HFF OrElse b = &HFE Then Exit While ' further batched RPCs are not supported
            Dim pname = Encoding.Unicode.GetString(r.ReadBytes(b * 2))
            r.ReadByte() ' status flags
            values.Add(New KeyValuePair(Of String, Object)(pname, TdsValue.Read(r)))
        End While
        ' Only sp_executesql is served, and any other procedure name gets error 2812. SQL Server
        ' would run a stored procedure that exists.
        If Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            ErrorToken(2812, 16, $"Could not find stored procedure '{proc}'.")
            Done(&HFE, 2, 0) : Flush()
            Return
        End If
        Dim ps As New Dictionary(Of String, Object)
        ' The loop starts at 2, so the second sp_executesql argument, the parameter declaration
        ' list, is skipped and no declared types are applied. SQL Server uses that list to type
        ' the parameters.
        For i = 2 To values.Count - 1
            ps(values(i).Key) = values(i).Value
        Next
        Run(CStr(values(0).Value), ps, True)
    End Sub

    Private Sub Run(sql As String, ps As Dictionary(Of String, Object), isProc As Boolean)
        Dim results As New List(Of ResultSet)
        Dim affected = -1
        Dim err As String = Nothing
        Try
            affected = session.Execute(sql, ps, results)
        Catch ex As Exception
            err = ex.Message
        End Try
        Dim doneTok As Byte = If(isProc, &HFF, &HFD)
        For i = 0 To results.Count - 1
            WriteResult(results(i))
            Dim last = i = results.Count - 1 AndAlso affected < 0 AndAlso err Is Nothing AndAlso Not isProc
            Done(doneTok, &H10 Or If(last, 0, 1), results(i).Rows.Count, &HC1)
        Next
        If err IsNot Nothing Then
            ' Errors are numbered 102 when the SQLite message mentions a syntax error and 50000
            ' otherwise. SQL Server reports the specific number for each error.
            ErrorToken(If(err.Contains("syntax error"), 102, 50000), 16, err)
            Done(doneTok, 2 Or If(isProc, 1, 0), 0)
        ElseIf affected >= 0 OrElse results.Count = 0 Then
            Done(doneTok, If(affected >= 0, &H10, 0) Or If(isProc, 1, 0), Math.Max(affected, 0))
        End If
        If isProc Then
            w.Write(CByte(&H79)) : w.Write(If(err Is Nothing, 0, -6))
            Done(&HFE, If(err Is Nothing, 0, 2), 0)
        End If
        Flush()
    End Sub

    Private Sub WriteResult(rs As ResultSet)
        Dim n = rs.Names.Count
        Dim isMax(n - 1) As Boolean
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            Dim c = i
            w.Write(0) : w.Write(CUShort(1)) ' user type, flags: nullable
            Select Case rs.Kinds(i)
                Case Kind.Bit : w.Write(New Byte() {&H68, 1})
                Case Kind.Int : w.Write(New Byte() {&H26, 4})
                Case Kind.BigInt : w.Write(New Byte() {&H26, 8})
                Case Kind.Float : w.Write(New Byte() {&H6D, 8})
                Case Kind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case Kind.Binary
                    ' The choice between a max type and an 8000-byte type is made from the data in
                    ' this result. SQL Server sends the column's declared length.
                    isMax(i) = rs.Rows.Any(Function(r) r(c) IsNot Nothing AndAlso CType(r(c), Byte()).Length > 8000)
                    w.Write(CByte(&HA5)) : w.Write(CUShort(If(isMax(i), &HFFFF, 8000)))
                Case Else
                    isMax(i) = rs.Rows.Any(Function(r) r(c) IsNot Nothing AndAlso CStr(r(c)).Length > 4000)
                    w.Write(CByte(&HE7)) : w.Write(CUShort(If(isMax(i), &HFFFF, 8000))) : w.Write(Collation)
            End Select
            BVarChar(rs.Names(i))
        Next
        For Each row In rs.Rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = row(i)
                Select Case rs.Kinds(i)
                    Case Kind.Bit : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
                    Case Kind.Int : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CInt(v))
                    Case Kind.BigInt : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(v))
                    Case Kind.Float : If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CDbl(v))
                    Case Kind.DateTime
                        If v Is Nothing Then
                            w.Write(CByte(0))
                        Else
                            Dim d = CDate(v), baseDay = New Date(1900, 1, 1)
                            w.Write(CByte(8)) : w.Write(CInt((d.Date - baseDay).TotalDays))
                            w.Write(CUInt(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
                        End If
                    Case Else
                        Dim bytes = If(v Is Nothing, Nothing, If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v))))
                        If isMax(i) Then
                            If bytes Is Nothing Then
                                w.Write(ULong.MaxValue)
                            Else
                                w.Write(CULng(bytes.Length))
                                If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                                w.Write(0)
                            End If
                        ElseIf bytes Is Nothing Then
                            w.Write(CUShort(&HFFFF))
                        Else
                            w.Write(CUShort(bytes.Length)) : w.Write(bytes)
                        End If
                End Select
            Next
        Next
    End Sub

    ' Transaction manager requests (BeginTransaction / Commit / Rollback).
    Private Sub Transaction(m As Byte())
        Dim req = BitConverter.ToUInt16(m, SkipHeaders(m))
        ' The transaction descriptor is always 1 here. SQL Server hands out a distinct descriptor
        ' for each transaction.
        Dim desc = BitConverter.GetBytes(1L)
        Try
            ' Requests other than begin (5), commit (7) and rollback (8) run nothing and are
            ' simply answered with a DONE.
            Dim sql = If(req = 5, "BEGIN", If(req = 7, "COMMIT", If(req = 8, "ROLLBACK", Nothing)))
            If sql IsNot Nothing Then session.Execute(sql, Nothing, New List(Of ResultSet))
            If req = 5 Then EnvChange(8, desc, New Byte() {})
            If req = 7 Then EnvChange(9, New Byte() {}, desc)
            If req = 8 Then EnvChange(10, New Byte() {}, desc)
            Done(&HFD, 0, 0)
        Catch ex As Exception
            ErrorToken(50000, 16, ex.Message) : Done(&HFD, 2, 0)
        End Try
        Flush()
    End Sub
End Class
