Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Net.Mail
Imports System.Web
Imports Wcf_WsClasses
Imports System.Web.Script.Serialization
Imports System.Data.OleDb
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.Security
Imports Newtonsoft.Json

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared


Partial Public Class WcfUXManager
    Implements IWcfUXManager


#Region "ACL/METADATI"


    <WebInvoke(UriTemplate:="/GetDatiVista", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Async Function GetDatiVista(UserSID As String, IdACL As String, Ambito As String) As Task(Of String) Implements IWcfUXManager.GetDatiVista
        ' The session SID must resolve to a user, otherwise the call returns Nothing and no query
        ' is run.
        Dim UtenteOnline As Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If UtenteOnline Is Nothing Then
            Return Nothing
        End If

        Dim TasksToRun As New List(Of Task)

        ' The Ambito is resolved to its TabGriglie row. The first row's Id and tplScheda drive the
        ' grid-detail, required-column and available-column loads.
        Dim CSQL As String = "SELECT * FROM TabGriglie WHERE MenuGriglia = '" & If(Ambito, String.Empty).Replace("'", "''") & "'"
        Dim dtTemp As DataTable = MyUtil.getDataTable(CommandType.Text, CSQL, "DtAmbito", "WcfUtil.svc.vb r534", "", "")
        If dtTemp Is Nothing OrElse dtTemp.Rows.Count = 0 Then
            Return Nothing
        End If
        Dim IdView As String = dtTemp.Rows(0).Item("Id")
        Dim tplScheda As String = dtTemp.Rows(0).Item("tplScheda")

        ' The six loads are started together. Their positions in TasksToRun are what the
        ' index-based casts after WhenAll rely on, so adding or reordering a task means updating
        ' those casts.
        TasksToRun.Add(GetDatiACL(UtenteOnline.USER_ID, IdACL))
        TasksToRun.Add(GetDettaglioGriglia(UtenteOnline.USER_ID, IdView))
        TasksToRun.Add(GetColonneSelezionate(UtenteOnline.USER_ID, IdACL))
        TasksToRun.Add(GetColonneObbligatorie(UtenteOnline.USER_ID, IdView, IdACL))
        TasksToRun.Add(GetColonneDisponibili(UtenteOnline.USER_ID, Ambito, tplScheda, IdACL))
        TasksToRun.Add(GetTipoVisualizzazioni(UtenteOnline.USER_ID))

        ' WhenAll rethrows if any load fails, so no partial result is ever serialized.
        Await Task.WhenAll(TasksToRun.ToArray())

        ' Each Result is read only after WhenAll, so none of these reads blocks.
        Dim DrakeACL = DirectCast(TasksToRun(0), Task(Of DrakeVisualizzazione)).Result
        Dim DrakeGrid = DirectCast(TasksToRun(1), Task(Of DrakeGrid)).Result
        Dim ColumnACL = DirectCast(TasksToRun(2), Task(Of List(Of DrakeGridColumn))).Result
        Dim ColumnObligatory = DirectCast(TasksToRun(3), Task(Of List(Of DrakeGridColumn))).Result
        Dim ColumnAll = DirectCast(TasksToRun(4), Task(Of List(Of DrakeGridColumn))).Result
        Dim TipoVisualizzazione = DirectCast(TasksToRun(5), Task(Of List(Of DrakeTipoVisua))).Result
        ' Awaited after the others because it needs the list of display types as its input.
        Dim FormatoVisualizzazione = Await GetFormatoVisualizzazione(UtenteOnline.USER_ID, TipoVisualizzazione)
        ' Available fields are all candidate columns except those flagged Obbligatoria.
        Dim CampiDisponibili = ColumnAll.Where(Function(r As DrakeGridColumn) (Not r.Obbligatoria)).Select(Function(r As DrakeGridColumn) r)

        ' Each part is serialized on its own. The outer list then serializes these strings again,
        ' so every Value reaches the client as a JSON string to be parsed a second time.
        Dim JsonACL = JsonConvert.SerializeObject(DrakeACL)
        Dim JsonGrid = JsonConvert.SerializeObject(DrakeGrid)
        Dim JsonColumnACL = JsonConvert.SerializeObject(ColumnACL)
        Dim JsonCampiDisponibili = JsonConvert.SerializeObject(CampiDisponibili)
        Dim JsonTipoVisualizzazione = JsonConvert.SerializeObject(TipoVisualizzazione)
        Dim JsonFormatoVisualizzazione = JsonConvert.SerializeObject(FormatoVisualizzazione)

        ' Record in JSon in uscita
        Dim o1 = New With {.Name = "ACL", .Value = JsonACL}

        ' Lista record in uscita
        Dim RecordsJson = {o1}.ToList()
        ' The Name values are the keys the caller uses to find each part in the returned array.
        RecordsJson.Add(New With {.Name = "Griglia", .Value = JsonGrid})
        RecordsJson.Add(New With {.Name = "ColumnACL", .Value = JsonColumnACL})
        RecordsJson.Add(New With {.Name = "CampiDisponibili", .Value = JsonCampiDisponibili})
        RecordsJson.Add(New With {.Name = "TipoVisualizzazioni", .Value = JsonTipoVisualizzazione})
        RecordsJson.Add(New With {.Name = "FormatoVisualizzazioni", .Value = JsonFormatoVisualizzazione})

        ' Ritorno in JSON della lista
        Dim json = JsonConvert.SerializeObject(RecordsJson)

        Return json
    End Function


    <WebInvoke(UriTemplate:="/SaveACLChanges", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Async Function SaveACLChanges(UserSID As String, Ambito As String, IdACL As String, ColACL As String, DettACL As String, Proprietario As String) As Task(Of Boolean) Implements IWcfUXManager.SaveACLChanges
        Dim UtenteOnline As Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        ' Rejects unknown sessions, and also requests that carry neither the column list nor the
        ' ACL detail.
        If UtenteOnline Is Nothing Then Return False

        If ColACL Is Nothing And DettACL Is Nothing Then
            Return False
        End If

        Dim TasksToRun As New List(Of Task)

        Dim DrakeACL = New DrakeVisualizzazione
        Dim ColumnACL As New List(Of DrakeGridColumn)

        Try
            ' Newtonsoft throws ArgumentNullException for a Nothing string, so if only one of the
            ' two payloads is sent, the catch below returns False.
            DrakeACL = JsonConvert.DeserializeObject(Of DrakeVisualizzazione)(DettACL)
            ColumnACL = JsonConvert.DeserializeObject(Of List(Of DrakeGridColumn))(ColACL)
            ' The owner type comes as its own parameter.
            DrakeACL.Proprietario = If(Proprietario, DrakeACL.Proprietario)

            TasksToRun.Add(SaveDettaglioACL(IdACL, DrakeACL, ColumnACL))

            Await Task.WhenAll(TasksToRun.ToArray())

            Dim DettACLOK = DirectCast(TasksToRun(0), Task(Of Boolean)).Result

            Return DettACLOK
        Catch ex As Exception
            Return False
        End Try
    End Function

    <WebInvoke(UriTemplate:="/DeleteDettaglioACL", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Async Function DeleteDettaglioACL(UserSID As String, IdACL As String) As Task(Of Boolean) Implements IWcfUXManager.DeleteDettaglioACL
        ' Both deletes run one after the other, and only for a resolved session.
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return False
        Dim RecordCancellato As Boolean = Await Task.Run(Function() As Object
                                                             Return DeleteRecord(IdACL)
                                                         End Function)
        ' The returned value comes from this gridsettings delete. IdACL is passed to
        ' InsertUpdateDelete together with the command text that names @idACL.
        Dim result As Boolean = Await Task.Run(Function()
                                                   ' Cancello le colonne ACL
                                                   Dim cmdText = "DELETE FROM gridsettings WHERE ACL_ID = @idACL"
                                                   Return MyUtil.InsertUpdateDelete(CommandType.Text, cmdText, "", "WcfUtil - DeleteDettaglioACL R2Bx", IdACL)
                                               End Function)
        Return result

    End Function


    <WebInvoke(UriTemplate:="/ImportExcel", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Async Function ImportExcel(UserSID As String, Ambito As String, IdAcl As String, DropdownField As String, ViewName As String, File As String) As Task(Of List(Of String)) Implements IWcfUXManager.ImportExcel
        Dim UtenteOnline As Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If UtenteOnline Is Nothing Then
            Return Nothing
        End If

        ' A missing or empty view name defaults to "Drake Export".
        If String.IsNullOrEmpty(ViewName) Then
            ViewName = "Drake Export"
        End If
        Dim params = New ImportAmbito(GridSettings, MyUtil)
        ' CInt throws when IdAcl is not numeric. The list from the import task is returned to the
        ' caller unchanged.
        Dim ImportResult = Await params.StartTask(UserSID, File, Ambito, CInt(IdAcl), DropdownField, ViewName)
        Return (ImportResult)
    End Function

#Region "Private  Methods"
    Private Async Function GetFormatoVisualizzazione(userID As String, listaVisualizzazioni As List(Of DrakeTipoVisua)) As Task(Of List(Of DrakeFormatoVisua))
        ' Runs the format lookup on the thread pool, with a new CDP_ACL built on GridSettings for
        ' each call. It receives the display types loaded by GetDatiVista.
        Dim FormatoVisualizzazione As List(Of DrakeFormatoVisua) = Await Task.Run(Of List(Of DrakeFormatoVisua))(
            Function() As List(Of DrakeFormatoVisua)
                Return (New CDP_ACL(GridSettings)).GetDrakeFormatoTabACL(listaVisualizzazioni)
            End Function)

        Return FormatoVisualizzazione
    End Function

#End Region

#End Region

End Class
