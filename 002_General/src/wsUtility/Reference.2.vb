Namespace wsUtility

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribMatrInfoByCodiceFiglioCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribMatrInfoByCodiceFiglioCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribMatrInfoByModuleCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribMatrInfoByModuleCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribMatrInfoByPadreCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribMatrInfoByPadreCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetAttribTabInfoByModuleCompletedEventHandler(ByVal sender As Object, ByVal e As GetAttribTabInfoByModuleCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetColumnInfoByFieldnameCompletedEventHandler(ByVal sender As Object, ByVal e As GetColumnInfoByFieldnameCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetColumnInfoByModuleCompletedEventHandler(ByVal sender As Object, ByVal e As GetColumnInfoByModuleCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetNewCodiceCompletedEventHandler(ByVal sender As Object, ByVal e As GetNewCodiceCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetReturnFullTextCompletedEventHandler(ByVal sender As Object, ByVal e As GetReturnFullTextCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub SearchCampiCompletedEventHandler(ByVal sender As Object, ByVal e As SearchCampiCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub VersionCompletedEventHandler(ByVal sender As Object, ByVal e As VersionCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAliasFieldInfoForFilterCompletedEventHandler(ByVal sender As Object, ByVal e As getAliasFieldInfoForFilterCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAllFieldForSheetByModulesCompletedEventHandler(ByVal sender As Object, ByVal e As getAllFieldForSheetByModulesCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAttribMatrDetailInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getAttribMatrDetailInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getAttribTabDetailInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getAttribTabDetailInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getCAPCompletedEventHandler(ByVal sender As Object, ByVal e As getCAPCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getChiaviTabellaCompletedEventHandler(ByVal sender As Object, ByVal e As getChiaviTabellaCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getColumnIdByNameCompletedEventHandler(ByVal sender As Object, ByVal e As getColumnIdByNameCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getColumnInfoByIDCompletedEventHandler(ByVal sender As Object, ByVal e As getColumnInfoByIDCompletedEventArgs)

End Namespace
