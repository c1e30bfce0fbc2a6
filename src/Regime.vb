''' <summary>
''' Declares an empty class with no fields or methods, so instances carry no state.
''' </summary>
Public Class Regime
End Class
