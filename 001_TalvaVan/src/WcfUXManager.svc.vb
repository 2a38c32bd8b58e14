Imports Newtonsoft.Json
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Web
Imports System.Web.HttpContext
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization
Imports System.Web.Caching
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple), AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Partial Public Class WcfUXManager
    Implements IWcfUXManager
    ''' <summary>
    ''' Field initializers run once per service instance, and with InstanceContextMode.PerCall WCF
    ''' creates a new instance for each request, so every helper below is rebuilt per call and no
    ''' state carries between requests.
    ''' </summary>
    Private _version As String = "1.0.C"
    Dim GridSettings As New General.ParamGriglie
    ''' <summary>
    ''' MyUtil is bound to GridSettings.DataConn and is shared by wsGriglie, wsMenu, wsLogin and
    ''' wsUtility; GetHtmlScheda also uses it for the JsFunzioniCampi lookup.
    ''' </summary>
    Dim MyUtil As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)
    Dim wcfUtil As New Wcf_WsClasses.WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
    Dim wsGriglie As New Wcf_WsClasses.Griglie(GridSettings, MyUtil)
    Dim wsMenu As New Wcf_WsClasses.MenuUX(GridSettings, MyUtil)
    Dim wsLogin As New Wcf_WsClasses.Login(GridSettings, MyUtil)
    Dim wsUtility As New Wcf_WsClasses.InternalUtility(GridSettings, MyUtil)
    Dim WcfLogin As New WcfLogin
    Dim wcfUtility As New Wcf_WsClasses.WcfUtility
    Dim Util As New WcfUtil
    Dim wsAttributi As New Wcf_WsClasses.Attributi
    Dim wsSchede As New Wcf_WsClasses.Schede
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/getVersion", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfUXManager.getVersion
        Return _version
    End Function
    ''' <summary>
    ''' Each endpoint is a POST with a wrapped JSON body, so the client sends the parameters as
    ''' named JSON members and gets the return value back wrapped in a result object.
    ''' </summary>
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetAttributiByAmbito", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAttributiByAmbito(UserSID As String, ambito As String, Types As String) As String Implements IWcfUXManager.GetAttributiByAmbito
        Try
            Dim obj As New Wcf_WsClasses.Attributi(GridSettings, MyUtil)
            ' The session check comes first: every endpoint resolves UserSID through
            ' WcfLogin.getDatiUtenteBySID and stops when no user is found.
            Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
            If user Is Nothing Then
                Util.logError(UserSID, "1", "", "GetAttributiByAmbito", "USERSID NOT VALID", "WcfUtil.svc.vb r100", "")
                ' The function returns String, so with implicit conversion this Boolean comes back
                ' to the client as the text "False" rather than as JSON data.
                Return False
            End If
            ' Blank or whitespace-only Types is turned into Nothing, so getAttributiByAmbito never
            ' receives an empty or space-only filter string.
            If String.IsNullOrWhiteSpace(Types) Then
                Types = Nothing
            End If

            Dim dt As DataTable = obj.getAttributiByAmbito(ambito, Types, False)

            ' The DataTable is converted to hashtables before Json.NET serializes it, so the
            ' client gets the rows as objects keyed by column name.
            Dim str = Newtonsoft.Json.JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dt, False))
            Return str
        Catch ex As Exception
            ' Errors are logged and swallowed; execution then falls through to the empty-string
            ' return below.
            Util.logError(UserSID, "1", "", "GetAttributiByAmbito", ex.Message, "WcfUtil.svc.vb r117", "")
        End Try
        Return ""
    End Function

    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetAllAttributiByAmbito", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAllAttributiByAmbito(UserSID As String, ambito As String) As String Implements IWcfUXManager.GetAllAttributiByAmbito
        Try
            Dim obj As New Wcf_WsClasses.Attributi(GridSettings, MyUtil)
            Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
            If user Is Nothing Then
                Util.logError(UserSID, "1", "", "GetAttributiByAmbito", "USERSID NOT VALID", "WcfUtil.svc.vb r100", "")
                ' The invalid-SID path returns the text "False", which differs from the empty
                ' string returned after an exception.
                Return False
            End If
            Dim dt As DataTable = obj.getAllAttributiByAmbito(ambito, False)

            Dim str = Newtonsoft.Json.JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dt, False))
            Return str
        Catch ex As Exception
            Util.logError(UserSID, "1", "", "GetAttributiByAmbito", ex.Message, "WcfUtil.svc.vb r117", "")
        End Try
        Return ""
    End Function

    <WebInvoke(UriTemplate:="/GetAttributiFigliMatriciale", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAttributiFigliMatriciale(UserSID As String, Id As String) As String Implements IWcfUXManager.GetAttributiFigliMatriciale
        Try
            Dim obj As New Wcf_WsClasses.Attributi(GridSettings, MyUtil)
            Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
            If user Is Nothing Then
                Util.logError(UserSID, "1", "", "GetAttributiFigliMatriciale", "USERSID NOT VALID", "WcfUtil.svc.vb r100", "")
                Return False
            End If
            ' Unlike the two ambito lookups, this call passes only Id and uses no extra flag.
            Dim dt As DataTable = obj.getAttributiFigliMatriciale(Id)

            Dim str = Newtonsoft.Json.JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dt, False))
            Return str
        Catch ex As Exception
            Util.logError(UserSID, "1", "", "GetAttributiFigliMatriciale", ex.Message, "WcfUtil.svc.vb r117", "")
        End Try
        Return ""
    End Function

    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetHtmlScheda", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetHtmlScheda(UserSID As String, Modulo As String, tipo As TipoSchedaEnum) As List(Of String) Implements IWcfUXManager.GetHtmlScheda
        ' The service builds the form's module list in several steps. It picks the scope IDs from
        ' tipo, reads the file rows for that scope (falling back to 0/0/0), and then adds one
        ' entry per file that has a template in OBJ_TEMPLATE. Each entry's JSON holds the template
        ' HTML and that file's JavaScript functions.
        Dim checkAut As Boolean = True
        Dim sid As String = UserSID + Modulo

        Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then
            Return Nothing
        End If
        Dim ID_DOMINIO As Integer = 0
        Dim ID_GRUPPO As Integer = 0
        Dim ID_UTENTE As Integer = 0


        Dim ret As New List(Of String)
        ' Example: tipo Group with USER_DOMINIO 3 and USER_GRUPPO "12" gives the scope 3/12/0,
        ' while UX forces -1/-1/-1. A Nothing or empty group leaves ID_GRUPPO at 0.
        Select Case tipo
            Case TipoSchedaEnum.User
                ID_DOMINIO = user.USER_DOMINIO
                Dim grp = user.USER_GRUPPO
                If grp IsNot Nothing AndAlso grp <> String.Empty Then ID_GRUPPO = Integer.Parse(grp)
                ID_UTENTE = user.USER_ID
            Case TipoSchedaEnum.Group
                ID_DOMINIO = user.USER_DOMINIO
                Dim grp = user.USER_GRUPPO
                If grp IsNot Nothing AndAlso grp <> String.Empty Then ID_GRUPPO = Integer.Parse(grp)
            Case TipoSchedaEnum.Domain
                ID_DOMINIO = user.USER_DOMINIO
            Case TipoSchedaEnum.UX
                ID_DOMINIO = -1
                ID_GRUPPO = -1
                ID_UTENTE = -1
        End Select


        ' This local GridSettings shadows the class field, so DbUtil gets its own settings object.
        Dim GridSettings As New General.ParamGriglie
        Dim DbUtil As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)
        ' Single quotes are doubled so Modulo stays inside its quoted SQL literal, and a Nothing
        ' Modulo becomes an empty string.
        Dim ModuloSql As String = If(Modulo, "").Replace("'", "''")
        Dim Query As String = String.Format("SELECT * FROM [TabGriglieSchedeFile] WHERE [ID_DOMINIO] = {0} AND [ID_GRUPPO] = {1} AND [ID_UTENTE] = {2} AND ELIMINATO = 0 AND [GruppiModulo] = '{3}' ORDER BY ordine", ID_DOMINIO, ID_GRUPPO, ID_UTENTE, ModuloSql)
        Dim dt As DataTable = DbUtil.getDataTable(CommandType.Text, Query, "Files", "WcfXPagine.svc.vb r86", "GetPage", "")
        ' If the scope has no rows, the lookup is retried with all three IDs at 0. The IDs stay at
        ' 0 afterwards, so the OBJ_TEMPLATE queries below use the same scope that produced the
        ' file rows.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            ID_DOMINIO = 0
            ID_GRUPPO = 0
            ID_UTENTE = 0
            Query = String.Format("SELECT * FROM [TabGriglieSchedeFile] WHERE [ID_DOMINIO] = {0} AND [ID_GRUPPO] = {1} AND [ID_UTENTE] = {2} AND ELIMINATO = 0 AND [GruppiModulo] = '{3}' ORDER BY ordine", ID_DOMINIO, ID_GRUPPO, ID_UTENTE, ModuloSql)
            dt = DbUtil.getDataTable(CommandType.Text, Query, "Files", "WcfXPagine.svc.vb r86", "GetPage", "")
        End If


        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return Nothing
        End If
        ' DbUtil is switched to DataConnOBJ because OBJ_TEMPLATE is read through that connection,
        ' while JsFunzioniCampi is still read through MyUtil on DataConn.
        DbUtil = New General.General(GridSettings.DataConnOBJ, GridSettings.dbTypeData)
        Dim cont As Integer = 0
        For Each dr As DataRow In dt.Rows
            Dim ModuleInfo As New SkdModule
            Dim tmp As String = dr.Item("NomeFile")
            ' NomeFile must contain a dot. The id is the text before the first dot, so
            ' "anagrafica.xml" gives "anagrafica".
            Dim id = tmp.Substring(0, tmp.IndexOf("."c))
            ' A row with IsPrincipale = 1 gets the skd-header class and any other row gets
            ' skd-module. Titolo is inserted into the attribute as stored.
            Dim html = "<div class=""" + IIf(dr.Item("IsPrincipale") = 1, "skd-header", "skd-module") + """ data-file=""" + id + """ data-title=""" + dr.Item("Titolo") + """>"

            'OBJECTS
            Query = String.Format("Select t.PRJ from OBJ_TEMPLATE as t where NomeFile = '{0}' and ID_DOMINIO = {1} and ID_GRUPPO = {2} and ID_UTENTE = {3} and Eliminato = 0", id.Replace("'", "''"), ID_DOMINIO, ID_GRUPPO, ID_UTENTE)
            Dim TabPagineXml As DataTable = DbUtil.getDataTable(CommandType.Text, Query, "PagineXml", "WcfXPagine.svc.vb r100", "GetPage", "")

            ' A file with no template row is skipped entirely. Its HTML is dropped, nothing is
            ' added to ret, and cont is not incremented.
            If TabPagineXml Is Nothing OrElse TabPagineXml.Rows.Count = 0 Then
                html += "</div>"
                Continue For
            End If
            ' Only the PRJ of the first matching template row is used.
            html += TabPagineXml.Rows(0).Item("PRJ")
            html += "</div>" 'skd-header OK
            ' cont counts only the modules actually added to ret, so cont = 0 exactly when ret is
            ' empty.
            cont = cont + 1

            ' Every "debugger;" occurrence is stripped from the HTML before it is sent.
            ModuleInfo.Html = html.replace("debugger;", "")

            ' The functions are looked up by the .prj form of the file name, so "anagrafica.xml"
            ' is matched as "anagrafica.prj".
            Dim dt1 As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM JsFunzioniCampi WHERE NomeFilePrj='" & tmp.Replace(".xml", ".prj").Replace("'", "''") & "'", "dtFunzioni", "Scheda.ascx.vb R.610", "", "")
            Dim ListSkdFunction = New List(Of SkdFunction)
            For Each row As DataRow In dt1.Rows
                Dim functs = New SkdFunction
                functs.IdCampo = row("IdCampo")
                functs.Evento = row("Evento")
                functs.NomeFunzione = row("NomeFunzione")
                ' CR and LF are each replaced with a space, so every function body reaches the
                ' client on a single line.
                functs.CodiceFunzione = row("CodiceFunzioneJs").ToString().Replace(vbCr, " ").Replace(vbLf, " ")
                ListSkdFunction.Add(functs)

            Next
            ' Js holds a JSON string, and ModuleInfo is serialized again, so each list entry is
            ' JSON that carries the function list as an encoded string.
            ModuleInfo.Js = JsonConvert.SerializeObject(ListSkdFunction)
            ret.Add(JsonConvert.SerializeObject(ModuleInfo))

        Next
        ' When no module was added, the method returns Nothing rather than an empty list.
        If cont = 0 Then
            Return Nothing
        End If
        Return ret
    End Function
    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetHtmlSchedaUX", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetHtmlSchedaUX(UserSID As String, Modulo As String, tipo As TipoSchedaEnum) As List(Of String) Implements IWcfUXManager.GetHtmlSchedaUX
        ' This is a pure delegate to GetHtmlScheda with the same arguments.
        Return GetHtmlScheda(UserSID, Modulo, tipo)
    End Function

    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetAclJson", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAclJson(ByVal UserSID As String, ByVal IdAcl As String, Ambito As String) As String Implements IWcfUXManager.GetAclJson
        Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then
            Return Nothing
        End If
        ' OrElse short-circuits, so a blank IdAcl never reaches the numeric comparison. A value
        ' such as "0" compares equal to 0 and is replaced by the user's default ACL for Ambito.
        If String.IsNullOrWhiteSpace(IdAcl) OrElse IdAcl = 0 Then
            IdAcl = wsGriglie.GetDefaultAcl(user.USER_ID, Ambito, "")
        End If

        Dim dt As DataTable = wsGriglie.GetAclById(CInt(IdAcl))
        ' Only the first ACL row is serialized below; an empty result returns Nothing.
        If dt.Rows.Count = 0 Then Return Nothing
        Dim ht = wcfUtil.ConvertDataTableToHashTable(dt, False)
        Dim dtCols = wsGriglie.GetColonneGriglia(CInt(IdAcl))
        ' The template column is added to every row, and rows not handled in the loop keep DBNull
        ' in it.
        dtCols.Columns.Add("template")
        For Each r In dtCols.Rows
            ' Only rows whose tipovisua is greater than 9990 get a template. For those rows,
            ' formato is used as the Id into TabGrigliaCustomButtons, and the AzioneUX value found
            ' there is stored.
            If r("tipovisua") > 9990 Then
                r("template") = MyUtil.QueryScalar(CommandType.Text, "SELECT AzioneUX FROM TabGrigliaCustomButtons WHERE Id = " & r("formato").ToString, "GetAclJson", "WCF", "")
            End If
        Next
        ' The columns are nested into the first ACL row's hashtable under "Columns", so the ACL
        ' and its grid columns go out as one JSON object.
        ht(0).Add("Columns", wcfUtil.ConvertDataTableToHashTable(dtCols, False))
        Dim str = Newtonsoft.Json.JsonConvert.SerializeObject(ht(0))
        Return str
    End Function

    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetModuloByAmbito", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetModuloByAmbito(UserSID As String, Ambito As String) As String Implements IWcfUXManager.GetModuloByAmbito
        Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then
            Return False
        End If
        ' This calls a shared WcfUtility method directly, passing empty strings for the last three
        ' arguments, and returns its string unchanged.
        Dim str = Wcf_WsClasses.WcfUtility.getModuloByAmbito(Ambito, "", "", "")
        Return str

    End Function

    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetDatiByAmbitoOrGriglia", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAmbitoOrGriglia(UserSID As String, Ambito As String, IdGriglia As String) As String Implements IWcfUXManager.GetDatiByAmbitoOrGriglia
        Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then
            Return False
        End If

        ' IdGriglia is passed through as text, and the result string is returned as is.
        Dim str = Wcf_WsClasses.WcfUtility.getDatiByAmbitoOrGriglia(Ambito, IdGriglia, "", "", "")
        Return str

    End Function

    <System.ServiceModel.Web.WebInvoke(UriTemplate:="/GetDatiMatriciale", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiMatriciale(UserSID As String, Id As String, Key As String) As String Implements IWcfUXManager.GetDatiMatriciale
        Dim user = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then
            Return False
        End If

        ' Here the instance wcfUtil receives UserSID as well as Id and Key.
        Dim dt As DataTable = wcfUtil.GetDatiMatriciale(Id, Key, UserSID, True, True)
        If dt IsNot Nothing Then

            ' JavaScriptSerializer is used here instead of Json.NET. Its MaxJsonLength is raised
            ' to Integer.MaxValue so large matrix results are not rejected by the serializer's
            ' default length limit.
            Dim serializer As New JavaScriptSerializer()
            serializer.MaxJsonLength = Integer.MaxValue
            ' The True flag here differs from the False used by the other conversions in this
            ' class.
            Dim ret = wcfUtil.ConvertDataTableToHashTable(dt, True)
            Dim jsonContent As String = serializer.Serialize(ret)
            Return jsonContent
        Else
            ' A Nothing table returns Nothing, and an invalid SID returns the text "False".
            Return Nothing
        End If
    End Function

End Class
