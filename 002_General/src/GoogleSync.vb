Imports Google.GData.Calendar
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports Google.GData.Extensions.MediaRss
Imports ConnectorManager
Imports cryptKey

''' <summary>
''' Keeps one calendar connection per user. The constructor decides from the user's record whether
''' sync is enabled. InsertCal, UpdateCal and Delete push the caller's values to that calendar and
''' return status strings. GetAppointment pulls a date window back into CRM_APPUNTAMENTI.
''' </summary>
Public Class GoogleSync

    ''' <summary>
    ''' Stays Nothing unless the constructor enabled sync. DataUpdate and GetGoogleAppointmentById
    ''' query it without checking _enableSync; on a disabled instance the resulting exception is
    ''' caught and they return Nothing.
    ''' </summary>
    Public myService As CalendarService
    Public GridSettings As ParamGriglie
    Public myutil As General
    Public Crk As New CryptHelper
    ''' <summary>
    ''' Besides logging in, _username is placed in every per-user feed address built by UpdateCal,
    ''' Delete, DataUpdate, GetGoogleAppointmentById and GetAppointment.
    ''' </summary>
    Public _username As String
    Public _password As String
    ''' <summary>
    ''' Gate read by InsertCal, UpdateCal, Delete and GetAppointment. It stays True only if the user
    ''' row passed the enable check and the authentication setup did not throw.
    ''' </summary>
    Public _enableSync As Boolean

    ''' <summary>
    ''' Needs GridSettings first for the user-and-group service URL and myutil for logging, then
    ''' reads the user row through that web service. Any exception leaves the instance disabled
    ''' instead of propagating.
    ''' </summary>
    Public Sub New(ByVal UserID As String, ByVal Cliente As String, ByVal Server As String)

        Try
            GridSettings = New ParamGriglie(Cliente, Server, "")
            myutil = New General(GridSettings.DataConn, GridSettings.dbTypeData)

            Using wsUser As New wsUserAndGroup.userandgroup
                wsUser.Url = GridSettings.UrlwsUserAndGroup
                Dim tb As DataTable = wsUser.getUserByID(UserID)

                ' AndAlso stops at the first failed test, so Rows(0) is read only when a row
                ' exists. Only a USER_GOOGLE_ENABLE value equal to 1 enables sync; anything else
                ' falls to the disabled branch.
                If Not tb Is Nothing AndAlso tb.Rows.Count > 0 AndAlso tb.Rows(0).Item("USER_GOOGLE_ENABLE") = 1 Then
                    ' Utente Abilitato
                    _username = tb.Rows(0).Item("USER_GOOGLE_LOGIN")
                    ' The password column holds ciphertext; it is decrypted once here and kept in
                    ' memory for Autenticazione.
                    _password = Crk.DecryptText(tb.Rows(0).Item("USER_GOOGLE_PASSWORD"))
                    _enableSync = True

                    Autenticazione()
                Else
                    ' Utente non abilitato
                    _enableSync = False
                End If

                If tb IsNot Nothing Then tb.Dispose()
            End Using

        Catch ex As Exception
            myutil.ScriviLog(General.MessageType.Errore, "New", ex.Message, "GoogleSync.vb R.42", "GoogleSync", "", "")
            _enableSync = False
        End Try

    End Sub

    Sub Autenticazione()
        myService = New CalendarService("Sync_Dranobex_Google_Calendar")
        myService.setUserCredentials(_username, _password)
    End Sub

    ''' <summary>
    ''' Returns the new event id on success, an empty string when the insert throws, and -1 when
    ''' sync is disabled, so callers must tell all three apart before storing the id.
    ''' </summary>
    Function InsertCal(ByVal Obj As String, ByVal Txt As String, ByVal Loc As String, ByVal startApp As Date, ByVal endApp As Date) As String
        Dim idApp As String

        If _enableSync Then
            Try
                ' Create a new entry 
                Dim entry As New EventEntry()

                ' Set the title and content of the entry. 
                Dim LocEvent As New Where

                entry.Title.Text = Obj
                entry.Content.Content = Txt
                LocEvent.ValueString = Loc
                ' The location becomes the first entry of Locations, which is the slot UpdateCal
                ' replaces and insertApp reads.
                entry.Locations.Add(LocEvent)

                ' Set a date range for the event 
                Dim [when] As New [When](startApp, endApp)
                entry.Times.Add([when])
                ' Send the request and receive the response: 
                Dim uriCalendar As New Uri("https://www.google.com/calendar/feeds/default/private/full")
                ' Posts to the default private calendar of the authenticated account; the id is
                ' read from the entry the server returns.
                Dim insertedEntry As AtomEntry = myService.Insert(uriCalendar, entry)

                idApp = DirectCast(insertedEntry, EventEntry).EventId
                Return idApp
            Catch ex As Exception
                myutil.ScriviLog(General.MessageType.Errore, "InsertCal", ex.Message, "GoogleSync.vb R.81", "GoogleSync", "", "")
                Return ""
            End Try
        Else
            Return "-1"
        End If
    End Function

    ''' <summary>
    ''' Overwrites title, content and location only when the matching argument is non-empty, and
    ''' always overwrites the time range. Returns OK also when sync is disabled or no single entry
    ''' matches; returns an empty string only when something throws.
    ''' </summary>
    Function UpdateCal(ByVal idEvent As String, ByVal Obj As String, ByVal Txt As String, ByVal Loc As String, ByVal startApp As Date, ByVal endApp As Date) As String
        Dim GoogleObjUrl As Uri
        Dim query As EventQuery
        Dim feed As EventFeed
        ' Progress marker that goes into the log text; for example, a failure while replacing the
        ' location is logged as Step 8.
        Dim ContatoreStep As String = "0"
        Try
            If _enableSync Then
                GoogleObjUrl = New Uri("https://www.google.com/calendar/feeds/" & _username & "/private/full/" & idEvent)
                ContatoreStep = "1"
                query = New EventQuery(GoogleObjUrl.ToString())
                ContatoreStep = "2"
                feed = myService.Query(query)

                ContatoreStep = "3"
                If feed.Entries.Count = 1 Then
                    ContatoreStep = "4"

                    Dim entry As EventEntry = DirectCast(feed.Entries(0), EventEntry)

                    ContatoreStep = "5"
                    entry.Title.Text = IIf(String.IsNullOrEmpty(Obj), entry.Title.Text, Obj)
                    entry.Content.Content = IIf(String.IsNullOrEmpty(Txt), entry.Content.Content, Txt)

                    ContatoreStep = "6"
                    If Not String.IsNullOrEmpty(Loc) Then
                        ContatoreStep = "7"
                        Dim LocEvent As New Where
                        LocEvent.ValueString = Loc
                        ContatoreStep = "8"
                        ' Replaces slot 0, so the event must already have at least one location.
                        ' Otherwise the step-8 exception is logged and nothing is saved.
                        entry.Locations(0) = LocEvent
                        ContatoreStep = "9"
                    End If

                    ContatoreStep = "10"
                    Dim [when] As New [When](startApp, endApp)
                    ContatoreStep = "11"
                    entry.Times(0) = [when]

                    ContatoreStep = "12"
                    feed.Entries(0).Update()
                End If
            End If
            Return "OK"
        Catch ex As Exception
            myutil.ScriviLog(General.MessageType.Errore, "UpdateCal - Step " & ContatoreStep, ex.Message.ToString(), "GoogleSync.vb R.130", "GoogleSync", "", _username)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Deletes the event only when exactly one entry matches the id. Returns OK when disabled, when
    ''' no single match exists or after deleting, and an empty string only on exception.
    ''' </summary>
    Function [Delete](ByVal idEvent As String) As String
        If _enableSync Then
            Try
                Dim GoogleObjUrl As New Uri("https://www.google.com/calendar/feeds/" & _username & "/private/full/" & idEvent)

                Dim query As New EventQuery(GoogleObjUrl.ToString())
                Dim feed As EventFeed = myService.Query(query)

                If feed.Entries.Count = 1 Then
                    Dim entry As EventEntry = DirectCast(feed.Entries(0), EventEntry)
                    entry.Delete()
                End If
            Catch ex As Exception
                myutil.ScriviLog(General.MessageType.Errore, "Delete", ex.Message, "GoogleSync.vb R.155", "GoogleSync", "", _username)
                Return ""
            End Try
        End If

        Return "OK"
    End Function

    ''' <summary>
    ''' Returns the event's last-update time, using a query on the whole feed as a connection check.
    ''' A failed check, or no single match, gives Nothing, which for Date is DateTime.MinValue. If
    ''' only the second query throws, the fixed year-1001 date is returned instead.
    ''' </summary>
    Function DataUpdate(ByVal idEvent As String) As Date
        Dim ContatoreStep As String = "0"
        Try
            Dim esisteEvento As Boolean = False
            Dim GoogleObjUrl As New Uri("https://www.google.com/calendar/feeds/" & _username & "/private/full")

            Dim query As New EventQuery(GoogleObjUrl.ToString())
            Try
                ' Any exception here, including the one raised when myService was never created,
                ' marks the connection as failed.
                Dim feed As EventFeed = myService.Query(query)
                If feed IsNot Nothing Then
                    esisteEvento = True
                End If
            Catch ex As Exception
                esisteEvento = False
            End Try

            If esisteEvento Then
                Try
                    GoogleObjUrl = New Uri("https://www.google.com/calendar/feeds/" & _username & "/private/full/" & idEvent)
                    query = New EventQuery(GoogleObjUrl.ToString())
                    Dim feed As EventFeed = myService.Query(query)

                    If feed.Entries.Count = 1 Then
                        Dim entry As EventEntry = DirectCast(feed.Entries(0), EventEntry)

                        Return feed.Entries(0).Updated
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Return "01/01/1001"
                End Try
            Else
                myutil.ScriviLog(General.MessageType.Info, "DataUpdate", "Connessione all'account di Google non riuscita", "GoogleSync.vb R.206", "GoogleSync", "", _username)
                Return Nothing
            End If

        Catch ex As Exception
            myutil.ScriviLog(General.MessageType.Errore, "DataUpdate", ex.Message, "GoogleSync.vb R.211", "GoogleSync", "", _username)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the single event with this id. No match, several matches or an exception all give
    ''' Nothing, and an exception is also logged with its step.
    ''' </summary>
    Function GetGoogleAppointmentById(ByVal idEvent As String) As EventEntry
        Dim ContatoreStep As String = "0"
        Try
            Dim GoogleObjUrl As New Uri("https://www.google.com/calendar/feeds/" & _username & "/private/full/" & idEvent)
            Dim query As New EventQuery(GoogleObjUrl.ToString())
            Dim feed As EventFeed = myService.Query(query)
            ContatoreStep = "1"
            If feed.Entries.Count = 1 Then
                ContatoreStep = "2"
                Dim entry As EventEntry = DirectCast(feed.Entries(0), EventEntry)

                ContatoreStep = "3"
                Return entry
            Else
                ContatoreStep = "4"
                Return Nothing
            End If
        Catch ex As Exception
            myutil.ScriviLog(General.MessageType.Errore, "GetGoogleAppointmentById - Step " & ContatoreStep, ex.Message, "GoogleSync.vb R.241", "GoogleSync", "", _username)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' statMin and startmax go into the query string verbatim, so they must already be in the form
    ''' the feed accepts. Each returned event goes through insertApp, which handles its own errors,
    ''' so one bad event does not stop the loop.
    ''' </summary>
    Public Sub GetAppointment(ByVal IdSes As String, ByVal IdSesUser As String, ByVal statMin As String, ByVal startmax As String)

        If _enableSync Then

            Try
                Dim GoogleObjUrl As New Uri("https://www.google.com/calendar/feeds/" & _username & "/private/full?start-min=" & statMin & "&start-max=" & startmax)
                Dim query As New EventQuery(GoogleObjUrl.ToString())
                Dim feed As EventFeed = myService.Query(query)

                For Each entry As EventEntry In feed.Entries
                    insertApp(entry, IdSes, IdSesUser)
                Next

            Catch ex As Exception
                myutil.ScriviLog(General.MessageType.Errore, "GetAppointment", ex.Message, "GoogleSync.vb R.260", "GoogleSync", "", _username)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Copies one event into CRM_APPUNTAMENTI unless a row with the same IdGoogle exists. Existing
    ''' rows are never updated, so re-reading the same window adds only new events. Failures are
    ''' logged with the last step reached, and the event is skipped.
    ''' </summary>
    Sub insertApp(ByVal app As EventEntry, ByVal IdSes As String, ByVal IdSesUser As String)
        Dim ContatoreStep As String = "0"
        Dim EventoPrivato As String = "0"
        Try
        Dim Subject As String = "Senza Oggetto"
        Dim Start As String
        Dim Description As String = ""
        Dim Indirizzo As String = ""

            If app.Title.Text IsNot Nothing Then
                ' Quotes are doubled because the text is concatenated into SQL string literals;
                ' for example, L'ufficio becomes L''ufficio.
                Subject = app.Title.Text.Replace("'", "''")
            End If

            If app.Content.Content IsNot Nothing Then
                Description = app.Content.Content.Replace("'", "''")
            End If

            ' Reads slot 0 directly, so an event with no location throws here and is skipped by
            ' the outer handler at step 0.
            If app.Locations(0).ValueString IsNot Nothing Then
                Indirizzo = app.Locations(0).ValueString.Replace("'", "''")
            End If

        Dim StartA As String
        Dim EndA As String

            Try
                ContatoreStep = "1"
                ' In a Format pattern the colon is the culture's time separator. The Replace turns
                ' a period separator back into a colon, so 14.30.00 becomes 14:30:00.
                StartA = Format(app.Times(0).StartTime, "yyyy-MM-ddTHH:mm:ss").Replace(".", ":")
                ContatoreStep = "2"
                EndA = Format(app.Times(0).EndTime, "yyyy-MM-ddTHH:mm:ss").Replace(".", ":")
                ContatoreStep = "3"
            Catch ex As Exception
                myutil.ScriviLog(General.MessageType.Errore, "Inserimento annullato: step " & ContatoreStep, ex.Message, "GoogleSync.vb R.301", "GoogleSync", "", _username)
                Exit Sub
            End Try
            Start = StartA

            'Nuon considerare e rendere pubblici gli appuntamenti privati del'utente google personale
            Try
                ' Compares the visibility attribute with the library's PRIVATE constant. If the
                ' event has no visibility value the lookup throws, and the event is treated as
                ' public.
                If app.EventVisibility.Attributes("value").ToString = DirectCast(Google.GData.Calendar.EventEntry.Visibility.PRIVATE, Google.GData.Extensions.EnumConstruct).Value.ToString Then
                    ' Kept as the text 0 or 1 because it is written unquoted into the Privato
                    ' column of the insert.
                    EventoPrivato = "1"
                End If
            Catch ex As Exception
                EventoPrivato = "0"
            End Try

        Dim StrAppId As String = app.EventId
            ContatoreStep = "4"

        Dim strsql As String = "SELECT * FROM [CRM_APPUNTAMENTI] WHERE IdGoogle='" & StrAppId.ToString().Replace("'", "''") & "'"

        Dim myDtApp As DataTable = myutil.getDataTable(CommandType.Text, strsql, "DtApp", "GoogleSync.vb R.309", IdSes, IdSesUser)

        ' Inserts only when the lookup succeeded and found no row; a Nothing table skips the
        ' insert.
        If Not myDtApp Is Nothing AndAlso myDtApp.Rows.Count = 0 Then
            strsql = "INSERT INTO [CRM_APPUNTAMENTI]"
            strsql += "([Subject], [Start], [End], [RecurrenceRule], [RecurrenceParentID], [Description], [Contatto], [UserApp], [Privato], [Note], [UserIns], [DataIns], [CodContoCliente], [IndirizzoCliente], [Tipologia], [Provvisorio], [IdGoogle]) "
            strsql += "VALUES "
            ' Fixed values: no recurrence, empty contact and notes, UserIns -1, DataIns from the
            ' server clock and Provvisorio 0. Tipologia is set to the first code of
            ' CRM_TIPOAPPUNTAMENTO ordered by Descrizione.
            strsql += "('" & Subject & "', '" & Start & "', '" & EndA & "'" & ", NULL, NULL, '" & Description & "','','" & IdSesUser.ToString.Replace("'", "''") & "'," & EventoPrivato & ", '', -1, getdate(), '', '" & Indirizzo & "',(SELECT TOP 1 CODICE FROM CRM_TIPOAPPUNTAMENTO ORDER BY Descrizione),0,'" & StrAppId.ToString.Replace("'", "''") & "');"
            myutil.ExecuteSQLCommand(strsql, "GoogleSync.vb R.317", IdSes, CommandType.Text, IdSesUser)
        End If

        ContatoreStep = "5"

        myDtApp.Dispose()

        Catch ex As Exception
            myutil.ScriviLog(General.MessageType.Errore, "insertApp - Step " & ContatoreStep, ex.Message, "GoogleSync.vb R.334", "GoogleSync", "", _username)
        End Try
    End Sub
End Class
