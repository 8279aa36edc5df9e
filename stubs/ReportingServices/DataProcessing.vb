' Stand-in for the interfaces Reporting Services hands its data processing extensions
' (Microsoft.ReportingServices.Interfaces), with just the members this project's DSX classes
' implement. The real assembly comes with Reporting Services and is not served by NuGet.
Namespace Microsoft.ReportingServices.DataProcessing

    Public Enum CommandType
        Text = 1
        StoredProcedure = 4
        TableDirect = 512
    End Enum

    Public Enum CommandBehavior
        SingleResult = 1
        SchemaOnly = 2
    End Enum

    Public Interface IDbConnection
        Inherits IDisposable
        Property ConnectionString() As String
        ReadOnly Property ConnectionTimeout() As Integer
        Function BeginTransaction() As IDbTransaction
        Sub Open()
        Sub Close()
        Function CreateCommand() As IDbCommand
        ''' <summary>
        ''' LocalizedName and SetConfiguration are declared directly on IDbConnection here. In
        ''' Reporting Services they come from the IExtension interface that IDbConnection inherits.
        ''' </summary>
        ReadOnly Property LocalizedName() As String
        Sub SetConfiguration(ByVal configuration As String)
    End Interface

    Public Interface IDbConnectionExtension
        Inherits IDbConnection
        WriteOnly Property Impersonate() As String
        Property IntegratedSecurity() As Boolean
        WriteOnly Property Password() As String
        WriteOnly Property UserName() As String
    End Interface

    Public Interface IDbCommand
        Inherits IDisposable
        Property CommandText() As String
        Property CommandTimeout() As Integer
        Property CommandType() As CommandType
        ReadOnly Property Parameters() As IDataParameterCollection
        Property Transaction() As IDbTransaction
        Sub Cancel()
        Function CreateParameter() As IDataParameter
        Function ExecuteReader(ByVal behavior As CommandBehavior) As IDataReader
    End Interface

    Public Interface IDataReader
        Inherits IDisposable
        Function Read() As Boolean
        ReadOnly Property FieldCount() As Integer
        Function GetName(ByVal fieldIndex As Integer) As String
        Function GetFieldType(ByVal fieldIndex As Integer) As Type
        Function GetValue(ByVal fieldIndex As Integer) As Object
        Function GetOrdinal(ByVal fieldName As String) As Integer
    End Interface

    Public Interface IDataParameter
        Property ParameterName() As String
        Property Value() As Object
    End Interface

    Public Interface IDataParameterCollection
        Function Add(ByVal parameter As IDataParameter) As Integer
    End Interface

    Public Interface IDbTransaction
        Inherits IDisposable
        Sub Commit()
        Sub Rollback()
    End Interface

End Namespace
