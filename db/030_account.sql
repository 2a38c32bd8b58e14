-- Account jobs: passwords, access log and OTP, self sign-up, cache links,
-- navigation menu. Users of the account tests are in domain 1, SIDs ACC0…01–05, passwords
-- secret1–secret5 stored as General.EncryptPassword makes them (Base64 of the MD5).

-- Users whose passwords the tests change.
INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_PASSWD, USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_MENUINITIAL,
    UTENTEMODIFICA, DATAMODIFICA, DATAEDITPASSWORD)
VALUES (1, N'', 0, 0, N'DM', 1, N'acct.update', N'5S2YxFmBmhF3WTbY37t5KQ==', N'ACC00000000000000000000000000001',
    N'Ugo', N'Update', N'update@account.test', N'', 1, N'', N'admin', GETDATE(), GETDATE())
GO
INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_PASSWD, USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_MENUINITIAL,
    UTENTEMODIFICA, DATAMODIFICA, DATAEDITPASSWORD)
VALUES (1, N'', 0, 0, N'DM', 1, N'acct.reset', N'5Uz7NxT3bO3UsniJ4fahdA==', N'ACC00000000000000000000000000002',
    N'Rita', N'Reset', N'reset@account.test', N'', 1, N'', N'admin', GETDATE(), GETDATE())
GO
INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_PASSWD, USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_MENUINITIAL,
    UTENTEMODIFICA, DATAMODIFICA, DATAEDITPASSWORD)
VALUES (1, N'', 0, 0, N'DM', 1, N'acct.byname', N'7kF1CizYem/d2J2HYKU0Xg==', N'ACC00000000000000000000000000003',
    N'Bruno', N'Byname', N'byname@account.test', N'', 1, N'', N'admin', GETDATE(), GETDATE())
GO

-- Access log and OTP codes (WcfLogin.LogAccess writes, ValidateOtp reads and marks used; 5 minutes valid).
CREATE TABLE CRM_UX_LOG_ACCESSI (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserSid nvarchar(50) NULL,
    UserName nvarchar(255) NULL,
    IpAddress nvarchar(50) NULL,
    OTP nvarchar(50) NULL,
    OtpUsed bit NOT NULL DEFAULT 0,
    TimeStamp datetime NOT NULL DEFAULT GETDATE()
)
GO

INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_PASSWD, USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_MENUINITIAL,
    UTENTEMODIFICA, DATAMODIFICA, DATAEDITPASSWORD)
VALUES (1, N'', 0, 0, N'DM', 1, N'acct.otp', N'v+amXV2IYMu5oH5WqKEhtw==', N'ACC00000000000000000000000000004',
    N'Otto', N'Otp', N'otp@account.test', N'', 1, N'', N'admin', GETDATE(), GETDATE())
GO

-- An OTP of 2020, long expired.
INSERT INTO CRM_UX_LOG_ACCESSI (UserSid, UserName, IpAddress, OTP, OtpUsed, TimeStamp)
VALUES (N'ACC00000000000000000000000000004', N'acct.otp', N'127.0.0.1', N'202001010000', 0, '2020-01-01 00:00:00')
GO

-- Customers/suppliers register; SignUp refuses a VAT number (PARTITAIVA) already held here.
CREATE TABLE ANAGRAFICACF (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RAGIONESOCIALE nvarchar(255) NULL,
    PARTITAIVA nvarchar(20) NULL,
    CODFISCALE nvarchar(20) NULL,
    INDIRIZZO nvarchar(255) NULL,
    CAP nvarchar(10) NULL,
    CITTA nvarchar(100) NULL,
    PROVINCIA nvarchar(50) NULL,
    EMAIL nvarchar(255) NULL
)
GO

-- Mail templates by code; vDRKMAIL is what SignUp reads (_Code, _Subject, _Message with {USER_…} placeholders).
CREATE TABLE DRKMAIL (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CODICE nvarchar(50) NOT NULL,
    OGGETTO nvarchar(255) NULL,
    MESSAGGIO nvarchar(max) NULL
)
GO

CREATE VIEW vDRKMAIL AS
SELECT ID AS _Id, CODICE AS _Code, OGGETTO AS _Subject, MESSAGGIO AS _Message FROM DRKMAIL
GO

INSERT INTO ANAGRAFICACF (RAGIONESOCIALE, PARTITAIVA, CODFISCALE, INDIRIZZO, CAP, CITTA, PROVINCIA, EMAIL)
VALUES (N'Cliente Esistente Srl', N'01234567890', N'01234567890', N'Via Roma 1', N'00100', N'Roma', N'RM', N'info@esistente.test')
GO

INSERT INTO DRKMAIL (CODICE, OGGETTO, MESSAGGIO)
VALUES (N'REGISTRATION', N'Benvenuto',
    N'<html><body>Gentile {USER_NOME} {USER_COGNOME},<br/>la registrazione di {USER_RAGSOC} (P.IVA {USER_PIVA}, C.F. {USER_CODFISCALE}) è avvenuta: accedi con {USER_EMAIL}.</body></html>')
GO

-- Scopes whose cached data is dropped with the main scope (WcfUtil.ResetCache).
CREATE TABLE CRM_AMBITI_CACHE (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AMBITO_MAIN nvarchar(50) NOT NULL,
    AMBITO_LINKED nvarchar(50) NOT NULL
)
GO

INSERT INTO CRM_AMBITI_CACHE (AMBITO_MAIN, AMBITO_LINKED) VALUES (N'CLIENTI', N'CONTATTI')
GO

-- Navigation menu (MenuUX.GetMenuUX). Entries: IdPadre -1 = root; TipoMenu S static, D dynamic
-- (one entry per row of its D parameter's SQL, TestoVisualizzato then names a column); Condizioni a VB
-- Boolean expression with {SSuperUser}/{SUserId}, compiled at run time. Parameters: Tipo Q query string,
-- D the SQL of a dynamic entry. ACL rows: TypeEntity USR/GRP/DOM, IdEntity the user, group or domain id;
-- an entry named by any ACL row is shown only if the first match (user, group, domain) enables it.
CREATE TABLE CRM_UX_MENU (
    Id int NOT NULL PRIMARY KEY,
    IdPadre int NOT NULL DEFAULT -1,
    Nome nvarchar(100) NOT NULL,
    TestoVisualizzato nvarchar(255) NULL,
    Icona nvarchar(255) NULL,
    Link nvarchar(500) NULL,
    TipoMenu nvarchar(1) NOT NULL DEFAULT 'S',
    Condizioni nvarchar(max) NULL,
    Ordine int NOT NULL DEFAULT 0
)
GO

CREATE TABLE CRM_UX_MENU_PARAM (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IdMenu int NOT NULL,
    Tipo nvarchar(1) NOT NULL,
    Campo nvarchar(100) NULL,
    Valore nvarchar(max) NULL
)
GO

CREATE TABLE CRM_UX_MENU_ACL (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IdMenu int NOT NULL,
    TypeEntity nvarchar(3) NOT NULL,
    IdEntity int NOT NULL,
    Enabled bit NOT NULL DEFAULT 1
)
GO

INSERT INTO CRM_UX_MENU (Id, IdPadre, Nome, TestoVisualizzato, Icona, Link, TipoMenu, Condizioni, Ordine) VALUES
    (1, -1, N'Anagrafiche', N'Anagrafiche', N'fa-address-book', N'', N'S', NULL, 1),
    (2, 1, N'Clienti', N'{{MNU_CLIENTI}}', N'fa-user', N'Griglia.aspx', N'S', N'', 1),
    (3, 1, N'Fornitori', N'Fornitori', N'fa-truck', N'Griglia.aspx', N'S', N'', 2),
    (4, -1, N'Amministrazione', N'Amministrazione', N'fa-cog', N'', N'S', N'{SSuperUser} = 1', 2),
    (5, 4, N'Utenti', N'Utenti', N'fa-users', N'Utenti.aspx', N'S', NULL, 1),
    (6, -1, N'ModelliMail', N'_Subject', N'fa-envelope', N'ModelloMail.aspx', N'D', NULL, 3)
GO

INSERT INTO CRM_UX_MENU_PARAM (IdMenu, Tipo, Campo, Valore) VALUES
    (2, N'Q', N'ambito', N'CLIENTI'),
    (3, N'Q', N'ambito', N'FORNITORI'),
    (6, N'D', N'', N'SELECT _Code, _Subject FROM vDRKMAIL ORDER BY _Code'),
    (6, N'Q', N'codice', N'{@_Code}')
GO

-- Suppliers: hidden from group 7, shown to the rest of domain 1.
INSERT INTO CRM_UX_MENU_ACL (IdMenu, TypeEntity, IdEntity, Enabled) VALUES
    (3, N'GRP', 7, 0),
    (3, N'DOM', 1, 1)
GO

-- A user of group 7, not a super user.
INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_PASSWD, USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_MENUINITIAL,
    UTENTEMODIFICA, DATAMODIFICA, DATAEDITPASSWORD)
VALUES (1, N'7', 0, 0, N'DM', 1, N'acct.menu', N'vuKZNGJ9ferbTk1br5I61w==', N'ACC00000000000000000000000000005',
    N'Mina', N'Menu', N'menu@account.test', N'', 1, N'', N'admin', GETDATE(), GETDATE())
GO
