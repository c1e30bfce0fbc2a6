' Grants operational action cards to regimes from library string lists, computes the next day-slot
' temperature for the weather logic, and moves rail hexes between two gauge states. The card
' routine walks a card-type list and evaluates logic strings to remove or grant cards. For each
' grant it copies a template card and fills its text and costs from a second list, then sets AI
' labels on the tagged cards in the current regime's hand according to the weather. The
' temperature helper blends monthly table values with a neighbouring month, skews a random roll
' toward the middle of the band, and moves the offset by at most one step per call. The gauge
' routine clears every hex's blockRail, advances the moving regime's rail hexes toward its gauge,
' and writes block values from that regime's viewpoint, seeding start values only on turn 0, round
' 1.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Math
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Processes the card-type list named by libName. Normally each row's logic strings decide
    ''' whether held cards of that type are removed, or a new one is granted within a per-type
    ''' maximum. A positive giveAlwaysCardTypeId restricts the loop to the row FindRow reports and
    ''' grants it without any logic or limit. Each granted card is copied from the operational
    ''' template, tagged in TempVar0/TempVar1, described from a second list and added to the current
    ''' regime. A closing pass sets AI labels on every tagged card in that hand.
    ''' </summary>
    Sub ExecHardcodedDC_OperationalCard_Assign(libName As String, Optional giveAlwaysCardTypeId As Integer = -1)

        Dim q As Integer

        Dim dCardTypes As Integer
        Dim dCardTypeID As Integer
        Dim dCardTitle As String
        Dim dCardCat As Integer
        Dim dCatCheckLogic As String
        Dim dCardPPCost As Integer
        Dim dCardColorScheme As Integer

        Dim templateCardId As Integer

        Dim dHQType As Integer
        Dim dHQMinRange As Integer
        Dim dHQMaxRange As Integer

        Dim dFormationClass As Integer
        Dim dAirCraft As Integer
        Dim dSoftAttack As Integer
        Dim dHardAttack As Integer
        Dim dFlakNeed As Integer
        Dim dPotentialDamage As Integer
        Dim dTrafficPoints As Integer

        Dim dGunHQType As Integer
        Dim dGunDefense As Integer

        Dim dUnitType As String
        Dim dUnitType1 As Integer
        Dim dUnitType2 As Integer
        Dim dHUID As Integer

        Dim Name As String
        Dim Text As String
        Dim mouseover As String

        Dim dCheckLibID As Integer
        Dim dEventPicNrByLibVar As Integer
        Dim dWeatherLibID As Integer

        Dim tempEventPicNr As Integer

        Dim mytempvar As String

        Randomize()

        'set (generate) random seed (based on rnd)
        Dim tempseed As Integer
        ' Rnd lies in [0,1), so the seed is between 1 and 100001, and RandyNumber, a class-level
        ' generator, restarts from it on each call.
        tempseed = CInt(Rnd() * 100000) + 1
        RandyNumber = New System.Random(tempseed)

        ' Library entries 10 and 7 resolve to list indices: dCardTypes drives the main loop, and
        ' dGunHQType holds per-card details keyed by card type id in column 0.
        dCardTypes = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0)))
        dGunHQType = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0)))

        ' dCheckLibID is keyed by the mission type found in column 1 of dGunHQType. The two
        ' vr_logic_lib lists are passed as context to every logic string evaluated below.
        dCheckLibID = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0)))
        dWeatherLibID = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        Dim VRCounterObjectsID As Integer = VB.Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        ' Read for the regime whose turn it is. When a card has no explicit picture, a value up to
        ' 1 picks the picture by the minimum-range column, 2 picks it by the maximum-range column,
        ' and any other value leaves it unchanged.
        dEventPicNrByLibVar = VB.Val(game.EventRelatedObj.CheckLibVarRegime(game.Data.Turn, "vr_operational", "defaultEventPicNr", 0))

        templateCardId = -1
        Dim OverrideCardTypes As Boolean = False
        ' Forced mode sets templateCardId to the row index FindRow reports for the id in column 0.
        ' OverrideCardTypes then bypasses removal, the grant logic and the maximum count.
        If giveAlwaysCardTypeId > 0 Then
            templateCardId = VB.Val(game.Data.StringListObj(dCardTypes).FindRow(0, giveAlwaysCardTypeId))
            OverrideCardTypes = True
        End If

        Dim EventPicNrByLibVar As Integer = -1

        ' q starts at its default of 0 and the bound is inclusive, so row Length is visited too.
        While q <= game.Data.StringListObj(dCardTypes).Length

            ' In normal mode templateCardId stays -1 and every row passes; in forced mode only the
            ' matching row does.
            If templateCardId = -1 Or q = templateCardId Then

                ' Card-type row columns: 0 is the card type id, 1 a logic string deciding the
                ' grant, 2 a logic string run when granting, 3 the maximum held at once, 4 a logic
                ' string deciding removal.
                dCardTypeID = VB.Val(game.Data.StringListObj(dCardTypes).Data(q, 0))

                dCardTitle = game.Data.StringListObj(dCardTypes).Data(q, 1)
                Name = game.Data.StringListObj(dCardTypes).Data(q, 2)
                dCardCat = VB.Val(game.Data.StringListObj(dCardTypes).Data(q, 3))
                dCatCheckLogic = game.Data.StringListObj(dCardTypes).Data(q, 4)

                Dim checkstring As Integer = 0

                Dim dummylist As System.Random = Nothing

                If OverrideCardTypes = False Then
                    If dCatCheckLogic.Length > 0 Then
                        ' A result of 1 removes the type from the hand and also blocks granting
                        ' for this row, because the grant only runs when checkstring is 0.
                        ' dummylist is passed as Nothing.
                        checkstring = CheckLogicStringStart(game.Data.StringListObj(dWeatherLibID).ID, game.Data.StringListObj(VRCounterObjectsID).ID, dCatCheckLogic, 0, dummylist)

                    Else
                        checkstring = 0
                    End If

                    If checkstring = 1 Then
                        'if we are not supposed to give it this turn, remove it (makes sense for saves situations...)
                        For q2 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter To 0 Step -1
                            Dim c3 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(q2)

                            If game.Data.ActionCardObj(c3).TempVar0 = dCardTypeID Then
                                game.Data.RegimeObj(game.Data.Turn).RemoveActionCard(q2)
                            End If
                        Next

                    End If
                End If

                ' Only a value of 1 grants a card. Any other result of the logic string, like the
                ' default 0, skips the row.
                Dim allowInitDrop As Integer = 0

                If (checkstring = 0) Then
                    If OverrideCardTypes = False Then
                        ' An empty grant string leaves allowInitDrop at 0, so such a row is only
                        ' ever granted in forced mode.
                        If dCardTitle.Length > 0 Then
                            dummylist = Nothing
                            allowInitDrop = CheckLogicStringStart(game.Data.StringListObj(dWeatherLibID).ID, game.Data.StringListObj(VRCounterObjectsID).ID, dCardTitle, 0, dummylist)
                        Else
                            allowInitDrop = 0
                        End If

                        'check maximum cards in game

                        If dCardCat > 0 Then
                            ' Counts cards of this type already held by the current regime. For
                            ' example, a column 3 value of 2 with two such cards held forces
                            ' allowInitDrop to 0 even when the logic allowed the grant. A value of
                            ' 0 or less means no limit.
                            Dim counter As Integer = 0
                            For q2 As Integer = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                                Dim c3 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(q2)
                                If game.Data.ActionCardObj(c3).TempVar0 = dCardTypeID Then
                                    counter += 1
                                End If
                            Next
                            If counter >= dCardCat Then
                                allowInitDrop = 0
                            End If
                        End If
                    Else
                        ' Forced mode grants unconditionally and ignores both logic strings and
                        ' the maximum.
                        allowInitDrop = 1
                    End If

                    If allowInitDrop = 1 Then

                        ' Column 2 runs as a set-logic string only in normal mode, once per grant
                        ' and before the card is built.
                        If Name.Length > 0 And OverrideCardTypes = False Then
                            ExecSetLogic(game.Data.StringListObj(dWeatherLibID).ID, game.Data.StringListObj(VRCounterObjectsID).ID, Name, 0, "")
                        End If

                        ' The template is the operational action card found for vr_operational.
                        ' The copy goes to the slot after ActionCardCounter.
                        Dim dActionCardP As Integer = game.Data.FindActionCard(Nothing, 1, "vr_operational")

                        ExecCopyActionCard(dActionCardP, game.Data.ActionCardCounter + 1, 0, 0, "")

                        ' The new card is taken as the last index after the copy. TempVar0 keeps
                        ' the card type id for the removal and maximum checks, and 999888 in
                        ' TempVar1 is the tag the closing AI-label pass requires.
                        Dim dActionCardID As Integer = game.Data.ActionCardCounter
                        game.Data.ActionCardObj(dActionCardID).TempVar0 = dCardTypeID
                        game.Data.ActionCardObj(dActionCardID).TempVar1 = 999888

                        ' Column 1 is the mission type, which chooses the tooltip text and AI
                        ' label. Columns 8 and 9 are unit ids, and 12 to 17 are generic numbers
                        ' whose meaning depends on the mission type: column 13 is soft attack for
                        ' air attacks but supply points for supply drops.
                        dHQType = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 1))
                        dUnitType1 = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 8))
                        dUnitType2 = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 9))
                        dHUID = 0
                        dAirCraft = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 12))
                        dSoftAttack = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 13))
                        dHardAttack = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 14))
                        dFlakNeed = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 15))
                        dPotentialDamage = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 16))
                        dTrafficPoints = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 17))

                        ' dCheckLibID is keyed by mission type. Only its two range columns are
                        ' used below, as keys for the default event picture.
                        dFormationClass = VB.Val(game.Data.StringListObj(dCheckLibID).GetData(0, dHQType, 0))
                        dHQMinRange = VB.Val(game.Data.StringListObj(dCheckLibID).GetData(0, dHQType, 2))
                        dHQMaxRange = VB.Val(game.Data.StringListObj(dCheckLibID).GetData(0, dHQType, 3))
                        tempEventPicNr = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 6))

                        ' An explicit picture in column 6 wins. Otherwise the picture is looked up
                        ' by the min or max range value according to defaultEventPicNr. The normal
                        ' and alternate pictures always receive the same number.
                        If tempEventPicNr > 0 Then
                            game.Data.ActionCardObj(dActionCardID).EventPicNr = tempEventPicNr
                            game.Data.ActionCardObj(dActionCardID).AlternateEventPicNr = tempEventPicNr
                        Else
                            If dEventPicNrByLibVar <= 1 Then
                                EventPicNrByLibVar = game.Data.FindEventPic(dHQMinRange, "vr_operational")
                                game.Data.ActionCardObj(dActionCardID).EventPicNr = EventPicNrByLibVar
                                game.Data.ActionCardObj(dActionCardID).AlternateEventPicNr = EventPicNrByLibVar
                            End If
                            If dEventPicNrByLibVar = 2 Then
                                EventPicNrByLibVar = game.Data.FindEventPic(dHQMaxRange, "vr_operational")
                                game.Data.ActionCardObj(dActionCardID).EventPicNr = EventPicNrByLibVar
                                game.Data.ActionCardObj(dActionCardID).AlternateEventPicNr = EventPicNrByLibVar
                            End If
                        End If

                        ' Name is reused: the logic string from the card-type row is replaced by
                        ' the display title, which also feeds the cards message below.
                        Name = game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 2)
                        Text = game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 3)

                        mouseover = ""
                        ' Column 18 is read only when the list is at least 18 wide. Its text
                        ' becomes the start of the tooltip.
                        If game.Data.StringListObj(dGunHQType).Width >= 18 Then
                            mouseover &= game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 18)
                        End If

                        ' Mission types 1 to 8 append generated text, so a blank line separates it
                        ' from any custom text. Type 9 appends without a separator, and other
                        ' types add nothing.
                        If dHQType >= 1 And dHQType <= 8 And mouseover.Length > 0 Then
                            mouseover &= vbCrLf & vbCrLf
                        End If

                        ' Each branch labels the same generic columns differently. Here dAirCraft
                        ' (column 12) is the aircraft count and columns 13 to 17 are per-aircraft
                        ' values.
                        If dHQType = 1 Then
                            mouseover &= "You will be able to launch an air attack mission on any hex." & vbCrLf & vbCrLf
                            mouseover &= "• Number of attacks/aircraft: " & dAirCraft.ToString & vbCrLf
                            mouseover &= "• Soft Attack per aircraft: " & dSoftAttack.ToString & vbCrLf
                            mouseover &= "• Hard Attack per aircraft: " & dHardAttack.ToString & vbCrLf
                            mouseover &= "• Flak Points needed to half effect of 1 aircraft: " & dFlakNeed.ToString & vbCrLf
                            mouseover &= "• Max structural damage done by 1 aircraft: " & dPotentialDamage.ToString & vbCrLf
                            mouseover &= "• Max traffic points caused by 1 aircraft: " & dTrafficPoints.ToString
                        ElseIf dHQType = 2 Then
                            mouseover &= "You will be able to launch an supply drop mission on any hex." & vbCrLf & vbCrLf
                            mouseover &= "• Number of transport aircraft: " & dAirCraft.ToString & vbCrLf
                            mouseover &= "• Supply points per aircraft: " & dSoftAttack.ToString & vbCrLf
                            mouseover &= "• Fuel points per aircraft: " & dHardAttack.ToString & vbCrLf
                            mouseover &= "• Flak Points needed to half effect of 1 aircraft: " & dFlakNeed.ToString & vbCrLf
                            mouseover &= "• Range in AP around drop point: " & dPotentialDamage.ToString
                        ElseIf dHQType = 3 Then
                            mouseover &= "You will be able to launch an air recon mission on any hex." & vbCrLf & vbCrLf
                            mouseover &= "• Number of recon aircraft: " & dAirCraft.ToString & vbCrLf
                            mouseover &= "• Real recon points per aircraft: " & dSoftAttack.ToString & vbCrLf
                            mouseover &= "• Range in hex from target hex: " & dHardAttack.ToString & vbCrLf
                            mouseover &= "• Recon divider per hex distance from target hex: " & dFlakNeed.ToString & vbCrLf
                            mouseover &= "• Flak Points needed to half effect of 1 aircraft: " & dPotentialDamage.ToString
                        ElseIf dHQType = 4 Then
                            dUnitType = "Unit"
                            ' Column 9 is checked after column 8, so when both are positive the
                            ' tooltip names the unit from column 9. With neither positive the text
                            ' says 'Unit'. Types 5 and 8 repeat this choice.
                            If dUnitType1 > 0 Then
                                dHUID = dUnitType1
                            End If
                            If dUnitType2 > 0 Then
                                dHUID = dUnitType2
                            End If
                            If dHUID > 0 Then
                                dUnitType = game.Data.HistoricalUnitObj(dHUID).Name
                            End If
                            mouseover &= "You will be able to paradrop '" & dUnitType & "' on a hex of your choice." & vbCrLf & vbCrLf
                            mouseover &= "• Number of transport aircraft: " & dAirCraft.ToString & vbCrLf
                            mouseover &= "• Flak Points needed to half effect of 1 aircraft: " & dSoftAttack.ToString & vbCrLf
                            mouseover &= "• Dispersal range of paratroopers: " & dHardAttack.ToString & vbCrLf
                            mouseover &= "• If bad weather chance for mission being cancelled completely (or going ahead with full unit)."
                        ElseIf dHQType = 5 Then
                            dUnitType = "Unit"
                            If dUnitType1 > 0 Then
                                dHUID = dUnitType1
                            End If
                            If dUnitType2 > 0 Then
                                dHUID = dUnitType2
                            End If
                            If dHUID > 0 Then
                                dUnitType = game.Data.HistoricalUnitObj(dHUID).Name
                            End If
                            mouseover &= "You will be able to place '" & dUnitType & "' on a hex of your choice." & vbCrLf & vbCrLf
                            mouseover &= "• Can be played on friendly or enemy hex." & vbCrLf
                            mouseover &= "• Maximum distance from a friendly unit: " & dAirCraft.ToString
                        ElseIf dHQType = 6 Then
                            mouseover &= "You will be able to place a supply base on a hex of your choice." & vbCrLf & vbCrLf
                            mouseover &= "• Needs to be played on a hex with assured ownership." & vbCrLf
                            mouseover &= "• Needs to be played on a hex a link to a Supply Source." & vbCrLf
                            mouseover &= "• Needs to be played on a hex with a road." & vbCrLf
                            mouseover &= "• Supply/fuel reserves filled up for: " & dAirCraft.ToString & "%" & vbCrLf
                            ' Only the values 0 and 1 produce an upgrade line; any other value
                            ' leaves it out.
                            If dSoftAttack = 1 Then
                                mouseover &= "• Allow upgrading an existing supply base: YES"
                            End If
                            If dSoftAttack = 0 Then
                                mouseover &= "• Allow upgrading an existing supply base: NO"
                            End If
                        ElseIf dHQType = 7 Then
                            mouseover &= "Bridge construct/repair:" & vbCrLf
                            mouseover &= "Needs to be played on a hex with assured ownership." & vbCrLf
                            mouseover &= "Needs to be played on a hex a link to a Supply Source." & vbCrLf
                            If dSoftAttack = 0 Then
                                mouseover &= "• Can be used for construct: NO" & vbCrLf
                            End If
                            If dSoftAttack = 1 Then
                                mouseover &= "• Can be used for construct: YES" & vbCrLf
                            End If
                            If dAirCraft = 0 Then
                                mouseover &= "• Can be used for repair: NO"
                            End If
                            If dAirCraft = 1 Then
                                mouseover &= "• Can be used for repair: YES"
                            End If
                        ElseIf dHQType = 8 Then
                            dUnitType = "Unit"
                            If dUnitType1 > 0 Then
                                dHUID = dUnitType1
                            End If
                            If dUnitType2 > 0 Then
                                dHUID = dUnitType2
                            End If
                            If dHUID > 0 Then
                                dUnitType = game.Data.HistoricalUnitObj(dHUID).Name
                            End If
                            mouseover &= "You will be able to place '" & dUnitType & "' on a hex of your choice." & vbCrLf & vbCrLf
                            ' For type 8, dAirCraft selects the placement rules. A value of 1 or
                            ' less adds the ownership and supply lines, 2 adds the in-supply-unit
                            ' line, and higher values add neither.
                            If dAirCraft <= 1 Then
                                mouseover &= "• Needs to be played on a hex with assured ownership." & vbCrLf
                            End If
                            If dAirCraft <= 1 Then
                                mouseover &= "• Needs to be played on a hex that is in presumed supply." & vbCrLf
                            End If
                            If dAirCraft = 2 Then
                                mouseover &= "• Needs to be played on a hex that has an in-supply friendly unit." & vbCrLf
                            End If
                            mouseover &= "• Unit will start with only 50 AP."
                        ElseIf dHQType = 9 Then
                            mouseover &= "The Units in the chain of command of the selected HQ will receive " & dAirCraft.ToString & " winter clothing & equipment points." & vbCrLf & vbCrLf
                            mouseover &= "• Each unit will receive portion of the toal equal to their manpower."
                        End If

                        ' dCardCat is reused: the maximum from the card-type row is no longer
                        ' needed, and column 7 now supplies the card category.
                        dCardPPCost = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 4))
                        dCardColorScheme = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 5))
                        dCardCat = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, dCardTypeID, 7))

                        game.Data.ActionCardObj(dActionCardID).Title = Name
                        game.Data.ActionCardObj(dActionCardID).Text = Text
                        game.Data.ActionCardObj(dActionCardID).MouseOver = mouseover

                        game.Data.ActionCardObj(dActionCardID).PPCost = dCardPPCost
                        game.Data.ActionCardObj(dActionCardID).ColorScheme = dCardColorScheme
                        game.Data.ActionCardObj(dActionCardID).Category = dCardCat

                        ' Categories outside 2 to 5 fall back to 1. For example, 0 or 6 become 1,
                        ' while 3 is kept.
                        If dCardCat <= 1 Or dCardCat > 5 Then
                            game.Data.ActionCardObj(dActionCardID).Category = 1
                        End If

                        ' The card joins the hand of the regime whose turn it is, which is the
                        ' same hand the removal and maximum checks inspect.
                        game.Data.RegimeObj(game.Data.Turn).AddActionCard(dActionCardID)

                        ' The CheckStringlistID result is used directly as the list pointer, and
                        ' -1 skips the message. Each grant appends one '* title' line to
                        ' cards_message, which starts empty when the key is absent.
                        Dim ListPointerCL As Integer = VB.Val(CheckStringlistID("vr_logic_lib", 1, 0, 0))
                        If ListPointerCL > -1 Then
                            mytempvar = CheckKey(ListPointerCL, "cards_message", 0, 0)
                            If mytempvar = "KEY_NOT_FOUND" Then mytempvar = ""
                            mytempvar &= "* " & Name
                            mytempvar &= vbCrLf
                            Call ExecKey(ListPointerCL, "cards_message", mytempvar, "", "")
                        End If

                    End If
                End If

            End If

            q += 1
        End While

        ' Without the VR Weather Library the weather does not limit the cards, so weatherfactor2
        ' stays 100 and the air attack cards keep their AI labels.
        Dim hasLibVrWeather2 As Boolean = False
        If game.Data.FindLibrary("VR Weather Library") > -1 Then
            hasLibVrWeather2 = True
        End If
        Dim strWeatherType2 As String = ""
        Dim strDayType2 As String = ""
        Dim WeatherType2 As Integer
        Dim DayType2 As Integer

        If hasLibVrWeather2 Then
            ' List 11 gives the weather name for the global weatherType, and list 9 gives the
            ' day-type name for the global dayType.
            Dim ListClIdx2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 9, 0, 0))
            Dim ListDlIdx2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 11, 0, 0))
            WeatherType2 = VB.Val(CheckLibVarGlobal("VR Weather Library", "weatherType", 0, 0))
            DayType2 = VB.Val(CheckLibVarGlobal("VR Weather Library", "dayType", 0, 0))
            strWeatherType2 = game.Data.StringListObj(ListDlIdx2).GetData(0, WeatherType2, 1)
            strDayType2 = game.Data.StringListObj(ListClIdx2).GetData(0, DayType2, 1)
        End If

        ' weatherfactor2 is 0 whenever dayType is 4. Otherwise weather 1 gives 100, 2 gives 50, 3
        ' gives 25, 5 gives 12, and any other value, 4 included, gives 0.
        Dim weatherfactor2 As Integer = 100
        If hasLibVrWeather2 = False Then
            weatherfactor2 = 100
        ElseIf DayType2 = 4 Then
            weatherfactor2 = 0
        Else
            If WeatherType2 = 1 Then
                weatherfactor2 = 100
            ElseIf WeatherType2 = 2 Then
                weatherfactor2 = 50
            ElseIf WeatherType2 = 3 Then
                weatherfactor2 = 25
            ElseIf WeatherType2 = 5 Then
                weatherfactor2 = 12
            Else
                weatherfactor2 = 0
            End If
        End If

        ' Covers every tagged card in the current hand, including ones granted on earlier turns,
        ' so their labels follow this call's weather. Cards with TempVar0 of 0 or less are
        ' skipped.
        For q2 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter To 0 Step -1
            Dim c3 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(q2)
            Dim cardid As Integer = game.Data.ActionCardObj(c3).TempVar0
            If game.Data.ActionCardObj(c3).TempVar1 = 999888 And cardid > 0 Then
                Dim type As Integer = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, cardid, 1))
                ' Type 1 cards get labels 3 and 1, reset to 0 when weatherfactor2 is below 20.
                ' Weather 5 gives 12 and clears them, while weather 3 gives 25 and keeps them.
                ' Types 3, 9 and unlisted values keep their existing labels.
                If type = 1 Then
                    game.Data.ActionCardObj(c3).AILabel = 3
                    game.Data.ActionCardObj(c3).AILabel2 = 1
                    If weatherfactor2 < 20 Then
                        game.Data.ActionCardObj(c3).AILabel = 0
                        game.Data.ActionCardObj(c3).AILabel2 = 0
                    End If

                ElseIf type = 2 Then
                    game.Data.ActionCardObj(c3).AILabel = 4
                ElseIf type = 4 Then
                    game.Data.ActionCardObj(c3).AILabel = 5
                ElseIf type = 5 Then
                    game.Data.ActionCardObj(c3).AILabel = 5
                ElseIf type = 6 Then

                    game.Data.ActionCardObj(c3).AILabel = 8
                    ' For supply bases AILabel2 comes from column 11; dHQType is only a temporary
                    ' here.
                    dHQType = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, cardid, 11))
                    game.Data.ActionCardObj(c3).AILabel2 = dHQType
                ElseIf type = 7 Then

                    ' Columns 12 and 13 are the bridge repair and construct flags. Either one set
                    ' gives label 6, both give 7, and neither leaves the label unchanged.
                    dHQType = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, cardid, 12))
                    dGunDefense = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, cardid, 13))

                    If dHQType > 0 Then
                        game.Data.ActionCardObj(c3).AILabel = 6
                    ElseIf dGunDefense > 0 Then
                        game.Data.ActionCardObj(c3).AILabel = 6
                    End If
                    If dGunDefense > 0 And dHQType > 0 Then

                        game.Data.ActionCardObj(c3).AILabel = 7
                    End If
                ElseIf type = 8 Then

                    game.Data.ActionCardObj(c3).AILabel = 1
                    ' AILabel2 takes the unit id from column 8, or from column 9 when column 8 is
                    ' below 1. This is the opposite priority to the tooltip name when both are
                    ' set.
                    dHQType = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, cardid, 8))
                    If dHQType < 1 Then
                        dHQType = VB.Val(game.Data.StringListObj(dGunHQType).GetData(0, cardid, 9))
                    End If
                    game.Data.ActionCardObj(c3).AILabel2 = dHQType
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns the next temperature for one day slot, on the -6 to 16 scale of the monthly table in
    ''' slotTempSpread. The current temperature's offset from the preceding slot's base moves at
    ''' most one step, then is added to dayType's own base. RAOverrule, when not Nothing, is the
    ''' generator used and advanced. Otherwise a generator seeded from game id, roundy and turn is
    ''' used.
    ''' </summary>
    Public Function ExecHardcodedDC_VRWeather_SpreadHelper(ByVal weatherType As Integer, ByVal temperatureType As Integer, ByVal tempDate As Date, ByVal dayType As Integer, ByVal roundy As Integer, ByVal slotTempSpread As Integer, ByVal temperatureOffset As Integer, ByRef RAOverrule As System.Random) As Integer
        ' A roundy of 1 returns the temperature as given, with no table lookups or roll.
        If roundy = 1 Then
            Return temperatureType
        End If

        Dim tempnr1 As Integer
        Dim tempnr2 As Integer

        Dim tempDateMonth As Integer = tempDate.Month

        Dim sdayLower As Integer
        Dim sdayUpper As Integer
        Dim sdayperc As Integer
        Dim edayLower As Integer
        Dim edayUpper As Integer
        Dim edayperc As Integer
        Dim sAvgDayLower As Integer
        Dim sAvgDayUpper As Integer
        Dim sdayDistance As Integer
        Dim edayDistance As Integer
        Dim dayRange As Integer

        ' pseudodayType is the preceding slot, with dayType 1 wrapping to 4. For example, dayType
        ' 3 measures the current offset against slot 2's base.
        Dim pseudodayType As Integer = dayType - 1
        If pseudodayType < 1 Then pseudodayType = 4

        Dim eMonth As Integer 'the other month that we interpolate with.

        ' Values are blended between this month and the nearer neighbouring month. In the first
        ' half dayRange falls from 52 on day 1 to 0 on day 14. In the second half it rises from 3
        ' on day 15 to 51 on day 31.
        If tempDate.Day <= 14 Then
            eMonth = tempDateMonth - 1
            If eMonth = 0 Then eMonth = 12
            dayRange = 56 - (tempDate.Day * 4)
        Else
            eMonth = tempDateMonth + 1
            If eMonth = 13 Then eMonth = 1
            dayRange = (tempDate.Day - 14) * 3
        End If

        If tempDateMonth = 12 Then
            roundy = roundy 'for debugging purposes
        End If

        ' Rows are keyed by month number. Columns 1 and 2 are the two bases for the day slots, 3
        ' the upper reference, 4 the lower reference and 5 a weather adjustment; each is read for
        ' both months.
        sdayLower = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, tempDateMonth, 1))
        sdayUpper = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, eMonth, 1))
        sdayPerc = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, tempDateMonth, 2))
        edayPerc = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, eMonth, 2))
        edayLower = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, tempDateMonth, 3))
        edayUpper = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, eMonth, 3))

        tempnr1 = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, tempDateMonth, 4))
        tempnr2 = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, eMonth, 4))
        sAvgDayLower = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, tempDateMonth, 5))
        sAvgDayUpper = VB.Val(game.Data.StringListObj(slotTempSpread).GetData(0, eMonth, 5))
        ' For example, dayRange 52 blending 10 with 4 gives (10*48 + 4*52)/100 = 6.88, which CInt
        ' rounds to 7.
        sAvgDayLower = CInt(((sAvgDayLower * (100 - dayRange)) + (sAvgDayUpper * dayRange)) / 100)
        ' A positive adjustment lowers the bases for weather types 3 and up, and it is halved in
        ' months 3, 4, 9 and 10. Months 4 to 9 lower the column 1 values (half for weather 3, full
        ' for 4 and up). Other months lower the column 2 values by half for either type.
        If sAvgDayLower > 0 Then
            If tempDate.Month = 3 Or tempDate.Month = 4 Or tempDate.Month = 9 Or tempDate.Month = 10 Then
                sAvgDayLower = Floor(sAvgDayLower / 2)
            End If

            If tempDate.Month > 3 And tempDate.Month < 10 Then
                If weatherType = 3 Then
                    sdayLower -= Floor(sAvgDayLower / 2)
                    sdayUpper -= Floor(sAvgDayLower / 2)
                ElseIf weatherType >= 4 Then
                    sdayLower -= sAvgDayLower
                    sdayUpper -= sAvgDayLower
                End If
            Else
                If weatherType = 3 Then
                    sdayPerc -= Floor(sAvgDayLower / 2)
                    edayPerc -= Floor(sAvgDayLower / 2)
                ElseIf weatherType >= 4 Then
                    sdayPerc -= Floor(sAvgDayLower / 2)
                    edayPerc -= Floor(sAvgDayLower / 2)
                End If
            End If

            ' These clamps run only when an adjustment applied. Blending and temperatureOffset
            ' below can move the values outside the range again.
            If sdayLower < -6 Then sdayLower = -6
            If sdayLower > 16 Then sdayLower = 16
            If sdayUpper < -6 Then sdayUpper = -6
            If sdayUpper > 16 Then sdayUpper = 16

            If sdayPerc < -6 Then sdayPerc = -6
            If sdayPerc > 16 Then sdayPerc = 16
            If edayPerc < -6 Then edayPerc = -6
            If edayPerc > 16 Then edayPerc = 16
        End If

        sdayLower = CInt(((sdayLower * (100 - dayRange)) + (sdayUpper * dayRange)) / 100) + temperatureOffset
        sdayPerc = CInt(((sdayPerc * (100 - dayRange)) + (edayPerc * dayRange)) / 100) + temperatureOffset
        edayLower = CInt(((edayLower * (100 - dayRange)) + (edayUpper * dayRange)) / 100) + temperatureOffset
        tempnr1 = CInt(((tempnr1 * (100 - dayRange)) + (tempnr2 * dayRange)) / 100) + temperatureOffset

        ' In six consecutive months of specific years the upper and lower references are raised by
        ' fixed steps, and dayType 4 adds a smaller further raise. All other months are untouched.
        If tempDate.Month = 10 And tempDate.Year = 1941 Then
            edayLower = edayLower + 1
            tempnr1 = tempnr1 + 0
        End If
        If tempDate.Month = 11 And tempDate.Year = 1941 Then
            edayLower = edayLower + 2
            tempnr1 = tempnr1 + 1
        End If
        If tempDate.Month = 12 And tempDate.Year = 1941 Then
            edayLower = edayLower + 4
            tempnr1 = tempnr1 + 2
        End If
        If tempDate.Month = 1 And tempDate.Year = 1942 Then
            edayLower = edayLower + 4
            tempnr1 = tempnr1 + 2
        End If
        If tempDate.Month = 2 And tempDate.Year = 1942 Then
            edayLower = edayLower + 2
            tempnr1 = tempnr1 + 1
        End If
        If tempDate.Month = 3 And tempDate.Year = 1942 Then
            edayLower = edayLower + 1
            tempnr1 = tempnr1 + 0
        End If


        If dayType = 4 Then

            If tempDate.Month = 10 And tempDate.Year = 1941 Then
                edayLower = edayLower + 0
                tempnr1 = tempnr1 + 0
            End If
            If tempDate.Month = 11 And tempDate.Year = 1941 Then
                edayLower = edayLower + 1
                tempnr1 = tempnr1 + 0
            End If
            If tempDate.Month = 12 And tempDate.Year = 1941 Then
                edayLower = edayLower + 2
                tempnr1 = tempnr1 + 1
            End If
            If tempDate.Month = 1 And tempDate.Year = 1942 Then
                edayLower = edayLower + 2
                tempnr1 = tempnr1 + 1
            End If
            If tempDate.Month = 2 And tempDate.Year = 1942 Then
                edayLower = edayLower + 1
                tempnr1 = tempnr1 + 0
            End If
            If tempDate.Month = 3 And tempDate.Year = 1942 Then
                edayLower = edayLower + 0
                tempnr1 = tempnr1 + 0
            End If

        End If

        ' Only the upper reference is clamped here. It and tempnr1 bound the offset band.
        If edayLower > 16 Then edayLower = 16
        If edayLower < -6 Then edayLower = -6

        ' sdayDistance is the highest allowed offset and edayDistance the lowest, both measured
        ' from the column 1 base. For example, upper 10, lower 2 and base 5 give a band of -3 to
        ' 5.
        sdayDistance = edayLower - sdayLower
        edayDistance = tempnr1 - sdayLower

        ' The same game id, roundy and turn give the same seed, so a repeated call without
        ' RAOverrule reproduces the roll.
        Dim seed As Integer = (game.Data.GameID * roundy) + 6700 + (game.Data.Turn * 1119)
        Dim RA As New System.Random(seed)
        If Not IsNothing(RAOverrule) Then
            RA = RAOverrule
        End If

        Dim ctemp As Integer = 0
        If roundy = 1 Then

        Else
            ' ctemp is the offset from the preceding slot's base: column 1 for slot 2, column 2
            ' for slot 4, and their rounded mean for slots 1 and 3.
            If pseudodayType = 2 Then
                ctemp = temperatureType - sdayLower
            End If
            If pseudodayType = 4 Then
                ctemp = temperatureType - sdayPerc
            End If
            If pseudodayType = 3 Or pseudodayType = 1 Then
                ctemp = temperatureType - CInt((sdayLower + sdayPerc) / 2)
            End If
        End If
        ' The roll is 0 to 100 inclusive. Low temperatures subtract from it and high ones add, and
        ' both blocks can apply. For example, temperature 1 with tempnr1 3 and edayLower 10
        ' subtracts 20 and adds nothing, so 35 becomes 15.
        Dim temp As Integer = RA.Next(0, 101)
        Dim newAvgc As Integer = ctemp

        If temperatureType <= Math.Max(-6, tempnr1 - 2) Then
            temp -= 20
        ElseIf temperatureType <= tempnr1 Then
            temp -= 15
        ElseIf temperatureType <= edayLower - 4 Then
            temp -= 10
        ElseIf temperatureType <= edayLower - 2 Then
            temp -= 5
        End If

        If temperatureType >= Math.Min(16, edayLower + 2) Then
            temp += 20
        ElseIf temperatureType >= edayLower Then
            temp += 15
        ElseIf temperatureType >= tempnr1 + 4 Then
            temp += 10
        ElseIf temperatureType >= tempnr1 + 2 Then
            temp += 5
        End If

        ' Low rolls raise the offset and high rolls lower it, so cold temperatures tend to warm
        ' and hot ones to cool. Rolls from 21 to 79 change nothing.
        If temp <= 5 Then
            newAvgc += 2
        ElseIf temp <= 20 Then
            newAvgc += 1
        ElseIf temp >= 95 Then
            newAvgc -= 2
        ElseIf temp >= 80 Then
            newAvgc -= 1
        End If

        ' The lower bound is applied first, so if the bounds cross, the upper one wins.
        If newAvgc < edayDistance Then newAvgc = edayDistance
        If newAvgc > sdayDistance Then newAvgc = sdayDistance

        ' The offset ends within one step of ctemp. For example, ctemp 2 with a roll of 3 gives 4,
        ' which is capped to 3. A band forcing it down to 0 gives 1 instead.
        If newAvgc > ctemp Then
            newAvgc = Math.Min(newAvgc, ctemp + 1)
        ElseIf newAvgc < ctemp Then
            newAvgc = Math.Max(newAvgc, ctemp - 1)
        End If

        ' The new offset goes onto this slot's own base, so the temperature follows base changes
        ' between slots even when the offset is unchanged.
        If dayType = 2 Then temperatureType = sdayLower + newAvgc
        If dayType = 4 Then temperatureType = sdayPerc + newAvgc
        If dayType = 3 Or dayType = 1 Then temperatureType = CInt((sdayLower + sdayPerc) / 2) + newAvgc

        ' -6 and 16 bound the result whatever the offsets were.
        If temperatureType > 16 Then temperatureType = 16
        If temperatureType < -6 Then temperatureType = -6

        Return temperatureType
    End Function

    ''' <summary>
    ''' Advances the 0 to 100 gauge value of rail hexes owned by the regime whose turn it is, then
    ''' turns each rail hex's value into a blockRail value from that regime's viewpoint. A regime
    ''' with gaugeType 1 drives values toward 0 and one with type 2 toward 100, at
    ''' gaugeConversionSpeed per call.
    ''' </summary>
    Sub ExecHardcodedDC_VRgauge(ByVal libName As String)

        ' libvarptr selects the hex library variable that stores each hex's gauge value.
        Dim libvarptr As Integer = game.Data.FindLibVar("gauge", libName)
        Dim useGauge As Integer = CInt(Val(CheckLibVarGlobal(libName, "useGauge", 0, 0)))

        ' gtransition is indexed by regime, so hex Regime values and game.Data.Turn index it
        ' directly.
        Dim gtransition(game.Data.RegimeCounter + 1) As Integer
        For q As Integer = 0 To game.Data.RegimeCounter
            gtransition(q) = CInt(Val(CheckLibVarRegime(q, libName, "gaugeType", 0)))
        Next

        Dim grate As Integer = CInt(Val(CheckLibVarRegime(game.Data.Turn, libName, "gaugeConversionSpeed", 0)))

        Dim bvlength As Integer = game.Data.MapObj(0).MapWidth
        Dim bhlength As Integer = game.Data.MapObj(0).MapHeight

        Dim tempZOC(bvlength, bhlength) As Integer

        Dim x2 As Integer
        Dim y2 As Integer
        Dim q2 As Integer
        Dim hasRail As Integer
        Dim railtype1 As Integer
        Dim centerowner As Integer
        Dim centervalue As Integer

        ' blockRail is reset on every hex before the early exits, so with the rule variable or
        ' useGauge off no hex keeps a block value.
        For x2 = 0 To bvlength
            For y2 = 0 To bhlength
                game.Data.MapObj(0).HexObj(x2, y2).blockRail = 0
                tempZOC(x2, y2) = 0
            Next
        Next

        If game.Data.RuleVar(723) < 1 Then
            Exit Sub
        End If

        If useGauge < 1 Then
            Exit Sub
        End If

        'if start of game, check each hex for railway and put value 0 or 100 accordingly.
        If game.Data.Turn = 0 And game.Data.Round = 1 Then
            ' Seeding happens only on turn 0, round 1. Rail hexes of gaugeType 1 owners start at 0
            ' and those of type 2 owners at 100. Other owners, unowned hexes and non-rail hexes
            ' keep their stored value.
            For x2 = 0 To bvlength
                For y2 = 0 To bhlength
                    hasRail = 0
                    ' A hex counts as rail when any of its six road slots holds a road type whose
                    ' blockRailType is above -1. The first match ends the scan.
                    For q2 = 0 To 5
                        railtype1 = game.Data.MapObj(0).HexObj(x2, y2).RoadType(q2)
                        If railtype1 > -1 Then
                            If game.Data.RoadTypeObj(railtype1).blockRailType > -1 Then
                                hasRail = 1
                                Exit For
                            End If
                        End If
                    Next
                    If hasRail > 0 Then
                        centerowner = game.Data.MapObj(0).HexObj(x2, y2).Regime
                        If centerowner > -1 Then
                            If gtransition(centerowner) = 1 Then
                                game.Data.MapObj(0).HexObj(x2, y2).SetHexLibVarValue(libvarptr, 0)
                            ElseIf gtransition(centerowner) = 2 Then
                                game.Data.MapObj(0).HexObj(x2, y2).SetHexLibVarValue(libvarptr, 100)
                            End If
                        End If
                    End If

                Next
            Next
        End If

        'create zoc influence
        For x2 = 0 To bvlength
            For y2 = 0 To bhlength
                hasRail = 0
                For q2 = 0 To 5
                    railtype1 = game.Data.MapObj(0).HexObj(x2, y2).RoadType(q2)
                    If railtype1 > -1 Then
                        If game.Data.RoadTypeObj(railtype1).blockRailType > -1 Then
                            hasRail = 1
                            Exit For
                        End If
                    End If
                Next
                If hasRail > 0 Then
                    centerowner = game.Data.MapObj(0).HexObj(x2, y2).Regime
                    centervalue = game.Data.MapObj(0).HexObj(x2, y2).GetHexLibVarValue(libvarptr)
                    If centerowner > -1 Then
                        ' Only hexes owned by the moving regime convert. For example, gaugeType 1
                        ' with value 100 and rate 30 gives 70, then 40, 10 and 0 on later turns,
                        ' the last clamped from -20.
                        If centerowner = game.Data.Turn Then
                            If gtransition(centerowner) = 1 Then
                                If centervalue > 0 Then
                                    centervalue -= grate
                                    If centervalue < 0 Then
                                        centervalue = 0
                                    End If
                                End If
                            ElseIf gtransition(centerowner) = 2 Then
                                If centervalue < 100 Then
                                    centervalue += grate
                                    If centervalue > 100 Then
                                        centervalue = 100
                                    End If
                                End If
                            End If
                            game.Data.MapObj(0).HexObj(x2, y2).SetHexLibVarValue(libvarptr, centervalue)
                        End If
                        ' Every owned rail hex, friendly or not, gets a block value. Under type 1
                        ' it is the value itself when above 10; under type 2 it is 90 minus the
                        ' value when below 90. For example, value 30 gives 60, and 95 gives none.
                        If gtransition(game.Data.Turn) = 1 Then
                            If centervalue > 10 Then
                                tempZOC(x2, y2) = centervalue
                            End If
                        ElseIf gtransition(game.Data.Turn) = 2 Then
                            If centervalue < 90 Then
                                tempZOC(x2, y2) = 90 - centervalue
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' blockRail is written only when the moving regime's gauge type is above 0; otherwise the
        ' earlier reset to 0 stands.
        If gtransition(game.Data.Turn) > 0 Then
            For x2 = 0 To bvlength
                For y2 = 0 To bhlength
                    game.Data.MapObj(0).HexObj(x2, y2).blockRail = tempZOC(x2, y2)
                Next
            Next
        End If

    End Sub


End Class
