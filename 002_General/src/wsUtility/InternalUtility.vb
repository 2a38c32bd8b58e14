' Wraps a SOAP web service in a client class: each remote operation is offered as a blocking
' function and as two event-based asynchronous overloads. A blocking call hands the operation name
' and an ordered argument array to the inherited Invoke, which sends a document/literal wrapped
' request, waits for the reply and returns the decoded values; element 0 is then cast to the
' declared result type. An asynchronous call creates its completion callback on first use and
' keeps it in a field, then passes it with the caller's userState to InvokeAsync. That callback
' later wraps the outcome in a typed event-args object and raises the matching Completed event.
' The endpoint is read from application settings at construction. The shadowed Url and
' UseDefaultCredentials properties share one flag, so default credentials the constructor turned
' on for a localhost endpoint are turned off again when the endpoint moves elsewhere, unless the
' caller chose the credentials.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsUtility
    
    ''' <summary>
    ''' Every operation below uses this same namespace for its SOAP action and its request and
    ''' response wrapper elements, so a change here has to be repeated on each operation attribute.
    ''' DebuggerStepThrough makes the debugger step over this class's members, so a breakpoint set
    ''' inside them is needed to stop there. The designer category makes Visual Studio open the type
    ''' as code instead of in a visual designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="InternalUtilitySoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class InternalUtility
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion callback for the Version operation. It stays Nothing until
        ''' VersionAsync first runs; that call points it at OnVersionOperationCompleted, and every
        ''' later call reuses the same delegate. Overlapping Version calls therefore share one
        ''' callback and can be told apart only by their userState. Each OperationCompleted field
        ''' below follows this rule for its own operation, so a client used only synchronously never
        ''' allocates any of them.
        ''' </summary>
        Private VersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getCAPOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getProvincieOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getLocalitaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getInfoOwnerDomainOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getIsEstesaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getChiaviTabellaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetReturnFullTextOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getKeyFullTextOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getTipiDatoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getTipiDatoScalareOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getParTipiDatoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getTipoVisuaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getHelpInfoForFieldOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getSingleInfoFieldOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getFieldDetailInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getFieldForSheetByModulesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getFieldForSheetByModulesForFiltersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAllFieldForSheetByModulesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAttribMatrDetailInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAttribMatrInfoByModuleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAttribMatrInfoByPadreOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAttribMatrInfoByCodiceFiglioOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAttribTabInfoByModuleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getColumnIdByNameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetColumnInfoByModuleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetColumnInfoByFieldnameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAttribTabDetailInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getFieldDetailInfoMAttribOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getAliasFieldInfoForFilterOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getColumnInfoByIdAndTableOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getSpecialFieldOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getColumnInfoByIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SearchCampiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetNewCodiceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getFieldInfoFromCodiceCampoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getRelationTableOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Last of the cached callbacks. Adding a new operation means adding a field like this one,
        ''' an event, a handler and both Async overloads, all wired to the same operation name
        ''' string.
        ''' </summary>
        Private getTablesByModuloOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set to False only when the constructor itself turned on default credentials for a
        ''' localhost endpoint, the one case the Url setter may undo. It becomes True when the
        ''' constructor finds a non-local endpoint, and again whenever a caller assigns
        ''' UseDefaultCredentials through this class.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor has to run before anything else, because the Url assignment on
            ' the next line goes through the shadowed setter, which reads MyBase.Url and calls
            ' IsLocalFileSystemWebService.
            MyBase.New
            ' The endpoint comes from the application setting named here, so pointing the client
            ' at another server means changing configuration, not code. If the setting does not
            ' parse as an absolute URI, System.Uri throws inside IsLocalFileSystemWebService below
            ' and the constructor fails.
            Me.Url = My.MySettings.Default.General_wsUtility_InternalUtility
            ' Example: a localhost URL on port 8080 passes the test, while the same host on the
            ' default HTTP port 80 does not, because the test needs a port of 1024 or more.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which also sets the flag to True. The
                ' next line has to come after it and reset the flag; without that reset, a later
                ' move to a remote Url would keep sending the process's default credentials.
                Me.UseDefaultCredentials = true
                ' Marks the credential choice as automatic, which is what lets the Url setter
                ' reverse it later.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint the base credential setting is left as it is and counts
                ' as explicit, so no later Url change touches it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows instead of overriding the base property. Only code holding an InternalUtility
        ''' reference reaches this setter. An assignment through a SoapHttpClientProtocol or
        ''' WebClientProtocol reference goes straight to the base property and skips the credential
        ''' adjustment.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current endpoint is local, the constructor
                ' and not a caller turned on default credentials, and the new endpoint is not
                ' local. Example: moving from localhost on port 8080 to a remote host clears
                ' default credentials, while moving to localhost on port 9000 keeps them. The test
                ' reads MyBase.Url, so it has to run before the assignment below replaces it.
                ' AndAlso stops early, so value is parsed only when the first two conditions are
                ' true.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False; writing through
                    ' Me.UseDefaultCredentials would record the switch-off as a caller's explicit
                    ' choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new endpoint takes effect for the next Invoke or InvokeAsync; calls already
                ' in flight keep the address they started with.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed so that every assignment made through this class records an explicit choice,
        ''' even one that sets the value it already had.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Set after the base write. From now on the Url setter never changes credentials,
                ' whichever endpoints follow.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event VersionCompleted As VersionCompletedEventHandler
        
        '''<remarks/>
        Public Event getCAPCompleted As getCAPCompletedEventHandler
        
        '''<remarks/>
        Public Event getProvincieCompleted As getProvincieCompletedEventHandler
        
        '''<remarks/>
        Public Event getLocalitaCompleted As getLocalitaCompletedEventHandler
        
        '''<remarks/>
        Public Event getInfoOwnerDomainCompleted As getInfoOwnerDomainCompletedEventHandler
        
        '''<remarks/>
        Public Event getIsEstesaCompleted As getIsEstesaCompletedEventHandler
        
        '''<remarks/>
        Public Event getChiaviTabellaCompleted As getChiaviTabellaCompletedEventHandler
        
        '''<remarks/>
        Public Event GetReturnFullTextCompleted As GetReturnFullTextCompletedEventHandler
        
        '''<remarks/>
        Public Event getKeyFullTextCompleted As getKeyFullTextCompletedEventHandler
        
        '''<remarks/>
        Public Event getTipiDatoCompleted As getTipiDatoCompletedEventHandler
        
        '''<remarks/>
        Public Event getTipiDatoScalareCompleted As getTipiDatoScalareCompletedEventHandler
        
        '''<remarks/>
        Public Event getParTipiDatoCompleted As getParTipiDatoCompletedEventHandler
        
        '''<remarks/>
        Public Event getTipoVisuaCompleted As getTipoVisuaCompletedEventHandler
        
        '''<remarks/>
        Public Event getHelpInfoForFieldCompleted As getHelpInfoForFieldCompletedEventHandler
        
        '''<remarks/>
        Public Event getSingleInfoFieldCompleted As getSingleInfoFieldCompletedEventHandler
        
        '''<remarks/>
        Public Event getFieldDetailInfoCompleted As getFieldDetailInfoCompletedEventHandler
        
        '''<remarks/>
        Public Event getFieldForSheetByModulesCompleted As getFieldForSheetByModulesCompletedEventHandler
        
        '''<remarks/>
        Public Event getFieldForSheetByModulesForFiltersCompleted As getFieldForSheetByModulesForFiltersCompletedEventHandler
        
        '''<remarks/>
        Public Event getAllFieldForSheetByModulesCompleted As getAllFieldForSheetByModulesCompletedEventHandler
        
        '''<remarks/>
        Public Event getAttribMatrDetailInfoCompleted As getAttribMatrDetailInfoCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAttribMatrInfoByModuleCompleted As GetAttribMatrInfoByModuleCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAttribMatrInfoByPadreCompleted As GetAttribMatrInfoByPadreCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAttribMatrInfoByCodiceFiglioCompleted As GetAttribMatrInfoByCodiceFiglioCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAttribTabInfoByModuleCompleted As GetAttribTabInfoByModuleCompletedEventHandler
        
        '''<remarks/>
        Public Event getColumnIdByNameCompleted As getColumnIdByNameCompletedEventHandler
        
        '''<remarks/>
        Public Event GetColumnInfoByModuleCompleted As GetColumnInfoByModuleCompletedEventHandler
        
        '''<remarks/>
        Public Event GetColumnInfoByFieldnameCompleted As GetColumnInfoByFieldnameCompletedEventHandler
        
        '''<remarks/>
        Public Event getAttribTabDetailInfoCompleted As getAttribTabDetailInfoCompletedEventHandler
        
        '''<remarks/>
        Public Event getFieldDetailInfoMAttribCompleted As getFieldDetailInfoMAttribCompletedEventHandler
        
        '''<remarks/>
        Public Event getAliasFieldInfoForFilterCompleted As getAliasFieldInfoForFilterCompletedEventHandler
        
        '''<remarks/>
        Public Event getColumnInfoByIdAndTableCompleted As getColumnInfoByIdAndTableCompletedEventHandler
        
        '''<remarks/>
        Public Event getSpecialFieldCompleted As getSpecialFieldCompletedEventHandler
        
        '''<remarks/>
        Public Event getColumnInfoByIDCompleted As getColumnInfoByIDCompletedEventHandler
        
        '''<remarks/>
        Public Event SearchCampiCompleted As SearchCampiCompletedEventHandler
        
        '''<remarks/>
        Public Event GetNewCodiceCompleted As GetNewCodiceCompletedEventHandler
        
        '''<remarks/>
        Public Event getFieldInfoFromCodiceCampoCompleted As getFieldInfoFromCodiceCampoCompletedEventHandler
        
        '''<remarks/>
        Public Event getRelationTableCompleted As getRelationTableCompletedEventHandler
        
        '''<remarks/>
        Public Event getTablesByModuloCompleted As getTablesByModuloCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Version", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Version() As String
            ' Invoke finds this operation's SOAP settings by the name passed, so the string must
            ' match the function name exactly. New Object(-1) {} is a zero-length argument array,
            ' because Version takes no parameters. The call blocks the calling thread until the
            ' reply arrives, and a SOAP fault or transport failure surfaces here as an exception
            ' instead of a return value.
            Dim results() As Object = Me.Invoke("Version", New Object(-1) {})
            ' Element 0 of the decoded reply holds the operation's return value, converted here to
            ' the declared String type.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub VersionAsync()
            ' With Nothing as userState, the Completed handler cannot tell overlapping calls made
            ' through this overload apart by their state.
            Me.VersionAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub VersionAsync(ByVal userState As Object)
            ' The delegate is built on the first call and kept in the field, so later calls reuse
            ' it instead of allocating another.
            If (Me.VersionOperationCompleted Is Nothing) Then
                Me.VersionOperationCompleted = AddressOf Me.OnVersionOperationCompleted
            End If
            ' InvokeAsync returns at once and the reply is processed in the background. The
            ' callback is posted through the synchronization context that was current when this
            ' call was made, so a call started on a Windows Forms or WPF UI thread raises
            ' VersionCompleted back on that thread.
            Me.InvokeAsync("Version", New Object(-1) {}, Me.VersionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the state object that InvokeAsync posts; the cast on the next lines assumes it
        ''' is an InvokeCompletedEventArgs and fails otherwise.
        ''' </summary>
        Private Sub OnVersionOperationCompleted(ByVal arg As Object)
            ' VersionCompletedEvent is the hidden delegate field that Visual Basic creates for the
            ' VersionCompleted event. Testing it avoids building event args when no handler is
            ' attached, and in that case the outcome, errors included, is simply dropped.
            If (Not (Me.VersionCompletedEvent) Is Nothing) Then
                ' On the asynchronous path the results, any error and the cancel flag arrive in
                ' this object, so a failed call never throws from VersionAsync itself.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event is raised for failed and cancelled calls too, carrying the Error or
                ' the Cancelled flag with it; the whole Results array is handed over, not just
                ' element 0.
                RaiseEvent VersionCompleted(Me, New VersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getCAP", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getCAP(ByVal Localita As String) As System.Data.DataTable
            ' Localita is the only element of the argument array. In wrapped literal style it is
            ' written as a child element named after the parameter, so renaming the Visual Basic
            ' parameter changes the request the service receives.
            Dim results() As Object = Me.Invoke("getCAP", New Object() {Localita})
            ' The reply is read back into a DataTable with its schema and rows; CType throws
            ' InvalidCastException if element 0 holds anything else.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getCAPAsync(ByVal Localita As String)
            ' Forwards with Nothing as userState, so a caller who needs to cancel or match this
            ' call must use the two-argument overload.
            Me.getCAPAsync(Localita, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getCAPAsync(ByVal Localita As String, ByVal userState As Object)
            If (Me.getCAPOperationCompleted Is Nothing) Then
                Me.getCAPOperationCompleted = AddressOf Me.OngetCAPOperationCompleted
            End If
            ' The argument array is built here, so reassigning the caller's Localita variable
            ' after this line has no effect on the request already sent.
            Me.InvokeAsync("getCAP", New Object() {Localita}, Me.getCAPOperationCompleted, userState)
        End Sub
        
        Private Sub OngetCAPOperationCompleted(ByVal arg As Object)
            If (Not (Me.getCAPCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getCAPCompleted with args that carry the DataTable reply inside Results,
                ' plus the error, cancel flag and userState of this call.
                RaiseEvent getCAPCompleted(Me, New getCAPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getProvincie", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getProvincie(ByVal Localita As String) As System.Data.DataTable
            ' Same single-string shape as getCAP; only the operation name string decides which
            ' remote operation runs, so a copied method that kept the old name would call getCAP
            ' without any error.
            Dim results() As Object = Me.Invoke("getProvincie", New Object() {Localita})
            ' Element 0 is cast to DataTable in the same way as in getCAP.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getProvincieAsync(ByVal Localita As String)
            ' Forwards with Nothing as userState.
            Me.getProvincieAsync(Localita, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getProvincieAsync(ByVal Localita As String, ByVal userState As Object)
            If (Me.getProvincieOperationCompleted Is Nothing) Then
                Me.getProvincieOperationCompleted = AddressOf Me.OngetProvincieOperationCompleted
            End If
            ' The localita value is sent exactly as given; no check on it is made on this side.
            Me.InvokeAsync("getProvincie", New Object() {Localita}, Me.getProvincieOperationCompleted, userState)
        End Sub
        
        Private Sub OngetProvincieOperationCompleted(ByVal arg As Object)
            If (Not (Me.getProvincieCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Each handler raises only its own event, so a getProvincieCompleted subscriber
                ' never sees getCAP replies even when both are in flight.
                RaiseEvent getProvincieCompleted(Me, New getProvincieCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getLocalita", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getLocalita() As System.Data.DataTable
            ' Takes no arguments, so the request is an empty getLocalita wrapper element and the
            ' whole answer comes from the service.
            Dim results() As Object = Me.Invoke("getLocalita", New Object(-1) {})
            ' The DataTable returned is a fresh object for each call; changes made to it stay
            ' local and are not sent back to the service.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getLocalitaAsync()
            Me.getLocalitaAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getLocalitaAsync(ByVal userState As Object)
            If (Me.getLocalitaOperationCompleted Is Nothing) Then
                Me.getLocalitaOperationCompleted = AddressOf Me.OngetLocalitaOperationCompleted
            End If
            ' An empty argument array, as for the synchronous call; the userState is carried
            ' through unchanged to the event args.
            Me.InvokeAsync("getLocalita", New Object(-1) {}, Me.getLocalitaOperationCompleted, userState)
        End Sub
        
        Private Sub OngetLocalitaOperationCompleted(ByVal arg As Object)
            If (Not (Me.getLocalitaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Subscribers read the table from the typed args, which receive the whole Results
                ' array.
                RaiseEvent getLocalitaCompleted(Me, New getLocalitaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getInfoOwnerDomain", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getInfoOwnerDomain(ByVal CodConto As String, ByVal User_SID As String) As Boolean
            ' Two arguments, sent in array order. Positions map onto the parameters, so swapping
            ' CodConto and User_SID in this array would send each value under the other's element
            ' name with no error raised here.
            Dim results() As Object = Me.Invoke("getInfoOwnerDomain", New Object() {CodConto, User_SID})
            ' The Boolean result is unboxed from element 0; if the reply held anything that is not
            ' a Boolean, CType would throw.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getInfoOwnerDomainAsync(ByVal CodConto As String, ByVal User_SID As String)
            ' Forwards both strings in the same order together with a Nothing userState.
            Me.getInfoOwnerDomainAsync(CodConto, User_SID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getInfoOwnerDomainAsync(ByVal CodConto As String, ByVal User_SID As String, ByVal userState As Object)
            If (Me.getInfoOwnerDomainOperationCompleted Is Nothing) Then
                Me.getInfoOwnerDomainOperationCompleted = AddressOf Me.OngetInfoOwnerDomainOperationCompleted
            End If
            ' The asynchronous request uses the same ordered pair as the synchronous call; the two
            ' must stay in step if a parameter is added.
            Me.InvokeAsync("getInfoOwnerDomain", New Object() {CodConto, User_SID}, Me.getInfoOwnerDomainOperationCompleted, userState)
        End Sub
        
        Private Sub OngetInfoOwnerDomainOperationCompleted(ByVal arg As Object)
            If (Not (Me.getInfoOwnerDomainCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Boolean answer reaches subscribers only inside the event args, so code that
                ' needs it at once has to use the synchronous function instead.
                RaiseEvent getInfoOwnerDomainCompleted(Me, New getInfoOwnerDomainCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getIsEstesa", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getIsEstesa(ByVal NomeTabella As String) As Boolean
            ' No check on NomeTabella is made here; whatever string the caller passes is written
            ' into the request.
            Dim results() As Object = Me.Invoke("getIsEstesa", New Object() {NomeTabella})
            ' The answer is unboxed as a Boolean in the same way as in getInfoOwnerDomain.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getIsEstesaAsync(ByVal NomeTabella As String)
            ' Forwards with Nothing as userState.
            Me.getIsEstesaAsync(NomeTabella, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getIsEstesaAsync(ByVal NomeTabella As String, ByVal userState As Object)
            If (Me.getIsEstesaOperationCompleted Is Nothing) Then
                Me.getIsEstesaOperationCompleted = AddressOf Me.OngetIsEstesaOperationCompleted
            End If
            ' Overlapping getIsEstesaAsync calls share the cached callback; giving each one its
            ' own userState object lets the handler match replies to the table names asked about.
            Me.InvokeAsync("getIsEstesa", New Object() {NomeTabella}, Me.getIsEstesaOperationCompleted, userState)
        End Sub
        
        Private Sub OngetIsEstesaOperationCompleted(ByVal arg As Object)
            If (Not (Me.getIsEstesaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getIsEstesaCompleted with the outcome of one call; one event is raised
                ' for each InvokeAsync that completes.
                RaiseEvent getIsEstesaCompleted(Me, New getIsEstesaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getChiaviTabella", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getChiaviTabella(ByVal NomeTabella As String) As String
            ' Takes the same single table-name argument as getIsEstesa but returns text instead of
            ' a flag.
            Dim results() As Object = Me.Invoke("getChiaviTabella", New Object() {NomeTabella})
            ' String result, cast from element 0 in the same way as in Version.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getChiaviTabellaAsync(ByVal NomeTabella As String)
            ' Forwards with Nothing as userState.
            Me.getChiaviTabellaAsync(NomeTabella, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getChiaviTabellaAsync(ByVal NomeTabella As String, ByVal userState As Object)
            If (Me.getChiaviTabellaOperationCompleted Is Nothing) Then
                Me.getChiaviTabellaOperationCompleted = AddressOf Me.OngetChiaviTabellaOperationCompleted
            End If
            ' The table name is boxed into a one-element array in the same way as for the
            ' synchronous call.
            Me.InvokeAsync("getChiaviTabella", New Object() {NomeTabella}, Me.getChiaviTabellaOperationCompleted, userState)
        End Sub
        
        Private Sub OngetChiaviTabellaOperationCompleted(ByVal arg As Object)
            If (Not (Me.getChiaviTabellaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Subscribers receive the text inside the typed args, not as a return value.
                RaiseEvent getChiaviTabellaCompleted(Me, New getChiaviTabellaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetReturnFullText", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetReturnFullText(ByVal NomeTabella As String) As String
            ' The operation name begins with a capital G, unlike most of its neighbours. XML names
            ' are case-sensitive, so this string, the SOAP action and the wrapper element must all
            ' keep this exact case.
            Dim results() As Object = Me.Invoke("GetReturnFullText", New Object() {NomeTabella})
            ' The reply text is cast to String from element 0.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetReturnFullTextAsync(ByVal NomeTabella As String)
            ' Forwards with Nothing as userState.
            Me.GetReturnFullTextAsync(NomeTabella, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetReturnFullTextAsync(ByVal NomeTabella As String, ByVal userState As Object)
            ' The cached field and the handler both keep the capital G, matching the operation
            ' name above.
            If (Me.GetReturnFullTextOperationCompleted Is Nothing) Then
                Me.GetReturnFullTextOperationCompleted = AddressOf Me.OnGetReturnFullTextOperationCompleted
            End If
            Me.InvokeAsync("GetReturnFullText", New Object() {NomeTabella}, Me.GetReturnFullTextOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetReturnFullTextOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetReturnFullTextCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetReturnFullTextCompleted with the whole outcome, including any error
                ' from the remote call.
                RaiseEvent GetReturnFullTextCompleted(Me, New GetReturnFullTextCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getKeyFullText", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getKeyFullText(ByVal NomeTabella As String) As String
            ' Same request shape as GetReturnFullText, with a single table name; only the
            ' operation name string differs.
            Dim results() As Object = Me.Invoke("getKeyFullText", New Object() {NomeTabella})
            ' String result read from element 0.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getKeyFullTextAsync(ByVal NomeTabella As String)
            ' Forwards with Nothing as userState.
            Me.getKeyFullTextAsync(NomeTabella, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getKeyFullTextAsync(ByVal NomeTabella As String, ByVal userState As Object)
            If (Me.getKeyFullTextOperationCompleted Is Nothing) Then
                Me.getKeyFullTextOperationCompleted = AddressOf Me.OngetKeyFullTextOperationCompleted
            End If
            ' The request goes out in the background; the caller continues straight away and
            ' receives the text through getKeyFullTextCompleted.
            Me.InvokeAsync("getKeyFullText", New Object() {NomeTabella}, Me.getKeyFullTextOperationCompleted, userState)
        End Sub
        
        Private Sub OngetKeyFullTextOperationCompleted(ByVal arg As Object)
            If (Not (Me.getKeyFullTextCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Built from the posted InvokeCompletedEventArgs in the same way as the other
                ' handlers.
                RaiseEvent getKeyFullTextCompleted(Me, New getKeyFullTextCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getTipiDato", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getTipiDato() As System.Data.DataTable
            ' A parameterless operation, so the empty argument array matches an empty request
            ' wrapper.
            Dim results() As Object = Me.Invoke("getTipiDato", New Object(-1) {})
            ' The reply becomes a DataTable; an empty table and a reply without a table are
            ' different cases for the caller to handle.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getTipiDatoAsync()
            ' Forwards with Nothing as userState.
            Me.getTipiDatoAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getTipiDatoAsync(ByVal userState As Object)
            If (Me.getTipiDatoOperationCompleted Is Nothing) Then
                Me.getTipiDatoOperationCompleted = AddressOf Me.OngetTipiDatoOperationCompleted
            End If
            ' Uses the same empty argument array as the synchronous call.
            Me.InvokeAsync("getTipiDato", New Object(-1) {}, Me.getTipiDatoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetTipiDatoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getTipiDatoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getTipiDatoCompleted once for this call's outcome.
                RaiseEvent getTipiDatoCompleted(Me, New getTipiDatoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getTipiDatoScalare", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getTipiDatoScalare() As System.Data.DataTable
            ' Another parameterless DataTable operation; it differs from getTipiDato only in the
            ' operation name sent.
            Dim results() As Object = Me.Invoke("getTipiDatoScalare", New Object(-1) {})
            ' Element 0 is cast to DataTable.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getTipiDatoScalareAsync()
            ' Forwards with Nothing as userState.
            Me.getTipiDatoScalareAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getTipiDatoScalareAsync(ByVal userState As Object)
            If (Me.getTipiDatoScalareOperationCompleted Is Nothing) Then
                Me.getTipiDatoScalareOperationCompleted = AddressOf Me.OngetTipiDatoScalareOperationCompleted
            End If
            ' Started in the background; the caller is told through getTipiDatoScalareCompleted.
            Me.InvokeAsync("getTipiDatoScalare", New Object(-1) {}, Me.getTipiDatoScalareOperationCompleted, userState)
        End Sub
        
        Private Sub OngetTipiDatoScalareOperationCompleted(ByVal arg As Object)
            If (Not (Me.getTipiDatoScalareCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args receive the whole Results array; element 0 inside it is the
                ' table.
                RaiseEvent getTipiDatoScalareCompleted(Me, New getTipiDatoScalareCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getParTipiDato", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getParTipiDato(ByVal Valore As String) As System.Data.DataTable
            ' Valore is the only argument and is written under an element named after the
            ' parameter.
            Dim results() As Object = Me.Invoke("getParTipiDato", New Object() {Valore})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getParTipiDatoAsync(ByVal Valore As String)
            ' Forwards with Nothing as userState.
            Me.getParTipiDatoAsync(Valore, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getParTipiDatoAsync(ByVal Valore As String, ByVal userState As Object)
            If (Me.getParTipiDatoOperationCompleted Is Nothing) Then
                Me.getParTipiDatoOperationCompleted = AddressOf Me.OngetParTipiDatoOperationCompleted
            End If
            ' The Valore string is fixed into the request when this line runs.
            Me.InvokeAsync("getParTipiDato", New Object() {Valore}, Me.getParTipiDatoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetParTipiDatoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getParTipiDatoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getParTipiDatoCompleted; a handler that starts another call from inside
                ' the event just reuses the cached callback.
                RaiseEvent getParTipiDatoCompleted(Me, New getParTipiDatoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getTipoVisua", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getTipoVisua() As System.Data.DataTable
            ' Parameterless; the request carries only the operation's wrapper element.
            Dim results() As Object = Me.Invoke("getTipoVisua", New Object(-1) {})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getTipoVisuaAsync()
            ' Forwards with Nothing as userState.
            Me.getTipoVisuaAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getTipoVisuaAsync(ByVal userState As Object)
            If (Me.getTipoVisuaOperationCompleted Is Nothing) Then
                Me.getTipoVisuaOperationCompleted = AddressOf Me.OngetTipoVisuaOperationCompleted
            End If
            ' Zero-length argument array, matching the synchronous call.
            Me.InvokeAsync("getTipoVisua", New Object(-1) {}, Me.getTipoVisuaOperationCompleted, userState)
        End Sub
        
        Private Sub OngetTipoVisuaOperationCompleted(ByVal arg As Object)
            If (Not (Me.getTipoVisuaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getTipoVisuaCompleted with the outcome of this call.
                RaiseEvent getTipoVisuaCompleted(Me, New getTipoVisuaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getHelpInfoForField", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getHelpInfoForField(ByVal NomeCampo As String) As System.Data.DataTable
            ' NomeCampo is sent as the single argument element.
            Dim results() As Object = Me.Invoke("getHelpInfoForField", New Object() {NomeCampo})
            ' The table is cast from element 0; an unexpected type in the reply makes CType throw.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getHelpInfoForFieldAsync(ByVal NomeCampo As String)
            ' Forwards with Nothing as userState.
            Me.getHelpInfoForFieldAsync(NomeCampo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getHelpInfoForFieldAsync(ByVal NomeCampo As String, ByVal userState As Object)
            If (Me.getHelpInfoForFieldOperationCompleted Is Nothing) Then
                Me.getHelpInfoForFieldOperationCompleted = AddressOf Me.OngetHelpInfoForFieldOperationCompleted
            End If
            ' The field name is sent in the background, and the reply arrives through
            ' getHelpInfoForFieldCompleted.
            Me.InvokeAsync("getHelpInfoForField", New Object() {NomeCampo}, Me.getHelpInfoForFieldOperationCompleted, userState)
        End Sub
        
        Private Sub OngetHelpInfoForFieldOperationCompleted(ByVal arg As Object)
            If (Not (Me.getHelpInfoForFieldCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event for this call only; its userState tells overlapping field
                ' lookups apart.
                RaiseEvent getHelpInfoForFieldCompleted(Me, New getHelpInfoForFieldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getSingleInfoField", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getSingleInfoField(ByVal idCampo As Decimal) As System.Data.DataTable
            ' idCampo is a Decimal, boxed into the array and written as an XML decimal. Example: a
            ' value of 42 is sent as 42. A caller holding a Long or an Integer is widened to
            ' Decimal with no loss.
            Dim results() As Object = Me.Invoke("getSingleInfoField", New Object() {idCampo})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getSingleInfoFieldAsync(ByVal idCampo As Decimal)
            ' Forwards the Decimal unchanged with Nothing as userState.
            Me.getSingleInfoFieldAsync(idCampo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getSingleInfoFieldAsync(ByVal idCampo As Decimal, ByVal userState As Object)
            If (Me.getSingleInfoFieldOperationCompleted Is Nothing) Then
                Me.getSingleInfoFieldOperationCompleted = AddressOf Me.OngetSingleInfoFieldOperationCompleted
            End If
            ' The boxed Decimal is a copy, so changing the caller's variable afterwards does not
            ' alter the request in flight.
            Me.InvokeAsync("getSingleInfoField", New Object() {idCampo}, Me.getSingleInfoFieldOperationCompleted, userState)
        End Sub
        
        Private Sub OngetSingleInfoFieldOperationCompleted(ByVal arg As Object)
            If (Not (Me.getSingleInfoFieldCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getSingleInfoFieldCompleted with this call's outcome.
                RaiseEvent getSingleInfoFieldCompleted(Me, New getSingleInfoFieldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getFieldDetailInfo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getFieldDetailInfo(ByVal idColonna As Long, ByVal _module As String) As System.Data.DataTable
            ' Two arguments of different types, in this order: idColonna as a Long and then the
            ' module string. Example: idColonna 42 and a module of X are sent as two elements, in
            ' that order, under the operation wrapper.
            Dim results() As Object = Me.Invoke("getFieldDetailInfo", New Object() {idColonna, _module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getFieldDetailInfoAsync(ByVal idColonna As Long, ByVal _module As String)
            ' Forwards both arguments in the same order with Nothing as userState.
            Me.getFieldDetailInfoAsync(idColonna, _module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getFieldDetailInfoAsync(ByVal idColonna As Long, ByVal _module As String, ByVal userState As Object)
            If (Me.getFieldDetailInfoOperationCompleted Is Nothing) Then
                Me.getFieldDetailInfoOperationCompleted = AddressOf Me.OngetFieldDetailInfoOperationCompleted
            End If
            ' The asynchronous array matches the synchronous one element for element; if the two
            ' ever differed, the two paths would send different requests.
            Me.InvokeAsync("getFieldDetailInfo", New Object() {idColonna, _module}, Me.getFieldDetailInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetFieldDetailInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getFieldDetailInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getFieldDetailInfoCompleted with the outcome.
                RaiseEvent getFieldDetailInfoCompleted(Me, New getFieldDetailInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getFieldForSheetByModules", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getFieldForSheetByModules(ByVal _module As String) As System.Data.DataTable
            ' The module string is the only argument; its element name comes from the parameter
            ' name _module.
            Dim results() As Object = Me.Invoke("getFieldForSheetByModules", New Object() {_module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getFieldForSheetByModulesAsync(ByVal _module As String)
            ' Forwards with Nothing as userState.
            Me.getFieldForSheetByModulesAsync(_module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getFieldForSheetByModulesAsync(ByVal _module As String, ByVal userState As Object)
            If (Me.getFieldForSheetByModulesOperationCompleted Is Nothing) Then
                Me.getFieldForSheetByModulesOperationCompleted = AddressOf Me.OngetFieldForSheetByModulesOperationCompleted
            End If
            ' Sent in the background; the reply arrives through
            ' getFieldForSheetByModulesCompleted.
            Me.InvokeAsync("getFieldForSheetByModules", New Object() {_module}, Me.getFieldForSheetByModulesOperationCompleted, userState)
        End Sub
        
        Private Sub OngetFieldForSheetByModulesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getFieldForSheetByModulesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event for this one call.
                RaiseEvent getFieldForSheetByModulesCompleted(Me, New getFieldForSheetByModulesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getFieldForSheetByModulesForFilters", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getFieldForSheetByModulesForFilters(ByVal _module As String) As System.Data.DataTable
            ' Same single-module shape as getFieldForSheetByModules; only the operation name
            ' string tells the service which one to run.
            Dim results() As Object = Me.Invoke("getFieldForSheetByModulesForFilters", New Object() {_module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getFieldForSheetByModulesForFiltersAsync(ByVal _module As String)
            ' Forwards with Nothing as userState.
            Me.getFieldForSheetByModulesForFiltersAsync(_module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getFieldForSheetByModulesForFiltersAsync(ByVal _module As String, ByVal userState As Object)
            If (Me.getFieldForSheetByModulesForFiltersOperationCompleted Is Nothing) Then
                Me.getFieldForSheetByModulesForFiltersOperationCompleted = AddressOf Me.OngetFieldForSheetByModulesForFiltersOperationCompleted
            End If
            ' Uses the same operation name string as the synchronous function; the two must stay
            ' identical.
            Me.InvokeAsync("getFieldForSheetByModulesForFilters", New Object() {_module}, Me.getFieldForSheetByModulesForFiltersOperationCompleted, userState)
        End Sub
        
        Private Sub OngetFieldForSheetByModulesForFiltersOperationCompleted(ByVal arg As Object)
            If (Not (Me.getFieldForSheetByModulesForFiltersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getFieldForSheetByModulesForFiltersCompleted with this call's outcome.
                RaiseEvent getFieldForSheetByModulesForFiltersCompleted(Me, New getFieldForSheetByModulesForFiltersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getAllFieldForSheetByModules", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getAllFieldForSheetByModules(ByVal _module As String) As System.Data.DataTable
            ' A third operation with the single-module shape; an argument mix-up between these
            ' three would not be caught here, only by the service.
            Dim results() As Object = Me.Invoke("getAllFieldForSheetByModules", New Object() {_module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getAllFieldForSheetByModulesAsync(ByVal _module As String)
            ' Forwards with Nothing as userState.
            Me.getAllFieldForSheetByModulesAsync(_module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getAllFieldForSheetByModulesAsync(ByVal _module As String, ByVal userState As Object)
            If (Me.getAllFieldForSheetByModulesOperationCompleted Is Nothing) Then
                Me.getAllFieldForSheetByModulesOperationCompleted = AddressOf Me.OngetAllFieldForSheetByModulesOperationCompleted
            End If
            ' Started in the background with the module string boxed into a one-element array.
            Me.InvokeAsync("getAllFieldForSheetByModules", New Object() {_module}, Me.getAllFieldForSheetByModulesOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAllFieldForSheetByModulesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAllFieldForSheetByModulesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getAllFieldForSheetByModulesCompleted.
                RaiseEvent getAllFieldForSheetByModulesCompleted(Me, New getAllFieldForSheetByModulesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getAttribMatrDetailInfo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getAttribMatrDetailInfo(ByVal idColonna As Long, ByVal _module As String) As System.Data.DataTable
            ' Same Long-then-String argument order as getFieldDetailInfo, sent under a different
            ' operation name.
            Dim results() As Object = Me.Invoke("getAttribMatrDetailInfo", New Object() {idColonna, _module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getAttribMatrDetailInfoAsync(ByVal idColonna As Long, ByVal _module As String)
            ' Forwards both arguments and Nothing as userState.
            Me.getAttribMatrDetailInfoAsync(idColonna, _module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getAttribMatrDetailInfoAsync(ByVal idColonna As Long, ByVal _module As String, ByVal userState As Object)
            If (Me.getAttribMatrDetailInfoOperationCompleted Is Nothing) Then
                Me.getAttribMatrDetailInfoOperationCompleted = AddressOf Me.OngetAttribMatrDetailInfoOperationCompleted
            End If
            ' The array order matches the parameter order; keep it if parameters are added.
            Me.InvokeAsync("getAttribMatrDetailInfo", New Object() {idColonna, _module}, Me.getAttribMatrDetailInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAttribMatrDetailInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAttribMatrDetailInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getAttribMatrDetailInfoCompleted with the outcome.
                RaiseEvent getAttribMatrDetailInfoCompleted(Me, New getAttribMatrDetailInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetAttribMatrInfoByModule", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAttribMatrInfoByModule(ByVal _module As String) As System.Data.DataTable
            ' Capital-G operation name; the exact case matters, as it does for GetReturnFullText.
            Dim results() As Object = Me.Invoke("GetAttribMatrInfoByModule", New Object() {_module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAttribMatrInfoByModuleAsync(ByVal _module As String)
            ' Forwards with Nothing as userState.
            Me.GetAttribMatrInfoByModuleAsync(_module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAttribMatrInfoByModuleAsync(ByVal _module As String, ByVal userState As Object)
            If (Me.GetAttribMatrInfoByModuleOperationCompleted Is Nothing) Then
                Me.GetAttribMatrInfoByModuleOperationCompleted = AddressOf Me.OnGetAttribMatrInfoByModuleOperationCompleted
            End If
            ' The module string is sent in the background.
            Me.InvokeAsync("GetAttribMatrInfoByModule", New Object() {_module}, Me.GetAttribMatrInfoByModuleOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAttribMatrInfoByModuleOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAttribMatrInfoByModuleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetAttribMatrInfoByModuleCompleted for this call.
                RaiseEvent GetAttribMatrInfoByModuleCompleted(Me, New GetAttribMatrInfoByModuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetAttribMatrInfoByPadre", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAttribMatrInfoByPadre(ByVal Padre As Integer) As System.Data.DataTable
            ' Padre is an Integer, boxed and written as an XML int; a value outside the Integer
            ' range has to be rejected by the caller before it reaches this call.
            Dim results() As Object = Me.Invoke("GetAttribMatrInfoByPadre", New Object() {Padre})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAttribMatrInfoByPadreAsync(ByVal Padre As Integer)
            ' Forwards the Integer with Nothing as userState.
            Me.GetAttribMatrInfoByPadreAsync(Padre, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAttribMatrInfoByPadreAsync(ByVal Padre As Integer, ByVal userState As Object)
            If (Me.GetAttribMatrInfoByPadreOperationCompleted Is Nothing) Then
                Me.GetAttribMatrInfoByPadreOperationCompleted = AddressOf Me.OnGetAttribMatrInfoByPadreOperationCompleted
            End If
            ' The Integer is boxed at this point, so later changes to the caller's variable do not
            ' affect the request.
            Me.InvokeAsync("GetAttribMatrInfoByPadre", New Object() {Padre}, Me.GetAttribMatrInfoByPadreOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAttribMatrInfoByPadreOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAttribMatrInfoByPadreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetAttribMatrInfoByPadreCompleted.
                RaiseEvent GetAttribMatrInfoByPadreCompleted(Me, New GetAttribMatrInfoByPadreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetAttribMatrInfoByCodiceFiglio", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAttribMatrInfoByCodiceFiglio(ByVal CodiceFiglio As String) As System.Data.DataTable
            ' CodiceFiglio is sent as a string, unlike the numeric Padre key of the previous
            ' operation.
            Dim results() As Object = Me.Invoke("GetAttribMatrInfoByCodiceFiglio", New Object() {CodiceFiglio})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAttribMatrInfoByCodiceFiglioAsync(ByVal CodiceFiglio As String)
            ' Forwards with Nothing as userState.
            Me.GetAttribMatrInfoByCodiceFiglioAsync(CodiceFiglio, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAttribMatrInfoByCodiceFiglioAsync(ByVal CodiceFiglio As String, ByVal userState As Object)
            If (Me.GetAttribMatrInfoByCodiceFiglioOperationCompleted Is Nothing) Then
                Me.GetAttribMatrInfoByCodiceFiglioOperationCompleted = AddressOf Me.OnGetAttribMatrInfoByCodiceFiglioOperationCompleted
            End If
            ' The asynchronous request carries the same single string.
            Me.InvokeAsync("GetAttribMatrInfoByCodiceFiglio", New Object() {CodiceFiglio}, Me.GetAttribMatrInfoByCodiceFiglioOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAttribMatrInfoByCodiceFiglioOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAttribMatrInfoByCodiceFiglioCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetAttribMatrInfoByCodiceFiglioCompleted with this call's outcome.
                RaiseEvent GetAttribMatrInfoByCodiceFiglioCompleted(Me, New GetAttribMatrInfoByCodiceFiglioCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetAttribTabInfoByModule", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAttribTabInfoByModule(ByVal _module As String) As System.Data.DataTable
            ' Single module argument with a capital-G operation name.
            Dim results() As Object = Me.Invoke("GetAttribTabInfoByModule", New Object() {_module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAttribTabInfoByModuleAsync(ByVal _module As String)
            ' Forwards with Nothing as userState.
            Me.GetAttribTabInfoByModuleAsync(_module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAttribTabInfoByModuleAsync(ByVal _module As String, ByVal userState As Object)
            If (Me.GetAttribTabInfoByModuleOperationCompleted Is Nothing) Then
                Me.GetAttribTabInfoByModuleOperationCompleted = AddressOf Me.OnGetAttribTabInfoByModuleOperationCompleted
            End If
            ' Sent in the background; the answer arrives through
            ' GetAttribTabInfoByModuleCompleted.
            Me.InvokeAsync("GetAttribTabInfoByModule", New Object() {_module}, Me.GetAttribTabInfoByModuleOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAttribTabInfoByModuleOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAttribTabInfoByModuleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the event with the typed args.
                RaiseEvent GetAttribTabInfoByModuleCompleted(Me, New GetAttribTabInfoByModuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getColumnIdByName", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getColumnIdByName(ByVal NomeCampo As String) As Decimal
            ' Looks up by name and returns a single number rather than a table.
            Dim results() As Object = Me.Invoke("getColumnIdByName", New Object() {NomeCampo})
            ' The Decimal result is unboxed from element 0; CType throws if the reply holds a
            ' different type.
            Return CType(results(0),Decimal)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getColumnIdByNameAsync(ByVal NomeCampo As String)
            ' Forwards with Nothing as userState.
            Me.getColumnIdByNameAsync(NomeCampo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getColumnIdByNameAsync(ByVal NomeCampo As String, ByVal userState As Object)
            If (Me.getColumnIdByNameOperationCompleted Is Nothing) Then
                Me.getColumnIdByNameOperationCompleted = AddressOf Me.OngetColumnIdByNameOperationCompleted
            End If
            ' The field name goes into a one-element array, as in the synchronous call.
            Me.InvokeAsync("getColumnIdByName", New Object() {NomeCampo}, Me.getColumnIdByNameOperationCompleted, userState)
        End Sub
        
        Private Sub OngetColumnIdByNameOperationCompleted(ByVal arg As Object)
            If (Not (Me.getColumnIdByNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getColumnIdByNameCompleted; the Decimal is inside the typed args.
                RaiseEvent getColumnIdByNameCompleted(Me, New getColumnIdByNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetColumnInfoByModule", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetColumnInfoByModule(ByVal _module As String) As System.Data.DataTable
            ' Single module argument; the capital-G name has to be kept as written.
            Dim results() As Object = Me.Invoke("GetColumnInfoByModule", New Object() {_module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetColumnInfoByModuleAsync(ByVal _module As String)
            ' Forwards with Nothing as userState.
            Me.GetColumnInfoByModuleAsync(_module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetColumnInfoByModuleAsync(ByVal _module As String, ByVal userState As Object)
            If (Me.GetColumnInfoByModuleOperationCompleted Is Nothing) Then
                Me.GetColumnInfoByModuleOperationCompleted = AddressOf Me.OnGetColumnInfoByModuleOperationCompleted
            End If
            ' Started in the background.
            Me.InvokeAsync("GetColumnInfoByModule", New Object() {_module}, Me.GetColumnInfoByModuleOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetColumnInfoByModuleOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetColumnInfoByModuleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetColumnInfoByModuleCompleted with this call's outcome.
                RaiseEvent GetColumnInfoByModuleCompleted(Me, New GetColumnInfoByModuleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetColumnInfoByFieldname", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetColumnInfoByFieldname(ByVal NomeCampo As String) As System.Data.DataTable
            ' Takes a field name, whereas getColumnIdByName returns a number for the same kind of
            ' input; this operation returns a table.
            Dim results() As Object = Me.Invoke("GetColumnInfoByFieldname", New Object() {NomeCampo})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetColumnInfoByFieldnameAsync(ByVal NomeCampo As String)
            ' Forwards with Nothing as userState.
            Me.GetColumnInfoByFieldnameAsync(NomeCampo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetColumnInfoByFieldnameAsync(ByVal NomeCampo As String, ByVal userState As Object)
            If (Me.GetColumnInfoByFieldnameOperationCompleted Is Nothing) Then
                Me.GetColumnInfoByFieldnameOperationCompleted = AddressOf Me.OnGetColumnInfoByFieldnameOperationCompleted
            End If
            ' The field name is fixed into the request when this line runs.
            Me.InvokeAsync("GetColumnInfoByFieldname", New Object() {NomeCampo}, Me.GetColumnInfoByFieldnameOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetColumnInfoByFieldnameOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetColumnInfoByFieldnameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetColumnInfoByFieldnameCompleted.
                RaiseEvent GetColumnInfoByFieldnameCompleted(Me, New GetColumnInfoByFieldnameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getAttribTabDetailInfo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getAttribTabDetailInfo(ByVal idColonna As Long, ByVal _module As String) As System.Data.DataTable
            ' Long-then-String order, the same as the other DetailInfo operations taking a column
            ' number and a module.
            Dim results() As Object = Me.Invoke("getAttribTabDetailInfo", New Object() {idColonna, _module})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getAttribTabDetailInfoAsync(ByVal idColonna As Long, ByVal _module As String)
            ' Forwards both arguments with Nothing as userState.
            Me.getAttribTabDetailInfoAsync(idColonna, _module, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getAttribTabDetailInfoAsync(ByVal idColonna As Long, ByVal _module As String, ByVal userState As Object)
            If (Me.getAttribTabDetailInfoOperationCompleted Is Nothing) Then
                Me.getAttribTabDetailInfoOperationCompleted = AddressOf Me.OngetAttribTabDetailInfoOperationCompleted
            End If
            ' The asynchronous array order matches the synchronous one.
            Me.InvokeAsync("getAttribTabDetailInfo", New Object() {idColonna, _module}, Me.getAttribTabDetailInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAttribTabDetailInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAttribTabDetailInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getAttribTabDetailInfoCompleted.
                RaiseEvent getAttribTabDetailInfoCompleted(Me, New getAttribTabDetailInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getFieldDetailInfoMAttrib", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getFieldDetailInfoMAttrib(ByVal idAttribChild As Integer) As System.Data.DataTable
            ' idAttribChild is an Integer, not the Long that the other DetailInfo operations take,
            ' so a caller holding a Long has to narrow it first.
            Dim results() As Object = Me.Invoke("getFieldDetailInfoMAttrib", New Object() {idAttribChild})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getFieldDetailInfoMAttribAsync(ByVal idAttribChild As Integer)
            ' Forwards with Nothing as userState.
            Me.getFieldDetailInfoMAttribAsync(idAttribChild, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getFieldDetailInfoMAttribAsync(ByVal idAttribChild As Integer, ByVal userState As Object)
            If (Me.getFieldDetailInfoMAttribOperationCompleted Is Nothing) Then
                Me.getFieldDetailInfoMAttribOperationCompleted = AddressOf Me.OngetFieldDetailInfoMAttribOperationCompleted
            End If
            ' The Integer is boxed into the array for the background request.
            Me.InvokeAsync("getFieldDetailInfoMAttrib", New Object() {idAttribChild}, Me.getFieldDetailInfoMAttribOperationCompleted, userState)
        End Sub
        
        Private Sub OngetFieldDetailInfoMAttribOperationCompleted(ByVal arg As Object)
            If (Not (Me.getFieldDetailInfoMAttribCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getFieldDetailInfoMAttribCompleted.
                RaiseEvent getFieldDetailInfoMAttribCompleted(Me, New getFieldDetailInfoMAttribCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getAliasFieldInfoForFilter", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getAliasFieldInfoForFilter(ByVal TblAlias As String, ByVal Tbl As String) As System.Data.DataTable
            ' Two strings, TblAlias and then Tbl; the position in the array decides which element
            ' each value is written to.
            Dim results() As Object = Me.Invoke("getAliasFieldInfoForFilter", New Object() {TblAlias, Tbl})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getAliasFieldInfoForFilterAsync(ByVal TblAlias As String, ByVal Tbl As String)
            ' Forwards both strings in order with Nothing as userState.
            Me.getAliasFieldInfoForFilterAsync(TblAlias, Tbl, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getAliasFieldInfoForFilterAsync(ByVal TblAlias As String, ByVal Tbl As String, ByVal userState As Object)
            If (Me.getAliasFieldInfoForFilterOperationCompleted Is Nothing) Then
                Me.getAliasFieldInfoForFilterOperationCompleted = AddressOf Me.OngetAliasFieldInfoForFilterOperationCompleted
            End If
            ' Same order as the synchronous call.
            Me.InvokeAsync("getAliasFieldInfoForFilter", New Object() {TblAlias, Tbl}, Me.getAliasFieldInfoForFilterOperationCompleted, userState)
        End Sub
        
        Private Sub OngetAliasFieldInfoForFilterOperationCompleted(ByVal arg As Object)
            If (Not (Me.getAliasFieldInfoForFilterCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getAliasFieldInfoForFilterCompleted.
                RaiseEvent getAliasFieldInfoForFilterCompleted(Me, New getAliasFieldInfoForFilterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getColumnInfoByIdAndTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getColumnInfoByIdAndTable(ByVal TblAlias As String, ByVal Tbl As String, ByVal codColumn As String) As System.Data.DataTable
            ' Three strings in the order TblAlias, Tbl, codColumn. codColumn is a string here,
            ' while getColumnInfoByID takes a Decimal, so numeric column ids have to be formatted
            ' by the caller before they are passed in.
            Dim results() As Object = Me.Invoke("getColumnInfoByIdAndTable", New Object() {TblAlias, Tbl, codColumn})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getColumnInfoByIdAndTableAsync(ByVal TblAlias As String, ByVal Tbl As String, ByVal codColumn As String)
            ' Forwards all three strings in order with Nothing as userState.
            Me.getColumnInfoByIdAndTableAsync(TblAlias, Tbl, codColumn, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getColumnInfoByIdAndTableAsync(ByVal TblAlias As String, ByVal Tbl As String, ByVal codColumn As String, ByVal userState As Object)
            If (Me.getColumnInfoByIdAndTableOperationCompleted Is Nothing) Then
                Me.getColumnInfoByIdAndTableOperationCompleted = AddressOf Me.OngetColumnInfoByIdAndTableOperationCompleted
            End If
            ' The three-element array must keep the order of the parameter list.
            Me.InvokeAsync("getColumnInfoByIdAndTable", New Object() {TblAlias, Tbl, codColumn}, Me.getColumnInfoByIdAndTableOperationCompleted, userState)
        End Sub
        
        Private Sub OngetColumnInfoByIdAndTableOperationCompleted(ByVal arg As Object)
            If (Not (Me.getColumnInfoByIdAndTableCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getColumnInfoByIdAndTableCompleted.
                RaiseEvent getColumnInfoByIdAndTableCompleted(Me, New getColumnInfoByIdAndTableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getSpecialField", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getSpecialField() As System.Data.DataTable
            ' Parameterless DataTable operation.
            Dim results() As Object = Me.Invoke("getSpecialField", New Object(-1) {})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getSpecialFieldAsync()
            ' Forwards with Nothing as userState.
            Me.getSpecialFieldAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getSpecialFieldAsync(ByVal userState As Object)
            If (Me.getSpecialFieldOperationCompleted Is Nothing) Then
                Me.getSpecialFieldOperationCompleted = AddressOf Me.OngetSpecialFieldOperationCompleted
            End If
            ' Zero-length argument array for the background request.
            Me.InvokeAsync("getSpecialField", New Object(-1) {}, Me.getSpecialFieldOperationCompleted, userState)
        End Sub
        
        Private Sub OngetSpecialFieldOperationCompleted(ByVal arg As Object)
            If (Not (Me.getSpecialFieldCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getSpecialFieldCompleted.
                RaiseEvent getSpecialFieldCompleted(Me, New getSpecialFieldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getColumnInfoByID", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getColumnInfoByID(ByVal idColonna As Decimal) As System.Data.DataTable
            ' idColonna is a Decimal here, although other operations take a column id as a Long;
            ' the declared type decides the XML type that is sent.
            Dim results() As Object = Me.Invoke("getColumnInfoByID", New Object() {idColonna})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getColumnInfoByIDAsync(ByVal idColonna As Decimal)
            ' Forwards with Nothing as userState.
            Me.getColumnInfoByIDAsync(idColonna, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getColumnInfoByIDAsync(ByVal idColonna As Decimal, ByVal userState As Object)
            If (Me.getColumnInfoByIDOperationCompleted Is Nothing) Then
                Me.getColumnInfoByIDOperationCompleted = AddressOf Me.OngetColumnInfoByIDOperationCompleted
            End If
            ' The boxed Decimal is sent in the background.
            Me.InvokeAsync("getColumnInfoByID", New Object() {idColonna}, Me.getColumnInfoByIDOperationCompleted, userState)
        End Sub
        
        Private Sub OngetColumnInfoByIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.getColumnInfoByIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getColumnInfoByIDCompleted.
                RaiseEvent getColumnInfoByIDCompleted(Me, New getColumnInfoByIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SearchCampi", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SearchCampi(ByVal Modulo As String) As System.Data.DataTable
            ' Modulo is the only argument; the element name comes from the parameter, so it
            ' differs from the _module element used by the other module-based operations.
            Dim results() As Object = Me.Invoke("SearchCampi", New Object() {Modulo})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SearchCampiAsync(ByVal Modulo As String)
            ' Forwards with Nothing as userState.
            Me.SearchCampiAsync(Modulo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SearchCampiAsync(ByVal Modulo As String, ByVal userState As Object)
            If (Me.SearchCampiOperationCompleted Is Nothing) Then
                Me.SearchCampiOperationCompleted = AddressOf Me.OnSearchCampiOperationCompleted
            End If
            ' Sent in the background.
            Me.InvokeAsync("SearchCampi", New Object() {Modulo}, Me.SearchCampiOperationCompleted, userState)
        End Sub
        
        Private Sub OnSearchCampiOperationCompleted(ByVal arg As Object)
            If (Not (Me.SearchCampiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises SearchCampiCompleted with this call's outcome.
                RaiseEvent SearchCampiCompleted(Me, New SearchCampiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetNewCodice", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetNewCodice(ByVal Ambito As String) As String
            ' Returns a string produced by the service for the Ambito given. Each call is a
            ' separate request, and nothing is cached on this side, so calling it twice sends two
            ' requests.
            Dim results() As Object = Me.Invoke("GetNewCodice", New Object() {Ambito})
            ' String result cast from element 0.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetNewCodiceAsync(ByVal Ambito As String)
            ' Forwards with Nothing as userState.
            Me.GetNewCodiceAsync(Ambito, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetNewCodiceAsync(ByVal Ambito As String, ByVal userState As Object)
            If (Me.GetNewCodiceOperationCompleted Is Nothing) Then
                Me.GetNewCodiceOperationCompleted = AddressOf Me.OnGetNewCodiceOperationCompleted
            End If
            ' When several of these requests overlap, a distinct userState for each is the only
            ' way to match a returned string to its request.
            Me.InvokeAsync("GetNewCodice", New Object() {Ambito}, Me.GetNewCodiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetNewCodiceOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetNewCodiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises GetNewCodiceCompleted; the string is inside the typed args.
                RaiseEvent GetNewCodiceCompleted(Me, New GetNewCodiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getFieldInfoFromCodiceCampo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getFieldInfoFromCodiceCampo(ByVal AliasTabella As String, ByVal Tabella As String, ByVal campo As String) As System.Data.DataTable
            ' Three strings in the order AliasTabella, Tabella, campo, the same layout as
            ' getColumnInfoByIdAndTable with different parameter names and therefore different
            ' element names.
            Dim results() As Object = Me.Invoke("getFieldInfoFromCodiceCampo", New Object() {AliasTabella, Tabella, campo})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getFieldInfoFromCodiceCampoAsync(ByVal AliasTabella As String, ByVal Tabella As String, ByVal campo As String)
            ' Forwards the three strings in order with Nothing as userState.
            Me.getFieldInfoFromCodiceCampoAsync(AliasTabella, Tabella, campo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getFieldInfoFromCodiceCampoAsync(ByVal AliasTabella As String, ByVal Tabella As String, ByVal campo As String, ByVal userState As Object)
            If (Me.getFieldInfoFromCodiceCampoOperationCompleted Is Nothing) Then
                Me.getFieldInfoFromCodiceCampoOperationCompleted = AddressOf Me.OngetFieldInfoFromCodiceCampoOperationCompleted
            End If
            ' The array order must match the parameter list.
            Me.InvokeAsync("getFieldInfoFromCodiceCampo", New Object() {AliasTabella, Tabella, campo}, Me.getFieldInfoFromCodiceCampoOperationCompleted, userState)
        End Sub
        
        Private Sub OngetFieldInfoFromCodiceCampoOperationCompleted(ByVal arg As Object)
            If (Not (Me.getFieldInfoFromCodiceCampoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getFieldInfoFromCodiceCampoCompleted.
                RaiseEvent getFieldInfoFromCodiceCampoCompleted(Me, New getFieldInfoFromCodiceCampoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getRelationTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getRelationTable(ByVal Tab1 As String, ByVal Tab2 As String) As System.Data.DataTable
            ' Tab1 and Tab2 are sent in that order; this layer does not reorder them, so asking
            ' with the two names swapped is a different request.
            Dim results() As Object = Me.Invoke("getRelationTable", New Object() {Tab1, Tab2})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getRelationTableAsync(ByVal Tab1 As String, ByVal Tab2 As String)
            ' Forwards both names in order with Nothing as userState.
            Me.getRelationTableAsync(Tab1, Tab2, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getRelationTableAsync(ByVal Tab1 As String, ByVal Tab2 As String, ByVal userState As Object)
            If (Me.getRelationTableOperationCompleted Is Nothing) Then
                Me.getRelationTableOperationCompleted = AddressOf Me.OngetRelationTableOperationCompleted
            End If
            ' Same order as the synchronous call.
            Me.InvokeAsync("getRelationTable", New Object() {Tab1, Tab2}, Me.getRelationTableOperationCompleted, userState)
        End Sub
        
        Private Sub OngetRelationTableOperationCompleted(ByVal arg As Object)
            If (Not (Me.getRelationTableCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getRelationTableCompleted.
                RaiseEvent getRelationTableCompleted(Me, New getRelationTableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/getTablesByModulo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getTablesByModulo(ByVal Modulo As String) As System.Data.DataTable
            ' Modulo is the single argument, named like the one in SearchCampi.
            Dim results() As Object = Me.Invoke("getTablesByModulo", New Object() {Modulo})
            ' DataTable result cast from element 0.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getTablesByModuloAsync(ByVal Modulo As String)
            ' Forwards with Nothing as userState.
            Me.getTablesByModuloAsync(Modulo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getTablesByModuloAsync(ByVal Modulo As String, ByVal userState As Object)
            If (Me.getTablesByModuloOperationCompleted Is Nothing) Then
                Me.getTablesByModuloOperationCompleted = AddressOf Me.OngetTablesByModuloOperationCompleted
            End If
            ' Started in the background; the reply arrives through getTablesByModuloCompleted.
            Me.InvokeAsync("getTablesByModulo", New Object() {Modulo}, Me.getTablesByModuloOperationCompleted, userState)
        End Sub
        
        Private Sub OngetTablesByModuloOperationCompleted(ByVal arg As Object)
            If (Not (Me.getTablesByModuloCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises getTablesByModuloCompleted with this call's outcome.
                RaiseEvent getTablesByModuloCompleted(Me, New getTablesByModuloCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending asynchronous call that was started with this same userState,
            ' whatever its operation. The Completed event for that call is then raised with
            ' Cancelled set. Calls started with Nothing as userState cannot be picked out one by
            ' one this way.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether the default-credential rule applies: it returns True only for a URL
        ''' whose host is localhost, compared without regard to case, on a port of 1024 or more.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Is compares references, so this catches Nothing and the String.Empty instance before
            ' System.Uri sees them.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' System.Uri throws UriFormatException for a relative or malformed string; that
            ' exception reaches the constructor or the Url setter that called this function.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host or a lower port counts as non-local, and default credentials are then
            ' left as they are.
            Return false
        End Function
    End Class
    
End Namespace
