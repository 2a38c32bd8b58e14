Imports System.Text
Imports System.Web.Script.Serialization

'Report, geo and promotion jobs (J33, J34, J42, J43, J47) through the program's start, on the rows of
'db/080_reports.sql (ids 4000-4999).
<Collection("start")>
Public Class ReportJobTests

    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'POSTs the JSON body and answers the operation's result (Nothing for null).
    Private Function Result(service As String, operation As String, body As String, Optional resultName As String = Nothing) As Object
        Dim r As Tuple(Of Integer, String) = app.Post(service, operation, body)
        Assert.True(r.Item1 = 200, r.Item2)
        Return CType(js.DeserializeObject(r.Item2), Dictionary(Of String, Object))(If(resultName, operation) & "Result")
    End Function

    Private Shared Function Latin1(bytes As IEnumerable(Of Byte)) As String
        Return Encoding.GetEncoding(28591).GetString(bytes.ToArray())
    End Function

    Private Shared Function Document(sid As String, idReport As Integer, fileType As Integer, responseType As Integer) As String
        Return "{""UserSid"":""" & sid & """,""Ambito"":"""",""IdReport"":" & idReport & ",""IdDocumento"":""ORD-4001"",""fileType"":" & fileType & ",""responseType"":" & responseType & "}"
    End Function

    <Fact>
    Public Sub J33_DocumentReportIsAPdfOfTheDocumentsRows()
        For Each service In {"WcfDataManager", "WcfDatiInLingua"}
            Dim report = CType(Result(service, "GetDocument", Document(Sid, 4001, 0, 0), "GetReport"), Dictionary(Of String, Object))
            Assert.Equal({"application/pdf", "pdf"}, {report("mimeType"), report("extension")})
            Dim pdf As String = Latin1(CType(report("file"), Object()).Select(Function(b) CByte(b)))
            Assert.StartsWith("%PDF-", pdf)
            Assert.Contains("(Ordine) Tj", pdf)
            Assert.Contains("(ORD-4001 | Vite M6 | 100 | 0.05) Tj", pdf)
            Assert.Contains("(ORD-4001 | Dado M6 | 100 | 0.03) Tj", pdf)
            Assert.DoesNotContain("Rondella", pdf)
        Next
    End Sub

    <Fact>
    Public Sub J33_NoDocumentAsCsvByMailWithoutOptionsOrForAnUnknownSid()
        For Each service In {"WcfDataManager", "WcfDatiInLingua"}
            Assert.Null(Result(service, "GetDocument", Document(Sid, 4001, 1, 0), "GetReport"))
            Assert.Null(Result(service, "GetDocument", Document(Sid, 4001, 0, 1), "GetReport"))
            Assert.Null(Result(service, "GetDocument", Document("sconosciuto", 4001, 0, 0), "GetReport"))
        Next
    End Sub

End Class
