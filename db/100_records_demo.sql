-- A new record of CONTATTI gets the owner domain of its user, as RUBRICA's do: the field, not on the form (INSCHEDA 0).
INSERT INTO CRM_DEF_STANDARD_FIELD (id, TABELLA, CODICE, CLASSE, DESCRIZIONE, ETICHETTA, TIPO, LUNGHEZZA, CONTROLLO, WIDTH, INSCHEDA, INFILTRO)
VALUES (10010, N'CONTATTI', N'CRM_DOMINIO', 1, N'Dominio', N'Dominio', N'INT', 0, N'TEXTBOX', 0, 0, 0)
GO
-- An order's edit finds the record of its own table by the key, as a customer's does (070_mixed.sql).
INSERT INTO CRM_DEF_RELAZIONI (TABELLA1, TABELLA2, KEY1, KEY2) VALUES (N'MXORDINI', N'MXORDINI', N'CRM_CHIAVETAB', N'CRM_CHIAVETAB')
GO
