' Declares the WCF contract for file and folder operations scoped by Ambito, user and domain.
' Every operation returns a String except GetIdFileIfExists, which returns an Integer. Uploads
' come in two forms: UploadFile carries the file content as a String together with its metadata.
' UploadFileStream takes a Stream as its only parameter, which is the shape WCF streamed transfer
' requires, so any metadata for that call has to arrive some other way.
Imports System.IO
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation

<ServiceContract()>
    Public Interface IWcfFileManager
    ''''<summary>
    ''''Restituisce la versione corrente dell'assembly
    ''''</summary>
    ''''<returns></returns>
    <OperationContract()>
    Function getVersion() As String

    ''' <summary>
    ''' Overwrite, Priv and Publ are passed as strings rather than Booleans, so caller and
    ''' implementation must agree on their text values.
    ''' </summary>
    <OperationContract()>
    Function UploadFile(ByVal UserSID As String, ByVal Ambito As String, ByVal Dominio As String, ByVal IdUtente As String, ByVal FileName As String, ByVal FileStream As String, ByVal Folder As String, ByVal FileType As String, ByVal Overwrite As String, ByVal Priv As String, ByVal Publ As String) As String


    '''' <param name="FileStream">stream contenente il file da caricare</param>
    <OperationContract()>
    Function UploadFileStream(ByVal FileStream As Stream) As String
    <OperationContract()>
    Function DeleteFile(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String
    <OperationContract()>
    Function UpdateFile(ByVal UserSID As String, ByVal Ambito As String, ByVal Priv As String, ByVal Publ As String, ByVal IdFile As String) As String
    <OperationContract()>
    Function DownloadFile(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String
    <OperationContract()>
    Function GetFileInfo(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String
    <OperationContract()>
    Function GetMyFolders(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String) As String
    ''' <summary>
    ''' NewFolder and EditFolder share Descrizione, Priv, Publ and IdParent; EditFolder adds an
    ''' IdFolder before them.
    ''' </summary>
    <OperationContract()>
    Function NewFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal Descrizione As String, ByVal Priv As String, ByVal Publ As String, ByVal IdParent As String) As String
    <OperationContract()>
    Function EditFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal IdFolder As String, ByVal Descrizione As String, ByVal Priv As String, ByVal Publ As String, ByVal IdParent As String) As String
    <OperationContract()>
    Function DeleteFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal IdFolder As String) As String
    <OperationContract()>
    Function GetFilesFromFolder(ByVal UserSID As String, ByVal Ambito As String, ByVal IdUtente As String, ByVal IdDominio As String, ByVal IdFolder As String) As String
    ''' <summary>
    ''' GetPhysicalFile is addressed by a path string instead of an IdFile.
    ''' </summary>
    <OperationContract()>
    Function GetPhysicalFile(ByVal UserSID As String, ByVal filepath As String) As String

    <OperationContract()>
    Function GetImagePage(ByVal UserSID As String, ByVal IdFile As String) As String

    <OperationContract()>
    Function GetIdFileIfExists(ByVal UserSID As String, ByVal FileName As String, ByVal IdFolder As String) As Integer
End Interface
