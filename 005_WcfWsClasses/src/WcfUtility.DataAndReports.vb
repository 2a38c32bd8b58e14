Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports System.Web.SessionState
Imports General
Imports Microsoft.Reporting.WebForms

Partial Public Class WcfUtility
    Implements IDisposable
#Region "Class Level Fields"
#End Region
#Region "Public Fields"
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Funzzione che restituisce i dati in formato DataTable in base ai parametri passati
    ''' </summary>
    ''' <param name="UserSID">Codice di sessione</param>
    ''' <param name="Ambito">Codice dell'ambito CRM</param>
    ''' <param name="Fields">Colonne richieste (separate da virgola)</param>
    ''' <param name="Filter">Filtro da applicare</param>
    ''' <param name="Page">Pagina richiesta</param>
    ''' <param name="PageSize">Numero di righe da restituire</param>
    ''' <param name="KeyField">Chiave di ricerca</param>
    ''' <param name="KeyValue">Valore della chiave</param>
    ''' <param name="fieldMapping">Array di colonne da mappare nel dataset restituito; solo per le griglie esterne web (tipoconn="W")</param>
    ''' <param name="lingua">Lingua con cui restituire i dati (Opzionale)</param>
    Public Function GetDati(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As String, ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer,
                            Optional ByVal KeyField As String = "", Optional ByVal KeyValue As String = "",
                            Optional ByVal fieldMapping As List(Of String) = Nothing, Optional ByVal lingua As String = "", Optional ByVal IsOdl As Boolean = False) As DataTable
        ' Names the column of the Griglia row that holds the SQL template: "sqltpl" for ODL
        ' requests, "SQLGriglia" otherwise. That column is read at the getSqlFromString call.
        Dim sqlGriglia As String = IIf(IsOdl, "sqltpl", "SQLGriglia")
        Dim jsonSerial As New JavaScriptSerializer
        Dim dtFinal As New DataTable
        Dim sqlString As String = ""
        Try
            Dim objG As InternalUtility = Nothing
            If GridSettings IsNot Nothing Then
                objG = New InternalUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
            Else
                objG = New InternalUtility()
            End If
            Dim fieldList As New List(Of String)
            Dim fieldList2 As New List(Of String)
            Dim filterDict As Dictionary(Of String, String)
            ' A negative page is treated as the first page.
            If Page < 0 Then
                Page = 0
            End If
            If PageSize < 0 Then
                Page = 0
            End If
            Dim ds As New DataSet
            ' The configuration table is copied because a DataTable can belong to only one
            ' DataSet. All later code reads ds.Tables("Griglia").Rows(0), so the copy must be
            ' named Griglia and have at least one row. Otherwise the access throws and the outer
            ' Catch returns Nothing.
            ds.Tables.Add(GetCfgAmbito(Ambito).Copy)
            ' The session is rebuilt from the SID and then filled with the user's data by
            ' RiempiSessione. Later steps read UserId, UserDom and AllowDom from it, and SqlParser
            ' receives it, so both calls must run before the SQL is built.
            Dim SessoneAttiva As HttpSessionState = CreateHttpContext(UserSID).Session
            Dim Tab As String = GetTabPrincipale(UserSID, Ambito, "", IsOdl)
            Dim IsModuloEstesa As Object = MyUtil.QueryScalar(CommandType.Text, "SELECT IsEstesa FROM CRM_DEF_TABELLE_MODULI WHERE NomeTabella = '" & Tab & "'", "WcfUtility.vb R.340", SessoneAttiva.SessionID, "")


            Dim dtDatiUtente As DataTable = wsLogin.getDatiUtenteBySID(UserSID)
            RiempiSessione(dtDatiUtente, SessoneAttiva)

            ' The key filter is added only when both KeyField and KeyValue are non-empty. The
            ' connection type picks the concatenation syntax, and for tipoconn "M" it wins over
            ' tipodb. Code 4 uses ||, codes 2, 3 and 6 use +. Code 1 and any unknown code also set
            ' addLike, which doubles every quote once more.
            If KeyField <> "" AndAlso KeyValue <> "" Then
                Dim connectionChar As String = ""
                Dim addLike As Boolean = False
                Select Case ds.Tables("Griglia").Rows(0)("tipoconn")
                    Case "M"
                        connectionChar = " + '_' + "
                    Case Else
                        Select Case ds.Tables("Griglia").Rows(0)("tipodb")
                            Case 1
                                addLike = True
                                connectionChar = " + ''_'' + "
                            Case 2
                                connectionChar = " + '_' + "
                            Case 3
                                connectionChar = " + '_' + "
                            Case 4
                                connectionChar = " || '_' || "
                            Case 6
                                connectionChar = " + '_' + "
                            Case Else
                                addLike = True
                                connectionChar = " + ''_'' + "
                        End Select
                End Select
                ' A composite key is joined column by column with the chosen connector. For
                ' example, KeyField "A,B" with the + connector gives "A + '_' + B", which is
                ' compared with a KeyValue such as "10_7".
                Dim fieldKey = String.Join(connectionChar, KeyField.Split(",").Select(Function(x) x))
                ' With addLike the literal is wrapped in doubled quotes and each quote in the
                ' value becomes four. For example, O'Neil gives ''O''''Neil''; without addLike it
                ' gives 'O''Neil'.
                If addLike Then
                    Filter += " AND " & fieldKey & " = ''" & KeyValue.Replace("'", "''''") & "''"
                Else
                    Filter += " AND " & fieldKey & " = '" & KeyValue.Replace("'", "''") & "'"
                End If
            End If
            ' strFiltroHTML stays Nothing unless a JSON filter carries FILTRORICERCHE.
            Dim strFiltroHTML = Nothing
            Dim strFiltro = ""
            ' A plain filter travels URL-encoded as FILTROGRIGLIA in a URL built on GUIAppURL, and
            ' SqlParser reads the filter from that URL. A filter wrapped in braces or brackets is
            ' instead deserialized as a string-to-string map. A bracketed value that is not such a
            ' map makes the deserializer throw into the outer Catch.
            If Not ((Filter.StartsWith("{") AndAlso Filter.EndsWith("}")) OrElse (Filter.StartsWith("[") AndAlso Filter.EndsWith("]"))) Then
                strFiltro = GridSettings.GUIAppURL & "?VisuaTab=" & Ambito & "&FILTROGRIGLIA=" & System.Web.HttpUtility.UrlEncode(Filter) & "&FILTRORICERCHE="
            Else
                filterDict = jsonSerial.Deserialize(Of Dictionary(Of String, String))(Filter)
                strFiltro = GridSettings.GUIAppURL & "?qs=1"
                ' Each map entry becomes its own query parameter, with the value URL-encoded.
                For Each myKey As String In filterDict.Keys
                    strFiltro = strFiltro & "&" & myKey & "=" & System.Web.HttpUtility.UrlEncode(filterDict(myKey))
                Next
                ' The check runs case-insensitively over the whole URL text, so a key or value
                ' already containing "visuatab" stops VisuaTab from being appended.
                If Not strFiltro.ToUpper().Contains("VISUATAB") Then
                    strFiltro = strFiltro & "&VisuaTab=" & Ambito
                End If

                If filterDict IsNot Nothing AndAlso filterDict.ContainsKey("FILTRORICERCHE") Then
                    ' Quotes in the search text are doubled before it reaches the SQL builder.
                    strFiltroHTML = filterDict("FILTRORICERCHE").Replace("'", "''")
                End If
            End If
            ' The parser turns the Griglia row's template into the final SQL using the session and
            ' the filter URL. Fields is appended with a leading comma and its trailing commas
            ' trimmed, so "A,B," becomes ",A,B". The parser is disposed before the data is
            ' fetched.
            Dim oGridSql As New SqlParser(GridSettings.SqlFileFolder, SessoneAttiva, True, Nothing, 0, strFiltro, GridSettings, MyUtil)
            If Not String.IsNullOrEmpty(Fields) Then
                sqlString = oGridSql.getSqlFromString(ds.Tables("Griglia").Rows(0)(sqlGriglia), , , "," & Fields.TrimEnd(","), strFiltroHTML)
            Else
                sqlString = oGridSql.getSqlFromString(ds.Tables("Griglia").Rows(0)(sqlGriglia), , , , strFiltroHTML)
            End If
            oGridSql.Dispose()
            ' The source is chosen by tipoconn: M calls GetAmbitoMisto, W the external web data
            ' service, D a direct query, and N MongoDB. Any other value adds no Contenuto table,
            ' so dtTemp below is Nothing, reading its Rows throws, and the method returns Nothing.
            Select Case ds.Tables("Griglia").Rows(0)("tipoconn")
                Case "M"
                    ' Only the first space-separated word of each field is kept, so "Nome AS
                    ' [Nome]" becomes "Nome".
                    For Each fieldMongo In Fields.Split(",")
                        fieldList2.Add(fieldMongo.Split(" ")(0))
                    Next
                    Dim fieldArray As String = ""
                    Dim AlberoFilArray As New List(Of String())
                    ' A filter containing "|" splits in two. The text before it stays the filter,
                    ' and the text after it is a "$"-separated list of ";"-separated groups. For
                    ' example, "X=1|a;b$c;d" leaves Filter "X=1" and the groups {a,b} and {c,d};
                    ' text after a second "|" is ignored.
                    If Filter.Contains("|") Then
                        fieldArray = Filter.Split("|")(1)
                        Filter = Filter.Split("|")(0)
                        For Each fieldToArrayList In fieldArray.Split("$")
                            AlberoFilArray.Add(fieldToArrayList.Split(";"))
                        Next
                    End If

                    ds.Tables.Add(GetAmbitoMisto(UserSID, fieldList2.ToArray(), Ambito, Filter, AlberoFilArray.ToArray(), lingua, SessoneAttiva, True, KeyValue.ToString()))
                Case "W"
                    wData.Url = My.Settings.Wcf_WsClasses_wsGetWData_GetWData
                    If CInt(ds.Tables("Griglia").Rows(0)("tipodb")) = -1 Then
                        If ds.Tables("Griglia").Rows(0)("strconn").Split("|")(0).ToString.StartsWith("{") Then
                            Dim js As New JavaScriptSerializer
                            Dim dic As Dictionary(Of String, String) = js.Deserialize(Of Dictionary(Of String, String))(ds.Tables("Griglia").Rows(0)("strconn").Split("|")(0))
                            wData.Url = IIf(dic.ContainsKey("url"), dic("url"), wData.Url)
                        End If
                    Else
                        If ds.Tables("Griglia").Rows(0)("strconn").Split("|")(0).ToString.ToUpper.StartsWith("HTTP://") Then
                            wData.Url = ds.Tables("Griglia").Rows(0)("strconn").Split("|")(0).ToString
                        End If
                    End If
                    wData.Timeout = 300000 'Imposta il timeout di attesa su 5 minuti
                    ' The service receives the SQL text, the result table name Contenuto, the
                    ' connection string and tipodb. fieldMapping is passed as an array, or Nothing
                    ' when absent.
                    ds.Tables.Add(wData.GetWDataTable(sqlString, "Contenuto", ds.Tables("Griglia").Rows(0)("strconn"), ds.Tables("Griglia").Rows(0)("tipodb"), If(fieldMapping IsNot Nothing, fieldMapping.ToArray, Nothing)))
                Case "D"
                    ' For a direct connection the SQL runs as is, with the session id and UserId
                    ' passed for logging.
                    ds.Tables.Add(MyUtil.getDataTable(CommandType.Text, sqlString, "Contenuto", "WcfUtility.vb R.243", SessoneAttiva.SessionID, SessoneAttiva("UserId")))
                Case "N"
                    ' Errors in this branch are logged here and not rethrown. No Contenuto table
                    ' is then added, so the method still ends in the outer Catch and returns
                    ' Nothing.
                    Try
                        For Each fieldMongo In Fields.Split(",")
                            fieldList2.Add(fieldMongo.Split(" ")(0))
                        Next
                        ' The Mongo filter is the text after the first colon on the third
                        ' vbCr-separated line of the generated SQL. For example, a third line
                        ' "a:b:c" yields "b:c". SQL with fewer lines throws into the Catch below.
                        Filter = sqlString.Split(vbCr)(2).Split(":".ToCharArray(), 2)(1)
                        Dim dtAttributi As DataTable = wsAttributi.getAttributiByAmbito(Ambito, "1,4", False)
                        Dim MongoClient As New MongoDrake.MongoConnector(ds.Tables("Griglia").Rows(0)("strconn").ToString(), SessoneAttiva("UserDom"), dtAttributi)
                        MongoClient.Trusts = SessoneAttiva("AllowDom")
                        ' MongoClient receives Page and PageSize and pages the data itself. That
                        ' is why tipoconn N is left out of the row slicing below.
                        Dim dtMongoResult As DataTable = MongoClient.GetDatiMongo(Ambito, Tab, fieldList2, Filter, Page, PageSize, KeyValue, lingua)
                        ds.Tables.Add(dtMongoResult)
                    Catch ex As Exception
                        MyUtil.ScriviLog(General.General.MessageType.Errore, "GetDati - MongoDB", ex.Message, "Wcfutility r558", "", " Ambito: " & Ambito & " -  Filtro: " & Filter, "")
                    End Try

            End Select
            ' The Using disposes the fetched table, so every path copies or clones it into dtFinal
            ' first.
            Using dtTemp As DataTable = ds.Tables("Contenuto")
                ' Clone copies only the schema. This avoids CopyToDataTable, which throws on an
                ' empty sequence.
                If dtTemp.Rows.Count = 0 Then
                    dtFinal = dtTemp.Clone()
                Else
                    If PageSize > 0 AndAlso ds.Tables("Griglia").Rows(0)("tipoconn") <> "N" Then
                        ' The page bounds are zero-based. PageSize 20 and Page 2 skip 40 rows and
                        ' take 20, giving rows 40 to 59. A page past the end gives an empty clone.
                        ' A PageSize of zero or less returns every row.
                        Dim rigaInizio As Integer = PageSize * Page
                        Dim rigaFine As Integer = PageSize * (Page + 1)
                        Dim righe = dtTemp.AsEnumerable().Skip(rigaInizio).Take(rigaFine - rigaInizio)
                        dtFinal = If(righe.Any(), righe.CopyToDataTable(), dtTemp.Clone())
                    Else
                        dtFinal = dtTemp.AsEnumerable().CopyToDataTable()
                    End If
                End If
            End Using

            ds.Dispose()
            ' The returned table is named Contenuto on each of the three paths above.
            dtFinal.TableName = "Contenuto"
            Return dtFinal
        Catch ex As Exception
            ' Any exception is logged with the SQL text and stack trace, and the caller receives
            ' Nothing rather than an empty table.
            MyUtil.ScriviLog(General.General.MessageType.Errore, "GetDati - Generic", sqlString & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "Wcfutility r496", "", " Ambito: " & Ambito & " -  Filtro: " & Filter, "")
            Return Nothing
        End Try
    End Function

    ''' <param name="UserSID">Codice di sessione</param>
    ''' <param name="Ambito">Codice dell'ambito CRM</param>
    ''' <param name="Fields">Colonne richieste; nella clausola le colonne devono essere separate da virgola, senza i "Select"</param>
    ''' <param name="SearchString">Filtro da applicare; valori da gestire: "and %condizione%" "or %condizione%" "not %condizione%"
    ''' %condizione% accetta le parole legate da "and" (nella forma campo1=|campo2=|campo3 like %valore1%valore2%valore3%)
    ''' e tra parentesi tonde (nella forma (campo1=|campo2=|campo3 like %valore1.1%valore2.2%valore3.3;valore1.2%valore2.2%valore3.3%)
    ''' Nella clausola i valori devono essere separati da ";" e possono essere messi tra "..." o {...}
    ''' solo i =e like sono gestiti; ssolo campi di testo o data</param>
    ''' <param name="Page">Pagina richiesta</param>
    ''' <param name="PageSize">Numero di righe da restituire</param>
    Public Function GetDatiFullText(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As String, ByVal SearchString As String, ByVal Page As Integer, ByVal PageSize As Integer) As DataTable
        'per la get dati completi bisogna ripristinare la sessione
        If Page < 0 Then
            Page = 0
        End If
        If PageSize < 0 Then
            Page = 0
        End If
        Dim dsDati As New DataSet
        Dim SqlRecord As String = ""
        Dim dsTables As New DataSet
        Dim SearchParolNoDieBle As String = SearchString.Replace("+", "-piu-")
        Dim dsRisultRidotto As DataSet
        Dim dtRisultRidotto As DataTable

        Dim TabPrincipale As String = ""
        Dim tplScheda As String = ""
        ' tplScheda is the module template of the ambit, found by joining CRM_AMBITI to TabGriglie
        ' on MenuGriglia. It selects the tables to search and the key column used below.
        tplScheda = MyUtil.QueryScalar(CommandType.Text, "SELECT TplScheda FROM CRM_AMBITI INNER JOIN TabGriglie ON CRM_AMBITI.CodiceAmbito = TabGriglie.MenuGriglia WHERE CodiceAmbito = '" & Ambito.Replace("'", "''") & "'", "WcfDataManager.svc.vb r105", "", "")


        ' As in GetDati, the session must be rebuilt and filled before SqlParser uses it.
        Dim SessoneAttiva As HttpSessionState = CreateHttpContext(UserSID).Session

        Dim dtDatiUtente As DataTable = wsLogin.getDatiUtenteBySID(UserSID)
        RiempiSessione(dtDatiUtente, SessoneAttiva)

        Dim Operazione As New FullTextFunc(Nothing, SessoneAttiva.SessionID)
        ' The parser gets empty FILTROGRIGLIA and FILTRORICERCHE, so the grid SQL is unfiltered.
        ' The search restriction comes only from the full-text join further down.
        Dim Oparse As New SqlParser(GridSettings.SqlFileFolder, SessoneAttiva, True, , 0, GridSettings.GUIAppURL & "?FILTROGRIGLIA=&FILTRORICERCHE=")

        dsDati = wsGriglie.getDatiGrigliaByCodAndMenu("mygriglia", Ambito)
        SqlRecord = Oparse.getSqlFromString(dsDati.Tables("Griglia").Rows(0)("SQLgriglia"), , , "," & Fields.TrimEnd(","), "")
        'prima restituisce la lista delle tabelle collegate al modulo
        TabPrincipale = GetTabPrincipale(UserSID, Ambito, tplScheda, False)
        ' GetTabelleDelModulo must return a table named "Tabelle_" & tplScheda, because the loop
        ' below reads it by that name.
        dsTables.Tables.Add(Operazione.GetTabelleDelModulo(tplScheda))

        dsRisultRidotto = New DataSet(tplScheda)
        Dim nomeTabelleModulo As String = "Tabelle_" & tplScheda
        ' Each module table adds three result tables, in this order: matches in the table itself
        ' relative to the main table, then matches in CRM_ATTRIBUTIVALORE and in
        ' CRM_ATTRIBUTIMATVALORE for that table.
        For i As Integer = 0 To dsTables.Tables(nomeTabelleModulo).Rows.Count - 1
            dtRisultRidotto = New DataTable
            dtRisultRidotto = Operazione.GetResultFullText(dsTables.Tables(nomeTabelleModulo).Rows(i).Item("NomeTabella"), Trim(SearchString), TabPrincipale)
            dsRisultRidotto.Tables.Add(dtRisultRidotto)
            dtRisultRidotto = New DataTable
            dtRisultRidotto = Operazione.GetResultFullText("CRM_ATTRIBUTIVALORE", Trim(SearchString), dsTables.Tables(nomeTabelleModulo).Rows(i).Item("NomeTabella"))
            dsRisultRidotto.Tables.Add(dtRisultRidotto)
            dtRisultRidotto = New DataTable
            dtRisultRidotto = Operazione.GetResultFullText("CRM_ATTRIBUTIMATVALORE", Trim(SearchString), dsTables.Tables(nomeTabelleModulo).Rows(i).Item("NomeTabella"))
            dsRisultRidotto.Tables.Add(dtRisultRidotto)
            dtRisultRidotto.Dispose()
        Next
        'costruzione tabella unica per pagina di risultati
        Dim numTables As Integer = dsRisultRidotto.Tables.Count
        Dim sqlStringCount As String
        ' With no module tables the block is skipped. dsDati then has no Contenuto, and the check
        ' after the block returns Nothing.
        If numTables > 0 Then
            Dim dtPagina As DataTable = dsRisultRidotto.Tables(0)
            Dim ultimaTabellaCarica As Integer
            Dim campiChiave As String
            ' Starting from the first result table, each later non-empty table is merged into
            ' dtPagina by GetDTlinq. The join below expects the record key in the first column.
            For i As Integer = 1 To numTables - 1
                Dim dtTemp As DataTable = dsRisultRidotto.Tables(i)
                If dtTemp.Rows.Count > 0 Then
                    dtPagina = Operazione.GetDTlinq(dtPagina, dtTemp)
                End If
            Next

            ultimaTabellaCarica = 119
            Dim dsCountAll As New DataSet
            Dim dsRown As New DataSet
            Dim dsRownAll As New DataSet
            Dim dtRownAll As New DataTable
            If SqlRecord <> "" Then
                Try
                    ' Finds the key column of the module's extended table. Wrapping
                    ' OrderGruppiModulo in "|" lets its first and last items match too. For
                    ' example, "|X,0|Y,1|" matches tplScheda X.
                    sqlStringCount = "SELECT CampiChiave FROM CRM_DEF_TABELLE_MODULI WHERE '|' + OrderGruppiModulo + '|' like '%|" & tplScheda & ",0|%' AND IsEstesa=1"
                    campiChiave = MyUtil.QueryScalar(CommandType.Text, sqlStringCount, "WcfUtility.vb R.256", "", "")
                    ' The grid SQL is run unpaged, and the full result is then narrowed to the
                    ' records found by the search.
                    dsRownAll = MyUtil.getDataSet(CommandType.Text, SqlRecord, "dsGrid", "WcfUtility.vb R.259", "", "")

                    If dsRownAll IsNot Nothing AndAlso dsRownAll.Tables("dsGrid").Rows.Count > 0 Then
                        If dtPagina.Rows.Count > 0 Then
                            dsRown.Tables.Add(dtPagina.Copy)
                            ' Keeps grid rows whose campiChiave column equals the first column of
                            ' a merged hit. Values are compared with default equality, so an
                            ' Integer key never matches the same digits held as a String. A key
                            ' found twice yields the row twice.
                            Dim dtPaginaRidotta = From pagina In dsRown.Tables(0).AsEnumerable()
                                                  Join dataset0 In dsRownAll.Tables(0).AsEnumerable()
                                                  On pagina.Item(0) Equals dataset0.Item(campiChiave)
                                                  Select dataset0
                            If dtPaginaRidotta.Count > 0 Then
                                dtRownAll = dtPaginaRidotta.CopyToDataTable()
                                ' The matched rows become the Contenuto table that the column
                                ' filtering below reads.
                                dsDati.Tables.Add(dtRownAll)
                                dsDati.Tables(1).TableName = "Contenuto"
                                Try
                                    If dsDati.Tables("Contenuto").Rows.Count > ultimaTabellaCarica Then
                                    Else
                                        ultimaTabellaCarica = dsDati.Tables("Contenuto").Rows.Count - 1
                                    End If
                                Catch ex As Exception
                                    MyUtil.ScriviLog(General.General.MessageType.Errore, "GetDatiFullText", ex.Message.ToString & vbCrLf & ex.StackTrace, "WcfUtility.vb R.342", "", "", "")
                                End Try
                            Else
                                ' Both branches return Nothing: when no grid row matches, the
                                ' caller gets Nothing, not an empty table.
                                If dsDati.Tables("contenuto") Is Nothing Then
                                    Return Nothing
                                Else
                                    Return Nothing
                                End If
                            End If
                        Else
                            If dsDati.Tables("contenuto") Is Nothing Then
                                Return Nothing
                            Else
                                Return Nothing
                            End If
                        End If
                    Else
                        ' An empty or missing grid result also returns Nothing.
                        Return Nothing
                    End If
                Catch ex As Exception
                    ' Query or join errors are logged and end the call with Nothing.
                    MyUtil.ScriviLog(General.General.MessageType.Errore, "GetDatiFullText", ex.ToString & vbCrLf & ex.StackTrace, "WcfUtility.vb R.378", "", "", "")
                    Return Nothing
                End Try
            End If
        End If
        Dim dtf As New DataTable
        If dsDati.Tables("Contenuto") Is Nothing Then
            Return Nothing
        End If
        Using dt As DataTable = dsDati.Tables("Contenuto")
            ' A column is kept only if Fields lists it exactly as "name AS [name]". For example,
            ' Fields "Nome AS [Nome],Citta AS [Citta]" keeps Nome and Citta. Because the loop runs
            ' backwards, dtf has the kept columns in reverse order.
            For i As Integer = dt.Columns.Count - 1 To 0 Step -1
                If ("," & Fields.Trim(",") & "],").Contains("," & dt.Columns(i).ColumnName & " AS [" & dt.Columns(i).ColumnName & "]") Then
                    dtf.Columns.Add(dt.Columns(i).ColumnName, dt.Columns(i).DataType)
                End If
            Next
            ' The inclusive row range is PageSize*Page to PageSize*(Page+1)-1. PageSize 10 and
            ' Page 1 give rows 10 to 19, stopping early at the end of the table. ImportRow copies
            ' values matched by column name, so dropped columns are ignored.
            If PageSize > 0 Then
                Dim inizio As Integer = PageSize * Page
                Dim fine As Integer = (PageSize * (Page + 1)) - 1
                For i As Integer = inizio To fine
                    If i > dt.Rows.Count - 1 Then
                        Exit For
                    End If
                    dtf.ImportRow(dt.Rows(i))
                Next
            Else
                For i As Integer = 0 To dt.Rows.Count - 1
                    dtf.ImportRow(dt.Rows(i))
                Next
            End If
        End Using

        Return dtf
    End Function

    Public Function getFieldForSheetByModules(_module As String) As DataTable
        ' A module name not already starting with % is wrapped as the LIKE pattern "%|name|%". A
        ' value starting with % is passed as given. Any error returns Nothing.
        If Not _module.StartsWith("%") Then
            _module = "%|" & _module & "|%"
        End If
        Try
            Dim dt As DataTable = MyUtil.getDataTable(CommandType.Text, "exec dbo.dsutility_GetAliasFieldAndInfoByModule @modulo = '" & _module.Replace("'", "''") & "'", "dsField", "WcfUtility.vb r610", "", "")
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes campodb from each row with a non-empty fieldName and joins the values with "|". The
    ''' split then drops empty values, so an empty campodb does not appear in the array.
    ''' </summary>
    Public Function GetColonneByAcl(ByVal IdAcl As Integer) As String()
        Dim TempTable As DataTable
        TempTable = wsGriglie.GetColonneGriglia(IdAcl)
        Dim result As String = ""
        For i As Integer = 0 To TempTable.Rows.Count - 1
            If TempTable.Rows(i).Item("fieldName").ToString <> "" Then
                result &= TempTable.Rows(i).Item("campodb").ToString() & "|"
            End If
        Next
        Return result.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Same selection, kept as a list with square brackets removed, so "[Nome]" becomes "Nome".
    ''' Here an empty campodb stays as an empty string.
    ''' </summary>
    Public Function GetColonneByAclInLingua(ByVal IdAcl As Integer) As List(Of String)
        Dim TempTable As DataTable
        TempTable = wsGriglie.GetColonneGriglia(IdAcl)
        Dim result As New List(Of String)
        For i As Integer = 0 To TempTable.Rows.Count - 1
            If TempTable.Rows(i).Item("fieldName").ToString <> "" Then
                result.Add(TempTable.Rows(i).Item("campodb").ToString().Replace("[", "").Replace("]", ""))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps a search operator template to the kind of input control. Checks run top to bottom and
    ''' the first match wins. Patterns are case-sensitive substring tests, while the six comparison
    ''' operators must match exactly. Negated forms map to the same kind as the plain ones, and date
    ''' ranges and unknown operators both give an empty string.
    ''' </summary>
    Public Function convertOperatoreRicerca(ByVal strOperatore As String) As String

        If strOperatore.Contains("# IN (?)") Then Return "drop"
        If strOperatore.Contains("NOT # IN (?)") Then Return "drop"

        If strOperatore.Contains("CAST(# as varchar) in (?)") Then Return "checklist"

        If strOperatore.Contains("# like ('%?%')") Then Return "textbox"
        If strOperatore.Contains("NOT # LIKE ('%?%')") Then Return "textbox"
        If strOperatore.Contains("# LIKE ('?')") Then Return "textbox"
        If strOperatore.Contains("NOT # LIKE ('?')") Then Return "textbox"
        If strOperatore.Contains("# LIKE ('?%')") Then Return "textbox"
        If strOperatore.Contains("NOT # LIKE ('?%')") Then Return "textbox"
        If strOperatore.Contains("# LIKE ('%?')") Then Return "textbox"
        If strOperatore.Contains("NOT # LIKE ('%?')") Then Return "textbox"

        If strOperatore.Contains("# between cast('?' as DATETIME)  and cast('?' as DATETIME)") Then Return ""
        If strOperatore.Contains("NOT # between cast('?' as DATETIME)  and cast('?' as DATETIME)") Then Return ""


        If strOperatore = "=" Then Return "numeric"
        If strOperatore = "<>" Then Return "numeric"
        If strOperatore = ">=" Then Return "numeric"
        If strOperatore = "<=" Then Return "numeric"
        If strOperatore = ">" Then Return "numeric"
        If strOperatore = "<" Then Return "numeric"
        If strOperatore.Contains("between ?  and ?") Then Return "between"

        Return ""
    End Function

    ''' <summary>
    ''' There is no Try here, so a missing report Id (Rows(0) throws) or a failed query reaches the
    ''' caller as an exception. {QROW} in the stored Query is replaced by idDocumento with its
    ''' quotes doubled.
    ''' </summary>
    Public Function getFileDoc(ByVal UserSid As String, ByVal IdReport As Integer, ByVal idDocumento As String, ByVal fileType As FileType) As Report
        Dim result As New Report
        Using ReportViewer As New ReportViewer

            Dim objDT As DataTable
            Dim objDS As DataSet

            Dim stringaSql As String = "SELECT * FROM TabReports WHERE Id=" + IdReport.ToString()
            objDT = MyUtil.getDataTable(CommandType.Text, stringaSql, "TabReports", "WcfUtility.vb - getDataReport - R.473", CreateHttpContext(UserSid).Session.SessionID, "")
            stringaSql = objDT.Rows(0)("Query").ToString().Replace("{QROW}", idDocumento.ToString().Replace("'", "''"))
            objDS = MyUtil.getDataSet(CommandType.Text, stringaSql, "dsReport", "WcfUtility.vb - getDataReport - R.477", CreateHttpContext(UserSid).Session.SessionID, "")

            ' The data source name is the table name, dsReport, which the report definition must
            ' use for its dataset.
            ReportViewer.LocalReport.DataSources.Add(New ReportDataSource(objDS.Tables("dsReport").TableName, objDS.Tables("dsReport")))
            Dim format As String
            ' CSV returns Nothing; every other file type renders as PDF.
            Select Case fileType
                Case FileType.PDF
                    format = "PDF"
                Case FileType.CSV
                    Return Nothing
                Case Else
                    format = "PDF"
            End Select
#Region "Var Render"
            Dim mimeType As String = ""
            Dim encoding As String = ""
            Dim extension As String = ""
            Dim streamids As String() = Nothing
            Dim warnings As Warning() = Nothing
#End Region

            ' GUIRdlcPath and the stored Filename are joined by plain concatenation, so the folder
            ' setting must end with a separator. Render fills mimeType, encoding and extension
            ' through its ByRef arguments, and these are copied into the result.
            ReportViewer.LocalReport.ReportPath = GridSettings.GUIRdlcPath & objDT.Rows(0)("Filename").ToString()
            Dim renderedBytes As Byte() = ReportViewer.LocalReport.Render(format, Nothing, mimeType, encoding, extension, streamids, warnings)

            result.mimeType = mimeType
            result.encoding = encoding
            result.extension = extension
            result.file = renderedBytes

            Return result
        End Using
    End Function

    Public Function sendMailReport(ByVal UserSid As String, ByVal param As DataMail, ByVal report As Report) As Boolean
        Dim Sessione As HttpContext = CreateHttpContext(UserSid)
        ' The report bytes are written under GUILogPath\SessionID\ordini, and the folder is
        ' created if missing. The file name is "ordine_" plus a timestamp and the report's own
        ' extension.
        If Not System.IO.Directory.Exists(GridSettings.GUILogPath & "" & Sessione.Session.SessionID & "\ordini\") Then
            System.IO.Directory.CreateDirectory(GridSettings.GUILogPath & "" & Sessione.Session.SessionID & "\ordini\")
        End If
        Dim percorsofile As String = GridSettings.GUILogPath & "" & Sessione.Session.SessionID & "\ordini\" & "ordine_" & MyUtil.DateToTimeStamp(Now(), "Griglia.ascx.vb R.2473", Sessione.Session.SessionID).ToString & "." & report.extension
        System.IO.File.WriteAllBytes(percorsofile, report.file)

        ' param is changed in place so the mail sends the written file as its attachment, with no
        ' image.
        param.attachment = True
        param.allegato = percorsofile
        param.imageUrl = ""

        Return MyUtil.InviaEmail(param.smtpServer, param.mailFrom, param.mailTo, param.mailCC, param.mailCCN, param.oggetto, param.messaggio, "WcfUtil.vb", Sessione.Session.SessionID, param.aperturaMail, param.chiusuraMail, param.attachment, param.allegato, param.imageUrl, param.myUserSMTP, param.myPswSMTP)

    End Function

    ''' <summary>
    ''' Passes the arguments straight to InviaEmail, with "WCF" in the session id position. Having
    ''' no declared return type, the function returns Object.
    ''' </summary>
    Public Function SendMail(ByVal smtpServer As String, ByVal mailFrom As String, ByVal mailTo As String, ByVal mailCC As String, ByVal mailCCN As String, ByVal oggetto As String, ByVal messaggio As String, ByVal aperturaMail As String, ByVal chiusuraMail As String, ByVal attachment As Boolean, ByVal allegato As String, ByVal imageUrl As String, ByVal myUserSMTP As String, ByVal myPswSMTP As String)
        Return MyUtil.InviaEmail(smtpServer, mailFrom, mailTo, mailCC, mailCCN, oggetto, messaggio, "WcfUtil.vb r777", "WCF", aperturaMail, chiusuraMail, attachment, allegato, imageUrl, myUserSMTP, myPswSMTP)
    End Function

#End Region

End Class
