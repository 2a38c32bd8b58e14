' Declares the WCF service contract for reading, saving and deleting records grouped by an Ambito
' value, plus matrix child rows, reports, dropdown values and counters. Many read operations come
' in families that take the same inputs and differ only in result shape: a DataSet, a JSON string
' or a list of Hashtables. Nearly every operation takes UserSID first; getVersion and
' VerificaModifiche do not. Method and parameter names become the SOAP operation and element
' names, so renaming either, even by letter case, breaks existing clients.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web.Configuration
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.Services
Imports CrystalDecisions
Imports System.Security.Cryptography
Imports Wcf_WsClasses
Imports SchedulerCore.WcfScheduler
Imports General.ExtensionMethods
Imports SchedulerCore.Schedulatore

''' <summary>
''' ServiceContract exposes the interface through WCF; only members marked OperationContract are
''' callable remotely, and each member here carries that mark.
''' </summary>
<ServiceContract()>
Public Interface IWcfDatiInLingua

    <OperationContract()>
    Function CopiaMatriciale(ByVal UserSID As String, ByVal IDPadre As String, ByVal nomeAttributoMatriciale As String, ByVal idFiglio As String) As Boolean
    <OperationContract()>
    Function getVersion() As String
    ''' <summary>
    ''' The same nine parameters recur in the ODL, Json and HashTable variants, which lets a caller
    ''' switch result format without changing its arguments. The Optional defaults reach only
    ''' callers compiled against this interface, because WSDL carries no default values.
    ''' </summary>
    <OperationContract()>
    Function GetDatiByFieldsDataSet(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As List(Of String), ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As System.Data.DataSet
    <OperationContract()>
    Function GetDatiByFieldsODLDataSet(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As List(Of String), ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As System.Data.DataSet
    <OperationContract()>
    Function GetChiaveAmbito(ByVal UserSID As String, ByVal Ambito As String) As String
    ''' <summary>
    ''' The Acl variants replace the Fields list with an Integer IdAcl and leave the rest of the
    ''' parameter list unchanged.
    ''' </summary>
    <OperationContract()>
    Function GetDatiByAclDataSet(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As System.Data.DataSet
    <OperationContract()>
    Function GetDatiByFieldsJson(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As List(Of String), ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As String
    ''' <summary>
    ''' The result is an untyped List(Of Hashtable), unlike the DataSet and JSON siblings that take
    ''' the same inputs.
    ''' </summary>
    <OperationContract()>
    Function GetDatiByFieldsHashTable(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As List(Of String), ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As List(Of Hashtable)
    ''' <summary>
    ''' Item deletion comes in several forms: DeleteItemMatr takes an array of matrix row codes
    ''' under one parent key, and DeleteItem takes one id plus a Mode string. DeleteItems takes a
    ''' list of ids and returns a String rather than a Boolean.
    ''' </summary>
    <OperationContract()>
    Function DeleteItemMatr(ByVal UserSID As String, Ambito As String, ChiavePadre As String, CodiciRigaTabellaMatriciale As String()) As Boolean
    <OperationContract()>
    Function DeleteItem(ByVal UserSID As String, ByVal Ambito As String, ByVal IdItem As String, ByVal Mode As String) As Boolean

    <OperationContract()>
    Function DeleteItems(ByVal UserSID As String, ByVal Ambito As String, ByVal ItemIds As List(Of String), ByVal Mode As String, ByVal IdAclGriglia As String) As String
    ''' <summary>
    ''' Both arguments after UserSID are Optional with Nothing as default, so a caller bound to the
    ''' interface may pass UserSID alone.
    ''' </summary>
    <OperationContract()>
    Function DelAttributiMat(ByVal UserSID As String, Optional ByVal IdPadreMatriciale As String = Nothing, Optional ByVal CodAttribPadre As String = Nothing) As Boolean
    <OperationContract()>
    Function DeleteAllMatr(ByVal UserSID As String, ByVal Ambito As String, ByVal IdItem As String, ByVal matrList As String()) As Boolean
    ''' <summary>
    ''' Unlike its neighbours, getHtmlScheda takes a path string instead of an Ambito.
    ''' </summary>
    <OperationContract>
    Function getHtmlScheda(UserSID As String, path As String) As String
    <OperationContract()>
    Function GetDatiByAclJson(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal Filter As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As String
    ''' <summary>
    ''' The full-text variants take a SearchString in place of Filter and have no Key parameter.
    ''' </summary>
    <OperationContract()>
    Function GetDatiByAclFullTextJson(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal SearchString As String, ByVal Page As Integer, ByVal PageSize As Integer, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As String
    <OperationContract()>
    Function GetDatiByFieldsFullTextJson(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As List(Of String), ByVal SearchString As String, ByVal Page As Integer, ByVal PageSize As Integer, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As String
    <OperationContract()>
    Function GetDatiByAclFullTextDataset(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal SearchString As String, ByVal Page As Integer, ByVal PageSize As Integer, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As System.Data.DataSet
    <OperationContract()>
    Function GetDatiByFieldsFullTextDataset(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As List(Of String), ByVal SearchString As String, ByVal Page As Integer, ByVal PageSize As Integer, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As System.Data.DataSet
    ''' <summary>
    ''' The UX variants add Params and Sort strings between Filter and Page; GetDatiByFieldsJsonUX
    ''' takes its fields as a String array rather than a List(Of String).
    ''' </summary>
    <OperationContract()>
    Function GetDatiByAclJsonUX(ByVal UserSID As String, ByVal Ambito As String, ByVal IdAcl As Integer, ByVal Filter As String, ByVal Params As String, ByVal Sort As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As String
    <OperationContract()>
    Function GetDatiByFieldsJsonUX(ByVal UserSID As String, ByVal Ambito As String, ByVal Fields As String(), ByVal Filter As String, ByVal Params As String, ByVal Sort As String, ByVal Page As Integer, ByVal PageSize As Integer, ByVal Key As String, Optional ByVal useCache As Boolean = False, Optional ByVal lingua As String = "") As String
    ''' <summary>
    ''' DataToSave is a list of string lists, while saveDataMatr receives all its data as one
    ''' DatiDaSalvare string; both return a String.
    ''' </summary>
    <OperationContract()>
    Function SaveData(ByVal UserSID As String, ByVal Ambito As String, ByVal Modulo As String, ByVal Chiave As String, ByVal DataToSave As List(Of List(Of String)), ByVal SessionID As String, Optional ByVal lingua As String = "") As String
    <OperationContract()>
    Function saveDataMatr(ByVal UserSID As String, CodMatriciale As String, Chiave As String, DatiDaSalvare As String) As String
    <OperationContract()>
    Function GetDatiRicercaJson(ByVal UserSID As String, ByVal Ambito As String, ByVal idRicerca As Integer) As String
    <OperationContract>
    Function GetDatiMatriciale(ByVal UserSID As String, ByVal Id As String, Key As String) As String
    ''' <summary>
    ''' GetReport returns a Report object rather than a string, and its DataMail opzioni argument is
    ''' Optional with a Nothing default.
    ''' </summary>
    <OperationContract>
    Function GetReport(UserSid As String, Ambito As String, IdReport As Integer, IdDocumento As String, fileType As FileType, responseType As ResponseType, Optional opzioni As DataMail = Nothing) As Report
    ''' <summary>
    ''' VerificaModifiche takes neither UserSID nor Ambito, only a table name and a DateTime, and
    ''' returns a Boolean.
    ''' </summary>
    <OperationContract>
    Function VerificaModifiche(ByVal tabella As String, data As DateTime) As Boolean
    <OperationContract>
    Function GetDropDownValues(UserSID As String, Ambito As String, tabella As String, campo As String, Optional lingua As String = "") As String
    ''' <summary>
    ''' filterKeys is a jagged String()() defaulting to Nothing; the Dataset and Json variants share
    ''' all seven parameters.
    ''' </summary>
    <OperationContract>
    Function GetAmbitoMistoDataset(UserSID As String, fieldSelect As String(), ambito As String, filtro As String, Optional lingua As String = "", Optional key As String = "", Optional filterKeys As String()() = Nothing) As System.Data.DataSet
    <OperationContract>
    Function GetAmbitoMistoJson(UserSID As String, fieldSelect As String(), ambito As String, filtro As String, Optional lingua As String = "", Optional key As String = "", Optional filterKeys As String()() = Nothing) As String
    <OperationContract>
    Function GetCryptedString(UserSID As String, str As String) As String
    <OperationContract>
    Function GetNewCounter(UserSID As String, Ambito As String) As String
End Interface
