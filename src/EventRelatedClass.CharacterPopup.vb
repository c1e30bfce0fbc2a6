Option Strict Off
Option Explicit On

Imports System.Math
Imports WindowsApplication1.NewEnums

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws the leader popup from UDS keys: CHARID, TAB (1 Stats, 2 History, 3 Compare, 4
    ''' Skill Log), SUBTAB, CURSHOW, FACTIONID and STRAT. Tabs 13 and 14 run debug actions and
    ''' then show tab 1. Tab 99 only clears.
    ''' </summary>
    Sub Hardcoded_Gui_Char_Popup(ByVal feedback As Integer)
        ' Every list here is found in two steps. CheckStringlistID turns a library name and a
        ' number into an ID, and GetStringListByID turns that ID into the index used with
        ' game.Data.StringListObj. The numbers are fixed keys into SE_Data unless another library
        ' name is passed.
        Dim LibName As String = "SE_Data"
        ' Most values on the popup come from the CharID row of this list. Column 5 is treated as
        ' the regime ID, columns 2 to 4 give the name parts, 35 to 39 the stats and 45 to 51 the
        ' personality values. Columns 40, 42, 43, 83 and 86 feed the politics block.
        Dim LeaderlistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 196, 0, 0))
        ' Only columns 2 and 3 of this list are read. They hold the stored Relation and Experience
        ' values that the two delta graphics compare against.
        Dim CharcomposelistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 365, 0, 0))
        Dim CharpersonalitylistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 204, 0, 0))
        ' Profile ratings for the Stats tab. Column 0 holds the leader ID, column 1 the profile
        ' key and column 2 a rating from 1 to 6.
        Dim CharrelationlelistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 197, 0, 0))
        ' Skills a leader owns. Column 0 is the leader, column 1 the Skill ID, column 2 the level
        ' and column 4 the recent usage points. The Skill block reads it row by row first, and
        ' later per Skill through GetData2.
        Dim CharfeatlistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 199, 0, 0))
        ' The History tab reads this list. Column 0 is the leader, column 1 a step number and
        ' column 4 the log text, which may contain <key> tokens.
        Dim CharskilllistlistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 198, 0, 0))
        Dim CHarOppositionLogListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 499, 0, 0))
        ' Skill definitions keyed by Skill ID in column 0. Column 1 is the name and columns 2 to 4
        ' are linked leader stat columns. Column 10 is the description, column 11 says where the
        ' Skill is used, and column 12 gives its family from 1 to 3.
        Dim CharStatsListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 203, 0, 0))
        ' This list is resolved through DrawMod.TGame rather than game. The profile block reads
        ' display text from column 1, the icon picture name from column 4, its library from column
        ' 5 and the icon tile index from column 6.
        Dim CharstuffListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(LibName, 258, 0, 0))

        ' Token table for the History tab. Each row replaces the text <column 0> with column 1
        ' before Helper_Lookup runs.
        Dim seculistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 169, 0, 0))
        Dim cityconstallID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 168, 0, 0))

        Dim seFactionMembershiplistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 387, 0, 0)) 'SEFactionMembershiplistID
        ' Rows here are matched on the leader's regime ID in column 0. Column 1 names a group, and
        ' that group's rows in the bonus list below are summed into the Skill bonuses.
        Dim seFactionMembershipMembersListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 388, 0, 0)) 'SEFactionMembershipMembersListID
        ' Bonus rows: column 0 is the group, column 1 the type, column 3 the target Skill ID and
        ' column 4 the value. Only type 3 rows are read in this sub.
        Dim seFactionMembershipBonusListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 390, 0, 0)) 'SEFactionMembershipBonusListID

        ' Regime opinion lines per leader. Column 0 is the leader ID, column 1 the ideology ID and
        ' column 2 the culture ID. The culture ID is read only when politics is enabled.
        Dim SERegimeLinesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 376, 0, 0)) 'SERegimeLinesID
        ' Ideology rows by ID. Column 1 is the short name shown on the line, and column 2 is the
        ' text that opens its tooltip.
        Dim SERegimeIdeologyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 377, 0, 0)) 'SERegimeIdeologyID
        ' Bonus rows per ideology. Column 0 is the ideology ID and column 1 the type: 1 targets a
        ' leader stat column, 2 a Skill ID. Column 2 is the target and column 3 the value.
        Dim SERegimeFavorableProfilesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 378, 0, 0)) 'SERegimeFavorableProfilesID

        ' Faction rows by ID. Column 4 is the name and column 6 the leading leader's ID. Columns 7
        ' to 9 hold the colour and column 10 a second name part. When the list is wide enough,
        ' column 16 holds the dynasty power rating.
        Dim FactionleaderlistID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 200, 0, 0))
        ' Profile ratings per faction. Column 0 is the faction ID, column 1 the profile text and
        ' column 2 a rating from 1 to 6. All of them are listed in the faction box tooltip.
        Dim FactiondreamerlistID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 202, 0, 0))

        ' The culture subtitle chains these three lists. The culture row gives a law ID in column
        ' 0 and a profile ID in column 1. The law row supplies text from column 7, and the profile
        ' row supplies text from column 12 and a number from column 2.
        Dim MastercultureListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 148, 0, 0))
        Dim Master_CivLaws_listID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 123, 0, 0))
        Dim mastercivprofileListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 144, 0, 0))
        ' The only list here taken from the SE_Politics library. Its rows hold patronage per
        ' leader: column 0 is the leader, column 1 the other leader, and columns 2 and 3 the
        ' credits and care points.
        Dim PoliticsListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Politics", 593, 0, 0))

        Dim IOLibID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim PresentLibid As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim iocol As IO_ColNr = IO_ColNr.White

        Dim PersonEventPicNr As Integer = game.Data.FindEventPic("", 1, "SE_Present")

        ' Val gives 0 for text that does not start with a number. A missing or empty key therefore
        ' leaves each of these values at 0 before the clamps below.
        Dim CharID As Integer = Val(CheckUDSKey("CHARID", "", 0, 0))
        Dim Tab As Integer = Val(CheckUDSKey("TAB", "", 0, 0))
        ' STRAT is read together with the tab keys. Any value above 0 makes this call switch to
        ' the cards screen instead of drawing the popup.
        Dim MainTab As Integer = Val(CheckUDSKey("STRAT", "", 0, 0))

        Dim SubTab As Integer = Val(CheckUDSKey("SUBTAB", "", 0, 0))
        Dim CurShow As Integer = Val(CheckUDSKey("CURSHOW", "", 0, 0))

        Dim FactionID As Integer = Val(CheckUDSKey("FACTIONID", "", 0, 0)) 'if filled only show data of this faction

        ' Valid SubTab values are 1 to 3 and 11 to 15. Anything else, such as 4 to 10 or above
        ' 15, falls back to 1. CurShow outside 0 to 7 falls back to 0.
        If Tab < 1 Then
            ' Tab has no upper clamp. A value such as 5, which has no page block of its own, still
            ' gets the tab strip, the action buttons and the exit button, but no page content.
            Tab = 1
        End If
        If SubTab < 1 Then
            SubTab = 1
        End If
        If SubTab > 3 And SubTab < 11 Then
            SubTab = 1
        End If
        If SubTab > 15 Then
            SubTab = 1
        End If
        ' CurShow is used only on the Compare tab. It marks the active filter flag and is passed
        ' to Helper_MakeLeaderCompareStringlist.
        If CurShow < 0 Then CurShow = 0
        If CurShow > 7 Then CurShow = 0

        Dim CharfurtherregimeID As Integer
        Dim CharRegimeSlot As Integer
        Dim Title As String
        Dim CardText As String

        ' Column 5 of the leader row serves as the regime ID throughout. The politics rankings
        ' compare other leaders' column 5 with it. It also picks the regime for portraits, the
        ' natural relation point, seniority and the faction-membership bonuses.
        CharfurtherregimeID = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 5))
        ' The regime slot is compared against -1 before RegimeObj is indexed with it.
        CharRegimeSlot = CheckRegimeSlot(CharfurtherregimeID, 0, 0, 0)

        ' Handler of the "Age" debug button (TAB 14). It resets the bitmap cache ID so the
        ' portrait is redrawn, then shows tab 1.
        If Tab = 14 Then 'test
            game.CustomBitmapObj.SECacheGameID = 0 'reset
            ' FindRow finds the CharID row once, so the read and the write below hit the same row.
            Dim LeaderRow As Integer = game.Data.StringListObj(LeaderlistID).FindRow(0, CharID)
            ' Column 16 holds the birth round, the value the Stats tab turns into an age. CurAge
            ' starts as that raw value.
            Dim CurAge As Integer = Val(game.Data.StringListObj(LeaderlistID).Data(LeaderRow, 16))
            ' Adds 60 rounds (10 years at 6 rounds per year) to the current age. Past 780
            ' rounds (130 years) the age restarts at 120 (20 years).
            CurAge = game.Data.Round - CurAge
            CurAge += 60
            If CurAge > 780 Then
                CurAge = 120
            End If
            Dim RollNr As Integer = DrawMod.RandyNumber.Next(0, 100)
            Dim NewAge As Integer
            If RollNr < 33 Then
                NewAge = DrawMod.RandyNumber.Next(17, 80) * 6
            ElseIf RollNr < 66 Then
                NewAge = DrawMod.RandyNumber.Next(17, 32) * 6
            Else
                NewAge = DrawMod.RandyNumber.Next(60, 90) * 6
            End If

            ' Writes a birth round that gives the new age. Example: round 300 with column 16
            ' at 60 gives 240 + 60 = 300 rounds, stored as 0, so the leader shows 50 years.
            NewAge = game.Data.Round - CurAge 'store in DB
            game.Data.StringListObj(LeaderlistID).Data(LeaderRow, 16) = NewAge.ToString
            ' With Tab reset to 1, the rest of this call draws the Stats page, where the changed
            ' age shows up.
            Tab = 1
        End If

        ' Handler of the "Face" debug button (TAB 13). It rolls new portrait parts for this
        ' leader, stores them in the leader row and then shows tab 1.
        If Tab = 13 Then
            ' Tab is set to 1 first. Once the portrait parts are rewritten, the Stats page with
            ' the new portrait is drawn in the same call.
            Tab = 1
            game.CustomBitmapObj.SECacheGameID = 0 'reset
            ' Two guide lists drive the reroll. GuideID holds base parts with weights and range
            ' filters. GuideGroupID holds the layer parts that belong to a base part.
            Dim GuideID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(LibName, 437, 0, 0))
            Dim GuideGroupID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(LibName, 438, 0, 0))
            ' The range checks and the final writes both use the leader's own row, so GuideLibID
            ' is LeaderlistID under another name.
            Dim GuideLibID As Integer = LeaderlistID

            Dim BodySize As Integer
            Dim Choice As Integer
            Dim DBRow As Integer
            Dim ChoicePicNr As String
            Dim DataCol As Integer
            Dim PicSlot As Integer

            Dim Weight As Integer
            Dim GroupID As Integer
            Dim GroupMin As Integer
            Dim GroupMax As Integer
            Dim Group2ID As Integer
            Dim Group2Min As Integer
            Dim Group2Max As Integer
            Dim Cent As Integer

            Dim TempList1 As SimpleList = New SimpleList

            ' DBRow is the leader row that the range filters read from and that the five layer
            ' results are written to.
            DBRow = game.Data.StringListObj(GuideLibID).FindRow(0, CharID)

            ' Each GuideID row is a candidate base part. Column 0 is its ID and column 3 its
            ' weight. Columns 4 to 6 and 7 to 9 are two optional range filters that test a leader
            ' column.
            For Fact As Integer = 0 To game.Data.StringListObj(GuideID).Length
                Choice = Val(game.Data.StringListObj(GuideID).Data(Fact, 0))
                ChoicePicNr = game.Data.StringListObj(GuideID).Data(Fact, 1)
                Weight = Val(game.Data.StringListObj(GuideID).Data(Fact, 3))
                GroupID = Val(game.Data.StringListObj(GuideID).Data(Fact, 4))
                GroupMin = Val(game.Data.StringListObj(GuideID).Data(Fact, 5))
                GroupMax = Val(game.Data.StringListObj(GuideID).Data(Fact, 6))
                Group2ID = Val(game.Data.StringListObj(GuideID).Data(Fact, 7))
                Group2Min = Val(game.Data.StringListObj(GuideID).Data(Fact, 8))
                Group2Max = Val(game.Data.StringListObj(GuideID).Data(Fact, 9))
                BodySize = Val(game.Data.StringListObj(GuideID).Data(Fact, 10)) 'BodySize

                ' A part is allowed only if the leader's value in column GroupID lies within
                ' GroupMin..GroupMax, both ends included. The same check applies to the second
                ' group.
                If GroupID > 0 Then
                    Cent = Val(game.Data.StringListObj(GuideLibID).Data(DBRow, GroupID))
                    If Not (Cent >= GroupMin And Cent <= GroupMax) Then
                        Weight = 0
                    End If
                End If
                If Group2ID > 0 Then
                    Cent = Val(game.Data.StringListObj(GuideLibID).Data(DBRow, Group2ID))
                    If Not (Cent >= Group2Min And Cent <= Group2Max) Then
                        Weight = 0
                    End If
                End If
                ' Rows whose weight is 0 or less never enter the list, so they cannot be rolled.
                ' The weight can come from the data that way or be zeroed by a failed filter.
                If Weight > 0 Then TempList1.Add(Choice, Weight, 0, 0, 0, 0, 0, True, False)
            Next

            ' Only a message is shown when nothing is allowed. The roll below still runs on
            ' the empty list.
            If TempList1.Counter = -1 Then
                MsgBox("Portrait problem")
            End If

            Dim RolledChoice As Integer
            ' The rolled base part is one of the Choice IDs collected above, with the weights
            ' steering the pick.
            RolledChoice = TempList1.GetRandomIDBasedOnWeight()

            Dim TempList2 As SimpleList = New SimpleList
            ' Column 61 selects an override group. When that group's column 1 is above 0, it
            ' replaces the rolled base part.
            Weight = Val(game.Data.StringListObj(GuideLibID).GetData(0, CharID, 61))
            'if not 0 then check if base part is overwritten with another value
            If Weight > 0 Then
                Cent = Val(game.Data.StringListObj(GuideGroupID).GetData(0, Weight, 1)) 'see if part is overriden
                If Cent > 0 Then RolledChoice = Cent
            End If
            Dim [Step] As Integer
            Dim PicNr As Integer
            Dim TotalHeight As Integer
            Dim pixHigh As Integer
            Dim NewNr As Integer
            Dim MinPart As Integer
            Dim MaxPart As Integer

            ' Five layers are chosen in turn. A GuideGroupID row belongs to the layer whose number
            ' is in its column 2. It counts only when its column 1 equals the rolled base part.
            For [Step] = 1 To 5
                Dim TempList3 As SimpleList = New SimpleList
                ' TempList2 is created anew for each layer, so candidates from one layer cannot
                ' win the next.
                TempList2 = New SimpleList
                For Fact As Integer = 0 To game.Data.StringListObj(GuideGroupID).Length

                    Choice = Val(game.Data.StringListObj(GuideGroupID).Data(Fact, 0))
                    DataCol = Val(game.Data.StringListObj(GuideGroupID).Data(Fact, 1))
                    GroupID = Val(game.Data.StringListObj(GuideGroupID).Data(Fact, 2)) 'group variable

                    If GroupID = [Step] Then
                        PicSlot = Val(game.Data.StringListObj(GuideGroupID).Data(Fact, 3))
                        GroupMin = Val(game.Data.StringListObj(GuideGroupID).Data(Fact, 4))
                        GroupMax = Val(game.Data.StringListObj(GuideGroupID).Data(Fact, 5))

                        If DataCol = RolledChoice Then
                            ' Column 3 picks the event picture slot. The height of that bitmap is
                            ' what the next step divides into slices.
                            PicNr = game.Data.EventPicNr(PicSlot)
                            TotalHeight = BitmapStore.GetHeight(PicNr, 0)
                            ' Each matching part gets one candidate per slice of TotalHeight /
                            ' (GroupMax + 1), rounded down. Example: height 640 with GroupMax
                            ' 3 gives 160 candidates.
                            pixHigh = Floor(TotalHeight / (GroupMax + 1))
                            For MaxR As Integer = 1 To pixHigh
                                ' Packs part and slice into one ID, part × 1000 + slice.
                                ' Example: part 12, slice 5 gives 12004. This only stays
                                ' decodable while a part has at most 1000 slices.
                                NewNr = Choice * 1000
                                NewNr += MaxR - 1
                                ' Each candidate gets a random weight from 500 to 999. The
                                ' highest one after the reverse sort is taken.
                                TempList2.Add(NewNr, DrawMod.RandyNumber.Next(500, 1000), 0, 0, 0, 0, 0, True, False)
                            Next
                        End If
                    End If
                Next
                'at this point we have a templist that has the active parts of the portrait with a random select of value. The higher the value the better this portrait will look.
                TempList2.ReverseSort()
                PicNr = TempList2.Id(0) 'highest
                ' Unpacks the ID packed above: 12004 gives part 12 and slice 4.
                MinPart = Floor(TempList2.Id(0) / 1000) 'active part
                MaxPart = TempList2.Id(0) - MinPart * 1000 'vertical choice
                GroupID = Val(game.Data.StringListObj(GuideGroupID).GetData(0, MinPart, 2))
                Dim DBCol As Integer
                ' Step numbers map to column pairs in reverse order. Example: step 3 gives DBCol
                ' 3, so the part and slice go to columns 57 and 58.
                If [Step] = 1 Then DBCol = 5
                If [Step] = 2 Then DBCol = 4
                If [Step] = 3 Then DBCol = 3
                If [Step] = 4 Then DBCol = 2
                If [Step] = 5 Then DBCol = 1

                ' Step 1 writes columns 61 and 62 and step 5 writes columns 53 and 54. Column
                ' 61 is the same column read above as the override group.
                game.Data.StringListObj(GuideLibID).Data(DBRow, 51 + DBCol * 2) = MinPart.ToString
                game.Data.StringListObj(GuideLibID).Data(DBRow, 52 + DBCol * 2) = MaxPart.ToString
            Next
        End If
        ' A Stratagem request (STRAT) switches the main view to the cards screen for this
        ' leader and returns before the popup is marked or drawn.
        If MainTab > 0 Then
            game.EditObj.udsViewMode2Override = 5
            game.EditObj.se1_CardsCategory = 8
            game.EditObj.se1_CardsTarget = CharID
            game.EditObj.se1_CardsCard = -1
            game.EditObj.se1_CardsPage = 1
            ' IO_AddClear still runs on this path, so whatever the IO held is cleared before the
            ' view switches.
            IO_AddClear()
            Return
        End If


        ' POPUP is set before the Tab 99 check. Even the clearing case therefore leaves the key at
        ' 1 with an empty IO.
        Call SetUDSKey("POPUP", 1)
        IO_AddClear()

        ' TAB 99 leaves the IO cleared with nothing added.
        If Tab = 99 Then
            Return
        End If

        ' CHARID and TAB are added as hidden values so they go along with whatever key a
        ' clicked button sets.
        IO_AddHidden("CHARID", CharID)
        IO_AddHidden("TAB", Tab)
        ' FACTIONID is forwarded only when it is above 0. Nothing drawn in this sub is filtered by
        ' it.
        If FactionID > 0 Then IO_AddHidden("FACTIONID", FactionID)


        'top buttons
        Dim y As Integer = 15 'next portrait position
        Dim x As Integer = 20
        Dim InitY As Integer = y
        Dim InitX As Integer = x
        Dim EventPictureNr As Integer
        Dim ButText As String
        ' Event 531 of SE_Present is attached to the tab pictures and most buttons. The same
        ' number is sent as FROMEVENTNR with the faction click further down.
        EventPictureNr = CheckGetEventByLib("SE_Present", 531, 0, 0)

        Dim wish As Integer
        ' First pass of the tab strip. Only the inactive tabs are drawn here, in run 0, and
        ' the active tab is added at the end of the sub. Tabs are placed 148 apart.
        For run As Integer = 0 To 1
            Dim y0 As Integer = y + 20
            Dim x0 As Integer = x + 12
            For pn As Integer = 1 To 4

                Dim MouseOverCode As String = "mouseover"
                If pn = 1 Then ButText = "Stats"
                If pn = 1 Then MouseOverCode = "The Leader's key statistics are presented on this Tab"
                If pn = 2 Then ButText = "History"
                If pn = 2 Then MouseOverCode = "Here you can read up on big events in the Leader's life"

                If pn = 3 Then ButText = "Compare"
                If pn = 3 Then MouseOverCode = "Here you can compare this Leader with other Leaders"

                If pn = 4 Then ButText = "Skill Log"
                If pn = 4 Then MouseOverCode = "Here you can inspect which Skills this Leader has used recently"

                If run = 1 And pn = Tab Then
                ElseIf run = 0 And Not (pn = Tab) Then
                    ' The picture carries key TAB with value pn, the key read at the top of this
                    ' sub. A click therefore selects that tab.
                    IO_AddTemporaryPic(y0, x0, 168, 35, "shadow/random/pagetab3.png", Color.White, 0, MouseOverCode, EventPictureNr, "TAB", pn)
                    IO_AddTextCenter(ButText, y0 + 5, x0 + 5, 140, IO_ColNr.Black, IO_FontNr.Regular)
                End If
                ' y0 advances by 148 for every tab, whether or not it was drawn in this pass. Each
                ' tab keeps its slot, and the second pass can fill the gap left for the active
                ' one.
                y0 += 148
            Next
        Next

        Dim Ftitle As String
        Dim Ffirstname As String
        Dim Flastname As String
        Dim Ffullname As String
        Dim CharJobTitle As String
        Dim CharFullnameRank As String

        Ftitle = game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 2)
        Ffirstname = game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 3)
        Flastname = game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 4)
        CharJobTitle = Helper_GetCharacterJobTitle(CharID, False, False)

        Ffullname = Left(Ffirstname, 1) & ". " & Flastname
        ' CharFullnameRank is the first and last name joined by a space. The rank title is
        ' prefixed to it further down when one applies.
        CharFullnameRank = Ffirstname & " " & Flastname
        Title = CharJobTitle
        Ffullname = Flastname

        ' Rank column 83 is read only when the Designer value is 220 or more. The rank title
        ' is added in quotes before the name.
        If CInt(Val(game.Data.Designer)) >= 220 Then
            Dim Rank As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 83))
            If Rank > 0 Then
                Dim Title2 As String = Helper_GetRankString(CharID)
                CharFullnameRank = Chr(34) & Title2 & Chr(34) & " " & CharFullnameRank
                ' Example: rank 3 turns the job title into "<job title>, Rank #3", and the name
                ' gains the quoted rank string in front.
                Title = Title & ", Rank #" & Rank.ToString
            End If
        End If

        EventPictureNr = CheckGetEventByLib("SE_Present", 531, 0, 0)
        ' Event 546 of SE_Present is used only by the Call button.
        wish = CheckGetEventByLib("SE_Present", 546, 0, 0)

        Dim PoliticsEnabled As Boolean = False
        Dim PartiinfoResultLib As Integer
        Dim PoliticsLevel As Integer
        ' Politics counts as enabled here only if the helper agrees and the regime's
        ' compuLevel is above 0. The debug buttons appear only when it is not enabled.
        If Helper_PolticsEnabled() = True Then
            PartiinfoResultLib = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(LibName, 210, 0, 0)) 'PartiinfoResultLib
            ' The lookup pairs column 0 with the regime ID and column 1 with the text key, and
            ' reads column 2. A value that Val turns into 0 keeps PoliticsEnabled False.
            PoliticsLevel = Val(game.Data.StringListObj(PartiinfoResultLib).GetData2(0, CharfurtherregimeID, 1, "compuLevel", 2))
            If PoliticsLevel > 0 Then PoliticsEnabled = True
        End If

        If PoliticsEnabled = False Then
            ' Debug buttons need debug mode, or test mode with at most one human player.
            If game.EventRelatedObj.Helper_IsDebug() = True Or (game.UserTestMode = True And game.HandyFunctionsObj.GetHumanPlayers() <= 1) Then
                ' The two buttons set TAB to 13 and 14. Those are the values the Face and Age
                ' handlers near the top of this sub act on.
                Call IO_AddButton("Face", y + 720, x, 90, "TAB", 13, 0, "Test Function", EventPictureNr, 0)
                Call IO_AddButton("Age", y + 820, x, 90, "TAB", 14, 0, "Test Function", EventPictureNr, 0)
            End If
        End If

        Dim portraitscenepicnr As Integer = game.Data.FindEventPic("", 8, "SE_Present")
        Dim revealpicnr As Integer = game.Data.FindEventPic("", 9, "SE_Present")
        Dim skillupSkillPic As Integer = game.Data.FindEventPic("", 11, "SE_Present")

        Dim Personallysummoned As Integer

        ' Action buttons appear only while the leader's regime is the one whose turn it is.
        ' Column 6 at 1 gives Strat only, 2 or more adds Call, and the same value 1 later
        ' shows Suitability as "N/a".
        If CharRegimeSlot = game.Data.Turn Then
            Personallysummoned = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 6))
            If Personallysummoned > 1 Then
                ' Call passes key CHOICE with CharID and uses event 546. Strat below uses its own
                ' STRAT key with event 531.
                Call IO_AddButton("Call", 1000, 80, 110, "CHOICE", CharID, 0, "Click to give this Leader a personal order.", wish, 0)
            End If

            Personallysummoned = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 6))
            If Personallysummoned >= 1 Then
                ' STRAT carries CharID. When it is read back as MainTab above 0, this sub takes
                ' the cards-screen branch, which needs CharID itself to be above 0.
                Call IO_AddButton("Strat", 890, 80, 110, "STRAT", CharID, 0, "Click to play a Stratagem on this Leader.", EventPictureNr, 0)
            End If

        End If

        Dim i As Integer

        ' Compare tab: a header with name and title, a grid of SUBTAB buttons, a line of CURSHOW
        ' filters, and a table that Helper_MakeLeaderCompareStringlist fills.
        If Tab = 3 Then
            'Add Main header
            '----------------
            Call IO_AddTemporaryPic(y, x, 1130, 200, "shadow/interface/charpopup6.png", Color.White, 0)
            i = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 12))

            CardText = game.Data.StringListObj(CharpersonalitylistID).GetData(0, i, 1)
            ' IO_AddTextAndReturnWidth draws the name and returns its width, which places the
            ' title right after it. Example: y 15 with a name 300 wide puts the title at 360, with
            ' 530 of width left.
            Dim XVal As Integer = IO_AddTextAndReturnWidth(CharFullnameRank, y + 50, x + 60, 800, IO_ColNr.Black, IO_FontNr.SmallHeader)
            ' The title's width shrinks by the width of the name, so the name and title
            ' together stay within 890.
            Dim XVal2 As Integer = IO_AddTextAndReturnWidth(", " & Title, y + 45 + XVal, x + 65, 890 - (y + 45 + XVal), IO_ColNr.Black, IO_FontNr.RegularBold)

            '----------------
            'Add Leftside menu tabs
            y = InitY + 30
            x = InitX + 107

            ' Highmouseover is 1 only for the button whose SUBTAB value equals the current one,
            ' which marks the selected view.
            Dim Highmouseover As Integer = 0
            If SubTab = 1 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddButton("Demographic", y, x, 215, "SUBTAB", 1, Highmouseover, "View Age, Xp, Seniority, etc..", EventPictureNr, 0)

            x += 35
            If SubTab = 2 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If

            Call IO_AddButton("Stats", y, x, 215, "SUBTAB", 2, Highmouseover, "View Strength, Wisdom, Charisma, etc..", EventPictureNr, 0)

            y = InitY + 30
            x = InitX + 107
            y += 230
            If SubTab = 11 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddButton("SHQ Skills", y, x, 215, "SUBTAB", 11, Highmouseover, "View Skills relevant for a SHQ Commander", EventPictureNr, 0)

            x += 35
            If SubTab = 12 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If

            Call IO_AddButton("OHQ Skills", y, x, 215, "SUBTAB", 12, Highmouseover, "View Skills relevant for an Operational Commander", EventPictureNr, 0)

            x = InitX + 107
            y += 230
            If SubTab = 13 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddButton("Governor Skills", y, x, 215, "SUBTAB", 13, Highmouseover, "View Skills relevant for a Governor", EventPictureNr, 0)

            x += 35
            If SubTab = 14 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If

            Call IO_AddButton("Director Skills", y, x, 215, "SUBTAB", 14, Highmouseover, "View Skills relevant for a Council Director", EventPictureNr, 0)

            x = InitX + 107
            y += 230
            If SubTab = 15 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddButton("Aux Skills", y, x, 215, "SUBTAB", 15, Highmouseover, "View some Skills that are hard to categorize", EventPictureNr, 0)

            x += 35
            If SubTab = 3 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If

            Call IO_AddButton("Personality", y, x, 215, "SUBTAB", 3, Highmouseover, "View the Personality Stats of the Leader", EventPictureNr, 0)

            ' The CURSHOW flags form one line at x 210, starting at y 43 and placed 100 apart.
            ' Their values 0 to 7 match the clamp at the top.
            y = InitY + 28
            x += 48
            If CurShow = 0 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            ' IO_AddFlag carries key CURSHOW with the value of this filter. The short label is
            ' drawn 40 to the right of the flag.
            Call IO_AddFlag(y, x, "Show All Leaders", "CURSHOW", 0, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("ALL", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            y += 100

            If CurShow = 1 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddFlag(y, x, "Show Reserve Pool Leaders", "CURSHOW", 1, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("RES", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 100
            If CurShow = 2 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddFlag(y, x, "Show Operational (OHQ) Commanders", "CURSHOW", 2, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("OHQ", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 100
            If CurShow = 3 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddFlag(y, x, "Show Strategic (SHQ Commanders)", "CURSHOW", 3, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("SHQ", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 100
            If CurShow = 4 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If

            Call IO_AddFlag(y, x, "Show Council Directors", "CURSHOW", 4, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("DIR", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 100
            If CurShow = 5 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddFlag(y, x, "Show Governors", "CURSHOW", 5, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("GOV", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 100
            If CurShow = 6 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddFlag(y, x, "Show Advisors", "CURSHOW", 6, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("ADV", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 100
            If CurShow = 7 Then
                Highmouseover = 1
            Else
                Highmouseover = 0
            End If
            Call IO_AddFlag(y, x, "Show Secretary", "CURSHOW", 7, 0, Highmouseover, 1, EventPictureNr)
            Call IO_AddText("SEC", y + 40, x + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            y += 100
            '----------------
            'Add Lower main area
            Dim ResultLibID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 392, 0, 0))
            Dim resultlist As StringListClass = game.Data.StringListObj(ResultLibID)

            Call Helper_MakeLeaderCompareStringlist(resultlist, SubTab, CharID, False, EventPictureNr, EventPictureNr, CurShow)

            Dim realheight As Integer = 365
            y = InitY + 16
            x = InitX + 190 + 35

            ' The table starts at 31, 245 and is 1100 wide and 365 high. The last argument is 50
            ' here and 20 on the other two tabs.
            Call IO_AddTable(ResultLibID, y, x, 1100, realheight, 50)
            '----------------

        End If
        If Tab = 4 Then
            ' Skill Log tab. The synopsis list is built first and then copied row by row into the
            ' shared result list.
            Dim SkillLogList As StringListClass = Helper_SkillLogSynopsis_ByChar(CharID)
            'Add Main header
            '----------------
            Call IO_AddTemporaryPic(y, x, 1130, 500, "shadow/interface/charpopup5.png", Color.White, 0)

            i = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 12))

            CardText = game.Data.StringListObj(CharpersonalitylistID).GetData(0, i, 1)
            Dim XVal As Integer = IO_AddTextAndReturnWidth(CharFullnameRank, y + 50, x + 60, 800, IO_ColNr.Black, IO_FontNr.SmallHeader)
            Dim XVal2 As Integer = IO_AddTextAndReturnWidth(", " & Title, y + 45 + XVal, x + 65, 890 - (y + 45 + XVal), IO_ColNr.Black, IO_FontNr.RegularBold)

            ' The stamp, shadow and flag coordinates are absolute, not offsets from y or x.
            Call IO_AddEventPic(y - 8 + 52, x - 7 + 129, 120, 10000 + game.SE1_PORTRAITPAPER)
            ' The portrait is 100 by 140 at 67, 149, drawn over the paper picture added just
            ' before it.
            Call Helper_AddPortraitUdsCode(CharID, y + 52, x + 129, 100, 140, CharfurtherregimeID, 0, "", 0, 0, False, "", "", 0, 0)
            If game.SuperAdminRights = True Then
                Call Helper_AddPortraitUdsCode(CharID, y + 10, x + 129 + 170, 200, 280, CharfurtherregimeID, 0, "", 0, 0, False, "", "", 0, 0)  'bigger one for testing
            End If

            Call IO_AddTemporaryPic(47 - 16, 147 - 17, 80, 80, "shadow/interface/stamp1.png", Color.FromArgb(55, 0, 0, 0), 0) 'shadow to faction flag
            If CharRegimeSlot > -1 Then
                Call IO_AddTemporaryPic(47, 147, 52, 52, game.Data.RegimeObj(CharRegimeSlot).SymbolSpriteName, Color.FromArgb(105, 0, 0, 0), 0)
            End If

            ' The table starts at 232, 141, below the header and the portrait.
            y = InitY + 217
            x = InitX + 121
            CardText = ""

            Dim LeaderlistID2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 392, 0, 0))
            Dim resultlist2 As StringListClass = game.Data.StringListObj(LeaderlistID2)
            ' List 392 of SE_IO is a shared result table. Every tab clears or refills it
            ' before showing it with IO_AddTable.
            resultlist2.Clear()

            'Add column headers
            resultlist2.AddCol(0, "Bonus Type".ToUpper)
            resultlist2.AddCol(1, "Avg.Bonus".ToUpper)
            resultlist2.AddCol(2, "For".ToUpper)
            resultlist2.AddCol(3, "Avg.Skill Roll".ToUpper)


            resultlist2.ColValueType(0) = LibVarValueType.Text
            resultlist2.ColValueType(1) = LibVarValueType.Text
            resultlist2.ColValueType(2) = LibVarValueType.Text
            resultlist2.ColValueType(3) = LibVarValueType.Text


            ' The four widths add up to 885, just under the 895 table width passed below.
            resultlist2.ColWidth(0) = 220
            resultlist2.ColWidth(1) = 95
            resultlist2.ColWidth(2) = 320
            resultlist2.ColWidth(3) = 250

            Dim TempList As SimpleStringList = New SimpleStringList

            ' i is reused as the row index, overwriting the column 12 value read above.
            For i = 0 To SkillLogList.Length

                ' The skill-roll column joins data columns 3 and 4. The empty strings fill the
                ' remaining parameters of AddRowWithData.
                resultlist2.AddRowWithData(SkillLogList.Data(i, 0), SkillLogList.Data(i, 1), SkillLogList.Data(i, 2), SkillLogList.Data(i, 3) & " Roll = " & SkillLogList.Data(i, 4), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Next

            Dim realheight2 As Integer = 500
            ' The table is given the list ID, so it shows the same list object that was cleared
            ' and filled above.
            Call IO_AddTable(LeaderlistID2, y, x, 895, realheight2, 20)

        End If

        ' History tab: the same header and portrait as the Skill Log tab, then a three-column
        ' table of this leader's history entries ordered by step.
        If Tab = 2 Then
            'Add Main header
            '----------------
            Call IO_AddTemporaryPic(y, x, 1130, 500, "shadow/interface/charpopup5.png", Color.White, 0)

            i = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 12))

            CardText = game.Data.StringListObj(CharpersonalitylistID).GetData(0, i, 1)
            Dim XVal As Integer = IO_AddTextAndReturnWidth(CharFullnameRank, y + 50, x + 60, 800, IO_ColNr.Black, IO_FontNr.SmallHeader)
            Dim XVal2 As Integer = IO_AddTextAndReturnWidth(", " & Title, y + 45 + XVal, x + 65, 890 - (y + 45 + XVal), IO_ColNr.Black, IO_FontNr.RegularBold)


            Call IO_AddEventPic(y - 8 + 52, x - 7 + 129, 120, 10000 + game.SE1_PORTRAITPAPER)
            Call Helper_AddPortraitUdsCode(CharID, y + 52, x + 129, 100, 140, CharfurtherregimeID, 0, "", 0, 0, False, "", "", 0, 0)

            Call IO_AddTemporaryPic(47 - 16, 147 - 17, 80, 80, "shadow/interface/stamp1.png", Color.FromArgb(55, 0, 0, 0), 0) 'shadow to faction flag
            If CharRegimeSlot > -1 Then
                Call IO_AddTemporaryPic(47, 147, 52, 52, game.Data.RegimeObj(CharRegimeSlot).SymbolSpriteName, Color.FromArgb(105, 0, 0, 0), 0)
            End If


            y = InitY + 217
            x = InitX + 121
            CardText = ""

            Dim LeaderlistID2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 392, 0, 0))
            Dim resultlist2 As StringListClass = game.Data.StringListObj(LeaderlistID2)
            resultlist2.Clear()

            'Add column headers
            resultlist2.AddCol(0, "step".ToUpper)
            resultlist2.AddCol(1, "round".ToUpper)
            resultlist2.AddCol(2, "history log".ToUpper)
            resultlist2.ColValueType(0) = LibVarValueType.Number
            resultlist2.ColValueType(1) = LibVarValueType.Number
            resultlist2.ColValueType(2) = LibVarValueType.Text
            ' The widths add up to 895, the table width passed to IO_AddTable below.
            resultlist2.ColWidth(0) = 50
            resultlist2.ColWidth(1) = 50
            resultlist2.ColWidth(2) = 795

            Dim TempList As SimpleStringList = New SimpleStringList
            Dim [Step] As Integer
            Dim Searcher As String
            Dim Replacer As String

            ' Collects this leader's history rows. The first letter is uppercased before token
            ' replacement.
            For i = 0 To game.Data.StringListObj(CharskilllistlistID).Length
                If Val(game.Data.StringListObj(CharskilllistlistID).Data(i, 0)) = CharID Then
                    [Step] = Val(game.Data.StringListObj(CharskilllistlistID).Data(i, 1))

                    CardText = game.Data.StringListObj(CharskilllistlistID).Data(i, 4)
                    ' Left and Mid return empty text for an empty entry, so a blank log line stays
                    ' blank instead of failing.
                    CardText = Left(CardText, 1).ToUpper & Mid(CardText, 2)

                    For Fact As Integer = 0 To game.Data.StringListObj(seculistID).Length
                        Searcher = game.Data.StringListObj(seculistID).Data(Fact, 0)
                        Replacer = game.Data.StringListObj(seculistID).Data(Fact, 1)

                        ' Each <key> token in the history text is replaced by its value from
                        ' the security list before Helper_Lookup runs on the text.
                        If InStr(CardText, "<" & Searcher & ">") > 0 Then
                            CardText = CardText.Replace("<" & Searcher & ">", Replacer)
                        End If
                    Next

                    ' Helper_Lookup runs after the token pass, so it sees text that already has
                    ' the <key> values filled in.
                    CardText = Helper_Lookup(CardText)

                    ' The sort key puts step first and row index second. Example: step 3 at
                    ' row 17 is 600017 and step 2 at row 900 is 400900. The step decides the
                    ' order only while row indexes stay below 200000.
                    TempList.Add(CardText, [Step] * 200000 + i, [Step], 0, 0, 0, 0, True, False)


                End If
            Next
            ' The reverse sort puts larger keys first: the highest step first, and within one step
            ' the higher row index first.
            TempList.ReverseSortHighSpeed(False)

            ' The "round" column shows Data1, which holds the step value. The "step" column shows
            ' the running number.
            For i = 0 To TempList.Counter
                ' Rows are numbered from the top down after the reverse sort. Example: with
                ' Counter = 4 (five entries), i = 0 shows 5 and i = 4 shows 1.
                resultlist2.AddRowWithData((TempList.Counter - i + 1).ToString, TempList.Data1(i).ToString, TempList.Id(i))
                ' Length is used as the last row index throughout this code, so this writes
                ' the description of the row just added.
                resultlist2.TempDesc(resultlist2.Length, 2) = TempList.Id(i)
            Next

            Dim realheight2 As Integer = 500
            Call IO_AddTable(LeaderlistID2, y, x, 895, realheight2, 20)

        End If


        ' Stats tab, drawn in this order: header and portrait, politics stamps, advisor link, stat
        ' rows, personality rows, profiles, regime opinions, the Skill table, experience and the
        ' faction box.
        If Tab = 1 Then
            ' IsPolitics asks only Helper_PolticsEnabled, unlike PoliticsEnabled above, which also
            ' needs compuLevel above 0. The politics layout can therefore apply while
            ' PoliticsEnabled stays False.
            Dim IsPolitics As Boolean = Helper_PolticsEnabled()
            Dim Cent As Integer
            Dim Pt As Integer
            Dim CharText As String
            Dim CardText2 As String
            Dim CardText3 As String
            Dim CardText4 As String
            Dim CardText5 As String
            'Add Main header
            '----------------
            If IsPolitics = True Then
                ' The background is chosen by the same IsPolitics flag that drives every "politics
                ' change" offset below.
                Call IO_AddTemporaryPic(y, x, 1130, 500, "shadow/interface/charpopup1b.png", Color.White, 0)
            Else
                Call IO_AddTemporaryPic(y, x, 1130, 500, "shadow/interface/charpopup1.png", Color.White, 0)
            End If
            i = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 12))


            CardText = game.Data.StringListObj(CharpersonalitylistID).GetData(0, i, 1)
            Dim XVal As Integer = IO_AddTextAndReturnWidth(CharFullnameRank, y + 50, x + 60, 800, IO_ColNr.Black, IO_FontNr.SmallHeader)
            Dim XVal2 As Integer = IO_AddTextAndReturnWidth(", " & Title, y + 45 + XVal, x + 65, 890 - (y + 45 + XVal), IO_ColNr.Black, IO_FontNr.RegularBold)


            Call IO_AddEventPic(y - 8 + 52, x - 7 + 129, 120, 10000 + game.SE1_PORTRAITPAPER)
            Call Helper_AddPortraitUdsCode(CharID, y + 52, x + 129, 100, 140, CharfurtherregimeID, 0, "", 0, 0, False, "", "", 0, 0)


            ' 31 and 130 are the same position the other tabs write as 47 - 16 and 147 - 17.
            Call IO_AddTemporaryPic(31, 130, 80, 80, "shadow/interface/stamp1.png", Color.FromArgb(55, 0, 0, 0), 0) 'shadow to faction flag
            If CharRegimeSlot > -1 Then
                ' The regime symbol is drawn only when CheckRegimeSlot found a slot. A result of
                ' -1 leaves just the shadow.
                Call IO_AddTemporaryPic(47, 147, 52, 52, game.Data.RegimeObj(CharRegimeSlot).SymbolSpriteName, Color.FromArgb(105, 0, 0, 0), 0)
            End If

            Call IO_AddTemporaryPic(600, 60, 240, 97, "shadow/interface/stamp2.png", Color.FromArgb(55, 55, 0, 0), 0)
            Dim PoliticsLibID As Integer

            If Helper_PolticsEnabled() = True Then
                ' testing is a local switch. While it is False, each of the three stamps needs its
                ' own value above 0.
                Dim testing As Boolean = False

                PoliticsLibID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
                ' Politics values are looked up by leader and key name. Any value above 0
                ' shows the matching stamp, and the vote block shows its value as the end
                ' round.
                Dim voteblock As Integer = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, CharID, 1, "voteBlockTill", 2))
                If voteblock > 0 Or testing = True Then
                    Call IO_AddTemporaryPic(-5, 200, 240, 90, "shadow/politics/voteblock.png", Color.FromArgb(205, 110, 0, 0), 10, "Due to sins in the past a Vote Block has been put in place lasting till Round " & voteblock.ToString & ".", -1, "", -1)
                End If
                ' voteblock is reused for each key. For the two life stamps, only whether it is
                ' above 0 matters.
                voteblock = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, CharID, 1, "jobForLife", 2))
                If voteblock > 0 Or testing = True Then
                    Call IO_AddTemporaryPic(360, 100, 153, 51, "shadow/politics/jobForLifeblock.png", Color.FromArgb(205, 0, 0, 0), 0, "Due to promises made to this Leader, he/she cannot be relieved.", -1, "", -1)
                End If
                voteblock = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, CharID, 1, "rankForLife", 2))
                If voteblock > 0 Or testing = True Then
                    Call IO_AddTemporaryPic(673, 100, 153, 51, "shadow/politics/rankForLifeblock.png", Color.FromArgb(175, 50, 10, 0), 0, "Due to promises made to this Leader, his/her Rank cannot be decreaed.", -1, "", -1)
                End If

                Dim partiinfoResultLibID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(LibName, 210, 0, 0)) 'PartiinfoResultLib
                ' The same compuLevel lookup as PoliticsLevel above decides whether the clearance
                ' box is drawn at all.
                Dim CompLevel As Integer = Val(game.Data.StringListObj(partiinfoResultLibID).GetData2(0, CharfurtherregimeID, 1, "compuLevel", 2))
                If CompLevel > 0 Then
                    Dim PcompTargetID As Integer = CharID
                    ' clearanceLevel is read from the leader's politics row. A value of 0,
                    ' including one that Val makes from empty text, reads as Regular.
                    Dim ComputerProfile As Integer = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, PcompTargetID, 1, "clearanceLevel", 2))

                    Dim clearance As String
                    Dim clearanceMsg As String
                    clearance = "Unknown"
                    ' Values of -3 or less read "Zero". Values above 5 keep "Unknown".
                    If ComputerProfile <= -3 Then clearance = "Zero"
                    If ComputerProfile = -2 Then clearance = "Restricted"
                    If ComputerProfile = -1 Then clearance = "Low"
                    If ComputerProfile = 0 Then clearance = "Regular"
                    If ComputerProfile = 1 Then clearance = "Extended"
                    If ComputerProfile = 2 Then clearance = "High"
                    If ComputerProfile = 3 Then clearance = "Programmer"
                    If ComputerProfile = 4 Then clearance = "High Programmer"
                    If ComputerProfile = 5 Then clearance = "Admin"

                    ' Example: clearance 2 makes the box read "Clearance Level: HIGH". A suspicion
                    ' text is appended further down.
                    CardText = "Clearance Level: " & clearance.ToUpper


                    ' clearanceMsg is the tooltip of the box. It holds the installed level, an
                    ' explanation, and the current level with its number, such as "High [2]".
                    clearanceMsg = "Syndic Computer Level " & CompLevel.ToString & " is installed." & vbCrLf & vbCrLf
                    clearanceMsg = clearanceMsg & "Leaders can have a higher or lower Clearance Level. A higher level is seen as the Leader being a trustee of the Computer. The Clearance Level protects them from the wrath of the Computer as well as facilitating executing certain programming Stratagems. "

                    clearanceMsg = clearanceMsg & "Current Level is " & clearance & " [" & ComputerProfile.ToString & "]"

                    ' Four politics values drive the suspicion text: the round up to which exact
                    ' numbers are visible, the raw suspicion, the round of the record, and the
                    ' checked profile value.
                    Dim Ptimer As Integer = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, PcompTargetID, 1, "compuInfo", 2))
                    Dim Pcount As Integer = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, PcompTargetID, 1, "compuSuspicion", 2))
                    Dim Plasttime As Integer = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, PcompTargetID, 1, "compuSuspicionRound", 2))
                    Dim PLastProfilecheck As Integer = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, PcompTargetID, 1, "compuProfileCheck", 2))

                    Dim PText As String = ""
                    Dim PText2 As String = ""

                    ' Exact suspicion numbers are shown only while the insight round
                    ' (compuInfo) has not passed.
                    If Ptimer >= game.Data.Round Then
                        ' The record must come from the last 9 rounds or the current one.
                        ' Example: at round 50, records from rounds 41 to 50 qualify.
                        If Plasttime > 0 And Plasttime > game.Data.Round - 10 Then

                            ' The shown number is suspicion minus profile check. Example: 200
                            ' - 160 = 40, which falls in the 150 to 224 band.
                            ComputerProfile = Pcount - PLastProfilecheck

                            PText2 = ComputerProfile.ToString
                            PText = "Record dates from " & (game.Data.Round - Plasttime).ToString & " rounds ago." & vbCrLf
                            ' Example: at round 50, a record from round 47 reads "3 rounds ago",
                            ' and one from round 50 reads "from the current round".
                            If Plasttime = game.Data.Round Then PText = "Record dates from the current round." & vbCrLf
                            PText = PText & "Computer Suspicion was: " & Pcount.ToString & "." & vbCrLf
                            PText = PText & "Leader Profile Check was: " & PLastProfilecheck.ToString & "." & vbCrLf
                            PText = PText & "Positive value leads to Persuasion Attempts..." & vbCrLf
                            PText = PText & "Negative value (<-50) leads to possible rewards..."

                            ' Bands are 75 wide: below 75, 75 to 149, 150 to 224, 225 to 299,
                            ' 300 to 374, and 375 or more reads "No Suspicion".
                            If PLastProfilecheck < 75 Then
                                PText2 = "Paranoid Suspicion"
                            ElseIf PLastProfilecheck < 150 Then
                                PText2 = "Very Suspicious"
                            ElseIf PLastProfilecheck < 225 Then
                                PText2 = "Modersate Suspicion"
                            ElseIf PLastProfilecheck < 300 Then
                                PText2 = "Minor Suspicion"
                            ElseIf PLastProfilecheck < 375 Then
                                PText2 = "Trace Suspicion"
                            Else
                                PText2 = "No Suspicion"
                            End If
                            ' Example: suspicion 200 with profile check 160 gives "Modersate
                            ' Suspicion (40)".
                            PText2 = PText2 & " (" & ComputerProfile.ToString & ")"
                        Else
                            ComputerProfile = 150
                            PText2 = "Null Suspicion"
                            PText = "No Profile Checks of Computer's Suspicion on this Leader in the database records."
                        End If
                    Else
                        ' Without insight only the band name from a recent record is shown.
                        ' Without a recent record the text reads "Unknown Suspicion".
                        If Plasttime > 0 And Plasttime > game.Data.Round - 10 Then
                            If PLastProfilecheck < 75 Then
                                PText2 = "Paranoid Suspicion"
                                ComputerProfile = 35
                            ElseIf PLastProfilecheck < 150 Then
                                PText2 = "Very Suspicious"
                                ComputerProfile = 110
                            ElseIf PLastProfilecheck < 225 Then
                                PText2 = "Modersate Suspicion"
                                ComputerProfile = 180
                            ElseIf PLastProfilecheck < 300 Then
                                ComputerProfile = 260
                                PText2 = "Minor Suspicion"
                            ElseIf PLastProfilecheck < 375 Then
                                ComputerProfile = 340
                                PText2 = "Trace Suspicion"
                            Else
                                ComputerProfile = 415
                                PText2 = "No Suspicion"
                            End If
                        Else
                            PText2 = "Unknown Suspicion"
                            ComputerProfile = 180
                        End If

                        ' In the no-insight case, PText is replaced by this fixed explanation,
                        ' which quotes the band or "Unknown Suspicion" from PText2.
                        PText = "Nobody has clearance for insight in database records for this Leader, so Computer's Suspicion is based on observation this is our best guess: '" & PText2 & "'. This score is mostly based on if the Computer feels the Leader is going to be loyal to its ideology."

                    End If


                    If PText2.Length > 0 Then
                        ' The suspicion text joins the clearance line with " - ", and PText is
                        ' added to the tooltip after a blank line.
                        CardText = CardText & " - " & PText2
                        clearanceMsg = clearanceMsg & vbCrLf & vbCrLf

                        clearanceMsg = clearanceMsg & PText
                    End If

                    ' The box sits at 710, 8 with the clearance message as its tooltip. The
                    ' centred digital text is drawn over it.
                    Call IO_AddTemporaryPic(710, 8, 450, 70, "shadow/politics/syndicblock.png", Color.FromArgb(255, 255, 255, 255), 0, clearanceMsg, -1, "", -1)
                    Call IO_AddTextCenter(CardText, 685, 31, 450, IO_ColNr.BlueCompu, IO_FontNr.Digital)
                End If

            End If

            ' y2 and x2 place the advisor line at 675, 23, taken from the unchanged start values.
            Dim y2 As Integer = y + 660
            Dim x2 As Integer = x + 3

            ' The advisor and advised leaders are found by matching on columns 6 and 7 of the
            ' leader list. When both exist, the advisor wins.
            Dim AdvisorCharID As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData2(6, 6, 7, CharID, 0))
            ' The two GetData2 calls read the pairing both ways. With column 6 at 6, a row whose
            ' column 7 is CharID yields its column 0 as the advisor. The CharID row itself yields
            ' its column 7 as the advised leader.
            Dim AdvisedCharID As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData2(6, 6, 0, CharID, 7))

            ' The small portrait link uses event 531, the same event as the tab pictures.
            Dim TempOwnerless As Integer = CheckGetEventByLib("SE_Present", 531, 0, 0)
            If AdvisorCharID > 0 Then

                ' Columns 3 and 4 are the first and last name, as read for this leader above.
                ' Column 2 holds the title.
                Dim Aft As String = game.Data.StringListObj(LeaderlistID).GetData(0, AdvisorCharID, 2)
                Dim Aln As String = game.Data.StringListObj(LeaderlistID).GetData(0, AdvisorCharID, 3)
                Dim Arank As String = game.Data.StringListObj(LeaderlistID).GetData(0, AdvisorCharID, 4)

                CardText = CharFullnameRank & " has Advisor attached:"
                CardText2 = Aln & " " & Arank

                Call IO_AddText(CardText, y2 + 40, x2, 450, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y2 + 40, x2 + 10, 450, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                ' The small portrait carries key CHARID with the advisor's ID, the key this sub
                ' reads as the leader to show.
                Call Helper_AddPortraitUdsCode(AdvisorCharID, y2, x2, 28, 40, CharfurtherregimeID, 0, "CHARID", AdvisorCharID, TempOwnerless, False, Aln & " " & Arank, "", 0, 0)

            ElseIf AdvisedCharID > 0 Then

                Dim Aft As String = game.Data.StringListObj(LeaderlistID).GetData(0, AdvisedCharID, 2)
                Dim Aln As String = game.Data.StringListObj(LeaderlistID).GetData(0, AdvisedCharID, 3)
                Dim Arank As String = game.Data.StringListObj(LeaderlistID).GetData(0, AdvisedCharID, 4)
                Dim Ajobtitle As String = Helper_GetCharacterJobTitle(AdvisedCharID, False, False)

                CardText = "Is attached as an Advisor to:"
                CardText2 = Aln & " " & Arank

                Call IO_AddText(CardText, y2 + 40, x2, 450, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y2 + 40, x2 + 10, 450, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                Call Helper_AddPortraitUdsCode(AdvisedCharID, y2, x2, 28, 40, CharfurtherregimeID, 0, "CHARID", AdvisedCharID, TempOwnerless, False, Aln & " " & Arank, "", 0, 0)

            End If

            ' The stat rows use fixed positions starting at 215, 155, independent of InitY and
            ' InitX.
            y = 215
            x = 155

            ' Year first holds column 15, where 1 reads male and 2 female. Any other value leaves
            ' no word. The variable is then reused for the age.
            Dim Year As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 15))
            Dim yearD As String = ""
            If Year = 1 Then yearD = "male"
            If Year = 2 Then yearD = "female"


            Year = game.Data.Round

            Dim JobID As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 16))
            ' Both branches equal Round minus column 16, so column 16 is the birth round and
            ' may be negative. Example: round 300 with 60 gives 240, and with -30 gives 330.
            If JobID > 0 Then Year -= JobID Else Year += Abs(JobID) 'now the round he should have been born

            ' 6 rounds make one year, rounded down. Example: 240 / 6 = 40 years and 245 / 6
            ' also gives 40.
            Year = Floor(Year / 6) 'now his age

            ' Example: age 40 with column 15 at 2 gives "40 year old female".
            CardText2 = Year.ToString & " year old " & yearD
            Call IO_AddText(CardText2, y, x, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "AGE" & vbCrLf & _
                   "The age of the Leader tells you how long he/she can still serve you. At around age 65 the Leaders Stats will become to degrade and retirement may be imminent.  "

            ' Each row draws a label and a value, then a 210 by 16 picture over the same line that
            ' carries the explanation as its tooltip.
            Call IO_AddEventPic(y, x + 3, 210, 16, -1, CardText, -1)


            x += 17
            Dim ExtraLong As Integer
            Dim ExtraShort As Integer
            ExtraLong = 0
            ' With politics, the value moves 70 closer to the label: 160 - 70 = 90.
            If IsPolitics = True Then ExtraLong = 70 'politics change
            CharText = "Relation:"

            ' The Relation number shown is column 20. The natural relation point from the helper
            ' appears only in the tooltip.
            Dim PrefRel As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 20))
            Dim NatRelPoint As FunctionFeedback
            NatRelPoint = Helper_GetCharacterNaturalRelationPoint(CharfurtherregimeID, CharID)
            Dim actrel As Integer = NatRelPoint.value
            CardText2 = PrefRel.ToString


            Call IO_AddText(CharText, y, x, 250 - ExtraLong, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "RELATION" & vbCrLf & _
                   "Your relation level with your leader. Can vary between 0 and 100. Above 50 you’ll receive bonuses on the work the leader is doing. Below 50 you’ll receive penalties. However keep in mind that if no Leader is assigned it acts as a relation 0 leader. So it is almost always prudent to assign Leaders. "
            ' The relation log is appended to the tooltip only when the helper returns text.
            Dim RelLogs As String = Helper_GetLeaderRelationLog(CharID, 2)
            If RelLogs.Length > 0 Then
                CardText = CardText & vbCrLf & vbCrLf & "RELATION CHANGE LOGS: " & vbCrLf & RelLogs
            End If
            CardText = CardText & vbCrLf & vbCrLf & "NATURAL RELATION POINT: " & NatRelPoint.value.ToString & vbCrLf
            CardText = CardText & NatRelPoint.texty

            Call IO_AddEventPic(y, x + 3, 210 - ExtraLong, 16, -1, CardText, -1)

            Call IO_AddText(CardText2, y + 160 - ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            ' Column 2 of the compose list is the earlier Relation value, and 0 or less suppresses
            ' the delta. The delta text starts 13 per digit after the value. Example: "62" without
            ' politics puts it at y + 186.
            Dim Uncond_Old As Integer = Val(game.Data.StringListObj(CharcomposelistID).GetData(0, CharID, 2))
            CardText2 = Helper_GetLeaderRelationLog(CharID, 2)
            ' The delta graphic appears only when a previous value above 0 is stored. It shows
            ' the current minus the previous value. Example: 62 against 55 shows +7.
            If Uncond_Old > 0 Then Call Helper_AddDeltaTextAndGraphic(y + 160 - ExtraLong + 13 * PrefRel.ToString.Length, x + 5, PrefRel - Uncond_Old, CardText2, False)

            x += 17
            CharText = "Loyalty:"
            ' Loyalty comes straight from column 19. Unlike Relation, it gets no delta graphic.
            Dim Loyalty As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 19))
            CardText2 = Loyalty.ToString

            Call IO_AddText(CharText, y, x, 250 - ExtraLong, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 160 - ExtraLong, x, 250 - ExtraLong, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "LOYALTY" & vbCrLf & _
                   "If Relation is higher than loyalty, then Loyalty will usually slowly go up. And the reverse is also true: if Relation is lower than Loyalty, then Loyalty will usually slowly go down. Low Loyalty (<50) has a big influence if any Unsatisfied Leader Events will occur. "
            Call IO_AddEventPic(y, x + 3, 210 - ExtraLong, 16, -1, CardText, -1)

            x += 17

            ' Without politics, the third row is the Seniority rank. With politics it becomes the
            ' Social Standing rank, and Seniority moves to the politics column as SenRank.
            If IsPolitics = False Then
                CharText = "Seniority Rank:"
                ' Column 34 holds the Seniority points, which appear only in the tooltip. The
                ' number on the row is the rank from the helper.
                Dim Seniority As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 34))
                Dim SeniorityRank As Integer = Helper_GetCharacterSeniorityRanking(CharfurtherregimeID, CharID, 0)
                CardText2 = "#" & SeniorityRank.ToString
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + 160, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "SENIORITY RANK" & vbCrLf & _
                       "This is a relative measure. The rank can be between 0 and 100. If at 100 it means this Leader is the most senior Leader in your service. Relieving Leaders of their functions impacts the relation of all your Leaders. A Leader with high Seniority has much more impact on the others than one with low Seniority.  Seniority is slowly build up depending on the Job Prestige of the task you assigned them to. "
                CardText = CardText & vbCrLf & vbCrLf & "Seniority Points: " & Seniority.ToString & "."

                Call IO_AddEventPic(y, x + 3, 210, 16, -1, CardText, -1)
                x += 17
            Else
                CharText = "Soc.Stand:"
                Dim SSR As Integer = Helper_GetCharacterSocialStandingRanking(CharfurtherregimeID, CharID)
                CardText2 = "#" & SSR.ToString
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' This value sits 110 from the label, closer than the 160 used by the other rows.
                Call IO_AddText(CardText2, y + 110, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "SOCIAL STANDING RANKING" & vbCrLf & _
                "This is a relative measure. The rank can be between 0 and 100. If at 100 it means this Leader is the Leader with the most Social Standing Points. If at 0 with the least."
                Call IO_AddEventPic(y, x + 3, 210, 16, -1, CardText, -1)
                x += 17

            End If

            ExtraLong = 0
            ExtraShort = 0
            ' The colon keeps both assignments inside the single-line If, so both apply only
            ' with politics.
            If IsPolitics = True Then ExtraLong = 50 : ExtraShort = 62 'politics change
            CharText = "Suitability Score:"
            If IsPolitics = True Then CharText = "Suitability:" 'politics change
            ' Columns 6 and 7 feed the suitability helper. Column 6 is the same value that decides
            ' which action buttons appear.
            Dim Suitablecolnr As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 6))
            Dim Suitablerownr As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 7))
            Dim Suitability As Integer = Helper_GetCharacterSuitabilityRating(CharID, Suitablecolnr, Suitablerownr)
            CardText2 = Suitability.ToString
            ' Column 6 at 1, which under the action-button rule gives Strat but not Call, shows
            ' "N/a" instead of a score.
            If Suitablecolnr = 1 Then CardText2 = "N/a"
            Call IO_AddText(CharText, y, x, 250 - ExtraLong, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 160 - ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "SUITABILITY SCORE" & vbCrLf & _
                   "The higher this score the more suitable the Leader is for his/her current job. "

            Call IO_AddEventPic(y, x + 3, 210 - ExtraLong, 16, -1, CardText, -1)

            x += 17
            CharText = "Technical Rating:"
            If IsPolitics = True Then CharText = "Technical:" 'politics change
            ' Suitability is reused to hold each family rating in turn: Technical, then Command,
            ' then Interpersonal.
            Suitability = Helper_GetCharacterTechnicalRating(CharID)
            CardText2 = Suitability.ToString

            ' With politics the bar is 229 - 62 = 167 wide.
            Call IO_AddTemporaryPic(y - 7, x + 5, 229 - Max(0, ExtraShort), 14, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 255, 0), 0)

            Call IO_AddText(CharText, y, x, 250 - ExtraLong, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 160 - ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "TECHNICAL RATING" & vbCrLf & _
                   "The higher this rating the better the Leaders Skill Rolls on Technical Skills Family will be. " & vbCrLf & "The Rating is based on the highest Skill level in the Skill Family and the Stat bonus it will get."

            Call IO_AddEventPic(y, x + 3, 210 - ExtraLong, 16, -1, CardText, -1)

            x += 17
            CharText = "Command Rating:"
            If IsPolitics = True Then CharText = "Command:" 'politics change
            Suitability = Helper_GetCharacterCommandRating(CharID)
            CardText2 = Suitability.ToString

            Call IO_AddTemporaryPic(y - 7, x + 5, 229 - Max(0, ExtraShort), 14, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 255, 255), 0)


            Call IO_AddText(CharText, y, x, 250 - ExtraLong, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 160 - ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "COMMAND RATING" & vbCrLf & _
                   "The higher this rating the better the Leaders Skill Rolls on Command Skills Family will be. " & vbCrLf & "The Rating is based on the highest Skill level in the Skill Family and the Stat bonus it will get."

            Call IO_AddEventPic(y, x + 3, 210 - ExtraLong, 16, -1, CardText, -1)

            x += 17
            CharText = "Interpers. Rating:"
            If IsPolitics = True Then CharText = "Interpers:" 'politics change
            Suitability = Helper_GetCharacterInterpersonalRating(CharID)
            CardText2 = Suitability.ToString

            Call IO_AddTemporaryPic(y - 7, x + 5, 229 - Max(0, ExtraShort), 14, "shadow/random/whiteblock3.png", Color.FromArgb(100, 255, 255, 0), 0)

            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 160 - ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            CardText = "INTERPERSONAL RATING" & vbCrLf & _
                   "The higher this rating the better the Leaders Skill Rolls on Interpersonal Skills Family will be. " & vbCrLf & "The Rating is based on the highest Skill level in the Skill Family and the Stat bonus it will get."

            Call IO_AddEventPic(y - 5, x + 3, 210, 16, -1, CardText, -1)

            x += 17

            ' The politics block adds a second column of values and five rankings against the
            ' other leaders of this regime.
            If IsPolitics = True Then
                PoliticsLibID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 340, 0, 0))
                ' Five scratch lists collect one score per leader of this regime. After the loop
                ' they are ranked, and only this leader's entries are read.
                Dim PvotelogSub As SimpleList = New SimpleList 'faction votes
                Dim PvotelogSub2 As SimpleList = New SimpleList 'military success
                Dim PvotelogSub3 As SimpleList = New SimpleList 'suitability
                Dim PvotelogSub4 As SimpleList = New SimpleList 'rank and salary
                Dim PvotelogSub5 As SimpleList = New SimpleList 'social standing
                Dim Votecountbase As SimpleList

                With republicaObj
                    ' GetInternalVotes supplies the vote weights that FindWeight reads per leader
                    ' below.
                    Votecountbase = .GetInternalVotes(Nothing, -1, -1, True, -1, True)
                End With

                ' Every leader row is scanned, this leader included, so each ranking compares the
                ' whole regime.
                For Fact As Integer = 0 To game.Data.StringListObj(LeaderlistID).Length
                    Dim OtherCharID As Integer = Val(game.Data.StringListObj(LeaderlistID).Data(Fact, 0))
                    Dim CharColID As Integer = Val(game.Data.StringListObj(LeaderlistID).Data(Fact, 5))
                    ' Columns 6 and 7 of each leader feed the suitability helper, as they do for
                    ' this leader above.
                    Dim Suicol As Integer = Val(game.Data.StringListObj(LeaderlistID).Data(Fact, 6))
                    Dim Suirow As Integer = Val(game.Data.StringListObj(LeaderlistID).Data(Fact, 7))
                    Dim ComputerAnalyzed As Integer = Val(game.Data.StringListObj(LeaderlistID).Data(Fact, 13))

                    ' Rankings compare only leaders of the same regime as this leader.
                    If CharColID = CharfurtherregimeID Then
                        Cent = 0
                        ' Column 13 is also read as the faction ID below. Only leaders with a
                        ' faction above 0 get a vote entry.
                        If ComputerAnalyzed > 0 Then
                            ' FindWeight reads the vote weight stored for this leader's ID.
                            Cent = Votecountbase.FindWeight(OtherCharID, -1, -1, -1, -1, -1)
                            PvotelogSub.Add(OtherCharID, Cent, 0, 0, 0, 0, 0, True, False)
                        End If

                        ' troopsLost and troopsKilled come from the politics list by leader. A
                        ' leader with neither gets no military entry.
                        Cent = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, OtherCharID, 1, "troopsLost", 2)) 'get kill/loss
                        Dim Cent2 As Integer = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, OtherCharID, 1, "troopsKilled", 2)) 'get kill/loss
                        If Cent > 0 Or Cent2 > 0 Then
                            Dim Pmil As Single
                            ' Kill share over everything this leader lost or killed. The guard
                            ' above means the sum is never 0 here. Example: 20 lost and 60
                            ' killed gives 60 / 80 = 0.75.
                            Pmil = (Cent2) / (Cent + Cent2) 'perc kill
                            ' Military score is 1000 × kill share × CInt(total ^ 0.25), so
                            ' volume counts only weakly. Example: 80 ^ 0.25 ≈ 2.99, which CInt
                            ' makes 3, so 0.75 × 3 × 1000 = 2250. CInt rounds to the nearest
                            ' integer, not down.
                            Suitablecolnr = 1000 * Pmil * CInt((Cent + Cent2) ^ 0.25)
                            PvotelogSub2.Add(OtherCharID, Suitablecolnr, 0, 0, 0, 0, 0, True, False)
                        End If


                        ' Every leader of this regime gets a suitability entry, including those
                        ' with column 6 at 1.
                        Cent = game.EventRelatedObj.Helper_GetCharacterSuitabilityRating(OtherCharID, Suicol, Suirow)
                        PvotelogSub3.Add(OtherCharID, Cent, 0, 0, 0, 0, 0, True, False)

                        Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, OtherCharID, 83)) 'leaderrank
                        ' Negative rank and xp count as 0, so they cannot lower the combined
                        ' value.
                        If Cent < 0 Then Cent = 0
                        Pt = Val(game.Data.StringListObj(LeaderlistID).GetData(0, OtherCharID, 43)) 'leaderxp
                        If Pt < 0 Then Pt = 0
                        ' Rank sorts first and xp only breaks ties while xp stays below 10000.
                        ' Example: rank 3 with xp 250 gives 30250, which still beats rank 2
                        ' with xp 9999 at 29999.
                        Suitablecolnr = Cent * 10000 + Pt
                        PvotelogSub4.Add(OtherCharID, Suitablecolnr, 0, 0, 0, 0, 0, True, False)

                        Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, OtherCharID, 86)) 'social standing points
                        If Cent < 0 Then Cent = 0
                        ' Social standing points go in raw, with negatives raised to 0.
                        PvotelogSub5.Add(OtherCharID, Cent, 0, 0, 0, 0, 0, True, False)


                    End If
                Next

                ' The rank numbers shown further down are the weights FindWeight returns after
                ' these calls, not the raw scores. The social-standing list PvotelogSub5 is
                ' sorted but not passed through Percentify.
                Call PvotelogSub.Percentify()
                Call PvotelogSub.ReverseSortHighSpeed(False)
                Call PvotelogSub2.Percentify()
                Call PvotelogSub2.ReverseSortHighSpeed(False)
                Call PvotelogSub3.Percentify()
                Call PvotelogSub3.ReverseSortHighSpeed(False)
                Call PvotelogSub4.Percentify()
                Call PvotelogSub4.ReverseSortHighSpeed(False)
                Call PvotelogSub5.ReverseSortHighSpeed(False)

                ' The politics column starts at 395, 156, beside the stat rows. Values sit 36 to
                ' the right of their labels.
                y = 395
                x = 156
                ExtraLong = 36

                CharText = "Crd:"
                ' Credits come from column 40.
                Suitablecolnr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 40)) 'credits
                CardText2 = Suitablecolnr.ToString
                ' From 1000 up the value is shown in thousands, rounded down. Example: 12345
                ' shows "12k" and 999 stays "999".
                If Suitablecolnr >= 1000 Then
                    CardText2 = (Floor(Suitablecolnr / 1000)).ToString & "k"
                End If
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "WEALTH IN CREDITS" & vbCrLf & _
                       "The total ammount of Credits the Leader has. Any +value shown is the average Credits gained per round over the last 10 rounds through salary, gifts, SSF, whatnot."
                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                Dim leftovercreditwidth As Integer
                leftovercreditwidth = IO_AddTextAndReturnWidth(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                x += 17

                CharText = "SSP:"
                ' SSP comes from column 86, the same column that fed the social standing list
                ' above.
                Suitablecolnr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 86)) 'SSP
                CardText2 = Suitablecolnr.ToString
                If Suitablecolnr >= 1000 Then
                    CardText2 = (Floor(Suitablecolnr / 1000)).ToString & "k"
                End If
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "SOCIAL STANDING POINTS (SSP)" & vbCrLf & _
                       "Social Standing Points the Leader has accumulated so far. Any +value shown is the average SSP gained or lost per round over the last 10 rounds."
                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                leftovercreditwidth = IO_AddTextAndReturnWidth(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                x += 17

                CharText = "SSS:"
                ' SSS comes from column 42 and uses the same thousands rule.
                Suitablecolnr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 42)) 'SSS
                CardText2 = Suitablecolnr.ToString
                If Suitablecolnr >= 1000 Then
                    CardText2 = (Floor(Suitablecolnr / 1000)).ToString & "k"
                End If
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "SOCIAL STANDING SENSITIVITY (SSS)" & vbCrLf & _
                       "The SSS determines how impressed the Leader is by the Social Standing Ranking of another Leader, how eager he/she is to get her/his own SSR up. It also determines how likely it is that a Leader becomes an Oligarch."
                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                x += 17

                ' The rank rows put their values 69 to the right of the label, further than the 36
                ' used by the three rows above.
                ExtraLong = 69
                CharText = "SenRank:"
                Dim Seniority As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 34))
                Dim SeniorityRank As Integer = Helper_GetCharacterSeniorityRanking(CharfurtherregimeID, CharID, 0)
                CardText2 = "#" & SeniorityRank.ToString
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "SENIORITY RANKING" & vbCrLf & _
                       "This is a relative measure. The ranking can be between 0 and 100. If at 100 it means this Leader is the most senior Leader in your service. Relieving Leaders of their functions impacts the relation of all your Leaders. A Leader with high Seniority has much more impact on the others than one with low Seniority.  Seniority is slowly build up depending on the Job Prestige of the task you assigned them to. "
                CardText = CardText & vbCrLf & vbCrLf & "Seniority Points: " & Seniority.ToString & "."

                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                x += 17


                CharText = "FacRank:"
                ' Columns 6 and 7 are read again for each rank row. Only column 6 matters here,
                ' for the N/a rule.
                Suitablecolnr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 6))
                Suitablerownr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 7))
                Cent = PvotelogSub.FindWeight(CharID, -1, -1, -1, -1, -1)
                CardText2 = "#" & Cent.ToString
                ' Every politics rank reads "N/a" when column 6 is 1, which is the same rule
                ' as Suitability.
                If Suitablecolnr = 1 Then CardText2 = "N/a"
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "FACTION RANKING" & vbCrLf & _
                       "The higher this rating the more Internal Votes within his/her Faction this Leader has. "

                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                x += 17

                CharText = "MilRnk:"
                Suitablecolnr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 6))
                Suitablerownr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 7))
                ' Leaders with no troops lost or killed have no entry in PvotelogSub2.
                Cent = PvotelogSub2.FindWeight(CharID, -1, -1, -1, -1, -1)
                CardText2 = "#" & Cent.ToString
                If Suitablecolnr = 1 Then CardText2 = "N/a"
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "MILITARY SUCCES RANKING" & vbCrLf & _
                       "The higher this rating the better the Leaders kill:loss ratio is compared to the other Leaders in your Regime. "

                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                x += 17

                CharText = "SuitRnk:"
                Suitablecolnr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 6))
                Suitablerownr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 7))
                ' Every leader of this regime has a suitability entry, so this leader has one too.
                Cent = PvotelogSub3.FindWeight(CharID, -1, -1, -1, -1, -1)
                CardText2 = "#" & Cent.ToString
                If Suitablecolnr = 1 Then CardText2 = "N/a"
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "SUITABILITY RANKING" & vbCrLf & _
                       "The higher this rating the better the more Suitable the Leader is to his/her Job compared to the other Leaders in your Regime. "

                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                x += 17

                CharText = "SalRnk:"
                Suitablecolnr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 6))
                Suitablerownr = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 7))
                ' This position comes from the rank-and-xp score built in the loop.
                Cent = PvotelogSub4.FindWeight(CharID, -1, -1, -1, -1, -1)
                CardText2 = "#" & Cent.ToString
                If Suitablecolnr = 1 Then CardText2 = "N/a"
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + ExtraLong, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CardText = "SALARY-RANK RANKING" & vbCrLf & _
                       "The higher this rating the higher Ranked and or paid the Leader is. Rank comes first , total salary second, in these calculations."

                Call IO_AddEventPic(y, x + 3, 120, 16, -1, CardText, -1)
                x += 17


            End If


            ' The six large values sit in one line, 130 apart, starting at 38, 334. Their order is
            ' columns 35, 38, 36, 37, 39 and then column 1, not the column order.
            y = 38
            x = 334

            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 35))
            CardText2 = Cent.ToString
            Call IO_AddTextCenter(CardText2, y, x, 120, IO_ColNr.Black, IO_FontNr.SmallHeader)
            CardText = "STRENGTH" & vbCrLf & _
                   "Measure of physical and mental force as well as constitution and stamina. Used as positive modifier on certain Skill Rolls."
            Call IO_AddEventPic(y, x - 20, 120, 70, -1, CardText, -1)

            y += 130
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 38))
            CardText2 = Cent.ToString
            Call IO_AddTextCenter(CardText2, y, x, 120, IO_ColNr.Black, IO_FontNr.SmallHeader)
            CardText = "INTELLIGENCE" & vbCrLf & _
                   "Measure of ability to design, manage and solve puzzles. Used as positive modifier on certain Skill Rolls. Intelligence is a crucial Stat for everybody, but especially your Directors and Governors."
            Call IO_AddEventPic(y, x - 20, 120, 70, -1, CardText, -1)

            y += 130
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 36))
            CardText2 = Cent.ToString
            Call IO_AddTextCenter(CardText2, y, x, 120, IO_ColNr.Black, IO_FontNr.SmallHeader)
            CardText = "WAR" & vbCrLf & _
                   "Measure of ability to wage war and direct troops in battle as well as military related fields. Used as positive modifier on certain Skill Rolls. War is a crucial Stat for your military Leaders."
            Call IO_AddEventPic(y, x - 20, 120, 70, -1, CardText, -1)

            y += 130
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 37))
            CardText2 = Cent.ToString
            Call IO_AddTextCenter(CardText2, y, x, 120, IO_ColNr.Black, IO_FontNr.SmallHeader)
            CardText = "CHARISMA" & vbCrLf & _
                   "Measure of leadership, ability to command loyalty and ability to convince people.  Used as positive modifier on certain Skill Rolls. Charisma is a crucial Stat for the Leader that handles your Diplomacy. It is also quite important to Zone Governors, especially when they are confronted with incidents."
            Call IO_AddEventPic(y, x - 20, 120, 70, -1, CardText, -1)

            y += 130
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 39))
            CardText2 = Cent.ToString
            Call IO_AddTextCenter(CardText2, y, x, 120, IO_ColNr.Black, IO_FontNr.SmallHeader)
            CardText = "WILLPOWER" & vbCrLf & _
                   "Measure of ability to not be manipulated or blackmailed by others. It also denotes strong defence against fear and social pressure. Used as positive modifier on certain Skill Rolls."
            Call IO_AddEventPic(y, x - 20, 120, 70, -1, CardText, -1)

            y += 130
            ' Column 1 is shown as a roman numeral.
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 1))
            CardText2 = game.HandyFunctionsObj.GetRomanNumerical(Cent)
            Call IO_AddTextCenter(CardText2, y, x, 120, IO_ColNr.Black, IO_FontNr.SmallHeader)
            CardText = "CAPABILITY CLASS" & vbCrLf & _
                   "Classes vary from level I to level V. The higher the better. Level II and III are usually most common. Level IV should be rare, and it is not sure you’ll even see level V. It provides you at a glance with a measure how useful this Leader will be."
            Call IO_AddEventPic(y, x - 20, 120, 70, -1, CardText, -1)

            y += 130


            ' The personality rows start at 835, 237: Emotional, Heroic, Ambition and Authority
            ' from columns 45 to 48. Value Type is added under politics.
            y = InitY + 820
            x = InitX + 217
            Dim nadd As Integer
            nadd = 35
            ' With politics the personality row fits five entries, so the columns sit closer
            ' together and start 8 earlier.
            If IsPolitics = True Then nadd = 28 'politics change
            If IsPolitics = True Then x -= 8 'politics change
            CharText = "Emotional:"
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 45))
            CardText2 = Cent.ToString
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "EMOTIONAL" & vbCrLf & _
                   "Value from 0 to 100. The higher this value the more emotional the Leader is. The lower the more logical the Leader is. At the moment this is mostly an aesthetic Stat, but it does impact potential friction with an Advisor."
            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            x += nadd
            CharText = "Heroic:"
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 46))
            CardText2 = Cent.ToString
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "HEROIC" & vbCrLf & _
                   "Value from 0 to 100. The higher this value the more heroic and principled the Leader is. The lower the more of a coward the Leader is. High Heroic Leaders will be less likely to turn corrupt or to rebel against you."
            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            x += nadd
            CharText = "Ambition:"
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 47))
            CardText2 = Cent.ToString
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "AMBITION" & vbCrLf & _
                   "Value from 0 to 100. The higher this value the more ambitious the Leader is. The lower the more of a henchman attitude he has. High ambition can cause more rapid decline in relations after temporary happiness. Low ambition can cause more rapid increase of Relation after temporary disappointments. Furthermore ambitious Leaders desire jobs with high Job Prestige and they take demotions very badly. Last but not least: ambitious Leaders have more chance to rebel against you when they are dissatisfied. "
            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            x += nadd
            CharText = "Authority:"
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 48))
            CardText2 = Cent.ToString
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "AUTHORITY" & vbCrLf & _
                   "Value from 0 to 100. The higher this value the more natural authority the Leader has and the less submissive he/she is. The higher the authority the more chance a Leader will follow his own Profile instead of the Regime Profile when making a Decision you delegated. It also impacts potential friction with an Advisor. "
            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            If IsPolitics = True Then
                x += nadd
                ' Column 81 is shown with its band name and number, such as "Settler(40)".
                Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 81))
                CharText = "Value Type"
                ' Bands: below 33 Prospector, 33 to 65 Settler, 66 and above Pioneer. Example:
                ' 32 is Prospector and 33 is Settler.
                If Cent < 33 Then
                    CardText2 = "Prospector(" & Cent.ToString & ")"
                ElseIf Cent < 66 Then
                    CardText2 = "Settler(" & Cent.ToString & ")"
                Else
                    CardText2 = "Pioneer(" & Cent.ToString & ")"
                End If

                ' Under politics, the label uses the small font and the value sits 6 below it, so
                ' both fit the narrower spacing.
                Call IO_AddText(CharText, y, x - 0, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False) 'politics
                Call IO_AddText(CardText2, y, x + 6, 250, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)

                Dim ValueType As String

                ValueType = "VALUE TYPE" & vbCrLf & "The interior Personality Type. This Stat determines what kind of moral values or goals or drives the Leader in question has. It is represented as a value going from 0 (complete prospector) to 100 (complete pioneer). In the middle the Leader would be of the settler type."
                ValueType = ValueType & vbCrLf & vbCrLf
                ValueType = ValueType & "A Prospector is driven by the esteem of others. Fashion and fitting-in is very important for the Prospector. Prospectors often have higher Ambition, higher Egoism, lower Heroism and higher Charisma." & vbCrLf & vbCrLf & _
                        "A Settler is driven by the needs and security of his inner circle and/or family. The Settler values stability. Settlers often have lower Ambition, lower Emotion, lower Egoism and higher Strength" & vbCrLf & vbCrLf & _
                        "A Pioneer is driven by internal fulfillment (more introvert) or the improving the collective destiny of all (more extrovert). Pioneers often have higher Heroism, higher Witty and higher Willpower as well as higher Capacity Levels. "
                CardText = "VALUE TYPE" & vbCrLf & ValueType
                Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            End If
            ' The second personality line is 148 to the right: Egoism (49), Witty (51), Corruption
            ' (29) and Theft (28). Society Type is added under politics.
            y = InitY + 820 + 148
            x = InitX + 217
            If IsPolitics = True Then x -= 8 'politics change

            CharText = "Egoism:"
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 49))
            CardText2 = Cent.ToString
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "EGOISM" & vbCrLf & _
                   "Value from 0 to 100. The higher this value the more egoistic the Leader is. The lower the more altruistic the Leader is. It impacts the effect of salary on their relation level. Egoist Leaders are hard to satisfy and their loyalty will increase slower than that of more altruistic Leaders. Furthermore a high Egoism level will increase the chance for them growing Corrupt at some point."
            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            x += nadd
            CharText = "Witty:"
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 51))
            CardText2 = Cent.ToString
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "WITTY" & vbCrLf & _
                   "Value from 0 to 100. The higher this value the more witty the Leader is. The lower the more dull the Leader is. Mostly an aesthetic stat. Don't worry too much about it."

            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            x += nadd
            CharText = "Corruption:"
            Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 29))
            CardText2 = Cent.ToString
            ' Column 28, the Theft amount, is read here but drawn in the next row.
            Dim nadd2 As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 28))
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "CORRUPTION" & vbCrLf & _
                   "Ideally this should be at 0. However it can rise if relation is not optimal (chance starts to be significant below 70) and their Egoism Personality level is high. It denotes a certain level of openness to pursue personal goals at the expense of the Regime’s goals. Corruption Level can go down again as well. A positive Corruption Level does not mean the Leader is actually engaged in Corruption. If they did any such activity it will be shown as 'Theft'."
            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            x += nadd
            CharText = "Theft:"
            If nadd2 > 0 Then CardText2 = nadd2.ToString
            If nadd2 = 0 Then CardText2 = "None"
            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 92, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CardText = "THEFT" & vbCrLf & _
                   "Caused by active Corruption by the Leader. This is the amount of Credits that have been fraudulently taken by this Leader from your coffers, people or troops."
            Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)
            If IsPolitics = True Then
                x += nadd
                ' Column 82 is shown with its band name and number, such as "Honor(70)".
                Cent = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 82))
                CharText = "Society Type"
                ' Same bands as Value Type: below 33 Cronyism, 33 to 65 Competition, 66 and
                ' above Honor.
                If Cent < 33 Then
                    CardText2 = "Cronyism(" & Cent.ToString & ")"
                ElseIf Cent < 66 Then
                    CardText2 = "Competition(" & Cent.ToString & ")"
                Else
                    CardText2 = "Honor(" & Cent.ToString & ")"
                End If

                Call IO_AddText(CharText, y, x - 0, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False) 'politics
                Call IO_AddText(CardText2, y, x + 6, 250, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)

                Dim ValueType As String

                ValueType = "OPERATIONAL SOCIETY TYPE" & vbCrLf & "The exterior Personality Type. This Stat determines how the Leader thinks he is supposed to operate within the current Society and Political System. It is represented as a value going from 0 (complete cronyism) to 100 (complete honor). In the middle the Leader would be of the competition type."
                ValueType = ValueType & vbCrLf & vbCrLf
                ValueType = ValueType & "Cronyism means that the Leader is convinced it's each for themselves and God for all. They feel like having morals would give you a disadvantage and make you a laughing stock." & vbCrLf & vbCrLf & _
                        "Competition means the Leader is convinced there is a relatively fair playing ground out there and the most capable, hardworking and clever guy or gal will end up on top eventually." & vbCrLf & vbCrLf & _
                        "Honor means the Leader is convinced there is a larger goal to be served than one’s fortune. This goal might be limited to the Leader’s family or could be much larger. It also means morals and lawfulness are important."
                CardText = "SOCIETY TYPE" & vbCrLf & ValueType
                Call IO_AddEventPic(y - 5, x - 8, 140, 32, -1, CardText, -1)

            End If

            x = InitX + 140
            y = InitY + 441
            Dim delta As Integer = 174
            ExtraLong = 0
            ' With politics the profile boxes get narrower and start lower, to fit the extra
            ' politics rows.
            If IsPolitics = True Then
                delta = 143
                y += 61
                ExtraLong = 30
            End If

            Dim counter As Integer
            Dim Coli As Color
            Dim Ccol As String
            Dim CharText2 As String
            Dim PicLibNr As Integer
            Dim PicNr As Integer
            Dim Pt2 As Integer
            counter = 0
            ' Profile relations are scanned in list order. The first eight rows for this leader
            ' with non-empty text are drawn.
            For i = 0 To game.Data.StringListObj(CharrelationlelistID).Length
                Cent = Val(game.Data.StringListObj(CharrelationlelistID).Data(i, 0))
                If Cent = CharID Then
                    CharText = game.Data.StringListObj(CharrelationlelistID).Data(i, 1)
                    ' Column 1 of the relation row is the profile key. The stuff list is asked for
                    ' column 1 of the row with that key.
                    CharText = game.Data.StringListObj(CharstuffListID).GetData(0, CharText, 1) 'profile name
                    If CInt(Val(CharText)) = 0 Then CharText = game.Data.StringListObj(CharrelationlelistID).Data(i, 1)

                    ' At most 8 profiles are shown, 4 per row. The 4th moves the position to
                    ' the second row.
                    If CharText.Length > 0 And counter < 8 Then
                        counter += 1
                        CharText = Left(CharText, 1).ToUpper & Mid(CharText, 2)

                        ' Column 2 rates the profile from 1 to 6. The rating is turned into signs,
                        ' a tint and tooltip text below.
                        Pt = Val(game.Data.StringListObj(CharrelationlelistID).Data(i, 2)) 'value

                        CardText = ""
                        Ccol = ""
                        ' Values 1 to 3 are dislikes and 4 to 6 are likes. The tint alpha
                        ' grows with strength: 10, 20, then 60.
                        If Pt = 1 Then
                            CardText = "---"
                            Coli = Color.FromArgb(60, 255, 0, 0)
                            Ccol = "Leader strongly hates this Profile."
                        End If
                        If Pt = 2 Then
                            CardText = "--"
                            Coli = Color.FromArgb(20, 255, 0, 0)
                            Ccol = "Leader really dislikes this Profile."
                        End If
                        If Pt = 3 Then
                            CardText = "-"
                            Coli = Color.FromArgb(10, 255, 0, 0)
                            Ccol = "Leader is adverse to this Profile."
                        End If
                        If Pt = 4 Then
                            CardText = "+"
                            Coli = Color.FromArgb(10, 0, 255, 0)
                            Ccol = "Leader is favorable to this Profile."
                        End If
                        If Pt = 5 Then
                            CardText = "++"
                            Coli = Color.FromArgb(20, 0, 255, 0)
                            Ccol = "Leader really likes this Profile."
                        End If
                        If Pt = 6 Then
                            CardText = "+++"
                            Coli = Color.FromArgb(60, 0, 255, 0)
                            Ccol = "Leader strongly loves this Profile."
                        End If


                        ' Column 4 names the icon picture, column 5 its library, and column 6 the
                        ' tile index used below.
                        CharText2 = game.Data.StringListObj(CharstuffListID).GetData(0, CharText, 4)
                        PicLibNr = Val(game.Data.StringListObj(CharstuffListID).GetData(0, CharText, 5))
                        PicNr = game.Data.FindEventPic(PicLibNr, CharText2)
                        Pt2 = Val(game.Data.StringListObj(CharstuffListID).GetData(0, CharText, 6))

                        ' The tinted block spans delta: 174 normally, 143 with politics.
                        Call IO_AddTemporaryPic(y, x, delta, 31, "shadow/random/whiteblock3.png", Coli, 0)
                        ' Column 6 picks a 32-pixel tile in the icon strip. Example: 3 takes
                        ' source x 96 to 127.
                        Call IO_AddEventPic(New Rectangle(Pt2 * 32, 0, 32, 32), y + 4, x + 4, 24, 24, PicNr, "", -1, "", -1, 0)

                        Call IO_AddText(CharText, y + 32, x + 9, 350, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                        ' The signs sit 140 from the label, or 110 with politics.
                        Call IO_AddText(CardText, y + 140 - ExtraLong, x + 3, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        Ccol = CharText.ToUpper & vbCrLf & Ccol
                        Call IO_AddEventPic(y - 5, x - 8, delta, 32, -1, Ccol, -1)
                        ' Each profile sits 35 below the previous one. After the fourth, x returns
                        ' to the top and y jumps to 634, or 664 with politics.
                        x += 35
                        If counter = 4 Then
                            x = InitX + 140
                            y = InitY + 619
                            If IsPolitics = True Then
                                y += 30
                            End If
                        End If

                    End If
                End If

            Next

            ' Regime opinion lines start at 831, 405 and stack 35 apart. Any patronage rows follow
            ' them.
            y = InitY + 813 + 3
            x = InitX + 385

            Dim seRegimeOpinionCounter As Integer = 0
            Dim LineCharID As Integer
            Dim CultureID As Integer
            Dim Pt3 As Integer
            Dim Pt4 As Integer
            Dim se_regimeOpinionValue As Integer

            ' Stat bonuses are indexed by leader column and Skill bonuses by Skill ID. A data
            ' value outside 0 to 99 or 0 to 999 respectively throws IndexOutOfRangeException.
            Dim OppositionTotalColNr(0 To 99) As Integer
            Dim OppositionTotalRowNr(0 To 999) As Integer

            ' Every regime line of this leader is shown. Its bonuses also feed the Skill table
            ' below through the two total arrays.
            For cte As Integer = 0 To game.Data.StringListObj(SERegimeLinesID).Length
                LineCharID = Val(game.Data.StringListObj(SERegimeLinesID).Data(cte, 0))
                If LineCharID = CharID Then
                    Cent = Val(game.Data.StringListObj(SERegimeLinesID).Data(cte, 1))
                    CultureID = -1
                    ' Without politics CultureID stays -1, which skips the culture subtitle
                    ' below.
                    If game.EventRelatedObj.Helper_PolticsEnabled() = True Then CultureID = Val(game.Data.StringListObj(SERegimeLinesID).Data(cte, 2))


                    Dim BonusList5_ID As Integer
                    Dim BonusList6_ID As Integer
                    Dim BonusList7_ID As Integer

                    ' The first letter is raised and the rest stays as stored.
                    CardText3 = game.Data.StringListObj(SERegimeIdeologyID).GetData(0, Cent, 1)
                    CardText3 = Left(CardText3, 1).ToUpper & Mid(CardText3, 2)

                    CardText4 = ""
                    If CultureID > 0 Then
                        ' Reads column 0 of the culture row whose column 9 equals CultureID. A
                        ' result of 0 leaves the small subtitle empty.
                        BonusList5_ID = Val(game.Data.StringListObj(MastercultureListID).GetData(9, CultureID, 0))
                        If BonusList5_ID > 0 Then
                            ' Column 7 of the law row starts the subtitle, and column 12 of the
                            ' profile row follows after a comma.
                            CardText2 = game.Data.StringListObj(Master_CivLaws_listID).GetData(0, BonusList5_ID, 7)
                            CardText4 = CardText2
                            BonusList6_ID = Val(game.Data.StringListObj(MastercultureListID).GetData(9, CultureID, 1))
                            CardText2 = game.Data.StringListObj(mastercivprofileListID).GetData(0, BonusList6_ID, 12)

                            BonusList7_ID = Val(game.Data.StringListObj(mastercivprofileListID).GetData(0, BonusList6_ID, 2)) 'roman value

                            CardText4 = CardText4 & ", " & CardText2

                            ' The roman numeral is appended only for values above 0.
                            If BonusList7_ID > 0 Then
                                CardText4 = CardText4 & " " & game.HandyFunctionsObj.GetRomanNumerical(BonusList7_ID)
                            End If
                        End If
                    End If

                    ' The counter rises before any bonus is read. Every line of this leader
                    ' therefore adds a frame piece, even one with no bonus rows.
                    seRegimeOpinionCounter += 1
                    CardText = ""
                    CardText2 = ""
                    ' All favorable-profile rows of this ideology are scanned. Each matching row
                    ' adds one tooltip line.
                    For rpt As Integer = 0 To game.Data.StringListObj(SERegimeFavorableProfilesID).Length
                        Pt2 = Val(game.Data.StringListObj(SERegimeFavorableProfilesID).Data(rpt, 0))
                        If Pt2 = Cent Then
                            CardText5 = ""
                            Pt3 = Val(game.Data.StringListObj(SERegimeFavorableProfilesID).Data(rpt, 1))
                            Pt4 = Val(game.Data.StringListObj(SERegimeFavorableProfilesID).Data(rpt, 2))
                            se_regimeOpinionValue = Val(game.Data.StringListObj(SERegimeFavorableProfilesID).Data(rpt, 3))

                            ' Type 1 rows add to a stat column (35 to 39, named as in the stat
                            ' block), and type 2 rows add to a Skill ID. Every opinion line of
                            ' this leader adds to the same totals.
                            If Pt3 = 1 Then
                                ' OppositionTotalColNr is later averaged into the bonus of every
                                ' Skill linked to that stat column. OppositionTotalRowNr is added
                                ' to one Skill in full.
                                OppositionTotalColNr(Pt4) += se_regimeOpinionValue

                                If Pt4 = 35 Then CardText5 = "Strength"
                                If Pt4 = 36 Then CardText5 = "War"
                                If Pt4 = 37 Then CardText5 = "Charisma"
                                If Pt4 = 38 Then CardText5 = "Intelligence"
                                If Pt4 = 39 Then CardText5 = "Willpower"
                                CardText5 = CardText5 & " "
                                ' Positive values get a plus sign, negative ones already carry a
                                ' minus, and 0 shows bare. Example: target 36 with value 5 reads
                                ' "War +5".
                                If se_regimeOpinionValue > 0 Then CardText5 = CardText5 & "+"
                                CardText5 = CardText5 & se_regimeOpinionValue.ToString
                            ElseIf Pt3 = 2 Then
                                OppositionTotalRowNr(Pt4) += se_regimeOpinionValue
                                ' Skill bonuses take their name from column 1 of the Skill
                                ' definitions.
                                CardText5 = game.Data.StringListObj(CharStatsListID).GetData(0, Pt4, 1)
                                CardText5 = CardText5 & " "
                                If se_regimeOpinionValue > 0 Then CardText5 = CardText5 & "+"
                                CardText5 = CardText5 & se_regimeOpinionValue.ToString

                            End If
                            If CardText5.Length > 0 Then CardText = CardText & vbCrLf & CardText5
                        End If
                    Next

                    ' The first opinion row uses the frame already in the base picture. From
                    ' the second on a row piece is added, and from the third on a side piece
                    ' as well.
                    If seRegimeOpinionCounter > 1 Then
                        Call IO_AddTemporaryPic(y - 3, x, 302, 35, "shadow/interface/charpopup4.png", Color.White, 0)
                    End If
                    If seRegimeOpinionCounter > 2 Then
                        Call IO_AddTemporaryPic(y - 23, x, 20, 35, "shadow/interface/charpopup3.png", Color.White, 0)
                    End If

                    ' With a subtitle the ideology name moves up to make room for the second
                    ' line.
                    If CardText4.Length > 0 Then
                        Call IO_AddText(CardText3, y + 5, x - 3, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        Call IO_AddText(CardText4, y + 5, x + 17, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    Else
                        Call IO_AddText(CardText3, y + 5, x + 3, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                    ' The tooltip is the ideology description followed by one line per stat or
                    ' Skill bonus.
                    CardText2 = game.Data.StringListObj(SERegimeIdeologyID).GetData(0, Cent, 2)

                    Call IO_AddEventPic(y, x + 3, 250, 30, -1, CardText2 & CardText, -1)
                    ' The next opinion line moves 35 down.
                    x += 35

                End If

            Next

            Dim seRegimeCharEffectsCounter As Integer = 0
            ' Faction-membership bonuses, indexed by Skill ID. A target outside 0 to 999 falls
            ' outside this array.
            Dim CharEffectsColNr(0 To 999) As Integer

            For cte As Integer = 0 To game.Data.StringListObj(seFactionMembershipMembersListID).Length
                LineCharID = Val(game.Data.StringListObj(seFactionMembershipMembersListID).Data(cte, 0))
                ' Membership rows are matched on the leader's regime ID, not on CharID. Every
                ' leader of one regime therefore receives the same bonuses from this list.
                If LineCharID = CharfurtherregimeID Then
                    ' Column 1 is the group whose type 3 rows are summed into CharEffectsColNr.
                    Cent = Val(game.Data.StringListObj(seFactionMembershipMembersListID).Data(cte, 1))


                    seRegimeCharEffectsCounter += 1
                    CardText = ""
                    CardText2 = ""
                    For rpt As Integer = 0 To game.Data.StringListObj(seFactionMembershipBonusListID).Length
                        Pt2 = Val(game.Data.StringListObj(seFactionMembershipBonusListID).Data(rpt, 0))
                        If Pt2 = Cent Then
                            CardText5 = ""
                            Pt3 = Val(game.Data.StringListObj(seFactionMembershipBonusListID).Data(rpt, 1))
                            Pt4 = Val(game.Data.StringListObj(seFactionMembershipBonusListID).Data(rpt, 3))

                            ' Only type 3 rows with a positive target and a positive value
                            ' count. Negative membership bonuses are ignored.
                            If Pt3 = 3 And Pt4 > 0 Then
                                se_regimeOpinionValue = Val(game.Data.StringListObj(seFactionMembershipBonusListID).Data(rpt, 4))
                                If se_regimeOpinionValue > 0 Then
                                    ' Values add up across groups, so two memberships that grant
                                    ' the same Skill sum their values.
                                    CharEffectsColNr(Pt4) += se_regimeOpinionValue
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            Dim PatronCredits As Integer
            Dim PatronCare As Integer
            Dim PatronText As String
            ' Patronage rows are read only with politics, and only rows whose column 0 is this
            ' leader.
            If Helper_PolticsEnabled() = True Then
                For rpt As Integer = 0 To game.Data.StringListObj(PoliticsListID).Length
                    LineCharID = Val(game.Data.StringListObj(PoliticsListID).Data(rpt, 0))
                    If LineCharID = CharID Then
                        Cent = Val(game.Data.StringListObj(PoliticsListID).Data(rpt, 1))
                        PatronCredits = Val(game.Data.StringListObj(PoliticsListID).Data(rpt, 2))
                        PatronCare = Val(game.Data.StringListObj(PoliticsListID).Data(rpt, 3))

                        ' Patronage rows appear only when credits plus care points are above
                        ' 0.
                        If PatronCredits + PatronCare > 0 Then
                            ' Column 1 is the other leader, named through GetLeaderName.
                            PatronText = "Patronage: " & GetLeaderName(Cent, False)
                            CardText = PatronText
                            ' Example: 30 credits and 20 care points show "50 Patronage Points",
                            ' with a tooltip that gives both parts.
                            CardText2 = (PatronCredits + PatronCare).ToString & " Patronage Points"
                            CardText3 = ""
                            ' Patronage shares the opinion counter, so its rows continue the
                            ' same stacked frame after the regime lines.
                            seRegimeOpinionCounter += 1
                            CardText4 = "PATRONAGE" & vbCrLf & "Patronage consists of " & PatronCredits.ToString & " Credits and " & PatronCare.ToString & " Care Points given."
                            If seRegimeOpinionCounter > 1 Then
                                Call IO_AddTemporaryPic(y - 3, x, 302, 35, "shadow/interface/charpopup4.png", Color.White, 0)
                            End If
                            If seRegimeOpinionCounter > 2 Then
                                Call IO_AddTemporaryPic(y - 23, x, 20, 35, "shadow/interface/charpopup3.png", Color.White, 0)
                            End If
                            ' Patronage rows use the two-line layout of an opinion line with a
                            ' subtitle: the name first, and the points below in the small font.
                            Call IO_AddText(CardText, y + 5, x - 3, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            Call IO_AddText(CardText2, y + 5, x + 17, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            Call IO_AddEventPic(y, x + 3, 250, 30, -1, CardText4 & CardText3, -1)
                            x += 35

                        End If
                    End If
                Next
            End If
            ' "None" appears only when neither regime lines nor patronage produced a row.
            If seRegimeOpinionCounter < 1 Then
                CardText = "None"
                Call IO_AddText(CardText, y + 5, x + 3, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                x += 20
            End If

            ' The Skill table starts at 35, 400. Entries are placed by the pairing rule at the end
            ' of the drawing loop.
            y = InitY + 20
            x = InitX + 380

            Dim k As Integer
            Dim m As Integer
            Dim SkillCounter As Integer = 0

            Dim Vozer As SimpleList = New SimpleList

            ' EffectsListsRows(0) is never created. Only families 1 to 3 get a list, so the family
            ' number indexes it directly.
            Dim EffectsListsRows As SimpleList() = New SimpleList(3) {}
            Dim TypeToBaseValue(3) As Integer
            Dim SkillID As Integer
            Dim SkillLevel As Integer
            Dim SkillUsage As Integer
            Dim FamilyNr As Integer
            Dim ListPos As Integer

            For k = 1 To 3
                ' Columns 31 to 33 hold the highest Skill level of families 1 to 3. Index 0 of
                ' the array stays 0.
                TypeToBaseValue(k) = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 30 + k)) 'highest skill level per skill family

                EffectsListsRows(k) = New SimpleList
                ' Every Skill definition is checked for each family. A Skill lands in the list of
                ' the family named in its column 12.
                For m = 0 To game.Data.StringListObj(CharStatsListID).Length
                    SkillID = Val(game.Data.StringListObj(CharStatsListID).Data(m, 0))
                    ' Family membership lives in column 12. A stats list narrower than that
                    ' leaves all three family lists empty.
                    If game.Data.StringListObj(CharStatsListID).Width >= 12 Then
                        FamilyNr = Val(game.Data.StringListObj(CharStatsListID).Data(m, 12))
                        If FamilyNr = k Then
                            EffectsListsRows(k).Add(SkillID, 0, FamilyNr, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next

            Next

            Dim VozerCharRowID As Integer
            SkillID = -1
            SkillLevel = 0
            ' VozerCharRowID points at the last family-1 entry already used. It starts at -1
            ' so the first one taken is index 0.
            VozerCharRowID = -1

            ' Builds the display order so that each family-2 Skill is followed by the family-3
            ' Skill at the same index. Once family 3 runs out, the next unused family-1 Skill
            ' takes that slot. This pairs families on one row.
            For k = 0 To EffectsListsRows(2).Counter
                ' Example: family-2 Skills A, B, C, family-3 Skill D and family-1 Skills E, F give
                ' the order A D B E C F.
                Vozer.Add(EffectsListsRows(2).Id(k), EffectsListsRows(2).Weight(k), EffectsListsRows(2).Data1(k), 0, 0, 0, 0, True, False)
                If k <= EffectsListsRows(3).Counter Then
                    Vozer.Add(EffectsListsRows(3).Id(k), EffectsListsRows(3).Weight(k), EffectsListsRows(3).Data1(k), 0, 0, 0, 0, True, False)
                Else
                    VozerCharRowID += 1
                    If VozerCharRowID <= EffectsListsRows(1).Counter Then
                        Vozer.Add(EffectsListsRows(1).Id(VozerCharRowID), EffectsListsRows(1).Weight(VozerCharRowID), EffectsListsRows(1).Data1(VozerCharRowID), 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            'add the skills the leader actually has
            For k = 0 To game.Data.StringListObj(CharfeatlistID).Length
                LineCharID = Val(game.Data.StringListObj(CharfeatlistID).Data(k, 0))
                ' Only this leader's Skills count, and only those with an ID above 0 and a level
                ' or usage above 0.
                If LineCharID = CharID Then
                    SkillID = Val(game.Data.StringListObj(CharfeatlistID).Data(k, 1))
                    SkillLevel = Val(game.Data.StringListObj(CharfeatlistID).Data(k, 2))
                    SkillUsage = Val(game.Data.StringListObj(CharfeatlistID).Data(k, 4))
                    If SkillID > 0 AndAlso (SkillLevel > 0 Or SkillUsage > 0) Then
                        ' A Skill the leader owns outside the family lists is appended
                        ' together with the next unused family-1 entry, which keeps the
                        ' two-per-row pairing.
                        ListPos = Vozer.FindNr(SkillID, -1, -1, -1, -1, -1)
                        If ListPos = -1 Then
                            Vozer.Add(SkillID, SkillLevel, 0, 0, 0, 0, 0, True, False)
                            VozerCharRowID += 1
                            If VozerCharRowID <= EffectsListsRows(1).Counter Then
                                Vozer.Add(EffectsListsRows(1).Id(VozerCharRowID), EffectsListsRows(1).Weight(VozerCharRowID), EffectsListsRows(1).Data1(VozerCharRowID), 0, 0, 0, 0, True, False)
                            End If
                        Else
                            ' A Skill already in the order only has its weight set to the level.
                            ' Its position stays.
                            Vozer.Weight(ListPos) = SkillLevel
                        End If
                    End If
                End If
            Next

            'add the skills that get a bonus
            For k = 0 To 99
                ' Only IDs 0 to 99 are scanned here, even though both bonus arrays reach 999.
                ' A bonus on a higher Skill ID adds no row of its own.
                If CharEffectsColNr(k) + OppositionTotalRowNr(k) > 0 Then
                    ListPos = Vozer.FindNr(k, -1, -1, -1, -1, -1)
                    If ListPos = -1 Then
                        ' A Skill with a positive bonus but no entry yet is appended with family
                        ' 0.
                        Vozer.Add(k, 0, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            ' Appends every family-1 entry not used yet. The loop ends once VozerCharRowID
            ' passes Counter.
            Do While VozerCharRowID <= EffectsListsRows(1).Counter
                VozerCharRowID += 1
                If VozerCharRowID <= EffectsListsRows(1).Counter Then
                    Vozer.Add(EffectsListsRows(1).Id(VozerCharRowID), EffectsListsRows(1).Weight(VozerCharRowID), EffectsListsRows(1).Data1(VozerCharRowID), 0, 0, 0, 0, True, False)
                End If
            Loop

            Dim FamilyShown(3) As Boolean
            ' Family 0 is marked as already shown, so Skills outside a family never get the
            ' bold family-highest number.
            FamilyShown(0) = True
            Dim HighestInFamily As Integer
            Dim SkillBase As Integer
            Dim Stat1 As Integer
            Dim Stat2 As Integer
            Dim Stat3 As Integer
            Dim SkillDesc As String
            Dim SkillUsedIn As String
            Dim BonusTotal As Integer
            Dim BonusText As String
            Dim StatCount As Integer
            Dim StatSum As Integer
            Dim StatNr As Integer
            Dim StatCol As Integer
            Dim StatValue As Integer
            Dim StatName As String
            Dim RollTotal As Integer

            ' Each entry of the built order is checked, and each one that qualifies is drawn as
            ' one Skill.
            For k = 0 To Vozer.Counter
                SkillID = Vozer.Id(k)
                ' Level and usage are read again from the feat list by leader and Skill.
                ' Family entries carry no level of their own.
                SkillLevel = Val(game.Data.StringListObj(CharfeatlistID).GetData2(0, CharID, 1, SkillID, 2))
                SkillUsage = Val(game.Data.StringListObj(CharfeatlistID).GetData2(0, CharID, 1, SkillID, 4))
                ' A row is shown when the leader has the Skill, it belongs to a family (Data1
                ' > 0), it was used recently, or it carries a positive bonus. Leader-owned
                ' Skills were added with Data1 = 0.
                If SkillLevel >= 1 Or Vozer.Data1(k) > 0 Or SkillUsage > 0 Or CharEffectsColNr(SkillID) + OppositionTotalRowNr(SkillID) > 0 Then
                    SkillCounter += 1
                    FamilyNr = Vozer.Data1(k)
                    HighestInFamily = SkillLevel
                    SkillBase = SkillLevel
                    ' HighestInFamily is only ever raised. Family 0 has no base value, because
                    ' TypeToBaseValue(0) is never filled.
                    If FamilyNr > 0 AndAlso TypeToBaseValue(FamilyNr) > HighestInFamily Then
                        HighestInFamily = TypeToBaseValue(FamilyNr)
                    End If
                    ' The Skill definition supplies the name, up to three linked leader stat
                    ' columns, the description and where the Skill is used.
                    CharText = game.Data.StringListObj(CharStatsListID).GetData(0, SkillID, 1)
                    Stat1 = Val(game.Data.StringListObj(CharStatsListID).GetData(0, SkillID, 2))
                    Stat2 = Val(game.Data.StringListObj(CharStatsListID).GetData(0, SkillID, 3))
                    Stat3 = Val(game.Data.StringListObj(CharStatsListID).GetData(0, SkillID, 4))
                    SkillDesc = game.Data.StringListObj(CharStatsListID).GetData(0, SkillID, 10)
                    SkillUsedIn = game.Data.StringListObj(CharStatsListID).GetData(0, SkillID, 11)
                    CharText = Left(CharText, 1).ToUpper & Mid(CharText, 2)
                    ' From the 7th skill on, one background strip is added for each pair of
                    ' skills, placed at the first skill of the pair.
                    If SkillCounter > 6 And SkillCounter Mod 2 > 0 Then
                        Call IO_AddTemporaryPic(y - 20, x - 2, 793, 21, "shadow/interface/charpopup2.png", Color.White, 0)
                    End If
                    ' The side piece is drawn only on odd skill counts and only once the skill
                    ' rows past the sixth outnumber the extra opinion rows. Example: the 9th
                    ' skill with 3 opinion rows gives Ceiling(3 / 2) = 2 >= 1 + 1, so it is
                    ' drawn.
                    If SkillCounter Mod 2 > 0 And CInt(Ceiling(Max(0, SkillCounter - 6) / 2)) >= 1 + Max(0, seRegimeOpinionCounter - 2) Then
                        Call IO_AddTemporaryPic(y - 20 + 793, x - 2, 19, 21, "shadow/interface/charpopup3.png", Color.White, 0)
                    End If
                    ' An asterisk marks a Skill with recent usage points. The tooltip below
                    ' gives the exact amount.
                    If SkillUsage > 0 Then
                        CharText = CharText & "*"
                    End If
                    ' The family stripe colours match the rating bars above: family 1 uses the
                    ' Interpersonal yellow, family 2 the Technical green and family 3 the
                    ' Command cyan.
                    If Vozer.Data1(k) = 1 Then
                        Call IO_AddTemporaryPic(y - 1, x - 2, 364, 17, "shadow/random/whiteblock3.png", Color.FromArgb(100, 255, 255, 0), 0)
                    End If
                    If Vozer.Data1(k) = 2 Then
                        Call IO_AddTemporaryPic(y - 1, x - 2, 364, 17, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 255, 0), 0)
                    End If
                    If Vozer.Data1(k) = 3 Then
                        Call IO_AddTemporaryPic(y - 1, x - 2, 364, 17, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 255, 255), 0)
                    End If
                    ' Within one Skill the parts run along y: name at +5, level at +175, stat name
                    ' at +210, bonus at +284 and roll total at +329.
                    Call IO_AddText(CharText, y + 5, x - 3, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Call IO_AddEventPic(y + 5, x - 3, 215, 21, -1, CharText.ToUpper & vbCrLf & SkillDesc & vbCrLf & vbCrLf & "Used in: " & SkillUsedIn & vbCrLf & vbCrLf & "Recent skill usage: " & SkillUsage.ToString & " usage points.", -1)
                    ' Only the first listed Skill whose level equals the family's stored
                    ' highest is printed bold. Later ties print normally.
                    If Not FamilyShown(FamilyNr) And TypeToBaseValue(FamilyNr) = SkillLevel And SkillLevel > 0 Then
                        Call IO_AddText(SkillLevel.ToString, y + 173, x - 11, 250, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        FamilyShown(FamilyNr) = True
                    Else
                        Call IO_AddText(SkillLevel.ToString, y + 175, x - 3, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                    Call IO_AddEventPic(y + 170, x - 3, 45, 21, -1, "Skill Level is the base value for a Skill Roll", -1)
                    BonusTotal = 0
                    BonusText = ""
                    StatCount = 4
                    StatSum = 0
                    StatNr = 0
                    If Stat1 > 0 Then StatCount -= 1
                    If Stat2 > 0 Then StatCount -= 1
                    If Stat3 > 0 Then StatCount -= 1
                    ' The three linked stat columns are handled alike. A column value of 0 means
                    ' that slot has no stat.
                    For StatPos As Integer = 1 To 3
                        StatCol = 0
                        If StatPos = 1 Then StatCol = Stat1
                        If StatPos = 2 Then StatCol = Stat2
                        If StatPos = 3 Then StatCol = Stat3
                        If StatCol > 0 Then
                            StatName = "Misc"
                            ' The stat value comes from the leader's own row, at the linked column
                            ' number.
                            StatValue = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, StatCol))
                            If SkillBase < 20 Then
                                ' Below Skill level 20 each stat counts only in proportion to
                                ' the level. Example: stat 50 at level 7 gives 350 / 20 =
                                ' 17.5. Integer assignment under Option Strict Off rounds half
                                ' to even, so the result is 18.
                                StatValue = StatValue * SkillBase / 20
                            End If
                            StatSum += StatValue
                            StatNr += 1
                            ' Columns 35 to 39 are the stat columns shown on this tab. Any
                            ' other linked column keeps the name "Misc".
                            If StatCol = 35 Then StatName = "Strength"
                            If StatCol = 36 Then StatName = "War"
                            If StatCol = 37 Then StatName = "Charisma"
                            If StatCol = 38 Then StatName = "Intelligence"
                            If StatCol = 39 Then StatName = "Willpower"
                            If BonusText.Length > 0 Then BonusText = BonusText & "/"
                            ' Type 1 regime-opinion bonuses for this stat column are summed here
                            ' and averaged after the loop.
                            BonusTotal += OppositionTotalColNr(StatCol)
                        End If
                    Next
                    ' The stat bonus is the mean of the one to three linked stats, rounded the
                    ' same way. Example: (45 + 30) / 2 = 37.5 becomes 38.
                    If StatNr > 0 Then StatSum = StatSum / StatNr
                    ' Regime-opinion stat bonuses are averaged over the same stats and scaled
                    ' by the same level / 20 factor as the stats themselves.
                    If StatNr > 0 Then BonusTotal = BonusTotal / StatNr
                    If SkillBase < 20 Then
                        BonusTotal = BonusTotal * SkillBase / 20
                    End If
                    ' Example: a stat bonus of 18 from Intelligence gives "+18 for Intelligence
                    ' Stat Bonus ".
                    BonusText = BonusText & "+" & StatSum.ToString & " for " & StatName & " Stat Bonus "
                    If FamilyNr > 0 AndAlso TypeToBaseValue(FamilyNr) > 0 Then
                        ' The family bonus is half the gap up to the family's highest Skill,
                        ' rounded up, and never negative. Example: highest 15 and this Skill 8
                        ' give Ceiling(7 / 2) = 4. A Skill at or above the highest gets 0.
                        BonusText = BonusText & "+" & CInt(Ceiling(Max(0, TypeToBaseValue(FamilyNr) - SkillBase) / 2)).ToString & " for highest Skill in Skill Family"
                    End If
                    ' The stat name is cut to three letters for the table, such as "Int" for
                    ' Intelligence or "Mis" for Misc.
                    Call IO_AddText(Left(StatName, 3), y + 210, x - 3, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    CardText = "The Bonus is: " & BonusText & "." & vbCrLf & vbCrLf & "-Stats (Cha,Wis,Int) give their full value as a bonus to Skill rolls if the Skill is at level 20 or higher. " & vbCrLf & "Otherwise only a percentage of the Stat is given as bonus." & vbCrLf & vbCrLf & "-If Skill is in a Skill Family the difference between the highest Skill and the current Skill, divided by 2 is given as a bonus."
                    Call IO_AddEventPic(y + 210, x - 3, 61, 21, -1, CardText, -1)
                    ' Skill-specific bonuses from regime opinions and faction membership are
                    ' added after the level scaling, so they always count in full.
                    BonusTotal += OppositionTotalRowNr(SkillID)
                    BonusTotal += CharEffectsColNr(SkillID)
                    CardText2 = "+" & BonusTotal.ToString
                    ' Zero or negative totals are shown as "-", while RollTotal still adds the
                    ' actual value.
                    If BonusTotal < 1 Then
                        CardText2 = "-"
                    End If
                    Call IO_AddText(CardText2, y + 284, x - 3, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    CardText = "Some Leader Feats (or Regime Feats) can give additionel bonuses to Skill rolls. "
                    Call IO_AddEventPic(y + 284, x - 3, 45, 21, -1, CardText, -1)
                    ' Example: level 8 + stat bonus 18 + feat bonus 3 + family bonus 4 = 33.
                    ' The tooltip below presents this as the value added to 1d100.
                    RollTotal = SkillLevel + StatSum + BonusTotal
                    If FamilyNr > 0 AndAlso TypeToBaseValue(FamilyNr) > 0 Then
                        RollTotal += CInt(Ceiling(Max(0, TypeToBaseValue(FamilyNr) - SkillBase) / 2))
                    End If
                    ' The roll total is bold and set 8 apart in x from the plain values, like the
                    ' bold family-highest level.
                    Call IO_AddText(RollTotal.ToString, y + 329, x - 11, 250, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                    CardText = "Result of a Skill roll will be this value + 1d100."
                    Call IO_AddEventPic(y + 329, x - 3, 35, 21, -1, CardText, -1)
                    ' Two skills share one x row. The odd-numbered one sets y and moves it 410
                    ' on, and the even one advances x by 21 and resets y for the next pair.
                    If (SkillCounter + 2) Mod 2 = 0 Then
                        x += 21
                        y = InitY + 20
                    Else
                        y += 410
                    End If
                End If
            Next

            ' After the list, x moves on one more row unless the count is even and above 6. An
            ' odd count leaves a half-filled row that must be closed.
            If (SkillCounter + 2) Mod 2 = 0 And SkillCounter > 6 Then
            Else
                x += 21
                y = InitY + 20
            End If
            ' The block that follows never starts above x = 460, however few skills were
            ' listed.
            If x < 460 Then
                x = 460
            End If

            ' Experience and the debug values form a column starting at y 40, at least 465 down.
            y = InitY + 25
            x += 5

            CharText = "Experience:"
            ' Experience shown is inherited seniority xp plus total xp. The delta compares
            ' that sum with the stored previous value.
            Dim SenXp As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 18)) 'xpseniorinherit
            ' Example: 120 inherited plus 380 total shows 500.
            SenXp += CInt(Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 17))) 'xpTotal
            CardText2 = SenXp.ToString

            Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText(CardText2, y + 130, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ' Column 3 of the compose list holds the earlier experience value. Above 0, it drives
            ' the delta.
            Suitablecolnr = Val(game.Data.StringListObj(CharcomposelistID).GetData(0, CharID, 3))
            If Suitablecolnr > 0 Then
                ' The delta starts 10 further per digit of the shown number. Example: 500 has
                ' three digits, so it starts at y + 180.
                Call Helper_AddDeltaTextAndGraphic(y + 150 + 10 * SenXp.ToString.Length, x + 5, SenXp - Suitablecolnr, "", False)
            End If

            ' Raw debug values are shown only with super admin rights and politics enabled.
            If game.SuperAdminRights = True AndAlso Helper_PolticsEnabled() = True Then
                ' The politics list is resolved again for the debug values coupReady and
                ' restraint.
                PoliticsLibID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
                x += 20
                CharText = "ID:"
                ' wealth is reused for each debug value in turn. The first one is simply CharID.
                Dim wealth As Integer = CharID
                CardText2 = wealth.ToString
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + 130, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                x += 20
                CharText = "CoupReady:"
                wealth = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, CharID, 1, "coupReady", 2))
                CardText2 = wealth.ToString
                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + 130, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                x += 20
                CharText = "Wealth:"
                wealth = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 40))
                CardText2 = wealth.ToString

                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + 130, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                x += 20
                CharText = "SSP:"
                wealth = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 86))
                CardText2 = wealth.ToString

                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + 130, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                x += 20
                CharText = "SSrank Delta:"
                wealth = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 85))
                CardText2 = wealth.ToString

                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + 130, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                x += 20
                CharText = "Restraint:"
                wealth = Val(game.Data.StringListObj(PoliticsLibID).GetData2(0, CharID, 1, "restraint", 2))
                CardText2 = wealth.ToString

                Call IO_AddText(CharText, y, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(CardText2, y + 130, x, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If

            ' The faction box sits at 828, 139 and is 278 by 50.
            x = InitX + 119
            y = InitY + 813

            ' Column 13 holds the faction ID. The ranking loop checks the same column before
            ' adding vote entries.
            Dim TargetFactionID As Integer = Val(game.Data.StringListObj(LeaderlistID).GetData(0, CharID, 13))
            Dim FullFactionname As String = ""
            Dim FullFactiontitle As String = ""
            Dim OtherFactionCapitaBuilding As Integer
            Dim FactionLeaderCharID As Integer
            Dim OtherFactionRed As Integer
            Dim OtherFactionGreen As Integer
            Dim OtherFactionBlue As Integer
            Dim FactionDynastyPowerRating As Integer
            ' A faction whose column 7 (red) is below 0 is shown as unaligned.
            If TargetFactionID > 0 And Int(Val(game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 7))) > -1 Then
                OtherFactionCapitaBuilding = Val(game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 5))
                FactionLeaderCharID = Val(game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 6))
                OtherFactionRed = Val(game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 7))
                OtherFactionGreen = Val(game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 8))
                OtherFactionBlue = Val(game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 9))

                FactionDynastyPowerRating = 0
                ' Column 16 is read only when the list is at least that wide. Otherwise the rating
                ' stays 0.
                If game.Data.StringListObj(FactionleaderlistID).Width >= 16 Then
                    FactionDynastyPowerRating = Val(game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 16))
                End If

                CardText3 = game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 4)
                CardText4 = game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 10)
                ' The box is tinted with the faction's colour columns 7 to 9 at alpha 190.
                Call IO_AddTemporaryPic(y + 1, x + 1, 278, 50, "shadow/random/whiteblock3.png", Color.FromArgb(190, OtherFactionRed, OtherFactionGreen, OtherFactionBlue), 0)

                FullFactionname = CardText3
                ' ChrW(9812) is the Unicode white chess king. It marks factions with a dynasty
                ' power rating above 0.
                If FactionDynastyPowerRating > 0 Then FullFactionname = ChrW(9812) & " " & FullFactionname

                ' The title combines two choices: leader or member, with "Dynasty" added when the
                ' rating is above 0.
                If FactionLeaderCharID = CharID Then
                    If FactionDynastyPowerRating > 0 Then
                        FullFactiontitle = "Dynasty Leader"
                    Else
                        FullFactiontitle = "Faction Leader"
                    End If
                Else
                    If FactionDynastyPowerRating > 0 Then
                        FullFactiontitle = "Dynasty Member"
                    Else
                        FullFactiontitle = "Member"
                    End If

                End If

            Else
                ' Unaligned leaders get a grey box of the same size and alpha.
                Call IO_AddTemporaryPic(y + 1, x + 1, 278, 50, "shadow/random/whiteblock3.png", Color.FromArgb(190, 128, 128, 128), 0)

                FullFactionname = "Leader is unaligned"
            End If

            ' The unaligned case has no title, so a single centred line is drawn lower down.
            If FullFactionname.Length > 1 And FullFactiontitle.Length > 1 Then
                Call IO_AddTextCenter(FullFactionname, y, x + 6, 280, IO_ColNr.White, IO_FontNr.Digital)
                Call IO_AddTextCenter(FullFactiontitle.ToUpper, y, x + 26, 280, IO_ColNr.White, IO_FontNr.Digital)
            ElseIf FullFactionname.Length > 1 Then
                Call IO_AddTextCenter(FullFactionname, y, x + 16, 280, IO_ColNr.White, IO_FontNr.Digital)
            End If

            ' This test uses only the faction ID. A faction shown as unaligned because of a
            ' negative colour value still gets its profile tooltip.
            If TargetFactionID > 0 Then
                CardText2 = ""

                ' Every profile rating of the faction becomes one tooltip line, using the same
                ' signs as the profile block.
                For k = 0 To game.Data.StringListObj(FactiondreamerlistID).Length
                    If Val(game.Data.StringListObj(FactiondreamerlistID).Data(k, 0)) = TargetFactionID Then
                        CardText3 = game.Data.StringListObj(FactiondreamerlistID).Data(k, 1)
                        CardText3 = Left(CardText3, 1).ToUpper & Mid(CardText3, 2)

                        Pt = Val(game.Data.StringListObj(FactiondreamerlistID).Data(k, 2))
                        ' Ratings use the same 1 to 6 scale as the profile relations. Other
                        ' values add nothing to the tooltip.
                        If Pt = 1 Then CardText2 = CardText2 + CardText3 + " ---" & vbCrLf
                        If Pt = 2 Then CardText2 = CardText2 + CardText3 + " --" & vbCrLf
                        If Pt = 3 Then CardText2 = CardText2 + CardText3 + " -" & vbCrLf
                        If Pt = 4 Then CardText2 = CardText2 + CardText3 + " +" & vbCrLf
                        If Pt = 5 Then CardText2 = CardText2 + CardText3 + " ++" & vbCrLf
                        If Pt = 6 Then CardText2 = CardText2 + CardText3 + " +++" & vbCrLf

                    End If
                Next
                CardText3 = game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 4)
                CardText4 = game.Data.StringListObj(FactionleaderlistID).GetData(0, TargetFactionID, 10)

                ' The tooltip heading joins column 4 and, in brackets, column 10 of the faction
                ' row.
                CardText5 = CardText3 & " (" & CardText4 & ")"


                Dim wishOpposition As Integer
                If Helper_PolticsEnabled() = True Then
                    CardText5 = CardText5 & vbCrLf & CardText2 & "Click for detailed info"
                    ' With politics the box links to event 1761. The hidden values tell it which
                    ' leader, faction and source event are meant.
                    wishOpposition = CheckGetEventByLib("SE_Present", 1761, 0, 0)
                    ' These hidden values go with the click to the event set for this picture.
                    Call IO_AddHidden("FACTIONCHARID", CharID)
                    Call IO_AddHidden("FACTIONID", TargetFactionID)
                    Call IO_AddHidden("FROMEVENTNR", 531)

                    Call IO_AddEventPic(y, x, 280, 52, -1, CardText5, wishOpposition)

                Else
                    CardText5 = CardText5 & vbCrLf & CardText2
                    Call IO_AddEventPic(y, x, 280, 52, -1, CardText5, -1)
                End If
            Else
                ' Without a faction ID, the box gets a general tooltip about membership.
                CardText5 = "FACTION MEMBERSHIP" & vbCrLf & _
                      "Leaders can be members of one of your Factions." & vbCrLf & _
                      "IF not they are considered 'unaligned'."

                Call IO_AddEventPic(y, x, 280, 52, -1, CardText5, -1)
            End If

            '----------------
        End If


        'top buttons
        y = 15 'next portrait position
        x = 20
        InitY = y
        InitX = x
        EventPictureNr = CheckGetEventByLib("SE_Present", 531, 0, 0)

        ' Second pass of the tab strip. Only the active tab is drawn, with the highlight
        ' image, after all page content has been added.
        For run As Integer = 0 To 1
            Dim y0 As Integer = y + 20
            Dim x0 As Integer = x + 12
            For pn As Integer = 1 To 4
                If pn = 1 Then ButText = "Stats"
                If pn = 2 Then ButText = "History"
                If pn = 3 Then ButText = "Compare"
                If pn = 4 Then ButText = "Skill Log"

                Dim MouseOverCode As String = "mouseover"
                If run = 1 And pn = Tab Then
                    Call IO_AddTemporaryPic(y0, x0, 168, 35, "shadow/random/pagetabhigh3.png", Color.White, 0, MouseOverCode, EventPictureNr, "TAB", pn)
                    Call IO_AddTextCenter(ButText, y0 + 5, x0 + 5, 140, IO_ColNr.Black, IO_FontNr.Regular)
                ElseIf run = 0 And Not (pn = Tab) Then

                End If
                y0 += 148
            Next
        Next

        ' The exit button is added last on every tab except 99.
        wish = CheckGetEventByLib("SE_Present", 107, 0, 0)
        ' EXIT passes key CHOICE with 0 and uses event 107 of SE_Present, while Call passes the
        ' leader ID.
        Call IO_AddButton("EXIT", 960, 55, 140, "CHOICE", 0, 0, "Abort", wish, 0)

    End Sub

End Class
