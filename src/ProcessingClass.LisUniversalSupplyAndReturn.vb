' Moves requested items between locations and the HQs that serve them, and picks single subforces
' of a unit for reinforcement or return. LIS_UniversalSupplyAndReturn runs in mode 1, where items
' flow from locations to their HQ (entered through LIS_LocationReturns), or mode 2, where items
' flow from the HQ to its locations. Unless freeOfCost is set, each move spends logistics points
' on the trajectory between location and HQ. Points and requests are released in rising percentage
' rounds, so an HQ's budget is spread across its locations rather than spent on the first one in
' full. Each location's tempHandledItems records what it has moved so far, and the growth of the
' HQ hex's LIShistory(6) records what the HQ has spent. The two LIS_Get functions scan one unit's
' subforces, filter them by reinforcement type and a rule table keyed by subforce type and regime,
' and return one weighted random pick or -1.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Collections.Generic

Partial Public Class ProcessingClass


 ''' <summary>
 ''' Returns the SF number of one subforce of unit shqNr whose reinforcement type equals reinfType
 ''' and whose people fit ppl, or -1 when none qualifies. A subforce also has to pass its rule-table
 ''' code, either through the quality flags or because ppl is in the lead tv1 band. Each candidate
 ''' gets a random weight from 0 to ten times its Qty (a stack of 3 draws 0..30), and the entry the
 ''' reverse sort leaves at index 0 is returned.
 ''' </summary>
 Public Function LIS_GetSHQSFObjNr(ByVal shqNr As Integer, ByVal quality2 As Boolean, ByVal quality3 As Boolean, ByVal quality4 As Boolean, ByVal quality5 As Boolean, ByVal reinfType As Integer, ByVal ppl As Integer)

        Dim Rp As Integer
        Dim AllowAccess As Boolean
        Dim rList As New SimpleList
        Dim ShqRules, SFnr, sftype, sfQty, CurReinf, people, regime As Integer
        Dim tempSl As New SimpleList
        Dim reinfid, Weight As Integer

        'Find out if accessready-code is used
        ShqRules = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(412)))
        regime = game.Data.RegimeObj(game.Data.UnitObj(shqNr).Regime).id

        ' The upper bound is SFCount itself, so SFList is read from index 0 through SFCount
        ' inclusive.
        For QQ As Integer = 0 To game.Data.UnitObj(shqNr).SFCount
            SFnr = game.Data.UnitObj(shqNr).SFList(QQ)
            sftype = game.Data.SFObj(SFnr).Type
            sfQty = game.Data.SFObj(SFnr).Qty
            CurReinf = game.Data.SFTypeObj(sftype).ReinforcementType
            people = game.Data.SFObj(SFnr).People

            Dim pplIsLead As Boolean = False
            Dim PplMatchForReinf As Boolean = False

            ' VB's And binds tighter than Or, so the bracket is true when both tv1 values lie in
            ' 1..8 or both lie in 11..18. Together with equal tv0, that makes the subforce's
            ' people eligible. Example: tv1 values 3 and 12 sit in different bands and fail.
            If game.Data.PeopleObj(people).tv0 = game.Data.PeopleObj(ppl).tv0 AndAlso _
                            (game.Data.PeopleObj(people).tv1 > 0 And game.Data.PeopleObj(ppl).tv1 > 0 And _
                            game.Data.PeopleObj(people).tv1 < 9 And game.Data.PeopleObj(ppl).tv1 < 9 Or _
                            game.Data.PeopleObj(people).tv1 > 10 And game.Data.PeopleObj(ppl).tv1 > 10 And _
                            game.Data.PeopleObj(people).tv1 < 19 And game.Data.PeopleObj(ppl).tv1 < 19) Then

                PplMatchForReinf = True
            End If

            'add Robotic units
            If InStr(game.Data.PeopleObj(people).Name.ToLower, "robotic") > 0 AndAlso _
                            (game.Data.PeopleObj(people).tv1 > 0 And game.Data.PeopleObj(ppl).tv1 > 0 And _
                            game.Data.PeopleObj(people).tv1 < 9 And game.Data.PeopleObj(ppl).tv1 < 9 Or _
                            game.Data.PeopleObj(people).tv1 > 10 And game.Data.PeopleObj(ppl).tv1 > 10 And _
                            game.Data.PeopleObj(people).tv1 < 19 And game.Data.PeopleObj(ppl).tv1 < 19) Then

                ' People whose name contains "robotic" (matched in lower case) skip the tv0
                ' comparison but still need the same tv1 band match.
                PplMatchForReinf = True
            End If

            ' ppl counts as lead when its tv1 is in 11..18; this only matters for rule code Rp = 1
            ' below.
            If game.Data.PeopleObj(ppl).tv1 > 10 And game.Data.PeopleObj(ppl).tv1 < 19 Then
                pplIsLead = True
            End If

            If PplMatchForReinf Then
                ' ArmyCommanderAllow is never set True here, so only the reinfType match opens the
                ' block, and the tenfold weight range at AddWeight is the one used.
                Dim ArmyCommanderAllow As Boolean = False

                If CurReinf = reinfType Or ArmyCommanderAllow Then


                    ' AllowAccess is reset for each matching subforce, so one subforce's result
                    ' never carries over to the next.
                    AllowAccess = False
                    ' Rp codes: 0 always grants access, 1 needs a lead ppl, and 2 to 5 each need
                    ' the matching quality flag. Any other value grants nothing unless the band
                    ' check below does.
                    Rp = CInt(game.Data.StringListObj(ShqRules).GetData2(0, game.Data.SFTypeObj(sftype).Id, 1, regime, 2))
                    If Rp = 0 Then
                        AllowAccess = True
                    End If
                    If Rp = 2 And quality2 = True Then
                        AllowAccess = True
                    End If
                    If Rp = 3 And quality3 = True Then
                        AllowAccess = True
                    End If
                    If Rp = 4 And quality4 = True Then
                        AllowAccess = True
                    End If
                    If Rp = 5 And quality5 = True Then
                        AllowAccess = True
                    End If

                    If Rp = 1 And pplIsLead Then
                        AllowAccess = True
                    End If

                    'add Robotic units
                    If game.Data.PeopleObj(people).tv1 > 10 And game.Data.PeopleObj(ppl).tv1 > 10 And _
                     game.Data.PeopleObj(people).tv1 < 19 And game.Data.PeopleObj(ppl).tv1 < 19 Then
                        ' When both the subforce's people and ppl are in the 11..18 band, access
                        ' is granted whatever Rp says, overriding a failed quality check.
                        AllowAccess = True
                    End If


                    If AllowAccess = True Then
                        reinfid = game.Data.ReinfId(CurReinf)
                        Weight = game.Data.SFTypeObj(sftype).Weight

                        If ArmyCommanderAllow Then
                            rList.AddWeight(SFnr, DrawMod.RandyNumber.Next(0, sfQty + 1), 0, 0, 0, 0, 0, True, False, False)
                        Else
                            ' Random.Next has an exclusive upper bound, so this draws 0 through
                            ' sfQty*10. A draw of 0 still adds the subforce as a candidate.
                            rList.AddWeight(SFnr, DrawMod.RandyNumber.Next(0, (sfQty * 10) + 1), 0, 0, 0, 0, 0, True, False, False)
                        End If

                    End If

                End If

            End If

        Next QQ

        ' After sorting, index 0 holds the chosen SF. Counter stays -1 when nothing was added, and
        ' that is reported as -1.
        rList.ReverseSortHighSpeed(False)

        If rList.Counter = -1 Then
            Return -1
        Else
            Return rList.Id(0)
        End If

    End Function

    ''' <summary>
    ''' Returns one subforce of unit unr with reinforcement type reinfType that may be returned, or
    ''' -1. The rule logic is the inverse of LIS_GetSHQSFObjNr: access starts granted and the code
    ''' Rp takes it away. No people check is made, and the weight is a random 0..sfQty, so a stack
    ''' of 4 draws 0..4.
    ''' </summary>
    Public Function LIS_GetUnitSFObjNrForReturn(ByVal unr As Integer, ByVal quality2 As Boolean, ByVal quality3 As Boolean, ByVal quality4 As Boolean, ByVal quality5 As Boolean, ByVal reinfType As Integer, ByVal checkQuality As Boolean)
        Dim AllowAccess As Boolean
        Dim Rp As Integer
        Dim rList As New SimpleList
        Dim ShqRules, SFnr, sftype, sfQty, CurReinf, regime As Integer
        Dim QQ As Integer
        Dim tempSl As New SimpleList
        Dim reinfid, Weight As Integer
        Dim Historical As Boolean

        ShqRules = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(412)))

        regime = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id

        For QQ = 0 To game.Data.UnitObj(unr).SFCount
            SFnr = game.Data.UnitObj(unr).SFList(QQ)
            sftype = game.Data.SFObj(SFnr).Type
            sfQty = game.Data.SFObj(SFnr).Qty
            CurReinf = game.Data.SFTypeObj(sftype).ReinforcementType

            'calc historical
            Historical = False
            ' A unit counts as historical only when it has a historical index and that record's
            ' variable 11 is positive. The result is the same for every subforce of the unit.
            If game.Data.UnitObj(unr).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).GiveHisVarValue(11) > 0 Then Historical = True
            End If


            If CurReinf = reinfType Then
                ' Rp 0 blocks return, Rp 2 to 5 block it when the matching quality flag is set,
                ' and any other code leaves it allowed.
                AllowAccess = True
                Rp = CInt(game.Data.StringListObj(ShqRules).GetData2(0, game.Data.SFTypeObj(sftype).Id, 1, regime, 2))
                If Rp = 0 Then
                    AllowAccess = False
                End If
                If Rp = 2 And quality2 = True Then
                    AllowAccess = False
                End If
                If Rp = 3 And quality3 = True Then
                    AllowAccess = False
                End If
                If Rp = 4 And quality4 = True Then
                    AllowAccess = False
                End If
                If Rp = 5 And quality5 = True Then
                    AllowAccess = False
                End If

                ' With checkQuality off, the Rp 0 and quality blocks above are ignored. The Rp 1
                ' historical block below still applies because it runs afterwards, so the order of
                ' these checks matters.
                If checkQuality = False Then
                    AllowAccess = True
                End If

                If Rp = 1 And Historical = True Then
                    AllowAccess = False
                End If

                If AllowAccess = True Then
                    reinfid = game.Data.ReinfId(CurReinf)
                    Weight = game.Data.SFTypeObj(sftype).Weight
                    ' Candidates get a random weight in 0..sfQty, a narrower range than the
                    ' tenfold one used by the supply picker.
                    rList.AddWeight(SFnr, DrawMod.RandyNumber.Next(0, sfQty + 1), 0, 0, 0, 0, 0, True, False, False)
                End If

            End If
        Next QQ


        rList.ReverseSortHighSpeed(False)
        If rList.Counter = -1 Then
            Return -1
        Else
            Return rList.Id(0)
        End If

    End Function


    ''' <summary>
    ''' Runs the shared routine in mode 1, where items flow from each location to its HQ.
    ''' </summary>
    Public Sub LIS_LocationReturns(ByVal freeOfCost As Boolean)
        LIS_UniversalSupplyAndReturn(1, freeOfCost)
    End Sub


    ''' <summary>
    ''' mode 1 sets PartialReturns (location to HQ) and mode 2 sets FullSupply (HQ to location). Any
    ''' other value sets neither flag, so neither transfer branch below runs. freeOfCost skips the
    ''' point budget, the trajectory checks, the point removal and the cost logs.
    ''' </summary>
    Public Sub LIS_UniversalSupplyAndReturn(ByVal mode As Integer, ByVal freeOfCost As Boolean)

        Dim ltpts As Integer

        'Available look form homehex to Loc
        Dim LookForRange As Integer = 20

        ltpts = 0

        Dim PartialReturns As Boolean
        If mode = 1 Then
            PartialReturns = True
        End If


        'This is for creating leasts of Hq's that might be engaged in a process
        Dim hqlist As SimpleList 'Shq's map
        Dim hqNr As Integer 'shqs historical nr
        Dim cost, Hq As Integer
        Dim hli As Integer 'hli location
        Dim i, q As Integer 'loop integers
        Dim targetId As Integer 'Item ID that is to be trans
        Dim tempTarget As Integer 'temp value for shq's
        Dim tempNeed As Integer 'Temp value for locations
        Dim LisTransfer As Integer
        Dim FixedLogtRansfer() As Integer

        Dim locQty As Integer 'Max item ids that the loc needs
        Dim Loc As Integer
        Dim bVal As Integer
        Dim IsSHQ As Boolean
        Dim ListEventSetting As Integer
        Dim MaxQty As Integer
        Dim ShqMaxPoints As Integer
        Dim LocPointsUsed As Integer
        Dim shqMaxHandeled As Integer
        Dim airLisAllowed As Boolean
        Dim SeaLisAllowed As Boolean
        Dim airHexMax As Integer
        Dim MaxPercentLocation As Integer
        Dim neededLisBoxToZone As Integer
        Dim hqItemQty As Integer
        Dim locLoop As Boolean

        Dim FullSupply As Boolean
        If mode = 2 Then
            FullSupply = True
        End If

        'the reinf loc uses as SHQ

        Dim LrStr As Integer

        ' Rule variable 404 names a string list that maps item id (column 0) to the logistics
        ' points charged per unit moved (column 3). The array is sized to the highest id in column
        ' 0, so every listed id can be used as an index; unlisted ids within that range keep cost
        ' 0.
        LrStr = CInt(game.Data.RuleVar(404))

        LrStr = game.HandyFunctionsObj.GetStringListByID(LrStr)

        ReDim FixedLogtRansfer(game.Data.StringListObj(LrStr).GetHighestValue(0, False) + 1)


        ' Length is used as the last row index, so rows 0 through Length are read. Val turns each
        ' text cell into a number before CInt.
        For LisTransfer = 0 To game.Data.StringListObj(LrStr).Length

            FixedLogtRansfer(CInt(Val(game.Data.StringListObj(LrStr).Data(LisTransfer, 0)))) = CInt(Val(game.Data.StringListObj(LrStr).Data(LisTransfer, 3)))

        Next

        'Create an array of what items that always are allowed to be transfered without cost

        plogcounter = -1

        If PartialReturns Then
            AddPLog("LIS_LocationReturns")
        End If
        If FullSupply Then
            AddPLog("LIS_LocationSupply")
        End If

        AddPLog("")

        If game.Data.Turn = 2 Then
            LisTransfer = LisTransfer
        End If


        'We need to set up which Hq's that may act
        hqlist = New SimpleList

        'Explained status: Target of this loop is to collect the shq's that has the ability to act in this turn
        For Hq = 0 To game.Data.UnitCounter
            ' An HQ joins the run only if three conditions hold. It must belong to the regime
            ' whose turn it is, have a historical record of Type 8, and be set as HQ of at least
            ' one location.
            If game.Data.UnitObj(Hq).IsHQ = True And game.Data.UnitObj(Hq).Regime = game.Data.Turn Then
                hqNr = game.Data.UnitObj(Hq).Historical

                'When we have the historical unit related to map unit, we check its type
                If hqNr > -1 Then
                    If game.Data.HistoricalUnitObj(hqNr).Type = 8 Then

                        IsSHQ = False

                        For hli = 0 To game.Data.LocCounter
                            If game.Data.LocObj(hli).HQ = Hq Then
                                IsSHQ = True
                                Exit For
                            End If
                        Next


                        'LOC's that have an HQ may send NOT receive.

                        If IsSHQ = True Then
                            'Create item list
                            If IsNothing(game.Data.UnitObj(Hq).items) Then
                                ' The item list is created here so the transfer code can read and
                                ' write items.list without a Nothing check.
                                game.Data.UnitObj(Hq).items = New ItemList
                            End If

                            ' Snapshot of the HQ hex's LIShistory(6) at the start. Each pass
                            ' charges the difference from this value against the HQ's budget, and
                            ' the same difference is logged at the end as its total LIS use.
                            game.Data.UnitObj(Hq).tempLisStartHistory = game.Data.MapObj(0).HexObj(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y).LIShistory(6)

                            'We add the Shqs
                            hqlist.Add(Hq, 1, 0, 0, 0, 0, 0, True, False)


                        End If

                    End If
                End If
            End If
        Next

        'Clear log values
        For Loc = 0 To game.Data.LocCounter
            ' tempHandledItems accumulates, per item id, how much each location has already moved
            ' this run. Later passes subtract it from the growing target so the same share is not
            ' sent twice.
            game.Data.LocObj(Loc).tempHandledItems = New SimpleList
        Next Loc


        'THE SUPERLOOP. Contains the loop that looks for hq's and the loop to fill the loc's
        Dim superloop As Boolean

        superloop = True

        Dim superloopCounter As Integer

        superloopCounter = 0

        Dim curMaxPercent As Integer = 0

        ' Each superloop pass raises curMaxPercent by 20, and superloop is re-armed only while it
        ' is below 100. That gives five passes, at 20, 40, 60, 80 and 100 percent of each HQ's
        ' budget and each location's request.
        Do Until superloop = False

            superloopCounter += 1
            curMaxPercent = curMaxPercent + LookForRange
            superloop = False

            'HqLoop just tells if there are still hqs to check
            Dim hqLoop As Boolean

            hqLoop = True

            AddPLog(superloopCounter.ToString & ".Superloop. CurMaxPercent=" & curMaxPercent.ToString)

            Dim hqLoopCounter As Integer

            hqLoopCounter = 0

            Do Until hqLoop = False

                hqLoop = False

                hqLoopCounter += 1

                AddPLog("ShqLoop")

                For zz As Integer = 0 To hqlist.Counter

                    Hq = hqlist.Id(zz)

                    'Resets log value
                    ltpts = game.Data.MapObj(0).HexObj(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y).LISpoints(6)

                    ' The budget starts as the HQ hex's LISpoints(6) plus its LIShistory(6). It is
                    ' read from the map on every pass rather than carried over from the previous
                    ' one.
                    ltpts = ltpts + game.Data.MapObj(0).HexObj(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y).LIShistory(6)

                    If game.Data.Turn = 2 And PartialReturns Then
                        hqNr = hqNr
                    End If


                    'Shqmaxpercentage is how many percent of available Points this shq are allowed to use this turn
                    ShqMaxPoints = 0 'Points the Shq can use in total 


                    If FullSupply Then
                        ShqMaxPoints = game.Data.UnitObj(Hq).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1)
                    End If

                    If PartialReturns Then
                        ' For returns, the allowed share is the sum of instruction weights 2, 3
                        ' and 5; for supply it is weight 2 alone. Either share is capped at 100
                        ' percent.
                        ShqMaxPoints = game.Data.UnitObj(Hq).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(Hq).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1) + game.Data.UnitObj(Hq).lisInstructions.FindWeight(5, -1, -1, -1, -1, -1)
                    End If

                    If ShqMaxPoints > 100 Then ShqMaxPoints = 100

                    'Maxperc  for this location
                    MaxPercentLocation = 0

                    'Points the shq is allowed to use to handle locations. IE LIS_SHQHandleLUPercent of full capacity
                    shqMaxHandeled = 0


                    If mode = 2 Then
                        ' Both values come from the HQ's instructions. MaxPercentLocation uses
                        ' instruction 14 for supply and 15 for returns; shqMaxHandeled uses 24 for
                        ' supply and 25 for returns.
                        MaxPercentLocation = game.Data.UnitObj(Hq).lisInstructions.FindWeight(14, -1, -1, -1, -1, -1)
                    End If

                    If mode = 1 Then
                        MaxPercentLocation = game.Data.UnitObj(Hq).lisInstructions.FindWeight(15, -1, -1, -1, -1, -1)
                    End If

                    If mode = 2 Then
                        shqMaxHandeled = game.Data.UnitObj(Hq).lisInstructions.FindWeight(24, -1, -1, -1, -1, -1)
                    End If

                    If mode = 1 Then
                        shqMaxHandeled = game.Data.UnitObj(Hq).lisInstructions.FindWeight(25, -1, -1, -1, -1, -1)
                    End If
                    airLisAllowed = False
                    SeaLisAllowed = False

                    If game.EventRelatedObj.Helper_AirEnabled = True Then

                        airLisAllowed = True
                    End If

                    If game.EventRelatedObj.Helper_NavyEnabled = True Then

                        SeaLisAllowed = True
                    End If

                    ' Air transport needs air enabled plus a MaxPercentLocation of at least 1. Sea
                    ' transport needs navy enabled plus a shqMaxHandeled of at least 1.
                    If MaxPercentLocation < 1 Then
                        airLisAllowed = False
                    End If

                    If shqMaxHandeled < 1 Then
                        SeaLisAllowed = False
                    End If

                    airHexMax = 0
                    ' airHexMax, instruction 12, is the range passed to the air move prediction.
                    airHexMax = game.Data.UnitObj(Hq).lisInstructions.FindWeight(12, -1, -1, -1, -1, -1)

                    AddPLog("SHQ Max Percentage Allowed " & ShqMaxPoints.ToString & "%")

                    'Set the max percentage that can be used for this Shq to his zone
                    ltpts = CInt(ltpts * ShqMaxPoints / 100)

                    Dim Lim As Boolean

                    ' Points this HQ has already used in the run are taken out of the scaled
                    ' budget before the pass percentage is applied. Example: 300 LISpoints plus
                    ' 100 history gives 400, and 50 percent of that is 200. If history grew by 30
                    ' the budget is 170, and on the 40 percent pass ltpts becomes 68.
                    neededLisBoxToZone = game.Data.MapObj(0).HexObj(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y).LIShistory(6) - game.Data.UnitObj(Hq).tempLisStartHistory

                    ltpts = ltpts - neededLisBoxToZone

                    If ltpts < 1 Then ltpts = 0

                    ' Only on the very first pass is the HQ's starting budget logged, with code
                    ' 605 for returns and 602 for supply.
                    If hqLoopCounter = 1 And superloopCounter = 1 Then
                        If game.Data.Turn = 2 Then
                            LisTransfer = LisTransfer
                        End If

                        If PartialReturns Then
                            game.Data.UnitObj(Hq).AddLog(605, 1, 0, ltpts)
                        Else
                            game.Data.UnitObj(Hq).AddLog(602, 1, 0, ltpts)
                        End If

                    End If

                    If 0 > ltpts Then ltpts = 0

                    ltpts = CInt(ltpts * curMaxPercent / 100)

                    Dim LocationMapMatrix(,) As Integer

                    ' Copy of the standard prediction from the HQ (range 999), read from
                    ' EditObj.TempValue(0) into an array of its own. It serves later as the
                    ' reachability fallback for zero-cost items.
                    ReDim LocationMapMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

                    ' Make first standard prediction
                    game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, game.Data.UnitObj(Hq).Map, -1, False, False, False, 0, 999, False, True, True, -1)

                    For i = 0 To game.Data.MapObj(0).MapWidth
                        For q = 0 To game.Data.MapObj(0).MapHeight
                            LocationMapMatrix(i, q) = game.EditObj.TempValue(0).Value(i, q)
                        Next q
                    Next i


                    ' The air-range prediction is used only when MaxPercentLocation is exactly 1;
                    ' otherwise the standard range-999 one is used, and neither runs when
                    ' transfers are free. The last flag passed tells whether shqMaxHandeled is
                    ' below 1.
                    If airLisAllowed = True And MaxPercentLocation = 1 Then
                        If Not freeOfCost Then
                            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, game.Data.UnitObj(Hq).Map, -1, False, False, True, 0, airHexMax, False, False, shqMaxHandeled < 1, -1)
                        End If
                    ElseIf Not freeOfCost Then
                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, game.Data.UnitObj(Hq).Map, -1, False, False, False, 0, 999, False, False, shqMaxHandeled < 1, -1)
                    End If

                    AddPLog(superloopCounter.ToString & "." & hqLoopCounter.ToString & ".Shq: " & game.Data.UnitObj(Hq).Name & ", CurrentLisAvailable: " & ltpts.ToString)


                    'This variable tells the locloop that it's still looking for units at similare locations
                    locLoop = True

                    'Init counters
                    Dim locLoopCounter As Integer
                    locLoopCounter = 0
                    LocPointsUsed = 0



                    ' LocPointsUsed climbs by 20 per pass and caps at 100, so the location loop
                    ' runs at least five passes covering 20 to 100 percent of each request. Past
                    ' that, it keeps going only while some item was moved in the pass.
                    Do Until locLoop = False

                        locLoop = False
                        locLoopCounter += 1
                        LocPointsUsed += 20
                        If LocPointsUsed > 100 Then
                            LocPointsUsed = 100
                        End If
                        If LocPointsUsed < 100 Then
                            locLoop = True
                        End If

                        'Here we run through all Location in the game
                        'We want to know if there is any with the same OEB as the shq
                        For Loc = 0 To game.Data.LocCounter

                            ' Only locations whose HQ is this unit are served.
                            If game.Data.LocObj(Loc).HQ = Hq Then

                                If Loc = 58 Then
                                    Loc = Loc
                                End If


                                Dim isLocHex As Boolean = False

                                ' A location on the HQ's own hex always passes the budget gate and
                                ' gets a bVal of zero. It also skips the trajectory check and the
                                ' point removal.
                                If game.Data.UnitObj(Hq).X = game.Data.LocObj(Loc).X And game.Data.UnitObj(Hq).Y = game.Data.LocObj(Loc).Y Then
                                    isLocHex = True
                                End If

                                AddPLog(superloopCounter.ToString & "." & hqLoopCounter.ToString & "." & locLoopCounter.ToString & ".Loc: " & game.Data.LocObj(Loc).Name)


                                If Not IsNothing(game.Data.LocObj(Loc).tempRequestItems) Then

                                    'Here we define the type of IS that are to be transfered
                                    For qq As Integer = 0 To game.Data.LocObj(Loc).tempRequestItems.Counter

                                        ' Requests are logged once per run, on the first pass of
                                        ' all three loops, each with the requested quantity.
                                        ' Returns use codes 202 and 212, supply uses 201 and 211.
                                        If freeOfCost = False And locLoopCounter = 1 And hqLoopCounter = 1 And superloopCounter = 1 Then

                                            targetId = game.Data.LocObj(Loc).tempRequestItems.Id(qq)
                                            locQty = game.Data.LocObj(Loc).tempRequestItems.Weight(qq) 'Max item ids that the loc needs
                                            tempTarget = FixedLogtRansfer(targetId)

                                            If PartialReturns Then
                                                game.Data.LocObj(Loc).AddLog(202, targetId, 0, locQty) 'This makes that the loc knows that it should receive the item in this turn
                                                game.Data.UnitObj(Hq).AddLog(212, targetId, 0, locQty)
                                            Else
                                                game.Data.LocObj(Loc).AddLog(201, targetId, 0, locQty)
                                                game.Data.UnitObj(Hq).AddLog(211, targetId, 0, locQty)
                                            End If

                                        End If


                                        If game.Data.LocObj(Loc).X = 7 And game.Data.LocObj(Loc).Y = 8 And mode = 2 Then
                                            hqNr = hqNr
                                        End If

                                        tempTarget = FixedLogtRansfer(game.Data.LocObj(Loc).tempRequestItems.Id(qq))

                                        ' An item is considered only when the budget covers one
                                        ' unit at its fixed cost, when transfers are free, or when
                                        ' the location shares the HQ's hex.
                                        If ltpts >= tempTarget Or freeOfCost = True Or isLocHex = True Then 'If the shq has items to share AND the shq has enough LIS to transfer the item

                                            targetId = game.Data.LocObj(Loc).tempRequestItems.Id(qq)
                                            locQty = game.Data.LocObj(Loc).tempRequestItems.Weight(qq) 'Max item ids that the loc needs
                                            tempTarget = FixedLogtRansfer(targetId)


                                            Dim pti As Integer

                                            ' MaxQty is what this location has already moved for
                                            ' the item this run, or 0 if nothing yet.
                                            pti = game.Data.LocObj(Loc).tempHandledItems.FindNr(targetId, -1, -1, -1, -1, -1)
                                            MaxQty = 0
                                            If pti > -1 Then
                                                MaxQty = game.Data.LocObj(Loc).tempHandledItems.Weight(pti)
                                            End If

                                            ' The target grows with both the superloop percentage
                                            ' and the location-loop percentage. Example: locQty 7
                                            ' at 20 percent and 20 percent gives the ceiling of
                                            ' 0.28, which is 1. Any positive request gets at least
                                            ' 1, and the amount already moved is then subtracted.
                                            tempNeed = CInt(Math.Ceiling(locQty * (curMaxPercent / 100) * (LocPointsUsed / 100)))

                                            'Fix for the lis maximizer, that only gets 1 in result when we set up the needed forf location
                                            If locQty > 0 And tempNeed = 0 Then tempNeed = 1


                                            'Subtract handled lis from requirewd lis
                                            tempNeed = tempNeed - MaxQty

                                            ' A zero-cost item whose path crosses an air bridge or
                                            ' a sea hex is charged 1 point per unit instead.
                                            ' Item-maximizer items are then held back for this
                                            ' pass by zeroing their need.
                                            If airLisAllowed = True Then
                                                If isLocHex = False Then
                                                    If tempTarget < 1 Then
                                                        If LIS_HasAirBridgeOnTrajectory(game.Data.LocObj(Loc).X, game.Data.LocObj(Loc).Y, game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, False) = True Then
                                                            tempTarget = 1
                                                            If IsItemMaximizer(targetId) Then
                                                                tempNeed = 0
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            If SeaLisAllowed = True Then
                                                If isLocHex = False Then
                                                    If tempTarget < 1 Then
                                                        If LIS_HasSeaHexOnTrajectory(game.Data.LocObj(Loc).X, game.Data.LocObj(Loc).Y, game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, False) = True Then
                                                            tempTarget = 1
                                                            If IsItemMaximizer(targetId) Then
                                                                tempNeed = 0
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            End If

                                            'Now we have temp target and temp needed

                                            bVal = tempNeed

                                            ' bVal is the quantity that point charging uses; the
                                            ' points charged are bVal times tempTarget. A location
                                            ' on the HQ hex is charged nothing.
                                            If isLocHex Then
                                                bVal = 0
                                            End If

                                            'Controll so that we don't use more than available IS


                                            If freeOfCost = False Then

                                                ' When the charge would exceed the budget, the
                                                ' quantity is cut to what the budget pays for.
                                                ' Example: need 10 at cost 3 with ltpts 20 charges
                                                ' 30, so floor(10*20/30) = 6 units are sent for 18
                                                ' points. Zero-cost items instead take the full
                                                ' remaining request, with bVal set to the budget.
                                                If (tempTarget > 0 And bVal * tempTarget > ltpts) Or (tempTarget < 1 And bVal > ltpts) Then

                                                    If tempTarget > 0 Then
                                                        tempNeed = CInt(Math.Floor((tempNeed * ltpts) / (tempTarget * bVal)))
                                                    Else
                                                        tempNeed = locQty - MaxQty '(integer - maxQty)
                                                    End If

                                                    If tempTarget > 0 Then bVal = tempNeed Else bVal = ltpts
                                                End If

                                            End If

                                            'Control so that we don't transfer more than item exists... DId find that the unit could only hold 29 lis in strange cicrumstances (ie SF stuff left on the loc tile...)
                                            If PartialReturns = False Then
                                                ' Outside returns, the HQ cannot send more of an
                                                ' item than it holds. A missing entry means nothing
                                                ' is sent, and a negative stock counts as 0.
                                                pti = game.Data.UnitObj(Hq).items.list.FindNr(targetId, -1, -1, -1, -1, -1)

                                                If pti > -1 Then
                                                    hqItemQty = game.Data.UnitObj(Hq).items.list.Weight(pti)
                                                    If hqItemQty < 0 Then hqItemQty = 0
                                                    If tempNeed > hqItemQty Then tempNeed = hqItemQty
                                                    If bVal > tempNeed Then bVal = tempNeed
                                                Else
                                                    tempNeed = 0
                                                End If
                                            End If

                                            ' pti becomes the lowest point value found along the
                                            ' path between location and HQ, which caps how much
                                            ' can be moved.
                                            If freeOfCost = False And tempNeed > 0 And isLocHex = False Then
                                                'This one is to check if their is enough lis on the target loc? So that we not transfer

                                                pti = LIS_GetLowestPointsOnTrajectory(game.Data.LocObj(Loc).X, game.Data.LocObj(Loc).Y, game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, True, 4, tempTarget)


                                                ' For zero-cost items, a failed trajectory lookup is
                                                ' overridden by the earlier prediction snapshot. If
                                                ' the snapshot marks the location's hex as positive,
                                                ' pti becomes 1 and the move goes ahead.
                                                If (tempTarget < 1 Or isLocHex = True) AndAlso pti < 0 AndAlso LocationMapMatrix(game.Data.LocObj(Loc).X, game.Data.LocObj(Loc).Y) > 0 Then
                                                    pti = 1
                                                End If

                                                ' A negative pti cancels the item. A path with too
                                                ' few points scales the quantity by the same floor
                                                ' rule as the budget cut, and zero-cost items only
                                                ' get bVal set to pti. A costed item with a pti of 0
                                                ' is cancelled.
                                                If pti < 0 Then
                                                    pti = 0
                                                    If tempTarget = 0 Then
                                                        pti = pti
                                                    End If
                                                    tempNeed = 0
                                                ElseIf (tempTarget > 0 And pti < bVal * tempTarget) Or (tempTarget < 1 And pti < bVal) Then
                                                    'pti = availabe LTPTS over the trajectory
                                                    If tempTarget > 0 Then
                                                        tempNeed = CInt(Math.Floor((tempNeed * pti) / (tempTarget * bVal)))
                                                        If tempTarget = 0 Then

                                                            pti = pti
                                                        End If
                                                    Else
                                                        tempNeed = tempNeed
                                                    End If
                                                    If tempTarget > 0 Then bVal = tempNeed Else bVal = pti
                                                ElseIf tempTarget > 0 And isLocHex = False And pti < 1 Then
                                                    pti = 0
                                                    tempNeed = 0
                                                End If

                                            End If

                                            ' Any move in this pass keeps the location loop going,
                                            ' so the next pass can raise the target again.
                                            If tempNeed > 0 Then

                                                If game.Data.Turn = 2 And mode = 2 Then
                                                    ListEventSetting = ListEventSetting
                                                End If

                                                AddPLog("Item: ID" & targetId.ToString & ", Qty=" & tempNeed.ToString & ", Already transferred: " & MaxQty.ToString & "/" & locQty.ToString & ", LogPtsNeed: " & bVal.ToString)

                                                'Since there are more to send
                                                locLoop = True
                                                If game.Data.Turn = 1 Then
                                                    pti = pti
                                                End If

                                                'Helper for only getting data of csp. that needs looking at

                                                If game.Data.LocObj(Loc).X = 14 And game.Data.LocObj(Loc).Y = 3 Then
                                                    Loc = Loc
                                                End If

                                                Dim ZoneLisSendBox As Integer

                                                ' ZoneLisSendBox is the amount that arrives. It
                                                ' starts equal to the amount sent and is reduced
                                                ' only by air losses.
                                                ZoneLisSendBox = tempNeed

                                                Dim originalBVal As Integer = 0

                                                ' Points are removed from the trajectory only for
                                                ' costed items going to a location off the HQ hex,
                                                ' bVal*tempTarget in total.
                                                If Not (isLocHex Or tempTarget < 1) Then

                                                    If airLisAllowed = True Then
                                                        Dim result As OrderResult

                                                        result = LIS_RemovePointsFromTrajectory(game.Data.LocObj(Loc).X, game.Data.LocObj(Loc).Y, bVal * tempTarget, -1, 4, tempTarget)
                                                        Lim = result.OK
                                                        'We get the difference in lis to the zonelisbox
                                                        If result.Data > 0 Then
                                                            ' With air enabled and a positive result.Data,
                                                            ' Air_GetRandomizedRoundingDam turns the amount in
                                                            ' transit into a loss. The loss is subtracted from
                                                            ' what arrives while the sender still gives up the
                                                            ' full tempNeed. It is logged with 107/108 for
                                                            ' supply or 108/109 for returns.
                                                            originalBVal = game.HandyFunctionsObj.Air_GetRandomizedRoundingDam(ZoneLisSendBox, result.Data)
                                                            ZoneLisSendBox = ZoneLisSendBox - originalBVal

                                                            If FullSupply Then
                                                                game.Data.LocObj(Loc).AddLog(107, targetId, 0, originalBVal)
                                                                game.Data.UnitObj(Hq).AddLog(108, targetId, 0, originalBVal)
                                                            ElseIf PartialReturns Then
                                                                game.Data.LocObj(Loc).AddLog(108, targetId, 0, originalBVal)
                                                                game.Data.UnitObj(Hq).AddLog(109, targetId, 0, originalBVal)
                                                            End If

                                                        End If

                                                    Else

                                                        Lim = LIS_RemovePointsFromTrajectory(game.Data.LocObj(Loc).X, game.Data.LocObj(Loc).Y, bVal * tempTarget, -1, 4, tempTarget).OK
                                                    End If

                                                End If

                                                If PartialReturns Then
                                                    ' Returns: the HQ receives ZoneLisSendBox and the
                                                    ' location gives up tempNeed. The item logs 101/102
                                                    ' and the point cost 505 are written only when the
                                                    ' run is not free.
                                                    game.Data.UnitObj(Hq).items.list.AddWeight(targetId, ZoneLisSendBox, 0, 0, 0, 0, 0, True, False, False)
                                                    game.Data.LocObj(Loc).items.list.RemoveWeight(targetId, tempNeed, 0, 0, 0, 0, 0, True, False, True)

                                                    'We pay for handle the item

                                                    If freeOfCost = False Then
                                                        game.Data.UnitObj(Hq).AddLog(101, targetId, 0, ZoneLisSendBox)
                                                    End If

                                                    If freeOfCost = False Then
                                                        game.Data.LocObj(Loc).AddLog(102, targetId, 0, tempNeed)
                                                    End If

                                                    'We pay for handle the lis

                                                    If freeOfCost = False Then
                                                        game.Data.LocObj(Loc).AddLog(505, 1, 0, bVal * tempTarget)
                                                    End If

                                                ElseIf FullSupply Then

                                                    'We move the item
                                                    game.Data.UnitObj(Hq).items.list.RemoveWeight(targetId, tempNeed, 0, 0, 0, 0, 0, True, False, True)
                                                    ' Supply: the HQ gives up tempNeed and the location
                                                    ' receives ZoneLisSendBox. The item logs and the
                                                    ' point cost 502 are written only when the run is
                                                    ' not free.
                                                    game.Data.LocObj(Loc).items.list.AddWeight(targetId, ZoneLisSendBox, 0, 0, 0, 0, 0, True, False, False)

                                                    If freeOfCost = False Then
                                                        game.Data.UnitObj(Hq).AddLog(102, targetId, 0, tempNeed)
                                                    End If
                                                    If freeOfCost = False Then
                                                        game.Data.LocObj(Loc).AddLog(101, targetId, 0, ZoneLisSendBox)
                                                    End If

                                                    If freeOfCost = False Then
                                                        game.Data.LocObj(Loc).AddLog(502, 1, 0, bVal * tempTarget)

                                                    End If

                                                End If

                                                ' The amount sent, not the amount that arrived, is
                                                ' recorded, so air losses still count toward the
                                                ' location's handled total.
                                                game.Data.LocObj(Loc).tempHandledItems.AddWeight(targetId, tempNeed, 0, 0, 0, 0, 0, True, False, False)


                                                If freeOfCost = False Then
                                                    ' The pass budget drops by the points charged, so
                                                    ' later items and locations in this pass see only
                                                    ' what is left.
                                                    ltpts = ltpts - (bVal * tempTarget)
                                                    Lim = False
                                                    AddPLog("--Removed " & (bVal * tempTarget).ToString & " from trajectory " & game.Data.LocObj(Loc).Name & " > " & game.Data.UnitObj(Hq).Name)

                                                    If Lim = True And bVal > 0 Then
                                                        AddPLog("--0 reached--")

                                                        'If it is an airbridge, we must get the costomly points needed for home to loc (bubble version)
                                                        If airLisAllowed = True Then
                                                            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, game.Data.UnitObj(Hq).Map, -1, False, False, True, 0, airHexMax, False, False, shqMaxHandeled < 1, -1)
                                                        Else
                                                            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y, game.Data.UnitObj(Hq).Map, -1, False, False, False, 0, 999, False, False, shqMaxHandeled < 1, -1)
                                                        End If
                                                    End If

                                                End If

                                            End If
                                        End If

                                    Next qq

                                End If

                            End If

                        Next Loc

                    Loop


                Next zz

                If locLoop = True Then
                    hqLoop = True
                End If

                'If we are not at max, we set the superloop to continue looking for hq's
                If curMaxPercent < 100 Then
                    superloop = True
                End If
            Loop
        Loop


        'If there are shq's present that has not managed to give out all its lis, this section of code will take it back to him.
        '
        For zz As Integer = 0 To hqlist.Counter

            Hq = hqlist.Id(zz)

            ' An HQ's total use is the growth of its hex's LIShistory(6) since it was collected.
            ' It is logged as 502 for supply or 505 for returns.
            cost = game.Data.MapObj(0).HexObj(game.Data.UnitObj(Hq).X, game.Data.UnitObj(Hq).Y).LIShistory(6) - game.Data.UnitObj(Hq).tempLisStartHistory

            AddPLog("SHQ " & game.Data.UnitObj(Hq).Name & " total LIS use " & cost.ToString & " pts.")

            If FullSupply Then game.Data.UnitObj(Hq).AddLog(502, 1, 0, cost)
            If PartialReturns Then game.Data.UnitObj(Hq).AddLog(505, 1, 0, cost)
        Next zz

        ' The plain log goes to a file name chosen by mode, and for returns also by freeOfCost.
        ' Supply uses one name either way.
        If FullSupply Then
            WritePLog("LIS_LocationSupply_Log")
        End If

        If PartialReturns And freeOfCost = False Then
            WritePLog("LIS_LocationReturns_Log")
        End If

        If PartialReturns And freeOfCost = True Then
            WritePLog("LIS_LocationReturns_Free_Log")
        End If

        If game.Data.Turn = 2 Then
            cost = cost
        End If

        ' After a costed run, the network is rebuilt with LIS_SetNetwork. If air is enabled, the
        ' air point log for regime game.Data.Turn is then updated with a label that depends on the
        ' mode.
        If freeOfCost = False Then
            'Set the network adjacent to the cc
            LIS_SetNetwork(True, False, -1)
        End If

        'Air points are reduced by theircombat lis points used to drop off
        If freeOfCost = False Then
            If game.EventRelatedObj.Helper_AirEnabled = True Then
                If FullSupply Then
                    game.HandyFunctionsObj.Air_LogUpdateForAll(game.Data.Turn, "", " Air Points left after Zone Supply")
                End If

                If PartialReturns Then
                    game.HandyFunctionsObj.Air_LogUpdateForAll(game.Data.Turn, "", " Air Points left after Zone Pickups")
                End If
            End If

        End If

    End Sub





End Class
