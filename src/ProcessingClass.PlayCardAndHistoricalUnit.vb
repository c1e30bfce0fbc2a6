' Plays action cards and builds new formations from historical-unit templates, all through the
' shared game.Data state. Card play charges the card's cost, runs its ExecuteEvent through
' DoCheckSpecificEvent, takes the card out of the relevant hand, and finally resets LastAP on
' every unit. The pre-event variants clear TempUnitSelectable on all units before running
' PreExecuteEvent. AddNewUnitBasedOnHistorical charges the template's PP and looks for the nearest
' higher-type HQ. It then either adds a new historical record with a generated ordinal name or
' reuses an existing one, and after that either moves an existing formation's units onto the new
' record's slots or creates one unit per filled slot. AutoConquerNeutral grows a regime by one
' ring of neutral land hexes.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass
    ''' <summary>
    ''' Plays the card in slot cardinhandnr of regime regnr's hand. The card id is read into CValue
    ''' before any removal, so the slot index still points at this card when its cost and event are
    ''' looked up.
    ''' </summary>
    Public Sub PlayCard(ByVal regnr As Integer, ByVal cardinhandnr As Integer, Optional ByVal dontDelete As Boolean = False)
        Dim CValue As Object 'Card value, from cards in hand.
        Dim StartUnit As Object
        Dim i As Integer

        'This values is used when cards have a cost that has to be paid.
        CValue = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        ' Up to Product 6 the card leaves the hand before its event runs, and dontDelete has no
        ' effect. Above Product 6 it is removed only after the event, further down.
        If game.Data.Product <= 6 Then
            game.Data.RegimeObj(regnr).RemoveActionCard(cardinhandnr)
        End If

        If game.Data.Product = 7 Then
            ' For Product 7, a card with customCostType 1 and a positive customCostQty is paid
            ' from the force pool value in a string list instead of from ResPts. That value is
            ' keyed by the id of the regime whose turn it is, not by regnr. Example: a stored "12"
            ' with qty 3 is written back as 9. Val gives 0 for text that is not numeric, so the
            ' result would then be -3.
            If game.Data.ActionCardObj(CValue).customCostType = 1 And game.Data.ActionCardObj(CValue).customCostQty > 0 Then
                Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0)) 'Force pool list
                Dim originalVal As Integer = CInt(Val(game.Data.StringListObj(stringlistId).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fp", 2)))
                originalVal = originalVal - game.Data.ActionCardObj(CValue).customCostQty
                game.Data.StringListObj(stringlistId).SetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fp", 2, originalVal, True)
            Else
                ' PPCost is subtracted with no balance check here, so ResPts can drop below zero.
                game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(CValue).PPCost
            End If
        Else
            game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(CValue).PPCost
        End If
        ' StartUnit is passed in the fifth argument slot of the event call: the currently selected
        ' unit when the card needs a unit selection, otherwise -1.
        If game.Data.ActionCardObj(CValue).UnitSelect = True Then
            StartUnit = game.EditObj.UnitSelected
        Else
            StartUnit = -1
        End If

        ' Runs the card's main event with its TempVar0 and TempVar1. The fourth argument is -1
        ' here, while PlayCardByUnit passes the playing unit in that slot.
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(CValue).ExecuteEvent, game.Data.ActionCardObj(CValue).TempVar0, game.Data.ActionCardObj(CValue).TempVar1, -1, StartUnit, 0, 0, 0, 0, False)

        If game.Data.Product > 6 Then
            If Not dontDelete Then
                game.Data.RegimeObj(regnr).RemoveActionCard(cardinhandnr)
            End If
        End If

        ' After any card play, LastAP is set to -1 on every unit from 0 to UnitCounter, so no unit
        ' keeps a LastAP value from before the event ran.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).LastAP = -1
        Next
    End Sub
    ''' <summary>
    ''' Plays a card held by a unit's historical record rather than by a regime. The order is: run
    ''' the event, remove the card from the historical hand, charge PP to the unit's regime, then
    ''' charge any historical-variable cost.
    ''' </summary>
    Public Sub PlayCardByUnit(ByVal unr As Integer, ByVal cardnr As Integer)
        Dim RL As Integer
        Dim StartUnit As Integer
        Dim i As Integer
        ' The regime and historical index are captured before the event runs, so the costs go to
        ' the owner the unit had when the card was played.
        Dim rg = game.Data.UnitObj(unr).Regime
        Dim uHis = game.Data.UnitObj(unr).Historical
        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            StartUnit = game.EditObj.UnitSelected
        Else
            StartUnit = -1
        End If
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, unr, StartUnit, 0, 0, 0, 0, False)
        ' Removes only the first occurrence of cardnr by shifting the later entries left,
        ' decrementing HandCardCounter and shrinking the array. Example: with HandCard = [4,7,9]
        ' and counter 2, playing 7 gives [4,9] with counter 1. If the card is not in the hand, the
        ' hand is unchanged but the costs below are still charged.
        For i = 0 To game.Data.HistoricalUnitObj(uHis).HandCardCounter
            If game.Data.HistoricalUnitObj(uHis).HandCard(i) = cardnr Then
                For rl = i To game.Data.HistoricalUnitObj(uHis).HandCardCounter - 1
                    game.Data.HistoricalUnitObj(uHis).HandCard(rl) = game.Data.HistoricalUnitObj(uHis).HandCard(rl + 1)
                Next rl
                game.Data.HistoricalUnitObj(uHis).HandCardCounter -= 1
                ' When the last card is removed the counter becomes -1 and the ReDim is skipped,
                ' so HandCardCounter alone marks the hand as empty.
                If game.Data.HistoricalUnitObj(uHis).HandCardCounter > -1 Then
                    ReDim Preserve game.Data.HistoricalUnitObj(uHis).HandCard(game.Data.HistoricalUnitObj(uHis).HandCardCounter)
                End If
                Exit For
            End If
        Next i

        game.Data.RegimeObj(rg).ResPts -= game.Data.ActionCardObj(cardnr).PPCost

        ' A HisVarCostType of -1 means the card has no historical-variable cost. Otherwise
        ' HisVarCostQty is subtracted from every HisVar entry of that type, not just the first
        ' one.
        If game.Data.ActionCardObj(cardnr).HisVarCostType > -1 Then
            For i = 0 To game.Data.HistoricalUnitObj(uHis).HisVarCount
                If game.Data.HistoricalUnitObj(uHis).HisVarType(i) = game.Data.ActionCardObj(cardnr).HisVarCostType Then
                    game.Data.HistoricalUnitObj(uHis).HisVarValue(i) = game.Data.HistoricalUnitObj(uHis).HisVarValue(i) - game.Data.ActionCardObj(cardnr).HisVarCostQty
                End If
            Next
        End If

        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).LastAP = -1
        Next i
    End Sub
    ''' <summary>
    ''' Plays a card that is not held in any hand. It charges no cost and removes nothing; it only
    ''' runs ExecuteEvent and resets LastAP.
    ''' </summary>
    Public Sub PlayCard(ByVal cardnr As Integer)
        'This one for cards that do not have to be played in hand.
        Dim i As Integer
        Dim StartUnit As Integer

        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            StartUnit = game.EditObj.UnitSelected
        Else
            StartUnit = -1
        End If
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, StartUnit, 0, 0, 0, 0, False)
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).LastAP = -1
        Next
    End Sub
    ''' <summary>
    ''' Runs a card's PreExecuteEvent by card id. StartUnit is the selected unit whichever way
    ''' UnitSelect is set. It is passed in the fourth argument slot, with -1 in the fifth, which is
    ''' the reverse of PlayCard.
    ''' </summary>
    Sub PlayCardPreEvent(ByVal cardnr As Integer)

        Dim i As Integer
        Dim StartUnit As Integer

        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            StartUnit = game.EditObj.UnitSelected
        Else
            StartUnit = game.EditObj.UnitSelected
        End If

        'This makes sure all units can be selected by preevent.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).TempUnitSelectable = False
        Next

        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, StartUnit, -1, 0, 0, 0, 0, False)

    End Sub
    ''' <summary>
    ''' Runs the pre-event for a card in a regime's hand, identified by slot. The card stays in the
    ''' hand and nothing is charged. Both unit arguments are passed as 0.
    ''' </summary>
    Sub PlayCardPreEvent(ByVal regnr As Integer, ByVal cardinhandnr As Integer)
        Dim cardnr As Integer
        Dim i As Integer

        'This makes sure all units can be selected by preevent.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).TempUnitSelectable = False
        Next

        cardnr = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        ' A PreExecuteEvent of -1 means the card has no pre-event, and then only the flag reset
        ' above takes effect.
        If game.Data.ActionCardObj(cardnr).PreExecuteEvent > -1 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, 0, 0, 0, 0, 0, 0, False)
        End If
    End Sub
    ''' <summary>
    ''' Builds a formation from historical template his for regime reg. With subpart -1 a new
    ''' historical record is created and all of its filled slots are handled; otherwise only slot
    ''' subpart of the existing record his is used. OverWriteUnr names an existing unit whose
    ''' formation is moved onto the new record instead of creating units. DontCreateUnits leaves the
    ''' record without units. populateUnit copies predefined content into each created unit.
    ''' </summary>
    Public Sub AddNewUnitBasedOnHistorical(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal reg As Integer,
        ByVal his As Integer, Optional ByVal subpart As Integer = -1, Optional ByVal OverWriteUnr As Integer = -1,
        Optional ByVal freePPnoUnit As Boolean = False, Optional ByVal DontCreateUnits As Boolean = False, Optional ByVal populateUnit As Boolean = False)
        Dim OldUnitCounter As Integer
        Dim RV As Integer
        Dim Name As Integer
        Dim Name2 As String
        Dim i As Integer
        Dim s2 As String
        Dim hq2 As Integer
        Dim dist As Integer
        Dim Unr As Integer
        Dim Rv2 As Integer
        Dim Rv3 As Integer
        Dim HisVarCount As Integer
        Dim hisvar As Integer
        Dim HisSubCount As Integer
        Dim HasSubParts As Boolean
        Dim NewName As Integer
        Dim NewNameSucceed As Integer
        Dim DummyLs As SimpleList
        Dim DummyLS2 As SimpleList
        Dim DummyLS3 As SimpleList
        Dim HisContainer As Integer
        Dim NewHis As Integer
        Dim SourceSubCount As Integer
        Dim SubCounter As Integer
        Dim HisDummyCounter As Integer
        Dim OverWriteHis As Integer
        Dim CreateHisVar As Boolean

        ' A whole formation costs the template's PP. The charge is skipped when reg is AI and
        ' RuleVar(914) is 1, or when freePPnoUnit is set. Note that the PP is taken from the
        ' regime whose turn it is, not from reg.
        If subpart = -1 Then
            If Not (game.Data.RegimeObj(reg).AI And game.Data.RuleVar(914) = 1) Then
                'ignore when ai
                If Not freePPnoUnit Then 'There is a rule variable that disables the PP cost of creating units. Then free also here.
                    game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.HistoricalUnitObj(his).PP
                End If
            End If
        Else
            HisContainer = his
            SourceSubCount = 0
            ' A single slot costs the ModelMaster's PP divided by the number of filled slots among
            ' the ten, rounded by CInt. Example: PP 100 with 3 filled slots costs 33. With no
            ' filled slots the division gives Infinity or NaN, and CInt then throws
            ' OverflowException.
            For i = 0 To 9
                If game.Data.HistoricalUnitObj(his).SubParts(i) > -1 Then
                    SourceSubCount += 1
                End If
            Next i
            ' In this branch the AI check uses the turn regime, not reg.
            If Not (game.Data.RegimeObj(game.Data.Turn).AI And game.Data.RuleVar(914) = 1) Then
                If freePPnoUnit Then 'There is a rule variable that disables the PP cost of creating units. Then free also here.
                Else
                    game.Data.RegimeObj(game.Data.Turn).ResPts -= CInt(game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(his).ModelMaster).PP / SourceSubCount)
                End If
            End If
        End If
        ' Looks for the HQ of the new units: the nearest non-predefined HQ unit of the template's
        ' TempRegime whose historical Type is greater than the template's. Distance is capped at
        ' 9999. The strict comparison keeps the first unit found when distances tie. NewUnitHQ
        ' stays -1 if no unit qualifies.
        Dim PRV As Integer = 9999
        Dim NewUnitHQ As Integer = -1

        HisContainer = his
        For Unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(Unr).Regime = game.Data.HistoricalUnitObj(HisContainer).TempRegime Then
                If game.Data.UnitObj(Unr).PreDef = -1 Then
                    If game.Data.UnitObj(Unr).IsHQ = True Then
                        If game.Data.UnitObj(Unr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(Unr).Historical).Type > game.Data.HistoricalUnitObj(HisContainer).Type Then
                                dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, game.Data.UnitObj(Unr).Map, x, y, map, 9999)
                                If dist < PRV Then
                                    PRV = dist
                                    NewUnitHQ = Unr
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' AddHistoricalUnit appends a record, and the code from here on relies on
        ' HistoricalUnitCounter being the index of that new record. Names are drawn from the
        ' UseModelCounter template when one is set, so related models share one numbering
        ' sequence.
        If subpart = -1 Then
            game.Data.AddHistoricalUnit()
            HisContainer = his
            If game.Data.HistoricalUnitObj(his).UseModelCounter > -1 Then
                HisContainer = game.Data.HistoricalUnitObj(his).UseModelCounter
            End If
            NewNameSucceed = 0
            ' With a chance of PercentOldName percent, and only when NameCounter is positive, the
            ' code tries to reuse a number that is no longer taken.
            If game.Data.HistoricalUnitObj(HisContainer).PercentOldName > CInt(Rnd() * 100) And game.Data.HistoricalUnitObj(HisContainer).NameCounter > 0 Then
                NewNameSucceed = 1
            End If
            If NewNameSucceed = 1 Then
                DummyLs = New SimpleList
                ' Gathers the numbers in use: for each historical record of the turn regime whose
                ' ModelMaster is the naming container, or whose ModelMaster uses it as
                ' UseModelCounter, it adds that record's NameCounter and the Val of its
                ' CounterString.
                For hisvar = 0 To game.Data.HistoricalUnitCounter
                    If game.Data.HistoricalUnitObj(hisvar).TempRegime = game.Data.Turn Then
                        If game.Data.HistoricalUnitObj(hisvar).ModelMaster > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(hisvar).ModelMaster).UseModelCounter = HisContainer Or game.Data.HistoricalUnitObj(hisvar).ModelMaster = HisContainer Then
                                DummyLs.Add(game.Data.HistoricalUnitObj(hisvar).NameCounter, 1, 0, 0, 0, 0, 0, True, False)
                                DummyLs.Add(CInt(Val(game.Data.HistoricalUnitObj(hisvar).CounterString)), 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next hisvar
                DummyLS2 = New SimpleList
                ' Collects every number from 1 to NameCounter that is not taken and picks one at
                ' random. Example: NameCounter 5 with {1,2,4,5} taken leaves {3}, so Name becomes
                ' 3. If every number is taken, the code falls through to a fresh number.
                For HisDummyCounter = 1 To game.Data.HistoricalUnitObj(HisContainer).NameCounter
                    If DummyLs.FindNr(HisDummyCounter, -1, -1, -1, -1, -1) = -1 Then
                        DummyLS2.Add(HisDummyCounter, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                Next HisDummyCounter
                If DummyLS2.Counter > -1 Then
                    Name = DummyLS2.Id(CInt(Int(Rnd() * (DummyLS2.Counter + 1))))
                    NewNameSucceed = 1
                Else
                    NewNameSucceed = 0
                End If
            End If
            ' A fresh number is NameCounter plus one, and the increment is stored on the
            ' container. A NameCounter of -1 is left alone, so Name stays -1 and the formation
            ' gets no number.
            If NewNameSucceed = 0 Then
                If game.Data.HistoricalUnitObj(HisContainer).NameCounter > -1 Then
                    game.Data.HistoricalUnitObj(HisContainer).NameCounter += 1
                End If
                Name = game.Data.HistoricalUnitObj(HisContainer).NameCounter
            End If
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Counter = Name
            NewHis = game.Data.HistoricalUnitCounter
            If Name > -1 Then
                Name2 = Trim(Str(Name))
                ' Picks the English ordinal suffix from the last digit, with 11, 12 and 13 as
                ' exceptions. For a non-negative Name, adding 10 or 100 does not change the
                ' remainder. Examples: 1st, 11th, 22nd, 113th.
                If ((Name + 10) Mod 10) = 1 And ((Name + 100) Mod 100) <> 11 Then
                    Name2 &= "st"
                ElseIf ((Name + 10) Mod 10) = 2 And ((Name + 100) Mod 100) <> 12 Then
                    Name2 &= "nd"
                ElseIf ((Name + 10) Mod 10) = 3 And ((Name + 100) Mod 100) <> 13 Then
                    Name2 &= "rd"
                Else
                    Name2 &= "th"
                End If
                ' With UseRomans, the GetRomanNumerical text replaces the ordinal, and the counter
                ' string gets a space before CounterString. Without it, the counter string is the
                ' digits followed directly by CounterString. In both cases CounterString is added
                ' only when it is non-empty and its Val is not -1.
                If game.Data.HistoricalUnitObj(his).UseRomans Then
                    s2 = game.HandyFunctionsObj.GetRomanNumerical(Name)
                    Name2 = s2
                    If Len(game.Data.HistoricalUnitObj(his).CounterString) > 0 Then
                        If Val(game.Data.HistoricalUnitObj(his).CounterString) <> -1 Then
                            s2 &= " " & game.Data.HistoricalUnitObj(his).CounterString
                        End If
                    End If
                Else
                    s2 = Trim(Str(Name))
                    If Len(game.Data.HistoricalUnitObj(his).CounterString) > 0 Then
                        If Val(game.Data.HistoricalUnitObj(his).CounterString) <> -1 Then
                            s2 &= game.Data.HistoricalUnitObj(his).CounterString
                        End If
                    End If
                End If
                ' Example: Name 3 with template name "Infantry Division" gives "3rd Infantry
                ' Division".
                Name2 &= " " & game.Data.HistoricalUnitObj(his).Name
            Else
                Name2 = game.Data.HistoricalUnitObj(his).Name
                s2 = game.Data.HistoricalUnitObj(his).CounterString
            End If
            If game.Data.Product = 6 And OverWriteUnr > -1 Then '	due to shared HQ
                OverWriteHis = game.Data.UnitObj(OverWriteUnr).Historical
                ' Here the new record takes its name, counter, colours, type and the other
                ' identity fields from the unit's current historical record, so a reorganised
                ' formation keeps its identity. ModelMaster, SmallGfx and TempRegime still come
                ' from the template and reg.
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).ModelMaster = his
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).SmallGfx = game.Data.HistoricalUnitObj(his).SmallGfx
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = reg
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = game.Data.HistoricalUnitObj(OverWriteHis).Name
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).CounterString = game.Data.HistoricalUnitObj(OverWriteHis).CounterString
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Counter = game.Data.HistoricalUnitObj(OverWriteHis).Counter
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Green = game.Data.HistoricalUnitObj(OverWriteHis).Green
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Red = game.Data.HistoricalUnitObj(OverWriteHis).Red
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Blue = game.Data.HistoricalUnitObj(OverWriteHis).Blue
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempVar1 = game.Data.HistoricalUnitObj(OverWriteHis).TempVar1
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempVar2 = game.Data.HistoricalUnitObj(OverWriteHis).TempVar2
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempVar3 = game.Data.HistoricalUnitObj(OverWriteHis).TempVar3
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).People = game.Data.HistoricalUnitObj(OverWriteHis).People
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).UsePeopleGfx = game.Data.HistoricalUnitObj(OverWriteHis).UsePeopleGfx
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Type = game.Data.HistoricalUnitObj(OverWriteHis).Type
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).NoSplit = game.Data.HistoricalUnitObj(OverWriteHis).NoSplit
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).NameCounter = game.Data.HistoricalUnitObj(OverWriteHis).NameCounter
            Else
                ' Normal path: the new record gets the generated name, and every other field is
                ' copied from the template, which becomes its ModelMaster.
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = Name2
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).CounterString = s2
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).SmallGfx = game.Data.HistoricalUnitObj(his).SmallGfx
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Counter = game.Data.HistoricalUnitObj(his).Counter
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Green = game.Data.HistoricalUnitObj(his).Green
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Red = game.Data.HistoricalUnitObj(his).Red
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Blue = game.Data.HistoricalUnitObj(his).Blue
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempVar1 = game.Data.HistoricalUnitObj(his).TempVar1
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempVar2 = game.Data.HistoricalUnitObj(his).TempVar2
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempVar3 = game.Data.HistoricalUnitObj(his).TempVar3
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).People = game.Data.HistoricalUnitObj(his).People
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).UsePeopleGfx = game.Data.HistoricalUnitObj(his).UsePeopleGfx
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Type = game.Data.HistoricalUnitObj(his).Type
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).NoSplit = game.Data.HistoricalUnitObj(his).NoSplit
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = reg
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).ModelMaster = his
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).NameCounter = game.Data.HistoricalUnitObj(his).NameCounter
            End If
        Else
            ' In single-slot mode no record is created; units are attached to the existing record
            ' his.
            NewHis = his
        End If
        ' Slot models and designations are copied from the template only when a whole formation is
        ' built. In single-slot mode the inner test blocks the copy for every slot.
        For i = 0 To 9
            If subpart = -1 Or subpart = i Then
                'SubParts of copy
                If subpart = -1 Then
                    game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).SubParts(i) = game.Data.HistoricalUnitObj(his).SubParts(i)
                    game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Designation(i) = game.Data.HistoricalUnitObj(his).Designation(i)
                    game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).DesignationSmall(i) = game.Data.HistoricalUnitObj(his).DesignationSmall(i)
                End If
            End If
        Next i
        NewNameSucceed = 0
        DummyLs = New SimpleList
        DummyLS2 = New SimpleList
        ' Gathers into DummyLs the units that will move onto the new record. A unit without a
        ' historical record is taken alone. Otherwise every non-predefined unit that shares
        ' OverWriteUnr's historical record is taken, and each one is counted in HisSubCount.
        If OverWriteUnr > -1 Then
            If game.Data.UnitObj(OverWriteUnr).Historical = -1 Then
                'Pure ad hoc. The same subparts are not added to the new historical unit.
                s2 = "Unit is currently a to be disbanded formation."
                DummyLs.Add(OverWriteUnr, 0, 0, 0, 0, 0, 0, True, False)
                HisSubCount = 1
            Else
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster = -1 Then
                    s2 = "Unit is currently an ad hoc formation."
                    s2 &= " Current unit consists of " & Str(HisSubCount) & " subunits."
                    For Unr = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(Unr).PreDef = -1 Then
                            If game.Data.UnitObj(Unr).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                                HisSubCount += 1
                                DummyLs.Add(Unr, 0, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                Else
                    s2 = "Current Model is " & game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster).Name
                    For Unr = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(Unr).PreDef = -1 Then
                            If game.Data.UnitObj(Unr).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                                HisSubCount += 1
                                DummyLs.Add(Unr, 0, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    s2 &= " Current unit consists of " & Str(HisSubCount) & " subunits."
                End If
            End If
        End If

        ' Moves each gathered unit onto one free slot of the new record, trying three rules in
        ' order: same slot model, then same designation, then the smallest power difference.
        ' DummyLS2 holds the slots already taken, so each slot gets at most one unit. A unit for
        ' which no slot is found keeps its old historical record.
        If subpart = -1 And OverWriteUnr > -1 And Not DontCreateUnits Then
            'If a subpart of the new unit has the same model, use the existing unit for this subpart.
            CreateHisVar = False
            ' The list is walked from its last entry down, so removing the current unit from
            ' DummyLs does not move the entries that are still to be visited.
            For rv = DummyLs.Counter To 0 Step -1
                Unr = DummyLs.Id(rv)
                Rv2 = game.Data.UnitObj(Unr).Historical
                Rv3 = game.Data.UnitObj(Unr).HistoricalSubPart
                NewNameSucceed = 0
                For NewName = 0 To 9
                    If DummyLS2.FindNr(NewName, -1, -1, -1, -1, -1) = -1 Then
                        'RV searching for the same Model of the sub parts.
                        If Rv2 > -1 And Rv3 > -1 Then
                            If game.Data.HistoricalUnitObj(NewHis).SubParts(NewName) > -1 Then
                                ' Example: old slots with models {A,B} and new slots {B,C,A} put
                                ' the A unit in slot 2 and the B unit in slot 0, leaving slot 1
                                ' free.
                                If game.Data.HistoricalUnitObj(Rv2).SubParts(Rv3) = game.Data.HistoricalUnitObj(NewHis).SubParts(NewName) Then
                                    game.Data.UnitObj(Unr).HistoricalSubPart = NewName
                                    DummyLS2.Add(NewName, 0, 0, 0, 0, 0, 0, True, False)
                                    game.Data.UnitObj(Unr).Historical = game.Data.HistoricalUnitCounter 'This historical unit is the new, a new unit regarldess.
                                    DummyLs.Remove(Unr)
                                    NewNameSucceed = 1
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
                'Not successful with model, try with designation.
                If NewNameSucceed = 0 Then
                    For NewName = 0 To 9
                        If DummyLS2.FindNr(NewName, -1, -1, -1, -1, -1) = -1 Then
                            If Rv2 > -1 And Rv3 > -1 Then
                                If game.Data.HistoricalUnitObj(NewHis).Designation(NewName) > -1 Then
                                    If game.Data.HistoricalUnitObj(Rv2).Designation(Rv3) = game.Data.HistoricalUnitObj(NewHis).Designation(NewName) Then
                                        game.Data.UnitObj(Unr).HistoricalSubPart = NewName
                                        DummyLS2.Add(NewName, 0, 0, 0, 0, 0, 0, True, False) 'Add to new historical unit.
                                        game.Data.UnitObj(Unr).Historical = game.Data.HistoricalUnitCounter 'This historical unit is the new, a new unit regarldess.
                                        DummyLs.Remove(Unr)
                                        NewNameSucceed = 1
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                If NewNameSucceed = 0 Then
                    DummyLS3 = New SimpleList
                    For i = 0 To 9
                        If DummyLS2.FindNr(i, -1, -1, -1, -1, -1) = -1 Then
                            If game.Data.HistoricalUnitObj(NewHis).SubParts(i) > -1 Then
                                ' Every free filled slot is weighted by PowerPointsDifferent
                                ' between the unit and that slot's predefined unit. After
                                ' DummyLS3.Sort(), the code takes entry 0 as the chosen slot.
                                DummyLS3.Add(i, game.HandyFunctionsObj.PowerPointsDifferent(Unr, game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(NewHis).SubParts(i))), 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next i
                    DummyLS3.Sort()
                    If DummyLS3.Counter > -1 Then
                        NewName = DummyLS3.Id(0)
                        game.Data.UnitObj(Unr).HistoricalSubPart = NewName
                        DummyLS2.Add(NewName, 0, 0, 0, 0, 0, 0, True, False) 'Add to new historical unit.
                        game.Data.UnitObj(Unr).Historical = game.Data.HistoricalUnitCounter 'This historical unit is the new, a new unit regarldess.
                        DummyLs.Remove(Unr)
                        NewNameSucceed = 1
                    End If
                End If
                ' A moved unit takes the record's name, the HQ flag and start power of its slot's
                ' predefined unit, and the record's regime. StartSize is recounted after each
                ' move, so it ends equal to the number of units attached.
                If NewNameSucceed = 1 Then
                    game.Data.UnitObj(Unr).Name = game.Data.HistoricalUnitObj(NewHis).Name
                    game.Data.UnitObj(Unr).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(NewHis).SubParts(game.Data.UnitObj(Unr).HistoricalSubPart))).IsHQ
                    game.Data.UnitObj(Unr).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(NewHis).SubParts(game.Data.UnitObj(Unr).HistoricalSubPart)), True, True)
                    game.Data.UnitObj(Unr).Regime = game.Data.HistoricalUnitObj(NewHis).TempRegime
                    HisSubCount = 0
                    For OldUnitCounter = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(OldUnitCounter).Historical = game.Data.UnitObj(Unr).Historical Then
                            HisSubCount += 1
                        End If
                    Next
                    game.Data.HistoricalUnitObj(game.Data.UnitObj(Unr).Historical).StartSize = HisSubCount
                    ' Only the first moved unit that had an old record copies that record's
                    ' historical variables (type, value and Nato) onto the new record.
                    ' CreateHisVar stops later units from applying the copy again.
                    If CreateHisVar = False And Rv2 > -1 Then
                        CreateHisVar = True
                        OverWriteHis = game.Data.UnitObj(Unr).Historical
                        For HisVarCount = 0 To game.Data.HistoricalUnitObj(Rv2).HisVarCount
                            game.Data.HistoricalUnitObj(OverWriteHis).SetHisVarValue(game.Data.HistoricalUnitObj(Rv2).HisVarType(HisVarCount), game.Data.HistoricalUnitObj(Rv2).HisVarValue(HisVarCount), game.Data.HistoricalUnitObj(Rv2).HisVarNato(HisVarCount))
                        Next
                    End If
                End If
            Next
        Else
            If Not DontCreateUnits Then
                ' A template with no filled slot still gets a single plain unit in slot 0. Below
                ' Product 6 the template is always treated as having slots.
                HasSubParts = False
                For i = 0 To 9
                    If game.Data.HistoricalUnitObj(NewHis).SubParts(i) > -1 Then
                        HasSubParts = True
                    End If
                Next
                If game.Data.Product < 6 Then
                    HasSubParts = True
                End If
                For i = 0 To 9
                    'Main part
                    If subpart = -1 Or subpart = i Then
                        ' And binds tighter than Or, so a filled slot always qualifies, while the
                        ' empty slot 0 of a slotless template qualifies only from Product 6 on.
                        If (game.Data.HistoricalUnitObj(NewHis).SubParts(i) > -1) Or ((i = 0) And Not HasSubParts) And game.Data.Product >= 6 Then
                            If OverWriteUnr = -1 Then
                                ' A new unit is appended at x, y, map and is found at index
                                ' UnitCounter. With OverWriteUnr set, the existing unit is reused
                                ' instead.
                                game.Data.AddUnit(x, y, map)
                                Unr = game.Data.UnitCounter
                            Else
                                Unr = OverWriteUnr
                            End If
                            If (populateUnit) Then
                                game.HandyFunctionsObj.CopyUnit(Unr, game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(NewHis).SubParts(i)), True)
                            End If
                            game.Data.UnitObj(Unr).Name = game.Data.HistoricalUnitObj(NewHis).Name
                            game.Data.UnitObj(Unr).Historical = NewHis
                            If HasSubParts Then
                                game.Data.UnitObj(Unr).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(NewHis).SubParts(i))).IsHQ
                                game.Data.UnitObj(Unr).HistoricalSubPart = i
                            Else
                                game.Data.UnitObj(Unr).IsHQ = False
                                game.Data.UnitObj(Unr).HistoricalSubPart = 0
                            End If
                            game.Data.UnitObj(Unr).Regime = game.Data.HistoricalUnitObj(NewHis).TempRegime
                            game.Data.UnitObj(Unr).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(NewHis).SubParts(i)), True, True)
                            ' From round 1 on in Product 6, every subformation of the unit starts
                            ' with 0 AP, so the new unit cannot move in the turn it is created.
                            If game.Data.Product = 6 And game.Data.Round >= 1 Then
                                'No movement at creation.
                                For SubCounter = 0 To game.Data.UnitObj(Unr).SFCount
                                    game.Data.SFObj(game.Data.UnitObj(Unr).SFList(SubCounter)).Ap = 0
                                Next
                            End If
                            If OverWriteUnr = -1 Then
                                ' Only newly added units are put under the HQ found earlier; a
                                ' reused unit keeps its HQ.
                                game.Data.UnitObj(Unr).HQ = NewUnitHQ
                            End If
                            If subpart > -1 Then
                                ' In single-slot mode the unit copies HQ and standing orders from
                                ' the first other unit of the same record that has an HQ. The loop
                                ' stops before UnitCounter, so a unit that was just added does not
                                ' copy from itself. A new unit is still pointed at the HQ found
                                ' earlier.
                                For hq2 = 0 To game.Data.UnitCounter - 1
                                    If game.Data.UnitObj(hq2).Historical = his And game.Data.UnitObj(hq2).HQ > -1 Then
                                        game.Data.UnitObj(Unr).HQ = game.Data.UnitObj(hq2).HQ
                                        game.Data.UnitObj(Unr).SODefendPercent = game.Data.UnitObj(hq2).SODefendPercent
                                        If OverWriteUnr = -1 Then
                                            game.Data.UnitObj(Unr).HQ = NewUnitHQ
                                        End If
                                        game.Data.UnitObj(Unr).SOSupReqPercent = game.Data.UnitObj(hq2).SOSupReqPercent
                                        game.Data.UnitObj(Unr).SOReplacementPercent = game.Data.UnitObj(hq2).SOReplacementPercent
                                        game.Data.UnitObj(Unr).SOInterceptRdnStop = game.Data.UnitObj(hq2).SOInterceptRdnStop
                                        Exit For
                                    End If
                                Next hq2
                            End If
                        End If
                    End If
                Next i
                ' StartSize is set to the number of units that now refer to the record.
                HisSubCount = 0
                For OldUnitCounter = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(OldUnitCounter).Historical = NewHis Then
                        HisSubCount += 1
                    End If
                Next
                game.Data.HistoricalUnitObj(NewHis).StartSize = HisSubCount
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gives regime regnr every neutral land hex that touches one of its hexes on the same map,
    ''' growing it by one ring per call.
    ''' </summary>
    Public Sub AutoConquerNeutral(regnr As Integer)
        Dim LegalHex(game.Data.MapCounter) As MapMatrix2
        Dim i2 As Integer
        Dim i As Integer
        Dim X As Integer
        Dim y As Integer
        Dim temp As Integer
        Dim teort As Coordinate
        For i2 = 0 To game.Data.MapCounter
            LegalHex(i2) = New MapMatrix2(game.Data.MapObj(i2).MapWidth, game.Data.MapObj(i2).MapHeight)
        Next

        ' StepNr is advanced and HisDefBattleReport is cleared before any hex changes owner.
        game.Data.StepNr += 1
        game.EditObj.HisDefBattleReport = Nothing
        ' The first pass only marks hexes in LegalHex. Because owners are written in a separate
        ' second pass, a hex taken in this call cannot make its own neighbours eligible during the
        ' same call.
        For i = 0 To game.Data.MapCounter
            For X = 0 To game.Data.MapObj(i).MapWidth
                For y = 0 To game.Data.MapObj(i).MapHeight
                    If game.Data.MapObj(i).HexObj(X, y).Regime = regnr Then
                        For temp = 1 To 6
                            teort = game.HandyFunctionsObj.HexNeighbourSameMap(X, y, i, temp)
                            If teort.onmap = True Then
                                If game.Data.MapObj(i).HexObj(teort.x, teort.y).Regime = -1 Then
                                    ' Only hexes with no owner (-1) whose landscape is not sea are
                                    ' marked. A hex next to several owned hexes is marked once.
                                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(i).HexObj(teort.x, teort.y).LandscapeType).IsSea Then
                                        LegalHex(i).Value(teort.x, teort.y) = 1
                                    End If
                                End If
                            End If
                        Next temp
                    End If
                Next y
            Next X
        Next i

        For i = 0 To game.Data.MapCounter
            For X = 0 To game.Data.MapObj(i).MapWidth
                For y = 0 To game.Data.MapObj(i).MapHeight
                    If LegalHex(i).Value(X, y) = 1 Then

                        ' Each taken hex is logged through HistoryAddHex right after its owner is
                        ' set.
                        game.Data.MapObj(i).HexObj(X, y).Regime = regnr
                        game.HandyFunctionsObj.HistoryAddHex(X, y, i, regnr, -1, -1, -1, Nothing, -1, "", -1, -1, False, "", "", -1)

                    End If
                Next y
            Next X
        Next i
    End Sub
End Class
