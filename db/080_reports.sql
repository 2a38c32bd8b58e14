-- Reports, geo and promotion workflows (J33, J34, J42, J43, J47).

-- J33 document reports: the query of a report ({QROW} = the document's key) and its RDLC file under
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

-- Shops (scope PUNTIVENDITA): the data of the Crystal report (J34) and the map (J42/J43).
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

-- J34 Crystal reports (scope REPORT): one row a report (CODICE, _FileName, _Title, _Ambito "<scope>;<text>",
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

-- J42/J43 geo (on DataConnOBJ): addresses already geocoded (Obj_GeoMap, by table/scope and object) and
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
