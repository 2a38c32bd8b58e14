-- OTP through Twilio Verify (stubs/WebApis): a user not yet active whose TOTP factor the tests register
-- (RegisterTotp keeps its sid in USER_NOTE), verify (VerifyOtp activates the user) and check (ValidateOtp,
-- ResetUserPasswordByName). Password secret4, as General.EncryptPassword stores it.
INSERT INTO CRM_UTENTI (USER_DOMINIO, USER_GRUPPO, USER_SUPER, USER_ADMIN, USER_ADMIN_TYPE, USER_LEVEL, USER_LOGIN,
    USER_PASSWD, USER_SID, USER_NOME, USER_COGNOME, USER_EMAIL, USER_NOTE, USER_ATTIVO, USER_MENUINITIAL,
    UTENTEMODIFICA, DATAMODIFICA, DATAEDITPASSWORD)
VALUES (1, N'', 0, 0, N'DM', 1, N'acct.totp', N'v+amXV2IYMu5oH5WqKEhtw==', N'TOTP0000000000000000000000000013',
    N'Tea', N'Totp', N'totp@account.test', N'', 0, N'', N'admin', GETDATE(), GETDATE())
GO
