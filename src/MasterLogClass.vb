Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The PBEM logbook kept beside the program (masterlog.mlc): one entry per turn opened, keyed by
''' game id, round and regime, with the random code the regime got; LastSave is the time stamp of
''' the log folder when it was last written.
''' </summary>
<Serializable()> Public Class MasterLogClass
    Implements ISerializable

    ''' <summary>
    ''' Index of the last entry, not a count: -1 means empty, while the arrays still keep one slot.
    ''' </summary>
    Public EntryCounter As Integer
    ''' <summary>
    ''' Four parallel arrays hold entry i as GameID(i), Round(i), Regime(i) and Code(i); SetEntry
    ''' resizes all four together, so they stay the same length.
    ''' </summary>
    Public GameID() As Integer = New Integer(0) {}
    Public Round() As Integer = New Integer(0) {}
    Public Regime() As Integer = New Integer(0) {}
    Public Code() As Integer = New Integer(0) {}
    Public LastSave As Date

    Public Sub New()
        ' Starting at -1 lets the first SetEntry write slot 0, which the arrays already have.
        EntryCounter = -1
    End Sub

    Public Sub SetEntry(ByVal tgameid As Integer, ByVal tround As Integer, ByVal tregime As Integer, ByVal tcode As Integer)
        ' SetEntry always appends and never looks for an existing entry with the same key, so
        ' three calls for one game, round and regime leave three entries, and ReturnQty then gives
        ' 3.
        EntryCounter += 1
        ReDim Preserve GameID(EntryCounter)
        ReDim Preserve Round(EntryCounter)
        ReDim Preserve Regime(EntryCounter)
        ReDim Preserve Code(EntryCounter)
        GameID(EntryCounter) = tgameid
        Round(EntryCounter) = tround
        Regime(EntryCounter) = tregime
        Code(EntryCounter) = tcode
    End Sub

    ''' <summary>How many entries the log has for that game, round and regime (and code, when given).</summary>
    Public Function ReturnQty(ByVal tgameid As Integer, ByVal tround As Integer, ByVal tregime As Integer, Optional ByVal tcode As Integer = -1) As Integer
        Dim n As Integer
        For i As Integer = 0 To EntryCounter
            ' A tcode of -1 matches any code. For example, with entries (5,2,1,77) and (5,2,1,90),
            ' ReturnQty(5,2,1) gives 2 and ReturnQty(5,2,1,90) gives 1.
            If GameID(i) = tgameid And Round(i) = tround And Regime(i) = tregime And (tcode = -1 Or Code(i) = tcode) Then n += 1
        Next
        Return n
    End Function

    Public Sub serialize(ByVal fileloc As String)
        ' FileMode.Create makes the file or empties an existing one before the whole log is
        ' written; Using closes the stream even when Serialize throws.
        Using fs As New FileStream(fileloc, FileMode.Create, FileAccess.Write)
            Dim bf As New BinaryFormatter
            bf.Serialize(fs, Me)
        End Using
    End Sub

    Public Shared Function deserialize(ByVal fileloc As String) As MasterLogClass
        ' FileMode.Open throws when the file does not exist, and the DirectCast throws when the
        ' stream holds another type.
        Using fs As New FileStream(fileloc, FileMode.Open, FileAccess.Read)
            Dim bf As New BinaryFormatter
            Return DirectCast(bf.Deserialize(fs), MasterLogClass)
        End Using
    End Function

#Region "Serialization"
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("EntryCounter", EntryCounter)
        info.AddValue("GameID", GameID)
        info.AddValue("Round", Round)
        info.AddValue("Regime", Regime)
        info.AddValue("Code", Code)
        info.AddValue("LastSave", LastSave)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        EntryCounter = info.GetInt32("EntryCounter")
        GameID = DirectCast(info.GetValue("GameID", GetType(Integer())), Integer())
        Round = DirectCast(info.GetValue("Round", GetType(Integer())), Integer())
        Regime = DirectCast(info.GetValue("Regime", GetType(Integer())), Integer())
        Code = DirectCast(info.GetValue("Code", GetType(Integer())), Integer())
        LastSave = info.GetDateTime("LastSave")
    End Sub

#End Region
End Class
