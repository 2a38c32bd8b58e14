Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' SOAP client for a remote data service. Each remote operation is offered in three forms: a
''' blocking call, a Begin/End pair built on IAsyncResult, and an Async method whose result arrives
''' through a Completed event. Every form packs the arguments into an object array in declaration
''' order. It reads the operation's return value from index 0 of the results array that the base
''' protocol returns.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="GetWDataSoap", [Namespace]:="http://tempuri.org/")>  _
Public Class GetWData
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Cached completion delegate for GetElencoCampiAsync. It stays Nothing until the first Async
    ''' call and is then reused for every later call, so no delegate is allocated per call. The same
    ''' pattern holds for the five fields below.
    ''' </summary>
    Private GetElencoCampiOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetWDataSetOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetWDataTableOperationCompleted As System.Threading.SendOrPostCallback
    
    Private WExecuteImageCommandOperationCompleted As System.Threading.SendOrPostCallback
    
    Private WExecuteSQLCommandOperationCompleted As System.Threading.SendOrPostCallback
    
    Private WQueryScalarOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Only sets the endpoint. Callers may assign Url, Timeout or Credentials on the instance
    ''' before the first call, because each call reads them at send time.
    ''' </summary>
    Public Sub New()
        MyBase.New
        ' Hard-coded default endpoint. Every operation below is sent here unless Url is changed on
        ' the instance.
        Me.Url = "http://wdata-server.example/DrakeWData/GetWData.asmx"
    End Sub
    
    ''' <summary>
    ''' Raised after GetElencoCampiAsync finishes, whether it succeeded, failed or was cancelled. It
    ''' is only raised if a handler is attached when the completion runs; otherwise the outcome,
    ''' including any error, is dropped.
    ''' </summary>
    Public Event GetElencoCampiCompleted As GetElencoCampiCompletedEventHandler
    
    Public Event GetWDataSetCompleted As GetWDataSetCompletedEventHandler
    
    Public Event GetWDataTableCompleted As GetWDataTableCompletedEventHandler
    
    Public Event WExecuteImageCommandCompleted As WExecuteImageCommandCompletedEventHandler
    
    Public Event WExecuteSQLCommandCompleted As WExecuteSQLCommandCompletedEventHandler
    
    Public Event WQueryScalarCompleted As WQueryScalarCompletedEventHandler
    
    ''' <summary>
    ''' The action and namespaces in this attribute go into the SOAP request and must match the
    ''' service contract, or the server will not dispatch the call. Wrapped literal style places the
    ''' parameters as child elements named after the parameters.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetElencoCampi", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetElencoCampi(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer) As System.Data.DataTable
        ' Blocks until the response arrives. Invoke finds this method's SOAP metadata by the name
        ' string, so renaming the method without changing the string breaks the call. The array
        ' order must match the parameter order, because values are matched to parameters by
        ' position.
        Dim results() As Object = Me.Invoke("GetElencoCampi", New Object() {table, StrConn, DbType})
        ' If the service returns no table, results(0) is Nothing and the cast yields Nothing
        ' rather than throwing. Callers must handle a Nothing table.
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    ''' <summary>
    ''' Starts the request and returns at once. The callback runs when the response arrives, and the
    ''' IAsyncResult it receives must be passed to EndGetElencoCampi to obtain the table.
    ''' </summary>
    Public Function BeginGetElencoCampi(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetElencoCampi", New Object() {table, StrConn, DbType}, callback, asyncState)
    End Function
    
    Public Function EndGetElencoCampi(ByVal asyncResult As System.IAsyncResult) As System.Data.DataTable
        ' EndInvoke waits if the call has not finished. It rethrows any SOAP or transport failure
        ' here, not in BeginGetElencoCampi.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    Public Overloads Sub GetElencoCampiAsync(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer)
        ' Passes Nothing as userState, so this call carries no state and cannot be singled out
        ' later by CancelAsync.
        Me.GetElencoCampiAsync(table, StrConn, DbType, Nothing)
    End Sub
    
    Public Overloads Sub GetElencoCampiAsync(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal userState As Object)
        ' Lazy one-time creation of the completion delegate.
        If (Me.GetElencoCampiOperationCompleted Is Nothing) Then
            Me.GetElencoCampiOperationCompleted = AddressOf Me.OnGetElencoCampiOperationCompleted
        End If
        ' Returns immediately. The base class calls the delegate on the synchronization context
        ' captured at this call, for example the UI thread. A non-Nothing userState must not
        ' already belong to a pending call, because it identifies the call for CancelAsync and in
        ' the event.
        Me.InvokeAsync("GetElencoCampi", New Object() {table, StrConn, DbType}, Me.GetElencoCampiOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetElencoCampiOperationCompleted(ByVal arg As Object)
        ' GetElencoCampiCompletedEvent is the hidden field behind the event. Testing it skips
        ' building event arguments when nobody listens.
        If (Not (Me.GetElencoCampiCompletedEvent) Is Nothing) Then
            ' The base class always hands its own InvokeCompletedEventArgs to this delegate, so
            ' the cast holds for this path.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results are passed as the raw array. The typed cast happens only when a handler
            ' reads Result, after error and cancellation have been checked.
            RaiseEvent GetElencoCampiCompleted(Me, New GetElencoCampiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same document/literal binding as above. The action string is what the server uses to route
    ''' the request.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetWDataSet", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetWDataSet(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String) As System.Data.DataSet
        ' fieldMapping is sent as a single array element. A Nothing array is passed through as
        ' Nothing, and dName is sent unchanged alongside the SQL text and connection string.
        Dim results() As Object = Me.Invoke("GetWDataSet", New Object() {StrSql, dName, StrConn, DbType, fieldMapping})
        ' A Nothing response gives a Nothing DataSet, not an empty one.
        Return CType(results(0),System.Data.DataSet)
    End Function
    
    Public Function BeginGetWDataSet(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Same argument order as the blocking call. EndGetWDataSet must receive the returned
        ' IAsyncResult.
        Return Me.BeginInvoke("GetWDataSet", New Object() {StrSql, dName, StrConn, DbType, fieldMapping}, callback, asyncState)
    End Function
    
    Public Function EndGetWDataSet(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
        ' Failures of the remote call surface here as exceptions.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Data.DataSet)
    End Function
    
    Public Overloads Sub GetWDataSetAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String)
        ' No userState, so this call cannot be cancelled individually.
        Me.GetWDataSetAsync(StrSql, dName, StrConn, DbType, fieldMapping, Nothing)
    End Sub
    
    Public Overloads Sub GetWDataSetAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String, ByVal userState As Object)
        ' The delegate is created on the first call and kept for the instance's lifetime.
        If (Me.GetWDataSetOperationCompleted Is Nothing) Then
            Me.GetWDataSetOperationCompleted = AddressOf Me.OnGetWDataSetOperationCompleted
        End If
        ' Completion is reported only through GetWDataSetCompleted.
        Me.InvokeAsync("GetWDataSet", New Object() {StrSql, dName, StrConn, DbType, fieldMapping}, Me.GetWDataSetOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetWDataSetOperationCompleted(ByVal arg As Object)
        ' Without a listener the returned DataSet and any error are discarded.
        If (Not (Me.GetWDataSetCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Wraps the base results. Reading Result later throws if the call failed or was
            ' cancelled.
            RaiseEvent GetWDataSetCompleted(Me, New GetWDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same binding pattern. The action string must match the service's operation.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetWDataTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetWDataTable(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String) As System.Data.DataTable
        ' Identical argument list to GetWDataSet; only the operation name and the expected result
        ' type differ.
        Dim results() As Object = Me.Invoke("GetWDataTable", New Object() {StrSql, dName, StrConn, DbType, fieldMapping})
        ' Nothing from the server becomes a Nothing DataTable.
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    Public Function BeginGetWDataTable(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The callback receives the IAsyncResult to pass to EndGetWDataTable.
        Return Me.BeginInvoke("GetWDataTable", New Object() {StrSql, dName, StrConn, DbType, fieldMapping}, callback, asyncState)
    End Function
    
    Public Function EndGetWDataTable(ByVal asyncResult As System.IAsyncResult) As System.Data.DataTable
        ' Rethrows the remote or transport error, if any.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Data.DataTable)
    End Function
    
    Public Overloads Sub GetWDataTableAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String)
        ' Delegates to the userState overload with Nothing.
        Me.GetWDataTableAsync(StrSql, dName, StrConn, DbType, fieldMapping, Nothing)
    End Sub
    
    Public Overloads Sub GetWDataTableAsync(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping() As String, ByVal userState As Object)
        ' One-time delegate creation, shared by all calls of this operation.
        If (Me.GetWDataTableOperationCompleted Is Nothing) Then
            Me.GetWDataTableOperationCompleted = AddressOf Me.OnGetWDataTableOperationCompleted
        End If
        ' Returns at once. The result arrives through GetWDataTableCompleted.
        Me.InvokeAsync("GetWDataTable", New Object() {StrSql, dName, StrConn, DbType, fieldMapping}, Me.GetWDataTableOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetWDataTableOperationCompleted(ByVal arg As Object)
        ' Skips raising when no handler is attached.
        If (Not (Me.GetWDataTableCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The typed result is read lazily through GetWDataTableCompletedEventArgs.Result.
            RaiseEvent GetWDataTableCompleted(Me, New GetWDataTableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same binding pattern. The action string routes the request to the image operation.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WExecuteImageCommand", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function WExecuteImageCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal CampoImg As Object) As Boolean
        ' CampoImg is typed Object, so the XML serializer must be able to write whatever runtime
        ' type is passed. A type it cannot write fails at this call, before anything is sent.
        Dim results() As Object = Me.Invoke("WExecuteImageCommand", New Object() {StrSql, StrConn, DbType, CampoImg})
        ' CType of Nothing to Boolean gives False. A missing return value therefore reads the same
        ' as an explicit False from the service.
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BeginWExecuteImageCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal CampoImg As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Same four arguments as the blocking call, in the same order.
        Return Me.BeginInvoke("WExecuteImageCommand", New Object() {StrSql, StrConn, DbType, CampoImg}, callback, asyncState)
    End Function
    
    Public Function EndWExecuteImageCommand(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Nothing converts to False here as well.
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub WExecuteImageCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal CampoImg As Object)
        ' Passes Nothing as userState.
        Me.WExecuteImageCommandAsync(StrSql, StrConn, DbType, CampoImg, Nothing)
    End Sub
    
    Public Overloads Sub WExecuteImageCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal CampoImg As Object, ByVal userState As Object)
        ' Lazy one-time creation of the completion delegate.
        If (Me.WExecuteImageCommandOperationCompleted Is Nothing) Then
            Me.WExecuteImageCommandOperationCompleted = AddressOf Me.OnWExecuteImageCommandOperationCompleted
        End If
        ' CampoImg goes through the same serializer at send time, so an unserializable value
        ' surfaces as a failure of the call.
        Me.InvokeAsync("WExecuteImageCommand", New Object() {StrSql, StrConn, DbType, CampoImg}, Me.WExecuteImageCommandOperationCompleted, userState)
    End Sub
    
    Private Sub OnWExecuteImageCommandOperationCompleted(ByVal arg As Object)
        ' No listener means the Boolean outcome is lost.
        If (Not (Me.WExecuteImageCommandCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Error and Cancelled are carried across so that Result can throw on them.
            RaiseEvent WExecuteImageCommandCompleted(Me, New WExecuteImageCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same binding pattern. The action string routes the request to the SQL command operation.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WExecuteSQLCommand", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function WExecuteSQLCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Boolean
        ' Sends the statement text, connection string and DbType, in that order.
        Dim results() As Object = Me.Invoke("WExecuteSQLCommand", New Object() {StrSql, StrConn, DbType})
        ' False covers both an explicit False from the service and a missing value, because
        ' Nothing converts to False.
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BeginWExecuteSQLCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Pair with EndWExecuteSQLCommand to obtain the Boolean.
        Return Me.BeginInvoke("WExecuteSQLCommand", New Object() {StrSql, StrConn, DbType}, callback, asyncState)
    End Function
    
    Public Function EndWExecuteSQLCommand(ByVal asyncResult As System.IAsyncResult) As Boolean
        ' Any remote fault is raised here.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub WExecuteSQLCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer)
        ' No userState, so this call cannot be targeted by CancelAsync.
        Me.WExecuteSQLCommandAsync(StrSql, StrConn, DbType, Nothing)
    End Sub
    
    Public Overloads Sub WExecuteSQLCommandAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal userState As Object)
        ' The delegate is created once and reused for every call.
        If (Me.WExecuteSQLCommandOperationCompleted Is Nothing) Then
            Me.WExecuteSQLCommandOperationCompleted = AddressOf Me.OnWExecuteSQLCommandOperationCompleted
        End If
        ' Returns immediately. The outcome arrives through WExecuteSQLCommandCompleted.
        Me.InvokeAsync("WExecuteSQLCommand", New Object() {StrSql, StrConn, DbType}, Me.WExecuteSQLCommandOperationCompleted, userState)
    End Sub
    
    Private Sub OnWExecuteSQLCommandOperationCompleted(ByVal arg As Object)
        ' Completion is silently dropped when no handler is attached.
        If (Not (Me.WExecuteSQLCommandCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Raised on the context captured when the call started.
            RaiseEvent WExecuteSQLCommandCompleted(Me, New WExecuteSQLCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same binding pattern. The action string routes the request to the scalar query operation.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WQueryScalar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function WQueryScalar(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Object
        ' Sends the same three arguments as WExecuteSQLCommand, but expects an untyped value back.
        Dim results() As Object = Me.Invoke("WQueryScalar", New Object() {StrSql, StrConn, DbType})
        ' Returned uncast. The runtime type is whatever the serializer built from the response,
        ' and it may be Nothing, so callers must check it before converting.
        Return results(0)
    End Function
    
    Public Function BeginWQueryScalar(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Pair with EndWQueryScalar to obtain the value.
        Return Me.BeginInvoke("WQueryScalar", New Object() {StrSql, StrConn, DbType}, callback, asyncState)
    End Function
    
    Public Function EndWQueryScalar(ByVal asyncResult As System.IAsyncResult) As Object
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Also returned uncast, as in the blocking form.
        Return results(0)
    End Function
    
    Public Overloads Sub WQueryScalarAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer)
        ' Passes Nothing as userState.
        Me.WQueryScalarAsync(StrSql, StrConn, DbType, Nothing)
    End Sub
    
    Public Overloads Sub WQueryScalarAsync(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal userState As Object)
        ' Lazy one-time creation of the completion delegate.
        If (Me.WQueryScalarOperationCompleted Is Nothing) Then
            Me.WQueryScalarOperationCompleted = AddressOf Me.OnWQueryScalarOperationCompleted
        End If
        ' The outcome arrives through WQueryScalarCompleted.
        Me.InvokeAsync("WQueryScalar", New Object() {StrSql, StrConn, DbType}, Me.WQueryScalarOperationCompleted, userState)
    End Sub
    
    Private Sub OnWQueryScalarOperationCompleted(ByVal arg As Object)
        ' Skips raising when no handler is attached.
        If (Not (Me.WQueryScalarCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The handler reads the untyped value from WQueryScalarCompletedEventArgs.Result.
            RaiseEvent WQueryScalarCompleted(Me, New WQueryScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Makes the base class's protected CancelAsync public. A pending Async call started with the
    ''' same userState then completes with Cancelled set, and its Result throws.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

''' <summary>
''' Event data for GetElencoCampiAsync. It holds the raw results array and defers the typed cast
''' until Result is read.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetElencoCampiCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The raw response array from the base protocol; the return value sits at index 0.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so only code in this assembly, such as the completion handler, creates instances.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As System.Data.DataTable
        Get
            ' Throws if the call failed or was cancelled. Error is wrapped in a
            ' TargetInvocationException, and cancellation raises an InvalidOperationException.
            ' Handlers should check Error and Cancelled first.
            Me.RaiseExceptionIfNecessary
            ' Nothing from the service yields a Nothing DataTable.
            Return CType(Me.results(0),System.Data.DataTable)
        End Get
    End Property
End Class

''' <summary>
''' Event data for GetWDataSetAsync, with the same deferred-cast design.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetWDataSetCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' Created only by the proxy's completion handler.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As System.Data.DataSet
        Get
            ' Throws on failure or cancellation before the array is touched.
            Me.RaiseExceptionIfNecessary
            ' A Nothing response gives a Nothing DataSet.
            Return CType(Me.results(0),System.Data.DataSet)
        End Get
    End Property
End Class

''' <summary>
''' Event data for GetWDataTableAsync.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetWDataTableCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As System.Data.DataTable
        Get
            ' Guards against reading results from a failed or cancelled call.
            Me.RaiseExceptionIfNecessary
            ' The return value is at index 0.
            Return CType(Me.results(0),System.Data.DataTable)
        End Get
    End Property
End Class

''' <summary>
''' Event data for WExecuteImageCommandAsync.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class WExecuteImageCommandCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            ' Throws on failure or cancellation, so False here never means an error.
            Me.RaiseExceptionIfNecessary
            ' Nothing converts to False, so a missing value reads as False.
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Event data for WExecuteSQLCommandAsync.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class WExecuteSQLCommandCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            ' Throws on failure or cancellation.
            Me.RaiseExceptionIfNecessary
            ' As in the blocking call, Nothing becomes False.
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Event data for WQueryScalarAsync.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class WQueryScalarCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Object
        Get
            ' Throws on failure or cancellation.
            Me.RaiseExceptionIfNecessary
            ' Returned uncast. Handlers must check for Nothing and test the runtime type
            ' themselves.
            Return Me.results(0)
        End Get
    End Property
End Class
