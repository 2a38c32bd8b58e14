''' <summary>
''' Carries a user's reply to a queued request: its ticket, the kind of reply, and any selected
''' value.
''' </summary>
Public Class ClientResponse
    Public Enum UserRequestTypes
        None
        Ok
        YesNo
        Cancel
        Choice
    End Enum

    Public Property Ticket As System.Guid
    Public Property UserResponse As UserRequestTypes
    Public Property SelectedValue As String
End Class
