' Builds two profit-and-loss report variants. The first loads the report layout and an estimates
' table for the requested dates and copies estimate totals onto the layout by DetailID. It then
' reverses flagged signs, forms calculated rows by adding and subtracting other rows, and derives
' actual and actual-plus-estimate percentages against a divisor row. The second assembles an
' organization breakdown by calling GetActualVsLastYearPNLReport once for the requested scope,
' tagging those rows as the total. It then calls it once per child unit, district or region and
' appends each child's rows to that same table.
Option Explicit On

Imports System.Data.SqlClient
Imports Microsoft.ReportingServices.DataProcessing
Partial Public Class StoredProcedures

#Region "Actual vs Estimates"

    ''' <summary>
    ''' Follows the same load-then-calculate order as the budget report but keeps only DateTotal and
    ''' EstimateTotal. The Else branch at the end throws "Invalid connection" when Connection is
    ''' Nothing.
    ''' </summary>
    Public Function GetActualVsEstimatesPNLReport(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable
        Dim Args As SortedList = GetArguments(Params)
        ' @REPORTID defaults to 1 and only fills #REPORTID# in the format query.
        Dim ReportID As Integer = CInt(IIf(Args.Contains("@REPORTID"), Args("@REPORTID"), 1))
        Dim ReportTable As New DataTable
        Dim EstimateTable As New DataTable
        Dim FiscalLookup As New DataTable
        If Not Connection Is Nothing Then
            'Open connection if it is not open
            If Connection.State <> Data.ConnectionState.Open Then
                Connection.Open()
            End If

            ' The estimate term " + SUM(isnull(Estimate.ExtAmt,0))" is removed from the format and
            ' range templates, because estimates are loaded separately into EstimateTotal. The
            ' removal needs an exact text match, so a change of spacing in the template would
            ' leave the term in place.
            Dim PNLSql As String = GetResourceText("PNLFormat_SQL.txt").Replace(" + SUM(isnull(Estimate.ExtAmt,0))", "")
            Dim PNLEstimateRangeSql As String = GetResourceText("PNLEstimateRange_SQL.txt")
            Dim PNLFiscalSql As String = GetResourceText("PNLFiscal_SQL.txt")
            Dim PNLRangeSql As String = GetResourceText("PNLDateRange_SQL.txt").Replace(" + SUM(isnull(Estimate.ExtAmt,0))", "")
            Dim Sql As String
            ' A missing or blank start date becomes today, since a missing key compares equal to
            ' "". A blank end date becomes the start date.
            If Args("@STARTDATE") = "" Then
                If Not Args.Contains("@STARTDATE") Then
                    Args.Add("@STARTDATE", Now.ToShortDateString.ToString)
                Else
                    Args("@STARTDATE") = Now.ToShortDateString.ToString
                End If
            End If
            If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

            Sql = ""
            Try
                ' As in the budget report, the fiscal lookup is keyed on the end date. The format
                ' and estimate queries here use the requested start and end dates directly, not
                ' fiscal ranges.
                Sql = PNLFiscalSql.Replace("#DATETOPROC#", CDate(Args("@ENDDATE")).ToShortDateString)
                Sql = DoUnitReplacements(Sql, CStr(IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), "")), CStr(IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), "")))
                Dim SqlCommand As New SqlCommand(Sql, Connection)
                SqlCommand.CommandTimeout = 60
                Dim Adapter As New SqlDataAdapter(SqlCommand)
                Adapter.Fill(FiscalLookup)

                'Load the main datasource
                Sql = PNLSql.Replace("#STARTDATE#", CDate(Args("@STARTDATE")).ToShortDateString).Replace("#ENDDATE#", CDate(Args("@ENDDATE")).ToShortDateString).Replace("#REPORTID#", CStr(ReportID))
                Sql = DoUnitReplacements(Sql, CStr(IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), "")), CStr(IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), "")))
                SqlCommand = New SqlCommand(Sql, Connection)
                SqlCommand.CommandTimeout = 60
                ' Concatenating with "" binds an empty string rather than a null value when
                ' @REPORTON is missing.
                SqlCommand.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                Adapter = New SqlDataAdapter(SqlCommand)
                Adapter.Fill(ReportTable)

                'Load the estimates
                Sql = PNLEstimateRangeSql.Replace("#STARTDATE#", CDate(Args("@STARTDATE")).ToShortDateString).Replace("#ENDDATE#", CDate(Args("@ENDDATE")).ToShortDateString)
                Sql = DoUnitReplacements(Sql, CStr(IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), "")), CStr(IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), "")))
                SqlCommand = New SqlCommand(Sql, Connection)
                SqlCommand.CommandTimeout = 60
                SqlCommand.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                Adapter = New SqlDataAdapter(SqlCommand)
                Adapter.Fill(EstimateTable)

                ' The connection is closed only when all three loads succeed; the rest of the
                ' method works on the in-memory tables.
                Connection.Close()
                SqlCommand = Nothing
                Adapter = Nothing
            Catch ex As Exception
                Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
            End Try

            Try
                'Handle the estimates
                Dim i As Integer = 0
                For Each Row As DataRow In ReportTable.Rows
                    ' Rows with DetailID 0 are skipped. A detail row with no matching estimate
                    ' keeps the EstimateTotal the format query gave it, because the empty Catch
                    ' swallows the failed lookup.
                    If Row("DetailID") <> 0 Then
                        Try
                            ReportTable.Rows(i)("EstimateTotal") = EstimateTable.Select("DetailID=" & CStr(Row("DetailID")))(0)("DateTotal")
                        Catch
                        End Try
                    End If
                    i += 1
                Next

                Dim LastFilter As String = ""
                Try
                    'reverse the unit signs for the estimates too
                    i = 0
                    For Each Row As DataRow In ReportTable.Rows
                        ' Only the two amount columns are flipped. This happens before the
                        ' add/subtract pass, so calculated rows combine values whose signs are
                        ' already reversed.
                        If Row("ReverseSign") = True Then
                            ReportTable.Rows(i)("DateTotal") *= -1
                            ReportTable.Rows(i)("EstimateTotal") *= -1
                        End If
                        i += 1
                    Next

                    i = 0
                    Dim SelectFilter As String = ""
                    For Each Row As DataRow In ReportTable.Rows
                        SelectFilter = ""
                        ' AndAlso makes the "" test run only when AddIDs is not null. IDs match
                        ' ReportID when CalcReportAmt is set, otherwise DetailID when
                        ' CalcDetailAmt is set, and the Substring cuts the trailing "OR ".
                        If Not IsDBNull(Row("AddIDs")) AndAlso Row("AddIDs") <> "" Then
                            For Each ID As String In CStr(Row("AddIDs")).Split(","c)
                                If Row("CalcReportAmt") = True Then
                                    SelectFilter += "ReportID=" & ID & " OR "
                                ElseIf Row("CalcDetailAmt") = True Then
                                    SelectFilter += "DetailID=" & ID & " OR "
                                End If
                            Next
                            SelectFilter = SelectFilter.Substring(0, SelectFilter.Length - 3)
                            LastFilter = "Add:" & SelectFilter
                            ' Rows are processed in table order and Select sees current values. A
                            ' referenced calculated row therefore contributes its final total only
                            ' if it appears earlier in the table.
                            For Each SRow As DataRow In ReportTable.Select(SelectFilter)
                                ReportTable.Rows(i)("DateTotal") += SRow("DateTotal")
                                ReportTable.Rows(i)("EstimateTotal") += SRow("EstimateTotal")
                            Next
                        End If
                        SelectFilter = ""
                        If Not IsDBNull(Row("SubtractIDs")) AndAlso Row("SubtractIDs") <> "" Then
                            For Each ID As String In CStr(Row("SubtractIDs")).Split(","c)
                                If Row("CalcReportAmt") = True Then
                                    SelectFilter += "ReportID=" & ID & " OR "
                                ElseIf Row("CalcDetailAmt") = True Then
                                    SelectFilter += "DetailID=" & ID & " OR "
                                End If
                            Next
                            SelectFilter = SelectFilter.Substring(0, SelectFilter.Length - 3)
                            LastFilter = "Subtract:" & SelectFilter
                            ' Each column ends as own value plus added rows minus subtracted rows.
                            ' For example, own 0, adding 400 and subtracting 150 gives 250.
                            For Each SRow As DataRow In ReportTable.Select(SelectFilter)
                                ReportTable.Rows(i)("DateTotal") -= SRow("DateTotal")
                                ReportTable.Rows(i)("EstimateTotal") -= SRow("EstimateTotal")
                            Next
                        End If
                        i += 1
                    Next
                Catch ex As Exception
                    Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
                End Try

                ReportTable.Columns.Add("DateTotalPerc", GetType(System.Double))
                ReportTable.Columns.Add("EstimateTotalPerc", GetType(System.Double))
                i = 0
                For Each r As DataRow In ReportTable.Rows

                    ' When no row has the divisor ReportID, both percentage columns stay DBNull,
                    ' unlike the explicit 0 set when PercDivReportID is 0.
                    If r("PercDivReportID") <> 0 Then

                        ' Somehow we are getting a PercDivReportID in a report table which does not exist. Fix by checking for the row first.
                        If ReportTable.Select("ReportID=" & CStr(r("PercDivReportID"))).Length > 0 Then
                            If ReportTable.Select("ReportID=" & CStr(r("PercDivReportID")))(0)("DateTotal") <> 0 Then
                                ReportTable.Rows(i)("DateTotalPerc") = ReportTable.Rows(i)("DateTotal") _
                                    / ReportTable.Select("ReportID=" & CStr(r("PercDivReportID")))(0)("DateTotal")
                            Else
                                ReportTable.Rows(i)("DateTotalPerc") = 0.0R
                            End If

                            ' EstimateTotalPerc uses actual plus estimate on both sides. A row
                            ' with 30 actual and 10 estimate over a divisor with 150 and 50 gives
                            ' 40 / 200 = 0.2, and a combined divisor of 0 gives 0.
                            If ReportTable.Select("ReportID=" & CStr(r("PercDivReportID")))(0)("DateTotal") + _
                                ReportTable.Select("ReportID=" & CStr(r("PercDivReportID")))(0)("EstimateTotal") <> 0 Then
                                ReportTable.Rows(i)("EstimateTotalPerc") = (ReportTable.Rows(i)("DateTotal") + ReportTable.Rows(i)("EstimateTotal")) _
                                    / (ReportTable.Select("ReportID=" & CStr(r("PercDivReportID")))(0)("DateTotal") + ReportTable.Select("ReportID=" & CStr(r("PercDivReportID")))(0)("EstimateTotal"))
                            Else
                                ReportTable.Rows(i)("EstimateTotalPerc") = 0.0R
                            End If
                        End If ' row(s) exist.
                    Else

                        ' if no percent division ID
                        ReportTable.Rows(i)("DateTotalPerc") = 0.0R
                        ReportTable.Rows(i)("EstimateTotalPerc") = 0.0R
                    End If
                    i += 1
                Next

                'Now implement Summary Detail

                If Args.Contains("@REPORTDETAIL") AndAlso CStr(Args("@REPORTDETAIL")).ToLower = "summary" Then

                    ' Rows are removed after percentages are computed, so calculated rows keep the
                    ' amounts of the dropped rows. Looping over Select's array stays stable while
                    ' rows leave the table.
                    For Each r As DataRow In ReportTable.Select("CalcDetailAmt = 0 AND CalcReportAmt=0")
                        ReportTable.Rows.Remove(r)
                    Next

                End If

            Catch ex As Exception
                Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
            End Try

            ' The table is returned only from the branch with a connection.
            Return ReportTable
        Else
            Throw (New Exception("Invalid connection"))
        End If

    End Function

#End Region

#Region "Org Actual vs Last Year Report"

    ''' <summary>
    ''' When Connection is Nothing, ShortReportTable is never assigned, so the method returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Function GetOrgActualVsLastYearPNLReport(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

        Dim ShortReportTable As DataTable

        Dim OrgTable As New DataTable
        Dim StandardReportTable As DataTable = Nothing

        If Not Connection Is Nothing Then
            Dim OrgCommand As SqlCommand
            Dim OrgAdapter As SqlDataAdapter
            Dim sql As String = ""

            ' Open connection if it is not open
            Try
                ' Each stage rethrows with its own prefix, such as "Connection Open: ", so the
                ' message names the stage that failed.
                If Connection.State <> ConnectionState.Open Then
                    Connection.Open()
                End If
            Catch ex As Exception
                Throw New Exception("Connection Open: " & ex.Message.ToString)
            End Try

            Try
                ' Missing parameters are added to Params itself with defaults: the current date
                ' and time for both dates, report 1, detail mode, and "all" for type and target,
                ' which selects the national branch below.
                If Not Params.Contains("@STARTDATE") Then
                    Params.Add(New DSXParameter("@STARTDATE", Now.ToString))
                End If
                If Not Params.Contains("@ENDDATE") Then
                    Params.Add(New DSXParameter("@ENDDATE", Now.ToString))
                End If
                If Not Params.Contains("@REPORTID") Then
                    Params.Add(New DSXParameter("@REPORTID", 1))
                End If
                If Not Params.Contains("@REPORTDETAIL") Then
                    Params.Add(New DSXParameter("@REPORTDETAIL", "detail"))
                End If
                If Not Params.Contains("@REPORTTYPE") Then
                    Params.Add(New DSXParameter("@REPORTTYPE", "all"))
                End If
                If Not Params.Contains("@REPORTON") Then
                    Params.Add(New DSXParameter("@REPORTON", "all"))
                End If
            Catch ex As Exception
                Throw New Exception("Params: " & ex.Message.ToString)
            End Try

            Try
                ' The first call covers the whole requested scope and produces the table that
                ' every child row is appended to. A Nothing result ends the method at once.
                ShortReportTable = Me.GetActualVsLastYearPNLReport(Connection, Params)
                If ShortReportTable Is Nothing Then Return Nothing
            Catch ex As Exception
                Throw New Exception("First Query: " & ex.Message.ToString)
            End Try

            Try
                ' Org "Total" and SortOrder 0 set these rows apart from the child rows appended
                ' below, which get SortOrder 1.
                For Each rw As DataRow In ShortReportTable.Rows
                    rw("Org") = "Total"
                    rw("SortOrder") = 0
                Next
            Catch ex As Exception
                Throw New Exception("Set Total Columns: " & ex.Message.ToString)
            End Try


            ' The type is matched in lower case. Any value not listed skips the breakdown and
            ' leaves only the total rows.
            Select Case CStr(Params("@REPORTTYPE")).ToLower

                ' A single unit has no children, so the total rows are returned here, before the
                ' connection close at the end.
                Case "unit"

                    'If we are dealing with a unit
                    'just return the row set from the stored procedure here.
                    Return ShortReportTable

                Case "district"

                    ' If We are dealing with a district
                    Try
                        'Get the unit numbers within the district
                        sql = "Select Unit_Number as Org, Unit_ShortName, Unit_District from Dim_Unit Where Unit_District=@District Order By Unit_Number"

                        ' The district is passed as a bound @District parameter, not substituted
                        ' into the text.
                        OrgCommand = New SqlCommand(sql, Connection)
                        OrgCommand.Parameters.Add(New SqlParameter("@District", CStr(Params("@REPORTON"))))
                        OrgCommand.CommandTimeout = 60
                        OrgAdapter = New SqlDataAdapter(OrgCommand)
                        OrgAdapter.Fill(OrgTable)

                        For Each UnitRow As DataRow In OrgTable.Rows
                            ' @REPORTTYPE and @REPORTON are overwritten on Params for each unit,
                            ' so after the loop Params holds the last unit's values rather than
                            ' the original request.
                            Params("@REPORTTYPE") = "unit"
                            Params("@REPORTON") = UnitRow("Org")
                            StandardReportTable = Me.GetActualVsLastYearPNLReport(Connection, Params)
                            If Not StandardReportTable Is Nothing Then
                                For Each Rw As DataRow In StandardReportTable.Rows
                                    ' Unit rows are labelled "number:short name"; for example,
                                    ' unit 12 with short name North gives "12:North".
                                    Rw("Org") = UnitRow("Org") & ":" & UnitRow("Unit_ShortName")
                                    Rw("SortOrder") = 1
                                    ' Rows.Add with ItemArray copies the values into a new row of
                                    ' ShortReportTable, because a row owned by another table
                                    ' cannot be added directly. The copy is positional, so both
                                    ' tables need the same column order.
                                    ShortReportTable.Rows.Add(Rw.ItemArray)
                                Next
                            End If
                        Next
                    Catch ex As Exception
                        Throw New Exception("Districts: " & ex.Message.ToString)
                    End Try

                Case "region"

                    Try
                        'Get the districts within the region
                        sql = "Select Unit_District as Org, Unit_Region from Dim_Unit Where Unit_Region=@Region Group By Unit_District, Unit_Region"

                        OrgCommand = New SqlCommand(sql, Connection)
                        OrgCommand.Parameters.Add(New SqlParameter("@Region", CStr(Params("@REPORTON"))))
                        OrgCommand.CommandTimeout = 60
                        OrgAdapter = New SqlDataAdapter(OrgCommand)
                        OrgAdapter.Fill(OrgTable)

                        For Each DistrictRow As DataRow In OrgTable.Rows
                            ' Each district is requested as one district-level report, not broken
                            ' down further, so a region report holds one block per district.
                            Params("@REPORTTYPE") = "district"
                            Params("@REPORTON") = DistrictRow("Org")
                            StandardReportTable = Me.GetActualVsLastYearPNLReport(Connection, Params)
                            If Not StandardReportTable Is Nothing Then
                                For Each Rw As DataRow In StandardReportTable.Rows
                                    Rw("Org") = DistrictRow("Org")
                                    Rw("SortOrder") = 1
                                    ShortReportTable.Rows.Add(Rw.ItemArray)
                                Next
                            End If
                        Next
                    Catch ex As Exception
                        Throw New Exception("Regions: " & ex.Message.ToString)
                    End Try

                Case "all", "national"

                    Try
                        'Get the regions
                        sql = "Select Unit_Region as Org, Unit_National = 'All' from dim_unit Group By Unit_Region"

                        OrgCommand = New SqlCommand(sql, Connection)
                        OrgCommand.CommandTimeout = 60
                        OrgAdapter = New SqlDataAdapter(OrgCommand)
                        OrgAdapter.Fill(OrgTable)

                        For Each RegionRow As DataRow In OrgTable.Rows
                            Params("@REPORTTYPE") = "region"
                            Params("@REPORTON") = RegionRow("Org")
                            StandardReportTable = Me.GetActualVsLastYearPNLReport(Connection, Params)
                            If Not StandardReportTable Is Nothing Then
                                For Each Rw As DataRow In StandardReportTable.Rows
                                    Rw("Org") = RegionRow("Org")
                                    Rw("SortOrder") = 1
                                    ShortReportTable.Rows.Add(Rw.ItemArray)
                                Next
                            End If
                        Next
                    Catch ex As Exception
                        Throw New Exception("National: " & ex.Message.ToString)
                    End Try

            End Select

            Try
                ' A close failure is rethrown with the "Connection Close: " prefix. The unit
                ' branch and a Nothing first result return before this close is reached.
                Connection.Close()
            Catch ex As Exception
                Throw New Exception("Connection Close: " & ex.Message.ToString)
            End Try


            OrgCommand = Nothing
            OrgAdapter = Nothing

        End If

        Return ShortReportTable
    End Function

#End Region

End Class
