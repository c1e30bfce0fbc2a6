' Runs the zone economy for the active regime and derives fixed behaviour statistics for alien
' fauna types. AlienFauna_GetBehaviourStats reads keyword traits from a fauna type's description
' and, together with its weight and a random generator seeded per game, computes thirteen values
' in a SimpleList. The three DoZoneEconomy routines each walk the zone string list and pick zones
' by zone id or by the regime that owns the zone's hex. For each picked zone they load a
' HelperEconomyData through Input(-1), run phase routines chosen by its regtype, and write it back
' through Output(-1). The early pass also applies hex perks, and the main pass also resets the
' shared asset cache and can run regime updates and unit upkeep.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Linq
Imports System.Xml.Linq
Imports System.Net.Http
Imports SharpDX
Imports SharpDX.IO
Imports System.IO.Directory
Imports Newtonsoft.Json
Imports System.IO.StringReader
Imports SharpDX.Mathematics
Imports SharpDX.Direct2D1
Imports SharpDX.DXGI
Imports FeatureLevel = SharpDX.Direct3D.FeatureLevel
Imports Format = SharpDX.DXGI.Format
Imports System.Web.HttpUtility


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns a SimpleList whose weights at ids 0 to 12 hold the behaviour values, in the order
    ''' they are added at the end. Every random draw comes from one generator seeded from the type
    ''' and game, so the same type in the same game always gets the same stats. Adding, removing or
    ''' reordering any cr.Next call, including those inside conditional branches, shifts every later
    ''' draw and changes the results of existing saves.
    ''' </summary>
    Public Function AlienFauna_GetBehaviourStats(sfType As Integer) As SimpleList
        Dim bstats As New SimpleList

        Dim sflist_race As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        ' This setting comes from the SE_Data string list and only scales the status value further
        ' down.
        Dim raceSetting As Integer = Val(game.Data.StringListObj(sflist_race).GetData(0, 42, 2))
        Dim seekresourcesfactor As Integer = 0
        ' Example seed: type Id 7 with GameID 20000 gives 7 * 2.0 = 14. CInt rounds the product to
        ' the nearest integer.
        Dim cr As New Random(CInt(game.Data.SFTypeObj(sfType).Id * (game.Data.GameID / 10000.0)))

        Dim stringname As String
        Dim is_social As Boolean
        Dim is_migrator As Boolean
        Dim is_territorial As Boolean
        Dim is_crusader As Boolean
        Dim is_agressor As Boolean
        Dim is_cunning As Boolean
        Dim is_reproducer As Boolean
        Dim is_ambusher As Boolean
        Dim is_scavenger As Boolean
        Dim is_chaser As Boolean
        Dim is_killer As Boolean
        Dim is_intimidator As Boolean
        Dim is_profiteer As Boolean
        Dim is_grazer As Boolean
        Dim is_omnivore As Boolean
        Dim is_solitary As Boolean

        Dim sizefactor As Integer
        Dim status As Integer
        Dim lifespanfactor As Integer
        Dim homeworldfactor As Integer
        Dim expansionfactor As Integer
        Dim startvaluefactor As Integer
        Dim effectamount As Integer
        Dim logicvalue As Integer
        Dim ambushfactor As Integer
        Dim maxvaluefactor As Integer
        Dim profiteerfactor As Integer
        Dim hidefactor As Integer
        Dim chancefactor As Integer
        Dim base As Integer

        stringname = game.Data.SFTypeObj(sfType).Description
        ' Traits are matched as lowercase substrings, so one description can switch on several
        ' flags. The match needs the exact spellings used here, such as "agressor".
        stringname = stringname.ToLower

        If InStr(stringname, "social") > 0 Then
            is_social = True
        End If
        If InStr(stringname, "migrator") > 0 Then
            is_migrator = True
        End If
        If InStr(stringname, "territorial") > 0 Then
            is_territorial = True
        End If
        If InStr(stringname, "crusader") > 0 Then
            is_crusader = True
        End If
        If InStr(stringname, "agressor") > 0 Then
            is_agressor = True
        End If
        If InStr(stringname, "cunning") > 0 Then
            is_cunning = True
        End If
        If InStr(stringname, "reproducer") > 0 Then
            is_reproducer = True
        End If
        If InStr(stringname, "ambusher") > 0 Then
            is_ambusher = True
        End If
        If InStr(stringname, "scavenger") > 0 Then
            is_scavenger = True
        End If
        If InStr(stringname, "chaser") > 0 Then
            is_chaser = True
        End If
        If InStr(stringname, "killer") > 0 Then
            is_killer = True
        End If
        If InStr(stringname, "intimidator") > 0 Then
            is_intimidator = True
        End If
        If InStr(stringname, "profiteer") > 0 Then
            is_profiteer = True
        End If
        If InStr(stringname, "grazer") > 0 Then
            is_grazer = True
        End If
        If InStr(stringname, "omnivore") > 0 Then
            is_omnivore = True
        End If
        If InStr(stringname, "solitary") > 0 Then
            is_solitary = True
        End If


        sizefactor = 0
        status = 0
        lifespanfactor = 0
        homeworldfactor = 0
        expansionfactor = 0
        startvaluefactor = 0
        effectamount = 0
        logicvalue = 0
        ambushfactor = 0
        maxvaluefactor = 0
        profiteerfactor = 0
        hidefactor = 0


        If is_cunning Then
            hidefactor = 1
        End If

        base = game.Data.SFTypeObj(sfType).Weight
        chancefactor = 10
        ' The chance band shrinks as weight grows. Random.Next excludes its upper bound, so a
        ' weight of 3 gives 20 to 34. A weight of zero or below lands in the first band, and any
        ' weight above 640 gets a fixed 4 with no draw.
        Select Case base
            Case Is <= 2
                chancefactor = cr.Next(25, 50)
            Case Is <= 4
                chancefactor = cr.Next(20, 35)
            Case Is <= 7
                chancefactor = cr.Next(15, 25)
            Case Is <= 10
                chancefactor = cr.Next(10, 18)
            Case Is <= 20
                chancefactor = cr.Next(8, 16)
            Case Is <= 40
                chancefactor = cr.Next(6, 10)
            Case Is <= 80
                chancefactor = cr.Next(5, 8)
            Case Is <= 160
                chancefactor = cr.Next(5, 7)
            Case Is <= 320
                chancefactor = cr.Next(4, 7)
            Case Is <= 640
                chancefactor = cr.Next(4, 6)
            Case Else
                chancefactor = 4
        End Select
        sizefactor = chancefactor

        'increase chance for social species
        If is_social Then
            ' The trait multipliers stack in this order and each one rounds up. For example, a
            ' value of 10 with a social draw of 200 gives 20, and a later solitary draw of 50 then
            ' gives 10. The floor of 5 is applied only after all three multipliers.
            sizefactor = CInt(Math.Ceiling(sizefactor * cr.Next(150, 300) / 100.0))
        End If
        If is_grazer Then
            sizefactor = CInt(Math.Ceiling(sizefactor * cr.Next(200, 500) / 100.0))
        End If
        If is_solitary Then
            sizefactor = CInt(Math.Ceiling(sizefactor * cr.Next(30, 70) / 100.0))
        End If
        If sizefactor < 5 Then
            sizefactor = 5
        End If

        ' The result is 20 to 49, or 60 to 89 for migrators.
        lifespanfactor = cr.Next(20, 50)
        If is_migrator Then
            lifespanfactor = lifespanfactor + 40
        End If

        ' The base is 1 to 3. For a territorial type it is first raised to at least 2 and then
        ' increased by 2 to 4, giving 4 to 7.
        homeworldfactor = cr.Next(1, 4)
        If is_territorial Then
            If homeworldfactor < 2 Then
                homeworldfactor = 2
            End If
            homeworldfactor = homeworldfactor + cr.Next(2, 5)
        End If

        ' The base is 0, 10 or 20, and the 50% reset draw is made for every type. Crusaders add 20
        ' to 39, and with 50% chance another 20 to 39. For example, 20 + 30 + 35 = 85 is capped to
        ' 66.
        expansionfactor = cr.Next(0, 3) * 10
        If cr.Next(0, 100) < 50 Then
            expansionfactor = 0
        End If
        If is_crusader Then
            expansionfactor = expansionfactor + cr.Next(20, 40)
            If cr.Next(0, 100) < 50 Then
                expansionfactor = expansionfactor + cr.Next(20, 40)
            End If
        End If
        If expansionfactor > 66 Then
            expansionfactor = 66
        End If

        ' The predator traits take precedence. A type that is both ambusher and scavenger uses the
        ' first band, and the seek-resources base is then 66, 50 or 25.
        If is_ambusher Or is_chaser Or is_killer Then
            startvaluefactor = cr.Next(35, 70)
            maxvaluefactor = cr.Next(35, 70)
            seekresourcesfactor = 66
        ElseIf is_scavenger Or is_intimidator Or is_profiteer Or is_omnivore Then
            startvaluefactor = cr.Next(15, 40)
            maxvaluefactor = cr.Next(15, 40)
            seekresourcesfactor = 50
        Else
            startvaluefactor = cr.Next(5, 20)
            maxvaluefactor = cr.Next(5, 20)
            seekresourcesfactor = 25
        End If
        ' Bonuses are applied before the caps. Example: a killer with max 60 becomes 90, then
        ' agressor adds 50 to reach 140, which is capped to 100. Seek then becomes 66 + 50 + 33 =
        ' 149, because seek-resources has no cap.
        If is_killer Then
            maxvaluefactor = maxvaluefactor + 30
            startvaluefactor = startvaluefactor + 50
        End If
        If is_agressor Then
            maxvaluefactor = maxvaluefactor + 50
            seekresourcesfactor = seekresourcesfactor + 50
        End If
        If maxvaluefactor > 100 Then
            maxvaluefactor = 100
            seekresourcesfactor = seekresourcesfactor + 33
        End If
        If startvaluefactor > 100 Then
            startvaluefactor = 100
        End If
        ' Cunning also set hidefactor earlier. Here it turns on the effect and logic flags and
        ' adds 50 to seek-resources.
        If is_cunning Then
            effectamount = 1
            logicvalue = 1
            seekresourcesfactor = seekresourcesfactor + 50
        End If

        ' Status starts at 1 to 3, or 4 to 6 for reproducers. It is then scaled by raceSetting: a
        ' setting of 0 or below multiplies by 0.33, a setting of 1 to 10 multiplies by 0.66, and
        ' higher settings leave it unchanged. CInt rounds to nearest, so 3 * 0.33 gives 1 and 6 *
        ' 0.66 gives 4.
        status = 1
        status = status + cr.Next(0, 3)
        If is_reproducer Then
            status = 3
            status = status + cr.Next(1, 4)
        End If
        If raceSetting <= 0 Then
            status = CInt(status * 0.33)
        ElseIf raceSetting <= 10 Then
            status = CInt(status * 0.66)
        ElseIf raceSetting > 20 Then
        End If

        base = game.Data.SFTypeObj(sfType).Weight
        ' Heavier types lose status. Weight 3 to 5 loses 1 with 33% chance, 6 to 15 loses 1 plus
        ' another 1 with 66% chance, 16 to 30 loses 1, 31 to 70 loses 2, 71 to 120 loses 2 plus 1
        ' with 50% chance, and anything heavier loses 3. Draws happen only in some bands, so the
        ' generator's sequence depends on weight.
        If base > 2 Then
            If base <= 5 Then
                If cr.Next(0, 100) < 33 Then
                    status = status - 1
                End If
            ElseIf base <= 15 Then
                status = status - 1
                If cr.Next(0, 100) < 66 Then
                    status = status - 1
                End If
            ElseIf base <= 30 Then
                status = status - 1
            ElseIf base <= 70 Then
                status = status - 2
            ElseIf base <= 120 Then
                status = status - 2
                If cr.Next(0, 100) < 50 Then
                    status = status - 1
                End If
            Else
                status = status - 3
            End If
        End If
        ' After the penalties status is at least 1, and at least 2 for reproducers.
        If status < 1 Then
            status = 1
        End If
        If is_reproducer And status < 2 Then
            status = 2
        End If

        If is_ambusher Then
            ambushfactor = 1
        End If
        If is_profiteer Then
            profiteerfactor = 1
        End If

        ' Callers read these values by id, so the ids 0 to 12 and their meanings must stay paired
        ' as listed here.
        bstats.AddWeight(0, sizefactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(1, status, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(2, lifespanfactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(3, homeworldfactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(4, expansionfactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(5, startvaluefactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(6, effectamount, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(7, logicvalue, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(8, ambushfactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(9, maxvaluefactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(10, profiteerfactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(11, hidefactor, 0, 0, 0, 0, 0, True, False, False)
        bstats.AddWeight(12, seekresourcesfactor, 0, 0, 0, 0, 0, True, False, False)

        Return bstats

    End Function

    ''' <summary>
    ''' Processes zones for the regime whose turn it is. With dataId -1 it processes all of that
    ''' regime's zones, otherwise only the zone with that id. free = 0 is the regular pass and free
    ''' = 1 runs only the free-production step. gameSetup runs the start routines instead, and then
    ''' any hex with an owner qualifies. Nothing runs if the data library is absent.
    ''' </summary>
    Public Sub DoZoneEconomy(dataLib As String, dataId As Integer, free As Integer, gameSetup As Boolean)


        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub

        Dim i As Integer
        Dim width As Integer = game.Data.MapObj(0).MapWidth
        Dim height As Integer = game.Data.MapObj(0).MapHeight

        Dim heco_proto As New HelperEconomyData(game, dataLib)

        game.ProcessingObj.plogcounter = -1
        Dim targetRegime As Integer
        ' Regime-wide updates wrap only a full regular pass outside setup. regtype is read from
        ' the helper before any zone's Input has run.
        If free = 0 And gameSetup = False And dataId = -1 And heco_proto.regtype = 1 Then
            If game.Data.Turn = 2 Then
                targetRegime = targetRegime
            End If
            DoRegimeUpdatesBeforeZoneEconomy(dataLib)
        End If


        'xx all zones
        If gameSetup Then
            ' Setup and zone reordering happen before the zone list is read, so the loop sees the
            ' reordered list.
            GameSetupOverall()
            ZoneReOrder(False)
        End If

        ' The asset cache is switched off and emptied here and again after the loop, so entries
        ' built during this pass are not visible to later callers.
        cacheAssetPresUsage = False
        cacheAssetPresList = New SimpleStringList

        Dim targetRegimeDiplo As Integer
        Dim targetRegIdDiplo As Integer

        Dim f As Integer
        Dim g As Integer
        Dim xcoord As Integer
        Dim ycoord As Integer

        Dim sort As New SimpleList
        ' Length and Counter are used as last indexes, so both loops include them. A zone whose
        ' column 6 value is positive and whose regime-list column 12 lookup on that value is
        ' positive gets weight 10, and every other zone gets 1. After ReverseSort, the weight-10
        ' zones are processed first.
        For f = 0 To game.Data.StringListObj(heco_proto.slotZones).Length
            targetRegime = Val(game.Data.StringListObj(heco_proto.slotZones).Data(f, 0))

            targetRegIdDiplo = Val(game.Data.StringListObj(heco_proto.slotZones).Data(f, 6))
            targetRegimeDiplo = Val(game.Data.StringListObj(heco_proto.slotRegimes).GetData(12, targetRegIdDiplo, 0))

            If targetRegimeDiplo > 0 And targetRegIdDiplo > 0 Then
                sort.Add(f, 10, 0, 0, 0, 0, 0, True, False)
            Else
                sort.Add(f, 1, 0, 0, 0, 0, 0, True, False)
            End If

        Next

        sort.ReverseSort()

        For g = 0 To sort.Counter
            f = sort.Id(g)

            heco_proto.zoneId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(f, 0))
            heco_proto.zoneName = game.Data.StringListObj(heco_proto.slotZones).Data(f, 7)
            heco_proto.locId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(f, 6))

            ' The current regime starts as the zone's stored original regime and is replaced by
            ' the live hex owner once the zone is selected.
            heco_proto.origRegimeId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(f, 8))
            heco_proto.origRegimeNr = -1
            If heco_proto.origRegimeId > 0 Then
                heco_proto.origRegimeNr = game.HandyFunctionsObj.GetRegimeByID(heco_proto.origRegimeId)
            End If

            heco_proto.locNr = -1
            If heco_proto.locId > 0 Then
                heco_proto.locNr = game.HandyFunctionsObj.GetLocationByID(heco_proto.locId)
            End If

            heco_proto.currentRegimeId = heco_proto.origRegimeId
            heco_proto.currentRegimeNr = heco_proto.origRegimeNr

            'LIVE TIME STATS
            heco_proto.locNr = game.HandyFunctionsObj.GetLocationByID(heco_proto.locId)
            ' Without a location, the zone's own coordinates are read from columns 10 and 11 of
            ' the row keyed by its zone id.
            If heco_proto.locNr > -1 Then
                xcoord = game.Data.LocObj(heco_proto.locNr).X
                ycoord = game.Data.LocObj(heco_proto.locNr).Y
            Else
                xcoord = Val(game.Data.StringListObj(heco_proto.slotZones).GetData(0, heco_proto.zoneId, 10))
                ycoord = Val(game.Data.StringListObj(heco_proto.slotZones).GetData(0, heco_proto.zoneId, 11))
            End If

            ' Ownership comes from the map hex, not from the zone list, so a captured zone follows
            ' its new owner.
            heco_proto.reg = game.Data.MapObj(0).HexObj(xcoord, ycoord).Regime
            If heco_proto.reg = 2 Then
                targetRegime = targetRegime
            End If
            ' A zone is selected if its id equals dataId. With dataId -1 it is also selected if
            ' the hex owner is the regime whose turn it is, or, during setup, if the hex has any
            ' owner. Unowned hexes, with owner -1, are skipped unless the zone is named
            ' explicitly.
            If heco_proto.zoneId = dataId Or (dataId = -1 And ((heco_proto.reg = game.Data.Turn And heco_proto.reg > -1) Or (gameSetup And heco_proto.reg > -1))) Then

                heco_proto.regid = -1
                If heco_proto.reg > -1 Then heco_proto.regid = game.Data.RegimeObj(heco_proto.reg).id

                If heco_proto.reg = 1 Then
                    i = i
                End If

                ' The live owner is set before Input, so the loaded data and every phase routine
                ' see the current regime.
                heco_proto.currentRegimeNr = heco_proto.reg
                heco_proto.currentRegimeId = heco_proto.regid

                ' Input(-1) loads the zone into the helper, the phase routines change it in
                ' memory, and Output(-1) below writes it back. Phase calls must stay between these
                ' two calls.
                heco_proto.Input(-1)


                If gameSetup Then

                    If heco_proto.regtype = 1 Then
                        GameStart_SHQ(heco_proto, dataLib)
                        ZoneEconomy_Militia_and_Minors(heco_proto, dataLib, -1, -1, -1, -1, -1, "")
                    End If
                    If heco_proto.regtype = 2 Then
                        GameStart_SHQ(heco_proto, dataLib)
                        ZoneEconomy_Militia_and_Minors(heco_proto, dataLib, -1, -1, -1, -1, -1, "")
                    End If

                Else

                    ' A regular regtype 1 pass runs free production, then the private economy, the
                    ' public economy, and militia and minors, in that order.
                    If heco_proto.regtype = 1 Then
                        If free = 0 Then
                            If heco_proto.reg = 5 Then
                                targetRegime = targetRegime
                            End If
                            ZoneEconomy_FreeProduction(heco_proto, dataLib, 0)
                            ZoneEconomy_PrivateEconomy(heco_proto, dataLib)
                            ZoneEconomy_PublicEconomy(heco_proto, dataLib)
                            ZoneEconomy_Militia_and_Minors(heco_proto, dataLib, -1, -1, -1, -1, -1, "")

                        End If
                        If free = 1 Then
                            ' The free pass seeds the worker and population points, and food
                            ' consumed, from current counts before free production runs with flag
                            ' 1.
                            heco_proto.workerPoints = heco_proto.worker
                            heco_proto.popPoints = heco_proto.pop
                            heco_proto.foodConsumed = heco_proto.worker

                            ZoneEconomy_FreeProduction(heco_proto, dataLib, 1)

                        End If
                    End If

                    ' Regtypes 2 and 3 get the private economy plus militia and minors, and only
                    ' regtype 2 also gets pirate operations. Any other regtype passes through
                    ' Input and Output with no phase work.
                    If heco_proto.regtype = 2 Or heco_proto.regtype = 3 Then

                        ZoneEconomy_PrivateEconomy(heco_proto, dataLib)
                        ZoneEconomy_Militia_and_Minors(heco_proto, dataLib, -1, -1, -1, -1, -1, "")
                        If heco_proto.regtype = 2 Then
                            Pirate_Operations(heco_proto, dataLib)
                        End If
                    End If

                    If heco_proto.regtype = 4 Then

                    End If

                    If free = 0 And heco_proto.locNr > -1 Then
                        ' Food consumed is logged on the zone's location only in a regular pass
                        ' and only when a location exists.
                        game.Data.LocObj(heco_proto.locNr).AddLog(103, 7, 0, heco_proto.foodConsumed)
                    End If

                End If
                heco_proto.Output(-1)
            End If
        Next


        cacheAssetPresUsage = False
        cacheAssetPresList = New SimpleStringList


        If free = 0 And gameSetup = False And dataId = -1 And heco_proto.regtype = 1 Then
            DoRegimeUpdatesAfterZoneEconomy(dataLib)
        End If

        ' After a free pass, if the current regime's column 1 value in the regime list equals 1,
        ' the unit upkeep check runs and then the logs of that regime's units are cleared.
        If free = 1 Then
            targetRegime = Val(game.Data.StringListObj(heco_proto.slotRegimes).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 1))
            If targetRegime = 1 Then
                ExecMakeUnitUpkeepCheck(dataLib, 0, 0, 0, "")
                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                        game.Data.UnitObj(i).ClearLogs()
                    End If
                Next
            End If


        End If

        'remove zonekey based freefolk cohorts
        Helper_ZoneKeyToFreeFolk(-1)

    End Sub

    ''' <summary>
    ''' Runs the early phase in two parts. First, each selected zone of the current turn's regime
    ''' goes through Input, the early economy steps and Output. Then every hex is scanned for perks
    ''' that raise zone values.
    ''' </summary>
    Public Sub DoZoneEconomyEarly(dataLib As String, dataId As Integer)


        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub

        Dim width As Integer = game.Data.MapObj(0).MapWidth
        Dim height As Integer = game.Data.MapObj(0).MapHeight

        Dim oldvalue As Integer

        If game.Data.Turn = 15 Then
            oldvalue = oldvalue
        End If

        Dim heco_proto As New HelperEconomyData(game, dataLib)

        'zones

        Dim targetRegime As Integer
        Dim xcoord As Integer
        Dim ycoord As Integer


        'xx all zones


        For ii = 0 To game.Data.StringListObj(heco_proto.slotZones).Length
            heco_proto.zoneId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(ii, 0))
            heco_proto.zoneName = game.Data.StringListObj(heco_proto.slotZones).Data(ii, 7)
            heco_proto.locId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(ii, 6))

            heco_proto.origRegimeId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(ii, 8))
            heco_proto.origRegimeNr = -1
            If heco_proto.origRegimeId > 0 Then
                heco_proto.origRegimeNr = game.HandyFunctionsObj.GetRegimeByID(heco_proto.origRegimeId)
            End If

            heco_proto.locNr = -1
            If heco_proto.locId > 0 Then
                heco_proto.locNr = game.HandyFunctionsObj.GetLocationByID(heco_proto.locId)
            End If

            heco_proto.currentRegimeId = heco_proto.origRegimeId
            heco_proto.currentRegimeNr = heco_proto.origRegimeNr

            'LIVE TIME STATS
            heco_proto.locNr = game.HandyFunctionsObj.GetLocationByID(heco_proto.locId)
            If heco_proto.locNr > -1 Then
                xcoord = game.Data.LocObj(heco_proto.locNr).X
                ycoord = game.Data.LocObj(heco_proto.locNr).Y
            Else
                xcoord = Val(game.Data.StringListObj(heco_proto.slotZones).GetData(0, heco_proto.zoneId, 10))
                ycoord = Val(game.Data.StringListObj(heco_proto.slotZones).GetData(0, heco_proto.zoneId, 11))
            End If

            heco_proto.reg = game.Data.MapObj(0).HexObj(xcoord, ycoord).Regime
            ' Selection matches DoZoneEconomy without the setup case: the zone with this id, or,
            ' with dataId -1, the zones whose hex belongs to the current turn's regime.
            If heco_proto.zoneId = dataId Or (dataId = -1 And ((heco_proto.reg = game.Data.Turn And heco_proto.reg > -1))) Then

                heco_proto.regid = -1
                If heco_proto.reg > -1 Then heco_proto.regid = game.Data.RegimeObj(heco_proto.reg).id

                If heco_proto.reg = 1 Then
                    targetRegime = targetRegime
                End If

                heco_proto.currentRegimeNr = heco_proto.reg
                heco_proto.currentRegimeId = heco_proto.regid

                heco_proto.Input(-1)


                ' Regtype 1 runs the public early step before the private one. Regtypes 2 and
                ' higher run only the private step, and regtypes of 0 or below run neither.
                If heco_proto.regtype = 1 Then
                    ZoneEconomy_EarlyPublicEconomy(heco_proto, dataLib)
                    ZoneEconomy_EarlyPrivateEconomy(heco_proto, dataLib)

                End If

                If heco_proto.regtype >= 2 Then
                    ZoneEconomy_EarlyPrivateEconomy(heco_proto, dataLib)

                End If

                heco_proto.Output(-1)

            End If

        Next

        Dim sflist_heroattack As Integer

        Dim sflist_filterattacks_id As Integer
        Dim sflist_errormsg_id As Integer
        Dim heroattacktable_id As Integer

        Dim perk_id As Integer
        Dim zones_id As Integer
        Dim perk_hero As Integer


        Dim heroattack_name As String

        Dim perk_logic As String
        Dim logicvalue As Integer
        Dim newvalue As Integer
        Dim maxvaluefactor As Integer
        Dim zone_hex As Integer
        Dim perkName As String

        Dim homeworldfactor As Integer

        ' These are the perk table, a list that passes the zone id into logic evaluation, the list
        ' the logic is checked against, and the table of per-zone values changed by perks.
        sflist_filterattacks_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 381, 0, 0))

        sflist_errormsg_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        sflist_heroattack = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        heroattacktable_id = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 160, 0, 0))


        perk_id = game.Data.FindLibVar("perk", dataLib)
        zones_id = game.Data.FindLibVar("zones", dataLib)

        ' Both bounds are inclusive. A hex is used only if it has a perk, belongs to the current
        ' turn's regime and carries a zone value.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                perk_hero = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(perk_id)

                If perk_hero > 0 Then
                    If game.Data.MapObj(0).HexObj(i, j).Regime = game.Data.Turn Then
                        zone_hex = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(zones_id)

                        If zone_hex > 0 Then
                            ' The perk row supplies the name (column 1), the mode (column 2), the
                            ' name of the target value (column 3), an optional cap (column 4) and
                            ' a logic string (column 5).
                            perkName = game.Data.StringListObj(sflist_filterattacks_id).GetData(0, perk_hero, 1)
                            homeworldfactor = Val(game.Data.StringListObj(sflist_filterattacks_id).GetData(0, perk_hero, 2))
                            heroattack_name = game.Data.StringListObj(sflist_filterattacks_id).GetData(0, perk_hero, 3)
                            maxvaluefactor = Val(game.Data.StringListObj(sflist_filterattacks_id).GetData(0, perk_hero, 4))
                            perk_logic = game.Data.StringListObj(sflist_filterattacks_id).GetData(0, perk_hero, 5)

                            logicvalue = 0

                            ' The zone id is written under "ZONEID" into the list passed to
                            ' CheckLogicStringStart, and the amount comes from that evaluation. An
                            ' empty logic string leaves the amount at 0.
                            If perk_logic.Length > 0 Then
                                game.Data.StringListObj(sflist_errormsg_id).SetData(0, "ZONEID", 1, zone_hex, True)

                                logicvalue = CheckLogicStringStart(game.Data.StringListObj(sflist_heroattack).ID, game.Data.StringListObj(sflist_errormsg_id).ID, perk_logic, 0, Nothing)
                            End If


                            ' Mode 1 adds the amount to the zone's stored value and caps it when
                            ' the cap is positive. The new value is stored only if it grows.
                            ' Example: an old value of 8 plus 3 with cap 10 gives 10, which is
                            ' written. An old value of 12 with cap 10 gives 10, which is not
                            ' written.
                            If homeworldfactor = 1 Then
                                oldvalue = Val(game.Data.StringListObj(heroattacktable_id).GetData2(0, zone_hex, 1, heroattack_name, 2))
                                If game.Data.Turn = 2 Then
                                    newvalue = newvalue
                                End If
                                newvalue = oldvalue + logicvalue

                                If maxvaluefactor > 0 Then
                                    newvalue = Math.Min(maxvaluefactor, newvalue)
                                End If

                                If newvalue > oldvalue Then
                                    game.Data.StringListObj(heroattacktable_id).SetData2(0, zone_hex, 1, heroattack_name, 2, newvalue, True)
                                End If
                                ' The log shows the raw amount, even when the cap reduced or
                                ' blocked the change, and it is written even when the amount is 0.
                                If heroattack_name.ToLower = "pophapiness" Then
                                    Helper_ZoneLog(zone_hex, "Population Happiness increased with +" & logicvalue.ToString & " due to Hex Perk '" & perkName & "'.", LogType.PrivateEconomy, LogType.PopHapinessChange, -1, 0)

                                End If
                                If heroattack_name.ToLower = "pop" Then
                                    ' The population message appends "00" to the amount, so an
                                    ' amount of 3 is shown as "+300".
                                    Helper_ZoneLog(zone_hex, "Population increased with +" & logicvalue.ToString & "00 due to Hex Perk '" & perkName & "'.", LogType.PrivateEconomy, LogType.PopChange, -1, 0)

                                End If

                            ElseIf homeworldfactor = 2 Then

                            ElseIf homeworldfactor = 3 Then

                            ElseIf homeworldfactor = 4 Then

                            ElseIf homeworldfactor = 5 Then


                            End If
                        End If

                    End If
                End If
            Next
        Next

        Return

    End Sub

    ''' <summary>
    ''' Applies exposure effects to each selected zone and logs its private credit balance. The
    ''' selection rule is the same as the early pass.
    ''' </summary>
    Public Sub DoZoneEconomyLate(dataLib As String, dataId As Integer)
        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub

        Dim targetRegime As Integer
        Dim width As Integer = game.Data.MapObj(0).MapWidth
        Dim height As Integer = game.Data.MapObj(0).MapHeight

        Dim targetRegIdDiplo As Integer
        If game.Data.Turn = 15 Then
            targetRegIdDiplo = targetRegIdDiplo
        End If

        Dim heco_proto As New HelperEconomyData(game, dataLib)

        'zones
        Dim xcoord As Integer
        Dim ycoord As Integer

        'xx all zones
        For ii = 0 To game.Data.StringListObj(heco_proto.slotZones).Length
            heco_proto.zoneId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(ii, 0))
            heco_proto.zoneName = game.Data.StringListObj(heco_proto.slotZones).Data(ii, 7)
            heco_proto.locId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(ii, 6))

            heco_proto.origRegimeId = Val(game.Data.StringListObj(heco_proto.slotZones).Data(ii, 8))
            heco_proto.origRegimeNr = -1
            If heco_proto.origRegimeId > 0 Then
                heco_proto.origRegimeNr = game.HandyFunctionsObj.GetRegimeByID(heco_proto.origRegimeId)
            End If

            heco_proto.locNr = -1
            If heco_proto.locId > 0 Then
                heco_proto.locNr = game.HandyFunctionsObj.GetLocationByID(heco_proto.locId)
            End If

            heco_proto.currentRegimeId = heco_proto.origRegimeId
            heco_proto.currentRegimeNr = heco_proto.origRegimeNr

            'LIVE TIME STATS
            heco_proto.locNr = game.HandyFunctionsObj.GetLocationByID(heco_proto.locId)
            If heco_proto.locNr > -1 Then
                xcoord = game.Data.LocObj(heco_proto.locNr).X
                ycoord = game.Data.LocObj(heco_proto.locNr).Y
            Else
                xcoord = Val(game.Data.StringListObj(heco_proto.slotZones).GetData(0, heco_proto.zoneId, 10))
                ycoord = Val(game.Data.StringListObj(heco_proto.slotZones).GetData(0, heco_proto.zoneId, 11))
            End If

            heco_proto.reg = game.Data.MapObj(0).HexObj(xcoord, ycoord).Regime
            If heco_proto.zoneId = dataId Or (dataId = -1 And ((heco_proto.reg = game.Data.Turn And heco_proto.reg > -1))) Then

                heco_proto.regid = -1
                If heco_proto.reg > -1 Then heco_proto.regid = game.Data.RegimeObj(heco_proto.reg).id

                If heco_proto.reg = 1 Then
                    targetRegime = targetRegime
                End If

                heco_proto.currentRegimeNr = heco_proto.reg
                heco_proto.currentRegimeId = heco_proto.regid

                heco_proto.Input(-1)


                ' Both branches make the same call, so every regtype of 1 or higher gets exposure
                ' effects and regtypes of 0 or below get none.
                If heco_proto.regtype = 1 Then
                    ZoneEconomy_ExposureEffects(heco_proto, dataLib, -1, -1, -1, 0)

                ElseIf heco_proto.regtype >= 2 Then
                    ZoneEconomy_ExposureEffects(heco_proto, dataLib, -1, -1, -1, 0)

                End If

                ' The balance is logged after exposure effects and before Output, so it shows the
                ' amount after those effects.
                Helper_ZoneLog(heco_proto.zoneId, "Private Credits accounts stand at: " & heco_proto.popCredits.ToString & " Cr.", LogType.PrivateEconomy, -1, 0)


                heco_proto.Output(-1)


            End If
        Next

        Return

    End Sub

End Class
