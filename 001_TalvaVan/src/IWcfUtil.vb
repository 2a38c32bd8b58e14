' Declares the WCF contract for utility calls (mail, parameters, error logging, cache reset),
' layout generation, import and read-only field checks, grouped into regions. It also declares the
' TipoSchedaEnum that the layout calls take. Several operations share names with IWcfUXManager,
' and most have identical signatures. ImportExcel, SaveACLChanges and GetReadOnlyFieldsUX differ,
' so code shared between the two contracts cannot assume matching arguments.
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Runtime.Serialization
Imports General

<ServiceContract()>
Public Interface IWcfUtil
    ''''<summary>
    ''''Restituisce la versione corrente dell'assembly
    ''''</summary>
    ''''<returns></returns>
    <OperationContract()>
    Function getVersion() As String
    ''' <summary>
    ''' Attachment is a Boolean flag alongside the Allegato string; the call returns only a Boolean,
    ''' so no message detail reaches the caller.
    ''' </summary>
    <OperationContract()>
    Function InviaEmail(UserSid As String, MailFrom As String, MailTO As String, MailCC As String, MailCCN As String, Oggetto As String, Messaggio As String, Attachment As Boolean, Allegato As String) As Boolean
    ''' <summary>
    ''' GetParams returns a typed ParamGriglie object, while GetParamsJson takes the same argument
    ''' and returns a String.
    ''' </summary>
    <OperationContract()>
    Function GetParams(UserSid As String) As ParamGriglie
    <OperationContract()>
    Function GetParamsJson(UserSid As String) As String
    <OperationContract()>
    Function logError(ByVal UserSID As String, ByVal Tipo As String, ByVal Code As String, ByVal Position As String, ByVal msg As String, ByVal Pagina As String, ByVal Sessione As String) As Boolean
    ''' <summary>
    ''' ResetCache is scoped by Ambito, whereas ResetCacheConfig takes only UserSID.
    ''' </summary>
    <OperationContract()>
    Function ResetCache(UserSID As String, Ambito As String) As Boolean
    <OperationContract()>
    Function ResetCacheConfig(UserSID As String) As Boolean

#Region "LayoutGenerator"

    <OperationContract()>
    Function GetModuloByAmbito(ByVal UserSID As String, ByVal Ambito As String) As String

    <OperationContract()>
    Function GetDatiByAmbitoOrGriglia(ByVal UserSID As String, ByVal Ambito As String, ByVal IdGriglia As String) As String
    <OperationContract()>
    Function GetAttributiByAmbito(ByVal UserSID As String, ByVal Ambito As String, ByVal Types As String) As String  '"string,number,html"
    <OperationContract()>
    Function GetAttributiFigliMatriciale(ByVal UserSID As String, ByVal Id As String) As String

    <OperationContract()>
    Function GetHtmlScheda(ByVal UserSID As String, ByVal Modulo As String, ByVal tipo As TipoSchedaEnum) As List(Of String)

    <OperationContract()>
    Function GetHtmlSchedaUX(ByVal UserSID As String, ByVal Modulo As String, ByVal tipo As TipoSchedaEnum) As List(Of String)

    <OperationContract()>
    Function GetAclJson(ByVal UserSID As String, ByVal IdAcl As String, ByVal Ambito As String) As String

    <OperationContract()>
    Function GetDatiMatriciale(ByVal UserSID As String, ByVal Id As String, Key As String) As String

    <OperationContract()>
    Function GetGridToolbarUX(UserSID As String, Ambito As String, IdGriglia As String, VisuaTab As String, VisuaSkd As String) As String

#End Region

#Region "ImportSolution"

    <OperationContract()>
    Function GetGridACL(UserSID As String, Ambito As String, Categoria As String, Dominio As String) As String
    <OperationContract()>
    Function GetValoriProprietario(UserSID As String) As String
    ''' <summary>
    ''' Returns Task(Of String), so the implementation may run asynchronously while WSDL clients see
    ''' a String result.
    ''' </summary>
    <OperationContract()>
    Function GetDatiVista(UserSID As String, IdACL As String, Ambito As String) As Task(Of String)
    <OperationContract()>
    Function ImportExcel(UserSID As String, DropdownField As String, ViewName As String, File As String) As Task(Of Boolean)
    <OperationContract()>
    Function SaveACLChanges(UserSID As String, Ambito As String, IdACL As String, ColACL As String, DettACL As String) As Task(Of Boolean)
#End Region

#Region "GestionePermessi"

    ''' <summary>
    ''' Unlike GetReadOnlyFieldsUX in IWcfUXManager, this one takes the fields as one serialized
    ''' string; both return JSON {field: read-only}.
    ''' </summary>
    <OperationContract()>
    Function GetReadOnlyFieldsUX(ByVal UserSID As String, ByVal serializedFields As String, ByVal recordKey As String, ByVal ambito As String, dominioRecord As String) As String

#End Region

End Interface

    ''' <summary>
    ''' TipoSchedaEnum lies outside the interface and is used by GetHtmlScheda and GetHtmlSchedaUX
    ''' in both this contract and IWcfUXManager. DataContractSerializer sends enum values by member
    ''' name, so renaming a member changes the wire format. The explicit numbers 0 to 4 fix the
    ''' underlying values.
    ''' </summary>
    Public Enum TipoSchedaEnum
        <EnumMember()>
        UX = 0
        <EnumMember()>
        Template = 1
        <EnumMember()>
        Domain = 2
        <EnumMember()>
        Group = 3
        <EnumMember()>
        User = 4


    End Enum
