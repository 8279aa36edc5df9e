' Holds one report parameter as a name and an untyped value for the Reporting Services parameter
' interface.
Imports Microsoft.ReportingServices.DataProcessing

Public Class DSXParameter
    Implements IDataParameter

    Private _parameterName As String
    Private _parameterValue As Object

    Public Sub New()
    End Sub

    Public Sub New(ByVal parameterName As String, ByVal value As Object)
        _parameterName = parameterName
        _parameterValue = value
    End Sub

    Public Property ParameterName() As String Implements IDataParameter.ParameterName
        Get
            Return _parameterName
        End Get
        Set(ByVal Value As String)
            _parameterName = Value
        End Set
    End Property

    ''' <summary>
    ''' DSXParameterCollection.Add stores this value under the name rather than storing the
    ''' parameter itself, so setting Value afterwards does not change what the collection holds.
    ''' </summary>
    Public Property Value() As Object Implements IDataParameter.Value
        Get
            Return _parameterValue
        End Get
        Set(ByVal Value As Object)
            _parameterValue = Value
        End Set
    End Property

End Class
