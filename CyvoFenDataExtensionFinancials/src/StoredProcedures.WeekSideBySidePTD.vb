' Produces the PNL week side-by-side table with period-to-date, last-year period-to-date and an
' optional mid-period view. Embedded SQL texts are filled with dates and unit filters and run one
' after another. The fiscal query runs first, because its first row gives the fiscal year and
' period and every date range that the budget, week, PTD and LYPTD queries use. The format query's
' rows are then completed in a fixed sequence: DateTotal and TotalType lookups by DetailID, sign
' reversal, AddIDs and SubtractIDs roll-ups, the mid-period budget, and ratio columns against a
' divisor row. Each stage reads what the previous one wrote, and the summary option finally
' removes rows that are not calculated lines.
Imports System.Data.SqlClient
Imports System.Data.Common

#Region "StoredProcedures - Expressions"
Partial Public Class StoredProcedures

#Region "PNL"
    Public Function GetWeekSideBySidePNLPTDReport(ByVal Connection As SqlConnection, _
ByVal Params As DSXParameterCollection) As DataTable
        ' One command variable and one adapter variable serve all eight queries; each query gets a
        ' new instance.
        Dim SQLCmd As SqlCommand
        Dim SQLAdapter As SqlDataAdapter
        Dim ReturnTable As DataTable
        Dim FiscalTable As DataTable
        Dim ParamList As SortedList = GetArguments(Params)
        Dim ReportID As Integer
        Dim QRY As String

        Dim SQLQryFormat As String
        Dim SQLQryFiscal As String
        Dim SQLQryBudget As String
        Dim SQLQryDateRange As String

        ' Each of these tables holds DateTotal per DetailID for one date range, plus TotalType in
        ' the week tables, and is only read during the merge.
        Dim WeekOneTable As DataTable
        Dim WeekTwoTable As DataTable
        Dim WeekThreeTable As DataTable
        Dim WeekFourTable As DataTable
        Dim WeekFiveTable As DataTable
        Dim PTDTable As DataTable
        Dim LYPTDTable As DataTable
        Dim BudgetTable As DataTable
        Dim IncludeMidPeriod As Boolean
        Dim dr As DataRow

        ' With no @REPORTID key the indexer yields Nothing rather than failing, even though IIf
        ' evaluates it, and report 1 is used.
        ReportID = IIf(ParamList.Contains("@REPORTID"), ParamList("@REPORTID"), 1)

        ReturnTable = New DataTable
        PTDTable = New DataTable
        FiscalTable = New DataTable
        LYPTDTable = New DataTable
        BudgetTable = New DataTable
        WeekOneTable = New DataTable
        WeekTwoTable = New DataTable
        WeekThreeTable = New DataTable
        WeekFourTable = New DataTable
        WeekFiveTable = New DataTable

        ' IncludeMidPeriod decides both whether the three mid-period columns are created and
        ' whether they are written, so both checks must stay tied to this one flag.
        IncludeMidPeriod = False

        If IsNothing(Connection) = False Then
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            ' These are the same four SQL texts the week report uses. GetResourceText raises an
            ' error naming the resource when one is missing, before any query is sent.
            SQLQryFormat = GetResourceText("PNLFormat_SQL.txt")
            SQLQryFiscal = GetResourceText("PNLFiscal_SQL.txt")
            SQLQryBudget = GetResourceText("PNLBudget_SQL.txt")
            SQLQryDateRange = GetResourceText("PNLDateRange_SQL.txt")

            ' Nothing from a missing key compares equal to "", so a start date that is absent or
            ' blank is set to today's short date, added or overwritten as Contains decides.
            If ParamList("@STARTDATE") = "" Then
                If ParamList.Contains("@STARTDATE") = False Then
                    ParamList.Add("@STARTDATE", Now.ToShortDateString.ToString)
                Else
                    ParamList("@STARTDATE") = Now.ToShortDateString.ToString
                End If
            End If
            ' The end date falls back to the start date, and setting it through the indexer
            ' creates the key if needed; with neither date given, the report covers today alone.
            If ParamList("@ENDDATE") = "" Then ParamList("@ENDDATE") = ParamList("@STARTDATE")
            If ParamList.Contains("@INCLUDEMIDPERIOD") Then
                ' Under late binding the value is compared numerically, so a stored 1 or "1"
                ' switches the mid-period output on; any other value leaves it off.
                If ParamList("@INCLUDEMIDPERIOD") = 1 Then IncludeMidPeriod = True
            End If
            QRY = ""
            Try

                ' Only the end date is passed to the fiscal query. Dates go through CDate and
                ' ToShortDateString under the current culture and enter the SQL as text. An empty
                ' fiscal result makes the later Rows(0) access throw, and the handler below
                ' rewraps the error.
                QRY = SQLQryFiscal.Replace("#DATETOPROC#", CDate(ParamList("@ENDDATE")).ToShortDateString)
                ' DoUnitReplacements chooses the unit filter: @REPORTTYPE "region" with @REPORTON
                ' "3" turns the quoted '#REGION#' into @ReportOn, empties the other unit
                ' placeholders and sets #ALL# to 0. An empty or unrecognised type, or an empty
                ' @REPORTON, empties all three and sets #ALL# to 1.
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(FiscalTable)

                ' The format query fixes the rows and the control columns the later stages read;
                ' #REPORTID# takes the integer ReportID through implicit conversion to text.
                QRY = SQLQryFormat.Replace("#STARTDATE#", CDate(ParamList("@STARTDATE")).ToShortDateString).Replace("#ENDDATE#", CDate(ParamList("@ENDDATE")).ToShortDateString).Replace("#REPORTID#", ReportID)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                ' Concatenating with "" makes a missing @REPORTON an empty string, so the
                ' @ReportOn parameter never holds Nothing.
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(ReturnTable)

                ' The budget follows the fiscal row's year and period, whose values become
                ' replacement text by implicit conversion. When mid-period output is on, this
                ' query's first row must also carry WeeksInPeriod.
                QRY = SQLQryBudget.Replace("#FISCALYEAR#", FiscalTable.Rows(0)("FiscalYear")).Replace("#FISCALPERIOD#", FiscalTable.Rows(0)("FiscalPeriod"))
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(BudgetTable)

                ' Week one's start and end come from the fiscal row; the same range query is
                ' repeated below with the W2 to W5 bounds, each into its own table.
                QRY = SQLQryDateRange.Replace("#STARTDATE#", CDate(FiscalTable.Rows(0)("W1Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalTable.Rows(0)("W1End")).ToShortDateString)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(WeekOneTable)

                QRY = SQLQryDateRange.Replace("#STARTDATE#", CDate(FiscalTable.Rows(0)("W2Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalTable.Rows(0)("W2End")).ToShortDateString)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(WeekTwoTable)

                QRY = SQLQryDateRange.Replace("#STARTDATE#", CDate(FiscalTable.Rows(0)("W3Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalTable.Rows(0)("W3End")).ToShortDateString)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(WeekThreeTable)

                QRY = SQLQryDateRange.Replace("#STARTDATE#", CDate(FiscalTable.Rows(0)("W4Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalTable.Rows(0)("W4End")).ToShortDateString)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(WeekFourTable)

                QRY = SQLQryDateRange.Replace("#STARTDATE#", CDate(FiscalTable.Rows(0)("W5Start")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalTable.Rows(0)("W5End")).ToShortDateString)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(WeekFiveTable)

                ' Period to date runs from the fiscal row's FirstDayOfPeriod to its DateToProc.
                QRY = SQLQryDateRange.Replace("#STARTDATE#", CDate(FiscalTable.Rows(0)("FirstDayOfPeriod")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalTable.Rows(0)("DateToProc")).ToShortDateString)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(PTDTable)


                ' The last-year range uses the fiscal row's FirstDayOfPeriodLY and DateToProcLY
                ' with the same range query, so its DateTotal per DetailID can be copied into
                ' LYPTD in the same way.
                QRY = SQLQryDateRange.Replace("#STARTDATE#", CDate(FiscalTable.Rows(0)("FirstDayOfPeriodLY")).ToShortDateString).Replace("#ENDDATE#", CDate(FiscalTable.Rows(0)("DateToProcLY")).ToShortDateString)
                QRY = DoUnitReplacements(QRY, IIf(ParamList.Contains("@REPORTTYPE"), CStr(ParamList("@REPORTTYPE")), ""), IIf(ParamList.Contains("@REPORTON"), CStr(ParamList("@REPORTON")), ""))
                SQLCmd = New SqlCommand(QRY, Connection)
                SQLCmd.CommandTimeout = 60
                SQLCmd.Parameters.Add(New SqlParameter("@ReportOn", "" & ParamList("@REPORTON")))
                SQLAdapter = New SqlDataAdapter(SQLCmd)
                SQLAdapter.Fill(LYPTDTable)

                ' The rest of the method works on the filled tables in memory, so the connection
                ' is closed once the last query has run.
                Connection.Close()
                SQLCmd = Nothing
                SQLAdapter = Nothing
            Catch ex As Exception
                ' The new exception carries the original message, stack trace and source as one
                ' text; the original is not kept as the inner exception.
                Throw New Exception(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString + vbCrLf + ex.Source.ToString)
            End Try

            Try
                Dim k As Integer = 0
                ' k tracks the position of dr, so ReturnTable.Rows(k) is the same row. It is
                ' advanced for every row, including DetailID 0 rows, which are left without
                ' lookups.
                For Each dr In ReturnTable.Rows()
                    If dr("DetailID") <> 0 Then
                        Try
                            ' The first lookup row with the same DetailID supplies the value, for
                            ' example with the filter "DetailID=7". When none matches, indexing
                            ' the empty result throws, the empty Catch swallows it, and the column
                            ' keeps what the format query returned.
                            ReturnTable.Rows(k)("PTD") = PTDTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("LYPTD") = LYPTDTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("Budget") = BudgetTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W1") = WeekOneTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ' TotalType is copied in its own Try, so a week table that lacks that
                            ' column or that DetailID still leaves the DateTotal copied above in
                            ' place.
                            ReturnTable.Rows(k)("W1Type") = WeekOneTable.Select("DetailID=" & dr("DetailID"))(0)("TotalType")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W2") = WeekTwoTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W2Type") = WeekTwoTable.Select("DetailID=" & dr("DetailID"))(0)("TotalType")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W3") = WeekThreeTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W3Type") = WeekThreeTable.Select("DetailID=" & dr("DetailID"))(0)("TotalType")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W4") = WeekFourTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W4Type") = WeekFourTable.Select("DetailID=" & dr("DetailID"))(0)("TotalType")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W5") = WeekFiveTable.Select("DetailID=" & dr("DetailID"))(0)("DateTotal")
                        Catch
                        End Try

                        Try
                            ReturnTable.Rows(k)("W5Type") = WeekFiveTable.Select("DetailID=" & dr("DetailID"))(0)("TotalType")
                        Catch
                        End Try

                    End If
                    k += 1
                Next

                Dim DRFind As DataRow
                Dim SelectFilter As String
                Dim LastFilter As String = ""
                Try
                    k = 0
                    For Each DRFind In ReturnTable.Rows()
                        ' Only the amount columns flip; W1Type to W5Type are left alone, and
                        ' MidPeriodBudget is derived later from the already flipped and rolled-up
                        ' Budget.
                        If DRFind("ReverseSign") = True Then
                            ReturnTable.Rows(k)("DateTotal") = ReturnTable.Rows(k)("DateTotal") * -1
                            ReturnTable.Rows(k)("PTD") = ReturnTable.Rows(k)("PTD") * -1
                            ReturnTable.Rows(k)("LYPTD") = ReturnTable.Rows(k)("LYPTD") * -1
                            ReturnTable.Rows(k)("Budget") = ReturnTable.Rows(k)("Budget") * -1
                            ReturnTable.Rows(k)("W1") = ReturnTable.Rows(k)("W1") * -1
                            ReturnTable.Rows(k)("W2") = ReturnTable.Rows(k)("W2") * -1
                            ReturnTable.Rows(k)("W3") = ReturnTable.Rows(k)("W3") * -1
                            ReturnTable.Rows(k)("W4") = ReturnTable.Rows(k)("W4") * -1
                            ReturnTable.Rows(k)("W5") = ReturnTable.Rows(k)("W5") * -1
                        End If
                        k += 1
                    Next

                    k = 0
                    SelectFilter = ""
                    For Each DRFind In ReturnTable.Rows()
                        SelectFilter = ""
                        If IsDBNull(DRFind("AddIDs")) = False Then
                            ' A blank or DBNull AddIDs skips addition for this row.
                            If DRFind("AddIDs") <> "" Then
                                Dim IDList As String = DRFind("AddIDs")
                                ' With AddIDs "5,7", CalcDetailAmt True and CalcReportAmt False,
                                ' the filter grows to "DetailID=5 OR DetailID=7 OR ". When
                                ' CalcReportAmt is True it decides instead, and the IDs are
                                ' matched against ReportID.
                                For Each ID As String In IDList.Split(",")
                                    If DRFind("CalcReportAmt") = True Then
                                        SelectFilter = SelectFilter & "ReportID=" & ID & " OR "
                                    Else
                                        If DRFind("CalcDetailAmt") = True Then
                                            SelectFilter = SelectFilter & "DetailID=" & ID & " OR "
                                        End If
                                    End If
                                Next
                                ' Dropping three characters removes "OR " but keeps the space
                                ' before it, which Select tolerates. A row with IDs but neither
                                ' flag True leaves the filter empty, so Substring throws and the
                                ' whole roll-up stage ends in the handler below; every such row
                                ' therefore needs one flag.
                                SelectFilter = SelectFilter.Substring(0, SelectFilter.Length - 3)
                                LastFilter = "Add:" & SelectFilter
                                Dim DRMatches() As DataRow = ReturnTable.Select(SelectFilter)
                                Dim DRMatch As DataRow
                                ' All matching rows add their current amounts, LYPTD included.
                                ' Rows are handled in table order, so a calculated line picks up
                                ' another calculated line's roll-up only when that line comes
                                ' before it.
                                For Each DRMatch In DRMatches
                                    ReturnTable.Rows(k)("DateTotal") = ReturnTable.Rows(k)("DateTotal") + DRMatch("DateTotal")
                                    ReturnTable.Rows(k)("PTD") = ReturnTable.Rows(k)("PTD") + DRMatch("PTD")
                                    ReturnTable.Rows(k)("LYPTD") = ReturnTable.Rows(k)("LYPTD") + DRMatch("LYPTD")
                                    ReturnTable.Rows(k)("Budget") = ReturnTable.Rows(k)("Budget") + DRMatch("Budget")
                                    ReturnTable.Rows(k)("W1") = ReturnTable.Rows(k)("W1") + DRMatch("W1")
                                    ReturnTable.Rows(k)("W2") = ReturnTable.Rows(k)("W2") + DRMatch("W2")
                                    ReturnTable.Rows(k)("W3") = ReturnTable.Rows(k)("W3") + DRMatch("W3")
                                    ReturnTable.Rows(k)("W4") = ReturnTable.Rows(k)("W4") + DRMatch("W4")
                                    ReturnTable.Rows(k)("W5") = ReturnTable.Rows(k)("W5") + DRMatch("W5")
                                Next
                            End If
                        End If

                        SelectFilter = ""
                        If IsDBNull(DRFind("SubtractIDs")) = False Then
                            ' SubtractIDs builds its filter the same way and is applied after this
                            ' row's additions, on the amounts they produced.
                            If DRFind("SubtractIDs") <> "" Then
                                Dim IDList As String = DRFind("SubtractIDs")
                                For Each ID As String In IDList.Split(",")
                                    If DRFind("CalcReportAmt") = True Then
                                        SelectFilter = SelectFilter & "ReportID=" & ID & " OR "
                                    Else
                                        If DRFind("CalcDetailAmt") = True Then
                                            SelectFilter = SelectFilter & "DetailID=" & ID & " OR "
                                        End If
                                    End If
                                Next
                                SelectFilter = SelectFilter.Substring(0, SelectFilter.Length - 3)
                                LastFilter = "Subtract:" & SelectFilter
                                Dim DRMatches() As DataRow = ReturnTable.Select(SelectFilter)
                                Dim DRMatch As DataRow
                                For Each DRMatch In DRMatches
                                    ReturnTable.Rows(k)("DateTotal") = ReturnTable.Rows(k)("DateTotal") - DRMatch("DateTotal")
                                    ReturnTable.Rows(k)("PTD") = ReturnTable.Rows(k)("PTD") - DRMatch("PTD")
                                    ReturnTable.Rows(k)("LYPTD") = ReturnTable.Rows(k)("LYPTD") - DRMatch("LYPTD")
                                    ReturnTable.Rows(k)("Budget") = ReturnTable.Rows(k)("Budget") - DRMatch("Budget")
                                    ReturnTable.Rows(k)("W1") = ReturnTable.Rows(k)("W1") - DRMatch("W1")
                                    ReturnTable.Rows(k)("W2") = ReturnTable.Rows(k)("W2") - DRMatch("W2")
                                    ReturnTable.Rows(k)("W3") = ReturnTable.Rows(k)("W3") - DRMatch("W3")
                                    ReturnTable.Rows(k)("W4") = ReturnTable.Rows(k)("W4") - DRMatch("W4")
                                    ReturnTable.Rows(k)("W5") = ReturnTable.Rows(k)("W5") - DRMatch("W5")
                                Next
                            End If
                        End If
                        k += 1
                    Next

                    If IncludeMidPeriod = True Then
                        ' WeeksInPeriod comes from the budget query's first row and is applied to
                        ' every report row; an empty budget result makes this line throw into the
                        ' handler below.
                        Dim WeeksInPeriod As Integer = BudgetTable.Rows(0)("WeeksInPeriod")
                        For Each dr In ReturnTable.Rows()
                            Try
                                ' Budget is divided by the number of weeks and doubled: a Budget
                                ' of 4000 with WeeksInPeriod 4 gives 2000. The column is not added
                                ' here, so it has to come from the format query. A failure on any
                                ' row is swallowed and leaves that row's value as it was.
                                dr("MidPeriodBudget") = (dr("Budget") / WeeksInPeriod) * 2
                            Catch
                            End Try

                        Next
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString + vbCrLf + ex.Source.ToString)
                End Try

                ' The ratio columns are new, so they begin as DBNull; only the loop below fills
                ' them.
                ReturnTable.Columns.Add("DateTotalPerc", GetType(Double))
                ReturnTable.Columns.Add("W1Perc", GetType(Double))
                ReturnTable.Columns.Add("W2Perc", GetType(Double))
                ReturnTable.Columns.Add("W3Perc", GetType(Double))
                ReturnTable.Columns.Add("W4Perc", GetType(Double))
                ReturnTable.Columns.Add("W5Perc", GetType(Double))
                ReturnTable.Columns.Add("PTDPerc", GetType(Double))
                ReturnTable.Columns.Add("BudgetPerc", GetType(Double))
                ' The three mid-period columns exist only when the flag is set, and the loop below
                ' writes them under that same flag.
                If IncludeMidPeriod = True Then
                    ReturnTable.Columns.Add("MidPeriod", GetType(Double))
                    ReturnTable.Columns.Add("MidPeriodPerc", GetType(Double))
                    ReturnTable.Columns.Add("MidPeriodBudgetPerc", GetType(Double))
                End If
                ReturnTable.Columns.Add("LYPTDPerc", GetType(Double))
                k = 0
                For Each dr In ReturnTable.Rows
                    If IncludeMidPeriod = True Then
                        ' WeekInPeriod from the fiscal row chooses the mid-period amount for every
                        ' row: at week 3 or later it is W1 plus W2, and at week 1 or 2 it is PTD.
                        ' It is set before the divisor check, so rows without a divisor get it
                        ' too.
                        If FiscalTable.Rows(0)("WeekInPeriod") > 2 Then
                            ReturnTable.Rows(k)("MidPeriod") = ReturnTable.Rows(k)("W1") + ReturnTable.Rows(k)("W2")
                        Else
                            ReturnTable.Rows(k)("MidPeriod") = ReturnTable.Rows(k)("PTD")
                        End If
                    End If
                    ' The divisor row is the first whose ReportID equals PercDivReportID. Each
                    ' measure is divided by the divisor row's same measure, so a W1 of 150 over
                    ' 600 gives 0.25, and a zero divisor yields 0.0. If no row carries that
                    ' ReportID, the ratios stay DBNull.
                    If dr("PercDivReportID") <> 0 Then
                        If ReturnTable.Select("ReportID=" & dr("PercDivReportID")).Length > 0 Then
                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("DateTotal") <> 0 Then
                                ReturnTable.Rows(k)("DateTotalPerc") = ReturnTable.Rows(k)("DateTotal") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("DateTotal")
                            Else
                                ReturnTable.Rows(k)("DateTotalPerc") = 0.0
                            End If

                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("PTD") <> 0 Then
                                ReturnTable.Rows(k)("PTDPerc") = ReturnTable.Rows(k)("PTD") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("PTD")
                            Else
                                ReturnTable.Rows(k)("PTDPerc") = 0.0
                            End If

                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("Budget") <> 0 Then
                                ReturnTable.Rows(k)("BudgetPerc") = ReturnTable.Rows(k)("Budget") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("Budget")
                            Else
                                ReturnTable.Rows(k)("BudgetPerc") = 0.0
                            End If

                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W1") <> 0 Then
                                ReturnTable.Rows(k)("W1Perc") = ReturnTable.Rows(k)("W1") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W1")
                            Else
                                ReturnTable.Rows(k)("W1Perc") = 0.0
                            End If

                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W2") <> 0 Then
                                ReturnTable.Rows(k)("W2Perc") = ReturnTable.Rows(k)("W2") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W2")
                            Else
                                ReturnTable.Rows(k)("W2Perc") = 0.0
                            End If

                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W3") <> 0 Then
                                ReturnTable.Rows(k)("W3Perc") = ReturnTable.Rows(k)("W3") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W3")
                            Else
                                ReturnTable.Rows(k)("W3Perc") = 0.0
                            End If

                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W4") <> 0 Then
                                ReturnTable.Rows(k)("W4Perc") = ReturnTable.Rows(k)("W4") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W4")
                            Else
                                ReturnTable.Rows(k)("W4Perc") = 0.0
                            End If

                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W5") <> 0 Then
                                ReturnTable.Rows(k)("W5Perc") = ReturnTable.Rows(k)("W5") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W5")
                            Else
                                ReturnTable.Rows(k)("W5Perc") = 0.0
                            End If

                            If IncludeMidPeriod = True Then
                                ' MidPeriodPerc always uses W1 plus W2 of both rows, whichever
                                ' branch filled MidPeriod: 300 plus 200 over 1000 plus 1000 gives
                                ' 0.25.
                                If (ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W1") + ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W2")) <> 0 Then
                                    ReturnTable.Rows(k)("MidPeriodPerc") = (ReturnTable.Rows(k)("W1") + ReturnTable.Rows(k)("W2")) / (ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W1") + ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("W2"))
                                Else
                                    ReturnTable.Rows(k)("MidPeriodPerc") = 0.0
                                End If

                                ' MidPeriodBudgetPerc reads MidPeriodBudget from both rows, which
                                ' the budget step set after the roll-ups.
                                If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("MidPeriodBudget") <> 0 Then
                                    ReturnTable.Rows(k)("MidPeriodBudgetPerc") = ReturnTable.Rows(k)("MidPeriodBudget") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("MidPeriodBudget")
                                Else
                                    ReturnTable.Rows(k)("MidPeriodBudgetPerc") = 0.0
                                End If

                            End If

                            ' LYPTDPerc is computed whether or not mid-period output is on, since
                            ' its column is added unconditionally.
                            If ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("LYPTD") <> 0 Then
                                ReturnTable.Rows(k)("LYPTDPerc") = ReturnTable.Rows(k)("LYPTD") / ReturnTable.Select("ReportID=" & dr("PercDivReportID"))(0)("LYPTD")
                            Else
                                ReturnTable.Rows(k)("LYPTDPerc") = 0.0
                            End If
                        End If
                    Else
                        ' Rows without a divisor get 0.0 in every ratio column, and in the
                        ' mid-period ones only when those columns exist.
                        ReturnTable.Rows(k)("DateTotalPerc") = 0.0
                        ReturnTable.Rows(k)("PTDPerc") = 0.0
                        ReturnTable.Rows(k)("BudgetPerc") = 0.0
                        ReturnTable.Rows(k)("W1Perc") = 0.0
                        ReturnTable.Rows(k)("W2Perc") = 0.0
                        ReturnTable.Rows(k)("W3Perc") = 0.0
                        ReturnTable.Rows(k)("W4Perc") = 0.0
                        ReturnTable.Rows(k)("W5Perc") = 0.0
                        If IncludeMidPeriod = True Then
                            ReturnTable.Rows(k)("MidPeriodPerc") = 0.0
                            ReturnTable.Rows(k)("MidPeriodBudgetPerc") = 0.0
                        End If
                        ReturnTable.Rows(k)("LYPTDPerc") = 0.0
                    End If
                    k += 1
                Next

                'when only the summary is wanted, drop the rows that are not calculated lines
                If ParamList.Contains("@REPORTDETAIL") Then
                    ' Case is ignored. Select hands back an array, so removing rows while walking
                    ' it leaves the loop intact. Removal comes after the ratios, so divisor rows
                    ' were still present when the ratios were computed.
                    If CStr(ParamList("@REPORTDETAIL")).ToLower = "summary" Then
                        For Each dr In ReturnTable.Select("CalcDetailAmt = 0 AND CalcReportAmt=0")
                            ReturnTable.Rows.Remove(dr)
                        Next
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message.ToString + vbCrLf + ex.StackTrace.ToString + vbCrLf + ex.Source.ToString)
            End Try

        Else
            Throw New Exception("Invalid connection")
        End If

        ' Reached only when the connection was not Nothing, since the other branch throws.
        Return ReturnTable
    End Function

#End Region

End Class
#End Region
