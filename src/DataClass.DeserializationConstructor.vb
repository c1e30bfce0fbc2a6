Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable


    ''' <summary>
    ''' Deserialization constructor that the formatter calls to rebuild a saved game or scenario. It
    ''' reads keys from info in a fixed order. A key read without a Try is required: a missing one
    ''' throws and the whole load fails. A key read inside a Try is optional and gets a default in
    ''' the Catch. Along the way it writes shared state on TGame (TGame.Data.Version, map size,
    ''' EditObj.HideUnit). It can end the whole process with End if the product check fails.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Required key. Version keeps the file's number through the whole constructor, so every
        ' Version test below sees the file's value. Only the constructor's last statement replaces
        ' it with CONSTVERSION.
        Version = info.GetInt32("Version")
        Try
            ' Files without a Product key get -1. With SScenVersion at 7, a -1 fails the product
            ' check further down unless admin rights skip it.
            Product = info.GetInt32("Product")
        Catch
            Product = -1
        End Try
        Dim i As Integer
        Dim SPDefault As Integer = 0
        Try
            ' SubProduct falls back to SPDefault, which is 0.
            SubProduct = info.GetInt32("SubProduct")
        Catch
            SubProduct = SPDefault
        End Try
        Dim SScenVersion As Integer = 0
        ' SScenVersion is fixed at 7, so the Product = 7 test is the one that gates loading. For
        ' example, a file with Product 5 shows the SE1 message and the process ends.
        SScenVersion = 7


        ' With TGame.SuperAdminRights set, every product check in this block is skipped and any
        ' Product value is accepted.
        If TGame.SuperAdminRights = True Then
        Else
            If SScenVersion = 6 And SPDefault = 1 Then
                If SPDefault <> SubProduct Then MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
            End If

            If SScenVersion = 0 Then
            End If

            If SScenVersion = 1 Or SScenVersion = 3 Then
                If Product <> SScenVersion Then
                    ' End stops the entire application right after the message box closes. Nothing
                    ' after this line runs and the partly built object is never used.
                    MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    End

                End If
            End If

            If SScenVersion = 2 Then
                ' Product 0 or 1 files older than version 185 are relabelled as Product 2. Those
                ' at 185 or newer are rejected and the process ends.
                If Product = 1 Or Product = 0 Then
                    If Version >= 185 Then
                        MsgBox("This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                        End
                    Else
                        Product = 2
                    End If
                End If
            End If
            If SScenVersion = 4 Then
                If Product <> 4 Then
                    MsgBox("This file might have the propper file extension but is not a real DC3 file. This file could not be loaded. We have to Quit the application due to this. ", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    End

                End If
            End If

            If SScenVersion = 5 Then
                If Product <> 5 Then
                    MsgBox("This file have the propper file extension but is not a real DCX file. This file could not be loaded. We have to Quit the application due to this.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    End

                End If
            End If

            If SScenVersion = 6 Then
                If Product <> 6 Then
                    MsgBox("This file have the propper file extension but is not a real DC4 file. This file could not be loaded. We have to Quit the application due to this.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    End

                End If
            End If

            If SScenVersion = 7 Then
                If Product <> 7 Then
                    MsgBox("This file have the propper file extension but is not a real SE1 file. This file could not be loaded. We have to Quit the application due to this.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    End

                End If
            End If
        End If


        ' Both warnings show Version minus CONSTVERSIONDISPLAYMINUS as the file's version. They
        ' only inform the user; loading continues either way.
        If Version > CONSTVERSION Then
            MsgBox("You are loading a scenario or saved game made with version " + Str(Version - CONSTVERSIONDISPLAYMINUS) + ". Your version is " + Str(132) + ". This could cause errors. You are advised to upgrade to the latest version of this Shadow Empire : Planetary Conquest.", MsgBoxStyle.OkOnly, "You should upgrade to the latest version!")
        End If
        If Version < CONSTVERSION Then
            MsgBox("You are loading a scenario or saved game made with a previous version " + Str(Version - CONSTVERSIONDISPLAYMINUS) + ". This is probably incompatible with the current game version " + Str(132) + ".")
        End If
        ' The file's version must reach TGame.Data before the map, string list and historical-unit
        ' branches, because those test TGame.Data.Version rather than the local field.
        TGame.Data.Version = Version


        Name = info.GetString("Name")
        Description = info.GetString("Description")
        Turn = info.GetInt32("Turn")
        StepNr = info.GetInt32("StepNr")
        Round = info.GetInt32("Round")


        ' Files older than 181 may store either a MapObj array or one flat HexObj grid. The Try
        ' attempts the array form first; if any read in it throws, the Catch builds a single
        ' default map from the grid.
        If TGame.Data.Version < 181 Then
            Try
                MapCounter = info.GetInt32("MapCounter")

                If MapCounter > -1 Then
                    ' The ReDim gives MapObj a non-Nothing array so MapObj.GetType can supply the
                    ' array type to GetValue. A counter of -1 still yields one slot, so the
                    ' GetType call works. The array GetValue returns replaces this one, so the
                    ' final length comes from the stream.
                    ReDim MapObj(MapCounter)
                Else
                    ReDim MapObj(0)
                End If
                MapObj = info.GetValue("MapObj", MapObj.GetType)
                Try
                    ' If either dimension is missing, both fields become 0, but TGame.Data keeps
                    ' whatever size it already had, because the assignment below is skipped.
                    MapWidth = info.GetInt32("MapWidth")
                    MapHeight = info.GetInt32("MapHeight")

                    TGame.Data.MapWidth = MapWidth
                    TGame.Data.MapHeight = MapHeight

                Catch
                    MapWidth = 0
                    MapHeight = 0
                End Try


            Catch
                ' Fallback for old single-map files: MapCounter 0 means exactly one map. Here the
                ' width and height are read without a Try, so a file lacking them fails the whole
                ' load.
                MapCounter = 0
                ReDim MapObj(0)
                MapWidth = info.GetInt32("MapWidth")
                MapHeight = info.GetInt32("MapHeight")
                Try
                    ' MapLoop is optional here; 0 is used when the key is absent.
                    MapLoop = info.GetInt32("MapLoop")
                Catch
                    MapLoop = 0

                End Try
                TGame.Data.MapWidth = MapWidth
                TGame.Data.MapHeight = MapHeight
                ' A fresh MapClass is created first, then its HexObj is replaced by the stored
                ' grid and its name, loop flag and size are set from the values just read.
                MapObj(0) = New MapClass(0, RegimeCounter, MapWidth, MapHeight)

                ReDim MapObj(0).HexObj(MapWidth, MapHeight)
                ' The type passed to GetValue is taken from this class's own HexObj field, so that
                ' field must already hold an array of the stored grid's type.
                MapObj(0).HexObj = info.GetValue("HexObj", HexObj.GetType)
                MapObj(0).Name = "Default Map"
                MapObj(0).MapLoop = MapLoop
                MapObj(0).MapWidth = MapWidth
                MapObj(0).MapHeight = MapHeight
            End Try
        Else
            ' From version 181 on, the map size, MapCounter and MapObj are all required keys.
            MapWidth = info.GetInt32("MapWidth")
            MapHeight = info.GetInt32("MapHeight")
            TGame.Data.MapWidth = MapWidth
            TGame.Data.MapHeight = MapHeight


            MapCounter = info.GetInt32("MapCounter")
            If MapCounter > -1 Then
                ReDim MapObj(MapCounter)
            Else
                ReDim MapObj(0)
            End If
            MapObj = info.GetValue("MapObj", MapObj.GetType)

        End If


        ' Between large reads, GC.Collect releases the temporary arrays created by the ReDims.
        ' Application.DoEvents lets the window process pending messages during a long load.
        GC.Collect()
        Application.DoEvents()

        ' ShrowdOn and FOWOn are required. UncertaintyOn defaults to False when absent.
        ShrowdOn = info.GetBoolean("ShrowdOn")
        FOWOn = info.GetBoolean("FOWOn")
        Try
            UncertaintyOn = info.GetBoolean("UncertaintyOn")
        Catch ex As Exception
            UncertaintyOn = False
        End Try


        ResMod = info.GetInt32("ResMod")

        ' Files older than 158 may lack the string list. A failure anywhere in the Try resets it
        ' to empty: counter -1, ID counter 0, and a one-slot array.
        If TGame.Data.Version < 158 Then
            Try
                StringListCounter = info.GetInt32("StringListCounter")

                StringIDCounter = info.GetInt32("StringIDCounter")
                ' With a counter of -1, VB's ReDim creates an empty array, which still gives
                ' GetType a valid array type.
                ReDim StringListObj(StringListCounter)
                StringListObj = info.GetValue("StringListObj", StringListObj.GetType)
            Catch
                StringListCounter = -1
                StringIDCounter = 0
                ReDim StringListObj(0)
            End Try
        Else
            ' From version 158 on, all three string-list keys are required.
            StringListCounter = info.GetInt32("StringListCounter")

            StringIDCounter = info.GetInt32("StringIDCounter")
            ReDim StringListObj(StringListCounter)
            StringListObj = info.GetValue("StringListObj", StringListObj.GetType)
        End If


        GC.Collect()
        Application.DoEvents()

        LandscapeTypeCounter = info.GetInt32("LandscapeTypeCounter")

        ' The same guard used for MapObj: a counter of -1 still leaves a one-slot array, so
        ' GetType works. The stored array then replaces it.
        If LandscapeTypeCounter > -1 Then
            ReDim LandscapeTypeObj(LandscapeTypeCounter)
        Else
            ReDim LandscapeTypeObj(0)
        End If
        LandscapeTypeObj = info.GetValue("LandscapeTypeObj", LandscapeTypeObj.GetType)


        RoadTypeCounter = info.GetInt32("RoadTypeCounter")

        If RoadTypeCounter > -1 Then
            ReDim RoadTypeObj(RoadTypeCounter)
        Else
            ReDim RoadTypeObj(0)
        End If
        RoadTypeObj = info.GetValue("RoadTypeObj", RoadTypeObj.GetType)

        ' RegimeCounter is read here, after the old-map fallback path has already passed the
        ' field's previous value to the MapClass constructor.
        RegimeCounter = info.GetInt32("RegimeCounter")
        If RegimeCounter > -1 Then
            ReDim RegimeObj(RegimeCounter)
        Else
            ReDim RegimeObj(0)
        End If


        GC.Collect()
        Application.DoEvents()

        RegimeObj = info.GetValue("RegimeObj", RegimeObj.GetType)


        UnitCounter = info.GetInt32("UnitCounter")
        If UnitCounter > -1 Then
            ReDim UnitObj(UnitCounter)
        Else
            ReDim UnitObj(0)
        End If
        UnitObj = info.GetValue("UnitObj", UnitObj.GetType)

        ' Only the counter is read before the GC pause; SFObj itself is read just after it.
        SFCounter = info.GetInt32("SFCounter")
        If SFCounter > -1 Then
            ReDim SFObj(SFCounter)
        Else
            ReDim SFObj(0)
        End If


        GC.Collect()
        Application.DoEvents()

        SFObj = info.GetValue("SFObj", SFObj.GetType)
        SFTypeCounter = info.GetInt32("SFTypeCounter")
        If SFTypeCounter > -1 Then
            ReDim SFTypeObj(SFTypeCounter)
        Else
            ReDim SFTypeObj(0)
        End If
        SFTypeObj = info.GetValue("SFTypeObj", SFTypeObj.GetType)


        Try
            ' The stored value is read as a Boolean. MapObj(0).MapLoop in the old-map path was
            ' already set from the earlier integer read, so this assignment only changes the
            ' DataClass field.
            MapLoop = info.GetBoolean("MapLoop")
        Catch ex As Exception
            MapLoop = 0
        End Try

        GC.Collect()
        Application.DoEvents()

        StringCounter = info.GetInt32("StringCounter")

        ' The stored strings replace the array, then it is grown to at least index 1500. For
        ' example, a stored counter of 200 becomes 1500: entries 0 to 200 are kept by Preserve and
        ' 201 to 1500 are empty. A counter of 2000 is left unchanged.
        ReDim TempString(StringCounter)
        TempString = info.GetValue("TempString", TempString.GetType)
        If StringCounter < 1500 Then
            StringCounter = 1500
        End If
        ReDim Preserve TempString(StringCounter)


        LocTypeCounter = info.GetInt32("LocTypeCounter")

        ' No -1 guard here. A counter of -1 makes an empty array, which is enough for GetType.
        ReDim LocTypeObj(LocTypeCounter)
        LocTypeObj = info.GetValue("LocTypeObj", LocTypeObj.GetType)

        LocCounter = info.GetInt32("LocCounter")

        ReDim LocObj(LocCounter)
        LocObj = info.GetValue("LocObj", LocObj.GetType)


        ActionCardCounter = info.GetInt32("ActionCardCounter")

        ' The action-card array is read only when the counter is 0 or more. At -1 the key is never
        ' touched and a one-slot array is left in place.
        If ActionCardCounter > -1 Then
            ReDim ActionCardObj(ActionCardCounter)
            ActionCardObj = info.GetValue("ActionCardObj", ActionCardObj.GetType)
        Else
            ReDim ActionCardObj(0)
        End If

        ItemTypeCounter = info.GetInt32("ItemTypeCounter")

        ReDim ItemTypeObj(ItemTypeCounter)
        ItemTypeObj = info.GetValue("ItemTypeObj", ItemTypeObj.GetType)

        PeopleCounter = info.GetInt32("PeopleCounter")

        ReDim PeopleObj(PeopleCounter)
        PeopleObj = info.GetValue("PeopleObj", PeopleObj.GetType)
        ' These three arrays have no counter and no ReDim, so each field must already hold an
        ' array before GetType is called on it.
        GameSlot = info.GetValue("GameSlot", GameSlot.GetType)
        GameSlotName = info.GetValue("GameSlotName", GameSlotName.GetType)
        RegimeSlotName = info.GetValue("RegimeSlotName", RegimeSlotName.GetType)

        RiverTypeCounter = info.GetInt32("RiverTypeCounter")

        ReDim RiverTypeObj(RiverTypeCounter)

        RiverTypeObj = info.GetValue("RiverTypeObj", RiverTypeObj.GetType)

        ' BridgeObj has no stored counter. ReDim(0) only ensures GetType has an array to work on;
        ' the stored array sets the real length.
        ReDim BridgeObj(0)
        BridgeObj = info.GetValue("BridgeObj", BridgeObj.GetType)
        GC.Collect()
        Application.DoEvents()

        ResearchCounter = info.GetInt32("ResearchCounter")
        If ResearchCounter > -1 Then
            ReDim ResearchObj(ResearchCounter)
        Else
            ReDim ResearchObj(0)
        End If
        ResearchObj = info.GetValue("ResearchObj", ResearchObj.GetType)

        ' Files older than 182 may lack any of the following groups. Each group has its own Try,
        ' so a missing group gets defaults while the others still load.
        If TGame.Data.Version < 182 Then
            Try
                HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")
                If HistoricalUnitCounter > -1 Then
                    ReDim HistoricalUnitObj(HistoricalUnitCounter)
                Else
                    ReDim HistoricalUnitObj(0)
                End If
                HistoricalUnitObj = info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType)
            Catch
                ' Missing historical units mean an empty list: counter -1 with a one-slot array.
                HistoricalUnitCounter = -1

                ReDim HistoricalUnitObj(0)
            End Try
            Try
                HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")
            Catch
                HistoricalIDCounter = 0

            End Try

            Try
                AreaCounter = info.GetInt32("AreaCounter")
                If AreaCounter > -1 Then
                    ReDim AreaObj(AreaCounter)
                Else
                    ReDim AreaObj(0)
                End If
                AreaIDCounter = info.GetInt32("AreaIDCounter")
                AreaObj = info.GetValue("AreaObj", AreaObj.GetType)
            Catch
                ' Missing areas reset both the area list and its ID counter.
                AreaCounter = -1
                ReDim AreaObj(0)
                AreaIDCounter = 0

            End Try

            Try
                RegimeSlotShow2 = info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType)
            Catch ex As Exception
                ' Fallback slot arrays are sized to LocTypeGroup1 - 1, the same bound used for
                ' every slot array in this branch.
                ReDim RegimeSlotShow2(LocTypeGroup1 - 1)

            End Try

            Try
                RegimeSlotNato = info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType)
            Catch
                ReDim RegimeSlotNato(LocTypeGroup1 - 1)

            End Try

            Try
                ' GameSlotNato is read from the same stored key as RegimeSlotNato, so when that
                ' key exists both fields receive its array.
                GameSlotNato = info.GetValue("RegimeSlotnato", GameSlotNato.GetType)
            Catch
                ReDim GameSlotNato(LocTypeGroup1 - 1)

            End Try

            Try
                RegimeSlotSmallGfx = info.GetValue("RegimeSlotSmallGfx", RegimeSlotSmallGfx.GetType)
            Catch
                ReDim RegimeSlotSmallGfx(LocTypeGroup1 - 1)
                ' The fill writes indexes 0 to 499, so it relies on the ReDim bound above being at
                ' least 499. Every entry starts at -1.
                For i = 0 To 499
                    RegimeSlotSmallGfx(i) = -1
                Next
            End Try

            Try
                ' GameSlotSmallGfx is read from the RegimeSlotSmallGfx key, so both fields come
                ' from one stored array.
                GameSlotSmallGfx = info.GetValue("RegimeSlotSmallGfx", GameSlotSmallGfx.GetType)
            Catch
                ReDim GameSlotSmallGfx(LocTypeGroup1 - 1)
                For i = 0 To 499
                    GameSlotSmallGfx(i) = -1
                Next
            End Try

            ' GameSlotShow is required even in old files. GameSlotShow2 is optional, and if it is
            ' missing the field keeps its current array.
            GameSlotShow = info.GetValue("GameSlotShow", GameSlotShow.GetType)
            Try
                GameSlotShow2 = info.GetValue("GameSlotShow2", GameSlotShow2.GetType)
            Catch ex As Exception

            End Try
            Try
                ' The first attempt reads both arrays using the fields' own types. If either read
                ' throws, the Catch retries using a plain Integer array type.
                Variants = info.GetValue("Variants", Variants.GetType)
                VariantEvent = info.GetValue("VariantEvent", VariantEvent.GetType)
            Catch
                Dim test(9) As Integer
                ' The 10-slot arrays are created before the retry, so the VariantEvent fill loop
                ' has slots 0 to 9 to write if its read fails too. If the Variants retry itself
                ' throws, the load fails.
                ReDim Variants(9)
                ReDim VariantEvent(9)
                Variants = info.GetValue("Variants", test.GetType)
                Try
                    VariantEvent = info.GetValue("VariantEvent", test.GetType)
                Catch
                    For i = 0 To 9
                        VariantEvent(i) = -1
                    Next
                End Try
            End Try


        Else

            ' From version 182 on, every key in this block is required, except the small-graphics
            ' pair, which falls back to -1-filled arrays.
            GC.Collect()
            Application.DoEvents()

            HistoricalUnitCounter = info.GetInt32("HistoricalUnitCounter")
            If HistoricalUnitCounter > -1 Then
                ReDim HistoricalUnitObj(HistoricalUnitCounter)
            Else
                ReDim HistoricalUnitObj(0)
            End If
            HistoricalUnitObj = info.GetValue("HistoricalUnitObj", HistoricalUnitObj.GetType)
            HistoricalIDCounter = info.GetInt32("HistoricalIDCounter")

            AreaCounter = info.GetInt32("AreaCounter")
            If AreaCounter > -1 Then
                ReDim AreaObj(AreaCounter)
            Else
                ReDim AreaObj(0)
            End If
            AreaIDCounter = info.GetInt32("AreaIDCounter")
            AreaObj = info.GetValue("AreaObj", AreaObj.GetType)

            RegimeSlotShow2 = info.GetValue("RegimeSlotShow2", RegimeSlotShow2.GetType)
            RegimeSlotNato = info.GetValue("RegimeSlotnato", RegimeSlotNato.GetType)
            GameSlotNato = info.GetValue("RegimeSlotnato", GameSlotNato.GetType)
            Try
                RegimeSlotSmallGfx = info.GetValue("RegimeSlotSmallGfx", RegimeSlotSmallGfx.GetType)
                GameSlotSmallGfx = info.GetValue("RegimeSlotSmallGfx", GameSlotSmallGfx.GetType)
            Catch
                ReDim RegimeSlotSmallGfx(LocTypeGroup1 - 1)
                ReDim GameSlotSmallGfx(LocTypeGroup1 - 1)
                For i = 0 To 499
                    RegimeSlotSmallGfx(i) = -1
                    GameSlotSmallGfx(i) = -1
                Next
            End Try

            GameSlotShow = info.GetValue("GameSlotShow", GameSlotShow.GetType)
            GameSlotShow2 = info.GetValue("GameSlotShow2", GameSlotShow2.GetType)
            Variants = info.GetValue("Variants", Variants.GetType)
            VariantEvent = info.GetValue("VariantEvent", VariantEvent.GetType)
        End If
        ' Events are required in every version. The same -1 guard keeps a one-slot array for
        ' GetType.
        EventCounter = info.GetInt32("EventCounter")
        If EventCounter > -1 Then
            ReDim EventObj(EventCounter)
        Else
            ReDim EventObj(0)
        End If

        EventObj = info.GetValue("EventObj", EventObj.GetType)

        EventPicCounter = info.GetInt32("EventPicCounter")
        If EventPicCounter > -1 Then
            ' All three picture arrays are sized together, but only EventPicName and eventPicLibId
            ' are read from info. EventPicNr keeps the default values its ReDim gives it.
            ReDim EventPicName(EventPicCounter)
            ReDim EventPicNr(EventPicCounter)
            ReDim eventPicLibId(EventPicCounter)
        Else
            ReDim EventPicName(0)
            ReDim EventPicNr(0)
            ReDim eventPicLibId(0)
        End If
        EventPicName = info.GetValue("EventPicName", EventPicName.GetType)

        Try
            eventPicLibId = info.GetValue("EventPicLibId", eventPicLibId.GetType)
        Catch ex As Exception
            ' eventPicLibId is rebuilt with one new LibIdClass per picture. With EventPicCounter
            ' at -1 the loop does not run, and slot 0 stays Nothing.
            If EventPicCounter > -1 Then
                ReDim eventPicLibId(EventPicCounter)
            Else
                ReDim eventPicLibId(0)
            End If

            For i = 0 To EventPicCounter
                eventPicLibId(i) = New LibIdClass
            Next
        End Try


        ' Small pictures are optional as a group. Any failure resets the counter to -1 and leaves
        ' one-slot arrays.
        Try
            SmallPicCounter = info.GetInt32("SmallPicCounter")
            If SmallPicCounter > -1 Then
                ReDim SmallPicName(SmallPicCounter)
                ReDim SmallPicNr(SmallPicCounter)
                ReDim SmallLibId(SmallPicCounter)
            Else
                ReDim SmallPicName(0)
                ReDim SmallPicNr(0)
                ReDim SmallLibId(0)
            End If
            SmallPicName = info.GetValue("SmallPicName", SmallPicName.GetType)
            SmallLibId = info.GetValue("SmallLibId", SmallLibId.GetType)
        Catch
            SmallPicCounter = -1
            ReDim SmallPicName(0)
            ReDim SmallPicNr(0)
            ReDim SmallLibId(0)
        End Try

        Try
            ReinfCounter = info.GetInt32("ReinfCounter")
            reinfIdCounter = info.GetInt32("ReinfIdCounter")


            If ReinfCounter > -1 Then
                ReDim ReinfName(ReinfCounter)
                ReDim ReinfId(ReinfCounter)
                ReDim ReinfLibId(ReinfCounter)
                ' ReinfRatio is sized here so that the fill loop in the inner Catch has slots to
                ' write when the ratio key is absent.
                ReDim ReinfRatio(ReinfCounter)
            Else
                ReDim ReinfName(0)
                ReDim ReinfId(0)
                ReDim ReinfLibId(0)
                ReDim ReinfRatio(0)
            End If
            ReinfName = info.GetValue("ReinfName", ReinfName.GetType)
            ReinfLibId = info.GetValue("ReinfLibId", ReinfLibId.GetType)
            ReinfId = info.GetValue("ReinfId", ReinfId.GetType)
            Try
                ReinfRatio = info.GetValue("ReinfRatio", ReinfRatio.GetType)

            Catch
                ' Without stored ratios, each reinforcement gets ratio 1.
                For i = 0 To ReinfCounter
                    ReinfRatio(i) = 1
                Next
            End Try
            ' A stored ratio array shorter than the name array is extended to ReinfCounter. For
            ' example, names up to 5 and ratios up to 3 give ratios up to 5: entries 0 to 3 are
            ' kept and 4 and 5 get the element type's default value.
            If ReinfRatio.GetUpperBound(0) < ReinfName.GetUpperBound(0) Then
                ReDim Preserve ReinfRatio(ReinfCounter)
            End If
        Catch
            ' Any failure in the counters, names, IDs or library IDs resets the whole
            ' reinforcement group, including reinfIdCounter, to -1 with one-slot arrays.
            ReinfCounter = -1
            reinfIdCounter = -1
            ReDim ReinfName(0)
            ReDim ReinfId(0)
            ReDim ReinfLibId(0)
            ReDim ReinfRatio(0)
        End Try
        ' Passwords, master file, victory points and winner are required. LastWinner defaults to
        ' -1 when absent.
        LoadPass = info.GetString("LoadPass")
        EditPass = info.GetString("EditPass")
        MasterFile = info.GetString("MasterFile")

        VPWin = info.GetInt32("VPWin")
        Winner = info.GetInt32("Winner")
        Try
            LastWinner = info.GetInt32("LastWinner")
        Catch ex As Exception
            LastWinner = -1
        End Try
        ' RuleVar and RuleGroup are read into arrays of the fields' existing types, so those
        ' fields must already hold arrays.
        RuleVar = info.GetValue("RuleVar", RuleVar.GetType)
        RuleGroup = info.GetValue("RuleGroup", RuleGroup.GetType)


        ' Runs after RuleVar and RuleGroup are loaded, so it works on the file's rule values, not
        ' on empty arrays.
        SetDefaultRules(True)

        PasswordsOn = info.GetBoolean("PasswordsOn")
        InTurn = info.GetBoolean("InTurn")
        AlternateRound = info.GetInt32("AlternateRound")
        Try
            AlternateRound2 = info.GetInt32("AlternateRound2")
        Catch ex As Exception
            AlternateRound2 = -1
        End Try

        '-- StartData
        StartData = info.GetDateTime("StartData")

        ' The three multipliers are required Single values.
        ResCostMod = info.GetSingle("ResCostMod")
        SupplyMultiplier = info.GetSingle("SupplyMultiplier")
        PPMultiplier = info.GetSingle("PPMultiplier")


        ASOn = info.GetBoolean("AsOn")

        RegimeSlotShow = info.GetValue("RegimeSlotShow", RegimeSlotShow.GetType)

        GC.Collect()
        Application.DoEvents()

        NoPlayChoice = info.GetBoolean("NoPlayChoice")

        NoAIAdvice = info.GetBoolean("NoAIAdvice")
        PBEM = info.GetBoolean("PBEM")
        ScreenShotOn = info.GetBoolean("ScreenShotOn")

        CreatedWithShrowd = info.GetBoolean("CreatedWithShrowd")
        ShrowdPeek = info.GetBoolean("ShrowdPeek")

        ' The library data exists only from file version 405 on. Below that, both lists are set
        ' empty with counter -1 and one-slot arrays.
        If Version >= 405 Then
            Try
                LibraryCounter = info.GetInt32("LibraryCounter")
                If LibraryCounter > -1 Then
                    ReDim LibraryObj(LibraryCounter)
                Else
                    ReDim LibraryObj(0)
                End If
                LibraryObj = info.GetValue("LibraryObj", LibraryObj.GetType)
            Catch ex As Exception
                LibraryCounter = -1

                ReDim LibraryObj(0)
            End Try
            Try
                LibVarCounter = info.GetInt32("LibVarCounter")
                If LibVarCounter > -1 Then
                    ReDim LibVarObj(LibVarCounter)
                Else
                    ReDim LibVarObj(0)
                End If
                LibVarObj = info.GetValue("LibVarObj", LibVarObj.GetType)
            Catch ex As Exception
                LibVarCounter = -1

                ReDim LibVarObj(0)
            End Try
        Else
            LibraryCounter = -1

            ReDim LibraryObj(0)
            LibVarCounter = -1

            ReDim LibVarObj(0)
        End If

        ' Variant arrays are grown to 12 slots for files with 10 or fewer entries, or for files
        ' older than 170. For example, a stored upper bound of 9 keeps values 0 to 9, and slots 10
        ' and 11 are set to -1 in both arrays.
        If Variants.GetUpperBound(0) <= 9 Or Version < 170 Then

            ReDim Preserve Variants(11)

            ReDim Preserve VariantEvent(11)
            VariantEvent(10) = -1
            VariantEvent(11) = -1
            Variants(10) = -1
            Variants(11) = -1
        End If

        If Version < 174 Then
            ' Files older than 174 get these two rule values forced to -1, whatever was stored.
            RuleVar(820) = -1
            RuleVar(822) = -1

        End If


        If Version < 203 Then

            ' For files older than 203, each of these rules is seeded from another rule only when
            ' it is still 0, so a nonzero stored value is kept.
            If RuleVar(857) = 0 Then
                RuleVar(857) = RuleVar(MoveGroup2)
            End If
            If RuleVar(858) = 0 Then
                RuleVar(858) = RuleVar(3)
            End If

        End If

        ' The penalty tables and weather colours are required and replace the fields' existing
        ' arrays.
        MoveTypePenalty = info.GetValue("MoveTypePenalty", MoveTypePenalty.GetType)
        UnitTypePenalty = info.GetValue("UnitTypePenalty", UnitTypePenalty.GetType)


        WheaterColor = info.GetValue("WheaterColor", WheaterColor.GetType)

        ' Designer names and MasterfileReadPeople are required. The directory and graphics strings
        ' that follow default to "" when absent.
        Designer = info.GetString("Designer")
        Designer2 = info.GetString("Designer2")

        MasterfileReadPeople = info.GetBoolean("MasterfileReadPeople")

        Try
            SystemGfx = info.GetString("SystemGfx")
        Catch
            SystemGfx = ""
        End Try


        Try
            ScenarioDir = info.GetString("ScenarioDir")
        Catch
            ScenarioDir = ""
        End Try

        Try
            SoundDir = info.GetString("SoundDir")
        Catch
            SoundDir = ""
        End Try

        Try
            ' UseAI defaults to 0 and DontShowAIMove to False when absent.
            UseAI = info.GetInt32("UseAI")
        Catch
            UseAI = 0

        End Try
        Try
            DontShowAIMove = info.GetBoolean("DontShowAIMove")
        Catch
            DontShowAIMove = False

        End Try

        ' Called after EventObj has been loaded above, so it works on the file's events.
        SetEventNames()

        Try
            ' GameID, CampaignRoom and SFModelIDCounter default to -1 when absent; LoadGame
            ' defaults to "".
            GameID = info.GetInt32("GameID")
        Catch ex As Exception
            GameID = -1

        End Try

        Try

            LoadGame = info.GetString("LoadGame")
        Catch

            LoadGame = ""
        End Try

        Try

            CampaignRoom = info.GetInt32("CampaignRoom")
        Catch

            CampaignRoom = -1
        End Try

        Try

            SFModelIDCounter = info.GetInt32("SFModelIDCounter")
        Catch

            SFModelIDCounter = -1
        End Try


        Try

            TurnString = info.GetString("TurnString")
        Catch

            TurnString = ""
        End Try
        Try

            ' Older files without these keys load with Loadable and DoAllied False and an empty
            ' rule-set name.
            Loadable = info.GetBoolean("Loadable")
        Catch ex As Exception

            Loadable = False
        End Try

        Try

            RuleSetName = info.GetString("RuleSetName")
        Catch ex As Exception

            RuleSetName = ""
        End Try

        Try

            DoAllied = info.GetBoolean("DoAllied")
        Catch ex As Exception

            DoAllied = False
        End Try

        Try
            ' Both overlay keys must be present. If either is missing, the overlay is switched off
            ' and the name is set to the default bitmap path.
            PermanentOverlayUse = info.GetBoolean("PermanentOverlayUse")
            PermanentOverlayName = info.GetString("PermanentOverlayName")
        Catch ex As Exception
            PermanentOverlayName = "systemgraphics/trans.bmp"
            PermanentOverlayUse = False

        End Try

        Try
            ' The three PBEM keys form one group: one missing key resets the ID to 0 and both
            ' player names to "".
            PbemGameID = info.GetInt32("PbemGameID")
            PbemPlayer1 = info.GetString("PbemPlayer1")
            PbemPlayer2 = info.GetString("PbemPlayer2")
        Catch ex As Exception
            PbemGameID = 0
            PbemPlayer1 = ""
            PbemPlayer2 = ""
        End Try

        Try
            PbemGameOver = info.GetInt32("PbemGameOver")

        Catch ex As Exception
            PbemGameOver = 0
        End Try

        Try
            PbemDrawGame = info.GetInt32("PbemDrawGame")
        Catch ex As Exception
            PbemDrawGame = 0
        End Try

        Try
            PbemBaseScenarioNr = info.GetInt32("PbemBaseScenarioNr")
        Catch ex As Exception
            PbemBaseScenarioNr = 0
        End Try

        Try
            SimpleEditor = info.GetBoolean("SimpleEditor")

        Catch ex As Exception
            SimpleEditor = False
        End Try
        Try
            ' The four ID counters form one group: if any one is missing, all four become -1, even
            ' those that were read.
            RegimeIdCounter = info.GetInt32("RegimeIdCounter")
            SFTypeIdCounter = info.GetInt32("SFTypeIdCounter")
            PeopleIdCounter = info.GetInt32("PeopleIdCounter")
            EventIdCounter = info.GetInt32("EventIdCounter")
        Catch ex As Exception
            RegimeIdCounter = -1
            SFTypeIdCounter = -1
            PeopleIdCounter = -1
            EventIdCounter = -1

        End Try
        Try
            LocIdCounter = info.GetInt32("LocIdCounter")
        Catch
            LocIdCounter = -1
        End Try

        Try
            ' Each extra-tab group resets to name "" and event -1. Tabs 2 and 3 share one Try, so
            ' either missing resets both.
            ExtraTabName = info.GetString("ExtraTabName")
            ExtraTabEvent = info.GetInt32("ExtraTabEvent")
        Catch ex As Exception
            ExtraTabEvent = -1
            ExtraTabName = ""

        End Try
        Try
            ExtraTabName2 = info.GetString("ExtraTabName2")
            ExtraTabEvent2 = info.GetInt32("ExtraTabEvent2")
            ExtraTabName3 = info.GetString("ExtraTabName3")
            ExtraTabEvent3 = info.GetInt32("ExtraTabEvent3")
        Catch ex As Exception
            ExtraTabEvent2 = -1
            ExtraTabName2 = ""
            ExtraTabEvent3 = -1
            ExtraTabName3 = ""

        End Try

        Try
            ExtraTabName4 = info.GetString("ExtraTabName4")
            ExtraTabEvent4 = info.GetInt32("ExtraTabEvent4")
        Catch ex As Exception
            ExtraTabEvent4 = -1
            ExtraTabName4 = ""

        End Try

        Try
            ' Map metadata is one group. If any key is missing, fixed defaults are used:
            ' "Unnamed", "Unkown" and version 1.
            MapName = info.GetString("MapName")
            MapDesigner = info.GetString("MapDesigner")
            MapVersion = info.GetInt32("MapVersion")
        Catch ex As Exception
            MapName = "Unnamed"
            MapDesigner = "Unkown"
            MapVersion = 1
        End Try
        Try
            CombatLogId = info.GetInt32("CombatLogId")
        Catch ex As Exception
            CombatLogId = 0
        End Try

        Try
            scenarioVersion = info.GetString("scenarioVersion")
        Catch ex As Exception
            scenarioVersion = ""
        End Try


        Try
            scenarioVersionMaster = info.GetString("scenarioVersionMaster")
        Catch ex As Exception
            scenarioVersionMaster = ""
        End Try
        Try
            transportMovementType = info.GetValue("transportMovementType", transportMovementType.GetType)
        Catch ex As Exception
            ' Zeroes indexes 0 to MoveGroup2 of the field's existing array without resizing it, so
            ' that array must already reach MoveGroup2.
            For i = 0 To MoveGroup2
                transportMovementType(i) = 0
            Next
        End Try
        Try
            transportMovementType2 = info.GetValue("transportMovementType2", transportMovementType2.GetType)
        Catch ex As Exception
            For i = 0 To MoveGroup2
                transportMovementType2(i) = 0
            Next
        End Try

        Try
            ' These three counters and modes default to 0 when absent.
            se1_earlyCinematicsLogin = info.GetInt32("se1_earlyCinematicsLogin")

        Catch
            se1_earlyCinematicsLogin = 0
        End Try

        Try
            specialSaveMode = info.GetInt32("specialSaveMode")
        Catch
            specialSaveMode = 0
        End Try
        Try
            battleReportIdCounter = info.GetInt32("battleReportIdCounter")
        Catch
            battleReportIdCounter = 0
        End Try

        ' Rules 316, 317 and 319 are never left at 0 after loading; a stored 0 becomes 1.
        If RuleVar(316) = 0 Then
            RuleVar(316) = 1
        End If
        If RuleVar(317) = 0 Then
            RuleVar(317) = 1
        End If
        If RuleVar(319) = 0 Then
            RuleVar(319) = 1
        End If
        ' This changes the shared editor state, not the loaded data: HideUnit is set to 2 only
        ' when rule 344 is 1 and HideUnit is still 0.
        If RuleVar(344) = 1 And TGame.EditObj.HideUnit = 0 Then
            TGame.EditObj.HideUnit = 2
        End If

        ' RuleString is not read in this constructor, so this loop depends on it already being
        ' filled. Each rule from 440 to LocTypeGroup1 with an empty name has its value cleared to
        ' 0.
        For i = 440 To LocTypeGroup1
            If RuleString(i) = "" Then
                RuleVar(i) = 0
            End If

        Next

        Try

            ' The eight chat arrays are sized together from one counter and then each is replaced
            ' by its stored array. A failure in any read resets all eight to one slot with counter
            ' -1.
            chatMesCounter = info.GetInt32("chatMesCounter")
            If chatMesCounter > -1 Then
                ReDim chatMesFrom(chatMesCounter)
                ReDim chatMesTo(chatMesCounter)
                ReDim chatMesFromPlayer(chatMesCounter)
                ReDim chatMesToPlayer(chatMesCounter)
                ReDim chatMesText(chatMesCounter)
                ReDim chatMesVersion(chatMesCounter)
                ReDim chatMesRound(chatMesCounter)
                ReDim chatMesTurn(chatMesCounter)

            Else
                ReDim chatMesFrom(0)
                ReDim chatMesTo(0)
                ReDim chatMesFromPlayer(0)
                ReDim chatMesToPlayer(0)
                ReDim chatMesText(0)
                ReDim chatMesVersion(0)
                ReDim chatMesRound(0)
                ReDim chatMesTurn(0)
            End If
            chatMesFrom = info.GetValue("chatMesFrom", chatMesFrom.GetType)
            chatMesTo = info.GetValue("chatMesTo", chatMesTo.GetType)
            chatMesFromPlayer = info.GetValue("chatMesFromPlayer", chatMesFromPlayer.GetType)
            chatMesToPlayer = info.GetValue("chatMesToPlayer", chatMesToPlayer.GetType)
            chatMesText = info.GetValue("chatMesText", chatMesText.GetType)
            chatMesVersion = info.GetValue("chatMesVersion", chatMesVersion.GetType)
            chatMesRound = info.GetValue("chatMesRound", chatMesRound.GetType)
            chatMesTurn = info.GetValue("chatMesTurn", chatMesTurn.GetType)

        Catch ex As Exception
            chatMesCounter = -1
            ReDim chatMesFrom(0)
            ReDim chatMesTo(0)
            ReDim chatMesFromPlayer(0)
            ReDim chatMesToPlayer(0)
            ReDim chatMesText(0)
            ReDim chatMesVersion(0)
            ReDim chatMesRound(0)
            ReDim chatMesTurn(0)
        End Try

        ' Always reset on load, whatever the file held, since this flag is never read from info.
        askedAboutChat = False

        '-- End of Load Part :)
        Version = CONSTVERSION
    End Sub

End Class
