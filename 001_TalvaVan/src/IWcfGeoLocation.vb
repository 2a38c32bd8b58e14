' Declares the WCF contract for locating objects and for querying results around a latitude and
' longitude. Results come back in several shapes: String, DataTable or a Byte array.
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports General

<ServiceContract()>
    Public Interface IWcfGeoLocation
    ''''<summary>
    ''''Restituisce la versione corrente dell'assembly
    ''''</summary>
    ''''<returns></returns>
    <OperationContract()>
    Function getVersion() As String
    <OperationContract()>
    Function RetriveObjectLocalization(ByVal UserSID As String, ByVal TableObj As String, ByVal IdObject As String, ByVal Indirizzo As String) As String
    <OperationContract()>
    Function RetriveObjectLocalizationDatatable(ByVal UserSID As String, ByVal TableObj As String, ByVal IdObject As String, ByVal Indirizzo As String) As DataTable
    ''' <summary>
    ''' GetResultsInRange returns raw bytes, while GetResultsInRangeNoXml takes the same five
    ''' arguments and returns a String.
    ''' </summary>
    <OperationContract()>
    Function GetResultsInRange(ByVal UserSID As String, ByVal ambito As String, ByVal myLat As Double, ByVal myLng As Double, ByVal range As Integer) As Byte()
    <OperationContract()>
    Function GetResultsInRangeNoXml(ByVal UserSID As String, ByVal ambito As String, ByVal myLat As Double, ByVal myLng As Double, ByVal range As Integer) As String
    <OperationContract()>
    Function GetCoordinate(ByVal UserSID As String, ByVal ambito As String, ByVal Chiave As String, ByVal Type As String) As DataTable
    ''' <summary>
    ''' IdSearches is an array, so several searches travel in one call together with a Filtro, a
    ''' position and a Range.
    ''' </summary>
    <OperationContract()>
    Function GetMapXmlData(ByVal UserSID As String, ByVal Ambito As String, ByVal IdSearches() As String, ByVal Filtro As String, ByVal Lat As Double, ByVal Lng As Double, ByVal Range As Integer) As String
End Interface
