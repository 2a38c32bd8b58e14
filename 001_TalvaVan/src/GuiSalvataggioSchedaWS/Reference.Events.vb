' Declares the callback delegate types for the Completed events of three SOAP client proxies, one
' namespace per proxy. Under the event-based asynchronous pattern of System.Web.Services, a
' proxy's XxxAsync call later raises XxxCompleted. A handler of the matching delegate then
' receives the proxy as sender and an XxxCompletedEventArgs holding the outcome. The delegates
' hold no logic, and each argument type they name must exist in the same namespace, so renaming
' one side means renaming the other.
Option Strict On
Option Explicit On


Namespace GuiSalvataggioSchedaWS
    
    ''' <summary>
    ''' The sender passed to handlers of these delegates is typed as Object, so a handler must cast
    ''' it to reach the proxy.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub SaveOdlCompletedEventHandler(ByVal sender As Object, ByVal e As SaveOdlCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub SaveCompletedEventHandler(ByVal sender As Object, ByVal e As SaveCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub GetProgDocCompletedEventHandler(ByVal sender As Object, ByVal e As GetProgDocCompletedEventArgs)
    
End Namespace

Namespace wsGetWData
    
    ''' <summary>
    ''' The wsGetWData delegates have the same shape, and each is paired with its own typed result
    ''' arguments.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub WQueryScalarCompletedEventHandler(ByVal sender As Object, ByVal e As WQueryScalarCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub WExecuteSQLCommandCompletedEventHandler(ByVal sender As Object, ByVal e As WExecuteSQLCommandCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub WExecuteImageCommandCompletedEventHandler(ByVal sender As Object, ByVal e As WExecuteImageCommandCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub GetWDataTableCompletedEventHandler(ByVal sender As Object, ByVal e As GetWDataTableCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub GetWDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As GetWDataSetCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub GetElencoCampiCompletedEventHandler(ByVal sender As Object, ByVal e As GetElencoCampiCompletedEventArgs)
    
End Namespace

Namespace wsGeoLocation
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub RetriveObjectLocalizationCompletedEventHandler(ByVal sender As Object, ByVal e As RetriveObjectLocalizationCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub VersionCompletedEventHandler(ByVal sender As Object, ByVal e As VersionCompletedEventArgs)
    
End Namespace
