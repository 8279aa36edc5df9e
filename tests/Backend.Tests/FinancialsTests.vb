' The Financials extension's P&L reports against the SQL Server stand-in, as RunReport runs them,
' on the rows below; every expected figure is worked out by hand from them.
Public Class FinancialsTests
    Implements IClassFixture(Of FinancialsTests.Warehouse)

    ' Units U1, U2 (district D1, region R1) and U3 (D2, R2). Report 1: 1 Sales and 2 Other
    ' (credits, sign reversed), 3 Total Sales (adds ReportIDs 1,2), 4 Cost, 5 Margin (adds
    ' DetailID 10, subtracts DetailID 30), 6 Net (adds ReportID 3, subtracts ReportID 4), 7 Misc
    ' (a percent of 8, which has no amounts); the other percentages are of 3. Fiscal 2027 period 3
    ' runs 3/1 to 3/21/2027 in three weeks, with calendar rows for 3/1, 3/8, 3/15 and 3/16 only, so
    ' a budget range counts those days, each at 1/21 of the period's budget.
    Public Const Data As String =
        "INSERT INTO dbo.Dim_Unit (Unit_Number, Unit_ShortName, Unit_District, Unit_Region) VALUES " &
        "('U1', 'Alpha', 'D1', 'R1'), ('U2', 'Beta', 'D1', 'R1'), ('U3', 'Gamma', 'D2', 'R2');" & vbLf &
        "INSERT INTO dbo.tblGLReportDetailLayout (LayoutID, ReportID, DetailID, LineText, ReverseSign, AddIDs, SubtractIDs, CalcReportAmt, CalcDetailAmt, PercDivReportID) VALUES " &
        "(1, 1, 10, 'Sales', 1, '', '', 0, 0, 3), (1, 2, 20, 'Other', 1, NULL, NULL, 0, 0, 3), (1, 3, 0, 'Total Sales', 0, '1,2', '', 1, 0, 3), " &
        "(1, 4, 30, 'Cost', 0, '', '', 0, 0, 3), (1, 5, 0, 'Margin', 0, '10', '30', 0, 1, 3), (1, 6, 0, 'Net', 0, '3', '4', 1, 0, 3), " &
        "(1, 7, 40, 'Misc', 0, '', '', 0, 0, 8), (1, 8, 99, 'Nothing', 0, '', '', 0, 0, 0);" & vbLf &
        "INSERT INTO dbo.tblFiscalCalendar (CalendarDate, FiscalYear, FiscalPeriod, WeekInPeriod, WeeksInPeriod, DaysInPeriod, FirstDayOfWeek, FirstDayOfPeriod, QuarterStart, FirstDayThisYear, " &
        "DateToProcLY, FirstDayOfWeekLY, FirstDayOfPeriodLY, QuarterStartLY, FirstDayLastYear, W1Start, W1End, W2Start, W2End, W3Start, W3End, W4Start, W4End, W5Start, W5End) " &
        "SELECT d.CalendarDate, 2027, 3, d.WeekInPeriod, 3, 21, d.FirstDayOfWeek, '3/1/2027', '1/1/2027', '1/1/2027', d.DateToProcLY, d.FirstDayOfWeekLY, '3/1/2026', '1/1/2026', '1/1/2026', " &
        "'3/1/2027', '3/7/2027', '3/8/2027', '3/14/2027', '3/15/2027', '3/21/2027', '1/1/1900', '1/1/1900', '1/1/1900', '1/1/1900' " &
        "FROM (SELECT CalendarDate = '3/1/2027', WeekInPeriod = 1, FirstDayOfWeek = '3/1/2027', DateToProcLY = '3/1/2026', FirstDayOfWeekLY = '3/1/2026' " &
        "UNION ALL SELECT '3/8/2027', 2, '3/8/2027', '3/8/2026', '3/8/2026' UNION ALL SELECT '3/15/2027', 3, '3/15/2027', '3/15/2026', '3/15/2026' " &
        "UNION ALL SELECT '3/16/2027', 3, '3/15/2027', '3/16/2026', '3/15/2026') as d;" & vbLf &
        "INSERT INTO dbo.tblGLDaily (Unit_Number, BusinessDate, DetailID, Amount) VALUES " &
        "('U1', '3/2/2027', 10, -100.5), ('U1', '3/15/2027', 10, -200), ('U1', '3/15/2027', 20, -50), ('U1', '3/16/2027', 30, 80.25), ('U1', '3/16/2027', 40, 5), " &
        "('U1', '2/1/2027', 10, -1000), ('U2', '3/9/2027', 10, -300), ('U2', '3/16/2027', 30, 40), ('U3', '3/16/2027', 10, -400), " &
        "('U1', '3/2/2026', 10, -60), ('U1', '3/15/2026', 10, -150), ('U1', '2/1/2026', 10, -500), ('U3', '3/16/2026', 10, -90);" & vbLf &
        "INSERT INTO dbo.tblGLEstimate (Unit_Number, BusinessDate, DetailID, ExtAmt) VALUES ('U1', '3/16/2027', 10, -20), ('U1', '3/9/2027', 30, 10);" & vbLf &
        "INSERT INTO dbo.tblGLBudget (Unit_Number, FiscalYear, FiscalPeriod, DetailID, Amount) VALUES " &
        "('U1', 2027, 3, 10, -2100), ('U1', 2027, 3, 30, 420), ('U3', 2027, 3, 10, -1050);"

    ''' <summary>One stand-in holding Data for all the tests that need no rows of their own.</summary>
    Public Class Warehouse
        Inherits StandIn
        Public Sub New()
            MyBase.New(Data)
        End Sub
    End Class

    Private ReadOnly Db As Warehouse

    Public Sub New(ByVal Db As Warehouse)
        Me.Db = Db
    End Sub

    ' Runs report 1 from 3/1 to 3/16/2027 with the given further parameters.
    Private Shared Function Report(ByVal Server As StandIn, ByVal Procedure As String, ParamArray Parameters As String()) As System.Data.DataTable
        Dim All As New List(Of String) From {"@STARTDATE=3/1/2027", "@ENDDATE=3/16/2027", "@REPORTID=1"}
        All.AddRange(Parameters)
        Return Run(FinancialsType, Server.ConnectionString, StandIn.User, StandIn.Password, Procedure, All.ToArray())
    End Function

    ' The figure in Column of the first line with that ReportID.
    Private Shared Function Figure(ByVal Table As System.Data.DataTable, ByVal ReportID As Integer, ByVal Column As String) As Double
        For Each Row As System.Data.DataRow In Table.Rows
            If CInt(Row("ReportID")) = ReportID Then Return CDbl(Row(Column))
        Next
        Throw New ArgumentException("no line " & ReportID)
    End Function

    Private Shared Sub Figures(ByVal Table As System.Data.DataTable, ByVal ReportID As Integer, ByVal Columns As String, ParamArray Expected As Double())
        Dim Names As String() = Columns.Split(","c)
        For i As Integer = 0 To Names.Length - 1
            Assert.True(Math.Abs(Expected(i) - Figure(Table, ReportID, Names(i))) < 0.0001, Names(i) & " of line " & ReportID & " is " & Figure(Table, ReportID, Names(i)) & ", not " & Expected(i))
        Next
    End Sub

    ' A column's values, in row order, joined with commas.
    Private Shared Function Joined(ByVal Table As System.Data.DataTable, ByVal Column As String) As String
        Dim Values As New List(Of String)
        For Each Row As System.Data.DataRow In Table.Rows
            Values.Add(CStr(Row(Column)))
        Next
        Return String.Join(",", Values)
    End Function

    <Fact>
    Public Sub PNLReportShowsRangeWeekPeriodLastYearAndBudget()
        Dim Table = Report(Db, "GetPNLReport", "@REPORTTYPE=unit", "@REPORTON=U1", "@REPORTDETAIL=detail")
        Assert.Equal(8, Table.Rows.Count)
        ' Sales of U1: actuals -100.5 and -200, estimate -20; this week (3/15-3/16) -200 and -20;
        ' 3/1-3/16/2026 -60 and -150; budget -2100; all reversed.
        Figures(Table, 1, "DateTotal,WTD,PTD,LYPTD,Budget", 320.5, 220, 320.5, 210, 2100)
        Figures(Table, 4, "DateTotal,WTD,Budget,DateTotalPerc", 90.25, 80.25, 420, 90.25 / 370.5)
    End Sub

    <Fact>
    Public Sub ActualVsBudgetAddsQuarterYearAndBudgetRanges()
        ' District D1: U1 and U2. Budget per day -100; calendar days 3/15, 3/16 this week, 4 in all.
        Dim Table = Report(Db, "GetActualVsBudgetPNLReport", "@REPORTTYPE=district", "@REPORTON=D1")
        Figures(Table, 1, "DateTotal,WTD,QTD,PTD,YTD,Budget,BWTD,BQTD,BPTD,BYTD", 620.5, 220, 1620.5, 620.5, 1620.5, 2100, 200, 400, 400, 400)
        Figures(Table, 4, "DateTotal,Budget,BWTD,BudgetPerc", 130.25, 420, 40, 0.2)
    End Sub

    <Fact>
    Public Sub ActualVsEstimatesKeepsEstimatesApart()
        Dim Table = Report(Db, "GetActualVsEstimatesPNLReport", "@REPORTTYPE=unit", "@REPORTON=U1")
        Figures(Table, 1, "DateTotal,EstimateTotal", 300.5, 20)
        Figures(Table, 3, "DateTotal,EstimateTotal", 350.5, 20)
        Figures(Table, 4, "DateTotal,EstimateTotal,EstimateTotalPerc", 80.25, 10, 90.25 / 370.5)
    End Sub

    <Fact>
    Public Sub ActualVsLastYearComparesEachRange()
        ' Last year: 2/1/2026 -500, 3/2/2026 -60, 3/15/2026 -150.
        Dim Table = Report(Db, "GetActualVsLastYearPNLReport", "@REPORTTYPE=unit", "@REPORTON=U1")
        Figures(Table, 1, "WTD,LYWTD,QTD,LYQTD,PTD,LYPTD,YTD,LYYTD", 220, 150, 1320.5, 710, 320.5, 210, 1320.5, 710)
    End Sub

    <Fact>
    Public Sub WeekSideBySideSplitsThePeriodIntoWeeks()
        Dim Table = Report(Db, "GetWeekSideBySidePNLReport", "@REPORTTYPE=unit", "@REPORTON=U1")
        Figures(Table, 1, "W1,W2,W3,W4,W5,PTD,Budget", 100.5, 0, 220, 0, 0, 320.5, 2100)
        Figures(Table, 4, "W2,W3", 10, 80.25)
    End Sub

    <Fact>
    Public Sub WeekSideBySidePTDAddsWeekTypesAndMidPeriod()
        Dim Table = Report(Db, "GetWeekSideBySidePNLPTDReport", "@REPORTTYPE=unit", "@REPORTON=U1")
        Assert.False(Table.Columns.Contains("MidPeriod"))
        Figures(Table, 1, "W1,W3,PTD,LYPTD,Budget,MidPeriodBudget", 100.5, 220, 320.5, 210, 2100, 0)
        Assert.Equal({"Actual", "Estimate"}, {CStr(Table.Rows(0)("W1Type")), CStr(Table.Rows(0)("W3Type"))})
        ' With the mid period: budget 2100 over 3 weeks, 2 of them; 3/16 is in week 3, so W1 + W2.
        Table = Report(Db, "GetWeekSideBySidePNLPTDReport", "@REPORTTYPE=unit", "@REPORTON=U1", "@INCLUDEMIDPERIOD=1")
        Figures(Table, 1, "MidPeriodBudget,MidPeriod,MidPeriodBudgetPerc", 1400, 100.5, 1)
        Figures(Table, 4, "MidPeriodBudget,MidPeriod,MidPeriodPerc", 280, 10, 10 / 100.5)
        ' A line with no divisor still has its mid period, and a zero percentage.
        Figures(Table, 8, "MidPeriod,MidPeriodPerc", 0, 0)
    End Sub

    <Fact>
    Public Sub OrgActualVsBudgetGivesTotalThenEachUnit()
        Dim Table = Report(Db, "GetOrgActualVsBudgetPNLReport", "@REPORTTYPE=district", "@REPORTON=D1")
        Assert.Equal(24, Table.Rows.Count)
        Dim U2 = Table.Select("ReportID=1 AND Org='U2:Beta'")(0)
        Assert.Equal({300.0, 0.0, 1.0}, {CDbl(U2("DateTotal")), CDbl(U2("Budget")), CDbl(U2("SortOrder"))})
        Figures(Table, 1, "DateTotal,Budget,BPTD", 620.5, 2100, 400)
    End Sub

    <Fact>
    Public Sub OrgActualVsLastYearGivesTotalThenEachRegion()
        Dim Table = Report(Db, "GetOrgActualVsLastYearPNLReport", "@REPORTTYPE=national", "@REPORTON=all")
        Assert.Equal(24, Table.Rows.Count)
        Dim R2 = Table.Select("ReportID=1 AND Org='R2'")(0)
        Assert.Equal({400.0, 90.0}, {CDbl(R2("DateTotal")), CDbl(R2("LYPTD"))})
        Figures(Table, 1, "DateTotal,LYPTD,LYYTD", 1020.5, 300, 800)
    End Sub

    ' The rules every report applies, each in its own copy of the code.
    Public Shared ReadOnly Property Reports As TheoryData(Of String)
        Get
            Return New TheoryData(Of String) From {"GetPNLReport", "GetActualVsBudgetPNLReport", "GetActualVsEstimatesPNLReport",
                "GetActualVsLastYearPNLReport", "GetWeekSideBySidePNLReport", "GetWeekSideBySidePNLPTDReport"}
        End Get
    End Property

    ' Estimates count in the date total, except in the Actual vs Estimates report.
    Private Shared Function Estimated(ByVal Procedure As String) As Double
        Return If(Procedure = "GetActualVsEstimatesPNLReport", 0, 1)
    End Function

    <Theory>
    <MemberData(NameOf(Reports))>
    Public Sub ReverseSignTurnsCreditsPositive(ByVal Procedure As String)
        Dim Table = Report(Db, Procedure, "@REPORTTYPE=unit", "@REPORTON=U1")
        Figures(Table, 1, "DateTotal", 300.5 + 20 * Estimated(Procedure))
        Figures(Table, 2, "DateTotal", 50)
        Figures(Table, 4, "DateTotal", 80.25 + 10 * Estimated(Procedure))
    End Sub

    <Theory>
    <MemberData(NameOf(Reports))>
    Public Sub AddsAndSubtractsByReportIDAndByDetailID(ByVal Procedure As String)
        Dim Table = Report(Db, Procedure, "@REPORTTYPE=unit", "@REPORTON=U1")
        Dim Sales As Double = 300.5 + 20 * Estimated(Procedure), Cost As Double = 80.25 + 10 * Estimated(Procedure)
        Figures(Table, 3, "DateTotal", Sales + 50)
        Figures(Table, 5, "DateTotal", Sales - Cost)
        Figures(Table, 6, "DateTotal", Sales + 50 - Cost)
    End Sub

    <Theory>
    <MemberData(NameOf(Reports))>
    Public Sub PercentOfTheDivisorLineAndZeroForAZeroDivisor(ByVal Procedure As String)
        Dim Table = Report(Db, Procedure, "@REPORTTYPE=unit", "@REPORTON=U1")
        Dim Sales As Double = 300.5 + 20 * Estimated(Procedure), Cost As Double = 80.25 + 10 * Estimated(Procedure)
        Assert.Equal(Cost / (Sales + 50), Figure(Table, 4, "DateTotalPerc"), 5)
        Assert.Equal(1.0, Figure(Table, 3, "DateTotalPerc"), 5)
        Assert.Equal(0.0, Figure(Table, 8, "DateTotalPerc"))
        ' GetPNLReport leaves a zero divisor's percentage empty; the others write 0.
        Dim Misc = Table.Select("ReportID=7")(0)("DateTotalPerc")
        Assert.True(If(Procedure = "GetPNLReport", IsDBNull(Misc), CDbl(Misc) = 0.0), "Misc: " & Misc.ToString())
    End Sub

    <Theory>
    <MemberData(NameOf(Reports))>
    Public Sub SummaryKeepsOnlyCalculatedLines(ByVal Procedure As String)
        Dim Table = Report(Db, Procedure, "@REPORTTYPE=unit", "@REPORTON=U1", "@REPORTDETAIL=summary")
        Assert.Equal("3,5,6", Joined(Table, "ReportID"))
    End Sub

    <Theory>
    <InlineData("GetOrgActualVsBudgetPNLReport", "unit", "U1", "Total", "370.5")>
    <InlineData("GetOrgActualVsBudgetPNLReport", "district", "D1", "Total,U1:Alpha,U2:Beta", "670.5,370.5,300")>
    <InlineData("GetOrgActualVsBudgetPNLReport", "region", "R1", "Total,D1", "670.5,670.5")>
    <InlineData("GetOrgActualVsBudgetPNLReport", "all", "all", "Total,R1,R2", "1070.5,670.5,400")>
    <InlineData("GetOrgActualVsLastYearPNLReport", "unit", "U3", "Total", "400")>
    <InlineData("GetOrgActualVsLastYearPNLReport", "district", "D1", "Total,U1:Alpha,U2:Beta", "670.5,370.5,300")>
    <InlineData("GetOrgActualVsLastYearPNLReport", "region", "R2", "Total,D2", "400,400")>
    <InlineData("GetOrgActualVsLastYearPNLReport", "national", "all", "Total,R1,R2", "1070.5,670.5,400")>
    Public Sub OrgReportsGiveTotalRowsThenOneBlockEach(ByVal Procedure As String, ByVal Type As String, ByVal ReportOn As String, ByVal Orgs As String, ByVal TotalSales As String)
        Dim Table = Report(Db, Procedure, "@REPORTTYPE=" & Type, "@REPORTON=" & ReportOn, "@REPORTDETAIL=summary")
        ' Summary lines 3, 5 and 6 in each block; SortOrder 0 for the totals, 1 for the rest.
        Dim Blocks As New List(Of String), Sorts As New List(Of String)
        For Each Org As String In Orgs.Split(","c)
            Blocks.AddRange({Org, Org, Org})
            Sorts.AddRange(If(Org = "Total", {"0", "0", "0"}, {"1", "1", "1"}))
        Next
        Assert.Equal(String.Join(",", Blocks), Joined(Table, "Org"))
        Assert.Equal(String.Join(",", Sorts), Joined(Table, "SortOrder"))
        Dim Sales As New List(Of String)
        For Each Row As System.Data.DataRow In Table.Select("ReportID=3")
            Sales.Add(CDbl(Row("DateTotal")).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Assert.Equal(TotalSales, String.Join(",", Sales))
    End Sub

    ' A fourth unit with an empty district and region must come in only when no unit is chosen; a
    ' fifth, in district St John's, when no unit or its district is.
    <Theory>
    <InlineData("all", "", 12020.5)>
    <InlineData("region", "R1", 620.5)>
    <InlineData("district", "D2", 400)>
    <InlineData("unit", "U2", 300)>
    <InlineData("unit", "", 12020.5)>
    <InlineData("district", "St John's", 5000)>
    Public Sub UnitFilterPlaceholdersChooseTheUnits(ByVal Type As String, ByVal ReportOn As String, ByVal Sales As Double)
        Using Server As New StandIn(Data, "INSERT INTO dbo.Dim_Unit (Unit_Number, Unit_District, Unit_Region) VALUES ('U4', '', ''), ('U5', 'St John''s', '');" &
                                          "INSERT INTO dbo.tblGLDaily (Unit_Number, BusinessDate, DetailID, Amount) VALUES ('U4', '3/16/2027', 10, -6000), ('U5', '3/16/2027', 10, -5000);")
            Figures(Report(Server, "GetPNLReport", "@REPORTTYPE=" & Type, "@REPORTON=" & ReportOn), 1, "DateTotal", Sales)
        End Using
    End Sub

    ' An empty @STARTDATE reports today alone; today has no last year (1/1/1900). A missing start is
    ' today too, up to the end given.
    <Theory>
    <MemberData(NameOf(Reports))>
    Public Sub EmptyStartDateReportsToday(ByVal Procedure As String)
        Dim Today As String = "'" & Date.Today.ToShortDateString() & "'"
        Dim Calendar As String = "INSERT INTO dbo.tblFiscalCalendar VALUES (#, 2000, 1, 1, 1, 1, #, #, #, #, '1/1/1900', '1/1/1900', '1/1/1900', '1/1/1900', '1/1/1900', #, #, #, #, #, #, #, #, #, #);"
        Using Server As New StandIn(Data, Calendar.Replace("#", Today) &
                                          "INSERT INTO dbo.tblGLDaily (Unit_Number, BusinessDate, DetailID, Amount) VALUES ('U1', " & Today & ", 10, -12.5);")
            Dim Table = Run(FinancialsType, Server.ConnectionString, StandIn.User, StandIn.Password, Procedure, "@STARTDATE=", "@REPORTTYPE=unit", "@REPORTON=U1")
            Figures(Table, 1, "DateTotal", 12.5)
            Figures(Run(FinancialsType, Server.ConnectionString, StandIn.User, StandIn.Password, Procedure, "@ENDDATE=" & Date.Today.ToShortDateString(), "@REPORTTYPE=unit", "@REPORTON=U1"), 1, "DateTotal", 12.5)
        End Using
    End Sub

End Class
