Namespace wsUserAndGroup

    ''' <summary>
    ''' Each delegate in this namespace pairs with exactly one EventArgs type named after the same
    ''' service operation. A handler written for one operation's completion therefore cannot be
    ''' attached to another's; sender is typed only as Object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub AddNewUserCompletedEventHandler(ByVal sender As Object, ByVal e As AddNewUserCompletedEventArgs)

    ''' <summary>
    ''' The GeneratedCode attribute on each delegate names System.Web.Services as the producing
    ''' tool, so analysis tools treat these types as generated code.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub DeleteGruppiCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteGruppiCompletedEventArgs)

    ''' <summary>
    ''' Handler shape for the completion of GetActiveUserByDomain. The result reaches the handler
    ''' only through e, so any other state the handler needs must be available to it when the event
    ''' fires.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetActiveUserByDomainCompletedEventHandler(ByVal sender As Object, ByVal e As GetActiveUserByDomainCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetDomainsCompletedEventHandler(ByVal sender As Object, ByVal e As GetDomainsCompletedEventArgs)

    ''' <summary>
    ''' Not interchangeable with GetUserFirmaCompletedEventHandler below despite the related
    ''' operation names, because each delegate fixes its own EventArgs type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetFirmaOptionCompletedEventHandler(ByVal sender As Object, ByVal e As GetFirmaOptionCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetUserByLoginAndEmailCompletedEventHandler(ByVal sender As Object, ByVal e As GetUserByLoginAndEmailCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetUserFirmaCompletedEventHandler(ByVal sender As Object, ByVal e As GetUserFirmaCompletedEventArgs)

    ''' <summary>
    ''' Completion handler type for GetUserGoogleData. GoogleSync reads the Google login, password
    ''' and enable flag from the row returned by the synchronous getUserByID instead, so changing
    ''' this delegate does not affect it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetUserGoogleDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetUserGoogleDataCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetUserImageCompletedEventHandler(ByVal sender As Object, ByVal e As GetUserImageCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub GetUsersByGroupIdCompletedEventHandler(ByVal sender As Object, ByVal e As GetUsersByGroupIdCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub InsertUserFirmaCompletedEventHandler(ByVal sender As Object, ByVal e As InsertUserFirmaCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub ResetUserPasswordCompletedEventHandler(ByVal sender As Object, ByVal e As ResetUserPasswordCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateFlagEliminatoCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateFlagEliminatoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateUserFirmaCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserFirmaCompletedEventArgs)

    ''' <summary>
    ''' Completion handler type for UpdateUserGoogleData; GoogleSync only reads the Google columns
    ''' and never writes them back.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateUserGoogleDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserGoogleDataCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateUserGroupPolicyCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserGroupPolicyCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateUserImageCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserImageCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateUserOptionsCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserOptionsCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateUserPasswordCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserPasswordCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub UpdateUserProfileCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateUserProfileCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub ValidateLoginCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateLoginCompletedEventArgs)

    ''' <summary>
    ''' Completion handler type for the Version operation. Like the others it has no result
    ''' parameter of its own, so the value comes from the VersionCompletedEventArgs instance.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub VersionCompletedEventHandler(ByVal sender As Object, ByVal e As VersionCompletedEventArgs)

    ''' <summary>
    ''' The lower-case names from here on follow the same pattern of operation name plus
    ''' CompletedEventHandler. Visual Basic resolves these identifiers without regard to case.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub addNewGroupCompletedEventHandler(ByVal sender As Object, ByVal e As addNewGroupCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub editGroupCompletedEventHandler(ByVal sender As Object, ByVal e As editGroupCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getActiveUserByGroupCompletedEventHandler(ByVal sender As Object, ByVal e As getActiveUserByGroupCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getActiveUsersCompletedEventHandler(ByVal sender As Object, ByVal e As getActiveUsersCompletedEventArgs)

    ''' <summary>
    ''' Separate from getUsersForCalendarCompletedEventHandler below; although the signatures look
    ''' alike, their EventArgs types differ, so the two delegates are not interchangeable.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getActiveUsersForCalendarCompletedEventHandler(ByVal sender As Object, ByVal e As getActiveUsersForCalendarCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getGroupByDomainCompletedEventHandler(ByVal sender As Object, ByVal e As getGroupByDomainCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getGroupByIDCompletedEventHandler(ByVal sender As Object, ByVal e As getGroupByIDCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As getGroupsCompletedEventArgs)

    ''' <summary>
    ''' Three handler types cover getUserByDomain and its two variants, and each variant delivers
    ''' its result through its own EventArgs type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUserByDomainCompletedEventHandler(ByVal sender As Object, ByVal e As getUserByDomainCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUserByDomainForLinkedCompletedEventHandler(ByVal sender As Object, ByVal e As getUserByDomainForLinkedCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUserByDomainXMLCompletedEventHandler(ByVal sender As Object, ByVal e As getUserByDomainXMLCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUserByGroupCompletedEventHandler(ByVal sender As Object, ByVal e As getUserByGroupCompletedEventArgs)

    ''' <summary>
    ''' Completion handler type for getUserByID. GoogleSync's constructor calls getUserByID
    ''' synchronously on the userandgroup client inside a Using block and disposes the returned
    ''' table itself, so no handler of this type is involved there.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUserByIDCompletedEventHandler(ByVal sender As Object, ByVal e As getUserByIDCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUserOdlByGroupCompletedEventHandler(ByVal sender As Object, ByVal e As getUserOdlByGroupCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUsersCompletedEventHandler(ByVal sender As Object, ByVal e As getUsersCompletedEventArgs)

    ''' <summary>
    ''' Completion handler type for getUsersForCalendar. It sits between getActiveUsersForCalendar
    ''' above and getUsersOdlForCalendar below, each with its own EventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUsersForCalendarCompletedEventHandler(ByVal sender As Object, ByVal e As getUsersForCalendarCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUsersForODLCompletedEventHandler(ByVal sender As Object, ByVal e As getUsersForODLCompletedEventArgs)

    ''' <summary>
    ''' Last delegate of the set. A handler type for a further operation would follow the same
    ''' shape: the sender plus that operation's own EventArgs type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>
    Public Delegate Sub getUsersOdlForCalendarCompletedEventHandler(ByVal sender As Object, ByVal e As getUsersOdlForCalendarCompletedEventArgs)

End Namespace
