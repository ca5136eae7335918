' AITheater holds one front's AI working state over a rectangular map window (Left, Top, Width,
' Height): a large set of AIMatrix grids, per-unit move-cost and move-from tables, enemy move
' data, a move list and a Score. The constructor picks a starting Score from the front's stance
' and unit count ratio. One of the Initialize routines then sizes the window, builds Owner, the
' retreat backup and usually FrontArea and enemyDistance, runs SetMoveCost, and saves origOwner
' and origEnemyDistance as a baseline. Clone makes a trial copy that shares most matrices and
' arrays by reference, copies only the move list, EnemyPressure and the orig matrices, and
' rebuilds Owner, enemyDistance and allTroops from those baselines.
Partial Public Class AITheater
    Public ai As DC2AIClass ' pointer
    Public map As MapClass
    Public front As AIFront ' pointer
    Public frontList As AIFrontList ' pointer

    Public FrontArea As AIMatrix
    Public origFrontArea As AIMatrix
    Public enemySupplyOwnFront As AIMatrix
    Public Owner As AIMatrix

    ''' <summary>
    ''' The orig matrices are the baseline that Clone deep-copies; a clone's Owner, enemyDistance
    ''' and allTroops start from them, not from the working matrices of the source theater.
    ''' </summary>
    Public origAllTroops As AIMatrix
    Public origOwner As AIMatrix
    Public troopsMove As AIMatrix
    Public origEnemyDistance As AIMatrix


    Public enemyDistance As AIMatrix
    Public FriendlySupply As AIMatrix
    Public friendlySupplyIdeal As AIMatrix
    Public enemyPressureFull As AIMatrix
    Public enemySupply As AIMatrix
    Public enemySupplyIdeal As AIMatrix
    Public FriendlyBottleneckIdeal As AIMatrix


    Public FriendlyBottleneck As AIMatrix
    Public ForceRatio As AIMatrix
    Public troopsstrength As AIMatrix
    Public Advance As AIMatrix
    Public EnemyPressure As AIMatrix
    Public TroopsReach As AIMatrix
    Public ShortenFront As AIMatrix
    Public FrontAreaForAttack As AIMatrix
    Public frontAreaForExtraDefend As AIMatrix
    Public vpMatrix As AIMatrix
    Public FriendlySupplyAfterEnemyMove As AIMatrix
    Public EnemyBottleneck As AIMatrix
    Public EnemyBottleneckOwnFrontOnly As AIMatrix
    Public FriendlyBottleneckIdealOwnFrontOnly As AIMatrix
    Public allTroops As AIMatrix
    Public newOwner As AIMatrix
    Public origAdvance As AIMatrix
    Public schwerpunktMatrix As AIMatrix
    Public spreadMatrixFriendly As AIMatrix
    Public spreadMatrixFriendlyFull As AIMatrix
    Public spreadMatrixEnemy As AIMatrix
    Public spreadMatrixEnemyFull As AIMatrix
    Public retreatBackup As AIMatrix
    ''' <summary>
    ''' The second dimension is always 0 to 5 here: Clone sizes it that way and copies all six slots
    ''' for each first index. MoveFromAttack has the same shape.
    ''' </summary>
    Public MoveCostAttack(,) As AIMatrix
    Public MoveTempLos() As AIMatrix
    Public MoveCostArtAttack(,) As AIMatrix
    Public MoveFromAttack(,) As AICoordinateMatrix
    Public MoveFromArtAttack(,) As AICoordinateMatrix
    Public MoveCostMove() As AIMatrix
    Public MoveCostArtMove() As AIMatrix
    Public MoveCostOrgMove() As AIMatrix
    Public MoveFromMove() As AICoordinateMatrix
    Public MoveFromArtMove() As AICoordinateMatrix
    Public MoveFromOrgMove() As AICoordinateMatrix
    ''' <summary>
    ''' Clone sizes directInterceptFire, MoveTempLos and MoveFromMove from MoveCostMove's upper
    ''' bound and reads all four in one loop. Each of them must be at least as long as MoveCostMove.
    ''' </summary>
    Public directInterceptFire() As Integer
    Public EnemyMoveCost() As AIMatrix
    Public EnemyUnitId() As Integer
    ''' <summary>
    ''' -1 means no enemy units are recorded. Otherwise it is the upper index of EnemyUnitId and
    ''' EnemyMoveCost, and Clone copies those arrays only when it is above -1.
    ''' </summary>
    Public EnemyUnitCounter As Integer = -1
    Public EnemyMoveLimit As AIMatrix
    Public BaseEnemyMoveLimit As AIMatrix
    ''' <summary>
    ''' Six slots, 0 to 5, which Clone copies one by one by reference.
    ''' </summary>
    Public enemyMoveFrom(5) As AIMatrix
    Public riverLineSegment As AIMatrix
    Public riverLineSegmentForce As Integer
    Public enemyUnitsInFrontArea As Integer

    Public MoveList As AIMoveList

    ''' <summary>
    ''' The constructor sets this from the front's stance and ratio. A clone always returns with
    ''' Score 0.
    ''' </summary>
    Public Score As Integer

    ''' <summary>
    ''' Clone copies these init values to the copy. The private final fields below are not copied.
    ''' </summary>
    Public initEncRatio3 As Single
    Public initEncRatio1 As Single
    Public initEncRatio2 As Single
    Public initEncRatio4 As Single
    Public initEncRatio5 As Single
    Public initEncRatio6 As Single
    Public initEncRatio7 As Single
    Public initEncRatio8 As Single
    Public InitTotalTroops As Integer
    Public initFrontTroops As Integer
    Public InitHexes As Integer
    Public initHexesTot As Integer
    Public initOrigEnemyUnits As Integer
    Private finalHexes As Integer
    Private finalHexesTot As Integer
    Private finalEncRatio1 As Single
    Private finalEncRatio3 As Single
    Private finalEncRatio2 As Single
    Private finalEncRatio4 As Single
    Private finalEncRatio5 As Single
    Private finalEncRatio6 As Single
    Private finalOrigEnemyUnits As Integer
    Public currentVP As Integer
    Public triedX As Integer
    Public triedY As Integer
    ''' <summary>
    ''' Every matrix in this class is built on this window, as New AIMatrix(ai, Width, Height, Top,
    ''' Left). InitializeRetreatBackup loops x from 0 to Width and y from 0 to Height inclusive.
    ''' </summary>
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
    Public Width As Integer
    Public Height As Integer
    Public LowestRetreatModifierAllowed As Integer

#Region "INITIALIZATION"
    ''' <summary>
    ''' Lower unit count ratios give higher scores, through strict greater-than tiers. Both branches
    ''' end in an Else, so the default of 125 is always overwritten.
    ''' </summary>
    Public Sub New(ByVal tai As DC2AIClass, ByVal tfront As AIFront, ByVal tfrontList As AIFrontList)
        ai = tai
        ' The theater always works on the first map object.
        map = ai.game.Data.MapObj(0)
        MoveList = New AIMoveList
        front = tfront
        frontList = tfrontList
        Score = 125

        ' With stance 2 the scores run from 20 to 200. For example, a ratio of 1.2 passes the ">
        ' 1" test and gives 100, while a ratio of exactly 1 fails it and gives 120 from the next
        ' tier.
        If front.Stance = 2 Then
            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 50
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 75
            ElseIf front.UnitCountRatio > 1 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 120
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 130
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 140
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 160
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 180
            Else
                Score = 200
            End If


        Else

            ' Other stances use a flatter table from 20 to 160. A ratio of 1.2 gives 80 here, and
            ' a ratio of 0.05 falls through to 160.
            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 40
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 70
            ElseIf front.UnitCountRatio > 1 Then
                Score = 80
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 120
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 130
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 140
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 150
            Else
                Score = 160
            End If

        End If
    End Sub
    ''' <summary>
    ''' The copy keeps the same ai, front and frontList. Matrices marked NO CLONE NEEDED are shared
    ''' by reference, so in-place changes to them show in both theaters; only the move list,
    ''' EnemyPressure and the orig matrices are duplicated.
    ''' </summary>
    Public Function Clone() As AITheater
        Dim copyTheater As New AITheater(ai, front, frontList)
        ' The move list is duplicated, so moves added to the copy do not reach the source theater.
        copyTheater.MoveList = MoveList.Clone
        copyTheater.Advance = Advance 'NO CLONE NEEDED
        copyTheater.origAdvance = origAdvance 'NO CLONE NEEDED
        copyTheater.TroopsReach = TroopsReach 'NO CLONE NEEDED
        copyTheater.schwerpunktMatrix = schwerpunktMatrix 'NO CLONE NEEDED
        copyTheater.retreatBackup = retreatBackup  'NO CLONE NEEDED
        copyTheater.riverLineSegmentForce = riverLineSegmentForce 'NO CLONE NEEDED
        copyTheater.riverLineSegment = riverLineSegment 'NO CLONE NEEDED
        copyTheater.FrontArea = FrontArea 'NO CLONE NEEDED
        copyTheater.FrontAreaForAttack = FrontAreaForAttack 'NO CLONE NEEDED
        copyTheater.frontAreaForExtraDefend = frontAreaForExtraDefend  'NO CLONE NEEDED
        copyTheater.troopsstrength = troopsstrength  'NO CLONE NEEDED
        copyTheater.troopsMove = troopsMove  'NO CLONE NEEDED
        copyTheater.ForceRatio = ForceRatio 'NO CLONE NEEDED
        ' EnemyPressure is the only working matrix in this block that gets its own copy.
        copyTheater.EnemyPressure = EnemyPressure.Clone
        copyTheater.enemyPressureFull = enemyPressureFull 'NO CLONE NEEDED
        copyTheater.enemySupply = enemySupply 'NO CLONE NEEDED
        copyTheater.enemySupplyIdeal = enemySupplyIdeal 'NO CLONE NEEDED
        copyTheater.enemySupplyOwnFront = enemySupplyOwnFront 'NO CLONE NEEDED
        copyTheater.FriendlySupply = FriendlySupply 'NO CLONE NEEDED
        copyTheater.friendlySupplyIdeal = friendlySupplyIdeal 'NO CLONE NEEDED
        copyTheater.FriendlySupplyAfterEnemyMove = FriendlySupplyAfterEnemyMove 'NO CLONE NEEDED 
        copyTheater.FriendlyBottleneck = FriendlyBottleneck 'NO CLONE NEEDED
        copyTheater.FriendlyBottleneckIdeal = FriendlyBottleneckIdeal 'NO CLONE NEEDED
        copyTheater.EnemyBottleneck = EnemyBottleneck  'NO CLONE NEEDED
        copyTheater.LowestRetreatModifierAllowed = LowestRetreatModifierAllowed  'NO CLONE NEEDED
        copyTheater.vpMatrix = vpMatrix  'NO CLONE NEEDED
        copyTheater.EnemyBottleneckOwnFrontOnly = EnemyBottleneckOwnFrontOnly 'NO CLONE NEEDED
        copyTheater.FriendlyBottleneckIdealOwnFrontOnly = FriendlyBottleneckIdealOwnFrontOnly 'NO CLONE NEEDED
        Dim a As Integer
        Dim b As Integer
        ' The unit move tables are copied only when the front has units. If it has none, the
        ' copy's arrays stay unallocated.
        If front.units.counter > -1 Then
            ReDim copyTheater.MoveCostMove(MoveCostMove.GetUpperBound(0))
            ReDim copyTheater.MoveTempLos(MoveTempLos.GetUpperBound(0))
            ReDim copyTheater.directInterceptFire(directInterceptFire.GetUpperBound(0))
            ' MoveFromMove is sized from MoveCostMove, which keeps the cost and from-coordinate
            ' arrays parallel.
            ReDim copyTheater.MoveFromMove(MoveCostMove.GetUpperBound(0))
            For a = 0 To MoveCostMove.GetUpperBound(0)
                copyTheater.directInterceptFire(a) = directInterceptFire(a) 'NO CLONE NEEDED
                copyTheater.MoveTempLos(a) = MoveTempLos(a) 'NO CLONE NEEDED
                copyTheater.MoveCostMove(a) = MoveCostMove(a) 'NO CLONE NEEDED
                copyTheater.MoveFromMove(a) = MoveFromMove(a)  'NO CLONE NEEDED
            Next

            ' The attack tables are rebuilt with a fixed second dimension of 5, matching the field
            ' layout.
            ReDim copyTheater.MoveCostAttack(MoveCostAttack.GetUpperBound(0), 5)
            ReDim copyTheater.MoveFromAttack(MoveCostAttack.GetUpperBound(0), 5)
            For a = 0 To MoveCostAttack.GetUpperBound(0)
                For b = 0 To 5
                    copyTheater.MoveCostAttack(a, b) = MoveCostAttack(a, b)  'NO CLONE NEEDED
                    copyTheater.MoveFromAttack(a, b) = MoveFromAttack(a, b)  'NO CLONE NEEDED
                Next
            Next
        End If
        ' The enemy arrays are copied only when enemy units exist. Their length comes from the
        ' counter, not from the arrays themselves.
        If EnemyUnitCounter > -1 Then
            copyTheater.EnemyUnitCounter = EnemyUnitCounter  'NO CLONE NEEDED
            ReDim copyTheater.EnemyMoveCost(copyTheater.EnemyUnitCounter)  'NO CLONE NEEDED
            ReDim copyTheater.EnemyUnitId(copyTheater.EnemyUnitCounter)  'NO CLONE NEEDED
            For a = 0 To copyTheater.EnemyUnitCounter
                copyTheater.EnemyUnitId(a) = EnemyUnitId(a)  'NO CLONE NEEDED
                copyTheater.EnemyMoveCost(a) = EnemyMoveCost(a)  'NO CLONE NEEDED
            Next
            copyTheater.BaseEnemyMoveLimit = BaseEnemyMoveLimit  'NO CLONE NEEDED
        End If
        copyTheater.enemyUnitsInFrontArea = enemyUnitsInFrontArea  'NO CLONE NEEDED
        ' Artillery tables follow the same pattern as the unit tables, guarded by the artillery
        ' unit counter.
        If front.artUnits.counter > -1 Then
            ReDim copyTheater.MoveCostArtMove(MoveCostArtMove.GetUpperBound(0))
            ReDim copyTheater.MoveFromArtMove(MoveCostArtMove.GetUpperBound(0))
            For a = 0 To MoveCostArtMove.GetUpperBound(0)
                copyTheater.MoveCostArtMove(a) = MoveCostArtMove(a)  'NO CLONE NEEDED
                copyTheater.MoveFromArtMove(a) = MoveFromArtMove(a)  'NO CLONE NEEDED
            Next

            ReDim copyTheater.MoveCostArtAttack(MoveCostArtAttack.GetUpperBound(0), 5)
            ReDim copyTheater.MoveFromArtAttack(MoveCostArtAttack.GetUpperBound(0), 5)
            For a = 0 To MoveCostArtAttack.GetUpperBound(0)
                For b = 0 To 5
                    copyTheater.MoveCostArtAttack(a, b) = MoveCostArtAttack(a, b)  'NO CLONE NEEDED
                    copyTheater.MoveFromArtAttack(a, b) = MoveFromArtAttack(a, b)  'NO CLONE NEEDED
                Next
            Next
        End If
        ' Org move tables are copied only when the front has org units.
        If front.orgUnits.counter > -1 Then
            ReDim copyTheater.MoveCostOrgMove(MoveCostOrgMove.GetUpperBound(0))
            ReDim copyTheater.MoveFromOrgMove(MoveCostOrgMove.GetUpperBound(0))
            For a = 0 To MoveCostOrgMove.GetUpperBound(0)
                copyTheater.MoveCostOrgMove(a) = MoveCostOrgMove(a)  'NO CLONE NEEDED
                copyTheater.MoveFromOrgMove(a) = MoveFromOrgMove(a)  'NO CLONE NEEDED
            Next
        End If
        ' This also covers a theater with no enemy units, where the block above skipped
        ' BaseEnemyMoveLimit.
        If Not IsNothing(BaseEnemyMoveLimit) Then
            copyTheater.BaseEnemyMoveLimit = BaseEnemyMoveLimit  'NO CLONE NEEDED
        End If

        For a = 0 To 5
            copyTheater.enemyMoveFrom(a) = enemyMoveFrom(a)  'NO CLONE NEEDED
        Next
        copyTheater.Score = Score  'NO CLONE NEEDED
        copyTheater.InitTotalTroops = InitTotalTroops  'NO CLONE NEEDED
        copyTheater.initFrontTroops = initFrontTroops  'NO CLONE NEEDED
        copyTheater.Left = Left  'NO CLONE NEEDED
        copyTheater.Right = Right  'NO CLONE NEEDED
        copyTheater.Bottom = Bottom  'NO CLONE NEEDED
        copyTheater.Top = Top  'NO CLONE NEEDED
        copyTheater.Width = Width  'NO CLONE NEEDED
        copyTheater.Height = Height  'NO CLONE NEEDED
        copyTheater.initEncRatio3 = initEncRatio3  'NO CLONE NEEDED
        copyTheater.initEncRatio4 = initEncRatio4  'NO CLONE NEEDED
        copyTheater.initEncRatio1 = initEncRatio1  'NO CLONE NEEDED
        copyTheater.initEncRatio2 = initEncRatio2  'NO CLONE NEEDED
        copyTheater.initEncRatio5 = initEncRatio5  'NO CLONE NEEDED
        copyTheater.initEncRatio6 = initEncRatio6  'NO CLONE NEEDED
        copyTheater.initEncRatio7 = initEncRatio7  'NO CLONE NEEDED
        copyTheater.initEncRatio8 = initEncRatio8  'NO CLONE NEEDED
        copyTheater.initOrigEnemyUnits = initOrigEnemyUnits  'NO CLONE NEEDED
        copyTheater.InitHexes = InitHexes  'NO CLONE NEEDED
        copyTheater.initHexesTot = initHexesTot  'NO CLONE NEEDED
        copyTheater.currentVP = currentVP  'NO CLONE NEEDED
        ' The orig matrices are cloned without any null check. Clone therefore needs origOwner,
        ' origEnemyDistance and origAllTroops all set on the source.
        copyTheater.origOwner = origOwner.Clone
        copyTheater.origEnemyDistance = origEnemyDistance.Clone
        copyTheater.origAllTroops = origAllTroops.Clone



        ' Owner is taken from the source's origOwner, so changes the source has made to its own
        ' Owner do not carry over to the copy.
        copyTheater.Owner = origOwner.Clone
        ' These come from the copy's own fresh orig clones, so the working matrix and its baseline
        ' are separate objects.
        copyTheater.enemyDistance = copyTheater.origEnemyDistance.Clone
        copyTheater.allTroops = copyTheater.origAllTroops.Clone
        ' The copy always starts with a score of 0. The value copied earlier from the source does
        ' not survive.
        copyTheater.Score = 0


        Return copyTheater

    End Function

    ''' <summary>
    ''' Order matters here. The window is set first, because SetOwnerMatrix, InitializeRetreatBackup
    ''' and every New AIMatrix read Left, Top, Width and Height.
    ''' </summary>
    Public Sub InitializeReserve()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()

        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        ' enemyDistance starts as a clone of Owner, so it covers the same window. The same
        ' four-step sequence of mask, expand by 19 and subtract 2 is repeated in the other
        ' Initialize routines that build enemyDistance.
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        ' The move-cost argument depends on the current regime's ProdBonus: below 100 gives 100,
        ' 250 or more gives 500, and anything else gives 300. For example, 100 gives 300, 249
        ' gives 300 and 250 gives 500.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            SetMoveCost(100, False)
        ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 Then
            SetMoveCost(500, False)
        Else
            SetMoveCost(300, False)
        End If

        ' The baselines are taken last, after SetMoveCost, so Clone restores the state as it
        ' stands at this point.
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub

    ''' <summary>
    ''' Same sequence as InitializeReserve, but it uses the air window setup and a fixed move-cost
    ''' argument of 0.
    ''' </summary>
    Public Sub InitializeStrategic()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()

        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        SetMoveCost(0, False)

        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' FrontArea is narrowed to cells matching front.TargetFrontID, values above 20 are set to 0,
    ''' and it is then expanded by 20. Unlike most of the other routines, the retreat backup is
    ''' built after FrontArea here.
    ''' </summary>
    Public Sub InitializeAir()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)

        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FrontArea.RemoveValuesByNotMask(FrontArea, front.TargetFrontID)
        FrontArea.SetAllValuesHigherThenXTo(0, 20)
        FrontArea.ExpandAndRemoveValueForAnyRegime(20, False)
        InitializeRetreatBackup()

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        ' FriendlySupply is filled from Owner with the 1/False/0/-1 arguments on the same window.
        ' Of the Initialize routines, only the air and air transport ones build it.
        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1)


        SetMoveCost(0, False)

        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone

    End Sub
    ''' <summary>
    ''' No FrontArea or enemyDistance is built here. origEnemyDistance is refreshed only if
    ''' enemyDistance is already set, yet Clone clones origEnemyDistance without a check.
    ''' </summary>
    Public Sub InitializeNavy()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()

        SetMoveCost(0, False)

        If Not IsNothing(enemyDistance) Then
            origEnemyDistance = enemyDistance.Clone
        End If


        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' Same as InitializeAir, but the FrontArea cut-off and expansion use 60 instead of 20.
    ''' </summary>
    Public Sub InitializeAirTransport()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()

        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FrontArea.RemoveValuesByNotMask(FrontArea, front.TargetFrontID)
        FrontArea.SetAllValuesHigherThenXTo(0, 60)
        FrontArea.ExpandAndRemoveValueForAnyRegime(60, False)

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1)


        SetMoveCost(0, False)

        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub

    ''' <summary>
    ''' FrontArea is widened with ExpandUniquesValuesForSameRegime(4, -1, -1) before enemyDistance
    ''' is built. Move costs use a fixed argument of 300.
    ''' </summary>
    Public Sub InitializeEngineer()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()

        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FrontArea.ExpandUniquesValuesForSameRegime(4, -1, -1)

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        SetMoveCost(300, False)

        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' Identical to InitializeEngineer except that the move-cost argument is 0.
    ''' </summary>
    Public Sub InitializeOrg()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()

        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FrontArea.ExpandUniquesValuesForSameRegime(4, -1, -1)

        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)

        SetMoveCost(0, False)

        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub

    ''' <summary>
    ''' This copies the theater's window out of the AI-wide retreat matrix. Local x is mapped
    ''' through GetRealX and local y is offset by Top, so the window must be set before the call.
    ''' </summary>
    Public Sub InitializeRetreatBackup()
        retreatBackup = New AIMatrix(ai, Width, Height, Top, Left)
        Dim x As Integer
        Dim y As Integer
        For x = 0 To Width
            For y = 0 To Height
                retreatBackup.Value(x, y) = ai.VAR_MATRIX_RETREAT.Value(GetRealX(x), y + Top)
            Next
        Next

        ' Each call also replaces riverLineSegment with a fresh matrix and resets its force to 0,
        ' which drops any earlier river line data.
        riverLineSegment = New AIMatrix(ai, Width, Height, Top, Left)
        riverLineSegmentForce = 0
    End Sub

#End Region



End Class
