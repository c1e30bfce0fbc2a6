''' <summary>
''' A small hex position for the large came-from matrices of NewAIClass (each holds over two
''' million of them), so x, y and map are kept as Short.
''' </summary>
<Serializable()> _
Public Structure sCoordinate
    Public x As Short
    Public y As Short
    Public map As Short
    Public onmap As Boolean
End Structure
