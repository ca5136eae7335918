' Turns one event action, identified by a numeric code, into a call to the handler for that code,
' converting the action's four text parameters into the types that handler expects. DoExec narrows
' the code through an ElseIf ladder of 20-wide bands, then tests each code in the band with its
' own If, so at most one handler runs per call and an unmatched code does nothing. The enr
' argument reaches only the block-event handler and the two function-call codes. Those two codes
' use it with the shared functioncall flag and functioncallsetbyenr, so that nested calls leave
' the flag set until the outermost caller returns.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' t1 selects the action and val1 to val4 carry its parameters as text. Each branch decides,
    ''' position by position, whether a parameter is converted with CInt or handed over as the raw
    ''' string. datastring is forwarded unchanged except for codes 350, 351 and 353. A single-line
    ''' If evaluates its call only when the condition holds, so only the matching branch converts
    ''' anything. A blank or non-numeric value in a position that branch converts raises an
    ''' InvalidCastException out of DoExec. CInt rounds fractional text to the nearest integer with
    ''' ties to even, so "2.5" arrives as 2 and "3.5" as 4.
    ''' </summary>
    Sub DoExec(enr As Integer, t1 As Integer, val1$, val2$, val3$, val4$, datastring$) 'execute a function (Doexec) that corresponds to the code the contitions in the event says it has to do, functions are usually in order of higher code to lower for easier recognition
        ' The ladder compares t1 with the upper bounds 20, 40, 60 and so on, so a code reaches its
        ' band after one comparison per band below it. Inside a band every If is still tested, but
        ' at most one can match. Example: t1 = 47 fails < 20 and < 40, enters the < 60 band and
        ' runs ExecExecuteEvent. Zero and negative codes land in this first band and match
        ' nothing. Any code of 360 or above passes every bound and leaves the ladder without a
        ' call.
        If t1 < 20 Then
            ' Codes 1 to 19 form a band with no gaps, and each branch here except code 12 converts
            ' all four parameters to integers before calling its handler.
            If t1 = 1 Then ExecGiveRegimeResP(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 2 Then ExecMessage(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 3 Then ExecChangeDip(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 4 Then ExecSetWinner(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 5 Then ExecAddRegimeMorale(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 6 Then ExecAddUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 7 Then ExecLoad(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 8 Then ExecSetSleep(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 9 Then ExecJoinRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 10 Then ExecChangeProdMod(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 11 Then ExecMessage2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 12 is the only branch in this band that passes enr in place of val1. The
            ' handler receives the number of the event being run, and val1 is neither read nor
            ' converted, so a non-numeric val1 cannot raise an error for this code.
            If t1 = 12 Then ExecBlockEvent(enr, CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 13 Then ExecChangeRegimeName(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 14 Then ExecJoinArea(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 15 Then ExecDisbandUnits(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 16 Then ExecChangeDipBlock(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 17 Then ExecDoStructuralDammage(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 18 Then ExecSetLT(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 19 Then ExecSetSprite(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 40 Then
            ' Band 20 to 39 has a branch for every code, and every branch converts all four
            ' parameters with CInt. A blank val1 to val4 therefore fails for any of these codes.
            If t1 = 20 Then ExecSetSlot(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 21 Then ExecChangecombatMod(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 22 Then ExecMoveModifier(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 23 Then ExecCombatModifier(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 24 Then ExecWheater(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 25 Then ExecChangeRiver(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 26 Then ExecChangeRoad(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 27 Then ExecChangeBridge(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 28 Then ExecChangeAIVP(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 29 Then ExecChangeLocType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 30 Then ExecGiveSupply(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 31 Then ExecSetRulevar(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 32 Then ExecChangePeople(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 33 Then  ExecGiveReinforcements(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 34 Then ExecGiveActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 35 Then ExecReadinessLoss(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 36 Then ExecAddHisActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 37 Then ExecRemoveHisActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 38 Then ExecHQPeopleConflict(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 39 Then ExecLTReadinessLoss(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 60 Then
            ' Band 40 to 59 is likewise complete and fully numeric: each of the twenty codes
            ' converts val1 to val4 before its call, and none receives enr.
            If t1 = 40 Then ExecLTMoraleLoss(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 41 Then ExecSetItemCost(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 42 Then ExecSetBaseMorale(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 43 Then ExecSetVP(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 44 Then ExecRemoveActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 45 Then ExecAIConservative(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 46 Then ExecPlayActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 47 Then ExecExecuteEvent(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 48 Then ExecChangeActionCardName(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 49 Then ExecChangeActionCardCost(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 50 Then  ExecReplaceLandscapeSprite(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 51 Then ExecDisableItemType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 52 Then ExecMutateSFType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 53 Then ExecSingleMutateSFType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 54 Then ExecSingleMutateSFTypexy(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 55 Then ExecChangeASRange(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 56 Then ExecChangecombatModVS(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 57 Then ExecRemoveTroops(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 58 Then ExecRemoveTroopsByPeople(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 59 Then ExecRemoveTroopsByLowMorale(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 80 Then
            ' Band 60 to 79 has a handler for every code, again with four integer parameters.
            ' Codes 69, 70 and 71 lead to three separate handlers that share the ExecLoad_ prefix.
            If t1 = 60 Then ExecSetLabel(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 61 Then ExecReadinessLossByArea(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 62 Then ExecOffensiveMod(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 63 Then ExecDefensiveMod(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 64 Then ExecOffensiveModByPeople(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 65 Then ExecDefensiveModByPeople(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 66 Then ExecOffensiveModByRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 67 Then ExecDefensiveModByRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 68 Then ExecSetResearch(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 69 Then ExecLoad_UnitTransfer(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 70 Then ExecLoad_ResearchTransfer(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 71 Then ExecLoad_LocTypeBuildable(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 72 Then ExecAreaSpreadOut(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 73 Then ExecLocDestruct(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 74 Then ExecSetResearchCost(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 75 Then ExecSetItemPeopleGroup(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 76 Then ExecCopyActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 77 Then ExecSetActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 78 Then ExecFlagsAsEventPics(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 79 Then ExecGetReconFrom(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 100 Then
            ' Band 80 to 99 is the first with a gap: codes 85 to 88 have no branch, so an event
            ' using one of them passes through DoExec with no effect and no error. Example: t1 =
            ' 86 enters this band because 86 < 100, tests all sixteen Ifs, matches none and
            ' returns.
            If t1 = 80 Then ExecAddExperience(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 81 Then ExecMaxResearch(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 82 Then ExecHexActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 83 Then ExecHistoricalMove(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 84 Then ExecChangeAIPower(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 89 Then ExecPlayEventWav(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 90 Then ExecChangeCampaignRoomBackground(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 91 Then ExecsetCampaignRoomtitle(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 92 Then ExecPlayEventbackgroundWav(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 93 Then ExecHistoricalUnitForAddUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 94 Then ExecChangeAI(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 95 Then ExecUnitRdnModifier(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 96 Then ExecUnitMorModifier(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 97 Then ExecUnitXpModifier(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 98 Then ExecUnitApModifier(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 99 Then ExecUnitGiveTroops(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 120 Then
            ' Band 100 to 119 covers every code. Most branches are numeric, but codes 115 and 116
            ' keep one parameter as the original string.
            If t1 = 100 Then ExecUnitOffensiveBonus(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 101 Then ExecUnitDefensiveBonus(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 102 Then ExecUnitSelectable(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 103 Then Execmessagestyle(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 104 Then Execmessagenote2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 105 Then ExecSetRelation(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 106 Then ExecAddRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 107 Then ExecRemoveRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 108 Then ExecAddOOB(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 109 Then ExecSetRegimeColor(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 110 Then ExecAddHistoricalUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 111 Then ExecRemoveHistoricalUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 112 Then ExecSetGameVar(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 113 Then ExecSetTempVar(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 114 Then ExecSetRegimeVar(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' For code 115, val2 is passed as the original string, so it may hold any text. val1,
            ' val3 and val4 are still converted and must be numeric.
            If t1 = 115 Then ExecSetTempString(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            ' Code 116 keeps val4 as text instead and converts the first three parameters.
            If t1 = 116 Then ExecSetStringList(CInt(val1), CInt(val2), CInt(val3), val4, datastring)
            If t1 = 117 Then ExecMoveRegimeUp(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 118 Then ExecSetRecon(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 119 Then ExecChangeCommanderSkill(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 140 Then
            ' Band 120 to 139 is complete. Codes 121 and 122 hand val2 over as raw text, while
            ' every other branch in the band converts all four values.
            If t1 = 120 Then ExecChangeCommanderTemp(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 121 Then ExecChangeCommanderDescript(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 122 Then ExecChangeCommanderOverlay(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 123 Then ExecCommanderAddDeckCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 124 Then ExecCommanderAddAutoEvent(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 125 Then ExecAddStringList(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 126 Then ExecAddStringListCells(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 127 Then ExecRemoveStringListRow(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 128 Then ExecRemoveStringListCol(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 129 Then ExecChangeAIDefense(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 130 Then ExecGiveCommanderXP(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 131 Then ExecCreateCommander(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 132 Then ExecMoveUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 133 Then ExecChangeUnitRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 134 Then ExecChangeLandscapeMovementCost(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 135 Then ExecModifyHitPoints(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 136 Then ExecModifyAirOverrule(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 137 Then ExecModifyEntrenchment(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 138 Then ExecModifySupplyStore(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 139 Then ExecModifyAttackScore(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 160 Then
            ' Band 140 to 159 has a branch for each code, and all of them convert val1 to val4 to
            ' integers before the call.
            If t1 = 140 Then ExecModifyUnitSupply(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 141 Then ExecRemoveUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 142 Then ExecLoad_HistoricalTransfer(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 143 Then ExecRemoveTroopsByReinforcementType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 144 Then ExecChangeCommander(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 145 Then ExecSetSupplyMatrix(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 146 Then ExecClearMatrix(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 147 Then ExecSetUnterRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 148 Then ExecSetCardXY(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 149 Then ExecRemoveTroopsFromHistorical(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 150 Then ExecSetHistoricalCounter(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 151 Then ExecSetHistoricalUnitHQ(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 152 Then ExecAddAntiSupply(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 153 Then ExecChangeDate(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 154 Then ExecQuit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 155 Then ExecAIStance(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 156 Then ExecReduceLandInitialEntrench(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 157 Then ExecSetSpecial(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 158 Then ExecReduceAntiStructural(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 159 Then ExecReduceTroops(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 180 Then
            ' Band 160 to 179 is complete, but codes 160 and 164 both call ExecSFTypeHP with the
            ' same four conversions, so the two codes produce identical calls.
            If t1 = 160 Then ExecSFTypeHP(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 161 Then ExecSFTypePower(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 162 runs only when enr is 0 or more. A call made with enr of -1 or below skips
            ' the whole block, including the function call itself, even though t1 is 162.
            If t1 = 162 And enr > -1 Then
                ' While RuleVar(966) is below 1, the call is bracketed by the shared functioncall
                ' flag. The first event to get here records its number in functioncallsetbyenr.
                ' Events reached from inside the running function find the flag already True and
                ' keep the recorded number, so only the outermost caller owns the flag.
                If game.Data.RuleVar(966) < 1 Then
                    If functioncall = False Then functioncallsetbyenr = enr
                    functioncall = True
                End If
                ' The function to call is named by val1 as raw text, while the other three
                ' parameters are converted. The call happens whether or not the flag was touched,
                ' so when RuleVar(966) is 1 or more the function still runs and functioncall and
                ' functioncallsetbyenr are left as they were.
                ExecCallFunction(val1, CInt(val2), CInt(val3), CInt(val4), datastring)
                ' Example: event 5 reaches code 162 with the flag False, so functioncallsetbyenr
                ' becomes 5. If event 9 then reaches code 162 inside that function, it finds the
                ' flag True and leaves 5 in place. On return its test 9 = 5 fails, so the flag
                ' stays True. Only when event 5's own call returns does the test pass and clear
                ' the flag.
                If game.Data.RuleVar(966) < 1 And enr = functioncallsetbyenr Then functioncall = False
            End If
            ' Code 163 passes val2 as text rather than a number, so the description can be any
            ' string.
            If t1 = 163 Then ExecSFTypedescription(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 164 Then ExecSFTypeHP(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 165 Then ExecSFTypeMoveType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 166 Then ExecSFTypeMoveRedux(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 167 Then ExecSFTypeModelLastState(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 168 is the one branch in the band that keeps val3 as raw text.
            If t1 = 168 Then ExecSFTypelogo(CInt(val1), CInt(val2), val3, CInt(val4), datastring)
            If t1 = 169 Then ExecItemTypeCost(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 170 Then ExecSFTypeFuelUse(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 171 Then ExecSetRegimePeople(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 172 Then ExecSetHQ(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 173 Then ExecSetMatrix(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 174 Then ExecSetHexOwner(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 175 Then ExecRewardPowerOn(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 176 Then ExecRemoveSpecificUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 177 passes val1 unconverted and the remaining three as integers.
            If t1 = 177 Then ExecSetTurnString(val1, CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 178 Then ExecSetRound(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 179 Then ExecSortStringList(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 200 Then
            ' Band 180 to 199 covers every code. Codes 185, 192 and 197 keep some parameters as
            ' text, and every other branch converts all four.
            If t1 = 180 Then ExecChangeUnitEntrenchment(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 181 Then ExecSetSFTypeVar(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 182 Then ExecHistoricalToGroup(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 183 Then ExecMoveHistoricalUnit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 184 Then ExecSetProduction(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 185 passes val2 and val3 as raw strings and converts only val1 and val4.
            If t1 = 185 Then ExecSetUnitName(CInt(val1), val2, val3, CInt(val4), datastring)
            If t1 = 186 Then ExecDateMode(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 187 Then ExecUnitPeopleModify(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 188 Then ExecSetUnitSelected(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 189 Then ExecAIAutoChangeProd(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 190 Then ExecAICombatMoveMod(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 191 Then ExecAIChangeRoleScore(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 192 hands val1 and val2 over as text, so neither needs to be numeric.
            If t1 = 192 Then ExecChangeSystemGfx(val1, val2, CInt(val3), CInt(val4), datastring)
            If t1 = 193 Then ExecAIResourceComplient(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 194 Then ExecChangeDipOffer(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 195 Then ExecChangeProdMod2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 196 Then ExecLocTypeStats(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 197 keeps val4 as text, unlike code 60, which converts all four parameters.
            If t1 = 197 Then ExecSetLabel2(CInt(val1), CInt(val2), CInt(val3), val4, datastring)
            If t1 = 198 Then ExecClearAllLabels(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 199 Then ExecMutateRandomSFType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 220 Then
            ' Band 200 to 219 is complete. Only codes 212 and 215 pass any parameter as raw text.
            If t1 = 200 Then ExecRemoveTroopsGlobal(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 201 Then ExecGiveReinforcements2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 202 Then  ExecSetMoveMatrix(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 203 Then ExecSetHisVar(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 204 Then ExecRemoveHisVar(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 205 Then ExecCommanderAddDeckCard2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 206 Then ExecCommanderAddAutoEvent2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 207 Then ExecSetRecon2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 208 Then ExecSetPool(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 209 Then ExecClearCommander(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 210 Then ExecChangeCommanderSkill2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 211 Then ExecSwitchModel(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 212 Then ExecClearStringList(CInt(val1), CInt(val2), CInt(val3), val4, datastring)
            If t1 = 213 Then ExecSetPeopleMorale(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 214 Then ExecSetTacticalScript(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 215 Then ExecActionCardText(CInt(val1), val2, val3, CInt(val4), datastring)
            If t1 = 216 Then ExecSetUnitCap(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 217 Then ExecRemoveTroopsHistorical(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 218 Then ExecSetHistoricalUnitOwner(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 219 Then ExecSetPbemPlayer(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 240 Then
            ' Band 220 to 239 covers every code and contains the second function-call branch, code
            ' 233, alongside several codes that keep text parameters.
            If t1 = 220 Then ExecSetPbemDrawGame(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 221 Then ExecRemoveSupplyHistorical(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 222 Then ExecSetIntercept(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 223 Then ExecHistoricalMaxRecruit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 224 Then ExecHistoricalUnitType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 225 Then ExecChangeDate2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 226 Then ExecSetAllUnitsReady(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 227 Then ExecRemoveActiveOfficersFromStringlist(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 228 Then ExecMutateRandomSFTypeUnderHis(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 229 Then ExecRemovePeopleOfficersFromStringlist(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 230 Then ExecRemoveOfficerFromPool(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 231 Then ExecSetStockpile(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 232 Then ExecSetRegimeFerryEff(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 233 uses the same enr gate and functioncall bracketing as code 162, so both
            ' codes share one flag and one recorded owner. A library call nested inside a plain
            ' function call, or the reverse, keeps the owner recorded by whichever call started
            ' first.
            If t1 = 233 And enr > -1 Then
                If game.Data.RuleVar(966) < 1 Then
                    If functioncall = False Then functioncallsetbyenr = enr
                    functioncall = True
                End If
                ' Both val1 and val2 are passed as raw text here, with val3 and val4 converted.
                ExecCallFunctionByLibrary(val1, val2, CInt(val3), CInt(val4), datastring)
                If game.Data.RuleVar(966) < 1 And enr = functioncallsetbyenr Then functioncall = False
            End If
            If t1 = 234 Then ExecModifyAttackScore2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 235 Then  ExecModifyHitPoints2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 236 Then ExecModifyAttackScore3(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 237 keeps its first three parameters as text and converts only val4.
            If t1 = 237 Then ExecSetLibvar(val1, val2, val3, CInt(val4), datastring)
            If t1 = 238 Then ExecSetHexLibvar(val1, val2, CInt(val3), CInt(val4), datastring)
            ' Code 239 converts val1, val2 and val4 but passes val3 unchanged.
            If t1 = 239 Then ExecSetDynamicMessage(CInt(val1), CInt(val2), val3, CInt(val4), datastring)
        ElseIf t1 < 260 Then
            ' Band 240 to 259 has a branch for every code. Codes 240, 242, 244, 245, 248, 250,
            ' 251, 252 and 257 pass at least one parameter as raw text.
            If t1 = 240 Then ExecSetMessageNameAndGroup(val1, CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 241 Then ExecSetHisVar2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 242 converts only val2. val1, val3 and val4 arrive as strings.
            If t1 = 242 Then ExecSetHisLibVar(val1, CInt(val2), val3, val4, datastring)
            If t1 = 243 Then ExecUnitOnTop(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 244 Then ExecSetGroupName(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 245 Then ExecAppendTempString(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 246 Then ExecSetUnitStandingOrders(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 247 Then ExecClearSpecialTypes(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 248 Then ExecSetExtraTab(val1, CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 249 Then ExecSetCardQuickButton(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 250 Then ExecSetSmallLabel(CInt(val1), CInt(val2), val3, CInt(val4), datastring)
            If t1 = 251 Then ExecSetHistoricalName(CInt(val1), val2, val3, CInt(val4), datastring)
            If t1 = 252 Then ExecPlayEventbackgroundWav2(val1, CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 253 Then ExecActionCardCategory(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 254 Then ExecDeleteActionCard(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 255 Then ExecReplaceActionCardEventPic(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 256 Then ExecSFTypeDeathOnMakeHit(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 257 keeps val1 to val3 as text and converts val4.
            If t1 = 257 Then ExecWritePDF(val1, val2, val3, CInt(val4), datastring)
            If t1 = 258 Then ExecGiveSupplyDisperse(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 259 Then ExecChangeRoadTypeMovementCost(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 280 Then
            ' Band 260 to 279 is complete. Code 261 passes all four parameters unconverted, so it
            ' cannot fail on conversion.
            If t1 = 260 Then ExecExportStringList(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 261 Then ExecMetric(val1, val2, val3, val4, datastring)
            ' Codes 262, 263 and 265 convert only val1 and leave val2 to val4 as text. Code 264
            ' converts nothing.
            If t1 = 262 Then ExecKey(CInt(val1), val2, val3, val4, datastring)
            If t1 = 263 Then ExecKeyAdd(CInt(val1), val2, val3, val4, datastring)
            If t1 = 264 Then ExecSetUDStabText(val1, val2, val3, val4, datastring)
            If t1 = 265 Then ExecKeyAddNumeric(CInt(val1), val2, val3, val4, datastring)
            If t1 = 266 Then ExecSetUDSpopupText(val1, CInt(val2), val3, val4, datastring)
            If t1 = 267 Then ExecSetInterfaceCue(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 268 Then ExecNewMapSize(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 269 Then ExecCopyHextoArea(val1, val2, CInt(val3), CInt(val4), datastring)
            If t1 = 270 Then ExecCopyAreaToHex(CInt(val1), val2, val3, CInt(val4), datastring)
            If t1 = 271 Then ExecCopyAreaToArea(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 272 Then ExecAreaSet(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 273 Then ExecAreaAdd(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 274 Then ExecAreaExpand(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 275 Then ExecAreaRangeChange(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 276 Then ExecAreaToStringlist(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 277 Then ExecAreaFindBorders(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 278 Then ExecScreenshot(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 279 Then ExecSetHistoricalSmallGfx(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 300 Then
            ' Band 280 to 299 ends at code 291. Codes 292 to 299 have no branch and leave DoExec
            ' without a call.
            If t1 = 280 Then ExecSetStringListQuick(CInt(val1), val2, CInt(val3), val4, datastring)
            If t1 = 281 Then ExecAreaJoin(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 282 Then ExecAreaBlur(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 283 Then ExecPopup(val1, CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 284 Then ExecAreaBlur2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 285 Then ExecAreaDivide(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 286 Then ExecSetStringPart(CInt(val1), CInt(val2), val3, CInt(val4), datastring)
            If t1 = 287 Then ExecStringPartAdd(CInt(val1), val2, CInt(val3), CInt(val4), datastring)
            If t1 = 288 Then ExecSetShrowd(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 289 Then ExecAreaMinMax(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 290 Then  ExecAreaRandomize(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 291 Then  ExecSetHistoricalColor(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 320 Then
            ' Band 300 to 319 only handles 305 to 314, so codes 300 to 304 and 315 to 319 do
            ' nothing. Code 305 keeps all four parameters as text.
            If t1 = 305 Then ExecSetUDSbottomText(val1, val2, val3, val4, datastring)
            If t1 = 306 Then ExecLocationHQ(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 307 Then ExecSetHistoricalRegime(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 308 Then ExecSetLocationItem(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 309 Then ExecSetUnitItem(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Codes 310 and 311 convert val1 and val2 and keep val3 and val4 as strings.
            If t1 = 310 Then ExecDoubleKey(CInt(val1), CInt(val2), val3, val4, datastring)
            If t1 = 311 Then ExecDoubleKeyAdd(CInt(val1), CInt(val2), val3, val4, datastring)
            If t1 = 312 Then ExecClearLIS(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 313 Then ExecSetLIS(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 314 Then ExecSetLISfreeAP(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 340 Then   'new structural funtions
            ' Band 320 to 339 only handles its last four codes, 336 to 339. Every code from 320 to
            ' 335 falls through with no effect.
            If t1 = 336 Then ExecSFTypeFav(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 337 Then ExecSFTypeArtPower(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 338 Then ExecSFTypeStat(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 339 Then ExecSFTypeLandscapeMod(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        ElseIf t1 < 360 Then    'new functions
            ' Band 340 to 359 is the last one. Codes 342, 344 to 348, 352 and 357 have no branch
            ' here. Code 340 passes val2 and val3 as raw text.
            If t1 = 340 Then  ExecSFTypeSetName(CInt(val1), val2, val3, CInt(val4), datastring)
            If t1 = 341 Then ExecSFTypReinforcement(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 343 Then ExecSetLogic(CInt(val1), CInt(val2), val3, CInt(val4), datastring)
            If t1 = 349 Then ExecSuperImposeMessage(val1, val2, CInt(val3), CInt(val4), datastring)
            ' Codes 350, 351 and 353 pass an empty string in place of datastring, so whatever the
            ' event supplied there does not reach the handler. Code 350 also keeps all four
            ' parameters as text.
            If t1 = 350 Then ExecHardcodedDC(val1, val2, val3, val4, "")
            If t1 = 351 Then ExecLocStats(CInt(val1), CInt(val2), CInt(val3), CInt(val4), "")
            If t1 = 353 Then ExecChangeUnitStat(CInt(val1), CInt(val2), CInt(val3), CInt(val4), "")
            If t1 = 354 Then ExecChangeLocType2(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 355 Then ExecGiveFuel(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 356 Then ExecMoveTypeTransportType(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            ' Code 359 is the highest code with a branch. Any t1 from 360 upward fails every bound
            ' in the ladder and runs nothing.
            If t1 = 358 Then ExecRegimeSetting(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
            If t1 = 359 Then ExecModifyUnitSupplyFuel(CInt(val1), CInt(val2), CInt(val3), CInt(val4), datastring)
        End If
    End Sub

End Class
