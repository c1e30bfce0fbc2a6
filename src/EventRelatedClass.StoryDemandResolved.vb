' Resolves a regime's open demands and promises once per turn after the first round. It rewards or
' penalises the regime and reports every outcome in one event screen. The method reads the current
' regime's statistics from the donations string list, then walks the demands string list. For each
' open row owned by this regime it measures the promised quantity and decides whether the promise
' is met. When the outcome is final, it adjusts profile, faction happiness, Word and research
' points, and writes a status back into the row. Per-row text builds up in one message string, and
' each decided row also queues a cinematic; the screen is built only after every row is resolved,
' and only if that string is non-empty.
Partial Public Class EventRelatedClass

    Public Sub ExecHardcodedStory_Demand_Resolved(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim demandRegime, demandRound, demanderId, demandStatus As Integer
        Dim k, row As Integer
        Dim mh As String
        Dim ap, ar, [as] As String
        ' libref names the library whose string-list IDs are resolved below; each lookup passes a
        ' library-local number through CheckStringlistID and then GetStringListByID to get the
        ' index used with game.Data.StringListObj.
        Dim libref As String = "SE_Data"
        Dim characterSet As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' regime is the id of the regime whose turn it is, not its index; string-list rows are
        ' keyed by this id, while hex ownership and RegimeObj are compared and indexed with
        ' game.Data.Turn further down.
        Dim regime As Integer = game.Data.RegimeObj(game.Data.Turn).id

        'get string IDs
        Dim stringlistEXTENDEDMESSAGES As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 191, 0, 0))
        Dim stringlistEVENTCINEMATICS As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 196, 0, 0))
        Dim stringlistDUALBACKGROUND As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 204, 0, 0))

        stringlistEXTENDEDMESSAGES = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 191, 0, 0))
        stringlistEVENTCINEMATICS = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 196, 0, 0))

        Dim stringlistARTEFACTS As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 123, 0, 0))
        Dim stringListHISTORY As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 160, 0, 0))
        Dim stringlistSCORE As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 289, 0, 0))

        Dim stringlistCountryProfile As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 148, 0, 0))
        Dim stringlistEventMessageLibrary As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 144, 0, 0))
        Dim stringListPushback As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 184, 0, 0))
        Dim stringListpushBackText As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 188, 0, 0))
        stringListHISTORY = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(libref, 160, 0, 0))
        Dim stringlistFactions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 200, 0, 0))
        ' Demand rows are read by column below: 0 owner regime id, 1 promise type, 2 to 4
        ' parameters, 5 deadline round, 8 demander, 9 status, 10 profile id, 11 and 12 type
        ' references.
        Dim stringlistDemands As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 398, 0, 0))
        Dim stringlistProfileNames As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 387, 0, 0))
        ' Each regime statistic below is read from this list by matching regime in column 0 and a
        ' key name in column 1, taking the value from column 2.
        Dim stringlistDonations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 210, 0, 0))
        Dim stringlistEventStore As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 275, 0, 0))
        stringlistCountryProfile = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 148, 0, 0))
        stringlistEventMessageLibrary = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 144, 0, 0))

        Dim world_text As String
        Dim world_text2 As String
        Dim world_text3 As String
        Dim world_text4 As String

        'get regime levels
        Dim techLevel As Integer = CInt(Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "techLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "techLevelFraction", 2)))
        Dim adminLevel As Integer = CInt(Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "adminLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "adminLevelFraction", 2)))
        Dim cultureLevel As Integer = CInt(Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "cultureLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "cultureLevelFraction", 2)))

        'set variables to use
        If (game.Data.Round > 1) = False Then
            Exit Sub
        End If

        ' Each statistic is parsed with Val and converted implicitly to Integer, so empty or
        ' non-numeric text reads as 0 and fractional values are rounded; a promise with a positive
        ' threshold on such a statistic therefore counts as not met.
        Dim soldiersort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "percentageSoldiers", 2))
        Dim workersort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "percentageWorkers", 2))
        Dim securitysort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageSecurity", 2))
        Dim healthsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageHealth", 2))
        Dim entertainmentsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageEntertainment", 2))
        Dim educationsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageEducation", 2))
        Dim qolsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageQOL", 2))
        Dim researchsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "levelsResearch", 2))
        Dim industrysort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "levelsIndustry", 2))
        Dim miningsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "levelsMining", 2))
        Dim privatesort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "levelsPrivate", 2))
        Dim monumentsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "levelsGrandMonuments", 2))
        Dim moralesort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageMorale", 2))
        Dim happinesssort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averagePopHapiness", 2))
        Dim workerhappinesssort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageWorkerHapiness", 2))
        Dim hexsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "countMapHex", 2))
        Dim vpsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "countVP", 2))
        Dim bpsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "countBP", 2))
        Dim leadersort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "countLeaders", 2))
        Dim regimesort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "countPeaceRegimes", 2))
        Dim relationsort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageDipRelation", 2))
        Dim casualtysort As Integer = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "averageLongtermCasualties", 2))
        bpsort = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "countBP", 2))


        ' mh collects the report text for all resolved rows; it stays empty when nothing is
        ' decided this turn, which suppresses the whole screen at the end.
        mh = ""
        ' The loop visits row indices 0 through Length inclusive; rows are filtered by owner and
        ' by status 0, so rows already marked 1 or 2 on earlier turns are skipped.
        For k = 0 To game.Data.StringListObj(stringlistDemands).Length
            row = k
            demandRegime = Val(game.Data.StringListObj(stringlistDemands).Data(row, 0))
            demandRound = Val(game.Data.StringListObj(stringlistDemands).Data(row, 5))
            demanderId = Val(game.Data.StringListObj(stringlistDemands).Data(row, 8))
            demandStatus = Val(game.Data.StringListObj(stringlistDemands).Data(row, 9))
            ' Only open rows belonging to the current regime are resolved; demanderId and
            ' defaultregimeId both come from column 8, the first choosing wording and rewards, the
            ' second used as the faction key.
            If demandRegime = regime And demandStatus = 0 Then
                Dim promiseceases As Boolean = False
                ' A promise ceases once its deadline round in column 5 is at or before the current
                ' round; before that, a failing promise is left open and rechecked on later turns,
                ' while a met promise other than a hold can already be rewarded.
                If demandRound <= game.Data.Round Then promiseceases = True
                Dim promisetype As Integer = Val(game.Data.StringListObj(stringlistDemands).Data(row, 1))
                ap = game.Data.StringListObj(stringlistDemands).Data(row, 2)
                ar = game.Data.StringListObj(stringlistDemands).Data(row, 3)
                [as] = game.Data.StringListObj(stringlistDemands).Data(row, 4)
                Dim defaultregimeId As Integer = Val(game.Data.StringListObj(stringlistDemands).Data(row, 8))
                Dim world_string As String
                Dim profileId As Integer = Val(game.Data.StringListObj(stringlistDemands).Data(row, 10))
                Dim stringlistDemandTypesID As Integer = Val(game.Data.StringListObj(stringlistDemands).Data(row, 11))
                Dim stringlistDemandTypes As String = game.Data.StringListObj(stringlistDemands).Data(row, 12)
                Dim profileName As String

                Dim displayRel As Boolean = False

                ' A non-positive type reference aborts the whole method, not just this row: later
                ' rows are not examined and text already gathered in mh is never shown.
                If stringlistDemandTypesID < 1 Then
                    MsgBox("Bug 88920")
                    Exit Sub
                End If

                ' The faction name comes from column 4 of the factions row keyed by the demander
                ' id; a demander of -1 replaces it with "our subjects", and only a stored text
                ' whose numeric value is -1 marks a faction that no longer exists, since Val of an
                ' ordinary name gives 0.
                world_string = game.Data.StringListObj(stringlistFactions).GetData(0, defaultregimeId, 4)
                If demanderId = -1 Then
                    world_string = "our subjects"
                End If
                If CInt(Val(world_string)) = -1 Then
                    world_string = "no longer existing Faction"
                End If
                ' profileName is both display text and the key of the profile statistic in the
                ' donations list, so the same name is read for type 1 and written when profile
                ' points change below.
                profileName = game.Data.StringListObj(stringlistProfileNames).GetData(0, profileId, 5)

                ' displayCon records whether the promise is currently met; each type block below
                ' sets it, and a type matched by no block leaves it False, so such a row is
                ' treated as failing once it ceases.
                Dim displayCon As Boolean = False
                world_text = ""
                world_text2 = ""
                Dim world_level As Integer = 0

                ' Threshold types compare the promised amount in ap with the measured level and
                ' count equality as met; for example ap "50" against a profile at 62 points sets
                ' displayCon and appends the "higher or equal" wording.
                If promisetype = 1 Then 'profile 
                    world_level = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, profileName, 2))
                    world_text = "Your profile '" + profileName + "' is at " + world_level.ToString + " points. "
                    ' In a single-line If every statement after the colon is conditional, so
                    ' displayCon and the wording change together; the two lines cover both sides
                    ' of the comparison, so exactly one of them runs.
                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the promised "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the promised "
                    world_text += ap + " points we promised to " + world_string + "."
                End If

                If promisetype = 2 Then 'conquer
                    ' For conquest, ap and ar are hex coordinates; the range check includes
                    ' MapWidth and MapHeight themselves, and coordinates outside it make the
                    ' promise count as met with a generic 'disputable' text instead of indexing
                    ' the map.
                    If CInt(Val(ap)) >= 0 And CInt(Val(ar)) >= 0 And CInt(Val(ap)) <= game.Data.MapObj(0).MapWidth And CInt(Val(ar)) <= game.Data.MapObj(0).MapHeight Then
                        world_level = game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).Regime
                        world_text = ""
                        ' The hex's owning regime is compared with game.Data.Turn, so the promise
                        ' is met only if the regime whose turn it is owns the target hex right
                        ' now.
                        If game.Data.Turn = world_level Then
                            displayCon = True
                            world_text = "You kept your "
                        End If
                        If game.Data.Turn <> world_level Then
                            displayCon = False
                            world_text = "You failed in your "
                        End If
                        world_text3 = ""
                        ' The hex label is chosen by priority: first a name from the hex-name
                        ' string list, via the hexName library variable, when its stored index is
                        ' positive. Otherwise GetHexName supplies it, and a location on the hex
                        ' overrides both.
                        Dim stringlistHex As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 382, 0, 0))
                        Dim hexNamePosition As Integer = game.Data.FindLibVar("hexName", "SE_Data")
                        Dim hexValuePosition As Integer = game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).GetHexLibVarValue(hexNamePosition)
                        Dim tempHex As String = ""
                        If hexValuePosition > 0 Then tempHex = game.Data.StringListObj(stringlistHex).GetData(0, hexValuePosition, 1)

                        If tempHex.Length > 0 Then
                            world_text3 = tempHex
                        Else
                            world_text3 = game.HandyFunctionsObj.GetHexName(Val(ap), Val(ar), 0, False)
                        End If
                        If game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).Location > -1 Then world_text3 = game.Data.LocObj(game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).Location).Name
                        ' Coordinates are appended only when the label has no comma; for ap "12"
                        ' and ar "7" a plain name becomes "Name (12,7)".
                        If InStr(world_text3, ",") < 1 Then
                            world_text3 += " (" + ap + "," + ar + ")"
                        End If
                        world_text += "promise to " + world_string + " to conquer " + world_text3 + "."
                    Else
                        displayCon = True
                        world_text = "You held a 'disputable' promise to " + world_string + ". (There has been confusion on the actual promise, but all is ok)"
                    End If
                End If

                ' Holding promises use the same coordinate check; an out-of-range target counts as
                ' met but also sets displayRel, so unlike conquest it is only rewarded once the
                ' deadline is reached.
                If promisetype = 3 And Not (CInt(Val(ap)) >= 0 And CInt(Val(ar)) >= 0 And CInt(Val(ap)) <= game.Data.MapObj(0).MapWidth And CInt(Val(ar)) <= game.Data.MapObj(0).MapHeight) Then 'hold
                    displayRel = True
                    displayCon = True
                    world_text = "You held a 'disputable' promise to " + world_string + ". (There has been confusion on the actual promise, but all is ok)"
                ElseIf promisetype = 3 Then 'hold
                    ' displayRel marks a promise that must still be true when it ceases; the
                    ' reward test below requires promiseceases for these rows, so holding the hex
                    ' early earns nothing yet.
                    displayRel = True
                    ' ap and ar are used as hex coordinates here; out-of-range coordinates
                    ' are handled by the branch above, as for conquer promises.
                    world_level = game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).Regime
                    world_text = ""
                    If game.Data.Turn = world_level Then
                        displayCon = True
                        world_text = "You kept your "
                    End If
                    If game.Data.Turn <> world_level Then
                        displayCon = False
                        world_text = "You failed in your "
                    End If
                    world_text4 = ""
                    Dim stringlistHex As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 382, 0, 0))
                    Dim hexNamePosition As Integer = game.Data.FindLibVar("hexName", "SE_Data")
                    Dim hexValuePosition As Integer = game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).GetHexLibVarValue(hexNamePosition)
                    Dim tempHex As String = ""
                    If hexValuePosition > 0 Then tempHex = game.Data.StringListObj(stringlistHex).GetData(0, hexValuePosition, 1)
                    If tempHex.Length > 0 Then
                        world_text4 = tempHex
                    Else
                        world_text4 = game.HandyFunctionsObj.GetHexName(Val(ap), Val(ar), 0, False)
                    End If
                    If game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).Location > -1 Then world_text4 = game.Data.LocObj(game.Data.MapObj(0).HexObj(Val(ap), Val(ar)).Location).Name
                    If InStr(world_text4, ",") < 1 Then
                        world_text4 += " (" + ap + "," + ar + ")"
                    End If
                    world_text += "promise to " + world_string + " to hold " + world_text4 + "."
                End If

                ' Types 11 and 12 compare the soldier or worker percentage with ap as a minimum,
                ' so a percentage equal to ap is met.
                If promisetype >= 11 And promisetype <= 12 Then
                    'soldiers
                    If promisetype = 11 Then
                        world_level = soldiersort
                        world_text = "Your percentage of Soldiers is at " + world_level.ToString + "%. "
                    End If
                    If promisetype = 12 Then
                        world_level = workersort
                        world_text = "Your percentage of Workers is at " + world_level.ToString + "%. "
                    End If

                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the "
                    world_text += ap + "% we promised to " + world_string + "."
                End If

                ' Types 21 to 25 pick one average score each and share the same at-least
                ' comparison against ap, with the text reporting points.
                If promisetype >= 21 And promisetype <= 25 Then
                    If promisetype = 21 Then
                        world_level = securitysort
                        world_text = "Your average Security score is at " + world_level.ToString + " points. "
                    End If
                    If promisetype = 22 Then
                        world_level = healthsort
                        world_text = "Your average Health score is at " + world_level.ToString + " points. "
                    End If
                    If promisetype = 23 Then
                        world_level = entertainmentsort
                        world_text = "Your average Entertainment score is at " + world_level.ToString + " points. "
                    End If
                    If promisetype = 24 Then
                        world_level = educationsort
                        world_text = "Your average Eduction score is at " + world_level.ToString + " points. "
                    End If
                    If promisetype = 25 Then
                        world_level = qolsort
                        world_text = "Your average QOL score is at " + world_level.ToString + " points. "
                    End If

                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the "
                    world_text += ap + " points we promised to " + world_string + "."
                End If

                ' Type 92 is grouped with 31 to 34 because it uses the same asset-level comparison
                ' and closing sentence.
                If (promisetype >= 31 And promisetype <= 34) Or promisetype = 92 Then
                    If promisetype = 31 Then
                        world_level = researchsort
                        world_text = "The total of your BP Assets is at " + world_level.ToString + " levels. "
                    End If
                    If promisetype = 32 Then
                        world_level = miningsort
                        world_text = "The total of your Mining Assets is at " + world_level.ToString + " levels. "
                    End If
                    If promisetype = 33 Then
                        world_level = industrysort
                        world_text = "The total of your Industry Assets is at " + world_level.ToString + " levels. "
                    End If
                    If promisetype = 34 Then
                        world_level = privatesort
                        world_text = "The total of your Private Assets is at " + world_level.ToString + " levels. "
                    End If
                    If promisetype = 92 Then
                        world_level = monumentsort
                        world_text = "The total of your Grand Monument Assets is at " + world_level.ToString + " levels. "
                    End If

                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the "
                    world_text += ap + " points we promised to " + world_string + "."
                End If

                ' Types 41 to 43 compare morale or happiness percentages, again treating ap as a
                ' minimum that equality satisfies.
                If (promisetype >= 41 And promisetype <= 43) Then
                    If promisetype = 41 Then
                        world_level = moralesort
                        world_text = "Your Soldiers' Morale is at " + world_level.ToString + "%. "
                    End If
                    If promisetype = 42 Then
                        world_level = happinesssort
                        world_text = "Your Population's Happiness is at " + world_level.ToString + "%. "
                    End If
                    If promisetype = 43 Then
                        world_level = workerhappinesssort
                        world_text = "Your Workers' Happiness is at " + world_level.ToString + "%. "
                    End If

                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the "
                    world_text += ap + "% we promised to " + world_string + "."
                End If

                ' Types 51 to 56 share one comparison, and only the unit word in the closing
                ' sentence is chosen per type; the same ap <= level test applies to every type
                ' here, including 56.
                If (promisetype >= 51 And promisetype <= 56) Then
                    If promisetype = 51 Then
                        world_level = hexsort
                        world_text = "Map Hexes count with Recon on them is at " + world_level.ToString + " Hexes. "
                    End If
                    If promisetype = 52 Then
                        world_level = vpsort
                        world_text = "VP count is at " + world_level.ToString + " points. "
                    End If
                    If promisetype = 53 Then
                        world_level = leadersort
                        world_text = "Our leader count is at " + world_level.ToString + " Leaders. "
                    End If
                    If promisetype = 54 Then
                        world_level = regimesort
                        world_text = "You are at Peace with " + world_level.ToString + " bordering Regimes. "
                    End If
                    If promisetype = 55 Then
                        world_level = relationsort
                        world_text = "Our average Relation with bordering Regimes is at " + world_level.ToString + " points. "
                    End If
                    If promisetype = 56 Then
                        world_level = casualtysort
                        world_text = "Our average long term casualties are at " + world_level.ToString + " average soldiers lost per Zone. "
                    End If

                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the "
                    If promisetype = 51 Then world_text += ap + " Hexes we promised to " + world_string + "."
                    If promisetype = 52 Then world_text += ap + " points we promised to " + world_string + "."
                    If promisetype = 53 Then world_text += ap + " Leaders we promised to " + world_string + "."
                    If promisetype = 54 Then world_text += ap + " Regimes we promised to " + world_string + "."
                    If promisetype = 55 Then world_text += ap + " points we promised to " + world_string + "."
                    If promisetype = 56 Then world_text += ap + " average soldiers lost we promised to " + world_string + "."

                End If

                ' Type 71 compares the stored countBP value with ap in the same way as the other
                ' threshold types.
                If promisetype = 71 Then
                    world_level = bpsort
                    world_text = "Your BP production is at " + world_level.ToString + " points. "
                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the "
                    world_text += ap + " points we promised to " + world_string + "."
                End If

                ' Tech, civilisation and admin levels are compared in hundredths, so ap is stored
                ' in hundredths too; ap "250" is printed as 2.5 and is met by a level of 250 or
                ' more.
                If (promisetype >= 81 And promisetype <= 83) Then
                    If promisetype = 81 Then
                        world_level = techLevel
                        world_text = "Our Tech Level is at " + Math.Round(world_level / 100, 2).ToString + ". "
                    End If
                    If promisetype = 82 Then
                        world_level = cultureLevel
                        world_text = "Our Civilisation Level is at " + Math.Round(world_level / 100, 2).ToString + ". "
                    End If
                    If promisetype = 83 Then
                        world_level = adminLevel
                        world_text = "Our Admin Level is at " + Math.Round(world_level / 100, 2).ToString + ". "
                    End If

                    If CInt(Val(ap)) <= world_level Then displayCon = True : world_text += "and that is higher or equal to the "
                    If CInt(Val(ap)) > world_level Then displayCon = False : world_text += "and that is lower than the "
                    world_text += Math.Round(CInt(Val(ap)) / 100, 2).ToString + " level we promised to " + world_string + "."
                End If

                ' Type 91 is a war promise: ap holds the target regime's id, GetRegimeByID turns
                ' it into an index, and a result of -1 means that regime is gone, which counts as
                ' kept.
                If promisetype = 91 Then
                    Dim enemy As Integer = game.HandyFunctionsObj.GetRegimeByID(Val(ap))

                    If enemy > -1 Then
                        ' A RegimeRel value of 0 is required. In addition, either dipClear must be
                        ' 1 in the event store for this regime and target, or the target's
                        ' relationship entry in the country list must differ from 2.
                        world_level = game.Data.RegimeObj(game.Data.Turn).RegimeRel(enemy)
                        Dim dipclear As Integer = Val(game.Data.StringListObj(stringlistEventStore).GetData3(0, regime, 1, Val(ap), 2, "dipClear", 3))
                        Dim stringlistCountrySet As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libref, 143, 0, 0))
                        Dim relationship As Integer = Val(game.Data.StringListObj(stringlistCountrySet).GetData(0, ap, 1)) ' current relationship level
                        world_text = ""
                        ' This single-line If has an Else, so the statements after Else run only
                        ' when the condition fails; each branch sets both displayCon and the
                        ' opening words.
                        If world_level = 0 And (dipclear = 1 Or relationship <> 2) Then displayCon = True : world_text = "You kept your " Else displayCon = False : world_text = "You failed in your "
                        world_text += "promise to " + world_string + " to go to War with " + game.Data.RegimeObj(enemy).Name + "."
                    Else
                        displayCon = True
                        world_text = "You kept your promise to " + world_string + " to go to War with a specific Regime. Because that Regime has dissapeared."
                    End If
                End If

                Dim resolutionText As String = ""
                Dim newworld_level As Integer
                Dim deltaworld_level As Integer

                ' Penalties apply only when the promise is both unmet and past its deadline; a
                ' failing promise still within its deadline falls through untouched and keeps
                ' status 0.
                If displayCon = False And promiseceases = True Then
                    If demanderId > -1 Then
                        'profile decrease value
                        world_level = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, profileName, 2))
                        ' The profile is scaled to 80 percent and converted back to Integer, so a
                        ' profile of 55 becomes 44 with a reported loss of 11.
                        newworld_level = Val(world_level * 0.8)
                        deltaworld_level = world_level - newworld_level
                        game.Data.StringListObj(stringlistDonations).SetData2(0, regime, 1, profileName, 2, newworld_level, True)
                        resolutionText += vbNewLine + "Your profile '" + profileName + "' decreased with -" + deltaworld_level.ToString + " points."

                        'profile culture sympathy decrease value
                        world_level = Val(game.Data.StringListObj(stringlistFactions).GetData(0, defaultregimeId, 5))
                        ' Faction happiness drops to 70 percent; a value of 40 becomes 28, a loss
                        ' of 12, and the new value is written back to column 5 of the faction row.
                        newworld_level = Val(world_level * 0.7)
                        deltaworld_level = world_level - newworld_level
                        resolutionText += vbNewLine + "Happiness of " + world_string + " decreased with -" + deltaworld_level.ToString + " points."
                        game.Data.StringListObj(stringlistFactions).SetData(0, defaultregimeId, 5, newworld_level, False)
                    End If

                    'word decrease value
                    world_level = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "word", 2))
                    newworld_level = Val(world_level * 0.8)
                    deltaworld_level = world_level - newworld_level
                    game.Data.StringListObj(stringlistDonations).SetData2(0, regime, 1, "word", 2, newworld_level, True)
                    resolutionText = resolutionText + vbNewLine + "Your Word score decreased with -" + deltaworld_level.ToString + " points."
                    ' Writing status 2 into column 9 of the row keyed by column 11 closes it, so
                    ' the status-0 filter in the loop skips it on later turns.
                    game.Data.StringListObj(stringlistDemands).SetData(11, stringlistDemandTypesID, 9, 2, False) ' mark this record as failed

                End If

                ' Rewards apply when the promise is met and either it is not a hold or its
                ' deadline has arrived; met non-hold promises are therefore settled as soon as
                ' they are met, even before the deadline.
                If displayCon = True And ((promiseceases = True And displayRel = True) Or displayRel = False) Then

                    'reputation increase value
                    '=========================
                    If demanderId > -1 Then

                        world_level = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, profileName, 2))
                        ' The gain comes from GetInversePercentage with 20 and 100, and the
                        ' reported delta is whatever it adds; the faction happiness gain below
                        ' uses 30 instead.
                        newworld_level = world_level + GetInversePercentage(world_level, 20, 100)
                        deltaworld_level = newworld_level - world_level
                        game.Data.StringListObj(stringlistDonations).SetData2(0, regime, 1, profileName, 2, newworld_level, True)
                        resolutionText += vbNewLine + "Your profile '" + profileName + "' increased with +" + deltaworld_level.ToString + " points."


                        'profile Culture Sympathy increase value
                        '=======================================
                        world_level = Val(game.Data.StringListObj(stringlistFactions).GetData(0, defaultregimeId, 5))
                        newworld_level = world_level + GetInversePercentage(world_level, 30, 100)
                        deltaworld_level = newworld_level - world_level
                        resolutionText += vbNewLine + "Happiness of " + world_string + " increased with +" + deltaworld_level.ToString + " points."
                        game.Data.StringListObj(stringlistFactions).SetData(0, defaultregimeId, 5, newworld_level, False)

                    End If

                    'word increase value
                    '===================
                    world_level = Val(game.Data.StringListObj(stringlistDonations).GetData2(0, regime, 1, "word", 2))
                    ' Both branches pass the same arguments, so the Word gain does not depend on
                    ' who made the demand.
                    If demanderId > -1 Then
                        newworld_level = world_level + GetInversePercentage(world_level, 20, 100)
                    Else
                        newworld_level = world_level + GetInversePercentage(world_level, 20, 100)
                    End If
                    deltaworld_level = newworld_level - world_level
                    game.Data.StringListObj(stringlistDonations).SetData2(0, regime, 1, "word", 2, newworld_level, True)
                    resolutionText = resolutionText + vbNewLine + "Your Word score increased with +" + deltaworld_level.ToString + " points."
                    ' The flat 20 research points apply when demanderId is below 1, so a demander
                    ' of 0 receives both the profile rewards above and this bonus.
                    If demanderId < 1 Then
                        deltaworld_level = 20
                        game.Data.RegimeObj(game.Data.Turn).ResPts += deltaworld_level
                        resolutionText = resolutionText + vbNewLine + "Your PP increased with +" + deltaworld_level.ToString + " points."
                    End If

                    'Diplomatic Mark value
                    '=====================
                    game.Data.StringListObj(stringlistDemands).SetData(11, stringlistDemandTypesID, 9, 1, False) ' mark this record as succeeded

                Else
                    ' A hold promise met before its deadline reaches this Else with displayCon
                    ' still True; clearing the flag suppresses both its cinematic and its message,
                    ' so the row stays silent and open.
                    displayCon = False

                End If

                'Cinematic value
                ''===========
                If displayCon = True Then
                    'cinematic
                    Dim cinematicStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    ' The new cinematic's id is one past the highest column-0 value divided by 10
                    ' and rounded; a highest value of 47 gives CInt(4.7) = 5 and then 6, and the
                    ' clamps keep the id at 1 or more.
                    Dim cinematicmaxID As Integer = game.Data.StringListObj(cinematicStringList).GetHighestValue(0, False)
                    cinematicmaxID = CInt(cinematicmaxID / 10)
                    If cinematicmaxID < 0 Then cinematicmaxID = 0
                    cinematicmaxID += 1
                    If cinematicmaxID < 1 Then cinematicmaxID = 1
                    ' Success cinematics differ only in title and in the numeric argument 14; the
                    ' demander decides whether the title speaks of a Promise or a Demand.
                    If demanderId = -1 Then
                        Helper_AddCinematic(cinematicmaxID, "Promise kept", world_text, "", "", 14, -1, Nothing, -1, -1, "", "")
                    Else
                        Helper_AddCinematic(cinematicmaxID, "Succesful delivery on a Demand", world_text, "", "", 14, -1, Nothing, -1, -1, "", "")
                    End If
                ElseIf promiseceases = True Then
                    'cinematic
                    Dim cinematicStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    ' The failure cinematic repeats the id calculation above and passes 15. It is
                    ' queued only when the promise has ceased, matching the penalty condition, so
                    ' open promises never produce one.
                    Dim cinematicmaxID As Integer = game.Data.StringListObj(cinematicStringList).GetHighestValue(0, False)
                    cinematicmaxID = CInt(cinematicmaxID / 10)
                    If cinematicmaxID < 0 Then cinematicmaxID = 0
                    cinematicmaxID += 1
                    If cinematicmaxID < 1 Then cinematicmaxID = 1
                    If demanderId = -1 Then
                        Helper_AddCinematic(cinematicmaxID, "Failed to deliver on a Promise", world_text, "", "", 15, -1, Nothing, -1, -1, "", "")
                    Else
                        Helper_AddCinematic(cinematicmaxID, "Failed on a Demand", world_text, "", "", 15, -1, Nothing, -1, -1, "", "")
                    End If
                End If

                'message value
                '=============
                If displayCon = True Then
                    ' Each decided row appends a headline, the status sentence from world_text and
                    ' the list of changes from resolutionText, separated by blank lines.
                    If demanderId > -1 Then
                        mh += "A Demand has been succesfully resolved."
                    Else
                        mh += "A Promise has been kept."
                    End If
                    mh += vbNewLine + vbNewLine
                    mh += world_text
                    mh += vbNewLine
                    mh += resolutionText
                    mh += vbNewLine + vbNewLine
                ElseIf promiseceases = True Then
                    If demanderId > -1 Then
                        mh += "We have failed to resolve a Demand."
                    Else
                        mh += "We have failed to deliver a Promise."
                    End If
                    mh += vbNewLine + vbNewLine
                    mh += world_text
                    mh += vbNewLine
                    mh += resolutionText
                    mh += vbNewLine + vbNewLine
                End If

            End If ' is it from the player
        Next ' k = max demands

        ' The screen is built only when at least one row produced text; otherwise no IO elements
        ' are added this turn.
        If mh.Length > 0 Then

            Dim events As New SimpleList
            Dim newEvent As Boolean = False
            Dim id As Integer
            Dim firstName, lastName, title, world_text1 As String
            Dim surrogateLeader As String

            ' The speaking character is picked for this regime, and its id keys the name and title
            ' lookups in the event-cinematics list and is stored as a hidden value.
            id = Helper_GetCharacterId(regime, 8, -1, 0, -1)
            newEvent = True
            ' IO_AddClear runs before any element is added, so the screen starts empty.
            IO_AddClear()


            firstName = game.Data.StringListObj(stringlistEVENTCINEMATICS).GetData(0, id, 2)
            lastName = game.Data.StringListObj(stringlistEVENTCINEMATICS).GetData(0, id, 3)
            title = game.Data.StringListObj(stringlistEVENTCINEMATICS).GetData(0, id, 4)
            surrogateLeader = Helper_GetCharacterJobTitle(id, False, False)

            ' Hidden values record the story, the character and the first instance id along with
            ' the screen.
            IO_AddHidden("STORYID", storyId)
            IO_AddHidden("CHARID", id)
            IO_AddHidden("INSTANCE1ID", instance1id)

            Dim sTitle As String = "Demand Resolution"
            Helper_TextIntro(sTitle, 0, -1, 0)

            world_text1 = lastName + " " + title

            ' msgYPos starts at 100 and advances by the height IO_AddTextAndReturnHeight reports,
            ' so the closing text from Helper_TextExtro lands directly below the message however
            ' long mh grows.
            Dim msgYPos As Integer = 100
            sTitle = "Sir," + vbNewLine + vbNewLine
            sTitle += mh
            msgYPos = msgYPos + IO_AddTextAndReturnHeight(sTitle, 0, msgYPos, 800, IO_ColNr.Black, IO_FontNr.Regular)

            sTitle = Helper_TextExtro(0, -1)
            IO_AddText(sTitle, 0, msgYPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

    End Sub

End Class
