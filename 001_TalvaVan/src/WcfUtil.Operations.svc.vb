Imports System.IO
Imports System.Web
Imports System.ServiceModel
Imports Twilio.Rest.Api.V2010.Account
Imports General
Imports Wcf_WsClasses
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports WebReportPrint
Imports System.ServiceModel.Activation

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Partial Public Class WcfUtil
    Implements IWcfUtil

    ''' <summary>
    ''' The version string getVersion returns; nothing in this class changes it.
    ''' </summary>
    Dim _version As String = "1.0.C"

    ''' <summary>
    ''' With InstanceContextMode.PerCall, WCF builds a new WcfUtil for each request, so these fields
    ''' are created afresh per call and are not shared between requests.
    ''' </summary>
    Dim GridSettings As New ParamGriglie
    ''' <summary>
    ''' GridSettings is initialised on the line above, so its DataConn and dbTypeData are ready when
    ''' this General is built. The loaders lock on this instance through their owner field.
    ''' </summary>
    Dim MyUtil As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)

    ''' <summary>
    ''' Used below for ConvertDataTableToHashTable and GetDatiMatriciale. It is built from the
    ''' Cliente, Server and GUIAppURL settings.
    ''' </summary>
    Dim wcfUtil As New Wcf_WsClasses.WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
    ''' <summary>
    ''' wsGriglie and wsMenu share this instance's GridSettings and MyUtil rather than building
    ''' their own. GetAclJson reads ACLs and columns through wsGriglie.
    ''' </summary>
    Dim wsGriglie As New Wcf_WsClasses.Griglie(GridSettings, MyUtil)
    Dim wsMenu As New Wcf_WsClasses.Menu(GridSettings, MyUtil)
    ''' <summary>
    ''' Turns a UserSid into a Utente. Most operations below return early when it gives Nothing.
    ''' </summary>
    Dim WcfLogin As New WcfLogin()
    Dim wcfUtility As New Wcf_WsClasses.WcfUtility

    ''' <summary>
    ''' getVersion is the one operation in this file that needs no session id, apart from logError.
    ''' </summary>
    <WebInvoke(UriTemplate:="/getVersion", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfUtil.getVersion

        Return _version

    End Function

    ''' <summary>
    ''' The SMTP host, user and password come from the SMTP, UserSmtp and PswSmtp app settings. The
    ''' result is whatever General.InviaEmail reports.
    ''' </summary>
    <WebInvoke(UriTemplate:="/InviaEmail", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function InviaEmail(UserSid As String, MailFrom As String, MailTO As String, MailCC As String, MailCCN As String, Oggetto As String, Messaggio As String, Attachment As Boolean, Allegato As String) As Boolean Implements IWcfUtil.InviaEmail
        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSid)
        ' An unknown session id returns False without any mail being sent.
        If usr Is Nothing Then Return False
        ' This local General, built with no arguments, hides the MyUtil field inside this method.
        ' It is used only to read settings and to send the mail.
        Dim MyUtil As New General.General()
        Return MyUtil.InviaEmail(MyUtil.RecoverAppSetting("SMTP", "WcfUtil.svc.vb r44a"), MailFrom, MailTO, MailCC, MailCCN, Oggetto, Messaggio, "WcfUtil.svc.vb r44b", "", "", "", Attachment, Allegato, "", MyUtil.RecoverAppSetting("UserSmtp", "WcfUtil.svc.vb r44c"), _
                                  MyUtil.RecoverAppSetting("PswSmtp", "WcfUtil.svc.vb r44d"))


    End Function

    <WebInvoke(UriTemplate:="/GetParams", Method:="POST",
                   ResponseFormat:=WebMessageFormat.Json,
                   RequestFormat:=WebMessageFormat.Json,
                   BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetParams(UserSid As String) As General.ParamGriglie Implements IWcfUtil.GetParams

        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSid)
        If usr Is Nothing Then Return Nothing


        ' A freshly built ParamGriglie is returned, not the GridSettings field.
        Return New ParamGriglie

    End Function

    <WebInvoke(UriTemplate:="/GetParamsJson", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetParamsJson(UserSid As String) As String Implements IWcfUtil.GetParamsJson

        ' For an unknown session GetParams gives Nothing, which Json.NET serialises as the text
        ' "null".
        Return JsonConvert.SerializeObject(GetParams(UserSid))

    End Function

    ''' <summary>
    ''' logError does not check the session id, so any caller can write to CRM_LOG.
    ''' </summary>
    <WebInvoke(UriTemplate:="/logError", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function logError(UserSID As String, Tipo As String, Code As String, Position As String, msg As String, Pagina As String, Sessione As String) As Boolean Implements IWcfUtil.logError
        Try
            ' Entries whose Tipo is above the typeLog setting are dropped. With typeLog 2, Tipo
            ' "1" is stored and Tipo "3" returns False.
            If CInt(Tipo) > CInt(MyUtil.RecoverAppSetting("typeLog", "Wcfutil.svc.vb r65")) Then Return False

            ' CODICE is "WCF" followed by the current tick count, and the domain is the first
            ' DOMINIO_ID found in CRM_DOMINI. Tipo goes through CInt, so only a number reaches the
            ' SQL, and quotes in the text fields are doubled.
            Return MyUtil.ExecuteSQLCommand("INSERT INTO CRM_LOG (CODICE, CRM_DOMINIO, TIPO, PROCEDURA, MESSAGGIO, PAGINA, SESSIONE, COMANDO, UTENTEMODIFICA) VALUES ('WCF" & Now().Ticks.ToString & "',(SELECT TOP 1 DOMINIO_ID FROM CRM_DOMINI)," + CInt(Tipo).ToString + ", '" + Position.ToString.Replace("'", "''") + "', '" + msg.ToString.Replace("'", "''") + "','" + Pagina.ToString().Replace("'", "''") + "','" + Sessione.ToString.Replace("'", "''") + "','" + Code.ToString.Replace("'", "''") + "', 'WCF')", "WcfUtil.svc.vb", Sessione)
        Catch ex As Exception
            ' Any failure returns False, including a Tipo or typeLog that CInt cannot convert. The
            ' other operations call logError from their own Catch blocks, and this keeps those
            ' calls from throwing.
            Return False
        End Try
    End Function

    <WebInvoke(UriTemplate:="/ResetCache", Method:="POST",
           ResponseFormat:=WebMessageFormat.Json,
           RequestFormat:=WebMessageFormat.Json,
           BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function ResetCache(UserSID As String, ambito As String) As Boolean Implements IWcfUtil.ResetCache

        Try
            Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
            If usr Is Nothing Then
                logError(UserSID, "1", "", "ResetCache", "USERSID NOT VALID", "WcfUtil.svc.vb r100", "")
                Return False
            End If

            ' The main item is removed before the linked-scope query runs. If that query then
            ' fails, the main item stays removed and the method returns False.
            CacheManager.RemoveCacheItem("DRAKEDATA_" & ambito)
            Dim dtCacheAmbiti = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI_CACHE WHERE AMBITO_MAIN = '" & Replace(ambito, "'", "''") & "'", "dtCacheAmbiti", "Schede.vb r685", "", usr.USER_ID)
            If dtCacheAmbiti IsNot Nothing AndAlso dtCacheAmbiti.Rows.Count > 0 Then
                ' Each AMBITO_LINKED row of this AMBITO_MAIN loses its cached data too. For
                ' example, ambito ORD linked to CLI removes both DRAKEDATA_ORD and DRAKEDATA_CLI.
                For Each riga In dtCacheAmbiti.Rows
                    CacheManager.RemoveCacheItem("DRAKEDATA_" & riga("AMBITO_LINKED").ToString)
                Next
            End If

            Return True
        Catch ex As Exception
            logError(UserSID, "1", "", "ResetCache", ex.Message, "WcfUtil.svc.vb r117", "")
            Return False
        End Try
    End Function

    <WebInvoke(UriTemplate:="/ResetCacheConfig", Method:="POST",
           ResponseFormat:=WebMessageFormat.Json,
           RequestFormat:=WebMessageFormat.Json,
           BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function ResetCacheConfig(UserSID As String) As Boolean Implements IWcfUtil.ResetCacheConfig

        Try
            Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
            If usr Is Nothing Then
                logError(UserSID, "1", "", "ResetCacheConfig", "USERSID NOT VALID", "WcfUtil.svc.vb r132", "")
                Return False
            End If

            For Each item In CacheManager.GetList
                ' Keys are compared in upper case, so the three exclusions ignore case. Session
                ' data (HTTPCONTEXT, SIDLIST) and scope data (DRAKEDATA_*) survive, and every
                ' other cached item is removed.
                If item.Key.ToUpper <> "HTTPCONTEXT" AndAlso item.Key.ToUpper <> "SIDLIST" AndAlso Not item.Key.ToUpper.StartsWith("DRAKEDATA_") Then
                    CacheManager.RemoveCacheItem(item.Key)
                End If
            Next
            Return True
        Catch ex As Exception
            logError(UserSID, "1", "", "ResetCacheConfig", ex.Message, "WcfUtil.svc.vb r139", "")
            Return False
        End Try
    End Function

    <WebInvoke(UriTemplate:="/GetAttributiByAmbito", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAttributiByAmbito(UserSID As String, ambito As String, Types As String) As String Implements IWcfUtil.GetAttributiByAmbito

        Try
            ' Attributi is built before the session check, so it is created even for requests that
            ' are then rejected.
            Dim wsAtr As New Wcf_WsClasses.Attributi(GridSettings, MyUtil)

            Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
            If usr Is Nothing Then
                logError(UserSID, "1", "", "GetAttributiByAmbito", "USERSID NOT VALID", "WcfUtil.svc.vb r100", "")
                ' An unknown session returns Nothing, while an exception returns an empty string.
                ' Callers see these two cases differently.
                Return Nothing
            End If

            ' A blank or whitespace Types is passed on as Nothing, not as an empty string.
            If String.IsNullOrWhiteSpace(Types) Then Types = Nothing
            Dim attributi = wsAtr.getAttributiByAmbito(ambito, Types, False)
            ' The table is turned into a list of hashtables, one per row, and serialised to JSON.
            Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(attributi, False))
        Catch ex As Exception
            logError(UserSID, "1", "", "GetAttributiByAmbito", ex.Message, "WcfUtil.svc.vb r117", "")
            Return ""
        End Try
    End Function

    <WebInvoke(UriTemplate:="/GetAttributiFigliMatriciale", Method:="POST",
           ResponseFormat:=WebMessageFormat.Json,
           RequestFormat:=WebMessageFormat.Json,
           BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAttributiFigliMatriciale(UserSID As String, Id As String) As String Implements IWcfUtil.GetAttributiFigliMatriciale

        Try
            Dim wsAtr As New Wcf_WsClasses.Attributi(GridSettings, MyUtil)

            Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
            If usr Is Nothing Then
                logError(UserSID, "1", "", "GetAttributiFigliMatriciale", "USERSID NOT VALID", "WcfUtil.svc.vb r100", "")
                Return Nothing
            End If

            ' Same flow as GetAttributiByAmbito, but the attributes are looked up by Id.
            Dim attributi = wsAtr.getAttributiFigliMatriciale(Id)
            Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(attributi, False))
        Catch ex As Exception
            logError(UserSID, "1", "", "GetAttributiFigliMatriciale", ex.Message, "WcfUtil.svc.vb r117", "")
            Return ""
        End Try
    End Function

    <WebInvoke(UriTemplate:="/GetHtmlScheda", Method:="POST",
           ResponseFormat:=WebMessageFormat.Json,
           RequestFormat:=WebMessageFormat.Json,
           BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetHtmlScheda(UserSID As String, Modulo As String, tipo As TipoSchedaEnum) As List(Of String) Implements IWcfUtil.GetHtmlScheda

        Dim recuperoDaFile As Boolean = True
        Dim chiave As String = UserSID + Modulo

        Dim schedeList As New List(Of String)

        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If usr Is Nothing Then Return Nothing
        Dim idDominio As Integer = 0
        Dim idGruppo As Integer = 0
        Dim idUtente As Integer = 0

        ' The scheda type decides which ids stay non-zero. User sets domain, group and user. Group
        ' sets domain and group and leaves the user at 0. Domain sets only the domain. A user in
        ' domain 1, group "3", with id 7, asking for Group, gives 1, 3, 0.
        Select Case tipo
            Case TipoSchedaEnum.User
                idDominio = usr.USER_DOMINIO
                Dim TmpGrp As String = usr.USER_GRUPPO
                If TmpGrp IsNot Nothing AndAlso TmpGrp <> String.Empty Then
                    ' An empty group string leaves idGruppo at 0. A non-numeric group makes
                    ' Integer.Parse throw, and nothing here catches it.
                    idGruppo = Integer.Parse(TmpGrp)
                End If
                idUtente = usr.USER_ID
            Case TipoSchedaEnum.Group
                idDominio = usr.USER_DOMINIO
                Dim Grp As String = usr.USER_GRUPPO
                If Grp IsNot Nothing AndAlso Grp <> String.Empty Then
                    idGruppo = Integer.Parse(Grp)
                End If
            Case TipoSchedaEnum.Domain
                idDominio = usr.USER_DOMINIO
        End Select

        ' These locals hide the GridSettings and MyUtil fields inside this method. The file list
        ' is read through DataConn.
        Dim GridSettings As New ParamGriglie
        Dim My_util As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)
        ' All three ids must match exactly. A Domain request therefore finds only rows stored with
        ' ID_GRUPPO = 0 and ID_UTENTE = 0. Rows come back in ordine order, and that order is kept
        ' in the result.
        Dim test_sql As String = String.Format("SELECT * FROM [TabGriglieSchedeFile] WHERE [ID_DOMINIO] = {0} AND [ID_GRUPPO] = {1} AND [ID_UTENTE] = {2} AND ELIMINATO = 0 AND [GruppiModulo] = '{3}' ORDER BY ordine", idDominio, idGruppo, idUtente, Replace(Modulo, "'", "''"))
        Dim dt As DataTable = My_util.getDataTable(CommandType.Text, test_sql, "Files", "WcfXPagine.svc.vb r86", "GetPage")
        ' When no file rows are found, the method returns Nothing rather than an empty list.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return Nothing
        Else
            ' Templates live behind DataConnOBJ, so the connection is switched before the loop.
            My_util = New General.General(GridSettings.DataConnOBJ, GridSettings.dbTypeData)

            Dim i As Integer = 0
            For Each Row As DataRow In dt.Rows
                Dim nomeFile As String = Row("NomeFile")
                ' Only the text after the last dot is removed, so "Testata.v2.html" becomes
                ' "Testata.v2". A NomeFile with no dot gives LastIndexOf -1, and Substring then
                ' throws.
                Dim file As String = nomeFile.Substring(0, nomeFile.LastIndexOf("."c))
                ' Rows with IsPrincipale = 1 get the skd-header class, and all others get
                ' skd-module. The file name and Titolo go into data attributes.
                Dim sPG As Object = "<div class=""" + IIf(Row("IsPrincipale") = 1, "skd-header", "skd-module") + """ data-file=""" + file + """ data-title=""" + Row("Titolo") + """>"
                test_sql = String.Format("Select t.PRJ from OBJ_TEMPLATE as t where NomeFile = '{0}' and ID_DOMINIO = {1} and ID_GRUPPO = {2} and ID_UTENTE = {3} and Eliminato = 0", Replace(file, "'", "''"), idDominio, idGruppo, idUtente)
                Dim dtp As DataTable = My_util.getDataTable(CommandType.Text, test_sql, "PagineXml", "WcfXPagine.svc.vb r100", "GetPage")
                ' A file with no OBJ_TEMPLATE row is skipped: its div is closed but never added to
                ' the list.
                If dtp Is Nothing OrElse dtp.Rows.Count = 0 Then
                    sPG += "</div>"
                Else
                    sPG += dtp.Rows(0)("PRJ")
                    sPG += "</div>"
                    schedeList.Add(sPG)
                    i += 1
                End If
            Next
            ' i counts only the files that were added. Missing templates for every file therefore
            ' give Nothing, just as having no files at all does.
            If i = 0 Then Return Nothing

            Return schedeList
        End If

    End Function


    <WebInvoke(UriTemplate:="/GetHtmlSchedaUX", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetHtmlSchedaUX(UserSID As String, Modulo As String, tipo As TipoSchedaEnum) As List(Of String) Implements IWcfUtil.GetHtmlSchedaUX
        ' The UX variant returns exactly what GetHtmlScheda returns.
        Return GetHtmlScheda(UserSID, Modulo, tipo)
    End Function

    <WebInvoke(UriTemplate:="/GetAclJson", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAclJson(UserSID As String, IdAcl As String, Ambito As String) As String Implements IWcfUtil.GetAclJson

        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If usr Is Nothing Then Return Nothing

        ' VB compares the string IdAcl numerically here. "0" asks for the user's default ACL for
        ' Ambito, and a non-numeric IdAcl throws.
        If IdAcl = 0 Then
            IdAcl = wsGriglie.GetDefaultAcl(usr.USER_ID, Ambito)
        End If

        Dim acl = wsGriglie.GetAclById(IdAcl)
        ' An ACL id with no rows gives Nothing.
        If acl.Rows.Count = 0 Then Return Nothing

        Dim listAcl = wcfUtil.ConvertDataTableToHashTable(acl, False)
        ' Only the first ACL row is used. It gets a "Columns" entry with that ACL's grid columns,
        ' so the JSON looks like {..., "Columns": [{...}, ...]}.
        listAcl(0).Add("Columns", wcfUtil.ConvertDataTableToHashTable(wsGriglie.GetColonneGriglia(IdAcl), False))
        Return JsonConvert.SerializeObject(listAcl(0))


    End Function


    <WebInvoke(UriTemplate:="/GetModuloByAmbito", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetModuloByAmbito(UserSID As String, Ambito As String) As String Implements IWcfUtil.GetModuloByAmbito
        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If usr Is Nothing Then Return Nothing
        ' After the session check, this hands straight over to the shared WcfUtility lookup, as
        ' GetDatiByAmbitoOrGriglia does below.
        Return Wcf_WsClasses.WcfUtility.getModuloByAmbito(Ambito)
    End Function

    <WebInvoke(UriTemplate:="/GetDatiByAmbitoOrGriglia", Method:="POST",
            ResponseFormat:=WebMessageFormat.Json,
            RequestFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAmbitoOrGriglia(UserSID As String, Ambito As String, IdGriglia As String) As String Implements IWcfUtil.GetDatiByAmbitoOrGriglia
        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If usr Is Nothing Then Return Nothing
        Return Wcf_WsClasses.WcfUtility.getDatiByAmbitoOrGriglia(Ambito, IdGriglia)
    End Function

    <WebInvoke(UriTemplate:="/GetDatiMatriciale", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json,
               RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiMatriciale(UserSID As String, Id As String, Key As String) As String Implements IWcfUtil.GetDatiMatriciale

        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If usr Is Nothing Then Return False

        Dim dt = wcfUtil.GetDatiMatriciale(Id, Key, UserSID, True, False)
        If dt IsNot Nothing Then
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer
            ' The serializer's default length limit is raised to the maximum. Large tables then
            ' serialise instead of throwing.
            js.MaxJsonLength = Int32.MaxValue

            ' This call passes True where the other operations pass False.
            Dim data As List(Of Hashtable) = wcfUtil.ConvertDataTableToHashTable(dt, True)
            Dim ris As String = js.Serialize(data)
            Return ris
        Else
            Return Nothing
        End If

    End Function

    <WebInvoke(UriTemplate:="/GetGridToolbarUX", Method:="POST",
            ResponseFormat:=WebMessageFormat.Json,
            RequestFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetGridToolbarUX(UserSID As String, Ambito As String, IdGriglia As String, VisuaTab As String, VisuaSkd As String) As String Implements IWcfUtil.GetGridToolbarUX
        Dim usr As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If usr Is Nothing Then Return Nothing

        Dim elements As New List(Of DrakeToolbarItem)
        Dim Qry As String

        ' The toolbar is four fixed groups in this order: Azioni with Nuovo, Viste with Gestione
        ' Colonne Griglie, Esporta with Elenco - Duplicato, and Filtra with Gestione Ricerche.
        ' Every Action is left empty.
        Dim groupAzioni As New DrakeToolbarItem() With
                {
                    .Title = "Azioni",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-star",
                    .Children = New List(Of DrakeToolbarItem)
                }
        Dim Nuovo As New DrakeToolbarItem() With
                {
                    .Title = "Nuovo",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-plus",
                    .Children = New List(Of DrakeToolbarItem)
                }
        groupAzioni.Children.Add(Nuovo)
        elements.Add(groupAzioni)

        ' Selects the custom buttons of IdGriglia that this user may see. A button with empty
        ' domini, gruppi and utenti applies to everyone.
        Qry = "SELECT Testo, Azione FROM TabGrigliaCustomButtons " & _
                "WHERE IdGriglia = '" + IdGriglia.ToString.Replace("'", "''") + "' AND"
        Qry &= "("
        Qry &= "(COALESCE(domini, '') = '' AND COALESCE(gruppi, '') = '' AND COALESCE(utenti, '') = '') OR"
        ' Each list is wrapped in commas before the LIKE so that only whole ids match. Utenti
        ' "4,12" becomes ",4,12,", which matches '%,12,%' for user 12 but not '%,2,%' for user 2.
        Qry &= "(COALESCE(domini, '') = '' AND COALESCE(gruppi, '') = '' AND ','+utenti+',' LIKE '%," + usr.USER_ID.ToString + ",%') OR"
        Qry &= "(COALESCE(domini, '') = '' AND (','+gruppi+',' LIKE '%," + usr.USER_GRUPPO.ToString + ",%' OR ','+utenti+',' LIKE '%," + usr.USER_ID.ToString + ",%')) OR"
        ' The last branch accepts a match on any one of domain, group or user, even when the other
        ' lists are filled.
        Qry &= "(','+domini+',' LIKE '%," + usr.USER_DOMINIO.ToString + ",%' OR ','+gruppi+',' LIKE '%," + usr.USER_GRUPPO.ToString + ",%' OR ','+utenti+',' LIKE '%," + usr.USER_ID.ToString + ",%')"
        Qry &= ")"
        Dim dtButtons = MyUtil.getDataTable(System.Data.CommandType.Text, Qry, "dtButtons", "WcfUtil.svc.vb r345", "", usr.USER_ID)

        'Inserimento colonna viste
        Dim groupVisu As New DrakeToolbarItem() With
                {
                    .Title = "Viste",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-th",
                    .Children = New List(Of DrakeToolbarItem)
                }
        Dim ElencoColonne As New DrakeToolbarItem() With
                {
                    .Title = "Gestione Colonne Griglie",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-list-alt lnk",
                    .Children = New List(Of DrakeToolbarItem)
                }
        groupVisu.Children.Add(ElencoColonne)

        elements.Add(groupVisu)

        Dim grExport As New DrakeToolbarItem() With
                {
                    .Title = "Esporta",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-cloud-download",
                    .Children = New List(Of DrakeToolbarItem)
                }
        Dim ElencoExp As New DrakeToolbarItem() With
                {
                    .Title = "Elenco - Duplicato",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-list-alt lnk",
                    .Children = New List(Of DrakeToolbarItem)
                }
        grExport.Children.Add(ElencoExp)

        elements.Add(grExport)

        Dim grFiltri As New DrakeToolbarItem() With
                {
                    .Title = "Filtra",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-search",
                    .Children = New List(Of DrakeToolbarItem)
                }
        Dim ElencoRicerche As New DrakeToolbarItem() With
                {
                    .Title = "Gestione Ricerche",
                    .Action = "",
                    .Icon = "glyphicon glyphicon-search",
                    .Children = New List(Of DrakeToolbarItem)
                }
        grFiltri.Children.Add(ElencoRicerche)

        elements.Add(grFiltri)

        ' The whole tree, children included, is serialised as a single JSON array.
        Return JsonConvert.SerializeObject(elements)

    End Function

End Class
