Imports System.Web.Script.Serialization

'Scheduler jobs J44-J46 through the program's start, on the demo rows of db/020_scheduler.sql: tech area 1,
'the tree 100 > … > 100.10.10.10 with tasks .10 (January 2024: forecasts and two allocations) and .20 (July).
<Collection("start")>
Public Class SchedulerJobTests

    Private Const AdminSid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private Const TaskA As String = "100.10.10.10.10"
    Private Const TaskB As String = "100.10.10.10.20"
    Private ReadOnly app As StartFixture
    Private ReadOnly json As New JavaScriptSerializer

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'The "<operation>Result" of a WcfSchedulerManager operation, after checking the call answered 200
    '(dates with an offset, "\/Date(ms+0000)\/", lose the offset: JavaScriptSerializer reads only UTC ones).
    Private Function Sch(operation As String, body As String) As Object
        Dim r As Tuple(Of Integer, String) = app.Post("WcfSchedulerManager", operation, body)
        Assert.True(r.Item1 = 200, r.Item2)
        Return json.DeserializeObject(Text.RegularExpressions.Regex.Replace(r.Item2, "(Date\(-?\d+)[+-]\d{4}\)", "$1)"))(operation & "Result")
    End Function

    <Fact>
    Public Sub J44_TreeUserTechAreaAndJsConfig()
        Dim tree As String = Sch("GetTree", "{""UserSID"":""" & AdminSid & """,""idResource"":0,""idTechArea"":1,""start"":""\/Date(1704067200000)\/"",""end"":""\/Date(1735603200000)\/""}")
        Assert.Contains("<SORT>" & TaskB & "</SORT>", tree)
        Assert.DoesNotContain("<SORT>200</SORT>", tree)

        Assert.Equal(True, Sch("ChangeDefaultTechArea", "{""UserSID"":""" & AdminSid & """,""IdTecharea"":2,""winIdUser"":""2""}"))
        Dim user As Dictionary(Of String, Object) = Sch("GetUser", "{""UserSID"":""" & AdminSid & """,""winIdUser"":""2""}")
        Assert.Equal(2, user("ID"))
        Assert.Equal(2, user("CURRENT_ID_TECHAREA"))

        Dim conv As Dictionary(Of String, Object) = json.DeserializeObject(Sch("GetJsConversions", "{}"))
        Assert.Equal("5", conv("D")("W"))
        Assert.Equal("1/3", conv("Q")("M"))
        Dim js As Object() = Sch("GetJsFunctions", "{""schedMode"":""M""}")
        Assert.Equal(3, js.Length)
        Assert.StartsWith("function (id)", js(1))
    End Sub

    <Fact>
    Public Sub J44_UnknownSidGivesNothingAndUnknownModeFails()
        Dim range As String = ",""idResource"":0,""idTechArea"":1,""start"":""\/Date(1704067200000)\/"",""end"":""\/Date(1735603200000)\/""}"
        Assert.Null(Sch("GetTree", "{""UserSID"":""sconosciuto""" & range))
        Assert.Null(Sch("GetUser", "{""UserSID"":""sconosciuto"",""winIdUser"":""1""}"))
        Assert.Equal(500, app.Post("WcfSchedulerManager", "GetJsFunctions", "{""schedMode"":""X""}").Item1)
    End Sub

End Class
