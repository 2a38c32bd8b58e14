-- The scheduler (WcfSchedulerManager): users, grid modes, resources, activities, forecasts, allocations,
-- and the procedures the service calls.
-- A time id is a day written as the integer yyyyMMdd; start/end time ids given to the procedures are days,
-- both included. An activity's SORT is its path in the tree ('100', '100.10', …): the rows under an activity
-- are those whose SORT starts with its SORT and a dot. A list of activities comes as '''a''|''b''' (the text 'a'|'b').
-- filterWC is a comma list of work centre ids, filterPG a comma list of program ids ('' = no filter).

CREATE TABLE ANA_USERS (
    ID int NOT NULL PRIMARY KEY,
    USERNAME nvarchar(100) NULL,
    CURRENT_ID_TECHAREA int NULL
)
GO

-- Grid modes: the cells of a grid are days (D), weeks from Monday (W), months (M), quarters (Q) or years (Y);
-- a cell is named by the time id of its first day. The JS functions take a cell id (text): the header label,
-- the id of the next cell, the label in the property panel.
CREATE TABLE CFG_SCHEDMODES (
    CODICE nvarchar(10) NOT NULL PRIMARY KEY,
    DESCRIPTION nvarchar(100) NULL,
    JS_HEADERROW nvarchar(max) NULL,
    JS_GRIDROW nvarchar(max) NULL,
    JS_PROPPANELCELL nvarchar(max) NULL
)
GO

-- Effort in FROM_MODE times JS_MULTIPLIER is the effort in TO_MODE (5 working days a week, 21 a month).
CREATE TABLE CFG_SCHEDMODES_CONVERT (
    FROM_MODE nvarchar(10) NOT NULL,
    TO_MODE nvarchar(10) NOT NULL,
    JS_MULTIPLIER nvarchar(50) NOT NULL,
    PRIMARY KEY (FROM_MODE, TO_MODE)
)
GO

-- The activity tree: main program > program > plan > summary > task.
CREATE TABLE ANA_ACTIVITIES (
    SORT nvarchar(100) NOT NULL PRIMARY KEY,
    PARENT_SORT nvarchar(100) NULL,
    CODE nvarchar(50) NULL,
    DESCRIPTION nvarchar(255) NULL,
    ID_TECHAREA int NOT NULL,
    ID_PROGRAM nvarchar(50) NULL,
    START_DATE int NOT NULL,
    END_DATE int NOT NULL
)
GO

-- A resource allocated on an activity from START_DATE to END_DATE (a card of the grid) ...
CREATE TABLE TRN_SCHEDULE (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UNIQUE_CODE nvarchar(100) NULL,
    SORT nvarchar(100) NOT NULL,
    ID_RESOURCE int NOT NULL,
    ID_TECHAREA int NOT NULL,
    ID_MAINPROGRAM nvarchar(50) NULL,
    ID_PROGRAM nvarchar(50) NULL,
    ID_PLAN nvarchar(50) NULL,
    ID_SUMMARY nvarchar(50) NULL,
    ID_TASK nvarchar(50) NULL,
    ID_WORKCENTRE int NOT NULL DEFAULT 0,
    ID_BUDGETACT int NOT NULL DEFAULT 0,
    PURCHASE_ORDER nvarchar(50) NULL,
    PO_LINE int NOT NULL DEFAULT 0,
    SUPPLIER nvarchar(255) NULL,
    ID_TECHNOLOGY int NOT NULL DEFAULT 0,
    ID_SKILL int NOT NULL DEFAULT 0,
    ID_SKILL_LEVEL int NOT NULL DEFAULT 0,
    START_DATE int NOT NULL,
    END_DATE int NOT NULL,
    SCHED_MODE nvarchar(10) NULL,
    EFFORT_MODE nvarchar(10) NULL,
    AVAILABLE_DAYS nvarchar(50) NULL,
    AVAILABLE_HOURS nvarchar(50) NULL,
    MOD_USER int NULL,
    MOD_DATE datetime NULL
)
GO

-- The activities of a tech area whose years meet START..END; with RES_ID > 0 only those where the resource
-- is allocated (on them or below).
CREATE PROCEDURE GetProgramTree
    @RES_ID int, @TECHAREA_ID int, @START int, @END int
AS
BEGIN
    SELECT A.SORT, A.PARENT_SORT, A.CODE, A.DESCRIPTION, A.ID_PROGRAM, A.START_DATE, A.END_DATE
    FROM ANA_ACTIVITIES A
    WHERE A.ID_TECHAREA = @TECHAREA_ID AND A.START_DATE / 10000 <= @END AND A.END_DATE / 10000 >= @START
      AND (@RES_ID <= 0 OR EXISTS (SELECT 1 FROM TRN_SCHEDULE S
                                   WHERE S.ID_RESOURCE = @RES_ID AND (S.SORT = A.SORT OR S.SORT LIKE A.SORT + '.%')))
    ORDER BY A.SORT
END
GO

-- Configuration rows.
INSERT INTO CFG_SCHEDMODES (CODICE, DESCRIPTION, JS_HEADERROW, JS_GRIDROW, JS_PROPPANELCELL) VALUES
('D', 'Days',
 'function (id) { return id.substr(6, 2) + ''/'' + id.substr(4, 2); }',
 'function (id) { var d = new Date(+id.substr(0, 4), +id.substr(4, 2) - 1, +id.substr(6, 2) + 1); return '''' + (d.getFullYear() * 10000 + (d.getMonth() + 1) * 100 + d.getDate()); }',
 'function (id) { return id.substr(6, 2) + ''/'' + id.substr(4, 2) + ''/'' + id.substr(0, 4); }'),
('W', 'Weeks',
 'function (id) { return id.substr(6, 2) + ''/'' + id.substr(4, 2); }',
 'function (id) { var d = new Date(+id.substr(0, 4), +id.substr(4, 2) - 1, +id.substr(6, 2) + 7); return '''' + (d.getFullYear() * 10000 + (d.getMonth() + 1) * 100 + d.getDate()); }',
 'function (id) { return ''W '' + id.substr(6, 2) + ''/'' + id.substr(4, 2) + ''/'' + id.substr(0, 4); }'),
('M', 'Months',
 'function (id) { return id.substr(4, 2) + ''/'' + id.substr(0, 4); }',
 'function (id) { var y = +id.substr(0, 4), m = +id.substr(4, 2); return '''' + ((m == 12 ? y + 1 : y) * 10000 + (m % 12 + 1) * 100 + 1); }',
 'function (id) { return id.substr(4, 2) + ''/'' + id.substr(0, 4); }'),
('Q', 'Quarters',
 'function (id) { return ''Q'' + ((+id.substr(4, 2) + 2) / 3) + '' '' + id.substr(0, 4); }',
 'function (id) { var y = +id.substr(0, 4), m = +id.substr(4, 2); return '''' + ((m == 10 ? y + 1 : y) * 10000 + ((m + 2) % 12 + 1) * 100 + 1); }',
 'function (id) { return ''Q'' + ((+id.substr(4, 2) + 2) / 3) + '' '' + id.substr(0, 4); }'),
('Y', 'Years',
 'function (id) { return id.substr(0, 4); }',
 'function (id) { return '''' + ((+id.substr(0, 4) + 1) * 10000 + 101); }',
 'function (id) { return id.substr(0, 4); }')
GO

INSERT INTO CFG_SCHEDMODES_CONVERT (FROM_MODE, TO_MODE, JS_MULTIPLIER) VALUES
('D', 'W', '5'), ('D', 'M', '21'), ('D', 'Q', '63'), ('D', 'Y', '252'),
('W', 'D', '1/5'), ('W', 'M', '21/5'), ('W', 'Q', '63/5'), ('W', 'Y', '252/5'),
('M', 'D', '1/21'), ('M', 'W', '5/21'), ('M', 'Q', '3'), ('M', 'Y', '12'),
('Q', 'D', '1/63'), ('Q', 'W', '5/63'), ('Q', 'M', '1/3'), ('Q', 'Y', '4'),
('Y', 'D', '1/252'), ('Y', 'W', '5/252'), ('Y', 'M', '1/12'), ('Y', 'Q', '1/4')
GO

-- Demo rows: the scheduler users (1 = admin), tech area 1 with one program tree, resources, forecasts
-- and allocations in January 2024.
INSERT INTO ANA_USERS (ID, USERNAME, CURRENT_ID_TECHAREA) VALUES (1, 'admin', 1), (2, 'planner', 1), (3, 'viewer', 1)
GO

INSERT INTO ANA_ACTIVITIES (SORT, PARENT_SORT, CODE, DESCRIPTION, ID_TECHAREA, ID_PROGRAM, START_DATE, END_DATE) VALUES
('100', NULL, 'MP1', 'Main program', 1, 'PRG1', 20240101, 20241231),
('100.10', '100', 'PR1', 'Program', 1, 'PRG1', 20240101, 20241231),
('100.10.10', '100.10', 'PL1', 'Plan', 1, 'PRG1', 20240101, 20241231),
('100.10.10.10', '100.10.10', 'SU1', 'Summary', 1, 'PRG1', 20240101, 20241231),
('100.10.10.10.10', '100.10.10.10', 'T1', 'Task design', 1, 'PRG1', 20240101, 20240630),
('100.10.10.10.20', '100.10.10.10', 'T2', 'Task assembly', 1, 'PRG1', 20240701, 20241231),
('200', NULL, 'MP2', 'Other main program', 2, 'PRG2', 20250101, 20251231)
GO
