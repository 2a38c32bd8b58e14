Imports System.Web.Script.Serialization
Imports OfficeOpenXml

'Jobs J24, J31, J41, J32 through the program's start, on the scopes of db/070_mixed.sql (the chat's messages: db/115_mongo.sql): customers
'MXCLIENTI (MX1-MX3 of domain 1, MX4 of domain 2), their orders MXORDINI (OR1, OR2 of MX1, OR3 of MX2)
'and the mixed scope MXMISTO joining them.
<Collection("start")>
Public Class MixedJobTests

    ''' <summary>
    ''' Every request here runs as this user unless a helper's who argument names another SID.
    ''' </summary>
    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' The limit is raised to Integer.MaxValue so a long answer does not make the serializer throw
    ''' on its default length limit.
    ''' </summary>
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'POSTs {"UserSID":<sid>,<body>} and answers the operation's result (Nothing for null).
    Private Function Result(service As String, operation As String, body As String, Optional who As String = Sid) As Object
        ' body holds the inner members without braces: body "x":0 becomes
        ' {"UserSID":"<sid>","x":0}.
        Return app.Result(service, operation, "{""UserSID"":""" & who & """," & body & "}")
    End Function

    Private Function Rows(service As String, operation As String, body As String) As List(Of Dictionary(Of String, Object))
        ' The result must be a JSON array of objects; each element becomes a Dictionary keyed by
        ' column name, and Cast throws if one is not an object.
        Return CType(js.DeserializeObject(CStr(Result(service, operation, body))), Object()).Cast(Of Dictionary(Of String, Object)).ToList()
    End Function

    Private Function Misto(fields As String, filtro As String, key As String) As String
        ' fields is raw JSON (null or an array) while filtro and key go inside quotes unescaped,
        ' so they must not hold double quotes; key "" asks for every row, a CRM_CHIAVETAB for one.
        Return """fieldSelect"":" & fields & ",""ambito"":""MXMISTO"",""filtro"":""" & filtro & """,""lingua"":"""",""key"":""" & key & """"
    End Function

    <Fact>
    Public Sub J24_MixedScopeJoinsEachCustomerWithItsOrders()
        'the join is compiled at run time (stubs/vbnc); a customer with no order keeps an empty order
        Dim all = Rows("WcfDatiInLingua", "GetAmbitoMistoJson", Misto("null", "", ""))
        ' A joined row's key is the customer key, "___" and the order key, e.g. MX2___OR3; MX3,
        ' which has no order, gives MX3___{NULL}.
        Dim keys As List(Of String) = all.Select(Function(r) CStr(r("CRM_CHIAVETAB"))).ToList()
        ' Superset rather than Equal, because other tests in the shared database (such as the
        ' Excel import) add customers whose rows may also appear.
        Assert.Superset(New HashSet(Of String)({"MX1___OR1", "MX1___OR2", "MX2___OR3", "MX3___{NULL}"}), New HashSet(Of String)(keys))
        Assert.DoesNotContain(keys, Function(k) k.StartsWith("MX4")) 'a customer of domain 2
        ' Output columns swap the dots of a field name for "$": MXORDINI.MXORDINI.CLIENTE is read
        ' as MXORDINI$MXORDINI$CLIENTE.
        Assert.Equal("MX2", all.Single(Function(r) CStr(r("CRM_CHIAVETAB")) = "MX2___OR3")("MXORDINI$MXORDINI$CLIENTE"))
        'fields of both children, filtered on the joined rows
        Dim alfa = Rows("WcfDatiInLingua", "GetAmbitoMistoJson", Misto("[""MXCLIENTI.MXCLIENTI.RAGSOC"",""MXORDINI.MXORDINI.DESCRIZIONE""]", "AND [MXCLIENTI.MXCLIENTI.RAGSOC] = 'Alfa Srl'", ""))
        ' Sorted so the comparison does not depend on row order; the two descriptions are the two
        ' orders OR1 and OR2 of MX1.
        Assert.Equal({"Fornitura carta", "Fornitura toner"}, alfa.Select(Function(r) CStr(r("MXORDINI$MXORDINI$DESCRIZIONE"))).OrderBy(Function(d) d))
        ' Distinct must leave the single value "1": every row of the filtered join is of domain 1.
        Assert.Equal({"1"}, alfa.Select(Function(r) CStr(r("CRM_DOMINIO"))).Distinct())
        'one row by key, as a DataSet
        Dim ds As String = CStr(Result("WcfDatiInLingua", "GetAmbitoMistoDataset", Misto("[""MXORDINI.MXORDINI.DESCRIZIONE""]", "", "MX2___OR3")))
        Assert.Contains("<MXORDINI.MXORDINI.DESCRIZIONE>Assistenza</MXORDINI.MXORDINI.DESCRIZIONE><CRM_CHIAVETAB>MX2___OR3</CRM_CHIAVETAB>", ds)
        ' No OR1 anywhere in the XML shows that only the keyed row was answered.
        Assert.DoesNotContain("OR1", ds)
        'the scope's ordinary read reaches the same join (grid tipoconn M)
        Dim read = Rows("WcfDatiInLingua", "GetDatiByFieldsJson", """Ambito"":""MXMISTO"",""Fields"":[""MXCLIENTI.MXCLIENTI.RAGSOC"",""MXORDINI.MXORDINI.DESCRIZIONE""],""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":""""")
        Assert.Equal("Assistenza", read.Single(Function(r) CStr(r("CRM_CHIAVETAB")) = "MX2___OR3")("MXORDINI$MXORDINI$DESCRIZIONE"))
        Assert.Empty(Rows("WcfDatiInLingua", "GetDatiByFieldsJson", """Ambito"":""MXMISTO"",""Fields"":[""MXCLIENTI.MXCLIENTI.RAGSOC"",""MXORDINI.MXORDINI.DESCRIZIONE""],""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":""999"",""lingua"":"""""))
        'a save of a joined row edits the customer of its key
        Result("WcfDatiInLingua", "SaveData", """Ambito"":""MXMISTO"",""Modulo"":""MXMISTO"",""Chiave"":""MX2___OR3"",""DataToSave"":[[""MXCLIENTI.MXCLIENTI.CITTA"",""Como""]],""SessionID"":""t""")
        Dim saved = Customers()
        ' The save changes the shared customer MX2 for the tests that run after this one.
        Assert.Equal("Como", saved("MX2")("CITTA"))
        ' No new key containing MX2 (such as MX2___OR3) may appear, so the joined key edited the
        ' existing customer instead of adding one.
        Assert.DoesNotContain(saved.Keys, Function(k) k.Contains("MX2") AndAlso k <> "MX2")
    End Sub

    'DuplicateDetection of the records given (JSON list, keys as the scope's fields) on MXCLIENTI:
    'rule "Stessa partita IVA" (key PIVA, condition CITTA = Roma), rule "Stessa ragione sociale".
    Private Function Duplicates(records As String, Optional who As String = Sid) As Object
        ' records is already JSON, and js.Serialize wraps it into a JSON string, so "[]" travels
        ' as "\"[]\""; Nothing comes back when the result is null.
        Dim body As String = """Ambito"":""MXCLIENTI"",""DataToCheck"":" & js.Serialize(records) & ",""Filter"":"""""
        Dim text As Object = Result("WcfUXManager", "DuplicateDetection", body, who)
        Return If(text Is Nothing, Nothing, js.DeserializeObject(CStr(text)))
    End Function

    Private Shared Function Rule(checked As Object, name As String) As Dictionary(Of String, Object)
        ' Each checked record's entry holds a Results array with one object per rule; Single
        ' throws unless the named rule appears exactly once.
        Dim results = CType(CType(checked, Dictionary(Of String, Object))("Results"), Object())
        Return results.Cast(Of Dictionary(Of String, Object)).Single(Function(r) CStr(r("RuleName")) = name)
    End Function

    Private Shared Function Ids(rule As Dictionary(Of String, Object)) As IEnumerable(Of String)
        ' RecordIds holds objects whose Key is a customer key; sorted so the comparison does not
        ' depend on order.
        Return CType(rule("RecordIds"), Object()).Select(Function(i) CStr(CType(i, Dictionary(Of String, Object))("Key"))).OrderBy(Function(k) k)
    End Function

    <Fact>
    Public Sub J31_DuplicatesByTheScopesRules()
        ' One record is checked, so found(0) holds its results for every rule.
        Dim found = CType(Duplicates("[{""MXCLIENTI.PIVA"":""01234567890"",""MXCLIENTI.CITTA"":""Roma"",""MXCLIENTI.RAGSOC"":""Nuova""}]"), Object())
        Dim piva = Rule(found(0), "Stessa partita IVA")
        Assert.Equal(100D, CDec(piva("Percentage")))
        ' MX1 and MX3 share the number and meet the condition CITTA = Roma.
        Assert.Equal({"MX1", "MX3"}, Ids(piva)) 'MX4 has the same number but is of domain 2
        ' The given record is identified as IMPORT#1, not by a scope key.
        Assert.Equal("IMPORT#1", CType(piva("MainId"), Dictionary(Of String, Object))("Key"))
        ' No customer is named "Nuova", so the second rule scores 0.
        Assert.Equal(0D, CDec(Rule(found(0), "Stessa ragione sociale")("Percentage")))
        'no records given: the scope's own records are checked against each other
        Dim own = CType(Duplicates("[]"), Object()).Cast(Of Dictionary(Of String, Object)).ToList()
        Dim mx1 = own.Single(Function(c) CStr(CType(c("DataObject"), Dictionary(Of String, Object))("CRM_CHIAVETAB")) = "MX1")
        ' MX1 matches MX3 only, so a record is not listed as its own duplicate.
        Assert.Equal({"MX3"}, Ids(Rule(mx1, "Stessa partita IVA")))
    End Sub

    <Fact>
    Public Sub J31_RuleConditionsNotMet()
        Dim milano = CType(Duplicates("[{""MXCLIENTI.PIVA"":""01234567890"",""MXCLIENTI.CITTA"":""Milano"",""MXCLIENTI.RAGSOC"":""Nuova""}]"), Object())
        ' Milano fails the condition CITTA = Roma, and the Description text is compared exactly.
        Assert.Equal("Rule conditions not matched: incompatible data", Rule(milano(0), "Stessa partita IVA")("Description"))
        Dim noCity = CType(Duplicates("[{""MXCLIENTI.PIVA"":""01234567890"",""MXCLIENTI.RAGSOC"":""Nuova""}]"), Object())
        ' Without CITTA the condition cannot be evaluated, which gives a different Description
        ' than a failed value.
        Assert.Equal("Rule conditions not matched: some condition fields where not found in object to check", Rule(noCity(0), "Stessa partita IVA")("Description"))
    End Sub

    'An xlsx as the grid's export writes it: a title, the view's headers and CRM_CHIAVETAB in row 2, records below.
    Private Shared Function Xlsx(headers As String(), ParamArray records As String()()) As String
        Using p As New ExcelPackage()
            ' Cells are 1-based: the title goes to (1,1), headers(c) to (2, c+1) and records(r)(c)
            ' to (r+3, c+1), so records(0)(1) lands in (3,2).
            Dim sheet As ExcelWorksheet = p.Workbook.Worksheets.Add("Drake Export")
            sheet.Cells(1, 1).Value = "Clienti"
            For c As Integer = 0 To headers.Length - 1
                sheet.Cells(2, c + 1).Value = headers(c)
            Next
            For r As Integer = 0 To records.Length - 1
                For c As Integer = 0 To records(r).Length - 1
                    ' A record shorter than the headers leaves its last cells empty; a row with no
                    ' CRM_CHIAVETAB value is how J32 adds a new customer.
                    sheet.Cells(r + 3, c + 1).Value = records(r)(c)
                Next
            Next
            ' Base64 lets the workbook's bytes go into the File member as a plain JSON string
            ' without quotes.
            Return Convert.ToBase64String(p.GetAsByteArray())
        End Using
    End Function

    Private Function Import(file As String, Optional who As String = Sid) As Object
        ' IdAcl "0" asks for the scope's ACL, whose own id is what ImportExcel is then sent.
        Dim acl = CType(js.DeserializeObject(CStr(Result("WcfUXManager", "GetAclJson", """IdAcl"":""0"",""Ambito"":""MXCLIENTI"""))), Dictionary(Of String, Object))
        Return Result("WcfUXManager", "ImportExcel", """Ambito"":""MXCLIENTI"",""IdAcl"":""" & CStr(acl("id")) & """,""DropdownField"":""VAL"",""ViewName"":"""",""File"":""" & file & """", who)
    End Function

    Private Function Customers() As Dictionary(Of String, Dictionary(Of String, Object))
        Dim body As String = """Ambito"":""MXCLIENTI"",""Fields"":""MXCLIENTI.RAGSOC,MXCLIENTI.PIVA,MXCLIENTI.CITTA"",""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":"""""
        ' Columns come back without the scope prefix (RAGSOC, CITTA); ToDictionary throws if two
        ' rows share a CRM_CHIAVETAB.
        Return Rows("WcfDataManager", "GetDatiByFieldsJson", body).ToDictionary(Function(r) CStr(r("CRM_CHIAVETAB")))
    End Function

    ''' <summary>
    ''' The headers the import accepts for MXCLIENTI, including the key column CRM_CHIAVETAB last.
    ''' </summary>
    Private Shared ReadOnly Headers As String() = {"Ragione sociale", "Partita IVA", "Città", "CRM_CHIAVETAB"}

    <Fact>
    Public Sub J32_ExcelImportAddsAndUpdatesRecords()
        ' The first row has no key and is added; the second carries MX2 and updates that customer.
        Dim result = CType(Import(Xlsx(Headers, {"Epsilon Srl", "55566677788", "Bari"}, {"Beta Spa Milano", "09876543210", "Milano", "MX2"})), Object())
        ' A single empty string means no error; a refused file answers a text starting with
        ' "ErrExcel:" instead.
        Assert.Equal({""}, result.Cast(Of String))
        Dim rows = Customers()
        Assert.Equal("Beta Spa Milano", rows("MX2")("RAGSOC"))
        Dim added = rows.Values.Single(Function(r) CStr(r("RAGSOC")) = "Epsilon Srl")
        ' The added customer takes domain 1.
        Assert.Equal({"55566677788", "Bari", "1"}, {added("PIVA"), added("CITTA"), added("CRM_DOMINIO")})
    End Sub

    <Fact>
    Public Sub J32_ExcelWithOtherHeadersOrWithoutKeyColumnIsRefused()
        ' The first header differs ("Nome"), so the whole file is refused.
        Dim other = CType(Import(Xlsx({"Nome", "Partita IVA", "Città", "CRM_CHIAVETAB"}, {"Zeta Srl", "1", "Como"})), Object())
        Assert.StartsWith("ErrExcel: Le intestazioni", CStr(other(0)))
        Dim noKey = CType(Import(Xlsx({"Ragione sociale", "Partita IVA", "Città"}, {"Zeta Srl", "1", "Como"})), Object())
        Assert.StartsWith("ErrExcel: La tebella non contiene il campo chiave", CStr(noKey(0)))
        ' Neither refused file may have written its row.
        Assert.DoesNotContain(Customers().Values, Function(r) CStr(r("RAGSOC")) = "Zeta Srl")
    End Sub

    'The chats of a member, read through the chat scope UXCHAT as GetChats reads them (title and last update by key).
    Private Function ChatsOf(member As String) As Dictionary(Of String, Dictionary(Of String, Object))
        ' The member is put unescaped between single quotes in the filter, so it must not contain
        ' one; columns come back as vCMS_UXCHAT$_Title and so on.
        Dim body As String = """Ambito"":""UXCHAT"",""Fields"":[""vCMS_UXCHAT._Title"",""vCMS_UXCHAT._Owner"",""vCMS_UXCHAT._LastUpdate""],""Filter"":""AND vmCMS_UXCHAT._Utente = '" & member & "'"",""Page"":0,""PageSize"":0,""Key"":"""",""lingua"":"""""
        Return Rows("WcfDatiInLingua", "GetDatiByFieldsJson", body).ToDictionary(Function(r) CStr(r("CRM_CHIAVETAB")))
    End Function

    <Fact>
    Public Sub J41_ChatCreatedWithItsMembersAndUpdatedByAMessage()
        ' A fresh member on each run has no chats from earlier runs, which the shared store would
        ' otherwise keep.
        Dim member As String = "MEMBRO" & Guid.NewGuid.ToString("N")
        ' CreateChat answers the new chat's key, or a text containing "ERR" on failure.
        Dim key As String = CStr(Result("WcfUXManager", "CreateChat", """Title"":""Ordini Alfa"",""Recipients"":[""" & Sid & """,""" & member & """]"))
        Assert.DoesNotContain("ERR", key)
        Dim chat = ChatsOf(member)(key)
        ' The owner is the creating user's SID.
        Assert.Equal({"Ordini Alfa", Sid}, {chat("vCMS_UXCHAT$_Title"), chat("vCMS_UXCHAT$_Owner")})
        Assert.True(ChatsOf(Sid).ContainsKey(key))
        Assert.Equal({member, Sid}.OrderBy(Function(m) m), CType(ChatOf(key)("Members"), Object()).Cast(Of String).OrderBy(Function(m) m))
        ' A member in no chat gives an empty dictionary, not an error.
        Assert.Empty(ChatsOf("MEMBRO" & Guid.NewGuid.ToString("N")))
        'a message of the member Bruno to the admin updates the chat and goes with its recipients to the document store
        Dim bruno As String = "CHT00000000000000000000000000001"
        Dim messageId As String = "M" & Guid.NewGuid.ToString("N")
        ' Sent as that sender through who, with IsNew false, and answers "OK".
        Dim sent As Object = Result("WcfUXManager", "SendChatMessage", """ChatId"":""" & key & """,""MessageId"":""" & messageId & """,""Title"":"""",""MessageContent"":""Ciao"",""SendDate"":""2030-01-02 10:30:00"",""FileId"":"""",""FileName"":"""",""AttachmentAmbito"":"""",""AttachmentId"":"""",""Recipients"":[""" & Sid & """,""" & bruno & """],""IsNew"":false", bruno)
        Assert.Equal("OK", sent)
        Dim lastUpdate As String = CStr(ChatsOf(member)(key)("vCMS_UXCHAT$_LastUpdate"))
        ' Only the year and the hour:minute of SendDate are checked, so the read's date format may
        ' vary.
        Assert.Contains("2030", lastUpdate)
        Assert.Contains("10:30", lastUpdate)
        Dim message = MessageOf(key)
        Assert.Equal({messageId, "Ciao", bruno, "Bruno Chat"}, {message("Id"), message("MessageContent"), message("Sender"), message("SenderName")})
        ' The sender's own copy is already read and the admin's is not.
        Assert.Equal(New Dictionary(Of String, Object) From {{Sid, False}, {bruno, True}}, ReadBy(message))
        'the admin marks the chat read
        Assert.Equal("OK", Result("WcfUXManager", "SetChatRead", """Mode"":""CHAT"",""ItemId"":""" & key & """"))
        Assert.Equal(New Dictionary(Of String, Object) From {{Sid, True}, {bruno, True}}, ReadBy(MessageOf(key)))
    End Sub

    'A chat of the admin as GetChats gives it, and its one message.
    Private Function ChatOf(chat As String) As Dictionary(Of String, Object)
        ' The "x":0 member only fills the body; Single throws unless exactly one chat has this Id.
        Dim chats = CType(js.DeserializeObject(CStr(Result("WcfUXManager", "GetChats", """x"":0"))), Object()).Cast(Of Dictionary(Of String, Object))
        Return chats.Single(Function(c) CStr(c("Id")) = chat)
    End Function

    Private Function MessageOf(chat As String) As Dictionary(Of String, Object)
        ' The chat must hold exactly one message, or Single throws.
        Return CType(CType(ChatOf(chat)("Messages"), Object()).Single(), Dictionary(Of String, Object))
    End Function

    Private Shared Function ReadBy(message As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Maps each recipient SID to its Read flag; Assert.Equal then compares the two
        ' dictionaries by content.
        Return CType(message("Recipients"), Object()).Cast(Of Dictionary(Of String, Object)).ToDictionary(Function(r) CStr(r("Recipient")), Function(r) r("Read"))
    End Function

End Class
