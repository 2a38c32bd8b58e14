' Defines the serializable resource record exchanged through WCF, with every property marked as a
' DataMember. The property names become the element names on the wire, so renaming one breaks
' clients built against the old contract. The record is also the base of ResourcePropPnl, which
' adds an effort list to these fields.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class Resource

    <DataMember()>
    Public Property ANA_RESOURCES___ID() As Integer

    <DataMember()>
    Public Property ANA_RESOURCES___RESOURCENAME() As String

    <DataMember()>
    Public Property ANA_RESOURCES___ISEXTERNAL() As String

    <DataMember()>
    Public Property ANA_RESOURCES___ID_USER() As Integer

    <DataMember()>
    Public Property ANA_RESOURCES___ID_ROLE() As String

    <DataMember()>
    Public Property ANA_RESOURCES___ID_BUDGETACT() As Integer

    <DataMember()>
    Public Property CFG_RES_WORKCENTRE___ID_WORKCENTRE() As String

    <DataMember()>
    Public Property ANA_RESOURCES___PO() As String

    <DataMember()>
    Public Property CFG_RES_PO___PURCHASE_ORDER() As String

    <DataMember()>
    Public Property CFG_RES_PO___PO_LINE() As Integer

    <DataMember()>
    Public Property ANA_RESOURCES___SUPPLIER() As String

    <DataMember()>
    Public Property ANA_RESOURCES___SKILL() As String

    <DataMember()>
    Public Property ANA_RESOURCES___SKILL_LEVEL() As String

    <DataMember()>
    Public Property ANA_RESOURCES___TECHNOLOGY() As String

    ''' <summary>
    ''' Because this is a non-nullable DateTime, an unset modification date travels as
    ''' DateTime.MinValue and is not omitted.
    ''' </summary>
    <DataMember()>
    Public Property ANA_RESOURCES___MOD_DATE() As DateTime

    <DataMember()>
    Public Property ANA_RESOURCES___MOD_USER() As String

    <DataMember()>
    Public Property ANA_RESOURCES___DELETED() As Boolean

    <DataMember()>
    Public Property Max() As Integer

    <DataMember()>
    Public Property RES_PO() As String

    <DataMember()>
    Public Property RES_PO_LINE() As Integer

    <DataMember()>
    Public Property RES_ID_BUDGETACT() As Integer

    <DataMember()>
    Public Property RES_CODE_BUDGETACT() As String

    <DataMember()>
    Public Property RES_ID_WORKCENTRE() As Integer

    <DataMember()>
    Public Property RES_ID_TECHAREA() As Integer

    ''' <summary>
    ''' The employment and dismissal dates are nullable, so a resource without one serializes
    ''' Nothing instead of a default date.
    ''' </summary>
    <DataMember()>
    Public Property ANA_RESOURCES___EMPLOYMENT_DATE() As Date?

    <DataMember()>
    Public Property ANA_RESOURCES___DISMISSAL_DATE() As Date?

End Class
