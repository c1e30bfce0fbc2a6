' Runs four turn-event stories for the regime whose turn it is, each reading its tables from the
' "SE_Data" string lists. Two of them roll random changes to that regime's feats: the loss story
' removes (regime, feat) rows when a feat's driving profile sits at or below its loss limit, and
' the gain story adds such rows when a profile reaches a feat's requirement and its tech profile
' is high enough. Both gather their results into one letter and a '#'-joined cinematic text, and
' show nothing to AI regimes, although the changes still apply to them. The other two only build
' input screens: a quality grid for the regime's equipment models with a Confirm button, and a
' director appointment with candidates and a Postpone button. Each screen uses the event from
' CheckGetEventByLib("SE_Present", 517, 0, 0), opens with Helper_TextIntro and ends with
' Helper_TextExtro.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Rolls a chance to lose each feat the current regime holds, where the feat's linked profile
    ''' has fallen to or below the feat's loss limit. Any losses are then reported to a human
    ''' player.
    ''' </summary>
    Public Sub ExecHardcodedStory_RegimeFeat_Lose(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim i, f, j As Integer
        Dim k As String
        Dim datastring As String = "SE_Data"
        Dim ch, reg As Integer
        Dim title, body, bgQuestion, name, job, d, eventname, ry As String
        Dim datalistfieldstringid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        ' Current regime id; feat and profile rows are matched against this id, not against the
        ' Turn index.
        reg = game.Data.RegimeObj(game.Data.Turn).id

        '*** stringlists ***
        Dim stringlist275id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 275, 0, 0))
        Dim stringlist191id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        Dim stringlistcharacterid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist204id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 204, 0, 0))
        stringlist191id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        stringlistcharacterid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist123id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim stringlist160id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 160, 0, 0))
        Dim stringlist289id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 289, 0, 0))
        Dim stringlist148id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 148, 0, 0))
        Dim stringlist144id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 144, 0, 0))
        Dim stringlist184id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 184, 0, 0))
        Dim stringlist188id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 188, 0, 0))
        stringlist160id = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datastring, 160, 0, 0))
        stringlist191id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        stringlistcharacterid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        stringlist123id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim stringlist200id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 200, 0, 0))
        Dim stringlist202id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 202, 0, 0))
        Dim stringlistfeatsid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 387, 0, 0))
        Dim stringlist397id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 397, 0, 0))
        Dim stringlist398id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 398, 0, 0))
        Dim stringlist256id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 256, 0, 0))
        Dim stringlistregimefeatsid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 388, 0, 0))
        Dim stringlistregimeprofileid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 210, 0, 0))
        Dim stringlist157id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 157, 0, 0))
        ry = ""
        k = ""
        Dim stringlistchcurchmodifierid As Integer
        Dim maxloss As Integer = 0
        Dim p As Integer
        p = -1
        ' Walks the regime-feat rows from the end down to row 0, so RemoveRow inside the loop only
        ' shifts rows already visited; going forwards would skip the row after each removal.
        For i = game.Data.StringListObj(stringlistregimefeatsid).Length To 0 Step -1
            ' Each regime-feat row pairs a regime id in column 0 with a feat id in column 1; rows
            ' of other regimes are left untouched.
            f = CInt(Val(game.Data.StringListObj(stringlistregimefeatsid).Data(i, 0)))
            j = CInt(Val(game.Data.StringListObj(stringlistregimefeatsid).Data(i, 1)))
            If f = reg Then
                ' Feat columns read for feat j: 3 is the display name, 5 the name of the profile
                ' that drives the feat, 21 the loss limit.
                name = game.Data.StringListObj(stringlistfeatsid).GetData(0, j, 3)
                eventname = game.Data.StringListObj(stringlistfeatsid).GetData(0, j, 5)
                ' Profile points come from the profile row with this regime in column 0 and the
                ' profile name in column 1, value in column 2; Val turns a missing or non-numeric
                ' entry into 0 points.
                stringlistchcurchmodifierid = CInt(Val(game.Data.StringListObj(stringlistregimeprofileid).GetData2(0, reg, 1, eventname, 2)))
                Dim maxloss2 As Integer
                maxloss2 = CInt(Val(game.Data.StringListObj(stringlistfeatsid).GetData(0, j, 21)))
                ' Feats driven by democracy, meritocracy or autocracy, and feats whose profile
                ' name is empty or one character long, are never lost by this roll.
                If Not (eventname = "democracy" Or eventname = "meritocracy" Or eventname = "autocracy") And eventname.Length > 1 Then
                    If stringlistchcurchmodifierid <= maxloss2 Then
                        ' The chance grows as points drop below the limit. Next(0, 100) yields 0
                        ' to 99, so the test passes for r + 1 of 100 values: limit 10 and points 4
                        ' give r = 7 and an 8% chance, points equal to the limit give r = 1 and
                        ' 2%, and from r = 99 upward the loss is certain.
                        Dim r As Integer = maxloss2 + 1 - stringlistchcurchmodifierid
                        If DrawMod.RandyNumber.Next(0, 100) <= r Then
                            maxloss += 1
                            ' The row goes at once; because the loop runs backwards, rows still to
                            ' be checked keep their indices.
                            game.Data.StringListObj(stringlistregimefeatsid).RemoveRow(i)
                            ' ry gathers the letter paragraphs, k the '#'-separated cinematic
                            ' lines, and p keeps the id of the last feat lost for the extra
                            ' cinematic row below.
                            ry += vbCrLf & vbCrLf & "Profile " & eventname & " was at " & stringlistchcurchmodifierid.ToString & " points and caused us to lose our Regime Feat '" & name & "'. "
                            If k.Length > 0 Then
                                k += "#"
                            End If
                            k += "Lost " & name
                            p = j
                        End If
                    End If
                End If

            End If
        Next
        ' AI regimes lose feats like any other regime but get no screen, so the exit comes after
        ' the loop and before any IO call.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            Exit Sub
        End If

        Call IO_AddClear()
        If ry.Length > 0 Then
            ' Gives titles such as 'Lost 1 Regime Feat' or 'Lost 2 Regime Feats', counted from the
            ' removals above.
            name = "Lost " & maxloss.ToString & " Regime Feat"
            If maxloss > 1 Then
                name += "s"
            End If
            title = name
            'create cinematic
            Dim stringlistcinematicid As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
            ' The cinematic slot comes from the largest value in column 0 of the cinematic list
            ' named by RuleVar 971. It is divided by 10, rounded by CInt with banker's rounding,
            ' then raised by 1: 47 gives 4.7, then 5, then 6, and 45 gives 4.5, then 4, then 5.
            ' The floor of 1 only matters when that result is below 1.
            Dim highest As Integer = game.Data.StringListObj(stringlistcinematicid).GetHighestValue(0, False)
            highest = CInt(highest / 10)
            highest += 1
            If highest < 1 Then
                highest = 1
            End If
            ' The cinematic gets the title and the '#'-joined list k; 15 is passed here where the
            ' gain story passes 11.
            Call Helper_AddCinematic(highest, title, k, "", "", 15, -1, Nothing, -1, -1, "", "")
            ' With the new graphics option on, an extra row is written with the slot times 10 in
            ' column 0, '115' in column 3 and the last lost feat id in column 8; it is skipped
            ' when p is still -1 or is 0.
            If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                Dim newhighest As Integer = highest * 10
                Dim provid As Integer = p
                If provid > 0 Then
                    game.Data.StringListObj(stringlistcinematicid).AddRowWithData(newhighest.ToString, "", "", "115", "", "", "", "", provid.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If
            Call IO_AddClear()
            'get character
            ch = Helper_GetCharacterId(reg, 8, -1, 0, -1)
            job = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 2)
            name = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 3)
            d = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 4)
            bgQuestion = Helper_GetCharacterJobTitle(ch, False, False)
            Call Helper_TextIntro(title, 0, -1, 0)
            body = name & " " & d
            Dim y As Integer = 100
            body = "Sir,"
            body += ry
            ' The letter starts at y = 100; the returned height of 'Sir,' plus all paragraphs
            ' moves y down, so the Helper_TextExtro text is placed directly below it.
            y += IO_AddTextAndReturnHeight(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
            body = Helper_TextExtro(0, True)
            IO_AddText(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Rolls a chance to gain each feat the current regime lacks. A feat qualifies when its driving
    ''' profile has reached the required points and its tech profile meets the required tech value.
    ''' Gains are added as (regime, feat) rows and reported to a human player.
    ''' </summary>
    Public Sub ExecHardcodedStory_RegimeFeat_Gain(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim f, j, rownr As Integer
        Dim ty As String
        Dim p As Integer
        Dim datastring As String = "SE_Data"
        Dim i, reg As Integer
        Dim title, body, bgQuestion, name, job, d, eventname, ry As String
        Dim pointsreq As Integer
        Dim ch As Integer
        Dim datalistfieldstringid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        reg = game.Data.RegimeObj(game.Data.Turn).id

        '*** stringlists ***
        Dim stringlist275id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 275, 0, 0))
        Dim stringlist191id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        Dim stringlistcharacterid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist204id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 204, 0, 0))
        stringlist191id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        stringlistcharacterid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist123id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim stringlist160id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 160, 0, 0))
        Dim stringlist289id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 289, 0, 0))
        Dim stringlist148id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 148, 0, 0))
        Dim stringlist144id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 144, 0, 0))
        Dim stringlist184id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 184, 0, 0))
        Dim stringlist188id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 188, 0, 0))
        stringlist160id = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datastring, 160, 0, 0))
        stringlist191id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        stringlistcharacterid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        stringlist123id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim stringlist200id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 200, 0, 0))
        Dim stringlist202id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 202, 0, 0))
        Dim stringlistfeatsid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 387, 0, 0))
        Dim stringlist397id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 397, 0, 0))
        Dim stringlist398id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 398, 0, 0))
        Dim stringlist256id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 256, 0, 0))
        Dim stringlistregimefeatsid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 388, 0, 0))
        Dim stringlistregimeprofileid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 210, 0, 0))
        Dim stringlist157id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 157, 0, 0))
        ry = ""
        Dim stringlistchcurchmodifierid As Integer
        Dim stringlistchcurchmodifierid2 As Integer
        Dim maxlost As Integer = 0
        ty = ""
        p = -1

        ' Walks every feat definition; the regime-feat list grows inside the loop, but this does
        ' not disturb the loop because it is a separate list.
        For i = 0 To game.Data.StringListObj(stringlistfeatsid).Length
            ' Feat columns: 0 id, 3 name, 5 driving profile name, 20 points required, 22 tech
            ' profile name, 23 tech value required.
            f = CInt(Val(game.Data.StringListObj(stringlistfeatsid).Data(i, 0))) 'id
            name = game.Data.StringListObj(stringlistfeatsid).Data(i, 3) 'feat name
            eventname = game.Data.StringListObj(stringlistfeatsid).Data(i, 5)
            ' Only feats the regime does not hold yet are tried, meaning no row has this regime in
            ' column 0 and this feat in column 1. Feat ids 11, 28 and 29 are excluded from the
            ' roll altogether.
            If game.Data.StringListObj(stringlistregimefeatsid).FindRow2(0, reg, 1, f) = -1 And Not (f = 11 Or f = 28 Or f = 29) Then
                stringlistchcurchmodifierid = CInt(Val(game.Data.StringListObj(stringlistregimeprofileid).GetData2(0, reg, 1, eventname, 2)))
                pointsreq = CInt(Val(game.Data.StringListObj(stringlistfeatsid).Data(i, 20)))
                Dim reqtechmod As String = game.Data.StringListObj(stringlistfeatsid).Data(i, 22)
                Dim reqtechvalue As Integer = CInt(Val(game.Data.StringListObj(stringlistfeatsid).Data(i, 23)))
                Dim proceed As Boolean = True
                Dim techval As Integer
                techval = 0
                ' A feat whose tech profile name is shorter than two characters can never be
                ' gained here. Otherwise the regime's points in that profile must reach
                ' reqtechvalue, so a tech profile at 3 blocks a feat that asks for 4.
                If reqtechmod.Length > 1 Then
                    techval = CInt(Val(game.Data.StringListObj(stringlistregimeprofileid).GetData2(0, reg, 1, reqtechmod, 2)))
                    If techval < reqtechvalue Then proceed = False
                Else
                    proceed = False
                End If
                ' A points requirement of 0 or less also blocks the feat, and that includes an
                ' empty column, which Val reads as 0.
                If pointsreq < 1 Then
                    proceed = False
                End If
                If stringlistchcurchmodifierid >= pointsreq And proceed = True Then
                    If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                        stringlistchcurchmodifierid = stringlistchcurchmodifierid
                    End If
                    ' The chance rises with points above the requirement. Points 12 against a
                    ' requirement of 10 give 3, which passes for rolls 0 to 3 out of 0 to 99, a 4%
                    ' chance; points equal to the requirement give 1 and a 2% chance.
                    stringlistchcurchmodifierid2 = stringlistchcurchmodifierid - pointsreq + 1
                    'get random number
                    If DrawMod.RandyNumber.Next(0, 100) <= stringlistchcurchmodifierid2 Then
                        'add row to stringlist
                        game.Data.StringListObj(stringlistregimefeatsid).AddRowWithData(reg.ToString, f.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                        ' ry, maxlost, ty and p play the same roles here as ry, maxloss, k and p
                        ' do in the loss story.
                        ry += vbCrLf & vbCrLf & "Profile " & eventname & " was at " & stringlistchcurchmodifierid.ToString & " points and caused us to gain Regime Feat '" & name & "'. "
                        maxlost += 1
                        If ty.Length > 0 Then
                            ty += "#"
                        End If
                        ty += "Gained " & name
                        p = f
                        'remove the other reform
                        If f = 11 Then
                            rownr = game.Data.StringListObj(stringlistregimefeatsid).FindRow2(0, reg, 1, 28)
                            If rownr > -1 Then
                                game.Data.StringListObj(stringlistregimefeatsid).RemoveRow(rownr)
                            End If
                            rownr = game.Data.StringListObj(stringlistregimefeatsid).FindRow2(0, reg, 1, 29)
                            If rownr > -1 Then
                                game.Data.StringListObj(stringlistregimefeatsid).RemoveRow(rownr)
                            End If
                        ElseIf f = 28 Then
                            rownr = game.Data.StringListObj(stringlistregimefeatsid).FindRow2(0, reg, 1, 11)
                            If rownr > -1 Then
                                game.Data.StringListObj(stringlistregimefeatsid).RemoveRow(rownr)
                            End If
                            rownr = game.Data.StringListObj(stringlistregimefeatsid).FindRow2(0, reg, 1, 29)
                            If rownr > -1 Then
                                game.Data.StringListObj(stringlistregimefeatsid).RemoveRow(rownr)
                            End If
                        ElseIf f = 29 Then
                            rownr = game.Data.StringListObj(stringlistregimefeatsid).FindRow2(0, reg, 1, 28)
                            If rownr > -1 Then
                                game.Data.StringListObj(stringlistregimefeatsid).RemoveRow(rownr)
                            End If
                            rownr = game.Data.StringListObj(stringlistregimefeatsid).FindRow2(0, reg, 1, 11)
                            If rownr > -1 Then
                                game.Data.StringListObj(stringlistregimefeatsid).RemoveRow(rownr)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' As in the loss story, AI regimes keep their new feats but skip the report.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            Exit Sub
        End If
        Call IO_AddClear()
        If ry.Length > 0 Then
            name = "Gained " & maxlost.ToString & " Regime Feat"
            If maxlost > 1 Then
                name += "s"
            End If
            title = name
            'create cinematic
            Dim stringlistcinematicid As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
            ' The slot is derived as in the loss story, except that the floor of 1 is applied
            ' before adding 1, so the smallest slot here is 2: a highest value of 4 gives
            ' CInt(0.4) = 0, which is raised to 1 and then becomes 2.
            Dim highest As Integer = game.Data.StringListObj(stringlistcinematicid).GetHighestValue(0, False)
            highest = CInt(highest / 10)
            If highest < 1 Then
                highest = 1
            End If
            highest += 1
            ' 11 is passed where the loss story passes 15.
            Call Helper_AddCinematic(highest, title, ty, "", "", 11, -1, Nothing, -1, -1, "", "")
            If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                Dim newhighest As Integer = highest * 10
                Dim provid As Integer = p
                ' Same extra cinematic row as in the loss story, carrying the id of the last feat
                ' gained.
                If provid > 0 Then
                    game.Data.StringListObj(stringlistcinematicid).AddRowWithData(newhighest.ToString, "", "", "115", "", "", "", "", provid.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If
            Call IO_AddClear()
            'get character
            ch = Helper_GetCharacterId(reg, 8, -1, 0, -1)
            job = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 2)
            name = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 3)
            d = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 4)
            bgQuestion = Helper_GetCharacterJobTitle(ch, False, False)
            Call Helper_TextIntro(title, 0, -1, 0)
            body = name & " " & d
            Dim y As Integer = 100
            body = "Sir,"
            body += ry
            ' The letter starts at y = 100 and the closing text follows at the returned height.
            y += IO_AddTextAndReturnHeight(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
            body = Helper_TextExtro(0, True)
            IO_AddText(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If


    End Sub

    ''' <summary>
    ''' Builds a screen where the player sets a quality level from None to Elite for each equipment
    ''' model of the current regime, then confirms all the choices with one button.
    ''' </summary>
    Public Sub ExecHardcodedStory_ModelEval(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim i As Integer
        Dim body As String
        Dim datastring As String = "SE_Data"
        Dim x, ch, reg, c, eventnr, modelnr, technr, groupnr, modnr As Integer
        Dim name, job, d, title, eventname As String
        Dim list As SimpleList
        Dim datalistfieldstringid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        reg = game.Data.RegimeObj(game.Data.Turn).id

        '*** stringlists ***
        Dim stringlist191id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        Dim stringlistcharacterid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist204id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 204, 0, 0))
        stringlist191id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        stringlistcharacterid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist123id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim stringlistregimeprofileid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 210, 0, 0))
        Dim stringlistgroupid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 225, 0, 0))
        Dim stringlistmodelid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 228, 0, 0))
        Dim stringlist148id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 148, 0, 0))
        Dim stringlist144id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 144, 0, 0))
        Dim stringlist184id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 184, 0, 0))
        Dim stringlist188id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 188, 0, 0))

        list = New SimpleList

        'get character
        ch = Helper_GetCharacterId(reg, 5, 13, 0, -1)
        If ch < 1 Then
            ch = Helper_GetCharacterId(reg, 8, 0, 0, -1)
        End If
        ' CHARID and STORYID are stored as hidden screen values before ch is reused inside the
        ' model loop.
        Call IO_AddHidden("CHARID", ch)
        Call IO_AddHidden("STORYID", storyId)

        job = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 2)
        name = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 3)
        d = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 4)
        Dim bgQuestion As String = Helper_GetCharacterJobTitle(ch, False, False)

        title = "Evaluation of Models"

        'add intro
        Call Helper_TextIntro(title, 0, -1, 0)
        body = name & " " & d

        'display screen
        Dim y As Integer = 100
        body = "Sir,"
        body += vbCrLf & vbCrLf
        body += "I'd like your confirmation of our quality level evaluation of a number of equipment models. Keep in mind that 'obsolete' models will be returned to SHQ."
        ' Intro paragraph at y = 100; the model grid starts 100 pixels lower.
        Call IO_AddText(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 60

        y += 40
        ' Event number passed to the Confirm button; the appointment story looks up the same
        ' library event.
        eventnr = CheckGetEventByLib("SE_Present", 517, 0, 0)

        c = 0
        ' A model row is listed only when column 2 holds this regime's id and column 5 is
        ' positive; ch is reused for column 5 and no longer holds the character id.
        For i = 0 To game.Data.StringListObj(stringlistmodelid).Length
            modnr = CInt(Val(game.Data.StringListObj(stringlistmodelid).Data(i, 2)))
            ch = CInt(Val(game.Data.StringListObj(stringlistmodelid).Data(i, 5)))
            If modnr = reg And ch > 0 Then
                ' Model columns: 0 model id, 1 group id, 3 model name, 9 current quality level
                ' from 0 to 5. The group name comes from column 1 of the group-list row for that
                ' group id.
                groupnr = CInt(Val(game.Data.StringListObj(stringlistmodelid).Data(i, 1)))
                modelnr = CInt(Val(game.Data.StringListObj(stringlistmodelid).Data(i, 0)))
                eventname = game.Data.StringListObj(stringlistmodelid).Data(i, 3)
                technr = CInt(Val(game.Data.StringListObj(stringlistmodelid).Data(i, 9)))

                name = game.Data.StringListObj(stringlistgroupid).GetData(0, groupnr, 1)
                ' Model name on the row line and group name 18 pixels lower in the small font,
                ' both 500 pixels wide.
                Call IO_AddText(eventname, 0, y, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Call IO_AddText(name, 3, y + 18, 500, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

                ' Six flags per model, one per level, at x = 300 + level * 80, each with its label
                ' 40 pixels to the right. All six share the group name 'GROUP' plus the row index,
                ' so every model row has its own group.
                For x = 0 To 5
                    c = 0
                    If technr = x Then
                        c = 1
                    End If
                    ' Each flag value packs model and level as modelnr * 10 + x, so model 37 gets
                    ' 370 to 375 and the level is the last digit. c is 1 only for the level equal
                    ' to column 9, so for a model at level 3 the 373 flag is passed 1.
                    Call IO_AddFlag(300 + x * 80, y, "GROUP" & i.ToString, "FLAG", modelnr * 10 + x, 0, c, i, 0)
                    If x = 0 Then
                        body = "None"
                    End If
                    If x = 1 Then
                        body = "Obsl."
                    End If
                    If x = 2 Then
                        body = "Low"
                    End If
                    If x = 3 Then
                        body = "Reg."
                    End If
                    If x = 4 Then
                        body = "High"
                    End If
                    If x = 5 Then
                        body = "Elite"
                    End If
                    Call IO_AddText(body, 340 + x * 80, y + 12, 100, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                Next
                ' Each listed model takes 40 pixels of height.
                y += 40
            End If
        Next

        'add submit button
        y += 30
        ' The button carries 'CONFIRM', the job text read from the character row before ch was
        ' reused, and the event number from above.
        Call IO_AddButton("Confirm orders", 0, y, 300, "CONFIRM", 1, 0, job, eventnr, 0)
        y += 50

        'extro
        body = Helper_TextExtro(0, True)
        Call IO_AddText(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub


    ''' <summary>
    ''' Builds the screen for choosing a director for the entry named through instance1id.
    ''' Candidates are listed by Helper_AppointGeneric, and a Postpone button is added below them.
    ''' </summary>
    Public Sub ExecHardcodedStory_AppointDirector(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim provid As Integer
        Dim eventname As String
        Dim datastring As String = "SE_Data"
        Dim eventnr, ch, regime, candidatenr As Integer
        Dim title, body, name, job, d, bgQuestion As String
        Dim datalistfieldstringid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim list As SimpleList
        regime = game.Data.RegimeObj(game.Data.Turn).id

        '*** stringlists ***
        Dim stringlist191id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        Dim stringlistcharacterid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist204id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 204, 0, 0))
        stringlist191id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 191, 0, 0))
        stringlistcharacterid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 196, 0, 0))
        Dim stringlist123id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim stringlist148id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 148, 0, 0))
        Dim stringlist144id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 144, 0, 0))
        Dim stringlist184id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 184, 0, 0))
        Dim stringlist188id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 188, 0, 0))
        ' Character found with (regime, 8, 0, 0, -1); its row gives name and column 4, and the job
        ' and title are read but not shown.
        ch = Helper_GetCharacterId(regime, 8, 0, 0, -1)
        list = New SimpleList

        'get character
        job = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 2)
        name = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 3)
        d = game.Data.StringListObj(stringlistcharacterid).GetData(0, ch, 4)
        bgQuestion = Helper_GetCharacterJobTitle(ch, False, False)

        'get name
        provid = CInt(Val(game.Data.StringListObj(stringlist184id).GetData(0, instance1id, 1)))
        eventname = game.Data.StringListObj(stringlist188id).GetData(0, provid, 1)
        ' STORYID and INSTANCE1ID are stored as hidden values on this screen.
        Call IO_AddHidden("STORYID", storyId)
        Call IO_AddHidden("INSTANCE1ID", instance1id)

        title = "New director for " & eventname

        Call Helper_TextIntro(title, 0, -1, 0)
        body = name & " " & d
        Dim y As Integer = 100
        body = "Sir,"
        body += vbCrLf & vbCrLf
        body += eventname & " is without leadership. We need to appoint some-one in charge as soon as possible. "
        body += "Which candidate director can count on your blessing?"
        Call IO_AddText(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        ' The request text takes 100 pixels before the candidate list begins.
        y += 80
        y += 20

        'add candidates
        eventnr = CheckGetEventByLib("SE_Present", 517, 0, 0)
        ' Receives the event, 5, the instance id, candidatenr and the current y, and returns the y
        ' below the candidates, where the postpone text goes. candidatenr is never assigned, so it
        ' is passed as 0.
        y = Helper_AppointGeneric(eventnr, 5, instance1id, candidatenr, y)

        body = "Postpone appointment for now"
        Call IO_AddText(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 40

        'decline
        ch = 0
        ' Passed with the Postpone button, together with 'CHOICE', ch set to 0 and the same event
        ' number the candidates use.
        bgQuestion = "Postpone this decision for some time."
        Call IO_AddButton("Postpone", 0, y, 200, "CHOICE", 0, ch, bgQuestion, eventnr, 0)
        y += 50

        'extro
        body = Helper_TextExtro(0, True)
        Call IO_AddText(body, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

End Class
