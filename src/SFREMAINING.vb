''' <summary>
''' An empty class: it declares no members and no base type.
''' </summary>
Public Class SFREMAINING
End Class
