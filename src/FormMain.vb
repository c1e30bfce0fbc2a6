''' <summary>
''' The main form's settings.
''' </summary>
Public Class FormMain
    ''' <summary>
    ''' How the AI handles units delegated to it.
    ''' </summary>
    Public Enum ModeEnum
        ' 0 is no delegation, the default of EditClass.delegateMode.
        AUTO = 1
    End Enum
End Class
