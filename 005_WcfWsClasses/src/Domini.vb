Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data

''' <summary>
''' Report is a plain data contract: a file's raw bytes travel in file, and mimeType, encoding and
''' extension describe them. Nothing here checks that the three strings agree with the bytes, so
''' whoever fills a Report must set them together. Each DataMember has no explicit Name or Order.
''' The serialized name is therefore the property name itself, and DataContractSerializer writes the
''' members in alphabetical order, not in declaration order. Renaming a property changes the
''' contract that clients see.
''' </summary>
<System.Runtime.Serialization.DataContract()> Public Class Report
    Private _mimeType As String
    <System.Runtime.Serialization.DataMember()> Public Property mimeType() As String
        Get
            Return _mimeType
        End Get
        Set(ByVal value As String)
            _mimeType = value
        End Set
    End Property

    Private _encoding As String
    <System.Runtime.Serialization.DataMember()> Public Property encoding() As String
        Get
            Return _encoding
        End Get
        Set(ByVal value As String)
            _encoding = value
        End Set
    End Property

    Private _extension As String
    <System.Runtime.Serialization.DataMember()> Public Property extension() As String
        Get
            Return _extension
        End Get
        Set(ByVal value As String)
            _extension = value
        End Set
    End Property

    ''' <summary>
    ''' _file stays Nothing until it is set, so a Report built without content serializes with no
    ''' bytes at all, and readers must handle a null array as well as an empty one.
    ''' </summary>
    Private _file As [Byte]()
    <System.Runtime.Serialization.DataMember()> Public Property file() As [Byte]()
        Get
            Return _file
        End Get
        Set(ByVal value As [Byte]())
            _file = value
        End Set
    End Property
End Class

''' <summary>
''' Utente carries one user record across the service boundary. Its property names match the
''' CRM_UTENTI columns that the Domini queries below filter on: USER_SID, USER_DOMINIO, USER_ATTIVO
''' and USER_ELIMINATO. The class holds no logic, and every property is a straight get/set over its
''' backing field. Each property is a DataMember, so every value set here is written whenever an
''' Utente is serialized. As with Report, the wire names are the property names and the order is
''' alphabetical.
''' </summary>
<System.Runtime.Serialization.DataContract()> Public Class Utente
    ''' <summary>
    ''' USER_ID defaults to 0 when it is never assigned, so a zero here cannot be told apart from an
    ''' unset value.
    ''' </summary>
    Private _USER_ID As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ID() As Integer
        Get
            Return _USER_ID
        End Get
        Set(ByVal value As Integer)
            _USER_ID = value
        End Set
    End Property
    Private _USER_LOGIN As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LOGIN() As String
        Get
            Return _USER_LOGIN
        End Get
        Set(ByVal value As String)
            _USER_LOGIN = value
        End Set
    End Property
    ''' <summary>
    ''' USER_SID is the key every Domini query uses to find the user's row, so it is the value a
    ''' caller must fill for those lookups to return anything.
    ''' </summary>
    Private _USER_SID As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_SID() As String
        Get
            Return _USER_SID
        End Get
        Set(ByVal value As String)
            _USER_SID = value
        End Set
    End Property
    ''' <summary>
    ''' USER_DOMINIO links the user to a domain. The Domini queries read it from CRM_UTENTI and
    ''' match it against DOMINIO_ID in CRM_DOMINI and against DOMINIO1 in CRM_DOMINI_TRUST.
    ''' </summary>
    Private _USER_DOMINIO As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_DOMINIO() As Integer
        Get
            Return _USER_DOMINIO
        End Get
        Set(ByVal value As Integer)
            _USER_DOMINIO = value
        End Set
    End Property
    Private _USER_GRUPPO As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_GRUPPO() As String
        Get
            Return _USER_GRUPPO
        End Get
        Set(ByVal value As String)
            _USER_GRUPPO = value
        End Set
    End Property
    Private _USER_SUPER As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_SUPER() As Integer
        Get
            Return _USER_SUPER
        End Get
        Set(ByVal value As Integer)
            _USER_SUPER = value
        End Set
    End Property
    Private _USER_SPECIAL_AUTH As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_SPECIAL_AUTH() As Integer
        Get
            Return _USER_SPECIAL_AUTH
        End Get
        Set(ByVal value As Integer)
            _USER_SPECIAL_AUTH = value
        End Set
    End Property
    Private _USER_TEMPLATE As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_TEMPLATE() As Integer
        Get
            Return _USER_TEMPLATE
        End Get
        Set(ByVal value As Integer)
            _USER_TEMPLATE = value
        End Set
    End Property
    Private _USER_ADMIN As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ADMIN() As Integer
        Get
            Return _USER_ADMIN
        End Get
        Set(ByVal value As Integer)
            _USER_ADMIN = value
        End Set
    End Property
    Private _USER_ADMIN_TYPE As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_ADMIN_TYPE() As String
        Get
            Return _USER_ADMIN_TYPE
        End Get
        Set(ByVal value As String)
            _USER_ADMIN_TYPE = value
        End Set
    End Property
    Private _USER_LEVEL As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_LEVEL() As Integer
        Get
            Return _USER_LEVEL
        End Get
        Set(ByVal value As Integer)
            _USER_LEVEL = value
        End Set
    End Property
    Private _USER_LINKED As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_LINKED() As Integer
        Get
            Return _USER_LINKED
        End Get
        Set(ByVal value As Integer)
            _USER_LINKED = value
        End Set
    End Property
    Private _USER_PASSWD As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_PASSWD() As String
        Get
            Return _USER_PASSWD
        End Get
        Set(ByVal value As String)
            _USER_PASSWD = value
        End Set
    End Property
    Private _USER_NOME As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_NOME() As String
        Get
            Return _USER_NOME
        End Get
        Set(ByVal value As String)
            _USER_NOME = value
        End Set
    End Property
    Private _USER_COGNOME As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_COGNOME() As String
        Get
            Return _USER_COGNOME
        End Get
        Set(ByVal value As String)
            _USER_COGNOME = value
        End Set
    End Property
    Private _USER_INDIRIZZO As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_INDIRIZZO() As String
        Get
            Return _USER_INDIRIZZO
        End Get
        Set(ByVal value As String)
            _USER_INDIRIZZO = value
        End Set
    End Property
    Private _USER_CITTA As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_CITTA() As String
        Get
            Return _USER_CITTA
        End Get
        Set(ByVal value As String)
            _USER_CITTA = value
        End Set
    End Property
    Private _USER_CAP As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_CAP() As String
        Get
            Return _USER_CAP
        End Get
        Set(ByVal value As String)
            _USER_CAP = value
        End Set
    End Property
    Private _USER_NAZIONE As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_NAZIONE() As String
        Get
            Return _USER_NAZIONE
        End Get
        Set(ByVal value As String)
            _USER_NAZIONE = value
        End Set
    End Property
    Private _USER_TELEFONO As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_TELEFONO() As String
        Get
            Return _USER_TELEFONO
        End Get
        Set(ByVal value As String)
            _USER_TELEFONO = value
        End Set
    End Property
    Private _USER_CELLULARE As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_CELLULARE() As String
        Get
            Return _USER_CELLULARE
        End Get
        Set(ByVal value As String)
            _USER_CELLULARE = value
        End Set
    End Property
    Private _USER_FAX As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_FAX() As String
        Get
            Return _USER_FAX
        End Get
        Set(ByVal value As String)
            _USER_FAX = value
        End Set
    End Property
    Private _USER_INTERNOTEL As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_INTERNOTEL() As String
        Get
            Return _USER_INTERNOTEL
        End Get
        Set(ByVal value As String)
            _USER_INTERNOTEL = value
        End Set
    End Property
    Private _USER_EMAIL As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_EMAIL() As String
        Get
            Return _USER_EMAIL
        End Get
        Set(ByVal value As String)
            _USER_EMAIL = value
        End Set
    End Property
    ''' <summary>
    ''' USER_FOTO is a raw byte array with no member giving its type or length, so its format is
    ''' whatever the producer stored. It stays Nothing until assigned.
    ''' </summary>
    Private _USER_FOTO As [Byte]()
    <System.Runtime.Serialization.DataMember()> Public Property USER_FOTO() As [Byte]()
        Get
            Return _USER_FOTO
        End Get
        Set(ByVal value As [Byte]())
            _USER_FOTO = value
        End Set
    End Property
    Private _USER_NOTE As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_NOTE() As String
        Get
            Return _USER_NOTE
        End Get
        Set(ByVal value As String)
            _USER_NOTE = value
        End Set
    End Property
    ''' <summary>
    ''' getUtentiDominio keeps only rows where this column equals exactly 1. A user with 0, or with
    ''' any other value such as 2, is left out of domain listings.
    ''' </summary>
    Private _USER_ATTIVO As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ATTIVO() As Integer
        Get
            Return _USER_ATTIVO
        End Get
        Set(ByVal value As Integer)
            _USER_ATTIVO = value
        End Set
    End Property
    ''' <summary>
    ''' getUtentiDominio keeps only rows where this column is 0. Together with USER_ATTIVO it
    ''' decides whether a user appears in the domain's user list.
    ''' </summary>
    Private _USER_ELIMINATO As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ELIMINATO() As Integer
        Get
            Return _USER_ELIMINATO
        End Get
        Set(ByVal value As Integer)
            _USER_ELIMINATO = value
        End Set
    End Property
    Private _USER_ABILITAAPI As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ABILITAAPI() As Integer
        Get
            Return _USER_ABILITAAPI
        End Get
        Set(ByVal value As Integer)
            _USER_ABILITAAPI = value
        End Set
    End Property
    Private _USER_ABILITASCHEDE As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ABILITASCHEDE() As Integer
        Get
            Return _USER_ABILITASCHEDE
        End Get
        Set(ByVal value As Integer)
            _USER_ABILITASCHEDE = value
        End Set
    End Property
    Private _USER_CAMPAGNETPL As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_CAMPAGNETPL() As Integer
        Get
            Return _USER_CAMPAGNETPL
        End Get
        Set(ByVal value As Integer)
            _USER_CAMPAGNETPL = value
        End Set
    End Property
    Private _USER_MENUAUTOOPEN As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_MENUAUTOOPEN() As Integer
        Get
            Return _USER_MENUAUTOOPEN
        End Get
        Set(ByVal value As Integer)
            _USER_MENUAUTOOPEN = value
        End Set
    End Property
    Private _USER_MENUAUTOLOCK As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_MENUAUTOLOCK() As Integer
        Get
            Return _USER_MENUAUTOLOCK
        End Get
        Set(ByVal value As Integer)
            _USER_MENUAUTOLOCK = value
        End Set
    End Property
    Private _USER_MENUINITIAL As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_MENUINITIAL() As String
        Get
            Return _USER_MENUINITIAL
        End Get
        Set(ByVal value As String)
            _USER_MENUINITIAL = value
        End Set
    End Property
    ''' <summary>
    ''' These grid and sheet members are plain strings with no format enforced here, so their
    ''' content is whatever the filling code stores. The same holds for the menu members above them.
    ''' </summary>
    Private _USER_LASTGRID As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LASTGRID() As String
        Get
            Return _USER_LASTGRID
        End Get
        Set(ByVal value As String)
            _USER_LASTGRID = value
        End Set
    End Property
    Private _USER_LASTPARAMGRID As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LASTPARAMGRID() As String
        Get
            Return _USER_LASTPARAMGRID
        End Get
        Set(ByVal value As String)
            _USER_LASTPARAMGRID = value
        End Set
    End Property
    Private _USER_LASTVSKDGRID As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LASTVSKDGRID() As String
        Get
            Return _USER_LASTVSKDGRID
        End Get
        Set(ByVal value As String)
            _USER_LASTVSKDGRID = value
        End Set
    End Property
    Private _USER_LASTSHEET As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LASTSHEET() As String
        Get
            Return _USER_LASTSHEET
        End Get
        Set(ByVal value As String)
            _USER_LASTSHEET = value
        End Set
    End Property
    Private _USER_LASTROWSHEET As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LASTROWSHEET() As String
        Get
            Return _USER_LASTROWSHEET
        End Get
        Set(ByVal value As String)
            _USER_LASTROWSHEET = value
        End Set
    End Property
    Private _USER_LASTVSKDSHEET As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LASTVSKDSHEET() As String
        Get
            Return _USER_LASTVSKDSHEET
        End Get
        Set(ByVal value As String)
            _USER_LASTVSKDSHEET = value
        End Set
    End Property
    ''' <summary>
    ''' UTENTEELIMINA and DATAELIMINA are plain values. Nothing in this class sets them when
    ''' USER_ELIMINATO changes, so keeping the three in step is up to the code that fills the
    ''' object.
    ''' </summary>
    Private _UTENTEELIMINA As String
    <System.Runtime.Serialization.DataMember()> Public Property UTENTEELIMINA() As String
        Get
            Return _UTENTEELIMINA
        End Get
        Set(ByVal value As String)
            _UTENTEELIMINA = value
        End Set
    End Property
    ''' <summary>
    ''' An unassigned DateTime holds DateTime.MinValue, and that value is what gets serialized
    ''' rather than a null. The same applies to DATAMODIFICA and DATAEDITPASSWORD.
    ''' </summary>
    Private _DATAELIMINA As DateTime
    <System.Runtime.Serialization.DataMember()> Public Property DATAELIMINA() As DateTime
        Get
            Return _DATAELIMINA
        End Get
        Set(ByVal value As DateTime)
            _DATAELIMINA = value
        End Set
    End Property
    Private _USER_ECCEZIONI As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ECCEZIONI() As Integer
        Get
            Return _USER_ECCEZIONI
        End Get
        Set(ByVal value As Integer)
            _USER_ECCEZIONI = value
        End Set
    End Property
    Private _USER_DESIGNSCHEDE As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_DESIGNSCHEDE() As Integer
        Get
            Return _USER_DESIGNSCHEDE
        End Get
        Set(ByVal value As Integer)
            _USER_DESIGNSCHEDE = value
        End Set
    End Property
    Private _USER_READONLY As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_READONLY() As Integer
        Get
            Return _USER_READONLY
        End Get
        Set(ByVal value As Integer)
            _USER_READONLY = value
        End Set
    End Property
    Private _USER_GOOGLE_ENABLE As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_GOOGLE_ENABLE() As Integer
        Get
            Return _USER_GOOGLE_ENABLE
        End Get
        Set(ByVal value As Integer)
            _USER_GOOGLE_ENABLE = value
        End Set
    End Property
    Private _USER_GOOGLE_LOGIN As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_GOOGLE_LOGIN() As String
        Get
            Return _USER_GOOGLE_LOGIN
        End Get
        Set(ByVal value As String)
            _USER_GOOGLE_LOGIN = value
        End Set
    End Property
    Private _USER_GOOGLE_PASSWORD As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_GOOGLE_PASSWORD() As String
        Get
            Return _USER_GOOGLE_PASSWORD
        End Get
        Set(ByVal value As String)
            _USER_GOOGLE_PASSWORD = value
        End Set
    End Property
    Private _USER_ADMINCAMPICALC As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ADMINCAMPICALC() As Integer
        Get
            Return _USER_ADMINCAMPICALC
        End Get
        Set(ByVal value As Integer)
            _USER_ADMINCAMPICALC = value
        End Set
    End Property
    Private _USER_ENABLE_FORWARD_MESSAGE As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ENABLE_FORWARD_MESSAGE() As Integer
        Get
            Return _USER_ENABLE_FORWARD_MESSAGE
        End Get
        Set(ByVal value As Integer)
            _USER_ENABLE_FORWARD_MESSAGE = value
        End Set
    End Property
    ''' <summary>
    ''' UTENTEMODIFICA and DATAMODIFICA are filled by whoever builds the object; a set on any other
    ''' property records nothing here.
    ''' </summary>
    Private _UTENTEMODIFICA As String
    <System.Runtime.Serialization.DataMember()> Public Property UTENTEMODIFICA() As String
        Get
            Return _UTENTEMODIFICA
        End Get
        Set(ByVal value As String)
            _UTENTEMODIFICA = value
        End Set
    End Property
    Private _DATAMODIFICA As DateTime
    <System.Runtime.Serialization.DataMember()> Public Property DATAMODIFICA() As DateTime
        Get
            Return _DATAMODIFICA
        End Get
        Set(ByVal value As DateTime)
            _DATAMODIFICA = value
        End Set
    End Property

    Private _DATAEDITPASSWORD As DateTime
    <System.Runtime.Serialization.DataMember()> Public Property DATAEDITPASSWORD() As DateTime
        Get
            Return _DATAEDITPASSWORD
        End Get
        Set(ByVal value As DateTime)
            _DATAEDITPASSWORD = value
        End Set
    End Property

End Class

''' <summary>
''' UtenteWeb carries a narrower view of a user. Each of its twenty members has the same name and
''' type as a member of Utente. It leaves out, among others, the password, Google, menu and
''' grid-state members. No conversion between the two classes is shown, so copying an Utente into an
''' UtenteWeb means assigning each member by hand. A field meant to travel in both classes has to be
''' declared in both.
''' </summary>
<System.Runtime.Serialization.DataContract()> Public Class UtenteWeb
    Private _USER_LOGIN As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_LOGIN() As String
        Get
            Return _USER_LOGIN
        End Get
        Set(ByVal value As String)
            _USER_LOGIN = value
        End Set
    End Property
    Private _USER_SID As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_SID() As String
        Get
            Return _USER_SID
        End Get
        Set(ByVal value As String)
            _USER_SID = value
        End Set
    End Property
    ''' <summary>
    ''' As in Utente, an unset USER_ID reads and serializes as 0.
    ''' </summary>
    Private _USER_ID As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ID() As Integer
        Get
            Return _USER_ID
        End Get
        Set(ByVal value As Integer)
            _USER_ID = value
        End Set
    End Property
    Private _USER_NOME As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_NOME() As String
        Get
            Return _USER_NOME
        End Get
        Set(ByVal value As String)
            _USER_NOME = value
        End Set
    End Property
    Private _USER_COGNOME As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_COGNOME() As String
        Get
            Return _USER_COGNOME
        End Get
        Set(ByVal value As String)
            _USER_COGNOME = value
        End Set
    End Property
    Private _USER_INDIRIZZO As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_INDIRIZZO() As String
        Get
            Return _USER_INDIRIZZO
        End Get
        Set(ByVal value As String)
            _USER_INDIRIZZO = value
        End Set
    End Property
    Private _USER_CITTA As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_CITTA() As String
        Get
            Return _USER_CITTA
        End Get
        Set(ByVal value As String)
            _USER_CITTA = value
        End Set
    End Property
    Private _USER_CAP As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_CAP() As String
        Get
            Return _USER_CAP
        End Get
        Set(ByVal value As String)
            _USER_CAP = value
        End Set
    End Property
    Private _USER_NAZIONE As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_NAZIONE() As String
        Get
            Return _USER_NAZIONE
        End Get
        Set(ByVal value As String)
            _USER_NAZIONE = value
        End Set
    End Property
    Private _USER_TELEFONO As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_TELEFONO() As String
        Get
            Return _USER_TELEFONO
        End Get
        Set(ByVal value As String)
            _USER_TELEFONO = value
        End Set
    End Property
    Private _USER_CELLULARE As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_CELLULARE() As String
        Get
            Return _USER_CELLULARE
        End Get
        Set(ByVal value As String)
            _USER_CELLULARE = value
        End Set
    End Property
    Private _USER_FAX As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_FAX() As String
        Get
            Return _USER_FAX
        End Get
        Set(ByVal value As String)
            _USER_FAX = value
        End Set
    End Property
    Private _USER_INTERNOTEL As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_INTERNOTEL() As String
        Get
            Return _USER_INTERNOTEL
        End Get
        Set(ByVal value As String)
            _USER_INTERNOTEL = value
        End Set
    End Property
    Private _USER_EMAIL As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_EMAIL() As String
        Get
            Return _USER_EMAIL
        End Get
        Set(ByVal value As String)
            _USER_EMAIL = value
        End Set
    End Property
    Private _USER_ATTIVO As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ATTIVO() As Integer
        Get
            Return _USER_ATTIVO
        End Get
        Set(ByVal value As Integer)
            _USER_ATTIVO = value
        End Set
    End Property
    Private _USER_ADMIN As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ADMIN() As Integer
        Get
            Return _USER_ADMIN
        End Get
        Set(ByVal value As Integer)
            _USER_ADMIN = value
        End Set
    End Property
    Private _USER_ELIMINATO As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_ELIMINATO() As Integer
        Get
            Return _USER_ELIMINATO
        End Get
        Set(ByVal value As Integer)
            _USER_ELIMINATO = value
        End Set
    End Property
    Private _USER_READONLY As String
    <System.Runtime.Serialization.DataMember()> Public Property USER_READONLY() As Integer
        Get
            Return _USER_READONLY
        End Get
        Set(ByVal value As Integer)
            _USER_READONLY = value
        End Set
    End Property
    ''' <summary>
    ''' USER_DOMINIO holds the same domain number that the Domini queries resolve from CRM_UTENTI by
    ''' SID.
    ''' </summary>
    Private _USER_DOMINIO As Integer
    <System.Runtime.Serialization.DataMember()> Public Property USER_DOMINIO() As Integer
        Get
            Return _USER_DOMINIO
        End Get
        Set(ByVal value As Integer)
            _USER_DOMINIO = value
        End Set
    End Property

    ''' <summary>
    ''' When unset, this value is DateTime.MinValue on the wire, as in Utente.
    ''' </summary>
    Private _DATAEDITPASSWORD As DateTime
    <System.Runtime.Serialization.DataMember()> Public Property DATAEDITPASSWORD() As DateTime
        Get
            Return _DATAEDITPASSWORD
        End Get
        Set(ByVal value As DateTime)
            _DATAEDITPASSWORD = value
        End Set
    End Property
End Class

Public Class Domini
    ''' <summary>
    ''' Settings object; in the parameterless constructor it supplies the connection string and
    ''' database type given to MyUtil.
    ''' </summary>
    Dim GridSettings As General.ParamGriglie
    ''' <summary>
    ''' Helper that runs every query in this class; all three public methods go through its
    ''' getDataTable.
    ''' </summary>
    Dim MyUtil As General.General

    ''' <summary>
    ''' Builds a self-contained instance. The settings are created first because the helper takes
    ''' them in its constructor. Only then are ConnectionString and DataBase copied from the
    ''' settings onto the helper, so it has its connection details before any query runs.
    ''' </summary>
    Public Sub New()
        GridSettings = New General.ParamGriglie
        MyUtil = New General.General(GridSettings)
        MyUtil.ConnectionString = GridSettings.DataConn
        MyUtil.DataBase = GridSettings.dbTypeData
    End Sub

    ''' <summary>
    ''' Reuses instances the caller already owns. Unlike the parameterless constructor, it does not
    ''' touch util.ConnectionString or util.DataBase, which keep whatever values the caller gave
    ''' them.
    ''' </summary>
    Public Sub New(ByVal grdstt As General.ParamGriglie, ByVal util As General.General)
        GridSettings = grdstt
        MyUtil = util
    End Sub

    Public Function getDatiTrustDominio(ByVal USER_SID As String) As System.Data.DataTable
        ' This empty table is replaced by the helper's result and is never returned on its own.
        Dim dt As New System.Data.DataTable
        Try
            ' Replace doubles each single quote so the SID stays inside the quoted literal: a SID
            ' written ab'c is embedded as 'ab''c', which T-SQL reads back as ab'c. The three
            ' statements, separated by semicolons, run as one batch, so @userdom is still in scope
            ' for the final SELECT.
            Dim sql As String = "DECLARE @userdom as int;select @userdom=(select USER_DOMINIO from CRM_UTENTI where USER_SID='" & Replace(USER_SID, "'", "''") & "');select * from CRM_DOMINI_TRUST where DOMINIO1=@userdom"
            ' Only the second string argument differs between the three methods; the other
            ' arguments are passed unchanged.
            dt = MyUtil.getDataTable(CommandType.Text, sql, "dtUser", "Domini.vb r12", "WsSoapDranoBex", "")
            ' The table takes the source table's name, replacing whatever name the helper gave it,
            ' so callers can tell the results of the three methods apart. If the helper returned
            ' Nothing, this line throws and the Catch turns that into Nothing.
            dt.TableName = "CRM_DOMINI_TRUST"
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the CRM_DOMINI row for the user's domain, but only while that domain has
    ''' DOMINIO_ATTIVO = 1 and DOMINIO_ELIMINATO = 0. An existing domain that is inactive or marked
    ''' deleted gives an empty table, exactly as an unknown SID does. An empty result therefore
    ''' means there is no usable domain, without saying why.
    ''' </summary>
    Public Function getDatiDominio(ByVal USER_SID As String) As System.Data.DataTable
        Dim dt As New System.Data.DataTable
        Try
            ' Same SID quoting and @userdom lookup as in getDatiTrustDominio. The flag filter then
            ' decides the outcome: a domain with DOMINIO_ATTIVO = 0, or with DOMINIO_ELIMINATO =
            ' 1, yields zero rows.
            Dim sql As String = "DECLARE @userdom as int;select @userdom=(select USER_DOMINIO from CRM_UTENTI where USER_SID='" & Replace(USER_SID, "'", "''") & "');SELECT * FROM CRM_DOMINI WHERE (DOMINIO_ID = @userdom) AND (DOMINIO_ATTIVO = 1) AND (DOMINIO_ELIMINATO = 0)"
            dt = MyUtil.getDataTable(CommandType.Text, sql, "dtUser", "Domini.vb r26", "WsSoapDranoBex", "")
            ' Named CRM_DOMINI after the source table; a Nothing from the helper throws here and
            ' is caught below.
            dt.TableName = "CRM_DOMINI"
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getUtentiDominio(ByVal USER_SID As String) As System.Data.DataTable
        Dim dt As New System.Data.DataTable
        Try
            ' The filter requires USER_ATTIVO = 1 and USER_ELIMINATO = 0 exactly, so a row with
            ' USER_ATTIVO = 2 is excluded just like one with 0.
            Dim sql As String = "DECLARE @userdom as int;select @userdom=(select USER_DOMINIO from CRM_UTENTI where USER_SID='" & Replace(USER_SID, "'", "''") & "');SELECT * FROM CRM_UTENTI WHERE (USER_DOMINIO = @userdom) AND (USER_ATTIVO = 1) AND (USER_ELIMINATO = 0)"
            dt = MyUtil.getDataTable(CommandType.Text, sql, "dtUser", "Domini.vb r53", "WsSoapDranoBex", "")
            ' Named CRM_UTENTI. Its columns come from SELECT *, so they follow the table
            ' definition rather than the members of Utente.
            dt.TableName = "CRM_UTENTI"
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
