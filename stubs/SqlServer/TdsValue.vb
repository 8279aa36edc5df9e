' Stand-in for SQL Server used by this project's examples and tests:
' decodes a TYPE_INFO + value pair (RPC parameter) into a value SQLite can bind.
Public Module TdsValue
    Public Function Read(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H30 : Return CLng(r.ReadByte())
            Case &H32 : Return CLng(r.ReadByte())
            Case &H34 : Return CLng(r.ReadInt16())
            Case &H38 : Return CLng(r.ReadInt32())
            Case &H7F : Return r.ReadInt64()
            Case &H3B : Return CDbl(r.ReadSingle())
            Case &H3E : Return r.ReadDouble()
            Case &H3D : Return DateText(OldDate(r.ReadInt32(), r.ReadUInt32()))
            Case &H3C : Return Money(r.ReadInt32(), r.ReadUInt32())
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMN GUID
                r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return Nothing
                Select Case t
                    Case &H26 : Return If(len = 1, CLng(r.ReadByte()), If(len = 2, CLng(r.ReadInt16()), If(len = 4, CLng(r.ReadInt32()), r.ReadInt64())))
                    Case &H68 : Return CLng(r.ReadByte())
                    Case &H6D : Return If(len = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                    Case &H6E : Return If(len = 4, CDbl(r.ReadInt32()) / 10000, Money(r.ReadInt32(), r.ReadUInt32()))
                    Case &H6F
                        If len = 4 Then Return DateText(New Date(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16()))
                        Return DateText(OldDate(r.ReadInt32(), r.ReadUInt32()))
                    Case Else : Return New Guid(r.ReadBytes(16)).ToString()
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim sign = r.ReadByte()
                Dim mag = r.ReadBytes(len - 1)
                Dim v As Decimal = 0
                For i = mag.Length - 1 To 0 Step -1
                    v = v * 256 + mag(i)
                Next
                v /= CDec(Math.Pow(10, scale))
                Return CDbl(If(sign = 0, -v, v))
            Case &H28 ' DATEN
                Dim len = r.ReadByte()
                If len = 0 Then Return Nothing
                Return DateText(New Date(1, 1, 1).AddDays(Int24(r)))
            Case &H29, &H2A, &H2B ' TIMEN DATETIME2N DATETIMEOFFSETN
                Dim scale = r.ReadByte(), len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim tlen = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim tb = r.ReadBytes(tlen)
                Dim ticks As Long = 0
                For i = tlen - 1 To 0 Step -1
                    ticks = ticks * 256 + tb(i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                ' A time value comes back as hh:mm:ss text, so any fraction of a second is
                ' dropped, while SQL Server's time type keeps up to seven fractional digits.
                If t = &H29 Then Return New TimeSpan(ticks).ToString("hh\:mm\:ss")
                Dim d = New Date(1, 1, 1).AddDays(Int24(r)).AddTicks(ticks)
                ' The offset minutes are added to the stored UTC time and then discarded, so the
                ' result is local time with no offset, unlike SQL Server's datetimeoffset, which
                ' keeps both.
                If t = &H2B Then d = d.AddMinutes(r.ReadInt16())
                Return DateText(d)
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' NVARCHAR VARCHAR NCHAR CHAR VARBINARY BINARY
                Dim maxLen = r.ReadUInt16()
                Dim isChar = t <> &HA5 AndAlso t <> &HAD
                If isChar Then r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLen = &HFFFF Then
                    bytes = ReadPlp(r)
                Else
                    Dim len = r.ReadUInt16()
                    bytes = If(len = &HFFFF, Nothing, r.ReadBytes(len))
                End If
                Return Decode(bytes, t)
            Case &H63, &H23, &H22 ' NTEXT TEXT IMAGE
                r.ReadInt32()
                If t <> &H22 Then r.ReadBytes(5)
                Dim len = r.ReadInt32()
                Return Decode(If(len = -1, Nothing, r.ReadBytes(len)), t)
            Case Else
                Throw New NotSupportedException($"parameter type 0x{t:X2} is not supported")
        End Select
    End Function

    Private Function Decode(bytes As Byte(), t As Byte) As Object
        If bytes Is Nothing Then Return Nothing
        If t = &HE7 OrElse t = &HEF OrElse t = &H63 Then Return Encoding.Unicode.GetString(bytes)
        ' Single-byte text is read as Latin-1 whatever collation came with it, whereas SQL Server
        ' decodes varchar, char and text by the collation's code page.
        If t = &HA7 OrElse t = &HAF OrElse t = &H23 Then Return Encoding.Latin1.GetString(bytes)
        Return bytes
    End Function

    Private Function ReadPlp(r As BinaryReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Exit Do
            ms.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return ms.ToArray()
    End Function

    Private Function Int24(r As BinaryReader) As Integer
        Dim b = r.ReadBytes(3)
        Return b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
    End Function

    Private Function OldDate(days As Integer, ticks300 As UInteger) As Date
        Return New Date(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(ticks300 * TimeSpan.TicksPerSecond / 300.0)))
    End Function

    Private Function Money(hi As Integer, lo As UInteger) As Double
        Return ((CLng(hi) << 32) Or lo) / 10000.0
    End Function

    ' Dates go to SQLite as ISO text, as the data is stored.
    Public Function DateText(d As Date) As String
        If d.TimeOfDay = TimeSpan.Zero Then Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        If d.Millisecond = 0 Then Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Module
