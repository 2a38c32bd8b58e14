Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml
Imports Wcf_WsClasses.WcfUtility
Imports SchedulerCore.SchedulerService
Imports WebReportPrint.Print

Partial Public Class WcfUXManager
    Implements IWcfUXManager

#Region "Base"
#End Region

#Region "Utility"
    ''' <summary>
    ''' Decides which fields of one record the calling user may not edit, and saves or deletes that
    ''' user's stored searches. GetReadOnlyFieldsUX loads four things: the trust rows of the user's
    ''' domain, the conditions attached to those trusts, the ambito's attributes and the record
    ''' itself. It passes them to IsAmbitoReadonly for the main ambito and for each child ambito
    ''' reached through the fields' tables, then returns a JSON map from field name to a read-only
    ''' flag. DeleteDettaglioSearch and SaveSearchChanges act on CRM_LISTERICERCHE rows filtered or
    ''' stamped with the user's id. Saving with an existing Id deletes that row first and inserts a
    ''' new one. Each public method first resolves the user from the SID and returns Nothing when
    ''' that fails.
    ''' </summary>
    Private Function IsAmbitoReadonly(ByVal User As Wcf_WsClasses.Utente, ByVal dtSchedaDataTable As DataTable, ByVal dtDatiTrust As DataTable,
                                        ByVal dtCondizioni As DataTable, ByVal ambito As DataRow, ByVal dominioRecord As String) As Boolean
        Dim isReadonly As Boolean = False

        Dim filterDatiTrust As DataTable = Nothing

        ' dtDatiTrust holds the trust rows whose DOMINIO1 is the user's domain; keeping those
        ' whose DOMINIO2 equals the record's domain leaves only the trusts from the user's domain
        ' towards the record's domain.
        Dim rowsTrustRecord() As DataRow = dtDatiTrust.AsEnumerable().Where(Function(t) t("DOMINIO2").ToString = dominioRecord).ToArray()
        ' RELAZIONE 2 with CONDIZIONALE 1 marks update trusts that apply only when one of their
        ' conditions holds; CONDIZIONALE 0 further down marks the unconditional ones.
        Dim rowsUpdateWithConditional() As DataRow = rowsTrustRecord.Where(Function(t) t("RELAZIONE") = 2 AndAlso t("CONDIZIONALE") = 1).ToArray()

        Dim s As String = String.Join(",", rowsUpdateWithConditional.AsEnumerable().Where(Function(t) t("RELAZIONE") = 2 AndAlso t("CONDIZIONALE") = 1).Select(Function(t) t("TRUST_ID")))

        'seconda condizione: condizioni di relazione update con condizione
        If Not (dtCondizioni Is Nothing) AndAlso dtCondizioni.Rows.Count > 0 Then
            ' Only condition rows belonging to one of these conditional trusts are kept; if none
            ' match, filterDatiTrust stays Nothing and the conditional branch below ends
            ' read-only.
            Dim resultCondDatiTrust As EnumerableRowCollection(Of DataRow) = dtCondizioni.AsEnumerable().
                Where(Function(row) rowsUpdateWithConditional.Any(Function(a) row("CONDIZ_ID_TRUST") = a("TRUST_ID")))
            If Not (resultCondDatiTrust Is Nothing) AndAlso resultCondDatiTrust.Count > 0 Then
                ' CopyToDataTable throws on an empty sequence, which is why the Count check comes
                ' first.
                filterDatiTrust = resultCondDatiTrust.CopyToDataTable()
            End If
        End If

        '---------------------------------------------------------

        If dtSchedaDataTable.Columns.Contains("CRM_DOMINIO") Then

            ' Only the first record row's domain is compared; a record in the user's own domain
            ' leaves isReadonly False whatever the trusts say.
            If dtSchedaDataTable.AsEnumerable().ElementAtOrDefault(0)("CRM_DOMINIO") <> User.USER_DOMINIO Then

                'controllo se non c'è trust su record e utente OPPURE se c'è trust e non c'è trust update incontitional su record e utente
                If Not (rowsTrustRecord Is Nothing) AndAlso rowsTrustRecord.Count > 0 Then
                    ' Trusts exist towards the record's domain but none is an update trust:
                    ' read-only.
                    If Not rowsTrustRecord.Any(Function(t) t("RELAZIONE") = 2) Then
                        isReadonly = True
                    ElseIf Not rowsTrustRecord.Any(Function(t) t("RELAZIONE") = 2 AndAlso t("CONDIZIONALE") = 0) Then
                        'altrimenti se non ho risultato senza condizione su trust di relazione 2,per utente su record allora controllo le condizioni
                        isReadonly = True
                        ' Read-only unless a condition matches; with no conditions loaded the
                        ' record stays read-only.
                        If Not (filterDatiTrust Is Nothing) Then
                            For Each rigaCondiz In filterDatiTrust.Rows
                                ' Each condition becomes a DataTable.Select filter on the record's
                                ' v-prefixed column, e.g. CONDIZ_CAMPO STATO, CONDIZ_OPERAT =,
                                ' CONDIZ_VALORE APERTO gives vSTATO='APERTO'; one matching row for
                                ' any single condition makes the record editable.
                                If dtSchedaDataTable.Select("v" + rigaCondiz("CONDIZ_CAMPO") + rigaCondiz("CONDIZ_OPERAT") + "'" + rigaCondiz("CONDIZ_VALORE") + "'").Count > 0 Then
                                    isReadonly = False
                                    Exit For
                                ElseIf dtSchedaDataTable.Columns.Contains("_OLD_v" + rigaCondiz("CONDIZ_CAMPO")) AndAlso dtSchedaDataTable.Select("_OLD_v" + rigaCondiz("CONDIZ_CAMPO") + rigaCondiz("CONDIZ_OPERAT") + "'" + rigaCondiz("CONDIZ_VALORE") + "'").Count > 0 Then
                                    isReadonly = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    ' No trust at all from the user's domain towards the record's domain:
                    ' read-only.
                    isReadonly = True
                End If
            End If

        Else
            ' Without a CRM_DOMINIO column the record carries no domain, and only an ambito whose
            ' Misto flag is set stays editable.
            If Not ambito("Misto") Then
                isReadonly = True
            End If
        End If


        Return isReadonly
    End Function
#End Region

#Region "Metodi"

#Region "Set Value FROM GUI"

#Region "Griglia"
    ''' <summary>
    ''' Returns a JSON object mapping each attribute fieldName of the ambito, brackets kept as
    ''' received, to True when the user may not edit it on the record identified by Key.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetReadOnlyFieldsUX", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetReadOnlyFieldsUX(UserSID As String, Ambito As String, Key As String) As String Implements IWcfUXManager.GetReadOnlyFieldsUX

        Dim User As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)

        If User Is Nothing Then
            Return Nothing
        End If

        Dim dtTrust As DataTable = Nothing
        ' Loads every trust row whose DOMINIO1 is the calling user's domain; IsAmbitoReadonly
        ' later narrows them to the record's domain.
        dtTrust = MyUtil.getDataTable(CommandType.Text, "DECLARE @userdom as int;select @userdom=(select USER_DOMINIO from CRM_UTENTI where USER_SID='" & User.USER_SID &
                                        "');select * from CRM_DOMINI_TRUST where DOMINIO1=@userdom", "dtUser", "Domini.vb r12", "WsSoapDranoBex", "")

        Dim dtTrustCondiz As DataTable = Nothing
        ' Conditions are fetched only when at least one conditional update trust exists, so the IN
        ' list is never empty; otherwise dtTrustCondiz stays Nothing, which IsAmbitoReadonly
        ' checks for.
        If Not (dtTrust Is Nothing) AndAlso dtTrust.AsEnumerable().Any(Function(t) t("RELAZIONE") = 2 AndAlso t("CONDIZIONALE") = 1) Then
            dtTrustCondiz = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_DOMINI_CONDIZ WHERE CONDIZ_ID_TRUST IN(" &
            String.Join(",", dtTrust.AsEnumerable().Where(Function(t) t("RELAZIONE") = 2 AndAlso t("CONDIZIONALE") = 1).Select(Function(t) t("TRUST_ID"))) & ")",
                 "dtTrustCondiz", "Scheda.ascx.vb r673", "", "")
        End If

        Dim ReadOnlyFields As New Dictionary(Of String, Boolean)
        Dim fieldName As String = ""
        Dim Modulo As String = Wcf_WsClasses.WcfUtility.getModuloByAmbito(Ambito, "", "", "")
        ' The ambito's attributes arrive as JSON rows, each read below by its fieldName and
        ' TIPOLOGIA keys.
        Dim FieldsByAmbito = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Collections.Generic.List(Of Dictionary(Of String, String)))(GetAttributiByAmbito(UserSID, Ambito, "1"))
        Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, "EXEC dbo.dsutility_getColumnInfoByModule @Modulo = '%|" & Modulo & "|%'", "ColumnInfoByModule", "WcfUtil.svc.vb r345", "", "")

        Dim dtTabelleModulo As DataTable = MyUtil.getDataTable(Data.CommandType.Text, "SELECT * FROM CRM_DEF_TABELLE_MODULI", "TabelleModuli", "WcfUtil.svc.vb r345", "", "")

        ' Attributes with TIPOLOGIA 2 are left out of the record query, and names are passed
        ' without brackets.
        Dim Fields As List(Of String) = FieldsByAmbito.Where(Function(f) f("TIPOLOGIA") <> 2).Select(Function(f) f("fieldName").Replace("[", "").Replace("]", "")).ToList()

        Dim dtMainAmbito As DataTable = wcfUtility.GetDatiByFields(UserSID, Ambito, Fields, "", 0, 0, Key, False, "", False, False)
        ' Rows(0) requires GetDatiByFields to return at least one row for Key; its CRM_DOMINIO is
        ' the record domain used in every trust check.
        Dim readDominioKey As Object = dtMainAmbito.Rows(0)("CRM_DOMINIO")


        Dim MainRowAmbito As DataRow = MyUtil.getDataTable(CommandType.Text,
                                                                    "SELECT * FROM CRM_AMBITI WHERE CodiceAmbito = '" & Replace(Ambito, "'", "''") & "'",
                                                     "dtAmbiti", "Domini.vb r12", "WsSoapDranoBex", "").Rows(0)

        Dim TabPrincipaleListAmbitoFiglio As New Dictionary(Of String, String)
        Dim TabPrincipaleListReadonlyFiglio As New Dictionary(Of String, Boolean)
        Dim tabelleModuliEditable As Object

        ' A field's table is the second-to-last dotted part once brackets are removed:
        ' [DB].[ANAG].[NOME] gives DB.ANAG.NOME, three parts, index 1, ANAG. Distinct keeps the
        ' Add below from meeting a key twice.
        For Each TabPrincipale As String In FieldsByAmbito.Select(Function(r) r("fieldName").Replace("[", "").Replace("]", "").Split(".")(r("fieldName").Replace("[", "").Replace("]", "").Split(".").Length - 2)).Distinct()
            ' Stores the child ambito of the grid tied to this table within this mixed ambito,
            ' matching the table name with and without its first character; Nothing is stored when
            ' no row matches.
            TabPrincipaleListAmbitoFiglio.Add(TabPrincipale, MyUtil.QueryScalar(CommandType.Text, "SELECT MENUGRIGLIA FROM CRM_MODULI" &
                                      " INNER JOIN TabGriglie ON CRM_MODULI.MODULO = TabGriglie.tplScheda" &
                                                                              " INNER JOIN CRM_AMBITI_MISTI ON TabGriglie.MenuGriglia = CRM_AMBITI_MISTI.AMBITO_FIGLIO" &
                                      " WHERE (TabPrincipale='" & TabPrincipale & "' OR TabPrincipale = '" & TabPrincipale.Substring(1) & "') " &
                                      " AND AMBITO_MISTO = '" & Replace(Ambito, "'", "''") & "'", "scheda.ascx.vb r374", "WsSoapDranoBex", ""))

            ' ReadonlyFromGSA is queried once per child ambito, since several tables can lead to
            ' the same child.
            If TabPrincipaleListAmbitoFiglio(TabPrincipale) IsNot Nothing AndAlso Not TabPrincipaleListReadonlyFiglio.ContainsKey(TabPrincipaleListAmbitoFiglio(TabPrincipale)) Then
                TabPrincipaleListReadonlyFiglio.Add(TabPrincipaleListAmbitoFiglio(TabPrincipale), MyUtil.QueryScalar(CommandType.Text, "SELECT ReadonlyFromGSA FROM CRM_AMBITI WHERE CODICEAMBITO='" & TabPrincipaleListAmbitoFiglio(TabPrincipale) & "'", "scheda.ascx.vb r370", "WsSoapDranoBex", ""))
            End If

            ' A child not already read-only by ReadonlyFromGSA is checked against the trusts using
            ' the main record's data and domain. Only its own CRM_AMBITI row differs, and that row
            ' matters only for the Misto flag.
            If TabPrincipaleListAmbitoFiglio(TabPrincipale) IsNot Nothing AndAlso TabPrincipaleListReadonlyFiglio.ContainsKey(TabPrincipaleListAmbitoFiglio(TabPrincipale)) AndAlso TabPrincipaleListReadonlyFiglio(TabPrincipaleListAmbitoFiglio(TabPrincipale)) = False Then
                Dim readonlyAmbito As DataRow = MyUtil.getDataTable(CommandType.Text,
                                                                    "SELECT * FROM CRM_AMBITI WHERE CodiceAmbito = '" & TabPrincipaleListAmbitoFiglio(TabPrincipale) & "'",
                                                     "dtAmbiti", "Domini.vb r12", "WsSoapDranoBex", "").Rows(0)
                TabPrincipaleListReadonlyFiglio(TabPrincipaleListAmbitoFiglio(TabPrincipale)) = IsAmbitoReadonly(User, dtMainAmbito, dtTrust, dtTrustCondiz, readonlyAmbito, readDominioKey)
            End If
            tabelleModuliEditable = dtTabelleModulo.Select("NomeTabella = '" & TabPrincipale & "' OR NomeTabella = '" & TabPrincipale.Substring(1) & "'")(0)("editablegruppimodulo")
        Next


        For Each row As Dictionary(Of String, String) In FieldsByAmbito

            fieldName = row("fieldName")

            ' Every field starts editable; Add throws if the attribute list repeats a fieldName.
            ReadOnlyFields.Add(fieldName, False)

            ' Checks run from broadest to narrowest and the first that holds wins: read-only user,
            ' ambito flagged ReadOnlyFromGSA, trust rules on the main ambito, then the child
            ' ambito of the field's table.
            If User.USER_READONLY Then
                'Utente ReadOnly
                ReadOnlyFields(fieldName) = True
            ElseIf MainRowAmbito("ReadOnlyFromGSA") = 1 Then
                'Utente ReadOnly
                ReadOnlyFields(fieldName) = True
            ElseIf IsAmbitoReadonly(User, dtMainAmbito, dtTrust, dtTrustCondiz, MainRowAmbito, readDominioKey) Then
                ' IsAmbitoReadonly gets identical arguments for every field, so this branch marks
                ' either all remaining fields or none.
                ReadOnlyFields(fieldName) = True
            Else
                ' Same table extraction as in the loop above, so the key matches those stored in
                ' TabPrincipaleListAmbitoFiglio.
                Dim tabella As String = row("fieldName").Replace("[", "").Replace("]", "").Split(".")(row("fieldName").Replace("[", "").Replace("]", "").Split(".").Length - 2)
                Dim ambitoFiglio As String = Nothing

                ' The table name is tried as is, then without its first character.
                If TabPrincipaleListAmbitoFiglio.ContainsKey(tabella) Then
                    ambitoFiglio = TabPrincipaleListAmbitoFiglio(tabella)
                ElseIf TabPrincipaleListAmbitoFiglio.ContainsKey(tabella.Substring(1)) Then
                    ambitoFiglio = TabPrincipaleListAmbitoFiglio(tabella.Substring(1))
                End If

                ' Only a resolved child ambito cached as True makes the field read-only; tables
                ' with no child ambito leave it editable.
                If TabPrincipaleListReadonlyFiglio.Count > 0 AndAlso ambitoFiglio IsNot Nothing AndAlso
                    TabPrincipaleListReadonlyFiglio.ContainsKey(ambitoFiglio) AndAlso
                    TabPrincipaleListReadonlyFiglio(ambitoFiglio) Then

                    ReadOnlyFields(fieldName) = True

                Else

                End If
            End If

        Next


        Return Newtonsoft.Json.JsonConvert.SerializeObject(ReadOnlyFields)
    End Function
#End Region

#Region "Dettaglio"
    ''' <summary>
    ''' Deletes a saved search only if its IdUtente is the calling user; returns True whether or not
    ''' a row was removed, and Nothing for an unknown SID.
    ''' </summary>
    <WebInvoke(UriTemplate:="/DeleteDettaglioSearch", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteDettaglioSearch(ByVal UserSID As String, ByVal Id As String) As Object Implements IWcfUXManager.DeleteDettaglioSearch
        Dim User As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If User Is Nothing Then
            Return Nothing
        End If

        Dim idValue As Long
        ' Id must be non-empty, not 0 and parse as a Long; only the parsed number is concatenated
        ' into the statement.
        If Not String.IsNullOrEmpty(Id) AndAlso Id <> "0" AndAlso Long.TryParse(Id, idValue) Then
            MyUtil.ExecuteSQLCommand("DELETE FROM CRM_LISTERICERCHE WHERE Id = " & idValue.ToString() & " AND IdUtente = " & User.USER_ID.ToString(),
              "SaveSearchChanges", "WCF", Data.CommandType.Text, "")

        End If

        Return True
    End Function

    ''' <summary>
    ''' Stores a user search as a CRM_LISTERICERCHE row. TypeRic 1 stores the processed SQL text;
    ''' any other value runs the query now and stores the name of an XML file holding its key
    ''' column. Returns True when the insert succeeds, False when it throws.
    ''' </summary>
    <WebInvoke(UriTemplate:="/SaveSearchChanges", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function SaveSearchChanges(UserSID As String, Ambito As String, Id As String, TypeRic As Integer, NomeRicerca As String, DescRicerca As String, ListaDomini As String, Estendi As Integer, FiltroGriglia As String, StringaParam As String) As Object Implements IWcfUXManager.SaveSearchChanges

        Dim User As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)

        If User Is Nothing Then
            Return Nothing
        End If

        Dim Modulo As String = Wcf_WsClasses.WcfUtility.getModuloByAmbito(Ambito, GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
        ' A session is built for the SID and filled with the user's data before it is handed to
        ' SqlParser in either branch.
        Dim Session As System.Web.SessionState.HttpSessionState = wcfUtil.CreateHttpContext(UserSID).Session
        Dim dtCorrente As DataTable = wsLogin.getDatiUtenteBySID(UserSID)
        wcfUtil.RiempiSessione(dtCorrente, Session)

        ' Trim removes only leading and trailing backslashes.
        StringaParam = StringaParam.Trim("\")

        Dim filtroRicerche As String = RecoverSQLSearchAndGridValue(UserSID, Ambito, StringaParam)
        ' The filter gets an " AND " prefix unless it starts with &&; an empty filter thus becomes
        ' " AND ", which both branches turn back into an empty string.
        If Not filtroRicerche.StartsWith("&&") Then filtroRicerche = " AND " & filtroRicerche

        Dim idValue As Long
        ' Editing an existing search deletes its row here and inserts a new one below, so the
        ' search gets a new Id; with Id empty or 0 only the insert runs.
        If Not String.IsNullOrEmpty(Id) AndAlso Id <> "0" AndAlso Long.TryParse(Id, idValue) Then
            MyUtil.ExecuteSQLCommand("DELETE FROM CRM_LISTERICERCHE WHERE Id = " & idValue.ToString() & " AND IdUtente = " & User.USER_ID.ToString(),
              "SaveSearchChanges", "WCF", Data.CommandType.Text, "")

        End If

        ' The grid filter and ambito travel as query-string values in the URL passed to SqlParser.
        Dim GUIAppURL As String = GridSettings.GUIAppURL & "?FILTROGRIGLIA=" & FiltroGriglia & "&VISUATAB=" & Ambito
        If TypeRic = 1 Then
            Dim SavedXMLFile As String

            Dim myFromParser As General.SqlParser = New General.SqlParser(GridSettings.SqlFileFolder, Session, True, "", 0, GUIAppURL)
            Dim strFromXmlFile As String = New General.SQLHelper().SQL(Ambito)

            If filtroRicerche.Trim().ToUpper() = "AND" Then
                filtroRicerche = ""
            End If

            ' Placeholders in the ambito's SQL template are filled before parsing, the search
            ' filter with its quotes doubled.
            strFromXmlFile = strFromXmlFile.Replace("{QFILTROGRIGLIA}", FiltroGriglia.ToString())
            strFromXmlFile = strFromXmlFile.Replace("{@FILTRORICERCHE}", filtroRicerche.ToString().Replace("'", "''"))
            ' Every quote in the whole text is doubled, so the parsed result can sit inside the
            ' quoted XMLFile value below without another Replace.
            strFromXmlFile = strFromXmlFile.Replace("'", "''")

            SavedXMLFile = myFromParser.getSqlFromString(strFromXmlFile, Nothing, Nothing, Nothing, Nothing)

            Dim sSql = "INSERT INTO CRM_LISTERICERCHE"
            sSql = sSql & "([NomeRicerca]"
            sSql = sSql & ",[DescRicerca]"
            sSql = sSql & ",[XMLFile]"
            sSql = sSql & ",[TypeRic]"
            sSql = sSql & ",[StringaParam]"
            sSql = sSql & ",[IdUtente]"
            sSql = sSql & ",[VisuaTab]"
            sSql = sSql & ",[VisuaSkd]"
            sSql = sSql & ",[FiltroGriglia]"
            sSql = sSql & ",[Filtro]"
            sSql = sSql & ",[Estendi]"
            sSql = sSql & ",[IdDomini])"
            sSql = sSql & "VALUES"
            sSql = sSql & "('" & Replace(NomeRicerca, "'", "''") & "'"
            sSql = sSql & ",'" & Replace(DescRicerca, "'", "''") & "'"
            sSql = sSql & ",'" & SavedXMLFile & "'"
            sSql = sSql & ",1"
            sSql = sSql & ",'" & Replace(StringaParam, "'", "''") & "'"
            sSql = sSql & "," & User.USER_ID.ToString()
            sSql = sSql & ",'" & Replace(Ambito, "'", "''") & "'"
            sSql = sSql & ",'" & Modulo & "'"
            sSql = sSql & ",'" & Replace(FiltroGriglia.ToString(), "'", "''") & "'"
            sSql = sSql & ",'" & Replace(filtroRicerche, "'", "''") & "'"
            sSql = sSql & "," & Estendi.ToString()
            sSql = sSql & ",'" & Replace(ListaDomini.ToString(), "'", "''") & "');"

            ' SCOPE_IDENTITY in the same batch yields the new row's Id into lastID; the caller
            ' receives only the Boolean.
            sSql = sSql & "SELECT SCOPE_IDENTITY() AS [lastID]"
            Dim lastID As Integer = -1
            Dim bResult As Boolean
            Try
                ' Any exception from the insert is logged and becomes a False result rather than a
                ' fault sent to the client.
                lastID = MyUtil.QueryScalar(CommandType.Text, sSql, "GeneraLista.aspx.vb R.165", "WCF", "")
                bResult = True

            Catch ex As Exception
                MyUtil.ScriviLog(General.General.MessageType.Errore, "BtnListaDinamica_Click", ex.Message.ToString, "GeneraLista.aspx.vb R.165", "WCF", "", "")
                bResult = False

            End Try

            Return bResult
        Else

            Dim strFilterApplication As String = ""
            Dim XMLSqlFromFile As String = ""

            Dim myFromParser As General.SqlParser = New General.SqlParser(GridSettings.SqlFileFolder, Session, True, "", 0, GUIAppURL)
            Dim strFromXmlFile As String = New General.SQLHelper().SQL(Ambito)

            If filtroRicerche.Trim().ToUpper() = "AND" Then
                filtroRicerche = ""
            End If

            strFromXmlFile = strFromXmlFile.Replace("{QFILTROGRIGLIA}", FiltroGriglia.ToString().Replace("'", "''"))
            strFromXmlFile = strFromXmlFile.Replace("{@FILTRORICERCHE}", filtroRicerche.ToString().Replace("'", "''"))
            Dim p_Sql As String = myFromParser.getSqlFromString(strFromXmlFile, Nothing, Nothing, Nothing, strFilterApplication.Replace("#%#False", "").Replace("#%#True", "").Replace("'", "''"))
            ' The query is executed now and its result kept as a snapshot, unlike the TypeRic 1
            ' branch, which stores the query text.
            Dim ds As DataSet = MyUtil.getDataSet(CommandType.Text, p_Sql, "XML", "GeneraLista.aspx.vb R.245", "WCF", "")
            Dim KeyTable As String = "CRM_CHIAVETAB"
            ' Columns are removed from the last index down so that removals don't shift columns
            ' still to visit. For example, with A, CRM_CHIAVETAB, B, B at 2 and A at 0 are
            ' removed, leaving only the key column, compared case-insensitively.
            For Subindex As Integer = (ds.Tables("XML").Columns.Count - 1) To 0 Step -1
                If (ds.Tables("XML").Columns(Subindex).ColumnName.ToUpper() <> KeyTable.ToUpper()) Then
                    ds.Tables("XML").Columns.Remove(ds.Tables("XML").Columns(Subindex).ColumnName)
                End If
            Next
            ' The file name comes from the search name plus the current time, passed through
            ' MyUtil.ReplaceString; only this name, not GUIRicPath, goes into XMLFile.
            Dim FileXMLRic As String = MyUtil.ReplaceString(NomeRicerca & Now.ToString()) & ".xml"
            ' WriteSchema writes the table schema alongside the rows, so column types are kept
            ' when the file is read back.
            ds.WriteXml(GridSettings.GUIRicPath & FileXMLRic, XmlWriteMode.WriteSchema)
            Dim sSql = "INSERT INTO CRM_LISTERICERCHE"
            sSql = sSql & "([NomeRicerca]"
            sSql = sSql & ",[DescRicerca]"
            sSql = sSql & ",[XMLFile]"
            sSql = sSql & ",[TypeRic]"
            sSql = sSql & ",[StringaParam]"
            sSql = sSql & ",[IdUtente]"
            sSql = sSql & ",[VisuaTab]"
            sSql = sSql & ",[VisuaSkd]"
            sSql = sSql & ",[FiltroGriglia]"
            sSql = sSql & ",[Filtro]"
            sSql = sSql & ",[Estendi]"
            sSql = sSql & ",[IdDomini])"
            sSql = sSql & "VALUES"
            sSql = sSql & "('" & Replace(NomeRicerca, "'", "''") & "'"
            sSql = sSql & ",'" & Replace(DescRicerca, "'", "''") & "'"
            sSql = sSql & ",'" & FileXMLRic.ToString() & "'"
            ' TypeRic 0 marks a search whose XMLFile names a stored result file.
            sSql = sSql & ",0"
            sSql = sSql & ",'" & Replace(StringaParam, "'", "''") & "'"
            sSql = sSql & "," & User.USER_ID.ToString()
            sSql = sSql & ",'" & Replace(Ambito, "'", "''") & "'"
            sSql = sSql & ",'" & Modulo & "'"
            sSql = sSql & ",'" & Replace(FiltroGriglia.ToString(), "'", "''") & "'"
            sSql = sSql & ",'" & Replace(filtroRicerche, "'", "''") & "'"
            sSql = sSql & "," & Estendi.ToString()
            sSql = sSql & ",'" & Replace(ListaDomini.ToString(), "'", "''") & "')"
            sSql = sSql & "SELECT SCOPE_IDENTITY() AS [lastID]"
            Dim lastID As Integer = -1
            Dim bResult As Boolean
            Try
                ' As in the other branch, a failed insert is logged and returned as False.
                lastID = MyUtil.QueryScalar(CommandType.Text, sSql, "GeneraLista.aspx.vb R.296", "WCF", "")
                bResult = True

            Catch ex As Exception
                MyUtil.ScriviLog(General.General.MessageType.Errore, "BtnListaConsolidata_Click", ex.Message.ToString, "GeneraLista.aspx.vb R.298", "WCF", "", "")
                bResult = False

            End Try

            Return bResult
        End If


    End Function
#End Region

#End Region

#End Region

End Class
