' Handles a regime's leaders, which are stored as historical units. SwapOfficer exchanges the
' leader on a unit with a pool leader: it charges resource points, then trades every field and
' array between the two historical slots. RecruitOfficer builds a pool leader, or refills an
' existing one, from a randomly picked row of the regime's officer string list and from further
' lists that row points to. SetRedeployerEndTurn and InitialAPPenalty reset per-regime
' action-point state on subformations and on every hex of every map. All four methods read and
' change the shared game.Data directly.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class ProcessingClass

    ''' <summary>
    ''' his1 is the historical unit currently on unit unr, or -1 if the unit has none. his2 is the
    ''' pool leader taking its place. regnr is the regime that pays. Both indices must be valid
    ''' HistoricalUnitObj entries unless they are -1.
    ''' </summary>
    Sub SwapOfficer(ByVal regnr As Integer, ByVal his1 As Integer, ByVal his2 As Integer, ByVal unr As Integer)
        '******************************************************************************
        'Swap the officer pool status and purchase if round > 0
        'If purchase, then deduct the POs
        '******************************************************************************
        Dim tempstring As String, i As Integer, tempint As Integer
        ' Set when the outgoing leader has no commander name (Nothing or empty). After the swap
        ' that nameless content sits in slot his2, which is then removed at the end. It stays
        ' False when his1 is -1.
        Dim EmptyPool As Boolean

        ' With no current leader there is nothing to swap back into the pool, so EmptyPool must be
        ' False.
        If his1 = -1 Then
            EmptyPool = False
        ElseIf IsNothing(game.Data.HistoricalUnitObj(his1).CommanderName) Then
            EmptyPool = True
        Else
            If game.Data.HistoricalUnitObj(his1).CommanderName.Length < 1 Then EmptyPool = True
        End If

        ' Round 0 charges nothing. The AI exemption tests the regime whose turn it is
        ' (game.Data.Turn), not regnr, and needs RuleVar(914) to be exactly 1.
        If game.Data.Round > 0 Then
            If game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(914) = 1 Then
                'AI does not pay
            Else
                ' The charge is the flat RuleVar(904), plus the outgoing leader's PP only when
                ' negative, plus the incoming leader's PP only when positive. Example: 904=10,
                ' his1.PP=-3, his2.PP=5 gives ResPts minus 18. A positive PP on his1 refunds
                ' nothing.
                game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.RuleVar(904)
                If his1 > -1 AndAlso game.Data.HistoricalUnitObj(his1).PP < 0 Then
                    game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - Math.Abs(game.Data.HistoricalUnitObj(his1).PP)
                End If
                If his2 > -1 Then
                    If game.Data.HistoricalUnitObj(his2).PP > 0 Then
                        game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - Math.Abs(game.Data.HistoricalUnitObj(his2).PP)
                    End If
                End If
            End If
        End If

        'clear the values of the leader variable type set in rule 907
        If game.Data.RuleVar(907) > 0 And game.Data.Round > 0 Then
            ' Both leaders are cleared before the swap, so neither one carries a value of the
            ' rule-907 type into its new place.
            If his1 > -1 Then
                ' HisVarCount is the last valid index, not a length, so a count of -1 skips the
                ' loop.
                For i = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
                    If game.Data.HistoricalUnitObj(his1).HisVarType(i) = game.Data.RuleVar(907) Then
                        game.Data.HistoricalUnitObj(his1).HisVarValue(i) = 0
                    End If
                Next i
            End If
            If his2 > -1 Then
                For i = 0 To game.Data.HistoricalUnitObj(his2).HisVarCount
                    If game.Data.HistoricalUnitObj(his2).HisVarType(i) = game.Data.RuleVar(907) Then
                        game.Data.HistoricalUnitObj(his2).HisVarValue(i) = 0
                    End If
                Next i
            End If
        End If

        ' The unit simply takes his2's index and his2 leaves the pool. No fields are swapped and
        ' EmptyPool removal never runs on this path.
        If his1 = -1 Then
            game.Data.UnitObj(unr).Historical = his2
            game.Data.HistoricalUnitObj(his2).Pool = False
            Exit Sub
        End If

        'finally swap
        tempstring = game.Data.HistoricalUnitObj(his1).CommanderName
        ' The swap moves contents, not indices. Unit unr keeps pointing at slot his1, which now
        ' holds the incoming leader, while slot his2 (the pool slot) receives the outgoing
        ' leader's data. Every field must be exchanged here or it would stay with the wrong
        ' person.
        game.Data.HistoricalUnitObj(his1).CommanderName = game.Data.HistoricalUnitObj(his2).CommanderName
        game.Data.HistoricalUnitObj(his2).CommanderName = tempstring

        tempstring = game.Data.HistoricalUnitObj(his1).Descript
        game.Data.HistoricalUnitObj(his1).Descript = game.Data.HistoricalUnitObj(his2).Descript
        game.Data.HistoricalUnitObj(his2).Descript = tempstring

        tempstring = game.Data.HistoricalUnitObj(his1).CommanderFileName
        game.Data.HistoricalUnitObj(his1).CommanderFileName = game.Data.HistoricalUnitObj(his2).CommanderFileName
        game.Data.HistoricalUnitObj(his2).CommanderFileName = tempstring

        tempint = game.Data.HistoricalUnitObj(his1).CommanderSpriteID
        game.Data.HistoricalUnitObj(his1).CommanderSpriteID = game.Data.HistoricalUnitObj(his2).CommanderSpriteID
        game.Data.HistoricalUnitObj(his2).CommanderSpriteID = tempint

        tempstring = game.Data.HistoricalUnitObj(his1).OverdrawFileName
        game.Data.HistoricalUnitObj(his1).OverdrawFileName = game.Data.HistoricalUnitObj(his2).OverdrawFileName
        game.Data.HistoricalUnitObj(his2).OverdrawFileName = tempstring

        tempint = game.Data.HistoricalUnitObj(his1).OverdrawSpriteID
        game.Data.HistoricalUnitObj(his1).OverdrawSpriteID = game.Data.HistoricalUnitObj(his2).OverdrawSpriteID
        game.Data.HistoricalUnitObj(his2).OverdrawSpriteID = tempint

        tempint = game.Data.HistoricalUnitObj(his1).StaffSize
        game.Data.HistoricalUnitObj(his1).StaffSize = game.Data.HistoricalUnitObj(his2).StaffSize
        game.Data.HistoricalUnitObj(his2).StaffSize = tempint

        tempint = game.Data.HistoricalUnitObj(his1).CombatMod
        game.Data.HistoricalUnitObj(his1).CombatMod = game.Data.HistoricalUnitObj(his2).CombatMod
        game.Data.HistoricalUnitObj(his2).CombatMod = tempint

        tempint = game.Data.HistoricalUnitObj(his1).MoraleMod
        game.Data.HistoricalUnitObj(his1).MoraleMod = game.Data.HistoricalUnitObj(his2).MoraleMod
        game.Data.HistoricalUnitObj(his2).MoraleMod = tempint

        tempint = game.Data.HistoricalUnitObj(his1).Xp
        game.Data.HistoricalUnitObj(his1).Xp = game.Data.HistoricalUnitObj(his2).Xp
        game.Data.HistoricalUnitObj(his2).Xp = tempint

        tempint = game.Data.HistoricalUnitObj(his1).TempVar1
        game.Data.HistoricalUnitObj(his1).TempVar1 = game.Data.HistoricalUnitObj(his2).TempVar1
        game.Data.HistoricalUnitObj(his2).TempVar1 = tempint

        tempint = game.Data.HistoricalUnitObj(his1).TempVar2
        game.Data.HistoricalUnitObj(his1).TempVar2 = game.Data.HistoricalUnitObj(his2).TempVar2
        game.Data.HistoricalUnitObj(his2).TempVar2 = tempint

        tempint = game.Data.HistoricalUnitObj(his1).TempVar3
        game.Data.HistoricalUnitObj(his1).TempVar3 = game.Data.HistoricalUnitObj(his2).TempVar3
        game.Data.HistoricalUnitObj(his2).TempVar3 = tempint

        tempint = game.Data.HistoricalUnitObj(his1).PP
        game.Data.HistoricalUnitObj(his1).PP = game.Data.HistoricalUnitObj(his2).PP
        game.Data.HistoricalUnitObj(his2).PP = tempint

        tempint = game.Data.HistoricalUnitObj(his1).People
        game.Data.HistoricalUnitObj(his1).People = game.Data.HistoricalUnitObj(his2).People
        game.Data.HistoricalUnitObj(his2).People = tempint

        ' TempRegime is swapped with the rest, so slot his2 ends up with whatever regime the
        ' outgoing leader had.
        tempint = game.Data.HistoricalUnitObj(his1).TempRegime
        game.Data.HistoricalUnitObj(his1).TempRegime = game.Data.HistoricalUnitObj(his2).TempRegime
        game.Data.HistoricalUnitObj(his2).TempRegime = tempint

        ' Each array swap follows the same order. Copy his1's arrays into temporaries, swap the
        ' counters, rebuild his1 from his2, then rebuild his2 from the temporaries. His1 must be
        ' refilled before his2 is re-dimensioned, because ReDim without Preserve wipes his2's old
        ' entries.
        Dim state(0) As Object, sc(0) As Object
        ' With a counter of -1 the temporaries keep their single placeholder slot and the copy
        ' loop does not run.
        If game.Data.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
            ReDim state(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
            ReDim sc(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
        End If
        For i = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
            state(i) = game.Data.HistoricalUnitObj(his1).AutoEvent(i)
            sc(i) = game.Data.HistoricalUnitObj(his1).AutoChance(i)
        Next i

        tempint = game.Data.HistoricalUnitObj(his1).AutoEventCounter
        game.Data.HistoricalUnitObj(his1).AutoEventCounter = game.Data.HistoricalUnitObj(his2).AutoEventCounter
        game.Data.HistoricalUnitObj(his2).AutoEventCounter = tempint

        If game.Data.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
            ReDim game.Data.HistoricalUnitObj(his1).AutoEvent(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
            ReDim game.Data.HistoricalUnitObj(his1).AutoChance(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
        Else
            ' An empty list still gets a one-slot array, so later code indexing element 0 does not
            ' fail.
            ReDim game.Data.HistoricalUnitObj(his1).AutoEvent(0)
            ReDim game.Data.HistoricalUnitObj(his1).AutoChance(0)
        End If
        For i = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
            game.Data.HistoricalUnitObj(his1).AutoEvent(i) = game.Data.HistoricalUnitObj(his2).AutoEvent(i)
            game.Data.HistoricalUnitObj(his1).AutoChance(i) = game.Data.HistoricalUnitObj(his2).AutoChance(i)
        Next i

        If game.Data.HistoricalUnitObj(his2).AutoEventCounter > -1 Then
            ReDim game.Data.HistoricalUnitObj(his2).AutoEvent(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
            ReDim game.Data.HistoricalUnitObj(his2).AutoChance(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
        Else
            ReDim game.Data.HistoricalUnitObj(his2).AutoEvent(0)
            ReDim game.Data.HistoricalUnitObj(his2).AutoChance(0)
        End If
        For i = 0 To game.Data.HistoricalUnitObj(his2).AutoEventCounter
            game.Data.HistoricalUnitObj(his2).AutoEvent(i) = state(i)
            game.Data.HistoricalUnitObj(his2).AutoChance(i) = sc(i)
        Next i

        ' The deck swap has no -1 guard. In VB.NET, ReDim with an upper bound of -1 gives an empty
        ' array, and the For loops then do nothing.
        ReDim state(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        ReDim sc(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        For i = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
            state(i) = game.Data.HistoricalUnitObj(his1).DeckCard(i)
            sc(i) = game.Data.HistoricalUnitObj(his1).DeckChance(i)
        Next i

        tempint = game.Data.HistoricalUnitObj(his1).DeckCardCounter
        game.Data.HistoricalUnitObj(his1).DeckCardCounter = game.Data.HistoricalUnitObj(his2).DeckCardCounter
        game.Data.HistoricalUnitObj(his2).DeckCardCounter = tempint

        ReDim game.Data.HistoricalUnitObj(his1).DeckCard(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        ReDim game.Data.HistoricalUnitObj(his1).DeckChance(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
        For i = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
            game.Data.HistoricalUnitObj(his1).DeckCard(i) = game.Data.HistoricalUnitObj(his2).DeckCard(i)
            game.Data.HistoricalUnitObj(his1).DeckChance(i) = game.Data.HistoricalUnitObj(his2).DeckChance(i)
        Next i

        ReDim game.Data.HistoricalUnitObj(his2).DeckCard(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
        ReDim game.Data.HistoricalUnitObj(his2).DeckChance(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
        For i = 0 To game.Data.HistoricalUnitObj(his2).DeckCardCounter
            game.Data.HistoricalUnitObj(his2).DeckCard(i) = state(i)
            game.Data.HistoricalUnitObj(his2).DeckChance(i) = sc(i)
        Next i

        ReDim state(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim sc(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ' state3 and state4 have no As clause, so under Option Strict Off they are Object arrays.
        ' They hold the Nato and Small values alongside type (state) and value (sc).
        Dim state4(game.Data.HistoricalUnitObj(his1).HisVarCount)
        Dim state3(game.Data.HistoricalUnitObj(his1).HisVarCount)
        For i = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
            state(i) = game.Data.HistoricalUnitObj(his1).HisVarType(i)
            sc(i) = game.Data.HistoricalUnitObj(his1).HisVarValue(i)
            state3(i) = game.Data.HistoricalUnitObj(his1).HisVarNato(i)
            state4(i) = game.Data.HistoricalUnitObj(his1).HisVarSmall(i)
        Next i

        tempint = game.Data.HistoricalUnitObj(his1).HisVarCount
        game.Data.HistoricalUnitObj(his1).HisVarCount = game.Data.HistoricalUnitObj(his2).HisVarCount
        game.Data.HistoricalUnitObj(his2).HisVarCount = tempint

        ReDim game.Data.HistoricalUnitObj(his1).HisVarType(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his1).HisVarValue(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his1).HisVarNato(game.Data.HistoricalUnitObj(his1).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his1).HisVarSmall(game.Data.HistoricalUnitObj(his1).HisVarCount)
        For i = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
            game.Data.HistoricalUnitObj(his1).HisVarType(i) = game.Data.HistoricalUnitObj(his2).HisVarType(i)
            game.Data.HistoricalUnitObj(his1).HisVarValue(i) = game.Data.HistoricalUnitObj(his2).HisVarValue(i)
            game.Data.HistoricalUnitObj(his1).HisVarNato(i) = game.Data.HistoricalUnitObj(his2).HisVarNato(i)
            game.Data.HistoricalUnitObj(his1).HisVarSmall(i) = game.Data.HistoricalUnitObj(his2).HisVarSmall(i)
        Next i

        ReDim game.Data.HistoricalUnitObj(his2).HisVarType(game.Data.HistoricalUnitObj(his2).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his2).HisVarValue(game.Data.HistoricalUnitObj(his2).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his2).HisVarNato(game.Data.HistoricalUnitObj(his2).HisVarCount)
        ReDim game.Data.HistoricalUnitObj(his2).HisVarSmall(game.Data.HistoricalUnitObj(his2).HisVarCount)
        For i = 0 To game.Data.HistoricalUnitObj(his2).HisVarCount
            game.Data.HistoricalUnitObj(his2).HisVarType(i) = state(i)
            game.Data.HistoricalUnitObj(his2).HisVarValue(i) = sc(i)
            game.Data.HistoricalUnitObj(his2).HisVarNato(i) = state3(i)
            game.Data.HistoricalUnitObj(his2).HisVarSmall(i) = state4(i)
        Next i


        '*****************************
        'We selectivly swap the hand cards also
        '*****************************
        If game.Data.RuleVar(355) = 0 Then

            'treat it as empty
            game.Data.HistoricalUnitObj(his1).HandCardCounter = -1
            ' Both hands are emptied, so a swapped leader never keeps cards drawn under its
            ' previous holder.
            ReDim game.Data.HistoricalUnitObj(his1).HandCard(0)

            game.Data.HistoricalUnitObj(his2).HandCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(his2).HandCard(0)

        ElseIf game.Data.RuleVar(355) = 1 Then

            ' Here the hands follow the leaders like the other arrays do. Any value of rule 355
            ' other than 0 or 1 leaves each slot's hand untouched, even though everything else was
            ' swapped.
            ReDim state(game.Data.HistoricalUnitObj(his1).HandCardCounter)
            For i = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                state(i) = game.Data.HistoricalUnitObj(his1).HandCard(i)
            Next i

            tempint = game.Data.HistoricalUnitObj(his1).HandCardCounter
            game.Data.HistoricalUnitObj(his1).HandCardCounter = game.Data.HistoricalUnitObj(his2).HandCardCounter
            game.Data.HistoricalUnitObj(his2).HandCardCounter = tempint

            ReDim game.Data.HistoricalUnitObj(his1).HandCard(game.Data.HistoricalUnitObj(his1).HandCardCounter)
            For i = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                game.Data.HistoricalUnitObj(his1).HandCard(i) = game.Data.HistoricalUnitObj(his2).HandCard(i)
            Next i

            ReDim game.Data.HistoricalUnitObj(his2).HandCard(game.Data.HistoricalUnitObj(his2).HandCardCounter)
            For i = 0 To game.Data.HistoricalUnitObj(his2).HandCardCounter
                game.Data.HistoricalUnitObj(his2).HandCard(i) = state(i)
            Next i
        End If


        'remove the historical unit if the pool leader was empty
        If EmptyPool Then
            ' Slot his2 now holds the outgoing leader's nameless data, so deleting it drops an
            ' empty placeholder instead of parking it in the pool.
            game.Data.RemoveHistoricalUnit(his2)
        End If

    End Sub

    ''' <summary>
    ''' Without OverWriteHis a new pool leader is appended. With it, that existing historical unit
    ''' is filled in place. OverWritePool replaces the regime's own OfficerPool ID as the source
    ''' list.
    ''' </summary>
    Sub RecruitOfficer(ByVal regnr As Integer, ByVal MakePay As Boolean, Optional ByVal OverWriteHis As Integer = -1, Optional ByVal OverWritePool As Integer = -1)
        Dim tempint As Integer, tempint2 As Integer, loopa As Integer, tot As Integer
        Dim SP As Integer, RetNr As Integer, RP As Integer

        ' The fee RuleVar(345) is deducted before the source list is checked, so it is charged
        ' even when the method exits early because the list or row is missing.
        If MakePay And game.Data.Round > 0 Then
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.RuleVar(345)
        End If

        'get Strinlist num for the pool
        SP = game.Data.RegimeObj(regnr).OfficerPool
        If OverWritePool > -1 Then
            SP = OverWritePool
        End If
        ' SP starts as a list ID and becomes a StringListObj index after this lookup. -1 means no
        ' list has that ID.
        SP = game.HandyFunctionsObj.GetStringListByID(SP)
        If SP = -1 Then
            Exit Sub
        End If

        'get the row selected
        RP = GetRandomFromStringList(SP, 0)
        If RP = -1 Then Exit Sub

        'agregate a new Leader
        If OverWriteHis = -1 Then
            ' The new leader's index is read from HistoricalUnitCounter right after
            ' AddHistoricalUnit, so that counter must point at the slot just added.
            game.Data.AddHistoricalUnit()
            'Get the Leader
            RetNr = game.Data.HistoricalUnitCounter
            'mark it as a pool leader
            game.Data.HistoricalUnitObj(RetNr).Pool = True
        Else
            'overwrite an existing leader
            RetNr = OverWriteHis
            ' A leader being overwritten is treated as in service rather than in the pool.
            game.Data.HistoricalUnitObj(RetNr).Pool = False
        End If
        ' Records the recruiting regime on the leader. SwapOfficer later exchanges this value
        ' along with the other fields.
        game.Data.HistoricalUnitObj(RetNr).TempRegime = regnr

        'Set the overdraw file name
        game.Data.HistoricalUnitObj(RetNr).OverdrawFileName = game.Data.StringListObj(SP).Data(RP, 1)

        ' Row RP supplies the basics: column 1 overdraw file, 2 PP, 3 staff size, 4 combat, 5
        ' morale, 13 description, 14 to 16 temp vars. Val turns non-numeric text into 0, so a
        ' blank cell gives 0, not an error.
        game.Data.HistoricalUnitObj(RetNr).PP = CInt(Val(game.Data.StringListObj(SP).Data(RP, 2)))
        game.Data.HistoricalUnitObj(RetNr).StaffSize = CInt(Val(game.Data.StringListObj(SP).Data(RP, 3)))
        game.Data.HistoricalUnitObj(RetNr).CombatMod = CInt(Val(game.Data.StringListObj(SP).Data(RP, 4)))
        game.Data.HistoricalUnitObj(RetNr).MoraleMod = CInt(Val(game.Data.StringListObj(SP).Data(RP, 5)))
        game.Data.HistoricalUnitObj(RetNr).Descript = game.Data.StringListObj(SP).Data(RP, 13)
        game.Data.HistoricalUnitObj(RetNr).TempVar1 = CInt(Val(game.Data.StringListObj(SP).Data(RP, 14)))
        game.Data.HistoricalUnitObj(RetNr).TempVar2 = CInt(Val(game.Data.StringListObj(SP).Data(RP, 15)))
        game.Data.HistoricalUnitObj(RetNr).TempVar3 = CInt(Val(game.Data.StringListObj(SP).Data(RP, 16)))

        'Random get one commander filename
        tempint = CInt(Val(game.Data.StringListObj(SP).Data(RP, 6)))
        tempint = game.HandyFunctionsObj.GetStringListByID(tempint)
        If tempint > -1 Then
            tempint2 = GetRandomFromStringList(tempint, 0)
            If tempint2 > -1 Then
                game.Data.HistoricalUnitObj(RetNr).CommanderFileName = game.Data.StringListObj(tempint).Data(tempint2, 1)
                'maybe also a overdraw file name
                If game.Data.StringListObj(tempint).Data(tempint2, 2).Length > 1 Then
                    game.Data.HistoricalUnitObj(RetNr).OverdrawFileName = game.Data.StringListObj(tempint).Data(tempint2, 2)
                End If
            End If
        End If

        'For each entry in column 8 and 7 add (if possible) one DeckCard
        tot = CInt(Val(game.Data.StringListObj(SP).Data(RP, 8)))
        ' A non-positive count in column 8 skips the loop, so no cards are added.
        For loopa = 1 To tot
            tempint = CInt(Val(game.Data.StringListObj(SP).Data(RP, 7)))
            tempint = game.HandyFunctionsObj.GetStringListByID(tempint)
            If tempint > -1 Then
                tempint2 = GetRandomFromStringList(tempint, 0)
                If tempint2 = -1 Then Continue For
                '--
                game.Data.HistoricalUnitObj(RetNr).DeckCardCounter += 1
                ' Counter and arrays grow by one per card, appending after any cards already
                ' present. On an overwritten leader its old cards remain.
                ReDim Preserve game.Data.HistoricalUnitObj(RetNr).DeckCard(game.Data.HistoricalUnitObj(RetNr).DeckCardCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(RetNr).DeckChance(game.Data.HistoricalUnitObj(RetNr).DeckCardCounter)
                ' The card number uses CInt directly, while the chance goes through Val, so only
                ' the chance column defaults to 0 on non-numeric text.
                game.Data.HistoricalUnitObj(RetNr).DeckCard(game.Data.HistoricalUnitObj(RetNr).DeckCardCounter) = CInt(game.Data.StringListObj(tempint).Data(tempint2, 1))
                game.Data.HistoricalUnitObj(RetNr).DeckChance(game.Data.HistoricalUnitObj(RetNr).DeckCardCounter) = CInt(Val(game.Data.StringListObj(tempint).Data(tempint2, 2)))
                'Is the item in him
                If InStr(game.Data.HistoricalUnitObj(RetNr).Descript, game.Data.StringListObj(tempint).Data(tempint2, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(RetNr).Descript += " " & game.Data.StringListObj(tempint).Data(tempint2, 3)
                End If
            End If
        Next loopa

        'For each entry in column 10 and 9 add (if possible) one AutoEvent
        tot = CInt(Val(game.Data.StringListObj(SP).Data(RP, 10)))
        ' The same draw, append and label steps as the deck loop above, with the count from column
        ' 10 and the list ID from column 9, filling AutoEvent and AutoChance.
        For loopa = 1 To tot
            tempint = CInt(Val(game.Data.StringListObj(SP).Data(RP, 9)))
            tempint = game.HandyFunctionsObj.GetStringListByID(tempint)
            If tempint > -1 Then
                tempint2 = GetRandomFromStringList(tempint, 0)

                ' A failed draw adds nothing and moves on to the next iteration.
                If tempint2 = -1 Then Continue For
                '--
                game.Data.HistoricalUnitObj(RetNr).AutoEventCounter += 1
                ReDim Preserve game.Data.HistoricalUnitObj(RetNr).AutoEvent(game.Data.HistoricalUnitObj(RetNr).AutoEventCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(RetNr).AutoChance(game.Data.HistoricalUnitObj(RetNr).AutoEventCounter)
                ' Like the deck cards, the event number uses CInt directly while the chance uses
                ' Val.
                game.Data.HistoricalUnitObj(RetNr).AutoEvent(game.Data.HistoricalUnitObj(RetNr).AutoEventCounter) = CInt(game.Data.StringListObj(tempint).Data(tempint2, 1))
                game.Data.HistoricalUnitObj(RetNr).AutoChance(game.Data.HistoricalUnitObj(RetNr).AutoEventCounter) = CInt(Val(game.Data.StringListObj(tempint).Data(tempint2, 2)))
                'Is the item in him
                If InStr(game.Data.HistoricalUnitObj(RetNr).Descript, game.Data.StringListObj(tempint).Data(tempint2, 3)) <= 0 Then
                    game.Data.HistoricalUnitObj(RetNr).Descript += " " & game.Data.StringListObj(tempint).Data(tempint2, 3)
                End If
            End If
        Next loopa



        'maybe set a forename and add a nickname to the name of the leader
        tempint = CInt(Val(game.Data.StringListObj(SP).Data(RP, 11)))
        tempint = game.HandyFunctionsObj.GetStringListByID(tempint)
        If tempint > -1 Then
            tempint2 = GetRandomFromStringList(tempint, 0)
            If tempint2 > -1 Then game.Data.HistoricalUnitObj(RetNr).CommanderName = game.Data.StringListObj(tempint).Data(tempint2, 1)
        End If
        tempint = CInt(Val(game.Data.StringListObj(SP).Data(RP, 12)))
        tempint = game.HandyFunctionsObj.GetStringListByID(tempint)
        If tempint > -1 Then
            tempint2 = GetRandomFromStringList(tempint, 0)
            If tempint2 > -1 Then game.Data.HistoricalUnitObj(RetNr).CommanderName &= " " & game.Data.StringListObj(tempint).Data(tempint2, 1)
        End If

        'Create cached sprites
        game.Data.HistoricalUnitObj(RetNr).LoadSprites()

        'start event if needed
        If game.Data.RuleVar(843) > 0 Then
            ' Event RuleVar(843) fires once after each successful recruitment, but not when the
            ' method exited early.
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If


    End Sub

    ''' <summary>
    ''' Only units of regnr whose PreDef is -1 are checked. DidMove is a per-unit flag, so every
    ''' redeployer subformation in a moved unit loses its AP, while one in a unit that did not move
    ''' keeps it.
    ''' </summary>
    Sub SetRedeployerEndTurn(ByVal regnr As Integer)
        Dim loopa As Integer, loopb As Integer, sfnr As Integer, up As Integer

        For loopa = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(loopa).Regime = regnr And game.Data.UnitObj(loopa).PreDef = -1 Then
                'loop All SFS
                For loopb = 0 To game.Data.UnitObj(loopa).SFCount
                    ' SFList maps the unit's slot to a global SFObj index, and that subformation's
                    ' Type indexes SFTypeObj.
                    sfnr = game.Data.UnitObj(loopa).SFList(loopb)
                    up = game.Data.SFObj(sfnr).Type
                    'redeployers of a unit that has moved lose their remaining AP
                    If game.Data.SFTypeObj(up).redeployer AndAlso
                       game.Data.UnitObj(loopa).DidMove Then
                        game.Data.SFObj(sfnr).Ap = 0
                    End If
                Next loopb
            End If
        Next loopa

    End Sub


    ''' <summary>
    ''' Adjusts regnr's entries in each hex's per-regime arrays. With resetAP the battle-stack and
    ''' penalty values are zeroed first, so the caps below act on 0 and only foreign hexes get a
    ''' nonzero penalty.
    ''' </summary>
    Sub InitialAPPenalty(ByVal regnr As Integer, ByVal resetAP As Boolean)
        '***********************************
        'Set the initial penalty for each hex
        '***********************************
        Dim x As Integer, y As Integer, HexValue As Integer
        Dim maploop As Integer, height As Integer, width As Integer

        ' MapCounter, MapWidth and MapHeight are used as inclusive upper bounds, so HexObj must be
        ' sized to include index width and height.
        For maploop = 0 To game.Data.MapCounter
            'get size
            width = game.Data.MapObj(maploop).MapWidth
            height = game.Data.MapObj(maploop).MapHeight

            For x = 0 To width
                For y = 0 To height


                    'the effect of "reset=true" is that first all values of the hex are set to empty, so there is no carry-over from the past
                    If resetAP Then game.Data.MapObj(maploop).HexObj(x, y).APPenalty(regnr) = 0
                    If resetAP Then game.Data.MapObj(maploop).HexObj(x, y).BattleStack(regnr) = 0
                    If resetAP Then game.Data.MapObj(maploop).HexObj(x, y).BattleStackAir(regnr) = 0
                    If resetAP Then game.Data.MapObj(maploop).HexObj(x, y).BattleStackArt(regnr) = 0
                    If resetAP Then game.Data.MapObj(maploop).HexObj(x, y).BattlePenalty(regnr) = 0

                    ' Foreign sea hexes fall through untouched. Only foreign land hexes and
                    ' regnr's own hexes are changed.
                    If game.Data.MapObj(maploop).HexObj(x, y).Regime <> regnr Then
                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(maploop).HexObj(x, y).LandscapeType).IsSea Then
                            'foreign land hex, but is the owner an Ally?
                            HexValue = 0
                            ' An unowned land hex (Regime -1) keeps HexValue 0 and so always gets
                            ' RuleVar(4).
                            If game.Data.MapObj(maploop).HexObj(x, y).Regime > -1 Then
                                'relation 2 (ally) with the hex owner
                                If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(maploop).HexObj(x, y).Regime) = 2 Then
                                    ' An allied hex (relation 2) keeps its existing penalty, which
                                    ' can be above RuleVar(4).
                                    HexValue = 1
                                End If
                                'hex owner is regime's direct overlord?
                                If game.Data.RegimeObj(regnr).UberRegime > -1 And game.Data.MapObj(maploop).HexObj(x, y).Regime = game.Data.RegimeObj(regnr).UberRegime Then
                                    ' The overlord cap only decides the outcome when the overlord
                                    ' is also an ally. Otherwise HexValue stays 0 and the hex is
                                    ' set to RuleVar(4) anyway.
                                    If game.Data.MapObj(maploop).HexObj(x, y).APPenalty(regnr) > game.Data.RuleVar(4) Then
                                        game.Data.MapObj(maploop).HexObj(x, y).APPenalty(regnr) = CInt(game.Data.RuleVar(4))
                                    End If
                                End If
                            End If

                            ' Example with RuleVar(4)=3: an enemy land hex at 0 or 7 becomes 3,
                            ' and an allied hex at 7 stays 7 unless that ally is the overlord, in
                            ' which case it becomes 3.
                            If HexValue = 0 Then
                                'lower to something in base rules 4
                                game.Data.MapObj(maploop).HexObj(x, y).APPenalty(regnr) = CInt(game.Data.RuleVar(4))
                            End If

                        End If

                    Else
                        ' Own hexes are only capped, never raised. With RuleVar(4)=3, a penalty of
                        ' 5 becomes 3 and 1 stays 1.
                        If game.Data.MapObj(maploop).HexObj(x, y).APPenalty(regnr) > game.Data.RuleVar(4) Then
                            'cap own hexes at the zone value
                            game.Data.MapObj(maploop).HexObj(x, y).APPenalty(regnr) = CInt(game.Data.RuleVar(4))
                        End If
                    End If

                Next y
            Next x

        Next maploop


    End Sub

End Class
