''' <summary>
''' Reply of the PBEM++ service to a serial check.
''' </summary>
Public Enum ServerSerialReplyType
    None
    SerialRegistered
    SerialNotRegistered
    SerialFailure
    NoConnection
End Enum
