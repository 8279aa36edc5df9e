' Keeps command parameters as name-to-value pairs in a SortedList. Enumeration therefore yields
' DictionaryEntry items in key order, and DataSetFactory receives the values rather than
' DSXParameter objects.
Imports System.Collections
Imports Microsoft.ReportingServices.DataProcessing


Public Class DSXParameterCollection
    Inherits SortedList
    Implements IDataParameterCollection

    ' Named index
    Default Public Overloads Property Item(ByVal index As String) As Object
        Get
            Return MyBase.Item(index)
        End Get
        Set(ByVal Value As Object)
            MyBase.Item(index) = Value
        End Set
    End Property

    ' Add
    Public Function Add(ByVal value As IDataParameter) As Integer Implements IDataParameterCollection.Add
        Try
            ' A repeated name overwrites the earlier value, so the last Add wins. A Nothing name
            ' makes the SortedList throw, and that error is rethrown with " Error in Add
            ' Parameter" on a new line.
            If Not Me.Contains(value.ParameterName) Then
                MyBase.Add(value.ParameterName, value.Value)
            Else
                MyBase.Item(value.ParameterName) = value.Value
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message.ToString + vbNewLine + " Error in Add Parameter")
        End Try
    End Function

    Public Overrides Function GetEnumerator() As IDictionaryEnumerator
        Return MyBase.GetEnumerator()
    End Function

End Class
