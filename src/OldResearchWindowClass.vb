''' <summary>
''' The research screen (1024 by 768): on the troop type screen (SFScreenClass, OrderType 23 or a
''' campaign room) and over the classic play screen (code 37). It lists the research fields with
''' what each costs the regime's people (PointCost of its people group times ResCostMod, paid from
''' ResPts or the regime slot CostType names); the chosen field shows its text, prerequisites and
''' what blocks it. Research buys it through ProcessingObj.BuyResearch. In a campaign room
''' (Data.CampaignRoom above -1) the room's picture and title (EditObj.CampaignRoomBitmap,
''' CampaignRoomTitle) head the screen and leaving ends the room. Back returns to the play screen
''' RuleVar(839) picks (3 classic, 11 new); a CameFrom set by a panel is kept for it.
''' </summary>
Public Class OldResearchWindowClass
    Inherits WindowClass

    Dim listId As Integer
    Dim buyId As Integer
    Dim backId As Integer
    Dim ListObj As ListClass
    Protected detailRes As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768)
        detailRes = -1
        View()
    End Sub

    ''' <summary>
    ''' Opens with research field tSelect chosen.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tSelect As Integer)
        MyBase.New(tGame, 1024, 768)
        detailRes = tSelect
        If detailRes > game.Data.ResearchCounter Then detailRes = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' What field nr costs the regime whose turn it is.
    ''' </summary>
    Protected Function Cost(ByVal nr As Integer) As Integer
        Return Int(game.Data.ResearchObj(nr).PointCost(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.Turn).People).PeopleGroup) * game.Data.ResCostMod)
    End Function

    ''' <summary>
    ''' The points the field is paid from: ResPts, or the regime slot of its CostType.
    ''' </summary>
    Protected Function Available(ByVal nr As Integer) As Integer
        If game.Data.ResearchObj(nr).CostType = -1 Then Return game.Data.RegimeObj(game.Data.Turn).ResPts
        Return game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ResearchObj(nr).CostType)
    End Function

    ''' <summary>
    ''' "" when field nr can be bought now, else the reason it can not.
    ''' </summary>
    Protected Function CanBuy(ByVal nr As Integer) As String
        Dim reg As Integer
        Dim i As Integer
        reg = game.Data.Turn
        If game.Data.RegimeObj(reg).ResField(nr) Then Return "Researched."
        If game.Data.ResearchObj(nr).PreReq > -1 Then
            If Not game.Data.RegimeObj(reg).ResField(game.Data.ResearchObj(nr).PreReq) Then Return "Needs " & game.Data.ResearchObj(game.Data.ResearchObj(nr).PreReq).Name & " first."
        End If
        If game.Data.ResearchObj(nr).PreReq2 > -1 Then
            If Not game.Data.RegimeObj(reg).ResField(game.Data.ResearchObj(nr).PreReq2) Then Return "Needs " & game.Data.ResearchObj(game.Data.ResearchObj(nr).PreReq2).Name & " first."
        End If
        ' A field that another field blocks is closed once that one is researched.
        For i = 0 To game.Data.ResearchCounter
            If game.Data.ResearchObj(i).Blocks = nr And game.Data.RegimeObj(reg).ResField(i) Then Return "Closed by " & game.Data.ResearchObj(i).Name & "."
        Next i
        If game.Data.ResearchObj(nr).Blocks > -1 Then
            If game.Data.RegimeObj(reg).ResField(game.Data.ResearchObj(nr).Blocks) Then Return "Closed by " & game.Data.ResearchObj(game.Data.ResearchObj(nr).Blocks).Name & "."
        End If
        If Cost(nr) > Available(nr) Then Return "Not enough points."
        Return ""
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim s As String
        Dim reason As String
        Dim y As Integer
        Dim pic As Integer

        RemoveAllSubParts()
        NewBackGroundAndClearAll(1024, 768)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 768)
        y = 20
        If game.Data.CampaignRoom > -1 Then
            pic = game.EditObj.CampaignRoomBitmap
            If pic > -1 And pic <= game.Data.EventPicCounter Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), 20, 20, 984, 180)
                y = 210
            End If
            s = game.EditObj.CampaignRoomTitle
            If IsNothing(s) Then s = ""
            If s.Length = 0 Then s = "Campaign Room"
            DrawTextColouredBradatro(g, s, game.BradatroFont1, 30, y, Color.White, True)
        Else
            DrawTextColouredBradatro(g, "Research", game.BradatroFont1, 30, y, Color.White, True)
        End If
        y = y + 44
        DrawTextColouredBradatro(g, game.Data.RegimeObj(game.Data.Turn).Name & " has " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)) & " points.", game.BradatroFont3, 30, y, Color.LightGray)
        y = y + 30

        ListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.ResearchCounter
            reason = CanBuy(i)
            If game.Data.RegimeObj(game.Data.Turn).ResField(i) Then
                ListObj.add(game.Data.ResearchObj(i).Name, i, "done", "", "", "", 0)
            ElseIf reason.Length = 0 Then
                ListObj.add(game.Data.ResearchObj(i).Name, i, Trim(Str(Cost(i))))
            Else
                ListObj.add(game.Data.ResearchObj(i).Name, i, "-")
            End If
            If i = detailRes Then sel = ListObj.ListCount
        Next i

        reason = "Choose a research field."
        If detailRes > -1 Then
            reason = CanBuy(detailRes)
            DrawTextColouredBradatro(g, game.Data.ResearchObj(detailRes).Name, game.BradatroFont2, 480, y, Color.White, True)
            s = "Costs " & Trim(Str(Cost(detailRes)))
            If game.Data.ResearchObj(detailRes).CostType > -1 Then s = s & " of stock " & Trim(Str(game.Data.ResearchObj(detailRes).CostType))
            s = s & ", tech level " & Trim(Str(game.Data.ResearchObj(detailRes).TechLevel))
            DrawTextColouredBradatro(g, s, game.BradatroFont4, 480, y + 34, Color.LightGray)
            If game.Data.ResearchObj(detailRes).PreReq > -1 Then DrawTextColouredBradatro(g, "Needs " & game.Data.ResearchObj(game.Data.ResearchObj(detailRes).PreReq).Name, game.BradatroFont4, 480, y + 54, Color.LightGray)
            If game.Data.ResearchObj(detailRes).PreReq2 > -1 Then DrawTextColouredBradatro(g, "Needs " & game.Data.ResearchObj(game.Data.ResearchObj(detailRes).PreReq2).Name, game.BradatroFont4, 480, y + 72, Color.LightGray)
            If game.Data.ResearchObj(detailRes).Blocks > -1 Then DrawTextColouredBradatro(g, "Closes " & game.Data.ResearchObj(game.Data.ResearchObj(detailRes).Blocks).Name, game.BradatroFont4, 480, y + 90, Color.LightGray)
            s = game.Data.ResearchObj(detailRes).Text
            If Not IsNothing(s) Then DrawTextColouredConsoleMultiline(g, s, game.BradatroFont4, 480, y + 116, Color.White, 510, 680 - (y + 116), False)
        End If
        If reason.Length > 0 Then DrawTextColouredBradatro(g, reason, game.BradatroFont4, 480, 690, Color.Orange)
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        i = Int((740 - y) / 16) - 1
        listId = AddSubPart(New ListSubPartClass(ListObj, i, 420, sel, game, False, "", True, True, 0, False, 60, False, OwnBitmap, 30, y), 30, y, 420, (i + 1) * 16)
        buyId = AddSubPart(New TextButtonPartClass("Research", 200, "Buy the chosen research field.", OwnBitmap, 580, 716, detailRes = -1 Or reason.Length > 0, False, 34, 14, game.BradatroFont3), 580, 716, 200, 34, 1)
        backId = AddSubPart(New TextButtonPartClass("Back", 200, "", OwnBitmap, 800, 716, False, False, 34, 14, game.BradatroFont3), 800, 716, 200, 34, 1)
    End Sub

    ''' <summary>
    ''' Back to the play screen, ending a campaign room.
    ''' </summary>
    Protected Function Leave() As WindowReturnClass
        Dim wr As New WindowReturnClass
        game.Data.CampaignRoom = -1
        game.EditObj.OrderType = 0
        If game.Data.RuleVar(839) = 0 Then
            wr.AddCommand(3, 3)
        Else
            wr.AddCommand(3, 11)
        End If
        wr.SetFlag(True)
        Return wr
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        If nr = VK_ESCAPE Then Return Leave()
        Return New WindowReturnClass
    End Function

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
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailRes = nr
                            View()
                        End If
                        Return wr
                    Case buyId
                        If detailRes = -1 Then Return wr
                        If CanBuy(detailRes).Length > 0 Then Return wr
                        r = game.ProcessingObj.BuyResearch(game.Data.RegimeObj(game.Data.Turn).People, game.Data.Turn, detailRes)
                        If Not r.OK And Not IsNothing(r.ErrorString) Then MsgBox(r.ErrorString, MsgBoxStyle.OkOnly)
                        View()
                        Return wr
                    Case backId
                        Return Leave()
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
