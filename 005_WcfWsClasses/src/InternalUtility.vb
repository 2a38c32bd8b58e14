Imports General
Imports System.Data
Imports System.Web
''' <summary>
''' Runs lookups against the data connection held in GridSettings. Before each query it copies that
''' connection string and database type into MyUtil, so the shared helper always points at that
''' store.
''' </summary>
Public Class InternalUtility
    Private GridSettings As General.ParamGriglie
    Private MyUtil As General.General
    Private wsUtility As WcfUtility



    Public Sub New()
        GridSettings = New General.ParamGriglie
        MyUtil = New General.General(GridSettings)
        wsUtility = New WcfUtility()
    End Sub

    Public Sub New(ByVal client As String, ByVal server As String, ByVal url As String)
        GridSettings = New General.ParamGriglie(client, server, url)
        MyUtil = New General.General(GridSettings)

        wsUtility = New WcfUtility(GridSettings.Cliente, GridSettings.Server, GridSettings.GUIAppURL)
    End Sub

    ''' <summary>
    ''' Reuses the caller's settings and helper objects without reconfiguring them, so queries here
    ''' run with whatever state those objects already carry.
    ''' </summary>
    Public Sub New(ByVal grdstt As General.ParamGriglie, ByVal util As General.General)
        GridSettings = grdstt
        MyUtil = util
    End Sub

    Public Function GetColumnInfoByFieldname(ByVal NomeCampo As String) As DataTable
        Try
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData
            ' Single quotes are doubled so the name stays one SQL string literal, e.g. O'Hara is
            ' sent as 'O''Hara'. Any exception yields Nothing instead of a table, so callers must
            ' check for it.
            Return MyUtil.getDataTable(CommandType.Text, "exec dbo.dsutility_getColumnInfoByFieldname @NomeCampo = '" & Replace(NomeCampo, "'", "''") & "'", "dtColumns", "InternalUtility.vb r40", "", "")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function getIsEstesa(ByVal NomeTabella As String) As Boolean
        Try
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData
            Dim res As Integer = MyUtil.QueryScalar(CommandType.Text, "select IsEstesa from CRM_DEF_TABELLE_MODULI where NomeTabella='" & Replace(NomeTabella, "'", "''") & "'", "InternalUtility.vb r15", "", "")
            ' Any nonzero IsEstesa value counts as true. A failed query or conversion returns
            ' False, which reads the same as a table that is not extended.
            Return res <> 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function getAllFieldForSheetByModules(ByVal _module As String) As DataTable
        ' A bare module name is wrapped in pipes and percent signs, e.g. CRM becomes %|CRM|%. A
        ' value that already starts with % is passed on unchanged.
        If Not _module.StartsWith("%") Then _module = "%|" & _module & "|%"
        Try
            MyUtil.ConnectionString = GridSettings.DataConn
            MyUtil.DataBase = GridSettings.dbTypeData
            Return MyUtil.getDataTable(CommandType.Text, "EXEC dbo.dsutility_GetAllAliasFieldAndInfoByModule @Modulo = '" & Replace(_module, "'", "''") & "'", "dt", "InternalUtility.vb r29", "", "")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
