Imports System.Web
Imports System.Math
Imports System.Security.Cryptography
Imports irrKlang
Imports PdfSharp.Pdf
Imports SharpDX.Direct2D1
Imports Point = System.Drawing.Point
Imports Newtonsoft.Json
Imports System.Xml.Serialization

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Maps a numbered script check to its evaluator and returns the result as text for the event
    ''' engine. Numeric results go through Str and Trim. String results are returned unchanged. The
    ''' enr argument is read only by check 262; callers that omit it pass -1.
    ''' </summary>
    Function DoCheck(t1 As Integer, val1 As String, val2 As String, val3 As String, val4 As String, Optional enr As Integer = -1) As String

        ' Every number from 1 to 267 has a Case. Zero, negative numbers and anything above 267
        ' fall through to the "-1" at the end. A new check number needs its own Case here, or
        ' scripts using it will get "-1".
        Select Case t1
            ' t1 is compared against the Case values, and the matching Case returns at once, so no
            ' other evaluator runs for the same call. The four val strings reach each evaluator in
            ' the same order. Apart from check 212, none is converted first, so reading numbers,
            ' names or flags out of them is left to each evaluator.
            Case 1
                ' Str puts a leading space before non-negative numbers, and Trim removes it, so 5
                ' becomes "5" rather than " 5". Negative numbers keep their minus sign, so -3
                ' becomes "-3". Str always writes a period as the decimal separator, whatever the
                ' culture.
                Return Trim(Str(CheckTurn(val1, val2, val3, val4)))
            ' Every numeric check uses this same Trim(Str(...)) wrapper, and every text check
            ' returns its evaluator directly. If an evaluator changes between returning a number
            ' and returning a String, its Case has to change too. Str formats a numeric value,
            ' while a bare return relies on the implicit conversion to this method's String return
            ' type.
            Case 2
                Return Trim(Str(CheckHexOwner(val1, val2, val3, val4)))
            Case 3
                Return Trim(Str(CheckRound(val1, val2, val3, val4)))
            Case 4
                Return Trim(Str(CheckRegimeMorale(val1, val2, val3, val4)))
            Case 5
                Return Trim(Str(CheckWinner(val1, val2, val3, val4)))
            Case 6
                Return Trim(Str(CheckWar(val1, val2, val3, val4)))
            Case 7
                Return Trim(Str(CheckPeace(val1, val2, val3, val4)))
            Case 8
                Return Trim(Str(CheckUnitsFrom(val1, val2, val3, val4)))
            Case 9
                Return Trim(Str(CheckOtherPeoplePP(val1, val2, val3, val4)))

            ' If an evaluator returns a fractional value, Str writes it with a period whatever the
            ' culture, so 2.5 becomes "2.5". Val also reads only a period as the decimal point, so
            ' text produced here and later turned back with Val gives 2.5 again. Culture-aware
            ' formatting on a culture that uses a comma would not round-trip this way.
            Case 10
                Return Trim(Str(CheckRandomPercent(val1, val2, val3, val4)))
            Case 11
                Return Trim(Str(CheckLT(val1, val2, val3, val4)))
            Case 12
                Return Trim(Str(CheckSprite(val1, val2, val3, val4)))
            Case 13
                Return Trim(Str(CheckSlot(val1, val2, val3, val4)))
            Case 14
                Return Trim(Str(CheckMapWidth(val1, val2, val3, val4)))
            Case 15
                Return Trim(Str(CheckMapHeight(val1, val2, val3, val4)))
            Case 16
                Return Trim(Str(CheckYear(val1, val2, val3, val4)))
            Case 17
                Return Trim(Str(CheckMonth(val1, val2, val3, val4)))
            Case 18
                Return Trim(Str(CheckDay(val1, val2, val3, val4)))
            Case 19
                Return Trim(Str(CheckifAI(val1, val2, val3, val4)))

            ' No Case checks its inputs before calling. Empty or non-numeric val strings go to the
            ' evaluator exactly as supplied. Any result, including zero or a negative number, is
            ' formatted and returned without a range check.
            Case 20
                Return Trim(Str(CheckPolPts(val1, val2, val3, val4)))
            Case 21
                Return Trim(Str(CheckVP(val1, val2, val3, val4)))
            Case 22
                Return Trim(Str(CheckDiffDate(val1, val2, val3, val4)))
            Case 23
                Return Trim(Str(CheckSupplyNeeded(val1, val2, val3, val4)))
            Case 24
                Return Trim(Str(CheckHQFor(val1, val2, val3, val4)))
            Case 25
                Return Trim(Str(CheckSpecificPPLprod(val1, val2, val3, val4)))
            Case 26
                Return Trim(Str(CheckLocType(val1, val2, val3, val4)))
            Case 27
                Return Trim(Str(CheckHasActionCard(val1, val2, val3, val4)))
            Case 28
                Return Trim(Str(CheckDiplomaticBlock(val1, val2, val3, val4)))
            Case 29
                Return Trim(Str(CheckSleep(val1, val2, val3, val4)))

            Case 30
                Return Trim(Str(CheckHistoryHasActionCard(val1, val2, val3, val4)))
            Case 31
                Return Trim(Str(Checksftypeinarea(val1, val2, val3, val4)))
            Case 32
                Return Trim(Str(Checkpowerpointsinarea(val1, val2, val3, val4)))
            Case 33
                Return Trim(Str(Checksftypeinxy(val1, val2, val3, val4)))
            Case 34
                Return Trim(Str(CheckRegimeKills(val1, val2, val3, val4)))
            Case 35
                Return Trim(Str(CheckRegimeLosses(val1, val2, val3, val4)))
            Case 36
                Return Trim(Str(CheckRegimeProduction(val1, val2, val3, val4)))
            Case 37
                Return Trim(Str(CheckRegimeCount(val1, val2, val3, val4)))
            Case 38
                Return Trim(Str(CheckIfNeighbour(val1, val2, val3, val4)))
            Case 39
                Return Trim(Str(CheckDistance(val1, val2, val3, val4)))

            Case 40
                Return Trim(Str(Checksftypegroupinxy(val1, val2, val3, val4)))
            Case 41
                Return Trim(Str(CheckResearch(val1, val2, val3, val4)))
            Case 42
                Return Trim(Str(CheckAISpeed(val1, val2, val3, val4)))
            Case 43
                Return Trim(Str(CheckTotalUnits(val1, val2, val3, val4)))
            Case 44
                Return Trim(Str(CheckUnitOwner(val1, val2, val3, val4)))
            Case 45
                Return Trim(Str(CheckUnitHQ(val1, val2, val3, val4)))
            Case 46
                Return Trim(Str(CheckUnitX(val1, val2, val3, val4)))
            Case 47
                Return Trim(Str(CheckUnitY(val1, val2, val3, val4)))
            Case 48
                Return Trim(Str(CheckUnithistorical(val1, val2, val3, val4)))
            Case 49
                Return Trim(Str(CheckUnitishq(val1, val2, val3, val4)))
            Case 50
                Return Trim(Str(CheckRelation(val1, val2, val3, val4)))
            Case 51
                Return Trim(Str(CheckUnitInHqChain(val1, val2, val3, val4)))
            ' Cases 53 and 52 appear out of numeric order. Select Case matches by value, not
            ' position, so this order does not change which evaluator runs.
            Case 53
                Return Trim(Str(CheckUnitHQPower(val1, val2, val3, val4)))
            Case 52
                Return Trim(Str(CheckUnitCommanderStaffPercent(val1, val2, val3, val4)))
            Case 54
                Return Trim(Str(CheckFirstUnitWithHistoricalNr(val1, val2, val3, val4)))
            Case 55
                Return Trim(Str(CheckLocTypeXY(val1, val2, val3, val4)))
            Case 56
                Return Trim(Str(CheckStrucPtsXY(val1, val2, val3, val4)))
            Case 57
                Return Trim(Str(CheckClosestCommanderUnit(val1, val2, val3, val4)))
            Case 58
                ' This check and the other cases without Str return their evaluator's string
                ' directly. Their text is not trimmed or reformatted here.
                Return CheckStringlist(val1, val2, val3, val4)
            ' Text from the direct cases keeps any spaces the evaluator put at its start or end,
            ' because no Trim is applied to it. Numeric checks never carry a leading space, so
            ' code that compares results from both kinds must allow for such spaces only in the
            ' text ones.
            Case 59
                Return CheckStringReplace(val1, val2, val3, val4)

            Case 60
                Return Trim(Str(CheckRegimeVar(val1, val2, val3, val4)))
            Case 61
                Return Trim(Str(CheckCommanderTempVar(val1, val2, val3, val4)))
            Case 62
                Return CheckCommanderDescript(val1, val2, val3, val4)
            Case 63
                Return Trim(Str(CheckCommanderXP(val1, val2, val3, val4)))
            Case 64
                Return Trim(Str(CheckStringListRows(val1, val2, val3, val4)))
            Case 65
                Return Trim(Str(CheckStringListCols(val1, val2, val3, val4)))
            Case 66
                Return Trim(Str(CheckStringListLastID(val1, val2, val3, val4)))
            Case 67
                Return Trim(Str(CheckUnitRdn(val1, val2, val3, val4)))
            Case 68
                Return Trim(Str(CheckUnitSFType(val1, val2, val3, val4)))
            Case 69
                Return ReturnCRLF(val1, val2, val3, val4)


            Case 70
                Return CheckUnitName(val1, val2, val3, val4)
            Case 71
                Return Trim(Str(CheckRegimeUnitsMorale(val1, val2, val3, val4)))
            Case 72
                Return Trim(Str(CheckRegimeUnitsExperience(val1, val2, val3, val4)))
            Case 73
                Return Trim(Str(CheckUnittempOwner(val1, val2, val3, val4)))
            Case 74
                Return Trim(Str(CheckPreDef(val1, val2, val3, val4)))
            Case 75
                Return Trim(Str(CheckUnitPower(val1, val2, val3, val4)))
            Case 76
                Return Trim(Str(CheckSpecialType(val1, val2, val3, val4)))
            Case 77
                Return Trim(Str(CheckSpecialsprite(val1, val2, val3, val4)))
            Case 78
                Return Trim(Str(CheckUnitSelectable(val1, val2, val3, val4)))
            Case 79
                Return Trim(Str(CheckDistanceClosestEnemyHex(val1, val2, val3, val4)))


            Case 80
                Return Trim(Str(CheckEnemyTroopsCloseBy(val1, val2, val3, val4)))
            Case 81
                Return Trim(Str(CheckUnitmor(val1, val2, val3, val4)))
            Case 82
                Return Trim(Str(CheckSFTypeAllHP(val1, val2, val3, val4)))
            Case 83
                Return Trim(Str(CheckSFTypePower(val1, val2, val3, val4)))
            ' Checks 84 and 89 sit among numeric SFType checks but return their evaluator's text
            ' directly. If either evaluator's return type changes, this Case must gain or lose the
            ' wrapper to match. Otherwise its result would no longer follow the same format as its
            ' neighbours.
            Case 84
                Return CheckSFTypedescription(val1, val2, val3, val4)
            Case 85
                Return Trim(Str(CheckSFTypeHP(val1, val2, val3, val4)))

            Case 86
                Return Trim(Str(CheckSFTypeMoveType(val1, val2, val3, val4)))
            Case 87
                Return Trim(Str(CheckSFTypeMoveRedux(val1, val2, val3, val4)))
            Case 88
                Return Trim(Str(CheckSFTypeModelLastState(val1, val2, val3, val4)))

            Case 89
                Return CheckSFTypelogo(val1, val2, val3, val4)

            Case 90
                Return Trim(Str(CheckSFTypeMark(val1, val2, val3, val4)))
            Case 91
                Return Trim(Str(CheckItemTypeCost(val1, val2, val3, val4)))
            Case 92
                Return Trim(Str(CheckSFTypeFuelUse(val1, val2, val3, val4)))
            Case 93
                Return Trim(Str(CheckGameVar(val1, val2, val3, val4)))
            Case 94
                Return Trim(Str(CheckTempVar(val1, val2, val3, val4)))
            Case 95
                Return Trim(Str(CheckRegimePeople(val1, val2, val3, val4)))
            Case 96
                Return Trim(Str(CheckSFTypeVar(val1, val2, val3, val4)))
            Case 97
                Return Trim(Str(CheckSFTypeItem(val1, val2, val3, val4)))
            Case 98
                Return Trim(Str(CheckHexVP(val1, val2, val3, val4)))
            Case 99
                Return Trim(Str(CheckDipOffer(val1, val2, val3, val4)))


            ' If an evaluator returns an integer type, Str writes no decimal part and no grouping
            ' separators, so 1000 becomes "1000". A Double holding a whole value, such as 3.0,
            ' also prints as "3".
            Case 100
                Return Trim(Str(CheckProduction(val1, val2, val3, val4)))
            Case 101
                Return Trim(Str(CheckDefinedArea(val1, val2, val3, val4)))
            Case 102
                Return Trim(Str(CheckHexPeople(val1, val2, val3, val4)))

            Case 103
                Return Trim(Str(CheckRegimeProducingPP(val1, val2, val3, val4)))
            Case 104
                Return Trim(Str(CheckNonSleepReg(val1, val2, val3, val4)))

            Case 105
                Return Trim(Str(CheckAIGetFriendlyStrength(val1, val2, val3, val4)))
            Case 106
                Return Trim(Str(CheckAIGetEnemyStrength(val1, val2, val3, val4)))
            Case 107
                Return Trim(Str(CheckAIGetEnemyEntrench(val1, val2, val3, val4)))
            Case 108
                Return Trim(Str(CheckCalcPercent(val1, val2, val3, val4)))
            Case 109
                Return Trim(Str(CheckLocCounter(val1, val2, val3, val4)))

            Case 110
                Return Trim(Str(CheckLocX(val1, val2, val3, val4)))
            Case 111
                Return Trim(Str(CheckLocY(val1, val2, val3, val4)))
            Case 112
                Return Trim(Str(CheckAISeaTarget(val1, val2, val3, val4)))

            Case 113
                Return Trim(Str(CheckMaxFuelUsed(val1, val2, val3, val4)))
            Case 114
                Return Trim(Str(CheckCanLocProduce(val1, val2, val3, val4)))
            Case 115
                Return CheckHexName(val1, val2, val3, val4)

            Case 116
                Return CheckLocName(val1, val2, val3, val4)
            Case 117
                Return Trim(Str(CheckHexLocNr(val1, val2, val3, val4)))
            Case 118
                Return Trim(Str(CheckHexUnitCounter(val1, val2, val3, val4)))
            Case 119
                Return Trim(Str(CheckHexUnit(val1, val2, val3, val4)))

            Case 120
                Return Trim(Str(CheckStringLength(val1, val2, val3, val4)))
            Case 121
                Return Trim(Str(CheckUnitStaffPercent(val1, val2, val3, val4)))
            Case 122
                Return Trim(Str(CheckSFTypeRatio(val1, val2, val3, val4)))
            Case 123
                Return CheckSFTypeName(val1, val2, val3, val4)
            Case 124
                Return Trim(Str(CheckRoadType(val1, val2, val3, val4)))
            Case 125
                Return Trim(Str(CheckRiverType(val1, val2, val3, val4)))
            Case 126
                Return Trim(Str(CheckBridgeType(val1, val2, val3, val4)))
            Case 127
                Return Trim(Str(CheckHisVar(val1, val2, val3, val4)))
            Case 128
                Return Trim(Str(CheckUnitRecon(val1, val2, val3, val4)))
            Case 129
                Return Trim(Str(CheckRoadTypeSpecific(val1, val2, val3, val4)))

            Case 130
                Return Trim(Str(Checkhistoricalunitaveragexp(val1, val2, val3, val4)))
            Case 131
                ' Checks 131, 132, 206 and 242 format their results with Str, while checks 58 and
                ' 220 return their evaluator's text. Which kind of result a stringlist check gives
                ' is therefore set by its Case here.
                Return Trim(Str(CheckRandomStringlist(val1, val2, val3, val4)))
            Case 132
                Return Trim(Str(CheckFindInStringlist(val1, val2, val3, val4)))
            Case 133
                Return Trim(Str(CheckTotalHistoricalUnits(val1, val2, val3, val4)))
            Case 134
                Return Trim(Str(CheckGetHistoricalUnit(val1, val2, val3, val4)))
            Case 135
                Return Trim(Str(CheckHistoricalUnitRegime(val1, val2, val3, val4)))
            Case 136
                Return Trim(Str(CheckPeopleUnderHQ(val1, val2, val3, val4)))
            Case 137
                Return Trim(Str(CheckHistoricalUnitPeople(val1, val2, val3, val4)))
            Case 138
                Return Trim(Str(CheckHistoricalUnitType(val1, val2, val3, val4)))
            Case 139
                Return Trim(Str(CheckHistoricalUnitOfficer(val1, val2, val3, val4)))

            Case 140
                Return Trim(Str(CheckCompareString(val1, val2, val3, val4)))
            Case 141
                Return Trim(Str(CheckMin(val1, val2, val3, val4)))
            Case 142
                Return Trim(Str(CheckMax(val1, val2, val3, val4)))
            ' This result goes through Str like the other wrapped checks, so it is formatted as a
            ' number. Checks 70, 115 and 116 instead return their evaluator's text directly. The
            ' return form is fixed per Case, whatever the evaluator is called.
            Case 143
                Return Trim(Str(CheckHistoricalUnitName(val1, val2, val3, val4)))
            Case 144
                Return Trim(Str(CheckHistoricalUnitSubparts(val1, val2, val3, val4)))
            Case 145
                Return Trim(Str(CheckTotalSupplyUse(val1, val2, val3, val4)))
            Case 146
                Return Trim(Str(CheckUnitAP(val1, val2, val3, val4)))
            Case 147
                Return Trim(Str(CheckPbemPlayer(val1, val2, val3, val4)))
            Case 148
                Return Trim(Str(CheckDrawGame(val1, val2, val3, val4)))
            Case 149
                Return Trim(Str(CheckTotalActioncards(val1, val2, val3, val4)))

            Case 150
                Return Trim(Str(CheckAICombatMod(val1, val2, val3, val4)))
            Case 151
                Return Trim(Str(CheckIsUnitAPreDef(val1, val2, val3, val4)))
            Case 152
                Return Trim(Str(Checkrulevar(val1, val2, val3, val4)))
            Case 153
                Return Trim(Str(CheckUnitXP(val1, val2, val3, val4)))
            Case 154
                Return CheckGetCommanderName(val1, val2, val3, val4)

            Case 155
                Return Trim(Str(CheckFindCommanderName(val1, val2, val3, val4)))
            Case 156
                Return Trim(Str(CheckUnitHQChanged(val1, val2, val3, val4)))
            Case 157
                Return Trim(Str(CheckHistoricalUnitAirNavy(val1, val2, val3, val4)))
            Case 158
                Return Trim(Str(CheckHexLocationProperty(val1, val2, val3, val4)))
            Case 159
                Return Trim(Str(CheckStringlistID(val1, val2, val3, val4)))
            ' Checks 160 and 172 to 181 return library variable text directly. A library variable
            ' holding a number therefore arrives in whatever format its evaluator produced, not in
            ' the trimmed Str form. Spacing and decimal style follow that evaluator rather than
            ' this method.
            Case 160
                Return CheckLibVarGlobal(val1, val2, val3, val4)
            Case 161
                Return Trim(Str(CheckGetEventPic(val1, val2, val3, val4)))
            Case 162
                Return Trim(Str(CheckGetSmallPic(val1, val2, val3, val4)))
            ' Checks 163, 164 and 263 return date text directly, so the layout of a date depends
            ' only on those evaluators. Nothing in this method adjusts it for culture or trims it.
            Case 163
                Return CheckGetCurrentDateString(val1, val2, val3, val4)
            Case 164
                Return CheckGetDateString(val1, val2, val3, val4)
            Case 165
                Return Trim(Str(CheckGetHistoricalIdByLib(val1, val2, val3, val4)))
            Case 166
                Return Trim(Str(CheckGetHistoricalIdForCommanderByLib(val1, val2, val3, val4)))
            Case 167
                Return Trim(Str(CheckGetPeopleByLib(val1, val2, val3, val4)))
            Case 168
                Return Trim(Str(CheckGetRegimeByLib(val1, val2, val3, val4)))
            Case 169
                Return Trim(Str(CheckGetSFTypeByLib(val1, val2, val3, val4)))


            Case 170
                Return Trim(Str(CheckGetEventByLib(val1, val2, val3, val4)))
            Case 171
                Return Trim(Str(CheckGetCardByLib(val1, val2, val3, val4)))
            Case 172
                Return CheckLibVarHistorical(val1, val2, val3, val4)
            Case 173
                Return CheckLibVarLandscape(val1, val2, val3, val4)
            Case 174
                Return CheckLibVarPeople(val1, val2, val3, val4)
            Case 175
                Return CheckLibVarRegime(val1, val2, val3, val4)
            Case 176
                Return CheckLibVarRiver(val1, val2, val3, val4)
            Case 177
                Return CheckLibVarRoad(val1, val2, val3, val4)
            Case 178
                Return CheckLibVarSFType(val1, val2, val3, val4)
            Case 179
                Return CheckLibVarLocType(val1, val2, val3, val4)
            ' Cases 181 and 180 appear in reverse order. Since matching is by value, each number
            ' still reaches its own evaluator.
            Case 181
                Return CheckLibVarCommander(val1, val2, val3, val4)
            Case 180
                Return CheckLibVarHex(val1, val2, val3, val4)

            Case 182
                Return Trim(Str(CheckSFTypeVisible(val1, val2, val3, val4)))
            Case 183
                Return Trim(Str(CheckSFTypeCounter(val1, val2, val3, val4)))
            Case 184
                Return Trim(Str(CheckSFTypeTheaterOrGroup(val1, val2, val3, val4)))
            Case 185
                Return Trim(Str(CheckHistoricalModel(val1, val2, val3, val4)))
            Case 186
                Return CheckRegimeName(val1, val2, val3, val4)
            Case 187
                Return Trim(Str(CheckUnitActivity(val1, val2, val3, val4)))
            Case 188
                Return Trim(Str(CheckGetPreDefByLib(val1, val2, val3, val4)))
            ' Check 189 hands back its evaluator's string unchanged, while the variable checks 93,
            ' 94 and 127 format their values through Str. The two groups therefore return text in
            ' different forms, and a script must use the check number whose format it expects.
            Case 189
                Return CheckGetTempString(val1, val2, val3, val4)


            Case 190
                Return Trim(Str(CheckPopupSkipped(val1, val2, val3, val4)))
            Case 191
                Return Trim(Str(CheckUnitVisibleToPlayer(val1, val2, val3, val4)))
            Case 192
                Return Trim(Str(CheckFow(val1, val2, val3, val4)))
            Case 193
                Return Trim(Str(CheckMoveOriginX(val1, val2, val3, val4)))
            Case 194
                Return Trim(Str(CheckMoveOriginY(val1, val2, val3, val4)))
            Case 195
                Return Trim(Str(CheckActionCardPPCost(val1, val2, val3, val4)))
            Case 196
                Return Trim(Str(CheckGetHistoricalUnitSlot(val1, val2, val3, val4)))
            Case 197
                Return Trim(Str(CheckActionCardTempVar(val1, val2, val3, val4)))
            Case 198
                Return CheckGetCardLib(val1, val2, val3, val4)
            Case 199
                Return Trim(Str(CheckGetCommanderPool(val1, val2, val3, val4)))

            Case 200
                Return Trim(Str(CheckModulo(val1, val2, val3, val4)))
            Case 201
                Return Trim(Str(CheckSlotOwnerPercentage(val1, val2, val3, val4)))
            Case 202
                Return Trim(Str(CheckSlotNotInAIList(val1, val2, val3, val4)))
            Case 203
                Return Trim(Str(CheckSlotFirstXY(val1, val2, val3, val4)))
            Case 204
                Return Trim(Str(CheckAbs(val1, val2, val3, val4)))
            Case 205
                Return CheckSubString(val1, val2, val3, val4)
            Case 206
                Return Trim(Str(CheckRandomStringlist2(val1, val2, val3, val4)))
            Case 207
                Return CheckAppendString(val1, val2, val3, val4)
            Case 208
                Return CheckCapitalize(val1, val2, val3, val4)
            Case 209
                Return Trim(Str(CheckUnitEntr(val1, val2, val3, val4)))

            Case 210
                Return Trim(Str(CheckImportStringList(val1, val2, val3, val4)))
            Case 211
                Return Trim(Str(CheckUnitIntegrity(val1, val2, val3, val4)))
            ' Val also turns an empty val2 into 0 and reads only a period as the decimal point, so
            ' "1.5" becomes 1.5 but "1,5" becomes 1. If the evaluator's parameter has an integer
            ' type, the Double from Val is converted once more when it is passed.
            Case 212
                ' Only this check converts val2 with Val before the call. Text that does not start
                ' with a number gives 0, so for example "abc" becomes 0 and "12x" becomes 12.
                Return Trim(Str(CheckUnitSupplyConsumption(val1, Val(val2), val3, val4)))
            ' Like every Case except 266, this one always returns. Checks 213, 215, 220, 232, 245
            ' and 259 therefore never reach the "-1" after End Select. A "-1" from any of them
            ' comes from its evaluator, not from an unknown check number.
            Case 213
                Return CheckKey(val1, val2, val3, val4)
            Case 214
                Return Trim(Str(CheckTextHeight(val1, val2, val3, val4)))
            Case 215
                Return CheckUDSKey(val1, val2, val3, val4)
            Case 216
                Return Trim(Str(CheckAreaslotWaterLevel(val1, val2, val3, val4)))
            Case 217
                Return Trim(Str(CheckAreaslotSpecial(val1, val2, val3, val4)))
            Case 218
                Return Trim(Str(CheckSqrt(val1, val2, val3, val4)))
            Case 219
                Return Trim(Str(CheckRandomNumber(val1, val2, val3, val4)))

            Case 220
                Return CheckStringlistQuick(val1, val2, val3, val4)
            Case 221
                Return Trim(Str(CheckAreaCount(val1, val2, val3, val4)))
            Case 222
                Return Trim(Str(CheckPercentage(val1, val2, val3, val4)))
            Case 223
                Return Trim(Str(CheckNeighbour(val1, val2, val3, val4)))
            Case 224
                Return CheckStringPart(val1, val2, val3, val4)
            Case 225
                Return Trim(Str(CheckStringPartCounter(val1, val2, val3, val4)))
            Case 226
                Return Trim(Str(CheckSqrt2(val1, val2, val3, val4)))
            Case 227
                Return CheckDecimal(val1, val2, val3, val4)
            Case 228
                Return CheckLogicPart(val1, val2, val3, val4)
            Case 229
                Return Trim(Str(CheckKeyExists(val1, val2, val3, val4)))

            Case 230
                Return Trim(Str(CheckDynamicTextHeight(val1, val2, val3, val4)))
            Case 231
                Return CheckReplaceFlags(val1, val2, val3, val4)
            Case 232
                Return CheckLookupValue(val1, val2, val3, val4)
            Case 233
                Return Trim(Str(CheckFirstActionCardWith(val1, val2, val3, val4)))
            ' If CheckMultiplyByVerySmallNumber returns a Double, Str uses exponent notation for
            ' very small magnitudes, so 0.000001 becomes "1E-06". Val reads that notation back as
            ' the same number. Code that expects only digits and a period would misread it.
            Case 234
                Return Trim(Str(CheckMultiplyByVerySmallNumber(val1, val2, val3, val4)))
            Case 235
                Return Trim(Str(CheckSqrt3(val1, val2, val3, val4)))
            ' Checks 227 and 236 sit among numeric checks but return without Str. If such an
            ' evaluator returned a number rather than a String, the implicit conversion to this
            ' method's String result would use the current culture's decimal separator. Str, by
            ' contrast, always writes a period.
            Case 236
                Return CheckPowerLong(val1, val2, val3, val4)
            Case 237
                Return Trim(Str(CheckStringlistTotal(val1, val2, val3, val4)))
            Case 238
                Return Trim(Str(CheckRegimeID(val1, val2, val3, val4)))
            Case 239
                Return Trim(Str(CheckLocationID(val1, val2, val3, val4)))
            Case 240
                Return Trim(Str(CheckLocationSlot(val1, val2, val3, val4)))
            Case 241
                Return Trim(Str(CheckRegimeSlot(val1, val2, val3, val4)))
            Case 242
                Return Trim(Str(CheckFindInStringlist2(val1, val2, val3, val4)))
            Case 243
                Return Trim(Str(CheckLocationItem(val1, val2, val3, val4)))
            Case 244
                Return Trim(Str(CheckUnitItem(val1, val2, val3, val4)))
            Case 245
                Return CheckDoubleKey(val1, val2, val3, val4)
            Case 246
                Return Trim(Str(CheckDoubleKeyExists(val1, val2, val3, val4)))
            Case 247
                ' The fifth argument is always Nothing when the call comes through DoCheck.
                Return Trim(Str(CheckLogicStringStart(val1, val2, val3, val4, Nothing)))
            Case 248
                ' Visual Basic ignores case in identifiers. The lower-case first letter of
                ' checkLIS here, and of checkHardcodedIF and checkSFTypeLandscapeMod, has no
                ' effect on which method is called.
                Return Trim(Str(checkLIS(val1, val2, val3, val4)))
            Case 249
                ' The fifth argument is always -1 when the call comes through DoCheck.
                Return Trim(Str(checkHardcodedIF(val1, val2, val3, val4, -1)))
            Case 250
                Return Trim(Str(CheckGetReinfByLib(val1, val2, val3, val4)))
            Case 251
                Return Trim(Str(CheckSFTypeFav(val1, val2, val3, val4)))
            Case 252
                Return Trim(Str(CheckSFTypeArtPower(val1, val2, val3, val4)))
            Case 253
                Return Trim(Str(CheckSFTypeStat(val1, val2, val3, val4)))

            Case 254
                Return Trim(Str(checkSFTypeLandscapeMod(val1, val2, val3, val4)))
            Case 255
                Return Trim(Str(CheckTextWidth(val1, val2, val3, val4)))
            Case 256
                Return Trim(Str(CheckSuperAdmin(val1, val2, val3, val4)))
            Case 257
                Return Trim(Str(CheckHexLocNr2(val1, val2, val3, val4)))
            ' Checks 55 and 258, and likewise 117 and 257, are separate numbers with their own
            ' evaluators. Changing one member of such a pair leaves the results of the other
            ' unchanged for the scripts that use it.
            Case 258
                Return Trim(Str(CheckLocTypeXY2(val1, val2, val3, val4)))
            Case 259
                Return CheckTempUDSKey(val1, val2, val3, val4)
            Case 260
                Return CheckGetSFTypeLib(val1, val2, val3, val4)
            Case 261
                Return Trim(Str(CheckDLC(val1, val2, val3, val4)))
            Case 262
                ' All four val arguments are ignored here, and the result depends only on enr.
                ' When the caller did not supply enr, the evaluator receives -1.
                Return CheckGetEventLib(enr)

            Case 263
                Return CheckGetDateStringForRoundX(val1, val2, val3, val4)
            ' CheckTempUDSKeyExists is returned directly, while checks 229 and 246 go through Str.
            ' The text from check 264 therefore follows its evaluator's own format and need not
            ' match theirs.
            Case 264
                Return CheckTempUDSKeyExists(val1, val2, val3, val4)
            Case 265
                Return Trim(Str(CheckSubProduct(val1, val2, val3, val4)))

            Case 266
                ' When republicaObj is Nothing, this case does not return. Control leaves the
                ' Select and the result is "-1", the same as for an unknown check number.
                If Not IsNothing(republicaObj) Then
                    ' This call passes only the four val strings, while the unqualified
                    ' checkHardcodedIF at check 249 also receives -1 as a fifth argument. The two
                    ' calls go to different receivers and are reached by different check numbers.
                    Return Trim(Str(republicaObj.checkHardcodedIF(val1, val2, val3, val4)))
                End If

            ' Check 267 is the highest handled number. Because Cases are matched by value, a new
            ' Case can go anywhere in the list. Its number must not repeat one already used, since
            ' Select Case runs only the first Case that matches and a duplicate would never be
            ' reached.
            Case 267
                Return Trim(Str(CheckSpecialCalculus(val1, val2, val3, val4)))

        End Select
        ' Reached for check numbers with no Case and for check 266 without republicaObj. A check
        ' whose own result is -1 also produces "-1", so the text alone does not show which of
        ' these happened.
        Return "-1"
    End Function


End Class
