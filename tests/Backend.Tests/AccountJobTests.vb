Imports System.Web.Script.Serialization

'Account jobs through the program's start: passwords (J04), access log and OTP (J05), sign-up (J06),
'settings (J07), client error log (J08), cache reset (J09), navigation menu (J15), e-mail (J36).
'The mails go to the SMTP stand-in, which keeps them in DATA_DIR/smtp (StartFixture.LastMail).
'Users and rows come from db/030_account.sql (SIDs ACC0…01–05, passwords secret1–secret5).
<Collection("start")>
Public Class AccountJobTests

    ''' <summary>
    ''' The seeded accounts are kept apart so that a password change in one test does not break the
    ''' logins another test expects. The admin SID is the same one CoreJobTests uses.
    ''' </summary>
    Private Const AdminSid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private Const UpdateSid As String = "ACC00000000000000000000000000001"
    Private Const ResetSid As String = "ACC00000000000000000000000000002"
    Private Const OtpSid As String = "ACC00000000000000000000000000004"
    Private Const MenuSid As String = "ACC00000000000000000000000000005"
    Private ReadOnly app As StartFixture
    Private ReadOnly json As New JavaScriptSerializer

    ''' <summary>
    ''' xUnit builds a new instance for each test and passes in the one StartFixture shared by the
    ''' "start" collection. Tests of that collection do not run in parallel, so the seeded rows
    ''' change only one test at a time.
    ''' </summary>
    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'The "<operation>Result" of a call with the named values as its wrapped JSON body, after checking it answered 200.
    Private Function Call_(service As String, operation As String, ParamArray nameValues() As Object) As Object
        Dim body As New Dictionary(Of String, Object)
        ' Names and values alternate, so the loop reads them in pairs. An odd count throws at
        ' nameValues(i + 1), and a repeated name keeps its last value.
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            body(nameValues(i)) = nameValues(i + 1)
        Next
        ' The fixture answers with the HTTP status and the raw body text.
        Dim r As Tuple(Of Integer, String) = app.Post(service, operation, json.Serialize(body))
        ' On failure the body becomes the assertion message, so a server error shows its own text.
        Assert.True(r.Item1 = 200, r.Item2)
        ' The wrapped WCF answer is an object with one member, "<operation>Result". Strings,
        ' numbers and booleans come back as such, and a JSON null comes back as Nothing. A missing
        ' member throws here rather than returning Nothing.
        Return json.DeserializeObject(r.Item2)(operation & "Result")
    End Function

    ''' <summary>
    ''' The tests read Nothing as a refused login and the user's SID as a granted one.
    ''' </summary>
    Private Function Sid(user As String, password As String) As Object
        Return Call_("WcfLogin", "getSIDUtente", "UserName", user, "Passwd", password, "SessionID", "s")
    End Function

    <Fact>
    Public Sub J04_CreatePasswordTakesCharactersOfTheTwoStrings()
        ' Str1 ends with "KLM", which the allowed set at the next assertion leaves out. So the
        ' test also requires that only the first ten characters of Str1 are drawn. The length 6
        ' comes from NumCharPsw.
        Dim psw As String = Call_("WcfLogin", "CreatePassword", "UserSID", "", "Str1", "abcdefghijKLM", "Str2", "0123456789", "NumCiclo", 20, "NumCharPsw", 6)
        Assert.Equal(6, psw.Length)
        Assert.True(psw.All(Function(c) "abcdefghij0123456789".Contains(c)), psw)
    End Sub

    <Fact>
    Public Sub J04_UpdateUserPasswordNeedsTheOldOne()
        ' This check comes before the change: it proves a wrong old password leaves secret1 valid,
        ' which the next line relies on.
        Assert.Equal("ERR: Wrong user/password", Call_("WcfLogin", "UpdateUserPassword", "UserSid", UpdateSid, "OldPass", "wrong", "NewPass", "new1"))
        Assert.Equal(UpdateSid, Sid("acct.update", "secret1"))
        Assert.Equal("OK", Call_("WcfLogin", "UpdateUserPassword", "UserSid", UpdateSid, "OldPass", "secret1", "NewPass", "new1"))
        Assert.Equal(UpdateSid, Sid("acct.update", "new1"))
        ' After a successful change the old password must no longer log in.
        Assert.Null(Sid("acct.update", "secret1"))
    End Sub

    <Fact>
    Public Sub J04_ResetUserPasswordAnswersTheNewPasswordForTheUsersMail()
        ' Refused because the mail given is not the user's. Only the matching mail gets a new
        ' password.
        Assert.Equal("ERR: Wrong user/mail", Call_("WcfLogin", "ResetUserPassword", "UserSid", ResetSid, "Mail", "other@account.test"))
        Dim psw As String = Call_("WcfLogin", "ResetUserPassword", "UserSid", ResetSid, "Mail", "reset@account.test")
        Assert.Equal(15, psw.Length)
        ' The answered 15-character password is the only login that works afterwards.
        Assert.Equal(ResetSid, Sid("acct.reset", psw))
        Assert.Null(Sid("acct.reset", "secret2"))
    End Sub

    <Fact>
    Public Sub J04_ResetUserPasswordByNameChecksNameMailAndOtp()
        Assert.Equal("ERR: Wrong user/mail", Call_("WcfLogin", "ResetUserPasswordByName", "UserName", "acct.byname", "Mail", "other@account.test", "Otp", "", "OtpMode", ""))
        ' The DEBUG mode with an OTP that was never logged is refused. The next line shows that
        ' neither refusal changed the password.
        Assert.Equal("ERR:OtpNotFound", Call_("WcfLogin", "ResetUserPasswordByName", "UserName", "acct.byname", "Mail", "byname@account.test", "Otp", "1", "OtpMode", "DEBUG"))
        Assert.NotNull(Sid("acct.byname", "secret3"))
        'with no OTP checked the new password goes by mail only
        Assert.Equal("OK", Call_("WcfLogin", "ResetUserPasswordByName", "UserName", "acct.byname", "Mail", "byname@account.test", "Otp", "", "OtpMode", ""))
        Dim mail As String = app.LastMail("byname@account.test")
        Assert.Contains("Subject: Recupero Password Drake", mail)
        Dim psw As String = Text.RegularExpressions.Regex.Match(mail, "per l'utente <b>acct.byname</b> è stata resettata come richiesto.<br/>La tua nuova password è la seguente: <b>(\w{15})</b>").Groups(1).Value
        Assert.NotNull(Sid("acct.byname", psw))
        Assert.Null(Sid("acct.byname", "secret3"))
    End Sub

    <Fact>
    Public Sub J04_GetCryptedStringIsTheStoredPasswordHash()
        ' The expected text is compared as an opaque value; the test only ties GetCryptedString to
        ' what the seed stores for secret1.
        Assert.Equal("5S1WiSsJeuK1XHfI89z7IH==", Call_("WcfDatiInLingua", "GetCryptedString", "UserSID", "", "str", "secret1"))
    End Sub

    <Fact>
    Public Sub J05_DebugOtpOfTheAccessLogIsValidOnce()
        ' A DEBUG OTP is matched against minute stamps in this format. Taking the minute before
        ' and after LogAccess covers the case where the minute turns during the call, e.g. a call
        ' starting at 10:59:59.9 that the server stamps at 11:00.
        Dim before As String = Now.ToString("yyyyMMddHHmm")
        Assert.Equal("OK", Call_("WcfLogin", "LogAccess", "UserSid", OtpSid, "UserName", "acct.otp", "OtpMode", "debug", "IpAddress", "10.0.0.1"))
        Dim after As String = Now.ToString("yyyyMMddHHmm")
        Dim otp As String = before
        ' LogAccess took "debug" in lower case, but ValidateOtp needs "DEBUG" (see
        ' J05_OtpRefusedWhenUnknownExpiredOrOfAnotherMode).
        If Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", before, "OtpMode", "DEBUG") <> "OK" Then
            otp = after
            Assert.Equal("OK", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", after, "OtpMode", "DEBUG"))
        End If
        ' The same OTP used a second time is refused, so each DEBUG OTP is good for one
        ' validation.
        Assert.Equal("ERR:OtpAlreadyUsed", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", otp, "OtpMode", "DEBUG"))
    End Sub

    'RFC 6238 TOTP of a base32 secret now: HMAC-SHA1 of the 30-second step, 6 digits.
    Private Shared Function Totp(secret As String) As String
        ' bits holds the pending bits of the base32 text and count says how many there are. Each
        ' character adds 5; once 8 or more are pending, the top 8 become a byte. For example, "M"
        ' (12) then "Z" (25) give bits 409 with count 10; count drops to 2 and 409 >> 2 = 102 is
        ' the first byte. Masking to 16 bits is enough, since at most 12 bits are ever pending.
        ' Leftover bits below 8 are dropped.
        Dim key As New List(Of Byte), bits As Integer, count As Integer
        For Each c As Char In secret.TrimEnd("="c)
            bits = ((bits << 5) Or "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567".IndexOf(c)) And &HFFFF
            count += 5
            If count >= 8 Then
                count -= 8
                key.Add(CByte((bits >> count) And &HFF))
            End If
        Next
        ' The counter is the number of whole 30-second steps since the Unix epoch.
        Dim stepBytes() As Byte = BitConverter.GetBytes(DateTimeOffset.UtcNow.ToUnixTimeSeconds() \ 30)
        ' BitConverter gives the host's byte order, little-endian on the usual platforms.
        ' Reversing it makes the 8-byte big-endian counter that HOTP hashes.
        Array.Reverse(stepBytes)
        Dim mac() As Byte = New Security.Cryptography.HMACSHA1(key.ToArray()).ComputeHash(stepBytes)
        ' Dynamic truncation takes the offset from the low 4 bits of the last of the 20 HMAC-SHA1
        ' bytes. That gives 0 to 15, so o + 3 is at most 18 and stays inside the hash.
        Dim o As Integer = mac(19) And 15
        ' The top bit is masked off so the 31-bit value is never negative.
        Dim bin As Integer = ((CInt(mac(o)) And &H7F) << 24) Or (CInt(mac(o + 1)) << 16) Or (CInt(mac(o + 2)) << 8) Or CInt(mac(o + 3))
        ' Keeps the last six decimal digits, zero-padded: 1234567890 gives "567890" and 42 gives
        ' "000042".
        Return (bin Mod 1000000).ToString("000000")
    End Function

    'Twilio Verify (stubs/WebApis): the factor RegisterTotp makes, with a code computed here from its secret, activates
    'the user (VerifyOtp) and passes ValidateOtp and the password reset (TWILIO, then RESET, which drops the factor).
    <Fact>
    Public Sub J05_TotpFactorVerifiesValidatesAndResets()
        Const TotpSid As String = "TOTP0000000000000000000000000013"
        ' RegisterTotp answers a JSON text, so the factor's SID and its base32 secret are read
        ' from it after a second parse.
        Dim reg = json.DeserializeObject(Call_("WcfLogin", "RegisterTotp", "OtpMode", "TWILIO", "UserSid", TotpSid, "Username", "acct.totp"))
        Dim factor As String = reg("FactorSid")
        Dim secret As String = reg("Binding")("secret")
        Dim code As String = Totp(secret)
        ' Adding 500000 modulo a million always differs from the right code and stays six digits:
        ' 123456 becomes 623456 and 987654 becomes 487654.
        Dim wrong As String = ((CInt(code) + 500000) Mod 1000000).ToString("000000")
        Dim verify = Function(otp As String) Call_("WcfLogin", "VerifyOtp", "OtpMode", "TWILIO", "UserSid", TotpSid, "FactorSid", factor, "Otp", otp)
        Dim validate = Function(otp As String) Call_("WcfLogin", "ValidateOtp", "UserSid", TotpSid, "UserName", "acct.totp", "Otp", otp, "OtpMode", "TWILIO")
        Dim reset = Function(otp As String, mode As String) Call_("WcfLogin", "ResetUserPasswordByName", "UserName", "acct.totp", "Mail", "totp@account.test", "Otp", otp, "OtpMode", mode)
        ' The raw answer text is searched rather than parsed, so the status is not checked there.
        Dim user = Function() app.Post("WcfLogin", "getDatiUtenteBySID", "{""UserSID"":""" & TotpSid & """}").Item2

        ' Until the factor is verified, the account cannot log in (next line). The verification at
        ' 358 is what activates it.
        Assert.Equal("ERR:TwilioVerifyError", verify(wrong))
        Assert.Null(Sid("acct.totp", "secret4"))
        Assert.Equal("OK", verify(code))
        Assert.Equal(TotpSid, Sid("acct.totp", "secret4"))
        Assert.Equal("OK", Call_("WcfLogin", "LogAccess", "UserSid", TotpSid, "UserName", "acct.totp", "OtpMode", "twilio", "IpAddress", "10.0.0.3"))
        Assert.Equal("ERR:TwilioError", validate(wrong))
        ' The same TOTP code is accepted again by ValidateOtp and both resets within the step,
        ' unlike the single-use DEBUG OTP.
        Assert.Equal("OK", validate(code))
        Assert.Equal("ERR:TwilioError", reset(wrong, "TWILIO"))
        ' The reset with the right code answers the new password, which is used at once to log in.
        Assert.Equal(TotpSid, Sid("acct.totp", reset(code, "TWILIO")))
        ' The trailing comma in the expected text pins the whole value, so a longer value that
        ' only starts the same way does not pass. After a TWILIO reset the factor is still
        ' recorded.
        Assert.Contains("""USER_GOOGLE_LOGIN"":""VERIFICATO"",", user())
        Assert.Contains("""USER_NOTE"":""" & factor & """,", user())
        ' RESET checks the code through the Verify factor, answering TwilioVerifyError for a wrong
        ' code. The right one then clears both fields.
        Assert.Equal("ERR:TwilioVerifyError", reset(wrong, "RESET"))
        Assert.Equal(TotpSid, Sid("acct.totp", reset(code, "RESET")))
        Assert.Contains("""USER_GOOGLE_LOGIN"":"""",", user())
        Assert.Contains("""USER_NOTE"":"""",", user())
    End Sub

    <Fact>
    Public Sub J05_OtpRefusedWhenUnknownExpiredOrOfAnotherMode()
        Assert.Equal("ERR:UserNotFound", Call_("WcfLogin", "LogAccess", "UserSid", "unknown", "UserName", "x", "OtpMode", "", "IpAddress", ""))
        ' An all-zero stamp matches no logged OTP, while a stamp long past is found but expired.
        Assert.Equal("ERR:OtpNotFound", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", "000000000000", "OtpMode", "DEBUG"))
        Assert.Equal("ERR:OtpExpired", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", "202001010000", "OtpMode", "DEBUG"))
        ' The same stamp with "debug" in lower case is refused as an unknown method, so
        ' ValidateOtp matches the mode's case.
        Assert.Equal("ERR:UnknownMethod", Call_("WcfLogin", "ValidateOtp", "UserSid", OtpSid, "UserName", "acct.otp", "Otp", "202001010000", "OtpMode", "debug"))
    End Sub

    ''' <summary>
    ''' Only the mail and VAT number vary; the answer is the new SID or a text of error codes.
    ''' </summary>
    Private Function SignUp(email As String, partitaIva As String) As Object
        Return Call_("WcfLogin", "SignUp", "Nome", "Sara", "Cognome", "Nuova", "Email", email, "Cellulare", "3331234567",
                     "Password", "pw-signup", "Attivo", True, "PartitaIva", partitaIva, "CodFiscale", "NVETAH63Q94D911A",
                     "RagioneSociale", "Nuova Srl", "Indirizzo", "Via Po 2", "Cap", "10100", "Citta", "Torino", "Provincia", "TO")
    End Function

    <Fact>
    Public Sub J06_SignUpMakesADomainAndAUserThatLogsIn()
        Dim newSid As String = SignUp("sara@signup.test", "11111111111")
        Assert.Matches("^[0-9A-F]{32}$", newSid)
        Assert.Equal(newSid, Sid("sara@signup.test", "pw-signup"))
        Dim user As String = app.Post("WcfLogin", "getDatiUtenteBySID", "{""UserSID"":""" & newSid & """}").Item2
        Assert.Contains("""USER_EMAIL"":""sara@signup.test""", user)
        ' The pattern accepts 2 to 9 or any number of two or more digits, so the new user must be
        ' in a domain other than the seed's domain 1.
        Assert.Matches("""USER_DOMINIO"":([2-9]|\d\d+),", user)
        Dim mail As String = app.LastMail("sara@signup.test")
        Assert.Contains("To: sara@signup.test" & vbCrLf & "Subject: Benvenuto", mail)
        Assert.Contains("Gentile Sara Nuova,<br/>la registrazione di Nuova Srl (P.IVA 11111111111, C.F. NVETAH63Q94D911A) è avvenuta: accedi con sara@signup.test.", mail)
        ' A known mail with an unused VAT number gives EMAILERR alone, so the two checks are made
        ' separately.
        Assert.Equal("EMAILERR", SignUp("sara@signup.test", "33333333333"))
    End Sub

    <Fact>
    Public Sub J06_SignUpRefusesAKnownLoginOrVatNumberAndAMailWithoutDomain()
        ' With both a known login and a known VAT number, both codes are joined by ";" in this
        ' order.
        Assert.Equal("EMAILERR;PIVAERR", SignUp("admin", "01234567890"))
        Assert.Equal("PIVAERR", SignUp("piva@signup.test", "01234567890"))
        ' The VAT number is unused, so GENERICERR comes from the mail having no "@".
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
        ' The answer says whether the entry was written: type 1 is, type 2 is not.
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
        ' Each item needs a Children list, possibly empty: For Each over a missing or null one
        ' throws, and the recursion stops only on empty lists.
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
        ' The menu number after "mnu=" in Url repeats the item's id: mnu=2_0 for mnu_2_0.
        Assert.Equal("Griglia.aspx?ambito=CLIENTI&mnu=2_0", admin(0)("Children")(0)("Url"))
        ' This item's text is a label placeholder for the client to fill, while the item at 445
        ' carries the plain text.
        Assert.Equal("<span drake-label code=""'MNU_CLIENTI'""></span>", admin(0)("Children")(0)("Text"))
        Assert.Equal("ModelloMail.aspx?codice=REGISTRATION&mnu=6_0", admin(2)("Url"))
        Assert.Equal("Benvenuto", admin(2)("Text"))
        'Not a super user ({SSuperUser} = 1 fails) and in group 7 (suppliers denied to the group before the domain allows them).
        Assert.Equal({"mnu_1_0", "mnu_2_0", "mnu_6_0"}, MenuIds(json.DeserializeObject(Call_("WcfUXManager", "GetJsonMenuUX", "UserSID", MenuSid))).ToArray())
    End Sub

    <Fact>
    Public Sub J15_UnknownSidGetsAnEmptyMenu()
        ' The answer is the JSON text itself, compared unparsed.
        Assert.Equal("[]", Call_("WcfUXManager", "GetJsonMenuUX", "UserSID", "unknown"))
    End Sub

    <Fact>
    Public Sub J36_InviaEmailSendsToCcAndBccWithTheAttachment()
        ' A fresh file name per run keeps the file name check at 465 from matching a leftover
        ' attachment.
        Dim allegato As String = IO.Path.Combine(IO.Path.GetTempPath(), "listino-" & Guid.NewGuid.ToString("N") & ".txt")
        IO.File.WriteAllText(allegato, "Listino 2027")
        Assert.True(Call_("WcfUtil", "InviaEmail", "UserSid", AdminSid, "MailFrom", "vendite@localhost", "MailTO", "anna@j36.test;bruno@j36.test", "MailCC", "carla@j36.test",
                          "MailCCN", "dario@j36.test", "Oggetto", "Listino", "Messaggio", "<p>Ecco il <b>listino</b></p>", "Attachment", True, "Allegato", allegato))
        ' The mail is looked up by its Bcc address. That address appears only among the envelope
        ' recipients in X-RcptTo, while the header block checked next runs from From straight to
        ' Subject with no Bcc line.
        Dim mail As String = app.LastMail("dario@j36.test")
        Assert.Contains("X-RcptTo: anna@j36.test, bruno@j36.test, carla@j36.test, dario@j36.test" & vbCrLf, mail)
        ' The semicolon-separated MailTO becomes a comma-separated To header.
        Assert.Contains("From: vendite@localhost" & vbCrLf & "To: anna@j36.test, bruno@j36.test" & vbCrLf & "Cc: carla@j36.test" & vbCrLf & "Subject: Listino", mail)
        Assert.Contains("<p>Ecco il <b>listino</b></p>", mail)
        ' The attachment text follows its header and a blank line unchanged.
        Assert.Contains("content-disposition: attachment; filename=" & IO.Path.GetFileName(allegato) & vbCrLf & vbCrLf & "Listino 2027", mail)
    End Sub

End Class
