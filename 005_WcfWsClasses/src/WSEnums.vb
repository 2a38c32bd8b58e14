Imports System.Runtime.Serialization

''' <summary>
''' Members serialize by name, so renaming one changes the contract.
''' </summary>
<DataContract()>
Public Enum FileType
    <EnumMember()>
    PDF = 0
    <EnumMember()>
    CSV = 1

End Enum

<DataContract()>
Public Enum ResponseType
    <EnumMember()>
    LIVE = 0
    <EnumMember()>
    MAIL = 1
    ' Further names of the same values used by callers; without EnumMember they stay off the wire.
    CreateAndDownload = LIVE
    RPT = LIVE
    CreateAndSend = MAIL

End Enum
