' Keeps a sand AI state that can be saved and reloaded, and moves subordinate units between the
' AI's unit areas under each headquarters. Serialization writes the two SandStateClass objects and
' the run flag only when active is set. The game, data, map and ai fields are not stored; Init
' fills them from the global TGame, so a reloaded or placeholder object has them as Nothing until
' Init runs. higherHQassignments reads the areas in sandState and finds the headquarters among
' their units. For each HQ it compares the subordinate power each related area holds with a share
' set by area priorities, then moves the best-fitting unit to the area that falls shortest,
' updating both the area lists and the unit's sandAIGroup.
Imports System.Runtime.Serialization
<Serializable()>
Partial Public Class SandAIClass
    Implements ISerializable

    ''' <summary>
    ''' Gates serialization: when False, only this flag is written and read back, so both states and
    ''' didRun are left out of the stream.
    ''' </summary>
    Public active As Boolean = False
    Public sandState As SandStateClass
    Public subFrontState As SandStateClass
    Public ai As DC2AIClass
    Public data As DataClass
    Public map As MapClass

    Public debug As Boolean = False
    Public game As GameClass

    ''' <summary>
    ''' Saved and restored with the states; a stream that has no readable entry for it loads as
    ''' False.
    ''' </summary>
    Public didRun As Boolean = False

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, _
            ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("active", active)
        If active Then
            info.AddValue("sandState", sandState)
            ' An empty SandStateClass is made here, so the stream always holds a subFrontState
            ' entry when active is True.
            If IsNothing(subFrontState) Then
                subFrontState = New SandStateClass
            End If
            info.AddValue("subFrontState", subFrontState)
            info.AddValue("didRun", didRun)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds only the saved fields; game, data, map and ai stay Nothing until Init is called.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, _
        ByVal context As StreamingContext)
        active = info.GetBoolean("active")
        If active Then
            sandState = New SandStateClass
            sandState = info.GetValue("sandState", sandState.GetType)
            ' If the entry cannot be read, the exception is swallowed and subFrontState keeps the
            ' fresh empty instance made just before.
            Try
                subFrontState = New SandStateClass
                subFrontState = info.GetValue("subFrontState", subFrontState.GetType)
            Catch ex As Exception

            End Try

            ' A failed read leaves didRun False instead of aborting the whole load.
            Try
                didRun = info.GetBoolean("didRun")
            Catch ex As Exception
                didRun = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks the object active and binds it to the current game through Init.
    ''' </summary>
    Sub New(ByRef tai As DC2AIClass)
        active = True
        Init()
    End Sub

    ''' <summary>
    ''' With placeholderOnly True the object is active but Init is skipped, so the game-bound fields
    ''' stay Nothing.
    ''' </summary>
    Sub New(placeholderOnly As Boolean)
        active = True
        If placeholderOnly = True Then
        Else
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Binds to the global TGame and its first map. A DC2AIClass is created only if the game has
    ''' none yet, so every caller shares the same instance.
    ''' </summary>
    Sub Init()
        game = TGame
        data = game.Data
        map = game.Data.MapObj(0)
        If IsNothing(TGame.DC2AIObj) Then
            TGame.DC2AIObj = New DC2AIClass(TGame)
        End If
        ai = TGame.DC2AIObj
    End Sub


    ''' <summary>
    ''' Uses sandState's areas and the current game data. Area levels 9 down to 6 are handled in
    ''' that order, so units moved for a higher-level area already count when lower levels are
    ''' handled.
    ''' </summary>
    Sub higherHQassignments()
        Dim i As Integer = map.MapWidth
        Dim j As Integer = map.MapHeight

        Dim sl As New SimpleList

        ' Counters are last indexes, so both loops include the final entry.
        For c As Integer = 0 To sandState.sandAreaCounter
            Dim SA As SandAreaClass = sandState.sandArea(c)
            For p As Integer = 0 To SA.unitCounter
                Dim historicalID As Integer = SA.unitListHisID(p)
                Dim historicalSubPart As Integer = SA.unitListHisSubPart(p)
                ' A unit entry is resolved in two steps: its historical ID gives a historical unit
                ' index, and that index plus the sub part gives a live unit index. The result is
                ' -1 when the unit no longer exists, and such entries are skipped.
                Dim historicalUnitID As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(historicalID)
                Dim unitID As Integer = game.HandyFunctionsObj.GetUnitByHistorical(historicalUnitID, historicalSubPart)
                If unitID > -1 Then
                    If game.Data.UnitObj(unitID).IsHQ = True Then
                        ' Each HQ entry is weighted by its historical Type, and Data1 holds the id
                        ' of the area that lists it.
                        sl.Add(unitID, game.Data.HistoricalUnitObj(historicalUnitID).Type, SA.id, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next
        Next

        ' Entries are sorted by that Type weight before the level passes run.
        sl.ReverseSortHighSpeed(False)

        Dim lvl As Integer
        For lvl = 9 To 6 Step -1
            Dim runs As Integer
            ' Each run moves at most one unit, so an HQ can give up or receive up to two units per
            ' level.
            For runs = 1 To 2
                For c = 0 To sl.Counter
                    Dim uid As Integer = sl.Id(c)
                    Dim area As SandAreaClass = sandState.FindArea(sl.Data1(c))
                    If IsNothing(area) = False Then
                        If area.level = lvl Then
                            Dim escortHQs As New SimpleList
                            Dim shsl As New SimpleList 'sub hq subs list
                            Dim hst As Integer = 0
                            For s = 0 To game.Data.UnitCounter
                                ' Only live units of the side whose turn it is, that sit in some
                                ' area and answer directly to this HQ as non-HQ units, are
                                ' counted.
                                If game.Data.UnitObj(s).PreDef = -1 And game.Data.UnitObj(s).Regime = game.Data.Turn Then
                                    If game.Data.UnitObj(s).sandAIGroup > -1 Then
                                        If game.Data.UnitObj(s).HQ = uid And game.Data.UnitObj(s).IsHQ = False Then
                                            Dim areaCur As SandAreaClass = sandState.FindArea(game.Data.UnitObj(s).sandAIGroup)
                                            Dim isInArea As Boolean = False
                                            Dim isInSubArea As Boolean = False
                                            Dim isOther As Boolean = False
                                            If IsNothing(areaCur) = True Then
                                                isOther = True
                                            Else
                                                ' A unit counts as in-area when its area is listed
                                                ' for this HQ, and as sub-area when it is listed for
                                                ' an HQ in this HQ's chain. Its power is added to
                                                ' escortHQs under that area id, and a unit in no
                                                ' such area counts as other.
                                                For q = 0 To sl.Counter
                                                    If sl.Data1(q) = areaCur.id Then
                                                        If sl.Id(q) = uid Then
                                                            isInArea = True
                                                            escortHQs.AddWeight(sl.Data1(q), game.Data.UnitObj(s).TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False, False)
                                                        ElseIf game.HandyFunctionsObj.IsUnitInHQChain(sl.Id(q), uid) = True Then
                                                            isInSubArea = True
                                                            escortHQs.AddWeight(sl.Data1(q), game.Data.UnitObj(s).TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False, False)
                                                        End If
                                                    End If
                                                Next
                                                If isInArea = False And isInSubArea = False Then
                                                    isOther = True
                                                End If
                                            End If
                                            ' shsl keeps each subordinate with its power and a
                                            ' category (1 in-area, 2 sub-area, 3 other), and hst
                                            ' sums the power of all of them.
                                            If isInArea = True Then
                                                shsl.Add(s, game.Data.UnitObj(s).TempUnitPowerAbs, 1, 0, 0, 0, 0, True, False)
                                                hst += game.Data.UnitObj(s).TempUnitPowerAbs
                                            ElseIf isInSubArea = True Then
                                                shsl.Add(s, game.Data.UnitObj(s).TempUnitPowerAbs, 2, 0, 0, 0, 0, True, False)
                                                hst += game.Data.UnitObj(s).TempUnitPowerAbs
                                            ElseIf isOther = True Then
                                                shsl.Add(s, game.Data.UnitObj(s).TempUnitPowerAbs, 3, 0, 0, 0, 0, True, False)
                                                hst += game.Data.UnitObj(s).TempUnitPowerAbs
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            Dim unList As New SimpleList
                            For r = 0 To sl.Counter
                                ' HQs with Type 5 or below in this HQ's chain add their area with
                                ' its priority as weight.
                                If sl.Weight(r) <= 5 Then
                                    Dim huid As Integer = sl.Id(r)
                                    If game.HandyFunctionsObj.IsUnitInHQChain(huid, uid) = True Then
                                        Dim hSA As SandAreaClass = sandState.FindArea(game.Data.UnitObj(huid).sandAIGroup)
                                        If IsNothing(hSA) = False Then
                                            ' A priority of 0 is stored back as 100, so that area
                                            ' keeps that value in later passes.
                                            If hSA.priority = 0 Then hSA.priority = 100
                                            unList.AddWeight(hSA.id, hSA.priority, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    End If
                                End If
                            Next

                            ' Because Counter is the last index, four or more subordinates give
                            ' this HQ's own area weight 100, three give 50, two give 25, and one
                            ' or none give 0.
                            If shsl.Counter > 2 Then
                                unList.AddWeight(area.id, 100, 0, 0, 0, 0, 0, True, False, False)
                            ElseIf shsl.Counter > 1 Then
                                unList.AddWeight(area.id, 50, 0, 0, 0, 0, 0, True, False, False)
                            ElseIf shsl.Counter > 0 Then
                                unList.AddWeight(area.id, 25, 0, 0, 0, 0, 0, True, False, False)
                            Else
                                unList.AddWeight(area.id, 0, 0, 0, 0, 0, 0, True, False, False)
                            End If

                            Dim unListPCT As SimpleList = unList.Clone
                            Dim eHQsPCT As SimpleList = escortHQs.Clone
                            unListPCT.PercentifyReal1000s()
                            eHQsPCT.PercentifyReal1000s()

                            ' Target power per area is share times hst divided by 1000. For
                            ' example, weights 100 and 50 become 667 and 333, and with hst 900 the
                            ' targets are 600 and 300.
                            Dim ehqSTR As SimpleList = unListPCT.Clone
                            ehqSTR.MultiplyWeight(hst)
                            ehqSTR.DivideWeight(1000)

                            Dim highS As Integer = 0
                            Dim highArandID As Integer = -1
                            Dim highD As Integer = 0
                            Dim highDArandID As Integer = -1
                            ' highS tracks the largest shortfall (target minus held power) and
                            ' highD the largest surplus. Both start at 0, so only positive gaps
                            ' are picked, and areas missing from escortHQs are looked up with a
                            ' default of -1.
                            For r = 0 To unListPCT.Counter
                                Dim areaID As Integer = unListPCT.Id(r)
                                Dim ns As Integer = ehqSTR.FindWeight(areaID, -1, -1, -1, -1, -1)
                                Dim s As Integer = escortHQs.FindWeight(areaID, -1, -1, -1, -1, -1)
                                Dim d As Integer = ns - s
                                If d > highS Then
                                    highS = d
                                    highArandID = areaID
                                End If
                                d = s - ns
                                If d > highD Then
                                    highD = d
                                    highDArandID = areaID
                                End If
                            Next

                            Dim bestUID As Integer = -1
                            Dim bestDist As Integer = 999999
                            ' A move happens only if some area id above 0 is short. If no area has
                            ' a surplus, this HQ's own area is taken as the source.
                            If highArandID > 0 Then
                                If highDArandID = -1 Then highDArandID = area.id

                                For t = 0 To shsl.Counter
                                    Dim subUnitID As Integer = shsl.Id(t)
                                    Dim w As Integer = shsl.Weight(t)
                                    Dim dist As Integer = 9999999
                                    ' Category 3 units score their power gap to the shortfall
                                    ' divided by 10, so they are strongly preferred. For example,
                                    ' with highS 300, a category 3 unit of 250 scores 5, while any
                                    ' other unit of 320 scores 20.
                                    If shsl.Data1(t) = 3 Then
                                        dist = Math.Abs(highS - game.Data.UnitObj(subUnitID).TempUnitPowerAbs)
                                        dist = dist / 10
                                    ElseIf highArandID > 0 And highDArandID > 0 And highArandID <> highDArandID Then
                                        ' Other units are scored only when source and target
                                        ' differ, and then only if the unit's power is below 80%
                                        ' of the surplus or the source area has no share.
                                        ' Otherwise they keep 9999999, which is above the starting
                                        ' bestDist, so they can never win.
                                        If (w < highD * 0.8) Or unListPCT.FindWeight(highDArandID, -1, -1, -1, -1, -1) <= 0 Then
                                            dist = Math.Abs(highS - game.Data.UnitObj(subUnitID).TempUnitPowerAbs)
                                        End If
                                    End If
                                    If dist < bestDist Then
                                        bestDist = dist
                                        bestUID = subUnitID
                                    End If
                                Next

                            End If

                            ' The lowest score wins, and ties keep the earlier shsl entry.
                            If bestUID > -1 Then
                                Dim areaOne As SandAreaClass = sandState.FindArea(highArandID)
                                Dim areaTwo As SandAreaClass = sandState.FindArea(game.Data.UnitObj(bestUID).sandAIGroup)
                                ' The unit is taken from the area that currently holds it and added
                                ' to the short one. sandAIGroup is updated too, so later HQs and the
                                ' second run see the move.
                                If IsNothing(areaTwo) = False Then
                                    areaTwo.removeUnr(game.Data.HistoricalUnitObj(game.Data.UnitObj(bestUID).Historical).ID, game.Data.UnitObj(bestUID).HistoricalSubPart)
                                End If
                                areaOne.AddUnit(game.Data.HistoricalUnitObj(game.Data.UnitObj(bestUID).Historical).ID, game.Data.UnitObj(bestUID).HistoricalSubPart)
                                game.Data.UnitObj(bestUID).sandAIGroup = areaOne.id
                            End If

                        End If
                    End If
                Next
            Next
        Next
    End Sub

End Class
