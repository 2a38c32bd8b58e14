Imports System.Net
Imports System.Web
Public Class ParamGriglie
    Private _User3i As Integer
    'settings Griglia
    Private _DataConn, _DataConnOBJ, _DataConnSQL, _DataConnTemplate, _SessionConn, _GUIAppPath, _GUIWSPath As String
    Private _GUICommPath, _GUILogPath, _GUIXmlPath, _GUIMailPath, _GUISqlPath, _GUIExpPath As String
    Private _GUIRicPath, _GUIJsPath, _GUIRdlcPath, _GUINewsletterLog, _GUINewsletterMedia, _GUINewsletterMediaUrl As String
    Private _GUIAppURL, _GUILogUrl, _dbTypeData As String
    Private _GUIDbName As String
    Private _GridSkinDir, _ImgFolder, _GriglieFolder, _SqlFileFolder As String
    Private _PathXML As String
    Private _PathJS As String
    Private _PathMail As String
    Private _Tab1Padding, _Tab1BgColor, _Tab2Padding, _Tab2BgColor As String
    Private _Tab2HeightDefault As Integer
    Private _UrlwsUtility, _UrlwsUserAndGroup, _NomeProgetto As String
    ''' <summary>
    ''' Default client and server names. They pick the remote parameter file path unless a
    ''' constructor overrides them, and they are later replaced by the values stored in the loaded
    ''' parameters.
    ''' </summary>
    Private _Cliente As String = "DEMO"
    Private _Server As String = "SERVER01"
    Private _EnableGridImport As Boolean
    ''' <summary>
    ''' Filled from the CustomProperties entry when parameters load. It stays Nothing if loading is
    ''' skipped, and GetCustomProperty then throws a NullReferenceException.
    ''' </summary>
    Private _CustomProperties As Dictionary(Of String, String)

    'costruttori multipli
    Public Sub New(ByVal Cliente As String, ByVal Server As String, ByVal Url As String)
        ' Both names must be non-empty to replace the defaults; passing only one keeps both
        ' defaults. Url is used only when there is no current HttpContext. Inside a request, the
        ' file is located from the request URL instead.
        If Not String.IsNullOrEmpty(Cliente) AndAlso Not String.IsNullOrEmpty(Server) Then
            _Cliente = Cliente
            _Server = Server
        End If
        CreaParametri(Url)
    End Sub
    Public Sub New(ByVal Url As String)
        CreaParametri(Url)
    End Sub
    Public Sub New()
        ' Requires a current request. Outside one, context is Nothing and reading Request throws a
        ' NullReferenceException.
        Dim context As HttpContext = HttpContext.Current
        Dim wClient As New WebClient
        Dim req As HttpRequest = context.Request
        Dim applicationurl As String = req.Url.Scheme & "://" & req.Url.Authority & req.ApplicationPath.TrimEnd("/") & "/"
        ' Fetches settings.txt from the application's own site on every construction, even when
        ' the parameters are already cached.
        Dim strm As IO.Stream = wClient.OpenRead(applicationurl.TrimEnd("/") & "/" & My.Settings.General_ParamDir & "/settings.txt")
        Dim srdr As New IO.StreamReader(strm)
        Dim str As String = srdr.ReadToEnd
        srdr.Close()
        ' Text before the first "/" becomes the client, and text between the first and second "/"
        ' becomes the server, taken verbatim including any line break. For example, "C1/S1" gives
        ' client C1 and server S1. Text without a "/" throws IndexOutOfRangeException.
        _Cliente = str.Split("/")(0)
        _Server = str.Split("/")(1)
        CreaParametri()
    End Sub
    ''' <summary>
    ''' The hard-coded folder and layout values are set first, so they hold even when the method
    ''' exits early. The rest comes from an encrypted JSON file chosen by client and server.
    ''' </summary>
    Sub CreaParametri(Optional ByVal url As String = Nothing)
        _dbTypeData = "1"
        _GridSkinDir = ""
        _ImgFolder = "~/Images/"
        _GriglieFolder = "ControlliGriglie/"
        _SqlFileFolder = "~/ControlliGriglie/SqlFiles/"
        _PathMail = "~/ModelliMail/"
        _Tab1Padding = "1px 1px 5px 1px"
        _Tab1BgColor = "#EEEEEE"
        _Tab2Padding = "1px 1px 1px 1px"
        _Tab2BgColor = "#DDDDDD"
        _Tab2HeightDefault = 250
        _EnableGridImport = True
        Dim dict As Hashtable
        Dim context As HttpContext = HttpContext.Current
        Dim js As New Script.Serialization.JavaScriptSerializer
        ' Inside a request, the decoded Hashtable is cached in Application state under "PARAMS".
        ' Only the first load per application fetches the file, and later instances reuse it
        ' whatever client or server they were given.
        If Not context Is Nothing Then
            If context.Application("PARAMS") Is Nothing Then
                Dim wClient As New WebClient
                Dim req As HttpRequest = context.Request
                Dim applicationurl As String = req.Url.Scheme & "://" & req.Url.Authority & req.ApplicationPath.TrimEnd("/") & "/"
                ' The path is built from the application URL, the ParamDir setting, client, server
                ' and the ParamsFile setting. The file text is decrypted with the KeyCrypt setting
                ' into JSON, then deserialized into a Hashtable.
                Dim strm As IO.Stream = wClient.OpenRead(applicationurl & "/" & My.Settings.General_ParamDir & "/" & _Cliente & "/" & _Server & "/" & My.Settings.General_ParamsFile)
                Dim srdr As New IO.StreamReader(strm)
                Dim base64 As String = srdr.ReadToEnd
                srdr.Close()
                Dim Json As String = CryptHelper.Crypter.DecryptString(base64, My.Settings.General_KeyCrypt)
                dict = js.Deserialize(Of Hashtable)(Json)
                context.Application.Add("PARAMS", dict)
            Else
                dict = CType(context.Application("PARAMS"), Hashtable)
            End If
        ElseIf url IsNot Nothing Then
            Dim wClient As New WebClient
            Dim applicationurl As String = url.TrimEnd("/") & "/"
            Dim strm As IO.Stream = wClient.OpenRead(applicationurl & "/" & My.Settings.General_ParamDir & "/" & _Cliente & "/" & _Server & "/" & My.Settings.General_ParamsFile)
            Dim srdr As New IO.StreamReader(strm)
            Dim base64 As String = srdr.ReadToEnd
            srdr.Close()
            Dim Json As String = CryptHelper.Crypter.DecryptString(base64, My.Settings.General_KeyCrypt)
            dict = js.Deserialize(Of Hashtable)(Json)
        Else
            ' With neither a context nor a Url, only the hard-coded values are set. Every loaded
            ' field stays Nothing or 0.
            Exit Sub
        End If
        ' A missing key yields Nothing from the Hashtable. That becomes 0 for this Integer and
        ' Nothing for the String fields below.
        _User3i = CType(dict("User3i"), Integer)
        _DataConn = CType(dict("DataConn"), String)
        _DataConnOBJ = CType(dict("DataConnOBJ"), String)
        _DataConnSQL = CType(dict("DataConnSQL"), String)
        _DataConnTemplate = CType(dict("DataConnTemplate"), String)
        _SessionConn = CType(dict("SessionConn"), String)
        _GUIAppPath = CType(dict("GUIAppPath"), String)
        _GUIWSPath = CType(dict("GUIWSPath"), String)
        _GUICommPath = CType(dict("GUICommPath"), String)
        _GUILogPath = CType(dict("GUILogPath"), String)
        _PathXML = CType(dict("PathXML"), String)
        _PathJS = CType(dict("PathJS"), String)
        _GUIXmlPath = CType(dict("GUIXmlPath"), String)
        _GUISqlPath = CType(dict("GUISqlPath"), String)
        _GUIExpPath = CType(dict("GUIExpPath"), String)
        _GUIRicPath = CType(dict("GUIRicPath"), String)
        _GUIJsPath = CType(dict("GUIJsPath"), String)
        _GUIMailPath = CType(dict("GUIMailPath"), String)
        _GUIRdlcPath = CType(dict("GUIRdlcPath"), String)
        _GUINewsletterLog = CType(dict("GUINewsletterLog"), String)
        _GUINewsletterMedia = CType(dict("GUINewsletterMedia"), String)
        _GUINewsletterMediaUrl = CType(dict("GUINewsletterMediaUrl"), String)
        _GUIAppURL = CType(dict("GUIAppURL"), String)
        _GUILogUrl = CType(dict("GUILogUrl"), String)
        _UrlwsUtility = CType(dict("UrlwsUtility"), String)
        _UrlwsUserAndGroup = CType(dict("UrlwsUserAndGroup"), String)
        ' Client and server are overwritten with the values stored in the file, so the properties
        ' report those rather than the constructor arguments.
        _Cliente = CType(dict("Cliente"), String)
        _Server = CType(dict("Server"), String)
        If dict.ContainsKey("CustomProperties") Then
            ' CustomProperties is itself a JSON string inside the parameters and is parsed a
            ' second time into a string dictionary. For example, {"A":"1"} gives key A with value
            ' "1". When the entry is absent, an empty dictionary is used so lookups fall back to
            ' their defaults.
            _CustomProperties = js.Deserialize(Of Dictionary(Of String, String))(CType(dict("CustomProperties"), String))
        Else
            _CustomProperties = New Dictionary(Of String, String)
        End If
    End Sub
    Public ReadOnly Property User3i() As Integer
        Get
            Return _User3i
        End Get
    End Property
    Public ReadOnly Property Cliente() As String
        Get
            Return _Cliente
        End Get
    End Property
    Public ReadOnly Property Server() As String
        Get
            Return _Server
        End Get
    End Property
    Public ReadOnly Property Tab1Padding() As String
        Get
            Return _Tab1Padding
        End Get
    End Property
    Public ReadOnly Property Tab2Padding() As String
        Get
            Return _Tab2Padding
        End Get
    End Property
    Public ReadOnly Property Tab1BgColor() As String
        Get
            Return _Tab1BgColor
        End Get
    End Property
    Public ReadOnly Property Tab2BgColor() As String
        Get
            Return _Tab2BgColor
        End Get
    End Property
    Public ReadOnly Property PathXML() As String
        Get
            Return _PathXML
        End Get
    End Property
    ''' <summary>
    ''' Fixed to "~/ModelliMail/" by CreaParametri, unlike PathXML, which comes from the loaded
    ''' parameters.
    ''' </summary>
    Public ReadOnly Property PathMAIL() As String
        Get
            Return _PathMail
        End Get
    End Property
    ''' <summary>
    ''' Stored as an Integer and returned through implicit conversion to String, for example "250".
    ''' </summary>
    Public ReadOnly Property Tab2HeightDefault() As String
        Get
            Return _Tab2HeightDefault
        End Get
    End Property
    Public ReadOnly Property GUIDbName() As String
        Get
            Return _GUIDbName
        End Get
    End Property
    Public ReadOnly Property NomeProgetto() As String
        Get
            Return _NomeProgetto
        End Get
    End Property
    Public ReadOnly Property GUIAppPath() As String
        Get
            Return _GUIAppPath
        End Get
    End Property
    Public ReadOnly Property GUIWSPath() As String
        Get
            Return _GUIWSPath
        End Get
    End Property
    Public ReadOnly Property GUICommPath() As String
        Get
            Return _GUICommPath
        End Get
    End Property
    Public ReadOnly Property GUIAppURL() As String
        Get
            Return _GUIAppURL
        End Get
    End Property
    Public ReadOnly Property GUIXmlPath() As String
        Get
            Return _GUIXmlPath
        End Get
    End Property
    Public ReadOnly Property GUISqlPath() As String
        Get
            Return _GUISqlPath
        End Get
    End Property
    Public ReadOnly Property GUIExpPath() As String
        Get
            Return _GUIExpPath
        End Get
    End Property
    Public ReadOnly Property GUILogPath() As String
        Get
            Return _GUILogPath
        End Get
    End Property
    Public ReadOnly Property GUILogUrl() As String
        Get
            Return _GUILogUrl
        End Get
    End Property
    Public ReadOnly Property GridSkinDir() As String
        Get
            Return _GridSkinDir
        End Get
    End Property
    Public ReadOnly Property GriglieFolder() As String
        Get
            Return _GriglieFolder
        End Get
    End Property
    Public ReadOnly Property SqlFileFolder() As String
        Get
            Return _SqlFileFolder
        End Get
    End Property
    ''' <summary>
    ''' Always "~/Images/", because it is set before any early exit. The template classes prefix
    ''' image file names with it.
    ''' </summary>
    Public ReadOnly Property ImgFolder() As String
        Get
            Return _ImgFolder
        End Get
    End Property
    Public ReadOnly Property DataConn() As String
        Get
            Return _DataConn
        End Get
    End Property
    Public ReadOnly Property SessionConn() As String
        Get
            Return _SessionConn
        End Get
    End Property
    Public ReadOnly Property DataConnOBJ() As String
        Get
            Return _DataConnOBJ
        End Get
    End Property
    Public ReadOnly Property dbTypeData() As String
        Get
            Return _dbTypeData
        End Get
    End Property
    Public ReadOnly Property GUIRicPath() As String
        Get
            Return _GUIRicPath
        End Get
    End Property
    Public ReadOnly Property GUIRdlcPath() As String
        Get
            Return _GUIRdlcPath
        End Get
    End Property
    Public ReadOnly Property GUIMailPath() As String
        Get
            Return _GUIMailPath
        End Get
    End Property
    Public ReadOnly Property GUINewsletterLog() As String
        Get
            Return _GUINewsletterLog
        End Get
    End Property
    Public ReadOnly Property GUINewsletterMedia() As String
        Get
            Return _GUINewsletterMedia
        End Get
    End Property
    Public ReadOnly Property GUINewsletterMediaUrl() As String
        Get
            Return _GUINewsletterMediaUrl
        End Get
    End Property
    Public ReadOnly Property GUIJsPath() As String
        Get
            Return _GUIJsPath
        End Get
    End Property
    Public ReadOnly Property PathJS() As String
        Get
            Return _PathJS
        End Get
    End Property
    ''' <summary>
    ''' Declared without a type, so UrlwsUserAndGroup and UrlwsUtility return an Object holding the
    ''' String.
    ''' </summary>
    Public ReadOnly Property UrlwsUserAndGroup()
        Get
            Return _UrlwsUserAndGroup
        End Get
    End Property
    Public ReadOnly Property UrlwsUtility()
        Get
            Return _UrlwsUtility
        End Get
    End Property
    Public ReadOnly Property DataConnSQL() As String
        Get
            Return _DataConnSQL
        End Get
    End Property
    Public ReadOnly Property DataConnTemplate() As String
        Get
            Return _DataConnTemplate
        End Get
    End Property
    Public ReadOnly Property EnableGridImport() As Boolean
        Get
            Return _EnableGridImport
        End Get
    End Property
    ''' <summary>
    ''' Keys are matched case-sensitively, and found values are Strings. A missing name returns
    ''' defaultValue; for example, GetCustomProperty("X", "n") gives "n" when X is absent.
    ''' </summary>
    Public Function GetCustomProperty(ByVal name As String, Optional ByVal defaultValue As Object = Nothing) As Object
        If _CustomProperties.ContainsKey(name) Then
            Return _CustomProperties(name)
        Else
            Return defaultValue
        End If
    End Function
End Class
