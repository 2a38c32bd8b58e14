Imports System.Web.Script.Serialization

'Form layout job (J14) through the program's start, on the rows of db/090_scheda.sql (ids 5000-5999).
<Collection("start")>
Public Class SchedaJobTests

    ''' <summary>
    ''' Session id sent as UserSID in every call here. The tests expect the services to accept it,
    ''' while "sconosciuto" gets Nothing back.
    ''' </summary>
    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    ''' <summary>
    ''' The same fixture instance is shared by every class in the "start" collection, so all calls
    ''' go through one running start.
    ''' </summary>
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' Parses the JSON strings that the UX services return as elements of their result arrays.
    ''' </summary>
    Private ReadOnly js As New JavaScriptSerializer

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    Private Function Scheda(service As String, operation As String, sid As String, modulo As String, tipo As Integer) As Object()
        Return CType(app.Result(service, operation, "{""UserSID"":""" & sid & """,""Modulo"":""" & modulo & """,""tipo"":" & tipo & "}"), Object())
    End Function

    <Fact>
    Public Sub J14_FormOfContattiIsItsHeaderAndModulesWithTheirFieldFunctions()
        'UX: JSON modules {Html, Js}; tipo 0 (UX) and 2 (Domain) find no own rows and fall back to 0/0/0.
        For Each op In {"GetHtmlScheda", "GetHtmlSchedaUX"}
            ' Both values must give the same modules, since neither has rows of its own and both
            ' fall back.
            For Each tipo In {0, 2}
                ' Each element is itself a JSON string, deserialized into a dictionary with the
                ' keys Html and Js.
                Dim modules = Scheda("WcfUXManager", op, Sid, "CONTATTI", tipo).Select(Function(m) CType(js.DeserializeObject(CStr(m)), Dictionary(Of String, Object))).ToList()
                ' Single fails on zero or on several matches, so a duplicated header module is
                ' caught as well.
                Dim header = modules.Single(Function(m) CStr(m("Html")).Contains("data-file=""SKD5001_TESTATA"""))
                Assert.StartsWith("<div class=""skd-header"" data-file=""SKD5001_TESTATA"" data-title=""Contatto""><label for=""NOME"">", CStr(header("Html")))
                ' Js is still an unparsed JSON string; the header has no field functions, so it is
                ' an empty array.
                Assert.Equal("[]", header("Js"))
                Dim recapiti = modules.Single(Function(m) CStr(m("Html")).Contains("data-file=""SKD5002_RECAPITI"""))
                Assert.StartsWith("<div class=""skd-module""", CStr(recapiti("Html")))
                ' The module order of the answer matters: the header must come before the RECAPITI
                ' module.
                Assert.True(modules.IndexOf(header) < modules.IndexOf(recapiti))
                ' Only the first field function is checked; Js is parsed as an array and its
                ' element 0 read as a dictionary.
                Dim f = CType(CType(js.DeserializeObject(CStr(recapiti("Js"))), Object())(0), Dictionary(Of String, Object))
                Assert.Equal({"EMAIL", "change", "emailMinuscola", "function emailMinuscola(el) { el.value = el.value.toLowerCase(); }"},
                             {f("IdCampo"), f("Evento"), f("NomeFunzione"), f("CodiceFunzione")})
            Next
        Next
        'UT: the HTML strings of the 0/0/0 rows for tipo 0; no fall-back for a domain without rows.
        For Each op In {"GetHtmlScheda", "GetHtmlSchedaUX"}
            ' WcfUtil answers plain HTML strings rather than JSON modules; Cast(Of String) throws
            ' if any element is not a string.
            Dim html = Scheda("WcfUtil", op, Sid, "CONTATTI", 0).Cast(Of String)().ToList()
            Assert.Contains("<div class=""skd-module"" data-file=""SKD5002_RECAPITI"" data-title=""Recapiti""><label for=""EMAIL"">E-mail</label><input id=""EMAIL"" type=""email""/><label for=""CITTA"">Città</label><input id=""CITTA"" type=""text""/></div>", html)
            ' For tipo 2 the whole result is Nothing, not an empty array.
            Assert.Null(Scheda("WcfUtil", op, Sid, "CONTATTI", 2))
        Next
    End Sub

    <Fact>
    Public Sub J14_NoFormForAnUnknownModuleGroup()
        ' Both services must answer Nothing, not an empty list, for a module group with no rows.
        For Each service In {"WcfUXManager", "WcfUtil"}
            Assert.Null(Scheda(service, "GetHtmlScheda", Sid, "SCONOSCIUTO", 0))
        Next
    End Sub

    'DIL.getHtmlScheda: logged in at the front end (stubs/Gui at GUIAppURL), its form EVENTIMOD of TabEventi record 13.
    <Fact>
    Public Sub J14_GetHtmlSchedaIsTheFrontEndsFormOfTheRecord()
        ' An empty path is sent; the result is a whole HTML page, checked only for the form and
        ' two field values.
        Dim page = CStr(app.Result("WcfDatiInLingua", "getHtmlScheda", "{""UserSID"":""" & Sid & """,""path"":""""}"))
        Assert.Contains("<form id=""EVENTIMOD""", page)
        Assert.Contains("name=""TITOLO"" value=""Fiera del mobile""", page)
        Assert.Contains("name=""DATAEVENTO"" value=""2030-04-08 09:30:00""", page)
        ' An unknown session gets Nothing instead of a page.
        Assert.Null(app.Result("WcfDatiInLingua", "getHtmlScheda", "{""UserSID"":""sconosciuto"",""path"":""""}"))
    End Sub

End Class
