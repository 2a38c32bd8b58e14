Imports System.ServiceModel.Web
Imports TalvaVan.Wcf_WsClasses
Partial Public Class WcfUXManager

    Implements IWcfUXManager
 
    <WebInvoke(UriTemplate:="/SetChatRead", Method:="POST", ResponseFormat:=WebMessageFormat.Json, RequestFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function SetChatRead(UserSID As String, Mode As String, ItemId As String) As String Implements IWcfUXManager.SetChatRead
        ' Any exception below, including those thrown for an empty ItemId or a bad Mode, is
        ' answered as "ERR:" and its message rather than propagated.
        Try

            Dim objUser As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
            ' An unknown SID gets Nothing, not an error text.
            If objUser Is Nothing Then
                Return Nothing
            End If

            If String.IsNullOrEmpty(ItemId) Then
                Throw New Exception("Empty ID")
            End If
            Dim dt As New DataTable

            Dim Filter As String = ""

            ' Mode matches in any letter case ("chat" or "CHAT"); a Nothing Mode throws and is
            ' answered as an error.
            Select Case Mode.ToUpper
                Case "CHAT"
                    Filter = "&&§vUXCHATMEXRECIP._ChatId§=§" & ItemId
                Case "MESSAGE"
                    Filter = "&&§vUXCHATMEXRECIP._MessageId§=§" & ItemId
                Case Else
                    Throw New Exception("Invalid mode: " & Mode)
            End Select

            ' Example: Mode "chat" and ItemId "15" give
            ' "&&§vUXCHATMEXRECIP._ChatId§=§15§&&§vUXCHATMEXRECIP._Recipient§=§", the SID, then
            ' "§&&§vUXCHATMEXRECIP._Read§=§0". Only the caller's unread recipient rows are
            ' selected, and the recipient field is compared with the SID itself.
            Filter &= "§&&§vUXCHATMEXRECIP._Recipient§=§" & UserSID & "§&&§vUXCHATMEXRECIP._Read§=§0"

            ' Only the row key column is requested, since it is all the update loop needs.
            dt = wcfUtility.GetDatiByFields(UserSID, "UXCHATMEXRECIP", New List(Of String) From {"vUXCHATMEXRECIP.CRM_CHIAVETAB"}, Filter, 0, 0, "", False, "", False, True)


            Dim recordToUpdate As New List(Of String())

            ' The one change, _Read set to "1", is built once and reused for every row.
            recordToUpdate.Add({"vUXCHATMEXRECIP._Read", "1"})

            ' Each recipient row is saved on its own; when no row matches, nothing is written and
            ' the answer is still "OK".
            For Each r In dt.Rows
                wsSchede.saveDataField("UXCHATMEXRECIP", "UXCHATMEXRECIPMOD", CStr(r("vUXCHATMEXRECIP.CRM_CHIAVETAB")), recordToUpdate.ToArray, UserSID, "", True)
            Next
            Return "OK"
        Catch ex As Exception
            Return "ERR:" & ex.Message
        End Try
    End Function

    Private Function IsEmail(email As String) As Boolean
        ' A Static local in an instance method lives per WcfUXManager instance, so the Regex is
        ' built once per instance, not once per call.
        Static r As New System.Text.RegularExpressions.Regex("^[_a-z0-9-]+(\.[a-z0-9-]+)*@[a-z0-9-]+(\.[a-z0-9-]+)*(\.[a-z]{2,4})$")
        If (String.IsNullOrEmpty(email)) Then Return False
        Return r.IsMatch(email.ToLower().Trim())
    End Function

    Public Class DrakeChat
        Public Property Id As String
        Public Property Title As String
        Public Property Owner As String
        Public Property CreationDate As String
        Public Property LastUpdate As String

        ''' <summary>
        ''' The constructor replaces Members; Messages starts empty and gets one entry per matching
        ''' message, in the order of the messages table.
        ''' </summary>
        Public Property Members As New List(Of String)
        Public Property Messages As New List(Of DrakeChatMessage)

        ''' <summary>
        ''' One chat of GetChats: row is a UXCHAT row, messages the UXCHATMESSAGES rows and recipients
        ''' the UXCHATMEXRECIP rows of all the listed chats; this chat takes the messages whose _ChatId
        ''' is its key and, for each message, the recipients whose _MessageId is the message's key.
        ''' _ChatMembers holds the members separated by ";".
        ''' </summary>
        Public Sub New(row As DataRow, messages As DataTable, recipients As DataTable)
            Id = Convert.ToString(row("CRM_CHIAVETAB"))
            Title = Convert.ToString(row("vCMS_UXCHAT._Title"))
            Owner = Convert.ToString(row("vCMS_UXCHAT._Owner"))
            CreationDate = Convert.ToString(row("vCMS_UXCHAT._CreationDate"))
            LastUpdate = Convert.ToString(row("vCMS_UXCHAT._LastUpdate"))
            ' Example: "a;b;;c" gives three members, because the empty entry is dropped.
            Members = Convert.ToString(row("vCMS_UXCHAT._ChatMembers")).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            For Each m As DataRow In messages.Rows
                ' Convert.ToString turns DBNull into "", so a message with no chat id compares as
                ' "".
                If Convert.ToString(m("vUXCHATMESSAGES._ChatId")) <> Id Then Continue For
                Dim message As New DrakeChatMessage With {
                    .Id = Convert.ToString(m("vUXCHATMESSAGES.CRM_CHIAVETAB")),
                    .Sender = Convert.ToString(m("vUXCHATMESSAGES._Sender")),
                    .SenderName = Convert.ToString(m("vUXCHATMESSAGES._SenderName")),
                    .MessageContent = Convert.ToString(m("vUXCHATMESSAGES._MessageContent")),
                    .SendDate = Convert.ToString(m("vUXCHATMESSAGES._SendDate")),
                    .AttachmentAmbito = Convert.ToString(m("vUXCHATMESSAGES._AttachmentAmbito")),
                    .AttachmentId = Convert.ToString(m("vUXCHATMESSAGES._AttachmentId")),
                    .FileId = Convert.ToString(m("vUXCHATMESSAGES._FileId")),
                    .FileName = Convert.ToString(m("vUXCHATMESSAGES._FileName"))}
                ' Each message scans every recipient row, so the work grows as messages times
                ' recipients across all the listed chats.
                For Each r As DataRow In recipients.Rows
                    If Convert.ToString(r("vUXCHATMEXRECIP._MessageId")) <> message.Id Then Continue For
                    Dim read As String = Convert.ToString(r("vUXCHATMEXRECIP._Read"))
                    ' _Read counts as read when it is "1" or "True" in any letter case; "0", "" or
                    ' DBNull give False.
                    message.Recipients.Add(New DrakeChatMessageRecipient With {
                        .Id = Convert.ToString(r("vUXCHATMEXRECIP.CRM_CHIAVETAB")),
                        .Recipient = Convert.ToString(r("vUXCHATMEXRECIP._Recipient")),
                        .Read = read = "1" OrElse String.Equals(read, "True", StringComparison.OrdinalIgnoreCase),
                        .ReadDate = Convert.ToString(r("vUXCHATMEXRECIP._ReadDate"))})
                Next
                Me.Messages.Add(message)
            Next
        End Sub
    End Class

    Public Class DrakeChatMessage
        Public Property Id As String
        Public Property Sender As String
        Public Property SenderName As String
        Public Property MessageContent As String
        Public Property SendDate As String
        Public Property AttachmentAmbito As String
        Public Property AttachmentId As String
        Public Property FileId As String
        Public Property FileName As String
        ''' <summary>
        ''' Created empty so the chat constructor can Add to it directly.
        ''' </summary>
        Public Property Recipients As New List(Of DrakeChatMessageRecipient)

    End Class

    Public Class DrakeChatMessageRecipient
        Public Property Id As String
        Public Property Recipient As String
        Public Property Read As Boolean
        Public Property ReadDate As String
    End Class

    ''' <summary>
    ''' Pairs a record's data, keyed by field name, with a list of rule results.
    ''' </summary>
    Private Class DuplicateDetectionResult
        Public Property DataObject As Dictionary(Of String, Object)
        Public Property Results As List(Of DuplicateDetectionRuleResult)
    End Class
    ''' <summary>
    ''' One rule's outcome: its name, a Decimal percentage, a description, the main id, and the
    ''' other record ids, each held as a DuplicateId.
    ''' </summary>
    Private Class DuplicateDetectionRuleResult
        Public Property RuleName As String
        Public Property Percentage As Decimal
        Public Property Description As String
        Public Property MainId As DuplicateId
        Public Property RecordIds As List(Of DuplicateId)
    End Class

    Private Class DuplicateId
        Public Property Key As String
        Public Property Operation As String
    End Class

    Private Class DrakeFormatoVisua
        Public Property Valore As String
        Public Property Testo As String
        Public Property IdVisua As String
        Public Property Ordine As String
    End Class
    Private Class DrakeTipoVisua
        Public Property Codice As String
        Public Property Descrizione As String
        Public Property Selezionabile As String
        Public Property Speciale As String
        Public Property CastAs As String
        ' Set from TBDOMANDAOWNER (IDWORK, DESCOW, TABELLAOW, CHIAVEOW) by GetTipoVisualizzazioni.
        Public Property IDWork As String
        Public Property DescWork As String
        Public Property TabellaOggetto As String
        Public Property ChiaveOggetto As String
    End Class
    Private Class DrakeOwner
        Public Property valore As String
        Public Property testo As String
        Public Property ordine As String
    End Class

    Partial Private Class DrakeGrid
        ''' <summary>
        ''' Every grid setting is held as a string, sizes and counts included.
        ''' </summary>
        Public Property id As String
        Public Property cod As String
        Public Property menugriglia As String
        Public Property tplscheda As String
        Public Property sqlgriglia As String
        Public Property sqltpl As String
        Public Property testogriglia As String
        Public Property altezza As String
        Public Property larghezza As String
        Public Property numrecord As String
        Public Property paginatura As String
        Public Property raggruppamento As String
        Public Property colchiave As String
        Public Property colrequired As String
        Public Property NomePdf As String
        Public Property tipoconn As String
        Public Property tipoDb As String
        Public Property strconn As String
    End Class

End Class
