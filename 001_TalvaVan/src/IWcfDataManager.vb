' Declares the WCF service contract: every member carries OperationContract, so each one becomes
' an operation that clients can call. The read operations vary in three ways: columns are picked
' by a Fields string or by an integer IdAcl, output is a DataSet or a JSON string, and the search
' is either a paged Filter with a Key or a full-text SearchString. Save, delete, report and
' change-check operations make up the rest. All operations except getVersion and VerificaModifiche
' take the caller's UserSID first.
Imports System.ServiceModel
Imports Wcf_WsClasses

<ServiceContract()>
Public Interface IWcfDataManager


    <OperationContract()>
    Function getVersion() As String

    ''' <summary>
    ''' Takes the same arguments as GetDatiByFieldsJson; only the result differs, a DataSet here and
    ''' a string there.
    ''' </summary>
    <OperationContract()>
    Function GetDatiByFieldsDataSet(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As String, ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional useCache As Boolean = False) As DataSet


    ''' <summary>
    ''' Same as GetDatiByFieldsDataSet, except that an integer IdAcl takes the place of the Fields
    ''' string.
    ''' </summary>
    <OperationContract()>
    Function GetDatiByAclDataSet(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional useCache As Boolean = False) As DataSet


    <OperationContract()>
    Function GetDatiByFieldsJson(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As String, ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional useCache As Boolean = False) As String


    <OperationContract()>
    Function GetDatiByAclJson(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional useCache As Boolean = False) As String

    ''' <summary>
    ''' Full-text variant: SearchString stands where Filter was, and there is no Key argument, so
    ''' only paging and useCache are shared with the calls above.
    ''' </summary>
    <OperationContract()>
    Function GetDatiByFieldsFullTextJson(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As String, ByVal SearchString As String, ByVal Page As Integer, ByVal PageSize As Integer, Optional useCache As Boolean = False) As String


    <OperationContract()>
    Function GetDatiByAclFullTextJson(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal SearchString As String, ByVal Page As Integer, ByVal PageSize As Integer, Optional useCache As Boolean = False) As String
 
    <OperationContract()>
    Function SaveData(ByVal UserSID As String, ByVal Ambito As String, ByVal Modulo As String, ByVal Chiave As String, ByVal DataToSave As String, ByVal SessionID As String) As String

    <OperationContract()>
    Function saveDataMatr(ByVal UserSID As String, ByVal CodMatriciale As String, ByVal Chiave As String, ByVal DatiDaSalvare As String) As Boolean

    <OperationContract()>
    Function GetChiaveAmbito(ByVal UserSID As String, ByVal Ambito As String) As String
 
    ''' <summary>
    ''' The only save operation that takes a structured DataFieldsString and returns DataResults
    ''' rather than a plain string or Boolean.
    ''' </summary>
    <OperationContract()>
    Function saveDataWithChildren(ByVal UserSID As String, ByVal Data As DataFieldsString) As DataResults


    <OperationContract()>
    Function GetDatiRicercaJson(ByVal UserSID As String, ByVal Ambito As String, ByVal idRicerca As Integer) As String


    <OperationContract()>
    Function DeleteItem(ByVal UserSID As String, ByVal Ambito As String, ByVal IdItem As String, ByVal Mode As String) As Boolean


    <OperationContract()>
    Function DelAttributiMat(ByVal UserSID As String, Optional ByVal IdPadreMatriciale As String = Nothing) As Boolean

    <OperationContract()>
    Function DeleteAllMatr(ByVal UserSID As String, ByVal Ambito As String, ByVal IdItem As String, ByVal matrList() As String) As Boolean

    ''' <summary>
    ''' opzioni may be left out, in which case the operation receives Nothing.
    ''' </summary>
    <OperationContract()>
    Function GetReport(UserSid As String, Ambito As String, IdReport As Integer, IdDocumento As String, fileType As FileType, responseType As ResponseType, Optional opzioni As DataMail = Nothing) As Report

    ''' <summary>
    ''' Takes no UserSID, only a table name and a point in time, and answers with a Boolean.
    ''' </summary>
    <OperationContract()>
    Function VerificaModifiche(tabella As String, data As DateTime) As Boolean

End Interface
