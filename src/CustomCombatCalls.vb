' Provides per-combat hooks that adjust morale, experience, defender entrenchment and AI
' help-combat values, and caches skill rolls. The constructor resolves each slot field from an
' "SE_Data" library number into a StringListObj index and reads the difficulty and hazard
' settings, so it must run before any method reads a slot. EntrBunkerInit and EntrBunkerMod hold a
' bunker multiplier that is computed on the first qualifying EntrenchModifier call and reused for
' every later defender on the same instance. SkillCacheList keeps one roll per character and skill
' pair for the instance's lifetime.
Partial Public Class CustomCombatCalls

    Public SL As SimpleList
    Public MODL As SimpleList
    Public logLeaderBonus As SimpleList
    Public logLeaderBonusDef As SimpleList
    Public otherBonus As SimpleList
    Public otherBonusDef As SimpleList
    Public SkillCacheList As SimpleList

    Public slotModelsAdditive As Integer
    Public slotRegimeTech As Integer
    Public slotModelsClean As Integer
    Public slotModels As Integer
    Public slotGameKeys As Integer
    Public slotLeaders As Integer
    Public slotRegimes As Integer
    Public slotZones As Integer
    Public slotZoneKeys As Integer
    Public slotUnitFeats As Integer
    Public slotCharSkill As Integer
    Public slotCultureKeys As Integer
    Public slotChar As Integer
    Public slotFaction As Integer
    Public slotAssets As Integer
    Public slotCulture As Integer
    Public slotAssetTypes As Integer
    Public slotBehaviour As Integer
    Public slotSkill As Integer
    Public slotRegimeKey As Integer
    Public slotMM As Integer
    Public slotSkillTypes As Integer


    Public rememberRadPts As Integer
    Public difficultyLevel As Integer
    Public airEnabled As Boolean
    ''' <summary>
    ''' The constructor raises this to 1.0 when the scenario's Designer value is below 103.
    ''' </summary>
    Public SKILLEFFECT As Single = 0.5 'The effect of the skill level on the veterancy reset roll

    'Entrenchment & Bunkers
    Public EntrBunkerInit As Boolean
    ''' <summary>
    ''' Multiplier applied to defenders' entrenchment; it starts at 1 and gains up to 0.25 per pass
    ''' of the bunker loop in EntrenchModifier.
    ''' </summary>
    Public EntrBunkerMod As Single = 1.0F
    Public EntrAssetMod As Single = 1

    'Catching Problems Switch
    Public tempOppositeSideEffect As Boolean = False
    ''' <summary>
    ''' Stays 0 unless the Designer value is at least 186, in which case the constructor reads it
    ''' from game-key entry 76.
    ''' </summary>
    Public hazardLevel As Integer = 0
    Public law203att As Boolean
    Public law203def As Boolean
    Public law404att As Boolean
    Public law404def As Boolean
    Public tech134def As Integer
    Public tech135def As Integer

    Public Sub New()

        ' Designer is a string, so Val then CInt turn it into a whole number before the version
        ' comparison.
        If CInt(Val(DrawMod.TGame.Data.Designer)) < 103 Then SKILLEFFECT = 1.0F

        SL = New SimpleList
        MODL = New SimpleList
        Me.logLeaderBonus = New SimpleList
        Me.logLeaderBonusDef = New SimpleList
        Me.otherBonus = New SimpleList
        Me.otherBonusDef = New SimpleList
        Me.SkillCacheList = New SimpleList

        ' Each slot uses the same pattern: the library number is looked up and turned into an
        ' index for StringListObj.
        slotModelsAdditive = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 363, 0, 0))
        slotModelsClean = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 229, 0, 0))
        slotModels = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))
        slotGameKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
        slotLeaders = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        slotRegimes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        slotZones = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        slotUnitFeats = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 402, 0, 0))
        slotCharSkill = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        ' This resolves library entry 196, the same entry as slotLeaders, so both fields hold the
        ' same index.
        slotChar = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        slotFaction = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        slotAssets = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))
        slotAssetTypes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))
        slotBehaviour = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 404, 0, 0))
        ' This resolves entry 199, the same entry as slotCharSkill.
        slotSkill = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        slotRegimeKey = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        slotMM = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 446, 0, 0))
        slotSkillTypes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 203, 0, 0))

        slotCulture = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        slotRegimeTech = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 187, 0, 0))
        slotCultureKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 308, 0, 0))
        slotZoneKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))

        ' This read depends on slotGameKeys being resolved above. AIHelpCombatChanger responds
        ' only to the values 10, 20 and 30 or more.
        difficultyLevel = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 42, 2))

        'Entrenchment & Bunkers
        EntrBunkerInit = False

        'airEnabled
        airEnabled = DrawMod.TGame.EventRelatedObj.Helper_AirEnabled()
        If CInt(Val(DrawMod.TGame.Data.Designer)) >= 186 Then hazardLevel = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 76, 2))

        'Catching Problems
        tech134def = -2
        tech135def = -2

    End Sub

    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Function HasCustumCalls() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The people group comes from the individual's SF when inr is above -1. Otherwise sfnr is
    ''' used, and if neither is given, morMod is returned unchanged. If the group's tv0 equals
    ''' game-key entry 37, the modifier becomes 0, so a morMod of 5 returns 0.
    ''' </summary>
    Public Function IndividualMORMod(ByRef cc As CombatClass, ByVal inr As Integer, ByVal morMod As Integer, Optional ByVal sfnr As Integer = -1) As Integer
        Dim tSFNr As Integer
        Dim tv0 As Integer
        Dim tRel As Integer
        Dim people As Integer

        If inr > -1 Then
            people = DrawMod.TGame.Data.SFObj(cc.IList(inr).ISFNr).People
        ElseIf sfnr > -1 Then
            people = DrawMod.TGame.Data.SFObj(sfnr).People
        Else
            Return morMod
        End If
        tv0 = DrawMod.TGame.Data.PeopleObj(people).tv0

        Dim tAnimals As Integer = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))
        If tv0 = tAnimals Then morMod = 0

        Return morMod

    End Function

    ''' <summary>
    ''' Uses the same people lookup as IndividualMORMod, so with neither inr nor sfnr the XP is
    ''' returned as given. The feat scan runs only for a real individual, so a call that only
    ''' supplies sfnr never applies feats.
    ''' </summary>
    Public Function IndividualXPMod(ByRef cc As CombatClass, ByVal inr As Integer, ByVal xpToBeGiven As Integer, Optional ByVal sfnr As Integer = -1) As Integer
        Dim a As Integer
        Dim charId As Integer
        Dim tSFNr As Integer
        Dim pl As Integer
        Dim rel As Integer
        Dim people As Integer

        If inr > -1 Then
            people = DrawMod.TGame.Data.SFObj(cc.IList(inr).ISFNr).People
        ElseIf sfnr > -1 Then
            people = DrawMod.TGame.Data.SFObj(sfnr).People
        Else
            Return xpToBeGiven
        End If
        tSFNr = DrawMod.TGame.Data.PeopleObj(people).tv0


        'zero xp for animals
        Dim tAnimals As Integer = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))
        ' Once the XP is zeroed here, the later percentage bonuses leave it at 0.
        If tSFNr = tAnimals Then xpToBeGiven = 0

        '''''''''''''''''''''''''''''''''''
        'unit feat Veterancy Cap HAck

        Dim ui = inr
        ' Feats are checked only when a unit is given and has a feat list.
        If ui > -1 AndAlso IsNothing(cc.IList(ui).IunitFeat) = False Then

            ' Runs through index Counter inclusive. Only entries with an Id above 0 count.
            For hh = 0 To cc.IList(ui).IunitFeat.Counter
                If cc.IList(ui).IunitFeat.Id(hh) > 0 Then
                    ' Data1 names another individual, resolved through FindISlot. Its feat applies
                    ' only while that individual is not killed, not retreated and not retreating.
                    If cc.IList(cc.FindISlot(cc.IList(ui).IunitFeat.Data1(hh))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(ui).IunitFeat.Data1(hh))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(ui).IunitFeat.Data1(hh))).IRetreat = 0 Then


                        Dim pl2 As Integer = cc.IList(ui).IunitFeat.Id(hh)
                        ' Scans behaviour rows up to Length inclusive. Column 1 must match the
                        ' feat Id, column 0 selects the effect, and column 7 is the percentage.
                        For ff = 0 To (DrawMod.TGame.Data.StringListObj(slotBehaviour).Length)
                            charId = Val(DrawMod.TGame.Data.StringListObj(slotBehaviour).Data(ff, 0))
                            pl = Val(DrawMod.TGame.Data.StringListObj(slotBehaviour).Data(ff, 1))
                            a = Val(DrawMod.TGame.Data.StringListObj(slotBehaviour).Data(ff, 7))

                            ' The bonus updates xpToBeGiven in place, so matching rows compound
                            ' and each one rounds up. For example, 10 XP with 25% gives 10 +
                            ' ceil(2.5) = 13, and a second 25% row then gives 13 + ceil(3.25) =
                            ' 17.
                            If pl = pl2 Then
                                'UnitFeat: Veterancy Caps
                                If charId = 46 Then xpToBeGiven = xpToBeGiven + Math.Ceiling((xpToBeGiven * a) / 100)
                            End If
                        Next

                    End If
                End If
            Next

        End If

        Return xpToBeGiven

    End Function

    ''' <summary>
    ''' The first call for a charId and skillId pair rolls through CheckHardcoded_SkillRoll, using
    ''' the combat's previewMode, and stores the result. Later calls for the same pair return the
    ''' stored roll from Data2, so each character rolls once per skill for this instance.
    ''' </summary>
    Public Function CachedSkillRoll(ByRef cc As CombatClass, ByVal game As GameClass, ByVal charId As Integer, ByVal skillId As Integer) As Integer
        Dim i As Integer = Me.SkillCacheList.FindNr(charId, skillId, -1, -1, -1, -1)
        Dim dRoll As Integer = 0
        If i < 0 Then
            dRoll = game.EventRelatedObj.CheckHardcoded_SkillRoll(charId, skillId, False, 0, False, False, False, cc.previewMode, False, False)
            Me.SkillCacheList.Add(charId, 1, skillId, dRoll, 0, 0, 0, False, False)
        Else
            dRoll = Me.SkillCacheList.Data2(i)
        End If

        Return dRoll
    End Function


    ''' <summary>
    ''' Only defenders (IAttacker = 0) in scenarios with a Designer value of at least 112 are
    ''' changed; everything else returns entr as given. The bunker multiplier is built once from the
    ''' target hex, not from curX and curY.
    ''' </summary>
    Public Function EntrenchModifier(ByRef cc As CombatClass, ByVal indNr As Integer, ByVal curX As Integer, ByVal curY As Integer, ByVal entr As Integer) As Integer

        If cc.IList(indNr).IAttacker = 0 And CInt(Val(cc.game.Data.Designer)) >= 112 Then

            Dim bunkerpointsBase As Integer

            Dim charId As Integer
            Dim pl As Integer
            Dim docId As Integer
            Dim docVal As Integer
            Dim docIdBunkerPts As Integer
            Dim i As Integer
            Dim bunkerPointsFreeProtection As Integer
            Dim bunkerPointsContest As Integer
            Dim bunkerPointsContestEnemy As Integer
            Dim bunkerPointsContestFriend As Integer
            Dim bunkerPointsValue As Single
            Dim a As Integer
            Dim a1 As Integer
            Dim a2 As Integer


            If EntrBunkerInit = False Then
                docIdBunkerPts = cc.game.Data.FindLibVar("bunkerPoints", "SE_Data")
                ' The base is the hex's "bunkerPoints" library variable at the combat target.
                bunkerpointsBase = cc.game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(docIdBunkerPts)

                EntrAssetMod = 1.0F
                Dim tapToAdd As Integer = 0
                ' Each asset on the target hex adds column 2 × (5 + column 13) from its asset
                ' type, with column 13 raised to at least 1. For example, values 2 and 0 add 2 × 6
                ' = 12.
                For i = 0 To cc.game.Data.StringListObj(slotAssets).Length
                    a = Val(cc.game.Data.StringListObj(slotAssets).Data(i, 3))
                    a1 = Val(cc.game.Data.StringListObj(slotAssets).Data(i, 4))
                    If a = cc.TargetX And a1 = cc.TargetY Then
                        charId = Val(cc.game.Data.StringListObj(slotAssets).Data(i, 1))
                        a2 = Val(cc.game.Data.StringListObj(slotAssetTypes).GetData(0, charId, 2))
                        Dim a3 As Integer = Val(cc.game.Data.StringListObj(slotAssetTypes).GetData(0, charId, 13))
                        If a3 < 1 Then a3 = 1
                        tapToAdd = tapToAdd + a2 * (5 + a3)
                    End If
                Next
                If tapToAdd > 0 Then bunkerpointsBase = bunkerpointsBase + tapToAdd
                ' The flag is set before the result is finished, and every later call for any
                ' defender reuses EntrBunkerMod.
                EntrBunkerInit = True
                EntrBunkerMod = 1.0F
                If bunkerpointsBase > 0 Then

                    bunkerPointsFreeProtection = 0
                    bunkerPointsContest = 0
                    bunkerPointsContestEnemy = 0
                    For i = 0 To cc.ICounter
                        ' Free protection totals PowerPts × 10 over all defenders in the combat.
                        If cc.IList(i).IAttacker = 0 Then bunkerPointsFreeProtection = bunkerPointsFreeProtection + (cc.game.Data.SFTypeObj(cc.IList(i).ISFType).PowerPts * 10)
                    Next
                    ' Assigning the square root to an Integer rounds it. For a base of 250 this
                    ' gives 158.
                    bunkerPointsContest = 10 * Math.Sqrt(bunkerpointsBase)
                    ' Raising free protection to at least the contest value keeps it above 0
                    ' whenever the base is positive, so the loop below always ends.
                    If bunkerPointsFreeProtection < bunkerPointsContest Then bunkerPointsFreeProtection = bunkerPointsContest

                    ' Each pass uses up one block of free protection and adds 0.25 times the
                    ' covered share, capped at 1. For base 250 with free protection 158, the first
                    ' pass adds 0.25, leaving 92, and the second adds about 0.146, giving a
                    ' multiplier of about 1.396.
                    While (bunkerPointsFreeProtection > 0 And bunkerpointsBase > 0)

                        bunkerPointsValue = (bunkerpointsBase / bunkerPointsFreeProtection)
                        If bunkerPointsValue > 1 Then bunkerPointsValue = 1

                        bunkerpointsBase = bunkerpointsBase - bunkerPointsFreeProtection
                        EntrBunkerMod = EntrBunkerMod + (bunkerPointsValue * 0.25)

                    End While
                End If
            End If

            ' The Single product is rounded back into an Integer, so 40 × 1.396 returns 56.
            entr = entr * EntrBunkerMod

        End If

        Return entr
    End Function


    ''' <summary>
    ''' The value is left alone when it is negative or when either side's regime is not AI.
    ''' Otherwise the level in column 1 of each regime's row decides the outcome: a level above 1
    ''' facing a level-1 enemy loses all help. A level-1 regime facing an enemy at level 1 or below
    ''' gains 30, 60 or 90 for difficulty 10, 20 or 30 and up. For example, 20 at difficulty 20
    ''' becomes 80.
    ''' </summary>
    Public Function AIHelpCombatChanger(ByRef cc As CombatClass, ByVal forNr As Integer, ByVal againstNr As Integer, ByVal tHelpCombat As Integer) As Integer
        If tHelpCombat < 0 OrElse cc.game.Data.RegimeObj(DrawMod.TGame.Data.UnitObj(cc.IList(forNr).IUnr).Regime).AI = False OrElse cc.game.Data.RegimeObj(DrawMod.TGame.Data.UnitObj(cc.IList(againstNr).IUnr).Regime).AI = False Then Return tHelpCombat

        Dim level, enemylevel As Integer
        Dim id = cc.game.Data.RegimeObj(DrawMod.TGame.Data.UnitObj(cc.IList(forNr).IUnr).Regime).id
        Dim eid = cc.game.Data.RegimeObj(DrawMod.TGame.Data.UnitObj(cc.IList(againstNr).IUnr).Regime).id

        level = Val(cc.game.Data.StringListObj(slotRegimes).GetData(0, id, 1))
        enemylevel = Val(cc.game.Data.StringListObj(slotRegimes).GetData(0, eid, 1))

        If level > 1 And enemylevel = 1 Then tHelpCombat = 0
        If level = 1 And enemylevel <= 1 Then
            If difficultyLevel = 10 Then tHelpCombat = tHelpCombat + 30
            If difficultyLevel = 20 Then tHelpCombat = tHelpCombat + 60
            If difficultyLevel >= 30 Then tHelpCombat = tHelpCombat + 90
        End If

        Return tHelpCombat
    End Function

    ''' <summary>
    ''' Clears only Utemp1, for every unit index from 0 through UCounter.
    ''' </summary>
    Sub ResetUtemp123(ByRef cc As CombatClass)
        For zz = 0 To cc.UCounter
            cc.UList(zz).Utemp1 = 0
        Next
    End Sub

   
End Class
