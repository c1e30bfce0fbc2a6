Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Reads the designed model's rows from the SE_Data lists and derives speeds, range, dogfight
    ''' scores, attack values, hit points, sounds and logistics. It writes some results back into
    ''' model-data columns and the rest onto SFTypeObj(typ). It returns a readable description, or
    ''' an empty string when ModelType is 0 or less.
    ''' </summary>
    Public Function Helper_SetSFTypeStatsFromModelStats_forAir(typ As Integer, modelId As Integer, regNr As Integer) As String
        Dim retstring As String = ""
        ' Temp, Temp2 and Temp3 are scratch values shared by unrelated steps: the weight bands on
        ' Diff, the hex conversion, the AI cut of model columns, the supply need and the
        ' bombardment columns. Each step assigns them before reading them, so no value carries a
        ' meaning from one step into the next.
        Dim Temp As Integer
        Dim Temp2 As Integer
        Dim Temp3 As Integer
        ' LastDefMod stays 0 unless the hex conversion below runs for a range other than 10 hexes.
        ' It ends negative for short ranges and positive for long ones, and whatever it holds is
        ' stored in SFTypeVar(71).
        Dim LastDefMod As Integer
        Dim HIGH_ALTITUDE_AIR As Boolean
        Dim idx As Integer
        ' The logistics locals keep the Integer default of 0 unless a positive model column sets
        ' them. A model without supply, bombardment, transport or recon columns therefore writes 0
        ' into each matching SFTypeVar.
        Dim SupplyStr As Integer
        Dim SupplyEff As Integer
        Dim SupplyAlloc As Integer
        Dim BoMissiles As Integer
        Dim BoEff As Integer
        Dim BoStr As Integer
        Dim BoAlloc As Integer
        Dim TaOcc As Integer
        Dim TaEff As Integer
        Dim TaStr As Integer
        Dim ReconStr As Integer
        Dim AirArm As String
        Dim ModelDescr As String
        ' SoundWav is used twice. It first holds the movement sound stored in MoveWAV, then it is
        ' reset and reused for the combat sound stored in BattleWAV.
        Dim SoundWav As String

        ' Each list index is resolved once from its SE_Data key and number and reused for every
        ' read and write below. se1_ModelData is therefore both the source of the design columns
        ' and the target of the derived ones.
        Dim se1_ModelData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 363, 0, 0))
        Dim se1_ModelTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 232, 0, 0))
        Dim SE1_Movement As Integer
        ' Each log row written to se1_Weapons carries modelId, a section code ("51" in the flight
        ' steps, "53" in the combat steps), a reason text, a stat name and the value. The rows are
        ' added in the order the steps run, so the log reads as a trace of the calculation.
        Dim se1_Weapons As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 514, 0, 0))
        Dim se1_ModelClass As Integer
        Dim se1_ModelTypical As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 225, 0, 0))
        se1_ModelClass = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 228, 0, 0))
        SE1_Movement = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        ' AI regimes get se1_Weapons = -1, and every log row below is guarded by "se1_Weapons >
        ' -1", so nothing is logged for them.
        If game.Data.RegimeObj(regNr).AI Then
            se1_Weapons = -1
        End If
        ' The world averages come from rows 17 and 21 of this SE_Random list. Later formulas
        ' divide pressure by 1000 and gravity by 100, so those are the values at which most of
        ' their factors equal 1.
        Dim sday_Ran86 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim AvGravity As Integer = CInt(Val(game.Data.StringListObj(sday_Ran86).GetData(0, 17, 2)))
        Dim AvAirPressure As Integer = CInt(Val(game.Data.StringListObj(sday_Ran86).GetData(0, 21, 2)))
        ' ModelType is needed this early because the pressure scaling below depends on it. The
        ' same cell is read again further down, before the type checks.
        Dim ModelType As Integer = CInt(Val(game.Data.StringListObj(se1_ModelClass).GetData(0, modelId, 1)))
        ' PressureRating is copied after the scaling for model types 121 to 123 but before the
        ' floor at 10 below. It can therefore be under 10, or 0, and the "< 1" and "<= 0" bands
        ' further down can be reached. All other formulas use the floored AvAirPressure.
        If CInt(Val(game.Data.Designer)) >= 193 Then
            If ModelType = 121 Then
                AvAirPressure = CInt(AvAirPressure * 0.7)
            ElseIf ModelType = 122 Then
                AvAirPressure = CInt(AvAirPressure * 0.6)
            ElseIf ModelType = 123 Then
                AvAirPressure = CInt(AvAirPressure * 0.5)
            End If
        End If
        Dim PressureRating As Integer = AvAirPressure
        ' These floors keep the later divisions by AvGravity and AvAirPressure, and Math.Sqrt(1000
        ' / AvAirPressure), finite.
        If AvGravity < 5 Then AvGravity = 5
        If AvAirPressure < 10 Then AvAirPressure = 10

        ' Every design stat is read with the same GetData2 pattern on se1_ModelData, changing only
        ' the column number. Most derived results are later written back with SetData2 into
        ' columns 510 to 523 and 536 of the same model.
        Dim ModelSize As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 6, 2)))
        Dim EnginePower As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 3, 2)))
        Dim ModelVar39 As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 39, 2)))
        ' EngineModel names the engine in the returned text. A value from 321 to 355 selects the
        ' jet sound, and the raw value is stored in SFTypeVar(43).
        Dim EngineModel As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 43, 2)))
        Dim EngineDesign As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 25, 2)))
        ' With se1_DthAverage, EngineDesign 100 turns off both Engine Design steps, since they
        ' only run when the value differs from 100.
        If game.EditObj.se1_DthAverage Then
            EngineDesign = 100
        End If

        ' The SF type's current movement cost, unit group, reinforcement and back-bench values are
        ' taken as defaults. Model columns and the shadow settings may replace them, and all four
        ' are written back to the SF type further down.
        Dim NaturalMovCost As Integer = game.Data.SFTypeObj(typ).MoveType
        Dim FirepV As Integer = game.Data.SFTypeObj(typ).UnitGroup
        Dim ReinfTyp As Integer = game.Data.SFTypeObj(typ).ReinforcementType
        Dim ShadowFlag As Boolean = game.Data.SFTypeObj(typ).BackBench
        Dim CarrierRatio As Integer = game.Data.SFTypeObj(typ).Ratio

        Dim ModExclHex As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 90, 2)))
        Dim NewFirep As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 91, 2)))
        Dim V1 As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 94, 2)))
        Dim AirSizeAs100k As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 8, 2)))
        Dim ModelReinf As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 151, 2)))
        LastDefMod = 0

        ' ModelWeight drives HPRatio, wing load, takeoff speed, the fuel and range formulas and
        ' the SF type Weight. A change to how it is read shifts nearly every result below.
        Dim ModelWeight As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 5, 2)))
        Dim HorsePower As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 501, 2)))
        Dim CriticalGround As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 500, 2)))
        ' Fuelcapa feeds DiffHex and both range formulas, the fuel-use text and the supply need.
        ' NrTeams acts as a percentage in the range formulas, where 100 leaves them unscaled.
        Dim Fuelcapa As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 502, 2)))
        Dim CarrierRange As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 503, 2)))
        Dim NrTeams As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 504, 2)))
        Dim ModelLenght As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 505, 2)))
        ' This is the model's own gravity from column 506, separate from the world AvGravity. Only
        ' the MaxSpeed formula reads it.
        Dim Gravity As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 506, 2)))
        Dim WingArea As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 507, 2)))
        ' EngineType splits the flight math. Below 1 is handled as a rocket, exactly 1 gets the
        ' pressure bands on the optimum, and 2 or more skips those bands. The range formula
        ' branches on whether it is positive.
        Dim EngineType As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 508, 2)))
        ' Altitude feeds CriticalSpeed, MaxSpeed, the rocket optimum and AirAP, and it is stored
        ' unchanged in SFTypeVar(23).
        Dim Altitude As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 509, 2)))
        Dim OriModType As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 524, 2)))
        ' A positive VTOLEngine removes the airbase requirement and keeps the full optimum as
        ' ground speed.
        Dim VTOLEngine As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 526, 2)))
        ' AirCrewAccom and AirMisAccom are not used in any formula here; they are stored unchanged
        ' in SFTypeVar(15) and (16).
        Dim AirCrewAccom As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 527, 2)))
        Dim AirMisAccom As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 528, 2)))
        Dim MinAirbaseLevel As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 530, 2)))
        ' ShadowType 281 to 286 selects a reinforcement, an AI role score and favourite targets
        ' further down. Other values leave the reinforcement and targets as they are, though the
        ' four role scores are still cleared.
        Dim ShadowType As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 531, 2)))

        ModelType = CInt(Val(game.Data.StringListObj(se1_ModelClass).GetData(0, modelId, 1)))

        ' IsHELI covers model types 111 to 119. It picks MaxSpeed3 as the optimum, the helicopter
        ' fuel formula and bands, a one-third range cut, raised hard values and the lift of combat
        ' modifiers.
        Dim IsHELI As Boolean = False
        If ModelType >= 111 And ModelType <= 119 Then
            IsHELI = True
        End If

        ' Example: EnginePower 1000, ModelWeight 4000 gives 0.25 ^ 0.6 = 0.435, so 44.
        Dim HPRatio As Integer = CInt(((EnginePower / ModelWeight) ^ 0.6) * 100)
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "EnginePower divided and modified by Weight and Gravity", "Horesepower:Weight Ratio%", HPRatio.ToString)
        End If
        ' Column 510 is written back so the stored model row carries the ratio. The later speed,
        ' takeoff and dogfight formulas use the local HPRatio, not this cell.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 510, 2, HPRatio, True)

        ' Example: 4000 kg on 20 m2 gives 200.
        Dim Wingload1 As Integer = CInt(ModelWeight / WingArea)
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Weight modified by Gravity divided by Wingarea", "Wingload", Wingload1.ToString)
        End If
        ' Column 511 stores the rounded load, and the later turning and agility formulas use the
        ' same rounded integer. A load of 199.6 therefore acts as 200 everywhere.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 511, 2, Wingload1, True)

        ' At pressure 1000 and Altitude up to 52, the altitude factor is held at 1, giving 1235 ×
        ' 0.7 = 864.5, which CInt rounds to 864. At Altitude 60 the factor is 5.
        Dim CriticalSpeed As Integer = CInt(1235 * (AvAirPressure / 1000) * 0.7 * Math.Max(1, (Altitude - 50) / 2) * Math.Sqrt(1000 / AvAirPressure))
        ' Below 50 the speed drops by sqrt(Altitude × 2 / 100). Example: Altitude 25 gives ×
        ' 0.707.
        If Altitude < 50 Then
            Dim AltENgRat As Double = (Altitude * 2 / 100) ^ 0.5
            CriticalSpeed = CInt(CriticalSpeed * AltENgRat)
        End If
        ' This divides by about sqrt(pressure / 1000), so thinner air raises it. Example: pressure
        ' 250 gives Temp 500 and doubles the speed, capped at 10000.
        If AvAirPressure < 1000 Then
            Temp = AvAirPressure
            Temp = CInt(Math.Sqrt(Temp) * 31.62)
            If Temp < 10 Then Temp = 10
            CriticalSpeed = CInt((CriticalSpeed * 1000) / Temp)
            If CriticalSpeed > 10000 Then CriticalSpeed = 10000
        End If

        ' These multipliers act after the 10000 cap, so the stored CriticalSpeed can exceed 10000,
        ' up to 25 times it when PressureRating is below 1.
        If PressureRating < 1 Then
            CriticalSpeed = CriticalSpeed * 25
        ElseIf PressureRating <= 30 Then
            CriticalSpeed = CriticalSpeed * 15
        ElseIf PressureRating <= 70 Then
            CriticalSpeed = CriticalSpeed * 8
        ElseIf PressureRating <= 120 Then
            CriticalSpeed = CriticalSpeed * 4
        ElseIf PressureRating <= 180 Then
            CriticalSpeed = CriticalSpeed * 2
        ElseIf PressureRating <= 250 Then
            CriticalSpeed = CInt(CriticalSpeed * 1.6)
        ElseIf PressureRating <= 350 Then
            CriticalSpeed = CInt(CriticalSpeed * 1.3)
        ElseIf PressureRating <= 450 Then
            CriticalSpeed = CInt(CriticalSpeed * 1.1)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Air Pressure and Aerodynamic Rating (if above 50)", "Critical Speed", CriticalSpeed.ToString)
        End If
        ' The stored and logged CriticalSpeed is the banded value. That same value caps MaxSpeed2
        ' and MaxSpeed3 below through Math.Min, so a high multiplier there lets MaxSpeed pass
        ' through instead.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 512, 2, CriticalSpeed, True)

        ' Uses both the model's own Gravity (column 506) and the world AvGravity. Halving
        ' AvGravity doubles the result.
        Dim MaxSpeed As Integer = CInt((Math.Sqrt(Wingload1 * HPRatio / 100) * (15 / (Gravity / 100)) * (Altitude / 100) * 0.1) ^ 0.2 * ((HPRatio / 100) * ((Altitude / 100) ^ 0.2)) * (100000 / AvGravity))

        ' Of the three speed variants, only the one matching the engine class is logged, but all
        ' three are stored in columns 513 to 515.
        If se1_Weapons > -1 And EngineType < 1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Wingload, HorsePower:Weight Ratio, Height,Aerodynamic Rat and Gravity", "Maximum Speed", MaxSpeed.ToString)
        End If
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 513, 2, MaxSpeed, True)

        ' Example: min 3000 at pressure 500 gives 1500.
        Dim MaxSpeed2 As Integer = CInt(Math.Min(MaxSpeed, CriticalSpeed) * (AvAirPressure / 1000))
        If se1_Weapons > -1 And EngineType > 0 And Not IsHELI Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Wingload, HorsePower:Weight Ratio, Height,Aerodynamic Rat and Gravity", "Maximum Speed", MaxSpeed2.ToString)
        End If
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 514, 2, MaxSpeed2, True)

        ' Example: min 2500 at pressure 1000 gives 50 × 14 = 700.
        Dim MaxSpeed3 As Integer = CInt(Math.Sqrt(Math.Min(MaxSpeed, CriticalSpeed)) * 14 * (AvAirPressure / 1000))
        If se1_Weapons > -1 And IsHELI Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Wingload, HorsePower:Weight Ratio, Height,Aerodynamic Rat and Gravity", "Maximum Speed", MaxSpeed3.ToString)
        End If
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 515, 2, MaxSpeed3, True)

        'Flightpath speed
        Dim AirspeedOptimum As Integer
        If EngineType < 1 Then
            AirspeedOptimum = MaxSpeed
        ElseIf IsHELI Then
            AirspeedOptimum = MaxSpeed3
        Else
            AirspeedOptimum = MaxSpeed2
        End If
        ' Rockets add Altitude percent and scale by sqrt(1000 / pressure). Example: Altitude 50
        ' and pressure 250 give × 1.5 × 2.
        If EngineType < 1 Then
            AirspeedOptimum = AirspeedOptimum + CInt(AirspeedOptimum * Altitude / 100)
            AirspeedOptimum = CInt(AirspeedOptimum * Math.Sqrt(1000 / AvAirPressure))
        End If
        ' Only EngineType exactly 1 is cut by pressure band. The + 1 keeps it at least 1, and
        ' above 420 it is unchanged.
        If EngineType = 1 Then
            If PressureRating <= 0 Then
                AirspeedOptimum = 1
            ElseIf PressureRating <= 25 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.01) + 1
            ElseIf PressureRating <= 50 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.05) + 1
            ElseIf PressureRating <= 90 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.1) + 1
            ElseIf PressureRating <= 130 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.2) + 1
            ElseIf PressureRating <= 180 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.35) + 1
            ElseIf PressureRating <= 240 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.52) + 1
            ElseIf PressureRating <= 320 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.7) + 1
            ElseIf PressureRating <= 420 Then
                AirspeedOptimum = CInt(AirspeedOptimum * 0.9) + 1
            End If
        End If
        ' Each band compresses the value already compressed by the band before, so the order
        ' matters. Example: 7000 becomes 5000 + 1800 = 6800, then 6000 + 560 = 6560. 10000 is a
        ' hard ceiling.
        If AirspeedOptimum > 5000 Then AirspeedOptimum = 5000 + CInt((AirspeedOptimum - 5000) * 0.9)
        If AirspeedOptimum > 6000 Then AirspeedOptimum = 6000 + CInt((AirspeedOptimum - 6000) * 0.7)
        If AirspeedOptimum > 7000 Then AirspeedOptimum = 7000 + CInt((AirspeedOptimum - 7000) * 0.45)
        If AirspeedOptimum > 8000 Then AirspeedOptimum = 8000 + CInt((AirspeedOptimum - 8000) * 0.2)
        If AirspeedOptimum > 9000 Then AirspeedOptimum = 9000 + CInt((AirspeedOptimum - 9000) * 0.05)
        If AirspeedOptimum > 10000 Then AirspeedOptimum = 10000

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Finalizing and auxilliary calculations", "Maximum Speed", AirspeedOptimum.ToString)
        End If
        ' Column 516 gets the optimum after the caps. Every later step (takeoff, economy, ground
        ' speed, range and dogfight) starts from this capped value rather than from MaxSpeed.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 516, 2, AirspeedOptimum, True)

        ' Example at pressure 1000: 4000 kg, 20 m2, gravity 100 and HPRatio 44 give 58.2 / 4.34 ×
        ' 9.4 = 126.1, plus 10 / 0.44 = 22.7, so 149.
        Dim TakeoffSpeed As Integer
        ' Below pressure 100, wing area is ignored and the result is a multiple of 10.
        If AvAirPressure < 100 Then
            ' Example: 4000 kg at gravity 100 gives 4000 ^ 0.49 = 58.2, so 58 × 10 = 580.
            TakeoffSpeed = CInt((ModelWeight ^ 0.49) * AvGravity / 100) * 10
        Else
            ' The divisor is capped at 0.5, so the added term is at least 20. Example: HPRatio 30
            ' gives 10 / 0.3, about 33.
            TakeoffSpeed = CInt((ModelWeight ^ 0.49) * AvGravity / 100 / ((WingArea ^ 0.49) * AvAirPressure / 1000) * 9.4 + 10 / Math.Min(0.5, HPRatio / 100))
        End If

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Air Pressure and Aerodynamic Rating (if above 50)", "Takeoff Speed", TakeoffSpeed.ToString)
        End If
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 517, 2, TakeoffSpeed, True)

        ' For EngineType 2 or more, the first term is at least AirspeedOptimum and the other term
        ' never exceeds it, so EconSpeed equals the optimum. For EngineType 1 it is at least half
        ' of it. Example, EngineType 1, optimum 600, takeoff 200, pressure 1000: min(540, 864.5) =
        ' 540, which beats 166 and 300, so 540.
        Dim EconSpeed As Integer = CInt(Math.Max(AirspeedOptimum / 2 * EngineType, Math.Min(AirspeedOptimum, Math.Max(0.83 * TakeoffSpeed, Math.Min(AirspeedOptimum - 60, 1235 * AvAirPressure / 1000 * 0.7)))))
        ' An EconSpeed below 1.1 × takeoff is raised to that, but never above the optimum.
        If EconSpeed < 1.1 * TakeoffSpeed And AirspeedOptimum >= TakeoffSpeed Then
            EconSpeed = Math.Min(CInt(1.1 * TakeoffSpeed), AirspeedOptimum)
        End If
        ' Only exactly 0 is overridden. A negative EngineType, which the other steps treat as a
        ' rocket, keeps the value from above.
        If EngineType = 0 Then
            EconSpeed = CInt(AirspeedOptimum / 2)
        End If

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Takeoff Speed, Maximum Speed and Air Pressure", "Economical Speed", EconSpeed.ToString)
        End If
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 518, 2, EconSpeed, True)

        'Maximum Ground Speed
        Dim Friction As Single = 1 - CSng(AvGravity / 1000)
        ' With gravity 100 the exponent is 0.9, so an optimum of 1000 gives (501 + 1000) / 2 =
        ' 751. Higher gravity lowers the exponent and with it the ground speed.
        Dim MaxGroundSpeed As Integer = CInt(((AirspeedOptimum ^ Friction) + AirspeedOptimum) / 2)

        ' Example: Altitude 50 at pressure 250 gives 200, compressed to 180. The cap is 400.
        Dim AirAP As Integer = Altitude
        AirAP = CInt((AirAP * 1000) / AvAirPressure)
        If AirAP > 100 Then AirAP = 100 + CInt((AirAP - 100) * 0.8)
        If AirAP > 200 Then AirAP = 200 + CInt((AirAP - 200) * 0.5)
        If AirAP > 300 Then AirAP = 300 + CInt((AirAP - 300) * 0.3)
        If AirAP > 400 Then AirAP = 400
        ' Example: gravity 100 and AirAP 100 give 600, plus 1000 ^ 0.75 = 178, so 778.
        Dim MaxSpeed4 As Integer = CInt(600 * (100 / AvGravity) * (AirAP / 100))
        MaxSpeed4 = MaxSpeed4 + CInt(AirspeedOptimum ^ 0.75)
        ' This can only lower the ground speed, never raise it.
        If MaxSpeed4 < MaxGroundSpeed Then MaxGroundSpeed = MaxSpeed4
        ' Helicopters, VTOL engines and thopters keep the full optimum on the ground.
        If IsHELI Or VTOLEngine > 0 Then MaxGroundSpeed = AirspeedOptimum
        If ModelType >= 121 And ModelType <= 129 Then MaxGroundSpeed = AirspeedOptimum

        If se1_Weapons > -1 Then
            ' MaxSpeed4 is only logged; column 536 stores MaxGroundSpeed.
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Friction, Aerodynamism, Air Pressure and Gravity", "Critical Ground Speed", MaxSpeed4.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Friction, Critical Ground Speed and notably Gravity", "Maximum Ground Speed", MaxGroundSpeed.ToString)
        End If
        ' Column 536 is written after the helicopter, VTOL and type overrides, so it holds the
        ' final ground speed, not MaxSpeed4.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 536, 2, MaxGroundSpeed, True)

        ' Diff stays ModelWeight for rockets and whenever MaxFuel is not positive.
        Dim Diff As Integer = ModelWeight
        ' DiffHex holds the fuel capacity scaled by NrTeams, and only the engine branch uses it.
        Dim DiffHex As Integer
        Dim MaxFuel As Single
        Dim MaxDistance As Integer
        Dim PressureDiff As Integer
        Dim PressureDiff2 As Integer
        ' Engines above 0 use the wing-area fuel model and the weight bands. Rockets and
        ' EngineType 0 take the simpler formula in the Else branch, with Diff left at ModelWeight.
        If EngineType > 0 Then
            Diff = ModelWeight
            ' Example: 4000 kg, 20 m2, gravity 100 and pressure 1000 give 4000 / (219.7 + 400) =
            ' 6.45, so Diff = sqrt(1.61) × 4000, about 5081, before the bands.
            MaxFuel = CSng(ModelWeight * AvGravity / 100 / (((WingArea ^ 1.8) + WingArea * 20) * AvAirPressure / 1000))
            If IsHELI Then
                ' Helicopters drop the linear wing term and use exponent 1.7. For the same
                ' positive wing area MaxFuel is therefore larger, and Diff rises with it.
                MaxFuel = CSng(ModelWeight * AvGravity / 100 / ((WingArea ^ 1.7) * AvAirPressure / 1000))
            End If
            If MaxFuel > 0 Then
                Diff = CInt(Math.Sqrt(MaxFuel / 4) * ModelWeight)
                ' Only the excess over each threshold is raised to a power just below 1, band
                ' after band. Example, non-helicopter 2000: 1000 ^ 0.995 = 966, so 1966.
                If IsHELI Then
                    ' Helicopter bands start at 7000, 14000 and 25000 only. A helicopter Diff
                    ' below 7000 passes unchanged, while a plane's is already damped above 1000.
                    If Diff > 7000 Then
                        Temp = Diff - 7000
                        Temp2 = CInt(Temp ^ 0.995)
                        Diff = Temp2 + 7000
                    End If
                    If Diff > 14000 Then
                        Temp = Diff - 14000
                        Temp2 = CInt(Temp ^ 0.99)
                        Diff = Temp2 + 14000
                    End If
                    If Diff > 25000 Then
                        Temp = Diff - 25000
                        Temp2 = CInt(Temp ^ 0.985)
                        Diff = Temp2 + 25000
                    End If
                ElseIf EngineType > 0 Then
                    If Diff > 1000 Then
                        Temp = Diff - 1000
                        Temp2 = CInt(Temp ^ 0.995)
                        Diff = Temp2 + 1000
                    End If
                    If Diff > 3000 Then
                        Temp = Diff - 3000
                        Temp2 = CInt(Temp ^ 0.99)
                        Diff = Temp2 + 3000
                    End If
                    If Diff > 7000 Then
                        Temp = Diff - 7000
                        Temp2 = CInt(Temp ^ 0.98)
                        Diff = Temp2 + 7000
                    End If
                    If Diff > 14000 Then
                        Temp = Diff - 14000
                        Temp2 = CInt(Temp ^ 0.97)
                        Diff = Temp2 + 14000
                    End If
                    If Diff > 25000 Then
                        Temp = Diff - 25000
                        Temp2 = CInt(Temp ^ 0.96)
                        Diff = Temp2 + 25000
                    End If
                End If
            End If

            ' Example: Fuelcapa 1000 with NrTeams 50 gives 1000 + 2000 = 3000.
            DiffHex = Fuelcapa
            DiffHex = DiffHex + CInt(DiffHex * NrTeams / 25)
            ' At NrTeams 100 the last factor is 1. A larger Diff shortens range.
            MaxDistance = CInt(((EnginePower / Diff) ^ 0.9) * (DiffHex / Diff) * (DiffHex / EnginePower) * EconSpeed * 180 * ((NrTeams / 100) ^ 1.1))
            If IsHELI Then
                ' Example: 900 km becomes CInt(594) = 594. This cut comes before the pressure
                ' scaling, the AI bonus and the caps.
                MaxDistance = CInt(MaxDistance * 0.66)
            End If

            PressureDiff = AvGravity - CInt(AvAirPressure / 10)
            ' Only when gravity exceeds pressure / 10. Example: pressure 500 and gravity 100 scale
            ' by 50 / 100, halving range.
            If CInt(Val(game.Data.Designer)) >= 193 AndAlso PressureDiff > 0 AndAlso ModelType >= 121 And ModelType <= 123 Then
                MaxDistance = CInt((MaxDistance * CInt(AvAirPressure / 10)) / AvGravity)
            End If
            ' The AI bonus comes before the soft caps, so it is compressed too.
            If game.Data.RegimeObj(regNr).AI Then
                MaxDistance = MaxDistance + CInt(MaxDistance * (20 / 100))
            End If
            MaxDistance = CInt(CSng((MaxDistance * 1)))
            ' Example: 8000 becomes 7700, then 7525. 16000 is a hard ceiling.
            If MaxDistance > 5000 Then MaxDistance = 5000 + CInt((MaxDistance - 5000) * 0.9)
            If MaxDistance > 7000 Then MaxDistance = 7000 + CInt((MaxDistance - 7000) * 0.75)
            If MaxDistance > 9000 Then MaxDistance = 9000 + CInt((MaxDistance - 9000) * 0.6)
            If MaxDistance > 11000 Then MaxDistance = 11000 + CInt((MaxDistance - 11000) * 0.4)
            If MaxDistance > 13000 Then MaxDistance = 13000 + CInt((MaxDistance - 13000) * 0.2)
            If MaxDistance > 16000 Then MaxDistance = 16000

            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Engine Power/Efficiency and FuelCap and Gravity", "Maximum Distance", MaxDistance.ToString)
            End If
        Else
            ' Diff is ModelWeight here, so EnginePower cancels, leaving Fuelcapa / ModelWeight.
            MaxDistance = CInt(EnginePower / Diff * (Fuelcapa / EnginePower) * EconSpeed * 120 * (NrTeams / 100) * (100 / AvGravity) * 0.05)
            ' With Fuelcapa 1000, ModelWeight 4000, EconSpeed 500, NrTeams 100 and gravity 100,
            ' the formula above gives 0.25 × 500 × 120 × 0.05 = 750 km.
            MaxDistance = CInt(CSng((MaxDistance * 1)))
            ' Range is cut when pressure / 10 exceeds gravity, by at most 90%. Example: pressure
            ' 1000 and gravity 50 give 50, then 98, halved to 49, compressed to 45, so a 45% cut.
            PressureDiff2 = CInt(AvAirPressure / 10) - AvGravity
            If PressureDiff2 > 0 Then
                PressureDiff2 = CInt((PressureDiff2 * 100) / (AvGravity + 1))
                PressureDiff2 = CInt(PressureDiff2 / 2)
                If PressureDiff2 > 0 Then
                    If PressureDiff2 > 30 Then PressureDiff2 = 30 + CInt((PressureDiff2 - 30) * 0.8)
                    If PressureDiff2 > 50 Then PressureDiff2 = 50 + CInt((PressureDiff2 - 50) * 0.6)
                    If PressureDiff2 > 70 Then PressureDiff2 = 70 + CInt((PressureDiff2 - 70) * 0.4)
                    If PressureDiff2 > 80 Then PressureDiff2 = 80 + CInt((PressureDiff2 - 80) * 0.2)
                    If PressureDiff2 > 90 Then PressureDiff2 = 90
                    If PressureDiff2 > 0 Then MaxDistance = MaxDistance - CInt(MaxDistance * PressureDiff2 / 100)
                End If
            End If
            ' As in the engine branch, the AI 20% is added after the pressure cut and before the
            ' caps. Example: 750 becomes 900.
            If game.Data.RegimeObj(regNr).AI Then
                MaxDistance = MaxDistance + CInt(MaxDistance * (20 / 100))
            End If

            ' These soft caps repeat the engine branch's caps as separate code, so a change to one
            ' list does not reach the other.
            If MaxDistance > 5000 Then MaxDistance = 5000 + CInt((MaxDistance - 5000) * 0.9)
            If MaxDistance > 7000 Then MaxDistance = 7000 + CInt((MaxDistance - 7000) * 0.75)
            If MaxDistance > 9000 Then MaxDistance = 9000 + CInt((MaxDistance - 9000) * 0.6)
            If MaxDistance > 11000 Then MaxDistance = 11000 + CInt((MaxDistance - 11000) * 0.4)
            If MaxDistance > 13000 Then MaxDistance = 13000 + CInt((MaxDistance - 13000) * 0.2)
            If MaxDistance > 16000 Then MaxDistance = 16000

            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Engine Power/Efficiency and FuelCap and Gravity", "Maximum Distance", MaxDistance.ToString)
            End If
        End If

        Dim MinDist As Integer
        Dim MaxDist As Integer
        Dim OriDist As Integer
        ' The Engine Design result is clamped to [min(1000, original), max(6000, original)].
        ' Example: 5000 at design 150 gives 7500, clamped to 6000. 800 at design 50 gives 400,
        ' raised back to 800.
        If EngineDesign <> 100 And CInt(Val(game.Data.Designer)) >= 267 Then
            OriDist = MaxDistance
            MinDist = Math.Min(1000, OriDist)
            MaxDist = Math.Max(6000, OriDist)
            MaxDistance = CInt(MaxDistance * EngineDesign / 100)
            If MaxDistance > MaxDist Then MaxDistance = MaxDist
            If MaxDistance < MinDist Then MaxDistance = MinDist
            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Engine Design", "Maximum Distance", MaxDistance.ToString)
            End If
        End If

        ' Column 519 receives the distance after Engine Design. The hex range, the fuel-use text
        ' and the supply need all derive from this value.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 519, 2, MaxDistance, True)
        ' Kilometres become hexes at 400 km each, rounded up, with at least 1. Example: 3000 km
        ' gives 7.5, which rounds up to 8. Under 100 km the result is forced to 0.
        Dim NewRange As Integer = CInt(Math.Ceiling(Math.Max(MaxDistance / 400, 1)))
        If MaxDistance < 100 Then NewRange = 0
        If NewRange > 0 Then
            ' The hex count is turned into an AirAPRule and back, so the stored range is floor(100
            ' / rule). Example, 8 hexes: Temp2 = 25, LastDefMod = -25, rule = 10 - ceiling(-2.5) =
            ' 12, range = floor(100 / 12) = 8.
            If NewRange < 10 Then
                Temp = 10 - NewRange
                Temp2 = CInt((100 * Temp) / NewRange)
                Temp3 = 0 - Temp2
                LastDefMod = Temp3
                Temp = 10 - CInt(Math.Ceiling(10 * LastDefMod / 100))
                game.Data.SFTypeObj(typ).AirAPRule = Temp
            ElseIf NewRange > 10 Then
                Temp = NewRange - 10
                Temp2 = CInt((100 * Temp) / NewRange)
                LastDefMod = Temp2
                Temp = 10 - CInt(Math.Floor(10 * LastDefMod / 100))
                game.Data.SFTypeObj(typ).AirAPRule = Temp
            Else
                ' Exactly 10 hexes gives rule 10, so the range stays 10 and LastDefMod stays 0.
                game.Data.SFTypeObj(typ).AirAPRule = 10
            End If
            ' The floor of 1 keeps the division below valid and limits NewRange to 100.
            If game.Data.SFTypeObj(typ).AirAPRule < 1 Then game.Data.SFTypeObj(typ).AirAPRule = 1
            NewRange = CInt(Math.Floor(100 / game.Data.SFTypeObj(typ).AirAPRule))
        Else
            ' A range under 100 km gets rule 200 and 0 hexes; LastDefMod stays 0.
            game.Data.SFTypeObj(typ).AirAPRule = 200
            NewRange = 0
        End If

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for 200km sized Hexes and need for return flight", "Maximum Hex Range", NewRange.ToString)
        End If
        ' Column 520 holds the hex count after the round trip through AirAPRule, not the raw km /
        ' 400 figure.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 520, 2, NewRange, True)

        'Turning score
        Dim TurnScore As Integer = CInt((HPRatio / 100) * (HPRatio / 100) / Math.Sqrt(Wingload1) * 1600)
        'Agility score
        Dim AgilScore As Integer = CInt(Math.Sqrt(TurnScore) * (HPRatio / 100) * (HPRatio / 100) * 1000 / Math.Sqrt(Wingload1))
        'Dogfight score
        Dim DogfScore As Integer = CInt((AirspeedOptimum ^ 0.75) * Math.Sqrt(AgilScore))
        ' Model types not listed keep their score.
        If ModelType = 101 Then DogfScore = CInt(DogfScore * 0.8)
        If ModelType = 102 Then DogfScore = CInt(DogfScore * 1.33)
        If ModelType = 103 Then DogfScore = DogfScore * 1
        If ModelType = 104 Then DogfScore = CInt(DogfScore * 0.8)
        If ModelType = 105 Then DogfScore = CInt(DogfScore * 0.7)
        If ModelType = 106 Then DogfScore = CInt(DogfScore * 0.6)
        If ModelType = 107 Then DogfScore = CInt(DogfScore * 0.5)
        If ModelType = 108 Then DogfScore = CInt(DogfScore * 0.4)
        If ModelType = 111 Then DogfScore = CInt(DogfScore * 0.8)
        If ModelType = 112 Then DogfScore = CInt(DogfScore * 0.6)
        If ModelType = 113 Then DogfScore = CInt(DogfScore * 0.4)
        If ModelType = 121 Then DogfScore = DogfScore * 1
        If ModelType = 122 Then DogfScore = CInt(DogfScore * 0.9)
        If ModelType = 123 Then DogfScore = CInt(DogfScore * 0.8)
        ' The square root comes before the caps. Example: a raw 970 gives 31.
        DogfScore = CInt(Math.Sqrt(DogfScore))
        ' Example: 200 becomes 180, then 150 + CInt(19.5) = 170.
        If DogfScore > 100 Then DogfScore = 100 + CInt((DogfScore - 100) * 0.8)
        If DogfScore > 150 Then DogfScore = 150 + CInt((DogfScore - 150) * 0.65)
        If DogfScore > 200 Then DogfScore = 200 + CInt((DogfScore - 200) * 0.5)
        If DogfScore > 250 Then DogfScore = 250 + CInt((DogfScore - 250) * 0.35)
        If DogfScore > 300 Then DogfScore = 300 + CInt((DogfScore - 300) * 0.2)
        If DogfScore > 350 Then DogfScore = 350 + CInt((DogfScore - 350) * 0.1)
        If DogfScore > 400 Then DogfScore = 400

        ' These three model-data cells get DogfScore before the Engine Design step below. Column
        ' 523 keeps the unadjusted score, while SFTypeVar(13) receives the adjusted one.
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 521, 2, TurnScore, True)
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 522, 2, AgilScore, True)
        game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, 523, 2, DogfScore, True)
        ' SFTypeVar(22) and (23) take ModelSize and Altitude unchanged.
        game.Data.SFTypeObj(typ).SFTypeVar(22) = ModelSize
        game.Data.SFTypeObj(typ).SFTypeVar(23) = Altitude

        ' AI airbase needs drop to at most 1; VTOL then drops them to 0.
        If game.Data.RegimeObj(regNr).AI AndAlso MinAirbaseLevel > 1 Then
            MinAirbaseLevel = 1
        End If
        If VTOLEngine > 0 And MinAirbaseLevel > 0 Then
            MinAirbaseLevel = 0
            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "VTOL engine negates need for Airbase", "Minimum Airbase Level", MinAirbaseLevel.ToString)
            End If
        End If
        game.Data.SFTypeObj(typ).SFTypeVar(18) = MinAirbaseLevel

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for HorsePower:Weight Ratio and Wingload", "Turning Score", TurnScore.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Turning Score and Wingload", "Agility Score", AgilScore.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for ModelType, Agility Score and Maximum Speed", "Dogfight Score", DogfScore.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for ModelType, Agility Score and Maximum Speed", "Dogfight Score", DogfScore.ToString)
        End If

        ' Unlike distance, the Engine Design factor on DogfScore has no clamp and comes after the
        ' 400 cap. Example: 400 at design 120 becomes 480.
        If CInt(Val(game.Data.Designer)) >= 267 AndAlso EngineDesign <> 100 Then
            DogfScore = CInt(DogfScore * EngineDesign / 100)

            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "51", "Modified for Engine Design", "Dogfight Score", DogfScore.ToString)
            End If
        End If

        ' SFTypeVar(13) gets the dogfight score after Engine Design, while turning and agility
        ' match the model columns just written.
        game.Data.SFTypeObj(typ).SFTypeVar(11) = TurnScore
        game.Data.SFTypeObj(typ).SFTypeVar(12) = AgilScore
        game.Data.SFTypeObj(typ).SFTypeVar(13) = DogfScore
        game.Data.SFTypeObj(typ).SFTypeVar(15) = AirCrewAccom
        game.Data.SFTypeObj(typ).SFTypeVar(16) = AirMisAccom

        ' Defaults to 10; a positive V1 replaces it.
        CarrierRatio = 10
        ' SFTypeVar(71) receives the hex-conversion value. Examples: -25 for 8 hexes, 33 for 15
        ' hexes, and 0 for 10 hexes or a range under 100 km.
        game.Data.SFTypeObj(typ).SFTypeVar(71) = LastDefMod
        game.Data.SFTypeObj(typ).SFTypeVar(39) = ModelVar39
        game.Data.SFTypeObj(typ).SFTypeVar(43) = EngineModel

        ' Model columns override the SF type only when positive.
        If ModExclHex > 0 Then
            NaturalMovCost = ModExclHex
        End If
        If NewFirep > 0 Then
            FirepV = NewFirep
        End If
        If V1 > 0 Then
            CarrierRatio = V1
        End If

        ' ShadowType 281 to 286 each map to one FindReinf call with second argument 59 to 64. Any
        ' other ShadowType keeps the SF type's current ReinforcementType.
        If ShadowType = 281 Then ReinfTyp = game.Data.FindReinf("", 59, "Shadow Troops")
        If ShadowType = 282 Then ReinfTyp = game.Data.FindReinf("", 60, "Shadow Troops")
        If ShadowType = 283 Then ReinfTyp = game.Data.FindReinf("", 61, "Shadow Troops")
        If ShadowType = 284 Then ReinfTyp = game.Data.FindReinf("", 62, "Shadow Troops")
        If ShadowType = 285 Then ReinfTyp = game.Data.FindReinf("", 63, "Shadow Troops")
        If ShadowType = 286 Then ReinfTyp = game.Data.FindReinf("", 64, "Shadow Troops")

        ' This goes by the reinforcement id, not ShadowType, so a type already holding one of
        ' these reinforcements is also changed. FirepV 9 later triggers the high-altitude
        ' penalties to attack values and recon.
        If game.Data.ReinfId(ReinfTyp) = 59 Then
            FirepV = 8
            ShadowFlag = True
        End If
        If game.Data.ReinfId(ReinfTyp) = 60 Then
            FirepV = 8
            ShadowFlag = False
        End If
        If game.Data.ReinfId(ReinfTyp) = 61 Then
            FirepV = 8
            ShadowFlag = False
        End If
        If game.Data.ReinfId(ReinfTyp) = 62 Then
            FirepV = 8
            ShadowFlag = False
        End If
        If game.Data.ReinfId(ReinfTyp) = 63 Then
            FirepV = 9
            ShadowFlag = True
        End If
        If game.Data.ReinfId(ReinfTyp) = 64 Then
            FirepV = 9
            ShadowFlag = True
        End If

        ' All four role scores are cleared so only one can be set below.
        game.Data.SFTypeObj(typ).AIRoleScore(13) = 0
        game.Data.SFTypeObj(typ).AIRoleScore(14) = 0
        game.Data.SFTypeObj(typ).AIRoleScore(15) = 0
        game.Data.SFTypeObj(typ).AIRoleScore(16) = 0

        ' ShadowType 281 and 282 set role 13, 283 and 284 set role 14, 285 sets role 15 and 286
        ' sets role 16. Any other value leaves all four at 0.
        If ShadowType = 281 Or ShadowType = 282 Then
            game.Data.SFTypeObj(typ).AIRoleScore(13) = 100
        ElseIf ShadowType = 283 Or ShadowType = 284 Then
            game.Data.SFTypeObj(typ).AIRoleScore(14) = 100
        ElseIf ShadowType = 283 Or ShadowType = 285 Then
            game.Data.SFTypeObj(typ).AIRoleScore(15) = 100
        ElseIf ShadowType = 286 Then
            game.Data.SFTypeObj(typ).AIRoleScore(16) = 100
        End If

        ' Only indices 0 to 5, 8 and 9 are set; 6 and 7, and all entries for other ShadowTypes,
        ' are left as they are. Type 283 overwrites the defaults just set.
        For i As Integer = 0 To 9
            If ShadowType >= 281 And ShadowType <= 283 Then
                If i = 0 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 1 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 2 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 3 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 4 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 5 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 8 Then game.Data.SFTypeObj(typ).FavTarget(i) = 9
                If i = 9 Then game.Data.SFTypeObj(typ).FavTarget(i) = 8
                If ShadowType = 283 Then
                    If i = 0 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                    If i = 1 Then game.Data.SFTypeObj(typ).FavTarget(i) = 2
                    If i = 2 Then game.Data.SFTypeObj(typ).FavTarget(i) = 2
                    If i = 3 Then game.Data.SFTypeObj(typ).FavTarget(i) = 2
                    If i = 4 Then game.Data.SFTypeObj(typ).FavTarget(i) = 2
                    If i = 5 Then game.Data.SFTypeObj(typ).FavTarget(i) = 2
                    If i = 8 Then game.Data.SFTypeObj(typ).FavTarget(i) = 8
                    If i = 9 Then game.Data.SFTypeObj(typ).FavTarget(i) = 9
                End If
            ElseIf ShadowType = 284 Then
                If i = 0 Then game.Data.SFTypeObj(typ).FavTarget(i) = 2
                If i = 1 Then game.Data.SFTypeObj(typ).FavTarget(i) = 4
                If i = 2 Then game.Data.SFTypeObj(typ).FavTarget(i) = 3
                If i = 3 Then game.Data.SFTypeObj(typ).FavTarget(i) = 5
                If i = 4 Then game.Data.SFTypeObj(typ).FavTarget(i) = 5
                If i = 5 Then game.Data.SFTypeObj(typ).FavTarget(i) = 5
                If i = 8 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 9 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
            ElseIf ShadowType >= 285 Then
                If i = 0 Then game.Data.SFTypeObj(typ).FavTarget(i) = 4
                If i = 1 Then game.Data.SFTypeObj(typ).FavTarget(i) = 4
                If i = 2 Then game.Data.SFTypeObj(typ).FavTarget(i) = 4
                If i = 3 Then game.Data.SFTypeObj(typ).FavTarget(i) = 4
                If i = 4 Then game.Data.SFTypeObj(typ).FavTarget(i) = 4
                If i = 5 Then game.Data.SFTypeObj(typ).FavTarget(i) = 4
                If i = 8 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
                If i = 9 Then game.Data.SFTypeObj(typ).FavTarget(i) = 1
            End If
        Next i

        ' FirepV is written both to SFTypeVar(91) and to UnitGroup, so the two agree after this
        ' call.
        game.Data.SFTypeObj(typ).SFTypeVar(90) = NaturalMovCost
        game.Data.SFTypeObj(typ).SFTypeVar(91) = FirepV
        ' SFTypeVar(94) gets 10 unless model column 94 held a positive value.
        game.Data.SFTypeObj(typ).SFTypeVar(94) = CarrierRatio
        game.Data.SFTypeObj(typ).ReinforcementType = ReinfTyp
        game.Data.SFTypeObj(typ).BackBench = ShadowFlag
        game.Data.SFTypeObj(typ).UnitGroup = FirepV

        ' Example: 4000 kg gives 20 or 4, with at least 1.
        If CInt(Val(game.Data.Designer)) >= 82 Then
            game.Data.SFTypeObj(typ).Weight = Math.Max(1, CInt(Math.Ceiling(ModelWeight / 200)))
        Else
            game.Data.SFTypeObj(typ).Weight = Math.Max(1, CInt(Math.Ceiling(ModelWeight / 1000)))
        End If

        ' Example: ModelSize 20 gives 50.
        game.Data.SFTypeObj(typ).SFTypeVar(99) = 2 * ModelSize + 10

        ' The first match wins: rocket, helicopter, thopter, jet engine 321 to 355, then
        ' propeller.
        If EngineType < 1 Then
            SoundWav = "air/air_rocket.wav"
            ModelDescr = "rocket-aircraft"
        ElseIf IsHELI Then
            SoundWav = "air/air_helicopter.wav"
            ModelDescr = "helicopter"
        ElseIf ModelType >= 121 And ModelType <= 129 Then
            SoundWav = "air/air_thopter.wav"
            ModelDescr = "thopter"
        ElseIf EngineModel >= 321 And EngineModel <= 355 Then
            SoundWav = "air/air_jet.wav"
            ModelDescr = "jet-aircraft"
        Else
            SoundWav = "air/air_prop.wav"
            ModelDescr = "aircraft"
        End If
        game.Data.SFTypeObj(typ).MoveWAV = SoundWav

        ' The engine name is looked up in se1_ModelTypes by EngineModel. Length, weight, the
        ' description chosen above and HPRatio complete the sentence.
        Dim EngineTxt As String = game.Data.StringListObj(se1_ModelTypes).GetData(2, EngineModel, 3) & " gives this " & ModelLenght.ToString & " meter long, " & ModelWeight.ToString & "kg " & ModelDescr & " a Horsepower to Weight ratio of " & HPRatio.ToString & "%."

        ' WingSize from column 532 is used only for the wing sentence here. SFTypeVar(19) reads
        ' the same column again further down.
        Dim WingSize As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 532, 2)))
        ' AirArm stays Nothing outside 101 to 109; the return text checks for that.
        If ModelType >= 101 And ModelType <= 109 Then
            AirArm = "Its Wings are " & game.Data.StringListObj(se1_ModelTypes).GetData(2, WingSize, 3) & " and provide " & WingArea.ToString & " m2 wing area."
        End If
        ' Example: 3000 l over 1500 km gives 2, shown with at most one decimal.
        Dim FuelUse As Double = Math.Round(CSng(Fuelcapa / MaxDistance), 1)
        Dim AirSpeed As String = "It consumes " & FuelUse.ToString & " l of fuel per km, giving it an operational range of " & NewRange.ToString & " Hexes and can fly maximum " & MaxDistance.ToString & "km."

        Dim Firepower As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 2, 2)))
        Dim AirFirepower As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 525, 2)))
        Dim ArmourType As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 37, 2)))
        Dim GroundWeapon As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 41, 2)))
        Dim AirWeapon As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 534, 2)))
        Dim Attacks As Integer = 1
        Dim AntiInfBonus As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 12, 2)))
        Dim AntiTankBonus As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 11, 2)))

        ' QualityPct scales both firepowers. se1_DthAverage pins it at 100, as it does for
        ' EngineDesign and ArmourPct. Example: Firepower 200 at quality 80 becomes 160.
        Dim QualityPct As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 27, 2)))
        If game.EditObj.se1_DthAverage Then QualityPct = 100
        Firepower = CInt(Firepower * QualityPct / 100)
        AirFirepower = CInt(AirFirepower * QualityPct / 100)

        Dim Weapon1 As String
        Dim Weapon2 As String
        ' Weapon names come from se1_ModelTypes. A weapon id of 0 or less leaves the name empty,
        ' which drops the matching sentence from the returned text.
        If GroundWeapon > 0 Then
            Weapon1 = game.Data.StringListObj(se1_ModelTypes).GetData(2, GroundWeapon, 3)
        Else
            Weapon1 = ""
        End If
        If AirWeapon > 0 Then
            Weapon2 = game.Data.StringListObj(se1_ModelTypes).GetData(2, AirWeapon, 3)
        Else
            Weapon2 = ""
        End If

        ' All four ground values start as the quality-scaled Firepower, and both air values start
        ' as the quality-scaled AirFirepower.
        Dim SoftAttack As Integer = Firepower
        Dim SoftDefend As Integer = Firepower
        Dim HardAttack As Integer = Firepower
        Dim HardDefend As Integer = Firepower
        Dim AirLow As Integer = AirFirepower
        Dim AirHigh As Integer = AirFirepower

        ' Example: 100 becomes 125. This comes before the weapon-type divisions, so those act on
        ' the raised value.
        If IsHELI And CInt(Val(game.Data.Designer)) >= 229 Then
            HardAttack = CInt(HardAttack * 1.25)
            HardDefend = CInt(HardDefend * 1.25)
        End If

        ' These first rows log the values before any weapon adjustment, so the log shows where
        ' each chain starts.
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Soft Attack", SoftAttack.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Soft Defend", SoftDefend.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Hard Attack", HardAttack.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Hard Defend", HardDefend.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Based on Air Firepower", "Air Attack", AirLow.ToString)
        End If

        ' Soft values are quartered for ids 601 to 604. Hard values are cut to a fifth for 611 to
        ' 629, and soft values to a fifth for 631 to 639. Ids outside these ranges, including 605
        ' to 609, keep both. Example: soft 100 with weapon 601 becomes 25.
        If GroundWeapon > 0 Then
            If GroundWeapon >= 601 And GroundWeapon <= 604 Then
                HardAttack = CInt(HardAttack / 1)
                HardDefend = CInt(HardDefend / 1)
                SoftAttack = CInt(SoftAttack / 4)
                SoftDefend = CInt(SoftDefend / 4)
            End If
            If GroundWeapon >= 611 And GroundWeapon <= 629 Then
                HardAttack = CInt(HardAttack / 5)
                HardDefend = CInt(HardDefend / 5)
            End If
            If GroundWeapon >= 631 And GroundWeapon <= 639 Then
                SoftAttack = CInt(SoftAttack / 5)
                SoftDefend = CInt(SoftDefend / 5)
            End If
        End If

        ' When the air-to-air weapon is 501 to 529, the share of hard values owed to it,
        ' AirFirepower / (Firepower + AirFirepower), is cut to a quarter. With no ground weapon
        ' the whole hard value is treated this way. Example: hard 100, both firepowers 100, Temp
        ' 50, result 50 + CInt(12.5) = 62, since CInt rounds halves to even.
        If AirWeapon > 0 And Firepower > 0 AndAlso AirWeapon >= 501 And AirWeapon <= 529 Then
            If GroundWeapon > 0 Then
                Temp = CInt((HardAttack * AirFirepower) / (Firepower + AirFirepower))
            Else
                Temp = HardAttack
            End If
            HardAttack = HardAttack - Temp
            HardDefend = HardDefend - Temp
            HardAttack = HardAttack + CInt(Temp / 4)
            HardDefend = HardDefend + CInt(Temp / 4)
        End If

        ' Example: soft 100 becomes 66 and hard 100 becomes 33. This step follows the air-weapon
        ' share, so it acts on hard values already reduced there.
        If FirepV = 9 Then
            SoftAttack = CInt(SoftAttack * 0.66)
            SoftDefend = CInt(SoftDefend * 0.66)
            HardAttack = CInt(HardAttack * 0.33)
            HardDefend = CInt(HardDefend * 0.33)

            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "High Altitude Air gets -33% penalty.", "Soft Attack", SoftAttack.ToString)
            End If
            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "High Altitude Air gets -33% penalty.", "Soft Defend", SoftDefend.ToString)
            End If
            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "High Altitude Air gets -66% penalty.", "Hard Attack", HardAttack.ToString)
            End If
            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "High Altitude Air gets -66% penalty.", "Hard Defend", HardDefend.ToString)
            End If
        End If

        ' From here the soft pair share one value and the hard pair share one value, so the
        ' bonuses below move each pair together.
        SoftDefend = SoftAttack
        HardAttack = HardDefend
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Modified for Weapon Type", "Soft Attack", SoftAttack.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Modified for Weapon Type", "Hard Attack", HardAttack.ToString)
        End If

        ' The bonuses are percentages: 100 with 25 becomes 125, and a negative bonus lowers the
        ' value.
        SoftAttack = SoftAttack + CInt(SoftAttack * AntiInfBonus / 100)
        SoftDefend = SoftDefend + CInt(SoftDefend * AntiInfBonus / 100)
        HardAttack = HardAttack + CInt(HardAttack * AntiTankBonus / 100)
        HardDefend = HardDefend + CInt(HardDefend * AntiTankBonus / 100)

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Soft Attack", SoftAttack.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Soft Defend", SoftDefend.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Hard Attack", HardAttack.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Hard Defend", HardDefend.ToString)
        End If

        'POST COMBAT DIVIDER (MULTIPLE/HALF/LESS ATTACKS PER COMBAT)
        HIGH_ALTITUDE_AIR = False
        ' The attack count is driven by the largest of AirLow and the soft and hard attacks, taken
        ' after every bonus above.
        Temp = Math.Max(AirLow, Math.Max(SoftAttack, HardAttack))
        If AirLow >= Math.Max(SoftAttack, HardAttack) Then HIGH_ALTITUDE_AIR = True

        ' One attack per 2500 of the highest attack value, rounded up, with at least 1. Example:
        ' 6000 gives 3.
        Attacks = Math.Max(1, CInt(Math.Ceiling(Temp / 2500)))
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Base Attacks", "Attacks", Attacks.ToString)
        End If

        ' The per-attack value is 1 / Attacks times a falloff. Example: 3 attacks gives 0.333 ×
        ' 0.67 = 0.223, so 6000 becomes 1340 per attack, about 67% in total.
        Dim ShellM As Single
        ' With one attack ShellM is never set and nothing is divided. With two attacks each gets
        ' 0.5 × 0.75 = 0.375, 75% in total. At eight or more the total falls to 35% whatever the
        ' count.
        If Attacks > 1 Then
            ShellM = CSng(1 / Attacks)
            If Attacks = 2 Then ShellM = CSng(ShellM * 0.75)
            If Attacks = 3 Then ShellM = CSng(ShellM * 0.67)
            If Attacks = 4 Then ShellM = CSng(ShellM * 0.58)
            If Attacks = 5 Then ShellM = CSng(ShellM * 0.5)
            If Attacks = 6 Then ShellM = CSng(ShellM * 0.45)
            If Attacks = 7 Then ShellM = CSng(ShellM * 0.4)
            If Attacks >= 8 Then ShellM = CSng(ShellM * 0.35)
            SoftAttack = CInt(SoftAttack * ShellM)
            SoftDefend = CInt(SoftDefend * ShellM)
            HardAttack = CInt(HardAttack * ShellM)
            HardDefend = CInt(HardDefend * ShellM)
            AirLow = CInt(AirLow * ShellM)
        End If

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + Attacks.ToString + ") Divider", "Soft Attack", SoftAttack.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + Attacks.ToString + ") Divider", "Soft Defend", SoftDefend.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + Attacks.ToString + ") Divider", "Hard Attack", HardAttack.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + Attacks.ToString + ") Divider", "Hard Defend", HardDefend.ToString)
        End If
        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + Attacks.ToString + ") Divider", "Air Low", AirLow.ToString)
        End If

        ' AirHigh is copied after the multiple-attack divider, so it starts equal to the divided
        ' AirLow.
        AirHigh = AirLow
        'Adjust for Airpressure
        If CintVal(game.Data.Designer) >= 188 Then
            Dim se_SE_Random As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
            Dim seAver As Integer = CInt(Val(game.Data.StringListObj(se_SE_Random).GetData(0, 17, 2)))
            Dim seAvAirVeh_Pressure As Integer = CInt(Val(game.Data.StringListObj(se_SE_Random).GetData(0, 21, 2)))

            Dim AirCrologic As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 201, 2)))
            Dim AirDropTarget As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 202, 2)))
            Dim AirSatTarget As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 203, 2)))

            ' Only for models with column 201 set and neither 202 nor 203.
            If AirCrologic > 0 And AirDropTarget < 1 And AirSatTarget < 1 Then
                If seAvAirVeh_Pressure < 1000 Then
                    ' Example: pressure 600 adds 40%.
                    AirLow = AirLow + CInt(AirLow * (1000 - seAvAirVeh_Pressure) / 1000)
                    AirHigh = AirHigh + CInt(AirHigh * (1000 - seAvAirVeh_Pressure) / 1000)
                    If se1_Weapons > -1 Then
                        game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Low Air", AirLow.ToString)
                    End If
                    If se1_Weapons > -1 Then
                        game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "High Air", AirHigh.ToString)
                    End If
                End If

                ' Pressures from 1000 to 1050 leave air values unchanged.
                If seAvAirVeh_Pressure > 1050 Then
                    Dim seAverA_Pressure As Single = 0.98

                    ' Bands: below 1100 gives × 0.98, below 1200 × 0.95, up to 1300 × 0.9, up to
                    ' 1500 × 0.85, up to 1750 × 0.8, up to 2050 × 0.75, and above that × 0.7.
                    ' Example: 1400 takes 200 to 170.
                    If seAvAirVeh_Pressure < 1100 Then
                        seAverA_Pressure = 0.98
                    ElseIf seAvAirVeh_Pressure < 1200 Then
                        seAverA_Pressure = 0.95
                    ElseIf seAvAirVeh_Pressure <= 1300 Then
                        seAverA_Pressure = 0.9
                    ElseIf seAvAirVeh_Pressure <= 1500 Then
                        seAverA_Pressure = 0.85
                    ElseIf seAvAirVeh_Pressure <= 1750 Then
                        seAverA_Pressure = 0.8
                    ElseIf seAvAirVeh_Pressure <= 2050 Then
                        seAverA_Pressure = 0.75
                    Else
                        seAverA_Pressure = 0.7
                    End If

                    AirLow = CInt(AirLow * seAverA_Pressure)
                    AirHigh = CInt(AirHigh * seAverA_Pressure)
                    If se1_Weapons > -1 Then
                        game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Low Air", AirLow.ToString)
                    End If
                    If se1_Weapons > -1 Then
                        game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "High Air", AirHigh.ToString)
                    End If
                End If
            End If
        End If

        ' Each pair was modified together from the point it was made equal, so SFTypeVar(30)
        ' equals (31), and (32) equals (33).
        game.Data.SFTypeObj(typ).SFTypeVar(30) = SoftAttack
        game.Data.SFTypeObj(typ).SFTypeVar(31) = SoftDefend
        game.Data.SFTypeObj(typ).SFTypeVar(32) = HardAttack
        game.Data.SFTypeObj(typ).SFTypeVar(33) = HardDefend
        game.Data.SFTypeObj(typ).SFTypeVar(14) = AirLow
        game.Data.SFTypeObj(typ).SFTypeVar(21) = AirHigh

        If Attacks > 0 Then
            game.Data.SFTypeObj(typ).SFTypeVar(75) = Attacks
        End If

        ' The raw weapon and armour ids are stored. SFTypeVar(20) is written again further down
        ' from the same column 534.
        game.Data.SFTypeObj(typ).SFTypeVar(37) = ArmourType
        game.Data.SFTypeObj(typ).SFTypeVar(41) = GroundWeapon
        game.Data.SFTypeObj(typ).SFTypeVar(20) = AirWeapon

        SoundWav = ""
        ' Later lines overwrite earlier ones, so the last matching weapon sets the sound.
        If (GroundWeapon >= 40 And GroundWeapon <= 49) Or (GroundWeapon >= 50 And GroundWeapon <= 59) Or (GroundWeapon >= 140 And GroundWeapon <= 149) Or (AirWeapon >= 501 And AirWeapon <= 539) Then
            ' Because the ground checks repeat in each group, a ground weapon of 50 or 140 ends as
            ' mg_slug.wav even when an earlier air-weapon match set another sound.
            If AirWeapon = 501 Or GroundWeapon = 50 Or GroundWeapon = 140 Then SoundWav = "mg_slug.wav"
            If AirWeapon = 502 Or GroundWeapon = 51 Or GroundWeapon = 141 Then SoundWav = "mg_slug2.wav"
            If AirWeapon = 503 Or GroundWeapon = 52 Or GroundWeapon = 142 Then SoundWav = "mg_highspeed.wav"
            If AirWeapon = 504 Or GroundWeapon = 54 Or GroundWeapon = 144 Then SoundWav = "mg_gauss.wav"
            If AirWeapon = 505 Or GroundWeapon = 55 Or GroundWeapon = 145 Then SoundWav = "mg_gauss.wav"

            If AirWeapon = 510 Or GroundWeapon = 50 Or GroundWeapon = 140 Then SoundWav = "mg_slug.wav"
            If AirWeapon = 511 Or GroundWeapon = 51 Or GroundWeapon = 141 Then SoundWav = "mg_slug2.wav"
            If AirWeapon = 512 Or GroundWeapon = 52 Or GroundWeapon = 142 Then SoundWav = "mg_highspeed.wav"
            If AirWeapon = 513 Or GroundWeapon = 54 Or GroundWeapon = 144 Then SoundWav = "mg_gauss.wav"
            If AirWeapon = 514 Or GroundWeapon = 55 Or GroundWeapon = 145 Then SoundWav = "mg_gauss.wav"

            If AirWeapon = 521 Or GroundWeapon = 50 Or GroundWeapon = 140 Then SoundWav = "mg_slug.wav"
            If AirWeapon = 522 Or GroundWeapon = 51 Or GroundWeapon = 141 Then SoundWav = "mg_slug2.wav"
            If AirWeapon = 523 Or GroundWeapon = 52 Or GroundWeapon = 142 Then SoundWav = "mg_highspeed.wav"
            If AirWeapon = 524 Or GroundWeapon = 54 Or GroundWeapon = 144 Then SoundWav = "mg_gauss.wav"
            If AirWeapon = 525 Or GroundWeapon = 55 Or GroundWeapon = 145 Then SoundWav = "mg_gauss.wav"
        ElseIf AirWeapon >= 531 And AirWeapon <= 539 Then
            SoundWav = "rocket.wav"
        End If

        ' Bombs take over the sound when AirFirepower is below half the quality-scaled Firepower.
        If AirFirepower < (Firepower / 2) Then
            ' These ranges use "<" at their top, so ground weapons 629 and 639 keep the sound
            ' chosen above. When nothing matches, BattleWAV is stored as the empty SoundWav.
            If GroundWeapon >= 601 And GroundWeapon <= 609 Then SoundWav = "bomb.wav"
            If GroundWeapon >= 611 And GroundWeapon < 629 Then SoundWav = "bomb.wav"
            If GroundWeapon >= 630 And GroundWeapon < 639 Then SoundWav = "precision.wav"
        End If

        game.Data.SFTypeObj(typ).BattleWAV = SoundWav
        ' Example: range 160 gives 2, and 59 gives 0.
        game.Data.SFTypeObj(typ).CarryCap = Math.Max(0, CInt(Math.Floor((CarrierRange + 40) / 100)))

        ' Column 4 is scaled by the armour percentage. Example: 300 at 80 becomes 240.
        Dim BaseHP As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 4, 2)))
        Dim ReconBase As Integer = 1
        Dim SupBase As Integer = 0
        Dim StrCol13 As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 13, 2)))
        Dim ArmourPct As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 26, 2)))
        If game.EditObj.se1_DthAverage Then ArmourPct = 100
        BaseHP = CInt(BaseHP * ArmourPct / 100)

        ' Example: size 20 adds floor(4.47) × 50 = 200.
        Dim HitPoints As Integer = BaseHP + CInt(Math.Floor(Math.Sqrt(ModelSize)) * 50)

        ' Example: size 20 adds 30 + 30 + 60 = 120.
        If CInt(Val(game.Data.Designer)) >= 193 AndAlso ModelType >= 102 And ModelType <= 109 Then
            HitPoints = HitPoints + 30
            If ModelSize >= 10 Then HitPoints = HitPoints + 30
            If ModelSize >= 20 Then HitPoints = HitPoints + 60
            If ModelSize >= 40 Then HitPoints = HitPoints + 120
        End If

        ' Example for type 103 of size 20 past Designer 193: 240 + 200 + 120 + 25 = 585.
        HitPoints = HitPoints + 25
        ' BasHP is a copy, so SFTypeVar(34) and (40) receive the same hit points.
        Dim BasHP As Integer = HitPoints

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Size, Armour Strength and Small Arms Protection Points", "Hitpoints", HitPoints.ToString)
        End If

        Dim BTarget As Integer = 0
        game.Data.SFTypeObj(typ).SFTypeVar(34) = HitPoints
        game.Data.SFTypeObj(typ).SFTypeVar(40) = BasHP
        ' ReconBase 1, SupBase 0 and BTarget 0 are fixed values in this routine, whatever the
        ' model.
        game.Data.SFTypeObj(typ).SFTypeVar(38) = ReconBase
        game.Data.SFTypeObj(typ).SFTypeVar(42) = SupBase
        game.Data.SFTypeObj(typ).SFTypeVar(76) = BTarget

        ' Example: column 72 at 100 becomes 33 for FirepV 9. Other types store the column
        ' unchanged.
        Dim ReconPoints As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 72, 2)))
        If FirepV = 9 Then
            ReconPoints = CInt(ReconPoints / 3)
            If se1_Weapons > -1 Then
                game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Recon reduction due to High Altitude", "Recon Points", ReconPoints.ToString)
            End If
        End If
        game.Data.SFTypeObj(typ).SFTypeVar(72) = ReconPoints

        ' For AI regimes, model columns 402 to 408 are cut by a percentage and written back before
        ' SFTypeVar(62) to (68) read them, so AI types get the reduced values. The cut is applied
        ' to what is already stored, so each further call reduces it again. A TechLevel between
        ' the listed steps, such as 15, leaves Temp2 at 0 and skips the cut.
        If game.Data.RegimeObj(regNr).AI Then
            ' Theater 2 is tested first, so its percentages apply whatever the ModelType. Model
            ' types 131 to 133 and types 9 or below have their own tables, and every other type
            ' uses the last. Example: type 101 at TechLevel 20 cuts 50%, so 80 becomes 40.
            Dim TechLevel As Integer = CInt(Val(game.Data.StringListObj(SE1_Movement).GetData(0, 42, 2)))
            For idx = 402 To 408
                Temp = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, idx, 2)))
                Temp2 = 0
                If game.Data.SFTypeObj(typ).Theater = 2 Then
                    If TechLevel = 0 Then Temp2 = 20
                    If TechLevel = 10 Then Temp2 = 50
                    If TechLevel = 20 Then Temp2 = 60
                    If TechLevel >= 30 Then Temp2 = 70
                ElseIf ModelType >= 131 And ModelType <= 133 Then
                    If TechLevel = 0 Then Temp2 = 40
                    If TechLevel = 10 Then Temp2 = 60
                    If TechLevel = 20 Then Temp2 = 70
                    If TechLevel >= 30 Then Temp2 = 80
                ElseIf ModelType <= 9 Then
                    If TechLevel = 0 Then Temp2 = 0
                    If TechLevel = 10 Then Temp2 = 0
                    If TechLevel = 20 Then Temp2 = 20
                    If TechLevel >= 30 Then Temp2 = 50
                Else
                    If TechLevel = 0 Then Temp2 = 0
                    If TechLevel = 10 Then Temp2 = 30
                    If TechLevel = 20 Then Temp2 = 50
                    If TechLevel >= 30 Then Temp2 = 70
                End If
                If Temp2 > 0 Then
                    Temp = CInt(Temp - Temp * Temp2 / 100)
                    game.Data.StringListObj(se1_ModelData).SetData2(0, modelId, 1, idx, 2, Temp, False)
                End If
            Next idx
        End If

        ' These lines copy model columns straight across, most of them into the SFTypeVar of the
        ' same number.
        game.Data.SFTypeObj(typ).SFTypeVar(19) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 532, 2))) 'WingSize
        game.Data.SFTypeObj(typ).SFTypeVar(20) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 534, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(92) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 92, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(73) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 73, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(74) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 74, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(77) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 77, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(78) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 78, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(95) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 95, 2)))

        ' SFTypeVar(61) to (68) come from columns 401 to 408, read after the AI cut, so AI types
        ' get the reduced columns 402 to 408.
        game.Data.SFTypeObj(typ).SFTypeVar(61) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 401, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(62) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 402, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(63) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 403, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(64) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 404, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(65) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 405, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(66) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 406, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(67) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 407, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(68) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 408, 2)))

        game.Data.SFTypeObj(typ).SFTypeVar(95) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 95, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(96) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 96, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(97) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 97, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(98) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 98, 2)))

        game.Data.SFTypeObj(typ).SFTypeVar(83) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 83, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(84) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 84, 2)))
        game.Data.SFTypeObj(typ).SFTypeVar(85) = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 85, 2)))

        Dim StructDam As Integer = 0
        ' Structural damage uses the quality-scaled Firepower, not the divided attack values, and
        ' weapons outside these ranges give 0. Example: Firepower 700 with weapon 611 gives 20,
        ' halved to 10.
        If GroundWeapon >= 601 And GroundWeapon <= 609 Then
            StructDam = CInt(Firepower / 50)
        ElseIf GroundWeapon >= 611 And GroundWeapon <= 629 Then
            StructDam = CInt(Firepower / 35)
        ElseIf GroundWeapon >= 631 And GroundWeapon <= 639 Then
            StructDam = CInt(Firepower / 20)
        End If

        ' The halving is rounded up. Example: 15 gives 8.
        StructDam = CInt(Math.Ceiling(StructDam / 2))
        game.Data.SFTypeObj(typ).SFTypeVar(93) = StructDam

        If se1_Weapons > -1 Then
            game.Data.StringListObj(se1_Weapons).AddRowWithData(modelId.ToString, "53", "Based on Weapon Type and Fire Power", "Structural Dam. Points", game.Data.SFTypeObj(typ).SFTypeVar(93).ToString)
        End If
        ' SupplyReduct and BombReduct are percentages taken off the supply need and off the column
        ' 201 bombardment value.
        Dim SupplyReduct As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 21, 2))) 'Supply
        Dim BombReduct As Integer = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 22, 2))) 'Bombardment
        ' Example: 8 hexes and Fuelcapa 1000 give 12.5, rounded up to 13.
        Dim SupplyNeed As Integer = 0
        If NewRange > 0 Then SupplyNeed = CInt(Math.Ceiling(10 / NewRange * Fuelcapa / 100))

        Temp = SupplyNeed
        ' Example: need 13 with SupplyReduct 20 gives 13 - CInt(2.6) = 10. AI halves it to 5, and
        ' the allocation is CInt(7.5) = 8.
        If Temp > 0 Then
            ' AI halves the need, rounded up, and the allocation is 1.5 × the need.
            Temp = Temp - CInt(Temp * SupplyReduct / 100)
            If game.Data.RegimeObj(regNr).AI Then
                Temp = CInt(Math.Ceiling(Temp / 2))
            End If
            SupplyStr = 1
            SupplyEff = Temp
            SupplyAlloc = CInt(1.5 * Temp)
        End If

        ' Columns 201, 202 and 203 each overwrite the bombardment values, so the last positive one
        ' wins. BombReduct applies only to column 201.
        Temp = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 201, 2)))
        ' Example: 100 with BombReduct 20 gives 80 and an allocation of 120. The missile mode is
        ' 10 for column 201, 15 for 202 and 4 for 203.
        If Temp > 0 Then
            Temp = Temp - CInt(Temp * BombReduct / 100)
            BoMissiles = 10
            BoEff = Temp
            BoStr = BoEff
            BoAlloc = CInt(Temp * 1.5)
        End If
        Temp = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 202, 2)))
        If Temp > 0 Then
            BoMissiles = 15
            BoEff = Temp
            BoStr = BoEff
            BoAlloc = CInt(Temp * 1.5)
        End If
        Temp = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 203, 2)))
        If Temp > 0 Then
            BoMissiles = 4
            BoEff = Temp
            BoStr = BoEff
            BoAlloc = CInt(Temp * 1.5)
        End If

        Temp = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 529, 2))) 'ReconVeh
        ' ReconStr is taken from column 529 only when positive; otherwise SFTypeVar(17) gets 0.
        If Temp > 0 Then
            ReconStr = Temp
        End If

        ' SFTypeVar(92) was just refreshed from model column 92, so this tests the new value.
        If game.Data.SFTypeObj(typ).SFTypeVar(92) > 0 Then BoAlloc = CInt(BoAlloc / 10)

        Temp = CInt(Val(game.Data.StringListObj(se1_ModelData).GetData2(0, modelId, 1, 301, 2)))
        ' Example: column 301 at 10 gives TaOcc 7, TaEff 10 and TaStr 20.
        If Temp > 0 Then
            TaOcc = 7
            TaEff = Temp
            TaStr = Temp * 2
        End If

        game.Data.SFTypeObj(typ).SFTypeVar(45) = SupplyStr
        game.Data.SFTypeObj(typ).SFTypeVar(46) = SupplyEff
        game.Data.SFTypeObj(typ).SFTypeVar(47) = BoMissiles
        game.Data.SFTypeObj(typ).SFTypeVar(48) = BoEff
        game.Data.SFTypeObj(typ).SFTypeVar(49) = BoStr
        game.Data.SFTypeObj(typ).SFTypeVar(50) = TaOcc
        game.Data.SFTypeObj(typ).SFTypeVar(51) = TaEff
        game.Data.SFTypeObj(typ).SFTypeVar(52) = SupplyAlloc
        game.Data.SFTypeObj(typ).SFTypeVar(53) = BoAlloc
        game.Data.SFTypeObj(typ).SFTypeVar(54) = TaStr
        game.Data.SFTypeObj(typ).SFTypeVar(17) = ReconStr

        ' Weight2 is Weight plus a transport cost for each of the three logistics pairs. Modes 1,
        ' 5 and 15 add nothing, mode 10 adds a quarter of its allocation rounded up, and any other
        ' mode adds all of it. Example: BoMissiles 4 with BoAlloc 30 and TaOcc 7 with TaStr 20 add
        ' 50. When the cost is 0, Weight2 is left as it was.
        If CintVal(game.Data.Designer) >= 190 Then
            Dim TRCost4 As Integer = 0

            ' The values are read back from the SFTypeVar slots just written, so the cost uses the
            ' final logistics values, including a BoAlloc already divided by 10.
            Dim seR As Integer = game.Data.SFTypeObj(typ).SFTypeVar(45)
            Dim sea As Integer = game.Data.SFTypeObj(typ).SFTypeVar(52)
            Dim seb As Integer = game.Data.SFTypeObj(typ).SFTypeVar(47)
            Dim sec As Integer = game.Data.SFTypeObj(typ).SFTypeVar(53)
            Dim sex As Integer = game.Data.SFTypeObj(typ).SFTypeVar(50)
            Dim sef As Integer = game.Data.SFTypeObj(typ).SFTypeVar(54)

            If seR <> 1 And seR <> 5 And seR <> 15 And seR <> 10 Then
                If sea > 0 Then TRCost4 = TRCost4 + sea
            End If
            If seb <> 1 And seb <> 5 And seb <> 15 And seb <> 10 Then
                If sec > 0 Then TRCost4 = TRCost4 + sec
            End If
            If sex <> 1 And sex <> 5 And sex <> 15 And sex <> 10 Then
                If sef > 0 Then TRCost4 = TRCost4 + sef
            End If

            If seR = 10 And sea > 0 Then
                TRCost4 = TRCost4 + CInt(Math.Ceiling(sea * 0.25))
            End If
            If seb = 10 And sec > 0 Then
                TRCost4 = TRCost4 + CInt(Math.Ceiling(sec * 0.25))
            End If
            If sex = 10 And sef > 0 Then
                TRCost4 = TRCost4 + CInt(Math.Ceiling(sef * 0.25))
            End If

            If TRCost4 > 0 Then
                game.Data.SFTypeObj(typ).Weight2 = game.Data.SFTypeObj(typ).Weight + TRCost4
            End If
        Else
            ' Before Designer 190, Weight2 simply copies Weight, with no transport cost.
            game.Data.SFTypeObj(typ).Weight2 = game.Data.SFTypeObj(typ).Weight
        End If

        ' Combat modifiers strictly between 0 and 1 move up by half their gap to 1, by at most
        ' 0.4. Example: 0.5 becomes 0.75, and 0.1 becomes 0.5. Values of 0, or of 1 and above, are
        ' left as they are.
        If IsHELI And CInt(Val(game.Data.Designer)) >= 229 Then
            ' Because it adjusts the modifiers already stored on the SF type, each further call
            ' moves them closer to 1 again. Example: 0.5 becomes 0.75, then 0.875.
            For idx = 0 To UBound(game.Data.SFTypeObj(typ).CombatModAtt)
                If game.Data.SFTypeObj(typ).CombatModAtt(idx) > 0 AndAlso game.Data.SFTypeObj(typ).CombatModAtt(idx) < 1 Then
                    Dim FLDBonus As Single = 1 - game.Data.SFTypeObj(typ).CombatModAtt(idx)
                    FLDBonus = FLDBonus / 2
                    If FLDBonus > 0.4 Then FLDBonus = 0.4
                    game.Data.SFTypeObj(typ).CombatModAtt(idx) = game.Data.SFTypeObj(typ).CombatModAtt(idx) + FLDBonus
                End If
                If game.Data.SFTypeObj(typ).CombatModDef(idx) > 0 AndAlso game.Data.SFTypeObj(typ).CombatModDef(idx) < 1 Then
                    Dim FLDBonus2 As Single = 1 - game.Data.SFTypeObj(typ).CombatModDef(idx)
                    FLDBonus2 = FLDBonus2 / 2
                    If FLDBonus2 > 0.4 Then FLDBonus2 = 0.4
                    game.Data.SFTypeObj(typ).CombatModDef(idx) = game.Data.SFTypeObj(typ).CombatModDef(idx) + FLDBonus2
                End If
            Next
        End If

        ' Sentences are joined with spaces in a fixed order: engine, wings, range, ground weapon,
        ' air weapon. The air-weapon wording changes when a ground weapon is also named.
        If ModelType > 0 Then
            retstring = ""
            If EngineTxt.Length > 0 Then retstring = retstring + EngineTxt + " "
            If Not IsNothing(AirArm) AndAlso AirArm.Length > 0 Then
                retstring = retstring + AirArm + " "
            End If
            If AirSpeed.Length > 0 Then retstring = retstring + AirSpeed + " "
            If Weapon1.Length > 0 Then retstring = retstring + "It can attack ground targets with " + Weapon1 + ". "
            If Weapon2.Length > 0 Then
                If Weapon1.Length > 0 Then
                    retstring = retstring + "Its also equiped with " + Weapon2 + " (air-to-air). "
                Else
                    retstring = retstring + "Its equipped with " + Weapon2 + ". "
                End If
            End If
        End If
        Return retstring
    End Function

End Class
