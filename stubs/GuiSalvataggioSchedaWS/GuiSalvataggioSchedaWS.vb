' Stand-in for GuiSalvataggioSchedaWS, another program's SOAP service that can't be had here.
'
' Only the member the back end calls: GetProgDoc(Ambito, TipoDoc, url) gives the next document number of
' a scope and document type, as "ProgDoc=<n>" (the caller keeps what follows "="). The numbers are kept
' in its own store, the file GuiSalvataggioSchedaWS.txt in DATA_DIR (one "scope<TAB>type<TAB>last" a line).
Imports System.IO
Imports System.Web.Services

<WebService(Namespace:="http://ws.dranobex.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class GuiSalvataggioSchedaWS
    Inherits WebService

    Private Shared ReadOnly Gate As New Object

    <WebMethod>
    Public Function GetProgDoc(Ambito As String, TipoDoc As String, url As String) As String
        Dim store As String = Path.Combine(If(Environment.GetEnvironmentVariable("DATA_DIR"), Path.GetTempPath()), "GuiSalvataggioSchedaWS.txt")
        SyncLock Gate
            Dim lines As New List(Of String)(If(File.Exists(store), File.ReadAllLines(store), New String() {}))
            Dim key As String = Ambito & vbTab & TipoDoc & vbTab
            Dim i As Integer = lines.FindIndex(Function(l) l.StartsWith(key))
            Dim n As Integer = If(i < 0, 1, CInt(lines(i).Substring(key.Length)) + 1)
            If i < 0 Then lines.Add(key & n) Else lines(i) = key & n
            File.WriteAllLines(store, lines)
            Return "ProgDoc=" & n
        End SyncLock
    End Function

End Class
