' Builds report tables from a SQL Server connection and a parameter collection whose arguments are
' read through GetArguments into a SortedList. TestMethod returns a fixed three-row table extended
' with the argument values. GetPNLReport loads four SQL templates, fills their #...# placeholders,
' and runs a fiscal query first, because its first row supplies the year, period and date bounds
' for the budget, week-to-date, period-to-date and last-year queries. Those results are merged
' into the format query's rows by DetailID. In memory it then reverses signs, adds and subtracts
' rows listed in AddIDs and SubtractIDs, computes ratios against a divisor row, and in summary
' mode drops the rows that are not calculated.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Collections


Partial Public Class StoredProcedures

    ''' <summary>
    ''' Returns rows "001" to "003" with AutoID 1 to 3, then one row per argument value in the
    ''' SortedList's sorted key order, numbered from 4; for example two arguments give AutoIDs 4 and
    ''' 5.
    ''' </summary>
    Public Function TestMethod(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable

        Dim dtTest As New DataTable
        dtTest.Columns.Add("Unit", System.Type.GetType("System.String"))
        dtTest.Columns.Add("AutoID", System.Type.GetType("System.Int32"))
        dtTest.Rows.Add("001", 1)
        dtTest.Rows.Add("002", 2)
        dtTest.Rows.Add("003", 3)

        Try
            Dim iCtr As Integer = 0
            Dim slArgs As SortedList = GetArguments(Params)
            For Each sArg As String In slArgs.Keys
                dtTest.Rows.Add(slArgs(sArg), iCtr + 4)
                iCtr += 1
            Next

        Catch ex As Exception
            Throw ex
        End Try

        Return dtTest

    End Function

#Region "RDLE4 Functions"

    ''' <summary>
    ''' Returns the format query's rows with WTD, PTD, LYPTD and Budget merged in and five ratio
    ''' columns added; throws "Invalid connection" when Connection is Nothing.
    ''' </summary>
    Public Function GetPNLReport(ByVal Connection As SqlClient.SqlConnection, ByVal Params As DSXParameterCollection) As DataTable
        Dim strRDLE4_SQL As String
        Dim strRDLE4_BudgetSQL As String
        Dim strRDLE4_FiscalSQL As String
        Dim strRDLE4_DateRangeSQL As String

        Dim iReportID As Integer

        Dim slArgs As SortedList = GetArguments(Params)

        ' A missing @REPORTID falls back to report 1.
        iReportID = IIf(slArgs.Contains("@REPORTID"), slArgs("@REPORTID"), 1)

        Dim dtFinal As New DataTable
        Dim dtBudget As New DataTable
        Dim dtWTD As New DataTable
        Dim dtPTD As New DataTable
        Dim dtLYPTD As New DataTable
        Dim dtFiscal As New DataTable

        If Not Connection Is Nothing Then

            ' An already open connection is reused as it is; otherwise it is opened here and
            ' closed at the end of the query block.
            If Not Connection.State = ConnectionState.Open Then Connection.Open()

            ' Each template carries #...# placeholders that are filled by plain string replacement
            ' below; only @ReportOn is passed as a real SQL parameter.
            strRDLE4_SQL = GetResourceText("PNLFormat_SQL.txt")
            strRDLE4_BudgetSQL = GetResourceText("PNLBudget_SQL.txt")
            strRDLE4_FiscalSQL = GetResourceText("PNLFiscal_SQL.txt")
            strRDLE4_DateRangeSQL = GetResourceText("PNLDateRange_SQL.txt")

            ' The SortedList indexer yields Nothing for a missing key, and VB compares Nothing as
            ' equal to "", so a missing or empty start date both become today's short date.
            If slArgs("@STARTDATE") = "" Then
                If Not slArgs.Contains("@STARTDATE") Then
                    slArgs.Add("@STARTDATE", Now.ToShortDateString.ToString)
                Else
                    slArgs("@STARTDATE") = Now.ToShortDateString.ToString
                End If

            End If
            ' With no end date the range collapses to the start date, so a call with neither date
            ' reports on today only.
            If slArgs("@ENDDATE") = "" Then slArgs("@ENDDATE") = slArgs("@STARTDATE")

            Dim strSQL As String = ""

            Try
                ' The fiscal query must run first and return at least one row, since every later
                ' query reads Rows(0); with no rows, Rows(0) throws and the Catch below rewraps
                ' the error.
                strSQL = strRDLE4_FiscalSQL.Replace("#DATETOPROC#", CDate(slArgs("@ENDDATE")).ToShortDateString)
                ' Report type and report-on are passed as empty strings when absent; the same
                ' replacement is applied to each of the templates.
                strSQL = DoUnitReplacements(strSQL, IIf(slArgs.Contains("@REPORTTYPE"), CStr(slArgs("@REPORTTYPE")), ""), IIf(slArgs.Contains("@REPORTON"), CStr(slArgs("@REPORTON")), ""))
                Dim da As New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(strSQL, Connection))
                da.SelectCommand.CommandTimeout = 60
                da.Fill(dtFiscal)

                ' The format query defines the output rows; it must return the DetailID,
                ' ReverseSign, AddIDs, SubtractIDs, CalcReportAmt, CalcDetailAmt, PercDivReportID
                ' and value columns written to below.
                strSQL = strRDLE4_SQL.Replace("#STARTDATE#", CDate(slArgs("@STARTDATE")).ToShortDateString).Replace("#ENDDATE#", CDate(slArgs("@ENDDATE")).ToShortDateString).Replace("#REPORTID#", iReportID)
                strSQL = DoUnitReplacements(strSQL, IIf(slArgs.Contains("@REPORTTYPE"), CStr(slArgs("@REPORTTYPE")), ""), IIf(slArgs.Contains("@REPORTON"), CStr(slArgs("@REPORTON")), ""))
                da = New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(strSQL, Connection))
                da.SelectCommand.CommandTimeout = 60
                ' Concatenating with "" turns a missing @REPORTON into an empty string rather than
                ' Nothing.
                da.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & slArgs("@REPORTON")))
                da.Fill(dtFinal)

                strSQL = strRDLE4_BudgetSQL.Replace("#FISCALYEAR#", dtFiscal.Rows(0).Item("FiscalYear")).Replace("#FISCALPERIOD#", dtFiscal.Rows(0).Item("FiscalPeriod"))
                strSQL = DoUnitReplacements(strSQL, IIf(slArgs.Contains("@REPORTTYPE"), CStr(slArgs("@REPORTTYPE")), ""), IIf(slArgs.Contains("@REPORTON"), CStr(slArgs("@REPORTON")), ""))
                da = New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(strSQL, Connection))
                da.SelectCommand.CommandTimeout = 60
                da.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & slArgs("@REPORTON")))
                da.Fill(dtBudget)

                ' Week-to-date runs from the fiscal row's FirstDayOfWeek to DateToProc.
                strSQL = strRDLE4_DateRangeSQL.Replace("#STARTDATE#", CDate(dtFiscal.Rows(0).Item("FirstDayOfWeek")).ToShortDateString).Replace("#ENDDATE#", CDate(dtFiscal.Rows(0).Item("DateToProc")).ToShortDateString)
                strSQL = DoUnitReplacements(strSQL, IIf(slArgs.Contains("@REPORTTYPE"), CStr(slArgs("@REPORTTYPE")), ""), IIf(slArgs.Contains("@REPORTON"), CStr(slArgs("@REPORTON")), ""))
                da = New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(strSQL, Connection))
                da.SelectCommand.CommandTimeout = 60
                da.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & slArgs("@REPORTON")))
                da.Fill(dtWTD)

                ' Period-to-date reuses the same date-range template, starting at
                ' FirstDayOfPeriod.
                strSQL = strRDLE4_DateRangeSQL.Replace("#STARTDATE#", CDate(dtFiscal.Rows(0).Item("FirstDayOfPeriod")).ToShortDateString).Replace("#ENDDATE#", CDate(dtFiscal.Rows(0).Item("DateToProc")).ToShortDateString)
                strSQL = DoUnitReplacements(strSQL, IIf(slArgs.Contains("@REPORTTYPE"), CStr(slArgs("@REPORTTYPE")), ""), IIf(slArgs.Contains("@REPORTON"), CStr(slArgs("@REPORTON")), ""))
                da = New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(strSQL, Connection))
                da.SelectCommand.CommandTimeout = 60
                da.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & slArgs("@REPORTON")))
                da.Fill(dtPTD)

                ' A DateToProcLY of 1/1/1900 means no last-year comparison, so this query is
                ' skipped and dtLYPTD stays an empty table with no columns.
                If Not CDate(dtFiscal.Rows(0).Item("DateToProcLY")) = CDate("1/1/1900") Then
                    strSQL = strRDLE4_DateRangeSQL.Replace("#STARTDATE#", CDate(dtFiscal.Rows(0).Item("FirstDayOfPeriodLY")).ToShortDateString).Replace("#ENDDATE#", CDate(dtFiscal.Rows(0).Item("DateToProcLY")).ToShortDateString)
                    strSQL = DoUnitReplacements(strSQL, IIf(slArgs.Contains("@REPORTTYPE"), CStr(slArgs("@REPORTTYPE")), ""), IIf(slArgs.Contains("@REPORTON"), CStr(slArgs("@REPORTON")), ""))
                    da = New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand(strSQL, Connection))
                    da.SelectCommand.CommandTimeout = 60
                    da.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@ReportOn", "" & slArgs("@REPORTON")))
                    da.Fill(dtLYPTD)
                End If

                ' The connection is closed once all queries are filled; everything after this
                ' works on the in-memory tables only.
                Connection.Close()
                da = Nothing

            Catch ex As Exception
                ' The rewrapped exception carries the message, stack trace and source joined by
                ' CRLF in its message text.
                Throw New Exception(ex.Message.ToString & ControlChars.CrLf & ex.StackTrace.ToString & ControlChars.CrLf & ex.Source.ToString)
            End Try

            Try
                'Add WTD & PTD Values to Table
                Dim iCtr As Integer = 0
                Dim drRows As DataRow
                ' iCtr counts alongside the For Each, so dtFinal.Rows(iCtr) is the current row;
                ' rows with DetailID 0 receive no merged values.
                For Each drRows In dtFinal.Rows
                    If drRows("DetailID") <> 0 Then

                        Try
                            ' Only the first match's DateTotal is taken; when there is no match,
                            ' indexing (0) throws and the empty Catch leaves the column as the
                            ' format query set it, which also happens for LYPTD when the last-year
                            ' query was skipped.
                            dtFinal.Rows(iCtr)("WTD") = dtWTD.Select("DetailID=" & drRows("DetailID"))(0)("DateTotal")
                        Catch

                        End Try

                        Try
                            dtFinal.Rows(iCtr)("PTD") = dtPTD.Select("DetailID=" & drRows("DetailID"))(0)("DateTotal")
                        Catch

                        End Try

                        Try
                            dtFinal.Rows(iCtr)("LYPTD") = dtLYPTD.Select("DetailID=" & drRows("DetailID"))(0)("DateTotal")
                        Catch

                        End Try


                        Try
                            dtFinal.Rows(iCtr)("Budget") = dtBudget.Select("DetailID=" & drRows("DetailID"))(0)("DateTotal")
                        Catch

                        End Try

                    End If

                    iCtr += 1
                Next

                Dim strCriteria As String = ""

                Try
                    'Negate Sign Where Required
                    iCtr = 0
                    For Each drRows In dtFinal.Rows
                        ' Signs are reversed before the add/subtract pass, so totals built there
                        ' sum the already reversed values.
                        If drRows("ReverseSign") = True Then
                            dtFinal.Rows(iCtr)("DateTotal") *= -1
                            dtFinal.Rows(iCtr)("WTD") *= -1
                            dtFinal.Rows(iCtr)("PTD") *= -1
                            dtFinal.Rows(iCtr)("LYPTD") *= -1
                            dtFinal.Rows(iCtr)("Budget") *= -1
                        End If
                        iCtr += 1
                    Next

                    'Add and Subtract Rows
                    iCtr = 0
                    Dim drTarget As DataRow
                    Dim strIDS As String = ""
                    For Each drRows In dtFinal.Rows
                        strIDS = ""
                        ' Rows are processed in table order, so a total that references another
                        ' total sees only what that row had accumulated earlier. For AddIDs "3,4"
                        ' with CalcReportAmt true the filter becomes "ReportID=3 OR ReportID=4 "
                        ' after the trailing "OR" is cut.
                        If Not IsDBNull(drRows("AddIDs")) AndAlso drRows("AddIDs") <> "" Then
                            For Each strID As String In CStr(drRows("AddIDs")).Split(",")
                                If drRows("CalcReportAmt") = True Then
                                    strIDS = strIDS & "ReportID=" & strID & " OR "
                                ElseIf drRows("CalcDetailAmt") = True Then
                                    strIDS = strIDS & "DetailID=" & strID & " OR "
                                End If
                            Next

                            ' If neither CalcReportAmt nor CalcDetailAmt is true, strIDS stays
                            ' empty and Substring throws, which the outer Catch rewraps.
                            strIDS = strIDS.Substring(0, strIDS.Length - 3)
                            strCriteria = "Add:" & strIDS
                            For Each drTarget In dtFinal.Select(strIDS)
                                dtFinal.Rows(iCtr)("DateTotal") += drTarget("DateTotal")
                                dtFinal.Rows(iCtr)("WTD") += drTarget("WTD")
                                dtFinal.Rows(iCtr)("PTD") += drTarget("PTD")
                                dtFinal.Rows(iCtr)("LYPTD") += drTarget("LYPTD")
                                dtFinal.Rows(iCtr)("Budget") += drTarget("Budget")
                            Next
                        End If
                        strIDS = ""

                        ' Subtraction mirrors the add step against the same running row, after its
                        ' additions have been applied.
                        If Not IsDBNull(drRows("SubtractIDs")) AndAlso drRows("SubtractIDs") <> "" Then
                            For Each strID As String In CStr(drRows("SubtractIDs")).Split(",")
                                If drRows("CalcReportAmt") = True Then
                                    strIDS = strIDS & "ReportID=" & strID & " OR "
                                ElseIf drRows("CalcDetailAmt") = True Then
                                    strIDS = strIDS & "DetailID=" & strID & " OR "
                                End If
                            Next

                            strIDS = strIDS.Substring(0, strIDS.Length - 3)
                            strCriteria = "Subtract:" & strIDS
                            For Each drTarget In dtFinal.Select(strIDS)
                                dtFinal.Rows(iCtr)("DateTotal") -= drTarget("DateTotal")
                                dtFinal.Rows(iCtr)("WTD") -= drTarget("WTD")
                                dtFinal.Rows(iCtr)("PTD") -= drTarget("PTD")
                                dtFinal.Rows(iCtr)("LYPTD") -= drTarget("LYPTD")
                                dtFinal.Rows(iCtr)("Budget") -= drTarget("Budget")
                            Next
                        End If

                        iCtr += 1
                    Next

                Catch ex As Exception
                    Throw New Exception(ex.Message.ToString & ControlChars.CrLf & ex.StackTrace.ToString & ControlChars.CrLf & ex.Source.ToString)
                End Try

                ' Ratio columns are added only after all sums are final, so each ratio uses the
                ' combined totals.
                dtFinal.Columns.Add("DateTotalPerc", System.Type.GetType("System.Single"))
                dtFinal.Columns.Add("WTDPerc", System.Type.GetType("System.Single"))
                dtFinal.Columns.Add("PTDPerc", System.Type.GetType("System.Single"))
                dtFinal.Columns.Add("LYPTDPerc", System.Type.GetType("System.Single"))
                dtFinal.Columns.Add("BudgetPerc", System.Type.GetType("System.Single"))


                iCtr = 0
                For Each drRows In dtFinal.Rows
                    ' Each ratio divides by the first row whose ReportID equals PercDivReportID,
                    ' column by column; for example a DateTotal of 250 over a divisor of 1000
                    ' gives 0.25. A zero divisor, or no matching row, leaves that ratio DBNull,
                    ' while PercDivReportID 0 sets all five ratios to 0.
                    If Not drRows("PercDivReportID") = 0 Then

                        If dtFinal.Select("ReportID=" & drRows("PercDivReportID")).Length > 0 Then
                            If Not dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("DateTotal") = 0 Then dtFinal.Rows(iCtr)("DateTotalPerc") = dtFinal.Rows(iCtr)("DateTotal") / dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("DateTotal")
                            If Not dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("WTD") = 0 Then dtFinal.Rows(iCtr)("WTDPerc") = dtFinal.Rows(iCtr)("WTD") / dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("WTD")
                            If Not dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("PTD") = 0 Then dtFinal.Rows(iCtr)("PTDPerc") = dtFinal.Rows(iCtr)("PTD") / dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("PTD")
                            If Not dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("LYPTD") = 0 Then dtFinal.Rows(iCtr)("LYPTDPerc") = dtFinal.Rows(iCtr)("LYPTD") / dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("LYPTD")
                            If Not dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("Budget") = 0 Then dtFinal.Rows(iCtr)("BudgetPerc") = dtFinal.Rows(iCtr)("Budget") / dtFinal.Select("ReportID=" & drRows("PercDivReportID"))(0)("Budget")
                        End If
                    Else
                        dtFinal.Rows(iCtr)("DateTotalPerc") = 0
                        dtFinal.Rows(iCtr)("WTDPerc") = 0
                        dtFinal.Rows(iCtr)("PTDPerc") = 0
                        dtFinal.Rows(iCtr)("LYPTDPerc") = 0
                        dtFinal.Rows(iCtr)("BudgetPerc") = 0
                    End If
                    iCtr += 1
                Next


                ' "summary" (any case) keeps only rows with CalcDetailAmt or CalcReportAmt set;
                ' Select returns an array, so rows can be removed while looping over it.
                If slArgs.Contains("@REPORTDETAIL") Then
                    If CStr(slArgs("@REPORTDETAIL")).ToLower = "summary" Then
                        Dim drDeleteRows As DataRow
                        For Each drDeleteRows In dtFinal.Select("CalcDetailAmt = 0 AND CalcReportAmt=0")
                            dtFinal.Rows.Remove(drDeleteRows)
                        Next
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message.ToString & ControlChars.CrLf & ex.StackTrace.ToString & ControlChars.CrLf & ex.Source.ToString)
            End Try

            Return dtFinal

        Else
            Throw New Exception("Invalid connection")
        End If

    End Function

#End Region
End Class
