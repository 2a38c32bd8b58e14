-- View detail and save on the CONTATTI grid (grid 1): a view saved by the UX service (2101) and one
-- saved by the other (2102), both of admin, each with one column; a display format of the UX display type
-- 2001 (TBDOMANDAOWNER of 060_gridviews.sql); the view found by its name by the import of the other service.
SET IDENTITY_INSERT TabGriglieACL ON
INSERT INTO TabGriglieACL (id, idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, grCestino, grEsporta,
    grReport, grMenu, grFiltro, grPrint, Proprietario, idDomini, idUtente, CRM_DOMINIO)
VALUES (2101, 1, N'', N'Vista UX da salvare', N'|1|', 0, 0, 0, 0, 0, 0, 0, 0, N'', 0, 3, N'', 1, 1)
INSERT INTO TabGriglieACL (id, idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, grCestino, grEsporta,
    grReport, grMenu, grFiltro, grPrint, Proprietario, idDomini, idUtente, CRM_DOMINIO)
VALUES (2102, 1, N'', N'Vista UT da salvare', N'|1|', 0, 0, 0, 0, 0, 0, 0, 0, N'', 0, 3, N'', 1, 1)
SET IDENTITY_INSERT TabGriglieACL OFF
GO

INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordinamento, ordine) VALUES (2101, N'CONTATTI.NOME', 1, N'Nome', 150, N'', 1)
GO
INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordinamento, ordine) VALUES (2102, N'CONTATTI.NOME', 1, N'Nome', 150, N'', 1)
GO

INSERT INTO TabGriglieFormatoVisua (IdVisua, Valore, Testo, Ordine) VALUES (N'2001', N'compact', N'Griglia compatta', 1)
GO

CREATE PROCEDURE sp_escape_default_GetACLByDescrizione
    @Descrizione nvarchar(255)
AS
BEGIN
    SET NOCOUNT ON
    SELECT a.id, g.menugriglia FROM TabGriglieACL a INNER JOIN TabGriglie g ON g.id = a.idGriglia
    WHERE a.Descrizione = @Descrizione ORDER BY a.id
END
GO

-- A view of MXCLIENTI (070_mixed.sql) named as the sheet the other service's import reads.
INSERT INTO TabGriglieACL (idGriglia, Categoria, Descrizione, utenti, Standard, grInsert, grEdit, grDelete, grCestino, grEsporta,
    grReport, grMenu, grFiltro, grPrint, Proprietario, idDomini, idUtente, CRM_DOMINIO)
SELECT id, N'', N'Clienti da Excel', N'|ALLDOM|', 0, 1, 1, 0, 0, 1, 0, 0, N'', 0, 1, N'', 1, 1 FROM TabGriglie WHERE menugriglia = N'MXCLIENTI'
GO
INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordinamento, ordine)
SELECT id, N'MXCLIENTI.RAGSOC', 1, N'Ragione sociale', 200, N'', 1 FROM TabGriglieACL WHERE Descrizione = N'Clienti da Excel'
GO
INSERT INTO TabGriglieColonne (idACL, campodb, tipovisua, testoheader, widthcol, ordinamento, ordine)
SELECT id, N'MXCLIENTI.CITTA', 1, N'Città', 120, N'', 2 FROM TabGriglieACL WHERE Descrizione = N'Clienti da Excel'
GO
