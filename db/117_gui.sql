-- The front end's part, run by its stand-in stubs/Gui at GUIAppURL.
-- The runs of the queue: every run of type PROMO starts with StartPromo (step 0), which turns the run to
-- its first process (steps from 0); the shared step 99 ('*') closes a process (ClosePromo: its queued
-- rows are deleted, the run turns to the next process at step 0, or back to PROMO at step 100), and
-- Close ends the run (step 1000). These steps take the request alone, so their Parametri is empty.
INSERT INTO CRM_QUEUE_STEPS (CRM_DOMINIO, PercorsoLibreria, Classe, Operazione, Parametri, Type, Step) VALUES (1, N'', N'PROMO', N'StartPromo', N'[]', N'PROMO', 0)
GO
INSERT INTO CRM_QUEUE_STEPS (CRM_DOMINIO, PercorsoLibreria, Classe, Operazione, Parametri, Type, Step) VALUES (1, N'', N'PROMO', N'ClosePromo', N'[]', N'*', 99)
GO
INSERT INTO CRM_QUEUE_STEPS (CRM_DOMINIO, PercorsoLibreria, Classe, Operazione, Parametri, Type, Step) VALUES (1, N'', N'', N'Close', N'[]', N'PROMO', 100)
GO
-- ClosePromo reads the queued rows' keys as CODICE.
ALTER VIEW vCRM_QUEUE_STEPS AS SELECT *, CRM_CHIAVETAB AS CODICE FROM CRM_QUEUE_STEPS
GO

-- The promotions' log (scope PROMOLOG, written by PromoQueueFunctions.WriteLog through its custom INSERT):
-- the run's step list, the JSON logged, the current step and the run's process.
CREATE TABLE CMS_TabPromoLog (
    CRM_CHIAVETAB int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    _StepList nvarchar(max) NULL,
    _JsonParams nvarchar(max) NULL,
    _CurrentStep int NULL,
    _Process nvarchar(255) NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    DATAMODIFICA datetime NULL DEFAULT (getdate())
)
GO
CREATE VIEW vCMS_TabPromoLog AS SELECT * FROM CMS_TabPromoLog
GO
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito) VALUES (N'PROMOLOG', N'Log delle promozioni')
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'PROMOLOGMOD', N'Log delle promozioni', N'CMS_TabPromoLog', N'CMS_TabPromoLog')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave) VALUES (N'CMS_TabPromoLog', N'PROMOLOGMOD', N'PROMOLOGMOD,0', N'PROMOLOGMOD', N'CRM_CHIAVETAB')
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'PROMOLOG', N'Log delle promozioni', N'PROMOLOGMOD', N'PROMOLOGMOD', N'{WPROMOLOG}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'PROMOLOG',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT vCMS_TabPromoLog.CRM_CHIAVETAB, vCMS_TabPromoLog.CRM_DOMINIO{@valore} FROM vCMS_TabPromoLog WHERE vCMS_TabPromoLog.ELIMINATO = 0 {@FILTROTRUST} {@FILTRORICERCHE} {QFILTROGRIGLIA} ORDER BY vCMS_TabPromoLog.CRM_CHIAVETAB''
EXEC(@sql)')
GO
INSERT INTO CRM_AMBITI_CUSTOM_QUERY (AMBITO, TIPO_QUERY, SQL_QUERY, ESCAPE_CHAR, ESCAPE_WITH) VALUES (N'PROMOLOG', N'INSERT',
N'INSERT INTO CMS_TabPromoLog (CRM_DOMINIO, _StepList, _JsonParams, _CurrentStep, _Process) VALUES ({vCMS_TabPromoLog.CRM_DOMINIO}, {vCMS_TabPromoLog._StepList}, {vCMS_TabPromoLog._JsonParams}, {vCMS_TabPromoLog._CurrentStep}, {vCMS_TabPromoLog._Process})', N'''', N'''''')
GO

-- The events of the front end (WcfDatiInLingua.getHtmlScheda shows the form EVENTIMOD of record 13).
CREATE TABLE TabEventi (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NOT NULL,
    TITOLO nvarchar(255) NULL,
    LUOGO nvarchar(255) NULL,
    DATAEVENTO datetime NULL,
    ELIMINATO int NOT NULL DEFAULT 0
)
GO
INSERT INTO TabEventi (CRM_CHIAVETAB, CRM_DOMINIO, TITOLO, LUOGO, DATAEVENTO) VALUES (N'13', 1, N'Fiera del mobile', N'Milano', '2030-04-08 09:30:00')
GO
