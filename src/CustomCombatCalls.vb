''' <summary>
''' Sorts, stores and stubs: SortListArray orders ListItem objects by their mRealName field,
''' ignoring case, and gets descending order by swapping the two arguments rather than negating the
''' result. ListItem holds an ID, a name, a file and a separate real name that serves as the sort
''' key, while ToString shows the plain name. CustomCombatCalls is a set of combat hook methods that
''' change nothing: each either returns the value it was given, returns a fixed constant (0, -1,
''' 100, True or an empty string), or does nothing.
''' </summary>
Public Class SortListArray
    Implements System.Collections.IComparer

    ''' <summary>
    ''' A list sorted with the parameterless constructor comes out in ascending order.
    ''' </summary>
    Private _Ascending As Boolean = True
    Public Sub New()
    End Sub
    Public Sub New(ByVal Ascending As Boolean)
        _Ascending = Ascending
    End Sub
    ''' <summary>
    ''' Both arguments are cast with CType, so anything that is not a ListItem makes the sort throw
    ''' an InvalidCastException. For example, "apple" against "Banana" gives a negative result when
    ''' ascending and a positive one when descending.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        If _Ascending = True Then
            Return (New System.Collections.CaseInsensitiveComparer).Compare(CType(x, ListItem).mRealName, CType(y, ListItem).mRealName)
        Else
            Return (New System.Collections.CaseInsensitiveComparer).Compare(CType(y, ListItem).mRealName, CType(x, ListItem).mRealName)
        End If
    End Function

End Class
Public Class ListItem

    Private mID As Integer
    Private mName As String
    Private mFile As String
    ''' <summary>
    ''' This is the field the comparer sorts on, not Name, so two items can show the same text yet
    ''' sort apart.
    ''' </summary>
    Public mRealName As String
    Public Sub New(ID As Integer, Name As String, Optional tFile As String = "", Optional RealName As String = "")
        mID = ID
        mName = Name
        mRealName = RealName
        ' An empty or missing RealName falls back to Name, so New(3, "Tank") sorts as "Tank". In
        ' VB, Nothing = "" is True, so a Nothing RealName also falls back.
        If RealName = "" Then mRealName = mName
        mFile = tFile

    End Sub
    ''' <summary>
    ''' This constructor leaves every field at its default, including a Nothing mRealName, until a
    ''' caller sets them.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal value As Integer)

            mID = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)

            mName = value
        End Set
    End Property
    Public Property File() As String
        Get
            Return mFile
        End Get
        Set(ByVal value As String)

            mFile = value
        End Set
    End Property
    ''' <summary>
    ''' This returns Name rather than mRealName, so the displayed text and the sort key can differ.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class

Public Class CustomCombatCalls
    Sub New()

    End Sub
    ''' <summary>
    ''' Returns a fixed -1 and ignores cc.
    ''' </summary>
    Public Function AlterCombatLastRound(ByRef cc As CombatClass) As Integer
        Return -1
    End Function
    Public Function UnitAirBridgeBonus(game As GameClass, unr As Integer) As Integer
        Return 0
    End Function
    Public Function UnitCombatCall_AvoidPanic(game As GameClass, unr As Integer, ByRef s9 As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns a fixed False whatever the other hooks do.
    ''' </summary>
    Public Function HasCustumCalls() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Returns defval unchanged, so modNr and the other inputs have no effect.
    ''' </summary>
    Public Function IndividualCombatCall_DefValModder(modNr As Integer, ByRef cc As CombatClass, game As GameClass, attnr2 As Integer, defnr As Integer, isCounterAttack As Boolean, defval As Single, s9 As String) As Single

        Return defval
    End Function
    ''' <summary>
    ''' Returns attval unchanged; the inputs are only part of the signature.
    ''' </summary>
    Public Function IndividualCombatCall_AttValModder(modNr As Integer, ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer, isCounterAttack As Boolean, attval As Single, s9 As String) As Single

        Return attval
    End Function
    Public Sub StartCombatRound(ByRef cc As CombatClass, game As GameClass, combatRound As Integer)

    End Sub
    Public Function GetUnitFeatName(game As GameClass, id As Integer) As String
        Return ""
    End Function
    Public Function EntrenchModifier(ByRef cc As CombatClass, indNr As Integer, curX As Integer, curY As Integer, entr As Integer) As Integer
        Return entr
    End Function

    ''' <summary>
    ''' Returns 0 boxed as an Object, so callers must convert it before doing arithmetic.
    ''' </summary>
    Public Function numberOfMods() As Object
        Return 0
    End Function


    Public Function IndividualCombatCall_SmallSizeBGmodifierApplies(ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer) As Boolean
        Return True

    End Function

    Public Sub PersonalCombatRoll(unr As Integer, inr As Integer, randomizedDiff As Integer, wasKilledByString As String)

    End Sub


    Public Sub PreCombatCall(ByRef cc As CombatClass, game As GameClass)

    End Sub
    Public Function GetModName(nr As Integer) As String
        Return ""

    End Function
    Public Sub EndCombatCall(ByRef cc As CombatClass, game As GameClass)

    End Sub

    Public Sub EndBattleCall(ByRef cc As CombatClass, game As GameClass)

    End Sub
    Function AIHelpCombatChanger(ByRef cc As CombatClass, forNr As Integer, againstNr As Integer, tHelpCombat As Integer) As Integer


        Return tHelpCombat
    End Function

    ''' <summary>
    ''' Returns a constant 100 for every pairing.
    ''' </summary>
    Public Function IndividualCombatCall_HasNoEarlyCombatRoundPenalties(ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer, isCounterAttack As Boolean, s9 As String) As Integer

        Return 100

    End Function
    Public Function IndividualCombatCall_ResultModifier(result As Integer, ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer, isCounterAttack As Boolean,
        attval As Single, defval As Single, ByRef s9 As String) As Integer
        Return result
    End Function

    ''' <summary>
    ''' Returns the first non-zero value, checked in the order river, landscape attack, landscape
    ''' defence. For example, with (0, 0, 80) it returns 80, and with all zeros it returns 100. The
    ''' other value is never read.
    ''' </summary>
    Public Function IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer, isCounterAttack As Boolean,
                                                                           ByRef s9 As String, riverHpMod As Integer, landscapeAttMod As Integer, landscapeDefMod As Integer, other As Integer) As Integer


        If riverHpMod <> 0 Then Return riverHpMod

        If landscapeAttMod <> 0 Then Return landscapeAttMod
        If landscapeDefMod <> 0 Then Return landscapeDefMod

        Return 100
    End Function

    Sub UnitLost(ByRef cc As CombatClass, game As GameClass, unr As Integer)

    End Sub
    Public Function IndividualCombatCall_FirstAttackOfRound(ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer, ByRef s9 As String) As Integer
        Return 0
    End Function
    Public Sub DoStructuralDamageCall(ByRef cc As CombatClass, game As GameClass, damPts As Integer)

    End Sub
    ''' <summary>
    ''' Returns xpToBeGiven unchanged; sfnr is ignored.
    ''' </summary>
    Public Function IndividualXPMod(ByRef cc As CombatClass, inr As Integer, xpToBeGiven As Integer, Optional sfnr As Integer = -1) As Integer
        Return xpToBeGiven
    End Function
    ''' <summary>
    ''' Returns morMod unchanged whatever inr and sfnr are.
    ''' </summary>
    Public Function IndividualMORMod(ByRef cc As CombatClass, inr As Integer, morMod As Integer, Optional sfnr As Integer = -1) As Integer
        Return morMod
    End Function
End Class
