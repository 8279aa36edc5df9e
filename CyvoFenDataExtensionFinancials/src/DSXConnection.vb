' Holds the connection settings for the extension rather than an open database link: Open and
' Close only flip a state flag. The connection string and the credentials set through
' IDbConnectionExtension are read later by DSXDataReader.CreateDataSet to build a SqlConnection.
' CreateCommand ties each new DSXCommand to this instance, which is how those settings reach the
' reader. No transactions are offered, and BeginTransaction returns Nothing.
Imports System.Data.SqlClient
Imports Microsoft.ReportingServices.DataProcessing


Public Class DSXConnection
    Implements IDbConnection
    Implements IDbConnectionExtension

    Private _connString As String
    ''' <summary>
    ''' Fixed at 900, because ConnectionTimeout has no setter and nothing else in the class assigns
    ''' it.
    ''' </summary>
    Private _connTimeout As Integer = 900
    Private _state As ConnectionState = ConnectionState.Closed
    Private _locName As String = "DataSet Data Extension"

    Public Sub New()
    End Sub

    Public Sub New(ByVal connString As String)
        _connString = connString
    End Sub

    Public Property ConnectionString() As String Implements IDbConnection.ConnectionString
        Get
            Return _connString
        End Get
        Set(ByVal Value As String)
            _connString = Value
        End Set
    End Property


    Public ReadOnly Property ConnectionTimeout() As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return _connTimeout
        End Get
    End Property

    Public ReadOnly Property State() As ConnectionState
        Get
            Return _state
        End Get
    End Property

    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        Return Nothing
    End Function

    ''' <summary>
    ''' No network work happens here; the SqlConnection is created for each query in
    ''' DSXDataReader.CreateDataSet.
    ''' </summary>
    Public Sub Open() Implements IDbConnection.Open
        _state = ConnectionState.Open
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        _state = ConnectionState.Closed
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return New DSXCommand(Me)
    End Function

    Public ReadOnly Property LocalizedName() As String Implements IDbConnection.LocalizedName
        Get
            ' If reading DataSetFactory.DataExtensionName throws, a fixed display name is returned
            ' instead, so this property does not fail.
            Try
                Return (DataSetFactory.DataExtensionName)
            Catch ex As Exception
                Return ("Custom CyvoFen DataSet")
            End Try
        End Get
    End Property

    Public Sub SetConfiguration(ByVal configuration As String) Implements IDbConnection.SetConfiguration
    End Sub

    Public Sub Dispose() Implements IDbConnection.Dispose
    End Sub


#Region " IDbConnectionExtension "
    Private m_Impersonate As String = ""
    Private m_IntegratedSecurity As Boolean = False
    Private m_Password As String = ""
    Private m_UserName As String = ""

    Public WriteOnly Property Impersonate() As String Implements IDbConnectionExtension.Impersonate
        Set(ByVal Value As String)
            m_Impersonate = Value
        End Set
    End Property

    ''' <summary>
    ''' CreateDataSet checks this to choose between appending Trusted_Connection=True and appending
    ''' the user name and password from GetExtendedConnectionInfo.
    ''' </summary>
    Public Property IntegratedSecurity() As Boolean Implements IDbConnectionExtension.IntegratedSecurity
        Get
            Return m_IntegratedSecurity
        End Get
        Set(ByVal Value As Boolean)
            m_IntegratedSecurity = Value
        End Set
    End Property

    Public WriteOnly Property Password() As String Implements IDbConnectionExtension.Password
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    Public WriteOnly Property UserName() As String Implements IDbConnectionExtension.UserName
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Builds the credential part appended to the base connection string when integrated security
    ''' is off. SqlConnectionStringBuilder handles the quoting, so user "u" and password "p" give
    ''' "User ID=u;Password=p", plus the trailing ";" added here.
    ''' </summary>
    Friend Function GetExtendedConnectionInfo() As String
        Dim Info As New SqlConnectionStringBuilder
        Info.UserID = m_UserName
        Info.Password = m_Password
        Return Info.ConnectionString + ";"
    End Function

End Class
