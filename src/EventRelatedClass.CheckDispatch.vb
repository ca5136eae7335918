Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs the event-script check named by code t1 and returns its answer as text. val1 to val4
    ''' are passed on unchanged to every check except code 212, which gets val2 as a number, and
    ''' code 262, which uses enr instead. A code with no branch returns "-1".
    ''' </summary>
    Public Function DoCheck(ByVal t1 As Integer, ByVal val1 As String, ByVal val2 As String, ByVal val3 As String, ByVal val4 As String, Optional ByVal enr As Integer = -1) As String
        ' Codes are split first at 50 and 100, then into blocks of ten, and from 150 upward into
        ' blocks of twenty. Each block runs only after its range test passes. A new code must go
        ' inside the block whose bounds contain it. In any other block it is never reached, and
        ' the call falls through to "-1".
        If t1 < 50 Then
            ' Codes 1 to 9. Zero and any negative code also enter this block, match nothing and
            ' return "-1".
            If t1 < 10 Then
                ' Str writes a non-negative number with a leading space where the sign would go,
                ' so Trim is needed. Str(5) gives " 5" and the script receives "5", while Str(-3)
                ' is already "-3". Str also always uses a period as the decimal separator, so
                ' fractional results do not depend on the machine's culture.
                If t1 = 1 Then Return Trim(Str(CheckTurn(val1, val2, val3, val4)))
                ' Each If here ends in Return, so once a code matches, no later test in the block
                ' is evaluated. A second test for a code already listed would never run, because
                ' the first match returns before reaching it.
                If t1 = 2 Then Return Trim(Str(CheckHexOwner(val1, val2, val3, val4)))
                If t1 = 3 Then Return Trim(Str(CheckRound(val1, val2, val3, val4)))
                If t1 = 4 Then Return Trim(Str(CheckRegimeMorale(val1, val2, val3, val4)))
                If t1 = 5 Then Return Trim(Str(CheckWinner(val1, val2, val3, val4)))
                If t1 = 6 Then Return Trim(Str(CheckWar(val1, val2, val3, val4)))
                If t1 = 7 Then Return Trim(Str(CheckPeace(val1, val2, val3, val4)))
                If t1 = 8 Then Return Trim(Str(CheckUnitsFrom(val1, val2, val3, val4)))
                ' Code 9 closes this block. t1 = 9 passes t1 < 50 and t1 < 10 and matches here,
                ' while t1 = 10 fails t1 < 10 and moves on to the next ElseIf.
                If t1 = 9 Then Return Trim(Str(CheckOtherPeoplePP(val1, val2, val3, val4)))
            ElseIf t1 < 20 Then
                ' Trace for t1 = 15: it passes t1 < 50, fails t1 < 10, then passes t1 < 20 and
                ' enters this block. It fails the tests for 10 to 14 and returns at the test for
                ' 15.
                If t1 = 10 Then Return Trim(Str(CheckRandomPercent(val1, val2, val3, val4)))
                If t1 = 11 Then Return Trim(Str(CheckLT(val1, val2, val3, val4)))
                If t1 = 12 Then Return Trim(Str(CheckSprite(val1, val2, val3, val4)))
                If t1 = 13 Then Return Trim(Str(CheckSlot(val1, val2, val3, val4)))
                If t1 = 14 Then Return Trim(Str(CheckMapWidth(val1, val2, val3, val4)))
                If t1 = 15 Then Return Trim(Str(CheckMapHeight(val1, val2, val3, val4)))
                If t1 = 16 Then Return Trim(Str(CheckYear(val1, val2, val3, val4)))
                If t1 = 17 Then Return Trim(Str(CheckMonth(val1, val2, val3, val4)))
                If t1 = 18 Then Return Trim(Str(CheckDay(val1, val2, val3, val4)))
                ' Every code from 10 to 19 has a branch here. A code in this range can only
                ' produce "-1" if its own check returns -1, since none of them falls through.
                If t1 = 19 Then Return Trim(Str(CheckifAI(val1, val2, val3, val4)))
            ElseIf t1 < 30 Then
                ' Trace for t1 = 23: it passes t1 < 50, fails t1 < 10 and t1 < 20, then passes t1
                ' < 30. After three failed equality tests it returns the formatted result of
                ' CheckSupplyNeeded.
                If t1 = 20 Then Return Trim(Str(CheckPolPts(val1, val2, val3, val4)))
                If t1 = 21 Then Return Trim(Str(CheckVP(val1, val2, val3, val4)))
                If t1 = 22 Then Return Trim(Str(CheckDiffDate(val1, val2, val3, val4)))
                If t1 = 23 Then Return Trim(Str(CheckSupplyNeeded(val1, val2, val3, val4)))
                If t1 = 24 Then Return Trim(Str(CheckHQFor(val1, val2, val3, val4)))
                If t1 = 25 Then Return Trim(Str(CheckSpecificPPLprod(val1, val2, val3, val4)))
                If t1 = 26 Then Return Trim(Str(CheckLocType(val1, val2, val3, val4)))
                If t1 = 27 Then Return Trim(Str(CheckHasActionCard(val1, val2, val3, val4)))
                If t1 = 28 Then Return Trim(Str(CheckDiplomaticBlock(val1, val2, val3, val4)))
                ' Code 29 is the last in the 20 to 29 block. All ten codes here pass their result
                ' through Str and Trim, so each answer reaches the script as plain digits, with a
                ' minus sign only when negative.
                If t1 = 29 Then Return Trim(Str(CheckSleep(val1, val2, val3, val4)))
            ElseIf t1 < 40 Then
                ' Trace for t1 = 34: it fails t1 < 10, t1 < 20 and t1 < 30, then passes t1 < 40.
                ' It returns at the fifth equality test in this block.
                If t1 = 30 Then Return Trim(Str(CheckHistoryHasActionCard(val1, val2, val3, val4)))
                If t1 = 31 Then Return Trim(Str(Checksftypeinarea(val1, val2, val3, val4)))
                If t1 = 32 Then Return Trim(Str(Checkpowerpointsinarea(val1, val2, val3, val4)))
                If t1 = 33 Then Return Trim(Str(Checksftypeinxy(val1, val2, val3, val4)))
                If t1 = 34 Then Return Trim(Str(CheckRegimeKills(val1, val2, val3, val4)))
                If t1 = 35 Then Return Trim(Str(CheckRegimeLosses(val1, val2, val3, val4)))
                If t1 = 36 Then Return Trim(Str(CheckRegimeProduction(val1, val2, val3, val4)))
                If t1 = 37 Then Return Trim(Str(CheckRegimeCount(val1, val2, val3, val4)))
                If t1 = 38 Then Return Trim(Str(CheckIfNeighbour(val1, val2, val3, val4)))
                ' Codes 30 to 39 are all formatted with Str and Trim. None of the ten checks here
                ' returns text directly.
                If t1 = 39 Then Return Trim(Str(CheckDistance(val1, val2, val3, val4)))
            ElseIf t1 < 50 Then
                ' The outer test already limits t1to below 50, so any code from 40 to 49 that
                ' fails the four earlier range tests always enters this final nested block.
                If t1 = 40 Then Return Trim(Str(Checksftypegroupinxy(val1, val2, val3, val4)))
                If t1 = 41 Then Return Trim(Str(CheckResearch(val1, val2, val3, val4)))
                If t1 = 42 Then Return Trim(Str(CheckAISpeed(val1, val2, val3, val4)))
                If t1 = 43 Then Return Trim(Str(CheckTotalUnits(val1, val2, val3, val4)))
                If t1 = 44 Then Return Trim(Str(CheckUnitOwner(val1, val2, val3, val4)))
                If t1 = 45 Then Return Trim(Str(CheckUnitHQ(val1, val2, val3, val4)))
                If t1 = 46 Then Return Trim(Str(CheckUnitX(val1, val2, val3, val4)))
                If t1 = 47 Then Return Trim(Str(CheckUnitY(val1, val2, val3, val4)))
                If t1 = 48 Then Return Trim(Str(CheckUnithistorical(val1, val2, val3, val4)))
                ' Code 49 is the highest code below 50. t1 = 50 fails the outer t1 < 50 test and
                ' is handled by the second tier instead.
                If t1 = 49 Then Return Trim(Str(CheckUnitishq(val1, val2, val3, val4)))
            End If
        ElseIf t1 < 100 Then
            ' The second tier, codes 50 to 99, repeats the nested pattern with ranges ending at
            ' 60, 70, 80, 90 and 100. Trace for t1 = 57: it fails t1 < 50, passes t1 < 100 and t1
            ' < 60, and returns CheckClosestCommanderUnit's formatted result.
            If t1 < 60 Then
                If t1 = 50 Then Return Trim(Str(CheckRelation(val1, val2, val3, val4)))
                ' Code 51 passes its four strings unchanged, like every check in this block. Only
                ' the formatting of the result differs between branches.
                If t1 = 51 Then Return Trim(Str(CheckUnitInHqChain(val1, val2, val3, val4)))
                ' Order inside a block does not matter, because each test is an exact match. 53
                ' before 52 here, and 181 before 180 further down, behave the same as numeric
                ' order.
                If t1 = 53 Then Return Trim(Str(CheckUnitHQPower(val1, val2, val3, val4)))
                If t1 = 52 Then Return Trim(Str(CheckUnitCommanderStaffPercent(val1, val2, val3, val4)))
                ' Codes 54 to 57 follow 52 and 53 and are formatted with Str. In this block only
                ' 58 and 59 skip that formatting.
                If t1 = 54 Then Return Trim(Str(CheckFirstUnitWithHistoricalNr(val1, val2, val3, val4)))
                If t1 = 55 Then Return Trim(Str(CheckLocTypeXY(val1, val2, val3, val4)))
                If t1 = 56 Then Return Trim(Str(CheckStrucPtsXY(val1, val2, val3, val4)))
                If t1 = 57 Then Return Trim(Str(CheckClosestCommanderUnit(val1, val2, val3, val4)))
                ' Checks whose result is already text are returned as they stand, without Trim.
                ' Any leading or trailing spaces they produce reach the script unchanged.
                If t1 = 58 Then Return CheckStringlist(val1, val2, val3, val4)
                If t1 = 59 Then Return CheckStringReplace(val1, val2, val3, val4)
            ElseIf t1 < 70 Then
                ' Block 60 to 69 mixes formats. Codes 62 and 69 return the check's string
                ' directly, while the other eight go through Str and Trim.
                If t1 = 60 Then Return Trim(Str(CheckRegimeVar(val1, val2, val3, val4)))
                If t1 = 61 Then Return Trim(Str(CheckCommanderTempVar(val1, val2, val3, val4)))
                If t1 = 62 Then Return CheckCommanderDescript(val1, val2, val3, val4)
                If t1 = 63 Then Return Trim(Str(CheckCommanderXP(val1, val2, val3, val4)))
                If t1 = 64 Then Return Trim(Str(CheckStringListRows(val1, val2, val3, val4)))
                If t1 = 65 Then Return Trim(Str(CheckStringListCols(val1, val2, val3, val4)))
                If t1 = 66 Then Return Trim(Str(CheckStringListLastID(val1, val2, val3, val4)))
                If t1 = 67 Then Return Trim(Str(CheckUnitRdn(val1, val2, val3, val4)))
                If t1 = 68 Then Return Trim(Str(CheckUnitSFType(val1, val2, val3, val4)))
                ' Code 69 receives all four values like the other checks, and its string result is
                ' returned without Str or Trim.
                If t1 = 69 Then Return ReturnCRLF(val1, val2, val3, val4)
            ElseIf t1 < 80 Then
                ' Between 70 and 79 only code 70 returns its check's text directly. Codes 71 to 79
                ' all format a result through Str.
                If t1 = 70 Then Return CheckUnitName(val1, val2, val3, val4)
                If t1 = 71 Then Return Trim(Str(CheckRegimeUnitsMorale(val1, val2, val3, val4)))
                If t1 = 72 Then Return Trim(Str(CheckRegimeUnitsExperience(val1, val2, val3, val4)))
                If t1 = 73 Then Return Trim(Str(CheckUnittempOwner(val1, val2, val3, val4)))
                If t1 = 74 Then Return Trim(Str(CheckPreDef(val1, val2, val3, val4)))
                If t1 = 75 Then Return Trim(Str(CheckUnitPower(val1, val2, val3, val4)))
                If t1 = 76 Then Return Trim(Str(CheckSpecialType(val1, val2, val3, val4)))
                If t1 = 77 Then Return Trim(Str(CheckSpecialsprite(val1, val2, val3, val4)))
                If t1 = 78 Then Return Trim(Str(CheckUnitSelectable(val1, val2, val3, val4)))
                If t1 = 79 Then Return Trim(Str(CheckDistanceClosestEnemyHex(val1, val2, val3, val4)))
            ElseIf t1 < 90 Then
                ' Block 80 to 89 has two direct text results, 84 and 89. Trace for t1 = 84: it
                ' passes t1 < 100, fails t1 < 60, t1 < 70 and t1 < 80, and passes t1 < 90 before
                ' matching.
                If t1 = 80 Then Return Trim(Str(CheckEnemyTroopsCloseBy(val1, val2, val3, val4)))
                If t1 = 81 Then Return Trim(Str(CheckUnitmor(val1, val2, val3, val4)))
                If t1 = 82 Then Return Trim(Str(CheckSFTypeAllHP(val1, val2, val3, val4)))
                If t1 = 83 Then Return Trim(Str(CheckSFTypePower(val1, val2, val3, val4)))
                If t1 = 84 Then Return CheckSFTypedescription(val1, val2, val3, val4)
                If t1 = 85 Then Return Trim(Str(CheckSFTypeHP(val1, val2, val3, val4)))
                If t1 = 86 Then Return Trim(Str(CheckSFTypeMoveType(val1, val2, val3, val4)))
                If t1 = 87 Then Return Trim(Str(CheckSFTypeMoveRedux(val1, val2, val3, val4)))
                If t1 = 88 Then Return Trim(Str(CheckSFTypeModelLastState(val1, val2, val3, val4)))
                If t1 = 89 Then Return CheckSFTypelogo(val1, val2, val3, val4)
            ElseIf t1 < 100 Then
                ' All ten codes from 90 to 99 go through Str and Trim. This is the last nested
                ' range test, because t1 = 100 already fails the outer t1 < 100 test.
                If t1 = 90 Then Return Trim(Str(CheckSFTypeMark(val1, val2, val3, val4)))
                If t1 = 91 Then Return Trim(Str(CheckItemTypeCost(val1, val2, val3, val4)))
                If t1 = 92 Then Return Trim(Str(CheckSFTypeFuelUse(val1, val2, val3, val4)))
                If t1 = 93 Then Return Trim(Str(CheckGameVar(val1, val2, val3, val4)))
                If t1 = 94 Then Return Trim(Str(CheckTempVar(val1, val2, val3, val4)))
                If t1 = 95 Then Return Trim(Str(CheckRegimePeople(val1, val2, val3, val4)))
                If t1 = 96 Then Return Trim(Str(CheckSFTypeVar(val1, val2, val3, val4)))
                If t1 = 97 Then Return Trim(Str(CheckSFTypeItem(val1, val2, val3, val4)))
                If t1 = 98 Then Return Trim(Str(Checkhexvp(val1, val2, val3, val4)))
                If t1 = 99 Then Return Trim(Str(CheckDipOffer(val1, val2, val3, val4)))
            End If
        ElseIf t1 < 110 Then
            ' From 100 upward each block is flat: one range test, then the equality tests.
            If t1 = 100 Then Return Trim(Str(CheckProduction(val1, val2, val3, val4)))
            ' Trace for t1 = 101: it fails t1 < 50 and t1 < 100, passes t1 < 110, fails the test
            ' for 100 and matches here. All ten codes from 100 to 109 return a formatted number.
            If t1 = 101 Then Return Trim(Str(CheckDefinedArea(val1, val2, val3, val4)))
            If t1 = 102 Then Return Trim(Str(CheckHexPeople(val1, val2, val3, val4)))
            If t1 = 103 Then Return Trim(Str(CheckRegimeProducingPP(val1, val2, val3, val4)))
            If t1 = 104 Then Return Trim(Str(CheckNonSleepReg(val1, val2, val3, val4)))
            If t1 = 105 Then Return Trim(Str(CheckAIGetFriendlyStrength(val1, val2, val3, val4)))
            If t1 = 106 Then Return Trim(Str(CheckAIGetEnemyStrength(val1, val2, val3, val4)))
            If t1 = 107 Then Return Trim(Str(CheckAIGetEnemyEntrench(val1, val2, val3, val4)))
            If t1 = 108 Then Return Trim(Str(CheckCalcPercent(val1, val2, val3, val4)))
            If t1 = 109 Then Return Trim(Str(CheckLocCounter(val1, val2, val3, val4)))
        ElseIf t1 < 120 Then
            ' Trace for t1 = 117: it fails t1 < 50, t1 < 100 and t1 < 110, then passes t1 < 120.
            ' It reaches the test for 117 after seven failed equality tests.
            If t1 = 110 Then Return Trim(Str(CheckLocX(val1, val2, val3, val4)))
            If t1 = 111 Then Return Trim(Str(CheckLocY(val1, val2, val3, val4)))
            If t1 = 112 Then Return Trim(Str(CheckAISeaTarget(val1, val2, val3, val4)))
            If t1 = 113 Then Return Trim(Str(CheckMaxFuelUsed(val1, val2, val3, val4)))
            If t1 = 114 Then Return Trim(Str(CheckCanLocProduce(val1, val2, val3, val4)))
            ' Codes 115 and 116 are the only direct text results between 110 and 119. The string
            ' each check returns is passed straight back.
            If t1 = 115 Then Return CheckHexName(val1, val2, val3, val4)
            If t1 = 116 Then Return CheckLocName(val1, val2, val3, val4)
            If t1 = 117 Then Return Trim(Str(CheckHexLocNr(val1, val2, val3, val4)))
            If t1 = 118 Then Return Trim(Str(CheckHexUnitCounter(val1, val2, val3, val4)))
            If t1 = 119 Then Return Trim(Str(CheckHexUnit(val1, val2, val3, val4)))
        ElseIf t1 < 130 Then
            ' Block 120 to 129 has one direct text result, 123. The other nine codes are formatted
            ' through Str.
            If t1 = 120 Then Return Trim(Str(CheckStringLength(val1, val2, val3, val4)))
            If t1 = 121 Then Return Trim(Str(CheckUnitStaffPercent(val1, val2, val3, val4)))
            If t1 = 122 Then Return Trim(Str(CheckSFTypeRatio(val1, val2, val3, val4)))
            If t1 = 123 Then Return CheckSFTypeName(val1, val2, val3, val4)
            If t1 = 124 Then Return Trim(Str(CheckRoadType(val1, val2, val3, val4)))
            If t1 = 125 Then Return Trim(Str(CheckRiverType(val1, val2, val3, val4)))
            If t1 = 126 Then Return Trim(Str(CheckBridgeType(val1, val2, val3, val4)))
            If t1 = 127 Then Return Trim(Str(CheckHisVar(val1, val2, val3, val4)))
            If t1 = 128 Then Return Trim(Str(CheckUnitRecon(val1, val2, val3, val4)))
            If t1 = 129 Then Return Trim(Str(CheckRoadTypeSpecific(val1, val2, val3, val4)))
        ElseIf t1 < 140 Then
            ' Codes 130 to 139 all format their result through Str. Each of these ten checks gets
            ' val1 to val4 exactly as the caller passed them.
            If t1 = 130 Then Return Trim(Str(CheckHistoricalUnitAverageXP(val1, val2, val3, val4)))
            If t1 = 131 Then Return Trim(Str(CheckRandomStringlist(val1, val2, val3, val4)))
            If t1 = 132 Then Return Trim(Str(CheckFindInStringlist(val1, val2, val3, val4)))
            If t1 = 133 Then Return Trim(Str(CheckTotalHistoricalUnits(val1, val2, val3, val4)))
            If t1 = 134 Then Return Trim(Str(CheckGetHistoricalUnit(val1, val2, val3, val4)))
            If t1 = 135 Then Return Trim(Str(CheckHistoricalUnitRegime(val1, val2, val3, val4)))
            If t1 = 136 Then Return Trim(Str(CheckPeopleUnderHQ(val1, val2, val3, val4)))
            If t1 = 137 Then Return Trim(Str(CheckHistoricalUnitPeople(val1, val2, val3, val4)))
            If t1 = 138 Then Return Trim(Str(CheckHistoricalUnitType(val1, val2, val3, val4)))
            If t1 = 139 Then Return Trim(Str(CheckHistoricalUnitOfficer(val1, val2, val3, val4)))
        ElseIf t1 < 150 Then
            ' Block 140 to 149 has one direct text result, 143. Codes 141 and 142 are numeric
            ' results like their neighbours, so they get the same period decimal formatting.
            If t1 = 140 Then Return Trim(Str(CheckCompareString(val1, val2, val3, val4)))
            If t1 = 141 Then Return Trim(Str(CheckMin(val1, val2, val3, val4)))
            If t1 = 142 Then Return Trim(Str(CheckMax(val1, val2, val3, val4)))
            If t1 = 143 Then Return CheckHistoricalUnitName(val1, val2, val3, val4)
            If t1 = 144 Then Return Trim(Str(CheckHistoricalUnitSubparts(val1, val2, val3, val4)))
            If t1 = 145 Then Return Trim(Str(CheckTotalSupplyUse(val1, val2, val3, val4)))
            If t1 = 146 Then Return Trim(Str(CheckUnitAP(val1, val2, val3, val4)))
            If t1 = 147 Then Return Trim(Str(CheckPbemPlayer(val1, val2, val3, val4)))
            If t1 = 148 Then Return Trim(Str(CheckDrawGame(val1, val2, val3, val4)))
            ' Code 149 ends the last ten-code block. t1 = 150 fails t1 < 150 and continues to the
            ' twenty-code block below.
            If t1 = 149 Then Return Trim(Str(CheckTotalActioncards(val1, val2, val3, val4)))
        ElseIf t1 < 170 Then
            ' From here the blocks cover twenty codes each instead of ten.
            If t1 = 150 Then Return Trim(Str(CheckAICombatMod(val1, val2, val3, val4)))
            ' Trace for t1 = 160: it fails every range test up to t1 < 150, passes t1 < 170, and
            ' after ten failed equality tests returns CheckLibVarGlobal's text. In this block,
            ' codes 154, 160, 163 and 164 return text directly, and the other sixteen use Str.
            If t1 = 151 Then Return Trim(Str(CheckIsUnitAPreDef(val1, val2, val3, val4)))
            If t1 = 152 Then Return Trim(Str(Checkrulevar(val1, val2, val3, val4)))
            If t1 = 153 Then Return Trim(Str(CheckUnitXP(val1, val2, val3, val4)))
            If t1 = 154 Then Return CheckGetCommanderName(val1, val2, val3, val4)
            If t1 = 155 Then Return Trim(Str(CheckFindCommanderName(val1, val2, val3, val4)))
            If t1 = 156 Then Return Trim(Str(CheckUnitHQChanged(val1, val2, val3, val4)))
            If t1 = 157 Then Return Trim(Str(CheckHistoricalUnitAirNavy(val1, val2, val3, val4)))
            If t1 = 158 Then Return Trim(Str(CheckHexLocationProperty(val1, val2, val3, val4)))
            If t1 = 159 Then Return Trim(Str(CheckStringlistID(val1, val2, val3, val4)))
            If t1 = 160 Then Return CheckLibVarGlobal(val1, val2, val3, val4)
            If t1 = 161 Then Return Trim(Str(CheckGetEventPic(val1, val2, val3, val4)))
            If t1 = 162 Then Return Trim(Str(CheckGetSmallPic(val1, val2, val3, val4)))
            ' Codes 163 and 164 both return the check's string directly. Because they skip Str,
            ' any number inside that text is formatted by the check itself and not by Str's period
            ' separator.
            If t1 = 163 Then Return CheckGetCurrentDateString(val1, val2, val3, val4)
            If t1 = 164 Then Return CheckGetDateString(val1, val2, val3, val4)
            If t1 = 165 Then Return Trim(Str(CheckGetHistoricalIdByLib(val1, val2, val3, val4)))
            If t1 = 166 Then Return Trim(Str(CheckGetHistoricalIdForCommanderByLib(val1, val2, val3, val4)))
            If t1 = 167 Then Return Trim(Str(CheckGetPeopleByLib(val1, val2, val3, val4)))
            If t1 = 168 Then Return Trim(Str(CheckGetRegimeByLib(val1, val2, val3, val4)))
            If t1 = 169 Then Return Trim(Str(CheckGetSFTypeByLib(val1, val2, val3, val4)))
        ElseIf t1 < 190 Then
            ' Block 170 to 189 has twelve direct text results, more than any other block: codes
            ' 172 to 181, 186 and 189. A code near the end of this block, such as 189, passes up
            ' to twenty equality tests before it matches.
            If t1 = 170 Then Return Trim(Str(CheckGetEventByLib(val1, val2, val3, val4)))
            If t1 = 171 Then Return Trim(Str(CheckGetCardByLib(val1, val2, val3, val4)))
            If t1 = 172 Then Return CheckLibVarHistorical(val1, val2, val3, val4)
            If t1 = 173 Then Return CheckLibVarLandscape(val1, val2, val3, val4)
            If t1 = 174 Then Return CheckLibVarPeople(val1, val2, val3, val4)
            If t1 = 175 Then Return CheckLibVarRegime(val1, val2, val3, val4)
            If t1 = 176 Then Return CheckLibVarRiver(val1, val2, val3, val4)
            If t1 = 177 Then Return CheckLibVarRoad(val1, val2, val3, val4)
            If t1 = 178 Then Return CheckLibVarSFType(val1, val2, val3, val4)
            If t1 = 179 Then Return CheckLibVarLocType(val1, val2, val3, val4)
            If t1 = 181 Then Return CheckLibVarCommander(val1, val2, val3, val4)
            If t1 = 180 Then Return CheckLibVarHex(val1, val2, val3, val4)
            ' From 182 the block returns to Str formatting, apart from 186 and 189.
            If t1 = 182 Then Return Trim(Str(CheckSFTypeVisible(val1, val2, val3, val4)))
            If t1 = 183 Then Return Trim(Str(CheckSFTypeCounter(val1, val2, val3, val4)))
            If t1 = 184 Then Return Trim(Str(CheckSFTypeTheaterOrGroup(val1, val2, val3, val4)))
            If t1 = 185 Then Return Trim(Str(CheckHistoricalModel(val1, val2, val3, val4)))
            If t1 = 186 Then Return CheckRegimeName(val1, val2, val3, val4)
            If t1 = 187 Then Return Trim(Str(CheckUnitActivity(val1, val2, val3, val4)))
            If t1 = 188 Then Return Trim(Str(CheckGetPreDefByLib(val1, val2, val3, val4)))
            If t1 = 189 Then Return CheckGetTempString(val1, val2, val3, val4)
        ElseIf t1 < 210 Then
            ' Block 190 to 209 returns text directly at 198, 205, 207 and 208. The other sixteen
            ' codes are formatted through Str.
            If t1 = 190 Then Return Trim(Str(CheckPopupSkipped(val1, val2, val3, val4)))
            If t1 = 191 Then Return Trim(Str(CheckUnitVisibleToPlayer(val1, val2, val3, val4)))
            If t1 = 192 Then Return Trim(Str(CheckFow(val1, val2, val3, val4)))
            If t1 = 193 Then Return Trim(Str(CheckMoveOriginX(val1, val2, val3, val4)))
            If t1 = 194 Then Return Trim(Str(CheckMoveOriginY(val1, val2, val3, val4)))
            If t1 = 195 Then Return Trim(Str(CheckActionCardPPCost(val1, val2, val3, val4)))
            If t1 = 196 Then Return Trim(Str(CheckGetHistoricalUnitSlot(val1, val2, val3, val4)))
            If t1 = 197 Then Return Trim(Str(CheckActionCardTempVar(val1, val2, val3, val4)))
            If t1 = 198 Then Return CheckGetCardLib(val1, val2, val3, val4)
            If t1 = 199 Then Return Trim(Str(CheckGetCommanderPool(val1, val2, val3, val4)))
            ' Code 200 sits inside this block and not at the start of a new one, because the
            ' twenty-code blocks begin at 150, 170, 190, 210, 230 and 250.
            If t1 = 200 Then Return Trim(Str(CheckModulo(val1, val2, val3, val4)))
            If t1 = 201 Then Return Trim(Str(CheckSlotOwnerPercentage(val1, val2, val3, val4)))
            If t1 = 202 Then Return Trim(Str(CheckSlotNotInAIList(val1, val2, val3, val4)))
            If t1 = 203 Then Return Trim(Str(CheckSlotFirstXY(val1, val2, val3, val4)))
            If t1 = 204 Then Return Trim(Str(CheckAbs(val1, val2, val3, val4)))
            If t1 = 205 Then Return CheckSubString(val1, val2, val3, val4)
            If t1 = 206 Then Return Trim(Str(CheckRandomStringlist2(val1, val2, val3, val4)))
            If t1 = 207 Then Return CheckAppendString(val1, val2, val3, val4)
            If t1 = 208 Then Return CheckCapitalize(val1, val2, val3, val4)
            If t1 = 209 Then Return Trim(Str(CheckUnitEntr(val1, val2, val3, val4)))
        ElseIf t1 < 230 Then
            ' Trace for t1 = 212: it fails every range test up to t1 < 210, passes t1 < 230, and
            ' reaches the Val conversion below after two failed matches. In this block, codes 213,
            ' 215, 220, 224, 227 and 228 return text directly.
            If t1 = 210 Then Return Trim(Str(CheckImportStringList(val1, val2, val3, val4)))
            If t1 = 211 Then Return Trim(Str(CheckUnitIntegrity(val1, val2, val3, val4)))
            ' Only this code converts an argument before the call. Val reads the leading number in
            ' val2, so "12abc" gives 12, and empty or non-numeric text gives 0.
            If t1 = 212 Then Return Trim(Str(CheckUnitSupplyConsumption(val1, Val(val2), val3, val4)))
            ' Code 213 returns the check's string as it stands. Its neighbours 211 and 214 both go
            ' through Str.
            If t1 = 213 Then Return CheckKey(val1, val2, val3, val4)
            If t1 = 214 Then Return Trim(Str(CheckTextHeight(val1, val2, val3, val4)))
            If t1 = 215 Then Return CheckUDSKey(val1, val2, val3, val4)
            If t1 = 216 Then Return Trim(Str(CheckAreaslotWaterLevel(val1, val2, val3, val4)))
            If t1 = 217 Then Return Trim(Str(CheckAreaslotSpecial(val1, val2, val3, val4)))
            If t1 = 218 Then Return Trim(Str(CheckSqrt(val1, val2, val3, val4)))
            If t1 = 219 Then Return Trim(Str(CheckRandomNumber(val1, val2, val3, val4)))
            If t1 = 220 Then Return CheckStringlistQuick(val1, val2, val3, val4)
            If t1 = 221 Then Return Trim(Str(CheckAreaCount(val1, val2, val3, val4)))
            If t1 = 222 Then Return Trim(Str(CheckPercentage(val1, val2, val3, val4)))
            If t1 = 223 Then Return Trim(Str(CheckNeighbour(val1, val2, val3, val4)))
            If t1 = 224 Then Return CheckStringPart(val1, val2, val3, val4)
            If t1 = 225 Then Return Trim(Str(CheckStringPartCounter(val1, val2, val3, val4)))
            If t1 = 226 Then Return Trim(Str(CheckSqrt2(val1, val2, val3, val4)))
            ' Code 227 returns its string directly, so Str's culture-independent period does not
            ' apply to it. Any number in its text is formatted inside the check.
            If t1 = 227 Then Return CheckDecimal(val1, val2, val3, val4)
            If t1 = 228 Then Return CheckLogicPart(val1, val2, val3, val4)
            If t1 = 229 Then Return Trim(Str(CheckKeyExists(val1, val2, val3, val4)))
        ElseIf t1 < 250 Then
            ' Codes 230 to 247. Codes 248 and 249 fall in this range but have no branch, so they
            ' return "-1".
            If t1 = 230 Then Return Trim(Str(CheckDynamicTextHeight(val1, val2, val3, val4)))
            ' In the 230 block, codes 231, 232, 236 and 245 return text directly. Trace for t1 =
            ' 240: it fails every test up to t1 < 230, passes t1 < 250, and matches after ten
            ' failed equality tests.
            If t1 = 231 Then Return CheckReplaceFlags(val1, val2, val3, val4)
            If t1 = 232 Then Return CheckLookupValue(val1, val2, val3, val4)
            If t1 = 233 Then Return Trim(Str(CheckFirstActionCardWith(val1, val2, val3, val4)))
            If t1 = 234 Then Return Trim(Str(CheckMultiplyByVerySmallNumber(val1, val2, val3, val4)))
            If t1 = 235 Then Return Trim(Str(CheckSqrt3(val1, val2, val3, val4)))
            ' Code 236 returns its string as it stands. Its neighbours 234 and 235 pass their
            ' results through Str and Trim.
            If t1 = 236 Then Return CheckPowerLong(val1, val2, val3, val4)
            If t1 = 237 Then Return Trim(Str(CheckStringlistTotal(val1, val2, val3, val4)))
            If t1 = 238 Then Return Trim(Str(CheckRegimeID(val1, val2, val3, val4)))
            If t1 = 239 Then Return Trim(Str(CheckLocationID(val1, val2, val3, val4)))
            If t1 = 240 Then Return Trim(Str(CheckLocationSlot(val1, val2, val3, val4)))
            If t1 = 241 Then Return Trim(Str(CheckRegimeSlot(val1, val2, val3, val4)))
            If t1 = 242 Then Return Trim(Str(CheckFindInStringlist2(val1, val2, val3, val4)))
            If t1 = 243 Then Return Trim(Str(CheckLocationItem(val1, val2, val3, val4)))
            If t1 = 244 Then Return Trim(Str(CheckUnitItem(val1, val2, val3, val4)))
            ' Of the adjacent codes 245 and 246, only 246 formats its result with Str. Code 245
            ' returns the check's text unchanged.
            If t1 = 245 Then Return CheckDoubleKey(val1, val2, val3, val4)
            If t1 = 246 Then Return Trim(Str(CheckDoubleKeyExists(val1, val2, val3, val4)))
            ' This check takes a fifth argument, and it is always Nothing when the check is
            ' reached from here.
            If t1 = 247 Then Return Trim(Str(CheckLogicStringStart(val1, val2, val3, val4, Nothing)))
        ElseIf t1 < 270 Then
            ' Last block, codes 250 to 263. Codes 264 to 269 and anything from 270 up return "-1".
            ' Codes from 270 onward need another ElseIf before End If.
            If t1 = 250 Then Return Trim(Str(CheckGetReinfByLib(val1, val2, val3, val4)))
            ' Trace for t1 = 255: it fails every range test up to t1 < 250, passes t1 < 270, and
            ' matches after five failed equality tests, for 250 to 254.
            If t1 = 251 Then Return Trim(Str(CheckSFTypeFav(val1, val2, val3, val4)))
            If t1 = 252 Then Return Trim(Str(CheckSFTypeArtPower(val1, val2, val3, val4)))
            If t1 = 253 Then Return Trim(Str(CheckSFTypeStat(val1, val2, val3, val4)))
            ' Visual Basic names are case-insensitive, so the lowercase first letter of the method
            ' called here changes nothing about how the call resolves.
            If t1 = 254 Then Return Trim(Str(checkSFTypeLandscapeMod(val1, val2, val3, val4)))
            If t1 = 255 Then Return Trim(Str(CheckTextWidth(val1, val2, val3, val4)))
            If t1 = 256 Then Return Trim(Str(CheckSuperAdmin(val1, val2, val3, val4)))
            If t1 = 257 Then Return Trim(Str(CheckHexLocNr2(val1, val2, val3, val4)))
            If t1 = 258 Then Return Trim(Str(CheckLocTypeXY2(val1, val2, val3, val4)))
            ' Codes 259, 260, 262 and 263 return text directly in this block. The other ten codes
            ' from 250 to 261 go through Str and Trim.
            If t1 = 259 Then Return CheckTempUDSKey(val1, val2, val3, val4)
            If t1 = 260 Then Return CheckGetSFTypeLib(val1, val2, val3, val4)
            If t1 = 261 Then Return Trim(Str(CheckDLC(val1, val2, val3, val4)))
            ' This is the only check that ignores val1 to val4. It reads enr instead, which is -1
            ' when the caller leaves the argument out.
            If t1 = 262 Then Return CheckGetEventLib(enr)
            ' Code 263 is the highest code with a branch. t1 = 263 passes t1 < 270 and matches
            ' after thirteen failed tests, for 250 to 262.
            If t1 = 263 Then Return CheckGetDateStringForRoundX(val1, val2, val3, val4)
        End If
        ' Every code without a matching branch ends here. A check whose own result is -1 returns
        ' the same text, so "-1" alone cannot tell an unknown code from a real answer.
        Return "-1"
    End Function

End Class
