Imports System.IO
Imports System.Net.Sockets

'Starts the SQL Server stand-in on a free port with a fresh database built from db/, and gives the
'settings (ParamGriglie) of a params file pointing at it, as the program reads them.
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "backend-sql-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        Dim root As String = StartFixture.RepoRoot()
        Dim port As Integer = StartFixture.FreePort()
        Directory.CreateDirectory(Path.Combine(Folder, "Params", "Demo", "Local"))
        server = Process.Start(New ProcessStartInfo("python3", String.Join(" ", Path.Combine(root, "stubs", "SqlServer", "sqlserver.py"), "--port", port, "--db", Path.Combine(Folder, "crm.db"), "--init", Path.Combine(root, "db"))) With {.UseShellExecute = False})
        ConnectionString = "Data Source=127.0.0.1," & port & ";Initial Catalog=CRM;User ID=crm;Password=crm;"
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Dim mySettings As Type = GetType(General.ParamGriglie).Assembly.GetType("General.My.MySettings")
        Dim key As String = CallByName(mySettings.GetProperty("Default").GetValue(Nothing), "General_KeyCrypt", CallType.Get)
        Dim json As String = New Web.Script.Serialization.JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {
            {"DataConn", ConnectionString}, {"DataConnOBJ", ConnectionString}, {"GUIAppURL", "http://127.0.0.1/"}, {"GUILogPath", Folder}, {"Cliente", "Demo"}, {"Server", "Local"}})
        File.WriteAllText(Path.Combine(Folder, "Params", "Demo", "Local", "Config.txt"), New General.CryptHelper().EncryptText(json, key))
    End Sub

    Public Function Settings() As General.ParamGriglie
        Return New General.ParamGriglie("Demo", "Local", New Uri(Folder).AbsoluteUri)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
    End Sub

End Class
