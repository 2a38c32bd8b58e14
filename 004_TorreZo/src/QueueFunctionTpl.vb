Imports Newtonsoft.Json.Linq

Partial Public MustInherit Class QueueFunctionTpl
    ''' <summary>
    ''' Value of a parameter of the process being run ({P:name}). The arguments of each process are
    ''' in ActionParam("ProcessArgsList") under the process type (the request's current Type) as
    ''' [{"Nome": name, "Valore": value}]; the first entry with that name wins. An unknown name,
    ''' or a request with no arguments for its type, yields an empty string, as GetFunctionValue does.
    ''' </summary>
    Protected Shared Function GetCurrentProcessParameter(Request As TorreZo.ActionsData.RequestData, ParameterName As String) As Object
        Dim ArgsList As Object = Nothing
        If Not Request.Parameters.ActionParam.TryGetValue("ProcessArgsList", ArgsList) Then Return ""
        Dim ProcessArgs = TryCast(TryCast(ArgsList, JObject)?(If(Request.Type, "")), JArray)
        If ProcessArgs Is Nothing Then Return ""
        Dim Arg = ProcessArgs.FirstOrDefault(Function(a) a("Nome")?.ToString = ParameterName)
        If Arg Is Nothing Then Return ""
        Return If(TryCast(Arg("Valore"), JValue)?.Value, "")
    End Function
End Class
