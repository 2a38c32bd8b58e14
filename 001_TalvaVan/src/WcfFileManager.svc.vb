Imports System.Data.Common
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' The file and folder manager. A file is a row of OBJ_UPLOADEDFILES (its content as WcfUXManager.DownloadFile
''' reads it) in a folder of OBJ_FOLDERS (0: none), each of a scope (Ambito) and an owner (user and domain);
''' Priv makes it seen by its owner only, Publ by every user, neither by the users of the owner's domain.
''' The writes answer the record's Id, or "ERR: …"; an unknown SID gets Nothing.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WcfFileManager
    Implements IWcfFileManager

    ''' <summary>
    ''' Answered as is by getVersion, which checks no SID.
    ''' </summary>
    Private _version As String = "1.0.C"
    ''' <summary>
    ''' Read for DataConnOBJ and dbTypeData when MyUtil is built, and for GUIAppPath, the root used
    ''' by GetPhysicalFile and GetImagePage.
    ''' </summary>
    Dim GridSettings As New General.ParamGriglie
    ''' <summary>
    ''' Field initializers run in declaration order, so GridSettings is already set when this one
    ''' reads it; every Query runs on DataConnOBJ through MyUtil.
    ''' </summary>
    Dim MyUtil As New General.General(GridSettings.DataConnOBJ, GridSettings.dbTypeData)
    Dim wcfUtil As New Wcf_WsClasses.WcfUtility
    Dim WcfLogin As New WcfLogin
    ''' <summary>
    ''' Last error message of Query; callers that get Nothing from Query read it right away to build
    ''' "ERR: …". With InstanceContextMode.PerCall each request has its own instance, so the message
    ''' belongs to the current call.
    ''' </summary>
    Dim errore As String

    Friend Const Visibile As String = "(IdUtente = @IdUtente OR Publ = 1 OR (Priv = 0 AND IdDominio = @IdDominio))"
    ''' <summary>
    ''' FileContent is left out, so listings and GetFileInfo don't carry the bytes.
    ''' </summary>
    Private Const Colonne As String = "Id, FileName, FileType, IdFolder, Ambito, IdDominio, IdUtente, Priv, Publ, DataInserimento"

    <WebInvoke(UriTemplate:="/getVersion", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function getVersion() As String Implements IWcfFileManager.getVersion
        Return _version
    End Function

    ''' <summary>
    ''' FileStream is the file's content in Base64. With Overwrite the file of that name in the folder, if any,
    ''' takes the new content; else a new file is added.
    ''' </summary>
    <WebInvoke(UriTemplate:="/UploadFile", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function UploadFile(ByVal UserSID As String, ByVal Ambito As String, ByVal Dominio As String, ByVal IdUtente As String, ByVal FileName As String, ByVal FileStream As String, ByVal Folder As String, ByVal FileType As String, ByVal Overwrite As String, ByVal Priv As String, ByVal Publ As String) As String Implements IWcfFileManager.UploadFile
        ' FileStream must be valid Base64; otherwise FromBase64String throws here and nothing is
        ' written.
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        Return SaveFile(Ambito, Dominio, IdUtente, FileName, Convert.FromBase64String(FileStream), Folder, FileType, Overwrite, Priv, Publ)
    End Function

    ''' <summary>
    ''' The stream holds one line of JSON with UploadFile's other parameters, a line feed, then the file's bytes.
    ''' </summary>
    <WebInvoke(UriTemplate:="/UploadFileStream", Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.WrappedResponse)>
    Public Function UploadFileStream(ByVal FileStream As Stream) As String Implements IWcfFileManager.UploadFileStream
        Dim body As New MemoryStream()
        FileStream.CopyTo(body)
        Dim bytes As Byte() = body.ToArray()
        ' Only the first line feed splits header from content, so the content may itself hold byte
        ' 10, but the JSON header must be one line. With no line feed, fine is -1 and GetString
        ' throws.
        Dim fine As Integer = Array.IndexOf(bytes, CByte(10))
        Dim p = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(Encoding.UTF8.GetString(bytes, 0, fine))
        ' A key missing from the header reads as Nothing, which Flag and Val both turn into 0.
        Dim v = Function(name As String) If(p.ContainsKey(name), p(name), Nothing)
        If WcfLogin.getDatiUtenteBySID(v("UserSID")) Is Nothing Then Return Nothing
        ' Skip(fine + 1) drops the header and its line feed, leaving only the file's bytes.
        Return SaveFile(v("Ambito"), v("Dominio"), v("IdUtente"), v("FileName"), bytes.Skip(fine + 1).ToArray(), v("Folder"), v("FileType"), v("Overwrite"), v("Priv"), v("Publ"))
    End Function

    Private Function SaveFile(Ambito As String, Dominio As String, IdUtente As String, FileName As String, content As Byte(), Folder As String, FileType As String, Overwrite As String, Priv As String, Publ As String) As String
        ' Without Overwrite, or when FileId finds no file of that name in the folder, Id stays 0
        ' and a new row is inserted even if the name already exists. The match is on name and
        ' folder only, not on scope or owner.
        Dim Id As Integer = If(Flag(Overwrite) = 1, FileId(FileName, Folder), 0)
        Dim dt As DataTable
        If Id > 0 Then
            ' Only content, type, flags and date change; name, folder, scope and owner stay those
            ' of the existing row. Example: Overwrite "true" and "a.pdf" already in folder 3 with
            ' Id 17 gives the answer "17".
            dt = Query("UPDATE OBJ_UPLOADEDFILES SET FileContent = @FileContent, FileType = @FileType, Priv = @Priv, Publ = @Publ, DataInserimento = GETDATE() WHERE Id = @Id; SELECT @Id AS Id",
                       content, FileType, Flag(Priv), Flag(Publ), Id)
        Else
            ' Folder, Dominio and IdUtente go through Val, so "", Nothing or a non-numeric value
            ' becomes 0 (folder 0 meaning none); Ambito and FileType are bound as strings, Nothing
            ' becoming DBNull.
            dt = Query("INSERT INTO OBJ_UPLOADEDFILES (FileName, FileContent, IdFolder, Ambito, IdDominio, IdUtente, FileType, Priv, Publ, DataInserimento) " &
                       "VALUES (@FileName, @FileContent, @IdFolder, @Ambito, @IdDominio, @IdUtente, @FileType, @Priv, @Publ, GETDATE()); SELECT SCOPE_IDENTITY() AS Id",
                       FileName, content, CInt(Val(Folder)), Ambito, CInt(Val(Dominio)), CInt(Val(IdUtente)), FileType, Flag(Priv), Flag(Publ))
        End If
        ' Both branches end in a SELECT of the Id, so a successful dt has one row; CStr gives the
        ' Id as text.
        Return If(dt Is Nothing, "ERR: " & errore, CStr(dt.Rows(0)("Id")))
    End Function

    <WebInvoke(UriTemplate:="/DeleteFile", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteFile(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String Implements IWcfFileManager.DeleteFile
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' The DELETE matches on Id alone; when @@ROWCOUNT is 0 the answer is "ERR: file non
        ' trovato".
        Return Changed(Query("DELETE FROM OBJ_UPLOADEDFILES WHERE Id = @Id; SELECT @@ROWCOUNT AS N", IdFile), IdFile, "file non trovato")
    End Function

    ''' <summary>
    ''' Sets the file's Priv and Publ flags.
    ''' </summary>
    <WebInvoke(UriTemplate:="/UpdateFile", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function UpdateFile(ByVal UserSID As String, ByVal Ambito As String, ByVal Priv As String, ByVal Publ As String, ByVal IdFile As String) As String Implements IWcfFileManager.UpdateFile
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' Flag makes Priv and Publ 0 or 1; the values bind in the order @Priv, @Publ, @Id.
        Return Changed(Query("UPDATE OBJ_UPLOADEDFILES SET Priv = @Priv, Publ = @Publ WHERE Id = @Id; SELECT @@ROWCOUNT AS N", Flag(Priv), Flag(Publ), IdFile), IdFile, "file non trovato")
    End Function

    <WebInvoke(UriTemplate:="/DownloadFile", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DownloadFile(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String Implements IWcfFileManager.DownloadFile
        ' All three arguments go unchanged to a new WcfUXManager; this method makes no SID check
        ' of its own.
        Return New WcfUXManager().DownloadFile(UserSID, Ambito, IdFile)
    End Function

    ''' <summary>
    ''' The file's record without its content, "" for an unknown file.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetFileInfo", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetFileInfo(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String Implements IWcfFileManager.GetFileInfo
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        Dim dt As DataTable = Query("SELECT " & Colonne & " FROM OBJ_UPLOADEDFILES WHERE Id = @Id", IdFile)
        ' A failed query and an unknown Id both give "".
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
        ' Only the first converted row is serialized, so the answer is a single JSON object rather
        ' than an array.
        Return JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dt, False)(0))
    End Function

    ''' <summary>
    ''' The folders of the scope that the user IdUtente of IdDominio sees.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetMyFolders", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetMyFolders(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String) As String Implements IWcfFileManager.GetMyFolders
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' Values bind in order of first appearance: @Ambito, then @IdUtente and @IdDominio from
        ' Visibile.
        Return Rows(Query("SELECT Id, Descrizione, IdParent, IdDominio, IdUtente, Priv, Publ FROM OBJ_FOLDERS WHERE Ambito = @Ambito AND " & Visibile & " ORDER BY Descrizione",
                          Ambito, IdUtente, IdDominio))
    End Function

    <WebInvoke(UriTemplate:="/NewFolder", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function NewFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal Descrizione As String, ByVal Priv As String, ByVal Publ As String, ByVal IdParent As String) As String Implements IWcfFileManager.NewFolder
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' IdParent 0 (also from "" or Nothing via Val) makes a top-level folder; the answer is the
        ' new identity from SCOPE_IDENTITY.
        Dim dt As DataTable = Query("INSERT INTO OBJ_FOLDERS (Descrizione, IdParent, Ambito, IdDominio, IdUtente, Priv, Publ) VALUES (@Descrizione, @IdParent, @Ambito, @IdDominio, @IdUtente, @Priv, @Publ); SELECT SCOPE_IDENTITY() AS Id",
                                    Descrizione, CInt(Val(IdParent)), Ambito, CInt(Val(IdDominio)), CInt(Val(IdUtente)), Flag(Priv), Flag(Publ))
        Return If(dt Is Nothing, "ERR: " & errore, CStr(dt.Rows(0)("Id")))
    End Function

    ''' <summary>
    ''' Changes a folder of the user IdUtente of IdDominio.
    ''' </summary>
    <WebInvoke(UriTemplate:="/EditFolder", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function EditFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal IdFolder As String, ByVal Descrizione As String, ByVal Priv As String, ByVal Publ As String, ByVal IdParent As String) As String Implements IWcfFileManager.EditFolder
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' The WHERE on IdUtente and IdDominio limits edits to the owner's folders, so someone
        ' else's folder also changes no row and reads as not found.
        Return Changed(Query("UPDATE OBJ_FOLDERS SET Descrizione = @Descrizione, Priv = @Priv, Publ = @Publ, IdParent = @IdParent WHERE Id = @Id AND IdUtente = @IdUtente AND IdDominio = @IdDominio; SELECT @@ROWCOUNT AS N",
                             Descrizione, Flag(Priv), Flag(Publ), CInt(Val(IdParent)), IdFolder, IdUtente, IdDominio), IdFolder, "cartella non trovata")
    End Function

    ''' <summary>
    ''' Deletes an empty folder (no files, no folders in it) of the user IdUtente of IdDominio.
    ''' </summary>
    <WebInvoke(UriTemplate:="/DeleteFolder", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DeleteFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal IdFolder As String) As String Implements IWcfFileManager.DeleteFolder
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' The emptiness tests sit in the same DELETE, so a folder holding files or subfolders, a
        ' missing folder and another owner's folder all end with 0 rows and the one message. @Id
        ' appears three times but binds once, so three values suffice.
        Return Changed(Query("DELETE FROM OBJ_FOLDERS WHERE Id = @Id AND IdUtente = @IdUtente AND IdDominio = @IdDominio " &
                             "AND NOT EXISTS (SELECT 1 FROM OBJ_UPLOADEDFILES WHERE IdFolder = @Id) AND NOT EXISTS (SELECT 1 FROM OBJ_FOLDERS F WHERE F.IdParent = @Id); SELECT @@ROWCOUNT AS N",
                             IdFolder, IdUtente, IdDominio), IdFolder, "cartella non trovata o non vuota")
    End Function

    ''' <summary>
    ''' The files of the scope in the folder that the user IdUtente of IdDominio sees, without their content.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetFilesFromFolder", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetFilesFromFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal IdFolder As String) As String Implements IWcfFileManager.GetFilesFromFolder
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' IdFolder 0 lists the files outside any folder; the bind order is @IdFolder, @Ambito,
        ' @IdUtente, @IdDominio.
        Return Rows(Query("SELECT " & Colonne & " FROM OBJ_UPLOADEDFILES WHERE IdFolder = @IdFolder AND Ambito = @Ambito AND " & Visibile & " ORDER BY FileName",
                          CInt(Val(IdFolder)), Ambito, IdUtente, IdDominio))
    End Function

    ''' <summary>
    ''' The file at filepath under GUIAppPath in Base64, "" when there is none.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetPhysicalFile", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetPhysicalFile(ByVal UserSID As String, ByVal filepath As String) As String Implements IWcfFileManager.GetPhysicalFile
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        ' root is the absolute GUIAppPath with exactly one trailing separator, whether or not the
        ' setting ends in one.
        Dim root As String = Path.GetFullPath(GridSettings.GUIAppPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' "" & filepath turns Nothing into "". Leading slashes are dropped so Combine doesn't
        ' treat filepath as rooted, and GetFullPath resolves any . or .. segments. Example: root
        ' C:\app\ and "/img\a.png" give C:\app\img\a.png.
        Dim full As String = Path.GetFullPath(Path.Combine(root, ("" & filepath).TrimStart("/"c, "\"c).Replace("\"c, Path.DirectorySeparatorChar)))
        If Not File.Exists(full) Then Return ""
        ' The whole file is read into memory before it is encoded.
        Return Convert.ToBase64String(File.ReadAllBytes(full))
    End Function

    ''' <summary>
    ''' Writes the file under GUIAppPath (FileManager/&lt;Id&gt;_&lt;FileName&gt;), where the web application shows
    ''' it, and answers that path; "" for an unknown file or one the user doesn't see.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetImagePage", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetImagePage(ByVal UserSID As String, ByVal IdFile As String) As String Implements IWcfFileManager.GetImagePage
        ' Here visibility uses the SID's own user and domain, not values sent by the caller.
        Dim utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If utente Is Nothing Then Return Nothing
        Dim dt As DataTable = Query("SELECT Id, FileName, FileContent FROM OBJ_UPLOADEDFILES WHERE Id = @Id AND " & Visibile, IdFile, utente.USER_ID, utente.USER_DOMINIO)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
        ' Path.GetFileName keeps only the last segment of the stored name, so the copy lands
        ' directly in FileManager. Example: Id 42 and FileName "docs\pic.png" give
        ' "FileManager/42_pic.png".
        Dim relativo As String = "FileManager/" & dt.Rows(0)("Id").ToString & "_" & Path.GetFileName(dt.Rows(0)("FileName").ToString)
        Dim full As String = Path.Combine(GridSettings.GUIAppPath, relativo)
        ' Creates the FileManager folder on first use and does nothing when it already exists.
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        ' Each call rewrites the copy, so it always holds the record's current content.
        File.WriteAllBytes(full, dt.Rows(0)("FileContent"))
        Return relativo
    End Function

    ''' <summary>
    ''' The Id of the file of that name in the folder, 0 when there is none.
    ''' </summary>
    <WebInvoke(UriTemplate:="/GetIdFileIfExists", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetIdFileIfExists(ByVal UserSID As String, ByVal FileName As String, ByVal IdFolder As String) As Integer Implements IWcfFileManager.GetIdFileIfExists
        ' Nothing as an Integer is 0, so an unknown SID gets the same answer as a missing file.
        If WcfLogin.getDatiUtenteBySID(UserSID) Is Nothing Then Return Nothing
        Return FileId(FileName, IdFolder)
    End Function

    Private Function FileId(FileName As String, IdFolder As String) As Integer
        ' MIN returns one row even when nothing matches, with a NULL Id; when several files share
        ' the name, the lowest Id wins.
        Dim dt As DataTable = Query("SELECT MIN(Id) AS Id FROM OBJ_UPLOADEDFILES WHERE FileName = @FileName AND IdFolder = @IdFolder", FileName, CInt(Val(IdFolder)))
        ' A failed query also reads as 0.
        Return If(dt Is Nothing OrElse IsDBNull(dt.Rows(0)("Id")), 0, CInt(dt.Rows(0)("Id")))
    End Function

    Private Shared Function Flag(value As String) As Integer
        ' Only "1" and "true" in any letter case give 1; "0", "yes", "" or Nothing give 0.
        Return If(value = "1" OrElse LCase(value) = "true", 1, 0)
    End Function

    Private Function Rows(dt As DataTable) As String
        ' When Query gave Nothing, the answer is "ERR: " followed by the message it left in
        ' errore.
        Return If(dt Is Nothing, "ERR: " & errore, JsonConvert.SerializeObject(wcfUtil.ConvertDataTableToHashTable(dt, False)))
    End Function

    ''' <summary>
    ''' Id when the statement (ending in SELECT @@ROWCOUNT AS N) changed a row, else "ERR: " and the reason.
    ''' </summary>
    Private Function Changed(dt As DataTable, Id As String, nessuno As String) As String
        If dt Is Nothing Then Return "ERR: " & errore
        ' Example: DeleteFile on Id "9" answers "9" when N is 1 and "ERR: file non trovato" when N
        ' is 0.
        Return If(CInt(dt.Rows(0)("N")) > 0, Id, "ERR: " & nessuno)
    End Function

    ''' <summary>
    ''' The rows that sql answers on DataConnOBJ, its @parameters bound to values in the order they first appear
    ''' (as MyUtil.InsertUpdateDelete binds them); Nothing on an error, whose message is kept in errore.
    ''' </summary>
    Private Function Query(sql As String, ParamArray values() As Object) As DataTable
        ' getCommand gives Nothing on failure, with the reason in ReturnMessage; past this check,
        ' cmd is set, so Finally can close its connection.
        Dim cmd As DbCommand = MyUtil.getCommand(CommandType.Text, sql, "WcfFileManager.svc.vb", "")
        If cmd Is Nothing Then
            errore = MyUtil.ReturnMessage
            Return Nothing
        End If
        Try
            ' The lookbehind and \w+ skip @@ROWCOUNT, because its first @ is followed by @ and its
            ' second is preceded by one. Distinct keeps first appearances, so a name repeated in
            ' sql (as @Id in DeleteFolder) takes a single value. Example: SaveFile's UPDATE yields
            ' @FileContent, @FileType, @Priv, @Publ, @Id.
            Dim names = Regex.Matches(sql, "(?<!@)@\w+").Cast(Of Match).Select(Function(m) m.Value).Distinct().ToList()
            For i As Integer = 0 To names.Count - 1
                Dim param As DbParameter = cmd.CreateParameter()
                param.ParameterName = names(i)
                ' Nothing becomes DBNull.Value. Fewer values than names throw
                ' IndexOutOfRangeException, caught below as an error; extra values are ignored.
                param.Value = If(values(i), DBNull.Value)
                cmd.Parameters.Add(param)
            Next
            Dim dt As New DataTable("dtFiles")
            ' Load takes the reader's result set; for the write statements that is their closing
            ' SELECT of Id or N, which the callers read from the first row.
            dt.Load(cmd.ExecuteReader())
            Return dt
        Catch ex As Exception
            errore = ex.Message
            ' The error is logged with the SQL text, and its message is left in errore for the
            ' caller.
            MyUtil.ScriviLog(General.General.MessageType.Errore, "WcfFileManager", ex.Message, "WcfFileManager.svc.vb", "", sql)
            Return Nothing
        Finally
            ' Runs on success and on error, so every Query closes the connection of its command.
            cmd.Connection.Close()
        End Try
    End Function

End Class
