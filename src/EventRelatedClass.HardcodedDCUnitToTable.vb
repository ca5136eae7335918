' Turns the rows of a unit-to-card string list into action cards that bring units onto the map. At
' the start of the game, Remove takes the units each row names off the map, along with their HQ
' chains. It tags those units with one shared PreDef number and writes that number into column 11
' of the row. In later rounds it deals a card for each tagged row whose conditions hold, with the
' row's tag in the card's TempVar0. When a card is used, PreEvent marks the hexes where it may be
' played in AreaCode(0), and PlayCard puts the tagged units back on the chosen hex; both look up
' the row whose column 11 equals game.Data.TempVar(0).
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs in two phases selected by the game clock: a tagging phase that pulls units off the map,
    ''' and a deal phase that creates one card per qualifying row on each call.
    ''' </summary>
    Public Sub ExecHardcodedDC_UnitToTable_Remove(libName As String)
        Dim stringlistID As Integer

        Dim targetID As Integer
        Dim HistoricalID As Integer
        Dim currentHistorical As Integer
        Dim x As Integer
        Dim y As Integer
        Dim LinkedToBuildingID As Integer

        Dim ET As Integer
        Dim n As Integer
        Dim p As Integer
        Dim destroyed As Boolean
        Dim newPreDef As Integer
        Dim newtargetID As Integer

        Dim areaID As Integer

        Dim actionn As String
        Dim text As String

        Dim cardPic As Integer
        Dim mouseover As String
        Dim availableDateXFormEstimate As String
        Dim unittype As Integer
        Dim group As String
        Dim title As String
        Dim showText As String
        Dim PPCost As Integer
        Dim direction As Integer
        Dim conditionsCleared As Integer
        Dim aiLabelTemp As Integer

        Dim exceptionID As Integer
        Dim conditionsToMeet As Integer
        Dim conditionsMatch As Integer

        Dim cardID As Integer
        Dim preDef As Integer
        Dim npreDef As Integer
        Dim appearOnMap As String

        Dim nextActionCard As Integer
        Dim logicListID As Integer
        Dim mapWidth As Integer
        Dim mapHeight As Integer
        Dim combinedInteger As Integer
        Dim distance As Integer
        Dim unitPower As Integer

        ' Row layout as used below: column 0 is the condition for pulling units, 1 the condition
        ' for dealing the card, 2 to 4 up to three historical unit IDs, 5 a border direction or an
        ' "x,y,range" string, 6 PP cost, 7 title, 8 card text, 9 picture, 10 unit type, 11 the
        ' tag, and 12, when present, an AI label.
        stringlistID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 76, 0, 0)))


        ' These two lists are passed to CheckLogicStringStart with each condition string; a result
        ' of 1 means the condition passes.
        exceptionID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        conditionsToMeet = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        areaID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Basic Lib", 80, 0, 0)))

        ' Tagging runs in one of two cases: round 0 when the VR Basic Lib value 80 is positive, or
        ' round 1 during turn 0 when that value is below 1.
        If (areaID > 0 And game.Data.Round = 0) Or (areaID < 1 And game.Data.Turn = 0 And game.Data.Round = 1) Then
            ' The loop bound is Length inclusive, the same bound the deal loop uses.
            For n = 0 To game.Data.StringListObj(stringlistID).Length
                appearOnMap = game.Data.StringListObj(stringlistID).Data(n, 0)
                availableDateXFormEstimate = game.Data.StringListObj(stringlistID).Data(n, 1)
                x = Val(game.Data.StringListObj(stringlistID).Data(n, 2))
                y = Val(game.Data.StringListObj(stringlistID).Data(n, 3))
                HistoricalID = Val(game.Data.StringListObj(stringlistID).Data(n, 4))
                conditionsMatch = 1

                ' An empty condition counts as met.
                If appearOnMap.Length > 0 Then
                    conditionsMatch = CheckLogicStringStart(game.Data.StringListObj(exceptionID).ID, game.Data.StringListObj(conditionsToMeet).ID, appearOnMap, 0, Nothing)
                Else
                    conditionsMatch = 1
                End If

                If conditionsMatch = 1 Then

                    ' targetID stays -1 until a positive ID is seen, so a row that names no units
                    ' gets no tag; conditionsCleared records whether any unit was actually pulled.
                    conditionsCleared = 0
                    targetID = -1
                    ' Columns 2, 3 and 4 are handled alike: each positive value is a historical ID
                    ' whose units are pulled under this row's single tag.
                    For p = 1 To 3
                        newPreDef = -1
                        If p = 1 And x > 0 Then newPreDef = x
                        If p = 2 And y > 0 Then newPreDef = y
                        If p = 3 And HistoricalID > 0 Then newPreDef = HistoricalID

                        If newPreDef > -1 Then
                            ' The tag is computed once per row, as the highest PreDef on any unit
                            ' plus one, and never below 1. For example, if the highest PreDef is
                            ' 4, the row gets 5.
                            ' Rows handled later see the units already tagged, so each row's tag
                            ' stays distinct.
                            If targetID = -1 Then
                                targetID = 0
                                For ET = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(ET).PreDef > targetID Then targetID = game.Data.UnitObj(ET).PreDef
                                Next
                                targetID = targetID + 1
                            End If

                            If targetID > -1 Then

                                currentHistorical = newPreDef
                                ' A result of -1 skips this ID without affecting the others.
                                newtargetID = game.HandyFunctionsObj.GetUnitByHistorical(currentHistorical)

                                If newtargetID > -1 Then

                                    For ET = 0 To game.Data.UnitCounter
                                        ' Only units still on the map (PreDef -1) are taken. A
                                        ' unit goes if it is the found unit, if IsUnitInHQChain
                                        ' links it to that unit, or if it shares the historical
                                        ' ID. Units already tagged by an earlier ID or row are
                                        ' left alone.
                                        If game.Data.UnitObj(ET).PreDef = -1 Then
                                            destroyed = False
                                            If ET = newtargetID Or game.HandyFunctionsObj.IsUnitInHQChain(ET, newtargetID) Then destroyed = True
                                            If game.Data.UnitObj(ET).Historical > -1 Then
                                                If game.Data.UnitObj(ET).Historical = currentHistorical Then
                                                    destroyed = True
                                                End If
                                            End If
                                            If destroyed = True Then

                                                game.Data.UnitObj(ET).PreDef = targetID
                                                ' The unit leaves its hex list before X and Y are
                                                ' cleared, because the hex is found through those
                                                ' coordinates.
                                                game.Data.MapObj(0).HexObj(game.Data.UnitObj(ET).X, game.Data.UnitObj(ET).Y).RemoveUnitFromList(ET)
                                                game.Data.UnitObj(ET).X = -1
                                                game.Data.UnitObj(ET).Y = -1
                                                conditionsCleared = 1
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If

                    Next

                    ' The tag is stored only if at least one unit was pulled; otherwise column 11
                    ' is left unchanged.
                    If conditionsCleared = 1 Then game.Data.StringListObj(stringlistID).Data(n, 11) = targetID.ToString

                End If
            Next
        End If

        ' Deal phase. At round 1 with no positive area value, both phases run in the same call, so
        ' the tags just written are dealt at once.
        If game.Data.Round > 0 Then

            For n = 0 To game.Data.StringListObj(stringlistID).Length

                appearOnMap = game.Data.StringListObj(stringlistID).Data(n, 0)
                availableDateXFormEstimate = game.Data.StringListObj(stringlistID).Data(n, 1)
                mouseover = game.Data.StringListObj(stringlistID).Data(n, 5)
                ' Column 5 is read twice: Val takes its leading number as a border direction 1 to
                ' 8, while the raw text may hold "x,y,range".
                direction = Val(game.Data.StringListObj(stringlistID).Data(n, 5))
                PPCost = Val(game.Data.StringListObj(stringlistID).Data(n, 6))
                title = game.Data.StringListObj(stringlistID).Data(n, 7)
                showText = game.Data.StringListObj(stringlistID).Data(n, 8)
                cardPic = Val(game.Data.StringListObj(stringlistID).Data(n, 9))
                unittype = Val(game.Data.StringListObj(stringlistID).Data(n, 10))
                targetID = Val(game.Data.StringListObj(stringlistID).Data(n, 11))
                aiLabelTemp = 0
                ' Column 12 is read only when the list's Width is at least 12; otherwise the AI
                ' label is 0.
                If game.Data.StringListObj(stringlistID).Width >= 12 Then aiLabelTemp = Val(game.Data.StringListObj(stringlistID).Data(n, 12))

                ' Rows that were never tagged have no positive value in column 11 and produce no
                ' card.
                If targetID > 0 Then
                    conditionsMatch = 1
                    If availableDateXFormEstimate.Length > 0 Then
                        conditionsMatch = CheckLogicStringStart(game.Data.StringListObj(exceptionID).ID, game.Data.StringListObj(conditionsToMeet).ID, availableDateXFormEstimate, 0, Nothing)
                    Else
                        conditionsMatch = 1
                    End If

                    If conditionsMatch = 1 Then


                        ' A template card from VR Basic Lib is copied into the next slot, and
                        ' nextActionCard then reads ActionCardCounter as the index of that copy.
                        ET = game.Data.FindActionCard(Nothing, 2, "VR Basic Lib")
                        ExecCopyActionCard(ET, game.Data.ActionCardCounter + 1, 0, 0, "")
                        nextActionCard = game.Data.ActionCardCounter
                        ' TempVar0 carries the row's tag, the value matched against column 11 when
                        ' the card is played.
                        game.Data.ActionCardObj(nextActionCard).TempVar0 = targetID
                        game.Data.ActionCardObj(nextActionCard).aILabel3 = aiLabelTemp
                        ' A picture of 0 or less keeps the template's pictures.
                        If cardPic > 0 Then
                            game.Data.ActionCardObj(nextActionCard).EventPicNr = cardPic
                            game.Data.ActionCardObj(nextActionCard).AlternateEventPicNr = cardPic
                        End If
                        game.Data.ActionCardObj(nextActionCard).Title = title

                        game.Data.ActionCardObj(nextActionCard).AreaSlot = 0
                        game.Data.ActionCardObj(nextActionCard).AreaValue = 1
                        game.Data.ActionCardObj(nextActionCard).Text = showText
                        game.Data.ActionCardObj(nextActionCard).AILabel = 1
                        game.Data.ActionCardObj(nextActionCard).PPCost = PPCost
                        ' AI regimes pay less, and the discount grows with AIHelpCombat. With
                        ' PPCost 40, a value of 30 or more gives CInt(5)+1 = 6. A value from 20 to
                        ' 29 gives 11, 10 to 19 gives 21, and below 10 gives CInt(26.4)+1 = 27.
                        ' The +1 keeps any non-negative cost at 1 or more.
                        If game.Data.RegimeObj(game.Data.Turn).AI Then
                            If game.Data.RegimeObj(game.Data.Turn).AIHelpCombat >= 30 Then
                                game.Data.ActionCardObj(nextActionCard).PPCost = CInt(game.Data.ActionCardObj(nextActionCard).PPCost / 8) + 1
                            ElseIf game.Data.RegimeObj(game.Data.Turn).AIHelpCombat >= 20 Then
                                game.Data.ActionCardObj(nextActionCard).PPCost = CInt(game.Data.ActionCardObj(nextActionCard).PPCost / 4) + 1
                            ElseIf game.Data.RegimeObj(game.Data.Turn).AIHelpCombat >= 10 Then
                                game.Data.ActionCardObj(nextActionCard).PPCost = CInt(game.Data.ActionCardObj(nextActionCard).PPCost / 2) + 1
                            Else
                                game.Data.ActionCardObj(nextActionCard).PPCost = CInt(game.Data.ActionCardObj(nextActionCard).PPCost * 0.66) + 1
                            End If
                        End If

                        ' Unit types 2 to 5 are kept as the category; any other value, 1 included,
                        ' becomes 1.
                        game.Data.ActionCardObj(nextActionCard).Category = unittype
                        If unittype <= 1 Or unittype > 5 Then game.Data.ActionCardObj(nextActionCard).Category = 1

                        ' The card goes to the regime whose turn it is.
                        game.Data.RegimeObj(game.Data.Turn).AddActionCard(nextActionCard)

                        ' The title is appended as a "* title" line to the cards_message key,
                        ' starting from an empty text when the key does not exist yet.
                        logicListID = Val(CheckStringlistID("vr_logic_lib", 1, 0, 0))
                        If logicListID > -1 Then

                            actionn = CheckKey(logicListID, "cards_message", 0, 0)
                            If (actionn = "KEY_NOT_FOUND") Then actionn = ""
                            actionn = actionn + "* " + title
                            actionn = actionn + vbCrLf
                            ExecKey(logicListID, "cards_message", actionn, "", "")

                        End If


                        cardID = nextActionCard
                        appearOnMap = ""
                        availableDateXFormEstimate = ""
                        ' The mouseover lists the name of every unit still carrying this tag,
                        ' joined with ", ".
                        For p = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(p).PreDef = targetID Then
                                If availableDateXFormEstimate.Length > 0 Then availableDateXFormEstimate = availableDateXFormEstimate + ", "
                                availableDateXFormEstimate = availableDateXFormEstimate + game.Data.UnitObj(p).Name
                            End If
                        Next
                        x = -1
                        y = -1
                        HistoricalID = -1
                        ' An "x,y,range" value fills x, y and HistoricalID, which here holds the
                        ' range; parts that are not given stay -1.
                        If InStr(mouseover, ",") > 0 Then
                            Dim stringToSplit() As String
                            stringToSplit = New String(0) {}
                            stringToSplit(0) = ","
                            Dim blocks() As String
                            blocks = mouseover.Split(stringToSplit, StringSplitOptions.None)
                            If blocks.GetUpperBound(0) >= 0 Then x = Val(blocks(0))
                            If blocks.GetUpperBound(0) >= 1 Then y = Val(blocks(1))
                            If blocks.GetUpperBound(0) >= 2 Then HistoricalID = Val(blocks(2))
                        End If

                        ' With no tagged units, the fallback sentence is used. Without
                        ' coordinates, directions 1 to 8 pick a border sentence; any other
                        ' direction keeps the generic sentence, and the names are appended either
                        ' way. Coordinates inside the map name the hex and the range. Coordinates
                        ' outside it keep the generic sentence without names.
                        appearOnMap = "A card giving you extra unit(s)."
                        If availableDateXFormEstimate.Length > 0 Then
                            If x = -1 Then
                                If direction = 1 Then appearOnMap = "On the northern map border will place the following units: "
                                If direction = 2 Then appearOnMap = "On the north-eastern map border will place the following units: "
                                If direction = 3 Then appearOnMap = "On the eastern map border will place the following units: "
                                If direction = 4 Then appearOnMap = "On the south-eastern map border will place the following units: "
                                If direction = 5 Then appearOnMap = "On the southern map border will place the following units: "
                                If direction = 6 Then appearOnMap = "On the south-western map border will place the following units: "
                                If direction = 7 Then appearOnMap = "On the western map border will place the following units: "
                                If direction = 8 Then appearOnMap = "On the north-western map border will place the following units: "
                                appearOnMap = appearOnMap + availableDateXFormEstimate + "."
                            ElseIf x >= 0 And y >= 0 And x <= game.Data.MapObj(0).MapWidth And y <= game.Data.MapObj(0).MapHeight Then
                                appearOnMap = "On " + game.HandyFunctionsObj.GetHexName(x, y, 0, False) + " (range " + HistoricalID.ToString + ") will place the following units: " + availableDateXFormEstimate + "."
                            End If
                        Else
                            appearOnMap = "This card does not seem to place a unit... mmmm? whats up with this card?"
                        End If
                        game.Data.ActionCardObj(cardID).MouseOver = appearOnMap

                    End If

                End If
            Next

        End If

    End Sub

    'PreEvent: DC_UnitToTable_PreEvent(X)
    Public Sub ExecHardcodedDC_UnitToTable_PreEvent(libName As String, varSlot As Integer)
        ' Marks with AreaCode(0) = 1 each hex where the card selected by game.Data.TempVar(0) may
        ' be played; every other hex ends at 0.
        Dim stringlistID As Integer

        Dim targetID As Integer
        Dim HistoricalID As Integer
        Dim x As Integer
        Dim y As Integer
        Dim LinkedToBuildingID As Integer

        Dim ET As Integer
        Dim n As Integer
        Dim p As Integer
        Dim areaID As Integer

        Dim areaMatrix As MapMatrix2
        Dim areaCameFrom As MapMatrix2Coordinate


        Dim appearOnMap As String
        Dim cardPic As Integer
        Dim unittype As Integer
        Dim direction As Integer
        Dim availableDateXFormEstimate As String
        Dim mouseover As String
        Dim title As String
        Dim showText As String

        Dim pass As Integer
        Dim reset As Boolean
        Dim coord0 As Coordinate
        Dim conditionsToMeet As Integer
        Dim conditionsMatch As Integer

        Dim mapWidth As Integer
        Dim mapHeight As Integer
        Dim combinedInteger As Integer
        Dim distance As Integer
        Dim unitPower As Integer
        Dim exceptionID As Integer

        Dim PPCost As Integer
        Dim procedure As Integer
        Dim preDef As Integer

        Dim ea1 As Boolean
        Dim ea2 As Boolean
        Dim ea5 As Boolean
        Dim ea3 As Boolean
        Dim ea4 As Boolean
        Dim proceed As Integer

        Dim reducConst As Integer
        Dim suppliedOnly As Integer
        Dim locationImportant As Integer

        Dim shiftX As Integer
        Dim shiftY As Integer

        stringlistID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 76, 0, 0)))

        exceptionID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        conditionsToMeet = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))

        ' AreaCode(0) is cleared first so that an unmatched tag, which exits early, leaves no hex
        ' marked.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(x, y).AreaCode(0) = 0
            Next
        Next

        targetID = game.Data.TempVar(0)
        ' FindRow gives the row whose column 11 equals the tag; a negative result ends the call.
        n = game.Data.StringListObj(stringlistID).FindRow(11, targetID)

        If n < 0 Then Exit Sub

        appearOnMap = game.Data.StringListObj(stringlistID).Data(n, 0)
        availableDateXFormEstimate = game.Data.StringListObj(stringlistID).Data(n, 1)
        direction = Val(game.Data.StringListObj(stringlistID).Data(n, 5))
        mouseover = game.Data.StringListObj(stringlistID).Data(n, 5)
        PPCost = Val(game.Data.StringListObj(stringlistID).Data(n, 6))
        title = game.Data.StringListObj(stringlistID).Data(n, 7)
        showText = game.Data.StringListObj(stringlistID).Data(n, 8)
        cardPic = Val(game.Data.StringListObj(stringlistID).Data(n, 9))
        unittype = Val(game.Data.StringListObj(stringlistID).Data(n, 10))
        preDef = Val(game.Data.StringListObj(stringlistID).Data(n, 11))


        ' The supply matrix in TempSup(0) on entry is cloned and put back at the end, because the
        ' next step overwrites TempSup(0).
        If Not IsNothing(game.EditObj.TempSup(0)) Then
            areaMatrix = game.EditObj.TempSup(0).Clone
            If Not IsNothing(game.EditObj.TempSupCameFrom(0)) Then areaCameFrom = game.EditObj.TempSupCameFrom(0).Clone
        End If

        ' The supply layer from MakeSupplyLayer3 is computed once and cloned into
        ' dc4_cardTab_TempSup. While Dc4_temp_cardtab_cache stays True, later calls reuse that
        ' matrix instead of recomputing it.
        If game.EditObj.Dc4_temp_cardtab_cache = False Then
            game.HandyFunctionsObj.MakeSupplyLayer3(-1, -1, 0, False, True)
            dc4_cardTab_TempSup = game.EditObj.TempSup(0).Clone
            If Not IsNothing(game.EditObj.TempSupCameFrom(0)) Then dc4_cardTab_TempSupCameFrom = game.EditObj.TempSupCameFrom(0).Clone
            game.EditObj.Dc4_temp_cardtab_cache = True
        Else
            ' The cached object itself, not a clone, is placed in TempSup(0).
            game.EditObj.TempSup(0) = dc4_cardTab_TempSup
            If Not IsNothing(dc4_cardTab_TempSupCameFrom) Then game.EditObj.TempSupCameFrom(0) = dc4_cardTab_TempSupCameFrom
        End If


        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(x, y).AreaCode(0) = 0
                conditionsMatch = 0
                ' A hex qualifies under any of these rules: the first unit in its list belongs to
                ' the regime whose turn it is; it is owned by that regime and has VP, an
                ' owner-assured landscape or a Location2; or its TempSup value is below
                ' RuleVar(51). A hex without a road is rejected in every case.
                If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                    If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x, y).UnitList(0)).Regime = game.Data.Turn Then conditionsMatch = 1
                End If
                If game.Data.MapObj(0).HexObj(x, y).VP > 0 And game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then conditionsMatch = 1
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).FuzzyOwnerAssured = True And game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then conditionsMatch = 1
                If game.Data.MapObj(0).HexObj(x, y).Location2 > -1 And game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then conditionsMatch = 1

                If game.EditObj.TempSup(0).Value(x, y) < game.Data.RuleVar(51) Then conditionsMatch = 1
                If game.HandyFunctionsObj.HasHexRoad(x, y, 0) = False Then conditionsMatch = 0
                proceed = 0
                If conditionsMatch = 1 Then
                    ' With "x,y,range" in column 5, a qualifying hex is marked when its distance
                    ' to (x,y) is at most the range, which defaults to 1. A range of 2 accepts
                    ' hexes at distance 2 and rejects those at 3; coordinates off the map mark
                    ' nothing.
                    If InStr(mouseover, ",") > 0 Then
                        Dim stringToSplit() As String
                        stringToSplit = New String(0) {}
                        stringToSplit(0) = ","
                        Dim blocks() As String
                        Dim x2 As Integer
                        Dim y2 As Integer
                        blocks = mouseover.Split(stringToSplit, StringSplitOptions.None)
                        x2 = -1
                        y2 = -1
                        distance = 1
                        If blocks.GetUpperBound(0) >= 0 Then x2 = Val(blocks(0))
                        If blocks.GetUpperBound(0) >= 1 Then y2 = Val(blocks(1))
                        If blocks.GetUpperBound(0) >= 2 Then distance = Val(blocks(2))
                        If x2 > -1 And y2 > -1 Then
                            If x2 <= game.Data.MapObj(0).MapWidth And y2 <= game.Data.MapObj(0).MapHeight Then
                                If game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, distance + 5) <= distance Then proceed = 1
                            End If
                        End If
                    Else
                        ' Otherwise the hex must lie on a map edge: ea1 is the top row (y = 0),
                        ' ea2 the bottom row, ea3 the left column (x = 0) and ea4 the right
                        ' column.
                        ea1 = 0
                        ea2 = 0
                        ea3 = 0
                        ea4 = 0
                        If x = 0 Then ea3 = True
                        If x = game.Data.MapObj(0).MapWidth Then ea4 = True
                        If y = 0 Then ea1 = True
                        If y = game.Data.MapObj(0).MapHeight Then ea2 = True

                        proceed = 0
                        ' Direction 0 accepts any edge; 1, 3, 5 and 7 each accept one whole edge.
                        If direction = 0 And (ea1 Or ea2 Or ea3 Or ea4) Then proceed = 1
                        If direction = 1 And ea1 Then proceed = 1
                        If direction = 7 And ea3 Then proceed = 1
                        If direction = 5 And ea2 Then proceed = 1
                        If direction = 3 And ea4 Then proceed = 1

                        ' Each diagonal direction takes half of two edges, split at half the map
                        ' size, with / giving a fractional value. With MapWidth 40, direction 2
                        ' accepts top-row hexes from x 20 to 40, and right-column hexes with y
                        ' below MapHeight/2.
                        If direction = 2 Then
                            If ea1 And x >= game.Data.MapObj(0).MapWidth / 2 Then proceed = 1
                            If ea4 And y < game.Data.MapObj(0).MapHeight / 2 Then proceed = 1
                        End If
                        If direction = 4 Then
                            If ea2 And x >= game.Data.MapObj(0).MapWidth / 2 Then proceed = 1
                            If ea4 And y >= game.Data.MapObj(0).MapHeight / 2 Then proceed = 1
                        End If
                        If direction = 6 Then
                            If ea2 And x < game.Data.MapObj(0).MapWidth / 2 Then proceed = 1
                            If ea3 And y >= game.Data.MapObj(0).MapHeight / 2 Then proceed = 1
                        End If
                        If direction = 8 Then
                            If ea1 And x < game.Data.MapObj(0).MapWidth / 2 Then proceed = 1
                            If ea3 And y < game.Data.MapObj(0).MapHeight / 2 Then proceed = 1
                        End If
                    End If
                End If
                If proceed = 1 Then
                    game.Data.MapObj(0).HexObj(x, y).AreaCode(0) = 1
                End If


            Next
        Next

        ' The matrix saved at entry is restored; if there was none, TempSup(0) keeps the cached
        ' layer.
        If Not IsNothing(areaMatrix) Then
            game.EditObj.TempSup(0) = areaMatrix
            If Not IsNothing(areaCameFrom) Then game.EditObj.TempSupCameFrom(0) = areaCameFrom
        End If

        ' Blacked-out landscape hexes are unmarked last, overriding every rule above.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).BlackedOut = True Then
                    game.Data.MapObj(0).HexObj(x, y).AreaCode(0) = 0
                End If
            Next
        Next


    End Sub

    ''' <summary>
    ''' Places every unit tagged for the card's row on the hex given by game.Data.TempVar(2) and
    ''' TempVar(3), then posts one message naming them.
    ''' </summary>
    Public Sub ExecHardcodedDC_UnitToTable_PlayCard(libName As String, varSlot As Integer)

        Dim stringlistID As Integer

        Dim targetID As Integer
        Dim HistoricalID As Integer
        Dim x As Integer
        Dim y As Integer
        Dim LinkedToBuildingID As Integer

        Dim ET As Integer
        Dim n As Integer
        Dim p As Integer
        Dim areaID As Integer

        Dim areaMatrix As MapMatrix2
        Dim areaCameFrom As MapMatrix2Coordinate


        Dim appearOnMap As String
        Dim cardPic As Integer
        Dim unittype As Integer
        Dim direction As Integer

        Dim pass As Integer
        Dim reset As Boolean
        Dim coord0 As Coordinate
        Dim conditionsToMeet As Integer
        Dim conditionsMatch As Integer

        Dim mapWidth As Integer
        Dim mapHeight As Integer
        Dim combinedInteger As Integer
        Dim distance As Integer
        Dim unitPower As Integer
        Dim exceptionID As Integer
        Dim regimeBuilding As Integer

        Dim ea1 As Boolean
        Dim ea2 As Boolean
        Dim ea5 As Boolean
        Dim ea3 As Boolean
        Dim ea4 As Boolean

        Dim reducConst As Integer
        Dim suppliedOnly As Integer
        Dim locationImportant As Integer

        Dim shiftX As Integer
        Dim shiftY As Integer

        Dim procedure As Integer
        Dim preDef As Integer
        Dim availableDateXFormEstimate As String
        Dim mouseover As String
        Dim title As String
        Dim showText As String
        Dim PPCost As Integer
        Dim text As String
        Dim deployed As Integer
        Dim text2 As String
        Dim text3 As String
        Dim hexCoordX As Integer
        Dim hexCoordY As Integer
        Dim text4 As String

        Dim aiMatrix As AIMatrix
        Dim aiMatrix2 As AIMatrix
        Dim HQ As Integer

        Dim received As Boolean

        stringlistID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 76, 0, 0)))

        exceptionID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        conditionsToMeet = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))

        ' Marks left in AreaCode(0) by hex selection are cleared before placing.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(x, y).AreaCode(0) = 0
            Next
        Next

        ' The tag selects the row, and column 11 of that row gives preDef, the value units are
        ' matched on below.
        targetID = game.Data.TempVar(0)
        n = game.Data.StringListObj(stringlistID).FindRow(11, targetID)

        If n < 0 Then Exit Sub

        appearOnMap = game.Data.StringListObj(stringlistID).Data(n, 0)
        availableDateXFormEstimate = game.Data.StringListObj(stringlistID).Data(n, 1)
        direction = Val(game.Data.StringListObj(stringlistID).Data(n, 5))
        PPCost = Val(game.Data.StringListObj(stringlistID).Data(n, 6))
        title = game.Data.StringListObj(stringlistID).Data(n, 7)
        showText = game.Data.StringListObj(stringlistID).Data(n, 8)
        cardPic = Val(game.Data.StringListObj(stringlistID).Data(n, 9))
        unittype = Val(game.Data.StringListObj(stringlistID).Data(n, 10))
        preDef = Val(game.Data.StringListObj(stringlistID).Data(n, 11))

        hexCoordX = game.Data.TempVar(2)
        hexCoordY = game.Data.TempVar(3)

        regimeBuilding = game.Data.MapObj(0).HexObj(hexCoordX, hexCoordY).Regime
        received = False
        HQ = -1

        ' Units are placed by historical type from 8 down to 1, and within a type from the highest
        ' unit index down; this sets the order in which they join the hex list.
        For deployed = 8 To 1 Step -1
            For ET = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(ET).PreDef = preDef Then
                    targetID = game.Data.UnitObj(ET).Historical
                    If targetID > -1 Then
                        If (game.Data.HistoricalUnitObj(targetID).Type = deployed) Then

                            text = "New Unit has been deployed. "
                            game.EditObj.HisLossCounter = -1
                            game.Data.StepNr += 1

                            x = hexCoordX
                            y = hexCoordY
                            ' The check runs again for each unit. Once the chosen hex holds 16 or
                            ' more units (UnitCounter is the last index), the unit goes to a
                            ' neighbour owned by the current regime, preferring one with a road.
                            ' The scan does not stop early, so the last match among directions 1
                            ' to 6 wins. With no such neighbour, the unit stays on the chosen hex.
                            If game.Data.MapObj(0).HexObj(x, y).UnitCounter >= 15 Then
                                Dim regimeCombat As Boolean = False
                                For n = 1 To 6
                                    coord0 = game.HandyFunctionsObj.HexNeighbour(hexCoordX, hexCoordY, 0, n)
                                    If coord0.onmap = True AndAlso game.Data.MapObj(0).HexObj(coord0.x, coord0.y).Regime = game.Data.Turn Then
                                        If game.HandyFunctionsObj.HasHexRoad(coord0.x, coord0.y, 0) Then
                                            x = coord0.x
                                            y = coord0.y
                                            regimeCombat = True
                                        End If
                                    End If
                                Next
                                If regimeCombat = False Then
                                    For n = 1 To 6
                                        coord0 = game.HandyFunctionsObj.HexNeighbour(hexCoordX, hexCoordY, 0, n)
                                        If coord0.onmap = True AndAlso game.Data.MapObj(0).HexObj(coord0.x, coord0.y).Regime = game.Data.Turn Then
                                            x = coord0.x
                                            y = coord0.y
                                            regimeCombat = True
                                        End If
                                    Next
                                End If
                            End If

                            ' The history entry is recorded at the hex the unit finally goes to.
                            game.HandyFunctionsObj.HistoryAddHex(x, y, 0, game.Data.Turn, 4, -1, -1, Nothing, 998, text, -1, -1, False, "", "")
                            text2 = game.Data.UnitObj(ET).HQ
                            game.Data.MapObj(0).HexObj(x, y).AddUnitToList(ET)
                            game.Data.UnitObj(ET).X = x
                            game.Data.UnitObj(ET).Y = y
                            ' The unit's apReserve and the Ap of each of its subformations are set
                            ' to 0, so placed units start without action points.
                            game.Data.UnitObj(ET).apReserve = 0
                            ' Resetting PreDef means each unit is placed only once, even though
                            ' the type loop repeats the scan.
                            game.Data.UnitObj(ET).PreDef = -1
                            ' HQ keeps the last placed HQ whose historical type is 5; it drives
                            ' the AI step below.
                            If game.Data.UnitObj(ET).IsHQ = True Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(ET).Historical).Type = 5 Then
                                    HQ = ET
                                End If
                            End If

                            For p = 0 To game.Data.UnitObj(ET).SFCount
                                n = game.Data.UnitObj(ET).SFList(p)
                                game.Data.SFObj(n).Ap = 0
                            Next

                            text4 = text4 + game.Data.UnitObj(ET).Name + " placed. " + vbCrLf
                            received = True
                        End If
                    End If
                End If
            Next
        Next

        ' For an AI regime with RuleVar(706) positive and such an HQ placed, MetaRelocations runs
        ' with a matrix that marks own hexes 1 and all others 2, together with a unit power
        ' matrix.
        If game.Data.RuleVar(706) > 0 And game.Data.RegimeObj(game.Data.Turn).AI = True Then
            If HQ > -1 Then
                aiMatrix = New AIMatrix(game.DC2AIObj)
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                            aiMatrix.Value(x, y) = 1
                        Else
                            aiMatrix.Value(x, y) = 2
                        End If
                    Next
                Next
                aiMatrix2 = game.DC2AIObj.SetMatrixUnitPower(False, False)
                game.DC2AIObj.MetaRelocations(game.DC2AIObj.frontMatrix, aiMatrix, aiMatrix2, game.DC2AIObj.frontlinesMatrix, game.DC2AIObj.friendlySupplyMatrix, HQ)
            End If
        End If

        ' The message is rebuilt from text4 alone, so only the list of placed names is posted; if
        ' no tagged unit was found, it is empty.
        text = ""
        text2 = ""
        text3 = ""
        ET = -1
        mouseover = ""

        If text.Length > 0 Then text = text + vbCrLf
        text = text + text4

        ' The message goes to the regime whose turn it is.
        ExecSetMessageNameAndGroup("", 0, 1, 0, "")
        GenericAddMessage(game.Data.Turn, -1, -1, -1, text, False)

    End Sub


End Class
