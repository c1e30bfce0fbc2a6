Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Sums power points of the current turn's units. Land units count on any land hex within dist
    ''' of loc; sea units count on sea hexes within dist only if their HQ is on the map. Returns 0
    ''' when nothing qualifies.
    ''' </summary>
    Public Function CheckAIGetFriendlyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal y2 As Integer) As Integer
        'Calculates this commands strength vs. a certain location, within a certain distance
        Dim lx As Integer = game.Data.LocObj(loc).X
        Dim ly As Integer = game.Data.LocObj(loc).Y
        Dim m2, i, k As Integer
        Dim z As Integer
        Dim z2 As Integer
        Dim a As Integer
        Dim inlandHQ As Boolean
        Dim value As Integer

        CheckAIGetFriendlyStrength = 0
        inlandHQ = False
        If aigroup = 10 Then aigroup = 10
        ' Roles above 49 return 0 without scanning the map. Negative values mean any role.
        If aigroup > 49 Then Exit Function
        ' Bounds are inclusive, so MapWidth and MapHeight are last indices. Distance is Manhattan
        ' |dx| + |dy|; loc (4,4) to hex (6,3) is 3. A dist of 999 or more takes the whole map.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea = False Then
                    'A landhex
                    If Math.Abs(lx - i) + Math.Abs(ly - k) <= dist Or (dist >= 999) Then
                        'If Within Radius
                        For m2 = 0 To game.Data.MapObj(0).HexObj(i, k).UnitCounter
                            'For all units in hex
                            z = game.Data.MapObj(0).HexObj(i, k).UnitList(m2)
                            ' Only units of the regime whose turn it is are counted. UnitCounter
                            ' and SFCount are used as last indices, not counts.
                            If game.Data.UnitObj(z).Regime = game.Data.Turn Then
                                'If Unit is of the regime
                                For a = 0 To game.Data.UnitObj(z).SFCount
                                    z2 = game.Data.UnitObj(z).SFList(a)
                                    value = game.Data.SFObj(z2).Type
                                    ' A negative aigroup counts raw PowerPts * Qty. Otherwise only
                                    ' types with AIRoleScore > 0 count, scaled by score / 100 and
                                    ' rounded half to even by CInt. PowerPts 5, Qty 5 and score 50
                                    ' give 12.5, which adds 12.
                                    If aigroup < 0 Then
                                        'if any strength (role = -1), count any strength
                                        CheckAIGetFriendlyStrength = CheckAIGetFriendlyStrength + game.Data.SFTypeObj(value).PowerPts * game.Data.SFObj(z2).Qty
                                    Else
                                        'A specific role should be vs. the location
                                        If game.Data.SFTypeObj(value).AIRoleScore(aigroup) > 0 Then
                                            'If the role matches, give the unit a strength expression, matching the current role, this associates its suitability for the role
                                            CheckAIGetFriendlyStrength = CheckAIGetFriendlyStrength + CInt(game.Data.SFTypeObj(value).PowerPts * game.Data.SFObj(z2).Qty * (game.Data.SFTypeObj(value).AIRoleScore(aigroup) / 100))
                                        End If
                                    End If
                                Next a
                            End If
                        Next m2
                    End If
                ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea = True Then
                    'A sea hex, can reach a target if within radius of the commands HQ
                    'Do we find the HQ in range?
                    For m2 = 0 To game.Data.MapObj(0).HexObj(i, k).UnitCounter
                        'For all units in hex
                        z = game.Data.MapObj(0).HexObj(i, k).UnitList(m2)
                        If game.Data.UnitObj(z).Regime = game.Data.Turn Then
                            'If Unit is of the regime
                            a = game.Data.UnitObj(z).HQ
                            ' Reset for every sea unit, so the fallback below is decided unit by
                            ' unit, not by whether an earlier unit in the hex counted.
                            inlandHQ = False
                            If a > -1 Then
                                'Does the unit have an HQ set?
                                If game.Data.UnitObj(a).X > -1 Then
                                    'Is it a recognized HQ which is actually on the map ?
                                    If Math.Abs(lx - i) + Math.Abs(ly - k) <= dist Or (dist >= 999) Then
                                        'If the sea hex is within move range from the HQ, then add the SF from it as coming from the HQ
                                        For a = 0 To game.Data.UnitObj(z).SFCount
                                            z2 = game.Data.UnitObj(z).SFList(a)
                                            value = game.Data.SFObj(z2).Type
                                            If aigroup < 0 Then
                                                'if any strength (role = -1), count any strength
                                                CheckAIGetFriendlyStrength = CheckAIGetFriendlyStrength + game.Data.SFTypeObj(value).PowerPts * game.Data.SFObj(z2).Qty
                                                inlandHQ = True
                                            Else
                                                If game.Data.SFTypeObj(value).AIRoleScore(aigroup) > 0 Then
                                                    'If the role matches, give the unit a strength expression, matching the current role, this associates its suitability for the role
                                                    CheckAIGetFriendlyStrength = CheckAIGetFriendlyStrength + CInt(game.Data.SFTypeObj(value).PowerPts * game.Data.SFObj(z2).Qty * (game.Data.SFTypeObj(value).AIRoleScore(aigroup) / 100))
                                                    inlandHQ = True
                                                End If
                                            End If
                                        Next a
                                    End If
                                End If
                            End If

                            ' Only whole-map queries (dist >= 999) get here, and only when the HQ
                            ' block above added nothing for this unit.
                            If inlandHQ = False And dist >= 999 Then
                                'Also always expect units that are not inland, but might be able to help on the inland hexes.
                                For a = 0 To game.Data.UnitObj(z).SFCount
                                z2 = game.Data.UnitObj(z).SFList(a)
                                value = game.Data.SFObj(z2).Type
                                If aigroup < 0 Then
                                    'if any strength (role = -1), count any strength
                                    CheckAIGetFriendlyStrength = CheckAIGetFriendlyStrength + game.Data.SFTypeObj(value).PowerPts * game.Data.SFObj(z2).Qty
                                    inlandHQ = True
                                Else
                                    If game.Data.SFTypeObj(value).AIRoleScore(aigroup) > 0 Then
                                        'If the role matches, give the unit a strength expression, matching the current role, this associates its suitability for the role
                                        CheckAIGetFriendlyStrength = CheckAIGetFriendlyStrength + CInt(game.Data.SFTypeObj(value).PowerPts * game.Data.SFObj(z2).Qty * (game.Data.SFTypeObj(value).AIRoleScore(aigroup) / 100))
                                        inlandHQ = True
                                    End If
                                End If
                                Next a
                            End If

                        End If
                    Next m2
                End If
            Next k
        Next i
        Exit Function
    End Function
    ''' <summary>
    ''' Returns 1 at the first TPlan whose FromArea lies in the same HexSA area as loc and has
    ''' SeaTarget &gt; 0, else 0. Regimes with AI off always get 0.
    ''' </summary>
    Public Function CheckAISeaTarget(ByVal loc As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        'Checks if there is a sea area target in same area
        Dim u As Integer
        Dim a As Integer
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            CheckAISeaTarget = 0
            Exit Function
        End If
        ' Any exception during the lookup is swallowed and the result falls through to 0.
        Try
            a = game.AIObj.HexSA(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y)
            ' Values below 1 return 0 at once, so plans are only matched on area numbers 1 and up.
            If a < 1 Then
                CheckAISeaTarget = 0
                Exit Function
            End If
            ' TPlanObj is scanned from 1, so index 0 is never checked.
            For u = 1 To game.AIObj.TPlanCount
                ' FromArea.X is tested first, and AndAlso short-circuits, so HexSA is never
                ' indexed with -1 for a plan without a from-area.
                If game.AIObj.TPlanObj(u).FromArea.X > -1 AndAlso game.AIObj.HexSA(game.AIObj.TPlanObj(u).FromArea.X, game.AIObj.TPlanObj(u).FromArea.Y) = a AndAlso game.AIObj.TPlanObj(u).SeaTarget > 0 Then
                    CheckAISeaTarget = 1
                    Exit Function
                End If
            Next u
        Catch

        End Try
        CheckAISeaTarget = 0
    End Function

    Public Sub ExecGiveRegimeResP(ByVal regnr As Integer, ByVal pp As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'Give regime the specified nr of res pts, negative integer takes away the nr
        If regnr <= -1 Then Exit Sub
        game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts + pp
        ' Deductions stop at 0: ResPts 30 with pp -50 ends at 0, not -20.
        If game.Data.RegimeObj(regnr).ResPts < 0 Then
            game.Data.RegimeObj(regnr).ResPts = 0
        End If
    End Sub
    Public Sub ExecMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal datastring As String)
        'All from regnr2 to regnr1
        Dim i As Integer
        Dim a As Integer
        ' -1 posts to every regime 0..RegimeCounter and ignores regnr2. Otherwise regnr1 gets the
        ' message, and regnr2 gets a copy when it is above -1.
        If regnr1 = -1 Then
            'Show the message to everyone
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
                a = game.Data.RegimeObj(i).MessCounter

                ' All twelve parallel arrays grow to the new last index together, so each message
                ' index is valid in every one of them. MesGroup, MesName, MesChosen,
                ' MesHideFromStart and MesHideFromTab keep default values.
                ReDim Preserve game.Data.RegimeObj(i).MessString(a)
                ReDim Preserve game.Data.RegimeObj(i).MessBackPic(a)
                ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(a)
                ReDim Preserve game.Data.RegimeObj(i).MessWav(a)
                ReDim Preserve game.Data.RegimeObj(i).MesStyle(a)
                ReDim Preserve game.Data.RegimeObj(i).MesNote(a)
                ReDim Preserve game.Data.RegimeObj(i).MesNote2(a)
                ReDim Preserve game.Data.RegimeObj(i).MesGroup(a)
                ReDim Preserve game.Data.RegimeObj(i).MesName(a)
                ReDim Preserve game.Data.RegimeObj(i).MesChosen(a)
                ReDim Preserve game.Data.RegimeObj(i).MesHideFromStart(a)
                ReDim Preserve game.Data.RegimeObj(i).MesHideFromTab(a)
                game.Data.RegimeObj(i).MessString(a) = datastring
                game.Data.RegimeObj(i).MessBackPic(a) = backpic
                game.Data.RegimeObj(i).MessFrontPic(a) = frontpic
                game.Data.RegimeObj(i).MessWav(a) = game.EditObj.TempEventWav
                game.Data.RegimeObj(i).MesStyle(a) = game.EditObj.MessageStyle
                game.Data.RegimeObj(i).MesNote(a) = game.EditObj.MessageNote
                game.Data.RegimeObj(i).MesNote2(a) = game.EditObj.MessageNote2
            Next i
        Else
            'Show to the regimes only and set back to none
            i = regnr1
            game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
            a = game.Data.RegimeObj(i).MessCounter

            ReDim Preserve game.Data.RegimeObj(i).MessString(a)
            ReDim Preserve game.Data.RegimeObj(i).MessBackPic(a)
            ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(a)
            ReDim Preserve game.Data.RegimeObj(i).MessWav(a)
            ReDim Preserve game.Data.RegimeObj(i).MesStyle(a)
            ReDim Preserve game.Data.RegimeObj(i).MesNote(a)
            ReDim Preserve game.Data.RegimeObj(i).MesNote2(a)
            ReDim Preserve game.Data.RegimeObj(i).MesGroup(a)
            ReDim Preserve game.Data.RegimeObj(i).MesName(a)
            ReDim Preserve game.Data.RegimeObj(i).MesChosen(a)
            ReDim Preserve game.Data.RegimeObj(i).MesHideFromStart(a)
            ReDim Preserve game.Data.RegimeObj(i).MesHideFromTab(a)

            game.Data.RegimeObj(i).MessString(a) = datastring
            game.Data.RegimeObj(i).MessBackPic(a) = backpic
            game.Data.RegimeObj(i).MessFrontPic(a) = frontpic
            game.Data.RegimeObj(i).MessWav(a) = game.EditObj.TempEventWav
            game.Data.RegimeObj(i).MesStyle(a) = game.EditObj.MessageStyle
            game.Data.RegimeObj(i).MesNote(a) = game.EditObj.MessageNote
            game.Data.RegimeObj(i).MesNote2(a) = game.EditObj.MessageNote2
            If regnr2 > -1 Then
                i = regnr2
                game.Data.RegimeObj(i).MessCounter = game.Data.RegimeObj(i).MessCounter + 1
                a = game.Data.RegimeObj(i).MessCounter

                ReDim Preserve game.Data.RegimeObj(i).MessString(a)
                ReDim Preserve game.Data.RegimeObj(i).MessBackPic(a)
                ReDim Preserve game.Data.RegimeObj(i).MessFrontPic(a)
                ReDim Preserve game.Data.RegimeObj(i).MessWav(a)
                ReDim Preserve game.Data.RegimeObj(i).MesStyle(a)
                ReDim Preserve game.Data.RegimeObj(i).MesNote(a)
                ReDim Preserve game.Data.RegimeObj(i).MesNote2(a)
                ReDim Preserve game.Data.RegimeObj(i).MesGroup(a)
                ReDim Preserve game.Data.RegimeObj(i).MesName(a)
                ReDim Preserve game.Data.RegimeObj(i).MesChosen(a)
                ReDim Preserve game.Data.RegimeObj(i).MesHideFromStart(a)
                ReDim Preserve game.Data.RegimeObj(i).MesHideFromTab(a)

                game.Data.RegimeObj(i).MessString(a) = datastring
                game.Data.RegimeObj(i).MessBackPic(a) = backpic
                game.Data.RegimeObj(i).MessFrontPic(a) = frontpic
                game.Data.RegimeObj(i).MessWav(a) = game.EditObj.TempEventWav
                game.Data.RegimeObj(i).MesStyle(a) = game.EditObj.MessageStyle
                game.Data.RegimeObj(i).MesNote(a) = game.EditObj.MessageNote
                game.Data.RegimeObj(i).MesNote2(a) = game.EditObj.MessageNote2
            End If
        End If
        ' Cleared after posting so the sound belongs to this message only. Later messages get ""
        ' unless a new sound is set first.
        game.EditObj.TempEventWav = ""
    End Sub
    Public Sub ExecChangeDip(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'Change relations between regnr1 and regnr2
        Dim i2 As Integer
        Dim i As Integer
        i2 = game.Data.RegimeObj(regnr1).RegimeRel(regnr2)
        ' A relation other than 0 or 1 leaves i at its default 0. Both directions are written so
        ' the pair stays symmetric.
        If i2 = 0 Then i = 1
        If i2 = 1 Then i = 0
        game.Data.RegimeObj(regnr1).RegimeRel(regnr2) = i
        game.Data.RegimeObj(regnr2).RegimeRel(regnr1) = i
    End Sub
    Public Sub ExecSetWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'Sets the game winner
        game.Data.Winner = regnr
    End Sub
    Public Sub ExecAddRegimeMorale(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'Add regime morale
        game.Data.RegimeObj(regnr).BaseMorale = game.Data.RegimeObj(regnr).BaseMorale + mut
        ' Morale has a floor at 0 but no upper cap. Morale 20 with mut -35 ends at 0.
        If game.Data.RegimeObj(regnr).BaseMorale < 0 Then
            game.Data.RegimeObj(regnr).BaseMorale = 0
        End If
    End Sub
End Class
