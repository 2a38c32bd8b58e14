' Serializable effort entry giving the hours, as a Decimal, held for a column under one
' combination of work centre, technology, skill and skill level, each identified by an integer id.
' Each property is a plain getter and setter over its private field.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class ResourcePropPnlEffort
    Private m_Col As String
    ''' <summary>
    ''' Integer ids default to 0 when never set, so a zero here cannot be told apart from an unset
    ''' id.
    ''' </summary>
    Private m_IdSkill As Integer
    Private m_IdSkillLv As Integer
    Private m_IdTechnology As Integer
    ''' <summary>
    ''' Decimal keeps fractional hours exact, unlike the Single used for hours in
    ''' ResourceInfoOccupation and ResourceDefaultProgram.
    ''' </summary>
    Private m_Hour As Decimal
    Private m_IdWorkCentre As Integer

    <DataMember()>
    Public Property Col() As String
        Get
            Return Me.m_Col
        End Get
        Set(value As String)
            Me.m_Col = value
        End Set
    End Property

    <DataMember()>
    Public Property IdSkill() As Integer
        Get
            Return Me.m_IdSkill
        End Get
        Set(value As Integer)
            Me.m_IdSkill = value
        End Set
    End Property

    <DataMember()>
    Public Property IdSkillLv() As Integer
        Get
            Return Me.m_IdSkillLv
        End Get
        Set(value As Integer)
            Me.m_IdSkillLv = value
        End Set
    End Property

    <DataMember()>
    Public Property IdTechnology() As Integer
        Get
            Return Me.m_IdTechnology
        End Get
        Set(value As Integer)
            Me.m_IdTechnology = value
        End Set
    End Property

    <DataMember()>
    Public Property Hour() As Decimal
        Get
            Return Me.m_Hour
        End Get
        Set(value As Decimal)
            Me.m_Hour = value
        End Set
    End Property

    <DataMember()>
    Public Property IdWorkCentre() As Integer
        Get
            Return Me.m_IdWorkCentre
        End Get
        Set(value As Integer)
            Me.m_IdWorkCentre = value
        End Set
    End Property
End Class
