' Stand-in for SQL Server used by this project's examples and tests:
' one SQLite connection per client session, running translated T-SQL and buffering result sets.
Public Enum Kind
    Bit
    Int
    BigInt
    Float
    DateTime
    NVarChar
    Binary
End Enum

Public Class ResultSet
    Public Names As New List(Of String)
    Public Kinds As New List(Of Kind)
    Public Rows As New List(Of Object())
End Class

Public Class SqlSession
    Implements IDisposable
    Public Shared DataDir As String = "."
    Public ReadOnly Conn As SqliteConnection
    Public ReadOnly DbName As String
    Private ReadOnly attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly RxIsoDate As New Regex("^\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?)?$")

    Public Sub New(name As String)
        DbName = name
        Conn = New SqliteConnection("Data Source=" & DbPath(name) & ";Pooling=False")
        Conn.Open()
    End Sub

    ' DIR/name.db, matched case-insensitively against the files already there.
    Public Shared Function DbPath(name As String) As String
        For Each f In Directory.GetFiles(DataDir, "*.db")
            If String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
        Next
        Return Path.Combine(DataDir, name & ".db")
    End Function

    Private Function Prepare(sql As String) As String
        Dim dbs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim text = Translate.ToSqlite(sql, DbName, dbs)
        For Each d In dbs
            If attached.Contains(d) Then Continue For
            Using c = Conn.CreateCommand()
                c.CommandText = "ATTACH DATABASE $p AS """ & d.Replace("""", """""") & """"
                c.Parameters.AddWithValue("$p", DbPath(d))
                c.ExecuteNonQuery()
            End Using
            attached.Add(d)
        Next
        Return text
    End Function

    ''' <summary>Runs a T-SQL batch; result sets that completed go into results. Returns rows affected
    ''' by non-query statements (-1 when none). Throws on error (results keeps what came before).</summary>
    Public Function Execute(sql As String, params As IDictionary(Of String, Object), results As List(Of ResultSet)) As Integer
        Dim affected = -1
        For Each batch In Translate.SplitGo(sql)
            Using cmd = Conn.CreateCommand()
                cmd.CommandText = Prepare(batch)
                If params IsNot Nothing Then
                    For Each kv In params
                        cmd.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
                    Next
                End If
                Using rd = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then results.Add(ReadSet(rd))
                    Loop While rd.NextResult()
                    If rd.RecordsAffected >= 0 Then affected = Math.Max(affected, 0) + rd.RecordsAffected
                End Using
            End Using
        Next
        Return affected
    End Function

    Private Function ReadSet(rd As SqliteDataReader) As ResultSet
        Dim rs As New ResultSet
        Dim n = rd.FieldCount
        Dim decl(n - 1) As String
        Dim schema = rd.GetSchemaTable()
        For i = 0 To n - 1
            rs.Names.Add(rd.GetName(i))
            If Not CBool(schema.Rows(i)("IsExpression")) Then decl(i) = rd.GetDataTypeName(i)
        Next
        While rd.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                row(i) = rd.GetValue(i)
            Next
            rs.Rows.Add(row)
        End While
        For i = 0 To n - 1
            Dim k = ChooseKind(rs, i, decl(i))
            rs.Kinds.Add(k)
            For Each row In rs.Rows
                row(i) = Convert(row(i), k)
            Next
        Next
        Return rs
    End Function

    ''' <summary>
    ''' When no declared type fits, the kind is chosen from the values that came back. The same
    ''' query can therefore report different column types depending on its rows, and a column with
    ''' no non-null values falls back to NVarChar. SQL Server takes column types from the query's
    ''' metadata, not from its data.
    ''' </summary>
    Private Function ChooseKind(rs As ResultSet, col As Integer, decl As String) As Kind
        Dim vals = rs.Rows.Select(Function(r) r(col)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
        Dim d = If(decl, "").ToUpperInvariant()
        Dim allInt = vals.All(Function(v) TypeOf v Is Long)
        Dim allNum = vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double)
        Dim bigInt = vals.Any(Function(v) TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue))
        Dim allDate = vals.All(Function(v) TypeOf v Is String AndAlso RxIsoDate.IsMatch(CStr(v)))
        If d = "BIT" AndAlso allInt Then Return Kind.Bit
        If d = "BIGINT" AndAlso allInt Then Return Kind.BigInt
        ' An INT-declared column holding a value outside the Int32 range is reported as BigInt
        ' here. SQL Server would not store such a value in an int column in the first place.
        If (d = "INT" OrElse d = "INTEGER" OrElse d = "SMALLINT" OrElse d = "TINYINT") AndAlso allInt Then Return If(bigInt, Kind.BigInt, Kind.Int)
        ' DECIMAL, NUMERIC, MONEY and SMALLMONEY columns come back as Float in this stub. SQL
        ' Server sends them with their own exact numeric types.
        If {"FLOAT", "REAL", "DOUBLE", "MONEY", "DECIMAL", "NUMERIC", "SMALLMONEY", "DOUBLE PRECISION"}.Contains(d) AndAlso allNum Then Return Kind.Float
        If (d = "DATETIME" OrElse d = "DATE" OrElse d = "SMALLDATETIME" OrElse d = "DATETIME2") AndAlso allDate Then Return Kind.DateTime
        If d.Contains("CHAR") OrElse d.Contains("TEXT") Then Return Kind.NVarChar
        If d = "BLOB" OrElse d.Contains("BINARY") Then Return Kind.Binary
        ' no usable declared type: decide from the values
        If vals.Count = 0 Then Return Kind.NVarChar
        If vals.All(Function(v) TypeOf v Is Byte()) Then Return Kind.Binary
        If allInt Then Return If(bigInt, Kind.BigInt, Kind.Int)
        If allNum Then Return Kind.Float
        If allDate Then Return Kind.DateTime
        Return Kind.NVarChar
    End Function

    Private Shared Function Convert(v As Object, k As Kind) As Object
        If TypeOf v Is DBNull Then Return Nothing
        Select Case k
            Case Kind.Bit : Return CLng(v) <> 0
            Case Kind.Int : Return CInt(v)
            Case Kind.BigInt : Return CLng(v)
            Case Kind.Float : Return System.Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Case Kind.DateTime : Return Date.Parse(CStr(v), CultureInfo.InvariantCulture)
            Case Kind.Binary : Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(System.Convert.ToString(v, CultureInfo.InvariantCulture)))
            Case Else
                If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte())).Replace("-", "")
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
                Return System.Convert.ToString(v, CultureInfo.InvariantCulture)
        End Select
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub
End Class
