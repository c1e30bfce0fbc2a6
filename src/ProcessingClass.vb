' Manages two kinds of game-state change: auto-move orders that walk units toward a stored target
' hex, and special-forces type models, each made by appending a cloned SFType and adjusting it.
' AutoMoveChange writes or clears each unit's autoMoveX/Y target and then calls AutoMoveExecute.
' AutoMoveExecute uses the shared pathfinding matrices in game.EditObj as scratch space and puts
' back the Clone results it took at its start before returning. The three model builders follow
' the same order: AddSFType, clone into the new last slot, optionally clone and link an item type,
' fire events, set names and ids, load sprites, then (for player-made models) deduct the cost from
' the current regime. AttachUnit and DetachUnit keep a transport's list and the passenger's
' attachedTo field in step.
Option Strict Off
Option Explicit On
Imports ICSharpCode.SharpZipLib.Core
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class ProcessingClass
    ''' <summary>
    ''' Every method reaches units, types, regimes and map through this; it is set once by the
    ''' constructor.
    ''' </summary>
    Dim game As GameClass
    Dim cacheLIShistory(1, 1, 1) As Integer
    Dim cacheLISpoints(1, 1, 1) As Integer
    Dim cacheLIStotalHistory(1, 1, 1) As Integer
    Dim cacheLISorganic(1, 1, 1) As Integer
    Dim cacheLISorganicPercentage(1, 1, 1) As Integer
    Dim cacheLISpull(1, 1, 1) As Integer
    Dim tempLISwithoutLogExt(1, 1, 1) As Integer
    Public plogcounter As Integer
    Public plog(0) As String
    Public SEuseMidcore As Boolean = False
    Public cacheMidHex(1, 1, 6) As SimpleList
    Public cacheMidSet As Boolean = False
    Public cacheMidSourceCounter As Integer
    Public cacheMidSourceId(1) As Long
    Public cacheMidSourceHex(1) As SimpleList
    Public cacheMidLogInt(1, 1) As Integer
    Public cacheMidLogLong(1, 1) As Integer
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        plogcounter = -1
    End Sub
    ''' <summary>
    ''' Returns a report string for the player. With setAutoMove True it stores (targetX, targetY)
    ''' on the unit, and on its HQ group when subordinates is True, then runs AutoMoveExecute at
    ''' once. With False it clears the targets.
    ''' </summary>
    Function AutoMoveChange(ByVal unr As Integer, ByVal setAutoMove As Boolean, ByVal subordinates As Boolean, ByVal targetX As Integer, ByVal targetY As Integer) As String
        Dim b As String
        Dim changeCounter As Integer
        changeCounter = 0

        ' An HQ unit counts as its own group head. Any other unit uses its HQ field, so
        ' subordinates are all units sharing that HQ, including the HQ itself only when unr is
        ' that HQ.
        Dim hqUnr As Integer
        hqUnr = -1
        If unr > -1 Then
            If game.Data.UnitObj(unr).IsHQ = True Then
                hqUnr = unr
            Else
                hqUnr = game.Data.UnitObj(unr).HQ
            End If
        End If

        For unr2 As Integer = 0 To game.Data.UnitCounter
            ' Or and And are not short-circuiting in VB, so every part is evaluated for every
            ' unit; unit unr always matches whatever its HQ.
            If unr2 = unr Or (hqUnr > -1 And game.Data.UnitObj(unr2).HQ = hqUnr And subordinates = True) Then
                ' Only placed units (X > -1) that are not predefined (PreDef = -1) are changed.
                If game.Data.UnitObj(unr2).PreDef = -1 And game.Data.UnitObj(unr2).X > -1 Then
                    If setAutoMove = True Then 'Set AutoMoveToX and Y

                        ' A unit already on the target hex gets its target cleared and is not
                        ' counted, so it never starts a pointless auto-move.
                        If game.Data.UnitObj(unr2).X <> targetX Or game.Data.UnitObj(unr2).Y <> targetY Then
                            game.Data.UnitObj(unr2).autoMoveX = targetX
                            game.Data.UnitObj(unr2).autoMoveY = targetY
                            changeCounter = changeCounter + 1
                        Else
                            game.Data.UnitObj(unr2).autoMoveX = -1
                            game.Data.UnitObj(unr2).autoMoveY = -1
                        End If
                    Else
                        ' Clearing counts every matched unit, even one that had no target set.
                        game.Data.UnitObj(unr2).autoMoveX = -1
                        game.Data.UnitObj(unr2).autoMoveY = -1
                        changeCounter = changeCounter + 1
                    End If
                End If
            End If
        Next unr2
        ' changeCounter includes the named unit, so the text reports changeCounter - 1 others. For
        ' example, 4 changes reads "and 3 other subordinate unit(s)".
        b = "We changed auto-move setting of " & game.Data.UnitObj(unr).Name
        If changeCounter > 1 Then
            b = b & " and " & (changeCounter - 1).ToString & " other subordinate unit(s)." & vbCrLf
        ElseIf changeCounter = 0 Then
            b = b & ". No units where affected."
        Else
            b = b & "." & vbCrLf
        End If

        ' Clearing needs no path work, so AutoMoveExecute runs only when targets were set.
        If setAutoMove = True Then b = b & AutoMoveExecute(unr, subordinates, False)

        AutoMoveChange = b
    End Function
    ''' <summary>
    ''' Moves each qualifying unit one leg toward its autoMoveX/Y target and returns a line of text
    ''' per outcome. With unr = -1 it handles every unit of the regime whose turn it is. Otherwise
    ''' it handles unr and, with alsoSubordinates, its HQ group. A target is cleared on arrival
    ''' within distance 2, on an off-map target, or when no path exists. It is kept when only AP is
    ''' short.
    ''' </summary>
    Function AutoMoveExecute(ByVal unr As Integer, ByVal alsoSubordinates As Boolean, Optional ByVal calledFromStartTurn As Boolean = False) As String
        Dim i3, i, j3, j, x, y As Integer
        Dim tempValue As MapMatrix2
        Dim hex As Coordinate
        Dim tempCameFrom As MapMatrix2Coordinate
        Dim tempValueSpecial As MapMatrix2
        Dim tempValueSpecial2 As MapMatrix2
        Dim tempValue2 As MapMatrix2
        Dim tempAttack As MapMatrix2Plus6
        Dim tempString As String
        tempString = ""
        Dim walkSteps As Integer
        Dim point As SimpleList
        Dim destination As SimpleList
        Dim hqUnr As Integer
        Dim destx As Integer
        Dim desty As Integer
        Dim startx As Integer
        Dim starty As Integer
        Dim longRangeMatrix As AIMatrix
        Dim questRes2 As Boolean
        Dim pathLength As Integer
        Dim midX As Integer
        Dim midY As Integer
        Dim unitLowestAp As Integer
        Dim targetTemp As Boolean
        Dim ResultOfCommand As OrderResult

        ' Each scratch matrix is allocated the first time it is found empty, so the Clone calls
        ' below have something to copy.
        If IsNothing(game.EditObj.TempValue(0)) = True Then
            game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        End If
        If IsNothing(game.EditObj.TempValueSpecial(0)) = True Then
            game.HandyFunctionsObj.RedimTempValueSpecial(0)
        End If
        If IsNothing(game.EditObj.TempValueSpecial2(0)) = True Then
            game.HandyFunctionsObj.RedimTempValueSpecial2(0)
        End If
        If IsNothing(game.EditObj.TempValue2(0)) = True Then
            game.HandyFunctionsObj.RedimTempValue2(9999)
        End If
        If IsNothing(game.EditObj.TempCameFrom(0)) = True Then
            game.HandyFunctionsObj.RedimTempCameFrom(Nothing)
        End If
        If IsNothing(game.EditObj.TempAttack(0)) = True Then
            game.HandyFunctionsObj.RedimTempAttack(True, Nothing)
        End If

        ' MakeMovePrediction below overwrites TempValue(0) and TempCameFrom(0). These Clone
        ' results are written back at the end, so callers find the matrices as they were before
        ' this call.
        tempValue = game.EditObj.TempValue(0).Clone
        tempCameFrom = game.EditObj.TempCameFrom(0).Clone
        tempValueSpecial = game.EditObj.TempValueSpecial(0).Clone
        tempValueSpecial2 = game.EditObj.TempValueSpecial2(0).Clone
        tempValue2 = game.EditObj.TempValue2(0).Clone
        tempAttack = game.EditObj.TempAttack(0).Clone

        point = New SimpleList()
        destination = New SimpleList()
        hqUnr = -1
        If unr > -1 Then
            If game.Data.UnitObj(unr).IsHQ = True Then
                hqUnr = unr
            Else
                hqUnr = game.Data.UnitObj(unr).HQ
            End If
        End If

        For j3 = 0 To game.Data.UnitCounter
            ' Unlike AutoMoveChange, only units owned by the regime whose turn it is (Regime =
            ' Turn) are moved.
            If unr = -1 Or j3 = unr Or (hqUnr > -1 And game.Data.UnitObj(j3).HQ = hqUnr And alsoSubordinates = True) Then
                If game.Data.UnitObj(j3).PreDef = -1 And game.Data.UnitObj(j3).X > -1 And game.Data.UnitObj(j3).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(j3).autoMoveX > -1 Then
                        ' A unit without a historical entry is skipped entirely and keeps its
                        ' target, because it cannot be found again by historical ID below.
                        If game.Data.UnitObj(j3).Historical > -1 Then
                            ' MapWidth and MapHeight are used as the highest valid index, matching
                            ' the 0 To MapWidth scans below, so only values above them are
                            ' rejected.
                            If game.Data.UnitObj(j3).autoMoveX > game.Data.MapObj(0).MapWidth Or game.Data.UnitObj(j3).autoMoveY > game.Data.MapObj(0).MapHeight Then
                                tempString = tempString & game.Data.UnitObj(j3).Name & " auto-move cancelled because impossible destination." & vbCrLf
                                game.Data.UnitObj(j3).autoMoveX = -1
                                game.Data.UnitObj(j3).autoMoveY = -1
                            Else
                                ' Units are stored by historical ID (Id) and sub-part (Data1),
                                ' with the target in Data2/Data3, and resolved to a unit index
                                ' again in the loop below.
                                point.Add(game.Data.HistoricalUnitObj(game.Data.UnitObj(j3).Historical).ID, 1, game.Data.UnitObj(j3).HistoricalSubPart, game.Data.UnitObj(j3).autoMoveX, game.Data.UnitObj(j3).autoMoveY, 0, 0, False, False)
                                ' Each target hex is keyed as x*1000+y. For example, hex (12,34)
                                ' gives 12034, and Data1/Data2 carry x and y for the loop below.
                                destination.AddWeight(game.Data.UnitObj(j3).autoMoveX * 1000 + game.Data.UnitObj(j3).autoMoveY, 1, game.Data.UnitObj(j3).autoMoveX, game.Data.UnitObj(j3).autoMoveY, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If

                End If
            End If
        Next j3

        ' One long-range matrix is built per destination entry. Then every stored unit whose own
        ' target equals that destination is processed against it.
        For j = 0 To destination.Counter
            destx = destination.Data1(j)
            desty = destination.Data2(j)
            ' Non-zero values in this matrix are compared below as a distance-like score, where
            ' smaller means closer to (destx, desty).
            longRangeMatrix = game.HandyFunctionsObj.AutoMoveLongRangeMatrix(destx, desty, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
            For i = 0 To point.Counter
                ' A lookup that yields -1 skips the entry.
                i3 = game.HandyFunctionsObj.GetHistoricalUnitByID(point.Id(i))
                unr = game.HandyFunctionsObj.GetUnitByHistorical(i3, point.Data1(i))
                If unr > -1 Then
                    ' Attached units are carried by their transport and are not moved here.
                    If game.Data.UnitObj(unr).attachedTo = -1 Then
                        startx = game.Data.UnitObj(unr).autoMoveX
                        starty = game.Data.UnitObj(unr).autoMoveY
                        ' startx/starty hold the unit's target, not its position. A unit already
                        ' on its target is not moved or reported, and its target is not cleared.
                        If startx = destx And starty = desty Then
                            'the destination fits the destination
                            If startx <> game.Data.UnitObj(unr).X Or starty <> game.Data.UnitObj(unr).Y Then
                                'not yet at the destination
                                game.HandyFunctionsObj.MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, False, False, False, False, Math.Max(100 - game.HandyFunctionsObj.GetLowestAp(unr, False), 0), False, True, False, False, False, False, False, -1, False, False, Nothing)
                                ' The prediction fills TempValue(0) with the AP cost to reach each
                                ' hex and TempCameFrom(0) with the previous hex on that path. The
                                ' AP argument is 100 minus the unit's lowest AP, floored at 0; for
                                ' example, a lowest AP of 30 gives 70.
                                pathLength = 99999
                                midX = -1
                                questRes2 = False
                                unitLowestAp = game.HandyFunctionsObj.GetLowestAp(unr, False)
                                ' Picks the hex with the smallest positive long-range score that
                                ' the unit can reach this turn and that holds fewer than 15 units.
                                ' Ties keep the first found, scanning by column x, then row y.
                                For x = 0 To game.Data.MapObj(0).MapWidth
                                    For y = 0 To game.Data.MapObj(0).MapHeight
                                        If longRangeMatrix.Value(x, y) > 0 Then
                                            If longRangeMatrix.Value(x, y) < pathLength Then
                                                ' A closer hex that costs more AP than the unit has
                                                ' sets questRes2. That means a path exists but must
                                                ' wait for more AP.
                                                If game.EditObj.TempValue(0).Value(x, y) <= unitLowestAp Then
                                                    If game.Data.MapObj(0).HexObj(x, y).UnitCounter < 15 Then
                                                        pathLength = longRangeMatrix.Value(x, y)
                                                        midX = x
                                                        midY = y
                                                    End If
                                                Else
                                                    questRes2 = True
                                                End If
                                            End If
                                        End If
                                    Next y
                                Next x

                                If midX > -1 Then
                                    ' The chosen hex must have a finite cost below 9999 and a
                                    ' recorded predecessor in TempCameFrom.
                                    If midX > -1 And game.EditObj.TempValue(0).Value(midX, midY) < 9999 And game.EditObj.TempCameFrom(0).Value(midX, midY).onmap = True Then
                                        hex.x = midX
                                        hex.y = midY
                                        hex.onmap = True
                                        targetTemp = False
                                        walkSteps = 0
                                        ' Walks back along TempCameFrom until it reaches a hex the
                                        ' unit can afford. The 9999-step cap stops the loop if the
                                        ' chain never ends.
                                        Do While hex.onmap = True
                                            walkSteps = walkSteps + 1
                                            If unitLowestAp >= game.EditObj.TempValue(0).Value(hex.x, hex.y) Then
                                                hex.onmap = False
                                                targetTemp = True
                                            Else
                                                hex = game.EditObj.TempCameFrom(0).Value(hex.x, hex.y)
                                            End If

                                            If walkSteps > 9999 Then Exit Do
                                        Loop

                                        If targetTemp = True Then
                                            ' If the walk ends on the unit's own hex, no move
                                            ' order is given.
                                            If hex.x <> game.Data.UnitObj(unr).X Or hex.y <> game.Data.UnitObj(unr).Y Then
                                                'Move
                                                ResultOfCommand = ExecuteMovement(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, hex.x, hex.y, 0, True, calledFromStartTurn)
                                                ' An intercept is checked first. Otherwise a
                                                ' BattleUnit above -1 is reported as an ambush, and
                                                ' the unit's position after the move is whatever
                                                ' ExecuteMovement left.
                                                If ResultOfCommand.BattleIntercept = True Then
                                                    tempString = tempString & "Tried moving " & game.Data.UnitObj(unr).Name & " to " & hex.x.ToString & "," & hex.y.ToString & " but suffered intercept fire on " & ResultOfCommand.BattleX.ToString & "," & ResultOfCommand.BattleY.ToString & "." & vbCrLf
                                                ElseIf ResultOfCommand.BattleUnit > -1 Then
                                                    tempString = tempString & "Tried moving " & game.Data.UnitObj(unr).Name & " to " & hex.x.ToString & "," & hex.y.ToString & " but ran into an ambush on " & ResultOfCommand.BattleX.ToString & "," & ResultOfCommand.BattleY.ToString & "." & vbCrLf
                                                Else
                                                    tempString = tempString & "Moved " & game.Data.UnitObj(unr).Name & " to " & hex.x.ToString & "," & hex.y.ToString & "." & vbCrLf
                                                End If

                                            End If
                                        End If
                                        ' Distance is measured from the unit's position after any
                                        ' move to its target. Within 2, the target is cleared even
                                        ' if the unit stopped short.
                                        If game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, startx, starty, 0, 2) <= 2 Then
                                            'arrived at destination or close to destination
                                            tempString = tempString & game.Data.UnitObj(unr).Name & " arrived at (or close to) destination." & vbCrLf
                                            game.Data.UnitObj(unr).autoMoveX = -1
                                            game.Data.UnitObj(unr).autoMoveY = -1
                                        End If
                                    End If
                                ElseIf questRes2 = False Then
                                    'no path available to target
                                    If game.Data.UnitObj(unr).attachedTo = -1 Then
                                        ' midX is -1 and no closer hex failed on AP, so no hex was
                                        ' both closer to the target and reachable at all.
                                        tempString = tempString & game.Data.UnitObj(unr).Name & " did not see a movement path to " & startx.ToString & "," & starty.ToString & " and dropped out of auto-move." & vbCrLf
                                        game.Data.UnitObj(unr).autoMoveX = -1
                                        game.Data.UnitObj(unr).autoMoveY = -1
                                    End If
                                Else
                                    'there was an AP issue, we should try next turn again
                                    tempString = tempString & game.Data.UnitObj(unr).Name & " did not have the AP to advance at this moment." & vbCrLf
                                End If
                            End If
                        End If
                    End If
                End If
            Next i

        Next j

        ' Puts back the scratch matrices captured at the start, undoing what MakeMovePrediction
        ' wrote into them.
        game.EditObj.TempValue(0) = tempValue
        game.EditObj.TempCameFrom(0) = tempCameFrom
        game.EditObj.TempValueSpecial(0) = tempValueSpecial
        game.EditObj.TempValueSpecial2(0) = tempValueSpecial2
        game.EditObj.TempValue2(0) = tempValue2
        game.EditObj.TempAttack(0) = tempAttack

        Return tempString
    End Function
    ''' <summary>
    ''' Creates a brand-new model of base type sftypenr for the regime whose turn it is. It draws a
    ''' fresh name, clones the type, runs the new-model and research events, and charges
    ''' TempNewCost. It exits with no change if the name list is missing or yields -1.
    ''' </summary>
    Sub MakeNewSFTypeModel(ByVal sftypenr As Integer)
        Dim i, s As Integer
        Dim ModelString As String

        Dim smallListNr As Integer = game.Data.SFTypeObj(sftypenr).ModelNameList
        ' ModelNameList holds a string-list ID, which is converted here to a list index; -1 means
        ' no such list.
        smallListNr = game.HandyFunctionsObj.GetStringListByID(smallListNr)

        If smallListNr = -1 Then Exit Sub
        Dim foundNew As Integer = 0
        Dim random As Integer
        Dim counter As Integer = 0
        Dim nameUsedBy As Integer
        ' Draws random names until one is not any existing type's ModelName, for at most 999
        ' draws. If every draw collides, the loop ends and the last drawn name is used anyway.
        Do While foundNew = 0 And counter < 999
            random = GetRandomFromStringList(smallListNr, 0)
            If random = -1 Then Exit Sub
            counter = counter + 1
            ModelString = game.Data.StringListObj(smallListNr).Data(random, 1)
            nameUsedBy = -1
            For i = 0 To game.Data.SFTypeCounter
                If game.Data.SFTypeObj(i).ModelName = ModelString Then
                    nameUsedBy = i
                    Exit For
                End If
            Next i
            If nameUsedBy = -1 Then
                foundNew = 1
            End If
        Loop
        'making the new model
        game.Data.AddSFType(False)

        ' AddSFType makes room at SFTypeCounter, and the base type's clone then replaces that
        ' slot. All later steps address the new model through SFTypeCounter.
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        Dim itemtypenr As Integer = -1
        ' The cloned ModelItemType still points at the base type's item type. A copy is made for
        ' this regime and cross-linked both ways through IsSFType and ModelItemType.
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then 'we need to add a new itemtype
            s = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType

            game.Data.AddItemType()

            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(s).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn 'max tech level is that of the current regime
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter 'indicate it is an sftype
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            itemtypenr = game.Data.ItemTypeCounter

        End If

        Dim target As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        target = game.Data.SFTypeCounter
        temp2 = game.Data.SFTypeObj(sftypenr).TempNewLevels
        temp3 = 1 'new model
        ' The event receives the new model index, the base type's TempNewLevels and the flag 1.
        ' target, temp2 and temp3 are reset to 0 afterwards before the research events use them.
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, 0, 0, 0, 0, target, temp2, temp3, itemtypenr, False)
        target = game.Data.SFTypeCounter
        temp2 = 0
        temp3 = 0

        ' Applies the improvement event of each research field the regime owns that this model has
        ' not yet received. ModelLastState is then set to 1 so a later improvement does not apply
        ' it twice.
        For s = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(s) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(s) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(s) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(s), 0, 0, 0, 0, target, temp2, temp3, itemtypenr, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(s) = 1
                End If
            End If
        Next s

        ' Names are set after all events, so any name an event sets is replaced here.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = ModelString
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = ModelString
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelBaseModel = sftypenr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel = game.Data.SFTypeObj(sftypenr).TempNewLevels
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        ' Each new model gets the next ModelID. Improvements copy this ID, which is how
        ' MakeSFTypeModelImprovement groups versions.
        game.Data.SFModelIDCounter += 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFModelIDCounter


        'check on new Itemtype
        If itemtypenr > -1 Then
            game.Data.ItemTypeObj(itemtypenr).Name = ModelString
        End If

        ' Sprites are loaded last, after events and naming have changed the clone.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        ' A ModelCostType of -1 charges research points. Any other value charges that regime slot
        ' instead.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.SFTypeObj(sftypenr).TempNewCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) - game.Data.SFTypeObj(sftypenr).TempNewCost
        End If
    End Sub
    ''' <summary>
    ''' Links a unit into a transport. The passenger takes over the transport's moveMode and its
    ''' free-combat hex is reset to -1.
    ''' </summary>
    Public Sub AttachUnit(ByVal attachUnr As Integer, ByVal transportUnr As Integer)

        game.Data.UnitObj(transportUnr).AddTransport(attachUnr)
        game.Data.UnitObj(attachUnr).moveMode = game.Data.UnitObj(transportUnr).moveMode
        game.Data.UnitObj(attachUnr).attachedTo = transportUnr

        ' FreeCombatX/Y are cleared on attach only; DetachUnit leaves them as they are.
        game.Data.UnitObj(attachUnr).FreeCombatX = -1
        game.Data.UnitObj(attachUnr).FreeCombatY = -1

    End Sub
    ''' <summary>
    ''' Reverses AttachUnit's list entry and attachedTo link. The passenger's moveMode is left
    ''' unchanged.
    ''' </summary>
    Public Sub DetachUnit(ByVal detachUnr As Integer, ByVal transportUnr As Integer)
        game.Data.UnitObj(transportUnr).RemoveTransport(detachUnr)
        game.Data.UnitObj(detachUnr).attachedTo = -1

    End Sub
    ''' <summary>
    ''' Gives every regime its own model of each type flagged ModelInitialForAll, then marks the
    ''' source type with ModelRegime -2.
    ''' </summary>
    Sub MakeInitialModels()
        Dim i, r As Integer
        ' VB evaluates the For end value once, so types appended by MakeInitialSFTypeModel during
        ' this loop are not visited again.
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).ModelInitialForAll = True Then
                For r = 0 To game.Data.RegimeCounter
                    MakeInitialSFTypeModel(i, r)
                Next r
                game.Data.SFTypeObj(i).ModelRegime = -2
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Builds one regime's starting model from sftypenr. It uses regnr instead of the current turn
    ''' for item ownership and research, and costs nothing. Afterwards it re-points that regime's
    ''' existing special forces from the base type to the new model.
    ''' </summary>
    Sub MakeInitialSFTypeModel(ByVal sftypenr As Integer, ByVal regnr As Integer)
        'making the new model
        game.Data.AddSFType(False)
        ' Same append-then-clone step as in MakeNewSFTypeModel. The new model is always the last
        ' slot, SFTypeCounter.
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        Dim itemtypenr As Integer = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then 'we need to add a new itemtype
            Dim temp As Integer = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType

            game.Data.AddItemType()

            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(temp).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = regnr 'max tech level is that of the current regime
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter 'indicate it is an sftype
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            itemtypenr = game.Data.ItemTypeCounter

        End If
        Dim int5 As Integer
        Dim int6 As Integer
        Dim newModelNr As Integer

        ' The initial event is optional; -1 means none. The new model index and two zeroed
        ' integers are passed to it.
        If game.Data.SFTypeObj(sftypenr).ModelInitialEvent > -1 Then
            newModelNr = game.Data.SFTypeCounter
            int5 = 0
            int6 = 0
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelInitialEvent, 0, 0, 0, 0, newModelNr, int5, int6, itemtypenr, False) 'newModelNr we can use here for something else
        End If
        newModelNr = game.Data.SFTypeCounter
        int5 = 0
        int6 = 0

        Dim researchNr As Integer
        ' Research is read from regime regnr, so each regime's copy reflects that regime's own
        ' fields.
        For researchNr = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(researchNr) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(researchNr) > 0 Then
                If game.Data.RegimeObj(regnr).ResField(researchNr) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(researchNr), 0, 0, 0, 0, newModelNr, int5, int6, itemtypenr, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(researchNr) = 1
                End If
            End If
        Next researchNr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = regnr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()
        Dim sf As Integer
        For sf = 0 To game.Data.UnitCounter
            ' Every non-predefined unit of regime regnr has its special forces still of type
            ' sftypenr switched to the new model. itemtypenr is reused here as a scratch holder
            ' for the SF type.
            If game.Data.UnitObj(sf).PreDef = -1 And game.Data.UnitObj(sf).Regime = regnr Then
                Dim sfz As Integer
                Dim sfid As Integer
                For sfz = 0 To game.Data.UnitObj(sf).SFCount
                    sfid = game.Data.UnitObj(sf).SFList(sfz)
                    itemtypenr = game.Data.SFObj(sfid).Type
                    If itemtypenr = sftypenr Then
                        game.Data.SFObj(sfid).Type = game.Data.SFTypeCounter
                    End If
                Next sfz
            End If
        Next sf
    End Sub

    ''' <summary>
    ''' Makes the next version of an existing model for the current regime. The version keeps the
    ''' ModelName, ModelID and mark, gets version +1 and the newly owned research applied. It links
    ''' the old type to it as an upgrade target, renames all versions sharing that ID and mark, and
    ''' charges TempImproveCost.
    ''' </summary>
    Sub MakeSFTypeModelImprovement(ByVal sftypenr As Integer)
        Dim i3 As Integer
        Dim temp As String
        Dim nameOrig As String

        nameOrig = game.Data.SFTypeObj(sftypenr).ModelName

        game.Data.AddSFType(False)
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        Dim itemtypenr As Integer = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then 'we need to add a new itemtype
            Dim baseItemType As Integer = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType

            game.Data.AddItemType()

            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(baseItemType).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn 'max tech level is that of the current regime
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter 'indicate it is an sftype

            ' The new item type's Blocks is set to the old model's item type.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType

            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            itemtypenr = game.Data.ItemTypeCounter

        End If
        Dim newModelNr As Integer
        Dim int6 As Integer
        Dim int7 As Integer

        newModelNr = game.Data.SFTypeCounter
        int6 = 0
        int7 = 0

        Dim totalUpgradeCost As Integer
        totalUpgradeCost = 0
        Dim researchNr As Integer
        ' Sums UpgradeCost over each research applied here. A single -1 forces the total to -1 and
        ' further costs are ignored. If nothing new applies, the total stays 0.
        For researchNr = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(researchNr) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(researchNr) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(researchNr) = True Then
                    If game.Data.ResearchObj(researchNr).UpgradeCost = -1 Then
                        totalUpgradeCost = -1 ' upgrades will not be possible at all
                    ElseIf totalUpgradeCost > -1 Then
                        totalUpgradeCost = totalUpgradeCost + game.Data.ResearchObj(researchNr).UpgradeCost
                    End If
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(researchNr), 0, 0, 0, 0, newModelNr, int6, int7, itemtypenr, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(researchNr) = 1
                End If
            End If
        Next researchNr
        ' For example, costs 10 and 20 with ModelSFTypeUpgrade 0.75 give CInt(22.5) = 22, since
        ' CInt rounds halves to even. A total of -1 leaves the old type with no upgrade target.
        If totalUpgradeCost > -1 Then
            game.Data.SFTypeObj(sftypenr).UpgradeToo = game.Data.SFTypeCounter
            game.Data.SFTypeObj(sftypenr).UpgradeCost = CInt(totalUpgradeCost * game.Data.SFTypeObj(sftypenr).ModelSFTypeUpgrade)
        Else
            game.Data.SFTypeObj(sftypenr).UpgradeToo = -1
            game.Data.SFTypeObj(sftypenr).UpgradeCost = 0
        End If


        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = nameOrig
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = nameOrig

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False

        ' ModelMark is inherited from the clone unchanged, so only the version letter advances
        ' here.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = game.Data.SFTypeObj(sftypenr).ModelVersion + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID


        'check on new Itemtype
        If itemtypenr > -1 Then
            game.Data.ItemTypeObj(itemtypenr).Name = nameOrig
        End If

        Dim marktarget As Integer
        marktarget = 1 ' marks start with 1

        ' find the highest mark of this model
        For i3 = 0 To game.Data.SFTypeCounter
            ' Finds the highest ModelMark among all types sharing this ModelID, including the new
            ' one. The result decides the name style below.
            If game.Data.SFTypeObj(i3).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(i3).ModelMark > marktarget Then
                    marktarget = game.Data.SFTypeObj(i3).ModelMark
                End If

            End If
        Next i3

        'for model version

        For i3 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i3).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(i3).ModelMark = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark Then

                    ' With only mark 1 the suffix is the version letter in upper case. Once any
                    ' mark above 1 exists, it is the Roman numeral of the mark plus the version
                    ' letter in lower case.
                    If marktarget > 1 Then
                        temp = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(i3).ModelMark)
                        temp = temp + LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i3).ModelVersion))
                    Else
                        temp = ""
                        temp = temp + UCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i3).ModelVersion))
                    End If

                    ' Every version of this model with the same mark is renamed, and its item type
                    ' name is kept equal to it.
                    game.Data.SFTypeObj(i3).Name = nameOrig & " " & temp
                    If game.Data.SFTypeObj(i3).ModelItemType > -1 Then
                        game.Data.ItemTypeObj(game.Data.SFTypeObj(i3).ModelItemType).Name = game.Data.SFTypeObj(i3).Name
                    End If
                End If
            End If
        Next i3

        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()


        ' Charged like MakeNewSFTypeModel, but using TempImproveCost.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.SFTypeObj(sftypenr).TempImproveCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) - game.Data.SFTypeObj(sftypenr).TempImproveCost
        End If
    End Sub

End Class
