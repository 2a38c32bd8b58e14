' The members of WcfUXManager that its grid-view operations (WcfUXManager.ViewDetail.vb,
' WcfUXManager.GridViews.svc.vb) use.
Partial Public Class WcfUXManager

    ''' <summary>
    ''' The reader of the UX grid tables on this service's settings.
    ''' </summary>
    Private ReadOnly Property Drake As Drake
        Get
            Return New Drake(GridSettings)
        End Get
    End Property

    Private Function DeleteRecord(IdACL As String) As Boolean
        Return MyUtil.InsertUpdateDelete(CommandType.Text, "DELETE FROM TabGriglieACL WHERE id = @id", "", "WcfUXManager - DeleteRecord", IdACL)
    End Function

    ''' <summary>
    ''' The display formats of a list of display types, by the query of WcfUtil.FormatoVisuaLoader.CaricaFormatiVisua.
    ''' </summary>
    Private Class CDP_ACL
        Private ReadOnly GridSettings As General.ParamGriglie

        Sub New(GridSettings As General.ParamGriglie)
            Me.GridSettings = GridSettings
        End Sub

        Function GetDrakeFormatoTabACL(lista As List(Of DrakeTipoVisua)) As List(Of DrakeFormatoVisua)
            Dim sql As String = Global.TalvaVan.WcfUtil.FormatoVisuaLoader.FormatiVisuaSql(lista?.Select(Function(t) t.Codice).ToList())
            Dim util As New General.General(GridSettings, GridSettings.DataConn, GridSettings.dbTypeData)
            Dim dt As DataTable = util.getDataTable(CommandType.Text, sql, "FormatoVisua", "WcfUXManager - CDP_ACL")
            Dim listaFormati As New List(Of DrakeFormatoVisua)
            If dt Is Nothing Then Return listaFormati
            For Each dr As DataRow In dt.Rows
                listaFormati.Add(New DrakeFormatoVisua With {
                    .Valore = If(Not IsDBNull(dr("Valore")), dr("Valore"), ""),
                    .Testo = If(Not IsDBNull(dr("Testo")), dr("Testo"), ""),
                    .IdVisua = If(Not IsDBNull(dr("IdVisua")), dr("IdVisua"), ""),
                    .Ordine = If(Not IsDBNull(dr("Ordine")), dr("Ordine"), "")})
            Next
            Return listaFormati
        End Function
    End Class

End Class

''' <summary>
''' Reads of the UX grid tables (TBDOMANDAOWNER, TBUXGRID_*, TBVISUALIZZAZIONI_GRID) for WcfUXManager,
''' each on a General.General of its own.
''' </summary>
Friend NotInheritable Class Drake
    Private ReadOnly GridSettings As General.ParamGriglie

    Friend Sub New(GridSettings As General.ParamGriglie)
        Me.GridSettings = GridSettings
    End Sub

    Friend Function ReadDataSet(sql As String) As DataSet
        Dim util As New General.General(GridSettings, GridSettings.DataConn, GridSettings.dbTypeData)
        Return util.getDataSet(CommandType.Text, sql, "Drake", "Drake.ReadDataSet")
    End Function
End Class
