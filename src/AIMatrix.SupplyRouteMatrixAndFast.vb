' Computes cost-distance fields over a hex grid, writing them in place into Me.Value as a
' label-correcting shortest-path search. Every cell whose value is already below a supply-range
' limit seeds a work list. Each listed cell offers its six neighbours its own value plus a step
' cost, and any neighbour it lowers is listed again. Step costs combine the destination's
' landscape MoveCost, the road MoveCostOverrule and the river MovePenalty on the crossed side, all
' read from map 0 through ai.GetRealX(x, Left) and y + Top. The caller must prefill Me.Value with
' low values at sources and high values elsewhere, and ownerMatrix must cover Me's coordinates.
' The variants differ in masks, ownership and port rules, penalties, and whether road sides are
' expanded in a first pass before all sides.
Partial Public Class AIMatrix

    ''' <summary>
    ''' Expands from every cell below Prio_APX, but only through cells where maskMatrix is positive,
    ''' so a mask value of 0 walls a cell off. Besides the cost, each cell tracks how many steps lie
    ''' behind it (APXSteps, bounded by maxSteps) and a free-as-road budget (FreeRoadAP) that
    ''' cheapens off-road steps while it lasts. maskMatrix must be at least as wide and high as Me,
    ''' since both arrays are sized from it but indexed with Me's coordinates.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask_FreeAsRoad(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByRef maskMatrix As AIMatrix, Optional ByVal IgnoreOwner As Boolean = False, Optional ByVal NoNeutral As Boolean = False, Optional ByVal useRoads As Boolean = True, Optional ByVal maxSteps As Integer = 9999, Optional ByVal MaxAPMulti As Integer = 1, Optional ByVal allRoadsAPX As Integer = -1, Optional ByVal extraCostMultiForRivWithoutRoad As Integer = -1, Optional ByVal blockWithoutRoads As Boolean = False, Optional ByVal freeAsRoadAP As Integer = 0)


        Dim st, i, k, kk, init As Integer
        Dim ll As Integer

        Dim PlC As Integer
        Dim pl As MapClass = ai.game.Data.MapObj(0)

        Dim NC As Integer
        Dim NX, NY As Integer

        'APX*****************
        Dim APXSteps(maskMatrix.Width, maskMatrix.Height) As Integer

        ' Remaining free-as-road allowance per cell; seeds start with freeAsRoadAP and other cells
        ' inherit it from the cell that lowered them.
        Dim FreeRoadAP(maskMatrix.Width, maskMatrix.Height) As Integer
        Dim Prio_APX As Integer


        ' Prio_APX is both the seed threshold and the expansion limit, since a cell only expands
        ' while its value is below it. With VAR_SUPPLY_MAXIMUM_RANGE 100, MaxAPMulti 3 gives 300;
        ' MaxAPMulti 1 gives 100 when Product is 7 or more and 200 otherwise.
        If MaxAPMulti > 1 Then

            If DrawMod.TGame.Data.Product >= 7 Then
                Prio_APX = ai.VAR_SUPPLY_MAXIMUM_RANGE
            Else
                Prio_APX = (ai.VAR_SUPPLY_MAXIMUM_RANGE * 1)
            End If
            Prio_APX *= MaxAPMulti
        Else
            If DrawMod.TGame.Data.Product >= 7 Then
                Prio_APX = (ai.VAR_SUPPLY_MAXIMUM_RANGE)
            Else
                Prio_APX = (ai.VAR_SUPPLY_MAXIMUM_RANGE * 2)
            End If
        End If
        '*******************

        'List the Coastal tiles
        Dim npl As New CoordList

        ' Seed every cell already below the limit. Cells at or above Prio_APX only enter the list
        ' once a neighbour lowers them.
        For i = 0 To Me.Width
            For k = 0 To Me.Height
                If Me.Value(i, k) < Prio_APX Then
                    npl.AddCoord(i, k, 0)

                    FreeRoadAP(i, k) = freeAsRoadAP
                End If
            Next

        Next

        ' init is the read index of npl while new cells are appended at its end, so the list works
        ' as a FIFO queue. A cell is appended again each time its value drops, and the search ends
        ' when the reader passes counter, the last filled index.
        init = 0

        NC = 2

        Dim mmax As Integer = 1
        If useRoads = False Then
            mmax = 2
        End If

        ' Runs a single pass; all side types are handled inside the one queue run.
        For PlC = 1 To 1

            While init <= npl.counter

                '*******************
                'List from which tile it expands
                i = npl.coord(init).x : k = npl.coord(init).y

                'Only if hex has Prio value and is within user provided mask
                If Me.Value(i, k) < Prio_APX And maskMatrix.Value(i, k) > 0 Then

                    ' ll is both the neighbour direction and the side of the source hex whose
                    ' road, river and bridge data price this step.
                    For ll = 0 To 5
                        'Determine neighbouring tiles
                        If Me.ai.TempHexNeighbour(i, k, ll).onmap = True Then

                            With Me.ai.TempHexNeighbour(i, k, ll)
                                'Not Higher than Matrix dimensions

                                If .x <= Me.Width And .y <= Me.Height AndAlso maskMatrix.Value(.x, .y) > 0 Then

                                    Dim process As Boolean = False
                                    'Controls process variable
                                    st = 1


                                    ' A step is allowed only between cells with equal ownerMatrix
                                    ' values, or between any cells with IgnoreOwner. It is never
                                    ' allowed into a cell whose owner value is 0, even with
                                    ' IgnoreOwner.
                                    If ownerMatrix.Value(i, k) = ownerMatrix.Value(.x, .y) Or IgnoreOwner = True Then
                                        If ownerMatrix.Value(.x, .y) <> 0 Then
                                            process = True
                                        Else
                                            process = False
                                        End If

                                    Else

                                        process = False
                                    End If


                                    ' A cell that is maxSteps hops from its seed stops expanding;
                                    ' with maxSteps 3, cells three hops out can be reached but not
                                    ' passed.
                                    If APXSteps(i, k) >= maxSteps Then
                                        process = False
                                    End If

                                    ' Landscape with AIBlock above 0 can never be entered.
                                    If Me.ai.game.Data.LandscapeTypeObj(Me.ai.map.HexObj(ai.GetRealX(.x, Left), .y + Top).LandscapeType).AIBlock > 0 Then

                                        process = False

                                    End If

                                    If process = True Then
                                        Dim tempLoss As Integer = 0

                                        'PlC: 1=Roads, 2=NoRoads
                                        If pl.HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll) = -1 And blockWithoutRoads = True Then
                                            ' The side's cost becomes 999999, so the step only
                                            ' succeeds if the neighbour's value exceeds the source
                                            ' value by more than that. This branch also skips the
                                            ' mask multiplier below.
                                            st = 999999
                                        Else
                                            ' The road price applies when the side has a road and
                                            ' roads are allowed for it: useRoads, a source whose
                                            ' owner value is 1, or IgnoreOwner.
                                            If pl.HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll) > -1 And (useRoads = True Or (useRoads = False And ownerMatrix.Value(i, k) = 1) Or IgnoreOwner = True) Then


                                                ' Start from the destination terrain cost and let
                                                ' the road lower it, floored at 1; a positive
                                                ' allRoadsAPX replaces both with a flat cost.
                                                ' Example: terrain 4 with override 1 gives 1; with
                                                ' allRoadsAPX 2 it gives 2.
                                                st = Me.ai.game.Data.LandscapeTypeObj(pl.HexObj(ai.GetRealX(.x, Left), .y + Top).LandscapeType).MoveCost(MoveType)


                                                If allRoadsAPX > 0 And pl.HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll) > -1 Then
                                                    st = allRoadsAPX
                                                Else
                                                    If Me.ai.game.Data.RoadTypeObj(pl.HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll)).MoveCostOverrule(MoveType) < st Then
                                                        st = Me.ai.game.Data.RoadTypeObj(pl.HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll)).MoveCostOverrule(MoveType)
                                                    End If
                                                    st = Math.Max(st, 1)
                                                End If


                                            Else
                                                ' Off-road step: destination terrain plus the river
                                                ' penalty of the crossed side when that side has no
                                                ' bridge. Example: terrain 2 and penalty 3 give 5.
                                                st = Me.ai.game.Data.LandscapeTypeObj(pl.HexObj(ai.GetRealX(.x, Left), .y + Top).LandscapeType).MoveCost(MoveType)
                                                If pl.HexObj(ai.GetRealX(i, Left), k + Top).RiverType(ll) > -1 And pl.HexObj(ai.GetRealX(i, Left), k + Top).Bridge(ll) = False Then
                                                    st += Me.ai.game.Data.RiverTypeObj(pl.HexObj(ai.GetRealX(i, Left), k + Top).RiverType(ll)).MovePenalty(MoveType)
                                                End If

                                                ' DC5: River without road ... extra move cost
                                                If extraCostMultiForRivWithoutRoad > 0 AndAlso pl.HexObj(ai.GetRealX(i, Left), k + Top).RiverType(ll) > -1 AndAlso pl.HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll) = -1 Then
                                                    ' Unroaded river sides are multiplied after the
                                                    ' penalty, so the 5 above with a multiplier of 2
                                                    ' becomes 10. A roaded side that reaches this branch
                                                    ' because roads are not allowed for it is not
                                                    ' multiplied.
                                                    st *= extraCostMultiForRivWithoutRoad
                                                End If

                                                ' Free-as-road rule: while the source's budget
                                                ' exceeds the step and allRoadsAPX is positive, the
                                                ' step is set to three times allRoadsAPX and any
                                                ' excess is charged to the budget. Example: budget
                                                ' 20, st 10, allRoadsAPX 2 give st 6 and tempLoss 4,
                                                ' so the neighbour inherits 16. With st 4 the step
                                                ' becomes 6 and nothing is charged.
                                                If FreeRoadAP(i, k) > st And allRoadsAPX > 0 Then
                                                    tempLoss = Math.Max(0, st - allRoadsAPX * 3)
                                                    st = allRoadsAPX * 3
                                                    If FreeRoadAP(.x, .y) < 1 Then
                                                        st = st
                                                    End If
                                                End If
                                            End If

                                            'Check for map33
                                            If maskMatrix.Value(.x, .y) >= 2 Then
                                                ' Mask values of 2 or more multiply the step, so a
                                                ' mask of 3 turns a step of 4 into 12; a mask of 1
                                                ' leaves it unchanged.
                                                st *= maskMatrix.Value(.x, .y)
                                            End If
                                        End If

                                        'IF: coast.pot(i,k)+step<coast.pot(x,y).......
                                        If Me.Value(i, k) + st < Me.Value(.x, .y) Then
                                            'Add to Coastal Point List by its prime value
                                            Me.Value(.x, .y) = Me.Value(i, k) + st
                                            ' The lowered cell is appended even if it is already
                                            ' queued, so it re-expands with its new value.
                                            npl.AddCoord(.x, .y, 0)

                                            ' The step count follows the path that produced the
                                            ' current best value, which need not be the one with
                                            ' the fewest hops.
                                            APXSteps(.x, .y) = APXSteps(i, k) + 1

                                            ' A cell keeps the larger of its own budget and what
                                            ' the source passes on minus what this step consumed.
                                            ' The budget is updated only when the value improves.
                                            If tempLoss > 0 Then
                                                FreeRoadAP(.x, .y) = Math.Max(FreeRoadAP(.x, .y), FreeRoadAP(i, k) - tempLoss)
                                            Else
                                                FreeRoadAP(.x, .y) = Math.Max(FreeRoadAP(.x, .y), FreeRoadAP(i, k))
                                            End If

                                        End If
                                    End If
                                End If
                            End With

                        End If

                    Next

                End If

                init += 1
            End While
            'Next Cycle
        Next

        npl = Nothing

    End Sub


    ''' <summary>
    ''' Two passes over one list, only between cells with equal ownerMatrix values. Pass 1 follows
    ''' only road sides; pass 2 rereads the list from the start and also takes unroaded sides, but
    ''' only into cells never lowered before. There is no mask, no AIBlock test and no port rule
    ''' here, and the limit is the plain supply range.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_SETheaterOnly_SuperSpeed(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, Optional ByVal maxSteps As Integer = 9999)


        Dim st As Integer

        ' APXSteps serves as a flag: 0 means the cell has not been lowered in either pass, 1 means
        ' it has.
        Dim APXSteps(Me.Width + 2, Me.Height + 2) As Integer

        Dim i, k, kk, init As Integer
        Dim ll As Integer

        Dim Prio_APX As Integer

        Dim PlC As Integer

        Prio_APX = (ai.VAR_SUPPLY_MAXIMUM_RANGE)

        'List the Coastal tiles
        Dim npl As New CoordList


        For i = 0 To Me.Width
            For k = 0 To Me.Height
                ' Seeds are the cells already below the supply range; the same list carries both
                ' passes.
                If Me.Value(i, k) < Prio_APX Then
                    npl.AddCoord(i, k, 0)
                End If
            Next
        Next

        init = 0

        Dim mmin = 2
        Dim mmax = 1
        ' mmax and mmin make PlC run 1 then 2, and the While reads the same npl in both passes.
        For PlC = mmax To mmin
            While init <= npl.counter

                '*******************
                'List from which tile it expands
                i = npl.coord(init).x : k = npl.coord(init).y

                ' Only cells still below the range expand; a cell lowered to the range or above
                ' keeps its value but stops there.
                If Me.Value(i, k) < Prio_APX Then
                    For ll = 0 To 5
                        'Determine neighbouring tiles
                        If Me.ai.TempHexNeighbour(i, k, ll).onmap = True Then

                            With Me.ai.TempHexNeighbour(i, k, ll)
                                'Not Higher than Matrix dimensions

                                If .x <= Me.Width And .y <= Me.Height AndAlso ownerMatrix.Value(i, k) = ownerMatrix.Value(.x, .y) Then

                                    ' kx is the map column of the source hex, from which road and
                                    ' river sides are read; terrain comes from the destination
                                    ' column kxt.
                                    Dim kx As Integer = ai.GetRealX(i, Left)
                                    ' Pass 1 takes only road sides. Pass 2 takes any side, but
                                    ' only into a cell whose flag is still 0, so cells lowered in
                                    ' pass 1, or earlier in pass 2, keep their first value. Seeds
                                    ' keep flag 0 and can still be lowered.
                                    If (PlC = 1 And ai.game.Data.MapObj(0).HexObj(kx, k + Top).RoadType(ll) > -1) Or (PlC = 2 And APXSteps(.x, .y) = 0) Then
                                        Dim kxt As Integer = ai.GetRealX(.x, Left)
                                        ' Road sides take the lower of terrain and road override,
                                        ' floored at 1. Other sides take terrain plus the river
                                        ' penalty, and here Bridge is not consulted.
                                        If ai.game.Data.MapObj(0).HexObj(kx, k + Top).RoadType(ll) > -1 Then
                                            st = Me.ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(kxt, .y + Top).LandscapeType).MoveCost(MoveType)
                                            If Me.ai.game.Data.RoadTypeObj(ai.game.Data.MapObj(0).HexObj(kx, k + Top).RoadType(ll)).MoveCostOverrule(MoveType) < st Then
                                                st = Me.ai.game.Data.RoadTypeObj(ai.game.Data.MapObj(0).HexObj(kx, k + Top).RoadType(ll)).MoveCostOverrule(MoveType)
                                            End If
                                            st = Math.Max(st, 1)
                                        Else
                                            st = Me.ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(kxt, .y + Top).LandscapeType).MoveCost(MoveType)
                                            If ai.game.Data.MapObj(0).HexObj(kx, k + Top).RiverType(ll) > -1 Then
                                                st += Me.ai.game.Data.RiverTypeObj(ai.game.Data.MapObj(0).HexObj(kx, k + Top).RiverType(ll)).MovePenalty(MoveType)
                                            End If
                                        End If

                                        ' Flooring at 1 makes every step strictly raise the value,
                                        ' so zero-cost loops cannot re-list cells endlessly.
                                        If st < 1 Then
                                            st = 1
                                        End If

                                        If Me.Value(i, k) + st < Me.Value(.x, .y) Then
                                            Me.Value(.x, .y) = Me.Value(i, k) + st
                                            npl.AddCoord(.x, .y, 0)
                                            ' Setting the flag blocks any later pass-2 entry into
                                            ' this cell.
                                            APXSteps(.x, .y) = 1
                                        End If

                                    End If
                                End If

                            End With

                        End If

                    Next
                End If

                init += 1
            End While

            ' Rewind the reader so pass 2 expands every cell listed so far, seeds included.
            If PlC = 1 Then
                init = 0
            End If
        Next

        npl = Nothing

    End Sub


    ''' <summary>
    ''' Expands inside an optional rectangle limX..limX2, limY..limY2 with ownership and port rules,
    ''' optional enemy penalties, and a river-crossing mode driven by riverCostExtraAp. A step costs
    ''' terrain times nonRoadCostMod, lowered by a road override where roads apply, plus river
    ''' penalties. Entering non-OWNER cells, or OWNER cells close to enemies, adds further cost.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, Optional ByVal IgnoreOwner As Boolean = False, Optional ByVal NoNeutral As Boolean = False, Optional ByVal useRoads As Boolean = True, Optional ByVal extraForEnemy As Integer = 0, Optional ByVal NeverRoads As Boolean = False, Optional ByVal nonRoadCostMod As Single = 1.0F, Optional ByVal riverCostExtraAp As Integer = 0, Optional enemyDist As AIMatrix = Nothing, Optional ByVal limX As Integer = -1, Optional ByVal limY As Integer = -1, Optional ByVal limX2 As Integer = -1, Optional ByVal limY2 As Integer = -1)

        ' playerdependent

        '******************
        Dim qx As Boolean
        '******************

        Dim st, i, k, kk, init As Integer
        Dim PlC, ll As Integer

        Dim MovedPath(ai.game.Data.MapObj(0).MapWidth, ai.game.Data.MapObj(0).MapHeight) As Integer


        'APX*****************
        Dim useRoadAPX(Me.Width, Me.Height) As Boolean
        Dim Prio_APX As Integer
        '*******************

        If DrawMod.TGame.Data.Product >= 7 Then
            Prio_APX = ai.VAR_SUPPLY_MAXIMUM_RANGE
        Else
            Prio_APX = (ai.VAR_SUPPLY_MAXIMUM_RANGE * 2)
        End If

        ' Example: range 100 with Product below 7 gives 200, and a positive extraForEnemy makes it
        ' 600 so cells reached at these higher costs can still expand. Any positive
        ' riverCostExtraAp sets the limit to 5000 instead.
        If extraForEnemy > 0 Then
            Prio_APX *= 3
        End If

        If riverCostExtraAp > 0 Then
            Prio_APX = 5000
        End If

        '*******************

        'List the Coastal tiles
        Dim npl As New CoordList(((Me.Width + 1) * (Me.Height + 1) * 2))

        ' Without limX the whole matrix is searched. When limX is given, all four limits must be
        ' given and must lie inside Me; both seeds and neighbours are kept inside the inclusive
        ' rectangle.
        If limX = -1 Then
            limX = 0 : limY = 0 : limX2 = Me.Width : limY2 = Me.Height
        End If

        For i = limX To limX2
            For k = limY To limY2
                If Me.Value(i, k) < Prio_APX Then
                    npl.AddCoord(i, k, 0)
                End If
            Next
        Next

        init = 0
        ' FIFO reading of npl, as in the first method: lowered cells are appended and read again
        ' later.
        While init <= npl.counter

            '*******************
            'List from which tile it expands
            i = npl.coord(init).x : k = npl.coord(init).y

            If Me.Value(i, k) < Prio_APX Then
                For ll = 0 To 5
                    'Determine neighbouring tiles
                    If Me.ai.TempHexNeighbour(i, k, ll).onmap = True Then

                        With Me.ai.TempHexNeighbour(i, k, ll)
                            'Not Higher than Matrix dimensions

                            If .x >= limX And .y >= limY And .x <= limX2 And .y <= limY2 Then
                                Dim process As Boolean = False
                                'Controls process variable
                                st = 1

                                ' There are three entry rules. Between equal owners (or any with
                                ' IgnoreOwner), entry into a non-zero owner is allowed. From an
                                ' owner-0 source into an OWNER cell, entry is allowed only if that
                                ' destination is a port. From an OWNER cell into an owner-0 cell,
                                ' entry is allowed only if the source is a port. NoNeutral
                                ' disables both port rules.
                                If (ownerMatrix.Value(i, k) = ownerMatrix.Value(.x, .y) Or IgnoreOwner = True) And ownerMatrix.Value(.x, .y) <> 0 Then
                                    process = True
                                ElseIf ownerMatrix.Value(i, k) = 0 And (IgnoreOwner = True Or ownerMatrix.Value(.x, .y) = OWNER) And NoNeutral = False Then
                                    If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(.x, Left), .y + Top, 0) = True Then
                                        process = True
                                    Else
                                        process = False
                                    End If
                                ElseIf (IgnoreOwner = True Or ownerMatrix.Value(i, k) = OWNER) And ownerMatrix.Value(.x, .y) = 0 And NoNeutral = False Then
                                    If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(i, Left), k + Top, 0) = True Then
                                        process = True
                                    Else
                                        process = False
                                    End If
                                End If

                                If Me.ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).LandscapeType).AIBlock > 0 Then
                                    process = False
                                End If

                                ' In river mode a cell holding 9999 or more is never entered, so
                                ' callers can wall cells off by prefilling that value.
                                If riverCostExtraAp > 0 AndAlso Me.Value(.x, .y) >= 9999 Then
                                    process = False
                                End If

                                If process = True Then

                                    'PlC: 1=Roads, 2=NoRoads
                                    If NeverRoads = False And ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll) > -1 And (useRoads = True Or (useRoads = False And ownerMatrix.Value(i, k) = 1)) Then

                                        st = Me.ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).LandscapeType).MoveCost(MoveType)

                                        If nonRoadCostMod <> 1.0F Then
                                            ' The Single product is converted back to Integer by
                                            ' rounding half to even, so terrain 3 times 1.5 gives
                                            ' 4.5, stored as 4. The multiplier applies before the
                                            ' road comparison, so a road override below the scaled
                                            ' cost still wins.
                                            st = st * nonRoadCostMod
                                        End If

                                        If Me.ai.game.Data.RoadTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll)).MoveCostOverrule(MoveType) < st Then
                                            st = Me.ai.game.Data.RoadTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).RoadType(ll)).MoveCostOverrule(MoveType)
                                        End If
                                        st = Math.Max(st, 1)
                                    Else
                                        st = Me.ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).LandscapeType).MoveCost(MoveType)

                                        If nonRoadCostMod <> 1.0F Then
                                            st = st * nonRoadCostMod
                                        End If

                                        st = Math.Max(st, 1)
                                    End If
                                    ' Unbridged river sides add their penalty on both branches,
                                    ' except when NeverRoads is set.
                                    If ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).RiverType(ll) > -1 And ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).Bridge(ll) = False Then
                                        If NeverRoads = False Then
                                            st += ai.game.Data.RiverTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).RiverType(ll)).MovePenalty(MoveType)
                                        End If
                                    End If

                                    ' With riverCostExtraAp of 1000 or more and
                                    ' VAR_DC5_ALGO_ALLOWED 1, steps shrink to a tenth, rounded
                                    ' half to even and floored at 1: 25 becomes 2, and 5 becomes
                                    ' 1.
                                    If riverCostExtraAp >= 1000 And ai.VAR_DC5_ALGO_ALLOWED = 1 Then
                                        st = Math.Max(1, CInt(st / 10))
                                    End If
                                    If riverCostExtraAp > 0 Then


                                        If .x = 6 And .y = 5 Then
                                            process = process
                                        End If

                                        ' Any river side whose type has TempDefenseBonus above 50
                                        ' adds riverCostExtraAp, bridged or not. Example: source
                                        ' 120, step 2, extra 1000 give 1122.
                                        If ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).RiverType(ll) > -1 Then
                                            If ai.game.Data.RiverTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(i, Left), k + Top).RiverType(ll)).TempDefenseBonus > 50 Then
                                                st += riverCostExtraAp
                                            Else
                                                st = st
                                            End If
                                        End If
                                    End If

                                    Dim APXCost As Integer = 0

                                    ' Entering a non-OWNER cell adds extraForEnemy. When the hex
                                    ' holds units (UnitCounter above -1) and NeverRoads is off, it
                                    ' also adds extraForEnemy times min(3, UnitCounter + 1).
                                    ' Example: with extraForEnemy 10, UnitCounter 0 adds 20 in
                                    ' all, and UnitCounter 4 adds 40.
                                    If ownerMatrix.Value(.x, .y) <> OWNER Then
                                        st += extraForEnemy

                                        If NeverRoads = False Then
                                            If ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).UnitCounter > -1 Then
                                                st += extraForEnemy * Math.Min(3, (ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).UnitCounter + 1))
                                            End If
                                        End If
                                    ElseIf IsNothing(enemyDist) = False Then

                                        ' For OWNER cells, enemyDist values 1, 2 and 3 add 40, 20
                                        ' and 10; other values add nothing.
                                        If enemyDist.Value(.x, .y) = 1 Then
                                            st += 40
                                        End If
                                        If enemyDist.Value(.x, .y) = 2 Then
                                            st += 20
                                        End If
                                        If enemyDist.Value(.x, .y) = 3 Then
                                            st += 10
                                        End If
                                    End If

                                    'IF: coast.pot(i,k)+step<coast.pot(x,y).......
                                    If Me.Value(i, k) + st - APXCost < Me.Value(.x, .y) - MovedPath(.x, .y) Then
                                        'Add to Coastal Point List by its prime value
                                        Me.Value(.x, .y) = Me.Value(i, k) + st
                                        ' APXCost is 0 and MovedPath only ever receives it, so the
                                        ' test above is a plain Value(i, k) + st < Value(x, y).
                                        ' The lowered cell is appended again for re-expansion.
                                        npl.AddCoord(.x, .y, 0)
                                        MovedPath(.x, .y) = APXCost
                                        useRoadAPX(.x, .y) = False
                                    End If
                                End If
                            End If
                        End With
                    End If
                Next
            End If

            init += 1
        End While

        npl = Nothing
    End Sub
    ''' <summary>
    ''' Reads terrain, road and river data into arrays once and runs each pass on a fixed-size
    ''' circular queue. Pass 1 follows only road sides into OWNER cells not blocked by AIBlock. Pass
    ''' 2 restarts from roaded sources and from cells lowered in pass 1, and follows every side into
    ''' OWNER cells.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrixFAST_aiWritten(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer)
        'playerdependent

        Dim queueLength As Integer
        Dim MaxX As Integer = Me.Width
        Dim MaxY As Integer = Me.Height

        Dim apCostToTraverseHex As Integer
        Dim apCostToTraverseRoadExtra As Integer

        Dim c, c_x, c_y, n, n_x, n_y, kx As Integer
        Dim mc, mk, ml As Integer

        Dim www As Integer
        Dim sourceAP As Integer


        'this DataClass instance is used to store global game data
        Dim d As DataClass = ai.game.Data
        'this MapClass instance is used to store map data
        Dim mp As MapClass = d.MapObj(0)


        Dim t As Integer ' current terrain type
        Dim ti() As LandscapeTypeClass ' static terrain data
        Dim lt0 As LandscapeTypeClass ' terrain data of the current hex
        Dim coast(,) As Integer
        ' Contains the move cost into every hex
        Dim land(,) As Boolean
        ' Contains the AI-block status for every hex in the current theater
        Dim roadHex(,) As Boolean
        ' Contains flag whether a hex has a road on any of its sides
        Dim coastbk(,) As Boolean
        ' Contains flag for backtrack/bridgehead calculation - If a hex has flag set it is a starting point for the next pass
        Dim hr0 As HexClass
        ' Current map hex
        Dim hr1 As HexClass
        ' Current map hex for river data
        Dim rt, rr As Integer
        ' Road type and river type on the current hex side
        Dim rd0 As Boolean
        ' Is there a road?
        Dim rs0 As Boolean
        Dim nd0 As Integer
        ' Neighbour direction to consider
        Dim rv0(,,) As Boolean
        ' Road side flags
        Dim rp0(,,) As Integer
        ' River penalties
        Dim rp0a(,,) As Integer
        ' Road move costs
        Dim tr() As RiverTypeClass
        Dim lrx As Integer, rivdir As Integer
        Dim tt0() As RoadTypeClass

        Dim sAP As Integer, sAPVal As Integer


        ' Get a reference to terrain data array
        ti = d.LandscapeTypeObj
        tr = d.RiverTypeObj
        tt0 = d.RoadTypeObj

        lrx = Left
        rivdir = Top

        ' mc is the seed and expansion limit, taken as the plain supply range with no Product
        ' scaling.
        mc = ai.VAR_SUPPLY_MAXIMUM_RANGE

        ' Arrays get one spare row and column; the per-side arrays hold one entry for each of the
        ' six sides.
        ReDim coast(MaxX + 1, MaxY + 1), land(MaxX + 1, MaxY + 1), roadHex(MaxX + 1, MaxY + 1)
        ReDim rv0(MaxX + 1, MaxY + 1, 5), rp0a(MaxX + 1, MaxY + 1, 5), rp0(MaxX + 1, MaxY + 1, 5), coastbk(MaxX + 1, MaxY + 1)

        ' Put the move costs into a 2-D array
        For mk = 0 To MaxX
            For ml = 0 To MaxY
                ' Terrain and road sides are read from the hex at mk + Left, and river sides from
                ' the hex at GetRealX(mk, Left).
                hr0 = mp.HexObj(mk + lrx, ml + rivdir)

                t = hr0.LandscapeType
                lt0 = ti(t)
                ' coast holds the MoveCost of entering each cell.
                coast(mk, ml) = lt0.MoveCost(MoveType)

                ' Set land status - If set, the hex has a non-zero AIBlock value
                land(mk, ml) = lt0.AIBlock > 0

                kx = ai.GetRealX(mk, lrx)
                hr1 = mp.HexObj(kx, ml + rivdir)

                ' Is there a road on the hex
                rd0 = False
                For nd0 = 0 To 5
                    rt = hr0.RoadType(nd0)
                    ' Set local flag
                    rs0 = rt > -1
                    ' Set entry in neighbours array
                    rv0(mk, ml, nd0) = rs0
                    ' If road side flag is set, read into road costs array
                    If rs0 = True Then
                        rd0 = True
                        ' rp0a holds the road override per side. A side without a road holds
                        ' Integer.MaxValue, so the later minimum falls back to terrain cost; the
                        ' sentinel is only compared, never added.
                        rp0a(mk, ml, nd0) = tt0(rt).MoveCostOverrule(MoveType)
                    Else
                        rp0a(mk, ml, nd0) = Integer.MaxValue
                    End If

                    rr = hr1.RiverType(nd0)

                    ' rp0 holds the penalty of an unbridged river side and 0 otherwise, so it can
                    ' always be added.
                    If rr > -1 AndAlso Not hr1.Bridge(nd0) Then
                        rp0(mk, ml, nd0) = tr(rr).MovePenalty(MoveType)
                    Else
                        rp0(mk, ml, nd0) = 0
                    End If

                Next
                roadHex(mk, ml) = rd0
            Next
        Next


        ' Since this may be called several times per AI turn, limit the max array size
        ' ... otherwise it would grow longer each time, causing poor performance

        ' Therefore create a new queue with a constant size
        queueLength = (MaxX + 1) * (MaxY + 1) * 2
        Dim xQueue(queueLength - 1), yQueue(queueLength - 1) As Integer
        ' define an integer array to hold the X and Y coordinate values - The size is constant

        ' Queue head and tail
        n = 0
        c = 0

        'Put supply sources back into the matrix
        For c_x = 0 To MaxX
            For c_y = 0 To MaxY
                ' Seeds enter pass 1, and those with a road on any side are also flagged for pass
                ' 2.
                If Me.Value(c_x, c_y) < mc Then
                    xQueue(c) = c_x
                    yQueue(c) = c_y
                    c += 1
                    ' Increase C with each entry, and wrap to zero when it reaches the end of the array
                    If c = queueLength Then
                        c = 0
                    End If
                    ' Sources with a road are starting points for the next pass
                    If roadHex(c_x, c_y) Then
                        coastbk(c_x, c_y) = True
                    End If
                End If
            Next

        Next

        ' Pass 1 crosses road sides only.
        Do While c <> n
            ' Assign X and Y values from the queue
            c_x = xQueue(n)
            c_y = yQueue(n)


            n += 1

            ' Increase N with each entry, and wrap to zero when it reaches the end of the array
            If n = queueLength Then
                n = 0
            End If


            www = Me.Value(c_x, c_y)

            ' Only cells below mc expand; a cell lowered to mc or above keeps the value but stops
            ' there.
            If www < mc Then

                For nd0 = 0 To 5 ' Loop through neighbours

                    With ai.TempHexNeighbour(c_x, c_y, nd0)

                        If .onmap Then
                            n_x = .x
                            n_y = .y

                            If n_x >= 0 AndAlso n_y >= 0 AndAlso n_x <= MaxX AndAlso n_y <= MaxY Then

                                ' Only road connections in this pass
                                If rv0(c_x, c_y, nd0) = False Then
                                    Continue For
                                End If

                                ' Only OWNER cells not blocked by AIBlock can be entered.
                                If ownerMatrix.Value(n_x, n_y) = OWNER Then

                                    If land(n_x, n_y) Then
                                        Continue For
                                    End If

                                    sAP = coast(n_x, n_y)
                                    sAPVal = rp0a(c_x, c_y, nd0)
                                    ' Step = lower of terrain and road override, floored at 1,
                                    ' plus the river penalty; terrain 4, override 1 and penalty 2
                                    ' give 3.
                                    apCostToTraverseRoadExtra = If(sAPVal < sAP, sAPVal, sAP)
                                    If apCostToTraverseRoadExtra < 1 Then
                                        apCostToTraverseRoadExtra = 1
                                    End If
                                    apCostToTraverseRoadExtra = apCostToTraverseRoadExtra + rp0(c_x, c_y, nd0)

                                    apCostToTraverseHex = www + apCostToTraverseRoadExtra
                                    ' Is cost to traverse best so far?
                                    If apCostToTraverseHex < Me.Value(n_x, n_y) Then
                                        ' Set the cost in the matrix
                                        Me.Value(n_x, n_y) = apCostToTraverseHex
                                        ' If so, set flag
                                        coastbk(n_x, n_y) = True
                                        ' Add the neighbour to the end of the processing list so it can expand too
                                        xQueue(c) = n_x
                                        yQueue(c) = n_y
                                        ' Increase C with each entry, and wrap to zero when it reaches the end of the array
                                        c += 1
                                        If c = queueLength Then
                                            c = 0
                                        End If
                                    End If

                                End If

                            End If

                        End If

                    End With
                    ' Next neighbour
                Next nd0
            End If
            ' Next entry from the list
        Loop


        ' Start again, resetting C to zero
        c = 0
        ' Pass 1 left the queue empty, so restarting both ends at 0 drops nothing.
        n = 0

        'Put the flagged hexes back in the queue for the pass without roads
        For c_x = 0 To MaxX
            For c_y = 0 To MaxY
                ' Only flagged cells re-enter. A source with no road side was never flagged and
                ' has no road sides to cross in pass 1, so it expands in neither pass.
                If coastbk(c_x, c_y) = True Then
                    xQueue(c) = c_x
                    yQueue(c) = c_y
                    c += 1
                    If c = queueLength Then
                        c = 0
                    End If
                End If
            Next
        Next

        ' Pass 2 crosses every side; cells lowered here are appended and expand in turn without
        ' being flagged.
        Do While c <> n
            ' Assign X and Y values from the queue
            c_x = xQueue(n)
            c_y = yQueue(n)
            ' Increase N with each entry, and wrap to zero when it reaches the end of the array
            n += 1
            If n = queueLength Then
                n = 0
            End If

            sourceAP = Me.Value(c_x, c_y)

            If sourceAP < mc Then


                For nd0 = 0 To 5 ' Loop through neighbours

                    With ai.TempHexNeighbour(c_x, c_y, nd0)

                        If .onmap Then
                            n_x = .x
                            n_y = .y
                            If n_x >= 0 AndAlso n_y >= 0 AndAlso n_x <= MaxX AndAlso n_y <= MaxY AndAlso ownerMatrix.Value(n_x, n_y) = OWNER Then

                                'Is neighbour a blocked hex?
                                If land(n_x, n_y) Then
                                    Continue For
                                End If

                                ' Find movement cost into neighbouring square
                                sAP = coast(n_x, n_y)
                                sAPVal = rp0a(c_x, c_y, nd0)
                                ' Same step rule as pass 1, but a side without a road takes the
                                ' terrain cost through the MaxValue sentinel. Example: terrain 4
                                ' across an unbridged river with penalty 2 gives 6.
                                apCostToTraverseRoadExtra = If(sAPVal < sAP, sAPVal, sAP)
                                If apCostToTraverseRoadExtra < 1 Then
                                    apCostToTraverseRoadExtra = 1
                                End If
                                apCostToTraverseRoadExtra = apCostToTraverseRoadExtra + rp0(c_x, c_y, nd0)

                                apCostToTraverseHex = sourceAP + apCostToTraverseRoadExtra
                                ' Is cost to traverse best so far?
                                If apCostToTraverseHex < Me.Value(n_x, n_y) Then
                                    ' Set the cost in the matrix
                                    Me.Value(n_x, n_y) = apCostToTraverseHex

                                    ' Add the neighbour to the end of the processing list so it can expand too
                                    xQueue(c) = n_x
                                    yQueue(c) = n_y
                                    ' Increase C with each entry, and wrap to zero when it reaches the end of the array
                                    c += 1
                                    If c = queueLength Then
                                        c = 0
                                    End If

                                End If

                            End If
                        End If

                    End With
                    ' Next neighbour
                Next nd0

            End If


            ' Next entry from the list
        Loop



    End Sub


    ''' <summary>
    ''' Two passes with CoordList work lists. Pass 1 follows only road sides into OWNER cells not
    ''' blocked by AIBlock, and PassableFromNeighbour marks roaded seeds and every cell lowered in
    ''' pass 1. Pass 2 rebuilds the list from the marked cells and follows all sides with the same
    ''' rule. Roads and landscape are read at x + Left, rivers at GetRealX(x, Left).
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrixFAST(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer)

        'playerdependent


        Dim sourceAP As Integer


        Dim c, c_x, c_y, nr0, n_x, n_y, kx, i, k, g As Integer

        Dim mc As Integer

        Dim Stn1 As Boolean

        'this DataClass instance is used to store global game data
        Dim d As DataClass = ai.game.Data
        'this MapClass instance is used to store map data
        Dim mp As MapClass = d.MapObj(0)

        mc = ai.VAR_SUPPLY_MAXIMUM_RANGE

        Dim Processed As CoordList

        Processed = New CoordList(((Me.Width + 1) * (Me.Height + 1) * 2))

        Dim PassableFromNeighbour(Me.Width + 1, Me.Height + 1) As Boolean

        Dim minX As Integer = 0
        Dim maxX As Integer = Me.Width
        Dim minY As Integer = 0
        Dim maxY As Integer = Me.Height


        For c_x = minX To maxX
            For c_y = minY To maxY
                If Me.Value(c_x, c_y) < mc Then
                    Processed.AddCoord(c_x, c_y, 0)

                    ' Seeds for which HasHexRoad reports a road are marked as pass-2 starting
                    ' points; other seeds are not relisted there.
                    If DrawMod.TGame.HandyFunctionsObj.HasHexRoad(ai.GetRealX(c_x, Left), c_y + Top, 0) Then
                        PassableFromNeighbour(c_x, c_y) = True
                    End If
                End If
            Next
        Next


        c = 0
        ' Pass 1 reads the list while appending to it, and a cell is relisted each time its value
        ' drops.
        While c <= Processed.counter
            ' Assign X and Y values from the list
            c_x = Processed.coord(c).x
            c_y = Processed.coord(c).y

            ' Only cells below mc expand; a cell lowered to mc or above keeps the value but stops
            ' there.
            If Me.Value(c_x, c_y) < mc Then

                ' Loop through neighbours
                For nr0 = 0 To 5

                    If ai.TempHexNeighbour(c_x, c_y, nr0).onmap Then
                        With ai.TempHexNeighbour(c_x, c_y, nr0)

                            n_x = .x
                            n_y = .y

                            If n_x >= minX AndAlso n_y >= minY AndAlso n_x <= maxX AndAlso n_y <= maxY Then

                                ' Find out if this tile has a road
                                If mp.HexObj(c_x + Left, c_y + Top).RoadType(nr0) > -1 Then

                                    Stn1 = False

                                    'Default

                                    sourceAP = 1


                                    'Terrain
                                    If ownerMatrix.Value(n_x, n_y) = OWNER Then
                                        Stn1 = True
                                    End If

                                    If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(n_x, Left), n_y + Top).LandscapeType).AIBlock > 0 Then
                                        Stn1 = False
                                    End If

                                    If Stn1 = True Then


                                        If mp.HexObj(c_x + Left, c_y + Top).RoadType(nr0) > -1 Then
                                            'Startposition
                                            sourceAP = ai.game.Data.LandscapeTypeObj(mp.HexObj(n_x + Left, n_y + Top).LandscapeType).MoveCost(MoveType)
                                            If ai.game.Data.RoadTypeObj(mp.HexObj(c_x + Left, c_y + Top).RoadType(nr0)).MoveCostOverrule(MoveType) < sourceAP Then
                                                sourceAP = ai.game.Data.RoadTypeObj(mp.HexObj(c_x + Left, c_y + Top).RoadType(nr0)).MoveCostOverrule(MoveType)
                                            End If
                                        Else
                                            sourceAP = ai.game.Data.LandscapeTypeObj(mp.HexObj(n_x + Left, n_y + Top).LandscapeType).MoveCost(MoveType)
                                        End If

                                        sourceAP = Math.Max(sourceAP, 1)

                                        If mp.HexObj(ai.GetRealX(c_x, Left), c_y + Top).RiverType(nr0) > -1 AndAlso mp.HexObj(ai.GetRealX(c_x, Left), c_y + Top).Bridge(nr0) = False Then
                                            sourceAP += ai.game.Data.RiverTypeObj(mp.HexObj(ai.GetRealX(c_x, Left), c_y + Top).RiverType(nr0)).MovePenalty(MoveType)
                                        End If

                                        ' Is cost to traverse best so far?
                                        If Me.Value(c_x, c_y) + sourceAP < Me.Value(n_x, n_y) Then

                                            Me.Value(n_x, n_y) = Me.Value(c_x, c_y) + sourceAP
                                            Processed.AddCoord(n_x, n_y, 0)
                                            ' Mark the cell so pass 2 also expands from it.
                                            PassableFromNeighbour(n_x, n_y) = True


                                        End If
                                    End If
                                End If
                            End If
                        End With
                    End If
                Next
            End If

            c += 1
        End While


        ' A fresh list holds only the marked cells; the pass-1 list is dropped.
        Processed = New CoordList(((Me.Width + 1) * (Me.Height + 1) * 2))


        For i = minX To maxX
            For k = minY To maxY
                If PassableFromNeighbour(i, k) Then
                    Processed.AddCoord(i, k, 0)
                End If
            Next
        Next


        c = 0
        ' Pass 2 follows every side; cells lowered here are appended and expand in turn, with no
        ' further marking needed.
        While c <= Processed.counter
            ' Assign X and Y values from the list
            c_x = Processed.coord(c).x
            c_y = Processed.coord(c).y


            If Me.Value(c_x, c_y) < mc Then

                ' Loop through neighbours
                For nr0 = 0 To 5

                    If ai.TempHexNeighbour(c_x, c_y, nr0).onmap Then
                        With ai.TempHexNeighbour(c_x, c_y, nr0)

                            n_x = .x
                            n_y = .y

                            If n_x >= minX AndAlso n_y >= minY AndAlso n_x <= maxX AndAlso n_y <= maxY Then

                                Stn1 = False

                                'Default
                                sourceAP = 1

                                'Terrain
                                If ownerMatrix.Value(n_x, n_y) = OWNER Then
                                    Stn1 = True
                                End If

                                If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(n_x, Left), n_y + Top).LandscapeType).AIBlock > 0 Then
                                    Stn1 = False
                                End If

                                If Stn1 = True Then
                                    'Startposition

                                    If mp.HexObj(c_x + Left, c_y + Top).RoadType(nr0) > -1 Then
                                        sourceAP = ai.game.Data.LandscapeTypeObj(mp.HexObj(n_x + Left, n_y + Top).LandscapeType).MoveCost(MoveType)
                                        If ai.game.Data.RoadTypeObj(mp.HexObj(c_x + Left, c_y + Top).RoadType(nr0)).MoveCostOverrule(MoveType) < sourceAP Then
                                            sourceAP = ai.game.Data.RoadTypeObj(mp.HexObj(c_x + Left, c_y + Top).RoadType(nr0)).MoveCostOverrule(MoveType)
                                        End If
                                    Else
                                        sourceAP = ai.game.Data.LandscapeTypeObj(mp.HexObj(n_x + Left, n_y + Top).LandscapeType).MoveCost(MoveType)
                                    End If

                                    sourceAP = Math.Max(sourceAP, 1)

                                    If mp.HexObj(ai.GetRealX(c_x, Left), c_y + Top).RiverType(nr0) > -1 AndAlso mp.HexObj(ai.GetRealX(c_x, Left), c_y + Top).Bridge(nr0) = False Then
                                        sourceAP += ai.game.Data.RiverTypeObj(mp.HexObj(ai.GetRealX(c_x, Left), c_y + Top).RiverType(nr0)).MovePenalty(MoveType)
                                    End If

                                    ' Is cost to traverse best so far?
                                    If Me.Value(c_x, c_y) + sourceAP < Me.Value(n_x, n_y) Then

                                        Me.Value(n_x, n_y) = Me.Value(c_x, c_y) + sourceAP
                                        Processed.AddCoord(n_x, n_y, 0)

                                    End If

                                End If
                            End If

                        End With
                    End If

                Next
            End If

            c += 1
        End While

        Processed = Nothing

    End Sub

End Class
