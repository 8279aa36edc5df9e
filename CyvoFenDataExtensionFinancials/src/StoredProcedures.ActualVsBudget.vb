' Builds a profit-and-loss table that sets actual amounts beside budget amounts for the week,
' period, quarter and year to date. The fiscal calendar row for the end date is read first,
' because the budget query and every range query take their dates from that row. The report
' layout, one budget table and eight range tables are then filled by substituting tokens into SQL
' templates read as resources. After the connection closes, everything is in memory: amounts are
' copied onto layout rows by DetailID, flagged signs are reversed, calculated rows are summed from
' other rows, and percentage columns are derived against a divisor row. A summary request finally
' drops the plain detail rows.
Imports System
Imports System.Data
Imports System.Collections
Imports System.Data.SqlClient

Partial Public Class StoredProcedures

    ''' <summary>
    ''' Returns the layout table from the format query, with its amount columns filled and ten
    ''' percentage columns appended. A failure in the load stage or the calculation stage is
    ''' rethrown as a new Exception whose message joins the inner message, stack trace and source.
    ''' </summary>
    Public Function GetActualVsBudgetPNLReport(ByVal Connection As SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

        ' Every lookup below uses the parameter name with its @ prefix as the key into this
        ' SortedList.
        Dim Args As SortedList = GetArguments(Params)
        Dim sSQL As String
        Dim iReportID As Integer

        Dim dtPNLFormat As DataTable
        Dim dtBudget As DataTable
        Dim dtFiscal As DataTable
        Dim dtBudgetRangeWTD As DataTable
        Dim dtBudgetRangeQTD As DataTable
        Dim dtBudgetRangePTD As DataTable
        Dim dtBudgetRangeYTD As DataTable
        Dim dtDateRangeWTD As DataTable
        Dim dtDateRangeQTD As DataTable
        Dim dtDateRangePTD As DataTable
        Dim dtDateRangeYTD As DataTable

        Dim sPNLFormatSQL As String
        Dim sPNLBudgetSQL As String
        Dim sBudgetRangeSQL As String
        Dim sPNLFiscalSQL As String
        Dim sDateRangeSQL As String

        ' @REPORTID defaults to 1 when absent and is only used to fill #REPORTID# in the format
        ' query.
        iReportID = IIf(Args.Contains("@REPORTID"), Args("@REPORTID"), 1)

        dtBudget = New DataTable
        dtBudgetRangeWTD = New DataTable
        dtBudgetRangePTD = New DataTable
        dtBudgetRangeQTD = New DataTable
        dtBudgetRangeYTD = New DataTable
        dtDateRangeWTD = New DataTable
        dtDateRangePTD = New DataTable
        dtDateRangeQTD = New DataTable
        dtDateRangeYTD = New DataTable
        dtFiscal = New DataTable
        dtPNLFormat = New DataTable

        ' A closed connection is opened here and closed again after the last query, so on success
        ' the caller gets it back closed. A Nothing connection fails before any SQL is built.
        If Not (Connection Is Nothing) Then
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If
        Else
            Throw New Exception("Invalid connection")
        End If

        ' The templates hold tokens such as #STARTDATE# that are filled by plain String.Replace.
        ' The budget-range and date-range templates are each reused four times with different
        ' start dates.
        sPNLFormatSQL = GetResourceText("PNLFormat_SQL.txt")
        sPNLBudgetSQL = GetResourceText("PNLBudget_SQL.txt")
        sBudgetRangeSQL = GetResourceText("PNLBudgetRange_SQL.txt")
        sPNLFiscalSQL = GetResourceText("PNLFiscal_SQL.txt")
        sDateRangeSQL = GetResourceText("PNLDateRange_SQL.txt")

        ' A missing key reads back as Nothing, which VB compares equal to an empty string, so this
        ' branch covers both an absent and a blank start date. The inner test then either adds the
        ' key or overwrites it with today's short date.
        If Args("@STARTDATE") = "" Then
            If Not Args.Contains("@STARTDATE") Then
                Args.Add("@STARTDATE", Now.ToShortDateString.ToString)
            Else
                Args("@STARTDATE") = Now.ToShortDateString.ToString
            End If
        End If
        ' A blank end date collapses the request to the single start day.
        If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")

        sSQL = ""

        Try

            ' The fiscal lookup must run first, because the budget query and all eight range
            ' queries read FiscalYear, FiscalPeriod, DateToProc or a range start from its first
            ' row. It is keyed on the end date, so every to-date range ends at that row's
            ' DateToProc. An empty result makes Rows(0) throw, and the Catch below rewraps that
            ' error.
            sSQL = sPNLFiscalSQL.Replace("#DATETOPROC#", CType(Args("@ENDDATE"), Date).ToShortDateString)
            ' Every query passes through DoUnitReplacements after its date tokens are filled, with
            ' @REPORTTYPE and @REPORTON or with empty strings when those keys are absent.
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmd As New SqlCommand(sSQL, Connection)
            ' Each command here gets a 60-second timeout in place of the SqlCommand default of 30.
            cmd.CommandTimeout = 60
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(dtFiscal)

            sSQL = sPNLFormatSQL.Replace("#STARTDATE#", CType(Args("@STARTDATE"), Date).ToShortDateString).Replace("#ENDDATE#", CType(Args("@ENDDATE"), Date).ToShortDateString).Replace("#REPORTID#", CStr(iReportID))
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdPNLFormat As New SqlCommand(sSQL, Connection)
            cmdPNLFormat.CommandTimeout = 60
            ' @ReportOn is also bound as a real parameter on every query except the fiscal lookup.
            ' Concatenating with "" turns a missing value into an empty string rather than a null
            ' value.
            cmdPNLFormat.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daPNLFormat As New SqlDataAdapter(cmdPNLFormat)
            daPNLFormat.Fill(dtPNLFormat)


            ' The budget query is scoped to the fiscal year and period that contain the end date,
            ' not to the requested start and end dates.
            sSQL = sPNLBudgetSQL.Replace("#FISCALYEAR#", CStr(dtFiscal.Rows(0).Item("FiscalYear"))).Replace("#FISCALPERIOD#", CStr(dtFiscal.Rows(0).Item("FiscalPeriod")))
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdBudget As New SqlCommand(sSQL, Connection)
            cmdBudget.CommandTimeout = 60
            cmdBudget.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daBudget As New SqlDataAdapter(cmdBudget)
            daBudget.Fill(dtBudget)

            ' The four budget-range queries share one template and one end date (DateToProc); only
            ' the start changes. WTD starts at FirstDayOfWeek, QTD at QuarterStart, PTD at
            ' FirstDayOfPeriod and YTD at FirstDayThisYear.
            sSQL = sBudgetRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfWeek"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdBudgetWTD As New SqlCommand(sSQL, Connection)
            cmdBudgetWTD.CommandTimeout = 60
            cmdBudgetWTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daBudgetWTD As New SqlDataAdapter(cmdBudgetWTD)
            daBudgetWTD.Fill(dtBudgetRangeWTD)

            sSQL = sBudgetRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("QuarterStart"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdBudgetQTD As New SqlCommand(sSQL, Connection)
            cmdBudgetQTD.CommandTimeout = 60
            cmdBudgetQTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daBudgetQTD As New SqlDataAdapter(cmdBudgetQTD)
            daBudgetQTD.Fill(dtBudgetRangeQTD)

            sSQL = sBudgetRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfPeriod"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdBudgetPTD As New SqlCommand(sSQL, Connection)
            cmdBudgetPTD.CommandTimeout = 60
            cmdBudgetPTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daBudgetPTD As New SqlDataAdapter(cmdBudgetPTD)
            daBudgetPTD.Fill(dtBudgetRangePTD)

            sSQL = sBudgetRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayThisYear"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdBudgetYTD As New SqlCommand(sSQL, Connection)
            cmdBudgetYTD.CommandTimeout = 60
            cmdBudgetYTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daBudgetYTD As New SqlDataAdapter(cmdBudgetYTD)
            daBudgetYTD.Fill(dtBudgetRangeYTD)

            ' Actuals use the same four start dates against the date-range template, so each
            ' actual column spans exactly the same days as the budget column of the same name.
            sSQL = sDateRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfWeek"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdDateRangeWTD As New SqlCommand(sSQL, Connection)
            cmdDateRangeWTD.CommandTimeout = 60
            cmdDateRangeWTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daDateRangeWTD As New SqlDataAdapter(cmdDateRangeWTD)
            daDateRangeWTD.Fill(dtDateRangeWTD)

            sSQL = sDateRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("QuarterStart"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdDateRangeQTD As New SqlCommand(sSQL, Connection)
            cmdDateRangeQTD.CommandTimeout = 60
            cmdDateRangeQTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daDateRangeQTD As New SqlDataAdapter(cmdDateRangeQTD)
            daDateRangeQTD.Fill(dtDateRangeQTD)

            sSQL = sDateRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayOfPeriod"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdDateRangePTD As New SqlCommand(sSQL, Connection)
            cmdDateRangePTD.CommandTimeout = 60
            cmdDateRangePTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daDateRangePTD As New SqlDataAdapter(cmdDateRangePTD)
            daDateRangePTD.Fill(dtDateRangePTD)

            sSQL = sDateRangeSQL.Replace("#STARTDATE#", CType(dtFiscal.Rows(0).Item("FirstDayThisYear"), Date).ToShortDateString).Replace("#ENDDATE#", CType(dtFiscal.Rows(0).Item("DateToProc"), Date).ToShortDateString)
            sSQL = DoUnitReplacements(sSQL, IIf(Args.Contains("@REPORTTYPE"), Args("@REPORTTYPE"), ""), IIf(Args.Contains("@REPORTON"), Args("@REPORTON"), ""))
            Dim cmdDateRangeYTD As New SqlCommand(sSQL, Connection)
            cmdDateRangeYTD.CommandTimeout = 60
            cmdDateRangeYTD.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
            Dim daDateRangeYTD As New SqlDataAdapter(cmdDateRangeYTD)
            daDateRangeYTD.Fill(dtDateRangeYTD)

            ' The connection is closed only when every load succeeded. Everything after this point
            ' works on the in-memory tables.
            Connection.Close()
            cmd = Nothing
            da = Nothing

        Catch ex As Exception
            ' The query that failed is not named in this message, so the inner stack trace is the
            ' only pointer to the failing step.
            Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
        End Try

        Try
            'For each report item, copy the actuals and budget to the rowset to be passed back.
            Dim i As Integer = 0
            ' i tracks the position of r, so Rows(i) and r are the same row in this loop and in
            ' the later ones. No rows are added or removed until the summary step at the end.
            For Each r As DataRow In dtPNLFormat.Rows
                ' Rows with DetailID 0 are not matched to any source table and keep the values the
                ' format query returned until the add/subtract pass.
                If Not r("DetailID") = 0 Then
                    Try
                        ' Each lookup takes the first row whose DetailID matches and copies its
                        ' DateTotal. When nothing matches, indexing the empty array throws and the
                        ' empty Catch leaves that column unchanged, so one missing source row does
                        ' not stop the other columns.
                        dtPNLFormat.Rows(i).Item("WTD") = dtDateRangeWTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch
                    End Try
                    Try
                        dtPNLFormat.Rows(i).Item("PTD") = dtDateRangePTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                    Try
                        dtPNLFormat.Rows(i).Item("QTD") = dtDateRangeQTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                    Try
                        dtPNLFormat.Rows(i).Item("YTD") = dtDateRangeYTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                    Try
                        ' Budget comes from the fiscal-period budget table; the B-prefixed columns
                        ' come from the four budget-range tables.
                        dtPNLFormat.Rows(i).Item("Budget") = dtBudget.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                    Try
                        dtPNLFormat.Rows(i).Item("BWTD") = dtBudgetRangeWTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                    Try
                        dtPNLFormat.Rows(i).Item("BQTD") = dtBudgetRangeQTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                    Try
                        dtPNLFormat.Rows(i).Item("BPTD") = dtBudgetRangePTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                    Try
                        dtPNLFormat.Rows(i).Item("BYTD") = dtBudgetRangeYTD.Select("DetailID=" & r("DetailID"))(0).Item("DateTotal")
                    Catch

                    End Try
                End If
                i = i + 1
            Next

            Dim sLastFilter As String = ""
            Try
                'Next, if any amounts need to be reversed, do that
                i = 0
                For Each r As DataRow In dtPNLFormat.Rows
                    ' Signs are reversed before the add/subtract pass, so calculated rows combine
                    ' already-reversed values. For example, a row holding 500 with ReverseSign set
                    ' becomes -500, and a total that adds it receives -500.
                    If r("ReverseSign") = True Then
                        dtPNLFormat.Rows(i).Item("DateTotal") = dtPNLFormat.Rows(i).Item("DateTotal") * -1
                        dtPNLFormat.Rows(i).Item("WTD") = dtPNLFormat.Rows(i).Item("WTD") * -1
                        dtPNLFormat.Rows(i).Item("QTD") = dtPNLFormat.Rows(i).Item("QTD") * -1
                        dtPNLFormat.Rows(i).Item("PTD") = dtPNLFormat.Rows(i).Item("PTD") * -1
                        dtPNLFormat.Rows(i).Item("YTD") = dtPNLFormat.Rows(i).Item("YTD") * -1
                        dtPNLFormat.Rows(i).Item("Budget") = dtPNLFormat.Rows(i).Item("Budget") * -1
                        dtPNLFormat.Rows(i).Item("BWTD") = dtPNLFormat.Rows(i).Item("BWTD") * -1
                        dtPNLFormat.Rows(i).Item("BQTD") = dtPNLFormat.Rows(i).Item("BQTD") * -1
                        dtPNLFormat.Rows(i).Item("BPTD") = dtPNLFormat.Rows(i).Item("BPTD") * -1
                        dtPNLFormat.Rows(i).Item("BYTD") = dtPNLFormat.Rows(i).Item("BYTD") * -1
                    End If
                    i = i + 1
                Next

                'Next, process the add/subtract logic.
                i = 0
                Dim sFilter As String = ""
                For Each r As DataRow In dtPNLFormat.Rows
                    ' The filter is reset per row so IDs from one row never leak into the next
                    ' row's Select.
                    sFilter = ""

                    'Figure out the Add logic.
                    If Not IsDBNull(r("AddIDs")) Then
                        'AddIDs is never 0, but it might be ""
                        If Not r("AddIDs") = "" Then

                            ' AddIDs is a comma list. CalcReportAmt makes each ID match ReportID;
                            ' otherwise CalcDetailAmt makes it match DetailID. When both flags are
                            ' set, ReportID wins.
                            For Each sID As String In CStr(r("AddIDs")).Split(",")
                                If r("CalcReportAmt") = True Then
                                    sFilter = sFilter & "ReportID=" & sID & " OR "
                                ElseIf r("CalcDetailAmt") = True Then
                                    sFilter = sFilter & "DetailID=" & sID & " OR "
                                End If
                            Next
                            ' For "5,7" with CalcReportAmt set, the filter is "ReportID=5 OR
                            ' ReportID=7 OR ". Cutting the last three characters removes "OR " and
                            ' leaves a trailing space that Select ignores.
                            sFilter = sFilter.Substring(0, sFilter.Length - 3)

                            sLastFilter = "Add:" & sFilter

                            ' Select sees current values, and rows are processed in table order. A
                            ' calculated row that refers to another calculated row therefore gets
                            ' that row's final total only if the referenced row comes earlier in
                            ' the table; a later one still holds its pre-calculation amounts.
                            For Each addrow As DataRow In dtPNLFormat.Select(sFilter)
                                ' All ten amount columns are accumulated in place onto row i, so
                                ' the calculated row's own starting values are part of its result.
                                dtPNLFormat.Rows(i).Item("DateTotal") = dtPNLFormat.Rows(i).Item("DateTotal") + addrow.Item("DateTotal")
                                dtPNLFormat.Rows(i).Item("WTD") = dtPNLFormat.Rows(i).Item("WTD") + addrow.Item("WTD")
                                dtPNLFormat.Rows(i).Item("QTD") = dtPNLFormat.Rows(i).Item("QTD") + addrow.Item("QTD")
                                dtPNLFormat.Rows(i).Item("PTD") = dtPNLFormat.Rows(i).Item("PTD") + addrow.Item("PTD")
                                dtPNLFormat.Rows(i).Item("YTD") = dtPNLFormat.Rows(i).Item("YTD") + addrow.Item("YTD")
                                dtPNLFormat.Rows(i).Item("Budget") = dtPNLFormat.Rows(i).Item("Budget") + addrow.Item("Budget")
                                dtPNLFormat.Rows(i).Item("BWTD") = dtPNLFormat.Rows(i).Item("BWTD") + addrow.Item("BWTD")
                                dtPNLFormat.Rows(i).Item("BQTD") = dtPNLFormat.Rows(i).Item("BQTD") + addrow.Item("BQTD")
                                dtPNLFormat.Rows(i).Item("BPTD") = dtPNLFormat.Rows(i).Item("BPTD") + addrow.Item("BPTD")
                                dtPNLFormat.Rows(i).Item("BYTD") = dtPNLFormat.Rows(i).Item("BYTD") + addrow.Item("BYTD")
                            Next
                        End If
                    End If

                    'Figure out the subtract logic.
                    sFilter = ""
                    ' Subtraction runs after addition on the same row and builds its filter the
                    ' same way. The result is the row's own value plus the AddIDs rows minus the
                    ' SubtractIDs rows. For example, own 0, adding 1000 and 200, then subtracting
                    ' 300 gives 900 in each column.
                    If Not IsDBNull(r("SubtractIDs")) Then
                        'SubtractIDs is never 0, but it might be ""
                        If Not r("SubtractIDs") = "" Then
                            For Each sID As String In CStr(r("SubtractIDs")).Split(",")
                                If r("CalcReportAmt") = True Then
                                    sFilter = sFilter & "ReportID=" & sID & " OR "
                                ElseIf r("CalcDetailAmt") = True Then
                                    sFilter = sFilter & "DetailID=" & sID & " OR "
                                End If
                            Next
                            sFilter = sFilter.Substring(0, sFilter.Length - 3)
                            sLastFilter = "Subtract:" & sFilter

                            For Each subtractrow As DataRow In dtPNLFormat.Select(sFilter)
                                dtPNLFormat.Rows(i).Item("DateTotal") = dtPNLFormat.Rows(i).Item("DateTotal") - subtractrow.Item("DateTotal")
                                dtPNLFormat.Rows(i).Item("WTD") = dtPNLFormat.Rows(i).Item("WTD") - subtractrow.Item("WTD")
                                dtPNLFormat.Rows(i).Item("QTD") = dtPNLFormat.Rows(i).Item("QTD") - subtractrow.Item("QTD")
                                dtPNLFormat.Rows(i).Item("PTD") = dtPNLFormat.Rows(i).Item("PTD") - subtractrow.Item("PTD")
                                dtPNLFormat.Rows(i).Item("YTD") = dtPNLFormat.Rows(i).Item("YTD") - subtractrow.Item("YTD")
                                dtPNLFormat.Rows(i).Item("Budget") = dtPNLFormat.Rows(i).Item("Budget") - subtractrow.Item("Budget")
                                dtPNLFormat.Rows(i).Item("BWTD") = dtPNLFormat.Rows(i).Item("BWTD") - subtractrow.Item("BWTD")
                                dtPNLFormat.Rows(i).Item("BQTD") = dtPNLFormat.Rows(i).Item("BQTD") - subtractrow.Item("BQTD")
                                dtPNLFormat.Rows(i).Item("BPTD") = dtPNLFormat.Rows(i).Item("BPTD") - subtractrow.Item("BPTD")
                                dtPNLFormat.Rows(i).Item("BYTD") = dtPNLFormat.Rows(i).Item("BYTD") - subtractrow.Item("BYTD")
                            Next
                        End If
                    End If
                    i = i + 1
                Next
            Catch ex As Exception
                ' This covers the sign and add/subtract passes. Unlike the copy loop, a failure
                ' here is not swallowed and ends the whole report.
                Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
            End Try

            ' The percentage columns are added only now, so they do not exist during the earlier
            ' passes and start as DBNull on every row.
            dtPNLFormat.Columns.Add("DateTotalPerc", GetType(Double))
            dtPNLFormat.Columns.Add("WTDPerc", GetType(Double))
            dtPNLFormat.Columns.Add("QTDPerc", GetType(Double))
            dtPNLFormat.Columns.Add("PTDPerc", GetType(Double))
            dtPNLFormat.Columns.Add("YTDPerc", GetType(Double))
            dtPNLFormat.Columns.Add("BudgetPerc", GetType(Double))
            dtPNLFormat.Columns.Add("BWTDPerc", GetType(Double))
            dtPNLFormat.Columns.Add("BQTDPerc", GetType(Double))
            dtPNLFormat.Columns.Add("BPTDPerc", GetType(Double))
            dtPNLFormat.Columns.Add("BYTDPerc", GetType(Double))

            ' Calculate the percentages
            i = 0
            For Each r As DataRow In dtPNLFormat.Rows
                ' Percentages are fractions, not scaled by 100: a YTD of 250 against a divisor row
                ' whose YTD is 1000 gives 0.25. When no row has the divisor ReportID, none of the
                ' ten columns is written, so they stay DBNull, whereas a PercDivReportID of 0 sets
                ' them all to 0.
                If Not r("PercDivReportID") = 0 Then
                    'If the ReportID we should divide by returns rows, then the ReportID exists, and we can continue.
                    If dtPNLFormat.Select("ReportID=" & r("PercDivReportID")).Length > 0 Then
                        'Look for cases where we have a 0 divisor.  Percentage so default is 0 in this case.
                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("DateTotal") = 0 Then
                            ' The divisor row is looked up again by ReportID for every column, and
                            ' the first match in table order is used. Its amounts are final
                            ' because all add/subtract work has already finished.
                            dtPNLFormat.Rows(i).Item("DateTotalPerc") = dtPNLFormat.Rows(i).Item("DateTotal") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("DateTotal")
                        Else
                            dtPNLFormat.Rows(i).Item("DateTotalPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("WTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("WTDPerc") = dtPNLFormat.Rows(i).Item("WTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("WTD")
                        Else
                            dtPNLFormat.Rows(i).Item("WTDPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("QTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("QTDPerc") = dtPNLFormat.Rows(i).Item("QTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("QTD")
                        Else
                            dtPNLFormat.Rows(i).Item("QTDPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("PTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("PTDPerc") = dtPNLFormat.Rows(i).Item("PTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("PTD")
                        Else
                            dtPNLFormat.Rows(i).Item("PTDPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("YTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("YTDPerc") = dtPNLFormat.Rows(i).Item("YTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("YTD")
                        Else
                            dtPNLFormat.Rows(i).Item("YTDPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("Budget") = 0 Then
                            dtPNLFormat.Rows(i).Item("BudgetPerc") = dtPNLFormat.Rows(i).Item("Budget") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("Budget")
                        Else
                            dtPNLFormat.Rows(i).Item("BudgetPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BWTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("BWTDPerc") = dtPNLFormat.Rows(i).Item("BWTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BWTD")
                        Else
                            dtPNLFormat.Rows(i).Item("BWTDPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BQTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("BQTDPerc") = dtPNLFormat.Rows(i).Item("BQTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BQTD")
                        Else
                            dtPNLFormat.Rows(i).Item("BQTDPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BPTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("BPTDPerc") = dtPNLFormat.Rows(i).Item("BPTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BPTD")
                        Else
                            dtPNLFormat.Rows(i).Item("BPTDPerc") = 0
                        End If

                        If Not dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BYTD") = 0 Then
                            dtPNLFormat.Rows(i).Item("BYTDPerc") = dtPNLFormat.Rows(i).Item("BYTD") / dtPNLFormat.Select("ReportID=" & r("PercDivReportID"))(0).Item("BYTD")
                        Else
                            dtPNLFormat.Rows(i).Item("BYTDPerc") = 0
                        End If
                    End If
                Else
                    ' We are not going to do divide, so just throw a default 0 into the percentage columns
                    dtPNLFormat.Rows(i).Item("DateTotalPerc") = 0
                    dtPNLFormat.Rows(i).Item("WTDPerc") = 0
                    dtPNLFormat.Rows(i).Item("QTDPerc") = 0
                    dtPNLFormat.Rows(i).Item("PTDPerc") = 0
                    dtPNLFormat.Rows(i).Item("YTDPerc") = 0
                    dtPNLFormat.Rows(i).Item("BudgetPerc") = 0
                    dtPNLFormat.Rows(i).Item("BWTDPerc") = 0
                    dtPNLFormat.Rows(i).Item("BQTDPerc") = 0
                    dtPNLFormat.Rows(i).Item("BPTDPerc") = 0
                    dtPNLFormat.Rows(i).Item("BYTDPerc") = 0
                End If
                i = i + 1
            Next


            ' In summary mode, rows with both CalcDetailAmt and CalcReportAmt false are removed
            ' only after all sums and percentages are computed. The remaining calculated rows
            ' therefore still include the dropped detail amounts.
            If Args.Contains("@REPORTDETAIL") Then
                If CStr(Args("@REPORTDETAIL")).ToLower = "summary" Then
                    ' Select returns an array of rows, so removing those rows from the table while
                    ' looping over the array does not disturb the loop.
                    For Each r As DataRow In dtPNLFormat.Select("CalcDetailAmt = 0 AND CalcReportAmt=0")
                        dtPNLFormat.Rows.Remove(r)
                    Next
                End If
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)

        End Try

        Return (dtPNLFormat)

    End Function

End Class
