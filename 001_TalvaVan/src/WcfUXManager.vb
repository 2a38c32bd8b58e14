Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports System.ServiceModel.Activation
Imports Newtonsoft.Json

Partial Public Class WcfUXManager
    Implements IWcfUXManager

    ''' <summary>
    ''' Builds a search filter for the grid of an ambito from strParams, which holds entries
    ''' separated by "\"; each entry is split on "|" into attribute ID, condition template, first
    ''' value and optional second value. The template uses "#" for the field and "?" for the values.
    ''' The result is SQL WHERE text joined with " AND ", or, when the grid's tipoconn is "N", the
    ''' concatenated output of wcfUtil.GetMongoFilter. Both CRM_AMBITI and TabGriglie must return a
    ''' row for the ambito, since Rows(0) is read unchecked.
    ''' </summary>
    Private Function RecoverSQLSearchAndGridValue(ByVal UserSID As String, ByVal ambito As String, ByVal strParams As String) As String
        Dim retSQL As String = ""
        Dim whereSQL As String = ""
        Dim rowGriglia As DataRow
        Dim rowAttributi As DataRow
        Dim nomeCampo As String
        Dim tipoAttributo As String
        Dim sValore As String
        Dim sValore1 As String = ""
        Dim sValore2 As String = ""

        ' The module is needed only to resolve the main table through wcfUtil.GetTabPrincipale
        ' further down.
        Dim modulo As String = GetModuloByAmbito(UserSID, ambito)

        Dim tbAttributi As DataTable = wsAttributi.getAllAttributiByAmbito(ambito, False)
        Dim dtAmbito As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI WHERE CODICEAMBITO = '" & Replace(ambito, "'", "''") & "'",
                                    "dtAmbito",
                                    "RecoverSQLSearchAndGridValue dtGrid", "WCF", "")
        Dim DataTableGrid As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM TabGriglie WHERE MenuGriglia = '" & Replace(ambito, "'", "''") & "'",
                                     "dtGriglia",
                                     "RecoverSQLSearchAndGridValue dtGriglia", "WCF", "")

        Dim TabPrincipale As String = wcfUtil.GetTabPrincipale(UserSID, ambito, modulo, False)

        ' A trailing "\" leaves an empty last piece, which the IsNullOrEmpty test skips.
        Dim pars() As String = strParams.Split("\")
        For Each p In pars
            If Not String.IsNullOrEmpty(p) Then
                Dim k() As String = p.Split("|")
                ' k(0) must convert to Decimal, and an attribute with that ID must exist in
                ' tbAttributi, because the rows found below are used without a Nothing check.
                Dim idGrid As Decimal = k(0)

                ' Both lookups run the same query, so rowGriglia and rowAttributi always refer to
                ' the same attribute row.
                rowGriglia = (From m In tbAttributi Where m("ID") = idGrid).FirstOrDefault
                rowAttributi = (From m In tbAttributi Where m("ID") = idGrid).FirstOrDefault

                ' Square brackets are stripped so the name can be prefixed or wrapped in CONVERT
                ' without producing "[x]" inside other text.
                nomeCampo = rowGriglia("fieldName").ToString.Replace("[", "").Replace("]", "")
                ' For a mixed ambito the field is qualified with the child ambito whose main table
                ' is the attribute's TABELLA or its "v" view, for example FIELD becomes
                ' CHILD.FIELD.
                If dtAmbito.Rows(0)("Misto") = 1 Then
                    nomeCampo = MyUtil.QueryScalar(CommandType.Text, "select AMBITO_FIGLIO from CRM_AMBITI_MISTI LEFT JOIN TabGriglie ON CRM_AMBITI_MISTI.AMBITO_FIGLIO = TabGriglie.menuGriglia LEFT JOIN CRM_MODULI ON TabGriglie.tplScheda = CRM_MODULI.MODULO WHERE AMBITO_MISTO = '" & Replace(ambito, "'", "''") & "' AND TABPRINCIPALE IN ('" & rowGriglia("TABELLA").ToString & "','v" & rowGriglia("TABELLA").ToString & "')", "GestioneFiltriGirglia.aspx.vb r201", "", "") + "." + nomeCampo
                End If
                tipoAttributo = rowGriglia("TIPO")
                sValore = k(1)
                ' The control type decides how the raw values become sValore1 and sValore2, which
                ' are substituted into the "?" placeholders later.
                Select Case rowGriglia("CONTROLLO").ToString
                    Case "DROPDOWNLIST"
                        sValore1 = k(2)
                        sValore2 = ""
                    Case "CHECKBOX"
                        ' A checkbox becomes a quoted list meant for an IN (...) template. "1" or
                        ' "true" in any case gives '1','true', and anything else gives
                        ' '0','false',''.
                        sValore1 = IIf(k(2) = "1" OrElse k(2).ToLower = "true", "'1','true'", "'0','false',''")
                    Case Else
                        ' If k(2) is missing, the index error skips the whole entry via Continue
                        ' For, so an entry with no first value adds nothing to the filter.
                        Try
                            Select Case tipoAttributo.ToUpper
                                Case "CHAR", "NVARCHAR", "TEXT", "VARCHAR"
                                    sValore1 = k(2)
                                Case "DATE", "DATETIME"
                                    sValore1 = k(2)
                                Case Else
                                    ' Numeric types swap the dot for a comma, so "3.5" becomes
                                    ' "3,5".
                                    sValore1 = k(2).ToString.Replace(".", ",")
                            End Select
                        Catch ex As Exception
                            Continue For
                        End Try

                        ' The second value is optional. A missing k(3) just leaves sValore2 empty.
                        Try
                            Select Case tipoAttributo.ToUpper
                                Case "CHAR", "NVARCHAR", "TEXT", "VARCHAR"
                                    sValore2 = k(3)
                                Case "DATE", "DATETIME"
                                    sValore2 = k(3)
                                Case Else
                                    sValore2 = k(3).ToString.Replace(".", ",")
                            End Select
                        Catch ex As Exception
                            sValore2 = ""
                        End Try
                End Select
                ' vis is appended after sValore1 as a "#%#False" marker in the Mongo entry, and
                ' the marker is stripped from the final text afterwards.
                Dim vis As String = "False"


                If DataTableGrid.Rows(0)("tipoconn") = "N" Then
                    ' The entry is re-encoded in the same "|"-separated, "\"-terminated form with
                    ' the converted values and handed to GetMongoFilter one entry at a time.
                    whereSQL &= wcfUtil.GetMongoFilter(idGrid.ToString & "|" & sValore & "|" & sValore1 & "#%#" & vis & "|" & sValore2 & "\", ambito)
                Else

                    ' Attributes with a parent (IDPADRE > 0) are not columns of the main table.
                    ' They are matched through a subquery on CRM_CHIAVETAB, which opens two
                    ' parentheses that the ")) AND " endings close.
                    If rowGriglia("IDPADRE") > 0 Then
                        Dim SourceTable As String

                        ' Survey attributes always filter the vCRM_ODL view. Other attributes use
                        ' the main table, or its "v" view when getIsEstesa reports it as extended.
                        If rowGriglia("SURVEY") = 1 Then
                            SourceTable = "vCRM_ODL"
                        Else
                            SourceTable = TabPrincipale
                            If wsUtility.getIsEstesa(TabPrincipale) Then
                                SourceTable = "v" & SourceTable
                            End If
                        End If

                        Dim sottoQuery As String

                        ' TIPOLOGIA 3 takes keys as CODCONTO from the table named in the
                        ' attribute's CODICE. Other types take CHIAVETAB from
                        ' CRM_ATTRIBUTIMATVALORE filtered by table and attribute code.
                        If rowAttributi("TIPOLOGIA") = 3 Then
                            sottoQuery = "(" + SourceTable + ".CRM_CHIAVETAB in (SELECT CAST(CODCONTO as VARCHAR) as CODCONTO FROM " + rowAttributi("CODICE") + " WHERE 1=1 AND "
                        Else
                            sottoQuery = "(" & SourceTable & ".CRM_CHIAVETAB in (SELECT CHIAVETAB FROM CRM_ATTRIBUTIMATVALORE WHERE TABELLA='" & TabPrincipale & "' AND CODATTRIB='" & rowGriglia("CODICE").ToString & "' AND "
                        End If

                        Dim fName As String
                        ' Both branches append the same subquery. Only the field expression
                        ' differs: dates get "/" replaced by "-" before CONVERT(DATETIME).
                        If tipoAttributo = "DATE" Or tipoAttributo = "DATETIME" Then
                            fName = " CONVERT(DATETIME,REPLACE(" & nomeCampo & ",'/','-'))"
                            whereSQL &= sottoQuery
                        Else
                            fName = nomeCampo
                            whereSQL &= sottoQuery
                        End If
                        sValore = sValore.Replace("#", fName)

                        ' The number of "?" characters picks the substitution. With one, it
                        ' receives the trimmed first value. With none, the template is used as is.
                        ' Otherwise the pieces around the first two "?" are interleaved with both
                        ' values untrimmed, and text after a third "?" is dropped.
                        If sValore.Where(Function(f) CStr(f) = "?").Count = 1 Then
                            sValore = sValore.Replace("?", sValore1.Trim)
                            whereSQL &= sValore & ")) AND "
                        ElseIf sValore.Where(Function(f) CStr(f) = "?").Count = 0 Then
                            whereSQL &= sValore & ")) AND "
                        Else
                            Dim sp As String() = sValore.Split("?")
                            whereSQL &= sp(0) & sValore1 & sp(1) & sValore2 & sp(2) & ")) AND "
                        End If
                    Else
                        ' Direct columns of the main table are compared through CONVERT with style
                        ' 121 when they are dates.
                        If tipoAttributo = "DATE" Or tipoAttributo = "DATETIME" Then
                            sValore = sValore.Replace("#", "CONVERT(DATETIME, " & nomeCampo & ", 121)")
                        Else
                            sValore = sValore.Replace("#", nomeCampo)
                        End If

                        If sValore.Where(Function(f) CStr(f) = "?").Count = 1 Then
                            sValore = sValore.Replace("?", sValore1.Trim)
                            whereSQL &= "(" & sValore & ") AND "
                        Else
                            If sValore.Where(Function(f) CStr(f) = "?").Count = 0 Then
                                whereSQL &= "(" & sValore & ") AND "
                            Else
                                ' For example, template "# BETWEEN ? AND ?" with field PREZZO and
                                ' values 10 and 20 yields "(PREZZO BETWEEN 10 AND 20) AND ".
                                Dim sp As String() = sValore.Split("?")
                                whereSQL &= "(" & sp(0) & sValore1 & sp(1) & sValore2 & sp(2) & ") AND "
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Removes every vis marker added for the Mongo path. SQL text never contains it.
        whereSQL = whereSQL.Replace("#%#False", "")

        ' Only the SQL form ends with " AND ", and its final 5 characters are cut, so "(A=1) AND
        ' (B=2) AND " becomes "(A=1) AND (B=2)". An empty filter stays empty.
        If DataTableGrid.Rows(0)("tipoconn") <> "N" Then
            If whereSQL.Length > 5 Then
                whereSQL = whereSQL.Substring(0, whereSQL.Length - 5)
            End If
        End If
        retSQL = whereSQL

        Return retSQL
    End Function

    ''' <summary>
    ''' Returns the languages as a JSON string: rows from CRM_LINGUA for the caller's domain plus
    ''' those with CRM_DOMINIO = 0.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetLingue", Method:="POST",
            ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetLingue(ByVal UserSID As String) As String Implements IWcfUXManager.GetLingue

        Dim idDominio As Integer = 0
        ' The SID "ANON" skips the user lookup and keeps domain 0, so anonymous callers see only
        ' the languages of domain 0.
        If UserSID <> "ANON" Then
            Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
            If theUtente Is Nothing Then
                Return Nothing
            Else
                ' The domain is turned into a string and implicitly converted back to Integer.
                idDominio = theUtente.USER_DOMINIO.ToString
            End If
        End If

        ' MyUtil's connection is shared state. This method points it at the data connection, while
        ' DownloadFile points it at the object connection, and methods that do not set it run on
        ' whichever was set last.
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData

        Dim lingue As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT CODLINGUA,CODCOLONNA,ICONALINGUA FROM CRM_LINGUA WHERE CRM_DOMINIO = " + idDominio.ToString() + " OR CRM_DOMINIO = 0", "dtLingue", "WcfUXManager", "", "")


        Dim jSerializer As System.Web.Script.Serialization.JavaScriptSerializer
        jSerializer = New System.Web.Script.Serialization.JavaScriptSerializer
        ' The limit is raised so large tables do not exceed JavaScriptSerializer's default maximum
        ' length, which would throw.
        jSerializer.MaxJsonLength = Integer.MaxValue

        Return jSerializer.Serialize(wcfUtil.ConvertDataTableToHashTable(lingue, False))
    End Function

    ''' <summary>
    ''' Returns file content as Base64. A single ID returns one Base64 string. A comma-separated
    ''' list returns a JSON array of rows whose FileContent column holds Base64 text.
    ''' </summary>
    <WebInvoke(UriTemplate:="/DownloadFile", Method:="POST",
   ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
   BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DownloadFile(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String Implements IWcfUXManager.DownloadFile

        Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If theUtente Is Nothing Then
            Return Nothing
        ElseIf String.IsNullOrEmpty(IdFile) Then
            Return Nothing
        Else
            MyUtil.ConnectionString = GridSettings.DataConnOBJ
            MyUtil.DataBase = GridSettings.dbTypeData
            Dim sReturn As String

            ' A single ID uses a parameterised command. The WcfFileManager.Visibile condition
            ' refers to @IdUtente and @IdDominio, which are bound just below.
            If Not IdFile.Contains(",") Then
                Dim objConn As New SqlConnection
                Dim command As New SqlCommand

                ' Apro la connessione col database
                objConn.ConnectionString = MyUtil.ConnectionString
                objConn.Open()
                ' imposta la connessione
                command.Connection = objConn
                ' imposta il tipo di Command
                command.CommandType = CommandType.Text
                command.CommandText = "SELECT FileContent FROM OBJ_UPLOADEDFILES "
                command.CommandText &= "WHERE Id = @Id AND " & WcfFileManager.Visibile
                command.Parameters.AddWithValue("@Id", IdFile.ToString)
                command.Parameters.AddWithValue("@IdUtente", theUtente.USER_ID)
                command.Parameters.AddWithValue("@IdDominio", theUtente.USER_DOMINIO)
                sReturn = ""
                ' A missing row makes ExecuteScalar return Nothing and a NULL content cannot be
                ' cast to bytes. Both end in the Catch and return an empty string.
                Try
                    'recupero il valore specifico
                    sReturn = Convert.ToBase64String(command.ExecuteScalar)
                Catch ex As Exception
                    sReturn = ""
                End Try

                objConn.Close()
                Return sReturn
            Else
                Dim ids As New List(Of String)
                ' Each piece is trimmed and kept only if it parses as Long, so "12, 7,abc"
                ' produces the list 12,7.
                For Each sId As String In IdFile.Split(","c)
                    Dim nId As Long
                    If Long.TryParse(sId.Trim, nId) Then ids.Add(nId.ToString)
                Next
                Dim SQL As String = "SELECT FileContent AS FC, '' AS FileContent FROM OBJ_UPLOADEDFILES "
                ' getDataTable takes no parameters here, so the user and domain placeholders in
                ' the visibility condition are replaced textually with the caller's values.
                SQL &= "WHERE Id IN(" & String.Join(",", ids) & ") AND " & WcfFileManager.Visibile.Replace("@IdUtente", theUtente.USER_ID.ToString).Replace("@IdDominio", theUtente.USER_DOMINIO.ToString)
                ' The bytes come back as FC next to an empty FileContent column. The column is
                ' filled with Base64 and FC is then removed, so the JSON carries text and keeps
                ' the FileContent name. Rows with NULL content keep the empty string.
                Dim tabellaFoto As DataTable = MyUtil.getDataTable(CommandType.Text, SQL, "dtFiles", "WcfFileManager r163", "", "")
                Try
                    For Each r As DataRow In tabellaFoto.Rows
                        If Not IsDBNull(r("FC")) Then r("FileContent") = Convert.ToBase64String(r("FC"))
                    Next
                    tabellaFoto.Columns.Remove("FC")
                Catch ex As Exception
                    Return ""
                End Try

                Dim jSerializer As System.Web.Script.Serialization.JavaScriptSerializer
                jSerializer = New System.Web.Script.Serialization.JavaScriptSerializer
                jSerializer.MaxJsonLength = Integer.MaxValue
                Return jSerializer.Serialize(wcfUtil.ConvertDataTableToHashTable(tabellaFoto, False))
            End If
        End If
    End Function

    <WebInvoke(UriTemplate:="/GetJsonMenuUX", Method:="POST",
            ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetJsonMenuUX(ByVal UserSID As String) As String Implements IWcfUXManager.GetJsonMenuUX
        ' Passes the SID straight to wsMenu.GetMenuUX and returns its JSON unchanged. No user
        ' check is done here.
        Dim jMenuUX As String = wsMenu.GetMenuUX(UserSID, 0)

        Return jMenuUX
    End Function

    <WebInvoke(UriTemplate:="/GetAmbiti", Method:="POST",
            ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
            BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetAmbiti(ByVal UserSID As String) As String Implements IWcfUXManager.GetAmbiti
        ' A SID with no matching user returns Nothing. Any valid user gets every ambito ordered by
        ' description.
        Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)

        If theUtente Is Nothing Then
            Return Nothing

        Else
            Dim sSQL As String = ""

            Dim tbAmbiti As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT CodiceAmbito,DescAmbito FROM CRM_AMBITI ORDER BY DescAmbito",
                                    "dtAmbiti",
                                    "WcfUxmanager", "UX", "")
            Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(tbAmbiti, False))

        End If
    End Function

    <WebInvoke(UriTemplate:="/GetNewsletterSpecialFields", Method:="POST",
    ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
    BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterSpecialFields(ByVal UserSID As String, ByVal Ambito As String) As Dictionary(Of String, String) Implements IWcfUXManager.GetNewsletterSpecialFields
        ' Returns a dictionary that always has the keys BARCODE and BUTTON for a known user. Each
        ' value is a JSON array string, and "[]" stands for no rows or no table.
        Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)

        If theUtente Is Nothing Then
            Return Nothing
        Else
            Dim ris As New Dictionary(Of String, String)
            ' The requested ambito is added as a constant AMBITO column on every barcode field
            ' row.
            Dim _sql As String = "SELECT *, '" & Replace(Ambito, "'", "''") & "' AS AMBITO FROM [CRM_CAMPI_BARCODE]"

            Dim tbBarcode As DataTable = MyUtil.getDataTable(CommandType.Text, _sql, "CampiBarcode", "", "", "")
            If Not tbBarcode Is Nothing AndAlso tbBarcode.Rows.Count > 0 Then
                ris.Add("BARCODE", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(tbBarcode, False)))
            Else
                ris.Add("BARCODE", "[]")
            End If


            ' Button rows are given fixed column names plus constants: TABELLA
            ' NewsletterBottoniMessaggio, CODICE 'Btn', empty CONTROLLO and INLINGUA 0.
            _sql = "select Id AS id, 'NewsletterBottoniMessaggio' as TABELLA, 'Btn' AS CODICE, Descrizione AS DESCRIZIONE, Etichetta as ETICHETTA, '' as CONTROLLO, 0 as INLINGUA, Ambito as AMBITO from NewsletterBottoniMessaggio where Ambito = '" & Replace(Ambito, "'", "''") & "'"

            Dim tbBTN As DataTable = MyUtil.getDataTable(CommandType.Text, _sql, "BottoniNewsletter", "", "", "")
            If Not tbBTN Is Nothing AndAlso tbBTN.Rows.Count > 0 Then
                ris.Add("BUTTON", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(tbBTN, False)))
            Else
                ris.Add("BUTTON", "[]")
            End If

            Return ris
        End If
    End Function

    <WebInvoke(UriTemplate:="/GetNewsletterConfig", Method:="POST",
   ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
   BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterConfig(ByVal UserSID As String, ByVal Ambito As String, ByVal CrmChiavetab As String) As Dictionary(Of String, String) Implements IWcfUXManager.GetNewsletterConfig
        ' Returns two JSON strings, "Ambiti" and "Template", for the newsletter editor of a known
        ' user.
        Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)

        If theUtente Is Nothing Then
            Return Nothing
        Else
            Dim sSQL As String = ""
            Dim tbAmbiti As DataTable
            ' CrmChiavetab is used only as a flag. When it is present, only the requested ambito
            ' is returned; otherwise every ambito with Newsletter = 1 is returned.
            If Not String.IsNullOrEmpty(CrmChiavetab) Then
                tbAmbiti = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI WHERE CodiceAmbito='" & Replace(Ambito, "'", "''") & "' ORDER BY DescAmbito",
                                            "dtAmbiti",
                                            "WcfUxmanager", "UX", "")
            Else
                tbAmbiti = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM CRM_AMBITI WHERE Newsletter=1 ORDER BY DescAmbito",
                                           "dtAmbiti",
                                           "WcfUxmanager", "UX", "")
            End If

            ' Each template name is prefixed with its sharing level from Estendi: 1 Pubblica, 2
            ' Dominio, 0 Privata.
            sSQL = "SELECT id, (CASE Estendi WHEN 1 THEN 'Pubblica' WHEN 2 THEN 'Dominio' WHEN 0 THEN 'Privata' END + ' - ' + NomeTemplate) AS NomeTemplate, Estendi FROM NewsletterTemplate"
            ' Super users get every template without a WHERE. Any admin type other than DM or UT
            ' also gets the query unfiltered.
            If theUtente.USER_SUPER = 1 Then
            ElseIf theUtente.USER_ADMIN_TYPE = "DM" Then
                ' DM sees own, public and domain-shared templates, plus private templates of the
                ' same domain, since AND binds tighter than OR. IdDomini is wrapped in commas so
                ' domain 5 matches ",3,5," but not ",15,".
                sSQL &= " WHERE ((IdUtente=" & theUtente.USER_ID.ToString() & ") OR (Estendi=1) OR (Estendi=2 AND (','+IdDomini+',' LIKE '%," & theUtente.USER_DOMINIO.ToString() & ",%' OR " & theUtente.USER_DOMINIO.ToString() & " IN(SELECT distinct DOMINIO_ID FROM CRM_DOMINI INNER JOIN CRM_DOMINI_TRUST ON CRM_DOMINI.DOMINIO_ID=CRM_DOMINI_TRUST.DOMINIO1 WHERE AMBITI='NEWSLETTER' AND (DOMINIO1=" & theUtente.USER_DOMINIO.ToString() & " AND ','+iddomini+',' LIKE '%,'+CAST(DOMINIO2 AS VARCHAR)+',%'))))) OR (Estendi = 0) AND (CRM_DOMINIO=" & theUtente.USER_DOMINIO.ToString() & ")"
            ElseIf theUtente.USER_ADMIN_TYPE = "UT" Then
                ' UT gets the same conditions as DM except the clause on private templates of the
                ' domain.
                sSQL &= " WHERE ((IdUtente=" & theUtente.USER_ID.ToString() & ") OR (Estendi=1) OR (Estendi=2 AND (','+IdDomini+',' LIKE '%," & theUtente.USER_DOMINIO.ToString() & ",%' OR " & theUtente.USER_DOMINIO.ToString() & " IN(SELECT distinct DOMINIO_ID FROM CRM_DOMINI INNER JOIN CRM_DOMINI_TRUST ON CRM_DOMINI.DOMINIO_ID=CRM_DOMINI_TRUST.DOMINIO1 WHERE AMBITI='NEWSLETTER' AND (DOMINIO1=" & theUtente.USER_DOMINIO.ToString() & " AND ','+iddomini+',' LIKE '%,'+CAST(DOMINIO2 AS VARCHAR)+',%')))))"
            End If


            Dim tbTemplate As DataTable = MyUtil.getDataTable(CommandType.Text, sSQL,
                                        "dtAmbiti",
                                        "WcfUxmanager", "UX", "")

            Dim ris As New Dictionary(Of String, String)
            ris.Add("Ambiti", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(tbAmbiti, False)))
            ris.Add("Template", JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(tbTemplate, False)))

            Return ris
        End If
    End Function

    <WebInvoke(UriTemplate:="/InsertNewsletterTemplate", Method:="POST",
    ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
    BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function InsertNewsletterTemplate(ByVal UserSID As String, ByVal Id As Integer, ByVal Nome As String, ByVal Estendi As Integer, ByVal Html As String) As String Implements IWcfUXManager.InsertNewsletterTemplate
        ' A non-zero Id updates that template and returns the Id. Zero inserts a new one and
        ' returns the new identity. Failures return a text starting with "ERR:".
        Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If theUtente Is Nothing Then
            Return Nothing
        Else
            Dim sSQL As String

            If Id <> 0 Then 'UPDATE
                ' Saving always clears IdDomini and IdListe. Single quotes in the name and HTML
                ' are doubled to keep the SQL literals intact.
                sSQL = "UPDATE NewsletterTemplate SET NomeTemplate='" & Nome.Replace("'", "''") & "', CodiceTemplate='" & Html.Replace("'", "''") & "',Estendi=" & Estendi.ToString & ",IdDomini='',IdListe='' WHERE Id=" & Id.ToString & ""
                ' Non-super users can update only their own templates, and DM admins also
                ' templates of their domain.
                If theUtente.USER_SUPER <> 1 Then
                    sSQL &= " AND (IdUtente=" & theUtente.USER_ID.ToString() & If(theUtente.USER_ADMIN_TYPE = "DM", " OR CRM_DOMINIO=" & theUtente.USER_DOMINIO.ToString(), "") & ")"
                End If

                Dim retVal As Boolean = MyUtil.ExecuteSQLCommand(sSQL, "Template.aspx.vb R.41", "", CommandType.Text, "")
                If retVal Then
                    Return Id
                Else
                    Return "ERR: Impossibile salvare il template"
                End If
            Else 'INSERT
                ' "SELECT @@Identity" is appended so that QueryScalar returns the key of the row
                ' just inserted. A value of 0 is treated as failure.
                sSQL = "INSERT INTO NewsletterTemplate(NomeTemplate,CodiceTemplate,Estendi,IdDomini,IdListe,IdUtente,CRM_DOMINIO) VALUES('" & Nome.Replace("'", "''") & "','" & Replace(Html, "'", "''") & "'," & Estendi.ToString & ",'',''," & theUtente.USER_ID.ToString & "," & theUtente.USER_DOMINIO.ToString & ") SELECT @@Identity"

                Id = MyUtil.QueryScalar(CommandType.Text, sSQL, "Template.aspx.vb R.52", "", "")
                If Id <> 0 Then
                    Return Id
                Else
                    Return "ERR: Impossibile salvare il template"
                End If
            End If
        End If
    End Function

    <WebInvoke(UriTemplate:="/GetNewsletterBozze", Method:="POST",
   ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
   BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterBozze(ByVal UserSID As String) As String Implements IWcfUXManager.GetNewsletterBozze
        ' Lists the caller's drafts plus drafts of users in domains trusted by the caller's domain
        ' for NEWSLETTER, with inviata set to 'Si' when any message references the draft.
        Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If theUtente Is Nothing Then
            Return Nothing
        Else
            ' Grouping includes the message Id, so a draft sent several times yields repeated
            ' rows. DISTINCT then collapses them into one 'Si' row.
            Dim sSQL As String = "SELECT DISTINCT NewsletterBozze.Id, NewsletterBozze.subj AS oggetto, " &
                " (CASE WHEN NewsletterMessaggi.Id IS NULL THEN 'No' ELSE 'Si' END) AS inviata" &
                " FROM NewsletterBozze LEFT JOIN NewsletterMessaggi ON NewsletterBozze.Id=NewsletterMessaggi.IdDraft WHERE" &
                " (NewsletterBozze.IdUser = " & theUtente.USER_ID.ToString() &
                " OR /*NewsletterBozze.IdUser IN (SELECT [USER_ID] FROM CRM_UTENTI WHERE USER_DOMINIO =  " & theUtente.USER_DOMINIO.ToString() & ") OR*/" &
                " NewsletterBozze.IdUser IN (SELECT [USER_ID] FROM CRM_UTENTI INNER JOIN CRM_DOMINI_TRUST ON CRM_UTENTI.USER_DOMINIO = CRM_DOMINI_TRUST.DOMINIO2 WHERE Ambiti = 'NEWSLETTER' AND DOMINIO1 = " & theUtente.USER_DOMINIO.ToString() & "))" &
                " GROUP BY NewsletterBozze.Id, NewsletterBozze.subj, NewsletterMessaggi.Id" &
                " ORDER BY NewsletterBozze.subj"

            Dim tbBozze As DataTable = MyUtil.getDataTable(CommandType.Text, sSQL,
                                "dtBozze",
                                "WcfUxManager", "UX", theUtente.USER_ID)


            Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(tbBozze, False))

        End If
    End Function

    <WebInvoke(UriTemplate:="/GetNewsletterTemplateCode", Method:="POST",
               ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json,
               BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterTemplateCode(ByVal UserSID As String, ByVal IdTemplate As String) As String Implements IWcfUXManager.GetNewsletterTemplateCode
        Dim theUtente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If theUtente Is Nothing Then
            Return Nothing
        Else
            Dim idTpl As Long
            ' A non-numeric IdTemplate leaves idTpl at 0, and the query then looks for id 0.
            Long.TryParse(IdTemplate, idTpl)
            Dim sSQL As String = "SELECT NomeTemplate, CodiceTemplate FROM NewsletterTemplate WHERE id=" & idTpl.ToString

            Dim tbTemplate As DataTable = MyUtil.getDataTable(CommandType.Text, sSQL,
                                "dtTemplate",
                                "WcfUxManager", "UX", theUtente.USER_ID)

            ' Returns an empty string when there is no table or no row, and otherwise the template
            ' HTML of the first row.
            If tbTemplate Is Nothing OrElse tbTemplate.Rows.Count = 0 Then Return ""
            Return tbTemplate.Rows(0)("CodiceTemplate")
        End If

    End Function
End Class
