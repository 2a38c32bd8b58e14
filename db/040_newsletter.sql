-- Newsletter jobs and the uploaded files of UX.DownloadFile: templates, special fields,
-- drafts, the send queue (read by the outside mailer), link rewriting, the mailer's delivery log and
-- the per-recipient rows it writes, blocked addresses; the procedure listing the merge fields of a module.

CREATE TABLE CRM_CAMPI_BARCODE (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TABELLA nvarchar(100) NULL,
    CODICE nvarchar(100) NULL,
    DESCRIZIONE nvarchar(255) NULL,
    ETICHETTA nvarchar(255) NULL,
    CONTROLLO nvarchar(50) NULL,
    INLINGUA int NOT NULL DEFAULT 0
)
GO

CREATE TABLE NewsletterBottoniMessaggio (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Ambito nvarchar(50) NOT NULL,
    Descrizione nvarchar(255) NULL,
    Etichetta nvarchar(max) NULL
)
GO

CREATE TABLE NewsletterTemplate (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NomeTemplate nvarchar(255) NULL,
    CodiceTemplate nvarchar(max) NULL,
    Estendi int NOT NULL DEFAULT 0,
    IdDomini nvarchar(max) NULL,
    IdListe nvarchar(max) NULL,
    IdUtente int NULL,
    CRM_DOMINIO int NULL
)
GO

CREATE TABLE NewsletterBozze (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    subj nvarchar(255) NULL,
    fromfield nvarchar(255) NULL,
    fromname nvarchar(255) NULL,
    ReplyTo nvarchar(255) NULL,
    message nvarchar(max) NULL,
    datains datetime NULL,
    Package nvarchar(255) NULL,
    status nvarchar(20) NULL,
    iduser int NULL,
    allegato nvarchar(max) NULL,
    Filtro nvarchar(max) NULL,
    Campi nvarchar(max) NULL,
    Ambito nvarchar(50) NULL,
    IdLista nvarchar(max) NULL,
    IdTemplate nvarchar(50) NULL,
    CampoMail nvarchar(max) NULL
)
GO

CREATE TABLE NewsletterMessaggi (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    subj nvarchar(255) NULL,
    fromfield nvarchar(255) NULL,
    fromname nvarchar(255) NULL,
    ReplyTo nvarchar(255) NULL,
    message nvarchar(max) NULL,
    datains datetime NULL,
    datainvio datetime NULL,
    status nvarchar(20) NULL,
    sent int NOT NULL DEFAULT 0,
    iduser int NULL,
    allegato nvarchar(max) NULL,
    Filtro nvarchar(max) NULL,
    Campi nvarchar(max) NULL,
    FlagProva int NOT NULL DEFAULT 0,
    Package nvarchar(255) NULL,
    IdDraft int NULL,
    NumUtenti int NULL
)
GO

CREATE TABLE NewsletterListeMessaggi (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    messageid int NOT NULL,
    listid int NULL,
    CodiceAmbito nvarchar(50) NULL,
    ChiaviTab nvarchar(max) NULL,
    entered datetime NULL,
    modified datetime NULL
)
GO

CREATE TABLE NewsletterLinkRewrite (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Link nvarchar(max) NULL,
    TxtLink nvarchar(max) NULL,
    Mittente nvarchar(50) NULL,
    IdMessaggio int NULL,
    IdLista int NULL
)
GO

CREATE TABLE OBJ_URL_REWRITE (
    idUrl int NOT NULL PRIMARY KEY,
    CountClick int NOT NULL DEFAULT 0
)
GO

CREATE TABLE NewsletterUtentiMessaggi (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MessageId int NOT NULL,
    Email nvarchar(255) NULL,
    status nvarchar(20) NULL
)
GO

CREATE TABLE hm_deliverylog (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    deliverymexid int NULL,
    deliveryto nvarchar(255) NULL,
    deliverysubject nvarchar(255) NULL,
    deliverytime datetime NULL,
    deliveryerror nvarchar(max) NULL
)
GO

CREATE TABLE OBJ_BLOCKED_MAIL (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MailAddress nvarchar(255) NOT NULL
)
GO

CREATE TABLE OBJ_UPLOADEDFILES (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FileName nvarchar(255) NULL,
    FileContent varbinary(max) NULL
)
GO

-- The fields of a module (@Modulo = '%|<module>|%', matched on GruppiModulo as the attribute reads do)
-- that a mail can merge: enabled, top-level, visible to the domain @UserDom. FORMAT 'EML' marks addresses.
CREATE PROCEDURE dsschede_GetFieldsEnabledForEMail
    @Modulo nvarchar(255),
    @UserDom int,
    @NomeFile nvarchar(255) = ''
AS
SELECT fieldName, ID, TABELLA, CODICE, DESCRIZIONE, ETICHETTA AS Etichetta, TIPO, CONTROLLO, FORMAT
FROM (
    SELECT (CASE WHEN DEF.IsEstesa = 1 THEN '[v' ELSE '[' END + FLD.TABELLA + '.' + FLD.CODICE + ']') AS fieldName,
        FLD.ID, FLD.TABELLA, FLD.CODICE, FLD.DESCRIZIONE, FLD.ETICHETTA, FLD.TIPO, FLD.CONTROLLO, FLD.FORMAT
    FROM CRM_DEF_STANDARD_FIELD FLD
    LEFT JOIN CRM_DEF_TABELLE_MODULI DEF ON FLD.TABELLA = DEF.Nometabella
    WHERE ('|' + GruppiModulo + '|' LIKE @Modulo) AND FLD.ATTIVATO = 1 AND FLD.IDPADRE <= 0
        AND (FLD.DOMINI LIKE '%*%' OR ',' + FLD.DOMINI + ',' LIKE '%,' + CAST(@UserDom AS varchar(10)) + ',%')
    UNION ALL
    SELECT (CASE WHEN DEF.IsEstesa = 1 THEN '[v' ELSE '[' END + ATTR.TABELLA + '.' + ATTR.CODICE + ']') AS fieldName,
        ATTR.ID, 'CRM_ATTRIBUTI' AS TABELLA, ATTR.CODICE, ATTR.DESCRIZIONE, ATTR.ETICHETTA, ATTR.TIPO, ATTR.CONTROLLO, ATTR.FORMAT
    FROM CRM_ATTRIBUTI ATTR
    LEFT JOIN CRM_DEF_TABELLE_MODULI DEF ON ATTR.TABELLA = DEF.Nometabella
    WHERE ('|' + GruppiModulo + '|' LIKE @Modulo) AND ATTR.ATTIVATO = 1 AND ATTR.IDPADRE <= 0
        AND (ATTR.DOMINI LIKE '%*%' OR ',' + ATTR.DOMINI + ',' LIKE '%,' + CAST(@UserDom AS varchar(10)) + ',%')
) CAMPI
ORDER BY ETICHETTA
GO

-- The special fields offered by the mail editor besides the module fields.
INSERT INTO CRM_CAMPI_BARCODE (TABELLA, CODICE, DESCRIZIONE, ETICHETTA, CONTROLLO, INLINGUA)
VALUES (N'CRM_CAMPI_BARCODE', N'Barcode', N'Barcode of the record key', N'Barcode', N'BARCODE', 0)
GO
