' Client proxy for a SOAP service over HTTP with three operations, Save, SaveOdl and GetProgDoc.
' Each is offered as a blocking call and as an asynchronous call that reports through a matching
' Completed event. The endpoint comes from application settings at construction. The Url and
' UseDefaultCredentials properties share a flag, so Windows credentials switched on automatically
' for a localhost endpoint are dropped when the endpoint moves to another host. Each asynchronous
' call passes its arguments and a lazily created callback to the base class. That callback wraps
' the outcome in a typed event-args object, whose Result property rethrows any failure before
' returning the string.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GuiSalvataggioSchedaWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GuiSalvataggioSchedaWSSoap", [Namespace]:="http://ws.dranobex.org/")>  _
    Public Class GuiSalvataggioSchedaWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks, one per operation, are created on the first asynchronous call and
        ''' reused afterwards.
        ''' </summary>
        Private SaveOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveOdlOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProgDocOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has chosen the credential setting or the endpoint is not local; only
        ''' while it is false may the Url setter turn default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter, so the credential rule there already applies
            ' to the configured address.
            Me.Url = My.MySettings.Default.TalvaVan_GuiSalvataggioSchedaWS_GuiSalvataggioSchedaWS
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning the shadowed property marks the choice as explicit, so the next line
                ' must clear the flag again; without that reset, a later move to a remote Url
                ' would keep sending default credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the credential setting counts as fixed, and the Url
                ' setter will not touch it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: moving from localhost on port 8080 to another host, with credentials
                ' never set by a caller, clears UseDefaultCredentials; moving between two
                ' localhost ports, or after any explicit assignment, leaves it unchanged.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, counts as explicit and stops the Url
                ' setter from changing credentials later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event SaveCompleted As SaveCompletedEventHandler
        
        '''<remarks/>
        Public Event SaveOdlCompleted As SaveOdlCompletedEventHandler
        
        '''<remarks/>
        Public Event GetProgDocCompleted As GetProgDocCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ws.dranobex.org/Save", RequestNamespace:="http://ws.dranobex.org/", ResponseNamespace:="http://ws.dranobex.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Save(ByVal Args As String, ByVal qsAMB As String, ByVal qsTP As String, ByVal qsRow As String, ByVal ssUserID As String, ByVal ssID As String) As String
            ' The base class serialises the array in the order given, which must match the
            ' service's parameter order; the single return value comes back as element 0.
            Dim results() As Object = Me.Invoke("Save", New Object() {Args, qsAMB, qsTP, qsRow, ssUserID, ssID})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveAsync(ByVal Args As String, ByVal qsAMB As String, ByVal qsTP As String, ByVal qsRow As String, ByVal ssUserID As String, ByVal ssID As String)
            ' Uses Nothing as user state, so the Completed handler receives no caller token.
            Me.SaveAsync(Args, qsAMB, qsTP, qsRow, ssUserID, ssID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveAsync(ByVal Args As String, ByVal qsAMB As String, ByVal qsTP As String, ByVal qsRow As String, ByVal ssUserID As String, ByVal ssID As String, ByVal userState As Object)
            ' Created once and reused for every later SaveAsync call on this instance.
            If (Me.SaveOperationCompleted Is Nothing) Then
                Me.SaveOperationCompleted = AddressOf Me.OnSaveOperationCompleted
            End If
            ' Returns at once; the base class runs the request and later calls
            ' OnSaveOperationCompleted with an InvokeCompletedEventArgs.
            Me.InvokeAsync("Save", New Object() {Args, qsAMB, qsTP, qsRow, ssUserID, ssID}, Me.SaveOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveOperationCompleted(ByVal arg As Object)
            ' SaveCompletedEvent is the hidden delegate field behind the SaveCompleted event; with
            ' no handler attached, the outcome, including any error, is dropped silently.
            If (Not (Me.SaveCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancel flag and user state pass through unchanged; an error is
                ' only thrown when a handler reads Result.
                RaiseEvent SaveCompleted(Me, New SaveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ws.dranobex.org/SaveOdl", RequestNamespace:="http://ws.dranobex.org/", ResponseNamespace:="http://ws.dranobex.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveOdl(ByVal Args As String, ByVal qsAMB As String, ByVal qsTP As String, ByVal qsRow As String, ByVal ssUserID As String, ByVal ssID As String) As String
            ' Same call shape as Save, differing only in operation name and SOAP action, so
            ' results(0) holds the string reply.
            Dim results() As Object = Me.Invoke("SaveOdl", New Object() {Args, qsAMB, qsTP, qsRow, ssUserID, ssID})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveOdlAsync(ByVal Args As String, ByVal qsAMB As String, ByVal qsTP As String, ByVal qsRow As String, ByVal ssUserID As String, ByVal ssID As String)
            Me.SaveOdlAsync(Args, qsAMB, qsTP, qsRow, ssUserID, ssID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveOdlAsync(ByVal Args As String, ByVal qsAMB As String, ByVal qsTP As String, ByVal qsRow As String, ByVal ssUserID As String, ByVal ssID As String, ByVal userState As Object)
            If (Me.SaveOdlOperationCompleted Is Nothing) Then
                ' A separate callback keeps SaveOdl completions apart from Save completions.
                Me.SaveOdlOperationCompleted = AddressOf Me.OnSaveOdlOperationCompleted
            End If
            Me.InvokeAsync("SaveOdl", New Object() {Args, qsAMB, qsTP, qsRow, ssUserID, ssID}, Me.SaveOdlOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveOdlOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveOdlCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveOdlCompleted(Me, New SaveOdlCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ws.dranobex.org/GetProgDoc", RequestNamespace:="http://ws.dranobex.org/", ResponseNamespace:="http://ws.dranobex.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProgDoc(ByVal Ambito As String, ByVal TipoDoc As String, ByVal url As String) As String
            ' The url argument is sent to the service as data and does not change this proxy's own
            ' Url.
            Dim results() As Object = Me.Invoke("GetProgDoc", New Object() {Ambito, TipoDoc, url})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetProgDocAsync(ByVal Ambito As String, ByVal TipoDoc As String, ByVal url As String)
            Me.GetProgDocAsync(Ambito, TipoDoc, url, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetProgDocAsync(ByVal Ambito As String, ByVal TipoDoc As String, ByVal url As String, ByVal userState As Object)
            If (Me.GetProgDocOperationCompleted Is Nothing) Then
                Me.GetProgDocOperationCompleted = AddressOf Me.OnGetProgDocOperationCompleted
            End If
            Me.InvokeAsync("GetProgDoc", New Object() {Ambito, TipoDoc, url}, Me.GetProgDocOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetProgDocOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetProgDocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetProgDocCompleted(Me, New GetProgDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which matches userState against pending asynchronous
            ' calls; a matched call then completes with Cancelled set.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an address as local only when its host is localhost, compared ignoring case, and
        ''' its port is 1024 or higher; Nothing gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address throws UriFormatException here, so a bad configured
            ' address makes the constructor throw.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost on port 8080 gives True; localhost on HTTP's default port 80
            ' gives False, as does any other host on any port.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw reply values for the completed call; element 0 holds the operation's return value.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, before the array is read, so a
                ' failed call never yields a string.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveOdlCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' As in SaveCompletedEventArgs, reading Result rethrows any failure of the SaveOdl
                ' call first.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetProgDocCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Rethrows any failure of GetProgDoc before element 0 is read.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
