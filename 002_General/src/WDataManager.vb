''' <summary>
''' Serves the WDataTemplate interface by running caller-supplied SQL on a chosen database and
''' returning a DataSet, a DataTable, a scalar or a success flag. Each public method first points
''' the shared myUtil helper at either the caller's connection string or the default from
''' ParamGriglie, then picks the database type. These settings persist in the instance until the
''' next call overwrites them. GetElencoCampi reads its query from OBJ_SQL and runs it through a
''' separate helper. An optional field mapping adds alias columns that mirror source columns.
''' </summary>
Public Class WDataManager
    Implements WDataTemplate

    Dim myUtil As New General
    Dim GridSettings As New ParamGriglie

    Private Shared Function SqlEscape(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    Public Function GetElencoCampi(ByVal ambito As String, ByVal StrConn As String, ByVal DbType As Integer) As DataTable Implements WDataTemplate.GetElencoCampi

        Dim StrSql As String = ""
        myUtil.ConnectionString = GridSettings.DataConnOBJ
        myUtil.DataBase = General.DataBaseType.MSSqlServer

        Dim SQL As String = myUtil.QueryScalar(CommandType.Text, "SELECT SQL FROM OBJ_SQL WHERE Nome = '" & SqlEscape(ambito) & "'", "WDM.vb r34", "", "")
        SQL = SQL.Replace("{@valore}", "1")


        Dim myUtil2 As New General
        If Not String.IsNullOrEmpty(StrConn) Then
            ' Any connection string containing a pipe keeps only the text after the first pipe, so
            ' "a|Server=x" gives "Server=x".
            If StrConn.Contains("|") Then StrConn = StrConn.Split("|")(1)
            myUtil2.StringConnection = StrConn
        Else
            myUtil2.ConnectionString = GridSettings.DataConn
        End If
        ' A DbType of 0 or less falls back to the configured database type.
        If DbType > 0 Then
            myUtil2.DataBase = DbType
        Else
            myUtil2.DataBase = GridSettings.dbTypeData
        End If

        Dim dt As DataTable = myUtil2.getDataTable(CommandType.Text, SQL, "dtCampi", "wDataManager.vb r37", "", "")
        Dim dt2 As New DataTable
        dt2.Columns.Add("COLUMN_NAME")
        dt2.Columns.Add("COLUMN_TYPE")
        Dim row As DataRow
        For Each c As DataColumn In dt.Columns
            row = dt2.NewRow
            row("COLUMN_NAME") = c.ColumnName
            row("COLUMN_TYPE") = c.DataType.Name
            dt2.Rows.Add(row)
        Next
        Return dt2

    End Function

    Public Function GetWDataSet(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping As List(Of String)) As DataSet Implements WDataTemplate.GetWDataSet

        Try
            If Not String.IsNullOrEmpty(StrConn) Then
                If (StrConn.StartsWith("{") OrElse StrConn.ToLower.StartsWith("http://")) AndAlso StrConn.Contains("|") Then
                    myUtil.StringConnection = StrConn.Split("|")(1)
                Else
                    myUtil.StringConnection = StrConn
                End If
            Else
                myUtil.ConnectionString = GridSettings.DataConn
            End If

            If DbType > 0 Then
                myUtil.DataBase = DbType
            Else
                myUtil.DataBase = GridSettings.dbTypeData
            End If

            Dim dts As DataSet = myUtil.getDataSet(CommandType.Text, StrSql, dName, "WDataManager.vb r23", "", "")
            ' GetDtWithTableNameInColumns adds the alias columns to each table of dts in place, so
            ' the returned set carries them.
            If fieldMapping IsNot Nothing Then

                Dim newDS As New DataSet
                For index = 0 To dts.Tables.Count - 1
                    newDS.Tables.Add(GetDtWithTableNameInColumns(dts.Tables(index), fieldMapping).Copy)
                Next

            End If
            Return dts
        Catch ex As Exception
            ' Logging runs on the default connection, whatever connection the failed query used.
            myUtil.ConnectionString = GridSettings.DataConn
            myUtil.ScriviLog(General.MessageType.Errore, ex.Message, ex.StackTrace, "GetWDataSet", "", "", "")
            Return Nothing
        End Try
    End Function


    Public Function GetWDataTable(ByVal StrSql As String, ByVal dName As String, ByVal StrConn As String, ByVal DbType As Integer, ByVal fieldMapping As List(Of String)) As DataTable Implements WDataTemplate.GetWDataTable

        Try
            Dim dt As DataTable
            If Not String.IsNullOrEmpty(StrConn) Then
                If (StrConn.StartsWith("{") OrElse StrConn.ToLower.StartsWith("http://")) AndAlso StrConn.Contains("|") Then
                    myUtil.StringConnection = StrConn.Split("|")(1)
                Else
                    myUtil.StringConnection = StrConn
                End If
            Else
                myUtil.ConnectionString = GridSettings.DataConn
            End If

            If DbType > 0 Then
                myUtil.DataBase = DbType
            Else
                myUtil.DataBase = GridSettings.dbTypeData
            End If

            dt = myUtil.getDataTable(CommandType.Text, StrSql, dName, "WDataManager.vb R118", "", "")
            If fieldMapping IsNot Nothing Then
                dt = GetDtWithTableNameInColumns(dt, fieldMapping)
            End If
            Return dt
        Catch ex As Exception
            myUtil.ConnectionString = GridSettings.DataConn
            myUtil.ScriviLog(General.MessageType.Errore, "GetWDataTable", ex.Message & vbCrLf & ex.StackTrace, "WDataManager.vb", "", "", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For each mapping entry "SOURCE|ALIAS" whose source matches a column name, ignoring case,
    ''' adds a column named ALIAS whose Expression is the source column, so both always show the
    ''' same value. For example, "cust_name|Name" adds a Name column mirroring CUST_NAME. The table
    ''' is changed in place and then returned.
    ''' </summary>
    Private Function GetDtWithTableNameInColumns(myDt As DataTable, fieldMapping As List(Of String)) As DataTable

        Try
            Dim dc() As DataColumn = Nothing
            ' Columns are copied to an array first because the loop adds columns to the collection
            ' it would otherwise be enumerating.
            ReDim dc(myDt.Columns.Count - 1)
            myDt.Columns.CopyTo(dc, 0)

            Dim fieldMapped As String
            For Each column As DataColumn In dc

                Dim mappedItems = fieldMapping.Where(Function(f) f.ToUpper.StartsWith(column.ColumnName.ToUpper & "|")).Select(Function(f) f)
                If mappedItems(0) IsNot Nothing Then
                    fieldMapped = mappedItems(0).ToString.Split("|")(1)
                    myDt.Columns.Add(fieldMapped, column.DataType)
                    myDt.Columns(fieldMapped).Expression = column.ColumnName
                End If

            Next

            Return myDt
        Catch ex As Exception
            myUtil.ConnectionString = GridSettings.DataConn
            myUtil.ScriviLog(General.MessageType.Errore, ex.Message, ex.StackTrace, "GetDtWithTableNameInColumns", "", "", "")
            ' Errors are logged on the default connection and passed on to the caller.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Unlike the read methods, this one uses the connection string whole, with or without a pipe,
    ''' and returns what ExecuteSQLCommand reports.
    ''' </summary>
    Public Function WExecuteSQLCommand(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Boolean Implements WDataTemplate.WExecuteSQLCommand
        If Not String.IsNullOrEmpty(StrConn) Then
            myUtil.StringConnection = StrConn
        Else
            myUtil.ConnectionString = GridSettings.DataConn
        End If

        If DbType > 0 Then
            myUtil.DataBase = DbType
        Else
            myUtil.DataBase = GridSettings.dbTypeData
        End If

        Return myUtil.ExecuteSQLCommand(StrSql, "WDataManager.vb R70", "", CommandType.Text, "")

    End Function

    ''' <summary>
    ''' Connection and database type are chosen as in WExecuteSQLCommand; returns the value from
    ''' QueryScalar.
    ''' </summary>
    Public Function WQueryScalar(ByVal StrSql As String, ByVal StrConn As String, ByVal DbType As Integer) As Object Implements WDataTemplate.WQueryScalar
        If Not String.IsNullOrEmpty(StrConn) Then
            myUtil.StringConnection = StrConn
        Else
            myUtil.ConnectionString = GridSettings.DataConn
        End If

        If DbType > 0 Then
            myUtil.DataBase = DbType
        Else
            myUtil.DataBase = GridSettings.dbTypeData
        End If
        Return myUtil.QueryScalar(CommandType.Text, StrSql, "WDataManager.vb R80", "", "")

    End Function

End Class
