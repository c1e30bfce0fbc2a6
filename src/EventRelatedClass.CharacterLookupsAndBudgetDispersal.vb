' Resolves characters, their names, job titles and sign-off text from the string lists kept in the
' scenario data, counts a regime's units, and spreads the current regime's budget points down a
' chain of frameworks. Character rows are matched by comparing numeric text columns: column 5 is
' the regime id, column 6 the job type, column 7 the job-specific id and column 8 the location.
' The budget routine runs in a fixed order. It seeds missing allocation rows, calls
' Helper_AutoBudget, then passes points from the regime pool to type-1 frameworks, from those to
' the type-2 frameworks tied to them, and finally to allocation targets. Along the way, character
' rows win random cuts that are added to their column 28. The last helper appends a registry row
' for a new model type.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Builds a closing block of text signed by one character. instanceType chooses how the
    ''' character is found: 0 gives the secretary, 1 a budget row's director, 2 and 3 a character
    ''' column lookup, 4 the given id, 5 and 6 a unit's commander. Whenever a branch finds nothing,
    ''' the fallback is the regime's secretary.
    ''' </summary>
    Public Function Helper_TextExtro(Optional instanceType As Integer = 0, Optional instanceId As Integer = 0) As String
        Dim scenar As String = "SE_Data"
        Dim slot184 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 184, 0, 0))
        Dim slot196 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 196, 0, 0))
        Dim slot188 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 188, 0, 0))
        Dim slot123 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 123, 0, 0))
        Dim myregimeid As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim charid As Integer = -1
        ' The first job-type-8 character of the current regime, used as the fallback throughout.
        ' When the regime has none, it is -1.
        Dim idefaultchar As Integer = Helper_GetCharacterId(myregimeid, 8, 0, 0, -1)

        If instanceType = 0 Then
            charid = Helper_GetCharacterId(myregimeid, 8, 0, 0, -1)
        End If
        If instanceType = 1 Then
            Dim diName As String
            Dim chartype As Integer
            ' For type 1, instanceId is a row id in slot 184. Column 1 of that row is a key into
            ' slot 188, whose column 2 picks the job type to search: 1 searches for job 5, 2
            ' searches for job 9, and any other value leaves charid at -1 until the fallback.
            Dim diid As Integer = CInt(Val(game.Data.StringListObj(slot184).GetData(0, instanceId, 1)))
            chartype = CInt(Val(game.Data.StringListObj(slot188).GetData(0, diid, 2)))

            ' An instanceId of 0 or below means no specific area, so the secretary signs.
            If instanceId > 0 Then
                If chartype = 1 Then
                    charid = Helper_GetCharacterId(myregimeid, 5, instanceId, 0)
                ElseIf chartype = 2 Then
                    charid = Helper_GetCharacterId(myregimeid, 9, instanceId, 0)
                End If
                ' Helper_GetCharacterId returns -1 when nothing matches, so this test switches to
                ' the secretary.
                If charid < 1 Then charid = idefaultchar
                diName = game.Data.StringListObj(slot188).GetData(0, diid, 1)
            Else
                charid = idefaultchar
                diName = "Secretariate"
            End If
        End If
        If instanceType = 2 Then
            ' Judging by its use with "bp" further down, GetData2 finds the character row whose
            ' column 6 is 11 and column 7 is instanceId, and reads that row's column 0 (the
            ' character id).
            charid = CInt(Val(game.Data.StringListObj(slot196).GetData2(6, 11, 7, instanceId, 0)))
            If charid < 1 Then charid = idefaultchar
        End If
        If instanceType = 5 Then
            ' The commander is only looked up when the historical unit still maps to a live unit.
            ' Otherwise charid stays -1 and is replaced by the secretary further down.
            Dim hisUnit As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(instanceId)
            Dim unitNr As Integer = game.HandyFunctionsObj.GetUnitByHistorical(hisUnit)
            If unitNr > -1 Then
                Dim unitName As String = game.Data.UnitObj(unitNr).Name
                charid = Helper_GetFirstCommander(instanceId)
            End If
        End If
        If instanceType = 6 Then
            Dim hisUnit As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(instanceId)
            Dim unitNr As Integer = game.HandyFunctionsObj.GetUnitByHistorical(hisUnit)
            If unitNr > -1 Then
                Dim unitName As String = game.Data.UnitObj(unitNr).Name
                ' Tries job type 3 first, then job type 4, for the same unit id.
                ' Helper_GetCharacterId returns -1 immediately if instanceId is -1.
                charid = Helper_GetCharacterId(myregimeid, 3, instanceId, 0, -1)
                If charid = -1 Then
                    charid = Helper_GetCharacterId(myregimeid, 4, instanceId, 0, -1)
                End If
            End If
            If charid = -1 Then
                charid = idefaultchar
            End If
        End If
        If instanceType = 3 Then
            Dim govPov As String = game.Data.StringListObj(slot123).GetData(0, instanceId, 7)
            ' Governor lookup: finds the row with column 6 equal to 10 and column 7 equal to
            ' instanceId. Ids of 0 or below fall back to the secretary.
            charid = CInt(Val(game.Data.StringListObj(slot196).GetData2(6, 10, 7, instanceId, 0)))
            If charid <= 0 Then charid = idefaultchar
        End If
        If instanceType = 4 Then
            ' The id is taken as given. A value such as -5 escapes the -1 check below, so it falls
            ' through to the "Keeping you informed" text.
            charid = instanceId
        End If
        ' Covers unknown instanceType values and the type 5 case where no live unit or commander
        ' was found.
        If charid = -1 Then
            charid = idefaultchar
        End If

        Dim MySalutation As String
        Dim MyFN As String
        Dim MyLN As String
        Dim uvb As String
        Dim txt As String

        If charid > -1 Then
            MySalutation = game.Data.StringListObj(slot196).GetData(0, charid, 2)
            MyFN = game.Data.StringListObj(slot196).GetData(0, charid, 3)
            MyLN = game.Data.StringListObj(slot196).GetData(0, charid, 4)

            Dim myName As String = MyFN + " " + MyLN

            ' The rank prefix is only added when the Designer value parses to 220 or more and
            ' column 83 holds a rank above 0. The result then reads like "Rank First Last".
            If CInt(Val(game.Data.Designer)) >= 220 Then
                Dim rank As Integer = CInt(Val(game.Data.StringListObj(slot196).GetData(0, charid, 83)))
                If rank > 0 Then
                    Dim myRank As String = Helper_GetRankString(charid)
                    myName = myRank + " " + myName
                End If
            End If

            uvb = vbNewLine

            ' The result is a newline, the greeting text for this character, a comma, two
            ' newlines, and the signature name.
            txt = uvb + Helper_Lookup("<GREETINGS>", charid) + "," + vbNewLine + vbNewLine + myName
        Else
            ' Only reached when no character id could be found, not even the secretary.
            txt = vbNewLine + "Keeping you informed, sir!"
        End If

        Return txt
    End Function

    ''' <summary>
    ''' Counts units whose Regime equals the regime index found for regimeId and whose PreDef is -1.
    ''' The loop runs up to UnitCounter inclusive. An unknown regime id returns 0.
    ''' </summary>
    Public Function Helper_CountUnitsForRegime(regimeId As Integer) As Integer
        Dim count As Integer = 0
        Dim iRegime As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        If iRegime > -1 Then
            For i As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = iRegime And game.Data.UnitObj(i).PreDef = -1 Then count += 1
            Next
        End If
        Return count
    End Function

    ''' <summary>
    ''' Linear scan that returns column 0 of the first row matching regime and job type. A
    ''' jobSpecificId of -1 matches any column 7 value, and a locationSpecificId of 0 or below
    ''' matches any column 8 value. The default jobSpecificId of 0 matches only rows whose column 7
    ''' is 0. Returns -1 when no row matches.
    ''' </summary>
    Public Function Helper_GetCharacterId(regimeId As Integer, jobTypeId As Integer, Optional jobSpecificId As Integer = 0, Optional locationSpecificId As Integer = 0, Optional ByVal charStringListSlot As Integer = -1) As Integer
        Dim scenar As String = "SE_Data"

        ' For commander job types 3 and 4, -1 is a missing unit rather than a wildcard, so the
        ' lookup fails instead of returning any commander.
        If (jobTypeId = 3 Or jobTypeId = 4) AndAlso jobSpecificId = -1 Then Return -1

        Dim slot As Integer
        ' Callers may pass an already resolved list index. Otherwise the character list (slot 196)
        ' is used.
        If charStringListSlot > -1 Then
            slot = charStringListSlot
        Else
            slot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 196, 0, 0)) 'characters 1
        End If

        For i = 0 To game.Data.StringListObj(slot).Length

            Dim regime As Integer = CIntVal(game.Data.StringListObj(slot).Data(i, 5))
            If regime = regimeId Then
                Dim jobType As Integer = CIntVal(game.Data.StringListObj(slot).Data(i, 6))
                If jobType = jobTypeId Then
                    Dim jobSpecific As Integer = CIntVal(game.Data.StringListObj(slot).Data(i, 7))
                    If jobSpecific = jobSpecificId Or jobSpecificId = -1 Then
                        Dim locationSpecific As Integer = CIntVal(game.Data.StringListObj(slot).Data(i, 8))
                        If locationSpecific = locationSpecificId Or locationSpecificId <= 0 Then
                            Dim charId As Integer = CIntVal(game.Data.StringListObj(slot).Data(i, 0))
                            Return charId
                        End If
                    End If
                End If
            End If
        Next i

        Return -1
    End Function

    Public Function Helper_GetCharacterName(charId As Integer) As String
        Dim scenar As String = "SE_Data"
        Dim slot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 196, 0, 0)) 'characters 1

        Dim ret As String
        ' Joins column 3 and column 4 of the character row with a single space.
        ret = game.Data.StringListObj(slot).GetData(0, charId, 3) 'FN
        ret = ret + " " + game.Data.StringListObj(slot).GetData(0, charId, 4) 'LN

        Return ret
    End Function


    ''' <summary>
    ''' Builds a title from the character's job type in column 6 and job-specific id in column 7.
    ''' shortJobType asks for just the role and shortJobSpecific for just the target. The target
    ''' check comes later in each branch, so it wins when both flags are set. Job types not handled
    ''' here return an empty string.
    ''' </summary>
    Public Function Helper_GetCharacterJobTitle(charId As Integer, Optional ByVal shortJobType As Boolean = False, Optional ByVal shortJobSpecific As Boolean = False) As String
        Dim scenar As String = "SE_Data"

        Dim slot143 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 143, 0, 0))
        Dim slot196 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 196, 0, 0))
        Dim slot184 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 184, 0, 0))
        Dim slot123 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 123, 0, 0))
        Dim slot188 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 188, 0, 0))

        Dim myRegimeId As Integer = CInt(Val(game.Data.StringListObj(slot196).GetData(0, charId, 5)))
        Dim jobType As Integer = CInt(Val(game.Data.StringListObj(slot196).GetData(0, charId, 6)))
        Dim jobSpecific As Integer = CInt(Val(game.Data.StringListObj(slot196).GetData(0, charId, 7)))

        Dim ret As String = ""

        If jobType = 1 Then
            ret = "Reserve Pool member"
        End If

        Dim director As String
        Dim jos As Integer
        If jobType = 5 Then
            ' The job-specific id is a slot 184 row. Its column 1 is the key of the slot 188 row
            ' whose column 1 holds the area name, the same chain Helper_TextExtro uses.
            jos = CInt(Val(game.Data.StringListObj(slot184).GetData(0, jobSpecific, 1))) 'id of director-area
            director = game.Data.StringListObj(slot188).GetData(0, jos, 1) 'name of director-area
            ret = "Director of " + director
            If shortJobType Then ret = "Director"
            If shortJobSpecific Then ret = director
        End If

        ' Prefers the live unit's name and falls back to the historical unit's name. If the
        ' historical unit id is unknown, the result stays empty unless shortJobType is set.
        If jobType = 3 Or jobType = 4 Then
            jos = game.HandyFunctionsObj.GetHistoricalUnitByID(jobSpecific)
            If jos > -1 Then
                Dim x = game.HandyFunctionsObj.GetUnitByHistorical(jos)
                If x > -1 Then
                    ret = "Commander of " + game.Data.UnitObj(x).Name
                Else
                    ret = "Commander of " + game.Data.HistoricalUnitObj(jos).Name
                End If
            End If

            If shortJobType Then ret = "Commander"
            If jos > -1 Then
                Dim x = game.HandyFunctionsObj.GetUnitByHistorical(jos)
                ' When no live unit exists, the target-only request still returns the full
                ' "Commander of" text, not the bare name.
                If shortJobSpecific Then
                    If x > -1 Then
                        ret = game.Data.UnitObj(x).Name
                    Else
                        ret = "Commander of " + game.Data.HistoricalUnitObj(jos).Name
                    End If
                End If
            End If
        End If

        If jobType = 6 Then ret = "Advisor"
        If jobType = 8 Then ret = "Secretary"

        If jobType = 9 Then
            jos = CInt(Val(game.Data.StringListObj(slot184).GetData(0, jobSpecific, 1))) 'id of director-area
            director = game.Data.StringListObj(slot188).GetData(0, jos, 1) 'name of director-area
            ret = "Head of " + director
            If shortJobType Then ret = "Dep. Head"
            If (shortJobSpecific) Then ret = director
        End If
        If jobType = 10 Then
            Dim govPov As String = game.Data.StringListObj(slot123).GetData(0, jobSpecific, 7)
            ' A column 7 value of "-1" in the province row is treated as a governor without a
            ' province.
            If govPov = "-1" Then
                ret = "Former Governor"
                If shortJobType Then ret = "Governor"
                If shortJobSpecific Then ret = "None"
            Else
                ret = "Governor of " + govPov
                If shortJobType Then ret = "Governor"
                If shortJobSpecific Then ret = govPov
            End If

        End If

        ' Job type 2 reads only historical unit names. It never looks up the live unit.
        If jobType = 2 Then
            jos = game.HandyFunctionsObj.GetHistoricalUnitByID(jobSpecific)
            If jos > -1 Then
                ret = "Commander of " + game.Data.HistoricalUnitObj(jos).Name
            End If

            If shortJobType Then ret = "Commander"
            If shortJobSpecific AndAlso jos > -1 Then ret = game.Data.HistoricalUnitObj(jos).Name

        End If

        ' The title word comes from column 10 of the slot 143 row keyed by the regime id, with its
        ' first letter raised. For example, "president" becomes "President of" followed by the
        ' regime name. If the regime is not found, the result is empty and the short title is
        ' empty too.
        If jobType = 11 Then
            Dim reg As Integer = game.HandyFunctionsObj.GetRegimeByID(jobSpecific)
            Dim exec As String = ""
            If reg > -1 Then
                exec = game.Data.StringListObj(slot143).GetData(0, jobSpecific, 10)
                If exec.Length >= 2 Then
                    exec = Left(exec, 1).ToUpper + Mid(exec, 2)
                End If
                ret = exec + " of " + game.Data.RegimeObj(reg).Name
            End If
            If shortJobType Then ret = exec
            If shortJobSpecific AndAlso reg > -1 Then ret = game.Data.RegimeObj(reg).Name
        End If

        If jobType = 12 Then
            ret = ""
            If shortJobSpecific Then ret = "Unspecified"
        End If

        Return ret
    End Function

    Public Sub ExecHardcodedStory_Rules_BudgetDispersal(storyId As Integer, instance1id As Integer, instance2id As Integer)

        Dim scenar As String = "SE_Data"

        Dim slot204 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 204, 0, 0)) 'indepth topics
        Dim slot196 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 196, 0, 0)) 'characters 1
        Dim slot191 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 191, 0, 0)) 'orgs
        Dim slot123 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 123, 0, 0)) 'provinces
        Dim slot148 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 148, 0, 0)) 'diplomacy
        Dim slot144 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 144, 0, 0)) 'incomes
        Dim slot184 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 184, 0, 0)) 'directors
        Dim slot185 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 185, 0, 0)) 'directorbudgets
        Dim slot189 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 189, 0, 0)) 'directorareas
        Dim slot188 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 188, 0, 0)) 'director framework
        Dim slot210 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 210, 0, 0)) 'karotariat

        Dim i, ii, jj, vv As Integer
        Dim budgetId, jJobDir, iOrg, orgType, perc, spent As Integer
        Dim bp, buroBonus As Integer
        Dim tot As Integer
        Dim added As Integer
        Dim diArea As Integer
        Dim type As Integer
        Dim director As Integer
        Dim v1, yearspay As Integer
        Dim p As SimpleList = New SimpleList
        Dim j1, j2, j3 As Integer
        Dim v2 As Integer

        Dim newID = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim myRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        myRegimeId = game.Data.RegimeObj(game.Data.Turn).id

        ' Seeding pass: each budget row owned by the current regime (column 2) that has no
        ' allocation rows in slot 185 gets equal-share rows. One row is added for each slot 189
        ' entry whose column 2 equals the budget row's column 1.
        For ii = 0 To game.Data.StringListObj(slot184).Length
            budgetId = CInt(Val(game.Data.StringListObj(slot184).Data(ii, 0))) 'id
            director = CInt(Val(game.Data.StringListObj(slot184).Data(ii, 1))) 'director (character) id
            orgType = CInt(Val(game.Data.StringListObj(slot184).Data(ii, 2))) 'org instance

            If orgType = myRegimeId Then

                ' Rows that already have allocations keep their saved percentages. Seeding only
                ' happens once per budget id.
                If Not game.Data.StringListObj(slot185).FindValue(0, budgetId) Then

                    'At least 1 target needed so that alloc is eventually made

                    p = New SimpleList
                    For jj = 0 To game.Data.StringListObj(slot189).Length
                        iOrg = CInt(Val(game.Data.StringListObj(slot189).Data(jj, 0)))
                        v1 = CInt(Val(game.Data.StringListObj(slot189).Data(jj, 2)))
                        If v1 = director Then
                            p.Add(iOrg, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next jj

                    If p.Counter > -1 Then
                        ' Integer division with rounding, and the remainder goes to the first row
                        ' only. With 3 targets, perc = CInt(33.33) = 33 and v2 = 100 - 99 = 1,
                        ' so the first row gets 34 and the others 33.
                        perc = 100.0 / (p.Counter + 1)
                        ' The remainder can be negative. With 6 targets, perc is CInt(16.67) = 17
                        ' and v2 is 100 - 102 = -2, so the first row gets 15 and the total stays
                        ' 100.
                        v2 = 100 - perc * (p.Counter + 1)
                        For jj = 0 To p.Counter
                            ' Allocation row layout: budget id, target id, percentage, spent
                            ' points (filled in the last pass), and a trailing 0.
                            game.Data.StringListObj(slot185).AddRowWithData(budgetId.ToString, p.Id(jj).ToString, If(jj = 0, perc + v2, perc).ToString, 0.ToString, 0.ToString)
                        Next jj
                    End If

                End If

            End If

        Next ii

        ' Runs after seeding and before the regime's points are read from slot 210.
        Helper_AutoBudget() 'update budget monies

        'Step 3a: distribute government-allocated monies for topic frameworks organically

        Dim dosh As Integer

        'Get director bp
        tot = 0
        ' Reads the row in slot 210 whose column 0 is the regime id and column 1 is "bp", and
        ' takes its column 2. buroBonus is a percentage increase: bp 200 with a bonus of 15
        ' becomes 200 + 30 = 230.
        bp = CInt(Val(game.Data.StringListObj(slot210).GetData2(0, myRegimeId, 1, "bp", 2)))
        buroBonus = CInt(Val(game.Data.StringListObj(slot210).GetData2(0, myRegimeId, 1, "buroBonus", 2)))
        If buroBonus > 0 Then bp = bp + CInt(bp * buroBonus / 100.0)

        'from framework: reduce spend momentum
        For vv = 0 To game.Data.StringListObj(slot196).Length
            iOrg = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 5)))
            type = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 6)))
            diArea = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 7)))

            ' Advisor pass: each advisor (job type 6) of the regime rolls against column 29.
            ' Random.Next(1, 100) yields 1 to 99, so a value of 99 or more always succeeds and 0
            ' never does.
            If iOrg = myRegimeId And type = 6 Then

                jJobDir = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 49)))
                v1 = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 29)))
                yearspay = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 28)))

                ' Each success takes CInt(bp / 10) + 1 from the shared pool and adds five times
                ' that amount to column 28. With bp 230, 24 is taken, bp becomes 206, and column
                ' 28 gains 120. Later advisors draw from the reduced pool.
                If v1 >= DrawMod.RandyNumber.Next(1, 100) Then
                    perc = CInt(bp / 10) + 1
                    bp = bp - perc
                    yearspay = yearspay + perc * 5
                    game.Data.StringListObj(slot196).Data(vv, 28) = yearspay.ToString
                End If
            End If
        Next vv
        ' When the pool is already 0, each success still takes 1, so the total can end below zero.
        ' This line clamps it back to 0.
        If bp < 1 Then bp = 0

        'Distribute funds to topic-based frameworks
        tot = 100
        ' Splits the pool among type-1 frameworks (slot 188 column 2 of the row's key) by their
        ' column 3 percentage, against a shrinking tot. With bp 200 and shares of 50, 30 and 20:
        ' 100 is taken (bp 100, tot 50), then CInt(100*30/50) = 60 (bp 40, tot 20), then 40,
        ' ending at bp 0.
        For i = 0 To game.Data.StringListObj(slot184).Length
            budgetId = CInt(Val(game.Data.StringListObj(slot184).Data(i, 0))) 'id
            director = CInt(Val(game.Data.StringListObj(slot184).Data(i, 1))) 'director (character) id
            orgType = CInt(Val(game.Data.StringListObj(slot184).Data(i, 2))) 'org instance

            type = CInt(Val(game.Data.StringListObj(slot188).GetData(0, director, 2))) 'type: topic, targetorg, rko
            If orgType = myRegimeId And type = 1 Then
                added = CInt(Val(game.Data.StringListObj(slot184).Data(i, 3))) 'percentage allocation
                perc = CInt(bp * added / tot)
                bp = bp - perc
                tot = tot - added
                ' Columns 4 and 5 both receive the share. The next pass overwrites column 4 with
                ' the framework's remainder, so column 5 keeps the original share.
                game.Data.StringListObj(slot184).Data(i, 4) = perc.ToString
                game.Data.StringListObj(slot184).Data(i, 5) = perc.ToString

            End If
        Next i

        ' Whatever the framework percentages did not claim is saved back as the regime's "bp" and
        ' carries over to the next call.
        game.Data.StringListObj(slot210).SetData2(0, myRegimeId, 1, "bp", 2, bp, True)

        'Distribute funds to director-based frameworks
        For i = 0 To game.Data.StringListObj(slot184).Length
            ' Second pass, per type-1 framework: its column 4 becomes a local pool. Directors tied
            ' to this budget row take cuts from it, then child type-2 frameworks get shares.
            budgetId = CInt(Val(game.Data.StringListObj(slot184).Data(i, 0))) 'id
            director = CInt(Val(game.Data.StringListObj(slot184).Data(i, 1))) 'director (character) id
            orgType = CInt(Val(game.Data.StringListObj(slot184).Data(i, 2))) 'org instance

            type = CInt(Val(game.Data.StringListObj(slot188).GetData(0, director, 2))) 'type: topic, targetorg, rko
            If orgType = myRegimeId And type = 1 Then
                dosh = CInt(Val(game.Data.StringListObj(slot184).Data(i, 4)))
                tot = 100
                bp = dosh

                'from framework: reduce spend momentum
                For vv = 0 To game.Data.StringListObj(slot196).Length
                    iOrg = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 5)))
                    type = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 6)))
                    diArea = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 7)))

                    If iOrg = myRegimeId And type = 5 And diArea = budgetId Then

                        jJobDir = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 49)))
                        v1 = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 29)))
                        yearspay = CInt(Val(game.Data.StringListObj(slot196).Data(vv, 28)))

                        If v1 >= DrawMod.RandyNumber.Next(1, 100) Then
                            ' Directors of this area draw a fifth of the framework's points plus 1
                            ' per successful roll. This is matched through column 7 of the
                            ' character row against the budget row id.
                            perc = CInt(bp / 5) + 1
                            ' With a pool of 60, a director takes 13, leaving 47, and column 28
                            ' gains 65.
                            bp = bp - perc
                            yearspay = yearspay + perc * 5
                            game.Data.StringListObj(slot196).Data(vv, 28) = yearspay.ToString
                        End If
                    End If
                Next vv
                ' The same clamp as the advisor pass, for successes rolled on an empty pool.
                If bp < 0 Then bp = 0

                'get rkoids for topic

                For vv = 0 To game.Data.StringListObj(slot184).Length
                    j1 = CInt(Val(game.Data.StringListObj(slot184).Data(vv, 0))) 'id
                    j2 = CInt(Val(game.Data.StringListObj(slot184).Data(vv, 1))) 'director (character) id
                    j3 = CInt(Val(game.Data.StringListObj(slot184).Data(vv, 2))) 'org instance
                    type = CInt(Val(game.Data.StringListObj(slot188).GetData(0, j2, 2))) 'type: topic, targetorg, rko
                    spent = CInt(Val(game.Data.StringListObj(slot188).GetData(0, j2, 3)))
                    ' A child is a type-2 framework owned by this regime whose slot 188 column 3
                    ' equals the parent row's key in slot 188.
                    If j3 = myRegimeId And type = 2 And spent = director Then
                        added = CInt(Val(game.Data.StringListObj(slot184).Data(vv, 3))) 'percentage allocation
                        ' tot stays 100 in this loop, so each child's share is taken from the
                        ' shrinking remainder. With bp 100 and two children at 50 each, they get
                        ' 50 and then 25.
                        perc = CInt(bp * added / tot)
                        bp = bp - perc
                        game.Data.StringListObj(slot184).Data(vv, 4) = perc.ToString
                        game.Data.StringListObj(slot184).Data(vv, 5) = perc.ToString
                    End If
                Next vv
                ' The parent keeps what its children did not take. In the example above that is
                ' 25, stored in column 4.
                game.Data.StringListObj(slot184).Data(i, 4) = bp.ToString

            End If
        Next i


        'Step : distribute funds from frameworks to objectives

        For i = 0 To game.Data.StringListObj(slot184).Length
            ' Final pass: every regime budget row spreads its column 4 points over its slot 185
            ' allocation rows. This runs after both earlier passes, so column 4 already holds each
            ' framework's final amount.
            budgetId = CInt(Val(game.Data.StringListObj(slot184).Data(i, 0))) 'id
            director = CInt(Val(game.Data.StringListObj(slot184).Data(i, 1))) 'director (character) id
            orgType = CInt(Val(game.Data.StringListObj(slot184).Data(i, 2))) 'org instance

            If orgType = myRegimeId Then
                dosh = CInt(Val(game.Data.StringListObj(slot184).Data(i, 4)))
                tot = 100
                bp = dosh

                For jj = 0 To game.Data.StringListObj(slot185).Length
                    j1 = CInt(Val(game.Data.StringListObj(slot185).Data(jj, 0))) 'id
                    j2 = CInt(Val(game.Data.StringListObj(slot185).Data(jj, 1))) 'target
                    j3 = CInt(Val(game.Data.StringListObj(slot185).Data(jj, 2))) 'percentage allocation
                    If j1 = budgetId And bp > 0 Then 'this = found budget

                        ' The same shrinking-tot split as the first framework pass. With bp 3 and
                        ' allocations of 34, 33 and 33, each row gets 1: CInt(1.02), then
                        ' CInt(2*33/66), then CInt(1*33/33).
                        perc = CInt(bp * j3 / tot)

                        ' A positive percentage never gets 0 while points remain. With bp 1 and
                        ' allocations of 34, 33 and 33, the first row is raised from 0 to 1, and
                        ' the other rows take the zero branch below.
                        If perc = 0 And j3 > 0 Then
                            perc = 1
                        End If

                        bp = bp - perc
                        tot = tot - j3
                        game.Data.StringListObj(slot185).Data(jj, 3) = perc.ToString
                    Else
                        ' Allocation rows reached after the pool is empty have their spent column
                        ' reset to 0 instead of keeping an earlier value.
                        If j1 = budgetId Then
                            game.Data.StringListObj(slot185).Data(jj, 3) = 0.ToString
                        End If
                    End If
                Next jj

            End If
        Next i

    End Sub

    Public Sub Helper_NewAuxModel(libname As String, tid As Integer, regimeId As Integer)
        Dim scenar As String = "SE_Data"

        Dim slot228 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(scenar, 228, 0, 0)) 'master/aux model registry
        'id, kind (900: master, 901 aux, 902 custom), targetregime, model name, activeState (0, 1)

        Dim id As Integer = game.Data.StringListObj(slot228).GetHighestValue(0, False)
        ' New ids are one above the highest value found in column 0, so an empty or negative
        ' registry starts at 1.
        If id < 0 Then id = 0
        id += 1

        Dim t As Integer = game.Data.FindSFType(libname, tid)
        ' If the library and type pair is not found, nothing is added.
        If t < 0 Then Exit Sub

        ' The row follows the layout above: kind 901, inactive state 0, the type's name and Id,
        ' three zero columns, and trailing empty strings.
        game.Data.StringListObj(slot228).AddRowWithData(id.ToString, (901).ToString, regimeId.ToString, game.Data.SFTypeObj(t).Name, 0.ToString, game.Data.SFTypeObj(t).Id.ToString, 0.ToString, 0.ToString, 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

    End Sub

End Class
