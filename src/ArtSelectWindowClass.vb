''' <summary>
''' Shows a popup listing the current side's units that can fire artillery at the target hex, or
''' make a direct attack there when RuleVar(419) is positive, and lets the player click their icons
''' to add or remove them in game.EditObj.TempUnitList. The constructor builds the candidate list
''' once with SetUnits, then draws with View. Each icon click toggles one unit and calls View again.
''' The OK button, Escape or Space return command 6 to go back. Tooltips check sub-parts first, then
''' the unit regions, which carry each unit's artillery makeup and average readiness.
''' </summary>
Public Class ArtSelectWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' cancelid holds the sub-part id of the OK button, and zero means none is on screen; View
    ''' removes it before adding a new one.
    ''' </summary>
    Dim okid, cancelid, oktextid, Pic1Id, TAid, His, Card, Unr As Integer
    Dim UL As UnitList
    Dim Air(99) As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 680, 380, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        SetUnits()
        View()
    End Sub
    ''' <summary>
    ''' Rebuilds UL from scratch by testing every unit from 0 to UnitCounter that belongs to the
    ''' side whose turn it is against the target hex's x and y.
    ''' </summary>
    Public Sub SetUnits()
        UL = New UnitList
        Dim su, mapx, mapy As Integer
        mapx = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                Dim c As Coordinate
                c = New Coordinate
                c.x = game.EditObj.TargetX
                c.y = game.EditObj.TargetY
                If game.HandyFunctionsObj.CanDoArtAttack(i, c, False) Then
                    ' A RuleVar(899) below 1 turns the percentage threshold off; otherwise a unit
                    ' must reach it, so with 50 a unit at 40 percent is left out.
                    If game.Data.RuleVar(899) < 1 Then
                        UL.add(i, -1, -1, -1)
                    Else
                        If game.HandyFunctionsObj.GetArtPercent(i, True) >= game.Data.RuleVar(899) Then
                            UL.add(i, -1, -1, -1)
                        End If
                    End If
                ElseIf game.Data.RuleVar(419) > 0 Then
                    If game.HandyFunctionsObj.CanDoDirectAttack(i, c, False) = True Then
                        If game.Data.RuleVar(899) < 1 Then
                            UL.add(i, -1, -1, -1)
                        Else
                            If game.HandyFunctionsObj.GetDirectPercent(i, True) >= game.Data.RuleVar(899) Then
                                UL.add(i, -1, -1, -1)
                            End If
                        End If

                    End If
                End If
            End If
        Next
    End Sub

    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)
        ' Sub-parts take precedence: the first one under the cursor with a non-empty description
        ' supplies the tip and ends the search.
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If (x > SubPartX(i) And x < SubPartX(i) + SubPartW(i)) AndAlso (y > SubPartY(i) And y < SubPartY(i) + SubPartH(i)) Then
                    SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                    If SubPartList(i).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(i).Descript
                        Exit Sub
                    End If
                End If
            Next
        End If
        ' With no sub-part tip, the first mouse region hit supplies the title and text, and
        ' TipButton is set only when its stored data is above zero.
        For i = 0 To MouseCounter
            If (x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width) AndAlso (y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height) Then
                If MouseData(i) > 0 Then
                    game.EditObj.TipButton = True
                End If
                game.EditObj.TipTitle = MouseTitle(i)
                game.EditObj.TipText = MouseText(i)
                Exit Sub
            End If
        Next

    End Sub
    Public Sub View()
        Dim x, y, i, j, u As Integer
        ' Old sub-parts and mouse regions are cleared before redrawing, so that repeated calls do
        ' not stack duplicate buttons or leave stale click areas.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
        End If
        For i = 0 To 99
            If Air(i) > 0 Then
                RemoveSubPart(Air(i))
                Air(i) = 0
            End If
        Next
        Me.ClearMouse()

        NewBackGroundAndClearAll(680, 380, -1)
        Dim gr As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, gr, 0, 0, 680, 380, -1)

        ' BackBitmap is copied after the outer frame but before the inner panel, and DrawFrame
        ' uses it as the clean background.
        BackBitmap = OwnBitmap.Clone

        DrawBlockGradient2(gr, 160, 80, 359, 179, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(OwnBitmap, BackBitmap, gr, 160, 80, 360, 180, -1, -1)

        Dim h As String
        Dim s3 As SizeF
        s3 = New SizeF
        h = "Select/deselect artillery units"
        s3 = gr.MeasureString(h, game.BradatroFont4)
        DrawTextColouredBradatro(gr, h, game.BradatroFont4, CInt(335 - s3.Width / 2), 40, Color.White, False)
        h = ""
        ' The stack count appears only when RuleVar(834) is positive, and it adds the current
        ' attack stack to the hex's BattleStackArt for this turn, shown against that limit.
        If game.Data.RuleVar(834) > 0 Then
            h += "Stack" & Str(game.HandyFunctionsObj.CurrentAttackStackart + game.Data.MapObj(game.EditObj.TargetMap).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).BattleStackArt(game.Data.Turn)) & "/" & Str(game.Data.RuleVar(834))
        End If
        s3 = gr.MeasureString(h, game.BradatroFont4)
        DrawTextColouredBradatro(gr, h, game.BradatroFont4, CInt(335 - s3.Width / 2), 270 + 8, Color.White, False)

        For i = 0 To UL.counter


            ' Icons sit 40 pixels apart from x=180 and wrap back 320 and down 40 past x=480,
            ' giving eight per row; for example i=8 gives x=500, which becomes 180 with y=140.
            x = 180 + i * 40
            y = 100
            Do While x > 480
                x -= 320
                y += 40
            Loop

            h = ""
            Dim m As Integer
            m = 0
            ' Only subformations with Theater 0 and a positive ArtRange are listed, with count Qty
            ' times Ratio; Qty 3 and Ratio 2 show as "6x" and the name.
            For j = 0 To game.Data.UnitObj(UL.unr(i)).SFCount
                u = DrawMod.TGame.Data.UnitObj(UL.unr(i)).SFList(j)
                Dim ty As Integer
                ty = DrawMod.TGame.Data.SFObj(u).Type
                If DrawMod.TGame.Data.SFTypeObj(ty).Theater = 0 And DrawMod.TGame.Data.SFTypeObj(ty).ArtRange > 0 Then
                    m += 1
                    If m > 1 Then h += ", "
                    h += Trim(Str(DrawMod.TGame.Data.SFObj(u).Qty * DrawMod.TGame.Data.SFTypeObj(ty).Ratio)) & "x " & DrawMod.TGame.Data.SFTypeObj(ty).Name
                End If
            Next

            h = h & vbCrLf
            h = h & "Average Readiness: " & Trim(Str(game.HandyFunctionsObj.GetAverageRdn(UL.unr(i))))
            game.CustomBitmapObj.DrawUnit(UL.unr(i), False, gr, x, y, True, -1, -1, -1, False, -1, False)


            ' The region's data is the unit number, which HandleMouseClick toggles in
            ' TempUnitList.
            Me.AddMouse(New Rectangle(x, y, 38, 38), game.Data.UnitObj(UL.unr(i)).Name, h, UL.unr(i), -1)
        Next

        cancelid = AddSubPart(New TextButtonPartClass("OK", 150, "Click to return to main screen.", OwnBitmap, 265, 315, False, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 265, 315, 150, 40, 1)
        gr.Dispose()
    End Sub


    Public Overrides Function HandleKeyPress(nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        Dim a As New WindowReturnClass
        Try
            ' Escape (27) and Space (32) close the window; any exception is swallowed and an empty
            ' result is returned.
            If nr = 27 Or nr = 32 Then
                If game.Data.Product >= 6 And game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
                    game.EditObj.battleTimerPopupRefreshDoesntStartIt = True
                End If

                a.AddCommand(6, 0) 'back
                a.SetFlag(True)
                Return a
            End If
        Catch
        End Try

        Return a
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim cc As Integer
        Dim er As New WindowReturnClass


        ' Unit regions are checked before buttons, and UL is not rebuilt here, so the set of icons
        ' stays fixed while only the selection changes.
        For i = 0 To MouseCounter

            If MouseData(i) >= 0 Then
                If (x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width) AndAlso (y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height) AndAlso MouseData(i) >= 0 Then

                    If game.EditObj.TempUnitList.CheckIfPresent(MouseData(i)) = False Then
                        game.EditObj.TempUnitList.add(MouseData(i), -1, -1, -1)
                    Else
                        game.EditObj.TempUnitList.remove(MouseData(i))
                    End If
                    View()
                    er.SetFlag(True)
                    Return er

                End If
            End If
        Next


        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If (x > SubPartX(i) And x < SubPartX(i) + SubPartW(i)) AndAlso (y > SubPartY(i) And y < SubPartY(i) + SubPartH(i)) Then
                    Select Case SubPartID(i)

                        Case cancelid
                            ' Unlike the key path, the OK button sets this flag without checking
                            ' the product or rule conditions.
                            game.EditObj.battleTimerPopupRefreshDoesntStartIt = True
                            er.AddCommand(6, 0) 'back

                            er.SetFlag(True)
                            Return er
                    End Select

                End If
            Next
            ' The false flag marks a click that hit nothing handled.
            er.SetFlag(False)
            Return er
        End If


        er.SetFlag(False)
        Return er
    End Function


End Class
