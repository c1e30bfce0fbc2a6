Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 33: adds qty troops of SF type sftyp and people ppl to unit unr (ExecGiveReinforcements2
    ''' instead finds the highest reachable HQ from the event area). They arrive ready, without AP, at
    ''' the base morale their people have under the unit's regime; with RuleVar(337) = 1 the unit logs
    ''' them as a reinforcement.
    ''' </summary>
    Public Sub ExecGiveReinforcements(ByVal unr As Integer, ByVal sftyp As Integer, ByVal ppl As Integer, ByVal qty As Integer, ByVal datastring As String)
        Dim mor As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        If sftyp < 0 Or sftyp > game.Data.SFTypeCounter Then Exit Sub
        If ppl < 0 Or ppl > game.Data.PeopleCounter Then Exit Sub
        If qty < 1 Then Exit Sub
        mor = 100
        If game.Data.UnitObj(unr).Regime > -1 Then
            mor = game.Data.PeopleObj(ppl).BaseMorale(game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People)
        End If
        game.HandyFunctionsObj.AddTroops3(unr, sftyp, ppl, qty, 0, 100, 0, mor, -1, 0, 0, 0, -1, 0, 100)
        If game.Data.RuleVar(337) = 1 Then
            game.Data.UnitObj(unr).AddLog(2, game.Data.SFTypeObj(sftyp).ReinforcementType, ppl, qty * game.Data.SFTypeObj(sftyp).PowerPts)
        End If
    End Sub

End Class
