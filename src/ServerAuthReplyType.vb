''' <summary>
''' Reply of the PBEM++ service to a login.
''' </summary>
Public Enum ServerAuthReplyType
    None
    AuthSucces
    AuthFailure
End Enum
