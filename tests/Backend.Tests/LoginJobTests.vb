'Jobs J01–J03 through the program's start: version probe, log in, session SID → profile.
<CollectionDefinition("start")>
Public Class StartCollection
    Implements ICollectionFixture(Of StartFixture)
End Class

''' <summary>
''' Joins the "start" collection, so xUnit hands this class the one shared StartFixture and runs it
''' one class at a time with the other classes of that collection.
''' </summary>
<Collection("start")>
Public Class LoginJobTests

    ''' <summary>
    ''' The SID that getSIDUtente answers for admin/admin below; the other test classes send the
    ''' same value as UserSID.
    ''' </summary>
    Private Const AdminSid As String = "7B805B7EC5B4480580164E21FA4388DF"
    Private ReadOnly app As StartFixture

    Public Sub New(fixture As StartFixture)
        app = fixture
    End Sub

    <Fact>
    Public Sub J01_EveryServiceAnswersItsVersion()
        For Each service In {"WcfLogin", "WcfUXManager", "WcfUtil", "WcfDataManager", "WcfReportManager", "WcfSchedulerManager", "WcfFileManager"}
            ' Post answers a (status, body) tuple, so each service must answer status 200 with
            ' exactly this body.
            Assert.Equal(Tuple.Create(200, "{""getVersionResult"":""1.0.C""}"), app.Post(service, "getVersion", "{}"))
        Next
        Assert.Equal(Tuple.Create(200, "{""getVersionResult"":""0.1""}"), app.Post("WcfDatiInLingua", "getVersion", "{}"))
        Assert.Equal(Tuple.Create(200, "{""getVersionResult"":""1.0""}"), app.Post("xmlgeolocation", "getVersion", "{}"))
    End Sub

    <Fact>
    Public Sub J02_LogInWithCredentialsOrWindowsAccount()
        Assert.Equal(Tuple.Create(200, "{""getSIDUtenteResult"":""" & AdminSid & """}"), app.Post("WcfLogin", "getSIDUtente", "{""UserName"":""admin"",""Passwd"":""admin"",""SessionID"":""s1""}"))
        Assert.Contains("""USER_SID"":""" & AdminSid & """", app.Post("WcfLogin", "getDatiUtente", "{""UserName"":""admin"",""Passwd"":""admin""}").Item2)
        Assert.Contains("""USER_LOGIN"":""admin""", app.Post("WcfLogin", "getDatiUtenteBySAMAccount", "{""SAMAccount"":""DOMAIN$admin""}").Item2)
        ' This operation's result is a JSON text carried inside a JSON string, so the quotes
        ' around USER_SID appear escaped as \" in the raw body.
        Assert.Contains("\""USER_SID\"":\""" & AdminSid & "\""", app.Post("WcfLogin", "getDatiUtenteBySAMAccountJson", "{""SAMAccount"":""DOMAIN$admin""}").Item2)
    End Sub

    <Fact>
    Public Sub J02_WrongPasswordGivesNothing()
        ' A wrong password still answers 200, with a null result rather than an error status.
        Assert.Equal(Tuple.Create(200, "{""getSIDUtenteResult"":null}"), app.Post("WcfLogin", "getSIDUtente", "{""UserName"":""admin"",""Passwd"":""sbagliata"",""SessionID"":""s1""}"))
        Assert.Equal(Tuple.Create(200, "{""getDatiUtenteResult"":null}"), app.Post("WcfLogin", "getDatiUtente", "{""UserName"":""admin"",""Passwd"":""sbagliata""}"))
    End Sub

    <Fact>
    Public Sub J03_SidGivesTheProfileTwiceAndUnknownGivesNothing()
        Dim body As String = "{""UserSID"":""" & AdminSid & """}"
        ' Asks twice, so a repeated lookup of the same SID must answer the profile again.
        For i As Integer = 1 To 2
            Assert.Contains("""USER_LOGIN"":""admin""", app.Post("WcfLogin", "getDatiUtenteBySID", body).Item2)
        Next
        Assert.Contains("""USER_ID"":1", app.Post("WcfLogin", "getDatiUtenteWeb", body).Item2)
        ' An unknown SID is answered like a wrong password: status 200 with a null result.
        Assert.Equal(Tuple.Create(200, "{""getDatiUtenteBySIDResult"":null}"), app.Post("WcfLogin", "getDatiUtenteBySID", "{""UserSID"":""sconosciuto""}"))
    End Sub

End Class
