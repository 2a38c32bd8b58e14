' Groups a skill, a skill level and a technology, each given as an integer id with its
' description, together with a list of Forecast entries for that combination.
' WorkLoadActivityProperties nests a list of these under one work centre. Each Forecast entry adds
' the requested, allocated and remaining amounts for one column. The path therefore runs from work
' centre, to technology, skill and skill-level combination, to column.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class TechSkillSkillLv
#Region "Properties"
    Private m_SkillId As Integer
    Private m_SkillDescription As String
    Private m_SkillLevelId As Integer
    Private m_SkillLevelDescription As String
    Private m_TechnologyId As Integer
    Private m_TechnologyDescription As String
    ''' <summary>
    ''' No initializer creates this list, so Forecast is Nothing until a caller assigns one, and
    ''' code reading it must check for Nothing before iterating.
    ''' </summary>
    Private m_Forecast As List(Of Forecast)
#End Region

    ''' <summary>
    ''' Each id property pairs with the description property after it. The ids are non-nullable
    ''' Integers and read 0 when never set.
    ''' </summary>
    <DataMember()>
    Public Property SkillId() As Integer
        Get
            Return Me.m_SkillId
        End Get
        Set(value As Integer)
            Me.m_SkillId = value
        End Set
    End Property

    <DataMember()>
    Public Property SkillDescription() As String
        Get
            Return Me.m_SkillDescription
        End Get
        Set(value As String)
            Me.m_SkillDescription = value
        End Set
    End Property

    <DataMember()>
    Public Property SkillLevelId() As Integer
        Get
            Return Me.m_SkillLevelId
        End Get
        Set(value As Integer)
            Me.m_SkillLevelId = value
        End Set
    End Property

    <DataMember()>
    Public Property SkillLevelDescription() As String
        Get
            Return Me.m_SkillLevelDescription
        End Get
        Set(value As String)
            Me.m_SkillLevelDescription = value
        End Set
    End Property

    <DataMember()>
    Public Property TechnologyId() As Integer
        Get
            Return Me.m_TechnologyId
        End Get
        Set(value As Integer)
            Me.m_TechnologyId = value
        End Set
    End Property

    <DataMember()>
    Public Property TechnologyDescription() As String
        Get
            Return Me.m_TechnologyDescription
        End Get
        Set(value As String)
            Me.m_TechnologyDescription = value
        End Set
    End Property

    <DataMember()>
    Public Property Forecast() As List(Of Forecast)
        Get
            Return Me.m_Forecast
        End Get
        Set(value As List(Of Forecast))
            Me.m_Forecast = value
        End Set
    End Property
End Class
