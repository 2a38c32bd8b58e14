' Declares the WCF contract behind a resource scheduling grid: reading a tree, grid rows and
' workload details, and reading and saving resource allocations. Its data contracts come from
' SchedulerCore.WcfScheduler.DataContractClasses and SchedulerCore.Core. Only GetTree, GetUser and
' ChangeDefaultTechArea take a UserSID. Most grid operations identify the user by an Integer id
' instead.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports SchedulerCore.Core
Imports SchedulerCore.WcfScheduler

<ServiceContract()>
Public Interface IWcfSchedulerManager

    ''''<summary>
    ''''Restituisce la versione corrente dell'assembly
    ''''</summary>
    ''''<returns></returns>
    <OperationContract()>
    Function getVersion() As String
    ''' <summary>
    ''' end is a Visual Basic keyword, so the parameter name is escaped in brackets; on the wire it
    ''' is still named end.
    ''' </summary>
    <OperationContract()>
    Function GetTree(UserSID As String, idResource As Integer, idTechArea As Integer, start As Date, [end] As Date) As DataSet
    <OperationContract()>
    Function GetUser(UserSID As String, winIdUser As String) As SchedulerCore.Core.User.DataUser
    <OperationContract()>
    Function ChangeDefaultTechArea(UserSID As String, IdTecharea As Integer, winIdUser As String) As Boolean
    ''' <summary>
    ''' The time window is passed as String ids here but as Integer ids in SaveResourceInGrid. sort
    ''' is a List(Of String) in some calls and a single String in others, so each caller must match
    ''' its own signature.
    ''' </summary>
    <OperationContract()>
    Function GetActivitiesByID(startTimeId As String, endTimeId As String, idTechArea As String, sort As List(Of String), schedMode As String, idUser As Integer, filterPG As String, filterWC As String) As List(Of SchedulerCore.WcfScheduler.DataContractClasses.ObjGridActivity)
    ''' <summary>
    ''' filterWC comes before filterPG here, the reverse of the other grid calls.
    ''' </summary>
    <OperationContract()>
    Function GetResourcesInGrid(startTimeId As String, endTimeId As String, idTechArea As String, sort As List(Of String), idProgram As List(Of String), idPlan As List(Of String), idSummary As List(Of String), idTask As List(Of String), schedMode As String, userId As Integer, filterWC As String, filterPG As String) As List(Of SchedulerCore.WcfScheduler.DataContractClasses.ObjGridResource)
    <OperationContract()>
    Function GetResourceByIdForPropertyPanel(idRisorsa As Integer, startTimeId As String, endTimeId As String, idTechArea As String, sort As String, schedMode As String, idUser As Integer, filterPG As String, filterWC As String) As SchedulerCore.WcfScheduler.DataContractClasses.ResourcePropPnl
    <OperationContract()>
    Function GetWorkLoadActivityProperties(startTimeId As String, endTimeId As String, idTechArea As String, sort As String, schedMode As String, user As Integer, filterPG As String, filterWC As String) As List(Of SchedulerCore.WcfScheduler.DataContractClasses.WorkLoadActivityProperties)
    ''' <summary>
    ''' user comes before schedMode here, whereas GetWorkLoadActivityProperties puts schedMode
    ''' first.
    ''' </summary>
    <OperationContract()>
    Function GetActivityChildrenOccupation(startTimeId As String, endTimeId As String, idTechArea As String, sort As String, user As Integer, schedMode As String, filterPG As String, filterWC As String) As List(Of SchedulerCore.WcfScheduler.DataContractClasses.WorkLoadActivityInfo)
    <OperationContract()>
    Function GetJsConversions() As String
    <OperationContract()>
    Function GetJsFunctions(schedMode As String) As List(Of String)

    ''' <summary>
    ''' idTechnology, idSkill and idSkillLevel are nullable Integers, so a caller may send no value
    ''' for them; every other scalar is required. The result is an ObjGridResource, the same type
    ''' GetResourcesInGrid lists.
    ''' </summary>
    <OperationContract()>
    Function SaveResourceInGrid(ByVal sort As String, ByVal startTimeId As Integer, ByVal endTimeId As Integer, ByVal idResource As Integer, ByVal idUnique As String, ByVal idTechArea As Integer, ByVal idMainProgram As String, ByVal idProgram As String, ByVal idPlan As String, ByVal idSummary As String, ByVal idTask As String, ByVal idWorkcentre As Integer, ByVal idBudgetAct As Integer, ByVal po As String, ByVal poLine As Integer, ByVal supplier As String, ByVal time As Double, ByVal userId As Integer, ByVal chiaveRec As Integer, ByVal operazione As Integer, ByVal deleted As Boolean, ByVal idTechnology As Integer?, ByVal idSkill As Integer?, ByVal idSkillLevel As Integer?, ByVal wR As SchedulerCore.WcfScheduler.DataContractClasses.WorkLoadResourceRequest, ByVal schedMode As String, ByVal effortMode As String, ByVal availableDays As String, ByVal availableHours As String) As SchedulerCore.WcfScheduler.DataContractClasses.ObjGridResource

End Interface
