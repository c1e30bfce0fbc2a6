' Builds a once-per-turn popup in which an allied faction asks the current regime to take on one
' of its candidates as a leader. It scores every faction row whose column 3 names this regime by
' counting the regime's leader rows tied to that faction, minus penalties for clergy minimums and
' slave counts. It then picks one faction through a threshold rule, with a clergy override, and
' lays out the intro, body, two buttons and extro top to bottom, with a running height counter. If
' no faction qualifies, nothing is drawn.
Imports System.Math

Partial Public Class EventRelatedClass

#Region "Hardcoded Stories"

    Public Sub ExecHardcodedStory_Faction_Job(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim CharacterName As String
        Dim CharacterClass As String

        Dim i As Integer
        Dim NewsItem As New SimpleList
        Dim Data As String
        Dim FamilyId As Integer

        Dim GeneratorFileName As String = "SE_Data"

        Dim SE_Leader As Integer
        Dim SE_MemberLeader As Integer

        Dim SE_E_Leader As Integer

        ' The regime id of the current turn is the key compared against the faction and leader
        ' tables below.
        FamilyId = game.Data.RegimeObj(game.Data.Turn).id

        ' Each table index is resolved through CheckStringlistID with the generator name and a
        ' fixed number, and then mapped to a live list index.
        Dim E_Faction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 191, 0, 0))
        Dim E_FactionLy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 196, 0, 0))
        Dim E_CharExt As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 123, 0, 0))
        Dim E_HistEntSt As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 289, 0, 0))
        Dim E_Character As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 144, 0, 0))
        Dim E_History As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 184, 0, 0))
        Dim E_Location As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 188, 0, 0))
        Dim E_FacRel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 200, 0, 0))
        Dim E_ChaRel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 202, 0, 0))
        Dim E_Clergy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 387, 0, 0))
        Dim E_Dynasty As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 397, 0, 0))
        Dim E_Vessels As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 398, 0, 0))
        Dim E_Slaves As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 388, 0, 0))
        Dim E_Job As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(GeneratorFileName, 210, 0, 0))


        Dim Candidates As New SimpleList

        Dim CandidateCount As Integer = 0
        Dim IsLeader As Integer
        Dim LeaderOfFaction As Integer
        Dim FactionOfLeader As Integer
        Dim StoryFaction As Integer
        Dim HasJobClergy As Integer
        Dim HasJobDynasty As Integer
        Dim HasJobVessels As Integer
        Dim HasJobSlaves As Integer

        ' The seed is the product of game id, round and turn plus one, so the same turn always
        ' rolls the same faction weights.
        Dim rnd As New System.Random(CInt((CLng(game.Data.GameID) * game.Data.Round * (game.Data.Turn + 1)) Mod Integer.MaxValue))

        Dim MaxFactionID As Integer = -1
        Dim MaxFactionSort As Integer = 0

        ' The loop runs from 0 to Length inclusive over the faction relation rows, and only rows
        ' whose column 3 equals this regime are scored.
        For i = 0 To game.Data.StringListObj(E_FacRel).Length

            HasJobDynasty = 0 'False

            HasJobVessels = 0 'False

            StoryFaction = Val(game.Data.StringListObj(E_FacRel).Data(i, 0))
            SE_Leader = Val(game.Data.StringListObj(E_FacRel).Data(i, 3))

            SE_MemberLeader = Val(game.Data.StringListObj(E_FacRel).Data(i, 11))

            If SE_Leader = FamilyId Then
                ' The count is reset for each matching row and depends only on FamilyId, so every
                ' matching row yields the same value, and the last one carries into the selection
                ' step.
                CandidateCount = 0

                ' In each leader row for this regime, column 6 set to 1 marks a leader and column
                ' 13 names its faction. A leader in this faction raises HasJobDynasty, and any row
                ' in this faction raises HasJobVessels.
                For a = 0 To game.Data.StringListObj(E_FactionLy).Length
                    LeaderOfFaction = Val(game.Data.StringListObj(E_FactionLy).Data(a, 5))

                    If LeaderOfFaction = FamilyId Then
                        IsLeader = Val(game.Data.StringListObj(E_FactionLy).Data(a, 6))

                        FactionOfLeader = Val(game.Data.StringListObj(E_FactionLy).Data(a, 13))

                        If IsLeader = 1 Then
                            CandidateCount += 1
                            If FactionOfLeader = StoryFaction Then
                                HasJobDynasty += 1
                            End If
                        End If

                        If FactionOfLeader = StoryFaction Then
                            HasJobVessels += 1
                        End If
                    End If
                Next

                ' hat job
                HasJobClergy = 0
                ' Columns 16 and 17 are read only when Width reaches those values; narrower tables
                ' leave both flags at 0.
                If game.Data.StringListObj(E_FacRel).Width >= 16 Then
                    HasJobClergy = Val(game.Data.StringListObj(E_FacRel).Data(i, 16))
                End If
                HasJobSlaves = 0
                If game.Data.StringListObj(E_FacRel).Width >= 17 Then
                    HasJobSlaves = Val(game.Data.StringListObj(E_FacRel).Data(i, 17))
                End If

                If HasJobClergy > 0 Then
                    SE_E_Leader = republicaObj.GetMinimumLeadersForDynasty(StoryFaction, True) ' check how many leaders needed
                    ' Across all clergy-flagged factions, the one with the largest positive
                    ' minimum is kept, and it overrides the normal pick later.
                    If SE_E_Leader > 0 And SE_E_Leader > MaxFactionSort Then
                        MaxFactionID = StoryFaction ' we use MaxFactionSort to store the max number of leaders
                        MaxFactionSort = SE_E_Leader
                    End If

                    ' The shortfall against the minimum is a penalty. With a minimum of 3 and 1
                    ' linked row, HasJobDynasty drops by 2.
                    If SE_E_Leader > HasJobVessels Then
                        HasJobDynasty -= SE_E_Leader - HasJobVessels
                    End If
                End If

                If HasJobSlaves > 0 Then
                    HasJobDynasty -= HasJobSlaves
                End If

                ' The score multiplied by a seeded roll from 3 to 9 goes in as the second
                ' argument. The unscaled score is passed third and is read back as Data1.
                Candidates.Add(StoryFaction, HasJobDynasty * rnd.Next(3, 10), HasJobDynasty, 0, 0, 0, 0, True, False)

            End If
        Next

        Candidates.Sort()

        Dim CandidateFactionId As Integer = -1

        ' A Counter of -1 means no faction matched, so the threshold loop is skipped.
        If Candidates.Counter > -1 Then
            For i = 0 To Candidates.Counter
                ' The threshold divides CandidateCount by the entry count plus one. With 6 leaders
                ' and 2 entries, Floor(6/3) is 2. Together with the second branch, the first entry
                ' whose Data1 is below the larger of that threshold and 2 is taken.
                If Candidates.Data1(i) < CInt(Floor(CandidateCount / (Candidates.Counter + 2))) Then
                    CandidateFactionId = Candidates.Id(i)
                    Exit For

                ElseIf Candidates.Data1(i) < 2 Then
                    CandidateFactionId = Candidates.Id(i)
                    Exit For

                End If
            Next
        End If

        ' The clergy pick wins over the threshold pick whenever one was recorded.
        If MaxFactionID > -1 Then
            CandidateFactionId = MaxFactionID
        End If

        ' With no pick, the sub returns before anything is added to the popup.
        If CandidateFactionId = -1 Then
            Exit Sub
        End If

        Dim Head, Body, PopupHeader, OptionYes As String

        ' The ally name and class come from columns 4 and 10 of the chosen faction's relation
        ' data.
        Dim AllyName As String = game.Data.StringListObj(E_FacRel).GetData(0, CandidateFactionId, 4)
        Dim AllyClass As String = game.Data.StringListObj(E_FacRel).GetData(0, CandidateFactionId, 10)

        Head = AllyName + " demands"
        OptionYes = "you hire their candidate"

        Body = "The " + AllyClass + " Faction would appreciate it if you would agree to take a candidate of ours into your service."

        ' Column 6 gives the presenting character. A value of -1 falls back to a character fetched
        ' for this regime through Helper_GetCharacterId.
        SE_Leader = Val(game.Data.StringListObj(E_FacRel).GetData(0, CandidateFactionId, 6))

        If SE_Leader = -1 Then
            SE_Leader = Helper_GetCharacterId(FamilyId, 8, -1, 0, -1)
        End If

        Dim MissionName As String
        Data = game.Data.StringListObj(E_FactionLy).GetData(0, SE_Leader, 2)
        CharacterName = game.Data.StringListObj(E_FactionLy).GetData(0, SE_Leader, 3)
        MissionName = game.Data.StringListObj(E_FactionLy).GetData(0, SE_Leader, 4)

        CharacterClass = Helper_GetCharacterJobTitle(SE_Leader, False, False)

        ' The popup is cleared first. The hidden story, character, faction and instance values are
        ' stored with it, to travel with the button choice.
        IO_AddClear()
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("CHARID", SE_Leader)
        IO_AddHidden("FACTIONID", CandidateFactionId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        PopupHeader = Head + " that " + OptionYes

        ' Helper_TextIntro returns a vertical offset, and i then carries the running y position
        ' for each element below it.
        i = Helper_TextIntro(PopupHeader, 4, SE_Leader, 0)

        i += 30
        Data = CharacterName + " " + MissionName

        PopupHeader = "Sir," + vbCrLf + vbCrLf
        PopupHeader += Body

        i += IO_AddTextAndReturnHeight(PopupHeader, 0, i, 800, IO_ColNr.Black, IO_FontNr.Regular)

        ' Both buttons point at this one library event.
        Dim bX As Integer = CheckGetEventByLib("SE_Present", 517, 0, 0) ' "SE_Present"

        i += 20

        SE_E_Leader = 0
        OptionYes = "Accept this demand and gain a Leader"
        ' Both buttons send the key "ACCEPT". Only the value tells them apart: 1 for accept and 0
        ' for refuse.
        IO_AddButton("Accept", 0, i, 300, "ACCEPT", 1, SE_E_Leader, OptionYes, bX, 0)
        i += 40

        SE_E_Leader = 0
        OptionYes = "Refuse this demand and take an immediate Faction Relation penalty."
        IO_AddButton("Refuse", 0, i, 300, "ACCEPT", 0, SE_E_Leader, OptionYes, bX, 0)
        i += 40

        ' The closing text goes below the last button, at the final accumulated offset.
        PopupHeader = Helper_TextExtro(4, SE_Leader)

        IO_AddText(PopupHeader, 0, i, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

#End Region

End Class
