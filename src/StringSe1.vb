''' <summary>
''' Kinds of value Helper_GetString turns into a word.
''' </summary>
Public Enum StringSe1
    CityLevel
    Hapiness
    Loyalty
    Seniority
    Culture
End Enum
