' Stand-in for SQL Server used by this project's examples and tests:
' a small TDS server that runs every statement in SQLite (one file per database).
' dotnet SqlServer.dll --port N --user U --password P --data DIR --database NAME [script.sql ...]
Module Program
    Function Main(args As String()) As Integer
        Dim port = 0
        Dim scripts As New List(Of String)
        Dim i = 0
        While i < args.Length
            Dim a = args(i)
            Dim v = If(i + 1 < args.Length, args(i + 1), "")
            Select Case a
                Case "--port" : port = CInt(v) : i += 1
                Case "--user" : TdsConnection.User = v : i += 1
                Case "--password" : TdsConnection.Password = v : i += 1
                Case "--data" : SqlSession.DataDir = Path.GetFullPath(v) : i += 1
                Case "--database" : TdsConnection.DefaultDb = v : i += 1
                Case Else : scripts.Add(a)
            End Select
            i += 1
        End While
        Directory.CreateDirectory(SqlSession.DataDir)
        For Each f In scripts
            Try
                Using s As New SqlSession(TdsConnection.DefaultDb)
                    s.Execute(File.ReadAllText(f), Nothing, New List(Of ResultSet))
                End Using
            Catch ex As Exception
                Console.Error.WriteLine($"{f}: {ex.Message}")
                Return 1
            End Try
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Console.Out.Flush()
        Do
            Dim c = listener.AcceptTcpClient()
            c.NoDelay = True
            Dim t As New Thread(AddressOf New TdsConnection(c).Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Function
End Module
