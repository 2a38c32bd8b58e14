Imports System.Data
Imports System.Data.Common
Imports cryptKey

''' <summary>
''' Keeps named SQL texts in the OBJ_SQL table. Every method except the SaveSQL overload that takes
''' a ParamGriglie first builds a fresh ParamGriglie and copies its connection string and database
''' type into the shared helper before querying.
''' </summary>
Public Class SQLHelper

    ''' <summary>
    ''' Shared by all methods. Its ConnectionString and DataBase are overwritten at the start of
    ''' each call, so the last caller's settings stay on it afterwards.
    ''' </summary>
    Dim _myUtil As New General
    ''' <summary>
    ''' Replaced by a new instance in each parameterless method. The SaveSQL overload that takes a
    ''' ParamGriglie leaves it untouched.
    ''' </summary>
    Dim _gridSettings As ParamGriglie

    ''' <summary>
    ''' Result codes for the write methods. Each method starts from the failure value for its own
    ''' operation and switches to Ok only after the command runs without throwing.
    ''' </summary>
    Public Enum Errore
        Ok = 0
        Exsist = 1
        ErrorInsert = 2
        ErrorUpdate = 3
        ErrorDelete = 4
    End Enum

    ''' <summary>
    ''' Doubles every single quote and then trims, writing the result back through ByRef. For
    ''' example, " O'Neil " becomes "O''Neil".
    ''' </summary>
    Public Sub RemoveQuote(ByRef _sql As String)
        _sql = _sql.Replace("'", "''").Trim
    End Sub

    Public Function SaveSQL(ByVal _name As String, ByVal _sql As String) As errore
        _gridSettings = New ParamGriglie
        Dim dt As DataTable
        Dim strSQL As String
        Dim _errore As errore = errore.ErrorInsert
        ' Upper-casing and trimming come before escaping, so the lookup and the insert both use
        ' the same normalised, escaped name. For example, " report" and "REPORT" are treated as
        ' the same name.
        _name = _name.Trim.ToUpper
        RemoveQuote(_sql)
        RemoveQuote(_name)


        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        strSQL = "SELECT * FROM OBJ_SQL WHERE Nome='" & _name & "'"

        dt = _myUtil.getDataTable(CommandType.Text, strSQL, "OBJ_SQL", "SQLHelper.vb r.48", "", "")
        ' Any existing row with this name makes the method return Exsist without inserting.
        If dt.Rows.Count > 0 Then
            _errore = errore.Exsist
        Else
            Try
                strSQL = "INSERT INTO OBJ_SQL ([Nome],[SQL]) VALUES ('" & _name & "','" & _sql & "')"
                _myUtil.ExecuteSQLCommand(strSQL, "SQLHelper.vb R.54", "", CommandType.Text, "")
                _errore = errore.Ok
            Catch ex As Exception
                ' The exception itself is discarded, so callers see only ErrorInsert.
                _errore = errore.ErrorInsert
            End Try

        End If
        Return _errore
    End Function


    ''' <summary>
    ''' Returns every stored row, sorted by Nome.
    ''' </summary>
    Public Function GetSQLs() As DataTable
        _gridSettings = New ParamGriglie
        Dim dt As DataTable
        Dim strSQL As String

        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        strSQL = "SELECT * FROM OBJ_SQL ORDER BY Nome"

        dt = _myUtil.getDataTable(CommandType.Text, strSQL, "OBJ_SQL", "SQLHelper.vb r.73", "", "")

        Return dt

    End Function


    ''' <summary>
    ''' Only quotes are doubled here; the name is not upper-cased or trimmed, so it must be passed
    ''' exactly as stored. SaveSQL stores names in upper case.
    ''' </summary>
    Public Function GeSQLByNome(nome As String) As String
        _gridSettings = New ParamGriglie
        Dim strSQL As String

        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        strSQL = "SELECT SQL FROM OBJ_SQL WHERE Nome = '" & Replace(nome, "'", "''") & "'"

        Return CStr(_myUtil.QueryScalar(CommandType.Text, strSQL, "OBJ_SQL", "SQLHelper.vb r.85", ""))


    End Function

    ''' <summary>
    ''' Updates the row with the given Id. The name is normalised the same way as in SaveSQL, but no
    ''' existence lookup is run first. Last_Edit takes the database's current time.
    ''' </summary>
    Public Function EditSQL(_id As Integer, ByVal _name As String, ByVal _sql As String) As errore
        _gridSettings = New ParamGriglie
        Dim strSQL As String
        Dim _errore As errore = errore.ErrorUpdate


        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData


        RemoveQuote(_sql)
        ' _sql was already escaped and trimmed by RemoveQuote on the line above.
        strSQL = "UPDATE [OBJ_SQL] SET [Nome]='" & _name.ToUpper.Trim.Replace("'", "''") & "', [SQL]='" & _sql.Trim & "', [Last_Edit]=CURRENT_TIMESTAMP WHERE Id=" & _id.ToString


        Try
            _myUtil.ExecuteSQLCommand(strSQL, "SQLHelper.vb r.91", "", CommandType.Text, "")
            _errore = errore.Ok
        Catch ex As Exception
            _errore = errore.ErrorUpdate
        End Try
        Return _errore
    End Function

    ''' <summary>
    ''' Matches rows by Nome instead of Id. The name is used as given apart from quote doubling, so
    ''' callers must pass the upper-case form that SaveSQL stores.
    ''' </summary>
    Public Function EditSQLByAmbito(_name As String, ByVal _sql As String) As errore
        _gridSettings = New ParamGriglie
        Dim strSQL As String
        Dim _errore As errore = errore.ErrorUpdate

        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData


        RemoveQuote(_sql)
        strSQL = "UPDATE [OBJ_SQL] SET [SQL]='" & _sql.Trim & "', [Last_Edit]=CURRENT_TIMESTAMP WHERE Nome='" & _name.ToString.Replace("'", "''") & "'"


        Try
            _myUtil.ExecuteSQLCommand(strSQL, "SQLHelper.vb r.130", "", CommandType.Text, "")
            _errore = errore.Ok
        Catch ex As Exception
            _errore = errore.ErrorUpdate
        End Try
        Return _errore
    End Function

    Public Function DeleteSQL(_id As Integer) As errore
        _gridSettings = New ParamGriglie
        Dim strSQL As String
        ' If the delete throws, the empty Catch below leaves this value in place, so ErrorDelete
        ' is returned.
        Dim _errore As errore = errore.ErrorDelete

        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData


        strSQL = "DELETE FROM [OBJ_SQL] WHERE id=" & _id.ToString

        Try
            _myUtil.ExecuteSQLCommand(strSQL, "SQLHelper.vb r.110", "", CommandType.Text, "")
            _errore = errore.Ok
        Catch ex As Exception

        End Try

        Return _errore
    End Function


    ''' <summary>
    ''' Returns the SQL text of the first row whose Nome equals the upper-cased, trimmed name, or ""
    ''' when no row matches.
    ''' </summary>
    Public Function SQL(_name As String) As String
        _gridSettings = New ParamGriglie
        Dim dt As DataTable
        Dim strSQL As String
        Dim s As String = ""

        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        strSQL = "SELECT [SQL] FROM [OBJ_SQL] WHERE [Nome]='" & _name.ToUpper.Trim.Replace("'", "''") & "'"

        dt = _myUtil.getDataTable(CommandType.Text, strSQL, "OBJ_SQL", "SQLHelper.vb r.128", "", "")
        If dt.Rows.Count > 0 Then
            s = dt.Rows(0).Item("SQL").ToString
        End If

        Return s

    End Function


    ''' <summary>
    ''' Same steps as the other SaveSQL, but the connection settings come from the caller's
    ''' ParamGriglie instead of a new one.
    ''' </summary>
    Public Function SaveSQL(ByVal _setting As ParamGriglie, ByVal _name As String, ByVal _sql As String) As errore
        Dim dt As DataTable
        Dim strSQL As String
        Dim _errore As errore = errore.ErrorInsert
        _name = _name.Trim.ToUpper
        RemoveQuote(_sql)
        RemoveQuote(_name)


        _myUtil.ConnectionString = _setting.DataConnSQL
        _myUtil.DataBase = _setting.dbTypeData

        strSQL = "SELECT * FROM OBJ_SQL WHERE Nome='" & _name & "'"

        dt = _myUtil.getDataTable(CommandType.Text, strSQL, "OBJ_SQL", "SQLHelper.vb r.48", "", "")
        If dt.Rows.Count > 0 Then
            _errore = errore.Exsist
        Else
            Try
                strSQL = "INSERT INTO OBJ_SQL ([Nome],[SQL]) VALUES ('" & _name & "','" & _sql & "')"
                _myUtil.ExecuteSQLCommand(strSQL, "SQLHelper.vb R.54", "", CommandType.Text, "")
                _errore = errore.Ok
            Catch ex As Exception
                _errore = errore.ErrorInsert
            End Try

        End If
        Return _errore
    End Function

End Class
