' Marks the hexes on which an operational card may be played. It reads the card's type from the
' library's card table and sets AreaCode(0) of each hex to 1 where the card is allowed and 0 where
' it is not. Each card type has its own pass over the map. Types 4 and 5 spread values through an
' AIMatrix built on game.DC2AIObj, and types 6 to 8 test the supply layer in
' game.EditObj.TempSup(0); for those three types that layer is swapped for a cached one first and
' the caller's layer is put back at the end. Types 1 to 4 also set the weather feedback text,
' colour and short label on game.EditObj, and a last pass clears every blacked-out hex.
Partial Public Class EventRelatedClass

  Sub ExecHardcodedDC_OperationalCard_PreEvent(ByVal libName As String, ByVal cardSlot As Integer)

    Dim cardSlot2 As Integer = cardSlot
    Dim x As Integer
    Dim y As Integer
    Dim Testh As Integer
    Dim Testi As Integer
    Dim Testz As Integer
    Dim hasUnit As Integer
    Dim DC2AI As AIMatrix
    Dim TestUnit As Integer
    Dim unitCounter3 As Integer
    Dim dc4_cardTab_TempSup2 As MapMatrix2
    Dim dc4_cardTab_TempSupCameFrom2 As MapMatrix2Coordinate

    Dim maxAirMissionSizeLogUnitLibID As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))))
    ' Resolves entry 7 of libName's string lists to the card table. Row cardSlot2 of this table
    ' describes the card: column 1 holds its type, and columns 11, 12 and 13 hold the parameters
    ' that the type passes below read.
    Dim dc4_cardtabID As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))))
    Dim AreaType As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))))
    Dim rainfog_LibID As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0))))
    Dim vr_weather_Day_LibID As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0))))

    ' Val turns a non-numeric cell into 0. A type outside 1 to 9 matches no branch, so AreaCode(0)
    ' keeps whatever the previous call left, except for the blacked-out clearing at the end.
    Dim dc4_cardtabDefinedType As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 1)))

    ' Resets the feedback so that nothing from an earlier card remains. The colour is fully
    ' transparent (alpha 0), so a card that sets no colour below shows none.
    game.EditObj.Dc4_Card_Select_Feedback = ""

    game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(0, 0, 0, 0)
    game.EditObj.dc4_card_select_feedback_short = ""

    ' Created on first use. The AIMatrix objects and SetTempHexNeighbours used by types 4 and 5
    ' need this object.
    If IsNothing(game.DC2AIObj) Then
      game.DC2AIObj = New DC2AIClass(game)
    End If

    If dc4_cardtabDefinedType = 6 Or dc4_cardtabDefinedType = 7 Or dc4_cardtabDefinedType = 8 Then
      Dim LengthLimitedAirMission_Range As Integer
      ' For type 8, column 12 also switches the supply-range test at the type 8 pass. When it is 0
      ' or less, no supply layer is prepared here and none is tested there.
      If dc4_cardtabDefinedType = 8 Then
        LengthLimitedAirMission_Range = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 12)))
      Else
        LengthLimitedAirMission_Range = 1
      End If
      If LengthLimitedAirMission_Range > 0 Then

        ' Takes a copy of the caller's current supply layer so that the restore block near the end
        ' can put it back. If TempSup(0) is Nothing, no copy is taken and no restore happens, so
        ' the cached layer stays installed.
        If Not IsNothing(game.EditObj.TempSup(0)) Then
          dc4_cardTab_TempSup2 = game.EditObj.TempSup(0).Clone
          If Not IsNothing(game.EditObj.TempSupCameFrom(0)) Then dc4_cardTab_TempSupCameFrom2 = game.EditObj.TempSupCameFrom(0).Clone
        End If

        ' The first call computes a fresh supply layer with MakeSupplyLayer3 and stores copies in
        ' dc4_cardTab_TempSup and dc4_cardTab_TempSupCameFrom. These are not locals, so they
        ' outlive this call. Every later call, while the flag stays True, installs the stored
        ' layer instead of recomputing it.
        If game.EditObj.Dc4_temp_cardtab_cache = False Then
          game.HandyFunctionsObj.MakeSupplyLayer3(-1, -1, 0, False, True)
          dc4_cardTab_TempSup = game.EditObj.TempSup(0).Clone
          If Not IsNothing(game.EditObj.TempSupCameFrom(0)) Then dc4_cardTab_TempSupCameFrom = game.EditObj.TempSupCameFrom(0).Clone
          game.EditObj.Dc4_temp_cardtab_cache = True
        Else
          game.EditObj.TempSup(0) = dc4_cardTab_TempSup
          If Not IsNothing(dc4_cardTab_TempSupCameFrom) Then game.EditObj.TempSupCameFrom(0) = dc4_cardTab_TempSupCameFrom
        End If

      End If
    End If

    'sea area
    If dc4_cardtabDefinedType = 9 Then
      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0

          hasUnit = 0
          ' UnitCounter is the last index of UnitList, so -1 means an empty hex and the loop body
          ' does not run. A hex counts if any unit in it is an HQ of the regime whose turn it is.
          For Testz = 0 To game.Data.MapObj(0).HexObj(Testh, Testi).UnitCounter
            TestUnit = game.Data.MapObj(0).HexObj(Testh, Testi).UnitList(Testz)
            If game.Data.UnitObj(TestUnit).Regime = game.Data.Turn Then
              If game.Data.UnitObj(TestUnit).IsHQ Then
                hasUnit = 1
              End If
            End If
          Next Testz
          If hasUnit = 1 Then
            game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
          End If

        Next Testi
      Next Testh
    End If
    'landarea
    If dc4_cardtabDefinedType = 1 Then
      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0

          hasUnit = 0
          ' Enemy units are judged as the current regime sees them. Unseen enemies do not mark the
          ' hex.
          If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(Testh, Testi, 0, game.Data.Turn, False, False, False) = True Then
            hasUnit = 1
          End If
          ' A VP hex or a hex with assured fuzzy ownership counts only when another regime owns
          ' it.
          If game.Data.MapObj(0).HexObj(Testh, Testi).VP > 0 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime <> game.Data.Turn Then
            hasUnit = 1
          End If
          If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Testh, Testi).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(Testh, Testi).Regime <> game.Data.Turn Then
            hasUnit = 1
          End If
          ' The current regime's own supply bases and supply sources are added only when
          ' SubProduct is below 1.
          If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplyBase = True And game.Data.SubProduct < 1 Then
              hasUnit = 1
            End If
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplySource = True And game.Data.SubProduct < 1 Then
              hasUnit = 1
            End If
          End If
          If hasUnit = 1 Then
            game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
          End If

        Next Testi
      Next Testh
    End If

    'friendly landarea
    If dc4_cardtabDefinedType = 2 Then
      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0

          hasUnit = 0
          ' Only the first unit in the hex, UnitList(0), decides ownership here. The same
          ' single-unit test is used by types 5 to 8.
          If game.Data.MapObj(0).HexObj(Testh, Testi).UnitCounter > -1 Then
            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(Testh, Testi).UnitList(0)).Regime = game.Data.Turn Then
              hasUnit = 1
            End If
          End If
          If game.Data.MapObj(0).HexObj(Testh, Testi).VP > 0 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If
          If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Testh, Testi).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If

          If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplyBase = True Then
              hasUnit = 1
            End If
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplySource = True Then
              hasUnit = 1
            End If
          End If
          If hasUnit = 1 Then
            game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
          End If
        Next Testi
      Next Testh
    End If

    'selectable or defend landareas
    If dc4_cardtabDefinedType = 3 Or dc4_cardtabDefinedType = 4 Then
      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          ' Types 3 and 4 start with every hex selectable. Type 4 then clears hexes near supply
          ' sources, and the weather block may still clear everything.
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
        Next Testi
      Next Testh
    End If

    'defend areas
    If dc4_cardtabDefinedType = 4 Then
      DC2AI = New AIMatrix(game.DC2AIObj)
      'SET AI FOR AIRSUPPLY ZONES
      For unitCounter3 = 0 To game.Data.LocCounter
        ' Marks the hex of every supply source, whatever regime owns it, as a seed for the
        ' expansion below.
        If game.Data.LocTypeObj(game.Data.LocObj(unitCounter3).Type).isSupplySource = True Then
          Testh = game.Data.LocObj(unitCounter3).X
          Testi = game.Data.LocObj(unitCounter3).Y
          DC2AI.Value(Testh, Testi) = 1
        End If
      Next unitCounter3

      TestUnit = 9
      ' The spread radius is at least 9 and grows with the larger map side divided by 10. For
      ' example, a 149 by 99 map gives CInt(14.9) = 15, while a 60 by 40 map gives 6, which is
      ' raised to 9.
      TestUnit = Math.Max(TestUnit, CInt(Math.Max(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) / 10))
      DC2AI.ExpandAndAddValueForAnyRegime(TestUnit, False, 9999, False)

      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          ' Every hex that the expansion reached is taken out of the defend area. This leaves only
          ' hexes far enough from any supply source.
          If DC2AI.Value(Testh, Testi) > 0 Then
            game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0
          End If
        Next Testi
      Next Testh
    End If

    ' landarea air type possibility feedback
    If dc4_cardtabDefinedType >= 1 And dc4_cardtabDefinedType <= 4 Then
      game.EditObj.Dc4_Card_Select_Feedback = ""
      Dim rainfog_Available As Boolean = False
      ' FindLibrary returns -1 when the library is not loaded. In that case the weather values
      ' stay 0 and are never read.
      If game.Data.FindLibrary("VR Weather Library") > -1 Then rainfog_Available = True
      Dim dayType_ID As Integer
      Dim weatherType As Integer
      Dim dayType As Integer
      Dim rainfogName As String = ""
      Dim dayName As String = ""
      If rainfog_Available = True Then
        dayType_ID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 9, 0, 0))
        Dim rainfogType_ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 11, 0, 0))
        weatherType = CInt(Val(CheckLibVarGlobal("VR Weather Library", "weatherType", 0, 0)))
        dayType = CInt(Val(CheckLibVarGlobal("VR Weather Library", "dayType", 0, 0)))
        rainfogName = game.Data.StringListObj(rainfogType_ID).GetData(0, weatherType, 1)
        dayName = game.Data.StringListObj(dayType_ID).GetData(0, dayType, 1)
      End If
      ' A night day type (4) overrides any weather. For example, weatherType 2 in daytime gives
      ' 50%, and weatherType 5 gives 12%.
      Dim dc4_CardTab_AirMission_PossibilityPercent As Integer = 100
      ' Without the VR Weather Library the weather does not limit the card and the chance stays
      ' 100%. Weather 4, and any other value not listed, gives 0%.
      If rainfog_Available = False Then
        dc4_CardTab_AirMission_PossibilityPercent = 100
      ElseIf dayType = 4 Then
        'night
        dc4_CardTab_AirMission_PossibilityPercent = 0
      ElseIf weatherType = 1 Then
        dc4_CardTab_AirMission_PossibilityPercent = 100
      ElseIf weatherType = 2 Then
        dc4_CardTab_AirMission_PossibilityPercent = 50
      ElseIf weatherType = 3 Then
        dc4_CardTab_AirMission_PossibilityPercent = 25
      ElseIf weatherType = 5 Then
        dc4_CardTab_AirMission_PossibilityPercent = 12
      Else
        dc4_CardTab_AirMission_PossibilityPercent = 0
      End If

      ' Clearing every hex here overrides the area that types 1 to 4 just built, so such a card
      ' cannot be placed anywhere.
      If dc4_CardTab_AirMission_PossibilityPercent < 1 Then
        game.EditObj.Dc4_Card_Select_Feedback = "Due to the weather conditions NO air missions are possible."
        For Testh = 0 To game.Data.MapObj(0).MapWidth
          For Testi = 0 To game.Data.MapObj(0).MapHeight
            game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0
          Next Testi
        Next Testh
      ElseIf dc4_CardTab_AirMission_PossibilityPercent < 100 Then
        game.EditObj.Dc4_Card_Select_Feedback = "Due to weather conditions probably only " + dc4_CardTab_AirMission_PossibilityPercent.ToString + "% of aircraft will be able to join."
      End If
      ' The thresholds map the chance to a label. 0 gives red "CANCELLED". 12 or 25 gives orange
      ' "REDUCED", and 50 gives yellow "REDUCED". 100 keeps the transparent colour and empty label
      ' set at the start.
      If dc4_CardTab_AirMission_PossibilityPercent <= 0 Then
        game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(172, 255, 0, 0)
        game.EditObj.dc4_card_select_feedback_short = "CANCELLED"
      ElseIf dc4_CardTab_AirMission_PossibilityPercent <= 25 Then
        game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(172, 245, 132, 0)
        game.EditObj.dc4_card_select_feedback_short = "REDUCED"
      ElseIf dc4_CardTab_AirMission_PossibilityPercent <= 50 Then
        game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(172, 255, 255, 0)
        game.EditObj.dc4_card_select_feedback_short = "REDUCED"
      End If
    End If

    If dc4_cardtabDefinedType = 5 Then
      ' Column 12 is the number of hexes that the card's own zone spreads outward. At 0 or below,
      ' only the seed hexes are marked.
      Dim dc4_cardCW4_param1 As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 12)))
      DC2AI = New AIMatrix(game.DC2AIObj)
      'ZONES presets
      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0
          DC2AI.Value(Testh, Testi) = 0
          hasUnit = 0
          If game.Data.MapObj(0).HexObj(Testh, Testi).UnitCounter > -1 Then
            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(Testh, Testi).UnitList(0)).Regime = game.Data.Turn Then
              hasUnit = 1
            End If
          End If
          If game.Data.MapObj(0).HexObj(Testh, Testi).VP > 0 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If
          If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Testh, Testi).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If

          If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplyBase = True Then
              hasUnit = 1
            End If
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplySource = True Then
              ' Unlike type 2, a hex holding the current regime's supply source is dropped from
              ' the seeds even though it is owned. This later assignment wins over the supply-base
              ' line above.
              hasUnit = 0
            End If
          End If
          If hasUnit = 1 Then
            DC2AI.Value(Testh, Testi) = 1
          End If
        Next Testi
      Next Testh
      ' Called before the expansion on the matrix, which spreads the seed values to nearby hexes.
      game.DC2AIObj.SetTempHexNeighbours()
      If dc4_cardCW4_param1 > 0 Then
        DC2AI.ExpandAndAddValueForAnyRegime(dc4_cardCW4_param1, True, 9999, False)

      End If

      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          If DC2AI.Value(Testh, Testi) > 0 Then
            game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
          End If
        Next Testi
      Next Testh
    End If

    If dc4_cardtabDefinedType = 6 Then
      ' The same column 11 value is used in two ways. As fromUnit it is a location type index, and
      ' its maxFuel and maxSupply are compared below. As x it supplies needsCityLevel.
      Dim cardCW5_param2 As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 11)))
      Dim fromUnit As Integer = cardCW5_param2
      Dim cardCW5_param1 As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 12)))
      Dim cardCW5_param3 As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 13)))
      Dim cardCW5_param2_needLevel As Integer = 0
      x = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 11))) 'subtype
      If x > 0 Then cardCW5_param2_needLevel = game.Data.LocTypeObj(x).needsCityLevel

      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0

          hasUnit = 0
          ' With a negative column 11, no test runs and every hex stays 0, so the card has no
          ' valid target.
          If fromUnit > -1 Then
            If game.Data.MapObj(0).HexObj(Testh, Testi).UnitCounter > -1 Then
              If game.Data.UnitObj(game.Data.MapObj(0).HexObj(Testh, Testi).UnitList(0)).Regime = game.Data.Turn Then
                hasUnit = 1
              End If
            End If
            If game.Data.MapObj(0).HexObj(Testh, Testi).VP > 0 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
              hasUnit = 1
            End If
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Testh, Testi).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
              hasUnit = 1
            End If

            If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
              If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplyBase = True Then
                hasUnit = 1
              End If
              If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplySource = True Then
                hasUnit = 0
              End If

            End If

            ' Hexes whose supply-layer value is above RuleVar(3) are excluded. This relies on the
            ' layer installed at the start for types 6 to 8.
            If game.EditObj.TempSup(0).Value(Testh, Testi) > game.Data.RuleVar(3) Then hasUnit = 0

            ' GarrisonCity becomes the highest cityLevel among the Location of this hex and the
            ' Locations of its on-map neighbours. The hex qualifies only if that level reaches the
            ' level the location type needs.
            Dim GarrisonCity As Integer = 0
            If game.Data.MapObj(0).HexObj(Testh, Testi).Location > -1 Then
              If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location).Type).cityLevel > GarrisonCity Then
                GarrisonCity = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location).Type).cityLevel
              End If
            End If
            ' HexNeighbour takes directions 1 to 6. Neighbours off the map report onmap False and
            ' are skipped.
            For Testz = 1 To 6
              Dim hex2 = game.HandyFunctionsObj.HexNeighbour(Testh, Testi, 0, Testz)
              If hex2.onmap Then
                If game.Data.MapObj(0).HexObj(hex2.x, hex2.y).Location > -1 Then
                  If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(hex2.x, hex2.y).Location).Type).cityLevel > GarrisonCity Then
                    GarrisonCity = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(hex2.x, hex2.y).Location).Type).cityLevel
                  End If
                End If
              End If
            Next Testz
            If cardCW5_param2_needLevel > GarrisonCity Then hasUnit = 0

            ' When column 13 is below 1, only hexes without a Location2 are allowed. Otherwise an
            ' occupied hex is allowed only if its existing location is a supply base that the new
            ' type outclasses.
            If cardCW5_param3 < 1 Then
              If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 Then
                hasUnit = 0
              End If
            Else
              If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 Then
                'load already located unit at this location
                x = game.Data.MapObj(0).HexObj(Testh, Testi).Location2
                y = game.Data.LocObj(x).Type
                If game.Data.LocTypeObj(y).isSupplyBase = True Then
                  ' The hex is rejected when the new type is no larger in both fuel and supply.
                  ' For example, an existing base with maxFuel 100 and maxSupply 200 against a new
                  ' type with 100 and 300 fails the second test, so the hex stays eligible.
                  If game.Data.LocTypeObj(fromUnit).maxFuel <= game.Data.LocTypeObj(y).maxFuel Then
                    If game.Data.LocTypeObj(fromUnit).maxSupply <= game.Data.LocTypeObj(y).maxSupply Then hasUnit = 0
                  End If
                Else
                  hasUnit = 0
                End If
              End If
            End If

            ' A road in the hex is needed in every case.
            If game.HandyFunctionsObj.HasHexRoad(Testh, Testi, 0) = False Then hasUnit = 0

            If hasUnit = 1 Then
              game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
            End If
          End If
        Next Testi
      Next Testh
    End If

    If dc4_cardtabDefinedType = 7 Then
      Dim cardAlCW8_param2 As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 12)))
      Dim aloneZOC As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 13)))
      Dim x2 As Integer
      Dim TestHex As Coordinate
      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0

          hasUnit = 0
          If game.Data.MapObj(0).HexObj(Testh, Testi).UnitCounter > -1 Then
            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(Testh, Testi).UnitList(0)).Regime = game.Data.Turn Then
              hasUnit = 1
            End If
          End If
          If game.Data.MapObj(0).HexObj(Testh, Testi).VP > 0 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If
          If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Testh, Testi).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If

          If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplyBase = True Then
              hasUnit = 1
            End If
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplySource = True Then
              hasUnit = 1
            End If
          End If

          If game.EditObj.TempSup(0).Value(Testh, Testi) > game.Data.RuleVar(3) Then hasUnit = 0

          ' The hex stays eligible only if at least one of the two side scans below sets this
          ' flag. When columns 12 and 13 are both 0 or below, no scan runs and every hex is
          ' cleared.
          Dim hasOpposingZOC As Boolean = False
          If hasUnit = 1 Then

            If cardAlCW8_param2 > 0 Then
              x = 0
              Do
                ' Side x of this hex faces side x2 of its neighbour, which is the side three steps
                ' round. For example, x = 4 gives 7 - 6 = 1. RoadType, RiverType and Bridge are
                ' indexed 0 to 5, while HexNeighbour takes x + 1.
                x2 = x + 3
                If x2 > 5 Then x2 = x2 - 6
                TestHex = game.HandyFunctionsObj.HexNeighbour(Testh, Testi, 0, x + 1)
                If TestHex.onmap Then
                  ' The neighbour must belong to the current regime, or the current regime must be
                  ' AI-controlled.
                  If (game.Data.MapObj(0).HexObj(TestHex.x, TestHex.y).Regime = game.Data.Turn Or game.Data.RegimeObj(game.Data.Turn).AI = True) Then
                    ' This counts a road that runs across this side into the neighbour and over a
                    ' river on this side. The side counts if the river has no bridge or a bridge
                    ' of BridgeType 1.
                    If game.Data.MapObj(0).HexObj(Testh, Testi).RoadType(x) > -1 Then
                      If game.Data.MapObj(0).HexObj(TestHex.x, TestHex.y).RoadType(x2) > -1 Then
                        If game.Data.MapObj(0).HexObj(Testh, Testi).RiverType(x) > -1 Then
                          If game.Data.MapObj(0).HexObj(Testh, Testi).Bridge(x) = False Then
                            hasOpposingZOC = True
                          ElseIf game.Data.MapObj(0).HexObj(Testh, Testi).Bridge(x) = True Then
                            If game.Data.MapObj(0).HexObj(Testh, Testi).BridgeType(x) = 1 Then
                              hasOpposingZOC = True
                            End If
                          End If
                        End If
                      End If
                    End If
                  End If
                End If
                x = x + 1
              Loop While x <= 5
            End If
            If aloneZOC > 0 Then
              x = 0
              Do
                x2 = x + 3
                If x2 > 5 Then x2 = x2 - 6
                TestHex = game.HandyFunctionsObj.HexNeighbour(Testh, Testi, 0, x + 1)
                If TestHex.onmap Then
                  If (game.Data.MapObj(0).HexObj(TestHex.x, TestHex.y).Regime = game.Data.Turn Or game.Data.RegimeObj(game.Data.Turn).AI = True) Then
                    ' In the second scan, a river on the side without a bridge is enough. Roads
                    ' are not checked.
                    If game.Data.MapObj(0).HexObj(Testh, Testi).RiverType(x) > -1 Then
                      If game.Data.MapObj(0).HexObj(Testh, Testi).Bridge(x) = False Then
                        hasOpposingZOC = True
                      End If
                    End If
                  End If
                End If
                x = x + 1
              Loop While x <= 5
            End If
            If hasOpposingZOC = False Then hasUnit = 0

            If hasUnit = 1 Then
              game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
            End If
          End If
        Next Testi
      Next Testh
    End If

    If dc4_cardtabDefinedType = 8 Then

      Dim cardCW3_param1 As Integer = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 12)))
      For Testh = 0 To game.Data.MapObj(0).MapWidth
        For Testi = 0 To game.Data.MapObj(0).MapHeight
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0

          hasUnit = 0
          ' hasUnit2 starts at 1 unless column 12 is 2. In that mode an empty hex never qualifies,
          ' and an occupied hex needs at least one unit that has supply in, has received fuel, or
          ' needs no supply.
          Dim hasUnit2 As Integer = 0
          If cardCW3_param1 <> 2 Then hasUnit2 = 1
          If game.Data.MapObj(0).HexObj(Testh, Testi).UnitCounter > -1 Then
            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(Testh, Testi).UnitList(0)).Regime = game.Data.Turn Then
              hasUnit = 1
            End If
            If cardCW3_param1 = 2 Then
              For unitCounter3 = 0 To game.Data.MapObj(0).HexObj(Testh, Testi).UnitCounter
                TestUnit = game.Data.MapObj(0).HexObj(Testh, Testi).UnitList(unitCounter3)
                If game.Data.UnitObj(TestUnit).SupplyIn > 0 Or game.Data.UnitObj(TestUnit).FuelReceived > 0 Then
                  'note: if supplyIn > 0 then already supplied or supplied by friendly supplylevel
                  hasUnit2 = 1
                ElseIf game.Data.UnitObj(TestUnit).SupplyInReq = 0 Then
                  ' unit does not need supply itself
                  hasUnit2 = 1
                End If
              Next unitCounter3
            End If
          End If
          If game.Data.MapObj(0).HexObj(Testh, Testi).VP > 0 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If
          If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Testh, Testi).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            hasUnit = 1
          End If

          If game.Data.MapObj(0).HexObj(Testh, Testi).Location2 > -1 And game.Data.MapObj(0).HexObj(Testh, Testi).Regime = game.Data.Turn Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplyBase = True Then
              hasUnit = 1
            End If
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(Testh, Testi).Location2).Type).isSupplySource = True Then
              hasUnit = 1
            End If
          End If
          If cardCW3_param1 > 0 Then
            ' When column 12 is positive, hexes that the supply layer marks 9999 or more are
            ' excluded.
            If game.EditObj.TempSup(0).Value(Testh, Testi) >= 9999 Then hasUnit = 0
          End If
          ' is there a enemy opposing zoc
          If game.Data.Product = 6 And game.Data.SubProduct = 1 Then
            For Testz = 0 To game.Data.RegimeCounter
              If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, Testz) Then
                If game.Data.MapObj(0).HexObj(Testh, Testi).ZocPts(Testz) > 0 Then
                  If game.HandyFunctionsObj.VisibleEnemyUnitsInOrAroundHEx(Testh, Testi, 0, game.Data.Turn, False, False, False) = True Then
                    hasUnit = 0
                  End If
                End If
              End If
            Next Testz
          End If

          ' Both the ownership test and the unit-supply test must pass.
          If hasUnit = 1 And hasUnit2 = 1 Then
            game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 1
          End If

        Next Testi
      Next Testh
    End If

    ' Recomputes the same range as the preparation step at the start, so the caller's supply layer
    ' is restored exactly when it was swapped out. Other code then sees the layer it had before
    ' this call.
    If dc4_cardtabDefinedType = 6 Or dc4_cardtabDefinedType = 7 Or dc4_cardtabDefinedType = 8 Then
      Dim LengthLimitedAirMission_Range As Integer
      If dc4_cardtabDefinedType = 8 Then
        LengthLimitedAirMission_Range = CInt(Val(game.Data.StringListObj(dc4_cardtabID).GetData(0, cardSlot2, 12)))
      Else
        LengthLimitedAirMission_Range = 1
      End If

      If LengthLimitedAirMission_Range > 0 Then
        If LengthLimitedAirMission_Range > 0 Then
          If Not IsNothing(dc4_cardTab_TempSup2) Then
            game.EditObj.TempSup(0) = dc4_cardTab_TempSup2
            If Not IsNothing(dc4_cardTab_TempSupCameFrom2) Then game.EditObj.TempSupCameFrom(0) = dc4_cardTab_TempSupCameFrom2
          End If
        End If
      End If
    End If

    ' Runs after every type pass, so a blacked-out landscape is never selectable, whatever the
    ' card type or weather.
    For Testh = 0 To game.Data.MapObj(0).MapWidth
      For Testi = 0 To game.Data.MapObj(0).MapHeight
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Testh, Testi).LandscapeType).BlackedOut = True Then
          game.Data.MapObj(0).HexObj(Testh, Testi).AreaCode(0) = 0
        End If
      Next Testi
    Next Testh

  End Sub

End Class
