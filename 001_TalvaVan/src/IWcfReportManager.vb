' Declares the WCF contract for producing Crystal Reports output and for deleting a report file by
' path. The ExportFormatType argument picks the export format, and GetReportByIdWithDatatable also
' takes a DataTable.
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

<ServiceContract()>
Public Interface IWcfReportManager

    ''''<summary>
    ''''Restituisce la versione corrente dell'assembly
    ''''</summary>
    ''''<returns></returns>
    <OperationContract()>
    Function getVersion() As String

    <OperationContract()>
    Function GetReportById(UserSID As String, idReport As String, myFilter As String, path As String, fileName As String, type As CrystalDecisions.Shared.ExportFormatType) As String

    <OperationContract()>
    Function GetReportByIdWithDatatable(UserSID As String, idReport As String, myFilter As String, path As String, fileName As String, type As CrystalDecisions.Shared.ExportFormatType, dt As DataTable) As String

    <OperationContract()>
    Function DeleteReportFile(UserSID As String, Path As String) As String

End Interface
