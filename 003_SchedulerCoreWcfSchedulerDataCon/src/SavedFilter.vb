' Serializable saved filter pairing an integer id and a description with the filter itself as one
' string.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class SavedFilter

    Private _id As Integer
    Private _description As String
    Private _filter As String

    ''' <summary>
    ''' This is the only constructor, so code cannot write New SavedFilter() and must supply the id,
    ''' description and filter together. Deserialization does not go through this constructor.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal desc As String, ByVal filter As String)
        Me._id = id
        Me._description = desc
        Me._filter = filter
    End Sub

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
    Public Property Description As String
        Get
            Return Me._description
        End Get
        Set(value As String)
            Me._description = value
        End Set
    End Property

    <DataMember()>
    Public Property Filter As String
        Get
            Return Me._filter
        End Get
        Set(value As String)
            Me._filter = value
        End Set
    End Property
End Class
