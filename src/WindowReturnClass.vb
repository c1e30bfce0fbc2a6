''' <summary>
''' What a window hands back to its screen after input or a timer tick: a redraw flag, an overlay
''' flag and a list of commands (type, data). The screens act on the types: 1 remove a window, 2
''' add a window, 3 go to screen CommandData, 4 refresh the window slot named by CommandData, 5
''' open pop-up screen CommandData, 6 close the pop-up.
''' </summary>
Public Class WindowReturnClass
    ''' <summary>
    ''' Both close the pop-up that holds the window (command type 6). DoChosenAction is used after
    ''' EditObj.AnswerChosen is set, so the host's after-pop-up delegate can act on the answer.
    ''' </summary>
    Public Enum commandEnum
        CloseWindow = 6
        DoChosenAction = 6
    End Enum

    Public CommandType() As Integer
    Public CommandData() As Integer
    ''' <summary>
    ''' Index of the last command, -1 when there is none.
    ''' </summary>
    Public Counter As Integer
    Public Flag As Boolean
    ''' <summary>
    ''' True when the window shows a hover overlay that the screen must clear once the mouse
    ''' leaves the window.
    ''' </summary>
    Public Overlay As Boolean
    ''' <summary>
    ''' Asks the host to carry out the commands even when Flag is False.
    ''' </summary>
    Public alwaysExecuteWR As Boolean

    Public Sub New()
        Counter = -1
        ReDim CommandType(0)
        ReDim CommandData(0)
    End Sub

    Public Sub AddCommand(ByVal tType As Integer, Optional ByVal tData As Integer = 0)
        Counter = Counter + 1
        ReDim Preserve CommandType(Counter)
        ReDim Preserve CommandData(Counter)
        CommandType(Counter) = tType
        CommandData(Counter) = tData
    End Sub

    Public Sub SetFlag(ByVal tFlag As Boolean)
        Flag = tFlag
    End Sub

    Public Sub SetOverlay(ByVal tOverlay As Boolean)
        Overlay = tOverlay
    End Sub
End Class
