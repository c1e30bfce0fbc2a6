' Runs the scientific, tech-group and leader rules for the regime whose turn it is
' (game.Data.Turn). It does this by reading and writing rows of game string lists, which it finds
' with CheckStringlistID and GetStringListByID. helper_DoScientificRelationRules and
' UpdateTechGroups both store values in the technology list (187), keyed by a tech or group id
' plus a regime id. Both also write the acting regime into the reports list (169) before passing
' that list's ID to CheckLogicStringStart for requirement strings. HelperResetAdvisorFor,
' Helper_RemoveAllTraceOfLeader and Helper_ResetSecretary call one another in a chain when a
' leader leaves. The border and visibility helpers are standalone tests on two regime ids.
Imports System.Math
Partial Public Class EventRelatedClass

    'perform any scientific relations rules to see if a technology is exchanged.
    Public Sub helper_DoScientificRelationRules()
        Dim ForeignReportText As String
        Dim dataLib As String = "SE_Data"
        Dim i As Integer
        Dim TechID As Integer
        Dim StringID As Integer
        Dim SciString As String
        Dim RequireString As String
        Dim targetRegID As Integer
        Dim SciListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 210, 0, 0))
        Dim d As Integer, Weight As Integer
        Dim techIncrease As Integer
        Dim KnowingRegime As Integer
        Dim RaceRegime As Integer
        Dim StringListID As Integer
        Dim StringListID_SciList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        Dim StringListID_Resource As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        Dim StringListID_Research As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        Dim StringListID_Regime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        Dim StringListID_TechTraits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        Dim StringListID_LeaderTrait As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 160, 0, 0))
        Dim StringListID_Diplomacy As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 256, 0, 0))
        Dim StringListID_DiplomacyPlayer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 257, 0, 0))
        StringListID_LeaderTrait = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 160, 0, 0))
        Dim StringListID_TechUnlockedGroup As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 275, 0, 0))
        Dim StringListID_Scientific_Exchanges As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 288, 0, 0))
        Dim StringListID_SciProgess As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 291, 0, 0))
        Dim StringListID_LeaderType As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim StringListID_LeaderTitle As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))
        Dim StringListID_ScienceType As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))
        Dim StringListID_Technology As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        Dim StringListID_TechGroup As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        Dim StringListID_Reports As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        Dim StringListID_Lists As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        Dim AtTurn As Integer = game.Data.Turn
        Dim tmpString As String
        Dim playOn As Boolean
        ' The acting regime is the one at index game.Data.Turn. Everything below is learned by
        ' this regime only, never by the regimes it is compared with.
        KnowingRegime = game.Data.RegimeObj(AtTurn).id
        ' Both keys are written before the requirement checks below, which receive this reports
        ' list's ID.
        game.Data.StringListObj(StringListID_Reports).SetData(0, "REGIMEID", 1, KnowingRegime, True)
        game.Data.StringListObj(StringListID_Reports).SetData(0, "REGID", 1, KnowingRegime, True)
        Dim hasScientific_Marxism As Boolean = False
        ' The feat flag raises the candidate weight and the size of the increase in all three
        ' learning paths below.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(KnowingRegime, 553) > 0 Then hasScientific_Marxism = True
        For r = 0 To game.Data.RegimeCounter
            ' StringID is the other regime's id, used as a key in the lists. r stays the index,
            ' used for RegimeObj(r).Name.
            StringID = game.Data.RegimeObj(r).id 'We want the string ids that are unique and not reused
            ' Text collects messages for one foreign regime only and is reset for each one.
            ForeignReportText = ""
            If KnowingRegime <> StringID Then
                'we do not want to spy on our self
                Dim averageExchange As Integer = Val(game.Data.StringListObj(StringListID_TechUnlockedGroup).GetData3(0, KnowingRegime, 1, StringID, 2, "dipRes", 3))
                Dim RepRelation As Integer = Val(game.Data.StringListObj(StringListID_TechUnlockedGroup).GetData3(0, KnowingRegime, 1, StringID, 2, "stealTechPoints", 3))
                ' The level is kept from before the steal roll, so a successful steal from level 0
                ' is reported as theft.
                Dim ScientificTheftBasic As Integer = averageExchange

                ' Steal points act as a percent chance: with 30 points, Next(0,100) yields 0..99
                ' and succeeds 30 times in 100. On success the level rises by one, kept within
                ' 1..3 (0 becomes 1, 3 stays 3), and all stored points are spent.
                If RepRelation > DrawMod.RandyNumber.Next(0, 100) Then
                    averageExchange = Math.Min(3, Math.Max(1, averageExchange + 1))
                    RepRelation = 0
                    game.Data.StringListObj(StringListID_TechUnlockedGroup).SetData3(0, KnowingRegime, 1, StringID, 2, "stealTechPoints", 3, 0, False)
                End If
                ' A level of 0 with no successful steal means nothing is learned from this regime.
                If averageExchange > 0 Then
                    Dim SciList As New SimpleList
                    For d = 0 To game.Data.StringListObj(StringListID_TechGroup).Length
                        ' Each tech-group row gives a tech id (column 0), display name (column 1),
                        ' weight class (column 2) and requirement string (column 7).
                        TechID = Val(game.Data.StringListObj(StringListID_TechGroup).Data(d, 0))
                        Weight = Val(game.Data.StringListObj(StringListID_TechGroup).Data(d, 2))
                        'Weight: 3=secret technology, 2=exotic technology, 1=normal technology, 0=trade/llimited sicence technology
                        If Weight <> 3 Then
                            SciString = game.Data.StringListObj(StringListID_TechGroup).Data(d, 1)
                            ' A regime has a tech when a technology-list row exists for that
                            ' (tech, regime) pair. Column 2 of that row is its capacity.
                            RaceRegime = game.Data.StringListObj(StringListID_Technology).FindRow2(0, TechID, 1, KnowingRegime)
                            Dim ICanLearnSelf As Boolean = False
                            If RaceRegime > -1 Then ICanLearnSelf = True
                            Dim myCP As Integer = Val(game.Data.StringListObj(StringListID_Technology).GetData2(0, TechID, 1, KnowingRegime, 2))

                            RaceRegime = game.Data.StringListObj(StringListID_Technology).FindRow2(0, TechID, 1, StringID)
                            Dim ICanLearnFromThem As Boolean = False
                            If RaceRegime > -1 Then ICanLearnFromThem = True
                            Dim theirCP As Integer = Val(game.Data.StringListObj(StringListID_Technology).GetData2(0, TechID, 1, StringID, 2))

                            Dim PotentialLearnIt As Boolean = True
                            RequireString = game.Data.StringListObj(StringListID_TechGroup).Data(d, 7)
                            ' A non-empty requirement that CheckLogicStringStart scores below 1
                            ' removes the tech from all three paths.
                            If RequireString.Length > 0 Then
                                If CheckLogicStringStart(game.Data.StringListObj(StringListID_Lists).ID, game.Data.StringListObj(StringListID_Reports).ID, RequireString, 0) < 1 Then PotentialLearnIt = False
                            End If
                            If PotentialLearnIt Then
                                ' This is always true here, since the level is at least 1. Only
                                ' techs we lack and they hold become discovery candidates.
                                If averageExchange >= 1 Then
                                    If Not ICanLearnSelf And ICanLearnFromThem Then
                                        If hasScientific_Marxism Then
                                            ' The weight is used later as a percent chance.
                                            ' theirCP 60 gives 20+20=40 with the feat and 10+12=22
                                            ' without. CInt rounds halves to even.
                                            SciList.Add(TechID, 20 + CInt(theirCP / 3), 0, 0, 0, 0, 0, True, False) 'we add it to the sciencelist so that it will have a weight and be a random test so that we does not learn all tech of the foreign culture if they as to many
                                        Else
                                            SciList.Add(TechID, 10 + CInt(theirCP / 5), 0, 0, 0, 0, 0, True, False) 'we add it to the sciencelist so that it will have a weight and be a random test so that we does not learn all tech of the foreign culture if they as to many
                                        End If
                                    End If
                                End If
                                ' The chance depends on their capacity. theirCP 75 gives
                                ' 20*(25/50)=10, and theirCP 100 gives 20. Any result below 1 is
                                ' raised to 1.
                                If averageExchange = 2 AndAlso ICanLearnSelf And theirCP - 50 > myCP Then 'need to increase your capacity by 50 points for you to start to learn from this and it will go slower the closer you are to 50 in your capacity
                                    Weight = 20 * ((theirCP - 50) / 50)
                                    If Weight < 1 Then Weight = 1
                                    ' Next(0,100) <= Weight succeeds Weight+1 times in 100, so a
                                    ' weight of 10 gives an 11 percent chance.
                                    If DrawMod.RandyNumber.Next(0, 100) <= Weight Then
                                        techIncrease = Helper_RollDice(6, 1)
                                        If hasScientific_Marxism Then techIncrease = Helper_RollDice(6, 2)
                                        ' The gain is capped so that myCP plus the increase never
                                        ' exceeds theirCP.
                                        If myCP + techIncrease > theirCP Then
                                            techIncrease = theirCP - myCP
                                        End If
                                        If ForeignReportText.Length > 0 Then ForeignReportText = ForeignReportText & vbNewLine
                                        ForeignReportText = ForeignReportText & "Scientific exchange with " & game.Data.RegimeObj(r).Name & " has resulted in a tech increase of " & SciString & " with +" & techIncrease.ToString & "."
                                        game.Data.StringListObj(StringListID_Technology).SetData2(0, TechID, 1, KnowingRegime, 2, myCP + techIncrease, False)
                                    End If
                                End If
                                ' Joint effort uses a smaller gap of 25 and a larger chance.
                                ' theirCP 100 gives 30*(75/75)=30, and theirCP 50 gives
                                ' 30*(25/75)=10.
                                If averageExchange = 3 AndAlso ICanLearnSelf And theirCP - 25 > myCP Then 'scientific joint effort
                                    Weight = 30 * ((theirCP - 25) / 75)
                                    If Weight < 1 Then Weight = 1
                                    If DrawMod.RandyNumber.Next(0, 100) <= Weight Then
                                        techIncrease = Helper_RollDice(6, 2)
                                        If hasScientific_Marxism Then techIncrease = Helper_RollDice(6, 4)
                                        If myCP + techIncrease > theirCP Then techIncrease = theirCP - myCP
                                        If ForeignReportText.Length > 0 Then ForeignReportText = ForeignReportText & vbNewLine
                                        ForeignReportText = ForeignReportText & "Scientific joint effort with " & game.Data.RegimeObj(r).Name & " has resulted in a tech increase of " & SciString & " with +" & techIncrease.ToString & "."
                                        ' The exchange and joint-effort paths never both run for
                                        ' one tech, because the level is either 2 or 3.
                                        myCP = myCP + techIncrease
                                        game.Data.StringListObj(StringListID_Technology).SetData2(0, TechID, 1, KnowingRegime, 2, myCP, True)
                                    End If
                                End If
                            End If
                        End If
                    Next d
                    ' Once every tech has been scanned, candidates are tried in the order
                    ' ReverseSort leaves them, each using its weight as a percent chance. The
                    ' first success grants that tech and Exit For stops the loop, so each foreign
                    ' regime gives at most one new tech per call.
                    If SciList.Counter > -1 Then
                        SciList.ReverseSort()
                        For d = 0 To SciList.Counter
                            TechID = SciList.Id(d)
                            Weight = SciList.Weight(d)
                            If DrawMod.RandyNumber.Next(0, 100) <= Weight Then
                                tmpString = game.Data.StringListObj(StringListID_TechGroup).GetData(0, TechID, 1)
                                ' The new tech is recorded for our regime with capacity 0.
                                game.Data.StringListObj(StringListID_Technology).SetData2(0, TechID, 1, KnowingRegime, 2, 0, True)
                                If ForeignReportText.Length > 0 Then ForeignReportText = ForeignReportText & vbNewLine
                                If ScientificTheftBasic = 0 Then ForeignReportText = ForeignReportText & "Scientific theft"
                                If ScientificTheftBasic = 1 Then ForeignReportText = ForeignReportText & "Scientific cooperation"
                                If ScientificTheftBasic = 2 Then ForeignReportText = ForeignReportText & "Scientific exchange"
                                If ScientificTheftBasic = 3 Then ForeignReportText = ForeignReportText & "Scientific joint effort"
                                ForeignReportText = ForeignReportText & " with " & game.Data.RegimeObj(r).Name & " has resulted in discovery of " & tmpString & "."
                                Exit For
                            End If
                        Next d
                    End If
                End If
            End If
            ' One report per foreign regime is filed under that regime's id, and only when some
            ' path produced text.
            If ForeignReportText.Length > 0 Then Helper_AddDetailedReport(DetailType.ForeignAffairs, StringID, ForeignReportText, -1)
        Next r
    End Sub
    'helper function to get if the target regime has units within the regime that you can see.
    Public Function Helper_CanSeeUnitsOrLoc(ByVal regimeId As Integer, ByVal targetregID As Integer) As Boolean
        Dim wList As New SimpleList
        Dim dataLib As String = "SE_Data"
        Dim i As Integer, h As Integer, u As Integer, m As Integer, x As Integer
        Dim StringListID_SciList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        Dim StringListID_Resource As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        Dim foundReportCounter As Integer = 0

        ' Both arguments are regime ids. They are converted to RegimeObj indices, which the unit,
        ' hex and recon data use.
        Dim targetRegime As Integer = game.HandyFunctionsObj.GetRegimeByID(targetregID)
        Dim KnowingRegime As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)

        For i = 0 To game.Data.UnitCounter
            ' Only units with PreDef -1 are checked. The first visible one ends the search with
            ' True.
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = targetRegime Then
                If game.HandyFunctionsObj.CanWeSeeUnit(i, KnowingRegime, -1, -1) > 0 Then Return True
            End If
        Next i
        ' If no unit is visible, a location hex owned by the target with recon points above 0 for
        ' the knowing regime also counts.
        For i = 0 To game.Data.LocCounter
            x = game.Data.LocObj(i).X
            m = game.Data.LocObj(i).Y
            If game.Data.MapObj(0).HexObj(x, m).Regime = targetRegime Then
                If game.Data.MapObj(0).HexObj(x, m).ReconPts(KnowingRegime) > 0 Then Return True
            End If
        Next i
        Return False
    End Function
    'helper function to get if the two regimes are neighbour to each others.
    Public Function Helper_LandBorderBetween(ByVal regimeId As Integer, ByVal targetregID As Integer) As Boolean
        Dim wList As New SimpleList
        Dim dataLib As String = "SE_Data"
        Dim i As Integer, h As Integer, u As Integer, m As Integer, x As Integer, y As Integer, r As Integer, s As Integer, t As Integer, a As Integer, b As Integer, c As Integer
        Dim StringListID_SciList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        Dim StringListID_Resource As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        Dim foundReportCounter As Integer = 0
        Dim tmpcoor As Coordinate
        Dim result As Boolean = True
        Dim targetRegime As Integer

        ' Rows of list 123 hold an entry id in column 0 and an owning regime id in column 8. If
        ' the target owns any row, result becomes False, the map scan below is skipped, and only
        ' list 157 decides.
        For h = 0 To game.Data.StringListObj(StringListID_SciList).Length
            c = Val(game.Data.StringListObj(StringListID_SciList).Data(h, 0))
            b = Val(game.Data.StringListObj(StringListID_SciList).Data(h, 8))
            If b = targetregID Then
                result = False
                ' Each row of list 157 pairs two entry ids in columns 0 and 1. When either side is
                ' a target entry, the owner of the other side is compared with regimeId. For
                ' example, target entry 12, pair row (12, 40) and entry 40 owned by regimeId give
                ' one match.
                For m = 0 To game.Data.StringListObj(StringListID_Resource).Length
                    x = Val(game.Data.StringListObj(StringListID_Resource).Data(m, 0))
                    y = Val(game.Data.StringListObj(StringListID_Resource).Data(m, 1))
                    If c = x Then
                        r = Val(game.Data.StringListObj(StringListID_Resource).Data(m, 1))
                        s = Val(game.Data.StringListObj(StringListID_SciList).GetData(0, r, 8))
                        If s = regimeId Then
                            ' wList keeps one item per matching entry and adds weight for repeats.
                            If wList.FindNr(r, -1, -1, -1, -1, -1) = -1 Then
                                wList.Add(r, 1, x, 0, 0, 0, 0, True, False)
                            Else
                                wList.AddWeight(r, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                            foundReportCounter = foundReportCounter + 1
                        End If
                    ElseIf c = y Then
                        r = Val(game.Data.StringListObj(StringListID_Resource).Data(m, 0))
                        s = Val(game.Data.StringListObj(StringListID_SciList).GetData(0, r, 8))
                        If s = regimeId Then
                            If wList.FindNr(r, -1, -1, -1, -1, -1) = -1 Then
                                wList.Add(r, 1, y, 0, 0, 0, 0, True, False)
                            Else
                                wList.AddWeight(r, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                            foundReportCounter = foundReportCounter + 1
                        End If
                    End If
                Next m
            End If
        Next h

        ' This runs only when the target owns no list-123 row. It scans every hex owned by the
        ' target and returns True as soon as any of its six on-map neighbours belongs to the
        ' knowing regime.
        If result = True Then
            targetRegime = game.HandyFunctionsObj.GetRegimeByID(targetregID)
            Dim KnowingRegime As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(x, y).Regime = targetRegime Then
                        For m = 1 To 6
                            tmpcoor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, m)
                            If tmpcoor.onmap Then
                                If game.Data.MapObj(0).HexObj(tmpcoor.X, tmpcoor.Y).Regime = KnowingRegime Then Return True
                            End If
                        Next m
                    End If
                Next y
            Next x
        End If

        ' Any list-157 match found above also counts as a border.
        If foundReportCounter > 0 Then
            Return True
        End If

        Return False
    End Function
    'a reset tool for when a leader has died or has been moved to the reserve.
    Public Sub HelperResetAdvisorFor(ByVal leaderId As Integer, Optional ByVal killAdvisor As Boolean = False, Optional ByVal regimeId As Integer = -1)
        Dim dataLib As String = "SE_Data"
        Dim StringListID_Regime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        Dim StringListID_RegimeMultiPosition As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 200, 0, 0))
        Dim i As Integer, advisorID As Integer

        ' This finds the leader-list row with column 5 equal to regimeId, column 6 equal to 6 and
        ' column 7 equal to leaderId, and takes its column 0 as the advisor id. With the default
        ' regimeId of -1, only rows holding -1 in column 5 match.
        advisorID = Val(game.Data.StringListObj(StringListID_Regime).GetData3(5, regimeId, 6, 6, 7, leaderId, 0))
        If advisorID > 0 Then
            i = game.Data.StringListObj(StringListID_Regime).FindRow(0, advisorID)
            If i > -1 Then
                If killAdvisor Then
                    ' A kill clears columns 5 to 7 and stores the round in column 25 and the
                    ' regime in column 26. Column 26 must be written before
                    ' Helper_RemoveAllTraceOfLeader runs, because with column 5 now 0 that method
                    ' falls back to column 26 for the regime.
                    game.Data.StringListObj(StringListID_Regime).Data(i, 5) = 0.ToString
                    game.Data.StringListObj(StringListID_Regime).Data(i, 6) = 0.ToString
                    game.Data.StringListObj(StringListID_Regime).Data(i, 7) = 0.ToString
                    game.Data.StringListObj(StringListID_Regime).Data(i, 25) = game.Data.Round.ToString
                    game.Data.StringListObj(StringListID_Regime).Data(i, 26) = regimeId.ToString
                    AddLeaderLog(advisorID, "Was killed together with the Leader under advisement.")

                    'remove all traces of Leader
                    Helper_RemoveAllTraceOfLeader(advisorID)
                Else
                    ' Without a kill, only the link to the leader in column 7 is cleared, so the
                    ' advisor stays with the regime.
                    game.Data.StringListObj(StringListID_Regime).Data(i, 7) = 0.ToString
                    AddLeaderLog(advisorID, "Lost the Leader under advisement and returned to Capital.")
                End If
            End If
        End If

        ' The multi-position list (200) may also reference the leader in column 6. The matching
        ' row has that column reset to 0.
        advisorID = Val(game.Data.StringListObj(StringListID_RegimeMultiPosition).GetData(6, leaderId, 0))
        If advisorID > 0 Then
            game.Data.StringListObj(StringListID_RegimeMultiPosition).SetData(0, advisorID, 6, 0, False)
        End If

        ' The secretary slot is checked and refilled for the regime after either branch.
        Helper_ResetSecretary(regimeId)
    End Sub
    'tool to remove all traces of a leader.
    Public Sub Helper_RemoveAllTraceOfLeader(ByVal LeaderId As Integer)
        Dim i As Integer
        Dim StringListID_Leaders As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        ' The regime id comes from column 5, then from column 26 (written when a leader is
        ' killed), then from the regime whose turn it is.
        Dim oldRegimeID As Integer = Val(game.Data.StringListObj(StringListID_Leaders).GetData(0, LeaderId, 5))
        If oldRegimeID < 1 Then
            oldRegimeID = Val(game.Data.StringListObj(StringListID_Leaders).GetData(0, LeaderId, 26))
        End If
        If oldRegimeID < 1 Then
            oldRegimeID = game.Data.RegimeObj(game.Data.Turn).id
        End If
        ' Passing False means any advisor of this leader is only detached. This stops the chain
        ' begun by a kill in HelperResetAdvisorFor after one level.
        game.EventRelatedObj.HelperResetAdvisorFor(LeaderId, False, oldRegimeID)
        ' Historical units hold a leader id in variable 61. Every match is cleared to 0.
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).GiveHisVarValue(61) = LeaderId Then
                game.Data.HistoricalUnitObj(i).SetHisVarValue(61, 0)
            End If
        Next i
    End Sub
    'resets to make the leader get replace for the secretary.
    Public Sub Helper_ResetSecretary(ByVal regimeId As Integer)
        Dim dataLib As String = "SE_Data"
        Dim StringListID_Leaders As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        Dim StringListID_RegimeMultiPosition As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 200, 0, 0))
        Dim StringListID_RegimeType As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 143, 0, 0))
        Dim i As Integer, j As Integer
        Dim advisorID As Integer
        Dim RegimeCID As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        ' AI regimes are skipped, so their secretary slot is never refilled here.
        If game.Data.RegimeObj(RegimeCID).AI Then Exit Sub

        ' A row with column 6 equal to 8 and column 5 equal to regimeId is the current holder. A
        ' new one is chosen only when no such row exists.
        advisorID = Val(game.Data.StringListObj(StringListID_Leaders).GetData2(6, 8, 5, regimeId, 0))
        If advisorID < 1 Then
            Dim IraceType As Integer
            Dim OraceId As Integer
            Dim leaderTypeID As Integer

            Dim nList As New SimpleList
            For i = 0 To game.Data.StringListObj(StringListID_Leaders).Length
                advisorID = Val(game.Data.StringListObj(StringListID_Leaders).Data(i, 6))
                IraceType = Val(game.Data.StringListObj(StringListID_Leaders).Data(i, 5))
                leaderTypeID = Val(game.Data.StringListObj(StringListID_Leaders).Data(i, 9))
                OraceId = Val(game.Data.StringListObj(StringListID_Leaders).Data(i, 25))
                ' Candidates belong to the regime, have column 6 equal to 1, a column 9 value
                ' other than 8, and no value in column 25, which HelperResetAdvisorFor sets on a
                ' kill.
                If IraceType = regimeId And advisorID = 1 And leaderTypeID <> 8 And OraceId < 1 Then
                    leaderTypeID = Val(game.Data.StringListObj(StringListID_Leaders).Data(i, 0))
                    OraceId = Val(game.Data.StringListObj(StringListID_Leaders).Data(i, 39))
                    IraceType = Val(game.Data.StringListObj(StringListID_Leaders).Data(i, 38))
                    ' Each candidate gets a random score below column 39 times column 38; values
                    ' of 4 and 5 give 0..19. After ReverseSortHighSpeed, the item at index 0 is
                    ' taken.
                    j = DrawMod.RandyNumber.Next(0, OraceId * IraceType)
                    nList.Add(leaderTypeID, j, 0, 0, 0, 0, 0, True, False)
                End If
            Next i
            nList.ReverseSortHighSpeed(False)
            If nList.Counter > -1 Then
                advisorID = nList.Id(0)
                game.Data.StringListObj(StringListID_Leaders).SetData(0, advisorID, 6, 8, False)
                game.Data.StringListObj(StringListID_Leaders).SetData(0, advisorID, 7, 0, False)
            Else
                ' With no candidate, a new character is rolled from column 2 of the regime-type
                ' row and the regime index. It is then placed in the regime (column 5) and the
                ' same slot.
                OraceId = Val(game.Data.StringListObj(StringListID_RegimeType).GetData(0, regimeId, 2))
                leaderTypeID = game.HandyFunctionsObj.GetRegimeByID(regimeId)
                advisorID = Helper_RollCharacter(OraceId, leaderTypeID, dataLib, 0, 0, "", -1, -1, -1, False, -1, -1, False, -1, False)
                game.Data.StringListObj(StringListID_Leaders).SetData(0, advisorID, 5, regimeId, False)
                game.Data.StringListObj(StringListID_Leaders).SetData(0, advisorID, 6, 8, False)
                game.Data.StringListObj(StringListID_Leaders).SetData(0, advisorID, 7, 0, False)
            End If
        End If
    End Sub
    'update any tech groups that has been learnt.
    Public Sub UpdateTechGroups(ByVal dataLib As String)
        Dim i As Integer, c As Integer, h As Integer, regimeId As Integer, x As Integer
        Dim techID As Integer
        Dim DataStr As String
        ' Here list 190 holds tech rows, with the group id in column 10 and the requirement in
        ' column 7. List 443 holds group rows: group id, required count, and up to four tech ids
        ' in columns 2 to 5.
        Dim StringListID_Lists As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 190, 0, 0))
        Dim StringListID_TechUnlockedGroup As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 443, 0, 0))
        Dim StringListID_Technology As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        Dim StringListID_Reports As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        Dim StringListID_TempList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))


        Dim AtTurn As Integer = game.Data.Turn
        Dim KnowingRegime As Integer = game.Data.RegimeObj(AtTurn).id
        ' The regime id and round are written before CheckLogicStringStart receives this list's ID
        ' below.
        game.Data.StringListObj(StringListID_Reports).SetData(0, "REGIMEID", 1, KnowingRegime, False)
        game.Data.StringListObj(StringListID_Reports).SetData(0, "ROUND", 1, game.Data.Round, False)

        For i = 0 To game.Data.StringListObj(StringListID_TechUnlockedGroup).Length
            regimeId = Val(game.Data.StringListObj(StringListID_TechUnlockedGroup).Data(i, 0))
            ' Group status is stored in the technology list like a tech capacity, keyed by group
            ' id and regime. The variable named regimeId holds the group id.
            c = Val(game.Data.StringListObj(StringListID_Technology).GetData2(0, regimeId, 1, KnowingRegime, 2))
            If c < 2 Then
                'tech group can have completion level: Locked: 0, Unlocked: 1,Active: 2, Fullknown: 3. 
                h = Val(game.Data.StringListObj(StringListID_TechUnlockedGroup).Data(i, 1))
                x = 0
                ' This counts the group's techs at capacity 100 or more. For example, a required
                ' count of 3 with capacities 100, 120 and 40 gives 2, so the group is not set to
                ' 2. A required count of 0 activates the group at once.
                For r = 0 To game.Data.StringListObj(StringListID_Lists).Length
                    c = Val(game.Data.StringListObj(StringListID_Lists).Data(r, 10))
                    If c = regimeId Then
                        techID = Val(game.Data.StringListObj(StringListID_Lists).Data(r, 0))
                        c = Val(game.Data.StringListObj(StringListID_Technology).GetData2(0, techID, 1, KnowingRegime, 2))
                        If c >= 100 Then
                            x = x + 1
                        End If
                    End If
                Next r
                If x >= h Then
                    game.Data.StringListObj(StringListID_Technology).SetData2(0, regimeId, 1, KnowingRegime, 2, 2, True)
                End If
            End If
            ' The status is read again so that a group activated just above unlocks its techs in
            ' the same pass. Status 3 matches neither block.
            c = Val(game.Data.StringListObj(StringListID_Technology).GetData2(0, regimeId, 1, KnowingRegime, 2))
            If c = 2 Then 'if we have finnished the tech group then we set all its technology's as known
                For r = 2 To 5
                    x = Val(game.Data.StringListObj(StringListID_TechUnlockedGroup).Data(i, r))
                    If x > 0 Then
                        'if we have not this tech yet then unlock it
                        c = Val(game.Data.StringListObj(StringListID_Technology).GetData2(0, x, 1, KnowingRegime, 2))
                        ' Each listed tech not yet present (below 1) is set to 1 when its
                        ' requirement is empty or scores above 0.
                        If c < 1 Then
                            DataStr = game.Data.StringListObj(StringListID_Lists).GetData(0, x, 7)
                            h = 1
                            If DataStr.Length > 0 Then
                                h = CheckLogicStringStart(game.Data.StringListObj(StringListID_TempList).ID, game.Data.StringListObj(StringListID_Reports).ID, DataStr, 0)
                            End If
                            If h > 0 Then
                                game.Data.StringListObj(StringListID_Technology).SetData2(0, x, 1, KnowingRegime, 2, 1, True)
                            End If
                        End If
                    End If
                Next r
            End If
        Next i
    End Sub

End Class
