Imports System.Web.Script.Serialization

'Jobs J13, J20-J22, J25 and J29 through the program's start on the document-store scope SEGNALAZIONI of
'db/115_mongo.sql (grid tipoconn N: the records live in the MongoDB stand-in). Each test saves its own
'reports under a title of its own and reads them back by it.
<Collection("start")>
Public Class MongoJobTests

    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    ''' <summary>
    ''' Unlike MixedJobTests, every request runs as the admin SID.
    ''' </summary>
    Private Function Result(service As String, operation As String, body As String) As Object
        Return app.Result(service, operation, "{""UserSID"":""" & Sid & """," & body & "}")
    End Function

    Private Function Rows(service As String, operation As String, body As String) As Dictionary(Of String, Object)()
        Return CType(js.DeserializeObject(CStr(Result(service, operation, body))), Object()).Cast(Of Dictionary(Of String, Object)).ToArray()
    End Function

    'Saves a report (key "" for a new one) through DataManager ("field|value|…"); answers its key.
    Private Function Save(key As String, data As String) As String
        ' DataToSave is a string of alternating field and value separated by "|", so no value may
        ' contain "|"; a non-empty key updates that report.
        Return CStr(Result("WcfDataManager", "SaveData", """Ambito"":""SEGNALAZIONI"",""Modulo"":""SEGNALAZIONIMOD"",""Chiave"":""" & key & """,""DataToSave"":""" & data & """,""SessionID"":"""""))
    End Function

    Private Function SaveNew(title As String, stato As String, priorita As Integer) As String
        ' E.g. title "x", Aperta, 2 sends
        ' vSEGNALAZIONI._Titolo|x|vSEGNALAZIONI._Stato|Aperta|vSEGNALAZIONI._Priorita|2|vSEGNALAZIONI.CRM_DOMINIO|1.
        Dim key As String = Save("", "vSEGNALAZIONI._Titolo|" & title & "|vSEGNALAZIONI._Stato|" & stato & "|vSEGNALAZIONI._Priorita|" & priorita & "|vSEGNALAZIONI.CRM_DOMINIO|1")
        ' A new report's key must be all digits; an error text fails here.
        Assert.Matches("^\d+$", key)
        Return key
    End Function

    'The reports of DataManager's read with a document-store filter, one page.
    Private Function Read(filter As String, page As Integer, pageSize As Integer) As Dictionary(Of String, Object)()
        ' Page and PageSize of 0 read every match; the filter is a chain of
        ' "join§field§operator§value" parts separated by "§".
        Return Rows("WcfDataManager", "GetDatiByFieldsJson", """Ambito"":""SEGNALAZIONI"",""Fields"":""vSEGNALAZIONI._Titolo,vSEGNALAZIONI._Stato,vSEGNALAZIONI._Priorita"",""Filter"":""" & filter & """,""Page"":" & page & ",""PageSize"":" & pageSize & ",""Key"":""""")
    End Function

    <Fact>
    Public Sub J25_RecordsSavedUpdatedAndReadBackWithAFilterAndPages()
        ' The tag in every title keeps this test's reports apart from those of other tests and
        ' runs.
        Dim tag As String = Guid.NewGuid.ToString("N")
        Dim a As String = SaveNew(tag & " stampante", "Aperta", 2)
        Dim b As String = SaveNew(tag & " rete", "Aperta", 1)
        Dim c As String = SaveNew(tag & " toner", "Aperta", 3)
        Assert.Equal(a, Save(a, "vSEGNALAZIONI._Stato|Chiusa|vSEGNALAZIONI._Priorita|5"))
        Dim mine As String = "&&§vSEGNALAZIONI._Titolo§?%§" & tag
        ' Report a is now Chiusa, so only b and c stay open.
        Assert.Equal({b, c}, Keys(Read(mine & "§&&§vSEGNALAZIONI._Stato§=§Aperta", 0, 0)))
        ' a now has priority 5 and c has 3, both reaching the bound of 3; b with 1 does not.
        Dim urgent = Read(mine & "§&&§vSEGNALAZIONI._Priorita§>=§3", 0, 0).ToDictionary(Function(r) CStr(r("CRM_CHIAVETAB")))
        Assert.Equal({a, c}, urgent.Keys.OrderBy(Function(k) k))
        ' Values come back as strings, priority 5 as "5".
        Assert.Equal({"Chiusa", "5", tag & " stampante"}, {urgent(a)("vSEGNALAZIONI$_Stato"), urgent(a)("vSEGNALAZIONI$_Priorita"), urgent(a)("vSEGNALAZIONI$_Titolo")})
        'pages of two, cut in the document store
        Dim first = Read(mine, 0, 2)
        Dim second = Read(mine, 1, 2)
        Assert.Equal(2, first.Length)
        Assert.Equal({a, b, c}, Keys(first.Concat(second)))
        'an "or" condition keeps the domain: a report of domain 2 stays out
        Save("", "vSEGNALAZIONI._Titolo|" & tag & " altrui|vSEGNALAZIONI._Stato|Aperta|vSEGNALAZIONI._Priorita|1|vSEGNALAZIONI.CRM_DOMINIO|2")
        ' The "or" part names the domain-2 report by title, yet it stays out, so the domain limit
        ' applies to the whole condition.
        Assert.Equal({a, b, c}, Keys(Read(mine & "§||§vSEGNALAZIONI._Titolo§=§" & tag & " altrui", 0, 0)))
        'no key at all is a new report too
        Dim d As String = CStr(Result("WcfDataManager", "SaveData", """Ambito"":""SEGNALAZIONI"",""Modulo"":""SEGNALAZIONIMOD"",""DataToSave"":""vSEGNALAZIONI._Titolo|senza chiave " & tag & "|vSEGNALAZIONI._Stato|Aperta|vSEGNALAZIONI._Priorita|1|vSEGNALAZIONI.CRM_DOMINIO|1"",""SessionID"":"""""))
        Assert.Equal({d}, Keys(Read("&&§vSEGNALAZIONI._Titolo§=§senza chiave " & tag, 0, 0)))
    End Sub

    Private Shared Function Keys(rows As IEnumerable(Of Dictionary(Of String, Object))) As String()
        ' Keys are sorted as strings, so the expected arrays are written in that order.
        Return rows.Select(Function(r) CStr(r("CRM_CHIAVETAB"))).OrderBy(Function(k) k).ToArray()
    End Function

    <Fact>
    Public Sub J22_GridPageFilteredAndSortedFromTheDocumentStore()
        Dim tag As String = Guid.NewGuid.ToString("N")
        ' Saved out of priority order so the sort below is what orders the page.
        For Each p In {1, 4, 2, 3}
            SaveNew(tag & " p" & p, "Aperta", p)
        Next
        ' Params holds the filter: titles with the tag and priority > 1 leave p4, p3, p2; sorted
        ' by priority descending, page 1 of size 2 holds only p2.
        Dim body As String = """Ambito"":""SEGNALAZIONI"",""Fields"":[""vSEGNALAZIONI._Titolo"",""vSEGNALAZIONI._Priorita""],""Filter"":"""",""Params"":""&&§vSEGNALAZIONI._Titolo§?%§" & tag & "§&&§vSEGNALAZIONI._Priorita§>§1"",""Sort"":""[{\""field\"":\""vSEGNALAZIONI$_Priorita\"",\""dir\"":\""desc\""}]"",""Page"":1,""PageSize"":2,""Key"":"""",""lingua"":"""""
        Dim page = CType(js.DeserializeObject(CStr(Result("WcfDatiInLingua", "GetDatiByFieldsJsonUX", body))), Dictionary(Of String, Object))
        ' total counts every filtered row (3), not just the rows of the page.
        Assert.Equal(3, page("total"))
        Assert.Equal({tag & " p2"}, CType(page("data"), Object()).Cast(Of Dictionary(Of String, Object)).Select(Function(r) CStr(r("vSEGNALAZIONI._Titolo"))))
    End Sub

    <Fact>
    Public Sub J13_DropDownFilledFromTheCollection()
        Dim title As String = Guid.NewGuid.ToString("N") & " collegata"
        Dim key As String = SaveNew(title, "Aperta", 1)
        SaveNew(title & " chiusa", "Chiusa", 1)
        ' Each item gives a report's title as TESTO and its key as VALORE.
        Dim items = Rows("WcfUXManager", "GetDropDownValues", """Ambito"":""SEGNALAZIONI"",""tabella"":""SEGNALAZIONI"",""campo"":""_Collegata"",""lingua"":""""")
        Assert.Equal(key, CStr(items.Single(Function(i) CStr(i("TESTO")) = title)("VALORE")))
        'only the open reports (the drop-down's filter on _Stato)
        Assert.DoesNotContain(items, Function(i) CStr(i("TESTO")) = title & " chiusa")
    End Sub

    <Fact>
    Public Sub J29_SavedSearchOfTheDocumentStoreUsedByTheGrid()
        'StringaParam: field id|operator|value, "\" between conditions (_Titolo 15053, _Stato 15054, _Priorita 15055)
        Dim title As String = Guid.NewGuid.ToString("N") & " turno 10:30"
        ' Only this report is open with priority at least 3; the one with priority 5 is closed.
        Dim urgent As String = SaveNew(title, "Aperta", 4)
        SaveNew(title, "Aperta", 2)
        SaveNew(title, "Chiusa", 5)
        ' Conditions are "id|operator|value" with "#" for the field and "?" for the value; the VB
        ' text "\\" becomes one backslash after JSON decoding, which separates them.
        Dim body As String = """Ambito"":""SEGNALAZIONI"",""Id"":""0"",""TypeRic"":1,""NomeRicerca"":""" & title & """,""DescRicerca"":"""",""ListaDomini"":"""",""Estendi"":0,""FiltroGriglia"":"""",""StringaParam"":""15053|# = ?|" & title & "\\15054|# = ?|Aperta\\15055|# >= ?|3"""
        Assert.Equal(True, Result("WcfUXManager", "SaveSearchChanges", body))
        Dim saved = Rows("WcfUXManager", "GetGridSearches", """Ambito"":""SEGNALAZIONI""").Single(Function(r) CStr(r("NomeRicerca")) = title)
        ' Params points to the saved search by its Id, so the grid applies its conditions without
        ' a filter of its own.
        Dim read As String = """Ambito"":""SEGNALAZIONI"",""IdAcl"":1501,""Filter"":"""",""Params"":""{@SEARCH:" & CStr(saved("Id")) & "}"",""Sort"":"""",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":"""""
        Dim grid = CType(js.DeserializeObject(CStr(Result("WcfDatiInLingua", "GetDatiByAclJsonUX", read))), Dictionary(Of String, Object))
        Assert.Equal({urgent}, Keys(CType(grid("data"), Object()).Cast(Of Dictionary(Of String, Object))))
        'a range (its second value after one more "|") and a "does not start with"
        Assert.Equal(True, Result("WcfUXManager", "SaveSearchChanges", body.Replace("""NomeRicerca"":""" & title, """NomeRicerca"":""" & title & " intervallo").Replace("15054|# = ?|Aperta\\15055|# >= ?|3", "15054|NOT # LIKE ('?%')|Ch\\15055|# BETWEEN ? AND ?|3|5")))
        Dim range = Rows("WcfUXManager", "GetGridSearches", """Ambito"":""SEGNALAZIONI""").Single(Function(r) CStr(r("NomeRicerca")) = title & " intervallo")
        ' The same grid read as before, with only the search Id swapped.
        grid = CType(js.DeserializeObject(CStr(Result("WcfDatiInLingua", "GetDatiByAclJsonUX", read.Replace(CStr(saved("Id")) & "}", CStr(range("Id")) & "}")))), Dictionary(Of String, Object))
        Assert.Equal({urgent}, Keys(CType(grid("data"), Object()).Cast(Of Dictionary(Of String, Object))))
    End Sub

End Class
