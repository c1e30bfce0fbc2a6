''' <summary>
''' Columns of the character list.
''' </summary>
Public Enum EnumStringlistCardCharacter
    ' Columns of the character list (SE_Data 196).
    firstname = 3
    lastname = 4
    gender = 15
End Enum
