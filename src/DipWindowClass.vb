''' <summary>
''' The diplomacy panel of the classic play screen (1024 by 200 in the bottom slot, code 39): the other
''' regimes with the relation to each (RegimeRel: 0 war, 1 peace, 2 alliance) and their standing
''' offers. War is declared through ProcessingObj.DeclareWar. Peace and alliance need both sides: an
''' offer the other regime has made (RegimeOffer 1 peace, 2 alliance) is accepted through MakePeace or
''' MakeAlliance, otherwise the regime's own offer is put in RegimeOffer for the other side to
''' answer. Leaving an alliance returns to peace. A regime with DipBlock takes no diplomacy.
''' </summary>
Public Class DipWindowClass
    Inherits WindowClass

    Dim listId As Integer
    Dim warId As Integer
    Dim peaceId As Integer
    Dim allianceId As Integer
    Dim closeId As Integer
    Dim ListObj As ListClass
    ''' <summary>
    ''' Row picked in the list as a regime number, or -1 for none; View reads it, so the constructor
    ''' sets it before the first View call.
    ''' </summary>
    Dim detailReg As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        detailReg = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' Any value other than 0 or 2, including -1 for no selection, shows as "Peace".
    ''' </summary>
    Private Function RelName(ByVal rel As Integer) As String
        If rel = 0 Then Return "War"
        If rel = 2 Then Return "Alliance"
        Return "Peace"
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim me_ As Integer
        Dim rel As Integer
        Dim s As String
        Dim blocked As Boolean

        RemoveAllSubParts()
        ' The regime whose turn it is acts; every relation and offer below is read from its side.
        me_ = game.Data.Turn
        ListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.RegimeCounter
            ' Lists each other regime except those hidden from the list or asleep.
            If i <> me_ And Not game.Data.RegimeObj(i).hideFromList And Not game.Data.RegimeObj(i).Sleep Then
                s = ""
                ' RegimeOffer(me_) on the other regime holds what it has offered us, so the fourth
                ' column shows incoming offers only.
                If game.Data.RegimeObj(i).RegimeOffer(me_) = 1 Then s = "offers peace"
                If game.Data.RegimeObj(i).RegimeOffer(me_) = 2 Then s = "offers alliance"
                ListObj.add(game.Data.RegimeObj(i).Name, i, RelName(game.Data.RegimeObj(me_).RegimeRel(i)), s)
                ' sel takes ListCount right after this regime's add, so the list opens with the
                ' selected regime marked.
                If i = detailReg Then sel = ListObj.ListCount
            End If
        Next i
        ' If the selected regime is no longer listed, for example because it fell asleep, the
        ' selection is dropped and the detail text and buttons fall back to the no-selection
        ' state.
        If sel = -1 Then detailReg = -1

        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Diplomacy", game.BradatroFont3, 20, 10, Color.White, True)
        ' With no selection, rel -1 and blocked True disable War, Peace and Alliance; only Close
        ' stays active.
        rel = -1
        blocked = True
        If detailReg > -1 Then
            rel = game.Data.RegimeObj(me_).RegimeRel(detailReg)
            blocked = game.Data.RegimeObj(detailReg).DipBlock Or game.Data.RegimeObj(me_).DipBlock
            DrawTextColouredBradatro(g, game.Data.RegimeObj(detailReg).Name & ": " & RelName(rel), game.BradatroFont3, 470, 40, Color.White)
            If game.Data.RegimeObj(me_).RegimeOffer(detailReg) = 1 Then DrawTextColouredBradatro(g, "You have offered peace.", game.BradatroFont4, 470, 70, Color.LightGray)
            If game.Data.RegimeObj(me_).RegimeOffer(detailReg) = 2 Then DrawTextColouredBradatro(g, "You have offered an alliance.", game.BradatroFont4, 470, 70, Color.LightGray)
            If game.Data.RegimeObj(detailReg).RegimeOffer(me_) = 1 Then DrawTextColouredBradatro(g, "They offer peace.", game.BradatroFont4, 470, 90, Color.LightGreen)
            If game.Data.RegimeObj(detailReg).RegimeOffer(me_) = 2 Then DrawTextColouredBradatro(g, "They offer an alliance.", game.BradatroFont4, 470, 90, Color.LightGreen)
            If blocked Then DrawTextColouredBradatro(g, "No diplomacy is possible with this regime.", game.BradatroFont4, 470, 150, Color.Orange)
        End If
        ' The backdrop is cloned after the title and detail text are drawn and before the sub
        ' parts are added.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        listId = AddSubPart(New ListSubPartClass(ListObj, 8, 430, sel, game, False, "", True, True, 0, True, 100, False, OwnBitmap, 20, 40), 20, 40, 430, 144)
        ' War is disabled when already at war (rel 0) or when blocked.
        warId = AddSubPart(New TextButtonPartClass("Declare War", 180, "", OwnBitmap, 820, 20, blocked Or rel = 0, False, 28, 13, game.BradatroFont4), 820, 20, 180, 28, 1)
        ' When allied (rel 2), the second button leaves the alliance; otherwise it is Peace,
        ' enabled only at war (rel 0).
        If rel = 2 Then
            peaceId = AddSubPart(New TextButtonPartClass("Leave Alliance", 180, "Back to peace.", OwnBitmap, 820, 54, blocked, False, 28, 13, game.BradatroFont4), 820, 54, 180, 28, 1)
        Else
            peaceId = AddSubPart(New TextButtonPartClass("Peace", 180, "Offer peace, or accept their offer.", OwnBitmap, 820, 54, blocked Or rel <> 0, False, 28, 13, game.BradatroFont4), 820, 54, 180, 28, 1)
        End If
        ' An alliance can only start from peace (rel 1).
        allianceId = AddSubPart(New TextButtonPartClass("Alliance", 180, "Offer an alliance, or accept their offer.", OwnBitmap, 820, 88, blocked Or rel <> 1, False, 28, 13, game.BradatroFont4), 820, 88, 180, 28, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim me_ As Integer
        Dim rel As Integer

        me_ = game.Data.Turn
        For i = 0 To SubPartCounter
            ' Strict bounds, so a click on a part's edge misses it; the first part containing the
            ' point handles the click.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                If SubPartID(i) = listId Then
                    ' The value Click returns is used as the regime number; -1 leaves the
                    ' selection as it is.
                    nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                    SubPartFlag(i) = True
                    If nr > -1 Then
                        detailReg = nr
                        View()
                    End If
                    Return wr
                End If
                If SubPartID(i) = closeId Then
                    wr.AddCommand(1, 5)
                    wr.AddCommand(2, 20)
                    wr.AddCommand(4, 44)
                    Return wr
                End If
                ' These guards repeat View's enabling rules, so an action happens only in the
                ' states where its button is enabled.
                If detailReg = -1 Then Return wr
                If game.Data.RegimeObj(detailReg).DipBlock Or game.Data.RegimeObj(me_).DipBlock Then Return wr
                rel = game.Data.RegimeObj(me_).RegimeRel(detailReg)
                Select Case SubPartID(i)
                    Case warId
                        If rel = 0 Then Return wr
                        If MsgBox("Declare war on " & game.Data.RegimeObj(detailReg).Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            game.ProcessingObj.DeclareWar(me_, detailReg, False, False, True)
                        End If
                    Case peaceId
                        If rel = 2 Then
                            ' Leaving an alliance goes through MakePeace, which returns the pair
                            ' to peace.
                            game.ProcessingObj.MakePeace(me_, detailReg)
                        ElseIf rel = 0 Then
                            ' Example: regime 3 clicks Peace while at war with 5. If regime 5 has
                            ' RegimeOffer(3) = 1, peace is made at once; otherwise regime 3 stores
                            ' RegimeOffer(5) = 1, and regime 5 then sees "offers peace".
                            If game.Data.RegimeObj(detailReg).RegimeOffer(me_) = 1 Then
                                game.ProcessingObj.MakePeace(me_, detailReg)
                            Else
                                game.Data.RegimeObj(me_).RegimeOffer(detailReg) = 1
                            End If
                        End If
                    Case allianceId
                        If rel <> 1 Then Return wr
                        ' Same pattern as Peace: accept their alliance offer (2) if one is
                        ' standing, else put our own offer in RegimeOffer.
                        If game.Data.RegimeObj(detailReg).RegimeOffer(me_) = 2 Then
                            game.ProcessingObj.MakeAlliance(me_, detailReg)
                        Else
                            game.Data.RegimeObj(me_).RegimeOffer(detailReg) = 2
                        End If
                End Select
                ' Redraws so the new relation, the new offer text and the button states show
                ' straight away.
                View()
                wr.AddCommand(4, 12)
                wr.AddCommand(4, 44)
                Return wr
            End If
        Next i
        ' A click outside every sub part returns without setting the flag.
        Return wr
    End Function
End Class
