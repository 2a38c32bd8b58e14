Namespace ActionsData
''' <summary>
''' The control state of one queued request: where it is in its life, the last message a step
''' left, and the time by which it must move on (IsInTimeout).
''' </summary>
Public Class ControlsData
    Public Enum ExecutionStatusType
        Received
        OnChecking
        Validated
        OnRunning
        NeedUserResponse
        WaitingUserResponse
        UserResponseReceived
        EndSuccessfully
        EndOnError
        BadRequest
        Cancelled
        OnTimeout
    End Enum

    ' How long a request may stay in one status.
    Private Shared ReadOnly Timeout As TimeSpan = TimeSpan.FromMinutes(10)

    ' A new request is Received (the first value).
    Public Property ExecutionStatus As ExecutionStatusType
    ' Set by CallFunction when a step throws; DoNextStep copies it into the request's Log.
    Public Property ExecutionResponse As String = ""
    Public Property TimeLimit As Date

    Public Sub New()
        ResetTimeLimit()
    End Sub

    Public Sub ResetTimeLimit()
        TimeLimit = DateTime.Now.Add(Timeout)
    End Sub
End Class
End Namespace
