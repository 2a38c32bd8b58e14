Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Text
Imports System.Web
Imports HtmlAgilityPack

Public Class General
    'CLASSE di utilità

    'Tipi di connessione
    Public Enum DataBaseType
        ''' <summary>
        ''' These numeric values matter beyond naming: ScriviLog saves dbType into a String
        ''' (MSAccess becomes "2") and converts it back when restoring, and setDbConnection and the
        ''' data methods test for Oracle, AS400 and MSSqlServer to choose caching and command
        ''' timeouts.
        ''' </summary>
        MSSqlServer = 1
        MSAccess = 2
        MySQLServer = 3
        Oracle = 4
        AS400 = 6
        FireBird = 7
        Custom = 999
    End Enum

    'Tipi di messaggio
    Public Enum MessageType
        ''' <summary>
        ''' ScriviLog writes only two of these to the TIPO column: Errore as 1 and Info as 2.
        ''' Exception, ErrorLog, OnlyOnDB and any other value are all stored as 0.
        ''' </summary>
        Errore = 1
        Info = 2
        Exception = 3
        ErrorLog = 4
        OnlyOnDB = 5
    End Enum

    'Implementazione proprietà per passaggio Connessione SQL
    Public Property ConnectionString() As String
        Get
            ' Reads and writes the same storage as the public StringConnection field. ScriviLog
            ' tests this property for Nothing to decide whether to switch to the connection held
            ' in the grid settings.
            Return StringConnection
        End Get
        Set(ByVal Value As String)
            StringConnection = Value
        End Set
    End Property

    'Definizione stringa di Connessione Interna

    Public StringConnection As String
    ''' <summary>
    ''' Chooses which command, adapter and connection objects the connector manager is asked for. It
    ''' also picks the special cases: Oracle connections are cached, and AS400 and MSSqlServer get
    ''' longer timeouts.
    ''' </summary>
    Private dbType As DataBaseType 'Recupero TypeDataBase dalle Griglie

    'Proprietà per DB type (MSSQLServer, MSAccess, Oracle, etc)
    Public Property DataBase() As DataBaseType
        Get
            Return dbType
        End Get
        Set(ByVal Value As DataBaseType)
            dbType = Value
        End Set
    End Property

    'Ritorna Errore nelle function senza MSGBOX
    Private returnMsg As String
    ''' <summary>
    ''' Most methods clear the backing field on entry and fill it only on failure, so it describes
    ''' just the last call. A nested ScriviLog call clears it too, which is why callers set their
    ''' own message after logging.
    ''' </summary>
    Public ReadOnly Property ReturnMessage() As String
        Get
            Return returnMsg
        End Get
    End Property


    'DB Object CONNESSIONE
    Public GENERALCONN As DbConnection
    'DB DataAdapter Object
    Public myDa As DbDataAdapter
    ''' <summary>
    ''' Starts True and is set False only by setDbConnection, once an Oracle connection has been
    ''' stored in application state. Nothing shown resets it. After that point every method on this
    ''' instance leaves the shared connection open instead of closing and disposing it.
    ''' </summary>
    Private MustCloseConnection As Boolean = True
    'True while ScriviLog opens its connection: if that fails, the error goes back to ScriviLog, which writes it to the log file
    <ThreadStatic> Private Shared ScriviLogInCorso As Boolean
    ''' <summary>
    ''' Supplies the fallback connection and type for ScriviLog, the folder for log files written
    ''' when database logging fails, and the base URL used to build the connector manager's path.
    ''' </summary>
    Private GridSettings As ParamGriglie 'Setting Griglie

    ''' <summary>
    ''' Leaves StringConnection as Nothing and dbType as 0, which matches no DataBaseType member.
    ''' Only ScriviLog falls back to the grid settings connection when the string is Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        GridSettings = New ParamGriglie()
    End Sub

    ''' <summary>
    ''' Fixes the connection and database type up front and creates default grid settings.
    ''' </summary>
    Public Sub New(ByVal ConnString As String, ByVal TypeDataBase As DataBaseType)
        MyBase.New()
        StringConnection = ConnString
        dbType = TypeDataBase

        GridSettings = New ParamGriglie()
    End Sub

    ''' <summary>
    ''' The grid settings are shared with the caller. The connection string stays Nothing, so
    ''' ScriviLog takes its connection from these settings.
    ''' </summary>
    Public Sub New(ByVal grdSett As ParamGriglie)
        MyBase.New()
        GridSettings = grdSett
    End Sub

    Public Sub New(ByVal grdSett As ParamGriglie, ByVal ConnString As String, ByVal TypeDataBase As DataBaseType)
        MyBase.New()
        StringConnection = ConnString
        dbType = TypeDataBase

        GridSettings = grdSett
    End Sub

    'Scrive un log
    Public Function ScriviLog(ByVal TipoMsg As MessageType, ByVal Procedura As String, ByVal Testo As String, ByVal Pagina As String, ByVal Sessione As String, Optional ByVal Comando As String = "", Optional ByVal Utente As String = "") As Boolean
        ' Inserts one row into CRM_LOG and returns True. If that fails, it writes a text file to
        ' GridSettings.GUILogPath and returns False. The current connection string and type are
        ' saved first, temporarily swapped for the grid settings values when no string is set, and
        ' restored both after the insert and after the file is written. Every data method calls
        ' this from its catch block.
        Dim mySQL As String = ""

        Dim DataConn As String = StringConnection
        ' Holds the enum's numeric text, for example "1" for MSSqlServer. The implicit conversion
        ' back when dbType is restored relies on those fixed values.
        Dim dbTypeC As String = dbType

        ' Only Nothing triggers the switch to the grid settings connection; a string that is
        ' already set is used as is.
        If ConnectionString Is Nothing Then
            StringConnection = GridSettings.DataConn
            dbType = GridSettings.dbTypeData
        End If

        Dim TypeMsg As String
        Select Case TipoMsg
            Case MessageType.Errore
                TypeMsg = "1"
            Case MessageType.Info
                TypeMsg = "2"
            Case Else
                TypeMsg = "0"
        End Select

        returnMsg = ""
        Try
            ' The key is a literal prefix followed by DateTime.Now.Ticks, so each call produces a
            ' different number. The domain comes from the first row of CRM_DOMINI. Apostrophes in
            ' each text value are doubled, so O'Neil is stored as O''Neil. A Nothing argument
            ' throws here and ends up in the file fallback.
            mySQL = "INSERT INTO CRM_LOG (CODICE, CRM_DOMINIO, TIPO, PROCEDURA, MESSAGGIO, PAGINA, SESSIONE, COMANDO, UTENTEMODIFICA) VALUES (" & _
                                  "'DRK" & Now.Ticks.ToString & "'," & _
                                  "(SELECT TOP 1 DOMINIO_ID FROM CRM_DOMINI)," & _
            TypeMsg & ", " & _
            "'" & Procedura.ToString.Replace("'", "''") & "', " & _
            "'" & Testo.ToString.Replace("'", "''") & "'," & _
            "'" & Pagina.ToString.Replace("'", "''") & "'," & _
            "'" & Sessione.ToString.Replace("'", "''") & "'," & _
            "'" & Comando.ToString.Replace("'", "''") & "', " & _
            "'" & Utente.ToString.Replace("'", "''") & "')"

            returnMsg = ""

            'Insert - Insert Into
            Dim myCmd As New SqlCommand
            ' This command is a SqlCommand whatever dbType says, so the object returned by
            ' setDbConnection must be a SqlConnection for the assignment to succeed. Any other
            ' connection type throws into the file fallback.
            ScriviLogInCorso = True
            myCmd.Connection = setDbConnection(dbType, Pagina.ToString, Sessione.ToString)
            ' Reached only when setDbConnection returns normally. While the flag is set, that
            ' method does not return Nothing on failure: it clears the flag and rethrows.
            ScriviLogInCorso = False
            myCmd.CommandType = CommandType.Text
            myCmd.CommandText = mySQL
            myCmd.ExecuteNonQuery()
            ' A cached Oracle connection is left open because other requests share it through
            ' application state.
            If MustCloseConnection Then
                myCmd.Connection.Close()
                myCmd.Connection.Dispose()
            End If

            ' Restores the caller's connection string and type, so the temporary switch to the
            ' grid settings connection does not leak into later calls on this instance.
            StringConnection = DataConn
            dbType = dbTypeC

            Return True
        Catch ex As Exception

            'Scrivo su file di testo LOG
            Try
                ' The file name is the current time to the second plus .log. Any trailing
                ' backslash is trimmed from the folder so exactly one separator joins them. The
                ' file records the failed SQL and the message that was being logged.
                returnMsg = "ScriviLog: " & ex.Message.ToString & " - " & mySQL.ToString
                Dim filename As String = GridSettings.GUILogPath.TrimEnd("\") & "\" & Now.ToString("yyyyMMdd_HHmmss") & ".log"
                Dim sw As New System.IO.StreamWriter(filename)
                sw.WriteLine("Myutil.ScriviLog threw an exception")
                sw.WriteLine("SQLphrase: " + mySQL)
                sw.WriteLine("Exception.Message: " + ex.Message)
                sw.WriteLine("Exception.Stacktrace: " + ex.StackTrace)
                If ex.InnerException IsNot Nothing Then
                    sw.WriteLine("Exception.InnerException.Message: " + ex.InnerException.Message)
                End If
                sw.WriteLine("Original exception message: " + Testo)
                sw.WriteLine("Original exception page: " + Pagina)
                sw.WriteLine("Original exception procedure: " + Procedura)
                sw.Close()
                StringConnection = DataConn
                dbType = dbTypeC
            Catch
                ' Intentionally swallow any exceptions here - we already have one and we must not allow a new one to overwrite it
            End Try
        End Try
        ' Reached only after the catch path, whether or not the log file could be written.
        Return False
    End Function



    'Recover AppSetting Configuration
    Public Function RecoverAppSetting(ByVal name As String, ByVal pagina As String, Optional ByVal sessione As String = "") As String
        ' AppSettingsReader.GetValue throws when the key is missing. That case is logged and
        ' returns Nothing, with the reason in ReturnMessage.
        returnMsg = ""
        Try
            Dim Conf As New System.Configuration.AppSettingsReader()
            Dim ConfVal As String = Conf.GetValue(name, GetType(String))
            Return ConfVal
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "RecoverAppSetting - name:" + name.ToString, ex.Message.ToString, pagina.ToString, sessione.ToString)
            returnMsg = "RecoverAppSetting: " & ex.Message.ToString
            Return Nothing
        End Try
    End Function

    'Change AppSetting in WEB.CONFIG
    Public Function ChangeAppSetting(ByVal docName As String, ByVal key As String, ByVal value As String, ByVal pagina As String, ByVal sessione As String) As Boolean
        ' Rewrites the whole configuration file. If an add element with this key exists, its value
        ' is updated; otherwise a new add element is appended to the appSettings node. If the file
        ' has no appSettings node, the method throws and returns False.
        Try
            Dim doc As New Xml.XmlDocument()
            'Carica il documento XML dal file indicato.
            doc.Load(docName)
            Dim myAppSettings As Xml.XmlNode = doc.SelectSingleNode("//appSettings")

            ' The leading // makes the search run over the whole document, not only under
            ' appSettings, so the first add element anywhere with a matching key attribute is the
            ' one updated. A key that contains an apostrophe makes the XPath invalid and the
            ' method returns False.
            Dim myElement As Xml.XmlElement = myAppSettings.SelectSingleNode("//add[@key='" + key + "']")

            If Not myElement Is Nothing Then
                myElement.SetAttribute("value", value)
            Else
                Dim myNewElement As Xml.XmlElement = doc.CreateElement("add")
                myNewElement.SetAttribute("key", key)
                myNewElement.SetAttribute("value", value)
                myAppSettings.AppendChild(myNewElement)
            End If
            ' A Nothing encoding makes XmlTextWriter write UTF-8. The file is overwritten with the
            ' indented document.
            Dim txt As New Xml.XmlTextWriter(docName, Nothing)
            txt.Formatting = Xml.Formatting.Indented
            doc.WriteTo(txt)
            txt.Flush()
            txt.Close()
            Return True
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "ChangeAppSetting", ex.Message.ToString, pagina.ToString, sessione.ToString)
            Return False
        End Try
    End Function

#Region "Change Connection"
    'Change CONNECTION in WEB.CONFIG
    Public Function ChangeConnection(ByVal docName As String, ByVal name As String, ByVal value As String, ByVal pagina As String, ByVal sessione As String) As Boolean
        ' Same update-or-append flow as ChangeAppSetting, applied to the name and connectionString
        ' attributes under connectionStrings. Failures are logged under the procedure name
        ' ChangeAppSetting.
        Try
            Dim doc As New Xml.XmlDocument()
            'Carica il documento XML dal file indicato.
            doc.Load(docName)
            Dim myAppSettings As Xml.XmlNode = doc.SelectSingleNode("//connectionStrings")

            Dim myElement As Xml.XmlElement = myAppSettings.SelectSingleNode("//add[@name='" + name + "']")

            If Not myElement Is Nothing Then
                myElement.SetAttribute("connectionString", value)
            Else
                Dim myNewElement As Xml.XmlElement = doc.CreateElement("add")
                myNewElement.SetAttribute("name", name)
                myNewElement.SetAttribute("connectionString", value)
                myAppSettings.AppendChild(myNewElement)
            End If
            Dim txt As New Xml.XmlTextWriter(docName, Nothing)
            txt.Formatting = Xml.Formatting.Indented
            doc.WriteTo(txt)
            txt.Flush()
            txt.Close()
            Return True
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "ChangeAppSetting", ex.Message.ToString, pagina.ToString, sessione.ToString)
            Return False
        End Try
    End Function

    'Change Session State in WEB.CONFIG
    Public Function ChangeSessionState(ByVal docName As String, ByVal name As String, ByVal value As String, ByVal pagina As String, ByVal sessione As String) As Boolean
        Try
            Dim doc As New Xml.XmlDocument()
            'Carica il documento XML dal file indicato.
            doc.Load(docName)
            Dim mySessionState As Xml.XmlNode = doc.SelectSingleNode("//sessionState")

            ' Changes only an attribute that already exists. If the attribute or the sessionState
            ' node is missing, Nothing is dereferenced and the method returns False without
            ' writing the file.
            mySessionState.Attributes(name).Value = value


            Dim txt As New Xml.XmlTextWriter(docName, Nothing)
            txt.Formatting = Xml.Formatting.Indented
            doc.WriteTo(txt)
            txt.Flush()
            txt.Close()
            Return True
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "ChangeSessionState", ex.Message.ToString, pagina.ToString, sessione.ToString)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Sets, adds or removes one query-string parameter, matching its name without regard to case.
    ''' With del = 1 the parameter is removed, or the URL is returned unchanged if it is absent.
    ''' With qsValue Nothing the name is kept with an empty value.
    ''' </summary>
    Public Function ChangeQueryStringValue(ByVal oldUrl As String, ByVal qsName As String, ByVal qsValue As String, Optional ByVal del As Integer = 0) As String
        Dim newUrl As String = ""
        ' The leading "&" shifts every index by one, so a match found in this copy lines up with
        ' the position just past the "?" or "&" in oldUrl. For page.aspx?id=5&x=1, the "&ID="
        ' match is at 10 while "?" sits at 9 in oldUrl.
        Dim upperUrl As String = ("&" & oldUrl).ToUpper().Replace("?", "&")
        If (InStr(upperUrl, "&" & qsName.ToUpper & "=") <> 0) Then
            ' The extra trailing "&" lets the IndexOf search for the end always find a terminator,
            ' even for the last parameter. It is removed again at the end.
            oldUrl = oldUrl & "&"

            Dim startPos As Integer
            Dim endPos As Integer

            If del = 1 Then
                startPos = upperUrl.IndexOf("&" + qsName.ToUpper + "=")
                ' Removal cuts from the parameter name through its "&". For page.aspx?id=5&x=1
                ' this gives startPos 10 and endPos 15, leaving page.aspx?x=1 after the final
                ' trim.
                endPos = oldUrl.IndexOf("&", startPos) + 1
            Else
                ' Adding the name length plus one skips past the "=". For id it gives 10+2+1=13,
                ' so only the value 5 is replaced, and id=7 yields page.aspx?id=7&x=1.
                startPos = upperUrl.IndexOf("&" + qsName.ToUpper + "=") + qsName.Length + 1
                endPos = oldUrl.IndexOf("&", startPos)
            End If

            Dim before As String
            Dim tmpAfter As String
            before = oldUrl.Substring(0, startPos)
            tmpAfter = oldUrl.Substring(endPos)
            If del = 1 Or qsValue Is Nothing Then
                newUrl = before + tmpAfter
            Else
                newUrl = before + qsValue.ToString + tmpAfter
            End If

            ' Removes the "&" appended earlier.
            newUrl = newUrl.Substring(0, newUrl.Length - 1)
        Else

            If del = 1 Then
                Return oldUrl
            End If

            ' An absent parameter is appended with "?" when the URL has no query yet. If it
            ' already has one, it is joined with "&", which is skipped when the URL already ends
            ' in "?" or "&".
            If oldUrl.EndsWith("?") Then
                newUrl = oldUrl & qsName & "=" & qsValue
            ElseIf (InStr(oldUrl, "?") <> 0) Then
                If (oldUrl.EndsWith("&")) Then
                    newUrl = oldUrl & qsName & "=" & qsValue
                Else
                    newUrl = oldUrl & "&" & qsName & "=" & qsValue

                End If
            Else
                newUrl = oldUrl & "?" & qsName & "=" & qsValue
            End If
        End If
        Return newUrl
    End Function

    'Recupero Databaser Connection
    Public Function setDbConnection(ByVal typeConn As DataBaseType, ByVal pagina As String, ByVal sessione As String) As Object
        ' Returns the open connection held in GENERALCONN, creating it through the connector
        ' manager on first use and reopening it with the current StringConnection when it is
        ' closed. An already open connection is reused as is. On failure it returns Nothing. The
        ' command then has no connection and throws when it runs, so the error lands in the
        ' caller's catch.
        returnMsg = ""
        Try
            'Recupero la connessione Oracle condivisa in cache applicazione
            If HttpContext.Current IsNot Nothing Then
                If typeConn = DataBaseType.Oracle Then
                    ' Inside a web request, an Oracle connection already cached in application
                    ' state under this connection string replaces the instance's own connection.
                    If HttpContext.Current.Application(StringConnection) IsNot Nothing Then GENERALCONN = HttpContext.Current.Application(StringConnection)
                End If
            End If


            If GENERALCONN Is Nothing Then
                ' The connector path is the application URL with its trailing slash trimmed, one
                ' slash, and the General_ParamDir setting.
                GENERALCONN = ConnectorManager.ConnectorObjectManager.GetConnectionObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, typeConn)
                GENERALCONN.ConnectionString = StringConnection
                GENERALCONN.Open()
            Else
                If GENERALCONN.State = ConnectionState.Closed Then
                    GENERALCONN.ConnectionString = StringConnection
                    GENERALCONN.Open()
                End If
            End If

            'Salvo la connessione Oracle in cache applicazione
            If HttpContext.Current IsNot Nothing Then
                If typeConn = DataBaseType.Oracle Then
                    ' Caching under the connection string lets later instances using the same
                    ' string find and share this connection. That is why MustCloseConnection is
                    ' cleared here.
                    HttpContext.Current.Application(StringConnection) = GENERALCONN
                    MustCloseConnection = False
                End If
            End If

            Return GENERALCONN
        Catch ex As Exception
            ' During ScriviLog's own connection attempt, logging this failure would call ScriviLog
            ' again. Clearing the flag and rethrowing sends the error to ScriviLog's catch, which
            ' writes the log file instead.
            If ScriviLogInCorso Then
                ScriviLogInCorso = False
                Throw
            End If
            ScriviLog(MessageType.Errore, "setDbConnection", ex.Message.ToString, pagina.ToString, sessione.ToString)
            returnMsg = "setDbConnection: " & ex.Message.ToString
            Return Nothing
        End Try
    End Function
    'Recupero dBCommand
    Public Function getCommand(ByVal typeText As CommandType, ByVal SQLPhrase As String, ByVal pagina As String, ByVal sessione As String) As Object
        ' Returns a command bound to an open connection but neither runs nor closes it, so closing
        ' is the caller's job. InsertUpdateDelete closes it after use.
        Dim myCmd As DbCommand
        myCmd = Nothing

        returnMsg = ""
        Try
            myCmd = ConnectorManager.ConnectorObjectManager.GetCommandObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, dbType)

            myCmd.Connection = setDbConnection(dbType, pagina.ToString, sessione.ToString)
            myCmd.CommandType = typeText
            myCmd.CommandText = SQLPhrase

            Return myCmd
        Catch ex As Exception

            ScriviLog(MessageType.Errore, "getCommand", ex.Message.ToString, pagina.ToString, sessione.ToString, SQLPhrase.ToString)
            returnMsg = "Function setDbConnection: " & ex.Message.ToString & vbCrLf & SQLPhrase.ToString
            Return Nothing
        End Try
    End Function

    'Recupero Dataset
    Public Function getDataSet(ByVal typeText As CommandType, ByVal SQLPhrase As String, ByVal dsName As String, ByVal pagina As String, Optional ByVal sessione As String = "", Optional ByVal utente As String = "") As DataSet
        ' Fills a table named dsName with the query result. AS400 queries get a 2000-second
        ' timeout; other types keep the provider default. On failure the error is logged and
        ' Nothing is returned.
        Dim myDs As New DataSet
        returnMsg = ""
        Try
            Dim myCmd As DbCommand
            myCmd = ConnectorManager.ConnectorObjectManager.GetCommandObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, dbType)
            myDa = ConnectorManager.ConnectorObjectManager.GetDataAdapterObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, dbType)

            myCmd.Connection = setDbConnection(dbType, pagina.ToString, sessione.ToString)
            myCmd.CommandType = typeText
            myCmd.CommandText = SQLPhrase

            If dbType = DataBaseType.AS400 Then myCmd.CommandTimeout = 2000

            myDa.SelectCommand = myCmd
            ' The adapter is stored in the public myDa field, so it stays reachable after the
            ' call.
            myDa.Fill(myDs, dsName)

            If MustCloseConnection Then
                myCmd.Connection.Close()
                myCmd.Connection.Dispose()
            End If

            Return myDs

        Catch ex As Exception
            ScriviLog(MessageType.Errore, "getDataSet", ex.Message.ToString, pagina.ToString, sessione.ToString, SQLPhrase.ToString, utente)
            returnMsg = "Function getDataSet:" & ex.Message.ToString & vbCrLf & SQLPhrase.ToString
            Return Nothing

        Finally
            ' Runs on both paths, after the return value has already been chosen.
            myDs.Dispose()

        End Try
    End Function

    'Recupero Datatable
    Public Function getDataTable(ByVal typeText As CommandType, ByVal SQLPhrase As String, ByVal dsName As String, ByVal pagina As String, Optional ByVal sessione As String = "", Optional ByVal utente As String = "") As DataTable
        ' Same flow as getDataSet, but MSSqlServer also gets the 2000-second timeout. Only the
        ' first result table is returned, as a copy.
        Dim myDs As New DataSet
        returnMsg = ""
        Try
            Dim myCmd As DbCommand
            myCmd = ConnectorManager.ConnectorObjectManager.GetCommandObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, dbType)
            myDa = ConnectorManager.ConnectorObjectManager.GetDataAdapterObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, dbType)

            myCmd.Connection = setDbConnection(dbType, pagina.ToString, sessione.ToString)
            myCmd.CommandType = typeText
            myCmd.CommandText = SQLPhrase

            If dbType = DataBaseType.AS400 Then
                myCmd.CommandTimeout = 2000
            ElseIf dbType = DataBaseType.MSSqlServer Then
                myCmd.CommandTimeout = 2000
            End If

            myDa.SelectCommand = myCmd
            myDa.Fill(myDs, dsName)
            If MustCloseConnection Then
                myCmd.Connection.Close()
                myCmd.Connection.Dispose()
            End If

            ' Copy produces a standalone table, not tied to the DataSet that the Finally block
            ' disposes. A query that returns no result set fails here and the method returns
            ' Nothing.
            Return myDs.Tables(0).Copy

        Catch ex As Exception
            ScriviLog(MessageType.Errore, "getDataTable", ex.Message.ToString, pagina.ToString, sessione.ToString, SQLPhrase.ToString, utente.ToString)
            returnMsg = "Function getDataTable:" & ex.Message.ToString & vbCrLf & SQLPhrase.ToString
            Return Nothing

        Finally
            myDs.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows. The result is True on success, or False with the
    ''' error logged and put in ReturnMessage.
    ''' </summary>
    Public Function ExecuteSQLCommand(ByVal SQLPhrase As String, ByVal pagina As String, ByVal sessione As String, Optional ByVal typeText As CommandType = CommandType.Text, Optional ByVal Utente As String = "") As Boolean
        returnMsg = ""
        Try
            Dim myCmd As DbCommand
            myCmd = ConnectorManager.ConnectorObjectManager.GetCommandObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, dbType)
            myCmd.Connection = setDbConnection(dbType, pagina.ToString, sessione.ToString)
            myCmd.CommandType = typeText
            myCmd.CommandText = SQLPhrase
            myCmd.ExecuteNonQuery()
            If MustCloseConnection Then
                myCmd.Connection.Close()
                myCmd.Connection.Dispose()
            End If
            Return True
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "ExecuteSQLCommand", ex.Message.ToString, pagina.ToString, sessione.ToString, SQLPhrase.ToString, Utente)
            returnMsg = "ERR: Function ExecuteSQLCommand:" & ex.Message.ToString & vbCrLf & SQLPhrase.ToString
            Return False
        End Try
    End Function

    'Esegue un comando con i parametri @ legati ai valori, nell'ordine in cui compaiono
    Public Function InsertUpdateDelete(ByVal typeText As CommandType, ByVal SQLPhrase As String, ByVal sessione As String, ByVal pagina As String, ByVal ParamArray values() As Object) As Boolean
        ' Binds each distinct @name in the SQL, in order of first appearance, to the value at the
        ' same position. For "UPDATE T SET A=@a, B=@b WHERE C=@a", @a takes values(0) and @b takes
        ' values(1). Nothing becomes DBNull. Fewer values than names throws and returns False;
        ' extra values are ignored.
        returnMsg = ""
        Try
            Dim myCmd As DbCommand = getCommand(typeText, SQLPhrase, pagina, sessione)
            ' The pattern also matches @ sequences inside string literals in the SQL, so those
            ' count as parameters and shift the positions of the ones that follow.
            Dim names = System.Text.RegularExpressions.Regex.Matches(SQLPhrase, "@\w+").Cast(Of System.Text.RegularExpressions.Match).Select(Function(m) m.Value).Distinct().ToList()
            For i As Integer = 0 To names.Count - 1
                Dim param As DbParameter = myCmd.CreateParameter()
                param.ParameterName = names(i)
                param.Value = If(values(i), DBNull.Value)
                myCmd.Parameters.Add(param)
            Next
            myCmd.ExecuteNonQuery()
            If MustCloseConnection Then
                myCmd.Connection.Close()
                myCmd.Connection.Dispose()
            End If
            Return True
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "InsertUpdateDelete", ex.Message.ToString, pagina.ToString, sessione.ToString, SQLPhrase.ToString)
            returnMsg = "ERR: Function InsertUpdateDelete:" & ex.Message.ToString & vbCrLf & SQLPhrase.ToString
            Return False
        End Try
    End Function

    'Esegue
    Public Function QueryScalar(ByVal typeText As CommandType, ByVal SQLPhrase As String, ByVal pagina As String, ByVal Sessione As String, Optional ByVal Utente As String = "") As Object
        ' Returns the first column of the first row. A query with no rows gives Nothing, which a
        ' failure also returns, so only ReturnMessage tells the two apart. A database NULL comes
        ' back as DBNull.
        Dim returnValue As New Object
        returnMsg = ""
        Try
            Dim myCmd As DbCommand
            myCmd = ConnectorManager.ConnectorObjectManager.GetCommandObject(GridSettings.GUIAppURL.TrimEnd("/") + "/" + My.Settings.General_ParamDir, dbType)
            myCmd.Connection = setDbConnection(dbType, pagina.ToString, Sessione.ToString)
            myCmd.CommandType = typeText
            myCmd.CommandText = SQLPhrase
            returnValue = myCmd.ExecuteScalar()
            If MustCloseConnection Then
                myCmd.Connection.Close()
                myCmd.Connection.Dispose()
            End If
            Return returnValue
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "QueryScalar", ex.Message.ToString, pagina.ToString, Sessione.ToString, SQLPhrase.ToString, Utente)
            returnMsg = "Function QueryScalar:" & ex.Message.ToString & vbCrLf & SQLPhrase.ToString
            Return Nothing
        End Try
    End Function

    Public Function InviaEmail(ByVal smtpServer As String, ByVal MailFrom As String, ByVal MailTO As String, ByVal MailCC As String, ByVal MailCCN As String, ByVal Oggetto As String, ByVal Messaggio As String, ByVal pagina As String, ByVal sessione As String, Optional ByVal AperturaMail As String = "", Optional ByVal ChiusuraMail As String = "", Optional ByVal Attachment As Boolean = False, Optional ByVal Allegato As String = "", Optional ByVal ImageUrl As String = "", Optional ByVal myUserSMTP As String = "", Optional ByVal myPswSMTP As String = "") As Boolean
        'Funzione che permette di inviare e-mail
        Dim myMailMessage As New System.Net.Mail.MailMessage
        ' Each stage has its own Try, so the log entry shows which stage failed, and the method
        ' stops at the first failure with False. All three address lists must be non-Nothing
        ' strings; pass an empty string for an unused list.
        returnMsg = ""

        'Aggiunta dei destinatari al campo TO
        Try
            Dim i As Integer
            ' Entries are separated by ";" and empty entries are skipped, so "A;;B;" adds A and B.
            ' An entry the address parser rejects fails the whole send.
            For i = 0 To MailTO.Split(";").Length - 1
                If Not String.IsNullOrEmpty(MailTO.Split(";")(i)) Then
                    myMailMessage.To.Add(MailTO.Split(";")(i))
                End If
            Next
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "InviaEmail MailTo", ex.Message.ToString & " - " & smtpServer & " - " & myUserSMTP & " - " & MailFrom & " - " & MailTO, pagina.ToString, sessione.ToString)
            returnMsg = "Function InviaEmail:" & ex.Message.ToString & vbCrLf & MailTO.ToString
            Return False
        End Try
        'Aggiunta dei destinatari al campo CC
        Try
            Dim i As Integer
            For i = 0 To MailCC.Split(";").Length - 1
                If Not String.IsNullOrEmpty(MailCC.Split(";")(i)) Then
                    myMailMessage.CC.Add(MailCC.Split(";")(i))
                End If
            Next
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "InviaEmail CC", ex.Message.ToString & " - " & smtpServer & " - " & myUserSMTP & " - " & MailFrom & " - " & MailTO, pagina.ToString, sessione.ToString)
            returnMsg = "Function InviaEmail:" & ex.Message.ToString & vbCrLf & MailCC.ToString
            Return False
        End Try

        'Aggiunta dei destinatari al campo CCN
        Try
            Dim i As Integer
            For i = 0 To MailCCN.Split(";").Length - 1
                If Not String.IsNullOrEmpty(MailCCN.Split(";")(i)) Then
                    myMailMessage.Bcc.Add(MailCCN.Split(";")(i))
                End If
            Next
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "InviaEmail CCN", ex.Message.ToString & " - " & smtpServer & " - " & myUserSMTP & " - " & MailFrom & " - " & MailTO, pagina.ToString, sessione.ToString)
            returnMsg = "Function InviaEmail:" & ex.Message.ToString & vbCrLf & MailCCN.ToString
            Return False
        End Try



        Dim myBodyMail As String = ""
        Dim myPosizione As Integer = 0
        'Creazione messaggio e Oggetto
        Try
            myMailMessage.From = New System.Net.Mail.MailAddress(MailFrom)
            myPosizione = 1
            ' Carriage returns and line feeds are removed because the subject must be a single
            ' line.
            myMailMessage.Subject = Oggetto.Replace(vbCr, "").Replace(vbLf, "")
            myPosizione = 2
            ' The HTML body is the opening text, the message and the closing text, joined with
            ' nothing in between.
            myBodyMail = AperturaMail
            ' myPosizione records how far building got. The catch logs it, so a value of 1 means
            ' From was set but setting Subject failed.
            myPosizione = 3
            myBodyMail += Messaggio
            myPosizione = 4
            myBodyMail += ChiusuraMail
            myPosizione = 5
            If Attachment Then
                Try
                    ' The path is ImageUrl and Allegato joined with no separator, so ImageUrl must
                    ' end with one. A failure here is only logged, and the mail is sent without
                    ' the attachment.
                    Dim attachedFile As New System.Net.Mail.Attachment(ImageUrl & Allegato)
                    myMailMessage.Attachments.Add(attachedFile)
                Catch ex As Exception
                    ScriviLog(MessageType.Errore, "InviaEmail Allegato", ex.Message.ToString & " - " & Oggetto & " - " & smtpServer & " - " & myUserSMTP & " - " & MailFrom & " - " & MailTO, pagina.ToString, sessione.ToString)
                End Try
            End If

            myPosizione = 6
            myMailMessage.Body = myBodyMail
            myPosizione = 7
            myMailMessage.IsBodyHtml = True
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "InviaEmail Creazione Mail", ex.Message.ToString & " - " & myPosizione.ToString & " - " & smtpServer & " - " & myUserSMTP & " - " & MailFrom & " - " & MailTO & " - " & myBodyMail.ToString, pagina.ToString, sessione.ToString)
            returnMsg = "Function InviaEmail:" & ex.Message.ToString
            Return False
        End Try

        'Creazione SMTP
        Try

            Dim mySmtpClient As New System.Net.Mail.SmtpClient(smtpServer)
            ' Credentials are always set, even when user and password are empty strings.
            mySmtpClient.Credentials = New System.Net.NetworkCredential(myUserSMTP, myPswSMTP)
            mySmtpClient.Send(myMailMessage)

            Return True
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "InviaEmail", ex.Message.ToString & " - " & smtpServer & " - " & myUserSMTP & " - " & MailFrom & " - " & MailTO, pagina.ToString, sessione.ToString)
            returnMsg = "Function InviaEmail:" & ex.Message.ToString
            Return False
        Finally
            'releases the attached files (Mono's MailMessage.Dispose leaves them open)
            myMailMessage.Attachments.Dispose()
        End Try
    End Function

    'Funzione di conversione da DataTime a TimeStamp
    Public Function DateToTimeStamp(ByVal Data As DateTime, ByVal pagina As String, ByVal sessione As String) As Long
        ' Counts whole seconds from the fixed reference moment to Data, with no time-zone
        ' conversion. A value one day after the reference gives 86400. Because the reference
        ' literal has the same day and month field, the culture's day/month order does not change
        ' it.
        returnMsg = ""
        Try
            Return DateDiff("s", "01/01/1970 00:00:00", Data)
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "DateToTimeStamp", ex.Message.ToString, pagina.ToString, sessione.ToString, Data.ToString)
            returnMsg = "Function DateToTimeStamp:" & ex.Message.ToString & vbCrLf & Data.ToString
            Return 0
        End Try
    End Function

    'Funzione di conversione da TimeStamp a DataTime
    Public Function TimeStampToDate(ByVal TimeStamp As Long, ByVal pagina As String, ByVal sessione As String) As DateTime
        ' Inverse of DateToTimeStamp, so 86400 gives one day after the reference moment. On
        ' failure Nothing is returned, which for DateTime becomes DateTime.MinValue. Errors are
        ' logged and reported under the DateToTimeStamp name.
        returnMsg = ""
        Try
            Return DateAdd("s", TimeStamp, "01/01/1970 00:00:00")
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "DateToTimeStamp", ex.Message.ToString, pagina.ToString, sessione.ToString, TimeStamp.ToString)
            returnMsg = "Function DateToTimeStamp:" & ex.Message.ToString & vbCrLf & TimeStamp.ToString
            Return Nothing
        End Try
    End Function

    'Funzione di hashing della password
    Public Function EncryptPassword(ByVal password As String, ByVal pagina As String, ByVal sessione As String) As String
        ' Hashes the UTF-8 bytes of the password and returns the 16-byte digest as Base64, which
        ' is always 24 characters. The same input always gives the same text. A Nothing password
        ' throws and returns Nothing.
        returnMsg = ""
        Try
            Dim encodedPassword As New UTF8Encoding
            Dim byteValue() As Byte
            Dim byteHash() As Byte
            byteValue = encodedPassword.GetBytes(password)
            byteHash = New System.Security.Cryptography.MD5CryptoServiceProvider().ComputeHash(byteValue)
            Return Convert.ToBase64String(byteHash)
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "EncryptPassword", ex.Message.ToString, pagina.ToString, sessione.ToString, "")
            returnMsg = "Function EncryptPassword:" & ex.Message.ToString
            Return Nothing
        End Try
    End Function

    'Funzione passwordMatch
    Private Function PasswordsMatch(ByVal pwd1 As String, ByVal pwd2 As String, ByVal pagina As String, ByVal sessione As String) As Boolean
        ' pwd1 is the plain password and pwd2 the stored hash. pwd1 is hashed with EncryptPassword
        ' and compared as text, so pwd2 must have come from the same function.
        returnMsg = ""
        Try
            pwd1 = EncryptPassword(pwd1, pagina.ToString, sessione.ToString)
            If pwd1 = pwd2 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ScriviLog(MessageType.Errore, "PasswordsMatch", ex.Message.ToString, pagina.ToString, sessione.ToString)
            returnMsg = "Function PasswordsMatch:" & ex.Message.ToString
            Return False
        End Try
    End Function
    'Funzione di sostituzione degli spazi con caratteri underline (utilizzata per i Codici dei tipi gridview)
    Public Function ReplaceString(ByVal Str As String) As String
        ' Spaces become underscores and the listed punctuation is dropped. The lowercase accented
        ' vowels shown lose their accents, while uppercase ones are kept as they are. Order
        ' matters: "&rsquo;" is removed before the lone "&", because otherwise its letters and ";"
        ' would remain.
        ReplaceString = Replace(Str, " ", "_")
        ReplaceString = Replace(ReplaceString, "-", "")
        ReplaceString = Replace(ReplaceString, "/", "")
        ReplaceString = Replace(ReplaceString, "\", "")
        ReplaceString = Replace(ReplaceString, "(", "")
        ReplaceString = Replace(ReplaceString, ")", "")
        ReplaceString = Replace(ReplaceString, Chr(34), "")
        ReplaceString = Replace(ReplaceString, "&rsquo;", "")
        ReplaceString = Replace(ReplaceString, "&", "")
        ReplaceString = Replace(ReplaceString, "?", "")
        ReplaceString = Replace(ReplaceString, "%", "")
        ReplaceString = Replace(ReplaceString, "<", "")
        ReplaceString = Replace(ReplaceString, ">", "")
        ReplaceString = Replace(ReplaceString, ".", "")
        ReplaceString = Replace(ReplaceString, ":", "")
        ReplaceString = Replace(ReplaceString, "|", "")
        ReplaceString = Replace(ReplaceString, "@", "")
        ReplaceString = Replace(ReplaceString, "#", "")
        ReplaceString = Replace(ReplaceString, ",", "")
        ReplaceString = Replace(ReplaceString, "'", "")
        ReplaceString = Replace(ReplaceString, "’", "")
        ReplaceString = Replace(ReplaceString, "‘", "")
        ReplaceString = Replace(ReplaceString, "°", "")
        ReplaceString = Replace(ReplaceString, "€", "")
        ReplaceString = Replace(ReplaceString, "à", "a")
        ReplaceString = Replace(ReplaceString, "ò", "o")
        ReplaceString = Replace(ReplaceString, "ì", "i")
        ReplaceString = Replace(ReplaceString, "ù", "u")
        ReplaceString = Replace(ReplaceString, "è", "e")
        ReplaceString = Replace(ReplaceString, "é", "e")
        ReplaceString = Replace(ReplaceString, "+", "")


        ' A single pass over non-overlapping pairs. "A - B" becomes "A_-_B", then "A__B", then
        ' "A_B". Three underscores in a row still leave two.
        ReplaceString = Replace(ReplaceString, "__", "_")
    End Function

    ''' <summary>
    ''' Time is a Date here but a String in CommandEvent.
    ''' </summary>
    Public Structure myErrorEvent
        Public Action As String
        Public Time As Date
        Public SQLString As String
        Public ErrorEx As Exception
    End Structure


    Public Structure CommandEvent
        Public Action As String
        Public SQLString As String
        Public Time As String
    End Structure


    Public Event GeneralError(ByVal errorEvent As myErrorEvent)
    Public Event GeneralExecution(ByVal command As CommandEvent)


    Private singleCommand As CommandEvent

    Private CacheError As New Hashtable()
    ''' <summary>
    ''' Read-only only stops callers from replacing the table. They receive the live Hashtable, can
    ''' add or remove entries, and share what ClearCacheError empties.
    ''' </summary>
    Public ReadOnly Property ErrorEventCache() As Hashtable
        Get
            Return CacheError
        End Get
    End Property

    Public Sub ClearCacheError()
        CacheError.Clear()
    End Sub

    Private SigleError As myErrorEvent

End Class
