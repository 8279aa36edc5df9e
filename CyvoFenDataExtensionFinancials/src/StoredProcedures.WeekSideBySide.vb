' Produces the PNL week side-by-side table. Four SQL texts are read from embedded resources, their
' placeholders are filled from the caller's parameters, and seven queries run on one connection,
' each into its own DataTable. The fiscal query has to run first, because its first row supplies
' the fiscal year and period and the date bounds that the budget, five week and period-to-date
' queries use. The format query's rows then receive each lookup's DateTotal by DetailID, have
' their signs reversed where flagged, are rolled up from other rows through AddIDs and
' SubtractIDs, and are divided by a divisor row to give ratio columns. Each step reads what the
' previous one wrote, and the summary option then drops rows that are not calculated lines.
Imports System.Data.SqlClient

Partial Public Class StoredProcedures
 

    Public Function GetWeekSideBySidePNLReport(ByVal Connection As SqlConnection, ByVal Params As DSXParameterCollection) As DataTable
        Dim Args As SortedList = GetArguments(Params)
        Dim reportID As Integer

        ' IIf evaluates both arms, which does not fail here because the SortedList indexer yields
        ' Nothing for a missing key; without @REPORTID the format query is run for report 1.
        reportID = IIf(Args.Contains("@REPORTID"), Args("@REPORTID"), 1)

        Dim ds As New DataTable
        Dim PTDDS As New DataTable, FiscalDS As New DataTable, BudgetDS As New DataTable
        Dim dsW1 As New DataTable, dsW2 As New DataTable, dsW3 As New DataTable, dsW4 As New DataTable, dsW5 As New DataTable
        If Not Connection Is Nothing Then
            Dim myAdapter As SqlDataAdapter
            Dim sql As String
            Dim cmd As SqlCommand
            Dim SelectFilter As String, LastFilter As String
            Dim FiscalSQL As String, BudgetSQL As String, ProcDateRangeSQL As String
            Dim FormatSQL As String
            Dim rw As DataRow, MatchRow As DataRow

            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            ' All four texts are loaded before any query runs, so a missing resource fails in
            ' GetResourceText with the resource name in the message, and no query is sent.
            FormatSQL = GetResourceText("PNLFormat_SQL.txt")
            FiscalSQL = GetResourceText("PNLFiscal_SQL.txt")
            BudgetSQL = GetResourceText("PNLBudget_SQL.txt")
            ProcDateRangeSQL = GetResourceText("PNLDateRange_SQL.txt")

            ' A missing key reads as Nothing, which equals "" in VB, so an absent or blank start
            ' date becomes today's date as short-date text; the Contains check decides between
            ' adding and overwriting the key.
            If Args("@STARTDATE") = "" Then
                If Not Args.Contains("@STARTDATE") Then
                    Args.Add("@STARTDATE", Now.ToShortDateString.ToString)
                Else
                    Args("@STARTDATE") = Now.ToShortDateString.ToString
                End If
            End If
            ' Assigning through the SortedList indexer adds the key when it is missing, so
            ' @ENDDATE exists from here on; with no dates given, start and end are both today and
            ' the range is a single day.
            If Args("@ENDDATE") = "" Then Args("@ENDDATE") = Args("@STARTDATE")
            sql = ""
            Try
                ' Only the end date reaches the fiscal query. Dates are parsed by CDate and
                ' written back by ToShortDateString, both under the current culture, and spliced
                ' into the SQL as text. If the query returns no row, the later Rows(0) access
                ' throws and the handler below rewraps the error.
                sql = FiscalSQL.Replace("#DATETOPROC#", CDate(Args("@ENDDATE")).ToShortDateString)
                ' DoUnitReplacements picks the unit filter: with @REPORTTYPE "District" and
                ' @REPORTON "14", the quoted '#DISTRICT#' becomes @ReportOn, the other unit
                ' placeholders become empty and #ALL# becomes 0. An empty or unknown type, or an
                ' empty @REPORTON, empties all three and sets #ALL# to 1.
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(FiscalDS)

                ' The format query supplies the rows and the columns that later steps read, such
                ' as DetailID, ReportID, ReverseSign, AddIDs, SubtractIDs, CalcReportAmt,
                ' CalcDetailAmt and PercDivReportID; its row order decides the order in which
                ' roll-ups are applied.
                sql = FormatSQL.Replace("#STARTDATE#", CDate(Args("@STARTDATE")).ToShortDateString).Replace("#ENDDATE#", CDate(Args("@ENDDATE")).ToShortDateString).Replace("#REPORTID#", CStr(reportID))
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                ' Concatenating with "" turns a missing @REPORTON, read as Nothing, into an empty
                ' string, so the parameter is given a string value in every case.
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(ds)

                ' The budget is selected by the fiscal row's year and period, not by the requested
                ' dates, so two end dates that map to the same fiscal year and period give the
                ' same budget.
                sql = BudgetSQL.Replace("#FISCALYEAR#", CStr(FiscalDS.Rows(0).Item("FiscalYear"))).Replace("#FISCALPERIOD#", CStr(FiscalDS.Rows(0).Item("FiscalPeriod")))
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(BudgetDS)

                'get date total for w1
                sql = ProcDateRangeSQL.Replace("#STARTDATE#", CDate(FiscalDS.Rows(0).Item("W1Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalDS.Rows(0).Item("W1End")).ToShortDateString)
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(dsW1)
                'get date total for w2
                sql = ProcDateRangeSQL.Replace("#STARTDATE#", CDate(FiscalDS.Rows(0).Item("W2Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalDS.Rows(0).Item("W2End")).ToShortDateString)
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(dsW2)
                'get date total for w3
                sql = ProcDateRangeSQL.Replace("#STARTDATE#", CDate(FiscalDS.Rows(0).Item("W3Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalDS.Rows(0).Item("W3End")).ToShortDateString)
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(dsW3)
                'get date total for w4
                sql = ProcDateRangeSQL.Replace("#STARTDATE#", CDate(FiscalDS.Rows(0).Item("W4Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalDS.Rows(0).Item("W4End")).ToShortDateString)
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(dsW4)
                'get date total for w5
                sql = ProcDateRangeSQL.Replace("#STARTDATE#", CDate(FiscalDS.Rows(0).Item("W5Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalDS.Rows(0).Item("W5End")).ToShortDateString)
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(dsW5)
                'get date total for full time frame for running total

                sql = ProcDateRangeSQL.Replace("#STARTDATE#", CDate(FiscalDS.Rows(0).Item("FirstDayOfPeriod")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalDS.Rows(0).Item("DateToProc")).ToShortDateString)
                ' The period-to-date range runs from the fiscal row's FirstDayOfPeriod to its
                ' DateToProc; its DateTotal per DetailID later lands in the PTD column.
                sql = DoUnitReplacements(sql, IIf(Args.Contains("@REPORTTYPE"), CStr(Args("@REPORTTYPE")), ""), IIf(Args.Contains("@REPORTON"), CStr(Args("@REPORTON")), ""))
                cmd = New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 60
                cmd.Parameters.Add(New SqlParameter("@ReportOn", "" & Args("@REPORTON")))
                myAdapter = New SqlDataAdapter(cmd)
                myAdapter.Fill(PTDDS)

                Connection.Close()
                cmd = Nothing
                myAdapter = Nothing
            Catch ex As Exception
                ' The original message, stack trace and source are joined with line breaks into
                ' the new exception's message; the original exception is not attached as the inner
                ' exception.
                Throw New Exception(ex.Message.ToString & vbCrLf & _
                        ex.StackTrace.ToString & vbCrLf & _
                        ex.Source.ToString)
            End Try

            Try
                'now put in everything
                Dim rwx As Integer = 0
                ' rwx runs alongside For Each so that ds.Rows(rwx) is the current row. It has to
                ' be advanced for every row, including skipped ones, or later values would be
                ' written into the wrong row. Rows with DetailID 0 get no lookups.
                For Each rw In ds.Rows
                    If Not rw("DetailID") = 0 Then
                        Try
                            ' For DetailID 42 the filter is "DetailID=42", and the first match's
                            ' DateTotal is copied. With no match, indexing the empty array throws
                            ' and the empty Catch keeps the value the format query gave, so each
                            ' column succeeds or fails on its own.
                            ds.Rows(rwx)("PTD") = PTDDS.Select("DetailID=" & rw("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            ds.Rows(rwx)("Budget") = BudgetDS.Select("DetailID=" & rw("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            ds.Rows(rwx)("W1") = dsW1.Select("DetailID=" & rw("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            ds.Rows(rwx)("W2") = dsW2.Select("DetailID=" & rw("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            ds.Rows(rwx)("W3") = dsW3.Select("DetailID=" & rw("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            ds.Rows(rwx)("W4") = dsW4.Select("DetailID=" & rw("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            ds.Rows(rwx)("W5") = dsW5.Select("DetailID=" & rw("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                    End If
                    rwx += 1
                Next
                LastFilter = ""
                Try
                    'adjust reverse sign stuff
                    rwx = 0
                    For Each rw In ds.Rows
                        ' Reversal comes before the roll-ups, so a calculated row sums the already
                        ' flipped values of the rows it refers to; DateTotal from the format query
                        ' is flipped as well.
                        If rw("ReverseSign") = True Then
                            ds.Rows(rwx)("DateTotal") *= -1
                            ds.Rows(rwx)("PTD") *= -1
                            ds.Rows(rwx)("Budget") *= -1

                            ds.Rows(rwx)("W1") *= -1
                            ds.Rows(rwx)("W2") *= -1
                            ds.Rows(rwx)("W3") *= -1
                            ds.Rows(rwx)("W4") *= -1
                            ds.Rows(rwx)("W5") *= -1
                        End If
                        rwx += 1
                    Next
                    rwx = 0
                    SelectFilter = ""
                    For Each rw In ds.Rows
                        SelectFilter = ""
                        ' A DBNull or empty AddIDs means this row adds nothing.
                        If Not IsDBNull(rw("AddIDs")) Then

                            If Not rw("AddIDs") = "" Then
                                ' With AddIDs "10,12" and CalcReportAmt True, this builds
                                ' "ReportID=10 OR ReportID=12 OR "; CalcReportAmt takes precedence
                                ' over CalcDetailAmt when both are True.
                                For Each ID As String In CStr(rw("AddIDs")).Split(",")
                                    If rw("CalcReportAmt") = True Then
                                        SelectFilter &= "ReportID=" & ID & " OR "
                                    ElseIf rw("CalcDetailAmt") = True Then
                                        SelectFilter &= "DetailID=" & ID & " OR "
                                    End If
                                Next
                                ' Cutting three characters removes the trailing "OR " and leaves a
                                ' space that Select accepts, giving "ReportID=10 OR ReportID=12 ".
                                ' If neither flag is set, the filter stays empty and Substring
                                ' throws, which ends the roll-up stage in the handler below; a row
                                ' with IDs therefore needs one of the two flags.
                                SelectFilter = SelectFilter.Substring(0, SelectFilter.Length - 3)
                                LastFilter = "Add:" & SelectFilter
                                ' Every row that matches the filter is added, so an ID shared by
                                ' several rows counts each of them. Rows are worked top to bottom
                                ' using the matches' current values, so a calculated line includes
                                ' another calculated line's roll-up only when that line sits above
                                ' it.
                                For Each MatchRow In ds.Select(SelectFilter)
                                    ds.Rows(rwx)("DateTotal") += MatchRow("DateTotal")
                                    ds.Rows(rwx)("PTD") += MatchRow("PTD")
                                    ds.Rows(rwx)("Budget") += MatchRow("Budget")
                                    ds.Rows(rwx)("W1") += MatchRow("W1")
                                    ds.Rows(rwx)("W2") += MatchRow("W2")
                                    ds.Rows(rwx)("W3") += MatchRow("W3")
                                    ds.Rows(rwx)("W4") += MatchRow("W4")
                                    ds.Rows(rwx)("W5") += MatchRow("W5")
                                Next
                            End If
                        End If
                        SelectFilter = ""
                        ' Subtraction builds its filter from SubtractIDs the same way and runs
                        ' after this row's additions, on the values those additions left.
                        If Not IsDBNull(rw("SubtractIDs")) Then

                            If Not rw("SubtractIDs") = "" Then

                                For Each ID As String In CStr(rw("SubtractIDs")).Split(",")
                                    If rw("CalcReportAmt") = True Then
                                        SelectFilter &= "ReportID=" & ID & " OR "
                                    ElseIf rw("CalcDetailAmt") = True Then
                                        SelectFilter &= "DetailID=" & ID & " OR "
                                    End If
                                Next
                                SelectFilter = SelectFilter.Substring(0, SelectFilter.Length - 3)
                                LastFilter = "Subtract:" & SelectFilter
                                For Each MatchRow In ds.Select(SelectFilter)
                                    ds.Rows(rwx)("DateTotal") -= MatchRow("DateTotal")
                                    ds.Rows(rwx)("PTD") -= MatchRow("PTD")
                                    ds.Rows(rwx)("Budget") -= MatchRow("Budget")
                                    ds.Rows(rwx)("W1") -= MatchRow("W1")
                                    ds.Rows(rwx)("W2") -= MatchRow("W2")
                                    ds.Rows(rwx)("W3") -= MatchRow("W3")
                                    ds.Rows(rwx)("W4") -= MatchRow("W4")
                                    ds.Rows(rwx)("W5") -= MatchRow("W5")
                                Next
                            End If
                        End If
                        rwx += 1
                    Next

                Catch ex As Exception
                    Throw New Exception(ex.Message.ToString & vbCrLf & _
                            ex.StackTrace.ToString & vbCrLf & _
                            ex.Source.ToString)
                End Try

                'add the % of totals
                ds.Columns.Add("DateTotalPerc", GetType(Double))
                ' The ratio columns are added after the roll-ups, so they start as DBNull and only
                ' the loop below fills them.
                ds.Columns.Add("W1Perc", GetType(Double))
                ds.Columns.Add("W2Perc", GetType(Double))
                ds.Columns.Add("W3Perc", GetType(Double))
                ds.Columns.Add("W4Perc", GetType(Double))
                ds.Columns.Add("W5Perc", GetType(Double))
                ds.Columns.Add("PTDPerc", GetType(Double))
                ds.Columns.Add("BudgetPerc", GetType(Double))

                Dim prw As DataRow
                rwx = 0
                For Each prw In ds.Rows
                    ' PercDivReportID is the ReportID of the divisor row, and the first row with
                    ' that ReportID is used. Each measure is divided by the same measure of that
                    ' row, giving a fraction: a DateTotal of 250 over 1000 gives 0.25. A zero
                    ' divisor gives 0.0, and when no row has that ReportID, this row's ratios stay
                    ' DBNull.
                    If Not prw("PercDivReportID") = 0 Then
                        If ds.Select("ReportID=" & prw("PercDivReportID")).Length > 0 Then
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("DateTotal") = 0 Then
                                ds.Rows(rwx)("DateTotalPerc") = ds.Rows(rwx)("DateTotal") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("DateTotal")
                            Else
                                ds.Rows(rwx)("DateTotalPerc") = 0.0
                            End If
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("PTD") = 0 Then
                                ds.Rows(rwx)("PTDPerc") = ds.Rows(rwx)("PTD") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("PTD")
                            Else
                                ds.Rows(rwx)("PTDPerc") = 0.0
                            End If
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("Budget") = 0 Then
                                ds.Rows(rwx)("BudgetPerc") = ds.Rows(rwx)("Budget") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("Budget")
                            Else
                                ds.Rows(rwx)("BudgetPerc") = 0.0
                            End If
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W1") = 0 Then
                                ds.Rows(rwx)("W1Perc") = ds.Rows(rwx)("W1") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W1")
                            Else
                                ds.Rows(rwx)("W1Perc") = 0.0
                            End If
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W2") = 0 Then
                                ds.Rows(rwx)("W2Perc") = ds.Rows(rwx)("W2") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W2")
                            Else
                                ds.Rows(rwx)("W2Perc") = 0.0
                            End If
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W3") = 0 Then
                                ds.Rows(rwx)("W3Perc") = ds.Rows(rwx)("W3") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W3")
                            Else
                                ds.Rows(rwx)("W3Perc") = 0.0
                            End If
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W4") = 0 Then
                                ds.Rows(rwx)("W4Perc") = ds.Rows(rwx)("W4") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W4")
                            Else
                                ds.Rows(rwx)("W4Perc") = 0.0
                            End If
                            If Not ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W5") = 0 Then
                                ds.Rows(rwx)("W5Perc") = ds.Rows(rwx)("W5") / ds.Select("ReportID=" & prw("PercDivReportID"))(0)("W5")
                            Else
                                ds.Rows(rwx)("W5Perc") = 0.0
                            End If
                        End If
                    Else
                        ' Rows without a divisor get 0.0 in every ratio column rather than DBNull.
                        ds.Rows(rwx)("DateTotalPerc") = 0.0
                        ds.Rows(rwx)("PTDPerc") = 0.0
                        ds.Rows(rwx)("BudgetPerc") = 0.0
                        ds.Rows(rwx)("W1Perc") = 0.0
                        ds.Rows(rwx)("W2Perc") = 0.0
                        ds.Rows(rwx)("W3Perc") = 0.0
                        ds.Rows(rwx)("W4Perc") = 0.0
                        ds.Rows(rwx)("W5Perc") = 0.0
                    End If
                    rwx += 1
                Next

                'cleanup empty ones if user wants a summary report
                If Args.Contains("@REPORTDETAIL") Then
                    ' The comparison ignores case. Select returns an array, so rows can be removed
                    ' from the table while that array is walked. Removal comes after the ratios,
                    ' so the divisor rows were still present when the ratios were computed.
                    If CStr(Args("@REPORTDETAIL")).ToLower = "summary" Then
                        For Each rw In ds.Select("CalcDetailAmt = 0 AND CalcReportAmt=0")
                            ds.Rows.Remove(rw)
                        Next
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message.ToString & vbCrLf & _
                                ex.StackTrace.ToString & vbCrLf & _
                                ex.Source.ToString)
            End Try
            Return ds

        Else
            Throw New Exception("Invalid connection")
        End If
    End Function
End Class
