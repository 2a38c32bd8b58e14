' Defines a DataContract tree node holding an integer id, an ambito string and a list of child
' nodes of the same type.
Imports System.Runtime.Serialization

<DataContract()>
Public Class DataResults
    Private _id As Integer
    Private _ambito As String
    Private _children As List(Of DataResults)

    <DataMember()>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    <DataMember()>
    Public Property ambito() As String
        Get
            Return _ambito
        End Get
        Set(ByVal value As String)
            _ambito = value
        End Set
    End Property
    ''' <summary>
    ''' Children is Nothing unless it is set, and each child can nest further lists.
    ''' </summary>
    <DataMember()>
    Public Property children() As List(Of DataResults)
        Get
            Return _children
        End Get
        Set(ByVal value As List(Of DataResults))
            _children = value
        End Set
    End Property
End Class
