' Serializable record pairing a program id with a resource id, plus a sort string, integer work
' centre, technology, skill and skill-level ids, and Single hours.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class ResourceDefaultProgram

    <DataMember()>
    Public Property IdProgram() As Integer

    <DataMember()>
    Public Property IdResource() As Integer

    <DataMember()>
    Public Property Sort() As String

    <DataMember()>
    Public Property IdWorkcentre() As Integer

    <DataMember()>
    Public Property Technology() As Integer

    <DataMember()>
    Public Property Skill() As Integer

    <DataMember()>
    Public Property SkillLevel() As Integer

    <DataMember()>
    Public Property Hours() As Single

End Class
