''' <summary>
''' Each function ignores its request and returns a fixed code: Start returns 1, Close returns 1000,
''' and Cancel returns -1.
''' </summary>
Public Class GeneralQueueFunctions
    Inherits TorreZo.QueueFunctionTpl

    Function Start(Request As ActionsData.RequestData) As Integer

        Return 1

    End Function

    Function Close(Request As ActionsData.RequestData) As Integer
        Return 1000
    End Function

    Function Cancel(Request As ActionsData.RequestData) As Integer
        Return -1
    End Function

End Class
