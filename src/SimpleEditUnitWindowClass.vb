''' <summary>
''' The unit tools of the simple editor (code 99, 300 high over the map that code 12 puts below it;
''' a map click selects the hex and refreshes this panel). The units in the selected hex, the
''' troops of the selected unit and the troop types. Units and HQs are raised for the hex's owner
''' (ProcessingObj.NewUnit), removed (Data.RemoveUnit), renamed and put under an HQ
''' (ProcessingObj.SetUnitHq); troops of the chosen type are added in the regime's people
''' (HandyFunctionsObj.AddTroops3) and the chosen troops removed (RemoveTroops).
''' </summary>
Public Class SimpleEditUnitWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids from AddSubPart, renewed on every View and compared with SubPartID on a click.
    ''' </summary>
    Dim unitListId As Integer
    Dim sfListId As Integer
    Dim typeListId As Integer
    Dim newUnitId As Integer
    Dim newHQId As Integer
    Dim removeId As Integer
    Dim renameId As Integer
    Dim hqId As Integer
    Dim addTroopsId As Integer
    Dim removeTroopsId As Integer
    ''' <summary>
    ''' Rebuilt in View. The unit and troop entries carry unit and SF numbers as data; type entries
    ''' carry the type index.
    ''' </summary>
    Dim UnitListObj As ListClass
    Dim SFListObj As ListClass
    Dim TypeListObj As ListClass
    ''' <summary>
    ''' detailSF is an SF number, an index into SFObj, not a list position. detailType is an index
    ''' into SFTypeObj and -1 when none is chosen.
    ''' </summary>
    Dim detailSF As Integer
    Dim detailType As Integer
    ''' <summary>
    ''' Only the width is kept; the height is fixed at 300.
    ''' </summary>
    Dim w As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 300)
        w = tGame.ScreenWidth
        detailSF = -1
        detailType = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' The selected unit when it stands in the selected hex, else -1.
    ''' </summary>
    Private Function TheUnit() As Integer
        Dim unr As Integer
        unr = game.EditObj.UnitSelected
        ' Rejects -1 and numbers past the last unit before UnitObj is read.
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        ' A unit that is still selected but stands elsewhere, on another hex or map, counts as
        ' none. The panel then works only on units of the hex shown.
        If game.Data.UnitObj(unr).X <> game.SelectX Or game.Data.UnitObj(unr).Y <> game.SelectY Or game.Data.UnitObj(unr).Map <> game.EditObj.MapSelected Then Return -1
        Return unr
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim unr As Integer
        Dim sfnr As Integer
        Dim hexOk As Boolean
        Dim s As String

        RemoveAllSubParts()
        unr = TheUnit()
        UnitListObj = New ListClass
        SFListObj = New ListClass
        TypeListObj = New ListClass
        ' A coordinate of -1 means no hex is selected. The hex lists and New Unit/HQ stay off
        ' then.
        hexOk = game.SelectX > -1 And game.SelectY > -1
        sel = -1
        If hexOk Then
            For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                ' UnitList holds unit numbers, which become the entry data, so a click returns a
                ' unit number.
                sfnr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
                UnitListObj.add(game.Data.UnitObj(sfnr).Name, sfnr)
                ' Read right after the add, ListCount marks the entry just added. The loop over
                ' SFListObj below uses it the same way, as the last index.
                If sfnr = unr Then sel = UnitListObj.ListCount
            Next i
        End If
        If unr > -1 Then
            For i = 0 To game.Data.UnitObj(unr).SFCount
                sfnr = game.Data.UnitObj(unr).SFList(i)
                ' Shows the troop type's name, with the SF number as data and the quantity as the
                ' second value.
                SFListObj.add(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name, sfnr, Trim(Str(game.Data.SFObj(sfnr).Qty)))
            Next i
        Else
            ' With no unit there are no troops, so the troop selection is dropped and Remove
            ' Troops stays off.
            detailSF = -1
        End If
        For i = 0 To game.Data.SFTypeCounter
            ' Data equals position here, which is why detailType can be passed straight in as the
            ' selected row.
            TypeListObj.add(game.Data.SFTypeObj(i).Name, i)
        Next i

        NewBackGroundAndClearAll(w, 300)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, 300, 20, 20, 25, 255)
        ' Draws a line along the bottom pixel row of the 300-high panel.
        drawLine(g, 0, 299, w, 299, 90, 90, 100, 255)
        If hexOk Then
            s = "Units in " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, True)
        Else
            s = "Select a hex on the map."
        End If
        DrawTextColouredBradatro(g, s, game.BradatroFont3, 20, 10, Color.White, True)
        If unr > -1 Then
            s = game.Data.UnitObj(unr).Name
            ' Adds the HQ mark, the regime name and the parent HQ's name in that order, each only
            ' when it applies.
            If game.Data.UnitObj(unr).IsHQ Then s = s & " (HQ)"
            If game.Data.UnitObj(unr).Regime > -1 Then s = s & ", " & game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name
            If game.Data.UnitObj(unr).HQ > -1 Then s = s & ", under " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 280, 14, Color.LightGray)
        End If
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ' Each list has 13 as its row value and is (13 + 1) * 16 = 224 pixels high.
        unitListId = AddSubPart(New ListSubPartClass(UnitListObj, 13, 240, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 50), 20, 50, 240, 224)
        sel = -1
        For i = 0 To SFListObj.ListCount
            ' Finds the list position of the chosen SF, because detailSF holds an SF number, not a
            ' position.
            If SFListObj.ListData(i) = detailSF Then sel = i
        Next i
        sfListId = AddSubPart(New ListSubPartClass(SFListObj, 13, 240, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 280, 50), 280, 50, 240, 224)
        typeListId = AddSubPart(New ListSubPartClass(TypeListObj, 13, 240, detailType, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 540, 50), 540, 50, 240, 224)
        newUnitId = AddSubPart(New TextButtonPartClass("New Unit", 130, "", OwnBitmap, w - 290, 50, Not hexOk, False, 30, 13, game.BradatroFont4), w - 290, 50, 130, 30, 1)
        newHQId = AddSubPart(New TextButtonPartClass("New HQ", 130, "", OwnBitmap, w - 150, 50, Not hexOk, False, 30, 13, game.BradatroFont4), w - 150, 50, 130, 30, 1)
        removeId = AddSubPart(New TextButtonPartClass("Remove Unit", 130, "", OwnBitmap, w - 290, 90, unr = -1, False, 30, 13, game.BradatroFont4), w - 290, 90, 130, 30, 1)
        renameId = AddSubPart(New TextButtonPartClass("Rename", 130, "", OwnBitmap, w - 150, 90, unr = -1, False, 30, 13, game.BradatroFont4), w - 150, 90, 130, 30, 1)
        hqId = AddSubPart(New TextButtonPartClass("Set HQ", 130, "Put the unit under an HQ (by its number).", OwnBitmap, w - 290, 130, unr = -1, False, 30, 13, game.BradatroFont4), w - 290, 130, 130, 30, 1)
        addTroopsId = AddSubPart(New TextButtonPartClass("Add Troops", 130, "Add troops of the chosen type.", OwnBitmap, w - 290, 180, unr = -1 Or detailType = -1, False, 30, 13, game.BradatroFont4), w - 290, 180, 130, 30, 1)
        removeTroopsId = AddSubPart(New TextButtonPartClass("Remove Troops", 130, "Remove some of the chosen troops.", OwnBitmap, w - 150, 180, unr = -1 Or detailSF = -1, False, 30, 13, game.BradatroFont4), w - 150, 180, 130, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim unr As Integer
        Dim s As String
        Dim r As OrderResult
        Dim ppl As Integer

        ' Taken once, before any action. Every branch below uses this unit number, not
        ' UnitSelected.
        unr = TheUnit()
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case unitListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            ' Selection lives in EditObj and is shared with the map, so TheUnit
                            ' and the map both see it.
                            game.EditObj.UnitSelected = nr
                            detailSF = -1
                            View()
                            ' Sends the same command (4, 12) that every edit sends at the end of
                            ' this method.
                            wr.AddCommand(4, 12)
                        End If
                        Return wr
                    Case sfListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailSF = nr
                            View()
                        End If
                        Return wr
                    Case typeListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailType = nr
                            View()
                        End If
                        Return wr
                    Case newUnitId, newHQId
                        If game.SelectX < 0 Or game.SelectY < 0 Then Return wr
                        ' The new unit belongs to the hex's regime. The bool asks for an HQ when
                        ' the New HQ button was hit.
                        r = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, SubPartID(i) = newHQId, game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime)
                        If r.OK Then
                            ' On success r.Data is the new unit's number, which becomes the
                            ' selection.
                            game.EditObj.UnitSelected = r.Data
                        Else
                            ' The same message is shown for any failed NewUnit.
                            MsgBox("Give the hex an owner first.", MsgBoxStyle.OkOnly)
                        End If
                    Case removeId
                        If unr = -1 Then Return wr
                        game.Data.RemoveUnit(unr, game)
                        ' The removed unit's number may no longer name it, so the selection is
                        ' cleared.
                        game.EditObj.UnitSelected = -1
                    Case renameId
                        If unr = -1 Then Return wr
                        s = InputBox("Name of the unit:", , game.Data.UnitObj(unr).Name)
                        If Len(s) > 0 Then game.Data.UnitObj(unr).Name = s
                    Case hqId
                        If unr = -1 Then Return wr
                        s = InputBox("Number of the HQ (-1 for none):", , Trim(Str(game.Data.UnitObj(unr).HQ)))
                        If Len(s) > 0 Then
                            ' Val reads the leading number, so text like "abc" gives 0 and "2.5"
                            ' gives 2 after CInt rounds to even.
                            nr = CInt(Val(s))
                            ' -1 clears the HQ directly. Any other number must be a valid unit
                            ' other than this one and an HQ; otherwise nothing changes.
                            If nr = -1 Then
                                game.Data.UnitObj(unr).HQ = -1
                            ElseIf nr >= 0 And nr <= game.Data.UnitCounter And nr <> unr Then
                                If game.Data.UnitObj(nr).IsHQ Then game.ProcessingObj.SetUnitHq(unr, nr)
                            End If
                        End If
                    Case addTroopsId
                        If unr = -1 Or detailType = -1 Then Return wr
                        s = InputBox("How many " & game.Data.SFTypeObj(detailType).Name & "?", , "1")
                        ' An empty, zero, negative or non-numeric answer adds nothing.
                        nr = CInt(Val(s))
                        If nr > 0 Then
                            ppl = 0
                            ' The troops take the people of the unit's regime, or people 0 when
                            ' the unit has no regime.
                            If game.Data.UnitObj(unr).Regime > -1 Then ppl = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
                            game.HandyFunctionsObj.AddTroops3(unr, detailType, ppl, nr, 0, 100, 100, 100, 100, 0, 0, 0)
                        End If
                    Case removeTroopsId
                        If unr = -1 Or detailSF = -1 Then Return wr
                        ' Offers the current quantity, so accepting the default removes all of
                        ' these troops.
                        s = InputBox("How many to remove?", , Trim(Str(game.Data.SFObj(detailSF).Qty)))
                        nr = CInt(Val(s))
                        If nr > 0 Then
                            ' Troops are removed by type, people and move type, not by SF number.
                            ' The amount is capped at the quantity, so asking for 50 of 30 removes
                            ' 30.
                            game.HandyFunctionsObj.RemoveTroops(unr, game.Data.SFObj(detailSF).Type, game.Data.SFObj(detailSF).People, Math.Min(nr, game.Data.SFObj(detailSF).Qty), game.Data.SFObj(detailSF).MoveType)
                            ' The SF may be gone after the removal, so its selection is dropped.
                            detailSF = -1
                        End If
                End Select
                ' Every action that reaches here rebuilds the panel and sends the command, even if
                ' nothing was changed.
                View()
                wr.AddCommand(4, 12)
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
