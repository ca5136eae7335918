Imports System.Runtime.Serialization

''' <summary>One recorded change of a hex in a regime's turn history, replayed by HistoryWindowClass.</summary>
<Serializable()> Public Class HistoryStepClass
    Implements ISerializable

    Public StepNr As Integer
    Public Regime As Integer
    Public Map As Integer
    Public X As Integer
    Public Y As Integer
    Public Force As Integer
    Public SFType As Integer
    Public Ownership As Integer
    Public His As Integer
    Public Depth As Integer
    Public InfoString As String
    Public AttackOtherType As Integer
    ''' <summary>
    ''' AttackDirection holds six entries, indexes 0 to 5, all 0 on a new step.
    ''' </summary>
    Public AttackDirection(5) As Integer
    Public LossAttReg As Integer
    Public LossDefReg As Integer
    Public LossRegimeWin As Integer
    ''' <summary>
    ''' LossCounter starts at -1 and each of the four Loss arrays starts one slot long, so the
    ''' arrays exist even while LossCounter is -1.
    ''' </summary>
    Public LossCounter As Integer
    Public LossAttacker() As Integer = New Integer(0) {}
    Public LossDEAD() As Integer = New Integer(0) {}
    Public LossOK() As Integer = New Integer(0) {}
    Public LossSFType() As Integer = New Integer(0) {}

    ''' <summary>
    ''' AttackOtherType, LossAttReg, LossDefReg and LossRegimeWin start at -1 instead of the default
    ''' 0, while the position, regime and force fields stay 0; InfoString starts empty so that it
    ''' serializes as a string.
    ''' </summary>
    Public Sub New()
        InfoString = ""
        AttackOtherType = -1
        LossAttReg = -1
        LossDefReg = -1
        LossRegimeWin = -1
        LossCounter = -1
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Each field is written under a key equal to its name; the protected constructor reads exactly
    ''' these keys, so the two lists must change together.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("StepNr", StepNr)
        info.AddValue("Regime", Regime)
        info.AddValue("Map", Map)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Force", Force)
        info.AddValue("SFType", SFType)
        info.AddValue("Ownership", Ownership)
        info.AddValue("His", His)
        info.AddValue("Depth", Depth)
        info.AddValue("InfoString", InfoString)
        info.AddValue("AttackOtherType", AttackOtherType)
        info.AddValue("AttackDirection", AttackDirection)
        info.AddValue("LossAttReg", LossAttReg)
        info.AddValue("LossDefReg", LossDefReg)
        info.AddValue("LossRegimeWin", LossRegimeWin)
        info.AddValue("LossCounter", LossCounter)
        info.AddValue("LossAttacker", LossAttacker)
        info.AddValue("LossDEAD", LossDEAD)
        info.AddValue("LossOK", LossOK)
        info.AddValue("LossSFType", LossSFType)
    End Sub

    ''' <summary>
    ''' The formatter uses this constructor to deserialize: a missing key makes SerializationInfo
    ''' throw, and the arrays are taken whole from the stream, so their lengths follow the saved
    ''' data.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        StepNr = info.GetInt32("StepNr")
        Regime = info.GetInt32("Regime")
        Map = info.GetInt32("Map")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Force = info.GetInt32("Force")
        SFType = info.GetInt32("SFType")
        Ownership = info.GetInt32("Ownership")
        His = info.GetInt32("His")
        Depth = info.GetInt32("Depth")
        InfoString = info.GetString("InfoString")
        AttackOtherType = info.GetInt32("AttackOtherType")
        ' AttackDirection is replaced by the saved array rather than copied into the six-slot one.
        AttackDirection = DirectCast(info.GetValue("AttackDirection", GetType(Integer())), Integer())
        LossAttReg = info.GetInt32("LossAttReg")
        LossDefReg = info.GetInt32("LossDefReg")
        LossRegimeWin = info.GetInt32("LossRegimeWin")
        LossCounter = info.GetInt32("LossCounter")
        LossAttacker = DirectCast(info.GetValue("LossAttacker", GetType(Integer())), Integer())
        LossDEAD = DirectCast(info.GetValue("LossDEAD", GetType(Integer())), Integer())
        LossOK = DirectCast(info.GetValue("LossOK", GetType(Integer())), Integer())
        LossSFType = DirectCast(info.GetValue("LossSFType", GetType(Integer())), Integer())
    End Sub

#End Region
End Class
