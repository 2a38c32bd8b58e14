' Defines a serializable data-contract type that extends DataGrid and adds two string data
' members, Ambito and Descrizione.
Imports System.Web
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports WebReportPrint
Imports System.Runtime.Serialization
Imports Wcf_WsClasses

<DataContract()>
<Serializable()> Public Class dtRicerca
    Inherits DataGrid
    <DataMember()> Public Ambito As String
    <DataMember()> Public Descrizione As String
End Class
