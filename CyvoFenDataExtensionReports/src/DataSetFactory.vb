Imports System.Data.SqlClient

''' <summary>
''' Routes a report request to the matching StoredProcedures method and wraps its single result
''' table in a data set. A caller sets Connection and Parameters first, then calls ProcessProcedure
''' with a report name. Both stored values are passed unchanged to whichever method the name
''' selects. They stay in use for later calls until reassigned. Any failure, including an unknown
''' name, comes back as one exception whose message joins the original message, its source and a
''' fixed marker, separated by "&lt;br /&gt;".
''' </summary>
Public Class DataSetFactory

    #Region "Class Properties"

        ''' <summary>
        ''' Shared and constant, so it can be read without creating an instance.
        ''' </summary>
        Public Shared ReadOnly Property DataExtensionName() As String
            Get
                Return "CyvoFen Enterprise Custom Reports"
            End Get 'The name that is returned is used primarily for retrieving parameters.
        End Property

        ''' <summary>
        ''' Only stored here, not opened or checked; if never set, each report method receives
        ''' Nothing.
        ''' </summary>
        Public WriteOnly Property Connection() As SqlConnection 'Handles the standard database connection object
            Set(ByVal Value As SqlConnection)
                m_SqlConnection = Value
            End Set
        End Property

        Public WriteOnly Property Parameters() As DSXParameterCollection 'Takes all of the parameters from the calling process and defines them for the method to consume.
            Set(ByVal Value As DSXParameterCollection)
                m_dsxParameterCollection = Value
            End Set
        End Property

        Private m_SqlConnection As SqlClient.SqlConnection
        Private m_dsxParameterCollection As DSXParameterCollection
        ''' <summary>
        ''' Created once in the constructor and reused by every ProcessProcedure call on this
        ''' instance.
        ''' </summary>
        Private m_PNLProcedures As StoredProcedures
    #End Region

    #Region "Class Methods"
        Public Sub New()
            m_PNLProcedures = New StoredProcedures
        End Sub

        Public Function ProcessProcedure(ByVal ProcedureName As String) As DataSet
            Dim ds As New DataSet("Reports")
            Try
                With m_PNLProcedures
                    ' Lower-casing makes the match case-insensitive, so "GetSRCPNLReport" and
                    ' "getsrcpnlreport" pick the same branch; every branch adds exactly one table.
                    Select Case ProcedureName.ToLower
                        Case "getelementalreportwithoutunits"
                            ds.Tables.Add(.GetElementalReportWithoutUnits(m_SqlConnection, m_dsxParameterCollection))
                        Case "getelementalreportwithoutunits60"
                            ds.Tables.Add(.GetElementalReportWithoutUnits60(m_SqlConnection, m_dsxParameterCollection))
                        Case "getelementalreportwithoutunitsx"
                            ds.Tables.Add(.GetElementalReportWithoutUnitsX(m_SqlConnection, m_dsxParameterCollection))
                        Case "getelementalreportwithunits"
                            ds.Tables.Add(.GetElementalReportWithUnits(m_SqlConnection, m_dsxParameterCollection))
                        Case "getelementalreportwithunits60"
                            ds.Tables.Add(.GetElementalReportWithUnits60(m_SqlConnection, m_dsxParameterCollection))
                        Case "getelementalreportwithunitsx"
                            ds.Tables.Add(.GetElementalReportWithUnitsX(m_SqlConnection, m_dsxParameterCollection))
                        Case "getsalesproductivitylog"
                            ds.Tables.Add(.GetSalesProductivityLog(m_SqlConnection, m_dsxParameterCollection))
                        Case "getsrcpnlminireport"
                            ds.Tables.Add(.GetSRCPNLMiniReport(m_SqlConnection, m_dsxParameterCollection))
                        Case "getsrcpnlreport"
                            ds.Tables.Add(.GetSRCPNLReport(m_SqlConnection, m_dsxParameterCollection))
                        Case "dim_unit"
                            ds.Tables.Add(.Dim_Unit(m_SqlConnection, m_dsxParameterCollection))
                        Case "testmethod"
                            ds.Tables.Add(.TestMethod(m_SqlConnection, m_dsxParameterCollection))
                        Case Else
                            ' Raised inside the Try, so the Catch below rewraps it and the caller
                            ' sees this message followed by the source and the marker.
                            Throw New System.Exception(ProcedureName + " is not a supported stored procedure")
                    End Select
                End With

            Catch ex As System.Exception
                ' Only the message and source carry over; the new exception is a plain Exception
                ' with no inner exception, so callers cannot catch by the original type.
                Throw New System.Exception(ex.Message + "<br />" + ex.Source.ToString + "<br />Error in ProcessCommand")

            End Try

            ' Reached only when no exception occurred, so the "Reports" data set holds the one
            ' table the chosen method returned.
            Return ds

        End Function 'This is the function that actually processes the Stored Procedure by calling the necessary information and returning a dataset.
    #End Region

End Class
