' Builds a profit-and-loss table that sets this year's and last year's week, quarter, period and
' year-to-date totals side by side for one report layout. It first queries one row of fiscal
' boundary dates for the end date, then loads the report layout, then runs one range query for
' each of eight date windows. Each window's totals are copied onto the layout rows by DetailID.
' After that the signs are flipped where flagged, rows are rolled up from their add and subtract
' lists, and percentage columns are computed against a divisor row. In summary mode, plain detail
' rows are dropped before the table is returned.
Imports System.Data.SqlClient
Imports Microsoft.ReportingServices.DataProcessing


Partial Public Class StoredProcedures


    'Actual vs. LY PNL Report
    Public Function GetActualVsLastYearPNLReport(ByVal Connection As SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

        'Get Parameters
        Dim args As SortedList = GetArguments(Params)
        ' A missing @REPORTID falls back to layout 1. IIf evaluates both branches, but the
        ' SortedList indexer returns Nothing for an absent key rather than throwing, so the
        ' default branch is reached cleanly.
        Dim ReportID As Integer = IIf(args.Contains("@REPORTID"), args("@REPORTID"), 1)
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlDA As SqlClient.SqlDataAdapter


        ' dtReport receives every computed value and is the only table returned. Each dt* table
        ' below holds the raw totals of one date window, and DateDT holds the single row of
        ' boundary dates that every window query reads from.
        Dim dtReport As New DataTable 'Summary Return DataTable
        Dim dtWTD As New DataTable
        Dim dtWTDLY As New DataTable
        Dim dtQTD As New DataTable
        Dim dtQTDLY As New DataTable
        Dim dtPTD As New DataTable
        Dim dtPTDLY As New DataTable
        Dim dtYTD As New DataTable
        Dim dtYTDLY As New DataTable
        Dim DateDT As DataTable 'This table is for getting things like FirstDayOfWeek
        DateDT = New DataTable

        ' A Nothing connection skips all work and ends in the "Invalid connection" exception at
        ' the bottom.
        If Not (Connection Is Nothing) Then


            ' The caller's connection is reused for all ten queries and is opened only if it is
            ' not already open.
            If Connection.State <> ConnectionState.Open Then Connection.Open()

            Dim ReportFormat As String
            Dim SourceDateFiscal As String
            Dim SourceDateWeek As String 'String for getting data by date.
            Dim sqlStr As String

            ' The three text templates carry #TOKEN# placeholders that are filled by plain string
            ' replacement before each command is built.
            ReportFormat = GetResourceText("PNLFormat_SQL.txt")
            SourceDateFiscal = GetResourceText("PNLFiscal_SQL.txt")
            SourceDateWeek = GetResourceText("PNLDateRange_SQL.txt")

            ' When the key is absent the indexer yields Nothing, which VB compares equal to "", so
            ' a missing and an empty start date both become today. The inner test then chooses
            ' between adding the key and overwriting it.
            If args("@STARTDATE") = "" Then
                If Not (args.Contains("@STARTDATE")) Then
                    args.Add("@STARTDATE", Now.ToShortDateString.ToString)
                Else
                    args("@STARTDATE") = Now.ToShortDateString.ToString
                End If
            End If
            ' An empty or missing end date copies the start date, giving a one-day range. For
            ' example, with no dates passed in, both become today's short date. The SortedList
            ' indexer adds the key if it is absent.
            If args("@ENDDATE") = "" Then args("@ENDDATE") = args("@STARTDATE")

            'Get correct range of data period ids.
            Dim sql As String = ""
            ' All ten queries share this handler, so any failed fill, date conversion or missing
            ' boundary row stops the report before any merging starts.
            Try

                'First get all BatchIDs for desired data range
                sql = SourceDateFiscal.Replace("#DATETOPROC#", CType(args("@ENDDATE"), Date).ToShortDateString)

                ' The same report type and report-on pair, or empty strings when absent, is
                ' applied to every query so that all windows and the layout filter on the same
                ' units.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                ' Every query is given a 60 second limit.
                sqlCmd.CommandTimeout = 60
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                ' Only row 0 of DateDT is read afterwards, for the columns FirstDayOfWeek,
                ' DateToProc, QuarterStart, FirstDayOfPeriod, FirstDayThisYear and their LY or
                ' LastYear counterparts. An empty result makes each later Rows(0) throw inside
                ' this Try.
                sqlDA.Fill(DateDT)

                'Get the reference table
                sqlStr = ReportFormat.Replace("#STARTDATE#", CType(args("@STARTDATE"), Date).ToShortDateString).Replace("#ENDDATE#", CType(args("@ENDDATE"), Date).ToShortDateString).Replace("#REPORTID#", CStr(ReportID))

                ' The layout query takes the user's start and end dates and the report id. It
                ' supplies the row order together with DateTotal, DetailID, ReportID, ReverseSign,
                ' AddIDs, SubtractIDs, the Calc flags and PercDivReportID, all of which later
                ' steps rely on.
                sqlStr = DoUnitReplacements(sqlStr, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sqlStr, Connection)
                sqlCmd.CommandTimeout = 60
                ' Concatenating with "" turns a Nothing report-on value into an empty string, so
                ' the parameter always carries a string.
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                ' DateTotal for the requested range comes only from this fill; the merge loop
                ' below never overwrites it.
                sqlDA.Fill(dtReport)

                'Get Week
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("FirstDayOfWeek")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProc")).ToShortDateString)

                ' Week to date runs from FirstDayOfWeek to DateToProc. Both bounds come from the
                ' fiscal row, not from the user's dates, so every window is anchored on the end
                ' date's fiscal position.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtWTD)

                'Get Week
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("FirstDayOfWeekLY")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProcLY")).ToShortDateString)

                ' Each last-year window pairs its LY start column with DateToProcLY, mirroring the
                ' current-year window just above it.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtWTDLY)

                'Get QuarterStart
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("QuarterStart")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProc")).ToShortDateString)

                ' Quarter to date, from QuarterStart to DateToProc.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtQTD)

                'GetLastYearQuarterStart
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("QuarterStartLY")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProcLY")).ToShortDateString)

                ' Last-year quarter to date, from QuarterStartLY to DateToProcLY.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtQTDLY)

                'GetFirstDayOfPeriod
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("FirstDayOfPeriod")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProc")).ToShortDateString)

                ' Period to date, from FirstDayOfPeriod to DateToProc.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtPTD)

                'GetLastYearFirstDayOfPeriod
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("FirstDayOfPeriodLY")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProcLY")).ToShortDateString)

                ' Last-year period to date, from FirstDayOfPeriodLY to DateToProcLY.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtPTDLY)

                'GetFirstDayThisYearFirstDayOfFiscalYear
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("FirstDayThisYear")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProc")).ToShortDateString)

                ' Year to date, from FirstDayThisYear to DateToProc.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtYTD)

                'GetLastYearFirstDayOfYear
                sql = SourceDateWeek.Replace("#STARTDATE#", CDate(DateDT.Rows(0)("FirstDayLastYear")).ToShortDateString).Replace("#ENDDATE#", CDate(DateDT.Rows(0)("DateToProcLY")).ToShortDateString)

                ' Last-year year to date, from FirstDayLastYear to DateToProcLY.
                sql = DoUnitReplacements(sql, IIf(args.Contains("@REPORTTYPE"), CStr(args("@REPORTTYPE")), ""), IIf(args.Contains("@REPORTON"), CStr(args("@REPORTON")), ""))

                sqlCmd = New SqlClient.SqlCommand(sql, Connection)
                sqlCmd.CommandTimeout = 60
                sqlCmd.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & args("@REPORTON")))
                sqlDA = New SqlClient.SqlDataAdapter(sqlCmd)
                sqlDA.Fill(dtYTDLY)

                ' From here on the work uses only the in-memory tables, so the connection is
                ' closed once all ten fills have completed.
                Connection.Close()
                sqlCmd = Nothing
                sqlDA = Nothing
            Catch ex As Exception
                ' The original message, stack trace and source are folded into the text of a new
                ' exception.
                Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
            End Try

            Try    'Now iterate through table and get actual values.
                'Loop through that data and put it into the correct row
                Dim x As Integer = 0
                ' x tracks the index of row1 so that writes can go through dtReport.Rows(x), which
                ' is the same row.
                For Each row1 As DataRow In dtReport.Rows
                    ' Rows with DetailID 0 get no window values from the queries; they keep
                    ' whatever the layout query returned.
                    If row1("DetailID") <> 0 Then
                        Try
                            ' Select returns an array of matching rows and (0) takes the first
                            ' match. When a window has no row for this DetailID, the index throws,
                            ' the empty Catch swallows it, and the cell keeps its layout value.
                            dtReport.Rows(x)("WTD") = dtWTD.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            dtReport.Rows(x)("QTD") = dtQTD.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            dtReport.Rows(x)("PTD") = dtPTD.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            dtReport.Rows(x)("YTD") = dtYTD.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        ' The four last-year columns are filled the same way from the LY window
                        ' tables.
                        Try
                            dtReport.Rows(x)("LYWTD") = dtWTDLY.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            dtReport.Rows(x)("LYQTD") = dtQTDLY.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try
                        Try
                            dtReport.Rows(x)("LYPTD") = dtPTDLY.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            dtReport.Rows(x)("LYYTD") = dtYTDLY.Select("DetailID=" & row1("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                    End If
                    x = x + 1 'increment index
                Next 


                'Now we need to convert all values into the correct report sign convention.
                Dim strLastSelect As String = ""
                Try

                    x = 0
                    For Each row1 As DataRow In dtReport.Rows
                        ' Signs are flipped before the rollup so that totals add the
                        ' already-flipped values. For example, a flagged detail of 500 contributes
                        ' -500 to any row that lists it.
                        If row1("ReverseSign") = True Then
                            dtReport.Rows(x)("DateTotal") = dtReport.Rows(x)("DateTotal") * -1
                            dtReport.Rows(x)("WTD") = dtReport.Rows(x)("WTD") * -1
                            dtReport.Rows(x)("QTD") = dtReport.Rows(x)("QTD") * -1
                            dtReport.Rows(x)("PTD") = dtReport.Rows(x)("PTD") * -1
                            dtReport.Rows(x)("YTD") = dtReport.Rows(x)("YTD") * -1
                            dtReport.Rows(x)("LYWTD") = dtReport.Rows(x)("LYWTD") * -1
                            dtReport.Rows(x)("LYQTD") = dtReport.Rows(x)("LYQTD") * -1
                            dtReport.Rows(x)("LYPTD") = dtReport.Rows(x)("LYPTD") * -1
                            dtReport.Rows(x)("LYYTD") = dtReport.Rows(x)("LYYTD") * -1
                        End If
                        x = x + 1
                    Next


                    ' The rollup walks the rows in table order. A total that lists another total
                    ' therefore sees that total's rolled-up values only if it appears later in the
                    ' table.
                    x = 0
                    Dim strSelect As String = ""


                    For Each dr As DataRow In dtReport.Rows
                        strSelect = ""
                        ' AndAlso keeps the comparison with "" from running on a DBNull value.
                        If IsDBNull(dr("AddIDs")) = False AndAlso dr("AddIDs") <> "" Then

                            'For Additive IDs

                            For Each st As String In CType(dr("AddIDs"), String).Split(",")
                                ' CalcReportAmt takes precedence: ids are then matched as
                                ' ReportID, otherwise as DetailID when CalcDetailAmt is set. If
                                ' neither flag is set, strSelect stays empty and the Substring
                                ' below throws into the outer handler.
                                If dr("CalcReportAmt") = True Then
                                    strSelect = strSelect & "ReportID=" & st & " OR "
                                ElseIf dr("CalcDetailAmt") = True Then
                                    strSelect = strSelect & "DetailID=" & st & " OR "
                                End If
                            Next
                            ' Trimming three characters drops "OR " from the last term. For
                            ' example, AddIDs "10,20" with CalcReportAmt gives "ReportID=10 OR
                            ' ReportID=20 ".
                            strSelect = strSelect.Substring(0, strSelect.Length - 3)

                            strLastSelect = "Add:" & strSelect
                            ' Every matching row, including DetailID rows and any already
                            ' rolled-up totals, is added column by column into row x. That covers
                            ' DateTotal and all eight window columns.
                            For Each dr1 As DataRow In dtReport.Select(strSelect)
                                'Add that to the end of other row value.
                                dtReport.Rows(x)("DateTotal") += dr1("DateTotal")
                                dtReport.Rows(x)("WTD") += dr1("WTD")
                                dtReport.Rows(x)("QTD") += dr1("QTD")
                                dtReport.Rows(x)("PTD") += dr1("PTD")
                                dtReport.Rows(x)("YTD") += dr1("YTD")
                                dtReport.Rows(x)("LYWTD") += dr1("LYWTD")
                                dtReport.Rows(x)("LYQTD") += dr1("LYQTD")
                                dtReport.Rows(x)("LYPTD") += dr1("LYPTD")
                                dtReport.Rows(x)("LYYTD") += dr1("LYYTD")
                            Next
                        End If

                        strSelect = ""
                        ' SubtractIDs uses the same filter building and flag precedence as AddIDs,
                        ' and its values are taken away after the additions.
                        If IsDBNull(dr("SubtractIDs")) = False AndAlso dr("SubtractIDs") <> "" Then
                            'Do the same for subtractive IDs
                            For Each st As String In CType(dr("SubtractIDs"), String).Split(",")
                                If dr("CalcReportAmt") = True Then
                                    strSelect = strSelect & "ReportID=" & st & " OR "
                                ElseIf dr("CalcDetailAmt") = True Then
                                    strSelect = strSelect & "DetailID=" & st & " OR "
                                End If
                            Next
                            ' The same trailing "OR " trim as in the add branch.
                            strSelect = strSelect.Substring(0, strSelect.Length - 3)

                            strLastSelect = "Subtract:" & strSelect
                            ' Each matched row's values are subtracted from row x across the same
                            ' nine columns.
                            For Each dr1 As DataRow In dtReport.Select(strSelect)
                                'Subtract that from the end of other row value.
                                dtReport.Rows(x)("DateTotal") -= dr1("DateTotal")
                                dtReport.Rows(x)("WTD") -= dr1("WTD")
                                dtReport.Rows(x)("QTD") -= dr1("QTD")
                                dtReport.Rows(x)("PTD") -= dr1("PTD")
                                dtReport.Rows(x)("YTD") -= dr1("YTD")
                                dtReport.Rows(x)("LYWTD") -= dr1("LYWTD")
                                dtReport.Rows(x)("LYQTD") -= dr1("LYQTD")
                                dtReport.Rows(x)("LYPTD") -= dr1("LYPTD")
                                dtReport.Rows(x)("LYYTD") -= dr1("LYYTD")
                            Next
                        End If
                        x = x + 1
                    Next
                Catch ex As Exception
                    ' Errors from the sign and rollup passes are rethrown with the same message,
                    ' stack trace and source text.
                    Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
                End Try
                'Now, create the percentage values.
                dtReport.Columns.Add("DateTotalPerc", GetType(Double))
                ' The percentage columns are added only after the rollup, so they divide the final
                ' signed and summed values. New columns start as DBNull.
                dtReport.Columns.Add("WTDPerc", GetType(Double))
                dtReport.Columns.Add("QTDPerc", GetType(Double))
                dtReport.Columns.Add("PTDPerc", GetType(Double))
                dtReport.Columns.Add("YTDPerc", GetType(Double))
                dtReport.Columns.Add("LYWTDPerc", GetType(Double))
                dtReport.Columns.Add("LYQTDPerc", GetType(Double))
                dtReport.Columns.Add("LYPTDPerc", GetType(Double))
                dtReport.Columns.Add("LYYTDPerc", GetType(Double))

                x = 0


                For Each row1 As DataRow In dtReport.Rows
                    ' A PercDivReportID of 0 means the row has no divisor, and all of its
                    ' percentages are set to 0.0 in the Else branch.
                    If row1("PercDivReportID") <> 0 Then
                        ' When no row has the divisor ReportID, none of the nine percentage cells
                        ' is assigned, and they remain DBNull.
                        If dtReport.Select("ReportID=" & row1("PercDivReportID")).Length > 0 Then

                            ' Each column divides by the same column of the divisor row, guarded
                            ' against a zero divisor. For example, YTD 250 over a divisor YTD of
                            ' 1000 gives 0.25, and a divisor of 0 gives 0.0. A row that names
                            ' itself as divisor gets 1.
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("DateTotal") <> 0 Then
                                dtReport.Rows(x)("DateTotalPerc") = dtReport.Rows(x)("DateTotal") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("DateTotal")
                            Else
                                dtReport.Rows(x)("DateTotalPerc") = 0.0
                            End If
                            ' Week to date is divided by the divisor row's week to date, with 0.0
                            ' when that is zero.
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("WTD") <> 0 Then
                                dtReport.Rows(x)("WTDPerc") = dtReport.Rows(x)("WTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("WTD")
                            Else
                                dtReport.Rows(x)("WTDPerc") = 0.0
                            End If
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("QTD") <> 0 Then
                                dtReport.Rows(x)("QTDPerc") = dtReport.Rows(x)("QTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("QTD")
                            Else
                                dtReport.Rows(x)("QTDPerc") = 0.0
                            End If
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("PTD") <> 0 Then
                                dtReport.Rows(x)("PTDPerc") = dtReport.Rows(x)("PTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("PTD")
                            Else
                                dtReport.Rows(x)("PTDPerc") = 0.0
                            End If
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("YTD") <> 0 Then
                                dtReport.Rows(x)("YTDPerc") = dtReport.Rows(x)("YTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("YTD")
                            Else
                                dtReport.Rows(x)("YTDPerc") = 0.0
                            End If
                            ' The last-year ratios use the divisor row's last-year columns, so
                            ' each year is measured against its own base.
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYWTD") <> 0 Then
                                dtReport.Rows(x)("LYWTDPerc") = dtReport.Rows(x)("LYWTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYWTD")
                            Else
                                dtReport.Rows(x)("LYWTDPerc") = 0.0
                            End If
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYQTD") <> 0 Then
                                dtReport.Rows(x)("LYQTDPerc") = dtReport.Rows(x)("LYQTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYQTD")
                            Else
                                dtReport.Rows(x)("LYQTDPerc") = 0.0
                            End If
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYPTD") <> 0 Then
                                dtReport.Rows(x)("LYPTDPerc") = dtReport.Rows(x)("LYPTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYPTD")
                            Else
                                dtReport.Rows(x)("LYPTDPerc") = 0.0
                            End If
                            If dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYYTD") <> 0 Then
                                dtReport.Rows(x)("LYYTDPerc") = dtReport.Rows(x)("LYYTD") / dtReport.Select("ReportID=" & row1("PercDivReportID"))(0)("LYYTD")
                            Else
                                dtReport.Rows(x)("LYYTDPerc") = 0.0
                            End If
                        End If
                    Else
                        dtReport.Rows(x)("DateTotalPerc") = 0.0
                        dtReport.Rows(x)("WTDPerc") = 0.0
                        dtReport.Rows(x)("QTDPerc") = 0.0
                        dtReport.Rows(x)("PTDPerc") = 0.0
                        dtReport.Rows(x)("YTDPerc") = 0.0
                        dtReport.Rows(x)("LYWTDPerc") = 0.0
                        dtReport.Rows(x)("LYQTDPerc") = 0.0
                        dtReport.Rows(x)("LYPTDPerc") = 0.0
                        dtReport.Rows(x)("LYYTDPerc") = 0.0
                    End If

                    x = x + 1
                Next


                'If this report is summary level, then remove all detail rows except totals and subtotals.
                If args.Contains("@REPORTDETAIL") Then
                    ' The comparison is case-insensitive, so "Summary" and "SUMMARY" also qualify.
                    ' Any other value keeps every row.
                    If CStr(args("@REPORTDETAIL")).ToLower = "summary" Then
                        ' Rows with both Calc flags false are removed, leaving only totals and
                        ' subtotals. Their percentages were computed earlier, while every row was
                        ' still present. Select returns an array, so removing rows from the table
                        ' does not disturb this loop.
                        For Each drw As DataRow In dtReport.Select("CalcDetailAmt = 0 AND CalcReportAmt=0")
                            dtReport.Rows.Remove(drw)
                        Next
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString & vbCrLf & ex.Source.ToString)
            End Try

            ' The table now holds the layout columns, the eight window columns and the nine
            ' percentage columns.
            Return dtReport

        Else
            ' Reached only when the caller passes no connection.
            Throw New Exception("Invalid connection")
        End If
    End Function

End Class
