Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
''' <summary>
''' Expands placeholder tokens in SQL text. The source of each token's value depends on the context
''' chosen at construction: a live page (request and session), a URL plus an optional session state,
''' or, when neither is available, the newsletter message row found by the message id.
''' </summary>
Public Class SqlParser
    Implements IDisposable

    ''' <summary>
    ''' Always stored in the "~/.../" form produced by the SqlFolder setter, so CurrentSqlFile can
    ''' append a bare file name to it.
    ''' </summary>
    Dim folder As String
    ''' <summary>
    ''' Holds only a file name; CurrentSqlFile strips any directory part before storing it here.
    ''' </summary>
    Dim sqlFile As String
    ''' <summary>
    ''' Opened by the CurrentSqlFile setter. It is closed either when another file is assigned or by
    ''' Dispose.
    ''' </summary>
    Private currFile As System.IO.StreamReader
    ''' <summary>
    ''' Set only by the first constructor. When it is not Nothing, parseSqlParams takes its value
    ''' from the page's Request and Session, and CurrentSqlFile maps paths through the page's
    ''' Server.
    ''' </summary>
    Private parentPg As System.Web.UI.Page
    ''' <summary>
    ''' Session state given to the second constructor. It supplies {S...} values when UseSession is
    ''' True, and UserDom for the trust filter in the URL branch.
    ''' </summary>
    Private SessionSt As Web.SessionState.HttpSessionState
    Private UseSession As Boolean = False
    ''' <summary>
    ''' Newsletter message id. The message branch of parseSqlParams uses it to load the row that
    ''' supplies {Q...}, {S...} and domain values; it defaults to 0.
    ''' </summary>
    Private mexid As Integer
    ''' <summary>
    ''' URL whose query string supplies {Q...} values when no page was given; an empty value sends
    ''' parsing to the message branch.
    ''' </summary>
    Private urlPage As String
    Private GridSettings As General.ParamGriglie
    ''' <summary>
    ''' Runs the trust and message lookups. With default settings it is built from GridSettings'
    ''' connection; otherwise it is the util argument taken as given.
    ''' </summary>
    Private myutil As General.General

    ''' <summary>
    ''' Page context constructor. folderSql must not be Nothing, because the SqlFolder setter calls
    ''' StartsWith on it.
    ''' </summary>
    Public Sub New(ByVal folderSql As String, ByVal parentPage As System.Web.UI.Page, Optional ByVal file As String = "", Optional ByVal idmex As Integer = 0, Optional grdstt As General.ParamGriglie = Nothing, Optional util As General.General = Nothing)
        SqlFolder = folderSql
        parentPg = parentPage
        sqlFile = file
        currFile = Nothing
        mexid = idmex
        ' Without grid settings, both the settings and a data helper on their connection are
        ' created. When settings are passed, util is used as is, so callers supplying grdstt must
        ' also supply util for the lookups to run.
        If grdstt Is Nothing Then
            GridSettings = New General.ParamGriglie
            myutil = New General.General
            myutil.ConnectionString = GridSettings.DataConn
            myutil.DataBase = GridSettings.dbTypeData
        Else
            GridSettings = grdstt
            myutil = util
        End If
    End Sub

    ''' <param name="link">url della pagina da cui leggere i parametri {Q...} della query</param>
    Public Sub New(ByVal folderSql As String, ByVal parSessionState As Web.SessionState.HttpSessionState, ByVal useSess As Boolean, Optional ByVal file As String = "", Optional ByVal idmex As Integer = 0, Optional link As String = "", Optional grdstt As General.ParamGriglie = Nothing, Optional util As General.General = Nothing)
        SqlFolder = folderSql
        SessionSt = parSessionState
        UseSession = useSess
        sqlFile = file
        currFile = Nothing
        mexid = idmex
        urlPage = link
        If grdstt Is Nothing Then
            GridSettings = New General.ParamGriglie
            myutil = New General.General
            myutil.ConnectionString = GridSettings.DataConn
            myutil.DataBase = GridSettings.dbTypeData
        Else
            GridSettings = grdstt
            myutil = util
        End If
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag guards against closing the reader twice when Dispose is called repeatedly.
        If Not Me.disposedValue Then
            If disposing Then
                ' The reader is released only on an explicit Dispose (disposing True); field
                ' references are not touched during finalization.
                If currFile IsNot Nothing Then currFile.Close()
                currFile = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub
#End Region

    Public Property SqlFolder() As String
        Get
            Return folder
        End Get
        Set(ByVal Value As String)
            ' Normalizes to a rooted virtual path with a trailing separator. Examples: "sql"
            ' becomes "~/sql/", "~/sql" becomes "~/sql/", "~/sql\" is kept, and "/sql" becomes
            ' "~//sql/".
            If Not Value.StartsWith("~/") Then
                folder = "~/" & Value
                If Not (folder.EndsWith("/") Or folder.EndsWith("\")) Then folder = folder & "/"
            Else
                If Value.EndsWith("/") Or Value.EndsWith("\") Then
                    folder = Value
                Else
                    folder = Value & "/"
                End If
            End If

        End Set
    End Property

    Public Property CurrentSqlFile() As String
        Get
            Return sqlFile
        End Get
        Set(ByVal Value As String)
            ' Only the file name part is kept, so "sub\q.sql" or "../q.sql" both resolve to
            ' "q.sql" inside the configured folder.
            sqlFile = Path.GetFileName(Value)
            ' Any reader already open is closed before the new one replaces it, so at most one
            ' file handle is held.
            If currFile IsNot Nothing Then currFile.Close()
            ' Paths are mapped through the page when there is one, else through the hosting
            ' environment, which works without an HttpContext page. The StreamReader constructor
            ' throws if the mapped file does not exist.
            currFile = New System.IO.StreamReader(If(parentPg IsNot Nothing, parentPg.Server.MapPath(folder & sqlFile), System.Web.Hosting.HostingEnvironment.MapPath(folder & sqlFile)))
        End Set
    End Property

    ''' <summary>
    ''' Torna la query SQL o la compone facendo il replace dei parametri inviati come string array publico  @params
    ''' </summary>
    ''' <param name="strSql">testo della query</param>
    ''' <param name="params">array di valori che andranno a sostituire i parametri della query rappresentati dal simbolo {n}, dove n è una valore crescente intero partendo da '0' </param>
    ''' <returns>torna la query dopo aver fatto il replace dei parametri di ingresso con i valori passati come parametro </returns>
    Public Function getSqlFromString(ByVal strSql As String, Optional ByVal params() As String = Nothing,
                                     Optional ctrlToSearch As System.Web.UI.Control = Nothing,
                                     Optional ByVal ValoreReplace As String = Nothing,
                                     Optional FiltroRicerche As String = Nothing) As String

        'sostituisce i parametri {W..}, {Q..}, {S..} e {@..} presenti nella query
        strSql = parseSqlParams(strSql, ctrlToSearch, ValoreReplace, FiltroRicerche)

        ' Format runs after token expansion, so every brace left in the expanded text, including
        ' braces coming from substituted values or from unmapped tokens, is read as a format item.
        ' Without params the expanded text is returned unformatted and braces stay literal.
        If Not params Is Nothing Then
            Return String.Format(strSql, params)
        Else
            Return strSql
        End If

    End Function

    ''' <summary>
    ''' Exactly one of three branches runs: page present, then URL non-empty, else message data.
    ''' sqlString is ByVal, so the caller's string keeps its tokens.
    ''' </summary>
    Private Function parseSqlParams(ByVal sqlString As String, Optional ctrlToSearch As System.Web.UI.Control = Nothing,
                                    Optional ByVal ValoreReplace As String = Nothing,
                                    Optional FiltroRicerche As String = Nothing) As String
        'sqlString passed by values so we not lose brackets for Params
        Dim matches As MatchCollection
        Dim currValue As String = ""
        ' Its SQL function supplies the text substituted for each {W...} token.
        Dim mySQLHelper As New SQLHelper(GridSettings)
        ' Receives the prefix of the last {W...} token. The {@FILTROTRUST} lookup uses it as
        ' AMBITI, so {W...} must be expanded first; with no {W...} token the lookup runs with an
        ' empty AMBITI.
        Dim strAmbiti As String = ""

        If Not parentPg Is Nothing Then

            matches = Regex.Matches(sqlString, "{W.*?}")

            For i As Integer = 0 To matches.Count - 1

                ' Trace: "{Wclienti.elenco}" gives currValue "clienti.elenco", strAmbiti
                ' "clienti", and SQL("clienti"); the part after the first dot is not used.
                currValue = matches.Item(i).Value.Replace("{W", "").Replace("}", "")
                strAmbiti = currValue.Split(".")(0)
                Dim lastval As String = mySQLHelper.SQL(currValue.Split(".")(0))
                ' String.Replace replaces every occurrence, so a token repeated in the text is
                ' fully handled on its first match, and later matches of it replace nothing.
                sqlString = sqlString.Replace(matches.Item(i).Value, lastval)

            Next

            ' A Nothing ValoreReplace removes the token instead of leaving braces behind for
            ' String.Format.
            If Not ValoreReplace Is Nothing Then
                matches = Regex.Matches(sqlString, "{@valore}")

                For i As Integer = 0 To matches.Count - 1

                    currValue = matches.Item(i).Value.Replace("{@", "").Replace("}", "")

                    sqlString = sqlString.Replace(matches.Item(i).Value, ValoreReplace.ToString)

                Next
            Else
                sqlString = sqlString.Replace("{@valore}", "")
            End If

            ' One lookup runs per occurrence. The clause always allows the user's own domain and
            ' ORs in one group per trust row. Example row: DOMINIO2 5, CONDIZIONALE "1",
            ' CONDIZ_CAMPO STATO, CONDIZ_OPERAT "Contiene", CONDIZ_VALORE aperto. It yields " AND
            ' (CRM_DOMINIO='{SUserDom}' OR (CRM_DOMINIO=5 AND STATO like '%aperto%'))". Any other
            ' operator gives "STATO='aperto'".
            matches = Regex.Matches(sqlString, "{@FILTROTRUST}")
            For i As Integer = 0 To matches.Count - 1
                ' Session("UserDom") must be set, since ToString on a missing entry throws a
                ' NullReferenceException.
                Dim dtTrustCatene As DataTable = myutil.getDataTable(CommandType.Text, "select * from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on CRM_DOMINI_TRUST.TRUST_ID = CRM_DOMINI_CONDIZ.CONDIZ_ID_TRUST WHERE AMBITI = '" & strAmbiti.Replace("'", "''") & "' AND DOMINIO1 = '" & parentPg.Session("UserDom").ToString.Replace("'", "''") & "'", "trust", "SqlParser.vb r329", "", "")
                ' The {SUserDom} token written here is expanded by the {S...} pass, which runs
                ' later in this branch.
                Dim orTrustCatena As String = " AND (CRM_DOMINIO='{SUserDom}'"
                If dtTrustCatene IsNot Nothing Then
                    If dtTrustCatene.Rows.Count > 0 Then
                        orTrustCatena = orTrustCatena & " OR " & String.Join(" OR ", (From t In dtTrustCatene Select "(CRM_DOMINIO=" + t("DOMINIO2").ToString + IIf(t("CONDIZIONALE").ToString = "1", " AND " + t("CONDIZ_CAMPO").ToString + IIf(t("CONDIZ_OPERAT").ToString <> "Contiene", "='" & t("CONDIZ_VALORE").ToString & "'", " like '%" & t("CONDIZ_VALORE").ToString & "%'"), "") + ")"))
                    End If
                End If
                orTrustCatena = orTrustCatena & ")"
                ' For text containing DECLARE, every quote in the clause is doubled, e.g.
                ' '{SUserDom}' becomes ''{SUserDom}''.
                If sqlString.ToUpper.Contains("DECLARE ") Then
                    orTrustCatena = orTrustCatena.Replace("'", "''")
                End If
                sqlString = sqlString.Replace(matches.Item(i).Value, orTrustCatena)
            Next

            'controlla i parametri nella querystring
            matches = Regex.Matches(sqlString, "{Q.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{Q", "").Replace("}", "")
                ' A missing query-string key removes the token, so the query still parses but the
                ' value is empty.
                If parentPg.Request.QueryString(currValue) = Nothing Then
                    sqlString = sqlString.Replace(matches.Item(i).Value, "")
                Else
                    ' Doubled quotes are first collapsed and then all quotes are doubled, so input
                    ' arrives escaped once either way: both O'Brien and O''Brien become O''Brien.
                    sqlString = sqlString.Replace(matches.Item(i).Value, parentPg.Request.QueryString(currValue).Replace("''", "'").Replace("'", "''"))
                End If
            Next

            matches = Regex.Matches(sqlString, "{S.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{S", "").Replace("}", "")
                ' A missing session key removes the token; otherwise the session object is
                ' converted to text.
                If parentPg.Session(currValue) Is Nothing Then
                    sqlString = sqlString.Replace(matches.Item(i).Value, "")
                Else
                    sqlString = sqlString.Replace(matches.Item(i).Value, parentPg.Session(currValue))
                End If

            Next

            ' Inserted last in this branch, so tokens inside FiltroRicerche are not expanded here.
            If Not FiltroRicerche Is Nothing Then
                matches = Regex.Matches(sqlString, "{@FILTRORICERCHE}")

                For i As Integer = 0 To matches.Count - 1

                    currValue = matches.Item(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(matches.Item(i).Value, FiltroRicerche.ToString)
                Next
            Else
                sqlString = sqlString.Replace("{@FILTRORICERCHE}", "")
            End If

        ElseIf Not urlPage Is Nothing AndAlso Not String.IsNullOrEmpty(urlPage) Then
            matches = Regex.Matches(sqlString, "{W.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{W", "").Replace("}", "")
                strAmbiti = currValue.Split(".")(0)
                Dim lastval As String = mySQLHelper.SQL(currValue.Split(".")(0))
                sqlString = sqlString.Replace(matches.Item(i).Value, lastval)

            Next

            If Not ValoreReplace Is Nothing Then
                matches = Regex.Matches(sqlString, "{@valore}")

                For i As Integer = 0 To matches.Count - 1

                    currValue = matches.Item(i).Value.Replace("{@", "").Replace("}", "")

                    sqlString = sqlString.Replace(matches.Item(i).Value, ValoreReplace.ToString)

                Next
            Else
                sqlString = sqlString.Replace("{@valore}", "")
            End If
            matches = Regex.Matches(sqlString, "{@FILTROTRUST}")
            For i As Integer = 0 To matches.Count - 1
                ' SessionSt is read here regardless of UseSession, so this constructor needs a
                ' session holding UserDom when the text contains {@FILTROTRUST}.
                Dim dtTrustCatene As DataTable = myutil.getDataTable(CommandType.Text, "select * from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on CRM_DOMINI_TRUST.TRUST_ID = CRM_DOMINI_CONDIZ.CONDIZ_ID_TRUST WHERE AMBITI = '" & strAmbiti.Replace("'", "''") & "' AND DOMINIO1 = '" & SessionSt("UserDom").ToString.Replace("'", "''") & "'", "trust", "SqlParser.vb r329", "", "")
                Dim orTrustCatena As String = " AND (CRM_DOMINIO='{SUserDom}'"
                If dtTrustCatene IsNot Nothing Then
                    If dtTrustCatene.Rows.Count > 0 Then
                        orTrustCatena = orTrustCatena & " OR " & String.Join(" OR ", (From t In dtTrustCatene Select "(CRM_DOMINIO=" + t("DOMINIO2").ToString + IIf(t("CONDIZIONALE").ToString = "1", " AND " + t("CONDIZ_CAMPO").ToString + IIf(t("CONDIZ_OPERAT").ToString <> "Contiene", "='" & t("CONDIZ_VALORE").ToString & "'", " like '%" & t("CONDIZ_VALORE").ToString & "%'"), "") + ")"))
                    End If
                End If
                orTrustCatena = orTrustCatena & ")"
                If sqlString.ToUpper.Contains("DECLARE ") Then
                    orTrustCatena = orTrustCatena.Replace("'", "''")
                End If
                sqlString = sqlString.Replace(matches.Item(i).Value, orTrustCatena)
            Next
            ' Used only to parse urlPage into a Uri for its query part; creating the request sends
            ' nothing. A malformed URL throws here.
            Dim req As Net.WebRequest = Net.WebRequest.Create(urlPage)

            'controlla i parametri nella querystring
            matches = Regex.Matches(sqlString, "{Q.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{Q", "").Replace("}", "")
                ' A key absent from the URL yields Nothing, and the token is removed.
                If HttpUtility.ParseQueryString(req.RequestUri.Query).Item(currValue) = Nothing Then
                    sqlString = sqlString.Replace(matches.Item(i).Value, "")
                Else
                    sqlString = sqlString.Replace(matches.Item(i).Value, HttpUtility.ParseQueryString(req.RequestUri.Query).Item(currValue).Replace("''", "'").Replace("'", "''"))
                End If
            Next

            matches = Regex.Matches(sqlString, "{S.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{S", "").Replace("}", "")
                ' This branch runs only when parentPg is Nothing, so values come from SessionSt
                ' when UseSession is True; otherwise the token is removed.
                If Not parentPg Is Nothing AndAlso Not parentPg.Session(currValue) Is Nothing Then
                    sqlString = sqlString.Replace(matches.Item(i).Value, parentPg.Session(currValue))
                Else
                    If UseSession AndAlso Not SessionSt Is Nothing Then
                        ' A missing key converts to Nothing, and String.Replace with a Nothing
                        ' replacement removes the token.
                        sqlString = sqlString.Replace(matches.Item(i).Value, CType(SessionSt(currValue), String))
                    Else
                        sqlString = sqlString.Replace(matches.Item(i).Value, "")
                    End If
                End If

            Next

            If Not FiltroRicerche Is Nothing Then
                matches = Regex.Matches(sqlString, "{@FILTRORICERCHE}")

                For i As Integer = 0 To matches.Count - 1

                    currValue = matches.Item(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(matches.Item(i).Value, FiltroRicerche.ToString)
                Next
            Else
                sqlString = sqlString.Replace("{@FILTRORICERCHE}", "")
            End If

        Else

            Dim dtMex As New DataTable
            ' Loads the row joining the message, its author from CRM_UTENTI, and the saved search
            ' of its list. The {Q...}, domain and {S...} substitutions below read only the first
            ' row.
            dtMex = myutil.getDataTable(CommandType.Text, "SELECT NewsletterMessaggi.Filtro AS FiltroGriglia,CRM_LISTERICERCHE.Filtro,CRM_UTENTI.* FROM ((NewsletterMessaggi INNER JOIN CRM_UTENTI ON NewsletterMessaggi.IdUser=CRM_UTENTI.USER_ID) INNER JOIN NewsletterListeMessaggi ON NewsletterMessaggi.Id=NewsletterListeMessaggi.MessageId) INNER JOIN CRM_LISTERICERCHE ON NewsletterListeMessaggi.listid=CRM_LISTERICERCHE.Id WHERE NewsletterMessaggi.Id=" & mexid.ToString, "dtMex", "SqlParser.vb R.291", "", "")

            matches = Regex.Matches(sqlString, "{W.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{W", "").Replace("}", "")
                strAmbiti = currValue.Split(".")(0)
                Dim lastval As String = mySQLHelper.SQL(currValue.Split(".")(0))
                sqlString = sqlString.Replace(matches.Item(i).Value, lastval)

            Next
            matches = Regex.Matches(sqlString, "{@FILTROTRUST}")
            For i As Integer = 0 To matches.Count - 1
                ' The domain comes from the session when UseSession is set, else from the message
                ' author's USER_DOMINIO. The latter needs dtMex to have a row, or Rows(0) throws.
                Dim dtTrustCatene As DataTable = myutil.getDataTable(CommandType.Text, "select * from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on CRM_DOMINI_TRUST.TRUST_ID = CRM_DOMINI_CONDIZ.CONDIZ_ID_TRUST WHERE AMBITI = '" & strAmbiti.Replace("'", "''") & "' AND DOMINIO1 = '" & If(UseSession AndAlso SessionSt IsNot Nothing, SessionSt("UserDom").ToString, dtMex.Rows(0).Item("USER_DOMINIO").ToString).Replace("'", "''") & "'", "trust", "SqlParser.vb r329", "", "")
                Dim orTrustCatena As String = " AND (CRM_DOMINIO='{SUserDom}'"
                If dtTrustCatene IsNot Nothing Then
                    If dtTrustCatene.Rows.Count > 0 Then
                        orTrustCatena = orTrustCatena & " OR " & String.Join(" OR ", (From t In dtTrustCatene Select "(CRM_DOMINIO=" + t("DOMINIO2").ToString + IIf(t("CONDIZIONALE").ToString = "1", " AND " + t("CONDIZ_CAMPO").ToString + IIf(t("CONDIZ_OPERAT").ToString <> "Contiene", "='" & t("CONDIZ_VALORE").ToString & "'", " like '%" & t("CONDIZ_VALORE").ToString & "%'"), "") + ")"))
                    End If
                End If
                orTrustCatena = orTrustCatena & ")"
                If sqlString.ToUpper.Contains("DECLARE ") Then
                    orTrustCatena = orTrustCatena.Replace("'", "''")
                End If
                sqlString = sqlString.Replace(matches.Item(i).Value, orTrustCatena)
            Next

            'legge i parametri dai dati del messaggio
            matches = Regex.Matches(sqlString, "{Q.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{Q", "").Replace("}", "")
                Dim qVal As String = ""
                ' Here {Q...} names a column of the message row, e.g. {QFiltro} or
                ' {QFiltroGriglia}. An unknown column name throws, and no rows gives an empty
                ' value.
                If dtMex.Rows.Count > 0 Then qVal = dtMex.Rows(0).Item(currValue).ToString
                sqlString = sqlString.Replace(matches.Item(i).Value, qVal.Replace("''", "'").Replace("'", "''"))
            Next

            matches = Regex.Matches(sqlString, "{S.*?}")

            For i As Integer = 0 To matches.Count - 1

                currValue = matches.Item(i).Value.Replace("{S", "").Replace("}", "")
                If UseSession AndAlso Not SessionSt Is Nothing Then
                    sqlString = sqlString.Replace(matches.Item(i).Value, CType(SessionSt(currValue), String))
                Else
                    Dim cmpName As String = ""
                    ' Known session names map to author columns, e.g. {SUserId} to USER_ID.
                    ' Unknown names leave the token in the text unchanged.
                    Select Case currValue.ToLower

                        Case "userdom"
                            cmpName = "USER_DOMINIO"
                        Case "usersid"
                            cmpName = "USER_SID"
                        Case "userid"
                            cmpName = "USER_ID"
                        Case "usergruppo"
                            cmpName = "USER_GRUPPO"
                        Case Else
                            cmpName = ""
                    End Select
                    If cmpName <> "" Then
                        ' Requires at least one message row; Rows(0) throws on an empty table.
                        sqlString = sqlString.Replace(matches.Item(i).Value, dtMex.Rows(0).Item(cmpName))
                    End If

                End If

            Next

            ' In this branch {@valore} is inserted after the {Q...} and {S...} passes, so tokens
            ' inside ValoreReplace stay unexpanded, unlike in the other two branches.
            If Not ValoreReplace Is Nothing Then
                matches = Regex.Matches(sqlString, "{@valore}")

                For i As Integer = 0 To matches.Count - 1

                    currValue = matches.Item(i).Value.Replace("{@", "").Replace("}", "")

                    sqlString = sqlString.Replace(matches.Item(i).Value, ValoreReplace.ToString)

                Next
            Else
                sqlString = sqlString.Replace("{@valore}", "")
            End If

            If Not FiltroRicerche Is Nothing Then
                matches = Regex.Matches(sqlString, "{@FILTRORICERCHE}")

                For i As Integer = 0 To matches.Count - 1

                    currValue = matches.Item(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(matches.Item(i).Value, FiltroRicerche.ToString)
                Next
            Else
                sqlString = sqlString.Replace("{@FILTRORICERCHE}", "")
            End If

        End If

        Return sqlString

    End Function

    ''' <summary>
    ''' Builds one WHERE predicate from a control's value and from two attributes naming the field
    ''' and its type. An empty value returns "" so the caller can skip the condition.
    ''' </summary>
    Public Function getDynamicWhereFromForm(ctrl As Web.UI.Control, fieldAttribute As String, fieldOperator As String, fieldTypeAttribute As String) As String
        Dim ctrlVal As String = getControlValue(ctrl)
        Dim retWhere As String = ""

        If ctrlVal = "" Then Return ctrlVal

        ' Type names are compared case-insensitively; an unrecognized type gives "".
        Select Case getControlAttribute(ctrl, fieldTypeAttribute).ToUpper
            Case "STRING"
                ' Wildcards are added only when fieldOperator is exactly "LIKE". Field NOME with
                ' value ros gives "NOME LIKE '%ros%'", and with "=" gives "NOME = 'ros'".
                retWhere = getControlAttribute(ctrl, fieldAttribute) & " " & fieldOperator & " '" & IIf(fieldOperator = "LIKE", "%", "") & ctrlVal & IIf(fieldOperator = "LIKE", "%", "") & "'"
            Case "INTEGER"
                retWhere = getControlAttribute(ctrl, fieldAttribute) & " " & fieldOperator & " " & ctrlVal
            Case "DATE"
                ' Compares day difference to zero. With field DATA and operator ">=", it gives
                ' "DATEDIFF(d,DATA,CAST('v' AS DATETIME))>=0", true when DATA falls on or before
                ' v.
                retWhere = "DATEDIFF(d," & getControlAttribute(ctrl, fieldAttribute) & ",CAST('" & ctrlVal & "' AS DATETIME))" & fieldOperator & "0"
            Case "BOOLEAN"
                retWhere = getControlAttribute(ctrl, fieldAttribute) & " " & fieldOperator & " '" & ctrlVal & "'"
            Case Else
                retWhere = ""
        End Select

        Return retWhere

    End Function


    Private Function getControlValue(ctrl As Object) As String
        Return ""
    End Function

    Private Function getControlAttribute(ctrl As Web.UI.Control, attributeName As String) As String
        Return ""
    End Function


    ''' <summary>
    ''' Imposta la currente sql file e apre il reder
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    Private Function CurrentFile(ByVal fileName As String) As Boolean
        ' Returns True when a reader is already open, even if fileName names a different file, so
        ' the open file is kept. An empty fileName falls back to sqlFile, and both empty gives
        ' False.
        If currFile Is Nothing Then
            If fileName = "" Then
                If sqlFile = "" Then
                    Return False
                Else
                    ' Assigning through the property, not the field, is what opens the reader.
                    CurrentSqlFile = sqlFile
                End If
            Else
                CurrentSqlFile = fileName
            End If
        End If
        Return True
    End Function

End Class
