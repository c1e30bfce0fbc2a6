''' <summary>
''' Declares SandNodeClass with no fields, methods or state of its own.
''' </summary>
Public Class SandNodeClass

End Class
