' Helpers for the regime whose turn it is: they read and write promise rows, choose candidate
' hexes on the map, and query or change mining and artifact data through string lists and hex
' library variables. A hex position is packed into one integer as x * 1000 + y. The hex pickers
' return that value, and CheckSetPromiseXY unpacks it again. The hex pickers seed an AIMatrix,
' spread it with ExpandAndAddValueForAnyRegime, then filter and weight hexes into a SimpleList.
' The mining and artifact methods scan one zone owned by the regime recorded in the zone list and
' use seeded weighted picks, so a given game, round and turn always yields the same result.
' Promise rows written by CheckSetPromiseXY carry the ordering number that CheckPromiseId looks up
' and the columns 8 and 9 that CheckPromiseCount filters on.
Partial Public Class EventRelatedClass

    Function CheckPromiseId(PromiseId As Integer) As Integer
        Dim i, id1Reg, id2Prom, promID, f As Integer
        Dim mystring As String
        id1Reg = game.Data.RegimeObj(game.Data.Turn).id
        mystring = "SE_Data"
        promID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mystring, 398, 0, 0))
        ' Looks up the promise row by column 11, which CheckSetPromiseXY fills with the ordering
        ' number it returns, and converts column 9 of that row to an integer; Val yields 0 when
        ' the cell is empty or not numeric.
        id2Prom = Val(game.Data.StringListObj(promID).GetData(11, PromiseId, 9))
        Return id2Prom
    End Function

    ''' <summary>
    ''' Counts the current regime's promise rows that are still counted as open, matching the row
    ''' layout written by CheckSetPromiseXY.
    ''' </summary>
    Function CheckPromiseCount() As Integer
        Dim i, id1, id2, id3, i2, valid As Integer
        Dim mystring As String
        Dim promID, regID As Integer
        regID = game.Data.RegimeObj(game.Data.Turn).id
        mystring = "SE_Data"
        valid = 0

        promID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mystring, 398, 0, 0))

        For i = 0 To game.Data.StringListObj(promID).Length
            id1 = Val(game.Data.StringListObj(promID).Data(i, 0))
            id2 = Val(game.Data.StringListObj(promID).Data(i, 8))
            id3 = Val(game.Data.StringListObj(promID).Data(i, 9))

            ' A freshly added promise has column 8 = -1 and column 9 = 0, so it passes all three
            ' tests and is counted; a row whose column 9 has become nonzero, or whose column 8 has
            ' dropped below -1, is not.
            If id1 = regID And id3 = 0 And id2 >= -1 Then
                valid += 1
            End If

        Next

        Return valid
    End Function

    ''' <summary>
    ''' Returns the packed x * 1000 + y of a land hex in zoneId, owned by the current turn's regime,
    ''' that the matrix expansion reaches from sea hexes whose zone belongs to trade tradeId;
    ''' returns 0 when no hex qualifies.
    ''' </summary>
    Public Function CheckCoastHexXY(ByVal zoneId As Integer, ByVal tradeId As Integer) As Integer
        Dim x, y, regID, resultId, libID, zoneLibID, zoneListID, tradeListID, matchingTrade, hexPerkID As Integer
        Dim mylist As SimpleList
        regID = game.Data.RegimeObj(game.Data.Turn).id
        zoneLibID = game.Data.FindLibVar("Zones", "SE_Data")
        hexPerkID = game.Data.FindLibVar("Perk", "SE_Data")
        zoneListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        tradeListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim aimat As New AIMatrix(TGame.DC2AIObj)
        ' Seed layer: every hex starts at 0, and only sea hexes whose zone maps to tradeId in the
        ' trade list (column 1, keyed by zone id in column 0) get 1.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                aimat.Value(x, y) = 0
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = True Then
                    libID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneLibID)
                    ' A zone value of 0 or less means the sea hex has no zone, so it cannot match
                    ' any trade and stays 0.
                    If libID > 0 Then
                        matchingTrade = Val(game.Data.StringListObj(tradeListID).GetData(0, libID, 1))
                        If matchingTrade = tradeId Then
                            aimat.Value(x, y) = 1
                        End If
                    End If
                End If
            Next
        Next
        ' After this expansion, only hexes holding exactly 2 are taken in the next pass; the seed
        ' hexes themselves hold 1 before it.
        aimat.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        mylist = New SimpleList
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If aimat.Value(x, y) = 2 Then
                    libID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneLibID)
                    ' The sea test is inverted here, so the result is always a land hex, even
                    ' though the seeds were sea hexes.
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = False And libID = zoneId Then
                        ' Ownership is compared with game.Data.Turn, the regime index, not with
                        ' the regime id read into regID.
                        If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                            ' All candidates get the same weight of 100. The id packs the
                            ' position, for example hex (12,7) becomes 12007.
                            mylist.Add(x * 1000 + y, 100, x, y, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next
        Next

        ' Counter is -1 for an empty list. Otherwise the first entry after ReverseSort is
        ' returned.
        If mylist.Counter > -1 Then
            mylist.ReverseSort()
            resultId = mylist.Id(0)
            Return resultId
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Picks a random hex in zoneId that holds a Perk value, has no units and no location, and lies
    ''' a middling distance from the current regime's territory. It returns x * 1000 + y, or 0 when
    ''' none fits.
    ''' </summary>
    Public Function CheckFreeHexFeatXY(ByVal zoneId As Integer) As Integer
        Dim x, y, regID, resultId, libID, zoneLibID, hexPerkID, perkID, randyWeight As Integer
        Dim mylist As SimpleList
        regID = game.Data.RegimeObj(game.Data.Turn).id
        Dim aimat As New AIMatrix(TGame.DC2AIObj)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                aimat.Value(x, y) = 0
                ' Seeds 1 on every hex the current regime owns; ExpandAndAddValueForAnyRegime then
                ' raises the values around that territory.
                If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                    aimat.Value(x, y) = 1
                End If
            Next
        Next
        ' Hex neighbour data is refreshed right before the expansion that runs over it.
        TGame.DC2AIObj.SetTempHexNeighbours()
        aimat.ExpandAndAddValueForAnyRegime(16, False, 9999, False)
        zoneLibID = game.Data.FindLibVar("Zones", "SE_Data")
        hexPerkID = game.Data.FindLibVar("Perk", "SE_Data")
        mylist = New SimpleList
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Only hexes whose expanded value is above 3 are considered.
                If aimat.Value(x, y) > 3 Then
                    libID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneLibID)
                    If libID = zoneId Then
                        ' The hex must have some owner (Regime > -1); it need not be the current
                        ' regime.
                        If game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                            perkID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(hexPerkID)
                            If perkID > 0 Then
                                ' UnitCounter -1 means no unit stands on the hex; the next test
                                ' also requires no location on it.
                                If game.Data.MapObj(0).HexObj(x, y).UnitCounter = -1 Then
                                    If game.Data.MapObj(0).HexObj(x, y).Location = -1 Then
                                        ' Base weight comes from RandyNumber.Next(1000, 4000), so
                                        ' the pick is random and not tied to the map layout.
                                        randyWeight = RandyNumber.Next(1000, 4000)
                                        ' Values above 8 divide the weight by value / 4. For
                                        ' example, value 12 with a roll of 3000 gives 3000 / 3 =
                                        ' 1000, so hexes further out lose weight as the value
                                        ' grows.
                                        If aimat.Value(x, y) > 8 Then
                                            randyWeight = randyWeight / (aimat.Value(x, y) / 4)
                                        End If
                                        ' Values 4 and 5 are cut to a quarter, for example 2000
                                        ' becomes 500. Values 6 to 8 keep the full roll, which
                                        ' makes that band the most likely one.
                                        If aimat.Value(x, y) <= 5 Then
                                            randyWeight = randyWeight / 4
                                        End If
                                        mylist.Add(x * 1000 + y, randyWeight, x, y, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' The entry at the head after ReverseSort wins. The randomised weights decide which one
        ' that is; 0 means no candidate was found.
        If mylist.Counter > -1 Then
            mylist.ReverseSort()
            resultId = mylist.Id(0)
            Return resultId
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Same search as CheckFreeHexFeatXY, but it needs a FreeFolk value above 0 instead of a Perk
    ''' and does not test for a location on the hex.
    ''' </summary>
    Public Function CheckFreeFreeFolkXY(ByVal zoneId As Integer) As Integer
        Dim x, y, regID, resultId, libID, zoneLibID, hexFreeFolkID, freeFolkID, randyWeight As Integer
        Dim mylist As SimpleList
        regID = game.Data.RegimeObj(game.Data.Turn).id
        Dim aimat As New AIMatrix(TGame.DC2AIObj)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                aimat.Value(x, y) = 0
                If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                    aimat.Value(x, y) = 1
                End If
            Next
        Next
        TGame.DC2AIObj.SetTempHexNeighbours()
        aimat.ExpandAndAddValueForAnyRegime(16, False, 9999, False)
        zoneLibID = game.Data.FindLibVar("Zones", "SE_Data")
        hexFreeFolkID = game.Data.FindLibVar("FreeFolk", "SE_Data")
        mylist = New SimpleList
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If aimat.Value(x, y) > 3 Then
                    libID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneLibID)
                    If libID = zoneId Then
                        If game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                            freeFolkID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(hexFreeFolkID)
                            If freeFolkID > 0 Then
                                If game.Data.MapObj(0).HexObj(x, y).UnitCounter = -1 Then
                                    ' The weight grows with the square root of the FreeFolk value.
                                    ' For example, FreeFolk 9 with a roll of 2000 gives 3 * 2000 =
                                    ' 6000 before the distance adjustments below.
                                    randyWeight = Math.Sqrt(freeFolkID) * RandyNumber.Next(1000, 4000)
                                    If aimat.Value(x, y) > 8 Then
                                        randyWeight = randyWeight / (aimat.Value(x, y) / 4)
                                    End If
                                    If aimat.Value(x, y) <= 5 Then
                                        randyWeight = randyWeight / 4
                                    End If
                                    mylist.Add(x * 1000 + y, randyWeight, x, y, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        If mylist.Counter > -1 Then
            mylist.ReverseSort()
            resultId = mylist.Id(0)
            Return resultId
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Builds the texts for a promise of type PromiseId and appends a row to the promise list for
    ''' the current regime. Xy is read as a packed hex, a regime id or a level increment, depending
    ''' on the type. The deadline is given in rounds from now. Returns the new row's ordering
    ''' number.
    ''' </summary>
    Function CheckSetPromiseXY(PromiseId As Integer, Xy As Integer, deadline As Integer) As Integer
        Dim x, y, regID, promID, charfirstName, charsecondName, charsurName As Integer


        Dim reward1, reward2, reward3 As String
        Dim valholder, conseq, primOrdering As Integer
        Dim mystring As String
        regID = game.Data.RegimeObj(game.Data.Turn).id
        mystring = "SE_Data"
        Dim r As Integer
        promID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mystring, 398, 0, 0))
        Dim hexid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mystring, 382, 0, 0))
        Dim levelsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
        r = game.Data.RegimeObj(game.Data.Turn).id
        ' Each visible level is read from the levels list by regime id and key name; these values
        ' are the baselines that the level promises below build on.
        Dim visibleLevelIndus As Integer = Val(game.Data.StringListObj(levelsID).GetData2(0, r, 1, "levelsIndustry", 2))
        Dim visiblequol As Integer = Val(game.Data.StringListObj(levelsID).GetData2(0, r, 1, "averageQOL", 2))
        Dim visiblePophap As Integer = Val(game.Data.StringListObj(levelsID).GetData2(0, r, 1, "averagePopHapiness", 2))
        Dim visibleWorkerHap As Integer = Val(game.Data.StringListObj(levelsID).GetData2(0, r, 1, "averageWorkerHapiness", 2))
        Dim visibleVp As Integer = Val(game.Data.StringListObj(levelsID).GetData2(0, r, 1, "countVP", 2))
        Dim visiblePopPerc As Integer = Val(game.Data.StringListObj(levelsID).GetData2(0, r, 1, "percentageWorkers", 2))
        Dim x2, y2 As Integer
        ' Unpacks Xy = x * 1000 + y, for example 12007 gives x = 12 and y = 7. For promise types
        ' other than 2 and 3, these values go unused.
        x = CInt(Math.Floor(Xy / 1000))
        y = Xy - (x * 1000)

        Dim nameX As String = ""
        Dim beenadded As Boolean = False
        ' Only promise types 2 and 3 refer to a hex, so only they need a display name.
        If PromiseId = 2 Then
            beenadded = True
        End If
        If PromiseId = 3 Then
            beenadded = True
        End If
        If beenadded = True Then
            x2 = game.Data.FindLibVar("hexName", "SE_Data")
            y2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(x2)
            Dim testx As String = ""
            If y2 > 0 Then
                testx = game.Data.StringListObj(hexid).GetData(0, y2, 1)
            End If

            ' A name stored through the hexName variable wins; otherwise CheckHexName makes one.
            If testx.Length > 0 Then
                nameX = testx
            Else
                nameX = CheckHexName(x, y, x, y)
            End If

            ' A location on the hex overrides either name with the location's own name.
            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                nameX = game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Name
            End If

            ' Coordinates are added only when the name has no comma yet, for example "Port
            ' (12,7)".
            If InStr(nameX, ",") < 1 Then
                nameX = nameX & " (" & x.ToString & "," & y.ToString & ")"
            End If

        End If

        Dim myrand As Integer

        Dim reward As String

        Dim valhold As String
        Dim targetid As Integer
        reward = ""
        valhold = ""

        ' Turns the relative deadline into an absolute round, for example 5 rounds given in round
        ' 20 is stored as 25.
        deadline = deadline + game.Data.Round

        reward1 = ""
        reward2 = ""
        reward3 = ""

        If PromiseId = 2 Then
            reward = nameX & " will be conquered. "
            valhold = nameX & " will be conquered. "
            reward1 = x.ToString
            reward2 = y.ToString
        ElseIf PromiseId = 3 Then
            reward = nameX & " will be held in our hands. "
            valhold = nameX & " will be held in our hands. "
            reward1 = x.ToString
            reward2 = y.ToString
        ElseIf PromiseId = 91 Then
            ' For type 91, Xy holds a regime id, which GetRegimeByID turns into an index to read
            ' the name.
            targetid = game.HandyFunctionsObj.GetRegimeByID(Xy)
            reward = " war will be declared on " & game.Data.RegimeObj(targetid).Name & "."
            valhold = " war will be declared on " & game.Data.RegimeObj(targetid).Name & "."
            reward1 = Xy.ToString
            reward2 = 0.ToString
        ElseIf PromiseId = 33 Then

            ' Type 33 adds Xy to the current industry asset level with no upper cap.
            reward1 = (visibleLevelIndus + Xy).ToString
            reward = reward1 & " Industry Asset Levels will be present. "
            valhold = reward

        ElseIf PromiseId = 25 Then
            ' Percent-style targets are capped at 100, for example QOL 70 + 40 gives a target of
            ' 100, not 110.
            reward1 = (Math.Min(100, visiblequol + Xy)).ToString
            reward = reward1 & " average QOL Level will be reached. "
            valhold = reward
        ElseIf PromiseId = 42 Then
            reward1 = (Math.Min(100, visiblePophap + Xy)).ToString
            reward = reward1 & " average Pop Happiness will be reached. "
            valhold = reward
        ElseIf PromiseId = 43 Then
            reward1 = (Math.Min(100, visibleWorkerHap + Xy)
                       ).ToString
            reward = reward1 & " average Worker Happiness will be reached. "
            valhold = reward
        ElseIf PromiseId = 52 Then
            reward1 = (Math.Min(100, visibleVp + Xy)
                       ).ToString
            reward = reward1 & " Victory Score will be reached. "
            valhold = reward
        ElseIf PromiseId = 12 Then
            reward1 = (Math.Min(100, visiblePopPerc + Xy)
                       ).ToString
            reward = reward1 & "% Workers (of total Populace) will be reached. "
            valhold = reward
        End If
        ' A PromiseId outside the handled set leaves reward empty, so the row holds only this
        ' deadline sentence and blank reward columns.
        reward = reward & " The deadline to achieve this is set for round " & deadline.ToString & "."
        ' The new ordering number is the highest column 11 value plus 1. If the list has no valid
        ' value, the number starts at 1, so numbers keep growing for each row added.
        primOrdering = game.Data.StringListObj(promID).GetHighestValue(11, False)
        If primOrdering < 1 Then
            primOrdering = 0
        End If
        primOrdering = primOrdering + 1
        ' Columns: 0 regime id, 1 promise type, 2 to 4 reward values, 5 absolute deadline, 6 full
        ' text, 7 100, 8 -1, 9 0, 10 0, 11 ordering, 12 short text. Columns 8 and 9 are the ones
        ' CheckPromiseCount filters on.
        game.Data.StringListObj(promID).AddRowWithData(regID.ToString, PromiseId.ToString, reward1, reward2, reward3, deadline.ToString, reward, 100.ToString, "-1", "0", "0", primOrdering.ToString, valhold, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

        Return primOrdering
    End Function

    ''' <summary>
    ''' Returns the highest column 0 value in the character list, or 0 when it has none or only
    ''' negative values.
    ''' </summary>
    Function CheckHighestCharId() As Integer
        Dim result As Integer
        Dim mystring As String
        mystring = "SE_Data"

        Dim list2ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mystring, 196, 0, 0))
        result = game.Data.StringListObj(list2ID).GetHighestValue(0, False)


        If result < 0 Then
            result = 0
        End If

        Return result
    End Function

    ''' <summary>
    ''' With infoType 1, returns the MiningEase value of the hex where asset assetId stands. Every
    ''' other infoType returns 0.
    ''' </summary>
    Public Function CheckHardcoded_AssetInfo(assetId As Integer, infoType As Integer, extraData As Integer) As Integer
        Dim i, f2, posX, posY, listId, hexEaseID As Integer
        Dim mystring As String

        listId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        mystring = "SE_Data"

        If infoType = 1 Then
            'check Ease val
            hexEaseID = game.Data.FindLibVar("MiningEase", mystring)
            ' The asset row is found by its id in column 9; columns 3 and 4 hold its hex position.
            posX = Val(game.Data.StringListObj(listId).GetData(9, assetId, 3))
            posY = Val(game.Data.StringListObj(listId).GetData(9, assetId, 4))
            i = game.Data.MapObj(0).HexObj(posX, posY).GetHexLibVarValue(hexEaseID)

            Return i
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Chooses one mining asset in zoneId, owned by the zone's regime, that stands on an
    ''' undiscovered hex with reserve left and within the ease and reserve limits. It returns the
    ''' asset id (column 9), or 0.
    ''' </summary>
    Public Function CheckHardcoded_RandomMineAsset(zoneId As Integer, maxEase As Integer, maxReserve As Integer) As Integer
        Dim i, i2, i3, i4, i5, reserve, x, y, zonelibID, easeID, typeID, reserveID, discID, cultID, cID, posX, posY As Integer
        Dim mystring As String
        Dim listId, listId2, listId3, listId4, listId5 As Integer
        Dim j As Integer
        Dim myResult As Integer

        Dim mylist As SimpleList

        listId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        listId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        listId3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        listId4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        listId5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        ' Column 8 of the zone list holds the owning regime's id; a value below 1 means no owner,
        ' and the method gives up.
        j = Val(game.Data.StringListObj(listId5).GetData(0, zoneId, 8))

        If j < 1 Then
            Return 0
        End If

        Dim regimeId As Integer = game.HandyFunctionsObj.GetRegimeByID(j)

        mylist = New SimpleList

        mystring = "SE_Data"
        zonelibID = game.Data.FindLibVar("Zones", mystring)
        easeID = game.Data.FindLibVar("MiningEase", mystring)
        typeID = game.Data.FindLibVar("MiningType", mystring)
        reserveID = game.Data.FindLibVar("MiningReserve", mystring)
        discID = game.Data.FindLibVar("MiningDiscovery", mystring)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                i2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonelibID)
                If i2 = zoneId Then
                    i4 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(typeID)
                    i5 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(discID)
                    reserve = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(reserveID)

                    ' The hex must belong to the zone owner, have a mining type, have no discovery
                    ' value above 0 and still hold reserve.
                    If game.Data.MapObj(0).HexObj(x, y).Regime = regimeId And i4 > 0 And i5 < 1 And reserve > 0 Then
                        i3 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(easeID)
                        If i3 <= maxEase And reserve <= maxReserve Then
                            ' Scans the whole asset list for rows at this hex, so every qualifying
                            ' asset on the hex becomes its own candidate.
                            For i = 0 To game.Data.StringListObj(listId).Length
                                cID = Val(game.Data.StringListObj(listId).Data(i, 9))
                                posX = Val(game.Data.StringListObj(listId).Data(i, 3))
                                posY = Val(game.Data.StringListObj(listId).Data(i, 4))

                                If posX = x And posY = y Then
                                    j = Val(game.Data.StringListObj(listId).Data(i, 1))
                                    cultID = Val(game.Data.StringListObj(listId2).GetData(0, j, 4))
                                    ' Only assets whose type has 2 in column 4 of the type list
                                    ' count. The weight is sqrt(reserve) * (9 - ease), for example
                                    ' reserve 16 and ease 3 give 4 * 6 = 24.
                                    If cultID = 2 Then
                                        i5 = Math.Sqrt(reserve)
                                        mylist.Add(cID, i5 * (9 - i3), 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If

                            Next
                        End If
                    End If
                End If
            Next
        Next

        If mylist.Counter > -1 Then
            ' The seed depends on game id, round and turn, so repeated calls within the same turn
            ' return the same asset.
            j = mylist.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID + (game.Data.Round * (game.Data.Turn + 1)))
            Return j
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Picks one hex in zoneId, owned by the zone's regime, that has a mining type and a discovery
    ''' value above 0. It resets that value to 0, marks the hex with a sprite and returns its mining
    ''' type, or 0 when nothing fits.
    ''' </summary>
    Public Function CheckHardcoded_MakeProspectDisvoery(zoneId As Integer) As Integer
        Dim i, i2, zonelibID, typeID, discID, reserveID As Integer
        Dim mystring As String
        Dim listId, listId2, listId3, listId4, listId5 As Integer
        Dim reserve, x, y, j As Integer

        Dim mylist As SimpleList

        listId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        listId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        listId3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        listId4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        listId5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        j = Val(game.Data.StringListObj(listId5).GetData(0, zoneId, 8))

        If j < 1 Then
            Return 0
        End If

        Dim regimeId As Integer = game.HandyFunctionsObj.GetRegimeByID(j)

        mylist = New SimpleList

        mystring = "SE_Data"
        zonelibID = game.Data.FindLibVar("Zones", mystring)
        typeID = game.Data.FindLibVar("MiningEase", mystring)
        typeID = game.Data.FindLibVar("MiningType", mystring)
        reserveID = game.Data.FindLibVar("MiningReserve", mystring)
        discID = game.Data.FindLibVar("MiningDiscovery", mystring)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                i2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonelibID)
                If i2 = zoneId Then
                    j = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(typeID)
                    reserve = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(discID)
                    ' Here the variable named reserve holds the MiningDiscovery value, and that
                    ' value serves as the pick weight; Data3 keeps the mining type.
                    If game.Data.MapObj(0).HexObj(x, y).Regime = regimeId And j > 0 And reserve > 0 Then
                        mylist.Add(x * 1000 + y, reserve, x, y, j, 0, 0, True, False)
                    End If

                End If
            Next
        Next

        If mylist.Counter > -1 Then
            ' The +6777 offset keeps this seed apart from the one CheckHardcoded_RandomMineAsset
            ' uses in the same turn. A slot is picked here, not an id, so Data1 to Data3 can be
            ' read directly.
            j = mylist.GetRandomSlotbasedOnWeightWithSeed(game.Data.GameID + 6777 + (game.Data.Round * (game.Data.Turn + 1)))
            x = mylist.Data1(j)
            y = mylist.Data2(j)


            ' Setting discovery to 0 removes the hex from future picks here, and makes it pass the
            ' discovery < 1 test in CheckHardcoded_RandomMineAsset.
            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(discID, 0)
            Dim pic As Integer = 0
            ' Mining types 1, 2, 3 and 5 each map to a small-picture number; any other type gets
            ' no sprite but is still returned.
            If mylist.Data3(j) = 5 Then
                pic = 117
            End If
            If mylist.Data3(j) = 2 Then
                pic = 116
            End If
            If mylist.Data3(j) = 3 Then
                pic = 149
            End If
            If mylist.Data3(j) = 1 Then
                pic = 153
            End If

            If pic > 0 Then
                pic = game.Data.FindSmallPic(pic, "SE_Graphics")
                If pic > -1 Then

                    ' The picture goes into the first free of the three sprite slots; when all
                    ' three are in use, no sprite is added.
                    If game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1 Then
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite = pic
                    Else
                        If game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1 Then
                            game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = pic
                        Else
                            If game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1 Then
                                game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = pic
                            End If
                        End If
                    End If
                End If
            End If

            Return mylist.Data3(j)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Picks one hex in zoneId, owned by the zone's regime, that has an artifact type and is not
    ''' yet discovered. It sets it to discovered and returns the artifact type, or 0.
    ''' </summary>
    Public Function CheckHardcoded_MakeArcheologyDisvoery(zoneId As Integer) As Integer
        Dim i, i2, zonelibID, typeID, discID As Integer
        Dim mystring As String
        Dim listId, listId2, listId3, listId4, listId5 As Integer
        Dim reserve, x, y, j As Integer

        Dim mylist As SimpleList

        listId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        listId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        listId3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        listId4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        listId5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        j = Val(game.Data.StringListObj(listId5).GetData(0, zoneId, 8))

        If j < 1 Then
            Return 0
        End If

        Dim regimeId As Integer = game.HandyFunctionsObj.GetRegimeByID(j)

        mylist = New SimpleList

        mystring = "SE_Data"
        zonelibID = game.Data.FindLibVar("Zones", mystring)
        typeID = game.Data.FindLibVar("artifactType", mystring)
        discID = game.Data.FindLibVar("artifactDiscovered", mystring)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                i2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonelibID)
                If i2 = zoneId Then
                    j = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(typeID)
                    reserve = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(discID)
                    ' Hexes already set to discovered (1 or more) are left out, so each artifact
                    ' hex can be returned only once.
                    If game.Data.MapObj(0).HexObj(x, y).Regime = regimeId And j > 0 And reserve < 1 Then
                        mylist.Add(x * 1000 + y, reserve, x, y, j, 0, 0, True, False)
                    End If

                End If
            Next
        Next

        If mylist.Counter > -1 Then
            ' A weighted pick that returns an id (the packed position). The same seed offset as in
            ' the prospect search is used.
            j = mylist.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID + 6777 + (game.Data.Round * (game.Data.Turn + 1)))

            If j > 0 Then

                ' FindNr turns the picked id back into a list slot; -1 means it was not found, and
                ' the method returns 0.
                j = mylist.FindNr(j, -1, -1, -1, -1, -1)

                If j > -1 Then
                    x = mylist.Data1(j)
                    y = mylist.Data2(j)

                    ' Marking the hex as discovered is what keeps it out of later calls.
                    game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(discID, 1)

                    Return mylist.Data3(j)
                End If
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns, as a whole percent, the share of asset levels whose type has subtype subTypeNr,
    ''' counted over all assets in zoneId (or in every zone when zoneId is -1) and optionally at one
    ''' hex only.
    ''' </summary>
    Function CheckHardcoded_AssetSubTypesLevelsPerc(zoneId As Integer, subTypeNr As Integer, Optional hexX As Integer = -1, Optional hexY As Integer = -1, Optional excludeInConstr As Boolean = False) As Integer
        Dim i, id1, id2, id3, i2, valid As Integer
        Dim mystring As String
        Dim listId, listId2, zonelibID, zoneId2, totiden, findiden, subTypeFound As Integer
        Dim levels2, totlevel, totperc As Integer
        Dim x, y As Integer

        listId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        listId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))

        mystring = "SE_Data"
        zonelibID = game.Data.FindLibVar("Zones", mystring)

        totiden = 0
        totlevel = 0

        For i = 0 To game.Data.StringListObj(listId).Length
            id1 = Val(game.Data.StringListObj(listId).Data(i, 0))
            id3 = Val(game.Data.StringListObj(listId).Data(i, 9))
            id2 = Val(game.Data.StringListObj(listId).Data(i, 8))
            x = Val(game.Data.StringListObj(listId).Data(i, 3))
            y = Val(game.Data.StringListObj(listId).Data(i, 4))

            ' Skips rows without a map position. excludeInConstr skips rows whose column 8 is 1 or
            ' more. hexX = -1 means any hex; otherwise x and y must match.
            If (id2 < 1 Or (Not excludeInConstr)) AndAlso (x > -1 And y > -1) AndAlso (hexX = -1 Or (hexX = x And hexY = y)) Then
                zoneId2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonelibID)
                If zoneId2 = zoneId Or zoneId = -1 Then
                    ' id2 held column 8 only for the filter above; from here on it holds the asset
                    ' type from column 1.
                    id2 = Val(game.Data.StringListObj(listId).Data(i, 1))
                    findiden = Val(game.Data.StringListObj(listId2).GetData(0, id2, 14))
                    levels2 = Val(game.Data.StringListObj(listId2).GetData(0, id2, 2))
                    subTypeFound = Val(game.Data.StringListObj(listId2).GetData(0, id2, 4))
                    ' Every matching asset adds its level to the total, but only those of the
                    ' wanted subtype add to the numerator.
                    If subTypeFound = subTypeNr Then
                        totlevel += levels2
                    End If
                    totiden += levels2
                End If
            End If
        Next

        If totiden > 0 Then
            ' Integer division rounds down, for example 3 of 8 levels gives 300 \ 8 = 37. With no
            ' levels at all, the result stays 0.
            totperc = (totlevel * 100) \ totiden
        End If

        Return totperc
    End Function

    ''' <summary>
    ''' Returns the highest level among assets whose type has familyId in column 14 of the type
    ''' list, using the same zone, hex and column 8 filters as the percentage method; 0 when none
    ''' match.
    ''' </summary>
    Function CheckHardcoded_AssetFamilyLevel(zoneId As Integer, familyId As Integer, Optional hexX As Integer = -1, Optional hexY As Integer = -1, Optional excludeInConstr As Boolean = False) As Integer
        Dim i, id1, id2, id3, i2, valid As Integer
        Dim mystring As String
        Dim listId, listId2, zonelibID, zoneId2, findiden As Integer
        Dim levels2, maxlevel As Integer
        Dim x, y As Integer

        listId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        listId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))

        mystring = "SE_Data"
        zonelibID = game.Data.FindLibVar("Zones", mystring)
        maxlevel = 0

        For i = 0 To game.Data.StringListObj(listId).Length
            id1 = Val(game.Data.StringListObj(listId).Data(i, 0))
            id3 = Val(game.Data.StringListObj(listId).Data(i, 9))
            id2 = Val(game.Data.StringListObj(listId).Data(i, 8))
            x = Val(game.Data.StringListObj(listId).Data(i, 3))
            y = Val(game.Data.StringListObj(listId).Data(i, 4))

            If (id2 < 1 Or (Not excludeInConstr)) AndAlso (x > -1 And y > -1) AndAlso (hexX = -1 Or (hexX = x And hexY = y)) Then
                zoneId2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonelibID)
                If zoneId2 = zoneId Or zoneId = -1 Then
                    id2 = Val(game.Data.StringListObj(listId).Data(i, 1))
                    findiden = Val(game.Data.StringListObj(listId2).GetData(0, id2, 14))
                    levels2 = Val(game.Data.StringListObj(listId2).GetData(0, id2, 2))
                    If findiden = familyId Then
                        If levels2 > maxlevel Then
                            maxlevel = levels2
                        End If
                    End If
                End If
            End If
        Next

        Return maxlevel
    End Function


End Class
