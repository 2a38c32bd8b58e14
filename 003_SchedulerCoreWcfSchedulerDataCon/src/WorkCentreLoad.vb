' Serializable id/value pair used in the load lists of WorkCentre. Both parts are strings, so a
' numeric load travels as text and the reader must parse it. The one constructor requires both
' values.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class WorkCentreLoad

#Region "Private variables"

    Private _id As String
    Private _value As String

#End Region

#Region "Public variables"
    <DataMember()>
    Public Property Id As String
        Get
            Return Me._id
        End Get
        Set(value As String)
            Me._id = value
        End Set
    End Property

    <DataMember()>
    Public Property Value As String
        Get
            Return Me._value
        End Get
        Set(value As String)
            Me._value = value
        End Set
    End Property
#End Region

    Public Sub New(ByVal id As String, ByVal value As String)
        Me._id = id
        Me._value = value
    End Sub

End Class
