-- Grid views, toolbars, read-only fields, saved searches and lists on the demo scope
-- CONTATTI of 010_core.sql (grid 1). Ids given here are of the range 2000-2999.

-- Views of the CONTATTI grid: a private one of admin (user 1), a domain one of domain 1, and one that
-- the tests delete.
SET IDENTITY_INSERT TabGriglieACL ON
INSERT INTO TabGriglieACL (id, idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, grCestino, grEsporta,
    grReport, grMenu, grFiltro, grPrint, Proprietario, idDomini, idUtente, CRM_DOMINIO)
VALUES (2001, 1, N'', N'Vista privata admin', N'|1|', 0, 1, 1, 0, 0, 1, 0, 1, N'', 0, 3, N'', 1, 1)
INSERT INTO TabGriglieACL (id, idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, grCestino, grEsporta,
    grReport, grMenu, grFiltro, grPrint, Proprietario, idDomini, idUtente, CRM_DOMINIO)
VALUES (2002, 1, N'', N'Vista di dominio', N'|1|', 0, 0, 0, 0, 0, 1, 0, 0, N'', 0, 2, N'1', 1, 1)
INSERT INTO TabGriglieACL (id, idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, grCestino, grEsporta,
    grReport, grMenu, grFiltro, grPrint, Proprietario, idDomini, idUtente, CRM_DOMINIO)
VALUES (2009, 1, N'', N'Vista da eliminare', N'|1|', 0, 0, 0, 0, 0, 0, 0, 0, N'', 0, 3, N'', 1, 1)
SET IDENTITY_INSERT TabGriglieACL OFF
GO

INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordinamento, ordine) VALUES (2001, N'CONTATTI.NOME', 1, N'Nome', 150, N'', 1)
GO
INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordinamento, ordine) VALUES (2001, N'CONTATTI.EMAIL', 1, N'E-mail', 200, N'', 2)
GO
INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordinamento, ordine) VALUES (2009, N'CONTATTI.NOME', 1, N'Nome', 150, N'', 1)
GO

-- ---------------------------------------------------------------- UX grid tables (WcfUXManager.ViewDetail.vb)
-- Display types offered by the view editor (ISATTIVO 'S'), in POSIZIONEDOMANDA order.
CREATE TABLE TBDOMANDAOWNER (
    IDWORK int NOT NULL PRIMARY KEY,
    DESCOW nvarchar(255) NOT NULL,
    TABELLAOW nvarchar(128) NOT NULL DEFAULT '',
    CHIAVEOW nvarchar(128) NOT NULL DEFAULT '',
    ISATTIVO nvarchar(1) NOT NULL DEFAULT 'S',
    POSIZIONEDOMANDA int NOT NULL DEFAULT 0
)
GO

-- The columns a scope's module offers to a view (UTCODVISUALIZZAZIONE = TabGriglieACL.id); OBBLIGATORIA 'S'
-- marks the required ones (read by UTCODICE = the grid's id).
CREATE TABLE TBUXGRID_GRIDCOLUMNS (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UTCODICE nvarchar(50) NOT NULL,
    UTAPPLICATIVO nvarchar(50) NOT NULL DEFAULT '',
    UTVISUALNAMECOLUMN nvarchar(255) NOT NULL,
    UTNOMECOLONNA nvarchar(255) NOT NULL,
    UTCODAMBITO nvarchar(50) NOT NULL,
    UTCODMODULO nvarchar(50) NOT NULL,
    UTCODVISUALIZZAZIONE nvarchar(50) NOT NULL,
    POSIZIONECOLONNA int NOT NULL DEFAULT 0,
    OBBLIGATORIA nvarchar(1) NOT NULL DEFAULT 'N'
)
GO

-- A user's configured grid of a view (UTUID = CRM_UTENTI.USER_ID) and its columns.
CREATE TABLE TBVISUALIZZAZIONI_GRID (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UTCODVISUALIZZAZIONE nvarchar(50) NOT NULL,
    UTUID nvarchar(50) NOT NULL
)
GO

CREATE TABLE TBUXGRID_CONFIGUREDCOLUMNS (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDGRIDCONF int NOT NULL,
    UTCODICE nvarchar(50) NOT NULL,
    UTAPPLICATIVO nvarchar(50) NOT NULL DEFAULT '',
    UTVISUALNAMECOLUMN nvarchar(255) NOT NULL,
    UTNOMECOLONNA nvarchar(255) NOT NULL,
    UTCODAMBITO nvarchar(50) NOT NULL,
    UTCODMODULO nvarchar(50) NOT NULL,
    UTCODVISUALIZZAZIONE nvarchar(50) NOT NULL,
    POSIZIONECOLONNA int NOT NULL DEFAULT 0
)
GO

-- Column settings of a view, deleted with it by DeleteDettaglioACL.
CREATE TABLE gridsettings (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ACL_ID int NOT NULL,
    CAMPO nvarchar(255) NOT NULL,
    LARGHEZZA int NOT NULL DEFAULT 0,
    ORDINE int NOT NULL DEFAULT 0
)
GO

INSERT INTO TBDOMANDAOWNER (IDWORK, DESCOW, TABELLAOW, CHIAVEOW, ISATTIVO, POSIZIONEDOMANDA) VALUES (2001, N'Griglia', N'CONTATTI', N'CRM_CHIAVETAB', N'S', 1)
GO
INSERT INTO TBDOMANDAOWNER (IDWORK, DESCOW, TABELLAOW, CHIAVEOW, ISATTIVO, POSIZIONEDOMANDA) VALUES (2002, N'Mappa', N'CONTATTI', N'CRM_CHIAVETAB', N'S', 2)
GO
INSERT INTO TBDOMANDAOWNER (IDWORK, DESCOW, TABELLAOW, CHIAVEOW, ISATTIVO, POSIZIONEDOMANDA) VALUES (2003, N'Calendario', N'CONTATTI', N'CRM_CHIAVETAB', N'N', 3)
GO

INSERT INTO TBUXGRID_GRIDCOLUMNS (UTCODICE, UTAPPLICATIVO, UTVISUALNAMECOLUMN, UTNOMECOLONNA, UTCODAMBITO, UTCODMODULO, UTCODVISUALIZZAZIONE, POSIZIONECOLONNA, OBBLIGATORIA)
VALUES (N'1', N'CRM', N'Nome', N'CONTATTI.NOME', N'CONTATTI', N'CONTATTI', N'2001', 1, N'S')
GO
INSERT INTO TBUXGRID_GRIDCOLUMNS (UTCODICE, UTAPPLICATIVO, UTVISUALNAMECOLUMN, UTNOMECOLONNA, UTCODAMBITO, UTCODMODULO, UTCODVISUALIZZAZIONE, POSIZIONECOLONNA, OBBLIGATORIA)
VALUES (N'2', N'CRM', N'E-mail', N'CONTATTI.EMAIL', N'CONTATTI', N'CONTATTI', N'2001', 2, N'N')
GO
INSERT INTO TBUXGRID_GRIDCOLUMNS (UTCODICE, UTAPPLICATIVO, UTVISUALNAMECOLUMN, UTNOMECOLONNA, UTCODAMBITO, UTCODMODULO, UTCODVISUALIZZAZIONE, POSIZIONECOLONNA, OBBLIGATORIA)
VALUES (N'3', N'CRM', N'Città', N'CONTATTI.CITTA', N'CONTATTI', N'CONTATTI', N'2001', 3, N'N')
GO

INSERT INTO TBVISUALIZZAZIONI_GRID (UTCODVISUALIZZAZIONE, UTUID) VALUES (N'2001', N'1')
GO
INSERT INTO TBUXGRID_CONFIGUREDCOLUMNS (IDGRIDCONF, UTCODICE, UTAPPLICATIVO, UTVISUALNAMECOLUMN, UTNOMECOLONNA, UTCODAMBITO, UTCODMODULO, UTCODVISUALIZZAZIONE, POSIZIONECOLONNA)
SELECT ID, N'2', N'CRM', N'E-mail', N'CONTATTI.EMAIL', N'CONTATTI', N'CONTATTI', N'2001', 1 FROM TBVISUALIZZAZIONI_GRID WHERE UTCODVISUALIZZAZIONE = N'2001' AND UTUID = N'1'
GO

INSERT INTO gridsettings (ACL_ID, CAMPO, LARGHEZZA, ORDINE) VALUES (2009, N'CONTATTI.NOME', 150, 1)
GO

-- ---------------------------------------------------------------- UT grid-view procedures (WcfUtil.ViewDetail.svc.vb)
-- The fields offered to a view: the columns (not rows) of the module's main table.
CREATE PROCEDURE sp_escape_default_GetGridListBySelezAmbito
    @Ambito nvarchar(50),
    @Modulo nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @tabella nvarchar(128)
    SELECT @tabella = TABPRINCIPALE FROM CRM_MODULI WHERE MODULO = @Modulo
    DECLARE @sql nvarchar(max)
    SET @sql = 'SELECT TOP 0 * FROM [' + @tabella + ']'
    EXEC(@sql)
END
GO

-- The columns of a view, read by position: reordering, type, template, header, field, ID (the field),
-- sort, sortable, sort order, visible, width, filter operator, filter pattern.
CREATE PROCEDURE sp_escape_default_general_GetColonneSel
    @idACL int
AS
BEGIN
    SET NOCOUNT ON
    SELECT 1 AS allowColumnReordering, '' AS colType, '' AS dataTableTpl, ISNULL(testoheader, campodb) AS hdrText,
        campodb AS fieldName, campodb AS ID, 0 AS sort, 1 AS sortable, ordine AS sortOrder, visible,
        ISNULL(widthcol, 0) AS width, '' AS operator_, '' AS pattern
    FROM TabGriglieColonne WHERE idACL = @idACL ORDER BY ordine
END
GO

-- The required columns of a view ('<grid id>##<view id>'): its columns named in the grid's colrequired
-- (a comma list); the same layout as GetColonneSel, with the column's numeric id as ID.
CREATE PROCEDURE sp_escape_default_general_GetColonneObb
    @GrigliaACL nvarchar(100)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @idGriglia int
    DECLARE @idACL int
    SET @idGriglia = CAST(LEFT(@GrigliaACL, CHARINDEX('##', @GrigliaACL) - 1) AS int)
    SET @idACL = CAST(SUBSTRING(@GrigliaACL, CHARINDEX('##', @GrigliaACL) + 2, 50) AS int)
    SELECT 1 AS allowColumnReordering, '' AS colType, '' AS dataTableTpl, ISNULL(c.testoheader, c.campodb) AS hdrText,
        c.campodb AS fieldName, c.id AS ID, 0 AS sort, 1 AS sortable, c.ordine AS sortOrder, c.visible,
        ISNULL(c.widthcol, 0) AS width, '' AS operator_, '' AS pattern
    FROM TabGriglieColonne c INNER JOIN TabGriglie g ON g.id = @idGriglia
    WHERE c.idACL = @idACL AND ',' + REPLACE(ISNULL(g.colrequired, ''), ' ', '') + ',' LIKE '%,' + c.campodb + ',%'
    ORDER BY c.ordine
END
GO

-- With the view only: its columns (ID_ACL, ID, colWidth, sortOrder, visible). With a column too: writes
-- that column of the view (ID = the field), adding it (as text) when the view has none of that name.
CREATE PROCEDURE sp_escape_default_general_UpdColonneSel
    @ID_ACL int,
    @ID nvarchar(255) = NULL,
    @colWidth int = NULL,
    @sortOrder int = NULL,
    @visible int = NULL
AS
BEGIN
    SET NOCOUNT ON
    IF @ID IS NULL
        SELECT idACL AS ID_ACL, campodb AS ID, widthcol AS colWidth, ordine AS sortOrder, visible
        FROM TabGriglieColonne WHERE idACL = @ID_ACL ORDER BY ordine
    ELSE
    BEGIN
        UPDATE TabGriglieColonne SET widthcol = @colWidth, ordine = @sortOrder, visible = @visible
        WHERE idACL = @ID_ACL AND campodb = @ID
        IF @@ROWCOUNT = 0
            INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordine, visible)
            VALUES (@ID_ACL, @ID, 1, @ID, @colWidth, @sortOrder, @visible)
    END
END
GO

CREATE PROCEDURE sp_escape_default_getGrigliaById
    @idGriglia int,
    @userID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM TabGriglie WHERE id = @idGriglia
END
GO

-- The views a user may use: those for every domain and those naming the user.
CREATE PROCEDURE sp_escape_default_gap_GetACLList
    @userID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT id AS codAcl, ISNULL(Descrizione, '') AS descrizione FROM TabGriglieACL
    WHERE utenti LIKE '%|ALLDOM|%' OR utenti LIKE '%|' + CAST(@userID AS varchar(10)) + '|%'
    ORDER BY id
END
GO

-- The refinements of a grid, the same for everyone: the searches shared with all (Estendi 1).
CREATE PROCEDURE sp_escape_default_gap_GetPerfezionamentoList
AS
BEGIN
    SET NOCOUNT ON
    SELECT Id AS codice, ISNULL(NomeRicerca, '') AS descrizione FROM CRM_LISTERICERCHE WHERE Estendi = 1 ORDER BY Id
END
GO

-- The display types a user may give the columns of a view (an inline table-valued function).
CREATE FUNCTION Seleziona_GetTipoVisualizzazioni_By_UserSid (@User_ID int)
RETURNS TABLE
AS
RETURN (
    SELECT t.Codice AS ID, t.Codice AS IdDrakeVisualizzazione, 0 AS IdDrake_Formato_Visual, t.Descrizione AS DESCRIZIONE, u.USER_ID AS user_ID
    FROM TabGriglieTipoVisua t CROSS JOIN CRM_UTENTI u
    WHERE u.USER_ID = @User_ID AND t.Selezionabile = 1
)
GO

-- Display formats of the display types (WcfUtil.ct.FormatiVisuaSql, read by UX.GetDatiVista).
CREATE TABLE TabGriglieFormatoVisua (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IdVisua nvarchar(50) NOT NULL,
    Valore nvarchar(255) NOT NULL,
    Testo nvarchar(255) NOT NULL,
    Ordine int NOT NULL DEFAULT 0
)
GO
INSERT INTO TabGriglieFormatoVisua (IdVisua, Valore, Testo, Ordine) VALUES (N'3', N'dd/MM/yyyy', N'Data breve', 1)
GO
INSERT INTO TabGriglieFormatoVisua (IdVisua, Valore, Testo, Ordine) VALUES (N'3', N'dd/MM/yyyy HH:mm', N'Data e ora', 2)
GO

-- ---------------------------------------------------------------- toolbars
-- Custom buttons of a grid (AzioneUX for the UX toolbar, Azione for the other); domini, gruppi, utenti are
-- comma lists limiting who sees a button (all empty = everyone).
CREATE TABLE TabGrigliaCustomButtons (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IdGriglia nvarchar(50) NOT NULL,
    Testo nvarchar(255) NOT NULL,
    Azione nvarchar(max) NULL,
    AzioneUX nvarchar(max) NULL,
    domini nvarchar(max) NULL,
    gruppi nvarchar(max) NULL,
    utenti nvarchar(max) NULL
)
GO
INSERT INTO TabGrigliaCustomButtons (IdGriglia, Testo, Azione, AzioneUX, domini, gruppi, utenti) VALUES (N'1', N'Invia scheda', N'inviaScheda', N'sendCard()', N'', N'', N'')
GO
INSERT INTO TabGrigliaCustomButtons (IdGriglia, Testo, Azione, AzioneUX, domini, gruppi, utenti) VALUES (N'1', N'Solo utente 99', N'soloUtente', N'onlyUser()', NULL, NULL, N'99')
GO
INSERT INTO TabGrigliaCustomButtons (IdGriglia, Testo, Azione, AzioneUX, domini, gruppi, utenti) VALUES (N'1', N'Solo dominio 1', N'soloDominio', N'onlyDomain()', N'1', NULL, NULL)
GO

-- Searches and lists of the toolbars: a private search of admin (Estendi 0), a list (TypeRic 0, keys in GUIRicPath/<XMLFile>) for the domain 1
-- (Estendi 2), and a private search of another user.
INSERT INTO CRM_LISTERICERCHE (NomeRicerca, DescRicerca, XMLFile, TypeRic, StringaParam, IdUtente, VisuaTab, VisuaSkd, FiltroGriglia, Filtro, Estendi, IdDomini, ListaDefault)
VALUES (N'Contatti attivi gridviews', N'Stato attivo', N'', 1, N'', 1, N'CONTATTI', N'CONTATTI', N'', N'AND STATO = ''A''', 0, N'', 0)
GO
INSERT INTO CRM_LISTERICERCHE (NomeRicerca, DescRicerca, XMLFile, TypeRic, StringaParam, IdUtente, VisuaTab, VisuaSkd, FiltroGriglia, Filtro, Estendi, IdDomini, ListaDefault)
VALUES (N'Lista gridviews', N'Lista statica', N'lista_gridviews.xml', 0, N'', 1, N'CONTATTI', N'CONTATTI', N'', N'', 2, N',1,', 0)
GO
INSERT INTO CRM_LISTERICERCHE (NomeRicerca, DescRicerca, XMLFile, TypeRic, StringaParam, IdUtente, VisuaTab, VisuaSkd, FiltroGriglia, Filtro, Estendi, IdDomini, ListaDefault)
VALUES (N'Ricerca altrui gridviews', N'Di un altro utente', N'', 1, N'', 99, N'CONTATTI', N'CONTATTI', N'', N'AND CITTA = ''Milano''', 0, N'', 0)
GO

-- ---------------------------------------------------------------- read-only fields
-- The fields (standard and custom) of the tables of a module; @Modulo is a LIKE pattern such as
-- '%|CONTATTI|%' matched against the table's modules (GruppiModulo, a comma list).
CREATE PROCEDURE dsutility_getColumnInfoByModule
    @Modulo nvarchar(255)
AS
BEGIN
    SET NOCOUNT ON
    SELECT f.TABELLA, f.CODICE, f.TIPOLOGIA, f.TIPO, f.LUNGHEZZA, f.DECIMALI, f.CONTROLLO, f.INLINGUA
    FROM CRM_DEF_STANDARD_FIELD f INNER JOIN CRM_DEF_TABELLE_MODULI t ON t.NomeTabella = f.TABELLA
    WHERE '|' + REPLACE(t.GruppiModulo, ',', '|') + '|' LIKE @Modulo
    UNION ALL
    SELECT a.TABELLA, a.CODICE, a.TIPOLOGIA, a.TIPO, a.LUNGHEZZA, a.DECIMALI, a.CONTROLLO, a.INLINGUA
    FROM CRM_ATTRIBUTI a INNER JOIN CRM_DEF_TABELLE_MODULI t ON t.NomeTabella = a.TABELLA
    WHERE '|' + REPLACE(t.GruppiModulo, ',', '|') + '|' LIKE @Modulo
END
GO

-- A read-only user of domain 1.
INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_READONLY, UTENTEMODIFICA, DATAMODIFICA)
VALUES (1, N'', 0, 0, N'', 1, N'gridviews.readonly', N'GRV00000000000000000000000000001', N'Rosa', N'Sola Lettura',
    N'readonly@gridviews.test', N'', 1, 1, N'admin', GETDATE())
GO

-- A user of domain 3, which may update the CONTATTI of domain 2 (CONTATTI 5).
SET IDENTITY_INSERT CRM_DOMINI ON
GO
INSERT INTO CRM_DOMINI (DOMINIO_ID, DOMINIO_DESCRIZ, DOMINIO_SUFFISSO, DOMINIO_TIPO, DOMINIO_PADRE, DOMINIO_ATTIVO, DOMINIO_ELIMINATO, DOMINIO_VIEWPRIVATI, NEWSLETTER_ALTRI_DOM)
VALUES (3, N'Domain 3', N'D3', 1, 0, 1, 0, 0, 0)
GO
SET IDENTITY_INSERT CRM_DOMINI OFF
GO
INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_READONLY, UTENTEMODIFICA, DATAMODIFICA)
VALUES (3, N'', 0, 0, N'', 1, N'gridviews.trust3', N'GRV00000000000000000000000000003', N'Tre', N'Trust',
    N'trust3@gridviews.test', N'', 1, 0, N'admin', GETDATE())
GO
INSERT INTO CRM_DOMINI_TRUST (DOMINIO1, DOMINIO2, AMBITI, RELAZIONE, CONDIZIONALE) VALUES (3, 2, N'CONTATTI', 2, 0)
GO

-- ---------------------------------------------------------------- saved searches and lists
-- Two fields searched by a saved search (StringaParam '<attribute id>|<operator>' a field, '\' between
-- fields), on a table of no module so that no read of the scope takes them.
INSERT INTO CRM_ATTRIBUTI (ID, TABELLA, CODICE, CLASSE, TIPOLOGIA, IDPADRE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, DECIMALI, CONTROLLO, CURRENCYMARK, UTENTEMODIFICA, DATAMODIFICA)
VALUES (2001, N'GRIDVIEWS_RICERCA', N'SETTORE', 2, 1, -1, N'Settore', N'Settore', N'NVARCHAR', 50, 0, N'TEXTBOX', N'', N'admin', GETDATE())
GO
INSERT INTO CRM_ATTRIBUTI (ID, TABELLA, CODICE, CLASSE, TIPOLOGIA, IDPADRE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, DECIMALI, CONTROLLO, CURRENCYMARK, UTENTEMODIFICA, DATAMODIFICA)
VALUES (2002, N'GRIDVIEWS_RICERCA', N'FATTURATO', 2, 1, -1, N'Fatturato', N'Fatturato', N'DECIMAL', 18, 2, N'TEXTBOX', N'€', N'admin', GETDATE())
GO
INSERT INTO CRM_LISTERICERCHE (NomeRicerca, DescRicerca, XMLFile, TypeRic, StringaParam, IdUtente, VisuaTab, VisuaSkd, FiltroGriglia, Filtro, Estendi, IdDomini, ListaDefault)
VALUES (N'Per settore e fatturato gridviews', N'Campi di ricerca', N'', 1, N'2001|# like (''%?%'')\2002|>=', 1, N'CONTATTI', N'CONTATTI', N'', N'', 0, N'', 0)
GO
