''' <summary>
''' The model designer (1024 by 768, SFScreenClass with OrderType 47). On the left the base designs
''' the regime may start a model from (ModelIsBase, a model name list, its ModelResearch done), on
''' the right the regime's own models (ModelID 0 or more, ModelRegime the regime). A new model
''' (ProcessingObj.MakeNewSFTypeModel) takes in every researched improvement of the design; a model
''' can take in the improvements researched since it was made as a new version
''' (MakeSFTypeModelImprovement) or as a new mark (MakeSFTypeModelUpgrade). The designer sets the
''' Temp cost and level fields those read: the levels are the number of improvements taken in, the
''' cost the sum of their research UpgradeCost, paid from ResPts or the regime slot of
''' ModelCostType.
''' </summary>
Public Class ModelDesignerWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part ids AddSubPart returned on the last View. HandleMouseClick matches clicks against
    ''' them, so they are set again on each rebuild.
    ''' </summary>
    Dim baseListId As Integer
    Dim modelListId As Integer
    Dim newId As Integer
    Dim improveId As Integer
    Dim upgradeId As Integer
    Dim backId As Integer
    Dim BaseListObj As ListClass
    Dim ModelListObj As ListClass
    ''' <summary>
    ''' SFType index of the chosen base design and of the chosen own model, or -1 when none is
    ''' chosen. View resets either one to -1 when that type no longer shows in its list.
    ''' </summary>
    Dim detailBase As Integer
    Dim detailModel As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768)
        detailBase = -1
        detailModel = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' A base design is listed only when it is flagged as base, has a name list, is free or belongs
    ''' to the regime whose turn it is, and every set slot of ModelResearch 0 to 9 has been
    ''' researched by that regime. Empty slots (-1) are skipped.
    ''' </summary>
    Private Function IsBaseDesign(ByVal t As Integer) As Boolean
        Dim i As Integer
        If Not game.Data.SFTypeObj(t).ModelIsBase Then Return False
        If game.Data.SFTypeObj(t).ModelNameList < 0 Then Return False
        If game.Data.SFTypeObj(t).ModelRegime <> -1 And game.Data.SFTypeObj(t).ModelRegime <> game.Data.Turn Then Return False
        For i = 0 To 9
            If game.Data.SFTypeObj(t).ModelResearch(i) > -1 Then
                If Not game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.SFTypeObj(t).ModelResearch(i)) Then Return False
            End If
        Next i
        Return True
    End Function

    ''' <summary>
    ''' View tests this only after IsBaseDesign fails, so a type can never appear in both lists.
    ''' </summary>
    Private Function IsOwnModel(ByVal t As Integer) As Boolean
        Return game.Data.SFTypeObj(t).ModelID >= 0 And game.Data.SFTypeObj(t).ModelRegime = game.Data.Turn And Not game.Data.SFTypeObj(t).ModelIsBase
    End Function

    ''' <summary>
    ''' Counts the researched improvements type t has not taken in and sums their UpgradeCost.
    ''' </summary>
    Private Function NewImprovements(ByVal t As Integer, ByRef tCost As Integer) As Integer
        Dim r As Integer
        Dim n As Integer
        tCost = 0
        n = 0
        ' A research counts only when the type has not taken it in (ModelLastState 0), it has an
        ' improve event for it, and the current regime has researched it. Costs of 0 or below add
        ' nothing. For example, two qualifying researches with UpgradeCost 30 and -5 give 2
        ' improvements for 30.
        For r = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(t).ModelLastState(r) = 0 And game.Data.SFTypeObj(t).ModelImproveEvent(r) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(r) Then
                    n = n + 1
                    If game.Data.ResearchObj(r).UpgradeCost > 0 Then tCost = tCost + game.Data.ResearchObj(r).UpgradeCost
                End If
            End If
        Next r
        Return n
    End Function

    ''' <summary>
    ''' The points type t's cost is paid from.
    ''' </summary>
    Private Function Available(ByVal t As Integer) As Integer
        ' A ModelCostType of -1 pays from research points. Any other value is used as the index
        ' into the regime's RegimeSlot.
        If game.Data.SFTypeObj(t).ModelCostType = -1 Then Return game.Data.RegimeObj(game.Data.Turn).ResPts
        Return game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(t).ModelCostType)
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim sel2 As Integer
        Dim n As Integer
        Dim cost As Integer
        Dim canNew As Boolean
        Dim canImprove As Boolean

        ' Rebuilds both lists and every sub-part from scratch. Each selection change and each
        ' model made calls this again.
        RemoveAllSubParts()
        BaseListObj = New ListClass
        ModelListObj = New ListClass
        sel = -1
        sel2 = -1
        For i = 0 To game.Data.SFTypeCounter
            If IsBaseDesign(i) Then
                BaseListObj.add(game.Data.SFTypeObj(i).Name, i)
                ' The row of a chosen type is only known when it is found during the pass. If it
                ' is not found, the selection is cleared below.
                If i = detailBase Then sel = BaseListObj.ListCount
            ElseIf IsOwnModel(i) Then
                ModelListObj.add(game.Data.SFTypeObj(i).Name, i, "level " & Trim(Str(game.Data.SFTypeObj(i).ModelLevel)))
                If i = detailModel Then sel2 = ModelListObj.ListCount
            End If
        Next i
        If sel = -1 Then detailBase = -1
        If sel2 = -1 Then detailModel = -1

        NewBackGroundAndClearAll(1024, 768)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 768)
        DrawTextColouredBradatro(g, "Model Designer", game.BradatroFont1, 30, 20, Color.White, True)
        DrawTextColouredBradatro(g, game.Data.RegimeObj(game.Data.Turn).Name & " has " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts)) & " points.", game.BradatroFont3, 30, 64, Color.LightGray)
        DrawTextColouredBradatro(g, "Designs", game.BradatroFont3, 30, 100, Color.White)
        DrawTextColouredBradatro(g, "Your models", game.BradatroFont3, 520, 100, Color.White)

        ' The Temp fields are written to the chosen types here, before any button can act on them.
        canNew = False
        If detailBase > -1 Then
            n = NewImprovements(detailBase, cost)
            game.Data.SFTypeObj(detailBase).TempNewLevels = n
            game.Data.SFTypeObj(detailBase).TempNewCost = cost
            ' A new model needs only enough points. Unlike the version and mark buttons, it is
            ' allowed with zero improvements.
            canNew = cost <= Available(detailBase)
            DrawTextColouredBradatro(g, game.Data.SFTypeObj(detailBase).Name & ": a new model with " & Trim(Str(n)) & " improvements costs " & Trim(Str(cost)) & ".", game.BradatroFont4, 30, 560, Color.White)
        End If
        canImprove = False
        If detailModel > -1 Then
            n = NewImprovements(detailModel, cost)
            ' Version and mark read the same cost and level count.
            game.Data.SFTypeObj(detailModel).TempImproveCost = cost
            game.Data.SFTypeObj(detailModel).TempUpgradeCost = cost
            game.Data.SFTypeObj(detailModel).TempUpgradeLevels = n
            ' Improving needs at least one new improvement and enough points. For example, 2
            ' improvements costing 30 with 25 points available leaves both buttons disabled.
            canImprove = n > 0 And cost <= Available(detailModel)
            If n > 0 Then
                DrawTextColouredBradatro(g, game.Data.SFTypeObj(detailModel).Name & ": " & Trim(Str(n)) & " new improvements for " & Trim(Str(cost)) & ".", game.BradatroFont4, 520, 560, Color.White)
            Else
                DrawTextColouredBradatro(g, game.Data.SFTypeObj(detailModel).Name & ": no new improvements researched.", game.BradatroFont4, 520, 560, Color.Orange)
            End If
            If Not IsNothing(game.Data.SFTypeObj(detailModel).Description) Then
                DrawTextColouredConsoleMultiline(g, game.Data.SFTypeObj(detailModel).Description, game.BradatroFont4, 520, 580, Color.LightGray, 480, 110, False)
            End If
        End If
        If detailBase > -1 Then
            If Not IsNothing(game.Data.SFTypeObj(detailBase).Description) Then
                DrawTextColouredConsoleMultiline(g, game.Data.SFTypeObj(detailBase).Description, game.BradatroFont4, 30, 580, Color.LightGray, 460, 110, False)
            End If
        End If
        ' The background is copied before the sub-parts are added, so the lists and buttons are
        ' drawn over it.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        baseListId = AddSubPart(New ListSubPartClass(BaseListObj, 25, 460, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 30, 126), 30, 126, 460, 416)
        modelListId = AddSubPart(New ListSubPartClass(ModelListObj, 25, 470, sel2, game, False, "", True, True, 0, False, 80, False, OwnBitmap, 520, 126), 520, 126, 470, 416)
        ' Each button is disabled when its action is not possible right now.
        newId = AddSubPart(New TextButtonPartClass("New Model", 180, "Make a new model from the chosen design.", OwnBitmap, 30, 716, Not canNew, False, 34, 14, game.BradatroFont3), 30, 716, 180, 34, 1)
        improveId = AddSubPart(New TextButtonPartClass("New Version", 180, "Improve the chosen model into a new version.", OwnBitmap, 230, 716, Not canImprove, False, 34, 14, game.BradatroFont3), 230, 716, 180, 34, 1)
        upgradeId = AddSubPart(New TextButtonPartClass("New Mark", 180, "Improve the chosen model into a new mark.", OwnBitmap, 430, 716, Not canImprove, False, 34, 14, game.BradatroFont3), 430, 716, 180, 34, 1)
        backId = AddSubPart(New TextButtonPartClass("Back", 200, "", OwnBitmap, 800, 716, False, False, 34, 14, game.BradatroFont3), 800, 716, 200, 34, 1)
    End Sub

    Private Function Leave() As WindowReturnClass
        Dim wr As New WindowReturnClass
        ' Clears OrderType before returning the window command. RuleVar(839) picks which of the
        ' two commands is sent.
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
        Dim cost As Integer

        ' Hit tests use strict bounds, so a click exactly on an edge misses. Only the first
        ' sub-part hit is handled.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case baseListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ' The value Click returns is taken directly as the SFType index, and -1
                        ' means no row was hit.
                        If nr > -1 Then
                            detailBase = nr
                            View()
                        End If
                    Case modelListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailModel = nr
                            View()
                        End If
                    Case newId
                        If detailBase = -1 Then Return wr
                        ' Cost is computed again at click time, so the action is refused if points
                        ' fell short after the last View.
                        NewImprovements(detailBase, cost)
                        If cost > Available(detailBase) Then Return wr
                        game.ProcessingObj.MakeNewSFTypeModel(detailBase)
                        ' The made model is taken to be the last SFType, and it becomes the chosen
                        ' model so that its list row is selected.
                        detailModel = game.Data.SFTypeCounter
                        View()
                    Case improveId, upgradeId
                        If detailModel = -1 Then Return wr
                        ' The same checks as canImprove. The Temp fields the action reads come
                        ' from the last View.
                        If NewImprovements(detailModel, cost) = 0 Or cost > Available(detailModel) Then Return wr
                        If SubPartID(i) = improveId Then
                            game.ProcessingObj.MakeSFTypeModelImprovement(detailModel)
                        Else
                            game.ProcessingObj.MakeSFTypeModelUpgrade(detailModel)
                        End If
                        ' Whichever action ran, the type at SFTypeCounter becomes the chosen
                        ' model.
                        detailModel = game.Data.SFTypeCounter
                        View()
                    Case backId
                        Return Leave()
                End Select
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
