Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

'The file and folder manager (J35, WcfFileManager) through the program's start. Each test makes its own folder
'in the scope FILEJ35; the owners other than admin (user 1 of domain 1) are plain ids of the domains 35 and 36.
<Collection("start")>
Public Class FileJobTests

    ''' <summary>
    ''' Session sent as UserSID by Fm and UploadStream and in the DownloadFile bodies built inline;
    ''' J35_UnknownSidAndUnknownFile overrides it through Fm's userSid parameter.
    ''' </summary>
    Private Const Sid As String = "7B805B7EC5B4480580164E21FA4388DF"
    ''' <summary>
    ''' Shared by every class of the "start" collection, so folders and files made here persist
    ''' across tests; each test therefore checks only the folder it creates.
    ''' </summary>
    Private ReadOnly app As StartFixture
    ''' <summary>
    ''' MaxJsonLength is raised to Integer.MaxValue so base64 file contents in bodies and results
    ''' are not refused by the serializer's default length limit.
    ''' </summary>
    Private ReadOnly js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(fixture As StartFixture)
        ' xUnit hands the collection fixture in through this constructor.
        app = fixture
    End Sub

    'The result of a WcfFileManager operation called with the body's members (the SID first, unless given).
    Private Function Fm(operation As String, body As Object, Optional userSid As String = Sid) As Object
        ' Serializing the anonymous object and reading it back as a dictionary makes its members
        ' editable, so UserSID can be added without every caller declaring it.
        Dim members As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(js.Serialize(body))
        ' A UserSID already in the body is kept; otherwise the userSid parameter, which defaults
        ' to Sid, is added.
        members("UserSID") = If(members.ContainsKey("UserSID"), members("UserSID"), userSid)
        ' The result stays an Object as app.Result gives it: callers compare it with strings, with
        ' an Integer (GetIdFileIfExists) or with Nothing (GetFileInfo under an unknown SID).
        Return app.Result("WcfFileManager", operation, js.Serialize(members))
    End Function

    Private Function Rows(result As Object) As Dictionary(Of String, Object)()
        ' Expects a JSON array of objects as text; a non-string result or non-object elements make
        ' CStr or Cast throw, which fails the test.
        Return CType(js.DeserializeObject(CStr(result)), Object()).Cast(Of Dictionary(Of String, Object)).ToArray()
    End Function

    Private Function NewFolder(descrizione As String, idUtente As Integer, idDominio As Integer, priv As String, publ As String) As String
        ' Folders are made at the root (IdParent "0") of FILEJ35, with Priv and Publ passed on as
        ' the given strings; the answer is the new folder's id, which every later call uses.
        Return Fm("NewFolder", New With {.Ambito = "FILEJ35", .IdUtente = CStr(idUtente), .IdDominio = CStr(idDominio), .Descrizione = descrizione, .Priv = priv, .Publ = publ, .IdParent = "0"})
    End Function

    ''' <summary>
    ''' Owner defaults to user 1 of domain 1 and Overwrite to "false", so a second upload with the
    ''' same name gets a new id unless overwrite:="true" is passed; the domain goes in Dominio here,
    ''' not IdDominio as in NewFolder.
    ''' </summary>
    Private Function Upload(folder As String, name As String, content As Byte(), priv As String, publ As String, Optional idUtente As Integer = 1, Optional dominio As Integer = 1, Optional overwrite As String = "false") As String
        ' The content travels base64-encoded in FileStream.
        Return Fm("UploadFile", New With {.Ambito = "FILEJ35", .Dominio = CStr(dominio), .IdUtente = CStr(idUtente), .FileName = name, .FileStream = Convert.ToBase64String(content),
                                          .Folder = folder, .FileType = "application/octet-stream", .Overwrite = overwrite, .Priv = priv, .Publ = publ})
    End Function

    'UploadFileStream's body: a line of JSON with UploadFile's other fields, then the file's bytes.
    Private Function UploadStream(folder As String, name As String, content As Byte(), priv As String, publ As String) As String
        ' The vbLf at the end is what divides the JSON head from the raw bytes; the SID sits
        ' inside this head because the body is not JSON alone and cannot pass through Fm.
        Dim head As String = js.Serialize(New With {.UserSID = Sid, .Ambito = "FILEJ35", .Dominio = "1", .IdUtente = "1", .FileName = name, .Folder = folder,
                                                    .FileType = "image/png", .Overwrite = "false", .Priv = priv, .Publ = publ}) & vbLf
        ' WebClient is used directly because this body is binary, which app.Result's JSON bodies
        ' cannot carry.
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/octet-stream"
            ' UTF-8 head bytes followed by the untouched content form one octet-stream POST to
            ' UploadFileStream under app.Url.
            Dim reply As Byte() = client.UploadData(app.Url & "WcfFileManager.svc/UploadFileStream", Encoding.UTF8.GetBytes(head).Concat(content).ToArray())
            ' The reply is a JSON object carrying the answer under UploadFileStreamResult; that
            ' string is the new file's id.
            Return js.Deserialize(Of Dictionary(Of String, String))(Encoding.UTF8.GetString(reply))("UploadFileStreamResult")
        End Using
    End Function

    Private Function Names(idFolder As String, idUtente As Integer, idDominio As Integer) As String()
        ' File names of a folder as the given user and domain see them; the visibility tests
        ' compare these arrays in order.
        Return Rows(Fm("GetFilesFromFolder", New With {.Ambito = "FILEJ35", .IdUtente = CStr(idUtente), .IdDominio = CStr(idDominio), .IdFolder = idFolder})).Select(Function(r) CStr(r("FileName"))).ToArray()
    End Function

    Private Function FolderIds(idUtente As Integer, idDominio As Integer) As String()
        ' Ids of the folders GetMyFolders gives the user and domain, used to check whether a
        ' folder is visible to them.
        Return Rows(Fm("GetMyFolders", New With {.Ambito = "FILEJ35", .IdUtente = CStr(idUtente), .IdDominio = CStr(idDominio)})).Select(Function(r) CStr(r("Id"))).ToArray()
    End Function

    <Fact>
    Public Sub J35_UploadListDownloadDelete()
        Dim folder As String = NewFolder("Contratti", 1, 1, "0", "0")
        ' The new folder is listed for its owner at once.
        Assert.Contains(folder, FolderIds(1, 1))
        Dim testo As Byte() = Encoding.UTF8.GetBytes("contratto firmato")
        ' Bytes such as 0 and 255 check that the stream upload keeps binary content unchanged.
        Dim immagine As Byte() = {137, 80, 78, 71, 0, 10, 13, 255, 10}
        ' Flags are given as "true"/"false" here and as "0"/"1" in the next upload; both spellings
        ' are accepted.
        Dim idTesto As String = Upload(folder, "contratto.txt", testo, "true", "false")
        Dim idImmagine As String = UploadStream(folder, "firma.png", immagine, "0", "1")
        ' Both the base64 upload and the stream upload are listed, in upload order.
        Assert.Equal({"contratto.txt", "firma.png"}, Names(folder, 1, 1))

        Dim info = js.Deserialize(Of Dictionary(Of String, String))(CStr(Fm("GetFileInfo", New With {.Ambito = "FILEJ35", .IdFile = idImmagine})))
        ' The stream upload keeps its head's FileType and flags; Priv "0" and Publ "1" read back
        ' as "False" and "True".
        Assert.Equal({"firma.png", "image/png", folder, "False", "True"}, {info("FileName"), info("FileType"), info("IdFolder"), info("Priv"), info("Publ")})
        ' Both services must answer DownloadFile with the same base64 content for the same id.
        For Each service In {"WcfFileManager", "WcfUXManager"}
            Assert.Equal(Convert.ToBase64String(testo), app.Result(service, "DownloadFile", js.Serialize(New With {.UserSID = Sid, .Ambito = "FILEJ35", .IdFile = idTesto})))
            Assert.Equal(Convert.ToBase64String(immagine), app.Result(service, "DownloadFile", js.Serialize(New With {.UserSID = Sid, .Ambito = "FILEJ35", .IdFile = idImmagine})))
        Next

        ' DeleteFile answers with the id it removed.
        Assert.Equal(idTesto, Fm("DeleteFile", New With {.Ambito = "FILEJ35", .IdFile = idTesto}))
        Assert.Equal({"firma.png"}, Names(folder, 1, 1))
        ' A deleted file downloads as an empty string, not as an error text.
        Assert.Equal("", Fm("DownloadFile", New With {.Ambito = "FILEJ35", .IdFile = idTesto}))
    End Sub

    <Fact>
    Public Sub J35_PrivSeenByItsOwnerPublByEveryoneNeitherByTheDomain()
        ' Folder owned by user 3501 of domain 35 and public, which is why user 3503 of domain 36
        ' sees it in the FolderIds check.
        Dim folder As String = NewFolder("Visibili", 3501, 35, "0", "1")
        ' The three files carry Priv only, neither flag and Publ only, with one-byte contents 1, 2
        ' and 3.
        Dim privato As String = Upload(folder, "privato.txt", {1}, "1", "0", 3501, 35)
        Dim comune As String = Upload(folder, "comune.txt", {2}, "0", "0", 3501, 35)
        Dim pubblico As String = Upload(folder, "pubblico.txt", {3}, "0", "1", 3501, 35)
        'the caller (user 1 of domain 1) downloads only the public one
        For Each service In {"WcfFileManager", "WcfUXManager"}
            ' The caller is not the owner, so the private file downloads as "".
            Assert.Equal("", app.Result(service, "DownloadFile", js.Serialize(New With {.UserSID = Sid, .Ambito = "FILEJ35", .IdFile = privato})))
            ' A comma-separated IdFile list answers a JSON array with one FileContent per readable
            ' file: only pubblico's byte 3 comes back, base64 "Aw==".
            Assert.Equal("[{""FileContent"":""Aw==""}]", app.Result(service, "DownloadFile", js.Serialize(New With {.UserSID = Sid, .Ambito = "FILEJ35", .IdFile = privato & "," & comune & "," & pubblico})))
        Next
        ' GetImagePage also answers "" for a file the caller may not read.
        Assert.Equal("", Fm("GetImagePage", New With {.IdFile = comune}))
        ' The owner sees all three files, another user of domain 35 sees all but privato, and a
        ' user of domain 36 sees pubblico only.
        Assert.Equal({"comune.txt", "privato.txt", "pubblico.txt"}, Names(folder, 3501, 35))
        Assert.Equal({"comune.txt", "pubblico.txt"}, Names(folder, 3502, 35))
        Assert.Equal({"pubblico.txt"}, Names(folder, 3503, 36))
        Assert.Contains(folder, FolderIds(3503, 36))
        ' UpdateFile answers the file's id; making comune public lets domain 36 list it
        ' afterwards.
        Assert.Equal(comune, Fm("UpdateFile", New With {.Ambito = "FILEJ35", .Priv = "false", .Publ = "true", .IdFile = comune}))
        Assert.Equal({"comune.txt", "pubblico.txt"}, Names(folder, 3503, 36))
    End Sub

    <Fact>
    Public Sub J35_FileLookedUpByNameAndOverwrittenOnlyWhenAsked()
        Dim folder As String = NewFolder("Versioni", 1, 1, "0", "0")
        Dim id As String = Upload(folder, "listino.csv", Encoding.UTF8.GetBytes("v1"), "0", "0")
        ' GetIdFileIfExists answers an Integer, hence CInt(id); the same name looked up in folder
        ' "0" answers 0.
        Assert.Equal(CInt(id), Fm("GetIdFileIfExists", New With {.FileName = "listino.csv", .IdFolder = folder}))
        Assert.Equal(0, Fm("GetIdFileIfExists", New With {.FileName = "listino.csv", .IdFolder = "0"}))
        ' With overwrite "true" the existing id comes back and the content becomes "v2".
        Assert.Equal(id, Upload(folder, "listino.csv", Encoding.UTF8.GetBytes("v2"), "0", "0", overwrite:="true"))
        Assert.Equal(Convert.ToBase64String(Encoding.UTF8.GetBytes("v2")), Fm("DownloadFile", New With {.Ambito = "FILEJ35", .IdFile = id}))
        ' Without overwrite a new id is made, so two files named listino.csv coexist in the
        ' folder.
        Assert.NotEqual(id, Upload(folder, "listino.csv", Encoding.UTF8.GetBytes("v3"), "0", "0"))
        Assert.Equal({"listino.csv", "listino.csv"}, Names(folder, 1, 1))
    End Sub

    <Fact>
    Public Sub J35_FolderEditedAndDeletedByItsOwnerOnlyWhenEmpty()
        ' Priv "1" on the folder hides it from user 3502 of the same domain.
        Dim folder As String = NewFolder("Bozze", 3501, 35, "1", "0")
        Assert.Contains(folder, FolderIds(3501, 35))
        Assert.DoesNotContain(folder, FolderIds(3502, 35))
        ' EditFolder also resets Priv to "0", so after the owner's edit user 3502 sees the folder
        ' under its new description.
        Dim edit = Function(idUtente As String) Fm("EditFolder", New With {.Ambito = "FILEJ35", .IdUtente = idUtente, .IdDominio = "35", .IdFolder = folder, .Descrizione = "Definitivi", .Priv = "0", .Publ = "0", .IdParent = "0"})
        ' A user who is not the owner gets the same text as for a missing folder.
        Assert.Equal("ERR: cartella non trovata", edit("3502"))
        Assert.Equal(folder, edit("3501"))
        ' Single also checks that the folder is listed exactly once.
        Dim mostrata = Rows(Fm("GetMyFolders", New With {.Ambito = "FILEJ35", .IdUtente = "3502", .IdDominio = "35"})).Single(Function(r) CStr(r("Id")) = folder)
        Assert.Equal("Definitivi", mostrata("Descrizione"))

        Dim file As String = Upload(folder, "bozza.txt", {1}, "0", "0", 3501, 35)
        Dim delete = Function() Fm("DeleteFolder", New With {.Ambito = "FILEJ35", .IdUtente = "3501", .IdDominio = "35", .IdFolder = folder})
        ' A folder that still holds a file is not deleted; the answer does not say whether it was
        ' missing or non-empty.
        Assert.Equal("ERR: cartella non trovata o non vuota", delete())
        Fm("DeleteFile", New With {.Ambito = "FILEJ35", .IdFile = file})
        ' Once the folder is empty, DeleteFolder answers its id.
        Assert.Equal(folder, delete())
        Assert.DoesNotContain(folder, FolderIds(3501, 35))
    End Sub

    <Fact>
    Public Sub J35_ImagePageWrittenUnderTheAppPathAndReadBack()
        Dim folder As String = NewFolder("Immagini", 1, 1, "0", "0")
        ' Arbitrary bytes including 0 and 255, read back unchanged below.
        Dim bytes As Byte() = {71, 73, 70, 56, 0, 255}
        Dim id As String = Upload(folder, "logo.gif", bytes, "0", "0")
        ' GetImagePage writes the file and answers a relative path of the form
        ' FileManager/<id>_<name>; for id 57 that would be "FileManager/57_logo.gif".
        Dim page As String = Fm("GetImagePage", New With {.IdFile = id})
        Assert.Equal("FileManager/" & id & "_logo.gif", page)
        ' GetPhysicalFile takes that relative path in a lowercase filepath member and answers the
        ' bytes as base64.
        Assert.Equal(Convert.ToBase64String(bytes), Fm("GetPhysicalFile", New With {.filepath = page}))
    End Sub

    <Fact>
    Public Sub J35_UnknownSidAndUnknownFile()
        ' Under an unknown SID GetFileInfo answers Nothing rather than "".
        Assert.Null(Fm("GetFileInfo", New With {.Ambito = "FILEJ35", .IdFile = "1"}, "sconosciuto"))
        For Each op In {"GetFileInfo", "DownloadFile", "GetImagePage"}
            ' With a valid SID, reads of a missing id answer "".
            Assert.Equal("", Fm(op, New With {.Ambito = "FILEJ35", .IdFile = "424242"}))
        Next
        For Each op In {"DeleteFile", "UpdateFile"}
            ' Writes on a missing id answer an error text instead.
            Assert.Equal("ERR: file non trovato", Fm(op, New With {.Ambito = "FILEJ35", .IdFile = "424242"}))
        Next
    End Sub

End Class
