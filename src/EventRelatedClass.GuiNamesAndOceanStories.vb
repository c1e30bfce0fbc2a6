' Builds text for the GUI and for per-turn story messages out of string-list tables kept in the
' game data. Two helpers pick the zone name and owner name shown for a hex, choosing from recon,
' event-based "recon" values, fog-of-war and shroud whether the live value, a remembered value,
' "None" or "Unknown" is shown. A text helper swaps bracketed option groups for generated keys and
' writes the options as rows into a literals list. RunHardcodedComplexStories is the per-turn
' entry point that runs the epoch, ocean, arachnid and law scripts in a fixed order. The ocean
' script asks OceanStories_CanRegSee which trade-house zones the current regime may know of before
' it posts a report.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns the zone label for hex (x, y) as the current turn's regime should see it. The name
    ''' comes from column 7 of the zones list, in the row for the hex's zone number. It is only used
    ''' when the zone is currently observable and the shroud memory does not hide it. Unobservable
    ''' hexes fall back on the last landscape this regime remembers: sea gives "None", anything else
    ''' or nothing remembered gives "Unknown".
    ''' </summary>
    Public Function Helper_GetZoneNameForGuiDisplay(ByVal x As Integer, ByVal y As Integer) As String
        Dim result As String
        Dim ownerId As Integer
        Dim playerOfficialId As Integer

        Dim zonesListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) 'SE_Data
        Dim seRegimeDetailStrlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0)) 'SE_Data
        Dim seCustomPermanentValuesStrlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 288, 0, 0))

        Dim lastLandId As Integer
        Dim mapZoneText As String
        Dim landId As Integer
        Dim weightOfEventBasedFow As Integer = -1
        Dim previousOwnerId As Integer

        ' Zone number comes from the hex's "Zones" library variable in SE_Data; 0 or less means
        ' the hex is in no zone, and the later branches rely on that.
        landId = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(game.Data.FindLibVar("Zones", "SE_Data"))
        previousOwnerId = game.Data.MapObj(0).HexObj(x, y).Regime

        ' Regime -1 marks an unowned hex, so playerOfficialId keeps its default 0 and the name
        ' branches below that test it are skipped.
        If previousOwnerId > -1 Then
            ownerId = game.Data.RegimeObj(previousOwnerId).id
            ' Val turns a missing or non-numeric entry into 0, so an owner with no detail row
            ' behaves like an unowned hex here.
            playerOfficialId = CInt(Val(game.Data.StringListObj(seRegimeDetailStrlId).GetData(0, ownerId, 1)))
        End If

        ' Starting the weight at -1 and reading it only for a real zone means hexes outside zones
        ' can never pass on event-based recon.
        If landId > 0 Then
            ' The "recon" value is read for the pair of the current turn's regime id and this
            ' zone; any positive value lets the regime see the zone as if it had recon there.
            weightOfEventBasedFow = CInt((Val(game.Data.StringListObj(seCustomPermanentValuesStrlId).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, landId, 2, "recon", 3))))
        End If

        mapZoneText = game.Data.StringListObj(zonesListId).GetData(0, landId, 7)
        ' Example: shroud on, MaxRecon 0, stored recon value 2, zone 5 takes this branch; the same
        ' hex with recon value 0 falls through to the memory branch instead.
        If (weightOfEventBasedFow > 0 Or game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 Or Not game.Data.ShrowdOn) And landId > 0 Then
            ' mapZoneText is copied into result only when the owner's detail value is 1 through 4.
            If playerOfficialId = 1 Then
                result = mapZoneText
            End If
            If playerOfficialId = 2 Or playerOfficialId = 3 Or playerOfficialId = 4 Then
                result = mapZoneText
            End If
            ' get_LastLT gives the landscape the given regime last saw on this hex, -1 if never.
            ' With the shroud on, a hex never seen is reported as "Unknown" even when recon covers
            ' it.
            lastLandId = game.Data.MapObj(0).HexObj(x, y).get_LastLT(game.Data.Turn)
            If lastLandId = -1 And game.Data.ShrowdOn Then
                result = "Unknown"
            End If

        ElseIf game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 And landId < 1 Then
            result = "None"
        Else
            ' Not observable: fall back on the remembered landscape, so known sea reads "None" and
            ' known or unseen land reads "Unknown".
            lastLandId = game.Data.MapObj(0).HexObj(x, y).get_LastLT(game.Data.Turn)
            If lastLandId > -1 Then
                If game.Data.LandscapeTypeObj(lastLandId).IsSea Then
                    result = "None"
                Else
                    result = "Unknown"
                End If
            Else
                result = "Unknown"
            End If
        End If


        Return result
    End Function

    ''' <summary>
    ''' Returns the owning regime's name for hex (x, y) as the current turn's regime should see it.
    ''' The live owner is used when the hex is owned and observed, or when FOW or shroud is off.
    ''' Otherwise the owner this regime last recorded for the hex is used. Without such a memory it
    ''' falls back to "None" for remembered sea and "Unknown" for everything else.
    ''' </summary>
    Public Function Helper_GetOwnerNameForGuiDisplay(ByVal x As Integer, ByVal y As Integer) As String
        Dim result As String = ""
        Dim ownerId As Integer
        Dim playerOfficialId As Integer

        Dim zonesListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0)) 'SE_Data
        Dim seRegimeDetailStrlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0)) 'SE_Data
        Dim seRegimeCustomValuesId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0)) 'SE_Data
        Dim seCustomPermanentValuesStrlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 288, 0, 0))


        Dim lastRegId As Integer
        Dim hexRegId As Integer
        Dim weightOfEventBasedFow As Integer = -1
        hexRegId = game.Data.MapObj(0).HexObj(x, y).Regime


        Dim lastLandId As Integer
        Dim landId As Integer
        landId = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(game.Data.FindLibVar("Zones", "SE_Data"))

        ' Event-based recon is only read for owned hexes inside a zone; in every other case the
        ' weight stays at -1.
        If hexRegId > -1 Then
            ownerId = game.Data.RegimeObj(hexRegId).id
            playerOfficialId = CInt(Val(game.Data.StringListObj(seRegimeDetailStrlId).GetData(0, ownerId, 1)))
            If hexRegId <> game.Data.Turn Then
            End If

            If landId > 0 Then
                weightOfEventBasedFow = CInt((Val(game.Data.StringListObj(seCustomPermanentValuesStrlId).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, landId, 2, "recon", 3))))
            End If
        End If

        Dim fowResult As Boolean
        fowResult = False
        ' The empty branch keeps the live owner. Any other case, including an observed but unowned
        ' hex, tries the remembered owner instead.
        If (game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 Or weightOfEventBasedFow > 0 Or Not game.Data.FOWOn Or Not game.Data.ShrowdOn) And hexRegId > -1 Then
        Else
            ' get_LastReg returns a regime index, -1 if the current regime recorded none. On a
            ' hit, hexRegId is replaced, so the name shown is the remembered owner even if
            ' ownership has since changed.
            lastRegId = game.Data.MapObj(0).HexObj(x, y).get_LastReg(game.Data.Turn)
            If lastRegId > -1 Then
                fowResult = True
                hexRegId = game.Data.MapObj(0).HexObj(x, y).get_LastReg(game.Data.Turn)
                ownerId = game.Data.RegimeObj(hexRegId).id
                playerOfficialId = CInt(Val(game.Data.StringListObj(seRegimeDetailStrlId).GetData(0, ownerId, 1)))
            End If


        End If

        ' fowResult is only set together with a non-negative hexRegId, so a remembered owner
        ' always passes this test and its name is returned.
        If (fowResult Or game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 Or weightOfEventBasedFow > 0 Or Not game.Data.FOWOn Or Not game.Data.ShrowdOn) And hexRegId > -1 Then
            result = game.Data.RegimeObj(hexRegId).Name
        Else
            ' Same sea/land fallback as the zone helper, so both labels stay consistent for hidden
            ' hexes.
            lastLandId = game.Data.MapObj(0).HexObj(x, y).get_LastLT(game.Data.Turn)
            If lastLandId > -1 Then
                If game.Data.LandscapeTypeObj(lastLandId).IsSea Then
                    result = "None"
                Else
                    result = "Unknown"
                End If

            Else
                result = "Unknown"
            End If
        End If


        Return result
    End Function

    ''' <summary>
    ''' Replaces each "[a|b|c]" group in texty with "&lt;AUTOstrlId_n&gt;" and adds one row per
    ''' option to the literals list under that key. An option may begin with "{...}". If the braces
    ''' hold &lt;, &gt; or =, they are stored as a weight condition; otherwise they are stored as
    ''' the option's key. The text after the braces is the option name. Rows pass the key, weight,
    ''' randomizeMode (or "1" when it is 0 or less), name and option key in that argument order.
    ''' </summary>
    Public Function Helper_LookupCreation(texty As String, strlId As Integer, lineNr As Integer, creationNr As Integer, Optional ByVal randomizeMode As Integer = 0) As String
        Dim i As Integer
        Dim formula As String
        Dim varsList As String
        Dim varsNr As Integer
        Dim wasUpdated As Boolean = True
        Dim starting As String
        Dim creationNewKey As String
        Dim literalsStrlId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 266, 0, 0))

        Dim singleLibName As String
        Dim singleLibText As String
        Dim singleLibWeight As String
        Dim singleLibKey As String


        Dim libVarCounter As Integer
        ' Keys are numbered lineNr*10000 + creationNr*100 + group count, starting at +1. Example:
        ' lineNr 3, creationNr 2, strlId 45 gives "AUTO45_30201" for the first group and
        ' "AUTO45_30202" for the second. Keys stay distinct across calls only while each call has
        ' fewer than 100 groups and creationNr stays below 100.
        libVarCounter = lineNr * 10000 + creationNr * 100

        Dim leftPosition As Integer
        Dim rightPosition As Integer

        starting = "AUTO" & strlId.ToString & "_"


        ' Each pass handles the first "[" and the next "]" after it, then rescans from the start
        ' of the rewritten text. The loop ends once the first "[" has no closing "]" after it.
        Do While wasUpdated
            wasUpdated = False

            leftPosition = InStr(texty, "[", CompareMethod.Binary)
            rightPosition = 0

            If leftPosition > 0 Then
                rightPosition = InStr(leftPosition, texty, "]", CompareMethod.Binary)
            End If


            If leftPosition > 0 And rightPosition > 0 And rightPosition > leftPosition Then
                formula = Mid(texty, leftPosition, rightPosition - leftPosition + 1)
                varsList = Mid(texty, leftPosition + 1, rightPosition - leftPosition - 1)

                ' RemoveEmptyEntries drops blank options, so "[a||b]" yields two rows, a and b.
                Dim varsArray() As String = varsList.Split({"|"c}, System.StringSplitOptions.RemoveEmptyEntries)
                varsNr = varsArray.Length

                If varsNr > 0 Then
                    libVarCounter = libVarCounter + 1
                    creationNewKey = starting & libVarCounter.ToString
                    For i = 1 To varsNr
                        singleLibText = varsArray(i - 1)

                        singleLibKey = ""
                        singleLibName = singleLibText
                        singleLibWeight = ""

                        leftPosition = InStr(singleLibText, "{", CompareMethod.Binary)
                        rightPosition = 0

                        If leftPosition > 0 Then
                            rightPosition = InStr(leftPosition, singleLibText, "}", CompareMethod.Binary)
                        End If

                        If leftPosition > 0 And rightPosition > 0 And rightPosition > leftPosition Then

                            singleLibKey = Mid(singleLibText, leftPosition + 1, rightPosition - leftPosition - 1)
                            singleLibName = Mid(singleLibText, rightPosition + 1)

                            ' Example: "{x>3}Storm" stores weight "x>3" with name "Storm";
                            ' "{k1}Storm" stores key "k1" with no weight.
                            If InStr(singleLibKey, "<", CompareMethod.Binary) > 0 Or InStr(singleLibKey, ">", CompareMethod.Binary) > 0 Or InStr(singleLibKey, "=", CompareMethod.Binary) > 0 Then

                                singleLibWeight = singleLibKey
                                singleLibKey = ""
                            End If


                        End If
                        If randomizeMode > 0 Then
                            game.Data.StringListObj(literalsStrlId).AddRowWithData(creationNewKey, "", "", singleLibWeight, randomizeMode.ToString, singleLibName, singleLibKey, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            game.Data.StringListObj(literalsStrlId).AddRowWithData(creationNewKey, "", "", singleLibWeight, "1", singleLibName, singleLibKey, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    Next i
                End If


                ' String.Replace swaps every identical copy of this group at once, so repeated
                ' identical groups share one key and one set of rows.
                texty = texty.Replace(formula, "<" & creationNewKey & ">")
                wasUpdated = True
            End If

        Loop


        Return texty
    End Function

    ''' <summary>
    ''' Per-turn entry point. Epochs run first, then ocean stories. The arachnid script runs only
    ''' when the Designer value parses to 209 or more. Laws run last and only when politics is
    ''' enabled, with startedByComplexy passed as False.
    ''' </summary>
    Public Sub RunHardcodedComplexStories()

        Dim startedByComplexy As Boolean = False
        RunHardcodedComplexStories_Epochs()

        RunHardcodedOceanStories()

        If CInt(Val(game.Data.Designer)) >= 209 Then
            RunHardcodedScript_ArachnidVidcoms()
        End If

        If Helper_PolticsEnabled() Then
            republicaObj.RunHardcodedLaws(startedByComplexy)
        End If
    End Sub


    ''' <summary>
    ''' Returns the zones, or trade-house ids when the last flag is set, that regime id regId may
    ''' know of for trade house tradeId. A tradeId of -1 covers every trade house and a regId of -1
    ''' covers every regime. It returns Nothing when the navy is disabled, so callers must check
    ''' that first. The result is built with AddWeight, one entry per qualifying zone.
    ''' </summary>
    Public Function OceanStories_CanRegSee(ByVal regId As Integer, ByVal tradeId As Integer, Optional ByVal alwaysVisible As Boolean = False, Optional ByVal returnTradeHouseIdInsteadOfZoneId As Boolean = False) As SimpleList

        Dim i As Integer
        Dim SeZoneTradeHouseType As Integer
        Dim ii As Integer
        Dim libId As Integer
        Dim modnameSE As String
        Dim zoneNewId As Integer
        Dim tradeResultList As SimpleList
        Dim SeZoneOwnerId As Integer
        Dim canRegSeeAll As Boolean
        Dim RegNr As Integer
        Dim resultList As SimpleList
        Dim x As Integer
        Dim y As Integer
        Dim seZoneTradeHouseLib As Integer
        Dim seZoneNr As Integer
        Dim seZoneTradeIdNr As Integer
        Dim SeZonesLibId As Integer
        Dim ZonesLibId As Integer
        Dim ThroneLibId As Integer
        Dim DetectLibId As Integer
        Dim TradeHouseBlock As Integer


        Dim navyEnabled As Boolean = False
        If Helper_NavyEnabled() Then
            navyEnabled = True
        End If

        If Not navyEnabled Then
            Return Nothing
        End If

        modnameSE = "SE_Data"
        resultList = New SimpleList


        SeZonesLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        seZoneTradeIdNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))

        ThroneLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        TradeHouseBlock = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        ZonesLibId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(modnameSE, 123, 0, 0)) 'SE_Data

        ' regId is a regime id; GetRegimeByID maps it to the array index that get_LastLT needs, -1
        ' when no such regime exists.
        RegNr = game.HandyFunctionsObj.GetRegimeByID(regId)


        canRegSeeAll = False
        ' With the shroud off every regime counts as seeing everything, so both map scans are
        ' skipped.
        If Not game.Data.ShrowdOn Then
            canRegSeeAll = True
        End If


        DetectLibId = DrawMod.TGame.Data.FindLibVar("Zones", modnameSE)

        ' For one trade house, a single remembered sea hex belonging to any of its zones makes the
        ' whole house visible. This sets canRegSeeAll, which the final loop uses to accept every
        ' zone.
        If RegNr > -1 And tradeId > -1 And Not canRegSeeAll Then
            'check if reg can see one sea zone of tradehouse
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    If game.HandyFunctionsObj.IsHexSea(x, y, 0) Then

                        seZoneNr = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(DetectLibId)
                        seZoneTradeHouseLib = CInt(Val(game.Data.StringListObj(seZoneTradeIdNr).GetData(0, seZoneNr, 1)))

                        If seZoneTradeHouseLib = tradeId Then
                            'this is a zone of our trade house
                            If game.Data.MapObj(0).HexObj(x, y).get_LastLT(RegNr) > -1 Then
                                'the regime has it defined
                                canRegSeeAll = True
                                ' Exit For only leaves the y loop; the check after Next y leaves
                                ' the x loop too.
                                Exit For
                            End If
                        End If
                    End If
                Next y
                If canRegSeeAll Then Exit For
            Next x
        End If

        ' For all trade houses, each sea hex the regime remembers is added directly, but only when
        ' its trade house row has 1 in column 2.
        If RegNr > -1 And tradeId = -1 And Not canRegSeeAll Then
            'all access
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    If game.HandyFunctionsObj.IsHexSea(x, y, 0) Then

                        seZoneNr = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(DetectLibId)
                        seZoneTradeHouseLib = CInt(Val(game.Data.StringListObj(seZoneTradeIdNr).GetData(0, seZoneNr, 1)))

                        If seZoneTradeHouseLib > 0 Then
                            If CInt(Val(game.Data.StringListObj(SeZonesLibId).GetData(0, seZoneTradeHouseLib, 2))) = 1 Then

                                If game.Data.MapObj(0).HexObj(x, y).get_LastLT(RegNr) > -1 Then
                                    'the regime has seen it
                                    If returnTradeHouseIdInsteadOfZoneId Then
                                        resultList.AddWeight(seZoneTradeHouseLib, 1, 0, 0, 0, 0, 0, True, False, False)
                                    Else
                                        resultList.AddWeight(seZoneNr, 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next y
                If canRegSeeAll Then Exit For
            Next x
        End If

        ' Rows of the zone-to-trade-house list hold the zone in column 0 and its trade house in
        ' column 1. Only houses whose column 2 in the trade list is 1 are considered.
        For i = 0 To game.Data.StringListObj(seZoneTradeIdNr).Length

            seZoneTradeHouseLib = CInt(Val(game.Data.StringListObj(seZoneTradeIdNr).Data(i, 1)))
            If seZoneTradeHouseLib = tradeId Or tradeId = -1 Then

                SeZoneOwnerId = CInt(Val(game.Data.StringListObj(seZoneTradeIdNr).Data(i, 0)))

                SeZoneTradeHouseType = CInt(Val(game.Data.StringListObj(SeZonesLibId).GetData(0, seZoneTradeHouseLib, 2)))


                If SeZoneTradeHouseType = 1 Then

                    ' A Counter of -1 means no neighbour slots. Each slot id is a row of the zones
                    ' list, whose column 8 is compared with regId.
                    tradeResultList = helper_GetZoneNeighbourSlots(SeZoneOwnerId)

                    If tradeResultList.Counter > -1 Then
                        For ii = 0 To tradeResultList.Counter

                            libId = CInt(Val(game.Data.StringListObj(ZonesLibId).Data(tradeResultList.Id(ii), 0)))
                            zoneNewId = CInt(Val(game.Data.StringListObj(ZonesLibId).Data(tradeResultList.Id(ii), 8)))

                            ' Example: regId 7, no flags, canRegSeeAll False. A zone is added only
                            ' if one of its neighbour rows has 7 in column 8. alwaysVisible or
                            ' canRegSeeAll accepts the zone on any neighbour at all.
                            If zoneNewId = regId Or regId = -1 Or alwaysVisible Or canRegSeeAll Then
                                If returnTradeHouseIdInsteadOfZoneId Then
                                    resultList.AddWeight(seZoneTradeHouseLib, 1, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    resultList.AddWeight(SeZoneOwnerId, 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        Next ii
                    End If
                End If
            End If
        Next i

        Return resultList
    End Function

    ''' <summary>
    ''' Lists every zone whose row in the zone-to-trade-house list names tradeId, so Counter + 1 is
    ''' that house's zone count. It returns Nothing when the navy is disabled.
    ''' </summary>
    Public Function OceanStories_SeaCount(ByVal tradeId As Integer) As SimpleList

        Dim seZoneTradeIdNr As Integer
        Dim modnameSE As String
        Dim seZoneTradeHouseLib As Integer
        Dim SeZoneOwnerId As Integer
        Dim resultList As SimpleList
        Dim i As Integer
        Dim SeZonesLibId As Integer
        Dim ThroneLibId As Integer
        Dim TradeHouseBlock As Integer
        Dim ZonesLibId As Integer


        Dim navyEnabled As Boolean = False
        If Helper_NavyEnabled() Then
            navyEnabled = True
        End If

        If Not navyEnabled Then
            Return Nothing
        End If


        modnameSE = "SE_Data"

        resultList = New SimpleList

        SeZonesLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))

        seZoneTradeIdNr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))

        ThroneLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        TradeHouseBlock = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        ZonesLibId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(modnameSE, 123, 0, 0))


        For i = 0 To game.Data.StringListObj(seZoneTradeIdNr).Length

            seZoneTradeHouseLib = CInt(Val(game.Data.StringListObj(seZoneTradeIdNr).Data(i, 1)))

            If seZoneTradeHouseLib = tradeId Then


                SeZoneOwnerId = CInt(Val(game.Data.StringListObj(seZoneTradeIdNr).Data(i, 0)))

                resultList.AddWeight(SeZoneOwnerId, 1, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next i


        Return resultList
    End Function

    ''' <summary>
    ''' For the regime whose turn it is, posts a report for each trade house marked 1 in column 2 of
    ''' the trade list. It does so only if the regime can see any of that house's zones, debug mode
    ''' is on or the shroud is off. Values above 1 in that column are first reset to 1.
    ''' </summary>
    Public Sub RunHardcodedOceanStories()

        Dim modnameSE As String
        Dim seZoneTradeHouseLib As Integer
        Dim tradeOwnerId As Integer
        Dim TradeRightValue As Integer
        Dim ZzzTempAdded As Boolean
        Dim kk As Integer
        Dim isDebug As Boolean
        Dim regSeId As Integer
        Dim titleText As String
        Dim bodyText As String
        Dim SeZonesLibId As Integer
        Dim ThroneLibId As Integer
        Dim wealthChangeStrlId As Integer
        Dim TradeHouseBlock As Integer
        Dim WealthChangeLibId As Integer
        Dim ZonesLibId As Integer
        Dim SECRegDetailLibId As Integer
        Dim tradeDetailLibId As Integer
        Dim firstRegId As Integer
        Dim tradeResultList As SimpleList


        Dim navyEnabled As Boolean = False
        If Helper_NavyEnabled() Then
            navyEnabled = True
        End If

        If Not navyEnabled Then
            Exit Sub
        End If

        modnameSE = "SE_Data"
        regSeId = game.Data.RegimeObj(game.Data.Turn).id

        isDebug = False

        firstRegId = -1
        ' firstRegId is the first regime from index 2 upward that is not asleep, -1 if all are
        ' asleep; isDebug is only true on that regime's turn.
        For kk = 2 To game.Data.RegimeCounter
            If Not game.Data.RegimeObj(kk).Sleep Then
                firstRegId = kk
                Exit For
            End If
        Next kk

        If game.Data.Turn = firstRegId Then
            isDebug = True
        End If

        tradeDetailLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(modnameSE, 196, 0, 0)) 'SE_Data
        SECRegDetailLibId = tradeDetailLibId


        SeZonesLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))

        ThroneLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        wealthChangeStrlId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        TradeHouseBlock = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        ZonesLibId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(modnameSE, 123, 0, 0)) 'SE_Data


        ' ThroneLibId is looked up again from SE_Navy, replacing the SE_Trade value read above.
        ThroneLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        WealthChangeLibId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))


        Dim currentIteration As Integer


        If isDebug Then
            For currentIteration = 0 To game.Data.StringListObj(SeZonesLibId).Length
                seZoneTradeHouseLib = CInt(Val(game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 0)))
                TradeRightValue = CInt(Val(game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 2)))
                If TradeRightValue = 1 Then
                End If
            Next
        End If

        Dim maxIteration As Integer = game.Data.StringListObj(SeZonesLibId).Length

        For currentIteration = 0 To maxIteration

            ZzzTempAdded = False
            seZoneTradeHouseLib = CInt(Val(game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 0)))
            tradeOwnerId = CInt(Val(game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 1)))
            TradeRightValue = CInt(Val(game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 2)))


            If TradeRightValue > 1 Then
                ' The clamp writes back into the string list, so later turns and readers also see
                ' 1 rather than the larger value.
                game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 2) = "1"
                TradeRightValue = 1
            End If

            If TradeRightValue = 1 Then
                bodyText = game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 3)
                titleText = ""
                ZzzTempAdded = False

                ' The navy check above already returned early when disabled, so this call cannot
                ' yield Nothing here and Counter can be read directly.
                tradeResultList = OceanStories_CanRegSee(regSeId, seZoneTradeHouseLib, False, False)

                If tradeResultList.Counter > -1 Then
                    ZzzTempAdded = True
                End If

                If game.EventRelatedObj.Helper_IsDebug() Then
                    ZzzTempAdded = True
                End If

                If Not game.Data.ShrowdOn Then
                    ZzzTempAdded = True
                End If

                If ZzzTempAdded Then
                    bodyText = game.Data.StringListObj(SeZonesLibId).Data(currentIteration, 3)
                    ' The report text is column 3 of the trade row prefixed with "MTH: ", and the
                    ' trade house id from column 0 is passed with it.
                    Helper_AddDetailedCustomReportForUDSType3("MTH: " & bodyText, "", 3, seZoneTradeHouseLib, "placeholder", 926)
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' For each regime from index 2 whose code entry equals 108 and whose "arachVidcomType" value
    ''' is positive, posts an "Arachnid Rumors" cinematic. The cinematic uses the regime's
    ''' "arachVidcomText" and the image "arachnid" plus the type number. With new-style vidcoms, it
    ''' also adds a matching row to the messages list.
    ''' </summary>
    Public Sub RunHardcodedScript_ArachnidVidcoms()

        Dim modNameSe As String

        Dim player As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim regimeBlock As Integer
        Dim seCodeId As Integer
        Dim detailLibId As Integer
        Dim vidcomType As Integer
        Dim vidcomText As String
        Dim titleText As String
        Dim messageId As Integer
        Dim messagesStringlistId As Integer
        Dim bodyText As String

        Dim regimeIterator As Integer
        Dim regimeId As Integer
        Dim regimeOfficialId As Integer

        modNameSe = "SE_Data"
        detailLibId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(modNameSe, 143, 0, 0))
        regimeBlock = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(modNameSe, 210, 0, 0))
        seCodeId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(modNameSe, 306, 0, 0))

        For regimeIterator = 2 To game.Data.RegimeCounter

            regimeId = game.Data.RegimeObj(regimeIterator).id
            ' The regime's id is mapped through column 2 of the detail list, and that result keys
            ' the code list.
            regimeOfficialId = CInt(Val(DrawMod.TGame.Data.StringListObj(detailLibId).GetData(0, regimeId, 2)))


            If CInt(Val(DrawMod.TGame.Data.StringListObj(seCodeId).GetData(0, regimeOfficialId, 1))) = 108 Then

                vidcomType = CInt(Val(DrawMod.TGame.Data.StringListObj(regimeBlock).GetData2(0, regimeId, 1, "arachVidcomType", 2)))
                If vidcomType > 0 Then
                    vidcomText = DrawMod.TGame.Data.StringListObj(regimeBlock).GetData2(0, regimeId, 1, "arachVidcomText", 2)

                    messagesStringlistId = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    ' The next message id is one more than the highest existing key divided by 10,
                    ' with CInt rounding halves to even. Example: highest 230 gives 23, then 24,
                    ' and the added row key is 240. A negative highest value is clamped to 0,
                    ' giving id 1 and key 10.
                    messageId = game.Data.StringListObj(messagesStringlistId).GetHighestValue(0, False)
                    messageId = CInt(messageId / 10.0)
                    If messageId < 0 Then
                        messageId = 0
                    End If
                    messageId = messageId + 1

                    titleText = "Arachnid Rumors"
                    bodyText = vidcomText

                    Helper_AddCinematic(messageId, titleText, bodyText, "", "shadow/complex1/arachnid" & vidcomType.ToString & ".jpg", 3, -1, Nothing, -1, -1, "", "")

                    If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                        Dim listNr As Integer = messageId * 10
                        Dim regid As Integer = regimeId
                        ' Only regime ids above 0 get the extra message row, which carries "102"
                        ' and the regime id.
                        If regid > 0 Then
                            game.Data.StringListObj(messagesStringlistId).AddRowWithData(listNr.ToString, "", "", "102", "", "", "", "", regid.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If

                End If
            End If
        Next
    End Sub

End Class
