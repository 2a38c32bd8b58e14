' Declares a WCF contract with three operations that share one signature: a UserSid, a JSON
' parameter string and a list of process codes, each returning a Boolean.
Imports System.ServiceModel
<ServiceContract()>
Public Interface IWcfPromozioni
    <OperationContract()>
    Function StartPromoWorkflow(ByVal UserSid As String, ByVal JsonParam As String, ProcessCodes As List(Of String)) As Boolean
    <OperationContract()>
    Function StartPromoWorkflowDebug(ByVal UserSid As String, ByVal JsonParam As String, ProcessCodes As List(Of String)) As Boolean
    <OperationContract()>
    Function StartPromoWorkflowByCodes(ByVal UserSid As String, ByVal JsonParam As String, ProcessCodes As List(Of String)) As Boolean
End Interface
