' Runs a report the way Reporting Services does (and examples/RunReport): through the
' extension's DSXConnection, DSXCommand and DSXDataReader.
Public Module Host

    Public Const FinancialsType As String = "CyvoFen.DataExtension.Financials.DSXConnection,CyvoFen.DataExtension.Financials"
    Public Const ReportsType As String = "CyvoFen.DataExtension.Reports.DSXConnection,CyvoFen.DataExtension.Reports"

    ''' <summary>Runs one procedure and returns the reader's rows as a DataTable.</summary>
    Public Function Run(ByVal typeName As String, ByVal connectionString As String, ByVal user As String, ByVal password As String,
                        ByVal procedure As String, ParamArray parameters As String()) As System.Data.DataTable
        Dim Connection As IDbConnection = CType(Activator.CreateInstance(Type.GetType(typeName, True)), IDbConnection)
        Connection.ConnectionString = connectionString
        Dim Extension As IDbConnectionExtension = CType(Connection, IDbConnectionExtension)
        Extension.UserName = user
        Extension.Password = password
        Connection.Open()
        Dim Command As IDbCommand = Connection.CreateCommand()
        Command.CommandText = procedure
        For Each Item As String In parameters
            Dim Parameter As IDataParameter = Command.CreateParameter()
            Parameter.ParameterName = Item.Substring(0, Item.IndexOf("="c))
            Parameter.Value = Item.Substring(Item.IndexOf("="c) + 1)
            Command.Parameters.Add(Parameter)
        Next
        Dim Reader As IDataReader = Command.ExecuteReader(CommandBehavior.SingleResult)
        Dim Table As New System.Data.DataTable
        For i As Integer = 0 To Reader.FieldCount - 1
            Table.Columns.Add(Reader.GetName(i), Reader.GetFieldType(i))
        Next
        While Reader.Read()
            Dim Values(Reader.FieldCount - 1) As Object
            For i As Integer = 0 To Values.Length - 1
                Values(i) = Reader.GetValue(i)
            Next
            Table.Rows.Add(Values)
        End While
        Connection.Close()
        Return Table
    End Function

    Public Function LocalizedName(ByVal typeName As String) As String
        Return CType(Activator.CreateInstance(Type.GetType(typeName, True)), IDbConnection).LocalizedName
    End Function

End Module
