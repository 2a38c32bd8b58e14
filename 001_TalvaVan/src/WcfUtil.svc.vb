' Builds an access-control visibility record, either a blank default or the result of getFiltroACL
' run on a background task.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports Twilio
Imports System.ServiceModel.Channels
Imports System.Web.Script.Serialization
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.Net.Mime
Imports System.Web.Hosting
Imports System.Web.UI
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Twilio.Types
Imports System.Web.Script.Services
Imports Wcf_WsClasses
Imports WebReportPrint

Partial Public Class WcfUXManager
    Implements IWcfUXManager

#Disable Warning BC40000 ' Il tipo o il membro è obsoleto.

    Private Async Function GetDatiACL(userID As String, idACL As String) As Task(Of DrakeVisualizzazione)
        ' This default has empty strings and every permission flag at 0, and is returned unchanged
        ' when no entry id is given.
        Dim visua As New DrakeVisualizzazione With {
            .id = "",
            .idGriglia = "",
            .Categoria = "",
            .Descrizione = "",
            .utenti = "",
            .Standard = 0,
            .grInsert = 0,
            .grEdit = 0,
            .grDelete = 0,
            .grCestino = 0,
            .grEsporta = 0,
            .grReport = 0,
            .grMenu = 0,
            .grFiltro = 0,
            .Proprietario = 0,
            .idDomini = "",
            .CRM_DOMINIO = 0,
            .grPrint = 0
        }
        ' VB string equality treats Nothing as equal to "", so a null idACL also takes the default
        ' path.
        If idACL = "" Then
            Return visua
        Else
            ' getFiltroACL runs on a thread-pool task with empty strings for its last two
            ' arguments, and ConfigureAwait(False) resumes without the captured synchronization
            ' context.
            Dim v As DrakeVisualizzazione = Await Task.Run(Function()
                                                               Return getFiltroACL(idACL, "", "")
                                                           End Function).ConfigureAwait(False)
            Return v
        End If
    End Function

End Class
