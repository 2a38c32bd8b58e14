''' <summary>
''' Two data contracts that carry structured values across the service boundary, with no behaviour
''' of their own: every property is a direct get/set over its backing field. DataMail holds thirteen
''' strings and one Boolean for a single mail, and DataFieldsString forms a tree in which each node
''' holds four strings and a list of child nodes of the same type. Each property is a DataMember
''' without an explicit name, so the wire name is the property name and the serialized order is
''' alphabetical. DataMail's fields start as empty strings or False. DataContractSerializer does not
''' run field initializers when it deserializes, so a member missing from an incoming message
''' arrives as Nothing rather than as an empty string.
''' </summary>
<System.Runtime.Serialization.DataContract()> Public Class DataMail
    Private _smtpServer As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property smtpServer() As String
        Get
            Return _smtpServer
        End Get
        Set(ByVal value As String)
            _smtpServer = value
        End Set
    End Property

    Private _mailFrom As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property mailFrom() As String
        Get
            Return _mailFrom
        End Get
        Set(ByVal value As String)
            _mailFrom = value
        End Set
    End Property

    ''' <summary>
    ''' mailTo, mailCC and mailCCN are single strings. Nothing here splits or validates them, so how
    ''' several addresses are packed into one value is decided by the code that reads them.
    ''' </summary>
    Private _mailTo As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property mailTo() As String
        Get
            Return _mailTo
        End Get
        Set(ByVal value As String)
            _mailTo = value
        End Set
    End Property

    Private _mailCC As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property mailCC() As String
        Get
            Return _mailCC
        End Get
        Set(ByVal value As String)
            _mailCC = value
        End Set
    End Property

    Private _mailCCN As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property mailCCN() As String
        Get
            Return _mailCCN
        End Get
        Set(ByVal value As String)
            _mailCCN = value
        End Set
    End Property

    Private _oggetto As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property oggetto() As String
        Get
            Return _oggetto
        End Get
        Set(ByVal value As String)
            _oggetto = value
        End Set
    End Property

    Private _messaggio As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property messaggio() As String
        Get
            Return _messaggio
        End Get
        Set(ByVal value As String)
            _messaggio = value
        End Set
    End Property

    Private _aperturaMail As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property aperturaMail() As String
        Get
            Return _aperturaMail
        End Get
        Set(ByVal value As String)
            _aperturaMail = value
        End Set
    End Property

    Private _chiusuraMail As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property chiusuraMail() As String
        Get
            Return _chiusuraMail
        End Get
        Set(ByVal value As String)
            _chiusuraMail = value
        End Set
    End Property

    ''' <summary>
    ''' attachment and allegato are independent: setting one does not change the other, so keeping
    ''' them consistent is left to whoever fills the object.
    ''' </summary>
    Private _attachment As Boolean = False
    <System.Runtime.Serialization.DataMember()> Public Property attachment() As Boolean
        Get
            Return _attachment
        End Get
        Set(ByVal value As Boolean)
            _attachment = value
        End Set
    End Property

    Private _allegato As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property allegato() As String
        Get
            Return _allegato
        End Get
        Set(ByVal value As String)
            _allegato = value
        End Set
    End Property

    Private _imageUrl As String=""
    <System.Runtime.Serialization.DataMember()> Public Property imageUrl() As String
        Get
            Return _imageUrl
        End Get
        Set(ByVal value As String)
            _imageUrl = value
        End Set
    End Property

    ''' <summary>
    ''' The SMTP user name and password are DataMembers like every other member, so they are written
    ''' whenever a DataMail is serialized.
    ''' </summary>
    Private _myUserSMTP As String=""
    <System.Runtime.Serialization.DataMember()> Public Property myUserSMTP() As String
        Get
            Return _myUserSMTP
        End Get
        Set(ByVal value As String)
            _myUserSMTP = value
        End Set
    End Property

    Private _myPswSMTP As String=""
    <System.Runtime.Serialization.DataMember()> Public Property myPswSMTP() As String
        Get
            Return _myPswSMTP
        End Get
        Set(ByVal value As String)
            _myPswSMTP = value
        End Set
    End Property

End Class

''' <summary>
''' DataFieldsString is a recursive node: children holds further DataFieldsString objects, so a
''' whole tree serializes as nested elements with no depth limit. With the serializer's default
''' settings, object references are not preserved. A node added twice is therefore written twice,
''' and a node that is its own ancestor cannot be serialized.
''' </summary>
<System.Runtime.Serialization.DataContract()> Public Class DataFieldsString
    ''' <summary>
    ''' Unlike DataMail, these fields have no initializer, so every string starts as Nothing.
    ''' </summary>
    Private _ambito As String
    <System.Runtime.Serialization.DataMember()> Public Property ambito() As String
        Get
            Return _ambito
        End Get
        Set(ByVal value As String)
            _ambito = value
        End Set
    End Property

    Private _modulo As String
    <System.Runtime.Serialization.DataMember()> Public Property modulo() As String
        Get
            Return _modulo
        End Get
        Set(ByVal value As String)
            _modulo = value
        End Set
    End Property

    Private _mainString As String
    <System.Runtime.Serialization.DataMember()> Public Property mainString() As String
        Get
            Return _mainString
        End Get
        Set(ByVal value As String)
            _mainString = value
        End Set
    End Property

    Private _cartellaFile As String
    <System.Runtime.Serialization.DataMember()> Public Property cartellaFile() As String
        Get
            Return _cartellaFile
        End Get
        Set(ByVal value As String)
            _cartellaFile = value
        End Set
    End Property

    ''' <summary>
    ''' children starts as Nothing, not as an empty list. Code that walks the tree must check for
    ''' Nothing before iterating, because a leaf may carry either Nothing or an empty list.
    ''' </summary>
    Private _children As Generic.List(Of DataFieldsString)
    <System.Runtime.Serialization.DataMember()> Public Property children() As Generic.List(Of DataFieldsString)
        Get
            Return _children
        End Get
        Set(ByVal value As Generic.List(Of DataFieldsString))
            _children = value
        End Set
    End Property
End Class
