Imports General

Public Class SQLHelper


    ''' <summary>
    ''' Shared helper built once in the constructor; each method sets its ConnectionString and
    ''' DataBase again before use, so the last values set never leak into the next call.
    ''' </summary>
    Dim _myUtil As General.General
    ''' <summary>
    ''' Supplies DataConnSQL and dbTypeData to every method except the SaveSQL overload that
    ''' receives its own settings.
    ''' </summary>
    Dim _gridSettings As ParamGriglie
    ''' <summary>
    ''' Enumerator per definire gli errori
    ''' </summary>
    Public Enum Errore
        ''' <summary>
        ''' Status codes returned by the save, edit and delete methods; read and lookup methods
        ''' return data instead.
        ''' </summary>
        Ok = 0
        Exsist = 1
        ErrorInsert = 2
        ErrorUpdate = 3
        ErrorDelete = 4
    End Enum

    ''' <summary>
    ''' When no settings are passed, a new default ParamGriglie is created, and the helper is built
    ''' from that same instance.
    ''' </summary>
    Public Sub New(Optional grdstt As General.ParamGriglie = Nothing)

        If grdstt IsNot Nothing Then
            _gridSettings = grdstt
        Else
            _gridSettings = New General.ParamGriglie
        End If
        _myUtil = New General.General(_gridSettings)

    End Sub

    ''' <summary>
    ''' ByRef replaces the caller's variable: single quotes are doubled so the text fits inside a
    ''' quoted SQL literal, then it is trimmed, e.g. " it's " becomes "it''s".
    ''' </summary>
    Public Sub RemoveQuote(ByRef _sql As String)
        _sql = _sql.Replace("'", "''").Trim()
    End Sub



    ''' <summary>
    ''' Salva SQL su tabella configurazione
    ''' </summary>
    Public Function SaveSQL(ByVal _name As String, ByVal _sql As String) As Errore

        ' Starts as ErrorInsert, so only a completed insert turns it into Ok.
        Dim _return As Errore = Errore.ErrorInsert
        ' The name is trimmed and upper-cased, so SQL(name), which normalizes the same way, can
        ' find it later, e.g. " q1 " is stored as "Q1".
        _name = _name.Trim.ToUpper
        RemoveQuote(_sql)
        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        Dim _dt As DataTable
        Dim sSQL As String = "SELECT * FROM OBJ_SQL WHERE Nome='" & _name.Replace("'", "''") & "'"
        _dt = _myUtil.getDataTable(CommandType.Text, sSQL, "OBJ_SQL", "SQLHelper.vb r.48", "", "")
        ' Any existing row with the same Nome blocks the insert and returns Exsist, so names stay
        ' unique through this path.
        If _dt.Rows.Count > 0 Then
            _return = Errore.Exsist
        Else

            Try

                ' _sql was already quote-doubled by RemoveQuote, while the name is doubled inline
                ' here.
                sSQL = "INSERT INTO OBJ_SQL ([Nome],[SQL]" & _
                    ") VALUES ('" & _name.Replace("'", "''") & "','" & _sql & "')"
                _myUtil.ExecuteSQLCommand(sSQL, "SQLHelper.vb R.54", "", CommandType.Text, "")
                _return = Errore.Ok
            Catch ex As Exception
                _return = Errore.ErrorInsert
            End Try

        End If
        Return _return
    End Function
    ''' <summary>
    ''' Returns every stored row, sorted by Nome, from the connection in the shared settings.
    ''' </summary>
    Public Function GetSQLs() As DataTable
        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        Dim _dt As DataTable
        Dim sSQL As String = "SELECT * FROM OBJ_SQL ORDER BY Nome"
        _dt = _myUtil.getDataTable(CommandType.Text, sSQL, "OBJ_SQL", "SQLHelper.vb r.73", "", "")
        Return _dt
    End Function

    ''' <summary>
    ''' Unlike SQL(name), the name is neither trimmed nor upper-cased, so it must match the stored
    ''' Nome as given.
    ''' </summary>
    Public Function GeSQLByNome(ByVal nome As String) As String
        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        Dim _return As String
        Dim sSQL = "SELECT SQL FROM OBJ_SQL WHERE Nome = '" & Replace(nome, "'", "''") & "'"
        _return = _myUtil.QueryScalar(CommandType.Text, sSQL, "OBJ_SQL", "SQLHelper.vb r.85", "")

        Return _return
    End Function
    ''' <summary>
    ''' Modifica SQL su tabella configurazione 
    ''' </summary>
    ''' <param name="_id">Identificativo</param>
    Public Function EditSQL(ByVal _id As Integer, ByVal _name As String, ByVal _sql As String) As Errore
        ' Rewrites both Nome and SQL of the row with this Id and stamps Last_Edit with the
        ' database's current time.
        Dim _return As Errore = Errore.ErrorUpdate
        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData
        RemoveQuote(_sql)
        ' The name gets the same trim and upper-case as in SaveSQL, so an edited row can still be
        ' found by SQL(name).
        Dim sSQL As String = "UPDATE [OBJ_SQL] SET [Nome]='" & _name.ToUpper.Trim.Replace("'", "''") & "', [SQL]='" _
        & _sql.Trim & "', [Last_Edit]=CURRENT_TIMESTAMP WHERE Id=" _
        & _id.ToString
        Try
            _myUtil.ExecuteSQLCommand(sSQL, "SQLHelper.vb r.91", "", CommandType.Text, "")
            _return = Errore.Ok
        Catch ex As Exception
            _return = Errore.ErrorUpdate
        End Try
        Return _return
    End Function

    ''' <summary>
    ''' Matches on Nome exactly as passed, without trim or upper-case, and changes only the SQL text
    ''' and Last_Edit.
    ''' </summary>
    Public Function EditSQLByAmbito(ByVal _name As String, ByVal _sql As String) As Errore
        Dim _return As Errore = Errore.ErrorUpdate
        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData
        RemoveQuote(_sql)
        Dim sSQL As String = "UPDATE [OBJ_SQL] SET [SQL]='" _
        & _sql.Trim & "', [Last_Edit]=CURRENT_TIMESTAMP WHERE Nome='" _
        & _name.ToString.Replace("'", "''") & "'"
        Try
            _myUtil.ExecuteSQLCommand(sSQL, "SQLHelper.vb r.130", "", CommandType.Text, "")
            _return = Errore.Ok
        Catch ex As Exception
            _return = Errore.ErrorUpdate
        End Try
        Return _return
    End Function
    ''' <summary>
    ''' Delete SQL da tabella configurazione
    ''' </summary>
    ''' <param name="_id"> 'Identificativo</param>
    Public Function DeleteSQL(ByVal _id As Integer) As Errore
        Dim _return As Errore = Errore.ErrorDelete
        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        ' The Id is an Integer, so it is concatenated without quotes.
        Dim sSQL As String = "DELETE FROM [OBJ_SQL] WHERE id=" & _id.ToString
        ' A failure is swallowed and ErrorDelete, set at the start, is returned.
        Try
            _myUtil.ExecuteSQLCommand(sSQL, "SQLHelper.vb r.110", "", CommandType.Text, "")
            _return = Errore.Ok

        Catch ex As Exception

        End Try
        Return _return
    End Function

    ''' <summary>
    ''' Returns the stored SQL text for the normalized name, or an empty string when no row matches.
    ''' </summary>
    Public Function SQL(ByVal _name As String) As String
        Dim sSQL As String = ""
        _myUtil.ConnectionString = _gridSettings.DataConnSQL
        _myUtil.DataBase = _gridSettings.dbTypeData

        Dim _dt As DataTable
        sSQL = "SELECT [SQL] FROM [OBJ_SQL] WHERE [Nome]='" & _name.ToUpper.Trim.Replace("'", "''") & "'"
        _dt = _myUtil.getDataTable(CommandType.Text, sSQL, "OBJ_SQL", "SQLHelper.vb r.128", "", "")
        If _dt.Rows.Count > 0 Then
            ' Only the first matching row is read; SaveSQL's existence check keeps names unique
            ' when rows are added through it.
            sSQL = _dt.Rows(0).Item("SQL").ToString
        Else
            sSQL = ""
        End If
        Return sSQL


    End Function

    ''' <summary>
    ''' Salva SQL su tabella configurazione
    ''' </summary>
    Public Function SaveSQL(ByVal _setting As ParamGriglie, ByVal _name As String, ByVal _sql As String) As Errore

        Dim _return As Errore = Errore.ErrorInsert
        _name = _name.Trim.ToUpper
        RemoveQuote(_sql)
        ' Uses the passed settings instead of _gridSettings; the other methods reset the shared
        ' helper from _gridSettings on their next call.
        _myUtil.ConnectionString = _setting.DataConnSQL
        _myUtil.DataBase = _setting.dbTypeData

        Dim _dt As DataTable
        Dim sSQL As String = "SELECT * FROM OBJ_SQL WHERE Nome='" & _name.Replace("'", "''") & "'"
        _dt = _myUtil.getDataTable(CommandType.Text, sSQL, "OBJ_SQL", "SQLHelper.vb r.48", "", "")
        If _dt.Rows.Count > 0 Then
            _return = Errore.Exsist
        Else

            Try

                sSQL = "INSERT INTO OBJ_SQL ([Nome],[SQL]" & _
                    ") VALUES ('" & _name.Replace("'", "''") & "','" & _sql & "')"
                _myUtil.ExecuteSQLCommand(sSQL, "SQLHelper.vb R.54", "", CommandType.Text, "")
                _return = Errore.Ok
            Catch ex As Exception
                _return = Errore.ErrorInsert
            End Try

        End If
        Return _return
    End Function
End Class
