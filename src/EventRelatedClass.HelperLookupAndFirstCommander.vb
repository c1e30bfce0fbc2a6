' Expands tag markup in event text and finds the commander character for a unit. Helper_Lookup
' works in four passes over the text: keyed table lookups, weighted random choices grouped by tag
' name, the replacement of each group's winner, and a final swap of plain "<name>" variables. It
' reads three string lists (SE_Data 266, 169 and 168), and the 169 list supplies both the seed ids
' and the variable values. Helper_GetFirstCommander climbs at most two HQ levels above a unit and
' falls back to a regime-wide character query.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns texty with its recognised tags replaced; charId, when above zero, overrides the
    ''' character id used to seed character-scoped random choices.
    ''' </summary>
    Public Function Helper_Lookup(texty As String, charId As Integer) As String
        ' warning - made to work with events, not with display text

        Dim i, k, n As Integer
        ' Slot 0 of names and hitem is never used, because groups are numbered from 1 to ln, so at
        ' most 99 distinct random tag names fit.
        Dim names(99) As SimpleStringList
        Dim ln As Integer
        Dim hitem(99) As String
        Dim nova As Integer

        Dim prime As Integer
        Dim second As Integer

        Dim usiPosition As Integer
        Dim usiPosition2 As Integer
        Dim usiNum1 As Integer
        Dim usiNum2 As Integer
        Dim usiName As String
        Dim usiName2 As String
        Dim usiList As Integer
        Dim usiLow As Integer
        Dim usiHigh As Integer

        Dim strUsiList As Integer

        Dim strResult As String
        Dim strPosition As Integer
        Dim strPosition1 As Integer
        Dim strText As String
        Dim strCode As String = ""
        Dim strReplacement As String
        Dim strWeightLogic As String

        Dim w, w2 As Integer
        Dim ud As Integer

        Dim aryResults() As String

        Dim strPosstr1 As Integer

        ' The tag definitions are rows of prime: column 0 is the tag name, and column 7 selects
        ' lookup mode (above 0) or random-choice mode (below 1).
        prime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 266, 0, 0))
        strUsiList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        second = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        ln = 0
        strCode = ""
        Dim thHit As Boolean = False

        ' First pass handles lookup tags, where column 7 is the id of the string list to search.
        For w = 0 To game.Data.StringListObj(prime).Length
            usiName = game.Data.StringListObj(prime).Data(w, 0)
            usiNum1 = Val(game.Data.StringListObj(prime).Data(w, 7))

            ' Matching is case-insensitive because both texty and the name are lowercased, and the
            ' position found in the lowercased copy is then used on the original text.
            If usiNum1 > 0 And (InStr(LCase(texty), "<" & LCase(usiName) & "=") > 0 Or InStr(LCase(texty), "<" & LCase(usiName) & ">") > 0) Then
                If InStr(LCase(texty), "<" & LCase(usiName) & "=") > 0 Then
                    strPosition = InStr(LCase(texty), "<" & LCase(usiName) & "=")
                Else
                    strPosition = InStr(LCase(texty), "<" & LCase(usiName) & ">")
                End If
                strPosstr1 = InStr(strPosition, texty, ">")

                If strPosstr1 > strPosition Then
                    ' For "<rank=5>", strText becomes "<rank=5>", the split gives "5>", and Val
                    ' stops at the ">" so usiNum2 is 5.
                    strText = Mid(texty, strPosition, strPosstr1 - strPosition + 1)
                    If InStr(strText, "=") > 0 Then
                        aryResults = strText.Split("=")
                        usiNum2 = Val(aryResults(1))

                        ' Columns 8 and 9 give the key column and the result column in the target
                        ' list, and columns 10 and 11 give an optional filter column and the value
                        ' it must hold.
                        ud = Val(game.Data.StringListObj(prime).Data(w, 8))
                        w2 = Val(game.Data.StringListObj(prime).Data(w, 9))

                        strPosition = Val(game.Data.StringListObj(prime).Data(w, 10))
                        strPosition1 = Val(game.Data.StringListObj(prime).Data(w, 11))

                        ' get strings
                        usiList = game.HandyFunctionsObj.GetStringListByID(usiNum1)
                        strResult = "????"
                        ' A row qualifies when both filter settings are below 1 or its filter
                        ' column equals the filter value, and its key column must also equal the
                        ' tag's number; if no row matches, the tag becomes "????".
                        For n = 0 To game.Data.StringListObj(usiList).Length
                            If (strPosition < 1 And strPosition1 < 1) Or CInt(Val(game.Data.StringListObj(usiList).Data(n, strPosition))) = strPosition1 Then
                                If CInt(Val(game.Data.StringListObj(usiList).Data(n, ud))) = usiNum2 Then
                                    strResult = game.Data.StringListObj(usiList).Data(n, w2)
                                    Exit For
                                End If
                            End If
                        Next

                        ' The tag is located again because strPosition was reused above to hold
                        ' the filter column.
                        If InStr(LCase(texty), "<" & LCase(usiName) & "=") > 0 Then
                            strPosition = InStr(LCase(texty), "<" & LCase(usiName) & "=")
                        Else
                            strPosition = InStr(LCase(texty), "<" & LCase(usiName) & ">")
                        End If
                        strPosstr1 = InStr(strPosition, texty, ">")
                        If strPosstr1 > strPosition Then
                            strCode = Mid(texty, strPosition, strPosstr1 - strPosition + 1)
                            ' Replace swaps every exact copy of this tag, and decrementing w
                            ' repeats the same prime row so that another occurrence with a
                            ' different number, such as "<rank=7>", is handled next.
                            texty = texty.Replace(strCode, strResult)
                            thHit = True
                            w = w - 1
                        End If
                    End If
                End If
            End If
        Next

        ' Second pass gathers candidate replacements for random-choice tags, where several prime
        ' rows that share a name form one group.
        For w = 0 To game.Data.StringListObj(prime).Length
            usiName = game.Data.StringListObj(prime).Data(w, 0)
            usiNum1 = Val(game.Data.StringListObj(prime).Data(w, 7))

            If usiNum1 < 1 And (InStr(LCase(texty), "<" & LCase(usiName) & "=") > 0 Or InStr(LCase(texty), "<" & LCase(usiName) & ">") > 0) Then
                ' When the name equals the last newly created group name, the search is skipped
                ' and nova keeps its current group.
                If usiName = strCode Then
                    'Same place - to optimise nothing needs to be done
                Else
                    ' A linear search of hitem finds an existing group; a new name gets the next
                    ' slot and an empty list.
                    k = 0
                    For n = 1 To ln
                        If hitem(n) = usiName Then
                            k = 1
                            nova = n
                        End If
                    Next
                    If k = 0 Then
                        ln = ln + 1
                        strCode = usiName
                        hitem(ln) = usiName
                        names(ln) = New SimpleStringList
                        nova = ln
                    End If
                End If

                usiLow = Val(game.Data.StringListObj(prime).Data(w, 1))
                usiHigh = Val(game.Data.StringListObj(prime).Data(w, 2))
                strResult = game.Data.StringListObj(prime).Data(w, 3)

                ' Column 4 sets the seed scope: 1 to 4 and 11 to 14 take the regime, zone,
                ' character or org id from the 169 list.
                usiNum1 = Val(game.Data.StringListObj(prime).Data(w, 4)) ' 1 = Regime; 2 = Zone; 3 = Character
                strReplacement = game.Data.StringListObj(prime).Data(w, 5)

                strWeightLogic = game.Data.StringListObj(prime).Data(w, 6)

                k = 1

                If usiNum1 > 0 Then
                    If usiNum1 = 1 Or usiNum1 = 11 Then strPosition = Val(game.Data.StringListObj(strUsiList).GetData(0, "REGIMEID", 1))
                    If usiNum1 = 2 Or usiNum1 = 12 Then strPosition = Val(game.Data.StringListObj(strUsiList).GetData(0, "ZONEID", 1))
                    If usiNum1 = 3 Or usiNum1 = 13 Then
                        If charId > 0 Then
                            strPosition = charId
                        Else
                            strPosition = Val(game.Data.StringListObj(strUsiList).GetData(0, "CHARID", 1))
                        End If
                    End If
                    If usiNum1 = 4 Or usiNum1 = 14 Then strPosition = Val(game.Data.StringListObj(strUsiList).GetData(0, "ORGID", 1))
                    ' A fixed seed makes the pick repeat for the same game, row and entity; with
                    ' GameID 7, w 3, entity 2 and round 5, the seed is 7+300+2+5=314, and values
                    ' of 10 or more leave out the round so the pick holds for the whole game.
                    strPosition1 = game.Data.GameID + w * 100 + strPosition
                    If usiNum1 < 10 Then strPosition1 += game.Data.Round
                    Dim TmpRand As New Random(strPosition1)
                    ud = TmpRand.Next(0, 1000)
                Else
                    ' A scope of 0 or less draws from the shared generator, so the pick changes on
                    ' every call.
                    ud = RandyNumber.Next(0, 1000)
                End If


                If InStr(LCase(texty), "<" & LCase(usiName) & ">") > 0 Or InStr(LCase(texty), "<" & LCase(usiName) & "=") > 0 Then
                    If InStr(LCase(texty), "<" & LCase(usiName) & "=") > 0 Then
                        strPosition = InStr(LCase(texty), "<" & LCase(usiName) & "=")
                    Else
                        strPosition = InStr(LCase(texty), "<" & LCase(usiName) & ">")
                    End If
                    strPosstr1 = InStr(strPosition, texty, ">")
                    If strPosstr1 > strPosition Then
                        strText = Mid(texty, strPosition, strPosstr1 - strPosition + 1)
                        If InStr(strText, "=") > 0 Then
                            aryResults = strText.Split("=")
                            usiNum2 = Val(aryResults(1))
                            ' A numbered tag rejects this row unless the number lies within
                            ' columns 1 and 2, inclusive; a bare "<name>" skips the range test.
                            If usiLow <= usiNum2 And usiHigh >= usiNum2 Then
                            Else
                                k = 0
                            End If
                        End If
                    End If
                End If
                If k = 1 And strResult.Length > 0 Then
                    ' The condition in column 3 must return exactly 1 to keep the row, and a kept
                    ' conditional row gains 2000, which outranks any unconditional roll of 0 to
                    ' 999.
                    k = CheckLogicStringStart(game.Data.StringListObj(second).ID, game.Data.StringListObj(strUsiList).ID, strResult, 0, Nothing)
                    ud += 2000
                End If
                If k = 1 And strWeightLogic.Length > 0 Then
                    usiNum2 = CheckLogicStringStart(game.Data.StringListObj(second).ID, game.Data.StringListObj(strUsiList).ID, strWeightLogic, 0, Nothing)
                    ' The weight logic result scales the score, so a roll of 400 with a passed
                    ' condition and a weight of 2 scores 400+2000+8000=10400.
                    ud += usiNum2 * 4000
                End If
                If k = 1 Then
                    ' The score ud is passed with the replacement text and is what decides the
                    ' order after ReverseSort.
                    names(nova).Add(strReplacement, ud, usiLow, usiHigh, 0, usiNum1, 0, False, False)
                End If
            End If
        Next

        ' Third pass takes entry 0 of each sorted group as the winner and replaces the first tag
        ' form found: "<name=", then "<name>", then "<name.".
        For k = 1 To ln
            names(k).ReverseSort()
            strCode = hitem(k)
            strText = names(k).Id(0)
            strPosition = InStr(LCase(texty), "<" & LCase(strCode) & "=")
            If strPosition <= 0 Then strPosition = InStr(LCase(texty), "<" & LCase(strCode) & ">")
            If strPosition <= 0 Then strPosition = InStr(LCase(texty), "<" & LCase(strCode) & ".")
            If strPosition > 0 Then
                strPosstr1 = InStr(strPosition, texty, ">")
                If strPosstr1 > strPosition Then
                    strResult = Mid(texty, strPosition, strPosstr1 - strPosition + 1)
                    ' Only the first tag found for each group is replaced, together with its exact
                    ' copies; a tag that differs in text stays as it is.
                    texty = texty.Replace(strResult, strText)
                    thHit = True
                End If
            End If
        Next

        ' Final pass substitutes variables from the 169 list, where "<col0>" becomes col1; this
        ' match is case-sensitive, unlike the passes above.
        If thHit Or InStr(texty, "<") > 0 Then
            For w = 0 To game.Data.StringListObj(strUsiList).Length
                usiName = game.Data.StringListObj(strUsiList).Data(w, 0)
                usiName2 = game.Data.StringListObj(strUsiList).Data(w, 1)
                If InStr(texty, "<" & usiName & ">") > 0 Then
                    texty = texty.Replace("<" & usiName & ">", usiName2)
                End If
            Next
        End If
        Return texty
    End Function

    ''' <summary>
    ''' Returns a character id for the commander over the unit whose historical ID is useHisId, or
    ''' -1 when no unit has that historical entry.
    ''' </summary>
    Public Function Helper_GetFirstCommander(useHisId As Integer) As Integer
        Dim i As Integer
        Dim n As Integer
        Dim regimeid As Integer
        Dim histid As Integer
        n = game.HandyFunctionsObj.GetHistoricalUnitByID(useHisId)
        i = game.HandyFunctionsObj.GetUnitByHistorical(n)
        Helper_GetFirstCommander = -1
        If i > -1 Then
            ' regimeid is the regime's id field, not its index, and every character query below
            ' uses it.
            regimeid = game.Data.RegimeObj(game.Data.UnitObj(i).Regime).id
            n = game.Data.UnitObj(i).HQ
            If n > -1 Then
                histid = game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).ID
                ' The role code passed depends on whether the HQ's historical type ranks below
                ' SHQ: 3 if so, otherwise 4.
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).Type < tHistUnitType.SHQ Then
                    Helper_GetFirstCommander = Helper_GetCharacterId(regimeid, 3, histid, 0, -1)
                Else
                    Helper_GetFirstCommander = Helper_GetCharacterId(regimeid, 4, histid, 0, -1)
                End If
                ' When the direct HQ gives no character, the next HQ up is tried, with the role
                ' codes swapped relative to the first level.
                If Helper_GetFirstCommander = -1 Then
                    n = game.Data.UnitObj(n).HQ
                    If n > -1 Then
                        histid = game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).ID
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).Type < tHistUnitType.SHQ Then
                            Helper_GetFirstCommander = Helper_GetCharacterId(regimeid, 4, histid, 0, -1)
                        Else
                            Helper_GetFirstCommander = Helper_GetCharacterId(regimeid, 3, histid, 0, -1)
                        End If
                    End If
                End If
            End If
            ' The last resort is a role 8 query for the regime with no historical unit given.
            If Helper_GetFirstCommander = -1 Then
                Helper_GetFirstCommander = Helper_GetCharacterId(regimeid, 8, 0, 0, -1)
            End If
        End If
    End Function

End Class
