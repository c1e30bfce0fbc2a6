''' <summary>
''' Troop grade of a people entry (PeopleObj.tv1). Each grade trains up to the next one.
''' </summary>
Public Enum PeopleType
    ' Trained troops are 1 to 9 and militia 11 to 19, as PeopleObj.tv1 holds them.
    Green = 1
    Regular = 2
    Seasoned = 3
    Veteran = 4
    Militia = 11
    MilitiaSeasoned = 12
    MilitiaVeteran = 13
End Enum
