Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Hosts the workflow step functions for promo queues. Most take the step's JSON definition plus
''' the running request. They resolve their inputs from the ParametriCustom entries through
''' GetCustomParam and ParseString, write any result into request.Parameters.ActionParam under the
''' name in VariabileResult, and return the next step number taken from NextStep1. StartPromo and
''' ClosePromo work only on the request and drive the loop over the ProcessList array. SaveInAmbito,
''' SaveInAmbitoMatr, FormatString and ExecuteQueryScalarWData return -1 on failure.
''' </summary>
Public Class PromoQueueFunctions
    Inherits QueueFunctionTpl

    ''' <summary>
    ''' Opens a promo run. The first entry of the ProcessList array becomes the active process in
    ''' Request.Type, and the type the request had before is kept under __ORIGINALTYPE so ClosePromo
    ''' can restore it once the list is used up. It returns step 0. An empty list fails on the index
    ''' before anything is logged.
    ''' </summary>
    Public Function StartPromo(Request As ActionsData.RequestData) As Integer
        Dim ProcessList As List(Of JToken) = CType(Request.Parameters.ActionParam("ProcessList"), JArray).ToList
        Request.Parameters.ActionParam.Add("__ORIGINALTYPE", Request.Type)
        Request.Type = ProcessList(0)
        ' These two log records go through WriteLog as step definitions. Their NextStep1 value is
        ' there only so WriteLog can read one, and the step WriteLog returns is ignored here.
        WriteLog("{""NextStep1"":""0"",""Status"":""Starting Promo""}", Request)
        WriteLog("{""NextStep1"":""0"",""Status"":""Remaining Promos: " & ProcessList.Count.ToString & """}", Request)
        Return 0
    End Function


    ''' <summary>
    ''' Finishes the active process and advances the loop. The queue steps whose Type equals the
    ''' active process are deleted, then the head of ProcessList is dropped and the shorter list is
    ''' stored back. With ProcessList ["A","B"], the first call deletes A's steps, sets Type to B
    ''' and returns 0 so the run starts again. The second call deletes B's steps, finds the list
    ''' empty, restores __ORIGINALTYPE and returns 100.
    ''' </summary>
    Public Shared Function ClosePromo(request As ActionsData.RequestData) As Integer

        Dim Process As String = request.Type
        WriteLog("{""NextStep1"":""100"",""Status"":""Closing Promo" & Process & """}", request)
        Dim Wcf As New Wcf_WsClasses.WcfUtility(request.Cliente, request.Server, request.Url)
        ' Only the CODICE column is fetched. Its values are the keys passed to DeleteItems below,
        ' so every queue step row of this process type is removed before the list moves on.
        Dim ListQueueSteps As DataTable = Wcf.GetDatiByFields(request.UserSid, "QUEUESTEPS", New String() {"vCRM_QUEUE_STEPS.CODICE"}.ToList, " AND vCRM_QUEUE_STEPS.Type = ''" & Process & "''", 0, 0, "", False, "", False, True)
        Wcf.DeleteItems(request.UserSid, "QUEUESTEPS", ListQueueSteps.AsEnumerable.Select(Function(item) item("vCRM_QUEUE_STEPS.CODICE").ToString).ToList, "F", "", "AUTO", 1)


        ' ToList copies the JArray entries into a new list, so RemoveAt does not touch the stored
        ' array. The assignment after the log writes the shorter list back. Without it, each call
        ' would see the same head and keep returning 0.
        Dim ProcessList As List(Of JToken) = CType(request.Parameters.ActionParam("ProcessList"), JArray).ToList
        ProcessList.RemoveAt(0)
        WriteLog("{""NextStep1"":""0"",""Status"":""Remaining Promos: " & ProcessList.Count.ToString & """}", request)

        request.Parameters.ActionParam("ProcessList") = JArray.FromObject(ProcessList)
        If ProcessList.Count > 0 Then
            request.Type = ProcessList(0)
            Return 0 'loops until empty ProcessList
        Else
            request.Type = request.Parameters.ActionParam("__ORIGINALTYPE")
            Return 100
        End If
    End Function

    ''' <summary>
    ''' Holds compiled comparison methods keyed by the script body text, shared by every IfCondition
    ''' call in the process. Each distinct operator expression is compiled once and then reused. All
    ''' reads and writes happen under the SyncLock on this dictionary.
    ''' </summary>
    Private Shared ReadOnly CompiledConditions As New Dictionary(Of String, System.Reflection.MethodInfo)

    ''' <summary>
    ''' Evaluates a comparison step. Both operands are resolved with ParseString using
    ''' ConfrontoTipo. The ConfrontoOperatore text becomes the body "Return &lt;operatore&gt;" of a
    ''' compiled method that takes Val1 and Val2. A True result picks NextStep1 and anything else
    ''' picks NextStep2. For example, type "Double", operands 5 and 3 and operator "Val1 &gt; Val2"
    ''' compile to "Return Val1 &gt; Val2", which returns True, so NextStep1 is returned.
    ''' </summary>
    Public Shared Function IfCondition(JsonParam As String, request As ActionsData.RequestData) As Integer

        ' Without a target type the JSON comes back as a JObject. Declaring it Object makes the
        ' string-key lookups and conversions below late-bound.
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim Val1 As Object = ParseString(StepsObj("ConfrontoValore1"), request, StepsObj("ConfrontoTipo"))
        Dim Val2 As Object = ParseString(StepsObj("ConfrontoValore2"), request, StepsObj("ConfrontoTipo"))
        Dim Operatore As Object = StepsObj("ConfrontoOperatore")


        Dim ScriptBody As String = "Return " + Operatore
        Dim ReturnValue As Boolean = False
        Dim mi As System.Reflection.MethodInfo = Nothing
        SyncLock CompiledConditions
            If Not CompiledConditions.TryGetValue(ScriptBody, mi) Then
                ' The tick count gives the generated namespace and class a unique id per
                ' compilation. The GetType lookup below expects the names "NmspTemp" and "Cls"
                ' followed by this id.
                Dim ScriptId As String = Now.Ticks.ToString
                Dim MethodName As String = "CompareValues"
                Dim ScriptExpression As String = GetScript(MethodName, New String() {"Val1", "Val2"}, ScriptBody, ScriptId)
                Dim options As New Dictionary(Of String, String)()
                ' Passed to VBCodeProvider to choose the compiler version used for the generated
                ' source.
                options.Add("CompilerVersion", "v3.5")
                Dim oVBCodeProvider As New VBCodeProvider(options)
                Dim cp As New System.CodeDom.Compiler.CompilerParameters()
                cp.GenerateExecutable = False
                ' Loads the compiled assembly into the current process, so CompiledAssembly can be
                ' read from the results for the reflection lookup below.
                cp.GenerateInMemory = True
                cp.ReferencedAssemblies.Add("System.Data.dll")
                cp.ReferencedAssemblies.Add("System.Core.dll")
                Dim cr As System.CodeDom.Compiler.CompilerResults = oVBCodeProvider.CompileAssemblyFromSource(cp, ScriptExpression)
                ' Any compiler error throws before the cache is written. The same operator text is
                ' therefore compiled again on the next call.
                If cr.Errors.Count > 0 Then
                    Throw New ArgumentOutOfRangeException("VB Compiler error - " & cr.Errors.Count.ToString & " errors")
                End If
                '' Find the resulting method in the complied expression
                mi = cr.CompiledAssembly.GetType("NmspTemp" & ScriptId & ".Cls" & ScriptId).GetMethod(MethodName)
                CompiledConditions(ScriptBody) = mi
            End If
        End SyncLock

        ' Only for the Double type are both operands converted with CDbl before the call. For
        ' other types the values are passed exactly as ParseString returned them.
        If StepsObj("ConfrontoTipo") = "Double" Then
            ReturnValue = mi.Invoke(Nothing, {CDbl(Val1), CDbl(Val2)})
        Else
            ReturnValue = mi.Invoke(Nothing, {Val1, Val2})
        End If
        ' ReturnValue is converted from the Object that Invoke returns, so the compiled expression
        ' must yield a value that converts to Boolean.
        If ReturnValue = True Then
            Return CType(StepsObj("NextStep1"), Integer)
        Else
            Return CType(StepsObj("NextStep2"), Integer)
        End If
    End Function

    ''' <summary>
    ''' Computes a value from an expression. The ValoreVariabile text is resolved with ParseString
    ''' and evaluated by DataTable.Compute using DataColumn expression syntax. The result is cast by
    ''' CastValue to VariabileTipo and stored under the name in VariabileResult. For example, a
    ''' resolved text of "(2*3)+1" computes to 7.
    ''' </summary>
    Public Shared Function OperazioneVariabili(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim ValoreDaCalcolare = StepsObj("ValoreVariabile")
        Dim VariabileToSet = StepsObj("VariabileResult")

        Dim Valore = ParseString(ValoreDaCalcolare, request, "String")
        request.Parameters.ActionParam(VariabileToSet) = CastValue(New DataTable().Compute(Valore, Nothing), StepsObj("VariabileTipo"))

        ' A missing NextStep1 yields Nothing from the JObject, which converts to step 0.
        Return CType(StepsObj("NextStep1"), Integer)
    End Function
    ''' <summary>
    ''' Runs an aggregate over the records of the entity named by Ambito. The filter gets a leading
    ''' AND if it lacks one and is then resolved. The field list comes from Campo, or from the
    ''' ParametriCustom entries when Campo is empty. The rows from GetDatiByFields are reduced by
    ''' Operazione: JSON serializes all rows, SUM and AVG add or average the field as Double, COUNT
    ''' counts rows, and GET takes the first row's field. Any other operation stores Nothing.
    ''' </summary>
    Public Shared Function OperazioneAmbito(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim AmbitoToParse = StepsObj("Ambito")
        Dim CampoToParse As String = StepsObj("Campo").ToString.Replace("[", "").Replace("]", "")
        Dim FiltroToParse As String = StepsObj("Filtro").ToString
        Dim OperazioneToParse = StepsObj("Operazione")
        Dim VariabileToSet = StepsObj("VariabileResult")

        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        ' The check runs before ParseString, so only an AND written literally in Filtro is seen.
        ' "x = 1" becomes " AND x = 1", while "and x = 1" is kept as it is.
        If Not FiltroToParse.ToUpper.Trim.StartsWith("AND ") Then
            FiltroToParse = " AND " & FiltroToParse
        End If
        FiltroToParse = ParseString(FiltroToParse, request, "String")

        Dim ListFields As List(Of String) = Nothing
        If (Not String.IsNullOrEmpty(CampoToParse)) Then
            ListFields = New String() {CampoToParse}.ToList
        Else
            ListFields = New List(Of String)
            ' Each entry's value is split on § and its first part is used as the name passed to
            ' GetCustomParam. Whatever that returns is added as a field, and the first one becomes
            ' the field the aggregates read. An empty ParametriCustom leaves the list empty, so
            ' ListFields(0) throws.
            For Each KeyValuesPair As KeyValuePair(Of String, String) In ParamDict
                ListFields.Add(GetCustomParam(ParamDict, KeyValuesPair.Value.Split(New Char() {"§"c})(0)))
            Next
            CampoToParse = ListFields(0)
        End If
        Dim wcf As New Wcf_WsClasses.WcfUtility(request.Cliente, request.Server, request.Url)
        Dim Querydt As DataTable = wcf.GetDatiByFields(request.UserSid, AmbitoToParse, ListFields, FiltroToParse, 0, 0, "", False, "", False, True)


        Dim SessionValue As Object
        Select Case OperazioneToParse
            Case "JSON"
                SessionValue = JsonConvert.SerializeObject(wcf.ConvertDataTableToHashTable(Querydt, True))
            Case "SUM"
                ' CDbl fails on a DBNull cell. With no rows, SUM gives 0 while AVG throws, because
                ' Enumerable.Average has no value to return for an empty sequence.
                SessionValue = Querydt.AsEnumerable.Sum(Function(r) CDbl(r.Item(CampoToParse)))
            Case "AVG"
                SessionValue = Querydt.AsEnumerable.Average(Function(r) CDbl(r.Item(CampoToParse)))
            Case "COUNT"
                SessionValue = Querydt.AsEnumerable.Count
            Case "GET"
                ' GET reads only the first row. With no rows, FirstOrDefault gives Nothing.
                SessionValue = Querydt.AsEnumerable.Select(Function(r) r.Item(CampoToParse)).FirstOrDefault
            Case Else
                SessionValue = Nothing
        End Select


        ' The aggregate goes through ParseString with VariabileTipo before it is stored.
        ' GetArrayProperty, by contrast, stores its result unconverted.
        request.Parameters.ActionParam(VariabileToSet) = ParseString(SessionValue, request, StepsObj("VariabileTipo"))

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Saves one record of the entity Ambito through Schede.saveDataField. DataToSave is resolved,
    ''' its semicolons become pipes, and it is read as alternating field and value, so
    ''' "Codice;A1;Qta;30" gives the pairs (Codice, A1) and (Qta, 30). The key returned by the save
    ''' is stored in LastKey for later steps. A result starting with "ERR:" returns -1 instead.
    ''' </summary>
    Public Shared Function SaveInAmbito(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim Ambito As Object = StepsObj("Ambito")
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        Dim Modulo = ParseString(GetCustomParam(ParamDict, "Modulo"), request, "")
        Dim Chiave = ParseString(GetCustomParam(ParamDict, "Chiave"), request, "")
        Dim DataToSave As String = ParseString(GetCustomParam(ParamDict, "DataToSave"), request, "").ToString.Replace(";", "|")
        Dim HandleWF As Boolean = True
        ' HandleWF stays True unless the parameter resolves to "false" or "0" in any letter case.
        ' If reading or resolving it throws, the default True is kept.
        Try
            Dim ToSetWF As String = ParseString(GetCustomParam(ParamDict, "HandleWF"), request, "").ToString.ToLower
            HandleWF = IIf(ToSetWF = "false" Or ToSetWF = "0", False, True)
        Catch ex As Exception

        End Try
        Dim wcf As New Wcf_WsClasses.Schede(request.Cliente, request.Server, request.Url)

        Dim ListData As New List(Of String())
        Dim dataArr As String() = DataToSave.Split("|")

        ' Stepping by 2 walks the field names. A pair whose name is empty is skipped, so a
        ' trailing separator as in "Codice|A1|" adds nothing. A name with no value after it, as in
        ' "Codice|A1|Qta", reads past the end of the array and throws.
        For i As Integer = 0 To dataArr.Length - 1 Step 2
            If Not String.IsNullOrEmpty(dataArr(i)) Then
                ListData.Add(New String() {dataArr(i), dataArr(i + 1)})
            End If
        Next

        Dim SetKey As String = wcf.saveDataField(Ambito, Modulo, Chiave, ListData.ToArray, request.UserSid, "WF", HandleWF)
        If SetKey.StartsWith("ERR:") Then
            Return -1
        Else
            request.Parameters.ActionParam("LastKey") = SetKey
            Return CType(StepsObj("NextStep1"), Integer)
        End If
    End Function

    ''' <summary>
    ''' Saves matrix data through Schede.saveDataMatr for the code in CodMatriciale and the key in
    ''' Chiave. DataToSave gets the same semicolon-to-pipe conversion as in SaveInAmbito but is
    ''' passed on as one string, not split into pairs. An "ERR:" result returns -1, and no LastKey
    ''' is set.
    ''' </summary>
    Public Shared Function SaveInAmbitoMatr(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        Dim CodMatriciale = ParseString(GetCustomParam(ParamDict, "CodMatriciale"), request, "")
        Dim Chiave = ParseString(GetCustomParam(ParamDict, "Chiave"), request, "")
        Dim DataToSave As String = ParseString(GetCustomParam(ParamDict, "DataToSave"), request, "").ToString.Replace(";", "|")

        Dim wcf As New Wcf_WsClasses.Schede(request.Cliente, request.Server, request.Url)
        Dim Result As String = wcf.saveDataMatr(request.UserSid, CodMatriciale, Chiave, DataToSave)

        If Result.StartsWith("ERR:") Then
            Return -1
        Else
            Return CType(StepsObj("NextStep1"), Integer)
        End If

    End Function

    ''' <summary>
    ''' Reads from a JSON array of flat objects. VariabileArray goes through ParseString twice,
    ''' first as the custom parameter and again with type String. The second result must be JSON
    ''' text, and each element becomes a string dictionary. For [{"Qta":"2"},{"Qta":"3"}] and field
    ''' Qta: SUM gives 5, AVG gives 2.5, COUNT gives 2, GET with Indice 1 gives "3", and JSON with
    ''' Indice 0 gives {"Qta":"2"}.
    ''' </summary>
    Public Shared Function GetArrayProperty(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim VariabileResult = StepsObj("VariabileResult")
        Dim Operazione = StepsObj("Operazione")
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        ' Indice is converted to Integer for every operation. A value that does not convert fails
        ' the step even for SUM or COUNT.
        Dim Indice As Integer = ParseString(GetCustomParam(ParamDict, "Indice"), request, "")
        Dim VariabileArraytoParse As String = ParseString(GetCustomParam(ParamDict, "VariabileArray"), request, "")

        ' Brackets are removed and dots become dollar signs, so a field written as [Cli.Nome] is
        ' looked up as the key Cli$Nome.
        Dim CampoToParse As String = StepsObj("Campo").ToString.Replace("[", "").Replace("]", "").Replace(".", "$")


        If String.IsNullOrEmpty(CampoToParse) Then
            Try
                ' When Campo is empty the field comes from the custom parameter. If that throws,
                ' the error text becomes the field name, which no element contains, so SUM, AVG
                ' and GET then fail on the missing key.
                CampoToParse = ParseString(GetCustomParam(ParamDict, "Campo"), request, "")
            Catch ex As Exception
                CampoToParse = "ERR: " & ex.Message
            End Try
        End If

        Dim JsonObj As List(Of Dictionary(Of String, String)) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, String)))(ParseString(VariabileArraytoParse, request, "String"))
        Dim ResultValue As Object
        Select Case Operazione
            Case "SUM"
                ' Values are converted with CInt, so SUM adds integers and AVG averages them into
                ' a Double. An empty array gives 0 for SUM, while AVG throws.
                ResultValue = JsonObj.Sum(Function(i) CInt(i(CampoToParse)))
            Case "AVG"
                ResultValue = JsonObj.Average(Function(i) CInt(i(CampoToParse)))
            Case "COUNT"
                ResultValue = JsonObj.Count
            Case "GET"
                ' GET and JSON index the list directly, so an Indice outside the array throws.
                ResultValue = JsonObj(Indice)(CampoToParse)
            Case "JSON"
                ResultValue = JsonConvert.SerializeObject(JsonObj(Indice))
            Case Else
                ResultValue = Nothing
        End Select

        request.Parameters.ActionParam(VariabileResult) = ResultValue

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Stores the whole text of the file at the resolved Path under VariabileResult. A missing or
    ''' unreadable file throws out of the step.
    ''' </summary>
    Public Shared Function ReadFile(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim VariabileResult = StepsObj("VariabileResult")
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        Dim PathFile = ParseString(GetCustomParam(ParamDict, "Path"), request, "")

        request.Parameters.ActionParam(VariabileResult) = System.IO.File.ReadAllText(PathFile)

        Return CType(StepsObj("NextStep1"), Integer)
    End Function
    Public Shared Function FormatString(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim VariabileResult = StepsObj("VariabileResult")
        Dim curLine As Integer = 0
        Dim LastMatch As String = ""
        Try
            curLine = 1
            'Legge i parametri custom
            Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
            curLine = 2
            Dim Template = ParseString(GetCustomParam(ParamDict, "Template"), request, "")
            curLine = 3
            Dim Dizionario = ParseString(GetCustomParam(ParamDict, "JsonDati"), request, "")
            curLine = 4
            Dim ToReplace, ReplaceWith As String
            ToReplace = ParseString(GetCustomParam(ParamDict, "StringToReplace"), request, "")
            curLine = 5
            ReplaceWith = ParseString(GetCustomParam(ParamDict, "StringReplaceWith"), request, "")
            curLine = 6
            Dim CampoToReplace, ValoreNew As String
            Dim increment As Integer
            increment = -1
            Dim JsonValue As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Dizionario)
            curLine = 7
            'sostituisce gli {@Campo} e {@Campo/INDEX} con il valore contenuto nel dizionario json
            Dim rxMatch As MatchCollection = Text.RegularExpressions.Regex.Matches(Template, "{\@\w+\$\w+(/[0-1]){0,1}}")
            curLine = 8
            For Each match As Match In rxMatch
                increment = -1
                LastMatch = match.Value
                CampoToReplace = match.Value.Replace("{@", "").Replace("}", "")
                curLine = 9
                If CampoToReplace.Contains("/") Then
                    curLine = 10
                    increment = CampoToReplace.Split("/")(1)
                    curLine = 11
                    CampoToReplace = CampoToReplace.Split("/")(0)
                    curLine = 12
                End If
                If JsonValue.Keys.Contains(CampoToReplace) Then
                    curLine = 13
                    ValoreNew = JsonValue(CampoToReplace)
                    curLine = 14
                    ' An index beyond the parts keeps the whole value. Without an index the value
                    ' is used unsplit, ";#" included.
                    If increment >= 0 AndAlso ValoreNew.Split(New String() {";#"}, StringSplitOptions.None).Length > increment Then
                        curLine = 15
                        ValoreNew = ValoreNew.Split(New String() {";#"}, StringSplitOptions.None)(increment)
                        curLine = 16
                    End If
                Else
                    ' A field missing from JsonDati is replaced by a visible marker instead of
                    ' failing the step.
                    ValoreNew = "@CAMPO NON TROVATO@"
                End If
                curLine = 17
                ' The extra replacement applies only to each substituted value, not to the rest of
                ' the template, and only when both strings are non-empty.
                If Not String.IsNullOrEmpty(ToReplace) AndAlso Not String.IsNullOrEmpty(ReplaceWith) Then
                    curLine = 18
                    ValoreNew = ValoreNew.Replace(ToReplace, ReplaceWith)
                End If

                curLine = 19
                ' String.Replace swaps every occurrence of the placeholder at once. A repeated
                ' placeholder in the match list therefore finds nothing left to replace on later
                ' iterations.
                Template = Template.Replace(match.Value, ValoreNew)
            Next

            'sostituisce gli {#Campo} con il valore contenuto nelle variabili impostate dalla queue
            curLine = 20
            ' This pass runs on the template after the first pass. {#Name} placeholders that
            ' arrived inside JsonDati values are therefore filled as well.
            rxMatch = Text.RegularExpressions.Regex.Matches(Template, "{\#\w+}")
            For Each match As Match In rxMatch
                LastMatch = match.Value
                curLine = 21
                CampoToReplace = match.Value.Replace("{#", "").Replace("}", "")
                curLine = 22
                If request.Parameters.ActionParam.Keys.Contains(CampoToReplace) Then
                    curLine = 23
                    ValoreNew = request.Parameters.ActionParam(CampoToReplace)
                Else
                    ValoreNew = "#CAMPO NON TROVATO#"
                End If
                curLine = 24
                Template = Template.Replace(match.Value, ValoreNew)
            Next
            CampoToReplace = ""
            curLine = 25
            request.Parameters.ActionParam(VariabileResult) = Template
        Catch ex As Exception
            Dim GenParam As New General.ParamGriglie(request.Cliente, request.Server, request.Url)
            Dim Gen As New General.General(GenParam)
            Gen.ScriviLog(General.General.MessageType.Errore, "Format String WF", curLine.ToString & " - " & LastMatch & " - " & ex.Message, "QueueFunc", "", "", "")
            request.Parameters.ActionParam(VariabileResult) = ex.Message & vbCrLf & ex.StackTrace
            Return -1
        End Try

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Sends a mail through General.InviaEmail using the SMTP, UserSmtp and PswSmtp application
    ''' settings. Custom parameters are scanned by the name before the § in each value. Any name
    ''' starting with ATTACHMENT adds an attachment, CC sets the copy list, and BCC or CCN sets the
    ''' blind copy list; a repeated CC or BCC keeps the last one. Recipient, subject and body come
    ''' from Destinatario, Oggetto and Testo, and attachments are joined with commas.
    ''' </summary>
    Public Shared Function InviaMail(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        Dim GenParam As New General.ParamGriglie(request.Cliente, request.Server, request.Url)
        Dim Gen As New General.General(GenParam)
        Dim listAttachment As New List(Of String)
        Dim ccMail As String = ""
        Dim bccMail As String = ""
        For Each param As KeyValuePair(Of String, String) In ParamDict
            ' The name is compared in upper case, but GetCustomParam receives it with its original
            ' casing.
            If param.Value.Split("§"c)(0).ToUpper.StartsWith("ATTACHMENT") Then
                listAttachment.Add(ParseString(GetCustomParam(ParamDict, param.Value.Split("§"c)(0)), request, ""))
            ElseIf param.Value.Split("§"c)(0).ToUpper = "CC" Then
                ccMail = ParseString(GetCustomParam(ParamDict, param.Value.Split("§"c)(0)), request, "")
            ElseIf param.Value.Split("§"c)(0).ToUpper = "BCC" Or param.Value.Split("§"c)(0).ToUpper = "CCN" Then
                bccMail = ParseString(GetCustomParam(ParamDict, param.Value.Split("§"c)(0)), request, "")
            End If
        Next

        Gen.InviaEmail(Gen.RecoverAppSetting("SMTP", "PromoQueueFunctions.vb r140 1", ""), Gen.RecoverAppSetting("UserSmtp", "PromoQueueFunctions.vb r140 2", ""),
                            ParseString(GetCustomParam(ParamDict, "Destinatario"), request, ""),
                            ccMail, bccMail,
                            ParseString(GetCustomParam(ParamDict, "Oggetto"), request, ""),
                            ParseString(GetCustomParam(ParamDict, "Testo"), request, ""),
                            "PromoQueueFunctions.vb r140 3", "", "", "", (listAttachment.Count > 0), String.Join(",", listAttachment), "", Gen.RecoverAppSetting("UserSmtp", "PromoQueueFunctions.vb r140 4", ""), Gen.RecoverAppSetting("PswSmtp", "PromoQueueFunctions.vb r140 5", ""))

        Return CType(StepsObj("NextStep1"), Integer)
    End Function
    ''' <summary>
    ''' Splits the resolved Stringa on the whole Carattere string and stores the part at Indice. For
    ''' "a-b-c" with "-" and Indice 1 the result is "b". An Indice outside the parts stores an empty
    ''' string. Indice is converted outside the Try, so a non-numeric value throws out of the step.
    ''' </summary>
    Public Shared Function SplitString(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))

        Dim Stringa As String = ParseString(GetCustomParam(ParamDict, "Stringa"), request, "")
        Dim Separatore As String = ParseString(GetCustomParam(ParamDict, "Carattere"), request, "")
        Dim Indice As Integer = ParseString(GetCustomParam(ParamDict, "Indice"), request, "")
        Dim VariabileResult = StepsObj("VariabileResult")
        Try
            request.Parameters.ActionParam(VariabileResult) = Stringa.Split(New String() {Separatore}, StringSplitOptions.None)(Indice)
        Catch ex As Exception
            request.Parameters.ActionParam(VariabileResult) = ""
        End Try

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Runs a statement on the connection given in the custom parameters. DatabaseType must name a
    ''' member of General.DataBaseType, or Enum.Parse throws. The command is tagged with "WF: " and
    ''' the process type, and its return value is ignored.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))

        Dim GenParam As New General.ParamGriglie(request.Cliente, request.Server, request.Url)
        Dim Gen As New General.General(GenParam)

        Gen.ConnectionString = ParseString(GetCustomParam(ParamDict, "ConnectionString"), request, "")
        Gen.DataBase = [Enum].Parse(GetType(General.General.DataBaseType), ParseString(GetCustomParam(ParamDict, "DatabaseType"), request, ""))

        Gen.ExecuteSQLCommand(ParseString(GetCustomParam(ParamDict, "Query"), request, ""), "WF: " & request.Type, "", CommandType.Text, "")

        Return CType(StepsObj("NextStep1"), Integer)
    End Function


    ''' <summary>
    ''' Does the same as ExecuteNonQuery but sends the command through GetWData to the endpoint in
    ''' UrlWData. DatabaseType is passed as text instead of being parsed into the enum.
    ''' </summary>
    Public Shared Function ExecuteNonQueryWData(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))

        Dim WData As New GetWData
        WData.Url = ParseString(GetCustomParam(ParamDict, "UrlWData"), request, "")

        WData.WExecuteSQLCommand(ParseString(GetCustomParam(ParamDict, "Query"), request, ""),
                                 ParseString(GetCustomParam(ParamDict, "ConnectionString"), request, ""),
                                 ParseString(GetCustomParam(ParamDict, "DatabaseType"), request, ""))

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Runs a scalar query on the given connection and stores the returned value under
    ''' VariabileResult. DatabaseType is parsed into General.DataBaseType as in ExecuteNonQuery.
    ''' </summary>
    Public Shared Function ExecuteQueryScalar(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)
        Dim VariabileResult = StepsObj("VariabileResult")
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))

        Dim GenParam As New General.ParamGriglie(request.Cliente, request.Server, request.Url)
        Dim Gen As New General.General(GenParam)
        Gen.ConnectionString = ParseString(GetCustomParam(ParamDict, "ConnectionString"), request, "")
        Gen.DataBase = [Enum].Parse(GetType(General.General.DataBaseType), ParseString(GetCustomParam(ParamDict, "DatabaseType"), request, ""))
        Dim QueryResult = Gen.QueryScalar(CommandType.Text, ParseString(GetCustomParam(ParamDict, "Query"), request, ""), "WF: " & request.Type, "", "")

        request.Parameters.ActionParam(VariabileResult) = QueryResult

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Runs a scalar query through GetWData. Any exception returns -1 and leaves the result
    ''' variable untouched.
    ''' </summary>
    Public Shared Function ExecuteQueryScalarWData(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)
        Dim VariabileResult = StepsObj("VariabileResult")
        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))

        Dim WData As New GetWData
        Try

            WData.Url = ParseString(GetCustomParam(ParamDict, "UrlWData"), request, "")
            Dim QueryResult = WData.WQueryScalar(ParseString(GetCustomParam(ParamDict, "Query"), request, ""),
                                               ParseString(GetCustomParam(ParamDict, "ConnectionString"), request, ""),
                                               ParseString(GetCustomParam(ParamDict, "DatabaseType"), request, ""))

            request.Parameters.ActionParam(VariabileResult) = QueryResult

        Catch ex As Exception
            Return -1
        End Try

        Return CType(StepsObj("NextStep1"), Integer)
    End Function


    ''' <summary>
    ''' Records a PROMOLOG entry with the request's step list, the raw JsonParam, the current step
    ''' and the process type. If saving fails, the error message is appended to a daily
    ''' LogWF_yyyy-MM-dd.log file under GUILogPath. A failure there is dropped, so a logging error
    ''' never changes the returned step. JsonParam is parsed before the Try, so invalid JSON still
    ''' throws out of WriteLog.
    ''' </summary>
    Public Shared Function WriteLog(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim ParamGrid As New General.ParamGriglie(request.Cliente, request.Server, request.Url)
        Try
            Dim Gen As New General.General(ParamGrid)
            Gen.ConnectionString = ParamGrid.DataConn
            Gen.DataBase = CInt(ParamGrid.dbTypeData)

            Dim WcfSch As New Wcf_WsClasses.Schede(request.Cliente, request.Server, request.Url)
            Dim ToSaveList As New List(Of String())
            ToSaveList.Add(New String() {"vCMS_TabPromoLog.CRM_DOMINIO", "1"})
            ToSaveList.Add(New String() {"vCMS_TabPromoLog._StepList", request.Log})
            ToSaveList.Add(New String() {"vCMS_TabPromoLog._JsonParams", JsonParam})
            ToSaveList.Add(New String() {"vCMS_TabPromoLog._CurrentStep", request.CurrentStep.ToString})
            ToSaveList.Add(New String() {"vCMS_TabPromoLog._Process", request.Type})
            WcfSch.saveDataField("PROMOLOG", "PROMOLOGMOD", "", ToSaveList.ToArray, request.UserSid, "", True)

        Catch ex As Exception
            Try
                System.IO.File.AppendAllText(ParamGrid.GUILogPath.TrimEnd("\"c) & "\LogWF_" & DateTime.Now.ToString("yyyy-MM-dd") & ".log", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "|" & ex.Message & vbCrLf)
            Catch ex2 As Exception

            End Try
        End Try

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Creates one NOTIFICATIONS record per entry in the semicolon-separated Destinatario. Each
    ''' record gets the same domain, title and JSON message, plus a timestamp in yyyy-MM-dd
    ''' HH:mm:ss. An empty entry, as after a trailing semicolon, still gets a record. Any exception
    ''' is swallowed, and NextStep1 is returned regardless.
    ''' </summary>
    Public Shared Function AddNotification(JsonParam As String, request As ActionsData.RequestData) As Integer
        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)
        Try
            Dim ParamGrid As New General.ParamGriglie(request.Cliente, request.Server, request.Url)
            Dim Gen As New General.General(ParamGrid)
            Gen.ConnectionString = ParamGrid.DataConn
            Gen.DataBase = CInt(ParamGrid.dbTypeData)
            Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
            Dim OggettoMex = ParseString(GetCustomParam(ParamDict, "Titolo"), request, "")
            Dim Contenuto = ParseString(GetCustomParam(ParamDict, "MessaggioJson"), request, "")
            Dim Recipients = ParseString(GetCustomParam(ParamDict, "Destinatario"), request, "")
            Dim Dominio = ParseString(GetCustomParam(ParamDict, "Dominio"), request, "")

            Dim WcfSch As New Wcf_WsClasses.Schede(request.Cliente, request.Server, request.Url)
            Dim ListRecipieint = Recipients.ToString.Split(";"c)
            For Each Dest In ListRecipieint
                Dim ToSaveList As New List(Of String())
                ToSaveList.Add(New String() {"vCRM_NOTIFICATIONS.CRM_DOMINIO", Dominio.ToString})
                ToSaveList.Add(New String() {"vCRM_NOTIFICATIONS._Recipient", Dest})
                ToSaveList.Add(New String() {"vCRM_NOTIFICATIONS._Title", OggettoMex.ToString})
                ToSaveList.Add(New String() {"vCRM_NOTIFICATIONS._JsonMessage", Contenuto.ToString})
                ToSaveList.Add(New String() {"vCRM_NOTIFICATIONS._DataNotifica", Now.ToString("yyyy-MM-dd HH:mm:ss")})
                Try
                    ' LinkJson is optional: if resolving it throws, the record is saved without a
                    ' link. It is resolved again for each recipient.
                    ToSaveList.Add(New String() {"vCRM_NOTIFICATIONS._Link", CStr(ParseString(GetCustomParam(ParamDict, "LinkJson"), request, ""))})
                Catch ex2 As Exception

                End Try
                WcfSch.saveDataField("NOTIFICATIONS", "NOTIFICATIONSMOD", "", ToSaveList.ToArray, request.UserSid, "WORKFLOW", True)
            Next

        Catch ex As Exception
        End Try

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Hands the resolved Recipients, Message and Type, together with the sender's UserSid, to
    ''' request.Parameters.SendMessageToUser.
    ''' </summary>
    Public Shared Function SendSignalRMessage(JsonParam As String, request As ActionsData.RequestData) As Integer

        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim userSid = request.UserSid

        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        Dim Recipients = ParseString(GetCustomParam(ParamDict, "Recipients"), request, "")
        Dim Message = ParseString(GetCustomParam(ParamDict, "Message"), request, "")
        Dim Type = ParseString(GetCustomParam(ParamDict, "Type"), request, "")

        request.Parameters.SendMessageToUser(userSid, Recipients, Message, Type)

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

    ''' <summary>
    ''' Blocks the running thread for the resolved Milliseconds. A non-numeric value throws
    ''' FormatException, and -1 makes Thread.Sleep wait indefinitely.
    ''' </summary>
    Public Shared Function Wait(JsonParam As String, request As ActionsData.RequestData) As Integer

        Dim StepsObj As Object = JsonConvert.DeserializeObject(JsonParam)

        Dim userSid = request.UserSid

        Dim ParamDict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(StepsObj("ParametriCustom"))
        Dim Milliseconds = ParseString(GetCustomParam(ParamDict, "Milliseconds"), request, "")
        System.Threading.Thread.Sleep(Integer.Parse(Milliseconds))

        Return CType(StepsObj("NextStep1"), Integer)
    End Function

End Class
