' Does the part of Reporting Services that runs a report's data set, and no more: loads the
' extension by the type name RSReportServer.config gives it, opens a connection, runs the
' command with its parameters and prints what the data reader returns.
' Usage: RunReport <type,assembly> <connection string> <user> <password> <procedure> [@NAME=value ...]
Public Module RunReport

    Function Main(ByVal args As String()) As Integer
        If args.Length < 5 Then
            Console.Error.WriteLine("usage: RunReport <type,assembly> <connection string> <user> <password> <procedure> [@NAME=value ...]")
            Return 2
        End If
        Try
            Dim Connection As IDbConnection = Connect(args(0), args(1), args(2), args(3))
            Dim Parameters(args.Length - 6) As String
            Array.Copy(args, 5, Parameters, 0, Parameters.Length)
            Dim Reader As IDataReader = Execute(Connection, args(4), Parameters)
            Console.WriteLine(Connection.LocalizedName)
            Dim Fields(Reader.FieldCount - 1) As String
            For i As Integer = 0 To Fields.Length - 1
                Fields(i) = Reader.GetName(i)
            Next
            Console.WriteLine(String.Join(vbTab, Fields))
            While Reader.Read()
                For i As Integer = 0 To Fields.Length - 1
                    Fields(i) = Convert.ToString(Reader.GetValue(i))
                Next
                Console.WriteLine(String.Join(vbTab, Fields))
            End While
            Reader.Dispose()
            Connection.Close()
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Creates the extension's connection from its type name, hands it the connection
    ''' string and the credentials, and opens it.</summary>
    Public Function Connect(ByVal typeName As String, ByVal connectionString As String, ByVal user As String, ByVal password As String) As IDbConnection
        Dim Connection As IDbConnection = CType(Activator.CreateInstance(Type.GetType(typeName, True)), IDbConnection)
        Connection.ConnectionString = connectionString
        Dim Extension As IDbConnectionExtension = TryCast(Connection, IDbConnectionExtension)
        If Extension IsNot Nothing Then
            Extension.UserName = user
            Extension.Password = password
        End If
        Connection.Open()
        Return Connection
    End Function

    ''' <summary>Runs the procedure with its @NAME=value parameters and returns the data reader.</summary>
    Public Function Execute(ByVal Connection As IDbConnection, ByVal procedure As String, ByVal parameters As String()) As IDataReader
        Dim Command As IDbCommand = Connection.CreateCommand()
        Command.CommandText = procedure
        Command.CommandType = CommandType.StoredProcedure
        For Each Item As String In parameters
            Dim Split As Integer = Item.IndexOf("="c)
            Dim Parameter As IDataParameter = Command.CreateParameter()
            Parameter.ParameterName = If(Split < 0, Item, Item.Substring(0, Split))
            Parameter.Value = If(Split < 0, "", Item.Substring(Split + 1))
            Command.Parameters.Add(Parameter)
        Next
        Dim Reader As IDataReader = Command.ExecuteReader(CommandBehavior.SingleResult)
        Command.Dispose()
        Return Reader
    End Function

End Module
