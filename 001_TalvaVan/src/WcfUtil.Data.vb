' The members of WcfUtil that its grid-view helpers (WcfUtil.ViewDetail.svc.vb) and its loader classes
' (WcfUtil.Loaders.svc.vb, WcfUtil.GridLayout.svc.vb) use.
Partial Public Class WcfUtil

    ''' <summary>
    ''' Error text of the last failed DBDataset call; the helpers of WcfUtil.ViewDetail.svc.vb pass it along.
    ''' </summary>
    Private errori As String

    ''' <summary>
    ''' The stored-procedure data layer on this service's settings.
    ''' </summary>
    Private ReadOnly Property DBDataset As DBDataset
        Get
            Return New DBDataset(GridSettings)
        End Get
    End Property

    ''' <summary>
    ''' Width of a column from the length of its name: one unit a character, at least the default 5.
    ''' </summary>
    Private Shared Function LenPerWidth(name As String) As Integer
        Return Math.Max(5, Len(name))
    End Function

    Private Class DGridUtility
        ''' <summary>
        ''' The cell template of the generated columns: the appSetting "DataTableTpl", "" when unset.
        ''' </summary>
        Function RestoreDatatable() As String
            Return If(System.Configuration.ConfigurationManager.AppSettings("DataTableTpl"), "")
        End Function
    End Class

    Partial Friend NotInheritable Class FormatoVisuaLoader
        ''' <summary>
        ''' The display types whose formats CaricaFormatiVisua loads.
        ''' </summary>
        Friend tipiVisua As List(Of DrakeTipoVisua)
    End Class

    Partial Friend NotInheritable Class ScritturaColonne
        ''' <summary>
        ''' The column layout UpsertColumnLayout writes, one TabGriglieColonne row a column.
        ''' </summary>
        Private Colonne As List(Of DrakeGridColumn)
    End Class

End Class
