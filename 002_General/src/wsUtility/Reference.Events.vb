Namespace wsUtility

    ''' <summary>
    ''' Handler signature for the completion of the asynchronous GetAttribMatrInfoByCodiceFiglio
    ''' call; e carries that call's outcome to the subscriber.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribMatrInfoByCodiceFiglioCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribMatrInfoByCodiceFiglioCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous GetAttribMatrInfoByModule call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribMatrInfoByModuleCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribMatrInfoByModuleCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous GetAttribMatrInfoByPadre call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribMatrInfoByPadreCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribMatrInfoByPadreCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous GetAttribTabInfoByModule call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribTabInfoByModuleCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribTabInfoByModuleCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous GetColumnInfoByFieldname call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetColumnInfoByFieldnameCompletedEventHandler(ByVal sender As Object, ByVal e As GetColumnInfoByFieldnameCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous GetColumnInfoByModule call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetColumnInfoByModuleCompletedEventHandler(ByVal sender As Object, ByVal e As GetColumnInfoByModuleCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous GetNewCodice call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetNewCodiceCompletedEventHandler(ByVal sender As Object, ByVal e As GetNewCodiceCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous GetReturnFullText call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetReturnFullTextCompletedEventHandler(ByVal sender As Object, ByVal e As GetReturnFullTextCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous SearchCampi call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub SearchCampiCompletedEventHandler(ByVal sender As Object, ByVal e As SearchCampiCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous Version call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub VersionCompletedEventHandler(ByVal sender As Object, ByVal e As VersionCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getAliasFieldInfoForFilter call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAliasFieldInfoForFilterCompletedEventHandler(ByVal sender As Object, ByVal e As getAliasFieldInfoForFilterCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getAllFieldForSheetByModules call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAllFieldForSheetByModulesCompletedEventHandler(ByVal sender As Object, ByVal e As getAllFieldForSheetByModulesCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getAttribMatrDetailInfo call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAttribMatrDetailInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getAttribMatrDetailInfoCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getAttribTabDetailInfo call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAttribTabDetailInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getAttribTabDetailInfoCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getCAP call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getCAPCompletedEventHandler(ByVal sender As Object, ByVal e As getCAPCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getChiaviTabella call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getChiaviTabellaCompletedEventHandler(ByVal sender As Object, ByVal e As getChiaviTabellaCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getColumnIdByName call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getColumnIdByNameCompletedEventHandler(ByVal sender As Object, ByVal e As getColumnIdByNameCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getColumnInfoByID call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getColumnInfoByIDCompletedEventHandler(ByVal sender As Object, ByVal e As getColumnInfoByIDCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getProvincie call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getProvincieCompletedEventHandler(ByVal sender As Object, ByVal e As getProvincieCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getLocalita call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getLocalitaCompletedEventHandler(ByVal sender As Object, ByVal e As getLocalitaCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getInfoOwnerDomain call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getInfoOwnerDomainCompletedEventHandler(ByVal sender As Object, ByVal e As getInfoOwnerDomainCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getIsEstesa call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getIsEstesaCompletedEventHandler(ByVal sender As Object, ByVal e As getIsEstesaCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getKeyFullText call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getKeyFullTextCompletedEventHandler(ByVal sender As Object, ByVal e As getKeyFullTextCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getTipiDato call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getTipiDatoCompletedEventHandler(ByVal sender As Object, ByVal e As getTipiDatoCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getTipiDatoScalare call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getTipiDatoScalareCompletedEventHandler(ByVal sender As Object, ByVal e As getTipiDatoScalareCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getParTipiDato call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getParTipiDatoCompletedEventHandler(ByVal sender As Object, ByVal e As getParTipiDatoCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getTipoVisua call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getTipoVisuaCompletedEventHandler(ByVal sender As Object, ByVal e As getTipoVisuaCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getHelpInfoForField call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getHelpInfoForFieldCompletedEventHandler(ByVal sender As Object, ByVal e As getHelpInfoForFieldCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getSingleInfoField call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getSingleInfoFieldCompletedEventHandler(ByVal sender As Object, ByVal e As getSingleInfoFieldCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getFieldDetailInfo call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getFieldDetailInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getFieldDetailInfoCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getFieldForSheetByModules call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getFieldForSheetByModulesCompletedEventHandler(ByVal sender As Object, ByVal e As getFieldForSheetByModulesCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getFieldForSheetByModulesForFilters call; e carries
    ''' its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getFieldForSheetByModulesForFiltersCompletedEventHandler(ByVal sender As Object, ByVal e As getFieldForSheetByModulesForFiltersCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getFieldDetailInfoMAttrib call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getFieldDetailInfoMAttribCompletedEventHandler(ByVal sender As Object, ByVal e As getFieldDetailInfoMAttribCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getColumnInfoByIdAndTable call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getColumnInfoByIdAndTableCompletedEventHandler(ByVal sender As Object, ByVal e As getColumnInfoByIdAndTableCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getSpecialField call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getSpecialFieldCompletedEventHandler(ByVal sender As Object, ByVal e As getSpecialFieldCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getFieldInfoFromCodiceCampo call; e carries its
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getFieldInfoFromCodiceCampoCompletedEventHandler(ByVal sender As Object, ByVal e As getFieldInfoFromCodiceCampoCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getRelationTable call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getRelationTableCompletedEventHandler(ByVal sender As Object, ByVal e As getRelationTableCompletedEventArgs)

    ''' <summary>
    ''' Completion handler for the asynchronous getTablesByModulo call; e carries its outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getTablesByModuloCompletedEventHandler(ByVal sender As Object, ByVal e As getTablesByModuloCompletedEventArgs)

End Namespace
