' Exposes one preloaded DataSet as a forward-only reader. CreateDataSet builds a SqlConnection
' from the owning DSXConnection, lets DataSetFactory run the command text with the parameters, and
' keeps the result. Read then steps through the rows of the first table. Every member reads table
' 0 of that DataSet, so CreateDataSet must succeed before any of them is called.
Imports System.Data.SqlClient
Imports Microsoft.ReportingServices.DataProcessing


Public Class DSXDataReader
    Implements IDataReader

    Private _cmdText As String
    ''' <summary>
    ''' CreateDataSet resets this to -1 so the first Read moves onto row 0; GetValue reads the row
    ''' at this index.
    ''' </summary>
    Private _currentRow As Integer = 0
    Private _fieldCount As Integer = 0
    Private _fieldName As String
    Private _fieldOrdinal As Integer
    Private _fieldType As Type
    Private _fieldValue As Object
    Private _ds As DataSet = Nothing

    Friend Sub New()
    End Sub

    Friend Sub New(ByVal cmdText As String)
        _cmdText = cmdText
    End Sub

    Public Function Read() As Boolean Implements IDataReader.Read
        _currentRow = _currentRow + 1

        ' With 3 rows, the first three Reads move to 0, 1 and 2 and return True, and the fourth
        ' reaches 3 and returns False. An empty table gives False on the first Read.
        If (_currentRow >= _ds.Tables(0).Rows.Count) Then
            Return (False)
        End If

        Return (True)
    End Function

    Public ReadOnly Property FieldCount() As Integer Implements IDataReader.FieldCount
        Get
            _fieldCount = _ds.Tables(0).Columns.Count()
            Return (_fieldCount)
        End Get
    End Property

    Public Function GetName(ByVal i As Integer) As String Implements IDataReader.GetName
        _fieldName = _ds.Tables(0).Columns(i).ColumnName
        Return (_fieldName)
    End Function

    Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataReader.GetFieldType
        _fieldType = _ds.Tables(0).Columns(i).DataType
        Return (_fieldType)
    End Function

    Public Function GetValue(ByVal i As Integer) As Object Implements IDataReader.GetValue
        _fieldValue = _ds.Tables(0).Rows(_currentRow).Item(i)
        Return (_fieldValue)
    End Function

    Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataReader.GetOrdinal
        _fieldOrdinal = _ds.Tables(0).Columns(name).Ordinal
        Return (_fieldOrdinal)
    End Function

    Friend Sub CreateDataSet(ByVal Parameters As DSXParameterCollection, ByVal Connection As DSXConnection)
        Dim DSF As DataSetFactory
        Dim sqlConn As SqlConnection
        Dim ex As Exception

        Try
            sqlConn = New SqlConnection(Connection.ConnectionString)

            ' Ensures a separator before an option is appended, so "Data Source=x" becomes "Data
            ' Source=x;" and then gets "Trusted_Connection=True;" or the credentials.
            If Not (sqlConn.ConnectionString.EndsWith(";")) Then
                sqlConn.ConnectionString += ";"
            End If

            If (Connection.IntegratedSecurity = True) Then
                sqlConn.ConnectionString += "Trusted_Connection=True;"
            Else
                sqlConn.ConnectionString += Connection.GetExtendedConnectionInfo()
            End If

            DSF = New DataSetFactory
            DSF.Connection = sqlConn
            DSF.Parameters = Parameters

            _ds = DSF.ProcessProcedure(_cmdText)

            DSF = Nothing
            sqlConn = Nothing

            _currentRow = -1

        Catch ex
            ' Failures are rethrown with the message, the source and this method's name joined by
            ' HTML line breaks.
            Throw New Exception(ex.Message + "<br />" + ex.Source.ToString + "<br />" + "Error in CreateDataSet")
        End Try
    End Sub

    Public Sub Dispose() Implements IDataReader.Dispose
    End Sub

End Class
