' Declares the WCF contract for the UX calls: module and form layout, attribute lists, dropdown
' values, access lists and saved searches, Excel import, file download, newsletters and chat. Most
' results travel as String, some as String arrays, string lists or Dictionary(Of String, String).
' Several operations return Task(Of T); WCF runs these as task-based asynchronous operations on
' the service, and the WSDL exposes the plain T result. Some operations repeat ones in
' IWcfDatiInLingua, IWcfFileManager and IWcfUtil.
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports General

<ServiceContract()>
    Public Interface IWcfUXManager
    ''''<summary>
    ''''Restituisce la versione corrente dell'assembly
    ''''</summary>
    ''''<returns></returns>
    <OperationContract()>
    Function getVersion() As String
    <OperationContract()>
    Function GetModuloByAmbito(ByVal UserSID As String, ByVal Ambito As String) As String
    <OperationContract()>
    Function GetDatiByAmbitoOrGriglia(ByVal UserSID As String, ByVal Ambito As String, ByVal IdGriglia As String) As String
    <OperationContract()>
    Function GetAttributiByAmbito(ByVal UserSID As String, ByVal Ambito As String, ByVal Types As String) As String  '"string,number,html"
    <OperationContract()>
    Function GetAllAttributiByAmbito(ByVal UserSID As String, ByVal Ambito As String) As String
    <OperationContract()>
    Function GetAttributiFigliMatriciale(ByVal UserSID As String, ByVal Id As String) As String
    ''' <summary>
    ''' Returns Task(Of String), so the implementation can await its work while the client still
    ''' receives a plain String.
    ''' </summary>
    <OperationContract()>
    Function GetAllDropdownValuesForAmbito(ByVal UserSID As String, ByVal Ambito As String, ByVal codLingua As String) As Task(Of String)
    ''' <summary>
    ''' Same signature as GetDropDownValues in IWcfDatiInLingua, including the Optional lingua
    ''' default that WSDL clients do not see.
    ''' </summary>
    <OperationContract()>
    Function GetDropDownValues(UserSID As String, Ambito As String, tabella As String, campo As String, Optional lingua As String = "") As String
    ''' <summary>
    ''' tipo is a TipoSchedaEnum, declared in IWcfUtil.vb with values UX, Template, Domain, Group
    ''' and User; GetHtmlSchedaUX takes the same arguments.
    ''' </summary>
    <OperationContract()>
    Function GetHtmlScheda(ByVal UserSID As String, ByVal Modulo As String, ByVal tipo As TipoSchedaEnum) As List(Of String)
    <OperationContract()>
    Function GetRicercaConsolidata(UserSID As String, Id As String) As String()
    ''' <summary>
    ''' Add is passed as a String, not a Boolean, and the result is a String array like
    ''' GetRicercaConsolidata's.
    ''' </summary>
    <OperationContract()>
    Function ToggleInRicercaConsolidata(UserSID As String, IdRow As String, IdList As String, Add As String) As String()
    <OperationContract()>
    Function DuplicateDetection(UserSID As String, Ambito As String, DataToCheck As String, Filter As String) As String
    <OperationContract()>
    Function GetHtmlSchedaUX(ByVal UserSID As String, ByVal Modulo As String, ByVal tipo As TipoSchedaEnum) As List(Of String)
    <OperationContract()>
    Function GetAclJson(UserSID As String, IdAcl As String, Ambito As String) As String
    <OperationContract()>
    Function GetJsonMenuUX(UserSID As String) As String
    <OperationContract()>
    Function GetDatiMatriciale(ByVal UserSID As String, ByVal Id As String, Key As String) As String
    <OperationContract()>
    Function GetGridToolbarUX(UserSID As String, Ambito As String, IdGriglia As String, VisuaTab As String, VisuaSkd As String) As String
    <OperationContract()>
    Function GetMapToolbarUX(UserSID As String, Ambito As String, IdGriglia As String, VisuaTab As String, VisuaSkd As String) As String
    <OperationContract()>
    Function GetGridACL(UserSID As String, Ambito As String, Categoria As String, Dominio As String) As String
    <OperationContract()>
    Function GetGridSearches(UserSID As String, Ambito As String) As String
    <OperationContract()>
    Function GetDatiSchedaUX(UserSID As String, Ambito As String, Fields As List(Of String), Key As String) As String
    <OperationContract()>
    Function GetValoriProprietario(UserSID As String) As String
    <OperationContract()>
    Function GetDatiVista(UserSID As String, IdACL As String, Ambito As String) As Task(Of String)
    ''' <summary>
    ''' Unlike the IWcfUtil version, this ImportExcel also takes Ambito and IdAcl and returns
    ''' Task(Of List(Of String)) instead of Task(Of Boolean).
    ''' </summary>
    <OperationContract()>
    Function ImportExcel(UserSID As String, Ambito As String, IdAcl As String, DropdownField As String, ViewName As String, File As String) As Task(Of List(Of String))
    ''' <summary>
    ''' This SaveACLChanges has a Proprietario argument that the IWcfUtil version lacks.
    ''' </summary>
    <OperationContract()>
    Function SaveACLChanges(UserSID As String, Ambito As String, IdACL As String, ColACL As String, DettACL As String, Proprietario As String) As Task(Of Boolean)
    <OperationContract()>
    Function DeleteDettaglioACL(UserSID As String, IdACL As String) As Task(Of Boolean)
    ''' <summary>
    ''' DeleteDettaglioSearch and SaveSearchChanges are declared to return Object, so the contract
    ''' does not fix their concrete result types.
    ''' </summary>
    <OperationContract()>
    Function DeleteDettaglioSearch(UserSID As String, Id As String) As Object
    <OperationContract()>
    Function SaveSearchChanges(UserSID As String, Ambito As String, Id As String, TypeRic As Integer, NomeRicerca As String, DescRicerca As String, ListaDomini As String, Estendi As Integer, FiltroGriglia As String, StringaParam As String) As Object
    ''' <summary>
    ''' Takes Ambito and a record Key, a different parameter list from the IWcfUtil operation of the
    ''' same name.
    ''' </summary>
    <OperationContract()>
    Function GetReadOnlyFieldsUX(UserSID As String, Ambito As String, Key As String) As String
    <OperationContract()>
    Function GetAmbiti(UserSID As String) As String
    ''' <summary>
    ''' Same signature as DownloadFile in IWcfFileManager.
    ''' </summary>
    <OperationContract()>
    Function DownloadFile(ByVal UserSID As String, ByVal Ambito As String, ByVal IdFile As String) As String
    <OperationContract()>
    Function GetLingue(UserSID As String) As String
    ''' <summary>
    ''' GetNewsletterSpecialFields, GetNewsletterConfig, GetNewsletterStatsFilters and
    ''' GetNewsletterChartData return Dictionary(Of String, String); the other newsletter reads
    ''' return a String.
    ''' </summary>
    <OperationContract()>
    Function GetNewsletterSpecialFields(UserSID As String, Ambito As String) As Dictionary(Of String, String)
    <OperationContract()>
    Function GetNewsletterConfig(UserSID As String, Ambito As String, CrmChiavetab As String) As Dictionary(Of String, String)
    <OperationContract()>
    Function GetNewsletterBozze(UserSID As String) As String
    <OperationContract()>
    Function GetNewsletterPackages(UserSID As String) As String
    <OperationContract()>
    Function GetNewsletterCampiMail(UserSID As String, Ambito As String, OnlyMailFields As Boolean, CrmChiavetab As String) As String
    <OperationContract()>
    Function GetNewsletterTemplateCode(UserSID As String, IdTemplate As String) As String
    <OperationContract()>
    Function GetNewsletterBozza(UserSID As String, IdBozza As String) As String
    <OperationContract()>
    Function GetIndirizziContatoreMail(UserSID As String, ambito As String, lista As String, campo As String) As String
    ''' <summary>
    ''' DataInvio is a date carried as a String, so its text format must match what the
    ''' implementation parses. RescheduleNewsletter's NewDate and SendChatMessage's SendDate are
    ''' strings too.
    ''' </summary>
    <OperationContract()>
    Function InsertNewsletterBozza(UserSID As String, Oggetto As String, MailContent As String, FromAddress As String, FromName As String, ReplyTo As String, DataInvio As String, Package As String, IdList As String, Tipo As String, CampoMail As String, CampiExtra As String, Tracking As Boolean, Prova As Boolean, IdBozza As String, LstAllegati As List(Of String), Ambito As String, IdTemplate As String) As String
    ''' <summary>
    ''' InsertNewsletter drops the Ambito and IdTemplate of InsertNewsletterBozza. After LstAllegati
    ''' it adds SingolaAnagrafica, AmbitoAnagrafica, CrmChiavetabAnagrafica, NlAmico, NlUnsubscribe
    ''' and NlFirma.
    ''' </summary>
    <OperationContract()>
    Function InsertNewsletter(UserSID As String, Oggetto As String, MailContent As String, FromAddress As String, FromName As String, ReplyTo As String, DataInvio As String, Package As String, IdList As String, Tipo As String, CampoMail As String, CampiExtra As String, Tracking As Boolean, Prova As Boolean, IdBozza As String, LstAllegati As List(Of String), SingolaAnagrafica As Boolean, AmbitoAnagrafica As String, CrmChiavetabAnagrafica As String, NlAmico As Boolean, NlUnsubscribe As Boolean, NlFirma As String) As String
    <OperationContract()>
    Function InsertNewsletterTemplate(UserSID As String, Id As Integer, Nome As String, Estendi As Integer, Html As String) As String
    <OperationContract()>
    Function DeleteNewsletterBozza(UserSID As String, IdBozza As String) As Boolean
    <OperationContract()>
    Function GetNewsletterQueue(UserSID As String) As String
    <OperationContract()>
    Function SetNewsletterStatus(UserSID As String, Id As String, Status As String) As Boolean
    <OperationContract()>
    Function RescheduleNewsletter(UserSID As String, Id As String, NewDate As String) As Boolean
    <OperationContract>
    Function DeleteNewsletter(UserSID As String, Id As String) As Boolean
    <OperationContract>
    Function GetNewsletterStatsFilters(UserSID As String) As Dictionary(Of String, String)
    <OperationContract>
    Function GetNewsletters(UserSID As String, Ambito As String, List As String, Package As String) As String
    <OperationContract>
    Function GetNewsletterErrors(UserSID As String, Id As String) As String
    <OperationContract>
    Function GetNewsletterChartData(UserSID As String, Id As String) As Dictionary(Of String, String)
    <OperationContract>
    Function GetChats(UserSID As String) As String
    ''' <summary>
    ''' Recipients is a String array in both CreateChat and SendChatMessage.
    ''' </summary>
    <OperationContract>
    Function CreateChat(UserSID As String, Title As String, Recipients As String()) As String
    ''' <summary>
    ''' All twelve parameters are required, attachment fields included, and IsNew is the only
    ''' Boolean among them.
    ''' </summary>
    <OperationContract>
    Function SendChatMessage(UserSID As String, ChatId As String, MessageId As String, Title As String, MessageContent As String, SendDate As String, FileId As String, FileName As String, AttachmentAmbito As String, AttachmentId As String, Recipients As String(), IsNew As Boolean) As String
    ''' <summary>
    ''' SetChatRead picks its target through a Mode string and a single ItemId.
    ''' </summary>
    <OperationContract>
    Function SetChatRead(UserSID As String, Mode As String, ItemId As String) As String
End Interface
