' Applies the event-driven graphic set (stringlist ID 290) to the terrain graphics and then
' spreads its auxiliary basic sprites over the map. Helper_ImplementGraphicSetLoading edits file
' names of landscape, river and event pictures by substring replacement, or adds new basic
' sprites. It pads every landscape type with transparent sprites so all share one highest sprite
' index, then reinitialises textures. Helper_ImplementGraphicSetByMapChanges reads the same rows
' and writes each hex's SpriteNr by seeded weighted choice. It picks only among basic sprites
' whose file names already exist on the landscape type, so the loading pass (or existing data) has
' to supply them first.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class EventRelatedClass

#Region "Sub Stuff for EventID 290 to replace Graphic Sets (Auxillary Templates) - to spread over time"
    ''' <summary>
    ''' Walks every row of the ID 290 stringlist and performs the edit named by its KEY1 case, gated
    ''' by up to two conditions read from the ID 86 list. With isReset True every row passes the
    ''' gate, the search and replacement strings of Cse 2, 3, 6 and 9 are swapped so earlier edits
    ''' are reversed, and Cse 5 additions are skipped.
    ''' </summary>
    Public Sub Helper_ImplementGraphicSetLoading(ByVal isReset As Boolean)
        Dim BP As Integer
        Dim HexSC As Integer
        Dim BackupFileName As String
        Dim ContainerLibVar As Integer
        Dim dFX As Integer
        Dim dFY As Integer

        ' The bitmap reload happens before any file name in the rows is edited.
        If isReset = True Then
            BitmapStore.ReloadAllRecoloredBitmaps()
        End If

        dFX = game.Data.MapObj(0).MapWidth
        dFY = game.Data.MapObj(0).MapHeight
        ' Rows of the graphic set come from the list registered under ID 290; the gating values
        ' come from the list under ID 86.
        ContainerLibVar = game.EventRelatedObj.CheckStringlistID("SE_Random", 290, 0, 0)

        Dim StringNr As Integer = game.HandyFunctionsObj.GetStringListByID(ContainerLibVar)

        Dim AuxLib As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))
        ' Filled per landscape type with the index of each sprite added by Cse 5, paired with its
        ' KEY3 sprite number.
        Dim TempBasicPicCounter(game.Data.LandscapeTypeCounter) As SimpleList
        ' BP ends as the highest BasicSpriteCounter reached by a Cse 5 addition; if it stays 0 the
        ' padding loop below adds nothing.
        BP = 0

        'KEY Stringlist 
        'KEY0 = landscape type (river type for Cse 6)
        'KEY1 = CSE_TYPE
        'Cse 2 = replace in the pre hex picture
        'Cse 3 = shift of basic sprites, sprite sheet and layer sprites
        'Cse 5 = KEY4 added as new basic sprite (with basicpic and sidewaysprites 1-3 of sprite 0)
        'Cse 6 = shift of rivertype graphics
        'Cse 9 = Same as Cse 3 but uses Eventpics 
        'KEY2 = random chance
        'KEY3 = sprite nr
        'KEY4 = graphic to replace with
        'KEY5 = filename part to be searched for and replaced (substring search)
        'KEY6 = Auxlib1Key, KEY7 = value it must have
        'KEY8 = Auxlib2Key, KEY9 = value it must have
        Dim i As Integer, j As Integer, Grass As Integer, BackupGraphics As String
        Dim WField As String

        With game.Data.StringListObj(StringNr)
            ' The upper bound is .Length itself, so the loop runs to that index inclusive.
            For i = 0 To .Length
                Dim Cse As Integer
                Dim HexRGB As Integer
                Dim SpriteNr As Integer
                Dim RandomChance As Integer
                Dim SpecialReset2 As Integer
                Dim AuxLibKey2 As Integer
                Dim AuxLib1Value As Integer
                Dim AuxLib2Value As Integer
                Dim SpecialCondition As Integer
                Dim SpecialReset As Integer
                ' Val turns empty or non-numeric cells into 0. An empty KEY6 or KEY8 therefore
                ' means "no condition", and an empty KEY0 addresses type 0.
                HexRGB = Val(.Data(i, 0))
                Cse = Val(.Data(i, 1))
                RandomChance = Val(.Data(i, 2))
                SpriteNr = Val(.Data(i, 3))
                BackupFileName = .Data(i, 4)
                BackupGraphics = .Data(i, 5)
                SpecialCondition = Val(.Data(i, 6))
                SpecialReset = Val(.Data(i, 7))
                AuxLibKey2 = Val(.Data(i, 8))
                SpecialReset2 = Val(.Data(i, 9))
                ' Looks up the KEY6 and KEY8 keys in the ID 86 list and takes the stored values
                ' that KEY7 and KEY9 must equal.
                AuxLib1Value = Val(game.Data.StringListObj(AuxLib).GetData(0, SpecialCondition, 2))
                AuxLib2Value = Val(game.Data.StringListObj(AuxLib).GetData(0, AuxLibKey2, 2))

                ' A row is active when each of the two conditions is either unused (key below 1)
                ' or matched by its aux value, or when resetting. Example: KEY6=5, KEY7=2, KEY8=0
                ' is active only while aux key 5 holds 2.
                If ((SpecialCondition > 0 And AuxLib1Value = SpecialReset) Or (SpecialCondition < 1 Or isReset = True)) And ((AuxLibKey2 > 0 And AuxLib2Value = SpecialReset2) Or (AuxLibKey2 < 1 Or isReset = True)) Then

                    If Cse = 2 Then 'Checks the pre hex picture of the landscape to be substituted
                        Dim Changemade As Boolean = False

                        ' Swapping KEY4 and KEY5 makes the same row turn the replacement back into
                        ' the original text. The same swap appears in each replacing case below.
                        If isReset = True Then  'on reset the replacement is undone
                            WField = BackupFileName
                            BackupFileName = BackupGraphics
                            BackupGraphics = WField
                        Else
                            WField = WField
                        End If

                        ' An ID above -1 means the landscape type has a pre hex picture to edit.
                        If game.Data.LandscapeTypeObj(HexRGB).PreHexPicID > -1 Then
                            Changemade = True
                            ' Replacement happens only if the name contains the KEY5 search text,
                            ' unless it already contains the longer KEY4 text. Example: search
                            ' "forest", replace "forest_snow". The name "forest_snow.png" is left
                            ' alone, so a second load does not produce "forest_snow_snow".
                            If InStr(game.Data.LandscapeTypeObj(HexRGB).PreHexPicFileName, BackupGraphics) > 0 Then
                                Changemade = False
                            End If
                            If InStr(game.Data.LandscapeTypeObj(HexRGB).PreHexPicFileName, BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                Changemade = True
                            End If
                            If Changemade = False Then
                                ' String.Replace changes every occurrence of the search text in
                                ' the name, and the new name is handed to the landscape type to
                                ' reload the sprite.
                                WField = game.Data.LandscapeTypeObj(HexRGB).PreHexPicFileName.Replace(BackupGraphics, BackupFileName)
                                game.Data.LandscapeTypeObj(HexRGB).ReplacePreHexPicSprite(WField)
                            End If
                        End If
                    End If
                    ' Applies the same guarded substring replacement to every basic sprite
                    ' variant, the sprite sheet, and the layer sprites of the KEY0 landscape type.
                    If Cse = 3 Then 'This checks for CSE 3 = Shift entry and execute it
                        '''NOTE: SHIFT is a backup LANDSCAPE type change which impacts most of hex background

                        Dim Changemade As Boolean = False

                        If isReset = True Then  'on reset the replacement is undone
                            WField = BackupFileName
                            BackupFileName = BackupGraphics
                            BackupGraphics = WField
                        Else
                            WField = WField
                        End If


                        ' Each index from 0 to BasicSpriteCounter has three independent sprite
                        ' slots (1, 2, 3). Each slot is edited only when its ID is above -1, using
                        ' the same guard as Cse 2.
                        For Grass = 0 To game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter
                            Grass = Grass

                            If game.Data.LandscapeTypeObj(HexRGB).BasicSpriteID(Grass) > -1 Then
                                Changemade = True
                                If InStr(game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName(Grass), BackupGraphics) > 0 Then
                                    Changemade = False
                                End If
                                If InStr(game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName(Grass), BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                    Changemade = True
                                End If
                                If Changemade = False Then
                                    WField = game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName(Grass).Replace(BackupGraphics, BackupFileName)
                                    game.Data.LandscapeTypeObj(HexRGB).ReplaceBasicSprite(Grass, WField)
                                End If
                            End If
                            If game.Data.LandscapeTypeObj(HexRGB).BasicSpriteID2(Grass) > -1 Then
                                Changemade = True
                                If InStr(game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName2(Grass), BackupGraphics) > 0 Then
                                    Changemade = False
                                End If
                                If InStr(game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName2(Grass), BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                    Changemade = True
                                End If
                                If Changemade = False Then
                                    WField = game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName2(Grass).Replace(BackupGraphics, BackupFileName)
                                    game.Data.LandscapeTypeObj(HexRGB).ReplaceBasicSprite2(Grass, WField)
                                End If
                            End If
                            If game.Data.LandscapeTypeObj(HexRGB).BasicSpriteID3(Grass) > -1 Then
                                Changemade = True
                                If InStr(game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName3(Grass), BackupGraphics) > 0 Then
                                    Changemade = False
                                End If
                                If InStr(game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName3(Grass), BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                    Changemade = True
                                End If
                                If Changemade = False Then
                                    WField = game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName3(Grass).Replace(BackupGraphics, BackupFileName)
                                    game.Data.LandscapeTypeObj(HexRGB).ReplaceBasicSprite3(Grass, WField)
                                End If
                            End If

                        Next Grass

                        ' A landscape type uses either a sprite sheet or individual layer sprites,
                        ' so only one of the next two blocks can act.
                        If game.Data.LandscapeTypeObj(HexRGB).UseSheet = True Then
                            Changemade = True
                            If InStr(game.Data.LandscapeTypeObj(HexRGB).SheetFileName, BackupGraphics) > 0 Then
                                Changemade = False
                            End If
                            If InStr(game.Data.LandscapeTypeObj(HexRGB).SheetFileName, BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                Changemade = True
                            End If
                            If Changemade = False Then
                                WField = game.Data.LandscapeTypeObj(HexRGB).SheetFileName.Replace(BackupGraphics, BackupFileName)
                                game.Data.LandscapeTypeObj(HexRGB).ReplaceSpriteSheet(WField)
                            End If
                        End If

                        If game.Data.LandscapeTypeObj(HexRGB).UseSheet = False Then
                            ' The 64 layer sprites are edited only for types without a sheet and
                            ' without SpecialLayer6.
                            If game.Data.LandscapeTypeObj(HexRGB).SpecialLayer6 = False Then
                                For Grass = 1 To 64
                                    Changemade = True
                                    If InStr(game.Data.LandscapeTypeObj(HexRGB).LayerSpriteFileName(Grass), BackupGraphics) > 0 Then
                                        Changemade = False
                                    End If
                                    If InStr(game.Data.LandscapeTypeObj(HexRGB).LayerSpriteFileName(Grass), BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                        Changemade = True
                                    End If
                                    If Changemade = False Then
                                        WField = game.Data.LandscapeTypeObj(HexRGB).LayerSpriteFileName(Grass).Replace(BackupGraphics, BackupFileName)
                                        game.Data.LandscapeTypeObj(HexRGB).ReplaceSpecialSprite(Grass, WField)
                                    End If
                                Next Grass
                            End If
                        End If

                    End If

                    ' KEY0 plays no part here. The replacement is tried on every event picture
                    ' from 0 to EventPicCounter.
                    If Cse = 9 Then 'this checks for CSE 9 = Shift entry for Eventpics and execute it
                        Dim Changemade As Boolean = False
                        Dim EventPicName As String

                        If isReset = True Then  'on reset the replacement is undone
                            WField = BackupFileName
                            BackupFileName = BackupGraphics
                            BackupGraphics = WField
                        Else
                            WField = WField
                        End If


                        For Grass = 0 To game.Data.EventPicCounter
                            Changemade = True
                            If Grass = 170 Then
                                Grass = 170
                            End If
                            ' Backslashes become forward slashes and doubled slashes are collapsed
                            ' before matching, so KEY4 and KEY5 should be written with forward
                            ' slashes. The normalised name is what gets stored back.
                            EventPicName = game.Data.EventPicName(Grass).Replace("\", "/")
                            EventPicName = EventPicName.Replace("//", "/")
                            If InStr(EventPicName, BackupGraphics) > 0 Then
                                Changemade = False
                            End If
                            If InStr(EventPicName, BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                Changemade = True
                            End If
                            If Changemade = False Then
                                WField = EventPicName.Replace(BackupGraphics, BackupFileName)
                                game.Data.EventPicReplaceprite(Grass, WField)
                            End If
                        Next Grass
                    End If

                    ' For this case KEY0 indexes the river types instead of landscape types.
                    If Cse = 6 Then 'this checks for CSE 6 = Shift entry for rivertype graphics and execute it
                        Dim Changemade As Boolean = False

                        If isReset = True Then  'on reset the replacement is undone
                            WField = BackupFileName
                            BackupFileName = BackupGraphics
                            BackupGraphics = WField
                        Else
                            WField = WField
                        End If

                        If game.Data.RiverTypeObj(HexRGB).UseSheet = True Then
                            Changemade = True
                            If InStr(game.Data.RiverTypeObj(HexRGB).SheetFileName, BackupGraphics) > 0 Then
                                Changemade = False
                            End If
                            If InStr(game.Data.RiverTypeObj(HexRGB).SheetFileName, BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                Changemade = True
                            End If
                            If Changemade = False Then
                                WField = game.Data.RiverTypeObj(HexRGB).SheetFileName.Replace(BackupGraphics, BackupFileName)
                                game.Data.RiverTypeObj(HexRGB).ReplaceSpriteSheet(WField)
                            End If
                        End If
                        If game.Data.RiverTypeObj(HexRGB).UseSheet = False Then
                            ' Without a sheet a river type has six layer sprites, indices 0 to 5,
                            ' each replaced through ReplaceBasicSprite.
                            For Grass = 0 To 5
                                Changemade = True
                                If InStr(game.Data.RiverTypeObj(HexRGB).LayerSpriteFileName(Grass), BackupGraphics) > 0 Then
                                    Changemade = False
                                End If
                                If InStr(game.Data.RiverTypeObj(HexRGB).LayerSpriteFileName(Grass), BackupFileName) > 0 And Len(BackupFileName) > Len(BackupGraphics) Then
                                    Changemade = True
                                End If
                                If Changemade = False Then
                                    WField = game.Data.RiverTypeObj(HexRGB).LayerSpriteFileName(Grass).Replace(BackupGraphics, BackupFileName)
                                    game.Data.RiverTypeObj(HexRGB).ReplaceBasicSprite(Grass, WField)
                                End If
                            Next Grass

                        End If
                    End If

                    ' Adds KEY4 as a new basic sprite of the KEY0 landscape type, reusing that
                    ' type's basic picture and sideways sprites 1 to 3 from index 0. It is not
                    ' done on reset.
                    If Cse = 5 And isReset = False Then
                        Dim BasicPic As String = game.Data.LandscapeTypeObj(HexRGB).BasicPicFileName(0)
                        Dim S1 As String = game.Data.LandscapeTypeObj(HexRGB).SidewaysSpriteFileName1(0)
                        Dim S2 As String = game.Data.LandscapeTypeObj(HexRGB).SidewaysSpriteFileName2(0)
                        Dim S3 As String = game.Data.LandscapeTypeObj(HexRGB).SidewaysSpriteFileName3(0)

                        'add new basicsprite
                        Dim IsExistent As Boolean = False
                        ' An exact file name match against any existing basic sprite blocks the
                        ' addition, so repeated loads do not add duplicates.
                        For j = 0 To game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter
                            If game.Data.LandscapeTypeObj(HexRGB).BasicSpriteFileName(j) = BackupFileName Then
                                IsExistent = True
                            End If
                        Next
                        If IsExistent = False Then
                            ' After AddBasicSprite the sprite is addressed as BasicSpriteCounter,
                            ' so the sideways sprites are attached to that new index.
                            game.Data.LandscapeTypeObj(HexRGB).AddBasicSprite(BackupFileName, BasicPic)
                            game.Data.LandscapeTypeObj(HexRGB).ReplaceSidewaysSprite1(S1, game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter)
                            game.Data.LandscapeTypeObj(HexRGB).ReplaceSidewaysSprite2(S2, game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter)
                            game.Data.LandscapeTypeObj(HexRGB).ReplaceSidewaysSprite3(S3, game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter)
                            If IsNothing(TempBasicPicCounter(HexRGB)) = True Then
                                TempBasicPicCounter(HexRGB) = New SimpleList
                            End If
                            TempBasicPicCounter(HexRGB).Add(game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter, SpriteNr, 0, 0, 0, 0, 0, True, False)
                            ' Keeps BP at the largest sprite count any landscape type reached
                            ' through these additions.
                            If game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter > BP Then
                                BP = game.Data.LandscapeTypeObj(HexRGB).BasicSpriteCounter
                            End If
                        End If
                    End If
                End If


            Next i
        End With

        'plus transparent additions to all other landscapetypes up to the highest basic sprite number (if not existent = black)
        For HexSC = 0 To game.Data.LandscapeTypeCounter
            ' Pads every landscape type with "systemgraphics/trans.bmp" basic sprites until its
            ' counter equals BP, so a sprite index valid on one type is valid on all. The loop
            ' relies on AddBasicSprite raising BasicSpriteCounter by one per call.
            Do While game.Data.LandscapeTypeObj(HexSC).BasicSpriteCounter < BP
                Dim BasicPic As String = game.Data.LandscapeTypeObj(HexSC).BasicPicFileName(0)
                Dim S1 As String = game.Data.LandscapeTypeObj(HexSC).SidewaysSpriteFileName1(0)
                Dim S2 As String = game.Data.LandscapeTypeObj(HexSC).SidewaysSpriteFileName2(0)
                Dim S3 As String = game.Data.LandscapeTypeObj(HexSC).SidewaysSpriteFileName3(0)
                Dim BFN As String = "systemgraphics/trans.bmp"
                game.Data.LandscapeTypeObj(HexSC).AddBasicSprite(BFN, BasicPic)
                game.Data.LandscapeTypeObj(HexSC).ReplaceSidewaysSprite1(S1, game.Data.LandscapeTypeObj(HexSC).BasicSpriteCounter)
                game.Data.LandscapeTypeObj(HexSC).ReplaceSidewaysSprite2(S2, game.Data.LandscapeTypeObj(HexSC).BasicSpriteCounter)
                game.Data.LandscapeTypeObj(HexSC).ReplaceSidewaysSprite3(S3, game.Data.LandscapeTypeObj(HexSC).BasicSpriteCounter)
            Loop
        Next
        ' Texture data is rebuilt once, after every file name change and addition has been made.
        game.CustomBitmapObj.InitializeTextureRelatedStuff()
    End Sub


    ''' <summary>
    ''' Builds, per landscape type, a weighted list of basic sprites from the Cse 5 rows, then
    ''' rewrites SpriteNr on every hex of map 0. All hexes are cleared first, then each free hex is
    ''' filled by a per-hex seeded random choice that may also set its six neighbours. Finally hexes
    ''' whose SE_Data hex variable holds 1 to 99 take that number directly.
    ''' </summary>
    Public Sub Helper_ImplementGraphicSetByMapChanges(ByVal setNr As Integer)
        Dim Counter As Integer
        Dim cShift As Integer
        Dim BasicPicKeeper As String
        Dim i As Integer, j As Integer, AuxLib As Integer
        Dim XT As Integer
        Dim YT As Integer
        Dim HexRGB As Integer
        Dim dFX As Integer
        Dim dFY As Integer
        Dim CheckLibVar As Integer
        Dim Prob As Integer
        Dim ConditionNr As Integer
        Dim RandomNumberSeed As Integer
        dFX = game.Data.MapObj(0).MapWidth
        dFY = game.Data.MapObj(0).MapHeight
        Dim ContainerLibVar As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Random", 290, 0, 0))
        AuxLib = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))
        ' One list per landscape type, created only when a usable Cse 5 row names that type. A
        ' type with no list gets no random sprite in Step 2.
        Dim KeeperGraphic(game.Data.LandscapeTypeCounter) As SimpleList

        'KEY Stringlist 
        'KEY0 = landscape type
        'KEY1 = CSE_TYPE
        'KEY2 = condition (100 = hexside shift, 101 to 106 = special condition)
        'KEY3 = probability
        'KEY4 = basic sprite filename
        'KEY5 = backupfilename
        'KEY6 = Auxlib1Key, KEY7 = value it must have
        'KEY8 = Auxlib2Key, KEY9 = value it must have
        'KEY10 = 1 for Multihex high priority
        'KEY11 = priority

        With game.Data
            ' Hexes with this hex variable at 1 or more are excluded from random placement, and
            ' Step 3 reads the same variable.
            CheckLibVar = .FindLibVar("Special", "SE_Data")
            With game.Data.StringListObj(ContainerLibVar)
                Dim specNr As Integer

                For i = 0 To .Length

                    Dim Cse As Integer
                    Dim HexRGB2 As Integer
                    Dim BasicSpecNr As Integer
                    Dim BackupFileName2 As String
                    Dim BackupGraphics2 As String
                    Dim SpecialCondition As Integer
                    Dim SpecialReset As Integer
                    Dim SpecialReset2 As Integer
                    Dim AuxLibKey2 As Integer
                    Dim AuxLibValue1 As Integer
                    Dim AuxLibValue2 As Integer
                    Dim PriYr As Integer
                    HexRGB2 = Val(.Data(i, 0))
                    Cse = Val(.Data(i, 1))
                    ConditionNr = Val(.Data(i, 2))
                    Prob = Val(.Data(i, 3))
                    BackupFileName2 = .Data(i, 4)
                    BackupGraphics2 = .Data(i, 5)
                    SpecialCondition = Val(.Data(i, 6))
                    SpecialReset = Val(.Data(i, 7))
                    AuxLibKey2 = Val(.Data(i, 8))
                    SpecialReset2 = Val(.Data(i, 9))
                    specNr = Val(.Data(i, 10))
                    PriYr = Val(.Data(i, 11))
                    AuxLibValue1 = Val(game.Data.StringListObj(AuxLib).GetData(0, SpecialCondition, 2))
                    AuxLibValue2 = Val(game.Data.StringListObj(AuxLib).GetData(0, AuxLibKey2, 2))

                    ' Same two-condition gate as in the loading method, but without a reset
                    ' override.
                    If ((SpecialCondition > 0 And AuxLibValue1 = SpecialReset) Or (SpecialCondition < 1)) And ((AuxLibKey2 > 0 And AuxLibValue2 = SpecialReset2) Or (AuxLibKey2 < 1)) Then
                        If Cse = 5 Then
                            BasicPicKeeper = game.Data.LandscapeTypeObj(HexRGB2).BasicPicFileName(0)
                            BasicSpecNr = -1

                            ' Finds the basic sprite index whose file name equals KEY4. When
                            ' several match, the highest index wins because the loop does not
                            ' stop. Rows whose sprite is missing are ignored.
                            For j = 0 To game.Data.LandscapeTypeObj(HexRGB2).BasicSpriteCounter
                                If BackupFileName2 = game.Data.LandscapeTypeObj(HexRGB2).BasicSpriteFileName(j) Then
                                    BasicSpecNr = j
                                End If
                            Next
                            If BasicSpecNr > -1 Then


                                If IsNothing(KeeperGraphic(HexRGB2)) = True Then
                                    KeeperGraphic(HexRGB2) = New SimpleList
                                End If
                                '========================new way of adding graphic for Multihex high priority
                                If specNr = 1 Then
                                    ' For KEY10 = 1 the probability is scaled by a limit from aux
                                    ' key 21, falling from 400 (below 100) to 0 (1500 or more). It
                                    ' is raised by aux key 19 when that exceeds 500, 1500 or 3000.
                                    Dim Megabase As Integer = Val(game.Data.StringListObj(AuxLib).GetData(0, 21, 2))
                                    Dim specialPer As Integer = Val(game.Data.StringListObj(AuxLib).GetData(0, 19, 2))
                                    Dim limit As Integer = 100
                                    If Megabase < 100 Then
                                        limit = 400
                                    ElseIf Megabase < 200 Then
                                        limit = 300
                                    ElseIf Megabase < 300 Then
                                        limit = 200
                                    ElseIf Megabase < 500 Then
                                        limit = 100
                                    ElseIf Megabase < 700 Then
                                        limit = 60
                                    ElseIf Megabase < 1000 Then
                                        limit = 30
                                    ElseIf Megabase < 1500 Then
                                        limit = 10
                                    Else
                                        limit = 0
                                    End If

                                    If specialPer > 3000 Then
                                        limit *= 3
                                    ElseIf specialPer > 1500 Then
                                        limit *= 2
                                    ElseIf specialPer > 500 Then
                                        limit *= 1.5
                                    End If
                                    ' Example: aux key 21 = 250 gives limit 200. Aux key 19 = 2000
                                    ' doubles it to 400. A KEY3 of 50 becomes 50 * 400 / 100 =
                                    ' 200.
                                    Prob = CInt(Prob * limit / 100)
                                End If
                                ' Stored per entry: Id = basic sprite index, Weight = probability,
                                ' Data1 = KEY2 condition, Data2 = -1 placeholder later used for
                                ' the original position.
                                KeeperGraphic(HexRGB2).Add(BasicSpecNr, Prob, ConditionNr, -1, PriYr, 0, 0, True, False)
                                '=== end of: new way of adding graphic for Multihex high priority

                            End If

                        End If
                    End If
                Next i
            End With


            'new code for High Priority Auxiliary Graphics
            'Step 1: reset all sprite numbers
            For XT = 0 To dFX
                ' Clearing every hex first means Step 2 sees 0 on all hexes not yet filled in this
                ' pass.
                For YT = 0 To dFY
                    .MapObj(0).HexObj(XT, YT).SpriteNr = 0
                Next YT
            Next XT
            'Step 2: Add all new High Priority Auxiliary Graphics
            For XT = 0 To dFX
                For YT = 0 To dFY
                    ' Skips hexes already filled by a neighbour's hexside shift earlier in the
                    ' scan, and hexes reserved through the SE_Data hex variable.
                    If .MapObj(0).HexObj(XT, YT).SpriteNr = 0 And .MapObj(0).HexObj(XT, YT).GetHexLibVarValue(CheckLibVar) < 1 Then
                        HexRGB = .MapObj(0).HexObj(XT, YT).LandscapeType            'All graphic stuff refers LandscapeType HexRGB
                        If IsNothing(KeeperGraphic(HexRGB)) = False Then
                            Prob = 0
                            For j = 0 To KeeperGraphic(HexRGB).Counter
                                Prob += KeeperGraphic(HexRGB).Weight(j)
                            Next j
                            ' Hit chance per mille is the weight sum divided by the square root of
                            ' the entry count, plus 1. Example: weights 100, 200 and 300 give
                            ' Counter 2, so 600 / sqrt(3) = 346.4, which rounds to 346, plus 1 is
                            ' 347, about 35 percent.
                            Prob = CInt(Prob / Math.Sqrt(KeeperGraphic(HexRGB).Counter + 1)) + 1

                            ' The seed depends only on the game ID, the coordinates and the
                            ' landscape type. The same game therefore gets the same layout each
                            ' time this runs.
                            RandomNumberSeed = .GameID + (99000 * XT) + (100 * YT) + HexRGB
                            Dim rndx1 As New Random(RandomNumberSeed)
                            Dim MyTempList As New SimpleList()
                            MyTempList = KeeperGraphic(HexRGB).Clone()
                            ' Data2 records each entry's position in KeeperGraphic, since removals
                            ' below shift positions in the copy.
                            For i = (MyTempList.Counter) To 0 Step -1
                                MyTempList.Data2(i) = i
                            Next i

                            'to check if there are conditions
                            For i = (MyTempList.Counter) To 0 Step -1
                                ConditionNr = MyTempList.Data1(i)
                                'check for conditions that eliminate
                                If ConditionNr = 100 Then
                                    'Hexside Shift
                                    Counter = 0
                                    ' A hexside shift entry is dropped if any on-map neighbour has
                                    ' another landscape type, already has a sprite, carries the
                                    ' SE_Data variable, or has a river. Off-map neighbours do not
                                    ' count.
                                    For cShift = 1 To 6
                                        Dim np As Coordinate = game.HandyFunctionsObj.HexNeighbour(XT, YT, 0, cShift)
                                        If np.onmap Then
                                            If .MapObj(0).HexObj(np.x, np.y).LandscapeType <> HexRGB Then
                                                Counter += 1
                                            ElseIf .MapObj(0).HexObj(np.x, np.y).SpriteNr > 0 Then
                                                Counter += 1
                                            ElseIf .MapObj(0).HexObj(np.x, np.y).GetHexLibVarValue(CheckLibVar) > 0 Then
                                                Counter += 1
                                            ElseIf game.HandyFunctionsObj.HasHexRiver(np.x, np.y, 0) = True Then
                                                Counter += 1
                                            End If
                                        End If
                                    Next cShift
                                    If Counter > 0 Then
                                        MyTempList.RemoveNr(i)
                                    End If
                                ElseIf ConditionNr >= 101 And ConditionNr <= 106 Then
                                    'Special condition, removed
                                    MyTempList.RemoveNr(i)
                                End If
                            Next i

                            ' The same Random instance gives both the hit roll and the seed for
                            ' the weighted pick, keeping the whole hex decision reproducible.
                            If rndx1.Next(0, 1000) < Prob Then
                                RandomNumberSeed = rndx1.Next(0, 99999)
                                Dim sd As Integer = MyTempList.GetRandomSlotbasedOnWeightWithSeed(RandomNumberSeed)
                                ' The hex receives the chosen entry's basic sprite index as its
                                ' SpriteNr.
                                ConditionNr = MyTempList.Id(sd)
                                .MapObj(0).HexObj(XT, YT).SpriteNr = ConditionNr
                                ' For a hexside shift entry, neighbour direction cShift gets the
                                ' Id of the KeeperGraphic entry cShift positions after the chosen
                                ' one. The six rows after a condition-100 row therefore supply the
                                ' direction sprites 1 to 6 in order.
                                If MyTempList.Data1(sd) = 100 Then
                                    For cShift = 1 To 6
                                        Dim np As Coordinate = game.HandyFunctionsObj.HexNeighbour(XT, YT, 0, cShift)
                                        If np.onmap Then
                                            ConditionNr = KeeperGraphic(HexRGB).Id(MyTempList.Data2(sd) + cShift)
                                            .MapObj(0).HexObj(np.x, np.y).SpriteNr = ConditionNr

                                        End If

                                    Next cShift
                                End If
                            End If

                        End If
                    End If
                Next YT
            Next XT

            'Step 3: Check for Libvar to add more High Priority Auxiliary Graphics: use number between 1 and 99 
            Dim auxibuaxib As Integer
            Dim SpriteNr As Integer
            ' This is the same SE_Data lookup as CheckLibVar, so the hexes excluded in Step 2 are
            ' the ones handled here.
            auxibuaxib = .FindLibVar("Special", "SE_Data")
            For XT = 0 To dFX
                For YT = 0 To dFY
                    SpriteNr = .MapObj(0).HexObj(XT, YT).GetHexLibVarValue(auxibuaxib)
                    ' Values 1 to 99 override whatever Step 2 placed. Larger values leave the hex
                    ' at 0, since Step 2 skipped it.
                    If SpriteNr >= 1 And SpriteNr <= 99 Then
                        .MapObj(0).HexObj(XT, YT).SpriteNr = SpriteNr
                    End If
                Next YT
            Next XT
        End With
    End Sub

#End Region


End Class
