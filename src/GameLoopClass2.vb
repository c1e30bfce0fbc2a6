Public Class GameLoopClass2
    Dim DoingAI As Boolean

    Dim game As GameClass
    Public text As String
    Public text2 As String
    Public value1 As Integer
    Public value2 As Integer
    Public value3 As Integer

    ''' <summary>
    ''' Keeps the passed game reference; every other method reads and writes state through it.
    ''' </summary>
    Sub New(ByRef GameRef As GameClass)
        game = GameRef
    End Sub
    Sub Setup()
        ' Only a non-AI regime's round and turn are recorded as real; the Turn > -1 check also
        ' keeps RegimeObj from being indexed at -1.
        If game.Data.Turn > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).AI = False Then
            game.EditObj.RealRound = game.Data.Round
            game.EditObj.RealTurn = game.Data.Turn
        End If
        If game.EditObj.TestEarlyCinematics = 1 Then
            game.EditObj.Test = 3
        ElseIf game.Data.se1_earlyCinematicsLogin = 1 Then
            game.Data.se1_earlyCinematicsLogin = 2
            game.EditObj.Test = 3
        Else
            game.EditObj.Test = -1
            game.EditObj.OldUnit = -1
            game.EditObj.AIMoving = False
        End If
    End Sub

    Sub ExitTheLoopSub(ByVal s As String)
        game.se1Running = False
        ' Test values 9 and 10 keep the existing TempAIString.
        If game.EditObj.Test <> 9 And game.EditObj.Test <> 10 Then game.EditObj.TempAIString = s
        If game.Data.Turn > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).AI = False Then
            game.EditObj.RealRound = game.Data.Round
            game.EditObj.RealTurn = game.Data.Turn
        End If
    End Sub

    Sub DoPresentStats()
        Dim SF, Regime, Unit, i As Integer
        For Regime = 0 To game.Data.RegimeCounter
            ' Preserve keeps earlier rounds' counts; Round + 1 is the upper bound for the column.
            ReDim Preserve game.Data.RegimeObj(Regime).SPresent(game.Data.SFTypeCounter, game.Data.Round + 1)
            For SF = 0 To game.Data.SFTypeCounter
                ' Column 0 and the current round are zeroed before the recount adds into them.
                game.Data.RegimeObj(Regime).SPresent(SF, 0) = 0
                game.Data.RegimeObj(Regime).SPresent(SF, game.Data.Round) = 0
            Next
        Next
        For Unit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(Unit).PreDef = -1 Then
                Regime = game.Data.UnitObj(Unit).Regime
                For i = 0 To game.Data.UnitObj(Unit).SFCount
                    ' Each unit's SFs are summed per type, so two type-3 SFs with Qty 5 and 2 add
                    ' 7.
                    game.Data.RegimeObj(Regime).SPresent(game.Data.SFObj(game.Data.UnitObj(Unit).SFList(i)).Type, game.Data.Round) += game.Data.SFObj(game.Data.UnitObj(Unit).SFList(i)).Qty
                Next
            End If
        Next
    End Sub

End Class
