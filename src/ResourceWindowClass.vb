''' <summary>
''' The resource bar across the top of the classic play screen (35 high): the regime, the round and
''' the regime's stocks, its political points (ResPts) and every regime slot an item type fills.
''' PlayScreenClass gives it the width up to the right-hand column, or the whole width (with
''' tExtraWidth 220) when the production overview or OrderType 24 leaves no right-hand column.
''' </summary>
Public Class ResourceWindowClass
    Inherits WindowClass

    Dim w As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tExtraWidth As Integer)
        MyBase.New(tGame, tGame.ScreenWidth - 220 + tExtraWidth, 35)
        w = tGame.ScreenWidth - 220 + tExtraWidth
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim x As Integer
        Dim i As Integer
        Dim j As Integer
        Dim slot As Integer
        Dim shown As Boolean
        Dim s As String
        Dim tsize As SizeF

        NewBackGroundAndClearAll(w, 35)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, 35, 20, 20, 25, 255)
        drawLine(g, 0, 34, w, 34, 90, 90, 100, 255)
        If game.Data.Turn < 0 Or game.Data.Turn > game.Data.RegimeCounter Then
            g.Dispose()
            Exit Sub
        End If

        s = game.Data.RegimeObj(game.Data.Turn).Name & "   Round " & Trim(Str(game.Data.Round))
        DrawTextColouredBradatro(g, s, game.BradatroFont3, 10, 8, Color.White, True)
        tsize = g.MeasureString(s, game.BradatroFont3)
        x = 30 + CInt(tsize.Width)

        s = "PP: " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts))
        DrawTextColouredBradatro(g, s, game.BradatroFont4, x, 10, Color.LightGreen)
        AddMouse(New Rectangle(x, 0, CInt(g.MeasureString(s, game.BradatroFont4).Width), 35), "Political points", "Spent on research, officers, new units and buildings.")
        x = x + CInt(g.MeasureString(s, game.BradatroFont4).Width) + 20

        ' Each regime slot is shown once, under the name of the first item type that fills it.
        For i = 0 To game.Data.ItemTypeCounter
            slot = game.Data.ItemTypeObj(i).IsRegimeSlot
            If slot > -1 And slot <= 499 Then
                shown = False
                For j = 0 To i - 1
                    If game.Data.ItemTypeObj(j).IsRegimeSlot = slot Then shown = True
                Next j
                If Not shown And x < w - 60 Then
                    s = game.Data.ItemTypeObj(i).Name & ": " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(slot)))
                    DrawTextColouredBradatro(g, s, game.BradatroFont4, x, 10, Color.White)
                    x = x + CInt(g.MeasureString(s, game.BradatroFont4).Width) + 20
                End If
            End If
        Next i
        g.Dispose()
    End Sub
End Class
