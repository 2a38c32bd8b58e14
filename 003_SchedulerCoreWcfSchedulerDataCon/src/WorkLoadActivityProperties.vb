' Holds one work centre, given as code, description and integer id, with the list of
' TechSkillSkillLv combinations that belong to it. Each of those combinations carries its own
' Forecast list. This object is therefore the root of a hierarchy that runs from work centre, to
' combination, to column.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class WorkLoadActivityProperties
#Region "Properties"
    Private m_WorkCentreCode As String
    Private m_WorkCentreDescription As String
    Private m_WorkCentreId As Integer
    ''' <summary>
    ''' No initializer or constructor creates this list, so TechSkillSkillLv is Nothing until
    ''' assigned, and callers must set it before adding items.
    ''' </summary>
    Private m_TechSkillSkillLv As List(Of TechSkillSkillLv)
#End Region
    <DataMember()>
    Public Property WorkCentreCode() As String
        Get
            Return Me.m_WorkCentreCode
        End Get
        Set(value As String)
            Me.m_WorkCentreCode = value
        End Set
    End Property
    <DataMember()>
    Public Property WorkCentreDescription() As String
        Get
            Return Me.m_WorkCentreDescription
        End Get
        Set(value As String)
            Me.m_WorkCentreDescription = value
        End Set
    End Property
    <DataMember()>
    Public Property WorkCentreId() As Integer
        Get
            Return Me.m_WorkCentreId
        End Get
        Set(value As Integer)
            Me.m_WorkCentreId = value
        End Set
    End Property
    <DataMember()>
    Public Property TechSkillSkillLv() As List(Of TechSkillSkillLv)
        Get
            Return Me.m_TechSkillSkillLv
        End Get
        Set(value As List(Of TechSkillSkillLv))
            Me.m_TechSkillSkillLv = value
        End Set
    End Property
End Class
