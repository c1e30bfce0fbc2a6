Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 110: puts historical unit hisId on hex x,y of the event map for regime regnr. Every used
    ''' subpart slot becomes one unit, copied from the predefined unit its PreDef number names; an HQ
    ''' type (5 or more) always makes HQ units. A datastring of two or more characters names the units. The
    ''' historical unit leaves the pool and gets regnr as its regime.
    ''' </summary>
    Public Sub ExecAddHistoricalUnit(ByVal hisId As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal datastring As String)
        Dim hisNr, s, template, unr, tmap, sf, cnt As Integer

        hisNr = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
        If hisNr = -1 Then Exit Sub
        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Exit Sub
        tmap = game.EditObj.EventMap
        If x < 0 Or y < 0 Then Exit Sub
        If x > game.Data.MapObj(tmap).MapWidth Or y > game.Data.MapObj(tmap).MapHeight Then Exit Sub
        cnt = 0
        For s = 0 To 9
            If game.Data.HistoricalUnitObj(hisNr).SubParts(s) > -1 Then
                template = game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(hisNr).SubParts(s))
                If template > -1 Then
                    unr = game.Data.AddUnit(x, y, tmap)
                    game.HandyFunctionsObj.CopyUnit(unr, template, True)
                    game.Data.UnitObj(unr).PreDef = -1
                    game.Data.UnitObj(unr).Regime = regnr
                    game.Data.UnitObj(unr).TempOwner = regnr
                    game.Data.UnitObj(unr).Historical = hisNr
                    game.Data.UnitObj(unr).HistoricalSubPart = s
                    If game.Data.HistoricalUnitObj(hisNr).Type >= tHistUnitType.OHQ Then game.Data.UnitObj(unr).IsHQ = True
                    game.Data.UnitObj(unr).HQ = -1
                    If Len(datastring) > 1 Then
                        game.Data.UnitObj(unr).Name = datastring
                    Else
                        game.Data.UnitObj(unr).Name = game.Data.HistoricalUnitObj(hisNr).Name
                    End If
                    If cnt > 0 Then game.Data.UnitObj(unr).Name &= " (" & (cnt + 1).ToString & ")"
                    For sf = 0 To game.Data.UnitObj(unr).SFCount
                        game.Data.SFObj(game.Data.UnitObj(unr).SFList(sf)).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, tmap, game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(sf)).Type).UnitGroup)
                    Next
                    game.Data.UnitObj(unr).Supply = game.HandyFunctionsObj.UnitSupplyNeed(unr, False, True)
                    game.Data.UnitObj(unr).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
                    game.HandyFunctionsObj.SetOnlyZOCAround(x, y, tmap, regnr, unr)
                    game.HandyFunctionsObj.SetOnlyReconAround(x, y, tmap, regnr, unr)
                    cnt += 1
                End If
            End If
        Next
        If cnt > 0 Then
            game.Data.HistoricalUnitObj(hisNr).TempRegime = regnr
            game.Data.HistoricalUnitObj(hisNr).Pool = False
        End If
    End Sub

    ''' <summary>
    ''' Exec 111: removes historical unit hisId, together with every unit that belongs to it.
    ''' </summary>
    Public Sub ExecRemoveHistoricalUnit(ByVal hisId As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hisNr, unr As Integer

        hisNr = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
        If hisNr = -1 Then Exit Sub
        For unr = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(unr).Historical = hisNr Then
                game.Data.RemoveUnit(unr, game)
            End If
        Next
        game.Data.RemoveHistoricalUnit(hisNr)
    End Sub

    ''' <summary>
    ''' Operational cards: brings a fresh copy of historical unit hisId into play for the turn's
    ''' regime at hex x,y, or with disperse above 0 at a random own hex within that distance. Only
    ''' percentTroops percent of each subformation arrives (at least one troop); without fullAp
    ''' the troops land without action points. The copy is a new historical unit, so callers find
    ''' the new units above the HistoricalUnitCounter they noted before. Returns a report line.
    ''' </summary>
    Public Function Helper_ExecAddHistoricalUnit2(ByVal x As Integer, ByVal y As Integer, ByVal hisId As Integer, ByVal disperse As Integer, ByVal percentTroops As Integer, ByVal fullAp As Boolean) As String
        Dim hisNr, newHis, firstUnit, unr, i, sfnr, qty, arrived As Integer
        Dim target As Coordinate

        hisNr = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
        If hisNr = -1 Then Return ""
        If percentTroops > 100 Then percentTroops = 100
        If percentTroops < 1 Then Return "None of the troops of " & game.Data.HistoricalUnitObj(hisNr).Name & " arrived."

        game.Data.AddHistoricalUnit()
        newHis = game.Data.HistoricalUnitCounter
        game.Data.HistoricalUnitObj(newHis) = game.Data.HistoricalUnitObj(hisNr).Clone
        game.Data.HistoricalUnitObj(newHis).ID = game.Data.HistoricalIDCounter
        game.Data.HistoricalUnitObj(newHis).Model = False
        game.Data.HistoricalUnitObj(newHis).ModelMaster = -1

        target.x = x
        target.y = y
        If disperse > 0 Then
            target = GetDisperseHex(x, y, disperse)
            If target.onmap = False Then
                target.x = x
                target.y = y
            End If
        End If

        firstUnit = game.Data.UnitCounter + 1
        ExecAddHistoricalUnit(game.Data.HistoricalUnitObj(newHis).ID, target.x, target.y, game.Data.Turn, "")
        If game.Data.UnitCounter < firstUnit Then
            game.Data.RemoveHistoricalUnit(newHis)
            Return ""
        End If
        arrived = 0
        For unr = firstUnit To game.Data.UnitCounter
            For i = game.Data.UnitObj(unr).SFCount To 0 Step -1
                sfnr = game.Data.UnitObj(unr).SFList(i)
                qty = CInt(Math.Ceiling(game.Data.SFObj(sfnr).Qty * percentTroops / 100))
                If qty < 1 Then qty = 1
                game.Data.SFObj(sfnr).Qty = qty
                If Not fullAp Then game.Data.SFObj(sfnr).Ap = 0
                arrived += qty
            Next
            game.Data.UnitObj(unr).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
        Next
        Return game.Data.HistoricalUnitObj(newHis).Name & " arrived with " & arrived.ToString & " troops (" & percentTroops.ToString & "%)."
    End Function

End Class
