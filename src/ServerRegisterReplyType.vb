''' <summary>
''' Reply of the PBEM++ service to a registration.
''' </summary>
Public Enum ServerRegisterReplyType
    None
    RegisterationSucces
    RegisterationFailure
End Enum
