' Stand-in for the CRM's web front end at GUIAppURL, another program that isn't in this repository.
'
' `mono Gui.exe [--addr 127.0.0.2] [--root <web root>]` (or GUI_ADDR / GUI_ROOT) listens on http://ADDR/
' (port 80, so that GUIAppURL carries no port: the back end makes cookie domains of it) and does the
' front end's part that the back end calls, and no more:
' - the SignalR hub ActivityHub (/signalr): addActivity takes a workflow run that WfPromoManager.StartWF
'   queued and runs it with the project's own TorreZo.ActionsData.RequestData, step by step (DoNextStep)
'   until the closing step, an error or the time limit; sendMessage hands a message to the connections
'   of a user (or back to the sender) and answers the connection ids it reached;
' - Login.aspx, which takes the caller's session cookie as logged in, and GeneraSchedaPortale.aspx, which
'   answers that session with the form TP of the record Row (key column KY) of table TB, as plain HTML
'   built from the record's row in the database;
' - /Params/…, the settings files of the web root, which the project's code reads from GUIAppURL when it
'   runs outside a request (ParamGriglie).
' The project's code reads its settings (General_KeyCrypt, …) from the program's configuration file, so
' stubs/start writes the web root's web.config as Gui.exe.config.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports Microsoft.AspNet.SignalR
Imports Microsoft.Owin
Imports Microsoft.Owin.Hosting
Imports Owin
Imports TorreZo
Imports TorreZo.ActionsData

Module Program
    Friend Root As String
    Friend Url As String

    Sub Main(args As String())
        Dim addr = If(Environment.GetEnvironmentVariable("GUI_ADDR"), "127.0.0.2")
        Root = If(Environment.GetEnvironmentVariable("GUI_ROOT"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "001_TalvaVan", "src"))
        For i = 0 To args.Length - 2
            If args(i) = "--addr" Then addr = args(i + 1)
            If args(i) = "--root" Then Root = args(i + 1)
        Next
        Root = Path.GetFullPath(Root)
        ' A step waits for requests to this same server (settings, hub messages) on pool threads.
        Threading.ThreadPool.SetMinThreads(100, 100)
        Url = "http://" & addr & "/"
        Using WebApp.Start(Url, Sub(app As IAppBuilder)
                                    app.MapSignalR()
                                    app.Run(AddressOf Pages.Serve)
                                End Sub)
            Console.WriteLine("Gui: serving " & Url)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module

Public Class ActivityHub
    Inherits Hub

    ' The step that GeneralQueueFunctions.Close hands on: the run is over.
    Private Const Closed As Integer = 1000
    ' The connections of each user (UserSID): a client connects with ?UserSID=…, a sender is its user.
    Private Shared ReadOnly Users As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, Boolean))

    Private Sub Join(userSid As String)
        Users.GetOrAdd(userSid, Function(k) New ConcurrentDictionary(Of String, Boolean))(Context.ConnectionId) = True
    End Sub

    Public Overrides Function OnConnected() As Task
        If Not String.IsNullOrEmpty(Context.QueryString("UserSID")) Then Join(Context.QueryString("UserSID"))
        Return MyBase.OnConnected()
    End Function

    Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
        For Each user In Users.Values
            user.TryRemove(Context.ConnectionId, Nothing)
        Next
        Return MyBase.OnDisconnected(stopCalled)
    End Function

    Public Sub addActivity(params As String, type As String, UserSid As String, Cliente As String, Server As String, Url As String)
        Dim request As New RequestData(New Parameters(params, Cliente, Server, Url), type, UserSid, Cliente, Server, Url)
        Task.Run(Sub()
                     Try
                         Run(request)
                     Catch ex As Exception
                         Console.Error.WriteLine("Gui: run " & type & " of " & UserSid & ": " & ex.ToString())
                     End Try
                 End Sub)
    End Sub

    ' Runs the request's steps from CurrentStep 0, each as Validated → OnRunning, until the closing step
    ' (EndSuccessfully), a step that fails (-1: EndOnError) or one that outlasts the time limit (OnTimeout);
    ' the end is written to the promotions' log with the run's parameters.
    Private Shared Sub Run(request As RequestData)
        request.ChangeRequestStatus(ControlsData.ExecutionStatusType.Validated)
        Do While request.IsExecutable
            request.ChangeRequestStatus(ControlsData.ExecutionStatusType.OnRunning)
            Dim nextStep = request.DoNextStep()
            If nextStep = -1 Then
                request.ChangeRequestStatus(ControlsData.ExecutionStatusType.EndOnError)
            ElseIf request.IsInTimeout Then
                request.ChangeRequestStatus(ControlsData.ExecutionStatusType.OnTimeout)
            ElseIf nextStep = Closed Then
                request.ChangeRequestStatus(ControlsData.ExecutionStatusType.EndSuccessfully)
            Else
                request.ChangeRequestStatus(ControlsData.ExecutionStatusType.Validated)
            End If
        Loop
        Dim ended = New With {.NextStep1 = request.CurrentStep.ToString, .Status = request.Info.ExecutionStatus.ToString, .Parameters = request.Parameters.ActionParam}
        PromoQueueFunctions.WriteLog(Newtonsoft.Json.JsonConvert.SerializeObject(ended), request)
        Console.WriteLine("Gui: run " & request.Type & " of " & request.UserSid & " ended " & ended.Status & ", steps: " & request.Log.Replace(vbCrLf, " "))
    End Sub

    Public Function sendMessage(UserSID As String, msg As String, UserSIDDest As String, type As Integer, extra As Object) As List(Of String)
        Join(UserSID)
        Dim reached As New List(Of String)
        For Each dest In If(UserSIDDest, UserSID).Split(";"c)
            Dim connections As ConcurrentDictionary(Of String, Boolean) = Nothing
            If Users.TryGetValue(dest, connections) Then reached.AddRange(connections.Keys)
        Next
        reached = reached.Distinct().ToList()
        Clients.Clients(reached).receiveMessage(UserSID, msg, type)
        Return reached
    End Function
End Class

Module Pages
    ' Sessions (ASP.NET_SessionId) that came through Login.aspx.
    Private ReadOnly Sessions As New ConcurrentDictionary(Of String, Boolean)

    Function Serve(ctx As IOwinContext) As Task
        ' ParamGriglie asks for <url>/Params/… with the url's own slash: "//Params/…".
        Dim path = "/" & ctx.Request.Path.Value.TrimStart("/"c)
        Dim session = ctx.Request.Cookies("ASP.NET_SessionId")
        If path.Equals("/Login.aspx", StringComparison.OrdinalIgnoreCase) AndAlso session IsNot Nothing Then
            Sessions(session) = True
            Return Html(ctx, "<html><body>Login</body></html>")
        ElseIf path.Equals("/GeneraSchedaPortale.aspx", StringComparison.OrdinalIgnoreCase) Then
            If session Is Nothing OrElse Not Sessions.ContainsKey(session) Then
                ctx.Response.StatusCode = 302
                ctx.Response.Headers("Location") = "Login.aspx"
                Return Task.FromResult(0)
            End If
            Dim q = ctx.Request.Query
            Dim form = Scheda(q("TB"), q("KY"), q("Row"), q("TP"))
            If form Is Nothing Then ctx.Response.StatusCode = 404
            Return Html(ctx, If(form, ""))
        ElseIf path.StartsWith("/Params/", StringComparison.OrdinalIgnoreCase) AndAlso Not path.Contains("..") Then
            Dim file = IO.Path.Combine(Root, path.TrimStart("/"c))
            If IO.File.Exists(file) Then
                ctx.Response.ContentType = "text/plain"
                Return ctx.Response.WriteAsync(IO.File.ReadAllBytes(file))
            End If
        End If
        ctx.Response.StatusCode = 404
        Return Task.FromResult(0)
    End Function

    Private Function Html(ctx As IOwinContext, text As String) As Task
        ctx.Response.ContentType = "text/html; charset=utf-8"
        Return ctx.Response.WriteAsync(text)
    End Function

    ' The form of one record: a labelled input a column, the record's values in them; Nothing for no record.
    Private Function Scheda(table As String, keyColumn As String, row As String, form As String) As String
        Dim settings = File.ReadAllText(IO.Path.Combine(Root, "Params", "settings.txt")).Trim().Split("/"c)
        Dim grid As New General.ParamGriglie(settings(0), settings(1), Url)
        Using cn As New SqlConnection(grid.DataConn), cmd As New SqlCommand("SELECT * FROM [" & table.Replace("]", "]]") & "] WHERE [" & keyColumn.Replace("]", "]]") & "] = @row", cn)
            cmd.Parameters.AddWithValue("@row", row)
            Dim dt As New DataTable()
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            If dt.Rows.Count = 0 Then Return Nothing
            Dim page As New Text.StringBuilder()
            page.Append("<html><head><title>").Append(HttpUtility.HtmlEncode(form)).Append("</title></head><body>")
            page.Append("<form id=""").Append(HttpUtility.HtmlAttributeEncode(form)).Append(""" method=""post"">")
            For Each col As DataColumn In dt.Columns
                Dim value = dt.Rows(0)(col)
                Dim text = If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture))
                page.Append("<div><label for=""").Append(HttpUtility.HtmlAttributeEncode(col.ColumnName)).Append(""">").Append(HttpUtility.HtmlEncode(col.ColumnName)).Append("</label>")
                page.Append("<input id=""").Append(HttpUtility.HtmlAttributeEncode(col.ColumnName)).Append(""" name=""").Append(HttpUtility.HtmlAttributeEncode(col.ColumnName))
                page.Append(""" value=""").Append(HttpUtility.HtmlAttributeEncode(text)).Append(""" /></div>")
            Next
            page.Append("</form></body></html>")
            Return page.ToString()
        End Using
    End Function
End Module
