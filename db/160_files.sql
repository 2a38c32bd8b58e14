-- The file and folder manager (WcfFileManager): each uploaded file's folder (0: none), scope, owner
-- (user and domain), type, flags (Priv: its owner only; Publ: every user) and date, beside the name and
-- content of db/040_newsletter.sql that UX.DownloadFile reads; and the folders, with the same owner and flags.
ALTER TABLE OBJ_UPLOADEDFILES ADD IdFolder int NOT NULL DEFAULT 0
ALTER TABLE OBJ_UPLOADEDFILES ADD Ambito nvarchar(50) NULL
ALTER TABLE OBJ_UPLOADEDFILES ADD IdDominio int NULL
ALTER TABLE OBJ_UPLOADEDFILES ADD IdUtente int NULL
ALTER TABLE OBJ_UPLOADEDFILES ADD FileType nvarchar(100) NULL
ALTER TABLE OBJ_UPLOADEDFILES ADD Priv bit NOT NULL DEFAULT 0
ALTER TABLE OBJ_UPLOADEDFILES ADD Publ bit NOT NULL DEFAULT 0
ALTER TABLE OBJ_UPLOADEDFILES ADD DataInserimento datetime NULL
GO

CREATE TABLE OBJ_FOLDERS (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Descrizione nvarchar(255) NOT NULL,
    IdParent int NOT NULL DEFAULT 0,
    Ambito nvarchar(50) NULL,
    IdDominio int NULL,
    IdUtente int NULL,
    Priv bit NOT NULL DEFAULT 0,
    Publ bit NOT NULL DEFAULT 0
)
GO
