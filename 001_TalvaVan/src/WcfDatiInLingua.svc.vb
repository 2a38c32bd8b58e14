#Region "Imports"
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports Wcf_WsClasses
#End Region

''' <summary>
''' Serves JSON POST endpoints that read, delete and save grid and form data for an ambito,
''' optionally in another language. PerCall gives every request a new instance, so the helper fields
''' below, and any ConnectionString or DataBase assigned to MyUtil, belong to that one request.
''' AspNetCompatibility is required because several methods build an HttpContext session. Most
''' methods first resolve the caller from UserSID and stop when no user is found. Read methods then
''' funnel into wcfUtility.GetDatiByFields or its full-text and mixed variants, and only reshape the
''' resulting DataTable.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WcfDatiInLingua
    Implements IWcfDatiInLingua

    ''' <summary>
    ''' Service version string, returned as it is by getVersion.
    ''' </summary>
    Dim _version As String = "0.1"

    ''' <summary>
    ''' Takes no UserSID and checks no session, so it answers any caller.
    ''' </summary>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/getVersion", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfDatiInLingua.getVersion
        Return _version
    End Function

#Region "Inizializzazione dati generali"
    ''' <summary>
    ''' Helper services created as instance fields. Because of PerCall instancing they are rebuilt
    ''' for each incoming request and are not shared between requests.
    ''' </summary>
    Dim wsDomini As New Domini()
    Dim wsGriglie As New Griglie()
    Dim wsSchede As New Schede()
    Dim wsUsersGroups As New UserAndGroup()
    Dim wsAttributi As New Attributi()
    Dim wcfLogin As New WcfLogin()

    ''' <summary>
    ''' Holds the settings read throughout the class: the data connection string, the database type,
    ''' the GUI application URL used by getHtmlScheda, and the folder of saved-search XML files used
    ''' by GetDatiByAclJsonUX.
    ''' </summary>
    Dim GridSettings As New General.ParamGriglie
    ''' <summary>
    ''' Built from GridSettings, which is why GridSettings is declared first. VB runs field
    ''' initializers in declaration order, so moving this line above it would read a field that is
    ''' still Nothing. Many methods still reassign ConnectionString and DataBase from GridSettings
    ''' before querying.
    ''' </summary>
    Dim MyUtil As New General.General(GridSettings.DataConn, GridSettings.dbTypeData)
    Dim wcfUtility As New WcfUtility()
    Dim wcfUtil As New WcfUtil()

#End Region

    ''' <summary>
    ''' Doubles every single quote so the value can sit between single quotes in a SQL literal; for
    ''' example l'anno becomes l''anno. Nothing passes through as Nothing. Only quotes are touched.
    ''' Where a value is spliced without quotes, as with the numeric ids in DelAttributiMat and
    ''' DeleteItemMatr, it is checked with IsNumeric instead.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

#Region "WCF GET "


    ''' <summary>
    ''' Returns the requested fields as a list of Hashtables, one per row, or Nothing when UserSID
    ''' resolves to no user. The Filter, paging, Key, cache and language arguments are passed
    ''' straight to wcfUtility.GetDatiByFields. This method passes False to
    ''' ConvertDataTableToHashTable, where the JSON variants pass True.
    ''' </summary>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsHashTable", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsHashTable(ByVal UserSID As String, Ambito As String, Fields As List(Of String), Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As List(Of Hashtable) Implements IWcfDatiInLingua.GetDatiByFieldsHashTable
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing
        Dim ds As New DataSet
        Dim listDati As New List(Of Hashtable)


        Dim tb As DataTable = wcfUtility.GetDatiByFields(UserSID, Ambito, Fields, Filter, Page, PageSize, Key, useCache, lingua, False, True)
        listDati = wcfUtility.ConvertDataTableToHashTable(tb, False)
        user = Nothing
        ' The table is disposed only after ConvertDataTableToHashTable has read it.
        tb.Dispose()
        Return listDati
    End Function


    ''' <summary>
    ''' Restituisce dei dati tradotti sulla base dei campi selezionati
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="Ambito">Codice dell'ambito</param>
    ''' <param name="Fields">Lista campi di cui restituire i dati</param>
    ''' <param name="lingua">Chiave per terminazione campo in lingua</param>
    ''' <returns>DataTable con dati</returns>
    ''' <history>
    ''' 15/12/2014 Creazione 
    ''' </history>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsDataSet", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsDataSet(ByVal UserSID As String, Ambito As String, Fields As List(Of String), Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As System.Data.DataSet Implements IWcfDatiInLingua.GetDatiByFieldsDataSet
        ' Returns Nothing for an unknown session. Otherwise it wraps the result of
        ' GetDatiByFields, called with the same trailing flags as the hashtable variant, in a new
        ' DataSet.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing


        Dim ds As New DataSet
        Dim tb As DataTable = wcfUtility.GetDatiByFields(UserSID, Ambito, Fields, Filter, Page, PageSize, Key, useCache, lingua, False, True)

        ' A copy is added because DataSet.Tables.Add rejects a table that already belongs to
        ' another DataSet, and because tb is disposed right after. The copy has no owning DataSet
        ' and is a separate object from the disposed one.
        ds.Tables.Add(tb.Copy())

        tb.Dispose()
        user = Nothing
        Return ds
    End Function

    ''' <summary>
    ''' Restituisce dei dati tradotti sulla base dei campi selezionati
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="Ambito">Codice dell'ambito</param>
    ''' <param name="Fields">Lista campi di cui restituire i dati</param>
    ''' <param name="Filter">Filtro</param>
    ''' <param name="lingua">Chiave per terminazione campo in lingua</param>
    ''' <returns>DataTable con dati</returns>
    ''' <history>
    ''' 06/04/2016 Creazione 
    ''' </history>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsODLDataSet", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsODLDataSet(ByVal UserSID As String, Ambito As String, Fields As List(Of String), Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As System.Data.DataSet Implements IWcfDatiInLingua.GetDatiByFieldsODLDataSet
        ' Same flow as GetDatiByFieldsDataSet. The only difference is the first of the two
        ' trailing flags passed to GetDatiByFields, which is True here instead of False.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing


        Dim ds As New DataSet
        Dim tb As DataTable = wcfUtility.GetDatiByFields(UserSID, Ambito, Fields, Filter, Page, PageSize, Key, useCache, lingua, True, True)

        ds.Tables.Add(tb.Copy())

        tb.Dispose()
        user = Nothing
        Return ds
    End Function

    ''' <summary>
    ''' Restituisce la chiave dell'ambito Cod Ambito principale da query Visualizza figlie
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="Ambito">Codice dell'ambito</param>
    ''' <returns>restituisce codice ambito principale</returns>
    ''' <history>
    ''' 15/03/2023 Creazione 
    ''' </history>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetChiaveAmbito", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetChiaveAmbito(ByVal UserSID As String, Ambito As String) As String Implements IWcfDatiInLingua.GetChiaveAmbito
        ' Two different failure results: Nothing when the session is unknown, and an empty string
        ' when the lookup below throws.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData
        Try

            ' Walks from the ambito code to its grid (TabGriglie.menugriglia), from the grid
            ' template to its module in CRM_MODULI, and from the module's main table to its table
            ' definition, and reads that definition's CampiChiave. Ambito goes through EscapeSql
            ' because it sits inside quotes.
            Dim Sql As String = "SELECT CampiChiave FROM (((CRM_DEF_TABELLE_MODULI INNER JOIN CRM_MODULI ON CRM_DEF_TABELLE_MODULI.NomeTabella = CRM_MODULI.TABPRINCIPALE) INNER JOIN TabGriglie ON CRM_MODULI.MODULO = TabGriglie.tplscheda) INNER JOIN CRM_AMBITI ON TabGriglie.menugriglia = CRM_AMBITI.CodiceAmbito) WHERE CodiceAmbito = '" & EscapeSql(Ambito) & "'"

            ' QueryScalar's result is turned into text here. Any exception on the way, from the
            ' query or from the conversion, is caught below and answered with an empty string.
            Return MyUtil.QueryScalar(CommandType.Text, Sql, "WcfDatiInLingua-GetChiaveAmbito.svc.vb r102", "", "").ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByAclDataSet", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclDataSet(ByVal UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As System.Data.DataSet Implements IWcfDatiInLingua.GetDatiByAclDataSet

        ' Unlike the other ACL methods, which call GetColonneByAcl, this one takes its column list
        ' from GetColonneByAclInLingua. It then delegates to GetDatiByFieldsDataTable, where the
        ' session check takes place.
        Dim cols As List(Of String) = wcfUtility.GetColonneByAclInLingua(IdAcl)
        Dim dt As DataTable = GetDatiByFieldsDataTable(UserSID, Ambito, cols.ToList, Filter, Page, PageSize, Key, useCache, lingua)
        Dim ds As New DataSet

        ' Copied for the same reason as in GetDatiByFieldsDataSet: Tables.Add refuses a table that
        ' another DataSet already owns.
        ds.Tables.Add(dt.Copy())

        Return ds
    End Function

    ''' <summary>
    ''' Has no Implements clause, so it is outside IWcfDatiInLingua. It returns the raw table from
    ''' GetDatiByFields and is called by GetDatiByAclDataSet and GetDatiByAclDataTable.
    ''' </summary>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsDataTable", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsDataTable(ByVal UserSID As String, Ambito As String, Fields As List(Of String), Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As System.Data.DataTable

        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing

        Return wcfUtility.GetDatiByFields(UserSID, Ambito, Fields, Filter, Page, PageSize, Key, useCache, lingua, False, True)

    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsJson", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsJson(ByVal UserSID As String, Ambito As String, Fields As List(Of String), Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As String Implements IWcfDatiInLingua.GetDatiByFieldsJson
        Dim res As String
        Dim modulo As String = ""
        Dim lang As String = ""

        ' Same retrieval as the hashtable variant, but ConvertDataTableToHashTable is called with
        ' True and the list is serialized by JavaScriptSerializer into a JSON array string. An
        ' unknown session returns Nothing.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing
        Dim tb As DataTable = wcfUtility.GetDatiByFields(UserSID, Ambito, Fields, Filter, Page, PageSize, Key, useCache, lingua, False, True)
        Dim listDati As List(Of Hashtable) = wcfUtility.ConvertDataTableToHashTable(tb, True)
        Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer
        ' Raised to the maximum so that large result sets don't exceed JavaScriptSerializer's
        ' default length limit, which would make Serialize throw. The other JSON methods in this
        ' class set the same limit for the same reason.
        jsSerializer.MaxJsonLength = Integer.MaxValue
        res = jsSerializer.Serialize(listDati)
        user = Nothing
        tb.Dispose()
        Return res
    End Function
    ''' <summary>
    ''' Restituisce un elenco di dati in hashtable sulla base della griglia
    ''' </summary>
    ''' <param name="IdAcl">Id della griglia usata come template</param>
    ''' <returns>Ebito con i dati della griglia</returns>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByAclHashTable", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclHashTable(ByVal UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As List(Of Hashtable)

        Dim listDati As New List(Of Hashtable)
        Dim fields() As String = wcfUtility.GetColonneByAcl(IdAcl)

        ' Columns come from the grid definition through GetColonneByAcl. When the grid yields
        ' none, the method returns an empty list without calling GetDatiByFieldsHashTable, so no
        ' session check happens on that path.
        If (fields.ToList.Count > 0) Then
            listDati = GetDatiByFieldsHashTable(UserSID, Ambito, fields.ToList, Filter, Page, PageSize, Key, useCache, lingua)
        End If


        Return listDati
    End Function

#End Region

#Region "WCF POST "
    ''' <summary>
    ''' Cancella il singolo item della tabella matriciale
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="IdPadreMatriciale">id dell'elemento di cui cancellare gli item</param>
    ''' <returns>True/False</returns>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/DelAttributiMat", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DelAttributiMat(ByVal UserSID As String, Optional IdPadreMatriciale As String = Nothing, Optional CodAttribPadre As String = Nothing) As Boolean Implements IWcfDatiInLingua.DelAttributiMat

        ' Returns False for an unknown session. The two deletes below remove the
        ' CRM_ATTRIBUTI_CODPADRE row and the CRM_ATTRIBUTIMATVALORE rows that share this Codice
        ' and CodAttribPadre.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return False

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        ' IdPadreMatriciale is spliced into the SQL without quotes, so it must be numeric.
        ' Nothing, or text such as 12a, returns False before anything is deleted.
        If Not IsNumeric(IdPadreMatriciale) Then Return False

        Dim sCmd As String = "DELETE FROM CRM_ATTRIBUTI_CODPADRE WHERE Codice = " & IdPadreMatriciale & " AND CodAttribPadre = '" & EscapeSql(CodAttribPadre) & "' "
        ' The outcome of this first delete is not checked; the method's Boolean reflects only the
        ' second statement.
        MyUtil.ExecuteSQLCommand(sCmd, "WcfDataManager.svc.vb 324", "Function DelAttributiMat", CommandType.Text, "")

        sCmd = "DELETE FROM CRM_ATTRIBUTIMATVALORE WHERE Codice = " & IdPadreMatriciale & " AND CodAttribPadre = '" & EscapeSql(CodAttribPadre) & "' "

        Return MyUtil.ExecuteSQLCommand(sCmd, "WcfDataManager.svc.vb 324", "Function DelAttributiMat", CommandType.Text, "")


    End Function
    ''' <summary>
    ''' Cancella l'item di una tabella matriciale
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="Ambito">Codice dell'ambito</param>
    ''' <param name="ChiavePadre">Chiave dell'elemento di cui cancellare gli item</param>
    ''' <param name="CodiciRigaTabellaMatriciale">Codice dell'elemento da cancellare</param>
    ''' <returns>True/False</returns>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/DeleteItemMatr", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteItemMatr(ByVal UserSID As String, Ambito As String, ChiavePadre As String, CodiciRigaTabellaMatriciale As String()) As Boolean Implements IWcfDatiInLingua.DeleteItemMatr
        ' Returns False for an unknown session, for an empty code array, or when any code isn't
        ' numeric. Nothing is deleted in those cases.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return False

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        If CodiciRigaTabellaMatriciale.Length > 0 Then
            ' Codes are joined into an unquoted IN list, hence the numeric check on every element
            ' before any SQL is built.
            If CodiciRigaTabellaMatriciale.Any(Function(c) Not IsNumeric(c)) Then Return False
            Dim sql As String = ""
            ' For example {"12","15"} becomes 12, 15 inside the IN clause.
            Dim str_items As String = String.Join(", ", CodiciRigaTabellaMatriciale)
            ' Both deletes are sent as one batch inside a named transaction. The subquery resolves
            ' the ambito's main table through TabGriglie and CRM_MODULI and keeps only the first
            ' match. Rows are then picked by that table, the parent key ChiavePadre and the listed
            ' codes.
            sql = "begin tran DeleteItemMatr" & vbCrLf
            sql += $"delete from CRM_ATTRIBUTI_CODPADRE where TABELLA in (select top 1 TABPRINCIPALE from TabGriglie as g join CRM_MODULI as m on g.tplscheda = m.MODULO where menugriglia = '{EscapeSql(Ambito)}') and CHIAVETAB = '{EscapeSql(ChiavePadre)}' and CODICE in ({str_items}){vbCrLf}"
            sql += $"delete from CRM_ATTRIBUTIMATVALORE where TABELLA in (select top 1 TABPRINCIPALE from TabGriglie as g join CRM_MODULI as m on g.tplscheda = m.MODULO where menugriglia = '{EscapeSql(Ambito)}') and CHIAVETAB = '{EscapeSql(ChiavePadre)}' and CODICE in ({str_items}){vbCrLf}"
            sql += "commit tran DeleteItemMatr"

            Return MyUtil.ExecuteSQLCommand(sql, "WcfDataManager.svc.vb", "Function DeleteItemMatr", CommandType.Text, "")
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Cancella uno o più riferimenti
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="Ambito">Ambito dell'entità da cancellare (chiave in DEFAULTDB.MODULI)</param>
    ''' <param name="IdItem">Key del riferimento da cancellare</param>
    ''' <param name="Mode">Fisico o Logico</param>
    ''' <returns>Esito cancellazione</returns>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/DeleteItem", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteItem(ByVal UserSID As String, ByVal Ambito As String, ByVal IdItem As String, ByVal Mode As String) As Boolean Implements IWcfDatiInLingua.DeleteItem
        ' Returns False for an unknown session. An ambito may register its own delete statement in
        ' CRM_AMBITI_CUSTOM_QUERY. When it doesn't, the record is deleted from the ambito's main
        ' table, either logically or physically depending on Mode.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return False

        Dim dtCustomQuery As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI_CUSTOM_QUERY WHERE AMBITO = '" & EscapeSql(Ambito) & "'", "dsAmbitiCustomQuery", "saveDataField", "", "")
        'verifico se l'ambito prevede una query custom per la cancellazione
        Dim drCustomQuerySave As DataRow = Nothing
        If dtCustomQuery IsNot Nothing Then
            ' The custom query is chosen case-insensitively by matching TIPO_QUERY to DELETE_ plus
            ' Mode, so Mode l or L both select a DELETE_L row. The default path below compares
            ' Mode case-sensitively.
            drCustomQuerySave = dtCustomQuery.AsEnumerable().FirstOrDefault(Function(dr) dr("TIPO_QUERY").ToString.ToUpper() = "DELETE_" + Mode.ToUpper())
        End If

        Dim successOperation As Boolean = True

        If drCustomQuerySave Is Nothing Then            'NON c'è la query custom per la cancellazione

            ' The main table is resolved from the ambito through its grid and module. It is
            ' spliced into the statements below as a table name, not as a quoted value.
            Dim TabellaPadre As String = MyUtil.QueryScalar(CommandType.Text, "SELECT TABPRINCIPALE FROM TabGriglie INNER JOIN CRM_MODULI ON TabGriglie.tplScheda = CRM_MODULI.MODULO WHERE menugriglia = '" & EscapeSql(Ambito) & "'", "WcfDataManager.svc.vb r315", "", "")

            Select Case Mode
                ' L keeps the row but sets ELIMINATO to 1 and stamps the modification date and the
                ' caller's USER_ID. F removes the row.
                Case "L"
                    successOperation = MyUtil.ExecuteSQLCommand("UPDATE " & TabellaPadre & " SET ELIMINATO = 1, DATAMODIFICA = getdate(), UTENTEMODIFICA = '" + user.USER_ID.ToString() + "' WHERE CRM_CHIAVETAB = '" & EscapeSql(IdItem) & "'", "WcfUtility.svc.vb r318", "", CommandType.Text, "")

                Case "F"
                    successOperation = MyUtil.ExecuteSQLCommand("DELETE FROM " & TabellaPadre & " WHERE CRM_CHIAVETAB = '" & EscapeSql(IdItem) & "'", "WcfUtility.svc.vb r320", "", CommandType.Text, "")
                Case Else
                    ' Any Mode other than L or F exits here. Nothing becomes False in a Boolean
                    ' function, and the cache reset below is skipped.
                    Return Nothing
            End Select

        Else        'C'è la query per la cancellazione. Il finale in questo caso e' una query. tipo: Update CRM_ODL_IMPIANTO set eliminato = 1 where CRM_CHIAVETAB ={KEY}


            Dim sQuery As String = drCustomQuerySave("SQL_QUERY").ToString()
            Dim esc As Object = drCustomQuerySave("ESCAPE_CHAR")
            Dim escape As Object = drCustomQuerySave("ESCAPE_WITH")

            ' Finds tokens shaped like {Table.Field}, with word characters on both sides of a dot,
            ' in the stored SQL. The matches are collected before {KEY} is replaced below; {KEY}
            ' has no dot, so it is never among them.
            Dim regexMatcher As MatchCollection = Regex.Matches(sQuery, "\{\w+\.\w+\}")
            Dim campoAtt As String = ""
            Dim fields() As KeyValuePair(Of String, Object)
            Dim singleField As KeyValuePair(Of String, Object)

            Dim valoreAtt As String = ""
            Dim placeholders As New Dictionary(Of String, Object)
            ' {KEY} is replaced by the escaped IdItem. Whether it ends up quoted depends on how
            ' the stored query text writes it.
            sQuery = sQuery.Replace("{KEY}", EscapeSql(IdItem))

            For Each match As Match In regexMatcher

                campoAtt = match.Value.Replace("{", "").Replace("}", "").ToUpper()

                ' Token lookup in placeholders ignores case. A hit is written between ESCAPE_CHAR
                ' values, with inner ESCAPE_CHAR occurrences replaced by ESCAPE_WITH. A miss
                ' becomes the upper-cased token text itself, or NULL when IdItem is empty. For
                ' example, {t.Nome} with no entry and IdItem 7 becomes T.NOME.
                fields = placeholders.Where(Function(keyVal) keyVal.Key.ToUpper() = campoAtt).ToArray()
                If fields.Count > 0 Then
                    singleField = fields.First()
                    sQuery = sQuery.Replace(match.Value, esc + singleField.Value.ToString().Replace(esc, escape) + esc)
                Else
                    sQuery = sQuery.Replace(match.Value, IIf(Not String.IsNullOrEmpty(IdItem), campoAtt, "NULL"))

                End If

            Next

            successOperation = MyUtil.ExecuteSQLCommand(sQuery, "Schede.vb r911", "", CommandType.Text, "")            'all'operazione (che può essere logica o fisica)

        End If

        ' The ambito's cache is reset after both the default and the custom delete, whatever their
        ' outcome.
        wcfUtil.ResetCache(UserSID, Ambito)

        Return successOperation
    End Function

    ''' <summary>
    ''' Cancella uno o piÃ¹ riferimenti
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="Ambito">Ambito dell'entitÃ  da cancellare (chiave in DEFAULTDB.MODULI)</param>
    ''' <param name="ItemIds">Lista delle chiavi riferimenti da cancellare</param>
    ''' <param name="Mode">Fisico o Logico</param>
    ''' <returns>Esito cancellazione</returns>
    ''' <history>
    '''   <revision date="13/01/2020" version="1.0">Creazione della function</revision>
    ''' </history>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/DeleteItems", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteItems(UserSID As String, Ambito As String, ItemIds As List(Of String), Mode As String, IdAclGriglia As String) As String Implements IWcfDatiInLingua.DeleteItems

        ' Returns "0" for an unknown session. Otherwise it returns the count reported by
        ' wcfUtility.DeleteItems over the number of keys requested, for example 3/5 when three of
        ' five were deleted. The ambito's cache is reset in between.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return "0"

        Dim deleted As Object = wcfUtility.DeleteItems(UserSID, Ambito, ItemIds, Mode, IdAclGriglia, user.USER_ID, user.USER_DOMINIO)

        wcfUtil.ResetCache(UserSID, Ambito)

        Return $"{deleted}/{ItemIds.Count}"
    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/DeleteAllMatr", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteAllMatr(ByVal UserSID As String, ByVal Ambito As String, ByVal IdItem As String, matrList As String()) As Boolean Implements IWcfDatiInLingua.DeleteAllMatr
        ' Removes an item's matrix attribute rows from CRM_ATTRIBUTI_CODPADRE: either all of them
        ' or only those whose parent attribute code is listed. Returns False for an unknown
        ' session.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return False

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        For Each mtr As String In matrList
            mtr = "'" & mtr & "'"
        Next

        ' Each code is escaped and quoted; for example {"A","B'C"} becomes 'A','B''C'.
        Dim str_items As String = "'" + String.Join("','", matrList.Select(Function(m) EscapeSql(m))) + "'"

        ' A first element of * drops the IN clause and deletes every matrix attribute row of the
        ' item. Otherwise only rows whose CODATTRIBPADRE is listed are deleted. The
        ' ExecuteSQLCommand result is returned.
        Return MyUtil.ExecuteSQLCommand("DELETE FROM CRM_ATTRIBUTI_CODPADRE WHERE CHIAVETAB = '" & EscapeSql(IdItem) & "' " & IIf(matrList(0) = "*", "", " AND CODATTRIBPADRE IN (" & str_items & ")"), "WcfDataManager.svc.vb r343", "", CommandType.Text, "")

    End Function

    ''' <summary>
    '''   Copia o rimuove il contenuto di un attributo matriciale da un intero. Può essere eseguito solo dal genitore
    ''' </summary>
    ''' <param name="UserSID">Sessione dell'utente</param>
    ''' <param name="IDPadre">Id del comportamento padre</param>
    ''' <param name="nomeAttributoMatriciale">Nome dell'attributo matriciale che si intende copiare o rimuovere</param>
    ''' <param name="idFiglio">Id del figlio da cui copiare il contenuto dell'attributo matriciale</param>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/CopiaMatriciale", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function CopiaMatriciale(ByVal UserSID As String, ByVal IDPadre As String, ByVal nomeAttributoMatriciale As String, ByVal idFiglio As String) As Boolean Implements IWcfDatiInLingua.CopiaMatriciale
        ' Returns False for an unknown session. Copies one matrix attribute from the parent record
        ' IDPadre to the child record idFiglio, replacing whatever the child held for that
        ' attribute.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return False

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        Dim Sql As String
        Dim totalInserted As Integer

        Dim dtHdr As New DataTable
        Dim dsDati As New DataSet
        Dim cnsource As New SqlClient.SqlConnection(GridSettings.DataConn)
        Dim comandSource As New SqlClient.SqlCommand

        Try
            'Cancello gli attributi matriciali sull'entità del figlio, nel caso avesse già  degli attributi settati in precedenza
            Sql = "DELETE CRM_ATTRIBUTI_CODPADRE FROM CRM_ATTRIBUTI_CODPADRE where CHIAVETAB='" & EscapeSql(idFiglio) & "' and CODATTRIBPADRE='" & EscapeSql(nomeAttributoMatriciale) & "'"
            ' The child's existing rows are deleted first, in their own statement outside the
            ' copy. A failure later on therefore leaves the child with only the rows copied before
            ' it.
            MyUtil.ExecuteSQLCommand(Sql, "CopiaMatriciale DELETE", "", CommandType.Text, "")

            comandSource.Connection = cnsource
            ' Parent rows are read through a dedicated SqlConnection with parameters. The inserts
            ' for each row go through MyUtil while the reader advances.
            comandSource.CommandText = "SELECT TABELLA, CHIAVETAB, CODATTRIBPADRE, CODICE FROM CRM_ATTRIBUTI_CODPADRE WHERE CHIAVETAB = @IDPadre and CODATTRIBPADRE = @nomeAttributoMatriciale "
            comandSource.CommandType = CommandType.Text
            comandSource.Parameters.Add("@IDPadre", SqlDbType.VarChar)
            comandSource.Parameters("@IDPadre").Value = IDPadre
            comandSource.Parameters.Add("@nomeAttributoMatriciale", SqlDbType.VarChar)
            comandSource.Parameters("@nomeAttributoMatriciale").Value = nomeAttributoMatriciale

            cnsource.Open()

            ' The reader is closed together with cnsource when the Finally block disposes the
            ' connection.
            Dim readSource As SqlClient.SqlDataReader = comandSource.ExecuteReader()

            While readSource.Read()

                ' Creates the child's CRM_ATTRIBUTI_CODPADRE row and reads back its new identity
                ' with SELECT @@IDENTITY in the same batch. totalInserted receives that identity,
                ' which becomes CODICE of the copied values.
                Sql = "INSERT INTO CRM_ATTRIBUTI_CODPADRE (TABELLA,CHIAVETAB,CODATTRIBPADRE) " &
                        "VALUES ('" & readSource.GetString(0) & "','" & EscapeSql(idFiglio) & "','" & EscapeSql(nomeAttributoMatriciale) & "'); " &
                        "SELECT @@IDENTITY FROM CRM_ATTRIBUTI_CODPADRE"

                totalInserted = MyUtil.QueryScalar(CommandType.Text, Sql, "CopiaMatriciale INSERT INTO CRM_ATTRIBUTI_CODPADRE", "", "")

                ' Duplicates every value row of the parent entry, matched by the parent row's
                ' CODICE (reader column 3). CHIAVETAB is set to the child and CODICE to the new
                ' identity; progressive, attribute and all language value columns are kept. For
                ' example, a parent entry 40 with three values produces a new child entry, say 57,
                ' holding the same three values.
                Sql = "INSERT INTO CRM_ATTRIBUTIMATVALORE (TABELLA,CHIAVETAB,CODATTRIBPADRE,CODICE,PROGRESSIVO,CODATTRIB,VALORE,VALORE_L1,VALORE_L2,VALORE_L3,VALORE_L4,VALORE_L5) " &
                        "SELECT TABELLA,'" & EscapeSql(idFiglio) & "',CODATTRIBPADRE," & totalInserted.ToString() & ",PROGRESSIVO,CODATTRIB,VALORE,VALORE_L1,VALORE_L2,VALORE_L3,VALORE_L4,VALORE_L5 " &
                        "FROM CRM_ATTRIBUTIMATVALORE where codice = " & readSource.GetValue(3).ToString()
                MyUtil.ExecuteSQLCommand(Sql, "CopiaMatriciale INSERT INTO CRM_ATTRIBUTIMATVALORE", "", CommandType.Text, "")

            End While


            ' True even when the parent has no rows for this attribute; the child then simply ends
            ' up with none.
            Return True

        Catch ex As Exception
            ' Errors are logged together with the parent-read command text and then reported as
            ' False.
            MyUtil.ScriviLog(General.General.MessageType.Errore, "CopiaMatriciale", ex.Message.ToString(), "WsCampiCalcolati", "", comandSource.CommandText, "")
            Return False
        Finally
            cnsource.Dispose()
        End Try


    End Function

#End Region

#Region "Metodi aggiunti"
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/getHtmlScheda", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getHtmlScheda(ByVal UserSID As String, ByVal path As String) As String Implements IWcfDatiInLingua.getHtmlScheda

        ' Returns a form page rendered by the GUI web application as HTML. A server-side
        ' HttpContext is created for UserSID and its session is handed to RiempiSessione with the
        ' user. The session id is then sent as the ASP.NET_SessionId cookie, first to Login.aspx
        ' and then to GeneraSchedaPortale.aspx, and the body of the second response is returned.
        Dim textWriter As StringWriter = New StringWriter()
        Dim httpContextBase As HttpContext = wcfUtility.CreateHttpContext(UserSID)
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing

        ' Called before the session id is sent below, so both GUI requests carry the session
        ' RiempiSessione has just been given.
        wcfUtility.RiempiSessione(user, httpContextBase.Session)
        Dim request As HttpWebRequest = WebRequest.Create(GridSettings.GUIAppURL + "Login.aspx")

        Dim CC1 As New CookieContainer(3)
        CC1.Add(New Cookie("ASP.NET_SessionId", httpContextBase.Session.SessionID, "/", GridSettings.GUIAppURL.Replace("http://", "").Replace("/", "")))
        CC1.Add(New Cookie("UserSettingsDranobex", "username=admin@example&password=PASSWORD_PLACEHOLDER&autoaccess=true", "/", GridSettings.GUIAppURL.Replace("http://", "").Replace("/", "")))
        ' Redirects are not followed, so the login response is taken as it comes. Its body is
        ' never read; it is only closed.
        request.AllowAutoRedirect = False
        request.CookieContainer = CC1
        request.Method = "POST"
        request.MaximumAutomaticRedirections = 1000
        request.KeepAlive = True
        request.ContentLength = 0

        Dim responseBody1 As WebResponse = request.GetResponse()
        responseBody1.Close()

        'here get the real page
        Dim request2 As HttpWebRequest = WebRequest.Create(GridSettings.GUIAppURL + "GeneraSchedaPortale.aspx?Row=13&TB=TabEventi&TP=EVENTIMOD&KY=CRM_CHIAVETAB&GR=2&VisuaSkd=EVENTIMOD&VisuaTab=EVENTI&WMODE=2")
        ' A fresh cookie container carrying the same session cookie is built for the page request.
        CC1 = New CookieContainer(3)
        CC1.Add(New Cookie("ASP.NET_SessionId", httpContextBase.Session.SessionID, "/", GridSettings.GUIAppURL.Replace("http://", "").Replace("/", "")))
        CC1.Add(New Cookie("UserSettingsDranobex", "username=admin@example&password=PASSWORD_PLACEHOLDER&autoaccess=true", "/", GridSettings.GUIAppURL.Replace("http://", "").Replace("/", "")))
        request2.AllowAutoRedirect = False
        request2.CookieContainer = CC1
        request2.Method = "POST"
        request2.Referer = GridSettings.GUIAppURL
        request2.MaximumAutomaticRedirections = 1000
        request2.ContentLength = 0
        request2.KeepAlive = True
        Dim responseBody2 As WebResponse = request2.GetResponse()
        Dim stream As Stream = responseBody2.GetResponseStream()
        ' Encoding.Default decodes the body with the server's system code page on .NET Framework,
        ' not with any charset the response declares.
        Dim sr = New StreamReader(stream, Encoding.Default)

        Dim out As String = sr.ReadToEnd()
        sr.Close()
        responseBody2.Close()

        Return out
    End Function

#End Region



#Region "WCF GET final "


    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByAclDataTable", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclDataTable(ByVal UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As DataTable
        ' Like GetDatiByAclDataSet, but it takes columns from GetColonneByAcl and returns the
        ' table as it is. It has no Implements clause, so it sits outside the contract.
        Dim fields() As String = wcfUtility.GetColonneByAcl(IdAcl)
        Dim dati As DataTable = GetDatiByFieldsDataTable(UserSID, Ambito, fields.ToList, Filter, Page, PageSize, Key, useCache, lingua)
        Return dati
    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByAclJson", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclJson(ByVal UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As String Implements IWcfDatiInLingua.GetDatiByAclJson
        Dim dati As String
        ' Grid columns from GetColonneByAcl are passed to GetDatiByFieldsJson, which does the
        ' session check and the serialization.
        Dim fields() As String = wcfUtility.GetColonneByAcl(IdAcl)
        dati = GetDatiByFieldsJson(UserSID, Ambito, fields.ToList, Filter, Page, PageSize, Key, useCache, lingua)
        Return dati
    End Function

    ''' <summary>
    ''' Restituisce un elenco di dati in Json sulla base della lista dei campi. Restituisce anche informazioni sul totale di record disponibili
    ''' </summary>
    ''' <param name="Fields">Elenco dei campi da restituire</param>
    ''' <param name="Filter">Filtro ser su elenco Campi che vengono tradotti in parametri</param>
    ''' <param name="Params">Elenco campi di filtro gestiti da UX (devono essere automaticamente applicati a prescindere)</param>
    ''' <param name="Sort">Sort richiesti da ExtJs</param>
    ''' <returns>Stringa Json</returns>
    ''' <history>
    ''' 28/10/2014 Creazione 
    ''' </history>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsJsonUX", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsJsonUX(ByVal UserSID As String, Ambito As String, Fields() As String, Filter As String, Params As String, Sort As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As String Implements IWcfDatiInLingua.GetDatiByFieldsJsonUX


        ' An unknown session or a missing Fields array returns Nothing. All rows matching Params
        ' are loaded, because Page and PageSize are passed down as 0. Filter, Sort and paging are
        ' then applied in memory to the hashtables, and the result is wrapped as {"total":n,
        ' "data":[...]}.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing
        If Fields Is Nothing Then Return Nothing


        Dim res As String
        Dim recCount As Integer
        Dim listDati As List(Of Hashtable)
        Dim listOrdinata As IOrderedEnumerable(Of Hashtable)
        Dim listPagina As List(Of Hashtable)

        listDati = GetDatiByFieldsHashTable(UserSID, Ambito, Fields.ToList(), Params, 0, 0, Key, useCache, lingua)

        Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer
        jsSerializer.MaxJsonLength = Integer.MaxValue


        If Not String.IsNullOrWhiteSpace(Filter) Then
            ' Filter is a JSON array of objects with field, operator and value, for example
            ' [{"field":"T$Nome","operator":"contains","value":"ros"}]. A $ in a field name stands
            ' for the dot of the hashtable key, so T$Nome reads T.Nome.
            Dim listFilters As List(Of Dictionary(Of String, String)) = jsSerializer.Deserialize(Of List(Of Dictionary(Of String, String)))(Filter)

            For i = 0 To listFilters.Count - 1
                Dim filterItem As Dictionary(Of String, String) = listFilters(i)
                Dim field As String = filterItem("field").Replace("$", ".")
                Dim operatore As String = filterItem("operator")
                ' Value and cell are both upper-cased before comparing, so every text operator
                ' ignores case. Operators not listed leave the list unchanged, and successive
                ' filters narrow it further, acting as a logical AND.
                Dim value As String = filterItem("value").ToUpper()

                Select Case operatore
                    Case "contains"
                        listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.Contains(value)).ToList
                    Case "doesnotcontain"
                        listDati = listDati.Where(Function(r) Not r(field).ToString.ToUpper.Contains(value)).ToList
                    Case "endswith"
                        listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.EndsWith(value)).ToList
                    Case "eq"
                        listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.Equals(value)).ToList
                    Case "isempty"
                        ' isempty and isnull behave identically, as do isnotempty and isnotnull:
                        ' each tests whether the cell's text is empty or whitespace.
                        listDati = listDati.Where(Function(r) String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                    Case "isnotempty"
                        listDati = listDati.Where(Function(r) Not String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                    Case "isnotnull"
                        listDati = listDati.Where(Function(r) Not String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                    Case "isnull"
                        listDati = listDati.Where(Function(r) String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                    Case "neq"
                        listDati = listDati.Where(Function(r) Not r(field).ToString.ToUpper.Equals(value)).ToList
                    Case "startswith"
                        listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.StartsWith(value)).ToList

                End Select

            Next

        End If

        ' Counted after filtering but before paging, so total reports every matching row while
        ' data holds one page.
        recCount = listDati.Count

        ' A constant key keeps the loaded order but yields an IOrderedEnumerable, so the code
        ' below works with or without Sort. The first real sort starts again with OrderBy, which
        ' is stable, so rows that tie keep their loaded order.
        listOrdinata = listDati.OrderBy(Function(x) 1)

        If Not String.IsNullOrWhiteSpace(Sort) Then
            ' Sort is a JSON array of objects with field and dir. Entries after the first become
            ' ThenBy keys, and any dir other than asc sorts descending. Values compare as strings
            ' through CStr, so numbers sort lexically: in ascending order 10 comes before 9.
            Dim listSorts As List(Of Dictionary(Of String, String)) = jsSerializer.Deserialize(Of List(Of Dictionary(Of String, String)))(Sort)

            For i = 0 To listSorts.Count - 1
                Dim sortItem As Dictionary(Of String, String) = listSorts(i)
                Dim field As String = sortItem("field").Replace("$", ".")
                If sortItem("dir") = "asc" Then
                    If i = 0 Then
                        listOrdinata = listOrdinata.OrderBy(Function(x) CStr(x(field)))
                    Else
                        listOrdinata = listOrdinata.ThenBy(Function(x) CStr(x(field)))
                    End If
                Else
                    If i = 0 Then
                        listOrdinata = listOrdinata.OrderByDescending(Function(x) CStr(x(field)))
                    Else
                        listOrdinata = listOrdinata.ThenByDescending(Function(x) CStr(x(field)))
                    End If
                End If
            Next
        End If

        listPagina = listOrdinata.ToList

        ' Page is zero-based. Page 2 with PageSize 25 gives min 50 and max 75, so rows 51 to 75
        ' are taken. A PageSize of 0 or less returns every filtered row.
        If PageSize > 0 Then
            Dim min As Integer = PageSize * Page
            Dim max As Integer = PageSize * (Page + 1)
            listPagina = listOrdinata.Skip(min).Take(max - min).ToList()
        End If


        res = jsSerializer.Serialize(listPagina.ToList())

        ' The envelope is concatenated by hand around the serialized page.
        Return "{""total"":" & recCount.ToString() & ", ""data"":" & res & "}"

    End Function

    ''' <summary>
    ''' Restituisce un elenco di dati in Json sulla base della griglia. Restituisce anche informazioni sul totale di record disponibili
    ''' </summary>
    ''' <param name="IdAcl">Id della griglia usata come template</param>
    ''' <param name="Filter">Filtro ser su elenco Campi che vengono tradotti in parametri</param>
    ''' <param name="Params">Elenco campi di filtro gestiti da UX (devono essere automaticamente applicati a prescindere)</param>
    ''' <param name="Sort">Sort richiesti da ExtJs</param>
    ''' <returns>Stringa Json</returns>
    ''' <history>
    ''' 28/10/2014 Creazione 
    ''' </history>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByAclJsonUX", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclJsonUX(ByVal UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Params As String, Sort As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False, Optional lingua As String = "") As String Implements IWcfDatiInLingua.GetDatiByAclJsonUX
        Dim res As String
        Dim listDati As List(Of Hashtable)

        ' Grid-based version of GetDatiByFieldsJsonUX. It also expands saved searches, and it
        ' types its filters and sorts from the ambito's attribute definitions. An unknown session
        ' returns Nothing; otherwise the result has the same total and data shape.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing

        ' IdAcl 0 means the user's default grid for this ambito, found through
        ' wsGriglie.GetDefaultAcl.
        If IdAcl = 0 Then IdAcl = wsGriglie.GetDefaultAcl(user.USER_ID, Ambito, "")

        If Params Is Nothing Then Params = ""

        Dim ListDatiList As New List(Of String())

        'cerca un eventuale paramtro @SEARCH per fare una ricerca           ***************  Scorro tutti parametri variabili
        Dim regexMatcher As MatchCollection = Regex.Matches(Params, "{@SEARCH\:\d*}")

        ' Each {@SEARCH:n} token in Params names a saved search in CRM_LISTERICERCHE. TypeRic 0
        ' loads a key list from the search's XML file and removes the token. TypeRic 1 replaces
        ' the token with the stored Filtro text, so A=1 {@SEARCH:12} becomes A=1 followed by that
        ' filter. A token whose id has no row stays in Params.
        For nrpar As Integer = 0 To regexMatcher.Count - 1
            Dim IdRicerca As String = regexMatcher(nrpar).Value.Replace("{@SEARCH:", "").Replace("}", "")

            'restituisce l'elenco degli id delle righe valide (solo da questo momento si può aggiungere i permessi
            Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT TypeRic, XMLFile, Filtro FROM CRM_LISTERICERCHE WHERE Id = " & IdRicerca, "dtFiltro", "SqlParser.vb", "", "")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Select Case dt.Rows(0)("TypeRic")
                    Case 0
                        'Connection con l'xml Result
                        Dim xmlFile As Object = dt.Rows(0)("XMLFile")
                        Dim dts As New DataSet
                        ' The XML path is GUIRicPath with the stored file name appended. The keys
                        ' come from the first column of the file's first table.
                        dts.ReadXml(GridSettings.GUIRicPath + xmlFile)
                        ListDatiList.Add(dts.Tables(0).AsEnumerable().Select(Function(r) r(0).ToString()).ToArray())

                        'rimuove l'estensione del filtro
                        Params = Params.Replace(regexMatcher(nrpar).Value, "")
                    Case 1
                        Params = Params.Replace(regexMatcher(nrpar).Value, dt.Rows(0)("Filtro").ToString())

                End Select

            End If

        Next


        ' All rows are fetched, with page 0 and size 0, using the rewritten Params. Searching,
        ' filtering and paging then happen in memory.
        listDati = GetDatiByAclHashTable(UserSID, Ambito, IdAcl, Params, 0, 0, Key, useCache, lingua)

        ' Each saved-search key list keeps only the rows whose CRM_CHIAVETAB it contains, so two
        ' searches intersect: lists {1,2,3} and {2,3,4} leave keys 2 and 3.
        If ListDatiList.Count > 0 Then
            For Each dts In ListDatiList
                listDati = listDati.Where(Function(r) dts.Contains(r("CRM_CHIAVETAB").ToString())).ToList
            Next
        End If

        Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer
        jsSerializer.MaxJsonLength = Integer.MaxValue

        ''  recupero DataTable con definiti tutti campi : xtype e type
        Dim dt_AttributiByAmbito As DataTable = wsAttributi.getAttributiByAmbito(Ambito, "1,4", False)

        ' Attribute definitions decide how each filter is applied. fieldName is matched as the
        ' upper-cased field in square brackets. A CHECKBOX control gets boolean handling, TIPO
        ' DATETIME or DATE gets prefix matching, and anything else gets the text operators of
        ' GetDatiByFieldsJsonUX. A filter whose field has no attribute row is ignored.
        If Not String.IsNullOrWhiteSpace(Filter) Then
            Dim listFilters As List(Of Dictionary(Of String, String)) = jsSerializer.Deserialize(Of List(Of Dictionary(Of String, String)))(Filter)

            For i = 0 To listFilters.Count - 1
                Dim filterItem As Dictionary(Of String, String) = listFilters(i)
                Dim field As String = filterItem("field").Replace("$", ".")
                Dim operatore As String = filterItem("operator")
                Dim value As Object = Nothing

                ' value stays Nothing when the filter carries no value; the empty and null
                ' operators don't read it.
                If filterItem.ContainsKey("value") Then value = filterItem("value").ToUpper()

                Dim da As DataRow = dt_AttributiByAmbito.AsEnumerable().FirstOrDefault(Function(a As DataRow) a("fieldName").ToString().ToUpper() = "[" & field.ToUpper & "]")
                If Not da Is Nothing Then
                    ' A checkbox cell counts as checked when its text contains TRUE or 1. For eq,
                    ' contains, startswith and endswith, a value of true keeps checked rows and
                    ' any other value keeps unchecked ones. For neq and doesnotcontain, a value of
                    ' false keeps checked rows and anything else keeps unchecked ones.
                    If da("CONTROLLO").ToString().ToUpper() = "CHECKBOX" Then
                        Select Case operatore
                            Case "contains", "startswith", "endswith", "eq"
                                If value.ToString.ToLower = "true" Then
                                    listDati = listDati.Where(Function(r)
                                                                  Return r(field).ToString.ToUpper.Contains("TRUE") OrElse r(field).ToString.ToUpper.Contains("1")
                                                              End Function).ToList
                                Else
                                    listDati = listDati.Where(Function(r)
                                                                  Return Not (r(field).ToString.ToUpper.Contains("TRUE") OrElse r(field).ToString.ToUpper.Contains("1"))
                                                              End Function).ToList

                                End If

                            Case "doesnotcontain", "neq"

                                If value.ToString.ToLower = "false" Then
                                    listDati = listDati.Where(Function(r)
                                                                  Return r(field).ToString.ToUpper.Contains("TRUE") OrElse r(field).ToString.ToUpper.Contains("1")
                                                              End Function).ToList
                                Else
                                    listDati = listDati.Where(Function(r)
                                                                  Return Not (r(field).ToString.ToUpper.Contains("TRUE") OrElse r(field).ToString.ToUpper.Contains("1"))
                                                              End Function).ToList

                                End If

                            Case "isempty"
                                listDati = listDati.Where(Function(r) String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                            Case "isnotempty"
                                listDati = listDati.Where(Function(r) Not String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                            Case "isnotnull"
                                listDati = listDati.Where(Function(r) Not String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                            Case "isnull"
                                listDati = listDati.Where(Function(r) String.IsNullOrWhiteSpace(r(field).ToString())).ToList

                        End Select
                    ElseIf da("TIPO").ToString().ToUpper() = "DATETIME" OrElse da("TIPO").ToString().ToUpper() = "DATE" Then
                        ' DateTime cells are formatted as yyyy-MM-dd and other cells are used as
                        ' text; each is then tested for starting with the filter value. neq
                        ' negates that test, and every other operator is treated as starts-with,
                        ' so a year-month value matches every day of that month.
                        Select Case operatore
                            Case "neq"
                                listDati = listDati.Where(Function(r)
                                                              If (r(field).GetType() = GetType(DateTime)) Then
                                                                  Return Not (CDate(r(field)).ToString("yyyy-MM-dd").StartsWith(value))
                                                              Else
                                                                  Return Not (r(field).ToString().StartsWith(value))
                                                              End If
                                                          End Function).ToList

                            Case Else
                                listDati = listDati.Where(Function(r)
                                                              If (r(field).GetType() = GetType(DateTime)) Then
                                                                  Return (CDate(r(field)).ToString("yyyy-MM-dd").StartsWith(value))
                                                              Else
                                                                  Return (r(field).ToString().StartsWith(value))
                                                              End If
                                                          End Function).ToList

                        End Select

                    Else
                        Select Case operatore
                            Case "contains"
                                listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.Contains(value)).ToList
                            Case "doesnotcontain"
                                listDati = listDati.Where(Function(r) Not r(field).ToString.ToUpper.Contains(value)).ToList
                            Case "endswith"
                                listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.EndsWith(value)).ToList
                            Case "eq"
                                listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.Equals(value)).ToList
                            Case "isempty"
                                listDati = listDati.Where(Function(r) String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                            Case "isnotempty"
                                listDati = listDati.Where(Function(r) Not String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                            Case "isnotnull"
                                listDati = listDati.Where(Function(r) Not String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                            Case "isnull"
                                listDati = listDati.Where(Function(r) String.IsNullOrWhiteSpace(r(field).ToString())).ToList
                            Case "neq"
                                listDati = listDati.Where(Function(r) Not r(field).ToString.ToUpper.Equals(value)).ToList
                            Case "startswith"
                                listDati = listDati.Where(Function(r) r(field).ToString.ToUpper.StartsWith(value)).ToList

                        End Select
                    End If
                End If

            Next

        End If

        ' Counted after all filters and before paging, as in GetDatiByFieldsJsonUX.
        Dim recCount As Integer = listDati.Count

        Dim listOrdinata As IOrderedEnumerable(Of Hashtable) = listDati.OrderBy(Function(x) 1)

        If Not String.IsNullOrWhiteSpace(Sort) Then
            Dim listSorts As List(Of Dictionary(Of String, String)) = jsSerializer.Deserialize(Of List(Of Dictionary(Of String, String)))(Sort)

            For i = 0 To listSorts.Count - 1
                Dim sortItem As Dictionary(Of String, String) = listSorts(i)
                Dim field As String = sortItem("field").Replace("$", ".")
                ' The sort field's attribute row decides the key. Fields without one still sort,
                ' as text through CStr.
                Dim da As DataRow = dt_AttributiByAmbito.AsEnumerable().FirstOrDefault(Function(a As DataRow) a("fieldName").ToString().ToUpper() = "[" & field.ToUpper & "]")
                Dim MyCultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")

                If sortItem("dir") = "asc" Then
                    ' TIPO is compared here without upper-casing, unlike in the filter above, so
                    ' only the exact values DATETIME or DATE get date ordering.
                    If da IsNot Nothing AndAlso (da("TIPO") = "DATETIME" OrElse da("TIPO") = "DATE") Then
                        If i = 0 Then
                            listOrdinata = listOrdinata.OrderBy(
                            Function(r)
                                Dim chkdate As DateTime
                                ' The cell's text is parsed with the listed year-first and
                                ' day-first formats under en-US. Text that fits none leaves
                                ' chkdate at DateTime.MinValue, so it sorts before every real
                                ' date. The key is rewritten as yyyy-MM-dd HH:mm:ss, which makes
                                ' string order chronological, so day/month/year text no longer
                                ' sorts by its day first.
                                DateTime.TryParseExact(CType(r(field), String), {"yyyy-MM-dd HH:mm:ss.fff",
                                                   "yyyy-MM-dd HH:mm:ss",
                                                   "yyyy-MM-dd HH:mm",
                                                   "yyyy-MM-dd",
                                                   "dd/MM/yyyy HH:mm:ss.fff",
                                                   "dd/MM/yyyy HH:mm:ss",
                                                   "dd/MM/yyyy HH:mm",
                                                   "dd/MM/yyyy"}, MyCultureInfo, System.Globalization.DateTimeStyles.None, chkdate)
                                Return chkdate.ToString("yyyy-MM-dd HH:mm:ss")
                            End Function)
                        Else
                            listOrdinata = listOrdinata.ThenBy(
                            Function(r)
                                Dim chkdate As DateTime
                                DateTime.TryParseExact(CType(r(field), String), {"yyyy-MM-dd HH:mm:ss.fff",
                                                   "yyyy-MM-dd HH:mm:ss",
                                                   "yyyy-MM-dd HH:mm",
                                                   "yyyy-MM-dd",
                                                   "dd/MM/yyyy HH:mm:ss.fff",
                                                   "dd/MM/yyyy HH:mm:ss",
                                                   "dd/MM/yyyy HH:mm",
                                                   "dd/MM/yyyy"}, MyCultureInfo, System.Globalization.DateTimeStyles.None, chkdate)
                                Return chkdate.ToString("yyyy-MM-dd HH:mm:ss")
                            End Function)
                        End If
                    Else
                        If i = 0 Then
                            listOrdinata = listOrdinata.OrderBy(Function(x) CStr(x(field)))
                        Else
                            listOrdinata = listOrdinata.ThenBy(Function(x) CStr(x(field)))
                        End If
                    End If
                Else
                    If da IsNot Nothing AndAlso (da("TIPO") = "DATETIME" OrElse da("TIPO") = "DATE") Then
                        If i = 0 Then
                            ' Same parsing as the ascending branch; here unparseable values sort
                            ' last, since MinValue is the smallest key.
                            listOrdinata = listOrdinata.OrderByDescending(
                            Function(r)
                                Dim chkdate As DateTime
                                DateTime.TryParseExact(CType(r(field), String), {"yyyy-MM-dd HH:mm:ss.fff",
                                                   "yyyy-MM-dd HH:mm:ss",
                                                   "yyyy-MM-dd HH:mm",
                                                   "yyyy-MM-dd",
                                                   "dd/MM/yyyy HH:mm:ss.fff",
                                                   "dd/MM/yyyy HH:mm:ss",
                                                   "dd/MM/yyyy HH:mm",
                                                   "dd/MM/yyyy"}, MyCultureInfo, System.Globalization.DateTimeStyles.None, chkdate)
                                Return chkdate.ToString("yyyy-MM-dd HH:mm:ss")
                            End Function)
                        Else
                            listOrdinata = listOrdinata.ThenByDescending(
                            Function(r)
                                Dim chkdate As DateTime
                                DateTime.TryParseExact(CType(r(field), String), {"yyyy-MM-dd HH:mm:ss.fff",
                                                   "yyyy-MM-dd HH:mm:ss",
                                                   "yyyy-MM-dd HH:mm",
                                                   "yyyy-MM-dd",
                                                   "dd/MM/yyyy HH:mm:ss.fff",
                                                   "dd/MM/yyyy HH:mm:ss",
                                                   "dd/MM/yyyy HH:mm",
                                                   "dd/MM/yyyy"}, MyCultureInfo, System.Globalization.DateTimeStyles.None, chkdate)
                                Return chkdate.ToString("yyyy-MM-dd HH:mm:ss")
                            End Function)
                        End If
                    Else
                        If i = 0 Then
                            listOrdinata = listOrdinata.OrderByDescending(Function(x) CStr(x(field)))
                        Else
                            listOrdinata = listOrdinata.ThenByDescending(Function(x) CStr(x(field)))
                        End If
                    End If

                End If
            Next
        End If

        Dim listPagina As List(Of Hashtable) = listOrdinata.ToList

        ' Same zero-based paging as GetDatiByFieldsJsonUX; a PageSize of 0 or less returns all
        ' filtered rows.
        If PageSize > 0 Then
            Dim min As Integer = PageSize * Page
            Dim max As Integer = PageSize * (Page + 1)
            listPagina = listOrdinata.Skip(min).Take(max - min).ToList()
        End If


        res = jsSerializer.Serialize(listPagina.ToList())

        Return "{""total"":" & recCount.ToString() & ", ""data"":" & res & "}"

    End Function


#Region "FULLTEXT"
    ''' <summary>
    ''' Restituisce un elenco di dati in dataSet sulla base della griglia
    ''' </summary>
    ''' <param name="IdAcl">Id della griglia usata come template</param>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByAclFullTextDataset", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclFullTextDataset(ByVal UserSID As String, Ambito As String, IdAcl As Integer, SearchString As String, Page As Integer, PageSize As Integer, Optional useCache As Boolean = False, Optional lingua As String = "") As DataSet Implements IWcfDatiInLingua.GetDatiByAclFullTextDataset
        ' The grid's columns are passed to GetDatiByFieldsFullTextDataset, which performs the
        ' session check.
        Dim fields() As String = wcfUtility.GetColonneByAcl(IdAcl)
        Dim dati As DataSet = GetDatiByFieldsFullTextDataset(UserSID, Ambito, fields.ToList, SearchString, Page, PageSize, useCache, lingua)
        Return dati
    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsFullTextDataset", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsFullTextDataset(ByVal UserSID As String, Ambito As String, Fields As List(Of String), SearchString As String, Page As Integer, PageSize As Integer, Optional useCache As Boolean = False, Optional lingua As String = "") As DataSet Implements IWcfDatiInLingua.GetDatiByFieldsFullTextDataset
        Dim FieldsListString As String = ""

        Dim cacheKey As String = UserSID + Ambito + Fields.ToString + SearchString + Page.ToString + PageSize.ToString + "GetDatiByAclFullTextJson"

        ' Builds the column list for a full-text search and returns the wcfUtility.GetDatiFullText
        ' result in a new DataSet. It returns Nothing for an unknown session or when that call
        ' returns Nothing.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)

        If user Is Nothing Then Return Nothing
        Dim Dominio As String = user.USER_DOMINIO
        Dim dtAttributiByAmbito As DataTable = wsAttributi.getAttributiByAmbito(Ambito, "1,4", False)
        Dim linguaSeparator As String
        ' Without lingua, each field is selected as field AS [field], for example T.Nome AS
        ' [T.Nome], followed by a comma that TrimEnd removes afterwards.
        If lingua = "" Then
            For Each s As String In Fields
                'ho racchiuso tra parentesi quadre per il caso lanciasse una query parametrizzata
                FieldsListString = FieldsListString + s + " AS [" + s + "],"
            Next
        Else
            ' With lingua, fields whose attribute has INLINGUA = 1 get the language suffix from
            ' wcfUtility.getLingua appended to the column, but keep the base name as alias. With a
            ' suffix X, T.Descr becomes T.DescrX AS [T.Descr], so callers see the same column
            ' names in every language.
            linguaSeparator = wcfUtility.getLingua(Dominio, lingua)
            For Each s As String In Fields
                Dim attr = From info As DataRow In dtAttributiByAmbito Where info.Field(Of String)("fieldName").ToLower() = "[" & s.ToLower() & "]"
                           Select New With {.InLingua = info.Field(Of Int32)("INLINGUA")}

                If attr(0) IsNot Nothing Then
                    If attr(0).InLingua = 1 Then
                        FieldsListString = FieldsListString + s + linguaSeparator + " AS [" + s + "],"
                    Else
                        FieldsListString = FieldsListString + s + " AS [" + s + "],"
                    End If
                Else
                    FieldsListString = FieldsListString + s + " AS [" + s + "],"
                End If

            Next
        End If

        ' Drops the trailing comma; an empty Fields list leaves an empty string.
        FieldsListString = FieldsListString.TrimEnd(",")


        Dim dtBack As DataTable = wcfUtility.GetDatiFullText(UserSID, Ambito, FieldsListString, SearchString, Page, PageSize)

        If dtBack Is Nothing Then Return Nothing

        Dim dsBack As New DataSet
        dsBack.Tables.Add(dtBack.Copy())


        Return dsBack
    End Function
#End Region


    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByAclFullTextJson", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclFullTextJson(ByVal UserSID As String, Ambito As String, IdAcl As Integer, SearchString As String, Page As Integer, PageSize As Integer, Optional useCache As Boolean = False, Optional lingua As String = "") As String Implements IWcfDatiInLingua.GetDatiByAclFullTextJson
        Dim ResultJson As String
        Dim cacheKey As String = UserSID + Ambito + IdAcl.ToString + SearchString + Page.ToString + PageSize.ToString + "GetDatiByAclFullTextJson"
        ' The grid's columns are passed to GetDatiByFieldsFullTextJson, which does the rest.
        Dim Fields() As String = wcfUtility.GetColonneByAcl(IdAcl)

        ResultJson = GetDatiByFieldsFullTextJson(UserSID, Ambito, Fields.ToList, SearchString, Page, PageSize, useCache, lingua)
        Return ResultJson
    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiByFieldsFullTextJson", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsFullTextJson(ByVal UserSID As String, Ambito As String, Fields As List(Of String), SearchString As String, Page As Integer, PageSize As Integer, Optional useCache As Boolean = False, Optional lingua As String = "") As String Implements IWcfDatiInLingua.GetDatiByFieldsFullTextJson
        Dim ResultJson As String
        Dim FieldsListString As String = ""
        Dim cacheKey As String = UserSID + Ambito + Fields.ToString + SearchString + Page.ToString + PageSize.ToString + "GetDatiByAclFullTextJson"

        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)

        If user Is Nothing Then Return Nothing
        Dim Dominio As String = user.USER_DOMINIO
        ' The ?. operator yields Nothing when the DataSet method returns Nothing. An unknown
        ' session or a Nothing full-text table therefore returns Nothing instead of throwing on
        ' Tables(0).
        Dim dtBack As DataTable = GetDatiByFieldsFullTextDataset(UserSID, Ambito, Fields, SearchString, Page, PageSize, useCache, lingua)?.Tables(0)

        If dtBack IsNot Nothing Then
            Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer
            jsSerializer.MaxJsonLength = Integer.MaxValue
            Dim listBack As List(Of Hashtable) = wcfUtility.ConvertDataTableToHashTable(dtBack, True)
            ResultJson = jsSerializer.Serialize(listBack)
            Return ResultJson
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' [07/09/2021] Creazione (Recupero dati amtriciale)
    ''' </summary>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiMatriciale", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiMatriciale(ByVal UserSID As String, Id As String, Key As String) As String Implements IWcfDatiInLingua.GetDatiMatriciale


        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return False

        ' Reads the matrix rows for Id and Key through wcfUtility.GetDatiMatriciale and serializes
        ' them as a JSON array. A Nothing table returns Nothing.
        Dim dtBack As DataTable = wcfUtility.GetDatiMatriciale(Id, Key, UserSID, True, False)

        If dtBack IsNot Nothing Then
            Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer
            jsSerializer.MaxJsonLength = Integer.MaxValue

            Dim listBack As List(Of Hashtable) = wcfUtility.ConvertDataTableToHashTable(dtBack, True)
            Dim ResultJson As String = jsSerializer.Serialize(listBack)
            Return ResultJson
        Else
            Return Nothing
        End If

    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/SaveData", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function SaveData(ByVal UserSID As String, ByVal Ambito As String, ByVal Modulo As String, ByVal Chiave As String, ByVal DataToSave As List(Of List(Of String)), SessionID As String, Optional lingua As String = "") As String Implements IWcfDatiInLingua.SaveData
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)

        If user Is Nothing Then Return Nothing

        ' Returns Nothing for an unknown session. Otherwise each inner list of DataToSave becomes
        ' one String array, and the jagged array is passed to wsSchede.saveDataField with the
        ' caller's SessionID. Its return value is passed back unchanged.
        Return wsSchede.saveDataField(Ambito, Modulo, Chiave, DataToSave.Select(Function(x) x.ToArray()).ToArray(),
                                      UserSID, SessionID, True)
    End Function


    'pubblica metodo per salvataggio dati
    ''' <summary>
    ''' Salvataggio dati tabella matriciale
    ''' </summary>
    ''' <param name="CodMatriciale">Array di array contenente TABELLA,BLANK_FIELD, BLANK_FIELD, DATO PER SEO, DATO PER SEO,BLANK_FIELD, NOME POSTALCODE DEL DATO PER SEO, DATO PER SEO</param>
    ''' <returns>codice del record inserito</returns>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/saveDataMatr", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function saveDataMatr(ByVal UserSID As String, ByVal CodMatriciale As String, ByVal Chiave As String, ByVal DatiDaSalvare As String) As String Implements IWcfDatiInLingua.saveDataMatr
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)

        If user Is Nothing Then Return Nothing

        ' Only the session is checked here; DatiDaSalvare is handed unchanged to
        ' wsSchede.saveDataMatr, whose result is returned.
        Dim output As String = wsSchede.saveDataMatr(UserSID, CodMatriciale, Chiave, DatiDaSalvare)
        user = Nothing
        Return output

    End Function

    ''' <summary>
    ''' Restituisce i dati di una ricerca richiamata tramite id della griglia ricerca e id ambito
    ''' </summary>
    ''' <param name="UserSID">Id univoco della sessione dell'utente</param>
    ''' <param name="IdRicerca">Id della ricerca da richiamare</param>
    ''' <returns>Dati in formato Json</returns>
    ''' <history>
    '''                     [29/11/2011]	Creata
    ''' </history>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDatiRicercaJson", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiRicercaJson(ByVal UserSID As String, Ambito As String, IdRicerca As Integer) As String Implements IWcfDatiInLingua.GetDatiRicercaJson
        Dim DatiRicerca As String
        ' Describes the fields of a saved search as JSON: one object per field with Id, testo,
        ' chiave, tipo, operatore, currency and decimali. An unknown session returns Nothing. Any
        ' failure, such as a search id that doesn't exist for this ambito, returns an empty
        ' string.
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)

        If user Is Nothing Then
            DatiRicerca = Nothing
        Else

            Dim dtBack As New DataTable()

            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData
            Dim CurrentIdUtente As Integer = user.USER_ID
            Try
                ' The search must belong to the ambito through VisuaTab. IdRicerca is an Integer,
                ' so it is spliced in directly.
                Dim sql As String = "SELECT StringaParam FROM CRM_LISTERICERCHE WHERE Id=" & IdRicerca.ToString() & " AND VisuaTab='" & EscapeSql(Ambito) & "'"
                Dim StringaRicerca As String = MyUtil.QueryScalar(CommandType.Text, sql, "GetDatiRicercaJson - WcfDataManager.svc.vb r234", "", "").ToString()


                Dim IdCampoRic, sql1, Testo, TestoChiave, TipoRic, Operatore, currencyMark, decimali As String
                Dim DsDati As DataSet
                Dim dtResult As New DataTable
                dtResult.Columns.Add("Id", GetType(Integer))
                dtResult.Columns.Add("testo", GetType(String))
                dtResult.Columns.Add("chiave", GetType(String))
                dtResult.Columns.Add("tipo", GetType(String))
                dtResult.Columns.Add("operatore", GetType(String))
                dtResult.Columns.Add("currency", GetType(String))
                dtResult.Columns.Add("decimali", GetType(String))

                ' StringaParam holds entries separated by a literal backslash (VB strings have no
                ' escape sequences). Each entry starts with the attribute id and the operator,
                ' separated by a pipe, so 15|eq\22|contains yields two rows.
                For ii As Integer = 0 To StringaRicerca.Split("\").Count - 1
                    IdCampoRic = StringaRicerca.Split("\")(ii).Split("|")(0)
                    Operatore = StringaRicerca.Split("\")(ii).Split("|")(1)
                    sql1 = "SELECT * FROM CRM_ATTRIBUTI WHERE id=" & IdCampoRic
                    DsDati = MyUtil.getDataSet(CommandType.Text, sql1, "Testo", "WcfDataManager.svc.vb", "", CurrentIdUtente.ToString())
                    currencyMark = DsDati.Tables(0).Rows(0)("CURRENCYMARK")
                    decimali = DsDati.Tables(0).Rows(0)("DECIMALI")
                    Testo = DsDati.Tables(0).Rows(0)("Descrizione")
                    ' The key is V plus Tabella.Codice for attributes with IDPADRE -1, and Vm plus
                    ' Tabella.Codice otherwise; for example table CLI, code NOME and parent -1
                    ' give VCLI.NOME.
                    If DsDati.Tables(0).Rows(0)("IDPADRE") = -1 Then
                        TestoChiave = "V" + DsDati.Tables(0).Rows(0)("Tabella") + "." + DsDati.Tables(0).Rows(0)("Codice")
                    Else
                        TestoChiave = "Vm" + DsDati.Tables(0).Rows(0)("Tabella") + "." + DsDati.Tables(0).Rows(0)("Codice")
                    End If
                    ' tipo is derived from the operator by wcfUtility.convertOperatoreRicerca; the
                    ' raw operator is also kept in its own column.
                    TipoRic = wcfUtility.convertOperatoreRicerca(Operatore)
                    dtResult.Rows.Add(IdCampoRic, Testo, TestoChiave, TipoRic, Operatore, currencyMark, decimali)
                Next

                Dim dictionary As List(Of Hashtable) = wcfUtility.ConvertDataTableToHashTable(dtResult, True)
                Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer
                jsSerializer.MaxJsonLength = Integer.MaxValue
                Dim json As String = jsSerializer.Serialize(dictionary)
                Return json
            Catch ex As Exception
                Return ""
            End Try

        End If

    End Function


#End Region

#Region "Pdf and Report"

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDocument", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetReport(UserSid As String, Ambito As String, IdReport As Integer, IdDocumento As String, fileType As Wcf_WsClasses.FileType, responseType As Wcf_WsClasses.ResponseType, Optional opzioni As DataMail = Nothing) As Wcf_WsClasses.Report Implements IWcfDatiInLingua.GetReport
        ' Loads report IdReport for document IdDocumento in fileType through a new WcfUtility. RPT
        ' returns it directly. Mail needs opzioni, sends the report with sendMailReport and
        ' returns it only on success. An unknown session, a missing report, a missing or failed
        ' mail, and any other responseType all return Nothing.
        Dim report As Report = New Report()
        Dim fileService As WcfUtility = New WcfUtility()
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSid)
        Dim result As Boolean

        If user Is Nothing Then
            Return Nothing
        End If

        report = fileService.getFileDoc(UserSid, IdReport, IdDocumento, fileType)

        If IsNothing(report) Then
            Return Nothing
        End If

        Select Case responseType
            Case Wcf_WsClasses.ResponseType.RPT
                Return report
            Case Wcf_WsClasses.ResponseType.Mail
                If Not IsNothing(opzioni) Then
                    'invio questo report via mail
                    result = fileService.sendMailReport(UserSid, opzioni, report)
                    If result = False Then
                        'invio fallito
                        Return Nothing
                    Else
                        Return report
                    End If
                Else
                    Return Nothing
                End If

        End Select

        Return Nothing
    End Function


#End Region

#Region "Controllo modifiche"
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/VerificaModifiche", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function VerificaModifiche(ByVal tabella As String, ByVal data As Date) As Boolean Implements IWcfDatiInLingua.VerificaModifiche
        ' Answers whether any row of tabella changed after data. It performs no session check.
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        ' tabella is placed in the SQL as a table name, so only word characters and dots are
        ' accepted. CRM_X or dbo.CRM_X pass; a name with spaces or quotes returns False.
        If tabella Is Nothing OrElse Not Regex.IsMatch(tabella, "^[\w\.]+$") Then Return False

        ' Each row's change time is the matching CRM_UPDATE_DATA_FIELD date when one exists,
        ' otherwise the row's own DATAMODIFICA. The left join may repeat a row, which doesn't
        ' matter since the count is only compared with zero.
        Dim Sql = "SELECT COUNT(*) FROM {0} left join CRM_UPDATE_DATA_FIELD UPD ON ({0}.CRM_CHIAVETAB=UPD.CHIAVECRM AND UPD.TABELLA='{0}') WHERE COALESCE(UPD.DATAMODIFICA, {0}.DATAMODIFICA) > '{1}'"
        ' Date parts are written without zero padding, so a time of 9:05:00 appears as 9:5:0 in
        ' the literal.
        Sql = String.Format(Sql, tabella, data.Year.ToString & "-" & data.Month.ToString & "-" & data.Day.ToString & " " & data.Hour.ToString & ":" & data.Minute.ToString & ":" & data.Second.ToString)

        Dim TotalReg As Integer = Convert.ToInt32(MyUtil.QueryScalar(CommandType.Text, Sql, "VerificaModifiche - WcfDataManager.svc.vb r684", "", ""))

        If TotalReg > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
#End Region


    '----------------------------------------------------
    'Evo 29057
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetDropDownValues", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDropDownValues(ByVal UserSID As String, Ambito As String, tabella As String, campo As String, Optional lingua As String = "") As String Implements IWcfDatiInLingua.GetDropDownValues

        ' Returns the options of a drop-down field as a JSON array, for example
        ' [{"TESTO":"Rosso","VALORE":"R"}], with FILTER added when the source provides it. It
        ' returns Nothing for an unknown session, for a field that isn't a DROPDOWNLIST, or for a
        ' failed lookup.
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        Dim httpContextBase As HttpContext = wcfUtility.CreateHttpContext(UserSID)
        Dim dtBack As DataTable = wsAttributi.getAttributiByAmbito(Ambito, "1,4", False)
        Dim dtDecode As DataTable
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then
            Return Nothing
        End If
        wcfUtility.RiempiSessione(user, httpContextBase.Session)

        Dim linguaSeparator = wcfUtility.getLingua(user.USER_DOMINIO, lingua)
        ' The attribute is found by the end of its fieldName, ignoring case: tabella CLI and campo
        ' Stato match a fieldName ending in cli.stato]. Only the first match is used.
        Dim attr = From info As DataRow In dtBack Where info.Field(Of String)("fieldName").ToLower().EndsWith(tabella.ToLower() & "." & campo.ToLower() & "]")
                   Select New With {.InLingua = info.Field(Of Int32)("INLINGUA"),
                                    .CONTROLLO = info.Field(Of String)("CONTROLLO"),
                                    .AUTOGENERATEDRPITEM = info.Field(Of Int32)("AUTOGENERATEDRPITEM"),
                                    .ID = info.Field(Of Decimal)("ID"),
                                    .CODICE = info.Field(Of String)("CODICE"),
                                    .TABELLA = info.Field(Of String)("TABELLA")}
        If attr(0) IsNot Nothing Then


            If attr(0).CONTROLLO.ToUpper = "DROPDOWNLIST" Then


                ' Errors from GetDataDrp are swallowed; dtDecode then stays Nothing and the method
                ' returns Nothing below.
                Try
                    dtDecode = wcfUtility.GetDataDrp(attr(0).CODICE, attr(0).TABELLA, attr(0).ID, attr(0).AUTOGENERATEDRPITEM, attr(0).InLingua, linguaSeparator, Ambito, httpContextBase.Session)
                Catch ex As Exception
                    ' Continua
                End Try
            End If
        End If
        If dtDecode Is Nothing Then
            Return Nothing
        End If

        ' The description column is the first one whose name starts with TESTO and isn't VALORE.
        Dim descCol As String = dtDecode.Columns.Cast(Of DataColumn).Where(Function(c) Not c.ColumnName.ToUpper = "VALORE" AndAlso c.ColumnName.ToUpper.StartsWith("TESTO")).Select(Function(c) c.ColumnName).FirstOrDefault()
        Dim listDati As New List(Of String)
        For Each r As DataRow In dtDecode.Rows
            Dim newrow As String = ""
            ' Backslashes are escaped before quotes; the reverse order would double the backslash
            ' just added in front of a quote. Tabs and line breaks become spaces. For example a"b\
            ' turns into a\"b\\.
            newrow += "{""TESTO"":""" & r(descCol).ToString.Replace("\", "\\").Replace("""", "\""").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ") & """," &
                        """VALORE"":""" & CType(r("VALORE").ToString.ToString, String).Replace("\", "\\").Replace("""", "\""").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ") & """"

            ' FILTER is written only when the decode table has a column of that name, so rows
            ' either all carry it or none do.
            If dtDecode.Columns.Cast(Of DataColumn).Any(Function(c) c.ColumnName.ToUpper = "FILTER") Then
                newrow += ",""FILTER"":""" & CType(r("FILTER").ToString.ToString, String).Replace("\", "\\").Replace("""", "\""").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ") & """"
            End If

            newrow += "}"

            listDati.Add(newrow)
        Next

        dtDecode.Dispose()

        user = Nothing
        dtBack.Dispose()
        httpContextBase = Nothing

        Return "[" & String.Join(",", listDati) & "]"
    End Function
    '----------------------------------------------------

    ''' <summary>
    ''' Restituisce un dataset con i record trovati dal select
    ''' </summary>
    ''' <param name="fieldSelect">Array del campi da selezionare</param>
    ''' <param name="ambito">Tabella su cui eseguire la query</param>
    ''' <param name="filtro">Filtro da applicare (senza Where)</param>
    ''' <returns>Dataset con i record</returns>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetAmbitoMistoDataset", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAmbitoMistoDataset(ByVal UserSID As String, fieldSelect As String(), ambito As String, filtro As String, Optional lingua As String = "", Optional key As String = "", Optional filterKeys As String()() = Nothing) As DataSet Implements IWcfDatiInLingua.GetAmbitoMistoDataset
        ' Runs wcfUtility.GetAmbitoMisto with a session filled for the user and returns a copy of
        ' its table in a new DataSet. An unknown session returns Nothing.
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing

        Dim httpContextBase As HttpContext = wcfUtility.CreateHttpContext(UserSID)
        Dim session = httpContextBase.Session

        wcfUtility.RiempiSessione(user, session)

        Dim dt As DataTable = wcfUtility.GetAmbitoMisto(UserSID, fieldSelect, ambito, filtro, filterKeys, lingua, session, False, key)

        Dim ds As New DataSet
        ds.Tables.Add(dt.Copy())

        user = Nothing
        dt.Dispose()
        session = Nothing

        Return ds
    End Function

    ''' <summary>
    ''' Restituisce un json con i record trovati dal select
    ''' </summary>
    ''' <param name="fieldSelect">Array del campi da selezionare</param>
    ''' <param name="ambito">Tabella su cui eseguire la query</param>
    ''' <param name="filtro">Filtro da applicare (senza Where)</param>
    ''' <param name="key">ID scheda</param>
    ''' <returns>Json con i record</returns>
    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetAmbitoMistoJson", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAmbitoMistoJson(ByVal UserSID As String, fieldSelect As String(), ambito As String, filtro As String, Optional lingua As String = "", Optional key As String = "", Optional filterKeys As String()() = Nothing) As String Implements IWcfDatiInLingua.GetAmbitoMistoJson
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing

        Dim httpContextBase As HttpContext = wcfUtility.CreateHttpContext(UserSID)
        Dim session = httpContextBase.Session

        wcfUtility.RiempiSessione(user, session)

        ' Same as GetAmbitoMistoDataset, except that the eighth argument to GetAmbitoMisto is True
        ' and the table is serialized as a JSON array.
        Dim dt As DataTable = wcfUtility.GetAmbitoMisto(UserSID, fieldSelect, ambito, filtro, filterKeys, lingua, session, True, key)

        Dim dictionary As List(Of Hashtable) = wcfUtility.ConvertDataTableToHashTable(dt, True)
        Dim jsSerializer As JavaScriptSerializer = New JavaScriptSerializer
        jsSerializer.MaxJsonLength = Integer.MaxValue
        Dim json As String = jsSerializer.Serialize(dictionary)

        user = Nothing
        session = Nothing

        Return json
    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetCryptedString", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Function GetCryptedString(ByVal UserSID As String, ByVal str As String) As String Implements IWcfDatiInLingua.GetCryptedString
        ' Returns str as processed by MyUtil.EncryptPassword; there is no session check.
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData
        'Solo senza valore cifrato
        str = MyUtil.EncryptPassword(str, "WcfDatiInLingua.svc r1169", "")
        Return str
    End Function

    <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/GetNewCounter", BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Function GetNewCounter(ByVal UserSID As String, ByVal Ambito As String) As String Implements IWcfDatiInLingua.GetNewCounter
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData


        ' Verifica dei permessi
        Dim user As Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If user Is Nothing Then Return Nothing

        ' The new code depends only on Ambito; the session is checked first, and an unknown one
        ' returns Nothing.
        Return wsSchede.GetNewCodice(Ambito)
    End Function


End Class
