Partial Public Class EventRelatedClass

    REM ##### PUBLIC FUNCTIONS #####
    REM #########################################################################################################################
    REM Public Functions ...
    REM #########################################################################################################################
    Public Sub Helper_WeighNominations(ByRef SL As SimpleList, ByVal nomType As Integer, ByVal nomSpec As Integer)
        REM Input is SL which contains all characters in a certain Job

        REM Every character gets a weight based on how good he is for the job.
        REM nomSpec is only used with nomType 10 to find the dynasty we want

        REM Get Certain Crucial Data
        Dim StringListBaseName As String = "SE_Data"
        ' The regime whose turn it is.
        Dim mRulingRegimeId As Integer = Game.Data.RegimeObj(Game.Data.Turn).id

        ' Counter is the last index, so -1 means an empty list. The method then returns before
        ' reading any string list, and SL stays untouched.
        If SL.Counter < 0 Then Exit Sub   REM there must be personnel present

        Dim CharId As Integer
        Dim i As Integer, maxi As Integer
        Dim t As Integer

        REM Random number Generator
        Dim rndGen As New System.Random(Game.Data.Round * 10000 + Game.Data.Turn * 150 + Game.Data.GameID)

        REM RetrieveStringLists
        Dim stringListVirtusId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(StringListBaseName, 210, 0, 0))
        Dim stringListPersonnelId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 388, 0, 0))

        Dim StringListCharId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 196, 0, 0))
        Dim StringListRegimeId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 436, 0, 0))
        Dim StringListAgentId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 143, 0, 0))
        Dim StringListUnitId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))
        Dim StringListHistUnitId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 200, 0, 0))
        Dim StringListKontorId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))

        REM Positions
        REM Find out if ruling Family has the Head of State, Prime Minister or Kanzler as a character
        Dim PresPos As Boolean, PrimePos As Boolean, KanzlerPos As Boolean
        ' An office counts as held for the ruling regime when the lookup yields a value above -1.
        Dim PresOid As Integer = Val(Game.Data.StringListObj(stringListPersonnelId).FindRow2(1, 11, 0, mRulingRegimeId))
        Dim PrimeOid As Integer = Val(Game.Data.StringListObj(stringListPersonnelId).FindRow2(1, 28, 0, mRulingRegimeId))
        Dim KanzlerOid As Integer = Val(Game.Data.StringListObj(stringListPersonnelId).FindRow2(1, 29, 0, mRulingRegimeId))
        If PresOid > -1 Then PresPos = True
        If PrimeOid > -1 Then PrimePos = True
        If KanzlerOid > -1 Then KanzlerPos = True

        REM Find out general approach to selected personnel
        REM But only in the Navy ... if there is a navy ;)
        Dim NavyEnabled As Boolean = Game.EventRelatedObj.Helper_NavyEnabled

        Dim politicEnabled As Boolean = False
        Dim compuLevel As Integer = 0      REM level of stage (what kind of empire)
        Dim feudalLevel As Integer = 0
        Dim DynastyRulerId As Integer = 0

        ' When politics are off, the faction ranking and standing bonuses are skipped. compuLevel
        ' and feudalLevel stay 0, which also skips the dynasty and loyalty blocks.
        If Game.EventRelatedObj.Helper_PolticsEnabled Then
            REM RetrieveStringLists
            politicEnabled = True
            REM Determine compuLevel
            compuLevel = Val(Game.Data.StringListObj(StringListvirtusId).GetData2(0, mRulingRegimeId, 1, "compuLevel", 2))
            feudalLevel = Val(Game.Data.StringListObj(StringListvirtusId).GetData2(0, mRulingRegimeId, 1, "feudalLevel", 2))
            REM Retrieve mDynastyRulerId if dynastic appointment
            If nomType = 10 Then    REM nomspec = the id whose dynasty we want
                Dim StringListPopId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 160, 0, 0))
                DynastyRulerId = Val(Game.Data.StringListObj(StringListPopId).GetData2(0, nomspec, 1, "dynasty", 2))
            Else
                ' Hard dynasty only applies to nomType 10. feudalLevel is zeroed for every other
                ' type, and stays 0 when politics are off.
                feudalLevel = 0
            End If
        End If

        Dim navyCount As Integer = 0
        For h = 0 To SL.Counter
            CharId = SL.Id(h)
            ' All weights restart at zero for each candidate.
            Dim weight As Integer = 0, w1 As Integer = 0, w2 As Integer = 0, base As Integer = 0

            REM Give a Weight to every character for goodness
            REM Core weight
            w1 = 2 * Helper_GetCharacterSuitabilityRating(CharId, nomType, nomSpec)
            ' In each block later Ifs overwrite earlier ones, so the base follows the priority
            ' Prime Minister, then Kanzler, then Head of State, then the default. Example: w1 = 2
            ' * rating 50 = 100 with a Prime Minister gives 2500 * 100 / 100 = 2500.
            base = 400
            If PresPos Then base = 1500
            If KanzlerPos Then base = 2000
            If PrimePos Then base = 2500
            w2 = base * w1 / 100
            weight += w2

            REM Military weight Military
            w1 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 47))
            base = 400
            If PresPos Then base = 200
            If KanzlerPos Then base = 600
            If PrimePos Then base = 400
            w2 = base * w1 / 100
            weight += w2

            REM Bureauc weight Bureauc
            w1 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 45))
            base = 400
            If PresPos Then base = 600
            If KanzlerPos Then base = 400
            If PrimePos Then base = 200
            w2 = base * w1 / 100
            weight += w2

            REM Historical unit linked to the character
            w1 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 13))

            REM Here its better to use the HistoricalUnit
            If w1 > 0 Then
                w1 = Val(Game.Data.StringListObj(StringListHistUnitId).GetData(0, w1, 11))
                base = 1750
                If PresPos Then base = 2500
                If KanzlerPos Then base = 1750
                If PrimePos Then base = 1000
                w2 = base * w1 / 100
                Dim tribres As Integer
                If politicEnabled Then
                    tribres = republicaObj.Helper_GetInternalFactionRanking(CharId)
                    ' Keeps half the bonus and adds the faction ranking as a percentage: 1000 with
                    ' ranking 40 becomes 500 + 400.
                    w2 = CInt(w2 / 2) + CInt(w2 * tribres / 100)
                End If
                weight += w2
            Else
                ' Characters without a historical unit get a flat amount instead.
                base = 500
                If PresPos Then base = 100
                If KanzlerPos Then base = 200
                If PrimePos Then base = 300
                w2 = base
                weight += w2
            End If

            REM Everybody has some weight ;)
            REM Loyalitas weight Loyalitas
            w1 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 1))
            base = 300
            If PresPos Then base = 200
            If KanzlerPos Then base = 300
            If PrimePos Then base = 400
            ' Unlike the other terms this is not divided by 100: loyalty 50 at base 300 adds
            ' 15000.
            w2 = base * w1
            weight += w2

            REM Extra weight depending on the strength of the regime and the social standing of the character
            If politicEnabled Then
                Dim Rank As Integer
                Dim rank1 As Integer
                REM Determine strength
                Rank = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(StringListvirtusId).GetData2(0, mRulingRegimeId, 1, "virtus", 2))))
                Rank = Rank
                Rank = Math.Max(0, Rank)

                REM Find out Rank of the character in contention
                rank1 = Helper_GetCharacterSocialStandingRanking(mRulingRegimeId, CharId)
                REM What's the maximum addition?
                Dim base2 As Integer
                base = 2
                If PresPos Then base = 45
                If KanzlerPos Then base = 30
                If PrimePos Then base = 50
                ' A stronger regime gives a smaller bonus, and none once virtus reaches 2000.
                ' Example: virtus 500 with a Prime Minister gives 1500 * 50 / 10 = 7500, then
                ' scaled by the character's standing percentage.
                w2 = Math.Max(0, 2000 - Rank) * base / 10

                REM Correct according to character's rank (percentage thus...)
                w1 = w2 * rank1 / 100
                REM Bonus if the linked historical unit points back to this character
                w2 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 13))
                If w2 > 0 Then
                    base = Val(Game.Data.StringListObj(StringListHistUnitId).GetData(0, w2, 11))
                    base2 = Val(Game.Data.StringListObj(StringListHistUnitId).GetData(0, w2, 6))
                    If base2 = CharId AndAlso base > 0 Then
                        ' The bonus grows only if the unit's column 6 names this same character
                        ' and its column 11 is positive. A value of 25 doubles it and 50 triples
                        ' it.
                        w1 = w1 + CInt(w1 * base / 25)
                    End If
                End If
                weight += w1
            End If

            REM Someones longevity weighs in ;)
            Dim seniority As Integer = Helper_GetCharacterSeniorityRanking(mRulingRegimeId, CharId, 0)
            base = 1000
            If PresPos Then base = 500
            If KanzlerPos Then base = 1500
            If PrimePos Then base = 1000
            w2 = base * seniority / 100
            weight += w2

            REM Bonus depending on the round of raising, counted more for senior characters
            w1 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 11))
            w2 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 21))
            If w1 > 0 Then
                ' Needs a positive column 11 and column 21 below the current round. The bonus is
                ' 1500 minus 100 per unit of column 21, so it vanishes at 15. Example: value 5
                ' gives 1000, added three times at seniority above 80.
                t = Game.Data.Round - w2
                If t > 0 Then
                    base = 1500 - (w2 * 100)
                    If base > 0 Then
                        weight += base
                        If seniority > 66 Then weight += base
                        If seniority > 80 Then weight += base
                    End If
                End If
            End If

            REM WealthFactor: the weight is divided by 10 for every 10 points (rounded up)
            w1 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 22))
            If w1 > 0 Then
                ' Each started block of 10 divides the weight by 10. Wealth 15 gives two
                ' divisions, so 23000 becomes 230. Assigning the Double results back to Integer
                ' rounds at each step.
                w1 = Math.Ceiling(w1 / 10)
                For i = 1 To w1
                    weight = weight / 10
                Next
            End If

            REM Navy !
            REM The first candidates whose patron is allied to the ruling regime get a bonus
            If NavyEnabled AndAlso (nomType = 4 Or nomType = 10 Or nomType = 5) Then
                REM Retrieve Candidate's entry
                w1 = Val(Game.Data.StringListObj(StringListKontorId).GetData2(0, CharId, 1, 100403, 0))
                ' Only candidates with a positive 100403 entry in the Kontor list are checked for
                ' a patron.
                If w1 > 0 Then
                    Dim stringListRankingId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
                    t = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 27))   REM agent status
                    Dim patriId As Integer = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 14))
                    ' Patron ids carry an offset of 100000, and the ranking list is keyed by the
                    ' id without it.
                    Dim mCharId As Integer = patriId - 100000
                    Dim patriFamId As Integer = Val(Game.Data.StringListObj(stringListRankingId).GetData2(0, mCharId, 1, "alliance", 2))
                    If patriFamId = mRulingRegimeId Then
                        REM ring the bells
                        navyCount += 1
                        ' navyCount is shared across the loop, so totals of 9200, 3200 and 700 go
                        ' to the first three matching candidates in list order, before sorting.
                        ' Every later match still gets 200.
                        If navyCount = 1 Then weight += 9000
                        If navyCount = 2 Then weight += 3000
                        If navyCount = 3 Then weight += 500
                        weight += 200
                    End If
                End If

            End If


            REM Hard Dynasty
            Dim check As Boolean = True
            If feudalLevel > 0 Then
                w1 = Val(Game.Data.StringListObj(StringListCharId).GetData(0, CharId, 13))
                t = Val(Game.Data.StringListObj(StringListHistUnitId).GetData(0, w1, 16))
                If DynastyRulerId > 0 Then
                    If w1 = DynastyRulerId And t > 0 Then
                        REM family is dynastic
                        Dim dynastyRank As Integer = republicaObj.Helper_GetInternalDynastyRanking(CharId) + 33
                        w2 = 15000 * dynastyRank / 100
                        weight += w2
                        check = False
                    Else
                        REM mark for the Weight List
                        check = True
                        ' 999 in Data1 marks a candidate outside the wanted dynasty. It survives
                        ' only while compuLevel is 0.
                        maxi = 999
                        REM Set data(1) = 999
                        SL.Data1(h) = maxi
                    End If
                Else
                    check = True
                End If
            End If

            REM Loyalty weighs in depending upon compuLevel
            If compuLevel > 0 Then
                Dim Loyal As Integer
                Dim rank As Integer
                Dim mult As Integer = 0
                ' A positive compuLevel always clears check, so no candidate is randomized, and
                ' this overrides the dynasty result above. Data1 is overwritten with mult below,
                ' replacing any 999 mark.
                check = False
                weight = weight + 1000

                REM simulate loyalty factor
                rank = Helper_GetJobPrestigeRank(mRulingRegimeId, nomType)
                ' Later thresholds override earlier ones. The "max" notes are the values at
                ' compuLevel 1, and higher levels lower them further. Example: job rank 55 at
                ' compuLevel 3 gives 50 - 12 = 38.
                Dim loyFactor As Integer = 97 - compuLevel * 7      REM max loyFactor = 90
                If rank >= 30 Then loyFactor = 80 - compuLevel * 6      REM max loyFactor = 74
                If rank >= 40 Then loyFactor = 75 - compuLevel * 5      REM max loyFactor = 70
                If rank >= 50 Then loyFactor = 50 - compuLevel * 4      REM max loyFactor = 46
                If rank >= 60 Then loyFactor = 33 - compuLevel * 3      REM max loyFactor = 30
                If rank >= 70 Then loyFactor = 25 - compuLevel * 2      REM max loyFactor = 23
                REM Find Possible Loyalty Points From Socialprofile
                Loyal = republicaObj.Helper_GetCharProfileMatchWithCompu(CharId)
                mult = 0
                Loyal = Loyal * 1
                If compuLevel = 2 Then
                    ' Integer rounding applies: 3 * 1.5 = 4.5 is stored as 4, since VB rounds
                    ' halves to even.
                    Loyal = Loyal * 1.5
                ElseIf compuLevel = 3 Then
                    Loyal = Loyal * 2
                ElseIf compuLevel >= 4 Then
                    Loyal = Loyal * 3
                End If

                REM now build the new weight
                If Loyal < 0 Then
                    weight = weight * loyFactor / 100
                    ' Negative loyalty scales the weight down to loyFactor percent and stores a
                    ' penalty in Data1. The level multiplier is applied again on top of the one
                    ' already in Loyal. Example: loyFactor 38 and Loyal -20 give 62 * 0.2 = 12.4,
                    ' stored as 12, then doubled at compuLevel 3 to 24.
                    mult = (100 - loyFactor) * (Math.Abs(Loyal) / 100)
                    If compuLevel = 2 Then
                        mult = mult * 1.5
                    ElseIf compuLevel = 3 Then
                        mult = mult * 2
                    ElseIf compuLevel >= 4 Then
                        mult = mult * 3
                    End If
                ElseIf Loyal > 0 Then
                    ' Loyal equal to loyFactor roughly doubles the weight: 1000 with Loyal 38 and
                    ' loyFactor 38 becomes 1000 + 1020 = 2020.
                    weight = weight + CInt((weight + 20) * Loyal / loyFactor)
                    mult = 0
                ElseIf Loyal = 0 Then
                    ' Zero loyalty removes 25 / loyFactor of the weight, so a loyFactor of 25 or
                    ' less leaves zero or less. Math.Max keeps the divisor at least 1.
                    weight = weight - CInt((weight * 25) / Math.Max(1, loyFactor))
                End If
                SL.Data1(h) = mult
            End If

            REM Finalize by randomizing to a certain degree
            If check = True Then
                ' Keeps a fixed quarter of the weight and adds a random share below three
                ' quarters, e.g. 4000 becomes 1000 plus 0 to 2999. Weight must not be negative
                ' here, as Random.Next throws when its upper bound is below its lower bound.
                weight = CInt(0.25 * weight) + rndGen.Next(0, CInt(0.75 * weight))
            End If
            SL.Weight(h) = weight
        Next
        REM We have calculated the weight - now finally remove the less suitable
        REM sort by weight
        SL.ReverseSort()
        REM Only keep the top candidates (square root of the number of candidates)
        maxi = CInt(Val(System.Math.Sqrt(2 + SL.Counter))) - 1
        ' Keeps CInt(Sqrt(count + 1)) entries, where count is Counter + 1: 10 candidates keep 3, 3
        ' keep 2, a single one keeps 1. Entries are removed from the end, so this relies on
        ' ReverseSort putting the highest weights first.
        Do Until SL.Counter <= maxi
            SL.RemoveNr(SL.Counter)
        Loop
    End Sub
    Public Sub ExecHardcodedStory_AppointCommander(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim StringListBaseName As String = "SE_Data"

        REM Retrieve Event Parameters
        Dim e As String, eText As String
        Dim StringListParaId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)    REM Hidden

        REM Retrieve own data
        Dim mRulingRegimeId As Integer = Game.Data.RegimeObj(Game.Data.Turn).id

        Dim c As Integer
        Dim py As Integer

        REM RetrieveStringLists
        Dim stringListPositionId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 191, 0, 0))
        Dim stringListCharacterId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 196, 0, 0))
        Dim stringListSecretId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 204, 0, 0))

        REM INStancecommanders
        stringListPositionId = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 191, 0, 0))
        stringListCharacterId = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 196, 0, 0))
        Dim stringListPopId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 123, 0, 0))

        Dim StringListCommId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 148, 0, 0))
        Dim StringListUnitId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 144, 0, 0))
        Dim stringListOfficeId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 184, 0, 0))
        Dim stringListHOfficeId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 188, 0, 0))

        REM Retrieve own Character Instance ID
        REM Input instanceId1 = the historical id we want to appoint a commander for
        Dim ownCharId As Integer = Helper_GetCharacterId(mRulingRegimeId, 8, 0, 0, -1)
        ' c is -1 when no historical unit matches instance1id, and the check below then exits.
        c = game.HandyFunctionsObj.GetHistoricalUnitByID(instance1id)

        Dim unitId As Integer = game.HandyFunctionsObj.GetUnitByHistorical(c)

        REM initialize
        Dim SL As New SimpleList()

        REM so as we no longer keep around disbanded units we cannot be sure if the HU does correspond to a real unit at all.

        REM Sanity Check
        If c = -1 Then
        REM probably unit was disbanded and the HU erased for which this Decision was made
            py = 100
            ' Exits before the hidden fields and buttons are added, so the screen shows only this
            ' text.
            Dim e2 As String = "This Decision is no longer available as the HQ concerned has dissapeared."
            IO_AddText(e2, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Exit Sub
        End If

        REM Valid Input
        Dim title As String = Game.Data.StringListObj(stringListCharacterId).GetData(0, ownCharId, 2)
        Dim pre As String = Game.Data.StringListObj(stringListCharacterId).GetData(0, ownCharId, 3)
        Dim post As String = Game.Data.StringListObj(stringListCharacterId).GetData(0, ownCharId, 4)
        Dim land As String = Helper_GetCharacterJobTitle(ownCharId, False, False)

        REM Get the unit information for my report
        Dim unitType As Integer = Game.Data.HistoricalUnitObj(c).Type
        Dim unitName As String = Game.Data.HistoricalUnitObj(c).Name

        REM Add the story text and id first
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)
        e = "New commander for " + unitName
        Helper_TextIntro(e, 0, -1, 0)
        eText = pre + " " + post
        py = 100
        e = "Sir,"
        e += vbCrLf
        e += vbCrLf
        e += unitName + " is without leadership. We need to appoint a commander as soon as possible. "
        e += "Which candidate commander can count on your blessing?"
        IO_AddText(e, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        py += 80

        REM Create buttons for the Nomination
        py += 20

        Dim eventIdLord As Integer = CheckGetEventByLib("SE_Present", 517, 0, 0)    REM Rulers office
        ' Here the historical unit exists but has no live unit. Only a Cancel button under "ID" is
        ' offered, not the "CHOICE" Postpone button. Otherwise unit type 8 goes through nomType 4,
        ' which Helper_WeighNominations gives the navy bonus, and other types go through 3, which
        ' it does not.
        If unitId = -1 Then
            py += 40
            Dim sHelper As Integer = 0
            e = "Postpone this decision indefenitely."
            IO_AddButton("Cancel", 0, py, 100, "ID", 0, sHelper, e, eventIdLord, 0)
            py += 50

            e = "Since this unit no longer exists the question of its commander has become mute." + vbCrLf + vbCrLf
            e += "With humility," + vbCrLf + vbCrLf + eText
            IO_AddText(e, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Exit Sub
        ElseIf unitType = 8 Then
            REM HQ
            py = Helper_AppointGeneric(eventIdLord, 4, instance1id, 0, py)
        Else
            REM Not HQ theref lord
            py = Helper_AppointGeneric(eventIdLord, 3, instance1id, 0, py)
        End If

        REM Decline option
        e = "Postpone appointment for now"
        IO_AddText(e, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        py += 40
        Dim xHelper As Integer = 0
        e = "Postpone this decision for some time."
        ' Postpone posts 0 under "CHOICE" to the same event as the nominations.
        IO_AddButton("Postpone", 0, py, 200, "CHOICE", 0, xHelper, e, eventIdLord, 0)
        py += 50

        e = Helper_TextExtro(0, -1)
        IO_AddText(e, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub
    Public Sub ExecHardcodedStory_AppointGov(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim StringListBaseName As String = "SE_Data"

        REM Retrieve Event Parameters
        Dim title As String, pre As String, post As String, e As String, land As String, eText As String
        REM Set stringlistId
        Dim StringListParaId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)    REM Hidden

        REM Retrieve own data
        Dim mRulingRegimeId As Integer = Game.Data.RegimeObj(Game.Data.Turn).Id

        REM RetrieveStringLists
        Dim stringListPositionId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 191, 0, 0))
        Dim stringListCharacterId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 196, 0, 0))
        Dim stringListSecretId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 204, 0, 0))

        REM INStancecommanders
        stringListPositionId = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 191, 0, 0))
        stringListCharacterId = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 196, 0, 0))
        Dim stringListPopId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 123, 0, 0))

        Dim StringListProvId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 160, 0, 0))
        Dim StringListCommId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 148, 0, 0))
        Dim StringListUnitId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 144, 0, 0))
        Dim stringListOfficeId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 184, 0, 0))
        Dim stringListHOfficeId As Integer = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBaseName, 188, 0, 0))

        REM Retrieve own Character Instance ID
        REM Input instanceId1 = the id of the location we want to appoint a governor for
        Dim ownCharId As Integer = Helper_GetCharacterId(mRulingRegimeId, 8, 0, 0, -1)
        Dim SL As New SimpleList()

        title = Game.Data.StringListObj(stringListCharacterId).GetData(0, ownCharId, 2)
        pre = Game.Data.StringListObj(stringListCharacterId).GetData(0, ownCharId, 3)
        post = Game.Data.StringListObj(stringListCharacterId).GetData(0, ownCharId, 4)
        land = Helper_GetCharacterJobTitle(ownCharId, False, False)

        Dim officeName As String
        officeName = Game.Data.StringListObj(stringListPopId).GetData(0, instance1id, 7)

        REM Add the story text and id first
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)
        e = "New governor for " + officeName
        Helper_TextIntro(e, 0, -1, 0)
        eText = pre + " " + post
        Dim py As Integer = 100

        e = "Sir,"
        e += vbCrLf
        e += vbCrLf
        e += officeName + " is without leadership. We need to appoint a governor as soon as possible. "
        e += "Which candidate governor can count on your blessing?"
        IO_AddText(e, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        py += 80

        REM Create buttons for the Nomination
        py += 20
        Dim eventIdLord As Integer = CheckGetEventByLib("SE_Present", 517, 0, 0)    REM Rulers office
        ' nomType 10 is the only type for which Helper_WeighNominations looks up a dynasty and
        ' applies the hard dynasty rules.
        py = Helper_AppointGeneric(eventIdLord, 10, instance1id, 0, py)
        REM Then relinquish
        e = "Postpone appointment for now"
        IO_AddText(e, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        py += 40
        Dim xHelper As Integer = 0
        e = "Postpone this decision for some time."
        IO_AddButton("Postpone", 0, py, 200, "CHOICE", 0, xHelper, e, eventIdLord, 0)
        py += 50

        e = Helper_TextExtro(0, -1)
        IO_AddText(e, 0, py, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

End Class
