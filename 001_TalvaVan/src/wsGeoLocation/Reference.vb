' Client proxy for a SOAP service with two operations: Version, which takes no arguments and
' returns a string, and RetriveObjectLocalization, which sends three strings and returns a
' DataTable. Each is available as a blocking call and as an asynchronous call whose outcome
' arrives through a Completed event carrying a typed Result. The endpoint is read from application
' settings. The Url and UseDefaultCredentials properties share a flag, so default Windows
' credentials enabled for a localhost endpoint are turned off when the address moves to another
' host.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsGeoLocation
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="geoServicesSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class geoServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks, created on first asynchronous use of each operation and then
        ''' reused.
        ''' </summary>
        Private VersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RetriveObjectLocalizationOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Stays false only while credentials were switched on automatically for a local endpoint;
        ''' any caller assignment sets it true.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigned through the shadowed Url setter, so the credential rule there applies from
            ' the start.
            Me.Url = My.MySettings.Default.TalvaVan_wsGeoLocation_geoServices
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment sets the flag through the shadowed setter, which is why the next
                ' line must reset it to false.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears default credentials only when leaving a localhost address, on port 1024
                ' or higher, for a non-local one and no caller has chosen credentials.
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
                ' Any caller assignment, even of the same value, stops the Url setter from
                ' changing credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event VersionCompleted As VersionCompletedEventHandler
        
        '''<remarks/>
        Public Event RetriveObjectLocalizationCompleted As RetriveObjectLocalizationCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Version", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Version() As String
            ' New Object(-1) {} is a zero-length array, so the request carries no parameters;
            ' element 0 of the reply holds the string.
            Dim results() As Object = Me.Invoke("Version", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub VersionAsync()
            ' Nothing as user state means the VersionCompleted handler receives no caller token.
            Me.VersionAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub VersionAsync(ByVal userState As Object)
            If (Me.VersionOperationCompleted Is Nothing) Then
                Me.VersionOperationCompleted = AddressOf Me.OnVersionOperationCompleted
            End If
            ' Returns at once; the base class later calls OnVersionOperationCompleted with the
            ' outcome.
            Me.InvokeAsync("Version", New Object(-1) {}, Me.VersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnVersionOperationCompleted(ByVal arg As Object)
            ' VersionCompletedEvent is the hidden delegate field behind VersionCompleted; without
            ' handlers the outcome, including errors, is discarded.
            If (Not (Me.VersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VersionCompleted(Me, New VersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RetriveObjectLocalization", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RetriveObjectLocalization(ByVal TableObj As String, ByVal IdObject As String, ByVal Indirizzo As String) As System.Data.DataTable
            ' Arguments must keep the service's parameter order; if element 0 is Nothing, CType
            ' returns Nothing rather than throwing.
            Dim results() As Object = Me.Invoke("RetriveObjectLocalization", New Object() {TableObj, IdObject, Indirizzo})
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RetriveObjectLocalizationAsync(ByVal TableObj As String, ByVal IdObject As String, ByVal Indirizzo As String)
            Me.RetriveObjectLocalizationAsync(TableObj, IdObject, Indirizzo, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RetriveObjectLocalizationAsync(ByVal TableObj As String, ByVal IdObject As String, ByVal Indirizzo As String, ByVal userState As Object)
            If (Me.RetriveObjectLocalizationOperationCompleted Is Nothing) Then
                ' Created once per instance and shared by every later asynchronous call to this
                ' operation.
                Me.RetriveObjectLocalizationOperationCompleted = AddressOf Me.OnRetriveObjectLocalizationOperationCompleted
            End If
            Me.InvokeAsync("RetriveObjectLocalization", New Object() {TableObj, IdObject, Indirizzo}, Me.RetriveObjectLocalizationOperationCompleted, userState)
        End Sub
        
        Private Sub OnRetriveObjectLocalizationOperationCompleted(ByVal arg As Object)
            If (Not (Me.RetriveObjectLocalizationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the base-class outcome through unchanged; an error surfaces only when a
                ' handler reads Result.
                RaiseEvent RetriveObjectLocalizationCompleted(Me, New RetriveObjectLocalizationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' The base class cancels the pending call registered with this userState, which then
            ' completes with Cancelled set.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Throws UriFormatException for a relative or malformed address, so a bad configured
            ' address makes the constructor fail.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost on port 8080 is local; localhost on port 80, or any other host,
            ' is not.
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
    Public Class VersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply values for the finished Version call; element 0 is the returned string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws when the call failed or was cancelled, so Result never returns a value
                ' from a failed call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class RetriveObjectLocalizationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataTable
            Get
                Me.RaiseExceptionIfNecessary
                ' Runs after the failure check above; a successful reply may still yield Nothing
                ' if the service returned no table.
                Return CType(Me.results(0),System.Data.DataTable)
            End Get
        End Property
    End Class
End Namespace
