' The stored-procedure data layer of WcfUtil's grid views (WcfUtil.ViewDetail.svc.vb) and the typed
' dataset dsWebSP.dsDefaultSP it fills. A call runs "EXEC <procedure> @p0, @p1, …" with the positional
' values as the parameters, through General.General on the given settings. A table filled by a
' procedure is named after it, and SaveTable writes the table's new and changed rows back through
' that same procedure.
Imports System.Data.Common

Friend NotInheritable Class DBDataset
    Private ReadOnly GridSettings As General.ParamGriglie

    Friend Sub New(GridSettings As General.ParamGriglie)
        Me.GridSettings = GridSettings
    End Sub

    ''' <summary>
    ''' Runs the procedure for the user (named in the log when it fails): a dataset holding its result,
    ''' or Nothing with the error in errori.
    ''' </summary>
    Friend Function LoadDataSetForUser(userID As String, spName As String, ByRef errori As String, ParamArray p() As String) As DataSet
        Dim ds As New DataSet
        Return If(Run(spName, p, errori, userID, Sub(adapter) adapter.Fill(ds, spName)), ds, Nothing)
    End Function

    Friend Function LoadDataSet(spName As String, ByRef errori As String, ParamArray p() As String) As DataSet
        Return LoadDataSetForUser("", spName, errori, p)
    End Function

    ''' <summary>
    ''' The first table of a dataset.
    ''' </summary>
    Friend Function LoadDataTableFromDataSet(ds As DataSet) As DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Fills the given table with the procedure's result.
    ''' </summary>
    Friend Sub FillDataset(table As DataTable, spName As String, ByRef errori As String, ParamArray p() As String)
        Run(spName, p, errori, "", Sub(adapter) adapter.Fill(table))
    End Sub

    ''' <summary>
    ''' Runs the procedure named by the table once for each added or changed row, with the row's values
    ''' in column order; True when every call went through.
    ''' </summary>
    Friend Function SaveTable(ds As DataSet, tableIndex As Integer) As Boolean
        Dim table As DataTable = ds.Tables(tableIndex)
        Dim errori As String = Nothing
        For Each row As DataRow In table.Rows
            If row.RowState <> DataRowState.Added AndAlso row.RowState <> DataRowState.Modified Then Continue For
            Dim values = row.ItemArray.Select(Function(v) If(IsDBNull(v), Nothing, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))).ToArray()
            If Not Run(table.TableName, values, errori, "", Sub(adapter) adapter.SelectCommand.ExecuteNonQuery()) Then Return False
        Next
        table.AcceptChanges()
        Return True
    End Function

    Private Function Run(spName As String, values() As String, ByRef errori As String, utente As String, work As Action(Of DbDataAdapter)) As Boolean
        Dim util As New General.General(GridSettings, GridSettings.DataConn, GridSettings.dbTypeData)
        Dim names = Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i).ToList()
        Dim sql As String = "EXEC " & spName & " " & String.Join(", ", names)
        Dim cmd As DbCommand = util.getCommand(CommandType.Text, sql, "DBDataset.vb", "")
        Try
            If cmd Is Nothing Then Throw New InvalidOperationException(util.ReturnMessage)
            For i As Integer = 0 To values.Length - 1
                Dim prm As DbParameter = cmd.CreateParameter()
                prm.ParameterName = names(i)
                prm.Value = If(CObj(values(i)), DBNull.Value)
                cmd.Parameters.Add(prm)
            Next
            Using adapter As DbDataAdapter = DbProviderFactories.GetFactory(cmd.Connection).CreateDataAdapter()
                adapter.SelectCommand = cmd
                work(adapter)
            End Using
            Return True
        Catch ex As Exception
            errori = spName & ": " & ex.Message
            util.ScriviLog(General.General.MessageType.Errore, "DBDataset", ex.Message, "DBDataset.vb", "", sql, utente)
            Return False
        Finally
            If cmd IsNot Nothing AndAlso cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function
End Class

Namespace dsWebSP

    ''' <summary>
    ''' The typed dataset of the grid procedures: one table a procedure result, read by position.
    ''' </summary>
    Friend Class dsDefaultSP
        Inherits DataSet

        Friend ReadOnly Property NewgetGriglia As New ProcedureTable("NewgetGriglia")
        Friend ReadOnly Property sp_escape_default_gap_GetACLList As New ProcedureTable("sp_escape_default_gap_GetACLList")
        Friend ReadOnly Property sp_escape_default_gap_GetPerfezionamentoList As New ProcedureTable("sp_escape_default_gap_GetPerfezionamentoList")

        Friend Sub New()
            Tables.AddRange({NewgetGriglia, sp_escape_default_gap_GetACLList, sp_escape_default_gap_GetPerfezionamentoList})
        End Sub
    End Class

    ''' <summary>
    ''' A table of dsDefaultSP; its rows can be walked with For Each.
    ''' </summary>
    Friend Class ProcedureTable
        Inherits TypedTableBase(Of DataRow)

        Friend Sub New(name As String)
            TableName = name
        End Sub
    End Class

End Namespace
