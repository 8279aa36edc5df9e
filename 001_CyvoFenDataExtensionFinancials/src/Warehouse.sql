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
