''' <summary>
''' The table of the statistics screen (StatsScreenClass, screen 9): a row for each regime and each
''' round played, with the troops it had (SPresent), killed (SKills) and lost (SLoss) and the items
''' it produced (SProd) that round, each summed over the types. The first row names the columns.
''' </summary>
Public Class StatsWindowClass
    Inherits WindowClass

    Public ListObj As ATListClass

    Public Sub New(ByRef tGame As GameClass, ByVal tw As Integer, ByVal th As Integer)
        MyBase.New(tGame, tw, th, -1, tGame.BACKGROUND2BRADATRO)
        Dim reg, r, i As Integer
        Dim present, kills, loss, prod As Integer

        BackBitmap = OwnBitmap.Clone
        ListObj = New ATListClass
        ListObj.add("Regime, round", -1, "Present", "Kills", "Losses", "Produced")
        For reg = 0 To game.Data.RegimeCounter
            For r = 1 To game.Data.Round
                present = 0
                kills = 0
                loss = 0
                prod = 0
                For i = 0 To game.Data.SFTypeCounter
                    present += game.Data.RegimeObj(reg).SPresent(i, r)
                    kills += game.Data.RegimeObj(reg).SKills(i, r)
                    loss += game.Data.RegimeObj(reg).SLoss(i, r)
                Next
                For i = 0 To game.Data.ItemTypeCounter
                    prod += game.Data.RegimeObj(reg).SProd(i, r)
                Next
                ListObj.add(game.Data.RegimeObj(reg).Name & ", round " & Trim(Str(r)), reg, Trim(Str(present)), Trim(Str(kills)), Trim(Str(loss)), Trim(Str(prod)))
            Next
        Next
        AddSubPart(New ATListSubPartClass(ListObj, Int((th - 40) / 16) - 3, tw - 40, -1, game, False, "", False, False, 0, True, 400, True, OwnBitmap, 20, 20), 20, 20, tw - 40, th - 40, 0)
    End Sub
End Class
