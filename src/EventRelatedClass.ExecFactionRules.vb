' Runs one regime's per-turn faction upkeep over shared string-list tables. In order, it may found
' a new faction or dissolve the smallest one, depending on how many living characters the regime
' has against its faction count. It then recruits unaffiliated characters, rolls leadership
' changes and drifts member and faction happiness. Happy factions award a stratagem card, and
' unhappy ones cut happiness, loyalty and unit morale. Finally faction profiles drift toward the
' regime's profiles and members' profiles toward their faction's. Every block reads and writes the
' tables resolved at the top, so later blocks see earlier changes, such as a newly chosen leader
' getting extra profile-adaptation scans at the end.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Expects game.Data.Turn to index the regime being processed: CurrentTurnRegime and every AI
    ''' check come from RegimeObj(game.Data.Turn). The blocks below depend on each other's writes to
    ''' the character and faction tables, so their order matters.
    ''' </summary>
    Sub ExecFactionRules()

        ' Database name handed to CheckStringlistID; several lookups below pass the same name as a
        ' literal instead of this variable.
        Dim GovernmentDatabaseName As String = "SE_Data"

        ' Each table index is found in two steps: CheckStringlistID maps the database name plus a
        ' numeric key to a string-list id, and GetStringListByID turns that into the index used
        ' with game.Data.StringListObj. Of these, HardP3_Vassals is the one tested against zero
        ' before use, at the stratagem award.
        Dim HardP3_Vassals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 451, 0, 0))
        Dim StratagemStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 143, 0, 0))
        Dim GenomeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 184, 0, 0))
        Dim StringListShortList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 123, 0, 0))
        Dim FactionTraitLine As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 160, 0, 0))
        Dim FactionsAux As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 169, 0, 0))
        Dim IdeologyAux As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 168, 0, 0))
        Dim RulerTraitLine As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 211, 0, 0))
        Dim FactionDialogueLine As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 210, 0, 0))

        ' Regime id compared against character column 5 and faction column 3 throughout, which is
        ' how rows are tied to the regime whose turn it is.
        Dim CurrentTurnRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim GovRules_Polities As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 398, 0, 0))
        Dim CharTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim SpecialCh_Temp_Aux As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))
        Dim FactionsDatabase As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 200, 0, 0))
        Dim TraitAdj As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 201, 0, 0))
        Dim FactionIdeology As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 202, 0, 0))

        Dim WideTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 387, 0, 0))
        Dim WideIntervals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 388, 0, 0))
        Dim LoyalTaxationTable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 256, 0, 0))
        Dim FacIdeology As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 197, 0, 0))
        Dim GovSRV As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 277, 0, 0))
        Dim Strat_Recent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 276, 0, 0))
        Dim GovRules As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))

        ' Cached once for the recruitment, leadership and ideology blocks; other blocks call
        ' Helper_PolticsEnabled again directly.
        Dim PoliticsEnabled As Boolean = False
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            PoliticsEnabled = True
        End If

        ' Read once, for the stratagem award roll near the end, whose chance is (50 -
        ' SeniorAmountRequired) percent; a value of 50 or more makes that roll impossible.
        Dim SeniorAmountRequired As Integer = Val(game.Data.StringListObj(GovRules).GetData(0, 42, 2))

        Dim FactionCount As Integer
        Dim PopSize As Integer
        Dim LeaderMaxLoopSize As Integer
        Dim Loop_Turn_Regime_PopSize As Integer

        ' Faction rows belong to a regime through column 3; this count is compared below with the
        ' desired number of factions.
        FactionCount = game.Data.StringListObj(FactionsDatabase).GetDataCount(3, CurrentTurnRegime)
        PopSize = 0

        Dim x As Integer
        Dim y As Integer
        Dim n As Integer
        Dim j As Integer
        Dim u As Integer
        Dim m As Integer
        Dim s As Integer
        Dim k As Integer
        Dim z As Integer

        Dim EndChar As Integer
        Dim i As Integer
        Dim ID As Integer
        Dim EndZone As Integer
        Dim OwnerID As Integer
        Dim PopSpecial As Integer
        Dim EndIdeo As Integer
        Dim TextGov1 As String
        Dim TextGov2 As String
        Dim TextGov As String
        Dim ProfileLevel As Integer
        Dim DirectionIdeo As String
        Dim OpposingIdeo As String
        Dim ReportText As String

        ' Counts the regime's characters (column 5) that are not in job 12 and whose column 26 is
        ' not the regime itself. As in the other table loops here, the bound is 0 To Length, so
        ' Length is used as the last row index.
        For x = 0 To game.Data.StringListObj(CharTable).Length
            i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
            z = Val(game.Data.StringListObj(CharTable).Data(x, 6))
            OwnerID = Val(game.Data.StringListObj(CharTable).Data(x, 26))
            If i = CurrentTurnRegime And z <> 12 And OwnerID <> CurrentTurnRegime Then
                PopSize = PopSize + 1
            End If
        Next

        ' Diminishing returns in four bands above 40, 50, 60 and 70, each applied to the result of
        ' the previous one. Example with 80 characters: 40 + CInt(40 * 0.8) = 72, then 50 +
        ' CInt(22 * 0.65) = 64, then 60 + CInt(4 * 0.5) = 62, and the last band is skipped, giving
        ' 62.
        Loop_Turn_Regime_PopSize = PopSize
        If Loop_Turn_Regime_PopSize > 40 Then
            Loop_Turn_Regime_PopSize = 40 + CInt((Loop_Turn_Regime_PopSize - 40) * 0.8)
        End If
        If Loop_Turn_Regime_PopSize > 50 Then
            Loop_Turn_Regime_PopSize = 50 + CInt((Loop_Turn_Regime_PopSize - 50) * 0.65)
        End If
        If Loop_Turn_Regime_PopSize > 60 Then
            Loop_Turn_Regime_PopSize = 60 + CInt((Loop_Turn_Regime_PopSize - 60) * 0.5)
        End If
        If Loop_Turn_Regime_PopSize > 70 Then
            Loop_Turn_Regime_PopSize = 70 + CInt((Loop_Turn_Regime_PopSize - 70) * 0.33)
        End If

        ' Desired number of factions: one per ten adjusted characters plus two, capped at 9. With
        ' 62 this gives 6 + 2 = 8.
        LeaderMaxLoopSize = CInt(Math.Floor(Loop_Turn_Regime_PopSize / 10)) + 2

        If LeaderMaxLoopSize > 9 Then
            LeaderMaxLoopSize = 9
        End If

        ' Collects characters who become leader of a newly founded faction this turn; in the final
        ' profile-adaptation block they get ten scans instead of one when RepeatCount is 1.
        Dim SpecialEventList As SimpleList = New SimpleList

        ' Founding a faction is only attempted for a regime that is not AI-controlled.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            If LeaderMaxLoopSize > FactionCount Then
                ' The founding chance is how far the adjusted count has moved into its current
                ' band of ten, in percent. With 62 and a target of 8 it is (62 - 60) * 10 = 20,
                ' and Next(0, 100) below 20 succeeds 20 times in 100.
                z = (Loop_Turn_Regime_PopSize - ((LeaderMaxLoopSize - 2) * 10)) * 10
                If DrawMod.RandyNumber.Next(0, 100) < z Then
                    ' After Helper_AddFaction, the new faction's id is read back as the highest
                    ' value in column 0 of the faction ideology table, clamped to 0. PopSize holds
                    ' that id until the leader is placed.
                    Helper_AddFaction(CurrentTurnRegime, "", -1)
                    PopSize = game.Data.StringListObj(FactionIdeology).GetHighestValue(0, False)
                    If PopSize < 0 Then
                        PopSize = 0
                    End If

                    ' LeaderMaxLoopSize is reused first as the new faction's row index, for its
                    ' name in column 4, and then as a similarity score in the candidate loop.
                    LeaderMaxLoopSize = game.Data.StringListObj(FactionsDatabase).FindRow(0, PopSize)

                    Dim TextOne = game.Data.StringListObj(FactionsDatabase).Data(LeaderMaxLoopSize, 4)

                    Helper_AddDetailedReport(DetailType.Faction, PopSize, TextOne & " has been formed.", -1)

                    ' Scores every eligible character of the regime as a possible leader of the
                    ' new faction. Unaffiliated characters are scored on similarity alone. Members
                    ' of another faction are scored on similarity to the new faction minus
                    ' similarity to their current one.
                    Dim Candidates_DB As SimpleList = New SimpleList

                    'loops through all characters searching for candidates with empty affiliation
                    For x = 0 To game.Data.StringListObj(CharTable).Length
                        i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
                        EndChar = Val(game.Data.StringListObj(CharTable).Data(x, 13))  'FACTION
                        z = Val(game.Data.StringListObj(CharTable).Data(x, 6))  'JOB, 8 is transient, 12 is dead
                        EndZone = Val(game.Data.StringListObj(CharTable).Data(x, 26))  'OWNER
                        PopSpecial = Val(game.Data.StringListObj(CharTable).Data(x, 47))

                        ' Characters whose column 26 equals the regime are skipped, matching the
                        ' exclusion used when counting population above.
                        If EndZone <> CurrentTurnRegime Then
                            If i = CurrentTurnRegime And EndChar < 1 And z <> 8 And z <> 12 Then 'goes through all orphaned non dead characters
                                ID = Val(game.Data.StringListObj(CharTable).Data(x, 0))
                                LeaderMaxLoopSize = Helper_GetSimilarityWithFaction(ID, PopSize)

                                ' A negative similarity is pulled toward zero by column 47 taken
                                ' as a percentage. Example: -40 with 50 gives -40 + CInt(40 * 50 /
                                ' 100) = -20. Positive scores are left unchanged.
                                If LeaderMaxLoopSize < 0 Then
                                    LeaderMaxLoopSize = LeaderMaxLoopSize + CInt(Math.Abs(LeaderMaxLoopSize) * PopSpecial / 100)
                                End If

                                Candidates_DB.Add(ID, LeaderMaxLoopSize, 0, 0, 0, 0, 0, True, False)

                            ElseIf i = CurrentTurnRegime And EndChar > 0 And z <> 8 And z <> 12 Then
                                ' A member of another faction is considered only if that faction
                                ' has more than one member in this regime and the character is not
                                ' its leader (faction column 6). This way founding a faction
                                ' cannot strip another faction of its last member or its leader.
                                ID = Val(game.Data.StringListObj(CharTable).Data(x, 0))
                                LeaderMaxLoopSize = Helper_GetSimilarityWithFaction(ID, PopSize)
                                Dim TempValOne As Integer = Helper_GetSimilarityWithFaction(ID, EndChar)
                                Dim SpaceFacCount As Integer = game.Data.StringListObj(CharTable).GetData2Count(5, CurrentTurnRegime, 13, EndChar)
                                Dim CurFacLead As Integer = Val(game.Data.StringListObj(FactionsDatabase).GetData(0, EndChar, 6))
                                If SpaceFacCount > 1 Then
                                    If CurFacLead <> ID Then

                                        If LeaderMaxLoopSize < 0 Then
                                            LeaderMaxLoopSize = LeaderMaxLoopSize + CInt(Math.Abs(LeaderMaxLoopSize) * PopSpecial / 100)
                                        End If

                                        LeaderMaxLoopSize = LeaderMaxLoopSize - TempValOne  'adjust similarity in the case the char is a member of another party

                                        Candidates_DB.Add(ID, LeaderMaxLoopSize, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' After ReverseSort, the entry at index 0 is taken as the new leader. When no
                    ' character qualifies (Counter is -1), the faction is founded without a
                    ' leader.
                    Candidates_DB.ReverseSort()
                    Dim HighestPrestige As Integer = -1

                    If Candidates_DB.Counter > -1 Then
                        ID = Candidates_DB.Id(0)
                        LeaderMaxLoopSize = Val(game.Data.StringListObj(CharTable).GetData(0, ID, 6))
                        Loop_Turn_Regime_PopSize = Helper_Get_Job_Prestige(LeaderMaxLoopSize, ID, -1)
                        If Loop_Turn_Regime_PopSize > HighestPrestige Then
                            HighestPrestige = Loop_Turn_Regime_PopSize
                        End If
                        ' The winner's column 13 is set to the new faction and the faction's
                        ' column 6 to the winner. Both are keyed lookups by id in column 0, so a
                        ' winner taken from another faction leaves it by this write.
                        game.Data.StringListObj(CharTable).SetData(0, ID, 13, PopSize, False)
                        game.Data.StringListObj(FactionsDatabase).SetData(0, PopSize, 6, ID, False)
                        ' Marks the new leader for the extra profile-adaptation scans in the last
                        ' block.
                        SpecialEventList.Add(ID, 1, 0, 0, 0, 0, 0, True, False)

                        Dim FacName = game.Data.StringListObj(FactionsDatabase).GetData(0, PopSize, 4)
                        AddLeaderLog(ID, "Became the Leader of " & FacName)

                    End If
                End If
            End If
        End If

        ' Recounted because a faction may have just been added. The population count repeats the
        ' earlier filter: regime in column 5, not job 12, and column 26 not the regime.
        FactionCount = game.Data.StringListObj(FactionsDatabase).GetDataCount(3, CurrentTurnRegime)
        LeaderMaxLoopSize = 0

        For x = 0 To game.Data.StringListObj(CharTable).Length

            i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
            z = Val(game.Data.StringListObj(CharTable).Data(x, 6))  'JOB, 12 is dead
            EndZone = Val(game.Data.StringListObj(CharTable).Data(x, 26))  'OWNER

            If i = CurrentTurnRegime And z <> 12 And EndZone <> CurrentTurnRegime Then
                LeaderMaxLoopSize = LeaderMaxLoopSize + 1
            End If

        Next

        ' Number of factions the population supports before one is dropped: one per ten characters
        ' plus one. Example: 25 characters give 3.
        Loop_Turn_Regime_PopSize = CInt(Math.Floor(LeaderMaxLoopSize / 10)) + 1

        Dim PreAIList As SimpleList = New SimpleList

        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            If Loop_Turn_Regime_PopSize < FactionCount Then
                ' Dissolution chance in percent, equal to 10 minus the population's remainder
                ' modulo ten, times 10, so it ranges from 10 to 100. Example: 25 characters and 5
                ' factions give ((3 * 10) - 25) * 10 = 50.
                z = ((Loop_Turn_Regime_PopSize * 10) - LeaderMaxLoopSize) * 10

                If DrawMod.RandyNumber.Next(0, 100) < z Then 'LEADER LEAVES FACTION
                    ' Builds a list of the regime's factions weighted by member count. After Sort,
                    ' the faction at index 0 is the one dissolved. There are at least two factions
                    ' here because FactionCount exceeds a value of at least 1.
                    For n = 0 To game.Data.StringListObj(FactionsDatabase).Length
                        ID = Val(game.Data.StringListObj(FactionsDatabase).Data(n, 0))
                        i = Val(game.Data.StringListObj(FactionsDatabase).Data(n, 3))
                        If i = CurrentTurnRegime Then
                            LeaderMaxLoopSize = game.Data.StringListObj(CharTable).GetData2Count(5, CurrentTurnRegime, 13, ID)
                            PreAIList.Add(ID, LeaderMaxLoopSize, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next

                    PreAIList.Sort()

                    ID = PreAIList.Id(0)

                    ' Clears column 13 of every member of the chosen faction and logs the
                    ' departure. The faction's name is still readable because the faction row is
                    ' removed only afterwards.
                    For x = game.Data.StringListObj(CharTable).Length To 0 Step -1
                        PopSize = Val(game.Data.StringListObj(CharTable).Data(x, 0))
                        i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
                        EndChar = Val(game.Data.StringListObj(CharTable).Data(x, 13))  'FACTION

                        If i = CurrentTurnRegime And EndChar = ID Then
                            game.Data.StringListObj(CharTable).Data(x, 13) = "0"  'AFFILIATION
                            Dim Temp_TXT_02 = game.Data.StringListObj(FactionsDatabase).GetData(0, ID, 4)
                            AddLeaderLog(PopSize, "Left the " & Temp_TXT_02)
                        End If
                    Next

                    Dim SpecialCond As Boolean = False
                    ' Walks the polities table backwards so that RemoveRow does not shift rows
                    ' still to be visited. Rows pointing at the faction through column 8 are
                    ' deleted when column 9 is below 99. A row with 99 keeps the faction row alive
                    ' (SpecialCond), although its members have already been released.
                    For x = game.Data.StringListObj(GovRules_Polities).Length To 0 Step -1
                        EndZone = Val(game.Data.StringListObj(GovRules_Polities).Data(x, 8))
                        OwnerID = Val(game.Data.StringListObj(GovRules_Polities).Data(x, 9))
                        If EndZone > 0 And EndZone = ID And OwnerID < 99 Then
                            game.Data.StringListObj(GovRules_Polities).RemoveRow(x)
                        ElseIf EndZone > 0 And EndZone = ID And OwnerID = 99 Then
                            SpecialCond = True
                        End If
                    Next

                    ' The faction row is removed only when no column-9 value of 99 protected it,
                    ' and the removal is reported first while the name is still available.
                    If SpecialCond = False Then
                        LeaderMaxLoopSize = game.Data.StringListObj(FactionsDatabase).FindRow(0, ID)

                        Dim TextOne = game.Data.StringListObj(FactionsDatabase).Data(LeaderMaxLoopSize, 4)

                        Helper_AddDetailedReport(DetailType.Faction, ID, TextOne & " has ceased to exist.", -1)

                        game.Data.StringListObj(FactionsDatabase).RemoveRow(LeaderMaxLoopSize)

                        ' Rows of the trait table whose column 1 is "dynasty" and whose column 2
                        ' points at the removed faction are reset to "0", so no trait refers to a
                        ' faction id that no longer exists.
                        For x = game.Data.StringListObj(FactionTraitLine).Length To 0 Step -1
                            If game.Data.StringListObj(FactionTraitLine).Data(x, 1).ToLower = "dynasty" Then
                                If CInt(Val(game.Data.StringListObj(FactionTraitLine).Data(x, 2))) = ID Then
                                    game.Data.StringListObj(FactionTraitLine).Data(x, 2) = "0"
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If

        ' A second dissolution pass for human regimes, walking the faction table backwards because
        ' rows may be removed at index x. It removes factions whose name in column 4 contains the
        ' text "-1", using the same member release and polity cleanup as above.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            For x = game.Data.StringListObj(FactionsDatabase).Length To 0 Step -1

                ID = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 0))
                i = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 3))

                If i = CurrentTurnRegime Then
                    Dim TraitCheck As String = game.Data.StringListObj(FactionsDatabase).GetData(0, ID, 4)
                    Dim Found01 As Boolean = False
                    ' The faction name is fetched by id, but it is the same column 4 value as row
                    ' x, so the same name is used for the member logs and the report.
                    If InStr(TraitCheck, "-1") > 0 Then
                        'dissolve faction
                        For j = game.Data.StringListObj(CharTable).Length To 0 Step -1
                            PopSize = Val(game.Data.StringListObj(CharTable).Data(j, 0))
                            z = Val(game.Data.StringListObj(CharTable).Data(j, 5))
                            EndChar = Val(game.Data.StringListObj(CharTable).Data(j, 13))  'FACTION
                            If z = CurrentTurnRegime And EndChar = ID Then
                                game.Data.StringListObj(CharTable).Data(j, 13) = "0"  'AFFILIATION
                                AddLeaderLog(PopSize, "Left the " & TraitCheck)
                            End If
                        Next
                        For u = game.Data.StringListObj(GovRules_Polities).Length To 0 Step -1
                            EndZone = Val(game.Data.StringListObj(GovRules_Polities).Data(u, 8))
                            OwnerID = Val(game.Data.StringListObj(GovRules_Polities).Data(u, 9))
                            If EndZone > 0 And EndZone = ID And OwnerID < 99 Then
                                game.Data.StringListObj(GovRules_Polities).RemoveRow(u)
                            ElseIf EndZone > 0 And EndZone = ID And OwnerID = 99 Then
                                Found01 = True
                            End If
                        Next
                        ' As with the population-driven dissolution, a polity row with column 9
                        ' equal to 99 keeps the faction row in the table.
                        If Found01 = False Then
                            Dim TextOne As String = game.Data.StringListObj(FactionsDatabase).Data(x, 4)
                            Helper_AddDetailedReport(DetailType.Faction, ID, TextOne & " has ceased to exist.", -1)
                            game.Data.StringListObj(FactionsDatabase).RemoveRow(x)
                        End If
                    End If
                End If
            Next
        End If

        ' Runs the politics module's faction handling after all dissolutions, so it sees the
        ' pruned table, and before the empty-faction check and recruitment that follow.
        If Helper_PolticsEnabled() = True Then
            republicaObj.AdvPol_FactionRelatedStuff()
        End If

        ' Rebuilds the list of the regime's factions weighted by member count; after Sort, index 0
        ' is the faction checked for having no members.
        PreAIList = New SimpleList

        For y = 0 To game.Data.StringListObj(FactionsDatabase).Length
            ID = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 0))
            i = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 3))
            If i = CurrentTurnRegime Then
                LeaderMaxLoopSize = game.Data.StringListObj(CharTable).GetData2Count(5, CurrentTurnRegime, 13, ID)
                PreAIList.Add(ID, LeaderMaxLoopSize, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        PreAIList.Sort()
        ID = PreAIList.Id(0)

        ' Only a faction with a weight below 1 at index 0 (no members) is handled. A human regime
        ' dissolves it without the polity check used above. An AI regime instead keeps the faction
        ' and rolls a new character into it.
        If PreAIList.Weight(0) < 1 Then
            If game.Data.RegimeObj(game.Data.Turn).AI = False Then

                For x = game.Data.StringListObj(CharTable).Length To 0 Step -1
                    PopSize = Val(game.Data.StringListObj(CharTable).Data(x, 0))
                    i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
                    EndChar = Val(game.Data.StringListObj(CharTable).Data(x, 13))  'FACTION
                    If i = CurrentTurnRegime And EndChar = ID Then
                        game.Data.StringListObj(CharTable).Data(x, 13) = "0"  'AFFILIATION
                        Dim Temp_TXT_02 = game.Data.StringListObj(FactionsDatabase).GetData(0, ID, 4)
                        AddLeaderLog(PopSize, "Left the " & Temp_TXT_02)
                    End If
                Next

                ' FindRow is checked against -1 here because the faction may already have been
                ' removed by the earlier passes this turn.
                LeaderMaxLoopSize = game.Data.StringListObj(FactionsDatabase).FindRow(0, ID)
                If LeaderMaxLoopSize > -1 Then

                    Dim TextOne = game.Data.StringListObj(FactionsDatabase).Data(LeaderMaxLoopSize, 4)

                    Helper_AddDetailedReport(DetailType.Faction, ID, TextOne & " has ceased to exist due to lack of members.", -1)

                    game.Data.StringListObj(FactionsDatabase).RemoveRow(LeaderMaxLoopSize)
                End If
            Else
                ' For an AI regime, the regime's value in column 2 of the stratagem table is
                ' passed to Helper_RollCharacter, together with a random value from 20 to 39. The
                ' returned character id gets the empty faction in column 13.
                z = Val(game.Data.StringListObj(StratagemStringListID).GetData(0, CurrentTurnRegime, 2))
                Dim LeaderList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GovernmentDatabaseName, 306, 0, 0))
                LeaderMaxLoopSize = Val(game.Data.StringListObj(LeaderList).GetData(0, z, 1))
                z = DrawMod.TGame.EventRelatedObj.Helper_RollCharacter(z, game.Data.Turn, GovernmentDatabaseName, 0, 0, "", DrawMod.RandyNumber.Next(20, 40), -1, -1, False, -1, -1, False, -1, True)
                game.Data.StringListObj(CharTable).SetData(0, z, 13, ID, False)

            End If
        End If

        ' Builds a per-faction total of job prestige ranks: AddWeight is called once per member
        ' with that member's rank. After ReverseSortHighSpeed, a faction's position in this list
        ' is used as its rank in recruitment and in the happiness virtue bonus.
        PreAIList = New SimpleList

        For y = 0 To game.Data.StringListObj(FactionsDatabase).Length
            ID = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 0))
            i = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 3))

            If i = CurrentTurnRegime Then
                For x = 0 To game.Data.StringListObj(CharTable).Length
                    i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
                    EndChar = Val(game.Data.StringListObj(CharTable).Data(x, 13))  'FACTION
                    z = Val(game.Data.StringListObj(CharTable).Data(x, 6))  'JOB
                    If i = CurrentTurnRegime And EndChar = ID Then
                        LeaderMaxLoopSize = Helper_GetJobPrestigeRank(CurrentTurnRegime, z)
                        PreAIList.AddWeight(ID, LeaderMaxLoopSize, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            End If
        Next

        PreAIList.ReverseSortHighSpeed(False)

        ' Regime-wide value read from the dialogue table row keyed by the regime and
        ' "feudalLevel". It is used only to decide whether the party penalty in recruitment
        ' applies (below 1).
        Dim FeudalLevel As Integer = Val(game.Data.StringListObj(FactionDialogueLine).GetData2(0, CurrentTurnRegime, 1, "feudalLevel", 2))

        Dim FacID As Integer
        Dim FacHap As Integer
        Dim FacLeader As Integer
        Dim FacWeight As Integer

        ' Recruitment: each of the regime's factions may gain at most one unaffiliated member per
        ' turn. The winner's column 13 is written immediately, so a character recruited by one
        ' faction is no longer unaffiliated for the factions checked after it.
        For y = 0 To game.Data.StringListObj(FactionsDatabase).Length
            FacID = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 0))
            i = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 3))
            FacHap = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 5))
            PopSpecial = 0
            If PoliticsEnabled = True Then
                PopSpecial = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 16))
            End If
            FacLeader = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 6))
            Dim JobLeader = game.Data.StringListObj(FactionsDatabase).Data(y, 4).ToLower
            If i = CurrentTurnRegime Then
                Dim CandidatesList As SimpleList = New SimpleList
                'loops through all characters searching for candidates
                For x = 0 To game.Data.StringListObj(CharTable).Length
                    i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
                    EndChar = Val(game.Data.StringListObj(CharTable).Data(x, 13))  'FACTION
                    z = Val(game.Data.StringListObj(CharTable).Data(x, 6))
                    EndZone = Val(game.Data.StringListObj(CharTable).Data(x, 26))  'OWNER
                    ' Eligible recruits belong to the regime, have no faction (column 13 below 1),
                    ' are not in job 8 or 12, and their column 26 is not the regime.
                    If i = CurrentTurnRegime And EndChar < 1 And z <> 8 And z <> 12 And EndZone <> CurrentTurnRegime Then 'goes through all orphaned non dead characters

                        If CInt(Val(game.Data.StringListObj(CharTable).Data(x, 6))) <> 12 Then
                            ID = Val(game.Data.StringListObj(CharTable).Data(x, 0))
                            LeaderMaxLoopSize = Helper_GetSimilarityWithFaction(ID, FacID)
                            Dim SimilarityScore As Integer = LeaderMaxLoopSize
                            OwnerID = Val(game.Data.StringListObj(CharTable).Data(x, 47))
                            FacWeight = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 11))
                            ' Similarity is boosted in proportion to the faction's column 11 (over
                            ' 30) and the character's column 47 (over 50). Example: similarity 20,
                            ' column 11 at 30, column 47 at 50 gives 20 + CInt(20 * 1 * 1) = 40.
                            ' OwnerID holds column 47 for the rest of this scoring.
                            LeaderMaxLoopSize = LeaderMaxLoopSize + CInt(LeaderMaxLoopSize * FacWeight / 30 * OwnerID / 50)

                            If PoliticsEnabled = True Then
                                ' A character with a SpecialCh_Temp_Aux row whose column 1 is
                                ' 100303 scores (score + 25) * 2 toward a faction whose name
                                ' contains "syndic". A character without that row has the score
                                ' halved for such a faction when raw similarity is below 33.
                                If game.Data.StringListObj(SpecialCh_Temp_Aux).FindRow2(0, ID, 1, 100303) > -1 Then 'BONE SPECIAL
                                    If InStr(JobLeader, "syndic") > 0 Then 'syndicate faction, bonus
                                        LeaderMaxLoopSize = LeaderMaxLoopSize + 25
                                        LeaderMaxLoopSize = LeaderMaxLoopSize * 2
                                    End If
                                Else
                                    If InStr(JobLeader, "syndic") > 0 And SimilarityScore < 33 Then 'syndicate faction, penalty if not valid candidate
                                        LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * 0.5)
                                    End If
                                End If

                                ' A character with a SpecialCh_Temp_Aux row whose column 1 is
                                ' 100902 gets a score of 0 when the faction's column 16 is
                                ' positive. Otherwise the score is doubled when the faction leader
                                ' has the same row.
                                If game.Data.StringListObj(SpecialCh_Temp_Aux).FindRow2(0, ID, 1, 100902) > -1 Then 'Father Days
                                    If PopSpecial > 0 Then
                                        LeaderMaxLoopSize = 0
                                    ElseIf game.Data.StringListObj(SpecialCh_Temp_Aux).FindRow2(0, FacLeader, 1, 100902) > -1 Then
                                        LeaderMaxLoopSize = LeaderMaxLoopSize * 2
                                    End If
                                End If

                                ' When the faction's column 16 is positive and FeudalLevel is
                                ' below 1, the score is cut to 66 percent and then scaled by
                                ' faction happiness four times over. Example: 40 at happiness 50
                                ' goes 26, 13, 6, 3, then 2. CInt rounds halves to even, so 6.5
                                ' becomes 6 and 1.5 becomes 2.
                                If PopSpecial > 0 And FeudalLevel < 1 Then
                                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * 0.66)
                                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * FacHap / 100)
                                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * FacHap / 100)
                                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * FacHap / 100)
                                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * FacHap / 100)
                                End If

                            End If

                            If FactionCount > 1 Then
                                ' The rank is the square of the faction's 1-based position in the
                                ' prestige list: positions 0, 1 and 2 give 1, 4 and 9. Column 47
                                ' as a percentage blends the full score with the score divided by
                                ' that rank. Example: score 40, column 47 at 50, position 1 gives
                                ' CInt(20) + CInt(10 * 0.5) = 25. FactionCount is the value
                                ' counted before the dissolutions.
                                Loop_Turn_Regime_PopSize = ((PreAIList.FindNr(FacID, -1, -1, -1, -1, -1) + 1) * (PreAIList.FindNr(FacID, -1, -1, -1, -1, -1) + 1))
                                If Loop_Turn_Regime_PopSize > 0 Then
                                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * (100 - OwnerID) / 100) + CInt((LeaderMaxLoopSize / Loop_Turn_Regime_PopSize) * (OwnerID / 100))
                                End If

                            End If

                            ' A positive score becomes a chance of score * 10 percent to enter the
                            ' candidate list. A score of 10 or more always qualifies, and a score
                            ' of 3 qualifies 30 times in 100.
                            If LeaderMaxLoopSize > 0 Then
                                If DrawMod.RandyNumber.Next(0, 100) < (LeaderMaxLoopSize * 10) Then
                                    CandidatesList.Add(ID, LeaderMaxLoopSize, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    End If
                Next

                ' After ReverseSort, the candidate at index 0 joins. When no one qualified, the
                ' faction gains nobody this turn.
                If CandidatesList.Counter > -1 Then

                    CandidatesList.ReverseSort()

                    ID = CandidatesList.Id(0)
                    game.Data.StringListObj(CharTable).SetData(0, ID, 13, FacID, False)

                    Dim FirstName = game.Data.StringListObj(CharTable).GetData(0, ID, 3)
                    Dim LastName = game.Data.StringListObj(CharTable).GetData(0, ID, 4)
                    Dim FacName = game.Data.StringListObj(FactionsDatabase).GetData(0, FacID, 4)
                    Dim TextOne = FirstName & " " & LastName & " has joined " & FacName & "."

                    Helper_AddDetailedReport(DetailType.Faction, FacID, TextOne, -1)
                    Dim TextFac = game.Data.StringListObj(FactionsDatabase).GetData(0, FacID, 4)
                    AddLeaderLog(ID, "Joined  " & TextFac)

                End If

            End If
        Next

        Dim TextLog As String
        Dim TextBlockOne As String

        ' Leadership check for each of the regime's factions. Members other than the current
        ' leader are scored by internal votes when politics is enabled, or by seniority ranking
        ' otherwise. The top scorer may replace the leader.
        For y = 0 To game.Data.StringListObj(FactionsDatabase).Length  'Roll for valid leader change

            TextLog = ""

            PopSize = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 0))
            i = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 3))
            Dim EXTRA_04 As Integer = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 6))

            ' Column 16 is read only when the table's Width is at least 16; otherwise it counts as
            ' 0, which leaves leadership changes open.
            If game.Data.StringListObj(FactionsDatabase).Width >= 16 Then
                PopSpecial = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 16))  'If is a government with parties already, will be additional criteria
            Else
                PopSpecial = 0
            End If

            If i = CurrentTurnRegime Then 'Access the factions checking if each one of them needs a leader change
                Dim CurLeaderSimil As Integer = 0
                ' The current leader's score stays 0 when the faction has no leader (column 6
                ' below 1). In that case the top candidate is installed without a roll.
                If EXTRA_04 > 0 Then
                    If PoliticsEnabled = True Then
                        CurLeaderSimil = republicaObj.GetInternalVotes(TextLog, PopSize, EXTRA_04, False, -1, False).Weight(0)
                    Else
                        CurLeaderSimil = Helper_GetCharacterSeniorityRanking(CurrentTurnRegime, EXTRA_04, 0)
                    End If
                End If

                ' TextLog is passed to every GetInternalVotes call for this faction and was reset
                ' at the top of the faction loop. Whatever it holds at the end is attached to the
                ' change report.
                Dim CandidatesID_DB As SimpleList = New SimpleList
                For x = 0 To game.Data.StringListObj(CharTable).Length
                    ID = Val(game.Data.StringListObj(CharTable).Data(x, 0))
                    i = Val(game.Data.StringListObj(CharTable).Data(x, 5))
                    EndChar = Val(game.Data.StringListObj(CharTable).Data(x, 13))  'FACTION

                    If i = CurrentTurnRegime And EndChar = PopSize And EXTRA_04 <> ID Then
                        OwnerID = 0
                        If PoliticsEnabled = True Then
                            OwnerID = republicaObj.GetInternalVotes(TextLog, PopSize, ID, False, -1, False).Weight(0)
                        Else
                            OwnerID = Helper_GetCharacterSeniorityRanking(CurrentTurnRegime, ID, 0)
                        End If

                        CandidatesID_DB.Add(ID, OwnerID, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                CandidatesID_DB.ReverseSort()

                ' A sitting leader can be replaced only when column 16 is below 1. A faction
                ' without a leader takes a new one regardless of column 16.
                If CandidatesID_DB.Counter > -1 And (PopSpecial < 1 Or EXTRA_04 < 1) Then
                    ID = CandidatesID_DB.Id(0)
                    LeaderMaxLoopSize = CandidatesID_DB.Weight(0)

                    ' The challenger needs more than the leader's score plus 10, and then wins
                    ' with a chance of five percent per point above that margin. Example: leader
                    ' 30, challenger 50 gives (50 - 40) * 5 = 50 percent.
                    If LeaderMaxLoopSize > CurLeaderSimil + 10 Or EXTRA_04 < 1 Then
                        Loop_Turn_Regime_PopSize = (LeaderMaxLoopSize - (CurLeaderSimil + 10)) * 5
                        If DrawMod.RandyNumber.Next(0, 100) < Loop_Turn_Regime_PopSize Or EXTRA_04 < 1 Then
                            Dim FacTitle As String = game.Data.StringListObj(FactionsDatabase).GetData(0, PopSize, 4)
                            EndZone = Val(game.Data.StringListObj(FactionsDatabase).GetData(0, PopSize, 6))
                            If EndZone > 0 Then
                                AddLeaderLog(EndZone, "Lost the leadership of " & FacTitle)
                            End If
                            AddLeaderLog(ID, "Became the Leader of " & FacTitle)

                            game.Data.StringListObj(FactionsDatabase).SetData(0, PopSize, 6, ID, False)

                            Dim FirstName = game.Data.StringListObj(CharTable).GetData(0, ID, 3)
                            Dim LastName = game.Data.StringListObj(CharTable).GetData(0, ID, 4)
                            Dim FacName = game.Data.StringListObj(FactionsDatabase).GetData(0, PopSize, 4)
                            Dim TextOne = FirstName & " " & LastName & " has become the new faction leader of " & FacName & "."

                            ' The internal election text is appended only when politics is enabled
                            ' and TextLog holds more than one character.
                            If PoliticsEnabled = True And TextLog.Length > 1 Then
                                TextOne = TextOne & vbCrLf
                                TextOne = TextOne & vbCrLf
                                TextOne = TextOne & "Internal Election results:" & vbCrLf
                                TextOne = TextOne & TextLog
                            End If

                            Helper_AddDetailedReport(DetailType.Faction, PopSize, TextOne, -1)

                        End If

                    End If
                End If
            End If
        Next

        'Living Characters vs Faction

        For y = 0 To game.Data.StringListObj(CharTable).Length
            ' Drift of each faction member's column 20 (happiness, per the code's own comment)
            ' toward the faction's happiness in column 5. OwnerID holds the faction leader's id,
            ' used to double the chance for the leader.
            ID = Val(game.Data.StringListObj(CharTable).Data(y, 0))
            PopSize = Val(game.Data.StringListObj(CharTable).Data(y, 5))  'STATUS
            EndChar = Val(game.Data.StringListObj(CharTable).Data(y, 13)) 'Faction
            i = Val(game.Data.StringListObj(CharTable).Data(y, 20))  'HAPINESS
            z = Val(game.Data.StringListObj(CharTable).Data(y, 47))   'PERSONALITY

            If PopSize = CurrentTurnRegime And EndChar > 0 Then
                EndZone = Val(game.Data.StringListObj(FactionsDatabase).GetData(0, EndChar, 5))
                OwnerID = Val(game.Data.StringListObj(FactionsDatabase).GetData(0, EndChar, 6))

                ' Gap = faction happiness minus member happiness. The trigger chance is twice the
                ' absolute gap in percent, doubled again for the leader. Example: a gap of 15
                ' gives 30 percent, or 60 for the leader, and a gap of 0 never triggers.
                LeaderMaxLoopSize = EndZone - i
                PopSize = Math.Abs(LeaderMaxLoopSize)
                PopSize = PopSize * 2

                If OwnerID = ID Then
                    PopSize = PopSize * 2
                End If

                If DrawMod.RandyNumber.Next(0, 100) < PopSize Then
                    Loop_Turn_Regime_PopSize = CheckHardcoded_SkillRoll(ID, 17, True, 10, False, False, False, False, False, False)
                    ' The change goes ahead only when CheckHardcoded_SkillRoll for this character
                    ' with argument 17 returns a value below 100.
                    If Loop_Turn_Regime_PopSize < 100 Then

                        ' Step size is half the character's similarity with the faction plus 1,
                        ' with negative similarity treated as 0. It is capped at half the gap, at
                        ' least 1. Example: similarity 30 gives 16, a gap of 15 caps it at
                        ' CInt(7.5) = 8, so the step is 8.
                        Loop_Turn_Regime_PopSize = Helper_GetSimilarityWithFaction(ID, EndChar)
                        If Loop_Turn_Regime_PopSize < 0 Then
                            Loop_Turn_Regime_PopSize = 0
                        End If
                        Loop_Turn_Regime_PopSize = CInt(Loop_Turn_Regime_PopSize / 2)
                        Loop_Turn_Regime_PopSize = Loop_Turn_Regime_PopSize + 1
                        OwnerID = Math.Abs(LeaderMaxLoopSize)
                        OwnerID = CInt(OwnerID / 2)

                        If OwnerID < 1 Then
                            OwnerID = 1
                        End If

                        If Loop_Turn_Regime_PopSize > OwnerID Then
                            Loop_Turn_Regime_PopSize = OwnerID
                        End If

                        Dim OldHapp = i

                        ' A member less happy than the faction rises only if a roll beats column
                        ' 47 and then a second roll above 50 succeeds (49 of 100 values). A member
                        ' happier than the faction always drops, by 1 to 3 more points when
                        ' politics is enabled.
                        If LeaderMaxLoopSize > 0 Then 'leader is below faction

                            If DrawMod.RandyNumber.Next(0, 100) > z Then
                                If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                    i = i + Loop_Turn_Regime_PopSize
                                End If
                            End If
                        Else

                            If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                                Loop_Turn_Regime_PopSize = Loop_Turn_Regime_PopSize + DrawMod.RandyNumber.Next(1, 4)
                            End If
                            i = i - Loop_Turn_Regime_PopSize 'leader is above faction
                        End If

                        ' Clamped to 0..100. OldHapp then becomes the actual change after
                        ' clamping, so the relation log never reports more than was applied.
                        i = Math.Max(0, Math.Min(i, 100))
                        OldHapp = i - OldHapp

                        If OldHapp > 0 Then
                            Helper_LeaderRelationLog(ID, "+" & OldHapp.ToString & " due to the Leader's Faction membership (Fac more happy).")
                        End If
                        If OldHapp < 0 Then
                            Helper_LeaderRelationLog(ID, "" & OldHapp.ToString & " due to the Leader's Faction membership (Fac less happy).")
                        End If

                        game.Data.StringListObj(CharTable).Data(y, 20) = i.ToString
                    End If
                End If
            End If
        Next

        ' On the first round, Helper_SetInitialFactionHapiness runs after the member drift and
        ' before the faction happiness update below.
        If game.Data.Round = 1 Then
            Helper_SetInitialFactionHapiness(CurrentTurnRegime)
        End If

        Dim Fac_BasePower As Integer
        Dim FacOpinionModifier As Integer
        Dim FacMilitaryPower As Integer
        Dim FacLeaderPower As Integer
        Dim FacLeaderWord As Integer
        Dim OpinionCore As Integer

        ' Recomputes each regime faction's happiness (column 5) as the average of three parts:
        ' ideology opinion, member happiness and leader power. The result is then adjusted by the
        ' regime's "word" value, virtue, the faction power base and the leader's mood, and moved
        ' toward that target in small steps.
        For x = 0 To game.Data.StringListObj(FactionsDatabase).Length
            ID = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 0))
            i = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 3))
            EndChar = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 5))
            OwnerID = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 6))

            OpinionCore = 0
            FacOpinionModifier = 0
            FacMilitaryPower = 0
            FacLeaderPower = 0
            Fac_BasePower = 0

            If i = CurrentTurnRegime Then

                ' Each faction profile at level 4 or more counts with weight level - 3 (1 to 3).
                ' Its opinion comes from the regime's dialogue value for that profile name: 33
                ' maps to 50, values down to 10 scale toward 0, and values up to 90 scale toward
                ' 100. Example: 20 gives 50 - CInt(50 * 13 / 23) = 22, and 60 gives 50 + CInt(50 *
                ' 27 / 57) = 74.
                For z = 0 To game.Data.StringListObj(FactionIdeology).Length
                    PopSize = Val(game.Data.StringListObj(FactionIdeology).Data(z, 0))
                    If PopSize = ID Then
                        Dim DialogueLeaderAttitude = game.Data.StringListObj(FactionIdeology).Data(z, 1)
                        PopSpecial = Val(game.Data.StringListObj(FactionIdeology).Data(z, 2))
                        If PopSpecial >= 4 Then
                            PopSpecial = PopSpecial - 3
                            EndZone = Val(game.Data.StringListObj(FactionDialogueLine).GetData2(0, CurrentTurnRegime, 1, DialogueLeaderAttitude, 2))

                            Loop_Turn_Regime_PopSize = 50

                            If EndZone < 33 Then
                                Loop_Turn_Regime_PopSize = 50 - CInt(50 * (Math.Min(23, 33 - EndZone) / 23))
                            ElseIf EndZone > 33 Then
                                Loop_Turn_Regime_PopSize = 50 + CInt(50 * (Math.Min(57, EndZone - 33) / 57))
                            End If

                            FacOpinionModifier = FacOpinionModifier + (Loop_Turn_Regime_PopSize * PopSpecial)
                            Fac_BasePower = Fac_BasePower + PopSpecial  'updates number of parts
                        End If
                    End If
                Next

                ' First pass: counts the faction's members whose job (column 6) is from 1 to 10.
                ' This total is not reset before the next pass, which keeps adding to it.
                Dim Faction_Member_Total As Integer = 0
                Dim EXTRA_04 As Integer

                For z = 0 To game.Data.StringListObj(CharTable).Length
                    PopSize = Val(game.Data.StringListObj(CharTable).Data(z, 0))
                    i = Val(game.Data.StringListObj(CharTable).Data(z, 5))  'STATUS
                    If i = CurrentTurnRegime Then
                        EXTRA_04 = Val(game.Data.StringListObj(CharTable).Data(z, 6))  'Job
                        If EXTRA_04 >= 1 And EXTRA_04 <= 10 Then
                            LeaderMaxLoopSize = Val(game.Data.StringListObj(CharTable).Data(z, 13))  'Faction
                            i = Val(game.Data.StringListObj(CharTable).Data(z, 20))  'Happiness
                            If LeaderMaxLoopSize = ID Then
                                Faction_Member_Total = Faction_Member_Total + 1
                            End If
                        End If
                    End If
                Next

                ' Second pass over the regime's characters with jobs 1 to 10. Job prestige ranks
                ' are summed for everyone as the regime baseline. Faction members add their
                ' happiness to FacMilitaryPower and their rank to LeaderAndSeniorsRanksOpinion,
                ' one entry each in OpinionCore.
                Dim LeaderAndSeniorsRanksOpinion As Integer = 0
                Dim TotalMembersSeniority As Integer = 0
                Dim TotalMembers As Integer = 0
                Dim CurrentLeaderOpinion As Integer = 50
                Dim JobRank As Integer

                For z = 0 To game.Data.StringListObj(CharTable).Length
                    PopSize = Val(game.Data.StringListObj(CharTable).Data(z, 0))
                    i = Val(game.Data.StringListObj(CharTable).Data(z, 5))
                    If i = CurrentTurnRegime Then
                        EXTRA_04 = Val(game.Data.StringListObj(CharTable).Data(z, 6))
                        If EXTRA_04 >= 1 And EXTRA_04 <= 10 Then
                            LeaderMaxLoopSize = Val(game.Data.StringListObj(CharTable).Data(z, 13))  'Faction
                            i = Val(game.Data.StringListObj(CharTable).Data(z, 20))  'Happiness
                            ' CurrentLeaderOpinion becomes the leader's happiness only when the
                            ' leader's job is from 1 to 10; otherwise it stays at 50.
                            If OwnerID = PopSize Then
                                CurrentLeaderOpinion = i  'Happiness
                            End If

                            JobRank = Helper_GetJobPrestigeRank(CurrentTurnRegime, EXTRA_04)  'EXTRA 04 is the JOB
                            TotalMembersSeniority = TotalMembersSeniority + JobRank
                            TotalMembers = TotalMembers + 1
                            If LeaderMaxLoopSize = ID Then
                                FacMilitaryPower = FacMilitaryPower + i
                                OpinionCore = OpinionCore + 1
                                Faction_Member_Total = Faction_Member_Total + 1
                                LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank

                                ' The leader counts a second time. The leader counts up to four
                                ' more times when Faction_Member_Total reaches 4, 8, 16 or 32. At
                                ' that point the total is the first pass's count plus the members
                                ' seen so far in this pass.
                                If OwnerID = PopSize Then
                                    LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                    FacMilitaryPower = FacMilitaryPower + i
                                    OpinionCore = OpinionCore + 1

                                    If Faction_Member_Total >= 32 Then
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1

                                    ElseIf Faction_Member_Total >= 16 Then
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                    ElseIf Faction_Member_Total >= 8 Then
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                    ElseIf Faction_Member_Total >= 4 Then
                                        LeaderAndSeniorsRanksOpinion = LeaderAndSeniorsRanksOpinion + JobRank
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                        FacMilitaryPower = FacMilitaryPower + i
                                        OpinionCore = OpinionCore + 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' Leader power defaults to 50 and is replaced only when all three totals are
                ' positive. With no member holding a job from 1 to 10, the default stands.
                FacLeaderPower = 50

                If TotalMembersSeniority > 0 And TotalMembers > 0 And Faction_Member_Total > 0 Then

                    PopSize = CInt(TotalMembersSeniority / TotalMembers)
                    PopSpecial = CInt(LeaderAndSeniorsRanksOpinion / Faction_Member_Total)
                    If PopSize < 10 Then PopSize = 10
                    If PopSpecial < 10 Then PopSpecial = 10

                    ' Faction average rank over regime average rank, both floored at 10, times 100
                    ' and then times 0.66, clamped to 10..100. Example: faction 30 against regime
                    ' 20 gives 150, then 99, and equal averages give 66.
                    LeaderMaxLoopSize = CInt((100 * PopSpecial) / PopSize)
                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * 0.66)

                    If LeaderMaxLoopSize > 100 Then LeaderMaxLoopSize = 100
                    If LeaderMaxLoopSize < 10 Then LeaderMaxLoopSize = 10

                    FacLeaderPower = LeaderMaxLoopSize
                End If

                ' With no strong profiles, opinion defaults to 50. After the weighted average, 20
                ' is subtracted and the result is floored at 0.
                If Fac_BasePower = 0 Then FacOpinionModifier = FacOpinionModifier + 50 : Fac_BasePower = 1
                FacOpinionModifier = CInt(FacOpinionModifier / Fac_BasePower)
                FacOpinionModifier = FacOpinionModifier - 20 'LEVEL OF OPINION for 50 it is 30
                If FacOpinionModifier < 0 Then FacOpinionModifier = 0

                ' A faction with no counted members gets a happiness part of 50; the division by
                ' OpinionCore cannot hit zero.
                If OpinionCore = 0 Then FacMilitaryPower = FacMilitaryPower + 50 : OpinionCore = 1
                FacMilitaryPower = CInt(FacMilitaryPower / OpinionCore)

                ' Target happiness before modifiers. Example: opinion 30, members 60, leader power
                ' 66 gives CInt(156 / 3) = 52.
                LeaderMaxLoopSize = CInt((FacOpinionModifier + FacMilitaryPower + FacLeaderPower) / 3)

                ' Regime-wide value from the dialogue row keyed "word". Above 50 it scales the
                ' target up and below 50 it scales it down, by half a percent per point.
                FacLeaderWord = Val(game.Data.StringListObj(FactionDialogueLine).GetData2(0, CurrentTurnRegime, 1, "word", 2))

                If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                    Dim RulerVirtus As Integer = Val(game.Data.StringListObj(FactionDialogueLine).GetData2(0, CurrentTurnRegime, 1, "virtus", 2))

                    Dim LeaderPercentageVirtue As Single

                    ' With politics and a "virtus" value below 700, a "word" below 50 is pulled
                    ' toward 50 by the share virtus / 700. Example: word 30, virtus 350 gives
                    ' CInt(30 * 0.5 + 50 * 0.5) = 40.
                    If RulerVirtus < 700 Then

                        If FacLeaderWord < 50 Then
                            LeaderPercentageVirtue = RulerVirtus / 700
                            FacLeaderWord = CInt((FacLeaderWord * LeaderPercentageVirtue) + (50 * (1 - LeaderPercentageVirtue)))
                        End If

                        Dim VirtusBonus As Integer = 0

                        Dim WeightPreAI As SimpleList = New SimpleList
                        For y = 0 To game.Data.StringListObj(FactionsDatabase).Length
                            Dim RowFacID As Integer = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 0))
                            Dim RowRegime As Integer = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 3))
                            Dim RowWeight As Integer = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 11))
                            If RowRegime = CurrentTurnRegime Then
                                WeightPreAI.Add(RowFacID, RowWeight, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next

                        WeightPreAI.ReverseSort()

                        ' Walks the prestige list in its sorted order, adding up weights.
                        ' Position_Cut is set when this faction is reached while the running total
                        ' of the entries before it is still under 50.
                        PopSize = 0
                        Dim Position_Cut As Boolean = False

                        For y = 0 To PreAIList.Counter
                            If PopSize < 50 And PreAIList.Id(y) = ID Then
                                Position_Cut = True
                            End If
                            PopSize = PopSize + PreAIList.Weight(y)
                        Next

                        If Position_Cut = True Then
                            ' Factions inside the cut get a bonus of ceiling((700 - virtus) / 15 *
                            ' column 15 / 100). Example: virtus 400, column 15 at 60 gives
                            ' ceiling(20 * 0.6) = 12.
                            Dim ElectionWeight As Integer = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 15))  'Election Weight
                            VirtusBonus = CInt(Math.Ceiling(((700 - RulerVirtus) / 15) * (ElectionWeight / 100)))

                        End If

                        If VirtusBonus > 0 Then
                            LeaderMaxLoopSize = LeaderMaxLoopSize + VirtusBonus
                        End If
                    End If
                End If

                ' Example: a "word" of 70 multiplies the target by 1.10, and 30 multiplies it by
                ' 0.90.
                If FacLeaderWord > 50 Then
                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * ((100 + ((FacLeaderWord - 50) / 2)) / 100))
                ElseIf FacLeaderWord < 50 Then
                    LeaderMaxLoopSize = CInt(LeaderMaxLoopSize * ((100 - ((50 - FacLeaderWord) / 2)) / 100))
                End If

                ' The first three weights returned by Helper_GetFactionPowerBase are added
                ' straight onto the target.
                Dim FacPower_AI As SimpleList = Helper_GetFactionPowerBase(ID)

                LeaderMaxLoopSize = LeaderMaxLoopSize + FacPower_AI.Weight(0)
                LeaderMaxLoopSize = LeaderMaxLoopSize + FacPower_AI.Weight(1)
                LeaderMaxLoopSize = LeaderMaxLoopSize + FacPower_AI.Weight(2)

                ' Current happiness (EndChar) moves toward the target. More than 30 below: +2.
                ' More than 20 below: +1, plus 1 half the time. More than 10 below: +1. Just
                ' below: +1 half the time. Above: half the time it drops by max(1, gap / 10).
                ' Example: target 40, happiness 60 drops by 2 half the time.
                If LeaderMaxLoopSize - 30 > EndChar Then
                    EndChar = EndChar + 2
                ElseIf LeaderMaxLoopSize - 20 > EndChar Then
                    EndChar = EndChar + 1
                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                        EndChar = EndChar + 1
                    End If
                ElseIf LeaderMaxLoopSize - 10 > EndChar Then
                    EndChar = EndChar + 1
                ElseIf LeaderMaxLoopSize > EndChar Then
                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                        EndChar = EndChar + 1
                    End If
                ElseIf LeaderMaxLoopSize < EndChar Then
                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                        EndChar = EndChar - Math.Max(1, CInt((EndChar - LeaderMaxLoopSize) / 10))
                    End If
                End If

                ' With politics and a leader, the leader's own happiness pushes the faction. A
                ' happier leader adds, with a chance of half the gap in percent, CInt(sqrt(gap /
                ' 2)) - 1, at least 1. Example: gap 40 gives a 20 percent chance of +3.
                If game.EventRelatedObj.Helper_PolticsEnabled() = True And OwnerID > 0 Then

                    If CurrentLeaderOpinion > EndChar Then
                        Loop_Turn_Regime_PopSize = CurrentLeaderOpinion - EndChar

                        Loop_Turn_Regime_PopSize = CInt(Loop_Turn_Regime_PopSize / 2)
                        If DrawMod.RandyNumber.Next(0, 100) < Loop_Turn_Regime_PopSize Then
                            Loop_Turn_Regime_PopSize = CInt(Math.Sqrt(Loop_Turn_Regime_PopSize)) - 1

                            If Loop_Turn_Regime_PopSize < 1 Then Loop_Turn_Regime_PopSize = 1

                            TextBlockOne = "Faction Leader " & Helper_GetCharacterName(OwnerID) & " spreading his/her optimism has increased Faction Happiness with +" & Loop_Turn_Regime_PopSize.ToString & "."
                            EndChar = EndChar + Loop_Turn_Regime_PopSize
                            Helper_AddDetailedReport(DetailType.Faction, ID, TextBlockOne, -1)
                        End If

                    ElseIf CurrentLeaderOpinion < EndChar Then

                        ' A less happy leader subtracts, with a chance of the gap plus 10 in
                        ' percent, 2 + CInt(sqrt(gap + 10)). Example: gap 15 gives a 25 percent
                        ' chance of -7.
                        PopSpecial = EndChar - CurrentLeaderOpinion
                        PopSpecial = PopSpecial + 10

                        If DrawMod.RandyNumber.Next(0, 100) < PopSpecial Then
                            PopSpecial = 2 + CInt(Math.Sqrt(PopSpecial))
                            TextBlockOne = "Faction Leader " & Helper_GetCharacterName(OwnerID) & " spreading his/her pessimism has decreased Faction Happiness with -" & PopSpecial.ToString & "."
                            EndChar = EndChar - PopSpecial
                            Helper_AddDetailedReport(DetailType.Faction, ID, TextBlockOne, -1)
                        End If
                    End If
                End If

                ' The result is clamped to 0..100 and written back to column 5, where the member
                ' drift, rewards and discontent of this and later turns read it.
                If EndChar < 0 Then EndChar = 0
                EndChar = Math.Max(0, Math.Min(EndChar, 100))

                game.Data.StringListObj(FactionsDatabase).Data(x, 5) = EndChar.ToString
            End If

        Next

        game.EventRelatedObj.Helper_PolticsEnabled()

        ' Reward pass: a human regime's faction with happiness above 50 may award one stratagem
        ' card.
        For x = 0 To game.Data.StringListObj(FactionsDatabase).Length
            ID = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 0))
            i = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 1))
            z = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 2))
            TextGov1 = ""
            TextGov2 = ""
            If i > 0 Then
                TextGov1 = game.Data.StringListObj(TraitAdj).GetData(0, i, 6) 'Fact ideo1
            End If
            If z > 0 Then
                TextGov2 = game.Data.StringListObj(TraitAdj).GetData(0, i, 6) 'Fact ideo2
            End If

            EndChar = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 3))
            Dim FacName As String = game.Data.StringListObj(FactionsDatabase).Data(x, 4)
            EndIdeo = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 5)) 'Fac hap
            OwnerID = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 6))
            Dim LeaderTListings As SimpleStringList = New SimpleStringList

            ' Strong profiles (level above 3) of the faction are listed with weight level squared;
            ' the award needs at least one.
            For y = 0 To game.Data.StringListObj(FactionIdeology).Length 'loop through faction profiles and add the strong ones
                PopSize = Val(game.Data.StringListObj(FactionIdeology).Data(y, 0))
                If PopSize = ID Then
                    Dim ProfileName As String = game.Data.StringListObj(FactionIdeology).Data(y, 1)
                    EndZone = Val(game.Data.StringListObj(FactionIdeology).Data(y, 2))
                    If EndZone > 3 Then
                        LeaderTListings.Add(ProfileName.ToLower, EndZone * EndZone, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            ' The regime's known traits are the column 1 values of WideIntervals rows whose column
            ' 0 is the regime id. Only stratagems tied to one of these traits can be offered.
            Dim KnownFactionTraits As SimpleList = New SimpleList

            For y = 0 To game.Data.StringListObj(WideIntervals).Length
                PopSize = Val(game.Data.StringListObj(WideIntervals).Data(y, 0))
                If PopSize = game.Data.RegimeObj(game.Data.Turn).id Then
                    LeaderMaxLoopSize = Val(game.Data.StringListObj(WideIntervals).Data(y, 1))
                    KnownFactionTraits.Add(LeaderMaxLoopSize, 1, 0, 0, 0, 0, 0, True, False)
                End If
            Next

            If EndChar = CurrentTurnRegime Then
                If game.Data.RegimeObj(game.Data.Turn).AI = False And EndIdeo > 50 Then
                    PopSpecial = EndIdeo - 50
                    ' Three rolls must pass: (happiness - 50) percent, (50 - SeniorAmountRequired)
                    ' percent, and the faction must have a strong profile. Example: happiness 70
                    ' gives 20 percent on the first roll.
                    If DrawMod.RandyNumber.Next(0, 100) < PopSpecial And DrawMod.RandyNumber.Next(0, 100) < (50 - SeniorAmountRequired) And LeaderTListings.Counter > -1 Then

                        Dim SpecialEventList3 As SimpleList = New SimpleList

                        ' Candidate stratagems are GovSRV rows with column 11 equal to 11 and a
                        ' known trait id in column 10. Each is weighted 40. When the trait's name
                        ' from WideTable is found among the faction's strong profiles, 10 is added
                        ' per list position beyond index 0.
                        For y = 0 To game.Data.StringListObj(GovSRV).Length

                            PopSpecial = Val(game.Data.StringListObj(GovSRV).Data(y, 11))
                            If PopSpecial = 11 Then
                                i = Val(game.Data.StringListObj(GovSRV).Data(y, 0))
                                z = Val(game.Data.StringListObj(GovSRV).Data(y, 9))
                                LeaderMaxLoopSize = Val(game.Data.StringListObj(GovSRV).Data(y, 10))
                                If LeaderMaxLoopSize > 0 Then
                                    If KnownFactionTraits.FindNr(LeaderMaxLoopSize, -1, -1, -1, -1, -1) > -1 Then  'Only known Traits can be selected
                                        Dim TraitName As String = game.Data.StringListObj(WideTable).GetData(0, LeaderMaxLoopSize, 5)
                                        If TraitName.Length > 1 Then
                                            z = LeaderTListings.FindNr(TraitName.ToLower, -1, -1, -1, -1, -1)
                                            Loop_Turn_Regime_PopSize = 40
                                            If z > 0 Then
                                                Loop_Turn_Regime_PopSize = Loop_Turn_Regime_PopSize + (10 * z)
                                            End If
                                            SpecialEventList3.Add(i, Loop_Turn_Regime_PopSize, 0, 0, 0, 0, 0, True, False)
                                        Else
                                            SpecialEventList3.Add(i, 40, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        EndZone = -1
                        Dim TempStratName As String = ""
                        If SpecialEventList3.Counter > -1 Then
                            ' Picks one stratagem at random by weight and turns it into a new
                            ' action card for the regime. The card's title is the stratagem name
                            ' and TempVar0 is the stratagem id.
                            EndZone = SpecialEventList3.GetRandomIdbasedOnWeight()
                            Dim TextOne As String = game.Data.StringListObj(GovSRV).GetData(0, EndZone, 1)
                            TempStratName = TextOne
                            ' Increments the regime's count for this stratagem in Strat_Recent,
                            ' keyed by regime in column 0 and stratagem in column 1, stored in
                            ' column 2.
                            z = Val(game.Data.StringListObj(Strat_Recent).GetData2(0, CurrentTurnRegime, 1, EndZone, 2))
                            z = z + 1
                            game.Data.StringListObj(Strat_Recent).SetData2(0, CurrentTurnRegime, 1, EndZone, 2, z, False)
                            game.Data.AddActionCard()
                            z = game.Data.ActionCardCounter
                            game.Data.ActionCardObj(z).Title = TextOne
                            game.Data.ActionCardObj(z).TempVar0 = EndZone
                            ' When that table resolved, a per-regime, per-stratagem, per-round
                            ' counter in column 2 is incremented as well.
                            If HardP3_Vassals > 0 Then
                                OwnerID = Val(game.Data.StringListObj(HardP3_Vassals).GetData3(0, CurrentTurnRegime, 1, EndZone, 3, game.Data.Round, 2))
                                OwnerID = OwnerID + 1
                                game.Data.StringListObj(HardP3_Vassals).SetData3(0, CurrentTurnRegime, 1, EndZone, 3, game.Data.Round, 2, OwnerID, True)
                            End If
                            game.Data.RegimeObj(game.Data.Turn).AddActionCard(z)
                            SpecialEventList3.Remove(EndZone)
                            TextOne = "The faction " & FacName & " is pleased with you. As a token of appreciation you have been awarded the following Faction Stratagem:"
                            TextOne = TextOne & vbCrLf & vbCrLf & TempStratName
                            Helper_AddDetailedReport(DetailType.Faction, ID, TextOne, -1)
                        End If
                    End If
                End If

            End If
        Next

        ' Discontent pass: a human regime's faction with happiness below 50 triggers with (50 -
        ' happiness) percent. Every member then loses a rolled percentage of columns 20 and 19,
        ' and some jobs spread the loss further.
        For y = 0 To game.Data.StringListObj(FactionsDatabase).Length
            ID = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 0))
            i = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 1))
            z = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 2))
            TextGov1 = ""
            TextGov2 = ""

            If i > 0 Then
                TextGov1 = game.Data.StringListObj(TraitAdj).GetData(0, i, 6) 'Fact ideo1
            End If
            If z > 0 Then
                TextGov2 = game.Data.StringListObj(TraitAdj).GetData(0, i, 6) 'Fact ideo2
            End If

            EndChar = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 3))
            Dim FacName As String = game.Data.StringListObj(FactionsDatabase).Data(y, 4)
            EndIdeo = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 5)) 'Fac hap
            OwnerID = Val(game.Data.StringListObj(FactionsDatabase).Data(y, 6))
            If EndChar = CurrentTurnRegime Then
                If game.Data.RegimeObj(game.Data.Turn).AI = False And EndIdeo < 50 Then
                    PopSpecial = 50 - EndIdeo
                    If DrawMod.RandyNumber.Next(0, 100) < PopSpecial Then
                        ' One percentage from Helper_RollDice(10, 2) is applied to every member
                        ' and every affected zone or unit of this faction.
                        PopSpecial = Helper_RollDice(10, 2)
                        Dim TextOne As String = ""

                        For x = 0 To game.Data.StringListObj(CharTable).Length
                            PopSize = Val(game.Data.StringListObj(CharTable).Data(x, 0))
                            i = Val(game.Data.StringListObj(CharTable).Data(x, 5))  'STATUS
                            z = Val(game.Data.StringListObj(CharTable).Data(x, 6))  'Job
                            LeaderMaxLoopSize = Val(game.Data.StringListObj(CharTable).Data(x, 7))
                            EndZone = Val(game.Data.StringListObj(CharTable).Data(x, 13))   'Faction
                            Loop_Turn_Regime_PopSize = Val(game.Data.StringListObj(CharTable).Data(x, 20))   'Happiness
                            OwnerID = Val(game.Data.StringListObj(CharTable).Data(x, 19))   'Loyalty
                            If i = CurrentTurnRegime And EndZone = ID Then

                                ' Proportional cut. Example: 12 percent on happiness 60 gives
                                ' CInt(52.8) = 53.
                                Loop_Turn_Regime_PopSize = CInt(Loop_Turn_Regime_PopSize * ((100 - PopSpecial) / 100))
                                OwnerID = CInt(OwnerID * ((100 - PopSpecial) / 100))
                                game.Data.StringListObj(CharTable).Data(x, 20) = Loop_Turn_Regime_PopSize.ToString
                                game.Data.StringListObj(CharTable).Data(x, 19) = OwnerID.ToString

                                TextOne = TextOne & game.Data.StringListObj(CharTable).Data(x, 3) & " " & game.Data.StringListObj(CharTable).Data(x, 4) & " loses " & PopSpecial.ToString & "% of relation and loyalty." & vbCrLf

                                ' A member in job 10 with a positive column 7 also cuts the
                                ' popHapiness, workerHapiness and popLoyalty values stored for
                                ' that column-7 key in the trait table by the same percentage.
                                If z = 10 And LeaderMaxLoopSize > 0 Then
                                    OwnerID = Val(game.Data.StringListObj(FactionTraitLine).GetData2(0, LeaderMaxLoopSize, 1, "popHapiness", 2))
                                    OwnerID = CInt(OwnerID * ((100 - PopSpecial) / 100))
                                    game.Data.StringListObj(FactionTraitLine).SetData2(0, LeaderMaxLoopSize, 1, "popHapiness", 2, OwnerID, False)

                                    OwnerID = Val(game.Data.StringListObj(FactionTraitLine).GetData2(0, LeaderMaxLoopSize, 1, "workerHapiness", 2))
                                    OwnerID = CInt(OwnerID * ((100 - PopSpecial) / 100))
                                    game.Data.StringListObj(FactionTraitLine).SetData2(0, LeaderMaxLoopSize, 1, "workerHapiness", 2, OwnerID, False)

                                    OwnerID = Val(game.Data.StringListObj(FactionTraitLine).GetData2(0, LeaderMaxLoopSize, 1, "popLoyalty", 2))
                                    OwnerID = CInt(OwnerID * ((100 - PopSpecial) / 100))
                                    game.Data.StringListObj(FactionTraitLine).SetData2(0, LeaderMaxLoopSize, 1, "popLoyalty", 2, OwnerID, False)

                                    TextOne = TextOne & "Zone " & game.Data.StringListObj(StringListShortList).GetData(0, LeaderMaxLoopSize, 7) & " people lose " & PopSpecial.ToString & "% of happiness and loyalty." & vbCrLf
                                End If
                                ' For a member in job 3 or 4 with a positive column 7, morale is
                                ' cut on the current regime's units with PreDef -1 whose
                                ' historical ID matches column 7. Non-HQ units whose HQ's
                                ' historical ID matches are cut as well.
                                If (z = 3 Or z = 4) And LeaderMaxLoopSize > 0 Then
                                    EndZone = -1
                                    For u = 0 To game.Data.UnitCounter
                                        ' PopSize is reused here as the HQ index. This does not
                                        ' disturb the member loop, which reloads PopSize from the
                                        ' character row each iteration.
                                        If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = game.Data.Turn Then
                                            PopSize = game.Data.UnitObj(u).HQ
                                            Loop_Turn_Regime_PopSize = 0
                                            If PopSize > -1 Then
                                                If game.Data.UnitObj(u).IsHQ = False Then
                                                    If game.Data.UnitObj(PopSize).Historical > -1 Then
                                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(PopSize).Historical).ID = LeaderMaxLoopSize Then
                                                            Loop_Turn_Regime_PopSize = 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            If game.Data.UnitObj(u).Historical > -1 Then
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).ID = LeaderMaxLoopSize Then
                                                    Loop_Turn_Regime_PopSize = 1
                                                    EndZone = u
                                                End If

                                            End If

                                            If Loop_Turn_Regime_PopSize = 1 Then
                                                ExecUnitMorModifierPercentual(u, (PopSpecial * -1), -1, -1, "")

                                            End If
                                        End If
                                    Next

                                    ' The report names the last unit whose own historical ID
                                    ' matched; units hit only through their HQ are not named.
                                    If EndZone > -1 Then
                                        TextOne = TextOne & game.Data.UnitObj(EndZone).Name & " and subordinate units lose " & PopSpecial.ToString & "% of their morale." & vbCrLf
                                    End If

                                End If

                            End If
                        Next
                        If TextOne.Length > 0 Then
                            TextOne = "The faction " & FacName & " is unhappy with your rule. They are spreading discontent throughout their ranks." & vbCrLf & TextOne
                            Helper_AddDetailedReport(DetailType.Faction, ID, TextOne, -1)
                        End If
                    End If
                End If

            End If
        Next

        ' Faction profile drift toward the regime's profiles, repeated ten times on the first
        ' round so starting factions settle quickly.
        Dim RepeatCount As Integer = 1
        If game.Data.Round = 1 Then
            RepeatCount = 10
        End If

        For k = 1 To RepeatCount

            For n = 0 To game.Data.StringListObj(WideIntervals).Length
                i = Val(game.Data.StringListObj(WideIntervals).Data(n, 0))
                OwnerID = Val(game.Data.StringListObj(WideIntervals).Data(n, 1))
                ' Each WideIntervals row of the regime supplies a profile name from WideTable
                ' column 5. The two related names for it are looked up in LoyalTaxationTable as
                ' DirectionIdeo and OpposingIdeo.
                TextGov2 = game.Data.StringListObj(WideTable).GetData(0, OwnerID, 5)

                DirectionIdeo = game.Data.StringListObj(LoyalTaxationTable).GetData2(0, TextGov2, 2, 1, 1)
                OpposingIdeo = game.Data.StringListObj(LoyalTaxationTable).GetData2(1, TextGov2, 2, 1, 0)
                If i = CurrentTurnRegime And TextGov2.Length > 1 Then 'TextGov2 is the regime's profile name

                    Dim FacLeaderThatChanged As SimpleList = New SimpleList
                    Dim FacLeaderThatChangedBig As SimpleList = New SimpleList
                    Dim FacsThatChanged As SimpleList = New SimpleList
                    For m = 0 To game.Data.StringListObj(FactionsDatabase).Length
                        PopSize = Val(game.Data.StringListObj(FactionsDatabase).Data(m, 0))
                        TextGov1 = game.Data.StringListObj(FactionsDatabase).Data(m, 4).ToLower
                        EndChar = Val(game.Data.StringListObj(FactionsDatabase).Data(m, 3)) 'REGIME
                        EndIdeo = Val(game.Data.StringListObj(FactionsDatabase).Data(m, 5))  'Fac Hap
                        LeaderMaxLoopSize = Val(game.Data.StringListObj(FactionsDatabase).Data(m, 6))   'Leader char ID
                        Dim FoundIt As Boolean = False
                        Loop_Turn_Regime_PopSize = 0
                        Dim AntiTextConditional As Boolean = True
                        ' With politics, factions whose name contains "syndic" are left out of
                        ' drift toward the autocracy, meritocracy, enforcement and commerce
                        ' profiles.
                        If PoliticsEnabled = True Then
                            If InStr(TextGov1, "syndic") > 0 Then
                                If TextGov2 = "autocracy" Then AntiTextConditional = False
                                If TextGov2 = "meritocracy" Then AntiTextConditional = False
                                If TextGov2 = "enforcement" Then AntiTextConditional = False
                                If TextGov2 = "commerce" Then AntiTextConditional = False
                            End If
                        End If
                        If AntiTextConditional = True Then
                            If EndChar = CurrentTurnRegime Then
                                For y = 0 To game.Data.StringListObj(FactionIdeology).Length
                                    ID = Val(game.Data.StringListObj(FactionIdeology).Data(y, 0))
                                    If ID = PopSize Then
                                        TextGov1 = game.Data.StringListObj(FactionIdeology).Data(y, 1)  'profile of the Faction
                                        Loop_Turn_Regime_PopSize = Val(game.Data.StringListObj(FactionIdeology).Data(y, 2))   'profile level

                                        ' A faction holding the regime's profile at level 4 or
                                        ' more can strengthen it. A faction with no level-4 match
                                        ' to the profile or its two related names becomes a
                                        ' candidate to adopt it. A match at lower level does not
                                        ' count as found.
                                        If (LCase(TextGov1) = LCase(DirectionIdeo) Or LCase(TextGov1) = LCase(OpposingIdeo)) And Loop_Turn_Regime_PopSize >= 4 Then
                                            FacLeaderThatChanged.Add(PopSize, Loop_Turn_Regime_PopSize, 0, 0, 0, 0, 0, True, False)
                                            FoundIt = True
                                        ElseIf LCase(TextGov1) = LCase(TextGov2) And Loop_Turn_Regime_PopSize >= 4 Then
                                            FacLeaderThatChangedBig.Add(PopSize, Loop_Turn_Regime_PopSize, 0, 0, 0, 0, 0, True, False)
                                            FoundIt = True
                                        End If
                                    End If
                                Next
                                ' Each faction without a strong match gets weight 1, so the
                                ' adoption pick below is uniform among them.
                                If FoundIt = False Then
                                    FacsThatChanged.Add(PopSize, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next

                    If FacLeaderThatChangedBig.Counter > -1 Then
                        For y = 0 To FacLeaderThatChangedBig.Counter
                            PopSize = FacLeaderThatChangedBig.Id(y)
                            Loop_Turn_Regime_PopSize = FacLeaderThatChangedBig.Weight(y)
                            Dim SecondName = game.Data.StringListObj(FactionsDatabase).GetData(0, PopSize, 4)
                            ' Level 4 rises to 5 with 50 in 1000 (5 percent) and level 5 to 6 with
                            ' 10 in 1000 (1 percent). Reports are suppressed on round 1 so the
                            ' initial settling stays silent.
                            If Loop_Turn_Regime_PopSize = 4 And DrawMod.RandyNumber.Next(0, 1000) < 50 Then
                                Loop_Turn_Regime_PopSize = Loop_Turn_Regime_PopSize + 1
                                game.Data.StringListObj(FactionIdeology).SetData2(0, PopSize, 1, TextGov2, 2, Loop_Turn_Regime_PopSize, True)
                                Dim DescriptionFacIdeo = "The faction " & SecondName & " increased its ideology further towards '" & TextGov2 & "' profile. Now at ++ level."
                                If game.Data.Round > 1 Then
                                    Helper_AddDetailedReport(DetailType.Faction, PopSize, DescriptionFacIdeo, -1)
                                End If
                            ElseIf Loop_Turn_Regime_PopSize = 5 And DrawMod.RandyNumber.Next(0, 1000) < 10 Then
                                Loop_Turn_Regime_PopSize = Loop_Turn_Regime_PopSize + 1
                                game.Data.StringListObj(FactionIdeology).SetData2(0, PopSize, 1, TextGov2, 2, Loop_Turn_Regime_PopSize, True)
                                Dim DescriptionFacIdeo = "The faction " & SecondName & " increased its ideology further towards '" & TextGov2 & "' profile. Now at +++ level."
                                If game.Data.Round > 1 Then
                                    Helper_AddDetailedReport(DetailType.Faction, PopSize, DescriptionFacIdeo, -1)
                                End If
                            End If
                        Next
                    End If

                    ' At most one faction per regime profile per repeat can adopt it, chosen at
                    ' random and succeeding with 100 in 1000 (10 percent), entering at level 4.
                    If FacsThatChanged.Counter > -1 Then
                        PopSize = FacsThatChanged.GetRandomIdbasedOnWeight()
                        Dim SecondName = game.Data.StringListObj(FactionsDatabase).GetData(0, PopSize, 4)
                        If DrawMod.RandyNumber.Next(0, 1000) < 100 Then
                            Loop_Turn_Regime_PopSize = 4
                            game.Data.StringListObj(FactionIdeology).SetData2(0, PopSize, 1, TextGov2, 2, Loop_Turn_Regime_PopSize, True)
                            Dim DescriptionFacIdeo = "The faction " & SecondName & " adopted '" & TextGov2 & "' into its ideology. Now at + level."
                            If game.Data.Round > 1 Then
                                Helper_AddDetailedReport(DetailType.Faction, PopSize, DescriptionFacIdeo, -1)
                            End If
                        End If
                    End If
                End If

            Next

        Next

        'LEADER Ideology changes to become more like the faction's

        RepeatCount = 1
        ' Member profile adaptation toward the faction: one pass normally, ten on round 1, and
        ' twenty on round 1 for an AI regime.
        If game.Data.Round = 1 Then
            RepeatCount = 10
        End If

        If game.Data.Round = 1 And game.Data.RegimeObj(game.Data.Turn).AI = True Then
            RepeatCount = 20
        End If

        Dim ScanCounter As Boolean
        Dim RepeatScan As Integer

        For k = 1 To RepeatCount
            For x = 0 To game.Data.StringListObj(FactionsDatabase).Length
                PopSize = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 0))
                EndChar = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 3))
                OwnerID = Val(game.Data.StringListObj(FactionsDatabase).Data(x, 6))

                If EndChar = CurrentTurnRegime Then
                    Dim FacName = game.Data.StringListObj(FactionsDatabase).GetData(0, PopSize, 4)

                    For y = 0 To game.Data.StringListObj(CharTable).Length

                        ID = Val(game.Data.StringListObj(CharTable).Data(y, 0))
                        ScanCounter = False
                        ' A leader installed in a new faction this turn gets ten scans instead of
                        ' one, but only when RepeatCount is 1, that is, outside round 1.
                        If SpecialEventList.FindNr(ID, -1, -1, -1, -1, -1) > -1 And RepeatCount = 1 Then
                            ScanCounter = True
                        End If

                        RepeatScan = 1
                        If ScanCounter = True Then
                            RepeatScan = 10
                        End If

                        For s = 1 To RepeatScan

                            TextGov1 = game.Data.StringListObj(CharTable).Data(y, 3)
                            TextGov2 = game.Data.StringListObj(CharTable).Data(y, 4)
                            OwnerID = Val(game.Data.StringListObj(CharTable).Data(y, 5))
                            EndChar = Val(game.Data.StringListObj(CharTable).Data(y, 13))
                            z = Val(game.Data.StringListObj(CharTable).Data(y, 46))
                            PopSpecial = Val(game.Data.StringListObj(CharTable).Data(y, 47))

                            ' TextGov1 and TextGov2 now hold the character's names from columns 3
                            ' and 4 for the reports. Column 46 (z) and column 47 (PopSpecial) feed
                            ' the rolls below.
                            If OwnerID = CurrentTurnRegime And EndChar = PopSize Then 'Found a member

                                ' Walks the character's own profile rows backwards because a
                                ' weakened profile can drop below level 4 and be removed with
                                ' RemoveRow(u).
                                For u = game.Data.StringListObj(FacIdeology).Length To 0 Step -1
                                    i = Val(game.Data.StringListObj(FacIdeology).Data(u, 0))
                                    If i = ID Then
                                        TextGov = game.Data.StringListObj(FacIdeology).Data(u, 1)
                                        ProfileLevel = Val(game.Data.StringListObj(FacIdeology).Data(u, 2))

                                        DirectionIdeo = game.Data.StringListObj(LoyalTaxationTable).GetData2(0, TextGov, 2, 1, 1)
                                        OpposingIdeo = game.Data.StringListObj(LoyalTaxationTable).GetData2(1, TextGov, 2, 1, 0)

                                        EndZone = Val(game.Data.StringListObj(FactionIdeology).GetData2(0, PopSize, 1, TextGov, 2)) 'Faction same ideo level
                                        OwnerID = Val(game.Data.StringListObj(FactionIdeology).GetData2(0, PopSize, 1, DirectionIdeo, 2))
                                        i = Val(game.Data.StringListObj(FactionIdeology).GetData2(0, PopSize, 1, OpposingIdeo, 2))

                                        ' A character profile below level 4 ignores the faction's
                                        ' related profiles and can only be strengthened by a
                                        ' faction holding the same profile.
                                        If ProfileLevel < 4 Then OwnerID = 0
                                        If ProfileLevel < 4 Then i = 0

                                        If (OwnerID >= 4 Or i >= 4) And ProfileLevel >= 4 Then

                                            ' Weakening chance per mille starts at 200. It is
                                            ' quartered to 50 when the smaller of the faction's
                                            ' two related levels is 4 or 5. When the faction lacks
                                            ' one of them, Min is 0 and the base stays 200.
                                            Loop_Turn_Regime_PopSize = 200
                                            If Math.Min(OwnerID, i) = 4 Then Loop_Turn_Regime_PopSize = CInt(Loop_Turn_Regime_PopSize / 4)
                                            If Math.Min(OwnerID, i) = 5 Then Loop_Turn_Regime_PopSize = CInt(Loop_Turn_Regime_PopSize / 4)

                                            ' Column 47 shifts the per-mille chance by 200 *
                                            ' (value - 50) / 50. Example: 75 adds 100, while
                                            ' values under 50 lower it and can push it to zero or
                                            ' below.
                                            If PopSpecial > 0 Then Loop_Turn_Regime_PopSize = Loop_Turn_Regime_PopSize + CInt(200 * (PopSpecial - 50) / 50)

                                            ' Three rolls must all pass: below column 47 in
                                            ' percent, above column 46 in percent, then below the
                                            ' per-mille value. A profile that falls below level 4
                                            ' is removed; otherwise it is rewritten one level
                                            ' lower.
                                            If DrawMod.RandyNumber.Next(0, 100) < PopSpecial Then

                                                If DrawMod.RandyNumber.Next(0, 100) > z Then
                                                    If DrawMod.RandyNumber.Next(0, 1000) < Loop_Turn_Regime_PopSize Then
                                                        ProfileLevel = ProfileLevel - 1
                                                        If ProfileLevel < 4 Then
                                                            game.Data.StringListObj(FacIdeology).RemoveRow(u)
                                                            ReportText = TextGov1 & " " & TextGov2 & " adapted to " & FacName & ". Profile '" & TextGov & "' has been removed."
                                                            AddLeaderLog(ID, "Lost Profile '" & TextGov & "'.")
                                                        Else
                                                            game.Data.StringListObj(FacIdeology).SetData2(0, ID, 1, TextGov, 2, ProfileLevel, False)
                                                            TextBlockOne = "+"
                                                            If ProfileLevel = 5 Then
                                                                TextBlockOne = "++"
                                                            End If
                                                            ReportText = TextGov1 & " " & TextGov2 & " adapted to " & FacName & ". Leader profile '" & TextGov & "' has diminished and is now at " & TextBlockOne & " level."
                                                            AddLeaderLog(ID, "Profile '" & TextGov & "' diminished to " & TextBlockOne)
                                                        End If
                                                        If game.Data.Round > 1 Then
                                                            Helper_AddDetailedReport(DetailType.Faction, PopSize, ReportText, -1)
                                                        End If
                                                    End If

                                                End If
                                            End If

                                        ElseIf EndZone >= 1 And ProfileLevel < 6 Then
                                            ' Strengthening applies when the faction holds the
                                            ' same profile at any level and the character is below
                                            ' level 6. Lower character levels start with higher
                                            ' per-mille chances: 400, 300, 200, 100, 50 for levels
                                            ' 1 to 5.
                                            Loop_Turn_Regime_PopSize = 200
                                            If ProfileLevel = 1 Then Loop_Turn_Regime_PopSize = 400
                                            If ProfileLevel = 2 Then Loop_Turn_Regime_PopSize = 300
                                            If ProfileLevel = 3 Then Loop_Turn_Regime_PopSize = 200
                                            If ProfileLevel = 4 Then Loop_Turn_Regime_PopSize = 100
                                            If ProfileLevel = 5 Then Loop_Turn_Regime_PopSize = 50

                                            ' A faction level of 4 quarters the chance and 5
                                            ' halves it. Example: character level 2 with faction
                                            ' level 5 gives 300 / 2 = 150. Column 47 at 60 then
                                            ' adds 40, for 190 per mille before the two percentage
                                            ' rolls.
                                            If EndZone = 4 Then Loop_Turn_Regime_PopSize = CInt(Loop_Turn_Regime_PopSize / 4)
                                            If EndZone = 5 Then Loop_Turn_Regime_PopSize = CInt(Loop_Turn_Regime_PopSize / 2)

                                            If PopSpecial > 0 Then Loop_Turn_Regime_PopSize = Loop_Turn_Regime_PopSize + CInt(200 * (PopSpecial - 50) / 50)

                                            If DrawMod.RandyNumber.Next(0, 100) > z Then
                                                If DrawMod.RandyNumber.Next(0, 100) < PopSpecial Then
                                                    If DrawMod.RandyNumber.Next(0, 1000) < Loop_Turn_Regime_PopSize Then
                                                        ProfileLevel = ProfileLevel + 1
                                                        game.Data.StringListObj(FacIdeology).SetData2(0, ID, 1, TextGov, 2, ProfileLevel, False)
                                                        TextBlockOne = "---"
                                                        If ProfileLevel = 2 Then TextBlockOne = "--"
                                                        If ProfileLevel = 3 Then TextBlockOne = "-"
                                                        If ProfileLevel = 4 Then TextBlockOne = "+"
                                                        If ProfileLevel = 5 Then TextBlockOne = "++"
                                                        If ProfileLevel = 6 Then TextBlockOne = "+++"
                                                        ReportText = TextGov1 & " " & TextGov2 & " adapted to " & FacName & ". Leader profile '" & TextGov & "' has increased and is now at " & TextBlockOne & " level."
                                                        AddLeaderLog(ID, "Profile '" & TextGov & "' increased to " & TextBlockOne)
                                                        If game.Data.Round > 1 Then
                                                            Helper_AddDetailedReport(DetailType.Faction, PopSize, ReportText, -1)
                                                        End If

                                                    End If

                                                End If
                                            End If

                                        End If
                                    End If
                                Next

                                ' Collects the faction's profiles that the character does not hold
                                ' yet (level below 1), weighted by the faction's level for that
                                ' profile.
                                Dim LeaderProfileCandidates As SimpleStringList = New SimpleStringList
                                For u = 0 To game.Data.StringListObj(FactionIdeology).Length 'faction profiles the character does not have yet
                                    i = Val(game.Data.StringListObj(FactionIdeology).Data(u, 0))
                                    If i = PopSize Then
                                        If CInt(Val(game.Data.StringListObj(FacIdeology).GetData2(0, ID, 1, game.Data.StringListObj(FactionIdeology).Data(u, 1), 2))) < 1 Then
                                            LeaderProfileCandidates.Add(game.Data.StringListObj(FactionIdeology).Data(u, 1), CInt(Val(game.Data.StringListObj(FactionIdeology).Data(u, 2))), 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                Next

                                ' Each missing profile is rolled separately and enters at level 4.
                                ' The base is 200 per mille, lowered to 50 for a faction level of
                                ' 4 and to 100 for 5, with no column-47 adjustment here.
                                For u = 0 To LeaderProfileCandidates.Counter 'add new leader profiles at + strength
                                    LeaderProfileCandidates.ReverseSort()
                                    TextGov = LeaderProfileCandidates.Id(u)
                                    ProfileLevel = LeaderProfileCandidates.Weight(u)
                                    EndZone = 200
                                    If ProfileLevel = 4 Then EndZone = CInt(EndZone / 4)
                                    If ProfileLevel = 5 Then EndZone = CInt(EndZone / 2)

                                    ' The same two percentage gates as strengthening apply: above
                                    ' column 46, then below column 47, before the per-mille roll.
                                    If DrawMod.RandyNumber.Next(0, 100) > z Then
                                        If DrawMod.RandyNumber.Next(0, 100) < PopSpecial Then
                                            If DrawMod.RandyNumber.Next(0, 1000) < EndZone Then

                                                game.Data.StringListObj(FacIdeology).SetData2(0, ID, 1, TextGov, 2, 4, True)
                                                ReportText = TextGov1 & " " & TextGov2 & " adapted to " & FacName & ". Leader profile '" & TextGov & "' has increased and is now at + level."
                                                AddLeaderLog(ID, "Profile '" & TextGov & "' + acquired.")
                                                If game.Data.Round > 1 Then
                                                    Helper_AddDetailedReport(DetailType.Faction, PopSize, ReportText, -1)
                                                End If

                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        Next
                    Next

                End If
            Next
        Next

    End Sub

End Class
