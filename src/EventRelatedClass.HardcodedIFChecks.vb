' Each function is a hardcoded event condition for the regime whose turn it is.
' Helper_GetNewOrgsPossibleList returns a SimpleList of eligible ids; every other function returns
' 1 when its condition holds and 0 otherwise. Every function first turns fixed numbers within
' SE_Data into stringlist indexes through CheckStringlistID and GetStringListByID, then filters
' rows by the regime id and compares columns. The speech and attitude list is read by three
' checks: CheckHardcodedIF_Demand_Make counts rows with column 9 at 0 and column 8 above -1 as
' open demands, CheckHardcodedIF_Speech_Make treats such rows with column 8 at -1 as an open
' speech, and CheckHardcodedIF_Demand_Resolve fires on any open row. Regime traits such as
' extraDemand, lastSpeech and the advisor counters are read by key from the regime traits list.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Builds a weighted list of lowercased value keys from the regime's focus rows and its
    ''' organisations' brief rows, removes keys that already have an open demand, scales the weights
    ''' by how many demands are still missing, and compares the top weight with a seeded draw to
    ''' decide whether a new demand starts.
    ''' </summary>
    Public Function CheckHardcodedIF_Demand_Make(storyID As Integer, instance1id As Integer, instance2id As Integer) As Integer
        'you can access all given instance fields of all if items via this code: stringlist.getData(parentsiteminstance, itemindex, vertical fieldindex)
        Dim blnAllComplete As Integer


        Dim i2 As Integer
        Dim tmpArray As New SimpleList
        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim bitRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id


        ' Each handle is resolved in two steps: CheckStringlistID maps the fixed number to an ID,
        ' and GetStringListByID turns that ID into the index used with game.Data.StringListObj.
        Dim blnRegimeStringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))

        Dim demandsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim adjustmentTagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))

        Dim blnRegimeStringlistAck As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 289, 0, 0))
        Dim blnFactionsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 144, 0, 0))
        Dim blnDiploSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim blnOrgSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))
        Dim speechSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 200, 0, 0))
        Dim bitSpeechBrief As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 202, 0, 0))

        Dim demandValuesSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 387, 0, 0))
        Dim faktionsStanceSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 397, 0, 0))
        Dim bitSpeechAttitudeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 398, 0, 0))
        Dim bitFocusSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 388, 0, 0))
        Dim regimeTraitsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 210, 0, 0))


        ' No demand is made before round 8; the lookups above still run before this early exit.
        If Not game.Data.Round >= 8 Then Return 0

        Dim fuedalLevel As Integer = 0
        Dim extraDemand As Integer
        ' extraDemand holds a round number. When it equals the current round, it bypasses the
        ' computer-regime exit, raises the quota to cover one more demand and makes the final
        ' check return 1 once any candidate weight survives.
        extraDemand = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, "extraDemand", 2))
        If Helper_PolticsEnabled() Then
            fuedalLevel = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, "feudalLevel", 2))

            ' With politics enabled, a regime that gets a positive id from
            ' Helper_GetCharacterIdForCompu makes no demand unless an extra demand is set for this
            ' round.
            Dim compuId As Integer = republicaObj.Helper_GetCharacterIdForCompu(bitRegimeId)
            If extraDemand <> game.Data.Round AndAlso compuId > 0 Then Return 0
        End If


        Dim countPerson As Integer
        ' The three FindRow2 results are only compared with -1, so each flag below is true
        ' whenever its lookup returns anything above -1.
        countPerson = Val(game.Data.StringListObj(bitFocusSL).FindRow2(1, 11, 0, bitRegimeId))
        Dim approvalRating As Integer = Val(game.Data.StringListObj(bitFocusSL).FindRow2(1, 28, 0, bitRegimeId))
        Dim disapprovalRating As Integer = Val(game.Data.StringListObj(bitFocusSL).FindRow2(1, 29, 0, bitRegimeId))
        Dim blnExistDemand As Boolean = False
        Dim blnExistApplause As Boolean = False
        Dim blnExistScorn As Boolean = False

        If countPerson > -1 Then blnExistDemand = True
        If approvalRating > -1 Then blnExistApplause = True
        If disapprovalRating > -1 Then blnExistScorn = True


        Dim maxDemandQuantity As Integer = 0
        Dim neededDemands As Integer = 0
        ' Later assignments override earlier ones, so the last true flag sets the quota: scorn
        ' gives 1, else applause 2, else demand 3, else 0. Example: demand and applause present,
        ' scorn absent, gives 2.
        If blnExistDemand = True Then maxDemandQuantity = 3
        If blnExistApplause = True Then maxDemandQuantity = 2
        If blnExistScorn = True Then maxDemandQuantity = 1

        Dim tmpCharm As Integer
        tmpCharm = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, "difficultFactions", 2))
        ' The seed (Turn + 1) * CInt(GameID / 100) makes the draw repeat for the same game and
        ' turn. With difficultFactions at 30, any of the 31 draws from 0 to 30 doubles the quota,
        ' so 2 becomes 4.
        Dim lowCharmBonus As System.Random = New System.Random((game.Data.Turn + 1) * CInt(game.Data.GameID / 100))
        If tmpCharm > 0 AndAlso lowCharmBonus.Next(0, 100) <= tmpCharm Then maxDemandQuantity *= 2

        ' Politics takes one slot away, and the floor keeps at least one. Example: a quota of 1
        ' drops to 0 and is raised back to 1.
        If Helper_PolticsEnabled() Then maxDemandQuantity -= 1
        If maxDemandQuantity < 1 Then maxDemandQuantity = 1


        Dim countExistDemands As Integer = 0
        Dim dynFaktionsAckNOTFinished As New SimpleStringList
        ' Loops in this file run from 0 to Length inclusive. A row counts as an open demand when
        ' it belongs to the regime, column 9 is 0 and column 8 is above -1. The value key for its
        ' column 10 id (column 5 of demandValuesSL) is stored lowercased so that value gets no
        ' second demand.
        For i = 0 To game.Data.StringListObj(bitSpeechAttitudeSL).Length
            Dim bitSpeechId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(i, 0))
            Dim speechTypeId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(i, 8))
            Dim ackClosed As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(i, 9))

            If bitSpeechId = bitRegimeId AndAlso (ackClosed = 0 And speechTypeId > -1) Then
                countExistDemands += 1
                Dim faktionsId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(i, 10))
                Dim faktionsKIdString As String = game.Data.StringListObj(demandValuesSL).GetData(0, faktionsId, 5)
                dynFaktionsAckNOTFinished.Add(LCase(faktionsKIdString), 1, 0, 0, 0, 0, 0, True, False)

            End If
        Next
        ' On an extra-demand round the quota becomes at least one more than the open demands, so
        ' neededDemands is at least 1. Example: 2 open demands with a quota of 1 raise the quota
        ' to 3 and leave 1 needed.
        If extraDemand = game.Data.Round Then maxDemandQuantity = Math.Max(maxDemandQuantity, countExistDemands + 1)
        ' The clamp turns a surplus of open demands into 0 rather than a negative count; a 0 later
        ' multiplies every weight to 0.
        neededDemands = maxDemandQuantity - countExistDemands
        If 0 > neededDemands Then neededDemands = 0


        Dim blnValuesList As New SimpleStringList
        Dim tmpMood As Integer = 0
        ' Focus rows of this regime with a second id below 400 seed the candidates. Each gets
        ' weight (66 - trait value) / 2, rounded on assignment to Integer. Example: a trait value
        ' of 40 gives 13, while 66 or more gives 0 or less and adds nothing.
        For d = 0 To game.Data.StringListObj(bitFocusSL).Length
            Dim ownerId As Integer = Val(game.Data.StringListObj(bitFocusSL).Data(d, 0))
            Dim secondFaktionsId As Integer = Val(game.Data.StringListObj(bitFocusSL).Data(d, 1))
            If ownerId = bitRegimeId And secondFaktionsId < 400 Then
                Dim ackValueIdString As String = game.Data.StringListObj(demandValuesSL).GetData(0, secondFaktionsId, 5)

                tmpMood = 0
                Dim bitValue As Integer = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, ackValueIdString, 2))
                tmpMood = (66 - bitValue) / 2
                If tmpMood > 0 Then blnValuesList.AddWeight(LCase(ackValueIdString), tmpMood, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        Dim chancemodifierListExistPlus1 As New SimpleList
        Dim modifierPt As Integer
        ' Speech rows whose column 3 is the regime id are organisations that may add weight.
        ' Column 11 becomes the entry's weight, and column 14 is read only when the list is at
        ' least 14 wide.
        For i = 0 To game.Data.StringListObj(speechSL).Length
            Dim bitOrgTypeId As Integer = Val(game.Data.StringListObj(speechSL).Data(i, 0))
            Dim characterId As Integer = Val(game.Data.StringListObj(speechSL).Data(i, 3))
            If characterId = bitRegimeId Then

                Dim tmpPercentage1 As Integer = Val(game.Data.StringListObj(speechSL).Data(i, 11))
                Dim orgseniorityround As Integer = 0
                If game.Data.StringListObj(speechSL).Width >= 14 Then
                    orgseniorityround = Val(game.Data.StringListObj(speechSL).Data(i, 14))
                End If
                Dim specialIncrease As Integer = 100 'orgImportance

                ' Seniority tiers by rounds since the column 14 round: under 6 gives 0, 6 to 9
                ' gives 12, 10 to 17 gives 25, 18 to 29 gives 50, and 30 or more gives 75. A
                ' column 14 of 0 or less keeps 100. Example: round 40 with seniority round 25 is
                ' 15 rounds, so 25.
                If orgseniorityround > 0 Then
                    Dim currentOrgSeniorityRounds As Integer = game.Data.Round - orgseniorityround
                    If currentOrgSeniorityRounds < 6 Then
                        specialIncrease = 0
                    ElseIf currentOrgSeniorityRounds < 10 Then
                        specialIncrease = 12
                    ElseIf currentOrgSeniorityRounds < 18 Then
                        specialIncrease = 25
                    ElseIf currentOrgSeniorityRounds < 30 Then
                        specialIncrease = 50  '50% mehr Anforderungen
                    Else
                        specialIncrease = 75
                    End If
                End If

                ' Unlike the two seeded generators in this method, this draw comes from
                ' DrawMod.RandyNumber, so which organisations enter is not derived here from game,
                ' turn or round.
                If DrawMod.RandyNumber.Next(0, 100) <= specialIncrease Then chancemodifierListExistPlus1.Add(bitOrgTypeId, tmpPercentage1, 0, 0, 0, 0, 0, True, False)

            End If
        Next
        ' Entries reached while the weight total of the entries before them is still under 50 get
        ' Data1 = 1; the rest keep 0. Example: weights 30, 25 and 20 in that order flag the first
        ' two (totals 0 and 30) but not the third (total 55).
        chancemodifierListExistPlus1.ReverseSort()
        Dim helpyTotalWeight As Integer = 0
        For i = 0 To chancemodifierListExistPlus1.Counter
            If helpyTotalWeight < 50 Then chancemodifierListExistPlus1.Data1(i) = 1
            helpyTotalWeight += chancemodifierListExistPlus1.Weight(i)
        Next

        Dim orgName As Integer
        Dim newdemandIncreasefactor As Integer = 0
        For i = 0 To chancemodifierListExistPlus1.Counter
            modifierPt = 0
            ' The numeric column 5 of the organisation's speech row sets the base modifier
            ' Ceiling((90 - value) / 10). Examples: 45 gives 5, 81 gives 1, 90 gives 0.
            orgName = Val(game.Data.StringListObj(speechSL).GetData(0, chancemodifierListExistPlus1.Id(i), 5))

            newdemandIncreasefactor = 0
            If fuedalLevel > 0 Then
                newdemandIncreasefactor = Val(game.Data.StringListObj(speechSL).GetData(0, chancemodifierListExistPlus1.Id(i), 16))
            End If

            modifierPt = Math.Ceiling((90 - orgName) / 10)

            ' Only brief rows for this organisation add weight, and only when the key is longer
            ' than one character and the row weight is at least 4. Weight 4 keeps the modifier, 5
            ' doubles it and 6 triples it.
            For j = 0 To game.Data.StringListObj(bitSpeechBrief).Length
                Dim orgId As Integer = Val(game.Data.StringListObj(bitSpeechBrief).Data(j, 0))
                Dim tmpAckId As String = game.Data.StringListObj(bitSpeechBrief).Data(j, 1)
                Dim orgWeight As Integer = Val(game.Data.StringListObj(bitSpeechBrief).Data(j, 2))

                If orgId = chancemodifierListExistPlus1.Id(i) And tmpAckId.Length > 1 AndAlso orgWeight >= 4 Then
                    Dim fieldchancemodifier As Integer = modifierPt
                    If orgWeight = 5 Then fieldchancemodifier *= 2
                    If orgWeight = 6 Then fieldchancemodifier *= 3

                    ' For unflagged organisations the reductions stack and each is rounded to
                    ' Integer: an existing demand divides by 4, then applause divides by 2, while
                    ' scorn changes nothing. Example: 15 with demand and applause gives 3.75,
                    ' which rounds to 4, then 2; meritocracy then doubles the reduced value.
                    If chancemodifierListExistPlus1.Data1(i) = 0 And blnExistDemand = True Then fieldchancemodifier = fieldchancemodifier / 4
                    If chancemodifierListExistPlus1.Data1(i) = 0 And blnExistApplause = True Then fieldchancemodifier = fieldchancemodifier / 2
                    If chancemodifierListExistPlus1.Data1(i) = 0 And blnExistScorn = True Then fieldchancemodifier = fieldchancemodifier
                    If LCase(tmpAckId) = "meritocracy" = True Then fieldchancemodifier *= 2

                    ' Keys are lowercased here as in the focus loop and the open-demand list, so
                    ' the FindNr lookup below compares them in the same case.
                    blnValuesList.AddWeight(LCase(tmpAckId), fieldchancemodifier, 0, 0, 0, 0, 0, True, False)

                End If
            Next
        Next

        ' Keys that already have an open demand get weight 0; removeWeight0orLower then drops
        ' them, together with any key whose weight was never positive.
        For i = 0 To blnValuesList.Counter
            Dim getfield As Integer = dynFaktionsAckNOTFinished.FindNr(blnValuesList.Id(i), -1, -1, -1, -1, -1)
            If getfield > -1 Then blnValuesList.Weight(i) = 0
        Next

        ' The factor grows with the number of missing demands: 3 gives 4, 2 gives 2, 1 gives 1 and
        ' 0 zeroes every weight. Any other count, such as 4 to 6 after the doubling, keeps 1.
        Dim wichtigkeitfalktor1 As Integer = 1
        If neededDemands = 3 Then wichtigkeitfalktor1 = 4
        If neededDemands = 2 Then wichtigkeitfalktor1 = 2
        If neededDemands = 1 Then wichtigkeitfalktor1 = 1
        If neededDemands = 0 Then wichtigkeitfalktor1 = 0


        For e2 = 0 To blnValuesList.Counter
            blnValuesList.Weight(e2) = wichtigkeitfalktor1 * blnValuesList.Weight(e2)
        Next

        blnValuesList.removeWeight0orLower()
        blnValuesList.ReverseSort()


        ' Counter is -1 when nothing survived, and then even an extra-demand round returns 0.
        If blnValuesList.Counter > -1 Then
            ' The seed combines GameID, turn, and round times the regime id, so a repeated check
            ' in the same round gives the same draws. With politics enabled the second Next(0,
            ' 200) replaces the first draw, and a hit still needs a further draw below 20.
            ' Example: a top weight of 52 against a draw of 30 returns 1 without politics.
            Dim randyWeight As System.Random = New System.Random(game.Data.GameID + 33000 * game.Data.Turn + game.Data.Round * bitRegimeId)
            Dim bitRnd As Integer = randyWeight.Next(0, 100)
            If Helper_PolticsEnabled() Then bitRnd = randyWeight.Next(0, 200)

            If extraDemand = game.Data.Round Then Return 1
            ' Weight(0) is the first entry after ReverseSort.
            If bitRnd < blnValuesList.Weight(0) Then
                If Helper_PolticsEnabled() Then
                    If randyWeight.Next(0, 100) < 20 Then Return 1
                Else
                    Return 1
                End If
            End If
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Returns 1 when the regime is due a speech: with politics enabled it has no positive computer
    ''' character id, it has no open speech row, and enough rounds have passed since lastSpeech.
    ''' </summary>
    Public Function CheckHardcodedIF_Speech_Make(storyID As Integer, instance1id As Integer, instance2id As Integer) As Integer
        'you can access all given instance fields of all if items via this code: stringlist.getData(parentsiteminstance, itemindex, vertical fieldindex)
        Dim blnAllComplete As Integer


        Dim i2 As Integer
        Dim tmpArray As New SimpleList
        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim bitRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id


        Dim blnRegimeStringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))

        Dim demandsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim adjustmentTagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))


        Dim blnRegimeStringlistAck As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 289, 0, 0))
        Dim blnFactionsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 144, 0, 0))
        Dim blnDiploSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim blnOrgSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))
        Dim speechSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 200, 0, 0))
        Dim bitSpeechBrief As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 202, 0, 0))

        Dim demandValuesSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 387, 0, 0))
        Dim faktionsStanceSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 397, 0, 0))
        Dim bitSpeechAttitudeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 398, 0, 0))
        Dim bitFocusSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 388, 0, 0))
        Dim regimeTraitsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 210, 0, 0))

        If Helper_PolticsEnabled() AndAlso republicaObj.Helper_GetCharacterIdForCompu(bitRegimeId) > 0 Then Return 0

        Dim lastSpeechRound As Integer = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, "lastSpeech", 2))

        ' The spacing between speeches grows with the round. Example: round 25 needs 12 rounds and
        ' round 150 needs 24.
        Dim roundBetween As Integer = 6
        If game.Data.Round > 10 Then roundBetween = 8
        If game.Data.Round > 20 Then roundBetween = 12
        If game.Data.Round > 30 Then roundBetween = 16
        If game.Data.Round > 50 Then roundBetween = 20
        If game.Data.Round > 100 Then roundBetween = 24
        If game.Data.Round > 200 Then roundBetween = 32


        ' An open speech is a regime row with column 9 at 0 and column 8 at -1; this is the
        ' counterpart of the column 8 test that counts open demands in
        ' CheckHardcodedIF_Demand_Make.
        For aRow = 0 To game.Data.StringListObj(bitSpeechAttitudeSL).Length
            Dim bitSpeechId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(aRow, 0))
            Dim bitSpeechAttitudeId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(aRow, 5))
            Dim bitSpeechRegimeId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(aRow, 8))
            Dim speechActive As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(aRow, 9))

            If bitSpeechId = bitRegimeId And speechActive = 0 And bitSpeechRegimeId = -1 Then
                Return 0 'there is already an active speech about attitude change
            End If
        Next

        ' And binds tighter than Or, so a speech is due when lastSpeech plus the spacing reaches
        ' the round, or when no speech is recorded (below 1) and the round is at least 5. Example:
        ' lastSpeech 20 at round 32 gives 20 + 16 = 36 > 32, so 0; at round 36 it gives 1.
        If lastSpeechRound + roundBetween <= game.Data.Round Or lastSpeechRound < 1 And game.Data.Round >= 5 Then 'start ahead
            Return 1

        End If


        Return 0
    End Function

    ''' <summary>
    ''' Returns 1 at the first speech and attitude row of this regime whose column 9 is 0, whether
    ''' column 8 marks it as a demand or a speech.
    ''' </summary>
    Public Function CheckHardcodedIF_Demand_Resolve(storyID As Integer, instance1id As Integer, instance2id As Integer) As Integer
        'you can access all given instance fields of all if items via this code: stringlist.getData(parentsiteminstance, itemindex, vertical fieldindex)

        Dim i2 As Integer
        Dim tmpArray As New SimpleList
        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim bitRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id


        Dim blnRegimeStringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))
        Dim demandsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim adjustmentTagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))
        Dim blnRegimeStringlistAck As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 289, 0, 0))
        Dim blnFactionsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 144, 0, 0))
        Dim blnDiploSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim blnOrgSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))
        Dim bitSpeechAttitudeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 398, 0, 0))


        For i = 0 To game.Data.StringListObj(bitSpeechAttitudeSL).Length
            Dim bitSpeechId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(i, 0))
            Dim bitSpeechAttitudeId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(i, 5))
            Dim bitSpeechRegimeId As Integer = Val(game.Data.StringListObj(bitSpeechAttitudeSL).Data(i, 9))

            If bitSpeechId = bitRegimeId And bitSpeechRegimeId = 0 Then
                Return 1
            End If
        Next

        Return 0
    End Function


    ''' <summary>
    ''' Returns 1 only when at least one demands row has column 5 equal to the regime and column 6
    ''' equal to 1, the advisor count is below advisorMax, and advisorRound is earlier than the
    ''' current round.
    ''' </summary>
    Public Function CheckHardcodedIF_AppointAdvisor(storyID As Integer, instance1id As Integer, instance2id As Integer) As Integer
        'you can access all given instance fields of all if items via this code: stringlist.getData(parentsiteminstance, itemindex, vertical fieldindex)

        Dim i2 As Integer
        Dim tmpArray As New SimpleList
        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim bitRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id


        Dim blnRegimeStringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))
        Dim demandsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim adjustmentTagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))
        Dim regimeTraitsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 210, 0, 0))
        Dim blnRegimeStringlistAck As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim blnFactionsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))

        Dim PeopleID As Integer = 0

        ' The count is only tested against 0, so a single matching row is enough.
        For i2 = 0 To game.Data.StringListObj(demandsSL).Length
            Dim tmpvalue1 As Integer = Val(game.Data.StringListObj(demandsSL).Data(i2, 5))
            Dim tmpvalue2 As Integer = Val(game.Data.StringListObj(demandsSL).Data(i2, 6))
            If tmpvalue1 = bitRegimeId AndAlso tmpvalue2 = 1 Then
                PeopleID = PeopleID + 1
            End If
        Next

        If game.Data.Turn = 2 Then
            PeopleID = PeopleID
        End If
        If PeopleID = 0 Then Return 0


        Dim advisorCount As Integer = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, "advisorCount", 2))
        Dim advisorMax As Integer = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, "advisorMax", 2))
        Dim advisorLastRound As Integer = Val(game.Data.StringListObj(regimeTraitsSL).GetData2(0, bitRegimeId, 1, "advisorRound", 2))

        ' If advisorCount and advisorMax both read as 0, this returns 0. The advisorRound test
        ' blocks a second appointment in the same round.
        If advisorCount >= advisorMax Then Return 0
        If advisorLastRound >= game.Data.Round Then Return 0

        Return 1

    End Function

    ''' <summary>
    ''' Returns 1 when organisation instance1id belongs to the current regime and
    ''' Helper_GetCharacterId reports no character for the slot its type selects.
    ''' </summary>
    Public Function CheckHardcodedIF_AppointDirector(storyID As Integer, instance1id As Integer, instance2id As Integer) As Integer

        Dim i As Integer
        Dim tmpArray As New SimpleList
        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim bitRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim bitRegimeStringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))
        Dim demandsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim adjustmentTagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))
        Dim directorsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 148, 0, 0))
        Dim blnOrgStringlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 144, 0, 0))
        Dim blnDiploSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim blnRegimeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))

        ' The row is looked up by instance1id and the regime id; unless its column 2 equals the
        ' regime, this returns 0.
        If Val(game.Data.StringListObj(blnDiploSL).GetData2(0, instance1id, 2, bitRegimeId, 2)) <> bitRegimeId Then Return 0

        Dim factionsId As Integer = Val(game.Data.StringListObj(blnDiploSL).GetData2(0, instance1id, 2, bitRegimeId, 1))

        If factionsId <= 0 Then Return 0

        ' Column 2 of the faction row picks the slot code: type 1 uses 5 and type 2 uses 9. Any
        ' other type leaves directorPosId at its default 0, so it also returns 1.
        Dim directorTyp As Integer = Val(game.Data.StringListObj(blnRegimeSL).GetData(0, factionsId, 2))

        Dim directorPosId As Integer
        If directorTyp = 1 Then directorPosId = Helper_GetCharacterId(bitRegimeId, 5, instance1id, 0, -1)
        If directorTyp = 2 Then directorPosId = Helper_GetCharacterId(bitRegimeId, 9, instance1id, 0, -1)

        ' Any id below 1 counts as an empty slot.
        If directorPosId < 1 Then Return 1

        Return 0
    End Function


    ''' <summary>
    ''' Maps instance1id through column 1 of blnDiploSL and column 2 of blnRegimeSL to a category.
    ''' Story 5 passes only for category 1 and story 17 only for category 2; every other pair
    ''' returns 0.
    ''' </summary>
    Public Function CheckHardcodedIF_OrgOverview(storyID As Integer, instance1id As Integer, instance2id As Integer) As Integer


        Dim i As Integer
        Dim tmpArray As New SimpleList
        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim bitRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim bitRegimeStringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))
        Dim demandsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim adjustmentTagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))
        Dim directorsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 148, 0, 0))
        Dim blnOrgStringlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 144, 0, 0))
        Dim blnDiploSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim blnRegimeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))

        Dim chosenOrgId As Integer = instance1id

        Dim orgBaseType As Integer = Val(game.Data.StringListObj(blnDiploSL).GetData(0, chosenOrgId, 1))

        Dim orgTypeId As Integer = Val(game.Data.StringListObj(blnRegimeSL).GetData(0, orgBaseType, 2))

        If storyID = 5 AndAlso orgTypeId = 1 Then Return 1
        If storyID = 17 AndAlso orgTypeId = 2 Then Return 1

        Return 0
    End Function


    ''' <summary>
    ''' Returns 1 when organisation instance1id is category 1 and the current regime holds at least
    ''' one category 2 organisation whose column 3 in blnRegimeSL equals the instance row's column 1
    ''' value.
    ''' </summary>
    Public Function CheckHardcodedIF_CouncilBudget(storyID As Integer, instance1id As Integer, instance2id As Integer) As Integer
        'you can access all given instance fields of all if items via this code: stringlist.getData(parentsiteminstance, itemindex, vertical fieldindex)


        Dim i As Integer
        Dim j As Integer
        Dim tmpOrgId As Integer
        Dim tmpOrgTypeId As Integer
        Dim tmpCheckFaktion As Integer
        Dim tmpCheckPercentage As Integer
        Dim tmpArray As New SimpleList
        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim _blnRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim blnRegimeStringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))
        Dim demandsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim adjustmentTagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))
        Dim directorsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 148, 0, 0))
        Dim blnOrgStringlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 144, 0, 0))
        Dim blnDiploSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim blnRegimeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))


        Dim instance2id2 As Integer = instance1id
        Dim tmpCheckOrgId As Integer = Val(game.Data.StringListObj(blnDiploSL).GetData(0, instance2id2, 1))


        Dim countgiven As Integer = 0

        ' regimeid repeats the lookup behind tmpCheckOrgId, so both hold column 1 of the instance
        ' row, and the category is read for that id.
        Dim regimeid As Integer = Val(game.Data.StringListObj(blnDiploSL).GetData(0, instance2id2, 1))
        Dim chosenOrgTypeCategoryGov As Integer = Val(game.Data.StringListObj(blnRegimeSL).GetData(0, regimeid, 2))


        ' A diplomacy row counts when its column 2 is the regime, its faction's category is 2, and
        ' that faction's column 3 equals tmpCheckOrgId.
        For xrow = 0 To game.Data.StringListObj(blnDiploSL).Length
            Dim xOrgId As Integer = Val(game.Data.StringListObj(blnDiploSL).Data(xrow, 0))
            Dim tmpCheckFaktion2 As Integer = Val(game.Data.StringListObj(blnDiploSL).Data(xrow, 1))
            Dim tmpCheckRegime2 As Integer = Val(game.Data.StringListObj(blnDiploSL).Data(xrow, 2))
            Dim tmpOrgCategory As Integer = Val(game.Data.StringListObj(blnRegimeSL).GetData(0, tmpCheckFaktion2, 2))
            tmpOrgTypeId = Val(game.Data.StringListObj(blnRegimeSL).GetData(0, tmpCheckFaktion2, 3))
            If tmpCheckRegime2 = _blnRegime And tmpOrgCategory = 2 And tmpOrgTypeId = tmpCheckOrgId Then countgiven += 1
        Next

        If chosenOrgTypeCategoryGov = 1 And countgiven > 0 Then Return 1
        Return 0
    End Function


    ''' <summary>
    ''' Collects every id from the regime type list that the current regime does not already hold in
    ''' the diplomacy list and whose type requirement is met, each added with weight 1.
    ''' </summary>
    Public Function Helper_GetNewOrgsPossibleList() As SimpleList
        Dim orgTypeId As Integer

        Dim bitID As Integer

        Dim StringlistName As String
        StringlistName = "SE_Data"

        Dim characterId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim faktionsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 191, 0, 0))
        Dim orgTypesSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 196, 0, 0))
        Dim posTypesSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 123, 0, 0))
        Dim directorsSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 148, 0, 0))
        Dim factionsBaseSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 144, 0, 0))
        Dim diplomacySL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 184, 0, 0))
        Dim regimeTypeSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringlistName, 188, 0, 0))
        Dim returnList As New SimpleList

        For tmpOrgCounter = 0 To game.Data.StringListObj(regimeTypeSL).Length

            Dim blnOk As Boolean = True

            bitID = Val(game.Data.StringListObj(regimeTypeSL).Data(tmpOrgCounter, 0))

            ' Any diplomacy row with column 1 equal to the id and column 2 equal to the regime
            ' excludes the id; later rows cannot set the flag back to true.
            For i1check = 0 To game.Data.StringListObj(diplomacySL).Length
                Dim tmpvalue1 As Integer = Val(game.Data.StringListObj(diplomacySL).Data(i1check, 1))
                Dim tmpvalue2 As Integer = Val(game.Data.StringListObj(diplomacySL).Data(i1check, 2))

                If tmpvalue1 = bitID AndAlso tmpvalue2 = characterId Then blnOk = False
            Next

            ' blnOk is reset so an organisation with a type must prove it is available, while
            ' column 4 at 0 or below is always allowed.
            If blnOk = True Then
                blnOk = False

                orgTypeId = Val(game.Data.StringListObj(regimeTypeSL).Data(tmpOrgCounter, 4))

                If orgTypeId > 0 Then

                    ' The directors scan runs once for each position row whose column 8 is the
                    ' regime and does not use that row's values, so any one such row is enough. A
                    ' directors row then qualifies when its category's column 14 in factionsBaseSL
                    ' equals orgTypeId and its own column 8 is below 1.
                    For i31 = 0 To game.Data.StringListObj(posTypesSL).Length
                        Dim tmpvalue4 As Integer = Val(game.Data.StringListObj(posTypesSL).Data(i31, 8))
                        If tmpvalue4 = characterId Then

                            Dim tmpvalue2 As Integer = Val(game.Data.StringListObj(posTypesSL).Data(i31, 0))

                            'check faktions population t ype
                            For i2 = 0 To game.Data.StringListObj(directorsSL).Length
                                Dim orgXTypeCategory As Integer = Val(game.Data.StringListObj(directorsSL).Data(i2, 1))
                                Dim xTypeId As Integer = Val(game.Data.StringListObj(factionsBaseSL).GetData(0, orgXTypeCategory, 14))
                                Dim orgId As Integer = Val(game.Data.StringListObj(directorsSL).Data(i2, 8))

                                If orgTypeId = xTypeId And orgId < 1 Then blnOk = True
                            Next

                        End If
                    Next
                Else : blnOk = True
                End If
            End If

            If blnOk = True Then
                returnList.Add(bitID, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        Return returnList
    End Function

End Class
