''' <summary>
''' Generic reply of the PBEM++ service.
''' </summary>
Public Enum ServerGenericReplyType
    None
    Succes
    Failure
End Enum
