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
        Return app.Result(service, operation, body, resultName)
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
            Dim pdf As String = Latin1(CType(report("file"), Object()).Select(Function(b) CByte(b)))
            Assert.Contains("Vite M6", pdf)
            Assert.Contains("Dado M6", pdf)
            Assert.DoesNotContain("Rondella", pdf)
        Next
    End Sub

    <Fact>
    Public Sub J33_NoDocumentAsCsvOrByMailWithoutOptions()
        For Each service In {"WcfDataManager", "WcfDatiInLingua"}
            Assert.Null(Result(service, "GetDocument", Document(Sid, 4001, 1, 0), "GetReport"))
            Assert.Null(Result(service, "GetDocument", Document(Sid, 4001, 0, 1), "GetReport"))
        Next
    End Sub

    Private Shared Function Export(sid As String, idReport As String, myFilter As String, dir As String, type As Integer, Optional dt As String = Nothing) As String
        Return "{""UserSID"":""" & sid & """,""idReport"":""" & idReport & """,""myFilter"":""" & myFilter & """,""path"":""" & dir & """,""fileName"":""pv"",""type"":" & type & If(dt Is Nothing, "", ",""dt"":" & dt) & "}"
    End Function

    'Splits "<full path>;#<base64>" into the path and the file's text, and checks the file was deleted.
    Private Shared Function Exported(result As Object, expectedPath As String) As String
        Dim parts As String() = CStr(result).Split({";#"}, 2, StringSplitOptions.None)
        Assert.Equal(expectedPath, parts(0))
        Assert.False(IO.File.Exists(parts(0)))
        Return Encoding.UTF8.GetString(Convert.FromBase64String(parts(1)))
    End Function

    <Fact>
    Public Sub J34_CrystalReportOfTheScopeDataWithItsParameters()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "reports-" & Guid.NewGuid.ToString("N")) & "/"
        'report RPT4001: shops of Milan of the caller's domain (4004 is of domain 2), fields NOME and INDIRIZZO
        Dim text As String = Exported(Result("WcfReportManager", "GetReportById", Export(Sid, "RPT4001", "", dir, 9)), dir & "pv.txt")
        Assert.Contains("Punti vendita di Milano", text)
        Assert.Contains("Negozio Duomo", text)
        Assert.Contains("Alzaia Naviglio Grande 4", text)
        Assert.DoesNotContain("Negozio Brera", text)
        'the caller's filter is added to the report's
        Dim xls As String = Exported(Result("WcfReportManager", "GetReportById", Export(Sid, "RPT4001", " AND PUNTIVENDITA.NOME LIKE ''%Navigli%''", dir, 4)), dir & "pv.xls")
        Assert.Contains("Negozio Navigli", xls)
        Assert.DoesNotContain("Negozio Duomo", xls)
        'the caller's own rows: columns without a table (no dot) are dropped
        Dim t As New DataTable("Righe")
        t.Columns.Add("PV.NOME")
        t.Columns.Add("CODICE")
        t.Rows.Add("Chiosco Stazione", "X1")
        Dim ms As New IO.MemoryStream()
        Call New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(DataTable)).WriteObject(ms, t)
        Dim own As String = Exported(Result("WcfReportManager", "GetReportByIdWithDatatable", Export(Sid, "RPT4001", "", dir, 9, Encoding.UTF8.GetString(ms.ToArray()))), dir & "pv.txt")
        Assert.Contains("Chiosco Stazione", own)
        Assert.DoesNotContain("X1", own)
        'DeleteReportFile deletes a file the caller names
        Dim file As String = dir & "old.pdf"
        IO.File.WriteAllText(file, "x")
        Assert.Equal("", Result("WcfReportManager", "DeleteReportFile", "{""UserSID"":""" & Sid & """,""Path"":""" & file & """}"))
        Assert.False(IO.File.Exists(file))
        IO.Directory.Delete(dir)
    End Sub

    <Fact>
    Public Sub J34_UnknownReportOrSidAnswersTheFailedStep()
        Dim dir As String = IO.Path.GetTempPath()
        Assert.StartsWith("ERR 1: ", CStr(Result("WcfReportManager", "GetReportById", Export(Sid, "NESSUNO", "", dir, 5))))
        Assert.StartsWith("ERR 1: ", CStr(Result("WcfReportManager", "GetReportById", Export("sconosciuto", "RPT4001", "", dir, 5))))
    End Sub

    'The stored position of shop 4001 in Obj_GeoMap: found there, so no geocoding service is asked.
    <Fact>
    Public Sub J42_CachedAddressPositionOfAnObject()
        Dim body As String = """TableObj"":""PUNTIVENDITA"",""IdObject"":""4001"",""Indirizzo"":"""""
        Dim rows = CType(js.DeserializeObject(CStr(Result("xmlgeolocation", "RetriveObjectLocalization", "{""UserSID"":""" & Sid & """," & body & "}"))), Object())
        Dim place = CType(rows.Single(), Dictionary(Of String, Object))
        Assert.Equal({"4001", "PUNTIVENDITA", "45.4641", "9.1919"}, {place("IdObject"), place("TableObject"), place("Latitudine"), place("Longitudine")})
        Assert.Contains("<Latitudine>45.4641</Latitudine>", CStr(Result("xmlgeolocation", "RetriveObjectLocalizationDatatable", "{""UserSID"":""" & Sid & """," & body & "}")))
        Assert.Null(Result("xmlgeolocation", "RetriveObjectLocalization", "{""UserSID"":""sconosciuto""," & body & "}"))
    End Sub

    Private Shared Function Around(lat As Double, lng As Double, range As Integer) As String
        Return "{""UserSID"":""" & Sid & """,""ambito"":""PUNTIVENDITA"",""myLat"":" & lat & ",""myLng"":" & lng & ",""range"":" & range & "}"
    End Function

    'Shops 4001 (Duomo) and 4002 (Navigli) are about 2 km from the centre of Milan, 4003 in Rome about 480 km away.
    <Fact>
    Public Sub J43_ObjectsInRangeTheirCoordinatesAndTheMapMarkers()
        Assert.Equal("'4001','4002'|NEGOZIO,NEGOZIO", Result("xmlgeolocation", "GetResultsInRangeNoXml", Around(45.46, 9.19, 10)))
        Assert.Equal("'4001','4002','4003'|NEGOZIO,NEGOZIO,NEGOZIO", Result("xmlgeolocation", "GetResultsInRangeNoXml", Around(45.46, 9.19, 500)))
        Assert.Equal("0|X", Result("xmlgeolocation", "GetResultsInRangeNoXml", Around(44.4, 8.9, 10)))
        Dim xml As String = Latin1(CType(Result("xmlgeolocation", "GetResultsInRange", Around(45.46, 9.19, 10)), Object()).Select(Function(b) CByte(b)))
        Assert.Equal("<CHIAVI Elenco=""'4001','4002'"" />", xml)
        Dim coord As String = CStr(Result("xmlgeolocation", "GetCoordinate", "{""UserSID"":""" & Sid & """,""ambito"":""PUNTIVENDITA"",""Chiave"":""4001"",""Type"":""NEGOZIO""}"))
        Assert.Contains("<Lat>45.4641</Lat><Lon>9.1919</Lon>", coord)
        'markers of the scope's records of the caller's domain (4004 is of domain 2), then only those in range
        Dim map = Function(lat As Double, lng As Double) "{""UserSID"":""" & Sid & """,""Ambito"":""PUNTIVENDITA"",""IdSearches"":[],""Filtro"":"""",""Lat"":" & lat & ",""Lng"":" & lng & ",""Range"":10}"
        Dim all As String = CStr(Result("xmlgeolocation", "GetMapXmlData", map(0, 0)))
        Assert.Contains("<marker ragionesociale=""Negozio Duomo&lt;br&gt;"" name=""Piazza del Duomo 1 Milano"" codice=""4001"" scala=""1""  lat=""45.4641"" lng=""9.1919"" />", all)
        Assert.Contains("codice=""4003""", all)
        Assert.DoesNotContain("codice=""4004""", all)
        Dim near As String = CStr(Result("xmlgeolocation", "GetMapXmlData", map(45.46, 9.19)))
        Assert.Contains("codice=""4002""", near)
        Assert.DoesNotContain("codice=""4003""", near)
    End Sub

    'The queued steps (scope QUEUESTEPS) of the runs of a process, by run (Type), read through the program.
    Private Function Runs(process As String) As Dictionary(Of String, List(Of Dictionary(Of String, Object)))
        Dim body As String = "{""UserSID"":""" & Sid & """,""Ambito"":""QUEUESTEPS"",""Fields"":[""vCRM_QUEUE_STEPS.Type"",""vCRM_QUEUE_STEPS.Step"",""vCRM_QUEUE_STEPS.Classe"",""vCRM_QUEUE_STEPS.Operazione"",""vCRM_QUEUE_STEPS.Parametri""]," &
            """Filter"":""AND vCRM_QUEUE_STEPS.Type LIKE ''PROCESS_" & process & "_%''"",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":""""}"
        Dim rows = CType(js.DeserializeObject(CStr(Result("WcfDatiInLingua", "GetDatiByFieldsJson", body))), Object())
        Return rows.Cast(Of Dictionary(Of String, Object)).GroupBy(Function(r) CStr(r("vCRM_QUEUE_STEPS$Type"))).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
    End Function

    'Starts a workflow and answers the steps of the one new run of the process.
    Private Function NewRun(operation As String, codes As String, process As String, Optional jsonParam As String = "{}", Optional started As Boolean = True) As List(Of Dictionary(Of String, Object))
        Dim before = Runs(process).Keys.ToList()
        Dim body As String = "{""UserSid"":""" & Sid & """,""JsonParam"":""" & jsonParam & """,""ProcessCodes"":[" & codes & "]}"
        Assert.Equal(started, Result("WcfPromozioni", operation, body))
        Return Runs(process).Where(Function(r) Not before.Contains(r.Key)).Single().Value
    End Function

    <Fact>
    Public Sub J47_PromoWorkflowsQueueTheStepsOfEachPromosProcess()
        'plain: the promos running at the date given first (4001 in June 2030 on process PRC4001, two steps)
        Dim run = NewRun("StartPromoWorkflow", """2030-06-15""", "PRC4001")
        Assert.Equal({"1", "2"}, run.Select(Function(r) CStr(r("vCRM_QUEUE_STEPS$Step"))))
        Assert.Equal({"StartPromo", "ClosePromo"}, run.Select(Function(r) CStr(r("vCRM_QUEUE_STEPS$Operazione"))))
        Assert.Equal("PROMO", run(0)("vCRM_QUEUE_STEPS$Classe"))
        'Parametri: a JSON array holding the step's JSON; lookup values keep the text before ";"
        Dim stepJson = CType(js.DeserializeObject(CStr(CType(js.DeserializeObject(CStr(run(0)("vCRM_QUEUE_STEPS$Parametri"))), Object())(0))), Dictionary(Of String, Object))
        Assert.Equal({"StartPromo", "CONTATTI", "{""Sconto"":10}", "2"}, {stepJson("Metodo"), stepJson("Ambito"), stepJson("ParametriCustom"), CStr(stepJson("NextStep1"))})
        'debug: the promos by CODICE whatever their dates; by codes: by _CodPromo too
        Assert.Equal("StartPromo", NewRun("StartPromoWorkflowDebug", """PROMO4002""", "PRC4002").Single()("vCRM_QUEUE_STEPS$Operazione"))
        Assert.Equal("1", NewRun("StartPromoWorkflowByCodes", """CP4003""", "PRC4003").Single()("vCRM_QUEUE_STEPS$Step"))
    End Sub

    <Fact>
    Public Sub J47_UnknownSidOrAJsonParamThatIsNoObjectGivesFalse()
        Assert.Equal(False, Result("WcfPromozioni", "StartPromoWorkflowDebug", "{""UserSid"":""sconosciuto"",""JsonParam"":""{}"",""ProcessCodes"":[""PROMO4002""]}"))
        'the steps are queued before JsonParam is read, and stay
        Assert.Single(NewRun("StartPromoWorkflowDebug", """PROMO4002""", "PRC4002", "[1]", False))
    End Sub

    'WFEVENTI: adding a RICHIESTEPROMO record starts promo CP4003 (process PRC4003), in the background.
    <Fact>
    Public Sub J47_SavingARecordStartsTheWorkflowsOfItsEvent()
        Dim before = Runs("PRC4003").Keys.ToList()
        Dim key As String = CStr(Result("WcfDatiInLingua", "SaveData", "{""UserSID"":""" & Sid & """,""Ambito"":""RICHIESTEPROMO"",""Modulo"":""RICHIESTEPROMO"",""Chiave"":"""",""DataToSave"":[[""RICHIESTEPROMO.NOME"",""Richiesta buono""]],""SessionID"":""t""}"))
        Assert.True(CInt(key) > 4000, key)
        Dim started As List(Of String) = Nothing
        For i As Integer = 1 To 50
            started = Runs("PRC4003").Keys.Except(before).ToList()
            If started.Count > 0 Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Single(started)
    End Sub

End Class
