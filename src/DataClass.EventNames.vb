Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable


    ''' <summary>
    ''' Fills the script catalogue that the event editor shows. Each array is indexed by the type
    ''' number, so CheckTypeNames(n), CheckTypeVarCount(n), CheckTypeVarName(n, k), CheckCategory(n)
    ''' and CheckDesc(n) together describe check n, and the Exec arrays do the same for command n.
    ''' Every statement writes one slot by explicit index, so the order of statements only matters
    ''' when a slot is written twice; then the later write wins. Slots never written here keep
    ''' whatever they already held, and calling the method again rewrites the same slots without
    ''' clearing any others.
    ''' </summary>
    Public Sub SetEventNames()
        ' Check category numbers start at 1. Every CheckCategory value set below is from 1 to 12,
        ' or -1 for retired entries. Check categories 8-12 mirror command categories 18-22 (the
        ' two AI groups, Library, UDS and Random Related), so a new group there normally needs a
        ' name in both lists.
        CheckCategoryName(1) = "Game & Map globals"
        ' Category numbers are what CheckCategory stores for each check, so an entry filed under 2
        ' appears under this Regimes name. Renaming a category here relabels every check that
        ' points at its number, while renumbering one means changing those CheckCategory values as
        ' well.
        CheckCategoryName(2) = "Regimes"
        CheckCategoryName(3) = "Logic & Calculations"
        CheckCategoryName(4) = "Hex & Areaslots"
        CheckCategoryName(5) = "Unit"
        CheckCategoryName(6) = "Stringlist"
        CheckCategoryName(7) = "SFType/ItemTypes"
        CheckCategoryName(8) = "DC1 AI"
        CheckCategoryName(9) = "DC2 AI"
        CheckCategoryName(10) = "Library Checks"
        CheckCategoryName(11) = "UDS"
        CheckCategoryName(12) = "Random Related"

        ' CheckTurn, and CheckRound in slot 3, write no CheckTypeVarCount, so their argument count
        ' is whatever those slots already held. Most other zero-argument checks from slot 5
        ' onwards write 0 explicitly.
        CheckTypeNames(1) = "CheckTurn"
        CheckCategory(1) = 1
        ' CheckHexOwner is the first hex-based check. Like most entries filed under category 4, it
        ' takes X then Y as its first two arguments, so a script can pass the same coordinate pair
        ' to several hex checks unchanged.
        CheckTypeNames(2) = "CheckHexOwner"
        CheckTypeVarCount(2) = 2
        ' Parameter labels are 1-based: CheckTypeVarName(n, 1) is the first argument. No check or
        ' command in this method declares more than four arguments, so k runs from 1 to 4.
        CheckTypeVarName(2, 1) = "X" : CheckTypeVarName(2, 2) = "Y"
        CheckCategory(2) = 4

        CheckTypeNames(3) = "CheckRound"
        CheckCategory(3) = 1

        ' Regime arguments are labelled variously as RegimeNr, Regime#, Regime and Reg across the
        ' catalogue. Only CheckRegimeSlot (241), which takes a Regime ID, and CheckRegimeID (238),
        ' which takes a RegimeSlot#, state which numbering they expect.
        CheckTypeNames(4) = "CheckRegimeMorale"
        CheckTypeVarCount(4) = 1
        CheckTypeVarName(4, 1) = "RegimeNr"
        CheckCategory(4) = 2

        ' CheckWinner takes no arguments. ExecSetWinner (command 4) is the matching write-side
        ' entry and takes a single RegimeNr.
        CheckTypeNames(5) = "CheckWinner"
        CheckTypeVarCount(5) = 0
        CheckCategory(5) = 1

        ' CheckWar and CheckPeace (check 7) carry the same two labels in the same order, so a
        ' script can swap one for the other without changing its arguments. CheckRegimeRelation
        ' (check 50) covers the same pair of regimes with one numeric result.
        CheckTypeNames(6) = "CheckWar"
        CheckTypeVarCount(6) = 2 : CheckTypeVarName(6, 1) = "RegimeNr in Question"
        CheckTypeVarName(6, 2) = "Relation with RegimeNr"
        CheckCategory(6) = 2
        CheckTypeNames(7) = "CheckPeace"
        CheckTypeVarCount(7) = 2 : CheckTypeVarName(7, 1) = "RegimeNr in Question"
        CheckTypeVarName(7, 2) = "Relation with RegimeNr" : CheckCategory(7) = 2
        ' CheckUnitsFrom is the first area-based check: AreaSlot picks one of the per-hex slots
        ' and AreaCode the value held in it. Its fourth argument excludes a people number, so it
        ' filters the opposite way from the People arguments of most other entries, which select a
        ' people.
        CheckTypeNames(8) = "CheckUnitsFrom"
        CheckTypeVarCount(8) = 4 : CheckTypeVarName(8, 1) = "AreaSlot" : CheckTypeVarName(8, 2) = "AreaCode"
        CheckTypeVarName(8, 3) = "RegimeNr" : CheckTypeVarName(8, 4) = "Not From PeopleNr" : CheckCategory(8) = 4

        ' Slot 9 is skipped. Each entry keeps its fixed number instead of being packed down, so
        ' moving an entry to another slot changes the number it is known by.
        CheckTypeNames(10) = "CheckRandomPercent" : CheckTypeVarCount(10) = 0 : CheckCategory(10) = 3
        ' Checks 11 and 12 read the landscape type and sprite of a hex. ExecSetLandscape (command
        ' 18) and ExecSetSprite (command 19) are the write-side entries, with the same X and Y
        ' plus the new value as a third argument.
        CheckTypeNames(11) = "CheckLandscapeType"
        CheckTypeVarCount(11) = 2 : CheckTypeVarName(11, 1) = "X"
        CheckTypeVarName(11, 2) = "Y" : CheckCategory(11) = 4
        CheckTypeNames(12) = "CheckLandscapeSprite"
        CheckTypeVarCount(12) = 2
        CheckTypeVarName(12, 1) = "X" : CheckTypeVarName(12, 2) = "Y" : CheckCategory(12) = 4
        ' CheckSlot reads one area slot of a hex. ExecSetSlot (command 20) writes it with X, Y and
        ' the slot in the same order and the new code fourth, and ExecClearMatrix (command 146)
        ' sets that slot on every hex at once.
        CheckTypeNames(13) = "CheckSlot"
        CheckTypeVarCount(13) = 3 : CheckTypeVarName(13, 1) = "X" : CheckTypeVarName(13, 2) = "Y"
        CheckTypeVarName(13, 3) = "Slot#" : CheckCategory(13) = 4

        ' Map width and height are reported without arguments. ExecNewMapSize (command 268) takes
        ' Width and Height as its first two arguments, so the pair can be read before a resize and
        ' compared after it.
        CheckTypeNames(14) = "CheckMapWidth" : CheckTypeVarCount(14) = 0 : CheckCategory(14) = 1
        CheckTypeNames(15) = "CheckMapHeight" : CheckTypeVarCount(15) = 0 : CheckCategory(15) = 1
        ' Year, month and day are three separate zero-argument checks. CheckGetCurrentDateString
        ' (check 163) gives the whole date as one string, which is easier when a single comparison
        ' is needed.
        CheckTypeNames(16) = "CheckYear" : CheckTypeVarCount(16) = 0 : CheckCategory(16) = 1
        CheckTypeNames(17) = "CheckMonth" : CheckTypeVarCount(17) = 0 : CheckCategory(17) = 1
        CheckTypeNames(18) = "CheckDay" : CheckTypeVarCount(18) = 0 : CheckCategory(18) = 1
        ' Checks 19 to 21 each take one regime number and are filed under Regimes. ExecSetAI
        ' (command 94) writes the AI flag that CheckIfAI reads, with its second argument 1 for AI
        ' and 0 for a human player.
        CheckTypeNames(19) = "CheckIfAI"
        CheckTypeVarCount(19) = 1 : CheckTypeVarName(19, 1) = "Regime#" : CheckCategory(19) = 2
        CheckTypeNames(20) = "CheckPolPts"
        CheckTypeVarCount(20) = 1 : CheckTypeVarName(20, 1) = "Regime#" : CheckCategory(20) = 2
        CheckTypeNames(21) = "CheckVP"
        CheckTypeVarCount(21) = 1 : CheckTypeVarName(21, 1) = "Regime#" : CheckCategory(21) = 2
        CheckTypeNames(22) = "CheckDifferenceInDays"
        CheckTypeVarCount(22) = 3 : CheckTypeVarName(22, 1) = "Year"
        CheckTypeVarName(22, 2) = "Month" : CheckTypeVarName(22, 3) = "Day" : CheckCategory(22) = 3
        CheckTypeNames(23) = "CheckSupplyNeeded"
        CheckTypeVarCount(23) = 1
        CheckTypeVarName(23, 1) = "Regime" : CheckCategory(23) = 2
        ' Slots 25 and 26 are not written in this method, so CheckHQFor at 24 is followed directly
        ' by CheckActionCard at 27.
        CheckTypeNames(24) = "CheckHQFor"
        CheckTypeVarCount(24) = 2 : CheckTypeVarName(24, 1) = "X" : CheckTypeVarName(24, 2) = "Y" : CheckCategory(24) = 4
        ' CheckActionCard and CheckHistoricActionCard (check 30) take Regime Owner then Card Nr.
        ' Several commands reverse this: ExecGiveActionCard (34), ExecAddHistoryActionCard (36)
        ' and ExecRemoveActionCard (44) take Card Nr first and Regime Nr second, so arguments
        ' copied between them have to be swapped.
        CheckTypeNames(27) = "CheckActionCard"
        CheckTypeVarCount(27) = 2 : CheckTypeVarName(27, 1) = "Regime Owner" : CheckTypeVarName(27, 2) = "Card Nr" : CheckCategory(27) = 2
        ' CheckDipBlock reads the block that ExecChangeDipBlock (command 16) changes. Both entries
        ' take only a regime number.
        CheckTypeNames(28) = "CheckDipBlock" : CheckTypeVarCount(28) = 1 : CheckTypeVarName(28, 1) = "Regime#" : CheckCategory(28) = 2
        CheckTypeNames(29) = "CheckSleep" : CheckTypeVarCount(29) = 1 : CheckTypeVarName(29, 1) = "Regime#" : CheckCategory(29) = 2
        CheckTypeNames(30) = "CheckHistoricActionCard" : CheckTypeVarCount(30) = 2
        CheckTypeVarName(30, 1) = "Regime Owner" : CheckTypeVarName(30, 2) = "Card Nr" : CheckCategory(30) = 2
        ' An AreaCode of -1 is labelled as all hexes, which turns the area filter off, so the
        ' check then covers the SFType across the whole map for the given regime.
        CheckTypeNames(31) = "CheckSFTypeInArea" : CheckTypeVarCount(31) = 4 : CheckTypeVarName(31, 1) = "AreaSlot"
        CheckTypeVarName(31, 2) = "AreaCode (-1=all hexes)" : CheckTypeVarName(31, 3) = "SFType" : CheckTypeVarName(31, 4) = "Regime" : CheckCategory(31) = 4
        ' The fourth argument is a switch: 0 applies no theater filter, and 1 limits the total to
        ' land-theater troops.
        CheckTypeNames(32) = "CheckPowerPointsInArea" : CheckTypeVarCount(32) = 4 : CheckTypeVarName(32, 1) = "AreaSlot"
        CheckTypeVarName(32, 2) = "AreaCode" : CheckTypeVarName(32, 3) = "Regime" : CheckTypeVarName(32, 4) = "Land only (0=no check, 1=land theater only)" : CheckCategory(32) = 4
        ' CheckSFTypeInXY narrows the same question to one hex, and its third argument accepts -1
        ' for every SFType. CheckSFTypeGroupInXY (check 40) asks it per SFType group instead.
        CheckTypeNames(33) = "CheckSFTypeInXY" : CheckTypeVarCount(33) = 4 : CheckTypeVarName(33, 1) = "X"
        CheckTypeVarName(33, 2) = "Y" : CheckTypeVarName(33, 3) = "SFType (-1=all)" : CheckTypeVarName(33, 4) = "Regime" : CheckCategory(33) = 4
        ' Checks 34 to 36 share one layout: a regime, an SFType filter, a round filter where -1
        ' covers all rounds, and a report switch of 0 for quantity or 1 for power points. A script
        ' can change the slot number and keep the same four arguments.
        CheckTypeNames(34) = "CheckRegimeKills" : CheckTypeVarCount(34) = 4 : CheckTypeVarName(34, 1) = "Regime"
        ' Values from 1000 upward select an SFType group rather than a single type, so 1003 means
        ' group 3. -1 means every SFType, and any other value is one SFType number.
        ' CheckRegimeLosses (check 35) takes the same second argument.
        CheckTypeVarName(34, 2) = "SFType (-1=all, 1000-10XX = SFTypeGroups 0-XX)" : CheckTypeVarName(34, 3) = "Round (-1=all rounds)" : CheckTypeVarName(34, 4) = "Report 0=qty, 1=power pts" : CheckCategory(34) = 2
        CheckTypeNames(35) = "CheckRegimeLosses" : CheckTypeVarCount(35) = 4 : CheckTypeVarName(35, 1) = "Regime"
        CheckTypeVarName(35, 2) = "SFType (-1=all, 1000-100X = SFTypeGroups 0-XX)" : CheckTypeVarName(35, 3) = "Round (-1=all rounds)" : CheckTypeVarName(35, 4) = "Report 0=qty, 1=power pts" : CheckCategory(35) = 2
        ' CheckRegimeProduction's SFType label lists only -1 and a single type. It does not list
        ' the 1000-range group selector that the labels of checks 34 and 35 show.
        CheckTypeNames(36) = "CheckRegimeProduction" : CheckTypeVarCount(36) = 4 : CheckTypeVarName(36, 1) = "Regime"
        CheckTypeVarName(36, 2) = "SFType (-1=all)" : CheckTypeVarName(36, 3) = "Round (-1=all rounds)" : CheckTypeVarName(36, 4) = "Report 0=qty, 1=power pts" : CheckCategory(36) = 2
        ' CheckRegimeCount is filed under Game & Map globals rather than Regimes, alongside the
        ' other argument-free map-wide values in category 1.
        CheckTypeNames(37) = "CheckRegimeCount" : CheckTypeVarCount(37) = 0 : CheckCategory(37) = 1
        ' Checks 38 and 39 take two coordinate pairs, X and Y then X2 and Y2, and are filed under
        ' Logic & Calculations rather than the hex category. CheckNeighbour (check 223) instead
        ' starts from one hex and a direction.
        CheckTypeNames(38) = "CheckIfNeighbour" : CheckTypeVarCount(38) = 4 : CheckTypeVarName(38, 1) = "X"
        CheckTypeVarName(38, 2) = "Y" : CheckTypeVarName(38, 3) = "X2" : CheckTypeVarName(38, 4) = "Y2" : CheckCategory(38) = 3
        CheckTypeNames(39) = "CheckDistance" : CheckTypeVarCount(39) = 4 : CheckTypeVarName(39, 1) = "X"
        CheckTypeVarName(39, 2) = "Y" : CheckTypeVarName(39, 3) = "X2" : CheckTypeVarName(39, 4) = "Y2" : CheckCategory(39) = 3
        ' Check 40 is the group-based partner of check 33: its third argument is an SFType group
        ' with -1 for all, and its fourth is the regime.
        CheckTypeNames(40) = "CheckSFTypeGroupInXY" : CheckTypeVarCount(40) = 4
        CheckTypeVarName(40, 1) = "X" : CheckTypeVarName(40, 2) = "Y" : CheckTypeVarName(40, 3) = "SFType Group (-1=all)"
        CheckTypeVarName(40, 4) = "Regime" : CheckCategory(40) = 4
        ' Slot 41 is not written here, so CheckAIThinkSpeed at 42 directly follows
        ' CheckSFTypeGroupInXY at 40.
        CheckTypeNames(42) = "CheckAIThinkSpeed" : CheckTypeVarCount(42) = 1
        CheckTypeVarName(42, 1) = "Regime" : CheckCategory(42) = 2
        ' The three think-speed levels 0, 100 and 250 are the same values listed for the ProdBonus
        ' argument of ExecSetAI (command 94). That command sets what this check reports.
        CheckDesc(42) = "Gives back the AI think speed level. 0=Normal, 100=Slow, 250=Very Slow. (in old AT this was the production bonus- if ever merge keep this in mind)"
        ' Checks 43 to 49 form a block of unit queries, all in category 5. Each takes a single
        ' unit number except CheckTotalUnits, which takes none.
        CheckTypeNames(43) = "CheckTotalUnits" : CheckTypeVarCount(43) = 0 : CheckCategory(43) = 5
        CheckTypeNames(44) = "CheckUnitOwner" : CheckTypeVarCount(44) = 1
        CheckTypeVarName(44, 1) = "Unit Nr" : CheckCategory(44) = 5
        ' ExecSetHQ (command 172) is the write-side entry for a unit's HQ. It takes the unit first
        ' and the HQ second, the same pair order as CheckUnitInHQChain (check 51).
        CheckTypeNames(45) = "CheckUnitHQ" : CheckTypeVarCount(45) = 1 : CheckTypeVarName(45, 1) = "Unit Nr" : CheckCategory(45) = 5
        ' The X and Y of a unit come from two separate checks, so a script that needs both calls
        ' 46 and 47 with the same unit number. The pair can then be passed to any check that takes
        ' X and Y.
        CheckTypeNames(46) = "CheckUnitX" : CheckTypeVarCount(46) = 1 : CheckTypeVarName(46, 1) = "Unit Nr" : CheckCategory(46) = 5
        CheckTypeNames(47) = "CheckUnitY" : CheckTypeVarCount(47) = 1 : CheckTypeVarName(47, 1) = "Unit Nr" : CheckCategory(47) = 5
        ' This text quotes CheckHexUnitCounter (check 118), which supplies the highest valid slot
        ' for the third argument. Slots start at 0.
        CheckTypeNames(48) = "CheckUnitHistoricalID" : CheckTypeVarCount(48) = 1 : CheckTypeVarName(48, 1) = "Unit Nr" : CheckCategory(48) = 5
        ' CheckUnitIsHQ and CheckUnitHQPower (check 53) take only the unit number. The description
        ' of CheckUnitStaffPercent (check 121) advises combining its result with the HQ power
        ' check, because that check does not account for distance.
        CheckTypeNames(49) = "CheckUnitIsHQ" : CheckTypeVarCount(49) = 1 : CheckTypeVarName(49, 1) = "Unit Nr" : CheckCategory(49) = 5
        CheckTypeNames(50) = "CheckRegimeRelation" : CheckTypeVarCount(50) = 2
        CheckTypeVarName(50, 1) = "Reg1" : CheckTypeVarName(50, 2) = "Reg2" : CheckCategory(50) = 2
        ' Relation codes 0 war, 1 peace and 2 alliance match what ExecChangeRelation (command 105)
        ' sets. Keep the two descriptions in step.
        CheckDesc(50) = "Returns 0 for war, 1 for peace, 2 for alliance"

        ' Stringlists created by ExecAddStringList are found through CheckStringListLastID (check
        ' 66), which this text quotes by name. A script has to read that ID right after the add,
        ' before another list is created.
        CheckTypeNames(51) = "CheckUnitInHQChain" : CheckTypeVarCount(51) = 2
        ' Argument order is the subordinate unit first and the HQ second.
        CheckTypeVarName(51, 1) = "Unit Nr" : CheckTypeVarName(51, 2) = "HQ Nr" : CheckCategory(51) = 5
        CheckTypeNames(52) = "CheckUnitCommanderStaffPercent" : CheckTypeVarCount(52) = 1 : CheckTypeVarName(52, 1) = "Unit Nr" : CheckCategory(52) = 5
        CheckTypeNames(53) = "CheckUnitHQPower" : CheckTypeVarCount(53) = 1 : CheckTypeVarName(53, 1) = "Unit Nr" : CheckCategory(53) = 5
        ' This goes from a historical ID to a unit number on the map, the opposite direction of
        ' CheckUnitHistoricalID (check 48), which goes from a unit to its ID.
        CheckTypeNames(54) = "CheckFirstUnitWithHistoricalID" : CheckTypeVarCount(54) = 1 : CheckTypeVarName(54, 1) = "Historical ID" : CheckCategory(54) = 5
        ' CheckStrucPtsXY (check 56) reads the structural points that ExecDoStructuralDamage
        ' (command 17) changes. That command's description treats a negative damage value as a
        ' repair.
        CheckTypeNames(55) = "CheckLocTypeXY" : CheckTypeVarCount(55) = 2 : CheckTypeVarName(55, 1) = "X" : CheckTypeVarName(55, 2) = "Y" : CheckCategory(55) = 4
        CheckTypeNames(56) = "CheckStrucPtsXY" : CheckTypeVarCount(56) = 2 : CheckTypeVarName(56, 1) = "X" : CheckTypeVarName(56, 2) = "Y" : CheckCategory(56) = 4
        ' Unlike most unit checks, this one takes a position and a regime rather than a unit
        ' number.
        CheckTypeNames(57) = "CheckClosestCommanderUnit" : CheckTypeVarCount(57) = 3 : CheckTypeVarName(57, 1) = "X" : CheckTypeVarName(57, 2) = "Y" : CheckTypeVarName(57, 3) = "Regime" : CheckCategory(57) = 5
        ' Stringlist cells are addressed as list ID, row and column. ExecSetStringList (command
        ' 116) writes a cell with the same three coordinates followed by the new value. Checks 64
        ' and 65 give the row and column counts, and the description of command 179 states that
        ' the first column is 0.
        CheckTypeNames(58) = "CheckStringList" : CheckTypeVarCount(58) = 3 : CheckTypeVarName(58, 1) = "Stringlist ID" : CheckTypeVarName(58, 2) = "Row" : CheckTypeVarName(58, 3) = "Col" : CheckCategory(58) = 6
        ' The three arguments are the source string, the substring to look for and its
        ' replacement, in that order.
        CheckTypeNames(59) = "CheckStringReplace" : CheckTypeVarCount(59) = 3 : CheckTypeVarName(59, 1) = "From String" : CheckTypeVarName(59, 2) = "Which substring" : CheckTypeVarName(59, 3) = "Replace with what" : CheckCategory(59) = 6
        ' CheckRegimeVar reads what ExecSetRegimeVar (command 114) writes. Both take the regime
        ' first and the variable number second.
        CheckTypeNames(60) = "CheckRegimeVar" : CheckTypeVarCount(60) = 2 : CheckTypeVarName(60, 1) = "Regime Nr" : CheckTypeVarName(60, 2) = "Var Nr" : CheckCategory(60) = 2
        ' TempVar numbers run 1-5 here, with 6 reaching AiZoneListNr. This matches the second
        ' argument of ExecChangeHisTempValue (command 120), which writes what this check reads.
        ' Passing -1 as the unit number switches the lookup to the historical unit ID given in the
        ' third argument.
        CheckTypeNames(61) = "CheckHistoricalUnitTempVar" : CheckTypeVarCount(61) = 3 : CheckTypeVarName(61, 1) = "Unit Nr (or -1 to use hist.)" : CheckTypeVarName(61, 2) = "TempVar Nr (1-5), 6=AiZoneListNr" : CheckTypeVarName(61, 3) = "Use Historical Unit ID" : CheckCategory(61) = 5
        ' The second argument selects the text, 0 for the description and 1 for the name. A third
        ' argument of 0 or less keeps the unit's own historical unit, while a positive value names
        ' a different historical unit to read from.
        CheckTypeNames(62) = "CheckCommanderDescript/Name" : CheckTypeVarCount(62) = 3 : CheckTypeVarName(62, 1) = "Unit Nr" : CheckTypeVarName(62, 2) = "0=Descript, 1=Name" : CheckTypeVarName(62, 3) = "HisUnit ID overrule (<=0 is no overrule)" : CheckCategory(62) = 5
        ' Argument 3 picks what is returned, from XP (0) through a specific event (4). Argument 4
        ' is needed only for modes 2 and 4, where it gives the card or event number to look for.
        CheckTypeNames(63) = "CheckCommanderXP" : CheckTypeVarCount(63) = 4 : CheckTypeVarName(63, 1) = "Unit Nr (or -1)" : CheckTypeVarName(63, 2) = "Overrule His Unit ID (or -1)" : CheckTypeVarName(63, 3) = "0=Xp, 1=Total Cards, 2=Specific Card, 3=Total Ev, 4=Spec Ev" : CheckTypeVarName(63, 4) = "Opt: card or ev#" : CheckCategory(63) = 5
        ' Together with CheckStringListLastID (check 66), these give the current size of a list,
        ' for example after ExecAddStringListCells (command 126) has grown it.
        CheckTypeNames(64) = "CheckStringListRows" : CheckTypeVarCount(64) = 1 : CheckTypeVarName(64, 1) = "StringList ID" : CheckCategory(64) = 6
        CheckTypeNames(65) = "CheckStringListCols" : CheckTypeVarCount(65) = 1 : CheckTypeVarName(65, 1) = "StringList ID" : CheckCategory(65) = 6
        CheckTypeNames(66) = "CheckStringListLastID" : CheckTypeVarCount(66) = 0 : CheckCategory(66) = 6
        ' Readiness is averaged over subformations, while CheckUnitAP (146) reports the lowest
        ' subformation and CheckUnitXP (153) the highest. The three unit stats use different
        ' reductions.
        CheckTypeNames(67) = "CheckUnitRdn" : CheckTypeVarCount(67) = 1 : CheckTypeVarName(67, 1) = "Unit#" : CheckDesc(67) = "Keep in mind this is an average of the subformations." : CheckCategory(67) = 5
        ' The two filters are independent, and -1 switches either one off. With both set to -1,
        ' the count of individuals covers the whole unit.
        CheckTypeNames(68) = "CheckUnitSFType" : CheckTypeVarCount(68) = 3 : CheckTypeVarName(68, 1) = "Unit #" : CheckTypeVarName(68, 2) = "SFType Group (-1 for none)" : CheckTypeVarName(68, 3) = "Specific SFType (-1 for none)" : CheckDesc(68) = "Returns the number of individuals in this unit" : CheckCategory(68) = 5
        ' ReturnCRLF takes no arguments. It sits in Logic & Calculations, not Stringlist, because
        ' it works on plain strings rather than on a stringlist.
        CheckTypeNames(69) = "ReturnCRLF" : CheckTypeVarCount(69) = 0 : CheckCategory(69) = 3
        CheckTypeNames(70) = "CheckUnitName" : CheckTypeVarCount(70) = 1 : CheckTypeVarName(70, 1) = "Unit#" : CheckCategory(70) = 5
        CheckTypeNames(71) = "CheckRegimeUnitsMorale" : CheckTypeVarCount(71) = 1
        CheckTypeVarName(71, 1) = "Reg" : CheckCategory(71) = 2
        ' This is an average over all of the regime's units on the map. With no such units there
        ' is nothing to average.
        CheckDesc(71) = "Returns the average morale of all units on map for this regime"
        CheckTypeNames(72) = "CheckRegimeUnitsExperience" : CheckTypeVarCount(72) = 1
        CheckTypeVarName(72, 1) = "Reg" : CheckCategory(72) = 2
        CheckDesc(72) = "Returns the average experience of all units on map for this regime"
        ' This description quotes CheckUnitOwner (check 44) by name. Check 44 reports the regime
        ' at the top of the regime chain, while this check reports the regime that actually holds
        ' the unit.
        CheckTypeNames(73) = "CheckUnitTempOwner" : CheckTypeVarCount(73) = 1
        CheckTypeVarName(73, 1) = "Unit Nr" : CheckCategory(73) = 5
        CheckDesc(73) = "Returns the real owner. If this is a subregime it will actually give back the subregime regime # instead of the uberregime which the normal CheckUnitOwner will return."
        ' Predef numbers are what ExecAddUnit (command 6) and ExecGiveReinforcement (command 33)
        ' take. This check maps one to a unit number, and CheckIsUnitAPreDef (check 151) maps in
        ' the other direction.
        CheckTypeNames(74) = "CheckPreDef" : CheckTypeVarCount(74) = 1
        CheckTypeVarName(74, 1) = "Predef#" : CheckDesc(74) = "Returns unit# of this predef ID#." : CheckCategory(74) = 5
        ' This gives the unit's own total power points. CheckPowerPointsInArea (check 32) works
        ' over an area, filtered by regime, instead.
        CheckTypeNames(75) = "CheckUnitPower" : CheckTypeVarCount(75) = 1
        CheckTypeVarName(75, 1) = "Unit Nr" : CheckCategory(75) = 5
        CheckDesc(75) = "Returns the real total power points in the unit."
        ' Checks 76 and 77 read the special type and sprite placed by ExecSetSpecial (command
        ' 157). That command takes type and sprite first and X and Y last, the reverse of these
        ' checks' argument order.
        CheckTypeNames(76) = "CheckSpecialType" : CheckTypeVarCount(76) = 2 : CheckTypeVarName(76, 1) = "X" : CheckTypeVarName(76, 2) = "Y" : CheckCategory(76) = 4
        CheckTypeNames(77) = "CheckSpecialSprite" : CheckTypeVarCount(77) = 2 : CheckTypeVarName(77, 1) = "X" : CheckTypeVarName(77, 2) = "Y" : CheckCategory(77) = 4
        ' The result is 0 or 1. ExecUnitSelectable (command 102) is the entry that makes a unit
        ' selectable in the popup.
        CheckTypeNames(78) = "CheckUnitSelectable" : CheckTypeVarCount(78) = 1 : CheckTypeVarName(78, 1) = "Unit Nr" : CheckCategory(78) = 5
        CheckDesc(78) = "Returns 0 if not selectable. returns 1 if selectable."
        ' Argument 1 filters target hexes by their VP value, and 0 accepts any hex. A maximum
        ' distance of -1 removes the limit, and the description notes that setting a limit keeps
        ' processing time down.
        CheckTypeNames(79) = "DistanceClosestEnemyHex" : CheckTypeVarCount(79) = 4 : CheckTypeVarName(79, 1) = "Minimum (AI)VP value? 0=any" : CheckTypeVarName(79, 2) = "from X" : CheckTypeVarName(79, 3) = "from Y" : CheckTypeVarName(79, 4) = "Max distance (-1=no maximum)" : CheckCategory(79) = 3
        CheckDesc(79) = "Returns the distance. Max distance can be set to keep processing time down if necc."
        ' The divider scales each unit's power points by distance. For example, a unit of 100
        ' power points 5 hexes away adds 20 with divider 1, adds 10 with divider 2 (double
        ' distance), and adds the full 100 with divider 0.
        CheckTypeNames(80) = "CheckEnemyTroopsCloseBy" : CheckTypeVarCount(80) = 4 : CheckTypeVarName(80, 1) = "Max Distance" : CheckTypeVarName(80, 2) = "from X" : CheckTypeVarName(80, 3) = "from Y" : CheckTypeVarName(80, 4) = "Distance divider modifier (0=none)" : CheckCategory(80) = 3
        CheckDesc(80) = "Max distance sets circle in which too look. Distance divider modifier set by what the power points of a unit are divided. if 0 they are not divided. if 1 they are divided by distance. if 2 by double distance.. etc.."

        ' Morale here, readiness (check 67) and entrenchment (check 209) are all documented as
        ' averages over the unit's subformations.
        CheckTypeNames(81) = "CheckUnitMor" : CheckTypeVarCount(81) = 1 : CheckTypeVarName(81, 1) = "Unit#" : CheckDesc(81) = "Keep in mind this is an average of the subformations." : CheckCategory(81) = 5
        ' Category -1 keeps a retired slot out of every named group, because category names start
        ' at 1. The slot still holds a placeholder name and parameter label. Command slots 38 and
        ' 160 are handled the same way.
        CheckTypeNames(82) = "OBSOLETE" : CheckTypeVarCount(82) = 1 : CheckTypeVarName(82, 1) = "SFType#" : CheckCategory(82) = -1
        ' Checks 83 to 97 read SFType data and are filed in category 7. The third argument of
        ' check 83 picks the attack score (1) or defend score (2) against the given target group.
        ' ExecSFTypePower (command 161) writes both scores in one call.
        CheckTypeNames(83) = "CheckSFTypePower" : CheckTypeVarCount(83) = 3 : CheckTypeVarName(83, 1) = "SFType#" : CheckTypeVarName(83, 2) = "SFType Targetgroup" : CheckTypeVarName(83, 3) = "1=attack score, 2=defend score" : CheckCategory(83) = 7
        CheckTypeNames(84) = "CheckSFTypeDescription" : CheckTypeVarCount(84) = 1 : CheckTypeVarName(84, 1) = "SFType#" : CheckCategory(84) = 7
        ' Check 85 mirrors check 83 for hitpoints, with 1 for attack and 2 for defend.
        ' ExecSFTypeHP (command 164) writes attack and defend hitpoints together.
        CheckTypeNames(85) = "CheckSFTypeHP" : CheckTypeVarCount(85) = 3 : CheckTypeVarName(85, 1) = "SFType#" : CheckTypeVarName(85, 2) = "SFType Targetgroup" : CheckTypeVarName(85, 3) = "1=attack hp, 2=defend hp" : CheckCategory(85) = 7
        ' Move type and move reduction are written back by ExecSFTypeMoveType (command 165) and
        ' ExecSFTypeMoveRedux (command 166). Each takes the SFType and one new value.
        CheckTypeNames(86) = "CheckSFTypeMoveType" : CheckTypeVarCount(86) = 1 : CheckTypeVarName(86, 1) = "SFType#" : CheckCategory(86) = 7
        CheckTypeNames(87) = "CheckSFTypeMoveRedux" : CheckTypeVarCount(87) = 1 : CheckTypeVarName(87, 1) = "SFType#" : CheckCategory(87) = 7

        ' Slots 90 and 91 are not written, so after check 89 the next SFType entry is
        ' CheckSFTypeFuelUse at 92.
        CheckTypeNames(88) = "CheckSFTypeModelLastState" : CheckTypeVarCount(88) = 2
        CheckTypeVarName(88, 1) = "SFType#" : CheckTypeVarName(88, 2) = "Research#" : CheckCategory(88) = 7
        CheckTypeNames(89) = "CheckSFTypeLogo" : CheckTypeVarCount(89) = 2
        CheckTypeVarName(89, 1) = "SFType#" : CheckTypeVarName(89, 2) = "Logo#" : CheckCategory(89) = 7
        ' The second argument picks fuel use for movement (1) or for combat (2). ExecSFTypeFuelUse
        ' (command 170) sets both at once, labelled per 10 AP of movement and per combat round.
        CheckTypeNames(92) = "CheckSFTypeFuelUse" : CheckTypeVarCount(92) = 2
        CheckTypeVarName(92, 1) = "SFtype#" : CheckTypeVarName(92, 2) = "1=ForMovement, 2=ForCombat" : CheckCategory(92) = 7
        ' Game vars and temp vars are read by number here and written by ExecSetGameVar (command
        ' 112) and ExecSetTempVar (command 113). Both commands take the variable number first and
        ' the new value second.
        CheckTypeNames(93) = "CheckGameVar"
        CheckTypeVarCount(93) = 1 : CheckTypeVarName(93, 1) = "Nr" : CheckCategory(93) = 3
        CheckTypeNames(94) = "CheckTempVar" : CheckTypeVarCount(94) = 1 : CheckTypeVarName(94, 1) = "Nr" : CheckCategory(94) = 3
        CheckTypeNames(95) = "CheckRegimePeople" : CheckTypeVarCount(95) = 1 : CheckTypeVarName(95, 1) = "Regime" : CheckCategory(95) = 2
        ' CheckSFTypeVar reads what ExecSetSFTypeVar (command 181) writes, with SFType and Var# in
        ' the same order.
        CheckTypeNames(96) = "CheckSFTypeVar" : CheckTypeVarCount(96) = 2 : CheckTypeVarName(96, 1) = "SFType" : CheckTypeVarName(96, 2) = "Var#" : CheckCategory(96) = 7
        CheckTypeNames(97) = "CheckSFTypeItem" : CheckTypeVarCount(97) = 1 : CheckTypeVarName(97, 1) = "SFType#" : CheckCategory(97) = 7
        CheckTypeNames(98) = "CheckHexVP" : CheckTypeVarCount(98) = 2 : CheckTypeVarName(98, 1) = "X" : CheckTypeVarName(98, 2) = "Y" : CheckCategory(98) = 4
        ' The regime order is sender then receiver. ExecChangeDipOffer (command 194) sets an offer
        ' with the same pair, followed by 0 to cancel or 1 to make the offer.
        CheckTypeNames(99) = "CheckDipOffer" : CheckTypeVarCount(99) = 2 : CheckTypeVarName(99, 1) = "From Regime" : CheckTypeVarName(99, 2) = "Too Regime" : CheckCategory(99) = 2
        ' Slot 100 is not written. The area slot label gives the range 0-9, the same range as the
        ' slot argument of ExecJoinArea (command 14).
        CheckTypeNames(101) = "CheckDefinedAreaID" : CheckTypeVarCount(101) = 2 : CheckTypeVarName(101, 1) = "Slot#(0-9)" : CheckTypeVarName(101, 2) = "Value#" : CheckCategory(101) = 3
        CheckDesc(101) = "Returns first Defined area with that slot&value coupled to it."
        ' ExecChangePeople (command 32) changes the people at a location using the same X and Y,
        ' so this check can confirm the result afterwards.
        CheckTypeNames(102) = "CheckHexPeople" : CheckTypeVarCount(102) = 2 : CheckTypeVarName(102, 1) = "X" : CheckTypeVarName(102, 2) = "Y" : CheckCategory(102) = 4
        CheckDesc(102) = "Returns people number of location here. if any. if not returns -1."

        ' Slot 103 is not written, and slots 105 to 107 are not either, so the entry after 104 is
        ' CheckCalcGetPercent at 108.
        CheckTypeNames(104) = "CheckNonSleepingRegimesToCome" : CheckTypeVarCount(104) = 0 : CheckCategory(104) = 2
        CheckDesc(104) = "Returns the number of regimes that are still to be played in this round that are not put to sleep."
        ' Arguments are the part first and the whole second. For example, X = 25 and Y = 200 asks
        ' for the share 25 makes of 200. CheckPercentage (check 222) takes the same
        ' part-then-total order.
        CheckTypeNames(108) = "CheckCalcGetPercent" : CheckTypeVarCount(108) = 2 : CheckTypeVarName(108, 1) = "Var X" : CheckTypeVarName(108, 2) = "of Var Y" : CheckCategory(108) = 3
        CheckDesc(108) = "Returns the percentage that var X makes up of var Y."
        CheckTypeNames(109) = "CheckLocCounter" : CheckTypeVarCount(109) = 0 : CheckCategory(109) = 3
        CheckDesc(109) = "Returns the number of locations. remember counting starts at 0."
        ' CheckLocX and CheckLocY (check 111) turn a location number into hex coordinates.
        ' CheckHexLocNr (check 117) goes the other way, from X and Y to a location number.
        CheckTypeNames(110) = "CheckLocX" : CheckTypeVarCount(110) = 1 : CheckTypeVarName(110, 1) = "Location#" : CheckCategory(110) = 3
        CheckDesc(110) = "Returns the number of locations. remember counting starts at 0."
        CheckTypeNames(111) = "CheckLocY" : CheckTypeVarCount(111) = 1 : CheckTypeVarName(111, 1) = "Location#" : CheckCategory(111) = 3
        CheckDesc(111) = "Returns the number of locations. remember counting starts at 0."
        ' Slots 112 and 114 are not written. CheckMaxFuelUse is the only check in this method
        ' filed under category 8, and both of its arguments accept -1 for all.
        CheckTypeNames(113) = "CheckMaxFuelUse" : CheckTypeVarCount(113) = 2 : CheckTypeVarName(113, 1) = "Regime (-1=all)" : CheckTypeVarName(113, 2) = "Fuel Type (-1=all)" : CheckCategory(113) = 8
        ' Checks 115 and 116 return names, the hex name by X and Y and the location name by
        ' location number. Their descriptions are written as empty strings rather than left
        ' untouched.
        CheckTypeNames(115) = "CheckHexName" : CheckTypeVarCount(115) = 2 : CheckTypeVarName(115, 1) = "X" : CheckTypeVarName(115, 2) = "Y" : CheckCategory(115) = 4 : CheckDesc(115) = ""
        CheckTypeNames(116) = "CheckLocName" : CheckTypeVarCount(116) = 1 : CheckTypeVarName(116, 1) = "LocNr" : CheckCategory(116) = 4 : CheckDesc(116) = ""
        ' A result of 0 or more is a location number of the kind that checks 110, 111 and 116
        ' take.
        CheckTypeNames(117) = "CheckHexLocNr" : CheckTypeVarCount(117) = 2 : CheckTypeVarName(117, 1) = "X" : CheckTypeVarName(117, 2) = "Y" : CheckCategory(117) = 4
        CheckDesc(117) = "Returns -1 if no Location in hex. 0 or higher if present."
        CheckTypeNames(118) = "CheckHexUnitCounter" : CheckTypeVarCount(118) = 2 : CheckTypeVarName(118, 1) = "X" : CheckTypeVarName(118, 2) = "Y" : CheckCategory(118) = 5
        ' The counter is zero-based, so the number of units is the result plus one. For example, a
        ' result of 2 means three units in slots 0-2, and -1 means the hex is empty. A loop over
        ' CheckHexUnit (check 119) runs from slot 0 up to this value inclusive and skips the loop
        ' entirely on -1.
        CheckDesc(118) = "Returns -1 if no units. Returns 0 is one unit (in slot 0). Returns 1 if two units present (one in slot 0, one in slot1), etc.."
        CheckTypeNames(119) = "CheckHexUnit" : CheckTypeVarCount(119) = 3 : CheckTypeVarName(119, 1) = "X" : CheckTypeVarName(119, 2) = "Y" : CheckTypeVarName(119, 3) = "Unit Slot" : CheckCategory(119) = 5
        CheckDesc(119) = "You should use CheckHexUnitCounter to determine the number of units on the hex. Start with slot=0! "
        ' An empty string gives 0, so this check can test for empty text before CheckSubString
        ' (check 205) or CheckStringPart (check 224) is used on it.
        CheckTypeNames(120) = "CheckStringLength" : CheckTypeVarCount(120) = 1 : CheckTypeVarName(120, 1) = "String" : CheckCategory(120) = 3
        CheckDesc(120) = "Return of 0 means an empty string has been tested."
        ' The check mode selects the figure: 0 for staff percentage, 1 for the combat modifier
        ' percentage and 2 for the morale modifier percentage.
        CheckTypeNames(121) = "CheckUnitStaffPercent" : CheckTypeVarCount(121) = 2 : CheckTypeVarName(121, 1) = "Unit Nr" : CheckTypeVarName(121, 2) = "CheckMode=0,1,2" : CheckCategory(121) = 5
        CheckDesc(121) = "Return the staff % of the unit... you might want to use this check in combination with CheckUnitHqPower since distance is not checked for in this event. Check Mode 0 returns staff%. Check Mode 1 returns combat mod%, Check Mode 2 returns morale mod%. "
        CheckTypeNames(122) = "CheckSFTypeRatio" : CheckTypeVarCount(122) = 1 : CheckTypeVarName(122, 1) = "SFType#" : CheckCategory(122) = 7
        ' CheckSFTypeName reads the name that ExecSFTypeSetName (command 340) can change. By its
        ' label, that command only applies a name longer than one character.
        CheckTypeNames(123) = "CheckSFTypeName" : CheckTypeVarCount(123) = 1 : CheckTypeVarName(123, 1) = "SFType#" : CheckCategory(123) = 7

        CheckTypeNames(124) = "CheckRoadType" : CheckTypeVarCount(124) = 3 : CheckTypeVarName(124, 1) = "X" : CheckTypeVarName(124, 2) = "Y" : CheckTypeVarName(124, 3) = "Direction"
        CheckCategory(124) = 4
        ' Directions here run 0-5 clockwise from north (0 north, 1 north-east through 5
        ' north-west), and -1 means all six. CheckRiverType (125), CheckBridge (126) and
        ' ExecChangeBridge (command 27) use the same 0-5 scale. CheckNeighbour (check 223) and
        ' AI_SetTacticalScript (command 214) number directions 1-6 instead, so a direction taken
        ' from one group cannot be passed to the other unchanged.
        CheckDesc(124) = "Direction: 0=n, 1=ne, 2=se, 3=s, 4=sw, 5=nw. Use direction -1 to test for all directions: first type found is returned. -1 is returned if none."
        CheckTypeNames(125) = "CheckRiverType" : CheckTypeVarCount(125) = 3 : CheckTypeVarName(125, 1) = "X" : CheckTypeVarName(125, 2) = "Y" : CheckTypeVarName(125, 3) = "Direction"
        CheckCategory(125) = 4
        CheckDesc(125) = "Direction: 0=n, 1=ne, 2=se, 3=s, 4=sw, 5=nw. Use direction -1 to test for all directions: first type found is returned. -1 is returned if none."
        ' Only 0 or 1 comes back, so with direction -1 the result says whether any side of the hex
        ' has a bridge. ExecChangeBridge (command 27) sets one side, with -1 to remove a bridge
        ' and 0 or more to place one.
        CheckTypeNames(126) = "CheckBridge" : CheckTypeVarCount(126) = 3 : CheckTypeVarName(126, 1) = "X" : CheckTypeVarName(126, 2) = "Y" : CheckTypeVarName(126, 3) = "Direction"
        CheckCategory(126) = 4
        CheckDesc(126) = "Direction: 0=n, 1=ne, 2=se, 3=s, 4=sw, 5=nw. Use direction -1 to test for all directions. Returns 0 for no bridge and 1 for yes bridge."

        ' Historical vars are keyed by type number, and a type that was never set reads as 0, so a
        ' result of 0 cannot tell a missing type from a stored 0. ExecSetHisVar2 (command 241)
        ' writes these, and ExecRemoveHisVar (command 204) deletes one.
        CheckTypeNames(127) = "CheckHisVar" : CheckTypeVarCount(127) = 2 : CheckTypeVarName(127, 1) = "His Unit ID#" : CheckTypeVarName(127, 2) = "Type#" : CheckCategory(127) = 5
        CheckDesc(127) = "Returns value if type is present. If type is not present it returns 0."
        ' Each theater switch is 0 or 1. For example, passing 1, 0, 0 counts land recon only, and
        ' 1, 1, 1 counts all three theaters.
        CheckTypeNames(128) = "CheckUnitRecon" : CheckTypeVarCount(128) = 4 : CheckTypeVarName(128, 1) = "Unit#" : CheckTypeVarName(128, 2) = "Include land theater 0=no, 1=yes" : CheckTypeVarName(128, 3) = "Include sea theater 0=no, 1=yes" : CheckTypeVarName(128, 4) = "Include air theater 0=no, 1=yes"
        CheckDesc(128) = "Returns total recon points in the unit." : CheckCategory(128) = 5
        ' Unlike CheckRoadType (check 124), which reports a type for a direction, this takes a
        ' specific road type and answers 1 or 0 for the whole hex.
        CheckTypeNames(129) = "CheckRoadTypeSpecific" : CheckTypeVarCount(129) = 3 : CheckTypeVarName(129, 1) = "X" : CheckTypeVarName(129, 2) = "Y" : CheckTypeVarName(129, 3) = "Specific Road Type" : CheckCategory(129) = 4
        CheckDesc(129) = "Check is specied roadtype is present in this hex. Returns 1 if is. Returns 0 if not."
        CheckTypeNames(130) = "CheckHistoricalUnitAverageXP" : CheckTypeVarCount(130) = 1 : CheckTypeVarName(130, 1) = "Unit#" : CheckCategory(130) = 5
        CheckDesc(130) = "Will look up other units on map with the same historical unit and return average xp"

        ' A weight column of -1 switches weighting off. CheckRandomRowStringList2 (check 206)
        ' takes the same two arguments and adds a blocking column as a third.
        CheckTypeNames(131) = "CheckRandomRowStringList" : CheckTypeVarCount(131) = 2 : CheckTypeVarName(131, 1) = "Stringlist ID" : CheckTypeVarName(131, 2) = "Col used as weight (-1=none)" : CheckCategory(131) = 6
        ' The result is a row number or -1. A found row can then be read with CheckStringList
        ' (check 58) using the same list ID. CheckFindInStringList2 (check 242) adds a fourth
        ' argument naming a column that must hold a value above 0.
        CheckTypeNames(132) = "CheckFindInStringList" : CheckTypeVarCount(132) = 3 : CheckTypeVarName(132, 1) = "Stringlist ID" : CheckTypeVarName(132, 2) = "In Col" : CheckTypeVarName(132, 3) = "Find Value" : CheckCategory(132) = 6
        CheckDesc(132) = "Returns row# where value is found or -1 if not."
        CheckTypeNames(133) = "CheckTotalHistoricalUnits" : CheckTypeVarCount(133) = 0 : CheckCategory(133) = 5
        CheckTypeNames(134) = "CheckGetHistoricalUnitID" : CheckTypeVarCount(134) = 1 : CheckTypeVarName(134, 1) = "Slot#" : CheckCategory(134) = 5
        ' CheckTotalHistoricalUnits (check 133) gives the loop bound, and this check turns each
        ' loop slot into an ID. The historical-unit checks that follow take that ID, not the slot.
        ' CheckGetHistoricalUnitSlot (check 196) goes the other way and returns -1 for an unknown
        ' ID.
        CheckDesc(134) = "Keep in mind that this function should be used to scroll through all historical units using a looper from 0 to CheckTotalHistoricalUnits. Use this function to get the actual ID to be used in other functions."

        ' The regime returned here can be changed with ExecSetHistoricalRegime (command 307),
        ' which takes the same historical unit ID followed by a regime slot.
        CheckTypeNames(135) = "CheckGetHistoricalUnitRegime" : CheckTypeVarCount(135) = 1 : CheckTypeVarName(135, 1) = "Historical Unit ID#" : CheckCategory(135) = 5
        ' Argument order is the HQ level, the people of the troops, the people of the HQ, and the
        ' regime.
        CheckTypeNames(136) = "CheckPeopleUnderHQ" : CheckTypeVarCount(136) = 4 : CheckTypeVarName(136, 1) = "HQ level to check" : CheckTypeVarName(136, 2) = "Troop people" : CheckTypeVarName(136, 3) = "HQ people" : CheckTypeVarName(136, 4) = "regime#" : CheckCategory(136) = 5
        ' HQ levels 1-4 here line up with the historical unit types 5-8 used by
        ' CheckGetHistoricalUnitType (check 138) and ExecSetHistoricalUnitType (command 224): 5
        ' corps, 6 army, 7 army group, 8 high command. The level is therefore the type minus 4;
        ' for example, level 2 selects HQs of type 6.
        CheckDesc(136) = "A complicated function. HQ level 1 is HQs with historical unit set to Corps. HQ level 2 is only HQs with historical HQ set to Army, 3=armygroup, 4=high command.. Function returns % of total power points of people on map is under a hq whose historical unit people is set to hqppl. This function could for example be used to check if axis minor are under wehrmacht HQs or under their own."
        CheckTypeNames(137) = "CheckGetHistoricalUnitPeople" : CheckTypeVarCount(137) = 1 : CheckTypeVarName(137, 1) = "Historical Unit ID#" : CheckCategory(137) = 5
        CheckTypeNames(138) = "CheckGetHistoricalUnitType" : CheckTypeVarCount(138) = 1 : CheckTypeVarName(138, 1) = "Historical Unit ID#" : CheckCategory(138) = 5
        CheckDesc(138) = "Returns the type. 5=corps, 6=army, etc.."
        ' The description states that only the length of the officer name is tested, so any
        ' non-empty officer name counts as an officer.
        CheckTypeNames(139) = "CheckGetHistoricalUnitOfficer" : CheckTypeVarCount(139) = 1 : CheckTypeVarName(139, 1) = "Historical Unit ID#" : CheckCategory(139) = 5
        CheckDesc(139) = "returns 1 if officer, returns 0 if not. Basicly the length of officer name is checked."
        ' Case is ignored in all three modes. For example, 'Army Group' and 'armygroup' differ in
        ' mode 1 but match in mode 2, where spaces are removed. Mode 3 matches when string 2 is
        ' found as part of string 1.
        CheckTypeNames(140) = "CheckCompareString" : CheckTypeVarCount(140) = 3 : CheckTypeVarName(140, 1) = "String1" : CheckTypeVarName(140, 2) = "String2" : CheckTypeVarName(140, 3) = "Mode" : CheckCategory(140) = 3
        CheckDesc(140) = "Case insensitive. Mode=1 means it looks if the strings are exactly alike. Mode=2 same but all spaces are removed. Mode=3 means it looks if part of string1 is equal to string 2. Function returns 1 if equal or 0 if not."
        ' CheckMin and CheckMax (check 142) are filed under calculations and pick the smaller or
        ' larger of the two values. For 3 and 7, CheckMin gives 3 and CheckMax gives 7.
        CheckTypeNames(141) = "CheckMin" : CheckTypeVarCount(141) = 2 : CheckTypeVarName(141, 1) = "Value1" : CheckTypeVarName(141, 2) = "Value2" : CheckTypeVarName(141, 3) = "Mode" : CheckCategory(141) = 3
        CheckDesc(141) = "Returns the lowest of the 2 values entered"
        CheckTypeNames(142) = "CheckMax" : CheckTypeVarCount(142) = 2 : CheckTypeVarName(142, 1) = "Value1" : CheckTypeVarName(142, 2) = "Value2" : CheckTypeVarName(142, 3) = "Mode" : CheckCategory(142) = 3
        CheckDesc(142) = "Returns the highest of the 2 values entered"
        CheckTypeNames(143) = "CheckGetHistoricalUnitName" : CheckTypeVarCount(143) = 1 : CheckTypeVarName(143, 1) = "Historical Unit ID#" : CheckCategory(143) = 5
        CheckTypeNames(144) = "CheckGetHistoricalSubparts" : CheckTypeVarCount(144) = 1 : CheckTypeVarName(144, 1) = "Historical Unit ID#" : CheckCategory(144) = 5
        ' The codes are 1 for the challenger, 2 for the opponent and 0 for unset.
        ' ExecSetPbemPlayer (command 219) writes the same 1 or 2 value for a regime.
        CheckTypeNames(147) = "CheckPbemPlayer" : CheckTypeVarCount(147) = 1 : CheckTypeVarName(147, 1) = "Regime#" : CheckCategory(147) = 2
        CheckDesc(147) = "Expert use only! Returns either 1 for pbem player 1 (challenger), 2 for pbem player 2(opponent) or 0 if not set (not a started pbem++ game for example)"
        ' ExecSetDrawGame (command 220) is the entry that sets the draw state this check reports.
        CheckTypeNames(148) = "CheckDrawGame" : CheckTypeVarCount(148) = 0 : CheckCategory(148) = 1
        CheckDesc(148) = "Returns 0 if not. Returns 1 if this is a draw game."
        ' Checks 146 and 145 are written after 147 and 148. This is harmless, because each
        ' statement targets its own slot. The same holds for checks 218-225 and 259, and for
        ' command slots 279 to 350.
        CheckTypeNames(146) = "CheckUnitAP" : CheckTypeVarCount(146) = 1 : CheckTypeVarName(146, 1) = "Unit#" : CheckDesc(146) = "Keep in mind this is the lowest AP subformations."
        CheckCategory(146) = 5
        CheckTypeNames(145) = "CheckTotalSupplyUse"
        CheckTypeVarCount(145) = 1 : CheckTypeVarName(145, 1) = "Regime #" : CheckCategory(145) = 2
        CheckDesc(145) = "Returns the BasicSupplyUse of all troops on the map added up."

        ' Passing -1 as the regime changes the result from a hand count to the highest card slot.
        ' That slot is the bound to use after ExecCopyActionCard (command 76) has extended the
        ' card list.
        CheckTypeNames(149) = "CheckTotalActioncards" : CheckTypeVarCount(149) = 3 : CheckTypeVarName(149, 1) = "Regime #" : CheckTypeVarName(149, 2) = "Category # (-1=all)" : CheckTypeVarName(149, 3) = "Color # (-1=all)" : CheckCategory(149) = 2
        CheckDesc(149) = "Returns the total number of action cards the regime has in hand. However if you set regime=-1 it returns the top action card slot in the actioncard list. This is usefull if your manually adding actioncards through events."
        ' 0 means no modifier, and any positive value is a percentage bonus. The description ties
        ' it to the AI difficulty chosen when the scenario is set up.
        CheckTypeNames(150) = "CheckAICombatMod" : CheckTypeVarCount(150) = 1 : CheckTypeVarName(150, 1) = "Regime" : CheckCategory(150) = 2
        CheckDesc(150) = "Gives back the AI combat modifier. 0=none, >0 is the percentual bonus. (This is the AI difficulty in the scenario setup screen)"
        ' -1 means the unit is not a predef. Any other result is a predef ID, which CheckPreDef
        ' (check 74) maps back to a unit number.
        CheckTypeNames(151) = "CheckIsUnitAPreDef" : CheckTypeVarCount(151) = 1 : CheckTypeVarName(151, 1) = "Unr#" : CheckDesc(151) = "Returns -1 if not a predef. Returns the predef ID # if it is a predef." : CheckCategory(151) = 5
        ' Results are integers, so fractional rule vars need the multiply flag to be read at all.
        ' For example, a rule var of 0.4 comes back as 40 with flag 1. ExecSetRuleVar (command 31)
        ' is the write-side counterpart and divides by 100 in the same way.
        CheckTypeNames(152) = "CheckRuleVar" : CheckTypeVarCount(152) = 2 : CheckTypeVarName(152, 1) = "RuleVar#" : CheckTypeVarName(152, 2) = "Mulitply by 100? 0=no 1=yes" : CheckDesc(152) = "Multiply option is there because some rulevar have single values like 0.4 or 0.03. And the scripting sytem can only handle integers."
        CheckCategory(152) = 1
        ' Setting the second argument to 1 restricts the search to staff subformations.
        CheckTypeNames(153) = "CheckUnitXP" : CheckTypeVarCount(153) = 2 : CheckTypeVarName(153, 1) = "Unit#" : CheckTypeVarName(153, 2) = "Only if staff (0=no,1=yes)" : CheckDesc(153) = "Keep in mind that it returns the highest XP found in any subformation." : CheckCategory(153) = 5
        ' An empty string means the historical unit has no commander, so CheckStringLength (check
        ' 120) on the result gives 0 in that case.
        CheckTypeNames(154) = "CheckGetHistoricalUnitCommanderName" : CheckTypeVarCount(154) = 1 : CheckTypeVarName(154, 1) = "Historical Unit ID#"
        CheckCategory(154) = 5
        CheckDesc(154) = "Returns the commandername (not the his.unit name!). If no commander empty string is returned."

        ' The search stops at the first match and only looks at units on the map. -1 means no unit
        ' carried that commander name.
        CheckTypeNames(155) = "CheckFindHistoricalUnitWithCommanderName" : CheckTypeVarCount(155) = 1 : CheckTypeVarName(155, 1) = "Commander Name" : CheckCategory(155) = 5
        CheckDesc(155) = "Returns the first historical unit ID number of a unit ON the map with this commander name present. -1= none find. "
        ' The flag covers only the current turn, so a change made in an earlier turn reads as 0.
        CheckTypeNames(156) = "CheckUnitHQChanged" : CheckTypeVarCount(156) = 1 : CheckTypeVarName(156, 1) = "Unit Nr" : CheckCategory(156) = 5
        CheckDesc(156) = "Returns 1 if the unit HQ has been changed in this turn. Returns 0 if not."
        CheckTypeNames(157) = "CheckHistoricalUnitAirAndNavy" : CheckTypeVarCount(157) = 3 : CheckTypeVarName(157, 1) = "His Unit ID#" : CheckTypeVarName(157, 2) = "Check for air theater troops? 0=no,1=yes" : CheckTypeVarName(157, 3) = "Check for navy theater troops? 0=no,1=yes"
        CheckCategory(157) = 5
        CheckDesc(157) = "Returns 1 if those troops are present. 0 if not."
        ' The third argument picks the property: 1 tests for an airbase, and 2 tests for a port,
        ' where the port case also needs sea next to the hex.
        CheckTypeNames(158) = "CheckForLocationProperty" : CheckTypeVarCount(158) = 4 : CheckTypeVarName(158, 1) = "X" : CheckTypeVarName(158, 2) = "Y" : CheckTypeVarName(158, 3) = "1=airbase, 2=port(and sea next door)" : CheckCategory(158) = 3
        CheckDesc(158) = "Returns 1 if property is available, Returns 0 if not."

        ' Library checks in category 10 take the library name first. This one maps a stringlist ID
        ' from the library's own numbering to the ID it has in the current scenario.
        CheckTypeNames(159) = "CheckGetStringlistID" : CheckTypeVarCount(159) = 2 : CheckTypeVarName(159, 1) = "Library Name" : CheckTypeVarName(159, 2) = "Stringlist ID" : CheckCategory(159) = 10
        CheckDesc(159) = "Use when writing library events to get correct stringlist when library is used. This Check returns always the correct ID of the stringlist. "
        ' Global libvars are written by ExecSetGlobalLibVar (command 237), which takes the same
        ' library name and variable name before the new value.
        CheckTypeNames(160) = "CheckLibVarGlobal" : CheckTypeVarCount(160) = 2 : CheckTypeVarName(160, 1) = "Library Name" : CheckTypeVarName(160, 2) = "Variable Name" : CheckCategory(160) = 10
        CheckDesc(160) = "Returns the value of specified global libvar. "
        ' Checks 161 and 162 translate a picture slot from the library's numbering into the
        ' current one. The description asks library events to make this call before showing a
        ' picture, so that a picture slot written into the library still resolves correctly.
        CheckTypeNames(161) = "CheckGetEventPic" : CheckTypeVarCount(161) = 2 : CheckTypeVarName(161, 1) = "Library Name" : CheckTypeVarName(161, 2) = "Orig eventPic SlotNr" : CheckCategory(161) = 10
        CheckDesc(161) = "Returns the current eventPic Nr. If you are writing library events that use eventpics you should always call this check first. "
        CheckTypeNames(162) = "CheckGetSmallPic" : CheckTypeVarCount(162) = 2 : CheckTypeVarName(162, 1) = "Library Name" : CheckTypeVarName(162, 2) = "Orig smallPic SlotNr" : CheckCategory(162) = 10
        CheckDesc(162) = "Returns the current smallPic Nr.  If you are writing library events that use small pics you should always call this check first.  "
        CheckTypeNames(163) = "CheckGetCurrentDateString" : CheckTypeVarCount(163) = 0 : CheckCategory(163) = 3
        CheckDesc(163) = "Returns a string thats date formatted. Keep in mind that strings when compared using <,>,=, etc.. are compared as if they were dates."
        ' Argument order here is Day, Month, Year, Hour. CheckDifferenceInDays (check 22) takes
        ' Year, Month, Day, and ExecChangeDate (command 153) takes Day, Month, Year, so date
        ' arguments cannot be copied between these entries in the same order. Because date strings
        ' compare as dates, the results of this check and of CheckGetCurrentDateString (163) can
        ' be tested with < and > directly.
        CheckTypeNames(164) = "CheckGetDateString" : CheckTypeVarCount(164) = 0 : CheckTypeVarCount(164) = 4 : CheckTypeVarName(164, 1) = "Day" : CheckTypeVarName(164, 2) = "Month"
        ' CheckTypeVarCount(164) is written twice on the line above. The later value, 4, is the
        ' one kept, and it matches the four labels.
        CheckTypeVarName(164, 3) = "Year" : CheckTypeVarName(164, 4) = "Hour" : CheckCategory(164) = 3
        CheckDesc(164) = "Returns a string thats date formatted. Keep in mind that strings when compared using <,>,=, etc.. are compared as if they were dates."

        ' Each ...ByLib check maps an ID from the named library's own numbering to the number it
        ' has in the current scenario. A library event that hard-codes a slot number would point
        ' to the wrong entry once the library is imported into a scenario with different
        ' numbering.
        CheckTypeNames(165) = "CheckGetHistoricalIDByLib" : CheckTypeVarCount(165) = 2 : CheckTypeVarName(165, 1) = "Library Name" : CheckTypeVarName(165, 2) = "ID" : CheckCategory(165) = 10
        CheckDesc(165) = "Returns the ID of the historical unit/historical model in the current scenario.  "
        CheckTypeNames(166) = "CheckGetHistoricalIDForCommanderByLib" : CheckTypeVarCount(166) = 2 : CheckTypeVarName(166, 1) = "Library Name" : CheckTypeVarName(166, 2) = "ID" : CheckCategory(166) = 10
        CheckDesc(166) = "Returns the ID of the commander in the current scenario.  "
        CheckTypeNames(167) = "CheckGetPeopleByLib" : CheckTypeVarCount(167) = 2 : CheckTypeVarName(167, 1) = "Library Name" : CheckTypeVarName(167, 2) = "ID" : CheckCategory(167) = 10
        CheckDesc(167) = "Returns the slot of the people in the current scenario.  "
        CheckTypeNames(168) = "CheckGetRegimeByLib" : CheckTypeVarCount(168) = 2 : CheckTypeVarName(168, 1) = "Library Name" : CheckTypeVarName(168, 2) = "ID" : CheckCategory(168) = 10
        CheckDesc(168) = "Returns the slot of the regime in the current scenario.  "
        CheckTypeNames(169) = "CheckGetSFTypeByLib" : CheckTypeVarCount(169) = 2 : CheckTypeVarName(169, 1) = "Library Name" : CheckTypeVarName(169, 2) = "ID" : CheckCategory(169) = 10
        CheckDesc(169) = "Returns the slot of the SFType in the current scenario.  "
        CheckTypeNames(170) = "CheckGetEventByLib" : CheckTypeVarCount(170) = 2 : CheckTypeVarName(170, 1) = "Library Name" : CheckTypeVarName(170, 2) = "ID" : CheckCategory(170) = 10
        CheckDesc(170) = "Returns the slot of the event in the current scenario.  "
        ' This mapping works on an action card slot rather than an ID, as its label Library Slot
        ' shows. The result is the card's slot in the current scenario.
        CheckTypeNames(171) = "CheckGetCardByLib" : CheckTypeVarCount(171) = 2 : CheckTypeVarName(171, 1) = "Library Name" : CheckTypeVarName(171, 2) = "Library Slot" : CheckCategory(171) = 10
        CheckDesc(171) = "Returns the slot of the actioncard in the current scenario.  "
        ' The LibVar checks take the scenario slot first and the library name second.
        ' CheckLibVarHex (check 180) takes X and Y before the library name instead, so argument
        ' order has to be read per entry.
        CheckTypeNames(172) = "CheckLibVarHistorical" : CheckTypeVarCount(172) = 3 : CheckTypeVarName(172, 1) = "Historical Unit Slot (in this scenario)" : CheckTypeVarName(172, 2) = "Library Name" : CheckTypeVarName(172, 3) = "LibVar Name" : CheckCategory(172) = 10
        CheckDesc(172) = "Returns the value of specified Libvar for historical unit or historical model. "
        CheckTypeNames(173) = "CheckLibVarLandscape" : CheckTypeVarCount(173) = 3 : CheckTypeVarName(173, 1) = "Landscape Slot (in this scenario)" : CheckTypeVarName(173, 2) = "Library Name" : CheckTypeVarName(173, 3) = "LibVar Name" : CheckCategory(173) = 10
        CheckDesc(173) = "Returns the value of specified Libvar. "
        CheckTypeNames(174) = "CheckLibVarPeople" : CheckTypeVarCount(174) = 3 : CheckTypeVarName(174, 1) = "People Slot (in this scenario)" : CheckTypeVarName(174, 2) = "Library Name" : CheckTypeVarName(174, 3) = "LibVar Name" : CheckCategory(174) = 10
        CheckDesc(174) = "Returns the value of specified Libvar. "
        CheckTypeNames(175) = "CheckLibVarRegime" : CheckTypeVarCount(175) = 3 : CheckTypeVarName(175, 1) = "Regime Slot (in this scenario)" : CheckTypeVarName(175, 2) = "Library Name" : CheckTypeVarName(175, 3) = "LibVar Name" : CheckCategory(175) = 10
        CheckDesc(175) = "Returns the value of specified Libvar. "
        CheckTypeNames(176) = "CheckLibVarRiver" : CheckTypeVarCount(176) = 3 : CheckTypeVarName(176, 1) = "River Slot (in this scenario)" : CheckTypeVarName(176, 2) = "Library Name" : CheckTypeVarName(176, 3) = "LibVar Name" : CheckCategory(176) = 10
        CheckDesc(176) = "Returns the value of specified Libvar. "
        CheckTypeNames(177) = "CheckLibVarRoad" : CheckTypeVarCount(177) = 3 : CheckTypeVarName(177, 1) = "Road Slot (in this scenario)" : CheckTypeVarName(177, 2) = "Library Name" : CheckTypeVarName(177, 3) = "LibVar Name" : CheckCategory(177) = 10
        CheckDesc(177) = "Returns the value of specified Libvar. "
        CheckTypeNames(178) = "CheckLibVarSFType" : CheckTypeVarCount(178) = 3 : CheckTypeVarName(178, 1) = "SFType Slot (in this scenario)" : CheckTypeVarName(178, 2) = "Library Name" : CheckTypeVarName(178, 3) = "LibVar Name" : CheckCategory(178) = 10
        CheckDesc(178) = "Returns the value of specified Libvar. "
        CheckTypeNames(179) = "CheckLibVarLocType" : CheckTypeVarCount(179) = 3 : CheckTypeVarName(179, 1) = "LocType Slot (in this scenario)" : CheckTypeVarName(179, 2) = "Library Name" : CheckTypeVarName(179, 3) = "LibVar Name" : CheckCategory(179) = 10
        CheckDesc(179) = "Returns the value of specified Libvar. "
        CheckTypeNames(180) = "CheckLibVarHex" : CheckTypeVarCount(180) = 4 : CheckTypeVarName(180, 1) = "X" : CheckTypeVarName(180, 2) = "Y" : CheckTypeVarName(180, 3) = "Library Name" : CheckTypeVarName(180, 4) = "LibVar Name" : CheckCategory(180) = 10
        CheckDesc(180) = "Returns the value of specified libvar of that hex. No value set returns 0. "
        ' The first argument is a commander's historical unit slot, not an ID, like the scenario
        ' slot taken by check 172.
        CheckTypeNames(181) = "CheckLibVarCommander" : CheckTypeVarCount(181) = 3 : CheckTypeVarName(181, 1) = "Commanders Historical Unit Slot" : CheckTypeVarName(181, 2) = "Library Name" : CheckTypeVarName(181, 3) = "LibVar Name" : CheckCategory(181) = 10
        CheckDesc(181) = "Returns the value of specified Libvar for historical commander. "
        ' 1 means the SFType is shown in lists and 0 means it is hidden. Hidden types serve as
        ' base models in the troop type editor.
        CheckTypeNames(182) = "CheckVisible" : CheckTypeVarCount(182) = 1 : CheckTypeVarName(182, 1) = "SFType#" : CheckCategory(182) = 7
        CheckDesc(182) = "Returns 1 if visible (dont show in list=false), returns 0 if not (dont show in list=true). Invisible SFTypes are used as base models in the Intermediate TroopType editor."
        CheckTypeNames(183) = "CheckSFTypeCounter" : CheckTypeVarCount(183) = 0 : CheckCategory(183) = 7
        ' This returns the highest slot, not a count. If the highest filled slot is 9, it returns
        ' 9, so a loop over SFTypes has to include that value.
        CheckDesc(183) = "Returns the highest SFType slot."
        ' Mode 1 returns the theater code (0 land, 1 sea, 2 air), and mode 2 returns the unit
        ' group instead.
        CheckTypeNames(184) = "CheckSFTypeTheaterOrGroup" : CheckTypeVarCount(184) = 2 : CheckTypeVarName(184, 1) = "SFType#" : CheckTypeVarName(184, 2) = "1=Check Theater, 2=CheckUnitGroup" : CheckCategory(184) = 7
        CheckDesc(184) = "Theater codes are: 0=land, 1=sea, 2=air."
        ' This returns the ID of the model a historical unit is based on. ExecAddHistoricalUnit
        ' (command 110) creates such instances when it is given a model.
        CheckTypeNames(185) = "CheckHistoricalUnitMaster" : CheckTypeVarCount(185) = 1 : CheckTypeVarName(185, 1) = "Historical Unit ID" : CheckCategory(185) = 5
        CheckDesc(185) = "Returns the historical unit model ID"
        CheckTypeNames(186) = "CheckRegimeName" : CheckTypeVarCount(186) = 1 : CheckTypeVarName(186, 1) = "RegimeNr" : CheckCategory(186) = 2
        ' The counters are reset after late-turn events run, so they have to be read during or
        ' before the late-turn events of the turn they describe. Type 6 is a plain 0 or 1, while
        ' types 1 to 5 are AP totals.
        CheckTypeNames(187) = "CheckUnitActivity" : CheckTypeVarCount(187) = 2 : CheckTypeVarName(187, 1) = "Unit Nr" : CheckTypeVarName(187, 2) = "Activity Data Type" : CheckCategory(187) = 5
        CheckDesc(187) = "These stats are reset after lateTurn events are executed. Activity Data Types are 1=Offensive combat AP spent, 2=Defensive combat AP spent, 3=Move AP spent, 4=Off+Def AP spent, 5=Off+Def+Move AP spent. 6=Did unit spent move AP or moved (0=no, 1=yes) "
        CheckTypeNames(188) = "CheckGetPreDefIDByLib" : CheckTypeVarCount(188) = 2 : CheckTypeVarName(188, 1) = "Library Name" : CheckTypeVarName(188, 2) = "PreDefID" : CheckCategory(188) = 10
        CheckDesc(188) = "Returns the preDefID in the current scenario for a the PreDefID inside a specific library.  "
        ' Tempstrings are written by ExecSetTempString (command 115) and extended by
        ' ExecAppendTempString (command 245). Both take the tempstring number first.
        CheckTypeNames(189) = "CheckTempString" : CheckTypeVarCount(189) = 1 : CheckTypeVarName(189, 1) = "TempString #" : CheckCategory(189) = 3
        CheckTypeNames(190) = "CheckPopupSkipped" : CheckTypeVarCount(190) = 0
        CheckDesc(190) = "Returns 1 if popup skipped otherwise returns 0." : CheckCategory(190) = 3
        ' Results rise with knowledge: 0 not visible, 1 a question-mark counter, 2 fuzzy
        ' information and 3 exact strength. A test of result >= 2 therefore means at least fuzzy
        ' information.
        CheckTypeNames(191) = "CheckForUnitVisibleToPlayer" : CheckTypeVarCount(191) = 2 : CheckTypeVarName(191, 1) = "Unit Number" : CheckTypeVarName(191, 2) = "Player Number"
        CheckDesc(191) = "Returns 1,2,3 if unit is visible. Returns 0 if it is not. 1=?mark counter, 2=fuzzy info, 3=exact strength known " : CheckCategory(191) = 3
        ' ExecSetShrowd (command 288) switches fog of war. Its mode label lists 4 for FOW only and
        ' 0 for off.
        CheckTypeNames(192) = "CheckFOW" : CheckTypeVarCount(192) = 0
        CheckDesc(192) = "Returns 1 if fow is on. 0 if off." : CheckCategory(192) = 1
        CheckTypeNames(193) = "CheckMoveOriginX" : CheckTypeVarCount(193) = 2 : CheckTypeVarName(193, 1) = "X" : CheckTypeVarName(193, 2) = "Y"
        ' CheckMoveOriginX and CheckMoveOriginY (checks 193 and 194) read state left behind by
        ' ExecSetMoveMatrix (command 202) or ExecSetSupplyMatrix (command 145). This text quotes
        ' both command names, so renaming either entry means updating both descriptions. The 9999
        ' limit quoted here is the same unreachable marker those commands write.
        CheckDesc(193) = "You should only call this function if ExecSetMoveMatrix or ExecSetSupplyMatrix has been called before it. Any hex that has a moveable score (<9999) and that is not the source hex of the matrix called will have an origin. These 2 functions (x and y) will return that origin coordinate. -1 is returned if no origin hex is available."
        CheckCategory(193) = 4
        CheckTypeNames(194) = "CheckMoveOriginY" : CheckTypeVarCount(194) = 2 : CheckTypeVarName(194, 1) = "X" : CheckTypeVarName(194, 2) = "Y"
        CheckCategory(194) = 4
        CheckDesc(194) = "You should only call this function if ExecSetMoveMatrix or ExecSetSupplyMatrix has been called before it. Any hex that has a moveable score (<9999) and that is not the source hex of the matrix called will have an origin. These 2 functions (x and y) will return that origin coordinate. -1 is returned if no origin hex is available."

        ' This reads the cost that ExecActionCardPPCost (command 49) changes. Both take the card
        ' slot first.
        CheckTypeNames(195) = "CheckActionCardPPCost" : CheckTypeVarCount(195) = 1 : CheckTypeVarName(195, 1) = "Card slot #" : CheckCategory(195) = 2
        CheckDesc(195) = "Returns the PP cost of the action card specified."
        CheckTypeNames(196) = "CheckGetHistoricalUnitSlot" : CheckTypeVarCount(196) = 1 : CheckTypeVarName(196, 1) = "ID#" : CheckCategory(196) = 5
        CheckDesc(196) = "Supply the historical unit ID# and get the slot# in return. If not found it will return -1."
        ' Tempvars 0 and 1 of a card are set by ExecSetActionCard (command 77), which takes them
        ' as its second and third arguments.
        CheckTypeNames(197) = "CheckActionCardTempVar" : CheckTypeVarCount(197) = 2 : CheckTypeVarName(197, 1) = "Card slot #" : CheckTypeVarName(197, 2) = "Tempvar 0 or 1" : CheckCategory(197) = 2
        CheckDesc(197) = "Returns the tempvar number selected."
        ' Checks 198, 260 and 262 all return a library name as a string: for a card, for an SFType
        ' and for the event that is running, respectively.
        CheckTypeNames(198) = "CheckLibraryOfCard" : CheckTypeVarCount(198) = 1 : CheckTypeVarName(198, 1) = "Action Card Slot" : CheckCategory(198) = 10
        CheckDesc(198) = "Returns a string with the library name.  "
        ' The pool flag is set by ExecCommanderPool (command 208), with 1 for in the pool and 0
        ' for out of it.
        CheckTypeNames(199) = "CheckGetCommanderPoolValue" : CheckTypeVarCount(199) = 1 : CheckTypeVarName(199, 1) = "ID#" : CheckCategory(199) = 5
        CheckDesc(199) = "Returns 1 if in pool. Returns 0 if not. "
        ' Following the description's example, 4 modulo 3 is 1. A round number taken modulo 2
        ' therefore alternates between 0 and 1, which suits events that fire every other round.
        CheckTypeNames(200) = "CheckModulo" : CheckTypeVarCount(200) = 2 : CheckTypeVarName(200, 1) = "Number" : CheckTypeVarName(200, 2) = "Divider" : CheckCategory(200) = 3
        CheckDesc(200) = "Return (number) modulo (divider)... For example 4 modulo 3 = 1"
        ' Start and end values are both inclusive, so start 1 and end 3 covers hexes whose slot
        ' holds 1, 2 or 3.
        CheckTypeNames(201) = "CheckSlotOwnerPercentage" : CheckTypeVarCount(201) = 4 : CheckTypeVarName(201, 1) = "AreaSlot#" : CheckTypeVarName(201, 2) = "Startval (>=)" : CheckTypeVarName(201, 3) = "Endval (<=)" : CheckTypeVarName(201, 4) = "Owner"
        CheckCategory(201) = 4
        CheckDesc(201) = "Returns a percentage of the specified areaslots between start and endvalue occupied by owner regime slot#"
        ' The search is centred on the coordinate from SetAreaXY, so that has to be set first. A
        ' result of -1 means no value qualified within supply range and the maximum distance.
        CheckTypeNames(202) = "CheckSlotNotInAIList" : CheckTypeVarCount(202) = 4 : CheckTypeVarName(202, 1) = "AreaSlot#" : CheckTypeVarName(202, 2) = "Startval (>=)" : CheckTypeVarName(202, 3) = "Endval (<=)" : CheckTypeVarName(202, 4) = "Max Dist"
        CheckCategory(202) = 4
        CheckDesc(202) = "Within areaslot returns a value out of the range between start and endvalue occupied by current regime owner slot# closest to SetAreaXY specified. Returns -1 if nothing found. Function only looks within supply range of SetAreaXY and only within MaxDist."
        ' The third argument selects the output: 1 for X, 2 for Y and 3 for the regime.
        CheckTypeNames(203) = "CheckSlotValueFirstXY" : CheckTypeVarCount(203) = 3 : CheckTypeVarName(203, 1) = "AreaSlot#" : CheckTypeVarName(203, 2) = "Value" : CheckTypeVarName(203, 3) = "What? 1=x,2=y,3=reg"
        CheckCategory(203) = 4
        ' Only values of 1 or more can be searched for, so a search for 0 or a negative value
        ' finds nothing.
        CheckDesc(203) = "Within areaslot returns the x,y coordinate first found with the value given (x or y). Only values >= 1 work."

        ' A negative number comes back positive, so -7 returns 7, while 0 and positive values come
        ' back unchanged.
        CheckTypeNames(204) = "CheckAbs" : CheckTypeVarCount(204) = 1 : CheckTypeVarName(204, 1) = "Number" : CheckCategory(204) = 3
        CheckDesc(204) = "Return the absolute of the number passed"

        CheckTypeNames(205) = "CheckSubString" : CheckTypeVarCount(205) = 3 : CheckTypeVarName(205, 1) = "String" : CheckTypeVarName(205, 2) = "Position" : CheckTypeVarName(205, 3) = "Length" : CheckCategory(205) = 3
        ' Positions are 1-based, so in 'abcdef' position 1 is 'a'. CheckAppendString (check 207)
        ' counts the same way: inserting at position 2 puts the new text before 'b'.
        CheckDesc(205) = "For example. If string='abcdef' then position 2, length 2 will return 'bc'"

        ' In the block column, values of 0 or less let a row through and values of 1 or more
        ' exclude it. Passing -1 as the block column switches blocking off altogether.
        CheckTypeNames(206) = "CheckRandomRowStringList2" : CheckTypeVarCount(206) = 3 : CheckTypeVarName(206, 1) = "Stringlist ID" : CheckTypeVarName(206, 2) = "Col used as weight (-1=none)" : CheckTypeVarName(206, 3) = "Col used as block (-1=none)" : CheckCategory(206) = 6
        CheckDesc(206) = "Concerning the block column. <= 0 will be considered NOT blocked. >= 1 will be considered blocked. Returns -1 if no suitable row found. "

        CheckTypeNames(207) = "CheckAppendString" : CheckTypeVarCount(207) = 4 : CheckTypeVarName(207, 1) = "String" : CheckTypeVarName(207, 2) = "Position" : CheckTypeVarName(207, 3) = "String to Insert"
        CheckTypeVarName(207, 4) = "Mode" : CheckCategory(207) = 3
        CheckDesc(207) = "Mode 0 = Insert, Mode 1 = Overwrite. Example: string 'abcdef', pos=2, stringToInsert='123', mode=0 results in 'a123bcdef'"

        ' For 'the old bridge', mode 0 gives 'The old bridge', mode 1 'The Old Bridge', mode 2
        ' 'THE OLD BRIDGE' and mode 3 'the old bridge'.
        CheckTypeNames(208) = "CheckCapitalise" : CheckTypeVarCount(208) = 2 : CheckTypeVarName(208, 1) = "String" : CheckTypeVarName(208, 2) = "Mode" : CheckCategory(208) = 3
        CheckDesc(208) = "Mode 0 = Cap. 1st char of phrase, Mode 1 = Cap 1st char each word, Mode 2 = Cap all, Mode 3 = lowercase all"

        CheckTypeNames(209) = "CheckUnitEntrench" : CheckTypeVarCount(209) = 1 : CheckTypeVarName(209, 1) = "Unit#" : CheckDesc(209) = "Keep in mind this is an average of the subformations." : CheckCategory(209) = 5
        CheckTypeNames(210) = "CheckImportStringList" : CheckTypeVarCount(210) = 2 : CheckTypeVarName(210, 1) = "Stringlist ID" : CheckTypeVarName(210, 2) = "Filename" : CheckCategory(210) = 6
        ' Return codes are 1 for success, -1 for a missing file and -2 for a corrupt file. The
        ' stringlist is fully replaced, so nothing of the old contents survives, even on a partial
        ' file. ExecExportStringlist (command 260) writes to the same metadata directory, so a
        ' file it writes can be read back here under the same filename, extension included.
        CheckDesc(210) = "Will replace said stringlist with the contents of the filename. This will be a full replacement and nothing of old contents will remain. Directory used is the 'metadata' directory. Please include a file extension in the filename like .txt. Returns 1 on succes. Returns -1 on file not found. Returns -2 on data corruption of file. "
        ' Integrity is a percentage from 0 to 100.
        CheckTypeNames(211) = "CheckUnitIntegrity" : CheckTypeVarCount(211) = 1 : CheckTypeVarName(211, 1) = "Unit#" : CheckDesc(211) = "Returns a percentage between 0-100. " : CheckCategory(211) = 5
        ' Modes 0 and 1 both return the consumption percentage. Mode 2 switches to missing supply
        ' and mode 3 to missing fuel.
        CheckTypeNames(212) = "CheckUnitSupplyConsumption" : CheckTypeVarCount(212) = 2 : CheckTypeVarName(212, 1) = "Unit#" : CheckTypeVarName(212, 2) = "Mode" : CheckDesc(212) = "Mode<=1 : Returns a percentage between 0-100. Mode 2: Returns missing supply, Mode 3: Returns missing fuel" : CheckCategory(212) = 5

        ' Key lists hold the key in column 0 and the value in column 1. ExecKey (262), ExecKeyAdd
        ' (263), CheckKeyExists (229) and CheckReplaceFlags (231) assume the same layout. The
        ' double-key entries (checks 245 and 246, commands 310 and 311) shift everything by one
        ' column: an ID value in column 0, the key in column 1 and the value in column 2.
        CheckTypeNames(213) = "CheckKey" : CheckTypeVarCount(213) = 2 : CheckTypeVarName(213, 1) = "Stringlist ID" : CheckTypeVarName(213, 2) = "Key name" : CheckDesc(213) = "Presumes key names in column 0 and values in column 1 " : CheckCategory(213) = 6
        CheckTypeNames(224) = "CheckStringPart" : CheckTypeVarCount(224) = 2 : CheckTypeVarName(224, 1) = "String" : CheckTypeVarName(224, 2) = "Part #" : CheckCategory(224) = 3
        ' Parts are split on @, so 'a@b@c' has three parts, and CheckStringPartCounter (check 225)
        ' returns 3 for it. ExecSetStringPart (command 286) and ExecStringPartAdd (command 287)
        ' write parts using the same separator. Text that contains an @ of its own therefore
        ' splits there too.
        CheckDesc(224) = "Returns the stringpart specified. Remember @ is used as a seperator. "
        CheckTypeNames(225) = "CheckStringPartCounter" : CheckTypeVarCount(225) = 1 : CheckTypeVarName(225, 1) = "String" : CheckCategory(225) = 3
        CheckDesc(225) = "Returns the number of string parts in the string. Remember @ is used as a seperator. "

        ' Slots 214 to 217 and 220 to 221 are not written in this method.
        CheckTypeNames(218) = "CheckSqrt" : CheckTypeVarCount(218) = 1 : CheckTypeVarName(218, 1) = "Number" : CheckCategory(218) = 3
        CheckDesc(218) = "Returns the square root of the number."
        ' Both bounds are inclusive, so 1 and 6 yields a value from 1 to 6, like a die.
        CheckTypeNames(219) = "CheckRandomNumber" : CheckTypeVarCount(219) = 2 : CheckTypeVarName(219, 1) = "Number1" : CheckTypeVarName(219, 2) = "Number2" : CheckCategory(219) = 3
        CheckDesc(219) = "Returns a random number including and between number1 and number2 "

        ' Part first and total second, so 30 and 120 asks what share 30 makes of 120.
        CheckTypeNames(222) = "CheckPercentage" : CheckTypeVarCount(222) = 2 : CheckTypeVarName(222, 1) = "Number 1 (part)" : CheckTypeVarName(222, 2) = "Number 2 (total)" : CheckCategory(222) = 3
        CheckDesc(222) = "Returns how much percentage points number 1 if of number 2."

        ' Mode 1 returns the neighbour's X and mode 2 its Y, so two calls with the same direction
        ' give the full coordinate. -1 marks a neighbour that lies off the map.
        CheckTypeNames(223) = "CheckNeighbour" : CheckTypeVarCount(223) = 4 : CheckTypeVarName(223, 1) = "X" : CheckTypeVarName(223, 2) = "Y" : CheckTypeVarName(223, 3) = "Direction" : CheckTypeVarName(223, 4) = "Mode" : CheckCategory(223) = 4
        CheckDesc(223) = "Direction=1-6. Mode=1 returns X. Mode=2 returns Y. Returns -1 if neighbour is off-map."

        ' The arguments are a number, how many square roots to take and a final multiplier.
        ' Multiplying after the roots keeps decimals visible as integers: one root of 2 times 100
        ' comes out at about 141.
        CheckTypeNames(226) = "CheckSqrt2" : CheckTypeVarCount(226) = 3 : CheckTypeVarName(226, 1) = "Number" : CheckTypeVarName(226, 2) = "Number square roots" : CheckTypeVarName(226, 3) = "Multiply result by" : CheckCategory(226) = 3
        CheckDesc(226) = "Returns the square root of the number. Allow for betting calculation of floating point numbers."

        ' The divisor lets an integer stand for a decimal. For example, 1234 divided by 100 with
        ' two decimals describes 12.34, and the result is returned as text.
        CheckTypeNames(227) = "CheckDecimal" : CheckTypeVarCount(227) = 3 : CheckTypeVarName(227, 1) = "Number" : CheckTypeVarName(227, 2) = "Divided by number" : CheckTypeVarName(227, 3) = "Maximum decimals" : CheckCategory(227) = 3
        CheckDesc(227) = "Returns a text string with the decimal number."


        ' Parts are numbered 1 to 3, with the operator as part 2. For 'x+5', part 1 is 'x', part 2
        ' is '+' and part 3 is '5'.
        CheckTypeNames(228) = "CheckLogicPart" : CheckTypeVarCount(228) = 2 : CheckTypeVarName(228, 1) = "String" : CheckTypeVarName(228, 2) = "Part # (1-3)" : CheckCategory(228) = 3
        CheckDesc(228) = "Returns the logicpart specified as string. Remember <,>,=,/,*,+,- is used as a seperator as well as logic part 2. "

        CheckTypeNames(229) = "CheckKeyExists" : CheckTypeVarCount(229) = 2 : CheckTypeVarName(229, 1) = "Stringlist ID" : CheckTypeVarName(229, 2) = "Key name" : CheckCategory(229) = 6
        CheckDesc(229) = "If key exists returns 1 otherwise 0 "

        ' This returns a height in pixels for dynamic message text. The description of
        ' ExecWritePDF (command 257) relies on this kind of measurement for planning page breaks.
        CheckTypeNames(230) = "CheckDynamicElementHeight" : CheckTypeVarCount(230) = 1 : CheckTypeVarName(230, 1) = "Full Element Text"
        CheckDesc(230) = "Returns the number of pixels of height " : CheckCategory(230) = 3

        ' Each [flag] is looked up in column 0 of the given list and replaced by the value in
        ' column 1, the same layout as the key lists.
        CheckTypeNames(231) = "CheckReplaceFlags" : CheckTypeVarCount(231) = 2 : CheckTypeVarName(231, 1) = "String" : CheckTypeVarName(231, 2) = "Stringlist ID for Flags"
        CheckDesc(231) = "Returns a string equal to the string passed but with any [flags] removed. Flag name will be looked for in stringlist col0 and replaced by value in col1. " : CheckCategory(231) = 3

        CheckTypeNames(232) = "CheckLookupValue" : CheckTypeVarCount(232) = 1 : CheckTypeVarName(232, 1) = "LookupString"
        CheckDesc(232) = "Returns string or number on a hardcoded basis. If hardcoded LookupString is not found original String is returned. See documentation." : CheckCategory(232) = 3

        ' Every filter has an ignore value: regime -1, tempvar -1 and an empty library name. The
        ' result is a card slot, or -1 when no card matches.
        CheckTypeNames(233) = "CheckFirstActionCardWith" : CheckTypeVarCount(233) = 4 : CheckTypeVarName(233, 1) = "Regime # (or -1 for all actioncards)"
        CheckTypeVarName(233, 2) = "Tempvar0 (or -1 if ignore)" : CheckTypeVarName(233, 3) = "Tempvar1 (or -1 if ignore)" : CheckTypeVarName(233, 4) = "Library name (or empty for ignore)"
        CheckDesc(233) = "Returns the actioncard slot# of the first card in the hand of specified regime with those exact tempvar values. If not found returns -1."
        CheckCategory(233) = 2

        ' The multiplier is scaled down by ten for each comma shift before it is applied. For
        ' example, value '2000', multiplier 25 and 3 shifts gives 0.025 times 2000, which is 50.
        CheckTypeNames(234) = "CheckMultiplyByVerySmallNumber" : CheckTypeVarCount(234) = 3
        CheckTypeVarName(234, 1) = "Value as string" : CheckTypeVarName(234, 2) = "Multiplier" : CheckTypeVarName(234, 3) = "Number of comma shifts"
        CheckDesc(234) = "Value as string allows you to work with long numbers. Number of comma shifts is applied to multiplier and then the value is multiplied by the multiplier. For exame value=1000, multiplier=5 and comma shift 2 results in 0.05*1000=50. Maximum 10 comma shifts."
        CheckCategory(234) = 3

        CheckTypeNames(235) = "CheckSqrt3" : CheckTypeVarCount(235) = 4 : CheckTypeVarName(235, 1) = "Number a" : CheckTypeVarName(235, 2) = "Divide by number b" : CheckTypeVarName(235, 3) = "Number of square roots" : CheckTypeVarName(235, 4) = "Multiply by number c" : CheckCategory(235) = 3
        ' For example, a = 50, b = 2, one square root and c = 10 gives the square root of 25,
        ' which is 5, times 10, which is 50. Dividing before taking the root keeps fractional
        ' inputs usable in an integer-only script.
        CheckDesc(235) = "Returns (the square root of (the number a / number b)) multiplied by number c. Allow for betting calculation of floating point numbers."

        CheckTypeNames(236) = "CheckPowerLong" : CheckTypeVarCount(236) = 1 : CheckTypeVarName(236, 1) = "Number"
        CheckDesc(236) = "Returns the power of the number as as string, allowing you to work with long numbers." : CheckCategory(236) = 3

        ' By its labels, argument 3 is the value the column in argument 2 must hold, and argument
        ' 4 is the column whose values are added up. So column 0, value 'tank' and add-column 2
        ' totals column 2 over rows whose column 0 reads 'tank'.
        CheckTypeNames(237) = "CheckStringListTotal" : CheckTypeVarCount(237) = 4 : CheckTypeVarName(237, 1) = "Stringlist ID" : CheckTypeVarName(237, 2) = "Col# " : CheckTypeVarName(237, 3) = "Must have value"
        CheckTypeVarName(237, 4) = "Add up values in col2#" : CheckDesc(237) = "If you put -1 for Col# than all values will be added up." : CheckCategory(237) = 6

        ' Checks 238 to 241 convert between slot numbers and IDs for regimes and locations. A
        ' script that stores a reference can keep the ID and turn it back into a slot with check
        ' 240 or 241 when needed.
        CheckTypeNames(238) = "CheckRegimeID" : CheckTypeVarCount(238) = 1 : CheckTypeVarName(238, 1) = "RegimeSlot#" : CheckCategory(238) = 2
        CheckTypeNames(239) = "CheckLocationID" : CheckTypeVarCount(239) = 1 : CheckTypeVarName(239, 1) = "LocationSlot#" : CheckCategory(239) = 4
        CheckTypeNames(240) = "CheckLocationSlot" : CheckTypeVarCount(240) = 1 : CheckTypeVarName(240, 1) = "Location ID" : CheckCategory(240) = 4
        CheckTypeNames(241) = "CheckRegimeSlot" : CheckTypeVarCount(241) = 1 : CheckTypeVarName(241, 1) = "Regime ID" : CheckCategory(241) = 2
        CheckTypeNames(242) = "CheckFindInStringList2" : CheckTypeVarCount(242) = 4 : CheckTypeVarName(242, 1) = "Stringlist ID" : CheckTypeVarName(242, 2) = "In Col" : CheckTypeVarName(242, 3) = "Find Value"
        CheckTypeVarName(242, 4) = "Col # must have value >0" : CheckCategory(242) = 6
        CheckDesc(242) = "Returns row# where value is found or -1 if not."

        ' Check 259 is the only check filed under UDS (category 11), and it reads a temporary key
        ' by name.
        CheckTypeNames(259) = "CheckTempUDSInput" : CheckTypeVarCount(259) = 1 : CheckTypeVarName(259, 1) = "TEMP Key name" : CheckCategory(259) = 11
        CheckDesc(259) = "Returns TEMP UdsKey value for key"


        ' Both stringlist arguments come before the logic string, the same order as the three
        ' arguments of ExecSetLogic (command 343).
        CheckTypeNames(247) = "CheckLogicString" : CheckTypeVarCount(247) = 3 : CheckTypeVarName(247, 1) = "Stringlist ID for Flags" : CheckTypeVarName(247, 2) = "Stringlist ID for Flag Instructions" : CheckTypeVarName(247, 3) = "Logic String" : CheckCategory(247) = 12
        CheckTypeNames(245) = "CheckDoubleKey" : CheckTypeVarCount(245) = 3 : CheckTypeVarName(245, 1) = "Stringlist ID" : CheckTypeVarName(245, 2) = "Col 0 value" : CheckTypeVarName(245, 3) = "Col 1 Key name"
        CheckDesc(245) = "Presumes an ID value in col 0 and key names in column 1 and values to look up in column 2 " : CheckCategory(245) = 6
        CheckTypeNames(246) = "CheckDoubleKeyExists" : CheckTypeVarCount(246) = 3 : CheckTypeVarName(246, 1) = "Stringlist ID" : CheckTypeVarName(246, 2) = "Col 0 value" : CheckTypeVarName(246, 3) = "Col 1 Key name" : CheckCategory(246) = 6
        CheckDesc(246) = "If key exists returns 1 otherwise 0 "

        ' Slots 243, 244, 248 and 249 are not written.
        CheckTypeNames(250) = "CheckGetReinfTypeByLib" : CheckTypeVarCount(250) = 2 : CheckTypeVarName(250, 1) = "Library Name" : CheckTypeVarName(250, 2) = "ID" : CheckCategory(250) = 10
        CheckDesc(250) = "Returns the ID of the Reinf.Type in the current scenario.  "
        ' Favourite scores are written by ExecSFTypeFavorite (command 336), which sets the regular
        ' and artillery scores for one target group together. The third argument here picks which
        ' of the two to read.
        CheckTypeNames(251) = "ChecSFTypeFav" : CheckTypeVarCount(251) = 3 : CheckTypeVarName(251, 1) = "SfType #" : CheckTypeVarName(251, 2) = "Targetgroup#" : CheckTypeVarName(251, 3) = "Type 1=favscore for regular attack, 2=for artillery attack" : CheckCategory(251) = 7
        ' Art power is written by ExecSFTypeArtPower (command 337) with the same SFType and target
        ' group arguments.
        CheckTypeNames(252) = "ChecSFTypeArtPower" : CheckTypeVarCount(252) = 2 : CheckTypeVarName(252, 1) = "SfType #" : CheckTypeVarName(252, 2) = "Targetgroup#" : CheckCategory(252) = 7
        CheckTypeNames(253) = "ChecSFTypeStat" : CheckTypeVarCount(253) = 2 : CheckTypeVarName(253, 1) = "SfType #" : CheckTypeVarName(253, 2) = "StatNumber" : CheckCategory(253) = 7
        ' This stat list is repeated word for word in the description of ExecSFTypeStat (command
        ' 338), which writes the stats this check reads. Adding or renumbering a stat means
        ' changing both texts, so that readers and writers keep the same numbers.
        CheckDesc(253) = "Stat Numbers: 1=weight, 2=carrycap, 3=canDoParadrop(0/1), 4=EP, 5=BlowBridgPts, 6=BasicSupNeed, 7=SupCarry, 8=ReconPts, 9=HidePts, 10=AntiSupplyPts, 11=AntiSupplyRange, 12=AnitSupplySea, 13=InitiativeAtt, 14=InitiativeDef, 15=Attacks, 16=StackPts, 17=RearArea(0/1), 18=ArtRange, 19=Fav.Target tries, 20=AA-range, 21=HitKill%, 22=HitRetreat%, 23=ArtilleryModSfTypeNr, 24=maxAttacked, 25=moveRedux"
        ' 100 means no change. 150 means +50% and 50 halves the value, so the result is a
        ' multiplier times 100.
        CheckTypeNames(254) = "ChecSFTypeLandscapeMod" : CheckTypeVarCount(254) = 4 : CheckTypeVarName(254, 1) = "SfType #" : CheckTypeVarName(254, 2) = "LandscapeType#" : CheckTypeVarName(254, 3) = "Type 1=offMod %, 2=defMod %.. 100=noMod, 50=half, 200=double" : CheckCategory(254) = 7

        CheckTypeNames(257) = "CheckHexLocNr2" : CheckTypeVarCount(257) = 2 : CheckTypeVarName(257, 1) = "X" : CheckTypeVarName(257, 2) = "Y" : CheckCategory(257) = 4
        ' CheckHexLocNr2 and CheckLocTypeXY2 (checks 257 and 258) are the supply base and source
        ' counterparts of checks 117 and 55. ExecChangeLocationType2 (command 354) is the matching
        ' command. Like check 117, check 257 returns -1 for no location and 0 or more otherwise.
        CheckDesc(257) = "Only use of Supply Bases and Sources. Returns -1 if no Location in hex. 0 or higher if present."
        CheckTypeNames(258) = "CheckLocTypeXY2" : CheckTypeVarCount(258) = 2 : CheckTypeVarName(258, 1) = "X" : CheckTypeVarName(258, 2) = "Y" : CheckCategory(258) = 4

        ' Slots 255 and 256 are not written.
        CheckTypeNames(260) = "CheckLibraryOfSFType" : CheckTypeVarCount(260) = 1 : CheckTypeVarName(260, 1) = "SFType Slot" : CheckCategory(260) = 10
        CheckDesc(260) = "Returns a string with the library name.  "
        CheckTypeNames(261) = "CheckDLC" : CheckTypeVarCount(261) = 1 : CheckTypeVarName(261, 1) = "DLC ID Code" : CheckCategory(261) = 10
        CheckDesc(261) = "Not documented. Usage by other than Tom is not advised."
        CheckTypeNames(262) = "CheckLibraryOfThisEvent" : CheckTypeVarCount(262) = 0 : CheckTypeVarName(262, 1) = "" : CheckCategory(262) = 10
        CheckDesc(262) = "Returns a string with the library name.  "

        ' CheckTypeVarCount(263) is written twice on this line. The later value, 1, is the one
        ' kept, so the check takes a single Round argument.
        CheckTypeNames(263) = "CheckGetDateStringForRoundX" : CheckTypeVarCount(263) = 0 : CheckTypeVarCount(263) = 1 : CheckTypeVarName(263, 1) = "Round" : CheckCategory(263) = 3
        CheckDesc(263) = "Returns a string thats date formatted."
        ' 263 is the highest check slot written above. The count is set separately from the list,
        ' so adding a check in a higher slot means raising this value as well.
        CheckTypeCount = 263


        ' Command categories run from 1 to 22, with no name for 0. Every ExecCategory value set
        ' below falls in that range, or is -1 for retired slots.
        ExecCategoryName(1) = "Regimes, People, Research"
        ExecCategoryName(2) = "Group Troop/Unit modifications"
        ExecCategoryName(3) = "Messanging, Campaign, Sound"
        ExecCategoryName(4) = "Hex & Areaslots"
        ExecCategoryName(5) = "Action Cards"
        ExecCategoryName(6) = "Logic & Vars"
        ExecCategoryName(7) = "AI in General"
        ExecCategoryName(8) = "Modifying Units"
        ExecCategoryName(9) = "SFtype & Itemtypes"
        ExecCategoryName(10) = "Game"
        ExecCategoryName(11) = "Landscapetypes"
        ExecCategoryName(12) = "Officerpool"
        ExecCategoryName(13) = "Historical Units"
        ExecCategoryName(14) = "Mods of movetype/unitgrouptype"
        ExecCategoryName(15) = "Location(types)"
        ExecCategoryName(16) = "Stringlists"
        ExecCategoryName(17) = "Miscellaneous"
        ExecCategoryName(18) = "DC1 AI"
        ExecCategoryName(19) = "DC2 AI"
        ExecCategoryName(20) = "Library Execs"
        ExecCategoryName(21) = "UDS"
        ExecCategoryName(22) = "Random Related"


        ' Regime first and amount second, the order followed by most regime commands in category
        ' 1.
        ExecTypeNames(1) = "ExecGiveRegimePP" : ExecTypeVarCount(1) = 2 : ExecTypeVarName(1, 1) = "RegimeNr" : ExecTypeVarName(1, 2) = "PP" : ExecCategory(1) = 1
        ' ExecTypeString is 1 only for commands 2 and 11, the two message commands, and 2 for a
        ' group of others such as 6, 7 and 13. Many later entries write 0 explicitly, and entries
        ' that never set it keep their prior value.
        ExecTypeNames(2) = "OldStyleMessage (DEPRECIATED)" : ExecTypeVarCount(2) = 4
        ExecTypeVarName(2, 1) = "Regime1" : ExecTypeVarName(2, 2) = "Regime2" : ExecTypeVarName(2, 3) = "BackPic#" : ExecTypeVarName(2, 4) = "FrontPic#" : ExecTypeString(2) = 1 : ExecCategory(2) = 3
        ExecDesc(2) = "Is depreciated. Avoid using it"
        ' The description points to ExecChangeRelation (command 105), which sets an explicit
        ' relation code instead of flipping between two.
        ExecTypeNames(3) = "ExecChangeDip (DEPRECIATED)" : ExecTypeVarCount(3) = 2 : ExecTypeVarName(3, 1) = "RegimeNr1" : ExecTypeVarName(3, 2) = "RegimeNr2" : ExecCategory(3) = 1
        ExecDesc(3) = "Reverses the diplomatic relation from war to peace. Or from peace to war. Use a check to see current relation. IS DEPRECIATED. USE EXECCHANGERELATION INSTEAD."
        ExecTypeNames(4) = "ExecSetWinner" : ExecTypeVarCount(4) = 1 : ExecTypeVarName(4, 1) = "RegimeNr" : ExecCategory(4) = 10
        ExecTypeNames(5) = "ExecAddRegimeMorale" : ExecTypeVarCount(5) = 2 : ExecTypeVarName(5, 1) = "RegimeNr" : ExecTypeVarName(5, 2) = "Mutation +/- pts" : ExecCategory(5) = 1
        ' The predef number picks the template for the new unit. CheckPreDef (check 74) can later
        ' find the unit made from that predef ID.
        ExecTypeNames(6) = "ExecAddUnit" : ExecTypeVarCount(6) = 4 : ExecTypeVarName(6, 1) = "UnitPreDef#" : ExecTypeVarName(6, 2) = "X" : ExecTypeVarName(6, 3) = "Y" : ExecTypeVarName(6, 4) = "Regime#" : ExecTypeString(6) = 2
        ExecCategory(6) = 8
        ExecTypeNames(7) = "ExecLoad" : ExecTypeString(7) = 2 : ExecCategory(7) = 3
        ' Sleep set here is what CheckSleep (29) reports. CheckNonSleepingRegimesToCome (104)
        ' leaves sleeping regimes out of its count.
        ExecTypeNames(8) = "ExecSetSleep" : ExecTypeVarCount(8) = 2 : ExecTypeVarName(8, 1) = "Regime#" : ExecTypeVarName(8, 2) = "Sleep=1, Awake=0" : ExecCategory(8) = 1
        ' A 1 in the third argument moves the losing regime's units as well, and 0 leaves them
        ' out.
        ExecTypeNames(9) = "ExecJoinRegime" : ExecTypeVarCount(9) = 3 : ExecTypeVarName(9, 1) = "Losing Regime#" : ExecTypeVarName(9, 2) = "Added to Regime#"
        ExecTypeVarName(9, 3) = "Including Units 1=yes,0=no" : ExecCategory(9) = 1
        ExecTypeNames(11) = "ExecMessage" : ExecTypeVarCount(11) = 4 : ExecTypeVarName(11, 1) = "Regime1" : ExecTypeVarName(11, 2) = "Regime2" : ExecTypeVarName(11, 3) = "Overwrite scndesc >0=yes" : ExecTypeVarName(11, 4) = "Event Pic Nr (-1=none)"
        ExecTypeString(11) = 1 : ExecCategory(11) = 3
        ' -1 for both regimes sends the message to every regime. ExecDynamicMessage (command 239)
        ' uses the same convention.
        ExecDesc(11) = "if reg1=-1 and reg2=-1 then message is send to all regimes. "
        ' BlockEvent takes no arguments and is filed under Logic & Vars.
        ExecTypeNames(12) = "BlockEvent" : ExecTypeVarCount(12) = 0 : ExecCategory(12) = 6
        ExecTypeNames(13) = "ExecChangeRegimeName" : ExecTypeVarCount(13) = 1 : ExecTypeVarName(13, 1) = "Regime#" : ExecTypeString(13) = 2 : ExecCategory(13) = 1
        ' The fourth argument is either an area code for the units to flee to, or -1 to destroy
        ' them, or -2 to let them keep their hex.
        ExecTypeNames(14) = "ExecJoinArea" : ExecTypeVarCount(14) = 4 : ExecTypeVarName(14, 1) = "Areaslot# (0-9)" : ExecTypeVarName(14, 2) = "Areacode" : ExecTypeVarName(14, 3) = "To Regime#"
        ExecTypeVarName(14, 4) = "Units flee too areacode (-1=destr,-2=keephex)" : ExecDesc(14) = "All units not allied with the new owner will be either flee or be destroyed or removed or keep hex." : ExecCategory(14) = 4
        ExecTypeNames(15) = "ExecDisbandUnits" : ExecTypeVarCount(15) = 2 : ExecTypeVarName(15, 1) = "Regime#" : ExecTypeVarName(15, 2) = "People#" : ExecCategory(15) = 2
        ExecTypeNames(16) = "ExecChangeDipBlock" : ExecTypeVarCount(16) = 1 : ExecTypeVarName(16, 1) = "Regime#" : ExecCategory(16) = 1
        ExecTypeNames(17) = "ExecDoStructuralDamage" : ExecTypeVarCount(17) = 3 : ExecTypeVarName(17, 1) = "x" : ExecTypeVarName(17, 2) = "y" : ExecTypeVarName(17, 3) = "damage pts" : ExecCategory(17) = 4
        ExecDesc(17) = "If you give negative ammount of points it is handled as a repair"
        ExecTypeNames(18) = "ExecSetLandscape" : ExecTypeVarCount(18) = 3 : ExecTypeVarName(18, 1) = "X" : ExecTypeVarName(18, 2) = "Y" : ExecTypeVarName(18, 3) = "New LT#" : ExecCategory(18) = 4
        ExecTypeNames(19) = "ExecSetSprite" : ExecTypeVarCount(19) = 3 : ExecTypeVarName(19, 1) = "X" : ExecTypeVarName(19, 2) = "Y" : ExecTypeVarName(19, 3) = "New Sprite#" : ExecCategory(19) = 4
        ' ExecSetSlot writes the slot that CheckSlot (check 13) reads, with X, Y and slot number
        ' in the same order and the new code fourth.
        ExecTypeNames(20) = "ExecSetSlot" : ExecTypeVarCount(20) = 4 : ExecTypeVarName(20, 1) = "X" : ExecTypeVarName(20, 2) = "Y" : ExecTypeVarName(20, 3) = "AreaSlot" : ExecTypeVarName(20, 4) = "AreaCode" : ExecCategory(20) = 4
        ExecTypeNames(21) = "ExecChangePeopleCombatMod" : ExecTypeVarCount(21) = 3 : ExecTypeVarName(21, 1) = "People#" : ExecTypeVarName(21, 2) = "PeopleGroupOwner#" : ExecTypeVarName(21, 3) = "New Combat Mod in %" : ExecCategory(21) = 1
        ' Commands 22 and 23 take a type and a percentage where 100 is normal. For example, 150
        ' makes movement on that move type half as dear again.
        ExecTypeNames(22) = "ExecMoveTypeModifier" : ExecTypeVarCount(22) = 2 : ExecTypeVarName(22, 1) = "MoveType#" : ExecTypeVarName(22, 2) = "Percentage of normal movecost (100%=normal)" : ExecCategory(22) = 14
        ExecTypeNames(23) = "ExecUnitTypeModifier" : ExecTypeVarCount(23) = 2 : ExecTypeVarName(23, 1) = "UnitType#" : ExecTypeVarName(23, 2) = "Percentage of normal combat att/def (100%=normal)" : ExecCategory(23) = 14
        ' Each colour component runs from 0 to 255, and 0 means no change, so 0, 0, 0 leaves the
        ' colour as it is.
        ExecTypeNames(24) = "ExecWheaterColor" : ExecTypeVarCount(24) = 3 : ExecTypeVarName(24, 1) = "Red Component (0=no change, 255=full)" : ExecTypeVarName(24, 2) = "Green Component (0=no change, 255=full)" : ExecTypeVarName(24, 3) = "Blue Component (0=no change, 255=full)" : ExecCategory(24) = 17
        ExecDesc(24) = "Changes the colour of the prehex sprite. But only of its core sprite not if its optional 64 border sprites."

        ExecTypeNames(25) = "ExecChangeRiver" : ExecTypeVarCount(25) = 4 : ExecTypeVarName(25, 1) = "X" : ExecTypeVarName(25, 2) = "Y" : ExecTypeVarName(25, 3) = "From River #" : ExecTypeVarName(25, 4) = "Too River #" : ExecCategory(25) = 4
        ExecTypeNames(26) = "ExecChangeRoad" : ExecTypeVarCount(26) = 4 : ExecTypeVarName(26, 1) = "X" : ExecTypeVarName(26, 2) = "Y" : ExecTypeVarName(26, 3) = "From Road #" : ExecTypeVarName(26, 4) = "Too Road #" : ExecCategory(26) = 4
        ' The fourth argument is -1 to remove a bridge and 0 or more to place one.
        ExecTypeNames(27) = "ExecChangeBridge" : ExecTypeVarCount(27) = 4 : ExecTypeVarName(27, 1) = "X" : ExecTypeVarName(27, 2) = "Y" : ExecTypeVarName(27, 3) = "Direction = 0(North),1,2,3,4,5(NorthWest)" : ExecTypeVarName(27, 4) = "-1=no bridge, >=0 = bridge" : ExecCategory(27) = 4
        ExecTypeNames(28) = "AI_SetAIVP" : ExecTypeVarCount(28) = 4 : ExecTypeVarName(28, 1) = "X" : ExecTypeVarName(28, 2) = "Y" : ExecTypeVarName(28, 3) = "Regime Nr#" : ExecTypeVarName(28, 4) = "AIVP amount. 0(none) - 999"
        ' ExecCategory(28) is written twice. The second write, 19, is the one kept, so AI_SetAIVP
        ' is listed under the second AI group.
        ExecCategory(28) = 18
        ExecCategory(28) = 19

        ' Loctype -1 removes whatever location is in the hex. The string flag is 2 here, as on
        ' ExecChangeLocationType2 (command 354).
        ExecTypeNames(29) = "ExecChangeLocationType" : ExecTypeVarCount(29) = 4 : ExecTypeVarName(29, 1) = "X" : ExecTypeVarName(29, 2) = "Y" : ExecTypeVarName(29, 3) = "Loctype (-1=remove any location)" : ExecTypeVarName(29, 4) = "People #" : ExecTypeString(29) = 2 : ExecCategory(29) = 4
        ExecTypeNames(30) = "ExecGiveSupply" : ExecTypeVarCount(30) = 4 : ExecTypeVarName(30, 1) = "X " : ExecTypeVarName(30, 2) = "Y" : ExecTypeVarName(30, 3) = "Supply Points to the top hq of the closest hq to x,y" : ExecTypeVarName(30, 4) = "Overrule recipient regime with regime #"
        ' The recipient argument is shifted by one so that 0 can mean no overrule. 0 leaves the
        ' supplies with the closest unit of the regime that owns the hex, 1 sends them to regime
        ' 0, and 3 sends them to regime 2. ExecGiveFuel (command 355) uses the same shift, so the
        ' two labels and descriptions should stay in step.
        ExecDesc(30) = "Overule recipient is inactive if put to 0. If no overrule the supplies are given to closest unit owned by regime that owns hex. But >0 is overrule 1=reg 0, 2=reg1 !!!! This +1 shift is inhere to keep backwards compatible with AdvTactics scenarios."
        ExecCategory(30) = 4
        ' This third argument stores a fraction in a system that only handles integers. For
        ' example, a new value of 40 with a third argument above 0 sets the rule var to 0.4.
        ' CheckRuleVar (check 152) with its multiply flag set to 1 reads that value back as 40.
        ExecTypeNames(31) = "ExecSetRuleVar" : ExecTypeVarCount(31) = 3 : ExecTypeVarName(31, 1) = "Rulevar # " : ExecTypeVarName(31, 2) = "New Value" : ExecTypeVarName(31, 3) = "Behind comma... 0=no action.. >0=divide new value by 100 to set a decimal."
        ExecCategory(31) = 10
        ExecTypeNames(32) = "ExecChangePeople" : ExecTypeVarCount(32) = 3 : ExecTypeVarName(32, 1) = "X" : ExecTypeVarName(32, 2) = "Y" : ExecTypeVarName(32, 3) = "Changes the people at location x,y" : ExecCategory(32) = 4
        ' The multiplier scales the troops taken from the predef.
        ExecTypeNames(33) = "ExecGiveReinforcement" : ExecTypeVarCount(33) = 4 : ExecTypeVarName(33, 1) = "X" : ExecTypeVarName(33, 2) = "Y" : ExecTypeVarName(33, 3) = "Predef# to use" : ExecTypeVarName(33, 4) = "Multiplier" : ExecCategory(33) = 2
        ExecTypeNames(34) = "ExecGiveActionCard" : ExecTypeVarCount(34) = 2 : ExecTypeVarName(34, 1) = "Card Nr" : ExecTypeVarName(34, 2) = "Regime Nr" : ExecCategory(34) = 5
        ' The readiness loss and the chance are both percentages. -1 widens the regime or people
        ' filter to all.
        ExecTypeNames(35) = "ExecReduceReadiness" : ExecTypeVarCount(35) = 4 : ExecTypeVarName(35, 1) = "Regime Nr (-1=all)" : ExecTypeVarName(35, 2) = "People Nr (-1=all)" : ExecTypeVarName(35, 3) = "%rdn loss" : ExecTypeVarName(35, 4) = "%chance per unit" : ExecCategory(35) = 2
        ExecTypeNames(36) = "ExecAddHistoryActionCard" : ExecTypeVarCount(36) = 2 : ExecTypeVarName(36, 1) = "Card Nr" : ExecTypeVarName(36, 2) = "Regime Nr" : ExecCategory(36) = 5
        ExecTypeNames(37) = "ExecRemoveHistoryActionCard" : ExecTypeVarCount(37) = 2 : ExecTypeVarName(37, 1) = "Card Nr" : ExecTypeVarName(37, 2) = "Regime Nr" : ExecCategory(37) = 5
        ExecTypeNames(38) = "-Obsolete-" : ExecTypeVarCount(38) = 4 : ExecTypeVarName(38, 1) = "Regime Nr" : ExecTypeVarName(38, 2) = "People Nr (-1=all)" : ExecTypeVarName(38, 3) = "% morale loss" : ExecTypeVarName(38, 4) = "%chance per unit"
        ExecCategory(38) = -1
        ' Commands 39 and 40 limit the loss to units on the landscape type given as the fourth
        ' argument.
        ExecTypeNames(39) = "ExecLTReduceReadiness" : ExecTypeVarCount(39) = 4 : ExecTypeVarName(39, 1) = "Regime Nr" : ExecTypeVarName(39, 2) = "People Nr (-1=all)" : ExecTypeVarName(39, 3) = "%rdn loss" : ExecTypeVarName(39, 4) = "LandscapeType Nr" : ExecCategory(39) = 2
        ExecTypeNames(40) = "ExecLTReduceMorale" : ExecTypeVarCount(40) = 4 : ExecTypeVarName(40, 1) = "Regime Nr" : ExecTypeVarName(40, 2) = "People Nr (-1=all)" : ExecTypeVarName(40, 3) = "%mor loss" : ExecTypeVarName(40, 4) = "LandscapeType Nr" : ExecCategory(40) = 2
        ExecTypeNames(41) = "ExecSetItemCost" : ExecTypeVarCount(41) = 2 : ExecTypeVarName(41, 1) = "ItemType Nr" : ExecTypeVarName(41, 2) = "Set Prod Cost" : ExecCategory(41) = 9
        ExecTypeNames(42) = "ExecSetBaseMorale" : ExecTypeVarCount(42) = 2 : ExecTypeVarName(42, 1) = "Regnr" : ExecTypeVarName(42, 2) = "Basemorale" : ExecCategory(42) = 1 : ExecDesc(42) = "Not only sets base morale of regime, but also of unterregimes to the same as well as reducing all morale of all units with the same percentual ammount as the basemorale lost."
        ' The VP amount runs from 0 to 999, where 0 means none. CheckHexVP (check 98) reads the
        ' value back.
        ExecTypeNames(43) = "ExecChangeVP" : ExecTypeVarCount(43) = 3 : ExecTypeVarName(43, 1) = "X" : ExecTypeVarName(43, 2) = "Y" : ExecTypeVarName(43, 3) = "new VP amount. 0(none) - 999" : ExecCategory(43) = 4
        ExecTypeNames(44) = "ExecRemoveActionCard" : ExecTypeVarCount(44) = 2 : ExecTypeVarName(44, 1) = "Card Nr" : ExecTypeVarName(44, 2) = "Regime Nr" : ExecCategory(44) = 5
        ' 100 is neutral. Higher values make the AI more defensive, and lower values more
        ' aggressive.
        ExecTypeNames(45) = "ExecAIConservative" : ExecTypeVarCount(45) = 2 : ExecTypeVarName(45, 1) = "Regime Nr" : ExecTypeVarName(45, 2) = "Convervative.. 100% = normal >100% more defensive. <100 more aggressive" : ExecCategory(45) = 18
        ' Regime first and card second here, the opposite order from ExecGiveActionCard (command
        ' 34).
        ExecTypeNames(46) = "ExecPlayActionCard" : ExecTypeVarCount(46) = 2 : ExecTypeVarName(46, 1) = "Regime Nr" : ExecTypeVarName(46, 2) = "Action Card Nr" : ExecCategory(46) = 5
        ' Only tempvars 0, 1, 4 and 5 go to the called event, and they are not copied back.
        ' CallFunction (command 162) copies the same four one way and additionally copies tempvar
        ' and tempstring 900-999 in both directions. That is why this entry points to CallFunction
        ' as its replacement.
        ExecTypeNames(47) = "ExecExecuteEvent" : ExecTypeVarCount(47) = 1 : ExecTypeVarName(47, 1) = "Event Nr" : ExecCategory(47) = 6 : ExecDesc(47) = "IS DEPRECIATED BY CallFunction. tempvar 0,1,4,5 are passed on (but not returned)."
        ExecTypeNames(48) = "ExecActionCardName" : ExecTypeVarCount(48) = 1 : ExecTypeVarName(48, 1) = "Actioncard Nr" : ExecTypeString(48) = 2 : ExecCategory(48) = 5
        ' Argument 2 sets an absolute cost, with -1 keeping the current one. Argument 3 adds or
        ' subtracts, and argument 4 changes the cost by a percentage. 0 in argument 3 or 4 means
        ' no change.
        ExecTypeNames(49) = "ExecActionCardPPCost" : ExecTypeVarCount(49) = 4 : ExecTypeVarName(49, 1) = "Actioncard Nr" : ExecTypeVarName(49, 2) = "New PPCost (-1 = keep same)"
        ExecTypeVarName(49, 3) = "PPCost absolute increase or decrease (0=no change)" : ExecTypeVarName(49, 4) = "PPCost % increase or decrease (0=no % change)" : ExecCategory(49) = 5
        ExecTypeNames(50) = "ExecReplaceLandscapeSprite" : ExecTypeVarCount(50) = 1 : ExecTypeVarName(50, 1) = "Landscape nr" : ExecTypeString(50) = 2 : ExecCategory(50) = 11
        ExecDesc(50) = "Actually loads a new PreHex graphic from the graphics directory."
        ExecTypeNames(52) = "ExecMutateSFType" : ExecTypeVarCount(52) = 4 : ExecTypeVarName(52, 1) = "AreaSlot" : ExecTypeVarName(52, 2) = "AreaCode" : ExecTypeVarName(52, 3) = "From Sftype#"
        ' The count of changed individuals lands in tempvar 999, and ExecMutateRandomSFType and
        ' ExecMutateRandomSFTypeUnderHis (command 228) do the same. A script has to read it before
        ' any other command writes tempvar 999. ExecSetLabel [old] (command 60) also reads tempvar
        ' 999, so a mutate run just before it changes that label's text.
        ExecTypeVarName(52, 4) = "Too Sftype# (-1=remove)" : ExecCategory(52) = 2 : ExecDesc(52) = "After completion sets # of changed individuals in tempvar[999]."
        ' Commands 53 and 54 mutate single individuals, in an area or at one hex. Their
        ' descriptions note that units of the current turn take precedence.
        ExecTypeNames(53) = "ExecSingleMutateSFType" : ExecTypeVarCount(53) = 4 : ExecTypeVarName(53, 1) = "AreaSlot" : ExecTypeVarName(53, 2) = "AreaCode" : ExecTypeVarName(53, 3) = "From Sftype#"
        ExecTypeVarName(53, 4) = "Too Sftype# (-1=remove)" : ExecCategory(53) = 2 : ExecDesc(53) = "Note: Currents turn units take precedence"
        ExecTypeNames(54) = "ExecSingleMutateSFTypeXY" : ExecTypeVarCount(54) = 4 : ExecTypeVarName(54, 1) = "X" : ExecTypeVarName(54, 2) = "Y" : ExecTypeVarName(54, 3) = "From Sftype#"
        ExecTypeVarName(54, 4) = "Too Sftype# (-1=remove)" : ExecCategory(54) = 2 : ExecDesc(54) = "Note: Currents turn units take precedence"
        ' 100 is normal, and the value is a percentage of current AP.
        ExecTypeNames(55) = "ExecAntiSupplyRangeMod" : ExecTypeVarCount(55) = 2 : ExecTypeVarName(55, 1) = "MoveType#" : ExecTypeVarName(55, 2) = "Percentage of current AP (100%=normal)" : ExecCategory(55) = 14
        ExecTypeNames(56) = "ExecChangePeopleCombatModVS" : ExecTypeVarCount(56) = 3 : ExecTypeVarName(56, 1) = "People#" : ExecTypeVarName(56, 2) = "Versus PeopleGroupOwner#" : ExecTypeVarName(56, 3) = "New Combat Mod in %" : ExecCategory(56) = 1
        ' Commands 57 to 59 remove a percentage of troops in one hex, filtered by SFType group, by
        ' people or by a morale threshold.
        ExecTypeNames(57) = "ExecRemoveTroops" : ExecTypeVarCount(57) = 4 : ExecTypeVarName(57, 1) = "X" : ExecTypeVarName(57, 2) = "Y" : ExecTypeVarName(57, 3) = "SFType group" : ExecTypeVarName(57, 4) = "Percentage to remove" : ExecCategory(57) = 2
        ExecTypeNames(58) = "ExecRemoveTroopsByPeople" : ExecTypeVarCount(58) = 4 : ExecTypeVarName(58, 1) = "X" : ExecTypeVarName(58, 2) = "Y" : ExecTypeVarName(58, 3) = "specific people #" : ExecTypeVarName(58, 4) = "Percentage to remove" : ExecCategory(58) = 2
        ExecTypeNames(59) = "ExecRemoveTroopsByLowMorale" : ExecTypeVarCount(59) = 4 : ExecTypeVarName(59, 1) = "X" : ExecTypeVarName(59, 2) = "Y" : ExecTypeVarName(59, 3) = "Morale =< then" : ExecTypeVarName(59, 4) = "Percentage to remove" : ExecCategory(59) = 2
        ExecTypeNames(60) = "ExecSetLabel [old]" : ExecTypeVarCount(60) = 4 : ExecTypeVarName(60, 1) = "X (tempvar999>0 overwrites datastring)" : ExecTypeVarName(60, 2) = "Y" : ExecTypeVarName(60, 3) = "Type (0-10)" : ExecTypeVarName(60, 4) = "Slot (1-2)"
        ExecTypeString(60) = 2 : ExecCategory(60) = 4 : ExecDesc(60) = "If there is a value > 0 in tempvar999 it is ammended to the end of the string."
        ExecTypeNames(61) = "ExecReadinessLossByArea" : ExecTypeVarCount(61) = 4 : ExecTypeVarName(61, 1) = "Areaslot" : ExecTypeVarName(61, 2) = "Value of slot" : ExecTypeVarName(61, 3) = "Readiness loss" : ExecTypeVarName(61, 4) = "Chance to lose this (x%)" : ExecCategory(61) = 2
        ' Modifiers in this group are offsets in percentage points: 0 means none, -50 means -50%
        ' and +50 means +50%. The SFType modifiers in category 9 work the other way, with 100
        ' meaning unchanged, 50 meaning half and 200 meaning double. The same number therefore
        ' means different things in the two groups.
        ExecTypeNames(62) = "ExecOffensiveMod" : ExecTypeVarCount(62) = 4 : ExecTypeVarName(62, 1) = "X" : ExecTypeVarName(62, 2) = "Y" : ExecTypeVarName(62, 3) = "SfTypeGroup# (-1=all)" : ExecTypeVarName(62, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)" : ExecCategory(62) = 14
        ExecTypeNames(63) = "ExecDefensiveMod" : ExecTypeVarCount(63) = 4 : ExecTypeVarName(63, 1) = "X" : ExecTypeVarName(63, 2) = "Y" : ExecTypeVarName(63, 3) = "SfTypeGroup# (-1=all)" : ExecTypeVarName(63, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)" : ExecCategory(63) = 14
        ExecTypeNames(64) = "ExecOffensiveModByPeople" : ExecTypeVarCount(64) = 4 : ExecTypeVarName(64, 1) = "X" : ExecTypeVarName(64, 2) = "Y" : ExecTypeVarName(64, 3) = "People# (-1=all)" : ExecTypeVarName(64, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)" : ExecCategory(64) = 14
        ExecTypeNames(65) = "ExecDefensiveModByPeople" : ExecTypeVarCount(65) = 4 : ExecTypeVarName(65, 1) = "X" : ExecTypeVarName(65, 2) = "Y" : ExecTypeVarName(65, 3) = "People# (-1=all)" : ExecTypeVarName(65, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)" : ExecCategory(65) = 14
        ExecTypeNames(66) = "ExecOffensiveModByRegime" : ExecTypeVarCount(66) = 4 : ExecTypeVarName(66, 1) = "Regime # (-1=all)" : ExecTypeVarName(66, 2) = "People # (-1=all)" : ExecTypeVarName(66, 3) = "SfTypeGroup# (-1=all)" : ExecTypeVarName(66, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)" : ExecCategory(66) = 14
        ExecTypeNames(67) = "ExecDefensiveModByRegime" : ExecTypeVarCount(67) = 4 : ExecTypeVarName(67, 1) = "Regime # (-1=all)" : ExecTypeVarName(67, 2) = "People # (-1=all)" : ExecTypeVarName(67, 3) = "SfTypeGroup# (-1=all)" : ExecTypeVarName(67, 4) = "Absolute Modifier (0=none, -50 = -50%, +50 = +50%)" : ExecCategory(67) = 14

        ' Slots 68, 70, 71, 74, 75 and 78 are not written in this part of the catalogue.
        ExecTypeNames(69) = "ExecLoad_UnitTransfer" : ExecTypeVarCount(69) = 3 : ExecTypeVarName(69, 1) = "Regime # " : ExecTypeVarName(69, 2) = "AreaSlot #" : ExecTypeVarName(69, 3) = "Max Per Hex" : ExecCategory(69) = 3
        ExecTypeNames(72) = "ExecAreaSpreadOut" : ExecTypeVarCount(72) = 2 : ExecTypeVarName(72, 1) = "AreaSlot # " : ExecTypeVarName(72, 2) = "Divideby " : ExecCategory(72) = 4
        ExecTypeNames(73) = "ExecSetLoctypeDestruct" : ExecTypeVarCount(73) = 3 : ExecTypeVarName(73, 1) = "LocType#" : ExecTypeVarName(73, 2) = "LandscapeType#"
        ExecTypeVarName(73, 3) = "Sprite #" : ExecCategory(73) = 15

        ExecTypeNames(76) = "ExecCopyActionCard (+Set Name)" : ExecTypeVarCount(76) = 2 : ExecTypeVarName(76, 1) = "From#" : ExecTypeVarName(76, 2) = "Too#" : ExecTypeString(76) = 2
        ExecDesc(76) = "If the Too# specified is a slot higher then existing number of actioncards, the number of actioncards slots will be extended"
        ExecCategory(76) = 5
        ' TempVar0 and TempVar1 are the values read by CheckActionCardTempVar (check 197) and
        ' searched by CheckFirstActionCardWith (check 233).
        ExecTypeNames(77) = "ExecSetActionCard (+Set Text)" : ExecTypeVarCount(77) = 4 : ExecTypeVarName(77, 1) = "Card#" : ExecTypeVarName(77, 2) = "TempVar0" : ExecTypeVarName(77, 3) = "TempVar1"
        ExecTypeVarName(77, 4) = "EventPic#" : ExecTypeString(77) = 2 : ExecCategory(77) = 5
        ExecTypeNames(79) = "ExecGetReconFrom" : ExecTypeVarCount(79) = 1 : ExecTypeVarName(79, 1) = "From Regime#" : ExecCategory(79) = 1

        ' By its labels, XP is changed by the given points and kept between the minimum and
        ' maximum XP given.
        ExecTypeNames(80) = "ExecAddExperience" : ExecTypeVarCount(80) = 4
        ExecTypeVarName(80, 1) = "People# (-1=all)" : ExecTypeVarName(80, 2) = "Points to add (+/-)" : ExecTypeVarName(80, 3) = "Minimum XP" : ExecTypeVarName(80, 4) = "Maximum XP" : ExecTypeString(80) = 0
        ExecCategory(80) = 2
        ExecTypeNames(81) = "ExecMaxResearch" : ExecTypeVarCount(81) = 0 : ExecCategory(81) = 2
        ExecDesc(81) = "Every Suformation thats not in a predef unit that can upgrade if its regime has the research will upgrade"


        ' -1 as the card removes any card from the hex.
        ExecTypeNames(82) = "ExecHexActionCard" : ExecTypeVarCount(82) = 3 : ExecTypeVarName(82, 1) = "X" : ExecTypeVarName(82, 2) = "Y" : ExecTypeVarName(82, 3) = "ActionCard# (-1=no actioncard)" : ExecTypeString(82) = 0
        ExecCategory(82) = 5
        ExecDesc(82) = "Will place an action card on the hex in question. The card is executed immediatly upon the player conquering the hex. And will cause a popup to appear immediatly (if message used) Only if hex is conquered by combat or direct move in. So always place on locations because they cannot be conquered by ZOC. If an AI regime takes the card it cannot load a new game, select a unit or a hex."

        ' Stance values run 1 for defensive, 2 for normal and 3 for attack.
        ExecTypeNames(83) = "ExecSetHistoricUnitMove" : ExecTypeVarCount(83) = 4 : ExecTypeVarName(83, 1) = "Historic HQ #" : ExecTypeVarName(83, 2) = "Defend Defined Area #" : ExecTypeVarName(83, 3) = "Attack Defined Area #" : ExecTypeVarName(83, 4) = "Stance (1=def,2=norm,3=att)" : ExecTypeString(83) = 0
        ExecCategory(83) = 18
        ExecTypeNames(84) = "ExecChangeAIPower" : ExecTypeVarCount(84) = 4 : ExecTypeVarName(84, 1) = "Regime" : ExecTypeVarName(84, 2) = "X" : ExecTypeVarName(84, 3) = "Y" : ExecTypeVarName(84, 4) = "Power Points" : ExecTypeString(84) = 0
        ExecCategory(84) = 18
        ExecDesc(84) = "If positive power points given it is meant to help influence the behaviour of the AI. This way you can set reinforcements to a certain regime in the area that hex x,y is in. But you can also use this function to set negative powerpoints versus a regime to simulate immediate pressure and force the AI to keep a certain reserve in the area."

        ' Slots 85 to 88 are placeholder entries. They set names, labels and string flags, but no
        ' category in this method.
        ExecTypeNames(85) = "OBSOLETE" : ExecTypeVarCount(85) = 2 : ExecTypeVarName(85, 1) = "HQ" : ExecTypeVarName(85, 2) = "Area" : ExecTypeString(85) = 0
        ExecTypeNames(86) = "OBSOLETE" : ExecTypeVarCount(86) = 2 : ExecTypeVarName(86, 1) = "HQ" : ExecTypeVarName(86, 2) = "Area" : ExecTypeString(86) = 0
        ExecTypeNames(87) = "PNSOLETE" : ExecTypeVarCount(87) = 2 : ExecTypeVarName(87, 1) = "HQ" : ExecTypeVarName(87, 2) = "HQ" : ExecTypeString(87) = 0
        ExecTypeNames(88) = "OBSOLETE" : ExecTypeVarCount(88) = 2 : ExecTypeVarName(88, 1) = "HQ" : ExecTypeVarName(88, 2) = "HQ" : ExecTypeString(88) = 0
        ExecTypeNames(89) = "ExecPlayEventWav" : ExecTypeVarCount(89) = 0 : ExecTypeString(89) = 2
        ' The sound is held and attached to the next ExecMessage (command 11) rather than played
        ' at once. ExecPlayEventBackgroundWav (command 92) is the one that plays immediately.
        ' ExecSetMessageNameAndGroup (command 240) also applies only to the next message, so these
        ' commands have to come before the message they belong to.
        ExecCategory(89) = 3 : ExecDesc(89) = "Adds a sound file from the sound directory to the next ExecMessage, it will be played when the message is actually shown. So the effect is synchronized."

        ExecTypeNames(90) = "ExecLoadCampaignRoomBackground" : ExecTypeVarCount(90) = 1 : ExecTypeVarName(90, 1) = "Event Picture# to be used"
        ExecCategory(90) = 3

        ExecTypeNames(91) = "ExecSetCampaignRoomTitle" : ExecTypeVarCount(91) = 0 : ExecTypeString(91) = 2 : ExecCategory(91) = 3

        ExecTypeNames(92) = "ExecPlayEventBackgroundWav"
        ExecTypeVarCount(92) = 0 : ExecTypeString(92) = 2
        ExecCategory(92) = 3 : ExecDesc(92) = "Loads the sound file from the sound directory and plays it immediatly."

        ' The description points to ExecAddHistoricalUnit (command 110) as its replacement.
        ExecTypeNames(93) = "-DEPRECIATED- ExecHistoricalUnitForAddUnit" : ExecTypeVarCount(93) = 4 : ExecTypeVarName(93, 1) = "Historical Unit#" : ExecTypeVarName(93, 2) = "Copy? (1=yes,0=no)"
        ExecTypeVarName(93, 3) = "Number (only if copy)" : ExecTypeVarName(93, 4) = "NATO counter # (only if copy, <1=keep same)"
        ExecTypeString(93) = 2 : ExecCategory(93) = 2 : ExecDesc(93) = "You should use ExecAddHistoricalUnit instead. Old description: If you want added units to be linked to a historical unit you have to call this exec before you call the addunit. If you make a copy, we'll use the given historical unit as a template but change its name to number + string. By putting a ',' in the string you can then specify the shortname. The shortname is always number+string. Once set it stays valid till changed or end of event in which it is declared."

        ExecTypeNames(94) = "ExecSetAI" : ExecTypeVarCount(94) = 3 : ExecTypeVarName(94, 1) = "Regime #" : ExecTypeVarName(94, 2) = "AI (1=yes,0=no)" : ExecTypeVarName(94, 3) = "ProdBonus(0,100,250)"
        ExecCategory(94) = 7 : ExecDesc(94) = "If you want to set a regime to AI player or make an AI a human player. "

        ' Commands 95 to 98 share one layout: a unit, an absolute change in points, then two
        ' filters that accept -1. Command 98 filters by move type group instead of people.
        ExecTypeNames(95) = "ExecUnitRdnModify" : ExecTypeVarCount(95) = 4 : ExecTypeVarName(95, 1) = "Unit #" : ExecTypeVarName(95, 2) = "Absolute modifier pts +/-" : ExecTypeVarName(95, 3) = "People (-1=all)" : ExecTypeVarName(95, 4) = "SFTypeGroup (-1=all)"
        ExecDesc(95) = "Change stats of subformations in a specified unit." : ExecCategory(95) = 8
        ExecTypeNames(96) = "ExecUnitMorModify" : ExecTypeVarCount(96) = 4 : ExecTypeVarName(96, 1) = "Unit #" : ExecTypeVarName(96, 2) = "Absolute modifier pts +/-" : ExecTypeVarName(96, 3) = "People (-1=all)" : ExecTypeVarName(96, 4) = "SFTypeGroup (-1=all)"
        ExecDesc(96) = "Change stats of subformations in a specified unit." : ExecCategory(96) = 8

        ExecTypeNames(97) = "ExecUnitXpModify" : ExecTypeVarCount(97) = 4 : ExecTypeVarName(97, 1) = "Unit #" : ExecTypeVarName(97, 2) = "Absolute modifier pts +/-" : ExecTypeVarName(97, 3) = "People (-1=all)" : ExecTypeVarName(97, 4) = "SFTypeGroup (-1=all)"
        ExecDesc(97) = "Change stats of subformations in a specified unit." : ExecCategory(97) = 8
        ExecTypeNames(98) = "ExecUnitApModify" : ExecTypeVarCount(98) = 4 : ExecTypeVarName(98, 1) = "Unit #" : ExecTypeVarName(98, 2) = "Absolute modifier pts +/-" : ExecTypeVarName(98, 3) = "MoveTypeGroup (-1=all)" : ExecTypeVarName(98, 4) = "SFTypeGroup (-1=all)"
        ExecDesc(98) = "Change stats of subformations in a specified unit." : ExecCategory(98) = 8

        ExecTypeNames(99) = "ExecUnitGiveTroops" : ExecTypeVarCount(99) = 2 : ExecTypeVarName(99, 1) = "Unit #" : ExecTypeVarName(99, 2) = "Predef Unit#"
        ExecDesc(99) = "Add all troops in PreDef unit to this Unit." : ExecCategory(99) = 8


        ExecTypeNames(100) = "ExecUnitOffensiveBonus" : ExecTypeVarCount(100) = 4 : ExecTypeVarName(100, 1) = "Unit #" : ExecTypeVarName(100, 2) = "Absolute modifier pts +/-"
        ' The group argument packs three cases into one number. -1 means all groups, values below
        ' 100 are a group number, and 100 and above name a single SFType offset by 100, so 105
        ' targets SFType 5. 9001 is a separate case that only affects subformations with an
        ' artillery range above 0. ExecUnitDefensiveBonus (command 101) uses the same offset but
        ' not the 9001 case.
        ExecTypeVarName(100, 3) = "People (-1=all)" : ExecTypeVarName(100, 4) = "SFTypeGroup (-1=all) (>=100 = specific sftype -100) (9001=only for artRange>0)" : ExecCategory(100) = 8
        ExecDesc(100) = "Change stats of subformations in a specified unit. If you set modifier to 0 it resets the offmod to 0. Each point is a percentage point. If you specify a sftypegroup >=100 then you are actually specifiying a specific SFType Nr."

        ExecTypeNames(101) = "ExecUnitDefensiveBonus" : ExecTypeVarCount(101) = 4 : ExecTypeVarName(101, 1) = "Unit #" : ExecTypeVarName(101, 2) = "Absolute modifier pts +/-"
        ExecTypeVarName(101, 3) = "People (-1=all)" : ExecTypeVarName(101, 4) = "SFTypeGroup (-1=all)  (>=100 = specific sftype -100)" : ExecCategory(101) = 8
        ExecDesc(101) = "Change stats of subformations in a specified unit. If you set the modifier to 0 it resets the defmod to 0. Each point is a percentage point.  If you specify a sftypegroup >=100 then you are actually specifiying a specific SFType Nr."

        ExecTypeNames(102) = "ExecUnitSelectable" : ExecTypeVarCount(102) = 1 : ExecTypeVarName(102, 1) = "Unit #" : ExecCategory(102) = 8
        ExecDesc(102) = "The specified unit will now be selectable in the 'select a unit' popup screen. Use this exec in a pre-event from an actioncard."

        ExecTypeNames(103) = "ExecSetMessageStyle <DEPRECIACTED>" : ExecTypeVarCount(103) = 1 : ExecTypeVarName(103, 1) = "Message Style (0,1,2)" : ExecTypeString(103) = 2
        ' The style set here lasts for the rest of the event. ExecDynamicMessage (command 239)
        ' writes style 3 into the same setting, so after a dynamic message the style from this
        ' command is replaced.
        ExecCategory(103) = 3 : ExecDesc(103) = "The specified style will be used for the remainder of this event. 0=normal. 1=black, 2=text cloud+black. It also allows you to set an optional footnote (messageNote1). only shown in style 1 + 2. Directly under the main message in italics. SetMessageStyle is used by DC1 and an earlier prototype, kept here for backwards compatibility. The variable it accesses will also be used by DC3's new ExecDynamicMessage which will put it to value 3.. "
        ' The note set here is shown only in style 2, under the character picture.
        ExecTypeNames(104) = "ExecSetMessageNote2" : ExecTypeVarCount(104) = 0 : ExecCategory(104) = 3 : ExecTypeString(104) = 2
        ExecDesc(104) = "Sets a string for underwriting of picture of character with text cloud. Shown in style 2."
        ' A 1 in the fourth argument hides the message that would otherwise announce the change.
        ExecTypeNames(105) = "ExecChangeRelation" : ExecTypeVarCount(105) = 4 : ExecTypeVarName(105, 1) = "RegimeNr1" : ExecTypeVarName(105, 2) = "RegimeNr2" : ExecTypeVarName(105, 3) = "Diplomatic Relation #" : ExecTypeVarName(105, 4) = "Hide Message (1=yes hide)"
        ExecCategory(105) = 1
        ' The relation codes 0-2 are the same ones CheckRegimeRelation (check 50) returns.
        ExecDesc(105) = "Sets the relation between regime 1 and 2 to relation 0-2. 0=war, 1=peace, 2=allied."

        ' The new regime copies the one given and can be placed under an uberregime. SetUberRegime
        ' (command 147) can change that link later.
        ExecTypeNames(106) = "ExecAddRegime" : ExecTypeVarCount(106) = 2 : ExecTypeVarName(106, 1) = "Copy From" : ExecTypeVarName(106, 2) = "Set Uberregime" : ExecCategory(106) = 1 : ExecTypeString(106) = 2
        ExecDesc(106) = "EXPERT USE ONLY!!!. Only use before start of game. Adds a regime and copies all settings from specified reigme. You can also set name of new regime. You can also set an uberregime here. Automaticly will ally with uberregime."
        ExecTypeNames(107) = "ExecRemoveRegime" : ExecTypeVarCount(107) = 2 : ExecTypeVarName(107, 1) = "RegimeNr" : ExecTypeVarName(107, 2) = "Add stuff too RegimerNr" : ExecTypeString(107) = 2
        ExecDesc(107) = "EXPERT USE ONLY!!!. Only use before start of game. You can set RegimeNr to -1 and then the exec will try to find a regime with the specified name to delete." : ExecCategory(107) = 1
        ExecTypeNames(108) = "ExecAddOOB" : ExecTypeVarCount(108) = 2 : ExecTypeVarName(108, 1) = "Regime" : ExecTypeVarName(108, 2) = "Historical Unit" : ExecCategory(108) = 1
        ExecDesc(108) = "Sets the historical unit to the regime and also everything in the OOB of the selected historical unit."
        ' Colour components run from 0 to 255, and an empty string keeps the regime's name.
        ExecTypeNames(109) = "ExecSetRegimeColor" : ExecTypeVarCount(109) = 4 : ExecTypeVarName(109, 1) = "Regime" : ExecTypeVarName(109, 2) = "Red (0-255)" : ExecTypeVarName(109, 3) = "Green (0-255)" : ExecTypeVarName(109, 4) = "Blue (0-255)"
        ExecCategory(109) = 1 : ExecDesc(109) = "Sets the color of the regime. And you can overwrite the Name if you want too. Leave string blank to keep name." : ExecTypeString(109) = 2
        ' X = -1 creates a new historical unit from a model without placing anything on the map.
        ExecTypeNames(110) = "ExecAddHistoricalUnit" : ExecTypeVarCount(110) = 4 : ExecTypeVarName(110, 1) = "X" : ExecTypeVarName(110, 2) = "Y" : ExecTypeVarName(110, 3) = "Historical Unit ID" : ExecTypeVarName(110, 4) = "Dispersion in Hex"
        ExecCategory(110) = 13 : ExecDesc(110) = "If Historical unit is a Model an instance of it will be created. If it is not it will be put on the map itself. If you set Dispersion to 0 all will go normal. Set dispersion>0 to simulate scatter effect on same sea/land type and regime type as selected for target hex. Set x=-1 to only create a new historical unit (based on specified model) and not place any unit on the map."
        ExecTypeNames(111) = "ExecRemoveHistoricalUnit" : ExecTypeVarCount(111) = 1 : ExecTypeVarName(111, 1) = "Historical Unit" : ExecCategory(111) = 13
        ExecDesc(111) = "All units assigned to this exact Historical Unit will be removed."

        ExecTypeNames(112) = "ExecSetGameVar" : ExecTypeVarCount(112) = 2 : ExecTypeVarName(112, 1) = "GameVar #" : ExecTypeVarName(112, 2) = "New Value" : ExecCategory(112) = 6
        ExecTypeNames(113) = "ExecSetTempVar" : ExecTypeVarCount(113) = 2 : ExecTypeVarName(113, 1) = "TempVar #" : ExecTypeVarName(113, 2) = "New Value" : ExecCategory(113) = 6
        ExecTypeNames(114) = "ExecSetRegimeVar" : ExecTypeVarCount(114) = 3 : ExecTypeVarName(114, 1) = "Regime #" : ExecTypeVarName(114, 2) = "Variable #" : ExecTypeVarName(114, 3) = "New Value" : ExecCategory(114) = 6
        ExecTypeNames(115) = "ExecSetTempString" : ExecTypeVarCount(115) = 2 : ExecTypeVarName(115, 1) = "Tempstring #" : ExecTypeVarName(115, 2) = "New Value"
        ExecCategory(115) = 6
        ExecTypeNames(116) = "ExecSetStringList" : ExecTypeVarCount(116) = 4 : ExecTypeVarName(116, 1) = "Stringlist ID #" : ExecTypeVarName(116, 2) = "Row" : ExecTypeVarName(116, 3) = "Col" : ExecTypeVarName(116, 4) = "New Value" : ExecCategory(116) = 16
        ' RegNr -1, with a name given in the string, makes the command find the regime by name.
        ExecTypeNames(117) = "ExecMoveRegimeUp" : ExecTypeVarCount(117) = 1 : ExecTypeVarName(117, 1) = "RegNr" : ExecCategory(117) = 1 : ExecTypeString(117) = 2
        ExecDesc(117) = "EXPERT USE ONLY!!!. You can overrule with using name and setting Regnr=-1. Moves this regime to the end of the list of regimes. Do only use in editor or startup screen for it might screw up things if used in game."
        ExecTypeNames(118) = "ExecSetRecon" : ExecTypeVarCount(118) = 4 : ExecTypeVarName(118, 1) = "X" : ExecTypeVarName(118, 2) = "Y" : ExecTypeVarName(118, 3) = "RegNr" : ExecTypeVarName(118, 4) = "Pts"
        ExecCategory(118) = 1 : ExecDesc(118) = "Sets recon for this regime only on this hex only."

        ' All three values are signed changes to a unit's commander. ExecChangeCommanderSkill2
        ' (command 210) sets absolute values on a historical unit instead.
        ExecTypeNames(119) = "ExecChangeCommanderSkill" : ExecTypeVarCount(119) = 4 : ExecTypeVarName(119, 1) = "Unit#" : ExecTypeVarName(119, 2) = "CombatMod +/-" : ExecTypeVarName(119, 3) = "MoraleMod +/-" : ExecTypeVarName(119, 4) = "StaffPts +/-"
        ExecCategory(119) = 13 : ExecDesc(119) = "Inrease or diminish the officers stats."

        ExecTypeNames(120) = "ExecChangeHisTempValue" : ExecTypeVarCount(120) = 4 : ExecTypeVarName(120, 1) = "Unit# (-1= use hist.unit#)" : ExecTypeVarName(120, 2) = "TempVar#(1-5), 6=aiZoneListNr" : ExecTypeVarName(120, 3) = "New Value" : ExecTypeVarName(120, 4) = "Use Historical Unit#"
        ExecCategory(120) = 13 : ExecDesc(120) = "Keep in mind you can also use hisvars to store data. of which you have unlimited quantity. For aiZoneListNr only number above >0 are considered valid."

        ExecTypeNames(121) = "ExecChangeCommanderDescript" : ExecTypeVarCount(121) = 2 : ExecTypeVarName(121, 1) = "His Unit ID#" : ExecTypeVarName(121, 2) = "New Description" : ExecCategory(121) = 13
        ExecDesc(121) = ""

        ' An empty filename removes the overlay.
        ExecTypeNames(122) = "ExecChangeCommanderOverlay" : ExecTypeVarCount(122) = 2 : ExecTypeVarName(122, 1) = "Unit#" : ExecTypeVarName(122, 2) = "New overlay filename" : ExecCategory(122) = 13
        ExecDesc(122) = "Reloads the overlay file for this commander. specifying an empty string '' will result in no overlay"

        ' Commands 123 and 124 draw a weighted entry from a stringlist and skip entries the
        ' commander already has.
        ExecTypeNames(123) = "ExecCommanderAddDeckCardUsingStringList" : ExecTypeVarCount(123) = 2 : ExecTypeVarName(123, 1) = "Unit#" : ExecTypeVarName(123, 2) = "StringList CardList ID#" : ExecCategory(123) = 13
        ExecDesc(123) = "Picks a weighted chance card from the stringlist in question. will not take doubles. will add text to description"

        ExecTypeNames(124) = "ExecCommanderAddAutoEventUsingStringList" : ExecTypeVarCount(124) = 2 : ExecTypeVarName(124, 1) = "Unit#" : ExecTypeVarName(124, 2) = "StringList EventList ID#" : ExecCategory(124) = 13
        ExecDesc(124) = "Picks a weighted auto-event from the stringlist in question. will not take doubles. will add text to description"

        ExecTypeNames(125) = "ExecAddStringList" : ExecTypeVarCount(125) = 2 : ExecTypeVarName(125, 1) = "Rows" : ExecTypeVarName(125, 2) = "Cols" : ExecCategory(125) = 16
        ExecDesc(125) = "Adds a whole new stringlist object to the game data. Use the CheckStringListLastID to get its ID, which you need to change or read anything from it."

        ExecTypeNames(126) = "ExecAddStringListCells" : ExecTypeVarCount(126) = 3 : ExecTypeVarName(126, 1) = "StringList ID" : ExecTypeVarName(126, 2) = "Extra Rows" : ExecTypeVarName(126, 3) = "Extra Cols" : ExecCategory(126) = 16
        ' 0 rows or 0 columns adds nothing in that direction, so a single call can grow rows only,
        ' columns only or both. New rows go at the bottom and new columns on the right, so
        ' existing cell positions do not move.
        ExecDesc(126) = "If you specify 0 will NOT add anything. specify 1 for adding one row or col. You can add rows and cols at the same time. Rows are added at the bottom, Cols on the right."

        ' Commands 127 and 128 remove a single row or column by its number. Column numbers start
        ' at 0, according to the description of command 179.
        ExecTypeNames(127) = "ExecRemoveStringListRow" : ExecTypeVarCount(127) = 2 : ExecTypeVarName(127, 1) = "StringList ID" : ExecTypeVarName(127, 2) = "Row Number" : ExecCategory(127) = 16

        ExecTypeNames(128) = "ExecRemoveStringListCol" : ExecTypeVarCount(128) = 2 : ExecTypeVarName(128, 1) = "StringList ID" : ExecTypeVarName(128, 2) = "Col Number" : ExecCategory(128) = 16

        ' A positive value is a percentage defensive bonus. The description limits it to the newer
        ' AI.
        ExecTypeNames(129) = "ExecChangeAIDefensive" : ExecTypeVarCount(129) = 4 : ExecTypeVarName(129, 1) = "Regime" : ExecTypeVarName(129, 2) = "X" : ExecTypeVarName(129, 3) = "Y" : ExecTypeVarName(129, 4) = "Defensive Bonus %" : ExecTypeString(129) = 0
        ExecCategory(129) = 18 : ExecDesc(129) = ">0 is a percentual defensive bonus for defending this area for this regime. NEW AI ONLY"

        ExecTypeNames(130) = "ExecGiveCommanderXP" : ExecTypeVarCount(130) = 2 : ExecTypeVarName(130, 1) = "Unit#" : ExecTypeVarName(130, 2) = "XP to give or take +/-" : ExecCategory(130) = 13

        ' -1 keeps the regime's normal officer pool. Any other value names a stringlist that
        ' overrides it.
        ExecTypeNames(131) = "ExecCreateCommander" : ExecTypeVarCount(131) = 2 : ExecTypeVarName(131, 1) = "Regime #" : ExecTypeVarName(131, 2) = "Overrule Officer Pool StringList ID (-1=dont)" : ExecCategory(131) = 13

        ' The descriptions of commands 132 and 133 warn that combat can follow immediately after
        ' they run.
        ExecTypeNames(132) = "ExecMoveUnit" : ExecTypeVarCount(132) = 3 : ExecTypeVarName(132, 1) = "Unit #" : ExecTypeVarName(132, 2) = "New X" : ExecTypeVarName(132, 3) = "New Y"
        ExecDesc(132) = "Keep in mind combat can occur immediatly after the move. Rebel Battle Mode will be used." : ExecCategory(132) = 8

        ExecTypeNames(133) = "ExecChangeUnitRegime" : ExecTypeVarCount(133) = 2 : ExecTypeVarName(133, 1) = "Unit #" : ExecTypeVarName(133, 2) = "New Regime#"
        ExecDesc(133) = "Keep in mind combat can occur immediatly after the move. Rebel Battle Mode will be used." : ExecCategory(133) = 8

        ' The cost is set for one pair of landscape and movement type. ExecChangeRoadTypeMoveCost
        ' (command 259) does the same for road types.
        ExecTypeNames(134) = "ExecChangeLandscapeMoveCost" : ExecTypeVarCount(134) = 3 : ExecTypeVarName(134, 1) = "Landscape #" : ExecTypeVarName(134, 2) = "MovementType #" : ExecTypeVarName(134, 3) = "AP Cost"
        ExecDesc(134) = "" : ExecCategory(134) = 11

        ' Commands 135 to 139 use the scale where 100 is unchanged, and filter by SFType and
        ' group, each accepting -1 for all.
        ExecTypeNames(135) = "-DEPRECIATED- (execmodhitpoints)" : ExecTypeVarCount(135) = 3 : ExecTypeVarName(135, 1) = "SFType # (-1=all)" : ExecTypeVarName(135, 2) = "SFTypeGroup # (-1=all)" : ExecTypeVarName(135, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(135) = "" : ExecCategory(135) = 9
        ExecTypeNames(136) = "ExecModifyAirOverrule" : ExecTypeVarCount(136) = 3 : ExecTypeVarName(136, 1) = "SFType # (-1=all)" : ExecTypeVarName(136, 2) = "SFTypeGroup # (-1=all)" : ExecTypeVarName(136, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(136) = "" : ExecCategory(136) = 9

        ExecTypeNames(137) = "ExecModifyEntrenchmentSpeed" : ExecTypeVarCount(137) = 3 : ExecTypeVarName(137, 1) = "SFType # (-1=all)" : ExecTypeVarName(137, 2) = "SFTypeGroup # (-1=all)" : ExecTypeVarName(137, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(137) = "" : ExecCategory(137) = 9

        ' The fourth argument is ignored below 1. Otherwise 1 selects supply and 2 selects fuel.
        ExecTypeNames(138) = "ExecModifySupplyStock" : ExecTypeVarCount(138) = 4 : ExecTypeVarName(138, 1) = "SFType # (-1=all)" : ExecTypeVarName(138, 2) = "SFTypeGroup # (-1=all)" : ExecTypeVarName(138, 3) = "Modifier (100=same, 50=half, 200=double) #"
        ExecTypeVarName(138, 4) = "For dc4+ only. Special Mode. <1=dont use. 1=Supply, 2=Fuel" : ExecDesc(138) = "Modifies supply and stockpile stats" : ExecCategory(138) = 9

        ExecTypeNames(139) = "ExecModifyAttackScore" : ExecTypeVarCount(139) = 4 : ExecTypeVarName(139, 1) = "SFType # (-1=all)" : ExecTypeVarName(139, 2) = "SFTypeGroup # (-1=all)" : ExecTypeVarName(139, 3) = "Versus SFTypeGroup # (-1=all)" : ExecTypeVarName(139, 4) = "Modifier (100=same, 50=half, 200=double) #"
        ExecDesc(139) = "Modifies AttackArt,AttackPower,AttackPowerDef all 3." : ExecCategory(139) = 9

        ' Both modifiers apply: a percentage where 100 keeps the value, and an absolute change
        ' where 0 means none. The unit's maximum supply store caps the result.
        ExecTypeNames(140) = "ExecModifyUnitSupply" : ExecTypeVarCount(140) = 4 : ExecTypeVarName(140, 1) = "Regime (-1=none)" : ExecTypeVarName(140, 2) = "Specific Unit (-1=none)" : ExecTypeVarName(140, 3) = "Modifier % (100=keep same, 50=half, 200=double)" : ExecTypeVarName(140, 4) = "Modifier absolute (0=nill, -x , +x )"
        ExecCategory(140) = 8 : ExecDesc(140) = "Increases or decreases supplies of the unit. cannot go over max supplystore."

        ExecTypeNames(141) = "ExecRemoveUnits" : ExecTypeVarCount(141) = 1 : ExecTypeVarName(141, 1) = "Regime #" : ExecCategory(141) = 8

        ExecTypeNames(142) = "ExecLoad_HistoricalTransfer" : ExecTypeVarCount(142) = 1 : ExecTypeVarName(142, 1) = "Regime # " : ExecCategory(142) = 3

        ' X = -1 turns the second argument from a Y coordinate into a unit number.
        ExecTypeNames(143) = "ExecRemoveTroopsByReinforcementGroup" : ExecTypeVarCount(143) = 4 : ExecTypeVarName(143, 1) = "X (-1 = from unit)" : ExecTypeVarName(143, 2) = "Y (or unit #)" : ExecTypeVarName(143, 3) = "Reinforcement group" : ExecTypeVarName(143, 4) = "Percentage to remove"
        ExecCategory(143) = 2

        ExecTypeNames(144) = "ExecChangeCommander" : ExecTypeVarCount(144) = 2 : ExecTypeVarName(144, 1) = "Unit#" : ExecTypeVarName(144, 2) = "Historical Unit#" : ExecCategory(144) = 8
        ExecDesc(144) = "Replace the commander with that from a historical unit. "

        ExecTypeNames(145) = "ExecSetSupplyMatrix" : ExecTypeVarCount(145) = 4 : ExecTypeVarName(145, 1) = "Source X" : ExecTypeVarName(145, 2) = "Source Y" : ExecTypeVarName(145, 3) = "AreaSlot #" : ExecTypeVarName(145, 4) = "Regime #" : ExecCategory(145) = 6
        ' A lower value is never overwritten, so the area slot has to be reset with
        ' ExecClearMatrix (command 146) and 9999 before the first source is laid down. Several
        ' sources in a row then leave each hex holding its lowest cost from any of them. For
        ' example, a hex 3 from source A and 5 from source B ends at 3, whichever source runs
        ' first. ExecSetMoveMatrix (command 202) follows the same rule.
        ExecDesc(145) = "Sets movecost value on each hex. if not in supply value will be set to 9999. It will not overwrite a lower value with a higher value. So make sure you set the areaslot matrix to 9999 before you call. this is done to allow multiple sources for making the matrix."
        ExecTypeNames(146) = "ExecClearMatrix" : ExecTypeVarCount(146) = 2 : ExecTypeVarName(146, 1) = "AreaSlot #" : ExecTypeVarName(146, 2) = "Value" : ExecCategory(146) = 6
        ExecDesc(146) = "Sets the specified slot for all hexes to specified value"

        ' -1 removes the uberregime.
        ExecTypeNames(147) = "SetUberRegime" : ExecTypeVarCount(147) = 2 : ExecTypeVarName(147, 1) = "ForRegime" : ExecTypeVarName(147, 2) = "UberRegime (-1=none)" : ExecCategory(147) = 1

        ' Commands that need a hex but take no coordinates of their own, such as
        ' ExecGiveReinforcement2 (201) and ExecSetHexLibVar (238), read the coordinate set here.
        ExecTypeNames(148) = "SetCardXY" : ExecTypeVarCount(148) = 2 : ExecTypeVarName(148, 1) = "X" : ExecTypeVarName(148, 2) = "Y" : ExecDesc(148) = "If you are calling a card who needs a hex input. set it with this exec."
        ExecCategory(148) = 5
        ExecTypeNames(149) = "ExecRemoveTroopsForNextHistorical" : ExecTypeVarCount(149) = 2 : ExecTypeVarName(149, 1) = "Reinforcement group" : ExecTypeVarName(149, 2) = "Loss %"
        ExecCategory(149) = 13
        ' The loss levels are reset for every event, so each event that adds units with
        ' ExecAddHistoricalUnit (command 110) has to set them again before that call.
        ExecDesc(149) = "For each event you have to set the loss levels. These values are reset per event. If set any unit added with AddHistorical will suffer these losses."
        ExecTypeNames(150) = "ExecSetHistoricalCounter" : ExecTypeVarCount(150) = 2 : ExecTypeVarName(150, 1) = "Historical Unit" : ExecTypeVarName(150, 2) = "New Counter Value"
        ExecCategory(150) = 13
        ' A historical HQ argument of 0 or less means the unit HQ argument is the one used.
        ExecTypeNames(151) = "ExecSetHistoricalUnitHQ" : ExecTypeVarCount(151) = 3 : ExecTypeVarName(151, 1) = "Historical Unit" : ExecTypeVarName(151, 2) = "New unit # HQ" : ExecTypeVarName(151, 3) = "Historical Unit # HQ"
        ExecDesc(151) = "Sets all units that belong to this historical unit to the unit or historical unit HQ # specified.. Historical <= 0 means unit is used."
        ExecCategory(151) = 13
        ' The description requires an early-turn event, so the points arrive after normal
        ' anti-supply is set and before supply is worked out.
        ExecTypeNames(152) = "ExecAddAntiSupply" : ExecTypeVarCount(152) = 4 : ExecTypeVarName(152, 1) = "X" : ExecTypeVarName(152, 2) = "Y" : ExecTypeVarName(152, 3) = "Regime" : ExecTypeVarName(152, 4) = "Points"
        ExecCategory(152) = 4 : ExecDesc(152) = "Must be used in early turn check in order to be used after regular setting of AS and before Supply system..."
        ExecTypeNames(153) = "ExecChangeDate" : ExecTypeVarCount(153) = 3 : ExecTypeVarName(153, 1) = "Day" : ExecTypeVarName(153, 2) = "Month" : ExecTypeVarName(153, 3) = "Year" : ExecCategory(153) = 10
        ' The description states it works only from the research hand-cards screen.
        ExecTypeNames(154) = "ExecQuit" : ExecTypeVarCount(154) = 0 : ExecCategory(154) = 6
        ExecDesc(154) = "Quits the player back to the main menu. Can only be played from the research hand cards screen!"

        ' 0 leaves the regime with most power points as attacker. 3 does the same and also sets
        ' the meeting flag.
        ExecTypeNames(155) = "ExecAIStance" : ExecTypeVarCount(155) = 2 : ExecTypeVarName(155, 1) = "Regime" : ExecTypeVarName(155, 2) = "Stance (0=no overrule, 1=att, 2=def, 3=meeting)"
        ExecCategory(155) = 18 : ExecTypeString(155) = 0 : ExecDesc(155) = "If 0 the regime with most powerpoints is considered the attacker. If 3 too, but if 3 then this regime also gets the meeting flag."

        ' 100 keeps initial entrenchment, lower values reduce it and higher ones raise it. -1
        ' applies the change to every landscape type.
        ExecTypeNames(156) = "ExecReduceLandInitialEntrench" : ExecTypeVarCount(156) = 2 : ExecTypeVarName(156, 1) = "LandscapeType (-1=all)" : ExecTypeVarName(156, 2) = "Percentage (100=same. 50=less >100=more)" : ExecCategory(156) = 11
        ExecTypeString(156) = 0

        ' Type -1 makes the sprite argument a small graphic slot instead of a landscape sprite.
        ExecTypeNames(157) = "ExecSetSpecial" : ExecTypeVarCount(157) = 4 : ExecTypeVarName(157, 1) = "SpecialType" : ExecTypeVarName(157, 2) = "SpecialSprite" : ExecTypeVarName(157, 3) = "X" : ExecTypeVarName(157, 4) = "Y" : ExecTypeString(157) = 0
        ExecCategory(157) = 4 : ExecDesc(157) = "Either Type is a LanscapeType slot with corresponding Sprite or it is -1 and a smallgfx slot will be used."

        ExecTypeNames(158) = "ExecReduceAntiStructural" : ExecTypeVarCount(158) = 2 : ExecTypeVarName(158, 1) = "SFType (-1=all)" : ExecTypeVarName(158, 2) = "Percentage (100=same. 50=less >100=more)"
        ExecTypeString(158) = 0 : ExecCategory(158) = 9

        ' The loss is x% plus a random 0 to y%, so 10 and 5 removes between 10% and 15%.
        ExecTypeNames(159) = "ExecReduceTroops" : ExecTypeVarCount(159) = 4 : ExecTypeVarName(159, 1) = "SFType (-1=all)" : ExecTypeVarName(159, 2) = "PeopleType (-1=all)" : ExecTypeVarName(159, 3) = "Remove x%" : ExecTypeVarName(159, 4) = "+ remove between 0-y% random"
        ExecTypeString(159) = 0 : ExecCategory(159) = 2
        ExecTypeNames(160) = "OBSOLETE" : ExecTypeVarCount(160) = 2 : ExecTypeVarName(160, 1) = "SFType" : ExecTypeVarName(160, 2) = "Hitpoints" : ExecTypeString(160) = 0 : ExecCategory(160) = -1
        ExecTypeNames(161) = "ExecSFTypePower" : ExecTypeVarCount(161) = 4 : ExecTypeVarName(161, 1) = "SFType" : ExecTypeVarName(161, 2) = "Targetgroup# (-1=all)" : ExecTypeVarName(161, 3) = "Attack score" : ExecTypeVarName(161, 4) = "Defend score"
        ExecTypeString(161) = 0 : ExecCategory(161) = 9

        ExecTypeNames(162) = "CallFunction" : ExecTypeVarCount(162) = 1 : ExecTypeVarName(162, 1) = "Name of function to call" : ExecTypeString(162) = 0 : ExecCategory(162) = 6
        ' Tempvar and tempstring slots 900-999 are the only channel that returns values from the
        ' called function. Anything the caller keeps elsewhere in tempvars 0, 1, 4 or 5 reaches
        ' the callee but is not copied back. CallFunctionByLibrary (command 233) works the same
        ' way but looks only inside one library, which avoids clashes between two functions of the
        ' same name.
        ExecDesc(162) = "Case of name does not matter, but must be exact otherwise. The tempvar900-999 and tempstring900-999 will be copied to the receiving function and can be altered by it and will be returned back to the calling function. this way you dont have to use gamevars like in ExecExecute. (You can use these call by name feature to make functionlibs that can be loaded by import all). Tempvar 0,1,4,5 are copied to called function, but not back again."

        ExecTypeNames(163) = "ExecSFTypeDescription" : ExecTypeVarCount(163) = 2 : ExecTypeVarName(163, 1) = "SFType#" : ExecTypeVarName(163, 2) = "Description" : ExecTypeString(163) = 0 : ExecCategory(163) = 9
        ExecDesc(163) = ""
        ExecTypeNames(164) = "ExecSFTypeHP" : ExecTypeVarCount(164) = 4 : ExecTypeVarName(164, 1) = "SFType" : ExecTypeVarName(164, 2) = "Targetgroup# (-1=all)" : ExecTypeVarName(164, 3) = "Attack HP" : ExecTypeVarName(164, 4) = "Defend HP" : ExecTypeString(164) = 0 : ExecCategory(164) = 9
        ExecTypeNames(165) = "ExecSFTypeMoveType" : ExecTypeVarCount(165) = 2 : ExecTypeVarName(165, 1) = "SFType#" : ExecTypeVarName(165, 2) = "Type" : ExecTypeString(165) = 0 : ExecCategory(165) = 9
        ExecDesc(165) = ""
        ExecTypeNames(166) = "ExecSFTypeMoveRedux" : ExecTypeVarCount(166) = 2 : ExecTypeVarName(166, 1) = "SFType#" : ExecTypeVarName(166, 2) = "Redux" : ExecTypeString(166) = 0 : ExecCategory(166) = 9
        ExecDesc(166) = ""
        ExecTypeNames(168) = "ExecSFTypeLogo" : ExecTypeVarCount(168) = 3 : ExecTypeVarName(168, 1) = "SFType#" : ExecTypeVarName(168, 2) = "Logo#" : ExecTypeVarName(168, 3) = "value" : ExecTypeString(168) = 0 : ExecCategory(168) = 9
        ExecDesc(168) = ""
        ExecTypeNames(170) = "ExecSFTypeFuelUse" : ExecTypeVarCount(170) = 3 : ExecTypeVarName(170, 1) = "SFType#" : ExecTypeVarName(170, 2) = "ForMove (10ap)" : ExecTypeVarName(170, 3) = "ForAttack (combatround)" : ExecTypeString(170) = 0 : ExecCategory(170) = 9
        ExecDesc(170) = ""

        ' -1 in either argument leaves that setting alone, so people and officer pool can be
        ' changed separately.
        ExecTypeNames(171) = "ExecSetRegimePeople" : ExecTypeVarCount(171) = 3 : ExecTypeVarName(171, 1) = "Regime# " : ExecTypeVarName(171, 2) = "People # (or -1=to leave as is) " : ExecTypeVarName(171, 3) = "officerpool # (or-1=to leave as is)"
        ExecCategory(171) = 1

        ExecTypeNames(172) = "ExecSetHQ" : ExecTypeVarCount(172) = 2 : ExecTypeVarName(172, 1) = "Unit" : ExecTypeVarName(172, 2) = "HQ" : ExecCategory(172) = 8

        ExecTypeNames(173) = "ExecSetMatrix" : ExecTypeVarCount(173) = 3 : ExecTypeVarName(173, 1) = "Slot" : ExecTypeVarName(173, 2) = "Operation" : ExecTypeVarName(173, 3) = "Disallow over sea (0=no, 1=yes)" : ExecCategory(173) = 6
        ' For example, after ExecClearMatrix (command 146) sets the slot to 0, a hex seeded with 5
        ' gives a neighbour holding 0 the value 4. Each spread lowers the value by one step away
        ' from the seed, and only lower neighbours are raised. Clearing to 0 first is what lets
        ' the seeds spread outwards.
        ExecDesc(173) = "You cannot set operation yet. For now it just subtracts 1 of the value and copies if higher then neighbour. Thus make sure to make a clearmatrix(0) and then set coordinates you want to spread out."

        ExecTypeNames(174) = "ExecSetHexOwner" : ExecTypeVarCount(174) = 3 : ExecTypeVarName(174, 1) = "X" : ExecTypeVarName(174, 2) = "Y" : ExecTypeVarName(174, 3) = "Owner #" : ExecCategory(174) = 4
        ExecTypeNames(175) = "ExecRewardPowerOn" : ExecTypeVarCount(175) = 4 : ExecTypeVarName(175, 1) = "X" : ExecTypeVarName(175, 2) = "Y" : ExecTypeVarName(175, 3) = "Power Above" : ExecTypeVarName(175, 4) = "Multi" : ExecTypeString(175) = 0
        ExecCategory(175) = 18
        ' The setting is wiped after every AI has played, so it has to be set again each turn in
        ' an early turn event. Only the initial AI pass reads it, which is why only the top regime
        ' needs it when regimes are chained.
        ExecDesc(175) = "If AI can get more then power above on X,Y coordinate. all pts above this treshold will be multiplied by multi and added to score. This gives AI incentive to get a certain build up here. so it must be able to hold it to get it.. This is only used in Init AI so if you use uberregime only the uberregime needs this setting. This setting is wiped clean after every AI has played. You thus need to set this in early turn event."

        ExecTypeNames(176) = "ExecRemoveunit" : ExecTypeVarCount(176) = 1 : ExecTypeVarName(176, 1) = "Unit #" : ExecCategory(176) = 8
        ExecDesc(176) = "Removes specific Unit"
        ' An empty string returns the display to the date or round.
        ExecTypeNames(177) = "ExecSetTurnString" : ExecTypeVarCount(177) = 1 : ExecTypeVarName(177, 1) = "Short String" : ExecTypeString(177) = 0 : ExecCategory(177) = 10
        ExecDesc(177) = "if you set it to '' then it will not overrule the date or round. Keep the string short to make it fit."

        ' According to the description, only values below the current round are meant to be used.
        ExecTypeNames(178) = "ExecSetRound" : ExecTypeVarCount(178) = 1 : ExecTypeVarName(178, 1) = "Round" : ExecTypeString(178) = 0 : ExecCategory(178) = 10
        ExecDesc(178) = "Do not use! It will screw with the statistics. Never set higher. You can only set lower then current round."

        ' Column numbers start at 0. According to the description, 0 (ascending) puts the highest
        ' value at the top and 1 the lowest.
        ExecTypeNames(179) = "ExecSortStringListID" : ExecTypeVarCount(179) = 3 : ExecTypeVarName(179, 1) = "StringListID#" : ExecTypeVarName(179, 2) = "Column# to sort on" : ExecTypeVarName(179, 3) = "0=asc, 1=desc" : ExecTypeString(179) = 0
        ExecCategory(179) = 16 : ExecDesc(179) = "Remember first column is column 0. ASCENDING:  highest at top. DESCENDING: lowest at top.  "

        ' The result is cut to between 0 and the maximum entrenchment for the SFType in the hex.
        ExecTypeNames(180) = "ExecChangeUnitEntrenchment" : ExecTypeVarCount(180) = 2 : ExecTypeVarName(180, 1) = "Unit#" : ExecTypeVarName(180, 2) = "-/+ entrenchment pts" : ExecTypeString(180) = 0 : ExecCategory(180) = 8
        ExecDesc(180) = "Will auto cut at 0 or maximum entrench for sftype in hex.."

        ExecTypeNames(181) = "ExecSetSFTypeVar" : ExecTypeVarCount(181) = 3 : ExecTypeVarName(181, 1) = "SFType" : ExecTypeVarName(181, 2) = "Var#" : ExecTypeVarName(181, 3) = "Value" : ExecTypeString(181) = 0 : ExecCategory(181) = 9
        ExecDesc(181) = ""

        ' The description places this call in an AI Init check, after groups are made and before
        ' the strategy is chosen.
        ExecTypeNames(182) = "ExecSetHistoricUnitToGroup" : ExecTypeVarCount(182) = 2 : ExecTypeVarName(182, 1) = "Historic HQ/Unit/Div #" : ExecTypeVarName(182, 2) = "To Group with HQ/Unit/Div# in it"
        ExecTypeString(182) = 0 : ExecCategory(182) = 18 : ExecDesc(182) = "This should be called in an 'AI Init Check' since it re-orders strategic groups (after makegroups) and before going into strategic analysis (findbeststrategy). "

        ' An optional HQ above 0 moves all units attached to it, and the historical unit may then
        ' be -1.
        ExecTypeNames(183) = "ExecMoveHistoricalUnit" : ExecTypeVarCount(183) = 4 : ExecTypeVarName(183, 1) = "Historical Unit #" : ExecTypeVarName(183, 2) = "New X" : ExecTypeVarName(183, 3) = "New Y" : ExecTypeVarName(183, 4) = "Optional Historical HQ #"
        ExecDesc(183) = "If you specify >0 for optional HQ all units attached to the HQ will be moved. you can specify -1 for historical unit if you specify hq." : ExecCategory(183) = 13

        ExecTypeNames(185) = "ExecSetUnitName" : ExecTypeVarCount(185) = 3 : ExecTypeVarName(185, 1) = "Unit#" : ExecTypeVarName(185, 2) = "New Name" : ExecTypeVarName(185, 3) = "Shortname" : ExecCategory(185) = 8
        ExecDesc(185) = "Will set name of all belonging to units historical unit if using historical units. Shortname is only applied if historical unit is present."

        ' 0 counts time in rounds and 1 in dates, with the second argument giving the days that
        ' each round spans.
        ExecTypeNames(186) = "ExecDateMode" : ExecTypeVarCount(186) = 2 : ExecTypeVarName(186, 1) = "0=rounds, 1=dates" : ExecTypeVarName(186, 2) = "days per round" : ExecCategory(186) = 10

        ExecTypeNames(187) = "ExecUnitPeopleModify" : ExecTypeVarCount(187) = 3 : ExecTypeVarName(187, 1) = "Unit #" : ExecTypeVarName(187, 2) = "Change People# (-1=all)" : ExecTypeVarName(187, 3) = "Too People#"
        ExecDesc(187) = "Change the people in the unit." : ExecCategory(187) = 8

        ExecTypeNames(188) = "ExecSetUnitSelected *DEPRECIATED*" : ExecTypeVarCount(188) = 1 : ExecTypeVarName(188, 1) = "Unit #" : ExecCategory(188) = 5
        ExecDesc(188) = "Do not confuse this function with ExecUnitSelectable to make a unit choseable in popup. This function provides some backwards compatibility with ATG and otherwise sets the unitselected for the game display. -1= no unit selected."

        ExecTypeNames(190) = "ExecAICombatMoveMod" : ExecTypeVarCount(190) = 3
        ExecTypeVarName(190, 1) = "Regime #" : ExecTypeVarName(190, 2) = "Combat Bonus" : ExecTypeVarName(190, 3) = "Movement Bonus"
        ' -1 for either bonus leaves that bonus as it is, so one bonus can be changed without
        ' touching the other.
        ExecCategory(190) = 18 : ExecDesc(190) = "Combat bonus can be everything between 0-999%, movement bonus between 0-100%. If you set -1 for combat or move the bonus is not changed."

        ' AI role numbers run from 0 to 49.
        ExecTypeNames(191) = "ExecAIChangeRoleScore" : ExecTypeVarCount(191) = 3 : ExecTypeVarName(191, 1) = "SFType #" : ExecTypeVarName(191, 2) = "AI Role # (0-49)" : ExecTypeVarName(191, 3) = "New score"
        ExecCategory(191) = 18 : ExecDesc(191) = "Allows you to change AI role scores ingame so to influence AI production"

        ExecTypeNames(192) = "ExecReloadGraphic" : ExecTypeVarCount(192) = 2 : ExecTypeVarName(192, 1) = "Current filename" : ExecTypeVarName(192, 2) = "New filename"
        ExecCategory(192) = 17 : ExecDesc(192) = "expert use only. part or whole of filename (current filename) is looked for in all loaded graphics and replaced by new filename. use only the filename itself like 'background2.png' for the file to be replaced. use only filename like 'background2b.png' for the string that replaces it. "

        ' It takes no arguments and is meant to follow production that events have scripted.
        ExecTypeNames(193) = "ExecAIProductionResourceComplient" : ExecTypeVarCount(193) = 0 : ExecCategory(193) = 18 : ExecDesc(193) = "Will call the AI function that makes sure that production is research complient. If rulevar(875) is active this is called by AI after setting production. However if you script the production with events you might want to call this function add the end of that scripting in some scenarios or give the AI unlimited resources instead."

        ExecTypeNames(194) = "ExecChangeDipOffer" : ExecTypeVarCount(194) = 3 : ExecTypeVarName(194, 1) = "RegimeNr1" : ExecTypeVarName(194, 2) = "RegimeNr2" : ExecTypeVarName(194, 3) = "Diplomatic Offer # (0=none or 1=offer)"
        ExecCategory(194) = 1 : ExecDesc(194) = "Does not give message. You have to that manually. Sets the offer mode to either 0= cancel offer or 1=give offer"


        ' This newer label command always writes slot 1 and takes the text as its fourth argument,
        ' where command 60 took a slot number.
        ExecTypeNames(197) = "ExecSetLabel" : ExecTypeVarCount(197) = 4 : ExecTypeVarName(197, 1) = "X " : ExecTypeVarName(197, 2) = "Y" : ExecTypeVarName(197, 3) = "Type (0-10)" : ExecTypeVarName(197, 4) = "String"
        ExecCategory(197) = 4 : ExecDesc(197) = "Slot 1 is always used. Auto complete is used and name can stretch several hexes."

        ExecTypeNames(198) = "ExecClearAllLabels" : ExecTypeVarCount(198) = 0 : ExecCategory(198) = 4


        ExecTypeNames(199) = "ExecMutateRandomSFType" : ExecTypeVarCount(199) = 4 : ExecTypeVarName(199, 1) = "People (-1=all)" : ExecTypeVarName(199, 2) = "Random percentage" : ExecTypeVarName(199, 3) = "From Sftype#"
        ExecTypeVarName(199, 4) = "Too Sftype# (-1=remove)" : ExecCategory(199) = 2
        ExecDesc(199) = "The random percentage determines ammount of sftype to mutate. After completion sets # of changed individuals in tempvar[999]."


        ' The percentage is a chance per individual. 999 also removes empty HQ units.
        ExecTypeNames(200) = "ExecRemoveTroopsGlobal" : ExecTypeVarCount(200) = 4 : ExecTypeVarName(200, 1) = "SFType group (-1=all)" : ExecTypeVarName(200, 2) = "People (-1=all)" : ExecTypeVarName(200, 3) = "Reinforcement Type (-1=all)" : ExecTypeVarName(200, 4) = "Percentage to remove"
        ExecCategory(200) = 2
        ExecDesc(200) = "Remove percentage is not exact in this function... its the chance for each individual that it will be removed. If it is set to 999 empty HQ units will also be removed. If not only empty normal units will be removed."

        ExecTypeNames(201) = "ExecGiveReinforcement2" : ExecTypeVarCount(201) = 4 : ExecTypeVarName(201, 1) = "SFType#" : ExecTypeVarName(201, 2) = "People#" : ExecTypeVarName(201, 3) = "Experience" : ExecTypeVarName(201, 4) = "Multiplier" : ExecCategory(201) = 2
        ' The drop point is the coordinate set by SetCardXY (command 148), not an argument of this
        ' command, so SetCardXY has to run first within the same event.
        ExecDesc(201) = "Uses SetCardXY for coordinate to drop troops input."

        ExecTypeNames(202) = "ExecSetMoveMatrix" : ExecTypeVarCount(202) = 4 : ExecTypeVarName(202, 1) = "Source X" : ExecTypeVarName(202, 2) = "Source Y" : ExecTypeVarName(202, 3) = "AreaSlot #" : ExecTypeVarName(202, 4) = "MoveType #" : ExecCategory(202) = 6
        ' This is the same rule as ExecSetSupplyMatrix (command 145): clear the slot to 9999
        ' first, because a lower value is never replaced. The costs are worked out for the regime
        ' that owns the source hex. CheckMoveOriginX and CheckMoveOriginY (checks 193 and 194)
        ' read the origin hexes this leaves behind.
        ExecDesc(202) = "Sets movecost value on each hex for specified movetype. if not reachable will be set to 9999. It will not overwrite a lower value with a higher value. So make sure you set the areaslot matrix to 9999 before you call. this is done to allow multiple sources for making the matrix. The matrix is calculated for the regime that owns the hex."

        ' The fourth argument sets a NATO counter only when it is above 0. ExecSetHisVar2 (command
        ' 241) is the variant that takes a small graphic instead.
        ExecTypeNames(203) = "ExecSetHisVar (DEPRECIATED)" : ExecTypeVarCount(203) = 4 : ExecTypeVarName(203, 1) = "His.Unit ID#" : ExecTypeVarName(203, 2) = "Type #" : ExecTypeVarName(203, 3) = "Value"
        ExecTypeVarName(203, 4) = "Nato Counter (0= do not set)" : ExecCategory(203) = 13

        ExecTypeNames(204) = "ExecRemoveHisVar" : ExecTypeVarCount(204) = 2 : ExecTypeVarName(204, 1) = "His.Unit ID#" : ExecTypeVarName(204, 2) = "Type #" : ExecCategory(204) = 13

        ExecTypeNames(205) = "ExecCommanderAddDeckCard2" : ExecTypeVarCount(205) = 4 : ExecTypeVarName(205, 1) = "Unit# (or -1)" : ExecTypeVarName(205, 2) = "Historical Unit# (or -1)" : ExecTypeVarName(205, 3) = "DeckCard#"
        ExecTypeVarName(205, 4) = "Percentage Chance % (or -1,-2,-3,-4,-5,-6)" : ExecCategory(205) = 13
        ' Negative percentages select other actions instead of adding a card. -1 removes the card,
        ' -2 clears all deck cards, -3 clears deck and hand, -4 clears only the hand card, -5 sets
        ' its chance to 0% and -6 sets it to 100%. None of these six adds a card.
        ExecDesc(205) = "Either specify a normal unit# or a historical unit#. If instead of percentage you specify -1 your remove specified card if present, if you specifify -2 you remove all deck cards. if you specify -3 you'll remove all hand cards and all deck cards. If you specify -4 you'll only remove the hand card and not the deck card. If specify -5 you will not add any card but if the card is present set its chance to 0%. If -6 then you will also not add a card but if card is present set its chance to 100%."

        ' A percentage of -1 deletes the auto event. The fourth argument overrides the unit's
        ' historical ID.
        ExecTypeNames(206) = "ExecCommanderAddAutoEvent" : ExecTypeVarCount(206) = 4 : ExecTypeVarName(206, 1) = "Unit#" : ExecTypeVarName(206, 2) = "AutoEvent#" : ExecTypeVarName(206, 3) = "Percentage Chance % (-1=delete if present)" : ExecTypeVarName(206, 4) = "His.Unit ID overrule#" : ExecCategory(206) = 13
        ExecDesc(206) = ""

        ' Unlike ExecSetRecon (command 118), this spreads recon from the hex to its neighbours up
        ' to a range.
        ExecTypeNames(207) = "ExecSetReconUnit" : ExecTypeVarCount(207) = 4 : ExecTypeVarName(207, 1) = "X" : ExecTypeVarName(207, 2) = "Y" : ExecTypeVarName(207, 3) = "RegNr" : ExecTypeVarName(207, 4) = "Recon points"
        ExecCategory(207) = 1 : ExecDesc(207) = "Sets recon for this regime only on this hex and all its neighbours up to range. Uses the ammount of recon points the specified unit# has."

        ExecTypeNames(208) = "ExecCommanderPool" : ExecTypeVarCount(208) = 2 : ExecTypeVarName(208, 1) = "Historical unit ID#" : ExecTypeVarName(208, 2) = "In Pool? 1=yes, 0=no" : ExecTypeVarName(208, 3) = "new PP value (-1 = dont change)"
        ExecCategory(208) = 12

        ' Each of the three clears is switched on by 1.
        ExecTypeNames(209) = "ExecClearCommander" : ExecTypeVarCount(209) = 4 : ExecTypeVarName(209, 1) = "Historical Unit# (or -1)" : ExecTypeVarName(209, 2) = "Clear HandCards (1=yes)" : ExecTypeVarName(209, 3) = "Clear DeckCards (1=yes)" : ExecTypeVarName(209, 4) = "Clr Events,StaffSiz,Mormod,combatmod (1=yes)"
        ExecCategory(209) = 13 : ExecDesc(209) = "Allows you to clean all cards & events associated with a historical unit."

        ExecTypeNames(210) = "ExecChangeCommanderSkill2" : ExecTypeVarCount(210) = 4 : ExecTypeVarName(210, 1) = "Historical Unit#" : ExecTypeVarName(210, 2) = "CombatMod" : ExecTypeVarName(210, 3) = "MoraleMod" : ExecTypeVarName(210, 4) = "StaffPts"
        ExecCategory(210) = 13
        ExecDesc(210) = "Same as other function. But here the historical unit# instead of the unit# is targeted. And the setting is absolute not +/-."

        ExecTypeNames(211) = "ExecSwitchUnitModel" : ExecTypeVarCount(211) = 3 : ExecTypeVarName(211, 1) = "Unit#" : ExecTypeVarName(211, 2) = "To Model ID#" : ExecTypeVarName(211, 3) = "Change name as if new unit 0=no ,1=yes" : ExecCategory(211) = 8
        ExecDesc(211) = "This function will attempt to change the whole historical unit# of unit# to a new model and will implement the changes immediately. A new name will be also be given if specified so."

        ExecTypeNames(212) = "ExecClearStringList" : ExecTypeVarCount(212) = 1 : ExecTypeVarName(212, 1) = "Stringlist ID #" : ExecCategory(212) = 16
        ExecDesc(212) = "Delets all rows of this stringlist."


        ' A reset of 1 recomputes morale as the regime's base morale times the people's morale.
        ExecTypeNames(213) = "ExecSetPeopleMorale" : ExecTypeVarCount(213) = 4 : ExecTypeVarName(213, 1) = "People #" : ExecTypeVarName(213, 2) = "Under People Group#" : ExecTypeVarName(213, 3) = "New Morale" : ExecTypeVarName(213, 4) = "Reset all troops 0=no,1=yes"
        ExecCategory(213) = 1 : ExecDesc(213) = "Reset=1 sets all morale to regime base morale * people morale as if in start of scenario."

        ExecTypeNames(214) = "AI_SetTacticalScript" : ExecTypeVarCount(214) = 4 : ExecTypeVarName(214, 1) = "Historical Unit ID#" : ExecTypeVarName(214, 2) = "Hex Target X" : ExecTypeVarName(214, 3) = "Hex Target Y" : ExecTypeVarName(214, 4) = "Attack Towards (1-6) -1=no attack"
        ExecCategory(214) = 18

        ExecTypeNames(215) = "ExecActionCardText" : ExecTypeVarCount(215) = 3 : ExecTypeVarName(215, 1) = "Actioncard Nr" : ExecTypeVarName(215, 2) = "New Title" : ExecTypeVarName(215, 3) = "New Text on card" : ExecTypeString(215) = 0 : ExecCategory(215) = 5
        ExecDesc(215) = "The difference with ExecActionCardName is that you can here also set the text on the card + input can be done with tempstrings with this exec"

        ' The values are signed changes to land, navy and rail capacity. The description asks for
        ' a late-turn event, so that the turn's normal gain is applied first.
        ExecTypeNames(216) = "ExecSetUnitCapacityPoints" : ExecTypeVarCount(216) = 4 : ExecTypeVarName(216, 1) = "Unit#" : ExecTypeVarName(216, 2) = "LandCap Pts +/-" : ExecTypeVarName(216, 3) = "NavyCap Pts +/-" : ExecTypeVarName(216, 4) = "RailCap Pts +/-"
        ExecCategory(216) = 8 : ExecDesc(216) = "Allows you to remove or add capacity points to a unit. Use in late turn so the unit Cap point gain has already been processed before use of this exec."


        ' This uses the same per-individual chance as command 200, limited to units directly under
        ' the named HQ.
        ExecTypeNames(217) = "ExecRemoveTroopsUnderHistorical" : ExecTypeVarCount(217) = 4 : ExecTypeVarName(217, 1) = "SFType group (-1=all)" : ExecTypeVarName(217, 2) = "Historical Unit" : ExecTypeVarName(217, 3) = "Reinforcement Type (-1=all)" : ExecTypeVarName(217, 4) = "Percentage to remove"
        ExecCategory(217) = 2
        ExecDesc(217) = "Remove percentage is not exact in this function... its the chance for each individual that it will be removed. Compared to its namesake exec this one only affects units under command of the historical unit (HQ!) specified. Only units directly under the historical unit are affected and HQs are always excluded. (if you want to set the HQs you'll have to do it manually)"


        ExecTypeNames(218) = "ExecSetHistoricalUnitOwner *DEPRECIATED*" : ExecTypeVarCount(218) = 2 : ExecTypeVarName(218, 1) = "Old owner #" : ExecTypeVarName(218, 2) = "New owner #" : ExecCategory(218) = 2
        ' The entry keeps its slot and arguments, so existing scripts still load. The description
        ' states that calling it has no effect.
        ExecDesc(218) = "Function no longer does anything."

        ExecTypeNames(219) = "ExecSetPbemPlayer" : ExecTypeVarCount(219) = 2 : ExecTypeVarName(219, 1) = "Regime #" : ExecTypeVarName(219, 2) = "PBEM++ Player number #" : ExecCategory(219) = 1
        ExecDesc(219) = "Expert use only!. You can switch PBEM++ player here. only set to 1=player 1(challenger) or 2=player 2(opponent)."

        ExecTypeNames(220) = "ExecSetDrawGame" : ExecTypeVarCount(220) = 0 : ExecCategory(220) = 1
        ExecDesc(220) = "When this is set the game will be considered game over by the PBEM++ server and a draw game at it. Same for non PBEM++ games by the way. "

        ' The second argument is the share of supply kept, so 25 removes three quarters. The third
        ' sets consumption, with 100 as normal.
        ExecTypeNames(221) = "ExecRemoveSupplyUnderHistorical" : ExecTypeVarCount(221) = 3 : ExecTypeVarName(221, 1) = "Historical Unit" : ExecTypeVarName(221, 2) = "Percentage of supply to leave" : ExecTypeVarName(221, 3) = "New Supply Consumption % (normal is 100%)" : ExecCategory(221) = 2
        ExecDesc(221) = "this one only affects units under command of the historical unit (HQ!) specified. Only units directly under the historical unit are affected and HQs are always excluded. (if you want to set the HQs you'll have to do it manually)"

        ExecTypeNames(222) = "ExecSetInterceptRdnStop" : ExecTypeVarCount(222) = 2 : ExecTypeVarName(222, 1) = "For Regime (-1=all)" : ExecTypeVarName(222, 2) = "Percentage for intercept" : ExecCategory(222) = 2
        ' For example, 75 means interception only happens at 75% readiness or above. Units without
        ' air units are not affected.
        ExecDesc(222) = "Only affects units with air units in them. percentage example: 75 means only at 75% rdn."

        ' -1 means unlimited and 0 means none.
        ExecTypeNames(223) = "ExecSetHistoricalUnitMaxRecruit" : ExecTypeVarCount(223) = 2 : ExecTypeVarName(223, 1) = "ID#" : ExecTypeVarName(223, 2) = "MaxRecruit#(-1=unl,0=none)" : ExecCategory(223) = 2
        ExecDesc(223) = "A function that allows you to change the max recruit"

        ExecTypeNames(224) = "ExecSetHistoricalUnitType" : ExecTypeVarCount(224) = 2 : ExecTypeVarName(224, 1) = "ID#" : ExecTypeVarName(224, 2) = "Type#(5=corps,6=a,7=ag,8=high)" : ExecCategory(224) = 2
        ExecDesc(224) = "A function that allows you to change the type. this is usefull to make 1st panzer army immobile and the sov front too. "

        ' Each argument is added to the current date, so 0, 1, 0 advances the date by one month.
        ExecTypeNames(225) = "ExecChangeDateAdd" : ExecTypeVarCount(225) = 3 : ExecTypeVarName(225, 1) = "add x Day" : ExecTypeVarName(225, 2) = "add x Month" : ExecTypeVarName(225, 3) = "add x Year" : ExecCategory(225) = 10

        ' -1 applies this to every regime, and any other value names one regime.
        ExecTypeNames(226) = "ExecSetAllUnitReady" : ExecTypeVarCount(226) = 1 : ExecTypeVarName(226, 1) = "regime. -1=all" : ExecCategory(226) = 10
        ExecDesc(226) = "Sets all units with max supply, ap and readiness."

        ' Commands 227 and 229 both look up IDs in column 0 and write 0 into column 1.
        ExecTypeNames(227) = "ExecRemoveActiveOfficersFromStringlist" : ExecTypeVarCount(227) = 2 : ExecTypeVarName(227, 1) = "regime#" : ExecTypeVarName(227, 2) = "stringlist ID" : ExecCategory(227) = 12
        ExecDesc(227) = "Looks up the officer historical ID in column 0 and sets availability to 0 in column 1. Active officers are officers that are in the pool or on the map in a unit."

        ExecTypeNames(228) = "ExecMutateRandomSFTypeUnderHis" : ExecTypeVarCount(228) = 4 : ExecTypeVarName(228, 1) = "HistoricalID" : ExecTypeVarName(228, 2) = "Random percentage" : ExecTypeVarName(228, 3) = "From Sftype#"
        ExecTypeVarName(228, 4) = "Too Sftype# (-1=remove)" : ExecCategory(228) = 2
        ExecDesc(228) = "The random percentage determines ammount of sftype to mutate. After completion sets # of changed individuals in tempvar[999]. "

        ExecTypeNames(229) = "ExecRemovePeopleOfficersFromStringlist" : ExecTypeVarCount(229) = 2 : ExecTypeVarName(229, 1) = "people#" : ExecTypeVarName(229, 2) = "stringlist ID" : ExecCategory(229) = 12
        ExecDesc(229) = "Looks up the officer historical ID in column 0 and sets availability to 0 in column 1 if  the officer has specified people#."


        ' A VarType of -1 ignores the last two arguments.
        ExecTypeNames(230) = "ExecRemoveFromOfficerPool" : ExecTypeVarCount(230) = 4 : ExecTypeVarName(230, 1) = "regime# (-1=all)" : ExecTypeVarName(230, 2) = "people# (-1=all)" : ExecTypeVarName(230, 3) = "VarType (-1=ignore condition)" : ExecTypeVarName(230, 4) = "=VarQty" : ExecCategory(230) = 12
        ExecDesc(230) = "Removes any officers from the officerpool of specified regime who has the specified characeristics. You can deted vartype = varqty to tailormake catch a specific officer."

        ' Values that would overfill the stockpiles are capped, so 999 fills them and 0 empties
        ' them.
        ExecTypeNames(231) = "ExecModifyStockpiles" : ExecTypeVarCount(231) = 2 : ExecTypeVarName(231, 1) = "Under Historical Unit#" : ExecTypeVarName(231, 2) = "Modifier (100=same, 50=half, 200=double) #" : ExecDesc(231) = "The function will cap at maximum stockpiles. So you can specify 999 or more modifier to give unit max. and 0 to set stockpile to nothing." : ExecCategory(231) = 9

        ' 0 means no ferry efficiency and 100 means full.
        ExecTypeNames(232) = "ExecSetRegimeFerryEff" : ExecTypeVarCount(232) = 2 : ExecTypeVarName(232, 1) = "Regime nr" : ExecTypeVarName(232, 2) = "Ferry eff (0=none, 100=full)" : ExecCategory(232) = 1

        ExecTypeNames(233) = "CallFunctionByLibrary" : ExecTypeVarCount(233) = 2 : ExecTypeVarName(233, 1) = "Name of library" : ExecTypeVarName(233, 2) = "Name of function to call" : ExecTypeString(233) = 0
        ExecCategory(233) = 20 : ExecDesc(233) = "Same as CallFunction, but only looks in specific library. This is to avoid double name issues."

        ' Mode 1 changes the offensive scores and mode 2 the defensive one. The value is
        ' multiplied in and divided by 100, so 150 raises the score by half.
        ExecTypeNames(234) = "ExecModifyAttackScore2" : ExecTypeVarCount(234) = 4 : ExecTypeVarName(234, 1) = "SFType # (-1=all)" : ExecTypeVarName(234, 2) = "1=offensive, 2=defensive" : ExecTypeVarName(234, 3) = "Versus SFTypeGroup # (-1=all)" : ExecTypeVarName(234, 4) = "New value to be multiplicated with current value and divided by 100"
        ExecDesc(234) = "1=Modifies AttackArt,AttackPower 2=modifies: AttackPowerDef." : ExecCategory(234) = 9

        ' Hitpoints follow the same rule of multiplying and then dividing by 100.
        ExecTypeNames(235) = "ExecModifyHitpoints2" : ExecTypeVarCount(235) = 3 : ExecTypeVarName(235, 1) = "SFType # (-1=all)" : ExecTypeVarName(235, 2) = "Versus SFTypeGroup # (-1=all)" : ExecTypeVarName(235, 3) = "New value to be multiplicated with current value and divided by 100"
        ExecDesc(235) = "" : ExecCategory(235) = 9

        ExecTypeNames(236) = "ExecModifyAttackScore3" : ExecTypeVarCount(236) = 4 : ExecTypeVarName(236, 1) = "SFType # (-1=all)" : ExecTypeVarName(236, 2) = "1=art attack score" : ExecTypeVarName(236, 3) = "Versus SFTypeGroup # (-1=all)" : ExecTypeVarName(236, 4) = "New value to be multiplicated with current value and divided by 100"
        ExecDesc(236) = "1=Modifies AttackArt" : ExecCategory(236) = 9

        ExecTypeNames(237) = "ExecSetGlobalLibVar" : ExecTypeVarCount(237) = 3 : ExecTypeVarName(237, 1) = "Name of library" : ExecTypeVarName(237, 2) = "Name of libvar" : ExecTypeVarName(237, 3) = "New value"
        ExecCategory(237) = 20 : ExecDesc(237) = "Allows you to set a global text value-type libvar. This basically gives you unlimited alternative to gameslots that are excellent for modular design." : ExecTypeString(237) = 0

        ExecTypeNames(238) = "ExecSetHexLibVar" : ExecTypeVarCount(238) = 3 : ExecTypeVarName(238, 1) = "Name of library" : ExecTypeVarName(238, 2) = "Name of libvar" : ExecTypeVarName(238, 3) = "New value"
        ' The hex comes from the coordinate set by the card-coordinate command on the preceding
        ' line, which is why this command takes no X or Y of its own. Only numeric values can be
        ' stored on hexes, and CheckLibVarHex (check 180) returns 0 for a hex where nothing was
        ' set.
        ExecCategory(238) = 20 : ExecDesc(238) = "Uses ExecSetCardXY in the line before this call for specifiying the hex this operation is done on. You can only set numeric values to the map. This gives you basically unlimited data slots on map hexes." : ExecTypeString(238) = 0

        ExecTypeNames(239) = "ExecDynamicMessage" : ExecTypeVarCount(239) = 4 : ExecTypeVarName(239, 1) = "Regime1" : ExecTypeVarName(239, 2) = "Regime2" : ExecTypeVarName(239, 3) = "Message String" : ExecTypeVarName(239, 4) = "EventPicture (-1=none)" : ExecCategory(239) = 3
        ExecDesc(239) = "This is the  new DynamicMessage. It allows advanced scripting and utilises system graphics 3 background parts. if reg1=-1 and reg2=-1 then message is send to all regimes. (inside note: Dynamic Message sets a message to Style=3 to notify the engine it uses dynamic message mode and advanced scripting) "

        ' The first argument is read as a string, not a number, and an empty string means no name.
        ' The name and group apply only to the next message.
        ExecTypeNames(240) = "ExecSetMessageNameAndGroup" : ExecTypeVarCount(240) = 4 : ExecTypeVarName(240, 1) = "Name (string not value) Set empty string for no-name! " : ExecTypeVarName(240, 2) = "Group (0=none)" : ExecTypeVarName(240, 3) = "HideFromTab (1=yes,0=no)"
        ExecTypeVarName(240, 4) = "HideFromStart (1=yes,0=no)" : ExecCategory(240) = 3
        ExecDesc(240) = "Will be applied to the next ExecMessage2 or ExecDynamicMessage. "

        ExecTypeNames(241) = "ExecSetHisVar2" : ExecTypeVarCount(241) = 4 : ExecTypeVarName(241, 1) = "His.Unit ID#" : ExecTypeVarName(241, 2) = "Type #" : ExecTypeVarName(241, 3) = "Value" : ExecTypeVarName(241, 4) = "SmallGfx (-1= no smallgfx)" : ExecCategory(241) = 13
        ExecDesc(241) = "If a smallGfx is specified the value and the smallgfx will be displayed for officers."

        ExecTypeNames(242) = "ExecSetHistoricalLibVar" : ExecTypeVarCount(242) = 4 : ExecTypeVarName(242, 1) = "Name of library" : ExecTypeVarName(242, 2) = "Slot# of historical unit" : ExecTypeVarName(242, 3) = "Name of libvar" : ExecTypeVarName(242, 4) = "New value"
        ' The second argument is a slot in the historical-unit array, not an ID.
        ' CheckGetHistoricalUnitSlot (check 196) converts an ID to that slot and returns -1 when
        ' the ID is unknown, which is not a valid slot here.
        ExecCategory(242) = 20 : ExecDesc(242) = "Set a historical unit LibVar. Keep in mind its NOT! the ID asked but the slot number in the array of historical units. You can use this to change the LibVar of a historical unit or historical model.  Since both use historical units data structure behind the scenes." : ExecTypeString(242) = 0

        ExecTypeNames(243) = "ExecUnitOnTop" : ExecTypeVarCount(243) = 1 : ExecTypeVarName(243, 1) = "Unit nr#" : ExecCategory(243) = 8
        ExecDesc(243) = "Makes sure this unit nr is on top of the stack in its hex."
        ExecTypeNames(244) = "ExecSetGroupName" : ExecTypeVarCount(244) = 2 : ExecTypeVarName(244, 1) = "GroupName #" : ExecTypeVarName(244, 2) = "New Value" : ExecCategory(244) = 6

        ' The value is added to the end of the tempstring's existing text.
        ExecTypeNames(245) = "ExecAppendTempString" : ExecTypeVarCount(245) = 2 : ExecTypeVarName(245, 1) = "Tempstring #" : ExecTypeVarName(245, 2) = "Value to be appended" : ExecCategory(245) = 6

        ExecTypeNames(246) = "ExecSetUnitStandingOrders" : ExecTypeVarCount(246) = 4 : ExecTypeVarName(246, 1) = "Unit#" : ExecTypeVarName(246, 2) = "Retreat%" : ExecTypeVarName(246, 3) = "Supply%" : ExecTypeVarName(246, 4) = "Replacement%" : ExecCategory(246) = 8
        ' -1 leaves a setting unchanged, so only 0-100 or -1 are meaningful here. Retreat 100
        ' fights to the end, while 0 retreats at once.
        ExecDesc(246) = "Give unit slot number and percentages. Allows you to set a number of standing order % to a unit. If you specify -1 then the setting is not changed. Only 0-100 values are thus accepted. Retreat100% = fight till last Retreat0%=immediate retreat."

        ' -1 for type or sprite widens the clear to all of them.
        ExecTypeNames(247) = "ExecClearSpecialTypesOnMap" : ExecTypeVarCount(247) = 2 : ExecTypeVarName(247, 1) = "Which special type # (-1=all)" : ExecTypeVarName(247, 2) = "Which sprite # (-1=all)" : ExecCategory(247) = 4
        ExecDesc(247) = "Remember that special types are just landscape types under another name."

        ' Setting the name to an empty string disables the tab, and a tab number of 0 falls back
        ' to tab 1. The event it names has to produce exactly one message.
        ExecTypeNames(248) = "ExecSetExtraTab" : ExecTypeVarCount(248) = 3 : ExecTypeVarName(248, 1) = "Name of tab" : ExecTypeVarName(248, 2) = "Event slot# generating message to be used" : ExecTypeVarName(248, 3) = "tab# (1,2 or 3)" : ExecDesc(248) = "Remember that setting the name to nothing '' disables the extra tab. Also remember that the event called is supposed to generate 1 message only: no more, no less. The message contents should fit in a 1000x200 pixel area. Not setting the third parameter or to 0 results in tab#=1." : ExecCategory(248) = 10

        ' Mode 0 gives no button, 1 gives a button, and 2 gives a button and hides the card. A
        ' small graphic slot is required for the button.
        ExecTypeNames(249) = "ExecSetCardQuickButton" : ExecTypeVarCount(249) = 3 : ExecTypeVarName(249, 1) = "Card Slot#" : ExecTypeVarName(249, 2) = "Quick Mode (0=no,1=yes,2=yes+hide)" : ExecTypeVarName(249, 3) = "Small graphic on order button"
        ExecDesc(249) = "If mode>=1 then an order button will be generated if the player/ selected hex/ selected unit confirms to the (pre-event) conditions of playing a card in general/ on hex/ on unit. And enough PP must be available. You must specifiy a small graphic slot # as well for the order button." : ExecCategory(249) = 5

        ExecTypeNames(250) = "ExecSetSmallLabel" : ExecTypeVarCount(250) = 3 : ExecTypeVarName(250, 1) = "X " : ExecTypeVarName(250, 2) = "Y" : ExecTypeVarName(250, 3) = "Text"
        ' An empty string resets the label. In 64x48 hex mode only 9 letters are shown, but longer
        ' text is still stored.
        ExecCategory(250) = 4 : ExecDesc(250) = "Set to empty string to reset a label to nothing. Max 9 letters will be displayed in 64x48 hex mode. but label texts can be bigger, they will just not be fully shown."

        ExecTypeNames(251) = "ExecSetHistoricalUnitName" : ExecTypeVarCount(251) = 3 : ExecTypeVarName(251, 1) = "Historical Unit ID" : ExecTypeVarName(251, 2) = "New name" : ExecTypeVarName(251, 3) = "New short name"
        ExecCategory(251) = 13

        ' Unlike command 92, the path here is given relative to the executable rather than the
        ' sound directory.
        ExecTypeNames(252) = "ExecPlayEventBackgroundWav2" : ExecTypeVarCount(252) = 1 : ExecTypeVarName(252, 1) = "Full file path relative to the game executable" : ExecCategory(252) = 3
        ExecDesc(252) = "Loads the sound file. "


        ExecTypeNames(253) = "ExecActionCardCategory" : ExecTypeVarCount(253) = 2 : ExecTypeVarName(253, 1) = "Actioncard Nr" : ExecTypeVarName(253, 2) = "New category number" : ExecTypeString(253) = 0
        ' Changes only the category number, not the card slot, so events that refer to the card by
        ' slot still find it.
        ExecCategory(253) = 5 : ExecDesc(253) = "For changing the category numner of the card"

        ExecTypeNames(254) = "ExecDeleteActionCard" : ExecTypeVarCount(254) = 1 : ExecTypeVarName(254, 1) = "Card Nr" : ExecCategory(254) = 5
        ' Deleting a card changes the slot numbers of later cards, so events that name cards by
        ' slot may then point to different cards. ExecRemoveActionCard (command 44) only takes the
        ' card out of a regime's hand and leaves the numbering intact.
        ExecDesc(254) = "*USE WITH CAUTION* This exec actually really deletes the card. Use ExecRemoveActionCard to keep the card but remove it from a regime hand. Deleting cards will change numbers it might cause events to break. *EXPERT USE ONLY*"
        ExecTypeCount = 254

        ExecTypeNames(255) = "ExecSetActionCardEventPicture" : ExecTypeVarCount(255) = 2 : ExecTypeVarName(255, 1) = "Card Nr" : ExecTypeVarName(255, 2) = "Event Picture Nr" : ExecCategory(255) = 5
        ExecDesc(255) = "A simple replace picture of the card. "

        ' 0 means never, and each point adds one percent of chance.
        ExecTypeNames(256) = "ExecChanceOnDeathIfMakesHit" : ExecTypeVarCount(256) = 2 : ExecTypeVarName(256, 1) = "SFType#" : ExecTypeVarName(256, 2) = "Percentage%" : ExecTypeString(256) = 0
        ExecCategory(256) = 9 : ExecDesc(256) = "0% is will never die due to making a hit on enemy. 1=1% chance, etc... "

        ExecTypeNames(257) = "ExecWritePDF" : ExecTypeVarCount(257) = 3 : ExecTypeVarName(257, 1) = "String" : ExecTypeVarName(257, 2) = "Filename" : ExecTypeVarName(257, 3) = "Title" : ExecCategory(257) = 3
        ' 595 x 842 points is the A4 page size at 72 points per inch. Page breaks are left to the
        ' script, which has to measure text height itself and split the content before writing.
        ExecDesc(257) = "The String should be coded like a dynamic message. Pagebreaks are not automatic. You need to use CheckDynamicTextHeight() to predict sizes. Pages are 595 x 842 points. Filename should be without file extension. for example 'doc' or 'oobfile'. Title is displayed as a watermarkish thing on each page on top and pagenumber in the bottom. "

        ' An AP modifier of 100 gives normal range, 50 half and 200 double. The description ties
        ' movement type and range to rule vars 99 and 3.
        ExecTypeNames(258) = "ExecGiveSupplyImmediateDisperse" : ExecTypeVarCount(258) = 4 : ExecTypeVarName(258, 1) = "X " : ExecTypeVarName(258, 2) = "Y" : ExecTypeVarName(258, 3) = "Supply Points to be shared by all units" : ExecTypeVarName(258, 4) = "AP modifier %. 100=normal. 50=only half range. 200=double range."
        ExecDesc(258) = "This exec acts basically like an airdrop from ATG would work. All units in range, modified for distance immediately receive supplies. Stats are updated. It uses rulevar 99 for movement type. ap range is rulevar 3. penalties used from rulevar 51,52,53. You should call this in a late turn event." : ExecCategory(258) = 4

        ExecTypeNames(259) = "ExecChangeRoadTypeMoveCost" : ExecTypeVarCount(259) = 3 : ExecTypeVarName(259, 1) = "RoadType #" : ExecTypeVarName(259, 2) = "MovementType #" : ExecTypeVarName(259, 3) = "AP Cost"
        ExecDesc(259) = "" : ExecCategory(259) = 11

        ' Output goes to the same metadata directory that CheckImportStringList (check 210) reads
        ' from, and any existing file of that name is overwritten in full. The extension has to be
        ' part of the filename, because neither side adds one.
        ExecTypeNames(260) = "ExecExportStringlist" : ExecTypeVarCount(260) = 2 : ExecTypeVarName(260, 1) = "StringListID#" : ExecTypeVarName(260, 2) = "Filename" : ExecCategory(260) = 16 : ExecDesc(260) = "Will save the stringlist data inside specified filename. File contents will be completely overwritten. Please supply a file extenstion like .txt in the name. Will be saved in the 'metadata' directory. "

        ' All four arguments are free data passed on as given.
        ExecTypeNames(261) = "ExecMetrics" : ExecTypeVarCount(261) = 4 : ExecTypeVarName(261, 1) = "Custom string/numeric data 1" : ExecTypeVarName(261, 2) = "Custom string/numeric data 2" : ExecTypeVarName(261, 3) = "Custom string/numeric data 3" : ExecTypeVarName(261, 4) = "Custom string/numeric data 4"
        ExecCategory(261) = 16 : ExecDesc(261) = "Will use the URL in 2nd string of the metrics.txt to pass on this data."

        ExecTypeNames(262) = "ExecKey" : ExecTypeVarCount(262) = 3 : ExecTypeVarName(262, 1) = "StringListID#" : ExecTypeVarName(262, 2) = "Key Name" : ExecTypeVarName(262, 3) = "New Value" : ExecCategory(262) = 16 : ExecDesc(262) = "Presumes a stringlist with in column 0 the key names and in column 1 the text values. "

        ' The value is appended as text, so adding 5 to '10' gives '105'. ExecKeyAddNumeric
        ' (command 265) is labelled as adding a value instead.
        ExecTypeNames(263) = "ExecKeyAdd" : ExecTypeVarCount(263) = 3 : ExecTypeVarName(263, 1) = "StringListID#" : ExecTypeVarName(263, 2) = "Key Name" : ExecTypeVarName(263, 3) = "Value to be appended at end of string" : ExecCategory(263) = 16
        ExecDesc(263) = "Presumes a stringlist with in column 0 the key names and in column 1 the text values. Data is treated as STRINGS!! "

        ' Event execution halts until OK is pressed, so a popup inside a loop stops the loop once
        ' per pass.
        ExecTypeNames(283) = "ExecPopup" : ExecTypeVarCount(283) = 1 : ExecTypeVarName(283, 1) = "Message" : ExecCategory(283) = 10
        ExecDesc(283) = "Causes a Windows Popup that halts all further event execution untill OK is pressed. Ideal for debugging.  "

        ExecTypeNames(286) = "ExecSetStringPart" : ExecTypeVarCount(286) = 3 : ExecTypeVarName(286, 1) = "Tempstring #" : ExecTypeVarName(286, 2) = "Part #" : ExecTypeVarName(286, 3) = "String/Value" : ExecCategory(286) = 16
        ExecDesc(286) = "Sets specified part to the string/value specified."

        ExecTypeNames(287) = "ExecStringPartAdd" : ExecTypeVarCount(287) = 2 : ExecTypeVarName(287, 1) = "Tempstring #" : ExecTypeVarName(287, 2) = "String/Value" : ExecCategory(287) = 16
        ExecDesc(287) = "Adds a new subpart with string/value specified at the end of the tempstring#."


        ' This command works with the same pair of stringlists as CheckLogicString (check 247):
        ' one for flags and one for flag instructions. Both are in the Random Related group.
        ExecTypeNames(343) = "ExecSetLogic" : ExecTypeVarCount(343) = 3 : ExecCategory(343) = 22 : ExecTypeVarName(343, 1) = "Flag Stringlist ID" : ExecTypeVarName(343, 2) = "Flag Instructions Stringlist ID" : ExecTypeVarName(343, 3) = "Logic String"
        ExecDesc(343) = "This is a hardcoded random generation function. Please ask for documentation how to use if necc."

        ' The meaning of the four data arguments depends on Data1. The description lists only the
        ' Data1 = 1 case, with Data3 selecting mode 1 or 2.
        ExecTypeNames(350) = "ExecHardcodedDC" : ExecTypeVarCount(350) = 4 : ExecCategory(350) = 10 : ExecTypeVarName(350, 1) = "Data1" : ExecTypeVarName(350, 2) = "Data2" : ExecTypeVarName(350, 3) = "Data3" : ExecTypeVarName(350, 4) = "Data4"
        ExecDesc(350) = "This is a hardcoded function. It is not meant for general use. And should be used by TK only. (For TK Weather Library => Data1=1,Data2=Lib Name,Data3=Mode(1=editor,2=new round))"

        ' This sets the small graphic slot of a historical unit by its ID.
        ExecTypeNames(279) = "ExecSetHistoricalSmallGfx" : ExecTypeVarCount(279) = 2 : ExecTypeVarName(279, 1) = "Historical Unit ID" : ExecTypeVarName(279, 2) = "New Small Gfx slot#" : ExecCategory(279) = 13
        ' The colour values are signed offsets, such as -50 or +100, applied to the regime or
        ' people colour.
        ExecTypeNames(291) = "ExecSetHistoricalColor" : ExecTypeVarCount(291) = 4 : ExecTypeVarName(291, 1) = "Historical Unit ID" : ExecTypeVarName(291, 2) = "Red modifier" : ExecTypeVarName(291, 3) = "Green modifier" : ExecTypeVarName(291, 4) = "Blue modifier"
        ExecCategory(291) = 13 : ExecDesc(291) = "Remember you cannot set the color using Historical unit colors, only the modifier to the regime or people color of the counter. For example -50 or +100. "

        ExecTypeNames(298) = "ExecCopyStringlist" : ExecTypeVarCount(298) = 4 : ExecTypeVarName(298, 1) = "From ID" : ExecTypeVarName(298, 2) = "Too ID" : ExecTypeVarName(298, 3) = "Number of columns"
        ' Mode 1 clears the target first and mode 2 appends to it. A very high column count such
        ' as 99 copies every column.
        ExecTypeVarName(298, 4) = "Mode 1=clear&copy, 2=add. columns can be set to 99 or something very high to include all" : ExecCategory(298) = 16

        ExecTypeNames(306) = "ExecChangeLocationHQ" : ExecTypeVarCount(306) = 2 : ExecTypeVarName(306, 1) = "Location Slot#" : ExecTypeVarName(306, 2) = "HQ Unit Slot#" : ExecCategory(306) = 4

        ExecTypeNames(307) = "ExecSetHistoricalRegime" : ExecTypeVarCount(307) = 2 : ExecTypeVarName(307, 1) = "Historical Unit ID" : ExecTypeVarName(307, 2) = "Regime slot#" : ExecCategory(307) = 13
        ExecDesc(307) = "Sets the historical to the correct regime."


        ExecTypeNames(310) = "ExecDoubleKey" : ExecTypeVarCount(310) = 4 : ExecTypeVarName(310, 1) = "StringListID#" : ExecTypeVarName(310, 2) = "Col0 value" : ExecTypeVarName(310, 3) = "Key Name" : ExecTypeVarName(310, 4) = "New Value" : ExecCategory(310) = 16
        ExecDesc(310) = "Presumes a stringlist with in column 1 the key names and in column 2 the text values. "

        ExecTypeNames(311) = "ExecDoubleKeyAppend" : ExecTypeVarCount(311) = 4 : ExecTypeVarName(311, 1) = "StringListID#" : ExecTypeVarName(311, 2) = "Col0 value" : ExecTypeVarName(311, 3) = "Key Name" : ExecTypeVarName(311, 4) = "Value to append" : ExecCategory(311) = 16
        ExecDesc(311) = "Presumes a stringlist with in column 1 the key names and in column 2 the text values. "

        ExecTypeNames(336) = "ExecSFTypeFavorite" : ExecTypeVarCount(336) = 4 : ExecTypeVarName(336, 1) = "SFType" : ExecTypeVarName(336, 2) = "Targetgroup# (-1=all)" : ExecTypeVarName(336, 3) = "Favorite score for regular attack" : ExecTypeVarName(336, 4) = "Favorite score for art attack"
        ExecTypeString(336) = 0 : ExecCategory(336) = 9

        ExecTypeNames(337) = "ExecSFTypeArtPower" : ExecTypeVarCount(337) = 3 : ExecTypeVarName(337, 1) = "SFType" : ExecTypeVarName(337, 2) = "Targetgroup# (-1=all)" : ExecTypeVarName(337, 3) = "Art Power"
        ExecTypeString(337) = 0 : ExecCategory(337) = 9

        ExecTypeNames(338) = "ExecSFTypeStat" : ExecTypeVarCount(338) = 3 : ExecTypeVarName(338, 1) = "SFType" : ExecTypeVarName(338, 2) = "Stat Number" : ExecTypeVarName(338, 3) = "New Value"
        ExecTypeString(338) = 0 : ExecCategory(338) = 9
        ' This is the same 1-25 stat numbering as the description of ChecSFTypeStat (check 253).
        ' Keep the two lists identical so that a value written here can be read back there under
        ' the same number.
        ExecDesc(338) = "Stat Numbers: 1=weight, 2=carrycap, 3=canDoParadrop(0/1), 4=EP, 5=BlowBridgPts, 6=BasicSupNeed, 7=SupCarry, 8=ReconPts, 9=HidePts, 10=AntiSupplyPts, 11=AntiSupplyRange, 12=AnitSupplySea, 13=InitiativeAtt, 14=InitiativeDef, 15=Attacks, 16=StackPts, 17=RearArea(0/1), 18=ArtRange, 19=Fav.Target tries, 20=AA-range, 21=HitKill%, 22=HitRetreat%, 23=ArtilleryModSfTypeNr, 24=maxAttacked, 25=moveRedux"

        ' As with ChecSFTypeLandscapeMod (check 254), 100 means no change. Off and Def are set
        ' together, so the one not meant to change has to be passed at its current value.
        ExecTypeNames(339) = "ExecSFTypeLandscapeCombatMod" : ExecTypeVarCount(339) = 4 : ExecTypeVarName(339, 1) = "SFType#" : ExecTypeVarName(339, 2) = "LandscapeType# (-1=all)" : ExecTypeVarName(339, 3) = "Off Mod in percentage points. 100=noMod, 50=half, 200=double"
        ExecTypeVarName(339, 4) = "Def Mod in percentage points. 100=noMod, 50=half, 200=double" : ExecTypeString(339) = 0 : ExecCategory(339) = 9

        ' Name and model name are applied only when longer than one character, so passing '' or a
        ' single character leaves that field unchanged.
        ExecTypeNames(340) = "ExecSFTypeSetName" : ExecTypeVarCount(340) = 3 : ExecTypeVarName(340, 1) = "SFType#" : ExecTypeVarName(340, 2) = "Name (if length>1) " : ExecTypeVarName(340, 3) = "ModelName (if length>1)" : ExecTypeString(340) = 0
        ExecCategory(340) = 9 : ExecDesc(340) = "Warning: Highly experimental if used together with model creation. Name changes the name of the current SFType. ModelName changes the name of upgrades or improvements from this sfType. The hardcoded algorithms should still remember the version and mark numbers no matter if you change the modelName."

        ExecTypeNames(341) = "ExecSFTypeReinforcementType" : ExecTypeVarCount(341) = 2 : ExecTypeVarName(341, 1) = "SFType" : ExecTypeVarName(341, 2) = "ReinforcementType" : ExecTypeString(341) = 0 : ExecCategory(341) = 9


        ' Mode 0 or 1 applies the value as a percentage, while mode 2 sets it as the new absolute
        ' value. Stat numbers 1-4 are listed in the description.
        ExecTypeNames(351) = "ExecLocStats" : ExecTypeVarCount(351) = 4 : ExecTypeVarName(351, 1) = "Loc#" : ExecTypeVarName(351, 2) = "Stat #" : ExecTypeVarName(351, 3) = "Mode 0/1=%, 2=absolute new value" : ExecTypeVarName(351, 4) = "Value" : ExecCategory(351) = 4
        ExecDesc(351) = "Stats: 1=supply points, 2=fuel points, 3=mode var, 4=fixed var"

        ' Stat numbers are 1 readiness, 2 entrenchment, 3 morale and 4 experience.
        ExecTypeNames(353) = "ExecChangeUnitStats" : ExecTypeVarCount(353) = 3 : ExecTypeVarName(353, 1) = "Unit #" : ExecTypeVarName(353, 2) = "Stat #" : ExecTypeVarName(353, 3) = "Value" : ExecCategory(353) = 4
        ExecDesc(353) = "Stat # 1=Readiness, 2=Entrenchment, 3=Morale, 4=Experience"

        ' This is meant only for supply base and source location types, and pairs with checks 257
        ' and 258. ExecChangeLocationType (command 29) covers every other location type and uses
        ' the same arguments.
        ExecTypeNames(354) = "ExecChangeLocationType2" : ExecTypeVarCount(354) = 4 : ExecTypeVarName(354, 1) = "X" : ExecTypeVarName(354, 2) = "Y" : ExecTypeVarName(354, 3) = "Loctype (-1=remove any location)" : ExecTypeVarName(354, 4) = "People #" : ExecTypeString(354) = 2
        ExecDesc(354) = "Only use this for Supply Base/Source location types." : ExecCategory(354) = 4

        ExecTypeNames(355) = "ExecGiveFuel" : ExecTypeVarCount(355) = 4 : ExecTypeVarName(355, 1) = "X " : ExecTypeVarName(355, 2) = "Y" : ExecTypeVarName(355, 3) = "Fuel Points on x,y" : ExecTypeVarName(355, 4) = "Overrule recipient regime with regime #"
        ' Fuel follows the same +1 recipient shift as ExecGiveSupply (command 30): 0 means no
        ' overrule, and 1 sends the fuel to regime 0.
        ExecCategory(355) = 4 : ExecDesc(355) = "Only works for Supply Sources active (471). Overule recipient is inactive if put to 0. If no overrule the supplies are given to closest unit owned by regime that owns hex. But >0 is overrule 1=reg 0, 2=reg1 !!!! This +1 shift is inhere to keep backwards compatible with AdvTactics scenarios."

        ' Transport type 0 means none, 1 a transporter and 2 attachable.
        ExecTypeNames(356) = "ExecMoveTypeTransportType" : ExecTypeVarCount(356) = 2 : ExecTypeVarName(356, 1) = "MoveType#" : ExecTypeVarName(356, 2) = "Transport Type (0=none, 1=Transporter, 2=Attachable)" : ExecCategory(356) = 14

        ' The only setting number listed for the second argument is 1, for alternate card
        ' graphics.
        ExecTypeNames(358) = "ExecSetRegimeSetting" : ExecTypeVarCount(358) = 3 : ExecTypeVarName(358, 1) = "Regime Slot#" : ExecTypeVarName(358, 2) = "Setting# 1=alternate card gfx" : ExecTypeVarName(358, 3) = "Value" : ExecCategory(358) = 14

        ' This has the same layout as ExecModifyUnitSupply (command 140), applied to fuel and
        ' capped at the unit's maximum reserve.
        ExecTypeNames(359) = "ExecModifyUnitFuel" : ExecTypeVarCount(359) = 4 : ExecTypeVarName(359, 1) = "Regime (-1=none)" : ExecTypeVarName(359, 2) = "Specific Unit (-1=none)" : ExecTypeVarName(359, 3) = "Modifier % (100=keep same, 50=half, 200=double)" : ExecTypeVarName(359, 4) = "Modifier absolute (0=nill, -x , +x )"
        ExecCategory(359) = 8 : ExecDesc(359) = "Increases or decreases Fuel of the unit. cannot go over max fuel reserves"
        ' Commands 264, 266 and 305 set UDS texts but are filed under Game (category 10). No
        ' command in this method is filed under category 21.
        ExecTypeNames(264) = "ExecSetUDStabText" : ExecTypeVarCount(264) = 1 : ExecTypeVarName(264, 1) = "Tab text" : ExecCategory(264) = 10
        ExecTypeNames(265) = "ExecKeyAddNumeric" : ExecTypeVarCount(265) = 3 : ExecTypeVarName(265, 1) = "StringListID#" : ExecTypeVarName(265, 2) = "Key Name" : ExecTypeVarName(265, 3) = "Value to be added" : ExecCategory(265) = 16
        ExecTypeNames(266) = "ExecSetUDSpopupText" : ExecTypeVarCount(266) = 2 : ExecTypeVarName(266, 1) = "Popup text" : ExecTypeVarName(266, 2) = "Popup mode" : ExecCategory(266) = 10
        ExecTypeNames(267) = "ExecSetInterfaceCue" : ExecTypeVarCount(267) = 1 : ExecTypeVarName(267, 1) = "Cue #" : ExecCategory(267) = 10
        ' The arguments are width, height and a 0 or 1 wrap flag. CheckMapWidth and CheckMapHeight
        ' (checks 14 and 15) read the new size.
        ExecTypeNames(268) = "ExecNewMapSize" : ExecTypeVarCount(268) = 3 : ExecTypeVarName(268, 1) = "Width" : ExecTypeVarName(268, 2) = "Height" : ExecTypeVarName(268, 3) = "Maploop (0=no,1=yes)" : ExecCategory(268) = 10
        ' Commands 269 and 270 move values between a hex libvar and an area slot in opposite
        ' directions, with the source listed first in each.
        ExecTypeNames(269) = "ExecCopyHextoArea" : ExecTypeVarCount(269) = 3 : ExecTypeVarName(269, 1) = "Library name" : ExecTypeVarName(269, 2) = "Hex libvar name" : ExecTypeVarName(269, 3) = "Area slot#" : ExecCategory(269) = 4
        ExecTypeNames(270) = "ExecCopyAreaToHex" : ExecTypeVarCount(270) = 3 : ExecTypeVarName(270, 1) = "Area slot#" : ExecTypeVarName(270, 2) = "Library name" : ExecTypeVarName(270, 3) = "Hex libvar name" : ExecCategory(270) = 4
        ' Commands 271 to 273 and 285 take an optional condition: a slot and a value that must
        ' match, with slot -1 for none.
        ExecTypeNames(271) = "ExecCopyAreaToArea" : ExecTypeVarCount(271) = 4 : ExecTypeVarName(271, 1) = "From area slot#" : ExecTypeVarName(271, 2) = "To area slot#" : ExecTypeVarName(271, 3) = "Condition area slot# (-1=none)" : ExecTypeVarName(271, 4) = "Condition value" : ExecCategory(271) = 4
        ExecTypeNames(272) = "ExecAreaSet" : ExecTypeVarCount(272) = 4 : ExecTypeVarName(272, 1) = "Target area slot#" : ExecTypeVarName(272, 2) = "Value" : ExecTypeVarName(272, 3) = "Condition area slot# (-1=none)" : ExecTypeVarName(272, 4) = "Condition value" : ExecCategory(272) = 4
        ExecTypeNames(273) = "ExecAreaAdd" : ExecTypeVarCount(273) = 4 : ExecTypeVarName(273, 1) = "Target area slot#" : ExecTypeVarName(273, 2) = "Value to be added" : ExecTypeVarName(273, 3) = "Condition area slot# (-1=none)" : ExecTypeVarName(273, 4) = "Condition value" : ExecCategory(273) = 4
        ' The condition slot also accepts -2, for random.
        ExecTypeNames(274) = "ExecAreaExpand" : ExecTypeVarCount(274) = 4 : ExecTypeVarName(274, 1) = "Source area slot#" : ExecTypeVarName(274, 2) = "Modifier (+1)" : ExecTypeVarName(274, 3) = "Condition area slot# (-1=none, -2=random)" : ExecTypeVarName(274, 4) = "Condition value" : ExecCategory(274) = 4
        ' Values from the minimum to the maximum are replaced by the new value.
        ExecTypeNames(275) = "ExecAreaRangeChange" : ExecTypeVarCount(275) = 4 : ExecTypeVarName(275, 1) = "Target area slot#" : ExecTypeVarName(275, 2) = "Min value" : ExecTypeVarName(275, 3) = "Max value" : ExecTypeVarName(275, 4) = "New value" : ExecCategory(275) = 4
        ExecTypeNames(276) = "ExecAreaToStringlist" : ExecTypeVarCount(276) = 2 : ExecTypeVarName(276, 1) = "Area slot#" : ExecTypeVarName(276, 2) = "StringListID#" : ExecCategory(276) = 4
        ExecTypeNames(277) = "ExecAreaFindBorders" : ExecTypeVarCount(277) = 4 : ExecTypeVarName(277, 1) = "Area slot#" : ExecTypeVarName(277, 2) = "Source value" : ExecTypeVarName(277, 3) = "Target value" : ExecTypeVarName(277, 4) = "Mode" : ExecCategory(277) = 4
        ExecTypeNames(278) = "ExecScreenshot" : ExecTypeVarCount(278) = 2 : ExecTypeVarName(278, 1) = "Area slot#" : ExecTypeVarName(278, 2) = "Filename" : ExecCategory(278) = 4
        ' The row is found by its column 0 value, and one column in it is set.
        ExecTypeNames(280) = "ExecSetStringListQuick" : ExecTypeVarCount(280) = 4 : ExecTypeVarName(280, 1) = "StringListID#" : ExecTypeVarName(280, 2) = "Col0 value" : ExecTypeVarName(280, 3) = "Column #" : ExecTypeVarName(280, 4) = "New Value" : ExecCategory(280) = 16
        ExecTypeNames(281) = "ExecAreaJoin" : ExecTypeVarCount(281) = 2 : ExecTypeVarName(281, 1) = "Target area slot#" : ExecTypeVarName(281, 2) = "Area slot# joined in" : ExecCategory(281) = 4
        ExecTypeNames(282) = "ExecAreaBlur" : ExecTypeVarCount(282) = 2 : ExecTypeVarName(282, 1) = "Area slot#" : ExecTypeVarName(282, 2) = "Passes" : ExecCategory(282) = 4
        ExecTypeNames(284) = "ExecAreaBlur2" : ExecTypeVarCount(284) = 2 : ExecTypeVarName(284, 1) = "Area slot#" : ExecTypeVarName(284, 2) = "Passes" : ExecCategory(284) = 4
        ExecTypeNames(285) = "ExecAreaDivide" : ExecTypeVarCount(285) = 4 : ExecTypeVarName(285, 1) = "Target area slot#" : ExecTypeVarName(285, 2) = "Divide by" : ExecTypeVarName(285, 3) = "Condition area slot# (-1=none)" : ExecTypeVarName(285, 4) = "Condition value" : ExecCategory(285) = 4
        ' One mode number covers fog, shroud, peek, passwords and PBEM. CheckFOW (check 192)
        ' reports the FOW part.
        ExecTypeNames(288) = "ExecSetShrowd" : ExecTypeVarCount(288) = 1 : ExecTypeVarName(288, 1) = "Mode (0=off, 1/2=FOW+shrowd, 3=+peek, 4=FOW only, 11/12=passwords on/off, 21/22=PBEM on/off)" : ExecCategory(288) = 10
        ExecTypeNames(289) = "ExecAreaMinMax" : ExecTypeVarCount(289) = 3 : ExecTypeVarName(289, 1) = "Target area slot#" : ExecTypeVarName(289, 2) = "Min" : ExecTypeVarName(289, 3) = "Max" : ExecCategory(289) = 4
        ExecTypeNames(305) = "ExecSetUDSbottomText" : ExecTypeVarCount(305) = 1 : ExecTypeVarName(305, 1) = "Bottom text" : ExecCategory(305) = 10
        ' Mode 0 adds, 1 sets and 2 applies only when the item is new. ExecSetUnitItem (command
        ' 309) uses the same modes for units.
        ExecTypeNames(308) = "ExecSetLocationItem" : ExecTypeVarCount(308) = 4 : ExecTypeVarName(308, 1) = "Location slot#" : ExecTypeVarName(308, 2) = "Item type#" : ExecTypeVarName(308, 3) = "Qty" : ExecTypeVarName(308, 4) = "Mode (0=add,1=set,2=only if new)" : ExecCategory(308) = 15
        ExecTypeNames(309) = "ExecSetUnitItem" : ExecTypeVarCount(309) = 4 : ExecTypeVarName(309, 1) = "Unit slot#" : ExecTypeVarName(309, 2) = "Item type#" : ExecTypeVarName(309, 3) = "Qty" : ExecTypeVarName(309, 4) = "Mode (0=add,1=set,2=only if new)" : ExecCategory(309) = 8
        ExecTypeNames(312) = "ExecClearLIS" : ExecTypeVarCount(312) = 1 : ExecTypeVarName(312, 1) = "Location slot#" : ExecCategory(312) = 15
        ExecTypeNames(313) = "ExecSetLIS" : ExecTypeVarCount(313) = 3 : ExecTypeVarName(313, 1) = "Location slot#" : ExecTypeVarName(313, 2) = "Item type#" : ExecTypeVarName(313, 3) = "Points" : ExecCategory(313) = 15
        ExecTypeNames(314) = "ExecSetLISfreeAP" : ExecTypeVarCount(314) = 3 : ExecTypeVarName(314, 1) = "Location slot#" : ExecTypeVarName(314, 2) = "Item type#" : ExecTypeVarName(314, 3) = "Free AP" : ExecCategory(314) = 15
        ExecTypeNames(349) = "ExecSuperImposeMessage" : ExecTypeVarCount(349) = 2 : ExecTypeVarName(349, 1) = "Text 1" : ExecTypeVarName(349, 2) = "Text 2" : ExecCategory(349) = 3

        ' The last assignment to ExecTypeCount is the one left after this method returns. 359 is
        ' the highest command slot written here, so any command added above it needs this value
        ' raised.
        ExecTypeCount = 359


    End Sub

End Class
