' Searches at random for a good move plan for the units in the move matrix, where a plan gives
' each slot a marker (a hex taken from a marker list chosen by the unit's TempCategory). Each
' round builds one plan, scores it with GetMoveScore, stores it in HistoryMove with its score in
' HistoryScoreList, and keeps the highest-scoring plan as BestMove. The first rounds follow fixed
' doctrines or pick random markers, and later rounds mostly recombine stored plans, so good plans
' get reused rather than redrawn each time. The helper functions turn a unit and a goal hex into a
' marker index. MoveMatrixUnit, MoveMatrix and the marker lists must be filled before
' Backup_FindBestMove runs, and MoveMatrixUnitMarker holds the best plan's per-slot markers when
' it returns.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO

Partial Public Class NewAIClass
    ''' <summary>
    ''' Next free index in HistoryMove. It starts at 0 in each search and grows by one per stored
    ''' plan, and it is never reduced when score entries are dropped.
    ''' </summary>
    Public HistoryMoveCounter As Integer
    ''' <summary>
    ''' One entry per stored plan: the Id is the plan's HistoryMove index and the Weight is its
    ''' score. The list is sorted after each insert, so its index order follows score, not creation
    ''' order.
    ''' </summary>
    Public HistoryScoreList As SimpleList
    ''' <summary>
    ''' Picks, uniformly at random, another slot whose unit has the same TempCategory as unr, and
    ''' returns that slot's current marker. The return is -1 when no such slot exists. It can also
    ''' be -1 when the chosen slot has no marker yet in this round. The list is scanned twice: the
    ''' first pass counts the candidates and the second stops at the drawn one.
    ''' </summary>
    Public Function GetSameTargetAsOtherUnit(ByVal unitslot As Integer, ByVal unr As Integer) As Integer
        Dim a As Integer
        Dim b As Integer
        Dim count As Integer
        Dim randomarmour As Integer
        count = 0
        For a = 1 To MoveMatrixCounter
            If game.Data.UnitObj(MoveMatrixUnit(a)).TempCategory = game.Data.UnitObj(unr).TempCategory Then
                If MoveMatrixUnit(a) <> unr Then
                    count = count + 1
                End If
            End If
        Next a
        If count = 0 Then
            Return -1
        End If
        ' Rnd() is in [0,1), so this gives 1..count. For example, with count 3 the draws 0.2, 0.5
        ' and 0.9 become 1, 2 and 3.
        randomarmour = Int(Rnd() * count) + 1
        count = 0
        For a = 1 To MoveMatrixCounter
            If game.Data.UnitObj(MoveMatrixUnit(a)).TempCategory = game.Data.UnitObj(unr).TempCategory Then
                If MoveMatrixUnit(a) <> unr Then
                    count = count + 1
                    If randomarmour = count Then
                        Return MoveMatrixUnitMarker(a)
                    End If
                End If
            End If
        Next a
        Return -1
    End Function
    ''' <summary>
    ''' Returns the first MarkerList index that lies exactly on the area center of the unit's
    ''' AIDefend and that the slot can reach (a MoveMatrix cost below 9999). It returns -1 when
    ''' AIDefend is -1 or no reachable marker sits there. It always searches MarkerList, whatever
    ''' the unit's category.
    ''' </summary>
    Public Function GetNormalDefensiveCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer
        Dim a As Integer
        Dim TempMarkerList As SimpleList
        Dim ac As Integer

        TempMarkerList = MarkerList
        ac = game.Data.UnitObj(unr).AIDefend

        If ac > -1 Then
            For a = 0 To TempMarkerList.Counter
                If TempMarkerList.Data1(a) = AreaCenter(ac).x And TempMarkerList.Data2(a) = AreaCenter(ac).y Then
                    If MoveMatrix(unitslot, TempMarkerList.Data1(a), TempMarkerList.Data2(a)) < 9999 Then
                        Return a
                    End If
                End If
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Same lookup as the defensive version, but keyed on AIFallback. It returns the first
    ''' reachable MarkerList index on that area center, or -1.
    ''' </summary>
    Public Function GetNormalFallbackCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer
        Dim a As Integer
        Dim TempMarkerList As SimpleList
        Dim ac As Integer

        TempMarkerList = MarkerList
        ac = game.Data.UnitObj(unr).AIFallback

        If ac > -1 Then
            For a = 0 To TempMarkerList.Counter
                If TempMarkerList.Data1(a) = AreaCenter(ac).x And TempMarkerList.Data2(a) = AreaCenter(ac).y Then
                    If MoveMatrix(unitslot, TempMarkerList.Data1(a), TempMarkerList.Data2(a)) < 9999 Then
                        Return a
                    End If
                End If
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Given a marker from a stored plan, returns a random other marker that shares its Data3/Data4
    ''' hex and that the slot can reach or already stands on. This spreads units over equivalent
    ''' markers instead of stacking them on one. The passed marker comes back unchanged when the
    ''' category has no list, when that marker's Weight is not 1, or when no alternative is drawn.
    ''' </summary>
    Public Function GetRandomSameTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer
        Dim a As Integer
        Dim MinimumMarkerDistance As Integer
        Dim WhiteSpace As Integer
        Dim randommarker As Integer
        Dim reservedmarker As Integer
        Dim closestenemyunit As Integer

        Dim tempmarkerlist As SimpleList
        ' Category 1 uses the main list, 2 and 5 the artillery list, 3 the air list, and 4 the
        ' engineer list, falling back to the main list when the engineer list is empty. Any other
        ' category leaves the list Nothing.
        If game.Data.UnitObj(Unr).TempCategory = 1 Then
            tempmarkerlist = MarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 2 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 5 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 3 Then
            tempmarkerlist = AirMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            If EngineerMarkerList.Counter = -1 Then
                tempmarkerlist = MarkerList
            Else
                tempmarkerlist = EngineerMarkerList
            End If
        End If
        If IsNothing(tempmarkerlist) = True Then
            Return TempMarker
        End If
        ' Only markers with Weight 1 are grouped by target. Any other marker, such as those added
        ' with Weight 2 for strategic units, is returned as is.
        If tempmarkerlist.Weight(TempMarker) <> 1 Then
            Return TempMarker
        End If

        ' The count starts at -1, so after the scan it equals the number of candidates minus one,
        ' and -1 means there is no candidate. The marker passed in is never counted.
        WhiteSpace = -1
        For a = 0 To tempmarkerlist.Counter
            If TempMarker <> a Then
                If tempmarkerlist.Data3(a) = tempmarkerlist.Data3(TempMarker) And tempmarkerlist.Data4(a) = tempmarkerlist.Data4(TempMarker) Then
                    If (MoveMatrix(UnitSlot, tempmarkerlist.Data1(a), tempmarkerlist.Data2(a)) < 9999) Or (game.Data.UnitObj(Unr).X = tempmarkerlist.Data1(a) And game.Data.UnitObj(Unr).Y = tempmarkerlist.Data2(a)) Then
                        WhiteSpace = WhiteSpace + 1
                    End If
                End If
            End If
        Next
        If WhiteSpace > -1 Then
            ' The Single result is rounded when it is stored in the Integer. For example, with 3
            ' candidates (WhiteSpace 2), Rnd()*3 rounds to 0, 1, 2 or 3. Values 0–2 pick the
            ' first, second or third candidate, and 3 matches none, so the passed marker is kept.
            randommarker = (Rnd() * (WhiteSpace + 1))
            reservedmarker = -1
            For a = 0 To tempmarkerlist.Counter
                If TempMarker <> a Then
                    If tempmarkerlist.Data3(a) = tempmarkerlist.Data3(TempMarker) And tempmarkerlist.Data4(a) = tempmarkerlist.Data4(TempMarker) Then
                        If (MoveMatrix(UnitSlot, tempmarkerlist.Data1(a), tempmarkerlist.Data2(a)) < 9999) Or (game.Data.UnitObj(Unr).X = tempmarkerlist.Data1(a) And game.Data.UnitObj(Unr).Y = tempmarkerlist.Data2(a)) Then
                            reservedmarker = reservedmarker + 1
                            If randommarker = reservedmarker Then
                                Return a
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return TempMarker
    End Function
    ''' <summary>
    ''' Runs maxroundcounter rounds. Each round builds TempMove with entries of the form (id, 1,
    ''' slot, marker index, x, y, Data5) and mirrors each slot's marker in MoveMatrixUnitMarker. A
    ''' slot can end up with no entry, when no marker was found, or with several, when history
    ''' copying adds more than one. The best plan is left in BestMove, and its markers are left in
    ''' MoveMatrixUnitMarker.
    ''' </summary>
    Public Sub Backup_FindBestMove()
        Dim BestScore As Integer
        BestScore = -9999
        Dim moveroundcounter As Integer
        Dim TempMove As SimpleList
        Dim CurrentScore As Integer
        Dim attackocean As Integer
        Dim attackally As Integer
        Dim attackothers As Integer
        Dim attackalleachother As Integer
        Dim randomchanceself As Single
        Dim randomchanceprevious As Single
        Dim randomchancehq As Single
        Dim randomchancephase2 As Single
        Dim randomduplicatechance As Single
        Dim ContactMarkerChance As Single
        Dim randommarkerav As Single
        Dim historymovenr As Integer
        Dim markernr As Integer
        Dim HigherMoveDivider As Integer
        Dim shockandawe As Boolean

        Dim aaa As Integer
        Dim bb As Integer
        Dim qq As Integer
        Dim qqq As Integer
        Dim pm As Integer
        Dim randommarkerav2 As Single
        Dim scoreratio As Single
        Dim UnitTempCategoryWeight As Integer
        Dim TempMarkerList As SimpleList
        Dim ctr As Integer
        Dim a As Integer
        Dim u As Integer
        Dim markerv As Integer
        Dim markerh As Integer
        Dim WeightNumber As Single
        Dim Weightdivider As Single
        Dim currentid As Integer


        moveroundcounter = 0

        If GetLargestArmy() = GetGameDataTurn() Then
            shockandawe = True
        Else
            shockandawe = False
        End If

        ' History is per call, so plans from an earlier search are never recombined into this one.
        HistoryScoreList = New SimpleList()
        HistoryMoveCounter = 0

        BestMove = Nothing

        ' The random fallback indexes MarkerList, so with no markers there is nothing to search.
        ' BestMove stays Nothing.
        If MarkerList.Counter = -1 Then
            Exit Sub
        End If

        Dim idcounter As Integer
        idcounter = 0

        Dim maxroundcounter As Integer
        maxroundcounter = DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE

        ' Bigger groups get more rounds and smaller ones fewer. For example, with a base of 100, a
        ' group of 48 slots gets 100 × √4 = 200 rounds and a group of 4 slots gets 100 × 4/8 = 50.
        ' The result is rounded into an Integer.
        If MoveMatrixCounter > 12 Then
            maxroundcounter = maxroundcounter * Math.Sqrt(MoveMatrixCounter / 12)
        End If
        If MoveMatrixCounter < 8 Then
            maxroundcounter = maxroundcounter * (MoveMatrixCounter / 8)
        End If

        ' These act as one-round doctrine switches. A branch fires while its value is at least the
        ' round number and then sets the value to that round. Every unit in round 1 can therefore
        ' take the stay branch, every unit in round 2 the doctrine-2 branch, and every unit in
        ' round 3 the doctrine-3 branch. attackocean is never raised again, so staying put as a
        ' doctrine happens only in round 1.
        attackocean = 99999
        attackally = 9999
        attackothers = 9999
        ' Slots 1 to 90 are cleared, both for the working markers and for the best-plan snapshot.
        For a = 1 To 90
            MoveMatrixUnitMarker(a) = -1
            TempMoveMatrixUnitMarker(a) = -1
        Next

        Dim markershufflecounter As Integer
        Dim reservedmarker As Integer
        Dim myrand As Random
        Dim TempStayStillBool As Boolean
        Dim TempContactMarkerChance As Single
        Do While moveroundcounter < maxroundcounter
            TempMove = New SimpleList()
            moveroundcounter = moveroundcounter + 1
            If moveroundcounter = 1 Then
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & " is moving. Round = " & Str(MoveAndAttackRound)
            End If
            TempStayStillBool = False
            ' In about 5% of rounds doctrine 2 is reopened, and in about 5% of the rest doctrine 3
            ' is reopened. TempStayStillBool also forces fresh generation for every unit in such a
            ' round, even after round 10, so the doctrine is applied instead of history copying.
            If Rnd() < 0.05 Then
                attackally = 9999
                TempStayStillBool = True
            ElseIf Rnd() < 0.05 Then
                attackothers = 9999
                TempStayStillBool = True
            End If
            ' Markers are rebuilt each round. A slot for which nothing is found stays at -1.
            For a = 1 To 90
                MoveMatrixUnitMarker(a) = -1
            Next
            Dim tempmarkerversion As SimpleList
            tempmarkerversion = New SimpleList
            ' These are drawn once per round, not per unit, so a shock-and-awe round applies to
            ' every non-strategic unit at once.
            randomchanceself = Rnd()
            randomchancehq = Rnd()
            randomchanceprevious = Rnd()
            randomduplicatechance = Rnd()
            For pm = 1 To MoveMatrixCounter
                qq = MoveMatrixUnit(pm)
                If qq > -1 Then
                    ' Same category-to-list mapping as in GetRandomSameTarget. Units in other
                    ' categories get no list and receive no marker except through the strategic
                    ' path.
                    TempMarkerList = Nothing
                    If game.Data.UnitObj(qq).TempCategory = 1 Then
                        TempMarkerList = MarkerList
                    End If
                    If game.Data.UnitObj(qq).TempCategory = 2 Then
                        TempMarkerList = ArtMarkerList
                    End If
                    If game.Data.UnitObj(qq).TempCategory = 5 Then
                        TempMarkerList = ArtMarkerList
                    End If
                    If game.Data.UnitObj(qq).TempCategory = 3 Then
                        TempMarkerList = AirMarkerList
                    End If
                    If game.Data.UnitObj(qq).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            TempMarkerList = EngineerMarkerList
                        Else
                            TempMarkerList = MarkerList
                        End If
                    End If


                    ' Strategic units skip the random search. Each round they target the area
                    ' center of AIAttack when AIAttackStyle is 3, and of AIDefend otherwise.
                    If game.Data.UnitObj(qq).TempStrategic = True Then
                        If game.Data.UnitObj(qq).AIAttackStyle = 3 Then
                            markerh = game.Data.UnitObj(qq).AIAttack
                        Else
                            markerh = game.Data.UnitObj(qq).AIDefend
                        End If
                        If markerh > -1 Then
                            aaa = AreaCenter(markerh).x
                            bb = AreaCenter(markerh).y

                            attackalleachother = -1
                            ' If that hex holds units of another regime, the target moves to the
                            ' marker in this unit's list with the highest GetTscore. Because the
                            ' running best starts at -1, any marker scoring 0 or more replaces the
                            ' area center.
                            If (game.Data.MapObj(0).HexObj(aaa, bb).UnitCounter > -1) And (GetRegime(game.Data.MapObj(0).HexObj(aaa, bb).Regime) <> GetGameDataTurn()) Then
                                For a = 0 To TempMarkerList.Counter
                                    If GetTscore(TempMarkerList.Data1(a), TempMarkerList.Data2(a), -1, False, False) > attackalleachother Then
                                        aaa = TempMarkerList.Data1(a)
                                        bb = TempMarkerList.Data2(a)
                                        attackalleachother = GetTscore(aaa, bb, -1, False, False)
                                    End If
                                Next
                            End If

                            ' Finds the last marker on the chosen hex. If there is none, a new
                            ' Weight-2 marker is added with Data3/Data4 set to -1. The addition
                            ' goes into the shared marker list and persists, so later rounds find
                            ' it, and GetRandomSameTarget returns it unchanged because of its
                            ' weight.
                            reservedmarker = -1
                            For a = 0 To TempMarkerList.Counter
                                If TempMarkerList.Data1(a) = aaa And TempMarkerList.Data2(a) = bb Then
                                    reservedmarker = a
                                End If
                            Next
                            If reservedmarker = -1 Then
                                TempMarkerList.Add(50000 + idcounter, 2, aaa, bb, -1, -1, 0, True, False)
                                reservedmarker = TempMarkerList.Counter
                            End If
                            TempMove.Add(idcounter, 1, pm, reservedmarker, aaa, bb, 0, False, False)
                            markershufflecounter = 0
                            MoveMatrixUnitMarker(pm) = reservedmarker
                        End If
                    Else
                        If IsNothing(TempMarkerList) = False Then
                            ' Rounds 1–10 always build each unit's marker fresh. After that, each
                            ' unit is redrawn with probability 1/min(10, slot count), for example
                            ' 1 in 4 with 4 slots and 1 in 10 with 20 or more, and otherwise
                            ' copies from a stored plan.
                            If TempStayStillBool = True Or (moveroundcounter <= 10 Or (Rnd() <= (1 / Math.Min(10, MoveMatrixCounter)))) Then
                                idcounter = idcounter + 1
                                ' A value of 1 means the unit still needs a marker. Each doctrine
                                ' branch clears it only when it found one, so a failed doctrine
                                ' falls through to the random loop below.
                                markershufflecounter = 1


                                UnitTempCategoryWeight = 0

                                ' Attackers get a shock-and-awe round 10% of the time and
                                ' defenders 5% of the time. In such a round every non-HQ unit
                                ' takes its marker from ReturnShockAndAweMarker, and every HQ
                                ' takes the marker on its own hex.
                                If ((Attacker = True And randomchanceself < 0.1) Or (Attacker = False And randomchanceself < 0.05)) And game.Data.UnitObj(qq).IsHQ = False Then
                                    AddLog("SHOCKAWE DOCTRINE")
                                    reservedmarker = ReturnShockAndAweMarker(TempMarkerList, randomchancehq, pm, qq)
                                    If reservedmarker > -1 Then
                                        aaa = TempMarkerList.Data1(reservedmarker)
                                        bb = TempMarkerList.Data2(reservedmarker)
                                        TempMove.Add(idcounter, 1, pm, reservedmarker, aaa, bb, 0, False, False)
                                        markershufflecounter = 0
                                        MoveMatrixUnitMarker(pm) = reservedmarker
                                    End If
                                ElseIf ((Attacker = True And randomchanceself < 0.1) Or (Attacker = False And randomchanceself < 0.05)) And game.Data.UnitObj(qq).IsHQ = True Then
                                    reservedmarker = GetSameCoordinateMarker(qq, TempMarkerList)
                                    If reservedmarker > -1 Then
                                        aaa = TempMarkerList.Data1(reservedmarker)
                                        bb = TempMarkerList.Data2(reservedmarker)
                                        TempMove.Add(idcounter, 1, pm, reservedmarker, aaa, bb, 0, False, False)
                                        markershufflecounter = 0
                                        MoveMatrixUnitMarker(pm) = reservedmarker
                                    End If
                                ElseIf attackocean >= moveroundcounter Then
                                    AddLog("DONT MOVE DOCTRINE 1")
                                    reservedmarker = GetSameCoordinateMarker(qq, TempMarkerList)
                                    attackocean = moveroundcounter
                                    If reservedmarker > -1 Then
                                        aaa = TempMarkerList.Data1(reservedmarker)
                                        bb = TempMarkerList.Data2(reservedmarker)
                                        TempMove.Add(idcounter, 1, pm, reservedmarker, aaa, bb, 0, False, False)
                                        markershufflecounter = 0
                                        MoveMatrixUnitMarker(pm) = reservedmarker
                                    End If
                                ElseIf (attackally >= moveroundcounter) And (((game.Data.UnitObj(qq).AIAttack > -1) Or (game.Data.UnitObj(qq).AIDefend > -1))) And (game.Data.UnitObj(qq).IsHQ = False) Then
                                    AddLog("DOCTRINE2")
                                    If (game.Data.UnitObj(qq).AIAttack > -1) Then
                                        reservedmarker = GetMarkerForCoordinate(qq, AreaCenter(game.Data.UnitObj(qq).AIAttack).x, AreaCenter(game.Data.UnitObj(qq).AIAttack).y)
                                    Else
                                        reservedmarker = GetMarkerForCoordinate(qq, AreaCenter(game.Data.UnitObj(qq).AIDefend).x, AreaCenter(game.Data.UnitObj(qq).AIDefend).y)
                                    End If
                                    attackally = moveroundcounter
                                    If (reservedmarker > -1) And (reservedmarker > -1) Then
                                        aaa = TempMarkerList.Data1(reservedmarker)
                                        bb = TempMarkerList.Data2(reservedmarker)
                                        TempMove.Add(idcounter, 1, pm, reservedmarker, aaa, bb, 0, False, False)
                                        markershufflecounter = 0
                                        MoveMatrixUnitMarker(pm) = reservedmarker
                                    End If
                                ElseIf (attackally >= moveroundcounter) And (((game.Data.UnitObj(qq).AIAttack > -1) Or (game.Data.UnitObj(qq).AIDefend > -1))) And (game.Data.UnitObj(qq).IsHQ = True) Then
                                    ctr = Int(Rnd() * (TempMarkerList.Counter + 1))
                                    aaa = TempMarkerList.Data1(ctr)
                                    bb = TempMarkerList.Data2(ctr)
                                    TempMove.Add(idcounter, 1, pm, ctr, aaa, bb, 0, False, False)
                                    markershufflecounter = 0
                                    MoveMatrixUnitMarker(pm) = ctr
                                ElseIf (attackothers >= moveroundcounter) And (((game.Data.UnitObj(qq).AIAttack > -1) Or (game.Data.UnitObj(qq).AIDefend > -1))) And (game.Data.UnitObj(qq).IsHQ = False) Then
                                    AddLog("DOCTRINE3")
                                    If (game.Data.UnitObj(qq).AIAttack > -1) Then
                                        reservedmarker = GetClosestMarkerForCoordinateTarget(pm, AreaCenter(game.Data.UnitObj(qq).AIAttack).x, AreaCenter(game.Data.UnitObj(qq).AIAttack).y)
                                    Else
                                        reservedmarker = GetClosestMarkerForCoordinateTarget(pm, AreaCenter(game.Data.UnitObj(qq).AIDefend).x, AreaCenter(game.Data.UnitObj(qq).AIDefend).y)
                                    End If
                                    attackothers = moveroundcounter
                                    If (reservedmarker > -1) And (reservedmarker > -1) Then
                                        aaa = TempMarkerList.Data1(reservedmarker)
                                        bb = TempMarkerList.Data2(reservedmarker)
                                        TempMove.Add(idcounter, 1, pm, reservedmarker, aaa, bb, 0, False, False)
                                        markershufflecounter = 0
                                        MoveMatrixUnitMarker(pm) = reservedmarker
                                    End If
                                ElseIf (attackothers >= moveroundcounter) And (((game.Data.UnitObj(qq).AIAttack > -1) Or (game.Data.UnitObj(qq).AIDefend > -1))) And (game.Data.UnitObj(qq).IsHQ = True) Then
                                    ctr = Int(Rnd() * (TempMarkerList.Counter + 1))
                                    aaa = TempMarkerList.Data1(ctr)
                                    bb = TempMarkerList.Data2(ctr)
                                    TempMove.Add(idcounter, 1, pm, ctr, aaa, bb, 0, False, False)
                                    markershufflecounter = 0
                                    MoveMatrixUnitMarker(pm) = ctr
                                End If
                                ' The unit is given up to 100 random draws for a marker it can
                                ' reach or already stands on. If all of them fail, the slot gets
                                ' no TempMove entry and its marker stays -1.
                                Do While markershufflecounter = 1 And UnitTempCategoryWeight < 100
                                    UnitTempCategoryWeight = UnitTempCategoryWeight + 1
                                    ctr = Int(Rnd() * (TempMarkerList.Counter + 1))
                                    If MoveMatrix(pm, TempMarkerList.Data1(ctr), TempMarkerList.Data2(ctr)) < 9999 Or (game.Data.UnitObj(qq).X = TempMarkerList.Data1(ctr) And game.Data.UnitObj(qq).Y = TempMarkerList.Data2(ctr)) Then
                                        ' A quarter of category-1 draws shift the hex by
                                        ' Int(Rnd()*4-2), which is -2 to +1 on each axis. The
                                        ' shift is undone if the result leaves the map or is
                                        ' unreachable. The stored marker index stays the original
                                        ' one even when the hex moved.
                                        If Rnd() < 0.25 And game.Data.UnitObj(qq).TempCategory = 1 Then
                                            aaa = CInt(TempMarkerList.Data1(ctr) + Int(Rnd() * 4 - 2))
                                            bb = CInt(TempMarkerList.Data2(ctr) + Int(Rnd() * 4 - 2))
                                            If aaa < 0 Or bb < 0 Or aaa > game.Data.MapObj(0).MapWidth Or bb > game.Data.MapObj(0).MapHeight Then
                                                aaa = TempMarkerList.Data1(ctr)
                                                bb = TempMarkerList.Data2(ctr)
                                            End If
                                            If MoveMatrix(pm, aaa, bb) >= 9999 Then
                                                aaa = TempMarkerList.Data1(ctr)
                                                bb = TempMarkerList.Data2(ctr)
                                            End If
                                        ElseIf Rnd() < 0.25 And game.Data.UnitObj(qq).TempCategory <> 3 And CorpsStance(OpGroup) = 1 Then
                                            reservedmarker = GetSameCoordinateMarker(qq, TempMarkerList)
                                            If reservedmarker > -1 Then
                                                ctr = reservedmarker
                                            End If
                                            aaa = TempMarkerList.Data1(ctr)
                                            bb = TempMarkerList.Data2(ctr)
                                        ElseIf Rnd() < 0.25 And game.Data.UnitObj(qq).IsHQ = True Then
                                            reservedmarker = GetSameCoordinateMarker(qq, TempMarkerList)
                                            If reservedmarker > -1 Then
                                                ctr = reservedmarker
                                            End If
                                            aaa = TempMarkerList.Data1(ctr)
                                            bb = TempMarkerList.Data2(ctr)
                                        Else
                                            aaa = TempMarkerList.Data1(ctr)
                                            bb = TempMarkerList.Data2(ctr)
                                        End If
                                        idcounter = idcounter + 1
                                        TempMove.Add(idcounter, 1, pm, ctr, aaa, bb, 0, False, False)
                                        markershufflecounter = 0
                                        MoveMatrixUnitMarker(pm) = ctr
                                    End If
                                Loop
                            Else
                                ' The seed depends only on the search round and the game round, so
                                ' every unit in this search round gets the same draw, and the draw
                                ' repeats across calls in the same game round.
                                myrand = New Random(moveroundcounter + game.Data.Round * 4002)
                                randommarkerav = myrand.Next(0, 100000) / 100000

                                ' The double square root pulls the threshold toward 1. For
                                ' example, 0.0625 becomes 0.5 and 0.5 becomes about 0.84. Half the
                                ' time the threshold is set to exactly 1, which selects the plan
                                ' at the last index.
                                randommarkerav = Math.Sqrt(Math.Sqrt(randommarkerav))

                                If Rnd() > 0.5 Then
                                    randommarkerav = 1
                                End If

                                ' This is the chance to copy the unit's own entry from the chosen
                                ' plan. Starting from 1/(n+1), for example 0.1 with 9 slots, it
                                ' becomes 0.55 half the time, a fresh random value a quarter of
                                ' the time, and stays at 0.1 otherwise.
                                randommarkerav2 = 1 / (1 + MoveMatrixCounter)
                                If Rnd() < 0.5 Then
                                    randommarkerav2 = (randommarkerav2 + 1) / 2
                                Else
                                    If Rnd() < 0.5 Then
                                        randommarkerav2 = Rnd()
                                    End If
                                End If
                                ' Plans are walked from the last index down, and the first one
                                ' whose normalised score is at or below the threshold is used.
                                ' Only one plan is used per unit, because of the Exit For below.
                                For historymovenr = HistoryScoreList.Counter To 0 Step -1
                                    qqq = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                    ' Scores are scaled between the entry at index 0 and the entry
                                    ' at the last index. For example, with weights 100, 150 and
                                    ' 200 the ratios are 0, 0.5 and 1, so a threshold of 0.7
                                    ' selects the plan weighted 150.
                                    scoreratio = (HistoryScoreList.Weight(historymovenr) - HistoryScoreList.Weight(0)) / qqq
                                    If scoreratio <= randommarkerav Then
                                        markerh = HistoryScoreList.Id(historymovenr)
                                        idcounter = idcounter + 1
                                        ' The FindNr call is given this slot as its second
                                        ' argument. Its result is the entry index that is copied
                                        ' into TempMove below.
                                        If Rnd() < randommarkerav2 Then
                                            markerv = HistoryMove(markerh).FindNr(-1, pm, -1, -1, -1, -1)
                                            AddLog("COPY SELF EXISTING")

                                        Else


                                            ' Otherwise, 70% of the time the unit borrows from a
                                            ' random entry of the plan. The other 30% of the time
                                            ' it takes a random marker from its own list.
                                            If Rnd() < 0.7 Then
                                                markerv = Int((HistoryMove(markerh).Counter + 1) * Rnd())
                                                ' Borrowing only happens between units of the same
                                                ' category, so the borrowed marker index refers to
                                                ' the same list. For a different category, the unit
                                                ' falls back to its own entry in the plan.
                                                If game.Data.UnitObj(MoveMatrixUnit(HistoryMove(markerh).Data1(markerv))).TempCategory = game.Data.UnitObj(qq).TempCategory Then
                                                    If Rnd() < 0.5 And game.Data.UnitObj(qq).TempCategory = 1 Then
                                                        ' Half the time for category 1, every category-1
                                                        ' slot sharing this unit's Historical value (when
                                                        ' that value is not -1) is pointed at a marker on
                                                        ' the borrowed entry's target. This includes the
                                                        ' current unit. Each slot gets its own draw from
                                                        ' GetRandomSameTarget and is kept only if it can
                                                        ' reach that marker or stands on it. markerv still
                                                        ' points at the borrowed entry, so the current unit
                                                        ' also receives that entry below.
                                                        For u = 1 To MoveMatrixCounter
                                                            If game.Data.UnitObj(MoveMatrixUnit(u)).TempCategory = 1 Then
                                                                If game.Data.UnitObj(MoveMatrixUnit(pm)).Historical = game.Data.UnitObj(MoveMatrixUnit(u)).Historical And game.Data.UnitObj(MoveMatrixUnit(u)).Historical > -1 Then
                                                                    reservedmarker = GetRandomSameTarget(HistoryMove(markerh), HistoryMove(markerh).Data2(markerv), u, MoveMatrixUnit(u))
                                                                    If reservedmarker > -1 Then
                                                                        If (MoveMatrix(u, TempMarkerList.Data1(reservedmarker), TempMarkerList.Data2(reservedmarker)) < 9999) Or ((game.Data.UnitObj(MoveMatrixUnit(u)).X = TempMarkerList.Data1(reservedmarker)) And (game.Data.UnitObj(MoveMatrixUnit(u)).Y = TempMarkerList.Data2(reservedmarker))) Then
                                                                            aaa = TempMarkerList.Data1(reservedmarker)
                                                                            bb = TempMarkerList.Data2(reservedmarker)
                                                                            TempMove.Add(idcounter, 1, u, reservedmarker, aaa, bb, 0, False, False)
                                                                            MoveMatrixUnitMarker(u) = reservedmarker
                                                                            AddLog("WHOLE HIS UNIT TAKE MARKER FROM OTHER")
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    Else
                                                        ' In the single-unit case the unit takes an
                                                        ' alternative on the borrowed marker's target. If it
                                                        ' cannot reach that marker, it copies its own entry
                                                        ' from the plan instead.
                                                        u = pm
                                                        reservedmarker = GetRandomSameTarget(HistoryMove(markerh), HistoryMove(markerh).Data2(markerv), u, MoveMatrixUnit(u))
                                                        If reservedmarker > -1 Then
                                                            If (MoveMatrix(u, TempMarkerList.Data1(reservedmarker), TempMarkerList.Data2(reservedmarker)) < 9999) Or ((game.Data.UnitObj(MoveMatrixUnit(u)).X = TempMarkerList.Data1(reservedmarker)) And (game.Data.UnitObj(MoveMatrixUnit(u)).Y = TempMarkerList.Data2(reservedmarker))) Then
                                                                aaa = TempMarkerList.Data1(reservedmarker)
                                                                bb = TempMarkerList.Data2(reservedmarker)
                                                                TempMove.Add(idcounter, 1, u, reservedmarker, aaa, bb, 0, False, False)
                                                                MoveMatrixUnitMarker(u) = reservedmarker
                                                                AddLog("SINGLE UNIT COPY MARKER")
                                                                ' This leaves the history loop directly, skipping
                                                                ' the common copy below, so the unit ends with just
                                                                ' this one entry.
                                                                Exit For
                                                            Else
                                                                markerv = HistoryMove(markerh).FindNr(-1, pm, -1, -1, -1, -1)
                                                            End If
                                                        End If
                                                    End If

                                                Else
                                                    markerv = HistoryMove(markerh).FindNr(-1, pm, -1, -1, -1, -1)
                                                End If
                                            Else
                                                ' A random pick with no reachability check. markerv
                                                ' is set to -1 so that nothing from the plan is
                                                ' added afterwards.
                                                ctr = Int(Rnd() * (TempMarkerList.Counter + 1))
                                                aaa = TempMarkerList.Data1(ctr)
                                                bb = TempMarkerList.Data2(ctr)
                                                idcounter = idcounter + 1
                                                TempMove.Add(idcounter, 1, pm, ctr, aaa, bb, 0, False, False)
                                                markershufflecounter = 0
                                                MoveMatrixUnitMarker(pm) = ctr
                                                markerv = -1
                                            End If
                                        End If
                                        ' The chosen entry's marker index, hex and Data5 are
                                        ' copied as they stand. A jittered hex from the earlier
                                        ' plan is therefore kept.
                                        If markerv > -1 Then
                                            TempMove.Add(idcounter, 1, pm, HistoryMove(markerh).Data2(markerv), HistoryMove(markerh).Data3(markerv), HistoryMove(markerh).Data4(markerv), HistoryMove(markerh).Data5(markerv), False, False)
                                            MoveMatrixUnitMarker(pm) = HistoryMove(markerh).Data2(markerv)
                                        End If

                                        Exit For
                                    End If
                                Next


                            End If
                        End If
                    End If

                End If
            Next

            ' A second pass adjusts only MoveMatrixUnitMarker, not TempMove. The plan that is
            ' scored is unchanged, but the adjusted markers are what gets saved if the plan wins.
            For pm = 1 To MoveMatrixCounter
                qq = MoveMatrixUnit(pm)
                ' About 10% of slots take the current marker of another same-category slot. A -1
                ' result, meaning no such slot or one with no marker yet, leaves the slot as it
                ' was.
                If qq > -1 And Rnd() > 0.9 Then
                    reservedmarker = GetSameTargetAsOtherUnit(pm, qq)
                    If reservedmarker > -1 Then
                        MoveMatrixUnitMarker(pm) = reservedmarker
                    End If
                End If
                If qq > -1 Then
                    TempMarkerList = Nothing

                    If game.Data.UnitObj(qq).TempCategory = 1 Then
                        TempMarkerList = MarkerList
                    End If

                    If game.Data.UnitObj(qq).TempCategory = 2 Then
                        TempMarkerList = ArtMarkerList
                    End If

                    If game.Data.UnitObj(qq).TempCategory = 5 Then
                        TempMarkerList = ArtMarkerList
                    End If

                    If game.Data.UnitObj(qq).TempCategory = 3 Then
                        TempMarkerList = AirMarkerList
                    End If

                    If game.Data.UnitObj(qq).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            TempMarkerList = EngineerMarkerList
                        Else
                            TempMarkerList = MarkerList
                        End If
                    End If

                    If IsNothing(TempMarkerList) = False Then
                        ' In corps stance 1, about 15% of non-air units are set to the marker on
                        ' their own hex.
                        If Rnd() < 0.15 And game.Data.UnitObj(qq).TempCategory <> 3 And CorpsStance(OpGroup) = 1 Then
                            reservedmarker = GetSameCoordinateMarker(qq, TempMarkerList)
                            If reservedmarker > -1 Then
                                MoveMatrixUnitMarker(pm) = reservedmarker
                            End If
                        End If
                    End If
                End If
            Next
            ' The plan is scored only from TempMove, so every slot's contribution comes from its
            ' entries there.
            CurrentScore = GetMoveScore(TempMove, False, False)
            AddLog("CurrentScore = " & Str(CurrentScore) & ", BestScore = " & Str(BestScore))
            ' A plan scoring exactly the current best is discarded, so the start value of -9999
            ' and repeats of the best score never enter the history.
            If CurrentScore <> BestScore Then
                HistoryMove(HistoryMoveCounter) = TempMove
                HistoryScoreList.Add(HistoryMoveCounter, CurrentScore, 0, 0, 0, 0, 0, False, False)
                HistoryScoreList.Sort()
                HistoryMoveCounter = HistoryMoveCounter + 1
                ' The score list keeps at most 51 entries. On
                ' overflow a random entry from the first half of the sorted list is dropped.
                ' HistoryMove still grows by one per stored plan, so it must hold as many plans as
                ' there are rounds.
                If HistoryScoreList.Counter > 50 Then
                    HistoryScoreList.Remove(HistoryScoreList.Id(CInt(Rnd() * HistoryScoreList.Counter * 0.5)))
                End If
                ' Only a strictly higher score replaces the best. The per-slot markers are
                ' snapshotted at that moment, because the next round overwrites
                ' MoveMatrixUnitMarker.
                If CurrentScore > BestScore Then
                    For pm = 1 To MoveMatrixCounter
                        TempMoveMatrixUnitMarker(pm) = MoveMatrixUnitMarker(pm)
                    Next
                    BestMove = TempMove
                    BestScore = CurrentScore

                End If
            End If

        Loop
        ' If no round beat -9999, BestMove is Nothing and MoveMatrixUnitMarker keeps whatever the
        ' last round wrote.
        If IsNothing(BestMove) = False Then
            For pm = 1 To MoveMatrixCounter
                MoveMatrixUnitMarker(pm) = TempMoveMatrixUnitMarker(pm)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the first marker lying on the unit's own hex. Otherwise it returns the passed
    ''' marker, which is also the result for categories outside 1–5. Category 4 always uses the
    ''' engineer list here, even when that list is empty.
    ''' </summary>
    Public Function GetMarkerForSelfTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer
        Dim a As Integer
        Dim MinimumMarkerDistance As Integer
        Dim closestenemyunit As Integer

        Dim tempmarkerlist As SimpleList
        If game.Data.UnitObj(Unr).TempCategory = 1 Then
            tempmarkerlist = MarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 2 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 5 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 3 Then
            tempmarkerlist = AirMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            tempmarkerlist = EngineerMarkerList
        End If
        If IsNothing(tempmarkerlist) = True Then
            Return TempMarker
        End If


        MinimumMarkerDistance = -1
        For a = 0 To tempmarkerlist.Counter
            If tempmarkerlist.Data1(a) = game.Data.UnitObj(Unr).X And tempmarkerlist.Data2(a) = game.Data.UnitObj(Unr).Y Then
                Return a
            End If
        Next
        Return TempMarker
    End Function
    ''' <summary>
    ''' Returns a random index among the markers lying exactly on (X, y) in the unit's category
    ''' list, or -1 when there are none. Random weights from 0 to 1000 are sorted and the first Id
    ''' is taken, so duplicates on a hex are chosen between at random. An empty engineer list gives
    ''' -1, because there is no fallback to the main list here.
    ''' </summary>
    Public Function GetMarkerForCoordinate(ByVal Unr As Integer, ByVal X As Integer, ByVal y As Integer) As Integer
        Dim a As Integer
        Dim MinimumMarkerDistance As Integer
        Dim slist As SimpleList
        Dim tempscore As Integer

        Dim tempmarkerlist As SimpleList
        If game.Data.UnitObj(Unr).TempCategory = 1 Then
            tempmarkerlist = MarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 2 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 5 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 3 Then
            tempmarkerlist = AirMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            tempmarkerlist = EngineerMarkerList
        End If
        If IsNothing(tempmarkerlist) = True Then
            Return -1
        End If


        MinimumMarkerDistance = -1
        slist = New SimpleList()
        For a = 0 To tempmarkerlist.Counter
            If tempmarkerlist.Data1(a) = X And tempmarkerlist.Data2(a) = y Then
                ' Each match gets a random weight, so after sorting, the first Id is a random
                ' match rather than always the same one.
                slist.Add(a, CInt(Rnd() * 1000), 0, 0, 0, 0, 0, True, False)
            End If
        Next
        slist.Sort()
        If slist.Counter > -1 Then
            Return slist.Id(0)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Takes a move-matrix slot rather than a unit. It returns the marker whose recorded target hex
    ''' (Data3/Data4) is (X, y) and whose move cost from that slot is lowest after a little noise,
    ''' or -1 when none qualifies.
    ''' </summary>
    Public Function GetClosestMarkerForCoordinateTarget(ByVal movematrixnr As Integer, ByVal X As Integer, ByVal y As Integer) As Integer
        Dim a As Integer
        Dim MinimumMarkerDistance As Integer
        Dim slist As SimpleList
        Dim tempscore As Integer

        Dim unr As Integer
        unr = MoveMatrixUnit(movematrixnr)
        Dim tempmarkerlist As SimpleList
        If game.Data.UnitObj(unr).TempCategory = 1 Then
            tempmarkerlist = MarkerList
        End If
        If game.Data.UnitObj(unr).TempCategory = 2 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(unr).TempCategory = 5 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(unr).TempCategory = 3 Then
            tempmarkerlist = AirMarkerList
        End If
        If game.Data.UnitObj(unr).TempCategory = 4 Then
            tempmarkerlist = EngineerMarkerList
        End If
        If IsNothing(tempmarkerlist) = True Then
            Return -1
        End If


        MinimumMarkerDistance = -1
        slist = New SimpleList()
        For a = 0 To tempmarkerlist.Counter
            ' Only markers costing less than 0.66 × the unit's lowest AP are considered.
            ' Unreachable markers, whose cost is at least 9999, are excluded by this limit
            ' whenever 0.66 × the AP is 9999 or less.
            If tempmarkerlist.Data3(a) = X And tempmarkerlist.Data4(a) = y And MoveMatrix(movematrixnr, tempmarkerlist.Data1(a), tempmarkerlist.Data2(a)) < (game.HandyFunctionsObj.GetLowestAp(unr, False) * 0.66) Then
                tempscore = MoveMatrix(movematrixnr, tempmarkerlist.Data1(a), tempmarkerlist.Data2(a))
                ' The noise keeps 80–100% of the cost. For example, a cost of 30 scores between 24
                ' and 30, so markers 30 and 26 apart in cost can swap order.
                tempscore = tempscore * 0.8 + tempscore * Rnd() * 0.2
                slist.Add(a, tempscore, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        slist.Sort()
        If slist.Counter > -1 Then
            Return slist.Id(0)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Ranks the Weight-1 markers by distance from the unit times a penalty factor, plus a random
    ''' 0–10, and returns the lowest-ranked marker. It returns -1 when there is no list or no
    ''' Weight-1 marker.
    ''' </summary>
    Public Function GetMarkerForClosestEnemy(ByVal Unr As Integer, ByVal AverageSupplyPercentage As Integer) As Integer
        Dim a As Integer
        Dim MinimumMarkerDistance As Integer
        Dim slist As SimpleList
        Dim distance As Integer

        Dim tempmarkerlist As SimpleList
        If game.Data.UnitObj(Unr).TempCategory = 1 Then
            tempmarkerlist = MarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 2 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 5 Then
            tempmarkerlist = ArtMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 3 Then
            tempmarkerlist = AirMarkerList
        End If
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            tempmarkerlist = EngineerMarkerList
        End If
        If IsNothing(tempmarkerlist) = True Then
            Return -1
        End If

        MinimumMarkerDistance = -1
        slist = New SimpleList()
        For a = 0 To tempmarkerlist.Counter
            If tempmarkerlist.Weight(a) = 1 Then
                MinimumMarkerDistance = game.HandyFunctionsObj.Distance(tempmarkerlist.Data1(a), tempmarkerlist.Data2(a), 0, game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, 0, 99)
                ' When the group's supply is below 40% and the marker records a target hex, the
                ' factor depends on how close that target is to a supplied hex: 10 within 1 hex,
                ' STRATEGY_MOVEDIVIDER within 2 hexes, and 50 otherwise. Markers with a Data3 of
                ' -1 use the bottleneck tiers instead.
                If AverageSupplyPercentage < 40 And tempmarkerlist.Data3(a) > -1 Then
                    If DistanceFromSuppliedHex(tempmarkerlist.Data3(a), tempmarkerlist.Data4(a)) <= 1 Then
                        slist.Add(a, (MinimumMarkerDistance * 10) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    ElseIf DistanceFromSuppliedHex(tempmarkerlist.Data3(a), tempmarkerlist.Data4(a)) <= 2 Then
                        slist.Add(a, (MinimumMarkerDistance * STRATEGY_MOVEDIVIDER) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    Else
                        slist.Add(a, (MinimumMarkerDistance * 50) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    End If
                Else
                    ' Higher BottleNeckMatrix values give smaller factors. For example, at
                    ' distance 4 a value of 40 ranks about 40, a value of 8 ranks about 100, and a
                    ' value of 3 ranks about 200, so such a marker usually loses to a
                    ' closer-scoring one.
                    If BottleNeckMatrix(tempmarkerlist.Data1(a), tempmarkerlist.Data2(a)) > 35 Then
                        slist.Add(a, (MinimumMarkerDistance * 10) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    ElseIf BottleNeckMatrix(tempmarkerlist.Data1(a), tempmarkerlist.Data2(a)) > STRATEGY_MOVEDIVIDER Then
                        slist.Add(a, (MinimumMarkerDistance * 15) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    ElseIf BottleNeckMatrix(tempmarkerlist.Data1(a), tempmarkerlist.Data2(a)) > 10 Then
                        slist.Add(a, (MinimumMarkerDistance * STRATEGY_MOVEDIVIDER) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    ElseIf BottleNeckMatrix(tempmarkerlist.Data1(a), tempmarkerlist.Data2(a)) > 5 Then
                        slist.Add(a, (MinimumMarkerDistance * 25) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    Else
                        slist.Add(a, (MinimumMarkerDistance * 50) + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next
        ' The Id of the first entry after sorting is returned as the preferred marker.
        slist.Sort()
        If slist.Counter > -1 Then
            Return slist.Id(0)
        Else
            Return -1
        End If
    End Function
End Class
