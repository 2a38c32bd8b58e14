Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.IO

''' <summary>
''' Expands brace tokens in SQL text with values from the request, session, configuration, database
''' or form controls. Which sources it can use depends on the constructor: the first supplies a
''' page, and the second supplies session state, a URL and a message id.
''' </summary>
Public Class SqlParser

    ''' <summary>
    ''' Holds the normalized value written through SqlFolder, which always starts with "~/" and ends
    ''' with a slash or backslash. CurrentSqlFile appends a file name to it before mapping the path.
    ''' </summary>
    Private folder As String
    Private sqlFile As String
    ''' <summary>
    ''' Stays Nothing until CurrentSqlFile is assigned. CurrentFile tests it to decide whether a
    ''' reader still has to be opened.
    ''' </summary>
    Private currFile As System.IO.StreamReader
    ''' <summary>
    ''' Only the first constructor sets this. When it is not Nothing, parseSqlParams takes its first
    ''' branch and reads Request, Session and Server from this page.
    ''' </summary>
    Private parentPg As System.Web.UI.Page
    ''' <summary>
    ''' Session state from the second constructor. It is read for {S...} tokens, VisuaTab and the
    ''' session id only when no page is available.
    ''' </summary>
    Dim SessionSt As System.Web.SessionState.HttpSessionState
    ''' <summary>
    ''' When True and SessionSt is set, {S...} tokens in the URL and message branches take their
    ''' values from SessionSt before any other fallback.
    ''' </summary>
    Dim UseSession As Boolean = False
    ''' <summary>
    ''' Id of a NewsletterMessaggi row. The message branch of parseSqlParams loads that row joined
    ''' with its user and search list, and uses it to supply {Q...} and {S...} values.
    ''' </summary>
    Dim mexid As Integer
    ''' <summary>
    ''' A non-empty value, with no page present, selects the URL branch of parseSqlParams. There,
    ''' the query string of this URL replaces the request query string.
    ''' </summary>
    Dim urlPage As String
    ''' <summary>
    ''' Source of the connection string, the database type, GUIDbName and GUIXmlPath used throughout
    ''' the expansion.
    ''' </summary>
    Dim GridSettings As New ParamGriglie
    ''' <summary>
    ''' Query helper for every database lookup made while expanding tokens. Both constructors point
    ''' it at GridSettings' connection string and database type.
    ''' </summary>
    Dim myutil As New General

    ''' <summary>
    ''' Page-bound constructor: with a page present, parseSqlParams always uses the first branch,
    ''' and CurrentSqlFile can map paths through Server. SqlFolder is assigned through the property
    ''' so the folder gets normalized.
    ''' </summary>
    Public Sub New(ByVal folderSql As String, ByVal parentPage As System.Web.UI.Page, Optional ByVal file As String = "", Optional ByVal idmex As Integer = 0)
        SqlFolder = folderSql
        parentPg = parentPage
        sqlFile = file
        currFile = Nothing
        mexid = idmex

        myutil.ConnectionString = GridSettings.DataConn
        myutil.DataBase = GridSettings.dbTypeData
    End Sub
    ''' <summary>
    ''' Page-less constructor: parentPg stays Nothing. parseSqlParams then uses the URL branch when
    ''' link is non-empty, and otherwise the message branch driven by idmex. CurrentSqlFile cannot
    ''' be used from here, because its setter dereferences parentPg.Server.
    ''' </summary>
    Public Sub New(ByVal folderSql As String, ByVal parSessionState As System.Web.SessionState.HttpSessionState, ByVal useSess As Boolean, Optional ByVal file As String = "", Optional ByVal idmex As Integer = 0, Optional ByVal link As String = "")
        SqlFolder = folderSql
        SessionSt = parSessionState
        UseSession = useSess
        sqlFile = file
        currFile = Nothing
        mexid = idmex
        urlPage = link

        myutil.ConnectionString = GridSettings.DataConn
        myutil.DataBase = GridSettings.dbTypeData
    End Sub

    ''' <summary>
    ''' Normalizes to an application-relative folder. For example, "sql" becomes "~/sql/", "sql\"
    ''' becomes "~/sql\", "~/sql" becomes "~/sql/", and "~/sql/" stays unchanged. A Nothing value
    ''' throws, because StartsWith is called on it.
    ''' </summary>
    Public Property SqlFolder As String
        Get
            Return folder
        End Get
        Set(ByVal value As String)
            ' Only values lacking "~/" get the prefix. An existing trailing slash or backslash is
            ' kept, so no separator is ever doubled.
            If Not value.StartsWith("~/") Then
                folder = "~/" & value & If(value.EndsWith("/") Or value.EndsWith("\"), "", "/")
            Else
                If Not (value.EndsWith("/") Or value.EndsWith("\")) Then
                    folder = value & "/"
                Else
                    folder = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning a name opens a StreamReader on folder plus the bare file name, mapped to a
    ''' physical path through the page. This requires the page-bound constructor, and a missing file
    ''' makes the assignment throw.
    ''' </summary>
    Public Property CurrentSqlFile As String
        Get
            Return sqlFile
        End Get
        Set(ByVal value As String)
            ' GetFileName drops any directory part, so "sub/q.sql" becomes "q.sql" and is read
            ' from the configured folder, for example as ~/sql/q.sql.
            sqlFile = Path.GetFileName(value)
            currFile = New StreamReader(parentPg.Server.MapPath(folder & sqlFile))
        End Set
    End Property

    ''' <summary>
    ''' Tokens are expanded first, and String.Format then fills positional items. For example,
    ''' "SELECT * FROM T WHERE ID={0}" with params {"5"} gives "...WHERE ID=5". Numeric items such
    ''' as {0} match none of the letter-prefixed token patterns, so they survive the expansion.
    ''' </summary>
    Public Function getSqlFromString(ByVal strSql As String, Optional ByVal params() As String = Nothing, Optional ctrlToSearch As System.Web.UI.Control = Nothing, Optional ValoreReplace As String = Nothing, Optional FiltroRicerche As String = Nothing) As String
        strSql = parseSqlParams(strSql, ctrlToSearch, ValoreReplace, FiltroRicerche)

        ' With params given, any brace left in the expanded text that is not a valid format item
        ' makes String.Format throw. This is why the {@valore} and {@FILTRORICERCHE} tokens are
        ' removed when their values are absent.
        If params IsNot Nothing Then
            Return String.Format(strSql, params)
        Else
            Return strSql
        End If
    End Function

    Private Function parseSqlParams(ByVal sqlString As String, Optional ctrlToSearch As System.Web.UI.Control = Nothing, Optional ValoreReplace As String = Nothing, Optional FiltroRicerche As String = Nothing) As String
        Dim tmpSql As New SQLHelper
        Dim m As System.Text.RegularExpressions.MatchCollection
        Dim key As String = ""
        Dim strValue As String
        Dim ambito As String = ""

        ' riga inserita per evitare errori nelle pagine desktop
        myutil.ConnectionString = GridSettings.DataConn
        myutil.DataBase = GridSettings.dbTypeData

        ' The page branch reads query string, session, form and cookies straight from the current
        ' request.
        If Not parentPg Is Nothing Then
            'Cerco codici da sostituire con relativo valore di Web.Config
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{W.*?}")
            ' The key is the text between "{W" and the first "}". For "{WClienti.x}" the key is
            ' "Clienti.x", so SQLHelper.SQL("Clienti") supplies the text and ambito becomes
            ' "Clienti". With several {W} tokens, ambito keeps the last prefix. With none, it
            ' stays "", which the trust lookup then filters on.
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{W", "").Replace("}", "")
                ambito = key.Split(".")(0)
                Dim WebCfgParam = tmpSql.SQL(key.Split(".")(0))
                sqlString = sqlString.Replace(m(i).Value, WebCfgParam)
            Next

            'Cerco valore da sostituire con relativo VALORE
            'sett 2024
            If Not ValoreReplace Is Nothing Then
                ' In this branch {@valore} is replaced early, so tokens contained in ValoreReplace
                ' are still expanded by the passes that follow.
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@valore}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(m(i).Value, ValoreReplace.ToString())
                Next
            Else
                ' Removing the unused token keeps it out of the SQL and out of String.Format.
                sqlString = sqlString.Replace("{@valore}", "")
            End If

            'Cerco valore da sostituire con relativo TRUST
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@FILTROTRUST}")
            For i As Integer = 0 To m.Count - 1
                ' Runs once per {@FILTROTRUST} match, using the ambito taken from the {W} pass.
                ' Only the first run has an effect, because the first Replace already covers every
                ' copy of the token.
                Dim dtTrust = myutil.getDataTable(CommandType.Text, "select * from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on CRM_DOMINI_TRUST.TRUST_ID = CRM_DOMINI_CONDIZ.CONDIZ_ID_TRUST WHERE AMBITI = '" + ambito + "'", "trust", "SqlParser.vb r329", "", "")
                ' Own-domain condition. Its {SUserDom} is filled by the {S} pass further down.
                Dim sqlStr As String = " AND (CRM_DOMINIO='{SUserDom}'"
                If Not dtTrust Is Nothing AndAlso dtTrust.Rows.Count > 0 Then
                    ' One OR term per trust row, with DOMINIO2 inserted unquoted. For example,
                    ' rows (3, CONDIZIONALE 0) and (4, CONDIZIONALE 1, TIPO, A) give " AND
                    ' (CRM_DOMINIO='{SUserDom}' OR (CRM_DOMINIO=3) OR (CRM_DOMINIO=4 AND
                    ' TIPO='A'))".
                    sqlStr &= " OR " & String.Join(" OR ", dtTrust.AsEnumerable().Select(Function(t) "(CRM_DOMINIO=" + t("DOMINIO2").ToString() + IIf(t("CONDIZIONALE") = 1, " AND " + t("CONDIZ_CAMPO") + "='" + t("CONDIZ_VALORE") + "'", "") + ")"))
                End If

                sqlStr &= ")"

                ' Log 20240126 - sui DataProvider bisogna raddoppiare l'apice per sostituire le eventuali DECLARE
                If sqlString.ToUpper.Contains("DECLARE ") Then
                    sqlStr = sqlStr.Replace("'", "''")
                End If
                sqlString = sqlString.Replace(m(i).Value, sqlStr)
            Next

            'Cerco codici da sostituire con relativo valore di QueryString
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{Q.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{Q", "").Replace("}", "")
                ' VB string comparison treats Nothing and "" as equal, so a missing or empty
                ' parameter removes the token.
                If parentPg.Request.QueryString(key) = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.QueryString(key))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di Session
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{S.*?}")
            ' For example, {SUserDom} becomes Session("UserDom"), and a missing session entry
            ' removes the token.
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{S", "").Replace("}", "")
                If parentPg.Session(key) Is Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Session(key))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di Form (Post)
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{F.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{F", "").Replace("}", "")
                If parentPg.Request.Form(key) = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    ' Single quotes are doubled so the value fits inside a quoted SQL literal:
                    ' O'Neil becomes O''Neil.
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.Form(key).Replace("'", "''"))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di cookie
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{C.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{C", "").Replace("}", "")
                If parentPg.Request.Cookies(key) Is Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.Cookies(key).Value.Replace("'", "''"))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di GUIDbName
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{D.*?}")
            ' Every {D...} token becomes GUIDbName whatever follows the D. When GUIDbName is
            ' empty, the token is removed.
            For i As Integer = 0 To m.Count - 1
                If GridSettings.GUIDbName = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, GridSettings.GUIDbName)
                End If
            Next

            'Cerco codici da sostituire aprendo un file xml
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{X.*?}")
            ' {Xname} is replaced by the whole text of the file at GUIXmlPath & name. The two are
            ' concatenated directly, so GUIXmlPath must end with a path separator, and a missing
            ' file throws.
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{X", "").Replace("}", "")
                Using fileXml As New StreamReader(GridSettings.GUIXmlPath & key.ToString)
                    sqlString = sqlString.Replace(m(i).Value, fileXml.ReadToEnd)
                End Using
            Next

            'Cerco codici da sostituire con relativo valore di CookieUtente
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{U.*?}")
            For i As Integer = 0 To m.Count - 1
            Next

            'Cerco codici da sostituire con relativo valore della tabella ambiti
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#TipoConto.(.)}")
            ' The pattern accepts any two characters after "TipoConto", as in "{#TipoConto.X}".
            ' Each match is replaced by TipoConto from CRM_AMBITI for the area code stored in
            ' Session("VisuaTab").
            For i As Integer = 0 To m.Count - 1
                strValue = "SELECT TipoConto FROM CRM_AMBITI WHERE CodiceAmbito='" + parentPg.Session("VisuaTab") + "'"
                sqlString = sqlString.Replace(m(i).Value, myutil.QueryScalar(CommandType.Text, strValue, "SqlParser.vb R.231", "", "").ToString)
            Next

            'Cerco codici da sostituire con il CodiceContoPadre
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#CodContoPadre.(.)}")
            For i As Integer = 0 To m.Count - 1
                ' Without CODICEPADRE the token becomes "%", which in a LIKE comparison matches
                ' any code.
                If parentPg.Request.QueryString("CODICEPADRE") = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "%")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.QueryString("CODICEPADRE").Replace("'", "''"))
                End If
            Next

            'Cerco codici da sostituire con ANNOCORRENTE
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#AnnoCorrente}")
            For i As Integer = 0 To m.Count - 1
                ' Year and month come from the database server's clock through getdate(), not from
                ' the web server's clock.
                strValue = "SELECT year(getdate()) "
                sqlString = sqlString.Replace(m(i).Value, myutil.QueryScalar(CommandType.Text, strValue, "SqlParser.vb R.251", parentPg.Session.SessionID, "").ToString)
            Next

            'Cerco codici da sostituire con MESECORRENTE
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#MeseCorrente}")
            For i As Integer = 0 To m.Count - 1
                strValue = "SELECT month(getdate()) "
                sqlString = sqlString.Replace(m(i).Value, myutil.QueryScalar(CommandType.Text, strValue, "SqlParser.vb R.263", parentPg.Session.SessionID, "").ToString)
            Next

            ' {P...} tokens stay in the text unless a container control is passed.
            If Not (ctrlToSearch Is Nothing) Then
                'Cerco codici da sostituire con relativo valore del controllo passato per parametro
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{P.*?}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{P", "").Replace("}", "")
                    ' The key must name a control that FindControl can reach from ctrlToSearch.
                    ' Otherwise getControlValue receives Nothing and fails on GetType. An empty
                    ' value removes the token.
                    If getControlValue(ctrlToSearch.FindControl(key)) = Nothing Then
                        sqlString = sqlString.Replace(m(i).Value, "")
                    Else
                        sqlString = sqlString.Replace(m(i).Value, getControlValue(ctrlToSearch.FindControl(key)))
                    End If
                Next
            End If
            ' This pass runs last, so the inserted filter text is not scanned for tokens itself.
            If Not FiltroRicerche Is Nothing Then
                'sett 2024
                'Cerco codici da sostituire con relativo filtro ricerche
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@FILTRORICERCHE}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(m(i).Value, FiltroRicerche.ToString())
                Next
            Else
                sqlString = sqlString.Replace("{@FILTRORICERCHE}", "")
            End If


        ElseIf Not urlPage Is Nothing AndAlso urlPage <> String.Empty Then
            Dim ambiti As String = ""

            'Cerco codici da sostituire con relativo valore di Web.Config
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{W.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{W", "").Replace("}", "")
                ambiti = key.Split(".")(0)
                Dim WebCfgParam = tmpSql.SQL(key.Split(".")(0))
                sqlString = sqlString.Replace(m(i).Value, WebCfgParam)
            Next

            'Cerco valore da sostituire con relativo TRUST
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@FILTROTRUST}")
            For i As Integer = 0 To m.Count - 1
                Dim dtTrust = myutil.getDataTable(CommandType.Text, "select * from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on CRM_DOMINI_TRUST.TRUST_ID = CRM_DOMINI_CONDIZ.CONDIZ_ID_TRUST WHERE AMBITI = '" + ambiti + "'", "trust", "SqlParser.vb r329", "", "")
                Dim sqlStr As String = " AND (CRM_DOMINIO='{SUserDom}'"
                If Not dtTrust Is Nothing AndAlso dtTrust.Rows.Count > 0 Then
                    sqlStr &= " OR " & String.Join(" OR ", dtTrust.AsEnumerable().Select(Function(t) "(CRM_DOMINIO=" + t("DOMINIO2").ToString() + IIf(t("CONDIZIONALE") = 1, " AND " + t("CONDIZ_CAMPO") + "='" + t("CONDIZ_VALORE") + "'", "") + ")"))
                End If

                sqlStr &= ")"

                ' Log 20240126 - sui DataProvider bisogna raddoppiare l'apice per sostituire le eventuali DECLARE
                If sqlString.ToUpper.Contains("DECLARE ") Then
                    sqlStr = sqlStr.Replace("'", "''")
                End If
                sqlString = sqlString.Replace(m(i).Value, sqlStr)
            Next

            'sett 2024
            'Cerco codici da sostituire con relativo VALORE
            If Not ValoreReplace Is Nothing Then
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@valore}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(m(i).Value, ValoreReplace.ToString())
                Next
            Else
                sqlString = sqlString.Replace("{@valore}", "")
            End If

            Dim myRequest As System.Net.WebRequest
            ' Create only parses the URL into RequestUri, and no request is sent. urlPage must be
            ' an absolute URL with a supported scheme.
            myRequest = System.Net.WebRequest.Create(urlPage)

            'Cerco codici da sostituire con relativo valore della pagina padre
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{Q.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{Q", "").Replace("}", "")

                If System.Web.HttpUtility.ParseQueryString(myRequest.RequestUri.Query)(key) Is Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, System.Web.HttpUtility.ParseQueryString(myRequest.RequestUri.Query)(key))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di Session
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{S.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{S", "").Replace("}", "")

                ' With no page, SessionSt(key) is used when UseSession is True. A Nothing entry
                ' then also removes the token, because Replace with a Nothing value deletes the
                ' match.
                If parentPg Is Nothing OrElse parentPg.Session(key) Is Nothing Then

                    If UseSession AndAlso Not SessionSt Is Nothing Then
                        sqlString = sqlString.Replace(m(i).Value, SessionSt(key))
                    Else
                        sqlString = sqlString.Replace(m(i).Value, "")
                    End If
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Session(key))

                End If

            Next

            'Cerco codici da sostituire con relativo valore di Form (Post)
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{F.*?}")
            ' No page exists in this branch, so every {F...} token is removed.
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{F", "").Replace("}", "")
                If parentPg Is Nothing OrElse parentPg.Request.Form(key) = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.Form(key))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di cookie
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{C.*?}")
            ' As with form tokens, no page is present here, so {C...} tokens are removed.
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{C", "").Replace("}", "")
                If parentPg Is Nothing OrElse parentPg.Request.Form(key) = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.Form(key))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di GUIDbName
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{D.*?}")
            For i As Integer = 0 To m.Count - 1
                If GridSettings.GUIDbName = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, GridSettings.GUIDbName)
                End If
            Next

            'Cerco codici da sostituire aprendo un file xml
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{X.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{X", "").Replace("}", "")
                Using fileXml As New StreamReader(GridSettings.GUIXmlPath & key.ToString)
                    sqlString = sqlString.Replace(m(i).Value, fileXml.ReadToEnd)
                End Using
            Next

            'Cerco codici da sostituire con relativo valore di CookieUtente
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{U.*?}")
            For i As Integer = 0 To m.Count - 1
            Next

            'Cerco codici da sostituire con relativo valore della tabella ambiti
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#TipoConto.(.)}")
            For i As Integer = 0 To m.Count - 1
                ' VisuaTab comes from SessionSt. Without usable session state the area code is
                ' empty.
                strValue = "SELECT TipoConto FROM CRM_AMBITI WHERE CodiceAmbito='" + If(UseSession AndAlso SessionSt IsNot Nothing, CStr(SessionSt("VisuaTab")), "") + "'"
                sqlString = sqlString.Replace(m(i).Value, myutil.QueryScalar(CommandType.Text, strValue, "SqlParser.vb R.231", "", "").ToString)
            Next

            'Cerco codici da sostituire con il CodiceContoPadre
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#CodContoPadre.(.)}")
            For i As Integer = 0 To m.Count - 1
                ' CODICEPADRE is read from urlPage's query string, and its quotes are doubled as
                ' in the page branch.
                If System.Web.HttpUtility.ParseQueryString(myRequest.RequestUri.Query)("CODICEPADRE") = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "%")
                Else
                    sqlString = sqlString.Replace(m(i).Value, System.Web.HttpUtility.ParseQueryString(myRequest.RequestUri.Query)("CODICEPADRE").Replace("'", "''"))
                End If
            Next

            'Cerco codici da sostituire con ANNOCORRENTE
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#AnnoCorrente}")
            For i As Integer = 0 To m.Count - 1
                strValue = "SELECT year(getdate()) "
                sqlString = sqlString.Replace(m(i).Value, myutil.QueryScalar(CommandType.Text, strValue, "SqlParser.vb R.251", If(SessionSt Is Nothing, "", SessionSt.SessionID), "").ToString)
            Next

            'Cerco codici da sostituire con MESECORRENTE
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{#MeseCorrente}")
            For i As Integer = 0 To m.Count - 1
                strValue = "SELECT month(getdate()) "
                sqlString = sqlString.Replace(m(i).Value, myutil.QueryScalar(CommandType.Text, strValue, "SqlParser.vb R.263", If(SessionSt Is Nothing, "", SessionSt.SessionID), "").ToString)
            Next

            ' Controls are searched exactly as in the page branch, with the same requirement that
            ' each key names a reachable control.
            If Not (ctrlToSearch Is Nothing) Then
                'Cerco codici da sostituire con relativo valore del controllo passato per parametro
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{P.*?}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{P", "").Replace("}", "")
                    If getControlValue(ctrlToSearch.FindControl(key)) = Nothing Then
                        sqlString = sqlString.Replace(m(i).Value, "")
                    Else
                        sqlString = sqlString.Replace(m(i).Value, getControlValue(ctrlToSearch.FindControl(key)))
                    End If
                Next
            End If

            'Cerco valore da sostituire con relativo filtro ricerche
            If Not FiltroRicerche Is Nothing Then
                ' Inserted last, so the filter text is not expanded further.
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@FILTRORICERCHE}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(m(i).Value, FiltroRicerche.ToString())
                Next
            Else
                sqlString = sqlString.Replace("{@FILTRORICERCHE}", "")
            End If


        Else

            ' The message branch builds values from one joined row of the message, its user and
            ' its search list. The message id must exist: with no row, every Rows(0) access below
            ' fails.
            Dim dtMex As New DataTable
            dtMex = myutil.getDataTable(CommandType.Text, "SELECT NewsletterMessaggi.Filtro AS FiltroGriglia,CRM_LISTERICERCHE.Filtro,CRM_UTENTI.* FROM ((NewsletterMessaggi INNER JOIN CRM_UTENTI ON NewsletterMessaggi.IdUser=CRM_UTENTI.USER_ID) INNER JOIN NewsletterListeMessaggi ON NewsletterMessaggi.Id=NewsletterListeMessaggi.MessageId) INNER JOIN CRM_LISTERICERCHE ON NewsletterListeMessaggi.listid=CRM_LISTERICERCHE.Id WHERE NewsletterMessaggi.Id=" & mexid.ToString, "dtMex", "SqlParser.vb R.291", "", "")
            Dim ambiti As String = ""

            'Cerco codici da sostituire con relativo valore di Web.Config
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{W.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{W", "").Replace("}", "")
                ambiti = key.Split(".")(0)
                Dim WebCfgParam = tmpSql.SQL(key.Split(".")(0))
                sqlString = sqlString.Replace(m(i).Value, WebCfgParam)
            Next

            'Cerco valore da sostituire con relativo TRUST
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@FILTROTRUST}")
            For i As Integer = 0 To m.Count - 1
                Dim dtTrust = myutil.getDataTable(CommandType.Text, "select * from CRM_DOMINI_TRUST left join CRM_DOMINI_CONDIZ on CRM_DOMINI_TRUST.TRUST_ID = CRM_DOMINI_CONDIZ.CONDIZ_ID_TRUST WHERE AMBITI = '" + ambiti + "'", "trust", "SqlParser.vb r329", "", "")
                Dim sqlStr As String = " AND (CRM_DOMINIO='{SUserDom}'"
                If Not dtTrust Is Nothing AndAlso dtTrust.Rows.Count > 0 Then
                    sqlStr &= " OR " & String.Join(" OR ", dtTrust.AsEnumerable().Select(Function(t) "(CRM_DOMINIO=" + t("DOMINIO2").ToString() + IIf(t("CONDIZIONALE") = 1, " AND " + t("CONDIZ_CAMPO") + "='" + t("CONDIZ_VALORE") + "'", "") + ")"))
                End If

                sqlStr &= ")"

                ' Log 20240126 - sui DataProvider bisogna raddoppiare l'apice per sostituire le eventuali DECLARE
                If sqlString.ToUpper.Contains("DECLARE ") Then
                    sqlStr = sqlStr.Replace("'", "''")
                End If
                sqlString = sqlString.Replace(m(i).Value, sqlStr)
            Next

            'Cerco codici da sostituire con relativo valore delle query string
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{Q.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{Q", "").Replace("}", "")
                ' The key is a column name of dtMex, for example {QFiltroGriglia}. Undoubling
                ' quotes before doubling them gives one consistent result: both O'Neil and O''Neil
                ' become O''Neil. An unknown column throws.
                sqlString = sqlString.Replace(m(i).Value, dtMex.Rows(0)(key).replace("''", "'").replace("'", "''"))
            Next

            'Cerco codici da sostituire con relativo valore da dtMex
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{S.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{S", "").Replace("}", "")

                ' Session state wins when enabled. Otherwise four keys are mapped to user columns,
                ' for example {SUserDom} to USER_DOMINIO of the message's owner, which also fills
                ' the trust filter.
                If UseSession AndAlso Not SessionSt Is Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, SessionSt(key))
                Else
                    Select Case key.ToLower
                        Case "userdom"
                            strValue = "USER_DOMINIO"
                        Case "usersid"
                            strValue = "USER_SID"
                        Case "userid"
                            strValue = "USER_ID"
                        Case "usergruppo"
                            strValue = "USER_GRUPPO"
                        Case Else
                            strValue = ""
                    End Select
                    ' Keys outside the four mapped names leave their token in the text unchanged.
                    If strValue <> "" Then sqlString = sqlString.Replace(m(i).Value, dtMex.Rows(0)(strValue))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di Form (Post)
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{F.*?}")
            ' No page exists in the message branch, so {F...} and {C...} tokens are removed.
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{F", "").Replace("}", "")
                If parentPg Is Nothing OrElse parentPg.Request.Form(key) = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.Form(key))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di cookie
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{C.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{C", "").Replace("}", "")
                If parentPg Is Nothing OrElse parentPg.Request.Form(key) = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, parentPg.Request.Form(key))
                End If
            Next

            'Cerco codici da sostituire con relativo valore di GUIDbName
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{D.*?}")
            For i As Integer = 0 To m.Count - 1
                If GridSettings.GUIDbName = Nothing Then
                    sqlString = sqlString.Replace(m(i).Value, "")
                Else
                    sqlString = sqlString.Replace(m(i).Value, GridSettings.GUIDbName)
                End If
            Next

            'Cerco codici da sostituire aprendo un file xml
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{X.*?}")
            For i As Integer = 0 To m.Count - 1
                key = m(i).Value.Replace("{X", "").Replace("}", "")
                Using fileXml As New StreamReader(GridSettings.GUIXmlPath & key.ToString)
                    sqlString = sqlString.Replace(m(i).Value, fileXml.ReadToEnd)
                End Using
            Next

            'Cerco codici da sostituire con relativo valore di CookieUtente
            m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{U.*?}")
            For i As Integer = 0 To m.Count - 1
            Next

            'Cerco valore da sostituire con relativo VALORE
            If Not ValoreReplace Is Nothing Then
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@valore}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(m(i).Value, ValoreReplace.ToString())
                Next
            Else
                sqlString = sqlString.Replace("{@valore}", "")
            End If

            ' Same control lookup as the other branches: each key has to name a control reachable
            ' from ctrlToSearch.
            If Not (ctrlToSearch Is Nothing) Then
                'Cerco codici da sostituire con relativo valore del controllo passato per parametro
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{P.*?}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{P", "").Replace("}", "")
                    If getControlValue(ctrlToSearch.FindControl(key)) = Nothing Then
                        sqlString = sqlString.Replace(m(i).Value, "")
                    Else
                        sqlString = sqlString.Replace(m(i).Value, getControlValue(ctrlToSearch.FindControl(key)))
                    End If
                Next
            End If

            'Cerco valore da sostituire con relativo filtro ricerche
            If Not FiltroRicerche Is Nothing Then
                ' Inserted after all other passes, so the filter is left unexpanded.
                m = System.Text.RegularExpressions.Regex.Matches(sqlString, "{@FILTRORICERCHE}")
                For i As Integer = 0 To m.Count - 1
                    key = m(i).Value.Replace("{@", "").Replace("}", "")
                    sqlString = sqlString.Replace(m(i).Value, FiltroRicerche.ToString())
                Next
            Else
                sqlString = sqlString.Replace("{@FILTRORICERCHE}", "")
            End If

        End If

        Return sqlString
    End Function

    ''' <summary>
    ''' Builds one WHERE condition from a control. The column name is read from the control
    ''' attribute named by fieldAttribute, and the value type from the one named by
    ''' fieldTypeAttribute. The control must carry the type attribute, because ToUpper is called on
    ''' it. An empty value returns "", and an unknown type returns "".
    ''' </summary>
    Public Function getDynamicWhereFromForm(ByVal ctrl As System.Web.UI.Control, ByVal fieldAttribute As String, ByVal fieldOperator As String, ByVal fieldTypeAttribute As String) As String

        Dim ctrlValue As String = getControlValue(ctrl)
        ' Controls that getControlValue does not recognize yield "", so they produce no condition.
        If ctrlValue <> "" Then
            Select Case getControlAttribute(ctrl, fieldTypeAttribute).ToUpper
                Case "STRING"
                    ' For example, column NOME, operator LIKE and value Ro'ss give "NOME LIKE
                    ' '%Ro''ss%'". Wildcards are added only for LIKE.
                    Return getControlAttribute(ctrl, fieldAttribute) & " " & fieldOperator & " '" & IIf(fieldOperator = "LIKE", "%", "") & ctrlValue.Replace("'", "''") & IIf(fieldOperator = "LIKE", "%", "") & "'"
                Case "INTEGER"
                    ' The value goes in unquoted, so it must already be a valid number: "ETA >=
                    ' 30".
                    Return getControlAttribute(ctrl, fieldAttribute) & " " & fieldOperator & " " & ctrlValue
                Case "DATE"
                    ' DATEDIFF(d, column, value) counts the days from the column's date to the
                    ' value. With operator ">=", the result keeps rows whose date is on or before
                    ' the value's day.
                    Return "DATEDIFF(d," & getControlAttribute(ctrl, fieldAttribute) & ",CAST('" & ctrlValue.Replace("'", "''") & "' AS DATETIME))" & fieldOperator & "0"
                Case "BOOLEAN"
                    Return getControlAttribute(ctrl, fieldAttribute) & " " & fieldOperator & " '" & ctrlValue.Replace("'", "''") & "'"
                Case Else
                    Return ""
            End Select
        End If

        ' Reached only when the value is empty, so this returns "".
        Return ctrlValue
    End Function

    ''' <summary>
    ''' Dispatches on the runtime type name in upper case, so a derived control with its own type
    ''' name falls to "". Boolean and date results are converted to strings by VB.
    ''' </summary>
    Private Function getControlValue(ByVal ctrl As Object) As String
        Select Case ctrl.GetType.Name.ToUpper
            Case "TEXTBOX"
                Return DirectCast(ctrl, System.Web.UI.WebControls.TextBox).Text
            Case "DROPDOWNLIST"
                Return DirectCast(ctrl, System.Web.UI.WebControls.DropDownList).SelectedValue
            Case "RADCOMBOBOX"
                Return DirectCast(ctrl, Telerik.Web.UI.RadComboBox).SelectedValue
            Case "RADCOMBOBOXTEXT"
                Return DirectCast(ctrl, Telerik.Web.UI.RadComboBox).Text
            Case "CHECKBOX"
                ' Converted to "True" or "False".
                Return DirectCast(ctrl, System.Web.UI.WebControls.CheckBox).Checked
            Case "RADIOBUTTONLIST"
                Return DirectCast(ctrl, System.Web.UI.WebControls.RadioButtonList).SelectedValue
            Case "RADDATETIMEPICKER"
                ' DbSelectedDate is Nothing when no date is picked. Callers compare with "=
                ' Nothing", which VB treats as equal to "".
                Return DirectCast(ctrl, Telerik.Web.UI.RadDateTimePicker).DbSelectedDate
            ' Unrecognized controls count as empty.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Same name-based dispatch as getControlValue. The result is the HTML attribute from the
    ''' control's markup, or Nothing when that attribute is absent.
    ''' </summary>
    Private Function getControlAttribute(ByVal ctrl As System.Web.UI.Control, ByVal attributeName As String) As String
        Select Case ctrl.GetType.Name.ToUpper
            Case "TEXTBOX"
                Return DirectCast(ctrl, System.Web.UI.WebControls.TextBox).Attributes(attributeName)
            Case "DROPDOWNLIST"
                Return DirectCast(ctrl, System.Web.UI.WebControls.DropDownList).Attributes(attributeName)
            Case "RADCOMBOBOX"
                Return DirectCast(ctrl, Telerik.Web.UI.RadComboBox).Attributes(attributeName)
            Case "CHECKBOX"
                Return DirectCast(ctrl, System.Web.UI.WebControls.CheckBox).Attributes(attributeName)
            Case "RADIOBUTTONLIST"
                Return DirectCast(ctrl, System.Web.UI.WebControls.RadioButtonList).Attributes(attributeName)
            Case "RADDATETIMEPICKER"
                Return DirectCast(ctrl, Telerik.Web.UI.RadDateTimePicker).Attributes(attributeName)
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Opens a reader only if none is open yet: an explicit fileName wins over the stored sqlFile.
    ''' It returns False only when nothing is open and no name is known. Once a reader exists, it
    ''' returns True and ignores a different fileName.
    ''' </summary>
    Private Function CurrentFile(ByVal fileName As String) As Boolean

        If currFile Is Nothing Then
            If fileName = "" Then
                If sqlFile = "" Then
                    Return False
                Else
                    ' Reassigning through the property opens the reader for the name given to the
                    ' constructor.
                    CurrentSqlFile = sqlFile
                End If
            Else
                CurrentSqlFile = fileName
            End If
        End If

        ' True means a reader has been opened, either now or earlier.
        Return True
    End Function

End Class
