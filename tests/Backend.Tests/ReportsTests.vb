' The Reports extension's element and SRC reports against the SQL Server stand-in, as RunReport
' runs them, on the rows below; every expected figure is worked out by hand from them.
Public Class ReportsTests
    Implements IClassFixture(Of ReportsTests.Warehouse)

    ' Units U1 (D1, R1, comparable since 1/1/2026), U2 (D1, R1, comparable from 3/2/2027, closing
    ' 4/30/2027) and U3 (D2, R2, no comparable date); the portal names D1 North Side, R1 Northern.
    ' Elements (unit, day of March 2027, element: current, last year, to date): element 1 on the
    ' 1st U1 10,8,10  U2 20,5,20  U3 10,9,10, on the 2nd U1 30,4,45  U2 5,6,25  U3 30,5,40;
    ' element 2 of U1 on the 1st 0,0,0, 2nd 3,1,3, 7th 4,2,7, 8th 6,3,13, 13th 1.5,1,14, 14th 1,1,15; U1 on the 1st also
    ' element 17 (7,7,7) and 61 (100,100,100); U3 on the 2nd element 27 (2.5,1.25,2.5).
    ' 3/1/2027 is a Monday. SRC layout 1: 1 Sales (DetailID 10) and 2 Other (20, hidden), both
    ' reversed, 3 Total (adds ReportIDs 1,2), 4 Cost (30), 5 Profit (3 less 4), all as a percent of 3.
    ' 3/2/2027 is in fiscal 2027 period 3, which starts 2/22; its week starts 3/1; last year 3/2/2026,
    ' that period starting 2/23/2026.
    Public Const Data As String =
        "INSERT INTO dbo.Dim_Unit (Unit_Number, Unit_ShortName, unit_description, Unit_District, Unit_Region, unit_comp_date, unit_close_date) VALUES " &
        "('U1', 'Alpha', 'Alpha Street', 'D1', 'R1', '1/1/2026', NULL), ('U2', 'Beta', 'Beta Road', 'D1', 'R1', '3/2/2027', '4/30/2027'), " &
        "('U3', 'Gamma', 'Gamma Lane', 'D2', 'R2', NULL, NULL);" & vbLf &
        "INSERT INTO dbo.tblUnitElementDaily (Unit_Number, BusinessDate, DOW, DayInPeriod, ElementID, CurrentAmt, LYAmt, ToDateAmt) VALUES " &
        "('U1', '3/1/2027', 'Mon', 1, 1, 10, 8, 10), ('U2', '3/1/2027', 'Mon', 1, 1, 20, 5, 20), ('U3', '3/1/2027', 'Mon', 1, 1, 10, 9, 10), " &
        "('U1', '3/2/2027', 'Tue', 2, 1, 30, 4, 45), ('U2', '3/2/2027', 'Tue', 2, 1, 5, 6, 25), ('U3', '3/2/2027', 'Tue', 2, 1, 30, 5, 40), " &
        "('U1', '3/1/2027', 'Mon', 1, 2, 0, 0, 0), ('U1', '3/2/2027', 'Tue', 2, 2, 3, 1, 3), ('U1', '3/7/2027', 'Sun', 7, 2, 4, 2, 7), " &
        "('U1', '3/8/2027', 'Mon', 8, 2, 6, 3, 13), ('U1', '3/13/2027', 'Sat', 13, 2, 1.5, 1, 14), ('U1', '3/14/2027', 'Sun', 14, 2, 1, 1, 15), " &
        "('U1', '3/1/2027', 'Mon', 1, 17, 7, 7, 7), ('U1', '3/1/2027', 'Mon', 1, 61, 100, 100, 100), " &
        "('U3', '3/2/2027', 'Tue', 2, 27, 2.5, 1.25, 2.5);" & vbLf &
        "INSERT INTO Portal.dbo.tblDistrict (District, DistrictName) VALUES ('D1', 'North Side'), ('D2', 'South Side');" & vbLf &
        "INSERT INTO Portal.dbo.tblRegion (Region, RegionName) VALUES ('R1', 'Northern'), ('R2', 'Southern');" & vbLf &
        "INSERT INTO dbo.tblGLReportDetailLayout1 (LayoutID, ReportID, DetailID, LineText, ReverseSign, AddIDs, SubtractIDs, CalcReportAmt, CalcDetailAmt, PercDivReportID, HideDetail) VALUES " &
        "(1, 1, 10, 'Sales', 1, '', '', 0, 0, 3, 0), (1, 2, 20, 'Other', 1, '', '', 0, 0, 3, 1), (1, 3, 0, 'Total', 0, '1,2', '', 1, 0, 3, 0), " &
        "(1, 4, 30, 'Cost', 0, '', '', 0, 0, 3, 0), (1, 5, 0, 'Profit', 0, '3', '4', 1, 0, 3, 0);" & vbLf &
        "INSERT INTO dbo.tblFiscalCalendar (CalendarDate, FiscalYear, FiscalPeriod, WeekInPeriod, WeeksInPeriod, DaysInPeriod, FirstDayOfWeek, FirstDayOfPeriod, QuarterStart, FirstDayThisYear, " &
        "DateToProcLY, FirstDayOfWeekLY, FirstDayOfPeriodLY, QuarterStartLY, FirstDayLastYear, W1Start, W1End, W2Start, W2End, W3Start, W3End, W4Start, W4End, W5Start, W5End) VALUES " &
        "('3/2/2027', 2027, 3, 2, 5, 35, '3/1/2027', '2/22/2027', '1/1/2027', '1/1/2027', '3/2/2026', '3/1/2026', '2/23/2026', '1/1/2026', '1/1/2026', " &
        "'2/22/2027', '2/28/2027', '3/1/2027', '3/7/2027', '3/8/2027', '3/14/2027', '3/15/2027', '3/21/2027', '3/22/2027', '3/28/2027');" & vbLf &
        "INSERT INTO dbo.tblGLDaily (Unit_Number, BusinessDate, DetailID, Amount) VALUES " &
        "('U1', '2/25/2027', 10, -200), ('U1', '3/1/2027', 10, -50), ('U1', '3/2/2027', 10, -100), ('U1', '3/2/2027', 20, -20), ('U1', '3/2/2027', 30, 40), " &
        "('U3', '3/2/2027', 10, -30), ('U1', '3/1/2026', 10, -10), ('U1', '3/2/2026', 10, -80.5), ('U1', '3/2/2026', 30, 25);" & vbLf &
        "INSERT INTO dbo.tblGLBudget (Unit_Number, FiscalYear, FiscalPeriod, DetailID, Amount) VALUES ('U1', 2027, 3, 10, -600), ('U1', 2027, 3, 30, 150);"

    ''' <summary>One stand-in holding Data for all the tests.</summary>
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

    ' Runs a report from the 1st to the given day of March 2027 with the given further parameters.
    Private Function Report(ByVal Procedure As String, ByVal FirstDay As Integer, ByVal LastDay As Integer, ParamArray Parameters As String()) As System.Data.DataTable
        Dim All As New List(Of String) From {"@STARTDATE=3/" & FirstDay & "/2027", "@ENDDATE=3/" & LastDay & "/2027"}
        All.AddRange(Parameters)
        Return Run(ReportsType, Db.ConnectionString, StandIn.User, StandIn.Password, Procedure, All.ToArray())
    End Function

    ' The row of that day of March 2027 (and that unit, unless Nothing).
    Private Shared Function RowOf(ByVal Table As System.Data.DataTable, ByVal Day As Integer, Optional ByVal Unit As String = Nothing) As System.Data.DataRow
        For Each Row As System.Data.DataRow In Table.Rows
            If CDate(Row("Date")) = New Date(2027, 3, Day) AndAlso (Unit Is Nothing OrElse CStr(Row("UnitNum")) = Unit) Then Return Row
        Next
        Throw New ArgumentException("no row for " & Day & " " & Unit)
    End Function

    ' Those columns of a row, as numbers rounded to 4 places, joined with commas.
    Private Shared Function Values(ByVal Row As System.Data.DataRow, ByVal Columns As String) As String
        Dim Texts As New List(Of String)
        For Each Name As String In Columns.Split(","c)
            Texts.Add(Math.Round(Convert.ToDouble(Row(Name), System.Globalization.CultureInfo.InvariantCulture), 4).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Texts)
    End Function

    ' A column's values, in row order, joined with commas.
    Private Shared Function Joined(ByVal Table As System.Data.DataTable, ByVal Column As String) As String
        Dim Texts As New List(Of String)
        For Each Row As System.Data.DataRow In Table.Rows
            Texts.Add(Convert.ToString(Row(Column), System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Texts)
    End Function

    ' The line of an SRC report with that ReportID.
    Private Shared Function Line(ByVal Table As System.Data.DataTable, ByVal ReportID As Integer) As System.Data.DataRow
        Return Table.Select("ReportID=" & ReportID)(0)
    End Function

    ' ---- one test per report ----

    <Fact>
    Public Sub ElementalReportWithoutUnitsAddsTheUnitsUpByDay()
        Dim Table = Report("GetElementalReportWithoutUnits", 1, 8)
        Assert.Equal("Mon,Tue,Sun,Mon", Joined(Table, "DOW"))
        Assert.Equal("1,2,7,8", Joined(Table, "DOM"))
        Assert.Equal("40,22,40,0,0,0", Values(RowOf(Table, 1), "E1,LY1,MTD1,E2,LY2,MTD2"))
        Assert.Equal("65,15,110,3,1,3", Values(RowOf(Table, 2), "E1,LY1,MTD1,E2,LY2,MTD2"))
        Assert.Equal("0,6,3,13", Values(RowOf(Table, 8), "E1,E2,LY2,MTD2"))
        Assert.Equal("1.5", Values(Report("GetElementalReportWithoutUnits", 13, 13).Rows(0), "E2"))
    End Sub

    <Fact>
    Public Sub ElementalReportWithoutUnits60KeepsElementsUpTo60ForTheRegion()
        Dim Table = Report("GetElementalReportWithoutUnits60", 1, 2, "@REPORTTYPE=region", "@REPORTON=R1")
        Assert.Equal(2, Table.Rows.Count)
        Assert.Equal("30,13,30,7,7,7", Values(RowOf(Table, 1), "E1,LY1,MTD1,E17,LY17,MTD17"))
        Assert.Equal("35,10,70,3", Values(RowOf(Table, 2), "E1,LY1,MTD1,E2"))
        Assert.Equal("2.5,1.25", Values(RowOf(Report("GetElementalReportWithoutUnits60", 2, 2, "@REPORTTYPE=region", "@REPORTON=R2"), 2), "E27,LY27"))
        Assert.Equal(0, Report("GetElementalReportWithoutUnits60", 1, 2, "@REPORTTYPE=region", "@REPORTON=St John's").Rows.Count)
    End Sub

    <Fact>
    Public Sub ElementalReportWithoutUnitsXGivesTheAskedElementsWithDayInPeriod()
        Dim Table = Report("GetElementalReportWithoutUnitsX", 1, 8, "@REPORTELEMENTS=1, '2'")
        Assert.Equal({5, 8, 11, 14}, {Table.Columns.IndexOf("E1"), Table.Columns.IndexOf("E2"), Table.Columns.IndexOf("E0"), Table.Columns.Count})
        Assert.Equal("1,2,7,8", Joined(Table, "DIP"))
        Assert.Equal("65,15,110,3,1,3,0", Values(RowOf(Table, 2), "E1,LY1,MTD1,E2,LY2,MTD2,E0"))
        Assert.Equal("4,2,7", Values(RowOf(Table, 7), "E2,LY2,MTD2"))
    End Sub

    <Fact>
    Public Sub ElementalReportWithUnitsGivesARowPerUnitAndDay()
        Dim Table = Report("GetElementalReportWithUnits", 1, 2)
        Assert.Equal("U1,U2,U3,U1,U2,U3", Joined(Table, "UnitNum"))
        Assert.Equal("30,4,45,12,3,1,3", Values(RowOf(Table, 2, "U1"), "E1,LY1,MTD1,LYMTD1,E2,LY2,MTD2"))
        Assert.Equal("5,6,25,11", Values(RowOf(Table, 2, "U2"), "E1,LY1,MTD1,LYMTD1"))
        Assert.Equal(New Date(2027, 4, 30), RowOf(Table, 1, "U2")("Unit_Close_Date"))
        Assert.Equal(DBNull.Value, RowOf(Table, 1, "U1")("Unit_Close_Date"))
        Assert.Equal({GetType(Integer), GetType(Double)}, {Table.Columns("Rank").DataType, Table.Columns("E1").DataType})
        Assert.Equal("1.5", Values(RowOf(Report("GetElementalReportWithUnits", 13, 13), 13, "U1"), "E2"))
    End Sub

    <Fact>
    Public Sub ElementalReportWithUnits60KeepsElementsUpTo60ForTheUnit()
        Dim Table = Report("GetElementalReportWithUnits60", 1, 2, "@REPORTTYPE=unit", "@REPORTON=U1")
        Assert.Equal("U1,U1", Joined(Table, "UnitNum"))
        Assert.Equal("10,8,10,8,7,7,7", Values(RowOf(Table, 1), "E1,LY1,MTD1,LYMTD1,E17,LY17,MTD17"))
        Assert.Equal("30,45,12,3", Values(RowOf(Table, 2), "E1,MTD1,LYMTD1,E2"))
        Assert.Equal(GetType(Integer), Table.Columns("Rank").DataType)
        Assert.Equal("2.5,1.25", Values(RowOf(Report("GetElementalReportWithUnits60", 2, 2, "@REPORTTYPE=unit", "@REPORTON=U3"), 2), "E27,LY27"))
    End Sub

    <Fact>
    Public Sub ElementalReportWithUnitsXGivesTheAskedElementsPerUnit()
        Dim Table = Report("GetElementalReportWithUnitsX", 1, 2, "@REPORTELEMENTS='1';'2'", "@REPORTTYPE=district", "@REPORTON=D1")
        Assert.Equal("U1,U2,U1,U2", Joined(Table, "UnitNum"))
        Assert.Equal("Alpha Street,Alpha", CStr(RowOf(Table, 1, "U1")("UnitDescription")) & "," & CStr(RowOf(Table, 1, "U1")("Unit_ShortName")))
        Assert.Equal("30,4,45,12,3,1,3", Values(RowOf(Table, 2, "U1"), "E1,LY1,MTD1,LYMTD1,E2,LY2,MTD2"))
        Assert.Equal("5,6,25,11,0", Values(RowOf(Table, 2, "U2"), "E1,LY1,MTD1,LYMTD1,E2"))
    End Sub

    <Fact>
    Public Sub SalesProductivityLogGivesElementsUpTo27()
        Dim Table = Report("GetSalesProductivityLog", 1, 2, "@REPORTTYPE=unit", "@REPORTON=U3")
        Assert.Equal("10,9,10,0", Values(RowOf(Table, 1), "E1,LY1,MTD1,E27"))
        Assert.Equal("30,5,40,2.5,1.25,2.5", Values(RowOf(Table, 2), "E1,LY1,MTD1,E27,LY27,MTD27"))
        ' U1's element 61 is past the last column and left out.
        Assert.Equal("10,8,10,7,0", Values(RowOf(Report("GetSalesProductivityLog", 1, 1, "@REPORTTYPE=unit", "@REPORTON=U1"), 1), "E1,LY1,MTD1,E17,MTD7"))
    End Sub

    <Fact>
    Public Sub SRCPNLReportGivesDayWeekPeriodLastYearAndBudget()
        ' U1 on 3/2: Sales -100, Other -20, Cost 40; week from 3/1 adds Sales -50; period from 2/22
        ' adds Sales -200; last year's period 3/1 and 3/2/2026: Sales -10 and -80.5, Cost 25.
        Dim Table = Report("GetSRCPNLReport", 2, 2, "@REPORTTYPE=unit", "@REPORTON=U1")
        Assert.Equal("1,2,3,4,5", Joined(Table, "ReportID"))
        Assert.Equal("100,150,350,90.5,600,0.8333,0.9459", Values(Line(Table, 1), "DateTotal,WTD,PTD,LYPTD,Budget,DateTotalPerc,PTDPerc"))
        Assert.Equal("120,170,370,90.5,600", Values(Line(Table, 3), "DateTotal,WTD,PTD,LYPTD,Budget"))
        Assert.Equal("80,130,330,65.5,450,0.6667", Values(Line(Table, 5), "DateTotal,WTD,PTD,LYPTD,Budget,DateTotalPerc"))
    End Sub

    <Fact>
    Public Sub SRCPNLMiniReportGivesDayLastYearAndPeriods()
        Dim Table = Report("GetSRCPNLMiniReport", 2, 2, "@REPORTTYPE=unit", "@REPORTON=U1")
        Assert.Equal("100,80.5,350,90.5,0.9459,1", Values(Line(Table, 1), "DateTotal,LY,PTD,LYPTD,PTDPerc,LYPTDPerc"))
        Assert.Equal("120,80.5,370,90.5", Values(Line(Table, 3), "DateTotal,LY,PTD,LYPTD"))
        Assert.Equal("80,55.5,330,65.5,0.7238", Values(Line(Table, 5), "DateTotal,LY,PTD,LYPTD,LYPTDPerc"))
        Assert.Equal(New Date(2026, 3, 2), CDate(Line(Table, 1)("DateLY")))
    End Sub

    ' ---- the rules the reports rest on ----

    <Fact>
    Public Sub WeeksInTheMonthStartOnTheFirstReportedDaysWeekday()
        ' From Monday 3/1 a week ends on Sunday, so 3/8 is week 2; from Tuesday 3/2 it ends on Monday.
        Assert.Equal("1,1,1,2", Joined(Report("GetElementalReportWithoutUnits", 1, 8), "WIM"))
        Assert.Equal("1,1,1", Joined(Report("GetElementalReportWithoutUnitsX", 2, 8), "WIM"))
        ' From Sunday 3/7 a week ends on Saturday, so 3/14 is week 2.
        Assert.Equal("1,1,1,2", Joined(Report("GetElementalReportWithoutUnits", 7, 14), "WIM"))
    End Sub

    <Fact>
    Public Sub RankIsByTheDayAndRankWTDByTheMonthToDate()
        ' 3/1: U2 20 first; U3 and U1 tie on 10, U3 has more last year. 3/2: U1 and U3 tie on 30,
        ' U3 has more last year; month to date U1 45, U3 40, U2 25.
        Dim Table = Report("GetElementalReportWithUnits", 1, 2)
        Assert.Equal("3,1,2,2,3,1", Joined(Table, "Rank"))
        Assert.Equal("3,1,2,1,3,2", Joined(Table, "RankWTD"))
    End Sub

    <Fact>
    Public Sub UnitsAreComparableFromTheirCompDate()
        Assert.Equal("1,0,0,1,1,0", Joined(Report("GetElementalReportWithUnits", 1, 2), "Comparable"))
        Assert.Equal("1,0,0,1,1,0", Joined(Report("GetElementalReportWithUnitsX", 1, 2), "Comparable"))
    End Sub

    <Fact>
    Public Sub HVEFlagsDaysWithAValueOrALastYearValue()
        Dim Table = Report("GetElementalReportWithoutUnitsX", 1, 8, "@REPORTELEMENTS=2", "@CHECKELEMENTVALUE=2")
        Assert.Equal("0,1,1,1", Joined(Table, "HVE2"))
    End Sub

    <Fact>
    Public Sub ElementsOutsideTheReportsRangeAreLeftOut()
        ' Element 17 (and 61) would otherwise land in LY1, the column after the last element's.
        Dim Table = Report("GetElementalReportWithoutUnits", 1, 1)
        Assert.False(Table.Columns.Contains("E17"))
        Assert.Equal("40,22", Values(Table.Rows(0), "E1,LY1"))
        Table = Report("GetElementalReportWithUnits60", 1, 1, "@REPORTTYPE=unit", "@REPORTON=U1")
        Assert.False(Table.Columns.Contains("E61"))
        Assert.Equal("10,8,7", Values(Table.Rows(0), "E1,LY1,E17"))
    End Sub

    <Fact>
    Public Sub LYMTD1AddsElement1sLastYearFromTheFirstReportedDay()
        Assert.Equal("8,5,9,12,11,14", Joined(Report("GetElementalReportWithUnits", 1, 2), "LYMTD1"))
        Assert.Equal("4,6,5", Joined(Report("GetElementalReportWithUnits", 2, 2), "LYMTD1"))
    End Sub

    <Fact>
    Public Sub TheRankElementIsAddedWhenNotAsked()
        Dim Table = Report("GetElementalReportWithUnitsX", 2, 2, "@REPORTELEMENTS=2", "@RANKELEMENT='1'")
        Assert.True(Table.Columns.IndexOf("E2") < Table.Columns.IndexOf("E1"))
        Assert.Equal("30,4,45,4", Values(RowOf(Table, 2, "U1"), "E1,LY1,MTD1,LYMTD1"))
        Assert.Equal("2,3,1", Joined(Table, "Rank"))
    End Sub

    <Fact>
    Public Sub DistrictAndRegionNamesComeFromThePortalDatabase()
        Dim Table = Report("GetElementalReportWithUnitsX", 1, 1, "@PORTALDB=Portal")
        Assert.Equal("North Side,North Side,South Side", Joined(Table, "Unit_District"))
        Assert.Equal("Northern,Northern,Southern", Joined(Table, "Unit_Region"))
        Assert.Equal(",,", Joined(Report("GetElementalReportWithUnitsX", 1, 1), "Unit_District"))
    End Sub

    <Fact>
    Public Sub HiddenDetailLinesAreLeftOutOfTheMiniReport()
        ' Other (hidden) still counts in Total: 100 + 20.
        Dim Table = Report("GetSRCPNLMiniReport", 2, 2, "@REPORTTYPE=unit", "@REPORTON=U1")
        Assert.Equal("1,3,4,5", Joined(Table, "ReportID"))
        Assert.Equal("120", Values(Line(Table, 3), "DateTotal"))
    End Sub

End Class
