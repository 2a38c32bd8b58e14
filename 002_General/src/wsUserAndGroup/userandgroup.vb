Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsUserAndGroup
    
    ''' <summary>
    ''' SOAP client for the userandgroup service. Every operation has a blocking method built on
    ''' Invoke, and a pair of Async methods built on InvokeAsync that report through a Completed
    ''' event. The binding name and namespace here, and the action and namespaces on each method,
    ''' must match what the service publishes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="userandgroupSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class userandgroup
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one callback field per operation. Each is created on the first asynchronous
        ''' call of that operation and reused for every later call on this instance.
        ''' </summary>
        Private VersionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is assigned only inside the userState overload of addNewGroupAsync. It stays
        ''' Nothing on an instance that only ever calls the blocking addNewGroup.
        ''' </summary>
        Private addNewGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This holds a delegate bound to OneditGroupOperationCompleted on this same instance. That
        ''' binding is why a completion raises editGroupCompleted on the proxy that started the
        ''' call.
        ''' </summary>
        Private editGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' A single delegate serves every pending getGroupByDomain call on this instance.
        ''' InvokeAsync keeps those calls apart by their userState, not by separate callbacks.
        ''' </summary>
        Private getGroupByDomainOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Neither CancelAsync nor a failed call clears this field. Once getGroupsAsync has built
        ''' the delegate, it stays for the life of the proxy.
        ''' </summary>
        Private getGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Only getGroupByIDAsync reads or writes this field. The blocking getGroupByID and the
        ''' completion handler never touch it.
        ''' </summary>
        Private getGroupByIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Each proxy has its own copy of this private field, so two proxies never share a
        ''' getUserByDomain completion path.
        ''' </summary>
        Private getUserByDomainOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The target named here wraps results in getActiveUsersForCalendarCompletedEventArgs.
        ''' Pointing it at another handler would send these results to a different event.
        ''' </summary>
        Private getActiveUsersForCalendarOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is built on the first asynchronous getUsersForCalendar call, whichever overload is
        ''' used, because the shorter overload forwards to the one that creates it.
        ''' </summary>
        Private getUsersForCalendarOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' One delegate is shared by all getUsersOdlForCalendarAsync calls, whatever UserID and
        ''' CodOdl values they send.
        ''' </summary>
        Private getUsersOdlForCalendarOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Once set to OngetUsersForODLOperationCompleted it is never reassigned, because the Is
        ''' Nothing test in getUsersForODLAsync skips creation from then on.
        ''' </summary>
        Private getUsersForODLOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This stays Nothing until getUsersAsync runs. The blocking getUsers path never depends on
        ''' it.
        ''' </summary>
        Private getUsersOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getActiveUsersAsync hands this delegate to InvokeAsync on every call. The handler it
        ''' names decides whether getActiveUsersCompleted is raised.
        ''' </summary>
        Private getActiveUsersOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This serves getUserByID only. Because each operation has its own field, a response can
        ''' never be reported through another operation's event.
        ''' </summary>
        Private getUserByIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' getUserByGroupAsync binds this once per instance. Later calls reuse it, each with its
        ''' own userState.
        ''' </summary>
        Private getUserByGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is kept apart from the getUsersOdlForCalendar callback even though both operations
        ''' send the same two Integers, so that each raises its own event.
        ''' </summary>
        Private getUserOdlByGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' If this is Nothing when getActiveUserByGroupAsync runs, the method creates it first.
        ''' InvokeAsync therefore never receives a Nothing callback from this class.
        ''' </summary>
        Private getActiveUserByGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Its handler is the path by which the Boolean result of DeleteGruppi reaches
        ''' DeleteGruppiCompleted subscribers.
        ''' </summary>
        Private DeleteGruppiOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is private to the instance and created on demand by getUserByDomainForLinkedAsync.
        ''' </summary>
        Private getUserByDomainForLinkedOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This points at OnValidateLoginOperationCompleted. Concurrent ValidateLoginAsync calls
        ''' with distinct userState values all complete through it.
        ''' </summary>
        Private ValidateLoginOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' No argument values pass through this delegate for the thirty-parameter AddNewUser
        ''' operation. Only the finished results do.
        ''' </summary>
        Private AddNewUserOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' UpdateFlagEliminatoAsync creates this. The completion it receives carries the
        ''' operation's String result inside InvokeCompletedEventArgs.
        ''' </summary>
        Private UpdateFlagEliminatoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The callback for UpdateUserProfile is reused across calls that carry different profile
        ''' values.
        ''' </summary>
        Private UpdateUserProfileOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Keeping this separate from the ResetUserPassword callback lets the two password
        ''' operations, which have the same shape, report to distinct events.
        ''' </summary>
        Private UpdateUserPasswordOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the counterpart of the field above, for ResetUserPassword.
        ''' </summary>
        Private ResetUserPasswordOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' UpdateUserGoogleData and GetUserGoogleData take identical arguments. This field and the
        ''' next, with their handlers, route each response to its own event.
        ''' </summary>
        Private UpdateUserGoogleDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetUserGoogleDataAsync creates this callback and keeps it for later calls.
        ''' </summary>
        Private GetUserGoogleDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Only UpdateUserGroupPolicyAsync uses this field.
        ''' </summary>
        Private UpdateUserGroupPolicyOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This stays Nothing until UpdateUserOptionsAsync is first called.
        ''' </summary>
        Private UpdateUserOptionsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The image bytes travel in the request array, not in this delegate. Caching it therefore
        ''' keeps no image data between calls.
        ''' </summary>
        Private UpdateUserImageOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The decoded GetUserImage bytes reach the handler through the Results array of the
        ''' completion arguments that this delegate receives.
        ''' </summary>
        Private GetUserImageOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetUserFirmaAsync creates this on its first use.
        ''' </summary>
        Private GetUserFirmaOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the callback for GetFirmaOption. Its handler forwards a DataTable result.
        ''' </summary>
        Private GetFirmaOptionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' UpdateUserFirma and InsertUserFirma share a parameter list. This field and the next keep
        ''' their completions apart.
        ''' </summary>
        Private UpdateUserFirmaOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the callback for InsertUserFirma, created by InsertUserFirmaAsync.
        ''' </summary>
        Private InsertUserFirmaOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the callback for getUserByDomainXML. Its results hold bytes rather than a
        ''' DataTable.
        ''' </summary>
        Private getUserByDomainXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetDomains sends no arguments, so only userState tells concurrent GetDomainsAsync
        ''' requests apart when they complete through this delegate.
        ''' </summary>
        Private GetDomainsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the callback for GetActiveUserByDomain, created by GetActiveUserByDomainAsync.
        ''' </summary>
        Private GetActiveUserByDomainOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the callback for GetUsersByGroupId, created by GetUsersByGroupIdAsync.
        ''' </summary>
        Private GetUsersByGroupIdOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the callback for GetUserByLoginAndEmail, built on the first
        ''' GetUserByLoginAndEmailAsync call.
        ''' </summary>
        Private GetUserByLoginAndEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is False only while default credentials were chosen automatically by the
        ''' constructor for a local address. Any assignment through UseDefaultCredentials, or a
        ''' non-local address at construction, sets it to True, and from then on Url changes never
        ''' alter credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The endpoint comes from application settings. A non-empty setting that is not an
        ''' absolute URI makes the local check below throw, so the proxy cannot be constructed with
        ''' such a value.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, so useDefaultCredentialsSetExplicitly still holds
            ' its Boolean default of False when the address is assigned on the next line.
            MyBase.New
            ' This assignment goes through this class's Url setter rather than straight to the
            ' base property, so the setter's credential test runs here too. The value from the
            ' settings ends up in the base Url either way.
            Me.Url = Global.General.My.MySettings.Default.General_wsUserAndGroup_userandgroup
            ' A local address means host localhost on port 1024 or above. For such an address the
            ' current Windows user's credentials are sent by default.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Example: a setting that points at localhost on port 8080 takes this branch. The
                ' proxy then sends the current Windows credentials until a caller assigns
                ' UseDefaultCredentials or moves Url to an address that is not local.
                Me.UseDefaultCredentials = true
                ' This must come after the line above, because that assignment goes through this
                ' class's UseDefaultCredentials setter, which sets the flag to True. Resetting it
                ' marks the choice as automatic, so a later move to a non-local Url can undo it.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other address, including a missing setting, counts as an explicit choice.
                ' Credentials stay at the base class default, and later Url changes never alter
                ' them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This property uses Shadows, not Overrides. The credential switch in the setter runs only
        ''' when Url is set through a reference typed as userandgroup. Setting it through a
        ''' SoapHttpClientProtocol or WebClientProtocol reference bypasses the switch.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Only the setter differs from the base property. A read through this property and
                ' a read through a base-typed reference return the same string.
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are switched off only when all three conditions hold: the
                ' current address is local, the constructor rather than a caller turned them on,
                ' and the new address is not local. Moving from localhost on port 8080 to a remote
                ' host drops them. Moving from localhost port 8080 to localhost port 9090 keeps
                ' them. Once a caller has assigned UseDefaultCredentials, address changes never
                ' touch it.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property rather than this class's UseDefaultCredentials
                    ' so the flag stays False. Nothing in this setter turns credentials back on,
                    ' so pointing the address at localhost again later leaves them off.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The check above must run before this assignment because it reads the old address
                ' from MyBase.Url. Assigning first would compare the new address with itself, and
                ' the switch would never fire.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' The same Shadows rule as Url applies: only assignments made through this type set the
        ''' explicit flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' The getter adds nothing to the base property. Only assignments made through this
                ' type behave differently.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Whatever value is written, the Url setter's three-part test can no longer pass
                ' after this runs, because its second condition needs the flag to be False.
                MyBase.UseDefaultCredentials = value
                ' Any assignment counts as explicit, even one that repeats the value already in
                ' place. It stops later Url changes from altering credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' These events fire only for calls started with the matching Async method; blocking calls
        ''' never raise them. In a Windows Forms or WPF application, handlers run on the thread that
        ''' started the call.
        ''' </summary>
        Public Event VersionCompleted As VersionCompletedEventHandler
        
        ''' <summary>
        ''' This is raised only from OnaddNewGroupOperationCompleted. A handler attached after that
        ''' method has checked the backing field misses that completion.
        ''' </summary>
        Public Event addNewGroupCompleted As addNewGroupCompletedEventHandler
        
        ''' <summary>
        ''' This fires once for each editGroupAsync call that reaches its completion, including
        ''' calls that arrive with Error or Cancelled set.
        ''' </summary>
        Public Event editGroupCompleted As editGroupCompletedEventHandler
        
        ''' <summary>
        ''' Subscribers receive getGroupByDomainCompletedEventArgs built straight from the
        ''' InvokeCompletedEventArgs of the finished call.
        ''' </summary>
        Public Event getGroupByDomainCompleted As getGroupByDomainCompletedEventHandler
        
        ''' <summary>
        ''' Handlers receive the proxy itself as sender, so one handler can serve several proxies
        ''' and still tell them apart.
        ''' </summary>
        Public Event getGroupsCompleted As getGroupsCompletedEventHandler
        
        ''' <summary>
        ''' This fires for getGroupByIDAsync calls only. The table from a blocking getGroupByID call
        ''' is returned directly and never passes through here.
        ''' </summary>
        Public Event getGroupByIDCompleted As getGroupByIDCompletedEventHandler
        
        ''' <summary>
        ''' OngetUserByDomainOperationCompleted tests this event's backing field before building
        ''' anything. With no subscribers, no event arguments object is created.
        ''' </summary>
        Public Event getUserByDomainCompleted As getUserByDomainCompletedEventHandler
        
        ''' <summary>
        ''' The UserID that was sent is not part of the event arguments. Callers who need it at
        ''' completion can pass it as userState.
        ''' </summary>
        Public Event getActiveUsersForCalendarCompleted As getActiveUsersForCalendarCompletedEventHandler
        
        ''' <summary>
        ''' This reports getUsersForCalendarAsync results. The sender is the proxy, and the request
        ''' values come back only if they were placed in userState.
        ''' </summary>
        Public Event getUsersForCalendarCompleted As getUsersForCalendarCompletedEventHandler
        
        ''' <summary>
        ''' Neither UserID nor CodOdl comes back here. Concurrent calls for different CodOdl values
        ''' need distinct userState values to be matched to their results.
        ''' </summary>
        Public Event getUsersOdlForCalendarCompleted As getUsersOdlForCalendarCompletedEventHandler
        
        ''' <summary>
        ''' This is raised with getUsersForODLCompletedEventArgs on the synchronization context
        ''' captured when getUsersForODLAsync was called.
        ''' </summary>
        Public Event getUsersForODLCompleted As getUsersForODLCompletedEventHandler
        
        ''' <summary>
        ''' getUsers has no arguments, so userState is the only per-call information a handler gets
        ''' back.
        ''' </summary>
        Public Event getUsersCompleted As getUsersCompletedEventHandler
        
        ''' <summary>
        ''' This is the counterpart of getUsersCompleted for calls started with getActiveUsersAsync.
        ''' </summary>
        Public Event getActiveUsersCompleted As getActiveUsersCompletedEventHandler
        
        ''' <summary>
        ''' This reports getUserByIDAsync completions. A blocking getUserByID call never raises it.
        ''' </summary>
        Public Event getUserByIDCompleted As getUserByIDCompletedEventHandler
        
        ''' <summary>
        ''' This fires for getUserByGroupAsync. Its arguments carry the table, any Error, the
        ''' Cancelled flag and the caller's userState.
        ''' </summary>
        Public Event getUserByGroupCompleted As getUserByGroupCompletedEventHandler
        
        ''' <summary>
        ''' This reports getUserOdlByGroupAsync completions, separately from
        ''' getUsersOdlForCalendarCompleted.
        ''' </summary>
        Public Event getUserOdlByGroupCompleted As getUserOdlByGroupCompletedEventHandler
        
        ''' <summary>
        ''' This is raised for getActiveUserByGroupAsync calls, once per completed, failed or
        ''' cancelled call.
        ''' </summary>
        Public Event getActiveUserByGroupCompleted As getActiveUserByGroupCompletedEventHandler
        
        ''' <summary>
        ''' The Boolean outcome of DeleteGruppiAsync reaches callers only through this event. A
        ''' handler should check Error first, because a fault leaves no usable result.
        ''' </summary>
        Public Event DeleteGruppiCompleted As DeleteGruppiCompletedEventHandler
        
        ''' <summary>
        ''' This reports getUserByDomainForLinkedAsync completions on the captured context.
        ''' </summary>
        Public Event getUserByDomainForLinkedCompleted As getUserByDomainForLinkedCompletedEventHandler
        
        ''' <summary>
        ''' This carries the ValidateLogin Boolean for asynchronous calls. The login that was tested
        ''' comes back only if it was passed as userState.
        ''' </summary>
        Public Event ValidateLoginCompleted As ValidateLoginCompletedEventHandler
        
        ''' <summary>
        ''' This is the only way an AddNewUserAsync caller learns the String the service returned.
        ''' </summary>
        Public Event AddNewUserCompleted As AddNewUserCompletedEventHandler
        
        ''' <summary>
        ''' This reports UpdateFlagEliminatoAsync completions.
        ''' </summary>
        Public Event UpdateFlagEliminatoCompleted As UpdateFlagEliminatoCompletedEventHandler
        
        ''' <summary>
        ''' This fires when an UpdateUserProfileAsync call finishes, whether it succeeded, faulted
        ''' or was cancelled.
        ''' </summary>
        Public Event UpdateUserProfileCompleted As UpdateUserProfileCompletedEventHandler
        
        ''' <summary>
        ''' This is separate from ResetUserPasswordCompleted, so a handler attached here never sees
        ''' reset results.
        ''' </summary>
        Public Event UpdateUserPasswordCompleted As UpdateUserPasswordCompletedEventHandler
        
        ''' <summary>
        ''' This reports ResetUserPasswordAsync completions only.
        ''' </summary>
        Public Event ResetUserPasswordCompleted As ResetUserPasswordCompletedEventHandler
        
        ''' <summary>
        ''' This fires for UpdateUserGoogleDataAsync. A GetUserGoogleDataAsync call with the same
        ''' arguments reports through the next event instead.
        ''' </summary>
        Public Event UpdateUserGoogleDataCompleted As UpdateUserGoogleDataCompletedEventHandler
        
        ''' <summary>
        ''' This reports GetUserGoogleDataAsync completions.
        ''' </summary>
        Public Event GetUserGoogleDataCompleted As GetUserGoogleDataCompletedEventHandler
        
        ''' <summary>
        ''' This is raised after an UpdateUserGroupPolicyAsync call completes.
        ''' </summary>
        Public Event UpdateUserGroupPolicyCompleted As UpdateUserGroupPolicyCompletedEventHandler
        
        ''' <summary>
        ''' This is raised after an UpdateUserOptionsAsync call completes.
        ''' </summary>
        Public Event UpdateUserOptionsCompleted As UpdateUserOptionsCompletedEventHandler
        
        ''' <summary>
        ''' This reports the String returned by UpdateUserImageAsync. The uploaded bytes are not
        ''' echoed back.
        ''' </summary>
        Public Event UpdateUserImageCompleted As UpdateUserImageCompletedEventHandler
        
        ''' <summary>
        ''' This carries the decoded image bytes for GetUserImageAsync calls, and they may be
        ''' Nothing.
        ''' </summary>
        Public Event GetUserImageCompleted As GetUserImageCompletedEventHandler
        
        ''' <summary>
        ''' This reports GetUserFirmaAsync completions.
        ''' </summary>
        Public Event GetUserFirmaCompleted As GetUserFirmaCompletedEventHandler
        
        ''' <summary>
        ''' This reports GetFirmaOptionAsync completions, whose result is a table.
        ''' </summary>
        Public Event GetFirmaOptionCompleted As GetFirmaOptionCompletedEventHandler
        
        ''' <summary>
        ''' This fires for UpdateUserFirmaAsync. InsertUserFirmaAsync reports separately, on the
        ''' next event.
        ''' </summary>
        Public Event UpdateUserFirmaCompleted As UpdateUserFirmaCompletedEventHandler
        
        ''' <summary>
        ''' This reports InsertUserFirmaAsync completions.
        ''' </summary>
        Public Event InsertUserFirmaCompleted As InsertUserFirmaCompletedEventHandler
        
        ''' <summary>
        ''' This carries the bytes returned by getUserByDomainXMLAsync.
        ''' </summary>
        Public Event getUserByDomainXMLCompleted As getUserByDomainXMLCompletedEventHandler
        
        ''' <summary>
        ''' This reports GetDomainsAsync completions. GetDomains has no arguments, so userState is
        ''' the only way to match concurrent calls.
        ''' </summary>
        Public Event GetDomainsCompleted As GetDomainsCompletedEventHandler
        
        ''' <summary>
        ''' This reports GetActiveUserByDomainAsync completions.
        ''' </summary>
        Public Event GetActiveUserByDomainCompleted As GetActiveUserByDomainCompletedEventHandler
        
        ''' <summary>
        ''' This reports GetUsersByGroupIdAsync completions.
        ''' </summary>
        Public Event GetUsersByGroupIdCompleted As GetUsersByGroupIdCompletedEventHandler
        
        ''' <summary>
        ''' This reports GetUserByLoginAndEmailAsync completions. Neither the Login nor the Email
        ''' that was sent is included.
        ''' </summary>
        Public Event GetUserByLoginAndEmailCompleted As GetUserByLoginAndEmailCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal, wrapped: the request is a single element named after the operation,
        ''' with one child per parameter named after that parameter. Renaming a parameter changes
        ''' the element sent and the service will no longer see the value. The first string passed
        ''' to Invoke must equal this method's name, because the base class looks up the method's
        ''' attributes and parameters by that name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Version", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Version() As String
            ' New Object(-1) {} is a zero-length array, since Version takes no parameters. Invoke
            ' throws SoapException when the server returns a fault and WebException on a transport
            ' failure, and nothing here catches either.
            Dim results() As Object = Me.Invoke("Version", New Object(-1) {})
            ' Element 0 is the operation's return value. There are no out parameters, so the array
            ' holds nothing else.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passing Nothing as the state lets several calls run at once. Their completion events
        ''' cannot then be told apart by UserState.
        ''' </summary>
        Public Overloads Sub VersionAsync()
            ' Both overloads end in the same InvokeAsync call. They differ only in the state
            ' handed over, so the request and the event raised are the same.
            Me.VersionAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' A non-null userState must be unique among this instance's pending calls. Starting a
        ''' second call with the same state while the first is still pending throws
        ''' InvalidOperationException. The state comes back in the event arguments and is the key
        ''' CancelAsync uses.
        ''' </summary>
        Public Overloads Sub VersionAsync(ByVal userState As Object)
            ' The delegate is built once and then reused, so repeated asynchronous calls do not
            ' allocate a new callback each time.
            If (Me.VersionOperationCompleted Is Nothing) Then
                ' AddressOf Me ties the delegate to this instance, which lets the handler read
                ' this instance's event field.
                Me.VersionOperationCompleted = AddressOf Me.OnVersionOperationCompleted
            End If
            ' This returns at once, and the result arrives through OnVersionOperationCompleted.
            Me.InvokeAsync("Version", New Object(-1) {}, Me.VersionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This runs on the synchronization context captured when VersionAsync was called, not on
        ''' the thread that received the response.
        ''' </summary>
        Private Sub OnVersionOperationCompleted(ByVal arg As Object)
            ' VersionCompletedEvent is the hidden field Visual Basic creates behind the
            ' VersionCompleted event. When no handler is attached, the result, any server fault
            ' and any cancellation are all dropped without notice.
            If (Not (Me.VersionCompletedEvent) Is Nothing) Then
                ' arg is always the InvokeCompletedEventArgs built by InvokeAsync. Its Results
                ' array has the same layout as the array Invoke returns to the blocking form.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed through unchanged, so a handler has to check them
                ' before reading the result.
                RaiseEvent VersionCompleted(Me, New VersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The result is returned as a String whose content is decided by the service. With Option
        ''' Strict Off, an Integer passed for Descrizione or UserSID compiles through implicit
        ''' conversion.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/addNewGroup", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function addNewGroup(ByVal ID_Dominio As Integer, ByVal Descrizione As String, ByVal UserSID As String) As String
            ' Invoke pairs array entries with the method's parameters by position. This list, the
            ' signature and the list in addNewGroupAsync must keep the same order, or values are
            ' sent under the wrong element names.
            Dim results() As Object = Me.Invoke("addNewGroup", New Object() {ID_Dominio, Descrizione, UserSID})
            ' A missing return element leaves results(0) as Nothing, and CType returns Nothing
            ' rather than throwing. Test for Nothing before using the String.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub addNewGroupAsync(ByVal ID_Dominio As Integer, ByVal Descrizione As String, ByVal UserSID As String)
            ' This forwards Nothing as the state. Callers who need to match the completion to this
            ' request, or to cancel it, must use the overload below.
            Me.addNewGroupAsync(ID_Dominio, Descrizione, UserSID, Nothing)
        End Sub
        
        ''' <summary>
        ''' This returns before the group exists on the service. The result, or any error, arrives
        ''' only through addNewGroupCompleted.
        ''' </summary>
        Public Overloads Sub addNewGroupAsync(ByVal ID_Dominio As Integer, ByVal Descrizione As String, ByVal UserSID As String, ByVal userState As Object)
            If (Me.addNewGroupOperationCompleted Is Nothing) Then
                ' The handler named here is private, so the public addNewGroupCompleted event is
                ' the only way results reach callers.
                Me.addNewGroupOperationCompleted = AddressOf Me.OnaddNewGroupOperationCompleted
            End If
            ' Example: addNewGroupAsync(3, "A&B", sid, "g1") sends ID_Dominio 3 and Descrizione
            ' escaped as A&amp;B in the XML. Its completion returns "g1" as UserState, and "g1"
            ' itself is never sent.
            Me.InvokeAsync("addNewGroup", New Object() {ID_Dominio, Descrizione, UserSID}, Me.addNewGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The parameter is typed Object because SendOrPostCallback passes a single Object. The
        ''' real type is recovered by the cast inside.
        ''' </summary>
        Private Sub OnaddNewGroupOperationCompleted(ByVal arg As Object)
            ' This test reads the handlers attached at completion time, not those attached when
            ' the call started.
            If (Not (Me.addNewGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Only the whole Results array is handed on and nothing is read from it here. A
                ' faulted call therefore does not fail inside this handler.
                RaiseEvent addNewGroupCompleted(Me, New addNewGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' editGroup repeats addNewGroup's three parameters and adds IdGruppo last. Since both
        ''' Integer parameters are matched by position, swapping ID_Dominio and IdGruppo compiles
        ''' and sends the wrong values.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/editGroup", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function editGroup(ByVal ID_Dominio As Integer, ByVal Descrizione As String, ByVal UserSID As String, ByVal IdGruppo As Integer) As String
            ' Example: editGroup(3, "Sales", sid, 17) sends ID_Dominio 3 and IdGruppo 17.
            ' editGroup(17, "Sales", sid, 3) also compiles, and it sends group 3 in domain 17.
            Dim results() As Object = Me.Invoke("editGroup", New Object() {ID_Dominio, Descrizione, UserSID, IdGruppo})
            ' The String is returned exactly as the service wrote it. Its content is not checked
            ' here.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The short form appends Nothing and adds no behaviour of its own. Checking the four
        ''' values is left to the service.
        ''' </summary>
        Public Overloads Sub editGroupAsync(ByVal ID_Dominio As Integer, ByVal Descrizione As String, ByVal UserSID As String, ByVal IdGruppo As Integer)
            Me.editGroupAsync(ID_Dominio, Descrizione, UserSID, IdGruppo, Nothing)
        End Sub
        
        ''' <summary>
        ''' IdGruppo is the fourth value, the only one editGroup adds to addNewGroup's list.
        ''' userState comes after it and is never sent to the service.
        ''' </summary>
        Public Overloads Sub editGroupAsync(ByVal ID_Dominio As Integer, ByVal Descrizione As String, ByVal UserSID As String, ByVal IdGruppo As Integer, ByVal userState As Object)
            If (Me.editGroupOperationCompleted Is Nothing) Then
                Me.editGroupOperationCompleted = AddressOf Me.OneditGroupOperationCompleted
            End If
            ' This array repeats editGroup's order exactly. If the two lists drifted apart, the
            ' blocking and asynchronous forms would update different groups for the same
            ' arguments.
            Me.InvokeAsync("editGroup", New Object() {ID_Dominio, Descrizione, UserSID, IdGruppo}, Me.editGroupOperationCompleted, userState)
        End Sub
        
        Private Sub OneditGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.editGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' RaiseEvent calls handlers inside this method. An exception thrown by a handler
                ' surfaces in the completion dispatch, not in editGroupAsync, which has already
                ' returned.
                RaiseEvent editGroupCompleted(Me, New editGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The DataTable travels with its own schema inside the response. Column names and types
        ''' therefore come from the server, and callers reading columns by name depend on it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getGroupByDomain", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getGroupByDomain(ByVal ID_Dominio As Integer) As System.Data.DataTable
            ' Example: getGroupByDomain(3) sends one child element named ID_Dominio with the text
            ' 3.
            Dim results() As Object = Me.Invoke("getGroupByDomain", New Object() {ID_Dominio})
            ' A response without a table makes this return Nothing rather than an empty table.
            ' Code that loops over Rows has to check first.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        ''' <summary>
        ''' This short overload only adds Nothing. Changes to the request belong in the overload it
        ''' calls.
        ''' </summary>
        Public Overloads Sub getGroupByDomainAsync(ByVal ID_Dominio As Integer)
            Me.getGroupByDomainAsync(ID_Dominio, Nothing)
        End Sub
        
        Public Overloads Sub getGroupByDomainAsync(ByVal ID_Dominio As Integer, ByVal userState As Object)
            If (Me.getGroupByDomainOperationCompleted Is Nothing) Then
                Me.getGroupByDomainOperationCompleted = AddressOf Me.OngetGroupByDomainOperationCompleted
            End If
            ' InvokeAsync starts the request and returns at once. For this form,
            ' getGroupByDomainCompleted is the only place the DataTable becomes visible.
            Me.InvokeAsync("getGroupByDomain", New Object() {ID_Dominio}, Me.getGroupByDomainOperationCompleted, userState)
        End Sub
        
        Private Sub OngetGroupByDomainOperationCompleted(ByVal arg As Object)
            If (Not (Me.getGroupByDomainCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The DataTable is still inside Results when the event is raised. Reading it is
                ' the handler's job, after Error has been checked.
                RaiseEvent getGroupByDomainCompleted(Me, New getGroupByDomainCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' getGroups takes no parameters, so the request wrapper element is sent with no children.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getGroups", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getGroups() As System.Data.DataTable
            ' Invoke blocks the calling thread until the whole table has been received and
            ' deserialized. On a UI thread the window stops responding for that time, which
            ' getGroupsAsync avoids.
            Dim results() As Object = Me.Invoke("getGroups", New Object(-1) {})
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getGroupsAsync()
            ' This passes Nothing as the state. Handlers of getGroupsCompleted then cannot tell
            ' this call apart from any other stateless getGroups call.
            Me.getGroupsAsync(Nothing)
        End Sub
        
        Public Overloads Sub getGroupsAsync(ByVal userState As Object)
            If (Me.getGroupsOperationCompleted Is Nothing) Then
                Me.getGroupsOperationCompleted = AddressOf Me.OngetGroupsOperationCompleted
            End If
            ' The zero-length array matches the empty parameter list, just as in the blocking
            ' form.
            Me.InvokeAsync("getGroups", New Object(-1) {}, Me.getGroupsOperationCompleted, userState)
        End Sub
        
        Private Sub OngetGroupsOperationCompleted(ByVal arg As Object)
            If (Not (Me.getGroupsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' getGroupsCompletedEventArgs receives the same four values that every completion
                ' in this class passes on.
                RaiseEvent getGroupsCompleted(Me, New getGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This parameter is IDGruppo here, Id_Gruppo in DeleteGruppi and idGruppo in
        ''' GetUsersByGroupId. Each spelling is the element name its operation expects, and XML
        ''' names are case-sensitive, so these must not be unified.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getGroupByID", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getGroupByID(ByVal IDGruppo As Integer) As System.Data.DataTable
            ' Example: getGroupByID(17) sends an IDGruppo element with the text 17 and returns the
            ' table the service builds for that value.
            Dim results() As Object = Me.Invoke("getGroupByID", New Object() {IDGruppo})
            ' If the service returns no table, the caller gets Nothing, not an exception.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getGroupByIDAsync(ByVal IDGruppo As Integer)
            ' This forwards with Nothing, so the caller has no state with which to match the
            ' completion.
            Me.getGroupByIDAsync(IDGruppo, Nothing)
        End Sub
        
        Public Overloads Sub getGroupByIDAsync(ByVal IDGruppo As Integer, ByVal userState As Object)
            If (Me.getGroupByIDOperationCompleted Is Nothing) Then
                Me.getGroupByIDOperationCompleted = AddressOf Me.OngetGroupByIDOperationCompleted
            End If
            ' IDGruppo is the only value in the array, in the same position as in the blocking
            ' form.
            Me.InvokeAsync("getGroupByID", New Object() {IDGruppo}, Me.getGroupByIDOperationCompleted, userState)
        End Sub
        
        Private Sub OngetGroupByIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.getGroupByIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' getGroupByIDCompletedEventArgs is built even when Error is set, so handlers must
                ' always check it.
                RaiseEvent getGroupByIDCompleted(Me, New getGroupByIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUserByDomain", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUserByDomain(ByVal ID_Dominio As Integer) As System.Data.DataTable
            ' Under Option Strict Off a String argument such as "3" is converted to 3 before this
            ' runs. A value such as "x" throws InvalidCastException at the call site, before any
            ' request is made.
            Dim results() As Object = Me.Invoke("getUserByDomain", New Object() {ID_Dominio})
            ' The cast expects a DataTable. The element's serialized schema decides the table's
            ' columns, and nothing here reshapes it.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUserByDomainAsync(ByVal ID_Dominio As Integer)
            ' This adds Nothing as the state and otherwise behaves like the overload below.
            Me.getUserByDomainAsync(ID_Dominio, Nothing)
        End Sub
        
        Public Overloads Sub getUserByDomainAsync(ByVal ID_Dominio As Integer, ByVal userState As Object)
            If (Me.getUserByDomainOperationCompleted Is Nothing) Then
                Me.getUserByDomainOperationCompleted = AddressOf Me.OngetUserByDomainOperationCompleted
            End If
            ' The request is identical to the blocking one. Only the way the result is delivered
            ' differs.
            Me.InvokeAsync("getUserByDomain", New Object() {ID_Dominio}, Me.getUserByDomainOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUserByDomainOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserByDomainCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers receive the proxy as sender together with the table wrapped in
                ' getUserByDomainCompletedEventArgs.
                RaiseEvent getUserByDomainCompleted(Me, New getUserByDomainCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getActiveUsersForCalendar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getActiveUsersForCalendar(ByVal UserID As Integer) As System.Data.DataTable
            ' Example: getActiveUsersForCalendar(42) sends UserID 42. The returned table is
            ' whatever the service selects for that user.
            Dim results() As Object = Me.Invoke("getActiveUsersForCalendar", New Object() {UserID})
            ' A missing table comes back as Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getActiveUsersForCalendarAsync(ByVal UserID As Integer)
            ' This starts the call with no state, so it cannot be matched later by UserState.
            Me.getActiveUsersForCalendarAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub getActiveUsersForCalendarAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.getActiveUsersForCalendarOperationCompleted Is Nothing) Then
                Me.getActiveUsersForCalendarOperationCompleted = AddressOf Me.OngetActiveUsersForCalendarOperationCompleted
            End If
            ' Only UserID is sent. userState remains on the client and comes back in the
            ' completion.
            Me.InvokeAsync("getActiveUsersForCalendar", New Object() {UserID}, Me.getActiveUsersForCalendarOperationCompleted, userState)
        End Sub
        
        Private Sub OngetActiveUsersForCalendarOperationCompleted(ByVal arg As Object)
            If (Not (Me.getActiveUsersForCalendarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled travel alongside the table into the event arguments.
                RaiseEvent getActiveUsersForCalendarCompleted(Me, New getActiveUsersForCalendarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUsersForCalendar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUsersForCalendar(ByVal UserID As Integer) As System.Data.DataTable
            ' This sends the same single UserID element as getActiveUsersForCalendar, but under a
            ' different operation name, so the service runs a different operation.
            Dim results() As Object = Me.Invoke("getUsersForCalendar", New Object() {UserID})
            ' The cast yields Nothing when no table is present.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUsersForCalendarAsync(ByVal UserID As Integer)
            ' This forwards to the state-taking overload with Nothing.
            Me.getUsersForCalendarAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub getUsersForCalendarAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.getUsersForCalendarOperationCompleted Is Nothing) Then
                Me.getUsersForCalendarOperationCompleted = AddressOf Me.OngetUsersForCalendarOperationCompleted
            End If
            ' The request carries only UserID. Matching results to callers relies on userState.
            Me.InvokeAsync("getUsersForCalendar", New Object() {UserID}, Me.getUsersForCalendarOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUsersForCalendarOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUsersForCalendarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The arguments are wrapped in getUsersForCalendarCompletedEventArgs and raised to
                ' subscribers.
                RaiseEvent getUsersForCalendarCompleted(Me, New getUsersForCalendarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UserID and CodOdl are both Integer. Passing them in the wrong order compiles and sends
        ''' each value under the other's element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUsersOdlForCalendar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUsersOdlForCalendar(ByVal UserID As Integer, ByVal CodOdl As Integer) As System.Data.DataTable
            ' Example: getUsersOdlForCalendar(42, 7) sends UserID 42 and CodOdl 7.
            ' getUsersOdlForCalendar(7, 42) sends the reverse.
            Dim results() As Object = Me.Invoke("getUsersOdlForCalendar", New Object() {UserID, CodOdl})
            ' The table, or Nothing, is returned as the service produced it.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUsersOdlForCalendarAsync(ByVal UserID As Integer, ByVal CodOdl As Integer)
            ' This appends Nothing as the state. The two Integers keep the same order as in the
            ' blocking form.
            Me.getUsersOdlForCalendarAsync(UserID, CodOdl, Nothing)
        End Sub
        
        Public Overloads Sub getUsersOdlForCalendarAsync(ByVal UserID As Integer, ByVal CodOdl As Integer, ByVal userState As Object)
            If (Me.getUsersOdlForCalendarOperationCompleted Is Nothing) Then
                Me.getUsersOdlForCalendarOperationCompleted = AddressOf Me.OngetUsersOdlForCalendarOperationCompleted
            End If
            ' The order here must follow the blocking form, UserID then CodOdl.
            Me.InvokeAsync("getUsersOdlForCalendar", New Object() {UserID, CodOdl}, Me.getUsersOdlForCalendarOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUsersOdlForCalendarOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUsersOdlForCalendarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Neither Integer is echoed in the event arguments. Only userState identifies the
                ' call.
                RaiseEvent getUsersOdlForCalendarCompleted(Me, New getUsersOdlForCalendarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUsersForODL", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUsersForODL(ByVal CodOdl As Integer) As System.Data.DataTable
            ' Example: getUsersForODL(7) sends one CodOdl element with the text 7.
            Dim results() As Object = Me.Invoke("getUsersForODL", New Object() {CodOdl})
            ' The result is Nothing if the response omits the table.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUsersForODLAsync(ByVal CodOdl As Integer)
            ' This forwards with Nothing as the state.
            Me.getUsersForODLAsync(CodOdl, Nothing)
        End Sub
        
        Public Overloads Sub getUsersForODLAsync(ByVal CodOdl As Integer, ByVal userState As Object)
            If (Me.getUsersForODLOperationCompleted Is Nothing) Then
                Me.getUsersForODLOperationCompleted = AddressOf Me.OngetUsersForODLOperationCompleted
            End If
            ' The single CodOdl value goes into the request array, and userState stays on the
            ' client.
            Me.InvokeAsync("getUsersForODL", New Object() {CodOdl}, Me.getUsersForODLOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUsersForODLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUsersForODLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The completion is raised as getUsersForODLCompleted with the proxy as sender.
                RaiseEvent getUsersForODLCompleted(Me, New getUsersForODLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUsers", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUsers() As System.Data.DataTable
            ' The call has no parameters, and the blocking call waits up to the proxy's Timeout
            ' before failing with a WebException.
            Dim results() As Object = Me.Invoke("getUsers", New Object(-1) {})
            ' A response without a table gives Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUsersAsync()
            ' This passes Nothing, so a second getUsersAsync without state can start while the
            ' first is pending.
            Me.getUsersAsync(Nothing)
        End Sub
        
        Public Overloads Sub getUsersAsync(ByVal userState As Object)
            If (Me.getUsersOperationCompleted Is Nothing) Then
                Me.getUsersOperationCompleted = AddressOf Me.OngetUsersOperationCompleted
            End If
            ' The empty argument array matches getUsers, which takes no parameters.
            Me.InvokeAsync("getUsers", New Object(-1) {}, Me.getUsersOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUsersOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUsersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' getUsersCompletedEventArgs receives Results, Error, Cancelled and UserState
                ' unchanged.
                RaiseEvent getUsersCompleted(Me, New getUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getActiveUsers", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getActiveUsers() As System.Data.DataTable
            ' This is the same shape as getUsers, a call with no parameters that returns a table,
            ' but under a different operation name.
            Dim results() As Object = Me.Invoke("getActiveUsers", New Object(-1) {})
            ' The result is Nothing when the table is absent.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getActiveUsersAsync()
            ' This forwards to the overload that takes a state, passing Nothing.
            Me.getActiveUsersAsync(Nothing)
        End Sub
        
        Public Overloads Sub getActiveUsersAsync(ByVal userState As Object)
            If (Me.getActiveUsersOperationCompleted Is Nothing) Then
                Me.getActiveUsersOperationCompleted = AddressOf Me.OngetActiveUsersOperationCompleted
            End If
            ' The empty argument array matches getActiveUsers, which takes no parameters.
            Me.InvokeAsync("getActiveUsers", New Object(-1) {}, Me.getActiveUsersOperationCompleted, userState)
        End Sub
        
        Private Sub OngetActiveUsersOperationCompleted(ByVal arg As Object)
            If (Not (Me.getActiveUsersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments are built from the four completion values.
                RaiseEvent getActiveUsersCompleted(Me, New getActiveUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUserByID", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUserByID(ByVal UserID As Integer) As System.Data.DataTable
            ' Example: getUserByID(42) sends UserID 42.
            Dim results() As Object = Me.Invoke("getUserByID", New Object() {UserID})
            ' A missing table becomes Nothing rather than an error.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUserByIDAsync(ByVal UserID As Integer)
            ' This forwards with Nothing as the state.
            Me.getUserByIDAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub getUserByIDAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.getUserByIDOperationCompleted Is Nothing) Then
                Me.getUserByIDOperationCompleted = AddressOf Me.OngetUserByIDOperationCompleted
            End If
            ' The request holds only UserID.
            Me.InvokeAsync("getUserByID", New Object() {UserID}, Me.getUserByIDOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUserByIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserByIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event is raised with the proxy as sender.
                RaiseEvent getUserByIDCompleted(Me, New getUserByIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter is named UserID, and that is the element name this operation receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUserByGroup", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUserByGroup(ByVal UserID As Integer) As System.Data.DataTable
            ' This sends a UserID element, so whatever Integer is passed is read by the service
            ' under that name.
            Dim results() As Object = Me.Invoke("getUserByGroup", New Object() {UserID})
            ' A missing table is returned as Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUserByGroupAsync(ByVal UserID As Integer)
            ' This adds Nothing as the state.
            Me.getUserByGroupAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub getUserByGroupAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.getUserByGroupOperationCompleted Is Nothing) Then
                Me.getUserByGroupOperationCompleted = AddressOf Me.OngetUserByGroupOperationCompleted
            End If
            ' The array holds the single UserID in the same position as the blocking call.
            Me.InvokeAsync("getUserByGroup", New Object() {UserID}, Me.getUserByGroupOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUserByGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserByGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This wraps the completion in getUserByGroupCompletedEventArgs.
                RaiseEvent getUserByGroupCompleted(Me, New getUserByGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The same positional rule as getUsersOdlForCalendar applies: UserID first, CodOdl second,
        ''' both Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUserOdlByGroup", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUserOdlByGroup(ByVal UserID As Integer, ByVal CodOdl As Integer) As System.Data.DataTable
            ' Example: getUserOdlByGroup(42, 7) sends UserID 42 and CodOdl 7, the same pair and
            ' order as getUsersOdlForCalendar, under a different operation.
            Dim results() As Object = Me.Invoke("getUserOdlByGroup", New Object() {UserID, CodOdl})
            ' The table is returned unchanged, or Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUserOdlByGroupAsync(ByVal UserID As Integer, ByVal CodOdl As Integer)
            ' This forwards with Nothing, keeping the order UserID then CodOdl.
            Me.getUserOdlByGroupAsync(UserID, CodOdl, Nothing)
        End Sub
        
        Public Overloads Sub getUserOdlByGroupAsync(ByVal UserID As Integer, ByVal CodOdl As Integer, ByVal userState As Object)
            If (Me.getUserOdlByGroupOperationCompleted Is Nothing) Then
                Me.getUserOdlByGroupOperationCompleted = AddressOf Me.OngetUserOdlByGroupOperationCompleted
            End If
            ' The order here matches the blocking form.
            Me.InvokeAsync("getUserOdlByGroup", New Object() {UserID, CodOdl}, Me.getUserOdlByGroupOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUserOdlByGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserOdlByGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments carry no request values. Use userState to match results.
                RaiseEvent getUserOdlByGroupCompleted(Me, New getUserOdlByGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter is named UserID, as in getUserByGroup, and that name is what goes on the
        ''' wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getActiveUserByGroup", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getActiveUserByGroup(ByVal UserID As Integer) As System.Data.DataTable
            ' This sends a single UserID element for getActiveUserByGroup.
            Dim results() As Object = Me.Invoke("getActiveUserByGroup", New Object() {UserID})
            ' A missing table is returned as Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getActiveUserByGroupAsync(ByVal UserID As Integer)
            ' This forwards with Nothing as the state.
            Me.getActiveUserByGroupAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub getActiveUserByGroupAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.getActiveUserByGroupOperationCompleted Is Nothing) Then
                Me.getActiveUserByGroupOperationCompleted = AddressOf Me.OngetActiveUserByGroupOperationCompleted
            End If
            ' The request holds only UserID, and userState stays local.
            Me.InvokeAsync("getActiveUserByGroup", New Object() {UserID}, Me.getActiveUserByGroupOperationCompleted, userState)
        End Sub
        
        Private Sub OngetActiveUserByGroupOperationCompleted(ByVal arg As Object)
            If (Not (Me.getActiveUserByGroupCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises getActiveUserByGroupCompleted with the wrapped results.
                RaiseEvent getActiveUserByGroupCompleted(Me, New getActiveUserByGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Each call names the group to delete by a single Integer. There is no confirmation step
        ''' on the client side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DeleteGruppi", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteGruppi(ByVal Id_Gruppo As Integer) As Boolean
            ' Example: DeleteGruppi(17) sends Id_Gruppo 17. The service's reply decides the
            ' Boolean returned.
            Dim results() As Object = Me.Invoke("DeleteGruppi", New Object() {Id_Gruppo})
            ' Under Option Strict Off, CType of Nothing to Boolean yields False. A response
            ' without a value therefore reads as False rather than raising an error.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub DeleteGruppiAsync(ByVal Id_Gruppo As Integer)
            ' This forwards with Nothing as the state.
            Me.DeleteGruppiAsync(Id_Gruppo, Nothing)
        End Sub
        
        Public Overloads Sub DeleteGruppiAsync(ByVal Id_Gruppo As Integer, ByVal userState As Object)
            If (Me.DeleteGruppiOperationCompleted Is Nothing) Then
                Me.DeleteGruppiOperationCompleted = AddressOf Me.OnDeleteGruppiOperationCompleted
            End If
            ' Only Id_Gruppo is sent. The Boolean result reaches callers through
            ' DeleteGruppiCompleted.
            Me.InvokeAsync("DeleteGruppi", New Object() {Id_Gruppo}, Me.DeleteGruppiOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteGruppiOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteGruppiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A faulted delete still raises the event, with Error set, when a handler is
                ' attached.
                RaiseEvent DeleteGruppiCompleted(Me, New DeleteGruppiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUserByDomainForLinked", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUserByDomainForLinked(ByVal ID_Dominio As Integer) As System.Data.DataTable
            ' Example: getUserByDomainForLinked(3) sends ID_Dominio 3.
            Dim results() As Object = Me.Invoke("getUserByDomainForLinked", New Object() {ID_Dominio})
            ' A missing table gives Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub getUserByDomainForLinkedAsync(ByVal ID_Dominio As Integer)
            ' This forwards with Nothing as the state.
            Me.getUserByDomainForLinkedAsync(ID_Dominio, Nothing)
        End Sub
        
        Public Overloads Sub getUserByDomainForLinkedAsync(ByVal ID_Dominio As Integer, ByVal userState As Object)
            If (Me.getUserByDomainForLinkedOperationCompleted Is Nothing) Then
                Me.getUserByDomainForLinkedOperationCompleted = AddressOf Me.OngetUserByDomainForLinkedOperationCompleted
            End If
            ' The array holds ID_Dominio only.
            Me.InvokeAsync("getUserByDomainForLinked", New Object() {ID_Dominio}, Me.getUserByDomainForLinkedOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUserByDomainForLinkedOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserByDomainForLinkedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This wraps the completion in getUserByDomainForLinkedCompletedEventArgs.
                RaiseEvent getUserByDomainForLinkedCompleted(Me, New getUserByDomainForLinkedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ValidateLogin", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ValidateLogin(ByVal newLogin As String) As Boolean
            ' Example: ValidateLogin("jdoe") sends newLogin with the text jdoe. A Nothing String
            ' is accepted here, and the service decides how to treat it.
            Dim results() As Object = Me.Invoke("ValidateLogin", New Object() {newLogin})
            ' The same False-on-Nothing rule as DeleteGruppi applies to this result.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub ValidateLoginAsync(ByVal newLogin As String)
            ' This forwards with Nothing as the state.
            Me.ValidateLoginAsync(newLogin, Nothing)
        End Sub
        
        Public Overloads Sub ValidateLoginAsync(ByVal newLogin As String, ByVal userState As Object)
            If (Me.ValidateLoginOperationCompleted Is Nothing) Then
                Me.ValidateLoginOperationCompleted = AddressOf Me.OnValidateLoginOperationCompleted
            End If
            ' The login String is the only value sent. It is not returned in the completion unless
            ' passed as userState.
            Me.InvokeAsync("ValidateLogin", New Object() {newLogin}, Me.ValidateLoginOperationCompleted, userState)
        End Sub
        
        Private Sub OnValidateLoginOperationCompleted(ByVal arg As Object)
            If (Not (Me.ValidateLoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers get the Boolean inside ValidateLoginCompletedEventArgs, which is only
                ' usable when Error is Nothing.
                RaiseEvent ValidateLoginCompleted(Me, New ValidateLoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Thirty values are sent by position. Dati_ReadOnly is a String here but an Integer in
        ''' UpdateUserProfile, and the two lists place Dati_ReadOnly and User_Eccezioni in opposite
        ''' order. With Option Strict Off, implicit conversion between Integer and String means an
        ''' argument list copied between the two calls still compiles after such a shift.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AddNewUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddNewUser(ByVal ID_Dominio As Integer, ByVal Special_Auth As Integer, ByVal User_Template As Integer, ByVal User_CampagneTpl As Integer, ByVal IsAdmin As Integer, ByVal UserModel As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserLogin As String, ByVal PlainPass As String, ByVal Nome As String, ByVal Cognome As String, ByVal Indirizzo As String, ByVal Citta As String, ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Mail As String, ByVal Profilo As String, ByVal IsAttivo As Integer, ByVal EnableAPI As Integer, ByVal UserEdit As String, ByVal EnableSchede As Integer, ByVal SessionID As String, ByVal Dati_ReadOnly As String, ByVal User_Eccezioni As Integer, ByVal EnableForwardMessage As Integer, ByVal EnableInternalMail As Integer) As String
            ' These 30 entries must match the signature one for one. The same list appears in the
            ' InvokeAsync call of AddNewUserAsync, and both must change together.
            Dim results() As Object = Me.Invoke("AddNewUser", New Object() {ID_Dominio, Special_Auth, User_Template, User_CampagneTpl, IsAdmin, UserModel, UserLevel, IdUserLinked, UserLogin, PlainPass, Nome, Cognome, Indirizzo, Citta, Cap, Nazione, Telefono, Cellulare, Fax, Mail, Profilo, IsAttivo, EnableAPI, UserEdit, EnableSchede, SessionID, Dati_ReadOnly, User_Eccezioni, EnableForwardMessage, EnableInternalMail})
            ' The service's String reply is returned unchanged, or Nothing if the element is
            ' absent.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub AddNewUserAsync(ByVal ID_Dominio As Integer, ByVal Special_Auth As Integer, ByVal User_Template As Integer, ByVal User_CampagneTpl As Integer, ByVal IsAdmin As Integer, ByVal UserModel As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserLogin As String, ByVal PlainPass As String, ByVal Nome As String, ByVal Cognome As String, ByVal Indirizzo As String, ByVal Citta As String, ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Mail As String, ByVal Profilo As String, ByVal IsAttivo As Integer, ByVal EnableAPI As Integer, ByVal UserEdit As String, ByVal EnableSchede As Integer, ByVal SessionID As String, ByVal Dati_ReadOnly As String, ByVal User_Eccezioni As Integer, ByVal EnableForwardMessage As Integer, ByVal EnableInternalMail As Integer)
            ' The short form forwards all thirty values in the same order and appends Nothing as
            ' the state.
            Me.AddNewUserAsync(ID_Dominio, Special_Auth, User_Template, User_CampagneTpl, IsAdmin, UserModel, UserLevel, IdUserLinked, UserLogin, PlainPass, Nome, Cognome, Indirizzo, Citta, Cap, Nazione, Telefono, Cellulare, Fax, Mail, Profilo, IsAttivo, EnableAPI, UserEdit, EnableSchede, SessionID, Dati_ReadOnly, User_Eccezioni, EnableForwardMessage, EnableInternalMail, Nothing)
        End Sub
        
        Public Overloads Sub AddNewUserAsync(ByVal ID_Dominio As Integer, ByVal Special_Auth As Integer, ByVal User_Template As Integer, ByVal User_CampagneTpl As Integer, ByVal IsAdmin As Integer, ByVal UserModel As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserLogin As String, ByVal PlainPass As String, ByVal Nome As String, ByVal Cognome As String, ByVal Indirizzo As String, ByVal Citta As String, ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Mail As String, ByVal Profilo As String, ByVal IsAttivo As Integer, ByVal EnableAPI As Integer, ByVal UserEdit As String, ByVal EnableSchede As Integer, ByVal SessionID As String, ByVal Dati_ReadOnly As String, ByVal User_Eccezioni As Integer, ByVal EnableForwardMessage As Integer, ByVal EnableInternalMail As Integer, ByVal userState As Object)
            If (Me.AddNewUserOperationCompleted Is Nothing) Then
                ' The cached callback is shared by all AddNewUserAsync calls on this instance.
                Me.AddNewUserOperationCompleted = AddressOf Me.OnAddNewUserOperationCompleted
            End If
            ' This list must stay identical in order to the one in AddNewUser above.
            Me.InvokeAsync("AddNewUser", New Object() {ID_Dominio, Special_Auth, User_Template, User_CampagneTpl, IsAdmin, UserModel, UserLevel, IdUserLinked, UserLogin, PlainPass, Nome, Cognome, Indirizzo, Citta, Cap, Nazione, Telefono, Cellulare, Fax, Mail, Profilo, IsAttivo, EnableAPI, UserEdit, EnableSchede, SessionID, Dati_ReadOnly, User_Eccezioni, EnableForwardMessage, EnableInternalMail}, Me.AddNewUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddNewUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddNewUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event carries only the service's reply and userState. None of the thirty
                ' values sent are included.
                RaiseEvent AddNewUserCompleted(Me, New AddNewUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The user is identified here by a String, whereas most operations in this class take an
        ''' Integer ID. FlagEliminato and FlagAttivo are adjacent Integers, so swapping them
        ''' compiles.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateFlagEliminato", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateFlagEliminato(ByVal UserDaEliminare As String, ByVal FlagEliminato As Integer, ByVal FlagAttivo As Integer, ByVal UserEdit As String) As String
            ' Example: UpdateFlagEliminato("jdoe", 1, 0, "admin") sends FlagEliminato 1 and
            ' FlagAttivo 0. UpdateFlagEliminato("jdoe", 0, 1, "admin") also compiles and sends the
            ' opposite flags.
            Dim results() As Object = Me.Invoke("UpdateFlagEliminato", New Object() {UserDaEliminare, FlagEliminato, FlagAttivo, UserEdit})
            ' The String reply is returned as is.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateFlagEliminatoAsync(ByVal UserDaEliminare As String, ByVal FlagEliminato As Integer, ByVal FlagAttivo As Integer, ByVal UserEdit As String)
            ' This forwards with Nothing as the state.
            Me.UpdateFlagEliminatoAsync(UserDaEliminare, FlagEliminato, FlagAttivo, UserEdit, Nothing)
        End Sub
        
        Public Overloads Sub UpdateFlagEliminatoAsync(ByVal UserDaEliminare As String, ByVal FlagEliminato As Integer, ByVal FlagAttivo As Integer, ByVal UserEdit As String, ByVal userState As Object)
            If (Me.UpdateFlagEliminatoOperationCompleted Is Nothing) Then
                Me.UpdateFlagEliminatoOperationCompleted = AddressOf Me.OnUpdateFlagEliminatoOperationCompleted
            End If
            ' The order here must stay UserDaEliminare, FlagEliminato, FlagAttivo, UserEdit, as in
            ' the blocking form.
            Me.InvokeAsync("UpdateFlagEliminato", New Object() {UserDaEliminare, FlagEliminato, FlagAttivo, UserEdit}, Me.UpdateFlagEliminatoOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateFlagEliminatoOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateFlagEliminatoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises UpdateFlagEliminatoCompleted with the wrapped results.
                RaiseEvent UpdateFlagEliminatoCompleted(Me, New UpdateFlagEliminatoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Thirty-one values are sent by position. Compared with AddNewUser, this list adds
        ''' GroupPolicy, IsEliminato and SAMAccount, drops PlainPass and SessionID, and types
        ''' Dati_ReadOnly as Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUserProfile", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUserProfile(ByVal UserId As Integer, ByVal GroupPolicy As String, ByVal Special_Auth As Integer, ByVal User_Template As Integer, ByVal User_CampagneTpl As Integer, ByVal IsAdmin As Integer, ByVal UserModel As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserLogin As String, ByVal Nome As String, ByVal Cognome As String, ByVal Indirizzo As String, ByVal Citta As String, ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Mail As String, ByVal Profilo As String, ByVal IsAttivo As Integer, ByVal IsEliminato As Integer, ByVal EnableAPI As Integer, ByVal UserEdit As String, ByVal EnableSchede As Integer, ByVal User_Eccezioni As Integer, ByVal Dati_ReadOnly As Integer, ByVal EnableForwardMessage As Integer, ByVal EnableInternalMail As Integer, ByVal SAMAccount As String) As String
            ' This list must match the signature and the InvokeAsync list in
            ' UpdateUserProfileAsync entry for entry.
            Dim results() As Object = Me.Invoke("UpdateUserProfile", New Object() {UserId, GroupPolicy, Special_Auth, User_Template, User_CampagneTpl, IsAdmin, UserModel, UserLevel, IdUserLinked, UserLogin, Nome, Cognome, Indirizzo, Citta, Cap, Nazione, Telefono, Cellulare, Fax, Mail, Profilo, IsAttivo, IsEliminato, EnableAPI, UserEdit, EnableSchede, User_Eccezioni, Dati_ReadOnly, EnableForwardMessage, EnableInternalMail, SAMAccount})
            ' The reply is returned unchanged, or Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateUserProfileAsync(ByVal UserId As Integer, ByVal GroupPolicy As String, ByVal Special_Auth As Integer, ByVal User_Template As Integer, ByVal User_CampagneTpl As Integer, ByVal IsAdmin As Integer, ByVal UserModel As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserLogin As String, ByVal Nome As String, ByVal Cognome As String, ByVal Indirizzo As String, ByVal Citta As String, ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Mail As String, ByVal Profilo As String, ByVal IsAttivo As Integer, ByVal IsEliminato As Integer, ByVal EnableAPI As Integer, ByVal UserEdit As String, ByVal EnableSchede As Integer, ByVal User_Eccezioni As Integer, ByVal Dati_ReadOnly As Integer, ByVal EnableForwardMessage As Integer, ByVal EnableInternalMail As Integer, ByVal SAMAccount As String)
            ' This forwards all thirty-one values and appends Nothing as the state.
            Me.UpdateUserProfileAsync(UserId, GroupPolicy, Special_Auth, User_Template, User_CampagneTpl, IsAdmin, UserModel, UserLevel, IdUserLinked, UserLogin, Nome, Cognome, Indirizzo, Citta, Cap, Nazione, Telefono, Cellulare, Fax, Mail, Profilo, IsAttivo, IsEliminato, EnableAPI, UserEdit, EnableSchede, User_Eccezioni, Dati_ReadOnly, EnableForwardMessage, EnableInternalMail, SAMAccount, Nothing)
        End Sub
        
        Public Overloads Sub UpdateUserProfileAsync(ByVal UserId As Integer, ByVal GroupPolicy As String, ByVal Special_Auth As Integer, ByVal User_Template As Integer, ByVal User_CampagneTpl As Integer, ByVal IsAdmin As Integer, ByVal UserModel As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserLogin As String, ByVal Nome As String, ByVal Cognome As String, ByVal Indirizzo As String, ByVal Citta As String, ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, ByVal Cellulare As String, ByVal Fax As String, ByVal Mail As String, ByVal Profilo As String, ByVal IsAttivo As Integer, ByVal IsEliminato As Integer, ByVal EnableAPI As Integer, ByVal UserEdit As String, ByVal EnableSchede As Integer, ByVal User_Eccezioni As Integer, ByVal Dati_ReadOnly As Integer, ByVal EnableForwardMessage As Integer, ByVal EnableInternalMail As Integer, ByVal SAMAccount As String, ByVal userState As Object)
            If (Me.UpdateUserProfileOperationCompleted Is Nothing) Then
                ' The same handler serves every UpdateUserProfileAsync call on this instance.
                Me.UpdateUserProfileOperationCompleted = AddressOf Me.OnUpdateUserProfileOperationCompleted
            End If
            ' The thirty-one values keep the blocking form's order. User_Eccezioni stays before
            ' Dati_ReadOnly here, unlike in AddNewUser.
            Me.InvokeAsync("UpdateUserProfile", New Object() {UserId, GroupPolicy, Special_Auth, User_Template, User_CampagneTpl, IsAdmin, UserModel, UserLevel, IdUserLinked, UserLogin, Nome, Cognome, Indirizzo, Citta, Cap, Nazione, Telefono, Cellulare, Fax, Mail, Profilo, IsAttivo, IsEliminato, EnableAPI, UserEdit, EnableSchede, User_Eccezioni, Dati_ReadOnly, EnableForwardMessage, EnableInternalMail, SAMAccount}, Me.UpdateUserProfileOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUserProfileOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserProfileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments hold the service's reply, not the profile that was sent.
                RaiseEvent UpdateUserProfileCompleted(Me, New UpdateUserProfileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UpdateUserPassword and ResetUserPassword take the same four parameters and differ only
        ''' in the operation invoked. Calling the wrong one compiles and runs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUserPassword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUserPassword(ByVal UserId As Integer, ByVal PlainPass As String, ByVal UserEdit As String, ByVal SessionID As String) As String
            ' Example: UpdateUserPassword(42, "pw", "admin", sid) sends the four values in that
            ' order under their parameter names.
            Dim results() As Object = Me.Invoke("UpdateUserPassword", New Object() {UserId, PlainPass, UserEdit, SessionID})
            ' The reply String is returned unchanged.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateUserPasswordAsync(ByVal UserId As Integer, ByVal PlainPass As String, ByVal UserEdit As String, ByVal SessionID As String)
            ' This forwards with Nothing as the state.
            Me.UpdateUserPasswordAsync(UserId, PlainPass, UserEdit, SessionID, Nothing)
        End Sub
        
        Public Overloads Sub UpdateUserPasswordAsync(ByVal UserId As Integer, ByVal PlainPass As String, ByVal UserEdit As String, ByVal SessionID As String, ByVal userState As Object)
            If (Me.UpdateUserPasswordOperationCompleted Is Nothing) Then
                Me.UpdateUserPasswordOperationCompleted = AddressOf Me.OnUpdateUserPasswordOperationCompleted
            End If
            ' The order is UserId, PlainPass, UserEdit, SessionID, matching the blocking form.
            Me.InvokeAsync("UpdateUserPassword", New Object() {UserId, PlainPass, UserEdit, SessionID}, Me.UpdateUserPasswordOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUserPasswordOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserPasswordCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises UpdateUserPasswordCompleted. A ResetUserPassword call never reaches
                ' this handler.
                RaiseEvent UpdateUserPasswordCompleted(Me, New UpdateUserPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameters are identical to UpdateUserPassword. Only the action and the operation
        ''' name below differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ResetUserPassword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ResetUserPassword(ByVal UserId As Integer, ByVal PlainPass As String, ByVal UserEdit As String, ByVal SessionID As String) As String
            ' Example: ResetUserPassword(42, "pw", "admin", sid) sends the same four elements as
            ' the update call, but to the ResetUserPassword operation.
            Dim results() As Object = Me.Invoke("ResetUserPassword", New Object() {UserId, PlainPass, UserEdit, SessionID})
            ' The reply String is returned unchanged, or Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ResetUserPasswordAsync(ByVal UserId As Integer, ByVal PlainPass As String, ByVal UserEdit As String, ByVal SessionID As String)
            ' This forwards with Nothing as the state.
            Me.ResetUserPasswordAsync(UserId, PlainPass, UserEdit, SessionID, Nothing)
        End Sub
        
        Public Overloads Sub ResetUserPasswordAsync(ByVal UserId As Integer, ByVal PlainPass As String, ByVal UserEdit As String, ByVal SessionID As String, ByVal userState As Object)
            If (Me.ResetUserPasswordOperationCompleted Is Nothing) Then
                Me.ResetUserPasswordOperationCompleted = AddressOf Me.OnResetUserPasswordOperationCompleted
            End If
            ' The array order matches the blocking ResetUserPassword.
            Me.InvokeAsync("ResetUserPassword", New Object() {UserId, PlainPass, UserEdit, SessionID}, Me.ResetUserPasswordOperationCompleted, userState)
        End Sub
        
        Private Sub OnResetUserPasswordOperationCompleted(ByVal arg As Object)
            If (Not (Me.ResetUserPasswordCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises ResetUserPasswordCompleted with the wrapped results.
                RaiseEvent ResetUserPasswordCompleted(Me, New ResetUserPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UpdateUserGoogleData and GetUserGoogleData take the same six parameters in the same
        ''' order, and only the operation name tells them apart.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUserGoogleData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUserGoogleData(ByVal UserId As Integer, ByVal Enabled As Integer, ByVal UserName As String, ByVal Password As String, ByVal UserEdit As String, ByVal SessionID As String) As String
            ' Example: UpdateUserGoogleData(42, 1, "name", "pw", "admin", sid) sends Enabled 1.
            ' Enabled and UserId are both Integers, so swapping them compiles.
            Dim results() As Object = Me.Invoke("UpdateUserGoogleData", New Object() {UserId, Enabled, UserName, Password, UserEdit, SessionID})
            ' The reply String is returned as received.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateUserGoogleDataAsync(ByVal UserId As Integer, ByVal Enabled As Integer, ByVal UserName As String, ByVal Password As String, ByVal UserEdit As String, ByVal SessionID As String)
            ' This forwards with Nothing as the state.
            Me.UpdateUserGoogleDataAsync(UserId, Enabled, UserName, Password, UserEdit, SessionID, Nothing)
        End Sub
        
        Public Overloads Sub UpdateUserGoogleDataAsync(ByVal UserId As Integer, ByVal Enabled As Integer, ByVal UserName As String, ByVal Password As String, ByVal UserEdit As String, ByVal SessionID As String, ByVal userState As Object)
            If (Me.UpdateUserGoogleDataOperationCompleted Is Nothing) Then
                Me.UpdateUserGoogleDataOperationCompleted = AddressOf Me.OnUpdateUserGoogleDataOperationCompleted
            End If
            ' The six values keep the blocking form's order.
            Me.InvokeAsync("UpdateUserGoogleData", New Object() {UserId, Enabled, UserName, Password, UserEdit, SessionID}, Me.UpdateUserGoogleDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUserGoogleDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserGoogleDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises UpdateUserGoogleDataCompleted with the proxy as sender.
                RaiseEvent UpdateUserGoogleDataCompleted(Me, New UpdateUserGoogleDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sends the same six values as UpdateUserGoogleData, including UserName and Password,
        ''' and returns a String.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUserGoogleData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUserGoogleData(ByVal UserId As Integer, ByVal Enabled As Integer, ByVal UserName As String, ByVal Password As String, ByVal UserEdit As String, ByVal SessionID As String) As String
            ' The request carries all six values under the same element names as the update call.
            ' The operation name alone selects what the service does.
            Dim results() As Object = Me.Invoke("GetUserGoogleData", New Object() {UserId, Enabled, UserName, Password, UserEdit, SessionID})
            ' A String comes back, or Nothing when the element is absent.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetUserGoogleDataAsync(ByVal UserId As Integer, ByVal Enabled As Integer, ByVal UserName As String, ByVal Password As String, ByVal UserEdit As String, ByVal SessionID As String)
            ' This forwards with Nothing as the state.
            Me.GetUserGoogleDataAsync(UserId, Enabled, UserName, Password, UserEdit, SessionID, Nothing)
        End Sub
        
        Public Overloads Sub GetUserGoogleDataAsync(ByVal UserId As Integer, ByVal Enabled As Integer, ByVal UserName As String, ByVal Password As String, ByVal UserEdit As String, ByVal SessionID As String, ByVal userState As Object)
            If (Me.GetUserGoogleDataOperationCompleted Is Nothing) Then
                Me.GetUserGoogleDataOperationCompleted = AddressOf Me.OnGetUserGoogleDataOperationCompleted
            End If
            ' The six values must stay in the same order as in GetUserGoogleData.
            Me.InvokeAsync("GetUserGoogleData", New Object() {UserId, Enabled, UserName, Password, UserEdit, SessionID}, Me.GetUserGoogleDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUserGoogleDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetUserGoogleDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises GetUserGoogleDataCompleted with the wrapped results.
                RaiseEvent GetUserGoogleDataCompleted(Me, New GetUserGoogleDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GroupPolicy, UserLevel and IdUserLinked are also set by UpdateUserProfile. UserLevel and
        ''' IdUserLinked are adjacent Integers, so their order is not checked by the compiler.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUserGroupPolicy", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUserGroupPolicy(ByVal UserID As Integer, ByVal GroupPolicy As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserEdit As String) As String
            ' Example: UpdateUserGroupPolicy(42, policy, 2, 9, "admin") sends UserLevel 2 and
            ' IdUserLinked 9. Swapping the 2 and the 9 compiles and sends them reversed.
            Dim results() As Object = Me.Invoke("UpdateUserGroupPolicy", New Object() {UserID, GroupPolicy, UserLevel, IdUserLinked, UserEdit})
            ' The reply String is returned unchanged.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateUserGroupPolicyAsync(ByVal UserID As Integer, ByVal GroupPolicy As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserEdit As String)
            ' This forwards with Nothing as the state.
            Me.UpdateUserGroupPolicyAsync(UserID, GroupPolicy, UserLevel, IdUserLinked, UserEdit, Nothing)
        End Sub
        
        Public Overloads Sub UpdateUserGroupPolicyAsync(ByVal UserID As Integer, ByVal GroupPolicy As String, ByVal UserLevel As Integer, ByVal IdUserLinked As Integer, ByVal UserEdit As String, ByVal userState As Object)
            If (Me.UpdateUserGroupPolicyOperationCompleted Is Nothing) Then
                Me.UpdateUserGroupPolicyOperationCompleted = AddressOf Me.OnUpdateUserGroupPolicyOperationCompleted
            End If
            ' The order is UserID, GroupPolicy, UserLevel, IdUserLinked, UserEdit, as in the
            ' blocking form.
            Me.InvokeAsync("UpdateUserGroupPolicy", New Object() {UserID, GroupPolicy, UserLevel, IdUserLinked, UserEdit}, Me.UpdateUserGroupPolicyOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUserGroupPolicyOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserGroupPolicyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises UpdateUserGroupPolicyCompleted.
                RaiseEvent UpdateUserGroupPolicyCompleted(Me, New UpdateUserGroupPolicyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' MenuAutoOpen and MenuAutoLock are adjacent Integers sent by position, so swapping them
        ''' compiles.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUserOptions", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUserOptions(ByVal UserID As Integer, ByVal MenuAutoOpen As Integer, ByVal MenuAutoLock As Integer, ByVal MenuInitial As String) As String
            ' Example: UpdateUserOptions(42, 1, 0, "home") sends MenuAutoOpen 1 and MenuAutoLock
            ' 0.
            Dim results() As Object = Me.Invoke("UpdateUserOptions", New Object() {UserID, MenuAutoOpen, MenuAutoLock, MenuInitial})
            ' The reply String is returned unchanged.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateUserOptionsAsync(ByVal UserID As Integer, ByVal MenuAutoOpen As Integer, ByVal MenuAutoLock As Integer, ByVal MenuInitial As String)
            ' This forwards with Nothing as the state.
            Me.UpdateUserOptionsAsync(UserID, MenuAutoOpen, MenuAutoLock, MenuInitial, Nothing)
        End Sub
        
        Public Overloads Sub UpdateUserOptionsAsync(ByVal UserID As Integer, ByVal MenuAutoOpen As Integer, ByVal MenuAutoLock As Integer, ByVal MenuInitial As String, ByVal userState As Object)
            If (Me.UpdateUserOptionsOperationCompleted Is Nothing) Then
                Me.UpdateUserOptionsOperationCompleted = AddressOf Me.OnUpdateUserOptionsOperationCompleted
            End If
            ' The array order matches the blocking UpdateUserOptions.
            Me.InvokeAsync("UpdateUserOptions", New Object() {UserID, MenuAutoOpen, MenuAutoLock, MenuInitial}, Me.UpdateUserOptionsOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUserOptionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserOptionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises UpdateUserOptionsCompleted with the wrapped results.
                RaiseEvent UpdateUserOptionsCompleted(Me, New UpdateUserOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The buffer is sent as base64 text, which grows it by a third. A 300,000-byte image
        ''' becomes 400,000 characters in the request body. UserID is a String here but an Integer
        ''' in GetUserImage.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUserImage", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUserImage(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal buffer() As Byte, ByVal UserID As String) As String
            ' Both entries are matched by position: buffer first, then UserID.
            Dim results() As Object = Me.Invoke("UpdateUserImage", New Object() {buffer, UserID})
            ' The reply String is returned as received.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateUserImageAsync(ByVal buffer() As Byte, ByVal UserID As String)
            ' This forwards with Nothing as the state. The buffer is referenced by the request
            ' array until the call completes.
            Me.UpdateUserImageAsync(buffer, UserID, Nothing)
        End Sub
        
        Public Overloads Sub UpdateUserImageAsync(ByVal buffer() As Byte, ByVal UserID As String, ByVal userState As Object)
            If (Me.UpdateUserImageOperationCompleted Is Nothing) Then
                Me.UpdateUserImageOperationCompleted = AddressOf Me.OnUpdateUserImageOperationCompleted
            End If
            ' The order here must stay buffer then UserID. The byte array is encoded to base64
            ' when the request is written.
            Me.InvokeAsync("UpdateUserImage", New Object() {buffer, UserID}, Me.UpdateUserImageOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUserImageOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserImageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event carries the service's reply, not the uploaded bytes.
                RaiseEvent UpdateUserImageCompleted(Me, New UpdateUserImageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The image arrives as base64 in the response and is decoded into bytes before it is
        ''' returned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUserImage", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUserImage(ByVal UserID As Integer) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Example: GetUserImage(42) sends the Integer 42, while UpdateUserImage expects the
            ' same user as the String "42".
            Dim results() As Object = Me.Invoke("GetUserImage", New Object() {UserID})
            ' CType passes Nothing through unchanged, so the result can be Nothing as well as an
            ' empty array.
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub GetUserImageAsync(ByVal UserID As Integer)
            ' This forwards with Nothing as the state.
            Me.GetUserImageAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub GetUserImageAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.GetUserImageOperationCompleted Is Nothing) Then
                Me.GetUserImageOperationCompleted = AddressOf Me.OnGetUserImageOperationCompleted
            End If
            ' Only the UserID Integer is sent.
            Me.InvokeAsync("GetUserImage", New Object() {UserID}, Me.GetUserImageOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUserImageOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetUserImageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The decoded bytes reach handlers inside GetUserImageCompletedEventArgs and may
                ' be Nothing.
                RaiseEvent GetUserImageCompleted(Me, New GetUserImageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The signature is returned as a single String; its format is decided by the service.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUserFirma", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUserFirma(ByVal UserID As Integer) As String
            ' Example: GetUserFirma(42) sends UserID 42.
            Dim results() As Object = Me.Invoke("GetUserFirma", New Object() {UserID})
            ' A missing element yields Nothing rather than an exception.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetUserFirmaAsync(ByVal UserID As Integer)
            ' This forwards with Nothing as the state.
            Me.GetUserFirmaAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub GetUserFirmaAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.GetUserFirmaOperationCompleted Is Nothing) Then
                Me.GetUserFirmaOperationCompleted = AddressOf Me.OnGetUserFirmaOperationCompleted
            End If
            ' The request holds only UserID.
            Me.InvokeAsync("GetUserFirma", New Object() {UserID}, Me.GetUserFirmaOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUserFirmaOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetUserFirmaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises GetUserFirmaCompleted with the wrapped results.
                RaiseEvent GetUserFirmaCompleted(Me, New GetUserFirmaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes the same single UserID as GetUserFirma but returns a table rather than a
        ''' String.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetFirmaOption", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFirmaOption(ByVal UserID As Integer) As System.Data.DataTable
            ' Example: GetFirmaOption(42) sends UserID 42.
            Dim results() As Object = Me.Invoke("GetFirmaOption", New Object() {UserID})
            ' A missing table is returned as Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub GetFirmaOptionAsync(ByVal UserID As Integer)
            ' This forwards with Nothing as the state.
            Me.GetFirmaOptionAsync(UserID, Nothing)
        End Sub
        
        Public Overloads Sub GetFirmaOptionAsync(ByVal UserID As Integer, ByVal userState As Object)
            If (Me.GetFirmaOptionOperationCompleted Is Nothing) Then
                Me.GetFirmaOptionOperationCompleted = AddressOf Me.OnGetFirmaOptionOperationCompleted
            End If
            ' The request holds only UserID.
            Me.InvokeAsync("GetFirmaOption", New Object() {UserID}, Me.GetFirmaOptionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetFirmaOptionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetFirmaOptionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises GetFirmaOptionCompleted.
                RaiseEvent GetFirmaOptionCompleted(Me, New GetFirmaOptionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UpdateUserFirma and InsertUserFirma take identical parameters and differ only in the
        ''' operation invoked. ChkNew and ChkRisp are adjacent Integers, so their order is not
        ''' checked by the compiler.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUserFirma", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUserFirma(ByVal UserID As Integer, ByVal Firma As String, ByVal ChkNew As Integer, ByVal ChkRisp As Integer) As String
            ' Example: UpdateUserFirma(42, text, 1, 0) sends ChkNew 1 and ChkRisp 0. The Firma
            ' String is XML-escaped on the way out.
            Dim results() As Object = Me.Invoke("UpdateUserFirma", New Object() {UserID, Firma, ChkNew, ChkRisp})
            ' The reply String is returned unchanged.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateUserFirmaAsync(ByVal UserID As Integer, ByVal Firma As String, ByVal ChkNew As Integer, ByVal ChkRisp As Integer)
            ' This forwards with Nothing as the state.
            Me.UpdateUserFirmaAsync(UserID, Firma, ChkNew, ChkRisp, Nothing)
        End Sub
        
        Public Overloads Sub UpdateUserFirmaAsync(ByVal UserID As Integer, ByVal Firma As String, ByVal ChkNew As Integer, ByVal ChkRisp As Integer, ByVal userState As Object)
            If (Me.UpdateUserFirmaOperationCompleted Is Nothing) Then
                Me.UpdateUserFirmaOperationCompleted = AddressOf Me.OnUpdateUserFirmaOperationCompleted
            End If
            ' The order is UserID, Firma, ChkNew, ChkRisp, as in the blocking form.
            Me.InvokeAsync("UpdateUserFirma", New Object() {UserID, Firma, ChkNew, ChkRisp}, Me.UpdateUserFirmaOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUserFirmaOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateUserFirmaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises UpdateUserFirmaCompleted. InsertUserFirma results never arrive here.
                RaiseEvent UpdateUserFirmaCompleted(Me, New UpdateUserFirmaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameters are identical to UpdateUserFirma. Only the action and the operation name
        ''' differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/InsertUserFirma", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertUserFirma(ByVal UserID As Integer, ByVal Firma As String, ByVal ChkNew As Integer, ByVal ChkRisp As Integer) As String
            ' Example: InsertUserFirma(42, text, 1, 0) sends the same four elements as the update
            ' call, to the InsertUserFirma operation.
            Dim results() As Object = Me.Invoke("InsertUserFirma", New Object() {UserID, Firma, ChkNew, ChkRisp})
            ' The reply String is returned unchanged, or Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub InsertUserFirmaAsync(ByVal UserID As Integer, ByVal Firma As String, ByVal ChkNew As Integer, ByVal ChkRisp As Integer)
            ' This forwards with Nothing as the state.
            Me.InsertUserFirmaAsync(UserID, Firma, ChkNew, ChkRisp, Nothing)
        End Sub
        
        Public Overloads Sub InsertUserFirmaAsync(ByVal UserID As Integer, ByVal Firma As String, ByVal ChkNew As Integer, ByVal ChkRisp As Integer, ByVal userState As Object)
            If (Me.InsertUserFirmaOperationCompleted Is Nothing) Then
                Me.InsertUserFirmaOperationCompleted = AddressOf Me.OnInsertUserFirmaOperationCompleted
            End If
            ' The array order matches the blocking InsertUserFirma.
            Me.InvokeAsync("InsertUserFirma", New Object() {UserID, Firma, ChkNew, ChkRisp}, Me.InsertUserFirmaOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsertUserFirmaOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertUserFirmaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises InsertUserFirmaCompleted with the wrapped results.
                RaiseEvent InsertUserFirmaCompleted(Me, New InsertUserFirmaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The result is bytes decoded from base64, not a DataTable. Interpreting them, and the
        ''' meaning of FormatoSQL, is left to the caller and the service.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getUserByDomainXML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getUserByDomainXML(ByVal ID_Dominio As Integer, ByVal FormatoSQL As Integer) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Example: getUserByDomainXML(3, 1) sends ID_Dominio 3 and FormatoSQL 1. Both are
            ' Integers, so their order is not checked by the compiler.
            Dim results() As Object = Me.Invoke("getUserByDomainXML", New Object() {ID_Dominio, FormatoSQL})
            ' As with GetUserImage, a missing value comes back as Nothing.
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub getUserByDomainXMLAsync(ByVal ID_Dominio As Integer, ByVal FormatoSQL As Integer)
            ' This forwards with Nothing as the state.
            Me.getUserByDomainXMLAsync(ID_Dominio, FormatoSQL, Nothing)
        End Sub
        
        Public Overloads Sub getUserByDomainXMLAsync(ByVal ID_Dominio As Integer, ByVal FormatoSQL As Integer, ByVal userState As Object)
            If (Me.getUserByDomainXMLOperationCompleted Is Nothing) Then
                Me.getUserByDomainXMLOperationCompleted = AddressOf Me.OngetUserByDomainXMLOperationCompleted
            End If
            ' The order is ID_Dominio then FormatoSQL, matching the blocking form.
            Me.InvokeAsync("getUserByDomainXML", New Object() {ID_Dominio, FormatoSQL}, Me.getUserByDomainXMLOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUserByDomainXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserByDomainXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The bytes reach handlers inside getUserByDomainXMLCompletedEventArgs.
                RaiseEvent getUserByDomainXMLCompleted(Me, New getUserByDomainXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDomains", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDomains() As System.Data.DataTable
            ' GetDomains sends an empty wrapper element, since it takes no parameters.
            Dim results() As Object = Me.Invoke("GetDomains", New Object(-1) {})
            ' A missing table is returned as Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub GetDomainsAsync()
            ' This forwards with Nothing as the state.
            Me.GetDomainsAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetDomainsAsync(ByVal userState As Object)
            If (Me.GetDomainsOperationCompleted Is Nothing) Then
                Me.GetDomainsOperationCompleted = AddressOf Me.OnGetDomainsOperationCompleted
            End If
            ' The empty argument array matches the parameterless GetDomains.
            Me.InvokeAsync("GetDomains", New Object(-1) {}, Me.GetDomainsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDomainsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDomainsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises GetDomainsCompleted with the wrapped results.
                RaiseEvent GetDomainsCompleted(Me, New GetDomainsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter is spelled idDominio here, unlike ID_Dominio in other operations. It is
        ''' the element name this operation expects.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetActiveUserByDomain", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetActiveUserByDomain(ByVal idDominio As Integer) As System.Data.DataTable
            ' Example: GetActiveUserByDomain(3) sends an idDominio element with the text 3.
            Dim results() As Object = Me.Invoke("GetActiveUserByDomain", New Object() {idDominio})
            ' A missing table becomes Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub GetActiveUserByDomainAsync(ByVal idDominio As Integer)
            ' This forwards with Nothing as the state.
            Me.GetActiveUserByDomainAsync(idDominio, Nothing)
        End Sub
        
        Public Overloads Sub GetActiveUserByDomainAsync(ByVal idDominio As Integer, ByVal userState As Object)
            If (Me.GetActiveUserByDomainOperationCompleted Is Nothing) Then
                Me.GetActiveUserByDomainOperationCompleted = AddressOf Me.OnGetActiveUserByDomainOperationCompleted
            End If
            ' The request holds only idDominio.
            Me.InvokeAsync("GetActiveUserByDomain", New Object() {idDominio}, Me.GetActiveUserByDomainOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetActiveUserByDomainOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetActiveUserByDomainCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises GetActiveUserByDomainCompleted.
                RaiseEvent GetActiveUserByDomainCompleted(Me, New GetActiveUserByDomainCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The spelling idGruppo is the element name this operation expects.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUsersByGroupId", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUsersByGroupId(ByVal idGruppo As Integer) As System.Data.DataTable
            ' Example: GetUsersByGroupId(17) sends idGruppo 17.
            Dim results() As Object = Me.Invoke("GetUsersByGroupId", New Object() {idGruppo})
            ' A missing table becomes Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub GetUsersByGroupIdAsync(ByVal idGruppo As Integer)
            ' This forwards with Nothing as the state.
            Me.GetUsersByGroupIdAsync(idGruppo, Nothing)
        End Sub
        
        Public Overloads Sub GetUsersByGroupIdAsync(ByVal idGruppo As Integer, ByVal userState As Object)
            If (Me.GetUsersByGroupIdOperationCompleted Is Nothing) Then
                Me.GetUsersByGroupIdOperationCompleted = AddressOf Me.OnGetUsersByGroupIdOperationCompleted
            End If
            ' The request holds only idGruppo.
            Me.InvokeAsync("GetUsersByGroupId", New Object() {idGruppo}, Me.GetUsersByGroupIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUsersByGroupIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetUsersByGroupIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises GetUsersByGroupIdCompleted with the wrapped results.
                RaiseEvent GetUsersByGroupIdCompleted(Me, New GetUsersByGroupIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Login and Email are both Strings sent by position, so swapping them compiles and sends
        ''' each under the other's element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUserByLoginAndEmail", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUserByLoginAndEmail(ByVal Login As String, ByVal Email As String) As System.Data.DataTable
            ' Example: GetUserByLoginAndEmail("jdoe", "j@x") sends Login jdoe and Email j@x.
            ' Reversing the two Strings compiles and queries with the values swapped.
            Dim results() As Object = Me.Invoke("GetUserByLoginAndEmail", New Object() {Login, Email})
            ' A missing table is returned as Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub GetUserByLoginAndEmailAsync(ByVal Login As String, ByVal Email As String)
            ' This forwards with Nothing as the state.
            Me.GetUserByLoginAndEmailAsync(Login, Email, Nothing)
        End Sub
        
        Public Overloads Sub GetUserByLoginAndEmailAsync(ByVal Login As String, ByVal Email As String, ByVal userState As Object)
            If (Me.GetUserByLoginAndEmailOperationCompleted Is Nothing) Then
                Me.GetUserByLoginAndEmailOperationCompleted = AddressOf Me.OnGetUserByLoginAndEmailOperationCompleted
            End If
            ' The order is Login then Email, as in the blocking form.
            Me.InvokeAsync("GetUserByLoginAndEmail", New Object() {Login, Email}, Me.GetUserByLoginAndEmailOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUserByLoginAndEmailOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetUserByLoginAndEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' This raises GetUserByLoginAndEmailCompleted. Neither String that was sent is
                ' part of the arguments.
                RaiseEvent GetUserByLoginAndEmailCompleted(Me, New GetUserByLoginAndEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This cancels the pending call that was started with this userState. Shadows only hides
        ''' the base member for references of this type; both paths reach the same base method.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' A call started with Nothing as its state cannot be picked out by a state here, so
            ' only calls given a non-null userState can be targeted individually.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' The constructor and the Url setter both call this, and it decides only whether an
        ''' address is localhost with a port of 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing or empty address is treated as not local, and no parsing is attempted.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' Returning False here keeps the credential switch in the Url setter from firing
                ' and sends the constructor down its explicit branch.
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed string.
            ' Callers of the constructor and of the Url setter then see that exception rather than
            ' a False result.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri.Port supplies the scheme's default when no port is written. With http, localhost
            ' without a port gives port 80, which fails this test. Localhost on port 8080 passes.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' A remote host, or localhost on port 1023 or below, ends here.
            Return false
        End Function
    End Class
    
End Namespace
