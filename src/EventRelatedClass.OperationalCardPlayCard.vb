' Resolves a played operational card against the hex stored in TempVar(2) and TempVar(3). It reads
' the card type from the card-set string list row for cardSlot, then runs the matching branch:
' bridge repair or construction, location construction, unit deployment with winter-stock sharing,
' winter equipment distribution, or one of four air missions that first pass weather and flak
' checks. The branches feed shared report strings and the shared newlosses list. Afterwards, rows
' of the cards list whose first column equals the slot add logic-gated extra text, picture and
' sound, and all report strings are joined in a set order into one message. An air mission left
' with no aircraft instead refunds the card's resource points, reassigns the card and returns
' early.
Partial Public Class EventRelatedClass
    Public Sub ExecHardcodedDC_OperationalCard_PlayCard(ByVal libName As String, ByVal cardSlot As Integer)
        'first, determine what card has been played
        Dim opChoiceVar As Integer = game.Data.TempVar(2)
        Dim OpTType As Integer = game.Data.TempVar(3)
        Dim PlayerRegime As Integer = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Regime
        Dim newslot As Integer = cardSlot

        'VariousGlobalSettings
        Dim vr_operationalChioceListID As Integer = CInt(Val(Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0)))) 'ok
        Dim vr_operationalCardsListID As Integer = CInt(Val(Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 11, 0, 0)))) 'ok
        Dim vr_operationalCardSet_ListID As Integer = CInt(Val(Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0)))) 'ok
        Dim vr_operationalButtons_ListID As Integer = CInt(Val(Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0)))) 'ok
        ' The two logic lists come from the literal library vr_logic_lib rather than libName, and
        ' are only used by the per-row logic checks in the generic section at the end.
        Dim vr_logic_start_func_ListID As Integer = CInt(Val(Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))) 'ok
        Dim vr_logic_list_func_ListID As Integer = CInt(Val(Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))) 'ok
        ' Column 1 of the slot's row in the card set list gives the card type, which every branch
        ' below tests (1 to 9); a type matching none of them goes straight to the generic report.
        ' The same variable is overwritten in the generic loop near the end, so type tests must
        ' stay above that loop.
        Dim cardID As Integer = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 1)))
        Dim ResultReport As String = ""
        Dim RadarPaintAdd As String = ""
        Dim DestReport As String = ""
        Dim damageReportAdd As String = ""
        Dim VRWeather_ReportSuccessAdd As String = ""
        Dim ReconReportAdd As String = ""
        Dim FinalResTextAdd As String = ""
        Dim resultAdd As String = ""
        Dim BridgeReportAdd As String = ""
        ' Assigned on every path before it is read: the refund path sets it from the weather text
        ' and the generic section resets it to empty.
        Dim PreResultReport As String

        'event picture and sound of the card
        Dim defaultEventPicNr As Integer = CInt(Val(Me.game.EventRelatedObj.CheckLibVarRegime(Me.game.Data.Turn, "vr_operational", "defaultEventPicNr", 0)))
        Dim eventPicA As Integer = CInt(Val(Me.game.Data.StringListObj(vr_operationalButtons_ListID).GetData(0, cardID, 4)))
        Dim eventPicB As Integer = CInt(Val(Me.game.Data.StringListObj(vr_operationalButtons_ListID).GetData(0, cardID, 5)))
        ' Column 4 of the slot's row is the resource cost; it is only read back to refund the
        ' regime when an air mission ends with no aircraft.
        Dim ResourcePtsSpend As Integer = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 4)))
        Dim ChangeEventPic As Integer
        Dim soundfile As String = ""

        If defaultEventPicNr <= 1 Then
            ChangeEventPic = Me.game.Data.FindEventPic(eventPicA, "vr_operational")
            soundfile = Me.game.Data.StringListObj(vr_operationalButtons_ListID).GetData(0, cardID, 6)
        ElseIf defaultEventPicNr = 2 Then
            ChangeEventPic = Me.game.Data.FindEventPic(eventPicB, "vr_operational")
            soundfile = Me.game.Data.StringListObj(vr_operationalButtons_ListID).GetData(0, cardID, 7)
        End If

        ' A SubProduct of 1 or more suppresses the event picture; the same override is repeated
        ' after the generic section, because that section can pick a new picture.
        If Me.game.Data.SubProduct >= 1 Then
            ChangeEventPic = -1
        End If

        '################# Start of setup ################

        Dim RadarPaintEnabled As Boolean = False
        ' The weather library's presence controls both the weather report texts and the aircraft
        ' reduction step for air cards.
        If Me.game.Data.FindLibrary("VR Weather Library") > -1 Then RadarPaintEnabled = True

        '################# end of setup ################ the rest should be specific too each case

        Dim newlosses As New SimpleList

        ' Both slots keep their default of 0 when the weather library is absent, and the chance
        ' table below maps that to 0.
        Dim VRWeather_dayTodaySlot As Integer
        Dim VRWeather_todayWeatherSlot As Integer
        Dim VRWeather_WeatherReport As String = ""
        Dim VRWeather_DayReport As String = ""

        If RadarPaintEnabled = True Then
            Dim VR_WeatherID As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 9, 0, 0))
            Dim todayID As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 11, 0, 0))

            'here we just check if rain is high or low
            VRWeather_todayWeatherSlot = CInt(Val(CheckLibVarGlobal("VR Weather Library", "weatherType", 0, 0)))
            VRWeather_dayTodaySlot = CInt(Val(CheckLibVarGlobal("VR Weather Library", "dayType", 0, 0)))

            VRWeather_WeatherReport = Me.game.Data.StringListObj(todayID).GetData(0, VRWeather_todayWeatherSlot, 1)
            VRWeather_DayReport = Me.game.Data.StringListObj(VR_WeatherID).GetData(0, VRWeather_dayTodaySlot, 1)

        End If

        ' Chance in percent that aircraft fly despite the weather. Day slot 4 gives 0; otherwise
        ' weather slot 1 gives 100, 2 gives 50, 3 gives 25, 5 gives 12 and any other gives 0.
        ' Without the weather library the result is 0, but the aircraft reduction step is then
        ' skipped entirely.
        Dim VRWeather_chanceNoCrashString As Integer = 100

        If VRWeather_dayTodaySlot = 4 Then 'sow conditions 
            VRWeather_chanceNoCrashString = 0
        Else
            If VRWeather_todayWeatherSlot = 1 Then 'heavy rain
                VRWeather_chanceNoCrashString = 100
            ElseIf VRWeather_todayWeatherSlot = 2 Then
                VRWeather_chanceNoCrashString = 50
            ElseIf VRWeather_todayWeatherSlot = 3 Then
                VRWeather_chanceNoCrashString = 25
            ElseIf VRWeather_todayWeatherSlot = 5 Then
                VRWeather_chanceNoCrashString = 12
            Else
                VRWeather_chanceNoCrashString = 0
            End If
        End If

        'checking if weather effects go here
        If cardID = 4 AndAlso (VRWeather_chanceNoCrashString > 0 And VRWeather_chanceNoCrashString < 100) Then
            ' The seed combines round, turn and game ID, so the same card in the same round and
            ' turn of the same game always gives the same roll.
            Dim randyWeather As New Random(Me.game.Data.Round * 200 + Me.game.Data.Turn + Me.game.Data.GameID)

            If randyWeather.Next(0, 100) < VRWeather_chanceNoCrashString Then
                VRWeather_chanceNoCrashString = 100
            Else 'failed
                VRWeather_chanceNoCrashString = 0

                ' A chance of 0 later drives the aircraft count to 0 in the weather step, which
                ' sends the card down the refund path.
                VRWeather_ReportSuccessAdd = VRWeather_ReportSuccessAdd & "Chaos due to bad weather leads to the annulation of the mission. "

            End If

        End If

        'local variables
        Dim AirSupplyMentionString As Integer
        Dim AirFuelMentionString As Integer
        Dim DyBridgePrepID As Integer
        Dim hex As Coordinate
        Dim HexA As Coordinate
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim u As Integer
        Dim x2 As Integer
        Dim x5 As Integer
        Dim iloc As Integer
        Dim ToHDef As Integer
        Dim storeNewDef As Integer
        Dim HQLevel As Integer
        Dim minStruc As Integer
        Dim newLocType As Integer
        Dim newLocStructPts As Integer
        Dim combinedCost As Integer
        Dim baseMutiply As Integer
        Dim newStructPoints As Integer
        Dim minSupplyPerc As Boolean
        Dim minFuelPerc As Boolean
        Dim unitorder As Integer
        Dim unitorder2 As Integer
        ' CheckCode stays -1 unless card 5 or 8 supplies a positive unit template index; -1 means
        ' nothing is deployed.
        Dim CheckCode As Integer = -1
        Dim CounterID As Integer
        Dim variousCallHelper As String = ""
        Dim startDef As Integer
        Dim startOff As Integer
        Dim combinedDef As Integer
        Dim combatmodifier As Integer
        Dim HQRefListCounter As Integer
        Dim supportrange As Integer
        Dim tempLarge1 As Integer
        Dim tempLarge2 As Integer
        Dim largeValue As Integer
        Dim SFType As Integer
        Dim currentStock As Integer
        Dim TotalPlanes As Integer
        Dim TotalFlakPts As Integer
        Dim TimeIndex As Integer
        Dim weighTemp As Integer
        Dim loss As Integer
        Dim StringX2 As Integer
        Dim TempX As Integer
        Dim TempY As Integer
        Dim tempZ As Integer
        Dim thisMovement As Integer
        Dim HQrange As Integer
        Dim totaldef As Integer
        Dim totaloff As Integer
        Dim infantryOff As Integer
        Dim modifier As Integer
        Dim bonus As Integer
        ' dropUnitID stays -1 unless card 4 gives a positive template index in column 8 or 9.
        Dim dropUnitID As Integer = -1
        Dim reconStrValue As Integer
        Dim reconStrRange As Integer
        Dim reconDivider As Integer
        Dim reconMax As Integer
        Dim reconHexes As Integer
        Dim mingroundper As Single
        Dim reconString As Integer
        Dim sortiesLeft As Integer
        Dim damFlakDone As Integer
        Dim extraDamRoad As Integer
        Dim structDam As Integer
        Dim trafficdam As Integer
        Dim damCapDone As Integer
        Dim damageDone As Integer
        Dim strikeLogListID As Integer
        Dim strikeDefRegime As Integer
        Dim strikeAttRegime As Integer
        Dim lossreport As SimpleList
        Dim battleNeighbours As Neighbours

        If cardID = 7 Then 'air bridging
            ' Card 7 reads columns 12 to 14. A positive column 12 enables the repair or upgrade
            ' pass, and a positive column 13 enables the construction pass. Column 14 is the road
            ' type laid under a newly built bridge, and -1 lays none.
            AirFuelMentionString = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 12)))
            AirSupplyMentionString = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 13)))
            DyBridgePrepID = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 14)))
            ' Shared between the two passes so that construction only runs when the repair or
            ' upgrade pass changed nothing.
            Dim AlreadyBridged As Boolean = False

            If AirFuelMentionString > 0 Then 'engineer units positive results toward construction points
                i = 0
                ' Scans the six hex sides in order and stops at the first side that qualifies, so
                ' each pass changes at most one edge.
                Do
                    ' ToHDef is the same edge seen from the neighbour: side i+3 wrapped into 0..5,
                    ' so side 4 gives 7-6=1. Both hexes keep their own copy of each edge, so both
                    ' copies are written.
                    ToHDef = i + 3
                    If ToHDef > 5 Then ToHDef = ToHDef - 6
                    ' HexNeighbour takes a 1-based direction, hence i+1, while the per-side arrays
                    ' on the hex are 0-based.
                    hex = Me.game.HandyFunctionsObj.HexNeighbour(opChoiceVar, OpTType, 0, i + 1)

                    ' Repair or upgrade needs a river on the side and a road on both ends of the
                    ' edge; sides leading off the map are skipped.
                    If hex.onmap AndAlso Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).RoadType(i) > -1 AndAlso Me.game.Data.MapObj(0).HexObj(hex.x, hex.y).RoadType(ToHDef) > -1 AndAlso Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).RiverType(i) > -1 Then
                        ' A missing bridge is restored. An existing bridge of BridgeType 1 is set
                        ' to type 0 on both sides, and the report calls that an upgrade from a
                        ' weak bridge.
                        If Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Bridge(i) = False Then 'if not bridged or destroyed bridge all tested now
                            'bridge upgraded here
                            AlreadyBridged = True
                            Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Bridge(i) = True
                            Me.game.Data.MapObj(0).HexObj(hex.x, hex.y).Bridge(ToHDef) = True
                            BridgeReportAdd = "Repaired bridge between " & opChoiceVar.ToString & "," & OpTType.ToString & " and " & hex.x.ToString & "," & hex.y.ToString & "."
                            Exit Do
                        ElseIf Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Bridge(i) = True Then
                            If Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).BridgeType(i) = 1 Then
                                AlreadyBridged = True
                                Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).BridgeType(i) = 0
                                Me.game.Data.MapObj(0).HexObj(hex.x, hex.y).BridgeType(ToHDef) = 0
                                BridgeReportAdd = "Upgraded weak bridge between " & opChoiceVar.ToString & "," & OpTType.ToString & " and " & hex.x.ToString & "," & hex.y.ToString & "."
                                Exit Do
                            End If
                        End If
                    End If
                    i += 1
                Loop Until i > 5
            End If

            ' Construction ignores roads: any on-map river side without a bridge qualifies.
            If AirSupplyMentionString > 0 And AlreadyBridged = False Then 'bridging 2nd step
                i = 0
                Do
                    ToHDef = i + 3
                    If ToHDef > 5 Then ToHDef = ToHDef - 6
                    hex = Me.game.HandyFunctionsObj.HexNeighbour(opChoiceVar, OpTType, 0, i + 1)

                    If hex.onmap AndAlso Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).RiverType(i) > -1 AndAlso Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Bridge(i) = False Then 'if not bridged or destroyed bridge all tested now
                        'bridge constructed here
                        Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Bridge(i) = True
                        Me.game.Data.MapObj(0).HexObj(hex.x, hex.y).Bridge(ToHDef) = True
                        ' A road of type DyBridgePrepID is added only on an end of the edge that
                        ' has no road yet, so existing roads keep their type.
                        If DyBridgePrepID > -1 Then
                            If Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).RoadType(i) = -1 Then
                                Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).RoadType(i) = DyBridgePrepID
                            End If
                            If Me.game.Data.MapObj(0).HexObj(hex.x, hex.y).RoadType(ToHDef) = -1 Then
                                Me.game.Data.MapObj(0).HexObj(hex.x, hex.y).RoadType(ToHDef) = DyBridgePrepID
                            End If
                        End If

                        BridgeReportAdd = "Constructed bridge between " & opChoiceVar.ToString & "," & OpTType.ToString & " and " & hex.x.ToString & "," & hex.y.ToString & "."
                        AlreadyBridged = True
                        Exit Do
                    End If
                    i += 1
                Loop Until i > 5
            End If

        End If

        'self create loc
        If cardID = 6 Then
            ' Column 11 is the location type to build, and column 12 is a percentage of that
            ' type's full structure, supply and fuel; AI regimes always get 100.
            newLocType = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 11)))
            newLocStructPts = newLocType
            combinedCost = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 12)))

            If Me.game.Data.RegimeObj(Me.game.Data.Turn).AI = True Then
                combinedCost = 100
            End If

            baseMutiply = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 13)))

            ' Location2 decides between upgrading the location already on the hex and creating a
            ' new one.
            iloc = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Location2

            If iloc > -1 Then
                FinalResTextAdd = "Upgraded " & Me.game.Data.LocTypeObj(Me.game.Data.LocObj(iloc).Type).Name & " to " & Me.game.Data.LocTypeObj(newLocType).Name & "."
                Me.game.Data.LocObj(iloc).Type = newLocType
                ' Structure is set to the new type's maximum times the percentage, while supply
                ' and fuel are added on top of what the location already held and then clamped to
                ' the new maxima.
                Me.game.Data.LocObj(iloc).StructuralPts = CInt(Me.game.Data.LocTypeObj(newLocType).StructuralPts * combinedCost / 100)
                Me.game.Data.LocObj(iloc).supply += CInt(Me.game.Data.LocTypeObj(newLocType).maxSupply * combinedCost / 100)
                Me.game.Data.LocObj(iloc).fuel += CInt(Me.game.Data.LocTypeObj(newLocType).maxFuel * combinedCost / 100)

                If Me.game.Data.LocObj(iloc).supply > Me.game.Data.LocTypeObj(newLocType).maxSupply Then
                    Me.game.Data.LocObj(iloc).supply = Me.game.Data.LocTypeObj(newLocType).maxSupply
                End If
                If Me.game.Data.LocObj(iloc).fuel > Me.game.Data.LocTypeObj(newLocType).maxFuel Then
                    Me.game.Data.LocObj(iloc).fuel = Me.game.Data.LocTypeObj(newLocType).maxFuel
                End If

                'structPtsFix
                ToHDef = -1
                storeNewDef = -1
                If Me.game.Data.LocTypeObj(newLocType).maxFuel > 0 Then
                    ToHDef = CInt((100 * Me.game.Data.LocObj(iloc).fuel) / Me.game.Data.LocTypeObj(newLocType).maxFuel)
                End If

                If Me.game.Data.LocTypeObj(newLocType).maxSupply > 0 Then
                    storeNewDef = CInt((100 * Me.game.Data.LocObj(iloc).supply) / Me.game.Data.LocTypeObj(newLocType).maxSupply)
                End If
                HQLevel = Math.Max(ToHDef, storeNewDef)

                If HQLevel > 0 Then
                    minStruc = CInt(Me.game.Data.LocTypeObj(newLocType).StructuralPts * HQLevel / 100)

                    If minStruc < Me.game.Data.LocObj(iloc).StructuralPts Then
                        Me.game.Data.LocObj(iloc).StructuralPts = minStruc
                        ' startTurnStructuralPts is lowered together with the current structure
                        ' only when the cap applies; otherwise the upgraded location keeps its
                        ' previous start-of-turn value.
                        Me.game.Data.LocObj(iloc).startTurnStructuralPts = minStruc
                    End If
                End If

            Else
                FinalResTextAdd = "Constructed " & Me.game.Data.LocTypeObj(newLocType).Name & " on selected hex."
                ' AddLoc2 appends the new location and LocCounter is taken as its index, so
                ' nothing may add a location between these two lines.
                Me.game.Data.AddLoc2(opChoiceVar, OpTType, 0)
                iloc = Me.game.Data.LocCounter
                Me.game.Data.LocObj(iloc).Type = newLocType
                minStruc = CInt(Me.game.Data.LocTypeObj(newLocType).StructuralPts * combinedCost / 100)
                Me.game.Data.LocObj(iloc).StructuralPts = minStruc
                Me.game.Data.LocObj(iloc).startTurnStructuralPts = minStruc

                ' supplyBaseMode is 1 for a build at full percentage (100 or more) and 2 for a
                ' reduced one.
                If combinedCost >= 100 Then
                    Me.game.Data.LocObj(iloc).supplyBaseMode = 1
                Else
                    Me.game.Data.LocObj(iloc).supplyBaseMode = 2
                End If

                Me.game.Data.LocObj(iloc).supply = CInt(Me.game.Data.LocTypeObj(newLocType).maxSupply * combinedCost / 100)
                Me.game.Data.LocObj(iloc).fuel = CInt(Me.game.Data.LocTypeObj(newLocType).maxFuel * combinedCost / 100)

                ' Linking the hex's Location2 to the new index is what ties the location to the
                ' map for later upgrades by this card.
                Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Location2 = iloc

            End If
        End If

        If cardID = 5 Then 'reconnaisance
            ' Columns 8 and 9 name a historical unit template, and column 8 wins when positive. If
            ' neither is positive, CheckCode stays -1 and the card only produces the generic
            ' report.
            unitorder = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 8)))
            unitorder2 = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 9)))
            If unitorder > 0 Then
                CheckCode = unitorder
            ElseIf unitorder2 > 0 Then
                CheckCode = unitorder2
            End If

            If CheckCode > -1 Then
                resultAdd = "Mission has been launched. "
                ' The loss counter and battle report are reset and the step number advanced before
                ' each HistoryAddHex call in this method; every branch that writes history repeats
                ' this sequence.
                Me.game.EditObj.HisLossCounter = -1
                Me.game.Data.StepNr += 1
                Me.game.EditObj.HisDefBattleReport = Nothing
                Me.game.HandyFunctionsObj.HistoryAddHex(opChoiceVar, OpTType, 0, Me.game.Data.Turn, 4, -1, -1, Nothing, 998, resultAdd, -1, -1, False, "", "", -1)
                ' CounterID records the historical unit count before the helper adds the new unit,
                ' so any historical index above it belongs to units created by the call below.
                CounterID = Me.game.Data.HistoricalUnitCounter

                ' The helper's returned text, if any, is appended to the mission report; a Nothing
                ' return is treated as empty.
                variousCallHelper = Helper_ExecAddHistoricalUnit2(opChoiceVar, OpTType, Me.game.Data.HistoricalUnitObj(CheckCode).ID, 0, 100, True)

                If IsNothing(variousCallHelper) = True Then variousCallHelper = ""
                If variousCallHelper.Length > 0 Then
                    resultAdd &= vbNewLine
                    resultAdd &= variousCallHelper
                End If

                ' Computes a pool rate for winter stock: the existing units' stock (hisvar 4501)
                ' summed, over their summed need, in percent and capped at 100. For example, stock
                ' 300 against need 600 gives 50. With no need the divisor is clamped to 1.
                startDef = 0
                startOff = 0
                combinedDef = 0
                combinedCost = 0

                'Loop over territory to support
                For iloc = 0 To Me.game.Data.UnitCounter
                    ' Only the turn regime's units with PreDef -1 count, and only those attached
                    ' to a historical unit that existed before the deployment.
                    If Me.game.Data.UnitObj(iloc).PreDef = -1 And Me.game.Data.UnitObj(iloc).Regime = Me.game.Data.Turn Then
                        If Me.game.Data.UnitObj(iloc).Historical > -1 Then
                            If Me.game.Data.UnitObj(iloc).Historical <= CounterID Then
                                combinedDef += Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).GiveHisVarValue(4501)
                                combinedCost += ExecHardcodedDC_VRWeather_WinterStockNeed(iloc)
                            End If
                        End If
                    End If
                Next

                combinedCost = CInt(100 * combinedDef / Math.Max(1, combinedCost))
                If combinedCost > 100 Then combinedCost = 100

                ' Card 5 only fills the new units' winter stock when SubProduct is 1 or more,
                ' while card 8 below does the same unconditionally.
                If Me.game.Data.SubProduct >= 1 Then
                    'Updating all units with current stock amount
                    For i = CounterID + 1 To Me.game.Data.HistoricalUnitCounter
                        'Loop over territory to support
                        For iloc = 0 To Me.game.Data.UnitCounter
                            If Me.game.Data.UnitObj(iloc).PreDef = -1 And Me.game.Data.UnitObj(iloc).Regime = Me.game.Data.Turn And Me.game.Data.UnitObj(iloc).Historical > CounterID Then
                                startDef = ExecHardcodedDC_VRWeather_WinterStockNeed(iloc)
                                ' Each new unit gets the pool rate of its own need, rounded up:
                                ' rate 50 and a need of 7 give 4.
                                combinedDef = CInt(Math.Ceiling(combinedCost * startDef / 100))
                                Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4501, combinedDef) 'update winter stock

                                ' Refreshes the unit's weather values from the winter stock just
                                ' written.
                                ExecHardcodedDC_VRWeather_WinterPrepUpdateUnit(iloc, 0) 'To update weather mentions

                                'apply warm/rain blocks if conditions apply
                                Dim tempoID As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 1, 0, 0)) 'initial values
                                Dim setValue As Integer = CInt(Val(CheckLibVarGlobal("VR Weather Library", "initialTemperatureType", 0, 0))) 'range temp
                                Dim SelRangingLow As Integer = CInt(Val(Me.game.Data.StringListObj(tempoID).GetData(0, 0, 2)))
                                Dim SelRangingHigh As Integer = CInt(Val(Me.game.Data.StringListObj(tempoID).GetData(0, 1, 2)))
                                ' The larger of the temperature values in rows 0 and 1 of the
                                ' initial-values list decides thaw: it must be positive and the
                                ' initial temperature type at least 4. Any type of 1 or more sets
                                ' the mud value.
                                SelRangingLow = Math.Max(SelRangingLow, SelRangingHigh)
                                Dim thawApply As Boolean = False

                                If SelRangingLow > 0 And setValue >= 4 Then
                                    thawApply = True
                                End If

                                Dim muddyApply As Boolean = False

                                If setValue >= 1 Then
                                    muddyApply = True
                                End If

                                ' The thaw (4503) and frozen (4504) values are both set to 9 under
                                ' the same thaw condition.
                                If thawApply = True Then
                                    Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4503, 9) 'update thaw
                                End If

                                If thawApply = True Then
                                    Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4504, 9) 'update frozen
                                End If

                                If muddyApply = True Then
                                    Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4505, 9) 'update mud
                                End If

                            End If
                        Next
                    Next
                End If
            End If

        End If

        'winter supply unit
        If cardID = 8 Then
            ' Card 8 follows the card 5 sequence, except that CounterID is read before the history
            ' entry and the stock update does not depend on SubProduct.
            unitorder = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 8)))
            unitorder2 = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 9)))

            If unitorder > 0 Then
                CheckCode = unitorder
            ElseIf unitorder2 > 0 Then
                CheckCode = unitorder2
            End If

            If CheckCode > -1 Then
                resultAdd = "New Unit has been deployed. "
                Me.game.EditObj.HisLossCounter = -1
                Me.game.Data.StepNr += 1
                CounterID = Me.game.Data.HistoricalUnitCounter
                Me.game.EditObj.HisDefBattleReport = Nothing
                Me.game.HandyFunctionsObj.HistoryAddHex(opChoiceVar, OpTType, 0, Me.game.Data.Turn, 4, -1, -1, Nothing, 998, resultAdd, -1, -1, False, "", "", -1)

                variousCallHelper = Helper_ExecAddHistoricalUnit2(opChoiceVar, OpTType, Me.game.Data.HistoricalUnitObj(CheckCode).ID, 0, 100, True)
                If IsNothing(variousCallHelper) = True Then variousCallHelper = ""
                If variousCallHelper.Length > 0 Then
                    resultAdd &= vbNewLine
                    resultAdd &= variousCallHelper
                End If

                startDef = 0
                startOff = 0
                combinedDef = 0
                combinedCost = 0

                'Loop over territory to support
                For iloc = 0 To Me.game.Data.UnitCounter
                    If Me.game.Data.UnitObj(iloc).PreDef = -1 And Me.game.Data.UnitObj(iloc).Regime = Me.game.Data.Turn Then
                        If Me.game.Data.UnitObj(iloc).Historical > -1 Then
                            If Me.game.Data.UnitObj(iloc).Historical <= CounterID Then
                                combinedDef += Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).GiveHisVarValue(4501)
                                combinedCost += ExecHardcodedDC_VRWeather_WinterStockNeed(iloc)
                            End If
                        End If
                    End If
                Next

                ' Same capped pool rate as card 5: existing stock over existing need, in percent.
                combinedCost = CInt(100 * combinedDef / Math.Max(1, combinedCost))
                If combinedCost > 100 Then combinedCost = 100

                'Updating all units with current stock amount
                For i = CounterID + 1 To Me.game.Data.HistoricalUnitCounter

                    'Loop over territory to support
                    For iloc = 0 To Me.game.Data.UnitCounter
                        If Me.game.Data.UnitObj(iloc).PreDef = -1 And Me.game.Data.UnitObj(iloc).Regime = Me.game.Data.Turn And Me.game.Data.UnitObj(iloc).Historical > CounterID Then
                            startDef = ExecHardcodedDC_VRWeather_WinterStockNeed(iloc)
                            combinedDef = CInt(Math.Ceiling(combinedCost * startDef / 100))
                            Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4501, combinedDef) 'update winter stock

                            ExecHardcodedDC_VRWeather_WinterPrepUpdateUnit(iloc, 0) 'To update weather mentions

                            'apply warm/rain blocks if conditions apply
                            Dim tempoID As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 1, 0, 0)) 'initial values
                            Dim setValue As Integer = CInt(Val(CheckLibVarGlobal("VR Weather Library", "initialTemperatureType", 0, 0))) 'range temp
                            Dim SelRangingLow As Integer = CInt(Val(Me.game.Data.StringListObj(tempoID).GetData(0, 0, 2)))
                            Dim SelRangingHigh As Integer = CInt(Val(Me.game.Data.StringListObj(tempoID).GetData(0, 1, 2)))
                            SelRangingLow = Math.Max(SelRangingLow, SelRangingHigh)
                            Dim thawApply As Boolean = False

                            If SelRangingLow > 0 And setValue >= 4 Then
                                thawApply = True
                            End If

                            Dim muddyApply As Boolean = False

                            If setValue >= 1 Then
                                muddyApply = True
                            End If

                            If thawApply = True Then
                                Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4503, 9) 'update thaw
                            End If

                            If thawApply = True Then
                                Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4504, 9) 'update frozen
                            End If

                            If muddyApply = True Then
                                Me.game.Data.HistoricalUnitObj(Me.game.Data.UnitObj(iloc).Historical).SetHisVarValue(4505, 9) 'update mud
                            End If
                        End If
                    Next

                Next
            End If

        End If

        If cardID = 9 Then 'encourage winter prep
            Dim unitorder3 As Integer = -1
            ' SFtypeHQPrimary is the highest historical Type seen so far among own HQs on the hex.
            ' An HQ enters the list only when it raises that value, so an HQ met after a higher
            ' one is never added.
            Dim SFtypeHQPrimary As Integer = 0
            Dim WinterPrepUnitList As New SimpleList

            'sort default since short amount of units
            z = opChoiceVar
            x = OpTType
            game.Data.MapObj(0).HexObj(z, x).AreaCode(0) = 0

            'loop over stack
            combatmodifier = 0
            For u = 0 To game.Data.MapObj(0).HexObj(z, x).UnitCounter
                i = game.Data.MapObj(0).HexObj(z, x).UnitList(u)

                If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(i).IsHQ = True Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type > SFtypeHQPrimary Then
                            SFtypeHQPrimary = game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type
                            unitorder3 = i
                            WinterPrepUnitList.Add(i, SFtypeHQPrimary, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                End If

            Next

            ' A reverse sort by weight puts the highest Type first, and later entries with a lower
            ' weight are removed, leaving only HQs of the top Type. Slot 0 is never removed.
            If WinterPrepUnitList.Counter > -1 Then
                WinterPrepUnitList.ReverseSortHighSpeed(False)

                For u = WinterPrepUnitList.Counter To 1 Step -1
                    If WinterPrepUnitList.Weight(u) < SFtypeHQPrimary Then
                        WinterPrepUnitList.RemoveNr(u)
                    End If
                Next

                ' HQRefListCounter marks the end of the HQ part of the list before subordinate
                ' units are appended to the same list.
                HQRefListCounter = WinterPrepUnitList.Counter
                ' Column 12 is the pool of winter equipment points to hand out.
                supportrange = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 12)))

                'Loop over territory to support
                For u = 0 To game.Data.UnitCounter
                    ' Every own on-map unit with PreDef -1 whose HQ chain reaches one of the kept
                    ' HQs is appended with weight 1. The HQs themselves are skipped here because
                    ' they are already in the list.
                    If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then

                        combatmodifier = 0

                        For i = 0 To HQRefListCounter
                            If game.HandyFunctionsObj.IsUnitInHQChain(u, WinterPrepUnitList.Id(i)) = True And u <> WinterPrepUnitList.Id(i) Then
                                combatmodifier = 1
                            End If
                        Next

                        If combatmodifier = 1 Then
                            WinterPrepUnitList.Add(u, 1, 0, 0, 0, 0, 0, True, False)
                        End If

                    End If
                Next

                tempLarge1 = 0
                resultAdd = "Winter clothing and equipment has been distributed. "

                Dim WinterPrepUnitCount As New SimpleList
                'count the manpower of each unit
                For i = 0 To WinterPrepUnitList.Counter
                    For iloc = 0 To game.Data.UnitObj(WinterPrepUnitList.Id(i)).SFCount
                        u = game.Data.UnitObj(WinterPrepUnitList.Id(i)).SFList(iloc)
                        SFType = game.Data.SFObj(u).Type
                        CounterID = game.Data.SFTypeObj(SFType).manpower * game.Data.SFObj(u).Qty
                        tempLarge1 += CounterID
                        WinterPrepUnitList.Data1(i) += CounterID
                        WinterPrepUnitCount.AddWeight(game.Data.UnitObj(WinterPrepUnitList.Id(i)).Historical, CounterID, 0, 0, 0, 0, 0, True, False, False)
                    Next

                Next

                CounterID = 0
                Dim DistributionAmount As Integer

                'distribute winter clothing turn by turn if requisition amount available 
                Do While supportrange > 0
                    CheckCode = 0
                    For i = 0 To WinterPrepUnitCount.Counter
                        DistributionAmount = CInt(Math.Floor(supportrange / ((WinterPrepUnitCount.Counter + 1) * 3)))
                        If DistributionAmount < 1 Then
                            DistributionAmount = 1
                        End If

                        If supportrange > 0 Then
                            iloc = WinterPrepUnitCount.Id(i)
                            currentStock = game.Data.HistoricalUnitObj(iloc).GiveHisVarValue(4501)

                            ' Weight and Data5 both grow by each amount given, so Weight minus
                            ' Data5 stays the original manpower figure and acts as the ceiling for
                            ' the unit's stock.
                            If currentStock < WinterPrepUnitCount.Weight(i) - WinterPrepUnitCount.Data5(i) Then
                                'check if need for winter clothing and distribute
                                If DistributionAmount + currentStock > WinterPrepUnitCount.Weight(i) - WinterPrepUnitCount.Data5(i) Then
                                    DistributionAmount = WinterPrepUnitCount.Weight(i) - WinterPrepUnitCount.Data5(i) - currentStock
                                End If
                                currentStock += DistributionAmount
                                WinterPrepUnitCount.Data5(i) += DistributionAmount
                                ' CounterID totals everything handed out, so 0 afterwards means no
                                ' unit took any.
                                CounterID += DistributionAmount
                                game.Data.HistoricalUnitObj(iloc).SetHisVarValue(4501, currentStock) 'update winter stock for unit
                                supportrange -= DistributionAmount
                                WinterPrepUnitCount.Weight(i) += DistributionAmount
                                'end check on needs
                                CheckCode = 1
                            End If
                        End If
                    Next

                    ' Without this exit, a pool left over after every need is met would keep the
                    ' loop running forever.
                    If CheckCode = 0 Then 'drop loop since nothing to distribute anymore
                        Exit Do
                    End If
                Loop

                'reports here
                For i = 0 To WinterPrepUnitCount.Counter

                    iloc = WinterPrepUnitCount.Id(i)
                    If WinterPrepUnitCount.Data5(i) > 0 Then
                        resultAdd &= vbNewLine
                        resultAdd &= Me.game.Data.HistoricalUnitObj(iloc).Name & " received " & WinterPrepUnitCount.Data5(i).ToString & " points of Winter clothing/equipment."
                    End If

                Next

                If CounterID = 0 Then
                    resultAdd &= vbNewLine
                    resultAdd &= "No Unit could be reached to distribute Winter clothing/equipment to."
                End If

                'after clothing distribution update the winter stock of the units
                For i = 0 To WinterPrepUnitList.Counter
                    ExecHardcodedDC_VRWeather_WinterPrepUpdateUnit(WinterPrepUnitList.Id(i), 0)
                Next

            End If
        End If

        'airstrike_rearMainGround, airstrike_mainGroundOnly, airstrike_closeSupport, airstrike_FrontSupport
        If cardID >= 1 And cardID <= 4 Then

            ' Column 12 is the aircraft count for all four air cards. The flak column depends on
            ' the card: 15 for cards 1 and 2, 16 for card 3 and 13 for card 4.
            TotalPlanes = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 12)))
            TotalFlakPts = 0

            If cardID = 1 Then 'airstrike_rearMainGround
                TotalFlakPts = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 15)))
            End If

            If cardID = 2 Then 'airstrike_mainGroundOnly
                TotalFlakPts = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 15)))
            End If

            If cardID = 3 Then 'airstrike_closeSupport
                TotalFlakPts = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 16)))
            End If

            If cardID = 4 Then 'airstrike_FrontSupport
                TotalFlakPts = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 13)))
            End If

            'note time index
            TimeIndex = 9

            If cardID = 1 Then
                TimeIndex = 9
            End If

            If cardID = 2 Then
                TimeIndex = 10
            End If

            If cardID = 3 Then
                TimeIndex = 8
            End If

            If cardID = 4 Then
                TimeIndex = 10
            End If

            ' Weather scales the aircraft count: the chance times a random 66 to 132 percent. For
            ' example, chance 50 and a roll of 100 give 50, so 20 aircraft become 10. At chance
            ' 100 the count is kept even on a low roll, because the cut only happens for chances
            ' under 100.
            If RadarPaintEnabled = True Then

                'get total modifier
                weighTemp = CInt(VRWeather_chanceNoCrashString * DrawMod.RandyNumber.Next(66, 133) / 100)

                'planes only make it if high value, not on outcome! 
                loss = CInt(TotalPlanes * weighTemp / 100)
                If loss < 0 Then loss = 0

                If loss < TotalPlanes Then
                    If VRWeather_chanceNoCrashString < 100 Then 'failure due to weather
                        VRWeather_ReportSuccessAdd = VRWeather_ReportSuccessAdd & "Due to weather (" & VRWeather_WeatherReport & "/" & VRWeather_DayReport & ") only " & loss.ToString & " of " & TotalPlanes.ToString & " aircraft managed to participate in the mission."
                        TotalPlanes = loss
                        ' Zero aircraft left makes weighTemp 0 below, which sends the card to the
                        ' refund path.
                        If TotalPlanes < 1 Then
                            VRWeather_ReportSuccessAdd = VRWeather_ReportSuccessAdd & vbNewLine & "The mission thus never took place."
                        End If
                    End If
                End If

            End If

            ' From here weighTemp counts the aircraft still flying and is reduced by flak, while
            ' TotalPlanes keeps the count that took off.
            weighTemp = TotalPlanes
            If weighTemp > 0 Then

                lossreport = New SimpleList

                ' The scan box is the target hex plus five hexes each way, clipped to the map, and
                ' flak, target collection and recon all use it. StringX2 to TempY bound x, and
                ' TempX to tempZ bound y.
                StringX2 = opChoiceVar - 5
                TempX = OpTType - 5
                TempY = opChoiceVar + 5
                tempZ = OpTType + 5

                If StringX2 < 0 Then StringX2 = 0
                If TempX < 0 Then TempX = 0
                If TempY > Me.game.Data.MapObj(0).MapWidth Then TempY = Me.game.Data.MapObj(0).MapWidth
                If tempZ > Me.game.Data.MapObj(0).MapHeight Then tempZ = Me.game.Data.MapObj(0).MapHeight

                'total defense calculated here
                'needs to go trough the large area, and include an addition for antiair.
                If weighTemp > 0 Then
                    combinedDef = 0

                    For x = StringX2 To TempY
                        For u = TempX To tempZ
                            'stack loop
                            For i = 0 To game.Data.MapObj(0).HexObj(x, u).UnitCounter
                                x5 = game.Data.MapObj(0).HexObj(x, u).UnitList(i)

                                ' Only subformations of regimes hostile to the player, and not the
                                ' player itself, contribute flak or become bombing targets.
                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.UnitObj(x5).Regime, game.Data.Turn) = True Then
                                    'unit loop
                                    For y = 0 To game.Data.UnitObj(x5).SFCount
                                        loss = game.Data.UnitObj(x5).SFList(y)
                                        ToHDef = game.Data.SFObj(loss).Type
                                        thisMovement = game.Data.SFObj(loss).Qty

                                        ' A subformation's flak is the higher of its defensive and
                                        ' offensive attack power at TimeIndex. It counts only when
                                        ' the target lies within its directRange, and away from
                                        ' the target hex it is divided by the distance: quantity
                                        ' 4, power 30 at distance 2 adds 60.
                                        startDef = Math.Max(game.Data.SFTypeObj(ToHDef).AttackPowerDef(TimeIndex), game.Data.SFTypeObj(ToHDef).AttackPower(TimeIndex))

                                        If startDef > 0 Then
                                            HQrange = game.Data.SFTypeObj(ToHDef).directRange
                                            startOff = game.HandyFunctionsObj.Distance(opChoiceVar, OpTType, 0, x, u, 0, 5)

                                            If HQrange >= startOff Then
                                                totaldef = thisMovement * startDef

                                                If startOff > 0 Then
                                                    totaldef = CInt(totaldef / startOff) 'reduction due to range
                                                End If

                                                combinedDef += totaldef
                                            End If
                                        End If

                                        ' Subformations on the target hex itself are recorded as
                                        ' targets: Id is the subformation, Weight is quantity
                                        ' times type weight (pick odds), Data1 the quantity, Data2
                                        ' the unit and Data3 the type.
                                        If x = opChoiceVar And u = OpTType Then
                                            'this is the targeted hex 
                                            lossreport.Add(loss, thisMovement * game.Data.SFTypeObj(ToHDef).Weight, thisMovement, x5, ToHDef, 0, 0, False, False)
                                        End If

                                    Next

                                End If

                            Next
                        Next
                    Next

                    ' HQLevel keeps the unrandomised flak total for the report. The working value
                    ' becomes 33% plus 66% times a random 0 to 1.99, so about 0.33 to 1.64 times
                    ' the total.
                    HQLevel = combinedDef
                    combinedDef = CInt(combinedDef * 0.33) + CInt(combinedDef * 0.66 * DrawMod.RandyNumber.Next(0, 200) / 100)
                    combinedCost = 0

                    ' Flak is spent in rounds. Each round takes TotalFlakPts times the original
                    ' plane count off the pool and removes up to 40% of the remaining aircraft.
                    ' For example, flak 300, 5 flak points and 20 planes go 20, 12, 7, 4, so 16
                    ' are repelled. Each round subtracts a positive amount, so the loop ends.
                    If combinedDef > 0 And TotalFlakPts > 0 Then
                        loss = combinedDef
                        Do While loss > 0
                            modifier = 0
                            bonus = TotalFlakPts * weighTemp
                            ' When weighTemp has reached 0, bonus is 0 and this branch is taken,
                            ' which avoids dividing by zero below. When the remaining flak is less
                            ' than a full round against the surviving planes, the cut shrinks in
                            ' proportion.
                            If loss >= bonus Then
                                modifier = 50
                            Else
                                modifier = CInt(50 * loss / bonus)
                            End If

                            loss -= TotalFlakPts * TotalPlanes
                            weighTemp -= CInt(0.8 * weighTemp * modifier / 100)

                            If weighTemp < 0 Then weighTemp = 0
                        Loop

                    End If

                    combinedCost = TotalPlanes - weighTemp

                    ' Both reports quote the unrandomised flak total held in HQLevel, not the
                    ' randomised value that did the damage.
                    If combinedDef > 0 Then
                        RadarPaintAdd = HQLevel.ToString & " Flak Points managed to repel " & combinedCost.ToString & " of our " & TotalPlanes.ToString & " aircraft."
                        ResultReport = HQLevel.ToString & " Flak Pts repelled " & combinedCost.ToString & " of " & TotalPlanes.ToString & " aircraft."
                    Else
                        RadarPaintAdd = TotalPlanes.ToString & " aircraft participating."
                        ResultReport = TotalPlanes.ToString & " aircraft participating."
                    End If

                End If

                ' Column 14 is passed to the deploying helper but reset to 0 when the target
                ' airfield turns out usable. Columns 8 and 9 give the unit template, column 8
                ' first.
                If cardID = 4 Then 'build a drop trough ID
                    'string for unit drop ID
                    bonus = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 14)))
                    modifier = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 8)))
                    unitorder = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 9)))

                    If modifier > 0 Then
                        dropUnitID = modifier
                    ElseIf unitorder > 0 Then
                        dropUnitID = unitorder
                    End If

                    If dropUnitID > -1 Then
                        If weighTemp > 0 Then
                            ' The share of troops landed equals the surviving aircraft percentage:
                            ' 12 of 20 gives 60.
                            modifier = CInt(100 * weighTemp / TotalPlanes)
                            If ResultReport.Length > 0 Then
                                ResultReport &= ". "
                            End If

                            iloc = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Location
                            ToHDef = -1
                            minSupplyPerc = False
                            minFuelPerc = False

                            'first we check if it is an airbase for starters
                            If iloc > -1 Then
                                ToHDef = Me.game.Data.LocObj(iloc).Type
                                If Me.game.Data.LocTypeObj(ToHDef).IsAirfield = True Then
                                    minSupplyPerc = True
                                    storeNewDef = CInt(100 * Me.game.Data.LocObj(iloc).StructuralPts / Me.game.Data.LocTypeObj(ToHDef).StructuralPts)

                                    newStructPoints = 100 - storeNewDef
                                    If 0 > newStructPoints Then newStructPoints = 0

                                    If storeNewDef > 100 Then storeNewDef = 100

                                    If DrawMod.RandyNumber.Next(0, CInt(Me.game.Data.LocTypeObj(ToHDef).StructuralPts / 10)) < newStructPoints Then 'it is destroyed
                                        minSupplyPerc = False
                                        minFuelPerc = True
                                    Else
                                        bonus = 0
                                    End If
                                End If
                            End If

                            If minSupplyPerc = True Then
                                ResultReport = ResultReport & "Landed " & modifier.ToString & "% of troops on the Airfield."
                                resultAdd = "Landed " & modifier.ToString & " % of our troops on the Airfield."
                            ElseIf minFuelPerc = True Then
                                ResultReport = ResultReport & "We were not able to use Airfield. Airlift dropped " & modifier.ToString & "% of troops."
                                resultAdd = "We were not able to use Airfield. We managed to get " & modifier.ToString & " % of our troops to the jump site."
                            Else
                                ResultReport = ResultReport & "Airlift dropped " & modifier.ToString & "% of troops."
                                resultAdd = "We managed to get " & modifier.ToString & " % of our troops to the jump site."
                            End If

                            Me.game.EditObj.HisLossCounter = -1
                            Me.game.EditObj.HisDefBattleReport = Nothing
                            Me.game.Data.StepNr += 1
                            Me.game.EditObj.HisDefBattleReport = Nothing
                            Me.game.HandyFunctionsObj.HistoryAddHex(opChoiceVar, OpTType, 0, Me.game.Data.Turn, 4, -1, -1, Nothing, 14, ResultReport, -1, -1, False, "", "", -1)
                            ' The landing percentage goes to the helper together with column 14
                            ' (or 0), and the last argument is False, unlike the True passed by
                            ' cards 5 and 8.
                            variousCallHelper = Helper_ExecAddHistoricalUnit2(opChoiceVar, OpTType, Me.game.Data.HistoricalUnitObj(dropUnitID).ID, bonus, modifier, False)
                            If IsNothing(variousCallHelper) = True Then variousCallHelper = ""

                            If variousCallHelper.Length > 0 Then
                                resultAdd &= vbNewLine
                                resultAdd &= variousCallHelper
                            End If

                        End If
                    End If

                End If 'build a drop trough ID

                'AIR RECON CARD
                If cardID = 3 Then
                    ' Columns 13 to 15 give recon strength per aircraft, maximum distance and a
                    ' per-hex divider.
                    reconStrValue = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 13)))
                    reconStrRange = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 14)))
                    reconDivider = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 15)))

                    If weighTemp > 0 Then
                        reconMax = 0
                        reconHexes = 0

                        For x = StringX2 To TempY
                            For u = TempX To tempZ
                                startOff = Me.game.HandyFunctionsObj.Distance(opChoiceVar, OpTType, 0, x, u, 0, 5)
                                If startOff <= reconStrRange Then
                                    ' Recon at a hex is strength times surviving aircraft, divided
                                    ' by the divider once per hex of distance with rounding at
                                    ' each step. Strength 10, 8 aircraft and divider 2 give 80 at
                                    ' the target, 40 at distance 1 and 20 at distance 2. A divider
                                    ' below 1 means no reduction, and only hexes inside the scan
                                    ' box are reached whatever the range.
                                    modifier = reconStrValue * weighTemp
                                    If startOff > 0 Then
                                        'recon gets weaker with distance
                                        For x2 = 1 To startOff
                                            If reconDivider >= 1 Then
                                                modifier = CInt(modifier / reconDivider)
                                            End If
                                        Next
                                    End If

                                    If modifier > reconMax Then
                                        reconMax = modifier
                                    End If

                                    reconHexes += 1
                                    ' Recon is added both to the hex's maximum and to the current
                                    ' turn regime's points, and the highest value and number of
                                    ' hexes reached go into the reports.
                                    Me.game.Data.MapObj(0).HexObj(x, u).MaxRecon += modifier
                                    Me.game.Data.MapObj(0).HexObj(x, u).ReconPts(Me.game.Data.Turn) += modifier
                                End If
                            Next
                        Next

                        If ResultReport.Length > 0 Then
                            ResultReport &= ". "
                        End If

                        ResultReport = ResultReport & "Air Recon did upto " & reconMax.ToString & " recon on " & reconHexes.ToString & " hexes."
                        ReconReportAdd = "We managed to get up to " & reconMax.ToString & " Recon Points on " & reconHexes.ToString & " hexes."
                        Me.game.EditObj.HisLossCounter = -1
                        Me.game.EditObj.HisDefBattleReport = Nothing
                        Me.game.Data.StepNr += 1

                        Me.game.HandyFunctionsObj.HistoryAddHex(opChoiceVar, OpTType, 0, Me.game.Data.Turn, 4, -1, -1, Nothing, 14, ResultReport, -1, -1, False, "", "", -1)
                    End If
                End If

                'AIR SUPPLY CARD
                If cardID = 2 Then
                    ' Columns 13 and 14 are supply and fuel per surviving aircraft, and column 16
                    ' is passed through to the dispersal helper.
                    Dim vHexCounter As Integer = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 13)))
                    Dim vHexchoiceRange As Integer = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 14)))
                    Dim vHexchoiceModifier As Integer = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 16)))

                    'here we update
                    If weighTemp > 0 Then
                        modifier = 0
                        bonus = 0
                        modifier = vHexCounter * weighTemp
                        bonus = vHexchoiceRange * weighTemp

                        ToHDef = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Location
                        storeNewDef = -1

                        ' An airfield on the hex adds to delivery by its structure ratio. Types
                        ' with full structure 2000 or more add twice the ratio, and 1000 or more
                        ' add it once. For example, 50 supply on a 2000-point type at half
                        ' structure becomes 50 plus 50, so 100.
                        If ToHDef > -1 Then
                            storeNewDef = Me.game.Data.LocObj(ToHDef).Type

                            If Me.game.Data.LocTypeObj(storeNewDef).IsAirfield = True Then
                                mingroundper = CSng(Me.game.Data.LocObj(ToHDef).StructuralPts / Me.game.Data.LocTypeObj(storeNewDef).StructuralPts)
                                If Me.game.Data.LocTypeObj(storeNewDef).StructuralPts >= 2000 Then
                                    modifier += CInt(modifier * 2 * mingroundper)
                                    bonus += CInt(bonus * 2 * mingroundper)
                                ElseIf Me.game.Data.LocTypeObj(storeNewDef).StructuralPts >= 1000 Then
                                    modifier += CInt(modifier * 1 * mingroundper)
                                    bonus += CInt(bonus * 1 * mingroundper)
                                End If
                            End If
                        End If

                        If ResultReport.Length > 0 Then
                            ResultReport &= ". "
                        End If

                        ResultReport = ResultReport & "Air Supply delivered " & modifier.ToString & " supply and " & bonus.ToString & " fuel."

                        FinalResTextAdd = "We managed to get " & modifier.ToString & " Supplies and " & bonus.ToString & " Fuel to the Hex."
                        'note supply plus activation added to airsupply
                        variousCallHelper = Helper_ExecGiveSupplyDisperse2(opChoiceVar, OpTType, modifier, bonus, vHexchoiceModifier, "")
                        If IsNothing(variousCallHelper) = True Then variousCallHelper = ""
                        If variousCallHelper.Length > 0 Then
                            FinalResTextAdd &= vbNewLine
                            FinalResTextAdd &= variousCallHelper
                        End If
                        Me.game.EditObj.HisLossCounter = -1
                        Me.game.EditObj.HisDefBattleReport = Nothing
                        Me.game.Data.StepNr += 1

                        Me.game.HandyFunctionsObj.HistoryAddHex(opChoiceVar, OpTType, 0, Me.game.Data.Turn, 4, -1, -1, Nothing, 40, ResultReport, -1, -1, False, "", "", -1)

                    End If

                End If

                If cardID = 1 Then 'base bombardment

                    ' Card 1 columns: 13 is attack against other targets, 14 attack against
                    ' UnitGroup 3 to 5 (marked infantry below), 16 structural damage and 17
                    ' traffic damage per aircraft.
                    totaloff = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 13)))
                    infantryOff = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 14)))
                    structDam = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 16)))
                    trafficdam = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardSet_ListID).GetData(0, newslot, 17)))

                    ' The target terrain's HidePts is used as a percentage for the hit-avoidance
                    ' rolls and as a bonus to the suppression chance.
                    reconString = Me.game.Data.LandscapeTypeObj(Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).LandscapeType).HidePts

                    sortiesLeft = weighTemp

                    If sortiesLeft > 0 Then
                        'each sortie picks a target on the hex

                        Do While sortiesLeft > 0
                            sortiesLeft -= 1
                            iloc = lossreport.GetRandomSlotbasedOnWeightWithSeed(Me.game.Data.Round * (opChoiceVar * OpTType) + sortiesLeft)
                            If iloc > -1 Then
                                loss = lossreport.Id(iloc)
                                damFlakDone = lossreport.Data1(iloc)
                                u = lossreport.Data2(iloc)
                                x5 = lossreport.Data3(iloc)
                                ' extraDamRoad first holds the unit's stack percent, used in the
                                ' third avoidance roll, and is later reused for the morale roll.
                                extraDamRoad = Me.game.HandyFunctionsObj.GetStackPercent(u)

                                ' Hits are computed per mille: attack times 1000 over the target's
                                ' total hit points (quantity times HitPointsDef, at least 1),
                                ' capped at 1000. Attack 20 against 50 pieces of 2 hit points
                                ' gives 200, so floor(50×200/1000) = 10 hits.
                                totaldef = Me.game.Data.SFTypeObj(x5).HitPointsDef(TimeIndex) * damFlakDone
                                If totaldef < 1 Then totaldef = 1
                                'damage calculation

                                If Me.game.Data.SFTypeObj(x5).UnitGroup >= 3 And Me.game.Data.SFTypeObj(x5).UnitGroup <= 5 Then
                                    'if infantry
                                    combinedCost = CInt((1000 * infantryOff) / totaldef)
                                Else
                                    'if other thing
                                    combinedCost = CInt((1000 * totaloff) / totaldef)
                                End If

                                If combinedCost > 1000 Then combinedCost = 1000

                                bonus = CInt(Math.Floor(damFlakDone * combinedCost / 1000))

                                ' If the hits floor to 0, one hit may still land, with a chance of
                                ' roughly the per-mille value times quantity over 1000.
                                If combinedCost > 0 And bonus = 0 Then
                                    If DrawMod.RandyNumber.Next(0, 1000) <= combinedCost * damFlakDone Then
                                        bonus += 1
                                    End If
                                End If

                                If bonus > 0 Then 'checks if there are means to do damage

                                    ' Hits never exceed the subformation's current quantity.
                                    If bonus > Me.game.Data.SFObj(loss).Qty Then
                                        bonus = Me.game.Data.SFObj(loss).Qty
                                    End If

                                    CounterID = 0

                                    ' Each hit can be avoided by either of two hiding rolls
                                    ' against HidePts, by a roll scaled by RuleVar(30) and
                                    ' compared with the stack percent, or by a flat 10%. CounterID
                                    ' counts the avoided hits.
                                    For x2 = 1 To bonus
                                        If DrawMod.RandyNumber.Next(0, 100) < reconString Then
                                            CounterID += 1
                                        ElseIf DrawMod.RandyNumber.Next(0, 100) < reconString Then
                                            CounterID += 1
                                        ElseIf (DrawMod.RandyNumber.Next(0, 100) / 100 * Me.game.Data.RuleVar(30)) - CInt(Me.game.Data.RuleVar(30) / 2) > extraDamRoad Then
                                            CounterID += 1
                                        ElseIf DrawMod.RandyNumber.Next(0, 100) < 10 Then
                                            CounterID += 1
                                        End If
                                    Next

                                    If bonus > 0 Then
                                        ' Readiness and morale damage use the hits minus half the
                                        ' avoided ones, as per mille of quantity. Readiness may
                                        ' drop to 80% and morale to 90%, each only after a roll
                                        ' below the current value and a second roll below that
                                        ' per-mille figure.
                                        storeNewDef = bonus - CInt(Math.Floor(CounterID / 2))
                                        HQrange = CInt(1000 * storeNewDef / Me.game.Data.SFObj(loss).Qty)
                                        extraDamRoad = CInt(1000 * storeNewDef / Me.game.Data.SFObj(loss).Qty)

                                        If DrawMod.RandyNumber.Next(3, 100) < Me.game.Data.SFObj(loss).Rdn Then
                                            If HQrange > DrawMod.RandyNumber.Next(0, 1000) Then
                                                Me.game.Data.SFObj(loss).Rdn = CInt(Math.Ceiling(Me.game.Data.SFObj(loss).Rdn * 0.8))
                                            End If
                                        End If

                                        If DrawMod.RandyNumber.Next(1, 100) < Me.game.Data.SFObj(loss).Mor Then
                                            If extraDamRoad > DrawMod.RandyNumber.Next(0, 1000) Then
                                                Me.game.Data.SFObj(loss).Mor = CInt(Math.Ceiling(Me.game.Data.SFObj(loss).Mor * 0.9))
                                            End If
                                        End If

                                    End If

                                    'check how many targets fall
                                    bonus = bonus - CounterID

                                    If bonus > 0 Then
                                        modifier = Me.game.Data.SFObj(loss).Xp
                                        modifier += 15
                                        If modifier > 60 Then modifier = 60
                                        modifier += CInt(reconString / 3)
                                        If modifier > 80 Then modifier = 80

                                        If DrawMod.RandyNumber.Next(0, 100) < modifier Then
                                            lossreport.Data1(iloc) -= bonus
                                            lossreport.Weight(iloc) -= bonus * Me.game.Data.SFTypeObj(x5).Weight
                                            lossreport.Data4(iloc) += bonus
                                        Else
                                            'destroy the units and add them to kills
                                            newlosses.AddWeight(x5, bonus, 0, 0, 0, 0, 0, True, False, False)
                                            lossreport.Data1(iloc) -= bonus
                                            lossreport.Weight(iloc) -= bonus * Me.game.Data.SFTypeObj(x5).Weight
                                            Me.game.Data.SFObj(loss).Qty -= bonus
                                            Me.game.Data.RegimeObj(Me.game.Data.Turn).SKills(x5, Me.game.Data.Round) += bonus
                                            Me.game.Data.RegimeObj(Me.game.Data.UnitObj(u).Regime).SLoss(x5, Me.game.Data.Round) += bonus
                                        End If

                                    End If

                                End If

                            End If
                        Loop

                        ' Suppressed pieces return to the survivor count once all sorties are
                        ' done.
                        For i = 0 To lossreport.Counter
                            lossreport.Data1(i) += lossreport.Data4(i)
                            lossreport.Data4(i) = 0
                        Next

                        ' Re-weighting by subformation Id and sorting lets the removal loop walk
                        ' slots from the last down, removing every subformation whose quantity
                        ' reached 0.
                        For i = 0 To lossreport.Counter
                            lossreport.Weight(i) = lossreport.Id(i)
                        Next

                        lossreport.SortHighSpeed()

                        For i = lossreport.Counter To 0 Step -1
                            loss = lossreport.Id(i)

                            If Me.game.Data.SFObj(loss).Qty < 1 Then
                                'remove unit
                                Me.game.Data.RemoveSF(loss)
                            End If
                        Next

                        ' When the rule variable names an existing list, the strike is logged
                        ' twice, once for the attacker and once for the hex owner, with round and
                        ' turn.
                        strikeLogListID = Me.game.HandyFunctionsObj.GetStringListByID(CInt(Me.game.Data.RuleVar(eInt.DynamicInterceptValues)))
                        If strikeLogListID > -1 Then
                            strikeDefRegime = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Regime
                            strikeAttRegime = Me.game.Data.Turn
                            Me.game.Data.StringListObj(strikeLogListID).AddRowWithData(strikeAttRegime.ToString, opChoiceVar.ToString, OpTType.ToString, "2", strikeAttRegime.ToString, strikeDefRegime.ToString, "1", Me.game.Data.Round.ToString, Me.game.Data.Turn.ToString, "Airstrike delivered", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            Me.game.Data.StringListObj(strikeLogListID).AddRowWithData(strikeDefRegime.ToString, opChoiceVar.ToString, OpTType.ToString, "2", strikeAttRegime.ToString, strikeDefRegime.ToString, "1", Me.game.Data.Round.ToString, Me.game.Data.Turn.ToString, "Suffered airstrike", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If

                    damCapDone = 0

                    ' Structural damage is column 16 times a random 0 to the surviving aircraft.
                    ' The hex owner's traffic layer 6 is read before and after
                    ' ExecDoStructuralDammage, and its rise counts as traffic points caused by
                    ' that damage.
                    If structDam > 0 And weighTemp > 0 Then
                        'dam to struc
                        storeNewDef = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Regime
                        ' The owner's LisPoints grid is recreated at map size and zeroed whenever
                        ' it is smaller than the map, so the indexing below stays in range.
                        If Me.game.Data.RegimeObj(storeNewDef).LisPoints.GetUpperBound(0) < Me.game.Data.MapObj(0).MapWidth _
                            Or Me.game.Data.RegimeObj(storeNewDef).LisPoints.GetUpperBound(1) < Me.game.Data.MapObj(0).MapHeight Then
                            ReDim Me.game.Data.RegimeObj(storeNewDef).LisPoints(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight, 6)
                            For x = 0 To Me.game.Data.MapObj(0).MapWidth
                                For y = 0 To Me.game.Data.MapObj(0).MapHeight
                                    For z = 0 To 6
                                        Me.game.Data.RegimeObj(storeNewDef).LisPoints(x, y, z) = 0
                                    Next
                                Next
                            Next
                        End If

                        tempLarge2 = Me.game.Data.RegimeObj(storeNewDef).LisPoints(opChoiceVar, OpTType, 6)

                        damageDone = structDam * DrawMod.RandyNumber.Next(0, weighTemp + 1)

                        ExecDoStructuralDammage(opChoiceVar, OpTType, damageDone, 0, "")

                        largeValue = Me.game.Data.RegimeObj(storeNewDef).LisPoints(opChoiceVar, OpTType, 6)

                        If largeValue > tempLarge2 Then
                            damCapDone = largeValue - tempLarge2
                            DestReport = "Air attack caused " & damageDone.ToString & " structural damage and " & damCapDone.ToString & " traffic points."
                            If ResultReport.Length > 0 Then
                                ResultReport &= ". "
                            End If
                            ResultReport = ResultReport & damageDone.ToString & " struc.dam + " & damCapDone.ToString & " traffic pts."
                        Else
                            DestReport = "Air attack caused " & damageDone.ToString & " structural damage."
                            If ResultReport.Length > 0 Then
                                ResultReport &= ". "
                            End If
                            ResultReport = ResultReport & damageDone.ToString & " struc. damage."
                        End If
                    End If

                    ' Traffic damage is column 17 times a random 0 to the surviving aircraft, less
                    ' the traffic already caused by structural damage, so the two are not counted
                    ' twice: 3×5 = 15 minus 4 gives 11.
                    If trafficdam > 0 And weighTemp > 0 Then
                        'dam to Lispoints
                        damageDone = trafficdam * DrawMod.RandyNumber.Next(0, weighTemp + 1)
                        damageDone -= damCapDone

                        If damageDone > 0 Then
                            'below the dammage to road or land hex is done
                            For iloc = 1 To 6
                                HexA = Me.game.HandyFunctionsObj.HexNeighbour(opChoiceVar, OpTType, 0, iloc)
                                If HexA.onmap = True Then
                                    If Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).RoadType(iloc - 1) > -1 Then
                                        Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).LISpoints(iloc - 1) += damageDone
                                    End If
                                End If
                            Next

                            ' The hex-wide amount goes to the owner regime's layer 6 when Product
                            ' is 6 or more and RuleVar(487) lies between 1 and 99; otherwise it
                            ' goes to the hex's own LISpoints(6).
                            If Me.game.Data.Product >= 6 And Me.game.Data.RuleVar(487) > 0 And Me.game.Data.RuleVar(487) < 100 Then
                                storeNewDef = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Regime
                                If storeNewDef > -1 Then
                                    If Me.game.Data.RegimeObj(storeNewDef).LisPoints.GetUpperBound(0) < Me.game.Data.MapObj(0).MapWidth _
                                        Or Me.game.Data.RegimeObj(storeNewDef).LisPoints.GetUpperBound(1) < Me.game.Data.MapObj(0).MapHeight Then
                                        ReDim Me.game.Data.RegimeObj(storeNewDef).LisPoints(Me.game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight, 6)
                                        For x = 0 To Me.game.Data.MapObj(0).MapWidth
                                            For y = 0 To Me.game.Data.MapObj(0).MapHeight
                                                For z = 0 To 6
                                                    Me.game.Data.RegimeObj(storeNewDef).LisPoints(x, y, z) = 0
                                                Next
                                            Next
                                        Next
                                    End If
                                    Me.game.Data.RegimeObj(storeNewDef).LisPoints(opChoiceVar, OpTType, 6) = Me.game.Data.RegimeObj(storeNewDef).LisPoints(opChoiceVar, OpTType, 6) + damageDone
                                End If
                            Else
                                Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).LISpoints(6) += damageDone
                            End If

                            damageReportAdd = "Air attack caused " & damageDone.ToString & " traffic points on enemy hex."

                            If ResultReport.Length > 0 Then
                                ResultReport &= ". "
                            End If
                            ResultReport = ResultReport & damageDone.ToString & " traffic pts increase."

                        End If
                    End If

                    Me.game.Data.StepNr += 1
                    battleNeighbours = New Neighbours
                    Me.game.EditObj.HisDefBattleReport = Nothing

                    Me.game.EditObj.HisLossCounter = -1

                    ' The history loss arrays restart with one slot and HisLossCounter at -1, so
                    ' the first entry lands at index 0. ReDim Preserve zero-fills each new slot,
                    ' so types without kills keep HisLossDEAD at 0.
                    Me.game.EditObj.HisLossAttacker = New Integer(0) {}
                    Me.game.EditObj.HisLossDEAD = New Integer(0) {}
                    Me.game.EditObj.HisLossOK = New Integer(0) {}
                    Me.game.EditObj.HisLossSFType = New Integer(0) {}
                    Me.game.EditObj.HisRegimeWon = -1
                    Me.game.EditObj.HisLossAttReg = Me.game.Data.Turn

                    Me.game.EditObj.HisLossDefReg = Me.game.Data.MapObj(0).HexObj(opChoiceVar, OpTType).Regime

                    ' Builds one entry per killed type. DEAD is the kill count, and OK sums the
                    ' survivors of that type across target slots. Those slots are removed so they
                    ' are not listed again.
                    For i = 0 To newlosses.Counter

                        Me.game.EditObj.HisLossCounter += 1
                        ReDim Preserve Me.game.EditObj.HisLossAttacker(Me.game.EditObj.HisLossCounter)
                        ReDim Preserve Me.game.EditObj.HisLossDEAD(Me.game.EditObj.HisLossCounter)
                        ReDim Preserve Me.game.EditObj.HisLossOK(Me.game.EditObj.HisLossCounter)
                        ReDim Preserve Me.game.EditObj.HisLossSFType(Me.game.EditObj.HisLossCounter)
                        Me.game.EditObj.HisLossAttacker(Me.game.EditObj.HisLossCounter) = 0
                        Me.game.EditObj.HisLossSFType(Me.game.EditObj.HisLossCounter) = newlosses.Id(i)
                        Me.game.EditObj.HisLossDEAD(Me.game.EditObj.HisLossCounter) = newlosses.Weight(i)
                        CounterID = 0
                        For loss = lossreport.Counter To 0 Step -1
                            If lossreport.Data3(loss) = newlosses.Id(i) Then
                                If lossreport.Data1(loss) > 0 Then
                                    CounterID += lossreport.Data1(loss) 'adds the slot...
                                    lossreport.RemoveNr(loss) 'removes slot...
                                Else
                                    'destroyed here...
                                    lossreport.RemoveNr(loss)
                                End If
                            End If
                        Next
                        Me.game.EditObj.HisLossOK(Me.game.EditObj.HisLossCounter) = CounterID
                    Next

                    ' Remaining slots are grouped by type into one entry each, with OK as the
                    ' summed survivors. Matching later slots are removed while scanning backwards,
                    ' so index i stays valid.
                    i = 0
                    Do While i <= lossreport.Counter

                        Me.game.EditObj.HisLossCounter += 1
                        ReDim Preserve Me.game.EditObj.HisLossAttacker(Me.game.EditObj.HisLossCounter)
                        ReDim Preserve Me.game.EditObj.HisLossDEAD(Me.game.EditObj.HisLossCounter)
                        ReDim Preserve Me.game.EditObj.HisLossOK(Me.game.EditObj.HisLossCounter)
                        ReDim Preserve Me.game.EditObj.HisLossSFType(Me.game.EditObj.HisLossCounter)
                        Me.game.EditObj.HisLossAttacker(Me.game.EditObj.HisLossCounter) = 0
                        Me.game.EditObj.HisLossSFType(Me.game.EditObj.HisLossCounter) = lossreport.Data3(i)
                        CounterID = lossreport.Data1(i)

                        For loss = lossreport.Counter To i + 1 Step -1
                            If lossreport.Data3(loss) = lossreport.Data3(i) Then
                                CounterID += lossreport.Data1(loss) 'adds the slot...
                                lossreport.RemoveNr(loss) 'removes slot...
                            End If
                        Next
                        Me.game.EditObj.HisLossOK(Me.game.EditObj.HisLossCounter) = CounterID
                        i += 1
                    Loop

                    Me.game.HandyFunctionsObj.HistoryAddHex(opChoiceVar, OpTType, 0, Me.game.Data.Turn, 4, -1, -1, battleNeighbours, 14, ResultReport, -1, -1, False, "", "", -1)

                    PreResultReport = ""
                End If
            Else 'not successful

                ' Reached when no aircraft are left after weather. The weather text is posted
                ' alone, the resource cost is refunded, and the slot is handed to
                ' ExecHardcodedDC_OperationalCard_Assign with the literal library name
                ' vr_operational. The method then returns before the generic report.
                PreResultReport = VRWeather_ReportSuccessAdd
                ExecSetMessageNameAndGroup("", 0, 1, 0, "")
                GenericAddMessage(Me.game.Data.Turn, -1, -1, -1, PreResultReport, False)
                'return the spent resource points
                Me.game.Data.RegimeObj(Me.game.Data.Turn).ResPts += ResourcePtsSpend
                ExecHardcodedDC_OperationalCard_Assign("vr_operational", newslot)
                Exit Sub

            End If 'end if weatheradd above

        End If

        '***************
        'generic for all spent cards
        PreResultReport = ""
        ' Everything gathered above is rebuilt into one message from here, and both strings
        ' restart empty. The airstrike ResultReport text already written to history is therefore
        ' not repeated in the message.
        ResultReport = ""
        Dim SecondaryResAdd As String = ""
        Dim EventPictureToChange As Integer = -1
        Dim SoundHeader2 As String = ""
        Dim primaryReportAdd As String
        Dim secReportAdd As String
        Dim VariableReportOperationCallAdd As String
        Dim VariableReportOutcomeCallAdd As String
        Dim VariableReportExtraToHexAdd As String
        Dim SoundFileToPlayAdd As String

        ' Rows of the cards list are matched on column 0 against the slot number, not the card
        ' type. cardID is reused as the row key here, so it no longer holds the type after this
        ' loop.
        For i = 0 To Me.game.Data.StringListObj(vr_operationalCardsListID).Length
            cardID = CInt(Val(Me.game.Data.StringListObj(vr_operationalCardsListID).Data(i, 0)))
            If cardID = newslot Then
                primaryReportAdd = Me.game.Data.StringListObj(vr_operationalCardsListID).Data(i, 1)
                secReportAdd = Me.game.Data.StringListObj(vr_operationalCardsListID).Data(i, 2)
                VariableReportOperationCallAdd = Me.game.Data.StringListObj(vr_operationalCardsListID).Data(i, 3)
                VariableReportOutcomeCallAdd = Me.game.Data.StringListObj(vr_operationalCardsListID).Data(i, 4)
                VariableReportExtraToHexAdd = Me.game.Data.StringListObj(vr_operationalCardsListID).Data(i, 5)
                SoundFileToPlayAdd = Me.game.Data.StringListObj(vr_operationalCardsListID).Data(i, 6)

                CounterID = 1

                ' A column-1 logic string longer than one character must evaluate to 1 through
                ' CheckLogicStringStart for the row to apply; otherwise the row applies
                ' unconditionally. Column 2 is then run through ExecSetLogic.
                If primaryReportAdd.Length > 1 Then
                    CounterID = CheckLogicStringStart(Me.game.Data.StringListObj(vr_logic_start_func_ListID).ID, Me.game.Data.StringListObj(vr_logic_list_func_ListID).ID, primaryReportAdd, 0, Nothing)
                End If

                If CounterID = 1 Then

                    If secReportAdd.Length > 1 Then
                        ExecSetLogic(Me.game.Data.StringListObj(vr_logic_start_func_ListID).ID, Me.game.Data.StringListObj(vr_logic_list_func_ListID).ID, secReportAdd, 0, "")
                    End If

                    If VariableReportOperationCallAdd.Length > 1 Then
                        If ResultReport.Length > 0 Then
                            ResultReport &= vbNewLine
                        End If

                        ResultReport &= VariableReportOperationCallAdd
                    End If

                    If VariableReportOutcomeCallAdd.Length > 1 Then

                        If SecondaryResAdd.Length > 0 Then
                            SecondaryResAdd &= vbNewLine
                        End If

                        SecondaryResAdd &= VariableReportOutcomeCallAdd
                    End If

                    ' Column 5, when it is a positive number, replaces the event picture, and
                    ' column 6 replaces the sound file. With several matching rows, the last one
                    ' wins.
                    If VariableReportExtraToHexAdd.Length > 0 AndAlso CInt(Val(VariableReportExtraToHexAdd)) > 0 Then
                        EventPictureToChange = CInt(Val(VariableReportExtraToHexAdd))
                    End If

                    If SoundFileToPlayAdd.Length > 1 Then
                        SoundHeader2 = SoundFileToPlayAdd
                    End If

                End If

            End If

        Next

        If EventPictureToChange > -1 Then
            ChangeEventPic = EventPictureToChange
        End If

        If Me.game.Data.SubProduct >= 1 Then
            ChangeEventPic = -1
        End If

        If SoundHeader2.Length > 1 Then
            soundfile = SoundHeader2
        End If

        ' The message is assembled in this order, each part on its own line: row texts, weather
        ' text, flak text, recon text, result text, final text, structural report, bridge report,
        ' traffic damage, destroyed list and secondary row texts.
        If ResultReport.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= ResultReport
        End If

        If VRWeather_ReportSuccessAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= VRWeather_ReportSuccessAdd
        End If

        If RadarPaintAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= RadarPaintAdd
        End If

        If ReconReportAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= ReconReportAdd
        End If

        If resultAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= resultAdd
        End If

        If FinalResTextAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= FinalResTextAdd
        End If

        If DestReport.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= DestReport
        End If

        If BridgeReportAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= BridgeReportAdd
        End If

        If damageReportAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= damageReportAdd
        End If

        Dim newID As Integer
        If Not IsNothing(newlosses) Then
            If newlosses.Counter > -1 Then
                PreResultReport &= vbNewLine
                PreResultReport &= "Destroyed: "
                For newID = 0 To newlosses.Counter
                    If newID > 0 And newlosses.Counter <> newID Then
                        PreResultReport &= ", "
                    End If

                    If newID > 0 And newlosses.Counter = newID Then
                        PreResultReport &= " and "
                    End If

                    ' Destroyed entries are joined as "A, B and C", and the count shown is the
                    ' killed quantity times the type's Ratio: 3 killed of Ratio 10 shows 30x.
                    PreResultReport &= (newlosses.Weight(newID) * Me.game.Data.SFTypeObj(newlosses.Id(newID)).Ratio).ToString & "x " & Me.game.Data.SFTypeObj(newlosses.Id(newID)).Name
                Next
                PreResultReport &= "."

            End If
        End If

        If SecondaryResAdd.Length > 0 Then
            If PreResultReport.Length > 0 Then
                PreResultReport &= vbNewLine
            End If
            PreResultReport &= SecondaryResAdd
        End If

        ' Sound plays only when sound is on and the file name has more than one character, taken
        ' from the sound folder under AppPath.
        If Me.game.EditObj.SoundOn And soundfile.Length > 1 Then
            SoundMod.PlayAWave(Me.game.AppPath & "sound/" & soundfile, Me.game.EditObj, False, 0)
        End If

        ExecSetMessageNameAndGroup("", 0, 1, 0, "")

        ' The single message carries the turn regime, the chosen event picture (-1 when
        ' suppressed) and the assembled report.
        GenericAddMessage(Me.game.Data.Turn, -1, -1, ChangeEventPic, PreResultReport, False)

    End Sub

End Class
