Imports TorreZo
Imports TorreZo.ActionsData

'The rules the queue steps (job J48) rest on: how QueueFunctionTpl turns step text with {V:}, {W:},
'{P:} and {F:} tokens into values, how values are cast, and how a step is called by name.
Public Class QueueFunctionTests

    ' Opens QueueFunctionTpl's protected shared rules to the tests.
    Private Class Tpl
        Inherits QueueFunctionTpl
        Shared Function Parse(text As String, request As RequestData, fieldType As String) As Object
            Return ParseString(text, request, fieldType)
        End Function
        Shared Function Cast(value As String, vType As String) As Object
            Return CastValue(value, vType)
        End Function
        Shared Function ProcessParameter(request As RequestData, name As String) As Object
            Return GetCurrentProcessParameter(request, name)
        End Function
        Shared Function CustomParam(obj As Dictionary(Of String, String), key As String) As String
            Return GetCustomParam(obj, key)
        End Function
    End Class

    ' The workflow JSON as WfPromoManager.StartWF sends it: the workflow's own keys, ProcessList and
    ' ProcessArgsList (process type -> [{Nome, Valore}]).
    Private Const WorkflowJson As String =
        "{""Qty"":3,""Codice"":""007"",""DataOrdine"":""2024-03-05T00:00:00""," &
        """ProcessList"":[""PROCESS_A_1"",""PROCESS_B_2""]," &
        """ProcessArgsList"":{""PROCESS_A_1"":[{""Nome"":""Price"",""Valore"":""2.5""},{""Nome"":""Price"",""Valore"":""9""}]," &
        """PROCESS_B_2"":[{""Nome"":""Price"",""Valore"":""4""},{""Nome"":""Soglia"",""Valore"":""10""}]}}"

    Private Shared Function NewRequest(type As String) As RequestData
        Return New RequestData(New Parameters(WorkflowJson, "DEMO", "SERVER01", Nothing), type, "SID", "DEMO", "SERVER01", Nothing)
    End Function

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub TokensAreReplacedByTheirValues()
        Dim req = NewRequest("PROCESS_A_1")
        Assert.Equal("3 * 2.5 + x", Tpl.Parse("{W:Qty} * {P:Price} + {V:x}", req, "String"))
        Assert.Equal(2.5, Tpl.Parse("{P:Price}", req, "Double"))
        ' Text starting with 0 stays text, so codes keep their zeros.
        Assert.Equal("Codice 007", Tpl.Parse("Codice {W:Codice}", req, "String"))
        Assert.Equal(Date.Today, Tpl.Parse("{F:TODAY}", req, "DateTime"))
        ' A date is written as dd/MM/yyyy and read back by the DateTime cast.
        Assert.Equal(New Date(2024, 3, 5), Tpl.Parse("{W:DataOrdine}", req, "DateTime"))
        Assert.Equal("05/03/2024", Tpl.Parse("{W:DataOrdine}", req, "String"))
    End Sub

    <Fact>
    Public Sub ProcessParametersComeFromTheCurrentProcess()
        ' The first entry with the name wins, and only the current type's arguments are seen.
        Assert.Equal("2.5", Tpl.ProcessParameter(NewRequest("PROCESS_A_1"), "Price"))
        Assert.Equal("4", Tpl.ProcessParameter(NewRequest("PROCESS_B_2"), "Price"))
        Assert.Equal("", Tpl.ProcessParameter(NewRequest("PROCESS_A_1"), "Soglia"))
        Assert.Equal("", Tpl.ProcessParameter(NewRequest("PROMO"), "Price"))
        Assert.Equal(10.0, Tpl.Parse("{P:Soglia}", NewRequest("PROCESS_B_2"), "Double"))
    End Sub

    <Fact>
    Public Sub CastValueReadsDoublesAndDates()
        Assert.Equal(3.5, Tpl.Cast("3,5", "Double"))
        Assert.Equal(3.5, Tpl.Cast("3.5", "DOUBLE"))
        Assert.Equal(0, Tpl.Cast("", "Double"))
        Assert.Equal(New Date(2024, 3, 5, 10, 20, 30), Tpl.Cast("2024-03-05 10:20:30", "DateTime"))
        Assert.Equal(New Date(2024, 3, 5), Tpl.Cast("05/03/2024", "DateTime"))
        Assert.Equal("3,5", Tpl.Cast("3,5", "String"))
    End Sub

    <Fact>
    Public Sub CustomParametersAreKeySectionValue()
        Dim custom As New Dictionary(Of String, String) From {{"0", "Query§SELECT 1"}, {"1", "Query§SELECT 2"}, {"2", "Path§C:\x"}}
        Assert.Equal("SELECT 1", Tpl.CustomParam(custom, "Query"))
        Assert.Equal("C:\x", Tpl.CustomParam(custom, "Path"))
        Assert.Equal("", Tpl.CustomParam(custom, "Missing"))
    End Sub

    <Fact>
    Public Sub StepsAreCalledByNameAndTheirVariablesReadBack()
        Dim req = NewRequest("PROCESS_A_1")
        Dim stepJson = "{""ValoreVariabile"":""{W:Qty} * {P:Price}"",""VariabileResult"":""Totale"",""VariabileTipo"":""Double"",""NextStep1"":""7""}"
        ' As DoNextStep does it: the step JSON is the argument, the request is added last.
        Assert.Equal(7, New PromoQueueFunctions().CallFunction(req, "OperazioneVariabili", New List(Of Object) From {stepJson}))
        Assert.Equal(7.5, req.Parameters.ActionParam("Totale"))
        Assert.Equal("Totale 7.5", Tpl.Parse("Totale {W:Totale}", req, "String"))
        Assert.Equal(1000, New GeneralQueueFunctions().CallFunction(req, "Close", Nothing))
        ' A failing step returns -1 and leaves its message on the request.
        Assert.Equal(-1, New DrakeQueueFunctions().CallFunction(req, "Missing", Nothing))
        Assert.NotEqual("", req.Info.ExecutionResponse)
    End Sub

    <Fact>
    Public Sub OnlyAValidatedRequestIsExecutable()
        Dim req = NewRequest("PROMO")
        Assert.True(req.IsOnChecking)
        Assert.False(req.IsExecutable)
        req.Info.TimeLimit = Date.Now.AddMinutes(-1)
        Assert.True(req.IsInTimeout)
        ' A status change restarts the time limit.
        req.ChangeRequestStatus(ControlsData.ExecutionStatusType.Validated)
        Assert.True(req.IsExecutable)
        Assert.False(req.IsInTimeout)
        req.ChangeRequestStatus(ControlsData.ExecutionStatusType.OnRunning)
        Assert.False(req.IsExecutable)
    End Sub

End Class
