' Stand-in for InternalUtility, another program's SOAP service that can't be had here.
'
' Only the members the back end calls (FullTextFunc): for a full-text indexed table, GetReturnFullText gives the
' column that holds the CRM record key of a row (CampiChiave of CRM_DEF_TABELLE_MODULI) and getKeyFullText the
' table's full-text key (its primary key, from sp_pkeys), both read from the same database (connection string
' "InternalUtility" of web.config).
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services

<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class InternalUtility
    Inherits WebService

    <WebMethod>
    Public Function GetReturnFullText(NomeTabella As String) As String
        Return Scalar(CommandType.Text, "SELECT CampiChiave FROM CRM_DEF_TABELLE_MODULI WHERE NomeTabella = @table_name", NomeTabella)
    End Function

    <WebMethod>
    Public Function getKeyFullText(NomeTabella As String) As String
        Return Scalar(CommandType.StoredProcedure, "sp_pkeys", NomeTabella, "COLUMN_NAME")
    End Function

    Private Function Scalar(kind As CommandType, sql As String, table As String, Optional column As String = Nothing) As String
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("InternalUtility").ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn) With {.CommandType = kind}
            cmd.Parameters.AddWithValue("@table_name", table)
            Using r As SqlDataReader = cmd.ExecuteReader()
                If Not r.Read() Then Return Nothing
                Return CStr(If(column Is Nothing, r(0), r(column)))
            End Using
        End Using
    End Function

End Class
