' Serializable skill record built from auto-implemented DataMember properties. The id, date, flags
' and Max are nullable, so absent values serialize as Nothing rather than zero, MinValue or False.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class Skill
    <DataMember> Public Property ANA_SKILL___ID() As Int32?
    <DataMember> Public Property ANA_SKILL___MOD_DATE() As DateTime?
    <DataMember> Public Property ANA_SKILL___MOD_USER() As String
    <DataMember> Public Property ANA_SKILL___DELETED() As Boolean?
    <DataMember> Public Property ANA_SKILL___CODE() As String
    <DataMember> Public Property ANA_SKILL___DESCRIPTION() As String
    <DataMember> Public Property ANA_SKILL___ENABLE_SKILL_LEVEL() As Boolean?
    <DataMember> Public Property Max() As Integer?

End Class
