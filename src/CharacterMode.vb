''' <summary>
''' Who a message is addressed to.
''' </summary>
Public Enum CharacterMode
    ' Instance type 4 addresses a character by id (Helper_TextIntro).
    Advisor = 4
End Enum
