Imports System.Web.Script.Serialization

'The jobs that go through the SOAP services the start serves, on the scope FORNITORI of db/140_wdata.sql (records F1
'"cemento" and F2 "pezzi di ricambio", grid view 1401): J23 full-text reads (InternalUtility stand-in, CONTAINSTABLE/
'FREETEXTTABLE), J13/J20/J21/J25 on a tipoconn W scope (GetWData.asmx), J25 {ProgDoc} (GuiSalvataggioSchedaWS stand-in).
<Collection("start")>
Public Class SoapJobTests

    ''' <summary>
    ''' Same session id as the other job tests; Result prefixes it to every body.
    ''' </summary>
    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' Raises the length limit so large full-text and read results still deserialize.
    ''' </summary>
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    ''' <summary>
    ''' body holds the remaining JSON members without braces, e.g. """Ambito"":""FORNITORI""" gives
    ''' {"UserSID":"…","Ambito":"FORNITORI"}.
    ''' </summary>
    Private Function Result(service As String, operation As String, body As String) As Object
        Return app.Result(service, operation, "{""UserSID"":""" & Sid & """," & body & "}")
    End Function

    'The records of a JSON result, each a dictionary of its fields.
    Private Function Rows(service As String, operation As String, body As String) As Dictionary(Of String, Object)()
        ' The result is a JSON string holding an array of objects; Cast throws if an element is
        ' not an object.
        Return CType(js.DeserializeObject(CStr(Result(service, operation, body))), Object()).Cast(Of Dictionary(Of String, Object)).ToArray()
    End Function

    'The six full-text reads of a search: the names (RAGSOC) each finds; Nothing where it finds nothing.
    Private Function FullText(search As String) As List(Of String)
        ' Quotes in the search are escaped so a quoted phrase stays inside the JSON string. q ends
        ' with a comma so each call appends its last member.
        Dim q As String = """Ambito"":""FORNITORI"",""SearchString"":""" & search.Replace("""", "\""") & """,""Page"":0,""PageSize"":10,""lingua"":"""","
        Dim found As New List(Of String)
        ' Joins the RAGSOC of the records found with commas, using "?" for a record without that
        ' field; Nothing stays Nothing.
        Dim names = Function(json As Object) If(json Is Nothing, Nothing, String.Join(",", CType(js.DeserializeObject(CStr(json)), Object()).Cast(Of Dictionary(Of String, Object)).Select(Function(r) If(r.ContainsKey("vFORNITORI$RAGSOC"), r("vFORNITORI$RAGSOC"), "?"))))
        ' Only the first RAGSOC element of the dataset XML is taken; the dot in the pattern
        ' matches any one character between the two names.
        Dim table = Function(xml As Object) If(xml Is Nothing, Nothing, Text.RegularExpressions.Regex.Match(CStr(xml), "<vFORNITORI.RAGSOC>([^<]*)<").Groups(1).Value)
        ' The order is fixed: the two WcfDataManager JSON reads, the two WcfDatiInLingua JSON
        ' reads, then the two dataset reads. WcfDataManager takes Fields as one string with an
        ' alias, and WcfDatiInLingua as an array.
        found.Add(names(Result("WcfDataManager", "GetDatiByFieldsFullTextJson", q & """Fields"":""vFORNITORI.RAGSOC AS [vFORNITORI.RAGSOC]""")))
        found.Add(names(Result("WcfDataManager", "GetDatiByAclFullTextJson", q & """IdAcl"":1401")))
        found.Add(names(Result("WcfDatiInLingua", "GetDatiByFieldsFullTextJson", q & """Fields"":[""vFORNITORI.RAGSOC""]")))
        found.Add(names(Result("WcfDatiInLingua", "GetDatiByAclFullTextJson", q & """IdAcl"":1401")))
        found.Add(table(Result("WcfDatiInLingua", "GetDatiByFieldsFullTextDataset", q & """Fields"":[""vFORNITORI.RAGSOC""]")))
        found.Add(table(Result("WcfDatiInLingua", "GetDatiByAclFullTextDataset", q & """IdAcl"":1401")))
        Return found
    End Function

    <Fact>
    Public Sub J23_FullTextReadsFindTheRecordsWithTheTerms()
        'words: FREETEXTTABLE
        Dim one As String = "Calcestruzzi Adriatica"
        ' All six reads must find the same single record.
        Assert.Equal({one, one, one, one, one, one}, FullText("Cemento"))
        ' Six Nothings: every read, the dataset ones included, answers Nothing, not an empty
        ' result.
        Assert.Equal(New String(5) {}, FullText("zanzara"))
        'a phrase in quotes: CONTAINSTABLE, the words in that order
        Assert.Equal("Officine Lombarde", FullText("""pezzi di ricambio""")(0))
    End Sub

    <Fact>
    Public Sub J20_J21_J13_ReadsAndDropDownOfAWScope()
        ' Key F2 selects one record; returned field names use "$" where the request used ".".
        Dim dm = Rows("WcfDataManager", "GetDatiByFieldsJson", """Ambito"":""FORNITORI"",""Fields"":""vFORNITORI.RAGSOC,vFORNITORI.CATEGORIA"",""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":""F2""").Single()
        Assert.Equal({"Officine Lombarde", "MEC"}, {dm("vFORNITORI$RAGSOC"), dm("vFORNITORI$CATEGORIA")})
        ' Filter is a SQL fragment starting with AND; the key comes back as CRM_CHIAVETAB.
        Dim dil = Rows("WcfDatiInLingua", "GetDatiByFieldsJson", """Ambito"":""FORNITORI"",""Fields"":[""vFORNITORI.CATEGORIA""],""Filter"":""AND vFORNITORI.CATEGORIA = 'EDI'"",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":""""")
        Assert.Equal({"F1"}, dil.Select(Function(r) r("CRM_CHIAVETAB")))
        ' A coded field comes back as code and label joined by ";#".
        Assert.Equal("EDI;#Edilizia", dil(0)("vFORNITORI$CATEGORIA"))
        ' Compared as the raw JSON string, so the item order and member order must match exactly.
        Assert.Equal("[{""TESTO"":""Edilizia"",""VALORE"":""EDI""},{""TESTO"":""Meccanica"",""VALORE"":""MEC""}]",
                     Result("WcfUXManager", "GetDropDownValues", """Ambito"":""FORNITORI"",""tabella"":""FORNITORI"",""campo"":""CATEGORIA"",""lingua"":"""""))
    End Sub

    <Fact>
    Public Sub J25_SavesOfAWScopeAndDocumentNumbers()
        ' An empty key adds a record, and a key updates it. DataToSave is a chain of
        ' "field|value|" pairs, each ending in a pipe.
        Dim save = Function(key As String, data As String) Result("WcfDataManager", "SaveData", """Ambito"":""FORNITORI"",""Modulo"":""FORNITORI"",""Chiave"":""" & key & """,""DataToSave"":""" & data & """,""SessionID"":""t""")
        save("", "FORNITORI.CRM_CHIAVETAB|F14|FORNITORI.RAGSOC|Vetreria dell'Orso|FORNITORI.CATEGORIA|EDI|")
        save("F14", "FORNITORI.CATEGORIA|MEC|")
        Dim saved = Rows("WcfDataManager", "GetDatiByFieldsJson", """Ambito"":""FORNITORI"",""Fields"":""vFORNITORI.RAGSOC,vFORNITORI.CATEGORIA"",""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":""F14""").Single()
        Assert.Equal({"Vetreria dell'Orso", "MEC"}, {saved("vFORNITORI$RAGSOC"), saved("vFORNITORI$CATEGORIA")})
        '{ProgDoc}: the next number of the scope and document type, one a save
        Dim keys As New List(Of String)
        ' Each save replaces {ProgDoc} with the next number, 1 then 2, and answers the new
        ' record's id.
        For i As Integer = 1 To 2
            Dim tree = CType(Result("WcfDataManager", "saveDataWithChildren", """Data"":{""ambito"":""RUBRICA"",""modulo"":""RUBRICA"",""cartellaFile"":""DDT14"",""mainString"":""RUBRICA.NOME|DDT {ProgDoc}|"",""children"":[]}"), Dictionary(Of String, Object))
            keys.Add(CStr(tree("id")))
        Next
        ' RUBRICA fields come back by their bare name (NOME), unlike the vFORNITORI$ names above.
        Dim names = keys.Select(Function(k) CStr(Rows("WcfDataManager", "GetDatiByFieldsJson", """Ambito"":""RUBRICA"",""Fields"":""RUBRICA.NOME"",""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":""" & k & """").Single()("NOME"))).ToList()
        Assert.Equal({"DDT 1", "DDT 2"}, names)
        'a statement on a database that can't be reached answers false
        Using client As New Net.WebClient()
            client.Headers("Content-Type") = "text/xml; charset=utf-8"
            client.Headers("SOAPAction") = """http://tempuri.org/WExecuteSQLCommand"""
            Assert.Contains("<WExecuteSQLCommandResult>false</WExecuteSQLCommandResult>", client.UploadString(app.Url & "GetWData.asmx",
                "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><WExecuteSQLCommand xmlns=""http://tempuri.org/"">" &
                "<StrSql>SELECT 1</StrSql><StrConn>Data Source=127.0.0.1,1;Connect Timeout=1</StrConn><DbType>1</DbType></WExecuteSQLCommand></soap:Body></soap:Envelope>"))
        End Using
    End Sub

End Class
