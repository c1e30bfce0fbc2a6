' Shows the result of the combat held in game.TempCombat and supplies the text, colours and unit
' pictures its display uses. The main constructor sets up the window: it resolves string-list
' slots, copies flags from game.EditObj, resets paging and animation state, and then calls
' dostuff. GetUnitDescription and GetUnitColor turn one unit's retreat, break and AP fields into a
' status label and a tint. GetCombatDescription builds the headline from the combat type and end
' state. DrawIndividual draws one individual's sprite into a box, scaled or centred, optionally
' mirrored and tinted. HandleToolTip hit-tests sub-parts first and then mouse regions.
Partial Public Class CombatResultWindowClass2
    Inherits WindowClass

    Dim okid As Integer
    Dim tbacknr, typeid, oktextid, detailid, noteid, note2id, cloudid, Pic1Id, TAid As Integer

    ''' <summary>
    ''' Set once in the constructor: 1 when game.EditObj.CombatTextual is True, otherwise 0.
    ''' </summary>
    Dim showdetail As Integer

    ''' <summary>
    ''' Both timestamps start at Now when the main constructor runs.
    ''' </summary>
    Dim lasttime As Date
    Dim lastAnimTime As Date

    Dim FromMessage As Integer

    Dim ForwardKey As Boolean

    Dim LastDrawAfterEnd As Boolean


    Dim Hn As Integer

    Dim resolveId As Integer
    Dim StartRdn(1), StartEntr(1), StartMor(1), StartXp(1) As Integer

    Dim useWidth, useHeight As Integer
    ''' <summary>
    ''' Always 1 after the main constructor. DrawIndividual passes it to BitmapStore.GetBitmap for
    ''' symbol sprites, and it picks the 4 px rather than the 2 px nudge for small symbols.
    ''' </summary>
    Dim useZoom As Integer

    Dim crm(1, 1, 1, 1) As Integer
    Dim crmSet As Boolean

    Dim attPage, maxAttPage As Integer
    Dim defPage, maxDefPage As Integer

    ''' <summary>
    ''' The slot fields are string-list indices resolved once in the main constructor.
    ''' DrawIndividual reads rows of game.Data.StringListObj(slotCulture).
    ''' </summary>
    Dim slotCulture As Integer
    Dim slotChar As Integer
    Dim slotCharSkill As Integer
    Dim slotSkillType As Integer
    Dim slotUnitFeats As Integer

    Dim tabid(1, 999) As Integer

    Dim tabup(1) As Integer
    Dim tabdown(1) As Integer

    Dim zoom1id As Integer
    Dim zoom0id As Integer

    Dim playBattle As Boolean

    Dim mesId As Integer
    Dim roundId As Integer
    Dim playId As Integer

    Dim crmSetOnRound As Integer

    ''' <summary>
    ''' Created empty in the main constructor, so it is never Nothing after that constructor has
    ''' run.
    ''' </summary>
    Dim animList As SimpleList
    Dim bufferBitmap As Bitmap

    Dim batRepButId As Integer

    ''' <summary>
    ''' Creates a 1x1 window and does none of the field setup of the other constructor, so the slot
    ''' fields, animList, useZoom and the timestamps keep their default values.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, thn As Integer)
        MyBase.New(tGame, 1, 1, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

    End Sub

    Public Sub New(ByRef tGame As GameClass, tUseWidth As Integer, tUseHeight As Integer)
        MyBase.New(tGame, tUseWidth, tUseHeight, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        ' Each slot is the index returned by GetStringListByID for the ID that CheckStringlistID
        ' resolves from "SE_Data" and a fixed number.
        slotCulture = tGame.HandyFunctionsObj.GetStringListByID(tGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        slotUnitFeats = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 402, 0, 0))
        slotChar = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        slotCharSkill = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        slotSkillType = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 203, 0, 0))

        ' FromMessage is copied here at construction, so later changes to EditObj.FromMessage are
        ' not seen by this window.
        FromMessage = tGame.EditObj.FromMessage
        lasttime = Now
        lastAnimTime = Now
        useWidth = tUseWidth
        useHeight = tUseHeight

        game.EditObj.DoCardSlot = -1

        If game.EditObj.CombatTextual = True Then
            showdetail = 1
        Else
            showdetail = 0
        End If
        animList = New SimpleList
        attPage = 0
        maxAttPage = 0
        defPage = 0
        maxDefPage = 0
        crmSet = False


        useZoom = 1


        ' Called only after every field above has been assigned, so dostuff sees the resolved
        ' slots, the reset page counters and the new animList.
        dostuff(False)
    End Sub


    ''' <summary>
    ''' The base handler runs first. Sub-parts take priority over mouse regions, and the first match
    ''' ends the search. The bounds tests use strict inequalities, so a point exactly on an edge
    ''' does not count as a hit.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        MyBase.HandleToolTip(x, y)

        Dim b As Integer

        If SubPartCounter > -1 Then
            For b = 0 To SubPartCounter
                If x > SubPartX(b) And x < SubPartX(b) + SubPartW(b) AndAlso
                        y > SubPartY(b) And y < SubPartY(b) + SubPartH(b) Then
                    ' The point is converted to sub-part-local coordinates before asking for a
                    ' description.
                    SubPartList(b).DescriptInfo(x - SubPartX(b), y - SubPartY(b))
                    ' A sub-part with an empty description does not end the search, so later
                    ' sub-parts and then the mouse regions can still supply the tip.
                    If SubPartList(b).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(b).Descript
                        Exit Sub
                    End If
                End If
            Next b
        End If
        ' If MouseCounter is -1 this loop runs zero times. A hit on a region always ends the
        ' search, even when its title and text are empty.
        For b = 0 To MouseCounter
            If x > MouseRect(b).X And x < MouseRect(b).X + MouseRect(b).Width AndAlso
                    y > MouseRect(b).Y And y < MouseRect(b).Y + MouseRect(b).Height Then

                ' The button flag is set only for regions with positive MouseData, but the title
                ' and text are copied in every case.
                If MouseData(b) > 0 Then
                    game.EditObj.TipButton = True
                End If
                game.EditObj.TipTitle = MouseTitle(b)
                game.EditObj.TipText = MouseText(b)
                Exit Sub
            End If
        Next b
    End Sub


    ''' <summary>
    ''' Branches are tested in order and the first match wins. For example, URetreat 1 with mode 1
    ''' and URetreated 0 gives "RETREATING", or "OVERRUN" once the battle has ended and the unit has
    ''' under 1 absolute power point. The same unit with URetreated 1 gives "RETREATED".
    ''' </summary>
    Public Function GetUnitDescription(unr As Integer) As String
        Dim unslot As Integer
        Dim retstring As String

        unslot = game.TempCombat.FindUSlot(unr)

        If game.TempCombat.UList(unslot).URetreat > 0 And
                game.TempCombat.UList(unslot).URetreatMode = 1 And
                game.TempCombat.UList(unslot).URetreated < 1 Then
            If game.TempCombat.BattleEnded > 0 And
                    game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True) < 1 Then
                retstring = "OVERRUN"
            Else
                retstring = "RETREATING"
            End If
        ElseIf game.TempCombat.UList(unslot).URetreat > 0 And
                game.TempCombat.UList(unslot).URetreatMode = 1 Then
            retstring = "RETREATED"
        ElseIf game.TempCombat.UList(unslot).URetreat > 0 And
                game.TempCombat.UList(unslot).URetreatMode >= 2 And
                game.TempCombat.UList(unslot).URetreatMode < 5 Then
            retstring = "OUT OF AP"
        ElseIf game.TempCombat.UList(unslot).UBreaks = False And
          game.TempCombat.UList(unslot).URetreat > 0 And
          game.TempCombat.UList(unslot).URetreatMode = 5 Then
            retstring = "PANICKED"

        ElseIf game.TempCombat.UList(unslot).UBreaks = True Then
            retstring = "BROKEN"
        ElseIf game.TempCombat.UList(unslot).UBreaks = True And
            game.TempCombat.UList(unslot).URetreatMode = 5 Then
            retstring = "BROKEN"
        ElseIf game.TempCombat.UList(unslot).URetreatMode = 0 And
            game.TempCombat.BattleEnded > 0 And
            game.TempCombat.UList(unslot).URetreated > 0 And
            (game.TempCombat.CombatType = 3 And
            game.TempCombat.UList(unslot).Uattacker = 1) Then
            retstring = "OUT OF AP"
        ElseIf game.TempCombat.UList(unslot).URetreatMode = 0 And
            game.TempCombat.BattleEnded > 0 And
            game.TempCombat.UList(unslot).URetreated > 0 Then
            ' Types 5 and 13, and type-3 defenders, read "HOLDING". Every other combat type reads
            ' "SURRENDERED".
            If game.TempCombat.CombatType = 5 Or
                    game.TempCombat.CombatType = 13 Then
                retstring = "HOLDING"
            ElseIf game.TempCombat.CombatType = 3 And
                    game.TempCombat.UList(unslot).Uattacker = 0 Then
                retstring = "HOLDING"
            Else
                retstring = "SURRENDERED"
            End If
        Else
            ' Str puts a leading space before a positive number and Trim removes it. Mid-battle
            ' the AP spent is subtracted: a lowest AP of 20 with 7 spent gives "13AP". After the
            ' battle it shows the lowest AP unchanged.
            If game.TempCombat.BattleEnded > 0 Then
                retstring = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(unslot).UNr, False))) + "AP"
            Else
                retstring = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(unslot).UNr, False) - game.TempCombat.UList(unslot).UApSpend)) + "AP"
            End If
            ' Non-attackers overwrite the AP text, so an AP figure is only ever shown for
            ' attackers.
            If game.TempCombat.UList(unslot).Uattacker < 1 Then
                retstring = "HOLDING"
            End If
        End If

        Return retstring
    End Function


    ''' <summary>
    ''' The default is white. Broken units and unbroken units in retreat mode 5 get a pink tint
    ''' (255,215,215). Units retreating in modes up to 4 get light grey. After the battle, attackers
    ''' are dimmed to (100,100,100) and defenders stay white.
    ''' </summary>
    Public Function GetUnitColor(unr As Integer) As System.Drawing.Color
        Dim unslot As Integer
        Dim returnCol As System.Drawing.Color
        unslot = game.TempCombat.FindUSlot(unr)

        returnCol = Color.FromArgb(255, 255, 255, 255)
        If game.TempCombat.UList(unslot).UBreaks = True Then
            returnCol = Color.FromArgb(255, 255, 215, 215)
        ElseIf game.TempCombat.UList(unslot).URetreat > 0 And
    game.TempCombat.UList(unslot).URetreatMode = 1 Then
            returnCol = Color.FromArgb(255, 215, 215, 215)
        ElseIf game.TempCombat.UList(unslot).URetreat > 0 And
            game.TempCombat.UList(unslot).URetreatMode <= 2 Then
            returnCol = Color.FromArgb(255, 215, 215, 215)
        ElseIf game.TempCombat.UList(unslot).URetreat > 0 And
            game.TempCombat.UList(unslot).URetreatMode > 2 And
            game.TempCombat.UList(unslot).URetreatMode < 5 Then
            returnCol = Color.FromArgb(255, 215, 215, 215)
        ElseIf game.TempCombat.UList(unslot).UBreaks = False And
    game.TempCombat.UList(unslot).URetreat > 0 And
        game.TempCombat.UList(unslot).URetreatMode = 5 Then
            returnCol = Color.FromArgb(255, 255, 215, 215)
        ElseIf game.TempCombat.BattleEnded > 0 Then
            If game.TempCombat.UList(unslot).Uattacker < 1 Then
                returnCol = Color.FromArgb(255, 255, 255, 255)
            Else
                returnCol = Color.FromArgb(255, 100, 100, 100)
            End If
        Else
            returnCol = Color.FromArgb(255, 255, 255, 255)
        End If

        Return returnCol
    End Function

    Public Function GetCombatDescription() As String
        Dim havePlayers, g As Integer
        Dim returnString As String

        havePlayers = 0
        For g = 0 To game.TempCombat.UCounter
            If game.TempCombat.UList(g).Uattacker = 1 Then
                If havePlayers = 0 Then
                    havePlayers = 1
                End If
                If game.TempCombat.UList(g).URetreat = 0 And
                        game.TempCombat.UList(g).UDead = 0 Then
                    havePlayers = 2
                End If
            End If
        Next g

        ' The title comes from CombatType and the status from BattleEnded. At 0 the current round
        ' goes on a second line. For example, type 1 with BattleEnded 2 gives "DEFENDER HELD".
        ' Types 1, 2, 9 and 10 share the battle wording, and only they tell values 1, 2 and 3
        ' apart.
        If game.TempCombat.CombatType = 11 Then
            If game.TempCombat.BattleEnded = 0 Then
                returnString = "AMBUSH ONGOING" + vbNewLine + "ROUND " + game.TempCombat.CombatRound.ToString
            ElseIf game.TempCombat.BattleEnded = 1 Then
                returnString = "AMBUSH ENDED"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                returnString = "AMBUSH ENDED"
            ElseIf game.TempCombat.BattleEnded = 3 Then
                returnString = "AMBUSH ENDED"
            End If
        ElseIf game.TempCombat.CombatType = 1 Or
                        game.TempCombat.CombatType = 2 Or
                    game.TempCombat.CombatType = 10 Or
                    game.TempCombat.CombatType = 9 Then
            If game.TempCombat.BattleEnded = 0 Then
                returnString = "BATTLE ONGOING" + vbNewLine + "ROUND " + game.TempCombat.CombatRound.ToString
            ElseIf game.TempCombat.BattleEnded = 1 Then
                returnString = "ATTACKER WON"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                returnString = "DEFENDER HELD"
            ElseIf game.TempCombat.BattleEnded = 3 Then
                returnString = "STANDOFF"
            End If
        ElseIf game.TempCombat.CombatType = 3 Or
            game.TempCombat.CombatType = 4 Then
            If game.TempCombat.BattleEnded = 0 Then
                returnString = "ARTILLERY BOMBARDMENT" + vbNewLine + "ROUND " + game.TempCombat.CombatRound.ToString
            ElseIf game.TempCombat.BattleEnded = 1 Then
                returnString = "END OF BOMBARDMENT"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                returnString = "END OF BOMBARDMENT"
            ElseIf game.TempCombat.BattleEnded = 3 Then
                returnString = "END OF BOMBARDMENT"
            End If
        ElseIf game.TempCombat.CombatType = 5 Or
            game.TempCombat.CombatType = 6 Then
            If game.TempCombat.BattleEnded = 0 Then
                returnString = "AIRSTRIKE" + vbNewLine + "ROUND " + game.TempCombat.CombatRound.ToString
            ElseIf game.TempCombat.BattleEnded = 1 Then
                returnString = "END OF AIRSTRIKE"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                returnString = "END OF AIRSTRIKE"
            ElseIf game.TempCombat.BattleEnded = 3 Then
                returnString = "END OF AIRSTRIKE"
            End If
        ElseIf game.TempCombat.CombatType = 13 Then
            If game.TempCombat.BattleEnded = 0 Then
                returnString = "AIRRECON" + vbNewLine + "ROUND " + game.TempCombat.CombatRound.ToString
            ElseIf game.TempCombat.BattleEnded = 1 Then
                returnString = "END OF AIRRECON"
            ElseIf game.TempCombat.BattleEnded = 2 Then
                returnString = "END OF AIRRECON"
            ElseIf game.TempCombat.BattleEnded = 3 Then
                returnString = "END OF AIRRECON"
            End If
        End If

        Return returnString
    End Function
    ''' <summary>
    ''' Returns silently if the individual is not in TempCombat. The picture source depends on the
    ''' unit type: for SFTypeVar(89) &lt; 1 and SFTypeVar(82) &gt; 0 it is a composed 76x76 sideways
    ''' sprite; for SFTypeVar(89) &lt; 1 otherwise it is a plain symbol from BitmapStore; for
    ''' SFTypeVar(89) &gt;= 1 it is a custom graphic from CustomBitmapObj.
    ''' </summary>
    Public Sub DrawIndividual(g As Graphics, tx As Integer, ty As Integer, iid As Integer, tw As Integer, th As Integer, useColMod As Boolean, colMod As Color, mirror As Boolean)
        Dim b As Integer
        Dim c As Boolean
        Dim a As Integer
        Dim un As Integer
        Dim useRegime As Integer
        Dim bitmapId As Integer
        Dim tBitmap As Bitmap

        useRegime = -1


        b = game.TempCombat.FindISlot(iid)
        If b < 0 Then Exit Sub
        Dim sfn As Integer
        Dim pid As Integer
        Dim ptv0 As Integer
        Dim sftn As Integer
        sfn = game.TempCombat.IList(b).ISFNr
        pid = game.Data.SFObj(sfn).People
        ptv0 = game.Data.PeopleObj(pid).tv0
        sftn = game.Data.SFObj(sfn).Type
        un = game.TempCombat.IList(b).IUnr


        ' The regime follows the attacker flag and is passed only to the custom-graphic path. It
        ' stays -1 only if IAttacker is neither 1 nor below 1.
        If game.TempCombat.IList(b).IAttacker = 1 Then
            useRegime = game.TempCombat.AttackerRegime
        End If
        If game.TempCombat.IList(b).IAttacker < 1 Then
            useRegime = game.TempCombat.DefenderRegime
        End If

        If game.Data.SFTypeObj(sftn).SFTypeVar(89) < 1 Then
            If game.Data.SFTypeObj(sftn).SFTypeVar(82) > 0 Then
                ' rsem shifts the sideways sprite 4 px up inside the 76x76 canvas.
                Dim rsem As Integer = -4
                tBitmap = New Bitmap(76, 76, Imaging.PixelFormat.Format32bppPArgb)
                Dim tGraphic As Graphics = Graphics.FromImage(tBitmap)
                Dim tBitmap2 As Bitmap
                tGraphic.Clear(Color.Transparent)
                Dim sRectangle As Rectangle
                Dim dRectangle As Rectangle

                If game.Data.SFTypeObj(sftn).artCode(0) = 1 Then
                    tBitmap2 = BitmapStore.GetBitmap(game.Data.SFTypeObj(sftn).SidewaysSpriteID, 0)
                    sRectangle = New Rectangle(0, 0, 76, 76)
                    dRectangle = New Rectangle(0, rsem, 76, 76)
                    ' The artCode bytes are scaled to 0..1 colour factors, so 255 becomes 1.0 and
                    ' 0 becomes 0.0.
                    DrawMod.DrawSimplePart2ColouredNew(tGraphic, tBitmap2, sRectangle, dRectangle,
                                                   CSng(game.Data.SFTypeObj(sftn).artCode(1) / 255),
                                                   CSng(game.Data.SFTypeObj(sftn).artCode(2) / 255),
                                                   CSng(game.Data.SFTypeObj(sftn).artCode(3) / 255), 1)
                Else
                    tBitmap2 = BitmapStore.GetBitmap(game.Data.SFTypeObj(sftn).SidewaysSpriteID, 0)
                    DrawMod.DrawSimple(tGraphic, tBitmap2, 0, rsem)
                End If
                If game.Data.SFTypeObj(sftn).artCode(5) = 1 Then
                    tBitmap2 = BitmapStore.GetBitmap(game.Data.SFTypeObj(sftn).SymbolColBigSprite2ID, 0)
                    dRectangle = New Rectangle(0, 0, 76, 76)
                    sRectangle = New Rectangle(0, rsem, 76, 76)
                    ' The rectangles are passed in swapped roles: the (0,0) rectangle is the
                    ' source and the rsem rectangle is the destination. As a result the overlay
                    ' also lands 4 px up, aligned with the sprite, and artCode(9) supplies its
                    ' alpha.
                    DrawMod.DrawSimplePart2ColouredNew(tGraphic, tBitmap2, dRectangle, sRectangle,
                                                       CSng(game.Data.SFTypeObj(sftn).artCode(6) / 255),
                                                       CSng(game.Data.SFTypeObj(sftn).artCode(7) / 255),
                                                       CSng(game.Data.SFTypeObj(sftn).artCode(8) / 255),
                                                       CSng(game.Data.SFTypeObj(sftn).artCode(9) / 255))

                End If
                tGraphic.Dispose()
                tGraphic = Nothing

            Else
                bitmapId = game.Data.SFTypeObj(sftn).SymbolSpriteID
                tBitmap = BitmapStore.GetBitmap(bitmapId, useZoom)
            End If
        Else
            If game.Data.HistoricalUnitObj(game.Data.UnitObj(un).Historical).GiveHisVarValue(11) > 0 Then
                c = True
            Else
                c = False
            End If

            ' a is column 1 of the culture string list at row ptv0. The custom graphic also
            ' receives c, regime, unit number and ImageAge.
            a = CInt(game.Data.StringListObj(slotCulture).GetData(0, ptv0, 1))
            Dim ImageAge As Integer = 0
            ' ImageAge is read from column 6 only when the numeric value of Designer is at least
            ' 199, and stays 0 otherwise.
            If CInt(Val(game.Data.Designer)) >= 199 Then
                ImageAge = CInt(game.Data.StringListObj(slotCulture).GetData(0, ptv0, 6))
            End If

            tBitmap = game.CustomBitmapObj.DrawSFTypeGraphic(sftn, c, a, useRegime, game.TempCombat.IList(b).IUnr, ImageAge)
        End If

        If tBitmap IsNot Nothing Then

            Dim addx, addy As Integer
            Dim drawWid, drawHei As Integer

            addx = 0
            addy = 0
            drawWid = tw
            drawHei = th

            Dim picWid, picHei As Integer
            picWid = tBitmap.Width
            picHei = tBitmap.Height

            Dim zoomer As Single

            ' The picture is only shrunk, never enlarged. The tighter ratio sets the scale, and
            ' the other axis is centred. For example, 152x76 into 76x76 gives ratios 2 and 1, so
            ' zoomer is 0.5, b is 38, addy is 19 and drawHei is 38. b is reused here as a scratch
            ' pixel count.
            If picWid > drawWid Or picHei > drawHei Then
                If picWid / drawWid > picHei / drawHei Then
                    zoomer = drawWid / picWid
                    b = CInt(drawHei - picHei * zoomer)
                    addy += CInt(b / 2)
                    drawHei -= b
                Else
                    zoomer = drawHei / picHei
                    b = CInt(drawWid - picWid * zoomer)
                    addx += CInt(b / 2)
                    drawWid -= b
                End If
                ' With the scale applied after the translation, x maps to 2*(tx+addx)+drawWid-x,
                ' so the image flips within its own target rectangle. The caller's transform on g
                ' is replaced here and reset to identity afterwards.
                If mirror = True Then
                    Dim mx As System.Drawing.Drawing2D.Matrix = New System.Drawing.Drawing2D.Matrix
                    mx.Scale(-1, 1)
                    mx.Translate(-(2 * (tx + addx) + drawWid), 0)
                    g.Transform = mx
                End If
                If useColMod = True Then
                    DrawMod.DrawScaledColorized2(g, tBitmap, tx + addx, ty + addy, drawWid, drawHei, tBitmap.Width, tBitmap.Height, CSng(colMod.R / 255), CSng(colMod.G / 255), CSng(colMod.B / 255), CSng(colMod.A / 255))
                Else
                    DrawMod.DrawScaled(g, tBitmap, tx + addx, ty + addy, drawWid, drawHei, True)
                End If
                If mirror = True Then
                    g.ResetTransform()
                End If
            Else
                ' A picture that fits is drawn at native size and centred in the box. Symbol
                ' sprites get an extra 4 px offset at zoom 1 and 2 px otherwise.
                If game.Data.SFTypeObj(sftn).SFTypeVar(89) < 1 Then
                    If useZoom = 1 Then
                        tx += 4
                        ty += 4
                    Else
                        tx += 2
                        ty += 2
                    End If
                End If
                If mirror = True Then
                    Dim mx As System.Drawing.Drawing2D.Matrix = New System.Drawing.Drawing2D.Matrix
                    mx.Scale(-1, 1)
                    ' Since picWid equals tBitmap.Width, this reduces to 2*tx+drawWid, which
                    ' mirrors the centred picture about the centre of the box.
                    mx.Translate(-(2 * tx + tBitmap.Width + (drawWid - picWid)), 0)
                    g.Transform = mx
                End If
                If useColMod = True Then
                    ' Colour arguments are passed as offsets of -1 plus the channel fraction: R
                    ' 255 becomes 0 and R 0 becomes -1. Alpha stays a plain 0..1 fraction.
                    DrawMod.Draw(g, tBitmap, tx + addx + CInt((drawWid - picWid) / 2), ty + addy + CInt((drawHei - picHei) / 2), -1 + CSng(colMod.R / 255), -1 + CSng(colMod.G / 255), -1 + CSng(colMod.B / 255), CSng(colMod.A / 255))
                Else
                    DrawMod.DrawSimple(g, tBitmap, tx + addx + CInt((drawWid - picWid) / 2), ty + addy + CInt((drawHei - picHei) / 2))
                End If
                If mirror = True Then
                    g.ResetTransform()
                End If
            End If
        End If
        ' Only bitmaps created in this method are disposed, namely the composed sprite and the
        ' custom graphic. Bitmaps taken from BitmapStore on the symbol path are not disposed here.
        If (game.Data.SFTypeObj(sftn).SFTypeVar(89) >= 1 Or game.Data.SFTypeObj(sftn).SFTypeVar(82) > 0) AndAlso tBitmap IsNot Nothing Then
            tBitmap.Dispose()
        End If
    End Sub

End Class
