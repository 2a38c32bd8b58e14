' Stand-in for the Google Data API .NET client (Google.GData.Calendar, Google.GData.Client,
' Google.GData.Extensions), which is not served here. Google shut down the Calendar v2 (GData) service
' these assemblies talk to, and 002_General's GoogleSync.vb (reached by no job) is their only caller.
' So this holds only the types and members GoogleSync uses so that it compiles: the entries are plain
' property bags, and every call that would reach Google throws NotSupportedException.
Imports System.Collections

Namespace Global.Google.GData.Client

    Public Class AtomTextConstruct
        Public Property Text As String
    End Class

    Public Class AtomContent
        Public Property Content As String
    End Class

    ''' <summary>An Atom entry of a feed.</summary>
    Public Class AtomEntry
        Public Property Title As New AtomTextConstruct
        Public Property Content As New AtomContent
        Public Property Updated As DateTime

        Public Sub Update()
            Throw New NotSupportedException(Google.GData.Calendar.CalendarService.Gone)
        End Sub

        Public Sub Delete()
            Throw New NotSupportedException(Google.GData.Calendar.CalendarService.Gone)
        End Sub
    End Class

End Namespace

Namespace Global.Google.GData.Extensions

    ''' <summary>An element whose "value" attribute is one of a fixed set of URIs.</summary>
    Public Class EnumConstruct
        Public ReadOnly Property Attributes As New Hashtable

        Public Property Value As String
            Get
                Return CStr(Attributes("value"))
            End Get
            Set(v As String)
                Attributes("value") = v
            End Set
        End Property
    End Class

    ''' <summary>gd:where, the place of an event.</summary>
    Public Class Where
        Public Property ValueString As String
    End Class

    ''' <summary>gd:when, the time span of an event.</summary>
    Public Class [When]
        Public Property StartTime As DateTime
        Public Property EndTime As DateTime

        Public Sub New(start As DateTime, [end] As DateTime)
            StartTime = start
            EndTime = [end]
        End Sub
    End Class

End Namespace

Namespace Global.Google.GData.Calendar

    Public Class CalendarService
        Friend Const Gone As String = "Google Calendar v2 no longer exists"

        Public ReadOnly Property ApplicationName As String
        Private _user As String, _password As String

        Public Sub New(applicationName As String)
            Me.ApplicationName = applicationName
        End Sub

        Public Sub setUserCredentials(username As String, password As String)
            _user = username
            _password = password
        End Sub

        Public Function Insert(feedUri As Uri, entry As Client.AtomEntry) As Client.AtomEntry
            Throw New NotSupportedException(Gone)
        End Function

        Public Function Query(feedQuery As EventQuery) As EventFeed
            Throw New NotSupportedException(Gone)
        End Function
    End Class

    Public Class EventQuery
        Public ReadOnly Property Uri As String

        Public Sub New(queryUri As String)
            Uri = queryUri
        End Sub
    End Class

    Public Class EventFeed
        Public ReadOnly Property Entries As New List(Of Client.AtomEntry)
    End Class

    ''' <summary>A calendar event.</summary>
    Public Class EventEntry
        Inherits Client.AtomEntry

        Public ReadOnly Property Locations As New List(Of Extensions.Where)
        Public ReadOnly Property Times As New List(Of Extensions.When)
        Public Property EventId As String
        Public Property EventVisibility As Visibility

        ''' <summary>gd:visibility of an event.</summary>
        Public Class Visibility
            Inherits Extensions.EnumConstruct

            Public Shared ReadOnly [Private] As New Visibility("http://schemas.google.com/g/2005#event.private")

            Public Sub New(value As String)
                Me.Value = value
            End Sub
        End Class
    End Class

End Namespace
