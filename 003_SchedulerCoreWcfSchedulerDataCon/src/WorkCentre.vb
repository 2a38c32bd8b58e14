' Describes a work centre by id, code and description, and carries two lists of WorkCentreLoad
' id/value pairs, Load and ResourceLoad. Its constructor is the only way to create one in code,
' and it leaves both lists empty so callers can add entries straight away.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class WorkCentre

#Region "Private variables"
    Private _id As Integer
    Private _code As String
    Private _description As String


    Private m_load As List(Of WorkCentreLoad)
    Private m_resourceLoad As List(Of WorkCentreLoad)

#End Region

#Region "Public variables"
    <DataMember()>
    Public Property Id As Integer
        Get
            Return Me._id
        End Get
        Set(value As Integer)
            Me._id = value
        End Set
    End Property

    <DataMember()>
    Public Property Code As String
        Get
            Return Me._code
        End Get
        Set(value As String)
            Me._code = value
        End Set
    End Property

    <DataMember()>
    Public Property Description As String
        Get
            Return Me._description
        End Get
        Set(value As String)
            Me._description = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Load replaces the list reference held by the object, so callers that kept the old
    ''' list no longer see changes through this property.
    ''' </summary>
    <DataMember()>
    Public Property Load As List(Of WorkCentreLoad)
        Get
            Return Me.m_load
        End Get
        Set(value As List(Of WorkCentreLoad))
            Me.m_load = value
        End Set
    End Property

    <DataMember()>
    Public Property ResourceLoad As List(Of WorkCentreLoad)
        Get
            Return Me.m_resourceLoad
        End Get
        Set(value As List(Of WorkCentreLoad))
            Me.m_resourceLoad = value
        End Set
    End Property


#End Region

#Region "Constructors"
    Public Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String)
        Me._id = id
        Me._code = code
        Me._description = description
        ' Creating the lists here lets callers Add without a Nothing check. Deserialized instances
        ' skip this constructor and take whatever lists the payload holds, which may be Nothing.
        Me.m_load = New List(Of WorkCentreLoad)
        Me.m_resourceLoad = New List(Of WorkCentreLoad)
    End Sub
#End Region

End Class
