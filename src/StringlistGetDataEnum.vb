''' <summary>
''' Search columns of StringListClass.GetData.
''' </summary>
Public Enum StringlistGetDataEnum
    ' Search column 0, the key column.
    ByNameExact = 0
End Enum
