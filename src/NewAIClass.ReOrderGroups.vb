' Reorganises the AI unit groups of the regime whose turn it is. Group data sits in parallel
' arrays indexed by group number (GroupName, GroupType, GroupHis and the Corps* arrays), and units
' point at groups through AIGroup, TempGroup and their flank fields, so every change to a group
' index must be matched in all of them. The routine first flood-fills FriendlySupply outward from
' supply-source areas. It then sizes the arrays to the highest group in use, totals unit counts
' and strength per group, and merges groups that share source, target and start location,
' renumbering unit references and recounting afterwards. Finally it splits off new groups (alarm
' groups that hold threatened own areas, detachments that strike weak neighbouring enemy areas,
' and reinforcement groups emptied out of every group with a type above 5) and logs the resulting
' membership.
Option Strict Off
Imports System.Math
Partial Public Class NewAIClass
#Region "AIFORMATIONS"
    ''' <summary>
    ''' alllog only gates the AddLog calls, so the reorganisation runs the same either way.
    ''' GroupCounter, the group arrays, AreaCount and the area tables (AreaCenter, AreaNarrowBorder,
    ''' AreaSupplyBorderEither and the rest) must already be set up, because every phase indexes
    ''' them directly without range checks.
    ''' </summary>
    Sub ReOrderGroups(ByVal alllog As Boolean)
        'towns are NOT included in the division
        Dim k As Integer
        ' Group1 is the group dissolved by a merge. Its units move into Group2, which survives,
        ' although Group2's index drops by one when it lies above Group1.
        Dim Group1 As Integer
        Dim Group2 As Integer

        ' Per-group unit count, filled below from qualifying units and grown with the other group
        ' arrays. The merge size cap, the donor filters of the split phases and the reinforcement
        ' test all read it. It is local, so nothing carries over from an earlier call.
        Dim ALGroupSourceCounter(GroupCounter) As Integer
        ' Without Preserve this ReDim zeroes every entry, so the strength sums built below start
        ' from nothing on each call.
        ReDim CorpsStrength(GroupCounter)
        ''store the whole corps strength for reorder group

        MakeTempCategories(False)

        ' FoundSupplySource is reused as a found-something flag in several phases: first for
        ' seeding and driving the supply flood fill, later for whether a threatened or enemy area
        ' is already covered by a group.
        Dim FoundSupplySource As Integer
        Dim l As Integer
        ' Holds the AreaSteps count between a donor group's source area and the area being covered
        ' in the split phases.
        Dim SupplyLevel As Integer
        Dim m As Integer
        Dim NeighbourArea As Integer
        Dim z As Integer
        Dim x As Integer
        ' Unit index returned by GetGroupHQ for the surviving group. The AI orders of that unit
        ' are copied onto every merged unit.
        Dim HQGroup As Integer
        Dim t As Integer
        Dim p As Integer
        ' groupi is reused: merge partner in the merge loop, index of a freshly created group in
        ' the alarm and detachment phases, and loop index in the reinforcement and log phases.
        Dim groupi As Integer
        Dim GroupValue As Integer
        ' A holds the donor group whose units are split off into a newly created group.
        Dim A As Integer
        Dim By As Integer
        Dim HQArea As Integer
        Dim SourceNumber As Integer
        Dim UnitCount As Integer
        Dim Area As Integer
        Dim j2 As Integer
        Dim NewGroup As Integer
        Dim UnitDistance As Integer
        ' TheList ranks donor groups, TheListB ranks the units of a donor for alarm groups and
        ' detachments, and TheListC does the same for reinforcement groups.
        Dim TheList As SimpleList
        Dim TheListB As SimpleList
        Dim TheListC As SimpleList

        '******************************************
        '***** find all the groups in supply 
        Dim FriendlyUnitOnArea() As Integer
        Dim EnemyUnitOnArea() As Integer

        Dim hasdownline As Integer
        ReDim FriendlyUnitOnArea(AreaCount)
        ReDim EnemyUnitOnArea(AreaCount)
        ' FriendlySupply ends as 1 for each area reached by the supply flood fill and 0 otherwise.
        ' The alarm phase only pairs areas whose values match.
        ReDim FriendlySupply(AreaCount)
        ReDim EnemySupply(AreaCount)
        ' atemp2 records the flood-fill layer of each area: 1 for a source, 2 for its direct
        ' neighbours, and so on, with 0 meaning not reached yet.
        ReDim atemp2(AreaCount)

        If alllog = True Then AddLog("REORDER GROUPS")
        If alllog = True Then AddLog("")
        If alllog = True Then AddLog("")

        If alllog = True Then AddLog("Supply Providing Areas:")
        'does regime have online areas
        If game.Data.RuleVar(335) > 0 Then
            ' With this rule value set, sources come from up to four slot blocks of the current
            ' regime, four slots each, starting at the slot the rule value names.
            FoundSupplySource = 0
            ' For block p the flag slot is base + 3 + 4p and the coordinates sit at base + 4p and
            ' base + 1 + 4p. With a base of 100, block 2 reads its flag from slot 111 and its
            ' coordinates from 108 and 109.
            For p = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + p * 4) > 0 Then
                    ' AreaMatrixWide turns the stored coordinate pair into an area number. A
                    ' result of 0 or below means the block yields no usable area.
                    x = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + p * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + p * 4))
                    If x > 0 Then
                        ' The source counts only while the hex at the area centre still resolves
                        ' to the current regime, so a source area held by someone else seeds
                        ' nothing.
                        If x > 0 And GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(x).x, AreaCenter(x).y).Regime) = GetGameDataTurn() Then
                            FoundSupplySource = 1
                            ' Seeding layer 1 is what the flood fill below starts from. A seeded
                            ' area is also marked as in supply.
                            atemp2(x) = 1
                            FriendlySupply(x) = 1
                            If alllog = True Then AddLog(GetAreaName(x, True))
                        End If
                    End If
                    hasdownline = 0
                End If
            Next
        Else
            ' Without the rule value, every area from 0 up is tested with IsAreaSupplySource,
            ' passing game.Data.Turn rather than GetGameDataTurn.
            For x = 0 To AreaCount
                If IsAreaSupplySource(x, game.Data.Turn) Then
                    FoundSupplySource = 1
                    atemp2(x) = 1
                    FriendlySupply(x) = 1
                    If alllog = True Then AddLog(GetAreaName(x, True))
                End If
            Next
        End If

        If alllog = True Then AddLog("")
        If alllog = True Then AddLog("Areas in supply:")
        ' The condition is checked before the first pass, so when no source was seeded the body
        ' never runs and FriendlySupply stays all zero.
        Do Until FoundSupplySource = 0
            FoundSupplySource = 0
            ' l starts at 0, so the first pass expands layer 1, and each later pass expands the
            ' layer added by the pass before.
            l = l + 1
            For HQArea = 1 To AreaCount

                ' Only the newest layer is expanded, which makes the fill breadth first. Source A
                ' marks its neighbour B as 2 on pass 1, and B's neighbour C becomes 3 on pass 2.
                ' The loop ends on the first pass that adds nothing.
                If atemp2(HQArea) = l Then
                    'go thru sources
                    For SourceNumber = 0 To AreaSupplyBorderCount(HQArea)
                        'for each source...look at all neighbours to the area if they are supply sources
                        NeighbourArea = AreaSupplyBorderEither(HQArea, SourceNumber)
                        'only add if neighour is same regime...
                        If atemp2(NeighbourArea) = 0 Then
                            ' A neighbour joins only across a narrow border or a sea connection.
                            ' An area listed as its own neighbour is skipped.
                            If (AreaNarrowBorder(HQArea, NeighbourArea) > 0 Or AreaSeaConnect(HQArea, NeighbourArea)) And NeighbourArea <> HQArea Then
                                ' Ownership is read from the hex at the area centre, so areas
                                ' resolving to another regime stop the spread and the areas behind
                                ' them stay out of supply.
                                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(NeighbourArea).x, AreaCenter(NeighbourArea).y).Regime) = GetGameDataTurn() Then
                                    ' Because atemp2 is non-zero for every reached area, no area
                                    ' is marked twice. Each pass either adds new areas or ends the
                                    ' loop, so it always terminates.
                                    atemp2(NeighbourArea) = atemp2(HQArea) + 1
                                    FoundSupplySource = 1
                                    FriendlySupply(NeighbourArea) = 1
                                    If alllog = True Then AddLog(GetAreaName(NeighbourArea, True))
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Loop

        If alllog = True Then AddLog("")
        If alllog = True Then AddLog("Re-ordering of groups:")

        '*********************************************************
        '******* FIRST : change groupcounter 
        For UnitCount = 0 To game.Data.UnitCounter
            ' This pass only grows GroupCounter to the highest AIGroup found on a unit passing the
            ' filter (PreDef of -1, current regime, AIGroup set, not an HQ, TempCategory 1).
            ' Without it, the counting pass below could index past the end of the group arrays.
            If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And (game.Data.UnitObj(UnitCount).AIGroup > -1 And Not game.Data.UnitObj(UnitCount).IsHQ And game.Data.UnitObj(UnitCount).TempCategory = 1) Then
                    If game.Data.UnitObj(UnitCount).AIGroup > GroupCounter Then
                        GroupCounter = game.Data.UnitObj(UnitCount).AIGroup
                        ' Each group array is grown with Preserve so existing group data survives.
                        ' New slots between the old and new bound start at the type's default
                        ' value.
                        ReDim Preserve GroupName(GroupCounter)
                        ReDim Preserve GroupType(GroupCounter)
                        ReDim Preserve GroupHis(GroupCounter)
                        ReDim Preserve GroupAttack(GroupCounter)
                        ReDim Preserve CorpsTopGroup(GroupCounter)
                        ReDim Preserve GroupDefend(GroupCounter)
                        ReDim Preserve CorpsTopGroup(GroupCounter)

                        ReDim Preserve GroupFallBack(GroupCounter)
                        ReDim Preserve GroupFollowUp(GroupCounter)
                        ReDim Preserve CorpsSource(GroupCounter)
                        ReDim Preserve CorpsTarget(GroupCounter)
                        ReDim Preserve CorpsLandStrength(GroupCounter)
                        ReDim Preserve CorpsStrength(GroupCounter)
                        ReDim Preserve CorpsEngineer(GroupCounter)
                        ReDim Preserve CorpsStance(GroupCounter)
                        ReDim Preserve ALGroupSourceCounter(GroupCounter)
                        ReDim Preserve CorpsStartLoc(GroupCounter)
                    End If
                End If
            End If
        Next

        '********** find the UNIT counter per group
        For UnitCount = 0 To game.Data.UnitCounter
            ' A unit lent to another group through TempGroup is counted, and its power added,
            ' under that group rather than under its AIGroup.
            If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And (game.Data.UnitObj(UnitCount).AIGroup > -1 And Not game.Data.UnitObj(UnitCount).IsHQ And game.Data.UnitObj(UnitCount).TempCategory = 1) Then
                    If game.Data.UnitObj(UnitCount).TempGroup = -1 Then
                        ALGroupSourceCounter(game.Data.UnitObj(UnitCount).AIGroup) += 1
                        ' GetUnitPower is called with the same arguments in every phase, so group
                        ' strength, split caps and donor deductions all use one measure of power.
                        CorpsStrength(game.Data.UnitObj(UnitCount).AIGroup) += GetUnitPower(UnitCount, False, -1, -1, -1, -1, False, 5, False, False, False)
                    Else
                        ALGroupSourceCounter(game.Data.UnitObj(UnitCount).TempGroup) += 1
                        CorpsStrength(game.Data.UnitObj(UnitCount).TempGroup) += GetUnitPower(UnitCount, False, -1, -1, -1, -1, False, 5, False, False, False)
                    End If
                End If
            End If
        Next
        'things like panzer kampfgruppe build directly on major groups, that are not IsHQ
        For Area = 1 To AreaCount
            ' AreaOwner is refreshed from the centre hex of each area. It holds the raw regime
            ' number, and is passed through GetRegime wherever it is compared with the current
            ' turn.
            AreaOwner(Area) = game.Data.MapObj(0).HexObj(AreaCenter(Area).x, AreaCenter(Area).y).Regime
        Next
        ' Groups are tried as merge candidates from the highest index down. The loop bounds are
        ' fixed when the loop starts, so merges that lower GroupCounter do not shorten it.
        For t = GroupCounter To 0 Step -1
            ' Candidates are groups with a type below 1, plus types 1 and 5 when rule value 800 is
            ' 1.
            If GroupType(t) < 1 Or ((GroupType(t) = 1 Or GroupType(t) = 5) And game.Data.RuleVar(800) = 1) Then

                '*************************************************************
                'check if group can join higher HQ group
                'can group G attach to group T?
                '*************************************************************

                '********** LOOP 3badf : group G wants to attach to a group flavored with ALGroupSourceCounter
                For groupi = 0 To GroupCounter
                    ' A partner must share the candidate's source area, be a different group and
                    ' have a type of at most 5.
                    If CorpsSource(t) = CorpsSource(groupi) And Not t = groupi And GroupType(groupi) <= 5 Then
                        ' The combined unit count is capped at 40: groups of 25 and 15 units may
                        ' merge, 25 and 16 may not.
                        If ALGroupSourceCounter(t) + ALGroupSourceCounter(groupi) <= 40 Then
                            '************ both are corps
                            If CorpsTarget(t) = CorpsTarget(groupi) And CorpsStartLoc(t) = CorpsStartLoc(groupi) Then
                                GroupValue = 1
                                If GroupValue = 1 Then
                                    By = 1  'group M wants to attach to a higher level HQ group
                                    If By = 1 Then
                                        ' If the partner's type is below 5, the partner is
                                        ' dissolved into t. Otherwise (type 5) t is dissolved into
                                        ' the partner. For example, t of type 0 with a type 5
                                        ' partner is removed, while t of type 0 with a type 2
                                        ' partner absorbs that partner.
                                        If GroupType(groupi) < 5 Then
                                            Group1 = groupi
                                            Group2 = t
                                        Else
                                            Group1 = t
                                            Group2 = groupi
                                        End If

                                        ' The merge needs the surviving group to have an HQ unit.
                                        ' A result of -1 leaves both groups untouched, and the
                                        ' scan goes on to the next partner.
                                        HQGroup = GetGroupHQ(Group2)
                                        If HQGroup > -1 Then
                                            ' A surviving group whose HQ is flagged by
                                            ' HasThisHQNoSplit takes in no merged group.
                                            If Not HasThisHQNoSplit(HQGroup) Then
                                                If alllog = True Then AddLog("REMOVING group " & GroupName(Group1) & " by adding it to " & GroupName(Group2))
                                                If alllog = True Then AddLog("we do this when a kampfgruppe (not a corps) is exactly mirroring a regular corps or other kampfgruppe group in defend and attack")
                                                ' This running total only affects later candidates
                                                ' in this loop. The counts are rebuilt from the
                                                ' units once all merges are done.
                                                ALGroupSourceCounter(Group2) += ALGroupSourceCounter(Group1)


                                                '****** change the units, group G into group T 
                                                For UnitCount = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                                                        ' And binds tighter than Or, so this reads AIGroup =
                                                        ' Group1 Or (AIGroup = Group2 And TempGroup =
                                                        ' Group1). It catches Group1's own units and
                                                        ' Group2's units that were lent to Group1.
                                                        If game.Data.UnitObj(UnitCount).AIGroup = Group1 Or game.Data.UnitObj(UnitCount).AIGroup = Group2 And game.Data.UnitObj(UnitCount).TempGroup = Group1 Then
                                                            If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And game.Data.UnitObj(UnitCount).PreDef = -1 Then
                                                                game.Data.UnitObj(UnitCount).AIGroup = Group2
                                                                game.Data.UnitObj(UnitCount).TempGroup = -1
                                                                ' Copying the HQ unit's attack, defend, follow-up,
                                                                ' fallback, style and flank orders makes moved units
                                                                ' act with the surviving group. Clearing TempGroup
                                                                ' just above ends any loan.
                                                                game.Data.UnitObj(UnitCount).AIAttack = game.Data.UnitObj(HQGroup).AIAttack
                                                                game.Data.UnitObj(UnitCount).AIDefend = game.Data.UnitObj(HQGroup).AIDefend
                                                                game.Data.UnitObj(UnitCount).AIFollowup = game.Data.UnitObj(HQGroup).AIFollowup
                                                                game.Data.UnitObj(UnitCount).AIFallback = game.Data.UnitObj(HQGroup).AIFallback
                                                                game.Data.UnitObj(UnitCount).AIAttackStyle = game.Data.UnitObj(HQGroup).AIAttackStyle
                                                                game.Data.UnitObj(UnitCount).AILeftFlank = game.Data.UnitObj(HQGroup).AILeftFlank
                                                                game.Data.UnitObj(UnitCount).AIRightFlank = game.Data.UnitObj(HQGroup).AIRightFlank
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                                '****** remove tempgroup as well 
                                                For UnitCount = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                                                        ' Units left in other groups that were only lent to
                                                        ' Group1 lose that link, since Group1 is about to
                                                        ' disappear.
                                                        If (Not game.Data.UnitObj(UnitCount).AIGroup = Group2) And game.Data.UnitObj(UnitCount).TempGroup = Group1 Then
                                                            If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And game.Data.UnitObj(UnitCount).PreDef = -1 Then game.Data.UnitObj(UnitCount).TempGroup = -1
                                                        End If
                                                    End If
                                                Next
                                                ' Strength is carried over before the shift below
                                                ' overwrites Group1's slot.
                                                CorpsStrength(Group2) += CorpsStrength(Group1)
                                                ' Each listed array moves down one slot from Group1,
                                                ' so every group above Group1 gets an index one
                                                ' lower. ALGroupSourceCounter is not shifted because
                                                ' it is recomputed after the merge loop.
                                                For x = Group1 To GroupCounter - 1
                                                    GroupType(x) = GroupType(x + 1)
                                                    GroupName(x) = GroupName(x + 1)
                                                    GroupHis(x) = GroupHis(x + 1)
                                                    CorpsTarget(x) = CorpsTarget(x + 1)
                                                    CorpsSource(x) = CorpsSource(x + 1)
                                                    CorpsStrength(x) = CorpsStrength(x + 1)
                                                    CorpsEngineer(x) = CorpsEngineer(x + 1)
                                                    CorpsStance(x) = CorpsStance(x + 1)
                                                    CorpsStartLoc(x) = CorpsStartLoc(x + 1)
                                                    CorpsLandStrength(x) = CorpsLandStrength(x + 1)
                                                Next
                                                ' The top slot is dropped from use. The arrays keep
                                                ' their size.
                                                GroupCounter -= 1
                                                '********* remove group number by one, if 
                                                For UnitCount = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                                                        ' Unit references are renumbered to match the shift.
                                                        ' With Group1 = 2 and Group2 = 4, units just moved
                                                        ' into 4 become 3, and units of old group 3 become
                                                        ' 2. A value of -1 never reaches Group1, so
                                                        ' unassigned units and empty flanks stay -1.
                                                        If game.Data.UnitObj(UnitCount).AIGroup >= Group1 And GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(UnitCount).AIGroup = game.Data.UnitObj(UnitCount).AIGroup - 1
                                                        End If
                                                        If game.Data.UnitObj(UnitCount).AILeftFlank >= Group1 And GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(UnitCount).AILeftFlank = game.Data.UnitObj(UnitCount).AILeftFlank - 1
                                                        End If
                                                        If game.Data.UnitObj(UnitCount).AIRightFlank >= Group1 And GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(UnitCount).AIRightFlank = game.Data.UnitObj(UnitCount).AIRightFlank - 1
                                                        End If
                                                        If game.Data.UnitObj(UnitCount).TempGroup >= Group1 And GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(UnitCount).TempGroup = game.Data.UnitObj(UnitCount).TempGroup - 1
                                                        End If
                                                    End If
                                                Next
                                                ' After a merge the partner indices have shifted, so
                                                ' the scan for this candidate stops and the outer
                                                ' loop moves on to the next lower t.
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Next


        '************* 
        For groupi = 0 To GroupCounter
            ' Counts are rebuilt from the units because merges renumbered groups. Strength is not
            ' rebuilt: it keeps the merged totals and is adjusted by the split phases instead.
            ALGroupSourceCounter(groupi) = 0
        Next

        ' Uses the same unit filter and TempGroup rule as the first count, so the numbers stay
        ' comparable with the 40-unit merge cap.
        For UnitCount = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And (game.Data.UnitObj(UnitCount).AIGroup > -1 And Not game.Data.UnitObj(UnitCount).IsHQ And game.Data.UnitObj(UnitCount).TempCategory = 1) Then
                    If game.Data.UnitObj(UnitCount).TempGroup = -1 Then
                        ALGroupSourceCounter(game.Data.UnitObj(UnitCount).AIGroup) += 1
                    Else
                        ALGroupSourceCounter(game.Data.UnitObj(UnitCount).TempGroup) += 1
                    End If
                End If
            End If
        Next

        '******************************************
        '*********** SPLIT THE GROUPS FROM A SOURCE AREA IF THERE IS DEFENCE THEREFORE 
        '***************************************


        'LEFT BEHIND these units in the original area to prevent double defence. 

        '*****************
        '****************
        '***************

        '*******************************************************************
        '******************* split ALARMGROUP AI DEFEND
        If game.Data.RuleVar(827) = 0 Or (game.Data.RuleVar(827) = 2 And Attacker) Then
            '**************************************************************
            '***************** alarmgroup start 
            For HQArea = 1 To AreaCount
                ' Alarm groups run when rule value 827 is 0, or 2 while Attacker is set. HQArea
                ' walks own areas. NeighbourArea must have a positive AreaStartEnemy, a known
                ' owner, the same FriendlySupply value as HQArea, a narrow border to it and an
                ' owner that IsHostileNotSelf2 reports as hostile.
                If GetRegime(AreaOwner(HQArea)) = GetGameDataTurn() Then
                    'go thru sources
                    For NeighbourArea = 1 To AreaCount
                        'for each source...look at all neighbours to the area if
                        If AreaStartEnemy(NeighbourArea) > 0 And AreaOwner(NeighbourArea) > -1 And FriendlySupply(NeighbourArea) = FriendlySupply(HQArea) Then
                            'only add if neighour is same regime...
                            If AreaNarrowBorder(HQArea, NeighbourArea) > 0 And game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, AreaOwner(NeighbourArea)) Then
                                ' Any group already using HQArea as source, target or start
                                ' location counts as covering it. A created alarm group has HQArea
                                ' as its source, so later neighbours of the same area find it and
                                ' at most one alarm group is kept per area.
                                FoundSupplySource = 0
                                For l = 0 To GroupCounter
                                    '******* only ATTACK from there 
                                    If CorpsSource(l) = HQArea Or CorpsTarget(l) = HQArea Or CorpsStartLoc(l) = HQArea Then FoundSupplySource = 1
                                Next
                                If FoundSupplySource = 0 Then
                                    '****** find a reason to split  
                                    'find a group stationed in units 
                                    TheList = New SimpleList
                                    ' Donors need a source area, positive strength, more than 3
                                    ' counted units, an HQ not flagged by HasThisHQNoSplit, and a
                                    ' GetAbsoluteTempUnits result below 1.
                                    For l = 0 To GroupCounter

                                        If CorpsSource(l) > -1 And CorpsStrength(l) > 0 Then
                                            If ALGroupSourceCounter(l) > 3 Then
                                                If Not HasThisHQNoSplit(GetGroupHQ(l)) Then
                                                    If GetAbsoluteTempUnits(l) < 1 Then
                                                        ' AreaSteps from the donor's source to HQArea must
                                                        ' be positive. An attacker only uses donors 1 step
                                                        ' away, while a defender accepts up to 2.
                                                        SupplyLevel = AreaSteps(CorpsSource(l), HQArea)
                                                        If SupplyLevel > 0 And ((SupplyLevel <= 1 And Attacker) Or ((SupplyLevel <= 2) And Not Attacker)) Then
                                                            ' The key is strength times steps, so a strong near
                                                            ' donor can rank with a weak far one. A 300-strength
                                                            ' donor 1 step away scores 300, and a 200-strength
                                                            ' donor 2 steps away scores 400.
                                                            k = CorpsStrength(l)
                                                            'put the smallest one in the list
                                                            TheList.Add(l, k * SupplyLevel, 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' With no donor passing the filters, the threatened area gets
                                    ' no alarm group on this call.
                                    If TheList.Counter > -1 Then
                                        '******* sort the list
                                        Call TheList.Sort()
                                        'take the smallest one 
                                        '*********************************************
                                        '*** split group groupi from corps CorpsSource "HQArea" to CorpsTarget "a"
                                        A = TheList.Id(0)
                                        'found a small group nearby "GROUP 1" 
                                        'now split off group 1 into group a in supply. but one "ALARM Group" is already defending area J. 
                                        'Units split off can not attack as the CorpsTarget is not free, but i can still defend thsi way !
                                        GroupCounter = GroupCounter + 1
                                        ' The new group takes slot GroupCounter after the
                                        ' increment, and every group array is grown with Preserve
                                        ' to cover it.
                                        ReDim Preserve GroupName(GroupCounter)
                                        ReDim Preserve GroupType(GroupCounter)
                                        ReDim Preserve GroupHis(GroupCounter)
                                        ReDim Preserve GroupAttack(GroupCounter)
                                        ReDim Preserve CorpsTopGroup(GroupCounter)
                                        ReDim Preserve GroupDefend(GroupCounter)
                                        ReDim Preserve GroupFallBack(GroupCounter)
                                        ReDim Preserve GroupFollowUp(GroupCounter)
                                        ReDim Preserve CorpsSource(GroupCounter)
                                        ReDim Preserve CorpsTarget(GroupCounter)
                                        ReDim Preserve CorpsStrength(GroupCounter)
                                        ReDim Preserve CorpsLandStrength(GroupCounter)
                                        ReDim Preserve CorpsEngineer(GroupCounter)
                                        ReDim Preserve CorpsStance(GroupCounter)
                                        ReDim Preserve ALGroupSourceCounter(GroupCounter)
                                        ReDim Preserve CorpsStartLoc(GroupCounter)

                                        ' The alarm group holds HQArea as its source, with no
                                        ' target, stance 1 and zero strength.
                                        GroupName(GroupCounter) = "ALARMGROUP " & GetAreaName(HQArea, False)
                                        GroupType(GroupCounter) = 1
                                        GroupHis(GroupCounter) = -1
                                        CorpsSource(GroupCounter) = HQArea
                                        CorpsTopGroup(GroupCounter) = -1
                                        CorpsTarget(GroupCounter) = -1
                                        CorpsStrength(GroupCounter) = 0
                                        CorpsStance(GroupCounter) = 1
                                        CorpsEngineer(GroupCounter) = False

                                        ' groupi now names the new group, and the unit loops below
                                        ' assign units to it.
                                        groupi = GroupCounter

                                        If alllog = True Then AddLog("SPLITTING group " & GroupName(A) & " and creating " & GroupName(groupi))
                                        If alllog = True Then AddLog("we do this when there is a threatened area with no group defending this.")

                                        TheListB = New SimpleList

                                        ' Candidate units are the non-HQ units of donor A, owned
                                        ' by the current regime, with a TempCategory other than 3.
                                        For UnitCount = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                                                If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And game.Data.UnitObj(UnitCount).AIGroup = A And Not game.Data.UnitObj(UnitCount).IsHQ Then
                                                    If game.Data.UnitObj(UnitCount).TempCategory <> 3 Then
                                                        ' Distance to the centre of HQArea is scaled by 100
                                                        ' so the division below keeps precision in the
                                                        ' integer key.
                                                        UnitDistance = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(UnitCount).X, game.Data.UnitObj(UnitCount).Y, 0, AreaCenter(HQArea).x, AreaCenter(HQArea).y, 0, 9999)
                                                        ' Units with TempCategory 1 get a tenth of their
                                                        ' distance and sort ahead: 5 hexes gives 500 and
                                                        ' then 50, while a unit of another category 1 hex
                                                        ' away keeps 100. With Option Strict Off the Double
                                                        ' quotient is rounded into the Integer with halves
                                                        ' going to even, so 55 becomes 6 and 45 becomes 4.
                                                        If game.Data.UnitObj(UnitCount).TempCategory = 1 Then UnitDistance = UnitDistance / 10
                                                        TheListB.Add(UnitCount, UnitDistance, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                End If
                                            End If
                                        Next
                                        k = 0
                                        t = 0
                                        m = 0
                                        'now run thru the groups in the list
                                        'these are the groups already sorted in close to far away
                                        Dim DefPow As Single
                                        Dim x2 As Integer
                                        x2 = 0
                                        DefPow = GetRatioOnArea(HQArea)
                                        ' Sorting orders units by the scaled distance key before
                                        ' selection begins.
                                        TheListB.Sort()
                                        If TheListB.Counter > -1 Then
                                            For p = 0 To TheListB.Counter
                                                ' Data1 starts at 0 from Add and is set to 1 once a
                                                ' unit has been moved, so later outer and inner
                                                ' iterations skip it.
                                                If TheListB.Data1(p) <> 1 Then
                                                    t = t + 1

                                                    ' Selection stops once the moved power k exceeds a
                                                    ' third of the donor's strength or twice k exceeds
                                                    ' enemy power on HQArea. With a donor of 900 and
                                                    ' enemy 400, a first unit of 150 passes. At k = 150
                                                    ' another is allowed (150 ≤ 300, 300 ≤ 400), and a
                                                    ' second unit of 120 gives k = 270, whose double 540
                                                    ' stops it.
                                                    If Not k > CorpsStrength(A) / 3 Then
                                                        If Not ((k * 2) > GetEnemyOnArea(HQArea)) Then
                                                            ' A unit with a Historical value pulls in every
                                                            ' untaken listed unit sharing that value, itself
                                                            ' included, each still subject to the caps.
                                                            If game.Data.UnitObj(TheListB.Id(p)).Historical > -1 Then
                                                                For j2 = 0 To TheListB.Counter
                                                                    If TheListB.Data1(j2) <> 1 Then
                                                                        If game.Data.UnitObj(TheListB.Id(p)).Historical = game.Data.UnitObj(TheListB.Id(j2)).Historical Then
                                                                            If Not k > CorpsStrength(A) / 3 Then
                                                                                ' This test is strict while the outer one allows
                                                                                ' equality. With no enemy power on the area, k = 0
                                                                                ' passes the outer test but not this one, so only
                                                                                ' units without a Historical value can move then.
                                                                                If ((k * 2) < GetEnemyOnArea(HQArea)) Then
                                                                                    m += 1
                                                                                    ' k drives the caps, while x2 totals the same power
                                                                                    ' to subtract from the donor afterwards.
                                                                                    k += GetUnitPower(TheListB.Id(j2), False, -1, -1, -1, -1, False, 5, False, False, False)

                                                                                    x2 += GetUnitPower(TheListB.Id(j2), False, -1, -1, -1, -1, False, 5, False, False, False)

                                                                                    If alllog = True Then AddLog("SPLITTING HIS.UNIT " & game.Data.UnitObj(TheListB.Id(j2)).Name)
                                                                                    ' Moved units only defend HQArea. Attack, follow-up,
                                                                                    ' fallback and flanks are cleared and attack style
                                                                                    ' is 1.
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AIGroup = groupi ''''' the numbers of hte new group 
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AIAttack = -1
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AIDefend = HQArea
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AIFollowup = -1
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AIFallback = -1
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AILeftFlank = -1
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AIRightFlank = -1
                                                                                    game.Data.UnitObj(TheListB.Id(j2)).AIAttackStyle = 1
                                                                                    TheListB.Data1(j2) = 1
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Next
                                                            Else
                                                                ' A unit without a Historical value moves on its own
                                                                ' under the same caps.
                                                                k += GetUnitPower(TheListB.Id(p), False, -1, -1, -1, -1, False, 5, False, False, False)
                                                                x2 += GetUnitPower(TheListB.Id(p), False, -1, -1, -1, -1, False, 5, False, False, False)

                                                                m += 1
                                                                If alllog = True Then AddLog("SPLITTING UNIT " & game.Data.UnitObj(TheListB.Id(p)).Name)
                                                                game.Data.UnitObj(TheListB.Id(p)).AIGroup = groupi
                                                                game.Data.UnitObj(TheListB.Id(p)).AIAttack = -1
                                                                game.Data.UnitObj(TheListB.Id(p)).AIDefend = HQArea
                                                                game.Data.UnitObj(TheListB.Id(p)).AIFollowup = -1
                                                                game.Data.UnitObj(TheListB.Id(p)).AIFallback = -1
                                                                game.Data.UnitObj(TheListB.Id(p)).AILeftFlank = -1
                                                                game.Data.UnitObj(TheListB.Id(p)).AIRightFlank = -1
                                                                game.Data.UnitObj(TheListB.Id(p)).AIAttackStyle = 1
                                                                TheListB.Data1(p) = 1

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next

                                        End If
                                        ' A group that received no units is discarded by lowering
                                        ' GroupCounter. The arrays keep their size, and the next
                                        ' created group reuses that slot.
                                        If m = 0 Then
                                            If alllog = True Then AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                            GroupCounter = GroupCounter - 1
                                        End If
                                        ' The donor loses the moved units from its count and their
                                        ' power from its strength. Strength is clamped at 0
                                        ' because it and the recomputed powers can differ.
                                        ALGroupSourceCounter(A) = ALGroupSourceCounter(A) - m
                                        CorpsStrength(A) = CorpsStrength(A) - x2
                                        If CorpsStrength(A) < 0 Then CorpsStrength(A) = 0

                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            '************* alarmgroup splitting end 
        End If

        '*******************************************************************
        '******************* split DETATCHMENTS AI ATTACK
        If game.Data.RuleVar(827) = 0 And Attacker Then
            '**************************************************************
            '***************** detachment start 
            'go thru sources
            For HQArea = 1 To AreaCount
                'for each source...look at all neighbours to the area if they are supply sources
                If Not GetRegime(AreaOwner(HQArea)) = GetGameDataTurn() Then
                    ' Detachments run only when rule value 827 is 0 and Attacker is set. HQArea
                    ' walks areas not held by the current regime and NeighbourArea own areas; the
                    ' pair also needs a hostile owner on HQArea and a narrow border between them.
                    For NeighbourArea = 1 To AreaCount
                        'for each source...look at all neighbours to the area if
                        If GetRegime(AreaOwner(NeighbourArea)) = GetGameDataTurn() Then
                            'only add if neighour is same regime...
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(HQArea)) And AreaNarrowBorder(HQArea, NeighbourArea) > 0 Then
                                FoundSupplySource = 0
                                ' A created detachment only blocks its own pair of source and
                                ' target. Each own area may therefore send one detachment to each
                                ' weak hostile neighbour, and several own areas may each send one
                                ' to the same enemy area.
                                For l = 0 To GroupCounter
                                    '******* only ATTACK from there 
                                    If GroupType(l) <= 5 And CorpsSource(l) = NeighbourArea And CorpsTarget(l) = HQArea Then FoundSupplySource = 1
                                    ' The second test blocks when a group of type 5 or less sits
                                    ' on NeighbourArea with no target or with NeighbourArea as
                                    ' target. This includes an alarm group created there earlier
                                    ' in this call.
                                    If GroupType(l) <= 5 And CorpsSource(l) = NeighbourArea And (CorpsTarget(l) = -1 Or CorpsTarget(l) = NeighbourArea) Then FoundSupplySource = 1
                                Next
                                ' A detachment is formed only when GetRatioOnArea for the enemy
                                ' area is below 2.5.
                                If FoundSupplySource = 0 And GetRatioOnArea(HQArea) < 2.5 Then
                                    '****** find a reason to split  
                                    'find a group stationed in units 
                                    TheList = New SimpleList

                                    For l = 0 To GroupCounter
                                        'only detachments to be formed from a MILITARY Group 
                                        If CorpsSource(l) > -1 And CorpsStrength(l) > 0 Then
                                            ' Donor filters match the alarm phase except for the
                                            ' distance rule below.
                                            If ALGroupSourceCounter(l) > 3 Then
                                                If Not HasThisHQNoSplit(GetGroupHQ(l)) Then
                                                    If GetAbsoluteTempUnits(l) < 1 Then
                                                        SupplyLevel = AreaSteps(CorpsSource(l), HQArea)
                                                        ' Only donors exactly 1 step away qualify, so the
                                                        ' key k / SupplyLevel is simply the donor's
                                                        ' strength.
                                                        If SupplyLevel > 0 And SupplyLevel <= 1 Then
                                                            k = CorpsStrength(l)
                                                            TheList.Add(l, k / SupplyLevel, 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    If TheList.Counter > -1 Then
                                        '******* sort the list
                                        Call TheList.Sort()
                                        '*********************************************
                                        '*** split group groupi from corps CorpsSource "HQArea" to CorpsTarget "a"
                                        A = TheList.Id(TheList.Counter)

                                        ' The donor taken just above is the last entry of the
                                        ' sorted list, the opposite end from the one the alarm
                                        ' phase takes.
                                        GroupCounter = GroupCounter + 1
                                        ReDim Preserve GroupName(GroupCounter)
                                        ReDim Preserve GroupType(GroupCounter)
                                        ReDim Preserve GroupHis(GroupCounter)
                                        ReDim Preserve GroupAttack(GroupCounter)
                                        ReDim Preserve CorpsTopGroup(GroupCounter)
                                        ReDim Preserve GroupDefend(GroupCounter)
                                        ReDim Preserve GroupFallBack(GroupCounter)
                                        ReDim Preserve GroupFollowUp(GroupCounter)
                                        ReDim Preserve CorpsSource(GroupCounter)
                                        ReDim Preserve CorpsTarget(GroupCounter)
                                        ReDim Preserve CorpsStrength(GroupCounter)
                                        ReDim Preserve CorpsLandStrength(GroupCounter)
                                        ReDim Preserve CorpsEngineer(GroupCounter)
                                        ReDim Preserve CorpsStance(GroupCounter)
                                        ReDim Preserve ALGroupSourceCounter(GroupCounter)
                                        ReDim Preserve CorpsStartLoc(GroupCounter)

                                        ' The name is joined to the area name without a space.
                                        GroupName(GroupCounter) = "DETACHMENT" & GetAreaName(HQArea, False)
                                        GroupType(GroupCounter) = 1
                                        CorpsTopGroup(GroupCounter) = -1
                                        GroupHis(GroupCounter) = -1
                                        ' The detachment attacks HQArea from NeighbourArea with
                                        ' stance 3.
                                        CorpsSource(GroupCounter) = NeighbourArea
                                        CorpsTarget(GroupCounter) = HQArea
                                        CorpsStrength(GroupCounter) = 0
                                        CorpsStance(GroupCounter) = 3
                                        CorpsEngineer(GroupCounter) = False

                                        groupi = GroupCounter

                                        If alllog = True Then AddLog("SPLITTING group " & GroupName(A) & " and creating " & GroupName(groupi) & ", Corps source = " & GetAreaName(NeighbourArea, True) & ", Corps target = " & GetAreaName(HQArea, True))

                                        TheListB = New SimpleList

                                        ' Unit candidates and their distance keys are built as for
                                        ' alarm groups, measured to the centre of the enemy area.
                                        For UnitCount = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                                                If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And game.Data.UnitObj(UnitCount).AIGroup = A And Not game.Data.UnitObj(UnitCount).IsHQ Then
                                                    If game.Data.UnitObj(UnitCount).TempCategory <> 3 Then
                                                        UnitDistance = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(UnitCount).X, game.Data.UnitObj(UnitCount).Y, 0, AreaCenter(HQArea).x, AreaCenter(HQArea).y, 0, 9999)
                                                        If game.Data.UnitObj(UnitCount).TempCategory = 1 Then UnitDistance = UnitDistance / 10
                                                        TheListB.Add(UnitCount, UnitDistance, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                End If
                                            End If
                                        Next
                                        k = 0
                                        t = 0
                                        m = 0
                                        'now run thru the groups in the list
                                        'these are the groups already sorted in close to far away

                                        Dim DefPow As Single
                                        Dim x2 As Integer
                                        x2 = 0
                                        DefPow = GetRatioOnArea(HQArea)
                                        TheListB.Sort()
                                        If TheListB.Counter > -1 Then
                                            For z = 0 To TheListB.Counter
                                                If TheListB.Data1(z) <> 1 Then
                                                    t = t + 1
                                                    ' Both enemy tests here are strict. Units sharing a
                                                    ' Historical value are moved without rechecking the
                                                    ' caps, so one set can carry k past both limits.
                                                    ' With strength 900, enemy 300 and k at 100, the
                                                    ' tests pass (100 ≤ 300, 200 < 300), and a set of
                                                    ' three units of 100 each all move, leaving k at
                                                    ' 400.
                                                    If Not k > CorpsStrength(A) / 3 Then
                                                        If k * 2 < GetEnemyOnArea(HQArea) Then
                                                            If game.Data.UnitObj(TheListB.Id(z)).Historical > -1 Then
                                                                For j2 = 0 To TheListB.Counter
                                                                    If TheListB.Data1(j2) <> 1 Then
                                                                        If game.Data.UnitObj(TheListB.Id(z)).Historical = game.Data.UnitObj(TheListB.Id(j2)).Historical Then
                                                                            m = m + 1

                                                                            k += GetUnitPower(TheListB.Id(j2), False, -1, -1, -1, -1, False, 5, False, False, False)
                                                                            x2 += GetUnitPower(TheListB.Id(j2), False, -1, -1, -1, -1, False, 5, False, False, False)

                                                                            If alllog = True Then AddLog("SPLITTING HIS.UNIT " & game.Data.UnitObj(TheListB.Id(j2)).Name)
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AIGroup = groupi ''''' the numbers of hte new group 
                                                                            ' Moved units attack HQArea and defend NeighbourArea
                                                                            ' with attack style 3. Follow-up, fallback and
                                                                            ' flanks are cleared.
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AIAttack = HQArea
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AIDefend = NeighbourArea
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AIFollowup = -1
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AIFallback = -1
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AILeftFlank = -1
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AIRightFlank = -1
                                                                            game.Data.UnitObj(TheListB.Id(j2)).AIAttackStyle = 3
                                                                            TheListB.Data1(j2) = 1
                                                                        End If
                                                                    End If
                                                                Next
                                                            Else
                                                                k += GetUnitPower(TheListB.Id(z), False, -1, -1, -1, -1, False, 5, False, False, False)
                                                                x2 += GetUnitPower(TheListB.Id(z), False, -1, -1, -1, -1, False, 5, False, False, False)

                                                                m = m + 1
                                                                If alllog = True Then AddLog("SPLITTING UNIT " & game.Data.UnitObj(TheListB.Id(z)).Name)
                                                                game.Data.UnitObj(TheListB.Id(z)).AIGroup = groupi
                                                                game.Data.UnitObj(TheListB.Id(z)).AIAttack = HQArea
                                                                game.Data.UnitObj(TheListB.Id(z)).AIDefend = NeighbourArea
                                                                game.Data.UnitObj(TheListB.Id(z)).AIFollowup = -1
                                                                game.Data.UnitObj(TheListB.Id(z)).AIFallback = -1
                                                                game.Data.UnitObj(TheListB.Id(z)).AILeftFlank = -1
                                                                game.Data.UnitObj(TheListB.Id(z)).AIRightFlank = -1
                                                                game.Data.UnitObj(TheListB.Id(z)).AIAttackStyle = 3
                                                                TheListB.Data1(z) = 1
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                        ' An empty detachment is discarded the same way as an
                                        ' empty alarm group, by lowering GroupCounter.
                                        If m = 0 Then
                                            If alllog = True Then AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                            GroupCounter = GroupCounter - 1
                                        End If
                                        ' The donor's count and strength drop by the moved units,
                                        ' clamped at 0 as in the alarm phase.
                                        ALGroupSourceCounter(A) = ALGroupSourceCounter(A) - m
                                        CorpsStrength(A) = CorpsStrength(A) - x2
                                        If CorpsStrength(A) < 0 Then CorpsStrength(A) = 0


                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            '************* detachment splitting end 
        End If


        '******************************************
        '*********** SPLIT THE GROUPS to create reinforcement groups
        'for all kampfgruppe. split them into small parts and assign a source area
        For groupi = 0 To GroupCounter
            ' Groups with a type above 5 and more than one counted unit give all their non-HQ
            ' units to a new reinforcement group. The loop bound is fixed when the loop starts, so
            ' groups appended here are not revisited.
            If GroupType(groupi) > 5 And ALGroupSourceCounter(groupi) > 1 Then
                ' Groups whose HQ is flagged by HasThisHQNoSplit, or that have a positive
                ' GetAbsoluteTempUnits result, keep their units.
                If Not HasThisHQNoSplit(GetGroupHQ(groupi)) Then
                    If GetAbsoluteTempUnits(groupi) < 1 Then
                        ' A is set to the donor so the count and strength deductions at the end
                        ' follow the same form as in the other splits.
                        A = groupi
                        GroupCounter = GroupCounter + 1
                        ReDim Preserve GroupName(GroupCounter)
                        ReDim Preserve GroupType(GroupCounter)
                        ReDim Preserve GroupHis(GroupCounter)
                        ReDim Preserve GroupAttack(GroupCounter)
                        ReDim Preserve CorpsTopGroup(GroupCounter)
                        ReDim Preserve GroupDefend(GroupCounter)
                        ReDim Preserve GroupFallBack(GroupCounter)
                        ReDim Preserve GroupFollowUp(GroupCounter)
                        ReDim Preserve CorpsSource(GroupCounter)
                        ReDim Preserve CorpsTarget(GroupCounter)
                        ReDim Preserve CorpsStrength(GroupCounter)
                        ReDim Preserve CorpsLandStrength(GroupCounter)
                        ReDim Preserve CorpsEngineer(GroupCounter)
                        ReDim Preserve CorpsStance(GroupCounter)
                        ReDim Preserve ALGroupSourceCounter(GroupCounter)
                        ReDim Preserve CorpsStartLoc(GroupCounter)

                        GroupName(GroupCounter) = "REINFORCEMENTS " & GetAreaName(CorpsSource(groupi), True)
                        GroupType(GroupCounter) = 1
                        GroupHis(GroupCounter) = -1
                        CorpsTopGroup(GroupCounter) = -1
                        ' The new group keeps the donor's source area, has no target, and uses
                        ' stance 1.
                        CorpsSource(GroupCounter) = CorpsSource(groupi)
                        CorpsTarget(GroupCounter) = -1
                        CorpsStrength(GroupCounter) = 0
                        CorpsStance(GroupCounter) = 1
                        CorpsEngineer(GroupCounter) = False

                        NewGroup = GroupCounter

                        If alllog = True Then AddLog("SPLITTING group " & GroupName(A) & " and creating " & GroupName(NewGroup))

                        TheListC = New SimpleList

                        ' Unlike the other splits, every non-HQ unit of the donor owned by the
                        ' current regime is taken, whatever its TempCategory.
                        For UnitCount = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                                If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() And game.Data.UnitObj(UnitCount).AIGroup = A And Not game.Data.UnitObj(UnitCount).IsHQ Then
                                    UnitDistance = 0
                                    ' Units are keyed by plain distance to the donor's source
                                    ' centre, or by 0 when the donor has no source area.
                                    If CorpsSource(groupi) > -1 Then UnitDistance = game.HandyFunctionsObj.Distance(game.Data.UnitObj(UnitCount).X, game.Data.UnitObj(UnitCount).Y, 0, AreaCenter(CorpsSource(groupi)).x, AreaCenter(CorpsSource(groupi)).y, 0, 9999)
                                    TheListC.Add(UnitCount, UnitDistance, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next
                        k = 0
                        t = 0
                        m = 0


                        'now run thru the groups in the list
                        'these are the groups already sorted in close to far away

                        Dim x2 As Integer
                        x2 = 0
                        TheListC.Sort()
                        If TheListC.Counter > -1 Then
                            ' No cap applies: every listed unit moves in sorted order. A donor
                            ' with 6 such units loses 6 from its count and all their power from
                            ' its strength.
                            For z = 0 To TheListC.Counter
                                x2 += GetUnitPower(TheListC.Id(z), False, -1, -1, -1, -1, False, 5, False, False, False)
                                m = m + 1
                                If alllog = True Then AddLog("SPLITTING UNIT " & game.Data.UnitObj(TheListC.Id(z)).Name)
                                game.Data.UnitObj(TheListC.Id(z)).AIGroup = NewGroup
                                game.Data.UnitObj(TheListC.Id(z)).AIAttack = -1
                                ' Moved units defend the donor's source area with attack style 1.
                                ' Every other order is cleared.
                                game.Data.UnitObj(TheListC.Id(z)).AIDefend = CorpsSource(groupi)
                                game.Data.UnitObj(TheListC.Id(z)).AIFollowup = -1
                                game.Data.UnitObj(TheListC.Id(z)).AIFallback = -1
                                game.Data.UnitObj(TheListC.Id(z)).AILeftFlank = -1
                                game.Data.UnitObj(TheListC.Id(z)).AIRightFlank = -1
                                game.Data.UnitObj(TheListC.Id(z)).AIAttackStyle = 1
                            Next
                        End If
                        ALGroupSourceCounter(A) = ALGroupSourceCounter(A) - m
                        CorpsStrength(A) = CorpsStrength(A) - x2
                        If CorpsStrength(A) < 0 Then CorpsStrength(A) = 0

                    End If
                End If
            End If
        Next


        '******* force sources
        '*************************************************************
        '** DEBUG
        For groupi = 0 To GroupCounter
            ' The colon places both AddLog calls under the same single-line If. Str puts a leading
            ' space before a non-negative type.
            If alllog = True Then AddLog("") : If alllog = True Then AddLog(GroupName(groupi) & " (" & Str(GroupType(groupi)) & ")")
            For UnitCount = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(UnitCount).PreDef = -1 Then
                    ' Only units with X above -1 are listed.
                    If game.Data.UnitObj(UnitCount).X > -1 Then
                        If GetRegime(game.Data.UnitObj(UnitCount).Regime) = GetGameDataTurn() Then
                            If game.Data.UnitObj(UnitCount).AIGroup = groupi Then
                                ' groupi is never -1, so this reduces to TempGroup being set. Such
                                ' members are marked "(-)", and the rest "-".
                                If Not game.Data.UnitObj(UnitCount).TempGroup = -1 Or game.Data.UnitObj(UnitCount).TempGroup = groupi Then
                                    If alllog Then AddLog("(-)" & game.Data.UnitObj(UnitCount).Name)
                                Else
                                    If alllog Then AddLog("-" & game.Data.UnitObj(UnitCount).Name)
                                End If
                            Else
                                ' Units of other groups lent to this one through TempGroup are
                                ' listed in parentheses under it.
                                If game.Data.UnitObj(UnitCount).TempGroup = groupi Then
                                    If alllog Then AddLog("( " & game.Data.UnitObj(UnitCount).Name & " )")
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        If alllog = True Then AddLog("")
    End Sub
#End Region
End Class
