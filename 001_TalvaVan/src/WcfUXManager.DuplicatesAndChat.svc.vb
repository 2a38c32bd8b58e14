Imports System.ServiceModel.Web
Imports Newtonsoft.Json

Partial Public Class WcfUXManager
    Implements IWcfUXManager

#Region "Duplicated Management"
    ''' <summary>
    ''' Checks each object against existing records of Ambito, using the duplicate rules set up for
    ''' that Ambito. It returns JSON with one result per rule for each object. With the Wrapped body
    ''' style, each parameter arrives as a named member of the JSON request body.
    ''' </summary>
    <WebInvoke(Method:="POST",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="/DuplicateDetection",
     BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function DuplicateDetection(UserSID As String, Ambito As String, DataToCheck As String, Filter As String) As String Implements IWcfUXManager.DuplicateDetection
        ' An unknown SID ends the call with Nothing before any data is read.
        Dim utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If utente Is Nothing Then
            Return Nothing
        End If

        ' A null DataToCheck becomes "" before deserializing. Json.NET yields Nothing for empty
        ' input, and the empty-list check below replaces that with the existing records.
        Dim ListToCheck As List(Of Dictionary(Of String, Object)) = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(If(DataToCheck, ""))

        ' Ambito sits between doubled quotes inside the filter text, so each quote in it is
        ' written four times: for Ambito O'X the filter ends in _Ambito = ''O''''X''. Each rule's
        ' CODICE is what field and condition rows refer to through _IdRule.
        Dim RegolePerAmbito As Data.DataTable = wcfUtil.GetDatiByFields(UserSID, "UXDUPLICATERULES", New List(Of String) From {"vCMS_UXDUPLICATERULES.CODICE", "vCMS_UXDUPLICATERULES._Name"}, String.Concat(" AND vCMS_UXDUPLICATERULES._Ambito = ''", Replace(Ambito, "'", "''''"), "''"), 0, 0, "", False, "", False, True)
        ' Key field rows of the rules. Each row names one field, and any ";" suffix is cut off
        ' when it is read.
        Dim RegoleCampi As Data.DataTable = wcfUtil.GetDatiByFields(UserSID, "UXDUPLICATERULESFIELDS", New List(Of String) From {"vCMS_UXDUPLICATERULESFIELDS.CODICE", "vCMS_UXDUPLICATERULESFIELDS._IdRule", "vCMS_UXDUPLICATERULESFIELDS._Field"}, String.Concat(" AND vCMS_UXDUPLICATERULES._Ambito = ''", Replace(Ambito, "'", "''''"), "''"), 0, 0, "", False, "", False, True)
        Dim RegoleCondizioni As Data.DataTable = wcfUtil.GetDatiByFields(UserSID, "UXDUPLICATERULESCONDS", New List(Of String) From {"vCMS_UXDUPLICATERULESCONDS.CODICE", "vCMS_UXDUPLICATERULESCONDS._IdRule", "vCMS_UXDUPLICATERULESCONDS._Field", "vCMS_UXDUPLICATERULESCONDS._Operator", "vCMS_UXDUPLICATERULESCONDS._Value"}, String.Concat(" AND vCMS_UXDUPLICATERULES._Ambito = ''", Replace(Ambito, "'", "''''"), "''"), 0, 0, "", False, "", False, True)

        ' The Ambito's attributes give the column list. Square brackets are stripped from each
        ' fieldName, so [Name] is requested as Name.
        Dim DTCampiPerAmbito As Data.DataTable = wsAttributi.getAttributiByAmbito(Ambito, "1,4", False)
        Dim Campi As List(Of String) = DTCampiPerAmbito.AsEnumerable().Select(Function(f) f("fieldName").ToString.Replace("[", "").Replace("]", "")).ToList()
        ' DTDataToCheck holds the existing records, narrowed by the caller's Filter, that every
        ' object is compared against.
        Dim DTDataToCheck As Data.DataTable = wcfUtil.GetDatiByFields(UserSID, Ambito, Campi, Filter, 0, 0, "", False, "", False, True)

        ' With no objects given, the existing records are checked against each other. The
        ' self-match is excluded later by CRM_CHIAVETAB.
        If ListToCheck Is Nothing OrElse ListToCheck.Count = 0 Then
            ListToCheck = wcfUtil.ConvertDataTableToHashTable(DTDataToCheck, False).Select(Function(d) d.Cast(Of DictionaryEntry).ToDictionary(Function(kvp) kvp.Key.ToString(), Function(kvp) kvp.Value)).ToList()
        End If
        Dim Results As New List(Of DuplicateDetectionResult)
        Dim index As Integer = 0

        ' Pairs of keys already reported. The list is shared across all objects and rules, so a
        ' pair is reported only once.
        Dim DuplicateResults As List(Of List(Of String)) = New List(Of List(Of String))
        For Each DoCheck In ListToCheck
            index += 1
            ' DataObject is the same dictionary as DoCheck, so a key written here is also seen by
            ' the candidate filter that excludes the object itself.
            Dim DuplRes As New DuplicateDetectionResult With {.DataObject = DoCheck, .Results = New List(Of DuplicateDetectionRuleResult)}
            ' An object with no key gets IMPORT# and its 1-based position, so the third object
            ' becomes IMPORT#3.
            If Not DuplRes.DataObject.ContainsKey("CRM_CHIAVETAB") OrElse String.IsNullOrEmpty(DuplRes.DataObject("CRM_CHIAVETAB")) Then
                DuplRes.DataObject("CRM_CHIAVETAB") = "IMPORT#" + index.ToString
            End If
            ' Each rule adds exactly one entry to DuplRes.Results, whichever branch runs. The
            ' MainId step at the end of this loop depends on that.
            For Each RegolaAmbito In RegolePerAmbito.Rows
                Dim CondFieldsFound As Boolean = True
                Dim CondOK As Boolean = True
                ' A rule's conditions are ANDed, and a rule with no conditions keeps CondOK True.
                ' Field and operator names are cut at the first ";", so "Amount;x" reads Amount.
                For Each RegolaCondizione In RegoleCondizioni.AsEnumerable.Where(Function(r) r("vCMS_UXDUPLICATERULESCONDS._IdRule").ToString = RegolaAmbito("vCMS_UXDUPLICATERULES.CODICE").ToString)
                    ' A condition field missing from the object fails the rule and stops checking
                    ' its other conditions.
                    If DoCheck.ContainsKey(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Field").ToString.Split(";")(0)) Then
                        Dim ThisCondOk As Boolean = True
                        ' = and != compare text. The other four convert both sides with CDec, so a
                        ' value CDec cannot convert raises an exception that ends the whole call.
                        ' An operator not listed leaves ThisCondOk True.
                        Select Case RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Operator").ToString.Split(";")(0)
                            Case "="
                                ThisCondOk = DoCheck(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Field").ToString.Split(";")(0)).ToString = RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Value").ToString
                            Case "!="
                                ThisCondOk = DoCheck(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Field").ToString.Split(";")(0)).ToString <> RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Value").ToString
                            Case ">="
                                ThisCondOk = CDec(DoCheck(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Field").ToString.Split(";")(0))) >= CDec(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Value"))
                            Case "<="
                                ThisCondOk = CDec(DoCheck(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Field").ToString.Split(";")(0))) <= CDec(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Value"))
                            Case ">"
                                ThisCondOk = CDec(DoCheck(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Field").ToString.Split(";")(0))) > CDec(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Value"))
                            Case "<"
                                ThisCondOk = CDec(DoCheck(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Field").ToString.Split(";")(0))) < CDec(RegolaCondizione("vCMS_UXDUPLICATERULESCONDS._Value"))

                        End Select
                        CondOK = CondOK And ThisCondOk
                    Else
                        CondOK = False
                        CondFieldsFound = False
                        Exit For
                    End If
                Next
                If CondOK Then
                    Dim RegolaCampiKey As EnumerableRowCollection(Of DataRow) = RegoleCampi.AsEnumerable.Where(Function(r) r("vCMS_UXDUPLICATERULESFIELDS._IdRule").ToString = RegolaAmbito("vCMS_UXDUPLICATERULES.CODICE").ToString)
                    Dim FieldsFound As Integer = 0

                    Dim ExistingData As IEnumerable(Of DataRow) = DTDataToCheck.AsEnumerable
                    ' Candidates exclude the record that has the object's own key, so a record is
                    ' never reported as its own duplicate.
                    Dim ExistingDataMatching As IEnumerable(Of DataRow) = ExistingData.Where(Function(e) e("CRM_CHIAVETAB").ToString <> DoCheck("CRM_CHIAVETAB").ToString)

                    Dim FieldMatch As Boolean = True
                    ' Each key field narrows the candidates further. The Where chain is lazy and
                    ' is evaluated again on each Count.
                    For Each campoKey In RegolaCampiKey
                        Dim FieldName As String = campoKey("vCMS_UXDUPLICATERULESFIELDS._Field").ToString.Split(";")(0)
                        ' A missing, Nothing or blank key value (whitespace counts as blank)
                        ' records a 0% result and skips the duplicate search for this rule.
                        If Not DoCheck.ContainsKey(FieldName) OrElse DoCheck(FieldName) Is Nothing OrElse String.IsNullOrEmpty(DoCheck(FieldName).ToString.ToUpper.Trim) Then
                            Dim RuleRes As New DuplicateDetectionRuleResult
                            RuleRes.Percentage = 0
                            RuleRes.RuleName = RegolaAmbito("vCMS_UXDUPLICATERULES._Name")
                            RuleRes.Description = "Rule key field is empty"
                            DuplRes.Results.Add(RuleRes)
                            FieldMatch = False
                            Exit For
                        Else
                            ' The comparison is exact text, case-sensitive and untrimmed. If no
                            ' candidate survives, the loop stops with FieldMatch still True, so
                            ' the rule reports no ids.
                            ExistingDataMatching = ExistingDataMatching.Where(Function(f) f(FieldName).ToString = DoCheck(FieldName).ToString)
                            If ExistingDataMatching.Count > 0 Then
                                FieldsFound += 1
                            Else
                                Exit For
                            End If
                        End If
                    Next

                    If FieldMatch Then
                        Dim Ids As List(Of DuplicateId) = ExistingDataMatching.Select(Function(r) New DuplicateId With {.Key = r("CRM_CHIAVETAB").ToString}).ToList
                        ' A pair already found in either order is dropped. If K1 matched K2
                        ' earlier, K2 matching K1 later adds nothing.
                        Ids = Ids.Where(Function(x) Not DuplicateResults.Any(Function(d) d.Contains(x.Key) AndAlso d.Contains(DuplRes.DataObject("CRM_CHIAVETAB").ToString))).ToList
                        DuplicateResults.AddRange(Ids.Select(Function(x) New List(Of String) From {DuplRes.DataObject("CRM_CHIAVETAB").ToString, x.Key}))
                        If Ids.Count > 0 Then
                            ' Ids can be non-empty only when every key field kept some candidates.
                            ' FieldsFound then equals the key count, so the value is 100: 3 of 3
                            ' fields gives 3/3*100.
                            DuplRes.Results.Add(New DuplicateDetectionRuleResult With {.Percentage = (FieldsFound / RegolaCampiKey.Count) * 100, .RuleName = RegolaAmbito("vCMS_UXDUPLICATERULES._Name"), .Description = "Rule applied correctly", .RecordIds = Ids})
                        Else
                            DuplRes.Results.Add(New DuplicateDetectionRuleResult With {.Percentage = 0, .RuleName = RegolaAmbito("vCMS_UXDUPLICATERULES._Name"), .Description = "Rule applied correctly", .RecordIds = Ids})
                        End If
                    End If

                Else
                    ' CondFieldsFound tells a failed comparison apart from a condition field
                    ' missing from the object.
                    DuplRes.Results.Add(New DuplicateDetectionRuleResult With {.Percentage = 0, .RuleName = RegolaAmbito("vCMS_UXDUPLICATERULES._Name"), .Description = "Rule conditions not matched: " & IIf(CondFieldsFound, "incompatible data", "some condition fields where not found in object to check")})
                End If
                ' Stamps the object's key as MainId on the result just added for this rule.
                DuplRes.Results(DuplRes.Results.Count - 1).MainId = New DuplicateId With {.Key = DuplRes.DataObject("CRM_CHIAVETAB")}
            Next
            Results.Add(DuplRes)
        Next
        ' The output has one entry per input object, in input order.
        Return JsonConvert.SerializeObject(Results)
    End Function
#End Region
#Region "Chat"
    ''' <summary>
    ''' Returns as JSON the caller's chats changed in the last 30 days, each built together with the
    ''' message and recipient tables.
    ''' </summary>
    <WebInvoke(Method:="POST",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="/GetChats",
     BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function GetChats(UserSID As String) As String Implements IWcfUXManager.GetChats
        ' The Catch only rethrows, so any error reaches the caller just as it would with no Try.
        Try
            Dim utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
            If utente Is Nothing Then
                Return Nothing
            End If
            ' Rows are ordered by _LastUpdate, newest first, and that order carries into the JSON
            ' list. The 30-day window uses DATEADD and GETDATE, so it follows the database's
            ' clock.
            Dim ChatDT As Data.DataTable = wcfUtility.GetDatiByFields(UserSID, "UXCHAT", New List(Of String) From {"vCMS_UXCHAT._LastUpdate", "vCMS_UXCHAT._CreationDate", "vCMS_UXCHAT._Owner", "vCMS_UXCHAT._Title", "vCMS_UXCHAT._ChatMembers"}, " AND vmCMS_UXCHAT._Utente = ''" & UserSID & "'' AND vCMS_UXCHAT.DATAMODIFICA >= DATEADD(dd,-30,GETDATE()) ORDER BY vCMS_UXCHAT._LastUpdate DESC", 0, 0, "", False, "", False, True)
            ' The chat keys joined by ";" form the list that limits both messages and recipient
            ' rows to these chats by _ChatId.
            Dim IDs As String = String.Join(";", ChatDT.AsEnumerable.Select(Function(c) c.Item("CRM_CHIAVETAB").ToString))
            Dim DTMessages As Data.DataTable = wcfUtility.GetDatiByFields(UserSID, "UXCHATMESSAGES", New List(Of String) From {"vUXCHATMESSAGES.CRM_CHIAVETAB", "vUXCHATMESSAGES._Sender", "vUXCHATMESSAGES._SenderName", "vUXCHATMESSAGES._MessageContent", "vUXCHATMESSAGES._SendDate", "vUXCHATMESSAGES._FileId", "vUXCHATMESSAGES._FileName", "vUXCHATMESSAGES._AttachmentAmbito", "vUXCHATMESSAGES._AttachmentId", "vUXCHATMESSAGES._ChatId"}, "&&§vUXCHATMESSAGES._ChatId§()§" & IDs, 0, 0, "", False, "", False, True)
            Dim DTMessRecip As Data.DataTable = wcfUtility.GetDatiByFields(UserSID, "UXCHATMEXRECIP", New List(Of String) From {"vUXCHATMEXRECIP.CRM_CHIAVETAB", "vUXCHATMEXRECIP._MessageId", "vUXCHATMEXRECIP._Recipient", "vUXCHATMEXRECIP._Read", "vUXCHATMEXRECIP._ReadDate", "vUXCHATMEXRECIP._ChatId"}, "&&§vUXCHATMEXRECIP._ChatId§()§" & IDs, 0, 0, "", False, "", False, True)

            ' Each chat row receives both whole tables, and which rows belong to which chat is
            ' left to the DrakeChat constructor.
            Dim ChatList As List(Of DrakeChat) = ChatDT.AsEnumerable().Select(Function(c) New DrakeChat(c, DTMessages, DTMessRecip)).ToList()

            Return JsonConvert.SerializeObject(ChatList)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a chat owned by the caller and adds each recipient as a member. It returns the new
    ''' chat's key, Nothing for an unknown SID, or "ERR:" and the message on failure.
    ''' </summary>
    <WebInvoke(Method:="POST",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="/CreateChat",
     BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function CreateChat(UserSID As String, Title As String, Recipients() As String) As String Implements IWcfUXManager.CreateChat
        Dim utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If utente Is Nothing Then
            Return Nothing
        End If
        Try
            ' Local time as text in yyyy-MM-dd HH:mm:ss form, used for both LastUpdate and
            ' CreationDate so the two match.
            Dim NowDate = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
            Dim Fields As New List(Of String())
            Fields.Add({"vCMS_UXCHAT._LastUpdate", NowDate})
            Fields.Add({"vCMS_UXCHAT._CreationDate", NowDate})
            Fields.Add({"vCMS_UXCHAT._Owner", UserSID})
            Fields.Add({"vCMS_UXCHAT._Title", Title})
            Fields.Add({"vCMS_UXCHAT.CRM_DOMINIO", utente.USER_DOMINIO.ToString})
            ' With an empty key, saveDataField creates the record. Its result is the key used for
            ' the member rows and returned to the caller.
            Dim KeyTab = wsSchede.saveDataField("UXCHAT", "UXCHATMOD", "", Fields.ToArray(), UserSID, "", True)
            ' The owner becomes a member only if listed in Recipients. A Nothing Recipients throws
            ' here after the chat is already saved, and the caller gets "ERR:".
            For Each Rec In Recipients
                wsSchede.saveDataMatr(UserSID, "Membri_1566", KeyTab & "|0", "vmCMS_UXCHAT._Utente|" & Rec)
            Next
            Return KeyTab
        Catch ex As Exception
            ' Errors come back as text rather than as a fault, so callers must test for the "ERR:"
            ' prefix.
            Return "ERR:" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Saves one message and one recipient row per recipient, creating the chat first when IsNew.
    ''' It returns "OK", Nothing for an unknown SID, or "ERR:" text.
    ''' </summary>
    <WebInvoke(Method:="POST",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="/SendChatMessage",
     BodyStyle:=WebMessageBodyStyle.Wrapped)>
    Public Function SendChatMessage(UserSID As String, ChatId As String, MessageId As String, Title As String, MessageContent As String, SendDate As String, FileId As String, FileName As String, AttachmentAmbito As String, AttachmentId As String, Recipients() As String, IsNew As Boolean) As String Implements IWcfUXManager.SendChatMessage
        Dim utente As Wcf_WsClasses.Utente = WcfLogin.getDatiUtenteBySID(UserSID)
        If utente Is Nothing Then
            Return Nothing
        End If
        Try
            Dim Fields As New List(Of String())
            ' LastUpdate always takes SendDate as sent by the caller, so the newest-first chat
            ' list follows the client's dates.
            Fields.Add({"vCMS_UXCHAT._LastUpdate", SendDate})
            ' A new chat is saved under the ChatId passed in. The key that saveDataField returns
            ' then replaces it for the message and recipient rows.
            If IsNew Then
                Fields.Add({"vCMS_UXCHAT._CreationDate", SendDate})
                Fields.Add({"vCMS_UXCHAT._Owner", UserSID})
                Fields.Add({"vCMS_UXCHAT._Title", Title})
                Fields.Add({"vCMS_UXCHAT.CRM_DOMINIO", utente.USER_DOMINIO.ToString})
                ChatId = wsSchede.saveDataField("UXCHAT", "UXCHATMOD", ChatId, Fields.ToArray(), UserSID, "", True)
                For Each Rec In Recipients
                    wsSchede.saveDataMatr(UserSID, "Membri_1566", ChatId & "|0", "vmCMS_UXCHAT._Utente|" & Rec)
                Next
            Else
                ' An existing chat only has its LastUpdate moved; its title and members stay as
                ' they are.
                wsSchede.saveDataField("UXCHAT", "UXCHATMOD", ChatId, Fields.ToArray(), UserSID, "", True)
            End If

            Dim CMFields As New List(Of String())
            CMFields.Add({"vUXCHATMESSAGES._ChatId", ChatId})
            ' The caller supplies MessageId as the message key, and the recipient rows point to
            ' the message through this same value.
            CMFields.Add({"vUXCHATMESSAGES.CRM_CHIAVETAB", MessageId})
            CMFields.Add({"vUXCHATMESSAGES.CRM_DOMINIO", utente.USER_DOMINIO.ToString})
            CMFields.Add({"vUXCHATMESSAGES._Sender", UserSID})
            CMFields.Add({"vUXCHATMESSAGES._SenderName", utente.USER_NOME & " " & utente.USER_COGNOME})
            CMFields.Add({"vUXCHATMESSAGES._SendDate", SendDate})
            CMFields.Add({"vUXCHATMESSAGES._MessageContent", MessageContent})
            CMFields.Add({"vUXCHATMESSAGES._FileId", FileId})
            CMFields.Add({"vUXCHATMESSAGES._FileName", FileName})

            CMFields.Add({"vUXCHATMESSAGES._AttachmentAmbito", AttachmentAmbito})
            CMFields.Add({"vUXCHATMESSAGES._AttachmentId", AttachmentId})
            wsSchede.saveDataField("UXCHATMESSAGES", "UXCHATMESSAGESMOD", "", CMFields.ToArray(), UserSID, "", True)
            For Each Rec In Recipients
                Dim RFields As New List(Of String())
                RFields.Add({"vUXCHATMEXRECIP._ChatId", ChatId})
                RFields.Add({"vUXCHATMEXRECIP._MessageId", MessageId})
                RFields.Add({"vUXCHATMEXRECIP.CRM_DOMINIO", utente.USER_DOMINIO.ToString})
                RFields.Add({"vUXCHATMEXRECIP._Recipient", Rec})
                ' The sender's own row, if the sender is listed, is saved as read at SendDate.
                ' Every other recipient starts unread with an empty ReadDate.
                RFields.Add({"vUXCHATMEXRECIP._Read", If(Rec = UserSID, "1", "0")})
                RFields.Add({"vUXCHATMEXRECIP._ReadDate", If(Rec = UserSID, SendDate, "")})
                wsSchede.saveDataField("UXCHATMEXRECIP", "UXCHATMEXRECIPMOD", "", RFields.ToArray(), UserSID, "", True)
            Next
            Return "OK"
        Catch ex As Exception
            ' Each save is a separate call, so rows saved before an exception stay in place while
            ' the caller gets "ERR:".
            Return "ERR:" & ex.Message
        End Try
    End Function

#End Region
End Class
