Imports System.Web.Script.Serialization

'Scheduler jobs J44-J46 through the program's start, on the demo rows of db/020_scheduler.sql: tech area 1,
'the tree 100 > … > 100.10.10.10 with tasks .10 (January 2024: forecasts and two allocations) and .20 (July).
<Collection("start")>
Public Class SchedulerJobTests

    ''' <summary>
    ''' Same session id as in the other job tests; used where an operation takes UserSID.
    ''' </summary>
    Private Const AdminSid As String = "7B805B7EC5B4480580164E21FA4388DF"
    ''' <summary>
    ''' Two leaf tasks under the same summary 100.10.10.10. Most reads use TaskA, and the save and
    ''' delete use TaskB.
    ''' </summary>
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
        ' Post returns the HTTP status and the raw body.
        Dim r As Tuple(Of Integer, String) = app.Post("WcfSchedulerManager", operation, body)
        ' The body is the failure message, so a 500 shows the server's answer.
        Assert.True(r.Item1 = 200, r.Item2)
        ' The regex drops an offset such as "+0100" after the milliseconds:
        ' "Date(1704067200000+0100)" becomes "Date(1704067200000)". The answer is then indexed by
        ' operation & "Result", e.g. "GetTreeResult".
        Return json.DeserializeObject(Text.RegularExpressions.Regex.Replace(r.Item2, "(Date\(-?\d+)[+-]\d{4}\)", "$1)"))(operation & "Result")
    End Function

    'A Dictionary(Of String, Double) as WCF writes it: [{"Key":…,"Value":…}].
    Private Shared Function Pairs(result As Object) As Dictionary(Of String, Double)
        ' Later pairs with the same key overwrite earlier ones; keys are converted to String
        ' implicitly.
        Dim d As New Dictionary(Of String, Double)
        For Each p As Dictionary(Of String, Object) In result
            d(p("Key")) = CDbl(p("Value"))
        Next
        Return d
    End Function

    ''' <summary>
    ''' Fixed to January 2024, tech area 1 and user 1. sorts is inserted raw between the brackets,
    ''' so callers pass quoted items, e.g. """100""" gives ["100"].
    ''' </summary>
    Private Function Activities(sorts As String, mode As String) As Object()
        Return Sch("GetActivitiesByID", "{""startTimeId"":""20240101"",""endTimeId"":""20240131"",""idTechArea"":""1"",""sort"":[" & sorts & "]," &
                   """schedmode"":""" & mode & """,""idUser"":1,""filterPG"":"""",""filterWC"":""""}")
    End Function

    ''' <summary>
    ''' The single sort is quoted by the call, and the mode is always W. userId picks the user's
    ''' filters, e.g. user 3 filters work centre 2.
    ''' </summary>
    Private Function Resources(sort As String, startId As String, endId As String, userId As Integer) As Object()
        Return Sch("GetResourcesInGrid", "{""startTimeId"":""" & startId & """,""endTimeId"":""" & endId & """,""idTechArea"":""1"",""sort"":[""" & sort & """]," &
                   """idProgram"":[],""idPlan"":[],""idSummary"":[],""idTask"":[],""schedmode"":""W"",""userId"":" & userId & ",""filterWC"":"""",""filterPG"":""""}")
    End Function

    Private Function Children(startId As String, endId As String) As Object()
        Return Sch("GetActivityChildrenOccupation", "{""startTimeId"":""" & startId & """,""endTimeId"":""" & endId & """,""idTechArea"":""1""," &
                   """sort"":""100.10.10.10"",""user"":1,""schedmode"":""D"",""filterPG"":"""",""filterWC"":""""}")
    End Function

    ''' <summary>
    ''' Monthly (M) work load over January from root 100; an empty filterWC applies no work-centre
    ''' filter.
    ''' </summary>
    Private Function WorkLoad(filterWC As String) As Object()
        Return Sch("GetWorkLoadActivityProperties", "{""startTimeId"":""20240101"",""endTimeId"":""20240131"",""idTechArea"":""1"",""sort"":""100""," &
                   """schedmode"":""M"",""user"":1,""filterPG"":"""",""filterWC"":""" & filterWC & """}")
    End Function

    ''' <summary>
    ''' Start and end are the same id, so one period is saved. chiaveRec 0 with deleted false adds a
    ''' row; an existing FirstId with deleted true removes it. deleted is lower-cased to make a JSON
    ''' true or false.
    ''' </summary>
    Private Function Save(startId As Integer, time As Double, chiaveRec As Integer, deleted As Boolean) As Dictionary(Of String, Object)
        Return Sch("SaveResourceInGrid", "{""sort"":""" & TaskB & """,""startTimeId"":" & startId & ",""endTimeId"":" & startId & "," &
                        """idResource"":3,""idUnique"":""N1"",""idTechArea"":1,""idMainProgram"":""100"",""idProgram"":""100.10"",""idPlan"":""100.10.10""," &
                        """idSummary"":""100.10.10.10"",""idTask"":""" & TaskB & """,""idWorkcentre"":1,""idBudgetAct"":0,""po"":"""",""poLine"":0,""supplier"":""""," &
                        """time"":" & time & ",""userId"":1,""chiaveRec"":" & chiaveRec & ",""operazione"":0,""deleted"":" & deleted.ToString.ToLower & "," &
                        """idTechnology"":null,""idSkill"":1,""idSkillLevel"":null,""wR"":null,""schedMode"":""W"",""effortMode"":""H""," &
                        """availableDays"":""12345"",""availableHours"":""6""}")
    End Function

    <Fact>
    Public Sub J44_TreeUserTechAreaAndJsConfig()
        ' The tree comes back as a string of <SORT> elements; sort 200 must not be in tech area
        ' 1's tree.
        Dim tree As String = Sch("GetTree", "{""UserSID"":""" & AdminSid & """,""idResource"":0,""idTechArea"":1,""start"":""\/Date(1704067200000)\/"",""end"":""\/Date(1735603200000)\/""}")
        Assert.Contains("<SORT>" & TaskB & "</SORT>", tree)
        Assert.DoesNotContain("<SORT>200</SORT>", tree)

        ' Changes stored state for user 2, so GetUser must come after it to read back tech area 2.
        Sch("ChangeDefaultTechArea", "{""UserSID"":""" & AdminSid & """,""IdTecharea"":2,""winIdUser"":""2""}")
        Dim user As Dictionary(Of String, Object) = Sch("GetUser", "{""UserSID"":""" & AdminSid & """,""winIdUser"":""2""}")
        Assert.Equal(2, user("ID"))
        Assert.Equal(2, user("CURRENT_ID_TECHAREA"))

        ' The conversions come as a JSON string and are parsed again into nested tables, read as
        ' conv(from)(to).
        Dim conv As Dictionary(Of String, Object) = json.DeserializeObject(Sch("GetJsConversions", "{}"))
        Assert.Equal("5", conv("D")("W"))
        Assert.Equal("1/3", conv("Q")("M"))
        Dim js As Object() = Sch("GetJsFunctions", "{""schedMode"":""M""}")
        ' Mode M yields three functions; element 1 must be an anonymous function taking id.
        Assert.Equal(3, js.Length)
        Assert.StartsWith("function (id)", js(1))
    End Sub

    <Fact>
    Public Sub J44_UnknownSidGivesNothingAndUnknownModeFails()
        ' Starts with a comma, so it completes the JSON after the UserSID member.
        Dim range As String = ",""idResource"":0,""idTechArea"":1,""start"":""\/Date(1704067200000)\/"",""end"":""\/Date(1735603200000)\/""}"
        Assert.Null(Sch("GetTree", "{""UserSID"":""sconosciuto""" & range))
        ' Posted directly because Sch would fail on the non-200 answer that an unknown mode must
        ' give.
        Assert.Equal(500, app.Post("WcfSchedulerManager", "GetJsFunctions", "{""schedMode"":""X""}").Item1)
    End Sub

    <Fact>
    Public Sub J45_GridReadsOfActivitiesAndResources()
        ' TaskA is asked for first, yet the answer lists 100 first, so the order comes from the
        ' service.
        Dim acts As Object() = Activities("""" & TaskA & """,""100""", "W")
        Assert.Equal({"100", TaskA}, acts.Select(Function(a) CStr(a("Id"))).ToArray)
        ' acts(1) is TaskA; its Occupation is keyed by the id of each week's first day.
        Dim week As Dictionary(Of String, Double) = Pairs(acts(1)("Occupation"))
        Assert.Equal(0.5, week("20240101"))   '8 of 16 hours in the week of 1 January
        Assert.Equal(1.0, week("20240108"))
        ' EndTimeId reaches past the January range that was asked for.
        Assert.Equal("20240624", acts(1)("EndTimeId"))

        ' Resources are ordered by their Text, with two allocated on TaskA in January.
        Dim res As Object() = Resources(TaskA, "20240101", "20240131", 1)
        Assert.Equal({"Anna Bianchi", "Marco Rossi"}, res.Select(Function(r) CStr(r("Text"))).ToArray)
        ' Resource cells hold hours (8), while activity cells in mode W hold a share (0.5).
        Assert.Equal(8.0, Pairs(res(0)("Occupation"))("20240101"))
        Assert.Equal("icon-docs", res(1)("LeftIco"))
        Assert.Equal("icon-clock", res(0)("RightIco"))

        ' Property panel of resource 1 at program level 100.10 for January, week mode.
        Dim panel As Dictionary(Of String, Object) = Sch("GetResourceByIdForPropertyPanel", "{""idRisorsa"":1,""startTimeId"":""20240101"",""endTimeId"":""20240131"",""idTechArea"":""1""," &
                                                       """sort"":""100.10"",""schedmode"":""W"",""idUser"":1,""filterPG"":"""",""filterWC"":""""}")
        Assert.Equal("Anna Bianchi", panel("ANA_RESOURCES___RESOURCENAME"))
        ' The first effort entry falls in the week column 20240101.
        Dim effort As Dictionary(Of String, Object) = panel("Effort")(0)
        Assert.Equal("20240101", effort("Col"))
        Assert.Equal(8D, CDec(effort("Hour")))

        ' Two work centres, ENG before ASM.
        Dim load As Object() = WorkLoad("")
        Assert.Equal({"ENG", "ASM"}, load.Select(Function(w) CStr(w("WorkCentreCode"))).ToArray)
        ' The path runs from the first work centre to its first tech/skill row, then to its first
        ' forecast cell.
        Dim forecast As Dictionary(Of String, Object) = load(0)("TechSkillSkillLv")(0)("Forecast")(0)
        ' Remaining is request minus allocated: 16 − 8 = 8. Each value is formatted "0" so the
        ' decimals compare as whole-number strings.
        Assert.Equal({"20240101", "16", "8", "8"}, {CStr(forecast("Col")), CDec(forecast("RequestForecast")).ToString("0"), CDec(forecast("AllocatedForecast")).ToString("0"), CDec(forecast("RemainingForecast")).ToString("0")})

        ' Single also checks that only TaskA has daily occupation in January.
        Dim child As Dictionary(Of String, Object) = Children("20240101", "20240131").Single
        Assert.Equal(TaskA, child("UniqueId"))
        ' The 12 hours are the sum of the three 4-hour days in Columns.
        Assert.Equal(12D, CDec(child("Hour")))
        ' Columns reads "yyyymmdd$hours|" with a closing pipe after each day; the pattern takes a
        ' dot or a comma as decimal separator.
        Assert.Matches("^20240102\$4[.,]00\|20240103\$4[.,]00\|20240110\$4[.,]00\|$", CStr(child("Columns")))
    End Sub

    <Fact>
    Public Sub J45_CellsFollowTheModeAndFiltersNarrowTheGrid()
        ' In mode M the cell is a share of the month, compared to six decimal places.
        Assert.Equal(0.6, Pairs(Activities("""" & TaskA & """", "M")(0)("Occupation"))("20240101"), 6)
        ' In mode Q all of January falls into the one quarter column 20240101.
        Assert.Equal({"20240101"}, Pairs(Activities("""" & TaskA & """", "Q")(0)("Occupation")).Keys.ToArray)

        'user 3 filters work centre 2: only the resource allocated there stays open
        Dim res As Object() = Resources(TaskA, "20240101", "20240131", 3)
        Assert.Equal({"icon-lock", "icon-clock"}, res.Select(Function(r) CStr(r("RightIco"))).ToArray)
        ' The same filter value "2" leaves only the ASM work centre.
        Assert.Equal({"ASM"}, WorkLoad("2").Select(Function(w) CStr(w("WorkCentreCode"))).ToArray)
    End Sub

    <Fact>
    Public Sub J46_SaveThenDeleteAllocation()
        ' time is 0 and chiaveRec 0, so a new allocation starts on 20240701 with row id N1.
        Dim saved As Dictionary(Of String, Object) = Save(20240701, 0, 0, False)
        Assert.Equal({"Luca Verdi", "N1", "20240701"}, {saved("Text"), saved("RowId"), saved("StartTimeId")})
        Dim card As Dictionary(Of String, Object) = Resources(TaskB, "20240701", "20240731", 1).Single
        Assert.Equal(saved("FirstId"), card("FirstId"))
        Assert.Equal(30.0, Pairs(card("Occupation"))("20240701"))   'Monday to Friday, 6 hours a day
        ' The daily children read totals the same 30 hours as the weekly card.
        Assert.Equal(30D, CDec(Children("20240701", "20240731").Single()("Hour")))

        ' Deleting answers Nothing, and the FirstId read from the card picks the row.
        Assert.Null(Save(20240701, 0, CInt(card("FirstId")), True))
        ' Both reads are empty again, so July holds no allocation for later runs.
        Assert.Empty(Resources(TaskB, "20240701", "20240731", 1))
        Assert.Empty(Children("20240701", "20240731"))
    End Sub

End Class
