' Serializable activity entry holding a unique id, a columns string, a description and a Decimal
' hour count. Its one constructor requires all four values, so code cannot create an empty
' instance.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class WorkLoadActivityInfo
    Private m_uniqueId As String
    Private m_columns As String
    Private m_hour As Decimal
    Private m_description As String


    ''' <summary>
    ''' The parameter order is uniqueId, columns, description, hour, which differs from the order of
    ''' the properties below. Because three parameters are Strings, swapping columns and description
    ''' still compiles, so pass them by name when unsure.
    ''' </summary>
    Public Sub New(uniqueId As String, columns As String, description As String, hour As Decimal)
        Me.m_uniqueId = uniqueId
        Me.m_columns = columns
        Me.m_description = description
        Me.m_hour = hour
    End Sub


    <DataMember()>
    Public Property UniqueId As String
        Get
            Return Me.m_uniqueId
        End Get
        Set(value As String)
            Me.m_uniqueId = value
        End Set
    End Property

    <DataMember()>
    Public Property Hour As Decimal
        Get
            Return Me.m_hour
        End Get
        Set(value As Decimal)
            Me.m_hour = value
        End Set
    End Property


    <DataMember()>
    Public Property Columns As String
        Get
            Return Me.m_columns
        End Get
        Set(value As String)
            Me.m_columns = value
        End Set
    End Property

    <DataMember()>
    Public Property Description As String
        Get
            Return Me.m_description
        End Get
        Set(value As String)
            Me.m_description = value
        End Set
    End Property

End Class
