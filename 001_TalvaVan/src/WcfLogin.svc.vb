Imports Wcf_WsClasses
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports General
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports System.Text
Imports Twilio
Imports Twilio.Types
Imports Twilio.Rest.Verify.V2
Imports Twilio.Rest.Verify.V2.Service
Imports Twilio.Rest.Verify.V2.Service.Entity
Imports System.Net.Http
Imports System.Configuration


<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Partial Public Class WcfLogin
    Implements IWcfLogin
    ''' <summary>
    ''' getVersion returns this literal and nothing else, so its value changes only when this source
    ''' is edited and rebuilt.
    ''' </summary>
    Private _version As String = "1.0.C"

    'DA NON TOGLIERE, METODO PER VEDERE SE LA MODIFICA DI UN WCF E QUINDI IL TOUCH DI UNA CARTELLA VIENE PRESA IN CONSIDERAZIONE
    <WebInvoke(UriTemplate:="/getVersion", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfLogin.getVersion
        Return _version
    End Function


    ''' <summary>
    ''' The service runs PerCall, so these four helpers are built again for every request and
    ''' nothing stored in them lasts beyond one call. State shared across calls goes through
    ''' CacheManager, the Shared random generator and the static TwilioClient.
    ''' </summary>
    Dim wsLogin As New Login
    Dim GridSettings As New General.ParamGriglie
    ''' <summary>
    ''' Field initializers run in declaration order, so GridSettings must stay above this line:
    ''' MyUtil takes its connection string and database type from it when it is constructed.
    ''' </summary>
    Dim MyUtil As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)
    ''' <summary>
    ''' Turns the DataTables returned by wsLogin into Utente or UtenteWeb objects, and into lists of
    ''' Hashtable for JSON output and cache storage.
    ''' </summary>
    Dim wcfUtil As New Wcf_WsClasses.WcfUtility

    ''' <summary>
    ''' Looks the user up by login and password through wsLogin and maps the result table to an
    ''' Utente. It returns Nothing when the lookup yields no table or no rows, and
    ''' UpdateUserPassword relies on that Nothing to detect a wrong old password.
    ''' </summary>
    <WebInvoke(UriTemplate:="/getDatiUtente", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getDatiUtente(ByVal UserName As String, ByVal Passwd As String) As Wcf_WsClasses.Utente Implements IWcfLogin.getDatiUtente
        Dim myKey As String = UserName + Passwd
        Dim myTabella As DataTable = wsLogin.getDatiUtente(UserName, Passwd)
        If myTabella IsNot Nothing Then
            If myTabella.Rows.Count > 0 Then
                Dim tmpUtente As Utente = wcfUtil.SetValuesUser(myTabella)
                Return tmpUtente
            End If
        End If
        Return Nothing
    End Function

    <WebInvoke(UriTemplate:="/getDatiUtenteBySAMAccount", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getDatiUtenteBySAMAccount(ByVal SAMAccount As String) As Wcf_WsClasses.Utente Implements IWcfLogin.getDatiUtenteBySAMAccount
        Dim myKey As String = SAMAccount
        Dim myTabella As DataTable = wsLogin.getDatiUtenteBySAMAccount(SAMAccount.Replace("$", "\"))
        If myTabella IsNot Nothing Then
            If myTabella.Rows.Count > 0 Then
                Dim tmpUtente As Utente = wcfUtil.SetValuesUser(myTabella)
                Return tmpUtente
            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Runs the same lookup as getDatiUtenteBySAMAccount but returns the raw rows as a JSON array
    ''' of Hashtables instead of a mapped Utente. Because the method returns a string and the
    ''' response format is JSON, the client receives that array as a JSON-encoded string inside the
    ''' wrapped response.
    ''' </summary>
    <WebInvoke(UriTemplate:="/getDatiUtenteBySAMAccountJson", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getDatiUtenteBySAMAccountJson(ByVal SAMAccount As String) As String Implements IWcfLogin.getDatiUtenteBySAMAccountJson
        'gestione deserializzazione ed ottimizzazione datatable di ritorno alla window per supportare innerQuery e/o object di ritorno
        Dim tmpDt As DataTable = wsLogin.getDatiUtenteBySAMAccount(SAMAccount.Replace("$", "\"))
        Dim ReturnVal As List(Of Hashtable) = wcfUtil.ConvertDataTableToHashTable(tmpDt, True)
        Dim serializer As New JavaScriptSerializer()
        'Increases the max length of the JSON
        serializer.MaxJsonLength = Int32.MaxValue
        getDatiUtenteBySAMAccountJson = serializer.Serialize(ReturnVal)

    End Function

    ''' <summary>
    ''' Passes the credentials and session id straight to wsLogin.getSIDUtente and returns its
    ''' string unchanged.
    ''' </summary>
    <WebInvoke(UriTemplate:="/getSIDUtente", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getSIDUtente(ByVal UserName As String, ByVal Passwd As String, ByVal SessionID As String) As String Implements IWcfLogin.getSIDUtente
        Return wsLogin.getSIDUtente(UserName, Passwd, SessionID)
    End Function

    ''' <summary>
    ''' Resolves a SID to an Utente through a cache kept under the 'SIDList' title and keyed by the
    ''' SID. A hit that has not expired rebuilds the DataTable from the cached JSON, while an
    ''' expired or missing entry reloads from wsLogin. Expired entries are not removed here; they
    ''' are only overwritten when a reload finds rows.
    ''' </summary>
    <WebInvoke(UriTemplate:="/getDatiUtenteBySID", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getDatiUtenteBySID(ByVal UserSID As String) As Wcf_WsClasses.Utente Implements IWcfLogin.getDatiUtenteBySID
        Dim myKey As String = UserSID

        Dim tmpDt As DataTable
        ' _sj works in both directions: it deserializes the cached JSON into a List(Of Hashtable)
        ' and serializes the table back for storage, so the cache holds a string rather than a
        ' live DataTable.
        Dim _sj As New JavaScriptSerializer()

        Dim CacheTitle As String = "SIDList"

        ' Provo a vedere se questo è in Cache.
        Dim tmpCacheItem As Wcf_WsClasses.CacheItem = CacheManager.GetCacheItem(CacheTitle, UserSID)
        If tmpCacheItem IsNot Nothing Then
            ' Se questa "robina" è in cache, provo a vedere se è scaduta.
            If tmpCacheItem.DateExpiration > DateTime.Now Then
                ' NON è scaduta, quindi la uso.
                tmpDt = wcfUtil.ConvertHashTableToDataTable(_sj.Deserialize(Of List(Of Hashtable))(tmpCacheItem.Item.ToString), False)

            Else
                ' Scaduta, quindi...rimango così. Andrà sotto a ricaricare da DB.
                tmpDt = wsLogin.getDatiUtenteBySID(UserSID)
            End If
        Else
            ' Non è in cache, quindi vado a caricarlo.
            tmpDt = wsLogin.getDatiUtenteBySID(UserSID)
        End If


        ' Only a non-empty result is cached again. When the SID matches no row, nothing is written
        ' and Nothing is returned, leaving any expired entry in place.
        If tmpDt IsNot Nothing Then
            If tmpDt.Rows.Count > 0 Then

                ' Rimetto (o metto) il valore in cache.

                tmpCacheItem = New Wcf_WsClasses.CacheItem(_sj.Serialize(wcfUtil.ConvertDataTableToHashTable(tmpDt, False)), DateTime.Now.AddMinutes(30))

                ' The entry is rewritten on every successful call, cache hits included, with an
                ' expiry of now plus 30 minutes, so the window slides. A SID requested at 10:00
                ' and again at 10:20 stays cached until 10:50 and reads the database only once.
                CacheManager.SetCacheItem(CacheTitle, UserSID, tmpCacheItem)

                ' SetValuesUser reads the table the same way whether it came from the database or
                ' was rebuilt from the cache, so both sources need to yield the same columns.
                Dim tmpUtente As Utente = wcfUtil.SetValuesUser(tmpDt)
                Return tmpUtente



            End If
        End If

        Return Nothing
    End Function

    '*** NUOVO METODO (getDatiUtenteWeb) PER RESTITUIRE DIFFERENTI INFO A SECONDA 
    ' DI CHI INVOCA IL WCF (logica distinta per web)
    <WebInvoke(UriTemplate:="/getDatiUtenteWeb", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getDatiUtenteWeb(ByVal UserSID As String) As Wcf_WsClasses.UtenteWeb Implements IWcfLogin.getDatiUtenteWeb
        'funzione clone del gettadiutentebySID
        Dim myKey As String = UserSID

        Dim tmpDt As DataTable
        Dim _sj As New JavaScriptSerializer()

        ' Uses the same title and SID keys as getDatiUtenteBySID, and both methods store the same
        ' serialized row format, so an entry written by either one is reused by the other.
        Dim CacheTitle As String = "SIDList"

        ' Provo a vedere se questo è in Cache.
        Dim tmpCacheItem As Wcf_WsClasses.CacheItem = CacheManager.GetCacheItem(CacheTitle, UserSID)
        If tmpCacheItem IsNot Nothing Then
            ' Se questa "robina" è in cache, provo a vedere se è scaduta.
            If tmpCacheItem.DateExpiration > DateTime.Now Then
                ' NON è scaduta, quindi la uso.
                tmpDt = wcfUtil.ConvertHashTableToDataTable(_sj.Deserialize(Of List(Of Hashtable))(tmpCacheItem.Item.ToString), False)

            Else
                ' Scaduta, quindi...rimango così. Andrà sotto a ricaricare da DB.
                tmpDt = wsLogin.getDatiUtenteBySID(UserSID)
            End If
        Else
            ' Non è in cache, quindi vado a caricarlo.
            tmpDt = wsLogin.getDatiUtenteBySID(UserSID)
        End If


        If tmpDt IsNot Nothing Then
            If tmpDt.Rows.Count > 0 Then

                ' Rimetto (o metto) il valore in cache.

                tmpCacheItem = New Wcf_WsClasses.CacheItem(_sj.Serialize(wcfUtil.ConvertDataTableToHashTable(tmpDt, False)), DateTime.Now.AddMinutes(30))

                ' Applies the same sliding 30-minute refresh as getDatiUtenteBySID, on hits as
                ' well as reloads.
                CacheManager.SetCacheItem(CacheTitle, UserSID, tmpCacheItem)
                ' This mapping step is where the method departs from getDatiUtenteBySID: the table
                ' goes through SetValuesUserWeb and yields an UtenteWeb.
                Dim tmpUtente As UtenteWeb = wcfUtil.SetValuesUserWeb(tmpDt)
                Return tmpUtente
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a password by repeatedly splicing two source strings into each other, then taking a
    ''' prefix of one of them. NumCiclo + 1 rounds run, because the loop goes from 0 to NumCiclo
    ''' inclusive. Both strings need to be non-empty: with a minimum length of 0, RandPos is still 1
    ''' and Right is asked for a negative length.
    ''' </summary>
    <WebInvoke(UriTemplate:="/CreatePassword", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function CreatePassword(ByVal UserSID As String, ByVal Str1 As String, ByVal Str2 As String, ByVal NumCiclo As Integer, ByVal NumCharPsw As Integer) As String Implements IWcfLogin.CreatePassword
        Dim Lung1, Lung2, RandPos, RandPas, LungMin, Ciclo As Integer
        Dim Per, Per1, PerTmp1, PerTmp2, Psw As String
        Psw = ""
        Lung1 = Len(Str1)
        Lung2 = Len(Str2)
        ' The longer string is cut to the shorter one's length, so from here on both have LungMin
        ' characters. With lengths 50 and 50 the first branch runs and nothing is cut.
        If Lung1 <= Lung2 Then
            Str2 = Left(Str2, Lung1)
            LungMin = Len(Str2)
        ElseIf Lung2 < Lung1 Then
            Str1 = Left(Str1, Lung2)
            LungMin = Len(Str1)
        End If
        For Ciclo = 0 To NumCiclo
            Randomize()
            ' Rnd() lies in [0,1), so RandPos is a whole number from 1 to LungMin; with LungMin =
            ' 50 it ranges from 1 to 50. When RandPos equals LungMin both tails are empty, and
            ' that round leaves both strings unchanged.
            RandPos = Int((LungMin - 1 + 1) * Rnd() + 1)
            PerTmp1 = Left(Str1, RandPos)
            Per = Right(Str1, Len(Str1) - RandPos)
            PerTmp2 = Left(Str2, RandPos)
            Per1 = Right(Str2, Len(Str1) - RandPos)
            ' Each round swaps tails crosswise. Str1 becomes Str2's tail followed by Str1's head,
            ' and Str2 becomes Str1's tail followed by Str2's head. With 'ABCDE', 'VWXYZ' and
            ' RandPos 2 the results are 'XYZAB' and 'CDEVW'. The lengths stay equal, which is why
            ' Len(Str1) can size Str2's tail.
            Str1 = Per1 + PerTmp1
            Str2 = Per + PerTmp2
        Next
        Randomize()
        ' RandPas is 1 or 2 with equal odds and picks which shuffled string supplies the password.
        ' Left returns the whole string when NumCharPsw exceeds its length, so the result never
        ' exceeds LungMin characters.
        RandPas = Int(2 * Rnd() + 1)
        If RandPas = 1 Then
            Psw = Left(Str1, NumCharPsw)
        ElseIf RandPas = 2 Then
            Psw = Left(Str2, NumCharPsw)
        End If
        Return Psw
    End Function


    ''' <summary>
    ''' Changes the password of the user who owns UserSid after proving the old one: the SID's login
    ''' plus OldPass must match through getDatiUtente. The SID has to resolve to a user, because
    ''' tmpU.USER_LOGIN is read before the Try. Returns 'OK', 'ERR: Wrong user/password', 'ERR:
    ''' Generic Error' when the update reports false, or 'ERR:' followed by the exception text.
    ''' </summary>
    <WebInvoke(UriTemplate:="/UpdateUserPassword", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function UpdateUserPassword(ByVal UserSid As String, ByVal OldPass As String, ByVal NewPass As String) As String Implements IWcfLogin.UpdateUserPassword
        Dim tmpU As Utente = getDatiUtenteBySID(UserSid)
        ' Only the encrypted text goes into USER_PASSWD, with any apostrophe doubled so it stays
        ' inside the SQL literal.
        Dim myNewPass As String = MyUtil.EncryptPassword(NewPass, "UserAndGroup.vb R.413", "")
        Dim tmpProf As Utente = getDatiUtente(tmpU.USER_LOGIN, OldPass)
        If tmpProf Is Nothing Then
            Return "ERR: Wrong user/password"
        Else
            Try
                If MyUtil.ExecuteSQLCommand("UPDATE CRM_UTENTI SET USER_PASSWD = '" & myNewPass.Replace("'", "''") & "', UTENTEMODIFICA = '" & tmpU.USER_ID.ToString & "', DATAMODIFICA = GETDATE(), DATAEDITPASSWORD = GETDATE() WHERE (USER_ID = '" & tmpU.USER_ID.ToString & "')", "WcfLogin.svc r229", "", CommandType.Text, "") Then
                    ' Called with the same title that getDatiUtenteBySID and getDatiUtenteWeb
                    ' cache under, with no SID key, and only after the update has succeeded.
                    CacheManager.RemoveCacheItem("SIDList")
                    Return "OK"
                Else
                    Return "ERR: Generic Error"
                End If

            Catch ex As Exception
                'errore generico,ritorno errore generico.
                Return "ERR:" & ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns length characters, each drawn independently and uniformly from the 36 upper-case
    ''' letters and digits. Enumerable.Repeat yields the alphabet length times, and each copy is
    ''' replaced by one random character taken from it. A length of 0 gives an empty string.
    ''' </summary>
    Public Shared Function RandomString(ByVal length As Integer) As String
        Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Return New String(Enumerable.Repeat(chars, length).[Select](Function(s) s(NextRandom(s.Length))).ToArray())
    End Function
    ''' <summary>
    ''' A single cryptographic generator used by every NextRandom call across requests: it is
    ''' Shared, while the service instances are per call.
    ''' </summary>
    Private Shared random As New RNGCryptoServiceProvider()

    ''' <summary>
    ''' Returns a uniform value from 0 to maxValue-1 by rejection sampling; maxValue must be
    ''' positive.
    ''' </summary>
    Private Shared Function NextRandom(ByVal maxValue As Integer) As Integer
        Dim buffer(3) As Byte
        ' For maxValue 36, UInteger.MaxValue Mod 36 is 3, so limit is 4294967292, an exact
        ' multiple of 36. The four values from 4294967292 to 4294967295 are discarded and redrawn,
        ' so the final Mod favours no remainder.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(maxValue))
        Dim value As UInteger
        Do
            random.GetBytes(buffer)
            value = BitConverter.ToUInt32(buffer, 0)
        Loop While value >= limit
        Return CInt(value Mod CUInt(maxValue))
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' SQL literal, turning l'utente into
    ''' l''utente. Nothing becomes an empty string instead of failing.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Gives the SID's user a fresh random password once Mail equals the stored USER_EMAIL, and on
    ''' success returns the new plain password to the caller. The SID has to resolve to a user,
    ''' because USER_EMAIL is read outside the Try. The password is generated before the mail check
    ''' in either case.
    ''' </summary>
    <WebInvoke(UriTemplate:="/ResetUserPassword", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function ResetUserPassword(ByVal UserSid As String, ByVal Mail As String) As String Implements IWcfLogin.ResetUserPassword
        Dim tmpU As Utente = getDatiUtenteBySID(UserSid)
        ' Passes two 50-character random strings, 20 as NumCiclo (so 21 shuffle rounds) and 15
        ' characters, so the result is the first 15 characters of one shuffled string.
        Dim myPass As String = CreatePassword(UserSid, WcfLogin.RandomString(50), WcfLogin.RandomString(50), 20, 15)
        Dim myMD5Pass As String = MyUtil.EncryptPassword(myPass, "UserAndGroup.vb R.413", "")
        If tmpU.USER_EMAIL <> Mail Then
            Return "ERR: Wrong user/mail"
        Else
            Try
                If MyUtil.ExecuteSQLCommand("UPDATE CRM_UTENTI SET USER_PASSWD = '" & myMD5Pass.Replace("'", "''") & "', UTENTEMODIFICA = '" & tmpU.USER_ID.ToString & "', DATAMODIFICA = GETDATE(), DATAEDITPASSWORD = GETDATE() WHERE (USER_ID = '" & tmpU.USER_ID.ToString & "')", "WcfLogin.svc r229", "", CommandType.Text, "") Then
                    Return myPass
                Else
                    Return "ERR: Generic Error"
                End If

            Catch ex As Exception
                'errore generico,ritorno errore generico.
                Return "ERR:" & ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Resetta la password di un utente, attivandolo.
    ''' L'utente deve essere identificato dal Nome + Mail, in modo da non comprometterne la propria sessione.
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="Mail"></param>
    ''' <param name="Otp">E' il codice OTP inviato all'utente tramite il proprio cellulare, generato opportunamente chiamando i metodi LogAccess/ValidateOtp</param>
    ''' <param name="OtpMode">E' la modalità di generazione/controllo del codice OTP, che per ora può avere valori "" (se non passato, equivale a non controllarlo) o "TWILIO"</param>
    ''' <returns></returns>
    <WebInvoke(UriTemplate:="/ResetUserPasswordByName", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function ResetUserPasswordByName(ByVal UserName As String, ByVal Mail As String, Otp As String, OtpMode As String) As String Implements IWcfLogin.ResetUserPasswordByName
        ' The user is identified by mail and login together, and only the first matching row is
        ' used.
        Dim dtUser As DataTable = wsLogin.getDatiUtenteByMailAndUsername(Mail, UserName)
        If (dtUser Is Nothing OrElse dtUser.Rows.Count = 0) Then
            Return "ERR: Wrong user/mail"
        End If
        ' USER_SID is read as Object and is converted to String when it is passed to ValidateOtp
        ' and CreatePassword.
        Dim UserSid = dtUser.Rows(0)("USER_SID")
        Dim Result As String = "OK"
        ' An empty OtpMode skips the code check. In VB, Nothing compares equal to "", so a missing
        ' OtpMode skips it too. Any other value goes to ValidateOtp, and whatever non-'OK' string
        ' it returns, such as 'ERR:TwilioError', is passed back as is.
        If OtpMode <> "" Then
            Result = ValidateOtp(UserSid, UserName, Otp, OtpMode)
        End If
        If (Result <> "OK") Then
            Return Result
        End If
        Dim myPass As String = CreatePassword(UserSid, WcfLogin.RandomString(50), WcfLogin.RandomString(50), 20, 15)
        Dim myMD5Pass As String = MyUtil.EncryptPassword(myPass, "UserAndGroup.vb R.413", "")
        ' The 'SIDList' cache is cleared before the update runs, so it is cleared even when the
        ' update fails.
        CacheManager.RemoveCacheItem("SIDList")
        Try
            ' DATAEDITPASSWORD is set to five years before now, whereas UpdateUserPassword and
            ' ResetUserPassword set it to the current time.
            If MyUtil.ExecuteSQLCommand("UPDATE CRM_UTENTI SET USER_PASSWD = '" & myMD5Pass.Replace("'", "''") &
                                        "', UTENTEMODIFICA = '" & dtUser.Rows(0)("USER_ID").ToString &
                                        "', DATAMODIFICA = GETDATE(), DATAEDITPASSWORD =  dateadd(YY, -5, getdate()) " &
                                        "WHERE (USER_ID = '" & dtUser.Rows(0)("USER_ID").ToString & "')", "WcfLogin.svc r229", "", CommandType.Text, "") Then
                'invio mail per reset password
                Dim body As String = ""
                ' The HTML body carries UserName and the new plain password in bold, plus a link
                ' built from GridSettings.GUIAppURL.
                body += "<html>"
                body += "<head></head>"
                body += "<body style=""font-family: Arial"">"
                body += "Gentile utente,<br/><br/>"
                body += "la password di accesso per l'utente <b>" & UserName & "</b> è stata resettata come richiesto.<br/>"
                body += "La tua nuova password è la seguente: <b>" & myPass & "</b><br/><br/>"
                body += "<a href=""" + GridSettings.GUIAppURL + """>Accedi a Drake</a><br/><br/>"
                body += "</body>"
                body += "</html>"
                MyUtil.ScriviLog(General.General.MessageType.Info, "ResetUserPasswordByName", "Sending reset password email to " + dtUser.Rows(0)("USER_EMAIL"), "WcfLogin.svc", "", "", "")
                ' The mail goes to the stored USER_EMAIL, with SMTP host, sender and credentials
                ' taken from app settings. Sending happens inside the Try after the update has
                ' succeeded, so a mail failure returns 'ERR:' plus the exception text even though
                ' the new password is already stored.
                MyUtil.InviaEmail(MyUtil.RecoverAppSetting("SMTP", "WcfUtil.svc.vb r44a", ""), _
                                  MyUtil.RecoverAppSetting("MailFrom", "WcfUtil.svc.vb r44a", ""), _
                                  dtUser.Rows(0)("USER_EMAIL"), "", "", "Recupero Password Drake", body, _
                                  "WcfUtil.svc.vb r44b", "", "", "", False, "", "", _
                                  MyUtil.RecoverAppSetting("UserSmtp", "WcfUtil.svc.vb r44c", ""), _
                                  MyUtil.RecoverAppSetting("PswSmtp", "WcfUtil.svc.vb r44d", ""))
                ' With an OTP mode the caller receives the new password directly. Without one it
                ' receives only 'OK', and the password travels only in the e-mail.
                Return If(OtpMode <> "", myPass, "OK")
            Else
                MyUtil.ScriviLog(General.General.MessageType.Errore, "ResetUserPasswordByName", "ERR: Generic Error", "WcfLogin.svc", "", "", "")
                Return "ERR: Generic Error"
            End If

        Catch ex As Exception
            'errore generico,ritorno errore generico.
            Return "ERR:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes one row to CRM_UX_LOG_ACCESSI for a known SID and, depending on OtpMode, stores the
    ''' code that ValidateOtp later checks. OtpMode is upper-cased here but compared as given in
    ''' ValidateOtp, and a null OtpMode fails at ToUpper.
    ''' </summary>
    <WebInvoke(UriTemplate:="/LogAccess", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function LogAccess(ByVal UserSid As String, ByVal UserName As String, OtpMode As String, IpAddress As String) As String Implements IWcfLogin.LogAccess
        Dim tmpU As Utente = getDatiUtenteBySID(UserSid)
        If tmpU Is Nothing Then
            Return "ERR:UserNotFound"
        Else
            Dim OTP As String
            ' TWILIO stores a fixed placeholder. DEBUG stores the current time as yyyyMMddHHmm,
            ' twelve digits, which is the code the DEBUG branch of ValidateOtp expects back. Any
            ' other mode stores an empty code.
            Select Case OtpMode.ToUpper()
                Case "TWILIO"
                    OTP = "TWILIO_CODE" 'il codice lo genera twilio, lo qua lo usiamo solo come placeholder
                Case "DEBUG"
                    OTP = DateAndTime.Now.ToString("yyyyMMddHHmm")
                Case Else
                    OTP = "" 'qua salviamo solo l'utente per calcolare alert di sicurezza
            End Select
            ' OTPUsed starts at 1 when no code was stored and at 0 otherwise. A plain access row
            ' is therefore never picked by the OTPUsed = 0 update in ValidateOtp, and its DEBUG
            ' branch reports it as already used. OTP is inserted without EscapeSql, and its value
            ' comes only from the branches above.
            Dim query As String = $"INSERT INTO CRM_UX_LOG_ACCESSI(UserSid, UserName, IpAddress, OTP, OTPUsed) VALUES('{EscapeSql(UserSid)}', '{EscapeSql(UserName)}', '{EscapeSql(IpAddress)}', '{OTP}', '{IIf(String.IsNullOrEmpty(OTP), 1, 0)}')"
            Dim res As Boolean = MyUtil.ExecuteSQLCommand(query, "WcfLogin.svc r399", 1, CommandType.Text, "")
            ' The failure text here has no spaces, unlike 'ERR: Generic Error' in the password
            ' methods, so callers that match on text have to handle both forms.
            If (res) Then
                Return "OK"
            Else
                Return "ERR:GenericError"
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks an OTP according to the mode and returns 'OK' or an 'ERR:' code. OtpMode is matched
    ''' case-sensitively, and anything other than TWILIO, DEBUG or RESET, including an empty string,
    ''' returns 'ERR:UnknownMethod'. Exceptions raised by the Twilio calls are not caught here and
    ''' reach the caller.
    ''' </summary>
    <WebInvoke(UriTemplate:="/ValidateOtp", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function ValidateOtp(ByVal UserSid As String, ByVal UserName As String, Otp As String, OtpMode As String) As String Implements IWcfLogin.ValidateOtp
        Select Case OtpMode
            'validazione tramite twilio
            Case "TWILIO"
                ' ORs TLS 1.2 into the process-wide ServicePointManager setting before any Twilio
                ' call, keeping protocols already enabled. The change applies to every later
                ' outgoing connection in the process.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12

                InitTwilio()

                ' PhoneNumber receives USER_NOTE, which RegisterTotp fills with the Twilio factor
                ' sid. It is passed as the factor the challenge is created against, with UserSid
                ' as the entity identity.
                Dim PhoneNumber = MyUtil.QueryScalar(CommandType.Text, "SELECT TOP 1 USER_NOTE FROM CRM_UTENTI WHERE USER_SID = '" & EscapeSql(UserSid) & "'", "", "", "")
                Dim createChallengeOptions As Twilio.Rest.Verify.V2.Service.Entity.CreateChallengeOptions =
                    New Twilio.Rest.Verify.V2.Service.Entity.CreateChallengeOptions(CStr(GridSettings.GetCustomProperty("TwilioServiceSid", Nothing)), UserSid, CStr(PhoneNumber))


                ' The user's code is sent as the challenge's AuthPayload, so Twilio evaluates it
                ' while creating the challenge, and the returned Status already tells whether it
                ' matched.
                createChallengeOptions.AuthPayload = Otp
                Dim challenge As Twilio.Rest.Verify.V2.Service.Entity.ChallengeResource = Twilio.Rest.Verify.V2.Service.Entity.ChallengeResource.Create(createChallengeOptions, Nothing)

                ' On approval, one unused access row for the SID is marked used. UPDATE TOP (1)
                ' has no ordering, so which pending row is consumed is not fixed. The update's
                ' result is ignored, and 'OK' is returned even if no pending row existed.
                If (challenge.Status = ChallengeResource.ChallengeStatusesEnum.Approved) Then
                    'codice giusto, è stato approvato
                    'verifichiamo se esiste, ancora non utilizzato e segnamolo come utilizzato
                    MyUtil.ExecuteSQLCommand(String.Format("UPDATE TOP (1) CRM_UX_LOG_ACCESSI SET OtpUsed = 1 WHERE UserSid = '{0}' AND OTPUsed = 0", EscapeSql(UserSid)), "WcfLogin.svc 425", 1, CommandType.Text, "")

                    Return "OK"

                Else

                    Return "ERR:TwilioError"

                End If
            Case "DEBUG"
                ' Finds access rows with this SID, login and code. Only the first row returned is
                ' examined, so among duplicates of the same minute's code, whichever row comes
                ' first decides the outcome.
                Dim query As String = $"SELECT * FROM CRM_UX_LOG_ACCESSI WHERE UserSid = '{EscapeSql(UserSid)}' AND UserName = '{EscapeSql(UserName)}' AND OTP = '{EscapeSql(Otp)}'"

                Dim tmpDt As DataTable = MyUtil.getDataTable(CommandType.Text, query, "dtOtp", "WcfLogin.svc r415", "", "")
                If (tmpDt Is Nothing) Then
                    Return "ERR:QueryError"
                End If
                If (tmpDt.Rows.Count = 0) Then
                    Return "ERR:OtpNotFound"
                End If
                ' The checks run in a fixed order: query failure, no match, already used, then
                ' age. Only a code that passes all four is consumed.
                If (tmpDt.Rows(0)("OtpUsed") = True) Then
                    Return "ERR:OtpAlreadyUsed"
                End If
                ''verifichiamo che non sia scaduto (validità per 5 minuti)
                If (tmpDt.Rows(0)("TimeStamp") < DateTime.Now.AddMinutes(-5)) Then
                    ' A code is valid for five minutes from the row's TimeStamp. A row stamped
                    ' 10:00 and checked at 10:06 is older than the 10:01 cutoff and is rejected.
                    Return "ERR:OtpExpired"
                End If
                'segniamolo come utilizzato
                MyUtil.ExecuteSQLCommand(String.Format("UPDATE CRM_UX_LOG_ACCESSI SET OtpUsed = 1 WHERE Id = {0}", tmpDt.Rows(0)("Id")), "WcfLogin.svc 425", 1, CommandType.Text, "")
                ' The row is marked used by Id before 'OK' is returned, so the same code cannot
                ' pass a second time.
                Return "OK"
            ' Runs the same Twilio challenge as the TWILIO branch. On approval it also reactivates
            ' the user and blanks USER_NOTE and the two Google columns, discarding the stored
            ' factor sid and the VERIFICATO mark that VerifyOtp writes. A later TWILIO validation
            ' then has no factor until RegisterTotp runs again.
            Case "RESET"
                System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12

                InitTwilio()

                Dim PhoneNumber = MyUtil.QueryScalar(CommandType.Text, "SELECT TOP 1 USER_NOTE FROM CRM_UTENTI WHERE USER_SID = '" & EscapeSql(UserSid) & "'", "", "", "")
                Dim createChallengeOptions As Twilio.Rest.Verify.V2.Service.Entity.CreateChallengeOptions =
                    New Twilio.Rest.Verify.V2.Service.Entity.CreateChallengeOptions(CStr(GridSettings.GetCustomProperty("TwilioServiceSid", Nothing)), UserSid, CStr(PhoneNumber))


                createChallengeOptions.AuthPayload = Otp
                Dim challenge As Twilio.Rest.Verify.V2.Service.Entity.ChallengeResource = Twilio.Rest.Verify.V2.Service.Entity.ChallengeResource.Create(createChallengeOptions, Nothing)

                If (challenge.Status = ChallengeResource.ChallengeStatusesEnum.Approved) Then
                    'codice giusto, è stato approvato
                    'verifichiamo se esiste, ancora non utilizzato e segnamolo come utilizzato
                    MyUtil.ExecuteSQLCommand(String.Format("UPDATE TOP (1) CRM_UX_LOG_ACCESSI SET OtpUsed = 1 WHERE UserSid = '{0}' AND OTPUsed = 0", EscapeSql(UserSid)), "WcfLogin.svc 425", 1, CommandType.Text, "")

                    MyUtil.ExecuteSQLCommand("UPDATE CRM_UTENTI SET USER_ATTIVO = 1, USER_NOTE = '', USER_GOOGLE_LOGIN = '', USER_GOOGLE_PASSWORD = '' WHERE USER_SID = '" & EscapeSql(UserSid) & "'", "", "", CommandType.Text, "")

                    Return "OK"

                Else

                    ' This error code differs from the 'ERR:TwilioError' returned by the TWILIO
                    ' branch.
                    Return "ERR:TwilioVerifyError"

                End If
            Case Else
                Return "ERR:UnknownMethod"


        End Select

    End Function

    ''' <summary>
    ''' Registers a domain and its first user. It rejects an Email already used as a login or a
    ''' PartitaIva already present, inserts a CRM_DOMINI row and then a CRM_UTENTI row linked to it,
    ''' sends a welcome mail from a template, and returns the new user's SID. Validation failures
    ''' return codes joined by ';', for example 'EMAILERR;PIVAERR'; any other failure returns
    ''' 'GENERICERR'.
    ''' </summary>
    <WebInvoke(UriTemplate:="/SignUp", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function SignUp(ByVal Nome As String,
ByVal Cognome As String,
ByVal Email As String,
ByVal Cellulare As String,
ByVal Password As String,
ByVal Attivo As Boolean,
ByVal PartitaIva As String,
ByVal CodFiscale As String,
ByVal RagioneSociale As String,
ByVal Indirizzo As String,
ByVal Cap As String,
ByVal Citta As String,
ByVal Provincia As String
) As String Implements IWcfLogin.SignUp
        Try
            'verifichiamo che email e partita iva non esistano nel sistema
            Dim ValidationErrors As New List(Of String)
            ' Email doubles as the login, so the duplicate check runs against USER_LOGIN.
            Dim rEmail = MyUtil.QueryScalar(CommandType.Text, "SELECT COUNT(*) FROM CRM_UTENTI WHERE USER_LOGIN = '" & EscapeSql(Email) & "'", "WcfLogin.svc 528", "", "")
            If (rEmail > 0) Then
                ValidationErrors.Add("EMAILERR")
            End If
            Dim rPIva = MyUtil.QueryScalar(CommandType.Text, "SELECT COUNT(*) FROM ANAGRAFICACF WHERE PARTITAIVA = '" & EscapeSql(PartitaIva) & "'", "WcfLogin.svc 528", "", "")
            If (rPIva > 0) Then
                ValidationErrors.Add("PIVAERR")
            End If
            ' Both checks run before anything is returned, so the caller sees every clash at once.
            If (ValidationErrors.Count > 0) Then
                Return String.Join(";", ValidationErrors)
            End If

            Dim InsertDomini As String = "INSERT INTO [CRM_DOMINI]
                               ([DOMINIO_DESCRIZ]
                               ,[DOMINIO_SUFFISSO]
                               ,[DOMINIO_INDIRIZZO]
                               ,[DOMINIO_CAP]
                               ,[DOMINIO_LOCALITA]
                               ,[DOMINIO_PROVINCIA]
                               ,[DOMINIO_TELEFONO]
                               ,[DOMINIO_FAX]
                               ,[DOMINIO_MAIL]
                               ,[DOMINIO_CODFISCALE]
                               ,[DOMINIO_PARTITAIVA]
                               ,[DOMINIO_TIPO]
                               ,[DOMINIO_PADRE]
                               ,[DOMINIO_ATTIVO]
                               ,[DOMINIO_ELIMINATO]
                               ,[DOMINIO_VIEWPRIVATI]
                               ,[DOMINIO_DWUSER]
                               ,[DOMINIO_DWPASS]
                               ,[DOMINIO_DWSOC]
                               ,[UTENTEMODIFICA]
                               ,[DATAMODIFICA]
                               ,[UTENTEELIMINA]
                               ,[DATAELIMINA]
                               ,[NEWSLETTER_ALTRI_DOM])
                            VALUES
                               ('" & EscapeSql(RagioneSociale) & "' /*DOMINIO_DESCRIZ*/
                               ,'" & EscapeSql(Email.Split("@"c)(1)) & "' /*DOMINIO_SUFFISSO*/
                               ,'" & Indirizzo.Replace("'", "''") & "' /*DOMINIO_INDIRIZZO*/
                               ,'" & Cap.Replace("'", "''") & "' /*DOMINIO_CAP*/
                               ,'" & Citta.Replace("'", "''") & "' /*DOMINIO_LOCALITA*/
                               ,'" & Provincia.Replace("'", "''") & "' /*DOMINIO_PROVINCIA*/
                               ,'' /*DOMINIO_TELEFONO*/
                               ,'' /*DOMINIO_FAX*/
                               ,'" & EscapeSql(Email) & "' /*DOMINIO_MAIL*/
                               ,'" & EscapeSql(CodFiscale) & "' /*DOMINIO_CODFISCALE*/
                               ,'" & EscapeSql(PartitaIva) & "' /*DOMINIO_PARTITAIVA*/
                               ,2 /*DOMINIO_TIPO*/
                               ,0 /*DOMINIO_PADRE*/
                               ,1 /*DOMINIO_ATTIVO*/
                               ,0 /*DOMINIO_ELIMINATO*/
                               ,0 /*DOMINIO_VIEWPRIVATI*/
                               ,NULL /*DOMINIO_DWUSER*/
                               ,NULL /*DOMINIO_DWPASS*/
                               ,NULL /*DOMINIO_DWSOC*/
                               ,'DEFAULT' /*UTENTEMODIFICA*/
                               ,GETDATE() /*DATAMODIFICA*/
                               ,NULL /*UTENTEELIMINA*/
                               ,NULL /*DATAELIMINA*/
                               ,0 /*NEWSLETTER_ALTRI_DOM*/
                               ); SELECT SCOPE_IDENTITY();"


            ' The two inserts run as separate statements with no transaction around them, so if
            ' the user insert fails, the domain row stays.
            Dim res = MyUtil.QueryScalar(CommandType.Text, InsertDomini, "WcfLogin.svc 528", "", "")
            ' EncryptPassword receives an empty second argument here, whereas the password update
            ' and reset paths pass a fixed string.
            Dim myNewPass As String = MyUtil.EncryptPassword(Password, "", "")

            ' The SID is a new GUID generated by the database with its dashes removed, giving 32
            ' hex characters.
            Dim UserSid = MyUtil.QueryScalar(CommandType.Text, "(SELECT REPLACE(CAST(NEWID() AS VARCHAR(50)), '-', ''))", "", "", "")


            ' The user starts with an empty USER_NOTE, where RegisterTotp later stores the Twilio
            ' factor sid, and with USER_ATTIVO set from Attivo as 1 or 0. An inactive sign-up
            ' becomes active when VerifyOtp confirms a factor.
            Dim InsertUtente As String = "INSERT INTO [CRM_UTENTI]
                       ([USER_DOMINIO]
                       ,[USER_GRUPPO]
                       ,[USER_SUPER]
                       ,[USER_SPECIAL_AUTH]
                       ,[USER_TEMPLATE]
                       ,[USER_ADMIN]
                       ,[USER_ADMIN_TYPE]
                       ,[USER_LEVEL]
                       ,[USER_LINKED]
                       ,[USER_LOGIN]
                       ,[USER_PASSWD]
                       ,[USER_SID]
                       ,[USER_NOME]
                       ,[USER_COGNOME]
                       ,[USER_INDIRIZZO]
                       ,[USER_CITTA]
                       ,[USER_CAP]
                       ,[USER_NAZIONE]
                       ,[USER_TELEFONO]
                       ,[USER_CELLULARE]
                       ,[USER_FAX]
                       ,[USER_INTERNOTEL]
                       ,[USER_EMAIL]
                       ,[USER_FOTO]
                       ,[USER_NOTE]
                       ,[USER_ATTIVO]
                       ,[USER_ELIMINATO]
                       ,[USER_ABILITAAPI]
                       ,[USER_ABILITASCHEDE]
                       ,[USER_CAMPAGNETPL]
                       ,[USER_ECCEZIONI]
                       ,[USER_DESIGNSCHEDE]
                       ,[USER_READONLY]
                       ,[USER_INTERNAL_MAIL]
                       ,[USER_ADMINCAMPICALC]
                       ,[USER_ENABLE_FORWARD_MESSAGE]
                       ,[USER_MENUAUTOOPEN]
                       ,[USER_MENUAUTOLOCK]
                       ,[USER_MENUINITIAL]
                       ,[USER_LASTGRID]
                       ,[USER_LASTPARAMGRID]
                       ,[USER_LASTVSKDGRID]
                       ,[USER_LASTSHEET]
                       ,[USER_LASTROWSHEET]
                       ,[USER_LASTVSKDSHEET]
                       ,[USER_GOOGLE_ENABLE]
                       ,[USER_GOOGLE_LOGIN]
                       ,[USER_GOOGLE_PASSWORD]
                       ,[USER_SAMACCOUNT]
                       ,[UTENTEMODIFICA]
                       ,[DATAMODIFICA]
                       ,[UTENTEELIMINA]
                       ,[DATAELIMINA]
                       ,[DATAEDITPASSWORD]
                       ,[USER_DEFAULTCALENDARS])
                 VALUES
                       (" + res.ToString + " /* USER_DOMINIO */
                       ,'' /*USER_GRUPPO*/
                       ,0 /*USER_SUPER*/
                       ,0 /*USER_SPECIAL_AUTH*/
                       ,1 /*USER_TEMPLATE*/
                       ,0 /*USER_ADMIN*/
                       ,'DM' /*USER_ADMIN_TYPE*/
                       ,1 /*USER_LEVEL*/
                       ,0 /*USER_LINKED*/
                       ,'" + EscapeSql(Email) + "' /*USER_LOGIN*/
                       ,'" + myNewPass + "' /*USER_PASSWD*/
                       ,'" + UserSid + "' /*USER_SID*/
                       ,'" + Nome.Replace("'", "''") + "' /*USER_NOME*/
                       ,'" + Cognome.Replace("'", "''") + "' /*USER_COGNOME*/
                       ,'' /*USER_INDIRIZZO*/
                       ,'' /*USER_CITTA*/
                       ,'' /*USER_CAP*/
                       ,'' /*USER_NAZIONE*/
                       ,'' /*USER_TELEFONO*/
                       ,'" + EscapeSql(Cellulare.ToString) + "' /*USER_CELLULARE*/
                       ,'' /*USER_FAX*/
                       ,NULL /*USER_INTERNOTEL*/
                       ,'" + EscapeSql(Email) + "' /*USER_EMAIL*/
                       ,NULL /*USER_FOTO, image,*/
                       ,'' /*USER_NOTE, varchar(255),*/
                       ," + Convert.ToInt32(Attivo).ToString + " /*USER_ATTIVO*/
                       ,0 /*USER_ELIMINATO*/
                       ,1 /*USER_ABILITAAPI*/
                       ,0 /*USER_ABILITASCHEDE*/
                       ,0 /*USER_CAMPAGNETPL*/
                       ,0 /*USER_ECCEZIONI*/
                       ,0 /*USER_DESIGNSCHEDE*/
                       ,0 /*USER_READONLY*/
                       ,0 /*USER_INTERNAL_MAIL*/
                       ,0 /*USER_ADMINCAMPICALC*/
                       ,0 /*USER_ENABLE_FORWARD_MESSAGE*/
                       ,0 /*USER_MENUAUTOOPEN*/
                       ,0 /*USER_MENUAUTOLOCK*/
                       ,'' /*USER_MENUINITIAL*/
                       ,NULL /*USER_LASTGRID*/
                       ,NULL /*USER_LASTPARAMGRID*/
                       ,NULL /*USER_LASTVSKDGRID*/
                       ,NULL /*USER_LASTSHEET,*/
                       ,NULL /*USER_LASTROWSHEET*/
                       ,NULL /*USER_LASTVSKDSHEET*/
                       ,0 /*USER_GOOGLE_ENABLE*/
                       ,'' /*USER_GOOGLE_LOGIN*/
                       ,'' /*USER_GOOGLE_PASSWORD*/
                       ,'' /*USER_SAMACCOUNT*/
                       ,0 /*UTENTEMODIFICA*/
                       ,GETDATE() /*DATAMODIFICA*/
                       ,NULL /*UTENTEELIMINA*/
                       ,NULL /*DATAELIMINA*/
                       ,GETDATE() /*DATAEDITPASSWORD*/
                       ,NULL /*USER_DEFAULTCALENDARS*/)"
            ' Only the success of the user insert decides the result; the welcome mail that
            ' follows cannot change it.
            Dim res2 = MyUtil.ExecuteSQLCommand(InsertUtente, "WcfLogin.svc 644", 1, CommandType.Text, "")

            If (res2) Then
                'invio mail di benvenuto
                Try
                    ' Subject and body come from the first row whose _Code is 'REGISTRATION', and
                    ' each {USER_...} placeholder is replaced with the raw sign-up value. A
                    ' missing template or a send error is only logged, and the SID is still
                    ' returned.
                    Dim Mail As DataSet = MyUtil.getDataSet(CommandType.Text, "SELECT * FROM vDRKMAIL WHERE _Code = 'REGISTRATION'", "Mail", "", "", "")
                    Dim Oggetto As String = Mail.Tables(0).Rows(0).Item("_Subject").ToString
                    Dim Corpo As String = Mail.Tables(0).Rows(0).Item("_Message").ToString
                    Corpo = Corpo.Replace("{USER_NOME}", Nome)
                    Corpo = Corpo.Replace("{USER_COGNOME}", Cognome)
                    Corpo = Corpo.Replace("{USER_EMAIL}", Email)
                    Corpo = Corpo.Replace("{USER_PIVA}", PartitaIva)
                    Corpo = Corpo.Replace("{USER_CODFISCALE}", CodFiscale)
                    Corpo = Corpo.Replace("{USER_RAGSOC}", RagioneSociale)

                    MyUtil.InviaEmail(MyUtil.RecoverAppSetting("SMTP", "WcfUtil.svc.vb r44a", ""), MyUtil.RecoverAppSetting("MailFrom", "WcfUtil.svc.vb r44a", ""), Email, "", "", Oggetto, Corpo, "", "", "", "", False, "", "", MyUtil.RecoverAppSetting("UserSmtp", "WcfUtil.svc.vb r44c", ""), MyUtil.RecoverAppSetting("PswSmtp", "WcfUtil.svc.vb r44d", ""))
                Catch ex As Exception
                    MyUtil.ScriviLog(General.General.MessageType.Exception, "SignUp", ex.Message, "WcfLogin.svc", "", "", "")
                End Try

                Return UserSid
            Else
                Return "GENERICERR"
            End If
        Catch ex As Exception
            Return "GENERICERR"
        End Try
    End Function

    ''' <summary>
    ''' TWILIO: creates a Twilio Verify TOTP factor for the user, keeps its sid in CRM_UTENTI.USER_NOTE
    ''' (where ValidateOtp reads it) and returns {"FactorSid", "Binding"} as JSON; the binding holds the
    ''' secret and URI the user's authenticator app takes. VerifyOtp then confirms the factor.
    ''' </summary>
    <WebInvoke(UriTemplate:="/RegisterTotp", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function RegisterTotp(OtpMode As String, UserSid As String, Username As String) As String Implements IWcfLogin.RegisterTotp
        ' OtpMode is matched case-sensitively. In TWILIO mode the factor is created on Twilio's
        ' side first, and its sid is stored locally only after Create returns.
        Select Case OtpMode
            Case "TWILIO"
                InitTwilio()

                System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12

                Dim factor As Twilio.Rest.Verify.V2.Service.Entity.NewFactorResource = Twilio.Rest.Verify.V2.Service.Entity.NewFactorResource.Create(
                    New Twilio.Rest.Verify.V2.Service.Entity.CreateNewFactorOptions(CStr(GridSettings.GetCustomProperty("TwilioServiceSid", Nothing)), UserSid, Username,
                                                                                   Twilio.Rest.Verify.V2.Service.Entity.NewFactorResource.FactorTypesEnum.Totp), Nothing)

                ' This is the only statement in the class that passes its values as parameters
                ' instead of building them into the SQL text.
                MyUtil.InsertUpdateDelete(CommandType.Text, "UPDATE CRM_UTENTI SET USER_NOTE = @factor WHERE USER_SID = @sid", "", "WcfLogin.svc RegisterTotp", factor.Sid, UserSid)

                Return JsonConvert.SerializeObject(New With {.FactorSid = factor.Sid, .Binding = factor.Binding})

            ' DEBUG registers and stores nothing; the DEBUG branch of ValidateOtp works from
            ' LogAccess rows instead.
            Case "DEBUG"

                Return "OK"

            Case Else
                Return "ERR:UnknownMethod"
        End Select
    End Function

    ''' <summary>
    ''' Confirms a newly registered TOTP factor by sending the user's first code as the AuthPayload
    ''' of a factor update. A Verified status activates the user and writes 'VERIFICATO' and the
    ''' current time, as text, into the Google columns; the RESET branch of ValidateOtp clears that
    ''' mark. DEBUG returns 'OK' without changing anything, and any other mode returns
    ''' 'ERR:UnknownMethod'.
    ''' </summary>
    <WebInvoke(UriTemplate:="/VerifyOtp", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function VerifyOtp(OtpMode As String, UserSid As String, FactorSid As String, Otp As String) As String Implements IWcfLogin.VerifyOtp
        Select Case OtpMode

            Case "TWILIO"

                Dim TwilioAccountSid = GridSettings.GetCustomProperty("TwilioAccountSid", Nothing)

                Dim TwilioAuthToken = GridSettings.GetCustomProperty("TwilioAuthToken", Nothing)

                InitTwilio()

                System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12

                ' FactorSid is used exactly as the caller gives it; it is not read from USER_NOTE,
                ' where RegisterTotp stored it.
                Dim updateFactorOptions As Twilio.Rest.Verify.V2.Service.Entity.UpdateFactorOptions =
                    New Twilio.Rest.Verify.V2.Service.Entity.UpdateFactorOptions(CStr(GridSettings.GetCustomProperty("TwilioServiceSid", Nothing)), UserSid, FactorSid)


                updateFactorOptions.AuthPayload = Otp
                Dim factor As Twilio.Rest.Verify.V2.Service.Entity.FactorResource = Twilio.Rest.Verify.V2.Service.Entity.FactorResource.Update(updateFactorOptions, Nothing)

                If (factor.Status = FactorResource.FactorStatusesEnum.Verified) Then

                    MyUtil.ExecuteSQLCommand("UPDATE CRM_UTENTI SET USER_ATTIVO = 1, USER_GOOGLE_LOGIN = 'VERIFICATO', USER_GOOGLE_PASSWORD = CAST(getDate() AS VARCHAR) WHERE USER_SID = '" & EscapeSql(UserSid) & "'", "", "", CommandType.Text, "")

                    Return "OK"

                Else

                    Return "ERR:TwilioVerifyError"

                End If


            Case "DEBUG"

                Return "OK"

            Case Else
                Return "ERR:UnknownMethod"
        End Select

    End Function

    ''' <summary>
    ''' Configures the static Twilio client with the account sid and token from GridSettings each
    ''' time it runs. TwilioClient is process-wide, so this affects every request in the process.
    ''' Its log entries always name RegisterTotp, even when reached from ValidateOtp or VerifyOtp.
    ''' </summary>
    Private Sub InitTwilio()
        Dim TwilioAccountSid = GridSettings.GetCustomProperty("TwilioAccountSid", Nothing)

        Dim TwilioAuthToken = GridSettings.GetCustomProperty("TwilioAuthToken", Nothing)

        Twilio.TwilioClient.Init(CStr(TwilioAccountSid), CStr(TwilioAuthToken))

        Dim _useProxy As String = ConfigurationManager.AppSettings("UseProxy")

        MyUtil.ScriviLog(General.General.MessageType.Info, "RegisterTotp", "Use Proxy = " & _useProxy, "WcfLogin.svc", "", "", "")

        ' Only the exact string '1' enables the proxy. Any other value, or a missing key, leaves
        ' the client as Init configured it.
        If _useProxy = "1" Then
            'Aggiungere nella configurazione la voce "ProxyServerUrl" e su localhost deve avere un caricato un valore(Es. 10.14.1.99:1080)
            Dim _proxyServerUrl As String = ConfigurationManager.AppSettings("ProxyServerUrl")
            Dim _httpClientHandler As HttpClientHandler
            _httpClientHandler = New HttpClientHandler() With {.Proxy = New System.Net.WebProxy(_proxyServerUrl), .UseProxy = True}

            MyUtil.ScriviLog(General.General.MessageType.Info, "RegisterTotp", "Use proxyUrl = " & _proxyServerUrl, "WcfLogin.svc", "", "", "")
            Dim _twilioHttpClient As HttpClient
            _twilioHttpClient = New HttpClient(_httpClientHandler)
            ' ProxyUsername must exist in app settings, because ToString is called on it. The
            ' joined string is at least ':', of length 1, so Length > 1 means the username or the
            ' password is non-empty.
            Dim _proxyAuth As String = ConfigurationManager.AppSettings("ProxyUsername").ToString() & ":" & ConfigurationManager.AppSettings("ProxyPassword")
            If _proxyAuth.Length > 1 Then
                MyUtil.ScriviLog(General.General.MessageType.Info, "RegisterTotp", "Use Auth = " & ConfigurationManager.AppSettings("ProxyUsername"), "WcfLogin.svc", "", "", "")
                _httpClientHandler.Proxy.Credentials = New System.Net.NetworkCredential(ConfigurationManager.AppSettings("ProxyUsername"), ConfigurationManager.AppSettings("ProxyPassword"))
            End If
            ' The rest client wraps the proxied HttpClient and is installed as the global Twilio
            ' client in place of the one Init prepared, so later Twilio calls go through the
            ' proxy.
            Dim restClient As New Clients.TwilioRestClient(CStr(TwilioAccountSid), CStr(TwilioAuthToken), Nothing, Nothing,
             New Twilio.Http.SystemNetHttpClient(_twilioHttpClient), Nothing)
            Twilio.TwilioClient.SetRestClient(restClient)

            MyUtil.ScriviLog(General.General.MessageType.Info, "RegisterTotp", "Rest Client set", "WcfLogin.svc", "", "", "")

        End If
    End Sub
End Class
