Imports System.ServiceModel.Web
Imports System.Text.RegularExpressions
Imports System.IO
Imports Newtonsoft.Json

Partial Public Class WcfUXManager
    Implements IWcfUXManager

#Region "VARIABLES"
#End Region

    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/InsertNewsletter")>
    Public Function InsertNewsletter(UserSID As String, Oggetto As String, MailContent As String, FromAddress As String, FromName As String, ReplyTo As String, DataInvio As String, Package As String, IdList As String, Tipo As String, CampoMail As String, CampiExtra As String, Tracking As Boolean, Prova As Boolean, IdBozza As String, LstAllegati As List(Of String), SingolaAnagrafica As Boolean, AmbitoAnagrafica As String, CrmChiavetabAnagrafica As String, NlAmico As Boolean, NlUnsubscribe As Boolean, NlFirma As String) As String Implements IWcfUXManager.InsertNewsletter

        ' A SID that matches no user returns Nothing before any content is built or saved.
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return Nothing
        End If

        ' A second connection object built from GridSettings; it is used only for the
        ' OBJ_URL_REWRITE inserts inside the link loop.
        Dim mGenController As New General.General(GridSettings.DataConnOBJ, CInt(GridSettings.dbTypeData))
        Dim NlFootContent As String = ""
        Dim NlBottomContent As String = ""
        Dim NlSpacerText As String = ""
        Dim MailContentTotale As String
        Dim Query As String
        Dim Id As Integer
        Dim flagProva As Integer

        If NlAmico Then
            ' {m} and {ut} are stored in the message as literal placeholders, just like {um} in
            ' the tracking image and {@} in the built-in footer.
            NlBottomContent = "<br><hr><div style=""text-align:left;font-family:Verdana;font-size:7pt;"">Vuoi far conoscere ad un tuo amico? <b><a target=""_blank"" href=""" & GridSettings.GUIAppURL & "Newsletter/Inoltro.aspx?m={m}&ut={ut}"">Clicca qui!</a></b></div>"
        End If

        If NlUnsubscribe Then
            ' A Disiscrizione.html template under the application path is preferred, with {URL}
            ' replaced by the application URL minus its trailing slash. Without the file, the
            ' built-in footer is used.
            If File.Exists(GridSettings.GUIAppPath.TrimEnd("\"c) & "\ModelliMail\Disiscrizione.html") Then
                NlFootContent = File.ReadAllText(GridSettings.GUIAppPath.TrimEnd("\"c) & "\ModelliMail\Disiscrizione.html").Replace("{URL}", GridSettings.GUIAppURL.TrimEnd("/"c))
            Else
                NlFootContent = "<br><hr><div style=""text-align:left;font-family:Verdana;font-size:7pt;"">Se non desideri più ricevere la newsletter <b><a target=""_blank"" href=""" & GridSettings.GUIAppURL & "Newsletter/Disiscrizione.aspx{@}&m={m}"">clicca qui</a></b>.<br> A norma dell'articolo 13 legge 196/03, il cliente potrà avere accesso ai suoi dati, chiederne la modifica o la cancellazione oppure opporsi al loro utilizzo. Contoso Srl si impegna a garantire la riservatezza dei dati personali. I dati personali non saranno comunicati ad altri soggetti senza un espresso consenso.<br><br></div>"
            End If
        End If

        ' The signature block is always appended, even when NlFirma is empty.
        NlSpacerText = "<br><hr><div style=""text-align:left;font-family:Verdana;font-size:7pt;"">" & NlFirma & "</div>"

        ' The order is fixed: body, forward link, unsubscribe footer, signature, and then, when
        ' tracking is on, the tracking image.
        MailContentTotale = MailContent & NlBottomContent & NlFootContent & NlSpacerText

        If Tracking Then
            MailContentTotale = MailContentTotale & "<img border=""0"" src=""" & GridSettings.GUIAppURL & "Newsletter/UT.aspx?um={um}&m={m}"" />"
        End If

        If Prova Then flagProva = 1 Else flagProva = 0

        Dim LstAllegatiString As String = ""
        For i As Integer = 0 To LstAllegati.Count - 1
            LstAllegatiString = LstAllegatiString & (LstAllegati(i) & "||")
        Next

        If LstAllegatiString.Length > 0 Then
            LstAllegatiString = LstAllegatiString.Remove(LstAllegatiString.Length - 2, 2)
        End If

        Dim DataScadenza As String

        ' DataInvio is parsed with CDate and rewritten in a sortable format. An empty value gives
        ' "", which the CAST in the insert turns into SQL Server's base datetime, and
        ' GetNewsletterQueue shows that value as NULL.
        DataScadenza = If(String.IsNullOrEmpty(DataInvio), "", Format(CDate(DataInvio), "yyyy-MM-ddTHH:mm:ss"))

        Dim sIdBozza As String = ""
        ' IdDraft receives SQL NULL when no draft is given, and the quoted draft id otherwise.
        If String.IsNullOrEmpty(IdBozza) Then sIdBozza = "NULL" Else sIdBozza = "'" & Replace(IdBozza, "'", "''") & "'"

        ' The message is saved as STARTING with sent 0. Any '.' in the formatted date is turned
        ' into ':' so the CAST reads the time part.
        Query = "INSERT INTO NewsletterMessaggi (subj, fromfield, fromname, ReplyTo, [message], datains, datainvio, [status], [sent], iduser, allegato, Filtro, Campi, FlagProva, Package, IdDraft) " &
            " VALUES ('" & Replace(Oggetto, "'", "''") & "','" & Replace(FromAddress, "'", "''") & "','" & Replace(FromName, "'", "''") & "','" & Replace(ReplyTo, "'", "''") & "','" & Replace(MailContentTotale, "'", "''") & "', GETDATE(), CAST('" & Replace(Replace(DataScadenza, ".", ":"), "'", "''") & "' AS DATETIME), 'STARTING', 0," & Utente.USER_ID.ToString() & ", '" & Replace(LstAllegatiString, "'", "''") & "', '" & Replace(Tipo, "'", "''") & "','" & Replace(CampoMail & CampiExtra, "'", "''") & "', " & flagProva.ToString() & ",'" & Replace(Package, "'", "''") & "', " & sIdBozza & ");SELECT SCOPE_IDENTITY(); "


        Try
            ' The new message id from SCOPE_IDENTITY is needed by the list row, by the link rows
            ' and by the attachment folder below.
            Id = MyUtil.QueryScalar(CommandType.Text, Query, "ScriviMail.ascx.vb R.168", "UX", "")

            Query = "INSERT INTO NewsletterListeMessaggi(messageid,listid,CodiceAmbito,ChiaviTab,entered,modified) "
            ' A send to a single record stores its ambito and record key. A send to a list leaves
            ' both columns empty.
            If SingolaAnagrafica Then
                Query = Query & "VALUES('" & Id.ToString() & "','" & Replace(IdList, "'", "''") & "','" & Replace(AmbitoAnagrafica, "'", "''") & "','" & Replace(CrmChiavetabAnagrafica, "'", "''") & "',GETDATE(),GETDATE())"
            Else
                Query = Query & "VALUES('" & Id.ToString() & "','" & Replace(IdList, "'", "''") & "','','',GETDATE(),GETDATE())"
            End If
            If Not MyUtil.ExecuteSQLCommand(Query, "ScriviMail.ascx.vb R.177", "UX", CommandType.Text, "") Then
                Return "Errore durante la schedulazione della newsletter!"
            End If

            Dim linktext As String
            Dim linkh As String
            Dim idListaLink As String = ""

            Dim txt As String
            Dim linkMatch As Match
            ' Matches tokens of the form {[text+target]}. "{[Site+page.html]}" gives the link text
            ' "Site" and the target "page.html". A token with no '+' makes Split(...)(1) throw,
            ' which the Catch returns as the message.
            Dim matches As MatchCollection = Regex.Matches(MailContentTotale, "\{\[+[\w\./\[\]\+\s:_\-\?\,\;\*""\(\)='&%\$£|!\^°@#]+\]\}")
            For Each linkMatch In matches
                txt = linkMatch.Value
                ' stringa da sostituire
                linktext = txt.Split("+"c)(0).Replace("{[", "").Replace("]", "")
                ' descrizione del link
                linkh = txt.Split("+"c)(1).Replace("[", "").Replace("]}", "")
                ' riferimento
                Dim idmsg As String = Id
                Dim idut As String = Utente.USER_ID
                ' Each link gets a NewsletterLinkRewrite row holding the sender and the message.
                ' IdLista is always written as NULL because idListaLink is never assigned.
                Query = "INSERT INTO NewsletterLinkRewrite ([Link],[TxtLink],[Mittente],[IdMessaggio],[IdLista]) VALUES ('" & linkh.ToString().Replace("'", "''") & "','" & linktext.ToString().Replace("'", "''") & "','" & idut.ToString() & "'," & idmsg.ToString() & "," & If(String.IsNullOrEmpty(idListaLink), "NULL", idListaLink) & "); SELECT SCOPE_IDENTITY(); "

                Dim urlrewrite As String = MyUtil.QueryScalar(CommandType.Text, Query, "ScriviMail.ascx.vb R.248", "UX", "")

                ' The token is replaced by an anchor to TraceLink.aspx followed by the rewrite id
                ' and the {ut} placeholder, showing the original link text.
                Dim linkreplace As String = "<a style=""text-decoration:none; color:#c02223"" href=""" & GridSettings.GUIAppURL & "Newsletter/TraceLink.aspx/" & urlrewrite.ToString() & "/{ut}/"" target=""_blank"">" & linktext.ToString() & "</a>"

                ' String.Replace swaps every occurrence of the token at once. A repeated identical
                ' token therefore points to the first rewrite row, while its later matches still
                ' insert rows of their own.
                MailContentTotale = MailContentTotale.Replace(linkMatch.Value, linkreplace)

                ' Each rewrite id gets an OBJ_URL_REWRITE row whose click count starts at zero.
                Query = "INSERT INTO OBJ_URL_REWRITE ([idUrl],[CountClick]) VALUES (" & urlrewrite.ToString() & ",0)"
                mGenController.ExecuteSQLCommand(Query, "ScriviMail.ascx.vb R.271", "UX", CommandType.Text, "")

            Next
            ' The content saved by the first insert still has the raw tokens, so it is overwritten
            ' here with the rewritten HTML. The first insert had to run first to provide the Id
            ' used in the links.
            Query = "UPDATE NewsletterMessaggi SET [message] = '" & MailContentTotale.ToString().Replace("'", "''") & "' WHERE id = " & Id.ToString()
            MyUtil.ExecuteSQLCommand(Query, "ScriviMail.ascx.vb R.265", "UX", CommandType.Text, "")

            If LstAllegatiString.Length > 0 Then
                ' Attachments go into a folder named after the message id, appended directly to
                ' GUINewsletterMedia.
                Directory.CreateDirectory(GridSettings.GUINewsletterMedia & (Id.ToString))
                ' GetFileName reduces the draft id and each attachment to bare file names, so only
                ' names inside the media folders are used.
                IdBozza = Path.GetFileName(IdBozza)
                For i As Integer = 0 To LstAllegati.Count - 1
                    LstAllegati(i) = Path.GetFileName(LstAllegati(i))
                    ' A file that is not in the media root but is in the draft's Bozza_<id> folder
                    ' is first copied into the root.
                    If Not File.Exists(GridSettings.GUINewsletterMedia & LstAllegati(i)) And Not String.IsNullOrEmpty(IdBozza) Then

                        If File.Exists(GridSettings.GUINewsletterMedia & "Bozza_" & IdBozza & "\" & LstAllegati(i)) Then
                            File.Copy(GridSettings.GUINewsletterMedia & "Bozza_" & IdBozza & "\" & LstAllegati(i), GridSettings.GUINewsletterMedia & LstAllegati(i))
                        End If
                    End If
                    ' The file is then copied into the message folder and removed from the root.
                    ' The first missing file returns a warning at once, and by then the message
                    ' and any earlier attachments have already been saved.
                    If File.Exists(GridSettings.GUINewsletterMedia & LstAllegati(i)) Then
                        File.Copy(GridSettings.GUINewsletterMedia & LstAllegati(i), GridSettings.GUINewsletterMedia & Id.ToString & "\" & LstAllegati(i))
                        File.Delete(GridSettings.GUINewsletterMedia & LstAllegati(i))
                    Else
                        Return "Attenzione: Impossibile recuperare tutti gli allegati"
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception is returned as its message text in place of "OK".
            Return ex.Message
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Deletes only a draft that BozzeVisibili lets the caller see, and returns the result of
    ''' ExecuteSQLCommand.
    ''' </summary>
    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/DeleteNewsletterBozza")> _
    Public Function DeleteNewsletterBozza(ByVal UserSID As String, ByVal IdBozza As String) As Boolean Implements IWcfUXManager.DeleteNewsletterBozza
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return False
        End If
        Dim Query As String = "DELETE FROM NewsletterBozze WHERE Id = '" & Replace(IdBozza, "'", "''") & "'" & BozzeVisibili(Utente)

        Return MyUtil.ExecuteSQLCommand(Query, "ScriviMail.ascx.vb r707", "UX", CommandType.Text, Utente.USER_ID.ToString)

    End Function

    ''' <summary>
    ''' Writes the given text as the Status of the message with that Id. The quotes are doubled, and
    ''' any value is accepted.
    ''' </summary>
    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/SetNewsletterStatus")> _
    Public Function SetNewsletterStatus(ByVal UserSID As String, ByVal Id As String, ByVal [Status] As String) As Boolean Implements IWcfUXManager.SetNewsletterStatus
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return False
        End If

        Dim Query As String = "UPDATE NewsletterMessaggi SET Status = '" & Replace([Status], "'", "''") & "' WHERE Id = '" & Replace(Id, "'", "''") & "'"

        Return MyUtil.ExecuteSQLCommand(Query, "ScriviMail.ascx.vb r707", "UX", CommandType.Text, Utente.USER_ID.ToString)

    End Function

    ''' <summary>
    ''' Deletes only the NewsletterMessaggi row. The list, link and attachment data written by
    ''' InsertNewsletter is not touched here.
    ''' </summary>
    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/DeleteNewsletter")> _
    Public Function DeleteNewsletter(ByVal UserSID As String, ByVal Id As String) As Boolean Implements IWcfUXManager.DeleteNewsletter
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return False
        End If
        Dim Query As String = "DELETE FROM NewsletterMessaggi WHERE Id = '" & Replace(Id, "'", "''") & "'"

        Return MyUtil.ExecuteSQLCommand(Query, "ScriviMail.ascx.vb r707", "UX", CommandType.Text, Utente.USER_ID.ToString)

    End Function

    ''' <summary>
    ''' Puts the message back to STARTING with the new send date, which is passed as text for SQL
    ''' Server to convert.
    ''' </summary>
    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/RescheduleNewsletter")> _
    Public Function RescheduleNewsletter(ByVal UserSID As String, ByVal Id As String, ByVal NewDate As String) As Boolean Implements IWcfUXManager.RescheduleNewsletter
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return False
        End If

        Dim Query As String
        Query = "UPDATE NewsletterMessaggi SET status='STARTING', datainvio = '" & Replace(NewDate, "'", "''") & "' WHERE Id = '" & Replace(Id, "'", "''") & "'"

        Return MyUtil.ExecuteSQLCommand(Query, "ScriviMail.ascx.vb r707", "UX", CommandType.Text, Utente.USER_ID.ToString)

    End Function

    ''' <summary>
    ''' Builds the three filter lists for the statistics view and serializes each one on its own, so
    ''' every dictionary value is a JSON string. Ambiti and lists appear only when some message is
    ''' linked to them.
    ''' </summary>
    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/GetNewsletterStatsFilters")> _
    Public Function GetNewsletterStatsFilters(ByVal UserSID As String) As Dictionary(Of String, String) Implements IWcfUXManager.GetNewsletterStatsFilters
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return Nothing
        End If

        Dim dtAmbiti As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT DISTINCT amb.CodiceAmbito, DescAmbito FROM NewsletterListeMessaggi nlm LEFT JOIN CRM_LISTERICERCHE lr ON nlm.listid = lr.Id LEFT JOIN CRM_AMBITI amb ON lr.VisuaTab = amb.CodiceAmbito WHERE amb.CodiceAmbito IS NOT NULL ORDER BY DescAmbito ", "dtAmbiti", "WcfUXManager r3187", "", "")

        Dim dtList As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT DISTINCT lr.Id, lr.NomeRicerca FROM NewsletterListeMessaggi nlm LEFT JOIN CRM_LISTERICERCHE lr ON nlm.listid = lr.Id WHERE lr.Id IS NOT NULL ORDER BY lr.NomeRicerca", "dtListe", "WcfUXManager r3188", "", "")

        Dim dtPackages As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT DISTINCT Package FROM NewsletterMessaggi WHERE Package <> ''", "dtPackages", "WcfUXManager r3189", "", "")

        Dim objResult As New Dictionary(Of String, String)
        objResult.Add("Ambiti", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtAmbiti, False)))
        objResult.Add("Liste", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtList, False)))
        objResult.Add("Packages", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtPackages, False)))

        Return objResult
    End Function

    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/GetNewsletters")> _
    Public Function GetNewsletters(ByVal UserSID As String, ByVal Ambito As String, ByVal List As String, Package As String) As String Implements IWcfUXManager.GetNewsletters
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return Nothing
        End If

        ' The `WHERE 1=1` lets each optional filter append its own AND clause. Because of the
        ' joins, a message linked to several lists appears once for each list.
        Dim Query As String = "SELECT nm.Id, Subj, DataInvio, FORMAT(DataInvio, 'dd/MM/yyyy HH:mm') DataInvioFormatted, FlagProva, Status, Sent, IdUser,NumUtenti,IdDraft, lr.NomeRicerca, lr.VisuaTab Ambito "
        Query &= "FROM NewsletterMessaggi  nm LEFT JOIN NewsletterListeMessaggi nlm ON nm.id = nlm.messageid LEFT JOIN CRM_LISTERICERCHE lr ON nlm.listid = lr.Id WHERE 1=1"
        If Not String.IsNullOrEmpty(Ambito) Then
            Query = Query & " AND lr.VisuaTab = '" & Ambito.Replace("'", "''") & "'"
        End If
        If Not String.IsNullOrEmpty(List) Then
            Query = Query & " AND lr.id = '" & List.Replace("'", "''") & "'"
        End If
        If Not String.IsNullOrEmpty(Package) Then
            Query = Query & " AND nm.Package = '" & Package.Replace("'", "''") & "'"
        End If
        Query = Query & " ORDER BY Subj, DataInvio, Status"

        Dim dtNewsletter As DataTable = MyUtil.getDataTable(CommandType.Text, Query, "dtNewsletter", "WcfUXManager r3212", "", "")

        Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtNewsletter, False))

    End Function

    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/GetNewsletterErrors")> _
    Public Function GetNewsletterErrors(ByVal UserSID As String, ByVal Id As String) As String Implements IWcfUXManager.GetNewsletterErrors
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return Nothing
        End If

        ' Looks for a status in the form "ddd d.d.d" inside deliveryerror. Codice takes its 9
        ' characters, such as "550 5.1.1". Errore takes up to 300 characters after the code, with
        ' angle brackets removed. When there is no code, Errore takes 200 characters starting 19
        ' after "Error Description".
        Dim Query As String = "SELECT id AS ID,  deliveryto AS Destinatario, deliverysubject AS Oggetto, deliverytime AS Data, " &
            "CASE CONVERT(VARCHAR,Patindex('%[0-9][0-9][0-9] [0-9].[0-9].[0-9]%',deliveryerror)) WHEN '0' THEN '' ELSE " &
            "SubString(deliveryerror, Patindex('%[0-9][0-9][0-9] [0-9].[0-9].[0-9]%',deliveryerror),9) END AS Codice, " &
            "CASE CONVERT(VARCHAR,Patindex('%[0-9][0-9][0-9] [0-9].[0-9].[0-9]%',deliveryerror)) " &
            "WHEN '0' THEN SUBSTRING(deliveryerror,Patindex('%Error Description%',deliveryerror)+19,200) ELSE " &
            "Replace(Replace(SubString(deliveryerror, Patindex('%[0-9][0-9][0-9] [0-9].[0-9].[0-9]%',deliveryerror)+10,300),'<',''),'>','') " &
            "END AS Errore FROM hm_deliverylog WHERE hm_deliverylog.deliverymexid='" & Id.ToString().Replace("'", "''") & "' ORDER BY hm_deliverylog.deliverytime DESC"

        Dim dtNewsletter As DataTable = MyUtil.getDataTable(CommandType.Text, Query, "dtNewsletter", "WcfUXManager r3212", "", "")

        Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtNewsletter, False))

    End Function

    <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped, UriTemplate:="/GetNewsletterChartData")> _
    Public Function GetNewsletterChartData(ByVal UserSID As String, Id As String) As Dictionary(Of String, String) Implements IWcfUXManager.GetNewsletterChartData
        Dim Utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then
            Return Nothing
        End If

        Dim mGenController As New General.General(GridSettings.DataConnOBJ, CInt(GridSettings.dbTypeData))

        ' The id is quoted once and reused in every subquery of both chart queries.
        Dim IdSql As String = "'" & Replace(Id, "'", "''") & "'"

        ' Inviate is the number of recipients with an e-mail, minus the delivery-log errors, minus
        ' the blocked recipients. For example, 100 recipients, 5 errors and 3 blocked give 92.
        ' Because of the IS NOT NULL test, the blocked count includes only rows with status
        ' BLOCKED whose address is in OBJ_BLOCKED_MAIL.
        Dim Query1 As String = "Select 'Inviate' AS Codice, '#44dd44' AS Color, ((SELECT COUNT(*) FROM NewsletterUtentiMessaggi WHERE Email <> '' AND NewsletterUtentiMessaggi.messageid=" & IdSql & ")" &
                                                    "-(SELECT COUNT(*) FROM hm_deliverylog WHERE hm_deliverylog.deliverymexid=" & IdSql & ")" &
                                                    "-(SELECT COUNT(*) " &
                " FROM NewsletterUtentiMessaggi LEFT OUTER JOIN" &
                " OBJ_BLOCKED_MAIL ON NewsletterUtentiMessaggi.Email = OBJ_BLOCKED_MAIL.MailAddress" &
                " WHERE (NewsletterUtentiMessaggi.MessageId = " & IdSql & ") AND (OBJ_BLOCKED_MAIL.MailAddress IS NOT NULL)" &
                " AND (NewsletterUtentiMessaggi.[status] = 'BLOCKED'))) AS 'Num'" &
                        " UNION SELECT 'Restituito errore' AS Codice, '#dd4444' AS Color, (SELECT COUNT(*) FROM hm_deliverylog WHERE hm_deliverylog.deliverymexid=" & IdSql & ")" &
                        " AS Num UNION SELECT 'Campo E-mail vuoto' AS Codice,'#dd8844' AS Color, (SELECT COUNT(*) FROM NewsletterUtentiMessaggi WHERE status='EMPTY' AND Email = '' " &
                        "AND NewsletterUtentiMessaggi.messageid=" & IdSql & ") AS Num UNION SELECT 'Disiscritti' AS Codice, '#8844dd' As Color, " &
                        "(SELECT   COUNT(*) " &
                       " FROM NewsletterUtentiMessaggi LEFT OUTER JOIN" &
                                           " OBJ_BLOCKED_MAIL ON NewsletterUtentiMessaggi.Email = OBJ_BLOCKED_MAIL.MailAddress" &
                        " WHERE (NewsletterUtentiMessaggi.MessageId = " & IdSql & ") AND (OBJ_BLOCKED_MAIL.MailAddress IS NOT NULL)" &
                                                " AND (NewsletterUtentiMessaggi.[status] = 'BLOCKED')) AS Num"
        Dim dtNewsletter1 As DataTable = mGenController.getDataTable(CommandType.Text, Query1, "dtNewsletter", "WcfUXManager r3212", "", "")

        ' The inner query counts rows for each distinct error text, and the outer query adds them
        ' up by the 3-digit code, or by 'Errore Generico' when there is none. For example, two
        ' different "550 ..." texts with 2 and 3 rows give 550 with 5.
        Dim Query2 As String = "Select  Codice,Sum(Num) As Num FROM (Select" &
             " Case CONVERT(VARCHAR,Patindex('%[0-9][0-9][0-9] [0-9].[0-9].[0-9]%',deliveryerror)) WHEN '0' THEN 'Errore Generico' ELSE " &
             "SubString(deliveryerror, Patindex('%[0-9][0-9][0-9] [0-9].[0-9].[0-9]%',deliveryerror),3) END AS Codice, COUNT(*) AS Num" &
             " FROM hm_deliverylog" &
             " WHERE deliverymexid=" & IdSql & "" &
             " GROUP BY deliveryerror) T1" &
             " GROUP BY Codice"
        Dim dtNewsletter2 As DataTable = mGenController.getDataTable(CommandType.Text, Query2, "dtNewsletter", "WcfUXManager r3212", "", "")

        ' Both charts are returned as JSON strings under fixed keys, and each row of Chart1 also
        ' carries its display colour.
        Dim objResult As New Dictionary(Of String, String)
        objResult.Add("Chart1", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtNewsletter1, False)))
        objResult.Add("Chart2", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtNewsletter2, False)))

        Return objResult


    End Function

End Class
