' Builds a full-screen cinematic as a series of rows appended to one string list, which is located
' through rule variable 971. Helper_AddCinematic multiplies the caller's id by ten and gives each
' row that id, so every row of one screen shares it. The method then picks a branch by typeOfGui:
' most branches write a 1920x1080 background row, then call the Helper_AddCinematic_Part_*
' routines for the top title bar, the bottom bar and either plain text or text with a leader
' portrait, and finish with a percussion sound row. Every row also carries a "0"/"1" graphics
' flag, worked out once at the start for the current turn's regime. Some branches add extra
' picture or card rows only when the named background image is not using the new graphics.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Branches are separate If blocks on distinct typeOfGui values, so at most one adds rows; 31
    ''' and 4001 also have branches, and any other value adds nothing. The setup still runs in every
    ''' case: the list widening, the regime flag copy and the lookups. CardSlots is dereferenced in
    ''' branches 4 and 4001, so those need a non-Nothing list. data1 and data2 are read only by
    ''' branches 5, 6 and 7.
    ''' </summary>
    Public Sub Helper_AddCinematic(id As Int32, title As String, texty As String, smallPictureName As String, hdPictureName As String, typeOfGui As Int32, Optional leaderId As Int32 = -1, Optional CardSlots As SimpleList = Nothing, Optional data1 As Int32 = -1, Optional data2 As Int32 = -1, Optional line1 As String = "", Optional line2 As String = "")
        'typeOfGui:
        ' 0 big title
        ' 1 title & pic
        ' 2 pic only
        ' 3 title, pic & desc
        ' 4 goody/badie
        ' 5 planet conditions
        ' 6 new technology   (906 Leaders x Technology
        ' 7 treaty
        ' 8 result
        ' 9 Merry-go-Land
        ' 10 Defection of Leader
        ' 11 Altered Records
        ' 12 leader line
        ' 13 Retirement of Leader
        ' 14 reserved - like 111
        ' 15 stealthships adapting new sensors
        ' 16 tech line (customize)
        ' 17 stealthship cloaking invented (3 pics)
        ' 18 Leader Death
        ' 19 Leader
        ' 20 great depression
        ' 21 show new SF TYPE (e.g. after starbase defense) - picture num1

        Dim CheckStringId44 As Integer = Me.CheckStringlistID("SE_IO", 158, 0, 0)

        ' Each working list is resolved in two steps: CheckStringlistID turns this name and a
        ' numeric key into a list ID, and GetStringListByID turns that ID into the index used with
        ' StringListObj.
        Const stringlistName As String = "SE_Data"
        ' StringListB0 is the output list; every row written below goes here. It is found directly
        ' from a rule variable rather than through stringlistName.
        Dim StringListB0 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))
        ' StringListB1 is keyed by leader id. Column 12 gives the index used in StringListB2, and
        ' the list is also passed to the portrait helper.
        Dim StringListB1 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 196, 0, 0))
        ' StringListB2 column 1 holds a picture name without extension, read by the race-local
        ' leader index from StringListB1.
        Dim StringListB2 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 204, 0, 0))
        ' StringListB3 row data1, columns 12 to 21, holds up to ten member ids for the formation
        ' icons in branch 5.
        Dim StringListB3 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 236, 0, 0))
        Dim StringListB4 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 190, 0, 0))
        ' StringListB5 column 3 maps a member id to an index into game.Data.SmallPicName.
        Dim StringListB5 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 237, 0, 0))
        Dim StringListB6 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 225, 0, 0))
        ' StringListB7 row data1, column 5, gives the SF type id drawn in branch 7.
        Dim StringListB7 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 228, 0, 0))
        Dim StringListB8 As Int32 = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 144, 0, 0))

        ' Grows the output list by one column per call, and only while it is narrower than 10. A
        ' list at width 9 reaches 10 here; a list at width 6 only reaches 7 on this call.
        If Me.game.Data.StringListObj(StringListB0).Width < 10 Then Me.game.Data.StringListObj(StringListB0).AddCol(Me.game.Data.StringListObj(StringListB0).Width, "New Col")


        ' game.Data.Turn doubles as the index into RegimeObj. On round 1, turn 2, the editor's
        ' graphics preference is copied onto that regime before the flag below is computed.
        If game.Data.Round = 1 And game.Data.Turn = 2 Then
            game.Data.RegimeObj(game.Data.Turn).newGfxVidcom = game.EditObj.prefsNewGfxVidcom
        End If
        ' The flag is computed once, for the current regime, with an empty picture name. It goes
        ' unchanged into every row. The per-image checks further down pass a picture name and -1
        ' instead.
        Dim newGfxVidcom As String = "0"
        If Me.game.HandyFunctionsObj.useNewGfxVidcom("", game.Data.Turn) = True Then newGfxVidcom = "1"


        ' Scaling gives each call a block of ten ids. For example, id 7 becomes 70, and branch 8
        ' then uses 70 to 73. firstId keeps 70 for the drum check and the card drop-zone rows,
        ' which stay on the first id.
        id = id * 10
        Dim firstId As Int32 = id
        Dim curId, leaderIdInRace As Int32
        Dim picWithoutExtension As String
        ' A length under 3 counts as no picture, so an empty string qualifies. The leader's row in
        ' StringListB1 gives an index, and that index picks the picture name from StringListB2.
        If leaderId > 0 And smallPictureName.Length < 3 Then ' no pic set
            leaderIdInRace = Val(Me.game.Data.StringListObj(StringListB1).GetData(0, leaderId, 12))
            picWithoutExtension = Me.game.Data.StringListObj(StringListB2).GetData(0, leaderIdInRace, 1)
            smallPictureName = picWithoutExtension
        End If

        Dim CheckLeaderRace1 As Int32
        ' This value comes from the current regime's id with argument 8. It goes to the portrait
        ' helper for types 10, 13, 19 and 21. Type 18 and the leader portraits in branches 5, 6
        ' and 7 pass -1 instead.
        CheckLeaderRace1 = Me.Helper_GetCharacterId(game.Data.RegimeObj(game.Data.Turn).id, 8, 0, 0, -1)

        'REPLACE Terms
        title = Me.Helper_Lookup(title)
        ' The body text is always passed through Helper_Lookup. The picture name below is looked
        ' up only when it contains "<", using a binary (case-sensitive) search.
        texty = Me.Helper_Lookup(texty)
        If InStr(hdPictureName, "<", CompareMethod.Binary) > 0 Then hdPictureName = Me.Helper_Lookup(hdPictureName)


        Dim actualItemID, imageLocationDropZoneId, columnx, rowY, TotalCounter44 As Integer
        Dim memberId, smallPicId, picCount As Int32

        ' Positions are in a frame whose origin is the top-left of a centered 1024x768 area. xCalc
        ' is the screen's left edge in that frame and yCalc its top edge. On a 1920x1080 screen,
        ' xCalc = -448 and yCalc = -156. The Double result is rounded on assignment to Int32.
        Dim xCalc As Int32 = ((game.ScreenWidth - 1024) / 2) * -1
        Dim yCalc As Int32 = ((game.ScreenHeight - 768) / 2) * -1

        ' xCalc2 is the screen's right edge in the same frame; for a 1920-wide screen it is 1024 +
        ' 448 = 1472. It is passed to the title bar helper as its x value.
        Dim xCalc2 As Int32 = 1024 + ((game.ScreenWidth - 1024) / 2)

        Dim xCalc3, yCalc3, TextHeight As Int32

        ' Type 20 has a fixed background and plain text. It ends with a fixed nuke sound instead
        ' of a random percussion file.
        If typeOfGui = 20 Then
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/117.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)

            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/nuke.wav", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        ' These five types share one layout: background, title bar, bottom bar, portrait text and
        ' percussion. Only the background choice and the title differ.
        If typeOfGui = 10 Or typeOfGui = 13 Or typeOfGui = 18 Or typeOfGui = 19 Or typeOfGui = 21 Then
            If typeOfGui = 18 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/101b.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ElseIf typeOfGui = 21 Then
                ' Type 21 uses the caller's picture, which may already have gone through
                ' Helper_Lookup above, as its full-screen background.
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Else
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/112.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            ' Types 10, 13, 18 and 19 replace the caller's title with fixed text. Type 21 keeps
            ' the title it was given.
            If typeOfGui = 10 Then title = "Defection of Leader"
            If typeOfGui = 13 Then title = "Retirement of Leader"
            If typeOfGui = 18 Then title = "Leader Death"
            If typeOfGui = 19 Then title = "Leader News"
            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            ' Only type 18 passes -1 as the last portrait argument. The other four types pass the
            ' character id found for the current regime.
            If typeOfGui = 18 Then

                Helper_AddCinematic_Part_TextWithPortrait(id, StringListB0, StringListB1, texty, leaderId, -1)
            Else
                Helper_AddCinematic_Part_TextWithPortrait(id, StringListB0, StringListB1, texty, leaderId, CheckLeaderRace1)

            End If

            ' The random number picks the file name "Perc N.OGG", so the same cinematic may play a
            ' different percussion file each time it is built.
            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

        End If
        If typeOfGui = 17 Then

            ' Type 17 writes a background only when a picture name was given. Otherwise the title
            ' and text rows are written with no background row.
            If Len(hdPictureName) > 0 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            Helper_AddCinematic_Part_TextWithPortrait(id, StringListB0, StringListB1, texty, leaderId, -1)

            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        ' Type 9 is the fixed-background variant: picture 105, plain text and percussion.
        If typeOfGui = 9 Then
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/105.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)

            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        ' Type 8 writes four frames with ids id, id+1, id+2 and id+3. Frames 1 and 3 use
        ' background 111a, and frames 2 and 4 use 111b. Each frame repeats the title, bottom bar
        ' and text rows.
        If typeOfGui = 8 Then
            For TotalCounter44 = 1 To 4
                If TotalCounter44 = 1 Or TotalCounter44 = 3 Then
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/111a.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/111b.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)
                Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)
                Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)


                ' The drum row is written only while id still equals firstId, which means only in
                ' the first frame.
                If id = firstId Then
                    curId = DrawMod.RandyNumber.Next(1, 8)
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/drums/Drum " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                ' A code-4 row with value 100 follows each of the first three frames, but not the
                ' fourth.
                If TotalCounter44 < 4 Then Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "", "4", 0.ToString, 0.ToString, 0.ToString, 0.ToString, "100", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                ' id is raised for the next frame and ends at firstId + 4. No later branch can
                ' match, so nothing else reads it.
                id += 1
            Next
        End If

        ' Type 7 places an extra picture over background 107 only when that background is not
        ' using the new graphics. data2 = 1 adds a fixed model image, and data2 = 2 adds a drawn
        ' SF type graphic. Any other data2 adds no extra picture.
        If typeOfGui = 7 Then

            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/107.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            If Not Me.game.HandyFunctionsObj.useNewGfxVidcom("107", -1) = True Then
                If data2 = 1 Then
                    rowY = 307
                    columnx = 550
                    ' For data2 = 1, data1 names the model file, which is placed in the 204x120
                    ' box at (550, 307).
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "3", "shadow/complex1/model/" & data1.ToString & ".png", "2", columnx.ToString, rowY.ToString, 204.ToString, 120.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                ElseIf data2 = 2 Then
                    rowY = 307

                    columnx = 560
                    ' The SF type graphic uses the box at (560, 307). Its type id comes from
                    ' StringListB7, row data1, column 5, and GetSFTypeByID turns that id into an
                    ' index for drawing.
                    Dim SFTypeStringListId As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 143, 0, 0))


                    Dim lastInvention As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistName, 306, 0, 0))

                    Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
                    ' A chain of lookups: the regime id selects a row in list 143, whose column 2
                    ' gives a row in list 306, whose column 1 gives the invention id.
                    Dim regimeRow As Integer = Val(game.Data.StringListObj(SFTypeStringListId).GetData(0, regimeId, 2))

                    Dim nowinventionId As Integer = Val(game.Data.StringListObj(lastInvention).GetData(0, regimeRow, 1))

                    Dim inventionId As Integer = nowinventionId
                    Dim sfTypeId As Integer = Val(game.Data.StringListObj(StringListB7).GetData(0, data1, 5))
                    Dim sfTypeIndex As Integer = Me.game.HandyFunctionsObj.GetSFTypeByID(sfTypeId)
                    ' The graphic is drawn only to learn its size. When no bitmap comes back, no
                    ' picture row is written.
                    Dim sfBitmap As System.Drawing.Bitmap = Me.game.CustomBitmapObj.DrawSFTypeGraphic(sfTypeIndex, False, 1, game.Data.Turn, -1, 0)

                    If IsNothing(sfBitmap) = False Then
                        ' The bitmap is centered in the 204x120 box. For a 150x80 bitmap, yCalc3 =
                        ' 20 and xCalc3 = 27, so it is placed at (587, 327). For odd differences
                        ' such as 53 / 2, CInt rounds half to even and gives 26.
                        yCalc3 = CInt((120 - sfBitmap.Height) / 2)
                        xCalc3 = CInt((204 - sfBitmap.Width) / 2)

                        TextHeight = sfBitmap.Height
                        ' The row stores the SF type id and the code "1000001", plus the measured
                        ' width and height, not the bitmap itself. That is why the bitmap can be
                        ' disposed right after.
                        Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "3", sfTypeId.ToString, "1000" & "001", (columnx + xCalc3).ToString, (rowY + yCalc3).ToString, sfBitmap.Width.ToString, sfBitmap.Height.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        sfBitmap.Dispose()
                    End If
                End If

            End If

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            ' The leader portrait text is used when a leader id is given. Otherwise plain text,
            ' positioned with xCalc, is used. Branches 5 and 6 make the same choice.
            If leaderId > 0 Then
                Helper_AddCinematic_Part_TextWithPortrait(id, StringListB0, StringListB1, texty, leaderId, -1)
            Else
                Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)
            End If
            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        'most valuabel tech
        If typeOfGui = 6 Then

            ' Type 6 puts picture data1 over background 106 when 106 is not using the new
            ' graphics. data1 must be positive.
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/106.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)
            If Not Me.game.HandyFunctionsObj.useNewGfxVidcom("106", -1) = True Then
                If data1 > 0 Then
                    rowY = 262
                    columnx = 293
                    ' data2 of 0 or 1 writes "1" in the second column, and any larger data2 writes
                    ' "3". Both rows use the literal position (292, 262) and a size of 357x157.
                    If data2 <= 1 Then
                        Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "1", "shadow/complex1/tech/" & data1.ToString & ".png", "2", 292.ToString, 262.ToString, 357.ToString, 157.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "3", "shadow/complex1/tech/" & data1.ToString & ".png", "2", 292.ToString, 262.ToString, 357.ToString, 157.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                End If
            End If


            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            If leaderId > 0 Then
                Helper_AddCinematic_Part_TextWithPortrait(id, StringListB0, StringListB1, texty, leaderId, -1)
            Else
                Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)
            End If
            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        ' Type 5 puts a formation picture over background 108 when data1 is positive and 108 is
        ' not using the new graphics. data2 of 1 or less places it at y 238 with "1"; a larger
        ' data2 places it at y 276 with "3" and adds the member icons.
        If typeOfGui = 5 Then
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/108.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)


            If Not Me.game.HandyFunctionsObj.useNewGfxVidcom("108", -1) = True Then
                If data1 > 0 Then
                    If data1 > 0 Then
                        If data2 <= 1 Then
                            rowY = 238
                            columnx = 579
                            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "1", "shadow/complex1/formation/" & data1.ToString & ".png", "2", columnx.ToString, rowY.ToString, 230.ToString, 136.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            rowY = 276
                            columnx = 579
                            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "3", "shadow/complex1/formation/" & data1.ToString & ".png", "2", columnx.ToString, rowY.ToString, 230.ToString, 136.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If
                    If data2 > 1 Then
                        rowY = 195
                        columnx = 576
                        picCount = 0
                        ' The icons are laid out four per row. They start at x 576, y 195, and
                        ' step 50 across and 33 down. Six members with pictures land at x 576,
                        ' 626, 676 and 726 on y 195, then at 576 and 626 on y 228. Members whose
                        ' id or picture id is not positive are skipped and take no slot.
                        For TotalCounter44 = 12 To 21


                            memberId = Val(Me.game.Data.StringListObj(StringListB3).GetData(0, data1, TotalCounter44))
                            If memberId > 0 Then

                                smallPicId = Val(Me.game.Data.StringListObj(StringListB5).GetData(0, memberId, 3))

                                If smallPicId > 0 Then
                                    picCount += 1

                                    ' The small picture path has every "shadow" replaced with
                                    ' "shadowBIG", and is drawn at 76x76.
                                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "3", game.Data.SmallPicName(smallPicId).Replace("shadow", "shadowBIG"), "2", columnx.ToString, rowY.ToString, 76.ToString, 76.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    columnx += 50
                                    If picCount >= 4 Then
                                        columnx = 576
                                        rowY += 33
                                        picCount = 0
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' The bottom bar, text and percussion rows follow the extra pictures, so they come
            ' after them in the list.
            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            If leaderId > 0 Then
                Helper_AddCinematic_Part_TextWithPortrait(id, StringListB0, StringListB1, texty, leaderId, -1)
            Else
                Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)
            End If
            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        'last info before invasion
        If typeOfGui = 31 Then

            ' Type 31 writes a background only when a picture name is given, then the title,
            ' bottom bar, plain text and percussion rows.
            If Len(hdPictureName) > 0 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)

            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        If typeOfGui = 4 Then

            ' Type 4 writes its background row with "3" and does not check the name, so an empty
            ' hdPictureName still produces a row.
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "3", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            If Not Me.game.HandyFunctionsObj.useNewGfxVidcom(hdPictureName, -1) = True Then
                ' With the original screen, the cards run left to right from (130, 218), 192
                ' apart. The loop runs from 0 to Counter inclusive, so it places Counter + 1
                ' cards. When Counter is below 3, the row is shifted right by 110 per missing
                ' step. For Counter = 1, the two cards land at x 350 and 542; for Counter = -1, no
                ' card is written.
                columnx = 130 'orginal event screen
                rowY = 218
                If CardSlots.Counter < 3 Then columnx += (3 - CardSlots.Counter) * 110

                For TotalCounter44 = 0 To CardSlots.Counter
                    ' Card rows carry eleven values: the card id, code "6", the position and the
                    ' flag.
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", CardSlots.Id(TotalCounter44).ToString, "6", columnx.ToString, rowY.ToString, "", "", "", "0", newGfxVidcom)
                    columnx += 192

                Next

            End If

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)

            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            ' With the new graphics, the card images are not placed. Instead, each of the first
            ' four slots gets an item id from 118 to 121, paired with its positive Data5 drop-zone
            ' value. Slots past the fourth are skipped because actualItemID passes 121. These rows
            ' use firstId.
            If Me.game.HandyFunctionsObj.useNewGfxVidcom(hdPictureName, -1) = True Then

                actualItemID = 129 - 12
                imageLocationDropZoneId = 0
                For TotalCounter44 = 0 To CardSlots.Counter
                    actualItemID += 1
                    If actualItemID <= 129 - 8 Then
                        imageLocationDropZoneId = CardSlots.Data5(TotalCounter44)
                        If imageLocationDropZoneId > 0 Then
                            Me.game.Data.StringListObj(StringListB0).AddRowWithData(firstId.ToString, "", "", actualItemID.ToString, "", "", "", "", imageLocationDropZoneId.ToString, "", newGfxVidcom)
                        End If
                    End If
                Next
                ' Item 129 receives the card count, Counter + 1. For example, Counter = 2 gives
                ' item rows 118 to 120, and item 129 gets the value 3. When Counter is -1, the
                ' count is 0 and the row is skipped.
                imageLocationDropZoneId = CardSlots.Counter + 1

                If imageLocationDropZoneId > 0 Then
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(firstId.ToString, "", "", 129.ToString, "", "", "", "", imageLocationDropZoneId.ToString, "", newGfxVidcom)
                End If
            End If


        End If


        If typeOfGui = 4001 Then

            ' Type 4001 repeats type 4 step for step, except that its card rows carry code "6001"
            ' instead of "6".
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "3", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            If Not Me.game.HandyFunctionsObj.useNewGfxVidcom(hdPictureName, -1) = True Then
                columnx = 130 'orginal event screen
                rowY = 218
                If CardSlots.Counter < 3 Then columnx += (3 - CardSlots.Counter) * 110

                For TotalCounter44 = 0 To CardSlots.Counter
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", CardSlots.Id(TotalCounter44).ToString, "6001", columnx.ToString, rowY.ToString, "", "", "", "0", newGfxVidcom)
                    columnx += 192

                Next

            End If

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)

            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            If Me.game.HandyFunctionsObj.useNewGfxVidcom(hdPictureName, -1) = True Then

                actualItemID = 129 - 12
                imageLocationDropZoneId = 0
                For TotalCounter44 = 0 To CardSlots.Counter
                    actualItemID += 1
                    If actualItemID <= 129 - 8 Then
                        imageLocationDropZoneId = CardSlots.Data5(TotalCounter44)
                        If imageLocationDropZoneId > 0 Then
                            Me.game.Data.StringListObj(StringListB0).AddRowWithData(firstId.ToString, "", "", actualItemID.ToString, "", "", "", "", imageLocationDropZoneId.ToString, "", newGfxVidcom)
                        End If
                    End If
                Next
                imageLocationDropZoneId = CardSlots.Counter + 1

                If imageLocationDropZoneId > 0 Then
                    Me.game.Data.StringListObj(StringListB0).AddRowWithData(firstId.ToString, "", "", 129.ToString, "", "", "", "", imageLocationDropZoneId.ToString, "", newGfxVidcom)
                End If
            End If


        End If

        'great threat planets
        If typeOfGui = 3 Or typeOfGui = 11 Or typeOfGui = 14 Or typeOfGui = 15 Then
            ' Type 3 uses the caller's picture, when one is given, as its background. Types 11, 14
            ' and 15 get fixed backgrounds (109, 113 and 114). All four then share the title,
            ' plain text and percussion rows.
            If Len(hdPictureName) > 0 And typeOfGui = 3 Then
                'if num 3 pic only
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            If typeOfGui = 11 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/109.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            If typeOfGui = 14 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/113.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If typeOfGui = 15 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "shadow/complex1/114.jpg", "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, title)

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 0)

            Helper_AddCinematic_Part_Text(id, StringListB0, xCalc, texty)

            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

        End If

        'leader line
        If typeOfGui = 12 Or typeOfGui = 16 Then

            ' Types 12 and 16 put fixed wording in the title bar. The caller's title instead goes
            ' into the single text row, along with texty. The bottom bar is drawn with 100 here,
            ' where every other branch passes 0.
            If Len(hdPictureName) > 0 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            If typeOfGui = 12 Then Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, "History of your People")
            If typeOfGui = 16 Then Helper_AddCinematic_Part_TopTitleBar(id, StringListB0, xCalc2, yCalc, "Customization")

            Helper_AddCinematic_Part_PaperBottomBar(id, StringListB0, xCalc, 100)

            ' This is a 1280x240 box centered horizontally, with its top 280 above the screen's
            ' bottom edge. On a 1920x1080 screen, x = -448 + 320 = -128 and y = 768 + 156 - 280 =
            ' 644, which leaves 40 pixels below the box.
            columnx = xCalc + CInt((game.ScreenWidth - 1280) / 2)
            rowY = 768 + CInt((game.ScreenHeight - 768) / 2) - 280

            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "", "7", columnx.ToString, rowY.ToString, 1280.ToString, 240.ToString, title, texty, newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            curId = DrawMod.RandyNumber.Next(1, 8)
            Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", "sound/percusion/Perc " & curId.ToString & ".OGG", "5", 0.ToString, 0.ToString, "", "", "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        'video pic text
        If typeOfGui = 2 Or typeOfGui = 0 Or typeOfGui = 1 Then
            ' Types 0, 1 and 2 write only the background, and only when a picture name is given.
            ' No title, text or sound row is added for them here.
            If Len(hdPictureName) > 0 Then
                Me.game.Data.StringListObj(StringListB0).AddRowWithData(id.ToString, "", hdPictureName, "1", 0.ToString, 0.ToString, 1920.ToString, 1080.ToString, "", "0", newGfxVidcom, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

        End If

    End Sub

End Class
