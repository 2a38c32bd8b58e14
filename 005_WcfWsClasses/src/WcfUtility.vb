' Bridges WCF service calls and the ASP.NET session model. The constructors build the grid
' settings and the database helper, and init hands both to the domain, login, attribute, grid and
' utility service objects so they share one configuration. CreateHttpContext builds a per-user
' HttpContext with an attached session container and keeps it in cache. RiempiSessione then loads
' a user's profile, group, client IP and allowed domains into such a session, and only once. The
' remaining functions convert DataTable rows to and from lists of Hashtable or Dictionary,
' optionally swapping '.' in column names for '$' and back.
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web
Imports System.Web.SessionState

Partial Public Class WcfUtility
    Implements IDisposable

    ''' <summary>
    ''' Service helpers created in init, each built from the same GridSettings and MyUtil instances,
    ''' so a change of connection or database type must be made before init runs.
    ''' </summary>
    Private wsLogin As Login
    Private wsDomini As Domini
    Private wsAttributi As Attributi
    Private wsGriglie As Griglie
    Private wsUtility As InternalUtility
    Private wData As wsGetWData.GetWData

    ''' <summary>
    ''' Settings source for connection string, database type and GUI URL, and shared by every helper
    ''' built in init.
    ''' </summary>
    Public GridSettings As General.ParamGriglie
    Public MyUtil As General.General
    Public wsMan As WebSocketManager

    Private disposedValue As Boolean

    Sub New()
        'inizializzo la configurazione
        GridSettings = New General.ParamGriglie
        ' Default configuration: the helper receives the connection string and the database type
        ' taken from the parameterless settings.
        MyUtil = New General.General(GridSettings.DataConn, CType(GridSettings.dbTypeData, General.General.DataBaseType))
        init()
    End Sub

    ''' <summary>
    ''' Settings here are built from the client, server and URL arguments instead of the default
    ''' configuration.
    ''' </summary>
    Sub New(ByVal cliente As String, ByVal server As String, ByVal url As String)
        'inizializzo la configurazione
        GridSettings = New General.ParamGriglie(cliente, server, url)
        MyUtil = New General.General(GridSettings)
        init()
    End Sub

    ''' <summary>
    ''' Re-applies the connection string and database type to MyUtil so that both constructors leave
    ''' it in the same state before the service helpers receive it. Callers must not use the helpers
    ''' before a constructor has run this.
    ''' </summary>
    Private Sub init()
        'imposto il tipo database
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)

        wsLogin = New Login(GridSettings, MyUtil)
        wsDomini = New Domini(GridSettings, MyUtil)
        wsAttributi = New Attributi(GridSettings, MyUtil)
        wsGriglie = New Griglie(GridSettings, MyUtil)
        wsUtility = New InternalUtility(GridSettings, MyUtil)
        wData = New wsGetWData.GetWData

        wsMan = New WebSocketManager(GridSettings)

    End Sub

    ''' <summary>
    ''' Returns the same HttpContext for a given user SID while its cache entry lives. A hit
    ''' re-stores the item with a new expiry 30 minutes from now, which makes the lifetime sliding.
    ''' A miss builds a new context and caches it under "Cxt_" plus the SID.
    ''' </summary>
    Public Function CreateHttpContext(ByVal UserSid As String) As HttpContext

        'controllo se è presente in cache
        Dim itm = CacheManager.GetCacheItem("HttpContext", "Cxt_" & UserSid)
        ' On a hit the cached object is returned as is, so session values written earlier for this
        ' SID stay visible.
        If itm IsNot Nothing Then
            'è presente, quindi aggiorno la scadenza e lo restituisco
            CacheManager.SetCacheItem("HttpContext", "Cxt_" & UserSid, New CacheItem(itm.Item, Now.AddMinutes(30)))
            CreateHttpContext = itm.Item
        Else
            'mi creo un httpcontext fasullo da passare poi al session state
            Dim _httpRequest As HttpRequest = New HttpRequest("", GridSettings.GUIAppURL, "")

            ' The response writes into an in-memory StringWriter, so nothing produced by this
            ' context reaches a real client.
            Dim _stringWriter As StringWriter = New StringWriter()

            Dim _httpResponce As HttpResponse = New HttpResponse(_stringWriter)

            Dim _httpContext As HttpContext = New HttpContext(_httpRequest, _httpResponce)

            Dim sim As New System.Web.SessionState.SessionIDManager()
            ' New session with a freshly generated ID, a 10-minute timeout, cookie mode and
            ' SQLServer mode, created as a new session and not read-only. RiempiSessione can then
            ' write into it.
            Dim ssc As New System.Web.SessionState.HttpSessionStateContainer(sim.CreateSessionID(_httpContext), New System.Web.SessionState.SessionStateItemCollection(), New System.Web.HttpStaticObjectsCollection(), 10, True, System.Web.HttpCookieMode.UseCookies, System.Web.SessionState.SessionStateMode.SQLServer, False)

            ' Attaching the container is what makes HttpContext.Session usable on a context that
            ' did not come from a real request.
            SessionStateUtility.AddHttpSessionStateToContext(_httpContext, ssc)
            'lo caccio in cache senza dipendenze perchè poi lo aggiorno
            CacheManager.SetCacheItem("HttpContext", "Cxt_" & UserSid, New CacheItem(_httpContext, Now.AddMinutes(30)))
            'restituisco il contesto fasullo
            CreateHttpContext = _httpContext
        End If
    End Function

    ''' <summary>
    ''' Copies the profile from the first row of dtUtente into the session. It exits at once if
    ''' UserSID is already set, so a filled session is never overwritten. An empty table fails on
    ''' Rows(0).
    ''' </summary>
    Public Sub RiempiSessione(ByVal dtUtente As DataTable, ByRef Session As HttpSessionState)
        If Session("UserSID") IsNot Nothing Then Exit Sub

        Dim dtDominio As New DataTable
        Dim dtTrust As New DataTable

        Session("SuperUser") = dtUtente.Rows(0)("USER_SUPER")
        Session("UserId") = dtUtente.Rows(0)("USER_ID").ToString()
        Session("UserSID") = dtUtente.Rows(0)("USER_SID").ToString()
        Session("UserAdmin") = dtUtente.Rows(0)("USER_ADMIN").ToString()
        Session("UserName") = dtUtente.Rows(0)("USER_LOGIN").ToString()
        Session("UserNominativo") = Trim(dtUtente.Rows(0)("USER_NOME").ToString()) + " " + Trim(dtUtente.Rows(0)("USER_COGNOME").ToString())
        Session("UserAdminType") = dtUtente.Rows(0)("USER_ADMIN_TYPE").ToString()
        Session("UserLevel") = dtUtente.Rows(0)("USER_LEVEL").ToString()
        Session("UserSpecialAuth") = dtUtente.Rows(0)("USER_SPECIAL_AUTH").ToString()

        Dim sDomini As String
        ' The client IP is only recorded inside a WCF call. Outside one, OperationContext.Current
        ' is Nothing and IPAddress is left unset.
        Dim context As OperationContext = OperationContext.Current
        Dim props As MessageProperties
        Dim endpoint As RemoteEndpointMessageProperty
        If context IsNot Nothing Then
            props = context.IncomingMessageProperties
            endpoint = CType(props(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            Session("IPAddress") = endpoint.Address
        End If

        ' USER_GRUPPO is read as "group,acl|rest". For example, "12,345|7" gives UserGruppo "12"
        ' and ACLGruppo "345", and UserGruppoFull keeps the whole string. When the first part is
        ' empty, UserGruppo becomes the integer 0 rather than a string.
        If dtUtente.Rows(0)("USER_GRUPPO").ToString().Split("|"c)(0).Split(","c)(0) = "" Then
            Session("UserGruppo") = 0
            Session("UserGruppoFull") = ""
        Else
            Session("UserGruppo") = dtUtente.Rows(0)("USER_GRUPPO").ToString().Split("|"c)(0).Split(","c)(0)
            Session("UserGruppoFull") = dtUtente.Rows(0)("USER_GRUPPO").ToString()
        End If

        ' When there is no comma in the first part, for example "12|7", index 1 is out of range.
        ' The exception is caught and ACLGruppo falls back to "000".
        Try
            Session("ACLGruppo") = dtUtente.Rows(0)("USER_GRUPPO").ToString().Split("|"c)(0).Split(","c)(1)
        Catch ex As Exception
            Session("ACLGruppo") = "000"
        End Try

        Session("UserTemplate") = dtUtente.Rows(0)("USER_TEMPLATE").ToString()
        Session("UserCampagneTpl") = dtUtente.Rows(0)("USER_CAMPAGNETPL").ToString()
        Session("UserEccezioni") = dtUtente.Rows(0)("USER_ECCEZIONI").ToString()
        Session("UserDesignSchede") = dtUtente.Rows(0)("USER_DESIGNSCHEDE").ToString()
        Session("UserAbilitaSchede") = dtUtente.Rows(0)("USER_ABILITASCHEDE").ToString()
        Session("MenuAutoOpen") = dtUtente.Rows(0)("USER_MENUAUTOOPEN").ToString()
        Session("MenuAutoLock") = dtUtente.Rows(0)("USER_MENUAUTOLOCK").ToString()
        Session("MenuInitial") = dtUtente.Rows(0)("USER_MENUINITIAL").ToString()
        Session("SchedaModel") = "TPL"

        ' Domain data is applied only when exactly one domain row comes back. With zero or several
        ' rows, UserDom, AllowDom and UserAuth stay unset.
        dtDominio = wsDomini.getDatiDominio(CStr(Session("UserSID")))
        If dtDominio.Rows.Count = 1 Then
            Session("UserDom") = dtDominio.Rows(0)("DOMINIO_ID").ToString()
            Session("DescDom") = dtDominio.Rows(0)("DOMINIO_DESCRIZ").ToString()
            Session("SuffDom") = dtDominio.Rows(0)("DOMINIO_SUFFISSO").ToString()
            Session("ViewPrivate") = dtDominio.Rows(0)("DOMINIO_VIEWPRIVATI").ToString()
            Session("NewsAltriDom") = dtDominio.Rows(0)("NEWSLETTER_ALTRI_DOM").ToString()
            Session("UserAuth") = 1

            ' AllowDom is the user's own domain followed by each trusted DOMINIO2,
            ' comma-separated. For example, domain 5 trusting 7 and 9 gives "5,7,9".
            sDomini = Session("UserDom").ToString()
            dtTrust = wsDomini.getDatiTrustDominio(CStr(Session("UserSID")))
            If dtTrust IsNot Nothing Then
                For Each row As Object In dtTrust.Rows
                    sDomini = sDomini + "," + row.Item("DOMINIO2").ToString()
                Next
            End If
            If dtTrust IsNot Nothing Then dtTrust.Dispose()
            Session("AllowDom") = sDomini.ToString()
        End If
        dtDominio.Dispose()
    End Sub

    ''' <summary>
    ''' Same session filling as the DataTable overload, but read from a Utente object. UserId is
    ''' stored as the property value instead of its string form, so readers that expect a string may
    ''' see a different type here.
    ''' </summary>
    Public Sub RiempiSessione(ByVal user As Utente, ByRef mySession As HttpSessionState)
        If mySession("UserSID") IsNot Nothing Then Exit Sub

        Dim dtDominio As New DataTable
        Dim dtTrust As New DataTable

        mySession("SuperUser") = user.USER_SUPER.ToString()
        mySession("UserId") = user.USER_ID
        mySession("UserSID") = user.USER_SID.ToString()
        mySession("UserAdmin") = user.USER_ADMIN.ToString()
        mySession("UserName") = user.USER_LOGIN.ToString()
        mySession("UserNominativo") = Trim(user.USER_NOME) + " " + Trim(user.USER_COGNOME)
        mySession("UserAdminType") = user.USER_ADMIN_TYPE.ToString()
        mySession("UserLevel") = user.USER_LEVEL.ToString()
        mySession("UserSpecialAuth") = user.USER_SPECIAL_AUTH.ToString()

        Dim sDomini As String
        Dim context As OperationContext = OperationContext.Current
        If context IsNot Nothing Then
            Dim props As MessageProperties = context.IncomingMessageProperties
            Dim endpoint As RemoteEndpointMessageProperty = CType(props(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            mySession("IPAddress") = endpoint.Address
        End If

        ' Same USER_GRUPPO parsing and fallbacks as the DataTable overload.
        If user.USER_GRUPPO.ToString().Split("|"c)(0).Split(","c)(0) = "" Then
            mySession("UserGruppo") = 0
            mySession("UserGruppoFull") = ""
        Else
            mySession("UserGruppo") = user.USER_GRUPPO.ToString().Split("|"c)(0).Split(","c)(0)
            mySession("UserGruppoFull") = user.USER_GRUPPO.ToString()
        End If

        Try
            mySession("ACLGruppo") = user.USER_GRUPPO.ToString().Split("|"c)(0).Split(","c)(1)
        Catch ex As Exception
            mySession("ACLGruppo") = "000"
        End Try

        mySession("UserTemplate") = user.USER_TEMPLATE.ToString()
        mySession("UserCampagneTpl") = user.USER_CAMPAGNETPL.ToString()
        mySession("UserEccezioni") = user.USER_ECCEZIONI.ToString()
        mySession("UserDesignSchede") = user.USER_DESIGNSCHEDE.ToString()
        mySession("UserAbilitaSchede") = user.USER_ABILITASCHEDE.ToString()
        mySession("MenuAutoOpen") = user.USER_MENUAUTOOPEN.ToString()
        mySession("MenuAutoLock") = user.USER_MENUAUTOLOCK.ToString()
        mySession("MenuInitial") = user.USER_MENUINITIAL.ToString()
        mySession("SchedaModel") = "TPL"

        dtDominio = wsDomini.getDatiDominio(CStr(mySession("UserSID")))
        If dtDominio.Rows.Count = 1 Then
            mySession("UserDom") = dtDominio.Rows(0)("DOMINIO_ID").ToString()
            mySession("DescDom") = dtDominio.Rows(0)("DOMINIO_DESCRIZ").ToString()
            mySession("SuffDom") = dtDominio.Rows(0)("DOMINIO_SUFFISSO").ToString()
            mySession("ViewPrivate") = dtDominio.Rows(0)("DOMINIO_VIEWPRIVATI").ToString()
            mySession("NewsAltriDom") = dtDominio.Rows(0)("NEWSLETTER_ALTRI_DOM").ToString()
            mySession("UserAuth") = 1

            sDomini = mySession("UserDom").ToString()
            dtTrust = wsDomini.getDatiTrustDominio(CStr(mySession("UserSID")))
            If dtTrust IsNot Nothing Then
                For Each row As Object In dtTrust.Rows
                    sDomini = sDomini + "," + row.Item("DOMINIO2").ToString()
                Next
            End If
            If dtTrust IsNot Nothing Then dtTrust.Dispose()
            mySession("AllowDom") = sDomini.ToString()
        End If
        dtDominio.Dispose()
    End Sub

    ''' <summary>
    ''' Each row becomes one Hashtable keyed by column name, with every value turned into a string.
    ''' DBNull becomes "" through ToString. With DoReplace, a column "A.B" becomes key "A$B". Add
    ''' throws if two columns map to the same key, such as "A.B" and "A$B".
    ''' </summary>
    Public Function ConvertDataTableToHashTable(ByVal dtIn As DataTable, Optional ByVal DoReplace As Boolean = False) As List(Of Hashtable)
        Dim lstOut As New List(Of Hashtable)
        Dim dr As DataRow
        Dim ht As Hashtable

        For Each dr In dtIn.Rows
            ht = New Hashtable
            For Each col As DataColumn In dtIn.Columns
                ht.Add(IIf(DoReplace, col.ColumnName.Replace(".", "$"), col.ColumnName), dr(col.Ordinal).ToString())
            Next
            lstOut.Add(ht)
        Next

        Return lstOut
    End Function

    ''' <summary>
    ''' Builds one dictionary per row. dtAttr rows are matched to columns through NOME, compared
    ''' with the original column name, and TIPO and CONTROLLO then decide how each value is
    ''' converted.
    ''' </summary>
    Public Function ConvertDataTableToODataDictionary(ByVal dtIn As DataTable, ByVal dtAttr As DataTable, Optional ByVal DoReplace As Boolean = False) As List(Of Dictionary(Of String, Object))
        Dim lstOut As New List(Of Dictionary(Of String, Object))
        Dim dr As DataRow
        Dim dict As Dictionary(Of String, Object)
        Dim valore, testo As Object
        Dim separatore As String()
        Dim nomeCol As String
        Dim attr As DataRow

        For Each dr In dtIn.Rows
            dict = New Dictionary(Of String, Object)
            separatore = New String() {";#"}
            For Each col As DataColumn In dtIn.Columns
                nomeCol = col.ColumnName.Replace(".", "$")
                attr = dtAttr.AsEnumerable().FirstOrDefault(Function(x) x("NOME").ToString() = col.ColumnName)

                ' A value holding ";#" is split into a value and a text part. For example,
                ' "12;#Rossi" yields key "COL|V" = "12" and key "COL|T" = "Rossi". With more
                ' separators, as in "1;#a;#b", only the first two pieces are used.
                If dr(col.Ordinal).ToString().Contains(separatore(0)) Then
                    valore = dr(col.Ordinal).ToString().Split(separatore, StringSplitOptions.None)(0)
                    testo = dr(col.Ordinal).ToString().Split(separatore, StringSplitOptions.None)(1)
                Else
                    valore = dr(col.Ordinal)
                    testo = Nothing
                End If

                ' A split value is always a string, so only unsplit cells can reach the DBNull
                ' branch, which stores "".
                If Not IsDBNull(valore) Then
                    ' A date is recognised either by its metadata TIPO or by the column's DateTime
                    ' type. It is written as "yyyy-MM-dd HH:mm:ss". A split string value is parsed
                    ' by CDate, and if parsing fails the raw value is kept.
                    If (attr IsNot Nothing AndAlso (attr("TIPO") = "DATETIME" OrElse attr("TIPO") = "DATE")) OrElse col.DataType Is GetType(DateTime) Then
                        Try
                            dict.Add(IIf(DoReplace, nomeCol, col.ColumnName) + IIf(testo IsNot Nothing, "|V", ""), CDate(valore).ToString("yyyy-MM-dd HH:mm:ss"))
                        Catch ex As Exception
                            dict.Add(IIf(DoReplace, nomeCol, col.ColumnName) + IIf(testo IsNot Nothing, "|V", ""), valore)
                        End Try
                    ElseIf attr IsNot Nothing AndAlso attr("CONTROLLO") = "CHECKBOX" Then
                        ' A checkbox becomes True only for "true" in any case or for "1". Anything
                        ' else, including "yes", becomes False.
                        dict.Add(IIf(DoReplace, nomeCol, col.ColumnName) + IIf(testo IsNot Nothing, "|V", ""), IIf(valore.ToString().ToUpper() = "TRUE" OrElse valore.ToString() = "1", True, False))
                    Else
                        dict.Add(IIf(DoReplace, nomeCol, col.ColumnName) + IIf(testo IsNot Nothing, "|V", ""), valore)
                    End If
                Else
                    dict.Add(IIf(DoReplace, nomeCol, col.ColumnName) + IIf(testo IsNot Nothing, "|V", ""), "")
                End If

                If testo IsNot Nothing Then
                    dict.Add(IIf(DoReplace, nomeCol, col.ColumnName) + "|T", testo)
                End If
            Next
            lstOut.Add(dict)
        Next

        Return lstOut
    End Function

    ''' <summary>
    ''' Inverse of ConvertDataTableToHashTable. The keys of the first Hashtable define the columns,
    ''' so an empty list fails on htIn(0), and keys that appear only in later items have no column.
    ''' With DoReplace, "$" is turned back into ".".
    ''' </summary>
    Public Function ConvertHashTableToDataTable(ByVal htIn As List(Of Hashtable), Optional ByVal DoReplace As Boolean = False) As DataTable
        Dim dtOut As New DataTable
        Dim col As DataColumn
        Dim dr As DataRow
        Dim chiave As String

        For Each chiave In htIn(0).Keys
            If DoReplace Then
                col = New DataColumn(chiave.Replace("$", "."))
            Else
                col = New DataColumn(chiave)
            End If
            dtOut.Columns.Add(col)
        Next

        For Each ht As Hashtable In htIn
            dr = dtOut.NewRow()
            ' Copies each entry by position into the column named by its key, storing the value as
            ' a string.
            For i As Integer = 0 To ht.Keys.Count - 1
                If DoReplace Then
                    dr(ht.Keys(i).ToString().Replace("$", ".")) = ht.Values(i).ToString()
                Else
                    dr(ht.Keys(i).ToString()) = ht.Values(i).ToString()
                End If
            Next
            dtOut.Rows.Add(dr)
        Next

        Return dtOut
    End Function

End Class
