' Serializable record of one technology, skill and skill-level id combination with its key and
' description. Every id here, technology area included, is a String, and the core flag reads False
' when unset.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class TechnologySkill
    <DataMember> Public Property CFG_TECHNOLOGY_AND_SKILL___KEY() As String
    <DataMember> Public Property ANA_TECHNOLOGY___ID_TECHAREA() As String
    <DataMember> Public Property CFG_TECHNOLOGY_AND_SKILL___ID_TECHNOLOGY() As String
    <DataMember> Public Property CFG_TECHNOLOGY_AND_SKILL___ID_SKILL() As String
    <DataMember> Public Property CFG_TECHNOLOGY_AND_SKILL___ID_SKILLLEVEL() As String
    <DataMember> Public Property CFG_TECHNOLOGY_AND_SKILL___CORE() As Boolean
    <DataMember> Public Property CFG_TECHNOLOGY_AND_SKILL___DESCRIPTION() As String
    <DataMember> Public Property Max() As Integer?
End Class
