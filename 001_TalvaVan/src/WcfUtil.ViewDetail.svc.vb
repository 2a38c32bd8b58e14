' Loads and saves grid column settings and view (ACL) settings through stored procedures called by
' DBDataset, returning lightweight DrakeGridColumn, DrakeGrid and DrakeVisualizzazione objects.
' Each method wraps its synchronous database work in Task.Run, so callers await it off the calling
' thread. Every DBDataset call shares the class's errori field, and the helper objects
' LetturaGriglia, ApplicaAcl and AclScelta receive this instance as Parent. The readers for
' mandatory and selected columns map result rows by column position 0 to 12.
' UpdateColonneACLSelezionate writes back the same fields that GetColonneSelezionate reads.
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Web.Script.Serialization
Imports General
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Twilio
Imports System.Web.Routing
Imports Newtonsoft.Json.Linq
Imports System.ServiceModel.Channels
Imports System.Runtime.Caching

Partial Public Class WcfUtil

    ''' <summary>
    ''' Builds one candidate grid column per column of the result set from
    ''' sp_escape_default_GetGridListBySelezAmbito, filtered by Ambito and Modulo. The result set's
    ''' shape, not its row data, decides which columns are offered.
    ''' </summary>
    Private Async Function GetColonneDisponibili(userID As String, Ambito As String, Modulo As String, idACL As String) As Threading.Tasks.Task(Of List(Of DrakeGridColumn))
        Return Await Task.Run(Function()
                                  Dim ls_result As New List(Of DrakeGridColumn)
                                  Dim DtsWeb As dsWebSP.dsDefaultSP

                                  Dim dgridUtility = New DGridUtility()
                                  ' One template string is fetched once and given to every column
                                  ' built below as dataTableTpl.
                                  Dim g_table As String = dgridUtility.RestoreDatatable()
                                  ' errori is the class-level field passed to every DBDataset call
                                  ' in this class, so all these methods write to the same error
                                  ' holder.
                                  Dim dataSet As DataSet = DBDataset.LoadDataSetForUser(userID, "sp_escape_default_GetGridListBySelezAmbito", errori, Ambito, Modulo)
                                  Dim dtaColumnsDisp As DataTable = DBDataset.LoadDataTableFromDataSet(dataSet)

                                  ' Loops over DataColumns, not rows, so a result set with zero
                                  ' rows still yields the full column list.
                                  For Each drc As DataColumn In dtaColumnsDisp.Columns
                                      Dim lenWidth As Integer = 0
                                      Dim newCol As New DrakeGridColumn

                                      newCol.visible = True
                                      newCol.allowColumnReordering = True
                                      newCol.sort = 0
                                      newCol.sortable = True
                                      ' Width is kept as text. Every column gets "5" except the
                                      ' three names tested below, which get "10".
                                      newCol.width = "5"
                                      lenWidth = LenPerWidth(drc.ColumnName)
                                      If drc.ColumnName = "CODICE FISCALE" Or drc.ColumnName = "CODICE_FISCALE" Or drc.ColumnName = "FULLNAME" Then
                                          newCol.width = "10"
                                      End If
                                      newCol.hdrText = drc.ColumnName
                                      newCol.colType = ""
                                      newCol.dataTableTpl = g_table
                                      newCol.fieldName = drc.ColumnName
                                      ' The ID is the column name itself. The mandatory-column
                                      ' reader instead takes a numeric ID from the data.
                                      newCol.ID = drc.ColumnName
                                      newCol.sortOrder = 1
                                      newCol.filter.pattern = ""
                                      ls_result.Add(newCol)
                                  Next

                                  Return ls_result
                              End Function).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Reads the mandatory columns for a grid and view pair, turning each returned row into a
    ''' DrakeGridColumn with its filter.
    ''' </summary>
    Private Async Function GetColonneObbligatorie(userID As String, idGriglia As String, idACL As String) As Threading.Tasks.Task(Of List(Of DrakeGridColumn))
        Return Await Task.Run(Function()
                                  Dim ls_result As New List(Of DrakeGridColumn)

                                  ' Both keys travel as a single parameter joined by "##". For
                                  ' example, idGriglia "7" and idACL "3" give "7##3".
                                  Dim arr() As String = {idGriglia + "##" + idACL}

                                  Dim dataSet As DataSet = DBDataset.LoadDataSetForUser(userID, "sp_escape_default_general_GetColonneObb", errori, arr)
                                  Dim dtaColumnsObb As DataTable = DBDataset.LoadDataTableFromDataSet(dataSet)

                                  For Each drc As DataRow In dtaColumnsObb.Rows

                                      Dim drakeGridColumn As New DrakeGridColumn

                                      ' Fields are read by position 0 to 12, so the procedure's
                                      ' column order must match this mapping exactly. CBool and
                                      ' CInt throw on DBNull or text that is not numeric.
                                      drakeGridColumn.allowColumnReordering = CBool(drc.Item(0))
                                      drakeGridColumn.colType = drc.Item(1)
                                      drakeGridColumn.dataTableTpl = drc.Item(2)
                                      drakeGridColumn.hdrText = drc.Item(3)
                                      drakeGridColumn.fieldName = drc.Item(4)
                                      drakeGridColumn.ID = CInt(drc.Item(5))
                                      drakeGridColumn.sort = CInt(drc.Item(6))
                                      drakeGridColumn.sortable = CBool(drc.Item(7))
                                      drakeGridColumn.sortOrder = CInt(drc.Item(8))
                                      drakeGridColumn.visible = CBool(drc.Item(9))
                                      drakeGridColumn.width = CInt(drc.Item(10))

                                      Dim filter As New DrakeFilter
                                      filter.operator_ = drc.Item(11)
                                      filter.pattern = drc.Item(12)
                                      drakeGridColumn.filter = filter


                                      ls_result.Add(drakeGridColumn)
                                  Next

                                  Return ls_result
                              End Function).ConfigureAwait(False)

    End Function

    ''' <summary>
    ''' Saves the view's selected columns: each one becomes a new row in the table that the update
    ''' procedure returns, then that table is saved.
    ''' </summary>
    Private Async Function UpdateColonneACLSelezionate(idACL As String, ColonneACL As List(Of DrakeGridColumn)) As Threading.Tasks.Task(Of Boolean)
        Return Await Task.Run(Function()

                                  ' Table 0 of this result set supplies the schema for the new
                                  ' rows. SaveTable below persists that same table index.
                                  Dim dataSet As DataSet = DBDataset.LoadDataSet("sp_escape_default_general_UpdColonneSel", errori, idACL)

                                  Dim dataTable As DataTable = dataSet.Tables(0)

                                  Dim row1 As DataRow
                                  Dim row2 As DataRow
                                  row2 = dataTable.NewRow()

                                  For Each drc As DrakeGridColumn In ColonneACL

                                      ' Columns whose ID is an empty string are skipped and never
                                      ' written.
                                      If drc.ID <> "" Then
                                          row1 = dataTable.NewRow()
                                          row1("ID_ACL") = idACL
                                          row1("ID") = drc.ID
                                          row1("colWidth") = drc.width
                                          row1("sortOrder") = drc.sortOrder
                                          ' Visibility is stored as the text "1" or "0" rather
                                          ' than as a Boolean.
                                          row1("visible") = If(drc.visible, "1", "0")
                                          dataSet.Tables(0).Rows.Add(row1)
                                      End If

                                  Next

                                  ' The result of SaveTable becomes the method's Boolean result.
                                  Return DBDataset.SaveTable(dataSet, 0)
                              End Function)
    End Function

    ''' <summary>
    ''' Reads the columns already chosen for a view, using the same 13-position row layout as
    ''' GetColonneObbligatorie.
    ''' </summary>
    Private Async Function GetColonneSelezionate(userID As String, idACL As String) As Threading.Tasks.Task(Of List(Of DrakeGridColumn))

        Return Await Task.Run(Function()
                                  Dim ls_result As New List(Of DrakeGridColumn)

                                  Dim arr() As String = {idACL}

                                  Dim dataSet As DataSet = DBDataset.LoadDataSetForUser(userID, "sp_escape_default_general_GetColonneSel", errori, arr)
                                  Dim dtaColumnsObb As DataTable = DBDataset.LoadDataTableFromDataSet(dataSet)

                                  For Each drc As DataRow In dtaColumnsObb.Rows

                                      Dim drakeGridColumn As New DrakeGridColumn
                                      drakeGridColumn.allowColumnReordering = CBool(drc.Item(0))
                                      drakeGridColumn.colType = drc.Item(1)
                                      drakeGridColumn.dataTableTpl = drc.Item(2)
                                      drakeGridColumn.hdrText = drc.Item(3)
                                      drakeGridColumn.fieldName = drc.Item(4)
                                      ' Unlike the mandatory reader, ID is taken without CInt, and
                                      ' sortable is assigned directly without CBool, relying on
                                      ' implicit conversion.
                                      drakeGridColumn.ID = drc.Item(5)
                                      drakeGridColumn.sort = CInt(drc.Item(6))
                                      drakeGridColumn.sortable = drc.Item(7)
                                      drakeGridColumn.sortOrder = CInt(drc.Item(8))
                                      drakeGridColumn.visible = CBool(drc.Item(9))
                                      drakeGridColumn.width = CInt(drc.Item(10))

                                      Dim filter As New DrakeFilter
                                      filter.operator_ = drc.Item(11)
                                      filter.pattern = drc.Item(12)
                                      drakeGridColumn.filter = filter

                                      ls_result.Add(drakeGridColumn)
                                  Next

                                  Return ls_result
                              End Function).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Assembles a grid's layout together with the ACL list for the user and the perfezionamento
    ''' list used to populate the detail view.
    ''' </summary>
    Private Async Function GetDettaglioGriglia(userID As String, idGriglia As String) As Threading.Tasks.Task(Of DrakeGrid)

        Return Await Task.Run(Function()

                                  Dim DtsWeb As New dsWebSP.dsDefaultSP

                                  ' Fills three tables of a typed dataset. Only the ACL and
                                  ' perfezionamento tables are read back below.
                                  DBDataset.FillDataset(DtsWeb.NewgetGriglia, "sp_escape_default_getGrigliaById", errori, idGriglia, userID)
                                  DBDataset.FillDataset(DtsWeb.sp_escape_default_gap_GetACLList, "sp_escape_default_gap_GetACLList", errori, userID)
                                  DBDataset.FillDataset(DtsWeb.sp_escape_default_gap_GetPerfezionamentoList, "sp_escape_default_gap_GetPerfezionamentoList", errori)

                                  ' The grid layout itself comes from LetturaGriglia keyed by
                                  ' idGriglia, with an empty NomeConn and this instance as Parent.
                                  Dim drakeGrid As DrakeGrid = New LetturaGriglia With {.CodGriglia = idGriglia, .NomeConn = "", .Parent = Me}.ReadGridLayout()
                                  Dim companyList As List(Of DrakeCompany) = New List(Of DrakeCompany)
                                  Dim ACLList As List(Of DrakeACL) = New List(Of DrakeACL)
                                  Dim PerfezionamentoList As List(Of DrakePerfezionamento) = New List(Of DrakePerfezionamento)

                                  ' GET ACL LIST
                                  For Each drc As DataRow In DtsWeb.sp_escape_default_gap_GetACLList
                                      Dim drakeACL As New DrakeACL

                                      ' Column 0 must hold an integer code and column 1 the
                                      ' description. CInt throws on a null code.
                                      drakeACL.codAcl = CInt(drc.Item(0))
                                      drakeACL.descrizione = drc.Item(1)

                                      ACLList.Add(drakeACL)
                                  Next

                                  ' GET PERFEZIONAMENTO LIST
                                  For Each drc As DataRow In DtsWeb.sp_escape_default_gap_GetPerfezionamentoList
                                      Dim drakePerfezionamento As New DrakePerfezionamento

                                      drakePerfezionamento.codice = CInt(drc.Item(0))
                                      drakePerfezionamento.descrizione = drc.Item(1)

                                      PerfezionamentoList.Add(drakePerfezionamento)
                                  Next

                                  ' The two lists replace whatever ACLList and PerfezionamentoList
                                  ' the layout reader set.
                                  drakeGrid.ACLList = ACLList
                                  drakeGrid.PerfezionamentoList = PerfezionamentoList

                                  Return drakeGrid
                              End Function).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Writes the general data of the view; True when the update went through.
    ''' </summary>
    Private Async Function SaveDettaglioACL(idACL As String, DettACL As DrakeVisualizzazione) As Threading.Tasks.Task(Of Boolean)
        ' Task.Run(Of Object) yields an Object, which the Return converts to Boolean.
        ' ApplyAclSetting's result must therefore be convertible to Boolean, or the await throws.
        ' The idACL argument is passed as CodGriglia.
        Return Await Task.Run(Of Object)(Function()

                                             Return New ApplicaAcl With {.AclOptions = DettACL, .CodGriglia = idACL, .Parent = Me}.ApplyAclSetting()
                                         End Function)
    End Function

    Private Async Function GetDatiACL(userID As String, idACL As String) As Threading.Tasks.Task(Of DrakeVisualizzazione)
        Return Await Task.Run(Function()
                                  ' AclScelta receives the view ID as CodGriglia and an empty
                                  ' NomeConn, matching how LetturaGriglia is set up in
                                  ' GetDettaglioGriglia.
                                  Return New AclScelta With {.CodGriglia = idACL, .NomeConn = "", .Parent = Me}.GetACLChoiced()
                              End Function).ConfigureAwait(False)
    End Function
End Class
