' Builds three choice screens for the regime whose turn it is: appointing an advisor from
' nominated characters, retuning an organisation's task priorities with sliders, and picking an
' organisation's Discovery Focus tech group. Helper_AppointGeneric does the appointment layout: it
' scans the character list for the current faction, forms a candidate set, lets
' Helper_WeighNominations shape the nominees, draws each nominee with Appoint and Dismiss buttons,
' and lists the rest in a side table. ExecHardcodedStory_AppointAdvisor wraps it with job type 6
' and adds a Postpone option. The priority and focus screens find the organisation's advisor,
' falling back to the faction leader, then draw their controls. Every screen stores STORYID and
' INSTANCE1ID as hidden fields and stacks its elements down a running y coordinate.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws nominees in a column starting at (tx, ty) and non-nominated candidates in a second
    ''' column at tx + 520. It returns the larger of the two column bottoms so the caller can keep
    ''' drawing below both. eventnr is attached to every Appoint and Dismiss button.
    ''' </summary>
    Public Function Helper_AppointGeneric(ByVal eventnr As Integer, ByVal jobType As Integer, ByVal jobSpecific As Integer, ByVal tx As Integer, ByVal ty As Integer) As Integer
        Dim charId As Integer
        Dim facId As Integer
        Dim priorId As Integer
        Dim leaderCount As Integer
        Dim maxPersonCount As Integer
        Dim n1 As String
        Dim n2 As String
        Dim n3 As String
        Dim canAppoint As Integer
        Dim compuLevel As Integer
        Dim feudalLevel As Integer
        Dim facEntry As Integer
        Dim facRanking As Integer
        Dim techSpecialTitle As String
        Dim techTitle As String
        Dim compoSpecialTitle As String
        Dim compoTitle As String
        Dim leadSpecialTitle As String
        Dim leadTitle As String
        Dim stringlistId As Integer
        Dim Ct As Integer
        Dim Cus As Integer
        Dim Cuf As Integer
        Dim Nt As Integer
        Dim Nus As Integer
        Dim Nuf As Integer
        Dim Ptc As Integer
        Dim Pq As Integer
        Dim Pl As Integer
        Dim x As Integer
        Dim xR As Integer
        Dim yR As Integer
        Dim j As Integer
        Dim Ht As Integer
        Dim Hus As Integer
        Dim Huf As Integer
        Dim facHerosId As Integer
        Dim facHeroCount As Integer
        Dim i As Integer
        Dim i4 As Integer
        Dim thisranking As Integer
        Dim enabledDesignFocus As Boolean
        Dim SimList1 As SimpleList
        Dim SimList2 As SimpleList
        Dim id As Integer
        Dim A As String
        Dim B As String
        Dim C As String
        Dim opId As Integer
        Dim epj As Integer
        Dim limit As Integer
        Dim priorEntry As Integer
        Dim priorEntry2 As Integer
        Dim r As Integer
        Dim jj As Integer
        Dim jId2 As Integer
        Dim prestige1 As Integer
        Dim prestige2 As Integer
        Dim additionCost As Integer
        Dim techLevel As Integer
        Dim powerHead As Integer
        Dim charHeroesId As Integer
        Dim stringlistId2 As Integer
        Dim feudalRank As Integer
        Dim compuRank As Integer
        ' Seeded with the round number, so within one round the same scan gives candidates the
        ' same random weights.
        Dim ran2 As New Random(game.Data.Round)
        Dim leadComRank As Integer
        Dim lawComRank As Integer
        Dim commRank1 As Integer

        ' stringlistId is the character list, read by row in the scan and by character id
        ' afterwards. Cus holds per-faction settings, read by faction id and key name.
        stringlistId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196))
        Cus = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210))

        ' x and yR keep the starting position because ty is moved down by the nominee rows, while
        ' the side table must start at the original top.
        x = tx : yR = ty

        SimList1 = New SimpleList
        SimList2 = New SimpleList

        ' Pq is the event opened by the portrait and by the clickable rows of the side table.
        Pq = CheckGetEventByLib("SE_Present", 531)

        facId = game.Data.RegimeObj(game.Data.Turn).id

        ' With politics off, all three stay 0. That means no Syndic Computer note, no Feudal Code
        ' block, and a virtus threshold of 0 in the cost test below.
        compuLevel = 0 : feudalLevel = 0
        Dim virtus As Integer = 0
        If game.EventRelatedObj.Helper_PolticsEnabled Then
            compuLevel = Val(game.Data.StringListObj(Cus).GetData2(0, facId, 1, "compuLevel", 2))
            feudalLevel = Val(game.Data.StringListObj(Cus).GetData2(0, facId, 1, "feudalLevel", 2))
            virtus = Val(game.Data.StringListObj(Cus).GetData2(0, facId, 1, "virtus", 2))
        End If

        enabledDesignFocus = Helper_PolticsEnabled()

        ' Prestige of the job being filled. Each candidate is measured against it using the
        ' prestige of the job they currently hold.
        priorEntry = Helper_Get_Job_Prestige(jobType, -1, jobSpecific)

        ' The loop bound is inclusive of Length. Rows whose column 5 faction differs from the
        ' regime on turn are skipped before any other work.
        For i = 0 To game.Data.StringListObj(stringlistId).Length ' search all chars
            charId = Val(game.Data.StringListObj(stringlistId).Data(i, 0))
            facEntry = Val(game.Data.StringListObj(stringlistId).Data(i, 5))
            facRanking = Val(game.Data.StringListObj(stringlistId).Data(i, 6))
            techLevel = Val(game.Data.StringListObj(stringlistId).Data(i, 7))
            If facEntry <> facId Then Continue For
            techTitle = game.Data.StringListObj(stringlistId).GetData(0, charId, 4)

            ' When design focus is off or the designer value is below 231, only characters whose
            ' ranking is 1 become candidates; there is no prestige test.
            If Not enabledDesignFocus Or CInt(Val(game.Data.Designer)) < 231 Then ' simply pick
                If facRanking = 1 Then
                    ' SimList1 gets a random weight from 0 to 99 for the nomination step. SimList2
                    ' records the same id with weight 1 so it can become the not-nominated list.
                    SimList1.Add(charId, ran2.Next(0, 100))
                    SimList2.Add(charId, 1)
                End If
            Else
                ' Only rankings 1 to 10, excluding 8, are considered. A ranking-1 character passes
                ' both tests below whatever its cost.
                If enabledDesignFocus And facRanking >= 1 And facRanking <= 10 And facRanking <> 8 Then
                    prestige1 = Helper_Get_Job_Prestige(facRanking, charId, techLevel)
                    ' additionCost is the prestige gain from moving to the new job. The gain is
                    ' scaled by column 47 over 50, then by the internal faction ranking over 50.
                    ' The default ranking of 50 leaves it unchanged. Example: gain 20 with column
                    ' 47 = 75 gives 30; with virtus 500 the threshold is 25, so the character
                    ' qualifies.
                    additionCost = priorEntry - prestige1
                    If additionCost > 0 Or facRanking = 1 Then
                        powerHead = Val(game.Data.StringListObj(stringlistId).Data(i, 47))
                        charHeroesId = Val(game.Data.StringListObj(stringlistId).Data(i, 13))
                        thisranking = 50 : If charHeroesId > 0 Then thisranking = republicaObj.Helper_GetInternalFactionRanking(charId)
                        additionCost = additionCost * powerHead / 50
                        additionCost = additionCost * thisranking / 50
                        If additionCost >= 50 * virtus / 1000 Or facRanking = 1 Then
                            SimList1.Add(charId, ran2.Next(0, 100))
                            SimList2.Add(charId, 1)
                        End If
                    End If
                End If
            End If
        Next i
        ' Whatever remains in SimList1 after weighing is the nominee set. Each nominee gets +100
        ' weight and is removed from SimList2, leaving SimList2 with only the candidates that were
        ' passed over.
        Helper_WeighNominations(SimList1, jobType, jobSpecific)
        ' Counter is the last valid index, so -1 means the list is empty. Both lists are checked
        ' that way further down.
        For i = 0 To SimList1.Counter
            SimList1.Weight(i) += 100
            SimList2.Remove(SimList1.Id(i))
        Next i

        ' Nominees are looked up again by character id, because SimList1 no longer matches the row
        ' order of the scan.
        For i = 0 To SimList1.Counter
            charId = SimList1.Id(i)
            facEntry = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 5))
            facRanking = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 6))
            techLevel = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 7))

            n1 = game.Data.StringListObj(stringlistId).GetData(0, charId, 2)
            n2 = game.Data.StringListObj(stringlistId).GetData(0, charId, 3)
            n3 = game.Data.StringListObj(stringlistId).GetData(0, charId, 4)
            leaderCount = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 12))

            CT = Helper_GetCharacterTechnicalRating(charId)
            Cuf = Helper_GetCharacterCommandRating(charId)
            Ht = Helper_GetCharacterInterpersonalRating(charId)

            ' The portrait sits at x 0 on the nominee's first line, while text starts at x 100.
            Helper_AddPortraitUdsCode(charId, 0, ty, 70, 98, facId, 0, "CHARID", charId, Pq)

            ' The full name is n1 (only if non-empty), n2 and n3. The job title is added in
            ' brackets only when design focus is on.
            A = "" : If n1.Length > 0 Then A &= n1 + " "
            A &= n2 + " " + n3
            If enabledDesignFocus Then
                A &= " (" & Helper_GetCharacterJobTitle(charId, True, True) & ")"
            End If
            B = "Click to appoint this character as an advisor"
            IO_AddText(A, 100, ty - 5, 675, IO_ColNr.Black, IO_FontNr.RegularBigger)
            ' Vertical budget per nominee: 22 for the name, 20 for the rating bars, 25 for the
            ' suitability line (45 more with a promise line), and 50 for the buttons.
            ty += 22
            IO_AddTemporaryPic(100, ty + 5, 85, 14, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 255, 0))
            A = "TR: " & CT.ToString : IO_AddText(A, 100 + 5, ty - 1, 250, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddTemporaryPic(200, ty + 5, 85, 14, "shadow/random/whiteblock3.png", Color.FromArgb(100, 0, 255, 255))
            A = "CR: " & Cuf.ToString : IO_AddText(A, 200 + 5, ty - 1, 250, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddTemporaryPic(300, ty + 5, 85, 14, "shadow/random/whiteblock3.png", Color.FromArgb(100, 255, 255, 0))
            A = "IPR: " & Ht.ToString : IO_AddText(A, 300 + 5, ty - 1, 250, IO_ColNr.Black, IO_FontNr.Regular)
            ty += 20

            Ptc = Helper_GetCharacterSuitabilityRating(charId, jobType, jobSpecific)
            A = "Suitability Rating: " + Ptc.ToString

            ' In the political mode the suitability line also shows current and new prestige.
            ' Column 11 selects a promise kind and column 30 holds the previous prestige that kind
            ' 1 is judged against.
            If game.EventRelatedObj.Helper_PolticsEnabled And CInt(Val(game.Data.Designer)) >= 231 Then
                commRank1 = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 11))
                priorEntry2 = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 30))
                prestige1 = Helper_Get_Job_Prestige(jobType, charId, jobSpecific)
                prestige2 = Helper_Get_Job_Prestige(facRanking, charId, techLevel)
                A &= ", CurPr: " & prestige2.ToString : A &= ", NewPr: " & prestige1.ToString
                IO_AddText(A, 100, ty - 1, 750, IO_ColNr.Black, IO_FontNr.Regular)
                A = ""
                If commRank1 > 0 Then A &= "PrevPr: " & priorEntry2.ToString
                ' Kind 1 is kept only if the new job is strictly more prestigious. Example:
                ' previous 40 and new 45 gives KEEP, while new 40 gives BREAK. Kind 2 is reported
                ' as kept with no comparison.
                If commRank1 = 1 Then
                    If prestige1 > priorEntry2 Then
                        A &= " [KEEP Better Job Promise]"
                    Else
                        A &= " [BREAK Better Job Promise]"
                    End If
                ElseIf commRank1 = 2 Then
                    A &= " [KEEP Any Job Promise]"
                End If

                ' Any promise text is longer than one character. With no text, only the 25-pixel
                ' gap is added.
                If A.Length > 1 Then
                    ty += 20
                    IO_AddText(A, 100, ty - 1, 750, IO_ColNr.Black, IO_FontNr.Regular)
                    ty += 25

                Else
                    ty += 25
                End If
            Else
                IO_AddText(A, 100, ty - 1, 750, IO_ColNr.Black, IO_FontNr.Regular)
                ty += 25
            End If

            ' canAppoint is passed to the button as 1 when it should not be usable, with B giving
            ' the tooltip reason.
            canAppoint = 0
            ' Data1 is treated as the PP price of appointing this nominee; a value of 0 or less
            ' gives a plain Appoint button.
            If SimList1.Data1(i) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResPts < SimList1.Data1(i) Then
                    canAppoint = 1 ' no money
                    B = "You do not have the " + SimList1.Data1(i).ToString + " PP required."
                End If
                ' The Syndic Computer note is added to whatever B already says, including the
                ' no-money message.
                If compuLevel > 0 Then B &= " Note that appointing costs extra PP because the Syndic Computer does not approve of this choice."
                ' The Feudal Code replaces B entirely and blocks the appointment even when PP
                ' would suffice.
                If feudalLevel > 0 Then B = " Note that appointing is not possible due to the Feudal Code." : canAppoint = 1
                IO_AddButton("Appoint [" & SimList1.Data1(i).ToString & " PP]", 100, ty, 150, "CHOICE", charId, canAppoint, B, eventnr, 3)
                ' The price is stored as PPCOST followed by the character id, so the choice can be
                ' charged later. Free appointments store 0.
                IO_AddHidden("PPCOST" & SimList1.Id(i).ToString, SimList1.Data1(i))
            Else
                IO_AddButton("Appoint", 100, ty, 150, "CHOICE", charId, 0, B, eventnr)
                IO_AddHidden("PPCOST" & SimList1.Id(i).ToString, 0)
            End If
            canAppoint = 0
            B = "If you dismiss the Leader a new Nomination will be made. However if the Leader belongs to a Faction, this Faction will not like you dismissed their candidate."
            ' Dismissing costs 2 PP, or 40 when the faction has law 109.
            r = 2 : If game.EventRelatedObj.Helper_HasLaw(109, facId) Then r = 40
            If game.Data.RegimeObj(game.Data.Turn).ResPts < r Then
                canAppoint = 1 ' no money
                B = "You do not have the " + r.ToString + " PP required."
            End If
            ' Without leftover candidates a dismissal could not produce a different nominee, so
            ' the button is blocked.
            If SimList2.Counter = -1 Then
                canAppoint = 1
                B = "There are no alternative candidates... Thus dismissing makes no sense."
            End If
            ' An active Syndic Computer (compuLevel of 1 or more) blocks Dismiss regardless of PP
            ' or leftover candidates.
            If compuLevel < 1 Then
                IO_AddButton("Dismiss [" & r.ToString & "pp]", 255, ty, 150, "DISMISS", charId, canAppoint, B, eventnr, 3)
            Else
                B = "Syndic Computer nominations are final. For this moment in time at least. But don't expect it to change its mind much."
                IO_AddButton("Dismiss [" & r.ToString & "pp]", 255, ty, 150, "DISMISS", charId, 1, B, eventnr, 3)

            End If
            ty += 50
        Next i

        ' i4 keeps the bottom of the nominee column. The side table restarts at the original top,
        ' 520 pixels to the right.
        i4 = ty
        tx = x + 520 : ty = yR

        If SimList2.Counter > -1 Then ' add opponent table
            ' The background height grows with the entry count. For example, 3 entries (Counter 2)
            ' give 20 × 6 = 120 pixels.
            IO_AddTemporaryPic(tx - 15, ty, 320, 20 * (SimList2.Counter + 4), "shadow/random/whiteblock3.png", Color.FromArgb(30, 0, 0, 0))
            ty += 10
            A = "Leaders that were not nominated:" : IO_AddText(A, tx, ty, 800, IO_ColNr.Black, IO_FontNr.Regular)
            ty += 10

            For i = 0 To SimList2.Counter
                charId = SimList2.Id(i)
                facEntry = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 5))
                facRanking = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 6))
                n1 = game.Data.StringListObj(stringlistId).GetData(0, charId, 2)
                n2 = game.Data.StringListObj(stringlistId).GetData(0, charId, 3)
                n3 = game.Data.StringListObj(stringlistId).GetData(0, charId, 4)
                leaderCount = Val(game.Data.StringListObj(stringlistId).GetData(0, charId, 12))

                CT = Helper_GetCharacterTechnicalRating(charId)
                Cuf = Helper_GetCharacterCommandRating(charId)
                Ht = Helper_GetCharacterInterpersonalRating(charId)

                ' Side entries show only n2 and n3, and are drawn in a smaller font.
                A = "-"
                A &= n2 + " " + n3
                ty += 20
                Ptc = Helper_GetCharacterSuitabilityRating(charId, jobType, jobSpecific)
                A &= " (Suitability: " & Ptc.ToString & ")"
                IO_AddText(A, tx, ty - 1, 800, IO_ColNr.Black, IO_FontNr.Small)
                ' A transparent event picture over the row makes the whole entry clickable to open
                ' the info event with this character's id.
                IO_AddEventPic(tx, ty, 300, 15, -1, "Click for more Leader info", Pq, "CHARID", charId)
            Next
            ty += 30
        End If

        ' Returns whichever column ends lower.
        If ty > i4 Then i4 = ty
        Return i4
    End Function

    ''' <summary>
    ''' instance1id is passed through as the job-specific value of advisor job type 6. instance2id
    ''' is not read.
    ''' </summary>
    Sub ExecHardcodedStory_AppointAdvisor(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim cc2 As Integer
        Dim bangSe As String = "SE_Data"
        Dim chstDip As Integer
        Dim choPic As Integer
        Dim charaId1 As Integer
        Dim facId1 As Integer
        Dim charaId1No As Integer
        Dim writTit As String
        Dim noms1 As String
        Dim noms2 As String
        Dim noms3 As String
        Dim noms4 As String
        Dim topi2 As String
        Dim targLead As Integer
        Dim targPa As String
        Dim simli1 As SimpleList
        Dim facResourcePointId As Integer
        Dim chstCare As Integer
        Dim chstMass As Integer
        Dim facCharistmaLevelId As Integer
        Dim YesNoDecisionPromis As Integer
        Dim thiChoiId As Integer
        Dim chstIcons As Integer
        Dim thiChoiNN As Integer
        Dim stringlistId As Integer
        Dim advisorCharId As Integer
        Dim chstCare2 As Integer
        Dim chstMass2 As Integer
        Dim stringlistId2 As Integer
        Dim chstPerson As Integer
        Dim branAlli As Integer
        Dim chstProd As Integer
        Dim chstScence As Integer
        Dim chstResearch As Integer
        Dim chstBusin As Integer
        Dim advisorId As Integer
        Dim facAdvisorCount As Integer
        Dim facAdvisorMax As Integer
        Dim facHerosId As Integer

        Dim advisorJobTitle As String

        thiChoiNN = CheckStringlistID("SE_IO", 158)

        facId1 = game.Data.RegimeObj(game.Data.Turn).id

        chstResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 191))
        facResourcePointId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 204))
        chstResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 191))
        chstCare = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 196))
        chstPerson = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 210))

        branAlli = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 123))
        chstIcons = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 148))
        chstProd = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 144))
        chstBusin = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 184))
        chstScence = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 188))

        ' The names and job title read below come from the character returned for category 8 of
        ' the faction.
        facCharistmaLevelId = Helper_GetCharacterId(facId1, 8, 0, 0)

        ' The current and maximum advisor counts come from the per-faction settings list. They
        ' only change the wording of the opening text.
        facAdvisorCount = CInt(game.Data.StringListObj(chstPerson).GetData2(0, facId1, 1, "advisorCount", 2))
        facAdvisorMax = CInt(game.Data.StringListObj(chstPerson).GetData2(0, facId1, 1, "advisorMax", 2))

        simli1 = New SimpleList

        noms2 = game.Data.StringListObj(chstCare).GetData(0, facCharistmaLevelId, 2)
        noms3 = game.Data.StringListObj(chstCare).GetData(0, facCharistmaLevelId, 3)
        noms4 = game.Data.StringListObj(chstCare).GetData(0, facCharistmaLevelId, 4)
        advisorJobTitle = Helper_GetCharacterJobTitle(facCharistmaLevelId)

        ' The hidden STORYID and INSTANCE1ID fields travel with the screen so the handler of the
        ' chosen button can identify the story and its instance.
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        writTit = "New advisor "
        Helper_TextIntro(writTit)
        targPa = noms3 + " " + noms4

        CC2 = 100 : topi2 = "Sir," & vbCrLf & vbCrLf
        ' A count below 1 gets the "no advisor" wording; otherwise the room and current count are
        ' quoted.
        If facAdvisorCount < 1 Then
            topi2 &= "We have no advisor."
        Else
            topi2 &= "We could take on board another advisor. We have room for " & facAdvisorMax.ToString & " advisors, and we currently have only " & facAdvisorCount.ToString & "."
        End If
        topi2 &= " We propose you choose one of the Cabinets nominations: "

        IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular)
        ' A fixed 80 pixels is left for the opening text, then 20 more before the nominee block.
        CC2 += 80

        CC2 += 20
        choPic = CheckGetEventByLib("SE_Present", 517)
        ' Event 517 is the target for every button on this screen. The returned y already lies
        ' below both nominee and side columns.
        CC2 = Helper_AppointGeneric(choPic, 6, instance1id, 0, CC2)

        topi2 = "Postpone appointment for now:"
        IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular)
        CC2 += 40

        noms1 = "Postpone this decision for some time."
        ' Postpone is a CHOICE button carrying 0 instead of a character id.
        IO_AddButton("Postpone", 0, CC2, 200, "CHOICE", 0, 0, noms1, choPic)

        CC2 += 50
        topi2 = Helper_TextExtro()
        IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular)
    End Sub

    ''' <summary>
    ''' Lists every task of organisation instance1id with its current percentage and a 0 to 100
    ''' slider. Confirm returns 1 and No changes returns 0.
    ''' </summary>
    Sub ExecHardcodedStory_SetTaskPriorities(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim computerActive As Boolean
        Dim advisorCharId As Integer
        Dim targPa As String
        Dim bangSe As String = "SE_Data"
        Dim choPic As Integer
        Dim rowNr As Integer
        Dim useLeader As Boolean
        Dim orgId As Integer
        Dim orgName As String
        Dim orgType As Integer
        Dim facId1 As Integer
        Dim topi2 As String
        Dim noms2 As String
        Dim noms3 As String
        Dim noms4 As String
        Dim advisorJobTitle As String
        Dim orgInfo As String
        Dim leaderCharId As Integer
        Dim simli1 As SimpleList
        Dim thiChoiNN As Integer
        Dim chstIcons As Integer
        Dim chstProd As Integer
        Dim chstCare As Integer
        Dim chstBusin As Integer
        Dim chstTasks As Integer
        Dim chstScence As Integer
        Dim facResourcePointId As Integer
        Dim chstPerson As Integer
        Dim chstResearch As Integer
        Dim chstProdSub As Integer
        Dim branAlli As Integer
        Dim cnt As Integer
        Dim minChange As Integer
        Dim maxChange As Integer
        Dim CC2 As Integer
        Dim taskOrgId As Integer
        Dim taskId As Integer
        Dim taskPrio As Integer
        Dim taskValue3 As Integer
        Dim taskValue4 As Integer

        thiChoiNN = CheckStringlistID("SE_IO", 158, 0, 0)
        facId1 = game.Data.RegimeObj(game.Data.Turn).id
        facId1 = game.Data.RegimeObj(game.Data.Turn).id

        chstResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 191, 0, 0))
        chstCare = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 196, 0, 0))
        facResourcePointId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 204, 0, 0))
        chstResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 191, 0, 0))
        chstCare = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 196, 0, 0))
        branAlli = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 123, 0, 0))
        chstIcons = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 148, 0, 0))
        chstProd = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 144, 0, 0))
        chstBusin = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 184, 0, 0))
        chstTasks = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 185, 0, 0))
        chstProdSub = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 189, 0, 0))
        chstScence = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 188, 0, 0))
        chstPerson = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(bangSe, 210, 0, 0))

        ' The Syndic Computer counts as active only when politics is enabled and its level is at
        ' least 1. This decides whether task 13 appears.
        computerActive = False
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            Dim compuLevel As Integer = Val(game.Data.StringListObj(chstPerson).GetData2(0, facId1, 1, "compuLevel", 2))
            If compuLevel >= 1 Then computerActive = True
        End If

        simli1 = New SimpleList
        ' The faction leader is fetched first as the fallback speaker.
        leaderCharId = Helper_GetCharacterId(facId1, 8, 0, 0, -1)
        useLeader = False
        orgId = instance1id
        orgType = Val(game.Data.StringListObj(chstBusin).GetData(0, orgId, 1))
        ' Column 2 of the organisation type selects which character category (5 or 9) advises it.
        ' Any other value leaves advisorCharId at 0, so the leader is used.
        cnt = Val(game.Data.StringListObj(chstScence).GetData(0, orgType, 2))
        If cnt = 1 Then
            advisorCharId = Helper_GetCharacterId(facId1, 5, orgId, 0, -1)
        ElseIf cnt = 2 Then
            advisorCharId = Helper_GetCharacterId(facId1, 9, orgId, 0, -1)
        End If
        orgName = game.Data.StringListObj(chstScence).GetData(0, orgType, 1)
        ' An id below 1 means no advisor was found; useLeader records that the leader was
        ' substituted.
        If advisorCharId < 1 Then
            advisorCharId = leaderCharId
            useLeader = True
        End If

        noms2 = game.Data.StringListObj(chstCare).GetData(0, advisorCharId, 2)
        noms3 = game.Data.StringListObj(chstCare).GetData(0, advisorCharId, 3)
        noms4 = game.Data.StringListObj(chstCare).GetData(0, advisorCharId, 4)
        advisorJobTitle = Helper_GetCharacterJobTitle(advisorCharId, False, False)
        targPa = noms3 + " " + noms4

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        topi2 = orgName + " task priorities"
        Helper_TextIntro(topi2, 1, orgId, 0)
        targPa = noms3 + " " + noms4

        CC2 = 100
        topi2 = "Sir," & vbCrLf & vbCrLf
        topi2 = topi2 + "I'd like you to review the current priorities of " + orgName + ". Let me be clear that I'll fully support any shuffle of priorities you envision."
        CC2 += IO_AddTextAndReturnHeight(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular)
        CC2 += 10
        CC2 += 20
        choPic = CheckGetEventByLib("SE_Present", 517, 0, 0)

        cnt = 0
        ' Task rows are matched on column 0 against the organisation id; columns 1 and 2 hold the
        ' task id and its priority.
        For rowNr = 0 To game.Data.StringListObj(chstTasks).Length
            taskOrgId = Val(game.Data.StringListObj(chstTasks).Data(rowNr, 0))
            taskId = Val(game.Data.StringListObj(chstTasks).Data(rowNr, 1))
            ' Task 13 is shown only while the Syndic Computer is active; every other task of the
            ' organisation is listed.
            If taskOrgId = orgId AndAlso Not (taskId = 13 And Not computerActive) Then
                taskId = Val(game.Data.StringListObj(chstTasks).Data(rowNr, 1))
                taskPrio = Val(game.Data.StringListObj(chstTasks).Data(rowNr, 2))
                taskValue3 = Val(game.Data.StringListObj(chstTasks).Data(rowNr, 3))
                taskValue4 = Val(game.Data.StringListObj(chstTasks).Data(rowNr, 4))
                ' The display name is looked up by task id together with the organisation type, so
                ' the same task can be named differently per type.
                noms2 = game.Data.StringListObj(chstProdSub).GetData2(0, taskId, 2, orgType, 1)
                orgInfo = game.Data.StringListObj(chstScence).GetData(0, orgType, 6)
                topi2 = noms2 + " current priority = " + taskPrio.ToString + " %"
                IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                CC2 += 22
                cnt += 1
                minChange = Math.Max(0, taskPrio - 20) - taskPrio
                maxChange = Math.Min(100, taskPrio + 20) - taskPrio
                topi2 = noms2 + " priority change = <value> %"
                ' Each slider is named TASK followed by the task id, starts at the current
                ' priority and spans 0 to 100. The handler can then read one value per task.
                IO_AddSlider(topi2, "TASK" + taskId.ToString, taskPrio, 0, 100, 0, CC2, 600, IO_ColNr.Black, IO_FontNr.Regular, 1, 100, 0)
                CC2 += 60
            End If
        Next rowNr

        topi2 = "Confirm your priority fine tuning below. "
        IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        CC2 += 40

        cnt = 0
        noms2 = "Keep the task priority percentages as they are."
        ' Both buttons use the CONFIRM kind and differ only in their value, 1 to apply the sliders
        ' and 0 to keep the priorities.
        IO_AddButton("Confirm", 0, CC2, 200, "CONFIRM", 1, cnt, "Change the priorities as set with the sliders", choPic, 0)
        IO_AddButton("No changes", 250, CC2, 200, "CONFIRM", 0, cnt, noms2, choPic, 0)

        CC2 += 50
        topi2 = Helper_TextExtro(1, orgId)
        IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Offers each eligible tech group as the organisation's Discovery Focus, puts the current
    ''' focus first, and adds a No Discovery Focus option. instance2id is not read.
    ''' </summary>
    Sub ExecHardcodedStory_SetDiscoveryFocus(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim advisorCharId As Integer
        Dim targPa As String
        Dim bangSe As String = "SE_Data"
        Dim focusId As Integer
        Dim focusName As String
        Dim choPic As Integer
        Dim rowNr As Integer
        Dim pass As Integer
        Dim useLeader As Boolean
        Dim orgId As Integer
        Dim orgName As String
        Dim orgType As Integer
        Dim facId1 As Integer
        Dim topi2 As String
        Dim noms2 As String
        Dim noms3 As String
        Dim noms4 As String
        Dim advisorJobTitle As String
        Dim leaderCharId As Integer
        Dim simli1 As SimpleList
        Dim thiChoiNN As Integer
        Dim chstIcons As Integer
        Dim chstProd As Integer
        Dim chstCare As Integer
        Dim chstBusin As Integer
        Dim chstOrgSettings As Integer
        Dim chstTasks As Integer
        Dim chstScence As Integer
        Dim facResourcePointId As Integer
        Dim chstTechRegime As Integer
        Dim chstResearch As Integer
        Dim chstProdSub As Integer
        Dim chstTechGroups As Integer
        Dim branAlli As Integer
        Dim checkVal As Integer
        Dim colCount As Integer
        Dim rowCount As Integer
        Dim techWeights As SimpleList
        Dim xPos As Integer
        Dim CC2 As Integer
        Dim techGroupId As Integer
        Dim weight As Integer
        Dim groupKind As Integer

        thiChoiNN = CheckStringlistID("SE_IO", 158, 0, 0)
        facId1 = game.Data.RegimeObj(game.Data.Turn).id

        chstResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 191, 0, 0))
        chstCare = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 196, 0, 0))
        facResourcePointId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 204, 0, 0))
        chstResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 191, 0, 0))
        chstCare = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 196, 0, 0))
        branAlli = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 123, 0, 0))
        chstIcons = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 148, 0, 0))
        chstProd = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 144, 0, 0))
        chstBusin = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 184, 0, 0))
        chstTasks = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 185, 0, 0))
        chstProdSub = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 189, 0, 0))
        chstScence = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 188, 0, 0))
        chstOrgSettings = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 186, 0, 0))
        chstTechGroups = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 190, 0, 0))
        chstTechRegime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(bangSe, 187, 0, 0))

        simli1 = New SimpleList
        leaderCharId = Helper_GetCharacterId(facId1, 8, 0, 0, -1)
        useLeader = False
        orgId = instance1id
        orgType = Val(game.Data.StringListObj(chstBusin).GetData(0, orgId, 1))
        ' The current focus is the discoveryFocus setting of the organisation. A value of 0 or
        ' less is shown as None.
        focusId = Val(game.Data.StringListObj(chstOrgSettings).GetData2(0, orgId, 1, "discoveryFocus", 2))
        focusName = "None"
        If focusId > 0 Then
            focusName = game.Data.StringListObj(chstTechGroups).GetData(0, focusId, 1)
        End If
        ' Uses the same advisor choice as the priorities screen: category 5 or 9 by type column 2,
        ' with the leader as fallback.
        checkVal = Val(game.Data.StringListObj(chstScence).GetData(0, orgType, 2))
        If checkVal = 1 Then
            advisorCharId = Helper_GetCharacterId(facId1, 5, orgId, 0, -1)
        ElseIf checkVal = 2 Then
            advisorCharId = Helper_GetCharacterId(facId1, 9, orgId, 0, -1)
        End If
        orgName = game.Data.StringListObj(chstScence).GetData(0, orgType, 1)
        If advisorCharId < 1 Then
            advisorCharId = leaderCharId
            useLeader = True
        End If

        noms2 = game.Data.StringListObj(chstCare).GetData(0, advisorCharId, 2)
        noms3 = game.Data.StringListObj(chstCare).GetData(0, advisorCharId, 3)
        noms4 = game.Data.StringListObj(chstCare).GetData(0, advisorCharId, 4)
        advisorJobTitle = Helper_GetCharacterJobTitle(advisorCharId, False, False)
        targPa = noms3 + " " + noms4

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        topi2 = orgName + " Discovery Focus"
        Helper_TextIntro(topi2, 1, orgId, 0)
        targPa = noms3 + " " + noms4

        xPos = 0
        CC2 = 100
        topi2 = "Sir," & vbCrLf & vbCrLf
        If focusId > 0 Then
            topi2 = topi2 + "The current Discovery Focus of " + orgName + " is Tech Group '" + focusName + "'."
        Else
            topi2 = topi2 + orgName + " currently has no Discovery Focus."
        End If
        topi2 &= " Keep in mind that forcing our inventors in a specific direction restrains their creativity and will result in a -66% penalty."
        CC2 += IO_AddTextAndReturnHeight(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular)
        CC2 += 10
        CC2 += 20
        choPic = CheckGetEventByLib("SE_Present", 517, 0, 0)

        ' techWeights collects the groups with a positive column 10 weight that also have a row
        ' for this faction in the regime tech list. FindRow2 returns -1 when no such row exists.
        techWeights = New SimpleList
        For rowNr = 0 To game.Data.StringListObj(chstTechGroups).Length
            techGroupId = Val(game.Data.StringListObj(chstTechGroups).Data(rowNr, 0))
            weight = Val(game.Data.StringListObj(chstTechGroups).Data(rowNr, 10))
            If weight > 0 Then
                checkVal = game.Data.StringListObj(chstTechRegime).FindRow2(0, techGroupId, 1, facId1)
                If checkVal > -1 Then
                    techWeights.AddWeight(techGroupId, weight, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next rowNr

        colCount = 0
        rowCount = 0
        ' Two passes over the same rows. Pass 1 draws only the current focus, with Keep Focus, so
        ' it takes the first slot. Pass 2 draws the remaining groups with New Focus.
        For pass = 1 To 2
            For rowNr = 0 To game.Data.StringListObj(chstTechGroups).Length
                techGroupId = Val(game.Data.StringListObj(chstTechGroups).Data(rowNr, 0))
                If (pass = 1 And focusId = techGroupId) Or (pass = 2 And focusId <> techGroupId) Then
                    groupKind = Val(game.Data.StringListObj(chstTechGroups).Data(rowNr, 2))
                    ' A group is offered only if its kind is 3, its regime value for this faction
                    ' is positive, and it made it into techWeights.
                    If groupKind = 3 Then
                        checkVal = Val(game.Data.StringListObj(chstTechRegime).GetData2(0, techGroupId, 1, facId1, 2))
                        If checkVal > 0 AndAlso techWeights.FindWeight(techGroupId, -1, -1, -1, -1, -1) > 0 Then
                            colCount += 1
                            noms2 = game.Data.StringListObj(chstTechGroups).GetData(0, techGroupId, 1)
                            topi2 = "Tech Group: " + noms2
                            ' The asterisk marks the current focus, which pass 1 has already
                            ' placed first.
                            If focusId = techGroupId Then
                                topi2 &= "*"
                            End If
                            IO_AddText(topi2, xPos, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            If pass = 1 Then
                                IO_AddButton("Keep Focus", xPos, CC2 + 22, 220, "CHOICE", techGroupId, 0, "Don't change the current Discovery Focus", choPic, 0)
                            End If
                            If pass = 2 Then
                                IO_AddButton("New Focus", xPos, CC2 + 22, 220, "CHOICE", techGroupId, 0, "Change Discovery Focus", choPic, 0)
                            End If
                            ' Two-column grid: the first entry of a row goes at x 0 and the second
                            ' at x 450. After the second, x resets and y moves down 65.
                            If colCount = 1 Then
                                xPos = 450
                            Else
                                xPos = 0
                                colCount = 0
                                CC2 += 65
                            End If
                        End If
                    End If
                End If
            Next rowNr
        Next pass

        ' An odd number of entries leaves a half-filled row, so the row is closed here before the
        ' final option.
        If xPos > 0 Then
            xPos = 0
            colCount = 0
            CC2 += 65
        End If

        topi2 = "Or do not set any Discovery Focus."
        noms3 = "Setting no Discovery Focus means we'll have more chance to make a Discovery."
        IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        CC2 += 22
        ' The value -1 marks "no focus", distinct from any tech group id offered above.
        IO_AddButton("No Discovery Focus", 0, CC2, 320, "CHOICE", -1, 0, noms3, choPic, 0)

        CC2 += 50
        topi2 = Helper_TextExtro(1, orgId)
        IO_AddText(topi2, 0, CC2, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub

End Class
