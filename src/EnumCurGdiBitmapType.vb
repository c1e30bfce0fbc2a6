''' <summary>
''' Which GDI bitmap the Direct2D layer currently draws from.
''' </summary>
Public Enum EnumCurGdiBitmapType
    DefaultBitmap
    UiBitmap
End Enum
