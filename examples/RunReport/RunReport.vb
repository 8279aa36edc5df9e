' Does the part of Reporting Services that runs a report's data set, and no more: loads the
' extension by the type name RSReportServer.config gives it, opens a connection, runs the
' command with its parameters and prints what the data reader returns.
' Usage: RunReport <type,assembly> <connection string> <user> <password> <procedure> [@NAME=value ...]
Module RunReport

    Function Main(ByVal args As String()) As Integer
        If args.Length < 5 Then
            Console.Error.WriteLine("usage: RunReport <type,assembly> <connection string> <user> <password> <procedure> [@NAME=value ...]")
            Return 2
        End If
        Try
            Dim Connection As IDbConnection = CType(Activator.CreateInstance(Type.GetType(args(0), True)), IDbConnection)
            Connection.ConnectionString = args(1)
            Dim Extension As IDbConnectionExtension = TryCast(Connection, IDbConnectionExtension)
            If Extension IsNot Nothing Then
                Extension.UserName = args(2)
                Extension.Password = args(3)
            End If
            Connection.Open()
            Dim Command As IDbCommand = Connection.CreateCommand()
            Command.CommandText = args(4)
            Command.CommandType = CommandType.StoredProcedure
            For i As Integer = 5 To args.Length - 1
                Dim Split As Integer = args(i).IndexOf("="c)
                Dim Parameter As IDataParameter = Command.CreateParameter()
                Parameter.ParameterName = If(Split < 0, args(i), args(i).Substring(0, Split))
                Parameter.Value = If(Split < 0, "", args(i).Substring(Split + 1))
                Command.Parameters.Add(Parameter)
            Next
            Dim Reader As IDataReader = Command.ExecuteReader(CommandBehavior.SingleResult)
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
            Command.Dispose()
            Connection.Close()
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
