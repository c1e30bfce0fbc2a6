''' <summary>
''' Cost types of the private construction cost list (SE_Data 150, column 1).
''' </summary>
Public Enum PrivBuildResTempType
    ' Cost type 2 of the construction cost list is an item with its amount.
    BuildItems = 2
End Enum
