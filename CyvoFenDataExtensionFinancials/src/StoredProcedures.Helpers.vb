Option Strict Off
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.ReportingServices.DataProcessing

Partial Public Class StoredProcedures

    Public Shared Function GetArguments(ByVal Params As DSXParameterCollection) As SortedList
        '=========================================================================================
        ' Purpose:          Converts the collection of data source parameters to an array
        '                   of procedure arguments
        '
        ' Parameters:
        ' Params            ADO Command parameters
        '
        ' Return Value.     Array of values
        '                   Note: The MAX number of  parameters is 127!
        '=========================================================================================
        Dim Args As New SortedList
        Dim S As String

        For Each S In Params.Keys
            If Not Args.Contains(S) Then
                Args.Add(S, Params(S))
            Else
                Args(S) = Params(S)
            End If
        Next

        Return Args
    End Function


    Private Function GetResourceText(ByVal FileName As String) As String
        '=========================================================================================
        ' Purpose:      obtains the text from a text file that was stored as a an embedded resource
        '
        ' Parameters:   FileName - Name of a embedded text file to be read
        '
        ' Return Value: The text in the original form
        '=========================================================================================
        Dim Reader As StreamReader
        Dim ResourceFile As String

        Try
            Reader = New StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("CyvoFen.DataExtension.Financials." + FileName))
            ResourceFile = Reader.ReadToEnd()
            Reader.Close()
        Catch Ex As Exception
            Throw New Exception("Unable to read the resource " & FileName, Ex)
        Finally
            Reader = Nothing
        End Try

        Return ResourceFile
    End Function


    Private Function DoUnitReplacements(ByVal SQL As String, ByVal ReportType As String, ByVal ReportOn As String) As String
        '=========================================================================================
        ' Purpose:      Performs replacement of #REGION#, #DISTRICT#, #UNIT# and #ALL# to actual values;
        '               the quoted one chosen becomes @ReportOn, the parameter its command carries
        '
        ' Parameters:   SQL         - Procedure code
        '               ReportType  - String with values "region", "district", or "unit"
        '               ReportOn    - the region, district or store number
        '
        ' Return Value: SQL with values replaced
        '=========================================================================================
        Dim Tmp As String

        Tmp = SQL

        If ReportType = "" Then
            Tmp = Tmp.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
        Else
            Select Case ReportType.ToLower
                Case "region"
                    If ReportOn <> "" Then
                        Tmp = Tmp.Replace("'#REGION#'", "@ReportOn").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 0)
                    Else
                        Tmp = Tmp.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
                    End If
                Case "district"
                    If ReportOn <> "" Then
                        Tmp = Tmp.Replace("#REGION#", "").Replace("'#DISTRICT#'", "@ReportOn").Replace("#UNIT#", "").Replace("#ALL#", 0)
                    Else
                        Tmp = Tmp.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
                    End If
                Case "unit"
                    If ReportOn <> "" Then
                        Tmp = Tmp.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("'#UNIT#'", "@ReportOn").Replace("#ALL#", 0)
                    Else
                        Tmp = Tmp.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
                    End If
                Case Else
                    Tmp = Tmp.Replace("#REGION#", "").Replace("#DISTRICT#", "").Replace("#UNIT#", "").Replace("#ALL#", 1)
            End Select
        End If

        Return Tmp
    End Function


End Class
