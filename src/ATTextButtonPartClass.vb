''' <summary>
''' Text button of the AT look. The only use in the program is a declared, never assigned variable
''' in GameLoopMainWindowClass.EnterTurn, so the class has no members; the AT windows build their
''' text buttons with TextButtonPartClass.
''' </summary>
Public Class ATTextButtonPartClass
End Class
