-- Form (scheda) layout: the form files of a module group per domain/group/user (TabGriglieSchedeFile,
-- 0/0/0 = for everyone), their HTML (OBJ_TEMPLATE.PRJ, by file name without extension) and the field
-- functions of a form file (JsFunzioniCampi, by NomeFilePrj = file name with .prj). Demo: a header and one
-- module for the module group CONTATTI (ids 5000-5999).

CREATE TABLE TabGriglieSchedeFile (
    id int NOT NULL PRIMARY KEY,
    ID_DOMINIO int NOT NULL DEFAULT 0,
    ID_GRUPPO int NOT NULL DEFAULT 0,
    ID_UTENTE int NOT NULL DEFAULT 0,
    GruppiModulo nvarchar(255) NOT NULL,
    NomeFile nvarchar(255) NOT NULL,
    Titolo nvarchar(255) NOT NULL DEFAULT N'',
    IsPrincipale int NOT NULL DEFAULT 0,
    ordine int NOT NULL DEFAULT 0,
    ELIMINATO int NOT NULL DEFAULT 0
)
GO

CREATE TABLE OBJ_TEMPLATE (
    NomeFile nvarchar(255) NOT NULL,
    ID_DOMINIO int NOT NULL DEFAULT 0,
    ID_GRUPPO int NOT NULL DEFAULT 0,
    ID_UTENTE int NOT NULL DEFAULT 0,
    Cartella nvarchar(255) NOT NULL DEFAULT N'',
    PRJ nvarchar(max) NULL,
    [XML] nvarchar(max) NULL,
    DATAMODIFICA datetime NULL,
    UTENTEMODIFICA nvarchar(50) NULL,
    Eliminato int NOT NULL DEFAULT 0
)
GO

CREATE TABLE JsFunzioniCampi (
    id int NOT NULL PRIMARY KEY,
    NomeFilePrj nvarchar(255) NOT NULL,
    IdCampo nvarchar(255) NOT NULL,
    Evento nvarchar(50) NOT NULL,
    NomeFunzione nvarchar(255) NOT NULL,
    CodiceFunzioneJs nvarchar(max) NULL
)
GO

INSERT INTO TabGriglieSchedeFile (id, ID_DOMINIO, ID_GRUPPO, ID_UTENTE, GruppiModulo, NomeFile, Titolo, IsPrincipale, ordine, ELIMINATO)
VALUES (5001, 0, 0, 0, N'CONTATTI', N'SKD5001_TESTATA.xml', N'Contatto', 1, 1, 0)
GO
INSERT INTO TabGriglieSchedeFile (id, ID_DOMINIO, ID_GRUPPO, ID_UTENTE, GruppiModulo, NomeFile, Titolo, IsPrincipale, ordine, ELIMINATO)
VALUES (5002, 0, 0, 0, N'CONTATTI', N'SKD5002_RECAPITI.xml', N'Recapiti', 0, 2, 0)
GO

INSERT INTO OBJ_TEMPLATE (NomeFile, ID_DOMINIO, ID_GRUPPO, ID_UTENTE, Cartella, PRJ, DATAMODIFICA, UTENTEMODIFICA, Eliminato)
VALUES (N'SKD5001_TESTATA', 0, 0, 0, N'', N'<label for="NOME">Nome</label><input id="NOME" type="text"/><label for="COGNOME">Cognome</label><input id="COGNOME" type="text"/>', GETDATE(), N'admin', 0)
GO
INSERT INTO OBJ_TEMPLATE (NomeFile, ID_DOMINIO, ID_GRUPPO, ID_UTENTE, Cartella, PRJ, DATAMODIFICA, UTENTEMODIFICA, Eliminato)
VALUES (N'SKD5002_RECAPITI', 0, 0, 0, N'', N'<label for="EMAIL">E-mail</label><input id="EMAIL" type="email"/><label for="CITTA">Città</label><input id="CITTA" type="text"/>', GETDATE(), N'admin', 0)
GO

INSERT INTO JsFunzioniCampi (id, NomeFilePrj, IdCampo, Evento, NomeFunzione, CodiceFunzioneJs)
VALUES (5001, N'SKD5002_RECAPITI.prj', N'EMAIL', N'change', N'emailMinuscola', N'function emailMinuscola(el) {
el.value = el.value.toLowerCase(); }')
GO
