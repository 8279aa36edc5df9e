Imports System.Data
Imports System.Data.SqlClient
Public Class DataSetFactory
    '  Store the connection so it can be used by the table 
    Private m_SqlConnection As SqlConnection
    ' The DSXParameterCollection contains DSXParameters
    Private m_DSXParameterCollection As DSXParameterCollection
    ''' <summary>
    ''' Created once in the constructor and reused by every ProcessProcedure call, so one
    ''' factory instance serves all of its report requests through the same StoredProcedures
    ''' object.
    ''' </summary>
    Private m_PNLProcedures As StoredProcedures
    Sub New()
        m_PNLProcedures = New StoredProcedures
    End Sub
    ''' <summary>
    ''' Shared, so callers can read the extension's display name without creating a factory.
    ''' </summary>
    Public Shared ReadOnly Property DataExtensionName() As String
        Get
            Return "CyvoFen Enterprise Financial Reports"
        End Get
    End Property

    ''' <summary>
    ''' Write-only, and not checked anywhere here, so it must be set before ProcessProcedure
    ''' runs; the stored connection is handed as it is to whichever report routine is chosen.
    ''' </summary>
    WriteOnly Property Connection() As SqlConnection
        Set(ByVal Value As SqlConnection)
            m_SqlConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' Same as Connection: whatever is assigned here, including Nothing, is passed unchanged to
    ''' the selected routine.
    ''' </summary>
    WriteOnly Property Parameters() As DSXParameterCollection
        Set(ByVal Value As DSXParameterCollection)
            m_DSXParameterCollection = Value
        End Set
    End Property
    Public Function ProcessProcedure(ByVal ProcedureName As String) As DataSet
        ' This data set holds the table created by the selected procedure
        Dim DsTmp As DataSet = New DataSet("PNL")
        ' Every failure is caught below and rethrown as a plain Exception, so callers never
        ' see the original exception type, only its message.
        Try
            ' Lower-casing makes the match case-insensitive, so "GetPNLReport" becomes
            ' "getpnlreport" and hits the first case; a Nothing name fails here and ends up in
            ' the Catch.
            Select Case ProcedureName.ToLower()
                Case "getpnlreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetPNLReport(m_SqlConnection, m_DSXParameterCollection))
                Case "getorgactualvsbudgetpnlreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetOrgActualVsBudgetPNLReport(m_SqlConnection, m_DSXParameterCollection))
                Case "getactualvsbudgetpnlreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetActualVsBudgetPNLReport(m_SqlConnection, m_DSXParameterCollection))
                Case "getactualvsestimatespnlreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetActualVsEstimatesPNLReport(m_SqlConnection, m_DSXParameterCollection))
                Case "getactualvslastyearpnlreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetActualVsLastYearPNLReport(m_SqlConnection, m_DSXParameterCollection))
                Case "getorgactualvslastyearpnlreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetOrgActualVsLastYearPNLReport(m_SqlConnection, m_DSXParameterCollection))
                Case "getweeksidebysidepnlreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetWeekSideBySidePNLReport(m_SqlConnection, m_DSXParameterCollection))
                Case "getweeksidebysidepnlptdreport"
                    DsTmp.Tables.Add(m_PNLProcedures.GetWeekSideBySidePNLPTDReport(m_SqlConnection, m_DSXParameterCollection))
                Case "testmethod"
                    DsTmp.Tables.Add(m_PNLProcedures.TestMethod(m_SqlConnection, m_DSXParameterCollection))
                ' Any name with no case lands here, and the Catch below wraps this message
                ' too.
                Case Else
                    Throw New Exception(ProcedureName & " is not a supported stored procedure")
            End Select
        Catch e As Exception
            ' The result is the original message, then a CrLf, then "Error in ProcessCommand".
            Throw New Exception(e.Message & ControlChars.CrLf & "Error in ProcessCommand")
        End Try
        ' Reached only on success, so the returned data set always holds exactly one table.
        Return DsTmp
    End Function

End Class
