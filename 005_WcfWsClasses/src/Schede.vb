Imports General
Imports MongoDrake
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' Saves form ("scheda") data for an ambito and module. It picks one of several write paths: a
''' custom SQL row, a mixed ambito, a MongoConnector store, or generated INSERT/UPDATE statements on
''' relational tables. After a save it also clears caches and starts workflows. Every collaborator
''' is built around one shared ParamGriglie and one General instance.
''' </summary>
Public Class Schede
    ''' <summary>
    ''' Connection and client settings; init reads DataConn and dbTypeData from here, and every
    ''' helper service is built on this same object.
    ''' </summary>
    Private GridSettings As ParamGriglie
    ''' <summary>
    ''' Shared data-access helper; its ConnectionString and DataBase are reset to GridSettings
    ''' before each save, so all queries here go to the data database.
    ''' </summary>
    Private MyUtil As General.General
    Private wsGriglie As Griglie
    Private wsUtility As WcfUtility
    Private wsLogin As Login
    Private wsAttributi As Attributi
    ''' <summary>
    ''' Starts workflows from saveDataField's background task, which passes this Schede instance to
    ''' StartWF.
    ''' </summary>
    Public wfManager As WfPromoManager
    Public wsMan As WebSocketManager

    ''' <summary>
    ''' Builds settings from ParamGriglie's own defaults and feeds its Cliente, Server and GUIAppURL
    ''' to the utility and workflow services. init must run last, because it reads GridSettings and
    ''' MyUtil.
    ''' </summary>
    Sub New()
        GridSettings = New ParamGriglie()
        MyUtil = New General.General(GridSettings)
        wsUtility = New WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
        wfManager = New WfPromoManager(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
        Me.init()
    End Sub
    '*** 190520 ***
    Sub New(cliente As String, server As String, url As String)
        ' Same wiring as the default constructor, but the client, server and URL come from the
        ' caller and go to the settings, the utility service and the workflow manager alike.
        GridSettings = New ParamGriglie(cliente, server, url)
        MyUtil = New General.General(GridSettings)
        wsUtility = New WcfUtility(cliente, server, url)
        wfManager = New WfPromoManager(cliente, server, url)
        Me.init()
    End Sub
    ''' <summary>
    ''' Points MyUtil at the data connection, then gives Login, Griglie, Attributi and
    ''' WebSocketManager the same settings and helper. Their queries therefore share the connection
    ''' configured on the first two lines.
    ''' </summary>
    Private Sub init()
        Me.MyUtil.ConnectionString = Me.GridSettings.DataConn
        Me.MyUtil.DataBase = GridSettings.dbTypeData
        Me.wsLogin = New Login(Me.GridSettings, Me.MyUtil)
        Me.wsGriglie = New Griglie(Me.GridSettings, MyUtil)
        Me.wsAttributi = New Attributi(Me.GridSettings, Me.MyUtil)
        Me.wsMan = New WebSocketManager(Me.GridSettings)
    End Sub

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal by doubling apostrophes, e.g. l'anno
    ''' becomes l''anno. Nothing and DBNull both yield an empty string, so callers always get text
    ''' back.
    ''' </summary>
    Private Shared Function EscapeSql(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Wraps an identifier in square brackets and doubles any closing bracket, so VALORE_IT gives
    ''' [VALORE_IT] and a]b gives [a]]b]; used for column names built from field and language
    ''' suffixes.
    ''' </summary>
    Private Shared Function QuoteColumn(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Asks the dbo.GetNewContatore procedure for the next counter of the ambito and returns the
    ''' first cell of its result as text. Any exception, including an empty result where Rows(0)
    ''' fails, makes the method return an empty string.
    ''' </summary>
    Function GetNewCodice(Ambito As String) As String
        Dim DataSet As New DataTable
        Try
            DataSet = MyUtil.getDataTable(CommandType.Text, "exec dbo.GetNewContatore '" & EscapeSql(Ambito) & "'", "dtNewContatore", "Schede.vb r15", "WsSoap", "")
            Dim buff = DataSet.Rows(0).Item(0).ToString
            DataSet.Dispose()
            Return buff
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Maps the form's main key to the key of a related table. The column to read comes from the
    ''' relation between the main table and Tabella, and the column to filter on comes from the main
    ''' table's self relation. Missing relations return an "ERR:" string, which saveDataField stores
    ''' as the key value.
    ''' </summary>
    Private Function getKeyValueForTable(chiave As String, TabPrincipale As String, ambito As String, Tabella As String, UserSID As String, SessionID As String) As String
        ' trova il valore di chiave per la tabella in ingresso in base alla chiave generale della scheda in quanto potrebbe avere chiave differente.
        ' restituisce il valore della chiave per la tabella ricevuta come parametro

        Dim dtRelTable As New DataTable
        Dim KeyTableA As String
        Dim KeyTableB As String
        Dim strQuery As String
        Dim UserID As String = Me.wsLogin.getUserIdBySID(UserSID)
        Dim MyChiaveTab As String

        MyUtil.ConnectionString = Me.GridSettings.DataConn
        MyUtil.DataBase = Me.GridSettings.dbTypeData
        ' Key1 of the first relation row names the column of TabPrincipale that holds the related
        ' table's key; this value is what gets selected below.
        dtRelTable = wsUtility.getRelationTable(TabPrincipale, Tabella)
        If dtRelTable.Rows.Count > 0 Then
            KeyTableA = CType(dtRelTable.Rows(0)("Key1"), String)
        Else
            Me.MyUtil.ScriviLog(General.General.MessageType.Errore, "GetKeyValueForTable", "ERR: Nessuna Relazione identificata", "Schede.vb R.671", SessionID, "", UserID)
            Return "ERR: Nessuna Relazione identificata"
        End If
        ' The self relation supplies the column that identifies the main record, i.e. the one the
        ' incoming chiave is compared with.
        dtRelTable = wsUtility.getRelationTable(TabPrincipale, TabPrincipale)
        If dtRelTable.Rows.Count > 0 Then
            KeyTableB = CType(dtRelTable.Rows(0)("Key1"), String)
        Else
            Me.MyUtil.ScriviLog(General.General.MessageType.Errore, "GetKeyValueForTable", "ERR: Impossibile verificare l'auto relazione della tabella", "Schede.vb R.679", SessionID, "", UserID)
            Return "ERR: Impossibile verificare l'auto relazione della tabella"
        End If

        ' For example, KeyTableA=CODCLI, KeyTableB=ID and chiave=5 give SELECT CODCLI FROM
        ' TabPrincipale WHERE ID='5'; the scalar found is returned as the related table's key.
        strQuery = "SELECT " & KeyTableA & " FROM " & TabPrincipale & " WHERE " & KeyTableB & "='" & EscapeSql(chiave) & "'"
        MyChiaveTab = CType((MyUtil.QueryScalar(CommandType.Text, strQuery, "scheda.vb", "", "")), String)
        Return MyChiaveTab
    End Function
    ''' <summary>
    ''' Builds a WHERE body from keyList, which alternates column name and value, and crm_chiavetab,
    ''' the table's key columns. Key columns are walked in table order and each is matched to its
    ''' pair, so {"A","1","B","2"} with {"A","B"} gives A = '1' AND B = '2'.
    ''' </summary>
    Private Function stringKeysQuery(keyList() As String, crm_chiavetab() As String) As String
        Dim Coda = ""
        If keyList.Count > 2 Then
            For i As Integer = 0 To crm_chiavetab.Count - 1
                If i > 0 Then Coda &= " AND "
                For j As Integer = 0 To keyList.Count - 1 Step 2
                    If crm_chiavetab(i) = keyList(j) Then
                        Coda &= crm_chiavetab(i) & " = '" & EscapeSql(keyList(j + 1)) & "'"
                    End If
                Next
            Next
        Else
            ' With a single pair only the first key column is compared; if its name differs from
            ' keyList(0), the result is an empty string.
            If crm_chiavetab(0) = keyList(0) Then
                Coda &= crm_chiavetab(0) & " = '" & EscapeSql(keyList(1)) & "'"
            End If
        End If
        Return Coda
    End Function
    ''' <summary>
    ''' Joins only the values of a name/value list with underscores, so {"A","1","B","2"} becomes
    ''' 1_2. The list must hold whole pairs, since each step reads index j+1.
    ''' </summary>
    Private Function getMultiKey(keyList() As String) As String
        Dim buff = ""
        For j As Integer = 0 To keyList.Count - 1 Step 2
            If j > 0 Then buff &= "_"
            buff &= keyList(j + 1)
        Next
        Return buff
    End Function

    ''' <summary>
    ''' Fills every empty value in the name/value list with a fresh GetNewCodice result, calling it
    ''' once per blank. The array is changed in place. All entries are then re-joined with commas,
    ''' so {"A","","B","7"} becomes A,&lt;new&gt;,B,7.
    ''' </summary>
    Private Function generateAutoKey(keyList() As String, _ambito As String) As String
        Dim buff = ""
        Dim c = 0
        For j As Integer = 0 To keyList.Count - 1 Step 2
            If keyList(j + 1) = "" Then
                keyList(j + 1) = GetNewCodice(_ambito)
            End If
        Next
        buff = ""
        c = 0
        ' Joins every entry, names included, so the result keeps the same name,value,name,value
        ' shape that saveDataField later splits on commas.
        For Each Chiave As String In keyList
            If c <> 0 Then
                buff &= ","
            End If
            c += 1
            buff &= Chiave
        Next
        Return buff
    End Function
    ''' <summary>
    ''' Decides whether a key must be generated. A one-element list (the result of splitting an
    ''' empty or single key) needs one only when it is empty. Longer lists need one when any value
    ''' slot, at odd indexes, is empty, e.g. A,,B,3.
    ''' </summary>
    Private Function needGeneratedKey(keyList() As String) As Boolean
        Dim myreturn = False
        If keyList.Count < 2 Then
            If keyList(0) = "" Then myreturn = True
        Else
            For J As Integer = 1 To keyList.Count - 1 Step 2
                If keyList(J) = "" Then myreturn = True
            Next
        End If
        Return myreturn
    End Function
    ''' <summary>
    ''' Turns A,1,B,2 into '1', '2' for an INSERT VALUES list. The values stay in the key's pair
    ''' order, and that list is matched position by position with getChiaviTabella's columns, so
    ''' both must use the same column order.
    ''' </summary>
    Private Function getKeyValue(chiave As String) As String
        Dim keyList() As String = chiave.Split(",")
        Dim buff = ""
        For j As Integer = 0 To keyList.Count - 1 Step 2
            If j > 0 Then buff &= ", "
            buff &= "'" & EscapeSql(keyList(j + 1)) & "'"

        Next
        Return buff
    End Function
    ''' <summary>
    ''' Main save entry. DataToSave holds [ "TABLE.FIELD[.LANG]", value ] pairs. It returns the
    ''' saved key, an "ERR:" or accumulated error text, Nothing for an unknown user, or an empty
    ''' string. The result is empty when there is nothing to save, on the custom query and mixed
    ''' ambito paths, and when an existing record is edited without any statement error.
    ''' </summary>
    Function saveDataField(_ambito As String, _module As String, chiave As String, DataToSave As String()(), UserSID As String, SessionID As String, Optional runWF As Boolean = True) As String
        'Key passata null nel caso di campi in relazione, non è detto che sia necessaria una key nuova
        If DataToSave Is Nothing OrElse DataToSave.Count = 0 Then
            ' Empty input short-circuits before any user lookup or database access.
            Return ""
        End If

        MyUtil.ConnectionString = Me.GridSettings.DataConn
        MyUtil.DataBase = Me.GridSettings.dbTypeData

        Dim ChiaveTab As String = ""
        Dim DataArray As String()

        Dim NomeTabellaPrincipale As String
        Dim NomeTabella As String
        Dim NomeCampo As String
        Dim TabellaCollegata As String = ""
        Dim Campo As String
        Dim Tabella As String
        Dim ValoreCampo As String
        Dim ValoreChiave As String
        Dim riga As DataRow
        Dim myDic As New Dictionary(Of String, String)
        Dim Crm_ChiaveTab() As String
        Dim contatore As Integer
        Dim ModalitaSalva As String
        Dim WhereClause As String

        Dim IsAutoKey = False

        Dim dtUtente As DataTable = Me.wsLogin.getDatiUtenteBySID(UserSID)
        Dim dtChiavi As New DataTable

        Dim UserID As String

        UserID = Me.wsLogin.getUserIdBySID(UserSID)
        ' UserID is text compared with 0 numerically; a SID that resolves to user 0 stops the save
        ' with Nothing.
        If UserID = 0 Then
            Return Nothing
        End If

        ' prima di tutto verifico se la chiave è vuota
        If String.IsNullOrEmpty(chiave) Then IsAutoKey = True
        ' IsAutoKey was already decided from the raw argument; from here on chiave is never
        ' Nothing, so the Split calls below always get a string.
        If chiave Is Nothing Then chiave = ""
        ' quindi recupero le chiavi della tabella principale per determinare se è un UPDATE o un INSERT

        Dim MyDsGriglia As DataSet = wsGriglie.getDatiGrigliaByCodAndMenu("mygriglia", _ambito)
        ' dtColonne (attribute types 1 and 4 of the ambito) is the first source of field metadata
        ' in the field loop and is also handed to MongoConnector.
        Dim dtColonne As DataTable = wsAttributi.getAttributiByAmbito(_ambito, "1,4", False)
        Dim dtrelatedTables As DataTable
        Dim UpdateCache As Boolean = True

        ' Custom query rows configured for the ambito override the generic save when one of them
        ' fits the operation.
        dtrelatedTables = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI_CUSTOM_QUERY WHERE AMBITO = '" & EscapeSql(_ambito) & "'", "dsAmbitiCustomQuery", "saveDataField", "", "")

        'cerco la tabella principale
        NomeTabellaPrincipale = MyUtil.QueryScalar(CommandType.Text, "SELECT TabPrincipale FROM CRM_MODULI WHERE Modulo='" & EscapeSql(_module) & "'", "Schede.vb R.414", SessionID, "")
        Dim rowQuery As DataRow = Nothing
        If Not dtrelatedTables Is Nothing Then
            ' UPSERT always fits, INSERT only for an empty key, UPDATE only for a non-empty key;
            ' TIPO_QUERY is compared in upper case and the first fitting row in table order wins.
            rowQuery = dtrelatedTables.AsEnumerable.FirstOrDefault(Function(r) (r("TIPO_QUERY").ToString.ToUpper = "UPSERT") OrElse (r("TIPO_QUERY").ToString.ToUpper = "INSERT" AndAlso String.IsNullOrEmpty(chiave)) OrElse (r("TIPO_QUERY").ToString.ToUpper = "UPDATE" AndAlso Not String.IsNullOrEmpty(chiave)))
        End If


        If rowQuery Is Nothing Then

            Dim buff = MyDsGriglia.Tables("Griglia").Rows(0)("tipoconn")


            ' tipoconn of the ambito's grid picks the store: M delegates to the mixed ambito
            ' saver, N writes through MongoConnector, and any other value falls through to the
            ' relational SQL path.
            If buff = "M" Then
                SaveDataAmbitomisto(_ambito, _module, chiave, DataToSave, UserSID, SessionID)
            ElseIf buff = "N" Then
                ' An empty key is replaced by a new counter value before MongoConnector is called,
                ' and IsAutoKey tells it whether this is a new document.
                If String.IsNullOrEmpty(chiave) Then
                    IsAutoKey = True
                    If chiave.Split(",").Count > 1 Then
                        chiave = generateAutoKey(chiave.Split(","), _ambito)
                    Else
                        chiave = GetNewCodice(_ambito)
                    End If
                Else
                    IsAutoKey = False
                End If
                Dim db = New MongoConnector(MyDsGriglia.Tables("Griglia").Rows(0)("strconn").ToString, 0, dtColonne)
                db.SaveData(NomeTabellaPrincipale, _ambito, _module, chiave, DataToSave, IsAutoKey)
                ChiaveTab = chiave
            ElseIf buff = "W" Then
                Return "ERROR: NOT IMPLEMENTED YET"
            Else
                ' Flattens the pairs into name, value, name, value..., so the loop below reads a
                ' name at each even index and its value at the next one.
                DataArray = DataToSave.SelectMany(Function(f) f).Select(Function(f) If(IsDBNull(f), "", f)).ToArray
                ' One row per field that will be written, holding its resolved table, column,
                ' linked table, type, value, language suffix, format and the key value to use for
                ' that table.
                dtChiavi.Columns.Add("NomeTabella")
                dtChiavi.Columns.Add("NomeCampo")
                dtChiavi.Columns.Add("TabellaCollegata")
                dtChiavi.Columns.Add("IDCampo")
                dtChiavi.Columns.Add("TipoCampo")
                dtChiavi.Columns.Add("ValoreCampo")
                dtChiavi.Columns.Add("ValoreChiave")
                dtChiavi.Columns.Add("Lingua")
                dtChiavi.Columns.Add("FORMAT")
                'ci serve la chiave della tabella principale e la modalità di salvataggio. Se siamo in fase di inserimento va inserito il nuovo record.
                'recupero la chiave della tabella principale.
                If Me.needGeneratedKey(chiave.Split(",")) Then
                    ' A missing or partly blank key means a new record; the key is completed here
                    ' so the same value is used for every table insert below.
                    ModalitaSalva = "ADD"
                    If chiave.Split(",").Count > 1 Then
                        chiave = generateAutoKey(chiave.Split(","), _ambito)
                    Else
                        chiave = GetNewCodice(_ambito)
                    End If
                Else
                    If (chiave.Split(",").Count > 1) Then
                        ' A composite key is checked with the table's real key columns, e.g.
                        ' chiave A,1,B,2 becomes WHERE A = '1' AND B = '2'; a count above zero
                        ' means the record exists and is edited.
                        Crm_ChiaveTab = wsUtility.getChiaviTabella(NomeTabellaPrincipale).Split(",")
                        WhereClause = ""
                        WhereClause = Me.stringKeysQuery(chiave.Split(","), Crm_ChiaveTab)
                        Dim SqlCheck As String = "SELECT COUNT(*) FROM " & NomeTabellaPrincipale & " WHERE " & WhereClause
                        contatore = MyUtil.QueryScalar(CommandType.Text, SqlCheck, "Schede.vb r117", "WsSoap", "")
                        If contatore > 0 Then
                            ModalitaSalva = "EDIT"
                        Else
                            ModalitaSalva = "ADD"
                        End If
                    Else
                        Crm_ChiaveTab = wsUtility.getChiaviTabella(NomeTabellaPrincipale).Split(",")
                        ' A plain key is compared only with the first key column of the main
                        ' table.
                        Dim SqlCheck As String = "SELECT COUNT(*) FROM " & NomeTabellaPrincipale & " WHERE " & Crm_ChiaveTab(0) & " = '" & EscapeSql(chiave) & "'"
                        contatore = MyUtil.QueryScalar(CommandType.Text, SqlCheck, "Schede.vb r117", "WsSoap", "")
                        If contatore > 0 Then
                            ModalitaSalva = "EDIT"
                        Else
                            ModalitaSalva = "ADD"
                        End If
                    End If
                End If

                ' New records get a CRM_DOMINIO value from the user's USER_DOMINIO unless the
                ' caller sent one. It is placed on the table of the first field, so CLIENTI.NOME
                ' yields CLIENTI.CRM_DOMINIO.
                If ModalitaSalva = "ADD" AndAlso Not DataToSave.Select(Function(kv) kv(0).ToUpper).Any(Function(k) k.Contains("CRM_DOMINIO")) Then
                    ' ReDim Preserve grows the array by one slot at the end; DataArray is rebuilt
                    ' afterwards so the added pair is processed like the others.
                    ReDim Preserve DataToSave(DataToSave.Count)
                    DataToSave(DataToSave.Count - 1) = {DataToSave(0)(0).Split(".")(0) & ".CRM_DOMINIO", dtUtente.Rows(0)("USER_DOMINIO").ToString}
                    DataArray = DataToSave.SelectMany(Function(f) f).Select(Function(f) If(IsDBNull(f), "", f)).ToArray
                End If

                Dim dicChiavi As New Dictionary(Of String, String)
                ' Walks pairs two at a time. dicChiavi keeps one key value per linked table, so
                ' each linked table's key is resolved at most once per save.
                For idx As Integer = 0 To DataArray.Length - 1 Step 2

                    riga = dtChiavi.NewRow
                    NomeTabella = DataArray(idx).Split(".")(0)
                    'se la tabella per il codice è già stata interrogata non serve rifarlo
                    If myDic.ContainsKey(NomeTabella) Then
                        TabellaCollegata = myDic(NomeTabella)
                    Else
                        ' Finds the module table whose name ends with the field's table prefix and
                        ' whose pipe-separated GruppiModulo lists this module. IsEstesa DESC makes
                        ' an extended table win when several match; the result is cached in myDic
                        ' per prefix.
                        TabellaCollegata = MyUtil.QueryScalar(CommandType.Text, "SELECT NomeTabella FROM CRM_DEF_TABELLE_MODULI WHERE ('" & EscapeSql(NomeTabella) & "' LIKE '%' + NomeTabella) AND ('|' + GruppiModulo + '|' LIKE '%|" & EscapeSql(_module) & "|%') ORDER BY IsEstesa DESC", "Schede.vb r117", "WsSoap", "")
                        myDic.Add(NomeTabella, TabellaCollegata)
                    End If
                    NomeCampo = DataArray(idx).Split(".")(1)
                    Dim dtCampo As DataTable
                    ' Metadata is looked up first in the ambito's attributes, whose fieldName has
                    ' the form [TABLE.FIELD] compared in upper case; only when none match is the
                    ' stored procedure queried.
                    Dim rowsFiltered = dtColonne.AsEnumerable.Where(Function(f) "[" & NomeTabella.ToUpper & "." & NomeCampo.ToUpper & "]" = f("fieldName").ToString.ToUpper)
                    If Not rowsFiltered Is Nothing AndAlso rowsFiltered.Count > 0 Then
                        dtCampo = rowsFiltered.CopyToDataTable()
                    Else
                        dtCampo = MyUtil.getDataTable(CommandType.Text, "exec dbo.dsutility_getFieldInfoFromCodiceCampo '" & EscapeSql(NomeTabella) & "', '" & EscapeSql(TabellaCollegata) & "', '" & EscapeSql(NomeCampo) & "'", "dtNewContatore", "Schede.vb r121", "WsSoap", "")
                    End If

                    ' A field is written only if exactly one metadata row describes it; zero or
                    ' several rows leave it out of dtChiavi silently.
                    If dtCampo.Rows.Count = 1 Then
                        ' trovata una occorrenza della tabella, aggiungo i dati della riga al DataTable
                        riga("NomeTabella") = dtCampo(0)("TABELLA")
                        riga("NomeCampo") = dtCampo(0)("CODICE")
                        riga("TabellaCollegata") = TabellaCollegata
                        riga("IDCampo") = dtCampo(0)("id")
                        riga("TipoCampo") = dtCampo(0)("TIPO")
                        If dtCampo.Columns.Contains("FORMAT") Then
                            riga("FORMAT") = dtCampo(0)("FORMAT")
                        Else
                            riga("FORMAT") = ""
                        End If
                        riga("ValoreCampo") = DataArray(idx + 1)
                        If IsDBNull(riga("ValoreCampo")) OrElse String.IsNullOrEmpty(riga("ValoreCampo")) Then riga("ValoreCampo") = ""

                        ' A third name segment is a language code, e.g. T.DESCR.EN gives Lingua
                        ' _EN, later appended to the column name to write DESCR_EN.
                        If DataArray(idx).Split(".").Length = 3 Then
                            riga("Lingua") = "_" + DataArray(idx).Split(".")(2)
                        Else
                            riga("Lingua") = ""
                        End If

                        ' On insert the linked table's key is the new key itself, or for a
                        ' composite key its values joined by underscores, e.g. 1_2.
                        If ModalitaSalva = "ADD" Then
                            If chiave.Split(",").Count = 1 And Not dicChiavi.Keys.Contains(TabellaCollegata) Then
                                dicChiavi.Add(TabellaCollegata, chiave.Split(",")(0))
                            ElseIf Not dicChiavi.Keys.Contains(TabellaCollegata) Then
                                dicChiavi.Add(TabellaCollegata, Me.getMultiKey(chiave.Split(",")))
                            End If
                        Else
                            ' On edit the linked table's key is read through the table relations,
                            ' because related tables may use a different key than the main one.
                            If chiave.Split(",").Count = 1 And Not dicChiavi.Keys.Contains(TabellaCollegata) Then
                                dicChiavi.Add(TabellaCollegata, Me.getKeyValueForTable(chiave, NomeTabellaPrincipale, _ambito, TabellaCollegata, UserSID, SessionID))
                            ElseIf Not dicChiavi.Keys.Contains(TabellaCollegata) Then
                                dicChiavi.Add(TabellaCollegata, Me.getKeyValueForTable(Me.getMultiKey(chiave.Split(",")), NomeTabellaPrincipale, _ambito, TabellaCollegata, UserSID, SessionID))
                            End If

                        End If
                        ' A missing entry leaves ValoreChiave empty instead of stopping the save;
                        ' a failing Rows.Add is likewise ignored.
                        Try
                            riga("ValoreChiave") = dicChiavi(TabellaCollegata)
                        Catch ex As Exception
                            riga("ValoreChiave") = ""
                        End Try
                        Try
                            dtChiavi.Rows.Add(riga)
                        Catch ex As Exception

                        End Try

                    End If
                Next
                dtChiavi.AcceptChanges()

                ' qua si esegue il raggruppamento delle query da eseguire per anni tabella in modo da minimizzare il numero di query da eseguire in base al numero di tabelle.
                Dim groups = (From row In dtChiavi.AsEnumerable Group By key = row("NomeTabella") Into Group).Select(Function(c) c.key)
                ' groups lists each distinct table name once, in order of first appearance. myView
                ' is filtered per table below; before any filter is set, its first row is the
                ' first field row overall.
                Dim myView As New DataView(dtChiavi)
                Dim sql As String = ""
                Dim Valori As String = ""
                ' The module's attributes are used only to see whether a table defines a
                ' CRM_CHIAVETAB column before inserting into it.
                Dim ValoriAtt As DataTable = wsAttributi.getAttributiByModulo(_module)


                ' For a new record every table except CRM_ATTRIBUTI first gets a bare row holding
                ' only the key, DATAMODIFICA and UTENTEMODIFICA, so the UPDATE built later has a
                ' row to change.
                If ModalitaSalva = "ADD" Then
                    ' se non è un aggiornamento devo prima inserire il record nella tabella principale.
                    For Each tabName As String In groups.ToArray
                        'SE TABELLA = Attributo salta al successivo
                        If tabName.ToUpper = "CRM_ATTRIBUTI" Then Continue For
                        'per inserire record
                        Crm_ChiaveTab = wsUtility.getChiaviTabella(tabName).Split(",")
                        If chiave.Split(",").Count = 1 Then
                            sql = "INSERT INTO " & tabName & "(" & Crm_ChiaveTab(0).ToString & ", DATAMODIFICA, UTENTEMODIFICA) values ('" & EscapeSql(chiave.Split(",")(0)) & "', getdate()," & UserID.ToString & ")"
                        Else
                            ' A composite key also fills CRM_CHIAVETAB, taken from the first field
                            ' row's key value because myView has no filter yet.
                            sql = "INSERT INTO " & tabName & "(" & String.Join(",", Crm_ChiaveTab) & ", DATAMODIFICA, UTENTEMODIFICA, CRM_CHIAVETAB) values (" & Me.getKeyValue(chiave) & ", getdate()," & UserID.ToString & ", '" + EscapeSql(myView.Item(0)("ValoreChiave")) + "')"
                        End If
                        ' The first failed insert returns its error at once; tables inserted
                        ' earlier stay as they are.
                        If MyUtil.ExecuteSQLCommand(sql, "Schede.vb R.483", SessionID, CommandType.Text, UserID) = False Then
                            ChiaveTab = "ERR: Impossibile inserire il nuovo record.<BR> Errore: " & MyUtil.ReturnMessage.ToString
                            Return ChiaveTab
                        Else
                            If chiave.Split(",").Count = 1 Then
                                ChiaveTab = chiave
                            Else
                                ChiaveTab = Me.getMultiKey(chiave.Split(","))
                            End If
                        End If
                    Next
                End If
                Dim appAttributi As String = ""
                ' Handles each table in turn. CRM_ATTRIBUTI rows become upsert batches collected
                ' in appAttributi; every other table gets an existence check, an optional insert
                ' and one UPDATE of all its fields.
                For Each tabellaObj As Object In groups.ToArray
                    ' inizio il trattamento dei record
                    'verificare se è il caso di attributi, nel caso di attributi fare la insert di record per ogni valore a prescindere perchè può diventare complesso la segmentazione del campo.
                    Dim NomeTabellaPrincipaleLoop As String = CStr(tabellaObj)
                    ' Restricts the view to this table's field rows; Item(0) below is then the
                    ' first of them, and its ValoreChiave identifies the record.
                    myView.RowFilter = "NomeTabella='" & NomeTabellaPrincipaleLoop & "'"
                    ' a questo punto gestisco le tabelle in base all'eliminazione della tabella attributi
                    Crm_ChiaveTab = wsUtility.getChiaviTabella(NomeTabellaPrincipaleLoop).Split(",")
                    Select Case NomeTabellaPrincipaleLoop.ToUpper
                        ' Attribute values are stored one row per table, key and attribute code in
                        ' CRM_ATTRIBUTIVALORE, with the language suffix choosing the VALORE
                        ' column.
                        Case "CRM_ATTRIBUTI"
                            Dim NomeTabellaAttValore = "CRM_ATTRIBUTIVALORE"
                            For Each riga2 As DataRowView In myView
                                If Crm_ChiaveTab(0).ToString = riga2("NomeCampo").ToString Then
                                    Continue For
                                Else
                                    Campo = riga2("NomeCampo")
                                    ValoreChiave = riga2("ValoreChiave")
                                    Tabella = riga2("TabellaCollegata")
                                    ValoreCampo = riga2("ValoreCampo")
                                    'se non è un valore chiave procedo con l'inserimento nella tabella degli attributi multivalore
                                    Try

                                        ' UPDLOCK with SERIALIZABLE holds the key range until
                                        ' COMMIT, so two saves of the same attribute cannot both
                                        ' find zero rows and both reach the INSERT.
                                        appAttributi &= "BEGIN TRANSACTION " & vbCrLf
                                        appAttributi &= "UPDATE CRM_ATTRIBUTIVALORE WITH (UPDLOCK, SERIALIZABLE) SET " & QuoteColumn("VALORE" & riga2("Lingua").ToString) & " = '" & ValoreCampo.ToString.Replace("'", "''") & "' WHERE (TABELLA = '" & EscapeSql(Tabella) & "') AND (CHIAVETAB = '" & EscapeSql(ValoreChiave) & "') AND (CODATTRIB = '" & EscapeSql(Campo) & "');" & vbCrLf
                                        appAttributi &= "IF @@ROWCOUNT = 0" & vbCrLf
                                        appAttributi &= "BEGIN" & vbCrLf
                                        appAttributi &= "INSERT INTO CRM_ATTRIBUTIVALORE (TABELLA, CHIAVETAB, CODATTRIB, " & QuoteColumn("VALORE" & riga2("Lingua").ToString) & ") VALUES ('" & EscapeSql(Tabella) & "','" & EscapeSql(ValoreChiave) & "','" & EscapeSql(Campo) & "','" & ValoreCampo.ToString.Replace("'", "''") & "');" & vbCrLf
                                        appAttributi &= "END" & vbCrLf
                                        appAttributi &= "COMMIT TRANSACTION " & vbCrLf

                                    Catch ex As Exception
                                        ChiaveTab &= "ERR: " & ex.Message & "<br/>"
                                    End Try
                                End If
                            Next
                            ' Skips the COUNT, INSERT and UPDATE steps, which apply only to
                            ' ordinary tables; the batch runs once after the loop.
                            Continue For
                        Case Else
                            sql = "SELECT COUNT(*) FROM " & NomeTabellaPrincipaleLoop & " WHERE "
                    End Select
                    ' A table with a multi-column key is looked up by its CRM_CHIAVETAB column, a
                    ' single-key table by its own key column.
                    If Crm_ChiaveTab.Count > 1 Then
                        sql &= "CRM_CHIAVETAB ='" & EscapeSql(myView.Item(0)("ValoreChiave")) & "'"
                    Else
                        sql &= Crm_ChiaveTab(0) & "='" & EscapeSql(myView.Item(0)("ValoreChiave")) & "'"
                    End If

                    Dim ris As Integer = Me.MyUtil.QueryScalar(CommandType.Text, sql, "Schede.vb R.548", SessionID, UserID)
                    ' A table still lacking the row gets one here. This covers edits of records
                    ' whose related table has no row yet.
                    If ris = 0 Then
                        ' se non esiste il record, lo inserisco
                        Crm_ChiaveTab = wsUtility.getChiaviTabella(NomeTabellaPrincipaleLoop).Split(",")
                        ' CRM_CHIAVETAB is written only if the module's attributes list that
                        ' column for this table.
                        Dim HasCRM_CHIAVETAB = ValoriAtt.AsEnumerable.Any(Function(c) c("TABELLA").ToString.ToUpper = NomeTabellaPrincipaleLoop.ToString.ToUpper AndAlso c("CODICE").ToString.ToUpper = "CRM_CHIAVETAB")
                        If chiave.Split(",").Count = 1 Then
                            ' A single-key insert stores chiave itself, while the lookup above
                            ' used the linked table's ValoreChiave.
                            sql = "INSERT INTO " & NomeTabellaPrincipaleLoop & "(" & Crm_ChiaveTab(0).ToString & ", DATAMODIFICA, UTENTEMODIFICA" & IIf(HasCRM_CHIAVETAB, ", CRM_CHIAVETAB", "") & ") values ('" & EscapeSql(chiave) & "', getdate()," & UserID.ToString & IIf(HasCRM_CHIAVETAB, ", '" + EscapeSql(myView.Item(0)("ValoreChiave")) + "'", "") & ")"
                        Else
                            sql = "INSERT INTO " & NomeTabellaPrincipaleLoop & "(" & String.Join(",", Crm_ChiaveTab) & ", DATAMODIFICA, UTENTEMODIFICA" & IIf(HasCRM_CHIAVETAB, ", CRM_CHIAVETAB", "") & ") values (" & Me.getKeyValue(chiave) & ", getdate()," & UserID.ToString & IIf(HasCRM_CHIAVETAB, ", '" + EscapeSql(myView.Item(0)("ValoreChiave")) + "'", "") & ")"
                        End If

                        If MyUtil.ExecuteSQLCommand(sql, "Schede.vb R.555", SessionID, CommandType.Text, UserID) = False Then
                            ChiaveTab = "ERR: Impossibile inserire il record nella tabella " & NomeTabellaPrincipaleLoop & ".<BR> Errore: " & MyUtil.ReturnMessage.ToString
                            Return ChiaveTab
                        End If
                        ris = 1
                    End If
                    'querone finale
                    'aggiunto conteggio dei campi prima di concatenare
                    Dim contatoreColonneDB = 0
                    ' Colonne maps each column of this table that appears in the form to its
                    ' sp_help Length, compared without case, for truncating text values.
                    Dim contatoreColonneScheda = 0
                    Dim Colonne = New Hashtable(StringComparer.OrdinalIgnoreCase)
                    ' sp_help returns several result sets; the second (Tables(1)) holds one row
                    ' per column with Column_name and Length.
                    Dim rsDatiCamp As DataSet = MyUtil.getDataSet(CommandType.Text, "EXEC sys.sp_help @objname='" & EscapeSql(NomeTabellaPrincipaleLoop) & "'", "Len", "Scheda.vb R.570", SessionID, UserID)
                    For Each rigadati As DataRowView In myView
                        For h = 0 To rsDatiCamp.Tables(1).Rows.Count - 1
                            'ha errore nel controllo perchè per un tipo di data viene convertita in maiuscolo e nell'altra no.
                            If rsDatiCamp.Tables(1).Rows(h)("Column_name").ToString.ToUpper = rigadati("NomeCampo").ToString.ToUpper Then
                                If Not Colonne.ContainsKey(rsDatiCamp.Tables(1).Rows(h)("Column_name").ToString) Then
                                    Colonne.Add(rsDatiCamp.Tables(1).Rows(h)("Column_name").ToString, rsDatiCamp.Tables(1).Rows(h)("Length").ToString)
                                    contatoreColonneDB = contatoreColonneDB + 1
                                End If
                            End If
                        Next
                    Next

                    ' Builds one UPDATE for all of the table's fields; each written assignment is
                    ' followed by a comma, and the last comma is removed afterwards.
                    sql = "UPDATE " & NomeTabellaPrincipaleLoop & " SET "
                    Valori = ""
                    For Each rowDetails As DataRowView In myView
                        Dim EscapeDoubleApex = False
                        ' The key column is never set by the UPDATE, since it identifies the row.
                        If Crm_ChiaveTab(0).ToString = rowDetails("NomeCampo").ToString Then
                            Continue For
                        Else
                            Dim tmpValore As String
                            Select Case rowDetails("TipoCampo").ToString
                                Case "VARCHAR", "TEXT", "CHAR"
                                    'verficare inserimento valori primary key.
                                    If Colonne.Item(rowDetails("NomeCampo").ToString) = "-1" Then
                                        ' A Length of -1 marks a (max) column and the value is
                                        ' kept whole; otherwise Left cuts it after quotes are
                                        ' doubled, e.g. Length 5 turns abcdefg into abcde.
                                        tmpValore = rowDetails("ValoreCampo").ToString.Replace("'", "''")
                                    Else
                                        tmpValore = Left(rowDetails("ValoreCampo").ToString.Replace("'", "''"), Colonne.Item(rowDetails("NomeCampo").ToString))
                                    End If

                                    If Not String.IsNullOrEmpty(rowDetails("FORMAT")) Then

                                        ' Fields whose FORMAT is PSW are stored through
                                        ' EncryptPassword, applied after truncation.
                                        If rowDetails("FORMAT") = "PSW" Then   ' libreria password
                                            tmpValore = Me.MyUtil.EncryptPassword(tmpValore, "Schede.vb R.604", SessionID)
                                        End If
                                    End If

                                    Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "='" & tmpValore & "'"
                                Case "INT"
                                    tmpValore = rowDetails("ValoreCampo")
                                    ' Boolean text maps to 0 and 1, so true writes [FLAG]=1. A
                                    ' number is written unquoted with any comma turned into a dot,
                                    ' the text NULL writes null, and anything else writes nothing
                                    ' for the field.
                                    If tmpValore.ToUpper = "FALSE" Then
                                        tmpValore = "0"
                                    ElseIf tmpValore.ToUpper = "TRUE" Then
                                        tmpValore = "1"
                                    End If
                                    Dim MyOutput As Decimal

                                    If Decimal.TryParse(tmpValore, MyOutput) Then
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "=" & MyOutput.ToString.Replace(",", ".") & ""
                                    ElseIf tmpValore.ToUpper = "NULL" Then
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "=null"
                                    Else
                                        EscapeDoubleApex = True
                                    End If
                                Case "DECIMAL"
                                    tmpValore = rowDetails("ValoreCampo")
                                    Dim MyOutput As Decimal

                                    If Decimal.TryParse(tmpValore, MyOutput) Then
                                        ' Decimals are parsed for validation but written quoted
                                        ' from the original text with commas turned into dots,
                                        ' e.g. 3,5 becomes '3.5'.
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "='" & Replace(tmpValore, ",", ".") & "'"
                                    ElseIf tmpValore.ToUpper = "NULL" Then
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "=null"
                                    Else
                                        EscapeDoubleApex = True
                                    End If
                                Case "DATE"
                                    If rowDetails("ValoreCampo") = "" Then
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "=null"
                                    Else
                                        ' Non-empty values are converted to Date by VB's string
                                        ' conversion and sent as year-month-day with CONVERT style
                                        ' 120; an empty string writes null.
                                        Dim MyDate As Date = rowDetails("ValoreCampo")
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "=CONVERT(datetime, '" & MyDate.Year.ToString & "-" & MyDate.Month.ToString & "-" & MyDate.Day.ToString & "', 120)"
                                    End If
                                Case "DATETIME"
                                    If rowDetails("ValoreCampo") = "" Then
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "=null"
                                    Else
                                        Dim MyDate As Date = rowDetails("ValoreCampo")
                                        Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "=CONVERT(datetime, '" & MyDate.Year.ToString & "-" & MyDate.Month.ToString & "-" & MyDate.Day.ToString & " " & MyDate.Hour.ToString & ":" & MyDate.Minute.ToString & ":" & MyDate.Second.ToString & "', 120)"
                                    End If
                                Case Else

                                    If Colonne.Item(rowDetails("NomeCampo").ToString) = "-1" Then
                                        tmpValore = rowDetails("ValoreCampo").Replace("'", "''")
                                    Else
                                        tmpValore = Left(rowDetails("ValoreCampo").Replace("'", "''"), Colonne.Item(rowDetails("NomeCampo").ToString))
                                    End If
                                    Valori &= QuoteColumn(rowDetails("NomeCampo").ToString & rowDetails("Lingua").ToString) & "='" & tmpValore & "'"
                            End Select
                            ' EscapeDoubleApex marks a value that wrote no assignment, so no comma
                            ' is added for it.
                            If Not EscapeDoubleApex Then
                                If Valori.Length > 0 Then
                                    Valori &= ","
                                End If
                            End If
                            contatoreColonneScheda += 1
                        End If
                    Next
                    If Not String.IsNullOrEmpty(Valori) Then
                        ' Drops the single trailing comma left by the last written assignment.
                        Valori = Valori.Substring(0, Valori.Length - 1)
                    End If

                    ' A table with no writable fields (for example only its key) gets no UPDATE
                    ' and no modification tracking.
                    If Valori.Length > 0 Then
                        sql &= Valori & " WHERE "

                        If Crm_ChiaveTab.Count > 1 Then
                            sql &= "CRM_CHIAVETAB ='" & EscapeSql(myView.Item(0)("ValoreChiave")) & "'"
                        Else
                            sql &= Crm_ChiaveTab(0) & "='" & EscapeSql(myView.Item(0)("ValoreChiave")) & "'"
                        End If

                        MyUtil.ExecuteSQLCommand(sql, "Schede.vb R.633", SessionID, CommandType.Text, UserID)

                        ' Any message from the helper is appended to the returned text; only a run
                        ' without a message records per-field modification data.
                        If MyUtil.ReturnMessage.Length > 0 Then
                            ChiaveTab &= MyUtil.ReturnMessage & "<br/>"
                        Else 'AGGIORNAMENTO DATA UPDATE
                            For Each rowQ As DataRowView In myView
                                Campo = rowQ("NomeCampo")
                                ' Tracking uses the main key, with a composite key's values joined
                                ' by underscores, and the linked table of each field.
                                If chiave.Split(",").Count = 1 Then
                                    ValoreChiave = chiave.Replace(",", "_")
                                Else
                                    ValoreChiave = Me.getMultiKey(chiave.Split(",")).Replace(",", "_")
                                End If
                                Tabella = rowQ("TabellaCollegata")
                                ValoreCampo = rowQ("ValoreCampo")
                                AggiornaDataUpdate(Tabella, Campo, ValoreChiave, UserID)
                            Next
                        End If

                    End If
                Next

                ' All attribute upserts built above run together here in a single call.
                If appAttributi <> "" Then
                    MyUtil.ExecuteSQLCommand(appAttributi, "Schede.vb r597", "WsSoap", CommandType.Text, "")
                End If
            End If

            ' qua gestire le cache
            Dim cacheCampi = (From kv In DataToSave Select kv(0)).ToList()
            ' Field names and values are taken from DataToSave. On the relational path this
            ' already includes any CRM_DOMINIO pair added for a new record.
            Dim cacheValori = (From kv In DataToSave Select kv(1)).ToList()
            ' DRAKEDATA_<ambito> holds cached data tables for the ambito. UpdateCache stays True,
            ' so each entry is removed and rebuilt on next use instead of being patched.
            Dim DRAKEDATA = CacheManager.GetCacheContainer("DRAKEDATA_" & _ambito)
            Dim AmbitiKeys = DRAKEDATA.Keys.ToList()

            ' Walks a snapshot of the keys from the end, so removals do not disturb the positions
            ' still to be visited.
            For Index As Integer = DRAKEDATA.Keys.Count - 1 To 0 Step -1
                Dim cacheKey = AmbitiKeys(Index)
                If IsAutoKey = True Or UpdateCache = True Then
                    Dim removedItem As Object = Nothing
                    DRAKEDATA.TryRemove(cacheKey, removedItem)
                Else
                    Dim dt = DirectCast(DRAKEDATA(cacheKey).Item, DataTable)
                    Dim rows = dt.AsEnumerable().Where(Function(r) r("CRM_CHIAVETAB") = chiave)
                    If rows.Any Then
                        Dim myRow = rows.First
                        For pos = 0 To cacheCampi.Count - 1
                            Dim campoCache As String = cacheCampi(pos)
                            Dim valoreCache As String = cacheValori(pos)
                            If dt.Columns.Contains(campoCache) Then
                                myRow(campoCache) = valoreCache
                            End If
                        Next
                    End If
                End If
            Next
            ' Ambiti listed in CRM_AMBITI_CACHE as linked to this one also lose their cache,
            ' because their data can depend on what was just saved.
            Dim dtCache = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI_CACHE WHERE AMBITO_MAIN = '" & EscapeSql(_ambito) & "'", "dtCacheAmbiti", "Schede.vb r685", SessionID, UserID)
            If Not dtCache Is Nothing AndAlso dtCache.Rows.Count > 0 Then
                'elimino la variabile di sessione Ambito collegato
                For Each RowCacheAmbiti In dtCache.Rows
                    CacheManager.RemoveCacheItem("DRAKEDATA_" & RowCacheAmbiti("AMBITO_LINKED").ToString)
                Next
            End If

            Try
                If runWF Then
                    Dim evento As String = ""
                    If IsAutoKey Then
                        evento = "I"
                    Else
                        evento = "U"
                    End If
                    ' Reads the workflows registered for this ambito and event, with their JSON
                    ' parameters.
                    Dim dtWf As DataTable = wsUtility.GetDatiByFields(UserSID, "WFEVENTI", New List(Of String) From {"vCRM_WORKFLOWEVENTI._JsonParametri", "vCRM_WORKFLOWEVENTI._Workflow"}, " AND _Ambito = ''" & _ambito & "'' AND _Evento = ''" & evento & "''", 0, 0, "", False, "", False, True)
                    If dtWf IsNot Nothing Then
                        ' Workflows start in a background task; the surrounding Try only covers
                        ' the query and scheduling, and the save result is returned without
                        ' waiting.
                        Task.Run(Sub()
                                     Dim parametri As New Dictionary(Of String, String)
                                     Dim jsonDict As Dictionary(Of String, Object)
                                     Dim workflows As List(Of String)
                                     For Each rowWf As DataRow In dtWf.Rows
                                         If Not String.IsNullOrEmpty(rowWf("vCRM_WORKFLOWEVENTI._JsonParametri").ToString) Then
                                             jsonDict = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(CStr(rowWf("vCRM_WORKFLOWEVENTI._JsonParametri")))
                                             For Each kvp As KeyValuePair(Of String, Object) In jsonDict
                                                 ' Parameters from all rows are merged and the first
                                                 ' row that defines a name wins; CrmChiavetab is then
                                                 ' always set to the saved key.
                                                 If Not parametri.ContainsKey(kvp.Key) Then parametri(kvp.Key) = kvp.Value.ToString
                                             Next
                                         End If
                                     Next
                                     parametri("CrmChiavetab") = chiave.ToString
                                     ' Only the text before the first semicolon of each _Workflow
                                     ' value is used as the workflow name.
                                     workflows = (From wf In dtWf.AsEnumerable Select wf("vCRM_WORKFLOWEVENTI._Workflow").ToString.Split(";")(0)).ToList
                                     If workflows.Count > 0 Then wfManager.StartWF(UserSID, Me, JsonConvert.SerializeObject(parametri), workflows, False, False)
                                 End Sub)
                    End If
                End If
            Catch ex As Exception
            End Try

        Else
            'richiamo query custom e faccio replace parametri
            Dim myQuery = rowQuery.Item("SQL_QUERY").ToString()
            ' ESCAPE_CHAR wraps each substituted value and any occurrence of it inside the value
            ' becomes ESCAPE_WITH. With ' and '' the value l'a is inserted as 'l''a'.
            Dim charEscape = rowQuery.Item("ESCAPE_CHAR")
            Dim replaceWith = rowQuery.Item("ESCAPE_WITH")
            ' Placeholders look like {TABLE.FIELD}; they are collected before any replacement, and
            ' {KEY} does not match this pattern.
            Dim matches As MatchCollection = Regex.Matches(myQuery, "\{\w+\.\w+\}")
            Dim escapeKey As String = ""
            Dim myParams As New Dictionary(Of String, Object)
            ' Dictionary.Add throws if the same field name appears twice in DataToSave.
            For idx As Integer = 0 To DataToSave.Length - 1
                myParams.Add(DataToSave(idx)(0), DataToSave(idx)(1))
            Next
            ' {KEY} receives the apostrophe-escaped key and no surrounding quotes, so the stored
            ' query supplies its own quoting.
            myQuery = myQuery.Replace("{KEY}", EscapeSql(chiave))
            For Each m As Match In matches
                escapeKey = m.Value.Replace("{", "").Replace("}", "").ToUpper
                Dim kval = (From keyVal In myParams.AsEnumerable Where keyVal.Key.ToUpper = escapeKey).ToArray
                If kval.Count > 0 Then
                    Dim kf = kval.First
                    ' Matching is case-insensitive; Replace changes every occurrence of that
                    ' placeholder at once.
                    myQuery = myQuery.Replace(m.Value, charEscape & kf.Value.ToString.Replace(charEscape, replaceWith) & charEscape)
                Else
                    ' An unmatched placeholder becomes its upper-case name without braces when a
                    ' key exists, e.g. {t.f} becomes T.F, and the word NULL otherwise.
                    myQuery = myQuery.Replace(m.Value, IIf(Not String.IsNullOrEmpty(chiave), escapeKey, "NULL"))
                End If
            Next

            Dim dbtype = MyDsGriglia.Tables("Griglia").Rows(0)("tipoconn")
            ' Grids of type W send the query to the GetWData web service along with their
            ' connection string and database type, and other types run it on the local connection.
            If dbtype = "W" Then
                Dim myService As New wsGetWData.GetWData
                myService.Url = My.Settings.Wcf_WsClasses_wsGetWData_GetWData
                'gestire il caso in cui la tabella sia in un database diverso.eseguire WS passando stringa connessione
                If CType(MyDsGriglia.Tables("Griglia").Rows(0)("tipodb"), Integer) = -1 Then
                    ' With tipodb -1, a JSON object before the first pipe of strconn may carry a
                    ' url that replaces the configured service address.
                    If MyDsGriglia.Tables("Griglia").Rows(0)("strconn").Split("|")(0).ToString.StartsWith("{") Then
                        Dim ws As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim myP = ws.Deserialize(Of Dictionary(Of String, String))(MyDsGriglia.Tables("Griglia").Rows(0)("strconn").Split("|")(0))
                        myService.Url = IIf(myP.ContainsKey("url"), myP("url"), myService.Url)
                    End If
                Else
                    If MyDsGriglia.Tables("Griglia").Rows(0)("strconn").Split("|")(0).ToString.ToUpper.StartsWith("HTTP://") Then myService.Url = MyDsGriglia.Tables("Griglia").Rows(0)("strconn").Split("|")(0).ToString
                End If

                ' The timeout is in milliseconds, so 300000 allows five minutes.
                myService.Timeout = 300000
                myService.WExecuteSQLCommand(myQuery, MyDsGriglia.Tables("Griglia").Rows(0)("strconn"), MyDsGriglia.Tables("Griglia").Rows(0)("tipodb"))

            Else
                MyUtil.ExecuteSQLCommand(myQuery, "Schede.vb r911", "", CommandType.Text, "")
            End If

        End If

        Return ChiaveTab

    End Function
    ''' <summary>
    ''' Saves one row of a multi-matrix attribute. Chiave is "parentKey|rowId" with 0 meaning a new
    ''' row, and CodMatriciale is "NAME_attributeId". DatiDaSalvare alternates "x.field" and value,
    ''' separated by pipes. Returns the row id, Nothing for malformed input, or an empty string on
    ''' any exception.
    ''' </summary>
    Function saveDataMatr(UserSID As String, CodMatriciale As String, Chiave As String, DatiDaSalvare As String) As String
        ' la chiave è stringa e contiene la chiave della tabella padre e la chiave per l'attributo multimatriciale
        ' nella forma NomeTabella_CodCanpo Es: APPUNTI_87
        ' il valore dei dati da salvare è una lista a due a due di [campo].[nomecampo]|[valorecampo]

        Dim myAtt As New DataTable
        Dim myID As Integer
        Dim CampiTabPerAtt As Integer
        Dim mysql As String
        Dim ChiavePadre As String
        Dim ChiaveMatr As String
        Dim CampoAtt As String
        Dim ValoreAtt As String
        Dim InsertAttMatrCodPadre As String
        Dim InsertAttMatrValori As String
        Dim NomeTabella As String
        Dim CodAttrib As String

        Dim UserID As Integer = Me.wsLogin.getUserIdBySID(UserSID)
        Try

            MyUtil.ConnectionString = Me.GridSettings.DataConn
            MyUtil.DataBase = Me.GridSettings.dbTypeData


            ' Anything other than exactly two pipe-separated parts is rejected before any query
            ' runs.
            If Chiave.Split("|").Count <> 2 Then
                Return Nothing
            End If
            ' A trailing pipe is dropped so that, for example, a.F|1| counts as two elements, then
            ' an odd count is rejected.
            If DatiDaSalvare.EndsWith("|") Then
                DatiDaSalvare = DatiDaSalvare.Substring(0, DatiDaSalvare.Length - 1)
            End If
            ' faccio un primo controllo che i dati da salvare abbiano un numeor pari di elementi
            If DatiDaSalvare.Split("|").Count Mod 2 <> 0 Then
                Return Nothing
            End If

            ' individuo il codice dell'attributo per le multimatriciali dentro la stringa CodMatriciale che viene passata in formato NOMETABELLA_CODICEATTRIB

            myID = CodMatriciale.Split("_")(1)
            'carico il datatable contenente la definizione del campo
            myAtt = wsAttributi.getAttributo(myID)
            ' The attribute id is the segment after the first underscore, so APPUNTI_87 gives 87;
            ' the attribute must resolve to exactly one definition row.
            If Not myAtt Is Nothing AndAlso myAtt.Rows.Count <> 1 Then
                Return Nothing
            End If

            NomeTabella = myAtt.Rows(0).Item("TABELLA")
            CodAttrib = myAtt.Rows(0).Item("CODICE")

            ' a questo punto ho tutte le informazioni da inserire per la multimatriciale
            ChiavePadre = Chiave.Split("|")(0)
            ChiaveMatr = Chiave.Split("|")(1)

            ' A row id of 0 creates the parent row in CRM_ATTRIBUTI_CODPADRE; SCOPE_IDENTITY
            ' returns its new identity, which becomes the row id.
            If ChiaveMatr = 0 Then
                ' se è zero è un inserimento nuovo. Devo inserire in CRM_ATTRIBUTI_CODPADRE il record con la nuova chiave e leggere l'ID
                InsertAttMatrCodPadre = "INSERT INTO CRM_ATTRIBUTI_CODPADRE (TABELLA, CHIAVETAB, CODATTRIBPADRE) VALUES ('" & EscapeSql(NomeTabella) & "', '" & EscapeSql(ChiavePadre) & "', '" & EscapeSql(CodAttrib) & "'); SELECT SCOPE_IDENTITY();"
                ChiaveMatr = MyUtil.QueryScalar(CommandType.Text, InsertAttMatrCodPadre, "WcfDatiInLingua.svc.vb r806", "", "")
            End If
            ' qua ho ottenuto l'ID della matriciale da inserire in CRM_ATTRIBUTIMATVALORE

            If ChiaveMatr Is Nothing Then
                Return Nothing
            End If

            ' Steps over name/value pairs; the field code is the part after the first dot of each
            ' name.
            For i As Integer = 0 To DatiDaSalvare.Split("|").Count - 2 Step 2
                CampoAtt = DatiDaSalvare.Split("|")(i).Split(".")(1)
                ValoreAtt = DatiDaSalvare.Split("|")(i + 1).ToString
                ' SELECT @@ROWCOUNT reports whether the UPDATE touched a cell; zero leads to an
                ' INSERT with PROGRESSIVO 0.
                mysql = "UPDATE CRM_ATTRIBUTIMATVALORE SET VALORE='" & ValoreAtt.Replace("'", "''") & "' WHERE Codice='" & EscapeSql(ChiaveMatr) & "' AND CodAttrib='" & EscapeSql(CampoAtt) & "'; SELECT @@ROWCOUNT;"
                CampiTabPerAtt = MyUtil.QueryScalar(CommandType.Text, mysql, "WcfDataManager.svc.vb r138", "", "")
                If CampiTabPerAtt = 0 Then
                    InsertAttMatrValori = "INSERT INTO CRM_ATTRIBUTIMATVALORE (TABELLA, CHIAVETAB, CODATTRIBPADRE, CODICE, PROGRESSIVO, CODATTRIB, VALORE) VALUES ('" & EscapeSql(NomeTabella) & "','" & EscapeSql(ChiavePadre) & "','" & EscapeSql(CodAttrib) & "','" & EscapeSql(ChiaveMatr) & "',0 ,'" & EscapeSql(CampoAtt) & "','" & ValoreAtt.Replace("'", "''") & "')"
                    MyUtil.ExecuteSQLCommand(InsertAttMatrValori, "Schede.vb R.2719", "WsDranoBex", CommandType.Text, UserID.ToString)
                End If
                ' Each saved cell also stamps modification data on the parent record.
                AggiornaDataUpdate(NomeTabella, CampoAtt, ChiavePadre, UserID.ToString)
            Next

            myAtt.Dispose()
            Return ChiaveMatr
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Records who changed a field and when. It replaces the CRM_UPDATE_DATA_FIELD row for table,
    ''' field and key, then stamps UTENTEMODIFICA and DATAMODIFICA on the table row whose
    ''' CRM_CHIAVETAB equals the key. Returns OK unless a call throws; the helper's Boolean results
    ''' are not checked.
    ''' </summary>
    Function AggiornaDataUpdate(Tabella As String, Campo As String, Chiave As String, UserID As String) As String
        Try
            ' Deleting first leaves at most one tracking row per table, field and key, which
            ' always reflects the latest change.
            MyUtil.ExecuteSQLCommand("DELETE FROM CRM_UPDATE_DATA_FIELD WHERE (TABELLA = '" & EscapeSql(Tabella) & "') AND (CAMPO = '" & EscapeSql(Campo) & "') AND (CHIAVECRM = '" & EscapeSql(Chiave) & "')", "Schede.vb r655", "WsSoap", CommandType.Text, "")
            MyUtil.ExecuteSQLCommand("INSERT INTO CRM_UPDATE_DATA_FIELD (TABELLA, CAMPO, CHIAVECRM, UTENTEMODIFICA, DATAMODIFICA) VALUES ('" & EscapeSql(Tabella) & "','" & EscapeSql(Campo) & "','" & EscapeSql(Chiave) & "','" & EscapeSql(UserID) & "', getdate())", "Schede.vb r656", "WsSoap", CommandType.Text, "")
            MyUtil.ExecuteSQLCommand("UPDATE " & Tabella & " SET UTENTEMODIFICA = '" & EscapeSql(UserID) & "', DATAMODIFICA=GETDATE() WHERE CRM_CHIAVETAB='" & EscapeSql(Chiave) & "'", "Schede.vb r657", "WsSoap", CommandType.Text, "")
            Return "OK"
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Splits a mixed ambito save into saves of its child ambiti, in ORDINE order. Field names here
    ''' have three parts, "ambito.TABLE.FIELD"; the ambito part selects the child and the rest is
    ''' passed on as a normal field name.
    ''' </summary>
    Private Sub SaveDataAmbitomisto(_ambito As String, _module As String, chiave As String, DataToSave As String()(), UserSID As String, SessionID As String)
        'DataToSave|Ambito.nomeCampo
        Dim _tabelle = MyUtil.getDataTable(CommandType.Text, "SELECT AMBITO_FIGLIO,CAMPO_AMBITO_1,CAMPO_AMBITO_2, ORDINE FROM CRM_AMBITI_MISTI LEFT JOIN CRM_AMBITI_MISTI_JOIN ON CRM_AMBITI_MISTI.ID = CRM_AMBITI_MISTI_JOIN.IDPADRE WHERE AMBITO_MISTO = '" & EscapeSql(_ambito) & "' ORDER BY ORDINE", "dtAmbitoMisto", "Schede.vb", SessionID, "")
        Dim pkList = From r As DataRow In _tabelle Where Not IsDBNull(r("CAMPO_AMBITO_1")) Select New With {.CampoAmbito = r("CAMPO_AMBITO_1")}
        ' Key fields of the mixed ambito, in order; their position must match the parts of a
        ' non-empty chiave.
        Dim relKeys = MyUtil.getDataTable(CommandType.Text, "SELECT CAMPO FROM CRM_AMBITI_MISTI_KEY WHERE AMBITO = '" & EscapeSql(_ambito) & "' ORDER BY ORDINE", "dtKeys", "Schede.vb r679", "", "")
        Dim keyList = (From r As DataRow In relKeys Select New With {.Ambito = r("CAMPO").split(".")(0), .Campo = r("CAMPO").split(".")(1) & "." & r("CAMPO").split(".")(2)}).ToList()
        Dim ambitiDaSalvare As New Dictionary(Of String, List(Of String()))
        Dim myKeys As New Dictionary(Of String, String)
        ' Distinct child ambito and ORDINE pairs, sorted so children are saved in their configured
        ' order.
        Dim ambitiList = (From r As DataRow In _tabelle Select New With {Key .Ambito = r("AMBITO_FIGLIO"), Key .Ordine = r("ORDINE")} Distinct).OrderBy(Function(r) r.Ordine).ToList()

        Dim myAm As String
        ' Entries with an empty name are skipped; each other pair goes to its child ambito, e.g.
        ' ORD.TESTATA.NUMERO goes to ORD as TESTATA.NUMERO.
        For i As Integer = 0 To DataToSave.Length - 1
            If DataToSave(i)(0) <> "" Then
                myAm = DataToSave(i)(0).Split(".")(0)
                If Not ambitiDaSalvare.ContainsKey(myAm) Then
                    ambitiDaSalvare.Add(myAm, New List(Of String()))
                End If
                ambitiDaSalvare(myAm).Add({DataToSave(i)(0).Split(".")(1) & "." & DataToSave(i)(0).Split(".")(2), DataToSave(i)(1)})
            End If
        Next

        ' Without a key every key field starts empty, so each child save creates its record.
        If String.IsNullOrEmpty(chiave) Then
            For j As Integer = 0 To keyList.Count - 1
                myKeys.Add(keyList(j).Ambito & "." & keyList(j).Campo, "")
            Next
        Else
            ' Key parts are separated by ___ and matched to key fields by position; the literal
            ' {NULL} stands for an empty part, so 12___{NULL} gives 12 and an empty value.
            Dim keyvalue As String() = chiave.Split(New String() {"___"}, StringSplitOptions.None)
            For j As Integer = 0 To keyList.Count - 1

                myKeys.Add(keyList(j).Ambito & "." & keyList(j).Campo, IIf(keyvalue(j) = "{NULL}", "", keyvalue(j)))
            Next
        End If
        For Each ambito In ambitiList
            If ambitiDaSalvare.ContainsKey(ambito.Ambito) Then
                ' Each child is saved through saveDataField with the module of that ambito. Its
                ' key is the comma-joined values of its own key fields, or the whole chiave when
                ' it has none.
                Dim myChiave As String = saveDataField(ambito.Ambito, WcfUtility.getModuloByAmbito(ambito.Ambito, "", "", ""), IIf(myKeys.Where(Function(k) k.Key.StartsWith(ambito.Ambito & ".")).Count > 0, String.Join(",", myKeys.Where(Function(k) k.Key.StartsWith(ambito.Ambito & ".")).Select(Function(k) k.Value)), chiave), ambitiDaSalvare(ambito.Ambito).ToArray(), UserSID, "", True)
            End If

        Next
    End Sub
End Class
