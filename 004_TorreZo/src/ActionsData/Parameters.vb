Namespace ActionsData
''' <summary>
''' The parameters of one queued request. ActionParam starts as the workflow JSON sent with the
''' activity (the workflow's own keys, CrmChiavetab, ProcessList, ProcessArgsList) and also holds
''' the variables the steps write (VariabileResult), which {W:name} and {#name} read back.
''' </summary>
Public Class Parameters
    ' Newtonsoft, so arrays and objects stay JArray/JObject (StartPromo casts ProcessList to JArray).
    Public Property ActionParam As Dictionary(Of String, Object)

    ' The client the request came from: SendMessageToUser reaches that client's hub.
    Private ReadOnly _cliente, _server, _url As String

    Public Sub New(JsonParams As String, Cliente As String, Server As String, Url As String)
        ActionParam = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(JsonParams)
        If ActionParam Is Nothing Then ActionParam = New Dictionary(Of String, Object)
        _cliente = Cliente
        _server = Server
        _url = Url
    End Sub

    ''' <summary>
    ''' Sends a message through the ActivityHub (hub method sendMessage) with 005's WebSocketManager
    ''' and waits for it, so a hub failure reaches the step that sent it. No recipients means the
    ''' message goes back to the sender (GridUpdate sends "" to refresh the user's own grid).
    ''' </summary>
    Public Function SendMessageToUser(senderSid As String, recipients As String, message As String, type As Integer) As List(Of String)
        Dim Hub As New Wcf_WsClasses.WebSocketManager(New General.ParamGriglie(_cliente, _server, _url))
        Dim Dest As String = If(String.IsNullOrEmpty(recipients), Nothing, recipients)
        Return Task.Run(Function() Hub.SendHubMessage(senderSid, message, type, Dest)).GetAwaiter().GetResult()
    End Function
End Class
End Namespace
