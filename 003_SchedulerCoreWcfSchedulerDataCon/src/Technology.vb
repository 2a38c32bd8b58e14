' Serializable technology record whose id, modification date, deleted flag and Max are nullable,
' so unset values travel as Nothing.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class Technology
    <DataMember> Public Property ANA_TECHNOLOGY___ID As Int32?
    <DataMember> Public Property ANA_TECHNOLOGY___CODE() As String
    <DataMember> Public Property ANA_TECHNOLOGY___DESCRIPTION() As String
    <DataMember> Public Property ANA_TECHNOLOGY___ID_TECHAREA() As String
    <DataMember> Public Property ANA_TECHNOLOGY___MOD_DATE() As Date?
    <DataMember> Public Property ANA_TECHNOLOGY___MOD_USER() As String
    <DataMember> Public Property ANA_TECHNOLOGY___DELETED As Boolean?
    ''' <summary>
    ''' Each list element is itself an array of Skill, not a single Skill, so readers iterate twice.
    ''' </summary>
    <DataMember> Public Property ANA_TECHNOLOGY___SKILLS() As List(Of Skill())
    <DataMember> Public Property ANA_TECHNOLOGY___JSONTLTECHAREA As String
    <DataMember> Public Property Max() As Integer?
End Class
