-- Account jobs: passwords (J04), access log and OTP (J05), self sign-up (J06), cache links (J09),
-- navigation menu (J15). Users of the account tests are in domain 1, SIDs ACC0…01–05, passwords
-- secret1–secret5 stored as General.EncryptPassword makes them (Base64 of the MD5).

-- J05: access log and OTP codes (WcfLogin.LogAccess writes, ValidateOtp reads and marks used; 5 minutes valid).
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
