' Rebuilds the action bar for one map hex. It empties the SE_Present display list and clears the
' visibility flag of every entry in the pips list. It then reads the hex's zone, location and
' owner, plus the zone's assigned location and regime from the SE_Data leaders list. For each
' action whose condition holds, it sets column 7 of that entry to 1 and column 3 to the event from
' CheckGetEventByLib. The reset has to run before any flag is set, or flags from the previous call
' would stay on.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Reads the hex from game.Data.TempVar(2) and TempVar(3), not from arguments, so those must be
    ''' set before the call. feedback is only scratch space for event IDs; it is ByVal, so no value
    ''' reaches the caller.
    ''' </summary>
    Public Sub Hardcoded_Gui_Order_Bar(ByVal feedback As Integer)

        Dim libname As String = "SE_Data"
        Dim libtype As Integer
        Dim libID As Integer
        Dim Var As String

        Dim be As Integer
        Dim ue As Integer

        Dim e As Integer
        Dim reg As Integer

        Dim TurnRegime As Integer
        Dim UnderControl As Integer
        Dim GainsControl As Integer
        Dim LosesControl As Integer

        Dim EventTypeStringList As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim EventTypeStringListCodeRef As Integer
        Dim StringListPresent As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim StringListPresentCodeRef As Integer
        Dim StringListPresentPIPs As Integer
        Dim StringListPresentPIPsCodeRef As Integer
        Dim row As Integer
        Dim ValueLast As Integer
        Dim CurrentLocationID As Integer
        Dim CurrentLocationCodeRef As Integer
        Dim InLocationID As Integer
        Dim InLocationCodeRef As Integer
        Dim MovedIntoLocationsID As Integer
        Dim MovedIntoLocationsCodeRef As Integer
        Dim AverageLoyaltyLocationsID As Integer
        Dim AverageLoyaltyLocationsCodeRef As Integer
        Dim SEListLocationsID As Integer
        Dim SEListLocationsCodeRef As Integer
        Dim SEListLeadersID As Integer
        Dim SEListLeadersCodeRef As Integer
        Dim HQLocationsID As Integer
        Dim HQLocationsCodeRef As Integer
        Dim SEListAttributesID As Integer
        Dim SEListAttributesCodeRef As Integer
        Dim PrisonerHQsID As Integer
        Dim PrisonerHQsCodeRef As Integer
        Dim PrisonerID As Integer
        Dim GarrisonNo As Integer
        Dim GarrisonLibID As Integer
        Dim GarrisonID As Integer
        Dim GarrisonCodeRef As Integer
        Dim HQID As Integer


        Dim CharOld As Integer
        Dim CharOldCodeRef As Integer
        row = 0

        'Loop through show order
        StringListPresentCodeRef = game.HandyFunctionsObj.GetStringListByID(StringListPresent)
        StringListPresentPIPs = CheckStringlistID("SE_Present", 164, 0, 0)
        StringListPresentPIPsCodeRef = game.HandyFunctionsObj.GetStringListByID(StringListPresentPIPs)


        ' Length is the highest row index, the same bound the For loops use, so -1 means the list
        ' is empty; removing row 0 repeatedly clears the whole list.
        While game.Data.StringListObj(StringListPresentCodeRef).Length > -1
            game.Data.StringListObj(StringListPresentCodeRef).RemoveRow(0)
        End While

        ' Of these lists, the leaders list (123), the PrisonerHQs list (238) and the garrison list
        ' (187) are the ones read below.
        SEListLeadersID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 123, 0, 0))
        SEListAttributesID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 160, 0, 0))
        MovedIntoLocationsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 148, 0, 0))
        AverageLoyaltyLocationsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 144, 0, 0))
        HQLocationsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 149, 0, 0))
        SEListLocationsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 166, 0, 0))
        PrisonerHQsID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 238, 0, 0))
        GarrisonID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 187, 0, 0))

        ' game.Data.Turn is an index into RegimeObj; TurnRegime is that regime's id, which the
        ' ownership tests compare against.
        TurnRegime = game.Data.RegimeObj(game.Data.Turn).id

        'Set all data in pips to zero
        For row = 0 To game.Data.StringListObj(StringListPresentPIPsCodeRef).Length
            ' Column 7 is the show flag that the checks below set to 1, so every action starts
            ' hidden on each call.
            game.Data.StringListObj(StringListPresentPIPsCodeRef).Data(row, 7) = 0.ToString
        Next

        'Local Control
        'Get location
        CurrentLocationID = game.Data.TempVar(2)
        ' These two values are used as the x and y indices into HexObj of map 0, not as location
        ' IDs.
        InLocationID = game.Data.TempVar(3)

        'Get zone level 1 from hex
        Var = "Zones"
        libID = game.Data.FindLibVar(Var, libname)
        ' libtype is the hex's Zones value and serves as the key for the leaders-list lookups.
        libtype = game.Data.MapObj(0).HexObj(CurrentLocationID, InLocationID).GetHexLibVarValue(libID)

        ' GetData matches libtype in column 0 of the leaders list; column 6 is treated as a
        ' location ID and column 8 as a regime id.
        GarrisonNo = Val(game.Data.StringListObj(SEListLeadersID).GetData(0, libtype, 6))
        GarrisonLibID = Val(game.Data.StringListObj(SEListLeadersID).GetData(0, libtype, 8))

        ' Gives -1 when no location has that ID, which later disables the construct HQ option.
        CurrentLocationCodeRef = game.HandyFunctionsObj.GetLocationByID(GarrisonNo)

        'Get hex location
        e = game.Data.MapObj(0).HexObj(CurrentLocationID, InLocationID).Location
        LosesControl = -1
        If e > -1 Then
            ' LosesControl is the ID of the location on this hex, or -1. Comparing it with
            ' GarrisonNo tells whether the zone's assigned location is on this very hex.
            LosesControl = game.Data.LocObj(e).ID
        End If

        'Get hex regime
        reg = game.Data.MapObj(0).HexObj(CurrentLocationID, InLocationID).Regime
        UnderControl = -1
        If reg > -1 Then
            ' UnderControl stays -1 for a hex with no owner, so it can never equal TurnRegime.
            UnderControl = game.Data.RegimeObj(reg).id
        End If

        be = -1
        ue = -1
        If game.EditObj.UnitSelected > -1 Then
            be = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
            If be > -1 Then
                ue = game.Data.HistoricalUnitObj(be).Type
            End If
        End If

        'Get in location name
        ValueLast = Val(game.Data.StringListObj(SEListLeadersID).GetData(0, libtype, 6))
        ' Reads the same column 6 as GarrisonNo, so InLocationCodeRef points to the same location
        ' as CurrentLocationCodeRef.
        InLocationCodeRef = game.HandyFunctionsObj.GetLocationByID(ValueLast)

        'Get in location HQ
        HQID = -1
        If InLocationCodeRef > -1 Then
            ' HQID stays -1 when the location is missing or has no HQ; this value gates the
            ' create, replace and upgrade options.
            HQID = game.Data.LocObj(InLocationCodeRef).HQ
        End If

        'If location not under player control show message else control
        If UnderControl = TurnRegime And GarrisonLibID <> TurnRegime Then
            'Order
            'If not in current location
            If LosesControl <> GarrisonNo Then
                ' The hex is ours but the zone belongs to another regime. Order (entry 2) appears
                ' only when the hex's location is not the zone's location. For example, with
                ' LosesControl 12 and GarrisonNo 12, nothing is shown.
                feedback = CheckGetEventByLib("SE_Present", 106, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 2, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 2, 3, feedback, False)
            End If

            '---Belongs to us
        ElseIf UnderControl = TurnRegime Then
            'If in current location
            If LosesControl = GarrisonNo Then
                'Present
                feedback = CheckGetEventByLib("SE_Present", 106, 0, 0)
                ' This branch is reached only when GarrisonLibID equals TurnRegime. Being at the
                ' zone's location gives Present (entry 1); otherwise Move to present (entry 2),
                ' with the same event 106.
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 1, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 1, 3, feedback, False)
            Else
                'Move to present
                feedback = CheckGetEventByLib("SE_Present", 106, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 2, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 2, 3, feedback, False)
            End If
            '---
        End If


        'Actions only available for us

        '---Governal actions
        If GarrisonLibID = TurnRegime Then


            ' The result must be above 0 for Align forces and Construct HQ to appear.
            GarrisonCodeRef = Helper_GetCharacterId(TurnRegime, 10, libtype, 0, -1)


            'Align forces
            If GarrisonNo > 0 And GarrisonCodeRef > 0 Then
                ' GetData2 finds the row with 94 in column 0 and TurnRegime in column 1 and reads
                ' column 2. A value of "120" shows Align forces, while "99" does not; non-numeric
                ' text gives 0 through Val.
                If CInt(Val(game.Data.StringListObj(GarrisonID).GetData2(0, 94, 1, TurnRegime, 2))) >= 100 Then
                    feedback = CheckGetEventByLib("SE_Present", 532, 0, 0)
                    game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 9, 7, 1, False)
                    game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 9, 3, feedback, False)
                End If

            End If

            'Recall

            If GarrisonNo > 0 Then
                ' Recall (entry 12) and Move To (entry 3) test GarrisonNo > 0 and < 1, so exactly
                ' one of the two appears for a zone we hold.
                feedback = CheckGetEventByLib("SE_Present", 551, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 12, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 12, 3, feedback, False)
            End If

            'Move To
            If GarrisonNo < 1 Then
                feedback = CheckGetEventByLib("SE_Present", 508, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 3, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 3, 3, feedback, False)
            End If

            'Create Temp Unit
            If HQID > -1 Then
                ' Create Temp Unit, Replace and Upgrade share the single condition that the
                ' location has an HQ.
                feedback = CheckGetEventByLib("SE_Present", 518, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 6, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 6, 3, feedback, False)
            End If

            'Replace
            'Add option if unit at location
            If HQID > -1 Then
                feedback = CheckGetEventByLib("SE_Present", 527, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 8, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 8, 3, feedback, False)
            End If

            'Upgrade
            If HQID > -1 Then
                feedback = CheckGetEventByLib("SE_Present", 542, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 10, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 10, 3, feedback, False)
            End If

            'Construct HQ


            If CurrentLocationCodeRef > -1 And GarrisonCodeRef > 0 And HQID > -1 Then
                ' This HQ test refers to the same location as HQID, so it repeats the HQID > -1
                ' condition above.
                If game.Data.LocObj(CurrentLocationCodeRef).HQ > -1 Then
                    'Check if there are any buildings not yet constructed
                    If UnderControl = TurnRegime Then
                        Dim CanBuild As Boolean = False
                        ' Construct HQ is offered when any PrisonerHQs row has TurnRegime in
                        ' column 1 and a positive column 4. The scan does not stop at the first
                        ' match.
                        For row2 = 0 To game.Data.StringListObj(PrisonerHQsID).Length
                            If CInt(Val(game.Data.StringListObj(PrisonerHQsID).Data(row2, 1))) = TurnRegime Then
                                If CInt(Val(game.Data.StringListObj(PrisonerHQsID).Data(row2, 4))) > 0 Then
                                    CanBuild = True
                                End If
                            End If
                        Next
                        If CanBuild = True Then
                            feedback = CheckGetEventByLib("SE_Present", 521, 0, 0)
                            game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 7, 7, 1, False)
                            game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 7, 3, feedback, False)
                        End If
                    End If
                End If

            End If
        End If


        'Moves
        'Move here from somewhere
        If game.EditObj.UnitSelected > -1 Then
            ' Checks the selected unit against the regime index game.Data.Turn, not TurnRegime.
            ' This option does not depend on the zone's owner, and Move here appears as entry 11.
            If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                feedback = CheckGetEventByLib("SE_Present", 548, 0, 0)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 11, 7, 1, False)
                game.Data.StringListObj(StringListPresentPIPsCodeRef).SetData(0, 11, 3, feedback, False)
            End If
        End If

    End Sub

End Class
