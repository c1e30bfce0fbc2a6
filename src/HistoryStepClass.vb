Imports System.Runtime.Serialization

''' <summary>
''' One recorded change of a hex in RegimeClass.HistoryStep, replayed by HistoryWindowClass:
''' the new force, SF type, owner, historical unit and depth of hex (X, Y, Map), and for a
''' battle the attack directions and the losses (parallel Loss arrays up to LossCounter).
''' </summary>
<Serializable()> Public Class HistoryStepClass
    Implements ISerializable

    ''' <summary>
    ''' Every field from here to defenderBattleReport is written by GetObjectData and read back by
    ''' the serialization constructor under the same key. A new field must go into both, with a
    ''' matching key, or it is lost when the step is saved and loaded.
    ''' </summary>
    Public StepNr As Integer = 0
    Public Regime As Integer = -1
    ''' <summary>
    ''' X and Y start at -1, which is no valid hex index.
    ''' </summary>
    Public X As Integer = -1
    Public Y As Integer = -1
    Public Map As Integer = 0
    Public Force As Integer = 0
    Public SFType As Integer = -1
    Public Ownership As Integer = -1
    Public His As Integer = -1
    Public Depth As Integer = 0
    Public InfoString As String = ""
    Public AttackOtherType As Integer = -1
    ''' <summary>
    ''' Six entries, indices 0 to 5.
    ''' </summary>
    Public AttackDirection(5) As Integer
    ''' <summary>
    ''' LossCounter starts at -1, so a loop from 0 to LossCounter over the four Loss arrays runs
    ''' zero times when a step has no losses. The arrays begin with the single index 0 and must be
    ''' at least LossCounter + 1 long; with LossCounter 2, each needs indices 0 to 2.
    ''' </summary>
    Public LossCounter As Integer = -1
    Public LossAttacker(0) As Integer
    Public LossDEAD(0) As Integer
    Public LossOK(0) As Integer
    Public LossSFType(0) As Integer
    Public LossRegimeWin As Integer = -1
    Public LossAttReg As Integer = -1
    Public LossDefReg As Integer = -1
    Public defenderBattleReport As BattleReportClass

    Public Sub New()
    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("StepNr", StepNr)
        info.AddValue("Regime", Regime)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("Force", Force)
        info.AddValue("SFType", SFType)
        info.AddValue("Ownership", Ownership)
        info.AddValue("His", His)
        info.AddValue("Depth", Depth)
        info.AddValue("InfoString", InfoString)
        info.AddValue("AttackOtherType", AttackOtherType)
        info.AddValue("AttackDirection", AttackDirection)
        info.AddValue("LossCounter", LossCounter)
        info.AddValue("LossAttacker", LossAttacker)
        info.AddValue("LossDEAD", LossDEAD)
        info.AddValue("LossOK", LossOK)
        info.AddValue("LossSFType", LossSFType)
        info.AddValue("LossRegimeWin", LossRegimeWin)
        info.AddValue("LossAttReg", LossAttReg)
        info.AddValue("LossDefReg", LossDefReg)
        ' defenderBattleReport may be Nothing: AddValue stores the null and the constructor's
        ' DirectCast gives Nothing back.
        info.AddValue("defenderBattleReport", defenderBattleReport)
    End Sub

    ''' <summary>
    ''' Each Get call throws a SerializationException when its key is missing, so data written
    ''' without one of these keys cannot be read here.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        StepNr = info.GetInt32("StepNr")
        Regime = info.GetInt32("Regime")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        Force = info.GetInt32("Force")
        SFType = info.GetInt32("SFType")
        Ownership = info.GetInt32("Ownership")
        His = info.GetInt32("His")
        Depth = info.GetInt32("Depth")
        InfoString = info.GetString("InfoString")
        AttackOtherType = info.GetInt32("AttackOtherType")
        ' The arrays read here replace the declared ones, so after loading their length is the
        ' saved length, not the length declared above.
        AttackDirection = DirectCast(info.GetValue("AttackDirection", GetType(Integer())), Integer())
        LossCounter = info.GetInt32("LossCounter")
        LossAttacker = DirectCast(info.GetValue("LossAttacker", GetType(Integer())), Integer())
        LossDEAD = DirectCast(info.GetValue("LossDEAD", GetType(Integer())), Integer())
        LossOK = DirectCast(info.GetValue("LossOK", GetType(Integer())), Integer())
        LossSFType = DirectCast(info.GetValue("LossSFType", GetType(Integer())), Integer())
        LossRegimeWin = info.GetInt32("LossRegimeWin")
        LossAttReg = info.GetInt32("LossAttReg")
        LossDefReg = info.GetInt32("LossDefReg")
        defenderBattleReport = DirectCast(info.GetValue("defenderBattleReport", GetType(BattleReportClass)), BattleReportClass)
    End Sub
End Class
