#Region "Imports"
Imports System.ServiceModel.Activation
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Collections.Generic
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports System.Web.Services.Protocols
Imports General

#End Region

''' <summary>
''' ServiceBehavior creates one instance per session, and ConcurrencyMode.Multiple lets calls from
''' the same session run at the same time on that instance, so they share its fields, including
''' MyUtil, whose ConnectionString and DataBase several methods set again before querying.
''' AspNetCompatibility Required means the host must run with ASP.NET compatibility enabled, or the
''' service cannot be activated. Every operation is a JSON POST with a Wrapped body: the request is
''' one object with the parameter names as properties, and the reply is wrapped in an object named
''' after the method.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WcfDataManager
    Implements IWcfDataManager

#Region "Dichiarazioni"
    ''' <summary>
    ''' Returned unchanged by getVersion; nothing else reads or changes it.
    ''' </summary>
    Private _version As String = "1.0.C"

    Dim wsGriglie As New Wcf_WsClasses.Griglie
    Dim wsLogin As New Wcf_WsClasses.Login
    Dim wsDomini As New Wcf_WsClasses.Domini
    ''' <summary>
    ''' Used by SaveData to write name/value pairs and by saveDataMatr to refresh the update date
    ''' after each matrix attribute is written.
    ''' </summary>
    Dim wsSchede As New Wcf_WsClasses.Schede
    Dim wsUsersGroups As New Wcf_WsClasses.UserAndGroup
    ''' <summary>
    ''' Used only by saveDataMatr to load the attribute row (TABELLA, CODICE) that owns the matrix
    ''' values.
    ''' </summary>
    Dim wsAttributi As New Wcf_WsClasses.Attributi
    ''' <summary>
    ''' Every public operation except VerificaModifiche starts by looking up the user from UserSID
    ''' here. When no user is found, the operation returns before touching the database.
    ''' </summary>
    Dim wcfLogin As New WcfLogin

    ''' <summary>
    ''' Supplies DataConn and dbTypeData, which configure MyUtil both when it is created and again
    ''' inside several methods.
    ''' </summary>
    Private GridSettings As New ParamGriglie
    ''' <summary>
    ''' Field initializers run in declaration order, so GridSettings already exists when this line
    ''' reads its connection string and database type; moving this field above GridSettings would
    ''' break construction.
    ''' </summary>
    Private MyUtil As New General.General(GridSettings.DataConn, CType(GridSettings.dbTypeData, General.General.DataBaseType))
    ''' <summary>
    ''' Shared helper that rewrites field lists, runs the paged and full-text queries, resolves ACL
    ''' column lists and turns DataTables into Hashtable lists. GetReport declares its own local
    ''' instance with the same name, which hides this one.
    ''' </summary>
    Dim wcfUtil As New Wcf_WsClasses.WcfUtility
#End Region

#Region "Funzioni Interne"
    ''' <summary>
    ''' Runs once per session instance, because of the PerSession instance mode.
    ''' </summary>
    Public Sub New()
        ' The "cache" setting is converted with Convert.ToBoolean. If the setting is not
        ' True/False text, this throws, and the session instance is never created.
        Dim cache As Boolean = Convert.ToBoolean(MyUtil.RecoverAppSetting("cache", "WcfDataManager.svc.vb - New()", ""))
    End Sub


#End Region

#Region "Funzioni Funzionanti"

    ''' <summary>
    ''' The reply body is the version string wrapped as getVersionResult; no user check is made.
    ''' </summary>
    <WebInvoke(UriTemplate:="/getVersion", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfDataManager.getVersion
        Return _version
    End Function

    ''' <summary>
    ''' Ritorna la lista dei record in base ai parametri di input
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDatiByFieldsHashTable", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsHashTable(UserSID As String, Ambito As String, Fields As String, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As List(Of Hashtable)
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & Fields & Filter & Page.ToString & PageSize.ToString & Key & "GetDatiByFieldsHashTable"
#End Region

        'Elimino dai fields liste numeriche per List<IDs>
        Dim strNote As List(Of String) = New List(Of String)
        ' The helper rewrites Fields and adds entries to strNote, which GetDati receives next.
        ' Trim(",") then strips leading and trailing commas, so ",A,B," becomes "A,B".
        Fields = wcfUtil.GetFieldListStringWithTempAlias(Fields, Ambito, strNote).Trim(",")
        ' Both key arguments are empty strings, so GetDati returns the whole filtered page and
        ' does not narrow it to one record.
        Dim dtFiltered As DataTable = wcfUtil.GetDati(UserSID, Ambito, Fields, Filter, Page, PageSize, "", "", strNote, "", False)

        ' The False flag differs from the JSON methods, which pass True; the resulting list is
        ' returned as is.
        Dim LHT As List(Of Hashtable) = wcfUtil.ConvertDataTableToHashTable(dtFiltered, False)
        Return LHT
    End Function

    ''' <summary>
    ''' Ritorna la lista dei record in base ai parametri di input
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDatiByAclHashTable", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclHashTable(UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As List(Of Hashtable)
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & IdAcl.ToString & Filter & Page.ToString & PageSize.ToString & Key & "GetDatiByAclHashTable"
#End Region
        ' Resolves the column list granted by the ACL; the result depends only on IdAcl, not on
        ' the user.
        Dim listColonne() As String = wcfUtil.GetColonneByAcl(IdAcl)
        ' TrimEnd removes the trailing comma left by an empty last entry, for example {"A","B",""}
        ' joins to "A,B," and becomes "A,B".
        Dim strFields As String = String.Join(",", listColonne).TrimEnd(",")
        ' The ACL columns are passed on as Fields, so they go through the same alias rewrite and
        ' query as an explicit field list.
        Return GetDatiByFieldsHashTable(UserSID, Ambito, strFields, Filter, Page, PageSize, Key, useCache)
    End Function

    ''' <summary>
    ''' Ritorna la lista dei record in base ai parametri di input
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDatiByFieldsDataTable", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsDataTable(UserSID As String, Ambito As String, Fields As String, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As DataTable
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & Fields & Filter & Page.ToString & PageSize.ToString & Key & "GetDatiByFieldsDataTable"
#End Region
        ' An unknown SID returns Nothing instead of a table. GetDatiByAclDataSet relies on this
        ' when it checks for Nothing.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        'Elimino dai fields liste numeriche per List<IDs>
        Dim strNote As List(Of String) = New List(Of String)
        Fields = wcfUtil.GetFieldListStringWithTempAlias(Fields, Ambito, strNote).Trim(",")
        ' Page and PageSize are applied here, before any key lookup. The key search below
        ' therefore only sees the rows of the requested page.
        Dim dt As DataTable = wcfUtil.GetDati(UserSID, Ambito, Fields, Filter, Page, PageSize, "", "", strNote, "", False)

        'Se la chiave è vuota, torno tutto (filtrato)
        If Key = "" Then Return dt

        ' The key column name comes from GetChiaveAmbito. If that lookup fails it returns "", the
        ' Select expression below starts with " = " and DataTable.Select throws, and this method
        ' does not catch it.
        Dim ChiaveAmbito As String = GetChiaveAmbito(UserSID, Ambito)
        'Seleziono 1 record con la chiave passata (se esista)
        Dim rowsFiltered() As DataRow = dt.Select(ChiaveAmbito & " = '" & Replace(Key, "'", "''") & "'")
        ' CopyToDataTable throws on an empty row array. Clone gives an empty table with the same
        ' columns, so a key with no match returns zero rows instead of failing.
        Dim dtFiltered As DataTable = If(rowsFiltered.Length > 0, rowsFiltered.CopyToDataTable, dt.Clone)

        Return dtFiltered
    End Function

    ''' <summary>
    ''' Ritorna la lista dei record in base ai parametri di input
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDatiByFieldsDataSet", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsDataSet(UserSID As String, Ambito As String, Fields As String, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As DataSet Implements IWcfDataManager.GetDatiByFieldsDataSet
        ' A new DataSet is made on every call; the single table added below is its only table.
        Dim ds As New DataSet
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & Fields & Filter & Page.ToString & PageSize.ToString & Key & "GetDatiByFieldsDataSet"
#End Region
        ' The unknown-SID case returns Nothing, not an empty DataSet.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        'Elimino dai fields liste numeriche per List<IDs>
        Dim strNote As List(Of String) = New List(Of String)
        Fields = wcfUtil.GetFieldListStringWithTempAlias(Fields, Ambito, strNote).Trim(",")
        Dim dt As DataTable = wcfUtil.GetDati(UserSID, Ambito, Fields, Filter, Page, PageSize, "", "", strNote, "", False)

        'Se la chiave è vuota, torno tutto (filtrato)
        If Key = "" Then
            ' With no key, the whole filtered page becomes the only table of the DataSet.
            ds.Tables.Add(dt)
            Return ds
        End If

        ' The same key-column lookup and in-page selection as GetDatiByFieldsDataTable, with the
        ' same behaviour on no match (an empty clone) and on a failed lookup.
        Dim ChiaveAmbito As String = GetChiaveAmbito(UserSID, Ambito)
        'Seleziono 1 record con la chiave passata (se esista)
        Dim rowsFiltered() As DataRow = dt.Select(ChiaveAmbito & " = '" & Replace(Key, "'", "''") & "'")
        Dim dtFiltered As DataTable = If(rowsFiltered.Length > 0, rowsFiltered.CopyToDataTable, dt.Clone)
        ds.Tables.Add(dtFiltered)
        Return ds
    End Function


    ''' <summary>
    ''' Ritorna la lista dei record in base ai parametri di input
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDatiByAclDataTable", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclDataTable(UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As DataTable
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & IdAcl.ToString & Filter & Page.ToString & PageSize.ToString & "GetDatiByAclDataTable"
#End Region
        ' The ACL columns are resolved the same way as in GetDatiByAclHashTable. The result is
        ' Nothing when the SID is unknown, because the delegate returns Nothing.
        Dim listColonne() As String = wcfUtil.GetColonneByAcl(IdAcl)
        Dim strFields As String = String.Join(",", listColonne).TrimEnd(",")
        Return GetDatiByFieldsDataTable(UserSID, Ambito, strFields, Filter, Page, PageSize, Key, useCache)
    End Function

    ''' <summary>
    ''' Ritorna la lista dei record in base ai parametri di input
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDatiByFieldsJson", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsJson(UserSID As String, Ambito As String, Fields As String, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As String Implements IWcfDataManager.GetDatiByFieldsJson
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & Fields & Filter & Page.ToString & PageSize.ToString & Key & "GetDatiByFieldsJson"
#End Region
        ' Unknown SID: Nothing is returned, so the reply carries a JSON null instead of a string.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        'Elimino dai fields liste numeriche per List<IDs>
        Dim strNote As List(Of String) = New List(Of String)
        Fields = wcfUtil.GetFieldListStringWithTempAlias(Fields, Ambito, strNote).Trim(",")

        Dim dtFiltered As DataTable
        ' Unlike the DataTable and DataSet variants, the key is not applied in memory: the key
        ' column and value go to GetDati, so the query itself narrows the result.
        If Key = "" Then
            dtFiltered = wcfUtil.GetDati(UserSID, Ambito, Fields, Filter, Page, PageSize, "", "", strNote, "", False)
        Else
            ' GetChiaveAmbito is called only when a key is given, which saves one database round
            ' trip for unkeyed requests.
            dtFiltered = wcfUtil.GetDati(UserSID, Ambito, Fields, Filter, Page, PageSize, GetChiaveAmbito(UserSID, Ambito), Key, strNote, "", False)
        End If

        ' The True flag matches the other JSON-producing methods; the Hashtable list is what gets
        ' serialized.
        Dim LHT As List(Of Hashtable) = wcfUtil.ConvertDataTableToHashTable(dtFiltered, True)

        Dim jSerializer As New JavaScriptSerializer
        ' The JavaScriptSerializer default limit is 2,097,152 characters and larger results would
        ' throw. Raising it to Integer.MaxValue lets large pages serialize.
        jSerializer.MaxJsonLength = Integer.MaxValue
        Dim strJson As String = jSerializer.Serialize(LHT)
        ' The JSON text is returned as a string, and WCF then encodes it again. The client
        ' therefore receives {"GetDatiByFieldsJsonResult":"[...]"} and must parse the inner string
        ' a second time.
        Return strJson

    End Function

    <WebInvoke(UriTemplate:="/GetDatiByAclJson", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclJson(UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As String Implements IWcfDataManager.GetDatiByAclJson
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & IdAcl.ToString & Filter & Page.ToString & PageSize.ToString & Key & "GetDatiByAclJson"
#End Region

        ' The ACL is resolved into a comma list, as in the other ByAcl methods.
        Dim listColonne() As String = wcfUtil.GetColonneByAcl(IdAcl)
        Dim strFields As String = String.Join(",", listColonne).TrimEnd(",")

        ' Session check, alias rewrite, key handling and serialization all happen in
        ' GetDatiByFieldsJson.
        Dim JSON As String = GetDatiByFieldsJson(UserSID, Ambito, strFields, Filter, Page, PageSize, Key, useCache)
        Return JSON
    End Function

    <WebInvoke(UriTemplate:="/GetDatiByAclFullTextJson", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclFullTextJson(UserSID As String, Ambito As String, IdAcl As Integer, SearchString As String, Page As Integer, PageSize As Integer, Optional useCache As Boolean = False) As String Implements IWcfDataManager.GetDatiByAclFullTextJson
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & IdAcl.ToString & SearchString & Page.ToString & PageSize.ToString & "GetDatiByAclFullTextJson"
#End Region
        Dim listColonne() As String = wcfUtil.GetColonneByAcl(IdAcl)
        ' Each column is aliased to its own text in brackets, so "A.NOME" becomes "A.NOME AS
        ' [A.NOME]". The result column keeps the qualified name and does not collapse to NOME.
        ' This string is passed straight to the full-text query.
        Dim strFields As String = String.Join(",", listColonne.Select(Function(c) c & " AS [" & c & "]")).TrimEnd(",")

        ' Full-text requests take no Key, and Fields is not passed through
        ' GetFieldListStringWithTempAlias on this path.
        Dim JSON As String = GetDatiByFieldsFullTextJson(UserSID, Ambito, strFields, SearchString, Page, PageSize, useCache)
        Return JSON
    End Function

    <WebInvoke(UriTemplate:="/GetDatiByFieldsFullTextJson", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByFieldsFullTextJson(UserSID As String, Ambito As String, Fields As String, SearchString As String, Page As Integer, PageSize As Integer, Optional useCache As Boolean = False) As String Implements IWcfDataManager.GetDatiByFieldsFullTextJson
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & Fields & SearchString & Page.ToString & PageSize.ToString & "GetDatiByAclFullTextJson"
#End Region
        ' Unknown SID returns Nothing, so the reply is a JSON null.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        ' The whole search string and paging go to the helper in one call; this method only checks
        ' for a Nothing result.
        Dim dtFiltered As DataTable = wcfUtil.GetDatiFullText(UserSID, Ambito, Fields, SearchString, Page, PageSize)
        ' A Nothing table returns Nothing instead of an empty JSON array, so callers must handle
        ' both null and "[]".
        If dtFiltered IsNot Nothing Then
            Dim jSerializer As New JavaScriptSerializer
            ' The limit is raised for large result pages, as in GetDatiByFieldsJson.
            jSerializer.MaxJsonLength = Integer.MaxValue
            Dim LHT As List(Of Hashtable) = wcfUtil.ConvertDataTableToHashTable(dtFiltered, True)
            Dim strJson As String = jSerializer.Serialize(LHT)
            Return strJson
        End If
        Return Nothing
    End Function
#End Region

#Region "DA RIVEDERE"
    ''' <summary>
    ''' The return value is whatever key saveDataField reports for the saved record;
    ''' saveDataWithChildren uses it as the parent key for the children.
    ''' </summary>
    <WebInvoke(UriTemplate:="/SaveData", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function SaveData(UserSID As String, Ambito As String, Modulo As String, Chiave As String, DataToSave As String, SessionID As String) As String Implements IWcfDataManager.SaveData
        Dim chiaveDranoBex As String

        ' Unknown SID returns Nothing, and no data is parsed or written.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        Dim listaCoppia As New List(Of String())
        ' DataToSave alternates name and value separated by pipes. TrimEnd strips all trailing
        ' pipes, so "A.X|1|A.Y|2|" becomes four parts.
        Dim coppie() As String = DataToSave.TrimEnd("|").Split("|")

        ' Pairs are taken two at a time up to Length-2. An odd part count drops the last name:
        ' "A.X|1|A.Y" gives only (A.X,1). Because TrimEnd removes every trailing pipe, an empty
        ' last value such as "A.X|1|A.Y||" also loses A.Y.
        For coppia = 0 To coppie.Length - 2 Step 2
            listaCoppia.Add(New String() {coppie(coppia), coppie(coppia + 1)})
        Next

        ' Chiave goes through unchanged; saveDataWithChildren passes an empty Chiave and an empty
        ' SessionID. The final True and the table logic belong to saveDataField.
        chiaveDranoBex = wsSchede.saveDataField(Ambito, Modulo, Chiave, listaCoppia.ToArray, UserSID, SessionID, True)

        Return chiaveDranoBex
    End Function

    <WebInvoke(UriTemplate:="/saveDataMatr", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function saveDataMatr(UserSID As String, CodMatriciale As String, Chiave As String, DatiDaSalvare As String) As Boolean Implements IWcfDataManager.saveDataMatr
        ' A second lookup of the same SID follows inside the Try, to read USER_ID.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return False

        Dim Utente As New Wcf_WsClasses.Utente
        Dim dtAttributo As New Data.DataTable

        Try
            ' MyUtil is shared by concurrent calls on this instance, so its connection settings
            ' are set again before the queries below.
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)

            Utente = wcfLogin.getDatiUtenteBySID(UserSID)
            If Utente Is Nothing Then Return False

            Dim intUserID As Integer = Utente.USER_ID

            Dim codicePadreMatriciale As String = Chiave
            ' Chiave must be exactly "chiaveTab|codice", for example "ABC|0". Any other part count
            ' returns False before anything is written.
            If codicePadreMatriciale.Split("|").Count <> 2 Then Return False 'Controllo che abbia due valori chiave:valore

            ' Only one trailing pipe is removed. The remaining part count must be even, so
            ' "A.AZ_5|x|A.AZ_6|y|" (four parts) passes and "A.AZ_5|x|A.AZ_6" fails.
            If DatiDaSalvare.EndsWith("|") Then DatiDaSalvare = DatiDaSalvare.Substring(0, DatiDaSalvare.Length - 1)
            If DatiDaSalvare.Split("|").Count() Mod 2 <> 0 Then Return False 'Verifica che abbia coppie di valori key:value

            'Prelevo id attributo dal campo : es A.AZ_82
            Dim idAttributo As Integer = CodMatriciale.Split("_")(1)

            ' The attribute id is the text after the first underscore of CodMatriciale. If it is
            ' not numeric, the Integer conversion throws and the Catch returns False.
            dtAttributo = wsAttributi.getAttributo(idAttributo)
            ' More or fewer than one row returns False. If getAttributo returns Nothing, the check
            ' is skipped, reading Rows(0) throws, and the Catch returns False.
            If dtAttributo IsNot Nothing AndAlso dtAttributo.Rows.Count <> 1 Then Return False 'Controllo che l'attributo passato sia unico

            Dim rowCount As Integer
            ' TABELLA and CODICE from the attribute row are written into both the parent row and
            ' each value row.
            Dim tabella As String = dtAttributo.Rows(0)("TABELLA")
            Dim udrName As String = dtAttributo.Rows(0)("CODICE")
            Dim chiaveTab As String = Chiave.Split("|")(0)
            Dim codice As String = Chiave.Split("|")(1)
            Dim sqlvalue As String
            Dim attCodice As String
            Dim attValore As String

            ' codice is a String compared with 0, so VB converts it to a number: "0" takes this
            ' branch, "17" does not, and "abc" throws and returns False.
            If codice = 0 Then 'Inserimento codice padre matriciale
                Dim sqlGetCod As String = "INSERT INTO CRM_ATTRIBUTI_CODPADRE (TABELLA, CHIAVETAB, CODATTRIBPADRE) " _
                                         & "VALUES ('" & tabella & "', '" & Replace(chiaveTab, "'", "''") & "', '" & udrName & "'); SELECT SCOPE_IDENTITY();"

                ' SCOPE_IDENTITY returns the identity of the parent row just inserted. That
                ' identity becomes codice, the parent code used by every value row below.
                codice = MyUtil.QueryScalar(CommandType.Text, sqlGetCod, "WcfDataManager.svc.vb r126", "", "")
            End If

            ' A Nothing result from the insert means no parent code exists to attach the values
            ' to, so the method stops with False.
            If codice Is Nothing Then Return False 'Ricerca Codice Padre Matriciale restituito

            'Inserimento-aggiornamento attributi matriciali figli
            For i = 0 To DatiDaSalvare.Split("|").Count() - 2 Step 2
                'Estraggo i dati
                attCodice = DatiDaSalvare.Split("|")(i).Split(".")(1)
                ' attCodice is the text after the first dot of each name, for example "A.AZ_6"
                ' gives "AZ_6". A name without a dot throws, and the Catch returns False.
                attValore = DatiDaSalvare.Split("|")(i + 1).ToString

                ' Update first, and SELECT @@ROWCOUNT reports how many rows changed. This makes
                ' the loop an update-or-insert per attribute.
                Dim sqlUPD As String = "UPDATE CRM_ATTRIBUTIMATVALORE SET VALORE='" & Replace(attValore, "'", "''") & "' " _
                                      & "WHERE Codice='" & Replace(codice, "'", "''") & "' AND CodAttrib='" & Replace(attCodice, "'", "''") & "'; SELECT @@ROWCOUNT;"
                rowCount = MyUtil.QueryScalar(CommandType.Text, sqlUPD, "WcfDataManager.svc.vb r138", "", "")
                ' Zero rows updated means the value did not exist yet, so it is inserted with
                ' PROGRESSIVO 0. Pairs are written one by one, so pairs already saved stay written
                ' if a later one throws.
                If rowCount = 0 Then
                    sqlvalue = "INSERT INTO CRM_ATTRIBUTIMATVALORE (TABELLA, CHIAVETAB, CODATTRIBPADRE, CODICE, PROGRESSIVO, CODATTRIB, VALORE) " _
                               & "VALUES ('" & tabella & "','" & Replace(chiaveTab, "'", "''") & "','" & udrName & "','" & Replace(codice, "'", "''") & "',0 ,'" & Replace(attCodice, "'", "''") & "','" & Replace(attValore, "'", "''") & "')"
                    MyUtil.ExecuteSQLCommand(sqlvalue, "Schede.vb R.2719", "WsDranoBex", CommandType.Text, intUserID.ToString)
                End If

                'Aggiornamento data_update
                wsSchede.AggiornaDataUpdate(tabella, attCodice, chiaveTab, intUserID.ToString)
            Next

            ' The attribute table is disposed only on the success path; the early returns above
            ' skip this line.
            dtAttributo.Dispose()

            Return True
        Catch Ex As Exception
            ' Any exception anywhere in the body collapses into False, with no detail returned.
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni Instabili"
    <WebInvoke(UriTemplate:="/GetChiaveAmbito", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetChiaveAmbito(UserSID As String, Ambito As String) As String Implements IWcfDataManager.GetChiaveAmbito
        ' Unknown SID returns Nothing. A failed or empty lookup returns "" instead, so callers see
        ' two different empty results.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)
        Try
            ' The join chain goes from the ambito code through TabGriglie.menugriglia to its
            ' module, then to the module's main table definition, and reads that table's
            ' CampiChiave.
            Dim sqlSelSQL As String = "SELECT CampiChiave FROM (((CRM_DEF_TABELLE_MODULI INNER JOIN CRM_MODULI ON CRM_DEF_TABELLE_MODULI.NomeTabella = CRM_MODULI.TABPRINCIPALE) INNER JOIN TabGriglie ON CRM_MODULI.MODULO = TabGriglie.tplscheda)" _
                                         & " INNER JOIN CRM_AMBITI ON TabGriglie.menugriglia = CRM_AMBITI.CodiceAmbito) WHERE CodiceAmbito = '" & Replace(Ambito, "'", "''") & "'"
            ' If no row matches, QueryScalar presumably yields Nothing and ToString throws. The
            ' Catch then turns that case, like any database error, into "".
            Return MyUtil.QueryScalar(CommandType.Text, sqlSelSQL, "WcfDataManager.svc.vb r165", "", "").ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "NON IMPLEMENTABILI"

    <WebInvoke(UriTemplate:="/GetDatiRicercaJson", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiRicercaJson(UserSID As String, Ambito As String, IdRicerca As Integer) As String Implements IWcfDataManager.GetDatiRicercaJson
        ' Unknown SID returns Nothing; later failures return "" from the Catch.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        Dim Utente As New Wcf_WsClasses.Utente
        Dim dtAttributo As New Data.DataTable

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)
        Utente = wcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then Return Nothing

        Dim intUserID As Integer = Utente.USER_ID
        Try
            'Prendo la stringa della lista ricerca
            Dim sqlSelSQL As String = "SELECT StringaParam FROM CRM_LISTERICERCHE WHERE Id=" & IdRicerca.ToString & " AND VisuaTab='" & Replace(Ambito, "'", "''") & "'"
            ' StringaParam holds entries separated by a backslash, each written
            ' "idAttributo|number". A missing row makes ToString throw, and the method returns "".
            Dim stringaRicerca As String = MyUtil.QueryScalar(CommandType.Text, sqlSelSQL, "GetDatiRicercaJson - WcfDataManager.svc.vb r234", "", "").ToString

            'Spezzo la stringa nelle diverse linee
            Dim idAttributoRicerca As String
            Dim strNum As String
            Dim chiave As String
            Dim nomeAttributo As String
            Dim operatore As String
            Dim currencymark As String
            Dim decimali As String
            'Creazione datatable finale
            Dim dt As New Data.DataTable
            'Creo tutte le colonne
            dt.Columns.Add("Id", GetType(Integer))
            dt.Columns.Add("testo", GetType(String))
            dt.Columns.Add("chiave", GetType(String))
            dt.Columns.Add("tipo", GetType(String))
            dt.Columns.Add("operatore", GetType(String))
            dt.Columns.Add("currency", GetType(String))
            dt.Columns.Add("decimali", GetType(String))
            ' Split is recomputed on each pass, but the entry count is fixed by the first
            ' evaluation of the loop bound.
            For num = 0 To stringaRicerca.Split("\").Count - 1
                'SPEZZO TUTTI I VALORI SINGOLARMENTE
                idAttributoRicerca = stringaRicerca.Split("\")(num).Split("|")(0)
                ' The second part of each entry is converted into a search operator below and is
                ' also stored in the row.
                strNum = stringaRicerca.Split("\")(num).Split("|")(1)

                'Seleziono per ogni valore il nome completo del campo nell'XML di origine
                sqlSelSQL = "SELECT * FROM CRM_ATTRIBUTI WHERE id=" & idAttributoRicerca

                'RENGO RECORD CON TUTTI I CAMPI PER OGNI ATTRIBUTO
                Dim ds As DataSet = MyUtil.getDataSet(CommandType.Text, sqlSelSQL, "Testo", "WcfDataManager.svc.vb", "", intUserID.ToString)
                ' Reads the first attribute row; an unknown id leaves Rows empty, the indexer
                ' throws, and the whole search returns "".
                currencymark = ds.Tables(0).Rows(0)("CURRENCYMARK")
                decimali = ds.Tables(0).Rows(0)("DECIMALI")
                'descrizione campo
                nomeAttributo = ds.Tables(0).Rows(0)("Descrizione")
                'Chiave campo
                If (ds.Tables(0).Rows(0)("IDPADRE") = -1) Then
                    ' IDPADRE -1 builds "V"+Tabella+"."+Codice, for example Tabella CLI with
                    ' Codice AZ_5 gives "VCLI.AZ_5". Any other IDPADRE uses the "Vm" prefix
                    ' instead.
                    chiave = "V" + ds.Tables(0).Rows(0)("Tabella") + "." + ds.Tables(0).Rows(0)("Codice")
                Else
                    chiave = "Vm" + ds.Tables(0).Rows(0)("Tabella") + "." + ds.Tables(0).Rows(0)("Codice")
                End If
                'Seleziono operatore ricerca
                operatore = wcfUtil.convertOperatoreRicerca(strNum)

                ' Values fill the DataTable columns by position, in the order the columns were
                ' added above.
                dt.Rows.Add(idAttributoRicerca, nomeAttributo, chiave, operatore, strNum, currencymark, decimali)
            Next

            ' The same Hashtable conversion and unlimited-length serialization as the other JSON
            ' methods.
            Dim LHT As List(Of Hashtable) = wcfUtil.ConvertDataTableToHashTable(dt, True)
            Dim jSerializer As New JavaScriptSerializer
            jSerializer.MaxJsonLength = Integer.MaxValue
            Dim strJson As String = jSerializer.Serialize(LHT)
            Return strJson
        Catch ex As Exception
            ' Any parsing or lookup failure returns an empty string, not a JSON array.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Funzione che elimina un elemento
    ''' </summary>
    <WebInvoke(UriTemplate:="/DeleteItem", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteItem(UserSID As String, Ambito As String, IdItem As String, Mode As String) As Boolean Implements IWcfDataManager.DeleteItem
        ' Returning Nothing from a Boolean function yields False, so an unknown SID looks the same
        ' as a failed delete.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        ' The main table is found through the grid whose menugriglia equals Ambito. It is then
        ' placed unquoted into the statement, so the name must come from that lookup.
        Dim tabPrincipale As String = MyUtil.QueryScalar(CommandType.Text, "SELECT TABPRINCIPALE FROM TabGriglie INNER JOIN CRM_MODULI ON TabGriglie.tplScheda = CRM_MODULI.MODULO WHERE menugriglia = '" & Replace(Ambito, "'", "''") & "'", "WcfDataManager.svc.vb r315", "", "")

        ' Mode "L" marks the row with ELIMINATO = 1, Mode "F" physically deletes it, and any other
        ' Mode returns False without touching the database.
        Select Case Mode
            Case "L" 'Eliminazione Logica
                Return MyUtil.ExecuteSQLCommand("UPDATE " & tabPrincipale & " SET ELIMINATO = 1 WHERE CRM_CHIAVETAB = '" & Replace(IdItem, "'", "''") & "'", "WcfUtility.svc.vb r318", "", CommandType.Text, "")
            Case "F"
                Return MyUtil.ExecuteSQLCommand("DELETE FROM " & tabPrincipale & " WHERE CRM_CHIAVETAB = '" & Replace(IdItem, "'", "''") & "'", "WcfUtility.svc.vb r320", "", CommandType.Text, "")
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Funzione che elimina tutte le matriciali associate al dato
    ''' </summary>
    <WebInvoke(UriTemplate:="/DeleteAllMatr", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteAllMatr(UserSID As String, Ambito As String, IdItem As String, matrList As String()) As Boolean Implements IWcfDataManager.DeleteAllMatr
        ' Unknown SID yields False, as in DeleteItem.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)

        ' Each code has its quotes doubled and the codes are joined with "','", so {"M1","M2"}
        ' becomes M1','M2, which the IN ('...') below wraps into 'M1','M2'.
        Dim codPadreList As String = String.Join("','", matrList.Select(Function(codPadre) Replace(codPadre, "'", "''")))

        ' If the first element is "*", the IN clause is left out and every parent row for IdItem
        ' is deleted. An empty matrList makes matrList(0) throw, and that exception is not caught
        ' here.
        Return MyUtil.ExecuteSQLCommand("DELETE FROM CRM_ATTRIBUTI_CODPADRE WHERE CHIAVETAB = '" & Replace(IdItem, "'", "''") & "' " + IIf(matrList(0) = "*", "", " AND CODATTRIBPADRE IN ('" & codPadreList & "')"), "WcfDataManager.svc.vb r343", "", CommandType.Text, "")
    End Function

    'elimina tutti gli attributi associati alla matriciale, e il padre stesso
    <WebInvoke(UriTemplate:="/DelAttributiMat", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DelAttributiMat(UserSID As String, Optional IdPadreMatriciale As String = Nothing) As Boolean Implements IWcfDataManager.DelAttributiMat
        ' Unknown SID yields False.
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        Dim sql As String
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)

        ' Only numeric text gets through, because the code is placed unquoted into both DELETE
        ' statements; Nothing also returns False.
        If Not IsNumeric(IdPadreMatriciale) Then Return False

        ' Child value rows are deleted before their parent row. The result of this first delete is
        ' not checked.
        sql = "DELETE FROM CRM_ATTRIBUTIMATVALORE WHERE Codice = " & IdPadreMatriciale
        MyUtil.ExecuteSQLCommand(sql, "WcfDataManager.svc.vb 582", "Function DelAttributiMat", CommandType.Text, "")

        sql = "DELETE FROM CRM_ATTRIBUTI_CODPADRE WHERE Codice = " & IdPadreMatriciale

        ' The method returns the result of the parent delete only.
        Return MyUtil.ExecuteSQLCommand(sql, "WcfDataManager.svc.vb 586", "Function DelAttributiMat", CommandType.Text, "")

    End Function

    'restituisce oggetto Wcf_WsClasses.DataResults
    <WebInvoke(UriTemplate:="/saveDataWithChildren", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function saveDataWithChildren(UserSID As String, Data As Wcf_WsClasses.DataFieldsString) As Wcf_WsClasses.DataResults Implements IWcfDataManager.saveDataWithChildren
        ' The document-number service is created on every call, and it is created even when the
        ' SID check below fails.
        Dim wsCopia As New TalvaVan.GuiSalvataggioSchedaWS.GuiSalvataggioSchedaWS
        If wcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing

        ' A {ProgDoc} placeholder is replaced with the text after the first "=" of the GetProgDoc
        ' reply, for example "X=42" gives 42. A reply with no "=" makes the index throw.
        If Data.mainString.Contains("{ProgDoc}") Then
            Dim idDocPer As String = wsCopia.GetProgDoc(Data.ambito, Data.cartellaFile, "")
            idDocPer = idDocPer.Split("=")(1)
            Data.mainString = Data.mainString.Replace("{ProgDoc}", idDocPer)
        End If

        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)

        Dim newResPadre As String
        Dim List As New List(Of Wcf_WsClasses.DataResults)
        Dim listRigaFiglio As New List(Of Hashtable)

        ' The parent is always saved as a new record (empty Chiave), and its key is returned as a
        ' string.
        newResPadre = SaveData(UserSID, Data.ambito, Data.modulo, "", Data.mainString, "")


        Dim newRes_tmp As Wcf_WsClasses.DataResults
        If Data.children IsNot Nothing AndAlso Data.children.Count > 0 Then
            For Each child In Data.children
                ' Children must be saved after the parent, because {PARENT_KEY} is replaced with
                ' the parent's new key. The recursive call handles each child's own children the
                ' same way, depth first.
                child.mainString = child.mainString.Replace("{PARENT_KEY}", newResPadre) 'Inserisco int dopo aver fatto partire il salvataggio del padre
                newRes_tmp = saveDataWithChildren(UserSID, child)
                List.Add(newRes_tmp)
            Next
        End If

        ' The result mirrors the input tree: the parent id and ambito, with one DataResults per
        ' child in input order.
        Dim returnVal As New Wcf_WsClasses.DataResults
        returnVal.id = newResPadre
        returnVal.ambito = Data.ambito
        returnVal.children = List
        Return returnVal
    End Function

    ''' <summary>
    ''' The route is /GetDocument even though the method is GetReport; clients must call the route
    ''' name.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDocument", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetReport(UserSid As String, Ambito As String, IdReport As Integer, IdDocumento As String, fileType As Wcf_WsClasses.FileType, responseType As Wcf_WsClasses.ResponseType, Optional opzioni As Wcf_WsClasses.DataMail = Nothing) As Wcf_WsClasses.Report Implements IWcfDataManager.GetReport

        Dim report As New Wcf_WsClasses.Report
        ' This local helper hides the class field of the same name for the whole method.
        Dim wcfUtil As New Wcf_WsClasses.WcfUtility
        If wcfLogin.getDatiUtenteBySID(UserSid) Is Nothing Then Return Nothing

        ' The helper builds the file for the report and document. Nothing means generation failed,
        ' and Nothing is returned.
        report = wcfUtil.getFileDoc(UserSid, IdReport, IdDocumento, fileType)

        If IsNothing(report) Then
            Return Nothing
        End If

        ' CreateAndDownload returns the report. CreateAndSend needs opzioni and a successful mail
        ' send, and returns the report only then. Any other ResponseType value falls through to
        ' Nothing.
        Select Case responseType
            Case (Wcf_WsClasses.ResponseType.CreateAndDownload)
                Return report
            Case (Wcf_WsClasses.ResponseType.CreateAndSend)
                If Not IsNothing(opzioni) Then
                    If Not wcfUtil.sendMailReport(UserSid, opzioni, report) Then Return Nothing
                    Return report
                Else
                    Return Nothing
                End If
        End Select



        Return Nothing

    End Function

#End Region

    ''' <summary>
    ''' No UserSID is taken, so no user check is made; the table name is the only guarded input.
    ''' </summary>
    <WebInvoke(UriTemplate:="/VerificaModifiche", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function VerificaModifiche(tabella As String, data As Date) As Boolean Implements IWcfDataManager.VerificaModifiche
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = CType(GridSettings.dbTypeData, General.General.DataBaseType)
        ' The table name is placed directly into the SQL, so only letters, digits, underscores and
        ' dots are allowed: "dbo.CLIENTI" passes, "CLIENTI X" returns False.
        If tabella Is Nothing OrElse Not Regex.IsMatch(tabella, "^[\w.]+$") Then Return False
        ' {0} appears both as the table name and as a quoted literal for UPD.TABELLA. COALESCE
        ' prefers the modification date from CRM_UPDATE_DATA_FIELD and falls back to the table's
        ' own DATAMODIFICA when no update row exists.
        Dim sql As String = "SELECT COUNT(*) FROM {0} left join CRM_UPDATE_DATA_FIELD UPD ON ({0}.CRM_CHIAVETAB=UPD.CHIAVECRM AND UPD.TABELLA='{0}') WHERE COALESCE(UPD.DATAMODIFICA, {0}.DATAMODIFICA) > '{1}'"
        ' Date parts are not zero-padded, so month 3 and minute 5 are written as 3 and 5, not 03
        ' and 05. The database must accept this year-month-day form.
        sql = String.Format(sql, tabella, data.Year.ToString & "-" & data.Month.ToString & "-" & data.Day.ToString & " " & data.Hour.ToString & ":" & data.Minute.ToString & ":" & data.Second.ToString)
        ' A count above zero means at least one row changed after the given moment. Joined
        ' duplicates can raise the count, but only the test against zero matters.
        Dim count As Integer = Convert.ToInt32(MyUtil.QueryScalar(CommandType.Text, sql, "VerificaModifiche - WcfDataManager.svc.vb r684", "", ""))
        If count > 0 Then Return True
        Return False
    End Function

    <WebInvoke(UriTemplate:="/GetDatiByAclDataSet", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetDatiByAclDataSet(UserSID As String, Ambito As String, IdAcl As Integer, Filter As String, Page As Integer, PageSize As Integer, Key As String, Optional useCache As Boolean = False) As DataSet Implements IWcfDataManager.GetDatiByAclDataSet
#Region "Cache"
        Dim strCache As String = UserSID & Ambito & IdAcl.ToString & Filter & Page.ToString & PageSize.ToString & Key
#End Region
        ' The ACL columns are resolved the same way as in the other ByAcl methods.
        Dim listColonne() As String = wcfUtil.GetColonneByAcl(IdAcl)
        Dim strFields As String = String.Join(",", listColonne).TrimEnd(",")
        ' Key is passed on, so the in-page key selection of GetDatiByFieldsDataTable applies;
        ' useCache is always passed as False.
        Dim dt As DataTable = GetDatiByFieldsDataTable(UserSID, Ambito, strFields, Filter, Page, PageSize, Key, False)
        Dim ds As New DataSet
        ' An unknown SID makes the delegate return Nothing, so this method returns an empty
        ' DataSet instead of Nothing, unlike GetDatiByFieldsDataSet.
        If dt IsNot Nothing Then ds.Tables.Add(dt)
        Return ds
    End Function
End Class
