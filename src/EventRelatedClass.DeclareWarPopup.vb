' Builds the confirmation popup shown before the regime whose turn it is invades the owner of the
' hex held in game.Data.TempVar(2) and TempVar(3). The method reads relation, treaty and overlord
' data from string lists. It turns them into dice of Happiness, Loyalty and Political damage plus
' a Fist Profile percentage, adding each rule's share into four running totals. Those totals drive
' the explanatory text, hidden popup values and the predicted relation changes of involved
' characters, which are drawn as portraits. It ends with Yes/No buttons, and the Yes button may
' carry a PP cost. All layout flows top-down through startY, so each block must be added in the
' order written.
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_DeclareWar_Popup(feedback As Integer)
        'Variables
        Dim SeString As String = "SE_Data"
        Dim SeIoString As String = "SE_IO"
        Dim SePresentString As String = "SE_Present"

        ' Each string-list lookup below resolves a library index to a string list slot once, so
        ' later reads can index game.Data.StringListObj directly.
        Dim hardCodedEventIoId As Integer = CheckStringlistID(SeIoString, 158, 0, 0)

        Dim relationDecisionEconomySlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 123, 0, 0))
        Dim relationDecisionRelationsEconomySlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 196, 0, 0))
        Dim relationDecisionHappinessEffectsSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 160, 0, 0))
        Dim relationTargetConfigurationSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 148, 0, 0))
        Dim relationDecisionEndTurnEffectsSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 144, 0, 0))
        Dim relationTargetWeightCompuSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 149, 0, 0))
        Dim relationDecisionCompuSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 166, 0, 0))
        Dim relationJoinableIssuesComputerSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 210, 0, 0))
        Dim relationDecisionHistoryComputerSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 275, 0, 0))
        Dim relationRelationsEconomySlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 288, 0, 0))
        Dim relationTreatyExpectedImprovementComputerSlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeString, 143, 0, 0))

        'asset target#
        Dim casusBelliWithBack As Integer = CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), SeString, "Zones")
        Dim px As Integer = game.Data.TempVar(2)
        Dim py As Integer = game.Data.TempVar(3)
        ' The defender is whoever owns the clicked hex on map 0; targetId is a regime index, while
        ' actorId and targetDefendingId are the regimes' id values used as keys in the string
        ' lists.
        Dim targetId As Integer = game.Data.MapObj(0).HexObj(px, py).Regime
        Dim actorId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim targetDefendingId As Integer = game.Data.RegimeObj(targetId).id
        Dim compuCoreId As Integer = CheckRegimeSlot(actorId, 0, 0, 0)


        'assign local helper vars
        Dim i, feedback2, relation As Integer
        ' protectorId stays -1 here because locationUd is never assigned before the check below.
        Dim protectorId As Integer = -1
        Dim locationUd As Integer
        Dim atWar As Boolean
        Dim isIndependent As Boolean
        Dim atDipPact As Integer
        ' Four running totals, added to by every rule: fallout is Happiness dice, fallout2 Loyalty
        ' dice, fallout3 Political dice and fallout4 the Fist Profile percentage.
        Dim fallout As Integer = 0
        Dim fallout2 As Integer = 0
        Dim fallout3 As Integer = 0
        Dim fallout4 As Integer = 0

        If locationUd > 0 Then
            protectorId = game.HandyFunctionsObj.GetLocationByID(locationUd)
        End If

        'assign fist color
        Dim currentColNr As IO_ColNr = IO_ColNr.White

        'Add SE login
        Dim presentSeLoginId As Integer = CheckStringlistID(SePresentString, 165, 0, 0)
        ' This runs before the rebel redirection further down, so the key receives the regime that
        ' owns the clicked hex, not the rebels' master.
        ExecKey(presentSeLoginId, "REGIME", targetId.ToString, "", "")


        'set the UDS key once
        SetUDSKey("POPUP", 1)

        IO_AddClear()
        IO_AddHidden("FROMPOPUP", 1)

        'initial position
        Dim startX As Integer = 50
        Dim startY As Integer = 50
        Dim rightBorder As Integer = 800



        'insert head title
        Dim headerString As String = "Declare war"
        ' startX - 1 nudges the title one pixel left of the body text; startY then advances a
        ' fixed 40 because the title height is not measured.
        IO_AddText(headerString, startX - 1, startY, rightBorder, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        startY += 40


        ' Column 1 of this list holds a type code for the defending regime; the branches below
        ' read codes 1, 2 and 3.
        Dim playerType As Integer = Val(game.Data.StringListObj(relationTreatyExpectedImprovementComputerSlId).GetData(0, targetDefendingId, 1))
        Dim foreignRegimeMasterId As Integer
        foreignRegimeMasterId = Val(game.Data.StringListObj(relationTreatyExpectedImprovementComputerSlId).GetData(0, targetDefendingId, 11))
        Dim isRebelSubRuTg As Boolean = False
        Dim rebeLeaderRegUD As Integer = -1


        ' Precedence makes this (playerType = 3 And master > 0) AndAlso GetRegimeByID(master) > 1,
        ' so the regime lookup only runs when a positive master id exists.
        If playerType = 3 And foreignRegimeMasterId > 0 AndAlso game.HandyFunctionsObj.GetRegimeByID(foreignRegimeMasterId) > 1 Then
            Dim foreignRegimeMasterRegUD As Integer = game.HandyFunctionsObj.GetRegimeByID(foreignRegimeMasterId)
            If foreignRegimeMasterRegUD > 0 Then
                ' The redirection only happens when the master regime is active (Sleep is False)
                ' and is not the attacker itself. Attacking rebels of your own master regime keeps
                ' the rebels as the target.
                If game.Data.RegimeObj(foreignRegimeMasterRegUD).Sleep = False AndAlso Not actorId = foreignRegimeMasterId Then
                    'we are attacking rebels
                    isRebelSubRuTg = True
                    ' rebeLeaderRegUD keeps the rebels' regime index only for the explanatory
                    ' sentence; every later rule is judged against the master.
                    rebeLeaderRegUD = targetId
                    'replace target id with actual target 
                    targetDefendingId = foreignRegimeMasterId
                    targetId = game.HandyFunctionsObj.GetRegimeByID(targetDefendingId)
                    playerType = 1
                End If
            End If
        End If

        ' GetData3 matches actor in column 1, target in column 2 and the key "relation" in column
        ' 3, then returns that row's value; Val turns a missing or non-numeric entry into 0.
        relation = Val(game.Data.StringListObj(relationDecisionHistoryComputerSlId).GetData3(0, actorId, 1, targetDefendingId, 2, "relation", 3))

        ' A target with no master or protector reads as 0 here, which the checks below treat as
        ' "none" through their > 0 and < 1 tests.
        Dim targetRegUdMaster As Integer = Val(game.Data.StringListObj(relationJoinableIssuesComputerSlId).GetData2(0, targetDefendingId, 1, "master", 2))
        Dim targetRegUdProtector As Integer = Val(game.Data.StringListObj(relationJoinableIssuesComputerSlId).GetData2(0, targetDefendingId, 1, "protector", 2))
        ' playerType is read again for the possibly redirected targetDefendingId, so in the rebel
        ' case the master's own code decides the branch, replacing the 1 set above.
        playerType = Val(game.Data.StringListObj(relationTreatyExpectedImprovementComputerSlId).GetData(0, targetDefendingId, 1))


        'get some basic values we will reuse
        atWar = False
        isIndependent = False
        ' Code 2 selects the branch that also weighs client and protectorate ties; code 1 only
        ' sets isIndependent, which later flips the involved-character query and allows the
        ' computer reaction.
        If playerType = 2 Then
            atWar = True
        End If
        If playerType = 1 Then
            'target is independent
            isIndependent = True
        End If
        ' atDipPact is compared with 1, 2 and 3 below; any other value adds no treaty penalty.
        atDipPact = Val(game.Data.StringListObj(relationDecisionHistoryComputerSlId).GetData3(0, actorId, 1, targetDefendingId, 2, "dipPact", 3))

        headerString = ""
        ' With law 114 the relation is pulled halfway toward 100 before any bracket is chosen. For
        ' example 40 becomes 70 and 0 becomes 50. The division yields a Double that is rounded
        ' back to Integer, so 141/2 = 70.5 becomes 70.
        If game.EventRelatedObj.Helper_HasLaw(114, actorId) = True Then
            relation = (relation + 100) / 2
        End If

        Dim loopX As Integer
        ' Both branches share the same structure: a relation bracket, one structural penalty,
        ' totals, an optional autocracy reduction and a summary. The damage locals are declared
        ' inside each branch and start at 0.
        If atWar = True Then


            Dim tmpString As String = ""
            Dim happinessDamage As Integer
            Dim loyaltyDamage As Integer
            Dim politicalDamage As Integer
            Dim fistProfileIncrease As Integer
            'General case: rapport
            If relation >= 0 And relation <= 30 Then
                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 3
                tmpString = "very low"
            End If
            If relation >= 31 And relation <= 40 Then
                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 6
                tmpString = "low"
            End If
            If relation >= 41 And relation <= 50 Then
                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 9
                tmpString = "average"
            End If
            If relation >= 51 And relation <= 70 Then
                happinessDamage = 1
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 12
                tmpString = "good"
            End If
            If relation >= 71 And relation <= 90 Then
                happinessDamage = 1
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 15
                tmpString = "very good"
            End If
            If relation >= 91 And relation <= 999 Then
                happinessDamage = 2
                loyaltyDamage = 1
                politicalDamage = 0
                fistProfileIncrease = 18
                tmpString = "excellent"
            End If
            ' The numeric relation is appended even when no bracket matched, but it is only shown
            ' if one of the damages is positive.
            tmpString += "(" + relation.ToString + ")"
            If happinessDamage > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + happinessDamage.ToString + "d10 of Happiness damage if you invade."
                headerString += vbCrLf
            End If
            If loyaltyDamage > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + loyaltyDamage.ToString + "d10 of Loyalty damage if you invade."
                headerString += vbCrLf
            End If
            If politicalDamage > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + politicalDamage.ToString + "d10 of Political damage if you invade."
                headerString += vbCrLf
            End If
            If fistProfileIncrease > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + fistProfileIncrease.ToString + "% your Fist Profile if you invade."
                headerString += vbCrLf
            End If
            fallout += happinessDamage
            fallout2 += loyaltyDamage
            fallout3 += politicalDamage
            fallout4 += fistProfileIncrease

            ' The accumulators already hold this rule's share, so the per-rule values are reset
            ' before the next rule is evaluated.
            happinessDamage = 0
            loyaltyDamage = 0
            politicalDamage = 0
            fistProfileIncrease = 0
            tmpString = ""

            ' Master takes precedence over protector. A target that lists the attacker as both is
            ' charged only the larger client-state penalty.
            If atWar = True And targetRegUdMaster = actorId Then
                happinessDamage = 12
                loyaltyDamage = 8
                politicalDamage = 8
                fistProfileIncrease = 10
                tmpString = "Invading a client state of which you are the master causes a lot of fallout."
            Else
                If atWar = True And targetRegUdProtector = actorId Then
                    happinessDamage = 8
                    loyaltyDamage = 4
                    politicalDamage = 4
                    fistProfileIncrease = 5
                    tmpString = "Invading a protectorate of which you are the protector causes fallout."
                End If
            End If
            If tmpString.Length > 0 Then
                headerString += tmpString
                If happinessDamage > 0 Then
                    headerString += " Gives you " + happinessDamage.ToString + "d10 of Happiness damage if you invade. "
                End If
                If loyaltyDamage > 0 Then
                    headerString += " Gives you " + loyaltyDamage.ToString + "d10 of Loyalty damage if you invade. "
                End If
                If politicalDamage > 0 Then
                    headerString += " Gives you " + politicalDamage.ToString + "d10 of Political damage if you invade. "
                End If
                If fistProfileIncrease > 0 Then
                    headerString += " And gives you " + fistProfileIncrease.ToString + "% increase of Fist Profile. "
                End If
                headerString += vbCrLf
            End If
            fallout += happinessDamage
            fallout2 += loyaltyDamage
            fallout3 += politicalDamage
            fallout4 += fistProfileIncrease


            tmpString = ""
            ' If both a master and a protector exist, only the master is named and used. If only a
            ' protector exists, it is copied into targetRegUdMaster so the block below judges the
            ' protector instead.
            If targetRegUdMaster > 0 Then
                tmpString += "This minor is a client of " + game.Data.RegimeObj(game.HandyFunctionsObj.GetRegimeByID(targetRegUdMaster)).Name + "." + vbCrLf
            End If
            If targetRegUdProtector > 0 And targetRegUdMaster < 1 Then
                targetRegUdMaster = targetRegUdProtector
                tmpString += "This Minor is protected by " + game.Data.RegimeObj(game.HandyFunctionsObj.GetRegimeByID(targetRegUdMaster)).Name + "." + vbCrLf
            End If
            ' When the overlord is the attacker itself, its penalty was already charged above, so
            ' the overlord relation and treaty rules are skipped.
            If targetRegUdMaster > 0 And Not targetRegUdMaster = actorId Then
                headerString += vbCrLf + tmpString
                ' From here on, relation and atDipPact describe the attacker's ties with the
                ' overlord, not with the minor. The law 114 adjustment is not applied to this
                ' re-read value.
                relation = Val(game.Data.StringListObj(relationDecisionHistoryComputerSlId).GetData3(0, actorId, 1, targetRegUdMaster, 2, "relation", 3))
                atDipPact = Val(game.Data.StringListObj(relationDecisionHistoryComputerSlId).GetData3(0, actorId, 1, targetRegUdMaster, 2, "dipPact", 3))

                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 0
                tmpString = ""
                tmpString = ""
                ' This finer ten-point table is harsher than the one used for the minor. For
                ' example an overlord relation of 75 adds 8 Happiness, 2 Loyalty and 1 Political
                ' die plus 24%.
                If relation >= 0 And relation <= 10 Then
                    happinessDamage = 0
                    loyaltyDamage = 0
                    politicalDamage = 0
                    fistProfileIncrease = 3
                    tmpString = "rock bottom"
                End If
                If relation >= 11 And relation <= 20 Then
                    happinessDamage = 0
                    loyaltyDamage = 0
                    politicalDamage = 0
                    fistProfileIncrease = 6
                    tmpString = "extremely low"
                End If
                If relation >= 21 And relation <= 30 Then
                    happinessDamage = 0
                    loyaltyDamage = 0
                    politicalDamage = 0
                    fistProfileIncrease = 9
                    tmpString = "very low"
                End If
                If relation >= 31 And relation <= 40 Then
                    happinessDamage = 1
                    loyaltyDamage = 0
                    politicalDamage = 0
                    fistProfileIncrease = 12
                    tmpString = "rather low"
                End If
                If relation >= 41 And relation <= 50 Then
                    happinessDamage = 1
                    loyaltyDamage = 0
                    politicalDamage = 0
                    fistProfileIncrease = 15
                    tmpString = "below average"
                End If
                If relation >= 51 And relation <= 60 Then
                    happinessDamage = 2
                    loyaltyDamage = 1
                    politicalDamage = 0
                    fistProfileIncrease = 18
                    tmpString = "average"
                End If
                If relation >= 61 And relation <= 70 Then
                    happinessDamage = 4
                    loyaltyDamage = 1
                    politicalDamage = 0
                    fistProfileIncrease = 21
                    tmpString = "above average"
                End If
                If relation >= 71 And relation <= 80 Then
                    happinessDamage = 8
                    loyaltyDamage = 2
                    politicalDamage = 1
                    fistProfileIncrease = 24
                    tmpString = "good"
                End If
                If relation >= 81 And relation <= 90 Then
                    happinessDamage = 12
                    loyaltyDamage = 4
                    politicalDamage = 1
                    fistProfileIncrease = 27
                    tmpString = "very good"
                End If
                If relation >= 91 And relation <= 999 Then
                    happinessDamage = 16
                    loyaltyDamage = 8
                    politicalDamage = 2
                    fistProfileIncrease = 30
                    tmpString = "extremely good"
                End If
                tmpString += "(" + relation.ToString + ")"
                If happinessDamage > 0 Then
                    headerString += "Relation level is " + tmpString + " and gives you " + happinessDamage.ToString + "d10 of Happiness damage if you invade."
                    headerString += vbCrLf
                End If
                If loyaltyDamage > 0 Then
                    headerString += "Relation level is " + tmpString + " and gives you " + loyaltyDamage.ToString + "d10 of Loyalty damage if you invade."
                    headerString += vbCrLf
                End If
                If politicalDamage > 0 Then
                    headerString += "Relation level is " + tmpString + " and gives you " + politicalDamage.ToString + "d10 of Political damage if you invade."
                    headerString += vbCrLf
                End If
                If fistProfileIncrease > 0 Then
                    headerString += "Relation level is " + tmpString + " and gives you " + fistProfileIncrease.ToString + "% increase of Fist Profile."
                    headerString += vbCrLf
                End If
                fallout += happinessDamage
                fallout2 += loyaltyDamage
                fallout3 += politicalDamage
                fallout4 += fistProfileIncrease

                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 0
                tmpString = ""

                ' Treaty levels are exclusive and escalate from 1 to 3; the overlord's treaty
                ' penalty stacks on top of its relation penalty.
                If atDipPact = 1 Then
                    happinessDamage = 8
                    loyaltyDamage = 6
                    politicalDamage = 6
                    fistProfileIncrease = 15
                    tmpString = "Invading a major regime with whom you have a non-agression treaty causes a lot of fallout."
                Else
                    If atDipPact = 2 Then
                        happinessDamage = 10
                        loyaltyDamage = 8
                        politicalDamage = 9
                        fistProfileIncrease = 20
                        tmpString = "Invading a major regime with whom you have a friendship treaty causes a lot of fallout."
                    Else
                        If atDipPact = 3 Then
                            happinessDamage = 12
                            loyaltyDamage = 10
                            politicalDamage = 12
                            fistProfileIncrease = 25
                            tmpString = "Invading a major regime with whom you have a victory treaty causes a lot of fallout."
                        End If
                    End If
                End If
                If tmpString.Length > 0 Then
                    headerString += tmpString
                    If happinessDamage > 0 Then
                        headerString += " Gives you " + happinessDamage.ToString + "d10 of Happiness damage if you invade. "
                    End If
                    If loyaltyDamage > 0 Then
                        headerString += " Gives you " + loyaltyDamage.ToString + "d10 of Loyalty damage if you invade. "
                    End If
                    If politicalDamage > 0 Then
                        headerString += " Gives you " + politicalDamage.ToString + "d10 of Political damage if you invade. "
                    End If
                    If fistProfileIncrease > 0 Then
                        headerString += " And gives you " + fistProfileIncrease.ToString + "% increase of Fist Profile. "
                    End If
                    headerString += vbCrLf
                End If
                fallout += happinessDamage
                fallout2 += loyaltyDamage
                fallout3 += politicalDamage
                fallout4 += fistProfileIncrease
            End If


            ' The autocracy rebate only applies when the scenario's Designer value parses to at
            ' least 139.
            If (CInt(Val(game.Data.Designer)) >= 139) Then

                ' The attacker's own autocracy score is read from the same issues list used for
                ' masters and protectors, keyed by actorId.
                Dim regimeAutocracy As Integer = Val(game.Data.StringListObj(relationJoinableIssuesComputerSlId).GetData2(0, actorId, 1, "autocracy", 2))
                If regimeAutocracy > 40 Then
                    'limit it to 80
                    Dim tmpFactor As Single = (regimeAutocracy - 40) / 40
                    If tmpFactor > 1 Then tmpFactor = 1
                    Dim tmpHap As Integer = Math.Floor(fallout * tmpFactor)
                    fallout -= tmpHap
                    Dim tmpLoy As Integer = Math.Floor(fallout2 * tmpFactor)
                    fallout2 -= tmpLoy
                    Dim tmpPol As Integer = Math.Floor(fallout3 * tmpFactor)
                    fallout3 -= tmpPol
                    ' The reduction block is printed only if at least one die was actually
                    ' removed; small totals can round down to no change.
                    If tmpHap > 0 Or tmpLoy > 0 Or tmpPol > 0 Then
                        headerString += vbCrLf
                        headerString += "Autocracy (" + regimeAutocracy.ToString + ") Reductions: " + vbCrLf
                        headerString += "• Happiness damage reduced with " + tmpHap.ToString + " dice." + vbCrLf
                        headerString += "• Loyalty damage reduced with " + tmpLoy.ToString + " dice." + vbCrLf
                        headerString += "• Political damage reduced with " + tmpPol.ToString + " dice." + vbCrLf
                    End If
                End If

            End If

            ' The summary prints the totals after any autocracy rebate, and each line only appears
            ' if its total is above zero.
            headerString += vbCrLf
            headerString += "Total negative fallout if you invade: " + vbCrLf
            If fallout > 0 Then
                headerString += "• " + fallout.ToString + "d10 Happiness damage." + vbCrLf
            End If
            If fallout2 > 0 Then
                headerString += "• " + fallout2.ToString + "d10 Loyalty damage." + vbCrLf
            End If
            If fallout3 > 0 Then
                headerString += "• " + fallout3.ToString + "d10 Political damage." + vbCrLf
            End If
            If fallout4 > 0 Then
                headerString += "• " + fallout4.ToString + "% Fist Profile increase." + vbCrLf
            End If

        Else
            'no war yet
            If isRebelSubRuTg = True And rebeLeaderRegUD > 0 Then
                headerString += "Invading these Rebels (" + game.Data.RegimeObj(rebeLeaderRegUD).Name + ") means also declaring war on " + game.Data.RegimeObj(targetId).Name + "."
                headerString += vbCrLf + "This is because any territory occupied by these rebels is still considered sovereign territory by " + game.Data.RegimeObj(targetId).Name + "."
                headerString += vbCrLf + vbCrLf
            End If


            Dim tmpString As String = ""
            Dim happinessDamage As Integer
            Dim loyaltyDamage As Integer
            Dim politicalDamage As Integer
            Dim fistProfileIncrease As Integer

            'General case: rapport
            If relation >= 0 And relation <= 10 Then
                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 3
                tmpString = "rock bottom"
            End If
            If relation >= 11 And relation <= 20 Then
                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 6
                tmpString = "extremely low"
            End If
            If relation >= 21 And relation <= 30 Then
                happinessDamage = 0
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 9
                tmpString = "very low"
            End If
            If relation >= 31 And relation <= 40 Then
                happinessDamage = 1
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 12
                tmpString = "rather low"
            End If
            If relation >= 41 And relation <= 50 Then
                happinessDamage = 1
                loyaltyDamage = 0
                politicalDamage = 0
                fistProfileIncrease = 15
                tmpString = "below average"
            End If
            If relation >= 51 And relation <= 60 Then
                happinessDamage = 2
                loyaltyDamage = 1
                politicalDamage = 0
                fistProfileIncrease = 18
                tmpString = "average"
            End If
            If relation >= 61 And relation <= 70 Then
                happinessDamage = 4
                loyaltyDamage = 1
                politicalDamage = 0
                fistProfileIncrease = 21
                tmpString = "above average"
            End If
            If relation >= 71 And relation <= 80 Then
                happinessDamage = 8
                loyaltyDamage = 2
                politicalDamage = 1
                fistProfileIncrease = 24
                tmpString = "good"
            End If
            If relation >= 81 And relation <= 90 Then
                happinessDamage = 12
                loyaltyDamage = 4
                politicalDamage = 1
                fistProfileIncrease = 27
                tmpString = "very good"
            End If
            If relation >= 91 And relation <= 999 Then
                happinessDamage = 16
                loyaltyDamage = 8
                politicalDamage = 2
                fistProfileIncrease = 30
                tmpString = "extremely good"
            End If
            tmpString += "(" + relation.ToString + ")"
            If happinessDamage > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + happinessDamage.ToString + "d10 of Happiness damage if you invade."
                headerString += vbCrLf
            End If
            If loyaltyDamage > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + loyaltyDamage.ToString + "d10 of Loyalty damage if you invade."
                headerString += vbCrLf
            End If
            If politicalDamage > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + politicalDamage.ToString + "d10 of Political damage if you invade."
                headerString += vbCrLf
            End If
            If fistProfileIncrease > 0 Then
                headerString += "Relation level is " + tmpString + " and gives you " + fistProfileIncrease.ToString + "% increase of Fist Profile."
                headerString += vbCrLf
            End If
            fallout += happinessDamage
            fallout2 += loyaltyDamage
            fallout3 += politicalDamage
            fallout4 += fistProfileIncrease


            happinessDamage = 0
            loyaltyDamage = 0
            politicalDamage = 0
            fistProfileIncrease = 0
            tmpString = ""

            ' These are the attacker's treaties with the target itself, read with
            ' targetDefendingId before the branch.
            If atDipPact = 1 Then
                happinessDamage = 8
                loyaltyDamage = 6
                politicalDamage = 6
                fistProfileIncrease = 15
                tmpString = "Invading a major regime with whom you have a non-agression treaty causes a lot of fallout."
            Else
                If atDipPact = 2 Then
                    happinessDamage = 10
                    loyaltyDamage = 8
                    politicalDamage = 9
                    fistProfileIncrease = 20
                    tmpString = "Invading a major regime with whom you have a friendship treaty causes a lot of fallout."
                Else
                    If atDipPact = 3 Then
                        happinessDamage = 12
                        loyaltyDamage = 10
                        politicalDamage = 12
                        fistProfileIncrease = 25
                        tmpString = "Invading a major regime with whom you have a victory treaty causes a lot of fallout."
                    End If
                End If
            End If
            If tmpString.Length > 0 Then
                headerString += tmpString
                If happinessDamage > 0 Then
                    headerString += " Gives you " + happinessDamage.ToString + "d10 of Happiness damage if you invade. "
                End If
                If loyaltyDamage > 0 Then
                    headerString += " Gives you " + loyaltyDamage.ToString + "d10 of Loyalty damage if you invade. "
                End If
                If politicalDamage > 0 Then
                    headerString += " Gives you " + politicalDamage.ToString + "d10 of Political damage if you invade. "
                End If
                If fistProfileIncrease > 0 Then
                    headerString += " And gives you" + fistProfileIncrease.ToString + "% increase of Fist Profile. "
                End If
                headerString += vbCrLf
            End If
            fallout += happinessDamage
            fallout2 += loyaltyDamage
            fallout3 += politicalDamage
            fallout4 += fistProfileIncrease

            ' This is the same autocracy rebate as in the other branch, applied to the totals
            ' built here.
            If (CInt(Val(game.Data.Designer)) >= 139) Then

                Dim regimeAutocracy As Integer = Val(game.Data.StringListObj(relationJoinableIssuesComputerSlId).GetData2(0, actorId, 1, "autocracy", 2))
                If regimeAutocracy > 40 Then
                    'limit it to 80
                    Dim tmpFactor As Single = (regimeAutocracy - 40) / 40
                    If tmpFactor > 1 Then tmpFactor = 1
                    Dim tmpHap As Integer = Math.Floor(fallout * tmpFactor)
                    fallout -= tmpHap
                    Dim tmpLoy As Integer = Math.Floor(fallout2 * tmpFactor)
                    fallout2 -= tmpLoy
                    Dim tmpPol As Integer = Math.Floor(fallout3 * tmpFactor)
                    fallout3 -= tmpPol
                    If tmpHap > 0 Or tmpLoy > 0 Or tmpPol > 0 Then
                        headerString += vbCrLf
                        headerString += "Autocracy (" + regimeAutocracy.ToString + ") Reductions: " + vbCrLf
                        headerString += "• Happiness damage reduced with " + tmpHap.ToString + " dice." + vbCrLf
                        headerString += "• Loyalty damage reduced with " + tmpLoy.ToString + " dice." + vbCrLf
                        headerString += "• Political damage reduced with " + tmpPol.ToString + " dice." + vbCrLf
                    End If
                End If

            End If

            headerString += vbCrLf
            headerString += "Total negative fallout if you invade: " + vbCrLf
            If fallout > 0 Then
                headerString += "• " + fallout.ToString + "d10 Happiness damage." + vbCrLf
            End If
            If fallout2 > 0 Then
                headerString += "• " + fallout2.ToString + "d10 Loyalty damage." + vbCrLf
            End If
            If fallout3 > 0 Then
                headerString += "• " + fallout3.ToString + "d10 Political damage." + vbCrLf
            End If
            If fallout4 > 0 Then
                headerString += "• " + fallout4.ToString + "% Fist profile increase." + vbCrLf
            End If

        End If


        ' The measured text height is used, with a floor of 20 pixels, so a short or empty
        ' explanation still reserves a line.
        startY += Math.Max(20, IO_AddTextAndReturnHeight(headerString, startX, startY, rightBorder, IO_ColNr.Black, IO_FontNr.Regular))

        'feedback
        feedback2 = 0
        Dim regimePolOn As Boolean = False
        If Helper_PolticsEnabled() Then
            regimePolOn = True
        End If
        ' Only the Fist, Loyalty and Political totals travel with the popup; the Happiness total
        ' is used for display only.
        IO_AddHidden("TEMP1", fallout4)
        IO_AddHidden("TEMP2", fallout2)
        IO_AddHidden("TEMP3", fallout3)



        ' The final flag is true unless the target has type code 1.
        Dim involvedChars As SimpleList = Helper_GetInvolvedChars(DecisionType.National, -1, Not isIndependent)
        Dim tmpDeciData As New SimpleStringList
        ' The totals are translated into issue weights for character reactions. Each Fist percent
        ' weighs +2, and each Loyalty or Political die weighs -10 on heart or mind. For example 3
        ' Loyalty dice give heart -30.
        If fallout4 > 0 Then
            tmpDeciData.Add("fist", fallout4 * 2, 0, 0, 0, 0, 0, True, False)
        End If
        If fallout2 > 0 Then
            tmpDeciData.Add("heart", fallout2 * -10, 0, 0, 0, 0, 0, True, False)
        End If
        If fallout3 > 0 Then
            tmpDeciData.Add("mind", fallout3 * -10, 0, 0, 0, 0, 0, True, False)
        End If

        Dim involvedCharsChanges As SimpleList = Helper_GetRawRelationalChangeOfDecision(involvedChars, tmpDeciData, "")
        If regimePolOn Then


            ' A computer character reacts only when politics are on, the attacker has such a
            ' character and the target has type code 1. Its reaction is then computed from the
            ' target's leanings.
            Dim tmp As Integer = republicaObj.Helper_GetCharacterIdForCompu(actorId)
            If tmp > 0 And isIndependent = True Then
                'compu reaction
                Dim tmpList As New SimpleList
                Dim tmpData As New SimpleStringList
                ' The computer character is given weight 500 in this one-entry list, and that
                ' weight is later merged into involvedChars with AddWeight.
                tmpList.Add(tmp, 500, 0, 0, 0, 0, 0, True, False)
                ' For each of three issue triples, the target's strongest value wins, with ties
                ' going to the earlier name. Its weight is its larger lead over the other two plus
                ' 10. For example democracy 50, autocracy 30 and meritocracy 45 pick democracy
                ' with max(20, 5) + 10 = 30.
                For i = 1 To 3
                    Dim tmpString1, tmpString2, tmpString3 As String
                    Dim tmpInt1, tmpInt2, tmpInt3 As Integer
                    Dim tmpInt4 As Integer
                    Dim tmpString11 As String
                    If i = 1 Then
                        tmpString1 = "democracy"
                        tmpString2 = "autocracy"
                        tmpString3 = "meritocracy"
                    End If
                    If i = 2 Then
                        tmpString1 = "enforcement"
                        tmpString2 = "commerce"
                        tmpString3 = "government"
                    End If
                    If i = 3 Then
                        tmpString1 = "fist"
                        tmpString2 = "mind"
                        tmpString3 = "heart"
                    End If
                    tmpInt1 = Val(game.Data.StringListObj(relationJoinableIssuesComputerSlId).GetData2(0, targetDefendingId, 1, tmpString1, 2))
                    tmpInt2 = Val(game.Data.StringListObj(relationJoinableIssuesComputerSlId).GetData2(0, targetDefendingId, 1, tmpString2, 2))
                    tmpInt3 = Val(game.Data.StringListObj(relationJoinableIssuesComputerSlId).GetData2(0, targetDefendingId, 1, tmpString3, 2))
                    tmpString11 = ""
                    tmpInt4 = 0
                    If tmpInt1 >= tmpInt2 And tmpInt1 >= tmpInt3 Then
                        tmpString11 = tmpString1
                        tmpInt4 = Math.Max(tmpInt1 - tmpInt2, tmpInt1 - tmpInt3)
                    Else
                        If tmpInt2 >= tmpInt1 And tmpInt2 >= tmpInt3 Then
                            tmpString11 = tmpString2
                            tmpInt4 = Math.Max(tmpInt2 - tmpInt1, tmpInt2 - tmpInt3)
                        Else
                            tmpString11 = tmpString3
                            tmpInt4 = Math.Max(tmpInt3 - tmpInt2, tmpInt3 - tmpInt1)
                        End If
                    End If
                    tmpInt4 += 10
                    tmpData.Add(tmpString11, tmpInt4, 0, 0, 0, 0, 0, True, False)
                Next
                Dim compuChanges As SimpleList = Helper_GetRawRelationalChangeOfDecision(tmpList, tmpData, "")
                ' Counter is the last index, so -1 means no change. Only the first computed change
                ' is kept, and its sign is flipped before it joins the other characters' changes.
                If compuChanges.Counter > -1 Then
                    involvedCharsChanges.Add(compuChanges.Id(0), compuChanges.Weight(0) * -1, compuChanges.Data1(0), compuChanges.Data2(0), compuChanges.Data3(0), compuChanges.Data4(0), compuChanges.Data5(0), True, False)
                    involvedChars.AddWeight(tmpList)
                End If

            End If
        End If


        Dim relationChangeResultEventId As Integer = CheckGetEventByLib(SePresentString, 531, 0, 0)

        startX = 50

        Dim hasRes As Boolean = False

        Dim frayColCounter As Integer = 0
        ' Zero-weight entries are skipped entirely and draw nothing.
        For i = 0 To involvedCharsChanges.Counter
            If Not involvedCharsChanges.Weight(i) = 0 Then
                frayColCounter += 1
                Dim speakCharId As Integer = involvedCharsChanges.Id(i)


                Dim numberOneName As String = game.Data.StringListObj(relationDecisionRelationsEconomySlId).GetData(0, speakCharId, 2)
                Dim numberTwoName As String = game.Data.StringListObj(relationDecisionRelationsEconomySlId).GetData(0, speakCharId, 3)
                Dim pickString As String = game.Data.StringListObj(relationDecisionRelationsEconomySlId).GetData(0, speakCharId, 4)
                Dim linkType As Integer = Val(game.Data.StringListObj(relationDecisionRelationsEconomySlId).GetData(0, speakCharId, 8))


                ' When several computer-linked characters lose relation, each overwrites
                ' feedback2, so the last one in list order sets the PP cost used by the buttons.
                If regimePolOn = True AndAlso linkType = 21 AndAlso involvedCharsChanges.Weight(i) < 0 Then
                    feedback2 = republicaObj.CheckCompuExtraPPCost(involvedCharsChanges.Weight(i))
                End If

                Dim involvedCharsCounter As Integer = involvedChars.FindNr(speakCharId, -1, -1, -1, -1, -1)
                Dim charJobString As String = Helper_GetCharacterJobTitle(speakCharId, False, False)
                Dim jobType As Integer = Val(game.Data.StringListObj(relationDecisionRelationsEconomySlId).GetData(0, speakCharId, 20))

                'positiveOutfallout will be changed
                Dim totalOutfallout = 0
                Dim positiveOutfallout As Integer
                ' The character's current value from column 20 is the baseline, and the displayed
                ' change is the new value minus this baseline.
                positiveOutfallout = jobType


                ' A gain is added through Helper_GetInversePercentage and capped at 100. A loss
                ' scales the baseline by (100 + weight)% and is floored at 0. For example baseline
                ' 60 with weight -30 gives Floor(60 * 70 / 100) = 42, a change of -18.
                If involvedCharsChanges.Weight(i) > 0 Then
                    'its positive

                    positiveOutfallout += Helper_GetInversePercentage(positiveOutfallout, involvedCharsChanges.Weight(i), 100)
                    If positiveOutfallout > 100 Then positiveOutfallout = 100



                Else
                    'its negative
                    positiveOutfallout = Math.Floor(positiveOutfallout * (100 + involvedCharsChanges.Weight(i)) / 100)

                    If 0 > positiveOutfallout Then positiveOutfallout = 0
                End If

                If positiveOutfallout > 100 Then positiveOutfallout = 100
                Dim relationChangeValue As Integer = positiveOutfallout - jobType

                ' A non-zero weight can still round to no change, and such characters draw no
                ' portrait.
                If Not relationChangeValue = 0 Then

                    ' The "Relational effects:" heading is added once, just before the first
                    ' portrait that is shown.
                    If hasRes = False Then startY += 10
                    If hasRes = False Then startY += Math.Max(20, IO_AddTextAndReturnHeight("Relational effects:", startX, startY, rightBorder, IO_ColNr.Black, IO_FontNr.Regular))
                    hasRes = True

                    Dim relationText As String = numberTwoName + " " + pickString + " (" + charJobString + ") relation will change with "

                    If relationChangeValue > 0 Then
                        relationText += "+"
                    End If
                    relationText += relationChangeValue.ToString
                    ' Each portrait carries the character id under the CHARID key and event 531,
                    ' and the change value is passed along with its text.
                    Helper_AddPortraitUdsCode(speakCharId, startX, startY, 100, 140, actorId, 0, "CHARID", speakCharId, relationChangeResultEventId, False, relationText, "", relationChangeValue, 0)

                    ' Portraits step right by 105 pixels. Once startX passes 1000 the next
                    ' portrait wraps back to x = 50 and 145 pixels lower.
                    startX += 85 + 20
                    If startX > 1000 Then
                        startX = 50
                        startY += 85 + 20 + 40
                    End If

                End If
            End If
        Next
        ' startY still points at the top of the last portrait row, so it is advanced past that row
        ' before the closing question.
        If hasRes Then startY += 85 + 35

        startX = 50
        startY += 20

        IO_AddSpacer()

        'text
        headerString = "Are you sure you want to invade " + game.Data.RegimeObj(targetId).Name + "?"
        IO_AddText(headerString, startX, startY, rightBorder, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
        startY += 50

        IO_AddSpacer()
        'buttons
        loopX = CheckGetEventByLib(SePresentString, 507, 0, 0)

        ' A PP cost exists only when a computer-linked character's relation drops. The Yes button
        ' then widens to 200 and shows the cost, and the No button moves further right so the two
        ' do not overlap.
        If feedback2 > 0 Then
            ' When the cost exceeds the attacker's ResPts, the value after targetId is 1 instead
            ' of 0; the button is still added either way.
            If feedback2 > game.Data.RegimeObj(game.Data.Turn).ResPts Then
                IO_AddButton("Yes [" + feedback2.ToString + " PP]", startX, startY, 200, "CHOICE", targetId, 1, "Confirm and declare war! Costs " + feedback2.ToString + " PP due to Syndic Computer not favorable. ", loopX, 0)

            Else
                IO_AddButton("Yes [" + feedback2.ToString + " PP]", startX, startY, 200, "CHOICE", targetId, 0, "Confirm and declare war! Costs " + feedback2.ToString + " PP due to Syndic Computer not favorable. ", loopX, 0)

            End If

            loopX = CheckGetEventByLib(SePresentString, 507, 0, 0)
            IO_AddButton("No", startX + 125 + 100, startY, 200, "CHOICE", 0, 0, "Abort the declaration of war", -999, 0)
        Else
            ' With no PP cost, both buttons are 100 wide and the No button sits 125 pixels to the
            ' right.
            IO_AddButton("Yes", startX, startY, 100, "CHOICE", targetId, 0, "Confirm and declare war!", loopX, 0)

            loopX = CheckGetEventByLib(SePresentString, 507, 0, 0)
            IO_AddButton("No", startX + 125, startY, 100, "CHOICE", 0, 0, "Abort the declaration of war", -999, 0)
        End If

    End Sub

End Class
