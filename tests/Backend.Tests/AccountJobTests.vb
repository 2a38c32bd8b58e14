Imports System.Web.Script.Serialization

'Account jobs through the program's start: passwords (J04), access log and OTP (J05), sign-up (J06),
'settings (J07), client error log (J08), cache reset (J09), navigation menu (J15), e-mail (J36).
'No SMTP server runs here: the mails fail, are logged in CRM_LOG, and the operations answer as the code does.
'Users and rows come from db/030_account.sql (SIDs ACC0…01–05, passwords secret1–secret5).
<Collection("start")>
Public Class AccountJobTests

    Private Const AdminSid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private Const UpdateSid As String = "ACC00000000000000000000000000001"
    Private Const ResetSid As String = "ACC00000000000000000000000000002"
    Private Const OtpSid As String = "ACC00000000000000000000000000004"
    Private Const MenuSid As String = "ACC00000000000000000000000000005"
    Private ReadOnly app As StartFixture
    Private ReadOnly json As New JavaScriptSerializer

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'The "<operation>Result" of a call with the named values as its wrapped JSON body, after checking it answered 200.
    Private Function Call_(service As String, operation As String, ParamArray nameValues() As Object) As Object
        Dim body As New Dictionary(Of String, Object)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            body(nameValues(i)) = nameValues(i + 1)
        Next
        Dim r As Tuple(Of Integer, String) = app.Post(service, operation, json.Serialize(body))
        Assert.True(r.Item1 = 200, r.Item2)
        Return json.DeserializeObject(r.Item2)(operation & "Result")
    End Function

    Private Function Sid(user As String, password As String) As Object
        Return Call_("WcfLogin", "getSIDUtente", "UserName", user, "Passwd", password, "SessionID", "s")
    End Function

    <Fact>
    Public Sub J04_CreatePasswordTakesCharactersOfTheTwoStrings()
        Dim psw As String = Call_("WcfLogin", "CreatePassword", "UserSID", "", "Str1", "abcdefghijKLM", "Str2", "0123456789", "NumCiclo", 20, "NumCharPsw", 6)
        Assert.Equal(6, psw.Length)
        Assert.True(psw.All(Function(c) "abcdefghij0123456789".Contains(c)), psw)
    End Sub

    <Fact>
    Public Sub J04_UpdateUserPasswordNeedsTheOldOne()
        Assert.Equal("ERR: Wrong user/password", Call_("WcfLogin", "UpdateUserPassword", "UserSid", UpdateSid, "OldPass", "wrong", "NewPass", "new1"))
        Assert.Equal(UpdateSid, Sid("acct.update", "secret1"))
        Assert.Equal("OK", Call_("WcfLogin", "UpdateUserPassword", "UserSid", UpdateSid, "OldPass", "secret1", "NewPass", "new1"))
        Assert.Equal(UpdateSid, Sid("acct.update", "new1"))
        Assert.Null(Sid("acct.update", "secret1"))
    End Sub

    <Fact>
    Public Sub J04_ResetUserPasswordAnswersTheNewPasswordForTheUsersMail()
        Assert.Equal("ERR: Wrong user/mail", Call_("WcfLogin", "ResetUserPassword", "UserSid", ResetSid, "Mail", "other@account.test"))
        Dim psw As String = Call_("WcfLogin", "ResetUserPassword", "UserSid", ResetSid, "Mail", "reset@account.test")
        Assert.Equal(15, psw.Length)
        Assert.Equal(ResetSid, Sid("acct.reset", psw))
        Assert.Null(Sid("acct.reset", "secret2"))
    End Sub

    <Fact>
    Public Sub J04_ResetUserPasswordByNameChecksNameMailAndOtp()
        Assert.Equal("ERR: Wrong user/mail", Call_("WcfLogin", "ResetUserPasswordByName", "UserName", "acct.byname", "Mail", "other@account.test", "Otp", "", "OtpMode", ""))
        Assert.Equal("ERR:OtpNotFound", Call_("WcfLogin", "ResetUserPasswordByName", "UserName", "acct.byname", "Mail", "byname@account.test", "Otp", "1", "OtpMode", "DEBUG"))
        Assert.NotNull(Sid("acct.byname", "secret3"))
        'The mail with the new password fails without an SMTP server; the reset stands and answers the password.
        Dim psw As String = Call_("WcfLogin", "ResetUserPasswordByName", "UserName", "acct.byname", "Mail", "byname@account.test", "Otp", "", "OtpMode", "")
        Assert.Equal(15, psw.Length)
        Assert.NotNull(Sid("acct.byname", psw))
        Assert.Null(Sid("acct.byname", "secret3"))
    End Sub

    <Fact>
    Public Sub J04_GetCryptedStringIsTheStoredPasswordHash()
        Assert.Equal("5S2YxFmBmhF3WTbY37t5KQ==", Call_("WcfDatiInLingua", "GetCryptedString", "UserSID", "", "str", "secret1"))
    End Sub

    <Fact>
    Public Sub J05_DebugOtpOfTheAccessLogIsValidOnce()
        Dim before As String = Now.ToString("yyyyMMddHHmm")
        Assert.Equal("OK", Call_("WcfLogin", "LogAccess", "UserSid", OtpSid, "UserName", "acct.otp", "OtpMode", "debug", "IpAddress", "10.0.0.1"))
        Dim after As String = Now.ToString("yyyyMMddHHmm")
        Dim otp As String = before
        If Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", before, "OtpMode", "DEBUG") <> "OK" Then
            otp = after
            Assert.Equal("OK", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", after, "OtpMode", "DEBUG"))
        End If
        Assert.Equal("ERR:OtpAlreadyUsed", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", otp, "OtpMode", "DEBUG"))
        Assert.Equal("OK", Call_("WcfLogin", "VerifyOtp", "OtpMode", "DEBUG", "UserSid", OtpSid, "FactorSid", "", "Otp", otp))
    End Sub

    <Fact>
    Public Sub J05_OtpRefusedWhenUnknownExpiredOrOfAnotherMode()
        Assert.Equal("ERR:UserNotFound", Call_("WcfLogin", "LogAccess", "UserSid", "unknown", "UserName", "x", "OtpMode", "", "IpAddress", ""))
        Assert.Equal("ERR:OtpNotFound", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", "000000000000", "OtpMode", "DEBUG"))
        Assert.Equal("ERR:OtpExpired", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", "202001010000", "OtpMode", "DEBUG"))
        Assert.Equal("ERR:UnknownMethod", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", "202001010000", "OtpMode", "debug"))
    End Sub

    Private Function SignUp(email As String, partitaIva As String) As Object
        Return Call_("WcfLogin", "SignUp", "Nome", "Sara", "Cognome", "Nuova", "Email", email, "Cellulare", "3331234567",
                     "Password", "pw-signup", "Attivo", True, "PartitaIva", partitaIva, "CodFiscale", "NVOSRA80A01H501X",
                     "RagioneSociale", "Nuova Srl", "Indirizzo", "Via Po 2", "Cap", "10100", "Citta", "Torino", "Provincia", "TO")
    End Function

    <Fact>
    Public Sub J06_SignUpMakesADomainAndAUserThatLogsIn()
        Dim newSid As String = SignUp("sara@signup.test", "11111111111")
        Assert.Matches("^[0-9A-F]{32}$", newSid)
        Assert.Equal(newSid, Sid("sara@signup.test", "pw-signup"))
        Dim user As String = app.Post("WcfLogin", "getDatiUtenteBySID", "{""UserSID"":""" & newSid & """}").Item2
        Assert.Contains("""USER_EMAIL"":""sara@signup.test""", user)
        Assert.Matches("""USER_DOMINIO"":([2-9]|\d\d+),", user)
        Assert.Equal("EMAILERR", SignUp("sara@signup.test", "33333333333"))
    End Sub

    <Fact>
    Public Sub J06_SignUpRefusesAKnownLoginOrVatNumberAndAMailWithoutDomain()
        Assert.Equal("EMAILERR;PIVAERR", SignUp("admin", "01234567890"))
        Assert.Equal("PIVAERR", SignUp("piva@signup.test", "01234567890"))
        Assert.Equal("GENERICERR", SignUp("senza-chiocciola", "22222222222"))
    End Sub

    <Fact>
    Public Sub J07_ParamsOfTheClient()
        Dim params = json.DeserializeObject(Call_("WcfUtil", "GetParamsJson", "UserSid", AdminSid))
        Assert.Equal("Demo", params("Cliente"))
        Assert.Equal("Local", params("Server"))
    End Sub

    <Fact>
    Public Sub J08_LogErrorWritesUpToTheTypeLogLevel()
        Assert.True(Call_("WcfUtil", "logError", "UserSID", AdminSid, "Tipo", "1", "Code", "E42", "Position", "grid.js:10", "msg", "boom", "Pagina", "Griglia", "Sessione", "s1"))
        Assert.False(Call_("WcfUtil", "logError", "UserSID", AdminSid, "Tipo", "2", "Code", "I1", "Position", "grid.js:11", "msg", "info", "Pagina", "Griglia", "Sessione", "s1"))
    End Sub

    <Fact>
    Public Sub J09_CacheResetOnlyForAKnownSid()
        Assert.True(Call_("WcfUtil", "ResetCache", "UserSID", AdminSid, "ambito", "CLIENTI"))
        Assert.False(Call_("WcfUtil", "ResetCache", "UserSID", "unknown", "ambito", "CLIENTI"))
        Assert.True(Call_("WcfUtil", "ResetCacheConfig", "UserSID", AdminSid))
    End Sub

    'Menu ids of a GetJsonMenuUX answer, depth first.
    Private Function MenuIds(items As Object) As List(Of String)
        Dim ids As New List(Of String)
        For Each item As Dictionary(Of String, Object) In items
            ids.Add(item("Id"))
            ids.AddRange(MenuIds(item("Children")))
        Next
        Return ids
    End Function

    <Fact>
    Public Sub J15_MenuFollowsConditionsAndAcl()
        Dim admin = json.DeserializeObject(Call_("WcfUXManager", "GetJsonMenuUX", "UserSID", AdminSid))
        Assert.Equal({"mnu_1_0", "mnu_2_0", "mnu_3_0", "mnu_4_0", "mnu_5_0", "mnu_6_0"}, MenuIds(admin).ToArray())
        Assert.Equal("Griglia.aspx?ambito=CLIENTI&mnu=2_0", admin(0)("Children")(0)("Url"))
        Assert.Equal("<span drake-label code=""'MNU_CLIENTI'""></span>", admin(0)("Children")(0)("Text"))
        Assert.Equal("ModelloMail.aspx?codice=REGISTRATION&mnu=6_0", admin(2)("Url"))
        Assert.Equal("Benvenuto", admin(2)("Text"))
        'Not a super user ({SSuperUser} = 1 fails) and in group 7 (suppliers denied to the group before the domain allows them).
        Assert.Equal({"mnu_1_0", "mnu_2_0", "mnu_6_0"}, MenuIds(json.DeserializeObject(Call_("WcfUXManager", "GetJsonMenuUX", "UserSID", MenuSid))).ToArray())
    End Sub

    <Fact>
    Public Sub J15_UnknownSidGetsAnEmptyMenu()
        Assert.Equal("[]", Call_("WcfUXManager", "GetJsonMenuUX", "UserSID", "unknown"))
    End Sub

    <Fact>
    Public Sub J36_InviaEmailAnswersFalseWithoutAMailServer()
        Assert.False(Call_("WcfUtil", "InviaEmail", "UserSid", AdminSid, "MailFrom", "crm@localhost", "MailTO", "a@example.com", "MailCC", "", "MailCCN", "",
                           "Oggetto", "Prova", "Messaggio", "<p>ciao</p>", "Attachment", False, "Allegato", ""))
        Assert.False(Call_("WcfUtil", "InviaEmail", "UserSid", "unknown", "MailFrom", "crm@localhost", "MailTO", "a@example.com", "MailCC", "", "MailCCN", "",
                           "Oggetto", "Prova", "Messaggio", "<p>ciao</p>", "Attachment", False, "Allegato", ""))
    End Sub

End Class
