Imports System.Web.Script.Serialization

'Jobs J25-J28, J30 through the program's start, on the address book scope RUBRICA of db/050_records.sql (each test
'adds its own records, keys from the scope's counter) and the seeded matrix rows of RUBRICA R1 and CONTATTI R1.
'(A matrix row's drop-down cell must hold one of the column's values: GetDatiMatriciale fails on an empty or unknown one.)
<Collection("start")>
Public Class RecordJobTests

    ''' <summary>
    ''' The default UserSID of Result and Delete. Passing Nothing there sends no UserSID at all.
    ''' </summary>
    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' MaxJsonLength is raised to Integer.MaxValue so long result texts are parsed instead of
    ''' exceeding the default limit.
    ''' </summary>
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    'POSTs {"UserSID":<sid>,<body>} (no UserSID when sid is Nothing) and answers the operation's result.
    Private Function Result(service As String, operation As String, body As String, Optional sid As String = Sid) As Object
        ' The body is a list of "name":value pairs with no braces; this helper adds the braces
        ' and, unless sid is Nothing, the UserSID pair in front. With the default sid,
        ' """Id"":""101""" becomes {"UserSID":"…","Id":"101"}.
        Dim json As String = If(sid Is Nothing, "{" & body & "}", "{""UserSID"":""" & sid & """," & body & "}")
        Return app.Result(service, operation, json)
    End Function

    Private Function Rows(service As String, operation As String, body As String) As Dictionary(Of String, Object)()
        ' The result is JSON text. Each element must be an object; otherwise the cast to
        ' Dictionary fails.
        Return CType(js.DeserializeObject(CStr(Result(service, operation, body))), Object()).Cast(Of Dictionary(Of String, Object)).ToArray()
    End Function

    'Saves a new RUBRICA record (field, value pairs) through DatiInLingua; answers its key.
    Private Function SaveNew(ParamArray pairs As String()) As String
        Dim data As New List(Of String)
        ' Reads the arguments two at a time, so an odd count runs past the end of the array.
        ' SaveNew("NOME","Copia") sends [["RUBRICA.NOME","Copia"]]. Values are not escaped, so
        ' they must hold no double quote.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            data.Add("[""RUBRICA." & pairs(i) & """,""" & pairs(i + 1) & """]")
        Next
        ' An empty Chiave asks DatiInLingua for a new record, and the answer is its key.
        Dim key As String = CStr(Result("WcfDatiInLingua", "SaveData", """Ambito"":""RUBRICA"",""Modulo"":""RUBRICA"",""Chiave"":"""",""DataToSave"":[" & String.Join(",", data) & "],""SessionID"":""t"""))
        ' Keys are digits only, which the later CInt comparisons of keys and row codes rely on.
        Assert.Matches("^\d+$", key)
        Return key
    End Function

    'The RUBRICA record of a key as the scope's read gives it (Nothing when there is none).
    Private Function Record(key As String, fields As String) As Dictionary(Of String, Object)
        ' The fields are comma-separated and table-qualified, but the row's keys are bare column
        ' names. SingleOrDefault gives Nothing when no row is read and throws if the key matched
        ' more than one.
        Return Rows("WcfDataManager", "GetDatiByFieldsJson", """Ambito"":""RUBRICA"",""Fields"":""" & fields & """,""Filter"":"""",""Page"":0,""PageSize"":0,""Key"":""" & key & """").SingleOrDefault()
    End Function

    <Fact>
    Public Sub J25_SaveNewRecordsThenEditOne()
        Dim key As String = SaveNew("NOME", "Ugo", "COGNOME", "Tognazzi", "NASCITA", "1922-03-23", "FIGLI", "3", "SOPRANNOME", "Il Colonnello", "Note", "Attore e regista")
        Dim saved = Record(key, "RUBRICA.NOME,RUBRICA.COGNOME,RUBRICA.NASCITA,RUBRICA.FIGLI,RUBRICA.Note")
        ' CRM_DOMINIO comes back though it wasn't asked for, holding "1": the save stamped the
        ' record with a domain. FIGLI is read as the text "3".
        Assert.Equal({"Ugo", "Tognazzi", "3", "1", "Attore e regista"}, {saved("NOME"), saved("COGNOME"), saved("FIGLI"), saved("CRM_DOMINIO"), saved("Note")})
        ' Only the year is checked, since the shown code doesn't pin the text format of the date
        ' that is read back.
        Assert.Contains("1922", CStr(saved("NASCITA")))
        'DataManager: "field|value|…"; an edit answers "" and changes only the fields given
        Assert.Equal("", Result("WcfDataManager", "SaveData", """Ambito"":""RUBRICA"",""Modulo"":""RUBRICA"",""Chiave"":""" & key & """,""DataToSave"":""RUBRICA.COGNOME|Tognazzi Jr|"",""SessionID"":""t"""))
        Dim edited = Record(key, "RUBRICA.NOME,RUBRICA.COGNOME")
        Assert.Equal({"Ugo", "Tognazzi Jr"}, {edited("NOME"), edited("COGNOME")})
        Dim other As String = CStr(Result("WcfDataManager", "SaveData", """Ambito"":""RUBRICA"",""Modulo"":""RUBRICA"",""Chiave"":"""",""DataToSave"":""RUBRICA.NOME|Vittorio|"",""SessionID"":""t"""))
        ' A blank Chiave gives a new key, larger than the earlier one because keys come from the
        ' scope's counter.
        Assert.True(CInt(other) > CInt(key))
        Assert.Equal("Vittorio", Record(other, "RUBRICA.NOME")("NOME"))
        'no key at all is a new record too
        Dim unkeyed As String = CStr(Result("WcfDataManager", "SaveData", """Ambito"":""RUBRICA"",""Modulo"":""RUBRICA"",""DataToSave"":""RUBRICA.NOME|Senza chiave|"",""SessionID"":""t"""))
        Assert.Equal("Senza chiave", Record(unkeyed, "RUBRICA.NOME")("NOME"))
        'a cleared date is saved empty
        Result("WcfDatiInLingua", "SaveData", """Ambito"":""RUBRICA"",""Modulo"":""RUBRICA"",""Chiave"":""" & key & """,""DataToSave"":[[""RUBRICA.NOME"",""Ugo""],[""RUBRICA.NASCITA"",""""]],""SessionID"":""t""")
        Dim cleared = Record(key, "RUBRICA.NOME,RUBRICA.NASCITA")
        Assert.Equal({"Ugo", ""}, {cleared("NOME"), cleared("NASCITA")})
    End Sub

    <Fact>
    Public Sub J25_SaveWithChildrenGivesThemTheParentKey()
        Dim child As String = "{""ambito"":""RUBRICA"",""modulo"":""RUBRICA"",""mainString"":""RUBRICA.NOME|Figlio di {PARENT_KEY}|"",""children"":[]}"
        ' Each child's mainString has {PARENT_KEY} replaced by the parent's new key. The answer
        ' mirrors the tree: an id for each node, with its children.
        Dim tree = CType(Result("WcfDataManager", "saveDataWithChildren", """Data"":{""ambito"":""RUBRICA"",""modulo"":""RUBRICA"",""mainString"":""RUBRICA.NOME|Padre|"",""children"":[" & child & "]}"), Dictionary(Of String, Object))
        Dim parent As String = CStr(tree("id"))
        Dim son = CType(CType(tree("children"), Object()).Single(), Dictionary(Of String, Object))
        Assert.Equal("Padre", Record(parent, "RUBRICA.NOME")("NOME"))
        Assert.Equal("Figlio di " & parent, Record(CStr(son("id")), "RUBRICA.NOME")("NOME"))
    End Sub

    <Fact>
    Public Sub J25_CustomUpdateSqlOfAScope()
        Dim key As String = SaveNew("NOME", "Shaq", "COGNOME", "Neal")
        'RUBRICARAPIDA updates by its custom SQL: only the name, the quote doubled
        Result("WcfDatiInLingua", "SaveData", """Ambito"":""RUBRICARAPIDA"",""Modulo"":""RUBRICA"",""Chiave"":""" & key & """,""DataToSave"":[[""RUBRICA.NOME"",""Shaquille O'Neal""],[""RUBRICA.COGNOME"",""ignorato""]],""SessionID"":""t""")
        Dim row = Record(key, "RUBRICA.NOME,RUBRICA.COGNOME")
        Assert.Equal({"Shaquille O'Neal", "Neal"}, {row("NOME"), row("COGNOME")})
    End Sub

    Private Function Delete(service As String, key As String, mode As String, Optional sid As String = Sid) As Object
        ' Mode "L" deletes logically, "F" physically and "G" by the grid's rights; any other
        ' letter answers False.
        Return Result(service, "DeleteItem", """Ambito"":""RUBRICA"",""IdItem"":""" & key & """,""Mode"":""" & mode & """", sid)
    End Function

    <Fact>
    Public Sub J26_DeleteLogicallyPhysicallyOrByTheGridsRights()
        ' Five records, so each way of deleting gets its own.
        Dim keys As String() = Enumerable.Range(1, 5).Select(Function(i) SaveNew("NOME", "Da eliminare " & i)).ToArray()
        Assert.Equal(True, Delete("WcfDataManager", keys(0), "L"))
        Assert.Equal(True, Delete("WcfDataManager", keys(1), "F"))
        Assert.Equal(True, Delete("WcfDatiInLingua", keys(2), "L"))
        ' A logical delete keeps the record readable, with ELIMINATO set to "1"; a physical one
        ' leaves no row, so Record answers Nothing.
        Assert.Equal("1", Record(keys(0), "RUBRICA.ELIMINATO")("ELIMINATO"))
        Assert.Null(Record(keys(1), "RUBRICA.ELIMINATO"))
        Assert.Equal("1", Record(keys(2), "RUBRICA.ELIMINATO")("ELIMINATO"))
        'mode G: the grid's standard view decides (grDelete 2 = physically)
        Assert.Equal("2/2", Result("WcfDatiInLingua", "DeleteItems", """Ambito"":""RUBRICA"",""ItemIds"":[""" & keys(3) & """,""" & keys(4) & """],""Mode"":""G"",""IdAclGriglia"":"""""))
        Assert.Null(Record(keys(3), "RUBRICA.NOME"))
        Assert.Null(Record(keys(4), "RUBRICA.NOME"))
    End Sub

    <Fact>
    Public Sub J26_CustomDeleteSqlAndUnknownMode()
        Dim key As String = SaveNew("NOME", "Da tenere")
        'RUBRICA's DELETE_F custom SQL keeps the record, deleted logically
        Assert.Equal(True, Delete("WcfDatiInLingua", key, "F"))
        Assert.Equal("1", Record(key, "RUBRICA.ELIMINATO")("ELIMINATO"))
        ' Both services answer False to the unknown mode "X".
        Assert.Equal(False, Delete("WcfDatiInLingua", key, "X"))
        Assert.Equal(False, Delete("WcfDataManager", key, "X"))
    End Sub

    Private Function Matrix(service As String, id As String, key As String) As Dictionary(Of String, Object)()
        ' Id picks the matrix: 101 is phones and 1010 addresses. Key is the parent record.
        Return Rows(service, "GetDatiMatriciale", """Id"":""" & id & """,""Key"":""" & key & """")
    End Function

    <Fact>
    Public Sub J27_MatrixRowsWithDropDownTexts()
        ' All three services must answer the same rows and values.
        For Each service In {"WcfDatiInLingua", "WcfUXManager", "WcfUtil"}
            Dim phone = Matrix(service, "101", "R1").Single()
            Assert.Equal({"080 1234567", "Ufficio", "TELEFONI"}, {phone("NUMERO"), phone("TIPONUMERO"), phone("CODATTRIBPADRE")})
            Dim address = Matrix(service, "1010", "R1").Single()
            ' The drop-down column TIPOINDIRIZZO comes back as "code;#text", here "L;#Lavoro".
            Assert.Equal({"Via Sparano 10", "L;#Lavoro"}, {address("VIA"), address("TIPOINDIRIZZO")})
        Next
        'UXManager adds each column again under its view name
        Assert.Equal("L;#Lavoro", Matrix("WcfUXManager", "1010", "R1").Single()("vmRUBRICA$TIPOINDIRIZZO"))
    End Sub

    Private Function SaveRow(service As String, key As String, code As String, data As String) As Object
        ' Chiave is "<parent key>|<row code>", where code "0" inserts a new row and an existing
        ' code updates it. DatiDaSalvare is "field|value|" pairs, with the last "|" optional.
        Return Result(service, "saveDataMatr", """CodMatriciale"":""RUBRICA_1010"",""Chiave"":""" & key & "|" & code & """,""DatiDaSalvare"":""" & data & """")
    End Function

    Private Function Codes(key As String) As List(Of String)
        ' Codes are sorted by number, not as text, so "10" comes after "9".
        Return Matrix("WcfDatiInLingua", "1010", key).Select(Function(r) CStr(r("CODICE"))).OrderBy(Function(c) CInt(c)).ToList()
    End Function

    <Fact>
    Public Sub J28_SaveAndUpdateMatrixRows()
        Dim key As String = SaveNew("NOME", "Con indirizzi")
        ' DatiInLingua answers the new row's code when inserting, while DataManager answers True.
        ' Updating by code answers that code again and changes only VIA, so TIPOINDIRIZZO stays
        ' "C", read back as "C;#Casa".
        Dim first As String = CStr(SaveRow("WcfDatiInLingua", key, "0", "INDIRIZZI.VIA|Via Roma 1|INDIRIZZI.TIPOINDIRIZZO|C|"))
        Assert.Equal(True, SaveRow("WcfDataManager", key, "0", "INDIRIZZI.VIA|Via Po 2|INDIRIZZI.TIPOINDIRIZZO|L"))
        Assert.Equal(first, SaveRow("WcfDatiInLingua", key, first, "INDIRIZZI.VIA|Via Roma 3"))
        Dim rows = Matrix("WcfDatiInLingua", "1010", key).OrderBy(Function(r) CInt(r("CODICE"))).ToArray()
        Assert.Equal({first, "Via Roma 3", "C;#Casa"}, {rows(0)("CODICE"), rows(0)("VIA"), rows(0)("TIPOINDIRIZZO")})
        Assert.Equal({"Via Po 2", "L;#Lavoro"}, {rows(1)("VIA"), rows(1)("TIPOINDIRIZZO")})
        'a key without the row code, or an odd list of field/value
        Assert.Null(SaveRow("WcfDatiInLingua", key, "0|1", "INDIRIZZI.VIA|x"))
        Assert.Equal(False, SaveRow("WcfDataManager", key, "0", "INDIRIZZI.VIA"))
        Assert.Equal(2, Codes(key).Count)
    End Sub

    <Fact>
    Public Sub J28_DeleteMatrixRowsOneByOneOrAll()
        Dim key As String = SaveNew("NOME", "Trasloco")
        For i As Integer = 1 To 4
            SaveRow("WcfDatiInLingua", key, "0", "INDIRIZZI.VIA|Via " & i & "|INDIRIZZI.TIPOINDIRIZZO|C")
        Next
        Dim c As List(Of String) = Codes(key)
        ' Three ways of deleting one row: DeleteItemMatr by parent and code list, and
        ' DelAttributiMat by row code with or without CodAttribPadre. Only the fourth row remains.
        Assert.Equal(True, Result("WcfDatiInLingua", "DeleteItemMatr", """Ambito"":""RUBRICA"",""ChiavePadre"":""" & key & """,""CodiciRigaTabellaMatriciale"":[""" & c(0) & """]"))
        Assert.Equal(True, Result("WcfDataManager", "DelAttributiMat", """IdPadreMatriciale"":""" & c(1) & """"))
        Assert.Equal(True, Result("WcfDatiInLingua", "DelAttributiMat", """IdPadreMatriciale"":""" & c(2) & """,""CodAttribPadre"":""INDIRIZZI"""))
        Assert.Equal({c(3)}, Codes(key))
        ' A row code that isn't a plain number answers False from both operations.
        Assert.Equal(False, Result("WcfDatiInLingua", "DelAttributiMat", """IdPadreMatriciale"":""1 OR 1=1"",""CodAttribPadre"":""INDIRIZZI"""))
        Assert.Equal(False, Result("WcfDatiInLingua", "DeleteItemMatr", """Ambito"":""RUBRICA"",""ChiavePadre"":""" & key & """,""CodiciRigaTabellaMatriciale"":[""1 OR 1=1""]"))
        ' DeleteAllMatr clears the record's rows of the matrices named, or of every matrix when
        ' the list is "*".
        Assert.Equal(True, Result("WcfDatiInLingua", "DeleteAllMatr", """Ambito"":""RUBRICA"",""IdItem"":""" & key & """,""matrList"":[""INDIRIZZI""]"))
        Assert.Empty(Codes(key))
        Dim other As String = SaveNew("NOME", "Trasloco 2")
        SaveRow("WcfDataManager", other, "0", "INDIRIZZI.VIA|Via 5|INDIRIZZI.TIPOINDIRIZZO|C")
        Assert.Equal(True, Result("WcfDataManager", "DeleteAllMatr", """Ambito"":""RUBRICA"",""IdItem"":""" & other & """,""matrList"":[""*""]"))
        Assert.Empty(Codes(other))
    End Sub

    <Fact>
    Public Sub J28_CopyMatrixRowsReplacesTheTargets()
        Dim key As String = SaveNew("NOME", "Copia")
        SaveRow("WcfDatiInLingua", key, "0", "INDIRIZZI.VIA|Via vecchia|INDIRIZZI.TIPOINDIRIZZO|C")
        Dim body As String = """IDPadre"":""R1"",""nomeAttributoMatriciale"":""INDIRIZZI"",""idFiglio"":""" & key & """"
        ' Without a UserSID the copy answers False and the target keeps its old row.
        Assert.Equal(False, Result("WcfDatiInLingua", "CopiaMatriciale", body, Nothing))
        Assert.Equal("Via vecchia", Matrix("WcfDatiInLingua", "1010", key).Single()("VIA"))
        Assert.Equal(True, Result("WcfDatiInLingua", "CopiaMatriciale", body))
        ' A second copy still leaves a single row, so copying replaces the target's rows instead
        ' of adding to them. R1's own row is unchanged.
        Assert.Equal(True, Result("WcfDatiInLingua", "CopiaMatriciale", body))
        Dim copy = Matrix("WcfDatiInLingua", "1010", key).Single()
        Assert.Equal({"Via Sparano 10", "L;#Lavoro"}, {copy("VIA"), copy("TIPOINDIRIZZO")})
        Assert.Equal("Via Sparano 10", Matrix("WcfDatiInLingua", "1010", "R1").Single()("VIA"))
    End Sub

    <Fact>
    Public Sub J30_ChangesOfATableSinceADate()
        SaveNew("NOME", "Nuovo")
        ' Builds the \/Date(ms)\/ form: milliseconds since 1 January 1970 UTC, so 2 January 1970
        ' 00:00 UTC gives \/Date(86400000)\/. Both sides are UTC, so no time zone offset enters.
        Dim since As Func(Of Date, String) = Function(d) """tabella"":""RUBRICA"",""data"":""\/Date(" & CLng((d - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds) & ")\/"""
        For Each service In {"WcfDatiInLingua", "WcfDataManager"}
            ' No UserSID is sent. A day back answers True because SaveNew has just changed
            ' RUBRICA, a day ahead answers False, and a table name with extra text appended
            ' answers False.
            Assert.Equal(True, Result(service, "VerificaModifiche", since(Date.UtcNow.AddDays(-1)), Nothing))
            Assert.Equal(False, Result(service, "VerificaModifiche", since(Date.UtcNow.AddDays(1)), Nothing))
            Assert.Equal(False, Result(service, "VerificaModifiche", since(Date.UtcNow.AddDays(-1)).Replace("RUBRICA", "RUBRICA; DROP TABLE RUBRICA"), Nothing))
        Next
    End Sub

End Class
