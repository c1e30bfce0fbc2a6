''' <summary>
''' The build panel of the classic play screen (1024 by 200 in the bottom slot, code 48): the
''' location types the regime can build in the selected hex, with the chosen one's description and
''' costs. A type is buildable when players may build it, the hex is the regime's own and empty,
''' the terrain is one it can be built on (a port only next to sea), the area code and the distances
''' to other locations allow it, its research is done and the regime and the HQ chain of the
''' selected unit can pay it. Build places it through ProcessingObj.Build.
''' </summary>
Public Class BuildWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The three IDs are whatever AddSubPart returns on the latest View, since View removes and
    ''' adds all sub parts each time. detailType is the chosen location type index, -1 for none, and
    ''' it survives every View.
    ''' </summary>
    Dim listId As Integer
    Dim buildId As Integer
    Dim closeId As Integer
    Dim ListObj As ListClass
    Dim detailType As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        ' detailType must be set before View, because View reads it to draw the details and
        ' preselect a row.
        detailType = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' The builder: the selected unit when it is the regime's own, else -1.
    ''' </summary>
    Private Function Builder() As Integer
        Dim unr As Integer
        unr = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        Return unr
    End Function

    ''' <summary>
    ''' "" when location type lt can be built in the selected hex now, else the reason it can not.
    ''' </summary>
    Private Function CanBuild(ByVal lt As Integer) As String
        ' The checks run in a fixed order and the first that fails gives the message, so the
        ' player sees one reason at a time. In round 0 the ownership test is skipped and the
        ' function returns right after the research checks. Costs, stock and the builder are then
        ' never tested.
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim i As Integer
        Dim tloc As Integer
        Dim cost As Integer
        Dim hq As Integer
        Dim unr As Integer
        Dim ok As Boolean

        x = game.SelectX
        y = game.SelectY
        map = game.EditObj.MapSelected
        If x < 0 Or y < 0 Then Return "No hex selected."
        If game.Data.MapObj(map).HexObj(x, y).Regime <> game.Data.Turn And game.Data.Round > 0 Then Return "Not your hex."
        If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then Return "There is a location already."
        ' The hex's landscape type gives a BuildGround number. That number indexes the location
        ' type's BuildgroundType flags.
        If Not game.Data.LocTypeObj(lt).BuildgroundType(game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).BuildGround) Then Return "Can not be built on this terrain."
        If game.Data.LocTypeObj(lt).IsPort And Not game.HandyFunctionsObj.IsHexNextToSea(x, y, map) Then Return "A port must be next to sea."
        ' A SlotType of -1 puts no area limit. Otherwise the hex's AreaCode in that slot must
        ' equal SlotValue.
        If game.Data.LocTypeObj(lt).SlotType > -1 Then
            If game.Data.MapObj(map).HexObj(x, y).AreaCode(game.Data.LocTypeObj(lt).SlotType) <> game.Data.LocTypeObj(lt).SlotValue Then Return "Not allowed in this area."
        End If
        ' Every location on the same map is tested against the minimum distance this type sets for
        ' the other location's type group; -1 means no limit. The test is strictly less than, so a
        ' minimum of 3 allows a distance of 3 and refuses 2.
        For tloc = 0 To game.Data.LocCounter
            If game.Data.LocObj(tloc).Map = map Then
                i = game.Data.LocTypeObj(lt).MinDistance(game.Data.LocTypeObj(game.Data.LocObj(tloc).Type).LocTypeGroup)
                If i > -1 Then
                    If game.HandyFunctionsObj.Distance(x, y, map, game.Data.LocObj(tloc).X, game.Data.LocObj(tloc).Y, map, 9999) < i Then Return "Too close to " & game.Data.LocObj(tloc).Name & "."
                End If
            End If
        Next tloc
        ' There are five prerequisite slots; -1 marks an unused one.
        For i = 0 To 4
            If game.Data.LocTypeObj(lt).Research(i) > -1 Then
                If Not game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.LocTypeObj(lt).Research(i)) Then Return "Needs research " & game.Data.ResearchObj(game.Data.LocTypeObj(lt).Research(i)).Name & "."
            End If
        Next i
        If game.Data.Round = 0 Then Return ""
        If game.Data.LocTypeObj(lt).PPCost > game.Data.RegimeObj(game.Data.Turn).ResPts Then Return "Not enough political points."
        ' Each of the five stock slots with a type above -1 needs at least VarQty of that regime
        ' slot.
        For i = 0 To 4
            If game.Data.LocTypeObj(lt).VarType(i) > -1 Then
                If game.Data.LocTypeObj(lt).VarQty(i) > game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.LocTypeObj(lt).VarType(i)) Then Return "Not enough stock."
            End If
        Next i
        unr = Builder()
        If unr = -1 Then Return "Select one of your units to build with."
        If game.Data.UnitObj(unr).X <> x Or game.Data.UnitObj(unr).Y <> y Or game.Data.UnitObj(unr).Map <> map Then Return "The selected unit must be in the hex."
        ' A positive RuleVar(77) divides the supply cost, and the quotient is rounded into the
        ' Integer. For example, 25 / 2 = 12.5 rounds to even, giving 12.
        If game.Data.RuleVar(77) > 0 Then
            cost = game.Data.LocTypeObj(lt).SupplyCost / game.Data.RuleVar(77)
        Else
            cost = game.Data.LocTypeObj(lt).SupplyCost
        End If
        If cost > 0 Then
            ' Build draws the supply from one HQ up the chain of the builder.
            ok = False
            ' A builder that is an HQ starts with itself; any other unit starts at its HQ. The
            ' chain is climbed until one HQ alone holds the whole cost; supply from several HQs is
            ' not added up.
            hq = unr
            If Not game.Data.UnitObj(unr).IsHQ Then hq = game.Data.UnitObj(unr).HQ
            Do While hq > -1
                If game.Data.UnitObj(hq).Supply >= cost Then
                    ok = True
                    Exit Do
                End If
                hq = game.Data.UnitObj(hq).HQ
            Loop
            If Not ok Then Return "No HQ of the unit has " & Trim(Str(cost)) & " supply."
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds the panel from scratch: the background, the texts, the list and the buttons.
    ''' Because of this, any change to the choice or the game state is shown simply by calling it
    ''' again.
    ''' </summary>
    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim s As String
        Dim reason As String

        RemoveAllSubParts()
        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        s = "Build"
        If game.SelectX > -1 And game.SelectY > -1 Then s = s & " in " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, True)
        DrawTextColouredBradatro(g, s, game.BradatroFont3, 20, 10, Color.White, True)

        ListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.LocTypeCounter
            ' Only types that are both Buildable and HumanCanBuild are listed. Ones that fail
            ' CanBuild still appear, with "-" instead of a cost, so choosing them shows why they
            ' can not be built.
            If game.Data.LocTypeObj(i).Buildable And game.Data.LocTypeObj(i).HumanCanBuild Then
                reason = CanBuild(i)
                If reason.Length = 0 Then
                    ListObj.add(game.Data.LocTypeObj(i).Name, i, Trim(Str(game.Data.LocTypeObj(i).PPCost)) & " PP")
                Else
                    ListObj.add(game.Data.LocTypeObj(i).Name, i, "-")
                End If
                ' ListCount is read right after add, which makes it the new row's index, the row
                ' preselected for the chosen type.
                If i = detailType Then sel = ListObj.ListCount
            End If
        Next i

        reason = "Choose a location type."
        If detailType > -1 Then
            reason = CanBuild(detailType)
            DrawTextColouredBradatro(g, game.Data.LocTypeObj(detailType).Name, game.BradatroFont3, 330, 40, Color.White)
            s = "Costs " & Trim(Str(game.Data.LocTypeObj(detailType).PPCost)) & " political points"
            If game.Data.LocTypeObj(detailType).SupplyCost > 0 Then s = s & ", supply " & Trim(Str(game.Data.LocTypeObj(detailType).SupplyCost))
            If game.Data.LocTypeObj(detailType).EPCost > 0 Then s = s & ", engineering " & Trim(Str(game.Data.LocTypeObj(detailType).EPCost))
            For i = 0 To 4
                If game.Data.LocTypeObj(detailType).VarType(i) > -1 And game.Data.LocTypeObj(detailType).VarQty(i) > 0 Then
                    s = s & ", " & Trim(Str(game.Data.LocTypeObj(detailType).VarQty(i))) & " of stock " & Trim(Str(game.Data.LocTypeObj(detailType).VarType(i)))
                End If
            Next i
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 330, 64, Color.LightGray)
            s = game.Data.LocTypeObj(detailType).Description
            If Not IsNothing(s) Then DrawTextColouredConsoleMultiline(g, s, game.BradatroFont4, 330, 86, Color.White, 460, 70, False)
        End If
        If reason.Length > 0 Then DrawTextColouredBradatro(g, reason, game.BradatroFont4, 330, 164, Color.Orange)
        ' BackBitmap is taken after all texts are drawn and before the sub parts are added. The
        ' sub parts are given OwnBitmap and their positions as background source, so drawing after
        ' this point would not show behind them.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        listId = AddSubPart(New ListSubPartClass(ListObj, 8, 290, sel, game, False, "", True, True, 0, False, 60, False, OwnBitmap, 20, 40), 20, 40, 290, 144)
        ' The Build button is created with a flag that is true when nothing is chosen or CanBuild
        ' gave a reason.
        buildId = AddSubPart(New TextButtonPartClass("Build", 180, "Build the chosen location type here.", OwnBitmap, 820, 60, detailType = -1 Or reason.Length > 0, False, 30, 13, game.BradatroFont4), 820, 60, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    ''' <summary>
    ''' Sub parts are hit-tested with strict bounds, so their edge pixels do not count, and the
    ''' first match wins. A click on a sub part sets the flag on wr even if nothing else happens.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim r As OrderResult

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case listId
                        ' The value Click returns is taken as a location type index; -1 leaves the
                        ' choice as it was.
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailType = nr
                            View()
                        End If
                        Return wr
                    Case buildId
                        If detailType = -1 Then Return wr
                        ' CanBuild is run again because the game state may have changed since the
                        ' last View drew the button.
                        If CanBuild(detailType).Length > 0 Then Return wr
                        ' In round 0 CanBuild stops before the builder test, so Builder() may pass
                        ' -1 here.
                        r = game.ProcessingObj.Build(Builder(), game.SelectX, game.SelectY, game.EditObj.MapSelected, detailType, game.Data.Turn)
                        If Not r.OK Then
                            If Not IsNothing(r.ErrorString) Then MsgBox(r.ErrorString, MsgBoxStyle.OkOnly)
                        End If
                        ' The choice is cleared and the panel rebuilt whether or not Build
                        ' succeeded.
                        detailType = -1
                        View()
                        wr.AddCommand(4, 12)
                        wr.AddCommand(4, 18)
                        wr.AddCommand(4, 66)
                        wr.AddCommand(4, 44)
                        wr.AddCommand(4, 29)
                        Return wr
                    Case closeId
                        ' Closing resets OrderType to 0 before the commands are handed back on wr.
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        Return wr
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
