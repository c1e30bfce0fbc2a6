''' <summary>
''' Declares the class with no fields, properties or methods.
''' </summary>
Public Class CharacterClass
End Class
