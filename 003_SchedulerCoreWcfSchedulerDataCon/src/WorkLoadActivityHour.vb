Imports System.Runtime.Serialization
''' <summary>
''' Deserialization skips both constructors, so a received object with no TotHour member holds 0,
''' not -1.
''' </summary>
<DataContract()> _
Public Class WorkLoadActivityHour
    Private m_uniqueId As String
    Private m_columns As String
    Private m_hour As Decimal
    Private m_totHour As Decimal


    ''' <summary>
    ''' Used when no total is known, so TotHour keeps a value that a real total of 0 can't be
    ''' confused with.
    ''' </summary>
    Public Sub New(uniqueId As String, columns As String, hour As Decimal)
        Me.m_uniqueId = uniqueId
        Me.m_columns = columns
        Me.m_hour = hour
        ' The three-argument form sets -1, which tells it apart from an explicit total of 0.
        Me.m_totHour = -1
    End Sub

    ''' <summary>
    ''' Stores totHour exactly as given, with no range check: 0 is taken as a real total, and a
    ''' negative value passes through too.
    ''' </summary>
    Public Sub New(uniqueId As String, columns As String, hour As Decimal, totHour As Decimal)
        Me.m_uniqueId = uniqueId
        Me.m_columns = columns
        Me.m_hour = hour
        Me.m_totHour = totHour
    End Sub


    ''' <summary>
    ''' With no Name or Order set, each wire member takes its property's name, and
    ''' DataContractSerializer writes them alphabetically (Columns, Hour, TotHour, UniqueId), so
    ''' renaming a property changes the contract.
    ''' </summary>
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

    ''' <summary>
    ''' The setter takes any value, so setting -1 here makes the object read like one built with the
    ''' three-argument constructor.
    ''' </summary>
    <DataMember()>
    Public Property TotHour As Decimal
        Get
            Return Me.m_totHour
        End Get
        Set(value As Decimal)
            Me.m_totHour = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as one opaque string; nothing in this class parses or checks it.
    ''' </summary>
    <DataMember()>
    Public Property Columns As String
        Get
            Return Me.m_columns
        End Get
        Set(value As String)
            Me.m_columns = value
        End Set
    End Property

End Class
