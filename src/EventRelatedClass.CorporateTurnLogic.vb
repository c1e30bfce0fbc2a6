' Simulates one turn of a corporation attached to a regime. The corporate fields are read from the
' regime details list into locals, changed, and written back at the end, while per-zone values
' live in the corporation activity list keyed by zone id. An initialize flag resets the fields and
' seeds zone control. A wrap-up flag deactivates the corporation and strips corporate feats from
' the regime's leaders; without it the full active turn runs. That turn goes in a fixed order:
' crime mode and syndicate effects, per-zone control caps, a capped spending loop, income skimming
' and tax, relation and rating drift toward the board, at most one corporate action, then zone
' activity rows and a report built from messages gathered along the way.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' The regime's zones are the WorldsTable rows whose column 8 equals regimeId, and every world
    ''' loop below applies that filter. Initialization clears the wrap-up flag, so a freshly
    ''' initialized corporation also runs its first active turn in the same call. The write-back at
    ''' the end runs on every path, so a wrap-up turn saves corp_maxBoard and corp_crimeMode as 0.
    ''' </summary>
    Public Sub HardcodedLogic_Corporate(ByVal regimeId As Integer)

        Dim starId As Integer
        Dim featId As Integer
        Dim factionRegimeId As Integer
        Dim regimeslot As Integer
        Dim factionExtra As Integer
        Dim tempInt6 As Integer
        Dim relationFactionId As Integer
        Dim relationLevel As Integer
        Dim LeaderID As Integer
        Dim LeaderFactionID As Integer
        Dim targetZoneId As Integer
        Dim zoneId As Integer
        Dim factionCommerce As Integer
        Dim sn As Integer
        Dim ln As Integer
        Dim tempInt As Integer
        Dim tempInt3 As Integer
        Dim tempInt4 As Integer
        Dim tempInt5 As Integer
        Dim tempInt7 As Integer
        Dim currentRating As Integer
        Dim newRating As Integer
        Dim ratingChange As Integer
        Dim loopCounter As Integer

        Dim tempstring As String
        Dim ideologyName As String
        Dim stratagemName As String
        Dim tempstring3 As String
        Dim tempstring4 As String
        Dim featName As String

        Dim regimeRow As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)

        ' Every table handle below is obtained the same way. CheckStringlistID is given a numeric
        ' list number in this database, and GetStringListByID turns its result into the index used
        ' with game.Data.StringListObj.
        Dim localDatabase As String = "SE_Data"
        Dim CrimeOrganisationRow As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 143, 0, 0))
        Dim RegimeDetailsTable As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(localDatabase, 210, 0, 0))
        Dim FeatTypeTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 275, 0, 0))
        Dim LeaderTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 196, 0, 0))
        Dim FeatTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 277, 0, 0))
        Dim LeaderFeatsTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 376, 0, 0))
        Dim FeatsSetupTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 377, 0, 0))
        Dim LeaderProfileTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 197, 0, 0))
        Dim WorldsTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 123, 0, 0))
        Dim LeaderHistoryTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 198, 0, 0))
        Dim CorporationActivityTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 160, 0, 0))
        Dim AssetIncomeTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 298, 0, 0))
        Dim FactionTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 200, 0, 0))
        Dim FactionIdeologyTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localDatabase, 202, 0, 0))

        Dim Txt As String = ""

        ' hostileZones collects per-zone messages, storing the text as the entry's id and the zone
        ' id as Data1; each entry becomes a ZoneActivityTable row at the end. tempString1List
        ' collects the bullet lines of the corporate report, also with the text as id.
        Dim hostileZones As New SimpleStringList
        Dim zoneTextList2 As New SimpleStringList
        Dim zoneTextList3 As New SimpleStringList
        Dim tempString1List As New SimpleStringList
        Dim tempString2List As New SimpleStringList
        Dim tempString3List As New SimpleStringList

        ' Holds the leader id stored as corp_blockgovid for the zone being processed; 0 means no
        ' block.
        Dim zoneBlockGovenorControlId As Integer
        Dim zoneControl As Integer = 0
        zoneBlockGovenorControlId = 0

        Dim regimedetailscorpactive As Integer
        Dim regimedetailscorpinitialize As Integer
        Dim regimedetailscorpleader As Integer
        Dim regimedetailscorpwrapitup As Integer
        Dim regimedetailscorpcontrol As Integer
        Dim regimedetailscorprelation As Integer
        Dim regimedetailscorpmeeting As Integer
        Dim regimedetailscorpactions As Integer
        Dim regimedetailscorpcapital As Integer
        Dim regimedetailscorpcapitalreserve As Integer
        Dim regimedetailscorpmind As Integer
        Dim regimedetailscorpfist As Integer
        Dim regimedetailscorpsavy As Integer
        Dim regimedetailscorpgreed As Integer
        Dim regimedetailscorptoughness As Integer
        Dim regimedetailscorpenforcement As Integer
        Dim regimedetailscorptax As Integer
        Dim regimedetailscorptaxpaid As Integer
        Dim regimedetailscorpcapitalgain As Integer
        Dim regimedetailscorpboardmembers As Integer

        Dim regimedetailsmaxboard As Integer
        Dim regimedetailscrimemode As Integer
        Dim regimedetailscommerce As Integer
        Dim regimedetailscredits As Integer

        'fetch regime specific setup
        Dim SyndicateToughness As Integer
        Dim SyndicateRelation As Integer
        Dim SyndicateCrimeLevel As Integer

        ' Each field is fetched by regime id and field name through GetData2 and passed through
        ' Val, so a non-numeric value is read as 0.
        SyndicateToughness = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_toughness", 2))
        SyndicateRelation = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_relation", 2))
        SyndicateCrimeLevel = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_totalCrimeLevel", 2))

        ' These locals are the working copy of the corporation's state. The corporate fields are
        ' written back only by the block of SetData2 calls at the end, so a change persists only
        ' if control reaches that block.
        regimedetailscorpactive = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_active", 2))
        regimedetailscorpinitialize = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_initialize", 2))
        regimedetailscorpleader = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_leader", 2))
        regimedetailscorpwrapitup = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_wrapitup", 2))
        regimedetailscorpcontrol = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_control", 2))
        regimedetailscorprelation = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_relation", 2))
        regimedetailscorpmeeting = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_meeting", 2))
        regimedetailscorpactions = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_actions", 2))
        regimedetailscorpcapital = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_capital", 2))
        regimedetailscorpcapitalreserve = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_capitalReserve", 2))
        regimedetailscorpmind = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_mind", 2))
        regimedetailscorpfist = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_fist", 2))
        regimedetailscorpsavy = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_savy", 2))
        regimedetailscorpgreed = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_greed", 2))
        regimedetailscorptoughness = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_toughness", 2))
        regimedetailscorpenforcement = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_enforcement", 2))
        regimedetailscorptax = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_tax", 2))
        regimedetailscorptaxpaid = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_taxPaid", 2))
        regimedetailscorpcapitalgain = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_capitalGain", 2))
        regimedetailscorpboardmembers = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "corp_boardMembers", 2))

        ' Neither value is loaded; both start at 0 and are recomputed only on an active turn.
        regimedetailsmaxboard = 0
        regimedetailscrimemode = 0

        regimedetailscommerce = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "commerce", 2))
        regimedetailscredits = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "credits", 2))

        'when initialized
        If regimedetailscorpinitialize > 0 Then
            ' The flag is cleared and then saved at the end, which makes initialization a one-time
            ' reset rather than a per-turn one.
            regimedetailscorpinitialize = 0

            regimedetailscorpactive = 1
            regimedetailscorprelation = 50
            regimedetailscorpwrapitup = 0
            regimedetailscorpmeeting = 0

            ' Start values are an average control of 10, three corporate actions, 500 capital with
            ' 250 in reserve, and a relation of 50.
            regimedetailscorpcontrol = 10
            regimedetailscorpactions = 3

            regimedetailscorpcapital = 500
            regimedetailscorpcapitalreserve = 250

            ' Each of the six ratings gets its own Helper_RollDice(50, 4) roll, so they are rolled
            ' independently.
            regimedetailscorpmind = Helper_RollDice(50, 4)
            regimedetailscorpfist = Helper_RollDice(50, 4)
            regimedetailscorpsavy = Helper_RollDice(50, 4)
            regimedetailscorpgreed = Helper_RollDice(50, 4)
            regimedetailscorptoughness = Helper_RollDice(50, 4)
            regimedetailscorpenforcement = Helper_RollDice(50, 4)

            regimedetailscorptax = 0
            regimedetailscorptaxpaid = 0
            regimedetailscorpcapitalgain = 0

            regimedetailscorpboardmembers = 0
            'calculate initial
            For sn = 0 To game.Data.StringListObj(WorldsTable).Length
                starId = Val(game.Data.StringListObj(WorldsTable).Data(sn, 0))
                tempInt6 = Val(game.Data.StringListObj(WorldsTable).Data(sn, 8))
                If tempInt6 = regimeId Then

                    zoneControl = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_control", 2))

                    zoneControl = 10             'set start control level to 10

                    game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_control", 2, zoneControl, True)
                    game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_regimeid", 2, regimeId, True)
                End If
            Next
        End If

        'when wrapping up the corporation
        If regimedetailscorpwrapitup > 0 Then

            regimedetailscorpactive = 0
            ' The loop walks backward because RemoveRow deletes rows during the walk; going
            ' forward would skip the row that moves into a deleted slot.
            For sn = game.Data.StringListObj(LeaderFeatsTable).Length To 0 Step -1
                LeaderID = Val(game.Data.StringListObj(LeaderFeatsTable).Data(sn, 0))
                featId = Val(game.Data.StringListObj(LeaderFeatsTable).Data(sn, 1))
                'remove corp feats from leaders of this regime
                If featId >= 100201 And featId <= 100299 Then
                    ' Column 5 of the leader list is the leader's regime, so only this regime's
                    ' leaders lose feats in the 100201–100299 range.
                    tempInt3 = Val(game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 5))
                    If tempInt3 = regimeId Then
                        game.Data.StringListObj(LeaderFeatsTable).RemoveRow(sn)
                    End If
                End If

            Next

        End If

        'if corp is active
        If regimedetailscorpwrapitup = 0 Then

            ' The chosen mode is saved as corp_crimeMode and selects which syndicate branch runs
            ' below.
            Dim mode_infiltrate As Integer = 1
            Dim mode_income As Integer = 2
            Dim mode_harass As Integer = 3
            Dim mode_corrupt As Integer = 4
            Dim mode_none As Integer = 0

            ' With a positive syndicate relation, enforcement at 100 or more picks harass or
            ' corrupt, and anything lower picks infiltrate or income. In both pairs the first
            ' applies when the syndicate is tougher than the corporation. Example: enforcement
            ' 120, syndicate toughness 90 and corporate toughness 80 give harass; with corporate
            ' toughness 95 the result is corrupt.
            If SyndicateRelation > 0 Then
                If regimedetailscorpenforcement >= 100 Then
                    If SyndicateToughness > regimedetailscorptoughness Then
                        regimedetailscrimemode = mode_harass
                    Else
                        regimedetailscrimemode = mode_corrupt
                    End If
                Else
                    If SyndicateToughness > regimedetailscorptoughness Then
                        regimedetailscrimemode = mode_infiltrate
                    Else
                        regimedetailscrimemode = mode_income
                    End If
                End If
            Else
                regimedetailscrimemode = mode_none
            End If

            ' corpZoneCount counts every owned zone, including those with no population, and later
            ' sets the board size.
            Dim corpZoneCount As Integer = 0
            Dim GovernorBlockGlobalCount As Integer = 0
            Dim totalControlPop As Integer = 0
            Dim totalZonePop As Integer = 0
            Dim zoneMaxControl As Integer
            Dim zonePop As Integer
            Dim zoneWorker As Integer
            Dim zoneCommerceModifier As Integer
            Dim governorModifierId As Integer
            Dim governorModifier As Integer
            Dim governorBlockControl As Integer
            Dim governorActiveController As Boolean
            Dim zoneAppealModifier As Integer
            Dim ControlExpandDesired As Integer
            Dim ControlExpandDesiredCost As Integer

            ' tempSimpleList5 holds zones where control can still be bought, weighted by
            ' population times headroom, with control, cap and population in Data1 to Data3.
            ' tempSimpleList6 holds every owned zone with its final cap as weight, for the
            ' end-of-turn zone summary.
            Dim tempSimpleList5 As New SimpleList
            Dim tempSimpleList6 As New SimpleList

            'calculate regimes profit and total controlled pop level
            For sn = 0 To game.Data.StringListObj(WorldsTable).Length
                starId = Val(game.Data.StringListObj(WorldsTable).Data(sn, 0))
                tempInt6 = Val(game.Data.StringListObj(WorldsTable).Data(sn, 8))
                If tempInt6 = regimeId Then

                    'refresh regimeid
                    game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_regimeid", 2, regimeId, True)

                    zoneCommerceModifier = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "netPrivateIncome", 2)) / 2
                    ' The governor is the leader id that GetData2 finds by matching columns 6 and
                    ' 7, with column 7 compared to the zone id. A result of 0 means the zone has
                    ' no governor and skips all governor checks.
                    governorModifierId = Val(game.Data.StringListObj(LeaderTable).GetData2(6, 10, 7, starId, 0))

                    zoneControl = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_control", 2))
                    zoneBlockGovenorControlId = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_blockgovid", 2))

                    corpZoneCount += 1

                    zonePop = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "pop", 2))
                    zoneMaxControl = 100

                    zoneWorker = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "worker", 2))

                    ' These are population-weighted sums for the regime-wide average computed
                    ' after the loop; a zone with population 0 adds nothing to either sum.
                    totalControlPop += zoneControl * zonePop
                    totalZonePop += zonePop

                    If zonePop > 0 Then
                        ' Example: pop 60 with 40 workers gives 60 × 100 / 100 = 60, so control is
                        ' capped at 60 before the governor and commerce cuts; pop 0 caps it at 0.
                        ' The pop > 0 test keeps the divisor positive as long as the worker count
                        ' is not negative.
                        tempInt3 = (zonePop * 100) / (zonePop + zoneWorker)             'if not enough worker to support the control level, you lose control
                        If zoneMaxControl > tempInt3 Then
                            zoneMaxControl = tempInt3
                        End If
                    Else
                        zoneMaxControl = 0
                    End If

                    'reduction factor by the governor level
                    zoneAppealModifier = 100
                    If governorModifierId > 0 Then
                        ' Governor commerce profiles 1, 2 and 3 keep 30, 50 and 70 percent of the
                        ' cap, and any other profile leaves it whole. Example: a cap of 60 with
                        ' profile 2 becomes 30 and logs a -50% message.
                        tempInt3 = Val(game.Data.StringListObj(LeaderProfileTable).GetData2(0, governorModifierId, 1, "commerce", 2))

                        governorModifier = 100
                        If tempInt3 = 1 Then
                            governorModifier = 30
                        End If
                        If tempInt3 = 2 Then
                            governorModifier = 50
                        End If
                        If tempInt3 = 3 Then
                            governorModifier = 70
                        End If

                        zoneMaxControl = zoneMaxControl * governorModifier / 100

                        If governorModifier < 100 Then
                            hostileZones.Add("Governor reduces maximum Control with -" & (100 - governorModifier).ToString() & "%.", 1, starId, 0, 0, 0, 0, False, False)
                        End If

                    End If

                    'reduction factor by the regime commerce level
                    tempInt3 = zoneMaxControl * System.Math.Min(100, (regimedetailscommerce * 2)) / 100
                    ' The regime commerce value, doubled and capped at 100, is the percentage of
                    ' the cap kept, so commerce of 50 or more costs nothing. Example: commerce 30
                    ' keeps 60%, turning a cap of 60 into 36, and the message reports -40%. The
                    ' percentage division runs only when the cap actually shrank.
                    If tempInt3 < zoneMaxControl Then
                        tempInt4 = (tempInt3 * 100) / zoneMaxControl
                        If tempInt4 < 100 Then
                            hostileZones.Add("Regime Commerce Profile reduces maximum control with -" & (100 - tempInt4).ToString() & "%.", 1, starId, 0, 0, 0, 0, False, False)
                        End If
                        zoneMaxControl = tempInt3
                    End If

                    'check lease block on zone
                    If zoneBlockGovenorControlId > 0 AndAlso zoneBlockGovenorControlId = governorModifierId Then

                        ' Only a block installed by the zone's current governor can be lifted
                        ' here. A block left by anyone else is cleared in the next branch, and a
                        ' zone with a governor but no block may receive a new one in the last
                        ' branch.
                        governorActiveController = False
                        governorBlockControl = Val(game.Data.StringListObj(LeaderTable).GetData(0, governorModifierId, 29))
                        ' There are two chances to lift the block. The first is a
                        ' Helper_RollDice(100, 1) roll below leader column 29. The second applies
                        ' to a governor with commerce profile 4 or higher and needs another roll
                        ' below (profile − 3) × 10, which is 10 for profile 4 and 30 for profile
                        ' 6.
                        tempInt3 = Val(game.Data.StringListObj(LeaderProfileTable).GetData2(0, governorModifierId, 1, "commerce", 2))

                        'bribe chance
                        If Helper_RollDice(100, 1) < governorBlockControl Then
                            hostileZones.Add("Governor has been bribed to lift the block on Control extension.", 1, starId, 0, 0, 0, 0, False, False)
                            governorActiveController = True
                        ElseIf tempInt3 >= 4 And Helper_RollDice(100, 1) < (tempInt3 - 3) * 10 Then
                            'chance to be honest
                            hostileZones.Add("Governor decided to lift the block on Control extension.", 1, starId, 0, 0, 0, 0, False, False)
                            governorActiveController = True
                        End If

                        ' A standing block clamps the cap to current control, so the zone gets no
                        ' headroom and stays out of the purchase list; a cap already below control
                        ' is left lower.
                        If governorActiveController = False Then
                            GovernorBlockGlobalCount += 1
                            If zoneMaxControl > zoneControl Then
                                zoneMaxControl = zoneControl                        'stop increase in control
                            End If
                            hostileZones.Add("Governor of Zone is blocking further extension of control.", 1, starId, 0, 0, 0, 0, False, False)
                        ElseIf governorActiveController = True Then
                            ' A lifted block is erased from the zone, and this turn's cap stays as
                            ' computed above.
                            game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_blockgovid", 2, 0, True)                      'once bribed, remove block
                        End If

                    ElseIf zoneBlockGovenorControlId > 0 Then
                        zoneBlockGovenorControlId = 0 'remove block if new leader or someone else get in power
                        game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_blockgovid", 2, 0, True)
                    ElseIf governorModifierId > 0 Then

                        'check governor
                        tempInt3 = Val(game.Data.StringListObj(LeaderProfileTable).GetData2(0, governorModifierId, 1, "commerce", 2))
                        ' Profiles 1, 2 and 3 set the control level at which the governor reacts
                        ' to 20, 30 and 40. Any other profile leaves it at 0, so any control level
                        ' qualifies.
                        ControlExpandDesired = 0
                        If tempInt3 = 1 Then
                            ControlExpandDesired = 20
                        End If
                        If tempInt3 = 2 Then
                            ControlExpandDesired = 30
                        End If
                        If tempInt3 = 3 Then
                            ControlExpandDesired = 40
                        End If

                        ' The attempt needs a Helper_RollDice(100, 1) roll below 20, and the price
                        ' of a block falls by 2 for each control point above the threshold.
                        ' Example: profile 2 at control 45 gives 120 − 30 = 90, so
                        ' checkHardcodedIF(1, governor, 17, 0, -1) must return at least 90.
                        If zoneControl >= ControlExpandDesired And Helper_RollDice(100, 1) < 20 Then

                            ControlExpandDesiredCost = 120 - ((zoneControl - ControlExpandDesired) * 2)

                            tempInt7 = checkHardcodedIF(1, governorModifierId, 17, 0, -1)

                            If tempInt7 >= ControlExpandDesiredCost Then
                                GovernorBlockGlobalCount += 1
                                If zoneMaxControl > zoneControl Then
                                    zoneMaxControl = zoneControl                        'stop increase in control
                                End If

                                hostileZones.Add("Governor of Zone installs a block to further extension of control.", 1, starId, 0, 0, 0, 0, False, False)
                                game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_blockgovid", 2, governorModifierId, True)

                            End If

                        End If

                    End If

                    ' This is the headroom weight. Example: pop 50 with cap 60 and control 40
                    ' gives 1000, so larger, less-controlled zones are picked more often; zones at
                    ' or over their cap are left out.
                    tempInt3 = zonePop * (zoneMaxControl - zoneControl)
                    If tempInt3 > 0 Then
                        tempSimpleList5.Add(starId, tempInt3, zoneControl, zoneMaxControl, zonePop, 0, 0, True, False)
                    End If

                    ' Every owned zone is recorded here, with or without headroom, so the summary
                    ' at the end always finds its cap.
                    tempSimpleList6.Add(starId, zoneMaxControl, 0, 0, 0, 0, 0, True, False)

                End If

            Next
            ' This is the population-weighted average control of the owned zones. Example: a
            ' zone with pop 4 at control 50 and a zone with pop 6 at control 20 give (200 +
            ' 120) / 10 = 32. The divisor is the sum of zone populations; with no owned zone
            ' with population the average is 0.
            If totalZonePop > 0 Then
                regimedetailscorpcontrol = totalControlPop / totalZonePop
            Else
                regimedetailscorpcontrol = 0
            End If

            Dim currentSyndicateRelation As Integer
            Dim tempSingle1 As Single
            Dim tempSingle2 As Single

            ' Syndicate effects need both a positive syndicate relation and a crime level above 3.
            ' The mode picked earlier then selects at most one of the four branches.
            currentSyndicateRelation = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_relation", 2))

            If currentSyndicateRelation > 0 And SyndicateCrimeLevel > 3 Then
                ' Infiltration fires when a Helper_RollDice(50, 1) roll is below the crime level.
                ' The greed roll must exceed greed − 100, which only becomes a real hurdle above
                ' greed 100; at greed 150 the roll must beat 50.
                If regimedetailscrimemode = mode_infiltrate AndAlso Helper_RollDice(50, 1) < SyndicateCrimeLevel Then
                    If Helper_RollDice(100, 1) > regimedetailscorpgreed - 100 Then
                        tempString1List.Add("Crime Syndicate infiltration increased Greed Rating with +1", 1, 0, 0, 0, 0, 0, False, False)
                        regimedetailscorpgreed += 1
                    End If
                    tempString1List.Add("Crime Syndicate infiltration increased Toughness Rating with +1", 1, 0, 0, 0, 0, 0, False, False)
                    regimedetailscorptoughness += 1
                    'skim 50% profit by crime syndicate
                    tempInt3 = regimedetailscorpcapitalgain / 2
                    If tempInt3 > 0 Then
                        tempInt4 = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_credits", 2))
                        tempInt4 = tempInt4 + tempInt3
                        regimedetailscorpcapital = regimedetailscorpcapital - tempInt3
                        tempString1List.Add("Crime Syndicate infiltration skimmed " & tempInt3.ToString & " Cr from Corporate profits.", 1, 0, 0, 0, 0, 0, False, False)

                        ' The syndicate's credits are written at once because they are not among
                        ' the locals saved at the end.
                        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "syndicate_credits", 2, tempInt4, False)
                    End If
                End If

                If regimedetailscrimemode = mode_income Then
                    tempString1List.Add("Crime Syndicate infiltration increased Toughness Rating with +1", 1, 0, 0, 0, 0, 0, False, False)
                    regimedetailscorptoughness += 1
                    tempInt5 = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_credits", 2))
                    ' The corporation takes a quarter of the syndicate's credits, scaled by the
                    ' crime level as a percentage. Example: 800 credits at crime level 20 give 200
                    ' × 20 / 100 = 40.
                    tempInt7 = tempInt5 / 4
                    tempInt7 = tempInt7 * SyndicateCrimeLevel / 100

                    tempInt5 = tempInt5 - tempInt7
                    regimedetailscorpcapital = regimedetailscorpcapital + tempInt7
                    tempString1List.Add("White Crime imposed " & tempInt7.ToString & " Cr from Crime Syndicate Godfather.", 1, 0, 0, 0, 0, 0, False, False)

                    game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "syndicate_credits", 2, tempInt5, False)
                End If

                If regimedetailscrimemode = mode_harass AndAlso Helper_RollDice(50, 1) < SyndicateCrimeLevel Then

                    ' The harass share is the toughness ratio times min(50, crime level) / 50,
                    ' floored at 0.5. This mode needs a tougher syndicate, so with positive values
                    ' the share stays below 1 and the loss lies between half and all of last
                    ' turn's gain. Example: toughness 60 against 100 at crime level 25 gives 0.3,
                    ' raised to 0.5, so a gain of 200 costs 100.
                    tempSingle1 = regimedetailscorptoughness / SyndicateToughness
                    tempSingle1 = tempSingle1 * System.Math.Min(50, SyndicateCrimeLevel) / 50
                    If tempSingle1 < 0.5 Then
                        tempSingle1 = 0.5
                    End If
                    tempInt3 = regimedetailscorpcapitalgain * tempSingle1
                    If tempInt3 > 0 Then
                        tempInt4 = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_credits", 2))
                        tempInt4 = tempInt4 + tempInt3
                        regimedetailscorpcapital = regimedetailscorpcapital - tempInt3
                        If tempInt3 > 0 Then
                            tempString1List.Add("Crime Syndicate harassment cost " & tempInt3.ToString & " Cr of Corporate profits.", 1, 0, 0, 0, 0, 0, False, False)
                        End If
                        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "syndicate_credits", 2, tempInt4, False)
                    End If
                End If

                If regimedetailscrimemode = mode_corrupt Then

                    tempSingle2 = regimedetailscorptoughness / SyndicateToughness
                    tempInt5 = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "syndicate_credits", 2))
                    ' The take is a quarter of the syndicate's credits, scaled by the average zone
                    ' control. Example: 400 credits at control 30 give 100 × 30 / 100 = 30. A
                    ' syndicate with any credits loses at least 1: with 2 credits the quarter
                    ' rounds to 0 and is raised to 1.
                    tempInt7 = tempInt5 / 4

                    tempInt7 = tempInt7 * regimedetailscorpcontrol / 100

                    If tempInt5 > 0 And tempInt7 < 1 Then
                        tempInt7 = 1
                    End If
                    tempInt5 = tempInt5 - tempInt7
                    regimedetailscorpcapital = regimedetailscorpcapital + tempInt7

                    tempString1List.Add("Corporate anti-crime squads took " & tempInt7.ToString & " Cr from Crime Syndicate Godfather.", 1, 0, 0, 0, 0, 0, False, False)

                    game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "syndicate_credits", 2, tempInt5, False)
                End If

            End If

            Dim ExpandControlCapital As Integer
            Dim spendOnExpandControlEnabled As Boolean
            Dim ExpandCostTable As SimpleList
            Dim addToReserve As Integer
            Dim addToPolitics As Integer
            Dim capitalBeforeSpending As Integer
            Dim TempSimpleList8 As SimpleList
            Dim spendChoice As Integer
            Dim zoneMaxControlTarget As Integer
            Dim zonePopTarget As Integer
            Dim zoneName As String
            Dim assetBuilt As Integer
            Dim assetZoneName As String
            Dim zoneMaxControlLimit As Integer

            ' Example: capital of 900 after the syndicate branches gives a budget of 450. Control
            ' purchases reduce both the budget and the capital, while asset building draws only on
            ' the reserve.
            ExpandControlCapital = regimedetailscorpcapital * 0.5              'only 50% of the capital can be reinvested

            'now check the investments
            spendOnExpandControlEnabled = True
            ExpandCostTable = New SimpleList
            addToReserve = 0
            addToPolitics = 0
            ' This is capital plus reserve before spending. Moving credits from capital into the
            ' reserve leaves the sum unchanged, so only money that leaves the corporation shows up
            ' in the comparison after the loop.
            capitalBeforeSpending = regimedetailscorpcapital + regimedetailscorpcapitalreserve

            ' Each pass rebuilds a weighted list of options and picks one. The continue flag is
            ' cleared first, so the loop goes on only if the chosen branch sets it again.
            ' loopCounter starts at 0, is used only here, and stops the loop after 21 passes.
            While spendOnExpandControlEnabled

                TempSimpleList8 = New SimpleList
                spendOnExpandControlEnabled = False
                loopCounter += 1
                ' Option 1 (buy control, weight 100) needs a zone with headroom and budget left.
                ' Option 2 (reserve and assets, weighted by the relation) also needs the relation
                ' to beat RandyNumber.Next(0, 100). Option 3 (politics, weight 50) needs at most 2
                ' actions and a budget above 50.
                If tempSimpleList5.Counter > -1 And ExpandControlCapital > 0 Then
                    TempSimpleList8.Add(1, 100, 0, 0, 0, 0, 0, True, False)          'expand control
                End If

                If regimedetailscorprelation > RandyNumber.Next(0, 100) And ExpandControlCapital > 0 And tempSimpleList5.Counter > -1 Then
                    TempSimpleList8.Add(2, regimedetailscorprelation, 0, 0, 0, 0, 0, True, False)
                End If

                If regimedetailscorpactions <= 2 And ExpandControlCapital > 50 Then
                    TempSimpleList8.Add(3, 50, 0, 0, 0, 0, 0, True, False)
                End If

                'pick random action
                spendChoice = TempSimpleList8.GetRandomIdbasedOnWeight()

                If spendChoice = 1 Then
                    targetZoneId = tempSimpleList5.GetRandomIdbasedOnWeight()
                    zoneControl = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, targetZoneId, 1, "corp_control", 2))
                    'get zone name
                    zoneName = game.Data.StringListObj(WorldsTable).GetData(0, targetZoneId, 7)
                    'get max control and pop
                    zoneMaxControlTarget = tempSimpleList5.FindData(targetZoneId, 2)
                    zonePopTarget = tempSimpleList5.FindData(targetZoneId, 3)

                    ' A control point costs a tenth of the zone's population, and the full price
                    ' is paid when the budget covers it. Otherwise a RandyNumber.Next(1, cost)
                    ' roll at or below the budget buys the point for the whole remaining budget.
                    ' Example: pop 300 costs 30; with 12 left, a roll of 1 to 12 buys it for 12.
                    tempInt3 = Math.Min(ExpandControlCapital, CInt(zonePopTarget / 10))
                    tempInt4 = zonePopTarget / 10

                    tempInt5 = 0
                    tempInt7 = tempInt4
                    If tempInt3 >= tempInt4 Then
                        tempInt5 = 1
                    ElseIf RandyNumber.Next(1, tempInt4) <= tempInt3 Then
                        tempInt5 = 1
                        tempInt4 = tempInt3
                    End If

                    If tempInt5 = 1 Then

                        'add 1 extra control per action point used
                        spendOnExpandControlEnabled = True

                        zoneControl += 1
                        game.Data.StringListObj(CorporationActivityTable).SetData2(0, targetZoneId, 1, "corp_control", 2, zoneControl, True)
                        'remove from poss control zones when goal reached
                        If zoneControl >= zoneMaxControlTarget Then
                            tempSimpleList5.RemoveNr(tempSimpleList5.FindNr(targetZoneId, -1, -1, -1, -1, -1))
                        End If
                        ExpandControlCapital = ExpandControlCapital - tempInt4
                        regimedetailscorpcapital -= tempInt4
                        ' Cost and point count are accumulated per zone id, so the report lists
                        ' one line per zone rather than one per point.
                        ExpandCostTable.AddWeight(targetZoneId, tempInt4, 0, 0, 0, 0, 0, True, False, False)
                        ExpandCostTable.AddData(targetZoneId, 1, 1)             ' add 1 extra level

                    Else
                        ' A failed roll ends spending: the budget drops to 0 and the continue flag
                        ' stays False.
                        ExpandControlCapital = 0
                        regimedetailscorpcapital -= ExpandControlCapital
                    End If

                End If

                If spendChoice = 2 Then
                    assetBuilt = 0
                    targetZoneId = tempSimpleList5.GetRandomIdbasedOnWeight()
                    ' Assets are paid from the reserve and only tried with at least 500 in it.
                    ' Fist above mind picks the industry asset, otherwise the laboratory. The next
                    ' level costs (current level + 1) × 500, which is 500, 1000 and 1500 for
                    ' levels 0 to 2, and nothing is built at level 3 or above.
                    If regimedetailscorpcapitalreserve >= 500 Then

                        assetZoneName = game.Data.StringListObj(WorldsTable).GetData(0, targetZoneId, 7)
                        tempInt4 = checkHardcodedIF(11, targetZoneId, 301, 0, -1)          'check corp investment asset levels
                        If tempInt4 <= 2 And regimedetailscorpfist > regimedetailscorpmind Then
                            tempInt5 = (tempInt4 + 1) * 500

                            If regimedetailscorpcapitalreserve >= tempInt5 Then

                                ' Level 0 adds the asset with ExecHardcodedSet(18, ...), and a
                                ' higher level upgrades it with ExecHardcodedSet(17, ...).
                                If tempInt4 < 1 Then
                                    ExecHardcodedSet(18, targetZoneId, 301 + tempInt4, 0, "", -1)           'add industry
                                End If

                                If tempInt4 > 0 Then
                                    ExecHardcodedSet(17, targetZoneId, 301, 0, "", -1)           'lvl up industry
                                End If
                                assetBuilt = 1
                                regimedetailscorpcapitalreserve -= tempInt5
                                tempString1List.Add("Build a Private Industry Asset Level in " & assetZoneName & " for " & tempInt5.ToString() & " Credits. Gave +5 Control.", 1, 0, 0, 0, 0, 0, False, False)
                            End If
                        End If
                        tempInt4 = checkHardcodedIF(11, targetZoneId, 951, 0, -1)          'check corp investment asset levels
                        If tempInt4 <= 2 And regimedetailscorpfist <= regimedetailscorpmind And assetBuilt = 0 Then
                            tempInt5 = (tempInt4 + 1) * 500

                            If regimedetailscorpcapitalreserve >= tempInt5 Then

                                If tempInt4 < 1 Then
                                    ExecHardcodedSet(18, targetZoneId, 951 + tempInt4, 0, "", -1)           'add laboratory
                                End If

                                If tempInt4 > 0 Then
                                    ExecHardcodedSet(17, targetZoneId, 951, 0, "", -1)           'lvl up laboratory
                                End If
                                assetBuilt = 1
                                regimedetailscorpcapitalreserve -= tempInt5
                                tempString1List.Add("Build a Private Laboratory Asset Level in " & assetZoneName & " for " & tempInt5.ToString() & " Credits. Gave +5 Control.", 1, 0, 0, 0, 0, 0, False, False)

                            End If
                        End If

                    End If
                    ' The +5 bonus is clipped to the zone's cap from the purchase list, so a zone
                    ' at 58 with cap 60 ends at 60.
                    If assetBuilt = 1 Then
                        zoneControl = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, targetZoneId, 1, "corp_control", 2))
                        zoneMaxControlLimit = tempSimpleList5.FindData(targetZoneId, 2) 'get max control level
                        zoneControl += 5
                        If zoneControl > zoneMaxControlLimit Then
                            zoneControl = zoneMaxControlLimit
                        End If
                        game.Data.StringListObj(CorporationActivityTable).SetData2(0, targetZoneId, 1, "corp_control", 2, zoneControl, True)
                        spendOnExpandControlEnabled = True
                    End If

                    ' When no asset was built and the reserve is under 1500, 40 to 140 credits
                    ' (never more than the budget) move from capital to the reserve. With the
                    ' reserve at 1500 or more and no asset built, this pass ends the loop.
                    If assetBuilt = 0 And regimedetailscorpcapitalreserve < 1500 Then
                        tempInt3 = Math.Min(ExpandControlCapital, RandyNumber.Next(40, 140))       'invest between 40 - 140 worth of credits
                        ExpandControlCapital = ExpandControlCapital - tempInt3
                        regimedetailscorpcapital = regimedetailscorpcapital - tempInt3
                        regimedetailscorpcapitalreserve = regimedetailscorpcapitalreserve + tempInt3
                        addToReserve += tempInt3

                        spendOnExpandControlEnabled = True
                    End If
                End If

                'invest in politics
                If spendChoice = 3 AndAlso ExpandControlCapital >= 50 Then
                    ' Each politics purchase costs 50 and adds one corporate action. Option 3 is
                    ' offered only at 2 actions or fewer, so this path cannot push actions past 3;
                    ' starting from 1 action allows at most two purchases.
                    ExpandControlCapital = ExpandControlCapital - 50
                    regimedetailscorpcapital = regimedetailscorpcapital - 50
                    regimedetailscorpactions = regimedetailscorpactions + 1
                    addToPolitics += 50

                    spendOnExpandControlEnabled = True
                End If

                If loopCounter > 20 Then
                    spendOnExpandControlEnabled = False
                End If
            End While

            ' Leftover budget becomes rating points at 30 credits each. It goes to Toughness when
            ' Toughness lags Savy and the syndicate relation is positive, otherwise to Savy while
            ' Savy is under 200; 150 left adds 5 points. If neither applies, the leftover simply
            ' stays in capital.
            If ExpandControlCapital > 0 Then
                If regimedetailscorptoughness < regimedetailscorpsavy And SyndicateRelation > 0 Then
                    tempInt3 = ExpandControlCapital / 30
                    tempInt4 = ExpandControlCapital
                    ExpandControlCapital = 0
                    regimedetailscorpcapital -= tempInt4

                    regimedetailscorptoughness = regimedetailscorptoughness + tempInt3
                    If regimedetailscorptoughness > 300 Then
                        regimedetailscorptoughness = 300
                    End If

                    tempString1List.Add("Invested " & tempInt4.ToString() & " Credits in increasing Toughness.", 1, 0, 0, 0, 0, 0, False, False)
                ElseIf regimedetailscorpsavy < 200 Then
                    tempInt3 = ExpandControlCapital / 30
                    tempInt4 = ExpandControlCapital
                    ExpandControlCapital = 0
                    regimedetailscorpcapital -= tempInt4

                    regimedetailscorpsavy = regimedetailscorpsavy + tempInt3
                    If regimedetailscorpsavy > 200 Then
                        regimedetailscorpsavy = 200
                    End If
                    tempString1List.Add("Invested " & tempInt4.ToString() & " Credits in increasing Savy.", 1, 0, 0, 0, 0, 0, False, False)
                End If
            End If

            Dim tempstring2 As String

            ' One report line is written per zone, from the accumulated cost (weight) and points
            ' (Data1).
            For sn = 0 To ExpandCostTable.Counter
                zoneId = ExpandCostTable.Id(sn)
                tempInt3 = ExpandCostTable.Weight(sn)
                tempInt4 = ExpandCostTable.Data1(sn)

                tempstring2 = game.Data.StringListObj(WorldsTable).GetData(0, zoneId, 7)
                tempString1List.Add("Acquired " & tempInt4.ToString() & " Control Point(s) in " & tempstring2 & " for " & tempInt3.ToString & " Credits.", 1, 0, 0, 0, 0, 0, False, False)
            Next
            If addToReserve > 0 Then
                tempString1List.Add("Invested " & addToReserve.ToString() & " Credits in the Corporate reserves for future Asset construction.", 1, 0, 0, 0, 0, 0, False, False)
            End If
            If addToPolitics > 0 Then
                tempString1List.Add("Invested " & addToPolitics.ToString() & " Credits for political action preparation.", 1, 0, 0, 0, 0, 0, False, False)
            End If

            'balance the credits with other credits
            If capitalBeforeSpending > regimedetailscorpcapital + regimedetailscorpcapitalreserve Then
                ' Example: 1000 before and 870 after means 130 credits were spent outside the
                ' corporation; that amount is handed to Helper_DivideCreditsOverPopPrivate.
                tempInt3 = capitalBeforeSpending - (regimedetailscorpcapital + regimedetailscorpcapitalreserve)

                ' The local credits value is stored before the helper call and reloaded after it.
                ' The helper therefore sees the current value, and the local copy picks up
                ' whatever the helper left in the field.
                game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "credits", 2, regimedetailscredits, False)

                Helper_DivideCreditsOverPopPrivate("Corporate spending", tempInt3, True, -1, False)

                regimedetailscredits = Val(game.Data.StringListObj(RegimeDetailsTable).GetData2(0, regimeId, 1, "credits", 2))
            End If

            Dim taxableProfit As Integer
            Dim zoneHapiness As Integer
            Dim zoneCredits As Integer

            ' Both totals restart at 0 and from here on hold only this turn's zone income; the
            ' syndicate branches above used the previous turn's gain.
            regimedetailscorptaxpaid = 0
            regimedetailscorpcapitalgain = 0

            For sn = 0 To game.Data.StringListObj(WorldsTable).Length
                starId = Val(game.Data.StringListObj(WorldsTable).Data(sn, 0))
                tempInt6 = Val(game.Data.StringListObj(WorldsTable).Data(sn, 8))
                'if that system belongs to the regime
                If tempInt6 = regimeId Then

                    ' Half of the zone's netPrivateIncome is the base the corporation can skim.
                    taxableProfit = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "netPrivateIncome", 2)) / 2
                    zoneHapiness = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "popHapiness", 2))
                    zoneCredits = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "popCredits", 2))

                    governorModifierId = Val(game.Data.StringListObj(LeaderTable).GetData2(6, 10, 7, starId, 0))

                    zoneControl = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_control", 2))
                    zoneBlockGovenorControlId = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_blockgovid", 2))

                    ' corp_creditsTaken is reset for every owned zone, so zones without control
                    ' record 0 this turn.
                    game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_creditsTaken", 2, 0, True)

                    If zoneControl > 0 Then
                        zonePop = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "pop", 2))
                        zoneWorker = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "worker", 2))

                        ' The skim is the base times the control percentage times the greed
                        ' percentage, then held between 0 and both the base and the zone's
                        ' credits. Example: income 400 gives a base of 200, control 40 gives 80,
                        ' and greed 150 gives 120, which stands if the zone holds at least 120.
                        tempInt3 = taxableProfit
                        tempInt3 = (tempInt3 * zoneControl) / 100           'part of the private income skimmed by the control level
                        tempInt3 = (tempInt3 * regimedetailscorpgreed) / 100        'the greed of the corporation is added here

                        If tempInt3 > taxableProfit Then
                            tempInt3 = taxableProfit
                        End If
                        If tempInt3 > zoneCredits Then
                            tempInt3 = zoneCredits
                        End If
                        If tempInt3 < 0 Then
                            tempInt3 = 0
                        End If

                        hostileZones.Add("Corporation squeezes " & tempInt3.ToString & " Credits out of Private Economy.", 1, starId, 0, 0, 0, 0, False, False)

                        game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "corp_creditsTaken", 2, tempInt3, True)

                        If taxableProfit > 0 Then
                            ' The share taken, as a percentage of the base, sets the happiness
                            ' loss at one tenth of that percentage, with at least 1 whenever
                            ' anything was taken. Example: 120 of 200 is 60%, so happiness 80
                            ' loses CInt(4.8) = 5, becomes 75, and is logged as -5.
                            tempInt4 = (tempInt3 * 100) / taxableProfit           '% of reduction
                        Else
                            tempInt4 = 0
                        End If

                        zoneCredits = zoneCredits - tempInt3
                        game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "popCredits", 2, zoneCredits, False)

                        'deduct popHapinessChange
                        tempInt5 = tempInt4 / 10                            'get pop happinesschange
                        If tempInt4 > 0 And tempInt5 < 1 Then tempInt5 = 1

                        hostileZones.Add("Population Happiness reduced with -" & tempInt5.ToString & "%.", 1, starId, 0, 0, 0, 0, False, False)
                        tempInt = zoneHapiness
                        zoneHapiness = zoneHapiness - CInt((zoneHapiness * tempInt5) / 100)

                        tempInt = zoneHapiness - tempInt
                        game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "popHapiness", 2, zoneHapiness, False)
                        If tempInt < 0 Then
                            Helper_ZoneLog(starId, tempInt.ToString & " Pop Happiness because of Corporate domination.", LogType.PopHapinessChange, -1, 0)
                        End If

                        'calculate taxes on that
                        tempInt7 = tempInt3 * regimedetailscorptax / 100
                        ' Tax is the corp_tax percentage of the skim. It is added to the regime's
                        ' credits, recorded as an AssetIncomeTable row, and subtracted from what
                        ' the corporation keeps; 120 at 20% tax pays 24 and leaves 96.
                        If tempInt7 > 0 Then
                            regimedetailscorptaxpaid += tempInt7
                            hostileZones.Add("Corportion paid " & tempInt7.ToString & " Credits of taxation.", 1, starId, 0, 0, 0, 0, False, False)
                            game.Data.StringListObj(AssetIncomeTable).AddRowWithData(regimeId.ToString, "1", starId.ToString, "0", tempInt7.ToString)     'added income send to home owner
                            tempInt3 = tempInt3 - tempInt7
                            regimedetailscredits = regimedetailscredits + tempInt7
                        End If

                        'calculate savy
                        tempInt3 = tempInt3 + CInt((tempInt3 * regimedetailscorpsavy) / 200)
                        ' Savy adds skim × savy / 200 on top, so the corporation's gain can exceed
                        ' the credits taken from the zone. Example: 96 with savy 100 becomes 144.
                        hostileZones.Add("After Savy adj. & tax.. the net Corporate income is " & tempInt3.ToString & " Cr.", 1, starId, 0, 0, 0, 0, False, False)

                        'calculate profit
                        regimedetailscorpcapitalgain = regimedetailscorpcapitalgain + tempInt3
                        regimedetailscorpcapital = regimedetailscorpcapital + tempInt3
                    End If
                End If
            Next

            'taxable profit
            tempInt3 = regimedetailscorpcapitalgain
            ' Each step compresses only the part above its threshold and is applied in turn to the
            ' already reduced value; the result is held in 0 to 100. Example: a gain of 100
            ' becomes 30 + CInt(70 / 1.5) = 77, then 50 + CInt(27 / 2) = 64, and stays 64.
            If tempInt3 > 30 Then
                tempInt3 = 30 + CInt((tempInt3 - 30) / 1.5)
            End If
            If tempInt3 > 50 Then
                tempInt3 = 50 + CInt((tempInt3 - 50) / 2)
            End If
            If tempInt3 > 70 Then
                tempInt3 = 70 + CInt((tempInt3 - 70) / 3)
            End If
            If tempInt3 > 90 Then
                tempInt3 = 90 + CInt((tempInt3 - 90) / 4)
            End If
            If tempInt3 >= 100 Then
                tempInt3 = 100
            End If
            If tempInt3 <= 0 Then
                tempInt3 = 0
            End If

            tempInt4 = regimedetailscorpcontrol
            If tempInt4 > 100 Then
                tempInt4 = 100
            End If

            tempInt5 = 100 - regimedetailscorptax

            ' The expected relation averages the profit score, the control capped at 100, and 100
            ' minus the tax rate, plus a fixed 25. Example: 64, 32 and a tax of 20 give (64 + 32 +
            ' 80 + 25) / 3 = 67.
            tempInt7 = (tempInt3 + tempInt4 + tempInt5 + 25) / 3

            'fine tune relation level with corporation based on the performance level of the corporation
            Dim expectedRelation As Integer
            expectedRelation = tempInt7
            ' The relation moves a tenth of the gap per turn, at least 1, and stays within 1 to
            ' 100. Example: 50 against 67 moves by 1.7, rounded to 2, to 52.
            tempInt = Math.Abs(regimedetailscorprelation - expectedRelation) * 0.1
            If tempInt < 1 Then tempInt = 1

            If regimedetailscorprelation > expectedRelation Then
                regimedetailscorprelation = regimedetailscorprelation - tempInt
                If 1 > regimedetailscorprelation Then
                    regimedetailscorprelation = 1
                End If
                tempString1List.Add("Corporate relation decreases with -" & tempInt.ToString & ".", 1, 0, 0, 0, 0, 0, False, False)
            ElseIf regimedetailscorprelation < expectedRelation Then
                regimedetailscorprelation = regimedetailscorprelation + tempInt
                If regimedetailscorprelation > 100 Then
                    regimedetailscorprelation = 100
                End If
                tempString1List.Add("Corporate relation increases with +" & tempInt.ToString & ".", 1, 0, 0, 0, 0, 0, False, False)
            End If

            'calculate how many member on the board
            Dim tempSimpleList7 As SimpleList
            Dim CEOName As String
            Dim CEOFirstName As String
            Dim boardMemberList As String
            Dim shareholderList As String
            Dim CFOlist As String

            tempSimpleList7 = New SimpleList
            boardMemberList = ""
            shareholderList = ""
            CFOlist = ""

            regimedetailscorpboardmembers = 0

            ' The CEO is always the first entry, so the averaging below never divides by zero. A
            ' leader holding several corporate feats is entered once per feat and counts that many
            ' times. Weights 3, 2 and 1 mark the role but play no part in the averaging.
            tempSimpleList7.Add(regimedetailscorpleader, 3, 0, 0, 0, 0, 0, True, False)
            For sn = 0 To game.Data.StringListObj(LeaderTable).Length
                ' Column 5 is the leader's regime; columns 3 and 4 supply the first and last names
                ' used in the lists.
                regimeslot = Val(game.Data.StringListObj(LeaderTable).Data(sn, 5))
                If regimeslot = regimeId Then          ' if leader works for the regime

                    LeaderID = Val(game.Data.StringListObj(LeaderTable).Data(sn, 0))

                    'get CFO
                    If checkHardcodedIF(12, LeaderID, 100203, 0, -1) > 0 Then
                        tempSimpleList7.Add(LeaderID, 3, 0, 0, 0, 0, 0, True, False)
                        CFOlist = CFOlist & game.Data.StringListObj(LeaderTable).Data(sn, 3) & " " & game.Data.StringListObj(LeaderTable).Data(sn, 4) & " is a CFO. "
                    End If

                    'get shareholders
                    If checkHardcodedIF(12, LeaderID, 100202, 0, -1) > 0 Then
                        tempSimpleList7.Add(LeaderID, 2, 0, 0, 0, 0, 0, True, False)
                        shareholderList = shareholderList & game.Data.StringListObj(LeaderTable).Data(sn, 3) & " " & game.Data.StringListObj(LeaderTable).Data(sn, 4) & " is a Share Holder. "
                    End If

                    'get board members
                    If checkHardcodedIF(12, LeaderID, 100201, 0, -1) > 0 Then
                        tempSimpleList7.Add(LeaderID, 1, 0, 0, 0, 0, 0, True, False)
                        regimedetailscorpboardmembers += 1
                        If boardMemberList.Length > 0 Then
                            boardMemberList = boardMemberList & ", "
                        End If
                        boardMemberList = boardMemberList & game.Data.StringListObj(LeaderTable).Data(sn, 3) & " " & game.Data.StringListObj(LeaderTable).Data(sn, 4)

                    End If

                End If
            Next

            'go through each rating, and move the corporate rating towards the board's ratings
            For sn = 1 To 6

                ' For each rating the target is the average of per-entry values. Profile ratings 1
                ' to 6 map to 10, 30, 60, 140, 170 and 200, any other profile value counts as 100,
                ' and Greed uses the leader's commerce profile. Example: entries with profiles 4
                ' and 2 average (140 + 30) / 2 = 85.
                tempInt3 = 0
                tempInt4 = 0
                tempstring = ""

                If sn = 1 Then tempstring = "Mind"
                If sn = 2 Then tempstring = "Fist"
                If sn = 3 Then tempstring = "Enforcement"
                If sn = 4 Then tempstring = "Greed"
                If sn = 5 Then tempstring = "Toughness"
                If sn = 6 Then tempstring = "Savy"

                'go through the board of directors
                For ln = 0 To tempSimpleList7.Counter
                    LeaderID = tempSimpleList7.Id(ln)
                    If sn = 1 Then tempInt5 = Val(game.Data.StringListObj(LeaderProfileTable).GetData2(0, LeaderID, 1, "mind", 2))
                    If sn = 2 Then tempInt5 = Val(game.Data.StringListObj(LeaderProfileTable).GetData2(0, LeaderID, 1, "fist", 2))
                    If sn = 3 Then tempInt5 = Val(game.Data.StringListObj(LeaderProfileTable).GetData2(0, LeaderID, 1, "enforcement", 2))
                    If sn = 4 Then tempInt5 = Val(game.Data.StringListObj(LeaderProfileTable).GetData2(0, LeaderID, 1, "commerce", 2))
                    If sn = 5 Then tempInt5 = Val(game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 36))
                    If sn = 6 Then tempInt5 = Val(game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 38))
                    If sn >= 1 And sn <= 4 Then
                        tempInt7 = 100
                        If tempInt5 = 1 Then tempInt7 = 10
                        If tempInt5 = 2 Then tempInt7 = 30
                        If tempInt5 = 3 Then tempInt7 = 60
                        If tempInt5 = 4 Then tempInt7 = 140
                        If tempInt5 = 5 Then tempInt7 = 170
                        If tempInt5 = 6 Then tempInt7 = 200
                        tempInt3 += tempInt7
                        tempInt4 += 1
                    End If
                    If sn >= 5 And sn <= 6 Then
                        ' Toughness and Savy use leader columns 36 and 38 on a three-part scale.
                        ' Below 10 gives 10, 10 to 30 rises linearly to 100, and above 30 adds 10
                        ' per point up to 300; 20 gives 55 and 40 gives 200.
                        tempInt7 = 100
                        If tempInt5 < 10 Then
                            tempInt7 = 10
                        ElseIf tempInt5 <= 30 Then
                            tempInt7 = CInt(90 * ((tempInt5 - 10) / 20)) + 10
                        Else
                            tempInt7 = CInt(200 * (tempInt5 - 30) / 20) + 100
                            If tempInt7 > 300 Then
                                tempInt7 = 300
                            End If
                        End If

                        tempInt3 += tempInt7
                        tempInt4 += 1
                    End If
                Next
                tempInt = tempInt3 / tempInt4

                If sn = 1 Then currentRating = regimedetailscorpmind
                If sn = 2 Then currentRating = regimedetailscorpfist
                If sn = 3 Then currentRating = regimedetailscorpenforcement
                If sn = 4 Then currentRating = regimedetailscorpgreed
                If sn = 5 Then currentRating = regimedetailscorptoughness
                If sn = 6 Then currentRating = regimedetailscorpsavy

                newRating = currentRating

                ' The rating moves 5% of the gap toward the board target, at least 1 point, and
                ' stays put when the two are equal. Example: 80 toward 140 gains 3; 80 toward 90
                ' gains 0.5, which rounds to 0 and is raised to 1.
                If tempInt > currentRating Then
                    ratingChange = Math.Abs(tempInt - currentRating) * 0.05
                    If ratingChange < 1 Then ratingChange = 1
                    newRating = newRating + ratingChange
                    tempString1List.Add("Board changed Corporate " & tempstring & " Rating with +" & ratingChange.ToString & ".", 1, 0, 0, 0, 0, 0, False, False)
                ElseIf tempInt < currentRating Then
                    ratingChange = Math.Abs(tempInt - currentRating) * 0.05
                    If ratingChange < 1 Then ratingChange = 1
                    newRating = newRating - ratingChange
                    tempString1List.Add("Board changed Corporate " & tempstring & " Rating with -" & ratingChange.ToString & ".", 1, 0, 0, 0, 0, 0, False, False)
                End If

                If sn = 1 Then regimedetailscorpmind = newRating
                If sn = 2 Then regimedetailscorpfist = newRating
                If sn = 3 Then regimedetailscorpenforcement = newRating
                If sn = 4 Then regimedetailscorpgreed = newRating
                If sn = 5 Then regimedetailscorptoughness = newRating
                If sn = 6 Then regimedetailscorpsavy = newRating

            Next

            'corp actions
            If regimedetailscorpactions > 0 Then

                Dim TempSimpleList As SimpleList
                Dim corpAction As Integer
                Dim tempBoolean As Boolean
                Dim TempSimpleList2 As SimpleList
                Dim TempSimpleList3 As SimpleList
                Dim TempSimpleList4 As SimpleList
                Dim factionName As String
                Dim tempbool As Boolean
                Dim zonePopHapiness As Integer
                Dim featCandidates As SimpleList
                Dim stratagemFeatId As Integer

                ' One action is drawn per turn from a weighted table of action ids. Ids 1, 12 and
                ' 13 are always present. A low relation adds 3, 4 and a second 12; a high relation
                ' adds 13 again, plus stratagem ids 5 to 8 for a strong Fist and 9 to 11 for a
                ' strong Mind. The action point is spent only if the chosen branch actually did
                ' something.
                TempSimpleList = New SimpleList
                TempSimpleList.Add(1, 10, 0, 0, 0, 0, 0, True, False)
                TempSimpleList.Add(12, 5, 0, 0, 0, 0, 0, True, False)
                TempSimpleList.Add(13, 5, 0, 0, 0, 0, 0, True, False)

                ' Example: relation 30 enters the low-relation set when Helper_RollDice(80, 1)
                ' lands above 10. The high-relation test needs the relation to reach 40 plus a
                ' Helper_RollDice(180, 1) roll, so only very high relations pass often.
                If regimedetailscorprelation < 20 + Helper_RollDice(80, 1) Then
                    TempSimpleList.Add(3, 10, 0, 0, 0, 0, 0, True, False)
                    TempSimpleList.Add(4, 10, 0, 0, 0, 0, 0, True, False)
                    TempSimpleList.Add(12, 10, 0, 0, 0, 0, 0, True, False)
                End If

                If regimedetailscorprelation >= 40 + Helper_RollDice(180, 1) Then

                    ' Fist and Mind are each checked against 70 plus a Helper_RollDice(60, 1)
                    ' roll, so both sets of stratagems can be added in the same turn.
                    If regimedetailscorpfist >= 70 + Helper_RollDice(60, 1) Then
                        TempSimpleList.Add(5, 10, 0, 0, 0, 0, 0, True, False)
                        TempSimpleList.Add(6, 10, 0, 0, 0, 0, 0, True, False)
                        TempSimpleList.Add(7, 10, 0, 0, 0, 0, 0, True, False)
                        TempSimpleList.Add(8, 10, 0, 0, 0, 0, 0, True, False)
                    End If

                    If regimedetailscorpmind >= 70 + Helper_RollDice(60, 1) Then
                        TempSimpleList.Add(9, 10, 0, 0, 0, 0, 0, True, False)
                        TempSimpleList.Add(10, 10, 0, 0, 0, 0, 0, True, False)
                        TempSimpleList.Add(11, 10, 0, 0, 0, 0, 0, True, False)
                    End If

                    TempSimpleList.Add(13, 10, 0, 0, 0, 0, 0, True, False)

                End If

                corpAction = TempSimpleList.GetRandomIdbasedOnWeight()
                tempBoolean = False
                If corpAction > -1 AndAlso corpAction = 1 Then
                    'give a specific commerce ideology to a faction
                    TempSimpleList2 = New SimpleList
                    TempSimpleList3 = New SimpleList
                    TempSimpleList4 = New SimpleList

                    ' Only this regime's factions are considered; column 3 is the faction's regime
                    ' and column 4 its name. With politics enabled, a faction whose name contains
                    ' "syndic" is dropped by forcing its regime to -1.
                    For sn = 0 To game.Data.StringListObj(FactionTable).Length
                        LeaderFactionID = Val(game.Data.StringListObj(FactionTable).Data(sn, 0))
                        factionName = game.Data.StringListObj(FactionTable).Data(sn, 4).ToLower
                        factionRegimeId = Val(game.Data.StringListObj(FactionTable).Data(sn, 3))
                        regimeslot = Val(game.Data.StringListObj(FactionTable).Data(sn, 5))
                        factionExtra = Val(game.Data.StringListObj(FactionTable).Data(sn, 6))

                        tempbool = False

                        If game.EventRelatedObj.Helper_PolticsEnabled() AndAlso InStr(factionName, "syndic") > 0 Then
                            factionRegimeId = -1
                        End If

                        If factionRegimeId = regimeId Then

                            'look for commerce/enforcement
                            For ln = 0 To game.Data.StringListObj(FactionIdeologyTable).Length
                                relationFactionId = Val(game.Data.StringListObj(FactionIdeologyTable).Data(ln, 0))
                                If relationFactionId = LeaderFactionID Then
                                    ideologyName = game.Data.StringListObj(FactionIdeologyTable).Data(ln, 1)
                                    relationLevel = Val(game.Data.StringListObj(FactionIdeologyTable).Data(ln, 2))
                                    ' A faction with commerce 4 or 5 becomes a candidate for
                                    ' raising it. Commerce 6, or enforcement 4 or more, only marks
                                    ' the faction as handled. A faction with none of these goes to
                                    ' TempSimpleList4 for a first push toward commerce.
                                    If LCase(ideologyName) = "enforcement" And relationLevel >= 4 Then
                                        TempSimpleList3.Add(LeaderFactionID, relationLevel, 0, 0, 0, 0, 0, True, False)
                                        tempbool = True
                                    ElseIf LCase(ideologyName) = "commerce" And relationLevel >= 4 And relationLevel <= 5 Then
                                        TempSimpleList2.Add(LeaderFactionID, relationLevel, 0, 0, 0, 0, 0, True, False)
                                        tempbool = True
                                    ElseIf LCase(ideologyName) = "commerce" And relationLevel = 6 Then
                                        tempbool = True
                                    End If
                                End If
                            Next
                            If tempbool = False Then
                                TempSimpleList4.Add(LeaderFactionID, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If

                    Next

                    'random improve commerce level
                    If TempSimpleList2.Counter > -1 Then
                        ' After ReverseSort, the first entry is taken as the faction to raise.
                        ' Level 4 rises to 5 on a RandyNumber.Next(0, 1000) roll below 50, and
                        ' level 5 rises to 6 on a roll below 10. The action is spent even when the
                        ' roll fails, and faction reports are sent only after round 1.
                        TempSimpleList2.ReverseSort()
                        sn = 0
                        LeaderFactionID = TempSimpleList2.Id(sn)
                        factionCommerce = TempSimpleList2.Weight(sn)
                        tempstring4 = game.Data.StringListObj(FactionTable).GetData(0, LeaderFactionID, 4)

                        If factionCommerce = 4 And RandyNumber.Next(0, 1000) < 50 Then
                            factionCommerce += 1
                            game.Data.StringListObj(FactionIdeologyTable).SetData2(0, LeaderFactionID, 1, "commerce", 2, factionCommerce, False)
                            tempstring = "The faction " & tempstring4 & " increased its ideology further towards 'commerce' profile. Now at ++ level."
                            If game.Data.Round > 1 Then
                                Helper_AddDetailedReport(DetailType.Faction, LeaderFactionID, tempstring, -1)
                            End If
                        ElseIf factionCommerce = 5 And RandyNumber.Next(0, 1000) < 10 Then
                            factionCommerce += 1
                            game.Data.StringListObj(FactionIdeologyTable).SetData2(0, LeaderFactionID, 1, "commerce", 2, factionCommerce, False)
                            tempstring = "The faction " & tempstring4 & " increased its ideology further towards 'commerce' profile. Now at +++ level."
                            If game.Data.Round > 1 Then
                                Helper_AddDetailedReport(DetailType.Faction, LeaderFactionID, tempstring, -1)
                            End If
                        End If
                        tempString1List.Add("Used 1 Corporate Action to improve Commerce Profile of " & tempstring4 & ".", 1, 0, 0, 0, 0, 0, False, False)
                        tempBoolean = True
                    ElseIf TempSimpleList4.Counter > -1 AndAlso RandyNumber.Next(0, 1000) < 150 Then
                        'first push of a faction towards commerce
                        LeaderFactionID = TempSimpleList4.GetRandomIdbasedOnWeight()
                        tempstring4 = game.Data.StringListObj(FactionTable).GetData(0, LeaderFactionID, 4)
                        factionCommerce = 4

                        game.Data.StringListObj(FactionIdeologyTable).SetData2(0, LeaderFactionID, 1, "commerce", 2, factionCommerce, True)
                        tempstring = "The faction " & tempstring4 & " adopted 'commerce' into its ideology. Now at + level."
                        If game.Data.Round > 1 Then
                            Helper_AddDetailedReport(DetailType.Faction, LeaderFactionID, tempstring, -1)
                        End If
                        tempString1List.Add("Lobbying improved the Commerce Profile of " & tempstring4 & ".", 1, 0, 0, 0, 0, 0, False, False)
                        tempBoolean = True
                    End If

                End If

                If corpAction = 3 Then
                    'set off leader
                    For sn = 0 To tempSimpleList7.Counter
                        ' Action 3 walks the same leader entries as the board averaging, so a
                        ' leader listed twice is hit twice, the second time against the already
                        ' lowered value. Only leaders with column 6 from 1 to 11 are affected.
                        LeaderID = tempSimpleList7.Id(sn)
                        tempInt3 = Val(game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 6))
                        If tempInt3 > 0 And tempInt3 < 12 Then

                            tempInt4 = Val(game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 20))
                            tempstring3 = game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 3)
                            tempstring4 = game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 4)

                            ' A leader whose column 20 value exceeds the corporate relation loses
                            ' half the gap. Example: 80 against a relation of 50 loses 15 and ends
                            ' at 65; a gap of 1 halves to 0 after rounding and changes nothing.
                            If tempInt4 > regimedetailscorprelation Then
                                tempInt5 = tempInt4 - regimedetailscorprelation

                                tempInt5 = tempInt5 / 2
                                If tempInt5 > 0 Then
                                    tempInt4 = tempInt4 - tempInt5

                                    game.Data.StringListObj(LeaderTable).SetData(0, LeaderID, 20, tempInt4, False)
                                    AddLeaderLog(LeaderID, "Corporate influenced Leader against you. Relation -" & tempInt5.ToString & ".")
                                    tempString1List.Add("Board discontent decreased " & tempstring3 & " " & tempstring4 & " Relation with -" & tempInt5.ToString & ".", 1, 0, 0, 0, 0, 0, False, False)
                                    Helper_LeaderRelationLog(LeaderID, "Board discontent decreased relation with -" & tempInt5.ToString & ".")
                                    tempBoolean = True
                                End If

                            End If

                        End If
                    Next
                End If

                If corpAction = 4 Then
                    'abuse of power in the controlled zones
                    For sn = 0 To game.Data.StringListObj(WorldsTable).Length
                        starId = Val(game.Data.StringListObj(WorldsTable).Data(sn, 0))
                        tempInt6 = Val(game.Data.StringListObj(WorldsTable).Data(sn, 8))
                        tempstring = game.Data.StringListObj(WorldsTable).Data(sn, 7)

                        'if that system belongs to the regime
                        If tempInt6 = regimeId Then

                            zonePopHapiness = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "popHapiness", 2))
                            zoneControl = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_control", 2))

                            If zoneControl > 0 Then
                                ' Happiness drops by control / 3 percent. Example: happiness 60
                                ' with control 45 loses 60 × 0.15 = 9 and ends at 51.
                                tempInt3 = (zonePopHapiness * ((zoneControl / 3) / 100))

                                zonePopHapiness = zonePopHapiness - tempInt3

                                game.Data.StringListObj(CorporationActivityTable).SetData2(0, starId, 1, "popHapiness", 2, zonePopHapiness, False)
                                tempstring = "Corporate abuse of power in " & tempstring & " decreased Population Happiness with " & tempInt3.ToString & "."
                                tempString1List.Add(tempstring, 1, 0, 0, 0, 0, 0, False, False)
                                hostileZones.Add("Corporate abuse of power reduced PopHappiness with -" & tempInt3.ToString & ".", 1, starId, 0, 0, 0, 0, False, False)

                                If tempInt3 > 0 Then
                                    Helper_ZoneLog(starId, "-" & tempInt3.ToString & " Pop Happiness because of Corporate abuse of power.", LogType.PopHapinessChange, -1, 0)
                                End If
                                tempBoolean = True
                            End If
                        End If
                    Next
                End If

                If corpAction >= 12 And corpAction <= 13 Then

                    ' Each candidate holds a feat id plus the receiving leader in Data1, all
                    ' weighted 10. The same pair can appear more than once when a leader has
                    ' several entries.
                    featCandidates = New SimpleList

                    For sn = 0 To tempSimpleList7.Counter
                        LeaderID = tempSimpleList7.Id(sn)

                        tempInt3 = Val(game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 6))
                        If tempInt3 > 0 And tempInt3 < 12 Then

                            tempInt4 = Val(game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 20))
                            tempstring3 = game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 3)
                            tempstring4 = game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 4)

                            If corpAction = 12 Then

                                'if no corporate prior feat, give corp feat
                                If game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100202) = -1 Then
                                    featCandidates.Add(100202, 10, LeaderID, 0, 0, 0, 0, False, False)
                                End If

                                If (game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100202) > -1 And CFOlist.Length < 1) AndAlso game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100203) = -1 Then
                                    featCandidates.Add(100203, 10, LeaderID, 0, 0, 0, 0, False, False)
                                End If

                                If game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100205) = -1 Then
                                    featCandidates.Add(100205, 10, LeaderID, 0, 0, 0, 0, False, False)
                                End If

                                If game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100205) > -1 AndAlso game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100206) = -1 Then
                                    featCandidates.Add(100206, 10, LeaderID, 0, 0, 0, 0, False, False)
                                End If

                            End If

                            If corpAction = 13 Then
                                ' Action 13 offers the share holder and CFO feats only when
                                ' RandyNumber.Next(0, 100) exceeds 20, and the CFO feat needs a
                                ' second roll above 50. It always offers 100204 if missing.
                                If RandyNumber.Next(0, 100) > 20 Then
                                    'if no corporate prior feat, give corp feat
                                    If game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100202) = -1 Then
                                        featCandidates.Add(100202, 10, LeaderID, 0, 0, 0, 0, False, False)
                                    End If

                                    If RandyNumber.Next(0, 100) > 50 AndAlso (game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100202) > -1 And CFOlist.Length < 1) AndAlso game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100203) = -1 Then
                                        featCandidates.Add(100203, 10, LeaderID, 0, 0, 0, 0, False, False)
                                    End If

                                End If

                                If game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, LeaderID, 1, 100204) = -1 Then
                                    featCandidates.Add(100204, 10, LeaderID, 0, 0, 0, 0, False, False)
                                End If

                            End If

                        End If
                    Next

                    If featCandidates.Counter > -1 Then
                        ' The pick uses a seed built from the round and the game id rather than
                        ' the shared random source.
                        tempInt3 = featCandidates.GetRandomSlotbasedOnWeightWithSeed(game.Data.Round * game.Data.GameID)
                        tempInt4 = featCandidates.Id(tempInt3)
                        tempInt5 = featCandidates.Data1(tempInt3)     'get leader id
                        LeaderID = tempInt5
                        ' The new feat row holds only the leader id and the feat id, with the
                        ' other columns empty; the feat's display name comes from FeatsSetupTable
                        ' column 1.
                        game.Data.StringListObj(LeaderFeatsTable).AddRowWithData(tempInt5.ToString, tempInt4.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                        tempstring3 = game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 3)
                        tempstring4 = game.Data.StringListObj(LeaderTable).GetData(0, LeaderID, 4)
                        featName = game.Data.StringListObj(FeatsSetupTable).GetData(0, tempInt4, 1)
                        AddLeaderLog(LeaderID, "Corporation gave the Leader Feat '" & featName & "'.")
                        tempString1List.Add("Gave  " & tempstring3 & " " & tempstring4 & " the Leader Feat '" & featName & "'.", 1, 0, 0, 0, 0, 0, False, False)
                        tempBoolean = True
                    End If
                End If

                'give stratagems
                If corpAction >= 5 And corpAction <= 11 Then
                    stratagemFeatId = 0
                    ' Actions 5 to 11 map to feat ids 100210 down to 100204. The name is read from
                    ' FeatTable, and ExecHardcodedSet(33, feat, regime, 1, "", -1) grants the feat
                    ' to the regime.
                    If corpAction = 5 Then stratagemFeatId = 100210
                    If corpAction = 6 Then stratagemFeatId = 100209
                    If corpAction = 7 Then stratagemFeatId = 100208
                    If corpAction = 8 Then stratagemFeatId = 100207
                    If corpAction = 9 Then stratagemFeatId = 100206
                    If corpAction = 10 Then stratagemFeatId = 100205
                    If corpAction = 11 Then stratagemFeatId = 100204
                    stratagemName = game.Data.StringListObj(FeatTable).GetData(0, stratagemFeatId, 1)

                    tempstring = "Due to good relations with the Corporation you received the Stratagem '" & stratagemName & "'."
                    Helper_AddDetailedCustomReport("Corporation gives Stratagem", "", 2, regimeId, tempstring)

                    tempString1List.Add("Gave the Stratagem '" & stratagemName & "' to you.", 1, 0, 0, 0, 0, 0, False, False)
                    ExecHardcodedSet(33, stratagemFeatId, regimeId, 1, "", -1)
                    tempBoolean = True
                End If

                If tempBoolean Then
                    ' The point is kept for next turn when the branch did nothing, for instance
                    ' action 1 when the first-push roll fails, or action 3 when no leader's value
                    ' exceeds the relation.
                    regimedetailscorpactions -= 1
                End If

            End If

            ' Board seats are one plus the number of owned zones, at most 5, but never fewer than
            ' our board members. The report shows twice this value as total members, so 3 zones
            ' give 4 seats, reported as 8 members.
            regimedetailsmaxboard = 1 + corpZoneCount
            If regimedetailsmaxboard > 5 Then
                regimedetailsmaxboard = 5
            End If
            If regimedetailscorpboardmembers > regimedetailsmaxboard Then               'if more of our leaders than board seats, adjust to the bigger number
                regimedetailsmaxboard = regimedetailscorpboardmembers
            End If

            CEOName = game.Data.StringListObj(LeaderTable).GetData(0, regimedetailscorpleader, 4)
            CEOFirstName = game.Data.StringListObj(LeaderTable).GetData(0, regimedetailscorpleader, 3)

            Dim ZoneActivityTable As Integer
            Dim activityTextString As String

            ' Rows appended to this list have the layout regime, zone, text, "99", "0",
            ' "corp_control". All collected zone messages come first, then for each zone a control
            ' summary and, when a block is stored, a block notice.
            ZoneActivityTable = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))

            For sn = 0 To hostileZones.Counter
                zoneId = hostileZones.Data1(sn)
                activityTextString = hostileZones.Id(sn)
                game.Data.StringListObj(ZoneActivityTable).AddRowWithData(regimeId.ToString, zoneId.ToString, activityTextString, "99", "0", "corp_control", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Next

            For sn = 0 To game.Data.StringListObj(WorldsTable).Length
                starId = Val(game.Data.StringListObj(WorldsTable).Data(sn, 0))
                tempInt6 = Val(game.Data.StringListObj(WorldsTable).Data(sn, 8))
                'if that system belongs to the regime
                If tempInt6 = regimeId Then

                    zoneControl = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_control", 2))
                    zoneBlockGovenorControlId = Val(game.Data.StringListObj(CorporationActivityTable).GetData2(0, starId, 1, "corp_blockgovid", 2))
                    ' The cap comes from tempSimpleList6, which holds every owned zone, and shows
                    ' this turn's cap even after purchases raised control.
                    tempInt5 = tempSimpleList6.FindWeight(starId, -1, -1, -1, -1, -1)           'get max control level

                    activityTextString = "Current Zone Control is: " & zoneControl.ToString & "%. Max Control is: " & tempInt5.ToString & "%."

                    game.Data.StringListObj(ZoneActivityTable).AddRowWithData(regimeId.ToString, starId.ToString, activityTextString, "99", "0", "corp_control", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    ' The block notice follows what is stored now, so a block lifted this turn no
                    ' longer shows and one installed this turn does.
                    If zoneBlockGovenorControlId > 0 Then
                        ' add the governors block state
                        activityTextString = "Zone Governor is BLOCKING further acquisition."
                        game.Data.StringListObj(ZoneActivityTable).AddRowWithData(regimeId.ToString, starId.ToString, activityTextString, "99", "0", "corp_control", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                End If
            Next

            ' The text keeps the literal "<NATION>" token and the [[portrait::...]] tag unchanged
            ' and passes them to Helper_AddDetailedCustomReport.
            activityTextString = "The " & CEOName & " Corporation is active in your <NATION>. Your current relation level is " & regimedetailscorprelation.ToString & "." & vbCrLf
            activityTextString = activityTextString & "Average Corporate Zone Control is " & regimedetailscorpcontrol.ToString & "%." & vbCrLf
            activityTextString = activityTextString & vbCrLf

            ' The tax line uses the corp_tax rate loaded at the start of the turn and this turn's
            ' total paid.
            If regimedetailscorptax > 0 Or regimedetailscorptaxpaid > 0 Then
                activityTextString = activityTextString & "Start of turn tax level was " & regimedetailscorptax.ToString & "% and Corporation paid " & regimedetailscorptaxpaid.ToString & " Credits." & vbCrLf
                activityTextString = activityTextString & vbCrLf
            Else
                activityTextString = activityTextString & "Corporation profits are not being taxed." & vbCrLf
                activityTextString = activityTextString & vbCrLf
            End If

            activityTextString = activityTextString & "The CEO is " & CEOFirstName & " " & CEOName & ":" & vbCrLf
            activityTextString = activityTextString & "[[portrait::" & regimedetailscorpleader.ToString & ",100]]"

            activityTextString = activityTextString & "There are " & (regimedetailsmaxboard * 2).ToString & " members on the Board of Directors. Of these " & regimedetailscorpboardmembers.ToString & " are our Leaders. "
            If boardMemberList.Length > 0 Then
                activityTextString = activityTextString & "Our Board Members are: " & boardMemberList & "."
            End If

            If shareholderList.Length > 0 Then
                activityTextString = activityTextString & shareholderList
            End If

            If CFOlist.Length > 0 Then
                activityTextString = activityTextString & CFOlist
            End If

            activityTextString = activityTextString & vbCrLf
            activityTextString = activityTextString & vbCrLf
            activityTextString = activityTextString & "Capital: " & regimedetailscorpcapital.ToString & " Cr. (Reserves: " & regimedetailscorpcapitalreserve.ToString & ")." & vbCrLf
            activityTextString = activityTextString & "Capital gained from Zones: " & regimedetailscorpcapitalgain.ToString & "." & vbCrLf

            activityTextString = activityTextString & vbCrLf
            activityTextString = activityTextString & "Savy: " & regimedetailscorpsavy.ToString & ", Greed: " & regimedetailscorpgreed.ToString & ", Mind: " & regimedetailscorpmind.ToString & ", Fist: " & regimedetailscorpfist.ToString & "." & vbCrLf
            activityTextString = activityTextString & "Toughness: " & regimedetailscorptoughness.ToString & ", Enforcement: " & regimedetailscorpenforcement.ToString & "." & vbCrLf

            If tempString1List.Counter > -1 Then
                activityTextString = activityTextString & vbCrLf
                activityTextString = activityTextString & "Corporate activities and events:" & vbCrLf
                For sn = 0 To tempString1List.Counter
                    activityTextString = activityTextString & "• " & tempString1List.Id(sn) & vbCrLf
                Next
            End If

            Helper_AddDetailedCustomReport(CEOName & " Corporation", "", 1, regimeId, activityTextString)

        End If

        ' These caps run on every path, including initialization and wrap-up turns. Savy is not
        ' clamped here, and no rating has a lower bound.
        If regimedetailscorpgreed > 200 Then regimedetailscorpgreed = 200
        If regimedetailscorptoughness > 300 Then regimedetailscorptoughness = 300

        If regimedetailscorpmind > 200 Then regimedetailscorpmind = 200
        If regimedetailscorpfist > 200 Then regimedetailscorpfist = 200
        If regimedetailscorpenforcement > 200 Then regimedetailscorpenforcement = 200

        ' Credits include the taxes added during skimming and any change picked up after the
        ' spending helper.
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "credits", 2, regimedetailscredits, False)

        ' corp_maxBoard and corp_crimeMode are only written by this method, never read.
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_active", 2, regimedetailscorpactive, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_initialize", 2, regimedetailscorpinitialize, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_leader", 2, regimedetailscorpleader, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_wrapitup", 2, regimedetailscorpwrapitup, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_control", 2, regimedetailscorpcontrol, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_relation", 2, regimedetailscorprelation, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_meeting", 2, regimedetailscorpmeeting, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_actions", 2, regimedetailscorpactions, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_capital", 2, regimedetailscorpcapital, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_capitalReserve", 2, regimedetailscorpcapitalreserve, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_mind", 2, regimedetailscorpmind, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_fist", 2, regimedetailscorpfist, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_savy", 2, regimedetailscorpsavy, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_greed", 2, regimedetailscorpgreed, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_toughness", 2, regimedetailscorptoughness, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_enforcement", 2, regimedetailscorpenforcement, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_tax", 2, regimedetailscorptax, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_taxPaid", 2, regimedetailscorptaxpaid, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_capitalGain", 2, regimedetailscorpcapitalgain, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_boardMembers", 2, regimedetailscorpboardmembers, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_maxBoard", 2, regimedetailsmaxboard, True)
        game.Data.StringListObj(RegimeDetailsTable).SetData2(0, regimeId, 1, "corp_crimeMode", 2, regimedetailscrimemode, True)

    End Sub

End Class
