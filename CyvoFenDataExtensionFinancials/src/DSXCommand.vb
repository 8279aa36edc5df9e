' Runs a report query through the Reporting Services data-processing interfaces. It holds command
' text, a timeout, a command type and a named parameter collection. ExecuteReader hands the text,
' the parameters and the owning connection to a new DSXDataReader, which loads all rows before it
' is returned. Transactions and cancellation are not supported: setting Transaction or calling
' Cancel throws NotSupportedException.
Imports Microsoft.ReportingServices.DataProcessing


Public Class DSXCommand
    Implements IDbCommand

    Private _cmdText As String
    Private _connection As DSXConnection
    Private _cmdTimeout As Integer = 30
    Private _cmdType As CommandType
    ''' <summary>
    ''' Created together with the command, so Parameters never returns Nothing, and this same
    ''' instance is passed to the reader in ExecuteReader.
    ''' </summary>
    Private _parameters As New DSXParameterCollection

    Public Sub New()
    End Sub

    Public Sub New(ByVal cmdText As String)
        _cmdText = cmdText
    End Sub

    ''' <summary>
    ''' Only this constructor sets _connection, which ExecuteReader passes on to the reader;
    ''' DSXConnection.CreateCommand uses it.
    ''' </summary>
    Public Sub New(ByVal connection As DSXConnection)
        _connection = connection
    End Sub

    Public Property CommandText() As String Implements IDbCommand.CommandText
        Get
            Return _cmdText
        End Get
        Set(ByVal Value As String)
            _cmdText = Value
        End Set
    End Property

    Public Property CommandTimeout() As Integer Implements IDbCommand.CommandTimeout
        Get
            Return _cmdTimeout
        End Get
        Set(ByVal Value As Integer)
            _cmdTimeout = Value
        End Set
    End Property

    Public Property CommandType() As CommandType Implements IDbCommand.CommandType
        Get
            Return _cmdType
        End Get
        Set(ByVal Value As CommandType)
            _cmdType = Value
        End Set
    End Property

    Public ReadOnly Property Parameters() As IDataParameterCollection Implements IDbCommand.Parameters
        Get
            Return _parameters
        End Get
    End Property

    Public Property Transaction() As IDbTransaction Implements IDbCommand.Transaction
        Get
            Return Nothing
        End Get
        Set(ByVal Value As IDbTransaction)
            Throw New NotSupportedException
        End Set
    End Property

    Public Sub Cancel() Implements IDbCommand.Cancel
        Throw New NotSupportedException
    End Sub

    Public Function CreateParameter() As IDataParameter Implements IDbCommand.CreateParameter
        Return New DSXParameter()
    End Function

    ''' <summary>
    ''' The behavior argument is ignored, and the whole result is fetched inside CreateDataSet
    ''' before the reader is returned. Any failure is rethrown as a plain Exception whose message is
    ''' the original one followed by a line naming this method.
    ''' </summary>
    Public Function ExecuteReader(ByVal behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
        Dim DR As DSXDataReader
        Dim ex As Exception

        Try
            DR = New DSXDataReader(_cmdText)

            DR.CreateDataSet(_parameters, _connection)

            Return (DR)
        Catch ex
            Throw New Exception(ex.Message + vbNewLine + " Error In ExecuteReader")
        End Try
    End Function


    Public Sub Dispose() Implements IDbCommand.Dispose
    End Sub


End Class
