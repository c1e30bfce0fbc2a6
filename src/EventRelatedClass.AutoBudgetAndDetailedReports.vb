' Rebalances budget weights stored as text in one SE_Data string list, and appends report rows for
' a regime to another SE_Data list. Helper_AutoBudget works in two stages for the regime whose
' turn it is. First it normalises the top-level rows it selects so their column-3 weights total
' 100. Then, for each of those rows, it fills and trims the linked child rows. Each report helper
' resolves a regime id, returns early when that regime is AI-controlled, and otherwise appends a
' row holding type, instance, regime, text, extra data and custom report naming.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Rewrites column 3 of the sd1 list in place and returns nothing. The top-level stage and the
    ''' child stage reuse the same locals, so each stage resets its counters before use. Weights are
    ''' Integers, and Option Strict is off, so divisions below are rounded when assigned rather than
    ''' truncated.
    ''' </summary>
    Public Sub Helper_AutoBudget()

        Dim i, j, con, veh, ship, theID, gov, m, correctCon, correctGov, weightToShare, HighestOrLowest, totalWeight, totalWeigth2, percentagepointsPresent As Integer
        Dim correctWeightForVehicleFinance As Single
        Dim SEI As String = "SE_Data"
        Dim n, correctBudget, vehORcon, co, currentPoints, Sum, prevSum As Integer
        Dim point As SimpleList
        point = New SimpleList

        Dim staID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim regID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' In sd1, column 2 is compared with the current regime id and column 3 holds the weight as
        ' text. sd5 is read through GetData for a flag in column 2 and for a value in column 3
        ' that is matched against a parent row.
        Dim sd1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEI, 184, 0, 0))
        Dim sd5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEI, 188, 0, 0))
        Dim checker1, checker2, AllowedToChangeMoney As Integer


        totalWeight = 0
        totalWeigth2 = 0
        HighestOrLowest = 0
        correctBudget = 0
        weightToShare = 0
        point = New SimpleList
        ' First pass: select the rows owned by the current regime whose sd5 flag is 1. Positive
        ' weights are summed into totalWeight, and weights below 1 are counted as unset. The loop
        ' bound includes Length itself.
        For n = 0 To game.Data.StringListObj(sd1).Length
            con = Val(game.Data.StringListObj(sd1).Data(n, 0))
            gov = Val(game.Data.StringListObj(sd1).Data(n, 1))
            correctCon = Val(game.Data.StringListObj(sd1).Data(n, 2))
            checker1 = Val(game.Data.StringListObj(sd5).GetData(0, gov, 2))
            If correctCon = regID And checker1 = 1 Then
                correctBudget += 1
                Sum = Val(game.Data.StringListObj(sd1).Data(n, 3))
                point.Add(n, Sum, 0, 0, 0, 0, 0, True, False)
                If Sum < 1 Then HighestOrLowest += 1 Else totalWeight += Sum
            End If
        Next

        totalWeigth2 = totalWeight
        ' Runs only when some weight is unset, and gives every unset row an equal share. The pool
        ' is forced to 100 for a single row, and raised to 100/count when the set weights total
        ' less than that. Example: three rows weighted 0, 40, 0 give 40/3 = 13.33, stored as 13 in
        ' both empty rows.
        If HighestOrLowest > 0 Then
            If correctBudget = 1 Then totalWeight = 100
            If correctBudget > 1 And totalWeight < (100 / correctBudget) Then totalWeight = 100 / correctBudget
            weightToShare = totalWeight / correctBudget
            ' point is rebuilt to hold the filled weights, so totalWeight now includes them, while
            ' totalWeigth2 keeps the sum from before filling.
            point = New SimpleList
            totalWeight = 0
            For n = 0 To game.Data.StringListObj(sd1).Length
                con = Val(game.Data.StringListObj(sd1).Data(n, 0))
                gov = Val(game.Data.StringListObj(sd1).Data(n, 1))
                correctCon = Val(game.Data.StringListObj(sd1).Data(n, 2))
                checker1 = Val(game.Data.StringListObj(sd5).GetData(0, gov, 2))
                If correctCon = regID And checker1 = 1 Then
                    Sum = Val(game.Data.StringListObj(sd1).Data(n, 3))
                    If Sum < 1 Then
                        game.Data.StringListObj(sd1).Data(n, 3) = weightToShare.ToString
                        Sum = weightToShare
                    End If
                    point.Add(n, Sum, 0, 0, 0, 0, 0, True, False)
                    totalWeight += Sum
                End If
            Next
        End If

        ' Above 100: scale each weight by the pre-fill sum over the new sum, which is 1 when
        ' nothing was filled, and apply a floor of 5. Then take 1 from whichever entry ReverseSort
        ' puts first until the sum is 100. Example: set weights 60 and 70 give a factor of 1 and
        ' thirty one-point cuts.
        If totalWeight > 100 Then

            correctWeightForVehicleFinance = totalWeigth2 / totalWeight
            totalWeight = 0
            For n = 0 To point.Counter
                point.Weight(n) = point.Weight(n) * correctWeightForVehicleFinance
                If 5 > point.Weight(n) Then point.Weight(n) = 5
                totalWeight += point.Weight(n)
            Next

            Do Until totalWeight <= 100
                point.ReverseSort()
                point.Weight(0) -= 1
                totalWeight -= 1
            Loop

            For n = 0 To point.Counter
                ' Writes each adjusted weight back to its source row, using the row index that was
                ' saved as the point id.
                game.Data.StringListObj(sd1).Data(point.Id(n), 3) = point.Weight(n).ToString
            Next

        End If

        ' Below 100, which can also follow the trimming above when the floor of 5 leaves a
        ' shortfall: hand out 1 point at a time in point order. From 13, 40, 13 (total 66), eleven
        ' full rounds reach 99 and the first entry takes the last point, giving 25, 51, 24. The
        ' Counter check guards an empty point, where the inner loop would add nothing and the Do
        ' would never end.
        If totalWeight < 100 And point.Counter > -1 Then

            Do Until totalWeight >= 100
                For n = 0 To point.Counter
                    point.Weight(n) += 1
                    totalWeight += 1
                    If totalWeight >= 100 Then Exit For
                Next
                If totalWeight >= 100 Then Exit Do
            Loop

            For n = 0 To point.Counter
                game.Data.StringListObj(sd1).Data(point.Id(n), 3) = point.Weight(n).ToString
            Next

        End If

        ' Second stage: for each selected top-level row, gather the rows owned by the current
        ' regime whose sd5 flag is 2 and whose sd5 column-3 value equals this row's column 1.
        n = 0
        For n = 0 To game.Data.StringListObj(sd1).Length
            con = Val(game.Data.StringListObj(sd1).Data(n, 0))
            gov = Val(game.Data.StringListObj(sd1).Data(n, 1))
            correctCon = Val(game.Data.StringListObj(sd1).Data(n, 2))
            checker1 = Val(game.Data.StringListObj(sd5).GetData(0, gov, 2))
            If correctCon = regID And checker1 = 1 Then

                ' Every local is reset for each parent, so each child group is balanced
                ' independently of the others.
                totalWeight = 0
                totalWeigth2 = 0
                HighestOrLowest = 0
                correctBudget = 0
                weightToShare = 0
                point = New SimpleList
                For co = 0 To game.Data.StringListObj(sd1).Length
                    vehORcon = Val(game.Data.StringListObj(sd1).Data(co, 0))
                    veh = Val(game.Data.StringListObj(sd1).Data(co, 1))
                    ship = Val(game.Data.StringListObj(sd1).Data(co, 2))
                    AllowedToChangeMoney = Val(game.Data.StringListObj(sd5).GetData(0, veh, 2))
                    m = Val(game.Data.StringListObj(sd5).GetData(0, veh, 3))
                    If ship = regID And AllowedToChangeMoney = 2 And m = gov Then
                        correctBudget += 1
                        Sum = Val(game.Data.StringListObj(sd1).Data(co, 3))
                        point.Add(co, Sum, 0, 0, 0, 0, 0, True, False)
                        If Sum < 1 Then HighestOrLowest += 1 Else totalWeight += Sum
                    End If
                Next

                totalWeigth2 = totalWeight
                ' When the group has no set weight, unset children share 50. Otherwise they share
                ' the set total divided by the group size. The pool is then split among the unset
                ' rows. Example: two unset children give 50 / 2 = 25, then 25 / 2 = 12.5, which
                ' rounds to even as 12 each.
                If HighestOrLowest > 0 Then
                    If totalWeight = 0 Then totalWeight = 50
                    If correctBudget > 1 Then totalWeight = totalWeight / correctBudget
                    weightToShare = totalWeight / HighestOrLowest
                    point = New SimpleList
                    totalWeight = 0
                    For co = 0 To game.Data.StringListObj(sd1).Length
                        vehORcon = Val(game.Data.StringListObj(sd1).Data(co, 0))
                        veh = Val(game.Data.StringListObj(sd1).Data(co, 1))
                        ship = Val(game.Data.StringListObj(sd1).Data(co, 2))
                        AllowedToChangeMoney = Val(game.Data.StringListObj(sd5).GetData(0, veh, 2))
                        m = Val(game.Data.StringListObj(sd5).GetData(0, veh, 3))
                        If ship = regID And AllowedToChangeMoney = 2 And m = gov Then
                            Sum = Val(game.Data.StringListObj(sd1).Data(co, 3))
                            If Sum < 1 Then
                                game.Data.StringListObj(sd1).Data(co, 3) = weightToShare.ToString
                                Sum = weightToShare
                            End If
                            point.Add(co, Sum, 0, 0, 0, 0, 0, True, False)
                            totalWeight += Sum
                        End If
                    Next
                End If

                ' Children are trimmed only when above 100, using the same scaling, floor of 5 and
                ' one-point cuts as the top level. There is no top-up, so a child group may total
                ' less than 100.
                If totalWeight > 100 Then

                    correctWeightForVehicleFinance = totalWeigth2 / totalWeight
                    totalWeight = 0
                    For co = 0 To point.Counter
                        point.Weight(co) = point.Weight(co) * correctWeightForVehicleFinance
                        If 5 > point.Weight(co) Then point.Weight(co) = 5
                        totalWeight += point.Weight(co)
                    Next

                    Do Until totalWeight <= 100
                        point.ReverseSort()
                        point.Weight(0) -= 1
                        totalWeight -= 1
                    Loop

                    For co = 0 To point.Counter
                        game.Data.StringListObj(sd1).Data(point.Id(co), 3) = point.Weight(co).ToString
                    Next

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Appends a report row for the current regime, or for alternateRegimeID when that is 0 or
    ''' more. Column 0 holds the numeric value of type, and the row is padded to the width of the
    ''' custom report rows.
    ''' </summary>
    Public Sub Helper_AddDetailedReport(ByVal type As DetailType, ByVal instanceId As Integer, ByVal texty As String, Optional ByVal alternateRegimeID As Integer = -1)
        Dim SDI As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        Dim relevantRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        If alternateRegimeID > -1 Then relevantRegimeID = alternateRegimeID

        ' Rows are skipped for AI regimes. When the id is -1 or no regime matches it, the row is
        ' still written with that id.
        If relevantRegimeID > -1 Then
            Dim regindex As Integer = game.HandyFunctionsObj.GetRegimeByID(relevantRegimeID)
            If (regindex > -1) Then
                If (game.Data.RegimeObj(regindex).AI) Then
                    Return
                End If
            End If
        End If

        game.Data.StringListObj(SDI).AddRowWithData(CInt(type).ToString, instanceId.ToString, relevantRegimeID.ToString, texty, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Behaves like the overload with an optional regime, except that alternateRegimeID is required
    ''' and tData is stored in column 4 with no padding columns.
    ''' </summary>
    Public Sub Helper_AddDetailedReport(ByVal type As DetailType, ByVal instanceId As Integer, ByVal texty As String, ByVal alternateRegimeID As Integer, ByVal tData As Integer)
        Dim SDI As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        Dim relevantRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        If alternateRegimeID > -1 Then relevantRegimeID = alternateRegimeID

        If relevantRegimeID > -1 Then
            Dim regindex As Integer = game.HandyFunctionsObj.GetRegimeByID(relevantRegimeID)
            If (regindex > -1) Then
                If (game.Data.RegimeObj(regindex).AI) Then
                    Return
                End If
            End If
        End If

        game.Data.StringListObj(SDI).AddRowWithData(CInt(type).ToString, instanceId.ToString, relevantRegimeID.ToString, texty, tData.ToString)
    End Sub

    ''' <summary>
    ''' Custom report rows use type 0 and carry the report name, sub-heading and udsType in columns
    ''' 5 to 7. They always target the regime whose turn it is.
    ''' </summary>
    Public Sub Helper_AddDetailedCustomReport(ByVal customReportName As String, ByVal customSubHeadingName As String, ByVal udsType As Integer, ByVal instanceId As Integer, ByVal texty As String)
        Dim SDI As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        Dim relevantRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id


        If relevantRegimeID > -1 Then
            Dim regindex As Integer = game.HandyFunctionsObj.GetRegimeByID(relevantRegimeID)
            If (regindex > -1) Then
                If (game.Data.RegimeObj(regindex).AI) Then
                    Return
                End If
            End If
        End If

        game.Data.StringListObj(SDI).AddRowWithData(0.ToString, instanceId.ToString, relevantRegimeID.ToString, texty, "", customReportName, customSubHeadingName, udsType.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Writes the same row as Helper_AddDetailedCustomReport, but with hardcodedFunctionNr in
    ''' column 4, which is -1 when omitted.
    ''' </summary>
    Public Sub Helper_AddDetailedCustomReportForUDSType3(ByVal customReportName As String, ByVal customSubHeadingName As String, ByVal udsType As Integer, ByVal instanceId As Integer, ByVal texty As String, Optional ByVal hardcodedFunctionNr As Integer = -1)
        Dim SDI As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        Dim relevantRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id


        If relevantRegimeID > -1 Then
            Dim regindex As Integer = game.HandyFunctionsObj.GetRegimeByID(relevantRegimeID)
            If (regindex > -1) Then
                If (game.Data.RegimeObj(regindex).AI) Then
                    Return
                End If
            End If
        End If

        game.Data.StringListObj(SDI).AddRowWithData(0.ToString, instanceId.ToString, relevantRegimeID.ToString, texty, hardcodedFunctionNr.ToString, customReportName, customSubHeadingName, udsType.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Targets forRegimeId instead of the current regime; the AI check and row layout otherwise
    ''' match Helper_AddDetailedCustomReport.
    ''' </summary>
    Public Sub Helper_AddDetailedCustomReport_ForSpecificRegime(ByVal forRegimeId As Integer, ByVal customReportName As String, ByVal customSubHeadingName As String, ByVal udsType As Integer, ByVal instanceId As Integer, ByVal texty As String)
        Dim SDI As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        Dim relevantRegimeID As Integer = forRegimeId


        If relevantRegimeID > -1 Then
            Dim regindex As Integer = game.HandyFunctionsObj.GetRegimeByID(relevantRegimeID)
            If (regindex > -1) Then
                If (game.Data.RegimeObj(regindex).AI) Then
                    Return
                End If
            End If
        End If

        game.Data.StringListObj(SDI).AddRowWithData(0.ToString, instanceId.ToString, relevantRegimeID.ToString, texty, "", customReportName, customSubHeadingName, udsType.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Writes the same five-column row as the overload taking tData, with data1 in column 4.
    ''' </summary>
    Public Sub Helper_AddDetailedReportPlusData(ByVal type As DetailType, ByVal instanceId As Integer, ByVal texty As String, ByVal alternateRegimeID As Integer, ByVal data1 As Integer)
        Dim SDI As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        Dim relevantRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        If alternateRegimeID > -1 Then relevantRegimeID = alternateRegimeID

        If relevantRegimeID > -1 Then
            Dim regindex As Integer = game.HandyFunctionsObj.GetRegimeByID(relevantRegimeID)
            If (regindex > -1) Then
                If (game.Data.RegimeObj(regindex).AI) Then
                    Return
                End If
            End If
        End If

        game.Data.StringListObj(SDI).AddRowWithData(CInt(type).ToString, instanceId.ToString, relevantRegimeID.ToString, texty, data1.ToString)
    End Sub

End Class
