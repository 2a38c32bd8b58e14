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

    <Fact>
    Public Sub J33_DocumentByMailGoesWithThePdfAttached()
        For Each service In {"WcfDataManager", "WcfDatiInLingua"}
            Dim address As String = service.ToLower & "@j33.test"
            Dim opzioni As String = ",""opzioni"":{""smtpServer"":""127.0.0.1"",""mailFrom"":""ordini@localhost"",""mailTo"":""" & address & """,""mailCC"":"""",""mailCCN"":"""",""oggetto"":""Ordine ORD-4001""," &
                """messaggio"":""<p>In allegato</p>"",""aperturaMail"":"""",""chiusuraMail"":"""",""myUserSMTP"":""crm@localhost"",""myPswSMTP"":""crm-smtp""}}"
            'a sent mail answers the report it carried
            Dim report = CType(Result(service, "GetDocument", Document(Sid, 4001, 0, 1).TrimEnd("}"c) & opzioni, "GetReport"), Dictionary(Of String, Object))
            Assert.Equal("pdf", report("extension"))
            Dim mail As String = app.LastMail(address)
            Assert.Contains("Subject: Ordine ORD-4001", mail)
            Assert.Matches("content-type: application/pdf; name=ordine_\d+\.pdf\r\ncontent-transfer-encoding: base64\r\ncontent-disposition: attachment; filename=ordine_\d+\.pdf\r\n\r\n%PDF-", mail)
            Assert.Contains("(ORD-4001 | Vite M6 | 100 | 0.05) Tj", mail)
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
        Assert.Null(Result("WcfReportManager", "DeleteReportFile", "{""UserSID"":""sconosciuto"",""Path"":""" & file & """}"))
        Assert.True(IO.File.Exists(file))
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

    'An object not yet in Obj_GeoMap: its address is geocoded (stubs/WebApis through the proxy of web.config), stored,
    'and read from the table the next time whatever address comes; an address the service doesn't know stores nothing.
    <Fact>
    Public Sub J42_NewAddressGeocodedThenReadFromTheTable()
        Dim locate = Function(id As String, address As String) CType(js.DeserializeObject(CStr(Result("xmlgeolocation", "RetriveObjectLocalization",
            "{""UserSID"":""" & Sid & """,""TableObj"":""PUNTIVENDITA"",""IdObject"":""" & id & """,""Indirizzo"":""" & address & """}"))), Object())
        Dim place = CType(locate("4204", "Via Brera 10, Milano").Single(), Dictionary(Of String, Object))
        Assert.Equal({"4204", "45.4719", "9.1881", "Via Brera, 10, 20121 Milano MI, Italia"}, {place("IdObject"), place("Latitudine"), place("Longitudine"), place("Extra1")})
        Assert.Equal(place("Id"), CType(locate("4204", "Piazza del Colosseo 1, Roma").Single(), Dictionary(Of String, Object))("Id"))
        Assert.Empty(locate("4205", "Via che non esiste 99, Atlantide"))
        Assert.Contains("<IdObject>4206</IdObject><TableObject>PUNTIVENDITA</TableObject><Latitudine>45.4515</Latitudine><Longitudine>9.1695</Longitudine>",
            CStr(Result("xmlgeolocation", "RetriveObjectLocalizationDatatable", "{""UserSID"":""" & Sid & """,""TableObj"":""PUNTIVENDITA"",""IdObject"":""4206"",""Indirizzo"":""Alzaia Naviglio Grande 4, Milano""}")))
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

    'Waits up to a minute for what a run of the front end's hub (stubs/Gui) leaves.
    Private Shared Function Eventually(Of T As Class)(probe As Func(Of T)) As T
        For i As Integer = 1 To 300
            Dim found = probe()
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    'The end of the run whose workflow JSON names the marker, as the hub logs it (scope PROMOLOG): its status,
    'step list (one step a line) and the run's parameters with the variables its steps set.
    Private Function RunEnd(marker As String) As Dictionary(Of String, Object)
        Dim body As String = "{""UserSID"":""" & Sid & """,""Ambito"":""PROMOLOG"",""Fields"":[""vCMS_TabPromoLog._JsonParams"",""vCMS_TabPromoLog._StepList""]," &
            """Filter"":""AND vCMS_TabPromoLog._JsonParams LIKE ''%" & marker & "%''"",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":""""}"
        Dim row = Eventually(Function() CType(js.DeserializeObject(CStr(Result("WcfDatiInLingua", "GetDatiByFieldsJson", body))), Object()).Cast(Of Dictionary(Of String, Object)).FirstOrDefault())
        Assert.NotNull(row)
        Dim ended = CType(js.DeserializeObject(CStr(row("vCMS_TabPromoLog$_JsonParams"))), Dictionary(Of String, Object))
        ended("Steps") = CStr(row("vCMS_TabPromoLog$_StepList")).Replace(vbCrLf, " ").Trim()
        Return ended
    End Function

    'The names of the promo requests (RICHIESTEPROMO) with the key or name given.
    Private Function Requests(filter As String) As List(Of String)
        Dim body As String = "{""UserSID"":""" & Sid & """,""Ambito"":""RICHIESTEPROMO"",""Fields"":[""RICHIESTEPROMO.NOME""],""Filter"":""AND " & filter & """,""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":""""}"
        Return CType(js.DeserializeObject(CStr(Result("WcfDatiInLingua", "GetDatiByFieldsJson", body))), Object()).Cast(Of Dictionary(Of String, Object)).Select(Function(r) CStr(r("RICHIESTEPROMO$NOME"))).ToList()
    End Function

    Private Function Start(operation As String, codes As String, jsonParam As String) As Boolean
        Return CBool(Result("WcfPromozioni", operation, "{""UserSid"":""" & Sid & """,""JsonParam"":""" & jsonParam.Replace("""", "\""") & """,""ProcessCodes"":[" & codes & "]}"))
    End Function

    'The promos running at the date given (4001, process PRC4001) queued and handed to the hub, which runs
    'StartPromo (0), the process's steps 0-2 and the shared closing steps ClosePromo (99) and Close (100).
    <Fact>
    Public Sub J47_APromoRunsItsStepsThroughTheHub()
        Dim marker As String = "J47-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.True(Start("StartPromoWorkflow", """2030-06-15""", "{""Richiesta"":""" & marker & """}"))
        Dim ended = RunEnd(marker)
        Assert.Equal({"EndSuccessfully", "0 1 2 99 100 1000"}, {ended("Status"), ended("Steps")})
        'the discount is twice the process's Percentuale; the request it saved; the run's queued steps closed
        Dim params = CType(ended("Parameters"), Dictionary(Of String, Object))
        Assert.Equal(20.0, CDbl(params("Sconto")))
        Assert.Single(Requests("RICHIESTEPROMO.NOME = ''" & marker & " sconto 20''"))
        Dim runType As String = CType(params("ProcessArgsList"), Dictionary(Of String, Object)).Keys.Single()
        Assert.StartsWith("PROCESS_PRC4001_", runType)
        Assert.False(Runs("PRC4001").ContainsKey(runType))
    End Sub

    'Debug: the promos by CODICE whatever their dates (4002, PRC4002: points a tenth of Importo). A failing step
    'ends its run with the error, and the run's queued steps stay.
    <Fact>
    Public Sub J47_DebugRunEndsOnTheErrorOfAFailingStep()
        Dim marker As String = "J47-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.True(Start("StartPromoWorkflowDebug", """PROMO4002""", "{""Richiesta"":""" & marker & """,""Importo"":250}"))
        Assert.Equal("EndSuccessfully", RunEnd(marker)("Status"))
        Assert.Single(Requests("RICHIESTEPROMO.NOME = ''" & marker & " punti 25''"))
        Assert.True(Start("StartPromoWorkflowDebug", """PROMO4002""", "{""Richiesta"":""" & marker & "x"",""Importo"":""abc""}"))
        Dim failed = RunEnd(marker & "x")
        Assert.Equal({"EndOnError", "0 -1 [Cannot find column [abc].]"}, {failed("Status"), failed("Steps")})
        Assert.Empty(Requests("RICHIESTEPROMO.NOME LIKE ''" & marker & "x%''"))
        Dim runType As String = CType(CType(failed("Parameters"), Dictionary(Of String, Object))("ProcessArgsList"), Dictionary(Of String, Object)).Keys.Single()
        Assert.Equal(2, Runs("PRC4002")(runType).Count)
    End Sub

    <Fact>
    Public Sub J47_UnknownSidOrAJsonParamThatIsNoObjectGivesFalse()
        Assert.Equal(False, Result("WcfPromozioni", "StartPromoWorkflowDebug", "{""UserSid"":""sconosciuto"",""JsonParam"":""{}"",""ProcessCodes"":[""PROMO4002""]}"))
        'the steps are queued before JsonParam is read, and stay
        Assert.Equal(2, NewRun("StartPromoWorkflowDebug", """PROMO4002""", "PRC4002", "[1]", False).Count)
    End Sub

    'WFEVENTI: adding a RICHIESTEPROMO record starts promo CP4003 (PRC4003) with the event's parameters and the
    'record's key, in the background; its run renames the record. By codes: the promos by _CodPromo too.
    <Fact>
    Public Sub J47_SavingARecordStartsTheWorkflowsOfItsEvent()
        Dim key As String = CStr(Result("WcfDatiInLingua", "SaveData", "{""UserSID"":""" & Sid & """,""Ambito"":""RICHIESTEPROMO"",""Modulo"":""RICHIESTEPROMO"",""Chiave"":"""",""DataToSave"":[[""RICHIESTEPROMO.NOME"",""Richiesta buono""]],""SessionID"":""t""}"))
        Assert.True(CInt(key) > 4000, key)
        Dim named = Function(name As String) Eventually(Function() If(Requests("RICHIESTEPROMO.CRM_CHIAVETAB = ''" & key & "''").Single() = name, name, Nothing))
        Assert.Equal("richiesta buono", named("richiesta buono"))
        Assert.True(Start("StartPromoWorkflowByCodes", """CP4003""", "{""CrmChiavetab"":""" & key & """,""Origine"":""codice""}"))
        Assert.Equal("codice buono", named("codice buono"))
    End Sub

End Class
