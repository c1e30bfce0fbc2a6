''' <summary>
''' Progress of a PBEM++ command.
''' </summary>
Public Enum ServerStatusType
    None
    Sending
    Receiving
    Received
    Completed
End Enum
