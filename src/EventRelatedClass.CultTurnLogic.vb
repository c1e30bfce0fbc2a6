' Runs one regime's turn of the cult simulation. Six cults each hold a follower percentage in
' every zone, stored in one zone list, while the regime's relation, strength and policy for each
' cult sit in a regime list. The method reads that regime state and, on first activation, seeds
' cults. It then makes ordered passes over the regime's zones: drift toward a computed natural
' level, removal of tiny followings, spread to neighbours, seeding of empty zones, national
' totals, leader recruitment and per-cult zone effects. Afterwards it awards bonus points, shifts
' relations by policy, grants stratagems, recalls unit feats, applies persecution, and writes
' reports and the updated state back. Each pass rereads zone data written by earlier passes, so
' their order decides what later passes see.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Per-regime values are read with GetData2(0, regimeId, 1, key, 2) on stringListId2 and
    ''' per-zone values with GetData2(0, z, 1, key, 2) on stringListId10. Zone rows belong to this
    ''' regime when column 8 of the zone list equals regimeId; leader rows belong to it when column
    ''' 5 of stringListId5 does.
    ''' </summary>
    Public Sub HardcodedLogic_Cult(ByVal regimeId As Integer)

        ' Prefixes passed to CheckStringlistID; together with the numeric argument they select
        ' which string list each lookup below resolves to.
        Dim sData As String = "SE_Data"
        Dim sData2 As String = "SE_Cult"

        Dim selectedRegimeID As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)


        ' Each line turns a CheckStringlistID result into an index into game.Data.StringListObj.
        ' Every later read and write goes through these indices, so changing one redirects a whole
        ' pass to a different table.
        Dim stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 143, 0, 0))
        Dim stringListId2 As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sData, 210, 0, 0))
        Dim stringListId3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 275, 0, 0))
        Dim stringListId5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 196, 0, 0))
        Dim stringListId7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 277, 0, 0))
        Dim stringListId6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 376, 0, 0))
        Dim stringListId4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 377, 0, 0))
        Dim stringListId8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 197, 0, 0))
        Dim stringListId9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 123, 0, 0))
        Dim zoneContingencyStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 306, 0, 0))
        Dim stringListId11 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 308, 0, 0))
        Dim stringListId12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 198, 0, 0))
        Dim stringListId10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 160, 0, 0))
        Dim stringListId13 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 298, 0, 0))
        Dim syndicStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 200, 0, 0))
        Dim stringListId14 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 202, 0, 0))
        ' The only lookup that uses the second prefix. The seeding step treats a value of 0 or
        ' less as having no contingency table and then accepts the first cult it draws.
        Dim ContingencyStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData2, 498, 0, 0))

        Dim totalPopAll As Integer = 0
        ' Stays -99 unless politics are enabled. The +500 Church weight in leader recruitment
        ' requires a positive id, so that bonus cannot apply while politics are off.
        Dim syndicFactionId As Integer = -99
        Dim loyaltyDecayPropSpeedLevel As Integer = 0
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            syndicFactionId = republicaObj.Helper_GetSyndicFactionID(regimeId)
            ' Read from the regime's 'compuLevel' entry. It later scales both the Church strength
            ' boost and the chance of setting 'cult3_meeting'. It stays 0 when politics are
            ' disabled, which switches the meeting chance off.
            loyaltyDecayPropSpeedLevel = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "compuLevel", 2))
        End If

        Dim extraReport As String = ""


        Dim sLoc As String
        Dim sLoc2 As String
        Dim sLoc3 As String
        Dim i As Integer
        Dim x As Integer
        Dim z As Integer
        Dim r As Integer
        Dim fid As Integer
        Dim fid2 As Integer
        Dim fid10 As Integer
        Dim selectedZoneID As Integer
        Dim franchiseZoneId As Integer
        Dim neighbourZoneID As Integer
        Dim leaderZoneID As Integer
        Dim leaderRegimeID As Integer
        Dim leaderRelation As Integer
        Dim leaderTraitValue As Integer
        Dim historicalUnitId As Integer
        Dim stratagemId As Integer
        Dim rre As Integer
        Dim rr As Integer


        Dim total As Integer
        Dim total2 As Integer
        Dim total3 As Integer
        Dim total4 As Integer
        Dim total5 As Integer
        Dim total6 As Integer
        Dim total7 As Integer
        Dim total8 As Integer
        Dim total9 As Integer
        Dim total11 As Integer
        Dim total13 As Integer
        Dim totalfollower As Integer
        Dim Col1 As SimpleStringList = New SimpleStringList
        Dim Col2 As SimpleStringList = New SimpleStringList
        Dim Col3 As SimpleStringList = New SimpleStringList

        Dim effectList As SimpleStringList = New SimpleStringList
        Dim faction_lost_supporter As SimpleStringList = New SimpleStringList
        Dim faction_gain_supporter As SimpleStringList = New SimpleStringList


        ' Display names indexed by cult number 1 to 6, matching the faction constants below; index
        ' 0 is left empty. The same numbering appears in the 'cultN_...' keys and in the 100300 +
        ' N membership codes.
        Dim factionN(6) As String
        factionN(1) = "Shadow Sect"
        factionN(2) = "Anima Circle"
        factionN(3) = "Church of Syndic"
        factionN(4) = "Apocrypha Order"
        factionN(5) = "Eternity Movement"
        factionN(6) = "Mystic Temple"
        Dim factionD(6) As Integer
        ' Policy labels indexed by the stored policy value 0 to 3, in the order of the Policy
        ' constants below. factionP(SFactionpermanent(n)) therefore gives the text shown in the
        ' national report.
        Dim factionP(4) As String
        factionP(1) = "No policy"
        factionP(0) = "Support policy"
        factionP(2) = "Suppress"
        factionP(3) = "Persecute"
        ' Cult numbers used as array indices throughout. The natural-level, recruitment,
        ' zone-effect and bonus steps all name cults through these constants.
        Dim factionS As Integer = 1
        Dim factionBS As Integer = 2
        Dim factionChurch As Integer = 3
        Dim factionApoc As Integer = 4
        Dim factionEternity As Integer = 5
        Dim factionMystic As Integer = 6


        ' Stored policy codes. Tests such as "<= PolicyNoPolicy" in the stratagem step depend on
        ' this order: Support 0 and No policy 1 qualify, Suppress and Persecute do not.
        Dim PolicySupport As Integer = 0
        Dim PolicyNoPolicy As Integer = 1
        Dim PolicySuppress As Integer = 2
        Dim PolicyPersecute As Integer = 3


        ' When this flag is positive, the seeding block below runs and the flag is saved back as 0
        ' at the end. In that case 'cult_active' is set to 1; otherwise both are saved back
        ' exactly as loaded.
        Dim cult_generate As Integer = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cult_initialize", 2))
        Dim cult_remain_active As Integer = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cult_active", 2))


        ' Per-cult arrays indexed 1 to 6, with index 0 unused. They hold relation, stored
        ' strength, stored policy, strength after policy and other modifiers, and the national
        ' follower percentage computed in pass 5.
        Dim SFactionr(6) As Integer
        Dim SFactionvalue(6) As Integer
        Dim SFactionpermanent(6) As Integer
        Dim SFactioneffective_strength(6) As Integer

        ' TotalCultFollower sums the national shares; cult_count and cult_averageRelation are
        ' filled in pass 5 and reported and saved at the end.
        Dim SFactionfollower(6) As Integer
        Dim TotalCultFollower As Integer = 0

        Dim cult_count As Integer = 0
        Dim cult_averageRelation As Integer = 0


        For i = 1 To 6

            ' Loads the saved relation, strength and policy for cult i. The national share starts
            ' at 0 and is rebuilt from zone data later, so the saved regime 'cultN_follower' entry
            ' is not read here.
            SFactionr(i) = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cult" & i.ToString & "_relation", 2))
            SFactionvalue(i) = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cult" & i.ToString & "_strength", 2))
            SFactionpermanent(i) = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cult" & i.ToString & "_policy", 2))
            SFactionfollower(i) = 0

            SFactioneffective_strength(i) = SFactionvalue(i)

            SFactioneffective_strength(i) = SFactionvalue(i)

            ' Effective strength scales the stored strength by policy: Support ×1.5 capped at 200,
            ' Suppress ×0.66, Persecute ×0.33, No policy unchanged. A stored 150 under Support
            ' gives 225, capped to 200; under Suppress it gives 99.
            If SFactionpermanent(i) = PolicySupport Then
                SFactioneffective_strength(i) = Math.Min(200, CInt(SFactionvalue(i) * 1.5))
            End If
            If SFactionpermanent(i) = PolicySuppress Then
                SFactioneffective_strength(i) = Math.Max(0, CInt(SFactionvalue(i) * 0.66))
            End If
            If SFactionpermanent(i) = PolicyPersecute Then
                SFactioneffective_strength(i) = Math.Max(0, CInt(SFactionvalue(i) * 0.33))
            End If

            ' This clamp runs after the multipliers. A stored code above 3 therefore gets no
            ' strength change here, but counts as Persecute in every later test and in the report
            ' label.
            If SFactionpermanent(i) > 3 Then
                SFactionpermanent(i) = 3
            End If


            'COMPUTING LEVEL STRENGTHENS AFFLUENT BACKSTREET SYNDICATES
            If i = factionChurch AndAlso game.EventRelatedObj.Helper_PolticsEnabled() Then
                ' The syndicate faction is looked up for the regime at game.Data.Turn rather than
                ' for regimeId; its column 11 gives the base value. Each loyalty level adds 10,
                ' then strength is multiplied by 1 + value × 4 / 100. A base of 5 at level 1 gives
                ' 15 and a factor of 1.6, so 100 becomes 160. Unlike the Support multiplier, this
                ' result is not capped at 200.
                Dim syndicFactionId2 As Integer = republicaObj.Helper_GetSyndicFactionID(game.Data.RegimeObj(game.Data.Turn).id)
                If syndicFactionId2 > 0 Then
                    Dim compuL As Integer = Val(game.Data.StringListObj(syndicStringListID).GetData(0, syndicFactionId2, 11))
                    If loyaltyDecayPropSpeedLevel > 0 Then
                        compuL = compuL + (10 * loyaltyDecayPropSpeedLevel)
                    End If
                    SFactioneffective_strength(i) = Math.Max(0, CInt(SFactioneffective_strength(i) * (1 + compuL / 100 * 4)))
                End If
            End If


        Next


        ' First activation. Clears the initialize flag, marks cults active, seeds one cult into
        ' each eligible zone, then rolls fresh relation and strength for all six cults with no
        ' policy.
        If cult_generate > 0 Then
            cult_generate = 0
            cult_remain_active = 1


            Dim player_home(6) As Integer

            ' Zone-list rows: column 0 is the zone id, column 8 the owning regime, and column 9 a
            ' key that zoneContingencyStringListID maps to the row used in the contingency check.
            For fid = 0 To game.Data.StringListObj(stringListId9).Length
                selectedZoneID = Val(game.Data.StringListObj(stringListId9).Data(fid, 0))
                i = Val(game.Data.StringListObj(stringListId9).Data(fid, 8))
                x = Val(game.Data.StringListObj(stringListId9).Data(fid, 9))
                Dim unitZoneID As Integer = Val(game.Data.StringListObj(zoneContingencyStringListID).GetData(0, x, 1))
                r = game.HandyFunctionsObj.GetRegimeByID(i)
                Dim factionCanHost As Boolean = False
                ' Zones of this regime always host a cult. Other owners' zones host only on round
                ' 1, turn 2, and only in two cases: the owner's creation code is 1 and the owner
                ' regime is AI, or the code is 2 and the family slot's 'nonHuman' value is below
                ' 1.
                If i = regimeId Then
                    factionCanHost = True
                ElseIf game.Data.Round = 1 And game.Data.Turn = 2 Then
                    ' Column 1 of stringListId, keyed by the owner id, holds the creation code;
                    ' column 2 holds a family slot in stringListId11. Codes other than 1 and 2
                    ' leave the zone unseeded.
                    Dim factionCreationCode As Integer = Val(game.Data.StringListObj(stringListId).GetData(0, i, 1))
                    Dim baroniaFamilystringlistslotID As Integer = Val(game.Data.StringListObj(stringListId).GetData(0, i, 2))

                    If factionCreationCode = 1 Then
                        r = game.HandyFunctionsObj.GetRegimeByID(i)
                        If game.Data.RegimeObj(r).AI = True Then
                            factionCanHost = True
                        End If
                    ElseIf factionCreationCode = 2 And baroniaFamilystringlistslotID > 0 Then
                        Dim baroniaIsNonHuman As Integer = Val(game.Data.StringListObj(stringListId11).GetData2(0, baroniaFamilystringlistslotID, 1, "nonHuman", 2))
                        If baroniaIsNonHuman < 1 Then
                            factionCanHost = True
                        End If
                    End If
                End If

                If factionCanHost = True Then
                    Dim x2(6) As Integer


                    ' Seeded with owner id × GameID, so every zone of one owner draws the same
                    ' sequence of candidate cults within a game. Zones differ only where their
                    ' contingency rows reject different candidates. Next(1, 7) yields cult numbers
                    ' 1 to 6.
                    Dim myrandom As Random = New Random(i * game.Data.GameID)
                    For fid2 = 1 To 6
                        x2(fid2) = 0
                    Next
                    Dim stop1percent As Boolean = False
                    Dim chosen_cult As Integer
                    Dim lcv As Integer = 0
                    ' Draws until the contingency row for this zone has a positive value in column
                    ' 1 + cult, so columns 2 to 7 stand for cults 1 to 6. After 20 draws the last
                    ' cult drawn is kept even if rejected, which bounds the loop.
                    While stop1percent = False
                        chosen_cult = myrandom.Next(1, 7)
                        lcv = lcv + 1
                        If ContingencyStringListID > 0 Then
                            Dim contingenciesValueFaction As Integer = Val(game.Data.StringListObj(ContingencyStringListID).GetData(0, unitZoneID, 1 + chosen_cult))
                            If contingenciesValueFaction > 0 Then
                                stop1percent = True
                            End If
                        Else
                            stop1percent = True
                        End If
                        If lcv > 19 Then stop1percent = True
                    End While


                    ' The starting share is 8 plus a RandyNumber roll, and AI owners get a second
                    ' roll on top. For example, rolls of 3 and 10 give 11 and then 21 percent.
                    x2(chosen_cult) = 8 + RandyNumber.Next(1, 5)

                    If game.Data.RegimeObj(r).AI = True Then
                        x2(chosen_cult) += RandyNumber.Next(1, 30)
                    End If

                    player_home(chosen_cult) = 1

                    ' Writes all six follower keys, so cults other than the chosen one are reset
                    ' to 0 in this zone. The chosen share is then stored as the zone's
                    ' 'cult_follower' total.
                    For fid2 = 1 To 6
                        game.Data.StringListObj(stringListId10).SetData2(0, selectedZoneID, 1, "cult" & fid2.ToString & "_follower", 2, x2(fid2), True)

                    Next


                    game.Data.StringListObj(stringListId10).SetData2(0, selectedZoneID, 1, "cult_follower", 2, x2(chosen_cult), True)


                End If


            Next


            ' Replaces the values loaded at the top of the method. Effective strength here is the
            ' raw rolled strength, without the policy or Church adjustments from the first loop.
            For fid2 = 1 To 6
                SFactionr(fid2) = 45 + RandyNumber.Next(1, 10)
                SFactionvalue(fid2) = 75 + RandyNumber.Next(1, 50)
                SFactioneffective_strength(fid2) = SFactionvalue(fid2)
                SFactionpermanent(fid2) = PolicyNoPolicy

            Next


        End If

        ' The chance of setting the 'cult3_meeting' entry is policy code × loyalty level × 20
        ' percent, so Support (code 0) never triggers it. Suppress (2) at level 1 gives 40. This
        ' method only raises the entry to 1, never lowers it.
        If game.EventRelatedObj.Helper_PolticsEnabled() AndAlso loyaltyDecayPropSpeedLevel > 0 AndAlso SFactionpermanent(factionChurch) > 0 Then

            total = SFactionpermanent(factionChurch) * loyaltyDecayPropSpeedLevel * 20

            If RandyNumber.Next(1, 101) < total Then
                Dim compuLevel As Integer = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cult3_meeting", 2))
                If compuLevel < 1 Then
                    game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult3_meeting", 2, "1", True)
                End If
            End If
        End If


        ' Pass 1. For each zone of this regime, builds a weight per cult from zone and regime
        ' conditions, turns the weights into a "natural level" percentage, and moves each present
        ' cult a tenth of the way toward it. Cults with 0 followers are never raised here; they
        ' enter zones only through the spread and new-cult passes.
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))

            If i = regimeId Then

                ' Entries are added under the cult number, with several AddWeight calls per cult.
                ' Later steps find a cult's entry with FindNr and read the cult number back with
                ' Id.
                Dim SWeightSet As SimpleList = New SimpleList

                Dim SFollower(6) As Integer
                For fid = 1 To 6
                    SFollower(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                Next

                x = 0

                ' Shadow Sect weights. Unrest and danger each add at least 50 once positive:
                ' unrest 20 adds 50, unrest 70 adds 70. Half the regime casualties rating adds up
                ' to 50 more.
                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "unrest", 2))

                If total > 0 Then
                    x = Math.Max(50, total)
                End If

                SWeightSet.AddWeight(factionS, x, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "danger", 2))

                If total > 0 Then
                    x = Math.Max(50, total)
                End If

                SWeightSet.AddWeight(factionS, x, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "casualtiesRating", 2))
                x = Math.Min(50, CInt(total / 2))

                SWeightSet.AddWeight(factionS, x, 0, 0, 0, 0, 0, True, False, False)

                Dim pop_happ As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "popHapiness", 2))
                Dim worker_happ As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "workerHapiness", 2))
                Dim pop As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "pop", 2))
                Dim worker As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "worker", 2))
                ' Anima Circle weight: population-weighted happiness minus 50, halved. Pop 30 at
                ' 60 and workers 10 at 40 average 55, which gives 5, then 2.5. That stores as 2,
                ' because Double-to-Integer conversion rounds half to even.
                total = ((pop_happ * pop) + (worker_happ * worker)) / (pop + worker)
                total = Math.Max(0, total - 50)
                x = total / 2

                SWeightSet.AddWeight(factionBS, x, 0, 0, 0, 0, 0, True, False, False)

                ' Half the regime 'word' rating also feeds the Anima Circle, capped at 50.
                total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "word", 2))
                x = Math.Min(50, CInt(total / 2))

                SWeightSet.AddWeight(factionBS, x, 0, 0, 0, 0, 0, True, False, False)

                pop = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "pop", 2))
                worker = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "worker", 2))
                ' Church weight is the worker share of the zone in percent: 10 workers out of 40
                ' total gives 25. Half the expanse rating is added, capped at 50.
                total = (100 * worker) / (pop + worker)

                SWeightSet.AddWeight(factionChurch, total, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "expanseRating", 2))
                x = Math.Min(50, CInt(total / 2))

                SWeightSet.AddWeight(factionChurch, x, 0, 0, 0, 0, 0, True, False, False)

                pop_happ = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "popHapiness", 2))
                worker_happ = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "workerHapiness", 2))
                pop = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "pop", 2))
                worker = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "worker", 2))
                ' Apocrypha uses the same happiness average inverted: an average of 55 gives (100
                ' - 55) / 2 = 22.5, stored as 22. Victory percentage and crime level are added
                ' unscaled.
                total = ((pop_happ * pop) + (worker_happ * worker)) / (pop + worker)
                total = 100 - total
                x = total / 2

                SWeightSet.AddWeight(factionApoc, x, 0, 0, 0, 0, 0, True, False, False)

                total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "victoryPercentage", 2))

                SWeightSet.AddWeight(factionApoc, total, 0, 0, 0, 0, 0, True, False, False)

                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "syndicate_CrimeLevel", 2))

                SWeightSet.AddWeight(factionApoc, total, 0, 0, 0, 0, 0, True, False, False)

                ' Eternity Movement weights favour calm zones. Unrest, danger, fear and crime each
                ' add (30 - 3 × value) × 0.66, but only while the value is below 10: unrest 4
                ' gives 18, then 11.88, stored as 12. Values of 10 or more add 0. A low casualties
                ' rating adds (100 - rating) / 4.
                x = 0

                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "unrest", 2))
                If total < 10 Then
                    x = 30 - (total * 3)
                End If
                x = x * 0.66

                SWeightSet.AddWeight(factionEternity, x, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "danger", 2))
                If total < 10 Then
                    x = 30 - (total * 3)
                End If
                x = x * 0.66

                SWeightSet.AddWeight(factionEternity, x, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "fear", 2))
                If total < 10 Then
                    x = 30 - (total * 3)
                End If
                x = x * 0.66

                SWeightSet.AddWeight(factionEternity, x, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "syndicate_CrimeLevel", 2))
                If total < 10 Then
                    x = 30 - (total * 3)
                End If
                x = x * 0.66

                SWeightSet.AddWeight(factionEternity, x, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "casualtiesRating", 2))
                x = 100 - total
                x = x / 4

                SWeightSet.AddWeight(factionEternity, x, 0, 0, 0, 0, 0, True, False, False)


                ' Mystic Temple weight falls as the worker salary pulls ahead of the private
                ' salary. A gap under 2, or no worker salary at all, adds 60. Each further 2
                ' points of gap drops it by 10, down to 5 at a gap of 12 or more. Worker salary 5
                ' against private 2 is a gap of 3 and adds 50.
                Dim PrivateSalary As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "privateSalary", 2))
                Dim WorkerSalary As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "workerSalaryGiven", 2))
                Dim total_value As Integer = WorkerSalary - PrivateSalary
                If total_value < 2 Or WorkerSalary < 1 Then
                    SWeightSet.AddWeight(factionMystic, 60, 0, 0, 0, 0, 0, True, False, False)
                ElseIf total_value < 4 Then
                    SWeightSet.AddWeight(factionMystic, 50, 0, 0, 0, 0, 0, True, False, False)
                ElseIf total_value < 6 Then
                    SWeightSet.AddWeight(factionMystic, 40, 0, 0, 0, 0, 0, True, False, False)
                ElseIf total_value < 8 Then
                    SWeightSet.AddWeight(factionMystic, 30, 0, 0, 0, 0, 0, True, False, False)
                ElseIf total_value < 10 Then
                    SWeightSet.AddWeight(factionMystic, 20, 0, 0, 0, 0, 0, True, False, False)
                ElseIf total_value < 12 Then
                    SWeightSet.AddWeight(factionMystic, 10, 0, 0, 0, 0, 0, True, False, False)
                Else
                    SWeightSet.AddWeight(factionMystic, 5, 0, 0, 0, 0, 0, True, False, False)
                End If

                x = 0

                ' Corporate control adds to the Mystic weight unscaled; half the regime culture
                ' rating adds up to 50 more.
                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "corporate_control", 2))
                SWeightSet.AddWeight(factionMystic, total, 0, 0, 0, 0, 0, True, False, False)

                x = 0

                total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cultureRating", 2))
                x = Math.Min(50, CInt(total / 2))

                SWeightSet.AddWeight(factionMystic, x, 0, 0, 0, 0, 0, True, False, False)


                ' For each cult, a present cult's weight is scaled by effective strength as a
                ' percentage; an absent cult's weight is halved. Both then gain a fifth of
                ' effective strength. Weight 60 with strength 150 gives 90 + 30 = 120 if present,
                ' or 30 + 30 = 60 if absent. total_loyalty sums these adjusted weights.
                Dim weight As Integer = 0
                Dim highestWeight As Integer = 0
                Dim total_loyalty As Integer = 0

                For fid = 1 To 6
                    highestWeight = SWeightSet.FindNr(fid, -1, -1, -1, -1, -1)
                    If highestWeight > -1 AndAlso SFollower(SWeightSet.Id(highestWeight)) > 0 Then


                        SWeightSet.Weight(highestWeight) = CInt(SWeightSet.Weight(highestWeight) * SFactioneffective_strength(SWeightSet.Id(highestWeight)) / 100)
                    End If
                    ' Absent cults keep part of their weight, so they still count in total_loyalty
                    ' and lower the natural levels of the cults that are present.
                    If SFollower(SWeightSet.Id(highestWeight)) < 1 Then
                        SWeightSet.Weight(highestWeight) = SWeightSet.Weight(highestWeight) / 2
                    End If
                    SWeightSet.Weight(highestWeight) = SWeightSet.Weight(highestWeight) + CInt(SFactioneffective_strength(SWeightSet.Id(highestWeight)) / 5)
                    total_loyalty = total_loyalty + SWeightSet.Weight(highestWeight)
                Next


                ' Cults the zone's leader belongs to are recorded as rows (zone, 100300 + cult) in
                ' stringListId6 by the recruitment pass; those cults get weight × 2 + 25. This
                ' happens after total_loyalty is summed, so the boost is not diluted by the
                ' normalisation below.
                Dim zone_contingencies_flag As Integer = Val(game.Data.StringListObj(stringListId5).GetData2(6, 10, 7, z, 0))
                If zone_contingencies_flag > -1 Then
                    For fid = 1 To 6
                        highestWeight = game.Data.StringListObj(stringListId6).FindRow2(0, z, 1, 100300 + fid)
                        If highestWeight > -1 Then

                            highestWeight = SWeightSet.FindNr(fid, -1, -1, -1, -1, -1)
                            SWeightSet.Weight(highestWeight) = SWeightSet.Weight(highestWeight) * 2 + 25
                        End If
                    Next
                End If

                ' Scales the weights so that the pre-boost total maps to 100, then caps each at
                ' 100. With total_loyalty 250 the factor is 0.4, so a weight of 80 becomes a
                ' natural level of 32.
                Dim multiplicator As Single = 100 / total_loyalty

                For fid = 0 To SWeightSet.Counter
                    SWeightSet.Weight(fid) = CInt(SWeightSet.Weight(fid) * multiplicator)
                    If SWeightSet.Weight(fid) > 100 Then SWeightSet.Weight(fid) = 100

                Next
                ' Each present cult moves a tenth of the gap toward its natural level, by at least
                ' 1 point. A share of 40 with level 32 drops by CInt(0.8) = 1 to 39; a share of 10
                ' with level 32 rises by 2 to 12. Decreases stop once the share is 2 or less.
                For fid = 0 To SWeightSet.Counter
                    highestWeight = SWeightSet.Id(fid)

                    If SFollower(highestWeight) > 0 Then

                        If SFollower(highestWeight) > SWeightSet.Weight(fid) And SFollower(highestWeight) > 2 Then

                            total = SFollower(highestWeight) - SWeightSet.Weight(fid)
                            total = Math.Max(1, CInt(total / 10))
                            SFollower(highestWeight) = SFollower(highestWeight) - total

                            game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult" & highestWeight.ToString & "_follower", 2, SFollower(highestWeight), True)

                            If total > 0 Then
                                ' Col1 entries carry the zone id as Data1, which is how the report
                                ' step later picks out each zone's lines.
                                Col1.Add(factionN(highestWeight) & " lost -" & total.ToString & "% followers. (natural level=" & SWeightSet.Weight(fid).ToString & "%)", 1, z, 0, 0, 0, 0, False, False)

                            End If
                        End If


                        If SFollower(highestWeight) < SWeightSet.Weight(fid) Then

                            total = SWeightSet.Weight(fid) - SFollower(highestWeight)
                            total = Math.Max(1, CInt(total / 10))
                            SFollower(highestWeight) = SFollower(highestWeight) + total

                            game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult" & highestWeight.ToString & "_follower", 2, SFollower(highestWeight), True)

                            If total > 0 Then
                                Col1.Add(factionN(highestWeight) & " gained +" & total.ToString & "% followers. (natural level=" & SWeightSet.Weight(fid).ToString & "%)", 1, z, 0, 0, 0, 0, False, False)
                            End If
                        End If
                    End If
                Next


                ' Writes all six shares again after the per-cult updates; values already written
                ' above are rewritten unchanged.
                For fid = 1 To 6
                    game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2, SFollower(fid), True)
                Next
            End If
        Next

        ' Pass 2. Any share from 1 to 4 percent is removed entirely, so a cult needs at least 5
        ' percent of a zone to survive the turn.
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))

            If i = regimeId Then
                Dim SFollower2(6) As Integer

                For fid = 1 To 6
                    SFollower2(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                    If SFollower2(fid) > 0 And SFollower2(fid) < 5 Then
                        Col1.Add(factionN(fid) & " has dissapeared from Zone due to lack of support.", 1, z, 0, 0, 0, 0, False, False)

                        SFollower2(fid) = 0
                        game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2, SFollower2(fid), True)
                    End If
                Next
            End If
        Next

        ' Pass 3. The zone's largest cult may spread to each neighbouring zone of the same regime.
        ' After ReverseSort, entry 0 is taken as the largest cult; zones whose largest share is 0
        ' are skipped.
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))

            If i = regimeId Then
                Dim SFollower3(6) As Integer
                Dim SWeightSet As SimpleList = New SimpleList

                For fid = 1 To 6
                    SFollower3(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                    SWeightSet.AddWeight(fid, SFollower3(fid), 0, 0, 0, 0, 0, True, False, False)
                Next
                SWeightSet.ReverseSort()
                ' highfollower is the source zone's top share; the spread test compares it with
                ' the neighbour's weakest share.
                Dim highfollower As Integer = SWeightSet.Weight(0)

                If highfollower > 0 Then
                    Dim Zonepool As SimpleList

                    ' With the navy helper enabled, overseas zones join the neighbour pool. Pool
                    ' Ids are row indices into the zone list, not zone ids, and are translated
                    ' through columns 0 and 8.
                    If game.EventRelatedObj.Helper_NavyEnabled() Then
                        Zonepool = helper_GetZoneNeighbourSlotsAndOverseas(z)
                    Else
                        Zonepool = helper_GetZoneNeighbourSlots(z)
                    End If

                    Dim laux1 As Boolean
                    Dim laux2 As Boolean


                    For franchiseZoneId = 0 To Zonepool.Counter


                        laux1 = False
                        laux2 = False

                        neighbourZoneID = Val(game.Data.StringListObj(stringListId9).Data(Zonepool.Id(franchiseZoneId), 0))
                        i = Val(game.Data.StringListObj(stringListId9).Data(Zonepool.Id(franchiseZoneId), 8))

                        ' Collects the neighbour's present cults, counting them and noting whether
                        ' the spreading cult is already there. After Sort, entry 0 is taken as the
                        ' neighbour's weakest present cult.
                        If i = regimeId Then
                            Dim SFollower7(6) As Integer
                            Dim SWeightSet2 As SimpleList = New SimpleList
                            Dim neighbourCultCount As Integer = 0
                            For fid = 1 To 6
                                SFollower7(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, neighbourZoneID, 1, "cult" & fid.ToString & "_follower", 2))
                                If SFollower7(fid) > 0 Then
                                    If fid = SWeightSet.Id(0) Then
                                        laux2 = True
                                    End If
                                    SWeightSet2.AddWeight(fid, SFollower7(fid), 0, 0, 0, 0, 0, True, False, False)

                                    neighbourCultCount = neighbourCultCount + 1
                                End If
                            Next
                            SWeightSet2.Sort()
                            Dim lowfollower As Integer = SWeightSet2.Weight(0)

                            ' Spread is allowed when the source's top share exceeds half the
                            ' neighbour's weakest share, or when the neighbour has fewer than two
                            ' cults. A top share of 20 against a weakest of 30 passes (20 > 15);
                            ' against a weakest of 50 it fails, unless that neighbour holds a
                            ' single cult.
                            If highfollower > CInt(lowfollower / 2) Or neighbourCultCount < 2 Then
                                laux1 = True
                            End If

                            ' A cult already present in the neighbour is left alone. Otherwise it
                            ' gets a fresh share from RandyNumber.Next(7, 11), and if the
                            ' neighbour held two or more cults, the weakest is set to 0. Writes go
                            ' straight to the zone list, so zones visited later in this loop
                            ' already see the new cult and can pass it on.
                            If laux1 = True And laux2 = False Then
                                total = RandyNumber.Next(7, 11)
                                Col1.Add(factionN(SWeightSet.Id(0)) & " has spread to Zone from neighbour Zone.", 1, neighbourZoneID, 0, 0, 0, 0, True, False)

                                game.Data.StringListObj(stringListId10).SetData2(0, neighbourZoneID, 1, "cult" & SWeightSet.Id(0).ToString & "_follower", 2, total, False)

                                If neighbourCultCount >= 2 And lowfollower > 0 Then
                                    Col1.Add(factionN(SWeightSet2.Id(0)) & " has been replaced by " & factionN(SWeightSet.Id(0)) & ".", 1, neighbourZoneID, 0, 0, 0, 0, True, False)
                                    game.Data.StringListObj(stringListId10).SetData2(0, neighbourZoneID, 1, "cult" & SWeightSet2.Id(0).ToString & "_follower", 2, 0, False)
                                End If
                            End If
                        End If
                    Next
                End If

            End If
        Next

        ' Pass 4. A zone of this regime with no cult at all gets one random cult at 6 plus a small
        ' roll. No share is positive in such a zone, so the first draw in the While loop is
        ' accepted.
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))

            If i = regimeId Then
                Dim SFollower4(6) As Integer
                Dim activeCults As Integer = 0

                For fid = 1 To 6
                    SFollower4(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                    If SFollower4(fid) > 0 Then
                        activeCults = activeCults + 1
                    End If
                Next
                If activeCults < 1 Then

                    total = RandyNumber.Next(1, 7)
                    While SFollower4(total) > 0
                        total = RandyNumber.Next(1, 7)
                    End While

                    SFollower4(total) = 6 + RandyNumber.Next(2, 4)
                    game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult" & total.ToString & "_follower", 2, SFollower4(total), False)
                    Col1.Add(factionN(total) & " has appeared in Zone as a new Cult.", 1, z, 0, 0, 0, 0, False, False)

                End If
            End If
        Next

        ' Aggregation buffers indexed by cult: CultFollowerWeakList holds share × zone population,
        ' CultFollowerWeakList2 the summed absolute follower counts, and ncreg the number of zones
        ' each cult is present in.
        Dim CultFollowerWeakList As SimpleList = New SimpleList

        Dim ncreg(6) As Integer

        Dim CultFollowerWeakList2(6) As Integer


        ' Pass 5. Recomputes each zone's 'cult_follower' as the sum of its six shares, and
        ' accumulates the regime's total pop plus workers in totalPopAll.
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))
            If i = regimeId Then
                Dim SFollower5(6) As Integer

                Dim pop_ As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "pop", 2))
                Dim worker_ As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "worker", 2))

                Dim total10 As Integer = pop_ + worker_
                Dim zoneFollowerSum As Integer = 0
                totalPopAll += total10

                For fid = 1 To 6
                    SFollower5(fid) = 0
                    SFollower5(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                    If SFollower5(fid) > 0 Then

                        ' Weighting by population makes large zones count more toward the national
                        ' share than small ones.
                        CultFollowerWeakList.AddWeight(fid, SFollower5(fid) * total10, 0, 0, 0, 0, 0, True, False, False)


                        ' Absolute followers in the same units as pop and worker: 20 percent of a
                        ' zone with 40 gives 8. These totals later size the stratagem rolls.
                        CultFollowerWeakList2(fid) = CultFollowerWeakList2(fid) + CInt(SFollower5(fid) / 100 * total10)
                        ncreg(fid) = ncreg(fid) + 1
                        zoneFollowerSum = zoneFollowerSum + SFollower5(fid)
                    End If
                Next

                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult_follower", 2, zoneFollowerSum, True)

            End If
        Next


        total = 0
        totalfollower = 0

        ' A cult's national share is its share × population entries divided by the regime's total
        ' population. A single zone of 40 at 20 percent against a total of 100 gives 800 / 100 = 8
        ' percent. cult_count counts cults present in at least one zone.
        For fid = 1 To 6
            If ncreg(fid) > 0 Then
                cult_count = cult_count + 1
                ' If totalPopAll is 0 the shares stay 0, but a cult present in some zone still
                ' counts toward cult_count.
                If totalPopAll > 0 Then
                    SFactionfollower(fid) = CultFollowerWeakList.FindWeight(fid, -1, -1, -1, -1, -1) / totalPopAll
                End If

                TotalCultFollower = TotalCultFollower + SFactionfollower(fid)

                If SFactionfollower(fid) > 0 Then
                    total = total + SFactionfollower(fid)
                    totalfollower = totalfollower + (SFactionr(fid) * SFactionfollower(fid))
                End If
            End If
        Next

        ' Follower-weighted relation. Cult A at 10 percent with relation 60 and cult B at 30
        ' percent with relation 40 give (600 + 1200) / 40 = 45.
        If total > 0 Then
            cult_averageRelation = totalfollower / total
        End If


        Dim keyLeaderList As SimpleList
        keyLeaderList = New SimpleList

        ' Pass 6. Leaders of this regime whose column 6 is 1 to 10, but not 8, may join a cult.
        ' Column 0 gives the leader's zone, which keys both the trait rows and the membership
        ' rows.
        For fid = 0 To game.Data.StringListObj(stringListId5).Length

            z = Val(game.Data.StringListObj(stringListId5).Data(fid, 0))
            x = Val(game.Data.StringListObj(stringListId5).Data(fid, 5))
            If x = regimeId Then
                total = Val(game.Data.StringListObj(stringListId5).Data(fid, 6))
                total2 = Val(game.Data.StringListObj(stringListId5).Data(fid, 7))
                If total <= 10 And total > 0 And total <> 8 Then
                    Dim introduceNewKeyLeader As Boolean = False


                    ' A leader whose zone already has a (zone, 100301..100306) row counts as a
                    ' member and is skipped for recruitment.
                    For fid10 = 0 To game.Data.StringListObj(stringListId6).Length
                        selectedZoneID = Val(game.Data.StringListObj(stringListId6).Data(fid10, 0))
                        If selectedZoneID = z Then

                            total4 = Val(game.Data.StringListObj(stringListId6).Data(fid10, 1))
                            If total4 >= 100301 And total4 <= 100306 Then

                                introduceNewKeyLeader = True

                                keyLeaderList.Add(z, total4 - 100300, 0, 0, 0, 0, 0, True, False)

                            End If
                        End If
                    Next

                    If introduceNewKeyLeader = False Then
                        ' Leader columns 13 and 45 to 49 feed the appeal weights below; column 13
                        ' is compared with the regime's syndicate faction id.
                        total4 = Val(game.Data.StringListObj(stringListId5).Data(fid, 13))
                        total13 = Val(game.Data.StringListObj(stringListId5).Data(fid, 45))
                        total5 = Val(game.Data.StringListObj(stringListId5).Data(fid, 46))
                        total6 = Val(game.Data.StringListObj(stringListId5).Data(fid, 47))
                        total7 = Val(game.Data.StringListObj(stringListId5).Data(fid, 48))
                        total8 = Val(game.Data.StringListObj(stringListId5).Data(fid, 49))


                        Dim SLeaderTraitis As SimpleStringList = New SimpleStringList
                        ' Trait rows for this zone give signed weights. A level of 3 or less maps
                        ' to level - 4 (1 gives -3, 3 gives -1); a level above 3 maps to level - 3
                        ' (4 gives 1, 5 gives 2). FindWeightById later reads these by trait name.
                        For fid2 = 0 To game.Data.StringListObj(stringListId8).Length
                            selectedZoneID = Val(game.Data.StringListObj(stringListId8).Data(fid2, 0))
                            If selectedZoneID = z Then
                                sLoc = game.Data.StringListObj(stringListId8).Data(fid2, 1)
                                total2 = Val(game.Data.StringListObj(stringListId8).Data(fid2, 2))
                                If total2 <= 3 Then

                                    SLeaderTraitis.AddWeight(sLoc, -4 + total2, 0, 0, 0, 0, 0, True, False)
                                ElseIf total2 > 3 Then

                                    SLeaderTraitis.AddWeight(sLoc, total2 - 3, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next

                        Dim SLeaderList As SimpleList = New SimpleList
                        Dim SFollower6(6) As Integer

                        For fid2 = 1 To 6
                            SFollower6(fid2) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid2.ToString & "_follower", 2))
                        Next


                        total2 = 0
                        total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "casualtiesRating", 2))
                        total2 = Math.Min(50, CInt(total / 2))
                        SLeaderList.AddWeight(factionS, total2, 0, 0, 0, 0, 0, True, False, False)


                        ' Each cult gets three weights: a regime rating, the sum of two named
                        ' traits × 33, and a leader column above 50, doubled. Column 49 at 80 adds
                        ' (80 - 50) × 2 = 60 to the Shadow Sect. The Anima Circle uses 100 -
                        ' column 49, so the same leader adds 0 there.
                        total2 = SLeaderTraitis.FindWeightById("fist") + SLeaderTraitis.FindWeightById("autocracy")
                        total2 = total2 * 33
                        SLeaderList.AddWeight(factionS, total2, 0, 0, 0, 0, 0, True, False, False)


                        total2 = total8
                        total2 = Math.Max(0, total2 - 50) * 2
                        SLeaderList.AddWeight(factionS, total2, 0, 0, 0, 0, 0, True, False, False)

                        total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "word", 2))
                        total2 = Math.Min(50, CInt(total / 2))
                        SLeaderList.AddWeight(factionBS, total2, 0, 0, 0, 0, 0, True, False, False)

                        total2 = SLeaderTraitis.FindWeightById("heart") + SLeaderTraitis.FindWeightById("democracy")
                        total2 = total2 * 33
                        SLeaderList.AddWeight(factionBS, total2, 0, 0, 0, 0, 0, True, False, False)


                        total2 = 100 - total8
                        total2 = Math.Max(0, total2 - 50) * 2
                        SLeaderList.AddWeight(factionBS, total2, 0, 0, 0, 0, 0, True, False, False)


                        total2 = 0
                        total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "expanseRating", 2))
                        total2 = Math.Min(50, CInt(total / 2))
                        SLeaderList.AddWeight(factionChurch, total2, 0, 0, 0, 0, 0, True, False, False)

                        total2 = SLeaderTraitis.FindWeightById("democracy") + SLeaderTraitis.FindWeightById("government")
                        total2 = total2 * 33
                        SLeaderList.AddWeight(factionChurch, total2, 0, 0, 0, 0, 0, True, False, False)


                        total2 = total5
                        total2 = Math.Max(0, total2 - 50) * 2
                        SLeaderList.AddWeight(factionChurch, total2, 0, 0, 0, 0, 0, True, False, False)

                        ' A leader whose column 13 equals the regime's syndicate faction id gets a
                        ' flat 500 toward the Church.
                        If syndicFactionId > 0 AndAlso total4 = syndicFactionId Then
                            total2 = 500
                            SLeaderList.AddWeight(factionChurch, total2, 0, 0, 0, 0, 0, True, False, False)
                        End If

                        total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "victoryPercentage", 2))

                        SLeaderList.AddWeight(factionApoc, total, 0, 0, 0, 0, 0, True, False, False)

                        total2 = SLeaderTraitis.FindWeightById("autocracy") + SLeaderTraitis.FindWeightById("enforcement")
                        total2 = total2 * 33
                        SLeaderList.AddWeight(factionApoc, total2, 0, 0, 0, 0, 0, True, False, False)

                        total2 = total7
                        total2 = Math.Max(0, total2 - 50) * 2
                        SLeaderList.AddWeight(factionApoc, total2, 0, 0, 0, 0, 0, True, False, False)

                        total2 = 0
                        total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "casualtiesRating", 2))
                        total2 = 100 - total
                        total2 = total2 / 2
                        SLeaderList.AddWeight(factionEternity, total2, 0, 0, 0, 0, 0, True, False, False)

                        total2 = SLeaderTraitis.FindWeightById("mind") + SLeaderTraitis.FindWeightById("meritocracy")
                        total2 = total2 * 33
                        SLeaderList.AddWeight(factionEternity, total2, 0, 0, 0, 0, 0, True, False, False)

                        total2 = 100 - total13
                        total2 = Math.Max(0, total2 - 50) * 2
                        SLeaderList.AddWeight(factionEternity, total2, 0, 0, 0, 0, 0, True, False, False)


                        total2 = 0
                        total = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "cultureRating", 2))
                        total2 = Math.Min(50, CInt(total / 2))
                        SLeaderList.AddWeight(factionMystic, total2, 0, 0, 0, 0, 0, True, False, False)


                        total2 = SLeaderTraitis.FindWeightById("meritocracy") + SLeaderTraitis.FindWeightById("commerce")
                        total2 = total2 * 33
                        SLeaderList.AddWeight(factionMystic, total2, 0, 0, 0, 0, 0, True, False, False)

                        total2 = total13
                        total2 = Math.Max(0, total2 - 50) * 2
                        SLeaderList.AddWeight(factionMystic, total2, 0, 0, 0, 0, 0, True, False, False)


                        ' Negative weights are cut to 0. Each weight is then scaled by the cult's
                        ' national share in percent, so a cult with no followers in the regime
                        ' ends at 0. A weight of 120 with a 15 percent share gives 18.
                        For fid2 = 0 To SLeaderList.Counter
                            If SLeaderList.Weight(fid2) < 0 Then SLeaderList.Weight(fid2) = 0


                            SLeaderList.Weight(fid2) = CInt(SLeaderList.Weight(fid2) * SFactionfollower(SLeaderList.Id(fid2)) / 100)
                        Next

                        ' After ReverseSort, entry 0 is taken as the most appealing cult. It is
                        ' the only cult considered, and its scaled weight is the threshold
                        ' Helper_RollDice(100, 2) must come in under.
                        SLeaderList.ReverseSort()

                        If SLeaderList.Counter > -1 Then
                            total = SLeaderList.Id(0)
                            total2 = SLeaderList.Weight(0)

                            If Helper_RollDice(100, 2) < total2 Then

                                Dim lx1 As Integer = 0

                                ' A second check through CheckHardcoded_SkillRoll must also come
                                ' in under 75 for the leader to join. Joining adds the (zone,
                                ' 100300 + cult) row that the natural-level boost and the
                                ' persecution pass look for.
                                lx1 = CheckHardcoded_SkillRoll(z, 17, True, 50, False, False, False, False, False, False)

                                If lx1 < 75 Then

                                    game.Data.StringListObj(stringListId6).AddRowWithData(z.ToString, (100300 + total).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    AddLeaderLog(z, "Leader joined the '" & factionN(total) & "'.")

                                    ' Columns 3 and 4 supply the leader's name for the national
                                    ' effect line.
                                    sLoc = game.Data.StringListObj(stringListId5).Data(fid, 3)
                                    sLoc2 = game.Data.StringListObj(stringListId5).Data(fid, 4)

                                    effectList.Add(sLoc & " " & sLoc2 & " joined the '" & factionN(total) & "'.", 1, 0, 0, 0, 0, 0, False, False)

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Pass 7, per-zone cult effects. Zone values are read into locals once, and each cult
        ' block changes them in the order Shadow, Anima, Church, Apocrypha, Eternity, Mystic. All
        ' are written back at the end, so later blocks see earlier changes, such as pop killed by
        ' the Shadow Sect before the Anima Circle computes its targets.
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))

            If i = regimeId Then
                Dim SFollower8(6) As Integer

                ' total holds the zone's public production penalty for this whole block. Only the
                ' Eternity step changes it before it is written back.
                total = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "publicProdPenalty", 2))


                ' total4 holds this zone's pop from here on. Pogroms lower it and the Apocrypha
                ' conversion raises it.
                total4 = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "pop", 2))
                Dim recruit_pen As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "recruitPenalty", 2))
                Dim pop_loyalty_value As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "popLoyalty", 2))
                Dim pop_hap As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "popHapiness", 2))
                Dim popCredits As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "popCredits", 2))
                Dim SyndicCred As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "syndicCredits", 2))
                Dim worker_hap As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "workerHapiness", 2))
                Dim unrest As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "unrest", 2))
                Dim fear As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "fear", 2))
                Dim SyndicCrew As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "syndicate_crew", 2))
                Dim corporateControl As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "corporate_control", 2))

                Dim worker_ As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "worker", 2))

                Dim freefolk As Integer = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "freeFolk", 2))


                total2 = total4 + worker_
                totalPopAll += total2


                For fid = 1 To 6
                    SFollower8(fid) = 0

                    SFollower8(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                Next

                x = 0

                ' Looks up a leader row for this zone in stringListId5, using column 6 = 10 and
                ' column 7 = the zone. total7 is that row's column 20, which the harassment step
                ' treats as leader relation. x ends as the highest cult number for which
                ' checkHardcodedIF(12, ...) returns a positive value with code 100300 + cult, or 0
                ' if there is none.
                total6 = Val(game.Data.StringListObj(stringListId5).GetData2(6, 10, 7, z, 0))
                total7 = 0


                If total6 > 0 Then

                    total7 = Val(game.Data.StringListObj(stringListId5).GetData(0, total6, 20))
                    For fid = 1 To 6
                        total5 = 100300
                        total5 += fid
                        total8 = checkHardcodedIF(12, total6, total5, 0, -1)
                        If total8 > 0 Then
                            x = fid
                        End If
                    Next
                End If


                ' Shadow Sect pogrom targets are Anima followers among pop and workers, scaled by
                ' the Shadow share, then drawn at random below that. Pop 50 with Anima at 20
                ' percent gives 10; a Shadow share of 30 percent reduces it to 3 before the draw.
                If SFollower8(factionS) > 0 Then
                    total2 = SFollower8(factionS)
                    If total2 > 0 Then
                        total3 = CInt(total4 * SFollower8(factionBS) / 100)
                        total5 = CInt(worker_ * SFollower8(factionBS) / 100)
                        total3 = total3 * total2 / 100
                        total5 = total5 * total2 / 100
                        total3 = RandyNumber.Next(0, total3)
                        total5 = RandyNumber.Next(0, total5)
                        total8 = 0
                        ' Leader modifier on the violence roll. A leader in the Anima Circle gives
                        ' -50, making violence much rarer. A leader in the Shadow Sect gives 25
                        ' minus half the column 20 value, so a low value there raises the chance.
                        If total6 > 0 Then
                            If x = factionBS Then
                                total8 = -50
                            ElseIf x = factionS Then
                                total8 = 25 - CInt(total7 / 2)
                            End If
                        End If


                        ' Violence starts when roll plus modifier exceeds the regime's relation
                        ' with the Shadow Sect, so higher relation suppresses it. The fight force
                        ' is Shadow share × (100 - relation) / 100, and fights of 5 or less are
                        ' skipped: a share of 30 with relation 70 gives 9.
                        If (RandyNumber.Next(0, 100) + total8) > SFactionr(factionS) Then
                            If total3 > 0 Or total5 > 0 Then


                                total8 = CInt(SFollower8(factionS) * Math.Max(0, 100 - SFactionr(factionS)) / 100)
                                If total8 > 5 Then
                                    Helper_UnitFightsVariable(100380, z, 100, 0, total8, 1.0F)
                                    ' The fight helper's results are read from
                                    ' localTempVariableInt1, Int2 and Boolean1 right after the
                                    ' call. The counts are multiplied by 100 to match the hundreds
                                    ' shown with the "00" suffix in the messages.
                                    localTempVariableInt1 = localTempVariableInt1 * 100
                                    localTempVariableInt2 = localTempVariableInt2 * 100


                                    ' When localTempVariableBoolean1 is set, only the fight losses
                                    ' are reported. Otherwise the pogrom goes ahead, and the
                                    ' target cult's share drops by the killed part of the
                                    ' remaining population.
                                    If localTempVariableBoolean1 = True Then


                                        Col1.Add("Shadow Sect members trying to kill Anima members.", 1, z, 0, 0, 0, 0, False, False)

                                        Col1.Add(localTempVariableInt1.ToString & " Soldiers (keeping order) and " & localTempVariableInt2.ToString & " Shadow Cultists were killed.", 1, z, 0, 0, 0, 0, False, False)
                                        Col1.Add("Violence between Cults was avoided.", 1, z, 0, 0, 0, 0, False, False)

                                    Else


                                        Col1.Add(localTempVariableInt1.ToString & " Soldiers (keeping order) and " & localTempVariableInt2.ToString & " Shadow Cultists were killed.", 1, z, 0, 0, 0, 0, False, False)
                                        Col1.Add("Violence between Cults could not be stopped.", 1, z, 0, 0, 0, 0, False, False)

                                        If total3 > 0 Then

                                            ' Pop is reduced before the share is recalculated, so
                                            ' the divisor is post-loss pop plus workers. Killing 3
                                            ' from 50 pop and 20 workers gives 100 × 3 / 67 =
                                            ' 4.48, a drop of 4 points.
                                            total4 = total4 - total3

                                            total8 = CInt(100 * total3 / (total4 + worker_))
                                            SFollower8(factionBS) = Math.Max(0, SFollower8(factionBS) - total8)
                                            Helper_ZoneLog(z, "-" & total3.ToString & "00 Pop because Shadow pogroms against Anima followers.", LogType.PopChange, -1, 0)
                                        End If
                                        If total5 > 0 Then
                                            worker_ = worker_ - total5
                                            total8 = CInt(100 * total5 / (total4 + worker_))
                                            SFollower8(factionBS) = Math.Max(0, SFollower8(factionBS) - total8)
                                            Helper_ZoneLog(z, "-" & total5.ToString & "00 Worker because Shadow pogroms against Anima followers.", LogType.WorkerChange, -1, 0)
                                        End If
                                        If total3 > 0 Or total5 > 0 Then
                                            Col1.Add("Shadow followers kill " & (total3 + total5).ToString & "00 Anima followers in pogrom.", 1, z, 0, 0, 0, 0, False, False)
                                            ' Violence adds fear by a small roll, limited so fear
                                            ' stays at 100 or below; the capped amount is what
                                            ' gets logged.
                                            total5 = RandyNumber.Next(1, 3)
                                            total8 = Math.Min(total5, 100 - fear)
                                            If total8 > 0 Then
                                                fear = fear + total8
                                                Helper_ZoneLog(z, "+" & total8.ToString & " Fear because of religious violence.", LogType.FearChange, -1, 0)
                                                Col1.Add("+" & total8.ToString & " Fear because of religious violence.", 1, z, 0, 0, 0, 0, False, False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' Ritual unrest compares 30 minus the Shadow share against a roll, so the
                        ' chance shrinks as the Shadow share grows toward 30. Unrest is capped at
                        ' 100.
                        total3 = 30 - SFollower8(factionS)
                        If total3 > RandyNumber.Next(0, 20) Then
                            total5 = RandyNumber.Next(1, 4)
                            unrest = Math.Min(100, unrest + total5)

                            Helper_ZoneLog(z, "+" & total5.ToString & " Unrest because of Shadow Sect displaying disturbing rituals.", LogType.Unrestchange, -1, 0)

                            Col1.Add("Shadow followers displaying disturbing rituals. +" & total5.ToString & " Unrest.", 1, z, 0, 0, 0, 0, False, False)
                        End If


                        ' Syndicate crews grow only when already present and below pop × Shadow
                        ' share / 300; pop 60 at 30 percent gives 6. The gain is rolled up to
                        ' about a quarter of the crew, and the crew is capped at 100.
                        If SyndicCrew > 0 And SyndicCrew < CInt(total4 * SFollower8(factionS) / 300) Then
                            If RandyNumber.Next(0, 50) < SFollower8(factionS) Then
                                total5 = RandyNumber.Next(1, 1 + CInt(SyndicCrew / 4))
                                SyndicCrew = Math.Min(100, SyndicCrew + total5)

                                Col1.Add("+" & total5.ToString & " Sydicate Crew growth because of Shadow followers joining.", 1, z, 0, 0, 0, 0, False, False)
                            End If
                        End If


                        ' Corporate control grows only when it is present and below the Shadow
                        ' share. The chance rises with that share, and the value is capped at 100.
                        If corporateControl > 0 And corporateControl < SFollower8(factionS) Then
                            If RandyNumber.Next(0, 50) < SFollower8(factionS) Then
                                total5 = RandyNumber.Next(1, 4)
                                corporateControl = Math.Min(100, corporateControl + total5)

                                Col1.Add("+" & total5.ToString & " Corporate Control because of Shadow followers complicency.", 1, z, 0, 0, 0, 0, False, False)
                            End If
                        End If
                    End If
                End If

                ' The Anima Circle mirrors the Shadow pogrom with roles swapped: its targets are
                ' Shadow followers, and the leader modifiers are reversed. The fight force uses 80
                ' - relation instead of 100 - relation. At a relation of 80 or more the force is
                ' 0, so no fight or killing can happen.
                If SFollower8(factionBS) > 0 Then
                    total2 = SFollower8(factionBS)
                    If total2 > 0 Then
                        total3 = CInt(total4 * SFollower8(factionS) / 100)
                        total5 = CInt(worker_ * SFollower8(factionS) / 100)
                        total3 = total3 * total2 / 100
                        total5 = total5 * total2 / 100
                        total3 = RandyNumber.Next(0, total3)
                        total5 = RandyNumber.Next(0, total5)
                        total8 = 0
                        If total6 > 0 Then
                            If x = factionS Then
                                total8 = -50
                            ElseIf x = factionBS Then
                                total8 = 25 - CInt(total7 / 2)
                            End If
                        End If

                        If (RandyNumber.Next(0, 100) + total8) > SFactionr(factionBS) Then
                            If total3 > 0 Or total5 > 0 Then

                                total8 = CInt(SFollower8(factionBS) * Math.Max(0, 80 - SFactionr(factionBS)) / 100)
                                If total8 > 5 Then
                                    Helper_UnitFightsVariable(100380, z, 100, 0, total8, 1.0F)
                                    localTempVariableInt1 = localTempVariableInt1 * 100
                                    localTempVariableInt2 = localTempVariableInt2 * 100

                                    If localTempVariableBoolean1 = True Then

                                        Col1.Add("Anima Cult members trying to assasinate Shadow Sectists.", 1, z, 0, 0, 0, 0, False, False)

                                        Col1.Add(localTempVariableInt1.ToString & " Soldiers (keeping order) and " & localTempVariableInt2.ToString & " Anima Cultists were killed.", 1, z, 0, 0, 0, 0, False, False)
                                        Col1.Add("Violence between Cults was avoided.", 1, z, 0, 0, 0, 0, False, False)

                                    Else


                                        Col1.Add(localTempVariableInt1.ToString & " Soldiers (keeping order) and " & localTempVariableInt2.ToString & " Anima Cultists were killed.", 1, z, 0, 0, 0, 0, False, False)
                                        Col1.Add("Violence between Cults could not be stopped.", 1, z, 0, 0, 0, 0, False, False)

                                        If total3 > 0 Then


                                            total4 = total4 - total3

                                            total8 = CInt(100 * total3 / (total4 + worker_))
                                            SFollower8(factionS) = Math.Max(0, SFollower8(factionS) - total8)
                                            Helper_ZoneLog(z, "-" & total3.ToString & "00 Pop because Anima followers assasinating Shadow Sectists.", LogType.PopChange, -1, 0)
                                        End If

                                        If total5 > 0 Then


                                            worker_ = worker_ - total5

                                            total8 = CInt(100 * total5 / (total4 + worker_))
                                            SFollower8(factionS) = Math.Max(0, SFollower8(factionS) - total8)
                                            Helper_ZoneLog(z, "-" & total5.ToString & "00 Worker because Anima followers assasinating Shadow Sectists.", LogType.WorkerChange, -1, 0)

                                        End If

                                        If total3 > 0 Or total5 > 0 Then
                                            ' Unlike the Shadow and Apocrypha blocks, these
                                            ' assassinations add no fear.
                                            Col1.Add("Anima followers kill " & (total3 + total5).ToString & "00 Shadow followers in assasinations.", 1, z, 0, 0, 0, 0, False, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If


                        ' Positivity projects lower unrest and fear, each by a small roll, with a
                        ' chance that grows with the Anima share. The log shows the amount
                        ' actually removed, which is at most the current value.
                        If SFollower8(factionBS) > RandyNumber.Next(0, 50) Then
                            total5 = RandyNumber.Next(1, 3)
                            total8 = Math.Min(total5, unrest)

                            If total8 > 0 Then
                                unrest = Math.Max(0, unrest - total5)

                                Helper_ZoneLog(z, "-" & total8.ToString & " Unrest because of Anima Circle's positivity projects.", LogType.Unrestchange, -1, 0)

                                Col1.Add("-" & total8.ToString & " Unrest because of Anima Circle's positivity projects.", 1, z, 0, 0, 0, 0, False, False)
                            End If
                        End If


                        If SFollower8(factionBS) > RandyNumber.Next(0, 50) Then
                            total5 = RandyNumber.Next(1, 3)
                            total8 = Math.Min(total5, fear)

                            If total8 > 0 Then
                                fear = Math.Max(0, fear - total5)

                                Helper_ZoneLog(z, "-" & total8.ToString & " Fear because of Anima Circle's positivity projects.", LogType.FearChange, -1, 0)

                                Col1.Add("-" & total8.ToString & " Fear because of Anima Circle's positivity projects.", 1, z, 0, 0, 0, 0, False, False)
                            End If
                        End If


                        ' Anima followers also wear down syndicate crews and corporate control,
                        ' each by at most its current value, keeping both at 0 or more.
                        If SyndicCrew > 0 AndAlso RandyNumber.Next(0, 50) < SFollower8(factionBS) Then
                            total5 = RandyNumber.Next(1, 4)
                            total8 = Math.Min(total5, SyndicCrew)
                            If total8 > 0 Then
                                SyndicCrew = Math.Max(0, SyndicCrew - total8)
                                Col1.Add("-" & total8.ToString & " Syndicate Crews. Reduced because of Anima followers.", 1, z, 0, 0, 0, 0, False, False)

                            End If
                        End If


                        If corporateControl > 0 AndAlso RandyNumber.Next(0, 50) < SFollower8(factionBS) Then
                            total5 = RandyNumber.Next(1, 3)
                            total8 = Math.Min(total5, corporateControl)
                            If total8 > 0 Then
                                corporateControl = Math.Max(0, corporateControl - total8)

                                Col1.Add("-" & total8.ToString & " Corporate Control reduced because of Anima followers.", 1, z, 0, 0, 0, 0, False, False)

                            End If
                        End If


                        ' Leader harassment applies to leaders of this regime that
                        ' checkHardcodedIF(28, ...) places in this zone. Two rolls must pass, and
                        ' both are easier when column 49 is high. First, roll - column 49 + 70
                        ' must fall below the Anima share. Second, column 49 must beat a roll from
                        ' RandyNumber.Next(50, 100). This is the same column that pushes leaders
                        ' toward the Shadow Sect in recruitment.
                        For fid = 0 To game.Data.StringListObj(stringListId5).Length
                            leaderZoneID = Val(game.Data.StringListObj(stringListId5).Data(fid, 0))
                            leaderRegimeID = Val(game.Data.StringListObj(stringListId5).Data(fid, 5))

                            leaderRelation = Val(game.Data.StringListObj(stringListId5).Data(fid, 20))

                            leaderTraitValue = Val(game.Data.StringListObj(stringListId5).Data(fid, 49))

                            If leaderRegimeID = regimeId Then

                                total2 = checkHardcodedIF(28, leaderZoneID, 0, 0, -1)
                                If total2 = z Then
                                    If (RandyNumber.Next(0, 100) - leaderTraitValue + 70) < SFollower8(factionBS) Then
                                        If leaderTraitValue > RandyNumber.Next(50, 100) Then

                                            ' The relation loss is an even percentage of the
                                            ' current relation, roll × 2. Relation 60 with a roll
                                            ' of 5 loses 10 percent, or 6 points, down to 54. The
                                            ' new value is written straight back to column 20.
                                            total3 = RandyNumber.Next(1, 10) * 2
                                            total5 = CInt(leaderRelation * total3 / 100)
                                            If total5 > 0 Then
                                                leaderRelation = leaderRelation - total5
                                                If leaderRelation < 0 Then leaderRelation = 0

                                                game.Data.StringListObj(stringListId5).Data(fid, 20) = leaderRelation.ToString

                                                sLoc = game.Data.StringListObj(stringListId5).Data(fid, 3)
                                                sLoc2 = game.Data.StringListObj(stringListId5).Data(fid, 4)

                                                Helper_LeaderRelationLog(leaderZoneID, "Leader harassed by Anima followers for perceived egoism. Relation -" & total5.ToString & ".")

                                                effectList.Add(sLoc & " " & sLoc2 & " harassed by Anima followers for perceived egoism. Rel -" & total5.ToString & ".", 1, 0, 0, 0, 0, 0, False, False)

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                If SFollower8(factionChurch) > 0 Then
                    total2 = SFollower8(factionChurch)
                    If total2 > 0 Then

                        ' Syndic sessions raise worker happiness by a small roll, capped at 100;
                        ' the chance grows with the Church share. The logged amount is the part
                        ' that fits under the cap.
                        If SFollower8(factionChurch) > RandyNumber.Next(0, 50) Then
                            total5 = RandyNumber.Next(1, 4)
                            total8 = Math.Min(total5, 100 - worker_hap)
                            If total8 > 0 Then
                                worker_hap = Math.Min(100, worker_hap + total5)

                                Helper_ZoneLog(z, "+" & total8.ToString & " Worker Happiness because of Syndic sessions.", LogType.WorkerHapinessChange, -1, 0)
                                Col1.Add("+" & total8.ToString & " Worker Happiness because of Syndic sessions.", 1, z, 0, 0, 0, 0, False, False)

                            End If
                        End If


                        ' Syndic collections move a rolled percentage of private credits, up to a
                        ' third of the Church share, into syndicate credits. 500 credits with a
                        ' roll of 4 moves 20; the combined total is unchanged.
                        total5 = RandyNumber.Next(1, CInt(SFollower8(factionChurch) / 3) + 1)
                        total8 = CInt(popCredits * total5 / 100)
                        If total8 > 0 Then
                            popCredits = popCredits - total8
                            SyndicCred = SyndicCred + total8

                            Col1.Add("-" & total8.ToString & " Private Credits due to Syndic collections.", 1, z, 0, 0, 0, 0, False, False)
                        End If
                    End If
                End If
                If SFollower8(factionApoc) > 0 Then
                    total2 = SFollower8(factionApoc)
                    If total2 > 0 Then

                        ' The Apocrypha Order converts a rolled percentage of Free Folk, up to a
                        ' third of its share, into pop. The converted folk are added to total4
                        ' before the assassination targets are computed.
                        total5 = RandyNumber.Next(0, CInt(SFollower8(factionApoc) / 3))
                        total8 = CInt(freefolk * total5 / 100)
                        If total8 > 0 Then
                            freefolk = freefolk - total8
                            total4 = total4 + total8

                            Col1.Add("+" & total8.ToString & "00 Pop due to Apocrypha Order converting Free Folk.", 1, z, 0, 0, 0, 0, False, False)

                            Helper_ZoneLog(z, "+" & total8.ToString & "00 Pop due to Apocrypha Order converting Free Folk.", LogType.PopChange, -1, 0)
                        End If

                        ' The target is the lowest-numbered other cult present in the zone. If no
                        ' other cult is present, the violence step is skipped.
                        total9 = -1

                        For fid = 1 To 6
                            If SFollower8(fid) > 0 And fid <> factionApoc Then
                                total9 = fid
                                Exit For
                            End If
                        Next
                        If total9 > -1 Then
                            total3 = CInt(total4 * SFollower8(total9) / 100)
                            total5 = CInt(worker_ * SFollower8(total9) / 100)
                            total3 = total3 * total2 / 100
                            total5 = total5 * total2 / 100
                            total3 = RandyNumber.Next(0, total3)
                            total5 = RandyNumber.Next(0, total5)
                            total8 = 0
                            ' Same leader modifier and violence rule as the Shadow block, using
                            ' the Apocrypha relation and a force of share × (100 - relation) /
                            ' 100.
                            If total6 > 0 Then
                                If x = total9 Then
                                    total8 = -50
                                ElseIf x = factionApoc Then
                                    total8 = 25 - CInt(total7 / 2)
                                End If
                            End If

                            If (RandyNumber.Next(0, 100) + total8) > SFactionr(factionApoc) Then
                                If total3 > 0 Or total5 > 0 Then

                                    total8 = CInt(SFollower8(factionApoc) * Math.Max(0, 100 - SFactionr(factionApoc)) / 100)
                                    If total8 > 5 Then
                                        Helper_UnitFightsVariable(100380, z, 100, 0, total8, 1.0F)
                                        localTempVariableInt1 = localTempVariableInt1 * 100
                                        localTempVariableInt2 = localTempVariableInt2 * 100
                                        If localTempVariableBoolean1 = True Then


                                            Col1.Add("Apocrypha members trying to assasinate 'infidels'.", 1, z, 0, 0, 0, 0, False, False)

                                            Col1.Add(localTempVariableInt1.ToString & " Soldiers (keeping order) and " & localTempVariableInt2.ToString & " Apocrypha members were killed.", 1, z, 0, 0, 0, 0, False, False)
                                            Col1.Add("Violence between Cults was avoided.", 1, z, 0, 0, 0, 0, False, False)
                                        Else


                                            Col1.Add(localTempVariableInt1.ToString & " Soldiers (keeping order) and " & localTempVariableInt2.ToString & " Apocrypha members were killed.", 1, z, 0, 0, 0, 0, False, False)
                                            Col1.Add("Violence between Cults could not be stopped.", 1, z, 0, 0, 0, 0, False, False)


                                            If total3 > 0 Then
                                                total4 = total4 - total3

                                                total8 = CInt(100 * total3 / (total4 + worker_))
                                                SFollower8(total9) = Math.Max(0, SFollower8(total9) - total8)
                                                Helper_ZoneLog(z, "-" & total3.ToString & "00 Pop because Apocrypha followers assasinating " & factionN(total9) & ".", LogType.PopChange, -1, 0)
                                            End If

                                            If total5 > 0 Then
                                                worker_ = worker_ - total5

                                                total8 = CInt(100 * total5 / (total4 + worker_))
                                                SFollower8(total9) = Math.Max(0, SFollower8(total9) - total8)
                                                Helper_ZoneLog(z, "-" & total5.ToString & "00 Worker ecause Apocrypha followers assasinating " & factionN(total9) & ".", LogType.WorkerChange, -1, 0)
                                            End If

                                            If total3 > 0 Or total5 > 0 Then
                                                Col1.Add("Apocrypha followers kill " & (total3 + total5).ToString & "00  " & factionN(total9) & " followers.", 1, z, 0, 0, 0, 0, False, False)


                                                total5 = RandyNumber.Next(1, 3)
                                                total8 = Math.Min(total5, 100 - fear)
                                                If total8 > 0 Then
                                                    fear = fear + total8
                                                    Helper_ZoneLog(z, "+" & total8.ToString & " Fear because of religious violence.", LogType.FearChange, -1, 0)
                                                    Col1.Add("+" & total8.ToString & " Fear because of religious violence.", 1, z, 0, 0, 0, 0, False, False)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                If SFollower8(factionEternity) > 0 Then
                    total2 = SFollower8(factionEternity)
                    If total2 > 0 Then

                        ' Eternity meditations raise pop loyalty by a small roll, capped at 100,
                        ' with a chance that rises with the Eternity share.
                        If SFollower8(factionEternity) > RandyNumber.Next(0, 50) Then
                            total5 = RandyNumber.Next(1, 4)
                            total8 = Math.Min(total5, 100 - pop_loyalty_value)
                            If total8 > 0 Then
                                pop_loyalty_value = Math.Min(100, pop_loyalty_value + total5)

                                Helper_ZoneLog(z, "+" & total8.ToString & " Loyalty because of meditations by Eternity followers.", LogType.PopLoyaltyChange, -1, 0)
                                Col1.Add("+" & total8.ToString & " Loyalty because of meditations by Eternity followers.", 1, z, 0, 0, 0, 0, False, False)

                            End If
                        End If

                        'Public Prod Penalty
                        total5 = RandyNumber.Next(1, SFollower8(factionEternity) + 1)
                        ' The public production penalty rises by (100 - penalty) × roll / 500, so
                        ' each step shrinks as the penalty grows. A penalty of 20 with a roll of
                        ' 25 adds 80 × 0.05 = 4, to 24.
                        total8 = CInt((100 - total) * (total5 / 500))
                        If total8 > 0 Then
                            total = total + total8
                            Col1.Add("+" & total8.ToString & "% Public Prod Penalty due to meditations by Eternity followers.", 1, z, 0, 0, 0, 0, False, False)
                        End If

                    End If
                End If
                If SFollower8(factionMystic) > 0 Then
                    total2 = SFollower8(factionMystic)
                    If total2 > 0 Then

                        ' Mystic celebrations raise pop happiness by a small roll, capped at 100,
                        ' with a chance that rises with the Mystic share.
                        If SFollower8(factionMystic) > RandyNumber.Next(0, 50) Then
                            total5 = RandyNumber.Next(1, 4)
                            total8 = Math.Min(total5, 100 - pop_hap)
                            If total8 > 0 Then
                                pop_hap = Math.Min(100, pop_hap + total5)

                                Helper_ZoneLog(z, "+" & total8.ToString & " Pop Happiness because of Mystic celebrations.", LogType.PopHapinessChange, -1, 0)
                                Col1.Add("+" & total8.ToString & " Pop Happiness because of Mystic celebrations.", 1, z, 0, 0, 0, 0, False, False)

                            End If
                        End If


                        ' The recruitment penalty rises by (100 - penalty) × roll / 100, with the
                        ' roll up to a fifth of the Mystic share. A penalty of 10 with a roll of 3
                        ' adds 2.7, stored as 3, giving 13.
                        total5 = RandyNumber.Next(1, CInt(SFollower8(factionMystic) / 5) + 1)
                        total8 = CInt((100 - recruit_pen) * (total5 / 100))
                        If total8 > 0 Then
                            recruit_pen = recruit_pen + total8
                            Col1.Add("+" & total8.ToString & "% Recr.penalty (now " & recruit_pen.ToString & "%) because of Mystics.", 1, z, 0, 0, 0, 0, False, False)
                        End If
                    End If
                End If


                ' Writes every local back, including the changes made by earlier cult blocks in
                ' this zone. The six shares are rewritten as well, carrying any drops from pogroms
                ' and assassinations.
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "pop", 2, total4, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "publicProdPenalty", 2, total, True)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "recruitPenalty", 2, recruit_pen, True)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "popLoyalty", 2, pop_loyalty_value, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "freeFolk", 2, freefolk, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "popCredits", 2, popCredits, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "syndicCredits", 2, SyndicCred, True)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "unrest", 2, unrest, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "fear", 2, fear, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "workerHapiness", 2, worker_hap, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "popHapiness", 2, pop_hap, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "worker", 2, worker_, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "syndicate_crew", 2, SyndicCrew, False)
                game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "corporate_control", 2, corporateControl, False)

                For fid = 1 To 6
                    game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2, SFollower8(fid), True)
                Next
            End If
        Next
        ' Regime bonus points. Each cult with a national share adds base × share / 100, then ×
        ' relation / 100, to its own pool. The Shadow Sect at 10 percent with relation 60 gives
        ' 500, then 300 Cultural Adjustment points. Bases are 5000 for Shadow, Anima and
        ' Apocrypha, 2500 for Eternity, and 1600 for Church and Mystic.
        total4 = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "culturalAdjustmentBonusPoints", 2))

        total5 = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "secretBonusPoints", 2))
        total6 = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "ecoBonusPoints", 2))
        total7 = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "casualtyBonusPoints", 2))
        total8 = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "resBonusPoints", 2))
        total11 = Val(game.Data.StringListObj(stringListId2).GetData2(0, regimeId, 1, "privateBonusPoints", 2))
        x = factionS

        sLoc = ""

        'Starting with CULTURAL ADJUSTMENT BONUS POINTS for Shadow Sect
        total = SFactionfollower(x)
        ' SFactionr still holds this turn's starting relation here, because policy drift is
        ' applied only after the points are awarded.
        total3 = SFactionr(x)


        If total > 0 Then
            sLoc = "Cultural Adjustment Bonus Points"
            total2 = CInt(5000 * total / 100)
            total2 = CInt(total2 * total3 / 100)
            total4 = total4 + total2

            effectList.Add(factionN(x) & " followers give your regime +" & total2.ToString & " " & sLoc & ".", 1, 0, 0, 0, 0, 0, False, False)

        End If

        'SECRET BONUS POINTS for Anima Circle

        x = factionBS

        total = SFactionfollower(x)
        total3 = SFactionr(x)


        If total > 0 Then
            sLoc = "Secret Bonus Points"
            total2 = CInt(5000 * total / 100)
            total2 = CInt(total2 * total3 / 100)
            total5 = total5 + total2

            effectList.Add(factionN(x) & " followers give your regime +" & total2.ToString & " " & sLoc & ".", 1, 0, 0, 0, 0, 0, False, False)

        End If

        'ECONOMY BONUS POINTS for Church of the Syndic

        x = factionChurch

        total = SFactionfollower(x)
        total3 = SFactionr(x)


        If total > 0 Then
            ' Church points go to the 'ecoBonusPoints' entry, while the effect message calls them
            ' Public Industrial Bonus Points.
            sLoc = "Public Industrial Bonus Points"
            total2 = CInt(1600 * total / 100)
            total2 = CInt(total2 * total3 / 100)
            total6 = total6 + total2

            effectList.Add(factionN(x) & " followers give your regime +" & total2.ToString & " " & sLoc & ".", 1, 0, 0, 0, 0, 0, False, False)

        End If

        '  CASUALTY BONUS POINTS for Apocrypha Order

        x = factionApoc

        total = SFactionfollower(x)
        total3 = SFactionr(x)


        If total > 0 Then
            sLoc = "Casualty Bonus Points"
            total2 = CInt(5000 * total / 100)
            total2 = CInt(total2 * total3 / 100)
            total7 = total7 + total2

            effectList.Add(factionN(x) & " followers give your regime +" & total2.ToString & " " & sLoc & ".", 1, 0, 0, 0, 0, 0, False, False)

        End If

        ' RESEARCH BONUS POINTS for Eternity Movement

        x = factionEternity

        total = SFactionfollower(x)
        total3 = SFactionr(x)


        If total > 0 Then
            sLoc = "Research Bonus Points"
            total2 = CInt(2500 * total / 100)
            total2 = CInt(total2 * total3 / 100)
            total8 = total8 + total2

            effectList.Add(factionN(x) & " followers give your regime +" & total2.ToString & " " & sLoc & ".", 1, 0, 0, 0, 0, 0, False, False)

        End If

        'PRIVATE BONUS POINTS for Mystic Temple

        x = factionMystic

        total = SFactionfollower(x)
        total3 = SFactionr(x)


        If total > 0 Then
            sLoc = "Private Bonus Points"
            total2 = CInt(1600 * total / 100)
            total2 = CInt(total2 * total3 / 100)
            total11 = total11 + total2

            effectList.Add(factionN(x) & " followers give your regime +" & total2.ToString & " " & sLoc & ".", 1, 0, 0, 0, 0, 0, False, False)
        End If

        ' All six pools are saved, including unchanged ones, since each was read at the start of
        ' this step.
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "culturalAdjustmentBonusPoints", 2, total4, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "secretBonusPoints", 2, total5, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "ecoBonusPoints", 2, total6, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "casualtyBonusPoints", 2, total7, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "resBonusPoints", 2, total8, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "privateBonusPoints", 2, total11, True)

        ' Policy moves relation toward a band, for cults with national followers only. Support
        ' lifts a relation below 50 by a tenth, at least 1. No policy does the same below 30.
        ' Suppress cuts a relation above 30 by a twentieth; Persecute cuts one above 5 by a tenth.
        ' Relation 34 under Support gains 3; 45 under Suppress loses 2.
        For fid = 1 To 6
            If SFactionfollower(fid) > 0 Then


                If SFactionpermanent(fid) = PolicySupport AndAlso SFactionr(fid) < 50 Then
                    total2 = CInt(Math.Max(1, SFactionr(fid) / 10))
                    effectList.Add(factionN(fid) & " gains +" & total2.ToString & " relation due to your policy towards them.", 1, 0, 0, 0, 0, 0, False, False)
                    SFactionr(fid) = SFactionr(fid) + total2
                End If
                If SFactionpermanent(fid) = PolicyNoPolicy AndAlso SFactionr(fid) < 30 Then
                    total2 = CInt(Math.Max(1, SFactionr(fid) / 10))
                    effectList.Add(factionN(fid) & " gains +" & total2.ToString & " relation due to your policy towards them.", 1, 0, 0, 0, 0, 0, False, False)
                    SFactionr(fid) = SFactionr(fid) + total2
                End If

                If SFactionpermanent(fid) = PolicySuppress AndAlso SFactionr(fid) > 30 Then
                    total2 = CInt(Math.Max(1, SFactionr(fid) / 20))
                    effectList.Add(factionN(fid) & " loses -" & total2.ToString & " relation due to your policy towards them.", 1, 0, 0, 0, 0, 0, False, False)
                    SFactionr(fid) = SFactionr(fid) - total2
                End If
                If SFactionpermanent(fid) = PolicyPersecute AndAlso SFactionr(fid) > 5 Then
                    total2 = CInt(Math.Max(1, SFactionr(fid) / 10))
                    effectList.Add(factionN(fid) & " loses -" & total2.ToString & " relation due to your policy towards them.", 1, 0, 0, 0, 0, 0, False, False)
                    SFactionr(fid) = SFactionr(fid) - total2
                End If
            End If
        Next

        '   cult stratagem given on relation >= 40

        For fid = 1 To 6
            ' Stratagems go only to cults with followers, under Support or No policy, with
            ' relation at least 40. The absolute follower total from pass 5 is compressed in steps
            ' and capped at 500: 150 becomes 125, 300 becomes 200, and 400 becomes 275.
            If SFactionfollower(fid) > 0 Then
                If SFactionpermanent(fid) <= PolicyNoPolicy And SFactionr(fid) >= 40 Then

                    total = CultFollowerWeakList2(fid)

                    If total > 100 Then
                        total = 100 + CInt((total - 100) / 2)
                    End If
                    If total > 200 Then
                        total = 200 + CInt((total - 100) / 2)
                    End If
                    If total > 300 Then
                        total = 300 + CInt((total - 100) / 2)
                    End If
                    If total > 400 Then
                        total = 400 + CInt((total - 100) / 2)
                    End If
                    If total > 500 Then
                        total = 500
                    End If

                    total8 = 0

                    ' Each pass rolls for one stratagem. A roll below 200 must lose to a roll
                    ' below the current total, and then a roll must come in under the relation.
                    ' The total then becomes (total - 100) / 2. A total of 150 allows two passes
                    ' (150, then 25) before going negative; a total of 80 allows one.
                    While total > 10
                        If RandyNumber.Next(0, 200) < RandyNumber.Next(0, total) Then


                            If RandyNumber.Next(0, 100) < SFactionr(fid) Then
                                total8 = total8 + 1
                            End If
                        End If

                        total = total - 100
                        total = CInt(total / 2)

                    End While

                    If total8 > 0 Then


                        ' The stratagem id is 100306 + cult, and its name comes from column 1 of
                        ' stringListId7. The report and effect line state the count total8, then
                        ' ExecHardcodedSet is called with the id and the regime.
                        stratagemId = 100306 + fid
                        sLoc3 = game.Data.StringListObj(stringListId7).GetData(0, stratagemId, 1)

                        sLoc = "Due to good relations with " & factionN(fid) & " you received " & total8.ToString & "x the Stratagem '" & sLoc3 & "'."

                        Helper_AddDetailedCustomReport(factionN(fid) & " gives Stratagem", "", 2, regimeId, sLoc)
                        effectList.Add(factionN(fid) & " gave " & total8.ToString & "x the Stratagem '" & sLoc3 & "' to you.", 1, 0, 0, 0, 0, 0, False, False)

                        ExecHardcodedSet(33, stratagemId, regimeId, 1, "", -1)

                    End If
                End If
            End If
        Next

        ' Cults with followers and relation below 25 recall unit feats. For every unit with PreDef
        ' -1 and a historical record, each feat counted under that cult's key is recalled when a
        ' roll beats the relation. At relation 10, any roll above 10 recalls one.
        For fid = 1 To 6
            If SFactionfollower(fid) > 0 Then
                If SFactionr(fid) < 25 Then


                    total4 = 0

                    For fid10 = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(fid10).PreDef = -1 And game.Data.UnitObj(fid10).Historical > -1 Then

                            historicalUnitId = game.Data.UnitObj(fid10).Historical
                            ' total + 100 is the key 100400 + cult. Recalled feats are subtracted
                            ' and the new count is saved, and total4 sums the recalls across all
                            ' units for the report.
                            total = 100300 + fid
                            total2 = game.Data.HistoricalUnitObj(historicalUnitId).GiveHisVarValue(total + 100)


                            total5 = 0
                            If total2 > 0 Then

                                For fid2 = 1 To total2
                                    If RandyNumber.Next(0, 26) > SFactionr(fid) Then
                                        total5 = total5 + 1
                                    End If

                                Next
                            End If

                            If total5 > 0 Then
                                total4 = total4 + total5
                                total2 = total2 - total5
                                game.Data.HistoricalUnitObj(historicalUnitId).SetHisVarValue(total + 100, total2)
                            End If
                        End If
                    Next

                    If total4 > 0 Then

                        sLoc = "Due to bad relations with " & factionN(fid) & " they recalled " & total4.ToString & " Unit Feats."
                        Helper_AddDetailedCustomReport(factionN(fid) & " recalls Unit Feats", "", 2, regimeId, sLoc)
                        effectList.Add(factionN(fid) & " recalled " & total4.ToString & " Unit Feats.", 1, 0, 0, 0, 0, 0, False, False)

                    End If

                End If
            End If
        Next

        ' Pass 8. Zones with followers of a persecuted cult lose people. Church, Eternity and
        ' Mystic followers leave for the Free Folk; the other three cults join rebel manpower at a
        ' lower rate.
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))
            If i = regimeId Then

                Dim SFollower9(6) As Integer
                For fid = 1 To 6
                    SFollower9(fid) = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                    If SFollower9(fid) > 0 And SFactionpermanent(fid) = PolicyPersecute Then
                        total4 = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "pop", 2))

                        total5 = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "rebelManpower", 2))

                        total6 = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "worker", 2))

                        total7 = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "freeFolk", 2))

                        If fid = factionChurch Or fid = factionEternity Or fid = factionMystic Then
                            ' Pop moved is the ceiling of pop × share / 100 × 0.08, and the share
                            ' drops by the ceiling of 20 percent of itself, at least 1. Pop 50 at
                            ' share 20 moves 0.8, rounded up to 1, and the share falls to 16. The
                            ' worker part then uses the reduced share.
                            total2 = Math.Ceiling(total4 * SFollower9(fid) / 100 * 0.08)
                            total3 = Math.Ceiling(SFollower9(fid) * 0.2)
                            If total3 < 1 Then total3 = 1
                            total4 = total4 - total2
                            total7 = total7 + total2
                            total8 = total2
                            SFollower9(fid) = SFollower9(fid) - total3

                            If total2 > 0 Then
                                Helper_ZoneLog(z, "-" & total2.ToString & "00 Pop because of persecuted " & factionN(fid) & " followers joining Free Folk.", LogType.PopChange, -1, 0)
                            End If

                            total2 = Math.Ceiling(total6 * SFollower9(fid) / 100 * 0.08)

                            total6 = total6 - total2
                            total8 = total8 + total2
                            total7 = total7 + total2

                            If total2 > 0 Then
                                Helper_ZoneLog(z, "-" & total2.ToString & "00 Worker because of persecuted " & factionN(fid) & " followers joining Free Folk.", LogType.WorkerChange, -1, 0)
                            End If
                            Col1.Add(total8.ToString & "00 " & factionN(fid) & " followers have preferred to live with the Free Folk.", 1, z, 0, 0, 0, 0, False, False)

                        Else

                            ' Rebel joining uses a rate of 0.025 and a share drop of 10 percent.
                            ' When a roll comes in below 50, the pop part is zeroed; the worker
                            ' part is applied either way.
                            total2 = Math.Ceiling(total4 * SFollower9(fid) / 100 * 0.025)
                            total3 = Math.Ceiling(SFollower9(fid) * 0.1)
                            If total3 < 1 Then total3 = 1

                            If RandyNumber.Next(0, 100) < 50 Then total2 = 0

                            total4 = total4 - total2
                            total5 = total5 + total2
                            total8 = total2
                            SFollower9(fid) = SFollower9(fid) - total3

                            If total2 > 0 Then
                                Helper_ZoneLog(z, "-" & total2.ToString & "00 Pop because of persecuted " & factionN(fid) & " followers joining Rebels.", LogType.PopChange, -1, 0)
                            End If

                            total2 = Math.Ceiling(total6 * SFollower9(fid) / 100 * 0.025)
                            total6 = total6 - total2
                            total8 = total8 + total2
                            total5 = total5 + total2

                            If total2 > 0 Then
                                Helper_ZoneLog(z, "-" & total2.ToString & "00 Worker because of persecuted " & factionN(fid) & " followers joining Rebels.", LogType.WorkerChange, -1, 0)
                            End If

                            If total8 > 0 Then
                                Col1.Add(total8.ToString & "00 " & factionN(fid) & " followers have joined the Rebels in the outback.", 1, z, 0, 0, 0, 0, False, False)
                            End If
                        End If

                        ' Writes the four population values and the reduced share immediately, so
                        ' each persecuted cult in the same zone reads the values left by the
                        ' previous one.
                        game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "pop", 2, total4, False)
                        game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "rebelManpower", 2, total5, False)
                        game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "freeFolk", 2, total7, False)
                        game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "worker", 2, total6, False)

                        game.Data.StringListObj(stringListId10).SetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2, SFollower9(fid), True)

                    End If
                Next
            End If
        Next

        ' Pass 9. Leaders of this regime with column 6 up to 10 who belong to a persecuted cult,
        ' meaning they have a (zone, 100300 + cult) row, are affected. This test admits 0 and 8,
        ' which the recruitment pass excludes.
        For fid = 0 To game.Data.StringListObj(stringListId5).Length
            x = Val(game.Data.StringListObj(stringListId5).Data(fid, 5))
            total = Val(game.Data.StringListObj(stringListId5).Data(fid, 6))
            If x = regimeId And total <= 10 Then
                z = Val(game.Data.StringListObj(stringListId5).Data(fid, 0))
                sLoc = game.Data.StringListObj(stringListId5).Data(fid, 3)
                sLoc2 = game.Data.StringListObj(stringListId5).Data(fid, 4)

                For fid2 = 1 To 6
                    If SFactionpermanent(fid2) = PolicyPersecute Then

                        selectedZoneID = game.Data.StringListObj(stringListId6).FindRow2(0, z, 1, 100300 + fid2)
                        If selectedZoneID > -1 Then

                            rre = Val(game.Data.StringListObj(stringListId5).Data(fid, 20))
                            rr = Val(game.Data.StringListObj(stringListId5).Data(fid, 19))

                            ' Eternity and Mystic members leave the cult: their membership row is
                            ' removed and they lose a third of column 20. A value of 45 drops by
                            ' 15 to 30.
                            If fid2 = factionEternity Or fid2 = factionMystic Then

                                total = CInt(rre / 3)
                                rre = rre - total


                                game.Data.StringListObj(stringListId6).RemoveRow(selectedZoneID)
                                game.Data.StringListObj(stringListId5).Data(fid, 20) = rre.ToString
                                Helper_LeaderRelationLog(z, "-" & total.ToString & " due to Leader feeling forced to leave the " & factionN(fid2) & ".")
                                AddLeaderLog(z, "Leader left the '" & factionN(fid2) & "'.")
                                effectList.Add(sLoc & " " & sLoc2 & " left the '" & factionN(fid2) & "' due to your policy. Rel -" & total.ToString & ".", 1, 0, 0, 0, 0, 0, False, False)
                            Else


                                ' Members of the other cults stay but lose a fixed amount: 3 for
                                ' the Shadow Sect, 1 for the Anima Circle, 2 for the Church and
                                ' the Apocrypha Order. The loss applies only when column 20 is at
                                ' least that amount, so the value cannot go below 0.
                                If fid2 = factionS Then total = 3
                                If fid2 = factionBS Then total = 1
                                If fid2 = factionChurch Then total = 2
                                If fid2 = factionApoc Then total = 2

                                If rre >= total Then
                                    rre = rre - total
                                    game.Data.StringListObj(stringListId5).Data(fid, 20) = rre.ToString
                                    Helper_LeaderRelationLog(z, "-" & total.ToString & " due to Leader feeling persecuted for being a follower of " & factionN(fid2) & ".")

                                End If
                            End If
                        End If
                    End If


                Next
            End If
        Next

        ' Zone reports. Every Col1 entry whose Data1 matches a zone of this regime becomes a
        ' bullet row. Follower shares are listed for zones of this regime and of AI regimes, read
        ' after all passes.
        Dim reportStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))
        For selectedZoneID = 0 To game.Data.StringListObj(stringListId9).Length
            z = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 0))
            i = Val(game.Data.StringListObj(stringListId9).Data(selectedZoneID, 8))

            r = game.HandyFunctionsObj.GetRegimeByID(i)


            If r > -1 Then

                If i = regimeId Then
                    For fid = 0 To Col1.Counter
                        If z = Col1.Data1(fid) Then
                            sLoc = "• " & Col1.Id(fid)
                            game.Data.StringListObj(reportStringListId).AddRowWithData(i.ToString, z.ToString, sLoc, "99", "0", "cult_follower", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    Next
                End If


                If i = regimeId Or game.Data.RegimeObj(r).AI = True Then


                    For fid = 1 To 6
                        x = Val(game.Data.StringListObj(stringListId10).GetData2(0, z, 1, "cult" & fid.ToString & "_follower", 2))
                        If x > 0 Then
                            sLoc = factionN(fid) & " followers approximate " & x.ToString & "% of Populace."
                            game.Data.StringListObj(reportStringListId).AddRowWithData(i.ToString, z.ToString, sLoc, "99", "0", "cult_follower", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                        End If
                    Next
                End If
            End If
        Next

        ' The national report is built only when at least one cult is present. It shows counts,
        ' total share, average relation, the lines gathered in effectList, and each cult's share,
        ' policy label, relation and strength.
        If cult_count > 0 Then

            sLoc = "There are " & cult_count.ToString & " Cults active in your <NATION>." & vbNewLine

            sLoc = sLoc & vbNewLine

            sLoc = sLoc & TotalCultFollower.ToString & "% of your Populace is a follower of a Cult." & vbNewLine

            sLoc = sLoc & "Your current average relation level with Cult leadership is " & cult_averageRelation.ToString & "." & vbNewLine
            sLoc = sLoc & vbNewLine


            If effectList.Counter > -1 Then
                sLoc = sLoc & "NATIONAL CULT EFFECTS " & vbNewLine & vbNewLine

                For fid = 0 To effectList.Counter
                    sLoc = sLoc & "• " & effectList.Id(fid)
                    sLoc = sLoc & vbNewLine
                Next
                sLoc = sLoc & vbNewLine
            End If

            sLoc = sLoc & "CULT FOLLOWERS OVERVIEW  " & vbNewLine & vbNewLine

            For fid = 1 To 6
                If SFactionfollower(fid) > 0 Then
                    sLoc = sLoc & factionN(fid) & " is followed by " & SFactionfollower(fid).ToString & "% of your Populace." & vbNewLine


                    ' factionP is indexed by the stored policy, which the first loop clamped to at
                    ' most 3.
                    sLoc = sLoc & "• Your policy versus them is '" & factionP(SFactionpermanent(fid)) & "'." & vbNewLine


                    sLoc = sLoc & "• Your relation with Cult leadership is " & SFactionr(fid).ToString & "." & vbNewLine
                    sLoc = sLoc & "• Their religious strength and appeal has rating " & SFactionvalue(fid).ToString & " (Eff.strength:" & SFactioneffective_strength(fid).ToString & " ). " & vbNewLine
                    sLoc = sLoc & vbNewLine

                End If
            Next

            Helper_AddDetailedCustomReport("Cults and Sects", "", 1, regimeId, sLoc)

        End If

        ' Saves this turn's results for the next call: relation after policy drift, stored
        ' strength, the clamped policy, the recomputed national share, and the summary entries.
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult_count", 2, cult_count, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult_relation", 2, cult_averageRelation, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult_totalFollower", 2, TotalCultFollower, True)

        For fid = 1 To 6
            game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult" & fid.ToString & "_relation", 2, SFactionr(fid), True)
            game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult" & fid.ToString & "_strength", 2, SFactionvalue(fid), True)
            game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult" & fid.ToString & "_policy", 2, SFactionpermanent(fid), True)
            game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult" & fid.ToString & "_follower", 2, SFactionfollower(fid), True)
        Next

        ' After a seeding turn these store 0 and 1, so seeding does not repeat on the next call;
        ' otherwise the loaded values are stored back unchanged.
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult_initialize", 2, cult_generate, True)
        game.Data.StringListObj(stringListId2).SetData2(0, regimeId, 1, "cult_active", 2, cult_remain_active, True)


    End Sub


End Class
