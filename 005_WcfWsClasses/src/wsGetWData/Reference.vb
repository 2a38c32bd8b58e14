' Defines handler signatures for the completion events of asynchronous calls on a SOAP web service
' client built on System.Web.Services. There is one handler per operation: field lists, data sets
' and tables, data writes, image and SQL commands, and scalar queries. Each handler receives the
' sender and an event-argument object. SetWData uses the plain AsyncCompletedEventArgs, so its
' completion carries only error and cancellation state, no result. The other handlers use
' operation-specific argument types that carry the call's result.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsGetWData
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub GetElencoCampiCompletedEventHandler(ByVal sender As Object, ByVal e As GetElencoCampiCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub GetWDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As GetWDataSetCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub GetWDataTableCompletedEventHandler(ByVal sender As Object, ByVal e As GetWDataTableCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub SetWDataCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub WExecuteImageCommandCompletedEventHandler(ByVal sender As Object, ByVal e As WExecuteImageCommandCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub WExecuteSQLCommandCompletedEventHandler(ByVal sender As Object, ByVal e As WExecuteSQLCommandCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub WQueryScalarCompletedEventHandler(ByVal sender As Object, ByVal e As WQueryScalarCompletedEventArgs)
    
End Namespace
