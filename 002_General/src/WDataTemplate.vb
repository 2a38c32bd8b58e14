''' <summary>
''' Declares five data-access functions, each taking the connection string and a numeric database
''' type on every call. They return a DataTable, DataSet, Boolean or Object from a SQL string or a
''' table name.
''' </summary>
Public Interface WDataTemplate
    Function GetElencoCampi(ByVal table As String, ByVal StrConn As String, ByVal DbType As Integer) As DataTable
    Function GetWDataSet(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping As List(Of String)) As DataSet
    Function GetWDataTable(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping As List(Of String)) As DataTable
    Function WExecuteSQLCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Boolean
    Function WQueryScalar(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Object
End Interface
