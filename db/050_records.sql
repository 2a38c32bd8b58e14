-- Saving and deleting records and matrix rows (jobs J25-J28, J30) on an address book scope RUBRICA and the demo
-- scope CONTATTI of 010_core.sql: custom save/delete SQL of a scope, matrix rows (CRM_ATTRIBUTI_CODPADRE: one row a matrix line, its cells in
-- CRM_ATTRIBUTIMATVALORE), values of custom fields, and the helper procedures the save asks about fields and tables.

-- Custom SQL of a scope: TIPO_QUERY UPSERT/INSERT/UPDATE replaces the save, DELETE_<Mode> the delete; {KEY} is the
-- record's key, {TABLE.FIELD} a saved value written between ESCAPE_CHAR (ESCAPE_CHAR inside it as ESCAPE_WITH).
CREATE TABLE CRM_AMBITI_CUSTOM_QUERY (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AMBITO nvarchar(50) NOT NULL,
    TIPO_QUERY nvarchar(50) NOT NULL,
    SQL_QUERY nvarchar(max) NULL,
    ESCAPE_CHAR nvarchar(5) NOT NULL DEFAULT '''',
    ESCAPE_WITH nvarchar(5) NOT NULL DEFAULT ''''''
)
GO

-- Values of the custom fields (CRM_ATTRIBUTI, TIPOLOGIA 1), one row a record and field; VALORE_<CODCOLONNA> in language.
CREATE TABLE CRM_ATTRIBUTIVALORE (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TABELLA nvarchar(128) NOT NULL,
    CHIAVETAB nvarchar(255) NOT NULL,
    CODATTRIB nvarchar(128) NOT NULL,
    VALORE nvarchar(max) NULL,
    VALORE_EN nvarchar(max) NULL
)
GO

-- How the key of a table (TABELLA2) is found from the record of a scope's main table (TABELLA1): KEY1 of TABELLA1.
CREATE TABLE CRM_DEF_RELAZIONI (
    TABELLA1 nvarchar(128) NOT NULL,
    TABELLA2 nvarchar(128) NOT NULL,
    KEY1 nvarchar(128) NOT NULL,
    KEY2 nvarchar(128) NOT NULL
)
GO

CREATE PROCEDURE dbo.dsutility_getRelationTable
    @Tabella1 nvarchar(128),
    @Tabella2 nvarchar(128)
AS
BEGIN
    SET NOCOUNT ON
    SELECT KEY1 AS Key1, KEY2 AS Key2 FROM CRM_DEF_RELAZIONI WHERE TABELLA1 = @Tabella1 AND TABELLA2 = @Tabella2
END
GO

-- A field saved that the scope's form doesn't list (e.g. the owner domain): its definition by table and code.
CREATE PROCEDURE dbo.dsutility_getFieldInfoFromCodiceCampo
    @Tabella nvarchar(128),
    @TabellaCollegata nvarchar(128),
    @Campo nvarchar(128)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TABELLA, CODICE, id, TIPO, FORMAT FROM CRM_DEF_STANDARD_FIELD
    WHERE (TABELLA = @Tabella OR TABELLA = @TabellaCollegata) AND CODICE = @Campo
    UNION ALL
    SELECT 'CRM_ATTRIBUTI' AS TABELLA, CODICE, ID AS id, TIPO, FORMAT FROM CRM_ATTRIBUTI
    WHERE (TABELLA = @Tabella OR TABELLA = @TabellaCollegata) AND CODICE = @Campo AND IDPADRE = -1
END
GO

-- A plain address book scope RUBRICA on the table RUBRICA, to add records to: a new record is first inserted with
-- its key alone (the owner domain CRM_DOMINIO follows in the update), then updated with the saved fields.
CREATE TABLE RUBRICA (
    CRM_CHIAVETAB nvarchar(50) NOT NULL PRIMARY KEY,
    CRM_DOMINIO int NULL,
    NOME nvarchar(100) NULL,
    COGNOME nvarchar(100) NULL,
    NASCITA datetime NULL,
    FIGLI int NULL,
    ELIMINATO int NOT NULL DEFAULT 0,
    UTENTEMODIFICA nvarchar(50) NULL,
    DATAMODIFICA datetime NULL
)
GO

INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito, Misto, ReadOnlyFromGSA, Newsletter, Liste, Trust) VALUES (N'RUBRICA', N'Rubrica', 0, 0, 0, 0, 0)
GO
INSERT INTO CRM_MODULI (MODULO, DESCRIZIONE, TABPRINCIPALE, TabPrincipaleEstesa) VALUES (N'RUBRICA', N'Rubrica', N'RUBRICA', N'RUBRICA')
GO
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave, IsEstesa, isFullText)
VALUES (N'RUBRICA', N'RUBRICA', N'RUBRICA,0', N'RUBRICA', N'CRM_CHIAVETAB', 0, 0)
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'RUBRICA', N'Rubrica', N'RUBRICA', N'RUBRICA', N'{WRUBRICA}', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO OBJ_SQL (Nome, [SQL]) VALUES (N'RUBRICA',
N'DECLARE @sql nvarchar(max)
SET @sql = ''SELECT RUBRICA.CRM_CHIAVETAB, RUBRICA.CRM_DOMINIO{@valore} FROM RUBRICA WHERE RUBRICA.CRM_DOMINIO = {SUserDom} {QFILTROGRIGLIA} ORDER BY RUBRICA.CRM_CHIAVETAB''
EXEC(@sql)')
GO
-- Its standard grid view lets everyone delete every record (grDelete 2: physically).
INSERT INTO TabGriglieACL (idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, Proprietario, CRM_DOMINIO)
SELECT id, N'', N'Standard', N'|ALLDOM|', 1, 1, 1, 2, 1, 0 FROM TabGriglie WHERE menugriglia = N'RUBRICA'
GO
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH)
VALUES (1001, N'RUBRICA', N'NOME', 1, N'Nome', N'Nome', N'NVARCHAR', 100, N'TEXTBOX', 150)
GO
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH)
VALUES (1002, N'RUBRICA', N'COGNOME', 1, N'Cognome', N'Cognome', N'NVARCHAR', 100, N'TEXTBOX', 150)
GO
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH)
VALUES (1003, N'RUBRICA', N'NASCITA', 2, N'Data di nascita', N'Nascita', N'DATETIME', 0, N'DATE', 100)
GO
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH)
VALUES (1004, N'RUBRICA', N'FIGLI', 2, N'Numero di figli', N'Figli', N'INT', 0, N'TEXTBOX', 60)
GO
-- A custom field (its values in CRM_ATTRIBUTIVALORE, keyed by CHIAVETAB).
INSERT INTO CRM_DEF_TABELLE_MODULI (NomeTabella, GruppiModulo, OrderGruppiModulo, editablegruppimodulo, CampiChiave, IsEstesa, isFullText)
VALUES (N'CRM_ATTRIBUTI', N'', N'', N'', N'CHIAVETAB', 0, 0)
GO
INSERT INTO CRM_ATTRIBUTI (ID, TABELLA, CODICE, CLASSE, TIPOLOGIA, IDPADRE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, UTENTEMODIFICA, DATAMODIFICA)
VALUES (1006, N'RUBRICA', N'SOPRANNOME', 2, 1, -1, N'Soprannome', N'Soprannome', N'NVARCHAR', 50, N'TEXTBOX', N'admin', GETDATE())
GO
-- The owner domain, saved with every new record; not on the form (INSCHEDA 0).
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH, INSCHEDA, INFILTRO)
VALUES (1005, N'RUBRICA', N'CRM_DOMINIO', 1, N'Dominio', N'Dominio', N'INT', 0, N'TEXTBOX', 0, 0, 0)
GO

INSERT INTO CRM_DEF_RELAZIONI (TABELLA1, TABELLA2, KEY1, KEY2) VALUES (N'RUBRICA', N'RUBRICA', N'CRM_CHIAVETAB', N'CRM_CHIAVETAB')
GO
INSERT INTO CRM_DEF_RELAZIONI (TABELLA1, TABELLA2, KEY1, KEY2) VALUES (N'CONTATTI', N'CONTATTI', N'CRM_CHIAVETAB', N'CRM_CHIAVETAB')
GO
INSERT INTO CRM_CONTATORI (AMBITO, CONTATORE) VALUES (N'RUBRICA', 1000)
GO

-- RUBRICA keeps its records: a physical delete asked of the scope is made a logical one by custom SQL.
INSERT INTO CRM_AMBITI_CUSTOM_QUERY (AMBITO, TIPO_QUERY, SQL_QUERY, ESCAPE_CHAR, ESCAPE_WITH) VALUES (N'RUBRICA', N'DELETE_F',
N'UPDATE RUBRICA SET ELIMINATO = 1, DATAMODIFICA = GETDATE() WHERE CRM_CHIAVETAB = ''{KEY}''', N'''', N'''''')
GO

-- A quick-edit scope on the same table whose update is custom SQL: only the name, with its quotes doubled.
INSERT INTO CRM_AMBITI (CodiceAmbito, DescAmbito, Misto, ReadOnlyFromGSA, Newsletter, Liste, Trust) VALUES (N'RUBRICARAPIDA', N'Rubrica (modifica rapida)', 0, 0, 0, 0, 0)
GO
INSERT INTO TabGriglie (cod, menugriglia, testogriglia, tplscheda, tpledit, sqlgriglia, tipoconn, tipoDb, strconn, colchiave, numrecord, paginatura)
VALUES (N'mygriglia', N'RUBRICARAPIDA', N'Rubrica (modifica rapida)', N'RUBRICA', N'RUBRICA', N'', N'D', 1, N'', N'CRM_CHIAVETAB', 50, 1)
GO
INSERT INTO CRM_AMBITI_CUSTOM_QUERY (AMBITO, TIPO_QUERY, SQL_QUERY, ESCAPE_CHAR, ESCAPE_WITH) VALUES (N'RUBRICARAPIDA', N'UPDATE',
N'UPDATE RUBRICA SET NOME = {RUBRICA.NOME}, DATAMODIFICA = GETDATE() WHERE CRM_CHIAVETAB = ''{KEY}''', N'''', N'''''')
GO
