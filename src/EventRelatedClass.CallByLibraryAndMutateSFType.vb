' Runs event-script actions on shared game state in game.Data and game.EditObj, each as an Exec
' method taking five arguments. ExecCallFunctionByLibrary runs another event, found by library and
' event name, as a function call. It saves the temp variables and message settings before the call
' and restores most of them afterwards. The mutate methods walk the hexes of the event map and
' gather matching subformations of each unit into a SimpleList. They then convert these through
' RemoveTroops and AddTroops3, drop units left empty, and report a count in TempVar(999). The
' other methods edit action cards, landscape sprites, item types, anti-supply range and combat
' modifiers, or remove troops at a hex by chance.
Option Strict Off
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Math
Imports System.IO
Imports System.Windows.Forms


Partial Public Class EventRelatedClass



#Region "EventExecution"

    ''' <summary>
    ''' Runs the event whose library name and event name match libname and eventname, both compared
    ''' trimmed and case-insensitive. TempVar(0), TempVar(1), TempVar(4) and TempVar(5) become its
    ''' four parameters. val3, val4 and datastring are not read.
    ''' </summary>
    Public Sub ExecCallFunctionByLibrary(ByVal libname As String, ByVal eventname As String, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim fe As Integer, fel As Integer
        ' Local copies of all 1000 numeric and string temp slots, so the caller's values can be
        ' put back after the called event has used the same globals.
        Dim TempVariable(999) As Integer
        Dim TempVariableString(999) As String


        fe = 0
        Do
            TempVariable(fe) = game.Data.TempVar(fe)
            TempVariableString(fe) = game.Data.RealTempString(fe)
            ' Slots 900 to 999 are also copied into the class arrays functiontemp and
            ' functiontemps before the call. The restore at the end stops at 899, so whatever the
            ' called event leaves in slots 900 to 999 is still visible to the caller afterwards.
            If fe >= 900 Then
                functiontemp(fe) = TempVariable(fe)
                functiontemps(fe) = TempVariableString(fe)
            End If
            fe = fe + 1
        Loop Until fe > 999

        ' Each parameter defaults to -1, and a temp slot holding -1 or less also passes -1.
        ' Example: TempVar(0)=12 and TempVar(1)=-5 give v1=12 and v2=-1.
        Dim v1 As Integer = -1
        Dim v2 As Integer = -1
        Dim v3 As Integer = -1
        Dim v4 As Integer = -1

        If game.Data.TempVar(0) > -1 Then
            v1 = game.Data.TempVar(0)
        End If
        If game.Data.TempVar(1) > -1 Then
            v2 = game.Data.TempVar(1)
        End If
        If game.Data.TempVar(4) > -1 Then
            v3 = game.Data.TempVar(4)
        End If
        If game.Data.TempVar(5) > -1 Then
            v4 = game.Data.TempVar(5)
        End If

        ' The called event may change the message style, historical unit, event map and message
        ' flags in EditObj. They are captured here and written back after the call, so the calling
        ' event continues with its own settings.
        Dim i1 As Integer = game.EditObj.MessageStyle
        Dim i2 As Integer = game.EditObj.TempHisUnit
        Dim i3 As Integer = game.EditObj.EventMap
        Dim i4 As String = game.EditObj.MessageNote
        Dim i5 As String = game.EditObj.MessageNote2
        Dim hidefromstart As Boolean = game.EditObj.MessageHideFromStart
        Dim hidefromtab As Boolean = game.EditObj.MessageHideFromTab


        Dim realCurrentEvent As Integer = -1


        ' The first match wins. Events without a library slot (libSlot -1) are skipped, so an
        ' event with the right name but no library cannot be called this way.
        For i = 0 To game.Data.EventCounter
            If game.Data.EventObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.EventObj(i).LibId.libSlot).name)) = Trim(LCase(libname)) AndAlso Trim(LCase(game.Data.EventObj(i).Name)) = Trim(LCase(eventname)) Then
                    realCurrentEvent = i
                    Exit For
                End If
            End If
        Next
        ' On failure the method first reports the missing function. It then searches event names
        ' alone, ignoring the library, to tell a misspelled library or unassigned event apart from
        ' a missing name. It returns before any state has been changed.
        If realCurrentEvent = -1 Then
            MsgBox("Could not find function '" & eventname & "'")
            Dim functionnameexisted As Boolean = False
            For fel = 0 To game.Data.EventCounter
                If Trim(LCase(game.Data.EventObj(fel).Name)) = Trim(LCase(eventname)) Then
                    functionnameexisted = True
                    Exit For
                End If
            Next
            If functionnameexisted = True Then
                MsgBox("Eventname was found though. So probably misspelled library name or event is not assigned to library.")
            Else
                MsgBox("Eventname/functionname called was not found. Check your code")
            End If
            Exit Sub
        End If
        ' functioncall is raised only while rule variable 966 is positive and lowered under the
        ' same test after the call, so the flag is left as it was when that rule is off.
        If game.Data.RuleVar(966) > 0 Then
            functioncall = True
        End If

        profileFunctionCall = True

        ' The trailing zeros and False are the same for every library call; only the event index
        ' and v1 to v4 vary.
        DoCheckSpecificEvent(realCurrentEvent, v1, v2, v3, v4, 0, 0, 0, 0, False)

        profileFunctionCall = False


        If game.Data.RuleVar(966) > 0 Then
            functioncall = False

        End If

        game.EditObj.MessageStyle = i1
        game.EditObj.TempHisUnit = i2
        game.EditObj.EventMap = i3
        game.EditObj.MessageNote = i4
        game.EditObj.MessageNote2 = i5
        game.EditObj.MessageHideFromStart = hidefromstart
        game.EditObj.MessageHideFromTab = hidefromtab

        ' Only slots 0 to 899 are restored; slots 900 to 999 keep the called event's values.
        fe = 0
        Do
            game.Data.TempVar(fe) = TempVariable(fe)
            game.Data.RealTempString(fe) = TempVariableString(fe)
            fe = fe + 1
        Loop Until fe > 899

    End Sub


    ''' <summary>
    ''' The new title comes from datastring; the integer arguments other than cardnr are ignored.
    ''' </summary>
    Public Sub ExecChangeActionCardName(ByVal cardnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)


        game.Data.ActionCardObj(cardnr).Title = datastring

    End Sub

    ''' <summary>
    ''' Sets the card's title and text from the second and third arguments.
    ''' </summary>
    Public Sub ExecActionCardText(ByVal cardnr As Integer, ByVal tit As String, ByVal txt As String, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.ActionCardObj(cardnr).Title = tit
        game.Data.ActionCardObj(cardnr).Text = txt
        ' Mouse-over text is written only when Product is 6 and datastring has more than two
        ' characters. Shorter strings leave the existing mouse-over text as it was.
        If game.Data.Product = 6 Then
            If datastring.Length > 2 Then

                game.Data.ActionCardObj(cardnr).MouseOver = datastring
            End If
        End If


    End Sub


    ''' <summary>
    ''' Moves an action card to category catnr; the other arguments are ignored.
    ''' </summary>
    Public Sub ExecActionCardCategory(ByVal cardnr As Integer, ByVal catnr As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.Data.ActionCardObj(cardnr).Category = catnr

    End Sub


    ''' <summary>
    ''' Changes an action card's PP cost in up to three steps, in this order: set an absolute cost
    ''' when newcost &gt; -1, scale by modcostpercentual percent, then add modcost. A zero
    ''' percentage or zero modcost skips that step.
    ''' </summary>
    Public Sub ExecChangeActionCardCost(ByVal cardnr As Integer, ByVal newcost As Integer, ByVal modcost As Integer, ByVal modcostpercentual As Integer, ByVal datastring As String)
        Dim deltacost As Integer

        If newcost > -1 Then
            game.Data.ActionCardObj(cardnr).PPCost = newcost
        End If
        If modcostpercentual <> 0 Then
            ' The percentage product is converted to Integer on assignment, so small costs can
            ' round to zero. Any non-zero percentage still moves the cost by at least one.
            ' Example: PPCost 4 at +10% gives 0.4, rounds to 0, is forced to +1, and the cost
            ' becomes 5. PPCost 30 at -10% gives -3, so the cost becomes 27.
            deltacost = game.Data.ActionCardObj(cardnr).PPCost * (modcostpercentual / 100)
            If deltacost = 0 And modcostpercentual > 0 Then
                deltacost = 1
            End If
            If deltacost = 0 And modcostpercentual < 0 Then
                deltacost = -1
            End If
            game.Data.ActionCardObj(cardnr).PPCost += deltacost
            ' The cost is clamped at zero after each step, so a large reduction cannot make it
            ' negative.
            If game.Data.ActionCardObj(cardnr).PPCost < 0 Then
                game.Data.ActionCardObj(cardnr).PPCost = 0
            End If
        End If

        If modcost <> 0 Then
            game.Data.ActionCardObj(cardnr).PPCost += modcost
            If game.Data.ActionCardObj(cardnr).PPCost < 0 Then
                game.Data.ActionCardObj(cardnr).PPCost = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' datastring is a file name relative to the graphics folder under the application path. The
    ''' sprite is replaced only if that file exists; otherwise a message box shows the name and
    ''' nothing changes.
    ''' </summary>
    Public Sub ExecReplaceLandscapeSprite(ByVal ltnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, val4 As Integer, datastring As String)
        If File.Exists(game.AppPath & "graphics/" & datastring) Then

            game.Data.LandscapeTypeObj(ltnr).ReplacePreHexPicSprite(datastring)

        Else
            MsgBox("Faulty file name in event: " & datastring)
        End If


    End Sub

    ''' <summary>
    ''' Acts on every item type whose ItemGroup equals the first argument, not on a single item type
    ''' index. It clears all 100 PeopleGroup flags, so afterwards no people group has the flag set
    ''' for those item types.
    ''' </summary>
    Public Sub ExecDisableItemType(ByVal itemtype As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim itm As Integer, pcl As Integer

        For itm = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(itm).ItemGroup = itemtype Then
                For pcl = 0 To 99
                    game.Data.ItemTypeObj(itm).PeopleGroup(pcl) = False
                Next
            End If
        Next

    End Sub


    ''' <summary>
    ''' Converts every subformation of type from into type too, in all units on hexes whose area
    ''' code in slot areaslot equals areacode. When too is -1 the subformations are only removed.
    ''' TempVar(999) receives the total quantity processed.
    ''' </summary>
    Public Sub ExecMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim nrsld As Integer

        Dim des As Integer, dea As Integer, dep As Integer, dui As Integer, udid As Integer

        Dim sfid As Integer, dkill As Integer, dqty As Integer, dhell As Integer, dnik As Integer

        Dim dmor As Integer, dentrench As Integer

        Dim MoveType As Integer

        Dim ii As Integer, jj As Integer

        ' Scans the whole event map chosen by game.EditObj.EventMap, with MapWidth and MapHeight
        ' included as the last indices.
        For dui = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For dea = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).AreaCode(areaslot) = areacode Then
                    ' Units are walked from the end of the hex's unit list, so removing an emptied
                    ' unit does not shift the entries still to be visited.
                    For ii = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitCounter To 0 Step -1
                        udid = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitList(ii)
                        ' Subformation ids are gathered first and converted afterwards. This
                        ' finishes the loop over SFList before RemoveTroops and AddTroops3 change
                        ' the unit.
                        Dim s As New SimpleList

                        For des = game.Data.UnitObj(udid).SFCount To 0 Step -1
                            sfid = game.Data.UnitObj(udid).SFList(des)
                            If game.Data.SFObj(sfid).Type = from Then

                                ' The weight is Qty, lowered by 99000 for units of the regime
                                ' whose turn it is. This list is not sorted here, so the weight
                                ' does not change the order of conversion.
                                If game.Data.Turn = game.Data.UnitObj(udid).Regime Then
                                    s.Add(sfid, -99000 + game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)
                                Else
                                    s.Add(sfid, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next
                        ' For each subformation, the whole quantity is removed. Unless too is -1,
                        ' it is re-added as type too with the same people, experience, readiness,
                        ' action points, morale, entrenchment and move type. Both branches remove
                        ' the same troops; only the add differs.
                        For jj = 0 To s.Counter
                            sfid = s.Id(jj)
                            nrsld = nrsld + game.Data.SFObj(sfid).Qty
                            dqty = game.Data.SFObj(sfid).Qty
                            dnik = game.Data.SFObj(sfid).People
                            dkill = game.Data.SFObj(sfid).Xp
                            dhell = game.Data.SFObj(sfid).Rdn
                            dep = game.Data.SFObj(sfid).Ap
                            dmor = game.Data.SFObj(sfid).Mor
                            dentrench = game.Data.SFObj(sfid).CurrentEntrench
                            MoveType = game.Data.SFObj(sfid).MoveType
                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, dqty, MoveType)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, dqty, MoveType)
                                game.HandyFunctionsObj.AddTroops3(udid, too, dnik, dqty, dkill, dhell, dep, dmor, -1, dentrench, 0, 0, MoveType, 0, 100)
                            End If
                        Next
                        ' A unit left with no subformations (SFCount -1) is deselected if
                        ' selected, taken off the hex's unit list, and then removed from the data.
                        If game.Data.UnitObj(udid).SFCount = -1 Then
                            If game.EditObj.UnitSelected = udid Then
                                game.EditObj.UnitSelected = -1
                            End If

                            game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).RemoveUnitFromList(udid)
                            game.Data.RemoveUnit(udid, Nothing, False)
                        End If
                    Next

                End If
            Next
        Next

        ' The result for the calling script is the total Qty of all matched subformations, or 0
        ' when none matched.
        game.Data.TempVar(999) = nrsld

    End Sub

    ''' <summary>
    ''' Converts a random share of every subformation of type from on the whole event map whose
    ''' people equals people (-1 for any). TempVar(999) receives the sum of the full quantities of
    ''' the matched subformations, not the number actually converted.
    ''' </summary>
    Public Sub ExecMutateRandomSFType(ByVal people As Integer, ByVal randomy As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)


        Dim des As Integer, dea As Integer, dep As Integer, dui As Integer, udid As Integer

        Dim sfid As Integer, dkill As Integer, dqty As Integer, dhell As Integer, dnik As Integer

        Dim dmor As Integer, dentrench As Integer

        Dim MoveType As Integer

        Dim ii As Integer, jj As Integer

        Dim nrsld As Integer

        Dim rr As New Random
        Dim xx As Integer

        For dui = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For dea = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                For ii = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitCounter To 0 Step -1
                    udid = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitList(ii)
                    ' Units that had no subformations on entry are left in place by the removal
                    ' check below; only units emptied by this method are removed.
                    Dim origsfcount As Integer = game.Data.UnitObj(udid).SFCount
                    Dim s As New SimpleList
                    For des = game.Data.UnitObj(udid).SFCount To 0 Step -1
                        sfid = game.Data.UnitObj(udid).SFList(des)

                        If game.Data.SFObj(sfid).Type = from And (game.Data.SFObj(sfid).People = people Or people = -1) Then
                            If game.Data.Turn = game.Data.UnitObj(udid).Regime Then
                                s.Add(sfid, -99000 + game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)
                            Else
                                s.Add(sfid, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    For jj = 0 To s.Counter
                        sfid = s.Id(jj)
                        nrsld = nrsld + game.Data.SFObj(sfid).Qty

                        dqty = game.Data.SFObj(sfid).Qty
                        ' An item counts toward the conversion only if rr.Next(0, 100), which
                        ' yields 0 to 99, is at most randomy. That gives a chance of (randomy + 1)
                        ' percent per item: every item for randomy 99 or more, none for a negative
                        ' randomy. Example: Qty 10 and randomy 29 give each item a 30% chance, so
                        ' about 3 are converted.
                        For xx = 1 To dqty
                            If rr.Next(0, 100) > randomy Then
                                dqty = dqty - 1

                            End If
                        Next

                        dnik = game.Data.SFObj(sfid).People
                        dkill = game.Data.SFObj(sfid).Xp
                        dhell = game.Data.SFObj(sfid).Rdn
                        dep = game.Data.SFObj(sfid).Ap
                        dmor = game.Data.SFObj(sfid).Mor
                        dentrench = game.Data.SFObj(sfid).CurrentEntrench
                        MoveType = game.Data.SFObj(sfid).MoveType
                        ' dqty can be 0 here when no item passed the roll, and it is still passed
                        ' to RemoveTroops and AddTroops3.
                        If too = -1 Then
                            game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, dqty, MoveType)
                        Else
                            game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, dqty, MoveType)
                            game.HandyFunctionsObj.AddTroops3(udid, too, dnik, dqty, dkill, dhell, dep, dmor, -1, dentrench, 0, 0, MoveType, 0, 100)
                        End If

                    Next
                    If origsfcount > -1 And game.Data.UnitObj(udid).SFCount = -1 Then
                        If game.EditObj.UnitSelected = udid Then
                            game.EditObj.UnitSelected = -1
                        End If

                        game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).RemoveUnitFromList(udid)

                        game.Data.RemoveUnit(udid, Nothing, False)
                    End If
                Next

            Next
        Next

        game.Data.TempVar(999) = nrsld

    End Sub

    ''' <summary>
    ''' Converts randomy percent of the matching subformations in every unit on the event map linked
    ''' to historical unit hisID; from = -1 matches any type. When too is -1 the removed items also
    ''' take a proportional share of supply and fuel with them. TempVar(999) receives the total
    ''' number converted or removed.
    ''' </summary>
    Public Sub ExecMutateRandomSFTypeUnderHis(ByVal hisID As Integer, ByVal randomy As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)


        Dim des As Integer, dea As Integer, dep As Integer, dui As Integer, udid As Integer

        Dim sfid As Integer, dkill As Integer, dqty As Integer, dhell As Integer, dnik As Integer

        Dim dmor As Integer, dentrench As Integer

        Dim MoveType As Integer

        Dim ii As Integer, jj As Integer

        Dim nrsld As Integer

        Dim rr As New Random
        Dim nroftroops As Integer
        Dim hisslot As Integer

        hisslot = game.HandyFunctionsObj.GetHistoricalUnitByID(hisID)


        For dui = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For dea = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                For ii = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitCounter To 0 Step -1
                    udid = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitList(ii)
                    If game.Data.UnitObj(udid).Historical = hisslot Then

                        ' Carrying capacity, current load and move type are measured once, before
                        ' any change. intruck is the reference move type that the carrier check
                        ' below tries to keep.
                        Dim maxcarr As Integer = game.HandyFunctionsObj.GetCarryCapPts(udid, 0)
                        Dim currcarr As Integer = Val(game.HandyFunctionsObj.GetUnitWeightWithoutLandCarryCap(udid, False))
                        Dim intruck As Integer = game.HandyFunctionsObj.GetMoveType(udid)

                        ' The supply store and maximum fuel reserve are the denominators for the
                        ' proportional supply and fuel reduction.
                        Dim suppstore As Integer = game.HandyFunctionsObj.UnitSupplyStore(udid, -1)
                        Dim fuelstore As Integer = game.HandyFunctionsObj.UnitMaximumFuelReserve(udid)
                        Dim supptransferred As Integer
                        Dim fueltransferred As Integer = 0

                        Dim onlyhavingcarr As Integer
                        ' Pass 1 handles types with CarryCap below 1, and pass 2 handles types
                        ' with CarryCap above 0. Handling non-carriers first means carriers are
                        ' reduced after the load they carry has already shrunk.
                        For onlyhavingcarr = 1 To 2
                            Dim s As New SimpleList
                            For des = game.Data.UnitObj(udid).SFCount To 0 Step -1

                                sfid = game.Data.UnitObj(udid).SFList(des)
                                If (game.Data.SFObj(sfid).Type = from Or from = -1) AndAlso ((game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).CarryCap > 0 And onlyhavingcarr = 2) Or (game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).CarryCap < 1 And onlyhavingcarr = 1)) Then
                                    If game.Data.Turn = game.Data.UnitObj(udid).Regime Then
                                        s.Add(sfid, -99000 + game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)

                                    Else
                                        s.Add(sfid, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)

                                    End If

                                End If
                            Next

                            For jj = 0 To s.Counter
                                sfid = s.Id(jj)

                                ' The exact share is Qty * randomy / 100. Its floor is taken, and
                                ' the fractional item is added with a chance of (randomy + 1)
                                ' percent. Example: Qty 7 and randomy 50 give 3.5, floor 3 and
                                ' ceiling 4; a roll of 0 to 50 (51 of 100 values) makes dqty 4.
                                dqty = CInt(Math.Floor(game.Data.SFObj(sfid).Qty * randomy / 100))
                                nroftroops = CInt(Math.Ceiling(game.Data.SFObj(sfid).Qty * randomy / 100))

                                If dqty < nroftroops Then

                                    If rr.Next(0, 100) <= randomy Then
                                        dqty = dqty + 1

                                    End If

                                End If
                                ' For carriers when Product is 6 or higher, Qty is lowered by dqty
                                ' for a trial, to see whether the unit's move type would change.
                                ' If the unit was not overloaded at the start and the move type
                                ' changes, dqty shrinks one item at a time until the move type
                                ' matches intruck again or dqty reaches 0.
                                If onlyhavingcarr = 2 And game.Data.Product >= 6 Then
                                    Dim oldcarr As Integer = game.HandyFunctionsObj.GetCarryCapPts(udid, 0)
                                    Dim oldload As Integer = Val(game.HandyFunctionsObj.GetUnitWeightWithoutLandCarryCap(udid, False))
                                    Dim oldqty As Integer = game.Data.SFObj(sfid).Qty

                                    game.Data.SFObj(sfid).Qty -= dqty

                                    Dim newintruck As Integer = game.HandyFunctionsObj.GetMoveType(udid)
                                    If maxcarr >= currcarr Then
                                        Dim newexcessload As Integer = oldcarr - game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).CarryCap * dqty
                                        While newintruck <> intruck And dqty > 0
                                            dqty -= 1
                                            game.Data.SFObj(sfid).Qty += 1
                                            newexcessload = oldcarr - game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).CarryCap * dqty
                                            newintruck = game.HandyFunctionsObj.GetMoveType(udid)

                                        End While

                                    End If
                                    ' The trial quantity is undone here; the real removal below
                                    ' goes through RemoveTroops with the final dqty.
                                    game.Data.SFObj(sfid).Qty = oldqty
                                End If

                                nrsld = nrsld + dqty
                                ' These are the fuel and supply carried by the removed items; they
                                ' are used only when too is -1.
                                fueltransferred = game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).FuelCarry * dqty
                                supptransferred = game.Data.SFTypeObj(game.Data.SFObj(sfid).Type).SupplyCarry * dqty

                                dnik = game.Data.SFObj(sfid).People
                                dkill = game.Data.SFObj(sfid).Xp
                                dhell = game.Data.SFObj(sfid).Rdn
                                dep = game.Data.SFObj(sfid).Ap
                                dmor = game.Data.SFObj(sfid).Mor
                                dentrench = game.Data.SFObj(sfid).CurrentEntrench
                                MoveType = game.Data.SFObj(sfid).MoveType
                                If too = -1 Then
                                    ' The type to remove is read from the subformation itself,
                                    ' because from may be -1.
                                    game.HandyFunctionsObj.RemoveTroops(udid, game.Data.SFObj(sfid).Type, dnik, dqty, MoveType)
                                    ' Supply drops by the share of the store that leaves with the
                                    ' items. Example: Supply 200, suppstore 1000, SupplyCarry 50
                                    ' and dqty 4 give 200 transferred, so Supply falls by
                                    ' 200*200/1000 = 40 to 160. The checks for a store above zero
                                    ' avoid dividing by zero.
                                    If suppstore > 0 Then
                                        game.Data.UnitObj(udid).Supply -= CInt(game.Data.UnitObj(udid).Supply * supptransferred / suppstore)
                                    End If
                                    If fuelstore > 0 Then
                                        game.Data.UnitObj(udid).Fuel -= CInt(game.Data.UnitObj(udid).Fuel * fueltransferred / fuelstore)
                                    End If
                                Else
                                    game.HandyFunctionsObj.RemoveTroops(udid, game.Data.SFObj(sfid).Type, dnik, dqty, MoveType)
                                    game.HandyFunctionsObj.AddTroops3(udid, too, dnik, dqty, dkill, dhell, dep, dmor, -1, dentrench, 0, 0, MoveType, 0, 100)
                                End If


                                ' Both stores are refreshed after each subformation, so the next
                                ' share is taken of the reduced capacity.
                                suppstore = game.HandyFunctionsObj.UnitSupplyStore(udid, -1)
                                fuelstore = game.HandyFunctionsObj.UnitMaximumFuelReserve(udid)

                            Next
                        Next

                        If game.Data.UnitObj(udid).SFCount = -1 Then
                            If game.EditObj.UnitSelected = udid Then
                                game.EditObj.UnitSelected = -1
                            End If

                            game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).RemoveUnitFromList(udid)

                            game.Data.RemoveUnit(udid, Nothing, False)
                        End If
                        ' When rule variables 434 and 435 are both positive and Product is 6 or
                        ' higher, fuel is capped at the unit's new maximum reserve, which may have
                        ' dropped with the removed carriers.
                        If game.Data.RuleVar(434) > 0 And game.Data.RuleVar(435) > 0 And game.Data.Product >= 6 Then
                            Dim maxfuel As Integer = game.HandyFunctionsObj.UnitMaximumFuelReserve(udid)
                            If maxfuel < game.Data.UnitObj(udid).Fuel Then
                                game.Data.UnitObj(udid).Fuel = maxfuel
                            End If
                        End If

                    End If
                Next

            Next
        Next

        game.Data.TempVar(999) = nrsld

    End Sub

    ''' <summary>
    ''' Converts exactly one item of type from into type too, or removes it when too is -1, in the
    ''' first unit found on hexes whose area code in slot areaslot equals areacode. TempVar(999) is
    ''' set to 1 on success and to 0 when no such subformation exists.
    ''' </summary>
    Public Sub ExecSingleMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim nrsld As Integer

        Dim des As Integer, dea As Integer, dep As Integer, dui As Integer, udid As Integer

        Dim sfid As Integer, dkill As Integer, dhell As Integer, dnik As Integer

        Dim dmor As Integer, dentrench As Integer

        Dim MoveType As Integer

        Dim ii As Integer

        For dui = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For dea = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).AreaCode(areaslot) = areacode Then
                    For ii = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitCounter To 0 Step -1
                        udid = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitList(ii)
                        Dim s As New SimpleList

                        For des = game.Data.UnitObj(udid).SFCount To 0 Step -1
                            sfid = game.Data.UnitObj(udid).SFList(des)
                            If game.Data.SFObj(sfid).Type = from Then

                                If game.Data.Turn = game.Data.UnitObj(udid).Regime Then
                                    s.Add(sfid, -99000 + game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)
                                Else
                                    s.Add(sfid, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next

                        If s.Counter > -1 Then
                            ' After sorting, the subformation at index 0 is chosen. The -99000
                            ' offset gives the regime whose turn it is far lower weights than any
                            ' others, which decides where Sort places its subformations.
                            s.Sort()
                            sfid = s.Id(0)
                            nrsld = nrsld + 1

                            dnik = game.Data.SFObj(sfid).People
                            dkill = game.Data.SFObj(sfid).Xp
                            dhell = game.Data.SFObj(sfid).Rdn
                            dep = game.Data.SFObj(sfid).Ap
                            dmor = game.Data.SFObj(sfid).Mor
                            dentrench = game.Data.SFObj(sfid).CurrentEntrench
                            MoveType = game.Data.SFObj(sfid).MoveType
                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, 1, MoveType)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, 1, MoveType)
                                game.HandyFunctionsObj.AddTroops3(udid, too, dnik, 1, dkill, dhell, dep, dmor, -1, dentrench, 0, 0, MoveType, 0, 100)
                            End If

                        End If
                        ' This check runs for every visited unit, so a unit with no subformations
                        ' is removed even when nothing was converted in it.
                        If game.Data.UnitObj(udid).SFCount = -1 Then
                            If game.EditObj.UnitSelected = udid Then
                                game.EditObj.UnitSelected = -1
                            End If

                            game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).RemoveUnitFromList(udid)

                            game.Data.RemoveUnit(udid, Nothing, False)
                        End If
                        ' Stops at the first success, leaving any units and hexes not yet visited
                        ' unchanged.
                        If nrsld > 0 Then
                            game.Data.TempVar(999) = nrsld
                            Exit Sub
                        End If

                    Next

                End If
            Next
        Next

        game.Data.TempVar(999) = nrsld

    End Sub


    ''' <summary>
    ''' Performs the same single-item conversion as ExecSingleMutateSFType, but only on the hex at
    ''' x, y. Coordinates outside the map match no hex and give TempVar(999) = 0.
    ''' </summary>
    Public Sub ExecSingleMutateSFTypexy(ByVal x As Integer, ByVal y As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim nrsld As Integer

        Dim des As Integer, dea As Integer, dep As Integer, dui As Integer, udid As Integer

        Dim sfid As Integer, dkill As Integer, dhell As Integer, dnik As Integer

        Dim dmor As Integer, dentrench As Integer

        Dim MoveType As Integer

        Dim ii As Integer

        For dui = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For dea = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' The whole map is scanned, but only the hex where dui = x and dea = y is
                ' processed.
                If dui = x And dea = y Then
                    For ii = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitCounter To 0 Step -1
                        udid = game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).UnitList(ii)
                        Dim s As New SimpleList

                        For des = game.Data.UnitObj(udid).SFCount To 0 Step -1
                            sfid = game.Data.UnitObj(udid).SFList(des)
                            If game.Data.SFObj(sfid).Type = from Then
                                ' Weights here are plain Qty, with no offset for the regime whose
                                ' turn it is.
                                s.Add(sfid, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next

                        If s.Counter > -1 Then
                            s.Sort()
                            sfid = s.Id(0)
                            nrsld = nrsld + 1
                            dnik = game.Data.SFObj(sfid).People
                            dkill = game.Data.SFObj(sfid).Xp
                            dhell = game.Data.SFObj(sfid).Rdn
                            dep = game.Data.SFObj(sfid).Ap
                            dmor = game.Data.SFObj(sfid).Mor
                            dentrench = game.Data.SFObj(sfid).CurrentEntrench
                            MoveType = game.Data.SFObj(sfid).MoveType
                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, 1, MoveType)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(udid, from, dnik, 1, MoveType)
                                game.HandyFunctionsObj.AddTroops3(udid, too, dnik, 1, dkill, dhell, dep, dmor, -1, dentrench, 0, 0, MoveType, 0, 100)
                            End If
                        End If
                        If game.Data.UnitObj(udid).SFCount = -1 Then
                            If game.EditObj.UnitSelected = udid Then
                                game.EditObj.UnitSelected = -1
                            End If

                            game.Data.MapObj(game.EditObj.EventMap).HexObj(dui, dea).RemoveUnitFromList(udid)

                            game.Data.RemoveUnit(udid, Nothing, False)
                        End If
                        If nrsld > 0 Then
                            game.Data.TempVar(999) = nrsld
                            Exit Sub
                        End If

                    Next

                End If
            Next

        Next

        game.Data.TempVar(999) = nrsld

    End Sub

    ''' <summary>
    ''' Scales AntiSupplyRange of every subformation type with move type movtyp (-1 for all types)
    ''' by percent. Example: a range of 8 at percent 150 becomes 12, and percent 0 makes it 0.
    ''' </summary>
    Public Sub ExecChangeASRange(ByVal movtyp As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim i As Integer

        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).MoveType = movtyp Or movtyp = -1 Then
                game.Data.SFTypeObj(i).AntiSupplyRange = game.Data.SFTypeObj(i).AntiSupplyRange * (percent / 100)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Stores newpercent as a fraction in BattleVSMod for people pplnr against people group
    ''' pplgroup; for example, 120 becomes 1.2.
    ''' </summary>
    Public Sub ExecChangecombatModVS(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)

        game.Data.PeopleObj(pplnr).BattleVSMod(pplgroup) = newpercent / 100


    End Sub

    ''' <summary>
    ''' Removes troops at hex ix, iy: each item of a subformation whose type's UnitGroup equals
    ''' sftypegroup (-1 for any) is removed by chance percentage. The same is then done for units
    ''' carried aboard a unit standing at that hex.
    ''' </summary>
    Public Sub ExecRemoveTroops(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal percentage As Integer, ByVal datastring As String)

        Dim mc As Integer, mj As Integer, mk As Integer, ml As Integer, mn As Integer
        Dim nrsf As Integer
        For mc = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            mj = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(mc)

            Dim s As New SimpleList

            For mk = game.Data.UnitObj(mj).SFCount To 0 Step -1

                ml = game.Data.UnitObj(mj).SFList(mk)
                nrsf = nrsf + 1
                Dim sftype As Integer = game.Data.SFObj(ml).Type
                Dim sfpeople As Integer = game.Data.SFObj(ml).People
                Dim sfxp As Integer = game.Data.SFObj(ml).Xp
                Dim sfrdn As Integer = game.Data.SFObj(ml).Rdn
                Dim sfap As Integer = game.Data.SFObj(ml).Ap
                Dim sfmor As Integer = game.Data.SFObj(ml).Mor
                Dim sfde As Integer = game.Data.SFObj(ml).CurrentEntrench
                Dim mnr As Integer = 0

                If game.Data.SFTypeObj(sftype).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    For mn = 1 To game.Data.SFObj(ml).Qty
                        ' RandyNumber.Next(1, 100) yields 1 to 99, so each item is removed with a
                        ' chance of percentage out of 99. A percentage above 99 removes every
                        ' item, and 0 or less removes none. Example: Qty 10 at percentage 50
                        ' removes each item with a 50/99 chance.
                        If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            mnr = mnr + 1
                        End If
                    Next
                End If
                If mnr > 0 Then
                    game.HandyFunctionsObj.RemoveTroops(mj, sftype, sfpeople, mnr, game.Data.SFObj(ml).MoveType)
                End If
            Next

            ' An emptied unit is removed only if it is not an HQ, so HQs stay on the map even with
            ' no troops.
            If game.Data.UnitObj(mj).SFCount = -1 And game.Data.UnitObj(mj).IsHQ = False Then
                If game.EditObj.UnitSelected = mj Then
                    game.EditObj.UnitSelected = -1
                End If
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(mj)

                game.Data.RemoveUnit(mj, Nothing, False)
            End If
        Next
        ' A second pass goes over all units. Those with PreDef -1 and X -1 whose OnBoard unit
        ' stands at ix, iy count as carried at this hex and get the same random removal. Carried
        ' units emptied in this pass are not removed.
        For mc = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(mc).PreDef = -1 And game.Data.UnitObj(mc).X = -1 Then
                If game.Data.UnitObj(game.Data.UnitObj(mc).OnBoard).X = ix And game.Data.UnitObj(game.Data.UnitObj(mc).OnBoard).Y = iy Then
                    mj = mc


                    Dim s As New SimpleList
                    For mk = game.Data.UnitObj(mj).SFCount To 0 Step -1
                        ml = game.Data.UnitObj(mj).SFList(mk)
                        nrsf = nrsf + 1

                        Dim sftype As Integer = game.Data.SFObj(ml).Type
                        Dim sfpeople As Integer = game.Data.SFObj(ml).People
                        Dim sfxp As Integer = game.Data.SFObj(ml).Xp
                        Dim sfrdn As Integer = game.Data.SFObj(ml).Rdn
                        Dim sfap As Integer = game.Data.SFObj(ml).Ap
                        Dim sfmor As Integer = game.Data.SFObj(ml).Mor
                        Dim sfde As Integer = game.Data.SFObj(ml).CurrentEntrench

                        Dim mnr As Integer = 0
                        If game.Data.SFTypeObj(sftype).UnitGroup = sftypegroup Or sftypegroup = -1 Then


                            For mn = 1 To game.Data.SFObj(ml).Qty
                                If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                    mnr = mnr + 1
                                End If
                            Next
                        End If


                        If mnr > 0 Then

                            game.HandyFunctionsObj.RemoveTroops(mj, sftype, sfpeople, mnr, game.Data.SFObj(ml).MoveType)



                        End If
                    Next
                End If
            End If
        Next





    End Sub

#End Region


End Class
