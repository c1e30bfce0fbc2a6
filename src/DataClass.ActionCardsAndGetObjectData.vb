' Removes action cards while keeping every stored card number consistent, and writes the whole
' game state into a SerializationInfo for saving. RemoveActionCard first clears references to the
' removed card through ChangeActionCardNr with -1, then moves each later card down one slot and
' renumbers its references from i+1 to i, so card indices stay contiguous from 0 to
' ActionCardCounter. ChangeActionCardNr rewrites card numbers held in string list columns typed as
' action card ids, in library variables, in regime hands and in historical unit decks.
' GetObjectData stores each collection as a counter plus its array under fixed keys; the loader
' reads them back by those keys.
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable
    'Version
    'persistent data...

    'Library


    'Map routines

    'Landscape Types

    'RoadTypes

    'Regimes

    'Units

    'SubFormations

    'Locations

    'Items

    'People

    'Strings

    'Rules

    'River Types


    'AreaTypes

    'HistoricalUnitObj

    'Bridges

    'Action Cards

    'Researchs


    'Events

    'EventPics

    'SmallGraphics

    'Reinforcements

    'StringLists

    'Others

    'rule vars


    'CampaignSystem




    'Custom

    Public Sub RemoveActionCard(ByVal nr As Integer, Optional ByVal QuickMode As Boolean = False)

        ' Runs first, with -1, so references to the removed card are dropped before the shift
        ' renames the next card onto nr. If it ran after the shift, it would wipe references to
        ' the card that had just moved into slot nr.
        ChangeActionCardNr(nr, -1, QuickMode)

        'Removes databaseinternalls
        If nr < ActionCardCounter Then
            ' Ascending order avoids collisions. With ActionCardCounter 4 and nr 1, card 2 becomes
            ' 1 after the old 1 is gone, then 3 becomes 2 after 2 has been renamed, then 4 becomes
            ' 3. Each rename targets a number that is no longer in use.
            For i As Integer = nr To ActionCardCounter - 1

                ActionCardObj(i) = ActionCardObj(i + 1)
                ChangeActionCardNr(i + 1, i, QuickMode)

            Next
        End If

        ' The counter is the highest valid index. Removing the only card leaves -1, and the array
        ' is then left at its old size instead of being resized.
        ActionCardCounter = ActionCardCounter - 1
        If ActionCardCounter <> -1 Then
            ReDim Preserve ActionCardObj(ActionCardCounter)
        End If

    End Sub

    Public Sub ChangeActionCardNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, Optional ByVal QuickMode As Boolean = False)

        ' When QuickMode is set or Product is 7, string lists, library variables and historical
        ' unit decks are skipped, and only regime hands are updated. GetObjectData sets Product to
        ' 7 for saves made without admin rights, so after such a save this reduced path applies.
        If QuickMode = False And Not Product = 7 Then
            For i As Integer = 0 To StringListCounter
                ' Width and Length act as inclusive upper bounds for columns and rows. The column
                ' type check sits inside the row loop, so it is repeated for each row.
                For j As Integer = 0 To StringListObj(i).Width
                    For k As Integer = 0 To StringListObj(i).Length
                        If StringListObj(i).ColValueType(j) = NewEnums.LibVarValueType.ActionCardId Then
                            If StringListObj(i).Data(k, j).Length > 0 Then
                                ' Val reads the leading number, so text that does not start with a
                                ' number becomes 0. Every non-empty cell in such a column is
                                ' rewritten as a plain integer string, even when it does not
                                ' match; for example, "5abc" becomes "5". With Newnr -1, matching
                                ' cells become "-1" rather than being cleared.
                                Dim nr As Integer = CInt(Val(StringListObj(i).Data(k, j)))
                                If nr = Oldnr Then
                                    nr = Newnr
                                End If
                                StringListObj(i).Data(k, j) = nr.ToString
                            End If
                        End If
                    Next
                Next
            Next


            ' Runs from the top index down, since entries may be removed inside the loop. Only
            ' variables with an instance id above -1 are affected. On removal the variable itself
            ' is deleted rather than set to -1.
            For i As Integer = LibVarCounter To 0 Step -1
                If LibVarObj(i).instanceId.id > -1 And LibVarObj(i).valueType = NewEnums.LibVarValueType.ActionCardId And LibVarObj(i).value = Oldnr Then
                    If Newnr = -1 Then
                        RemoveLibVar(i)
                    Else
                        LibVarObj(i).value = Newnr
                    End If
                End If
            Next
        End If

        For i As Integer = 0 To RegimeCounter
            ' Runs downward because matching entries are removed through the regime's own
            ' RemoveActionCard. If a hand holds the card more than once, every copy is removed or
            ' renamed.
            For j As Integer = RegimeObj(i).ActionCardCounter To 0 Step -1

                If Newnr > -1 Then
                    If RegimeObj(i).ActionCard(j) = Oldnr Then

                        RegimeObj(i).ActionCard(j) = Newnr
                    End If
                Else
                    If RegimeObj(i).ActionCard(j) = Oldnr Then
                        RegimeObj(i).RemoveActionCard(j)
                    End If
                End If


            Next
        Next

        If QuickMode = False And Not Product = 7 Then
            For c As Integer = 0 To HistoricalUnitCounter
                ' A removal from a deck is done inline here. DeckCard and DeckChance are shifted
                ' together, so each card keeps its paired chance.
                For i As Integer = HistoricalUnitObj(c).DeckCardCounter To 0 Step -1
                    If HistoricalUnitObj(c).DeckCard(i) = Oldnr Then


                        If Newnr = -1 Then


                            Dim nr1 As Integer = i
                            Dim nr0 As Integer = c

                            If nr1 < HistoricalUnitObj(nr0).DeckCardCounter Then
                                For j As Integer = nr1 To HistoricalUnitObj(nr0).DeckCardCounter - 1

                                    HistoricalUnitObj(nr0).DeckCard(j) = HistoricalUnitObj(nr0).DeckCard(j + 1)
                                    HistoricalUnitObj(nr0).DeckChance(j) = HistoricalUnitObj(nr0).DeckChance(j + 1)

                                Next
                            End If

                            nr1 = nr1 - 1

                            HistoricalUnitObj(nr0).DeckCardCounter -= 1

                            If HistoricalUnitObj(nr0).DeckCardCounter > -1 And nr1 = -1 Then
                                nr1 = 0
                            End If

                            ' When the last deck card is removed, the counter drops to -1 and both
                            ' arrays keep their old size.
                            If HistoricalUnitObj(nr0).DeckCardCounter > -1 Then
                                ReDim Preserve HistoricalUnitObj(nr0).DeckCard(HistoricalUnitObj(nr0).DeckCardCounter)
                                ReDim Preserve HistoricalUnitObj(nr0).DeckChance(HistoricalUnitObj(nr0).DeckCardCounter)
                            End If
                        Else
                            ' A rename is done in place, so the deck keeps its length and order.
                            HistoricalUnitObj(c).DeckCard(i) = Newnr
                        End If
                    End If
                Next
            Next
        End If

    End Sub

#Region "SAVE"
    ''' <summary>
    ''' Keys must match the names the loading side asks for. SerializationInfo looks values up by
    ''' name, so the order of AddValue calls does not matter, but renaming a key breaks loading.
    ''' Version is set to CONSTVERSION before it is written, so the file always records the current
    ''' format.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData


        ''ADDED IN VERSION 33
        Version = CONSTVERSION

        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("Turn", Turn)
        info.AddValue("StepNr", StepNr)
        info.AddValue("Round", Round)
        ' Map size is copied from the first map before writing, so the top-level fields match the
        ' map data being saved. This requires MapObj(0) to exist.
        MapWidth = MapObj(0).MapWidth
        MapHeight = MapObj(0).MapHeight
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)
        info.AddValue("ShrowdOn", ShrowdOn)
        info.AddValue("FOWOn", FOWOn)
        info.AddValue("UncertaintyOn", UncertaintyOn)
        info.AddValue("ResMod", ResMod)
        ' A garbage collection and a UI message pump run between the large arrays, to release
        ' memory and keep the window responsive during a long save.
        GC.Collect()
        Application.DoEvents()
        ' The hex grid is stored whole. Its size follows MapWidth and MapHeight written just
        ' above.
        info.AddValue("HexObj", HexObj)

        info.AddValue("LandscapeTypeCounter", LandscapeTypeCounter)
        info.AddValue("LandscapeTypeObj", LandscapeTypeObj)


        info.AddValue("RoadTypeCounter", RoadTypeCounter)
        info.AddValue("RoadTypeObj", RoadTypeObj)

        info.AddValue("RegimeCounter", RegimeCounter)
        info.AddValue("RegimeObj", RegimeObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitObj", UnitObj)


        info.AddValue("SFCounter", SFCounter)
        info.AddValue("SFObj", SFObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("SFTypeCounter", SFTypeCounter)
        info.AddValue("SFTypeObj", SFTypeObj)

        info.AddValue("StringCounter", StringCounter)
        info.AddValue("TempString", TempString)

        info.AddValue("LocTypeCounter", LocTypeCounter)
        info.AddValue("LocTypeObj", LocTypeObj)


        info.AddValue("LocCounter", LocCounter)
        info.AddValue("LocObj", LocObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("ItemTypeCounter", ItemTypeCounter)
        info.AddValue("ItemTypeObj", ItemTypeObj)
        info.AddValue("PeopleCounter", PeopleCounter)
        info.AddValue("PeopleObj", PeopleObj)


        info.AddValue("GameSlot", GameSlot)


        info.AddValue("GameSlotName", GameSlotName)

        info.AddValue("RegimeSlotName", RegimeSlotName)

        info.AddValue("RuleCounter", RuleCounter)
        info.AddValue("RuleVar", RuleVar)

        info.AddValue("RuleGroup", RuleGroup)
        info.AddValue("RiverTypeCounter", RiverTypeCounter)
        info.AddValue("RiverTypeObj", RiverTypeObj)

        'version 69 properties
        info.AddValue("HistoricalUnitCounter", HistoricalUnitCounter)
        ' Historical units are stored with their decks, so any renumbering done by
        ' ChangeActionCardNr is saved as it stands.
        info.AddValue("HistoricalUnitObj", HistoricalUnitObj)
        info.AddValue("HistoricalIDCounter", HistoricalIDCounter)

        'cersion 208 change
        info.AddValue("AreaCounter", AreaCounter)
        info.AddValue("AreaObj", AreaObj)
        info.AddValue("AreaIDCounter", AreaIDCounter)

        info.AddValue("BridgeObj", BridgeObj)

        info.AddValue("ActionCardCounter", ActionCardCounter)
        ' Card numbers stored elsewhere in the state are indices into this array, so the array
        ' must be saved contiguous, as RemoveActionCard keeps it.
        info.AddValue("ActionCardObj", ActionCardObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("MapCounter", MapCounter)
        info.AddValue("MapObj", MapObj)

        info.AddValue("ResearchCounter", ResearchCounter)
        info.AddValue("ResearchObj", ResearchObj)

        info.AddValue("EventCounter", EventCounter)
        info.AddValue("EventObj", EventObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("EventPicCounter", EventPicCounter)
        info.AddValue("EventPicName", EventPicName)
        info.AddValue("EventPicNr", EventPicNr)
        ' The key spelling differs from the field name, and the key is what the loader matches.
        ' The same applies to "AsOn", "RegimeSlotnato" and "ReinfIdCounter".
        info.AddValue("EventPicLibId", eventPicLibId)


        info.AddValue("SmallPicCounter", SmallPicCounter)
        info.AddValue("SmallPicName", SmallPicName)
        info.AddValue("SmallPicNr", SmallPicNr)
        info.AddValue("SmallLibId", SmallLibId)

        info.AddValue("ReinfCounter", ReinfCounter)
        info.AddValue("ReinfName", ReinfName)
        info.AddValue("ReinfId", ReinfId)
        info.AddValue("ReinfLibId", ReinfLibId)
        info.AddValue("ReinfIdCounter", reinfIdCounter)
        ' The reinforcement name, id, library id and ratio arrays are parallel and indexed up to
        ' ReinfCounter.
        info.AddValue("ReinfRatio", ReinfRatio)

        info.AddValue("LoadPass", LoadPass)
        info.AddValue("EditPass", EditPass)

        'new in version 48, replaces PBEMPass
        info.AddValue("MasterFile", MasterFile)

        info.AddValue("VPWin", VPWin)
        info.AddValue("Winner", Winner)
        info.AddValue("LastWinner", LastWinner)
        info.AddValue("PasswordsOn", PasswordsOn)
        info.AddValue("InTurn", InTurn)
        ' This is the value set to CONSTVERSION at the start of the method.
        info.AddValue("Version", Version)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("AlternateRound", AlternateRound)
        info.AddValue("AlternateRound2", AlternateRound2)
        info.AddValue("StartData", StartData)
        info.AddValue("ResCostMod", ResCostMod)

        'new in version 40
        info.AddValue("SupplyMultiplier", SupplyMultiplier)
        info.AddValue("PPMultiplier", PPMultiplier)
        info.AddValue("AsOn", ASOn)
        info.AddValue("RegimeSlotShow", RegimeSlotShow)
        info.AddValue("RegimeSlotShow2", RegimeSlotShow2)
        info.AddValue("RegimeSlotnato", RegimeSlotNato)
        info.AddValue("RegimeSlotSmallGfx", RegimeSlotSmallGfx)
        info.AddValue("GameSlotShow", GameSlotShow)
        info.AddValue("GameSlotShow2", GameSlotShow2)
        info.AddValue("GameSlotNato", GameSlotNato)
        info.AddValue("GameSlotSmallGfx", GameSlotSmallGfx)
        info.AddValue("NoPlayChoice", NoPlayChoice)
        info.AddValue("NoAIAdvice", NoAIAdvice)
        info.AddValue("PBEM", PBEM)
        info.AddValue("ScreenShotOn", ScreenShotOn)

        info.AddValue("CreatedWithShrowd", CreatedWithShrowd)
        info.AddValue("ShrowdPeek", ShrowdPeek)

        info.AddValue("Variants", Variants)
        info.AddValue("MoveTypePenalty", MoveTypePenalty)
        info.AddValue("UnitTypePenalty", UnitTypePenalty)
        info.AddValue("WheaterColor", WheaterColor)

        'new in version 85
        info.AddValue("Designer", Designer)
        info.AddValue("Designer2", Designer2)
        info.AddValue("MasterfileReadPeople", MasterfileReadPeople)

        info.AddValue("GameID", GameID)

        info.AddValue("AutoSave", AutoSave)

        ' Like the map size, MapLoop is refreshed from the first map so the saved field matches
        ' the map.
        MapLoop = MapObj(0).MapLoop

        info.AddValue("MapLoop", MapLoop)

        'new in version 67
        info.AddValue("LoadGame", LoadGame)

        info.AddValue("UseAI", UseAI)

        info.AddValue("SystemGfx", SystemGfx)
        info.AddValue("ScenarioDir", ScenarioDir)
        info.AddValue("SoundDir", SoundDir)

        info.AddValue("CampaignRoom", CampaignRoom)

        info.AddValue("DontShowAIMove", DontShowAIMove)


        'new in Version 98
        info.AddValue("StringListCounter", StringListCounter)
        info.AddValue("StringIDCounter", StringIDCounter)
        info.AddValue("StringListObj", StringListObj)


        info.AddValue("VariantEvent", VariantEvent)

        info.AddValue("battleReportIdCounter", battleReportIdCounter)

        ' Unless TGame.SuperAdminRights is set, Product becomes 7 and SubProduct becomes 0 on the
        ' live object, not only in the file. Later calls to ChangeActionCardNr on this object then
        ' take the reduced path. SubProduct is changed but not written here.
        Dim tempVal As Integer = 0
        tempVal = 7
        Dim tempSpecialMode As Integer = 0
        If TGame.SuperAdminRights Then
            Product = Product
            SubProduct = SubProduct
        Else
            Product = tempVal
            SubProduct = tempSpecialMode
        End If
        info.AddValue("Product", Product)

        ' Id counters such as this one and those below are saved so that ids issued after loading
        ' continue from where they stopped.
        info.AddValue("SFModelIDCounter", SFModelIDCounter)

        info.AddValue("TurnString", TurnString)

        info.AddValue("Loadable", Loadable)

        info.AddValue("Verify1", Verify1)
        info.AddValue("Verify2", Verify2)

        info.AddValue("RuleSetName", RuleSetName)

        info.AddValue("DoAllied", DoAllied)

        info.AddValue("PermanentOverlayUse", PermanentOverlayUse)
        info.AddValue("PermanentOverlayName", PermanentOverlayName)

        info.AddValue("PbemGameID", PbemGameID)
        info.AddValue("PbemPlayer1", PbemPlayer1)
        info.AddValue("PbemPlayer2", PbemPlayer2)
        info.AddValue("PbemGameOver", PbemGameOver)
        info.AddValue("PbemDrawGame", PbemDrawGame)
        info.AddValue("PbemBaseScenarioNr", PbemBaseScenarioNr)

        info.AddValue("LibraryCounter", LibraryCounter)
        info.AddValue("LibraryObj", LibraryObj)

        info.AddValue("LibVarCounter", LibVarCounter)
        ' Library variables are saved with any card references updated or removed by
        ' ChangeActionCardNr.
        info.AddValue("LibVarObj", LibVarObj)


        info.AddValue("SimpleEditor", SimpleEditor)

        info.AddValue("RegimeIdCounter", RegimeIdCounter)
        info.AddValue("SFTypeIdCounter", SFTypeIdCounter)
        info.AddValue("PeopleIdCounter", PeopleIdCounter)
        info.AddValue("EventIdCounter", EventIdCounter)
        info.AddValue("LocIdCounter", LocIdCounter)

        info.AddValue("ExtraTabName", ExtraTabName)
        ' Each extra tab is saved as a name and an event, in four numbered pairs.
        info.AddValue("ExtraTabEvent", ExtraTabEvent)


        info.AddValue("ExtraTabName2", ExtraTabName2)
        info.AddValue("ExtraTabEvent2", ExtraTabEvent2)

        info.AddValue("ExtraTabName3", ExtraTabName3)
        info.AddValue("ExtraTabEvent3", ExtraTabEvent3)

        info.AddValue("ExtraTabName4", ExtraTabName4)
        info.AddValue("ExtraTabEvent4", ExtraTabEvent4)

        info.AddValue("MapName", MapName)
        info.AddValue("MapDesigner", MapDesigner)
        info.AddValue("MapVersion", MapVersion)

        info.AddValue("CombatLogId", CombatLogId)

        info.AddValue("scenarioVersion", scenarioVersion)
        info.AddValue("scenarioVersionMaster", scenarioVersionMaster)

        info.AddValue("transportMovementType", transportMovementType)
        info.AddValue("transportMovementType2", transportMovementType2)

        info.AddValue("se1_earlyCinematicsLogin", se1_earlyCinematicsLogin)


        info.AddValue("specialSaveMode", specialSaveMode)

        ' The chat arrays are parallel, indexed from 0 to chatMesCounter, and all must be written
        ' together.
        info.AddValue("chatMesCounter", chatMesCounter)
        info.AddValue("chatMesFrom", chatMesFrom)
        info.AddValue("chatMesTo", chatMesTo)
        info.AddValue("chatMesFromPlayer", chatMesFromPlayer)
        info.AddValue("chatMesToPlayer", chatMesToPlayer)
        info.AddValue("chatMesText", chatMesText)
        info.AddValue("chatMesVersion", chatMesVersion)
        info.AddValue("chatMesRound", chatMesRound)
        info.AddValue("chatMesTurn", chatMesTurn)
    End Sub
#End Region

End Class
