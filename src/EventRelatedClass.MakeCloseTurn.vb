' Performs the close-turn upkeep for the regime whose turn is ending, and also provides two lookup
' helpers. ExecMakeCloseTurn resolves its string-list indices once, then repairs unit and location
' HQ links, applies law effects to shared lists, and (for city-state regimes) rebuilds the
' per-zone leader, convoy and structural-point data. After that it runs the shared close-turn
' helpers, advances pending advice timers and, for AI regimes with a navy, loads supply items onto
' SHQ units. Helper_GetConstructionItemsUsed turns an asset type and a number of rounds into an
' item list. Helper_GetString maps a numeric rating to a display label.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Builds the items consumed by AssetTypeId over roundsDone rounds by summing every matching
    ''' row of the construction-types list. Column 1 selects the kind of resource: 2 is a native
    ''' item id, 3 is a foreign item code. Any other kind adds nothing.
    ''' </summary>
    Function Helper_GetConstructionItemsUsed(ByVal AssetTypeId As Integer, ByVal roundsDone As Integer) As SimpleStringList
        Const libName As String = "SE_Data"
        ' Each list is resolved by library name and fixed list number, then turned into an index
        ' into game.Data.StringListObj.
        Dim construction_nativeItems As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        Dim constructionProgress_owners As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        Dim constructionTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 150, 0, 0))

        Dim result As SimpleStringList = New SimpleStringList()

        ' Every row is visited, and rows for other asset types are skipped, so one asset type may
        ' contribute several rows.
        For i As Integer = 0 To game.Data.StringListObj(constructionTypes).Length
            Dim loop_assetTypeId As Integer = CInt(Val(game.Data.StringListObj(constructionTypes).Data(i, 0)))
            If loop_assetTypeId <> AssetTypeId Then
                Continue For
            End If

            Dim resourceType As Integer = CInt(Val(game.Data.StringListObj(constructionTypes).Data(i, 1)))
            If resourceType = 2 Then
                'native item
                Dim native_itemId As Integer = CInt(Val(game.Data.StringListObj(constructionTypes).Data(i, 2)))
                ' The per-round quantity in column 3 is scaled by the rounds done, e.g. 5 per
                ' round over 3 rounds adds 15.
                Dim qty As Integer = CInt(Val(game.Data.StringListObj(constructionTypes).Data(i, 3))) * roundsDone
                ' Native items are added with 1 in the third argument and foreign codes with 2, so
                ' the two kinds stay distinguishable in the result.
                result.AddWeight(native_itemId.ToString, qty, 1, 0, 0, 0, 0, True, False)
            ElseIf resourceType = 3 Then
                'foreign resource
                Dim itemCode As String = game.Data.StringListObj(constructionTypes).Data(i, 2)
                Dim qty As Integer = CInt(Val(game.Data.StringListObj(constructionTypes).Data(i, 3))) * roundsDone
                ' Foreign resources keep their raw string code as the key rather than a numeric
                ' id.
                result.AddWeight(itemCode, qty, 2, 0, 0, 0, 0, True, False)
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Maps a rating to a label for the given StringSe1 category; values that match no band, or a
    ''' category not handled here, yield "?".
    ''' </summary>
    Function Helper_GetString(ByVal type As StringSe1, ByVal v As Integer) As String
        Const defaultStr As String = "?"
        ' City levels are exact values 1 to 7, and anything above 7 is "Citadel"; a level of 0 or
        ' below falls through to "?".
        If (type = StringSe1.CityLevel) Then
            If v = 1 Then Return "Village"
            If v = 2 Then Return "Small Town"
            If v = 3 Then Return "Big Town"
            If v = 4 Then Return "Minor City"
            If v = 5 Then Return "Major City"
            If v = 6 Then Return "Metropolis"
            If v = 7 Then Return "Ext. Metropolis"
            If v > 7 Then Return "Citadel"
        ElseIf ((type = StringSe1.Hapiness) Or (type = StringSe1.Loyalty)) Then
            If v <= 10 Then Return "Rock bottom"
            If ((v >= 11) And (v <= 20)) Then Return "Extr. low"
            If ((v >= 21) And (v <= 30)) Then Return "Very low"
            If ((v >= 31) And (v <= 40)) Then Return "Low"
            If ((v >= 41) And (v <= 50)) Then Return "Below par"
            If ((v >= 51) And (v <= 60)) Then Return "Ok"
            If ((v >= 61) And (v <= 70)) Then Return "Above par"
            If ((v >= 71) And (v <= 80)) Then Return "High"
            If ((v >= 81) And (v <= 90)) Then Return "Very high"
            If v >= 91 Then Return "Extr. high"
        ElseIf type = StringSe1.Seniority Then
            If v <= 10 Then Return "Very low"
            If ((v >= 11) And (v <= 20)) Then Return "Low"
            If ((v >= 21) And (v <= 30)) Then Return "Little"
            If ((v >= 31) And (v <= 40)) Then Return "Some"
            If ((v >= 41) And (v <= 50)) Then Return "Average"
            If ((v >= 51) And (v <= 60)) Then Return "Quite some"
            If ((v >= 61) And (v <= 70)) Then Return "Considerable"
            If ((v >= 71) And (v <= 80)) Then Return "A serious amount of"
            If ((v >= 81) And (v <= 90)) Then Return "High"
            If v >= 91 Then Return "Very high"
        ElseIf type = StringSe1.Culture Then
            If v <= 10 Then Return "Barbaric"
            If ((v >= 11) And (v <= 30)) Then Return "Early Civ."
            If ((v >= 31) And (v <= 50)) Then Return "Medium Civ"
            If ((v >= 51) And (v <= 70)) Then Return "High Civ."
            If v >= 71 Then Return "Extreme Civ."
        End If
        Return defaultStr
    End Function

    ''' <summary>
    ''' Close-turn handler for the regime at game.Data.Turn. The order matters: HQ links are
    ''' repaired before the city-state data is rebuilt from them, and the shared helpers run only
    ''' after that data is current.
    ''' </summary>
    Sub ExecMakeCloseTurn(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Const lib_se As String = "SE_Data", lib_se2 As String = "SE_Present"

        ' All list lookups happen up front; a result of -1 means the list was not found, which is
        ' checked only where a guard appears below.
        Dim stringList_appearanceMili As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 123, 0, 0))
        Dim stringList_buildingTypeBuild As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 169, 0, 0))
        Dim stringList_militaryPromoting As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 156, 0, 0))
        Dim stringList_unitAbsorbtion As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 242, 0, 0))
        Dim stringList_zoneStats_all As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 167, 0, 0))
        Dim stringList_constructionItemsNative As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 148, 0, 0))
        Dim stringList_constructionProgress_owners As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 144, 0, 0))
        Dim stringList_unitBuildProgress As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 241, 0, 0))
        Dim stringList_unitTypeInfo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))


        '------------------------------
        Dim vidcomMode As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 210, 0, 0))
        ' This group resolves the same kind of indices, but through DrawMod.TGame instead of game.
        Dim stringList_allCultures As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 255, 0, 0))
        Dim stringList_polDiscussions As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 257, 0, 0))
        Dim stringList_zoneNativeReinforcements As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 287, 0, 0))
        Dim stringList_popCalc_procedure As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 160, 0, 0))
        Dim stringList_leaderNatives As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 365, 0, 0))
        Dim stringList_zoneUnitPowerData As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 196, 0, 0))
        Dim stringList_nativeConvoyData As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(lib_se, 284, 0, 0))
        '--------------------------------

        Const Operation_CloseTurn As Integer = 1

        Dim stringList_unique As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 157, 0, 0))
        Dim stringList_custome As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 143, 0, 0))
        Dim pres79 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se2, 79, 0, 0))
        Dim statesChurch As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 297, 0, 0))
        Dim stringList_aic1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 184, 0, 0))
        Dim stringList_aic2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 185, 0, 0))
        Dim stringList_aic3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 186, 0, 0))

        ' The secretary state is reset for the regime's id, not for its index game.Data.Turn.
        Helper_ResetSecretary(game.Data.RegimeObj(game.Data.Turn).id)

        ' Pass over every unit that keeps the historical unit's TempRegime in line with the unit's
        ' current owner.
        For A As Integer = 0 To game.Data.UnitCounter
            If (game.Data.UnitObj(A).Historical > -1) Then
                Dim loc_his As Integer = game.Data.UnitObj(A).Historical
                If (game.Data.HistoricalUnitObj(loc_his).TempRegime <> game.Data.UnitObj(A).Regime) Then
                    game.Data.HistoricalUnitObj(loc_his).TempRegime = game.Data.UnitObj(A).Regime
                End If
            End If
            ' Only non-predefined units have their HQ link checked. The link is cleared when it
            ' points past the unit counter, at a unit of another regime, or at a unit that is no
            ' longer an HQ.
            If ((game.Data.UnitObj(A).PreDef = -1) And (game.Data.UnitObj(A).HQ > -1)) Then
                Dim his_loc As Integer = game.Data.UnitObj(A).HQ
                If (his_loc > game.Data.UnitCounter) Then
                    game.Data.UnitObj(A).HQ = -1
                ElseIf (game.Data.UnitObj(A).Regime <> game.Data.UnitObj(his_loc).Regime) Then
                    game.Data.UnitObj(A).HQ = -1
                ElseIf (game.Data.UnitObj(his_loc).IsHQ = False) Then
                    game.Data.UnitObj(A).HQ = -1
                End If
            End If

        Next A

        ' Locations on owned hexes (regime above 0) lose their HQ when the HQ unit's regime
        ' differs from the hex owner, e.g. after the hex was captured.
        For A As Integer = 0 To game.Data.LocCounter
            If (game.Data.LocObj(A).X > -1) AndAlso (game.Data.MapObj(0).HexObj(game.Data.LocObj(A).X, game.Data.LocObj(A).Y).Regime > 0) Then
                If (game.Data.LocObj(A).HQ > -1) Then
                    If (game.Data.UnitObj(game.Data.LocObj(A).HQ).Regime <> game.Data.MapObj(0).HexObj(game.Data.LocObj(A).X, game.Data.LocObj(A).Y).Regime) Then
                        game.Data.LocObj(A).HQ = -1
                    End If
                End If
            End If
        Next A

        For A As Integer = 0 To game.Data.UnitCounter
            ' Both the items holder and its list must exist before pruning, because units may have
            ' neither.
            If (IsNothing(game.Data.UnitObj(A).items) = False) AndAlso (IsNothing(game.Data.UnitObj(A).items.list) = False) Then
                game.Data.UnitObj(A).items.list.removeWeight0orLower()
            End If
            'check all units if items are in negative or zero remove lines!
        Next

        ' Data saved with a designer version below 13 can hold building ids below -10; each one is
        ' renumbered to one above the highest value in the list.
        If (CInt(Val(game.Data.Designer)) < 13) Then
            For a As Integer = 0 To game.Data.StringListObj(stringList_aic1).Length
                Dim buildingType As Integer = CInt(Val(game.Data.StringListObj(stringList_aic1).Data(a, 0)))
                If buildingType < -10 Then
                    'take highest free value
                    Dim EX_new_ID As Integer = 0
                    ' The highest value is fetched again for each row, after the previous row has
                    ' been rewritten.
                    EX_new_ID = game.Data.StringListObj(stringList_aic1).GetHighestValue(0, False)
                    ' A highest value below 1 is clamped to 0, so the first id handed out is then
                    ' 1; a highest of 42 gives 43.
                    If EX_new_ID < 1 Then
                        EX_new_ID = 0
                    End If
                    EX_new_ID += 1

                    'set highest free +1 for my item
                    game.Data.StringListObj(stringList_aic1).Data(a, 0) = EX_new_ID.ToString

                    ' The old id is replaced in the two companion lists as well, so rows that
                    ' point at it keep matching after the renumbering.
                    For b As Integer = 0 To game.Data.StringListObj(stringList_aic3).Length
                        If CInt(Val(game.Data.StringListObj(stringList_aic3).Data(b, 0))) = buildingType Then
                            'if server id is also stored in this list change this id aswell
                            game.Data.StringListObj(stringList_aic3).Data(b, 0) = EX_new_ID.ToString
                        End If
                    Next
                    For b As Integer = 0 To game.Data.StringListObj(stringList_aic2).Length
                        If CInt(Val(game.Data.StringListObj(stringList_aic2).Data(b, 0))) = buildingType Then
                            'if server id is also stored in this list change this id aswell
                            game.Data.StringListObj(stringList_aic2).Data(b, 0) = EX_new_ID.ToString
                        End If
                    Next


                    ' In the zone power data, only rows whose column 6 is 5 store a building id in
                    ' column 7, so only those are remapped.
                    For b As Integer = 0 To game.Data.StringListObj(stringList_zoneUnitPowerData).Length
                        If (CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(b, 6))) = 5) Then
                            'its a building in other lib.. if server id is also stored in 7 change this id aswell
                            If (CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(b, 7))) = buildingType) Then
                                game.Data.StringListObj(stringList_zoneUnitPowerData).Data(b, 7) = EX_new_ID.ToString
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' Most lists below are keyed by this regime id, while hex ownership checks compare against
        ' the index game.Data.Turn.
        Dim country_id As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Column 1 of the custom list flags a city-state regime with the value 1; this gates the
        ' large block further down.
        Dim is_city_state As Integer = CInt(Val(game.Data.StringListObj(stringList_custome).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 1)))
        'override new nation names!
        Dim overridden_nationName As String = game.Data.StringListObj(stringList_custome).GetData(0, country_id, 8)
        Dim overridden_gentileType As String = game.Data.StringListObj(stringList_custome).GetData(0, country_id, 9)
        Dim overridden_leaderTitle As String = game.Data.StringListObj(stringList_custome).GetData(0, country_id, 10)

        ' Any name shorter than two characters, including an empty one, is replaced by a default.
        ' Writing all three back means later reads find a usable value.
        If overridden_leaderTitle.Length < 2 Then
            overridden_leaderTitle = "Leader"
        End If
        If overridden_nationName.Length < 2 Then
            overridden_nationName = "Nation"
        End If
        If overridden_gentileType.Length < 2 Then
            overridden_gentileType = "national"
        End If

        game.Data.StringListObj(stringList_custome).SetData(0, country_id, 8, overridden_nationName, False)
        game.Data.StringListObj(stringList_custome).SetData(0, country_id, 9, overridden_gentileType, False)
        game.Data.StringListObj(stringList_custome).SetData(0, country_id, 10, overridden_leaderTitle, False)

        ' While law 307 is in force, all of this regime's rows are removed from the state-church
        ' list; the loop runs backwards so RemoveRow does not skip the row that shifts into place.
        If game.EventRelatedObj.Helper_HasLaw(307, country_id) Then
            For a As Integer = game.Data.StringListObj(statesChurch).Length To 0 Step -1
                Dim regimeID As Integer = CInt(Val(game.Data.StringListObj(statesChurch).Data(a, 0)))
                If regimeID = country_id Then
                    game.Data.StringListObj(statesChurch).RemoveRow(a)
                End If
            Next
        End If

        'Trading taxes
        If game.EventRelatedObj.Helper_HasLaw(317, country_id) Then
            'set tax values to 0!
            Dim sales_val As Integer = CInt(Val(game.Data.StringListObj(vidcomMode).GetData2(0, country_id, 1, "salesTax", 2)))
            ' Only positive tax rates are forced to 0 under law 317; a rate already at 0 or below
            ' is left as stored and is not rewritten.
            Dim income_val As Integer = CInt(Val(game.Data.StringListObj(vidcomMode).GetData2(0, country_id, 1, "incomeTax", 2)))
            If sales_val > 0 Then
                sales_val = 0
                game.Data.StringListObj(vidcomMode).SetData2(0, country_id, 1, "salesTax", 2, sales_val, False)
            End If
            If income_val > 0 Then
                income_val = 0
                game.Data.StringListObj(vidcomMode).SetData2(0, country_id, 1, "incomeTax", 2, income_val, False)
            End If
        End If

        ' For human regimes, the cached unit-type bitmaps are disposed and the fields cleared, so
        ' no disposed bitmap stays referenced.
        If (game.Data.RegimeObj(game.Data.Turn).AI = False) Then
            For nr As Integer = 0 To game.Data.UnitCounter
                'delete pics
                If IsNothing(game.Data.UnitObj(nr).tempSFTypeBitmap) = False Then
                    game.Data.UnitObj(nr).tempSFTypeBitmap.Dispose()
                    game.Data.UnitObj(nr).tempSFTypeBitmap = Nothing
                End If
            Next
        End If

        '==============================================================================================
        If (is_city_state = 1) Then

            ' The leader list is rebuilt only if it exists.
            If (stringList_leaderNatives > -1) Then

                ' Old rows whose column 1 holds this regime id are removed first, backwards, so
                ' the re-add below does not produce duplicates across turns.
                For a As Integer = game.Data.StringListObj(stringList_leaderNatives).Length To 0 Step (-1)
                    Dim nativeUnitType As Integer = CInt(Val(game.Data.StringListObj(stringList_leaderNatives).Data(a, 1)))
                    If (nativeUnitType = country_id) Then
                        game.Data.StringListObj(stringList_leaderNatives).RemoveRow(a)
                    End If
                Next

                'add entries into stringList_leaderNatives for each city state
                For a As Integer = 0 To game.Data.StringListObj(stringList_zoneUnitPowerData).Length
                    ' One row is added per zone owned by this regime: zone id, regime, building id
                    ' from column 20, and the sum of columns 17 and 18, e.g. 3 and 4 stored as
                    ' "7".
                    Dim nextZoneId As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 0)))
                    Dim nextZoneRegime As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 5)))
                    If nextZoneRegime = country_id Then
                        Dim buildingId As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 20)))
                        Dim vote1 As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 17)))
                        Dim vote2 As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 18)))
                        game.Data.StringListObj(stringList_leaderNatives).AddRowWithData(nextZoneId.ToString, nextZoneRegime.ToString, buildingId.ToString, (vote1 + vote2).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                Next
            End If

            'prepare current zones for equipment transfer
            For b As Integer = game.Data.StringListObj(stringList_nativeConvoyData).Length To 0 Step -1
                Dim regimeID As Integer = CInt(Val(game.Data.StringListObj(stringList_nativeConvoyData).Data(b, 1)))
                If (regimeID = country_id) Then
                    game.Data.StringListObj(stringList_nativeConvoyData).RemoveRow(b)
                End If
            Next

            For z As Integer = 0 To game.Data.StringListObj(stringList_appearanceMili).Length
                Dim zoneId As Integer = CInt(Val(game.Data.StringListObj(stringList_appearanceMili).Data(z, 0)))
                Dim locId As Integer = CInt(Val(game.Data.StringListObj(stringList_appearanceMili).Data(z, 6)))
                Dim zoneRegime As Integer = CInt(Val(game.Data.StringListObj(stringList_appearanceMili).Data(z, 8)))

                ' A zone is used only if it belongs to this regime and has a location id, and only
                ' if that location resolves, sits on a hex owned by the current turn's regime, and
                ' has an HQ with a historical unit.
                If (zoneRegime = country_id) AndAlso (locId > 0) Then
                    Dim cityLoc As Integer = game.HandyFunctionsObj.GetLocationByID(locId)

                    If (cityLoc > -1) Then
                        If game.Data.MapObj(0).HexObj(game.Data.LocObj(cityLoc).X, game.Data.LocObj(cityLoc).Y).Regime = game.Data.Turn Then
                            Dim loc_hq As Integer = game.Data.LocObj(cityLoc).HQ
                            If (loc_hq > -1) Then
                                Dim ur As Integer = game.Data.UnitObj(loc_hq).Historical
                                If (ur > -1) Then
                                    Dim nativeID As Integer = game.Data.HistoricalUnitObj(ur).ID
                                    If IsNothing(game.Data.UnitObj(loc_hq).items) = False Then
                                        For x As Integer = 0 To game.Data.UnitObj(loc_hq).items.list.Counter
                                            ' Each item with positive weight becomes one row:
                                            ' historical id, regime id, item id and quantity.
                                            ' Items at 0 or below are skipped.
                                            If (game.Data.UnitObj(loc_hq).items.list.Weight(x) > 0) Then
                                                game.Data.StringListObj(stringList_nativeConvoyData).AddRowWithData(nativeID.ToString, country_id.ToString, game.Data.UnitObj(loc_hq).items.list.Id(x).ToString, game.Data.UnitObj(loc_hq).items.list.Weight(x).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                        Next
                                    End If

                                End If
                            End If
                        End If
                    End If

                End If
            Next z
            '#############################################################################

            'update structural points for city nationale
            Dim casualtiesMap As Integer = 0
            ' The casualty figure is the sum of this round's losses over every entry of SLoss's
            ' first dimension, times 100; losses of 2 and 3 give 500.
            Dim stringlistConstants As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(lib_se, 292, 0, 0))
            For A As Integer = 0 To game.Data.RegimeObj(game.Data.Turn).SLoss.GetUpperBound(0)
                casualtiesMap += game.Data.RegimeObj(game.Data.Turn).SLoss(A, game.Data.Round)
            Next A
            casualtiesMap *= 100
            Dim SLRIDA_ As Integer = CInt(Val(game.Data.StringListObj(stringlistConstants).GetData4(0, "Casualties", 1, game.Data.Turn.ToString, 2, "Casualties", 3, game.Data.Round.ToString, 4)))
            SLRIDA_ = casualtiesMap
            ' The scaled total ends up under the keys Casualties, turn, Casualties and round, with
            ' the value in column 4.
            game.Data.StringListObj(stringlistConstants).SetData4(0, "Casualties", 1, game.Data.Turn.ToString, 2, "Casualties", 3, game.Data.Round.ToString, 4, SLRIDA_, True)

            'update structural pts for all local cities
            For a As Integer = 0 To game.Data.LocCounter
                ' Only locations on hexes owned by this turn's regime whose location type is
                ' logistical get their structural points recomputed.
                If (game.Data.MapObj(0).HexObj(game.Data.LocObj(a).X, game.Data.LocObj(a).Y).Regime = game.Data.Turn) And (game.Data.LocTypeObj(game.Data.LocObj(a).Type).Logistical > 0) Then
                    Dim count18 As Integer = 0
                    Dim count20 As Integer = 0
                    For b As Integer = 0 To game.Data.StringListObj(stringList_constructionItemsNative).Length
                        ' Construction rows are matched to the location by the hex coordinates in
                        ' columns 3 and 4.
                        If CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 3))) = game.Data.LocObj(a).X Then
                            If CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 4))) = game.Data.LocObj(a).Y Then
                                Dim building_type As Integer = CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 1)))
                                Dim CityLevel As Integer = CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 11)))
                                ' The building's class (column 4) and base points (column 2) come
                                ' from the owners list, keyed by the building type.
                                Dim buildingClass As Integer = CInt(Val(game.Data.StringListObj(stringList_constructionProgress_owners).GetData(0, building_type, 4)))
                                Dim baseStructuralPts As Integer = CInt(Val(game.Data.StringListObj(stringList_constructionProgress_owners).GetData(0, building_type, 2)))

                                ' Only class 5 buildings count. count18 sums their base points,
                                ' and count20 sums base points times the level from column 11.
                                If (buildingClass = 5) Then
                                    count18 += baseStructuralPts
                                    count20 += (baseStructuralPts * CityLevel)
                                End If
                            End If

                        End If

                    Next b
                    If (count18 > 0) Then
                        ' avgLevel is the level averaged by base points. For buildings of 10
                        ' points at level 100 and 30 points at level 60: 2800 / 40 = 70, so a type
                        ' value of 200 gives 140. With no class 5 building the old value stays.
                        Dim avgLevel As Integer = CInt(count20 / count18)
                        game.Data.LocObj(a).StructuralPts = CInt(game.Data.LocTypeObj(game.Data.LocObj(a).Type).StructuralPts * (avgLevel / 100))
                    End If
                End If

            Next
            '--------------------------------

            'update aic convoy check-list and force its remaining to be safe..
            For b As Integer = 0 To game.Data.StringListObj(stringList_constructionItemsNative).Length
                If (CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 14))) > 0) Then
                    Dim xxx As Integer = CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 3)))
                    Dim yyy As Integer = CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 4)))
                    Dim convoyServerID As Integer = CInt(Val(game.Data.StringListObj(stringList_appearanceMili).GetData(0, CInt(Val(game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 14))), 6)))
                    If convoyServerID > 0 Then
                        convoyServerID = game.HandyFunctionsObj.GetLocationByID(convoyServerID)
                        'remove from list if zone is not local zone any more
                        If (convoyServerID > -1) AndAlso (game.Data.MapObj(0).HexObj(xxx, yyy).Regime <> game.Data.MapObj(0).HexObj(game.Data.LocObj(convoyServerID).X, game.Data.LocObj(convoyServerID).Y).Regime) Then
                            game.Data.StringListObj(stringList_constructionItemsNative).Data(b, 14) = "0"
                        End If
                    End If

                End If
            Next

            ' The RESULT entry of the building-type list is set back to 0 at the end of the
            ' city-state pass.
            game.Data.StringListObj(stringList_buildingTypeBuild).SetData(0, "RESULT", 1, 0, False)
        End If '===============================================================

        ' Old logs are reset for every regime, not only city states.
        Helper_ResetAllOldLogsForTurn(True)

        If (is_city_state = 1) Then
            ' These two helpers run only after the city-state data above has been rebuilt.
            Helper_MakeOpenDecisions()
            Helper_RemoveDSD()
        End If


        ' Zone ownership is checked for every regime once the HQ links and lists are current.
        CheckChangeZoneOwnerShip()

        Dim adviceListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 502, 0, 0))
        Dim adviceVarsListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 503, 0, 0))
        If adviceListID > -1 Then
            ' Each advice row with a positive id is consumed: its timer grows and the row is
            ' removed.
            For p As Integer = 0 To game.Data.StringListObj(adviceListID).Length
                ' The For bound is evaluated only once, so this exit stops the loop once rows
                ' removed below have shortened the list.
                If p > game.Data.StringListObj(adviceListID).Length Then
                    Exit For
                End If
                Dim nativeID As Integer = CInt(Val(game.Data.StringListObj(adviceListID).Data(p, 0)))

                If nativeID > 0 Then
                    Dim locDay As Integer = CInt(Val(game.Data.StringListObj(adviceVarsListID).GetData(0, nativeID, 1)))
                    Dim locX As Integer = CInt(Val(game.Data.StringListObj(adviceVarsListID).GetData(0, nativeID, 2)))
                    ' The stored interval is clamped to at least 1 before growing.
                    If locX < 1 Then locX = 1

                    ' The interval becomes 2x+1 and the next day is the round plus 1 plus that: 1
                    ' becomes 3 (due at round + 4), then 7 (round + 8), then 15.
                    locX += 1 + locX
                    locDay = game.Data.Round + (1 + locX)
                    game.Data.StringListObj(adviceVarsListID).SetData(0, nativeID, 1, locDay, True)
                    game.Data.StringListObj(adviceVarsListID).SetData(0, nativeID, 2, locX, True)
                    game.Data.StringListObj(adviceListID).RemoveRow(p)

                    ' Stepping back re-examines index p, which now holds the row that followed the
                    ' removed one.
                    p -= 1
                End If

            Next
        End If
        ' Only AI regimes with the navy enabled take part. Each SHQ unit whose variable 1025005
        ' equals the current round collects supplies for its workers.
        If (DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True) And (DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AI = True) Then
            'distribute supplies onboard to workers

            For a As Integer = 0 To DrawMod.TGame.Data.UnitCounter
                If ((DrawMod.TGame.Data.UnitObj(a).PreDef = -1) And (DrawMod.TGame.Data.UnitObj(a).Regime = DrawMod.TGame.Data.Turn)) Then
                    Dim unitHis As Integer = DrawMod.TGame.Data.UnitObj(a).Historical
                    If ((unitHis > -1)) AndAlso (DrawMod.TGame.Data.HistoricalUnitObj(unitHis).Type = tHistUnitType.SHQ) Then
                        Dim ward_ID As Integer = DrawMod.TGame.Data.HistoricalUnitObj(unitHis).GiveHisVarValue(1025005)
                        If ward_ID > 0 AndAlso (ward_ID = DrawMod.TGame.Data.Round) Then
                            Dim localItemList As SimpleList = New SimpleList
                            Dim libID As Integer = game.Data.FindLibVar("Zones", "SE_Data")

                            ' Every unit of this regime is checked, and units standing in a zone
                            ' whose location's HQ is this SHQ add their subformation types and
                            ' quantities.
                            For b As Integer = 0 To DrawMod.TGame.Data.UnitCounter

                                If ((DrawMod.TGame.Data.UnitObj(b).PreDef = -1) And (DrawMod.TGame.Data.UnitObj(b).Regime = DrawMod.TGame.Data.Turn)) Then
                                    ' The zone server id is read from the hex's Zones library
                                    ' variable; 0 or less means the hex is outside any zone.
                                    Dim zoneServerID As Integer = DrawMod.TGame.Data.MapObj(0).HexObj(DrawMod.TGame.Data.UnitObj(b).X, DrawMod.TGame.Data.UnitObj(b).Y).GetHexLibVarValue(libID)

                                    If (zoneServerID > 0) Then
                                        Dim zoneLocID As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(stringList_appearanceMili).GetData(0, zoneServerID, 6)))
                                        If (zoneLocID > 0) Then
                                            zoneLocID = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(zoneLocID)
                                            If ((zoneLocID > -1)) AndAlso DrawMod.TGame.Data.LocObj(zoneLocID).HQ = a Then

                                                Dim sfTypeList As SimpleList = New SimpleList

                                                Dim sfid As Integer, sfType As Integer, sfQty As Integer
                                                For sf As Integer = 0 To DrawMod.TGame.Data.UnitObj(b).SFCount
                                                    sfid = DrawMod.TGame.Data.UnitObj(b).SFList(sf)
                                                    sfType = DrawMod.TGame.Data.SFObj(sfid).Type
                                                    sfQty = DrawMod.TGame.Data.SFObj(sfid).Qty

                                                    sfTypeList.AddWeight(sfType, sfQty, 0, 0, 0, 0, 0, True, False, False)
                                                Next

                                                ' The summed subformation types are turned into
                                                ' supply items, and these are merged into the SHQ's
                                                ' running list.
                                                Dim localItemList_inner As SimpleList = DrawMod.TGame.EventRelatedObj.Helper_SupplyItemList_ForSFTypeList(sfTypeList)
                                                localItemList.AddWeight(localItemList_inner)
                                            End If
                                        End If
                                    End If

                                End If
                            Next

                            ' Zones owned by this regime whose location's HQ is this SHQ add their
                            ' worker population as item id 7.
                            For b As Integer = 0 To DrawMod.TGame.Data.StringListObj(stringList_appearanceMili).Length
                                If CInt(Val(DrawMod.TGame.Data.StringListObj(stringList_appearanceMili).Data(b, 8))) = country_id Then
                                    Dim nData As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(stringList_appearanceMili).Data(b, 0)))
                                    Dim locID As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(stringList_appearanceMili).Data(b, 6)))
                                    If locID > 0 Then
                                        locID = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(locID)
                                        If locID > -1 Then
                                            If DrawMod.TGame.Data.LocObj(locID).HQ = a Then

                                                Dim popOnzone As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(stringList_popCalc_procedure).GetData2(0, nData, 1, "worker", 2)))
                                                If popOnzone > 0 Then
                                                    localItemList.AddWeight(7, popOnzone, 0, 0, 0, 0, 0, True, False, False)
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                            Next b

                            ' The collected items are added to the SHQ's stock only when at least
                            ' one entry was gathered.
                            If localItemList.Counter > -1 Then
                                DrawMod.TGame.Data.UnitObj(a).items.list.AddWeight(localItemList)
                            End If
                        End If
                    End If
                End If
            Next a

        End If

        'check zone leader buildings that no longer exist and turn them back to building 1
        Dim buildingId_ As Integer
        ' Operation_CloseTurn is 1, so this is the same city-state test as above.
        If (is_city_state = Operation_CloseTurn) Then
            For a As Integer = 0 To game.Data.StringListObj(stringList_zoneUnitPowerData).Length
                Dim nativeRegime As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 5)))
                If nativeRegime = country_id Then
                    Dim nativeID As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 0)))
                    Dim locID As Integer = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 6)))
                    ' A column 6 value of 10 marks a zone whose column 7 holds a leader building
                    ' id. If that id no longer appears in column 0 of the zone appearance list,
                    ' the zone is reset to building type 1 with no id.
                    If locID = 10 Then
                        buildingId_ = CInt(Val(game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 7)))
                        If (buildingId_ > 0) Then
                            Dim removed_leader As Integer = game.Data.StringListObj(stringList_appearanceMili).FindRow(0, buildingId_)

                            'turn to building 1!
                            If (removed_leader = -1) Then
                                game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 6) = "1"
                                game.Data.StringListObj(stringList_zoneUnitPowerData).Data(a, 7) = "0"
                            End If
                        End If
                    End If
                End If
            Next a
        End If
        ' The politics close-turn events run after all zone data above is final.
        If Helper_PolticsEnabled() Then
            republicaObj.Republica_CloseTurnEvents()
        End If
        ' For saves from designer version 223 on, a human regime takes the new-graphics preference
        ' from the editor settings.
        If (CInt(Val(game.Data.Designer)) >= 223 AndAlso (game.Data.RegimeObj(game.Data.Turn).AI = False)) Then
            'turn on new gfx vidcom mode
            game.Data.RegimeObj(game.Data.Turn).newGfxVidcom = game.EditObj.prefsNewGfxVidcom
            ' On round 1, from turn 2 on, the first later human regime is given the same setting;
            ' Exit For stops after that one.
            If ((game.Data.Round = 1) And (game.Data.Turn >= 2)) And (game.Data.RegimeObj(game.Data.Turn).AI = False) Then
                'backward gfx toggle for old AI savings!
                For c As Integer = game.Data.Turn + 1 To game.Data.RegimeCounter
                    If (game.Data.RegimeObj(c).AI = False) Then
                        game.Data.RegimeObj(c).newGfxVidcom = game.EditObj.prefsNewGfxVidcom
                        Exit For
                    End If
                Next c
            End If
        End If

    End Sub

End Class
