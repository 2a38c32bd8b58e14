Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Activation
Imports System.Web
Imports Wcf_WsClasses
Imports General
Imports SchedulerCore
Imports System.Web.Script.Serialization
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports CrystalDecisions.Shared
Imports System.Drawing
Imports WebReportPrint
Imports System.Web.Services
Imports Twilio
Imports System.Runtime.Caching
Imports System.Xml.Serialization

Partial Public Class WcfUXManager
    Implements IWcfUXManager
#Region "Utilities"

    ''' <summary>
    ''' The condition on NewsletterBozze of the drafts the user sees, as GetNewsletterBozze lists them: their own, and those of the
    ''' users of the domains that the user's domain trusts for NEWSLETTER.
    ''' </summary>
    Private Shared Function BozzeVisibili(Utente As Wcf_WsClasses.Utente) As String
        ' The clause starts with AND because callers append it after their own `WHERE Id = ...`
        ' condition, and the user id and domain are concatenated as plain numbers. For user 42 in
        ' domain 3 it yields " AND (IdUser = 42 OR IdUser IN (... WHERE Ambiti = 'NEWSLETTER' AND
        ' DOMINIO1 = 3))". A draft owned by a user of domain 7 therefore matches only when
        ' CRM_DOMINI_TRUST has a NEWSLETTER row with DOMINIO1 3 and DOMINIO2 7.
        Return " AND (IdUser = " & Utente.USER_ID.ToString() & " OR IdUser IN (SELECT [USER_ID] FROM CRM_UTENTI INNER JOIN CRM_DOMINI_TRUST ON CRM_UTENTI.USER_DOMINIO = CRM_DOMINI_TRUST.DOMINIO2 WHERE Ambiti = 'NEWSLETTER' AND DOMINIO1 = " & Utente.USER_DOMINIO.ToString() & "))"
    End Function

#End Region

#Region "Newsletters"

    ''' <summary>
    ''' Restituisce la bozza newsletter salvata con l'id indicato.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetNewsletterBozza", Method:="POST",
                   ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterBozza(ByVal UserSID As String, IdBozza As String) As String Implements IWcfUXManager.GetNewsletterBozza
        ' Every endpoint first resolves the session id to a user; when no user comes back the
        ' method returns Nothing and runs no query.
        Dim Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then Return Nothing
        Dim Sql = "SELECT NomeTemplate, CodiceTemplate FROM NewsletterTemplate WHERE id=" & IdBozza

        ' The id is compared as a quoted literal with single quotes doubled, and BozzeVisibili
        ' limits the match to drafts of the caller or of trusted domains, so the id of a draft
        ' outside that set returns no row.
        Dim dtMex = MyUtil.getDataTable(CommandType.Text, "SELECT * FROM NewsletterBozze WHERE Id = '" & Replace(IdBozza, "'", "''") & "'" & BozzeVisibili(Utente), "dtBozza", "ScriviMail.ascx.vb r511", "UX", Utente.USER_ID)

        ' The converted rows are indexed at 0, so the response is a single JSON object for the
        ' draft rather than an array.
        Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtMex, False)(0))

    End Function

    ''' <summary>
    ''' Crea una lista delle newsletters salvate nella tabella NewsletterMessaggi a quel punto diventano "Packages" e permettono di
    ''' Salvare la bozza della newsletter originale in modo da poter fare altre tipi newsletters nuove nel corso del tempo.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetNewsletterPackages", Method:="POST",
                   ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterPackages(ByVal UserSID As String) As String Implements IWcfUXManager.GetNewsletterPackages
        Dim Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then Return Nothing
        ' Produces one row per Package name with the latest datainvio among messages of users in
        ' the caller's domain, and rows with an empty package name are left out.
        Dim Sql = "SELECT DISTINCT NewsletterMessaggi.Package, MAX(NewsletterMessaggi.datainvio) Data "
        Sql &= "FROM NewsletterMessaggi INNER JOIN CRM_UTENTI ON NewsletterMessaggi.iduser = CRM_UTENTI.USER_ID "
        Sql &= "WHERE (CRM_Utenti.USER_DOMINIO =" & Utente.USER_DOMINIO.ToString & ") and  (NewsletterMessaggi.Package <> '') OR (NewsletterMessaggi.Package = NULL) GROUP BY NewsletterMessaggi.Package"

        Dim dt = MyUtil.getDataTable(CommandType.Text, Sql, "dtBozze", "WcfUxManager", "UX", Utente.USER_ID)

        ' Unlike GetNewsletterBozza, the whole converted table is serialized, so the client
        ' receives an array of package/date pairs.
        Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dt, False))

    End Function

    ''' <summary>
    ''' Counts the values of one field across the records of the given saved searches and sorts each
    ''' value into valid e-mail, empty or invalid, then returns the four totals as JSON.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetIndirizziContatoreMail", Method:="POST",
                             ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetIndirizziContatoreMail(ByVal UserSID As String, ambito As String, lista As String, campo As String) As String Implements IWcfUXManager.GetIndirizziContatoreMail
        Dim Utente = WcfLogin.getDatiUtenteBySID(UserSID)

        If Utente Is Nothing Then Return Nothing
        Dim idDominio = Utente.USER_DOMINIO
        Dim idUtente = Utente.USER_ID
        ' This local General object hides the MyUtil used by the other methods, so every query in
        ' this method runs on the grid parameters' data connection and database type.
        Dim MyUtil As New General.General
        Dim paramGriglie As New General.ParamGriglie
        MyUtil.ConnectionString = paramGriglie.DataConn
        MyUtil.DataBase = paramGriglie.dbTypeData
        Dim tabella As String = ""


        ' A field name without brackets is resolved among the attributes of the ambito by
        ' comparing it with each fieldName stripped of brackets. First throws when nothing
        ' matches. For example, "Email" resolves to the attribute "[Email]".
        If Not campo.Contains("[") Then
            Dim dr1 = wsAttributi.getAllAttributiByAmbito(ambito, False).AsEnumerable.First(Function(r) r("fieldName").Replace("[", "").Replace("]", "") = campo)
            campo = CType(dr1("fieldName"), String)
        End If
        ' Brackets are then removed in every case, so "[Email]" and "Email" both end up as
        ' "Email", which is the column name read from the result rows below.
        campo = campo.TrimEnd("]"c).TrimStart("["c)

        Dim sql As String
        ' Finds the extended main table of the module that the ambito's grid uses as its template.
        ' The table name later qualifies CRM_CHIAVETAB, and Rows(0) requires that the lookup
        ' return a row.
        sql = "select tabprincipaleestesa from crm_moduli where modulo like (select tplscheda from tabgriglie where menugriglia = '" & Replace(ambito, "'", "''") & "')"
        Dim dsprinc = MyUtil.getDataTable(CommandType.Text, sql, "dsFiltriPersone", "NewsletterWS.GetIndirizziContatoreMail 1", "", "")
        tabella = CType(dsprinc.Rows(0).Field(Of String)("TABPRINCIPALEESTESA"), String)

        Dim lstIdRec As New List(Of String)

        If Not String.IsNullOrEmpty(lista) Then
            ' lista is a comma-separated list of ids. The trailing comma is dropped and each comma
            ' becomes "', '", so "5,9," becomes IN ('5', '9').
            Dim sqlLst As String = "SELECT * FROM crm_listericerche WHERE ID IN ('" & lista.TrimEnd(",").Replace("'", "''").Replace(",", "', '") & "')"
            Dim dtLst As DataTable = MyUtil.getDataTable(CommandType.Text, sqlLst, "dsFiltriPersone", "NewsletterWS.GetIndirizziContatoreMail 2", "", "")

            Dim objWcf As New WcfDatiInLingua
            For Each dr As DataRow In dtLst.Rows
                ' TypeRic 0 is a list saved as an XML file of record keys, and TypeRic 1 is a
                ' saved filter that is run again. Rows of any other type add nothing to the count.
                Select Case dr.Field(Of Integer)("TypeRic")
                    Case 0
                        ' The file is read from the GUIRicPath folder, and the CRM_CHIAVETAB
                        ' values of its "XML" table are the keys of the records in the list.
                        Dim xmlpath As String = paramGriglie.GUIRicPath & dr.Field(Of String)("XMLFile")
                        Dim dsLetto = New DataSet
                        dsLetto.ReadXml(xmlpath)
                        Dim lstCodicitab = dsLetto.Tables("XML").AsEnumerable().Select(Function(p) p.Field(Of String)("CRM_CHIAVETAB")).ToList()
                        ' Fetches the key and the field for every record of the ambito, because
                        ' the filter is empty. The next statement keeps only the field values
                        ' whose key appears in the file.
                        Dim dsLista = objWcf.GetDatiByFieldsDataSet(UserSID, ambito, New List(Of String) From {tabella & ".CRM_CHIAVETAB", campo}, "", 0, 0, "", False, "it-IT")
                        lstIdRec.AddRange(dsLista.Tables(0).AsEnumerable().Where(Function(pp) lstCodicitab.Contains(pp(tabella & ".CRM_CHIAVETAB"))) _
                            .Select(Function(p) p.Field(Of String)(campo)))
                    Case 1
                        ' The saved filter has its leading spaces trimmed, the "#%#False" marker
                        ' removed and its quotes doubled before it is passed on. Because both
                        ' cases use AddRange, a record that is in two lists is counted twice.
                        Dim dsListaFiltro = objWcf.GetDatiByFieldsDataSet(UserSID, ambito, New List(Of String) From {tabella & ".CRM_CHIAVETAB", campo}, dr.Field(Of String)("Filtro").TrimStart.Replace("#%#False", "").Replace("'", "''"), 0, 0, "", False, "it-IT")
                        lstIdRec.AddRange(dsListaFiltro.Tables(0).AsEnumerable().Select(Function(p) p.Field(Of String)(campo)))
                End Select
            Next
        End If


        Dim x As New GetIndirizziContatoreMailResult

        For Each v As String In lstIdRec
            x.Totali += 1

            If IsEmail(v) Then
                x.Valide += 1
            ElseIf String.IsNullOrEmpty(v) Then
                x.Vuote += 1
            Else
                x.NonValide += 1
            End If
        Next

        Return JsonConvert.SerializeObject(x)
    End Function

    ''' <summary>
    ''' Returns the fields enabled for e-mail of the ambito's module, or of every child ambito of a
    ''' mixed ambito, with each field tagged by its ambito. When a record key is given, each label
    ''' is replaced by that record's value.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetNewsletterCampiMail", Method:="POST",
                ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterCampiMail(ByVal UserSID As String, Ambito As String, OnlyMailFields As Boolean, CrmChiavetab As String) As String Implements IWcfUXManager.GetNewsletterCampiMail
        Dim Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then Return Nothing
        Dim dtgetCampiMail As New DataTable
        Dim Tabella As String = ""
        Dim Modulo = Wcf_WsClasses.WcfUtility.getModuloByAmbito(Ambito, "", "", "")

        ' A mixed ambito has no fields of its own. Its child ambiti are read from CRM_AMBITI_MISTI
        ' in ORDINE order, and each child's template module is queried in turn.
        Dim Misto = CBool(MyUtil.QueryScalar(CommandType.Text, "SELECT Misto FROM CRM_AMBITI WHERE CODICEAMBITO = '" & Replace(Ambito, "'", "''") & "'", "InsertField.aspx.vb r77", "UX", ""))
        If Misto Then
            Dim dtAmbiti = MyUtil.getDataTable(CommandType.Text, "SELECT CRM_AMBITI_MISTI.ID, AMBITO_FIGLIO, TIPOCONN, TPLSCHEDA AS MODULO FROM CRM_AMBITI_MISTI INNER JOIN TABGRIGLIE ON CRM_AMBITI_MISTI.AMBITO_FIGLIO = TABGRIGLIE.MENUGRIGLIA WHERE AMBITO_MISTO = '" & Replace(Ambito, "'", "''") & "' ORDER BY ORDINE", "dtAmbiti", "Griglia.ascx.vb r1765", "UX", Utente.USER_ID)
            For Each dtris As DataRow In dtAmbiti.Rows
                ' The module is passed to the procedure wrapped as '%|MODULO|%' together with the
                ' user's domain.
                Dim dtCampi = MyUtil.getDataTable(CommandType.Text, "exec dsschede_GetFieldsEnabledForEMail @Modulo= '%|" & dtris("MODULO") & "|%', @UserDom = " & Utente.USER_DOMINIO.ToString & ", @NomeFile=''", "dtCampi", "WcfUxmanager", "UX", "")
                ' The AMBITO column records which child ambito each field came from, because that
                ' information is lost once the tables are merged into one.
                dtCampi.Columns.Add("AMBITO")
                dtCampi.Select("").ToList.ForEach(Sub(x)
                                                      x("AMBITO") = dtris("AMBITO_FIGLIO")
                                                  End Sub)
                If dtgetCampiMail Is Nothing Then
                    dtgetCampiMail = dtCampi.Copy
                Else
                    dtgetCampiMail.Merge(dtCampi)
                End If
            Next
        Else
            dtgetCampiMail = MyUtil.getDataTable(CommandType.Text, "exec dsschede_GetFieldsEnabledForEMail @Modulo= '%|" & Modulo & "|%', @UserDom = " & Utente.USER_DOMINIO.ToString & ", @NomeFile=''", "dtCampi", "WcfUxmanager", "UX", "")
            dtgetCampiMail.Columns.Add("AMBITO")
            dtgetCampiMail.Select("").ToList.ForEach(Sub(x)
                                                         x("AMBITO") = Ambito
                                                     End Sub)

        End If

        ' With no record key, OnlyMailFields keeps only the FORMAT='EML' rows, but when none of
        ' the fields has that format all fields are returned.
        If String.IsNullOrEmpty(CrmChiavetab) Then
            If OnlyMailFields Then
                If dtgetCampiMail.Select("FORMAT='EML'").Length > 0 Then
                    dtgetCampiMail = dtgetCampiMail.Select("FORMAT='EML'").CopyToDataTable()
                End If

            End If
        Else
            ' With a record key, only the EML fields are kept. When there are none, Clone returns
            ' an empty table that still has the columns, so the loops below simply do nothing.
            dtgetCampiMail = If(dtgetCampiMail.Select("FORMAT='EML'").Length > 0, dtgetCampiMail.Select("FORMAT='EML'").CopyToDataTable(), dtgetCampiMail.Clone())
            ' The "'' AS Empty" seed keeps the SELECT valid when there are no fields and lets
            ' every field be appended after a comma. For example, [Email] labelled "E-mail" gives
            ' "'' AS Empty,Email AS [E-mail]".
            Dim CampoMail As String = "'' AS Empty"
            For Each dr As DataRow In dtgetCampiMail.Rows
                CampoMail &= "," & dr("fieldName").replace("[", "").replace("]", "") & " AS [" & dr("Etichetta") & "]"
            Next
            Dim Tabpricipale = CType(MyUtil.QueryScalar(CommandType.Text, "SELECT TabPrincipaleEstesa FROM CRM_MODULI WHERE MODULO = '" & Modulo & "'", "ScriviMail.ascx.vb r471", "UX", Utente.USER_ID), String)
            Dim dtMail As DataTable = MyUtil.getDataTable(CommandType.Text, "SELECT " & CampoMail & " FROM " & Tabpricipale & " WHERE CRM_CHIAVETAB = '" & Replace(CrmChiavetab, "'", "''") & "'", "dtMail", "ScriviMail.ascx.vb r473", "UX", Utente.USER_ID)

            ' Each field's Etichetta is replaced by the record's value in the column aliased with
            ' that label, so the client receives the addresses in place of the labels. If no
            ' record matches, the labels are left unchanged.
            If dtMail IsNot Nothing AndAlso dtMail.Rows.Count > 0 Then

                For Each dr As DataRow In dtgetCampiMail.Rows
                    dr("Etichetta") = dtMail.Rows(0).Item(dr("Etichetta"))
                Next


            End If

        End If


        Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtgetCampiMail, False))
    End Function

    ''' <summary>
    ''' Crea una lista delle newsletters in "coda" di invio
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetNewsletterQueue", Method:="POST",
                   ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetNewsletterQueue(ByVal UserSID As String) As String Implements IWcfUXManager.GetNewsletterQueue
        ' Lists every message whose status is not SENT, and users who are not administrators see
        ' only their own messages.
        Dim Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then Return Nothing

        Dim Sql = "SELECT NewsletterMessaggi.id AS ID, NewsletterMessaggi.subj AS Oggetto, "
        ' A ListId of -1 marks a message sent to one contact, which is shown with the fixed label
        ' in place of a list name.
        Sql &= "CASE WHEN (ListId=-1) THEN 'Singolo socio' ELSE CRM_LISTERICERCHE.NomeRicerca END AS Lista, "
        Sql &= "NewsletterMessaggi.datains AS Data_Inserimento, USER_COGNOME + ' ' + USER_NOME as Nominativo, "
        Sql &= "Package, NewsletterMessaggi.Status, NewsletterMessaggi.iduser, "
        ' Send dates that fall in the same year as the literal base value are returned as NULL.
        Sql &= "CASE WHEN DateDiff(year , datainvio , '1900-01-01 00:00:00') = 0 THEN NULL ELSE datainvio END AS Data_Invio "
        Sql &= "FROM NewsletterMessaggi LEFT JOIN NewsletterListeMessaggi ON NewsletterMessaggi.id = NewsletterListeMessaggi.messageid "
        Sql &= "LEFT JOIN CRM_LISTERICERCHE ON NewsletterListeMessaggi.ListId=CRM_LISTERICERCHE.Id "
        Sql &= "LEFT JOIN CRM_UTENTI ON NewsletterMessaggi.iduser=CRM_UTENTI.USER_ID "
        Sql &= "WHERE NewsletterMessaggi.status <> 'SENT' "
        If Utente.USER_ADMIN = 0 Then
            Sql &= "AND IdUser= " & Utente.USER_ID.ToString
        End If
        ' The queue is ordered by send date, ascending.
        Sql &= "ORDER BY Data_Invio ASC"

        Dim dtQueue = MyUtil.getDataTable(CommandType.Text, Sql, "dtCampi", "WcfUxmanager", "UX", "")
        Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dtQueue, False))
    End Function

    ''' <summary>
    ''' Writes the value into the named column of the row and always returns True. Any failure
    ''' surfaces as an exception from the row indexer.
    ''' </summary>
    Public Function SetValue(dr As DataRow, field As String, value As Object) As Boolean

        dr(field) = value
        Return True

    End Function

    ''' <summary>
    ''' Serve come salvataggio temporaneo della newsletter mentre viene composta
    ''' </summary>
    <WebInvoke(UriTemplate:="/InsertNewsletterBozza", Method:="POST",
                   ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function InsertNewsletterBozza(ByVal UserSID As String, Oggetto As String, MailContent As String, FromAddress As String,
                                         FromName As String, ReplyTo As String, DataInvio As String, Package As String, IdList As String,
                                         Tipo As String, CampoMail As String, CampiExtra As String, Tracking As Boolean, Prova As Boolean,
                                         IdBozza As String, LstAllegati As List(Of String), Ambito As String, IdTemplate As String) As String Implements IWcfUXManager.InsertNewsletterBozza
        Dim Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If Utente Is Nothing Then Return Nothing

        Dim allegati As String = ""
        ' Attachment names are joined with "||" and the trailing separator is cut off, so
        ' ["a.pdf","b.jpg"] becomes "a.pdf||b.jpg" and an empty list gives "".
        For i = 0 To LstAllegati.Count - 1
            allegati += LstAllegati(i) & "||"
        Next
        If allegati.Length > 0 Then
            allegati = allegati.Remove(allegati.Length - 2, 2)
        End If

        ' Quotes are doubled once here for the values used in both statements, while Oggetto and
        ' IdTemplate are escaped inline. DataInvio, Tracking and Prova are not stored in the
        ' draft.
        MailContent = MailContent.Replace("'", "''")
        allegati = Replace(allegati, "'", "''")
        FromAddress = Replace(FromAddress, "'", "''")
        FromName = Replace(FromName, "'", "''")
        ReplyTo = Replace(ReplyTo, "'", "''")
        Package = Replace(Package, "'", "''")
        IdList = Replace(IdList, "'", "''")
        Tipo = Replace(Tipo, "'", "''")
        CampoMail = Replace(CampoMail, "'", "''")
        CampiExtra = Replace(CampiExtra, "'", "''")
        Ambito = Replace(Ambito, "'", "''")

        Dim Sql As String

        ' An empty IdBozza creates a new draft with status DRAFT and returns the new id from
        ' SCOPE_IDENTITY. Any other value updates the existing draft.
        If String.IsNullOrEmpty(IdBozza) Then

            ' The Campi column stores CampoMail and CampiExtra run together, and CampoMail is also
            ' stored on its own in its own column.
            Sql = "INSERT INTO NewsletterBozze ([subj] ,[fromfield],[fromname],[ReplyTo],[message],[datains],[Package],[status],[iduser],[allegato],[Filtro],[Campi],[Ambito],[IdLista],[IdTemplate],[CampoMail]) VALUES " &
                "('" & Replace(Oggetto, "'", "''") & "','" & FromAddress & "','" & FromName & "','" & ReplyTo & "','" & MailContent & "',GETDATE(),'" & Package & "','DRAFT'," & Utente.USER_ID.ToString & ",'" & allegati & "','" & Tipo & "','" & CampoMail & CampiExtra & "', '" & Ambito & "','" & IdList & "','" & Replace(IdTemplate, "'", "''") & "','" & CampoMail & "');SELECT SCOPE_IDENTITY(); "
            'Tabella bozze (definitivo) NewsletterBozze
            Try
                ' Failures return a string that starts with "ERR:" rather than an id, so callers
                ' tell success from failure by that prefix.
                IdBozza = CType(MyUtil.QueryScalar(CommandType.Text, Sql, "ScriviMail.ascx.vb R.526", "UX", ""), String)
                If IdBozza IsNot Nothing Then
                    Return IdBozza
                Else
                    Return "ERR: Errore durante il salvataggio della bozza!"
                End If
            Catch ex As Exception
                Return "ERR: Errore durante il salvataggio della bozza! " & ex.Message
            End Try

        Else
            ' The update is limited by BozzeVisibili, and it sets the owner to the current user
            ' and datains to the current time.
            Sql = "UPDATE NewsletterBozze SET [subj] = '" & Replace(Oggetto, "'", "''") & "', [fromfield] = '" & FromAddress & "', [fromname] = '" & FromName & "', " &
                "[ReplyTo] = '" & ReplyTo & "',[message] = '" & MailContent & "',[datains] = GETDATE(), [Package] = '" & Package & "'," &
                "[status] = 'DRAFT',[iduser] = " & Utente.USER_ID.ToString & ",[allegato] = '" & allegati & "',[Filtro] = '" & Tipo & "'," &
                "[Campi] = '" & CampoMail & CampiExtra & "', [Ambito] = '" & Ambito & "',[IdLista] = '" & IdList & "',[IdTemplate] = '" & Replace(IdTemplate.ToString(), "'", "''") & "'," &
                "[CampoMail] = '" & CampoMail & "' WHERE Id = '" & Replace(IdBozza, "'", "''") & "'" & BozzeVisibili(Utente)
            Dim resSql = MyUtil.ExecuteSQLCommand(Sql, "ScriviMail.ascx.vb R.538", "UX", CommandType.Text, "")
            If resSql Then
                Return IdBozza
            Else
                Return "ERR: Errore durante l'aggiornamento della bozza!"
            End If
        End If

    End Function

#End Region

End Class
