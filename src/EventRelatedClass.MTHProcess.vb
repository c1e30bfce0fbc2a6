Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs the per-turn MTH update. Blocks guarded by IsPlayerTurn run once per round, on the
    ''' turn of the first awake regime. Contract checks, closing regime-run auctions and the
    ''' top-MTH pick run on every regime's turn, for the regime whose turn it is. Relations are
    ''' stored on a -50..50 scale and shifted by +50 wherever they are compared with 0..100
    ''' thresholds.
    ''' </summary>
    Public Sub MTH_Process()
        ' Every local of the method is declared here and lives for the whole run. Scratch names
        ' such as Parse to Parse6, Value1 to Value15, OtherID, n and SlotIdx are reused section
        ' after section with different meanings. A value left by one section must not be read by
        ' the next. Each section re-reads what it needs from the string lists and writes its
        ' results back before the next section starts.
        Dim MTHID, AuctionType, Regime, AuctionMTH, MinBid, ShareCount, AuctionRound, AuctionActive, OtherID, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, SeaZoneID, Value12, Value13, Value14, Value15, SFIndex, SFID, SFType, SFPower, NeighbourZone, NeighbourOwner As Integer
        ' DataLib and TradeLib name the libraries passed to CheckStringlistID and FindLibVar.
        ' Several lookups below spell the same library names as literals instead. Renaming a
        ' library therefore means changing both these variables and those literals.
        Dim DataLib As String = "SE_Data"
        Dim FoundForce, FoundDestroyed As Boolean
        Dim i, MaxY, MaxX, HexX, HexY, Direction, n, SlotIdx, OldTopMTH, TopZone, RegimeId, RegimeP As Integer
        ' FirstActive stays -1 until the scan below finds an awake regime. The scan starts at slot
        ' 2, so any value it finds is 2 or more.
        Dim FirstActive As Integer = -1
        ' IsPlayerTurn gates every once-per-round section. It starts False, so on any other
        ' regime's turn those sections are skipped. Only contract checks, regime-run auction
        ' resolution and the top-MTH pick run then.
        Dim IsPlayerTurn As Boolean = False
        Dim Title, MsgText, MTHName As String
        Dim StringListAuctions, StringListBasicMTH, StringListBids, StringListLeader, StringListNavy, StringListMisc, StringListLog, StringListRandom, StringListRegime, StringListRegimeStatus, StringListMTHB, StringListMTHData, StringListIncome, StringListTrade, StringListMTHStats, StringListMTH, StringListZoneOwner, StringListMTHRelations, StringListZoneOwnerB, StringListZoneData, StringListGeneral, StringListSeaZones As Integer
        Dim Parse, Parse2, Parse3, Parse4, Parse5, Parse6, PeaceChance, TopMTH, TopCount, TopShips As Integer
        Dim TradeLib As String = "SE_Trade"
        Dim ZOC, ZOC2, Weight1, Weight2, ContractX, ContractY, ContractX2, ContractY2, FirstID, d As Integer
        Dim Check As Boolean
        Dim ZoneList As SimpleList
        Dim NewHex As Coordinate
        Dim CinNr, CinList, CinNr2, CinList2, CinNr3, CinList3 As Integer
        Dim MTHName1, MTHName2 As String
        Dim LeaderStat, MTHRelation, AllianceWith, AlliancePartner, Autocracy, Feat, Government, Divider, PercentHeld, AllianceRound, GraceRounds, PositionsTotal, LeadersGood, LeadersNeed, LeadersPool, LeadersTot As Integer
        Dim Seeded As Random
        Dim PercentNeed, PartnerNr, RoundsPassed As Integer
        Dim TimeFactor, ShortFactor As Single
        Dim RelationLoss, NewRelation, CurRelation As Integer
        Dim Aggression, CrewUsable, FeatB, ZoneCount, Ships, Skill, SubFeat, Stat1Bonus, Stat2Bonus, Stat3Bonus, Stat7Bonus, Stat14Bonus, Stat13Bonus As Integer
        Dim LogText As String
        Dim Aggr, WarCount, MyShips, MySkill, Target, ShipsA, ShipsB, ModRel, WarStatus, FeatC, ZoneRowA As Integer
        Dim Threats, Borders, Slots As SimpleList
        Dim AggrA, AggrB, Fist, Heart, AggrBOrig, ShipsOrig, RelT, WarChance, WarChanceCap As Integer
        Dim PeaceMult As Single
        Dim StrengthA, StrengthB, SkillA, SkillB, TargetStatus, OtherStatus, Reserve, Roll, EnemyZones As Integer
        Dim EnemyZoneList As SimpleList
        Dim OwnZones, TargetRelation, FreeShips, Used0, Used1, Used2, Used3, ZoneRowB, HoldChance As Integer
        Dim Attack As Boolean
        Dim EnemyAggr, EnemyShips, EnemySkill, AttackSize, BattleZone, SizeBonusA, SizeBonusB, FishBonusA, FishBonusB, FortBonus, RollB As Integer
        Dim EnemyPerZone As Single
        Dim FeatA, FeatB2, FistA, FistBonus As Integer
        Dim Flee As Boolean
        Dim HeartB, HeartBonus As Integer
        Dim LossModA, LossModB As Single
        Dim NameA, NameB, Execution As String
        Dim RollA As Integer
        Dim BattleZones As SimpleList
        Dim ZoneRowC As Integer
        Dim Slots2 As SimpleList
        Dim LandPower, ZOC3 As Integer
        Dim PowerFactor As Single
        Dim NameA2, NameB2 As String
        Dim EnemyDensity As Single
        Dim ZoneTaken As Boolean
        Dim EnemyShipsB As Integer
        Dim OwnDensity As Single
        Dim InBattleA, InBattleB, LossA, LossB As Integer
        Dim ZoneName As String
        Dim Aggr2, Treasury, CurrentSupport, Democracy, PaidTotal, DividendPaid, EarnedPlus, Earned, Enforce, Expansionist, Feat2, Greed, Leader, Meritocracy, NewSupport, OwnStock, DividendShare, ZoneCount2, Ships2, ShipsLast, Skill2, Threshold, TotalStock As Integer
        Dim Support() As Integer
        Dim RegNr1, RegNr2, RegID1, RegNr3, RegID2 As Integer
        Dim IsAlly As Boolean
        Dim RegNr4, RegID3, RegID4, GreedMult As Integer
        Dim IsAlly2 As Boolean
        Dim LeaderText As String
        Dim RegNr5, RegNr6, Shares, Holder, HolderNr As Integer
        Dim PaidText As String
        Dim Credits As Integer
        Dim NoPayText As String
        Dim Holder2, HolderNr2, Shares2, Influence As Integer
        Dim InfluenceText As String
        Dim AuctionID, SellCount, SellPressure, Treasury2, Expansionist2, Feat3, Greed2, LastAuction, OwnStock2, Price, ZoneCount3, Ships3, ShipsBought, ShipsLast2, TotalStock2 As Integer
        Dim Seen As SimpleList
        Dim Liquidity As Single
        Dim RegNr7 As Integer
        Dim Resolve As Boolean
        Dim SellerNr, BestBid, BestBidder As Integer
        Dim BestNr As Integer = 0
        Dim BidRows As SimpleList
        Dim WinnerName As String
        Dim LostBids As SimpleList
        Dim MTHName3 As String
        Dim PortMod As Single
        Dim PortPct, WinnerStock, OwnStock3, SellerNr2, SellerStock, Treasury3, Credits2, SellerNr3 As Integer
        Dim MTHName4 As String
        Dim Treasury4, Earned2, Expansionist3, OwnStock4, Area, ZoneCount4, Ships4, TotalStock3, EnemyFleet, Build, MaxBuild, Needed As Integer
        Dim Postpone As Boolean
        Dim Rivals As SimpleList
        Dim BuildBase As Integer
        Dim NeedRatio, EnemyRatio As Single
        Dim BasePrice As Coordinate
        Dim Spare, LiqMod, PriceMod, Caution, UsedA, UsedB, UsedC, UsedD, RivalShips, RivalRel, RivalStatus, Feat4, TreasuryBefore As Integer
        Dim SpentText As String
        Dim Spent, ShipCost As Integer
        Dim PopZones, Slots3 As SimpleList
        Dim SlotIdx2, OwnerMTH, OwnerTreasury, OwnStock5, HeldStock, TotalStock4, ContractCount, ContractShips, Frequency, ActiveCount As Integer
        Dim PortZones As SimpleList

        ' Slots 0 and 1 are never considered. The first awake regime from slot 2 up marks the
        ' turn on which the once-per-round blocks run. If no regime is awake, FirstActive
        ' stays -1 and none of them run.
        For i = 2 To game.Data.RegimeCounter
            ' Sleep is the only test, so the AI flag plays no part here. An AI regime can be the
            ' one whose turn triggers the once-per-round work.
            If Not game.Data.RegimeObj(i).Sleep Then
                FirstActive = i
                Exit For
            End If
        Next i
        ' game.Data.Turn is compared as a slot number, the same numbering the scan above uses. The
        ' once-per-round sections therefore run on the turn of the lowest-numbered awake regime
        ' from slot 2 up. If that regime falls asleep later in the game, the trigger moves to the
        ' next awake slot.
        If FirstActive = game.Data.Turn Then IsPlayerTurn = True

        ' Every handle below is resolved the same way: CheckStringlistID gives an id for a library
        ' name and number, and GetStringListByID turns it into the index used with
        ' game.Data.StringListObj. This first lookup goes through DrawMod.TGame rather than game.
        ' All later reads and writes index StringListObj with these handles, so they must all be
        ' resolved before any section runs.
        StringListRegime = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(DataLib, 210, 0, 0))
        StringListSeaZones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataLib, 123, 0, 0))
        StringListRegimeStatus = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataLib, 143, 0, 0))
        StringListMisc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataLib, 308, 0, 0))
        StringListZoneData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataLib, 160, 0, 0))
        StringListGeneral = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DataLib, 157, 0, 0))
        StringListBasicMTH = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeLib, 251, 0, 0))
        StringListLeader = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        ' In the MTH list, as the code below uses it, column 0 holds the MTH id, column 1 its
        ' treasury, column 2 the flag read as Regime and column 3 its name. FindRow on column 0
        ' returning -1 is how the method tells that an MTH no longer exists, both for contracts
        ' and for alliances.
        StringListMTH = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeLib, 252, 0, 0))
        ' StringListMTHB and StringListZoneOwnerB hold the same list ids as StringListMTH and
        ' StringListZoneOwner, so writes through either name change the same rows.
        StringListMTHB = StringListMTH
        ' In the zone owner list, column 0 is a sea zone id and column 1 the MTH that holds it.
        ' Several sections count an MTH's zones with a full scan for rows whose column 1 matches.
        ' The battle section changes column 1 when a zone is captured.
        StringListZoneOwner = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeLib, 253, 0, 0))
        StringListZoneOwnerB = StringListZoneOwner
        StringListMTHStats = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeLib, 254, 0, 0))
        StringListRandom = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        StringListTrade = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        ' Each navy contract row, as read below, holds the MTH in column 0, the regime in column 1
        ' and the contract type in column 2. It holds one hex in columns 3 and 8 and another in
        ' columns 4 and 9, a ship count in column 5, and the first and last active rounds in
        ' columns 6 and 7. Three parts of this method read this list: removal, expiry reports and
        ' the top-MTH pick.
        StringListNavy = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))
        StringListMTHData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        StringListIncome = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 400, 0, 0))
        StringListMTHRelations = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        ' Auction rows and their bids are linked by the auction id in column 0 of both lists. An
        ' auction is opened in one round and resolved at least one round later. Resolving it
        ' deletes the auction row and every bid row with the same id.
        StringListAuctions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0))
        StringListBids = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0))
        ' Log rows written by this method hold the MTH id in column 0, the round in column 1, a
        ' category code in column 2 and the text in column 3, followed by empty fields. The
        ' cleanup below reads only columns 1 and 2, and the category decides how long a row is
        ' kept.
        StringListLog = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))

        'Do Once Per Turn: keep MTH relations within -50..50
        If IsPlayerTurn Then
            ' Relation rows in the trade list are read with GetData3, which matches the MTH in
            ' column 0, the regime in column 1 and the key "relation" in column 2, and returns
            ' column 3. Every regime slot from 2 up is clamped, awake or not, and the clamped
            ' value is written back even when it did not change. Later sections move relations up
            ' and down, so this pass restores the -50..50 range once per round before they run.
            For i = 0 To game.Data.StringListObj(StringListMTH).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 2)))
                If Regime = 1 Then
                    For n = 2 To game.Data.RegimeCounter
                        OtherID = game.Data.RegimeObj(n).id
                        Parse = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, OtherID, 2, "relation", 3)))
                        If Parse > 50 Then Parse = 50
                        If Parse < -50 Then Parse = -50
                        game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, OtherID, 2, "relation", 3, Parse, False)
                    Next n
                End If
            Next i
        End If

        'set "usedShips2" to "usedShips3", "usedShips1" to "usedShips2", "usedShips" to "usedShips1", "usedShips" to 0.
        If IsPlayerTurn Then
            For i = 0 To game.Data.StringListObj(StringListMTH).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 2)))
                ' Any MTH row with column 2 above 1 is set to 1 here, so the later "Regime =
                ' 1" filters only skip rows with 0 or below. This pass comes before the other
                ' once-per-round blocks so they all see the new value.
                If Regime > 1 Then
                    game.Data.StringListObj(StringListMTH).Data(i, 2) = "1"
                    Regime = 1
                End If
                ' The history shifts oldest first; reversing the order would copy the same
                ' value into every slot. usedShips is left at 0, so the reserve and
                ' construction maths later in this method read it as 0.
                If Regime = 1 Then
                    ' The history lives in the MTH data list, read and written with GetData2 and
                    ' SetData2. Those calls key on the MTH in column 0 and a name in column 1,
                    ' with the value in column 2. Example: usedShips, usedShips1, usedShips2 and
                    ' usedShips3 holding 9, 6, 4 and 2 become 0, 9, 6 and 4, and the oldest value
                    ' 2 is dropped.
                    Parse = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips2", 2)))
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "usedShips3", 2, Parse, True)
                    Parse = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips1", 2)))
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "usedShips2", 2, Parse, True)
                    Parse = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips", 2)))
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "usedShips1", 2, Parse, True)
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "usedShips", 2, 0, True)
                End If
            Next i

            'remove old log rows:
            For i = game.Data.StringListObj(StringListLog).Length To 0 Step -1
                ' Parse is the row's age in rounds as a negative number. Rows with a code
                ' below 50000 go after 10 rounds. Zone capture and loss rows, written with
                ' codes 100000 + zone and 50000 + zone, stay for 30 rounds.
                Parse = CInt(Val(game.Data.StringListObj(StringListLog).Data(i, 1))) - game.Data.Round
                ' Parse2 is the category code from column 2. The codes this method writes for
                ' ordinary entries (1, 3, 4, 7, 9, 10, 11, 12 and 13) are all under 50000, so they
                ' fall under the shorter limit.
                Parse2 = CInt(Val(game.Data.StringListObj(StringListLog).Data(i, 2)))
                ' Example: a row from round 20 read in round 31 gives -11 and is removed if its
                ' code is under 50000. A zone row from round 20 survives until round 51, when -31
                ' passes the second test. A row exactly 10 or 30 rounds old is kept, because both
                ' tests are strict.
                If Parse < -10 And Parse2 < 50000 Then
                    game.Data.StringListObj(StringListLog).RemoveRow(i)
                ElseIf Parse < -30 Then
                    game.Data.StringListObj(StringListLog).RemoveRow(i)
                End If
            Next i
        End If

        'remove contracts whose sea zones are no longer connected to the MTH:
        RegimeP = game.Data.RegimeObj(game.Data.Turn).id
        ' ZOC is the hex library variable whose value is read as a hex's zone id.
        ZOC = DrawMod.TGame.Data.FindLibVar("Zones", DataLib)
        ' Both flags start False on every call. Each turn can therefore add at most one
        ' "destroyed" and one "Force Majeure" cinematic, no matter how many contracts are dropped.
        FoundForce = False
        FoundDestroyed = False
        ' Walks backwards because matching contracts are removed in place. Only contracts of
        ' the regime whose turn it is are checked, and only those active this round (start
        ' round in column 6 <= round <= end round in column 7).
        For n = game.Data.StringListObj(StringListNavy).Length To 0 Step -1
            ' Column 0 is the MTH, column 1 the regime and column 2 the contract type. Only rows
            ' of the regime whose turn it is go further, so each regime's contracts are checked on
            ' its own turn and never on anyone else's.
            OtherID = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 0)))
            Value1 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 1)))
            Value2 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 2)))
            If Value1 = RegimeP Then
                Value6 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 6)))
                Value7 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 7)))
                ' A contract outside its rounds, not yet started or already past its last round,
                ' is left untouched here even if its zones were lost. It can still be picked up in
                ' a later round once it becomes active.
                If Value6 <= game.Data.Round And Value7 >= game.Data.Round Then
                    ContractX = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 3)))
                    ContractY = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 8)))
                    ContractX2 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 4)))
                    ContractY2 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 9)))
                    FirstID = ContractX2
                    ' A fresh list for each contract keeps the zones gathered for one contract
                    ' from counting for the next.
                    ZoneList = New SimpleList()
                    ' For contract types other than 2, column 4 is used directly as the sea
                    ' zone id. For type 2, columns 4 and 9 are a hex, and the contract is tied
                    ' to every sea zone next to it, meaning zones whose row has 2 in column 1.
                    If Value2 <> 2 Then
                        ZoneList.AddWeight(FirstID, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If Value2 = 2 Then
                        For Direction = 1 To 6
                            ' All six neighbours of the hex in columns 4 and 9 are tried. Those
                            ' off the map are skipped through onmap, so a hex on the map edge is
                            ' checked against fewer zones.
                            NewHex = game.HandyFunctionsObj.HexNeighbour(ContractX2, ContractY2, 0, Direction)
                            If NewHex.onmap Then
                                ' The hex's "Zones" library variable gives the zone id, which is
                                ' then looked up by column 0 in the sea zone list.
                                Parse = game.Data.MapObj(0).HexObj(NewHex.x, NewHex.y).GetHexLibVarValue(ZOC)
                                Parse2 = CInt(Val(game.Data.StringListObj(StringListSeaZones).GetData(0, Parse, 1)))
                                'only sea zones qualify
                                If Parse2 = 2 Then
                                    ZoneList.AddWeight(Parse, 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        Next Direction
                    End If

                    ' The contract survives if the MTH in column 0 still owns at least one of
                    ' the listed zones. A type 2 hex with no neighbouring sea zone leaves the
                    ' list empty, so its contract is always removed.
                    Check = False
                    For d = 0 To ZoneList.Counter
                        ' GetData finds the zone owner row by zone id in column 0 and returns
                        ' column 1. Check is never cleared inside the loop, so a single zone still
                        ' held by the contract's MTH keeps the whole contract.
                        Parse = CInt(Val(game.Data.StringListObj(StringListZoneOwner).GetData(0, ZoneList.Id(d), 1)))
                        If Parse = OtherID Then
                            Check = True
                        End If
                    Next d
                    ' Removal depends only on zone ownership. The contract's rounds and type play
                    ' no further part once the contract reaches this point.
                    If Not Check Then
                        ' FindRow returns -1 once the MTH row is gone, and that case is
                        ' reported as destroyed; otherwise it is reported as Force Majeure.
                        ' Messages go only to human regimes, but the contract row is removed
                        ' for AI regimes too.
                        Parse = game.Data.StringListObj(StringListMTHB).FindRow(0, OtherID)
                        If Parse = -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                            Title = "MTH has been destroyed"
                            MsgText = "Due to the loss of Sea Zone(s) an MTH has been destroyed. One or more Contracts are now void."
                            ' FoundDestroyed and FoundForce limit each kind of message to one
                            ' cinematic per pass, however many contracts fall away.
                            If Not FoundDestroyed Then
                                ' The cinematic number is one more than a tenth of the highest
                                ' column 0 value in the list given by RuleVar(971). CInt rounds
                                ' half to even, so a highest value of 47 gives 5 and then 6, while
                                ' 45 gives 4 and then 5.
                                CinList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                                CinNr = game.Data.StringListObj(CinList).GetHighestValue(0, False)
                                CinNr = CInt(CinNr / 10)
                                ' A negative result is raised to 0, so the number passed to
                                ' Helper_AddCinematic is always at least 1.
                                If CinNr < 0 Then CinNr = 0
                                CinNr += 1
                                Helper_AddCinematic(CinNr, Title, MsgText, "", "shadow/navyassets/navy1.jpg", 3, -1, Nothing, -1, -1, "", "")
                            End If
                            ' The flag is set even when no cinematic was added because one already
                            ' exists. That keeps every later destroyed contract in this pass
                            ' silent.
                            FoundDestroyed = True
                        ElseIf Not game.Data.RegimeObj(game.Data.Turn).AI Then
                            MTHName1 = game.Data.StringListObj(StringListMTHB).Data(Parse, 3)
                            Title = "Force Majeure"
                            MsgText = MTHName1 & " MTH declares 'Force Majeure' on one or more Contracts due to loss of Sea Zone(s)."
                            If Not FoundForce Then
                                CinList2 = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                                CinNr2 = game.Data.StringListObj(CinList2).GetHighestValue(0, False)
                                CinNr2 = CInt(CinNr2 / 10)
                                If CinNr2 < 0 Then CinNr2 = 0
                                CinNr2 += 1
                                Helper_AddCinematic(CinNr2, Title, MsgText, "", "shadow/navyassets/navy1.jpg", 3, -1, Nothing, -1, -1, "", "")
                            End If
                            FoundForce = True
                        End If
                        ' Rows are removed while walking from the end towards 0. The rows still to
                        ' be visited keep their indices, so none is skipped or visited twice.
                        game.Data.StringListObj(StringListNavy).RemoveRow(n)
                    End If
                End If
            End If
        Next n

        'Actions: report expiring MTH naval contracts
        RegimeP = game.Data.RegimeObj(game.Data.Turn).id
        ' FoundForce is reused here to mean "an expiry cinematic was already added this turn".
        ' This pass reads the list left after the removals above, so a contract voided a moment
        ' ago is not also reported as expiring.
        FoundForce = False
        For n = game.Data.StringListObj(StringListNavy).Length To 0 Step -1
            OtherID = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 0)))
            Value1 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 1)))
            Value2 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 2)))
            ' Only the current regime's contracts are reported, on its own turn, matching the
            ' removal pass.
            If Value1 = RegimeP Then
                Value6 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 6)))
                Value7 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 7)))
                ' Only type 2 contracts in their final round are reported. The list is only
                ' read here, so no row is removed.
                If Value7 = game.Data.Round AndAlso Value2 = 2 Then
                    Parse = game.Data.StringListObj(StringListMTHB).FindRow(0, OtherID)
                    ' A vanished MTH cannot be named, so its expiry is skipped for humans. AI
                    ' regimes get no report at all.
                    If Parse = -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                        Continue For
                    End If
                    ' For a human regime Parse is a valid row at this point, since the -1 case was
                    ' skipped above. For an AI regime this block does not run at all.
                    If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                        MTHName2 = game.Data.StringListObj(StringListMTHB).Data(Parse, 3)
                        Title = "Contract(s) expiration"
                        MsgText = MTHName2 & " MTH Contract(s) are expiring. Check your MTH Contracts Report for details."
                        If Not FoundForce Then
                            CinList3 = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                            CinNr3 = game.Data.StringListObj(CinList3).GetHighestValue(0, False)
                            CinNr3 = CInt(CinNr3 / 10)
                            If CinNr3 < 0 Then CinNr3 = 0
                            CinNr3 += 1
                            Helper_AddCinematic(CinNr3, Title, MsgText, "", "shadow/navyassets/navy3.jpg", 3, -1, Nothing, -1, -1, "", "")
                        End If
                        FoundForce = True
                    End If
                End If
            End If
        Next n

        'Alliances and leaders:
        If IsPlayerTurn Then
            ' Every regime slot from 2 up is handled, sleeping ones included, both for the
            ' alliance link check and for the leader drift below.
            For i = 2 To game.Data.RegimeCounter
                'process alliance:
                Parse = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, game.Data.RegimeObj(i).id, 1, "mthAlliance", 2)))
                ' A positive "mthAlliance" entry is read as the id of the allied MTH. FindRow on
                ' the MTH list then tells whether that MTH still exists.
                If Parse > 0 Then
                    Parse2 = game.Data.StringListObj(StringListMTH).FindRow(0, Parse)
                    If Parse2 < 0 Then
                        'mth disbanded
                        game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(i).id, 1, "mthLastAlliance", 2, 0, False)
                        ' Both entries are cleared, so a regime whose allied MTH vanished keeps no
                        ' last alliance either. The regime is then free of any link to that MTH.
                        game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(i).id, 1, "mthAlliance", 2, 0, False)
                    End If
                End If

                ' Leader rows hold the owning regime in column 5, the MTH tie in column 14, a flag
                ' in column 27, the job in column 6, the relation in column 20 and the leader id
                ' in column 0. Each regime's pass scans the whole list and picks out its own
                ' leaders.
                For n = 0 To game.Data.StringListObj(StringListLeader).Length
                    OtherID = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 5)))
                    If OtherID = game.Data.RegimeObj(i).id Then
                        Value1 = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 14)))
                        Value2 = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 27)))
                        Value6 = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 6)))
                        LeaderStat = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 20)))
                        ' Only this regime's leaders are handled, and only those with column
                        ' 27 below 1, column 20 above 0 and column 14 above 100000. Column 14
                        ' minus 100000 is the MTH they belong to.
                        If Value2 < 1 AndAlso Value1 > 100000 And Value2 < 1 AndAlso LeaderStat > 0 Then
                            ' MTHID is overwritten with the leader's MTH for this leader only. A
                            ' leader whose MTH no longer exists, where FindRow gives -1, is left
                            ' unchanged.
                            MTHID = Value1 - 100000
                            Parse2 = game.Data.StringListObj(StringListMTH).FindRow(0, MTHID)
                            MTHRelation = 0
                            If Parse2 > -1 Then
                                'Get MTH relation:
                                MTHRelation = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, OtherID, 2, "relation", 3)))
                                ' Shifting the MTH relation by +50 puts it on the same 0..100
                                ' scale as the leader's value in column 20, so the leader
                                ' drifts down towards the MTH's view.
                                MTHRelation += 50
                                ' AllianceWith is compared with OtherID, the regime that owns the
                                ' leader. The allied rates therefore apply only when the leader's
                                ' own regime is the alliance partner of the leader's MTH.
                                AllianceWith = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "alliance", 2)))
                                Value7 = 0
                                Value8 = LeaderStat
                                ' The drop per round depends on the alliance and the job. Not
                                ' allied: 2 if above the MTH relation, else 0. Allied in job
                                ' 4, 5 or 10: 1 if above, else 0. Allied in job 1: 4 if above,
                                ' else 2. Allied in any other job: 3 if above, else 1. The
                                ' value never goes below 1.
                                If AllianceWith = OtherID Then
                                    ' Example: an allied leader in job 1 with relation 70, against
                                    ' an MTH relation of 10 (60 after the shift), loses 2 + 2 = 4
                                    ' and ends at 66. A leader of a non-allied regime already at
                                    ' or below the MTH's view loses nothing.
                                    If Value6 = 4 Or Value6 = 5 Or Value6 = 10 Then
                                        If LeaderStat > MTHRelation Then Value7 = 1
                                    ElseIf Value6 = 1 Then
                                        If LeaderStat > MTHRelation Then Value7 = 2
                                        Value7 += 2
                                    Else
                                        If LeaderStat > MTHRelation Then Value7 = 2
                                        Value7 += 1
                                    End If
                                ElseIf LeaderStat > MTHRelation Then
                                    Value7 = 2
                                End If
                                ' The floor of 1 means column 20 never reaches 0 through this
                                ' drift, however long it goes on.
                                LeaderStat -= Value7
                                If 1 > LeaderStat Then LeaderStat = 1
                                ' Value8 becomes the actual drop after the floor of 1, so a
                                ' leader already at 1 logs nothing.
                                Value8 -= LeaderStat
                                ' Value3 is the leader id from column 0. It is used only to file
                                ' the log entry under the right leader.
                                Value3 = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 0)))
                                If Value8 > 0 Then
                                    Helper_LeaderRelationLog(Value3, "Had -" & Value8.ToString() & " relation due to Leaders MTH having lower relation and/or for not being in a SHQ/Gov/Director job.")
                                End If
                                game.Data.StringListObj(StringListLeader).Data(n, 20) = LeaderStat.ToString()
                            End If
                        End If
                    End If
                Next n
            Next i

            ' This pass reads the MTH list through StringListMTHB, which holds the same handle. It
            ' works per MTH rather than per regime and only touches MTHs with flag 1 that have an
            ' alliance.
            For i = 0 To game.Data.StringListObj(StringListMTHB).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 2)))
                If Regime = 1 Then
                    Government = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "government", 2)))
                    Autocracy = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "autocracy", 2)))
                    Feat = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "feat", 2)))
                    AlliancePartner = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "alliance", 2)))
                    ' A positive "alliance" entry is the partner regime's id. If that regime's
                    ' "mthAlliance" is no longer set, this MTH's side is cleared and no alliance
                    ' work is done for it this round.
                    If AlliancePartner > 0 Then
                        Parse = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, AlliancePartner, 1, "mthAlliance", 2)))
                        If Parse < 1 Then
                            'remove old junk:
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "alliance", 2, 0, False)
                        Else
                            ' Seeding with GameID and MTHID gives each MTH the same base need
                            ' and divider every round of a game. The targets only move when
                            ' government, autocracy or feat change. Next(40, 60) yields 40..59
                            ' and Next(3, 7) yields 3..6.
                            Seeded = New Random(game.Data.GameID + MTHID * 5000)
                            Parse2 = Seeded.Next(40, 60)
                            Parse3 = Seeded.Next(3, 7)
                            If Government > 0 Then
                                Parse2 -= 20
                                Parse3 += 1
                            End If
                            If Autocracy > 0 Then
                                Parse2 += 20
                                Parse3 -= 1
                            End If
                            If Feat = 11 Then
                                Parse2 -= 10
                                Parse3 += 1
                            End If
                            If Feat = 12 Then
                                Parse2 += 10
                                Parse3 -= 1
                            End If
                            ' The clamps keep the need in 25..75 percent and the divider in
                            ' 3..6 before the shortfall cuts below. A need of at least 25
                            ' keeps the held/need ratios below from dividing by zero.
                            If Parse2 > 75 Then Parse2 = 75
                            If Parse2 < 25 Then Parse2 = 25
                            If Parse3 < 3 Then Parse3 = 3
                            If Parse3 > 6 Then Parse3 = 6
                            ' The need is recomputed from the seeded values and stored every
                            ' round. A change made elsewhere to "alliancePercentageNeed" therefore
                            ' lasts only until the next once-per-round pass.
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "alliancePercentageNeed", 2, Parse2, True)
                            Divider = Parse3
                            ' "idealAllianceDivider" keeps the value before the shortfall cuts.
                            ' "allianceDivider" is written again below once the held share is
                            ' known.
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "allianceDivider", 2, Parse3, True)
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "idealAllianceDivider", 2, Parse3, True)
                            PercentNeed = Parse2
                            LeadersGood = 0
                            LeadersTot = 0
                            LeadersPool = 0
                            LeadersNeed = 0
                            PositionsTotal = 0
                            ' PositionsTotal counts all of the partner's active leaders in
                            ' jobs 4, 5 or 10. LeadersGood counts only this MTH's leaders in
                            ' those jobs, and LeadersPool this MTH's leaders in job 1.
                            For n = 0 To game.Data.StringListObj(StringListLeader).Length
                                ' Only leaders of the partner regime are counted, and of those
                                ' only the ones with column 27 below 1.
                                OtherID = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 5)))
                                If OtherID = AlliancePartner Then
                                    Value1 = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 14)))
                                    Value2 = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 27)))
                                    Value6 = CInt(Val(game.Data.StringListObj(StringListLeader).Data(n, 6)))
                                    If Value2 < 1 Then
                                        If Value6 = 4 Or Value6 = 5 Or Value6 = 10 Then
                                            PositionsTotal += 1
                                        End If
                                        ' A leader counts for this MTH when column 14 minus 100000
                                        ' equals MTHID. LeadersTot counts every such leader
                                        ' whatever its job, so pool leaders and job holders are
                                        ' both included.
                                        If Value1 > 100000 And Value2 < 1 AndAlso Value1 - 100000 = MTHID Then
                                            LeadersTot += 1
                                            If Value6 = 4 Or Value6 = 5 Or Value6 = 10 Then
                                                LeadersGood += 1
                                            End If
                                            If Value6 = 1 Then
                                                LeadersPool += 1
                                            End If
                                        End If
                                    End If
                                End If
                            Next n
                            ' Forcing at least one position keeps the percentage defined for a
                            ' partner without such jobs: 0 good leaders out of 1 gives 0
                            ' percent.
                            If PositionsTotal < 1 Then PositionsTotal = 1
                            ' Math.Floor truncates the percentage. Example: 3 of 8 positions gives
                            ' 37.5, stored as 37.
                            Parse2 = CInt(Math.Floor(100 * LeadersGood / PositionsTotal))
                            ' Example: 8 positions at a 50 percent need give ceil(4) + 1 = 5
                            ' leaders. With fewer than 2 pool leaders, the target is raised
                            ' above the MTH's total leader count whenever that count would
                            ' already meet it.
                            LeadersNeed = CInt(Math.Ceiling(PositionsTotal * PercentNeed / 100)) + 1
                            If LeadersPool < 2 And LeadersNeed <= LeadersTot Then
                                LeadersNeed = LeadersTot + 1
                            End If
                            PercentHeld = Parse2
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "alliancePercentage", 2, Parse2, True)
                            ' The divider drops further the more the held share falls short.
                            ' Example with need 50: held 40 passes the 1.25 test (-1, floor
                            ' 3), 30 passes 1.5 (-2, floor 2), and 25 passes 2 (-3, floor 2).
                            ' Below that the divider is 1, except with feat 11 and at least a
                            ' quarter of the need, which subtracts 4 and relies on the floor
                            ' of 1.
                            If PercentHeld < PercentNeed Then
                                If PercentHeld * 1.25 >= PercentNeed Then
                                    Divider -= 1
                                    If Divider < 3 Then Divider = 3
                                ElseIf PercentHeld * 1.5 >= PercentNeed Then
                                    Divider -= 2
                                    If Divider < 2 Then Divider = 2
                                ElseIf PercentHeld * 2 >= PercentNeed Then
                                    Divider -= 3
                                    If Divider < 2 Then Divider = 2
                                ElseIf PercentHeld * 4 >= PercentNeed And Feat = 11 Then
                                    Divider -= 4
                                Else
                                    Divider = 1
                                End If
                            End If
                            If Divider < 1 Then Divider = 1
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "allianceDivider", 2, Divider, True)
                            game.Data.StringListObj(StringListRegime).SetData2(0, AlliancePartner, 1, "mthLeadersGood", 2, LeadersGood, True)
                            game.Data.StringListObj(StringListRegime).SetData2(0, AlliancePartner, 1, "mthLeadersNeed", 2, LeadersNeed, True)
                            game.Data.StringListObj(StringListRegime).SetData2(0, AlliancePartner, 1, "mthLeadersPool", 2, LeadersPool, True)
                            game.Data.StringListObj(StringListRegime).SetData2(0, AlliancePartner, 1, "mthLeadersTot", 2, LeadersTot, True)
                            ' PartnerNr is the partner's slot. It is used to put the partner's
                            ' name into the log lines.
                            PartnerNr = game.HandyFunctionsObj.GetRegimeByID(AlliancePartner)
                            AllianceRound = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "allianceRound", 2)))
                            ' allianceRound is read as the round the alliance began. RoundsPassed
                            ' measures the time since then against the 10 grace rounds.
                            RoundsPassed = game.Data.Round - AllianceRound
                            GraceRounds = 10
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Alliance partner is " & game.Data.RegimeObj(PartnerNr).Name & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Alliance partner should give our Leaders " & PercentNeed.ToString() & "% of the " & PositionsTotal.ToString() & " Gov/SHQ/Director positions.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            If LeadersGood > 0 Then
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Currently " & LeadersGood.ToString() & " of our Leaders hold " & PercentHeld.ToString() & "% of these positions.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            Else
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Our Alliance partner still hasn't put a single one of our Leaders in Gov, SHQ or Director position.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                            ' After 10 grace rounds the penalty grows with both delay and
                            ' shortfall. Example: 15 rounds in, need 50 and held 20 give
                            ' TimeFactor 0.5, ShortFactor 0.6 and a loss of ceil(5 * 0.3) = 2.
                            ' It peaks at 5 per round once 20 rounds have passed with nothing
                            ' held.
                            If RoundsPassed > GraceRounds And PercentHeld < PercentNeed Then
                                ' TimeFactor grows by 0.1 per round after the grace rounds and is
                                ' capped at 1, so the full rate is reached 20 rounds in. Example:
                                ' 13 rounds in gives 0.3.
                                TimeFactor = CSng((RoundsPassed - GraceRounds) / 10)
                                If TimeFactor > 1 Then TimeFactor = 1
                                ' ShortFactor is the missing part of the need as a fraction. Held
                                ' 20 against a need of 50 leaves 0.6, and held 0 gives 1.
                                ShortFactor = 1.0F - CSng(PercentHeld / PercentNeed)
                                RelationLoss = CInt(Math.Ceiling(5 * TimeFactor * ShortFactor))
                                If PercentNeed - PercentHeld >= 10 Then
                                    If TimeFactor >= 1 Then
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Annoyed by Alliance partner not doing enough, they had more than enough time!", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    Else
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Annoyed by Alliance partner not doing enough, they should hurry up...", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                ElseIf TimeFactor >= 1 Then
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Our Alliance partner is not fully delivering. They truly should...", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Else
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Our Alliance partner is not fully delivering... Yet! We are hopeful.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                                If ShortFactor > 0 And RelationLoss = 0 AndAlso (Rnd() < TimeFactor And Rnd() < ShortFactor) Then
                                    RelationLoss += 1
                                End If
                                If RelationLoss > 0 Then
                                    ' The loss applies to the MTH's relation with the partner
                                    ' regime in the trade list. It is floored at -50 before it is
                                    ' stored.
                                    NewRelation = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, AlliancePartner, 2, "relation", 3)))
                                    NewRelation -= RelationLoss
                                    If NewRelation < -50 Then NewRelation = -50
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Relation with Alliance partner " & game.Data.RegimeObj(PartnerNr).Name & " worsened with -" & RelationLoss.ToString() & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, AlliancePartner, 2, "relation", 3, NewRelation, True)
                                    ' Cancelling is only possible once the full 20 rounds have
                                    ' passed and the relation is at or below -15. The roll
                                    ' must exceed relation + 100, about 29 percent of the time
                                    ' at -30 and 49 percent at -50.
                                    If TimeFactor >= 1 Then
                                        If NewRelation <= -15 Then
                                            If DrawMod.RandyNumber.Next(0, 100) > NewRelation + 100 Then
                                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "We have cancelled the Alliance with " & game.Data.RegimeObj(PartnerNr).Name & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                ' Cancelling clears both sides of the link and
                                                ' stores this MTH as the regime's last alliance.
                                                ' allianceRoundOffer is set 40 rounds ahead.
                                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "alliance", 2, 0, False)
                                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "allianceRound", 2, 0, False)
                                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "allianceRoundOffer", 2, game.Data.Round + 40, False)
                                                game.Data.StringListObj(StringListRegime).SetData2(0, AlliancePartner, 1, "mthAlliance", 2, 0, False)
                                                game.Data.StringListObj(StringListRegime).SetData2(0, AlliancePartner, 1, "mthLastAlliance", 2, MTHID, False)
                                            Else
                                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "We are tempted to cancel the Alliance at any moment.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                        ElseIf NewRelation <= -10 Then
                                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Relations are worsening. Soon we will need to contemplate cancelling the alliance.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        End If
                                    End If
                                End If
                            ElseIf PercentHeld >= PercentNeed Then
                                ' This branch also runs during the grace rounds, since it does not
                                ' test RoundsPassed. Meeting the need therefore raises the
                                ' relation from the first round of the alliance.
                                CurRelation = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, AlliancePartner, 2, "relation", 3)))
                                ' The reward grows with the margin: +1 at the need, +2 at need
                                ' + 8 and +3 at need + 16, capped at 50. This branch also runs
                                ' during the grace rounds.
                                If PercentHeld >= PercentNeed + 16 Then
                                    Parse4 = 3
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Our Alliance partner is EXTREMELY SOLID.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                ElseIf PercentHeld >= PercentNeed + 8 Then
                                    Parse4 = 2
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Our Alliance partner is VERY SOLID.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Else
                                    Parse4 = 1
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Our Alliance partner is SOLID.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                                CurRelation += Parse4
                                If CurRelation > 50 Then CurRelation = 50
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Relation with Alliance partner " & game.Data.RegimeObj(PartnerNr).Name & " went up with +" & Parse4.ToString() & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, AlliancePartner, 2, "relation", 3, CurRelation, True)
                            ElseIf PercentHeld < PercentNeed Then
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "13", "Alliance partner is not doing enough, but giving them some more time.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                    End If
                End If
            Next i
        End If

        'Crew and feat bonuses:
        If IsPlayerTurn Then
            ' Feat bonuses are applied once per round to each MTH with flag 1. They depend on how
            ' many crews its ships and zones allow.
            For i = 0 To game.Data.StringListObj(StringListMTHB).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 2)))
                If Regime = 1 Then
                    Ships = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ships", 2)))
                    Aggression = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "aggression", 2)))
                    Skill = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "skill", 2)))
                    FeatB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "feat", 2)))
                    SubFeat = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "subfeat", 2)))
                    ZoneCount = 0
                    ' The zone count is a full scan of the zone owner list for rows whose column 1
                    ' is this MTH.
                    For n = 0 To game.Data.StringListObj(StringListZoneOwnerB).Length
                        OtherID = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(n, 0)))
                        Value1 = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(n, 1)))
                        If Value1 = MTHID Then
                            ZoneCount += 1
                        End If
                    Next n
                    ' Each usable crew needs a held zone and two ships. Example: 5 zones and 7
                    ' ships give min(5, 3) = 3.
                    CrewUsable = Math.Min(ZoneCount, CInt(Math.Floor(Ships / 2)))
                    ' Feat 1 gives a fixed bundle per sub-feat whenever at least one crew is
                    ' usable; the size of CrewUsable does not matter. An unknown sub-feat
                    ' gives nothing.
                    If FeatB = 1 And CrewUsable > 0 Then
                        Stat2Bonus = 0
                        Stat3Bonus = 0
                        Stat1Bonus = 0
                        If SubFeat = 1 Then
                            Stat1Bonus = 50
                            Stat2Bonus = 12
                            Stat3Bonus = 5
                        End If
                        If SubFeat = 2 Then
                            Stat1Bonus = 12
                            Stat2Bonus = 50
                            Stat3Bonus = 5
                        End If
                        If SubFeat = 3 Then
                            Stat1Bonus = 12
                            Stat2Bonus = 12
                            Stat3Bonus = 20
                        End If
                        If SubFeat = 4 Then
                            Stat1Bonus = 25
                            Stat2Bonus = 25
                            Stat3Bonus = 10
                        End If
                        ' MTHStats rows are keyed by MTH in column 0 and a stat number in column
                        ' 1, with the value in column 2. Each bonus is added to the stored value,
                        ' so feat 1 raises the same stats again every round that a crew is usable.
                        If Stat2Bonus > 0 Then
                            Parse = CInt(Val(game.Data.StringListObj(StringListMTHStats).GetData2(0, MTHID, 1, 2, 2)))
                            Parse += Stat2Bonus
                            game.Data.StringListObj(StringListMTHStats).SetData2(0, MTHID, 1, 2, 2, Parse, True)
                        End If
                        If Stat3Bonus > 0 Then
                            Parse = CInt(Val(game.Data.StringListObj(StringListMTHStats).GetData2(0, MTHID, 1, 3, 2)))
                            Parse += Stat3Bonus
                            game.Data.StringListObj(StringListMTHStats).SetData2(0, MTHID, 1, 3, 2, Parse, True)
                        End If
                        If Stat1Bonus > 0 Then
                            Parse = CInt(Val(game.Data.StringListObj(StringListMTHStats).GetData2(0, MTHID, 1, 1, 2)))
                            Parse += Stat1Bonus
                            game.Data.StringListObj(StringListMTHStats).SetData2(0, MTHID, 1, 1, 2, Parse, True)
                        End If
                    End If
                    If FeatB = 2 And CrewUsable > 0 Then
                        ' Feat 2 scales with crews: 3 usable crews add 300 to stat 7 each
                        ' round.
                        Stat7Bonus = CrewUsable * 100
                        If Stat7Bonus > 0 Then
                            Parse = CInt(Val(game.Data.StringListObj(StringListMTHStats).GetData2(0, MTHID, 1, 7, 2)))
                            Parse += Stat7Bonus
                            game.Data.StringListObj(StringListMTHStats).SetData2(0, MTHID, 1, 7, 2, Parse, True)
                        End If
                    End If
                    If FeatB = 9 And CrewUsable > 0 Then
                        Stat13Bonus = 0
                        Stat14Bonus = 0
                        ' Feat 9 rolls once per crew. Gains are capped at 3 for stat 13 and 1
                        ' for stat 14 per round, so crews beyond a few only raise the odds of
                        ' reaching the caps.
                        For n = 1 To CrewUsable
                            ' Next(0, 100) yields 0..99 and the test uses <=, so each crew gains
                            ' stat 13 with a 31 percent chance. The stat 14 test below passes 7
                            ' percent of the time.
                            If DrawMod.RandyNumber.Next(0, 100) <= 30 Then
                                Stat13Bonus += 1
                            End If
                            If DrawMod.RandyNumber.Next(0, 100) <= 6 Then
                                Stat14Bonus += 1
                            End If
                        Next n
                        If Stat13Bonus > 3 Then Stat13Bonus = 3
                        If Stat14Bonus > 1 Then Stat14Bonus = 1
                        If Stat13Bonus > 0 Then
                            Parse = CInt(Val(game.Data.StringListObj(StringListMTHStats).GetData2(0, MTHID, 1, 13, 2)))
                            Parse += Stat13Bonus
                            game.Data.StringListObj(StringListMTHStats).SetData2(0, MTHID, 1, 13, 2, Parse, True)
                        End If
                        If Stat14Bonus > 0 Then
                            Parse = CInt(Val(game.Data.StringListObj(StringListMTHStats).GetData2(0, MTHID, 1, 14, 2)))
                            Parse += Stat14Bonus
                            game.Data.StringListObj(StringListMTHStats).SetData2(0, MTHID, 1, 14, 2, Parse, True)
                        End If
                    End If
                End If
            Next i
        End If

        'Naval threats, war and battles:
        If IsPlayerTurn Then
            ' This pass clears "shipsInBattle" for every MTH with flag 1 before any battle of this
            ' round is fought.
            For i = 0 To game.Data.StringListObj(StringListMTHB).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 2)))
                If Regime = 1 Then
                    ' Battle counts are cleared in a separate pass first. An MTH attacked
                    ' earlier in the main loop gets defender ships added before its own row is
                    ' reached, and clearing inside that loop would wipe them.
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "shipsInBattle", 2, 0, True)
                End If
            Next i
            ' Each MTH is a possible attacker in its own row and a possible defender in the rows
            ' of others. By the time a later row is read, battles from earlier rows may already
            ' have changed its ship count and zones.
            For i = 0 To game.Data.StringListObj(StringListMTHB).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(i, 2)))
                ' These three values are read before the flag test, so they are loaded even for
                ' MTHs that are then skipped.
                MyShips = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ships", 2)))
                Aggr = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "aggression", 2)))
                MySkill = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "skill", 2)))
                WarCount = 0
                ' An MTH with no ships neither weighs threats nor attacks. Other MTHs can still
                ' attack it.
                If Regime = 1 And MyShips > 0 Then
                    Threats = New SimpleList()
                    For n = 0 To game.Data.StringListObj(StringListMTHB).Length
                        OtherID = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(n, 0)))
                        If OtherID <> MTHID Then
                            Value2 = CInt(Val(game.Data.StringListObj(StringListMTHB).Data(n, 2)))
                            If Value2 = 1 Then
                                ' MTH relations are keyed by the pair of MTHs in columns 0 and 1
                                ' and a key in column 2. A "status" of 1 is treated as war
                                ' throughout this section.
                                ModRel = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, OtherID, 2, "relation", 3)))
                                WarStatus = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, OtherID, 2, "status", 3)))
                                ' Ship counts are read fresh for each pair. Losses from battles
                                ' already fought in this pass therefore show up in the threat
                                ' weights.
                                ShipsA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ships", 2)))
                                ShipsB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, OtherID, 1, "ships", 2)))
                                FeatC = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "feat", 2)))
                                ' The modified relation starts at relation + 70 and is lowered
                                ' by a random 0..14, by 46 percent of our aggression and by
                                ' 16. Example: relation 0, aggression 50, roll 7 gives 70 - 7
                                ' - 23 - 16 = 24, friendly before the fleet-size and war
                                ' penalties.
                                ModRel += 70
                                ModRel -= DrawMod.RandyNumber.Next(0, 15)
                                ModRel -= CInt(Aggr * 0.46)
                                ModRel -= 16
                                If FeatC = 8 Then
                                    'Maritime imperialists are hated
                                    ModRel -= 15
                                End If
                                If FeatC = 11 Then
                                    ModRel += 10
                                End If
                                ' Outnumbering the other MTH lowers our view of it, by 4 for
                                ' any lead up to 20 for more than six times its ships.
                                ' Absolute size lowers it by up to 12 more for fleets over
                                ' 100.
                                If ShipsA > ShipsB * 6 Then
                                    ModRel -= 20
                                ElseIf ShipsA > ShipsB * 4 Then
                                    ModRel -= 16
                                ElseIf ShipsA > ShipsB * 2.4 Then
                                    ModRel -= 12
                                ElseIf ShipsA > ShipsB * 1.6 Then
                                    ModRel -= 8
                                ElseIf ShipsA > ShipsB Then
                                    ModRel -= 4
                                End If
                                If ShipsA > 100 Then
                                    ModRel -= 12
                                ElseIf ShipsA > 60 Then
                                    ModRel -= 9
                                ElseIf ShipsA > 30 Then
                                    ModRel -= 6
                                ElseIf ShipsA > 15 Then
                                    ModRel -= 3
                                End If
                                If WarStatus = 1 Then
                                    ModRel -= 25
                                End If
                                ' Zero counts as hostile. Turning it into -1 keeps the threat
                                ' weight above zero in the square root below.
                                If ModRel = 0 Then ModRel = -1
                                'find sea zones of the other MTH that border ours:
                                Borders = New SimpleList()
                                ' For every zone this MTH holds, the neighbouring zones owned by
                                ' the other MTH are collected.
                                For ZoneRowA = 0 To game.Data.StringListObj(StringListZoneOwnerB).Length
                                    SeaZoneID = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(ZoneRowA, 0)))
                                    Value12 = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(ZoneRowA, 1)))
                                    If Value12 = MTHID Then
                                        ' The slot ids returned are used as row indices into the
                                        ' sea zone list, whose column 0 gives the neighbouring
                                        ' zone's id.
                                        Slots = game.EventRelatedObj.helper_GetZoneNeighbourSlots(SeaZoneID)
                                        For SlotIdx = 0 To Slots.Counter
                                            NeighbourZone = CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(Slots.Id(SlotIdx), 0)))
                                            NeighbourOwner = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).GetData(0, NeighbourZone, 1)))
                                            If NeighbourOwner = OtherID Then
                                                Borders.AddWeight(NeighbourZone, 1, 0, 0, 0, 0, 0, True, False, False)
                                            End If
                                        Next SlotIdx
                                    End If
                                Next ZoneRowA
                                ' Counter is -1 for an empty list. A pair with no shared border is
                                ' skipped entirely: no log line, no threat and no addition to
                                ' WarCount.
                                If Borders.Counter > -1 Then
                                    If WarStatus = 1 Then
                                        WarCount += 1
                                    End If
                                    If ModRel <= 0 Or WarStatus = 1 Then
                                        ' Threat weight is the border zone count times the
                                        ' square root of the modified relation's size, 1.5
                                        ' times at war. Example: 3 border zones and -16 give 3
                                        ' * 4 = 12, or 18 at war. WarCount only counts wars
                                        ' with bordering MTHs.
                                        Parse = CInt((Borders.Counter + 1) * Math.Sqrt(Math.Abs(ModRel)))
                                        If WarStatus = 1 Then
                                            Parse = CInt(Parse * 1.5)
                                        End If
                                        Threats.AddWeight(OtherID, Parse, WarStatus, 0, 0, 0, 0, True, False, False)
                                        LogText = "Considering threat: " & game.Data.StringListObj(StringListMTHB).Data(n, 3) & " MTH. Modified rel = " & ModRel.ToString() & ". Currently at War!"
                                        If WarStatus <> 1 Then
                                            LogText = "Considering threat: " & game.Data.StringListObj(StringListMTHB).Data(n, 3) & " MTH. Modified rel = " & ModRel.ToString() & ". Below zero. Considered Hostile."
                                        End If
                                    Else
                                        LogText = "Considering " & game.Data.StringListObj(StringListMTHB).Data(n, 3) & " MTH. Modified relation = " & ModRel.ToString() & ". Above zero. Considered Friendly."
                                    End If
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If
                        End If
                    Next n

                    'Find main threat:
                    Target = -1
                    If Threats.Counter > -1 Then
                        ' After the descending sort the heaviest threat is first and becomes
                        ' the main target.
                        Threats.ReverseSortHighSpeed(False)
                        ' Target is the other MTH's id. The lookups below read both MTHs' data by
                        ' it, and later blocks may change or drop it.
                        Target = Threats.Id(0)
                    End If
                    If Target > -1 Then
                        ' RelT moves the stored relation onto the 0..100 scale, so the bands below
                        ' can use 0..100 thresholds.
                        TargetStatus = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, Target, 2, "status", 3)))
                        RelT = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, Target, 2, "relation", 3))) + 50
                        StrengthA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ships", 2)))
                        Fist = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "fist", 2)))
                        Heart = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "heart", 2)))
                        StrengthB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, Target, 1, "ships", 2)))
                        SkillA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "skill", 2)))
                        SkillB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, Target, 1, "skill", 2)))
                        AggrA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "aggression", 2)))
                        AggrB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, Target, 1, "aggression", 2)))
                        AggrBOrig = AggrB
                        ' Both skills are offset by 100 before they multiply strength. Example:
                        ' skill 20 against 50 compares 120 against 150, so skill moves the outcome
                        ' less than fleet size does.
                        SkillA += 100
                        SkillB += 100
                        ' A friendly relation with the target makes its aggression count for
                        ' less, down to half above 80. This softened value drives the peace
                        ' multiplier, while the log shows AggrBOrig.
                        If RelT > 80 Then
                            AggrB = CInt(AggrB * 0.5)
                        ElseIf RelT > 70 Then
                            AggrB = CInt(AggrB * 0.6)
                        ElseIf RelT > 60 Then
                            AggrB = CInt(AggrB * 0.7)
                        ElseIf RelT > 50 Then
                            AggrB = CInt(AggrB * 0.8)
                        ElseIf RelT > 40 Then
                            AggrB = CInt(AggrB * 0.9)
                        End If
                        WarChance = 0
                        ' The cap uses the relation before our aggression is subtracted. It is
                        ' 0 above 80 and 1 at 71..80, rising to 100 below 20. Example:
                        ' relation 45 caps at 10. With our aggression 60 the working relation
                        ' becomes 25, giving a chance of 20 that the cap cuts to 10.
                        WarChanceCap = 1
                        ' ShipsOrig keeps the unscaled ship count for the peace test, since
                        ' StrengthA is scaled several times below.
                        ShipsOrig = StrengthA
                        If RelT < 70 Then WarChanceCap = 2
                        If RelT < 60 Then WarChanceCap = 5
                        If RelT < 50 Then WarChanceCap = 10
                        If RelT < 40 Then WarChanceCap = 20
                        If RelT < 30 Then WarChanceCap = 40
                        If RelT < 20 Then WarChanceCap = 100
                        If RelT > 80 Then WarChanceCap = 0
                        RelT -= CInt(AggrA / 3)
                        If RelT < 0 Then RelT = 0
                        ' The bands compound: each band reached applies its own multiplier on top
                        ' of the ones before it. Example: a working relation of 35 gives chance 8,
                        ' and 40 ships become 30 after 0.75 and 33 after 1.1. Aggression 30 then
                        ' scales that by 0.8 to 26.
                        If RelT < 70 Then
                            WarChance = 2
                            StrengthA = CInt(StrengthA * 0.75)
                        End If
                        If RelT < 50 Then
                            WarChance = 5
                        End If
                        If RelT < 42 Then
                            WarChance = 8
                            StrengthA = CInt(StrengthA * 1.1)
                        End If
                        If RelT < 35 Then
                            WarChance = 12
                            StrengthA = CInt(StrengthA * 1.2)
                        End If
                        If RelT < 27 Then
                            WarChance = 20
                            StrengthA = CInt(StrengthA * 1.3)
                        End If
                        If RelT < 20 Then
                            WarChance = 33
                            StrengthA = CInt(StrengthA * 1.5)
                        End If
                        ' Strength is finally scaled by (aggression + 50) percent, so
                        ' aggression 50 leaves it unchanged and aggression 0 halves it.
                        StrengthA = CInt(StrengthA * ((AggrA + 50) / 100))
                        ' PeaceMult shrinks as the target's softened aggression grows. Example:
                        ' aggression 55 with relation 65 on the 0..100 scale is softened by 0.7 to
                        ' 38 (38.5 rounded to even), which gives a multiplier of 5.
                        PeaceMult = 8
                        If AggrB > 20 Then PeaceMult = 5
                        If AggrB > 40 Then PeaceMult = 4
                        If AggrB > 50 Then PeaceMult = 3
                        If AggrB > 60 Then PeaceMult = 2
                        If AggrB > 70 Then PeaceMult = 1.5F
                        If AggrB > 80 Then PeaceMult = 1
                        If AggrB > 90 Then PeaceMult = 0.66F
                        ' Being at war already adds one ship and then a quarter. That makes an
                        ' ongoing war less likely to look unfavourable in the peace test below.
                        If TargetStatus = 1 Then
                            'If already at war: increases
                            StrengthA += 1
                            StrengthA = CInt(StrengthA * 1.25)
                        End If
                        ' With several wars the strength is split. Example: 40 becomes 40 / 2
                        ' + 1 + 10 = 31 with two wars.
                        If WarCount > 1 Then
                            StrengthA = CInt(StrengthA / WarCount) + 1 + CInt(StrengthA * 0.25)
                        End If
                        If WarChance > WarChanceCap Then WarChance = WarChanceCap
                        ' Fist and Heart act after the cap. Fist quadruples the chance, so a
                        ' cap of 10 becomes 40, and Heart divides it by 3.
                        If Fist > 0 Then WarChance += WarChance * 3
                        If Heart > 0 Then WarChance = CInt(WarChance / 3)
                        If TargetStatus < 1 Then
                            ' GetData(0, Target, 3) reads the target's name from column 3 of the
                            ' MTH list.
                            LogText = "Biggest threat is " & game.Data.StringListObj(StringListMTHB).GetData(0, Target, 3) & " MTH. Not at war with them. Chance to go to war: " & WarChance.ToString() & "%."
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            ' War needs a larger strength-times-skill product, with skill
                            ' offset by 100, and a round past a random 7..19. No war is
                            ' declared before round 8. The chance roll uses <=, so a chance of
                            ' 0 can still pass on a roll of 0.
                            If StrengthA * SkillA > StrengthB * SkillB And DrawMod.RandyNumber.Next(7, 20) < game.Data.Round Then
                                If DrawMod.RandyNumber.Next(0, 100) <= WarChance Then
                                    LogText = "Time to go war! Strength ratio analysis is " & StrengthA.ToString() & ":" & StrengthB.ToString() & "."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    ' TargetStatus is also updated locally. The ratio check below
                                    ' and the search for a secondary target then see the new war.
                                    TargetStatus = 1
                                    ' Status is written in both directions so each side's
                                    ' relation row shows the war.
                                    game.Data.StringListObj(StringListMTHRelations).SetData3(0, MTHID, 1, Target, 2, "status", 3, 1, True)
                                    game.Data.StringListObj(StringListMTHRelations).SetData3(0, Target, 1, MTHID, 2, "status", 3, 1, True)
                                    LogText = game.Data.StringListObj(StringListMTHB).GetData(0, MTHID, 3) & " MTH declared naval war on us."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(Target.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Else
                                    LogText = "War deemed improper. Strength ratio: " & StrengthA.ToString() & ":" & StrengthB.ToString() & " War Chance = " & WarChance.ToString() & "%."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    Target = -1
                                End If
                            Else
                                LogText = "War deemed unwise. Strength ratio: " & StrengthA.ToString() & ":" & StrengthB.ToString() & " War Chance = " & WarChance.ToString() & "%."
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Target = -1
                            End If
                        ElseIf TargetStatus = 1 Then
                            LogText = "Biggest threat is " & game.Data.StringListObj(StringListMTHB).GetData(0, Target, 3) & " MTH. We are at war. Strength ratio: " & StrengthA.ToString() & ":" & StrengthB.ToString() & "."
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            ' Peace is only considered while already at war and weaker by the
                            ' strength-times-skill product. A stronger MTH stays at war.
                            If StrengthA * SkillA < StrengthB * SkillB Then
                                LogText = "Considering a peace..."
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                ' Peace is only tried when our unscaled ship count times the
                                ' peace multiplier beats their strength. A target with
                                ' softened aggression above 90 has a multiplier of 0.66 and
                                ' refuses far more often.
                                If ShipsOrig * PeaceMult > StrengthB Then
                                    ' PeaceChance is only shown in the logs. The real test is
                                    ' two rolls: below 100 - max(25, aggr) out of 0..199, and
                                    ' above max(25, aggr) out of 0..74. For aggression 40 that
                                    ' is about 30 percent times about 45 percent, near the 14
                                    ' shown. At aggression 74 or more the second roll can
                                    ' never pass.
                                    PeaceChance = CInt(100.0F * CSng((100 - Math.Max(25, AggrB)) / 200) * CSng((75 - Math.Min(75, Math.Max(25, AggrB))) / 75))
                                    If DrawMod.RandyNumber.Next(0, 200) < 100 - Math.Max(25, AggrB) AndAlso DrawMod.RandyNumber.Next(0, 75) > Math.Max(25, AggrB) Then
                                        LogText = "We signed a peace with " & game.Data.StringListObj(StringListMTHB).GetData(0, Target, 3) & " MTH"
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        TargetStatus = 0
                                        game.Data.StringListObj(StringListMTHRelations).SetData3(0, MTHID, 1, Target, 2, "status", 3, 0, True)
                                        game.Data.StringListObj(StringListMTHRelations).SetData3(0, Target, 1, MTHID, 2, "status", 3, 0, True)
                                        LogText = game.Data.StringListObj(StringListMTHB).GetData(0, MTHID, 3) & " MTH offered peace and we accepted."
                                        game.Data.StringListObj(StringListLog).AddRowWithData(Target.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                    ' TargetStatus still at 1 means the peace rolls failed. The
                                    ' refusal is then logged for both MTHs.
                                    If TargetStatus = 1 Then
                                        LogText = "But peace doesn't seem on the table yet. Their Aggression Rating=" & AggrBOrig.ToString() & ", Peace Chance=" & PeaceChance.ToString() & "%."
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        LogText = "Refused peace ouvertures of " & game.Data.StringListObj(StringListMTHB).GetData(0, MTHID, 3) & " (Peace Chance=" & PeaceChance.ToString() & "%)."
                                        game.Data.StringListObj(StringListLog).AddRowWithData(Target.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                Else
                                    LogText = "But " & game.Data.StringListObj(StringListMTHB).GetData(0, Target, 3) & " MTH smells victory and is not interested."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    LogText = "Refused peace ouvertures of " & game.Data.StringListObj(StringListMTHB).GetData(0, MTHID, 3) & " (Peace Chance=" & PeaceChance.ToString() & "%)."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(Target.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If
                            ' After a successful peace TargetStatus is 0, so no ratio line is
                            ' written.
                            If TargetStatus = 1 Then
                                LogText = "Strength ratio analysis is " & StrengthA.ToString() & ":" & StrengthB.ToString() & "."
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                    End If
                    ' If the main threat was dropped, the first threat in weight order that we
                    ' are already at war with becomes the target, so ongoing wars keep being
                    ' fought.
                    If Target = -1 Then
                        ' Threats was sorted above whenever it had entries, so the first war found
                        ' here is the heaviest threat among those at war.
                        For n = 0 To Threats.Counter
                            OtherID = Threats.Id(n)
                            OtherStatus = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, OtherID, 2, "status", 3)))
                            If OtherStatus = 1 Then
                                LogText = "Secondary threat is " & game.Data.StringListObj(StringListMTHB).GetData(0, OtherID, 3) & " MTH. We are already at war with them."
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Target = OtherID
                                Exit For
                            End If
                        Next n
                    End If
                    If Target > -1 Then
                        LogText = "Considering naval operations against " & game.Data.StringListObj(StringListMTHB).GetData(0, Target, 3) & " MTH."
                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ' From here on OtherID is fixed to the target for the rest of this block.
                        OtherID = Target
                        OwnZones = 0
                        EnemyZones = 0
                        EnemyZoneList = New SimpleList()
                        ' OwnZones and EnemyZones count all zones held, not just the border ones.
                        ' They feed the zone-count checks, the flee rules and the density test.
                        For ZoneRowB = 0 To game.Data.StringListObj(StringListZoneOwnerB).Length
                            SeaZoneID = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(ZoneRowB, 0)))
                            Value12 = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(ZoneRowB, 1)))
                            If Value12 = MTHID Then
                                OwnZones += 1
                            ElseIf Value12 = OtherID Then
                                EnemyZones += 1
                                EnemyZoneList.AddWeight(SeaZoneID, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Next ZoneRowB
                        Used0 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips", 2)))
                        Used1 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips1", 2)))
                        Used2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips2", 2)))
                        Used3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips3", 2)))
                        ' Reserve is the average use over four rounds, where the current slot
                        ' is 0 after the shift at the top of this method. Example: 0, 4, 6 and
                        ' 8 give ceil(18 / 4) = 5.
                        Reserve = CInt(Math.Ceiling((Used0 + Used1 + Used2 + Used3) / 4))
                        ' Parse starts at 0 and later holds the number of ships sent.
                        Parse = 0
                        TargetRelation = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData3(0, MTHID, 1, OtherID, 2, "relation", 3)))
                        ' The roll picks one of four moods. 99999 marks "no offensive", and
                        ' every later test checks Reserve below 9999 to detect it.
                        Roll = DrawMod.RandyNumber.Next(0, 100)
                        ' The halving uses CInt, which rounds half to even, so a reserve of 5
                        ' becomes 2 and frees three more ships.
                        If Roll < 25 Then
                            Reserve = CInt(Reserve / 2)
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH succeeded to put more ships on combat alert.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ElseIf Roll < 50 Then
                            ' Example: aggression 60 drops the offensive on draws 61..199, about
                            ' 70 percent of the time in this quarter of the mood roll.
                            If Aggr < DrawMod.RandyNumber.Next(0, 200) Then
                                Reserve = 99999
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH decided against offensive plans for this round [aggr<d200].", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        ElseIf Roll < 75 Then
                            ' Example: aggression 60 drops the offensive on draws 61..99, 39
                            ' percent of the time in this quarter.
                            If Aggr < DrawMod.RandyNumber.Next(0, 100) Then
                                Reserve = 99999
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH wants to focus on commercial operations this round [aggr<d100].", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        ElseIf Aggr < DrawMod.RandyNumber.Next(0, 75) Then
                            ' Example: aggression 60 drops the offensive only on draws 61..74 of
                            ' 0..74, about 19 percent. Otherwise the reserve is doubled in the
                            ' branch below.
                            Reserve = 99999
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH decided that it needs to show a degree of pacifism [aggr<d75].", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            ' This branch runs only when the pacifism test passed, so it never
                            ' doubles 99999.
                            Reserve *= 2
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH had organisational issues to scramble ships for offensive operations.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                        If Reserve < 9999 Then
                            ' Early rounds cancel the offensive with 75, 66 and 50 percent odds up
                            ' to rounds 3, 7 and 12. From round 13 on this check does nothing.
                            If game.Data.Round <= 3 Then
                                If DrawMod.RandyNumber.Next(0, 100) < 75 Then
                                    Reserve = 99999
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH cancelled offensive operations because it is to early [round 1-3 75%].", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            ElseIf game.Data.Round <= 7 Then
                                If DrawMod.RandyNumber.Next(0, 100) < 66 Then
                                    Reserve = 99999
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH cancelled offensive operations because it is to early [round 4-7 66%].", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            ElseIf game.Data.Round <= 12 AndAlso DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                Reserve = 99999
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH cancelled offensive operations because it is to early [round 8-12 50%].", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                        ' Bigger fleets release ships: one per six ships, and at least one
                        ' from six ships up.
                        If MyShips >= 6 Then
                            ' Example: 20 ships free floor(20 / 6) = 3 from the reserve. The same
                            ' cut also hits 99999, which stays far above 9999.
                            Reserve -= Math.Max(1, CInt(Math.Floor(MyShips / 6)))
                        End If
                        ' With at least four ships, one more ship is freed with a chance equal to
                        ' aggression in percent.
                        If MyShips >= 4 And DrawMod.RandyNumber.Next(0, 100) < Aggr Then
                            Reserve -= 1
                        End If
                        If Reserve < 1 Then Reserve = 0
                        ' Example: 12 ships and a reserve of 5 free 2 and maybe 1 more, leaving a
                        ' reserve of 3 or 2. That gives 9 or 10 free ships before the cap of 12 -
                        ' 2 = 10.
                        FreeShips = MyShips - Reserve
                        ' At least two ships always stay at home, so fleets of two or fewer
                        ' never attack.
                        If FreeShips > MyShips - 2 Then FreeShips = MyShips - 2
                        If FreeShips < 1 Then FreeShips = 0
                        ' Small fleets are often held back, since the roll must not exceed 10
                        ' times the ship count. Fleets of ten or more are never stopped here,
                        ' while three ships are held about 70 percent of the time.
                        If Reserve < 9999 AndAlso DrawMod.RandyNumber.Next(0, 100) > 10 * MyShips Then
                            FreeShips = 0
                            Reserve = 99999
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH decided that it should use its Fleet sparingly. Not now...", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                        ' HoldChance starts at 50, but every band below sets its own value, so the
                        ' start value has no effect.
                        If Reserve < 9999 And FreeShips > 0 Then
                            ' Lower aggression holds back more often, from 40 percent at 85
                            ' and above to 90 percent below 15.
                            HoldChance = 50
                            If Aggr >= 85 Then
                                HoldChance = 40
                            ElseIf Aggr >= 70 Then
                                HoldChance = 50
                            ElseIf Aggr >= 50 Then
                                HoldChance = 60
                            ElseIf Aggr >= 30 Then
                                HoldChance = 70
                            ElseIf Aggr >= 15 Then
                                HoldChance = 80
                            Else
                                HoldChance = 90
                            End If
                            ' When the fleet is held back, up to two more draws pick one of three
                            ' log messages. They change only the text.
                            If DrawMod.RandyNumber.Next(0, 100) < HoldChance Then
                                FreeShips = 0
                                Reserve = 99999
                                If DrawMod.RandyNumber.Next(0, 100) > 66 Then
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH decided to focus on gathering more intell before comitting to battle.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                ElseIf DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH decided to give its military crews some more R&R time before comitting them to battle.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Else
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "MTH decided not to battle and wait a few months to first see what the enemy will do. ", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If
                        End If
                        If Reserve < 9999 Then
                            LogText = "Fleet size that could ideally be freed up for offensive action: " & FreeShips.ToString() & " ships."
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                        If FreeShips > 0 Then
                            ' Example: 10 free ships against a relation of 5 are cut by half to 5.
                            ' At -15 they are cut to 7.
                            Parse = FreeShips
                            TargetRelation = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, Target, 2, "relation", 3)))
                            ' Worse relations commit more ships: all free ships below -29,
                            ' dropping to 20 percent above 30, and never less than one ship.
                            If TargetRelation < -39 Then
                                'full fleet
                            ElseIf TargetRelation < -29 Then
                                'full fleet
                            ElseIf TargetRelation < -19 Then
                                Parse = CInt(Parse * 0.8)
                            ElseIf TargetRelation < -9 Then
                                Parse = CInt(Parse * 0.7)
                            ElseIf TargetRelation <= 0 Then
                                Parse = CInt(Parse * 0.6)
                            ElseIf TargetRelation <= 10 Then
                                Parse = CInt(Parse * 0.5)
                            ElseIf TargetRelation <= 20 Then
                                Parse = CInt(Parse * 0.4)
                            ElseIf TargetRelation <= 30 Then
                                Parse = CInt(Parse * 0.3)
                            Else
                                Parse = CInt(Parse * 0.2)
                            End If
                            ' The floor of one ship means that even a friendly target is attacked
                            ' with at least one ship once this point is reached.
                            If Parse < 1 Then Parse = 1
                            If Parse <> FreeShips Then
                                LogText = "Offensive Fleet size reduced to " & Parse.ToString() & " ships because of relation levels."
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                            AttackSize = Parse
                            EnemyShips = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, OtherID, 1, "ships", 2)))
                            EnemySkill = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, OtherID, 1, "skill", 2)))
                            EnemyAggr = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, OtherID, 1, "aggression", 2)))
                            Attack = True
                            ' The fleet ratio decides how much aggression the attack needs.
                            ' Double the enemy or more always attacks, and a quarter or less
                            ' never does. In between, aggression must beat a random draw whose
                            ' range rises as the odds worsen.
                            If MyShips >= EnemyShips * 2 Then
                                Attack = True
                            ElseIf MyShips > EnemyShips * 1.5 Then
                                ' Example: aggression 60 at 1.6 times the enemy fleet is cancelled
                                ' on draws 61..299, about 80 percent of the time. Near parity (0.8
                                ' to 1.2 times) it is cancelled on 61..99, 39 percent. In the
                                ' bands from 0.25 to 0.8 times, draws start at 50, 75 or 90, so
                                ' aggression below that start always cancels.
                                If Aggr < DrawMod.RandyNumber.Next(0, 300) Then Attack = False
                            ElseIf MyShips > EnemyShips * 1.2 Then
                                If Aggr < DrawMod.RandyNumber.Next(0, 200) Then Attack = False
                            ElseIf MyShips > EnemyShips * 0.8 Then
                                If Aggr < DrawMod.RandyNumber.Next(0, 100) Then Attack = False
                            ElseIf MyShips > EnemyShips * 0.6 Then
                                If Aggr < DrawMod.RandyNumber.Next(50, 100) Then Attack = False
                            ElseIf MyShips > EnemyShips * 0.4 Then
                                If Aggr < DrawMod.RandyNumber.Next(75, 100) Then Attack = False
                            ElseIf MyShips > EnemyShips * 0.25 Then
                                If Aggr < DrawMod.RandyNumber.Next(90, 100) Then Attack = False
                            Else
                                Attack = False
                            End If
                            If Not Attack Then
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "Offensive operations cancelled out of fear to be losing ships.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                            ' From here the target and the planned size are fixed, and the rest of
                            ' this block resolves one battle.
                            If Attack Then
                                EnemyPerZone = CSng(EnemyShips / Math.Max(1, EnemyZones))
                                Flee = False
                                ' A much weaker defender spread over many zones may flee. Very
                                ' small fleets always flee, the limit going from under 5 to
                                ' under 2 ships by band. A defender with more than 4 ships may
                                ' still stand, on a roll against its aggression.
                                If EnemyZones > 7 And MyShips > EnemyShips * (2 + EnemyAggr / 100) Then
                                    ' Example: with 8 enemy zones and enemy aggression 50 we need
                                    ' more than 2.5 times its ships. At 30 against 10 the defender
                                    ' flees 70 percent of the time.
                                    If DrawMod.RandyNumber.Next(0, 100) < 70 Then Flee = True
                                    If EnemyShips < 5 Then Flee = True
                                ElseIf EnemyZones > 5 And MyShips > EnemyShips * (3 + EnemyAggr / 100) Then
                                    If DrawMod.RandyNumber.Next(0, 100) < 60 Then Flee = True
                                    If EnemyShips < 4 Then Flee = True
                                ElseIf EnemyZones > 3 And MyShips > EnemyShips * (4 + EnemyAggr / 200) Then
                                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then Flee = True
                                    If EnemyShips < 3 Then Flee = True
                                ElseIf EnemyZones > 1 And MyShips > EnemyShips * (5 + EnemyAggr / 300) Then
                                    If DrawMod.RandyNumber.Next(0, 100) < 40 Then Flee = True
                                    If EnemyShips < 2 Then Flee = True
                                End If
                                ' A defender with more than 4 ships may still stand on a draw
                                ' below its aggression. At aggression 50 that happens about half
                                ' the time.
                                If Flee AndAlso EnemyShips > 4 AndAlso DrawMod.RandyNumber.Next(0, 100) < EnemyAggr Then
                                    Flee = False
                                End If
                                ' Both names come from column 3 of the MTH list and appear in the
                                ' log lines for both sides.
                                NameA = game.Data.StringListObj(StringListMTHB).GetData(0, MTHID, 3)
                                NameB = game.Data.StringListObj(StringListMTHB).GetData(0, OtherID, 3)
                                ' The defender commits at most the planned attack size. The
                                ' attacker's real commitment is then set from the defender's:
                                ' 1.2 or 1.5 times if its fleet roll wins, 0.85 or 0.66 times
                                ' if not. It is at least one ship and never more than its
                                ' fleet. Example: attack size 6 against 10 enemy ships commits
                                ' 6 defenders and 7, 9, 5 or 4 attackers.
                                Parse2 = Math.Min(EnemyShips, Parse)
                                If DrawMod.RandyNumber.Next(0, MyShips + 3) > DrawMod.RandyNumber.Next(0, EnemyShips + 3) Then
                                    If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                        Parse = Math.Min(MyShips, Math.Max(1, CInt(Parse2 * 1.2)))
                                    Else
                                        Parse = Math.Min(MyShips, Math.Max(1, CInt(Parse2 * 1.5)))
                                    End If
                                ElseIf DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                    Parse = Math.Min(MyShips, Math.Max(1, CInt(Parse2 * 0.85)))
                                Else
                                    Parse = Math.Min(MyShips, Math.Max(1, CInt(Parse2 * 0.66)))
                                End If
                                If Flee Then
                                    ' A fleeing defender commits no ships, which later zeroes
                                    ' the attacker's losses as well.
                                    Parse2 = 0
                                    LogText = "In the face of our power " & NameB.ToString() & " MTH seems to be fleeing."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    LogText = "Made the decision to not commit ships to battle. " & NameA & " MTH is to strong. "
                                    game.Data.StringListObj(StringListLog).AddRowWithData(OtherID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                                'find the sea zone to fight over:
                                BattleZones = New SimpleList()
                                ' BattleZone 0 is the "none found" value tested below.
                                BattleZone = 0
                                ' This repeats the border search from the threat pass, this time
                                ' for the target alone.
                                For ZoneRowC = 0 To game.Data.StringListObj(StringListZoneOwnerB).Length
                                    SeaZoneID = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(ZoneRowC, 0)))
                                    Value12 = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).Data(ZoneRowC, 1)))
                                    If Value12 = MTHID Then
                                        Slots2 = game.EventRelatedObj.helper_GetZoneNeighbourSlots(SeaZoneID)
                                        For SlotIdx = 0 To Slots2.Counter
                                            NeighbourZone = CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(Slots2.Id(SlotIdx), 0)))
                                            NeighbourOwner = CInt(Val(game.Data.StringListObj(StringListZoneOwnerB).GetData(0, NeighbourZone, 1)))
                                            If NeighbourOwner = OtherID Then
                                                BattleZones.AddWeight(NeighbourZone, 1, 0, 0, 0, 0, 0, True, False, False)
                                            End If
                                        Next SlotIdx
                                    End If
                                Next ZoneRowC
                                ' The battle zone is the first of the target's border zones
                                ' after sorting by weight. With none, BattleZone stays 0 and
                                ' the zone-based bonuses and capture are skipped, but the
                                ' battle is still fought.
                                If BattleZones.Counter > -1 Then
                                    BattleZones.ReverseSortHighSpeed(False)
                                    BattleZone = BattleZones.Id(0)
                                End If
                                ' The feats and the fist and heart flags of both sides feed the
                                ' dice bonuses below.
                                FeatA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "feat", 2)))
                                FeatB2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, OtherID, 1, "feat", 2)))
                                FistA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "fist", 2)))
                                HeartB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, OtherID, 1, "heart", 2)))
                                FishBonusA = 0
                                FishBonusB = 0
                                FortBonus = 0
                                FistBonus = 0
                                HeartBonus = 0
                                ' Fist on the attacker and Heart on the defender each add 20
                                ' to that side's die. Feat 10 on the defender adds 50, but
                                ' only when a battle zone exists.
                                If FistA > 0 Then FistBonus = 20
                                If HeartB > 0 Then HeartBonus = 20
                                ' The zone-based bonuses need a battle zone. Without one, only the
                                ' size, fist and heart bonuses apply.
                                If BattleZone > 0 Then
                                    ZOC3 = DrawMod.TGame.Data.FindLibVar("Zones", DataLib)
                                    LandPower = 0
                                    If FeatB2 = 10 Then FortBonus = 50
                                    ' The whole map is scanned only when one side has feat 5,
                                    ' because only that feat uses land power.
                                    If FeatA = 5 Or FeatB2 = 5 Then
                                        MaxX = game.Data.MapObj(0).MapWidth
                                        MaxY = game.Data.MapObj(0).MapHeight
                                        For HexX = 0 To MaxX
                                            For HexY = 0 To MaxY
                                                Value12 = game.Data.MapObj(0).HexObj(HexX, HexY).GetHexLibVarValue(ZOC3)
                                                ' Only hexes in the battle zone that hold units are
                                                ' examined further.
                                                If Value12 = BattleZone AndAlso game.Data.MapObj(0).HexObj(HexX, HexY).UnitCounter > -1 Then
                                                    For Value13 = 0 To game.Data.MapObj(0).HexObj(HexX, HexY).UnitCounter
                                                        Value14 = game.Data.MapObj(0).HexObj(HexX, HexY).UnitList(Value13)
                                                        ' Only units whose Regime field is 1 add land power.
                                                        ' Units of any other regime in the zone are ignored.
                                                        If game.Data.UnitObj(Value14).Regime = 1 Then
                                                            Value15 = game.Data.UnitObj(Value14).SFCount
                                                            For SFIndex = 0 To Value15
                                                                SFID = game.Data.UnitObj(Value14).SFList(SFIndex)
                                                                SFType = game.Data.SFObj(SFID).Type
                                                                ' Land power per subformation is the product of type
                                                                ' variables 30 and 34, type variable 75 (at least 1)
                                                                ' and the subformation's quantity.
                                                                SFPower = game.Data.SFTypeObj(SFType).SFTypeVar(30) * game.Data.SFTypeObj(SFType).SFTypeVar(34) * Math.Max(1, game.Data.SFTypeObj(SFType).SFTypeVar(75))
                                                                ' Example: a type whose variables 30, 34 and 75 are
                                                                ' 5, 4 and 0 gives 5 * 4 * 1 = 20 per unit of
                                                                ' quantity, and a quantity of 3 makes 60.
                                                                SFPower *= game.Data.SFObj(SFID).Qty
                                                                LandPower += SFPower
                                                            Next SFIndex
                                                        End If
                                                    Next Value13
                                                End If
                                            Next HexY
                                        Next HexX
                                    End If
                                    ' Both sides use the same land power total. If both have feat
                                    ' 5, they get equal bonuses.
                                    If LandPower > 0 Then
                                        ' The Fish Whisperer bonus grows with the square root
                                        ' of land power. Example: 300000 gives sqrt(1 + 3) =
                                        ' 2, a bonus of 40.
                                        PowerFactor = CSng(Math.Sqrt(1 + LandPower / 100000))
                                        If FeatA = 5 Then FishBonusA = CInt(PowerFactor * 20)
                                        If FeatB2 = 5 Then FishBonusB = CInt(PowerFactor * 20)
                                    End If
                                End If
                                ' Every branch of the roll comparison below overwrites Execution,
                                ' so this starting text never reaches a message.
                                Execution = "inconclusive"
                                SizeBonusA = 0
                                SizeBonusB = 0
                                ' Only the larger fleet gets a size bonus, from 10 for any
                                ' lead up to 50 for more than triple.
                                If MyShips > EnemyShips * 3 Then
                                    SizeBonusA = 50
                                ElseIf MyShips > EnemyShips * 2.5 Then
                                    SizeBonusA = 40
                                ElseIf MyShips > EnemyShips * 2 Then
                                    SizeBonusA = 30
                                ElseIf MyShips > EnemyShips * 1.5 Then
                                    SizeBonusA = 20
                                ElseIf MyShips > EnemyShips Then
                                    SizeBonusA = 10
                                ElseIf EnemyShips > MyShips * 3 Then
                                    SizeBonusB = 50
                                ElseIf EnemyShips > MyShips * 2.5 Then
                                    SizeBonusB = 40
                                ElseIf EnemyShips > MyShips * 2 Then
                                    SizeBonusB = 30
                                ElseIf EnemyShips > MyShips * 1.5 Then
                                    SizeBonusB = 20
                                ElseIf EnemyShips > MyShips Then
                                    SizeBonusB = 10
                                End If
                                ' Each side's die is skill + 100 + its bonuses, with a floor
                                ' of 4. The margin by which one roll beats the other picks the
                                ' loss multipliers, and a tie counts as "averagely executed",
                                ' in the defender's favour.
                                Weight1 = Math.Max(4, MySkill + SizeBonusA + FishBonusA + FistBonus + 100)
                                Weight2 = Math.Max(4, EnemySkill + SizeBonusB + FishBonusB + FortBonus + HeartBonus + 100)
                                ' Next(1, Weight) yields 1 up to Weight - 1. Example: skill 40
                                ' plus a size bonus of 20 makes a die of 160, so RollA is 1..159.
                                RollA = DrawMod.RandyNumber.Next(1, Weight1)
                                RollB = DrawMod.RandyNumber.Next(1, Weight2)
                                LossModA = 1
                                LossModB = 1
                                ' Example: rolls of 150 against 40 clear the 100 margin. The
                                ' attacker's losses then use 0.33 and the defender's use 2.
                                If RollA > RollB + 100 Then
                                    Execution = "brilliantly well executed"
                                    LossModA = 0.33F
                                    LossModB = 2
                                ElseIf RollA > RollB + 50 Then
                                    Execution = "very well executed"
                                    LossModA = 0.5F
                                    LossModB = 1.5F
                                ElseIf RollA > RollB Then
                                    Execution = "well executed"
                                    LossModA = 0.75F
                                    LossModB = 1.25F
                                ElseIf RollB > RollA + 100 Then
                                    Execution = "disastrously executed"
                                    LossModB = 0.33F
                                    LossModA = 2
                                ElseIf RollB > RollA + 50 Then
                                    Execution = "badly executed"
                                    LossModB = 0.5F
                                    LossModA = 1.5F
                                Else
                                    Execution = "averagely executed"
                                    LossModB = 0.75F
                                    LossModA = 1.25F
                                End If
                                ' If either side holds no zone, no ships are engaged, fleet counts
                                ' stay as they are and only the "no enemy Fleets" line is logged.
                                If OwnZones > 0 And EnemyZones > 0 Then
                                    LogText = "Going on the offensive with " & Parse.ToString() & " ships versus " & Parse2.ToString() & " ships."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    LogText = NameA & " is going on the offensive against us with " & Parse.ToString() & " ships (we countered with " & Parse2.ToString() & " ships)."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(OtherID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    LogText = ""
                                    If SizeBonusA > 0 Then
                                        LogText = LogText & "Maritime battles mods: " & NameA & " MTH had +1d" & SizeBonusA.ToString() & " included in roll for its larger Fleet. "
                                    End If
                                    If SizeBonusB > 0 Then
                                        LogText = LogText & "Maritime battles mods: " & NameB & " MTH had +1d" & SizeBonusB.ToString() & "included in roll for its larger Fleet. "
                                    End If
                                    If FishBonusA > 0 Then
                                        LogText = LogText & "Maritime battles mods: " & NameA & " MTH had +1d" & FishBonusA.ToString() & " included in roll for Maritime Fish Whisperer Feat. "
                                    End If
                                    If FishBonusB > 0 Then
                                        LogText = LogText & "Maritime battles mods: " & NameB & " MTH had +1d" & FishBonusB.ToString() & " included in roll for Maritime Fish Whisperer Feat. "
                                    End If
                                    If FortBonus > 0 Then
                                        LogText = LogText & "Maritime battles mods: " & NameB & " MTH had +1d" & FortBonus.ToString() & " included in roll for Maritime Fortress bonus. "
                                    End If
                                    If FistBonus > 0 Then
                                        LogText = LogText & "Maritime battles mods: " & NameA & " MTH had +1d" & FistBonus.ToString() & " included in roll for Fist Profile. "
                                    End If
                                    If HeartBonus > 0 Then
                                        LogText = LogText & "Maritime battles mods: " & NameB & " MTH had +1d" & HeartBonus.ToString() & " included in roll for Heart Profile. "
                                    End If
                                    If LogText.Length > 0 Then
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        game.Data.StringListObj(StringListLog).AddRowWithData(OtherID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                    ' The roll line goes to both MTHs' logs, as do the modifier
                                    ' lines above it.
                                    LogText = "Offensive roll 1d" & Weight1.ToString() & " vs Defensive roll 1d" & Weight2.ToString() & " results in: " & RollA.ToString() & " vs " & RollB.ToString() & "."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    game.Data.StringListObj(StringListLog).AddRowWithData(OtherID.ToString(), game.Data.Round.ToString(), "12", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    Parse3 = Parse2
                                    LossA = Parse2
                                    LossB = Parse
                                    ' Each side's losses come from the other side's committed
                                    ' ships times its loss multiplier, with a jitter of about
                                    ' half a ship worked in tenths. Example: 10 defenders at
                                    ' 0.75 give roughly 71 to 80 tenths, so 7 or 8 attacker
                                    ' losses.
                                    LossA = CInt(Parse2 * LossModA * 10) - 5 + DrawMod.RandyNumber.Next(1, 11)
                                    ' Example: 8 attackers with LossModB 2 give 160 - 5 + 1..10,
                                    ' which is 156..165 tenths. Divided by ten and rounded half to
                                    ' even, every value in that range gives 16 defender losses
                                    ' before damping.
                                    LossB = CInt(Parse * LossModB * 10) - 5 + DrawMod.RandyNumber.Next(1, 11)
                                    If LossA < 0 Then LossA = 0
                                    If LossB < 0 Then LossB = 0
                                    ' CInt rounds half to even, so 75 tenths give 8 ships and 65
                                    ' tenths give 6.
                                    LossA = CInt(LossA / 10)
                                    LossB = CInt(LossB / 10)
                                    ' Large results are often damped for both sides at once.
                                    ' Above 20 they are cut to a third, above 10 to 40
                                    ' percent, above 5 to half, each on its own random chance.
                                    If LossA > 20 Or LossB > 20 Then
                                        If DrawMod.RandyNumber.Next(0, 100) < 75 Then
                                            LossA = CInt(LossA * 0.33)
                                            LossB = CInt(LossB * 0.33)
                                        End If
                                    ElseIf LossA > 10 Or LossB > 10 Then
                                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                            LossA = CInt(LossA * 0.4)
                                            LossB = CInt(LossB * 0.4)
                                        End If
                                    ElseIf (LossA > 5 Or LossB > 5) AndAlso DrawMod.RandyNumber.Next(0, 100) < 25 Then
                                        LossA = CInt(LossA * 0.5)
                                        LossB = CInt(LossB * 0.5)
                                    End If
                                    ' Half of all battles shave losses again, either by one
                                    ' ship or by halving and then one ship, so small
                                    ' engagements often end with no losses at all.
                                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                            LossA -= 1
                                            LossB -= 1
                                        Else
                                            LossA = CInt(LossA / 2)
                                            LossB = CInt(LossB / 2)
                                            LossA -= 1
                                            LossB -= 1
                                        End If
                                    End If
                                    ' A lopsided result has a 50 percent chance of one more
                                    ' loss for the lighter side. And binds before Or here.
                                    ' With 0 and 0 both tests can fire and leave 1 and 1.
                                    If (LossA > 1 And LossB < 1 Or LossA >= LossB * 2) AndAlso DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                        LossB += 1
                                    End If
                                    If (LossB > 1 And LossA < 1 Or LossB >= LossA * 2) AndAlso DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                        LossA += 1
                                    End If
                                    ' The reductions above can leave negative losses, so both are
                                    ' raised back to 0 here.
                                    If LossA < 0 Then LossA = 0
                                    If LossB < 0 Then LossB = 0
                                    ' Each side's losses are capped at three times its own
                                    ' committed ships before the fleet-size caps below.
                                    If LossA > Parse * 3 Then LossA = Parse * 3
                                    If LossB > Parse2 * 3 Then LossB = Parse2 * 3
                                    ' Committed ships are added to each MTH's "shipsInBattle". A
                                    ' defender attacked by several MTHs in one round accumulates
                                    ' all of its commitments.
                                    InBattleA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "shipsInBattle", 2)))
                                    InBattleA += Parse
                                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "shipsInBattle", 2, InBattleA, True)
                                    InBattleB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, OtherID, 1, "shipsInBattle", 2)))
                                    InBattleB += Parse2
                                    game.Data.StringListObj(StringListMTHData).SetData2(0, OtherID, 1, "shipsInBattle", 2, InBattleB, True)
                                    ' EnemyShipsB keeps the defender's fleet before any losses,
                                    ' for the first test below.
                                    EnemyShipsB = EnemyShips
                                    ' With no enemy fleet the attacker loses nothing, and a
                                    ' side that committed no ships inflicts no losses. A
                                    ' fleeing defender therefore ends the fight with no losses
                                    ' on either side.
                                    If EnemyShipsB < 1 Then LossA = 0
                                    If MyShips < 1 Then LossB = 0
                                    ' The attacker's losses cannot exceed its fleet, so MyShips
                                    ' never goes below 0.
                                    If LossA > MyShips Then LossA = MyShips
                                    If Parse <= 0 Then LossB = 0
                                    If Parse2 <= 0 Then LossA = 0
                                    ' MyShips is this row's local count. It is written back below
                                    ' and also feeds the density test.
                                    MyShips -= LossA
                                    ' If losses exceed the committed count, the reported
                                    ' engagement size is raised to the losses, so the message
                                    ' never shows more ships lost than engaged.
                                    If LossA > Parse Then Parse = LossA
                                    ' The defender's losses are capped at its whole fleet before
                                    ' they are subtracted.
                                    If LossB > EnemyShips Then LossB = EnemyShips
                                    If LossB > Parse2 Then Parse2 = LossB
                                    EnemyShips -= LossB
                                    ' Both fleets are stored at once, so later rows in this pass
                                    ' read the reduced counts.
                                    game.Data.StringListObj(StringListMTHData).SetData2(0, OtherID, 1, "ships", 2, EnemyShips, True)
                                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "ships", 2, MyShips, True)
                                    LogText = ""
                                    MsgText = ""
                                    NameB2 = game.Data.StringListObj(StringListMTHB).GetData(0, OtherID, 3)
                                    NameA2 = game.Data.StringListObj(StringListMTHB).GetData(0, MTHID, 3)
                                    ' MsgText is the neutral report that other regimes receive
                                    ' through their "maritimeBattleText" entry.
                                    MsgText = "MTH " & NameA2 & " made a " & Execution & " naval attack on MTH " & NameB2 & ". " & Parse.ToString() & " ships engaged " & Parse2.ToString() & " enemy ships. Lost " & LossA.ToString() & " friendly ships while sinking " & LossB.ToString() & " enemy ships."
                                    LogText = "We engaged MTH " & NameB2 & " in naval combat. We did a " & Execution & " attack and we lost " & LossA.ToString() & " ships and they lost " & LossB.ToString() & " ships."
                                    ' Category 1 rows are kept for 10 rounds by the cleanup at the
                                    ' top of the method.
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "1", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    For n = 2 To game.Data.RegimeCounter
                                        ' Human, awake regimes are told when fog of war is off
                                        ' or when they can see either MTH. Only the last
                                        ' battle processed survives in maritimeBattleText.
                                        If Not game.Data.RegimeObj(n).AI And Not game.Data.RegimeObj(n).Sleep AndAlso (Not game.Data.FOWOn Or game.EventRelatedObj.OceanStories_CanRegSee(game.Data.RegimeObj(n).id, MTHID, False, False).Counter > -1 Or game.EventRelatedObj.OceanStories_CanRegSee(game.Data.RegimeObj(n).id, OtherID, False, False).Counter > -1) Then
                                            game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(n).id, 1, "maritimeBattle", 2, 1, True)
                                            game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(n).id, 1, "maritimeBattleText", 2, MsgText, True)
                                        End If
                                    Next n
                                    MsgText = "We were engaged by MTH " & NameA2 & " in naval combat. They made a " & Execution & " naval attack. We lost " & LossB.ToString() & " ships and they lost " & LossA.ToString() & " ships."
                                    LogText = "We were engaged by MTH " & NameA2 & " in naval combat. They made a " & Execution & " naval attack. We lost " & LossB.ToString() & " ships and they lost " & LossA.ToString() & " ships."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(OtherID.ToString(), game.Data.Round.ToString(), "1", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    ' Density is ships over the square root of zones held.
                                    ' Example: 16 ships on 4 zones is 8, and 2 ships on 9
                                    ' zones is about 0.67. Both zone counts are positive
                                    ' inside this block, so neither division is by zero.
                                    OwnDensity = CSng(MyShips / Math.Sqrt(OwnZones))
                                    EnemyDensity = CSng(EnemyShips / Math.Sqrt(EnemyZones))
                                    ZoneTaken = False
                                    ' Capture tests run from overwhelming to moderate
                                    ' superiority. In the last test And binds before Or, so an
                                    ' enemy density under 1 gives up the zone whatever the
                                    ' losses were.
                                    If OwnDensity / 8 > EnemyDensity And EnemyZones > 0 And LossB > 0 Then
                                        ' Example: 16 ships on one zone (density 16) against a
                                        ' density of 1.5 take the zone if any defender ship was
                                        ' sunk, since 16 / 8 = 2 is larger.
                                        ZoneTaken = True
                                    ElseIf OwnDensity / 4 > EnemyDensity And LossB >= LossA And EnemyZones > 0 Then
                                        ZoneTaken = True
                                    ElseIf OwnDensity * 0.75 > EnemyDensity And LossB > LossA And EnemyZones > DrawMod.RandyNumber.Next(2, 10) Then
                                        ZoneTaken = True
                                    ElseIf OwnDensity / 24 > EnemyDensity And LossB >= LossA Or EnemyDensity < 1 Then
                                        ZoneTaken = True
                                    End If
                                    If ZoneTaken Then
                                        ' Without a battle zone, ZoneTaken has no effect and
                                        ' nothing more is logged.
                                        If BattleZone > 0 Then
                                            SeaZoneID = BattleZone
                                            ' Column 7 of the sea zone row supplies the zone's
                                            ' name for every message below.
                                            ZoneName = game.Data.StringListObj(StringListSeaZones).GetData(0, SeaZoneID, 7)
                                            ' Only the battle zone changes hands, and only when
                                            ' a border zone was found for it.
                                            game.Data.StringListObj(StringListZoneOwnerB).SetData(0, SeaZoneID, 1, MTHID, False)
                                            ' The new owner is written to the owner list that the
                                            ' border searches read. Later MTHs in this pass
                                            ' therefore see the new boundary.
                                            game.Data.StringListObj(StringListZoneOwnerB).SetData(0, SeaZoneID, 1, MTHID, True)
                                            MsgText = "MTH " & NameA2 & " took Sea Zone '" & ZoneName & "' from the  MTH " & NameB2 & "."
                                            LogText = "We took Sea Zone '" & ZoneName & "' from the  MTH " & NameB2 & ". Glory to us!"
                                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "1", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            For n = 2 To game.Data.RegimeCounter
                                                ' This message goes only to human, awake regimes
                                                ' that can see one of the two MTHs. Fog of war being
                                                ' off does not add recipients here.
                                                If Not game.Data.RegimeObj(n).AI And Not game.Data.RegimeObj(n).Sleep AndAlso (game.EventRelatedObj.OceanStories_CanRegSee(game.Data.RegimeObj(n).id, MTHID, False, False).Counter > -1 Or game.EventRelatedObj.OceanStories_CanRegSee(game.Data.RegimeObj(n).id, OtherID, False, False).Counter > -1) Then
                                                    game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(n).id, 1, "maritimeVictory", 2, 1, True)
                                                    game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(n).id, 1, "maritimeVictoryText", 2, MsgText, True)
                                                End If
                                            Next n
                                            LogText = "We lost Sea Zone '" & ZoneName & "' to the  MTH " & NameA2 & ". Damnation!"
                                            game.Data.StringListObj(StringListLog).AddRowWithData(OtherID.ToString(), game.Data.Round.ToString(), "1", LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            ' These two rows carry the zone-coded categories and
                                            ' hold the short form of the message that is kept
                                            ' longer.
                                            LogText = "We took " & ZoneName & " from " & NameB & " MTH."
                                            ' Capture and loss rows use codes 100000 + zone and
                                            ' 50000 + zone. Both are at least 50000, so the log
                                            ' cleanup keeps them for 30 rounds instead of 10.
                                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), (100000 + SeaZoneID).ToString(), LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            LogText = "We lost " & ZoneName & " to " & NameA & " MTH."
                                            game.Data.StringListObj(StringListLog).AddRowWithData(OtherID.ToString(), game.Data.Round.ToString(), (50000 + SeaZoneID).ToString(), LogText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        End If
                                    End If
                                Else
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "12", "Offensive operations were launched, but no enemy Fleets were found.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
        End If

        'Feats, trade policies, elders and dividends:
        If IsPlayerTurn Then
            ' This section walks MTHs with flag 1 and runs, in order, feat effects, piracy, trade
            ' policy, the Elder contest and dividends. The dividend part uses the locals Greed and
            ' Expansionist, which already hold any changes made earlier in the same pass.
            For i = 0 To game.Data.StringListObj(StringListMTH).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 2)))
                If Regime = 1 Then
                    ' Expansionist, Greed, Aggr2 and Skill2 are kept in locals and changed in
                    ' place below. The stored values are written only where a change happens.
                    Expansionist = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "expansionist", 2)))
                    Greed = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "greed", 2)))
                    Aggr2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "aggression", 2)))
                    Skill2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "skill", 2)))
                    Leader = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "leader", 2)))
                    ' currentElderSupport and newElderSupport are the support levels of the
                    ' current Elder and of the opposition, as the log texts below name them.
                    CurrentSupport = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "currentElderSupport", 2)))
                    NewSupport = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "newElderSupport", 2)))
                    ' Support is indexed by regime slot, not id, and sized to RegimeCounter.
                    ' Slots 0 and 1 stay 0.
                    ReDim Support(game.Data.RegimeCounter)
                    For RegNr1 = 2 To game.Data.RegimeCounter
                        ' Each regime's own support for the opposition is read into Support by
                        ' slot. It is cleared on a change of Elder and otherwise fades by one per
                        ' round.
                        Support(RegNr1) = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, game.Data.RegimeObj(RegNr1).id, 2, "yourNewElderSupport", 3)))
                    Next RegNr1
                    Ships2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ships", 2)))
                    Feat2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "feat", 2)))
                    Enforce = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "enforce", 2)))
                    Democracy = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "democracy", 2)))
                    Meritocracy = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "meritocracy", 2)))
                    ' Last round's fleet is read before this round's count is written over it.
                    ' The dividend share below compares the two.
                    ShipsLast = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "shipsLastRound", 2)))
                    ' The stored value is replaced right after being read, and the auction section
                    ' reads it again later in this same round.
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "shipsLastRound", 2, Ships2, True)
                    OwnStock = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ownStock", 2)))
                    TotalStock = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "totalStock", 2)))
                    Earned = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "earned", 2)))
                    DividendPaid = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "dividendPaid", 2)))
                    ' PaidTotal sums this MTH's payments for the round and is stored as
                    ' "dividendlast".
                    PaidTotal = 0
                    For RegNr2 = 2 To game.Data.RegimeCounter
                        RegID1 = game.Data.RegimeObj(RegNr2).id
                        ' Received dividends are reset to 0 for every status 1 regime before
                        ' paying, so a holder that gets nothing this round shows 0.
                        Parse = CInt(Val(game.Data.StringListObj(StringListRegimeStatus).GetData(0, RegID1, 1)))
                        If Parse = 1 Then
                            game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegID1, 2, "dividendReceived", 3, 0, True)
                        End If
                    Next RegNr2
                    ' Feat 11 lowers ratings here. If the Elder changes below, the same feat
                    ' halves greed and aggression again.
                    If Feat2 = 11 Then
                        ' The Jolly Crew pulls high ratings down by 1..3 whenever they beat a
                        ' random 10..99, never below 1.
                        If Aggr2 > DrawMod.RandyNumber.Next(10, 100) Then
                            ' Next(1, 4) yields 1..3. Example: aggression 50 beats the 10..99 draw
                            ' on 10..49, about 44 percent of the time.
                            Value5 = DrawMod.RandyNumber.Next(1, 4)
                            Aggr2 -= Value5
                            If Aggr2 < 1 Then Aggr2 = 1
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "aggression", 2, Aggr2, False)
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH Aggression Rating down with -" & Value5.ToString() & " due to Jolly Crew Feat.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                        ' The local Greed is lowered too, so the trade and dividend parts below
                        ' use the new value.
                        If Greed > DrawMod.RandyNumber.Next(10, 100) Then
                            Value5 = DrawMod.RandyNumber.Next(1, 4)
                            Greed -= Value5
                            If Greed < 1 Then Greed = 1
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "greed", 2, Greed, False)
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH Greed Rating down with -" & Value5.ToString() & " due to Jolly Crew Feat.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If
                    If Feat2 = 8 Then
                        For n = 0 To game.Data.StringListObj(StringListMTH).Length
                            OtherID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(n, 0)))
                            Value2 = CInt(Val(game.Data.StringListObj(StringListMTH).Data(n, 2)))
                            ' Only other MTHs with flag 1 are affected.
                            If Value2 = 1 And MTHID <> OtherID Then
                                Value3 = 0
                                Value4 = 0
                                Value4 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, OtherID, 1, MTHID, 2, "relation", 3)))
                                ' And binds before Or here. The relation drops every round
                                ' while above -20, and with a 20 percent chance while above
                                ' -40. The same value is written in both directions.
                                If Value4 > -20 Or Value4 > -40 And DrawMod.RandyNumber.Next(0, 100) < 20 Then
                                    ' Example: a relation of -19 drops to -20 in every round. From
                                    ' -20 down to -39 it drops only in 20 percent of rounds, and
                                    ' at -40 or below it stops moving.
                                    Value5 = 1
                                    Value4 -= Value5
                                    If Value4 < -50 Then Value4 = -50
                                    game.Data.StringListObj(StringListTrade).SetData3(0, OtherID, 1, MTHID, 2, "relation", 3, Value4, True)
                                    game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, OtherID, 2, "relation", 3, Value4, True)
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH relation with " & game.Data.StringListObj(StringListMTH).Data(n, 3) & " MTH down with -" & Value5.ToString() & " due to Maritime Imperialists Feat.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If
                        Next n
                    End If
                    ' Piracy against a status 1 regime is lowered only when this MTH enforces, has
                    ' feat 6, or is allied with that regime.
                    For RegNr3 = 2 To game.Data.RegimeCounter
                        RegID2 = game.Data.RegimeObj(RegNr3).id
                        Parse = CInt(Val(game.Data.StringListObj(StringListRegimeStatus).GetData(0, RegID2, 1)))
                        If Parse = 1 Then
                            Parse3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "alliance", 2)))
                            IsAlly = False
                            If Parse3 = RegID2 Then IsAlly = True
                            If Enforce > 0 Or Feat2 = 6 Or IsAlly Then
                                ' Piracy is read from the trade list, keyed by this MTH and the
                                ' regime.
                                Value3 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, RegID2, 2, "piracy", 3)))
                                ' Piracy is capped at 100 but can fall below zero. The roll's
                                ' chance then falls, so -10 passes about 80 percent of the
                                ' time.
                                If Value3 > 100 Then
                                    Value3 = 100
                                    game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegID2, 2, "piracy", 3, Value3, True)
                                End If
                                ' Next(0, 50) yields 0..49, so any piracy of 0 or more always
                                ' passes. Example: piracy 30 with enforcement and the alliance
                                ' drops by 5 to 25.
                                If DrawMod.RandyNumber.Next(0, 50) < Value3 + 50 Then
                                    Value4 = 0
                                    If Enforce > 0 Then Value4 = 1
                                    If Feat2 = 6 Then Value4 += 1
                                    ' Reductions stack: 1 for enforcement, 1 for feat 6 and 4
                                    ' for the alliance partner.
                                    If IsAlly Then Value4 += 4
                                    Value3 -= Value4
                                    game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegID2, 2, "piracy", 3, Value3, True)
                                End If
                            End If
                        End If
                    Next RegNr3
                    ' Feat 6 also pushes relations with other MTHs down. The higher an MTH's
                    ' piracy toward status 1 regimes, the lower the floor its relation is pushed
                    ' to.
                    If Feat2 = 6 Then
                        For n = 0 To game.Data.StringListObj(StringListMTH).Length
                            OtherID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(n, 0)))
                            Value2 = CInt(Val(game.Data.StringListObj(StringListMTH).Data(n, 2)))
                            If Value2 = 1 And MTHID <> OtherID Then
                                Value3 = 0
                                Value4 = 0
                                ' This runs once per status 1 regime, so a Sea Marshall can
                                ' lower the same relation several times in one round.
                                For RegNr4 = 2 To game.Data.RegimeCounter
                                    RegID3 = game.Data.RegimeObj(RegNr4).id
                                    Parse = CInt(Val(game.Data.StringListObj(StringListRegimeStatus).GetData(0, RegID3, 1)))
                                    If Parse = 1 Then
                                        ' Value3 is the other MTH's piracy toward this regime.
                                        Value3 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, OtherID, 1, RegID3, 2, "piracy", 3)))
                                        Value4 = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, OtherID, 2, "relation", 3)))
                                        Value3 -= 10
                                        ' This lookup searches the regime list for a row whose
                                        ' "mth" entry equals OtherID and returns its column 0. A
                                        ' positive result adds 30.
                                        Value6 = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(1, "mth", 2, OtherID, 0)))
                                        If Value6 > 0 Then Value3 += 30
                                        If Value3 > 45 Then Value3 = 45
                                        If Value3 > 0 Then
                                            Value3 = 0 - Value3
                                        Else
                                            Value3 = 0 - Value3
                                        End If
                                        ' Example: piracy 20 with no linked regime gives 10, and
                                        ' the relation falls by 1 or 2 while it is above -10. With
                                        ' a linked regime the same piracy gives 40, so the floor
                                        ' becomes -40.
                                        If Value4 > Value3 Then
                                            Value5 = DrawMod.RandyNumber.Next(1, 3)
                                            Value4 -= Value5
                                            If Value4 < -50 Then Value4 = -50
                                            game.Data.StringListObj(StringListMTHRelations).SetData3(0, MTHID, 1, OtherID, 2, "relation", 3, Value4, True)
                                            game.Data.StringListObj(StringListMTHRelations).SetData3(0, OtherID, 1, MTHID, 2, "relation", 3, Value4, True)
                                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH relation with " & game.Data.StringListObj(StringListMTH).Data(n, 3) & " MTH down with -" & Value5.ToString() & " due to Sea Marshall Feat.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        End If
                                    End If
                                Next RegNr4
                            End If
                        Next n
                    End If
                    'trade policies:
                    For n = 2 To game.Data.RegimeCounter
                        ' RegID4 keys the trade list lookups, while n picks the regime name for
                        ' the log lines.
                        RegID4 = game.Data.RegimeObj(n).id
                        Parse = CInt(Val(game.Data.StringListObj(StringListRegimeStatus).GetData(0, RegID4, 1)))
                        If Parse = 1 Then
                            ' The trade score is the relation on 0..100, two thirds of it with
                            ' feat 12. It is then reduced by greed / 300 of itself, moved by a
                            ' random -10..+9 and clamped to 0..100. Example: relation 10 and
                            ' greed 60 give 60 - 12 = 48, then about 38 to 57.
                            Parse2 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, RegID4, 2, "relation", 3))) + 50
                            ' The partner is read again for each regime, although it is the same
                            ' for every regime within this MTH.
                            Parse3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "alliance", 2)))
                            IsAlly2 = False
                            If Parse3 = RegID4 Then IsAlly2 = True
                            ' GreedMult is 3 with feat 12. That triples greed in the worsening
                            ' tests and multiplies it by nine in the improving ones.
                            GreedMult = 1
                            If Feat2 = 12 Then
                                GreedMult = 3
                                Parse2 = CInt(Parse2 * 0.66)
                            End If
                            ' Example: a score of 60 with greed 60 loses 12, leaving 48 before the
                            ' random shift.
                            Parse2 -= CInt(Parse2 * Greed / 300)
                            Parse2 += DrawMod.RandyNumber.Next(0, 20)
                            Parse2 -= 10
                            If Parse2 < 0 Then Parse2 = 0
                            If Parse2 > 100 Then Parse2 = 100
                            ' Status 0 is Fair, 2 Monopoly Abuse and 4 Monopoly Stranglehold,
                            ' as the logs name them. Worsening needs a low score and a greed
                            ' roll. The alliance partner is never worsened and always
                            ' improved.
                            Parse3 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, RegID4, 2, "status", 3)))
                            ' Status 0 can only worsen to 2 here. Reaching 4 takes a later round
                            ' that starts at status 2.
                            If Parse3 = 0 Then
                                ' Only scores up to about 33 can pass the first test. Greed
                                ' then sets the odds out of 0..199, and feat 12 triples greed
                                ' here.
                                If DrawMod.RandyNumber.Next(0, 35) > Parse2 And Not IsAlly2 Then
                                    ' Example: greed 60 passes on draws 0..60 of 0..199, about 30
                                    ' percent. Feat 12 raises greed to 180 here, about 90 percent.
                                    If DrawMod.RandyNumber.Next(0, 200) <= Greed * GreedMult Then
                                        Parse3 = 2
                                        game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegID4, 2, "status", 3, Parse3, True)
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH decided to worsen its Trade Policy towards " & game.Data.RegimeObj(n).Name & " to Monopoly Abuse.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                End If
                            ElseIf Parse3 <= 2 Then
                                ' Both the Stranglehold and the Fair tests run in the same
                                ' pass. If both pass, the later write of Fair stands.
                                If DrawMod.RandyNumber.Next(0, 25) > Parse2 And Not IsAlly2 AndAlso DrawMod.RandyNumber.Next(0, 400) <= Greed * GreedMult Then
                                    Parse3 = 4
                                    game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegID4, 2, "status", 3, Parse3, True)
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH decided to worsen its Trade Policy towards " & game.Data.RegimeObj(n).Name & " to Monopoly Stranglehold.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                                ' Example: a score of 60 passes on draws 45..59 of 45..64, 75
                                ' percent. A score of 45 or less never passes unless the regime is
                                ' the ally.
                                If DrawMod.RandyNumber.Next(45, 65) < Parse2 Or IsAlly2 Then
                                    ' Improving needs a draw from 0..99 at least as high as a
                                    ' draw up to greed * 5 * GreedMult squared. Feat 12 makes
                                    ' that range nine times wider.
                                    If DrawMod.RandyNumber.Next(0, 100) >= DrawMod.RandyNumber.Next(0, Greed * 5 * GreedMult * GreedMult) Or IsAlly2 Then
                                        ' With greed 0 the upper draw is Next(0, 0), which returns
                                        ' 0, so the improvement always passes.
                                        Parse3 = 0
                                        game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegID4, 2, "status", 3, Parse3, True)
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH decided to improve its Trade Policy towards " & game.Data.RegimeObj(n).Name & " to Fair.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                End If
                            ElseIf Parse3 <= 4 AndAlso (DrawMod.RandyNumber.Next(35, 55) < Parse2 Or IsAlly2) AndAlso (DrawMod.RandyNumber.Next(0, 100) >= DrawMod.RandyNumber.Next(0, Greed * 3 * GreedMult * GreedMult) Or IsAlly2) Then
                                ' A Stranglehold only steps back to Abuse, never straight to Fair,
                                ' and it needs a score above a 35..54 draw.
                                Parse3 = 2
                                game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegID4, 2, "status", 3, Parse3, True)
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "MTH decided to improve its Trade Policy towards " & game.Data.RegimeObj(n).Name & " to Monopoly Abuse.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                    Next n
                    'elder change:
                    If NewSupport > CurrentSupport Then
                        ' Each side rolls 100 plus its support, and democracy adds up to 10
                        ' for the opposition.
                        Parse = 100 + DrawMod.RandyNumber.Next(0, NewSupport)
                        Parse2 = 100 + DrawMod.RandyNumber.Next(0, CurrentSupport)
                        If Democracy > 0 Then
                            Parse += DrawMod.RandyNumber.Next(0, 10)
                        End If
                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "Opposition Elder has more support. Opposition roll: " & Parse.ToString() & " vs Current Elder roll: " & Parse2.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ' A tie or a lower opposition roll leaves the Elder in place, but the
                        ' support decay below still runs.
                        If Parse > Parse2 Then
                            ' The takeover chance is how far the opposition roll exceeds the
                            ' current one, in percent. Example: 130 against 110 gives 18
                            ' percent. Democracy adds a second, flat chance of about 10
                            ' percent.
                            Parse3 = CInt(100 * Parse / Parse2) - 100
                            ' Example: 130 against 110 gives CInt(118.18) - 100 = 18.
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "Opposition has chance to take over: " & Parse3.ToString() & "%.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            If Parse3 > 0 AndAlso (DrawMod.RandyNumber.Next(0, 100) < Parse3 Or Democracy > 0 And DrawMod.RandyNumber.Next(0, 100) < 10) Then
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "Opposition toppled the Current Elder. New Elder takes power!", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "9", "MTH has a new Elder.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                ' The old ratings and leader are stored before the new ones are
                                ' drawn, so the previous Elder's values remain readable.
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "oldexpansionist", 2, Expansionist, True)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "oldaggression", 2, Aggr2, True)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "oldskill", 2, Skill2, True)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "oldleader", 2, Leader, True)
                                ' The old leader's column 4 text is read before the new leader
                                ' is chosen and is then copied to the new leader's row.
                                LeaderText = game.Data.StringListObj(StringListLeader).GetData(0, Leader, 4)
                                ' New traits swing to the opposite half: a value above 50
                                ' becomes 0..65, otherwise 33..99. Greed and skill are
                                ' averaged with a random draw, and meritocracy draws skill
                                ' from 50 up.
                                If Expansionist > 50 Then
                                    ' Next(0, 66) yields 0..65 and Next(33, 100) yields 33..99. A
                                    ' new Elder's rating is drawn from the band that leans away
                                    ' from the old value.
                                    Expansionist = DrawMod.RandyNumber.Next(0, 66)
                                ElseIf Expansionist <= 50 Then
                                    Expansionist = DrawMod.RandyNumber.Next(33, 100)
                                End If
                                If Aggr2 > 50 Then
                                    Aggr2 = DrawMod.RandyNumber.Next(0, 66)
                                ElseIf Aggr2 <= 50 Then
                                    Aggr2 = DrawMod.RandyNumber.Next(33, 100)
                                End If
                                ' Example: greed 80 and a draw of 40 give 60.
                                Greed = CInt((DrawMod.RandyNumber.Next(0, 100) + Greed) / 2)
                                ' With feat 11 the new greed is also halved, and aggression
                                ' becomes half of a 0..65 draw, which is 0..32 after rounding half
                                ' to even.
                                If Feat2 = 11 Then
                                    Greed = CInt(Greed / 2)
                                    Aggr2 = DrawMod.RandyNumber.Next(0, 66)
                                    Aggr2 = CInt(Aggr2 / 2)
                                End If
                                ' Example: skill 40 with meritocracy averages with 50..99 to
                                ' 45..70. Without it the average with 0..99 gives 20..70.
                                If Meritocracy > 0 Then
                                    Skill2 = CInt((DrawMod.RandyNumber.Next(50, 100) + Skill2) / 2)
                                Else
                                    Skill2 = CInt((DrawMod.RandyNumber.Next(0, 100) + Skill2) / 2)
                                End If
                                ' The new leader id comes from checkHardcodedIF. It is stored as
                                ' the MTH's "leader" and used below to update that leader's row.
                                Leader = checkHardcodedIF(24, -2, 0, 0, -1)
                                For RegNr5 = 2 To game.Data.RegimeCounter
                                    ' Only regimes with positive support for the opposition gain
                                    ' relation from the change.
                                    If Support(RegNr5) > 0 Then
                                        ' Supporters gain relation from the room left under
                                        ' 100, in proportion to their share of the new Elder's
                                        ' support. Example: relation 20 (70 on the 0..100
                                        ' scale) leaves room 30, and support 8 of 40 gives 6,
                                        ' then a random value of at least 3.
                                        Parse4 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, game.Data.RegimeObj(RegNr5).id, 2, "relation", 3))) + 50
                                        Parse5 = Math.Max(0, 100 - Parse4)
                                        Parse6 = Math.Min(Parse5, CInt(Parse5 * (Support(RegNr5) / NewSupport)))
                                        If Parse6 > 3 Then
                                            Parse6 = DrawMod.RandyNumber.Next(CInt(Parse6 / 2), Parse6 + 1)
                                        End If
                                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "Relation with " & game.Data.RegimeObj(RegNr5).Name & " goes up with " & Parse6.ToString() & " points because of their previous support for the new Elder", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        ' The gain is added on the 0..100 scale, capped at 100 and
                                        ' shifted back by 50 before it is stored.
                                        Parse4 += Parse6
                                        If Parse4 > 100 Then Parse4 = 100
                                        Parse4 -= 50
                                        ' The supporter's support is used up and stored as 0, so
                                        ' the decay loop below skips it.
                                        Support(RegNr5) = 0
                                        game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, game.Data.RegimeObj(RegNr5).id, 2, "relation", 3, Parse4, False)
                                        game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, game.Data.RegimeObj(RegNr5).id, 2, "yourNewElderSupport", 3, Support(RegNr5), False)
                                    End If
                                Next RegNr5
                                ' The MTH's own "yourNewElderSupport" entry is reset, and
                                ' "elderChanged" records the round of the change.
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "yourNewElderSupport", 2, 0, True)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "elderChanged", 2, game.Data.Round, True)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "leader", 2, Leader, True)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "expansionist", 2, Expansionist, False)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "aggression", 2, Aggr2, False)
                                game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "skill", 2, Skill2, False)
                                ' The new leader's row, found by id, gets 1 in column 8 and the
                                ' old leader's column 4 text.
                                game.Data.StringListObj(StringListLeader).SetData(0, Leader, 8, 1, False)
                                game.Data.StringListObj(StringListLeader).SetData(0, Leader, 4, LeaderText, False)
                                ' The winner's support becomes the old incumbent's plus 20,
                                ' and the loser's is swapped in as the new opposition. The new
                                ' Elder starts 20 points ahead.
                                Parse = CurrentSupport
                                CurrentSupport = NewSupport + 20
                                NewSupport = Parse
                            End If
                        End If
                    End If
                    ' Support decays only while the two levels differ. Equal levels stay where
                    ' they are.
                    If NewSupport <> CurrentSupport Then
                        ' Both levels fall by max / 20 + 1 each round they differ. Example: 45
                        ' and 30 each lose 3.
                        Parse = CInt(Math.Max(CurrentSupport, NewSupport) / 20) + 1
                        NewSupport -= Parse
                        CurrentSupport -= Parse
                        If Parse > 0 Then
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "7", "Opposition and current Elder Support Levels both diminished with " & Parse.ToString() & " points.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If
                    ' Both levels are floored at 0 before they are stored.
                    If NewSupport < 1 Then NewSupport = 0
                    If CurrentSupport < 1 Then CurrentSupport = 0
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "newElderSupport", 2, NewSupport, False)
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "currentElderSupport", 2, CurrentSupport, False)
                    ' Each supporter's own support fades by one per round. Those zeroed by a
                    ' change of Elder are skipped.
                    For RegNr6 = 2 To game.Data.RegimeCounter
                        If Support(RegNr6) > 0 Then
                            Support(RegNr6) -= 1
                            If 0 > Support(RegNr6) Then Support(RegNr6) = 0
                            game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, game.Data.RegimeObj(RegNr6).id, 2, "yourNewElderSupport", 3, Support(RegNr6), False)
                        End If
                    Next RegNr6
                    'dividends:
                    Treasury = CInt(Val(game.Data.StringListObj(StringListMTH).GetData(0, MTHID, 1)))
                    ' The zone count feeds the held-back amount below through its square root.
                    ZoneCount2 = 0
                    For n = 0 To game.Data.StringListObj(StringListZoneOwner).Length
                        Value1 = CInt(Val(game.Data.StringListObj(StringListZoneOwner).Data(n, 1)))
                        If Value1 = MTHID Then
                            ZoneCount2 += 1
                        End If
                    Next n
                    ' The value 50 stays when the fleet shrank to no ships at all.
                    DividendShare = 50
                    ' The kept share follows expansionism. A shrinking fleet scales it by the
                    ' square of the fleet ratio. Example: expansionist 60 with 8 of last
                    ' round's 10 ships keeps about 38, so 62 percent is considered for
                    ' dividends. With no ships left the share stays at 50.
                    If Ships2 >= ShipsLast Then
                        DividendShare = Expansionist
                        DividendShare = Math.Max(0, Math.Min(100, DividendShare))
                    ElseIf ShipsLast > Ships2 And Ships2 > 0 Then
                        DividendShare = Expansionist
                        DividendShare = Math.Max(0, Math.Min(100, DividendShare))
                        DividendShare = CInt(DividendShare * Ships2 / ShipsLast)
                        DividendShare = CInt(DividendShare * Ships2 / ShipsLast)
                        DividendShare = Math.Max(0, Math.Min(100, DividendShare))
                    End If
                    ' Example: expansionist 60 with a steady fleet keeps 60 percent, which leaves
                    ' 40 percent of earnings for shareholders.
                    DividendShare = 100 - DividendShare
                    If DividendShare < 0 Then DividendShare = 0
                    EarnedPlus = Earned + CInt(Treasury / 20)
                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "3", "MTH earnings are " & Earned.ToString() & " Crd. 1/20th of Treasury is " & CInt(Treasury / 20).ToString() & " Crd. " & DividendShare.ToString() & "% is considered for Dividend pay.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    ' The pool is that share of this round's earnings plus a twentieth of the
                    ' treasury.
                    Parse = CInt(Earned * DividendShare / 100) + CInt(Treasury / 20)
                    ' Parse3 is a single 0..99 draw that picks one of four bands, with odds of 50,
                    ' 30, 15 and 5 percent.
                    Parse3 = DrawMod.RandyNumber.Next(0, 100)
                    Threshold = 0
                    ' The random band sets how much treasury is held back, and more zones
                    ' raise it. The cap Parse2 uses the band value itself. The logged
                    ' threshold and the bonus steps use the expansionist-scaled value.
                    If Parse3 < 50 Then
                        ' Example: 4 zones in the first band hold back CInt(1000 + 2 * 200) =
                        ' 1400. A treasury of 3000 then allows at most 1600.
                        Parse2 = Treasury - CInt(1000 + Math.Sqrt(ZoneCount2) * 200)
                        Threshold = CInt(1000 + Math.Sqrt(ZoneCount2) * 200)
                    ElseIf Parse3 < 80 Then
                        Parse2 = Treasury - CInt(500 + Math.Sqrt(ZoneCount2) * 150)
                        Threshold = CInt(500 + Math.Sqrt(ZoneCount2) * 150)
                    ElseIf Parse3 < 95 Then
                        Parse2 = Treasury - CInt(300 + Math.Sqrt(ZoneCount2) * 100)
                        Threshold = CInt(300 + Math.Sqrt(ZoneCount2) * 100)
                    Else
                        Parse2 = Treasury - CInt(100 + Math.Sqrt(ZoneCount2) * 50)
                        Threshold = CInt(100 + Math.Sqrt(ZoneCount2) * 50)
                    End If
                    ' Example: 4 zones in the first band give 1400. Expansionist 70 adds 490
                    ' (1890) and then 756 more, for 2646.
                    Threshold += CInt(Threshold * Expansionist / 200)
                    Threshold += CInt(Threshold * Math.Max(0, Expansionist - 50) / 50)
                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "3", "Treasury: " & Treasury.ToString() & " Crd. Will consider paying Dividends when Treasury gets above " & Threshold.ToString() & " Credits.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    ' A treasury below the held-back amount allows no payout.
                    If 0 > Parse2 Then Parse2 = 0
                    ' Example: earnings of 1000 at 40 percent plus 3000 / 20 make 550, which is
                    ' under the cap of 1600.
                    If Parse > Parse2 Then Parse = Parse2
                    ' Surplus above the threshold adds fixed bonuses in steps. The final cap
                    ' still keeps the payout within treasury minus the band value.
                    If Treasury - Threshold > 500 And Parse < 450 Then Parse += 50
                    If Treasury - Threshold > 1000 And Parse < 900 Then Parse += 100
                    If Treasury - Threshold > 1500 And Parse < 1400 Then Parse += 100
                    If Treasury - Threshold > 2000 And Parse < 1800 Then Parse += 200
                    If Treasury - Threshold > 4000 And Parse < 3700 Then Parse += 300
                    ' The cap is applied again after the bonuses, so they never push the payout
                    ' past what the band allows.
                    If Parse > Parse2 Then Parse = Parse2
                    If Parse >= 0 Then
                        ' Only stock rows of this MTH are visited. Each holder's amount is worked
                        ' out on its own from the pool rather than split in advance.
                        For n = 0 To game.Data.StringListObj(StringListTrade).Length
                            If CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 0))) = MTHID AndAlso LCase(game.Data.StringListObj(StringListTrade).Data(n, 2)) = "stock" Then
                                ' Trade rows with "stock" in column 2, matched
                                ' case-insensitively, hold the holder id in column 1 and the
                                ' share count in column 3.
                                Shares = CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 3)))
                                If Shares > 0 Then
                                    Holder = CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 1)))
                                    ' Holders whose slot is 0 or 1 are skipped here.
                                    HolderNr = game.HandyFunctionsObj.GetRegimeByID(Holder)
                                    ' Only regimes in slot 2 and up are paid. The influence
                                    ' pass below accepts any slot found.
                                    If HolderNr > 1 Then
                                        ' With a pool of 0, each holder still gets a "no
                                        ' dividends" log line.
                                        If Parse > 0 Then
                                            Credits = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, Holder, 1, "credits", 2)))
                                            ' Per holder, the pool is multiplied by the dividend
                                            ' share and by shares over twice the total, then
                                            ' softened by greed and doubled. Example: pool 1000,
                                            ' share 60, 10 of 100 shares and greed 60 give 30,
                                            ' then 21, then 42. Feat 11 doubles it again, and
                                            ' feat 12 halves it with a floor of 1.
                                            Parse3 = CInt(DividendShare / 100 * (Shares / (2 * TotalStock)) * Parse)
                                            If Greed > 0 Then
                                                ' Example: greed 60 keeps (100 + 40) / 200 = 70
                                                ' percent. Greed 0 skips the step and keeps the full
                                                ' amount.
                                                Parse3 = CInt(Parse3 * ((100 + (100 - Greed)) / 200))
                                            End If
                                            ' The doubling offsets the division by twice the total
                                            ' stock. The holder's portion is therefore shares over
                                            ' total, before the greed and feat factors.
                                            Parse3 *= 2
                                            If Feat2 = 11 Then
                                                Parse3 *= 2
                                            ElseIf Feat2 = 12 Then
                                                Parse3 = CInt(Parse3 / 2)
                                                If Parse3 < 1 Then Parse3 = 1
                                            End If
                                            ' Treasury shrinks as each holder is paid, so later
                                            ' holders are capped by what is left.
                                            If Parse3 > Treasury Then Parse3 = Treasury
                                            ' The payment is added to the holder's "credits" entry
                                            ' in the regime list.
                                            Credits += Parse3
                                            game.Data.StringListObj(StringListRegime).SetData2(0, Holder, 1, "credits", 2, Credits, True)
                                            game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, Holder, 2, "dividendReceived", 3, Parse3, True)
                                            ' Earned, DividendPaid, PaidTotal and Treasury change
                                            ' with each payment and are stored after the influence
                                            ' pass.
                                            Earned -= Parse3
                                            DividendPaid += Parse3
                                            PaidTotal += Parse3
                                            Treasury -= Parse3
                                            PaidText = "Paid " & Parse3.ToString() & " Credits Dividends to " & game.Data.RegimeObj(HolderNr).Name
                                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "3", PaidText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        Else
                                            NoPayText = "No dividends distributed to " & game.Data.RegimeObj(HolderNr).Name & " for this round..."
                                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "3", NoPayText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        End If
                                    End If
                                End If
                            End If
                        Next n
                    End If
                    ' The total line is written even when nothing was paid.
                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "9", "Paid a total of " & PaidTotal.ToString() & " Credits of Dividends to shareholders", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    ' Influence is granted every round from holdings alone and adds up in
                    ' "influencePoints".
                    For n = 0 To game.Data.StringListObj(StringListTrade).Length
                        If CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 0))) = MTHID AndAlso LCase(game.Data.StringListObj(StringListTrade).Data(n, 2)) = "stock" Then
                            Shares2 = CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 3)))
                            Holder2 = CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 1)))
                            HolderNr2 = game.HandyFunctionsObj.GetRegimeByID(Holder2)
                            If HolderNr2 > -1 Then
                                ' Influence is the percentage of half the total stock held.
                                ' Example: 10 of 100 shares give 5 points each round, whether
                                ' or not a dividend was paid.
                                Parse3 = CInt(Shares2 * 100 / (2 * TotalStock))
                                If Parse3 > 0 Then
                                    InfluenceText = game.Data.RegimeObj(HolderNr2).Name & " earned " & Parse3.ToString() & " Infuence Points due to its shareholder power."
                                    game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "3", InfluenceText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    Influence = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, Holder2, 2, "influencePoints", 3)))
                                    Influence += Parse3
                                    game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, Holder2, 2, "influencePoints", 3, Influence, True)
                                End If
                            End If
                        End If
                    Next n
                    ' Only the floored values are stored, so treasury and earnings are never
                    ' saved below 0.
                    If 0 > Treasury Then Treasury = 0
                    ' The treasury goes back to column 1 of the MTH list after all payments.
                    game.Data.StringListObj(StringListMTH).SetData(0, MTHID, 1, Treasury, False)
                    If 0 > Earned Then Earned = 0
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "earned", 2, Earned, True)
                    ' "dividendPaid" is a running total across rounds, while "dividendlast" keeps
                    ' only this round's sum.
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "dividendPaid", 2, DividendPaid, True)
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "dividendlast", 2, PaidTotal, True)
                End If
            Next i
        End If

        'Share auctions started by the MTH:
        If IsPlayerTurn Then
            ' At most one share auction per MTH is opened in each round, and only MTHs with flag 1
            ' can open one.
            For i = 0 To game.Data.StringListObj(StringListMTH).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 2)))
                If Regime = 1 Then
                    MTHName = game.Data.StringListObj(StringListMTH).Data(i, 3)
                    Ships3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ships", 2)))
                    Feat3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "feat", 2)))
                    LastAuction = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "lastAuction", 2)))
                    ShipsLast2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "shipsLastRound", 2)))
                    ShipsBought = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "shipsBought", 2)))
                    Expansionist2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "expansionist", 2)))
                    Greed2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "greed", 2)))
                    OwnStock2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ownStock", 2)))
                    TotalStock2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "totalStock", 2)))
                    ' "bestSellPressure" is read here and stored at the end of this block after
                    ' decay or reset.
                    SellPressure = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "bestSellPressure", 2)))
                    Treasury2 = CInt(Val(game.Data.StringListObj(StringListMTH).GetData(0, MTHID, 1)))
                    ZoneCount3 = 0
                    ' Sell pressure only raises the local expansionism used for these sale
                    ' rolls. The stored rating is untouched.
                    If SellPressure > 0 Then
                        Expansionist2 += DrawMod.RandyNumber.Next(0, SellPressure)
                    End If
                    For n = 0 To game.Data.StringListObj(StringListZoneOwner).Length
                        Value1 = CInt(Val(game.Data.StringListObj(StringListZoneOwner).Data(n, 1)))
                        If Value1 = MTHID Then
                            ZoneCount3 += 1
                        End If
                    Next n
                    ' SellCount 0 means no auction. The gates below can only set it to 0, never
                    ' raise it.
                    SellCount = 0
                    ' An MTH holding all of its own shares floats some with a chance of a
                    ' third of its expansionism, and only after a random round 5..14. A sale
                    ' is TotalStock / 15 shares, at least one, so 30 shares sell 2.
                    If TotalStock2 = OwnStock2 And TotalStock2 > 0 And DrawMod.RandyNumber.Next(0, 100) < Expansionist2 / 3 And DrawMod.RandyNumber.Next(5, 15) < game.Data.Round Then
                        SellCount = CInt(TotalStock2 / 15)
                        If SellCount < 1 Then SellCount = 1
                    ElseIf OwnStock2 > 0 Then
                        ' A shrinking fleet makes a sale likelier. The chance is half the
                        ' expansionism in percent when no ships were bought and a sixth when some
                        ' were; a fleet that did not shrink uses a twelfth.
                        If ShipsLast2 > Ships3 Then
                            If ShipsBought < 1 Then
                                If DrawMod.RandyNumber.Next(0, 100) < Expansionist2 / 2 Then
                                    SellCount = CInt(TotalStock2 / 15)
                                    If SellCount < 1 Then SellCount = 1
                                End If
                            ElseIf DrawMod.RandyNumber.Next(0, 100) < Expansionist2 / 6 Then
                                SellCount = CInt(TotalStock2 / 15)
                                If SellCount < 1 Then SellCount = 1
                            End If
                        ElseIf DrawMod.RandyNumber.Next(0, 100) < Expansionist2 / 12 Then
                            SellCount = CInt(TotalStock2 / 15)
                            If SellCount < 1 Then SellCount = 1
                        End If
                        ' Even when none of those rolls passed, one share is offered 10 percent of
                        ' the time.
                        If SellCount = 0 AndAlso DrawMod.RandyNumber.Next(0, 100) < 10 Then
                            SellCount = 1
                        End If
                        ' When outsiders hold under half, a sale is cancelled about two thirds
                        ' of the time unless sell pressure beats a draw from 0..149. Outside
                        ' holdings of exactly 2 or 1 shares use wider pressure ranges.
                        If TotalStock2 - OwnStock2 < TotalStock2 / 2 Then
                            ' Example: sell pressure 50 avoids cancellation on draws 0..49 of
                            ' 0..149, a third of the time. Together with the 34 percent first
                            ' check, a sale survives about 56 percent of the time.
                            If DrawMod.RandyNumber.Next(0, 100) > 33 And DrawMod.RandyNumber.Next(0, 150) >= SellPressure Then
                                SellCount = 0
                            End If
                        ElseIf TotalStock2 - OwnStock2 = 2 Then
                            If DrawMod.RandyNumber.Next(0, 100) > 33 And DrawMod.RandyNumber.Next(0, 350) >= SellPressure Then
                                SellCount = 0
                            End If
                        ElseIf TotalStock2 - OwnStock2 = 1 AndAlso (DrawMod.RandyNumber.Next(0, 100) > 33 And DrawMod.RandyNumber.Next(0, 500) >= SellPressure) Then
                            SellCount = 0
                        End If
                        ' Feat 7 cancels most sales, and cancels every sale while outside
                        ' holders have less than 75 percent of the stock.
                        If Feat3 = 7 Then
                            If DrawMod.RandyNumber.Next(0, 100) < 75 Then
                                SellCount = 0
                            End If
                            If TotalStock2 - OwnStock2 < TotalStock2 * 0.75 Then
                                SellCount = 0
                            End If
                        End If
                    End If
                    ' Only one auction per MTH is open at a time. A row of type 1, active,
                    ' with this MTH in column 3 blocks a new one.
                    Parse2 = game.Data.StringListObj(StringListAuctions).FindRow3(1, 1, 3, MTHID, 7, 1)
                    If Parse2 > -1 Then
                        SellCount = 0
                    End If
                    ' lastAuction is written on every pass below, so this only stops a second
                    ' pass within the same round.
                    If LastAuction > 0 And LastAuction >= game.Data.Round Then
                        SellCount = 0
                    End If
                    ' Parse3 is reused as an "audience exists" flag.
                    Parse3 = 0
                    ' An auction needs an audience: an AI regime in status 1 that can see the
                    ' MTH, or any regime with a comm value or stock in it.
                    If SellCount > 0 Then
                        ' A regime counts through comm or stock. An AI regime with status 1 also
                        ' counts when it can see the MTH.
                        For n = 2 To game.Data.RegimeCounter
                            Parse4 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, game.Data.RegimeObj(n).id, 2, "comm", 3)))
                            If game.Data.RegimeObj(n).AI Then
                                Parse6 = CInt(Val(game.Data.StringListObj(StringListRegimeStatus).GetData(0, game.Data.RegimeObj(n).id, 1)))
                                If Parse6 = 1 Then
                                    Seen = game.EventRelatedObj.OceanStories_CanRegSee(game.Data.RegimeObj(n).id, MTHID, False, False)
                                    If Seen.Counter > -1 Then
                                        Parse3 = 1
                                    End If
                                End If
                            End If
                            Parse5 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, game.Data.RegimeObj(n).id, 2, "stock", 3)))
                            If Parse4 > 0 Or Parse5 > 0 Then
                                Parse3 = 1
                            End If
                        Next n
                    End If
                    ' Without any audience the sale is cancelled before the id and price are
                    ' worked out.
                    If Parse3 = 0 Then
                        SellCount = 0
                    End If
                    ' Ids pack the round and the MTH. Example: round 12 and MTH 7 give
                    ' 12000007, unique per round while MTH ids stay under one million. The
                    ' integer runs past its maximum after about round 2147.
                    AuctionID = game.Data.Round * 1000000 + 0 + MTHID
                    ' Price 1 is the value stored as "stockPrice" when the price cannot be
                    ' computed.
                    Price = 1
                    Parse2 = MonetaryTotal()
                    ' Parse3 is the sea zone list's Length and serves as the divisor.
                    Parse3 = game.Data.StringListObj(StringListSeaZones).Length
                    ' GetDataCount counts zone owner rows whose column 1 is this MTH.
                    Parse4 = game.Data.StringListObj(StringListZoneOwner).GetDataCount(1, MTHID)
                    If Parse4 > 0 And Parse3 > 0 And Parse2 > 0 Then
                        ' The base price is half the monetary total times sqrt(zones held)
                        ' over the sea zone list's Length. Example: 200000, 4 zones and 100
                        ' give 2000.
                        Price = CInt(Parse2 * (Math.Sqrt(Parse4) / Parse3) * 0.5)
                        ' The more of its own stock the MTH still holds, the lower the price
                        ' starts, each band having its own floor.
                        If TotalStock2 = OwnStock2 Then
                            Price = Math.Max(500, CInt(Price * 0.25))
                        ElseIf TotalStock2 > 0 Then
                            ' Example: holding 60 of 100 shares falls in the 0.55 band, so a base
                            ' of 2000 becomes max(800, 1500) = 1500.
                            If OwnStock2 / TotalStock2 > 0.7 Then
                                Price = Math.Max(600, CInt(Price * 0.5))
                            ElseIf OwnStock2 / TotalStock2 > 0.55 Then
                                Price = Math.Max(800, CInt(Price * 0.75))
                            ElseIf OwnStock2 / TotalStock2 > 0.4 Then
                                Price = Math.Max(1100, CInt(Price * 0.75))
                            ElseIf OwnStock2 / TotalStock2 > 0.3 Then
                                Price = Math.Max(1500, CInt(Price * 0.75))
                            ElseIf OwnStock2 / TotalStock2 > 0.15 Then
                                Price = Math.Max(2000, CInt(Price * 0.75))
                            Else
                                Price = Math.Max(2500, Price)
                            End If
                        End If
                        ' The liquidity modifier comes from Martime_Liquidity_PriceMod for this
                        ' MTH.
                        Liquidity = Martime_Liquidity_PriceMod(MTHID)
                        ' Liquidity above 1 is damped by a square root, so 2.25 becomes 1.5.
                        ' Values below 1 apply in full.
                        If Liquidity > 1 Then
                            Liquidity = CSng(Math.Sqrt(Liquidity))
                        End If
                        ' Example: a liquidity of 0.8 takes 20 percent off the price, while 2.25
                        ' adds 50 percent after the square root.
                        Price = CInt(Price * Liquidity)
                        ' Greed moves the price by its distance from 50, in percent: 70 adds
                        ' 20 percent and 30 takes 20 percent off.
                        If Greed2 > 50 Then
                            Price += CInt(Price * (Greed2 - 50) / 100)
                        End If
                        If Greed2 < 50 Then
                            Price -= CInt(Price * (50 - Greed2) / 100)
                        End If
                        If SellCount > 0 Then
                            ' The auction row holds the id, type 1, the seller (the MTH
                            ' itself), the MTH, the minimum price, the share count, the round
                            ' and active flag 1. The resolve pass reads these same columns.
                            game.Data.StringListObj(StringListAuctions).AddRowWithData(AuctionID.ToString(), "1", MTHID.ToString(), MTHID.ToString(), Price.ToString(), SellCount.ToString(), game.Data.Round.ToString(), "1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "10", "MTH Started Auction #" & AuctionID.ToString() & ", minimum bid price: " & Price.ToString() & " Crd.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            ' Only regimes that can see the MTH and hold comm or stock with it get
                            ' the notice. If several auctions notify a regime, the last one sets
                            ' the text.
                            For RegNr7 = 2 To game.Data.RegimeCounter
                                If game.EventRelatedObj.OceanStories_CanRegSee(game.Data.RegimeObj(RegNr7).id, MTHID, False, False).Counter > -1 Then
                                    Parse4 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, game.Data.RegimeObj(RegNr7).id, 2, "comm", 3)))
                                    Parse5 = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, game.Data.RegimeObj(RegNr7).id, 2, "stock", 3)))
                                    If Parse4 > 0 Or Parse5 > 0 Then
                                        Title = "MTH " & MTHName & " has started an Auction."
                                        game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(RegNr7).id, 1, "auctionSucces", 2, 1, True)
                                        game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(RegNr7).id, 1, "auctionSuccesText", 2, Title, True)
                                    End If
                                End If
                            Next RegNr7
                        End If
                    End If
                    ' Sell pressure decays by a quarter each round without a sale and resets
                    ' to 0 after one.
                    If SellCount = 0 Then
                        ' Example: pressure 40 decays to 30, then to 22 (22.5 rounded to even),
                        ' and so on.
                        SellPressure = CInt(SellPressure * 0.75)
                    Else
                        SellPressure = 0
                    End If
                    ' stockPrice is stored every round even without an auction. With no zones
                    ' held or no money in play it stays 1.
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "stockPrice", 2, Price, True)
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "lastAuction", 2, game.Data.Round, True)
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "bestSellPressure", 2, SellPressure, False)
                End If
            Next i
        End If

        'Resolve auctions:
        For i = game.Data.StringListObj(StringListAuctions).Length To 0 Step -1
            ' Only rows with a positive active flag in column 7 are considered. The walk from the
            ' end allows the row to be removed below.
            AuctionActive = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 7)))
            If AuctionActive > 0 Then
                ' MTHID here holds the auction id from column 0, not an MTH. Bids are matched
                ' against it, and the logs print it after "Auction#".
                MTHID = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 0)))
                AuctionType = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 1)))
                Regime = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 2)))
                AuctionRound = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 6)))
                ' Resolve and SellerNr are reset for each auction row.
                Resolve = False
                SellerNr = -1
                ' MTH auctions close on the once-per-round turn, at least one round after
                ' opening. Regime auctions close on the seller's own turn.
                If AuctionType = 1 Then
                    ' Example: an MTH auction opened in round 12 is resolved on the first awake
                    ' regime's turn of round 13.
                    If IsPlayerTurn And game.Data.Round >= AuctionRound + 1 Then
                        Resolve = True
                    End If
                ElseIf AuctionType = 2 Then
                    ' Regime-run auctions store the selling regime in column 2.
                    SellerNr = game.HandyFunctionsObj.GetRegimeByID(Regime)
                    If game.Data.Round >= AuctionRound + 1 And SellerNr = game.Data.Turn Then
                        Resolve = True
                    End If
                End If
                If Resolve Then
                    ' The auctioned MTH is in column 3 and the share count in column 5.
                    AuctionMTH = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 3)))
                    ShareCount = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 5)))
                    MTHName3 = game.Data.StringListObj(StringListMTH).GetData(0, AuctionMTH, 3)
                    ' BestBidder -1 and BestBid 0 mean "no winner yet".
                    BestBidder = -1
                    BestBid = 0
                    LostBids = New SimpleList()
                    BidRows = New SimpleList()
                    ' Every bid whose column 0 equals the auction id is examined. The bidder's
                    ' regime id is in column 2 and the amount in column 3.
                    For n = 0 To game.Data.StringListObj(StringListBids).Length
                        OtherID = CInt(Val(game.Data.StringListObj(StringListBids).Data(n, 0)))
                        If MTHID = OtherID Then
                            BidRows.Add(OtherID, 1, 0, 0, 0, 0, 0, True, False)
                            Value1 = CInt(Val(game.Data.StringListObj(StringListBids).Data(n, 1)))
                            Value2 = CInt(Val(game.Data.StringListObj(StringListBids).Data(n, 2)))
                            Value3 = CInt(Val(game.Data.StringListObj(StringListBids).Data(n, 3)))
                            ' Parse2 is the bidder's slot.
                            Parse2 = game.HandyFunctionsObj.GetRegimeByID(Value2)
                            ' A port modifier above 1 shrinks the bid by a random divisor
                            ' between 100 percent and the modifier. Example: a modifier of 1.3
                            ' makes a bid of 1000 count as about 775 to 1000.
                            PortMod = Maritime_Ports_PriceMod(AuctionMTH, Value2, True)
                            ' PortPct is the modifier in percent. Next(100, PortPct) then draws
                            ' from 100 up to PortPct - 1.
                            PortPct = CInt(PortMod * 100)
                            If PortPct > 100 Then
                                PortPct = DrawMod.RandyNumber.Next(100, PortPct)
                                Value3 = CInt(Value3 * 100 / PortPct)
                            Else
                                PortPct = 100
                            End If
                            ' The first of equal highest adjusted bids wins. Bids from unknown
                            ' regimes neither win nor enter the losing list.
                            If Value3 > BestBid And Parse2 > -1 Then
                                If BestBid > 0 Then
                                    ' A displaced best bid joins the losers so it is credited
                                    ' back below.
                                    LostBids.Add(BestNr, BestBid, BestBidder, 0, 0, 0, 0, True, False)
                                End If
                                ' The winner's adjusted bid, slot and id are kept. The slot is
                                ' used for its name in the reports.
                                BestBid = Value3
                                BestNr = Parse2
                                BestBidder = Value2
                            ElseIf Parse2 > -1 Then
                                LostBids.Add(Parse2, Value3, Value2, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next n
                    WinnerName = "Unknown"
                    ' A winning bid must be above 0 after adjustment, so zero bids never win.
                    If BestBid > 0 Then
                        WinnerName = game.Data.RegimeObj(BestNr).Name
                        ' MTH auctions reduce the MTH's own holding. Regime auctions reduce
                        ' the seller's stock row, floored at 0.
                        If AuctionType = 1 Then
                            OwnStock3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, AuctionMTH, 1, "ownStock", 2)))
                            OwnStock3 -= ShareCount
                            game.Data.StringListObj(StringListMTHData).SetData2(0, AuctionMTH, 1, "ownStock", 2, OwnStock3, True)
                            game.Data.StringListObj(StringListLog).AddRowWithData(AuctionMTH.ToString(), game.Data.Round.ToString(), "11", "MTH sold " & ShareCount.ToString() & " share to " & WinnerName & " for " & BestBid.ToString() & " Crd. [Auction#" & MTHID.ToString() & "]", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            game.Data.StringListObj(StringListLog).AddRowWithData(AuctionMTH.ToString(), game.Data.Round.ToString(), "10", "MTH sold " & ShareCount.ToString() & " share to a Major Regime for " & BestBid.ToString() & " Crd. [Auction#" & MTHID.ToString() & "]", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ElseIf AuctionType = 2 Then
                            ' Stock rows in the trade list are keyed by MTH, holder and "stock".
                            ' SetData3 stores the seller's reduced holding.
                            SellerStock = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, AuctionMTH, 1, Regime, 2, "stock", 3)))
                            SellerStock -= ShareCount
                            If SellerStock < 0 Then SellerStock = 0
                            game.Data.StringListObj(StringListTrade).SetData3(0, AuctionMTH, 1, Regime, 2, "stock", 3, SellerStock, True)
                            Title = "We sold " & ShareCount.ToString() & "x " & MTHName3 & " shares to " & game.Data.RegimeObj(BestNr).Name & " for " & BestBid.ToString() & " Credits. "
                            Title = Title & "We have a total of " & SellerStock.ToString() & " shares left."
                            Helper_AddDetailedCustomReport_ForSpecificRegime(Regime, "Sold " & MTHName3 & " shares", "", 14, Regime, Title)
                            ' For regime auctions this is the seller's slot, since they resolve
                            ' only on the seller's turn.
                            game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "auctionSucces", 2, 1, True)
                            game.Data.StringListObj(StringListRegime).SetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "auctionSuccesText", 2, Title, True)
                            SellerNr2 = game.HandyFunctionsObj.GetRegimeByID(Regime)
                            If SellerNr2 > 0 Then
                                game.Data.StringListObj(StringListLog).AddRowWithData(AuctionMTH.ToString(), game.Data.Round.ToString(), "11", game.Data.RegimeObj(SellerNr2).Name & " sold " & ShareCount.ToString() & " share to " & WinnerName & " for " & BestBid.ToString() & " Crd. [Auction#" & MTHID.ToString() & "]", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                        ' The winner's holding grows by the full share count.
                        WinnerStock = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, AuctionMTH, 1, BestBidder, 2, "stock", 3)))
                        WinnerStock += ShareCount
                        game.Data.StringListObj(StringListTrade).SetData3(0, AuctionMTH, 1, BestBidder, 2, "stock", 3, WinnerStock, True)
                        Title = "Our bid of " & BestBid.ToString() & " Credits on " & ShareCount.ToString() & "x " & MTHName3 & " shares "
                        Title = Title & "was the highest. We won the auction! We now own a total of " & WinnerStock.ToString() & " shares."
                        Helper_AddDetailedCustomReport_ForSpecificRegime(BestBidder, "Won auction for " & MTHName3 & " shares", "", 14, BestBidder, Title)
                        ' The winner's "auctionWon" flag and text are set by its id.
                        game.Data.StringListObj(StringListRegime).SetData2(0, BestBidder, 1, "auctionWon", 2, 1, True)
                        game.Data.StringListObj(StringListRegime).SetData2(0, BestBidder, 1, "auctionWonText", 2, Title, True)
                        ' Payment goes to the MTH's treasury for MTH auctions and to the
                        ' selling regime's credits for regime auctions.
                        If AuctionType = 1 Then
                            Treasury3 = CInt(Val(game.Data.StringListObj(StringListMTH).GetData(0, AuctionMTH, 1)))
                            Treasury3 += BestBid
                            game.Data.StringListObj(StringListMTH).SetData(0, AuctionMTH, 1, Treasury3, False)
                        ElseIf AuctionType = 2 Then
                            Credits2 = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, Regime, 1, "credits", 2)))
                            Credits2 += BestBid
                            game.Data.StringListObj(StringListRegime).SetData2(0, Regime, 1, "credits", 2, Credits2, True)
                        End If
                        'return the losing bids:
                        For n = 0 To LostBids.Counter
                            ' Each refund goes to the regime id kept in Data1, and its amount is
                            ' the weight stored for that bid, which is the value after the port
                            ' adjustment.
                            Parse = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, LostBids.Data1(n), 1, "credits", 2)))
                            Parse += LostBids.Weight(n)
                            If 0 > Parse Then Parse = 0
                            game.Data.StringListObj(StringListRegime).SetData2(0, LostBids.Data1(n), 1, "credits", 2, Parse, True)
                            Title = "Our bid of " & LostBids.Weight(n).ToString() & " Credits on " & ShareCount.ToString() & "x " & MTHName3 & " shares "
                            Title = Title & "failed as they went to the highest bidder: " & WinnerName & " (" & BestBid.ToString() & " Cr)"
                            Title &= vbCrLf & vbCrLf
                            Title &= "Our bid has been returned to our expandable Credits pool."
                            Helper_AddDetailedCustomReport_ForSpecificRegime(LostBids.Data1(n), "Lost auction for " & MTHName3 & " shares", "", 14, LostBids.Data1(n), Title)
                            game.Data.StringListObj(StringListRegime).SetData2(0, LostBids.Data1(n), 1, "auctionLost", 2, 1, True)
                            game.Data.StringListObj(StringListRegime).SetData2(0, LostBids.Data1(n), 1, "auctionLostText", 2, Title, True)
                        Next n
                    ElseIf AuctionType = 2 Then
                        ' Only regime-run auctions with no winner send a report. AuctionMTH and
                        ' ShareCount are read again here with the same values as above.
                        AuctionMTH = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 3)))
                        ShareCount = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 5)))
                        MinBid = CInt(Val(game.Data.StringListObj(StringListAuctions).Data(i, 4)))
                        MTHName4 = game.Data.StringListObj(StringListMTH).GetData(0, AuctionMTH, 3)
                        Title = "Our auction of " & ShareCount.ToString() & "x " & MTHName4 & " shares has failed. There were no bids made. Minimum bid requested was " & MinBid.ToString() & " Credits."
                        Helper_AddDetailedCustomReport_ForSpecificRegime(Regime, "Auction of " & MTHName4 & " share(s) failed", "", 14, Regime, Title)
                        ' The failure is flagged only if no "auctionLost" flag is already set, so
                        ' a pending message is not overwritten.
                        Parse = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, Regime, 1, "auctionLost", 2)))
                        If Parse < 1 Then
                            game.Data.StringListObj(StringListRegime).SetData2(0, Regime, 1, "auctionLost", 2, 1, True)
                            game.Data.StringListObj(StringListRegime).SetData2(0, Regime, 1, "auctionLostText", 2, Title, True)
                        End If
                        SellerNr3 = game.HandyFunctionsObj.GetRegimeByID(Regime)
                        If SellerNr3 > 0 Then
                            game.Data.StringListObj(StringListLog).AddRowWithData(AuctionMTH.ToString(), game.Data.Round.ToString(), "11", game.Data.RegimeObj(SellerNr3).Name & "'s Auction#" & MTHID.ToString() & " failed because no bids were made.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    Else
                        ' MTH-run auctions with no winner are only logged, and the shares stay
                        ' with the MTH.
                        game.Data.StringListObj(StringListLog).AddRowWithData(AuctionMTH.ToString(), game.Data.Round.ToString(), "10", "MTH Auction#" & MTHID.ToString() & " failed because no bids were made.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                    ' The resolved auction and all of its bids are removed whether or not it
                    ' sold.
                    game.Data.StringListObj(StringListAuctions).RemoveRow(i)
                    ' Bids are removed from the end, for the same index reason as the other
                    ' removal loops.
                    For n = game.Data.StringListObj(StringListBids).Length To 0 Step -1
                        OtherID = CInt(Val(game.Data.StringListObj(StringListBids).Data(n, 0)))
                        If MTHID = OtherID Then
                            game.Data.StringListObj(StringListBids).RemoveRow(n)
                        End If
                    Next n
                End If
            End If
        Next i

        'Ship construction:
        If IsPlayerTurn Then
            ' Construction runs once per round for MTHs with flag 1, and only for those holding at
            ' least one zone.
            For i = 0 To game.Data.StringListObj(StringListMTH).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 2)))
                If Regime = 1 Then
                    ' shipsBought fades by one each round. The sale rules read it to tell a
                    ' shrinking fleet that has been buying ships from one that has not.
                    Parse = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "shipsBought", 2))) - 1
                    If Parse < 0 Then Parse = 0
                    game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "shipsBought", 2, Parse, True)
                    ' These values are read after the dividend and auction sections, so the
                    ' treasury already reflects this round's payouts and auction income.
                    Ships4 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ships", 2)))
                    Expansionist3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "expansionist", 2)))
                    Earned2 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "earned", 2)))
                    OwnStock4 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ownStock", 2)))
                    TotalStock3 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "totalStock", 2)))
                    Treasury4 = CInt(Val(game.Data.StringListObj(StringListMTH).GetData(0, MTHID, 1)))
                    ZoneCount4 = 0
                    ' Area -1 means no zone found yet. It stays -1 for an MTH with no zones, and
                    ' the check below then skips it.
                    Area = -1
                    For n = 0 To game.Data.StringListObj(StringListZoneOwner).Length
                        OtherID = CInt(Val(game.Data.StringListObj(StringListZoneOwner).Data(n, 0)))
                        Value1 = CInt(Val(game.Data.StringListObj(StringListZoneOwner).Data(n, 1)))
                        If Value1 = MTHID Then
                            If Area = -1 Then
                                ' The first owned zone's column 15 is taken as the area, and
                                ' rivals are only looked for in that area.
                                Area = CInt(Val(game.Data.StringListObj(StringListSeaZones).GetData(0, OtherID, 15)))
                            End If
                            ZoneCount4 += 1
                        End If
                    Next n
                    If ZoneCount4 > 0 Then
                        UsedA = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips", 2)))
                        UsedB = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips1", 2)))
                        UsedC = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips2", 2)))
                        UsedD = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "usedShips3", 2)))
                        ' Need is the average use of the last three rounds. The current slot
                        ' was zeroed at the top of this method.
                        Needed = CInt(Math.Ceiling((UsedB + UsedC + UsedD) / 3))
                        BasePrice = Maritime_Ports_BasePrice(MTHID, 0, 0, 0, 0, 0)
                        ' Example: a port modifier of 1.15 is logged as 15 percent.
                        PriceMod = CInt(100 * Maritime_Ports_PriceMod(MTHID, -1, False)) - 100
                        LiqMod = CInt(100 * Martime_Liquidity_PriceMod(MTHID)) - 100
                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "4", "Contract analysis: Fleet: " & Ships4.ToString() & ", Needed: " & Needed.ToString() & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "4", "Base Contract price: " & BasePrice.x.ToString() & " Crd, Price Mod: " & PriceMod.ToString() & "%, Liquidity Mod: " & LiqMod.ToString() & "%.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ' Expensive contracts inflate the shortfall. Example: fleet 10, need
                        ' 14 and base price 900 give 4 * 30 / 25 = 4.8, so the need becomes
                        ' 15.
                        If BasePrice.x > 500 And Needed > Ships4 Then
                            Needed = Ships4 + CInt((Needed - Ships4) * Math.Sqrt(BasePrice.x) / 25)
                        End If
                        ' With no ships the ratio stays 1, which on its own gives a base build
                        ' of one.
                        NeedRatio = 1
                        If Ships4 > 0 Then
                            NeedRatio = CSng(Needed / Ships4)
                        End If
                        'rival fleets in the same area:
                        Rivals = New SimpleList()
                        ' EnemyFleet stays 0 when no rival is found in the area.
                        EnemyFleet = 0
                        For n = 0 To game.Data.StringListObj(StringListSeaZones).Length
                            OtherID = CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(n, 0)))
                            Value1 = CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(n, 1)))
                            Value5 = CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(n, 15)))
                            Value2 = CInt(Val(game.Data.StringListObj(StringListZoneOwner).GetData(0, OtherID, 1)))
                            ' Every sea zone in the same area not owned by this MTH is examined. A
                            ' rival with several zones there is therefore looked at once for each
                            ' zone.
                            If Value5 = Area And MTHID <> Value2 Then
                                RivalShips = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, Value2, 1, "ships", 2)))
                                RivalRel = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, Value2, 2, "relation", 3)))
                                RivalStatus = CInt(Val(game.Data.StringListObj(StringListMTHRelations).GetData3(0, MTHID, 1, Value2, 2, "status", 3)))
                                ' A rival with no ships still counts when at war, since the war
                                ' step adds one ship before multiplying.
                                If RivalShips > 0 Or RivalStatus = 1 Then
                                    ' Rival fleets count for more when hostile, up to 1.66
                                    ' times below -40, and for less when friendly, down to 0.3
                                    ' times above 40. War adds one ship and then multiplies by
                                    ' 1.5.
                                    If RivalRel < -40 Then
                                        RivalShips = CInt(RivalShips * 1.66)
                                    ElseIf RivalRel < -25 Then
                                        RivalShips = CInt(RivalShips * 1.33)
                                    ElseIf RivalRel < -10 Then
                                        RivalShips = CInt(RivalShips * 1.1)
                                    ElseIf RivalRel < 0 Then
                                        RivalShips *= 1
                                    ElseIf RivalRel > 40 Then
                                        RivalShips = CInt(RivalShips * 0.3)
                                    ElseIf RivalRel > 25 Then
                                        RivalShips = CInt(RivalShips * 0.6)
                                    ElseIf RivalRel > 10 Then
                                        RivalShips = CInt(RivalShips * 0.8)
                                    Else
                                        RivalShips = CInt(RivalShips * 0.9)
                                    End If
                                    If RivalStatus = 1 Then
                                        RivalShips += 1
                                        RivalShips = CInt(RivalShips * 1.5)
                                    End If
                                    Rivals.Add(Value2, RivalShips, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next n
                        ' EnemyFleet is the single strongest weighted rival, not the sum of
                        ' all rivals.
                        If Rivals.Counter > -1 Then
                            Rivals.ReverseSortHighSpeed(False)
                            EnemyFleet = Rivals.Weight(0)
                        End If
                        Spare = Treasury4
                        ' Caution is the inverse of expansionism. It is ignored under 25 and
                        ' boosted above 70 and above 90. Spare is the treasury less a keep of
                        ' (50 + caution) per ship and per square root of zones. Example:
                        ' expansionist 20 (caution 120), 10 ships and 4 zones keep 2040.
                        Caution = Math.Max(0, 100 - Expansionist3)
                        If Caution < 25 Then
                            Caution = 0
                        ElseIf Caution > 90 Then
                            Caution *= 3
                        ElseIf Caution > 70 Then
                            Caution = CInt(Caution * 1.5)
                        End If
                        Spare = Math.Max(0, Spare - (Ships4 * (50 + Caution) + CInt(Math.Sqrt(ZoneCount4) * (50 + Caution))))
                        MaxBuild = 0
                        ' A random share of spare, per 100 credits, sets MaxBuild. A result of
                        ' 10 or more is divided by ten, and 1..9 becomes a single ship with
                        ' odds rising with the value. Example: spare 5000 at 50 percent gives
                        ' 25, so 2.
                        If DrawMod.RandyNumber.Next(0, 100) < 66 Then
                            If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                MaxBuild = CInt(Math.Floor(Spare * 0.5 / 100))
                            Else
                                MaxBuild = CInt(Math.Floor(Spare * 0.35 / 100))
                            End If
                        Else
                            MaxBuild = CInt(Math.Floor(Spare * 0.2 / 100))
                        End If
                        ' Example: a MaxBuild of 4 becomes one ship on draws 0..4 of 0..10, 5
                        ' times in 11.
                        If MaxBuild >= 10 Then
                            MaxBuild = CInt(Math.Floor(MaxBuild / 10))
                        ElseIf MaxBuild > 0 Then
                            If DrawMod.RandyNumber.Next(0, 11) <= MaxBuild Then
                                MaxBuild = 1
                            Else
                                MaxBuild = 0
                            End If
                        End If
                        ' Rich treasuries add up to 3 more.
                        If Treasury4 > 4000 Then MaxBuild += 1
                        If Treasury4 > 7000 Then MaxBuild += 1
                        If Treasury4 > 9000 Then MaxBuild += 1
                        ' BuildBase keeps the base build before the reductions below, and the
                        ' large-fleet rules cap against it.
                        Build = 0
                        BuildBase = 0
                        EnemyRatio = 0
                        If Ships4 > 0 Then
                            EnemyRatio = CSng(EnemyFleet / Ships4)
                        End If
                        ' Example: 10 ships needing 12 give a ratio of 1.2, and a rival of 15
                        ' raises it to 1.5.
                        If EnemyRatio > NeedRatio Then NeedRatio = EnemyRatio
                        ' NeedRatio is the larger of our own need and the strongest rival over
                        ' our fleet, and it picks the base build. A ratio of 1 or more builds
                        ' an eighth of the fleet, up to 25.
                        If NeedRatio >= 1 Then
                            ' Example: 40 ships at a ratio of 1.2 build CInt(5) = 5. At 0.7 they
                            ' build min(3, 2) = 2, and below 0.4 they build nothing.
                            Build = Math.Max(1, Math.Min(25, CInt(Ships4 / 8)))
                        ElseIf NeedRatio >= 0.8F Then
                            Build = Math.Max(1, Math.Min(9, CInt(Ships4 / 12)))
                        ElseIf NeedRatio >= 0.6F Then
                            Build = Math.Max(1, Math.Min(3, CInt(Ships4 / 20)))
                        ElseIf NeedRatio >= 0.4F Then
                            Build = Math.Max(1, Math.Min(1, CInt(Ships4 / 32)))
                        End If
                        BuildBase = Build
                        ' A fleet far larger than its need is cut back. At 3 to 5 times the
                        ' need the build is divided by 3, at 5 to 10 times by 5, at 10 to 20
                        ' times by 10, and beyond 20 times it is 0.
                        If Needed * 20 < Ships4 Then
                            Build = CInt(Math.Floor(Build / 20))
                            Build = 0
                        ElseIf Needed * 10 < Ships4 Then
                            Build = CInt(Math.Floor(Build / 10))
                        ElseIf Needed * 5 < Ships4 Then
                            Build = CInt(Math.Floor(Build / 5))
                        ElseIf Needed * 3 < Ships4 Then
                            Build = CInt(Math.Floor(Build / 3))
                        End If
                        ' Tiny fleets facing much larger rivals get 1 to 3 extra ships.
                        If EnemyFleet > Ships4 * 3 And Ships4 < 4 Then
                            Build += 3
                        ElseIf EnemyFleet > Ships4 * 2 And Ships4 < 3 Then
                            Build += 2
                        ElseIf EnemyFleet > Ships4 And Ships4 < 2 Then
                            Build += 1
                        End If
                        ' Large fleets rarely build. Above 10 ships per zone (30 at least) 90
                        ' percent of rounds build nothing, and above 5 per zone 80 percent do.
                        ' In the remaining rounds they build only against a rival near two
                        ' thirds their size, with MaxBuild above 5.
                        If Ships4 > Math.Max(ZoneCount4 * 10, 30) Then
                            ' Example: 4 zones and 45 ships exceed max(40, 30), so nine rounds in
                            ' ten build nothing.
                            If DrawMod.RandyNumber.Next(0, 100) > 10 Then
                                Build = 0
                            ElseIf EnemyFleet > Ships4 * 0.66 And MaxBuild > 5 Then
                                Build = Math.Max(Build, Math.Max(1, CInt(ZoneCount4 / 5)))
                                Build = Math.Min(BuildBase, Build)
                            Else
                                Build = 0
                            End If
                        ElseIf Ships4 > Math.Max(ZoneCount4 * 5, 15) Then
                            If DrawMod.RandyNumber.Next(0, 100) > 20 Then
                                Build = 0
                            ElseIf EnemyFleet > Ships4 * 0.66 And MaxBuild > 5 Then
                                Build = Math.Max(Build, Math.Max(1, CInt(ZoneCount4 / 2)))
                                Build = Math.Min(BuildBase, Build)
                            Else
                                Build = 0
                            End If
                        ElseIf Build < MaxBuild And Build < 1 And BuildBase > 0 AndAlso (Ships4 < EnemyFleet + 2 + CInt(ZoneCount4 / 2) Or BuildBase > 0 And DrawMod.RandyNumber.Next(0, 100) < 25) Then
                            ' Example: 6 ships on 4 zones against a rival of 5, with base build 1
                            ' and MaxBuild 2, build one ship, since 6 < 5 + 2 + 2.
                            Build = 1
                        End If
                        ' Needed becomes the shortfall. Example: a need of 15 with 10 ships is 5,
                        ' and a rival of 18 raises it to 8.
                        Needed -= Ships4
                        If Needed < 0 Then Needed = 0
                        If EnemyFleet - Ships4 > Needed Then
                            Needed = Math.Max(0, EnemyFleet - Ships4)
                        End If
                        If 0 > Needed Then Needed = 0
                        ' Two expansionism rolls must both pass to build the full shortfall.
                        ' At 60 that is about 27 percent.
                        If DrawMod.RandyNumber.Next(0, 115) < Expansionist3 AndAlso DrawMod.RandyNumber.Next(0, 115) < Expansionist3 AndAlso Needed > Build Then
                            Build = Needed
                        End If
                        ' MaxBuild is the final cap, so the treasury-based limit applies after
                        ' every other step.
                        If MaxBuild < Build Then Build = MaxBuild
                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "4", "Fleet analysis: " & EnemyFleet.ToString() & " Enemy, " & Ships4.ToString() & " Friendly.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "4", "Construction analysis: " & Build.ToString() & " Ideal construct, +" & MaxBuild.ToString() & " Max construct.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ' Building is postponed unless two expansionism rolls pass or the
                        ' treasury is large against a stronger rival.
                        Postpone = True
                        If DrawMod.RandyNumber.Next(0, 115) < Expansionist3 AndAlso DrawMod.RandyNumber.Next(0, 115) < Expansionist3 Then
                            Postpone = False
                        End If
                        ' Example: a treasury of 3000 with 10 ships against a rival of 6 builds
                        ' without the rolls, since 10 < 12.
                        If Treasury4 > 2500 And Ships4 < 2 * EnemyFleet Then Postpone = False
                        If Treasury4 > 5000 And Ships4 < EnemyFleet Then Postpone = False
                        If Postpone AndAlso Build > 0 Then
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "4", "Expenditure on ship construction postponed due to Dividend payment considerations.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                        If Postpone Then Build = 0
                        If Build > 0 Then
                            TreasuryBefore = Treasury4
                            ' The cost per ship is fixed here and does not depend on the port
                            ' prices logged above.
                            ShipCost = 1000
                            Feat4 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "feat", 2)))
                            ' Feat 3 lowers the ship price from 1000 to 666.
                            If Feat4 = 3 Then ShipCost = 666
                            ' Example: 3 ships at 1000 with a treasury of 2000 leave 0, and Spent
                            ' is 2000.
                            Treasury4 -= Build * ShipCost
                            Earned2 -= Build * ShipCost
                            If Earned2 < 0 Then Earned2 = 0
                            ' Treasury and earnings floor at 0, so ships are added even when
                            ' their cost exceeds the treasury. Spent records only what was
                            ' actually taken.
                            If Treasury4 < 0 Then Treasury4 = 0
                            Ships4 += Build
                            SpentText = "Spent " & (TreasuryBefore - Treasury4).ToString() & " Credits to buy " & Build.ToString() & " new ships."
                            game.Data.StringListObj(StringListLog).AddRowWithData(MTHID.ToString(), game.Data.Round.ToString(), "4", SpentText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "ships", 2, Ships4, False)
                            ' shipsBought grows by this round's build. The decay at the top of
                            ' this loop takes one off per round.
                            Parse = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "shipsBought", 2))) + Build
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "shipsBought", 2, Parse, True)
                            game.Data.StringListObj(StringListMTH).SetData(0, MTHID, 1, Treasury4, False)
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "earned", 2, Earned2, False)
                            ' Spent is the amount actually taken from the treasury, which is
                            ' handed out below.
                            Spent = TreasuryBefore - Treasury4
                            'spending goes to the populated land zones next to our sea zones:
                            PopZones = New SimpleList()
                            ' For every zone this MTH holds, its neighbour slots are scanned for
                            ' zones whose column 1 is 1.
                            For n = 0 To game.Data.StringListObj(StringListZoneOwner).Length
                                If CInt(Val(game.Data.StringListObj(StringListZoneOwner).Data(n, 1))) = MTHID Then
                                    Parse = CInt(Val(game.Data.StringListObj(StringListZoneOwner).Data(n, 0)))
                                    Slots3 = helper_GetZoneNeighbourSlots(Parse)
                                    For SlotIdx2 = 0 To Slots3.Counter
                                        ' Only neighbour slots whose column 1 is 1 qualify.
                                        ' Weight is pop + freefolk / 3 + worker * 2, times a
                                        ' random 10..99 percent.
                                        If CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(Slots3.Id(SlotIdx2), 1))) = 1 Then
                                            Parse2 = CInt(Val(game.Data.StringListObj(StringListZoneData).GetData2(0, CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(Slots3.Id(SlotIdx2), 0))), 1, "pop", 2)))
                                            Parse2 += CInt(Val(game.Data.StringListObj(StringListZoneData).GetData2(0, CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(Slots3.Id(SlotIdx2), 0))), 1, "freefolk", 2)) / 3)
                                            Parse2 += CInt(Val(game.Data.StringListObj(StringListZoneData).GetData2(0, CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(Slots3.Id(SlotIdx2), 0))), 1, "worker", 2)) * 2)
                                            ' Example: pop 100, freefolk 30 and worker 20 give 100
                                            ' + 10 + 40 = 150, then 15..148 after the random
                                            ' percent.
                                            Parse2 = CInt(Parse2 * DrawMod.RandyNumber.Next(10, 100) / 100)
                                            PopZones.AddWeight(CInt(Val(game.Data.StringListObj(StringListSeaZones).Data(Slots3.Id(SlotIdx2), 0))), Parse2, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    Next SlotIdx2
                                End If
                            Next n
                            ' The list is percentified and then sorted by descending weight before
                            ' the shares are paid out.
                            PopZones.Percentify()
                            PopZones.ReverseSortHighSpeed(False)
                            ' Up to six zones share the spending in proportion to their
                            ' weight. Rounding each share up can hand out slightly more than
                            ' was spent.
                            For n = 0 To Math.Min(5, PopZones.Counter)
                                ' Example: with 2000 spent, a zone holding 30 of a total weight of
                                ' 100 gets ceil(600) = 600.
                                Parse = CInt(Math.Ceiling(Spent * PopZones.Weight(n) / PopZones.totalWeight()))
                                If Parse > 0 Then
                                    OwnerMTH = CInt(Val(game.Data.StringListObj(StringListZoneOwner).GetData(1, PopZones.Id(n), 0)))
                                    OwnerTreasury = CInt(Val(game.Data.StringListObj(StringListMTH).GetData(0, OwnerMTH, 1)))
                                    ' Each payment is also recorded in the income list, in a row
                                    ' holding the owner MTH, the round, the turn, the code 15, the
                                    ' amount and the zone.
                                    game.Data.StringListObj(StringListIncome).AddRowWithData(OwnerMTH.ToString(), game.Data.Round.ToString(), game.Data.Turn.ToString(), "15", "", "0", "0", Parse.ToString(), PopZones.Id(n).ToString(), "1", "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    OwnerTreasury += Parse
                                    game.Data.StringListObj(StringListMTH).SetData(0, OwnerMTH, 1, OwnerTreasury, False)
                                End If
                            Next n
                        End If
                    End If
                End If
            Next i
        End If

        'Stock bookkeeping:
        If IsPlayerTurn Then
            ' Stock rows of sleeping regimes are dropped first, so the holdings sum below no
            ' longer counts them.
            For i = game.Data.StringListObj(StringListTrade).Length To 0 Step -1
                ' Column 1 of a trade row is the regime. Only rows of regimes that are found and
                ' asleep are candidates for removal.
                Value1 = CInt(Val(game.Data.StringListObj(StringListTrade).Data(i, 1)))
                Parse = game.HandyFunctionsObj.GetRegimeByID(Value1)
                If Parse > -1 AndAlso game.Data.RegimeObj(Parse).Sleep Then
                    MsgText = game.Data.StringListObj(StringListTrade).Data(i, 2)
                    If LCase(MsgText) = "stock" Then
                        OtherID = CInt(Val(game.Data.StringListObj(StringListTrade).Data(i, 0)))
                        Value1 = CInt(Val(game.Data.StringListObj(StringListTrade).Data(i, 3)))
                        game.Data.StringListObj(StringListTrade).RemoveRow(i)
                    End If
                End If
            Next i
            ' Each MTH's outside holdings are then summed from the remaining stock rows.
            For i = 0 To game.Data.StringListObj(StringListMTH).Length
                MTHID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 0)))
                Regime = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 2)))
                If Regime = 1 Then
                    HeldStock = 0
                    ' The scan runs from the end although nothing is removed here, and the order
                    ' has no effect on the sum.
                    For n = game.Data.StringListObj(StringListTrade).Length To 0 Step -1
                        Value1 = CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 1)))
                        MsgText = game.Data.StringListObj(StringListTrade).Data(n, 2)
                        If LCase(MsgText) = "stock" Then
                            OtherID = CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 0)))
                            If OtherID = MTHID Then
                                Value1 = CInt(Val(game.Data.StringListObj(StringListTrade).Data(n, 3)))
                                HeldStock += Value1
                            End If
                        End If
                    Next n
                    TotalStock4 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "totalStock", 2)))
                    OwnStock5 = CInt(Val(game.Data.StringListObj(StringListMTHData).GetData2(0, MTHID, 1, "ownStock", 2)))
                    ' Outside holdings are taken as correct, and own stock is recomputed as
                    ' total minus held. If holders own more than the total, the total is
                    ' raised and own stock set to 0. Example: total 100 and held 105 give
                    ' total 105 and own 0.
                    If HeldStock <> TotalStock4 - OwnStock5 Then
                        OwnStock5 = TotalStock4 - HeldStock
                        If OwnStock5 < 0 Then
                            TotalStock4 += Math.Abs(OwnStock5)
                            OwnStock5 = 0
                            game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "totalStock", 2, TotalStock4, False)
                        End If
                        game.Data.StringListObj(StringListMTHData).SetData2(0, MTHID, 1, "ownStock", 2, OwnStock5, False)
                    End If
                End If
            Next i
        End If

        'Determine the top MTH of the current regime:
        RegimeId = game.Data.RegimeObj(game.Data.Turn).id
        ' The top MTH and its zone are recomputed on every regime's turn, for the regime whose
        ' turn it is.
        OldTopMTH = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, RegimeId, 1, "topMTH", 2)))
        TopCount = 0
        TopMTH = 0
        TopShips = 0
        ' ZOC2 is the hex variable read below to turn contract hexes into zone ids.
        ZOC2 = game.Data.FindLibVar("Zones", DataLib)
        For i = 0 To game.Data.StringListObj(StringListMTH).Length
            MTHID = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 0)))
            Regime = CInt(Val(game.Data.StringListObj(StringListMTH).Data(i, 2)))
            If Regime = 1 Then
                ' Frequency decays to the lower of 80 percent and one less: 10 becomes 8, 3
                ' becomes 2 and 1 becomes 0. Each contract active this round then adds one.
                Frequency = CInt(Val(game.Data.StringListObj(StringListTrade).GetData3(0, MTHID, 1, RegimeId, 2, "frequency", 3)))
                If Frequency > 0 Then
                    Frequency = Math.Min(CInt(Frequency * 0.8), Frequency - 1)
                End If
                ContractCount = 0
                ContractShips = 0
                ActiveCount = 0
                For n = 0 To game.Data.StringListObj(StringListNavy).Length
                    OtherID = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 0)))
                    Value1 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 1)))
                    Value2 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 2)))
                    ' Only type 2 contracts of this regime with this MTH count.
                    If Value1 = RegimeId And Value2 = 2 And MTHID = OtherID Then
                        Value6 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 6)))
                        Value7 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 7)))
                        Value5 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 5)))
                        ' Inactive contracts still raise ContractCount but add no ships.
                        If Value6 <= game.Data.Round And Value7 >= game.Data.Round Then
                            ActiveCount += 1
                            ContractCount += 1
                            ContractShips += Value5
                        Else
                            ContractCount += 1
                        End If
                    End If
                Next n
                ' Example: three active contracts every round settle the frequency at 15, where
                ' decay to 12 plus 3 brings it back.
                Frequency += ActiveCount
                ' The top MTH has the most type 2 contracts with this regime, active or not.
                ' Ties go to more ships in active contracts, and a tie at zero contracts never
                ' replaces the current pick.
                If ContractCount > TopCount Then
                    TopCount = ContractCount
                    TopShips = ContractShips
                    TopMTH = MTHID
                ElseIf ContractCount = TopCount And TopCount > 0 And ContractShips > TopShips Then
                    TopCount = ContractCount
                    TopShips = ContractShips
                    TopMTH = MTHID
                End If
                ' Frequency is written for every MTH with flag 1, even one without contracts, so
                ' the decay applies to all of them.
                game.Data.StringListObj(StringListTrade).SetData3(0, MTHID, 1, RegimeId, 2, "frequency", 3, Frequency, True)
            End If
        Next i
        ' With no contracts anywhere, the previous top MTH is kept as long as its row still
        ' exists.
        If OldTopMTH > 0 And TopMTH < 1 AndAlso game.Data.StringListObj(StringListMTH).FindRow(0, OldTopMTH) > -1 Then
            TopMTH = OldTopMTH
        End If
        If TopMTH > 0 Then
            game.Data.StringListObj(StringListRegime).SetData2(0, RegimeId, 1, "topMTH", 2, TopMTH, True)
            ' PortZones gathers zones at both ends of each type 2 contract with this regime.
            PortZones = New SimpleList()
            For n = 0 To game.Data.StringListObj(StringListNavy).Length
                OtherID = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 0)))
                Value1 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 1)))
                Value2 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 2)))
                ' Contracts with every MTH count here, not only those with the top MTH.
                If Value1 = RegimeId And Value2 = 2 Then
                    Value6 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 6)))
                    Value7 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 7)))
                    Value5 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 5)))
                    ' Columns 3 and 8 give one end's hex and columns 4 and 9 the other end's.
                    Value12 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 3)))
                    Value13 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 8)))
                    Value14 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 4)))
                    Value15 = CInt(Val(game.Data.StringListObj(StringListNavy).Data(n, 9)))
                    ' Active contracts weigh ten times as much. Example: 3 ships count as 3
                    ' when active and as nothing when inactive, after the division by 10.
                    If Value6 <= game.Data.Round And Value7 >= game.Data.Round Then
                        Value5 *= 10
                    End If
                    ' Both hex coordinates must be above 0, so a contract end at x or y 0 adds
                    ' no zone. Only zones owned by this regime, per sea zone column 8, count.
                    If Value12 > 0 And Value13 > 0 Then
                        Parse = game.Data.MapObj(0).HexObj(Value12, Value13).GetHexLibVarValue(ZOC2)
                        If Parse > 0 AndAlso CInt(Val(game.Data.StringListObj(StringListSeaZones).GetData(0, Parse, 8))) = RegimeId Then
                            ' Example: pop 200 and an active 3-ship contract give 200 + 3 + 1 =
                            ' 204.
                            Weight1 = CInt(Val(game.Data.StringListObj(StringListZoneData).GetData2(0, Parse, 1, "pop", 2))) + CInt(Value5 / 10) + 1
                            PortZones.AddWeight(Parse, Weight1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                    If Value14 > 0 And Value15 > 0 Then
                        Parse = game.Data.MapObj(0).HexObj(Value14, Value15).GetHexLibVarValue(ZOC2)
                        If Parse > 0 AndAlso CInt(Val(game.Data.StringListObj(StringListSeaZones).GetData(0, Parse, 8))) = RegimeId Then
                            Weight1 = CInt(Val(game.Data.StringListObj(StringListZoneData).GetData2(0, Parse, 1, "pop", 2))) + CInt(Value5 / 10) + 1
                            PortZones.AddWeight(Parse, Weight1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            Next n
            ' The zone is cleared first, so a failed pick leaves 0 rather than last turn's
            ' zone.
            game.Data.StringListObj(StringListRegime).SetData2(0, RegimeId, 1, "topMTHzone", 2, 0, True)
            If PortZones.Counter > -1 Then
                ' The zone is drawn at random in proportion to its weight, so a populous port is
                ' picked more often but not always.
                Parse = PortZones.GetRandomIdbasedOnWeight()
                If Parse > 0 Then
                    game.Data.StringListObj(StringListRegime).SetData2(0, RegimeId, 1, "topMTHzone", 2, Parse, True)
                End If
            End If
        Else
            ' Without a top MTH both entries are cleared.
            game.Data.StringListObj(StringListRegime).SetData2(0, RegimeId, 1, "topMTH", 2, 0, True)
            game.Data.StringListObj(StringListRegime).SetData2(0, RegimeId, 1, "topMTHzone", 2, 0, True)
        End If

        ' A stored zone that no longer exists or no longer belongs to this regime clears both
        ' the top MTH and its zone.
        TopZone = CInt(Val(game.Data.StringListObj(StringListRegime).GetData2(0, RegimeId, 1, "topMTHzone", 2)))
        ' FindRow gives -1 for a zone id that is not in the sea zone list, which clears the pick.
        If game.Data.StringListObj(StringListSeaZones).FindRow(0, TopZone) > -1 Then
            If CInt(Val(game.Data.StringListObj(StringListSeaZones).GetData(0, TopZone, 8))) <> RegimeId Then
                TopZone = 0
            End If
        Else
            TopZone = 0
        End If
        ' Once both entries are cleared, the next turn starts with OldTopMTH at 0, so the fallback
        ' to the previous pick cannot restore it.
        If TopZone < 1 Then
            game.Data.StringListObj(StringListRegime).SetData2(0, RegimeId, 1, "topMTH", 2, 0, True)
            game.Data.StringListObj(StringListRegime).SetData2(0, RegimeId, 1, "topMTHzone", 2, 0, True)
        End If
    End Sub

End Class
