''' <summary>
''' The troop types panel of the classic play screen (1024 by 200 in the bottom slot, code 65): the
''' troop types in play for the regime whose turn it is and the peoples, with the chosen type's
''' picture (drawn for the chosen people) and main values. Details opens the troop type screen
''' (screen 8) on it; the two choices are kept in EditObj.TempProdList1-2 with CameFrom 65 so
''' PlayScreenClass rebuilds this panel with them on return. Models opens the model designer.
''' </summary>
Public Class SFDesignWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Numbers that AddSubPart returns for the two lists and the three buttons. HandleMouseClick
    ''' matches SubPartID against them, and View sets all five again on each rebuild.
    ''' </summary>
    Dim typeListId As Integer
    Dim peopleListId As Integer
    Dim detailsId As Integer
    Dim modelsId As Integer
    Dim closeId As Integer
    ''' <summary>
    ''' Both lists are built again in every View call, and each entry is added with its troop type
    ''' or people index beside its name.
    ''' </summary>
    Dim TypeListObj As ListClass
    Dim PeopleListObj As ListClass
    ''' <summary>
    ''' Index into SFTypeObj of the chosen troop type, or -1 for none. View resets it to -1 when
    ''' that type is not in the filtered list.
    ''' </summary>
    Dim detailType As Integer
    ''' <summary>
    ''' Index into PeopleObj used to draw the picture. It stays -1 only when none was passed in and
    ''' Turn is -1.
    ''' </summary>
    Dim detailPeople As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tList1 As Integer, ByVal tList2 As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        detailType = tList1
        detailPeople = tList2
        ' When no people is passed in, the picture defaults to the people of the regime whose turn
        ' it is.
        If detailPeople = -1 And game.Data.Turn > -1 Then detailPeople = game.Data.RegimeObj(game.Data.Turn).People
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim sel2 As Integer
        Dim t As Integer
        Dim s As String
        Dim bmp As Bitmap

        ' View adds every subpart again at its end, so the old ones are removed first. Without
        ' this, each refresh would stack a second set of lists and buttons.
        RemoveAllSubParts()
        TypeListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.SFTypeCounter
            ' Types marked DontShowInList are skipped. A type with ModelRegime -1 is listed for
            ' every regime; any other ModelRegime lists it only while that regime has the turn.
            If Not game.Data.SFTypeObj(i).DontShowInList And (game.Data.SFTypeObj(i).ModelRegime = -1 Or game.Data.SFTypeObj(i).ModelRegime = game.Data.Turn) Then
                TypeListObj.add(game.Data.SFTypeObj(i).Name, i)
                ' sel is the list's count read straight after the add, which is the row the list
                ' part marks as selected. It stays -1 when the chosen type was filtered out.
                If i = detailType Then sel = TypeListObj.ListCount
            End If
        Next i
        ' A chosen type that is no longer listed, for instance after the turn passed to another
        ' regime, is dropped. No picture is then drawn and Details has nothing to open.
        If sel = -1 Then detailType = -1
        PeopleListObj = New ListClass
        sel2 = -1
        For i = 0 To game.Data.PeopleCounter
            PeopleListObj.add(game.Data.PeopleObj(i).Name, i)
            ' sel2 is found the same way, but every people is listed, with no filter.
            If i = detailPeople Then sel2 = PeopleListObj.ListCount
        Next i

        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Troop Types", game.BradatroFont3, 20, 10, Color.White, True)
        ' When t is -1 nothing is chosen, and only the frame and the title are drawn.
        t = detailType
        If t > -1 Then
            If game.Data.SFTypeObj(t).SymbolSpriteID > -1 Then
                bmp = BitmapStore.GetBitmap(game.Data.SFTypeObj(t).SymbolSpriteID)
                ' The picture is drawn with both the type and detailPeople, so choosing another
                ' people in the second list changes the picture of the same type.
                DrawWithArtCode(g, bmp, 76, 56, t, detailPeople, 450, 40)
            End If
            DrawTextColouredBradatro(g, game.Data.SFTypeObj(t).Name, game.BradatroFont3, 540, 36, Color.White)
            s = "Theater " & Trim(Str(game.Data.SFTypeObj(t).Theater)) & ", move type " & Trim(Str(game.Data.SFTypeObj(t).MoveType)) & ", power " & Trim(Str(game.Data.SFTypeObj(t).PowerPts)) & ", weight " & Trim(Str(game.Data.SFTypeObj(t).Weight))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 540, 62, Color.LightGray)
            s = "Attacks " & Trim(Str(game.Data.SFTypeObj(t).Attacks)) & ", initiative " & Trim(Str(game.Data.SFTypeObj(t).Initiative)) & ", recon " & Trim(Str(game.Data.SFTypeObj(t).ReconPts)) & ", hide " & Trim(Str(game.Data.SFTypeObj(t).HidePts))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 540, 80, Color.LightGray)
            s = "Supply need " & Trim(Str(game.Data.SFTypeObj(t).BasicSupplyNeed)) & ", carries " & Trim(Str(game.Data.SFTypeObj(t).CarryCap))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 540, 98, Color.LightGray)
            s = game.Data.SFTypeObj(t).Description
            ' A Description of Nothing is skipped; otherwise it is wrapped into a box 350 wide and
            ' 70 high.
            If Not IsNothing(s) Then DrawTextColouredConsoleMultiline(g, s, game.BradatroFont4, 450, 120, Color.White, 350, 70, False)
        End If
        ' The background is copied after the type details are drawn and before any subpart is
        ' added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        typeListId = AddSubPart(New ListSubPartClass(TypeListObj, 8, 240, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 40), 20, 40, 240, 144)
        peopleListId = AddSubPart(New ListSubPartClass(PeopleListObj, 8, 160, sel2, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 275, 40), 275, 40, 160, 144)
        ' The Details button gets detailType = -1 as an argument, so its state follows whether a
        ' type is chosen. HandleMouseClick also checks the same condition.
        detailsId = AddSubPart(New TextButtonPartClass("Details", 180, "All values of the chosen troop type.", OwnBitmap, 820, 40, detailType = -1, False, 30, 13, game.BradatroFont4), 820, 40, 180, 30, 1)
        modelsId = AddSubPart(New TextButtonPartClass("Models", 180, "Design new models.", OwnBitmap, 820, 80, False, False, 30, 13, game.BradatroFont4), 820, 80, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer

        For i = 0 To SubPartCounter
            ' The bounds test is strict, so a click on a part's edge pixel hits nothing. The first
            ' part that contains the point handles the click.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case typeListId
                        ' Click gets the point relative to the list. A result above -1 is the
                        ' index that was given to add for the clicked row.
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailType = nr
                            ' View removes and rebuilds every subpart, so the method returns at
                            ' once rather than walking on through subpart arrays that have just
                            ' changed.
                            View()
                        End If
                        Return wr
                    Case peopleListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailPeople = nr
                            View()
                        End If
                        Return wr
                    Case detailsId
                        ' With no chosen type, the click is still reported as handled but does
                        ' nothing.
                        If detailType = -1 Then Return wr
                        game.EditObj.TempSFType = detailType
                        ' TempSFType is the type that screen 8 opens on. OrderType is cleared to
                        ' 0, unlike Models below, which sets 47 before the same screen command.
                        game.EditObj.TempProdList1 = detailType
                        game.EditObj.TempProdList2 = detailPeople
                        game.EditObj.CameFrom = 65
                        game.EditObj.OrderType = 0
                        ' This is the same command that Models returns; only the EditObj values
                        ' set before it differ.
                        wr.AddCommand(3, 8)
                        Return wr
                    Case modelsId
                        game.EditObj.OrderType = 47
                        wr.AddCommand(3, 8)
                        Return wr
                    Case closeId
                        ' Close returns three commands in this order and changes no EditObj value.
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        Return wr
                End Select
                ' A hit on any other subpart is reported as handled and is otherwise ignored.
                Return wr
            End If
        Next i
        ' No subpart was hit, so wr is returned without SetFlag having been called.
        Return wr
    End Function
End Class
