Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Writes the whole object graph to fileloc with BinaryFormatter, and FileMode.Create replaces
    ''' any file already at that path. Because the class implements ISerializable, the formatter
    ''' gets the stored values from the class's GetObjectData. The matching reader is deserialize,
    ''' which opens the same format through SaveBinderClass and then upgrades the loaded data.
    ''' </summary>
    Sub serialize(ByVal fileloc As String)
        'sub serializes the the instance of the dataclass

        Dim formatterX As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim streamX As System.IO.FileStream

        ' For Product 7 the oversized string lists are trimmed on the live instance first, so the
        ' pruned lists, not the full ones, are written to the file.
        If Me.Product = 7 Then Me.Serialize_BugFixes_SE()

        ' FileShare.ReadWrite lets other handles open the file while it is being written.
        streamX = New System.IO.FileStream(fileloc, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        ' Collects garbage and handles pending window messages just before the blocking Serialize
        ' call, because the window cannot repaint while Serialize runs.
        GC.Collect()
        System.Windows.Forms.Application.DoEvents()
        formatterX = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        formatterX.Serialize(streamX, Me)

        ' Closing the stream flushes the buffered bytes to disk. The second collect and DoEvents
        ' pair runs after the formatter and stream have been released.
        streamX.Close()
        streamX = Nothing
        formatterX = Nothing
        GC.Collect()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Trims string lists in place before a save, and only when Product is 7 and Round is above 0.
    ''' The lists found for IDs 511 and 512 are emptied. The list for 505 is cut down to rows whose
    ''' column 2 holds 4, but only once it has more than 100123 rows. The list for 198 loses rows
    ''' older than 120 rounds, but only once it has more than 40123 rows.
    ''' </summary>
    Sub Serialize_BugFixes_SE()
        'sub fixes issue in SE.20150903 saved games where development language logs were insane size

        Dim tempcounter3 As Integer

        Dim templongcounter As Integer
        Dim stringlistnr1 As Integer
        Dim stringlistnr2 As Integer
        Dim stringlistnr3 As Integer
        Dim stringlistnr4 As Integer
        Dim stringlistnr5 As Integer

        If Me.Product = 7 And Me.Round > 0 Then
            ' Each lookup pairs the "SE_Data" tag with a number, and the result is used as an
            ' index into StringListObj.
            stringlistnr1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 505, 0, 0))
            stringlistnr2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 511, 0, 0))
            stringlistnr3 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 512, 0, 0))
            stringlistnr4 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 198, 0, 0))
            stringlistnr5 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", CONSTVERSIONDISPLAYMINUS, 0, 0))

            Me.StringListObj(stringlistnr2).ClearAllRows()
            Me.StringListObj(stringlistnr3).ClearAllRows()

            ' Pruning only starts above 100123 rows, so smaller logs keep every row and only
            ' oversized ones are rewritten.
            If DrawMod.TGame.Data.StringListObj(stringlistnr1).Length > 100123 Then
                ' In VB, Dim a(n) gives n+1 entries, indices 0 to n, which is one flag per row
                ' because rows run from 0 to Length. RemoveMultipleRow takes the rows flagged
                ' True.
                Dim tempbool(StringListObj(stringlistnr1).Length) As Boolean
                Dim BoolCounter As Integer

                BoolCounter = 0
                ' Rows are only flagged inside the loop and are removed together afterwards, so
                ' the direction of the loop does not shift any row index while it runs.
                For tempcounter3 = StringListObj(stringlistnr1).Length To 0 Step -1 'going through all log messages

                    ' Val parses the leading number of column 2, and empty or non-numeric text
                    ' gives 0. For example, a row with "" is flagged for removal, while a row with
                    ' "4" is kept and its column 4 text gets the truncation prefix.
                    If CInt(Val(StringListObj(stringlistnr1).Data(tempcounter3, 2))) <> 4 Then 'if it is not a language string, remove it
                        tempbool(tempcounter3) = True
                        BoolCounter = BoolCounter + 1
                    Else
                        'label the kept log message as truncated
                        StringListObj(stringlistnr1).Data(tempcounter3, 4) = "[Truncated_Huge_Log] " & StringListObj(stringlistnr1).Data(tempcounter3, 4)
                    End If
                Next tempcounter3
                ' Removes every flagged row in a single call after all flags are set.
                StringListObj(stringlistnr1).RemoveMultipleRow(tempbool) 'remove the marked messages

            End If

            ' The second list is pruned by age and only above 40123 rows.
            If DrawMod.TGame.Data.StringListObj(stringlistnr4).Length > 40123 Then
                Dim tempbool(StringListObj(stringlistnr4).Length) As Boolean
                Dim BoolCounter As Integer

                BoolCounter = 0
                For tempcounter3 = StringListObj(stringlistnr4).Length To 0 Step -1

                    ' Column 1 is read as a round number. Val("85x") gives 85, and the Double
                    ' result is converted to Integer on assignment.
                    templongcounter = Val(StringListObj(stringlistnr4).Data(tempcounter3, 1))
                    ' Example: with Round 200 the cutoff is 80, so a row from round 79 is removed
                    ' and a row from round 80 is kept. With Round 100 the cutoff is -20, so a row
                    ' from round -5 stays and one from -30 goes.
                    If templongcounter < Me.Round - 120 Or (templongcounter < 0 And Me.Round >= 121) Then 'remove all old log entries
                        tempbool(tempcounter3) = True
                        BoolCounter = BoolCounter + 1
                    End If
                Next tempcounter3
                StringListObj(stringlistnr4).RemoveMultipleRow(tempbool)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the file exclusively and deserializes a DataClass through the SaveBinderClass binder.
    ''' It then upgrades the loaded instance in place: it fills a default rule value, grows per-type
    ''' arrays, rebuilds ID counters and assigns missing IDs. It also converts old reinforcement
    ''' references into reinforcement slots and applies fixups that depend on Product. The upgraded
    ''' instance is returned.
    ''' </summary>
    Public Shared Function deserialize(ByVal fileloc As String) As DataClass
        'creates an instance of the dataclass from a file
        Dim formatterX As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim streamX As System.IO.FileStream
        Dim tempdata As DataClass

        Dim tempcounter As Integer
        Dim tempcounter2 As Integer
        Dim tempbool As Boolean
        Dim tempstring As String

        ' FileMode.Open throws if the file does not exist, and FileShare.None makes the open fail
        ' while another handle holds the file.
        streamX = New System.IO.FileStream(fileloc, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Try
            formatterX = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' With the binder set, every type name stored in the file is resolved through
            ' SaveBinderClass during Deserialize.
            formatterX.Binder = New SaveBinderClass
            GC.Collect()
            System.Windows.Forms.Application.DoEvents()
            ' CType throws if the root object is not a DataClass. The Finally block closes the
            ' stream whether deserialization succeeds or throws.
            tempdata = CType(formatterX.Deserialize(streamX), DataClass)
            streamX.Flush()
        Finally
            streamX.Close()
        End Try
        streamX = Nothing
        formatterX = Nothing

        ' A stored RuleVar(306) of exactly 0 is replaced by 0.3 on every load, so zero cannot
        ' survive a save and load.
        If tempdata.RuleVar(306) = 0 Then tempdata.RuleVar(306) = 0.3

        With tempdata
            ' A second designer name equal to the first is blanked.
            If .Designer = .Designer2 Then .Designer2 = ""

            ' Grows the four model arrays of each SF type to ResearchCounter with ReDim Preserve,
            ' which keeps the existing entries. Example: an upper bound of 10 with ResearchCounter
            ' 15 adds indices 11 to 15 with default values. Arrays that are already large enough
            ' are left unchanged, so they never shrink.
            For tempcounter = 0 To .SFTypeCounter
                'extend the model arrays to the number of research levels
                If .SFTypeObj(tempcounter).ModelLastState.GetUpperBound(0) < .ResearchCounter Then
                    ReDim Preserve .SFTypeObj(tempcounter).ModelLastState(.ResearchCounter)
                    ReDim Preserve .SFTypeObj(tempcounter).ModelPossibleImp(.ResearchCounter)
                    ReDim Preserve .SFTypeObj(tempcounter).ModelImproveEvent(.ResearchCounter)
                    ReDim Preserve .SFTypeObj(tempcounter).ModelAutoImprovement(.ResearchCounter)
                End If
            Next tempcounter

            ' Each location type has research slots 0 to 4. Any slot that points past
            ' ResearchCounter is reset to -1, for example 20 becomes -1 when ResearchCounter is
            ' 15.
            For tempcounter = 0 To .LocTypeCounter
                For tempcounter2 = 0 To 4
                    If .LocTypeObj(tempcounter).Research(tempcounter2) > .ResearchCounter Then
                        .LocTypeObj(tempcounter).Research(tempcounter2) = -1
                    End If
                Next tempcounter2
            Next tempcounter

            ' A counter of -1 is rebuilt as the highest existing regime id, with 0 as the minimum.
            ' Every regime whose id is -1 then gets the next counter value. Example: ids 3, -1 and
            ' 7 give a counter of 7, and the middle regime becomes 8. People, events, locations
            ' and SF types follow the same rebuild-then-assign pattern below.
            If .RegimeIdCounter = -1 Then
                .RegimeIdCounter = 0
                For tempcounter = 0 To .RegimeCounter
                    If .RegimeObj(tempcounter).id >= .RegimeIdCounter Then .RegimeIdCounter = .RegimeObj(tempcounter).id
                Next tempcounter
            End If
            For tempcounter = 0 To .RegimeCounter
                If .RegimeObj(tempcounter).id = -1 Then
                    ' The counter is raised before it is assigned, so when it was just rebuilt the
                    ' new ids start one above the highest existing id.
                    .RegimeIdCounter += 1
                    .RegimeObj(tempcounter).id = .RegimeIdCounter
                End If
            Next tempcounter

            ' Same pattern as for regimes, applied to people.
            If .PeopleIdCounter = -1 Then
                .PeopleIdCounter = 0
                For tempcounter = 0 To .PeopleCounter
                    If .PeopleObj(tempcounter).id >= .PeopleIdCounter Then .PeopleIdCounter = .PeopleObj(tempcounter).id
                Next tempcounter
            End If
            For tempcounter = 0 To .PeopleCounter
                If .PeopleObj(tempcounter).id = -1 Then
                    .PeopleIdCounter += 1
                    .PeopleObj(tempcounter).id = .PeopleIdCounter
                End If
            Next tempcounter

            ' Same pattern, applied to events.
            If .EventIdCounter = -1 Then
                .EventIdCounter = 0
                For tempcounter = 0 To .EventCounter
                    If .EventObj(tempcounter).Id >= .EventIdCounter Then .EventIdCounter = .EventObj(tempcounter).Id
                Next tempcounter
            End If
            For tempcounter = 0 To .EventCounter
                If .EventObj(tempcounter).Id = -1 Then
                    .EventIdCounter += 1
                    .EventObj(tempcounter).Id = .EventIdCounter
                End If
            Next tempcounter

            ' Same pattern, applied to locations.
            If .LocIdCounter = -1 Then
                .LocIdCounter = 0
                For tempcounter = 0 To .LocCounter
                    If .LocObj(tempcounter).ID >= .LocIdCounter Then
                        .LocIdCounter = .LocObj(tempcounter).ID
                    End If
                Next tempcounter
            End If
            For tempcounter = 0 To .LocCounter
                If .LocObj(tempcounter).ID = -1 Then
                    .LocIdCounter += 1
                    .LocObj(tempcounter).ID = .LocIdCounter
                End If
            Next tempcounter

            ' Same pattern, applied to SF types.
            If .SFTypeIdCounter = -1 Then
                .SFTypeIdCounter = 0
                For tempcounter = 0 To .SFTypeCounter
                    If .SFTypeObj(tempcounter).Id >= .SFTypeIdCounter Then
                        .SFTypeIdCounter = .SFTypeObj(tempcounter).Id
                    End If
                Next tempcounter
            End If
            For tempcounter = 0 To .SFTypeCounter
                If .SFTypeObj(tempcounter).Id = -1 Then
                    .SFTypeIdCounter += 1
                    .SFTypeObj(tempcounter).Id = .SFTypeIdCounter
                End If
            Next tempcounter

            ' Unlike the other counters, reinfIdCounter is raised to the highest ReinfId on every
            ' load, not only when it is -1. AddReinf relies on this because it creates new ids by
            ' incrementing the counter.
            If .reinfIdCounter = -1 Then
                .reinfIdCounter = 0
            End If
            For tempcounter = 0 To .ReinfCounter
                If .ReinfId(tempcounter) > .reinfIdCounter Then .reinfIdCounter = .ReinfId(tempcounter)
            Next tempcounter

            ' A ReinfCounter of -1 means there are no reinforcement slots yet. Each of the three
            ' reinforcement fields of an SF type then holds an offset into TempString starting at
            ' 750, which gives the name. That name is matched against ReinfName, a new slot is
            ' added when nothing matches, and the field is rewritten as a slot index. Example: two
            ' SF types with type 2 both read TempString(752); the first adds slot 0 and the second
            ' finds it, so both end up with 0.
            If .ReinfCounter = -1 Then 'convert the old reinforcement types into reinforcement slots
                For tempcounter = 0 To .SFTypeCounter
                    If .SFTypeObj(tempcounter).ReinforcementType > -1 Then
                        tempstring = .TempString(750 + .SFTypeObj(tempcounter).ReinforcementType)
                        tempbool = False
                        ' On the first conversion ReinfCounter is still -1, so this For 0 To -1
                        ' loop runs no iterations and goes straight to AddReinf.
                        For tempcounter2 = 0 To .ReinfCounter
                            If .ReinfName(tempcounter2) = tempstring Then
                                tempbool = True
                                .SFTypeObj(tempcounter).ReinforcementType = tempcounter2
                                Exit For
                            End If
                        Next tempcounter2
                        If tempbool = False Then
                            ' AddReinf increments ReinfCounter, so ReinfCounter is the index of
                            ' the slot it just created.
                            .AddReinf(tempstring)
                            .SFTypeObj(tempcounter).ReinforcementType = .ReinfCounter
                        End If
                    End If

                    ' The second reinforcement field is converted the same way as the first.
                    If .SFTypeObj(tempcounter).ReinforcementType2 > -1 Then
                        tempstring = .TempString(750 + .SFTypeObj(tempcounter).ReinforcementType2)
                        tempbool = False
                        For tempcounter2 = 0 To .ReinfCounter
                            If .ReinfName(tempcounter2) = tempstring Then
                                tempbool = True
                                .SFTypeObj(tempcounter).ReinforcementType2 = tempcounter2
                                Exit For
                            End If
                        Next tempcounter2
                        If tempbool = False Then
                            .AddReinf(tempstring)
                            .SFTypeObj(tempcounter).ReinforcementType2 = .ReinfCounter
                        End If
                    End If

                    ' The third reinforcement field is converted the same way as the first.
                    If .SFTypeObj(tempcounter).ReinforcementType3 > -1 Then
                        tempstring = .TempString(750 + .SFTypeObj(tempcounter).ReinforcementType3)
                        tempbool = False
                        For tempcounter2 = 0 To .ReinfCounter
                            If .ReinfName(tempcounter2) = tempstring Then
                                tempbool = True
                                .SFTypeObj(tempcounter).ReinforcementType3 = tempcounter2
                                Exit For
                            End If
                        Next tempcounter2
                        If tempbool = False Then
                            .AddReinf(tempstring)
                            .SFTypeObj(tempcounter).ReinforcementType3 = .ReinfCounter
                        End If
                    End If
                Next tempcounter
                ' TempString 750 to 799 is cleared once the conversion is done, so the old name
                ' table is not read again.
                For tempcounter = 750 To 799
                    .TempString(tempcounter) = ""
                Next tempcounter
            End If

            ' Rename and rule fixups keyed on Product and Version. The InStr test runs on the
            ' lowercased name, so "barbarossa" matches in any letter case.
            If .Product = -1 And .Version < 130 Then .RuleSetName = "Imported old AT scenario"
            If .Product = 4 And InStr(.Name.ToLower, "barbarossa") > 0 Then .RuleVar(999) = 1

            ' Product values of 5 and below, including -1, get RuleVar 401 to 499 and RuleVar 540
            ' reset to 0.
            If .Product <= 5 Then 'for old games reset the rulevars 401-499 and 540
                For tempcounter = 401 To 499
                    .RuleVar(tempcounter) = 0
                Next tempcounter
                .RuleVar(540) = 0
            End If

            ' For Product 6 each hex of map 0 is checked. If its Location belongs to a location
            ' type with preferSlot 3, the location index moves to Location3 and Location is
            ' cleared to -1. Other maps are not visited.
            If .Product = 6 Then 'move locations to their preferred slot
                Dim locationnr As Integer
                Dim loctypenr As Integer

                For tempcounter = 0 To .MapObj(0).MapWidth
                    For tempcounter2 = 0 To .MapObj(0).MapHeight
                        locationnr = .MapObj(0).HexObj(tempcounter, tempcounter2).Location
                        If locationnr > -1 Then
                            loctypenr = .LocObj(locationnr).Type
                            If .LocTypeObj(loctypenr).preferSlot = 3 Then
                                .MapObj(0).HexObj(tempcounter, tempcounter2).Location3 = .MapObj(0).HexObj(tempcounter, tempcounter2).Location
                                .MapObj(0).HexObj(tempcounter, tempcounter2).Location = -1
                            End If
                        End If
                    Next tempcounter2
                Next tempcounter
            End If
        End With
        Return tempdata
    End Function

    'The below functions load the sprites from the scenario file library
    Sub LoadGraphics(ByVal tformref As Form1)
        Dim tempcounter As Integer
        Dim tempstring As String

        ' FlagForDelete runs before any sprite is loaded and DeleteFlaggedBitmaps runs after all
        ' of them, so together they bracket the whole reload.
        BitmapStore.FlagForDelete()

        ' tformref may be Nothing. Progress labels are skipped in that case, but DoEvents still
        ' runs.
        If tformref IsNot Nothing Then tformref.Label1.Text = "Loading Scn Gfx 4/6"
        System.Windows.Forms.Application.DoEvents()

        tempstring = ""
        If Me.LandscapeTypeCounter > -1 Then
            For tempcounter = 0 To Me.LandscapeTypeCounter
                Me.LandscapeTypeObj(tempcounter).LoadSprites()
                ' Progress counts from 0: with LandscapeTypeCounter 4 the first step reads "0 of
                ' 4". Str puts a leading space before non-negative numbers, and Trim removes it.
                tempstring = Trim(Str(tempcounter)) & " of " & Trim(Str(Me.LandscapeTypeCounter))
                If tformref IsNot Nothing Then tformref.Label1.Text = "Loading Scn Gfx 4/6, step " & tempstring
                System.Windows.Forms.Application.DoEvents()
            Next tempcounter
        End If

        If Me.RoadTypeCounter > -1 Then
            For tempcounter = 0 To Me.RoadTypeCounter
                Me.RoadTypeObj(tempcounter).LoadSprites()
            Next tempcounter
        End If

        If tformref IsNot Nothing Then tformref.Label1.Text = "Loading Scn Gfx 5/6"
        System.Windows.Forms.Application.DoEvents()

        If Me.SFTypeCounter > -1 Then
            For tempcounter = 0 To Me.SFTypeCounter
                ' For SF types the label is updated before each LoadSprites call, while for
                ' landscapes it is updated after.
                tempstring = Trim(Str(tempcounter)) & " of " & Trim(Str(Me.SFTypeCounter))
                If tformref IsNot Nothing Then tformref.Label1.Text = "Loading Scn Gfx 5/6, step " & tempstring
                System.Windows.Forms.Application.DoEvents()
                Me.SFTypeObj(tempcounter).LoadSprites()
            Next tempcounter
        End If

        If tformref IsNot Nothing Then tformref.Label1.Text = "Loading Scn Gfx 6/6"
        System.Windows.Forms.Application.DoEvents()

        If Me.RegimeCounter > -1 Then
            For tempcounter = 0 To Me.RegimeCounter
                Me.RegimeObj(tempcounter).LoadSprites()
            Next tempcounter
        End If

        If Me.RiverTypeCounter > -1 Then
            For tempcounter = 0 To Me.RiverTypeCounter
                Me.RiverTypeObj(tempcounter).LoadSprites()
            Next tempcounter
        End If

        If Me.PeopleCounter > -1 Then
            For tempcounter = 0 To Me.PeopleCounter
                Me.PeopleObj(tempcounter).LoadSprites()
            Next tempcounter
        End If
        If Me.HistoricalUnitCounter > -1 Then
            For tempcounter = 0 To Me.HistoricalUnitCounter
                Me.HistoricalUnitObj(tempcounter).LoadSprites()
            Next tempcounter
        End If

        ' Only bridge 0 is loaded. The event pictures, small pictures and the scenario's own
        ' overlay follow, and all of them finish before the flagged bitmaps are deleted.
        Me.BridgeObj(0).LoadSprites()
        Me.EventPicLoadSprites()
        Me.SmallPicLoadSprites()
        Me.LoadSprites()

        BitmapStore.DeleteFlaggedBitmaps()
    End Sub

    ''' <summary>
    ''' Loads the permanent overlay. An ID above 0 is reloaded into its existing BitmapStore slot,
    ''' while 0 or below counts as not loaded and gets a new slot from AddFile. When the overlay is
    ''' not in use, the ID is set to -1.
    ''' </summary>
    Sub LoadSprites()
        'the permanent overlay
        If PermanentOverlayUse Then
            If PermanentOverlaySpriteID > 0 Then
                BitmapStore.ReloadFile(PermanentOverlaySpriteID, PermanentOverlayName, False, False, False, False)
            Else
                PermanentOverlaySpriteID = BitmapStore.AddFile(PermanentOverlayName, False, False, False)
            End If
        Else
            PermanentOverlaySpriteID = -1
        End If
    End Sub

    ''' <summary>
    ''' Removes the bitmap of each event picture from BitmapStore, highest index first. The name and
    ''' number arrays and EventPicCounter are left as they are.
    ''' </summary>
    Sub EventPicKill()
        'kills all Bitmaps linked to this scenario
        Dim tempcounter As Integer
        For tempcounter = Me.EventPicCounter To 0 Step -1
            BitmapStore.RemoveBitmapNr(EventPicNr(tempcounter))
        Next tempcounter
    End Sub

    ''' <summary>
    ''' Stores the returned bitmap number, since ReloadFile takes the current number and gives back
    ''' the one to keep.
    ''' </summary>
    Sub EventPicReplaceprite(ByVal nr As Integer, ByVal filename As String)
        'only reloads 1 event picture, stores the filename for future reconstruction

        Me.EventPicName(nr) = filename
        Me.EventPicNr(nr) = BitmapStore.ReloadFile(Me.EventPicNr(nr), filename, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Rebuilds every EventPicNr from its stored file name, so bitmap numbers read from a save file
    ''' are replaced with fresh ones.
    ''' </summary>
    Sub EventPicLoadSprites()
        Dim tempcounter As Integer

        If Me.EventPicCounter = -1 Then Exit Sub

        For tempcounter = 0 To Me.EventPicCounter
            Me.EventPicNr(tempcounter) = BitmapStore.AddFile(Me.EventPicName(tempcounter), False, False, False)
        Next tempcounter

    End Sub

    ''' <summary>
    ''' The order matters. References to nr are cleared to -1 first, and LibVars pointing at it are
    ''' removed. Only then is each later slot shifted down and its references renumbered from i+1 to
    ''' i. Example: with EventPicCounter 3, removing 1 maps 1 to -1, then 2 to 1 and 3 to 2.
    ''' Renumbering first would merge references to slot 2 with those to the removed slot.
    ''' </summary>
    Sub RemoveEventPic(ByVal nr As Integer)
        Dim tempcounter As Integer

        Me.EventChangeEventNr(nr, -1)
        BitmapStore.RemoveBitmapNr(Me.EventPicNr(nr))

        ' When the last slot is removed its entries are blanked and the counter drops, but the
        ' arrays keep their size.
        If nr >= Me.EventPicCounter Then 'this was the last one, so no need to rebuild
            Me.EventPicName(nr) = ""
            Me.EventPicNr(nr) = -1

            Me.EventPicCounter -= 1
        Else 'there are other entries so rebuild
            For tempcounter = nr To Me.EventPicCounter - 1
                Me.EventPicName(tempcounter) = Me.EventPicName(tempcounter + 1)
                Me.EventPicNr(tempcounter) = Me.EventPicNr(tempcounter + 1)
                Me.eventPicLibId(tempcounter) = Me.eventPicLibId(tempcounter + 1)

                Me.EventChangeEventNr(tempcounter + 1, tempcounter)
            Next tempcounter

            Me.EventPicCounter -= 1
            ReDim Preserve Me.EventPicName(Me.EventPicCounter)
            ReDim Preserve Me.EventPicNr(Me.EventPicCounter)

        End If
    End Sub

    ''' <summary>
    ''' Returns the first slot whose library slot is valid, whose library name equals libname and
    ''' whose library id equals eventPicOrigSlot, and whose picture name equals teventpicName. An
    ''' empty teventpicName matches any name. The result is -1 when nothing matches.
    ''' </summary>
    Function FindEventPic(ByVal teventpicName As String, ByVal eventPicOrigSlot As Integer, ByVal libname As String) As Integer
        'this function searches and returns the eventpicslot number linked to the picture name
        Dim tempcounter As Integer

        For tempcounter = 0 To Me.EventPicCounter
            If Me.eventPicLibId(tempcounter).libSlot > -1 Then
                If Me.LibraryObj(Me.eventPicLibId(tempcounter).libSlot).name = libname Then
                    If (Me.EventPicName(tempcounter) = teventpicName Or teventpicName = "") And Me.eventPicLibId(tempcounter).id = eventPicOrigSlot Then
                        Return tempcounter
                    End If
                End If
            End If
        Next tempcounter
        Return -1
    End Function

    ''' <summary>
    ''' Same search as the overload above, but without any name test.
    ''' </summary>
    Function FindEventPic(ByVal eventPicOrigSlot As Integer, ByVal libname As String) As Integer
        'this function searches and returns the eventpicslot number linked to the library slot id
        Dim tempcounter As Integer

        For tempcounter = 0 To Me.EventPicCounter
            If Me.eventPicLibId(tempcounter).libSlot > -1 Then
                If Me.LibraryObj(Me.eventPicLibId(tempcounter).libSlot).name = libname Then
                    If Me.eventPicLibId(tempcounter).id = eventPicOrigSlot Then
                        Return tempcounter
                    End If
                End If
            End If
        Next tempcounter
        Return -1
    End Function

    ''' <summary>
    ''' Grows the three parallel arrays together, so after the call the new slot's index is
    ''' EventPicCounter. The new slot gets an empty LibIdClass and a freshly loaded bitmap.
    ''' </summary>
    Sub AddEventPic(ByVal filename As String)
        'this sub adds a event pic slot

        Me.EventPicCounter += 1
        ReDim Preserve Me.EventPicName(Me.EventPicCounter)
        ReDim Preserve Me.EventPicNr(Me.EventPicCounter)
        ReDim Preserve Me.eventPicLibId(Me.EventPicCounter)

        Me.EventPicName(Me.EventPicCounter) = filename
        Me.eventPicLibId(Me.EventPicCounter) = New LibIdClass
        Me.EventPicNr(Me.EventPicCounter) = BitmapStore.AddFile(filename, False, False, False)


    End Sub

    ''' <summary>
    ''' Scans every cell of every string list whose column type is EventPicId, then LibVars, then
    ''' action cards. Passing newnr -1 unlinks a picture: LibVars holding oldnr are removed and
    ''' action card fields become -1. RemoveEventPic calls this once with -1 and then once per
    ''' shifted slot.
    ''' </summary>
    Sub EventChangeEventNr(ByVal oldnr As Integer, ByVal newnr As Integer)
        'this scenario-wide sub replaces the linked event picture number oldnr by newnr
        Dim tempcounter As Integer
        Dim tempcounter2 As Integer
        Dim tempcounter3 As Integer
        Dim tempnumber As Integer

        For tempcounter = 0 To Me.StringListCounter
            For tempcounter2 = 0 To Me.StringListObj(tempcounter).Width
                For tempcounter3 = 0 To Me.StringListObj(tempcounter).Length
                    If Me.StringListObj(tempcounter).ColValueType(tempcounter2) = NewEnums.LibVarValueType.EventPicId Then
                        If Me.StringListObj(tempcounter).Data(tempcounter3, tempcounter2).Length <> 0 Then
                            ' Every non-empty cell of such a column is written back through Val,
                            ' even when it does not match. For example "3x" becomes "3", and empty
                            ' cells stay untouched.
                            tempnumber = Val(Me.StringListObj(tempcounter).Data(tempcounter3, tempcounter2))
                            If tempnumber = oldnr Then
                                tempnumber = newnr
                            End If
                            Me.StringListObj(tempcounter).Data(tempcounter3, tempcounter2) = tempnumber.ToString
                        End If
                    End If
                Next tempcounter3
            Next tempcounter2
        Next tempcounter


        'replace or delete LibVar values whose value need to be adjusted
        For tempcounter = Me.LibVarCounter To 0 Step -1
            ' Runs from the highest index down, because entries can be removed inside the loop.
            If Me.LibVarObj(tempcounter).valueType = NewEnums.LibVarValueType.EventPicId And Me.LibVarObj(tempcounter).value = oldnr Then
                If newnr = -1 Then
                    Me.RemoveLibVar(tempcounter)
                Else
                    Me.LibVarObj(tempcounter).value = newnr
                End If
            End If
        Next tempcounter

        'replace actioncard values whose value needs to be adjusted
        For tempcounter = 0 To Me.ActionCardCounter
            ' Both picture fields of an action card are remapped on their own.
            If Me.ActionCardObj(tempcounter).EventPicNr = oldnr Then Me.ActionCardObj(tempcounter).EventPicNr = newnr
            If Me.ActionCardObj(tempcounter).AlternateEventPicNr = oldnr Then Me.ActionCardObj(tempcounter).AlternateEventPicNr = newnr
        Next tempcounter
    End Sub

    ''' <summary>
    ''' Removes the bitmap of each small picture from BitmapStore. The name and number arrays and
    ''' SmallPicCounter are left as they are.
    ''' </summary>
    Sub SmallPicKill()
        'kills all Bitmaps linked to this scenario
        Dim tempcounter As Integer

        For tempcounter = Me.SmallPicCounter To 0 Step -1
            BitmapStore.RemoveBitmapNr(SmallPicNr(tempcounter))
        Next tempcounter
    End Sub

    ''' <summary>
    ''' Small pictures pass True as the second flag to ReloadFile and AddFile, while event pictures
    ''' pass False.
    ''' </summary>
    Sub SmallPicReplaceprite(ByVal nr As Integer, ByVal filename As String)
        'only reloads 1 small picture, stores the filename for future reconstruction

        Me.SmallPicName(nr) = filename
        Me.SmallPicNr(nr) = BitmapStore.ReloadFile(Me.SmallPicNr(nr), filename, False, True, False, False)
    End Sub

    ''' <summary>
    ''' Rebuilds every SmallPicNr from its stored file name.
    ''' </summary>
    Sub SmallPicLoadSprites()
        Dim tempcounter As Integer

        If Me.SmallPicCounter = -1 Then Exit Sub

        For tempcounter = 0 To Me.SmallPicCounter
            Me.SmallPicNr(tempcounter) = BitmapStore.AddFile(Me.SmallPicName(tempcounter), False, True, False)
        Next tempcounter

    End Sub

    ''' <summary>
    ''' Follows the same order as RemoveEventPic. SmallChangeEventNr first unlinks nr with -1, the
    ''' bitmap is freed, and then later slots shift down with their references renumbered. Here the
    ''' library id array shrinks along with the others.
    ''' </summary>
    Sub RemoveSmallPic(ByVal nr As Integer)
        Dim tempcounter As Integer

        Me.SmallChangeEventNr(nr, -1)
        BitmapStore.RemoveBitmapNr(Me.SmallPicNr(nr))

        If nr >= Me.SmallPicCounter Then 'this was the last one, so no need to rebuild
            Me.SmallPicName(nr) = ""
            Me.SmallPicNr(nr) = -1

            Me.SmallPicCounter -= 1
        Else 'there are other entries so rebuild
            For tempcounter = nr To Me.SmallPicCounter - 1
                Me.SmallPicName(tempcounter) = Me.SmallPicName(tempcounter + 1)
                Me.SmallPicNr(tempcounter) = Me.SmallPicNr(tempcounter + 1)
                Me.SmallLibId(tempcounter) = Me.SmallLibId(tempcounter + 1)

                Me.SmallChangeEventNr(tempcounter + 1, tempcounter)
            Next tempcounter

            Me.SmallPicCounter -= 1
            ReDim Preserve Me.SmallPicName(Me.SmallPicCounter)
            ReDim Preserve Me.SmallPicNr(Me.SmallPicCounter)
            ReDim Preserve Me.SmallLibId(Me.SmallPicCounter)

        End If
    End Sub

    ''' <summary>
    ''' Removes a reinforcement slot with the same unlink-then-shift order, using
    ''' ReinfChangeEventNr. No bitmap is involved. The ids of the shifted slots move with them and
    ''' are not renumbered.
    ''' </summary>
    Sub RemoveReinf(ByVal nr As Integer)
        Dim tempcounter As Integer

        Me.ReinfChangeEventNr(nr, -1)

        If nr >= Me.ReinfCounter Then 'this was the last one, so no need to rebuild
            Me.ReinfName(nr) = ""
            Me.ReinfId(nr) = -1
            Me.ReinfLibId(nr) = New LibIdClass
            Me.ReinfCounter -= 1
            ' After the counter drops, nr is still a valid index because the arrays are not shrunk
            ' in this branch, so its ratio resets to the default of 1.
            Me.ReinfRatio(nr) = 1
        Else 'there are other entries so rebuild
            For tempcounter = nr To Me.ReinfCounter - 1
                Me.ReinfName(tempcounter) = Me.ReinfName(tempcounter + 1)
                Me.ReinfId(tempcounter) = Me.ReinfId(tempcounter + 1)
                Me.ReinfLibId(tempcounter) = Me.ReinfLibId(tempcounter + 1)
                Me.ReinfRatio(tempcounter) = Me.ReinfRatio(tempcounter + 1)

                Me.ReinfChangeEventNr(tempcounter + 1, tempcounter)
            Next tempcounter

            Me.ReinfCounter -= 1
            ReDim Preserve Me.ReinfName(Me.ReinfCounter)
            ReDim Preserve Me.ReinfId(Me.ReinfCounter)
            ReDim Preserve Me.ReinfLibId(Me.ReinfCounter)
            ReDim Preserve Me.ReinfRatio(Me.ReinfCounter)

        End If
    End Sub

    ''' <summary>
    ''' Unlike FindEventPic, the name here must match exactly, and an empty name only matches slots
    ''' whose name is also empty.
    ''' </summary>
    Function FindSmallPic(ByVal tsmallpicName As String, ByVal smallId As Integer, ByVal libname As String) As Integer
        'this function searches and returns the smallpicslot number linked to the picture name
        Dim tempcounter As Integer

        For tempcounter = 0 To Me.SmallPicCounter
            If Me.SmallLibId(tempcounter).libSlot > -1 Then
                If Me.LibraryObj(Me.SmallLibId(tempcounter).libSlot).name = libname Then
                    If Me.SmallPicName(tempcounter) = tsmallpicName And Me.SmallLibId(tempcounter).id = smallId Then
                        Return tempcounter
                    End If
                End If
            End If
        Next tempcounter
        Return -1
    End Function

    ''' <summary>
    ''' Same as the overload above, but matching only on library name and library id.
    ''' </summary>
    Function FindSmallPic(ByVal smallId As Integer, ByVal libname As String) As Integer
        'this function searches and returns the smallpicslot number linked to the library slot id
        Dim tempcounter As Integer

        For tempcounter = 0 To Me.SmallPicCounter
            If Me.SmallLibId(tempcounter).libSlot > -1 Then
                If Me.LibraryObj(Me.SmallLibId(tempcounter).libSlot).name = libname Then
                    If Me.SmallLibId(tempcounter).id = smallId Then
                        Return tempcounter
                    End If
                End If
            End If
        Next tempcounter
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first slot in library libname whose library id equals reinfId. An empty
    ''' treinfName matches any name, otherwise the name must match exactly. The result is -1 when
    ''' nothing matches.
    ''' </summary>
    Function FindReinf(ByVal treinfName As String, ByVal reinfId As Integer, ByVal libname As String) As Integer
        'this function searches and returns the reinfslot number linked to the reinforcement name
        Dim tempcounter As Integer

        For tempcounter = 0 To Me.ReinfCounter
            If Me.ReinfLibId(tempcounter).libSlot > -1 Then
                If Me.LibraryObj(Me.ReinfLibId(tempcounter).libSlot).name = libname Then
                    If (treinfName = "" Or Me.ReinfName(tempcounter) = treinfName) And Me.ReinfLibId(tempcounter).id = reinfId Then
                        Return tempcounter
                    ElseIf treinfName = "" And Me.ReinfLibId(tempcounter).id = reinfId Then
                        Return tempcounter
                    End If
                End If
            End If
        Next tempcounter
        Return -1
    End Function

    ''' <summary>
    ''' Grows the three small picture arrays together and loads the bitmap. After the call the new
    ''' slot is at index SmallPicCounter.
    ''' </summary>
    Sub AddSmallPic(ByVal filename As String)
        'this sub adds a small pic slot

        Me.SmallPicCounter += 1
        ReDim Preserve Me.SmallPicName(Me.SmallPicCounter)
        ReDim Preserve Me.SmallPicNr(Me.SmallPicCounter)
        ReDim Preserve Me.SmallLibId(Me.SmallPicCounter)

        Me.SmallLibId(Me.SmallPicCounter) = New LibIdClass
        Me.SmallPicName(Me.SmallPicCounter) = filename
        Me.SmallPicNr(Me.SmallPicCounter) = BitmapStore.AddFile(filename, False, True, False)

    End Sub

    ''' <summary>
    ''' The new slot's id is reinfIdCounter after incrementing. New ids therefore stay unique as
    ''' long as the counter is at least every existing ReinfId, which deserialize ensures on load.
    ''' The ratio defaults to 1.
    ''' </summary>
    Sub AddReinf(ByVal name As String)
        'this sub adds a reinforcement type slot

        Me.ReinfCounter += 1
        ReDim Preserve Me.ReinfName(Me.ReinfCounter)
        ReDim Preserve Me.ReinfId(Me.ReinfCounter)
        ReDim Preserve Me.ReinfLibId(Me.ReinfCounter)
        ReDim Preserve Me.ReinfRatio(Me.ReinfCounter)

        Me.ReinfLibId(Me.ReinfCounter) = New LibIdClass
        Me.reinfIdCounter += 1
        Me.ReinfRatio(Me.ReinfCounter) = 1
        Me.ReinfName(Me.ReinfCounter) = name
        Me.ReinfId(Me.ReinfCounter) = Me.reinfIdCounter

    End Sub

End Class
