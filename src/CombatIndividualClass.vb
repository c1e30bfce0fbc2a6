''' <summary>
''' One troop in a battle: an entry of CombatClass.IList. Every subformation that takes part gives
''' one entry per troop of its Qty. The figures start as the subformation's own and change round by
''' round; EndBattle writes them back. Round fields (IKilled, IRetreat, IRetreated, ILastHit ...)
''' hold the combat round in which it happened, 0 while it has not happened.
''' </summary>
Public Class CombatIndividualClass
    ' IID is the entry's own index in IList, so FindISlot(IID) finds it again.
    Public IID As Integer
    Public IUnr As Integer
    Public IUlistNr As Integer
    Public ISFNr As Integer
    Public ISFType As Integer
    ' 1 = attacking side, 0 = defending side.
    Public IAttacker As Integer

    Public IRdn As Integer
    Public IMor As Integer
    Public IXp As Integer
    Public IEntrench As Integer
    Public IRdnInitial As Integer
    Public IMorInitial As Integer
    Public IXpInitial As Integer
    Public IEntrenchInitial As Integer
    ' Shield points of types with a depleting hitpoint rule, 0 for all others.
    Public IHp As Integer

    Public IKilled As Integer
    Public ICapitulate As Boolean
    Public IRetreat As Integer
    Public IRetreated As Integer
    ' 1 forced by a hit, 2 out of action points, 3 panicked, 4 orderly retreat of its unit.
    Public IRetreatMode As Integer
    Public iRecruited As Boolean
    Public IBreakTrough As Integer

    Public ILastHit As Integer
    Public ISuccesfullAttack As Integer
    Public ItotalKills As Integer
    Public ItotalHits As Integer
    Public AttackCount As Integer
    Public AttackedCount As Integer
    Public TotalCounterAttackCount As Integer

    ' Share of the ammunition and fuel the troop has, 1 = all it needs.
    Public ILisAmmoMod As Single
    Public ILisFuelMod As Single

    ' Recon points the other side needs on the hex to see this troop, and the round from which it
    ' is seen anyway because it fought.
    Public IcoverPoints As Integer
    Public IvisibleFromRound As Integer

    ' Unit feats carried: Id = feat id, Data1 = IID of the troop the feat depends on.
    Public IunitFeat As SimpleList
    Public IunitFeatStart As Integer
    Public IunitFeatDeadRound As Integer
End Class
