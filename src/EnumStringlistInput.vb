''' <summary>
''' String list ids in SE_IO.
''' </summary>
Public Enum EnumStringlistInput
    ' The SE_IO list that holds the IO keys.
    UserInputs = 158
End Enum
