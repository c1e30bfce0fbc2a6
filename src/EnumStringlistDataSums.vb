''' <summary>
''' Columns of the faction attitude sums list.
''' </summary>
Public Enum EnumStringlistDataSums
    ' Key columns 0 and 1, value column 2.
    sum = 1
    indexes2 = 2
End Enum
