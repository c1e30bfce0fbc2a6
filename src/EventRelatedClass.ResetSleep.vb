' ResetSleep recalculates the Sleep flag of every regime from a status code and relations stored
' in string lists found in "SE_Data". Vassal, exiled and destroyed regimes with no unit of PreDef
' -1 are forced to sleep. Vassals wake or sleep depending on land borders and relations with other
' regimes. Active AI regimes then get a final check: they wake if they have placed units or
' qualifying rows in list id. Otherwise they sleep, and any vassal that names them as protector or
' master is released.
Partial Public Class EventRelatedClass

    Public Sub ResetSleep()

        Dim stringlist As String = "SE_Data"

        Dim f As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim p As Boolean
        Dim q As Boolean
        Dim r As Integer
        Dim s As Integer
        Dim u As Boolean
        Dim v As Integer
        Dim x As Integer
        Dim y As Integer
        Dim aa As Boolean
        Dim ai As Integer
        Dim ap As Integer
        Dim ar As Integer
        Dim id As Integer
        Dim as1 As Integer
        Dim asList As Integer

        ' Each list is found by its number in "SE_Data". as1 holds a status code per regime id in
        ' column 1 and a key in column 2; id is scanned by regime id in column 8.
        id = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlist, 123, 0, 0))
        as1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlist, 143, 0, 0))
        asList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlist, 275, 0, 0))

        'StringData = 275
        '101, Owner, 1, Name of the DipData (later also with Owner for Specific but mainly only QuickFind is used
        '102, Data type Regime, 2, Property/Bonus Name, 3, Property/Bonus being used

        'StringData = 210
        '101, Data type Regime, 1, Property/Bonus Name, 2, Property/Bonus being used

        f = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlist, 210, 0, 0))

        For i = 1 To game.Data.RegimeCounter

            j = CInt(Val(game.Data.StringListObj(as1).GetData(0, game.Data.RegimeObj(i).id, 1))) '1=active, 2=Vassal, 3=Exile, 4=Destroyed, 5 = statelessRebels

            ' These flags are reset for each regime. aa is a reason to be awake, u a reason to
            ' sleep, and q forces sleep.
            aa = False
            u = False
            q = False

            ' Units are matched on the regime's index i, while the list lookups use
            ' RegimeObj(i).id.
            If j = 2 Or j = 3 Or j = 4 Then
                p = False
                For k = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).Regime = i Then
                        p = True
                    End If
                Next
                If p = False Then
                    q = True
                End If
            End If

            ' The loop also includes k = i. aa is set when a land border exists with a regime at
            ' relation 0 that has a positive dipClear value, or otherwise with an active regime (m
            ' = 1).
            If j = 2 Then

                For k = 1 To game.Data.RegimeCounter
                    m = CInt(Val(game.Data.StringListObj(as1).GetData(0, game.Data.RegimeObj(k).id, 1)))
                    n = CInt(Val(game.Data.StringListObj(asList).GetData3(0, game.Data.RegimeObj(k).id, 1, game.Data.RegimeObj(i).id, 2, "dipClear", 3)))

                    If game.Data.RegimeObj(i).RegimeRel(k) = 0 And n > 0 Then
                        If Helper_LandBorderBetween(game.Data.RegimeObj(k).id, game.Data.RegimeObj(i).id) = True Then
                            aa = True
                        End If
                    Else
                        If m = 1 Then
                            If Helper_LandBorderBetween(game.Data.RegimeObj(k).id, game.Data.RegimeObj(i).id) = True Then
                                aa = True
                            End If
                        End If
                    End If

                    ' u is set by any regime at relation 0 without a positive dipClear value, or
                    ' at relation 1.
                    If game.Data.RegimeObj(i).RegimeRel(k) = 0 And n < 1 Then
                        u = True
                    End If
                    If game.Data.RegimeObj(i).RegimeRel(k) = 1 Then
                        u = True
                    End If
                Next

            End If

            v = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
            ' Column 2 of as1 is a key into list v, which is looked up again on each pass. When it
            ' yields 108, any reason to sleep is cancelled.
            s = CInt(Val(DrawMod.TGame.Data.StringListObj(as1).GetData(0, game.Data.RegimeObj(i).id, 2)))
            r = CInt(Val(DrawMod.TGame.Data.StringListObj(v).GetData(0, s, 1)))
            If r = 108 Then 'only for non-NPC regimes
                u = False
            End If

            ' Exiled, destroyed and active AI regimes always get aa, so the next block never puts
            ' them to sleep. Only q or the AI check below can do that.
            If j = 3 Or j = 4 Then
                aa = True
            End If

            If j = 1 And game.Data.RegimeObj(i).AI = True Then
                aa = True
            End If

            ' A sleeping regime wakes only when aa is set. An awake one sleeps only when aa is
            ' clear and u is set; for example, a vassal with relation 1 to someone but no
            ' qualifying border goes to sleep.
            If game.Data.RegimeObj(i).Sleep = True Then
                If aa = True Then
                    game.Data.RegimeObj(i).Sleep = False
                End If
            Else
                If aa = False And u = True Then
                    game.Data.RegimeObj(i).Sleep = True
                End If
            End If

            ' q is applied after the toggle, so it overrides a wake decision made above.
            If q = True Then
                game.Data.RegimeObj(i).Sleep = True
            End If

            ' This check overrides the earlier result for active AI regimes. x counts units with X
            ' > -1, and y counts rows of list id for this regime whose column 6 is positive.
            If j = 1 And game.Data.RegimeObj(i).AI = True Then

                y = 0
                x = 0

                For k = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).Regime = i And game.Data.UnitObj(k).X > -1 Then
                        x = x + 1
                    End If
                Next

                ' The loop runs from 0 to Length inclusive.
                For k = 0 To game.Data.StringListObj(id).Length
                    If CInt(Val(game.Data.StringListObj(id).Data(k, 8))) = game.Data.RegimeObj(i).id Then
                        If CInt(Val(game.Data.StringListObj(id).Data(k, 6))) > 0 Then y = y + 1
                    End If
                Next

                ' An AI regime that is already awake and has units or rows is left unchanged.
                If (y > 0 Or x > 0) And game.Data.RegimeObj(i).Sleep = True Then

                    game.Data.RegimeObj(i).Sleep = False

                ElseIf y < 1 And x < 1 Then
                    game.Data.RegimeObj(i).Sleep = True

                    ' Index 1 is skipped. Each vassal that names this regime as protector or
                    ' master has that value set to 0, and both regimes set relation 1 toward each
                    ' other.
                    For k = 2 To game.Data.RegimeCounter

                        l = CInt(Val(game.Data.StringListObj(as1).GetData(0, game.Data.RegimeObj(k).id, 1)))

                        If l = 2 Then

                            ar = game.Data.RegimeObj(k).id

                            ap = CInt(Val(game.Data.StringListObj(f).GetData2(0, ar, 1, "protector", 2)))
                            ai = CInt(Val(game.Data.StringListObj(f).GetData2(0, ar, 1, "master", 2)))

                            If ap = game.Data.RegimeObj(i).id Then
                                game.Data.StringListObj(f).SetData2(0, ar, 1, "protector", 2, 0, False)
                            End If
                            If ai = game.Data.RegimeObj(i).id Then
                                game.Data.StringListObj(f).SetData2(0, ar, 1, "master", 2, 0, False)
                            End If

                            game.Data.RegimeObj(k).RegimeRel(i) = 1
                            game.Data.RegimeObj(i).RegimeRel(k) = 1

                        End If
                    Next
                End If
            End If


        Next

    End Sub

End Class
