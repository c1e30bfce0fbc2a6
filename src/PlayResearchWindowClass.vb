''' <summary>
''' The research screen of the new play screen (SFScreenClass2, and SFScreenClass when RuleVar(839)
''' is 1 or a campaign room is open): the research fields of OldResearchWindowClass, bought the same
''' way through ProcessingObj.BuyResearch, returning to the play screen RuleVar(839) picks.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits OldResearchWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame)
    End Sub

    ''' <summary>
    ''' The new graphics: tNewGfx marks the window (WindowClass.NewGfx) for its host.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tNewGfx As Boolean)
        MyBase.New(tGame)
        NewGfx = tNewGfx
    End Sub

    ''' <summary>
    ''' Opens with research field tSelect chosen.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tSelect As Integer)
        MyBase.New(tGame, tSelect)
    End Sub
End Class
