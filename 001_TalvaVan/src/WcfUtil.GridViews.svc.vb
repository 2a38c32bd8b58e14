' Serves a grid-view screen over WCF with JSON in and out. GetDatiVista resolves the caller from a
' session SID and finds the grid for a scope in TabGriglie. It then loads ACL, grid, column and
' view-type data in parallel, and afterwards fetches the display formats that depend on those view
' types. SaveACLChanges deserializes the edited view and column JSON and saves both in parallel,
' succeeding only when both saves report True. ImportExcel finds the view by its description and
' hands the file to ImportAmbito. Results are read back from task lists by position, so the order
' tasks are added in must match the casts that read them.
Imports System.Runtime.Caching
Imports System.Runtime.Remoting
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Configuration
Imports General
Imports SchedulerCore
Imports System.ServiceModel.Activation
Imports Wcf_WsClasses
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Partial Public Class WcfUtil
    Implements IWcfUtil

#Region "New GetData Code"

#Region "Classes"

#End Region

#End Region

#Region "Get Functions"

#Region "Async"

#Region "New"

    ''' <summary>
    ''' With a wrapped body style, the request is one JSON object whose members are named after the
    ''' parameters, such as UserSID, IdACL and Ambito.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetDatiVista", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Async Function GetDatiVista(UserSID As String, IdACL As String, Ambito As String) As Task(Of String) Implements IWcfUtil.GetDatiVista
        ' Every endpoint in this class starts by resolving the caller from the session SID; the
        ' user's USER_ID keys all the lookups below.
        Dim utente As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        ' An unknown SID makes the function return a null string rather than an empty JSON array.
        If utente Is Nothing Then Return Nothing

        ' The order in which tasks are added fixes their indexes (0 ACL, 1 grid, 2 selected, 3
        ' mandatory, 4 available, 5 view types), and the casts after the await depend on them.
        Dim taskList As New List(Of Task)

        ' Single quotes in Ambito are doubled before it is placed in the SQL literal, so a scope
        ' O'X becomes 'O''X'.
        Dim sqlStat As String = "SELECT * FROM TabGriglie WHERE MenuGriglia = '" & Replace(Ambito, "'", "''") & "'"
        Dim dtGriglia As DataTable = Me.MyUtil.getDataTable(CommandType.Text, sqlStat, "DtAmbito", "WcfUtil.svc.vb r534", "", "")
        ' Only the first grid row for the scope is used; its Id drives the grid and
        ' mandatory-column lookups, and tplScheda drives the available-column lookup.
        Dim idGriglia As String = dtGriglia.Rows(0)("Id")
        Dim tplScheda As String = dtGriglia.Rows(0)("tplScheda")

        'async getting ACL informations
        taskList.Add(Me.GetDatiACL(utente.USER_ID, IdACL))

        'async getting GRID informations
        taskList.Add(Me.GetDettaglioGriglia(utente.USER_ID, idGriglia))

        'async getting Campi Selezionati
        taskList.Add(Me.GetColonneSelezionate(utente.USER_ID, IdACL))

        'async getting Campi Obbligatori
        taskList.Add(Me.GetColonneObbligatorie(utente.USER_ID, idGriglia, IdACL))

        'async getting Campi Disponibili
        taskList.Add(Me.GetColonneDisponibili(utente.USER_ID, Ambito, tplScheda, IdACL))

        'async getting TipoVisualizzazione
        taskList.Add(Me.GetTipoVisualizzazioni(utente.USER_ID))

        ' All six lookups run at once; if any of them faults, this await rethrows and no JSON is
        ' built.
        Await Task.WhenAll(taskList.ToArray)

        ' Each cast must name the exact Task(Of T) type returned by the method added at that
        ' index, or the cast fails at run time.
        Dim DrakeACL As DrakeVisualizzazione = CType(taskList(0), Task(Of DrakeVisualizzazione)).Result
        Dim DrakeGrid As DrakeGrid = CType(taskList(1), Task(Of DrakeGrid)).Result
        Dim colSelected As List(Of DrakeGridColumn) = CType(taskList(2), Task(Of List(Of DrakeGridColumn))).Result
        Dim colObbligatorie As List(Of DrakeGridColumn) = CType(taskList(3), Task(Of List(Of DrakeGridColumn))).Result
        Dim colDisponibili As List(Of DrakeGridColumn) = CType(taskList(4), Task(Of List(Of DrakeGridColumn))).Result
        Dim ListaVisua As List(Of DrakeTipoVisua) = CType(taskList(5), Task(Of List(Of DrakeTipoVisua))).Result

        'async getting FormatoVisualizzazione
        Dim ListaFormatoVisualizzazione As List(Of DrakeFormatoVisua) = Await Me.GetFormatoVisualizzazione(utente.USER_ID, ListaVisua)

        ' Only columns flagged visible are offered as available.
        Dim onlyVisibleColumns As IEnumerable(Of DrakeGridColumn) = colDisponibili.Where(Function(r) r.visible)
        Dim colDisponibiliTrimmed As IEnumerable(Of DrakeGridColumn) = onlyVisibleColumns.Select(Function(r) r)

        ' Each part is serialized on its own, so in the final output each Value is a JSON string
        ' embedded inside the outer JSON.
        Dim jsonDrakeACL As String = JsonConvert.SerializeObject(DrakeACL)
        Dim jsonDrakeGrid As String = JsonConvert.SerializeObject(DrakeGrid)
        Dim jsonDrakeColSelected As String = JsonConvert.SerializeObject(colSelected)
        Dim jsonDrakeCampiDisp As String = JsonConvert.SerializeObject(colDisponibiliTrimmed)
        Dim jsonTipoVisua As String = JsonConvert.SerializeObject(ListaVisua)
        Dim jsonFormatoVisua As String = JsonConvert.SerializeObject(ListaFormatoVisualizzazione)

        ' Every entry added later uses the same member names and types in the same order, so they
        ' all share this anonymous type and fit in the inferred list.
        Dim objACL = New With {.Name = "ACL", .Value = jsonDrakeACL}

        Dim objList = {objACL}.ToList
        objList.Add(New With {.Name = "Griglia", .Value = jsonDrakeGrid})
        objList.Add(New With {.Name = "ColumnACL", .Value = jsonDrakeColSelected})
        objList.Add(New With {.Name = "CampiDisponibili", .Value = jsonDrakeCampiDisp})
        objList.Add(New With {.Name = "TipoVisualizzazioni", .Value = jsonTipoVisua})
        objList.Add(New With {.Name = "FormatoVisualizzazioni", .Value = jsonFormatoVisua})

        ' The result has the form
        ' [{"Name":"ACL","Value":"{...}"},{"Name":"Griglia","Value":"{...}"},...], and the client
        ' must parse each Value a second time.
        Dim json As String = JsonConvert.SerializeObject(objList)
        Return json
    End Function

#Region "Update Function"

    ''' <summary>
    ''' Like GetDatiVista, this endpoint reads its parameters as named members of one JSON request
    ''' object.
    ''' </summary>
    <WebInvoke(UriTemplate:="/SaveACLChanges", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Async Function SaveACLChanges(UserSID As String, Ambito As String, IdACL As String, ColACL As String, DettACL As String) As Task(Of Boolean) Implements IWcfUtil.SaveACLChanges
        Dim utente As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        ' In a Boolean function, Nothing converts to False, so an unknown SID reads as a failed
        ' save.
        If utente Is Nothing Then Return Nothing

        ' The method stops early only when both payloads are Nothing; if just one is missing, it
        ' goes on, and any exception from then on is caught below.
        If ColACL Is Nothing And DettACL Is Nothing Then Return False

        Dim taskList As New List(Of Task)

        Dim updateACL As New DrakeVisualizzazione
        Dim listUpdateCol As New List(Of DrakeGridColumn)

        Try

            updateACL = JsonConvert.DeserializeObject(Of DrakeVisualizzazione)(DettACL)
            listUpdateCol = JsonConvert.DeserializeObject(Of List(Of DrakeGridColumn))(ColACL)

            'Task for updating General ACL informations
            taskList.Add(Me.SaveDettaglioACL(IdACL, updateACL))

            'Task for updating Columns
            taskList.Add(Me.UpdateColonneACLSelezionate(IdACL, listUpdateCol))

            'update column task
            Await Task.WhenAll(taskList.ToArray)

            ' Index 0 is the general ACL save and index 1 is the column save, matching the order
            ' in which the tasks were added.
            Dim esitoDettGen As Boolean = CType(taskList(0), Task(Of Boolean)).Result
            Dim esitoDettColonne As Boolean = CType(taskList(1), Task(Of Boolean)).Result

            ' The operator And evaluates both operands, and the result is True only when both
            ' saves reported True.
            Return esitoDettGen And esitoDettColonne

        Catch ex As Exception
            ' Any exception from deserializing or saving is turned into False, because Nothing
            ' converts to False here.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Import Function"

    <WebInvoke(UriTemplate:="/ImportExcel", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Async Function ImportExcel(UserSID As String, DropdownField As String, ViewName As String, File As String) As Task(Of Boolean) Implements IWcfUtil.ImportExcel

        ' The caller is resolved first; an unknown SID yields False, since Nothing converts to
        ' False for Boolean.
        Dim utente As Utente = Me.WcfLogin.getDatiUtenteBySID(UserSID)
        If utente Is Nothing Then Return Nothing

        ' The contract names no scope or view: the view is the one whose description is ViewName (also
        ' the sheet's name, as in the UX import), and its grid gives the scope.
        Dim vista As DataSet = DBDataset.LoadDataSet("sp_escape_default_GetACLByDescrizione", errori, ViewName)
        ' If no view matches the description, the import is refused before any file processing
        ' starts.
        If vista Is Nothing OrElse vista.Tables(0).Rows.Count = 0 Then Return False
        ' The first matching row supplies both the scope (menugriglia) and the view id that are
        ' passed to the importer.
        Dim esito As List(Of String) = Await New ImportAmbito(GridSettings, MyUtil).StartTask(UserSID, File, vista.Tables(0).Rows(0)("menugriglia"), vista.Tables(0).Rows(0)("id"), DropdownField, ViewName)
        ' The importer returns one entry per outcome, and success means every entry is empty: {"",
        ' ""} gives True, {"", "x"} gives False, and an empty list also gives True.
        Return esito.All(Function(e) e = "")
    End Function

#End Region

    ''' <summary>
    ''' Produces the display formats for the given view types, which is why GetDatiVista can only
    ''' call it after GetTipoVisualizzazioni has finished.
    ''' </summary>
    Private Async Function GetFormatoVisualizzazione(ByVal userID As String, ByVal listaVisualizzazioni As List(Of DrakeTipoVisua)) As Task(Of List(Of DrakeFormatoVisua))
        ' The loading runs on a thread-pool thread, so the awaiting request does not block while
        ' formats load.
        Dim lista As List(Of DrakeFormatoVisua) = Await Task.Run(Function()

                                                                     Dim query As String =
                                                                         "SELECT [ID],[allineamentoIntestazione]" & vbCrLf _
                                                                         & ",[allineamentoIntestazioneV],[allineamentoRighe],[allineamentoRigaVertic]" & vbCrLf _
                                                                         & ",[bloccaColonne],[blocca_fino_a_numero_colonna]" & vbCrLf _
                                                                         & ",[colonna_bloccaFinoA],[colonna_AlInseriment],[complessitaInserimentoAttrezzaggio]" & vbCrLf _
                                                                         & ",[gestioneArglMatImpl],[icoOrdine],[larghezzacolonnacondizionata]" & vbCrLf _
                                                                         & ",[lunghezzaStringa]" & vbCrLf _
                                                                         & ",[margineCella],[nome_colonna_azione],[nome_colonna_bloccaFinoA]" & vbCrLf _
                                                                         & ",[nome_colonna_defaultOrder],[nomeColonnaColoreEvidenzaStringa],[nomeColonnaColoreRigaGrid]" & vbCrLf _
                                                                         & ",[nomeColonnaScritta],[nomeColonnaStatoAprendoModifica],[numero_colonna_azione]" & vbCrLf _
                                                                         & ",[numero_colonna_bloccaFinoA],[numero_minimo_colonne],[nu_die_max_tmp_elabor_she]" & vbCrLf _
                                                                         & ",[ORDINE],[paddingIzquierdo],[paddingSuperior],[parola1In],[parola2In],[parola3In]" & vbCrLf _
                                                                         & ",[parolaCellaLargaPer],[parolaColonnaColoreLetteraRiga]" & vbCrLf _
                                                                         & ",[rallentaColonne],[rallentaColonneOrientamento],[ricordaLarghezzaColonne]" & vbCrLf _
                                                                         & ",[segnalaRifaCorpiAsset],[tipoDiVisualizzazione]" & vbCrLf _
                                                                         & ",[visualizzaNumeroRecuperaDati]" & vbCrLf _
                                                                         & ",[allineaOrientamentoIntestazioneIn],[allineaOrientamentoIntestazioneVIn]" & vbCrLf _
                                                                         & ",[escludiJoinLookupObbligMaLenta],[evita_creaz_datatable_troppo_grosso]" & vbCrLf _
                                                                         & "FROM Seleziona_GetFormatoVisualizzazione_By_UserSid" & vbCrLf _
                                                                         & "( User_Id , ID_DRAKE_TIPO_VISUALIZZAZ )" & vbCrLf _
                                                                         & "WHERE User_Id = '{0}' AND Id_Drake_Tipo_Visualizzaz = '{1}'"
                                                                     'Define a list DrakeFormatoVisua with all the Properties type verified

                                                                     Dim ListaFormatoVisualizzazione As List(Of DrakeFormatoVisua) = New FormatoVisuaLoader With {.owner = Me, .aliasDb = "", .tipiVisua = listaVisualizzazioni}.CaricaFormatiVisua()

                                                                     ' The returned list is whatever FormatoVisuaLoader
                                                                     ' builds from the supplied view types, with this
                                                                     ' instance as its owner and an empty database alias.
                                                                     Return ListaFormatoVisualizzazione

                                                                 End Function)

        Return lista
    End Function

    ''' <summary>
    ''' Loads the view types for the user; GetDatiVista runs it alongside the other lookups and
    ''' passes its result on to GetFormatoVisualizzazione.
    ''' </summary>
    Private Async Function GetTipoVisualizzazioni(ByVal userID As String) As Task(Of List(Of DrakeTipoVisua))
        Dim lista As List(Of DrakeTipoVisua) = Await Task.Run(Function()

                                                                  ' CInt needs userID to be numeric text; for example
                                                                  ' "12" becomes
                                                                  ' Seleziona_GetTipoVisualizzazioni_By_UserSid( 12 ),
                                                                  ' while non-numeric text throws before any query
                                                                  ' runs.
                                                                  Dim query As String =
                                                                       "SELECT [ID],[IdDrakeVisualizzazione],[IdDrake_Formato_Visual]" & vbCrLf _
                                                                       & ",[DESCRIZIONE],[user_ID]" & vbCrLf _
                                                                       & "FROM Seleziona_GetTipoVisualizzazioni_By_UserSid( " & CInt(userID) & " )"

                                                                  Dim ds As DataSet
                                                                  ' GetDatiVista runs several lookups concurrently on
                                                                  ' the same MyUtil instance, and the lock keeps this
                                                                  ' query from running alongside other code that locks
                                                                  ' it.
                                                                  SyncLock Me.MyUtil
                                                                      ds = Me.MyUtil.getDataSet(CommandType.Text, query, "DrakeTipoVisua", "WcfUtil.GridViews.svc.vb GetTipoVisualizzazioni")
                                                                  End SyncLock

                                                                  Dim resultQuery As String = "No Results Received "

                                                                  ' Both a null DataSet and one with no tables count
                                                                  ' as an error result here.
                                                                  If ds Is Nothing OrElse ds.Tables.Count = 0 Then
                                                                      resultQuery = "ERROR getTipoVisualizzazioni value Null result"
                                                                  End If

                                                                  Dim json As String = JsonConvert.SerializeObject(ds)

                                                                  ' With no table or no row in ds, dato keeps resultQuery.
                                                                  Dim dato As String = If(ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0, resultQuery, ds.Tables(0).Rows(0).Item(0).ToString)

                                                                  'Return a list of DrakeTipoVisua with the result of the query
                                                                  Dim ListaVisua As List(Of DrakeTipoVisua) = New TipoVisuaLoader(Nothing) With {.owner = Me, .aliasDb = ""}.CaricaTipiVisua()

                                                                  ' The list comes from TipoVisuaLoader with this
                                                                  ' instance as its owner and an empty database alias.
                                                                  Return ListaVisua
                                                              End Function)

        ' The awaited list is returned as is; GetDatiVista both serializes it and passes it to
        ' GetFormatoVisualizzazione.
        Return lista
    End Function

#End Region

#End Region

#End Region

End Class
