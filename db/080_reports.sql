-- Reports, geo and promotion workflows.

-- Document reports: the query of a report ({QROW} = the document's key) and its RDLC file under
-- GUIRdlcPath. The documents here are orders with their lines.
CREATE TABLE TabReports (
    Id int NOT NULL PRIMARY KEY,
    Descrizione nvarchar(255) NULL,
    Query nvarchar(max) NOT NULL,
    Filename nvarchar(255) NOT NULL
)
GO

CREATE TABLE ORDINI_RIGHE (
    ID int NOT NULL PRIMARY KEY,
    NUMORDINE nvarchar(50) NOT NULL,
    ARTICOLO nvarchar(255) NULL,
    QUANTITA int NOT NULL DEFAULT 0,
    PREZZO decimal(18,2) NOT NULL DEFAULT 0
)
GO

INSERT INTO TabReports (Id, Descrizione, Query, Filename)
VALUES (4001, N'Ordine', N'SELECT NUMORDINE, ARTICOLO, QUANTITA, PREZZO FROM ORDINI_RIGHE WHERE NUMORDINE = ''{QROW}'' ORDER BY ID', N'Ordine.rdlc')
GO

INSERT INTO ORDINI_RIGHE (ID, NUMORDINE, ARTICOLO, QUANTITA, PREZZO) VALUES (4001, N'ORD-4001', N'Vite M6', 100, 0.05)
GO
INSERT INTO ORDINI_RIGHE (ID, NUMORDINE, ARTICOLO, QUANTITA, PREZZO) VALUES (4002, N'ORD-4001', N'Dado M6', 100, 0.03)
GO
INSERT INTO ORDINI_RIGHE (ID, NUMORDINE, ARTICOLO, QUANTITA, PREZZO) VALUES (4003, N'ORD-4002', N'Rondella', 50, 0.01)
GO

-- Shops (scope PUNTIVENDITA): the data of the Crystal report and the map.
CREATE TABLE PUNTIVENDITA (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    NOME nvarchar(255) NULL,
    INDIRIZZO nvarchar(255) NULL,
    CITTA nvarchar(100) NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    UTENTEMODIFICA nvarchar(50) NULL,
    DATAMODIFICA datetime NULL
)
GO

-- ConfGeoloc1/2: "<label>|<fields>" of the marker's name (address) and of its description.
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito, Misto, ReadOnlyFromGSA, Newsletter, Liste, Trust, ConfGeoloc1, ConfGeoloc2)
VALUES (N'PUNTIVENDITA', N'Punti vendita', 0, 0, 0, 0, 0, N'Indirizzo|[PUNTIVENDITA.INDIRIZZO],[PUNTIVENDITA.CITTA]', N'Nome|[PUNTIVENDITA.NOME]')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'PUNTIVENDITA', N'Punti vendita', N'PUNTIVENDITA', N'PUNTIVENDITA')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave, IsEstesa, isFullText)
VALUES (N'PUNTIVENDITA', N'PUNTIVENDITA', N'PUNTIVENDITA,0', N'PUNTIVENDITA', N'CRM_CHIAVETAB', 0, 0)
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'PUNTIVENDITA', N'Punti vendita', N'PUNTIVENDITA', N'PUNTIVENDITA', N'{WPUNTIVENDITA}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'PUNTIVENDITA',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT PUNTIVENDITA.CRM_CHIAVETAB, PUNTIVENDITA.CRM_DOMINIO{@valore} FROM PUNTIVENDITA WHERE PUNTIVENDITA.ELIMINATO = 0 {@FILTROTRUST} {QFILTROGRIGLIA} {@FILTRORICERCHE} ORDER BY PUNTIVENDITA.CRM_CHIAVETAB''
EXEC(@sql)')
GO

INSERT INTO PUNTIVENDITA (CRM_CHIAVETAB, CRM_DOMINIO, NOME, INDIRIZZO, CITTA, ELIMINATO, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4001', 1, N'Negozio Duomo', N'Piazza del Duomo 1', N'Milano', 0, N'1', GETDATE())
GO
INSERT INTO PUNTIVENDITA (CRM_CHIAVETAB, CRM_DOMINIO, NOME, INDIRIZZO, CITTA, ELIMINATO, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4002', 1, N'Negozio Navigli', N'Alzaia Naviglio Grande 4', N'Milano', 0, N'1', GETDATE())
GO
INSERT INTO PUNTIVENDITA (CRM_CHIAVETAB, CRM_DOMINIO, NOME, INDIRIZZO, CITTA, ELIMINATO, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4003', 1, N'Negozio Colosseo', N'Piazza del Colosseo 1', N'Roma', 0, N'1', GETDATE())
GO
INSERT INTO PUNTIVENDITA (CRM_CHIAVETAB, CRM_DOMINIO, NOME, INDIRIZZO, CITTA, ELIMINATO, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4004', 2, N'Negozio Brera', N'Via Brera 10', N'Milano', 0, N'1', GETDATE())
GO

-- Crystal reports (scope REPORT): one row a report (CODICE, _FileName, _Title, _Ambito "<scope>;<text>",
-- _Filtro on that scope) and its detail rows (vmCMS_TabReports, by CHIAVETAB): a parameter
-- (_FieldName = _DefaultValue) or a field of the data (_Campo).
CREATE TABLE CMS_TabReports (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    CODICE nvarchar(50) NOT NULL,
    _FileName nvarchar(255) NULL,
    _Title nvarchar(255) NULL,
    _Ambito nvarchar(255) NULL,
    _Filtro nvarchar(max) NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    UTENTEMODIFICA nvarchar(50) NULL,
    DATAMODIFICA datetime NULL
)
GO

CREATE TABLE CMS_TabReportsDett (
    ID int NOT NULL PRIMARY KEY,
    CHIAVETAB nvarchar(50) NOT NULL,
    CODATTRIBPADRE nvarchar(128) NOT NULL DEFAULT 'PARAMETRI',
    _ModeParam nvarchar(50) NULL,
    _TypeControl nvarchar(50) NULL,
    _FieldName nvarchar(255) NULL,
    _DefaultValue nvarchar(max) NULL,
    _Campo nvarchar(255) NULL
)
GO

CREATE VIEW vCMS_TabReports AS SELECT * FROM CMS_TabReports
GO
CREATE VIEW vmCMS_TabReports AS SELECT * FROM CMS_TabReportsDett
GO

INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito, Misto, ReadOnlyFromGSA, Newsletter, Liste, Trust) VALUES (N'REPORT', N'Report', 0, 0, 0, 0, 0)
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'REPORT', N'Report', N'CMS_TabReports', N'CMS_TabReports')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave, IsEstesa, isFullText)
VALUES (N'CMS_TabReports', N'REPORT', N'REPORT,0', N'REPORT', N'CRM_CHIAVETAB', 0, 0)
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'REPORT', N'Report', N'REPORT', N'REPORT', N'{WREPORT}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'REPORT',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT vCMS_TabReports.CRM_CHIAVETAB, vCMS_TabReports.CRM_DOMINIO{@valore} FROM vCMS_TabReports LEFT JOIN vmCMS_TabReports ON vmCMS_TabReports.CHIAVETAB = vCMS_TabReports.CRM_CHIAVETAB WHERE vCMS_TabReports.ELIMINATO = 0 {@FILTROTRUST} {QFILTROGRIGLIA} {@FILTRORICERCHE} ORDER BY vCMS_TabReports.CRM_CHIAVETAB, vmCMS_TabReports.ID''
EXEC(@sql)')
GO

INSERT INTO CMS_TabReports (CRM_CHIAVETAB, CRM_DOMINIO, CODICE, _FileName, _Title, _Ambito, _Filtro, ELIMINATO, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4001', 1, N'RPT4001', N'PuntiVendita.rpt', N'Punti vendita', N'PUNTIVENDITA;Punti vendita', N' AND PUNTIVENDITA.CITTA = ''''Milano''''', 0, N'1', GETDATE())
GO
INSERT INTO CMS_TabReportsDett (ID, CHIAVETAB, _ModeParam, _TypeControl, _FieldName, _DefaultValue, _Campo) VALUES (4001, N'4001', N'FIXED', N'TEXTBOX', N'Titolo', N'Punti vendita di Milano', N'')
GO
INSERT INTO CMS_TabReportsDett (ID, CHIAVETAB, _ModeParam, _TypeControl, _FieldName, _DefaultValue, _Campo) VALUES (4002, N'4001', N'', N'', N'', N'', N'PUNTIVENDITA.NOME')
GO
INSERT INTO CMS_TabReportsDett (ID, CHIAVETAB, _ModeParam, _TypeControl, _FieldName, _DefaultValue, _Campo) VALUES (4003, N'4001', N'', N'', N'', N'', N'PUNTIVENDITA.INDIRIZZO')
GO

-- Geo (on DataConnOBJ): addresses already geocoded (Obj_GeoMap, by table/scope and object) and
-- the objects' positions for the around-me searches (OBJ_GEOAROUNDME, Tipo = kind of object).
CREATE TABLE Obj_GeoMap (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IdObject nvarchar(50) NOT NULL,
    TableObject nvarchar(128) NOT NULL,
    Latitudine float NULL,
    Longitudine float NULL,
    Extra1 nvarchar(max) NULL,
    Extra2 nvarchar(max) NULL,
    Extra3 nvarchar(max) NULL,
    Extra4 nvarchar(max) NULL
)
GO

CREATE TABLE OBJ_GEOAROUNDME (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Ambito nvarchar(50) NOT NULL,
    CRM_CHIAVETAB nvarchar(50) NOT NULL,
    Tipo nvarchar(50) NOT NULL,
    COORDINATE geography NOT NULL
)
GO

INSERT INTO Obj_GeoMap (IdObject, TableObject, Latitudine, Longitudine, Extra1, Extra2, Extra3, Extra4)
VALUES (N'4001', N'PUNTIVENDITA', 45.4641, 9.1919, N'Piazza del Duomo, 1, 20122 Milano MI, Italia', N'', N'', N'')
GO
INSERT INTO Obj_GeoMap (IdObject, TableObject, Latitudine, Longitudine, Extra1, Extra2, Extra3, Extra4)
VALUES (N'4002', N'PUNTIVENDITA', 45.4515, 9.1695, N'Alzaia Naviglio Grande, 4, 20144 Milano MI, Italia', N'', N'', N'')
GO
INSERT INTO Obj_GeoMap (IdObject, TableObject, Latitudine, Longitudine, Extra1, Extra2, Extra3, Extra4)
VALUES (N'4003', N'PUNTIVENDITA', 41.8902, 12.4922, N'Piazza del Colosseo, 1, 00184 Roma RM, Italia', N'', N'', N'')
GO

INSERT INTO OBJ_GEOAROUNDME (Ambito, CRM_CHIAVETAB, Tipo, COORDINATE) VALUES (N'PUNTIVENDITA', N'4001', N'NEGOZIO', geography::Point(45.4641, 9.1919, 4326))
GO
INSERT INTO OBJ_GEOAROUNDME (Ambito, CRM_CHIAVETAB, Tipo, COORDINATE) VALUES (N'PUNTIVENDITA', N'4002', N'NEGOZIO', geography::Point(45.4515, 9.1695, 4326))
GO
INSERT INTO OBJ_GEOAROUNDME (Ambito, CRM_CHIAVETAB, Tipo, COORDINATE) VALUES (N'PUNTIVENDITA', N'4003', N'NEGOZIO', geography::Point(41.8902, 12.4922, 4326))
GO

-- Promotion workflows. PROMOANA: the promos (a date range, the process _IdProcesso "<code>;<text>");
-- PROMOPROCESSI: the processes and their parameters (vmCMS_TabPromoProcessi); PROMODETTPROC: the steps of
-- a process with the library method each runs (vCMS_TabPromoLibraries). The promo filters (and the queue
-- step's of TorreZo's DoNextStep) carry their own ORDER BY, so the grid SQL ends with {QFILTROGRIGLIA}.
CREATE TABLE CMS_TabPromozioni (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    CODICE nvarchar(50) NOT NULL,
    _CodPromo nvarchar(50) NULL,
    _CategoriaPromo nvarchar(50) NULL,
    _NomePromo nvarchar(255) NULL,
    _DataStart datetime NULL,
    _DataEnd datetime NULL,
    _IdProcesso nvarchar(255) NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    UTENTEMODIFICA nvarchar(50) NULL,
    DATAMODIFICA datetime NULL
)
GO
CREATE VIEW vCMS_TabPromozioni AS SELECT * FROM CMS_TabPromozioni
GO

CREATE TABLE CMS_TabPromoProcessi (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    CODICE nvarchar(50) NOT NULL,
    _NomeProcesso nvarchar(255) NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    UTENTEMODIFICA nvarchar(50) NULL,
    DATAMODIFICA datetime NULL
)
GO
CREATE TABLE CMS_TabPromoProcessiParam (
    ID int NOT NULL PRIMARY KEY,
    CHIAVETAB nvarchar(50) NOT NULL,
    CODATTRIBPADRE nvarchar(128) NOT NULL DEFAULT 'PARAMETRI',
    _Nome nvarchar(255) NULL,
    _Valore nvarchar(max) NULL
)
GO
CREATE VIEW vCMS_TabPromoProcessi AS SELECT * FROM CMS_TabPromoProcessi
GO
CREATE VIEW vmCMS_TabPromoProcessi AS SELECT * FROM CMS_TabPromoProcessiParam
GO

CREATE TABLE CMS_TabPromoLibraries (
    CODICE nvarchar(50) NOT NULL PRIMARY KEY,
    _Libreria nvarchar(255) NULL,
    _Classe nvarchar(255) NULL,
    _Metodo nvarchar(255) NULL
)
GO
CREATE TABLE CMS_TabPromoProcessiDett (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    _IdProcesso nvarchar(50) NOT NULL,
    _StepCode int NOT NULL,
    _IdLibreria nvarchar(50) NULL,
    _ConfrontoValore1 nvarchar(max) NULL,
    _ConfrontoValore2 nvarchar(max) NULL,
    _ConfrontoOperatore nvarchar(50) NULL,
    _ConfrontoTipo nvarchar(50) NULL,
    _Ambito nvarchar(50) NULL,
    _Campo nvarchar(255) NULL,
    _Operazione nvarchar(50) NULL,
    _Filtro nvarchar(max) NULL,
    _VariabileResult nvarchar(255) NULL,
    _VariabileTipo nvarchar(50) NULL,
    _ValoreVariabile nvarchar(max) NULL,
    _JsonParametriCustom nvarchar(max) NULL,
    _NextStep1 int NULL,
    _NextStep2 int NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    UTENTEMODIFICA nvarchar(50) NULL,
    DATAMODIFICA datetime NULL
)
GO
CREATE VIEW vCMS_TabPromoProcessiDett AS SELECT * FROM CMS_TabPromoProcessiDett
GO
CREATE VIEW vCMS_TabPromoLibraries AS SELECT * FROM CMS_TabPromoLibraries
GO

-- The queue of workflow steps (scope QUEUESTEPS), one row a step of a run (Type); written by the custom
-- INSERT of the scope.
CREATE TABLE CRM_QUEUE_STEPS (
    CRM_CHIAVETAB int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    PercorsoLibreria nvarchar(max) NULL,
    Classe nvarchar(255) NULL,
    Operazione nvarchar(255) NULL,
    Parametri nvarchar(max) NULL,
    Type nvarchar(255) NOT NULL,
    Step int NOT NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    DATAMODIFICA datetime NULL DEFAULT (getdate())
)
GO
CREATE VIEW vCRM_QUEUE_STEPS AS SELECT * FROM CRM_QUEUE_STEPS
GO

INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito) VALUES (N'PROMOANA', N'Promozioni')
GO
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito) VALUES (N'PROMOPROCESSI', N'Processi delle promozioni')
GO
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito) VALUES (N'PROMODETTPROC', N'Passi dei processi')
GO
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito) VALUES (N'QUEUESTEPS', N'Coda dei passi')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'PROMOANA', N'Promozioni', N'CMS_TabPromozioni', N'CMS_TabPromozioni')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'PROMOPROCESSI', N'Processi', N'CMS_TabPromoProcessi', N'CMS_TabPromoProcessi')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'PROMODETTPROC', N'Passi', N'CMS_TabPromoProcessiDett', N'CMS_TabPromoProcessiDett')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'QUEUESTEPSMOD', N'Coda dei passi', N'CRM_QUEUE_STEPS', N'CRM_QUEUE_STEPS')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave) VALUES (N'CMS_TabPromozioni', N'PROMOANA', N'PROMOANA,0', N'PROMOANA', N'CRM_CHIAVETAB')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave) VALUES (N'CMS_TabPromoProcessi', N'PROMOPROCESSI', N'PROMOPROCESSI,0', N'PROMOPROCESSI', N'CRM_CHIAVETAB')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave) VALUES (N'CMS_TabPromoProcessiDett', N'PROMODETTPROC', N'PROMODETTPROC,0', N'PROMODETTPROC', N'CRM_CHIAVETAB')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave) VALUES (N'CRM_QUEUE_STEPS', N'QUEUESTEPSMOD', N'QUEUESTEPSMOD,0', N'QUEUESTEPSMOD', N'CRM_CHIAVETAB')
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'PROMOANA', N'Promozioni', N'PROMOANA', N'PROMOANA', N'{WPROMOANA}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'PROMOPROCESSI', N'Processi', N'PROMOPROCESSI', N'PROMOPROCESSI', N'{WPROMOPROCESSI}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'PROMODETTPROC', N'Passi', N'PROMODETTPROC', N'PROMODETTPROC', N'{WPROMODETTPROC}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'QUEUESTEPS', N'Coda dei passi', N'QUEUESTEPSMOD', N'QUEUESTEPSMOD', N'{WQUEUESTEPS}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'PROMOANA',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT vCMS_TabPromozioni.CRM_CHIAVETAB, vCMS_TabPromozioni.CRM_DOMINIO{@valore} FROM vCMS_TabPromozioni WHERE vCMS_TabPromozioni.ELIMINATO = 0 {@FILTROTRUST} {@FILTRORICERCHE} {QFILTROGRIGLIA}''
EXEC(@sql)')
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'PROMOPROCESSI',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT vCMS_TabPromoProcessi.CRM_CHIAVETAB, vCMS_TabPromoProcessi.CRM_DOMINIO{@valore} FROM vCMS_TabPromoProcessi LEFT JOIN vmCMS_TabPromoProcessi ON vmCMS_TabPromoProcessi.CHIAVETAB = vCMS_TabPromoProcessi.CRM_CHIAVETAB WHERE vCMS_TabPromoProcessi.ELIMINATO = 0 {@FILTROTRUST} {@FILTRORICERCHE} {QFILTROGRIGLIA}''
EXEC(@sql)')
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'PROMODETTPROC',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT vCMS_TabPromoProcessiDett.CRM_CHIAVETAB, vCMS_TabPromoProcessiDett.CRM_DOMINIO{@valore} FROM vCMS_TabPromoProcessiDett LEFT JOIN vCMS_TabPromoLibraries ON vCMS_TabPromoLibraries.CODICE = vCMS_TabPromoProcessiDett._IdLibreria WHERE vCMS_TabPromoProcessiDett.ELIMINATO = 0 {@FILTROTRUST} {@FILTRORICERCHE} {QFILTROGRIGLIA} ORDER BY vCMS_TabPromoProcessiDett._StepCode''
EXEC(@sql)')
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'QUEUESTEPS',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT vCRM_QUEUE_STEPS.CRM_CHIAVETAB, vCRM_QUEUE_STEPS.CRM_DOMINIO{@valore} FROM vCRM_QUEUE_STEPS WHERE vCRM_QUEUE_STEPS.ELIMINATO = 0 {@FILTROTRUST} {@FILTRORICERCHE} {QFILTROGRIGLIA}''
EXEC(@sql)')
GO
INSERT INTO CRM_AMBITI_CUSTOM_QUERY (AMBITO, TIPO_QUERY, SQL_QUERY, ESCAPE_CHAR, ESCAPE_WITH) VALUES (N'QUEUESTEPS', N'INSERT',
N'INSERT INTO CRM_QUEUE_STEPS (CRM_DOMINIO, PercorsoLibreria, Classe, Operazione, Parametri, Type, Step) VALUES ({vCRM_QUEUE_STEPS.CRM_DOMINIO}, {vCRM_QUEUE_STEPS.PercorsoLibreria}, {vCRM_QUEUE_STEPS.Classe}, {vCRM_QUEUE_STEPS.Operazione}, {vCRM_QUEUE_STEPS.Parametri}, {vCRM_QUEUE_STEPS.Type}, {vCRM_QUEUE_STEPS.Step})', N'''', N'''''')
GO

-- Three promos, each on its own process: 4001 runs in June 2030; 4002 (started in debug by its CODICE) and
-- 4003 (started by its _CodPromo) in 2031.
INSERT INTO CMS_TabPromozioni (CRM_CHIAVETAB, CRM_DOMINIO, CODICE, _CodPromo, _CategoriaPromo, _NomePromo, _DataStart, _DataEnd, _IdProcesso, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4001', 1, N'PROMO4001', N'CP4001', N'1', N'Sconto estate', '2030-06-01', '2030-06-30', N'PRC4001;Sconto', N'1', GETDATE())
GO
INSERT INTO CMS_TabPromozioni (CRM_CHIAVETAB, CRM_DOMINIO, CODICE, _CodPromo, _CategoriaPromo, _NomePromo, _DataStart, _DataEnd, _IdProcesso, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4002', 1, N'PROMO4002', N'CP4002', N'2', N'Prova punti', '2031-01-01', '2031-01-31', N'PRC4002;Punti', N'1', GETDATE())
GO
INSERT INTO CMS_TabPromozioni (CRM_CHIAVETAB, CRM_DOMINIO, CODICE, _CodPromo, _CategoriaPromo, _NomePromo, _DataStart, _DataEnd, _IdProcesso, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4003', 1, N'PROMO4003', N'CP4003', N'2', N'Buono inverno', '2031-02-01', '2031-02-28', N'PRC4003;Buono', N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessi (CRM_CHIAVETAB, CRM_DOMINIO, CODICE, _NomeProcesso, UTENTEMODIFICA, DATAMODIFICA) VALUES (N'4001', 1, N'PRC4001', N'Sconto', N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessi (CRM_CHIAVETAB, CRM_DOMINIO, CODICE, _NomeProcesso, UTENTEMODIFICA, DATAMODIFICA) VALUES (N'4002', 1, N'PRC4002', N'Punti', N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessi (CRM_CHIAVETAB, CRM_DOMINIO, CODICE, _NomeProcesso, UTENTEMODIFICA, DATAMODIFICA) VALUES (N'4003', 1, N'PRC4003', N'Buono', N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessiParam (ID, CHIAVETAB, _Nome, _Valore) VALUES (4001, N'4001', N'Percentuale', N'10')
GO
INSERT INTO CMS_TabPromoLibraries (CODICE, _Libreria, _Classe, _Metodo) VALUES (N'LIB4001', N';Interna', N'PROMO', N'OperazioneVariabili')
GO
INSERT INTO CMS_TabPromoLibraries (CODICE, _Libreria, _Classe, _Metodo) VALUES (N'LIB4002', N';Interna', N'PROMO', N'SaveInAmbito')
GO
INSERT INTO CMS_TabPromoLibraries (CODICE, _Libreria, _Classe, _Metodo) VALUES (N'LIB4003', N';Interna', N'PROMO', N'SendSignalRMessage')
GO
-- The steps of each process, from 0; the last hands on to the shared closing step 99 (db/117_gui.sql).
-- PRC4001: the discount is twice the process parameter Percentuale, saved as a promo request named after
-- the workflow's Richiesta, and sent to the user who started it. PRC4002: points are a tenth of the
-- workflow's Importo, saved likewise. PRC4003: renames the request CrmChiavetab after the workflow's Origine.
INSERT INTO CMS_TabPromoProcessiDett (CRM_CHIAVETAB, CRM_DOMINIO, _IdProcesso, _StepCode, _IdLibreria, _Ambito, _ValoreVariabile, _VariabileResult, _VariabileTipo, _JsonParametriCustom, _NextStep1, _NextStep2, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4001', 1, N'PRC4001', 0, N'LIB4001', N'', N'{P:Percentuale} * 2', N'Sconto', N'Double', N'', 1, 1, N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessiDett (CRM_CHIAVETAB, CRM_DOMINIO, _IdProcesso, _StepCode, _IdLibreria, _Ambito, _ValoreVariabile, _VariabileResult, _VariabileTipo, _JsonParametriCustom, _NextStep1, _NextStep2, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4002', 1, N'PRC4001', 1, N'LIB4002', N'RICHIESTEPROMO;Richieste', N'', N'', N'', N'{"0":"Modulo§RICHIESTEPROMO","1":"DataToSave§RICHIESTEPROMO.NOME;{W:Richiesta} sconto {W:Sconto}","2":"HandleWF§false"}', 2, 2, N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessiDett (CRM_CHIAVETAB, CRM_DOMINIO, _IdProcesso, _StepCode, _IdLibreria, _Ambito, _ValoreVariabile, _VariabileResult, _VariabileTipo, _JsonParametriCustom, _NextStep1, _NextStep2, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4003', 1, N'PRC4001', 2, N'LIB4003', N'', N'', N'', N'', N'{"0":"Recipients§","1":"Message§Sconto {W:Sconto} per {W:Richiesta}","2":"Type§1"}', 99, 99, N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessiDett (CRM_CHIAVETAB, CRM_DOMINIO, _IdProcesso, _StepCode, _IdLibreria, _Ambito, _ValoreVariabile, _VariabileResult, _VariabileTipo, _JsonParametriCustom, _NextStep1, _NextStep2, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4004', 1, N'PRC4002', 0, N'LIB4001', N'', N'{W:Importo} / 10', N'Punti', N'Double', N'', 1, 1, N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessiDett (CRM_CHIAVETAB, CRM_DOMINIO, _IdProcesso, _StepCode, _IdLibreria, _Ambito, _ValoreVariabile, _VariabileResult, _VariabileTipo, _JsonParametriCustom, _NextStep1, _NextStep2, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4005', 1, N'PRC4002', 1, N'LIB4002', N'RICHIESTEPROMO;Richieste', N'', N'', N'', N'{"0":"Modulo§RICHIESTEPROMO","1":"DataToSave§RICHIESTEPROMO.NOME;{W:Richiesta} punti {W:Punti}","2":"HandleWF§false"}', 99, 99, N'1', GETDATE())
GO
INSERT INTO CMS_TabPromoProcessiDett (CRM_CHIAVETAB, CRM_DOMINIO, _IdProcesso, _StepCode, _IdLibreria, _Ambito, _ValoreVariabile, _VariabileResult, _VariabileTipo, _JsonParametriCustom, _NextStep1, _NextStep2, UTENTEMODIFICA, DATAMODIFICA)
VALUES (N'4006', 1, N'PRC4003', 0, N'LIB4002', N'RICHIESTEPROMO;Richieste', N'', N'', N'', N'{"0":"Modulo§RICHIESTEPROMO","1":"Chiave§{W:CrmChiavetab}","2":"DataToSave§RICHIESTEPROMO.NOME;{W:Origine} buono","3":"HandleWF§false"}', 99, 99, N'1', GETDATE())
GO

-- Workflows started by saving a record (scope WFEVENTI): on event _Evento (I insert, U update) of scope
-- _Ambito, the promos by code _Workflow "<code>;<text>", with _JsonParametri. A promo request scope
-- RICHIESTEPROMO starts promo CP4003 when a request is added.
CREATE TABLE CRM_WORKFLOWEVENTI (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    _Ambito nvarchar(50) NOT NULL,
    _Evento nvarchar(1) NOT NULL,
    _Workflow nvarchar(255) NOT NULL,
    _JsonParametri nvarchar(max) NULL,
    ELIMINATO int NOT NULL DEFAULT 0
)
GO
CREATE VIEW vCRM_WORKFLOWEVENTI AS SELECT * FROM CRM_WORKFLOWEVENTI
GO
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito) VALUES (N'WFEVENTI', N'Eventi dei workflow')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'WFEVENTI', N'Eventi dei workflow', N'CRM_WORKFLOWEVENTI', N'CRM_WORKFLOWEVENTI')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave) VALUES (N'CRM_WORKFLOWEVENTI', N'WFEVENTI', N'WFEVENTI,0', N'WFEVENTI', N'CRM_CHIAVETAB')
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'WFEVENTI', N'Eventi dei workflow', N'WFEVENTI', N'WFEVENTI', N'{WWFEVENTI}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'WFEVENTI',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT vCRM_WORKFLOWEVENTI.CRM_CHIAVETAB, vCRM_WORKFLOWEVENTI.CRM_DOMINIO{@valore} FROM vCRM_WORKFLOWEVENTI WHERE vCRM_WORKFLOWEVENTI.ELIMINATO = 0 {@FILTROTRUST} {@FILTRORICERCHE} {QFILTROGRIGLIA}''
EXEC(@sql)')
GO

CREATE TABLE RICHIESTEPROMO (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NULL,
    NOME nvarchar(255) NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    UTENTEMODIFICA nvarchar(50) NULL,
    DATAMODIFICA datetime NULL
)
GO
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito) VALUES (N'RICHIESTEPROMO', N'Richieste di promozioni')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'RICHIESTEPROMO', N'Richieste di promozioni', N'RICHIESTEPROMO', N'RICHIESTEPROMO')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave) VALUES (N'RICHIESTEPROMO', N'RICHIESTEPROMO', N'RICHIESTEPROMO,0', N'RICHIESTEPROMO', N'CRM_CHIAVETAB')
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'RICHIESTEPROMO', N'Richieste di promozioni', N'RICHIESTEPROMO', N'RICHIESTEPROMO', N'{WRICHIESTEPROMO}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'RICHIESTEPROMO',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT RICHIESTEPROMO.CRM_CHIAVETAB, RICHIESTEPROMO.CRM_DOMINIO{@valore} FROM RICHIESTEPROMO WHERE RICHIESTEPROMO.ELIMINATO = 0 {@FILTROTRUST} {QFILTROGRIGLIA} ORDER BY RICHIESTEPROMO.CRM_CHIAVETAB''
EXEC(@sql)')
GO
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH)
VALUES (4001, N'RICHIESTEPROMO', N'NOME', 1, N'Nome', N'Nome', N'NVARCHAR', 255, N'TEXTBOX', 150)
GO
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH, INSCHEDA, INFILTRO)
VALUES (4002, N'RICHIESTEPROMO', N'CRM_DOMINIO', 1, N'Dominio', N'Dominio', N'INT', 0, N'TEXTBOX', 0, 0, 0)
GO
INSERT INTO CRM_DEF_RELAZIONI (TABELLA1, TABELLA2, KEY1, KEY2) VALUES (N'RICHIESTEPROMO', N'RICHIESTEPROMO', N'CRM_CHIAVETAB', N'CRM_CHIAVETAB')
GO
INSERT INTO CRM_CONTATORI (AMBITO, CONTATORE) VALUES (N'RICHIESTEPROMO', 4000)
GO
INSERT INTO CRM_WORKFLOWEVENTI (CRM_CHIAVETAB, CRM_DOMINIO, _Ambito, _Evento, _Workflow, _JsonParametri)
VALUES (N'4001', 1, N'RICHIESTEPROMO', N'I', N'CP4003;Buono inverno', N'{"Origine":"richiesta"}')
GO
