' Describes a resource by name, work centre, technology, skill and skill level, all held as
' display strings, with a list of ResourceInfoOccupation entries. Each entry carries a key, hours
' and sort data. Both classes are WCF data contracts whose DataMember properties simply wrap
' private fields. Callers build a ResourceInfo through either constructor and then add occupation
' entries to the Occupation list.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class ResourceInfo
    Private m_resourceName As String
    Private m_workCentre As String
    Private m_technology As String
    Private m_skill As String
    Private m_skillLevel As String
    ''' <summary>
    ''' The initializer gives instances created in code an empty list ready for Add.
    ''' DataContractSerializer does not run constructors or field initializers, so a deserialized
    ''' object keeps Nothing here if the payload lacks Occupation.
    ''' </summary>
    Private m_occupation As List(Of ResourceInfoOccupation) = New List(Of ResourceInfoOccupation)

    <DataMember()>
    Public Property ResourceName() As String
        Get
            Return m_resourceName
        End Get
        Set(value As String)
            m_resourceName = value
        End Set
    End Property

    <DataMember()>
    Public Property WorkCentre() As String
        Get
            Return m_workCentre
        End Get
        Set(value As String)
            m_workCentre = value
        End Set
    End Property

    <DataMember()>
    Public Property Technology() As String
        Get
            Return m_technology
        End Get
        Set(value As String)
            m_technology = value
        End Set
    End Property

    <DataMember()>
    Public Property Skill() As String
        Get
            Return m_skill
        End Get
        Set(value As String)
            m_skill = value
        End Set
    End Property

    <DataMember()>
    Public Property SkillLevel() As String
        Get
            Return m_skillLevel
        End Get
        Set(value As String)
            m_skillLevel = value
        End Set
    End Property

    <DataMember()>
    Public Property Occupation() As List(Of ResourceInfoOccupation)
        Get
            Return m_occupation
        End Get
        Set(value As List(Of ResourceInfoOccupation))
            m_occupation = value
        End Set
    End Property

    ''' <summary>
    ''' Creates an empty instance whose five strings stay Nothing until set through the properties;
    ''' the occupation list is still initialized.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Arguments map in order to name, work centre, technology, skill and skill level; the
    ''' occupation list starts empty from its field initializer.
    ''' </summary>
    Sub New(name As String, wkc As String, tch As String, skl As String, skllv As String)
        m_resourceName = name
        m_workCentre = wkc
        m_technology = tch
        m_skill = skl
        m_skillLevel = skllv
    End Sub
End Class

''' <summary>
''' Represents one occupation entry of a ResourceInfo. It has no parameterless constructor, so code
''' must supply the key, the hours and the three sort strings.
''' </summary>
<DataContract()> _
Public Class ResourceInfoOccupation
    Private m_key As String
    Private m_hour As Single
    Private m_sort As String
    Private m_sortType As String
    Private m_sortDesc As String
    Private m_querystring As String
    Private m_idNode As String

    <DataMember()>
    Public Property Key() As String
        Get
            Return m_key
        End Get
        Set(value As String)
            m_key = value
        End Set
    End Property

    <DataMember()>
    Public Property Hour() As Single
        Get
            Return m_hour
        End Get
        Set(value As Single)
            m_hour = value
        End Set
    End Property

    <DataMember()>
    Public Property Sort() As String
        Get
            Return m_sort
        End Get
        Set(value As String)
            m_sort = value
        End Set
    End Property

    <DataMember()>
    Public Property SortType() As String
        Get
            Return m_sortType
        End Get
        Set(value As String)
            m_sortType = value
        End Set
    End Property

    <DataMember()>
    Public Property SortDesc() As String
        Get
            Return m_sortDesc
        End Get
        Set(value As String)
            m_sortDesc = value
        End Set
    End Property

    <DataMember()>
    Public Property QueryString() As String
        Get
            Return m_querystring
        End Get
        Set(value As String)
            m_querystring = value
        End Set
    End Property

    <DataMember()>
    Public Property IdNode() As String
        Get
            Return m_idNode
        End Get
        Set(value As String)
            m_idNode = value
        End Set
    End Property



    ''' <summary>
    ''' QueryString and IdNode are not parameters; they start as empty strings, so they are empty,
    ''' not Nothing, on a freshly constructed entry.
    ''' </summary>
    Sub New(ky As String, h As Single, srt As String, srtType As String, srtDsc As String)
        m_key = ky
        m_hour = h
        m_sort = srt
        m_sortType = srtType
        m_sortDesc = srtDsc
        m_querystring = ""
        m_idNode = ""
    End Sub
End Class
