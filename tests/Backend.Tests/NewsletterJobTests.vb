Imports System.Web.Script.Serialization

'Newsletter jobs J37-J40 and UX.DownloadFile (J35) through the program's start. The ops that read the
'core configuration (scopes, saved lists, domain trusts) are left to the tests after that merge.
<Collection("start")>
Public Class NewsletterJobTests

    ''' <summary>
    ''' Sent as UserSID in every body the tests build. J38 swaps it out with String.Replace to post
    ''' the same draft as a second user.
    ''' </summary>
    Private Const AdminSid As String = "7B805B7EC5B4480580164E21FA4388DF"
    ''' <summary>
    ''' xUnit injects this from the "start" collection, so all classes of that collection post to
    ''' one running program and see each other's rows. J39's comment relies on that when it takes
    ''' its rows to be ids 1 and 2.
    ''' </summary>
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' JavaScriptSerializer turns JSON objects into Dictionary(Of String, Object) and arrays into
    ''' Object(), which the typed For Each loops below cast from. It keeps the default
    ''' MaxJsonLength.
    ''' </summary>
    Private ReadOnly json As New JavaScriptSerializer

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'The "<operation>Result" of a WcfUXManager operation, after checking the call answered 200.
    Private Function Ux(operation As String, body As String) As Object
        ' Item1 is the HTTP status and Item2 the body text. The body is also the assert's message,
        ' so a failed call shows what the server answered.
        Dim r As Tuple(Of Integer, String) = app.Post("WcfUXManager", operation, body)
        Assert.True(r.Item1 = 200, r.Item2)
        ' The answer is a wrapper object whose one key is the operation name plus "Result"; for
        ' "InsertNewsletter" that is "InsertNewsletterResult". Indexing works by late binding on
        ' the Object that DeserializeObject returns. Many results are themselves JSON text, which
        ' Rows parses a second time.
        Return json.DeserializeObject(r.Item2)(operation & "Result")
    End Function

    'A Dictionary(Of String, String) result, as WCF writes it: [{"Key":…,"Value":…}].
    Private Function Pairs(result As Object) As Dictionary(Of String, String)
        ' Index assignment instead of Add means a repeated Key keeps its last Value instead of
        ' throwing. An empty array gives an empty dictionary.
        Dim d As New Dictionary(Of String, String)
        For Each p As Dictionary(Of String, Object) In result
            ' Each element is a {"Key":…,"Value":…} object. Both values are converted to String by
            ' late binding.
            d(p("Key")) = p("Value")
        Next
        Return d
    End Function

    Private Function Rows(text As String) As Object()
        ' The result is JSON held in a string, so it is parsed again here. This only works when
        ' the text is a JSON array; an object would fail the conversion to Object().
        Return json.DeserializeObject(text)
    End Function

    Private Function Newsletter(package As String, dataInvio As String, allegati As String, idBozza As String) As String
        ' Parts are joined with no escaping. Package, date and draft id go inside quotes, but
        ' allegati is spliced raw into LstAllegati, so callers pass items already quoted:
        ' """manca.pdf""" gives ["manca.pdf"] and "" gives []. MailContent carries a {[text+url]}
        ' link token, and IdList is fixed at 7.
        Return "{""UserSID"":""" & AdminSid & """,""Oggetto"":""Lancio"",""MailContent"":""<p>Vedi {[il sito+http://example.com/a]}</p>""," &
            """FromAddress"":""a@example.com"",""FromName"":""A"",""ReplyTo"":""r@example.com"",""DataInvio"":""" & dataInvio & """," &
            """Package"":""" & package & """,""IdList"":""7"",""Tipo"":"""",""CampoMail"":""[vANAG.EMAIL]"",""CampiExtra"":""""," &
            """Tracking"":true,""Prova"":false,""IdBozza"":""" & idBozza & """,""LstAllegati"":[" & allegati & "],""SingolaAnagrafica"":false," &
            """AmbitoAnagrafica"":"""",""CrmChiavetabAnagrafica"":"""",""NlAmico"":true,""NlUnsubscribe"":true,""NlFirma"":""Firma""}"
    End Function

    Private Function PackageDates() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Maps each package name to its row's Data text; a later row with the same Package
        ' overwrites an earlier one. J39 reads Data with Date.Parse.
        For Each r As Dictionary(Of String, Object) In Rows(Ux("GetNewsletterPackages", "{""UserSID"":""" & AdminSid & """}"))
            d(r("Package")) = r("Data")
        Next
        Return d
    End Function

    <Fact>
    Public Sub J37_SpecialFieldsAndTemplates()
        ' Each value of the Key/Value list is JSON text. For scope NLTEST, BARCODE holds an array
        ' of rows and BUTTON an empty array.
        Dim fields = Pairs(Ux("GetNewsletterSpecialFields", "{""UserSID"":""" & AdminSid & """,""Ambito"":""NLTEST""}"))
        Dim barcode As Dictionary(Of String, Object) = Rows(fields("BARCODE"))(0)
        Assert.Equal("Barcode", barcode("CODICE"))
        Assert.Equal("NLTEST", barcode("AMBITO"))
        Assert.Equal("[]", fields("BUTTON"))

        ' With Id 0 the call creates a template and answers its new id as text. The same call with
        ' that id updates the template in place and answers the same id again.
        Dim id As String = Ux("InsertNewsletterTemplate", "{""UserSID"":""" & AdminSid & """,""Id"":0,""Nome"":""NL test"",""Estendi"":1,""Html"":""<p>l'offerta</p>""}")
        Assert.True(CInt(id) > 0)
        ' The apostrophe in the HTML checks that the code comes back exactly as saved, with no
        ' quote doubled.
        Assert.Equal("<p>l'offerta</p>", Ux("GetNewsletterTemplateCode", "{""UserSID"":""" & AdminSid & """,""IdTemplate"":""" & id & """}"))
        Assert.Equal(id, Ux("InsertNewsletterTemplate", "{""UserSID"":""" & AdminSid & """,""Id"":" & id & ",""Nome"":""NL test"",""Estendi"":0,""Html"":""<p>v2</p>""}"))
        Assert.Equal("<p>v2</p>", Ux("GetNewsletterTemplateCode", "{""UserSID"":""" & AdminSid & """,""IdTemplate"":""" & id & """}"))
        'a record of a scope with no mail field has none
        Assert.Equal("[]", Ux("GetNewsletterCampiMail", "{""UserSID"":""" & AdminSid & """,""Ambito"":""CONTATTI"",""OnlyMailFields"":true,""CrmChiavetab"":""1""}"))
    End Sub

    <Fact>
    Public Sub J38_DraftIsSavedUpdatedReadAndDeleted()
        ' The body stops inside the IdBozza string, and each use closes it: with nothing, which
        ' saves a new draft, or with an id, which updates that draft. CampiExtra starts with a
        ' comma so that, joined to CampoMail, it reads "[vANAG.EMAIL],[vANAG.PEC]". The two
        ' attachments come back joined by "||".
        Dim draft As String = "{""UserSID"":""" & AdminSid & """,""Oggetto"":""Bozza d'estate"",""MailContent"":""<p>Ciao</p>"",""FromAddress"":""a@example.com""," &
            """FromName"":""A"",""ReplyTo"":"""",""DataInvio"":"""",""Package"":""NL-J38"",""IdList"":""3"",""Tipo"":"""",""CampoMail"":""[vANAG.EMAIL]""," &
            """CampiExtra"":"",[vANAG.PEC]"",""Tracking"":false,""Prova"":false,""LstAllegati"":[""a.pdf"",""b.pdf""],""Ambito"":""ANAG"",""IdTemplate"":""""," &
            """IdBozza"":"""
        Dim id As String = Ux("InsertNewsletterBozza", draft & """}")
        Dim saved As Dictionary(Of String, Object) = json.DeserializeObject(Ux("GetNewsletterBozza", "{""UserSID"":""" & AdminSid & """,""IdBozza"":""" & id & """}"))
        Assert.Equal("Bozza d'estate", saved("subj"))
        Assert.Equal("DRAFT", saved("status"))
        Assert.Equal("a.pdf||b.pdf", saved("allegato"))
        Assert.Equal("[vANAG.EMAIL],[vANAG.PEC]", saved("Campi"))

        Assert.Equal(id, Ux("InsertNewsletterBozza", draft.Replace("<p>Ciao</p>", "<p>Salve</p>") & id & """}"))
        saved = json.DeserializeObject(Ux("GetNewsletterBozza", "{""UserSID"":""" & AdminSid & """,""IdBozza"":""" & id & """}"))
        Assert.Equal("<p>Salve</p>", saved("message"))
        'a user of a domain with no NEWSLETTER trust in the admin's neither reads, saves nor deletes it
        Const OtherSid As String = "ACC00000000000000000000000000005"
        ' This calls app.Post directly because Ux would assert a 200; the other user's read
        ' answers 500.
        Assert.Equal(500, app.Post("WcfUXManager", "GetNewsletterBozza", "{""UserSID"":""" & OtherSid & """,""IdBozza"":""" & id & """}").Item1)
        ' The other user's save still answers 200, and its delete answers True, yet the admin then
        ' reads the same message. So neither a 200 nor True here proves that a row changed.
        Ux("InsertNewsletterBozza", draft.Replace(AdminSid, OtherSid).Replace("<p>Ciao</p>", "<p>Altra</p>") & id & """}")
        Assert.Equal(True, Ux("DeleteNewsletterBozza", "{""UserSID"":""" & OtherSid & """,""IdBozza"":""" & id & """}"))
        saved = json.DeserializeObject(Ux("GetNewsletterBozza", "{""UserSID"":""" & AdminSid & """,""IdBozza"":""" & id & """}"))
        Assert.Equal("<p>Salve</p>", saved("message"))

        Assert.Equal(True, Ux("DeleteNewsletterBozza", "{""UserSID"":""" & AdminSid & """,""IdBozza"":""" & id & """}"))
        ' Once deleted, the draft answers 500 to its own owner as well.
        Assert.Equal(500, app.Post("WcfUXManager", "GetNewsletterBozza", "{""UserSID"":""" & AdminSid & """,""IdBozza"":""" & id & """}").Item1)
    End Sub

    'The only test that writes NewsletterMessaggi (no op without the core tables answers its ids), so its rows are 1 and 2.
    <Fact>
    Public Sub J39_NewsletterIsQueuedRescheduledAndDeleted()
        ' The first newsletter has a send date and no attachments. The second has no date, an
        ' attachment that can't be found, and draft id 77: it answers a warning text, yet its
        ' package is still listed, dated 1/1/1900.
        Assert.Equal("OK", Ux("InsertNewsletter", Newsletter("NL-J39", "2030-01-02 10:30", "", "")))
        Assert.Equal("Attenzione: Impossibile recuperare tutti gli allegati", Ux("InsertNewsletter", Newsletter("NL-J39-B", "", """manca.pdf""", "77")))
        Dim packages = PackageDates()
        ' VB date literals are month/day, so this is 2 January 2030 10:30, the DataInvio that was
        ' sent.
        Assert.Equal(#1/2/2030 10:30:00 AM#, Date.Parse(packages("NL-J39")))
        Assert.Equal(#1/1/1900#, Date.Parse(packages("NL-J39-B")))

        ' Id "1" is the NL-J39 row, inserted first. After pausing and rescheduling it, its package
        ' reads the new date.
        Assert.Equal(True, Ux("SetNewsletterStatus", "{""UserSID"":""" & AdminSid & """,""Id"":""1"",""Status"":""PAUSED""}"))
        Assert.Equal(True, Ux("RescheduleNewsletter", "{""UserSID"":""" & AdminSid & """,""Id"":""1"",""NewDate"":""2031-03-04 08:00""}"))
        Assert.Equal(#3/4/2031 8:00:00 AM#, Date.Parse(PackageDates()("NL-J39")))
        ' Id "2" is the NL-J39-B row; deleting it drops its package from the list.
        Assert.Equal(True, Ux("DeleteNewsletter", "{""UserSID"":""" & AdminSid & """,""Id"":""2""}"))
        Assert.False(PackageDates().ContainsKey("NL-J39-B"))
    End Sub

    <Fact>
    Public Sub J40_StatisticsOfANewsletterWithoutDeliveries()
        Assert.Equal("[]", Ux("GetNewsletterErrors", "{""UserSID"":""" & AdminSid & """,""Id"":""424242""}"))
        ' Chart1 holds JSON rows of Codice and Num; Chart2 is an empty array.
        Dim charts = Pairs(Ux("GetNewsletterChartData", "{""UserSID"":""" & AdminSid & """,""Id"":""424242""}"))
        Dim counts As New Dictionary(Of String, String)
        For Each r As Dictionary(Of String, Object) In Rows(charts("Chart1"))
            counts(r("Codice")) = r("Num")
        Next
        ' The keys are sorted before comparing, so the order the server answers in doesn't matter.
        ' All four categories are present even without deliveries, each with count "0" compared as
        ' text.
        Assert.Equal(New String() {"Campo E-mail vuoto", "Disiscritti", "Inviate", "Restituito errore"}, counts.Keys.OrderBy(Function(k) k).ToArray())
        Assert.All(counts.Values, Sub(n) Assert.Equal("0", n))
        Assert.Equal("[]", charts("Chart2"))
    End Sub

    <Fact>
    Public Sub J35_DownloadOfFilesNotUploaded()
        ' A single id with no upload answers "". A comma list answers a JSON array, empty here
        ' even though one item isn't a number. An empty IdFile answers null, which deserializes to
        ' Nothing.
        Assert.Equal("", Ux("DownloadFile", "{""UserSID"":""" & AdminSid & """,""Ambito"":"""",""IdFile"":""424242""}"))
        Assert.Equal("[]", Ux("DownloadFile", "{""UserSID"":""" & AdminSid & """,""Ambito"":"""",""IdFile"":""424242,x""}"))
        Assert.Null(Ux("DownloadFile", "{""UserSID"":""" & AdminSid & """,""Ambito"":"""",""IdFile"":""""}"))
    End Sub

End Class
