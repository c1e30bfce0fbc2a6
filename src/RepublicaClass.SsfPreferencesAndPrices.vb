' Scores game zones and prices supply offers for a character, reading every input from game string
' lists and from hex data on the map. Helper_SSFpreferences scores nine fixed grid points by their
' distance from a point made of two character stats. It adjusts some points for personality,
' relations and leadership, then turns each distance into a weight relative to the closest point.
' Helper_SSFprices builds offer rows from a supply list, with a per-asset row for single-supply
' items, and calls Helper_AssetItemProductionMarketPrice to price each qualifying asset. The
' leader check reads the same columns in both public helpers.
Partial Public Class RepublicaClass
    Inherits Object

    ''' <summary>
    ''' Returns a list with one entry per zone index 1 to 9, where the Id is the zone index and the
    ''' Weight runs from 0 to 100, higher meaning more preferred. Weights are relative, so the
    ''' closest zone after all adjustments always scores 100.
    ''' </summary>
    Public Function Helper_SSFpreferences(ByVal regId As Integer, ByVal charId As Integer) As SimpleList
        Dim locId As Integer
        Dim rlpoint, bestloc As Integer
        Dim pereg As Integer
        Dim fl As Integer
        Dim pposId As Integer
        Dim staff_exporter As Integer

        ' Both lookups resolve a numbered SE_Data string list into an index in
        ' game.Data.StringListObj, and the rest of the method reads rows by that index.
        Dim spid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim spibid As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))

        Dim pids As Integer
        Dim reps As Integer
        Dim n1 As Integer

        Dim heroleader As Integer
        Dim isheroleader, mayLead As Boolean
        Dim heroland As Integer

        Dim i As Integer
        Dim staff_settler As Integer
        Dim minzoneweig As Integer

        Dim list1 As New SimpleList

        Dim x As Integer
        Dim zonex, zoney As Integer
        Dim mon_1, mon_2 As Integer
        minzoneweig = 9999

        'get staffers
        staff_settler = CInt(Val(game.Data.StringListObj(spid).GetData(0, charId, 81)))
        ' Columns 81 and 82 of the character row act as the X and Y of the point that every zone
        ' distance is measured from.
        staff_exporter = CInt(Val(game.Data.StringListObj(spid).GetData(0, charId, 82)))

        'relations index
        rlpoint = game.EventRelatedObj.Helper_GetCharacterNaturalRelationPoint(regId, charId).value

        'mind
        pereg = CInt(Val(game.Data.StringListObj(spid).GetData(0, charId, 43)))
        pposId = charId

        ' The mon_1 and mon_2 results act only as flags: a value above -1 counts as a match, and
        ' mon_2 wins when both match.
        locId = CInt(Val(game.Data.StringListObj(spibid).FindRow2(0, pposId, 1, 100902)))
        mon_1 = CInt(Val(game.Data.StringListObj(spibid).FindRow2(0, pposId, 1, 100959)))
        mon_2 = CInt(Val(game.Data.StringListObj(spibid).FindRow2(0, pposId, 1, 100960)))

        ' ** IDENTIFY KEY CHARACTERS
        pids = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        reps = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))

        'check feudal
        fl = CInt(Val(game.Data.StringListObj(reps).GetData2(0, regId, 1, "feudalLevel", 2)))

        'get location
        n1 = CInt(Val(game.Data.StringListObj(spid).GetData(0, charId, 13)))

        'leader check
        isheroleader = False
        mayLead = False

        ' Leader flags stay False unless the character row has a location of -1 or more and the
        ' regime's feudalLevel is positive. So the zone 8 doubling for fl < 1 never combines with
        ' the leader adjustments.
        If n1 > -1 And fl > 0 Then
            heroleader = CInt(Val(game.Data.StringListObj(pids).GetData(0, n1, 16)))
            heroland = CInt(Val(game.Data.StringListObj(pids).GetData(0, n1, 6))) 'from eventstring

            ' If the location row's leader column is positive, the character is a leader only when
            ' the territory column names this character. Otherwise the character may lead, which
            ' covers another leader's realm.
            If heroleader > 0 And heroland = charId Then 'he is leading his own realm
                isheroleader = True
            ElseIf heroleader > 0 Then 'empire
                mayLead = True
            End If
        End If


        'finding eligible places for settler and loop
        For i = 1 To 9
            ' The nine zones form a 3 by 3 grid at coordinates 16, 50 and 84, numbered row by row
            ' from (16,16) to (84,84).
            If i = 1 Then
                zonex = 16
                zoney = 16
            End If
            If i = 2 Then
                zonex = 50
                zoney = 16
            End If
            If i = 3 Then
                zonex = 84
                zoney = 16
            End If
            If i = 4 Then
                zonex = 16
                zoney = 50
            End If
            If i = 5 Then
                zonex = 50
                zoney = 50
            End If
            If i = 6 Then
                zonex = 84
                zoney = 50
            End If
            If i = 7 Then
                zonex = 16
                zoney = 84
            End If
            If i = 8 Then
                zonex = 50
                zoney = 84
            End If
            If i = 9 Then
                zonex = 84
                zoney = 84
            End If

            ' Straight-line distance, rounded by CInt, which rounds halves to even. For example, a
            ' stat point of (30,20) against zone 5 at (50,50) gives sqrt(400+900) = 36.06, so x =
            ' 36.
            x = CInt(Math.Sqrt((Math.Pow(Math.Abs(zonex - staff_settler), 2)) + (Math.Pow(Math.Abs(zoney - staff_exporter), 2)))) 'not accurate

            ' Zone 5 shrinks the distance more as pereg gets lower. With pereg 3 the 36 above
            ' becomes CInt(36/2.2) = 16, and pereg of 30 or more leaves it unchanged.
            If i = 5 Then
                If pereg < 5 Then
                    x = CInt(x / 2.2)
                ElseIf pereg < 10 Then
                    x = CInt(x / 1.7)
                ElseIf pereg < 20 Then
                    x = CInt(x / 1.3)
                ElseIf pereg < 30 Then
                    x = CInt(x / 1.1)
                End If
            ElseIf i = 2 Then

                ' Zone 2 takes a smaller pereg discount and then a further divide by 1.5 or 1.3
                ' from the mon flags. Both discounts stack.
                If pereg < 5 Then
                    x = CInt(x / 1.5)
                ElseIf pereg < 10 Then
                    x = CInt(x / 1.25)
                ElseIf pereg < 20 Then
                    x = CInt(x / 1.1)
                End If

                If mon_2 > -1 Then
                    x = CInt(x / 1.5)
                ElseIf mon_1 > -1 Then
                    x = CInt(x / 1.3)
                End If

            End If

            If i = 1 Then
                If mon_2 > -1 Then
                    x = CInt(x / 1.5)
                ElseIf mon_1 > -1 Then
                    x = CInt(x / 1.3)
                End If
            End If

            ' Zone 3 is penalised by relations. Above 66 there is no change. Between 34 and 66, x
            ' gains 2 per point below 66, capped at 100 but never lowered: rlpoint 50 turns x = 40
            ' into 72. At 33 or below, x becomes at least 100.
            If i = 3 Then
                If rlpoint > 66 Then 'bonus
                    x = x
                ElseIf rlpoint > 33 Then
                    x = Math.Max(x, Math.Min(100, x + (2 * (66 - rlpoint))))
                Else
                    x = Math.Max(x, 100)
                End If
                ' When Helper_GetLeadersPreferredSystem returns less than 1 for the location, zone
                ' 3 becomes (x+25)*3, so 72 becomes 291. This all but removes zone 3 after
                ' normalisation.
                bestloc = Helper_GetLeadersPreferredSystem(n1, True)
                If bestloc < 1 Then
                    x = x + 25
                    x = x * 3
                End If

            End If

            ' Zone 8 is cut to a third for a character leading their own realm. It becomes
            ' (x+15)*1.5 for one who may lead, and is doubled when the regime is not feudal.
            If i = 8 Then
                If isheroleader Then
                    x = CInt(x / 3)
                End If
                If mayLead Then 'belongs to a regions leaders realm
                    x = x + 15
                    x = CInt(x * 1.5)
                End If
                If fl < 1 Then 'rarely
                    x = x * 2
                End If
            End If

            ' Each entry is stored with its raw adjusted distance as Weight, and the running
            ' minimum is kept for the normalisation pass below.
            list1.Add(i, x, 0, 0, 0, 0, 0, True, False)

            If x < minzoneweig Then
                minzoneweig = x
            End If

        Next


        ' STEP
        ' adjust weight
        For i = 0 To list1.Counter
            ' Every 1 point of distance above the best zone costs 2 points. Banding then flattens
            ' the mid values: a gap of 14 gives 72, reduced to CInt(54)-5 = 49. A gap of 24 gives
            ' 52, reduced to 26-10 = 16. A gap of 40 or more gives 20 or less and ends at 0.
            n1 = 100 - (list1.Weight(i) - minzoneweig) * 2

            If n1 < 20 Then
                n1 = 0
            ElseIf n1 < 40 Then
                n1 = CInt(n1 * 0.25)
                n1 = n1 - 15
            ElseIf n1 < 60 Then
                n1 = CInt(n1 * 0.5)
                n1 = n1 - 10
            ElseIf n1 < 80 Then
                n1 = CInt(n1 * 0.75)
                n1 = n1 - 5
            End If

            ' The 20 to 39 band can go below zero, for example CInt(20*0.25)-15 = -10, so results
            ' are clamped to 0.
            If n1 < 0 Then
                n1 = 0
            End If

            list1.Weight(i) = n1
        Next

        Return list1
    End Function


    ''' <summary>
    ''' Returns offer rows with Id = supply row id, Weight = price and Data1 = the supply row's
    ''' column 11 value. Asset-based rows also carry the asset's zone data and asset id. With charid
    ''' -1 the leader filtering at the end is skipped entirely.
    ''' </summary>
    Public Function Helper_SSFprices(Optional ByVal onlyForAssetId As Integer = -1, Optional charid As Integer = -1) As SimpleList
        Dim result As SimpleList
        Dim helperList As SimpleList
        Dim list1 As SimpleList
        Dim j, n As Integer
        Dim zonex, zonelevel, demandoutput, zoneid, sourceRegionZoneRaw, sourcePoZone, assetvalue As Integer
        Dim supplyId, x, y, z, sourcew As Integer
        Dim heropid, repid, regId, fl, sourceregionnr, sourceleadernewterritory As Integer
        Dim heroisheadofkingdomregime, playeronly, ministerchangeaccepted As Boolean
        Dim totensnew, totensupd As Integer

        Dim spibid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))

        result = New SimpleList

        Dim eventname As String = "SE_Data"
        Dim assets As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(eventname, 148, 0, 0))
        Dim zones As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(eventname, 144, 0, 0))

        Dim pperid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
        Dim personalid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))

        Dim zoneReqRegionId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(eventname, 123, 0, 0))

        Dim sourceAssetId, sourceZone As Integer, zonelibvarvalue As Integer

        Dim zones_regionlibvar As Integer = game.Data.FindLibVar("Zones", eventname)

        list1 = New SimpleList

        ' list1 collects column 1 of each personal-list row whose column 0 equals charid. These
        ' values serve both as requirement matches and as row keys into the supply list later on.
        For j = 0 To game.Data.StringListObj(personalid).Length
            zonelibvarvalue = CInt(Val(game.Data.StringListObj(personalid).Data(j, 0)))
            If zonelibvarvalue = charid Then
                sourceZone = CInt(Val(game.Data.StringListObj(personalid).Data(j, 1)))
                list1.Add(sourceZone, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        helperList = New SimpleList

        ' helperList gathers the assets that an offer can be tied to. An asset qualifies only if
        ' its zone's regime column equals the current turn's regime id and its column 8 is below
        ' 1.
        For j = 0 To game.Data.StringListObj(assets).Length
            sourceAssetId = CInt(Val(game.Data.StringListObj(assets).Data(j, 9))) 'source asset
            sourceZone = CInt(Val(game.Data.StringListObj(assets).Data(j, 0)))
            zonelibvarvalue = CInt(Val(game.Data.StringListObj(zoneReqRegionId).GetData(0, sourceZone, 8))) 'regimeid
            If zonelibvarvalue = game.Data.RegimeObj(game.Data.Turn).id And CInt(Val(game.Data.StringListObj(assets).Data(j, 8))) < 1 Then
                zonex = CInt(Val(game.Data.StringListObj(assets).Data(j, 1))) 'zonereference
                zonelevel = CInt(Val(game.Data.StringListObj(zones).GetData(0, zonex, 5))) 'zonelevel
                ' A zone level of zero or less falls back to 2.
                If zonelevel <= 0 Then
                    zonelevel = 2
                End If

                demandoutput = CInt(Val(game.Data.StringListObj(zones).GetData(0, zonex, 2))) 'demand dependency

                ' When no single asset is requested, assets already present in column 2 of the
                ' personal list are skipped. When onlyForAssetId is given, only that asset passes,
                ' whether or not it appears there.
                zoneid = game.Data.StringListObj(personalid).FindRow(2, sourceAssetId)

                If zoneid > -1 And onlyForAssetId = -1 Then
                    zoneid = zoneid
                ElseIf onlyForAssetId = -1 Or onlyForAssetId = sourceAssetId Then

                    sourceRegionZoneRaw = CInt(Val(game.Data.StringListObj(assets).Data(j, 3)))
                    sourcePoZone = CInt(Val(game.Data.StringListObj(assets).Data(j, 4)))

                    ' The asset's columns 3 and 4 are used as hex coordinates. The asset is kept
                    ' only if that hex belongs to the current turn's regime and its Zones library
                    ' variable equals the asset's zone.
                    If sourceRegionZoneRaw > 0 Or sourcePoZone > 0 Then
                        If game.Data.MapObj(0).HexObj(sourceRegionZoneRaw, sourcePoZone).Regime = game.Data.Turn Then
                            If game.Data.MapObj(0).HexObj(sourceRegionZoneRaw, sourcePoZone).GetHexLibVarValue(zones_regionlibvar) = sourceZone Then
                                ' The market price is stored with the asset, but only the stored
                                ' zone fields and Id are read by the offer loop below.
                                assetvalue = Helper_AssetItemProductionMarketPrice(sourceAssetId)
                                helperList.Add(sourceAssetId, 1, sourceZone, zonex, zonelevel, demandoutput, assetvalue, False, False) 'basic
                            Else
                                assetvalue = assetvalue
                            End If
                        Else
                            assetvalue = assetvalue
                        End If
                    End If

                End If
            End If
        Next

        Dim cost As Integer, supply As Integer, targetzone As Integer
        Dim errorassetsource As Boolean

        For j = 0 To game.Data.StringListObj(pperid).Length
            supplyId = CInt(Val(game.Data.StringListObj(pperid).Data(j, 0)))
            supply = CInt(Val(game.Data.StringListObj(pperid).Data(j, 4)))
            targetzone = CInt(Val(game.Data.StringListObj(pperid).Data(j, 9))) 'zoneId
            cost = CInt(Val(game.Data.StringListObj(pperid).Data(j, 11))) ' range
            ' Rows with no positive column 9 or no positive supply are ignored.
            If targetzone > 0 AndAlso supply > 0 Then

                ' The base price uses real division before rounding up, so a product of 250 gives
                ' a price of 3.
                x = CInt(Math.Ceiling((Me.CONST_SSF_BUYCOST * targetzone) / 100)) 'buy cost
                cost = CInt(Val(game.Data.StringListObj(pperid).Data(j, 11))) ' range
                sourcew = CInt(Val(game.Data.StringListObj(pperid).Data(j, 12))) 'id
                z = CInt(Val(game.Data.StringListObj(pperid).Data(j, 13))) 'stat
                errorassetsource = True
                ' errorassetsource stays True when the row passes. A positive column 12 requires
                ' that value to appear in the character's list1, otherwise the row is dropped.
                If sourcew > 0 Then 'requirement
                    If list1.FindNr(sourcew, -1, -1, -1, -1, -1) < 0 Then
                        errorassetsource = False
                    End If
                End If

                If errorassetsource = True Then

                    ' A supply above 1 gives one flat offer at the base price. A supply of exactly
                    ' 1 instead gives one offer per collected asset, priced at the base price
                    ' times that asset's Data4, with a minimum multiplier of 1.
                    If supply > 1 Then
                        result.Add(supplyId, x, cost, 0, 0, supply, 0, True, False)
                    Else

                        For n = 0 To helperList.Counter
                            y = x * (Math.Max(1, helperList.Data4(n)))
                            errorassetsource = True
                            ' The column 11 code restricts which assets qualify. Codes 2, 7 and 9
                            ' need the asset's Data3 to be 1, and codes 4 and 5 need it to be 2.
                            ' Codes 2 and 5 also need a Data5 of at least 1. Any other code
                            ' accepts every asset.
                            If cost = 2 Or cost = 7 Or cost = 9 Then
                                If helperList.Data3(n) <> 1 Then
                                    errorassetsource = False
                                End If
                            End If

                            If cost = 4 Or cost = 5 Then
                                If helperList.Data3(n) <> 2 Then
                                    errorassetsource = False
                                End If
                            End If

                            If cost = 2 Or cost = 5 Then 'import trade
                                If helperList.Data5(n) < 1 Then
                                    errorassetsource = False
                                Else
                                    errorassetsource = errorassetsource
                                End If
                            End If

                            If errorassetsource Then
                                result.Add(supplyId, y, cost, helperList.Data1(n), helperList.Data3(n), supply, helperList.Id(n), True, False)
                            End If
                        Next
                    End If

                End If
            End If

        Next

        ' This filter runs only for a real character and a non-empty result. It decides whether
        ' the 100939 to 100958 id group is removed or is the only group kept.
        If charid > -1 And result.Counter > -1 Then
            heropid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(eventname, 200, 0, 0))
            repid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(eventname, 210, 0, 0))

            regId = CInt(Val(game.Data.StringListObj(spibid).GetData(0, charid, 5))) 'regimeid
            fl = CInt(Val(game.Data.StringListObj(repid).GetData2(0, regId, 1, "feudalLevel", 2)))

            x = CInt(Val(game.Data.StringListObj(spibid).GetData(0, charid, 13))) 'location
            heroisheadofkingdomregime = False
            playeronly = False
            ministerchangeaccepted = False

            ' This is the same leader test as in Helper_SSFpreferences, but here it also requires
            ' fl > 0 before the character counts as head.
            If x > -1 Then
                sourceregionnr = CInt(Val(game.Data.StringListObj(heropid).GetData(0, x, 16))) 'id leader
                sourceleadernewterritory = CInt(Val(game.Data.StringListObj(heropid).GetData(0, x, 6))) 'update from eventstring
                If sourceregionnr > 0 And sourceleadernewterritory = charid Then 'char is the leader
                    If fl > 0 Then
                        heroisheadofkingdomregime = True
                    End If
                End If
            End If

            If heroisheadofkingdomregime = False Then
                playeronly = True
            End If

            ' For a head of a feudal regime, each list1 entry whose supply row has column 4 equal
            ' to 3 adds a tier from 1 to 4 to one of two totals. The total depends on whether its
            ' id lies in the 100939 to 100958 range.
            If heroisheadofkingdomregime Then
                totensnew = 0
                totensupd = 0

                For j = 0 To list1.Counter
                    targetzone = CInt(Val(game.Data.StringListObj(pperid).GetData(0, list1.Id(j), 4)))
                    If targetzone = 3 Then
                        x = CInt(Val(game.Data.StringListObj(pperid).GetData(0, list1.Id(j), 12)))

                        sourcew = CInt(Val(game.Data.StringListObj(pperid).GetData(0, list1.Id(j), 13))) 'id
                        eventname = game.Data.StringListObj(pperid).GetData(0, list1.Id(j), 1) 'title
                        targetzone = 1 'default, lowlevel

                        ' The checks run in order and the last match wins. This is needed because
                        ' "IV" also contains "I" and "III" contains "II", so "IV" ends at 4. A
                        ' title with no numeral keeps the default of 1.
                        If InStr(eventname, "I") > 0 Then
                            targetzone = 1
                        End If
                        If InStr(eventname, "II") > 0 Then
                            targetzone = 2
                        End If
                        If InStr(eventname, "III") > 0 Then
                            targetzone = 3
                        End If
                        If InStr(eventname, "IV") > 0 Then
                            targetzone = 4
                        End If
                        If list1.Id(j) >= 100939 And list1.Id(j) <= 100958 Then 'new
                            totensnew += targetzone
                        Else
                            totensupd += targetzone
                        End If
                    End If
                Next

                ' Ties go to playeronly. For example, totals of 3 in range and 3 outside still
                ' strip the range group.
                If totensupd > totensnew Then
                    ministerchangeaccepted = True
                Else
                    playeronly = True
                End If
            Else
                playeronly = True
            End If


            ' Removal walks backwards so that RemoveNr does not shift the indexes still to be
            ' visited.
            If playeronly = True Then
                For j = result.Counter To 0 Step -1 'remove all from group for leader
                    targetzone = result.Id(j)
                    If targetzone >= 100939 And targetzone <= 100958 Then
                        result.RemoveNr(j)
                    End If
                Next
            End If

            ' The two removals exclude each other, because ministerchangeaccepted is set only on
            ' the branch that does not set playeronly.
            If ministerchangeaccepted = True Then
                For j = result.Counter To 0 Step -1 'keep only the group for leader
                    targetzone = result.Id(j)
                    If targetzone < 100939 Or targetzone > 100958 Then
                        result.RemoveNr(j)
                    End If
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the asset's price in whole units. Each matching zone row adds demand-weighted
    ''' amounts, and the total is divided by 100 and rounded up. An asset without a positive zone
    ''' and development value returns 0.
    ''' </summary>
    Public Function Helper_AssetItemProductionMarketPrice(ByVal assetId As Integer) As Integer
        Dim i, data_province, rval As Integer
        Dim sourcezone, zoneid, zonedevzone, sourceforassetinsurance As Integer
        Dim zone_type, item_type, demandpoint, goodcatg As Integer

        Dim eventname As String = "SE_Data"

        Dim outpute As String

        Dim spibid As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim goodsinfo As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 254, 0, 0))


        Dim assets As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(eventname, 148, 0, 0))
        Dim zones As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(eventname, 144, 0, 0))
        Dim pr_zones As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(eventname, 147, 0, 0))


        ' The asset row is found by its column 9 value. Column 5 gives the zone, with column 1 as
        ' the fallback when column 5 is 0.
        sourcezone = CInt(Val(game.Data.StringListObj(assets).GetData(9, assetId, 1))) 'assetId.sid
        zoneid = CInt(Val(game.Data.StringListObj(assets).GetData(9, assetId, 5))) ' id
        If zoneid = 0 Then zoneid = sourcezone
        zonedevzone = CInt(Val(game.Data.StringListObj(assets).GetData(9, assetId, 0))) 'zonebasedata

        sourceforassetinsurance = 0
        If zoneid > 0 And zonedevzone > 0 Then
            For i = 0 To game.Data.StringListObj(pr_zones).Length
                data_province = CInt(Val(game.Data.StringListObj(pr_zones).Data(i, 0))) 'id
                If data_province = zoneid Then
                    zone_type = CInt(Val(game.Data.StringListObj(pr_zones).Data(i, 2)))
                    item_type = CInt(Val(game.Data.StringListObj(pr_zones).Data(i, 3)))  'importid
                    outpute = game.Data.StringListObj(pr_zones).Data(i, 3)
                    demandpoint = CInt(Val(game.Data.StringListObj(pr_zones).Data(i, 4))) 'demand pnt
                    ' Only rows for this zone with a positive demand contribute. Type 3 rows name
                    ' their good as text in column 3, and Val of such text is 0, so an unlisted
                    ' name adds nothing.
                    If demandpoint > 0 Then
                        If zone_type = 3 Then
                            outpute = LCase(outpute)
                            If outpute = "privatemetal" Then
                                item_type = 2 'metal
                                zone_type = 2 'export
                            End If
                            If outpute = "privatewater" Then
                                item_type = 5 'water
                                zone_type = 2 'export
                            End If
                            If outpute = "privateoil" Then
                                item_type = 1 'oil
                                zone_type = 2 'export
                            End If
                            If outpute = "privaterare" Then
                                item_type = 3 'rare
                                zone_type = 2 'export
                            End If
                            If outpute = "privatefood" Then
                                item_type = 7 'sustenance - just in case
                                zone_type = 2 'export
                            End If
                            ' popcredits adds its demand directly at 100 per point, on the same
                            ' scale as rval times demand.
                            If outpute = "popcredits" Then
                                item_type = 0 'nothing
                                sourceforassetinsurance += demandpoint * 100
                            End If

                        End If

                        ' Export rows look up a per-unit value by goods category and item type.
                        ' For example, popcredits demand 3 gives 300, an export with rval 45 and
                        ' demand 2 gives 90, and the total of 390 returns 4.
                        If zone_type = 2 And item_type > 0 Then
                            goodcatg = CInt(Val(game.Data.StringListObj(spibid).GetData(0, zonedevzone, 1)))

                            rval = CInt(Val(game.Data.StringListObj(goodsinfo).GetData2(0, goodcatg, 1, item_type, 7)))
                            sourceforassetinsurance += rval * demandpoint

                        End If
                    End If
                End If
            Next
        End If

        ' Real division followed by Ceiling means any positive remainder rounds up to the next
        ' whole unit.
        sourceforassetinsurance = CInt(Math.Ceiling(sourceforassetinsurance / 100))
        Return sourceforassetinsurance
    End Function
End Class
