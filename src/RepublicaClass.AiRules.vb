' Runs one AI regime's turn of political-system logic, working on shared string lists rather than
' on fields. It first settles which system the regime wants and rolls a favourite system. It may
' then raise one of three system levels (syndic, feudal, fanatic), drift the matching democracy,
' meritocracy or autocracy index, and re-tag resistance factions. Next it scores uprising, coup,
' palace and upheaval options into a weighted list and runs at most one, reports a changed system
' to human regimes that can see it, grants regime feats and grows historical-unit variables. Each
' step rereads values that the helpers it calls may have rewritten, so the order of calls matters,
' and three Exit Sub statements can skip everything after the level switches.
Option Strict Off
Option Explicit On

Imports System
Imports System.Math
Imports System.Drawing
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Diagnostics
Imports SharpDX.Direct2D1
Imports WindowsApplication1.WinGlobal
Imports WindowsApplication1.DrawMod


Partial Public Class RepublicaClass

#Region "Event - Politics"

    Public Sub aiRules()
        ' Works on the regime whose turn it is. game.Data.Turn indexes RegimeObj, while WhoID, its
        ' id, is the key used in every string list lookup below.
        Dim WhoID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim LawData As String = "SE_Data"

        Dim PoliticsData As String = "SE_Politics"
        ' Each list is found from the LawData tag and a number through CheckStringlistID, then
        ' turned into an index into game.Data.StringListObj that all later reads and writes use.
        Dim AIDataID As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(LawData, 210, 0, 0))
        Dim RelationDataID As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(LawData, 200, 0, 0))
        Dim MovesDataID As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(LawData, 306, 0, 0))
        Dim MILORRelationDataID As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(LawData, 143, 0, 0))

        Dim IsSyndic As Boolean
        Dim IsFeudal As Boolean
        Dim IsFanatic As Boolean
        '=========================================
        ' Make sure AiDual decides what system it wants.
        '=========================================
        If game.Data.StringListObj(MILORRelationDataID).Width >= 13 Then
            ' Check if AI sees individual who wants to switch
            Dim TList As New SimpleList
            ' Column 13 of this regime's row holds the system it wants; the Width check above
            ' keeps this read inside the list, and -1 marks a want not yet chosen.
            Dim WantID As Integer = CInt(Val(game.Data.StringListObj(MILORRelationDataID).GetData(0, WhoID, 13)))

            ' Scans every relation row whose column 3 is this regime. Column 0 is the AI faction,
            ' column 11 its base score and column 12 the system it is in.
            For t2 As Integer = 0 To game.Data.StringListObj(RelationDataID).Length
                Dim t3 As Integer
                'check if this AI sees faction as enemy
                t3 = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 3)))
                If t3 = WhoID Then
                    'get the ID of AI
                    Dim AiID As Integer
                    Dim StateSys As Integer
                    Dim PoliSever As Integer
                    AiID = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 0)))
                    'is the AI in the same state?
                    StateSys = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 12)))
                    PoliSever = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 11)))

                    Dim Points As Integer
                    Points = PoliSever

                    ' Points is column 11 plus 1000 when the faction's system matches WantID. For
                    ' example, 40 with a match scores 1040, above any unmatched row scoring under
                    ' 1000.
                    If StateSys = WantID Then
                        Points = Points + 1000
                    End If


                    'now create list for the enemies of the faction,
                    'sort its by their liking level
                    TList.Add(AiID, Points, 0, 0, 0, 0, 0, True, False)


                End If


            Next t2
            ' The code then treats entry 0 as the highest-scored faction.
            TList.ReverseSort()
            ' This only fills an empty want. It needs WantID of -1 and at least one faction, since
            ' Counter is -1 for an empty list. Because WantID is -1 here, no row got the +1000
            ' bonus, so the pick rests on column 11 alone. The chosen faction's column 12 system
            ' is written to the regime's column 13.
            If WantID = -1 And TList.Counter > -1 Then
                'the faction doesnt have a state sys ID yet, but the AI wants it to be one
                'now we know which AI wants it to be
                'but we need to give it to the likeest AI
                Dim B As Integer
                B = TList.ID(0)
                Dim C As Integer
                C = CInt(Val(game.Data.StringListObj(RelationDataID).GetData(0, B, 12)))
                game.Data.StringListObj(MILORRelationDataID).SetData(0, WhoID, 13, C, False)

            End If

        End If



        ' RandMove1 and mRand4 are seeded only from the game id and WhoID, so they repeat the same
        ' sequence every time this runs for this regime. The favourite system rolled below
        ' therefore stays the same from round to round as long as the same draws happen.
        Dim RandMove1 As New Random(game.Data.GameID * 9 * WhoID)

        Dim mRand4 As New Random(CInt(game.Data.GameID / 100) * 129 * (WhoID + 5))

        ' SetDSSrelatedStuff is called here, after the level switches and after the revolution
        ' pick, each time followed by fresh reads of AIDataID, since the values it leaves there
        ' feed the logic that follows.
        SetDSSrelatedStuff(True, True)

        Dim WantSys As Integer
        ' Read after the first block, so it includes a want just assigned there.
        WantSys = CInt(Val(game.Data.StringListObj(MILORRelationDataID).GetData(0, WhoID, 13)))
        If WhoID = 9 Then
            WantSys = WantSys
        End If

        Dim SupportlistID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(LawData, 388, 0, 0))


        Dim RegimeWantSys As Integer
        Dim LikeCommon As Integer
        Dim LikeFeudal As Integer
        ' Looks for SupportlistID rows with WhoID in column 0 and 11, 28 or 29 in column 1, the
        ' same layout new regime feats are added with at the end. A result above -1 counts as
        ' found, and the three flags are independent, so a regime can have several at once.
        RegimeWantSys = CInt(Val(game.Data.StringListObj(SupportlistID).FindRow2(1, 11, 0, WhoID)))
        LikeCommon = CInt(Val(game.Data.StringListObj(SupportlistID).FindRow2(1, 28, 0, WhoID)))
        LikeFeudal = CInt(Val(game.Data.StringListObj(SupportlistID).FindRow2(1, 29, 0, WhoID)))
        If RegimeWantSys > -1 Then
            IsSyndic = True
        End If
        If LikeCommon > -1 Then
            IsFeudal = True
        End If
        If LikeFeudal > -1 Then
            IsFanatic = True
        End If

        ' The regime's column 2 value keys a row in MovesDataID whose column 1 is a level. Level 4
        ' sets IsOligarchy, which blocks all three level switches and every uprising, coup and
        ' palace candidate, though upheavals stay possible.
        Dim FacMilORInteger As Integer = CInt(Val(game.Data.StringListObj(MILORRelationDataID).GetData(0, WhoID, 2)))
        Dim MilOrLevel As Integer = CInt(Val(game.Data.StringListObj(MovesDataID).GetData(0, FacMilORInteger, 1)))
        Dim IsOligarchy As Boolean = False
        If MilOrLevel = 4 Then
            IsOligarchy = True
        End If
        '====================================
        '  Syndic level and Incompetent
        '====================================

        Dim DSScompulevel As Integer
        ' Each DSS value is one key in AIDataID's per-regime rows: WhoID in column 0, the key in
        ' column 1 and the value in column 2. Val turns an empty or non-numeric value into 0.
        DSScompulevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "compuLevel", 2)))
        Dim DSSfeudalLevel As Integer
        DSSfeudalLevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "feudalLevel", 2)))
        Dim DSScurrentSystem As Integer
        DSScurrentSystem = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystem", 2)))
        Dim DSScurrentSystemRounds As Integer
        DSScurrentSystemRounds = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystemRounds", 2)))
        Dim DSScurrentSystemLevel As Integer
        DSScurrentSystemLevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystemLevel", 2)))
        Dim DSScooldownScandal As Integer
        DSScooldownScandal = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "cooldownScandal", 2)))
        Dim DSScooldownCasusBeli As Integer
        DSScooldownCasusBeli = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "cooldownCasusBeli", 2)))
        Dim DSScooldownFakePlot As Integer
        DSScooldownFakePlot = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "cooldownFakePlot", 2)))

        Dim DSSfanaticLevel As Integer
        DSSfanaticLevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "fanaticLevel", 2)))

        Dim DSSvirtuslevel As Integer
        DSSvirtuslevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "virtus", 2)))
        Dim DSStyrannyScore As Integer = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "tyrannyScore", 2)))
        Dim DSSoligarchyScore As Integer = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "oligarchyScore", 2)))

        If IsFeudal Then

            WantSys = WantSys
        End If

        '====================================
        '  Switch to Political System
        '====================================
        Dim FavoriteSysAi As Integer = 0
        ' A roll of 33 to 99, about two thirds of the time, sets a favourite; otherwise it stays
        ' 0, which leaves all three level paths open. The second roll picks 1, 3, 4, 6, 7 or 9 in
        ' bands of eleven or twelve values, so 50 gives 7, while 67 to 99 follows the current
        ' system instead.
        If mRand4.Next(0, 100) >= 33 Then
            Dim SysRoll As Integer = mRand4.Next(0, 100)
            If SysRoll <= 11 Then
                FavoriteSysAi = 1
            ElseIf SysRoll <= 22 Then
                FavoriteSysAi = 3
            ElseIf SysRoll <= 33 Then
                FavoriteSysAi = 4
            ElseIf SysRoll <= 44 Then
                FavoriteSysAi = 6
            ElseIf SysRoll <= 55 Then
                FavoriteSysAi = 7
            ElseIf SysRoll <= 66 Then
                FavoriteSysAi = 9
            Else
                ' 2 folds into 1, 5 into 4 and 8 into 7; a current system outside 1 to 9 leaves
                ' the favourite at 0.
                If DSScurrentSystem >= 1 And DSScurrentSystem <= 2 Then FavoriteSysAi = 1
                If DSScurrentSystem = 3 Then FavoriteSysAi = 3
                If DSScurrentSystem >= 4 And DSScurrentSystem <= 5 Then FavoriteSysAi = 4
                If DSScurrentSystem = 6 Then FavoriteSysAi = 6
                If DSScurrentSystem >= 7 And DSScurrentSystem <= 8 Then FavoriteSysAi = 7
                If DSScurrentSystem = 9 Then FavoriteSysAi = 9
            End If
        End If

        ' Logs only on round 1 and every tenth round, and only when the DC2AIObj logger exists.
        If game.Data.Round Mod 10 = 0 Or game.Data.Round = 1 Then
            Dim FavString As String
            FavString = TGame.EventRelatedObj.republicaObj.Helper_GetSystemName2(FavoriteSysAi)
            If IsNothing(game.DC2AIObj) = False Then
                game.DC2AIObj.AppendLog("politicalSystems", "FAVORITE _____ Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] ..... Favorite Political Sys = " & FavString)
            End If
        End If


        RunHardcodedLaws(True)

        Dim SwitchBecauseHighLevel As Boolean = False
        '------------
        Dim SyndicFacID As Integer
        SyndicFacID = Helper_FindFacThatCanBecomeSyndic(WhoID)

        ' Needs a favourite of 0 or 3. The feudal and fanatic paths below require 0 or 6 and 0 or
        ' 9 the same way, so a set favourite allows at most one of the three paths, while no
        ' favourite lets every flagged path run.
        If IsSyndic And Not IsOligarchy And (FavoriteSysAi = 0 Or FavoriteSysAi = 3) Then
            ' A positive id from Helper_FindFacThatCanBecomeSyndic is transformed right away;
            ' otherwise the existing syndic faction, if any, decides on a level switch.
            If SyndicFacID > 0 Then
                Helper_TransformIntoSyndicFaction(SyndicFacID, False)
            Else
                SyndicFacID = Helper_GetSyndicFactionID(WhoID)
                If SyndicFacID > 0 Then
                    Dim SwitchSyndic As Boolean = False
                    ' A WantSys of 32 at compulevel below 1 always switches. Otherwise a virtus
                    ' below a random threshold switches; at compulevel 2 that threshold is drawn
                    ' from 200 to 579. Failing both, a favourite of 3 or any compulevel above 0
                    ' leaves the whole method, skipping tagging, revolutions, reporting, feats and
                    ' unit growth this turn.
                    If WantSys = 32 And DSScompulevel < 1 Then
                        SwitchSyndic = True
                    ElseIf DSSvirtuslevel < RandMove1.Next(200, 500 + DSScompulevel * 40) Then
                        SwitchSyndic = True
                    ElseIf FavoriteSysAi = 3 Or DSScompulevel > 0 Then
                        Exit Sub
                    End If
                    If SwitchSyndic Then

                        SyndicLevelEvent(WhoID, True)
                        ' Setting this suppresses every revolution and upheaval check and the
                        ' final pick for the rest of this turn.
                        SwitchBecauseHighLevel = True
                        If IsNothing(game.DC2AIObj) = False Then
                            game.DC2AIObj.AppendLog("politicalSystems", "Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] ///////////////////// => SYNDIC LEVEL EVENT !!!")
                        End If

                    End If
                End If
            End If

            Dim DemocraticIndex As Integer
            DemocraticIndex = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "democracy", 2)))
            ' Democracy drifts toward 60 plus 10 per compulevel by at most 1 a turn. With
            ' compulevel 2 the target is 80; at 75 the gap of 5 gives a 5 in 10 chance to step to
            ' 76, and a gap of 10 or more always steps.
            Dim DIndex As Integer = 60 + DSScompulevel * 10
            If DemocraticIndex < DIndex Then
                If RandyNumber.Next(0, 10) < DIndex - DemocraticIndex Then
                    DemocraticIndex = DemocraticIndex + 1
                    game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "democracy", 2, DemocraticIndex, False)
                End If
            End If
        End If

        If IsFeudal And Not IsOligarchy And (FavoriteSysAi = 0 Or FavoriteSysAi = 6) Then

            Dim SwitchFeudal As Boolean = False
            ' Same pattern as the syndic path, using WantSys 53, feudalLevel and a threshold from
            ' 300 up to 599 plus 25 per level; its Exit Sub likewise ends the whole method.
            If WantSys = 53 And DSSfeudalLevel < 1 Then
                SwitchFeudal = True
            ElseIf DSSvirtuslevel < RandMove1.Next(300, 600 + DSSfeudalLevel * 25) Then
                SwitchFeudal = True
            ElseIf FavoriteSysAi = 6 Or DSSfeudalLevel > 0 Then
                Exit Sub
            End If
            If SwitchFeudal Then

                FeudalLevelEvent(WhoID, True)
                SwitchBecauseHighLevel = True
                If IsNothing(game.DC2AIObj) = False Then
                    game.DC2AIObj.AppendLog("politicalSystems", "Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] //////////////////////// => FEUDAL LEVEL EVENT !!!")
                End If

            End If

            '  ''Constantly make all faction permitted for every regime in ai mode
            Dim PermittedList As New SimpleList
            Dim DataFacId As Integer
            ' Clears column 16 of this regime's factions to 0 while feudalLevel is below 1, before
            ' Feudal_BasicRules runs. The resistance pass below reads column 16 to decide the 52
            ' tag.
            For x As Integer = 0 To game.Data.StringListObj(RelationDataID).Length

                DataFacId = CInt(Val(game.Data.StringListObj(RelationDataID).Data(x, 3)))
                If DataFacId = WhoID Then
                    Dim TrueID As Integer
                    TrueID = CInt(Val(game.Data.StringListObj(RelationDataID).Data(x, 0)))
                    Dim MeritPoints As Integer = CInt(Val(game.Data.StringListObj(RelationDataID).Data(x, 16)))
                    If MeritPoints > 0 And DSSfeudalLevel < 1 Then
                        game.Data.StringListObj(RelationDataID).Data(x, 16) = "0"
                    End If
                End If
            Next x
            Feudal_BasicRules(WhoID, True)
            Dim MeritocraticIndex As Integer
            MeritocraticIndex = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "meritocracy", 2)))
            ' Meritocracy drifts the same way toward 60 plus 10 per feudalLevel.
            Dim MIndex As Integer = 60 + DSSfeudalLevel * 10
            If MeritocraticIndex < MIndex Then
                If RandyNumber.Next(0, 10) < MIndex - MeritocraticIndex Then
                    MeritocraticIndex = MeritocraticIndex + 1
                    game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "meritocracy", 2, MeritocraticIndex, False)
                End If
            End If
        End If

        '"************************************************************
        '    Fanatic Level 
        '"************************************************************
        If IsFanatic And Not IsOligarchy And (FavoriteSysAi = 0 Or FavoriteSysAi = 9) Then

            Dim SwitchFanatical As Boolean = False
            ' Same pattern again, using WantSys 22, fanaticLevel and a threshold from 200 up to
            ' 499 plus 50 per level; its Exit Sub also ends the whole method.
            If WantSys = 22 And DSSfanaticLevel < 1 Then
                SwitchFanatical = True
            ElseIf DSSvirtuslevel < RandMove1.Next(200, 500 + DSSfanaticLevel * 50) Then
                SwitchFanatical = True
            ElseIf FavoriteSysAi = 9 Or DSSfanaticLevel > 0 Then
                Exit Sub
            End If
            If SwitchFanatical Then
                FanaticalLevelEvent(WhoID, True)
                SwitchBecauseHighLevel = True
                If IsNothing(game.DC2AIObj) = False Then
                    game.DC2AIObj.AppendLog("politicalSystems", "Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] => FANATICAL LEVEL EVENT !!!")
                End If

            End If

            Dim AutocraticIndex As Integer
            AutocraticIndex = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "autocracy", 2)))
            ' Autocracy drifts the same way toward 60 plus 10 per fanaticLevel.
            Dim AIndex As Integer = 60 + DSSfanaticLevel * 10
            If AutocraticIndex < AIndex Then
                If RandyNumber.Next(0, 10) < AIndex - AutocraticIndex Then
                    AutocraticIndex = AutocraticIndex + 1
                    game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "autocracy", 2, AutocraticIndex, False)
                End If
            End If
        End If


        '""""""""""""""""""""""""""""""""""""""""""""""""
        '    1 favoritigchecks  for factions organization
        '    Resistance may be switching to a preferred political sys if its 
        '    level is higher ..
        '===================================================

        Dim ResistFacId As Integer
        Dim HighIsteemID As Integer = -1
        Dim HighIsteemValue As Integer = 0

        ' First pass over this regime's factions. With IsFeudal, a positive column 16 tags column
        ' 12 as 52. A faction already at 52 without it returns to its stored oldFacAiId value when
        ' that is positive and not 52. Only when IsFeudal is false does IsFanatic record the
        ' faction with the highest positive column 17, and ties keep the earlier row.
        For t2 As Integer = 0 To game.Data.StringListObj(RelationDataID).Length
            If CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 3))) = WhoID Then

                ResistFacId = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 0)))
                FacMilORInteger = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 12)))
                Dim OldFacOrGov As Integer
                OldFacOrGov = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "oldFacAiId" & ResistFacId.ToString, 2)))

                If IsFeudal Then

                    Dim SyndicIsteem As Integer = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 16)))

                    If SyndicIsteem > 0 Then
                        If FacMilORInteger <> 52 Then
                            FacMilORInteger = 52
                        End If
                    ElseIf FacMilORInteger = 52 And OldFacOrGov > 0 Then
                        If OldFacOrGov <> 52 Then
                            FacMilORInteger = OldFacOrGov ' Return the fac to what is was before
                        End If
                    End If
                ElseIf IsFanatic Then
                    Dim Isteem As Integer = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 17)))
                    If Isteem > 0 Then
                        If Isteem > HighIsteemValue Then
                            HighIsteemValue = Isteem
                            HighIsteemID = ResistFacId
                        End If
                    End If
                End If

                ' Written back as text for every matched row, changed or not.
                game.Data.StringListObj(RelationDataID).Data(t2, 12) = FacMilORInteger.ToString
            End If
        Next t2

        '"'1. check BEFORE DUAL, if the REvolting fac is not the AI, if its there fac disposition is higher then the other factions
        '"'She needs to switch to a more liked state//
        '-------------------------------------------------------------------------------
        For t2 As Integer = 0 To game.Data.StringListObj(RelationDataID).Length
            ' A second pass is needed because the top column 17 faction is known only after the
            ' first. The recorded faction is tagged 22, and any other faction at 22 returns to its
            ' stored value when positive and not 22. If IsFeudal was also true, HighIsteemID
            ' stayed -1, so this pass only reverts.
            If CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 3))) = WhoID Then

                ResistFacId = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 0)))
                FacMilORInteger = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 12)))
                Dim OldFacOrGov As Integer
                OldFacOrGov = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "oldFacAiId" & ResistFacId.ToString, 2)))

                If IsFanatic Then
                    Dim Isteem As Integer = CInt(Val(game.Data.StringListObj(RelationDataID).Data(t2, 17)))
                    If Isteem >= HighIsteemValue And HighIsteemID = ResistFacId Then
                        If FacMilORInteger <> 22 Then
                            FacMilORInteger = 22
                        End If
                    ElseIf FacMilORInteger = 22 And OldFacOrGov > 0 Then
                        If OldFacOrGov <> 22 Then
                            FacMilORInteger = OldFacOrGov
                        End If
                    End If
                End If

                game.Data.StringListObj(RelationDataID).Data(t2, 12) = FacMilORInteger.ToString

            End If
        Next t2

        '=============================================================================
        SetDSSrelatedStuff(True, False)
        ' Rereads the DSS values, which the level events and SetDSSrelatedStuff may have changed.
        ' The three cooldowns are not reread and keep their earlier values.
        DSScompulevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "compuLevel", 2)))
        DSSfeudalLevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "feudalLevel", 2)))
        DSScurrentSystem = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystem", 2)))
        DSScurrentSystemRounds = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystemRounds", 2)))
        DSScurrentSystemLevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystemLevel", 2)))
        DSSfanaticLevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "fanaticLevel", 2)))
        DSSvirtuslevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "virtus", 2)))
        DSStyrannyScore = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "tyrannyScore", 2)))
        DSSoligarchyScore = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "oligarchyScore", 2)))
        Dim UprisingPDL As Integer
        Dim CoupOPL As Integer
        Dim PalaceBDL As Integer

        ' Each event is called with True, False, False, and the key read right after it
        ' (uprisingPDL, coupOPL, palaceBDL) becomes a candidate weight, so each call must come
        ' before its read.
        Call PopularUprisingEvent(WhoID, True, False, False)
        UprisingPDL = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "uprisingPDL", 2)))
        Call MilitaryCoupEvent(WhoID, True, False, False)
        CoupOPL = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "coupOPL", 2)))
        Call PalaceRevolutionEvent(WhoID, True, False, False)
        PalaceBDL = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "palaceBDL", 2)))
        Dim CoupStuff As New SimpleList
        Dim MilStuff As Integer = 0

        ' MilStuff grows with rounds spent in the current system and shrinks as virtus rises.
        ' Virtus 250 after 10 rounds gives 160, while virtus 700 or more gives 0; it is added to
        ' the favoured option's weight.
        If DSSvirtuslevel < 200 Then
            MilStuff = DSScurrentSystemRounds * 32
        ElseIf DSSvirtuslevel < 300 Then
            MilStuff = DSScurrentSystemRounds * 16
        ElseIf DSSvirtuslevel < 400 Then
            MilStuff = DSScurrentSystemRounds * 8
        ElseIf DSSvirtuslevel < 500 Then
            MilStuff = DSScurrentSystemRounds * 4
        ElseIf DSSvirtuslevel < 600 Then
            MilStuff = DSScurrentSystemRounds * 4
        ElseIf DSSvirtuslevel < 700 Then
            MilStuff = DSScurrentSystemRounds * 2
        End If
        ' Ids are 1 uprising, 2 coup and 3 palace revolution, matching the dispatch below. Each
        ' branch adds two of them, and a favourite in its direction adds MilStuff to one and
        ' halves the other. For example, IsSyndic with favourite 4 gives palace PalaceBDL +
        ' MilStuff and coup CoupOPL / 2. In this ElseIf chain a failed random test falls through
        ' to the next branch, and a regime with no flags reaches the uprising and palace branches.
        If Not IsOligarchy Then
            If IsSyndic And FavoriteSysAi <> 1 And FavoriteSysAi <> 3 Then
                If FavoriteSysAi = 4 Or FavoriteSysAi = 6 Then
                    CoupStuff.Add(3, PalaceBDL + MilStuff, 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(2, CInt(CoupOPL / 2), 0, 0, 0, 0, 0, True, False)

                ElseIf FavoriteSysAi = 7 Or FavoriteSysAi = 9 Then
                    CoupStuff.Add(3, CInt(PalaceBDL / 2), 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(2, CoupOPL + MilStuff, 0, 0, 0, 0, 0, True, False)

                Else
                    CoupStuff.Add(3, PalaceBDL, 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(2, CoupOPL, 0, 0, 0, 0, 0, True, False)
                End If
            ElseIf IsSyndic And DSSvirtuslevel < RandyNumber.Next(0, 250) Then
                CoupStuff.Add(3, PalaceBDL, 0, 0, 0, 0, 0, True, False)
                CoupStuff.Add(2, CoupOPL, 0, 0, 0, 0, 0, True, False)
            ElseIf IsFeudal And FavoriteSysAi <> 4 And FavoriteSysAi <> 6 Then
                If FavoriteSysAi = 1 Or FavoriteSysAi = 3 Then
                    CoupStuff.Add(2, CInt(CoupOPL / 2), 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(1, UprisingPDL + MilStuff, 0, 0, 0, 0, 0, True, False)
                ElseIf FavoriteSysAi = 7 Or FavoriteSysAi = 9 Then
                    CoupStuff.Add(2, CoupOPL + MilStuff, 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(1, CInt(UprisingPDL / 2), 0, 0, 0, 0, 0, True, False)
                Else
                    CoupStuff.Add(2, CoupOPL, 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(1, UprisingPDL, 0, 0, 0, 0, 0, True, False)
                End If
            ElseIf IsFeudal And DSSvirtuslevel < RandyNumber.Next(0, 250) Then
                CoupStuff.Add(2, CoupOPL, 0, 0, 0, 0, 0, True, False)
                CoupStuff.Add(1, UprisingPDL, 0, 0, 0, 0, 0, True, False)
            ElseIf Not FavoriteSysAi = 7 And Not FavoriteSysAi = 9 Then

                If FavoriteSysAi = 4 Or FavoriteSysAi = 6 Then
                    CoupStuff.Add(1, CInt(UprisingPDL / 2), 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(3, PalaceBDL + MilStuff, 0, 0, 0, 0, 0, True, False)

                ElseIf FavoriteSysAi = 1 Or FavoriteSysAi = 3 Then
                    CoupStuff.Add(1, UprisingPDL + MilStuff, 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(3, CInt(PalaceBDL / 2), 0, 0, 0, 0, 0, True, False)
                Else
                    CoupStuff.Add(1, UprisingPDL, 0, 0, 0, 0, 0, True, False)
                    CoupStuff.Add(3, PalaceBDL, 0, 0, 0, 0, 0, True, False)
                End If
            ElseIf DSSvirtuslevel < RandyNumber.Next(0, 250) Then
                CoupStuff.Add(1, UprisingPDL, 0, 0, 0, 0, 0, True, False)
                CoupStuff.Add(3, PalaceBDL, 0, 0, 0, 0, 0, True, False)
            End If
        End If
        ' The checks below read index 0 as the strongest candidate, so the list is resorted after
        ' every addition.
        CoupStuff.ReverseSortHighSpeed(False)


        ' RandMove2's seed includes the round, so its draws change each round. RandMove's seed
        ' uses only the game id and the turn index.
        Dim RandMove As New Random(game.Data.GameID * game.Data.Turn)
        Dim RandMove2 As New Random(game.Data.GameID * (33 + game.Data.Round + game.Data.Turn))

        ' TempVirtusLev is the virtus ceiling for any pick. It is 400 to 749 normally and 550 to
        ' 749 for an oligarchy; with SuperAdminRights it gets 150 more, capped at 750.
        Dim TempVirtusLev As Integer = RandMove2.Next(400, 750)
        If IsOligarchy Then TempVirtusLev = RandMove2.Next(550, 750) '  Oligarchs respond better to disaster in country, they are the smartest

        If game.SuperAdminRights Then
            TempVirtusLev += 150
            TempVirtusLev = Min(TempVirtusLev, 750)
        End If

        Dim BestPickid As Integer = 0

        Dim Level As Integer
        ' check for upheaval  before checking for Revolutions
        '====================================
        '1. Syndic Level Update events
        '====================================
        If IsSyndic And Not SwitchBecauseHighLevel Then
            ' Level is how low virtus must be to add the landslide upheaval. It is 600 with no
            ' favourite, 750 for favourite 1, 500 for 3 and 200 for any other, so favouring
            ' another system makes it rare.
            Level = 600
            If FavoriteSysAi <> 0 Then
                If FavoriteSysAi = 1 Then
                    Level = 750
                ElseIf FavoriteSysAi = 3 Then
                    Level = 500
                Else
                    Level = 200
                End If
            End If

            ' Needs compulevel 0 or below and a round at least cooldownScandal plus 40 to 58. A 33
            ' in 100 roll with virtus under Level then adds id 4 at weight 900 to 1099. VB's And
            ' does not short-circuit, so the random draws here happen even when the level test
            ' fails.
            If DSScompulevel <= 0 And (DSScooldownScandal + 40 + RandMove.Next(0, 10) + RandMove2.Next(0, 10)) <= game.Data.Round Then
                If RandMove.Next(0, 100) < 33 And DSSvirtuslevel < Level Then '  syndic level is bad to constantly prosecute actions and risk, only if there is really no good options

                    CoupStuff.Add(4, 800 + RandMove2.Next(100, 300), 0, 0, 0, 0, 0, True, False)
                    CoupStuff.ReverseSortHighSpeed(False)
                End If
            End If
            CoupStuff.ReverseSortHighSpeed(False)
            Dim TrialNumber As Integer
            ' A candidate is picked when its weight exceeds 1000 - TrialNumber. With compulevel 0,
            ' virtus 400 and 10 rounds, (1000 - 400) / 2 = 300, plus 30 gives 330, so the weight
            ' must exceed 670. Each compulevel adds 75, lowering the bar.
            TrialNumber = CInt(((DSScompulevel * 150) + 1000 - DSSvirtuslevel) / 2)
            TrialNumber = TrialNumber + (DSScurrentSystemRounds * 3)
            If DSSvirtuslevel < TempVirtusLev _
            And CoupStuff.Counter > -1 _
            Then '--------Democratic levels improve the chance of a better result after a UPHEAVAL
                If (1000 - TrialNumber) < CoupStuff.Weight(0) Then '-----------  more likely to DO A REVOLUTION
                    ' The feudal and fanatic checks below may overwrite this after adding their
                    ' own upheaval to the same list, so the last passing check decides.
                    BestPickid = CoupStuff.Id(0)
                End If
            End If
        End If
        '**************************************************************************
        '   2. Feudal Level Revolutions
        '**************************************************************************
        If IsFeudal And Not SwitchBecauseHighLevel Then
            ' Mirrors the syndic check with favourite 4 at 750 and 6 at 500, cooldownFakePlot as
            ' the gate and id 5 for the purge.
            Level = 600
            If FavoriteSysAi <> 0 Then
                If FavoriteSysAi = 4 Then
                    Level = 750
                ElseIf FavoriteSysAi = 6 Then
                    Level = 500
                Else
                    Level = 200
                End If
            End If

            If DSSfeudalLevel <= 0 And (DSScooldownFakePlot + 40 + RandMove.Next(0, 10) + RandMove2.Next(0, 10)) <= game.Data.Round Then

                If RandMove.Next(0, 100) < 33 And DSSvirtuslevel < Level Then '  feudal level is bad to constantly prosecute actions and risk, only if there is really no good options
                    CoupStuff.Add(5, 800 + RandMove2.Next(100, 300), 0, 0, 0, 0, 0, True, False)
                    CoupStuff.ReverseSortHighSpeed(False)
                End If

            End If

            CoupStuff.ReverseSortHighSpeed(False)
            Dim TrialNumber As Integer
            ' Same bar as above, with feudalLevel in place of compulevel.
            TrialNumber = CInt(((DSSfeudalLevel * 150) + 1000 - DSSvirtuslevel) / 2)
            TrialNumber = TrialNumber + (DSScurrentSystemRounds * 3)
            If DSSvirtuslevel < TempVirtusLev _
            And CoupStuff.Counter > -1 _
            Then '--------Democratic levels improve the chance of a better result after a UPHEAVAL
                If (1000 - TrialNumber) < CoupStuff.Weight(0) Then '-----------  more likely to DO A REVOLUTION
                    BestPickid = CoupStuff.Id(0)
                End If
            End If
        End If

        '********************************************************************************
        '  3. Fanatic Revolutions
        '********************************************************************************
        If IsFanatic And Not SwitchBecauseHighLevel Then
            ' Mirrors the syndic check with favourite 7 at 750 and 9 at 500, cooldownCasusBeli as
            ' the gate and id 6 for the crusade.
            Level = 600
            If FavoriteSysAi <> 0 Then
                If FavoriteSysAi = 7 Then
                    Level = 750
                ElseIf FavoriteSysAi = 9 Then
                    Level = 500
                Else
                    Level = 200
                End If
            End If

            If DSSfanaticLevel <= 0 And (DSScooldownCasusBeli + 40 + RandMove.Next(0, 10) + RandMove2.Next(0, 10)) <= game.Data.Round Then
                If RandMove.Next(0, 100) < 33 And DSSvirtuslevel < Level Then '  fanatic level is bad to constantly prosecute actions and risk, only if there is really no good options
                    CoupStuff.Add(6, 800 + RandMove2.Next(100, 300), 0, 0, 0, 0, 0, True, False)
                    CoupStuff.ReverseSortHighSpeed(False)
                End If
            End If
            CoupStuff.ReverseSortHighSpeed(False)
            Dim TrialNumber As Integer
            ' Same bar as above, with fanaticLevel in place of compulevel.
            TrialNumber = CInt(((DSSfanaticLevel * 150) + 1000 - DSSvirtuslevel) / 2)
            TrialNumber = TrialNumber + (DSScurrentSystemRounds * 3)
            If DSSvirtuslevel < TempVirtusLev _
            And CoupStuff.Counter > -1 _
            Then
                If (1000 - TrialNumber) < CoupStuff.Weight(0) Then
                    BestPickid = CoupStuff.Id(0)
                End If
            End If
        End If
        ' Runs at most one pick, and none if a level switch happened this turn. Ids 1 to 3 call
        ' their event in acting mode (False, True, True) and log whether it returned True.
        If BestPickid > 0 And Not SwitchBecauseHighLevel Then
            Dim Report As String
            Report = ""
            If BestPickid = 1 Then
                Dim TrueUprisingEvent As Boolean
                TrueUprisingEvent = PopularUprisingEvent(WhoID, False, True, True)
                Report = "///-> Popular Uprising Check"
                If TrueUprisingEvent Then
                    Report = "//////////////////////--->  Popular Uprising REVOLUTION"
                End If
            ElseIf BestPickid = 2 Then

                Dim TrueMilitatyCoupEvent As Boolean = MilitaryCoupEvent(WhoID, False, True, True)
                Report = "///-> Military Coup Check"
                If TrueMilitatyCoupEvent Then
                    Report = "//////////////////////--->  Military Coup REVOLUTION"
                End If
            ElseIf BestPickid = 3 Then

                Dim TruePalaceRevoltEvent As Boolean = PalaceRevolutionEvent(WhoID, False, True, True)
                Report = "///-> Palace Revolution Check"
                If TruePalaceRevoltEvent Then
                    Report = "//////////////////////--->  Palace Revolution REVOLUTION"
                End If
            ElseIf BestPickid = 4 Then '' landslide UPheaval
                ' Ids 4 to 6 store the round under landslide, purge or crusade, run the upheaval,
                ' then restart the cooldown that gates their own check above.
                game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "landslide", 2, game.Data.Round, True)
                UpheavalEvent_Landslide(WhoID)
                game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "cooldownScandal", 2, game.Data.Round, True)
                Report = "//////////////////////---> Landslide UPHEAVAL"
            ElseIf BestPickid = 5 Then

                game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "purge", 2, game.Data.Round, True)
                UpheavalEvent_Purge(WhoID, True)
                game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "cooldownFakePlot", 2, game.Data.Round, True)
                ' An oligarchy's purge cooldown is stored 20 rounds back, never below 0, so its
                ' next window opens sooner; a purge in round 50 stores 30.
                If IsOligarchy Then game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "cooldownFakePlot", 2, Math.Max(0, game.Data.Round - 20), True)

                Report = "//////////////////////---> Purge UPHEAVAL"
            ElseIf BestPickid = 6 Then

                game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "crusade", 2, game.Data.Round, True)
                UpheavalEvent_Crusade(WhoID)
                game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "cooldownCasusBeli", 2, game.Data.Round, True)
                Report = "//////////////////////---> Crusade UPHEAVAL"
            End If

            If Report.Length > 1 Then
                If IsNothing(game.DC2AIObj) = False Then
                    game.DC2AIObj.AppendLog("politicalSystems", "Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] => " & Report)
                End If
            End If
        End If

        ' Refreshed again after any pick, so CurrentSystem below reflects this turn's events.
        SetDSSrelatedStuff(True, False)
        Dim CurrentSystem As Integer
        CurrentSystem = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystem", 2)))
        Dim LastVidcom As Integer
        LastVidcom = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystemLastVidcom", 2)))
        Dim ReportStr As String = ""
        Dim GovType As String = ""
        ' currentSystemLastVidcom holds the system seen last time. 0 means it was never set, so it
        ' is initialised without a report; any later difference is reported once and the stored
        ' value catches up.
        If LastVidcom = 0 Then
            LastVidcom = CurrentSystem
        Else
            If Not CurrentSystem = LastVidcom Then
                LastVidcom = CurrentSystem
                GovType = Helper_GetSystemName(WhoID)
                ReportStr = game.Data.RegimeObj(game.Data.Turn).Name & "'s Political System has changed to: '" & GovType & "'."
                ''------------------------------------------------------
                ''---------- Inform Others
                Dim WhoReportID As Integer
                Dim FacIDAI As Integer
                ' Notifies each non-AI regime from index 2 upward whose recon toward this regime
                ' is 3 or more, or all of them under SuperAdminRights. 2000 + CurrentSystem is
                ' passed as the report's last argument.
                For x2 As Integer = 2 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(x2).AI = False Then
                        WhoReportID = game.Data.RegimeObj(x2).id
                        FacIDAI = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(LawData, 275, 0, 0))

                        Dim BorderLev As Integer
                        BorderLev = CInt(Val(game.Data.StringListObj(FacIDAI).GetData3(0, WhoReportID, 1, WhoID, 2, "recon", 3)))
                        If BorderLev >= 3 Or game.SuperAdminRights Then
                            'report to ai that the fac is now under this system
                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.ForeignAffairs, WhoID, ReportStr, WhoReportID, 2000 + CurrentSystem)
                        End If
                    End If
                Next x2
            End If
        End If
        game.Data.StringListObj(AIDataID).SetData2(0, WhoID, 1, "currentSystemLastVidcom", 2, LastVidcom, True)
        Dim CurrentSystemLevel As Integer
        CurrentSystemLevel = CInt(Val(game.Data.StringListObj(AIDataID).GetData2(0, WhoID, 1, "currentSystemLevel", 2)))

        '==========================================
        ' NEW IDEA BUILD STUFF
        '==========================================
        Dim DspsListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
        Dim MinGov As Integer
        Dim MilGov As Integer
        MinGov = CInt(Val(game.Data.StringListObj(DspsListID).GetData(0, 42, 2))) '-----------average of all   unit Charcteristic belonging to that unit faction Flag
        MilGov = CInt(Val(game.Data.StringListObj(DspsListID).GetData(0, 80, 2))) '-----------average of all   unit Charcteristic belonging to that unit faction Flag
        ' A MilGov of -1 is filled from MinGov and saved; MinGov values of 0, 20 and 30 tune the
        ' chances below.
        If MilGov = -1 Then
            MilGov = MinGov
            game.Data.StringListObj(DspsListID).SetData(0, 80, 2, MilGov, True)
        End If

        Dim FanaticHardId As Integer

        ' Each level from 1 to CurrentSystemLevel has feat id 500 + 10 × system + level, so system
        ' 4 at level 3 checks 541, 542 and 543. A feat not yet held is granted by adding a (WhoID,
        ' feat id) row to SupportlistID. The chance is 10 percent, or 5, 15 or 20 for MinGov 0, 20
        ' or 30, doubled for levels below the current one.
        For x As Integer = 1 To CurrentSystemLevel
            FanaticHardId = 500 + (CurrentSystem * 10) + x
            If game.EventRelatedObj.CheckHardHasRegimeFeat(WhoID, FanaticHardId) < 1 Then
                Dim TrialChance As Integer = 10
                If MinGov = 0 Then TrialChance = 5
                If MinGov = 20 Then TrialChance = 15
                If MinGov = 30 Then TrialChance = 20
                If x < CurrentSystemLevel Then TrialChance = TrialChance * 2
                If RandyNumber.Next(0, 100) < TrialChance Then '------- average is 10% for minimal choice, else average of 2-3
                    game.Data.StringListObj(SupportlistID).AddRowWithData(WhoID.ToString, FanaticHardId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    If IsNothing(game.DC2AIObj) = False Then
                        game.DC2AIObj.AppendLog("politicalSystems", "Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] => ___________________________________ Gains Regime Feat ID #" & FanaticHardId.ToString)
                    End If
                End If
            End If
        Next x
        ' Unit growth runs only with MinGov above 0 and after round 1.
        If MinGov > 0 And game.Data.Round > 1 Then

            Dim szArray As New SimpleList
            Dim CountUnits As Integer = 0

            For x As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(x).PreDef = -1 And game.Data.UnitObj(x).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(x).IsHQ = False Then
                        CountUnits = CountUnits + 1
                    End If
                End If
            Next
            ' Per-mille chance per unit: 1000 / (units + 1), raised for MinGov 20 or 30, divided
            ' by 9, 7, 5 or 4 by system level, plus 5. With 19 non-HQ units, MinGov 20 and level
            ' 3: 50 × 1.5 = 75, then 75 / 5 = 15, then 15 + 5 = 20, a 2% roll per unit.
            Dim BaseTrialChance As Integer = CInt(1000 * (1 / (CountUnits + 1)))
            If MinGov = 20 Then BaseTrialChance = CInt(BaseTrialChance * 1.5)
            If MinGov = 30 Then BaseTrialChance = BaseTrialChance * 2
            If CurrentSystemLevel = 0 Then
                BaseTrialChance = CInt(BaseTrialChance / 9)
            ElseIf CurrentSystemLevel >= 5 Then
                BaseTrialChance = CInt(BaseTrialChance / 4)
            ElseIf CurrentSystemLevel >= 3 Then
                BaseTrialChance = CInt(BaseTrialChance / 5)
            Else
                BaseTrialChance = CInt(BaseTrialChance / 7)
            End If
            BaseTrialChance = BaseTrialChance + 5 '---------average is 10% within 10 rounds..not really 10...if 0level, its higher, if higher level its less
            Dim VarListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 402, 0, 0))
            ' Systems 1 to 9 each add a weighted set of variable ids built as 1, system digit,
            ' slot, such as 131 and 132. System 3 also halves the chance, system 7 weights 171
            ' higher at MinGov 20 or more, and any other system leaves the set empty, skipping
            ' growth.
            If CurrentSystem = 1 Then
                szArray.Add(111, 5, 0, 0, 0, 0, 0, True, False)
                szArray.Add(112, 10, 0, 0, 0, 0, 0, True, False)
                szArray.Add(113, 100, 0, 0, 0, 0, 0, True, False)
            End If
            If CurrentSystem = 2 Then

                szArray.Add(121, 5, 0, 0, 0, 0, 0, True, False)
                szArray.Add(122, 10, 0, 0, 0, 0, 0, True, False)
                szArray.Add(123, 100, 0, 0, 0, 0, 0, True, False)
            End If
            If CurrentSystem = 3 Then
                szArray.Add(131, 5, 0, 0, 0, 0, 0, True, False)
                szArray.Add(132, 50, 0, 0, 0, 0, 0, True, False)
                BaseTrialChance = CInt(BaseTrialChance / 2) '-----------average is 10% for minimal choice, else average of 3
            End If
            If CurrentSystem = 4 Then
                szArray.Add(141, 50, 0, 0, 0, 0, 0, True, False)
                szArray.Add(142, 50, 0, 0, 0, 0, 0, True, False)
            End If
            If CurrentSystem = 5 Then
                szArray.Add(151, 50, 0, 0, 0, 0, 0, True, False)
                szArray.Add(152, 100, 0, 0, 0, 0, 0, True, False)
            End If
            If CurrentSystem = 6 Then
                szArray.Add(161, 100, 0, 0, 0, 0, 0, True, False)
                szArray.Add(162, 15, 0, 0, 0, 0, 0, True, False)
                szArray.Add(163, 5, 0, 0, 0, 0, 0, True, False)
                szArray.Add(164, 100, 0, 0, 0, 0, 0, True, False)
            End If
            If CurrentSystem = 7 Then
                If MinGov >= 20 Then
                    szArray.Add(171, 20, 0, 0, 0, 0, 0, True, False)
                Else
                    szArray.Add(171, 5, 0, 0, 0, 0, 0, True, False)
                End If
                szArray.Add(172, 70, 0, 0, 0, 0, 0, True, False)
                szArray.Add(173, 70, 0, 0, 0, 0, 0, True, False)
            End If
            If CurrentSystem = 8 Then
                szArray.Add(181, 15, 0, 0, 0, 0, 0, True, False)
                szArray.Add(182, 25, 0, 0, 0, 0, 0, True, False)
                szArray.Add(183, 80, 0, 0, 0, 0, 0, True, False)
            End If
            If CurrentSystem = 9 Then
                szArray.Add(191, 10, 0, 0, 0, 0, 0, True, False)
                szArray.Add(192, 50, 0, 0, 0, 0, 0, True, False)
                szArray.Add(193, 100, 0, 0, 0, 0, 0, True, False)
            End If
            If szArray.Counter > -1 Then
                Dim UnitStr As Integer
                Dim UnitVariableFlag As Integer
                For UnitStr = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(UnitStr).PreDef = -1 And game.Data.UnitObj(UnitStr).Regime = game.Data.Turn Then
                        If UnitStr = 53 Then
                            UnitStr = UnitStr
                        End If
                        If game.Data.UnitObj(UnitStr).IsHQ = False Then '------ HQ never mutate
                            ' Only this regime's non-predefined, non-HQ units reach here, and
                            ' growth below also needs a historical record.
                            Dim HisID As Integer = game.Data.UnitObj(UnitStr).Historical

                            Dim VarValue As Integer
                            Dim FA As Integer = 0
                            ' FA sums the unit's historical variables at each flag in VarListId
                            ' shifted by 100, and is 0 without a record. HisHaveSFPoins sums the
                            ' Qty of its SF entries, and growth needs more SF points than FA.
                            For x2 As Integer = 0 To game.Data.StringListObj(VarListId).Length
                                UnitVariableFlag = CInt(Val(game.Data.StringListObj(VarListId).Data(x2, 0)))
                                VarValue = 0
                                If HisID > -1 Then VarValue = game.Data.HistoricalUnitObj(HisID).GiveHisVarValue(UnitVariableFlag + 100)
                                FA = FA + VarValue
                            Next x2


                            Dim HisHaveSFPoins As Integer = 0
                            Dim SFFlag As Integer

                            For x5 As Integer = 0 To game.Data.UnitObj(UnitStr).SFCount
                                SFFlag = game.Data.UnitObj(UnitStr).SFList(x5)
                                HisHaveSFPoins = HisHaveSFPoins + game.Data.SFObj(SFFlag).Qty
                            Next x5

                            If HisID > -1 Then
                                If HisHaveSFPoins > FA Then
                                    ' UnitVariableFlag is reused, first for the 0 to 999 roll and
                                    ' then for the chosen variable's value.
                                    UnitVariableFlag = RandyNumber.Next(0, 1000)
                                    If game.Data.Round > 0 And UnitVariableFlag < BaseTrialChance Then

                                        ' Picks one id from szArray using the weights added above.
                                        Dim Rndd As Integer = szArray.GetRandomIdbasedOnWeight
                                        UnitVariableFlag = game.Data.HistoricalUnitObj(HisID).GiveHisVarValue(100 + Rndd)
                                        ' A variable rises by 1 only while (value + 1) × 10 stays
                                        ' within twice the SF points, which caps it at a fifth of
                                        ' them. With 30 SF points, 5 becomes 6, but 6 stays since
                                        ' 70 > 60.
                                        If (UnitVariableFlag + 1) * 10 <= HisHaveSFPoins * 2 Then
                                            UnitVariableFlag = UnitVariableFlag + 1
                                            game.Data.HistoricalUnitObj(HisID).SetHisVarValue(100 + Rndd, UnitVariableFlag)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

#End Region

End Class
