' Supplies lookup data for grids and dropdown lists: table relations, key-field lists, language
' column suffixes, the module template and settings of a scope, and the value/text rows of
' dropdown attributes. Relation, key and dropdown results go through CacheManager, and each cache
' hit stores the entry again with a fresh expiry (30 minutes, or 5 for dropdown data).
' GetDataDrpSimple handles a single field: it finds the attribute by code, puts the domain in the
' session and calls GetDataDrp. GetDataDrp reads the attribute's row in crm_daticombo, builds or
' loads the query, and runs it against the local database, a remote data service or a Mongo
' connector, depending on the connection type. The suffix from getLingua ("_" plus a column code)
' picks the language-specific text and SQL columns.
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Web.SessionState

Partial Public Class WcfUtility
    Implements IDisposable


    ''' <summary>
    ''' Returns the relation rows between two tables from the stored procedure, cached under the key
    ''' "Tab1|Tab2".
    ''' </summary>
    Function getRelationTable(Tab1 As String, Tab2 As String) As DataTable
        Dim dtRelations As DataTable
        Try
            ' The pipe separator keeps pairs apart that would otherwise produce the same key, e.g.
            ' ("AB","C") versus ("A","BC").
            Dim cacheKey As String = Tab1 & "|" & Tab2
            '--- variabili per la cache

            Dim cachedItem As CacheItem = CacheManager.GetCacheItem("TableRelation", cacheKey)
            If cachedItem IsNot Nothing Then
                ' A hit stores the entry again with a new 30-minute expiry, so entries that keep
                ' being used stay cached.
                CacheManager.SetCacheItem("TableRelation", cacheKey, New CacheItem(cachedItem.Item, Now.AddMinutes(30)))
                Return cachedItem.Item
            Else
                ' Single quotes are doubled so that each name stays inside its SQL string literal,
                ' e.g. O'X becomes 'O''X'.
                dtRelations = MyUtil.getDataTable(CommandType.Text, "exec dbo.dsutility_getRelationTable '" & Replace(Tab1, "'", "''") & "', '" & Replace(Tab2, "'", "''") & "'", "dtNewContatore", "WsSoapUtility.vb r451", "WsSoap", "")
                ' The result is cached just as the query returned it, with no check for an empty
                ' or missing table.
                CacheManager.SetCacheItem("TableRelation", cacheKey, New CacheItem(dtRelations, Now.AddMinutes(30)))

                Return dtRelations
            End If
        Catch ex As Exception
            MyUtil.ScriviLog(General.General.MessageType.Exception, "getRelationTable", ex.Message & vbCrLf & ex.StackTrace, "WsSoapUtility.vb r451", Tab1 & " - " & Tab2, "", "")
        End Try
        ' Any failure, including a database error, is logged and returns Nothing.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the CampiChiave value (the key-field list) of a module table, cached per table name
    ''' with the same 30-minute sliding expiry as getRelationTable.
    ''' </summary>
    Function getChiaviTabella(NomeTabella As String) As String
        Dim sChiavi As String
        Try
            Dim cachedItem As CacheItem = CacheManager.GetCacheItem("TableKeys", NomeTabella)
            If cachedItem IsNot Nothing Then
                CacheManager.SetCacheItem("TableKeys", NomeTabella, New CacheItem(cachedItem.Item, Now.AddMinutes(30)))
                Return cachedItem.Item
            End If
            sChiavi = MyUtil.QueryScalar(CommandType.Text, "SELECT CampiChiave FROM CRM_DEF_TABELLE_MODULI WHERE (NomeTabella = '" & Replace(NomeTabella, "'", "''") & "')", "WsSoapUtility.vb r463", "WsSoap", "")
            CacheManager.SetCacheItem("TableKeys", NomeTabella, New CacheItem(sChiavi, Now.AddMinutes(30)))
            Return sChiavi

        Catch ex As Exception
            MyUtil.ScriviLog(General.General.MessageType.Exception, "getChiaviTabella", ex.Message & vbCrLf & ex.StackTrace, "WsSoapUtility.vb r463", NomeTabella, "", "")
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the language column suffix for a domain, e.g. a CODCOLONNA of "EN" gives "_EN". Rows
    ''' with CRM_DOMINIO 0 apply to every domain.
    ''' </summary>
    Function getLingua(dom As Integer, CodLingua As String) As String
        Try
            Dim sLng As String = MyUtil.QueryScalar(CommandType.Text, "SELECT CODCOLONNA FROM CRM_LINGUA WHERE ((CRM_DOMINIO = '" & dom.ToString & "') OR CRM_DOMINIO = 0) AND (CODLINGUA ='" & Replace(CodLingua.ToString, "'", "''") & "')", "WCFUtility.vb r592", "getLingua", "")
            ' When no column code is found, the result stays empty, so callers append nothing and
            ' use the base columns.
            If Not sLng = "" Then
                sLng = "_" & sLng
            End If
            Return sLng
        Catch ex As Exception
            ' Errors are swallowed and give an empty suffix, which means the base-language columns
            ' are used.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists the language column codes available to a domain, including the rows shared by all
    ''' domains (CRM_DOMINIO 0).
    ''' </summary>
    Function getLingue(dom As Integer) As DataTable
        Try
            Dim dtLingue As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT CODCOLONNA FROM CRM_LINGUA WHERE (CRM_DOMINIO = '" & dom.ToString & "') OR CRM_DOMINIO = 0", "dtLingue", "WCFUtility.vb r592", "getLingue", "")
            Return dtLingue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the tplscheda template of the grid whose menugriglia equals the scope, using a
    ''' General instance built for the requested client connection.
    ''' </summary>
    Shared Function getModuloByAmbito(Ambito As String, Optional ByVal cliente As String = "", Optional ByVal server As String = "", Optional ByVal url As String = "") As String
        Dim GridSettings As General.ParamGriglie = Nothing

        ' Explicit settings are used when a client or server is given, or when a URL is given. For
        ' example, cliente="" and server="" with a non-empty url still takes this branch.
        ' Otherwise the default settings apply.
        If Not (String.IsNullOrEmpty(cliente) AndAlso String.IsNullOrEmpty(server)) OrElse Not String.IsNullOrEmpty(url) Then
            GridSettings = New General.ParamGriglie(cliente, server, url)
        Else
            GridSettings = New General.ParamGriglie()
        End If

        Dim MyUtilLocal As General.General = New General.General(GridSettings, GridSettings.DataConn, GridSettings.dbTypeData)

        Try
            Dim sTP As String = MyUtilLocal.QueryScalar(CommandType.Text, "SELECT tplscheda FROM TabGriglie WHERE menugriglia='" & Replace(Ambito.ToString, "'", "''") & "'", "WCFUtility.vb r610", "getModuloByAmbito", "")
            Return sTP

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the grid settings as a JSON object whose keys are Id, Ambito, Modulo,
    ''' ReadOnlyFromGSA, Newsletter, Liste and Trust.
    ''' </summary>
    Shared Function getDatiByAmbitoOrGriglia(Ambito As String, IdGriglia As String, Optional ByVal cliente As String = "", Optional ByVal server As String = "", Optional ByVal url As String = "") As String
        Dim GridSettings As General.ParamGriglie = Nothing

        ' Unlike getModuloByAmbito, explicit settings are used here only when client, server and
        ' URL are all non-empty.
        If (Not String.IsNullOrEmpty(cliente) AndAlso Not String.IsNullOrEmpty(server) AndAlso Not String.IsNullOrEmpty(url)) Then
            GridSettings = New General.ParamGriglie(cliente, server, url)
        Else
            GridSettings = New General.ParamGriglie()
        End If
        Dim MyUtilLocal As General.General = New General.General(GridSettings, GridSettings.DataConn, GridSettings.dbTypeData)

        Try
            ' The row matches either the scope or the grid id. The left join keeps grids that have
            ' no CRM_AMBITI row.
            Dim dt As DataTable = MyUtilLocal.getDataTable(CommandType.Text, "SELECT id,menugriglia, tplscheda,ReadOnlyFromGSA,Newsletter,Liste,Trust FROM TabGriglie left join CRM_AMBITI on TabGriglie.menugriglia = CRM_AMBITI.CodiceAmbito  WHERE menugriglia='" & Replace(Ambito.ToString, "'", "''") & "' or id = '" & Replace(IdGriglia, "'", "''") & "'", "d", "WCFUtility.vb r610", "getModuloByAmbito", "")
            ' Only the first matching row is used. When no row matches, Rows(0) throws and the
            ' catch returns Nothing.
            Dim row = dt.Rows(0)
            Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
            dic.Add("Id", row("id"))
            dic.Add("Ambito", row("menugriglia"))
            dic.Add("Modulo", row("tplscheda"))
            dic.Add("ReadOnlyFromGSA", row("ReadOnlyFromGSA"))
            dic.Add("Newsletter", row("Newsletter"))
            dic.Add("Liste", row("Liste"))
            dic.Add("Trust", row("Trust"))

            Return JsonConvert.SerializeObject(dic)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the value-to-text pairs of a single dropdown field within a scope, or Nothing if the
    ''' field is missing, is not a DROPDOWNLIST, or has no data.
    ''' </summary>
    Public Function GetDataDrpSimple(UserSid As String, IdDom As Integer, Ambito As String, Field As String, Lingua As String) As Dictionary(Of String, String)
        Dim http = CreateHttpContext(UserSid)
        Dim dt As DataTable = wsAttributi.getAttributiByAmbito(Ambito, "1,4", False)
        ' GetDataDrp reads UserDom from this session for its domain filter and cache key, so it
        ' must be set before the call.
        http.Session("UserDom") = IdDom

        Dim sLng As String
        If String.IsNullOrEmpty(Lingua) Then
            sLng = ""
        Else
            sLng = getLingua(IdDom, Lingua)
        End If

        ' Only the first attribute whose CODICE equals the field is used.
        Dim drr As EnumerableRowCollection(Of DataRow) = dt.AsEnumerable.Where(Function(r) r("CODICE").ToString = Field)
        Dim drr1 = drr.[Select](Function(info) New With {.InLingua = info.Field(Of Integer)("INLINGUA"), .CONTROLLO = info.Field(Of String)("CONTROLLO"), .AUTOGENERATEDRPITEM = info.Field(Of Integer)("AUTOGENERATEDRPITEM"), .ID = info.Field(Of Decimal)("ID"), .CODICE = info.Field(Of String)("CODICE"), .TABELLA = info.Field(Of String)("TABELLA")})
        If drr1.ElementAtOrDefault(0) IsNot Nothing Then
            If drr1.ElementAtOrDefault(0).CONTROLLO.ToUpper = "DROPDOWNLIST" Then
                Dim t As DataTable = GetDataDrp(drr1.ElementAtOrDefault(0).CODICE, drr1.ElementAtOrDefault(0).TABELLA, drr1.ElementAtOrDefault(0).ID, drr1.ElementAtOrDefault(0).AUTOGENERATEDRPITEM, drr1.ElementAtOrDefault(0).InLingua, sLng, Ambito, http.Session)
                If t Is Nothing Then
                    Return Nothing
                End If
                Dim d = From row In t
                        Select key = row("VALORE").ToString, Val = row("TESTO").ToString
                ' Duplicate VALORE entries make ToDictionary throw, and that exception is not
                ' caught here.
                Return d.ToDictionary(Function(hr) hr.key, Function(hr) hr.Val)
            Else
                Return Nothing
            End If
        End If
        Return Nothing


    End Function
    ''' <summary>
    ''' Loads the rows of a dropdown attribute as a table with TESTO (plus language suffix) and
    ''' VALORE columns. The session must hold UserDom, which is used here outside any Try.
    ''' </summary>
    Public Function GetDataDrp(codice As String, table As String, idAttr As Decimal, autoGen As Integer, inLingua As Integer, codLingua As String, Ambito As String, SessionSt As HttpSessionState) As DataTable


        ' Normalises the suffix: with inLingua 0 it is cleared. Otherwise "EN" becomes "_EN",
        ' "_EN" is kept, and "" stays empty.
        If inLingua = 0 Then
            codLingua = ""
        Else
            If Not codLingua.StartsWith("_") Then
                If codLingua <> "" Then
                    codLingua = "_" & codLingua
                End If
            End If
        End If
        Dim dt As DataTable
        Dim cachedItem As CacheItem
        cachedItem = CacheManager.GetCacheItem("DRPDATA", idAttr.ToString & "_" & codLingua & "_" & Ambito)

        ' On a cache hit the table is returned without querying anything, and it is stored again
        ' with a fresh five-minute expiry.
        If cachedItem IsNot Nothing Then
            CacheManager.SetCacheItem("DRPDATA", SessionSt("UserDom").ToString & "_" & idAttr.ToString & "_" & codLingua & "_" & Ambito, New CacheItem(cachedItem.Item, Now.AddMinutes(5)))
            Return cachedItem.Item
        End If
        Try
            Dim sField As String = codice
            Dim sTabella As String = table
            Dim sQuery As String = ""
            Dim sSQL As String = ""
            Dim sTipoConn As String = ""
            Dim sCnsSTR As String = ""
            Dim nTipoDb As Integer = -1
            ' A DOMINI value containing "*" matches every domain. Otherwise the list is wrapped in
            ' commas and searched for ",dom,". For example, DOMINI "3,12" matches UserDom 12, but
            ' not UserDom 2.
            sSQL = "SELECT * FROM crm_daticombo WHERE ID_ATTRIBUTO='" & idAttr.ToString & "' AND (DOMINI LIKE '%*%' OR ',' + DOMINI + ',' like '%," & SessionSt("UserDom").ToString & ",%')"
            Dim dt0 As DataTable = MyUtil.getDataTable(CommandType.Text, sSQL, "DefCampo", "Griglia.ascx.vb R.2632", "", "0")
            If dt0 Is Nothing OrElse dt0.Rows.Count = 0 Then
                Return Nothing
            End If
            ' Only the first configuration row is used. A non-numeric TIPODB makes CInt throw,
            ' which ends in the outer catch.
            Dim row0 As DataRow = dt0.Rows(0)
            sTipoConn = row0("TIPOCONN").ToString
            sCnsSTR = row0("CONNECTION_STRING").ToString
            nTipoDb = CInt(row0("TIPODB").ToString)
            If idAttr > 0 Then
                If autoGen = 1 Then
                    ' With autogeneration, each distinct value of the column is both text and
                    ' value. For example, field CITTA, table CLIENTI and suffix "_EN" give "SELECT
                    ' DISTINCT CITTA AS TESTO_EN, CITTA AS VALORE FROM CLIENTI".
                    sQuery = "SELECT DISTINCT " & sField & " AS TESTO" & codLingua & ", " & sField & " AS VALORE FROM " & sTabella
                Else 'Caso 2 -- autogeneratedrpitem = 0
                    ' The language-specific SQL column is used (e.g. SQL_EN) after it passes
                    ' through SqlParser with the session and grid settings. When that column is
                    ' empty, the static values stored in CRM_DATICOMBO are read instead.
                    If row0("SQL" & codLingua) IsNot Nothing AndAlso row0("SQL" & codLingua).ToString <> "" Then
                        sQuery = row0("SQL" & codLingua).ToString
                        Dim parser As New SqlParser(GridSettings.SqlFileFolder, SessionSt, True, Nothing, 0, GridSettings.GUIAppURL & "?FILTROGRIGLIA=&FILTRORICERCHE=&VisuaTab=" & Ambito, GridSettings, MyUtil)
                        sQuery = parser.getSqlFromString(sQuery, Nothing, Nothing, Nothing, Nothing)
                    Else
                        sQuery = "SELECT TESTO" & codLingua & ", VALORE from CRM_DATICOMBO WHERE ID_ATTRIBUTO='" & idAttr.ToString & "' AND (DOMINI LIKE '%*%' OR ',' + DOMINI + ',' like '%," & SessionSt("UserDom").ToString & ",%')"


                    End If
                End If
                Try
                    If sQuery <> "" Then
                        ' D runs the query on the local connection, W sends it to the remote data
                        ' service, and N treats it as JSON for the Mongo connector. Any other type
                        ' yields an empty table.
                        Select Case sTipoConn
                            Case "D"
                                dt = MyUtil.getDataTable(CommandType.Text, sQuery, "dtValori", "WcfUtility.vb r189", "", "0")
                            Case "W"
                                wData.Url = My.Settings.Wcf_WsClasses_wsGetWData_GetWData
                                ' With TIPODB -1, the first pipe-separated part may be a JSON
                                ' object, and its "url" key replaces the default service address.
                                If nTipoDb = -1 Then 'vuol dire che è riferita alla cross quindi il link è specificato in maniera inequivocabile
                                    If sCnsSTR.Split("|"c)(0).ToString.StartsWith("{") Then
                                        Dim js As New JavaScriptSerializer()
                                        Dim d As Dictionary(Of String, String) = js.Deserialize(Of Dictionary(Of String, String))(sCnsSTR.Split("|"c)(0))
                                        wData.Url = IIf(d.ContainsKey("url"), d("url"), wData.Url)
                                    End If
                                Else
                                    If sCnsSTR.Split("|"c)(0).ToString.ToUpper.StartsWith("HTTP://") OrElse sCnsSTR.Split("|"c)(0).ToString.ToUpper.StartsWith("HTTPS://") Then
                                        wData.Url = sCnsSTR.Split("|"c)(0).ToString
                                    End If
                                End If
                                ' For a value of the form "address|connection", only the part
                                ' after the pipe is passed on as the connection string. Without a
                                ' pipe, the whole value is passed.
                                If sCnsSTR.Contains("|") Then
                                    sCnsSTR = sCnsSTR.Split("|"c)(1)
                                End If

                                dt = wData.GetWDataTable(sQuery, "dtValori", sCnsSTR, nTipoDb, Nothing)

                            Case "N"
                                Dim nData As New MongoDrake.MongoConnector(sCnsSTR, SessionSt("UserDom"), Nothing)
                                ' Here the query text is JSON that names the collection and the
                                ' text, value and filter fields.
                                Dim s As Object = JsonConvert.DeserializeObject(sQuery)
                                dt = nData.GetDrpDataMongo(s("TABELLA"), s("TESTO"), s("VALORE"), s("FILTRO"))
                            Case Else
                                dt = New DataTable
                        End Select
                        ' A copy detaches the result from the source table. If dt is Nothing, Copy
                        ' throws and the catch below returns Nothing.
                        dt = dt.Copy

                    Else

                        Return Nothing
                    End If
                Catch ex As Exception
                    MyUtil.ScriviLog(General.General.MessageType.Exception, "GetDataDrp - Getting Data", ex.Message & vbCrLf & ex.StackTrace, "Wcfutility r1050", codice & " - " & table & " - " & idAttr.ToString, "", "")
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            MyUtil.ScriviLog(General.General.MessageType.Exception, "GetDataDrp - Generic", ex.Message & vbCrLf & ex.StackTrace, "Wcfutility r1058", codice & " - " & table & " - " & idAttr.ToString, "", "")
            Return Nothing
        End Try
        ' Results are cached for five minutes under domain_attribute_language_scope.
        If dt IsNot Nothing Then
            CacheManager.SetCacheItem("DRPDATA", SessionSt("UserDom").ToString & "_" & idAttr.ToString & "_" & codLingua & "_" & Ambito, New CacheItem(dt, Now.AddMinutes(5)))
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Runs GetDataDrp through a new WcfUtility built from the given client settings, then returns
    ''' a copy named after the field.
    ''' </summary>
    Public Function GetTabDataDrp(codice As String, table As String, idAttr As Decimal, autoGen As Integer, inLingua As Integer, codLingua As String, Ambito As String, SessionSt As HttpSessionState, fieldname As String, GridSettings As General.ParamGriglie) As DataTable
        Dim dt As DataTable = New WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL).GetDataDrp(codice, table, idAttr, autoGen, inLingua, codLingua, Ambito, SessionSt)
        If dt Is Nothing Then Return Nothing
        ' Copying before the rename keeps the name change off a table that GetDataDrp may have
        ' returned from the cache.
        dt = dt.Copy
        dt.TableName = fieldname
        Return dt
    End Function
End Class
