Imports System.Web.Services

''' <summary>The GetWData SOAP service the wsGetWData proxies call (scopes with tipoconn W): each
''' WebMethod hands on to General.WDataManager.</summary>
<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class GetWData
    Inherits WebService

    ''' <summary>
    ''' Each call builds a fresh General.WDataManager and passes the caller's own connection string
    ''' and database type, so this class keeps no state between requests.
    ''' </summary>
    <WebMethod>
    Public Function GetElencoCampi(table As String, StrConn As String, DbType As Integer) As DataTable
        Return New General.WDataManager().GetElencoCampi(table, StrConn, DbType)
    End Function

    <WebMethod>
    Public Function GetWDataSet(StrSql As String, dName As String, StrConn As String, DbType As Integer, fieldMapping() As String) As DataSet
        ' The SOAP array arrives as String(); WDataManager takes a List, so it is copied with
        ' ToList, and a Nothing array is passed on as Nothing rather than as an empty list.
        Return New General.WDataManager().GetWDataSet(StrSql, dName, StrConn, DbType, If(fieldMapping Is Nothing, Nothing, fieldMapping.ToList()))
    End Function

    <WebMethod>
    Public Function GetWDataTable(StrSql As String, dName As String, StrConn As String, DbType As Integer, fieldMapping() As String) As DataTable
        ' Same conversion of fieldMapping as GetWDataSet, but the answer is one table.
        Return New General.WDataManager().GetWDataTable(StrSql, dName, StrConn, DbType, If(fieldMapping Is Nothing, Nothing, fieldMapping.ToList()))
    End Function

    <WebMethod>
    Public Function WExecuteSQLCommand(StrSql As String, StrConn As String, DbType As Integer) As Boolean
        Return New General.WDataManager().WExecuteSQLCommand(StrSql, StrConn, DbType)
    End Function

    <WebMethod>
    Public Function WQueryScalar(StrSql As String, StrConn As String, DbType As Integer) As Object
        ' The scalar goes back as Object, serialized by the SOAP layer.
        Return New General.WDataManager().WQueryScalar(StrSql, StrConn, DbType)
    End Function

End Class
