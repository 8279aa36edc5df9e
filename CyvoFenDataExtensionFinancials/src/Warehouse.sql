-- The warehouse both extensions read (T-SQL). Run it on a new database before loading data.

CREATE TABLE dbo.Dim_Unit (
    Unit_Number varchar(10) NOT NULL PRIMARY KEY,
    Unit_ShortName varchar(30) NULL,
    unit_description varchar(100) NULL,
    Unit_District varchar(30) NULL,
    Unit_Region varchar(30) NULL,
    Unit_National varchar(30) NULL,
    unit_comp_date datetime NULL,
    unit_close_date datetime NULL
);

-- P&L report layouts: one row per report line. LayoutID is the report (@REPORTID); ReportID
-- numbers the line within it (lines show in ReportID order); DetailID is the GL line whose
-- amounts the line shows (0 for a line calculated from others). AddIDs and SubtractIDs list
-- the ReportIDs (CalcReportAmt = 1) or DetailIDs (CalcDetailAmt = 1) to add or subtract;
-- PercDivReportID is the line its percentages divide by (0 for none).
CREATE TABLE dbo.tblGLReportDetailLayout (
    LayoutID int NOT NULL,
    ReportID int NOT NULL,
    DetailID int NOT NULL DEFAULT 0,
    LineText varchar(60) NULL,
    ReverseSign bit NOT NULL DEFAULT 0,
    AddIDs varchar(100) NULL,
    SubtractIDs varchar(100) NULL,
    CalcReportAmt bit NOT NULL DEFAULT 0,
    CalcDetailAmt bit NOT NULL DEFAULT 0,
    PercDivReportID int NOT NULL DEFAULT 0,
    HideDetail bit NOT NULL DEFAULT 0,
    PRIMARY KEY (LayoutID, ReportID)
);

-- The same shape, for the Reports part's SRC reports.
CREATE TABLE dbo.tblGLReportDetailLayout1 (
    LayoutID int NOT NULL,
    ReportID int NOT NULL,
    DetailID int NOT NULL DEFAULT 0,
    LineText varchar(60) NULL,
    ReverseSign bit NOT NULL DEFAULT 0,
    AddIDs varchar(100) NULL,
    SubtractIDs varchar(100) NULL,
    CalcReportAmt bit NOT NULL DEFAULT 0,
    CalcDetailAmt bit NOT NULL DEFAULT 0,
    PercDivReportID int NOT NULL DEFAULT 0,
    HideDetail bit NOT NULL DEFAULT 0,
    PRIMARY KEY (LayoutID, ReportID)
);

-- GL actuals, one amount per unit, day and GL line.
CREATE TABLE dbo.tblGLDaily (
    Unit_Number varchar(10) NOT NULL,
    BusinessDate datetime NOT NULL,
    DetailID int NOT NULL,
    Amount float NOT NULL
);

-- Estimated amounts, by unit, day and GL line.
CREATE TABLE dbo.tblGLEstimate (
    Unit_Number varchar(10) NOT NULL,
    BusinessDate datetime NOT NULL,
    DetailID int NOT NULL,
    ExtAmt float NOT NULL
);

-- Budget, by unit, fiscal year and period, and GL line.
CREATE TABLE dbo.tblGLBudget (
    Unit_Number varchar(10) NOT NULL,
    FiscalYear int NOT NULL,
    FiscalPeriod int NOT NULL,
    DetailID int NOT NULL,
    Amount float NOT NULL
);

-- Fiscal calendar, one row per date, with the dates each report range starts from worked out
-- ahead. The LY columns are the same day last fiscal year, 1/1/1900 when there is none.
-- W1Start..W5End are the weeks of the date's period; WeekInPeriod is the date's week;
-- WeeksInPeriod and DaysInPeriod the period's length.
CREATE TABLE dbo.tblFiscalCalendar (
    CalendarDate datetime NOT NULL PRIMARY KEY,
    FiscalYear int NOT NULL,
    FiscalPeriod int NOT NULL,
    WeekInPeriod int NOT NULL,
    WeeksInPeriod int NOT NULL,
    DaysInPeriod int NOT NULL,
    FirstDayOfWeek datetime NOT NULL,
    FirstDayOfPeriod datetime NOT NULL,
    QuarterStart datetime NOT NULL,
    FirstDayThisYear datetime NOT NULL,
    DateToProcLY datetime NOT NULL,
    FirstDayOfWeekLY datetime NOT NULL,
    FirstDayOfPeriodLY datetime NOT NULL,
    QuarterStartLY datetime NOT NULL,
    FirstDayLastYear datetime NOT NULL,
    W1Start datetime NOT NULL,
    W1End datetime NOT NULL,
    W2Start datetime NOT NULL,
    W2End datetime NOT NULL,
    W3Start datetime NOT NULL,
    W3End datetime NOT NULL,
    W4Start datetime NOT NULL,
    W4End datetime NOT NULL,
    W5Start datetime NOT NULL,
    W5End datetime NOT NULL
);

-- Element values (sales, guests, labor ...) by unit, day and element: the day's value, the same
-- day last year and the period to date, with the day's name and its day in the fiscal period.
CREATE TABLE dbo.tblUnitElementDaily (
    Unit_Number varchar(10) NOT NULL,
    BusinessDate datetime NOT NULL,
    DOW varchar(10) NOT NULL,
    DayInPeriod int NOT NULL,
    ElementID int NOT NULL,
    CurrentAmt float NOT NULL,
    LYAmt float NOT NULL,
    ToDateAmt float NOT NULL,
    PRIMARY KEY (Unit_Number, BusinessDate, ElementID)
);

-- The portal, a database of its own: the names of the districts and regions Dim_Unit names.
CREATE TABLE Portal.dbo.tblDistrict (
    District varchar(30) NOT NULL PRIMARY KEY,
    DistrictName varchar(60) NOT NULL
);

CREATE TABLE Portal.dbo.tblRegion (
    Region varchar(30) NOT NULL PRIMARY KEY,
    RegionName varchar(60) NOT NULL
);
