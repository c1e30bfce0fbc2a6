''' <summary>
''' Tallies the outcomes of the current temporary combat's entries into cumulative counters, then
''' walks its units to decide which get a loss report. Each IList entry's SFType is mapped to a unit
''' group, and analyse increments an outcome slot for that group, the same slot in total row 40, and
''' the group's slot 7. Counters are never cleared, so repeated calls keep adding, and game must be
''' set before analyse runs.
''' </summary>
Public Class CombatAnalysis
    ''' <summary>
    ''' Indexed as (attacker value, unit group or 40 for all groups, outcome slot): 0 breakthrough,
    ''' 1 retreated, 4 killed, 5 retreating, 6 otherwise, 7 every entry of the group.
    ''' </summary>
    Public stats(1, 40, 7) As Int32
    ''' <summary>
    ''' Same layout as stats, but keyed by the entry's IUlistNr, which must stay within 0 to 99.
    ''' </summary>
    Public ustats(99, 40, 7) As Int32
    Public game As GameClass
    Sub New(Optional tgame As GameClass = Nothing)
        game = tgame
    End Sub

    Sub analyse(attlog As Boolean, deflog As Boolean)

        Dim attregime As Integer = game.TempCombat.AttackerRegime
        Dim defregime As Integer = game.TempCombat.DefenderRegime
        Dim utype As Integer = 0

        For i = 0 To game.TempCombat.ICounter
            Dim attacker As Int32 = game.TempCombat.IList(i).IAttacker
            utype = game.TempCombat.IList(i).IUlistNr
            Dim SFType As Integer = game.TempCombat.IList(i).ISFType


            Dim isg As Integer = game.Data.SFTypeObj(SFType).UnitGroup
            ' The first matching test wins, so an entry both killed and retreated counts only as
            ' killed; IKilled 0, IRetreated 0, IRetreat 2 lands in slot 5.
            If game.TempCombat.IList(i).IKilled > 0 Then
                stats(attacker, isg, 4) += 1
                stats(attacker, 40, 4) += 1

                stats(attacker, isg, 7) += 1
                ustats(utype, isg, 4) += 1
                ustats(utype, 40, 4) += 1
                ustats(utype, isg, 7) += 1
            ElseIf game.TempCombat.IList(i).IRetreated = 1 Then
                stats(attacker, isg, 1) += 1
                stats(attacker, 40, 1) += 1

                stats(attacker, isg, 7) += 1
                ustats(utype, isg, 1) += 1
                ustats(utype, 40, 1) += 1

                ustats(utype, isg, 7) += 1


            ElseIf game.TempCombat.IList(i).IRetreat > 0 And game.TempCombat.IList(i).IRetreated = 0 Then

                stats(attacker, isg, 5) += 1
                stats(attacker, 40, 5) += 1

                stats(attacker, isg, 7) += 1
                ustats(utype, isg, 5) += 1
                ustats(utype, 40, 5) += 1

                ustats(utype, isg, 7) += 1

            Else

                stats(attacker, isg, 6) += 1
                stats(attacker, 40, 6) += 1

                stats(attacker, isg, 7) += 1
                ustats(utype, isg, 6) += 1
                ustats(utype, 40, 6) += 1

                ustats(utype, isg, 7) += 1

            End If

            ' A breakthrough needs no kill and no retreat of any kind, so it also counts in slot 6
            ' above.
            If game.TempCombat.IList(i).IBreakTrough > 0 And game.TempCombat.IList(i).IRetreated = 0 And game.TempCombat.IList(i).IKilled = 0 And game.TempCombat.IList(i).IRetreat = 0 Then
                stats(attacker, isg, 0) += 1
                stats(attacker, 40, 0) += 1

                stats(attacker, isg, 7) += 1
                ustats(utype, isg, 0) += 1
                ustats(utype, 40, 0) += 1

                ustats(utype, isg, 7) += 1

            End If

        Next


        For i = 0 To game.TempCombat.UCounter
            Dim breaker As Integer = 0

            ' Skipped when that side's log flag is off (Uattacker 0 with deflog, 1 with attlog) or
            ' when BattleEnded is not positive.
            If game.TempCombat.UList(i).Uattacker = 0 And deflog = False Then
                breaker = 1
            End If
            If game.TempCombat.UList(i).Uattacker = 1 And attlog = False Then
                breaker = 1
            End If

            If game.TempCombat.BattleEnded <= 0 Then
                breaker = 1
            End If

            If breaker = 0 Then

                ' Looks up ustats by UList position i and adds its slot 2 total to the killed
                ' total.
                Dim kl As Integer = (ustats(i, 40, 4) + ustats(i, 40, 2))
                Dim tstring As String = "Lost " & Str(kl) & " troops in combat at " & Str(game.TempCombat.CombatTarget.x) & "," & Str(game.TempCombat.CombatTarget.y)

            End If


        Next


    End Sub

End Class
