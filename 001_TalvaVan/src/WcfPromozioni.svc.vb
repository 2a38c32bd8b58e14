Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation

''' <summary>
''' Starts the promotion workflows: WfPromoManager.StartWF queues the steps of each promo's process
''' (scope QUEUESTEPS) and hands the run to the activity hub.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WcfPromozioni
    Implements IWcfPromozioni

    Dim wcfLogin As New WcfLogin
    Dim wsSchede As New Wcf_WsClasses.Schede
    Dim wfManager As New Wcf_WsClasses.WfPromoManager

    ''' <summary>
    ''' The promos running at the date ProcessCodes(0) (now when the list is empty).
    ''' </summary>
    <WebInvoke(UriTemplate:="/StartPromoWorkflow", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function StartPromoWorkflow(ByVal UserSid As String, ByVal JsonParam As String, ProcessCodes As List(Of String)) As Boolean Implements IWcfPromozioni.StartPromoWorkflow
        If wcfLogin.getDatiUtenteBySID(UserSid) Is Nothing Then Return False
        Return wfManager.StartWF(UserSid, wsSchede, JsonParam, ProcessCodes, False)
    End Function

    ''' <summary>
    ''' The promos whose CODICE is in ProcessCodes, whatever their dates.
    ''' </summary>
    <WebInvoke(UriTemplate:="/StartPromoWorkflowDebug", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function StartPromoWorkflowDebug(ByVal UserSid As String, ByVal JsonParam As String, ProcessCodes As List(Of String)) As Boolean Implements IWcfPromozioni.StartPromoWorkflowDebug
        If wcfLogin.getDatiUtenteBySID(UserSid) Is Nothing Then Return False
        Return wfManager.StartWF(UserSid, wsSchede, JsonParam, ProcessCodes, True)
    End Function

    ''' <summary>
    ''' The promos whose CODICE or _CodPromo is in ProcessCodes.
    ''' </summary>
    <WebInvoke(UriTemplate:="/StartPromoWorkflowByCodes", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function StartPromoWorkflowByCodes(ByVal UserSid As String, ByVal JsonParam As String, ProcessCodes As List(Of String)) As Boolean Implements IWcfPromozioni.StartPromoWorkflowByCodes
        If wcfLogin.getDatiUtenteBySID(UserSid) Is Nothing Then Return False
        Return wfManager.StartWF(UserSid, wsSchede, JsonParam, ProcessCodes, False, False)
    End Function

End Class
