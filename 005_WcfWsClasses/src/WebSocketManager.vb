' Each call opens its own SignalR connection to the "ActivityHub" hub at the GUI application URL
' taken from the settings given to the constructor. It invokes one hub method, then stops and
' disposes the connection in a Finally block, so no connection outlives a call. SendHubMessage can
' be awaited and returns the hub's reply, letting errors reach the caller. AddHubActivity cannot
' be awaited, so it catches its own errors and logs them.
Imports System.Collections.Generic
Imports System.Web
Imports Newtonsoft.Json

Public Class WebSocketManager

    Dim GridSettings As General.ParamGriglie

    Sub New(ByVal grd As General.ParamGriglie)


        GridSettings = grd

    End Sub

    ''' <summary>
    ''' The type argument defaults to 0, and a missing UserSIDDest becomes the sender, which
    ''' addresses the message to the sender. The hub gets five arguments in the order sender, text,
    ''' recipient, type, Nothing. Failures in Start or Invoke propagate after the connection is
    ''' closed.
    ''' </summary>
    Public Async Function SendHubMessage(UserSID As String, msg As String, Optional type As Integer = Nothing, Optional UserSIDDest As String = Nothing) As Task(Of List(Of String))

        If UserSIDDest Is Nothing Then
            UserSIDDest = UserSID

        End If


        Dim hubConnection As New Microsoft.AspNet.SignalR.Client.HubConnection(GridSettings.GUIAppURL)
        Dim myHubProxy As Microsoft.AspNet.SignalR.Client.IHubProxy = hubConnection.CreateHubProxy("ActivityHub")


        Dim ret As List(Of String)
        Try
            Await hubConnection.Start()
            ret = Await myHubProxy.Invoke(Of List(Of String))("sendMessage", {UserSID, msg, UserSIDDest, type, Nothing})
        Finally
            hubConnection.Stop()
            hubConnection.Dispose()
        End Try

        Return ret


    End Function


    ''' <summary>
    ''' Callers cannot await this Async Sub and carry on before the hub call ends, so errors are
    ''' caught and logged here instead of being thrown.
    ''' </summary>
    Public Async Sub AddHubActivity(params As String, type As String, UserSid As String)


        Dim hubConnection As New Microsoft.AspNet.SignalR.Client.HubConnection(GridSettings.GUIAppURL)
        Dim myHubProxy As Microsoft.AspNet.SignalR.Client.Hubs.HubProxy = hubConnection.CreateHubProxy("ActivityHub")
        Try
            Await hubConnection.Start()
            Await myHubProxy.Invoke("addActivity", params, type, UserSid, GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
        Catch ex As Exception
            Call New General.General(GridSettings).ScriviLog(General.General.MessageType.Errore, "AddHubActivity", ex.Message, "WebSocketManager.vb", "")
        Finally
            hubConnection.Stop()
            hubConnection.Dispose()
        End Try

    End Sub

End Class
