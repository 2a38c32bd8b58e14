Imports System.Web.Script.Serialization

'Jobs J17-J19, J29 through the program's start, on the demo scope CONTATTI (grid 1) with the views,
'searches and grid tables of db/060_gridviews.sql: views 2001 (admin's private one),
'2002 (domain), 2009 (deleted by a test); 2101 and 2102 of db/111_gridviews_detail.sql (saved by a test).
<Collection("start")>
Public Class GridViewJobTests

    ''' <summary>
    ''' Admin session used by Result unless another sid, or Nothing for no session, is passed.
    ''' </summary>
    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' MaxJsonLength is raised so large view and toolbar texts are not refused by the serializer's
    ''' default limit.
    ''' </summary>
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        ' xUnit hands the shared "start" fixture in through this constructor, so views and
        ' searches saved here persist for later tests.
        app = fixture
    End Sub

    'POSTs {"UserSID":<sid>,<body>} (or the body alone when sid is Nothing) and answers the operation's result.
    Private Function Result(service As String, operation As String, body As String, Optional sid As String = Sid) As Object
        ' The JSON is assembled as text: with a sid, UserSID comes first and the body follows
        ' after a comma unless it is empty, so an empty body gives {"UserSID":"…"}; with Nothing
        ' only the body is wrapped in braces.
        Dim json As String = If(sid Is Nothing, "{" & body & "}", "{""UserSID"":""" & sid & """" & If(body = "", "", "," & body) & "}")
        Return app.Result(service, operation, json)
    End Function

    'The result, a JSON text, parsed.
    Private Function Json(service As String, operation As String, body As String) As Object
        Dim text As Object = Result(service, operation, body)
        ' Checking the type first makes a Nothing or non-text result fail with a clear message
        ' before parsing.
        Assert.IsType(Of String)(text)
        Return js.DeserializeObject(CStr(text))
    End Function

    Private Shared Function Rows(list As Object) As List(Of Dictionary(Of String, Object))
        ' Throws if the parsed JSON is not an array of objects.
        Return CType(list, Object()).Cast(Of Dictionary(Of String, Object)).ToList()
    End Function

    Private Shared Function Values(list As Object, name As String) As List(Of String)
        ' CStr turns numbers into text, which is why the tests compare ids and widths as strings
        ' such as "3" and "150".
        Return Rows(list).Select(Function(r) CStr(r(name))).ToList()
    End Function

    ''' <summary>
    ''' Body for GetGridACL: scope CONTATTI, empty category, domain 1.
    ''' </summary>
    Private Const Views As String = """Ambito"":""CONTATTI"",""Categoria"":"""",""Dominio"":""1"""

    <Fact>
    Public Sub J17_ViewsOwnersAndViewDetail()
        ' Both services must give the same view list and owner values.
        For Each service In {"WcfUXManager", "WcfUtil"}
            Dim list = Rows(Json(service, "GetGridACL", Views))
            ' Single also checks that view 2001 appears exactly once.
            Dim mine = list.Single(Function(v) CStr(v("id")) = "2001")
            Assert.Equal({"Vista privata admin", "3", "Admin Admin"}, {mine("Descrizione"), mine("Proprietario"), mine("NomeUtente")})
            Assert.Contains("2002", list.Select(Function(v) CStr(v("id"))))
            ' With an empty body only the SID is sent; the owner values come back in the order 3,
            ' 2, 1.
            Assert.Equal({"3", "2", "1"}, Values(Json(service, "GetValoriProprietario", ""), "valore"))
        Next
        Dim parts = Vista("WcfUXManager", "2001")
        ' The parts are parsed JSON held as Object, so indexing them by name relies on late
        ' binding.
        Assert.Equal({"Vista privata admin", "CONTATTI"}, {parts("ACL")("Descrizione"), parts("Griglia")("menugriglia")})
        Assert.Equal({"CONTATTI.EMAIL"}, Values(parts("ColumnACL"), "nomeColonna"))
        'CONTATTI.NOME is required (OBBLIGATORIA 'S'), so it is not offered.
        Assert.Equal({"CONTATTI.EMAIL", "CONTATTI.CITTA"}, Values(parts("CampiDisponibili"), "nomeColonna"))
        ' The display types and formats of WcfUXManager differ from those of WcfUtil below for the
        ' same view.
        Assert.Equal({"Griglia", "Mappa"}, Values(parts("TipoVisualizzazioni"), "DescWork"))
        Assert.Equal({"Griglia compatta"}, Values(parts("FormatoVisualizzazioni"), "Testo"))

        'The other service reads the view through its stored procedures.
        parts = Vista("WcfUtil", "2001")
        Assert.Equal({"Vista privata admin", "1", "Contatti"}, {parts("ACL")("Descrizione"), parts("ACL")("grInsert"), parts("Griglia")("testogriglia")})
        Assert.Equal({"Casella di spunta", "Data", "Numero", "Testo"}, Values(parts("TipoVisualizzazioni"), "Descrizione"))
        Assert.Equal({"Data breve", "Data e ora"}, Values(parts("FormatoVisualizzazioni"), "Testo"))
        ' Unlike WcfUXManager's single EMAIL column, WcfUtil lists NOME as well, with widths 150
        ' and 200.
        Assert.Equal({"CONTATTI.NOME", "CONTATTI.EMAIL"}, Values(parts("ColumnACL"), "fieldName"))
        Assert.Equal({"150", "200"}, Values(parts("ColumnACL"), "width"))
        Dim fields = Values(parts("CampiDisponibili"), "fieldName")
        Assert.Contains("NOME", fields)
        Assert.Contains("CITTA", fields)
        ' Griglia is cast so that its nested lists ACLList and PerfezionamentoList can be read by
        ' key.
        Dim grid = CType(parts("Griglia"), Dictionary(Of String, Object))
        Assert.Contains("Vista privata admin", Values(grid("ACLList"), "descrizione"))
        Assert.Contains("Contatti di Roma", Values(grid("PerfezionamentoList"), "descrizione"))
    End Sub

    'The parts of GetDatiVista of a view, each parsed.
    Private Function Vista(service As String, idAcl As String) As Dictionary(Of String, Object)
        ' GetDatiVista answers an array of Name/Value pairs whose Value is itself JSON text; each
        ' Value is parsed and keyed by its Name.
        Return Rows(Json(service, "GetDatiVista", """IdACL"":""" & idAcl & """,""Ambito"":""CONTATTI""")).ToDictionary(Function(p) CStr(p("Name")), Function(p) js.DeserializeObject(CStr(p("Value"))))
    End Function

    Private Function SaveBody(idAcl As String, descrizione As String, cols As String) As String
        ' Fixed settings: users "|1|", edit and export on, everything else off, owner type "3",
        ' owner user 1 of domain 1.
        Dim dett As String = "{""Descrizione"":""" & descrizione & """,""Categoria"":"""",""utenti"":""|1|"",""Standard"":""0"",""grInsert"":""0"",""grEdit"":""1"",""grDelete"":""0"",""grCestino"":""0"",""grEsporta"":""1"",""grReport"":""0"",""grMenu"":""0"",""grFiltro"":"""",""Proprietario"":""3"",""idDomini"":"""",""idUtente"":""1"",""CRM_DOMINIO"":""1"",""grPrint"":""0""}"
        ' ColACL and DettACL travel as JSON text inside the JSON body, so js.Serialize quotes and
        ' escapes them.
        Return """Ambito"":""CONTATTI"",""IdACL"":""" & idAcl & """,""ColACL"":" & js.Serialize(cols) & ",""DettACL"":" & js.Serialize(dett)
    End Function

    <Fact>
    Public Sub J17_SaveAViewReadItBackAndDeleteAView()
        ' One column, CITTA, width 90, second in sort order, visible.
        Dim body As String = SaveBody("2102", "Vista UT salvata", "[{""ID"":""CONTATTI.CITTA"",""width"":""90"",""sortOrder"":2,""visible"":true}]")
        ' The save answers the Boolean True, not text.
        Assert.Equal(True, Result("WcfUtil", "SaveACLChanges", body))
        Dim parts = Vista("WcfUtil", "2102")
        Assert.Equal({"Vista UT salvata", "1", "1"}, {parts("ACL")("Descrizione"), parts("ACL")("grEdit"), parts("ACL")("grEsporta")})
        ' The saved CITTA column comes back after NOME, which keeps its width of 150.
        Assert.Equal({"CONTATTI.NOME", "CONTATTI.CITTA"}, Values(parts("ColumnACL"), "fieldName"))
        Assert.Equal({"150", "90"}, Values(parts("ColumnACL"), "width"))
        Dim read As String = """Ambito"":""CONTATTI"",""IdAcl"":2102,""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":""1"""
        ' Reading the data through view 2102 with Key 1 gives a single row whose CITTA is Roma.
        Assert.Equal("Roma", Rows(Json("WcfDataManager", "GetDatiByAclJson", read)).Single()("CITTA"))

        'The UX save takes the owner type apart and the columns as its GetDatiVista gives them; it replaces them all.
        Dim cols As String = "[{""nomeColonna"":""CONTATTI.CITTA"",""visualNameColumn"":""Città"",""posizioneColonna"":""1"",""widthcol"":""90"",""tipovisua"":""1"",""visible"":""1"",""display"":""1"",""editable"":""0"",""filtro"":""0""}]"
        ' The owner type is given twice: "3" inside DettACL and "2" as a top-level member; the
        ' read-back below shows "2".
        Assert.Equal(True, Result("WcfUXManager", "SaveACLChanges", SaveBody("2101", "Vista UX salvata", cols) & ",""Proprietario"":""2"""))
        Dim acl = Vista("WcfUXManager", "2101")("ACL")
        Assert.Equal({"Vista UX salvata", "1", "2"}, {acl("Descrizione"), acl("grEdit"), acl("Proprietario")})
        ' The column's visualNameColumn is what WcfUtil reports as hdrText.
        Assert.Equal({"Città"}, Values(Vista("WcfUtil", "2101")("ColumnACL"), "hdrText"))

        ' Without a session the delete answers False and view 2009 is still listed.
        Assert.Equal(False, Result("WcfUXManager", "DeleteDettaglioACL", """IdACL"":""2009""", Nothing))
        Assert.Contains("2009", Values(Json("WcfUXManager", "GetGridACL", Views), "id"))
        ' With the admin session the same call answers True and removes it.
        Assert.Equal(True, Result("WcfUXManager", "DeleteDettaglioACL", """IdACL"":""2009"""))
        Assert.DoesNotContain("2009", Values(Json("WcfUXManager", "GetGridACL", Views), "id"))
    End Sub

    <Fact>
    Public Sub J17_UnknownScopeHasNoViews()
        For Each service In {"WcfUXManager", "WcfUtil"}
            ' An unknown scope answers Nothing from both services, not an empty list.
            Assert.Null(Result(service, "GetGridACL", """Ambito"":""NESSUNO"",""Categoria"":"""",""Dominio"":""1"""))
        Next
    End Sub

    <Fact>
    Public Sub J32_ImportIntoTheScopeOfTheViewNamedAsTheSheet()
        Dim file As String
        Using p As New OfficeOpenXml.ExcelPackage()
            ' The sheet's name matches the view "Clienti da Excel", and the import writes into
            ' that view's scope, MXCLIENTI.
            Dim sheet = p.Workbook.Worksheets.Add("Clienti da Excel")
            ' A title sits in A1, so the header row is row 2 and the data start at row 3.
            sheet.Cells(1, 1).Value = "Clienti"
            ' The header names CRM_CHIAVETAB, but the data row gives only two values.
            sheet.Cells("A2:C2").LoadFromArrays({New Object() {"Ragione sociale", "Città", "CRM_CHIAVETAB"}, New Object() {"Omega Srl", "Lecce"}})
            ' The workbook is sent base64-encoded in the File member.
            file = Convert.ToBase64String(p.GetAsByteArray())
        End Using
        Dim body As String = """DropdownField"":""VAL"",""ViewName"":""Clienti da Excel"",""File"":""" & file & """"
        Assert.Equal(True, Result("WcfUtil", "ImportExcel", body))
        Dim read As String = """Ambito"":""MXCLIENTI"",""Fields"":""MXCLIENTI.RAGSOC,MXCLIENTI.CITTA"",""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":"""""
        ' The imported row is read back through the fields of MXCLIENTI, found by RAGSOC.
        Assert.Equal("Lecce", Rows(Json("WcfDataManager", "GetDatiByFieldsJson", read)).Single(Function(r) CStr(r("RAGSOC")) = "Omega Srl")("CITTA"))
        ' The replace changes only ViewName, since the base64 file does not contain that text;
        ' with no view of that name the import answers False.
        Assert.Equal(False, Result("WcfUtil", "ImportExcel", body.Replace("Clienti da Excel", "Nessuna vista")))
    End Sub

    'The titles of the children of the toolbar group titled group.
    Private Shared Function Group(toolbar As Object, title As String) As List(Of String)
        ' Single also checks that exactly one group has the title.
        Dim g = Rows(toolbar).Single(Function(r) CStr(r("Title")) = title)
        Return Values(g("Children"), "Title")
    End Function

    ''' <summary>
    ''' Body shared by the grid and map toolbars: scope CONTATTI, grid 1.
    ''' </summary>
    Private Const Toolbar As String = """Ambito"":""CONTATTI"",""IdGriglia"":""1"",""VisuaTab"":""CONTATTI"",""VisuaSkd"":""CONTATTI"""

    <Fact>
    Public Sub J18_GridAndMapToolbars()
        Dim grid = Json("WcfUXManager", "GetGridToolbarUX", Toolbar)
        Dim actions = Group(grid, "Azioni")
        Assert.Contains("Nuovo", actions)
        Assert.Contains("Invia scheda", actions)
        ' The admin's Azioni include the entry titled for domain 1 and lack the one titled for
        ' user 99.
        Assert.Contains("Solo dominio 1", actions)
        Assert.DoesNotContain("Solo utente 99", actions)
        Assert.Contains("Vista privata admin", Group(grid, "Viste"))
        Assert.Contains("Vista privata admin", Group(grid, "Esporta"))
        Dim searches = Group(grid, "Filtra")
        Assert.Contains("Contatti attivi gridviews", searches)
        ' The search titled as another user's is not offered under Filtra.
        Assert.DoesNotContain("Ricerca altrui gridviews", searches)
        Assert.Contains("Lista gridviews", Group(grid, "Gestione Liste"))

        Dim map = Json("WcfUXManager", "GetMapToolbarUX", Toolbar)
        ' The map toolbar's Azioni hold exactly one child.
        Assert.Equal({"Around Me"}, Group(map, "Azioni"))
        Assert.Contains("Lista gridviews", Group(map, "Gestione Liste"))

        Dim ut = Json("WcfUtil", "GetGridToolbarUX", Toolbar)
        ' WcfUtil answers exactly these four groups in this order, with no Gestione Liste group.
        Assert.Equal({"Azioni", "Viste", "Esporta", "Filtra"}, Values(ut, "Title"))
    End Sub

    <Fact>
    Public Sub J19_ReadOnlyFieldsOfARecordByUser()
        Dim record As String = """Ambito"":""CONTATTI"",""Key"":""1"""
        ' A dictionary from bracketed field name to its read-only flag; for the admin every flag
        ' is False.
        Dim editable = CType(Json("WcfUXManager", "GetReadOnlyFieldsUX", record), Dictionary(Of String, Object))
        Assert.Contains("[CONTATTI.NOME]", editable.Keys)
        Assert.All(editable.Values, Sub(v) Assert.Equal(False, v))
        'gridviews.readonly (USER_READONLY 1) may change no field.
        Dim r = app.Post("WcfUXManager", "GetReadOnlyFieldsUX", "{""UserSID"":""GRV00000000000000000000000000001""," & record & "}")
        ' The reply carries the result as JSON text under GetReadOnlyFieldsUXResult, so it is
        ' parsed twice.
        Dim locked = CType(js.DeserializeObject(CStr(CType(js.DeserializeObject(r.Item2), Dictionary(Of String, Object))("GetReadOnlyFieldsUXResult"))), Dictionary(Of String, Object))
        ' Both callers get the same field set; the keys are sorted so their order does not matter.
        Assert.Equal(editable.Keys.OrderBy(Function(k) k), locked.Keys.OrderBy(Function(k) k))
        Assert.All(locked.Values, Sub(v) Assert.Equal(True, v))

        'The other service takes the fields of the form.
        Dim fields As String = """serializedFields"":" & js.Serialize("[{""fieldName"":""[CONTATTI.NOME]"",""TIPOLOGIA"":""1"",""TABELLA"":""CONTATTI""}]") & ",""recordKey"":""1"",""ambito"":""CONTATTI"",""dominioRecord"":""1"""
        ' The answer is compared as exact JSON text.
        Assert.Equal("{""[CONTATTI.NOME]"":false}", Result("WcfUtil", "GetReadOnlyFieldsUX", fields))
        Assert.Equal("{""[CONTATTI.NOME]"":true}", Result("WcfUtil", "GetReadOnlyFieldsUX", fields, "GRV00000000000000000000000000001"))

        'domain 3 may update the records of domain 2 (CONTATTI 5) without conditions.
        Dim foreign = CType(js.DeserializeObject(CStr(Result("WcfUXManager", "GetReadOnlyFieldsUX", """Ambito"":""CONTATTI"",""Key"":""5""", "GRV00000000000000000000000000003"))), Dictionary(Of String, Object))
        Assert.Equal(editable.Keys.OrderBy(Function(k) k), foreign.Keys.OrderBy(Function(k) k))
        Assert.All(foreign.Values, Sub(v) Assert.Equal(False, v))
    End Sub

    'The saved searches and lists of CONTATTI the admin sees, by name.
    Private Function Searches() As Dictionary(Of String, Dictionary(Of String, Object))
        ' ToDictionary throws on duplicate names, so each search name must be unique in the scope.
        Return Rows(Json("WcfUXManager", "GetGridSearches", """Ambito"":""CONTATTI""")).ToDictionary(Function(r) CStr(r("NomeRicerca")))
    End Function

    Private Shared Function Save(typeRic As Integer, name As String, filtroGriglia As String) As String
        ' TypeRic is sent as a number and Id "0" for a new search; filtroGriglia goes into a JSON
        ' string literal as it is, so it may hold single quotes but no double quotes.
        Return """Ambito"":""CONTATTI"",""Id"":""0"",""TypeRic"":" & typeRic & ",""NomeRicerca"":""" & name & """,""DescRicerca"":""test"",""ListaDomini"":"""",""Estendi"":0,""FiltroGriglia"":""" & filtroGriglia & """,""StringaParam"":"""""
    End Function

    <Fact>
    Public Sub J29_SaveAListToggleItsRecordsAndDeleteIt()
        'A list (TypeRic 0) keeps the keys the grid gives with the filter in an XML file under GUIRicPath.
        Assert.Equal(True, Result("WcfUXManager", "SaveSearchChanges", Save(0, "Lista test gridviews", "AND CONTATTI.PRIVACY = 1")))
        Dim list = Searches()("Lista test gridviews")
        ' TypeRic comes back as the integer 0.
        Assert.Equal(0, list("TypeRic"))
        Dim id As String = CStr(list("Id"))
        ' Records 1 and 3 match the filter, answered as an array of key strings.
        Assert.Equal({"1", "3"}, Result("WcfUXManager", "GetRicercaConsolidata", """Id"":""" & id & """"))
        Dim toggle As String = """IdList"":""" & id & """,""IdRow"":"
        ' Adding 2 and 3 appends only 2, since 3 is already kept: 1, 3, 2.
        Assert.Equal({"1", "3", "2"}, Result("WcfUXManager", "ToggleInRicercaConsolidata", toggle & """2,3"",""Add"":""true"""))
        ' Removing 1 leaves 3, 2 in their order.
        Assert.Equal({"3", "2"}, Result("WcfUXManager", "ToggleInRicercaConsolidata", toggle & """1"",""Add"":""false"""))

        'only its owner deletes it
        Assert.Equal(True, Result("WcfUXManager", "DeleteDettaglioSearch", """Id"":""" & id & """", "ACC00000000000000000000000000005"))
        Assert.Contains("Lista test gridviews", Searches().Keys)
        Assert.Equal(True, Result("WcfUXManager", "DeleteDettaglioSearch", """Id"":""" & id & """"))
        Assert.DoesNotContain("Lista test gridviews", Searches().Keys)
    End Sub

    <Fact>
    Public Sub J29_SaveASearchAndReadTheFieldsOfASearch()
        Assert.Equal(True, Result("WcfUXManager", "SaveSearchChanges", Save(1, "Ricerca test gridviews", "AND CONTATTI.CITTA = 'Roma'")))
        Dim seen = Searches()
        ' A search, unlike a list, reads back TypeRic 1.
        Assert.Equal(1, seen("Ricerca test gridviews")("TypeRic"))
        Assert.Contains("Contatti attivi gridviews", seen.Keys)
        Assert.DoesNotContain("Ricerca altrui gridviews", seen.Keys)

        ' Id of a search already present in the scope, not one saved here.
        Dim id As String = CStr(seen("Per settore e fatturato gridviews")("Id"))
        ' Both services must describe its fields the same way.
        For Each service In {"WcfDataManager", "WcfDatiInLingua"}
            Dim fields = Rows(Json(service, "GetDatiRicercaJson", """Ambito"":""CONTATTI"",""IdRicerca"":" & id))
            Assert.Equal({"VGRIDVIEWS_RICERCA.SETTORE", "VGRIDVIEWS_RICERCA.FATTURATO"}, fields.Select(Function(f) CStr(f("chiave"))))
            Assert.Equal({"textbox", "numeric"}, fields.Select(Function(f) CStr(f("tipo"))))
            ' Only the numeric field carries a currency sign.
            Assert.Equal({"", "€"}, fields.Select(Function(f) CStr(f("currency"))))
        Next
    End Sub

End Class
