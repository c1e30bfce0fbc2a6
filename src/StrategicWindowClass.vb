''' <summary>
''' The strategic transfer panel of the classic play screen (1024 by 200 in the bottom slot, code 35).
''' The order bar starts OrderType 18 with the unit to move as OrderTarget and the HQ whose transport
''' carries it as OrderUnit; a map click gives the destination (TargetX, TargetY) and refreshes this
''' panel (35). The transport goes by land, sea or air (theater 0, 1, 2, drawing LandCap, NavyCap or
''' AirCap of the HQ); Transfer moves the unit through ProcessingObj.DoStrategicTransfer.
''' </summary>
Public Class StrategicWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The button ids come from AddSubPart. They are reassigned on every View, because View
    ''' rebuilds all subparts, and HandleMouseClick matches SubPartID against them.
    ''' </summary>
    Dim landId As Integer
    Dim seaId As Integer
    Dim airId As Integer
    Dim goId As Integer
    Dim closeId As Integer
    ''' <summary>
    ''' 0 is land, 1 is sea and 2 is air. It picks the capacity in Capacity, marks the chosen button
    ''' and goes to DoStrategicTransfer. It outlives View rebuilds and starts at land.
    ''' </summary>
    Dim theater As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        theater = 0
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' Any theater other than 1 or 2 falls back to LandCap. For example, theater 2 with AirCap 10
    ''' gives 10.
    ''' </summary>
    Private Function Capacity(ByVal hq As Integer) As Integer
        If theater = 1 Then Return game.Data.UnitObj(hq).NavyCap
        If theater = 2 Then Return game.Data.UnitObj(hq).AirCap
        Return game.Data.UnitObj(hq).LandCap
    End Function

    ''' <summary>
    ''' "" when the transfer can be given now, else the reason it can not.
    ''' </summary>
    Private Function CanGo() As String
        ' The checks run in order and the first failing one gives the message. Example: with
        ' weight 12, NavyCap 8 and theater 1, every earlier check passes and the result is the
        ' capacity message.
        Dim unr As Integer
        Dim hq As Integer
        unr = game.EditObj.OrderTarget
        hq = game.EditObj.OrderUnit
        ' The index range is tested before any UnitObj lookup, so a cleared order (-1) gives the
        ' selection message instead of indexing the array.
        If unr < 0 Or unr > game.Data.UnitCounter Or hq < 0 Or hq > game.Data.UnitCounter Then Return "Select one of your units first."
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return "Select one of your units first."
        ' -1 means no destination was clicked yet. This is tested before the hex lookup, which
        ' needs real coordinates.
        If game.EditObj.TargetX < 0 Or game.EditObj.TargetY < 0 Then Return "Click the destination on the map."
        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).Regime <> game.Data.Turn Then Return "The destination must be your own hex."
        If game.EditObj.TargetX = game.Data.UnitObj(unr).X And game.EditObj.TargetY = game.Data.UnitObj(unr).Y Then Return "The unit is in that hex."
        ' Equal capacity and weight pass; only a capacity strictly below the weight blocks the
        ' transfer.
        If Capacity(hq) < game.HandyFunctionsObj.GetUnitWeight(unr) Then Return game.Data.UnitObj(hq).Name & " lacks the transport capacity."
        Return ""
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim unr As Integer
        Dim hq As Integer
        Dim reason As String

        ' Everything is cleared and redrawn, so the buttons are recreated with states that follow
        ' the current theater and CanGo result.
        RemoveAllSubParts()
        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Strategic Transfer", game.BradatroFont3, 20, 10, Color.White, True)
        unr = game.EditObj.OrderTarget
        hq = game.EditObj.OrderUnit
        ' The unit and HQ lines are drawn only when both indexes are valid. All three capacities
        ' are shown whatever the theater.
        If unr > -1 And unr <= game.Data.UnitCounter And hq > -1 And hq <= game.Data.UnitCounter Then
            DrawTextColouredBradatro(g, "Unit: " & game.Data.UnitObj(unr).Name & " (weight " & Trim(Str(game.HandyFunctionsObj.GetUnitWeight(unr))) & ")", game.BradatroFont4, 20, 44, Color.White)
            DrawTextColouredBradatro(g, "Transport by: " & game.Data.UnitObj(hq).Name, game.BradatroFont4, 20, 66, Color.White)
            DrawTextColouredBradatro(g, "Capacity land " & Trim(Str(game.Data.UnitObj(hq).LandCap)) & ", sea " & Trim(Str(game.Data.UnitObj(hq).NavyCap)) & ", air " & Trim(Str(game.Data.UnitObj(hq).AirCap)), game.BradatroFont4, 20, 88, Color.LightGray)
        End If
        If game.EditObj.TargetX > -1 And game.EditObj.TargetY > -1 Then
            DrawTextColouredBradatro(g, "Destination: " & game.HandyFunctionsObj.GetHexName(game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, True), game.BradatroFont4, 20, 110, Color.White)
        End If
        reason = CanGo()
        If reason.Length > 0 Then DrawTextColouredBradatro(g, reason, game.BradatroFont4, 20, 150, Color.Orange)
        ' The copy is taken after the text is drawn and before the buttons are added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ' The theater = n argument marks the button of the chosen theater.
        landId = AddSubPart(New TextButtonPartClass("By Land", 120, "", OwnBitmap, 500, 40, False, theater = 0, 28, 13, game.BradatroFont4), 500, 40, 120, 28, 1)
        seaId = AddSubPart(New TextButtonPartClass("By Sea", 120, "", OwnBitmap, 500, 74, False, theater = 1, 28, 13, game.BradatroFont4), 500, 74, 120, 28, 1)
        airId = AddSubPart(New TextButtonPartClass("By Air", 120, "", OwnBitmap, 500, 108, False, theater = 2, 28, 13, game.BradatroFont4), 500, 108, 120, 28, 1)
        ' It gets reason.Length > 0, the same test that makes HandleMouseClick refuse the
        ' transfer.
        goId = AddSubPart(New TextButtonPartClass("Transfer", 180, "", OwnBitmap, 820, 60, reason.Length > 0, False, 30, 13, game.BradatroFont4), 820, 60, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer

        ' The hit test uses strict inequalities, so border pixels miss. The first subpart
        ' containing the point takes the click.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case landId
                        theater = 0
                        View()
                    Case seaId
                        theater = 1
                        View()
                    Case airId
                        theater = 2
                        View()
                    Case goId
                        ' CanGo is tested again because the button state dates from the last View.
                        If CanGo().Length > 0 Then Return wr
                        ' The arguments go as HQ, unit, theater, destination X, destination Y and
                        ' map.
                        game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderUnit, game.EditObj.OrderTarget, theater, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected)
                        ' The moved unit is selected at its destination. Ending the order and
                        ' resetting the target to -1 makes a new order ask for a destination
                        ' again.
                        game.EditObj.UnitSelected = game.EditObj.OrderTarget
                        game.SelectX = game.EditObj.TargetX
                        game.SelectY = game.EditObj.TargetY
                        game.EditObj.OrderType = 0
                        game.EditObj.TargetX = -1
                        game.EditObj.TargetY = -1
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 12)
                        wr.AddCommand(4, 18)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case closeId
                        game.EditObj.OrderType = 0
                        game.EditObj.TargetX = -1
                        game.EditObj.TargetY = -1
                        ' Close sends the commands that Transfer sends except (4, 18), with the
                        ' last two in swapped order.
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        wr.AddCommand(4, 12)
                        Return wr
                End Select
                ' A click on a subpart that is not one of these buttons returns the flagged result
                ' with no action.
                Return wr
            End If
        Next i
        ' A click outside every subpart returns the result without the flag.
        Return wr
    End Function
End Class
