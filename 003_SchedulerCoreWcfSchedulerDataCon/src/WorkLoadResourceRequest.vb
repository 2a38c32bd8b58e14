Imports System.Runtime.Serialization
''' <summary>
''' No check orders StartTimeId before EndTimeId. When absent from the payload, both ids read back
''' as 0 and SchedMode as Nothing.
''' </summary>
<DataContract()> _
Public Class WorkLoadResourceRequest
    ''' <summary>
    ''' The class has no constructor of its own, so an object made with New starts with the same
    ''' values as one deserialized without these members: 0, 0, Nothing, 0.
    ''' </summary>
    Private m_startTimeId As Integer
    Private m_endTimeId As Integer
    Private m_schedMode As String
    Private m_idRisorsa As Integer

    ''' <summary>
    ''' Any Integer is accepted, including 0 and negatives.
    ''' </summary>
    <DataMember()>
    Public Property IdRisorsa As Integer
        Get
            Return Me.m_idRisorsa
        End Get
        Set(value As Integer)
            Me.m_idRisorsa = value
        End Set
    End Property


    ''' <summary>
    ''' Free text with no list of allowed values checked here.
    ''' </summary>
    <DataMember()>
    Public Property SchedMode As String
        Get
            Return Me.m_schedMode
        End Get
        Set(value As String)
            Me.m_schedMode = value
        End Set
    End Property


    <DataMember()>
    Public Property EndTimeId As Integer
        Get
            Return Me.m_endTimeId
        End Get
        Set(value As Integer)
            Me.m_endTimeId = value
        End Set
    End Property


    ''' <summary>
    ''' A request with StartTimeId 5 and EndTimeId 3 is stored unchanged, so code that needs a range
    ''' must compare the two itself.
    ''' </summary>
    <DataMember()>
    Public Property StartTimeId As Integer
        Get
            Return Me.m_startTimeId
        End Get
        Set(value As Integer)
            Me.m_startTimeId = value
        End Set
    End Property

End Class
