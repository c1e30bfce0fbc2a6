''' <summary>
''' Answers to a demand.
''' </summary>
Public Enum EnumDemandId
    ' The ACCEPT key: 1 yes, 0 no.
    no = 0
    yes = 1
End Enum
