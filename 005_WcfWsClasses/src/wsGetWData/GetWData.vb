Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsGetWData
    
    ''' <summary>
    ''' SOAP client proxy for the GetWData web service. Each web method has a blocking call, two
    ''' Async overloads, a private completion callback, a Completed event and its own event-args
    ''' class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GetWDataSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class GetWData
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each completion callback is created on the first Async call of its method and reused
        ''' after that.
        ''' </summary>
        Private GetElencoCampiOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Each of these callback fields holds a delegate to its matching private
        ''' On...OperationCompleted method. The base class calls that delegate with an
        ''' InvokeCompletedEventArgs when the call ends.
        ''' </summary>
        Private GetWDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetWDataTableOperationCompleted As System.Threading.SendOrPostCallback
        
        Private WExecuteImageCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        Private WExecuteSQLCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        Private WQueryScalarOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has set UseDefaultCredentials, or when the starting URL is not
        ''' local. While True, the Url setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base protocol is set up before Url is assigned, because the Url setter reads
            ' MyBase.Url.
            MyBase.New
            ' The endpoint comes from application settings, so a new service address needs no code
            ' change.
            Me.Url = My.MySettings.Default.Wcf_WsClasses_wsGetWData_GetWData
            ' A localhost URL on port 1024 or above gets default Windows credentials. They are
            ' marked as not chosen by the caller, so a later switch to a remote URL drops them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the Shadows property, which also marks the choice as explicit.
                ' The next line resets that flag so the Url setter can still remove the default.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' When the starting URL is remote or empty, the credentials are left at the base
                ' default and the Url setter never switches them off.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows, not Overrides: the credential check runs only when Url is set through a
        ''' reference typed as GetWData. A reference of the base type sets the base property
        ''' directly and skips it.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the client starts at localhost on port 8080 with credentials implied.
                ' Setting a remote host then turns UseDefaultCredentials off. If the caller had
                ' set them, they stay as set.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly, so
                    ' useDefaultCredentialsSetExplicitly stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base URL is replaced only after the check, because the check needs the old
                ' URL.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Also Shadows: setting this through a base-type reference does not mark the choice as
        ''' explicit.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even False, counts as explicit and stops the Url setter from
                ' changing it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetElencoCampiCompleted As GetElencoCampiCompletedEventHandler
        
        '''<remarks/>
        Public Event GetWDataSetCompleted As GetWDataSetCompletedEventHandler
        
        '''<remarks/>
        Public Event GetWDataTableCompleted As GetWDataTableCompletedEventHandler
        
        '''<remarks/>
        Public Event WExecuteImageCommandCompleted As WExecuteImageCommandCompletedEventHandler
        
        '''<remarks/>
        Public Event WExecuteSQLCommandCompleted As WExecuteSQLCommandCompletedEventHandler
        
        '''<remarks/>
        Public Event WQueryScalarCompleted As WQueryScalarCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetElencoCampi", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetElencoCampi(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer) As System.Data.DataTable
            ' Invoke returns the return value at index 0, followed by any out parameters. This
            ' method has none.
            Dim results() As Object = Me.Invoke("GetElencoCampi", New Object() {table, StrConn, DbType})
            ' CType throws InvalidCastException if the response deserializes to anything other
            ' than a DataTable. Nothing passes through as Nothing.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetElencoCampiAsync(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer)
            ' Nothing is passed as userState, so CancelAsync has no key to single out this call.
            Me.GetElencoCampiAsync(table, StrConn, DbType, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetElencoCampiAsync(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal userState As Object)
            ' The delegate is created once per client instance and reused by every later
            ' GetElencoCampiAsync call.
            If (Me.GetElencoCampiOperationCompleted Is Nothing) Then
                Me.GetElencoCampiOperationCompleted = AddressOf Me.OnGetElencoCampiOperationCompleted
            End If
            ' userState is handed back in the completed event args and is the key that CancelAsync
            ' uses.
            Me.InvokeAsync("GetElencoCampi", New Object() {table, StrConn, DbType}, Me.GetElencoCampiOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This runs at the end of every asynchronous GetElencoCampi call, whether it succeeded,
        ''' failed or was cancelled.
        ''' </summary>
        Private Sub OnGetElencoCampiOperationCompleted(ByVal arg As Object)
            ' The check reads the event's hidden backing field. With no handler attached, the
            ' result and any error are discarded.
            If (Not (Me.GetElencoCampiCompletedEvent) Is Nothing) Then
                ' The cast holds because InvokeAsync hands this callback an
                ' InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised through the synchronization context captured when InvokeAsync was called,
                ' for example the UI thread of a forms client.
                RaiseEvent GetElencoCampiCompleted(Me, New GetElencoCampiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetWDataSet", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetWDataSet(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String) As System.Data.DataSet
            ' This blocks the calling thread until the response arrives or the base Timeout runs
            ' out. A SOAP fault from the server surfaces as a SoapException.
            Dim results() As Object = Me.Invoke("GetWDataSet", New Object() {StrSql, dName, StrConn, DbType, fieldMapping})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetWDataSetAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String)
            Me.GetWDataSetAsync(StrSql, dName, StrConn, DbType, fieldMapping, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetWDataSetAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String, ByVal userState As Object)
            If (Me.GetWDataSetOperationCompleted Is Nothing) Then
                Me.GetWDataSetOperationCompleted = AddressOf Me.OnGetWDataSetOperationCompleted
            End If
            ' This returns at once, and the result arrives only through GetWDataSetCompleted.
            Me.InvokeAsync("GetWDataSet", New Object() {StrSql, dName, StrConn, DbType, fieldMapping}, Me.GetWDataSetOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetWDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetWDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results carries the deserialized return value at index 0, which the event args'
                ' Result property reads.
                RaiseEvent GetWDataSetCompleted(Me, New GetWDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetWDataTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetWDataTable(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String) As System.Data.DataTable
            ' It takes the same five arguments as GetWDataSet but is bound to its own SOAP action,
            ' and the response is read as a single DataTable.
            Dim results() As Object = Me.Invoke("GetWDataTable", New Object() {StrSql, dName, StrConn, DbType, fieldMapping})
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetWDataTableAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String)
            Me.GetWDataTableAsync(StrSql, dName, StrConn, DbType, fieldMapping, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetWDataTableAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String, ByVal userState As Object)
            If (Me.GetWDataTableOperationCompleted Is Nothing) Then
                Me.GetWDataTableOperationCompleted = AddressOf Me.OnGetWDataTableOperationCompleted
            End If
            ' This returns at once. A failure does not throw here; it comes back in the event
            ' args' Error.
            Me.InvokeAsync("GetWDataTable", New Object() {StrSql, dName, StrConn, DbType, fieldMapping}, Me.GetWDataTableOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetWDataTableOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetWDataTableCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error, Cancelled and UserState are passed straight through to the event args.
                RaiseEvent GetWDataTableCompleted(Me, New GetWDataTableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WExecuteImageCommand", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WExecuteImageCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal CampoImg As Object) As Boolean
            ' CampoImg is typed Object, so its runtime type decides how it is serialized into the
            ' request.
            Dim results() As Object = Me.Invoke("WExecuteImageCommand", New Object() {StrSql, StrConn, DbType, CampoImg})
            ' Nothing converts to False, so an empty result reads as failure.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub WExecuteImageCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal CampoImg As Object)
            Me.WExecuteImageCommandAsync(StrSql, StrConn, DbType, CampoImg, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub WExecuteImageCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal CampoImg As Object, ByVal userState As Object)
            If (Me.WExecuteImageCommandOperationCompleted Is Nothing) Then
                Me.WExecuteImageCommandOperationCompleted = AddressOf Me.OnWExecuteImageCommandOperationCompleted
            End If
            ' When several image commands run at once, each needs its own userState, because
            ' userState identifies the pending call for CancelAsync.
            Me.InvokeAsync("WExecuteImageCommand", New Object() {StrSql, StrConn, DbType, CampoImg}, Me.WExecuteImageCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnWExecuteImageCommandOperationCompleted(ByVal arg As Object)
            If (Not (Me.WExecuteImageCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent WExecuteImageCommandCompleted(Me, New WExecuteImageCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WExecuteSQLCommand", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WExecuteSQLCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Boolean
            ' Unlike WExecuteImageCommand, only the statement, the connection string and the
            ' database type are sent.
            Dim results() As Object = Me.Invoke("WExecuteSQLCommand", New Object() {StrSql, StrConn, DbType})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub WExecuteSQLCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer)
            Me.WExecuteSQLCommandAsync(StrSql, StrConn, DbType, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub WExecuteSQLCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal userState As Object)
            If (Me.WExecuteSQLCommandOperationCompleted Is Nothing) Then
                Me.WExecuteSQLCommandOperationCompleted = AddressOf Me.OnWExecuteSQLCommandOperationCompleted
            End If
            ' The Boolean outcome is available only in WExecuteSQLCommandCompleted, through the
            ' Result of its event args.
            Me.InvokeAsync("WExecuteSQLCommand", New Object() {StrSql, StrConn, DbType}, Me.WExecuteSQLCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnWExecuteSQLCommandOperationCompleted(ByVal arg As Object)
            If (Not (Me.WExecuteSQLCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent WExecuteSQLCommandCompleted(Me, New WExecuteSQLCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WQueryScalar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WQueryScalar(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Object
            Dim results() As Object = Me.Invoke("WQueryScalar", New Object() {StrSql, StrConn, DbType})
            ' Returned uncast: callers must convert the value and handle Nothing themselves.
            Return results(0)
        End Function
        
        '''<remarks/>
        Public Overloads Sub WQueryScalarAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer)
            Me.WQueryScalarAsync(StrSql, StrConn, DbType, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub WQueryScalarAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal userState As Object)
            If (Me.WQueryScalarOperationCompleted Is Nothing) Then
                Me.WQueryScalarOperationCompleted = AddressOf Me.OnWQueryScalarOperationCompleted
            End If
            ' The scalar reaches WQueryScalarCompleted without a cast.
            Me.InvokeAsync("WQueryScalar", New Object() {StrSql, StrConn, DbType}, Me.WQueryScalarOperationCompleted, userState)
        End Sub
        
        Private Sub OnWQueryScalarOperationCompleted(ByVal arg As Object)
            If (Not (Me.WQueryScalarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent WQueryScalarCompleted(Me, New WQueryScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels only the pending call started with this userState. Its Completed event still
            ' fires, with Cancelled set.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' This decides whether a URL counts as a local service for the credential rules in the
        ''' constructor and the Url setter.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and empty return False before the Uri is built. Any other string that is not
            ' an absolute URI makes New Uri throw UriFormatException.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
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
    Public Class GetElencoCampiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the raw result array taken from InvokeCompletedEventArgs; only index 0 is
        ''' read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly, where the completion callbacks create these
        ''' args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores Error, Cancelled and UserState and supplies
            ' RaiseExceptionIfNecessary.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataTable
            Get
                ' Throws if the call failed (TargetInvocationException wrapping Error) or was
                ' cancelled (InvalidOperationException). Check Error and Cancelled in the handler
                ' before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataTable)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetWDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' One args object is passed to every handler, so each handler receives the same
                ' DataSet instance and sees changes made by earlier handlers.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetWDataTableCompletedEventArgs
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
                ' As with GetWDataSet, every handler reading Result gets the same DataTable
                ' instance.
                Return CType(Me.results(0),System.Data.DataTable)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class WExecuteImageCommandCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast runs only after the error and cancel checks, so a failed call never
                ' reaches it.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class WExecuteSQLCommandCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' A response that arrived without a value casts to False, which reads the same as
                ' a command reporting failure.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class WQueryScalarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                ' No cast is made here, so reading Result cannot raise a cast error, only the
                ' error or cancel exception.
                Return Me.results(0)
            End Get
        End Property
    End Class
End Namespace
