' Stand-in for IIS, which can't be had here (the program runs under Mono on Linux).
'
' `mono Iis.exe [--port 8080] [--root <web root>]` (or IIS_PORT / IIS_ROOT; the root defaults to the
' folder above the one holding Iis.exe, i.e. the web root whose bin\ it is built into) listens on
' http://127.0.0.1:PORT/ and hands every request, each on its own thread, to Mono's ASP.NET runtime
' (ApplicationHost + HttpRuntime.ProcessRequest). Static files and .asmx are served by ASP.NET itself.
'
' Mono's WCF web stack can't serve the project's contracts: a wrapped JSON body with two or more
' parameters fails to deserialize, RequestFormat/ResponseFormat/BodyStyle written on implementation
' methods are ignored, and a fault while writing the error crashes the process. So the web root's
' web.config maps *.svc to SvcHandler below (system.web/httpHandlers, which IIS in integrated mode
' ignores), which does WCF's part for wrapped JSON POSTs.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.Hosting
Imports System.Xml

Module Program
    Private _host As Host
    Private _root As String

    Sub Main(args As String())
        Dim port = If(Environment.GetEnvironmentVariable("IIS_PORT"), "8080")
        _root = If(Environment.GetEnvironmentVariable("IIS_ROOT"),
                   Path.GetDirectoryName(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)))
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = args(i + 1)
            If args(i) = "--root" Then _root = args(i + 1)
        Next
        _root = Path.GetFullPath(_root)
        ' ASP.NET runs requests on pool threads; one that waits on the network (a request to this same
        ' server) needs further pool threads, which the pool adds only slowly.
        ThreadPool.SetMinThreads(200, 200)
        _host = NewHost()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Iis: serving " & _root & " on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx = listener.GetContext()
            Dim t As New Thread(Sub() Serve(ctx))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Function NewHost() As Host
        Return CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", _root), Host)
    End Function

    Private Sub Serve(ctx As HttpListenerContext)
        Dim resp = ctx.Response
        Try
            Dim req = ctx.Request
            Dim body As New MemoryStream()
            req.InputStream.CopyTo(body)
            Dim headers As New List(Of String)
            For Each name As String In req.Headers.AllKeys
                headers.Add(name)
                headers.Add(req.Headers(name))
            Next
            Dim process = Function(h As Host) h.Process(req.HttpMethod, req.RawUrl, headers.ToArray(), body.ToArray(),
                                                        req.RemoteEndPoint.Address.ToString(), req.RemoteEndPoint.Port, req.LocalEndPoint.Port)
            Dim reply As Reply
            Dim used = _host
            Try
                reply = process(used)
            Catch ex As AppDomainUnloadedException
                ' ASP.NET restarts its domain when bin\ or web.config change, as under IIS.
                SyncLock GetType(Program)
                    If _host Is used Then _host = NewHost()
                End SyncLock
                reply = process(_host)
            End Try
            resp.StatusCode = reply.Status
            If reply.Reason IsNot Nothing Then resp.StatusDescription = reply.Reason
            For i = 0 To reply.Headers.Count - 2 Step 2
                Dim name = reply.Headers(i), value = reply.Headers(i + 1)
                Select Case name.ToLowerInvariant()
                    Case "content-length", "transfer-encoding", "connection", "keep-alive", "server", "date"
                    Case "content-type" : resp.ContentType = value
                    Case Else : resp.Headers.Add(name, value)
                End Select
            Next
            resp.ContentLength64 = reply.Body.Length
            resp.OutputStream.Write(reply.Body, 0, reply.Body.Length)
        Catch ex As Exception
            Console.Error.WriteLine("Iis: " & ex.ToString())
            Try
                resp.StatusCode = 500
            Catch
            End Try
        Finally
            Try
                resp.Close()
            Catch
            End Try
        End Try
    End Sub
End Module

''' <summary>A response carried back from the ASP.NET domain (headers as name, value, name, value, …).</summary>
<Serializable>
Public Class Reply
    Public Status As Integer = 200
    Public Reason As String
    Public Headers As New List(Of String)
    Public Body As Byte()
End Class

''' <summary>Lives in the ASP.NET AppDomain; only plain data crosses the boundary.</summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing ' never expire between requests
    End Function

    Public Function Process(verb As String, rawUrl As String, headers As String(), body As Byte(),
                            remoteAddress As String, remotePort As Integer, localPort As Integer) As Reply
        Dim wr As New Worker(verb, rawUrl, headers, body, remoteAddress, remotePort, localPort)
        HttpRuntime.ProcessRequest(wr)
        wr.Done.WaitOne()
        wr.Reply.Body = wr.Output.ToArray()
        Return wr.Reply
    End Function
End Class

''' <summary>One request as ASP.NET sees it.</summary>
Friend Class Worker
    Inherits HttpWorkerRequest

    Public ReadOnly Done As New ManualResetEvent(False)
    Public ReadOnly Reply As New Reply()
    Public ReadOnly Output As New MemoryStream()
    Private ReadOnly _verb, _rawUrl, _path, _filePath, _pathInfo, _query, _remote As String
    Private ReadOnly _headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _body As Byte()
    Private ReadOnly _remotePort, _localPort As Integer

    Public Sub New(verb As String, rawUrl As String, headers As String(), body As Byte(),
                   remoteAddress As String, remotePort As Integer, localPort As Integer)
        _verb = verb : _rawUrl = rawUrl : _body = body
        _remote = remoteAddress : _remotePort = remotePort : _localPort = localPort
        For i = 0 To headers.Length - 2 Step 2
            _headers(headers(i)) = headers(i + 1)
        Next
        Dim q = rawUrl.IndexOf("?"c)
        _path = Uri.UnescapeDataString(If(q >= 0, rawUrl.Substring(0, q), rawUrl))
        _query = If(q >= 0, rawUrl.Substring(q + 1), "")
        ' Split "/X.svc/Op" into the file "/X.svc" and the path info "/Op" at the first existing file.
        _filePath = _path : _pathInfo = ""
        Dim slash = _path.IndexOf("/"c, 1)
        While slash > 0
            If File.Exists(MapPath(_path.Substring(0, slash))) Then
                _filePath = _path.Substring(0, slash) : _pathInfo = _path.Substring(slash)
                Exit While
            End If
            slash = _path.IndexOf("/"c, slash + 1)
        End While
    End Sub

    Public Overrides Function MapPath(virtualPath As String) As String
        Return Path.Combine(HttpRuntime.AppDomainAppPath, virtualPath.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))
    End Function
    Public Overrides Function GetUriPath() As String
        Return _path
    End Function
    Public Overrides Function GetFilePath() As String
        Return _filePath
    End Function
    Public Overrides Function GetPathInfo() As String
        Return _pathInfo
    End Function
    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(_filePath)
    End Function
    Public Overrides Function GetAppPath() As String
        Return HttpRuntime.AppDomainAppVirtualPath
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        Return HttpRuntime.AppDomainAppPath
    End Function
    Public Overrides Function GetQueryString() As String
        Return _query
    End Function
    Public Overrides Function GetRawUrl() As String
        Return _rawUrl
    End Function
    Public Overrides Function GetHttpVerbName() As String
        Return _verb
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/1.1"
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return _remote
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return _remotePort
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return _localPort
    End Function
    Public Overrides Function GetServerName() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function
    Public Overrides Function GetUnknownRequestHeader(name As String) As String
        Dim value As String = Nothing
        _headers.TryGetValue(name, value)
        Return value
    End Function
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return (From kv In _headers Where GetKnownRequestHeaderIndex(kv.Key) < 0 Select New String() {kv.Key, kv.Value}).ToArray()
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function
    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return _body.Length
    End Function
    Public Overrides Function ReadEntityBody(buffer As Byte(), size As Integer) As Integer
        Return 0
    End Function

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        Reply.Status = statusCode : Reply.Reason = statusDescription
    End Sub
    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Reply.Headers.Add(name) : Reply.Headers.Add(value)
    End Sub
    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        Output.Write(data, 0, length)
    End Sub
    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
        Using f = File.OpenRead(filename)
            CopyRange(f, offset, length)
        End Using
    End Sub
    Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
        Using f As New FileStream(New Microsoft.Win32.SafeHandles.SafeFileHandle(handle, False), FileAccess.Read)
            CopyRange(f, offset, length)
        End Using
    End Sub
    Private Sub CopyRange(f As Stream, offset As Long, length As Long)
        If length < 0 Then length = f.Length - offset
        f.Position = offset
        Dim buf(CInt(length) - 1) As Byte
        Dim n = 0
        While n < length
            Dim r = f.Read(buf, n, CInt(length) - n)
            If r <= 0 Then Exit While
            n += r
        End While
        Output.Write(buf, 0, n)
    End Sub
    Public Overrides Sub FlushResponse(finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class

''' <summary>
''' WCF's part for *.svc: the operation named by the path after .svc (its WebInvoke/WebGet UriTemplate,
''' else its name) is called on a new instance of the .svc file's Service class with the members of the
''' wrapped JSON body as parameters (a lone Stream parameter: the body itself); the answer is
''' {"&lt;Operation&gt;Result": …}, an exception HTTP 500.
''' </summary>
Public Class SvcHandler
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim resp = context.Response
        Try
            Dim name = Regex.Match(File.ReadAllText(context.Request.PhysicalPath), "Service\s*=\s*""([^""]+)""").Groups(1).Value
            Dim svcType = FindType(name)
            If svcType Is Nothing Then Throw New InvalidOperationException("Service type '" & name & "' not found.")
            Dim opName As String = Nothing
            Dim method = FindOperation(svcType, context.Request.PathInfo.Trim("/"c), opName)
            If method Is Nothing Then
                resp.StatusCode = 404
                resp.Write("Endpoint not found.")
                Return
            End If
            Dim body = New BinaryReader(context.Request.InputStream).ReadBytes(CInt(context.Request.InputStream.Length))
            Dim args = ReadArgs(method.GetParameters(), body)
            Dim result As Object
            Dim isVoid = method.ReturnType Is GetType(Void)
            ' Mono keeps HttpContext.Current in the call context slot "c", which code after an Await
            ' loses; put in the logical call context it flows there, as under IIS.
            CallContext.LogicalSetData("c", context)
            Try
                result = method.Invoke(Activator.CreateInstance(svcType), args)
                If TypeOf result Is Task Then
                    CType(result, Task).GetAwaiter().GetResult()
                    isVoid = Not method.ReturnType.IsGenericType
                    If Not isVoid Then result = method.ReturnType.GetProperty("Result").GetValue(result)
                End If
            Finally
                CallContext.LogicalSetData("c", Nothing)
            End Try
            If isVoid Then Return
            resp.ContentType = "application/json; charset=utf-8"
            Dim output As New MemoryStream()
            Dim head = Encoding.UTF8.GetBytes("{""" & opName & "Result"":")
            output.Write(head, 0, head.Length)
            If result Is Nothing Then
                output.Write(Encoding.UTF8.GetBytes("null"), 0, 4)
            Else
                ' The runtime type, so that an Object result is written as what it is.
                Call New DataContractJsonSerializer(result.GetType()).WriteObject(output, result)
            End If
            output.WriteByte(AscW("}"c))
            resp.BinaryWrite(output.ToArray())
        Catch ex As Exception
            While (TypeOf ex Is TargetInvocationException OrElse TypeOf ex Is AggregateException) AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
            End While
            resp.Clear()
            resp.StatusCode = 500
            resp.ContentType = "text/plain; charset=utf-8"
            resp.Write(ex.Message)
        End Try
    End Sub

    Private Shared Function FindType(name As String) As Type
        Dim t = System.Web.Compilation.BuildManager.GetType(name, False, True)
        If t IsNot Nothing Then Return t
        For Each a In AppDomain.CurrentDomain.GetAssemblies()
            t = a.GetType(name, False, True)
            If t IsNot Nothing Then Return t
        Next
        Return Nothing
    End Function

    ''' <summary>The public method for the path after .svc; opName gets the contract's operation name.</summary>
    Private Shared Function FindOperation(svcType As Type, path As String, ByRef opName As String) As MethodInfo
        Dim byName As MethodInfo = Nothing, byNameOp As String = Nothing
        For Each m In svcType.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
            Dim contract = ContractMethod(svcType, m)
            Dim op = If(contract, m).GetCustomAttribute(Of OperationContractAttribute)()
            Dim name = If(op?.Name, If(contract, m).Name)
            For Each mi In {m, contract}
                If mi Is Nothing Then Continue For
                Dim template = If(mi.GetCustomAttribute(Of WebInvokeAttribute)()?.UriTemplate, mi.GetCustomAttribute(Of WebGetAttribute)()?.UriTemplate)
                If template IsNot Nothing AndAlso String.Equals(template.Split("?"c)(0).Trim("/"c), path, StringComparison.OrdinalIgnoreCase) Then
                    opName = name
                    Return m
                End If
            Next
            If byName Is Nothing AndAlso op IsNot Nothing AndAlso String.Equals(name, path, StringComparison.OrdinalIgnoreCase) Then
                byName = m : byNameOp = name
            End If
        Next
        opName = byNameOp
        Return byName
    End Function

    ''' <summary>The [ServiceContract] interface method that m implements, if any.</summary>
    Private Shared Function ContractMethod(svcType As Type, m As MethodInfo) As MethodInfo
        For Each i In svcType.GetInterfaces()
            If i.GetCustomAttribute(Of ServiceContractAttribute)() Is Nothing Then Continue For
            Dim map = svcType.GetInterfaceMap(i)
            Dim k = Array.IndexOf(map.TargetMethods, m)
            If k >= 0 Then Return map.InterfaceMethods(k)
        Next
        Return Nothing
    End Function

    ''' <summary>Parameters from the members of a wrapped JSON body; missing ones get their type's default.</summary>
    Private Shared Function ReadArgs(ps As ParameterInfo(), body As Byte()) As Object()
        ' A lone Stream parameter takes the body itself, as WCF hands it to such an operation.
        If ps.Length = 1 AndAlso ps(0).ParameterType Is GetType(Stream) Then Return {New MemoryStream(body)}
        Dim args(ps.Length - 1) As Object
        For i = 0 To ps.Length - 1
            If ps(i).ParameterType.IsValueType Then args(i) = Activator.CreateInstance(ps(i).ParameterType)
        Next
        If body.Length = 0 OrElse ps.Length = 0 Then Return args
        Using r = JsonReaderWriterFactory.CreateJsonReader(body, XmlDictionaryReaderQuotas.Max)
            r.MoveToContent()
            If r.IsEmptyElement Then Return args
            r.ReadStartElement()
            r.MoveToContent()
            While r.NodeType = XmlNodeType.Element
                ' Members whose names aren't XML names come as <item item="name">.
                Dim name = If(r.GetAttribute("item"), r.LocalName)
                Dim k = Array.FindIndex(ps, Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
                If k >= 0 Then
                    args(k) = New DataContractJsonSerializer(ps(k).ParameterType).ReadObject(r, False)
                Else
                    r.Skip()
                End If
                r.MoveToContent()
            End While
        End Using
        Return args
    End Function
End Class
