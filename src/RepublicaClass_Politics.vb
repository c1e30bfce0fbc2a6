' Builds at most one decision event per call for a regime that is not AI-controlled, proposed by
' one of its characters, with the regime's "apparatchik" value unlocking more kinds of proposal at
' 30, 60, 90, 120, 150, 210 and 270. Characters that qualify, and for one kind each qualifying
' character and zone pair, become weighted candidates in a SimpleList. One candidate is drawn in
' two seeded steps, and a percentage roll that grows with the apparatchik value decides whether it
' fires. The chosen event number fills the st-prefixed text, script, tag and cost variables. The
' final block writes them as new rows across eight string lists, tied together by one new event
' key and three new option keys.
Option Strict Off
Option Explicit On
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class RepublicaClass
    ''' <summary>
    ''' RegId is the regime id as it appears in the string lists and is used for every row match
    ''' below; REnr is its index into RegimeObj and is used only for the player checks.
    ''' </summary>
    Public Sub MakePoliticsDSD_Apparatchik(ByVal RegId As Integer)

        Dim EventId As Integer
        Dim c As Integer
        Dim REnr As Integer = game.HandyFunctionsObj.GetRegimeByID(RegId)
        Dim temp As Integer
        Dim temp11 As Integer
        Dim temp12 As Integer
        Dim temp13 As String
        Dim temp14 As Integer
        Dim temp15 As Integer
        Dim temp16 As Integer
        Dim temp17 As Integer
        Dim temp18 As String
        Dim temp19 As Integer

        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer
        Dim i7 As Integer
        Dim i10 As Integer
        Dim i11 As Integer
        Dim i12 As Integer
        Dim i13 As Integer
        Dim i14 As Integer
        Dim i15 As Integer
        Dim i16 As Integer
        Dim i17 As Integer
        Dim x As Integer

        Dim st1 As String
        Dim st2 As String
        Dim st3 As String
        Dim st4 As Integer
        Dim st5 As Integer
        Dim st6 As String
        Dim st7 As String
        Dim st8 As Integer
        Dim st9 As String
        Dim st10 As Integer
        Dim st11 As String
        Dim st12 As String
        Dim st13 As String
        Dim st14 As String
        Dim st15 As Integer
        Dim st16 As String
        Dim st17 As String
        Dim st18 As Integer
        Dim st19 As String
        Dim st20 As Integer
        Dim st21 As Integer

        Dim st22 As Integer
        Dim st23 As String
        Dim st24 As String
        Dim st25 As String
        Dim st26 As String
        Dim st27 As Integer
        Dim st28 As String
        Dim st29 As Integer
        Dim st30 As String
        Dim st31 As String
        Dim st32 As Integer
        Dim st33 As Integer
        Dim st1b As String
        Dim st2b As String
        Dim st2c As String

        Dim tempstring1 As String
        Dim tempstring2 As String
        Dim tempst3 As String


        Dim RandomLoop As Integer

        Dim RandomNumber As Integer

        Dim tempcost As Integer

        Dim tempcommandflag As Boolean
        Dim tempflag2 As Boolean
        Dim tempflag3 As Boolean

        ' A negative index ends the call before RegimeObj is indexed with it.
        If REnr < 0 Then Exit Sub
        ' AI regimes, sleeping regimes and rounds below 5 never get these proposals, and all of
        ' these exits happen before any string list is read.
        If game.Data.RegimeObj(REnr).Ai = True Then Exit Sub


        If game.Data.RegimeObj(REnr).Sleep = True Then Exit Sub

        If game.Data.Round < 5 Then Exit Sub

        '*********************Variables**************************************
        Dim stringlistDungeon1 As Integer
        Dim stringlistRuinen1 As Integer
        Dim stringlistArmy1 As Integer
        Dim stringlistSpecies1 As Integer
        Dim stringlistReg As Integer
        Dim stringlistTown As Integer
        Dim stringlistZone As Integer

        Dim stringlistPop As String

        Dim stringlistChar As Integer
        Dim stringlistShip As Integer
        Dim stringListHex As Integer
        Dim stringlist8 As Integer
        Dim stringlist2 As Integer
        Dim stringlist21 As Integer
        Dim stringlist19 As Integer
        Dim stringlist1 As Integer
        Dim stringlist3 As Integer
        Dim stringlist4 As Integer
        Dim stringlist5 As Integer
        Dim stringlist6 As Integer
        Dim stringlist20 As Integer

        Dim stringlist9 As Integer
        Dim stringlist10 As Integer
        Dim stringlist11 As Integer
        Dim stringlist12 As Integer

        Dim stringlist7 As Integer
        Dim stringlist13 As Integer
        Dim stringlist14 As Integer
        Dim stringlist15 As Integer
        Dim stringlist16 As Integer
        Dim stringlist17 As Integer
        Dim stringlist18 As Integer

        Dim stringListDSD As String
        Dim stringlist_DSD As Integer

        Dim stringList_OtherRegSenate As Integer
        Dim stringList_OtherRegGovernment As Integer
        Dim stringList_OtherRegPresident As Integer

        Dim regentwert As Integer
        Dim spielerwert As Integer
        Dim controlvalue As Integer
        Dim wert1 As Integer
        Dim wert2 As Integer
        Dim temp1 As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim temp4 As Integer
        Dim temp5 As Integer
        Dim temp6 As Integer
        Dim temp8 As Integer

        Dim AnzEvents As Integer


        '*************************************Communication setup
        stringlistPop = "SE_Data"
        stringListDSD = "SE_Politics"

        '****************Get stringlists - common
        stringlistDungeon1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 200, 0, 0))
        stringlistRuinen1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 202, 0, 0))
        stringlist11 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 143, 0, 0))
        stringlist8 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 210, 0, 0))
        stringlistArmy1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 306, 0, 0))
        stringlistSpecies1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListDSD, 572, 0, 0))
        stringlistReg = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListDSD, 573, 0, 0))
        stringlistTown = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 169, 0, 0))
        stringlistZone = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 168, 0, 0))
        stringlistShip = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 372, 0, 0))
        stringlist21 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 123, 0, 0))
        stringlist13 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 160, 0, 0))
        stringListHex = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 255, 0, 0))
        stringlist19 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 197, 0, 0))
        stringlist1 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 189, 0, 0))
        stringlist3 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 184, 0, 0))
        stringlist4 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 185, 0, 0))
        ' stringlist_DSD is resolved from the literal "SE_Data" group, which is the same text
        ' stringlistPop holds, not from stringListDSD.
        stringlist_DSD = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        stringlist9 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        stringlistChar = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        stringlist7 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 198, 0, 0))
        stringlist15 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 288, 0, 0))
        stringlist16 = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 292, 0, 0))
        stringlist17 = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 191, 0, 0))
        stringlist5 = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 260, 0, 0))
        stringlist6 = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 359, 0, 0))
        stringlist12 = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 261, 0, 0))
        stringList_OtherRegSenate = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 262, 0, 0))
        stringlist14 = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 263, 0, 0))
        stringList_OtherRegGovernment = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 264, 0, 0))
        stringList_OtherRegPresident = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 265, 0, 0))
        stringlist10 = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistPop, 300, 0, 0))
        stringlist20 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 289, 0, 0))
        stringlist2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 388, 0, 0))
        stringlist18 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringlistPop, 340, 0, 0))
        AnzEvents = 10
        '********************************** Execute *****************

        Dim a As Integer

        '************** simple2. command value
        wert1 = (Val(game.Data.StringListObj(stringlist2).FindRow2(1, 11, 0, RegId)))
        c = (Val(game.Data.StringListObj(stringlist2).FindRow2(1, 28, 0, RegId)))
        i17 = (Val(game.Data.StringListObj(stringlist2).FindRow2(1, 29, 0, RegId)))

        If wert1 > -1 Then tempcommandflag = True
        If c > -1 Then tempflag2 = True
        If i17 > -1 Then tempflag3 = True
        '************************************* 1. Politics screen creations

        '************* Number variables

        i17 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "virtus", 2))


        ' i1 is the regime's apparatchik value, read from the stringlist8 row keyed by RegId and
        ' "apparatchik". It gates every candidate block and also sets the firing chance. A missing
        ' entry comes through Val as 0, which is below every threshold, so no candidate is built.
        i1 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "apparatchik", 2))
        i5 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "feudalLevel", 2))
        temp12 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "compuLevel", 2))
        i13 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "fanaticLevel", 2))
        i10 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "oligarchyScore", 2))
        i14 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "tyrannyScore", 2))
        i4 = Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "moralityScore", 2))))
        temp17 = Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "wellbeingScore", 2))))
        i3 = Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "ascendencyScore", 2))))
        i5 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "inequalityScore", 2))
        i11 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "technocracyScore", 2))
        i16 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "violencyScore", 2))



        i12 = Val(game.Data.StringListObj(stringlist11).GetData(0, RegId, 12))

        i13 = Val(game.Data.StringListObj(stringlist21).GetData(6, i12, 0))


        '********* Simple 1 screen
        Dim simplelistOPEvents As New SimpleList
        Dim simplelistOPEvents_Counter As Integer


        Dim rnzOPTION As Integer

        Dim rnzControl As Integer

        '******************


        '**************** A

        If i1 >= 30 Then

            ' The thresholds add up rather than replace each other: a regime at 100 gets blocks A,
            ' B and C, each adding its own event number, so a higher value widens the pool.
            simplelistOPEvents_Counter = 100


            ' A stringlist_DSD row qualifies when column 5 equals RegId and column 6 is 5. Its
            ' column 0 is the character id, which must be positive and must make CheckHardHasFeat
            ' for 100901 return above 0. Each match gets the flat weight 100.
            For a = 0 To game.Data.StringListObj(stringlist_DSD).Length
                temp1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 5))
                temp2 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 6))

                If temp1 = RegId And temp2 = 5 Then

                    temp3 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 0))
                    temp4 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100901)


                    If temp3 > 0 And temp4 > 0 Then
                        simplelistOPEvents.Add(1, simplelistOPEvents_Counter, 1, 0, temp3, 0, 0, False, False)
                    End If
                End If
            Next a
        End If
        '*************** B

        If i1 >= 60 Then

            simplelistOPEvents_Counter = 100


            For a = 0 To game.Data.StringListObj(stringlist_DSD).Length
                temp1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 5))
                temp2 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 6))

                ' Event 2 accepts any column 6 from 1 to 10. It drops rows whose column 40 is 250
                ' or more, and characters already holding feat 100903, the same number event 2's
                ' accept script passes to exe(346,20,...).
                If temp1 = RegId And temp2 >= 1 And temp2 <= 10 Then

                    temp3 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 0))

                    wert1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 40))
                    If wert1 < 250 Then

                        temp4 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100901)
                        temp5 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100903)
                        If temp3 > 0 And temp4 > 0 And temp5 < 1 Then
                            simplelistOPEvents.Add(2, simplelistOPEvents_Counter, 1, 0, temp3, 0, 0, False, False)
                        End If
                    End If
                End If
            Next a
        End If


        '*************** C
        'change worker
        If i1 >= 90 Then

            simplelistOPEvents_Counter = 100


            ' Event 3 needs column 6 equal to 10 and a positive column 7. Column 7 is then used as
            ' the key into stringlist13 for that row's pop and worker values.
            For a = 0 To game.Data.StringListObj(stringlist_DSD).Length
                temp1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 5))
                temp2 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 6))

                If temp1 = RegId And temp2 = 10 Then

                    temp3 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 0))

                    temp4 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100901)
                    If temp3 > 0 And temp4 > 0 Then
                        i7 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 7))
                        If i7 > 0 Then
                            i5 = Val(game.Data.StringListObj(stringlist13).GetData2(0, i7, 1, "pop", 2))
                            i6 = Val(game.Data.StringListObj(stringlist13).GetData2(0, i7, 1, "worker", 2))

                            ' Weight is worker plus pop/6 rounded by Math.Round, which rounds
                            ' halves to even. Pop 60 with worker 5 gives 5 + 10 = 15. Pop 15 gives
                            ' 2.5, rounded to 2. A total of 0 or less adds no candidate.
                            simplelistOPEvents_Counter = i6 + Round(i5 / 6)
                            If simplelistOPEvents_Counter > 0 Then
                                simplelistOPEvents.Add(3, simplelistOPEvents_Counter, 1, 0, temp3, 0, 0, False, False)
                            End If

                        End If
                    End If


                End If
            Next a

        End If


        'change gov
        If i1 >= 120 Then

            simplelistOPEvents_Counter = 100

            ' The regime's government stat is tested once per call against Helper_RollDice(5, 20)
            ' plus 15, and values of 90 or more never pass. temp1 is reused inside the loop, which
            ' is harmless because the test has already run.
            temp1 = Val(game.Data.StringListObj(stringlist8).GetData2(0, RegId, 1, "government", 2))


            If temp1 < game.EventRelatedObj.Helper_RollDice(5, 20) + 15 And temp1 < 90 Then


                For a = 0 To game.Data.StringListObj(stringlist_DSD).Length
                    temp1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 5))
                    temp2 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 6))

                    ' Once the government test passes, every column 6 = 10 character with feat
                    ' 100901 becomes an event 4 candidate at weight 100.
                    If temp1 = RegId And temp2 = 10 Then

                        temp3 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 0))

                        temp4 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100901)
                        If temp3 > 0 And temp4 > 0 Then
                            simplelistOPEvents.Add(4, simplelistOPEvents_Counter, 1, 0, temp3, 0, 0, False, False)
                        End If
                    End If
                Next a

            End If
        End If

        If i1 >= 150 Then

            simplelistOPEvents_Counter = 100


            For a = 0 To game.Data.StringListObj(stringlist_DSD).Length
                temp1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 5))
                temp2 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 6))

                If temp1 = RegId And temp2 = 10 Then

                    temp3 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 0))
                    ' Event 5 skips characters whose column 83 is 3 or more, or whose
                    ' "rankForLife" entry in stringlist18 is 1 or more. Event 5's accept script
                    ' raises CHARSTAT.83 and writes CHARKEY.rankForLife.
                    temp6 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 83))

                    temp4 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100901)
                    temp5 = Val(game.Data.StringListObj(stringlist18).GetData2(0, temp3, 1, "rankForLife", 2))
                    If temp3 > 0 And temp4 > 0 And temp6 < 3 And temp5 < 1 Then

                        ' Each match starts from a fresh 100: column 83 at 0 keeps 100, and two
                        ' matches with column 83 = 1 each get 50. Assigning the Double result to
                        ' an Integer rounds it, so 100 / 3 gives 33.
                        simplelistOPEvents_Counter = 100 / Max(1, temp6 + 1)

                        simplelistOPEvents.Add(5, simplelistOPEvents_Counter, 1, 0, temp3, 0, 0, False, False)
                    End If
                End If
            Next a

        End If
        'Create new government
        If i1 >= 210 Then

            ' Event 6 pairs each column 6 = 1 character holding feat 100901 with every
            ' stringlist21 row whose column 8 equals RegId. One character can therefore add
            ' several candidates, one per zone, each with the zone id in Data1.
            simplelistOPEvents_Counter = 100

            For a = 0 To game.Data.StringListObj(stringlist_DSD).Length
                temp1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 5))
                temp2 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 6))

                If temp1 = RegId And temp2 = 1 Then

                    temp3 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 0))
                    temp4 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100901)


                    If temp3 > 0 And temp4 > 0 Then
                        For temp5 = 0 To game.Data.StringListObj(stringlist21).Length
                            ' temp1 and temp2 are reused here for the zone id and its governor,
                            ' and temp5 serves as the inner loop counter. The outer loop reloads
                            ' temp1 and temp2 at the top of each pass, so this reuse does not
                            ' disturb the outer filter.
                            temp = Val(game.Data.StringListObj(stringlist21).Data(temp5, 8))
                            If temp = RegId Then
                                temp1 = Val(game.Data.StringListObj(stringlist21).Data(temp5, 0))

                                temp15 = Val(game.Data.StringListObj(stringlist13).GetData2(0, temp1, 1, "unrest", 2))


                                temp16 = Val(game.Data.StringListObj(stringlist13).GetData2(0, temp1, 1, "danger", 2))

                                temp19 = Val(game.Data.StringListObj(stringlist13).GetData2(0, temp1, 1, "pop", 2))

                                temp6 = Val(game.Data.StringListObj(stringlist13).GetData2(0, temp1, 1, "worker", 2))

                                ' A governor lookup of 0 or less skips the zone. So does unrest
                                ' plus danger below 10.
                                temp2 = Val(game.Data.StringListObj(stringlist_DSD).GetData2(6, 10, 7, temp1, 0))

                                If temp2 > 0 And temp15 + temp16 >= 10 Then

                                    ' The feat check is run on the sitting governor found above.
                                    ' A zone whose governor holds 100901 is skipped.
                                    temp4 = game.EventRelatedObj.CheckHardHasFeat(temp2, 100901)
                                    If temp4 < 1 Then
                                        ' The weight scales pop plus worker by the
                                        ' unrest-plus-danger percentage. Pop 80, worker 20, unrest
                                        ' 6 and danger 9 give 100 * (15 / 100) = 15. The Double
                                        ' product is rounded when it is stored in the Integer.
                                        simplelistOPEvents_Counter = (temp19 + temp6) * ((temp16 + temp15) / 100)
                                        simplelistOPEvents.Add(6, simplelistOPEvents_Counter, temp1, 0, temp3, 0, 0, False, False)
                                    End If
                                End If
                            End If
                        Next temp5
                    End If
                End If
            Next a
        End If


        'job for life

        If i1 >= 270 Then

            simplelistOPEvents_Counter = 100


            ' Event 7 takes column 6 from 2 to 10, so column 6 = 1 rows never qualify here. Column
            ' 7 and column 0 are passed to Helper_Get_Job_Prestige together with column 6.
            For a = 0 To game.Data.StringListObj(stringlist_DSD).Length
                temp1 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 5))
                temp2 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 6))

                If temp1 = RegId And temp2 > 1 And temp2 <= 10 Then

                    temp3 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 0))

                    x = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 7))
                    temp5 = Val(game.Data.StringListObj(stringlist_DSD).Data(a, 47))

                    temp4 = game.EventRelatedObj.CheckHardHasFeat(temp3, 100901)

                    temp6 = Val(game.Data.StringListObj(stringlist18).GetData2(0, temp3, 1, "jobForLife", 2))

                    temp8 = game.EventRelatedObj.Helper_Get_Job_Prestige(temp2, temp3, x)


                    ' A character qualifies when its prestige beats column 47 by more than 25 and
                    ' its "jobForLife" entry in stringlist18 is below 1.
                    If temp3 > 0 And temp4 > 0 And temp6 < 1 And temp8 > temp5 + 25 Then

                        ' Prestige squared quickly outweighs the flat 100 of the other events.
                        ' Prestige 40 against a column 47 of 10 qualifies (40 > 35) and weighs
                        ' 1600, sixteen times an event 1 row.
                        simplelistOPEvents_Counter = temp8 * temp8

                        simplelistOPEvents.Add(7, simplelistOPEvents_Counter, 1, 0, temp3, 0, 0, False, False)
                    End If

                End If
            Next a

        End If

        '******************
        Dim tempdebug As Boolean
        ' tempdebug is fixed at False, so the grouped pre-draw always runs and the forced picks
        ' further down are skipped.
        tempdebug = False
        'random stuff


        If tempdebug = False Then


            ' The control list groups candidates by event number and Data1. Its Id is Id*1000 +
            ' Data1, so event 6 for zone 12 gives 6012. Its weight is ten times the original, and
            ' its Data1 and Data2 hold the event number and original Data1 so the pick can be
            ' matched back.
            Dim simplelistControl As New SimpleList
            ' Candidates with a weight of 0 or less stay out of the grouped draw.
            For a = 0 To simplelistOPEvents.Counter
                If simplelistOPEvents.Weight(a) > 0 Then
                    simplelistControl.Add(simplelistOPEvents.Id(a) * 1000 + simplelistOPEvents.Data1(a), simplelistOPEvents.Weight(a) * 10, simplelistOPEvents.Id(a), simplelistOPEvents.Data1(a), 0, 0, 0, True, False)
                End If
            Next a

            '                                   seed, because we dont want to have *this* feeling like saveload manip
            c = simplelistControl.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * game.Data.Turn * (game.Data.GameID / 4200)))
            ' Narrowing happens whenever the first pick returns a valid slot. A negative result
            ' leaves every candidate in the list for the second pick.
            If c > -1 Then

                ' Walking from the end keeps the indices valid while RemoveNr shifts entries.
                ' Every candidate whose event number or Data1 differs from the picked group is
                ' removed, so every character proposing that same event, and for event 6 that same
                ' zone, stays in for the second draw by its own weight.
                For a = simplelistOPEvents.Counter To 0 Step -1
                    If simplelistOPEvents.Id(a) = simplelistControl.Data1(c) And simplelistOPEvents.Data1(a) = simplelistControl.Data2(c) Then
                    Else
                        simplelistOPEvents.RemoveNr(a)
                    End If
                Next a
            End If
        End If
        'further randomizing

        c = simplelistOPEvents.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * game.Data.Turn * (game.Data.GameID / 600)))

        ' The second draw divides GameID by 600 instead of 4200, so its seed differs from the
        ' first: round 10, turn 2 and GameID 8400 give 40 for the grouped draw and 280 for this
        ' one. With tempdebug set, this block forces the candidate whose event number equals the
        ' round.
        If tempdebug = True Then
            For a = 0 To simplelistOPEvents.Counter
                If simplelistOPEvents.Id(a) = game.Data.Round Then c = a
            Next a
        End If


        ' Counter is the last index, so -1 means no candidate qualified. Returning here keeps
        ' Id(c) from being read on an empty list.
        If simplelistOPEvents.Counter = -1 Then Exit Sub
        EventId = simplelistOPEvents.Id(c)

        Dim id As Integer
        Dim param1 As Integer
        Dim param2 As Integer
        Dim param3 As Integer


        ' Data1 becomes temp1, which event 6 uses as its zone id. Data3 is the proposing
        ' character, used as param2 in every CHARID string. Every Add above passes 0 for Data4, so
        ' param3 starts at 0 until events 3 and 6 set it.
        temp1 = simplelistOPEvents.Data1(c)
        param2 = simplelistOPEvents.Data3(c)
        param3 = simplelistOPEvents.Data4(c)

        ' The firing chance in percent is 7 plus i1/20 rounded up: i1 = 30 gives 9, i1 = 100 gives
        ' 12 and i1 = 270 gives 21. A roll above it sets EventId to 0, and the completing block
        ' then writes nothing even though a candidate was drawn.
        temp = 7 + Math.Ceiling(i1 / 20)
        If tempdebug = True Then temp = 100

        If DrawMod.RandyNumber.Next(1, 101) > temp Then EventId = 0


        '**************** 1 appoint


        '************ edit text
        st1 = ""
        ' Every st field is cleared before the event branches because the completing block chooses
        ' what to write from string lengths and positive numbers. A field that an event leaves
        ' untouched therefore produces no row.
        st11 = ""
        st2 = ""
        st12 = ""
        st17 = ""
        st16 = ""
        st14 = ""
        st8 = 0
        st18 = 0
        st20 = 0
        st15 = 0
        st29 = 0
        st22 = 0

        tempcost = 0

        ' temp11 is one above the largest column 0 value in stringlist17 and keys every row
        ' written for this event. st4, st5 and st10 are the next three values above stringlist12's
        ' largest key, used for the accept, reject and third option; a largest key of 40 gives 41,
        ' 42 and 43.
        temp11 = game.Data.StringListObj(stringlist17).GetHighestValue(0, False) + 1

        st4 = game.Data.StringListObj(stringlist12).GetHighestValue(0, False) + 1
        st5 = game.Data.StringListObj(stringlist12).GetHighestValue(0, False) + 2
        st10 = game.Data.StringListObj(stringlist12).GetHighestValue(0, False) + 3

        st33 = 0
        st18 = 0
        st20 = 0

        st9 = ""
        st25 = ""
        st7 = ""
        st13 = ""
        st28 = ""
        st6 = ""
        st19 = ""
        st26 = ""
        st30 = ""
        st21 = 0
        st27 = 0
        st32 = 0

        ' id stays -1 unless an event branch sets it, and the completing block needs id > -1. An
        ' EventId outside 1 to 7 therefore writes nothing. param1 defaults to 3 and only events 3
        ' and 6 change it.
        id = -1

        tempstring1 = ""
        tempstring2 = ""
        st2b = ""
        st2c = ""
        param1 = 3
        st1b = ""
        st3 = ""
        st23 = ""
        st31 = ""


        If EventId = 1 Then

            ' id 4 becomes c = 40 in the stringlist17 row and style "17" in the stringlist6 row.
            id = 4

            st1 = "Committee issues for <CHARNAME>"
            ' tempstring1 carries the proposing character's id into the stringlist17 row;
            ' character 42 gives "CHARID==42;".
            tempstring1 = "CHARID==" + param2.ToString + ";"

            ' The roll only varies the closing sentence of st11, in six bands ending at 17, 34,
            ' 49, 65, 83 and above. st2c, the short text for the image row, keeps the fixed
            ' opening.
            RandomNumber = DrawMod.RandyNumber.Next(0, 100)
            st11 = "There has been infighting in certain management committees... "

            If RandomNumber <= 17 Then
                st11 = st11 + "I suggest that with limited discretionary authority I could restore alignment without requiring your direct involvement. "
            ElseIf RandomNumber <= 34 Then
                st11 = st11 + "A modest allocation for informal consultations would allow me to facilitate consensus. "
            ElseIf RandomNumber <= 49 Then
                st11 = st11 + "With a small analytical support staff, I could anticipate objections and prevent further fragmentation. "
            ElseIf RandomNumber <= 65 Then
                st11 = st11 + "If it were clearly understood that I act with your confidence, resistance would diminish considerably. "
            ElseIf RandomNumber <= 83 Then
                st11 = st11 + "Authorization to streamline certain procedural steps would allow me to prevent further escalation. "
            Else
                st11 = st11 + "If granted formal coordination authority, I can contain factional maneuvering and restore order. "
            End If
            st12 = "Do you support his request?"
            st17 = "I do"
            st19 = "government"
            ' st21 = 5 is the strength of the accept option's "government" tag and becomes
            ' inv(REGKEY.government,5) in its script row. st33 = 1 is the value column of the
            ' accept option row, while the reject row gets st18, which stays 0.
            st21 = 5
            st33 = 1

            st3 = "Got to organize the committees, sir."
            ' st8 = 10 becomes a "PP" cost row in stringList_OtherRegSenate keyed to the accept
            ' option.
            st8 = 10
            ' Every event's accept script raises CHARSTAT.19 and CHARSTAT.20 by 20 each, capped at
            ' 100, and multiplies CHARSTAT.47 by 2/3. Reject scripts in st25 lower 19 and 20 by
            ' dth(4,8) and clamp them at 0. Both strings are stored verbatim in
            ' stringList_OtherRegGovernment.
            st9 = "CHARSTAT.19=CHARSTAT.19+20; CHARSTAT.19=min(100,CHARSTAT.19); CHARSTAT.20=CHARSTAT.20+20; CHARSTAT.20=min(100,CHARSTAT.20); CHARSTAT.47=CHARSTAT.47*2/3;"
            st13 = "Thank you, sir. With your help we'll succeed to further strengthen our great <NATION>."
            st16 = "No"
            st26 = "mind"
            st27 = 5
            st23 = "Lets not reward ever more bureaucracy, sir."
            st25 = "CHARSTAT.19=CHARSTAT.19-dth(4,8); CHARSTAT.20=CHARSTAT.20-dth(4,8); CHARSTAT.19=max(CHARSTAT.19,0); CHARSTAT.20=max(CHARSTAT.20,0);"
            st28 = "Sorry to hear so, sir. I'll double my efforts to succeed without the extra means and support."

            st1b = "apparatchik1.jpg"


            st2b = "High Apparatchik Effect"
            st2c = "There has been infighting in certain management committees..."

        End If

        '************** 2
        If EventId = 2 Then

            id = 4

            st1 = "Protocol requires regalia of state"
            tempstring1 = "CHARID==" + param2.ToString + ";"


            st11 = "Sir, as you know a threadbare uniform projects a certain weakness. Proper regalia reinforces authority in the eyes of the people. My station in our great <NATION> requires an investment in a set of 'Regal Clothing'."

            st12 = "Do we agree?"
            st17 = "I agree"
            st19 = "government"
            st21 = 5
            st33 = 1

            st3 = "A man has to look the job, sir."

            ' Event 2 charges 500 credits on the accept option instead of PP. Its script also
            ' calls exe(346,20,CHARID,100903).
            st15 = 500
            st9 = "exe(346,20,CHARID,100903); CHARSTAT.19=CHARSTAT.19+20; CHARSTAT.19=min(100,CHARSTAT.19); CHARSTAT.20=CHARSTAT.20+20; CHARSTAT.20=min(100,CHARSTAT.20); CHARSTAT.47=CHARSTAT.47*2/3;"
            st13 = "Thank you, sir. I used your funds to obtain 'Regal Clothing'."

            ' The roll picks one of three reject variants. Each has its own tag (heart, commerce
            ' or mind) at strength 5 and its own advisor line in st23.
            RandomNumber = DrawMod.RandyNumber.Next(0, 100)
            If RandomNumber <= 33 Then
                st16 = "It's wrong"
                st26 = "heart"
                st27 = 5
                st23 = "The people would be upset our resources are used for <CHARNAME>'s vanity."
            ElseIf RandomNumber <= 66 Then
                st16 = "It's too expensive"
                st26 = "commerce"
                st27 = 5
                st23 = "He is already paid enough. Make him buy his own!."
            Else
                st16 = "It makes no sense"
                st26 = "mind"
                st27 = 5
                st23 = "I don't see how an expensive coat would change <CHARNAME>'s efficiency."
            End If
            st25 = "CHARSTAT.19=CHARSTAT.19-dth(4,8); CHARSTAT.20=CHARSTAT.20-dth(4,8); CHARSTAT.19=max(CHARSTAT.19,0); CHARSTAT.20=max(CHARSTAT.20,0);"
            st28 = "Sorry to hear so, sir. Let's reschedule this topic at a future point in time."

            st1b = "apparatchik1.jpg"


            st2b = "High Apparatchik Effect"
            st2c = "My station in our great <NATION> requires an investment in a set of 'Regal Clothing'."

        End If


        '**************** Approach 1 fund-worker - 3 corporatism
        If EventId = 3 Then

            ' The zone comes from column 7 of the character's stringlist_DSD row, and param3 from
            ' column 2 of that zone's stringlist20 row.
            param1 = Val(game.Data.StringListObj(stringlist_DSD).GetData(0, param2, 7))
            param3 = Val(game.Data.StringListObj(stringlist20).GetData(0, param1, 2))

            ' The raise c is param3 scaled by a Helper_RollDice(20, 2) percentage, rounded up,
            ' with a floor of 2. Param3 50 and a roll of 20 give 10, and param3 0 gives 0, lifted
            ' to 2. c is baked into st11 and st9 before the completing block reuses it.
            c = CInt(Math.Ceiling(param3 * game.EventRelatedObj.Helper_RollDice(20, 2) / 100))

            If c < 2 Then c = 2

            ' id 3 is the only value that yields c = 60 and image style "3" in the completing
            ' block.
            id = 3

            st1 = "Apparatchik champions <ZONENAME> Workers"

            ' Event 3 puts the zone into tempstring1 and the character into st2; event 6 does the
            ' opposite.
            tempstring1 = "ZONEID==" + param1.ToString + ";"
            st2 = "CHARID=" + param2.ToString
            st11 = "Sir, the Workers of <ZONENAME> deserve a salary augmentation. Remember it is the Workers and bureaucrats that are the lifeblood of our <NATION>. I propose a small raise of " + "+" + c.ToString + " mCr."
            st12 = "Do we agree?"
            st17 = "I agree"
            st19 = "government"
            st21 = 5
            st33 = 1

            st3 = "<CHARNAME> is right, sir. They deserve more."

            ' Besides the shared stat scripts, accept passes the zone and c to exe(346,64,...) and
            ' raises ZONEKEY.workerHapiness by 10, capped at 100.
            st9 = "exe(346,64,ZONEID," + c.ToString + "); CHARSTAT.19=CHARSTAT.19+20; CHARSTAT.19=min(100,CHARSTAT.19); CHARSTAT.20=CHARSTAT.20+20; CHARSTAT.20=min(100,CHARSTAT.20); CHARSTAT.47=CHARSTAT.47*2/3; ZONEKEY.workerHapiness=ZONEKEY.workerHapiness+10; ZONEKEY.workerHapiness=min(ZONEKEY.workerHapiness,100);"
            st13 = "Thank you, sir. I also convey to you the gratitude of the Worker committees of <ZONENAME>."
            st16 = "No sir, we do not"
            st26 = "enforcement"
            st27 = 5
            st23 = "Keep their salary frozen please. "
            st25 = "CHARSTAT.19=CHARSTAT.19-dth(4,8); CHARSTAT.20=CHARSTAT.20-dth(4,8); CHARSTAT.19=max(CHARSTAT.19,0); CHARSTAT.20=max(CHARSTAT.20,0);"
            st28 = "Sorry to hear so, sir. Let's reschedule this topic at a future point in time."

            st1b = "apparatchik1.jpg"


            st2b = "High Apparatchik Effect"

            st2c = "Sir, the Workers of <ZONENAME> deserve a salary augmentation. Remember it is the Workers and bureaucrats that are the lifeblood of our <NATION>."

        End If

        '**************** Approach 1 grow-gov - 4 etatism
        If EventId = 4 Then

            id = 4

            st1 = "Big government is beautiful"
            tempstring1 = "CHARID==" + param2.ToString + ";"

            RandomNumber = DrawMod.RandyNumber.Next(0, 100)
            If RandomNumber <= 33 Then
                st11 = "Sir, we need to increase the Government Profile of our proud <NATION>. We need to adjust the civic curriculum so that students better grasp how essential centralized coordination is to maintaining prosperity and security."
            ElseIf RandomNumber <= 66 Then
                st11 = "Sir, we need to increase the Government Profile of our proud <NATION>. A focused public information effort highlighting the successes of our administration could strengthen respect for governmental leadership."
            Else
                st11 = "Sir, we need to increase the Government Profile of our proud <NATION>. We need to adjust the civic curriculum so that students better grasp how essential centralized coordination is to maintaining prosperity and security."
            End If
            st12 = "Will you put your weight behind <CHARNAME>'s idea?"
            st17 = "Yes"
            st19 = "government"
            ' st21 is 15 here, three times the government tag strength of events 1, 2, 3 and 6.
            ' The reject option is tagged commerce.
            st21 = 15
            st33 = 1

            st3 = "Strength through organization."
            st8 = 10
            st9 = "CHARSTAT.19=CHARSTAT.19+20; CHARSTAT.19=min(100,CHARSTAT.19); CHARSTAT.20=CHARSTAT.20+20; CHARSTAT.20=min(100,CHARSTAT.20); CHARSTAT.47=CHARSTAT.47*2/3;"
            st13 = "Thank you, sir. This push to support the ideology of government planning, is strengthening itself as we speak."
            st16 = "No"
            st26 = "commerce"
            st27 = 5
            st23 = "Our public sector is big enough as it is, sir."
            st25 = "CHARSTAT.19=CHARSTAT.19-dth(4,8); CHARSTAT.20=CHARSTAT.20-dth(4,8); CHARSTAT.19=max(CHARSTAT.19,0); CHARSTAT.20=max(CHARSTAT.20,0);"
            st28 = "Sorry to hear so, sir. I wonder if you are truly sure? Let's reschedule this topic at a future point in time."

            st1b = "apparatchik1.jpg"


            st2b = "High Apparatchik Effect"

            st2c = "Sir, we need to increase the Government Profile of our proud <NATION>."

        End If

        '**************** Approach 1 grow-gov - rank increase
        If EventId = 5 Then

            id = 4

            st1 = "Rank increase request"
            tempstring1 = "CHARID==" + param2.ToString + ";"

            RandomNumber = DrawMod.RandyNumber.Next(0, 100)

            st11 = "Sir, given the expanding scope of my responsibilities, it would be appropriate to formalize my position at a higher salary rank. The office should reflect the weight of its duties."


            st12 = "Will we increase Leader's Rank?"
            st17 = "Yes"
            st19 = "government"
            st21 = 15
            st33 = 1

            st3 = "Rewards keep cadres happy."
            st8 = 10
            ' The script raises CHARSTAT.83 by one and copies it into CHARKEY.rankForLife before
            ' capping CHARSTAT.83 at 4. The candidate filter reads a "rankForLife" entry from
            ' stringlist18 and skips values of 1 or more.
            st9 = "CHARSTAT.83=CHARSTAT.83+1; CHARKEY.rankForLife=CHARSTAT.83; CHARSTAT.83=min(4,CHARSTAT.83); CHARSTAT.19=CHARSTAT.19+20; CHARSTAT.19=min(100,CHARSTAT.19); CHARSTAT.20=CHARSTAT.20+20; CHARSTAT.20=min(100,CHARSTAT.20); CHARSTAT.47=CHARSTAT.47*2/3;"
            st13 = "Thank you, sir. This push to support the ideology of government planning, is strengthening itself as we speak."
            st16 = "No"
            st26 = "mind"
            st27 = 5
            st23 = "Objectively, sir... <CHARNAME> is already paid enough."
            st25 = "CHARSTAT.19=CHARSTAT.19-dth(4,8); CHARSTAT.20=CHARSTAT.20-dth(4,8); CHARSTAT.19=max(CHARSTAT.19,0); CHARSTAT.20=max(CHARSTAT.20,0);"
            st28 = "Sorry to hear so, sir. We'll discuss your decision in the decentralized subcommittee for human resource decisions."

            st1b = "apparatchik1.jpg"


            st2b = "High Apparatchik Effect"

            st2c = "Sir, given the expanding scope of my responsibilities, it would be appropriate to formalize my position at a higher salary rank."

        End If

        '**************** Approach 1 change new gov - 6
        If EventId = 6 Then

            'kick leader
            param1 = temp1

            ' param1 holds the zone id that the event 6 candidate carried in Data1.
            param3 = Val(game.Data.StringListObj(stringlist20).GetData(0, param1, 2))

            c = CInt(Math.Ceiling(param3 * game.EventRelatedObj.Helper_RollDice(20, 2) / 100))


            If c < 2 Then c = 2


            id = 4

            ' The title takes column 7 of the zone's stringlist21 row.
            st1 = "Relieve " + game.Data.StringListObj(stringlist21).GetData(0, param1, 7) + " Governor"

            tempstring1 = "CHARID==" + param2.ToString + ";"

            ' st2 carries the zone id into the stringlist5 text row.
            st2 = "ZONEID=" + param1.ToString

            st11 = "Sir, the current Governor of <ZONENAME> appears unable to meet the administrative and ideological demands of his post. This has already been highlighted in a recent subcommittee report from the analytics department. For the sake of stability, it may be necessary to consider a replacement. If required, I am prepared to assume the responsibility."

            st12 = "Give <CHARNAME> the job?"
            st17 = "Yes"
            st19 = "government"
            st21 = 5
            st33 = 1

            st3 = "<CHARNAME> is more ideologically sound in adminstration approach."

            st9 = "CHARSTAT.19=CHARSTAT.19+20; CHARSTAT.19=min(100,CHARSTAT.19); CHARSTAT.20=CHARSTAT.20+20; CHARSTAT.20=min(100,CHARSTAT.20); CHARSTAT.47=CHARSTAT.47*2/3; ZONEKEY.workerHapiness=ZONEKEY.workerHapiness+10; ZONEKEY.workerHapiness=min(ZONEKEY.workerHapiness,100);"
            ' The accept script ends with exe(346,65,CHARID,ZONEID,50), appended after the shared
            ' stat and worker-happiness updates.
            st9 = st9 + " exe(346,65,CHARID,ZONEID,50); "

            st13 = "Thank you, sir. I also convey to you the gratitude of the Worker committees of <ZONENAME>. Please not that the former Governor did not go quitely and seemed to be very upset. You might consider disciplinary actions there."
            st16 = "No"
            st26 = "mind"
            st27 = 5
            st23 = "Don't give into Apparatchik pressure, sir. "
            st25 = "CHARSTAT.19=CHARSTAT.19-dth(4,8); CHARSTAT.20=CHARSTAT.20-dth(4,8); CHARSTAT.19=max(CHARSTAT.19,0); CHARSTAT.20=max(CHARSTAT.20,0);"
            st28 = "Sorry to hear so, sir. I will however tell the subcommittee to keep an eye on <ZONENAME>."

            st1b = "apparatchik1.jpg"


            st2b = "High Apparatchik Effect"

            st2c = "Sir, the current Governor of <ZONENAME> appears unable to meet the administrative and ideological demands of his post."


        End If

        '**************** Approach 1 grow-gov - 7
        If EventId = 7 Then

            id = 4

            st1 = "Permanent position for <CHARNAME>"
            tempstring1 = "CHARID==" + param2.ToString + ";"

            RandomNumber = DrawMod.RandyNumber.Next(0, 100)

            st11 = "Sir, given the long-term nature of my responsibilities, it would be prudent to formalize my position as a permanent appointment. Continuity at this level is essential for stable governance."

            st12 = "Agree with a lifetime job guarantee?"
            st17 = "Yes"
            st19 = "government"
            st21 = 15
            st33 = 1

            st3 = "Stability will allow long term planning."
            st8 = 10
            ' Accept copies CHARSTAT.6 and CHARSTAT.7 into CHARKEY.jobForLife and
            ' CHARKEY.jobForLifeId. The candidate filter skips characters whose stringlist18
            ' "jobForLife" entry is 1 or more.
            st9 = "CHARKEY.jobForLife=CHARSTAT.6; CHARKEY.jobForLifeId=CHARSTAT.7; CHARSTAT.19=CHARSTAT.19+20; CHARSTAT.19=min(100,CHARSTAT.19); CHARSTAT.20=CHARSTAT.20+20; CHARSTAT.20=min(100,CHARSTAT.20); CHARSTAT.47=CHARSTAT.47*2/3;"
            st13 = "Thank you, sir. Its a huge honor to receive this from you."
            st16 = "No"
            st26 = "commerce"
            st27 = 5
            st23 = "Nothing should be permanent. We should aim for flexibility."
            st25 = "CHARSTAT.19=CHARSTAT.19-dth(4,8); CHARSTAT.20=CHARSTAT.20-dth(4,8); CHARSTAT.19=max(CHARSTAT.19,0); CHARSTAT.20=max(CHARSTAT.20,0);"
            st28 = "Sorry to hear so, sir. Its hard not to think that you have doubts about my ability to do my job."

            st1b = "apparatchik1.jpg"


            st2b = "High Apparatchik Effect"

            st2c = "Sir, given the long-term nature of my responsibilities, it would be prudent to formalize my position as a permanent appointment."

        End If


        '**************** completing

        If id > -1 And EventId > 0 Then


            ' c is reassigned from id here and stored in the header row.
            If id = 1 Then c = 50
            If id = 0 Then c = 40
            If id = 2 Then c = 40
            If id = 3 Then c = 60
            If id = 4 Then c = 40

            ' The header row holds the temp11 key, title st1, id, tempstring1, the fixed "DSD" and
            ' "501" entries, c and the question st12. tempstring2 stays empty for every event
            ' here.
            game.Data.StringListObj(stringlist17).AddRowWithData(temp11.ToString, "1", st1, id.ToString, "0", "0", tempstring1, "", "", "DSD", "501", "1", c.ToString, "", st12, "1", "299", "299", "4", "", "1", tempstring2, "0", "", "", "", "", "", "")
            ' The text row is keyed by temp11 and carries body st11 and st2, which only events 3
            ' and 6 fill.
            game.Data.StringListObj(stringlist5).AddRowWithData(temp11.ToString, "1", "", "1", st11, st2, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' The image row builds its path from st1b under shadow/complex1/, with style "17" for
            ' id 4 and "3" otherwise.
            If id = 4 Then
                game.Data.StringListObj(stringlist6).AddRowWithData(temp11.ToString, "", "", st2b, st2c, "", "shadow/complex1/" + st1b, "17", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Else
                game.Data.StringListObj(stringlist6).AddRowWithData(temp11.ToString, "", "", st2b, st2c, "", "shadow/complex1/" + st1b, "3", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            ' Accept (st4) and reject (st5) rows always follow, both pointing at temp11. The third
            ' row (st10) needs st14 longer than one character, and no event here sets st14.
            game.Data.StringListObj(stringlist12).AddRowWithData(st4.ToString, temp11.ToString, "", st17, st33.ToString)
            game.Data.StringListObj(stringlist12).AddRowWithData(st5.ToString, temp11.ToString, "", st16, st18.ToString)
            If st14.Length > 1 Then
                game.Data.StringListObj(stringlist12).AddRowWithData(st10.ToString, temp11.ToString, "", st14, st20.ToString)
            End If

            ' Tag rows link an option key to a tag name and its strength. The Length > 1 tests
            ' skip the empty defaults.
            If st19.Length > 1 Then
                game.Data.StringListObj(stringlist14).AddRowWithData(st4.ToString, st19, "1", st21.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If st26.Length > 1 Then
                game.Data.StringListObj(stringlist14).AddRowWithData(st5.ToString, st26, "1", st27.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If st30.Length > 1 Then
                game.Data.StringListObj(stringlist14).AddRowWithData(st10.ToString, st30, "1", st32.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            ' Each tag with a nonzero strength also gets a REGKEY update row. A positive strength
            ' uses inv(), so government 15 gives "REGKEY.government = REGKEY.government +
            ' inv(REGKEY.government,15)". A negative one cuts the key by that percent, so -10
            ' gives "... - (REGKEY.x * 10/100)". A strength of 0 leaves st24 empty and writes
            ' nothing.
            If st19.Length > 0 Then
                temp = st21
                tempst3 = st19

                st24 = ""
                If temp > 0 Then st24 = "REGKEY." + tempst3 + " = REGKEY." + tempst3 + " + inv(REGKEY." + tempst3 + "," + Math.Abs(temp).ToString + ")"
                If temp < 0 Then st24 = "REGKEY." + tempst3 + " = REGKEY." + tempst3 + "  - (REGKEY." + tempst3 + " * " + Math.Abs(temp).ToString + "/100)"

                If st24.Length > 0 Then
                    game.Data.StringListObj(stringList_OtherRegGovernment).AddRowWithData(st4.ToString, "", "", st24, "")
                End If
            End If
            If st26.Length > 0 Then
                temp = st27
                tempst3 = st26

                st24 = ""
                If temp > 0 Then st24 = "REGKEY." + tempst3 + " = REGKEY." + tempst3 + " + inv(REGKEY." + tempst3 + "," + Math.Abs(temp).ToString + ")"
                If temp < 0 Then st24 = "REGKEY." + tempst3 + " = REGKEY." + tempst3 + "  - (REGKEY." + tempst3 + " * " + Math.Abs(temp).ToString + "/100)"

                If st24.Length > 0 Then
                    game.Data.StringListObj(stringList_OtherRegGovernment).AddRowWithData(st5.ToString, "", "", st24, "")
                End If
            End If
            If st30.Length > 0 Then
                temp = st32
                tempst3 = st30

                st24 = ""
                If temp > 0 Then st24 = "REGKEY." + tempst3 + " = REGKEY." + tempst3 + " + inv(REGKEY." + tempst3 + "," + Math.Abs(temp).ToString + ")"
                If temp < 0 Then st24 = "REGKEY." + tempst3 + " = REGKEY." + tempst3 + "  - (REGKEY." + tempst3 + " * " + Math.Abs(temp).ToString + "/100)"

                If st24.Length > 0 Then
                    game.Data.StringListObj(stringList_OtherRegGovernment).AddRowWithData(st10.ToString, "", "", st24, "")
                End If
            End If


            ' The accept script and its reply are always written, keyed st4. The reject pair needs
            ' a reply longer than one character. The third pair needs st6, which stays empty.
            game.Data.StringListObj(stringList_OtherRegGovernment).AddRowWithData(st4.ToString, "0", "", st9, st13)

            If st28.Length > 1 Then
                game.Data.StringListObj(stringList_OtherRegGovernment).AddRowWithData(st5.ToString, "0", "", st25, st28)
            End If
            If st6.Length > 1 Then
                game.Data.StringListObj(stringList_OtherRegGovernment).AddRowWithData(st10.ToString, "0", "", st7, st6)
            End If


            ' Advisor lines are written to stringList_OtherRegPresident per option whenever the
            ' line is longer than one character.
            If st3.Length > 1 Then
                game.Data.StringListObj(stringList_OtherRegPresident).AddRowWithData(st4.ToString, "0", "1", st3, "0")
            End If
            If st23.Length > 1 Then
                game.Data.StringListObj(stringList_OtherRegPresident).AddRowWithData(st5.ToString, "0", "1", st23, "0")
            End If
            If st31.Length > 1 Then
                game.Data.StringListObj(stringList_OtherRegPresident).AddRowWithData(st10.ToString, "0", "1", st31, "0")
            End If

            ' Cost rows are written only when positive: "PP" from st8, st18 and st20, then
            ' "credits" from st15, st29 and st22. Events 1, 4, 5 and 7 cost 10 PP and event 2
            ' costs 500 credits, all on the accept option.
            If st8 > 0 Then
                game.Data.StringListObj(stringList_OtherRegSenate).AddRowWithData(st4.ToString, "1", "PP", st8.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If st18 > 0 Then
                game.Data.StringListObj(stringList_OtherRegSenate).AddRowWithData(st5.ToString, "1", "PP", st18.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If st20 > 0 Then
                game.Data.StringListObj(stringList_OtherRegSenate).AddRowWithData(st10.ToString, "1", "PP", st20.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            If st15 > 0 Then
                game.Data.StringListObj(stringList_OtherRegSenate).AddRowWithData(st4.ToString, "1", "credits", st15.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If st29 > 0 Then
                game.Data.StringListObj(stringList_OtherRegSenate).AddRowWithData(st5.ToString, "1", "credits", st29.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If st22 > 0 Then
                game.Data.StringListObj(stringList_OtherRegSenate).AddRowWithData(st10.ToString, "1", "credits", st22.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
        End If

        '***************


    End Sub

End Class
