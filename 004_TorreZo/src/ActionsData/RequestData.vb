' Holds the state of one queued request and moves it forward one step at a time. DoNextStep looks
' up the step row for the current step number and the request's Type. It then picks a
' QueueFunctionTpl handler, either from an assembly loaded by path or from one of three built-in
' handler instances, and stores the step number that handler returns as CurrentStep. Each call
' appends to Log, and a failure sets CurrentStep to -1. The status properties read Info, which the
' constructor creates and ChangeRequestStatus updates.
Namespace ActionsData
Public Class RequestData
    ''' <summary>
    ''' Built-in handlers, created once per request, are chosen by the Classe column when no library
    ''' path is given.
    ''' </summary>
    Dim QueueFunc As New GeneralQueueFunctions()
    Dim DrakeFunc As New DrakeQueueFunctions()
    Dim PromoFunc As New PromoQueueFunctions()
    Public Property Computed As ComputedData


    Public Property Parameters As Parameters

    Public Property Info As ControlsData
    Public Property CurrentStep As Integer
    Public Property Log As String = ""
    Public Property Type As String

    Public Property Cliente As String
    Public Property Server As String
    Public Property Url As String

    Public Property List As List(Of RequestData)
    Public ReadOnly Property Key As Integer
        Get
            Return -1
        End Get
    End Property
    ''' <summary>
    ''' Returns the index of this request in List, or -1 if it is absent; the constructor leaves
    ''' List as Nothing, so List must be assigned before this is read.
    ''' </summary>
    Public ReadOnly Property Position As Integer
        Get
            Return List.IndexOf(Me)
        End Get
    End Property

    Public ReadOnly Property IsOnChecking As Boolean
        Get
            Return Info.ExecutionStatus = ControlsData.ExecutionStatusType.OnChecking OrElse Info.ExecutionStatus = ControlsData.ExecutionStatusType.Received OrElse Info.ExecutionStatus = ControlsData.ExecutionStatusType.UserResponseReceived
        End Get
    End Property

    Public ReadOnly Property IsInTimeout As Boolean
        Get
            Return DateTime.Now > Info.TimeLimit
        End Get
    End Property

    ''' <summary>
    ''' Only Validated yields True; every other status, listed here or not, yields False.
    ''' </summary>
    Public ReadOnly Property IsExecutable As Boolean
        Get
            Dim _IsExecutable As Boolean = True

            Select Case Info.ExecutionStatus
                Case ControlsData.ExecutionStatusType.UserResponseReceived
                    _IsExecutable = False
                Case ControlsData.ExecutionStatusType.Validated
                    _IsExecutable = True
                Case ControlsData.ExecutionStatusType.OnRunning
                    _IsExecutable = False
                Case ControlsData.ExecutionStatusType.NeedUserResponse, ControlsData.ExecutionStatusType.WaitingUserResponse,
                     ControlsData.ExecutionStatusType.EndSuccessfully, ControlsData.ExecutionStatusType.EndOnError,
                     ControlsData.ExecutionStatusType.BadRequest, ControlsData.ExecutionStatusType.Cancelled,
                     ControlsData.ExecutionStatusType.OnTimeout
                    _IsExecutable = False
                Case Else
                    _IsExecutable = False
            End Select

            Return _IsExecutable
        End Get
    End Property
    Public Property UserSid As String
    Public Sub New(Parametri As Parameters, type As String, _userSid As String, _cliente As String, _server As String, _url As String)
        Me.Parameters = Parametri
        Me.Type = type
        Info = New ControlsData()
        CurrentStep = 0
        Computed = New ComputedData()
        UserSid = _userSid

        Cliente = _cliente
        Server = _server
        Url = _url
    End Sub


    ''' <summary>
    ''' Every status change also calls ResetTimeLimit on Info.
    ''' </summary>
    Public Sub ChangeRequestStatus(Status As ControlsData.ExecutionStatusType)
        Info.ExecutionStatus = Status
        Info.ResetTimeLimit()
    End Sub

    ''' <summary>
    ''' Runs the step numbered CurrentStep and returns the next step number given by the handler, or
    ''' -1 on any exception. rInt records the last stage reached so the error log shows where a run
    ''' stopped; for example, 7 means the class lookup in the loaded assembly.
    ''' </summary>
    Public Function DoNextStep() As Integer
        Dim rInt As Integer = 0
        Try
            Dim res = CurrentStep


            rInt = 1
            Dim Util As Wcf_WsClasses.WcfUtility = New Wcf_WsClasses.WcfUtility(Me.Cliente, Me.Server, Me.Url)

            rInt = 2
            Dim tipo As Type
            Dim assembly As Reflection.Assembly
            Dim currentFunc As QueueFunctionTpl


            Dim pars As New List(Of Object)
            Dim JSerialize As New Web.Script.Serialization.JavaScriptSerializer()

            rInt = 3
            ' Matches rows whose TYPE is '*' or this request's Type. Only the first row is used
            ' below, so the sort order decides between a '*' row and a Type-specific row. With no
            ' row, Rows(0) throws and the call ends on the -1 path.
            Dim Rows As DataTable = Util.GetDati(UserSid,
                                                    "QUEUESTEPS",
                                                    "vCRM_QUEUE_STEPS.PercorsoLibreria AS [vCRM_QUEUE_STEPS.PercorsoLibreria], vCRM_QUEUE_STEPS.Classe AS [vCRM_QUEUE_STEPS.Classe], vCRM_QUEUE_STEPS.Type AS [vCRM_QUEUE_STEPS.Type], vCRM_QUEUE_STEPS.Parametri AS [vCRM_QUEUE_STEPS.Parametri], vCRM_QUEUE_STEPS.Operazione AS [vCRM_QUEUE_STEPS.Operazione]",
                                                    " AND TYPE IN(''*'', ''" & If(Type, "").Replace("'", "''''") & "'') AND STEP = " & res.ToString() & " ORDER BY TYPE DESC", 0, 0, "", False, Nothing, "", False)

            rInt = 4
            ' Parametri holds a JSON array of strings; null or empty entries are dropped before
            ' the rest go to the handler.
            Dim pInfo As List(Of String) = JSerialize.Deserialize(Of List(Of String))(Rows.Rows(0)("vCRM_QUEUE_STEPS.Parametri"))
            If pInfo IsNot Nothing AndAlso pInfo.Count > 0 Then
                pInfo.RemoveAll(Function(x) String.IsNullOrEmpty(x))
                If pInfo.Count > 0 Then
                    pars.AddRange(pInfo)
                End If
            End If

            rInt = 5
            ' A value that is blank, or made only of dashes after trimming (such as "--"), counts
            ' as no library path.
            If Not String.IsNullOrEmpty(Rows.Rows(0)("vCRM_QUEUE_STEPS.PercorsoLibreria").ToString().Trim().Trim("-"c)) Then
                rInt = 6
                assembly = Reflection.Assembly.LoadFrom(Rows.Rows(0)("vCRM_QUEUE_STEPS.PercorsoLibreria"))
                rInt = 7
                tipo = assembly.GetType(Rows.Rows(0)("vCRM_QUEUE_STEPS.Classe"))
                rInt = 8
                ' The loaded class must be assignable to QueueFunctionTpl, and a new instance is
                ' created on every step.
                currentFunc = Activator.CreateInstance(tipo)
            Else
                rInt = 9
                ' ToUpper makes the match case-insensitive; any other name falls to the general
                ' handler.
                Select Case Rows.Rows(0)("vCRM_QUEUE_STEPS.Classe").ToString().ToUpper()
                    Case "DRAKE"
                        currentFunc = DrakeFunc
                    Case "PROMO"
                        currentFunc = PromoFunc
                    Case Else
                        currentFunc = QueueFunc
                End Select
            End If


            rInt = 10
            ' The handler receives this request itself, so it can change Info or other state
            ' before returning the next step.
            res = currentFunc.CallFunction(Me, Rows.Rows(0)("vCRM_QUEUE_STEPS.Operazione"), pars)


            rInt = 11
            CurrentStep = res

            '31/10/2019
            Log &= (res.ToString() & vbCrLf)

            '31/10/2019
            rInt = 12
            ' When non-empty, the response is logged in brackets after the step number.
            If Info.ExecutionResponse <> "" Then
                rInt = 13
                Log &= ("[" & Info.ExecutionResponse & "]" & vbCrLf)
            End If


            Return res
        Catch ex As Exception

            ' Writes -1, then "[stage - Type - step - message]". CurrentStep still holds the
            ' failing step at this point, e.g. "[3 - X - 2 - ...]".
            Log &= ("-1" & vbCrLf & "[" & rInt.ToString() & " - " & Type & " - " & CurrentStep.ToString() & " - " &
                    ex.Message & "]" & vbCrLf)
            CurrentStep = -1
            Return -1
        End Try
    End Function


End Class
End Namespace
