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
