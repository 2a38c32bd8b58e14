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

CREATE TABLE ANA_WORKCENTRES (
    ID int NOT NULL PRIMARY KEY,
    CODE nvarchar(50) NOT NULL,
    DESCRIPTION nvarchar(255) NULL
)
GO

CREATE TABLE ANA_SKILL (
    ID int NOT NULL PRIMARY KEY,
    DESCRIPTION nvarchar(255) NULL
)
GO

CREATE TABLE ANA_SKILL_LEVEL (
    ID int NOT NULL PRIMARY KEY,
    DESCRIPTION nvarchar(255) NULL
)
GO

CREATE TABLE ANA_TECHNOLOGY (
    ID int NOT NULL PRIMARY KEY,
    DESCRIPTION nvarchar(255) NULL
)
GO

-- ISEXTERNAL: 0 internal, 1 external, 2 purchase order.
CREATE TABLE ANA_RESOURCES (
    ID int NOT NULL PRIMARY KEY,
    RES_ID nvarchar(50) NULL,
    RES_REG nvarchar(50) NULL,
    RESOURCENAME nvarchar(255) NOT NULL,
    ISEXTERNAL int NOT NULL DEFAULT 0,
    ID_USER int NULL,
    ID_ROLE int NULL,
    ID_BUDGETACT int NULL,
    PO nvarchar(50) NULL,
    SUPPLIER nvarchar(255) NULL,
    SKILL int NULL,
    SKILL_LEVEL int NULL,
    TECHNOLOGY int NULL,
    EMPLOYMENT_DATE datetime NULL,
    DISMISSAL_DATE datetime NULL,
    MOD_DATE datetime NULL,
    MOD_USER nvarchar(50) NULL,
    DELETED bit NOT NULL DEFAULT 0
)
GO

-- The resources as the resource card reads them (SchedulerCore Resources.GetResourceByID).
CREATE VIEW vCOMM_ANADIPENDENTI AS
SELECT ID AS CODICE, RESOURCENAME AS DESCDIP, DELETED AS ELIMINATO, ID_ROLE, ISNULL(ID_USER, 0) AS UTENTE_ASSOC
FROM ANA_RESOURCES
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

-- Hours an activity asks for, per day, work centre and skill.
CREATE TABLE TRN_FORECAST (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SORT nvarchar(100) NOT NULL,
    TIME_ID int NOT NULL,
    ID_WORKCENTRE int NOT NULL DEFAULT 0,
    ID_SKILL int NOT NULL DEFAULT 0,
    ID_SKILL_LEVEL int NOT NULL DEFAULT 0,
    ID_TECHNOLOGY int NOT NULL DEFAULT 0,
    HOUR decimal(9,2) NOT NULL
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

-- ... and its hours per day.
CREATE TABLE TRN_SCHEDULE_HOURS (
    ID_SCHEDULE int NOT NULL,
    TIME_ID int NOT NULL,
    HOUR decimal(9,2) NOT NULL,
    PRIMARY KEY (ID_SCHEDULE, TIME_ID)
)
GO

-- A user's grid filters in a tech area: one row per filtered work centre or program.
CREATE TABLE CFG_USER_FILTERS (
    ID_USER int NOT NULL,
    ID_TECHAREA int NOT NULL,
    ID_WORKCENTRE int NULL,
    ID_PROGRAM nvarchar(50) NULL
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

-- The listed activities of a tech area that meet the period.
CREATE PROCEDURE GetActivities
    @sort nvarchar(max), @starttimeid int, @endtimeid int, @idTechArea int
AS
BEGIN
    SELECT A.SORT, A.PARENT_SORT, A.CODE, A.DESCRIPTION, A.START_DATE, A.END_DATE
    FROM ANA_ACTIVITIES A
    WHERE CHARINDEX('''' + A.SORT + '''', @sort) > 0 AND A.ID_TECHAREA = @idTechArea
      AND A.START_DATE <= @endtimeid AND A.END_DATE >= @starttimeid
    ORDER BY A.SORT
END
GO

-- Per listed activity and grid cell (of mode @Ragr): hours allocated (TOT_ORE) and asked for (TOT_FORECAST)
-- on the activity and below.
CREATE PROCEDURE GetActivitieOccupation
    @sort nvarchar(max), @starttimeid int, @endtimeid int, @idtechArea int, @iduser int, @Ragr nvarchar(10),
    @filterWC nvarchar(max), @filterPG nvarchar(max)
AS
BEGIN
    SELECT C.SORT, C.COL, CAST(SUM(C.ORE) AS float) AS TOT_ORE, CAST(SUM(C.FORECAST) AS float) AS TOT_FORECAST
    FROM (
        SELECT X.SORT, X.ORE, X.FORECAST,
            CASE @Ragr
                WHEN 'W' THEN CONVERT(int, CONVERT(varchar(8), DATEADD(day,
                    -(DATEDIFF(day, '19000101', CONVERT(datetime, CAST(X.TIME_ID AS varchar(8)), 112)) % 7),
                    CONVERT(datetime, CAST(X.TIME_ID AS varchar(8)), 112)), 112))
                WHEN 'M' THEN X.TIME_ID / 100 * 100 + 1
                WHEN 'Q' THEN X.TIME_ID / 10000 * 10000 + ((X.TIME_ID / 100 % 100 - 1) / 3 * 3 + 1) * 100 + 1
                WHEN 'Y' THEN X.TIME_ID / 10000 * 10000 + 101
                ELSE X.TIME_ID
            END AS COL
        FROM (
            SELECT A.SORT, H.TIME_ID, H.HOUR AS ORE, 0 AS FORECAST
            FROM ANA_ACTIVITIES A
            INNER JOIN TRN_SCHEDULE S ON S.SORT = A.SORT OR S.SORT LIKE A.SORT + '.%'
            INNER JOIN TRN_SCHEDULE_HOURS H ON H.ID_SCHEDULE = S.ID
            WHERE CHARINDEX('''' + A.SORT + '''', @sort) > 0 AND A.ID_TECHAREA = @idtechArea
              AND H.TIME_ID BETWEEN @starttimeid AND @endtimeid
              AND (@filterWC = '' OR CHARINDEX(',' + CAST(S.ID_WORKCENTRE AS varchar(10)) + ',', ',' + @filterWC + ',') > 0)
              AND (@filterPG = '' OR CHARINDEX(',' + A.ID_PROGRAM + ',', ',' + @filterPG + ',') > 0)
            UNION ALL
            SELECT A.SORT, F.TIME_ID, 0, F.HOUR
            FROM ANA_ACTIVITIES A
            INNER JOIN TRN_FORECAST F ON F.SORT = A.SORT OR F.SORT LIKE A.SORT + '.%'
            WHERE CHARINDEX('''' + A.SORT + '''', @sort) > 0 AND A.ID_TECHAREA = @idtechArea
              AND F.TIME_ID BETWEEN @starttimeid AND @endtimeid
              AND (@filterWC = '' OR CHARINDEX(',' + CAST(F.ID_WORKCENTRE AS varchar(10)) + ',', ',' + @filterWC + ',') > 0)
              AND (@filterPG = '' OR CHARINDEX(',' + A.ID_PROGRAM + ',', ',' + @filterPG + ',') > 0)
        ) X
    ) C
    GROUP BY C.SORT, C.COL
    ORDER BY C.SORT, C.COL
END
GO

-- The allocations (cards) on the listed activities of a tech area that meet the period.
CREATE PROCEDURE GetResources
    @sort nvarchar(max), @starttimeid int, @endtimeid int, @idTechArea int
AS
BEGIN
    SELECT S.SORT, S.UNIQUE_CODE, S.ID_RESOURCE, R.RESOURCENAME, R.ISEXTERNAL, CAST(S.ID AS varchar(10)) AS ID_FIRST_DRAW,
        ISNULL(S.PURCHASE_ORDER, '') AS PURCHASE_ORDER, S.PO_LINE, ISNULL(S.SUPPLIER, '') AS SUPPLIER,
        S.ID_TECHAREA, S.ID_BUDGETACT, S.ID_WORKCENTRE, S.START_DATE AS DATA_INIZIO, S.END_DATE AS DATA_FINE
    FROM TRN_SCHEDULE S
    INNER JOIN ANA_RESOURCES R ON R.ID = S.ID_RESOURCE
    WHERE CHARINDEX('''' + S.SORT + '''', @sort) > 0 AND S.ID_TECHAREA = @idTechArea
      AND S.START_DATE <= @endtimeid AND S.END_DATE >= @starttimeid
    ORDER BY S.SORT, R.RESOURCENAME, S.ID
END
GO

-- Hours allocated per resource and day (OCCUPATION); the caller sums them into the cells of @Ragr.
CREATE PROCEDURE GetResourcesOccupation
    @starttimeid int, @endtimeid int, @Ragr nvarchar(10)
AS
BEGIN
    SELECT S.ID_RESOURCE, H.TIME_ID AS COL, CAST(SUM(H.HOUR) AS float) AS OCCUPATION
    FROM TRN_SCHEDULE S
    INNER JOIN TRN_SCHEDULE_HOURS H ON H.ID_SCHEDULE = S.ID
    WHERE H.TIME_ID BETWEEN @starttimeid AND @endtimeid
    GROUP BY S.ID_RESOURCE, H.TIME_ID
    ORDER BY S.ID_RESOURCE, H.TIME_ID
END
GO

-- A user's filters in a tech area: work centres, programs, the activities they leave, and the resources
-- allocated on those activities in those work centres (one row 0 when the user has no filters).
CREATE PROCEDURE GetUserFilters
    @idUser int, @idTecharea int
AS
BEGIN
    SELECT ID_WORKCENTRE FROM CFG_USER_FILTERS
    WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea AND ID_WORKCENTRE IS NOT NULL

    SELECT ID_PROGRAM FROM CFG_USER_FILTERS
    WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea AND ID_PROGRAM IS NOT NULL

    SELECT A.SORT FROM ANA_ACTIVITIES A
    WHERE A.ID_TECHAREA = @idTecharea
      AND (NOT EXISTS (SELECT 1 FROM CFG_USER_FILTERS WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea AND ID_PROGRAM IS NOT NULL)
           OR A.ID_PROGRAM IN (SELECT ID_PROGRAM FROM CFG_USER_FILTERS WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea))
    ORDER BY A.SORT

    IF NOT EXISTS (SELECT 1 FROM CFG_USER_FILTERS WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea)
        SELECT 0 AS ID_RESOURCE
    ELSE
        SELECT DISTINCT S.ID_RESOURCE
        FROM TRN_SCHEDULE S
        INNER JOIN ANA_ACTIVITIES A ON A.SORT = S.SORT
        WHERE A.ID_TECHAREA = @idTecharea
          AND (NOT EXISTS (SELECT 1 FROM CFG_USER_FILTERS WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea AND ID_PROGRAM IS NOT NULL)
               OR A.ID_PROGRAM IN (SELECT ID_PROGRAM FROM CFG_USER_FILTERS WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea))
          AND (NOT EXISTS (SELECT 1 FROM CFG_USER_FILTERS WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea AND ID_WORKCENTRE IS NOT NULL)
               OR S.ID_WORKCENTRE IN (SELECT ID_WORKCENTRE FROM CFG_USER_FILTERS WHERE ID_USER = @idUser AND ID_TECHAREA = @idTecharea))
END
GO

-- Hours of one resource on the activity and below, per day, work centre and skill.
CREATE PROCEDURE GetResourcePropPnlEffort
    @starttimeid int, @endtimeid int, @IdResource int, @Sort nvarchar(100), @IdTecharea int, @Ragr nvarchar(10),
    @user int, @filterWC nvarchar(max), @filterPG nvarchar(max)
AS
BEGIN
    SELECT H.TIME_ID AS COL, S.ID_WORKCENTRE, S.ID_SKILL AS SKILL, S.ID_SKILL_LEVEL AS SKILL_LEVEL, S.ID_TECHNOLOGY AS TECHNOLOGY,
        CAST(SUM(H.HOUR) AS decimal(9,2)) AS HOUR
    FROM TRN_SCHEDULE S
    INNER JOIN TRN_SCHEDULE_HOURS H ON H.ID_SCHEDULE = S.ID
    INNER JOIN ANA_ACTIVITIES A ON A.SORT = S.SORT
    WHERE S.ID_RESOURCE = @IdResource AND (S.SORT = @Sort OR S.SORT LIKE @Sort + '.%') AND S.ID_TECHAREA = @IdTecharea
      AND H.TIME_ID BETWEEN @starttimeid AND @endtimeid
      AND (@filterWC = '' OR CHARINDEX(',' + CAST(S.ID_WORKCENTRE AS varchar(10)) + ',', ',' + @filterWC + ',') > 0)
      AND (@filterPG = '' OR CHARINDEX(',' + A.ID_PROGRAM + ',', ',' + @filterPG + ',') > 0)
    GROUP BY H.TIME_ID, S.ID_WORKCENTRE, S.ID_SKILL, S.ID_SKILL_LEVEL, S.ID_TECHNOLOGY
    ORDER BY H.TIME_ID
END
GO

-- Per work centre, skill, level, technology and day of the activity and below: hours asked for, allocated, left.
CREATE PROCEDURE GetWorkLoadActivityProperties
    @Sort nvarchar(100), @starttimeid int, @endtimeid int, @IdTechArea int, @Ragr nvarchar(10), @user int,
    @filterWC nvarchar(max), @filterPG nvarchar(max)
AS
BEGIN
    SELECT X.ID_WORKCENTRE, W.CODE, W.DESCRIPTION, X.ID_SKILL, SK.DESCRIPTION AS SKILL_DESCRIPTION,
        X.ID_SKILL_LEVEL, SL.DESCRIPTION AS SKILL_LEVEL_DESCRIPTION, X.ID_TECHNOLOGY, T.DESCRIPTION AS TECHNOLOGY_DESCRIPTION,
        X.TIME_ID AS COL,
        CAST(SUM(X.REQUEST) AS decimal(9,2)) AS REQUEST_FORECAST,
        CAST(SUM(X.ALLOCATED) AS decimal(9,2)) AS ALLOCATED_FORECAST,
        CAST(SUM(X.REQUEST) - SUM(X.ALLOCATED) AS decimal(9,2)) AS REMAINING_FORECAST
    FROM (
        SELECT F.ID_WORKCENTRE, F.ID_SKILL, F.ID_SKILL_LEVEL, F.ID_TECHNOLOGY, F.TIME_ID, F.HOUR AS REQUEST, 0 AS ALLOCATED
        FROM TRN_FORECAST F
        INNER JOIN ANA_ACTIVITIES A ON A.SORT = F.SORT
        WHERE (F.SORT = @Sort OR F.SORT LIKE @Sort + '.%') AND A.ID_TECHAREA = @IdTechArea
          AND F.TIME_ID BETWEEN @starttimeid AND @endtimeid
          AND (@filterWC = '' OR CHARINDEX(',' + CAST(F.ID_WORKCENTRE AS varchar(10)) + ',', ',' + @filterWC + ',') > 0)
          AND (@filterPG = '' OR CHARINDEX(',' + A.ID_PROGRAM + ',', ',' + @filterPG + ',') > 0)
        UNION ALL
        SELECT S.ID_WORKCENTRE, S.ID_SKILL, S.ID_SKILL_LEVEL, S.ID_TECHNOLOGY, H.TIME_ID, 0, H.HOUR
        FROM TRN_SCHEDULE S
        INNER JOIN TRN_SCHEDULE_HOURS H ON H.ID_SCHEDULE = S.ID
        INNER JOIN ANA_ACTIVITIES A ON A.SORT = S.SORT
        WHERE (S.SORT = @Sort OR S.SORT LIKE @Sort + '.%') AND A.ID_TECHAREA = @IdTechArea
          AND H.TIME_ID BETWEEN @starttimeid AND @endtimeid
          AND (@filterWC = '' OR CHARINDEX(',' + CAST(S.ID_WORKCENTRE AS varchar(10)) + ',', ',' + @filterWC + ',') > 0)
          AND (@filterPG = '' OR CHARINDEX(',' + A.ID_PROGRAM + ',', ',' + @filterPG + ',') > 0)
    ) X
    INNER JOIN ANA_WORKCENTRES W ON W.ID = X.ID_WORKCENTRE
    LEFT JOIN ANA_SKILL SK ON SK.ID = X.ID_SKILL
    LEFT JOIN ANA_SKILL_LEVEL SL ON SL.ID = X.ID_SKILL_LEVEL
    LEFT JOIN ANA_TECHNOLOGY T ON T.ID = X.ID_TECHNOLOGY
    GROUP BY X.ID_WORKCENTRE, W.CODE, W.DESCRIPTION, X.ID_SKILL, SK.DESCRIPTION, X.ID_SKILL_LEVEL, SL.DESCRIPTION,
        X.ID_TECHNOLOGY, T.DESCRIPTION, X.TIME_ID
    ORDER BY X.ID_WORKCENTRE, X.TIME_ID
END
GO

-- Hours allocated per day on each child of the activity (and below the child); TIME_ID as text.
CREATE PROCEDURE GetActivityChildrenOccupation
    @sort nvarchar(100), @starttimeid int, @endtimeid int, @idTechArea int, @iduser int,
    @filterWC nvarchar(max), @filterPG nvarchar(max)
AS
BEGIN
    SELECT C.SORT, C.DESCRIPTION, CAST(H.TIME_ID AS varchar(8)) AS TIME_ID, CAST(SUM(H.HOUR) AS decimal(9,2)) AS HOUR
    FROM ANA_ACTIVITIES C
    INNER JOIN TRN_SCHEDULE S ON S.SORT = C.SORT OR S.SORT LIKE C.SORT + '.%'
    INNER JOIN TRN_SCHEDULE_HOURS H ON H.ID_SCHEDULE = S.ID
    WHERE C.PARENT_SORT = @sort AND C.ID_TECHAREA = @idTechArea
      AND H.TIME_ID BETWEEN @starttimeid AND @endtimeid
      AND (@filterWC = '' OR CHARINDEX(',' + CAST(S.ID_WORKCENTRE AS varchar(10)) + ',', ',' + @filterWC + ',') > 0)
      AND (@filterPG = '' OR CHARINDEX(',' + C.ID_PROGRAM + ',', ',' + @filterPG + ',') > 0)
    GROUP BY C.SORT, C.DESCRIPTION, H.TIME_ID
    ORDER BY C.SORT, H.TIME_ID
END
GO

-- A new allocation of a resource on an activity from the cell @start to the end of the cell @end (mode
-- @schedMode): @availableHours hours on each day whose weekday (1 Monday … 7 Sunday) is in @availableDays
-- ('' = 12345, Monday to Friday).
CREATE PROCEDURE SaveSchedule
    @start int, @end int, @schedMode nvarchar(10), @effortMode nvarchar(10), @availableDays nvarchar(50),
    @availableHours nvarchar(50), @time float, @sort nvarchar(100), @idResource int, @idUnique nvarchar(100),
    @idTechArea int, @idMainProgram nvarchar(50), @idProgram nvarchar(50), @idPlan nvarchar(50),
    @idSummary nvarchar(50), @idTask nvarchar(50), @idWorkcentre int, @idBudgetAct int, @po nvarchar(50),
    @poLine int, @supplier nvarchar(255), @userId int, @chiaveRec int, @deleted bit, @idTechnology int,
    @idSkill int, @idSkillLevel int
AS
BEGIN
    DECLARE @day datetime, @last datetime, @hours decimal(9,2), @days nvarchar(50), @id int
    SET @day = CONVERT(datetime, CAST(@start AS varchar(8)), 112)
    SET @last = CONVERT(datetime, CAST(@end AS varchar(8)), 112)
    SET @last = CASE @schedMode
        WHEN 'W' THEN DATEADD(day, 6, @last)
        WHEN 'M' THEN DATEADD(day, -1, DATEADD(month, 1, @last))
        WHEN 'Q' THEN DATEADD(day, -1, DATEADD(month, 3, @last))
        WHEN 'Y' THEN DATEADD(day, -1, DATEADD(year, 1, @last))
        ELSE @last END
    SET @hours = CAST(@availableHours AS decimal(9,2))
    SET @days = CASE WHEN @availableDays = '' THEN '12345' ELSE @availableDays END

    INSERT INTO TRN_SCHEDULE (UNIQUE_CODE, SORT, ID_RESOURCE, ID_TECHAREA, ID_MAINPROGRAM, ID_PROGRAM, ID_PLAN, ID_SUMMARY,
        ID_TASK, ID_WORKCENTRE, ID_BUDGETACT, PURCHASE_ORDER, PO_LINE, SUPPLIER, ID_TECHNOLOGY, ID_SKILL, ID_SKILL_LEVEL,
        START_DATE, END_DATE, SCHED_MODE, EFFORT_MODE, AVAILABLE_DAYS, AVAILABLE_HOURS, MOD_USER, MOD_DATE)
    VALUES (@idUnique, @sort, @idResource, @idTechArea, @idMainProgram, @idProgram, @idPlan, @idSummary,
        @idTask, @idWorkcentre, @idBudgetAct, @po, @poLine, @supplier, @idTechnology, @idSkill, @idSkillLevel,
        @start, CONVERT(int, CONVERT(varchar(8), @last, 112)), @schedMode, @effortMode, @availableDays, @availableHours,
        @userId, GETDATE())
    SET @id = SCOPE_IDENTITY()

    WHILE @day <= @last
    BEGIN
        IF CHARINDEX(CAST(DATEDIFF(day, '19000101', @day) % 7 + 1 AS varchar(1)), @days) > 0
            INSERT INTO TRN_SCHEDULE_HOURS (ID_SCHEDULE, TIME_ID, HOUR)
            VALUES (@id, CONVERT(int, CONVERT(varchar(8), @day, 112)), @hours)
        SET @day = DATEADD(day, 1, @day)
    END
END
GO

CREATE PROCEDURE DeleteSchedule
    @id int
AS
BEGIN
    DELETE FROM TRN_SCHEDULE_HOURS WHERE ID_SCHEDULE = @id
    DELETE FROM TRN_SCHEDULE WHERE ID = @id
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

INSERT INTO CFG_USER_FILTERS (ID_USER, ID_TECHAREA, ID_WORKCENTRE, ID_PROGRAM) VALUES (3, 1, 2, NULL)
GO

INSERT INTO ANA_WORKCENTRES (ID, CODE, DESCRIPTION) VALUES (1, 'ENG', 'Engineering'), (2, 'ASM', 'Assembly')
GO
INSERT INTO ANA_SKILL (ID, DESCRIPTION) VALUES (1, 'Design'), (2, 'Welding')
GO
INSERT INTO ANA_SKILL_LEVEL (ID, DESCRIPTION) VALUES (1, 'Junior'), (2, 'Senior')
GO
INSERT INTO ANA_TECHNOLOGY (ID, DESCRIPTION) VALUES (1, 'Mechanics'), (2, 'Electronics')
GO

INSERT INTO ANA_RESOURCES (ID, RES_ID, RESOURCENAME, ISEXTERNAL, ID_USER, ID_ROLE, ID_BUDGETACT, SKILL, SKILL_LEVEL, TECHNOLOGY, DELETED) VALUES
(1, 'R001', 'Anna Bianchi', 0, 1, 1, 0, 1, 2, 1, 0),
(2, 'R002', 'Marco Rossi', 1, NULL, 2, 0, 2, 1, 1, 0),
(3, 'R003', 'Luca Verdi', 0, NULL, 1, 0, 1, 1, 2, 0)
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

INSERT INTO TRN_FORECAST (SORT, TIME_ID, ID_WORKCENTRE, ID_SKILL, ID_SKILL_LEVEL, ID_TECHNOLOGY, HOUR) VALUES
('100.10.10.10.10', 20240102, 1, 1, 2, 1, 8),
('100.10.10.10.10', 20240103, 1, 1, 2, 1, 8),
('100.10.10.10.10', 20240110, 2, 2, 1, 1, 4)
GO

INSERT INTO TRN_SCHEDULE (UNIQUE_CODE, SORT, ID_RESOURCE, ID_TECHAREA, ID_PROGRAM, ID_TASK, ID_WORKCENTRE, ID_TECHNOLOGY, ID_SKILL, ID_SKILL_LEVEL,
    START_DATE, END_DATE, SCHED_MODE, EFFORT_MODE, AVAILABLE_DAYS, AVAILABLE_HOURS, MOD_USER) VALUES
('U1', '100.10.10.10.10', 1, 1, 'PRG1', 'T1', 1, 1, 1, 2, 20240102, 20240103, 'D', 'H', '12345', '4', 1),
('U2', '100.10.10.10.10', 2, 1, 'PRG1', 'T1', 2, 1, 2, 1, 20240110, 20240110, 'D', 'H', '12345', '4', 1)
GO

INSERT INTO TRN_SCHEDULE_HOURS (ID_SCHEDULE, TIME_ID, HOUR) VALUES (1, 20240102, 4), (1, 20240103, 4), (2, 20240110, 4)
GO
