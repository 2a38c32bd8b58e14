' Declares a public class named dataJson that has no members.
Imports System.Xml.Serialization
Imports Wcf_WsClasses
Imports System.Web.Script.Serialization


Public Class dataJson

End Class
