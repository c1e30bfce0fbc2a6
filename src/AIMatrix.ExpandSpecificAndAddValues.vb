' Grows regions across the hex grid held in Value by repeated breadth-first waves from seed cells,
' using map 0's regimes, landscape types, recon data or other AIMatrix masks to decide which
' neighbour hexes a wave may enter. The "Expand...Value" methods copy a seed's value into the
' cells they reach. The "ExpandAndAdd" methods write distances instead, adding one, or a landscape
' cost, for each hex crossed. Most methods keep a local grid that records which wave reached each
' cell, so only cells reached in the previous wave spread in the next one; two methods walk a
' growing CoordList instead. All neighbour lookups use the six entries of ai.TempHexNeighbour per
' cell, and four methods rebuild that table through ai.SetTempHexNeighbours when it is smaller
' than map 0.
Partial Public Class AIMatrix

    ''' <summary>
    ''' Spreads every positive value one hex per wave into neighbours holding zero or less, for at
    ''' most MaxSteps waves. A neighbour is entered only if all of these hold: the step doesn't
    ''' cross between sea and land where both landscapes are known; with recon, the neighbour has
    ''' the source's regime; without recon, it is not last known as sea; and it has the same nonzero
    ''' specialMask number as the source. A claimed cell turns positive, so when two sources compete
    ''' in one wave, the one found first in the scan (lower x, then lower y) keeps the cell.
    ''' </summary>
    Public Sub ExpandAllNonZeroValuesForAnyRegime(ByVal MaxSteps As Integer, ByVal specialMask As AIMatrix)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim tokay As Boolean
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ' temptarget starts all zero, so in wave 0 every positive cell is a source. A cell filled
        ' in wave s is stamped s+1 and spreads only in the next wave, which stops a single sweep
        ' from carrying a value more than one hex.
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        ' Starting at -1 makes the first pass wave 0. The loop repeats while a wave filled
        ' something and MaxSteps > steps+1. With MaxSteps 3, waves 0, 1 and 2 run, so a value
        ' travels at most three hexes. A MaxSteps of 1 or less still runs one wave, because the
        ' test follows the body.
        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And temptarget(x, y) = steps Then
                        For i = 0 To 5

                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then

                                    ' Neighbours beyond this matrix's Width or Height are skipped
                                    ' even when they are on the map.
                                    If .x <= Width And .y <= Height Then

                                        ' Only cells at zero or below can be claimed. Once claimed
                                        ' they hold a positive value and are never overwritten by
                                        ' this method.
                                        If Value(.x, .y) < 1 Then

                                            tokay = True

                                            'checke ob nicht weitergeht über unbekanntes gebiet
                                            If (m.HexObj(.x, .y).get_LastLT(DrawMod.TGame.Data.Turn) > -1 Or m.HexObj(.x, .y).MaxRecon > 0) AndAlso (m.HexObj(x, y).get_LastLT(DrawMod.TGame.Data.Turn) > -1 Or m.HexObj(x, y).MaxRecon > 0) Then  ' wenn man noch weiß was da ist
                                                ' This check runs only when both hexes have a known
                                                ' landscape for the turn read from DrawMod.TGame. It
                                                ' then refuses a step between a sea type and a
                                                ' non-sea type. If either side is unknown, the check
                                                ' is skipped.
                                                If DrawMod.TGame.Data.LandscapeTypeObj(m.HexObj(.x, .y).get_LastLT(DrawMod.TGame.Data.Turn)).IsSea <> DrawMod.TGame.Data.LandscapeTypeObj(m.HexObj(x, y).get_LastLT(DrawMod.TGame.Data.Turn)).IsSea Then
                                                    tokay = False
                                                End If
                                            End If
                                            'checke ob nicht weitergeht über unbekanntes gebiet

                                            If m.HexObj(.x, .y).MaxRecon > 0 Then
                                                ' With recon on the target hex, the spread stays
                                                ' within the source hex's regime.
                                                If m.HexObj(x, y).Regime <> m.HexObj(.x, .y).Regime Then tokay = False
                                            Else
                                                ' Without recon, a target whose last known landscape
                                                ' is sea is refused, whatever the source is.
                                                If (m.HexObj(.x, .y).get_LastLT(DrawMod.TGame.Data.Turn) > -1) Then
                                                    If DrawMod.TGame.Data.LandscapeTypeObj(m.HexObj(.x, .y).get_LastLT(DrawMod.TGame.Data.Turn)).IsSea Then tokay = False
                                                End If
                                            End If

                                            ' The mask both limits and splits the area: zero
                                            ' blocks entry, and a value can't pass between
                                            ' different mask numbers. For example, a source in
                                            ' mask 2 can't fill a mask 3 cell.
                                            If specialMask.Value(.x, .y) = 0 Then
                                                tokay = False
                                            ElseIf specialMask.Value(.x, .y) <> specialMask.Value(x, y) Then
                                                tokay = False
                                            End If

                                            If tokay = True Then
                                                maxcounter = maxcounter + 1
                                                ' The neighbour takes the source's value unchanged
                                                ' and is stamped for the next wave.
                                                Value(.x, .y) = Value(x, y)
                                                temptarget(.x, .y) = steps + 1
                                            End If

                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub

    ''' <summary>
    ''' Spreads only cells equal to specificVal, one hex per wave for at most MaxSteps waves. It
    ''' fills cells not yet equal to specificVal whose map hex has a regime above -1 and whose
    ''' targetMaskMat entry, at the same local position, equals targetMaskValue. With mustbeZero
    ''' set, only cells holding 0 are overwritten; otherwise any other value, negatives included, is
    ''' replaced.
    ''' </summary>
    Public Sub ExpandSpecificValueForAnyRegimeWithSpecificMask(ByRef targetMaskMat As AIMatrix, ByVal targetMaskValue As Integer, ByVal specificVal As Integer, ByVal MaxSteps As Integer, Optional ByVal mustbeZero As Boolean = False)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    ' Each filled cell becomes specificVal, so it is a source in the next wave but
                    ' can never be filled again. Each cell therefore changes at most once per
                    ' call.
                    If Value(x, y) = specificVal And temptarget(x, y) = steps Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        If Value(.x, .y) <> specificVal And (mustbeZero = False OrElse Value(.x, .y) = 0) Then
                                            ' Local coordinates are moved into map space: the
                                            ' column goes through ai.GetRealX(.x, Left) and the
                                            ' row adds Top.
                                            If m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Then
                                                If targetMaskMat.Value(.x, .y) = targetMaskValue Then
                                                    maxcounter = maxcounter + 1
                                                    Value(.x, .y) = Value(x, y)
                                                    temptarget(.x, .y) = steps + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub
    ''' <summary>
    ''' Works like ExpandSpecificValueForAnyRegimeWithSpecificMask, but targetMaskMat is read at map
    ''' coordinates rather than this matrix's local ones. The column is shifted by plain addition of
    ''' Left, not through ai.GetRealX, while the regime lookup still uses ai.GetRealX.
    ''' </summary>
    Public Sub ExpandSpecificValueForAnyRegimeWithSpecificMaskThatsBigger(ByRef targetMaskMat As AIMatrix, ByVal targetMaskValue As Integer, ByVal specificVal As Integer, ByVal MaxSteps As Integer, Optional ByVal mustbeZero As Boolean = False)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) = specificVal And temptarget(x, y) = steps Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        If Value(.x, .y) <> specificVal And (mustbeZero = False OrElse Value(.x, .y) = 0) Then
                                            If m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Then
                                                ' For example, with Left 10 and Top 5, the local
                                                ' neighbour (2,3) reads targetMaskMat.Value(12,8).
                                                If targetMaskMat.Value(.x + Left, .y + Top) = targetMaskValue Then
                                                    maxcounter = maxcounter + 1
                                                    Value(.x, .y) = Value(x, y)
                                                    temptarget(.x, .y) = steps + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub


    ''' <summary>
    ''' Floods specificVal with no mask into every reachable cell whose map hex has a regime above
    ''' -1, within MaxSteps waves. Hexes with regime -1 act as walls that the flood can neither
    ''' enter nor cross.
    ''' </summary>
    Public Sub ExpandSpecificValueForAnyRegime(ByVal specificVal As Integer, ByVal MaxSteps As Integer, Optional ByVal mustbeZero As Boolean = False)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) = specificVal And temptarget(x, y) = steps Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        If Value(.x, .y) <> specificVal And (mustbeZero = False OrElse Value(.x, .y) = 0) Then
                                            If m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Then
                                                maxcounter = maxcounter + 1
                                                Value(.x, .y) = Value(x, y)
                                                temptarget(.x, .y) = steps + 1
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub
    ''' <summary>
    ''' Floods specificVal into cells whose matrixMustBeBelow1 entry is below 1, so that matrix's
    ''' positive cells act as walls. Regime -1 hexes are also walls unless evenMinus1Reg is set. Any
    ''' cell value other than specificVal is overwritten.
    ''' </summary>
    Public Sub ExpandSpecificValueForAnyRegimeMasked(ByVal specificVal As Integer, ByVal MaxSteps As Integer, ByVal matrixMustBeBelow1 As AIMatrix, Optional ByVal evenMinus1Reg As Boolean = False)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) = specificVal And temptarget(x, y) = steps Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        If Value(.x, .y) <> specificVal And matrixMustBeBelow1.Value(.x, .y) < 1 Then
                                            ' Or evaluates both sides, so the map hex is still
                                            ' looked up when evenMinus1Reg is True. The shifted
                                            ' position must therefore always be a valid map index.
                                            If evenMinus1Reg = True Or m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Then
                                                maxcounter = maxcounter + 1
                                                Value(.x, .y) = Value(x, y)
                                                temptarget(.x, .y) = steps + 1
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub
    ''' <summary>
    ''' Floods specificVal only between hexes of equal regime above -1, so a seed fills at most the
    ''' connected part of its own regime area within MaxSteps waves.
    ''' </summary>
    Public Sub ExpandSpecificValueForSameRegime(ByVal specificVal As Integer, ByVal MaxSteps As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0

        ' The neighbour table is rebuilt if either of its dimensions is smaller than map 0's width
        ' or height, so every lookup below has an entry.
        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth Or ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then
            ai.SetTempHexNeighbours()
        End If

        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) = specificVal And temptarget(x, y) = steps Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        If Value(.x, .y) <> specificVal Then
                                            ' Both hexes are mapped through ai.GetRealX and Top.
                                            ' Together with the > -1 test below, this equality
                                            ' means a seed standing in a regime -1 hex never
                                            ' spreads at all.
                                            If ai.game.Data.MapObj(0).HexObj(ai.GetRealX(x, Left), y + Top).Regime = ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).Regime Then
                                                If m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Then
                                                    maxcounter = maxcounter + 1
                                                    Value(.x, .y) = Value(x, y)
                                                    temptarget(.x, .y) = steps + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub
    ''' <summary>
    ''' Works like ExpandSpecificValueForSameRegime, but both the source and the target must have
    ''' mask above 0. A seed outside the mask never spreads, and the flood stays inside the positive
    ''' mask cells.
    ''' </summary>
    Public Sub ExpandSpecificValueForSameRegimeWithinMask(ByVal specificVal As Integer, ByVal MaxSteps As Integer, ByRef mask As AIMatrix)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) = specificVal And temptarget(x, y) = steps And mask.Value(x, y) > 0 Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        If Value(.x, .y) <> specificVal And mask.Value(.x, .y) > 0 Then
                                            If ai.game.Data.MapObj(0).HexObj(ai.GetRealX(x, Left), y + Top).Regime = ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).Regime Then
                                                If m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Then
                                                    maxcounter = maxcounter + 1
                                                    Value(.x, .y) = Value(x, y)
                                                    temptarget(.x, .y) = steps + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub
    ''' <summary>
    ''' Works like ExpandSpecificValueForSameRegimeWithinMask, but only cells holding exactly 0 can
    ''' be filled. Cells with any other value, negatives included, keep it and block the flood.
    ''' </summary>
    Public Sub ExpandSpecificValueForSameRegimeWithinMask_OnlyOverZero(ByVal specificVal As Integer, ByVal MaxSteps As Integer, ByRef mask As AIMatrix)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        steps = -1


        Do
            maxcounter = 0
            steps = steps + 1
            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) = specificVal And temptarget(x, y) = steps And mask.Value(x, y) > 0 Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        If Value(.x, .y) = 0 And mask.Value(.x, .y) > 0 Then
                                            If ai.game.Data.MapObj(0).HexObj(ai.GetRealX(x, Left), y + Top).Regime = ai.game.Data.MapObj(0).HexObj(ai.GetRealX(.x, Left), .y + Top).Regime Then
                                                If m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Then
                                                    maxcounter = maxcounter + 1
                                                    Value(.x, .y) = Value(x, y)
                                                    temptarget(.x, .y) = steps + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        Loop While maxcounter > 0 And MaxSteps > steps + 1
    End Sub


    ''' <summary>
    ''' Builds a hop-count field. Each positive cell below MaxValue passes its value plus one to
    ''' same-regime neighbours that are zero or currently larger, unless its own landscape has
    ''' AIBlock. For example, a seed of 1 gives its neighbours 2 and the next ring 3; with MaxValue
    ''' 3, cells at 3 don't spread further.
    ''' </summary>
    Public Sub ExpandAndAddValueForSameRegime(ByVal MaxValue As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0

        ' steps is 0 on entry and temptarget is all zero, so every positive seed spreads in wave 0
        ' whatever its value. For example, seeds of 1 and 5: a neighbour of the 5 gets 6, but if
        ' the 1-front later reaches it with 3, it is lowered, re-stamped and spreads again.
        Do
            maxcounter = 0
            For x = 0 To Width
                For y = 0 To Height
                    If temptarget(x, y) = steps Then
                        If Value(x, y) > 0 And Value(x, y) < MaxValue Then
                            For i = 0 To 5
                                With ai.TempHexNeighbour(x, y, i)
                                    If .onmap = True Then
                                        If .x <= Width And .y <= Height Then
                                            ' The block test is on the source hex, read via
                                            ' ai.map. A hex whose type has AIBlock of 1 or more
                                            ' can be reached but never passes the value on.
                                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 Then
                                                ' Zero counts as unreached. Otherwise only a
                                                ' strictly smaller count replaces the stored one,
                                                ' which is how later waves correct earlier values.
                                                If Value(.x, .y) = 0 Or Value(.x, .y) > Value(x, y) + 1 Then
                                                    ' Only equality is compared here, so two
                                                    ' neighbouring hexes that both have regime -1 also
                                                    ' link.
                                                    If m.HexObj(ai.GetRealX(x, Left), y + Top).Regime = m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime Then
                                                        maxcounter = maxcounter + 1
                                                        temptarget(.x, .y) = steps + 1
                                                        Value(.x, .y) = Value(x, y) + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            Next
                        End If
                    End If
                Next
            Next
            ' steps is counted after each sweep. The loop ends when a wave changes nothing or
            ' steps reaches MaxValue.
            steps = steps + 1
        Loop While maxcounter > 0 And steps < MaxValue
    End Sub
    ''' <summary>
    ''' Builds the same hop-count field with a queue instead of full-grid sweeps. Seeds are positive
    ''' cells whose map 0 hex, read at local x,y, has the regime equal to the current Turn.
    ''' Neighbours are linked when tOwnerMat holds the same value at both cells. No wave count
    ''' bounds the walk; it ends when the queue runs out, and cells at MaxValue or more don't
    ''' spread.
    ''' </summary>
    Public Sub ExpandAndAddValueForSameOwner_FAST(MaxValue As Integer, ByRef tOwnerMat As AIMatrix)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        ' onesearched is appended to while it is being read, so it works as a first-in first-out
        ' queue. The loop runs while i <= counter, so counter is used as the last filled index.
        Dim onesearched As CoordList = New CoordList
        For x = 0 To Width
            For y = 0 To Height
                If ai.game.Data.Turn = m.HexObj(x, y).Regime And Value(x, y) > 0 Then onesearched.AddCoord(x, y, 0)
            Next
        Next
        i = 0
        Do While i <= onesearched.counter
            x = onesearched.coord(i).x
            y = onesearched.coord(i).y

            ' Conditions are rechecked when an entry is taken, using the cell's current value.
            ' Neighbours of any regime can be filled and queued, but only cells of the current
            ' Turn's regime spread further.
            If ai.game.Data.Turn = m.HexObj(x, y).Regime And Value(x, y) > 0 And Value(x, y) < MaxValue Then

                For pc = 0 To 5
                    With ai.TempHexNeighbour(x, y, pc)
                        If .onmap = True Then

                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 Then
                                If Value(.x, .y) = 0 Or Value(.x, .y) > Value(x, y) + 1 Then
                                    ' For example, tOwnerMat values 4 and 4 link, while 4 and 7
                                    ' block.
                                    If tOwnerMat.Value(x, y) = tOwnerMat.Value(.x, .y) Then
                                        ' A cell that is lowered again later is queued once more,
                                        ' so the list can hold the same cell several times. Each
                                        ' entry spreads the latest value.
                                        onesearched.AddCoord(.x, .y, 0)
                                        Value(.x, .y) = Value(x, y) + 1
                                    End If
                                End If
                            End If
                        End If
                    End With
                Next
            End If
            i += 1
        Loop
        onesearched = Nothing
    End Sub
    ''' <summary>
    ''' Hop-count field built in waves like ExpandAndAddValueForSameRegime, but linking cells by
    ''' equal tOwnerMat values instead of regimes, with no regime test at all.
    ''' </summary>
    Public Sub ExpandAndAddValueForSameOwner(MaxValue As Integer, ByRef tOwnerMat As AIMatrix)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0

        ' Rebuilds the neighbour table when it is smaller than map 0, as in
        ' ExpandSpecificValueForSameRegime.
        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth Or ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then
            ai.SetTempHexNeighbours()
        End If

        Do
            maxcounter = 0
            For x = 0 To Width
                For y = 0 To Height
                    If temptarget(x, y) = steps Then
                        If Value(x, y) > 0 And Value(x, y) < MaxValue Then
                            For i = 0 To 5

                                With ai.TempHexNeighbour(x, y, i)
                                    If .onmap = True Then

                                        If .x <= Width And .y <= Height Then

                                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 Then
                                                If Value(.x, .y) = 0 Or Value(.x, .y) > Value(x, y) + 1 Then
                                                    If tOwnerMat.Value(x, y) = tOwnerMat.Value(.x, .y) Then
                                                        maxcounter = maxcounter + 1
                                                        temptarget(.x, .y) = steps + 1
                                                        Value(.x, .y) = Value(x, y) + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            Next
                        End If
                    End If
                Next
            Next
            steps = steps + 1
        Loop While maxcounter > 0 And steps < MaxValue
    End Sub
    ''' <summary>
    ''' Works like ExpandAndAddValueForSameOwner, but also stops after maxSteps waves. For example,
    ''' with MaxValue 10 and maxSteps 2, waves 0 and 1 run and then the loop exits, so a seed of 1
    ''' gives values of 3 at most.
    ''' </summary>
    Public Sub ExpandAndAddValueForSameOwner2(MaxValue As Integer, ByRef tOwnerMat As AIMatrix, maxSteps As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0


        Do
            maxcounter = 0
            For x = 0 To Width
                For y = 0 To Height
                    If temptarget(x, y) = steps Then
                        If Value(x, y) > 0 And Value(x, y) < MaxValue Then
                            For i = 0 To 5

                                If ai.TempHexNeighbour(x, y, i).onmap = True Then

                                    If ai.TempHexNeighbour(x, y, i).x <= Width And ai.TempHexNeighbour(x, y, i).y <= Height Then

                                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 Then
                                            If Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = 0 Or Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) > Value(x, y) + 1 Then
                                                If tOwnerMat.Value(x, y) = tOwnerMat.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) Then
                                                    maxcounter = maxcounter + 1
                                                    temptarget(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = steps + 1
                                                    Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = Value(x, y) + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
            steps = steps + 1
            ' The cap is tested after steps is increased, so a maxSteps of 1 or less still lets
            ' one wave run.
            If steps >= maxSteps Then
                steps = 9999999
                Exit Do
            End If
        Loop While maxcounter > 0 And steps < MaxValue
    End Sub

    ''' <summary>
    ''' Sets every cell to the LTSL weight of its map 0 hex's landscape type times multiplier, or 0
    ''' when that type is not in the list. For example, a weight of 3 with multiplier 10 gives 30.
    ''' Hexes are read at the local x,y with no Left or Top shift.
    ''' </summary>
    Public Sub SetLandscapeValues(ByRef LTSL As SimpleList, multiplier As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        ' LT maps each landscape type number to its index in LTSL, with -1 when FindNr finds
        ' nothing. This way the list is searched once per type rather than once per cell.
        Dim LT(ai.game.Data.LandscapeTypeCounter + 2) As Integer

        For pc = 0 To ai.game.Data.LandscapeTypeCounter
            LT(pc) = LTSL.FindNr(pc, -1, -1, -1, -1, -1)
        Next

        For x = 0 To Width
            For y = 0 To Height
                pc = ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType
                i = LT(pc)

                If i > -1 Then
                    Value(x, y) = LTSL.Weight(i) * multiplier
                Else
                    Value(x, y) = 0
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a weighted distance field within the current Turn's regime, using a queue. Each hop
    ''' costs the LTSL weight of the target hex's landscape type, or 9999 if the type is missing
    ''' from the list. The cost drops to 1 when the source hex has a road in that direction. Source
    ''' hexes with AIBlock don't spread.
    ''' </summary>
    Public Sub ExpandAndAddValueForLandscapeTypeAndSameRegime(ByRef LTSL As SimpleList, MaxValue As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim plt As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        ' Here LT holds the hop cost itself, not a list index.
        Dim LT(ai.game.Data.LandscapeTypeCounter) As Integer
        For i = 0 To ai.game.Data.LandscapeTypeCounter
            pc = LTSL.FindNr(i, -1, -1, -1, -1, -1)
            If pc > -1 Then
                LT(i) = LTSL.Weight(pc)
            Else
                LT(i) = 9999
            End If
        Next

        Dim onesearched As CoordList = New CoordList
        Dim z = 0
        For x = 0 To Width
            For y = 0 To Height
                ' Only positive cells whose map 0 hex belongs to the current Turn's regime are
                ' queued as seeds.
                If ai.game.Data.Turn = m.HexObj(x, y).Regime And Value(x, y) > 0 Then onesearched.AddCoord(x, y, 0)
            Next
        Next
        z = 0
        Do While z <= onesearched.counter
            x = onesearched.coord(z).x
            y = onesearched.coord(z).y

            ' Hop costs differ, so a cell can first be reached by an expensive route and later
            ' lowered by a cheaper one. It is then queued again and spreads the lower value.
            If ai.game.Data.Turn = m.HexObj(x, y).Regime And Value(x, y) > 0 And Value(x, y) < MaxValue Then

                For i = 0 To 5
                    With ai.TempHexNeighbour(x, y, i)
                        If .onmap = True Then

                            If .x <= Width And .y <= Height Then

                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 Then
                                    plt = ai.game.Data.MapObj(0).HexObj(.x, .y).LandscapeType
                                    pc = LT(plt)
                                    ' RoadType is indexed by the same direction i used for the
                                    ' neighbour, on the source hex. Any road there makes the hop
                                    ' cost 1, whatever the landscape.
                                    If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(i) > -1 Then
                                        pc = 1
                                    End If

                                    ' For example, a source of 3 and a target weight of 4 gives 7,
                                    ' or 4 over a road. If the target already holds 5, the road
                                    ' route replaces it but the 7 does not.
                                    If Value(.x, .y) = 0 Or Value(.x, .y) > Value(x, y) + pc Then
                                        ' Unlike the owner-matrix queue method, the target must
                                        ' itself belong to the current Turn's regime, read through
                                        ' ai.GetRealX and Top.
                                        If ai.game.Data.Turn = m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime Then
                                            onesearched.AddCoord(.x, .y, 0)
                                            Value(.x, .y) = Value(x, y) + pc
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End With
                Next
            End If
            z += 1
        Loop

        onesearched = Nothing
    End Sub
    ''' <summary>
    ''' Builds a hop-count field from every positive cell, for at most MaxValue waves. It handles
    ''' only the current frontier, kept in packed integer lists, instead of scanning the whole grid.
    ''' It enters hexes with a regime above -1, or any hex when alsoMinus1Regime is set. Sources
    ''' with AIBlock, or with sea while blockSea is set, don't spread.
    ''' </summary>
    Public Sub ExpandAndAddValueForAnyRegime(MaxValue As Integer, Optional blockSea As Boolean = False, Optional dat3 As Integer = 9999, Optional alsoMinus1Regime As Boolean = False)
        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth OrElse ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then ai.SetTempHexNeighbours()
        ' A MaxValue of 0 or below returns with Value unchanged.
        If MaxValue <= 0 Then Exit Sub

        Dim m As MapClass = ai.game.Data.MapObj(0)

        ' ---------------- precompute real X lookup ----------------
        Dim h(Width) As Integer
        ' h caches the map column for each local column, so ai.GetRealX is called once per column
        ' rather than once per lookup.
        For x = 0 To Width
            h(x) = ai.GetRealX(x, Left)
        Next

        ' Cells are packed as x*Xval+y. For example, with Height 9, Xval is 10, so (3,7) becomes
        ' 37, and 37 \ 10 = 3 with 37 Mod 10 = 7.
        Dim Xval As Integer = Height + 1
        ' gut is the last index for one slot per cell. A cell enters nextlist at most once per
        ' wave, so the lists can never overflow.
        Dim gut As Integer = (Width + 1) * (Height + 1) - 1
        ' back holds the wave in which a cell was last lowered. It starts all zero, so every seed
        ' passes the wave-0 test.
        Dim back(Width, Height) As Integer
        Dim frontlist(gut) As Integer
        Dim nextlist(gut) As Integer
        Dim counterfront As Integer = 0
        Dim counternext As Integer = 0

        ' init frontlist
        For i = 0 To Width
            For y = 0 To Height
                ' Seeds are listed in column-then-row order, which is already sorted ascending.
                If Value(i, y) > 0 Then
                    frontlist(counterfront) = i * Xval + y
                    counterfront += 1
                End If
            Next
        Next

        Dim RegListAvail(,) As Boolean
        Dim step_ As Integer = 0

        Do While counterfront > 0 AndAlso step_ < MaxValue

            ' RegListAvail is reset each wave, so a cell lowered in a later wave can be queued
            ' again.
            RegListAvail = New Boolean(Width, Height) {}
            counternext = 0

            For j = 0 To counterfront - 1
                Dim coord As Integer = frontlist(j)
                Dim cx As Integer = coord \ Xval
                Dim cy As Integer = coord Mod Xval

                ' A cell lowered again during this wave now has back = step_+1. It is skipped here
                ' and spreads its new value in the next wave.
                If back(cx, cy) <> step_ OrElse Value(cx, cy) <= 0 Then Continue For

                ' --- Rule 1: block sea ---
                Dim ltype As Integer = m.HexObj(h(cx), cy + Top).LandscapeType
                ' Both source tests read the landscape of the source hex, so a blocked or sea hex
                ' can be reached but doesn't pass the value on.
                If ai.game.Data.LandscapeTypeObj(ltype).AIBlock >= 1 Then Continue For
                If blockSea AndAlso ai.game.Data.LandscapeTypeObj(ltype).IsSea Then Continue For

                ' --- Rule 2: expand ---
                Dim newval = Value(cx, cy) + 1

                For dx = 0 To 5
                    With ai.TempHexNeighbour(cx, cy, dx)
                        If .onmap = True Then
                            Dim xx = .x, yy = .y
                            ' The neighbour is kept only inside this matrix, with both lower and
                            ' upper bounds checked.
                            If xx >= 0 AndAlso yy >= 0 AndAlso xx <= Width AndAlso yy <= Height Then

                                ' Zero counts as unreached. Otherwise only a strictly smaller hop
                                ' count replaces the stored value.
                                If (Value(xx, yy) = 0 OrElse Value(xx, yy) > newval) Then

                                    ' OrElse reads the regime first, so the map hex is always
                                    ' looked up.
                                    If m.HexObj(h(xx), yy + Top).Regime > -1 OrElse alsoMinus1Regime Then
                                        Value(xx, yy) = newval
                                        back(xx, yy) = step_ + 1
                                        ' This flag keeps a cell lowered by several sources in one
                                        ' wave from being listed twice.
                                        If RegListAvail(xx, yy) = False Then
                                            RegListAvail(xx, yy) = True
                                            nextlist(counternext) = xx * Xval + yy
                                            counternext += 1
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End With
                Next
            Next

            step_ += 1

            If counternext <= 0 Then Exit Do ' no more loops

            ' Sorting the used part of the list makes the next wave visit cells in column-then-row
            ' order, the same order a full-grid scan uses.
            Array.Sort(nextlist, 0, counternext)

            ' The two lists swap roles, so no array is allocated between waves.
            Dim temploopvar = frontlist
            frontlist = nextlist
            nextlist = temploopvar
            counterfront = counternext

        Loop
    End Sub



    ''' <summary>
    ''' Builds the same hop-count field by sweeping the whole grid each wave. Positive cells stamped
    ''' with the current wave pass their value plus one to neighbours that are zero or larger.
    ''' Sources with AIBlock, or with sea while blockSea is set, don't spread. Targets need a regime
    ''' above -1 unless alsoMinus1Regime is set. It stops when a wave changes nothing or after
    ''' MaxValue waves, and runs one sweep even when MaxValue is 0 or below.
    ''' </summary>
    Public Sub ExpandAndAddValueForAnyRegime_Backup20sep2026(MaxValue As Integer, Optional blockSea As Boolean = False, Optional dat3 As Integer = 9999, Optional alsoMinus1Regime As Boolean = False)
        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth Or ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then
            ai.SetTempHexNeighbours()
        End If

        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim pc As Integer
        Dim m As MapClass
        m = ai.game.Data.MapObj(0)
        Dim steps As Integer
        Dim temptarget(,) As Integer
        ReDim temptarget(Width, Height)
        Dim maxcounter As Integer = 0

        Do
            maxcounter = 0
            For x = 0 To Width
                For y = 0 To Height
                    If temptarget(x, y) = steps And Value(x, y) > 0 Then
                        For i = 0 To 5
                            With ai.TempHexNeighbour(x, y, i)
                                If .onmap = True Then
                                    If .x <= Width And .y <= Height Then
                                        ' Both parts test the source hex through ai.map. And
                                        ' evaluates both sides, so the sea flag is read even when
                                        ' blockSea is False.
                                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 And (blockSea = False OrElse ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).IsSea = False) Then
                                            If Value(.x, .y) = 0 Or Value(.x, .y) > Value(x, y) + 1 Then
                                                ' Or evaluates the regime lookup even when
                                                ' alsoMinus1Regime is True.
                                                If m.HexObj(ai.GetRealX(.x, Left), .y + Top).Regime > -1 Or alsoMinus1Regime Then
                                                    maxcounter = maxcounter + 1
                                                    Value(.x, .y) = Value(x, y) + 1
                                                    temptarget(.x, .y) = steps + 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            Next
            ' steps starts at 0 and is counted after each sweep, so with MaxValue 3 at most three
            ' waves run and a seed of 1 gives values of 4 at most.
            steps = steps + 1
        Loop While maxcounter > 0 And steps < MaxValue
    End Sub
End Class
