Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

'Runs the program as its users do: stubs/start on free ports with a fresh database, then POSTs JSON.
Public Class StartFixture
    Implements IDisposable

    ''' <summary>
    ''' Set only after the start script has printed its "serving " line, so a constructed fixture
    ''' always points at a server already listening on httpPort.
    ''' </summary>
    Public ReadOnly Url As String
    ''' <summary>
    ''' A GUID in "N" format gives each fixture its own data directory; it is passed to the script
    ''' as DATA_DIR, and LastMail reads its smtp subfolder.
    ''' </summary>
    Public ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "backend-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly start As Process

    Public Sub New()
        Dim root As String = RepoRoot()
        Dim httpPort As Integer = FreePort()
        ' Standard output is redirected so the constructor can read the script's output and wait
        ' for the readiness line.
        Dim psi As New ProcessStartInfo("bash", Path.Combine(root, "stubs", "start")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("HTTP_PORT") = httpPort.ToString
        psi.EnvironmentVariables("SQL_PORT") = FreePort().ToString
        psi.EnvironmentVariables("SMTP_PORT") = FreePort().ToString
        psi.EnvironmentVariables("PROXY_PORT") = FreePort().ToString
        psi.EnvironmentVariables("MONGO_PORT") = FreePort().ToString
        psi.EnvironmentVariables("GUI_ADDR") = FreeAddress()
        psi.EnvironmentVariables("DATA_DIR") = DataDir
        start = Process.Start(psi)
        Dim line As String
        ' Reads until a line starts with "serving ". ReadLine answers Nothing once the output
        ' ends, which also stops the loop.
        Do
            line = start.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line.StartsWith("serving ")
        ' If the output ends before the readiness line, the constructor throws rather than leaving
        ' Url unset.
        If line Is Nothing Then Throw New InvalidOperationException("stubs/start ended before serving")
        Url = "http://127.0.0.1:" & httpPort & "/"
    End Sub

    'POSTs a wrapped JSON body to <service>.svc/<operation>; answers the status code and the body.
    Public Function Post(service As String, operation As String, json As String) As Tuple(Of Integer, String)
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            Try
                ' UploadString answers only the body, so success is reported as 200. Error
                ' statuses arrive as a WebException instead.
                Return Tuple.Create(200, client.UploadString(Url & service & ".svc/" & operation, json))
            Catch ex As WebException When ex.Response IsNot Nothing
                Using r As New StreamReader(ex.Response.GetResponseStream())
                    Return Tuple.Create(CInt(CType(ex.Response, HttpWebResponse).StatusCode), r.ReadToEnd())
                End Using
            End Try
        End Using
    End Function

    'POSTs the body and answers the operation's result (<operation>Result of the reply), after asserting HTTP 200.
    Public Function Result(service As String, operation As String, json As String, Optional resultName As String = Nothing) As Object
        Dim r As Tuple(Of Integer, String) = Post(service, operation, json)
        Assert.True(r.Item1 = 200, r.Item2)
        ' MaxJsonLength is raised so large replies still deserialize. For example, operation
        ' "GetUser" with no resultName reads the key "GetUserResult". A reply without that key
        ' throws.
        Return CType(New Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(r.Item2), Dictionary(Of String, Object))(If(resultName, operation) & "Result")
    End Function

    'The last mail the SMTP stand-in kept (DATA_DIR/smtp/*.eml) for the address (X-RcptTo), its base64 parts decoded.
    Public Function LastMail(address As String) As String
        ' "Last" means last in file-name order. The \b around the escaped address requires word
        ' boundaries on both sides.
        Dim kept As String = Directory.GetFiles(Path.Combine(DataDir, "smtp"), "*.eml").OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).
            LastOrDefault(Function(m) Regex.IsMatch(m, "^X-RcptTo:.*\b" & Regex.Escape(address) & "\b", RegexOptions.Multiline))
        If kept Is Nothing Then Return Nothing
        ' Each match keeps the header text up to the encoded block and replaces the base64 lines
        ' with their UTF-8 text. Convert.FromBase64String skips the embedded line breaks.
        Return Regex.Replace(kept, "(?im)^content-transfer-encoding: base64\r\n(?:.+\r\n)*\r\n([A-Za-z0-9+/=\r\n]+)",
                             Function(m) m.Value.Substring(0, m.Groups(1).Index - m.Index) & Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value)))
    End Function

    Public Shared Function RepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test binaries' directory. If no Backend.sln is found, GetDirectoryName
        ' reaches Nothing at the filesystem root and Path.Combine throws.
        Do Until File.Exists(Path.Combine(dir, "Backend.sln"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return dir
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 makes the system pick a free port. The listener is then stopped so the script can
        ' bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    'A loopback address of its own whose port 80 is free, for the front end's stand-in (its URL carries no port).
    Public Shared Function FreeAddress() As String
        Dim rnd As New Random()
        Do
            Dim addr As New IPAddress({127, CByte(rnd.Next(1, 255)), CByte(rnd.Next(0, 256)), CByte(rnd.Next(2, 255))})
            Try
                Dim l As New TcpListener(addr, 80)
                l.Start()
                l.Stop()
                Return addr.ToString()
            Catch ex As SocketException
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM through kill and waits for kill itself. It then gives the script up to 20
        ' seconds to exit.
        Process.Start("kill", "-TERM " & start.Id).WaitForExit()
        start.WaitForExit(20000)
    End Sub

End Class
