Imports System.Web.Script.Serialization

'Jobs J10-J13, J16, J20-J22, J29 through the program's start, on the demo scope CONTATTI of db/010_core.sql:
'contacts 1-3 of domain 1, 4 deleted (ELIMINATO), 5 of domain 2.
<Collection("start")>
Public Class CoreJobTests

    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' Dataset answers can pass the serializer's default limit of 2,097,152 characters, which would
    ''' make DeserializeObject throw.
    ''' </summary>
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'POSTs {"UserSID":<admin>,<body>} and answers the operation's result (Nothing for null).
    Private Function Result(service As String, operation As String, body As String, Optional sid As String = Sid) As Object
        ' body is a list of JSON members without braces, pasted in as is. An empty body sends the
        ' SID alone.
        Return app.Result(service, operation, "{""UserSID"":""" & sid & """" & If(body = "", "", "," & body) & "}")
    End Function

    'The result, a JSON text, parsed.
    Private Function Json(service As String, operation As String, body As String) As Object
        Dim text As Object = Result(service, operation, body)
        ' Fails the test when the service answered null or a non-text value, before parsing.
        Assert.IsType(Of String)(text)
        Return js.DeserializeObject(CStr(text))
    End Function

    'The rows of a JSON list of records, by their key CRM_CHIAVETAB.
    Private Shared Function ByKey(rows As Object) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim d As New Dictionary(Of String, Dictionary(Of String, Object))
        For Each row As Dictionary(Of String, Object) In CType(rows, Object())
            ' Add throws on a repeated key, so the helper also asserts that each record appears
            ' once.
            d.Add(CStr(row("CRM_CHIAVETAB")), row)
        Next
        Return d
    End Function

    Private Shared Function Values(rows As Object, name As String) As List(Of String)
        ' CStr turns numbers into their text, so keys and ids compare as strings whatever JSON
        ' type the service used.
        Return CType(rows, Object()).Select(Function(r) CStr(CType(r, Dictionary(Of String, Object))(name))).ToList()
    End Function

    <Fact>
    Public Sub J10_ScopeGridModuleKeyAndNewCounter()
        Assert.Contains("CONTATTI", Values(Json("WcfUXManager", "GetAmbiti", ""), "CodiceAmbito"))
        Assert.Equal("CONTATTI", Result("WcfUXManager", "GetModuloByAmbito", """Ambito"":""CONTATTI"""))
        Assert.Equal("CONTATTI", Result("WcfUtil", "GetModuloByAmbito", """Ambito"":""CONTATTI"""))
        Dim byScope = CType(Json("WcfUXManager", "GetDatiByAmbitoOrGriglia", """Ambito"":""CONTATTI"",""IdGriglia"":"""""), Dictionary(Of String, Object))
        ' Both lookups, by scope and by grid 1, lead to the same scope.
        Assert.Equal({"1", "CONTATTI", "CONTATTI", "1"}, {byScope("Id"), byScope("Ambito"), byScope("Modulo"), byScope("Trust")})
        Dim byGrid = CType(Json("WcfUtil", "GetDatiByAmbitoOrGriglia", """Ambito"":"""",""IdGriglia"":""1"""), Dictionary(Of String, Object))
        Assert.Equal("CONTATTI", byGrid("Ambito"))
        Assert.Equal("CRM_CHIAVETAB", Result("WcfDataManager", "GetChiaveAmbito", """Ambito"":""CONTATTI"""))
        Assert.Equal("CRM_CHIAVETAB", Result("WcfDatiInLingua", "GetChiaveAmbito", """Ambito"":""CONTATTI"""))
        ' The seed uses keys 1 to 5, so any new counter is above 5. The exact value depends on
        ' earlier calls, so only the step of one per call is checked.
        Dim first As Integer = CInt(Result("WcfDatiInLingua", "GetNewCounter", """Ambito"":""CONTATTI"""))
        Assert.True(first > 5)
        Assert.Equal(first + 1, CInt(Result("WcfDatiInLingua", "GetNewCounter", """Ambito"":""CONTATTI""")))
    End Sub

    <Fact>
    Public Sub J10_UnknownSidGivesFalseOnUxAndNothingElsewhere()
        ' The UX service answers the text "False", not a boolean, while the other services answer
        ' null.
        Assert.Equal("False", Result("WcfUXManager", "GetModuloByAmbito", """Ambito"":""CONTATTI""", "sconosciuto"))
        Assert.Null(Result("WcfDataManager", "GetChiaveAmbito", """Ambito"":""CONTATTI""", "sconosciuto"))
        Assert.Null(Result("WcfDatiInLingua", "GetNewCounter", """Ambito"":""CONTATTI""", "sconosciuto"))
    End Sub

    <Fact>
    Public Sub J11_FieldsOfTheScopeByTypeAllAndMatrixChildren()
        For Each service In {"WcfUXManager", "WcfUtil"}
            ' Types is a comma list: 1 and 4 leave out the matrix field TELEFONI, which type 2
            ' brings in at 542.
            Dim plain = Json(service, "GetAttributiByAmbito", """ambito"":""CONTATTI"",""Types"":""1,4""")
            Dim fields As List(Of String) = Values(plain, "fieldName")
            Assert.Contains("[CONTATTI.NOME]", fields)
            Assert.DoesNotContain("[CONTATTI.TELEFONI]", fields)
            Dim stato = CType(plain, Object()).Cast(Of Dictionary(Of String, Object)).Single(Function(f) CStr(f("fieldName")) = "[CONTATTI.STATO]")
            Assert.Equal({"DROPDOWNLIST", "5", "CONTATTI"}, {stato("CONTROLLO"), stato("ID"), stato("TABELLA")})
            Assert.Contains("[CONTATTI.TELEFONI]", Values(Json(service, "GetAttributiByAmbito", """ambito"":""CONTATTI"",""Types"":""2"""), "fieldName"))
            ' Attribute 101 is TELEFONI's matrix. Its children are sorted because the answer's
            ' order is not relied on.
            Assert.Equal({"NUMERO", "TIPONUMERO"}, Values(Json(service, "GetAttributiFigliMatriciale", """Id"":""101"""), "CODICE").OrderBy(Function(c) c))
        Next
        Dim all As List(Of String) = Values(Json("WcfUXManager", "GetAllAttributiByAmbito", """ambito"":""CONTATTI"""), "fieldName")
        Assert.Contains("[CONTATTI.TELEFONI]", all)
        Assert.Contains("[CONTATTI.NUMERO]", all)
    End Sub

    <Fact>
    Public Sub J12_LanguagesForAUserOrAnonymous()
        For Each who In {Sid, "ANON"}
            ' The anonymous SID gets the same list. IT, with an empty column code, is the base
            ' language.
            Dim lingue = CType(js.DeserializeObject(CStr(Result("WcfUXManager", "GetLingue", "", who))), Object())
            Assert.Equal({"IT", "EN"}, Values(lingue, "CODLINGUA"))
            Assert.Equal({"", "EN"}, Values(lingue, "CODCOLONNA"))
        Next
    End Sub

    <Fact>
    Public Sub J13_DropDownValuesFromRowsOrSqlOfTheUsersDomain()
        Dim stato As String = "[{""TESTO"":""Attivo"",""VALORE"":""A""},{""TESTO"":""Sospeso"",""VALORE"":""S""},{""TESTO"":""Cessato"",""VALORE"":""C""}]"
        Dim body As String = """Ambito"":""CONTATTI"",""tabella"":""CONTATTI"",""campo"":""STATO"",""lingua"":"""""
        ' Compared as exact text, so both the item order and the member order TESTO, VALORE
        ' matter.
        Assert.Equal(stato, Result("WcfUXManager", "GetDropDownValues", body))
        Assert.Equal(stato, Result("WcfDatiInLingua", "GetDropDownValues", body))
        'RESPONSABILE: SQL through the parser, {SUserDom} = the caller's domain
        Assert.StartsWith("[{""TESTO"":""Admin Admin"",""VALORE"":""1""}", Result("WcfUXManager", "GetDropDownValues", """Ambito"":""CONTATTI"",""tabella"":""CONTATTI"",""campo"":""RESPONSABILE"",""lingua"":"""""))
        Dim all = CType(Json("WcfUXManager", "GetAllDropdownValuesForAmbito", """Ambito"":""CONTATTI"",""codLingua"":"""""), Dictionary(Of String, Object))
        ' Only the two drop-down fields are keyed, by bracketed name. Each value is itself a JSON
        ' text, parsed again on the next line.
        Assert.Equal({"[CONTATTI.RESPONSABILE]", "[CONTATTI.STATO]"}, all.Keys.OrderBy(Function(k) k))
        Assert.Equal({"A", "S", "C"}, Values(js.DeserializeObject(CStr(all("[CONTATTI.STATO]"))), "VALORE"))
    End Sub

    <Fact>
    Public Sub J13_NoValuesForAFieldThatIsNoDropDown()
        Assert.Null(Result("WcfUXManager", "GetDropDownValues", """Ambito"":""CONTATTI"",""tabella"":""CONTATTI"",""campo"":""NOME"",""lingua"":"""""))
        Assert.Null(Result("WcfDatiInLingua", "GetDropDownValues", """Ambito"":""CONTATTI"",""tabella"":""CONTATTI"",""campo"":""NOME"",""lingua"":"""""))
    End Sub

    <Fact>
    Public Sub J16_GridViewWithItsColumnsDefaultOrById()
        ' IdAcl 0 asks for the default view, which here is view 1 asked for by id on the next
        ' line.
        Dim ux = CType(Json("WcfUXManager", "GetAclJson", """IdAcl"":""0"",""Ambito"":""CONTATTI"""), Dictionary(Of String, Object))
        Dim ut = CType(Json("WcfUtil", "GetAclJson", """IdAcl"":""1"",""Ambito"":""CONTATTI"""), Dictionary(Of String, Object))
        For Each acl In {ux, ut}
            Assert.Equal({"1", "Standard", "|ALLDOM|", "1"}, {acl("id"), acl("Descrizione"), acl("utenti"), acl("grEdit")})
            Assert.Equal({"CONTATTI.NOME", "CONTATTI.COGNOME", "CONTATTI.CITTA", "CONTATTI.STATO", "CONTATTI.DATANASCITA"}, Values(acl("Columns"), "campodb"))
            Assert.Equal({"Testo", "Testo", "Testo", "Testo", "Data"}, Values(acl("Columns"), "Descrizione"))
        Next
        Assert.Equal("[CONTATTI.NOME]", CType(CType(ux("Columns"), Object())(0), Dictionary(Of String, Object))("fieldName"))
    End Sub

    <Fact>
    Public Sub J16_NoViewForAnUnknownId()
        Assert.Null(Result("WcfUXManager", "GetAclJson", """IdAcl"":""999"",""Ambito"":""CONTATTI"""))
    End Sub

    'Body of the DataManager reads: Fields (or IdAcl), Filter, Page, PageSize, Key.
    Private Shared Function Read(fieldsOrAcl As String, filter As String, page As Integer, pageSize As Integer, key As String) As String
        ' fieldsOrAcl is a ready JSON member. Filter is an SQL fragment starting with AND. Page
        ' and PageSize of 0 give all rows (see J20), and an empty Key gives all records instead of
        ' one.
        Return """Ambito"":""CONTATTI""," & fieldsOrAcl & ",""Filter"":""" & filter & """,""Page"":" & page & ",""PageSize"":" & pageSize & ",""Key"":""" & key & """,""lingua"":"""""
    End Function

    <Fact>
    Public Sub J20_RecordsOfTheUsersDomainByFieldsOrView()
        Dim rows = ByKey(Json("WcfDataManager", "GetDatiByFieldsJson", Read("""Fields"":""CONTATTI.NOME,CONTATTI.CITTA""", "", 0, 0, "")))
        Assert.Equal({"Mario", "Laura", "Giuseppe"}, {"1", "2", "3"}.Select(Function(k) rows(k)("NOME")))
        Assert.Equal("Milano", rows("2")("CITTA"))
        Assert.False(rows.ContainsKey("4"), "deleted record")
        Assert.False(rows.ContainsKey("5"), "record of another domain")
        Dim one = CType(Json("WcfDataManager", "GetDatiByFieldsJson", Read("""Fields"":""CONTATTI.NOME""", "", 0, 0, "3")), Object())
        Assert.Equal("Giuseppe", CType(one.Single(), Dictionary(Of String, Object))("NOME"))
        Dim view = ByKey(Json("WcfDataManager", "GetDatiByAclJson", Read("""IdAcl"":1", "AND CITTA = 'Roma'", 0, 0, "")))
        Assert.Equal({"Roma"}, view.Values.Select(Function(r) r("CITTA")).Distinct())
        Assert.Equal({"Rossi", "A"}, {view("1")("COGNOME"), view("1")("STATO")})
        ' The DataSet reads answer XML text with one element per column.
        Assert.Contains("<NOME>Laura</NOME>", CStr(Result("WcfDataManager", "GetDatiByFieldsDataSet", Read("""Fields"":""CONTATTI.NOME""", "", 0, 0, "2"))))
        Assert.Contains("<COGNOME>Rossi</COGNOME>", CStr(Result("WcfDataManager", "GetDatiByAclDataSet", Read("""IdAcl"":1", "", 0, 0, "1"))))
        'a key of another domain gives the table with no row
        Dim none As String = CStr(Result("WcfDataManager", "GetDatiByFieldsDataSet", Read("""Fields"":""CONTATTI.NOME""", "", 0, 0, "5")))
        ' The schema still declares the NOME column while no row element follows.
        Assert.Contains("name=""NOME""", none)
        Assert.DoesNotContain("<NOME>", none)
    End Sub

    <Fact>
    Public Sub J20_PagesOfTheFilteredRecords()
        Dim filter As String = "AND CRM_CHIAVETAB IN ('1','2','3')"
        ' Pages count from 0: page p of size s holds rows p*s+1 to p*s+s. So of the three keys,
        ' page 0 of size 2 is 1 and 2, page 1 is 3 alone and page 2 is empty.
        Assert.Equal({"1", "2"}, Values(Json("WcfDataManager", "GetDatiByFieldsJson", Read("""Fields"":""CONTATTI.NOME""", filter, 0, 2, "")), "CRM_CHIAVETAB"))
        Assert.Equal({"3"}, Values(Json("WcfDataManager", "GetDatiByAclJson", Read("""IdAcl"":1", filter, 1, 2, "")), "CRM_CHIAVETAB"))
        Assert.Empty(Values(Json("WcfDataManager", "GetDatiByFieldsJson", Read("""Fields"":""CONTATTI.NOME""", filter, 2, 2, "")), "CRM_CHIAVETAB"))
    End Sub

    <Fact>
    Public Sub J21_RecordsWithDropDownTextsAndLanguageColumns()
        ' This service takes Fields as a JSON list, where WcfDataManager took a comma text.
        Dim fields As String = """Fields"":[""CONTATTI.NOME"",""CONTATTI.STATO"",""CONTATTI.NOTE""]"
        Dim rows = ByKey(Json("WcfDatiInLingua", "GetDatiByFieldsJson", Read(fields, "", 0, 0, "")))
        ' Its JSON keys join table and field with "$", and drop-down fields come as
        ' "<value>;#<text>".
        Assert.Equal({"Mario", "A;#Attivo", "Cliente storico"}, {rows("1")("CONTATTI$NOME"), rows("1")("CONTATTI$STATO"), rows("1")("CONTATTI$NOTE")})
        Assert.Equal("S;#Sospeso", rows("2")("CONTATTI$STATO"))
        Assert.False(rows.ContainsKey("4") OrElse rows.ContainsKey("5"))
        ' The same record in language EN gives the translated note.
        Dim english = ByKey(Json("WcfDatiInLingua", "GetDatiByFieldsJson", Read(fields, "", 0, 0, "1").Replace("""lingua"":""""", """lingua"":""EN""")))
        Assert.Equal("Long-standing customer", english.Single().Value("CONTATTI$NOTE"))
        Dim table As String = CStr(Result("WcfDatiInLingua", "GetDatiByFieldsDataSet", Read(fields, "AND STATO = 'S'", 0, 0, "")))
        ' In DataSet XML the element names keep the dot. The filter on STATO = 'S' leaves record 2
        ' only, so record 1 must be missing.
        Assert.Contains("<CONTATTI.STATO>S;#Sospeso</CONTATTI.STATO>", table)
        Assert.DoesNotContain("<CRM_CHIAVETAB>1</CRM_CHIAVETAB>", table)
        Dim view As String = CStr(Result("WcfDatiInLingua", "GetDatiByAclDataSet", Read("""IdAcl"":1", "", 0, 0, "1")))
        Assert.Contains("<CONTATTI.DATANASCITA>1970-05-12T00:00:00", view)
        Assert.Contains("<CONTATTI.STATO>A;#Attivo</CONTATTI.STATO>", view)
        ' Joins a CRM_ODL row to its contact: key 2 gives order 2 with Laura's name, columns in
        ' the order of Fields.
        Dim odl As String = CStr(Result("WcfDatiInLingua", "GetDatiByFieldsODLDataSet", Read("""Fields"":[""CRM_ODL.DESCRIZIONE"",""CONTATTI.NOME""]", "", 0, 0, "2")))
        Assert.Contains("<CODODL>2</CODODL>", odl)
        Assert.Contains("<CRM_ODL.DESCRIZIONE>Manutenzione</CRM_ODL.DESCRIZIONE><CONTATTI.NOME>Laura</CONTATTI.NOME>", odl)
        Dim byView = ByKey(Json("WcfDatiInLingua", "GetDatiByAclJson", Read("""IdAcl"":1", "", 0, 0, "3")))
        Assert.Equal({"Verdi", "C;#Cessato"}, {byView("3")("CONTATTI$COGNOME"), byView("3")("CONTATTI$STATO")})
        Dim pairs = CType(Result("WcfDatiInLingua", "GetDatiByFieldsHashTable", Read("""Fields"":[""CONTATTI.NOME""]", "", 0, 0, "2")), Object())
        ' The hash table answer is one list of key and value pairs per record; Single requires
        ' exactly one record for key 2.
        Assert.Contains("Laura", Values(pairs.Single(), "Value"))
    End Sub

    <Fact>
    Public Sub J21_RecordForTheFormOrNothing()
        Dim scheda = ByKey(Json("WcfUXManager", "GetDatiSchedaUX", """Ambito"":""CONTATTI"",""Fields"":[""CONTATTI.NOME"",""CONTATTI.STATO"",""CONTATTI.RESPONSABILE""],""Key"":""1"""))
        ' RESPONSABILE takes the same value;#text shape, with the text from the SQL drop-down of
        ' J13.
        Assert.Equal({"Mario", "A;#Attivo", "1;#Admin Admin"}, {scheda("1")("CONTATTI$NOME"), scheda("1")("CONTATTI$STATO"), scheda("1")("CONTATTI$RESPONSABILE")})
        ' A key of another domain answers null rather than an empty list.
        Assert.Null(Result("WcfUXManager", "GetDatiSchedaUX", """Ambito"":""CONTATTI"",""Fields"":[""CONTATTI.NOME""],""Key"":""5"""))
    End Sub

    'Body of the grid page reads: Filter and Sort are client (Kendo-style) JSON lists, Params the SQL filter.
    Private Shared Function Page(fieldsOrAcl As String, filter As String, params As String, sort As String, pageNo As Integer, pageSize As Integer) As String
        ' Filter and Sort are JSON lists sent as strings, so their quotes are escaped:
        ' [{"field":…}] becomes "[{\"field\":…}]". Params is SQL with single quotes and goes in as
        ' is.
        Return """Ambito"":""CONTATTI""," & fieldsOrAcl & ",""Filter"":""" & filter.Replace("""", "\""") & """,""Params"":""" & params & """,""Sort"":""" & sort.Replace("""", "\""") & """,""Page"":" & pageNo & ",""PageSize"":" & pageSize & ",""Key"":"""",""lingua"":"""""
    End Function

    <Fact>
    Public Sub J22_GridPageWithClientFilterSortAndPaging()
        Dim own As String = "AND CRM_CHIAVETAB IN ('1','2','3')"
        Dim byName As String = "[{""field"":""CONTATTI$NOME"",""dir"":""desc""}]"
        Dim grid = CType(Json("WcfDatiInLingua", "GetDatiByFieldsJsonUX", Page("""Fields"":[""CONTATTI.NOME"",""CONTATTI.STATO""]", "", own, byName, 0, 2)), Dictionary(Of String, Object))
        ' total counts every matching record (3), not just the two on the page.
        Assert.Equal(3, grid("total"))
        ' Names sorted descending are Mario, Laura, Giuseppe; page 0 of size 2 holds the first two
        ' and page 1 the third. The data members use "." while filter and sort fields use "$".
        Assert.Equal({"Mario", "Laura"}, Values(grid("data"), "CONTATTI.NOME"))
        Dim second = CType(Json("WcfDatiInLingua", "GetDatiByFieldsJsonUX", Page("""Fields"":[""CONTATTI.NOME""]", "", own, byName, 1, 2)), Dictionary(Of String, Object))
        Assert.Equal({"Giuseppe"}, Values(second("data"), "CONTATTI.NOME"))
        ' The lowercase "roma" still selects the records of Roma.
        Dim inRome As String = "[{""field"":""CONTATTI$CITTA"",""operator"":""eq"",""value"":""roma""}]"
        Dim view = CType(Json("WcfDatiInLingua", "GetDatiByAclJsonUX", Page("""IdAcl"":0", inRome, own, "[{""field"":""CONTATTI$NOME"",""dir"":""asc""}]", 0, 0)), Dictionary(Of String, Object))
        Assert.Equal(2, view("total"))
        Assert.Equal({"Giuseppe", "Mario"}, Values(view("data"), "CONTATTI.NOME"))
        Assert.Equal({"C;#Cessato", "A;#Attivo"}, Values(view("data"), "CONTATTI.STATO"))
        'a sort on a column that is no attribute of the scope
        Dim byKey = CType(Json("WcfDatiInLingua", "GetDatiByAclJsonUX", Page("""IdAcl"":0", "", own, "[{""field"":""CRM_CHIAVETAB"",""dir"":""desc""}]", 0, 0)), Dictionary(Of String, Object))
        ' Descending by key gives 3, 2, 1, which is Giuseppe, Laura, Mario. So the sort applies
        ' even to a column that is no attribute.
        Assert.Equal({"Giuseppe", "Laura", "Mario"}, Values(byKey("data"), "CONTATTI.NOME"))
    End Sub

    <Fact>
    Public Sub J22_SavedSearchAsSqlFilter()
        'search 1 of CRM_LISTERICERCHE: TypeRic 1, Filtro "AND CITTA = 'Roma'"
        Dim view = CType(Json("WcfDatiInLingua", "GetDatiByAclJsonUX", Page("""IdAcl"":1", "", "AND CRM_CHIAVETAB IN ('1','2','3') {@SEARCH:1}", "", 0, 0)), Dictionary(Of String, Object))
        Assert.Equal({"1", "3"}, Values(view("data"), "CRM_CHIAVETAB").OrderBy(Function(k) k))
    End Sub

    <Fact>
    Public Sub J29_SearchSavedWithAFieldFiltersTheGrid()
        'StringaParam "<field id>|<condition>|<value>": field 4 is CONTATTI.CITTA
        Assert.Equal(True, Result("WcfUXManager", "SaveSearchChanges", """Ambito"":""CONTATTI"",""Id"":""0"",""TypeRic"":1,""NomeRicerca"":""Di Milano core"",""DescRicerca"":"""",""ListaDomini"":"""",""Estendi"":0,""FiltroGriglia"":"""",""StringaParam"":""4|# = '?'|Milano"""))
        ' Single throws if a search of this name already exists, so the name must stay unique in
        ' the database.
        Dim id As String = CStr(CType(Json("WcfUXManager", "GetGridSearches", """Ambito"":""CONTATTI"""), Object()).Cast(Of Dictionary(Of String, Object)).Single(Function(r) CStr(r("NomeRicerca")) = "Di Milano core")("Id"))
        Dim view = CType(Json("WcfDatiInLingua", "GetDatiByAclJsonUX", Page("""IdAcl"":1", "", "AND CRM_CHIAVETAB IN ('1','2','3') {@SEARCH:" & id & "}", "", 0, 0)), Dictionary(Of String, Object))
        ' The new search's id goes into the token; only record 2, the one in Milano (see J20),
        ' passes.
        Assert.Equal({"2"}, Values(view("data"), "CRM_CHIAVETAB"))
    End Sub

End Class
