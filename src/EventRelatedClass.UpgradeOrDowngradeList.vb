' Builds the list of OOB types that a unit's current type can be upgraded or downgraded to. It
' scans every row of one string list and compares each row's strength step, type family and logic
' text with those of the current type. A row in the same family one step up or down is taken
' directly. A row of another family at the same step is taken only when three things hold: the
' relevant logic text names the other type, CheckLogicStringStart returns a positive result for
' the row's text, and a second string list enables the row for the regime whose turn it is. Each
' entry's cost comes from the row's tech column, and the two flags only choose which finished list
' is returned.
Partial Public Class EventRelatedClass


    Public Function GetUpgradeOrDowngradeList(ByVal oobTypeID As Integer, ByVal getUpgradeList As Boolean, ByVal getDowngradeList As Boolean, ByVal isIndependent As Boolean, ByVal hqHisNr As Integer, ByVal isArmy As Boolean,ByVal isshq As Boolean) As SimpleList

        Dim TypeID As Integer
        Dim t2 As Integer
        Dim subType As Integer
        Dim upID As Integer
        Dim upDesc As String
        Dim down As Boolean = False
        Dim uMode As String = "SE_Data"


        Dim Tech As Integer
        Dim newOOB As Integer
        ' The regime of the current turn is used as the key for the per-regime enable flag in
        ' column 4 of dStrList.
        Dim reg As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim strengthVarLogic As String
        Dim myType As Integer
        Dim oobSearchType As Integer
        Dim minLvlOOB As Integer
        
        ' CheckStringlistID resolves each mode-and-number pair to a list ID, and GetStringListByID
        ' turns that ID into an index. uStrList holds the OOB type rows and dStrList the
        ' per-regime flags. The IDs of logicID and usedFromID are passed to CheckLogicStringStart.
        Dim uStrList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(uMode, 236, 0, 0))
        Dim dStrList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(uMode, 238, 0, 0))
        Dim logicID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(uMode, 169, 0, 0))
        Dim usedFromID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(uMode, 168, 0, 0))
        Dim upList As New SimpleList
        Dim downList As New SimpleList
        Dim lvl As Integer
        Dim strngth As Integer


        ' myType and newOOB both take column 3 of the current type's row, which is its family;
        ' rows sharing that value count as the same family.
        myType = CInt(Val(game.Data.StringListObj(uStrList).GetData(0, oobTypeID, 3)))
        lvl = CInt(Val(game.Data.StringListObj(uStrList).GetData(0, oobTypeID, 4)))
        newOOB = CInt(Val(game.Data.StringListObj(uStrList).GetData(0, oobTypeID, 3)))
        ' A positive column 4 forces independent treatment. An oobTypeID below 1 forces it as well
        ' and clears down.
        If lvl > 0 Then isIndependent = True
        If lvl < 1 Then down = True
        If oobTypeID < 1 Then
            down = False
            isIndependent = True
        End If
        ' strngth is the current step from column 2. strengthVarLogic is the column 5 text of the
        ' family's own row, row myType.
        strngth = CInt(Val(game.Data.StringListObj(uStrList).GetData(0, oobTypeID, 2)))
        strengthVarLogic = game.Data.StringListObj(uStrList).GetData(0, myType, 5)

        ' For a non-army, non-independent unit no row is scanned, so whichever list is returned is
        ' empty.
        If isArmy = True Or isIndependent = True Then
            Dim compareTech As Boolean = True

            Dim compareOOBs As Boolean = True
            ' If an independent unit's HQ is below SHQ, the HQ's historical variable 1 selects a
            ' row whose column 2 is a minimum step. Once strngth reaches that step, cross-family
            ' downgrades are switched off. For example, a minimum of 3 with strngth 3 blocks them,
            ' while strngth 2 keeps them.
            If isIndependent = True And hqHisNr > -1 Then
                If game.Data.HistoricalUnitObj(hqHisNr).Type < tHistUnitType.SHQ Then
                    lvl = game.Data.HistoricalUnitObj(hqHisNr).GiveHisVarValue(1)
                    minLvlOOB = CInt(Val(game.Data.StringListObj(uStrList).GetData(0, lvl, 2)))
                    If strngth >= minLvlOOB Then compareOOBs = False
                End If
            End If
            ' The upper bound is inclusive of Length. The lvl variable is reused inside the loop
            ' for logic results.
            For incr2 As Integer = 0 To game.Data.StringListObj(uStrList).Length
                upID = CInt(Val(game.Data.StringListObj(uStrList).Data(incr2, 0)))
                t2 = CInt(Val(game.Data.StringListObj(uStrList).Data(incr2, 2)))
                TypeID = CInt(Val(game.Data.StringListObj(uStrList).Data(incr2, 3)))
                subType = CInt(Val(game.Data.StringListObj(uStrList).Data(incr2, 4)))
                oobSearchType = 0
                ' oobSearchType is read only when Designer is 104 or more. A nonzero value makes
                ' even independent units take upDesc from the GetData2 lookup keyed on TypeID.
                If CInt(Val(game.Data.Designer)) >= 104 Then
                    oobSearchType = CInt(Val(game.Data.StringListObj(uStrList).GetData2(3, TypeID, 2, 4, 29)))
                End If
                ' upDesc comes from the GetData2 lookup for non-independent units. Otherwise it
                ' comes from the type row's column 5 when subType is 1, or from this row's own
                ' column 5.
                If isIndependent = False Or oobSearchType > 0 Then
                    upDesc = game.Data.StringListObj(uStrList).GetData2(3, TypeID, 2, 4, 5)
                ElseIf subType = 1 And TypeID > 0 Then
                    upDesc = game.Data.StringListObj(uStrList).GetData(0, TypeID, 5)
                Else
                    upDesc = game.Data.StringListObj(uStrList).Data(incr2, 5)
                End If
                If upID = 12 Then
                    incr2 = incr2
                End If
                
                ' Column 8 sets the cost: half of Tech rounded up for upgrades, a third rounded up
                ' for most downgrades.
                Tech = CInt(Val(game.Data.StringListObj(uStrList).Data(incr2, 8)))
                Dim adedToUp As Boolean = False
                Dim addedToDown As Boolean = False
                ' This is the same-family rule, which skips the current row itself. With strngth 2
                ' and Tech 5, a row at step 3 is added as an upgrade costing 3, and a row at step
                ' 1 as a downgrade costing 2.
                If upID <> oobTypeID Then
                    If TypeID = newOOB Then

                        If t2 = strngth + 1 And compareTech = True Then
                            upList.Add(upID, CInt(Math.Ceiling(Tech / 2)), 0, 0, 0, 0, 0, True, False)
                            adedToUp = True
                        End If

                        If t2 = strngth - 1 Then
                            downList.Add(upID, CInt(Math.Ceiling(Tech / 3)), 0, 0, 0, 0, 0, True, False)
                            addedToDown = True
                        End If

                    End If
                End If

                ' A cross-family upgrade needs the same step and an upDesc containing
                ' "oob.<myType>>", compared in lower case; for example, myType 4 requires
                ' "oob.4>".
                If adedToUp = False Then
                    'check Main OOB
                    If upID <> oobTypeID AndAlso TypeID <> newOOB Then

                        If t2 = strngth And compareTech = True Then
                            If InStr(upDesc.ToLower, "oob." & myType.ToString & ">") > 0 Then

                                ' CheckLogicStringStart evaluates the row's text, and only a
                                ' positive result lets the row through.
                                lvl = CheckLogicStringStart(game.Data.StringListObj(usedFromID).ID, game.Data.StringListObj(logicID).ID, upDesc, 0, Nothing)

                                If lvl > 0 Then
                                    ' The row is added only if its dStrList entry for this regime
                                    ' has a positive column 4.
                                    If CInt(Val(game.Data.StringListObj(dStrList).GetData2(0, upID, 1, reg, 4))) > 0 Then
                                        upList.Add(upID, CInt(Math.Ceiling(Tech / 2)), 0, 0, 0, 0, 0, True, False)
                                        adedToUp = True

                                    End If
                                End If
                            End If

                        End If
                    End If
                End If

                ' A cross-family downgrade reverses the direction of the upgrade check: the
                ' current family's logic must name the row's type. An empty upDesc passes even
                ' when the logic result is not positive.
                If addedToDown = False Then
                    If upID <> oobTypeID AndAlso TypeID <> newOOB Then
                        If t2 = strngth And compareOOBs = True Then
                            If InStr(strengthVarLogic.ToLower, "oob." & TypeID.ToString & ">") > 0 Then
                                lvl = CheckLogicStringStart(game.Data.StringListObj(usedFromID).ID, game.Data.StringListObj(logicID).ID, upDesc, 0, Nothing)
                                If lvl > 0 Or upDesc.Length < 1 Then
                                    If CInt(Val(game.Data.StringListObj(dStrList).GetData2(0, upID, 1, reg, 4))) > 0 Then
                                        downList.Add(upID, CInt(Math.Ceiling(Tech / 3)), 0, 0, 0, 0, 0, True, False)
                                        addedToDown = True
                                    End If
                                End If

                            End If
                        End If

                    End If
                End If
                If upID = 45 Then
                    upID = upID
                End If
                ' This fallback applies to subtyped rows of independent units. The first ';'
                ' segment of strengthVarLogic must appear inside upDesc. An upDesc at least as
                ' long as strengthVarLogic leads to an upgrade, and a shorter one to a downgrade.
                If subType > 0 And adedToUp = False And isIndependent = True And upDesc.Length > 1 And strengthVarLogic.Length > 1 Then
                    Dim lines As String() = strengthVarLogic.Split(";"c)
                    If upID <> oobTypeID And lines(0).Length > 2 And upDesc.Length >= strengthVarLogic.Length Then
                        If TypeID <> newOOB Then
                            If t2 = strngth And compareTech = True Then
                                If InStr(upDesc.ToLower, lines(0).ToLower) > 0 Then
                                    lvl = CheckLogicStringStart(game.Data.StringListObj(usedFromID).ID, game.Data.StringListObj(logicID).ID, upDesc, 0, Nothing)
                                    If lvl > 0 Then
                                        If CInt(Val(game.Data.StringListObj(dStrList).GetData2(0, upID, 1, reg, 4))) > 0 Then
                                            upList.Add(upID, CInt(Math.Ceiling(Tech / 2)), 0, 0, 0, 0, 0, True, False)
                                            adedToUp = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ElseIf upID <> oobTypeID And lines(0).Length > 2 And upDesc.Length < strengthVarLogic.Length Then
                        If TypeID <> newOOB Then
                            If t2 = strngth And compareOOBs = True Then
                                If InStr(upDesc.ToLower, lines(0).ToLower) > 0 Then
                                    lvl = CheckLogicStringStart(game.Data.StringListObj(usedFromID).ID, game.Data.StringListObj(logicID).ID, upDesc, 0, Nothing)
                                    If lvl > 0 Then
                                        If CInt(Val(game.Data.StringListObj(dStrList).GetData2(0, upID, 1, reg, 4))) > 0 Then
                                            ' This downgrade path halves Tech instead of taking a
                                            ' third, so Tech 5 costs 3 here.
                                            downList.Add(upID, CInt(Math.Ceiling(Tech / 2)), 0, 0, 0, 0, 0, True, False)
                                            addedToDown = True
                                        End If
                                    End If

                                End If
                            End If

                        End If
                    End If
                End If


            Next

        End If

        ' If both flags are set, the upgrade list wins. If neither is set, a new empty list is
        ' returned.
        If getUpgradeList = True Then Return upList
        If getDowngradeList = True Then Return downList

        Return New SimpleList

    End Function

End Class
