-- Sample rows for the README's start commands; runs after Warehouse.sql.

INSERT INTO dbo.Dim_Unit (Unit_Number, Unit_ShortName, unit_description, Unit_District, Unit_Region, Unit_National, unit_comp_date, unit_close_date) VALUES
    ('101', 'Elm St', 'Elm Street', 'D1', 'East', 'National', '1/4/2025', NULL),
    ('102', 'Oak Ave', 'Oak Avenue', 'D1', 'East', 'National', '6/1/2026', NULL),
    ('201', 'Pine Rd', 'Pine Road', 'D2', 'West', 'National', NULL, NULL),
    ('202', 'Lake Dr', 'Lake Drive', 'D2', 'West', 'National', '3/1/2024', '12/10/2026');
