' Runs a report the way Reporting Services does, through examples/RunReport's own host part:
' the extension's DSXConnection, DSXCommand and DSXDataReader.
Public Module Host

    ''' <summary>
    ''' Assembly-qualified type names, so Type.GetType can load each extension's connection class
    ''' from its own assembly.
    ''' </summary>
    Public Const FinancialsType As String = "CyvoFen.DataExtension.Financials.DSXConnection,CyvoFen.DataExtension.Financials"
    Public Const ReportsType As String = "CyvoFen.DataExtension.Reports.DSXConnection,CyvoFen.DataExtension.Reports"

    ''' <summary>Runs one procedure and returns the reader's rows as a DataTable.</summary>
    Public Function Run(ByVal typeName As String, ByVal connectionString As String, ByVal user As String, ByVal password As String,
                        ByVal procedure As String, ParamArray parameters As String()) As System.Data.DataTable
        ' RunReport's own Connect and Execute are used, so the test takes the same path as that
        ' example, building the connection from the type name string.
        Dim Connection As IDbConnection = Global.RunReport.Connect(typeName, connectionString, user, password)
        Dim Reader As IDataReader = Global.RunReport.Execute(Connection, procedure, parameters)
        Dim Table As New System.Data.DataTable
        For i As Integer = 0 To Reader.FieldCount - 1
            ' Each column keeps the reader's name and field type, so a test can check a DataType
            ' such as Integer for Rank or Double for E1.
            Table.Columns.Add(Reader.GetName(i), Reader.GetFieldType(i))
        Next
        While Reader.Read()
            ' A fresh array per row, sized from FieldCount; Rows.Add fills the new row from it in
            ' column order.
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
        ' Type.GetType with True throws if the type cannot be loaded; the instance comes from its
        ' parameterless constructor, only to read LocalizedName, and is not opened here.
        Return CType(Activator.CreateInstance(Type.GetType(typeName, True)), IDbConnection).LocalizedName
    End Function

End Module
