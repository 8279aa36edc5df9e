-- Sample rows for the README's start commands; runs after Warehouse.sql.

INSERT INTO dbo.Dim_Unit (Unit_Number, Unit_ShortName, unit_description, Unit_District, Unit_Region, Unit_National, unit_comp_date, unit_close_date) VALUES
    ('101', 'Elm St', 'Elm Street', 'D1', 'East', 'National', '1/4/2025', NULL),
    ('102', 'Oak Ave', 'Oak Avenue', 'D1', 'East', 'National', '6/1/2026', NULL),
    ('201', 'Pine Rd', 'Pine Road', 'D2', 'West', 'National', NULL, NULL),
    ('202', 'Lake Dr', 'Lake Drive', 'D2', 'West', 'National', '3/1/2024', '12/10/2026');

-- Financials: a P&L layout (report 1), fiscal December 2026 (period 12, weeks starting on the
-- 1st, 8th, 15th, 22nd and 29th), actuals in this and last fiscal year, estimates and budget.
INSERT INTO dbo.tblGLReportDetailLayout (LayoutID, ReportID, DetailID, LineText, ReverseSign, AddIDs, SubtractIDs, CalcReportAmt, CalcDetailAmt, PercDivReportID, HideDetail) VALUES
    (1, 1, 4000, 'Food Sales', 1, '', '', 0, 0, 3, 0),
    (1, 2, 4100, 'Beverage Sales', 1, '', '', 0, 0, 3, 0),
    (1, 3, 0, 'Total Sales', 0, '1,2', '', 1, 0, 3, 0),
    (1, 4, 5000, 'Food Cost', 0, '', '', 0, 0, 3, 0),
    (1, 5, 6000, 'Labor', 0, '', '', 0, 0, 3, 0),
    (1, 6, 0, 'Profit', 0, '4000,4100', '5000,6000', 0, 1, 3, 0);

INSERT INTO dbo.tblFiscalCalendar (CalendarDate, FiscalYear, FiscalPeriod, WeekInPeriod, WeeksInPeriod, DaysInPeriod,
    FirstDayOfWeek, FirstDayOfPeriod, QuarterStart, FirstDayThisYear,
    DateToProcLY, FirstDayOfWeekLY, FirstDayOfPeriodLY, QuarterStartLY, FirstDayLastYear,
    W1Start, W1End, W2Start, W2End, W3Start, W3End, W4Start, W4End, W5Start, W5End)
SELECT d.CalendarDate, 2026, 12, d.WeekInPeriod, 5, 31,
    d.FirstDayOfWeek, '12/1/2026', '10/1/2026', '1/1/2026',
    d.DateToProcLY, d.FirstDayOfWeekLY, '12/1/2025', '10/1/2025', '1/1/2025',
    '12/1/2026', '12/7/2026', '12/8/2026', '12/14/2026', '12/15/2026', '12/21/2026', '12/22/2026', '12/28/2026', '12/29/2026', '12/31/2026'
FROM (SELECT CalendarDate = '12/1/2026', WeekInPeriod = 1, FirstDayOfWeek = '12/1/2026', DateToProcLY = '12/1/2025', FirstDayOfWeekLY = '12/1/2025'
    UNION ALL SELECT '12/2/2026', 1, '12/1/2026', '12/2/2025', '12/1/2025'
    UNION ALL SELECT '12/3/2026', 1, '12/1/2026', '12/3/2025', '12/1/2025'
    UNION ALL SELECT '12/4/2026', 1, '12/1/2026', '12/4/2025', '12/1/2025'
    UNION ALL SELECT '12/5/2026', 1, '12/1/2026', '12/5/2025', '12/1/2025'
    UNION ALL SELECT '12/6/2026', 1, '12/1/2026', '12/6/2025', '12/1/2025'
    UNION ALL SELECT '12/7/2026', 1, '12/1/2026', '12/7/2025', '12/1/2025'
    UNION ALL SELECT '12/8/2026', 2, '12/8/2026', '12/8/2025', '12/8/2025'
    UNION ALL SELECT '12/9/2026', 2, '12/8/2026', '12/9/2025', '12/8/2025'
    UNION ALL SELECT '12/10/2026', 2, '12/8/2026', '12/10/2025', '12/8/2025'
    UNION ALL SELECT '12/11/2026', 2, '12/8/2026', '12/11/2025', '12/8/2025'
    UNION ALL SELECT '12/12/2026', 2, '12/8/2026', '12/12/2025', '12/8/2025'
    UNION ALL SELECT '12/13/2026', 2, '12/8/2026', '12/13/2025', '12/8/2025'
    UNION ALL SELECT '12/14/2026', 2, '12/8/2026', '12/14/2025', '12/8/2025'
    UNION ALL SELECT '12/15/2026', 3, '12/15/2026', '12/15/2025', '12/15/2025'
    UNION ALL SELECT '12/16/2026', 3, '12/15/2026', '12/16/2025', '12/15/2025'
    UNION ALL SELECT '12/17/2026', 3, '12/15/2026', '12/17/2025', '12/15/2025'
    UNION ALL SELECT '12/18/2026', 3, '12/15/2026', '12/18/2025', '12/15/2025'
    UNION ALL SELECT '12/19/2026', 3, '12/15/2026', '12/19/2025', '12/15/2025'
    UNION ALL SELECT '12/20/2026', 3, '12/15/2026', '12/20/2025', '12/15/2025'
    UNION ALL SELECT '12/21/2026', 3, '12/15/2026', '12/21/2025', '12/15/2025'
    UNION ALL SELECT '12/22/2026', 4, '12/22/2026', '12/22/2025', '12/22/2025'
    UNION ALL SELECT '12/23/2026', 4, '12/22/2026', '12/23/2025', '12/22/2025'
    UNION ALL SELECT '12/24/2026', 4, '12/22/2026', '12/24/2025', '12/22/2025'
    UNION ALL SELECT '12/25/2026', 4, '12/22/2026', '12/25/2025', '12/22/2025'
    UNION ALL SELECT '12/26/2026', 4, '12/22/2026', '12/26/2025', '12/22/2025'
    UNION ALL SELECT '12/27/2026', 4, '12/22/2026', '12/27/2025', '12/22/2025'
    UNION ALL SELECT '12/28/2026', 4, '12/22/2026', '12/28/2025', '12/22/2025'
    UNION ALL SELECT '12/29/2026', 5, '12/29/2026', '12/29/2025', '12/29/2025'
    UNION ALL SELECT '12/30/2026', 5, '12/29/2026', '12/30/2025', '12/29/2025'
    UNION ALL SELECT '12/31/2026', 5, '12/29/2026', '12/31/2025', '12/29/2025') as d;

INSERT INTO dbo.tblGLDaily (Unit_Number, BusinessDate, DetailID, Amount) VALUES
    ('101', '12/2/2026', 4000, -1000.5), ('101', '12/2/2026', 4100, -200), ('101', '12/2/2026', 5000, 300.25), ('101', '12/2/2026', 6000, 250),
    ('101', '12/16/2026', 4000, -500), ('101', '12/16/2026', 4100, -100), ('101', '12/16/2026', 5000, 150), ('101', '12/16/2026', 6000, 125),
    ('102', '12/16/2026', 4000, -800), ('102', '12/16/2026', 5000, 240), ('102', '12/16/2026', 6000, 200),
    ('201', '12/9/2026', 4000, -1200), ('201', '12/9/2026', 4100, -300), ('201', '12/9/2026', 5000, 360), ('201', '12/9/2026', 6000, 330),
    ('202', '12/17/2026', 4000, -600), ('202', '12/17/2026', 5000, 180), ('202', '12/17/2026', 6000, 150),
    ('201', '11/5/2026', 4000, -700), ('101', '3/10/2026', 4000, -900), ('101', '3/10/2026', 5000, 270),
    ('101', '12/3/2025', 4000, -900), ('101', '12/3/2025', 5000, 280), ('101', '12/16/2025', 4000, -400), ('101', '12/16/2025', 5000, 120),
    ('201', '12/10/2025', 4000, -1100), ('201', '12/10/2025', 5000, 330), ('101', '4/1/2025', 4000, -800);

INSERT INTO dbo.tblGLEstimate (Unit_Number, BusinessDate, DetailID, ExtAmt) VALUES
    ('101', '12/18/2026', 4000, -300.25), ('101', '12/18/2026', 5000, 90), ('201', '12/18/2026', 4000, -250),
    ('101', '12/22/2026', 4000, -400), ('201', '12/29/2026', 4000, -350);

INSERT INTO dbo.tblGLBudget (Unit_Number, FiscalYear, FiscalPeriod, DetailID, Amount) VALUES
    ('101', 2026, 12, 4000, -3100), ('101', 2026, 12, 5000, 930), ('101', 2026, 12, 6000, 775),
    ('102', 2026, 12, 4000, -2480), ('102', 2026, 12, 5000, 744),
    ('201', 2026, 12, 4000, -3720), ('201', 2026, 12, 5000, 1116), ('201', 2026, 12, 6000, 930),
    ('202', 2026, 12, 4000, -1860), ('202', 2026, 12, 5000, 558);

-- Reports: elements 1 to 27 each day from 12/1/2026 to 12/14/2026 for every unit open that day
-- (202 closes on 12/10/2026). With f the unit number mod 7 and d the day in the period, a day's
-- value is ElementID * f + d, last year's ElementID * f + 7, and the period to date adds the days.
INSERT INTO dbo.tblUnitElementDaily (Unit_Number, BusinessDate, DOW, DayInPeriod, ElementID, CurrentAmt, LYAmt, ToDateAmt)
SELECT u.Unit_Number, d.BusinessDate, d.DOW, d.DayInPeriod, t.n * 10 + o.n,
    (t.n * 10 + o.n) * (CAST(u.Unit_Number AS int) % 7) + d.DayInPeriod,
    (t.n * 10 + o.n) * (CAST(u.Unit_Number AS int) % 7) + 7,
    d.DayInPeriod * (t.n * 10 + o.n) * (CAST(u.Unit_Number AS int) % 7) + d.DayInPeriod * (d.DayInPeriod + 1) / 2
FROM (SELECT BusinessDate = '12/1/2026', DOW = 'Tue', DayInPeriod = 1
    UNION ALL SELECT '12/2/2026', 'Wed', 2 UNION ALL SELECT '12/3/2026', 'Thu', 3 UNION ALL SELECT '12/4/2026', 'Fri', 4
    UNION ALL SELECT '12/5/2026', 'Sat', 5 UNION ALL SELECT '12/6/2026', 'Sun', 6 UNION ALL SELECT '12/7/2026', 'Mon', 7
    UNION ALL SELECT '12/8/2026', 'Tue', 8 UNION ALL SELECT '12/9/2026', 'Wed', 9 UNION ALL SELECT '12/10/2026', 'Thu', 10
    UNION ALL SELECT '12/11/2026', 'Fri', 11 UNION ALL SELECT '12/12/2026', 'Sat', 12 UNION ALL SELECT '12/13/2026', 'Sun', 13
    UNION ALL SELECT '12/14/2026', 'Mon', 14) as d
CROSS JOIN (SELECT n = 0 UNION ALL SELECT 1 UNION ALL SELECT 2) as t
CROSS JOIN (SELECT n = 0 UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4
    UNION ALL SELECT 5 UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9) as o
CROSS JOIN dbo.Dim_Unit as u
WHERE t.n * 10 + o.n BETWEEN 1 AND 27 AND (u.unit_close_date IS NULL OR d.BusinessDate <= u.unit_close_date);

-- The portal database's names for the districts and regions.
INSERT INTO Portal.dbo.tblDistrict (District, DistrictName) VALUES ('D1', 'Downtown'), ('D2', 'Lakeside');
INSERT INTO Portal.dbo.tblRegion (Region, RegionName) VALUES ('East', 'Eastern Region'), ('West', 'Western Region');

-- The SRC layout (report 1): Beverage Sales is a hidden detail line, which the mini report leaves out.
INSERT INTO dbo.tblGLReportDetailLayout1 (LayoutID, ReportID, DetailID, LineText, ReverseSign, AddIDs, SubtractIDs, CalcReportAmt, CalcDetailAmt, PercDivReportID, HideDetail) VALUES
    (1, 1, 4000, 'Food Sales', 1, '', '', 0, 0, 3, 0),
    (1, 2, 4100, 'Beverage Sales', 1, '', '', 0, 0, 3, 1),
    (1, 3, 0, 'Total Sales', 0, '1,2', '', 1, 0, 3, 0),
    (1, 4, 5000, 'Food Cost', 0, '', '', 0, 0, 3, 0),
    (1, 5, 6000, 'Labor', 0, '', '', 0, 0, 3, 0),
    (1, 6, 0, 'Profit', 0, '3', '4,5', 1, 0, 3, 0);
