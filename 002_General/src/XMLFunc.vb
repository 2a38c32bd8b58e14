' Converts LINQ to XML objects into XmlDocument nodes by reading them through an XmlReader, and
' gives back Nothing instead of throwing when a conversion fails.
Imports System
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Net.Mail
Imports System.Xml
Imports System.Xml.Linq
Public Class XMLFunc
    Public Function XDocToXMLDoc(ByVal xdoc As XDocument) As XmlDocument
        Dim myXmlDoc As New XmlDocument

        Try
            ' A Nothing argument throws here, and the Catch turns that into a Nothing result.
            Dim xmlReader As XmlReader = xdoc.CreateReader()
            myXmlDoc.Load(xmlReader)
            xmlReader = Nothing

            Return myXmlDoc

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function XDocEToXMLDocE(ByVal xdoc As XElement) As XmlElement
        Dim myXmlDoc As New XmlDocument

        Try
            ' ReadNode builds an element owned by myXmlDoc but does not append it to that
            ' document.
            Dim tempxml As XmlElement = myXmlDoc.ReadNode(xdoc.CreateReader())
            Return tempxml

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Class
