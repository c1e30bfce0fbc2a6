' Works out terrain-related combat percentages for a pair of combatants, where 100 means no
' change. The first function picks one incoming river or landscape modifier and then walks the
' feats of the attacker and then the defender. It matches each feat against the behaviour string
' list and, for qualifying rows, moves the modifier upward toward a cap, writing a message into
' s9. The second function reports whether the attacker's model row names a regime that
' GetRegimeByID resolves to a positive slot.
Option Strict Off
Option Explicit On

Imports System.Math
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class CustomCombatCalls
	
	
	
	Function IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, _
	ByVal isCounterAttack As Boolean, ByRef s9 As String, ByVal riverHpMod As Integer, ByVal landscapeAttMod As Integer, _
        ByVal landscapeDefMod As Integer, ByVal riverType As Integer) As Integer

        Dim Bcode, BTRec, UserID, Pdata1, Pdata2, Pdata3, Pdata4, Phase, x, HpMod, Ldata1, Ldata2 As Integer
        Dim featID As Integer
        Dim slotFeat, iSF, slotBehav, iRegime, HistRec As Integer
        Dim FeatName As String
        Dim Trigger As String
        Dim BG As Boolean

        UserID = -1
        featID = -1
        slotBehav = -1
        iSF = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
        HistRec = game.Data.UnitObj(cc.IList(defnr).IUnr).Historical
        iRegime = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(defnr).IUnr).Regime).id
        If HistRec > -1 Then
            UserID = game.Data.HistoricalUnitObj(HistRec).ID
        End If
        ' Only one incoming modifier survives, and a later non-zero argument overrides an earlier
        ' one. With riverHpMod 80 and landscapeDefMod 90, the working value is 90.
        HpMod = 100
        If riverHpMod <> 0 Then HpMod = riverHpMod
        If landscapeAttMod <> 0 Then HpMod = landscapeAttMod
        If landscapeDefMod <> 0 Then HpMod = landscapeDefMod

        ' Pass 1 treats the attacker as the feat owner and the defender as the target; pass 2
        ' swaps the roles. The same HpMod carries across both passes, so both sides' feats stack
        ' on it.
        For x = 1 To 2
            Dim tempFrom, tempTo As Integer
            tempFrom = -1
            tempTo = -1
            If x = 1 Then
                tempFrom = attnr
                tempTo = defnr
            End If
            If x = 2 Then
                tempFrom = defnr
                tempTo = attnr
            End If
            If IsNothing(cc.IList(tempFrom).IunitFeat) = False Then
                Dim ffs As Integer
                For ffs = 0 To cc.IList(tempFrom).IunitFeat.Counter

                    If cc.IList(tempFrom).IunitFeat.Id(ffs) > 0 Then
                        ' A feat counts only while the unit referenced by its Data1, located
                        ' through FindISlot, is neither killed, retreated nor retreating.
                        If cc.IList(cc.FindISlot(cc.IList(tempFrom).IunitFeat.Data1(ffs))).IKilled = 0 _
                            And cc.IList(cc.FindISlot(cc.IList(tempFrom).IunitFeat.Data1(ffs))).IRetreated = 0 _
                            And cc.IList(cc.FindISlot(cc.IList(tempFrom).IunitFeat.Data1(ffs))).IRetreat = 0 Then
                            featID = cc.IList(tempFrom).IunitFeat.Id(ffs)
                            FeatName = game.Data.StringListObj(slotUnitFeats).GetData(0, featID, 2)

                            ' Every behaviour row whose column 1 equals the feat id is examined,
                            ' so several rows can adjust HpMod for one feat.
                            For slotBehav = 0 To game.Data.StringListObj(slotBehaviour).Length
                                Bcode = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 0))
                                BTRec = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 1))
                                If BTRec = featID Then
                                    Phase = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 3))
                                    ' UserID is overwritten here from the row, replacing any value
                                    ' taken from the historical unit, and is then used in the BG
                                    ' tests below.
                                    UserID = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 4))
                                    Pdata1 = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 5))
                                    Pdata2 = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 6))
                                    Pdata3 = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 7))
                                    Trigger = game.Data.StringListObj(slotBehaviour).Data(slotBehav, 0)
                                    Pdata4 = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 8))
                                    Ldata1 = Val(game.Data.StringListObj(slotBehaviour).Data(slotBehav, 9))
                                    BG = False
                                    If cc.CombatType = 1 And Phase = 1 Then BG = True
                                    If cc.CombatType = 3 And UserID = 1 Then BG = True
                                    If UserID = 1 And cc.game.Data.SFTypeObj(cc.IList(tempFrom).ISFType).ArtRange > 0 Then BG = True
                                    ' Whatever the earlier tests set, a row applies only when
                                    ' Pdata1 is 12. Pdata2 of -1 accepts any target unit group;
                                    ' otherwise it must equal the target's UnitGroup.
                                    If Pdata1 <> 12 Then BG = False
                                    If Pdata2 > -1 And Pdata2 <> game.Data.SFTypeObj(cc.IList(tempTo).ISFType).UnitGroup Then BG = False
                                    If BG Then
                                        'bcode 36 = landscape
                                        'bcode 35 = river
                                        If Bcode = 36 And tempFrom = attnr Then
                                            ' Landscape rows act only when the feat owner is the
                                            ' attacker, and Pdata3 of -1 matches any landscape
                                            ' type of the target hex.
                                            If Pdata3 = -1 Or (game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).LandscapeType = Pdata3) Then
                                                Dim currentDmp = HpMod
                                                ' The raise happens only below the cap Ldata1. With
                                                ' HpMod 70, Pdata4 20 and Ldata1 100, the result is
                                                ' 90 and the message reads -30% to -10%. With Pdata4
                                                ' 50 the result is capped at 100, which reads 0%.
                                                If HpMod < Ldata1 Then
                                                    HpMod = HpMod + Pdata4
                                                    If HpMod > Ldata1 Then HpMod = Ldata1
                                                    s9 = FeatName & " changed landscape modifier from " & (currentDmp - 100).ToString & "% to " & (HpMod - 100).ToString & "%."
                                                End If
                                            End If
                                        End If


                                        ' River rows act only when the feat owner is the defender,
                                        ' and they are capped at 100 rather than Ldata1. With
                                        ' HpMod 60 and Pdata4 25, the result is 85, shown as -40%
                                        ' to -15%.
                                        If Bcode = 35 And tempFrom = defnr Then

                                            If Pdata3 = -1 Or (riverType = Pdata3) Then
                                                Dim currentdmp = HpMod
                                                If HpMod < 100 Then
                                                    HpMod = HpMod + Pdata4
                                                    If HpMod > 100 Then HpMod = 100
                                                    ' s9 is overwritten, not appended, so only the last
                                                    ' applied adjustment is reported.
                                                    s9 = FeatName & "  changed river modifier from " & (currentdmp - 100).ToString & "% to " & (HpMod - 100).ToString & "%."
                                                End If
                                            End If
                                        End If

                                    End If
                                End If
                            Next
                        End If
                    End If
                Next ffs
            End If
        Next x

        ' The result stays 100 when no modifier was passed and no feat applied.
        IndividualCombatCall_RiverTypeAndLandscapeTypeModifier = HpMod

    End Function
    Function IndividualCombatCall_SmallSizeBGmodifierApplies(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer) As Boolean

        Dim slot, iSF, UnitId, iRegime As Integer

        slot = cc.IList(attnr).ISFType
        UnitId = game.Data.SFTypeObj(slot).Id
        ' The model list is looked up by the SF type's Id, and the returned text is converted to a
        ' regime id. CInt raises an error if that text is not numeric.
        iRegime = CInt(game.Data.StringListObj(slotModels).GetData(5, UnitId, 2))

        slot = game.HandyFunctionsObj.GetRegimeByID(iRegime)
        ' A slot of zero or below gives False, so regime slot 0 is never counted as a match.
        If slot <= 0 Then Return False

        Return True

    End Function
End Class
