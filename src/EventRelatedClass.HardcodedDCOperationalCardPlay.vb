' Resolves the play of one operational card on the hex whose coordinates are in
' game.Data.TempVar(2) and TempVar(3). It reads the card row and card-type row from string lists
' found through libName, then runs the branch for the card type: 7 builds or repairs a bridge, 6
' upgrades or builds a location, 5 and 8 place a historical unit, and 1 to 4 fly an air mission.
' Air missions pass weather and flak filters before they bomb, supply, reconnoitre or drop troops.
' Each branch fills only its own message string, and the card's logic rows and one combined
' message with picture and sound follow at the end. If weather leaves no aircraft to fly, the
' resource cost is refunded and the method exits early.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' libName selects the library whose string lists hold the card rows, card types and card
    ''' logic. cardSlot is used directly as the row index into the card list. The caller must put
    ''' valid on-map coordinates into TempVar(2) and TempVar(3) first, because no bounds check is
    ''' made before HexObj is indexed.
    ''' </summary>
    Public Sub ExecHardcodedDC_OperationalCard_PlayCard(ByVal libName As String, ByVal cardSlot As Integer)
        Dim rowCardNr As Integer
        Dim cardNr As Integer
        Dim cardType As Integer
        Dim picNr1 As Integer
        Dim picNr2 As Integer
        Dim extraListSlot As Integer
        Dim cardLogicListSlot As Integer
        Dim cardListSlot As Integer
        Dim cardTypeListSlot As Integer
        Dim logicListSlot1 As Integer
        Dim logicListSlot2 As Integer
        Dim defaultPicNr As Integer
        Dim resPtsCost As Integer
        Dim eventPicNr As Integer
        Dim soundName As String
        Dim hasWeather As Boolean
        Dim destroyedList As SimpleList
        Dim weatherTypeID As Integer
        Dim weatherName As String
        Dim dayTypeID As Integer
        Dim dayName As String
        Dim dayListSlot As Integer
        Dim weatherListSlot As Integer
        Dim flightChance As Integer
        Dim weatherRandom As Random
        Dim hisText As String
        Dim flakMsg As String
        Dim structuralMsg As String
        Dim trafficMsg As String
        Dim weatherMsg As String
        Dim reconMsg As String
        Dim supplyMsg As String
        Dim deployMsg As String
        Dim bridgeMsg As String
        Dim msgText As String
        Dim logicMsg As String
        Dim afterMsg As String
        Dim logicPicNr As Integer
        Dim logicSound As String
        Dim checkLogic As String
        Dim setLogic As String
        Dim logicText As String
        Dim afterText As String
        Dim picText As String
        Dim soundText As String
        Dim logicResult As Integer
        Dim tmp1 As Integer
        Dim tmp2 As Integer
        Dim tmp3 As Integer
        Dim tmp4 As Integer
        Dim tmp5 As Integer
        Dim tmp7 As Integer
        Dim tmp8 As Integer
        Dim i As Integer
        Dim listIdx As Integer
        Dim mapX As Integer
        Dim mapY As Integer
        Dim minX As Integer
        Dim minY As Integer
        Dim maxX As Integer
        Dim maxY As Integer
        Dim unitIdx As Integer
        Dim sfIdx As Integer
        Dim unitNr As Integer
        Dim sfNr As Integer
        Dim sfType As Integer
        Dim qty As Integer
        Dim repairBridge As Integer
        Dim constructBridge As Integer
        Dim roadTypeNr As Integer
        Dim bridgeDone As Boolean
        Dim coord As Coordinate
        Dim locTypeNr As Integer
        Dim newLocType As Integer
        Dim structPercent As Integer
        Dim cardValue13 As Integer
        Dim locNr As Integer
        Dim histUnitNr1 As Integer
        Dim histUnitNr2 As Integer
        Dim histUnitNr As Integer
        Dim unitMsg As String
        Dim deployUnitNr1 As Integer
        Dim deployUnitNr2 As Integer
        Dim deployUnitNr As Integer
        Dim deployUnitMsg As String
        Dim planeCount As Integer
        Dim origPlaneCount As Integer
        Dim planeDefense As Integer
        Dim attackTypeNr As Integer
        Dim weatherPercent As Integer
        Dim activePlanes As Integer
        Dim targetList As SimpleList
        Dim flakPts As Integer
        Dim flakPtsBase As Integer
        Dim repelledPlanes As Integer
        Dim dropMode As Integer
        Dim dropUnitNr1 As Integer
        Dim dropUnitNr2 As Integer
        Dim dropUnitNr As Integer
        Dim dropMsg As String
        Dim reconPerPlane As Integer
        Dim reconRange As Integer
        Dim reconDivider As Integer
        Dim supplyPerPlane As Integer
        Dim fuelPerPlane As Integer
        Dim supplyRange As Integer
        Dim supplyResult As String
        Dim killPower As Integer
        Dim killPowerArmour As Integer
        Dim structuralPerPlane As Integer
        Dim trafficPerPlane As Integer
        Dim hidePts As Integer
        Dim strikesLeft As Integer
        Dim stackPercent As Integer
        Dim rdnChance As Integer
        Dim morChance As Integer
        Dim escapeChance As Integer
        Dim historyListSlot As Integer
        Dim defRegime As Integer
        Dim attRegime As Integer
        Dim hisNeighbours As Neighbours
        Dim neighbourCoord As Coordinate
        Dim hexX As Integer = game.Data.TempVar(2)
        Dim hexY As Integer = game.Data.TempVar(3)
        Dim hexRegime As Integer = game.Data.MapObj(0).HexObj(hexX, hexY).Regime

        cardNr = cardSlot
        ' Each list is found by library name plus an index through CheckStringlistID, and
        ' GetStringListByID turns that ID into a slot. The slots are then used directly as indices
        ' into game.Data.StringListObj.
        extraListSlot = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))))
        cardLogicListSlot = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 11, 0, 0))))
        cardListSlot = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))))
        cardTypeListSlot = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))))
        ' Both logic lists come from "vr_logic_lib", and their IDs are passed to
        ' CheckLogicStringStart and ExecSetLogic in the card-logic loop near the end.
        logicListSlot1 = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0))))
        logicListSlot2 = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0))))
        ' The card type is column 1 of the card row and decides which branches below run. Any type
        ' outside 1 to 8 goes straight to the logic rows and the message.
        cardType = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 1)))
        ' Every message part starts empty because the final assembly reads .Length on each one,
        ' which would throw on Nothing.
        hisText = ""
        flakMsg = ""
        structuralMsg = ""
        trafficMsg = ""
        weatherMsg = ""
        reconMsg = ""
        supplyMsg = ""
        deployMsg = ""
        bridgeMsg = ""
        ' This regime library variable picks between the two picture and sound pairs in the
        ' card-type row. A value of 1 or less uses columns 4 and 6, and 2 uses columns 5 and 7.
        ' Any other value sets neither, so a picture and sound can then only come from the logic
        ' rows.
        defaultPicNr = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(game.Data.Turn, "vr_operational", "defaultEventPicNr", 0)))
        picNr1 = CInt(Val(game.Data.StringListObj(cardTypeListSlot).GetData(0, cardType, 4)))
        picNr2 = CInt(Val(game.Data.StringListObj(cardTypeListSlot).GetData(0, cardType, 5)))
        ' Column 4 of the card row holds the resource-point cost. It is used only to refund the
        ' regime when an air mission has no aircraft left after weather.
        resPtsCost = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 4)))
        If defaultPicNr <= 1 Then
            eventPicNr = game.Data.FindEventPic(picNr1, "vr_operational")
            soundName = game.Data.StringListObj(cardTypeListSlot).GetData(0, cardType, 6)
        ElseIf defaultPicNr = 2 Then
            eventPicNr = game.Data.FindEventPic(picNr2, "vr_operational")
            soundName = game.Data.StringListObj(cardTypeListSlot).GetData(0, cardType, 7)
        End If
        hasWeather = False
        ' Weather is modelled only when the "VR Weather Library" is loaded, which is the case when
        ' FindLibrary does not return -1.
        If game.Data.FindLibrary("VR Weather Library") > -1 Then hasWeather = True
        ' destroyedList gathers airstrike kills keyed by SF type. It is created for every card
        ' type so that the final "Destroyed:" check works for all of them, and that check lists it
        ' only when Counter > -1.
        destroyedList = New SimpleList()
        weatherName = ""
        dayName = ""
        If hasWeather Then
            dayListSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 9, 0, 0))
            weatherListSlot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 11, 0, 0))
            ' The current weather and day type IDs are global library variables. Their display
            ' names come from column 1 of the weather and day lists and appear only in the weather
            ' message.
            weatherTypeID = CInt(Val(CheckLibVarGlobal("VR Weather Library", "weatherType", 0, 0)))
            dayTypeID = CInt(Val(CheckLibVarGlobal("VR Weather Library", "dayType", 0, 0)))
            weatherName = game.Data.StringListObj(weatherListSlot).GetData(0, weatherTypeID, 1)
            dayName = game.Data.StringListObj(dayListSlot).GetData(0, dayTypeID, 1)
        End If
        ' flightChance is the percentage chance that aircraft fly. Day type 4 grounds everything,
        ' and weather types 1, 2, 3 and 5 give 100, 50, 25 and 12. Any other ID gives 0, including
        ' the 0 left when the weather library is absent. In that case the value is never used,
        ' because both of its later uses need hasWeather or a chance between 0 and 100.
        flightChance = 100
        If dayTypeID = 4 Then
            flightChance = 0
        ElseIf weatherTypeID = 1 Then
            flightChance = 100
        ElseIf weatherTypeID = 2 Then
            flightChance = 50
        ElseIf weatherTypeID = 3 Then
            flightChance = 25
        ElseIf weatherTypeID = 5 Then
            flightChance = 12
        Else
            flightChance = 0
        End If
        ' For an airlift (type 4), a partial chance is settled once into all or nothing. The
        ' Random is seeded from round, turn and game ID, so the same play in the same turn gets
        ' the same outcome. For example, with a chance of 50, a roll of 37 sets 100 and a roll of
        ' 72 sets 0 and adds the annulment text.
        If cardType = 4 AndAlso flightChance > 0 And flightChance < 100 Then
            weatherRandom = New Random(game.Data.Round * 200 + game.Data.Turn + game.Data.GameID)
            If weatherRandom.Next(0, 100) < flightChance Then
                flightChance = 100
            Else
                flightChance = 0
                weatherMsg &= "Chaos due to bad weather leads to the annulation of the mission. "
            End If
        End If

        ' Bridge cards first try a repair: a river edge that has road on both sides and no bridge.
        ' A new bridge is constructed only if no repair happened, and it needs just a river edge
        ' without a bridge.
        If cardType = 7 Then
            repairBridge = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 12)))
            constructBridge = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 13)))
            roadTypeNr = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 14)))
            bridgeDone = False
            If repairBridge > 0 Then
                ' Side index tmp1 (0 to 5) maps to HexNeighbour direction tmp1+1. tmp2 is the
                ' facing side on the neighbour, tmp1+3 wrapped past 5; for example, side 4 faces
                ' side 1. Both hexes get their edge flag set, so the bridge is seen from either
                ' side.
                For tmp1 = 0 To 5
                    tmp2 = tmp1 + 3
                    If tmp2 > 5 Then tmp2 -= 6
                    coord = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, tmp1 + 1)
                    ' coord.onmap is tested first through AndAlso, so an off-map neighbour is
                    ' never indexed. The river and bridge state is read only from the target hex's
                    ' side.
                    If coord.onmap AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(tmp1) > -1 AndAlso game.Data.MapObj(0).HexObj(coord.x, coord.y).RoadType(tmp2) > -1 AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(tmp1) > -1 AndAlso Not game.Data.MapObj(0).HexObj(hexX, hexY).Bridge(tmp1) Then
                        bridgeDone = True
                        game.Data.MapObj(0).HexObj(hexX, hexY).Bridge(tmp1) = True
                        game.Data.MapObj(0).HexObj(coord.x, coord.y).Bridge(tmp2) = True
                        bridgeMsg = "Repaired bridge between " & hexX.ToString() & "," & hexY.ToString() & " and " & coord.x.ToString() & "," & coord.y.ToString() & "."
                        ' Leaving the loop limits a card to one repaired bridge.
                        Exit For
                    End If
                Next
            End If
            ' Not bridgeDone keeps the total at one bridge per card, repair or construction.
            If constructBridge > 0 And Not bridgeDone Then
                For tmp1 = 0 To 5
                    tmp2 = tmp1 + 3
                    If tmp2 > 5 Then tmp2 -= 6
                    coord = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, tmp1 + 1)
                    If coord.onmap AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(tmp1) > -1 AndAlso Not game.Data.MapObj(0).HexObj(hexX, hexY).Bridge(tmp1) Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).Bridge(tmp1) = True
                        game.Data.MapObj(0).HexObj(coord.x, coord.y).Bridge(tmp2) = True
                        ' A road type of -1 on the card means no road is laid. Otherwise only road
                        ' edges that are still empty get the card's road type, and existing roads
                        ' are kept.
                        If roadTypeNr > -1 Then
                            If game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(tmp1) = -1 Then game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(tmp1) = roadTypeNr
                            If game.Data.MapObj(0).HexObj(coord.x, coord.y).RoadType(tmp2) = -1 Then game.Data.MapObj(0).HexObj(coord.x, coord.y).RoadType(tmp2) = roadTypeNr
                        End If
                        bridgeMsg = "Constructed bridge between " & hexX.ToString() & "," & hexY.ToString() & " and " & coord.x.ToString() & "," & coord.y.ToString() & "."
                        bridgeDone = True
                        Exit For
                    End If
                Next
            End If
        End If

        ' Column 11 gives the resulting location type, and column 12 gives the percentage of that
        ' type's full structure, supply and fuel that is granted.
        If cardType = 6 Then
            locTypeNr = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 11)))
            newLocType = locTypeNr
            structPercent = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 12)))
            ' AI regimes always receive the full 100 percent.
            If game.Data.RegimeObj(game.Data.Turn).AI Then structPercent = 100
            cardValue13 = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 13)))
            locNr = game.Data.MapObj(0).HexObj(hexX, hexY).Location2
            ' A location already on the hex is converted in place; otherwise a new location is
            ' created.
            If locNr > -1 Then
                supplyMsg = "Upgraded " & game.Data.LocTypeObj(game.Data.LocObj(locNr).Type).Name & " to " & game.Data.LocTypeObj(newLocType).Name & "."
                game.Data.LocObj(locNr).Type = newLocType
                ' Structural points are reset to the percentage of the new type's maximum, while
                ' supply and fuel are added and then capped. For example, with maxSupply 1000, 50
                ' percent and 800 on hand, 800+500 gives 1300, which is capped to 1000.
                game.Data.LocObj(locNr).StructuralPts = CInt(game.Data.LocTypeObj(newLocType).StructuralPts * structPercent / 100)
                game.Data.LocObj(locNr).supply += CInt(game.Data.LocTypeObj(newLocType).maxSupply * structPercent / 100)
                game.Data.LocObj(locNr).fuel += CInt(game.Data.LocTypeObj(newLocType).maxFuel * structPercent / 100)
                If game.Data.LocObj(locNr).supply > game.Data.LocTypeObj(newLocType).maxSupply Then game.Data.LocObj(locNr).supply = game.Data.LocTypeObj(newLocType).maxSupply
                If game.Data.LocObj(locNr).fuel > game.Data.LocTypeObj(newLocType).maxFuel Then game.Data.LocObj(locNr).fuel = game.Data.LocTypeObj(newLocType).maxFuel
                ' tmp1 and tmp2 are the fuel and supply fill percentages, or -1 when the type
                ' holds none. Structure is then lowered to the higher fill percentage if that is
                ' below it. For example, structure 200 at 80 percent gives 160; with fuel 30
                ' percent and supply 50 percent the maximum is 50, so 100 replaces 160 in both the
                ' current and start-of-turn values.
                tmp1 = -1
                tmp2 = -1
                If game.Data.LocTypeObj(newLocType).maxFuel > 0 Then tmp1 = CInt(100 * game.Data.LocObj(locNr).fuel / game.Data.LocTypeObj(newLocType).maxFuel)
                If game.Data.LocTypeObj(newLocType).maxSupply > 0 Then tmp2 = CInt(100 * game.Data.LocObj(locNr).supply / game.Data.LocTypeObj(newLocType).maxSupply)
                tmp3 = Math.Max(tmp1, tmp2)
                If tmp3 > 0 Then
                    tmp4 = CInt(game.Data.LocTypeObj(newLocType).StructuralPts * tmp3 / 100)
                    If tmp4 < game.Data.LocObj(locNr).StructuralPts Then
                        game.Data.LocObj(locNr).StructuralPts = tmp4
                        game.Data.LocObj(locNr).startTurnStructuralPts = tmp4
                    End If
                End If
            Else
                supplyMsg = "Constructed " & game.Data.LocTypeObj(newLocType).Name & " on selected hex."
                ' The code takes the location just added by AddLoc2 to be at index LocCounter, and
                ' then replaces its type with the card's type.
                game.Data.AddLoc2(hexX, hexY, 0)
                locNr = game.Data.LocCounter
                game.Data.LocObj(locNr).Type = newLocType
                tmp4 = CInt(game.Data.LocTypeObj(newLocType).StructuralPts * structPercent / 100)
                game.Data.LocObj(locNr).StructuralPts = tmp4
                game.Data.LocObj(locNr).startTurnStructuralPts = tmp4
                ' Full-strength builds get supply base mode 1, and partial builds get mode 2.
                If structPercent >= 100 Then
                    game.Data.LocObj(locNr).supplyBaseMode = 1
                Else
                    game.Data.LocObj(locNr).supplyBaseMode = 2
                End If
                game.Data.LocObj(locNr).supply = CInt(game.Data.LocTypeObj(newLocType).maxSupply * structPercent / 100)
                game.Data.LocObj(locNr).fuel = CInt(game.Data.LocTypeObj(newLocType).maxFuel * structPercent / 100)
                ' Linking the location into Location2 makes a later card on this hex take the
                ' upgrade path.
                game.Data.MapObj(0).HexObj(hexX, hexY).Location2 = locNr
            End If
        End If

        ' The historical unit comes from column 8, with column 9 used when column 8 is not
        ' positive. The index is into HistoricalUnitObj, and the unit's ID is placed at 100
        ' percent with mode 0.
        If cardType = 5 Then
            histUnitNr1 = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 8)))
            histUnitNr2 = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 9)))
            If histUnitNr1 > 0 Then
                histUnitNr = histUnitNr1
            ElseIf histUnitNr2 > 0 Then
                histUnitNr = histUnitNr2
            End If
            If histUnitNr > -1 Then
                deployMsg = "Mission has been launched. "
                ' Setting HisLossCounter to -1 clears the loss table so this history entry carries
                ' no casualties. The step counter is advanced before each history write, as every
                ' history write in this method does.
                game.EditObj.HisLossCounter = -1
                game.Data.StepNr += 1
                game.HandyFunctionsObj.HistoryAddHex(hexX, hexY, 0, game.Data.Turn, 4, -1, -1, Nothing, 998, deployMsg, -1, -1, False, "", "")
                unitMsg = Helper_ExecAddHistoricalUnit2(hexX, hexY, game.Data.HistoricalUnitObj(histUnitNr).ID, 0, 100, True)
                ' The helper's text may be Nothing, so it is normalised before .Length is read.
                If IsNothing(unitMsg) Then unitMsg = ""
                If unitMsg.Length > 0 Then
                    deployMsg &= vbCrLf
                    deployMsg &= unitMsg
                End If
            End If
        End If

        ' Type 8 places a unit exactly as type 5 does; only the message text differs.
        If cardType = 8 Then
            deployUnitNr1 = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 8)))
            deployUnitNr2 = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 9)))
            If deployUnitNr1 > 0 Then
                deployUnitNr = deployUnitNr1
            ElseIf deployUnitNr2 > 0 Then
                deployUnitNr = deployUnitNr2
            End If
            If deployUnitNr > -1 Then
                deployMsg = "New Unit has been deployed. "
                game.EditObj.HisLossCounter = -1
                game.Data.StepNr += 1
                game.HandyFunctionsObj.HistoryAddHex(hexX, hexY, 0, game.Data.Turn, 4, -1, -1, Nothing, 998, deployMsg, -1, -1, False, "", "")
                deployUnitMsg = Helper_ExecAddHistoricalUnit2(hexX, hexY, game.Data.HistoricalUnitObj(deployUnitNr).ID, 0, 100, True)
                If IsNothing(deployUnitMsg) Then deployUnitMsg = ""
                If deployUnitMsg.Length > 0 Then
                    deployMsg &= vbCrLf
                    deployMsg &= deployUnitMsg
                End If
            End If
        End If

        If cardType >= 1 And cardType <= 4 Then
            planeCount = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 12)))
            origPlaneCount = planeCount
            planeDefense = 0
            ' Aircraft defence comes from column 15 for types 1 and 2, column 16 for type 3 and
            ' column 13 for type 4. attackTypeNr selects which AttackPower and HitPointsDef slot
            ' is used against the aircraft and, when bombing, by them.
            If cardType = 1 Then planeDefense = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 15)))
            If cardType = 2 Then planeDefense = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 15)))
            If cardType = 3 Then planeDefense = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 16)))
            If cardType = 4 Then planeDefense = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 13)))
            attackTypeNr = 9
            If cardType = 1 Then attackTypeNr = 9
            If cardType = 2 Then attackTypeNr = 10
            If cardType = 3 Then attackTypeNr = 8
            If cardType = 4 Then attackTypeNr = 10
            If hasWeather Then
                ' Next(66, 133) returns 66 to 132, so the flight chance is scaled to between 66
                ' and 132 percent of itself. For example, a chance of 50 with a roll of 100 gives
                ' 50, so 20 aircraft become 10. Numbers are cut only when flightChance < 100, so a
                ' full chance never loses aircraft. An airlift reaches here with 100 or 0, and 0
                ' grounds every aircraft.
                weatherPercent = CInt(flightChance * DrawMod.RandyNumber.Next(66, 133) / 100)
                tmp1 = CInt(planeCount * weatherPercent / 100)
                If tmp1 < 0 Then tmp1 = 0
                If tmp1 < planeCount And flightChance < 100 Then
                    weatherMsg = weatherMsg & "Due to weather (" & weatherName & "/" & dayName & ") only " & tmp1.ToString() & " of " & planeCount.ToString() & " aircraft managed to participate in the mission."
                    planeCount = tmp1
                    If planeCount < 1 Then weatherMsg &= vbCrLf & "The mission thus never took place."
                End If
            End If
            ' activePlanes is worn down by flak, while planeCount keeps the number that took off
            ' for percentages and messages.
            activePlanes = planeCount
            If activePlanes > 0 Then
                targetList = New SimpleList()
                ' The search box reaches 5 hexes on each side and is clipped to the map, with
                ' MapWidth and MapHeight treated as inclusive maximum indices. Both the flak scan
                ' and recon use this box.
                minX = hexX - 5
                minY = hexY - 5
                maxX = hexX + 5
                maxY = hexY + 5
                If minX < 0 Then minX = 0
                If minY < 0 Then minY = 0
                If maxX > game.Data.MapObj(0).MapWidth Then maxX = game.Data.MapObj(0).MapWidth
                If maxY > game.Data.MapObj(0).MapHeight Then maxY = game.Data.MapObj(0).MapHeight
                If activePlanes > 0 Then
                    flakPts = 0
                    For mapX = minX To maxX
                        For mapY = minY To maxY
                            ' UnitCounter and SFCount are last indices, so these loops are
                            ' inclusive.
                            For unitIdx = 0 To game.Data.MapObj(0).HexObj(mapX, mapY).UnitCounter
                                unitNr = game.Data.MapObj(0).HexObj(mapX, mapY).UnitList(unitIdx)
                                ' Only hostile units other than the current regime add flak, and
                                ' only their SFs on the target hex become bomb targets.
                                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.UnitObj(unitNr).Regime, game.Data.Turn) Then
                                    For sfIdx = 0 To game.Data.UnitObj(unitNr).SFCount
                                        sfNr = game.Data.UnitObj(unitNr).SFList(sfIdx)
                                        sfType = game.Data.SFObj(sfNr).Type
                                        qty = game.Data.SFObj(sfNr).Qty
                                        ' A unit's flak is the better of its defensive and
                                        ' offensive attack power against the aircraft type. An SF
                                        ' within its directRange adds qty times that power divided
                                        ' by distance. For example, 4 guns of power 10 at distance
                                        ' 2 add 20, and on the target hex (distance 0) they add
                                        ' 40.
                                        tmp1 = Math.Max(game.Data.SFTypeObj(sfType).AttackPowerDef(attackTypeNr), game.Data.SFTypeObj(sfType).AttackPower(attackTypeNr))
                                        If tmp1 > 0 Then
                                            tmp2 = game.Data.SFTypeObj(sfType).directRange
                                            tmp3 = game.HandyFunctionsObj.Distance(hexX, hexY, 0, mapX, mapY, 0, 5)
                                            If tmp2 >= tmp3 Then
                                                tmp4 = qty * tmp1
                                                If tmp3 > 0 Then tmp4 = CInt(tmp4 / tmp3)
                                                flakPts += tmp4
                                            End If
                                        End If
                                        ' Each target entry stores Id = SF number, Weight = qty
                                        ' times type weight (so bigger or heavier stacks are
                                        ' picked more often), Data1 = qty, Data2 = unit, Data3 =
                                        ' SF type, and Data4 = an escape tally starting at 0.
                                        ' Entries are added even when the SF has no flak.
                                        If mapX = hexX And mapY = hexY Then targetList.Add(sfNr, qty * game.Data.SFTypeObj(sfType).Weight, qty, unitNr, sfType, 0, 0, False, False)
                                    Next
                                End If
                            Next
                        Next
                    Next
                    flakPtsBase = flakPts
                    ' Flak is randomised to 33 percent fixed plus 0 to about 131 percent of 66
                    ' percent, so roughly 33 to 164 percent of the base. For example, a base of
                    ' 100 with a roll of 100 gives 33+66 = 99.
                    flakPts = CInt(flakPts * 0.33) + CInt(flakPts * 0.66 * DrawMod.RandyNumber.Next(0, 200) / 100)
                    repelledPlanes = 0
                    If flakPts > 0 And planeDefense > 0 Then
                        tmp1 = flakPts
                        ' Each round, the remaining flak hits at 50 percent strength if it covers
                        ' defence times active aircraft, or proportionally less if it does not.
                        ' The round then downs 80 percent of that share and spends defence times
                        ' planeCount from the flak. For example, flak 300, defence 10 and 20
                        ' aircraft: round 1 downs 8, leaving 12 aircraft and 100 flak. Round 2
                        ' gives 42 percent and downs 4, leaving 8, and the flak goes negative.
                        ' Because planeDefense and planeCount are positive here, the loop always
                        ' ends.
                        Do While tmp1 > 0
                            tmp2 = 0
                            If tmp1 >= planeDefense * activePlanes Then
                                tmp2 = 50
                            Else
                                tmp2 = CInt(50 * tmp1 / (planeDefense * activePlanes))
                            End If
                            tmp1 -= planeDefense * planeCount
                            activePlanes -= CInt(0.8 * activePlanes * tmp2 / 100)
                            If activePlanes < 0 Then activePlanes = 0
                        Loop
                    End If
                    ' The message reports flakPtsBase, the flak before randomisation, not the
                    ' randomised value that was used.
                    repelledPlanes = planeCount - activePlanes
                    If flakPts > 0 Then
                        flakMsg = flakPtsBase.ToString() & " Flak Points managed to repel " & repelledPlanes.ToString() & " of our " & planeCount.ToString() & " aircraft."
                        hisText = flakPtsBase.ToString() & " Flak Pts repelled " & repelledPlanes.ToString() & " of " & planeCount.ToString() & " aircraft."
                    Else
                        flakMsg = planeCount.ToString() & " aircraft participating."
                        hisText = planeCount.ToString() & " aircraft participating."
                    End If
                End If

                ' An airlift reads the drop mode from column 14 and the unit from column 8, or
                ' column 9 as fallback.
                If cardType = 4 Then
                    dropMode = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 14)))
                    dropUnitNr1 = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 8)))
                    dropUnitNr2 = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 9)))
                    If dropUnitNr1 > 0 Then
                        dropUnitNr = dropUnitNr1
                    ElseIf dropUnitNr2 > 0 Then
                        dropUnitNr = dropUnitNr2
                    End If
                    If dropUnitNr > -1 AndAlso activePlanes > 0 Then
                        ' The share of troops landed equals the share of aircraft that survived
                        ' flak; for example, 8 of 20 gives 40 percent. That percentage and the
                        ' drop mode go to the helper, which is called with False here, unlike
                        ' types 5 and 8.
                        tmp4 = CInt(100 * activePlanes / planeCount)
                        If hisText.Length > 0 Then hisText &= ". "
                        hisText = hisText & "Airlift dropped " & tmp4.ToString() & "% of troops."
                        deployMsg = "We managed to get " & tmp4.ToString() & " % of our troops to the jump site."
                        game.EditObj.HisLossCounter = -1
                        game.Data.StepNr += 1
                        game.HandyFunctionsObj.HistoryAddHex(hexX, hexY, 0, game.Data.Turn, 4, -1, -1, Nothing, 14, hisText, -1, -1, False, "", "")
                        dropMsg = Helper_ExecAddHistoricalUnit2(hexX, hexY, game.Data.HistoricalUnitObj(dropUnitNr).ID, dropMode, tmp4, False)
                        If IsNothing(dropMsg) Then dropMsg = ""
                        If dropMsg.Length > 0 Then
                            deployMsg &= vbCrLf
                            deployMsg &= dropMsg
                        End If
                    End If
                End If

                If cardType = 3 Then
                    ' Recon reads its points per aircraft from column 13, its range from column 14
                    ' and its divider from column 15.
                    reconPerPlane = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 13)))
                    reconRange = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 14)))
                    reconDivider = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 15)))
                    If activePlanes > 0 Then
                        tmp4 = 0
                        tmp5 = 0
                        For mapX = minX To maxX
                            For mapY = minY To maxY
                                ' Every hex in the box within reconRange gets recon points per
                                ' aircraft times surviving aircraft, divided by reconDivider once
                                ' per hex of distance with rounding at each step. For example, 10
                                ' times 8 = 80 with divider 2 at distance 3 gives 40, 20 and then
                                ' 10. A divider below 1 means no falloff, and the box limits the
                                ' reach to 5 hexes.
                                tmp1 = game.HandyFunctionsObj.Distance(hexX, hexY, 0, mapX, mapY, 0, 5)
                                If tmp1 <= reconRange Then
                                    tmp2 = reconPerPlane * activePlanes
                                    If tmp1 > 0 Then
                                        For i = 1 To tmp1
                                            If reconDivider >= 1 Then tmp2 = CInt(tmp2 / reconDivider)
                                        Next
                                    End If
                                    If tmp2 > tmp4 Then tmp4 = tmp2
                                    tmp5 += 1
                                    ' The points go to both MaxRecon and the current regime's
                                    ' ReconPts on the hex. tmp4 keeps the highest per-hex amount
                                    ' and tmp5 counts the hexes reached, both for the message.
                                    game.Data.MapObj(0).HexObj(mapX, mapY).MaxRecon += tmp2
                                    game.Data.MapObj(0).HexObj(mapX, mapY).ReconPts(game.Data.Turn) += tmp2
                                End If
                            Next
                        Next
                        If hisText.Length > 0 Then hisText &= ". "
                        hisText = hisText & "Air Recon did upto " & tmp4.ToString() & " recon on " & tmp5.ToString() & " hexes."
                        reconMsg = "We managed to get up to " & tmp4.ToString() & " Recon Points on " & tmp5.ToString() & " hexes."
                        game.EditObj.HisLossCounter = -1
                        game.Data.StepNr += 1
                        game.HandyFunctionsObj.HistoryAddHex(hexX, hexY, 0, game.Data.Turn, 4, -1, -1, Nothing, 14, hisText, -1, -1, False, "", "")
                    End If
                End If

                If cardType = 2 Then
                    ' Supply reads its supply per aircraft from column 13, fuel per aircraft from
                    ' column 14 and dispersal range from column 16.
                    supplyPerPlane = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 13)))
                    fuelPerPlane = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 14)))
                    supplyRange = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 16)))
                    If activePlanes > 0 Then
                        tmp4 = 0
                        tmp5 = 0
                        ' The totals scale with aircraft that survived flak, and the message
                        ' states them before dispersal. Helper_ExecGiveSupplyDisperse2 spreads
                        ' them over supplyRange around the hex, and its text is appended when it
                        ' has any.
                        tmp4 = supplyPerPlane * activePlanes
                        tmp5 = fuelPerPlane * activePlanes
                        If hisText.Length > 0 Then hisText &= ". "
                        hisText = hisText & "Air Supply delivered " & tmp4.ToString() & " supply and " & tmp5.ToString() & " fuel."
                        supplyMsg = "We managed to get " & tmp4.ToString() & " Supplies and " & tmp5.ToString() & " Fuel to the Hex."
                        supplyResult = Helper_ExecGiveSupplyDisperse2(hexX, hexY, tmp4, tmp5, supplyRange, "")
                        If IsNothing(supplyResult) Then supplyResult = ""
                        If supplyResult.Length > 0 Then
                            supplyMsg &= vbCrLf
                            supplyMsg &= supplyResult
                        End If
                        game.EditObj.HisLossCounter = -1
                        game.Data.StepNr += 1
                        game.HandyFunctionsObj.HistoryAddHex(hexX, hexY, 0, game.Data.Turn, 4, -1, -1, Nothing, 40, hisText, -1, -1, False, "", "")
                    End If
                End If

                If cardType = 1 Then
                    ' Airstrikes read kill power from column 13, armour kill power from column 14,
                    ' structural damage per aircraft from column 16 and traffic per aircraft from
                    ' column 17. Target hiding comes from the hex landscape's HidePts.
                    killPower = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 13)))
                    killPowerArmour = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 14)))
                    structuralPerPlane = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 16)))
                    trafficPerPlane = CInt(Val(game.Data.StringListObj(cardListSlot).GetData(0, cardNr, 17)))
                    hidePts = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType).HidePts
                    strikesLeft = activePlanes
                    If strikesLeft > 0 Then
                        Do While strikesLeft > 0
                            strikesLeft -= 1
                            ' Each surviving aircraft makes one strike, picking a target by Weight
                            ' with a seed built from round, hex coordinates and strikes left. The
                            ' pick is therefore repeatable for the same hex in the same round, and
                            ' -1 means nothing could be picked.
                            tmp4 = targetList.GetRandomSlotbasedOnWeightWithSeed(game.Data.Round * (hexX * hexY) + strikesLeft)
                            If tmp4 > -1 Then
                                sfNr = targetList.Id(tmp4)
                                qty = targetList.Data1(tmp4)
                                unitNr = targetList.Data2(tmp4)
                                sfType = targetList.Data3(tmp4)
                                stackPercent = game.HandyFunctionsObj.GetStackPercent(unitNr)
                                ' tmp1 is the hit points of the whole stack, at least 1. tmp2 is
                                ' the per-mille share of the stack killed, using armour kill power
                                ' for unit groups 3 to 5 and capped at 1000. tmp3 is that share of
                                ' qty, rounded down. For example, qty 10 at 20 hit points gives
                                ' 200; kill power 50 gives 250 per mille, and 10×250/1000 = 2.5
                                ' becomes 2 kills.
                                tmp1 = game.Data.SFTypeObj(sfType).HitPointsDef(attackTypeNr) * qty
                                If tmp1 < 1 Then tmp1 = 1
                                If game.Data.SFTypeObj(sfType).UnitGroup >= 3 And game.Data.SFTypeObj(sfType).UnitGroup <= 5 Then
                                    tmp2 = CInt(1000 * killPowerArmour / tmp1)
                                Else
                                    tmp2 = CInt(1000 * killPower / tmp1)
                                End If
                                If tmp2 > 1000 Then tmp2 = 1000
                                tmp3 = CInt(Math.Floor(qty * tmp2 / 1000))
                                ' When the share rounds to zero, a single kill still happens when
                                ' a roll of 0 to 999 is at most tmp2×qty. For example, qty 1 with
                                ' 200 hit points and kill power 50 gives tmp2 = 250, about a 25
                                ' percent chance.
                                If tmp2 > 0 And tmp3 = 0 AndAlso DrawMod.RandyNumber.Next(0, 1000) <= tmp2 * qty Then tmp3 += 1
                                If tmp3 > 0 Then
                                    ' qty is the entry's remaining count, which can differ from
                                    ' the SF's live Qty, so the kills are capped by the live
                                    ' value.
                                    If tmp3 > game.Data.SFObj(sfNr).Qty Then tmp3 = game.Data.SFObj(sfNr).Qty
                                    tmp7 = 0
                                    ' Each potential kill is avoided (tmp7) when either of two
                                    ' hide rolls against hidePts succeeds, a stack roll beats
                                    ' stackPercent, or a flat 10 percent roll passes.
                                    For i = 1 To tmp3
                                        If DrawMod.RandyNumber.Next(0, 100) < hidePts Then
                                            tmp7 += 1
                                        ElseIf DrawMod.RandyNumber.Next(0, 100) < hidePts Then
                                            tmp7 += 1
                                        ElseIf DrawMod.RandyNumber.Next(0, 100) / 100 * game.Data.RuleVar(30) - CInt(game.Data.RuleVar(30) / 2) > stackPercent Then
                                            tmp7 += 1
                                        ElseIf DrawMod.RandyNumber.Next(0, 100) < 10 Then
                                            tmp7 += 1
                                        End If
                                    Next
                                    If tmp3 > 0 Then
                                        ' Readiness and morale damage use hits minus half the
                                        ' avoided ones, as a per-mille share of the live Qty. When
                                        ' both rolls pass, readiness drops to 80 percent and
                                        ' morale to 90 percent, rounded up.
                                        tmp8 = tmp3 - CInt(Math.Floor(tmp7 / 2))
                                        rdnChance = CInt(1000 * tmp8 / game.Data.SFObj(sfNr).Qty)
                                        morChance = CInt(1000 * tmp8 / game.Data.SFObj(sfNr).Qty)
                                        If DrawMod.RandyNumber.Next(3, 100) < game.Data.SFObj(sfNr).Rdn AndAlso rdnChance > DrawMod.RandyNumber.Next(0, 1000) Then game.Data.SFObj(sfNr).Rdn = CInt(Math.Ceiling(game.Data.SFObj(sfNr).Rdn * 0.8))
                                        If DrawMod.RandyNumber.Next(1, 100) < game.Data.SFObj(sfNr).Mor AndAlso morChance > DrawMod.RandyNumber.Next(0, 1000) Then game.Data.SFObj(sfNr).Mor = CInt(Math.Ceiling(game.Data.SFObj(sfNr).Mor * 0.9))
                                    End If
                                    ' Only unavoided hits remain. The whole remainder then escapes
                                    ' on one roll with a chance of Xp+15, capped at 60, plus
                                    ' hidePts/3, capped at 80. For example, Xp 30 and hide 30 give
                                    ' 45+10 = 55 percent.
                                    tmp3 -= tmp7
                                    If tmp3 > 0 Then
                                        escapeChance = game.Data.SFObj(sfNr).Xp
                                        escapeChance += 15
                                        If escapeChance > 60 Then escapeChance = 60
                                        escapeChance += CInt(hidePts / 3)
                                        If escapeChance > 80 Then escapeChance = 80
                                        If DrawMod.RandyNumber.Next(0, 100) < escapeChance Then
                                            ' Escaped troops leave the entry's count and weight so
                                            ' later strikes are less likely to pick them. They are
                                            ' parked in Data4 and restored after the loop, and the
                                            ' SF itself is untouched.
                                            targetList.Data1(tmp4) = targetList.Data1(tmp4) - tmp3
                                            targetList.Weight(tmp4) = targetList.Weight(tmp4) - tmp3 * game.Data.SFTypeObj(sfType).Weight
                                            targetList.Data4(tmp4) = targetList.Data4(tmp4) + tmp3
                                        Else
                                            ' Kills are recorded in destroyedList under the SF
                                            ' type and taken off both the target entry and the
                                            ' live SF Qty.
                                            destroyedList.AddWeight(sfType, tmp3, 0, 0, 0, 0, 0, True, False, False)
                                            targetList.Data1(tmp4) = targetList.Data1(tmp4) - tmp3
                                            targetList.Weight(tmp4) = targetList.Weight(tmp4) - tmp3 * game.Data.SFTypeObj(sfType).Weight
                                            game.Data.SFObj(sfNr).Qty = game.Data.SFObj(sfNr).Qty - tmp3
                                        End If
                                    End If
                                End If
                            End If
                        Loop
                        ' Escaped troops are returned to each entry's count, so the loss table
                        ' below sees every survivor.
                        For i = 0 To targetList.Counter
                            targetList.Data1(i) += targetList.Data4(i)
                            targetList.Data4(i) = 0
                        Next
                        ' Weight is overwritten with the SF number so SortHighSpeed orders entries
                        ' by number, and emptied SFs are removed from the highest number down.
                        ' Removal waits until all strikes are done, so no SF is removed while the
                        ' strike loop still refers to it.
                        For i = 0 To targetList.Counter
                            targetList.Weight(i) = targetList.Id(i)
                        Next
                        targetList.SortHighSpeed()
                        For i = targetList.Counter To 0 Step -1
                            sfNr = targetList.Id(i)
                            If game.Data.SFObj(sfNr).Qty < 1 Then game.Data.RemoveSF(sfNr)
                        Next
                        ' The history list is found by taking RuleVar(485) as a string list ID.
                        ' When it exists, one row is written for the attacking regime and one for
                        ' the hex's owner.
                        historyListSlot = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(485)))
                        If historyListSlot > -1 Then
                            defRegime = game.Data.MapObj(0).HexObj(hexX, hexY).Regime
                            attRegime = game.Data.Turn
                            game.Data.StringListObj(historyListSlot).AddRowWithData(attRegime.ToString(), hexX.ToString(), hexY.ToString(), "2", attRegime.ToString(), defRegime.ToString(), "1", game.Data.Round.ToString(), game.Data.Turn.ToString(), "Airstrike delivered", "", "", "", "", "", "", "", "", "", "", "")
                            game.Data.StringListObj(historyListSlot).AddRowWithData(defRegime.ToString(), hexX.ToString(), hexY.ToString(), "2", attRegime.ToString(), defRegime.ToString(), "1", game.Data.Round.ToString(), game.Data.Turn.ToString(), "Suffered airstrike", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If
                    If structuralPerPlane > 0 And activePlanes > 0 Then
                        ' Structural damage is the per-aircraft value times a random 0 to
                        ' activePlanes inclusive, so it can be 0; for example, 5 × 3 = 15.
                        tmp1 = structuralPerPlane * DrawMod.RandyNumber.Next(0, activePlanes + 1)
                        ExecDoStructuralDammage(hexX, hexY, tmp1, 0, "")
                        structuralMsg = "Air attack caused " & tmp1.ToString() & " structural damage."
                        If hisText.Length > 0 Then hisText &= ". "
                        hisText = hisText & tmp1.ToString() & " struc. damage."
                    End If
                    ' Traffic points go to each side of the target hex that has a road and an
                    ' on-map neighbour, using the same random scaling, and then to slot 6.
                    If trafficPerPlane > 0 And activePlanes > 0 Then
                        tmp1 = trafficPerPlane * DrawMod.RandyNumber.Next(0, activePlanes + 1)
                        For i = 1 To 6
                            neighbourCoord = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, i)
                            If neighbourCoord.onmap AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(i - 1) > -1 Then
                                game.Data.MapObj(0).HexObj(hexX, hexY).LISpoints(i - 1) += tmp1
                            End If
                        Next
                        ' With Product 6 or higher and RuleVar(487) between 1 and 99, slot 6 is
                        ' kept in the owning regime's LisPoints array. That array is reallocated
                        ' and zeroed when it is smaller than the map. A hex with no owner (-1)
                        ' gets no slot-6 points on this path.
                        If game.Data.Product >= 6 And game.Data.RuleVar(487) > 0 And game.Data.RuleVar(487) < 100 Then
                            tmp2 = game.Data.MapObj(0).HexObj(hexX, hexY).Regime
                            If tmp2 > -1 Then
                                If game.Data.RegimeObj(tmp2).LisPoints.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Or game.Data.RegimeObj(tmp2).LisPoints.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
                                    ReDim game.Data.RegimeObj(tmp2).LisPoints(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6)
                                    For mapX = 0 To game.Data.MapObj(0).MapWidth
                                        For mapY = 0 To game.Data.MapObj(0).MapHeight
                                            For i = 0 To 6
                                                game.Data.RegimeObj(tmp2).LisPoints(mapX, mapY, i) = 0
                                            Next
                                        Next
                                    Next
                                End If
                                game.Data.RegimeObj(tmp2).LisPoints(hexX, hexY, 6) += tmp1
                            End If
                        Else
                            game.Data.MapObj(0).HexObj(hexX, hexY).LISpoints(6) += tmp1
                        End If
                        trafficMsg = "Air attack caused " & tmp1.ToString() & " traffic points on enemy hex."
                        If hisText.Length > 0 Then hisText &= ". "
                        hisText = hisText & tmp1.ToString() & " traffic pts increase."
                    End If
                    ' The casualty table for the history entry is rebuilt: each HisLoss array is
                    ' reset to one slot with the counter at -1, then grown one row at a time.
                    game.Data.StepNr += 1
                    hisNeighbours = New Neighbours()
                    game.EditObj.HisLossCounter = -1
                    ReDim game.EditObj.HisLossAttacker(0)
                    ReDim game.EditObj.HisLossDEAD(0)
                    ReDim game.EditObj.HisLossOK(0)
                    ReDim game.EditObj.HisLossSFType(0)
                    game.EditObj.HisRegimeWon = -1
                    game.EditObj.HisLossAttReg = game.Data.Turn
                    game.EditObj.HisLossDefReg = game.Data.MapObj(0).HexObj(hexX, hexY).Regime
                    ' Each destroyed type gets one row: DEAD is the killed count, and OK is the
                    ' sum of surviving counts in every target entry of that type. Those entries
                    ' are removed so they are not counted again.
                    For i = 0 To destroyedList.Counter
                        game.EditObj.HisLossCounter += 1
                        ReDim Preserve game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter)
                        ReDim Preserve game.EditObj.HisLossDEAD(game.EditObj.HisLossCounter)
                        ReDim Preserve game.EditObj.HisLossOK(game.EditObj.HisLossCounter)
                        ReDim Preserve game.EditObj.HisLossSFType(game.EditObj.HisLossCounter)
                        game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter) = 0
                        game.EditObj.HisLossSFType(game.EditObj.HisLossCounter) = destroyedList.Id(i)
                        game.EditObj.HisLossDEAD(game.EditObj.HisLossCounter) = destroyedList.Weight(i)
                        tmp1 = 0
                        For listIdx = targetList.Counter To 0 Step -1
                            If targetList.Data3(listIdx) = destroyedList.Id(i) Then
                                If targetList.Data1(listIdx) > 0 Then
                                    tmp1 += targetList.Data1(listIdx)
                                    targetList.RemoveNr(listIdx)
                                Else
                                    targetList.RemoveNr(listIdx)
                                End If
                            End If
                        Next
                        game.EditObj.HisLossOK(game.EditObj.HisLossCounter) = tmp1
                    Next
                    ' The remaining entries are grouped by SF type into rows with only OK counts.
                    ' The For bound is fixed when the loop starts, but RemoveNr shrinks the list,
                    ' so the explicit exit stops i from passing the new end.
                    For i = 0 To targetList.Counter
                        If i > targetList.Counter Then Exit For
                        game.EditObj.HisLossCounter += 1
                        ReDim Preserve game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter)
                        ReDim Preserve game.EditObj.HisLossDEAD(game.EditObj.HisLossCounter)
                        ReDim Preserve game.EditObj.HisLossOK(game.EditObj.HisLossCounter)
                        ReDim Preserve game.EditObj.HisLossSFType(game.EditObj.HisLossCounter)
                        game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter) = 0
                        game.EditObj.HisLossSFType(game.EditObj.HisLossCounter) = targetList.Data3(i)
                        tmp1 = targetList.Data1(i)
                        For listIdx = targetList.Counter To i + 1 Step -1
                            If targetList.Data3(listIdx) = targetList.Data3(i) Then
                                tmp1 += targetList.Data1(listIdx)
                                targetList.RemoveNr(listIdx)
                            End If
                        Next
                        game.EditObj.HisLossOK(game.EditObj.HisLossCounter) = tmp1
                    Next
                    game.HandyFunctionsObj.HistoryAddHex(hexX, hexY, 0, game.Data.Turn, 4, -1, -1, hisNeighbours, 14, hisText, -1, -1, False, "", "")
                    ' The airstrike's history entry is now written, and the player message is
                    ' built after the branches.
                    msgText = ""
                End If
            Else
                ' When no aircraft are left after weather, only the weather text is posted, with
                ' no picture. The cost is refunded, the card is passed to
                ' ExecHardcodedDC_OperationalCard_Assign, and the logic rows are skipped.
                msgText = weatherMsg
                ExecSetMessageNameAndGroup("", 0, 1, 0, "")
                GenericAddMessage(game.Data.Turn, -1, -1, -1, msgText, False)
                game.Data.RegimeObj(game.Data.Turn).ResPts += resPtsCost
                ExecHardcodedDC_OperationalCard_Assign("vr_operational", cardNr)
                Exit Sub
            End If
        End If

        msgText = ""
        logicMsg = ""
        afterMsg = ""
        logicPicNr = -1
        logicSound = ""
        ' Every logic row whose column 0 equals cardNr is checked, so several rows can apply.
        ' Columns 1 to 6 hold the check, set string, message text, trailing text, picture and
        ' sound. The loop runs up to Length inclusive.
        For i = 0 To game.Data.StringListObj(cardLogicListSlot).Length
            rowCardNr = CInt(Val(game.Data.StringListObj(cardLogicListSlot).Data(i, 0)))
            If rowCardNr = cardNr Then
                checkLogic = game.Data.StringListObj(cardLogicListSlot).Data(i, 1)
                setLogic = game.Data.StringListObj(cardLogicListSlot).Data(i, 2)
                logicText = game.Data.StringListObj(cardLogicListSlot).Data(i, 3)
                afterText = game.Data.StringListObj(cardLogicListSlot).Data(i, 4)
                picText = game.Data.StringListObj(cardLogicListSlot).Data(i, 5)
                soundText = game.Data.StringListObj(cardLogicListSlot).Data(i, 6)
                logicResult = 1
                ' A check string of one character or less counts as empty, and an empty check
                ' always passes.
                If checkLogic.Length > 1 Then
                    logicResult = CheckLogicStringStart(game.Data.StringListObj(logicListSlot1).ID, game.Data.StringListObj(logicListSlot2).ID, checkLogic, 0, Nothing)
                End If
                If logicResult = 1 Then
                    If setLogic.Length > 1 Then ExecSetLogic(game.Data.StringListObj(logicListSlot1).ID, game.Data.StringListObj(logicListSlot2).ID, setLogic, 0, "")
                    If logicText.Length > 1 Then
                        If logicMsg.Length > 0 Then logicMsg &= vbCrLf
                        logicMsg &= logicText
                    End If
                    If afterText.Length > 1 Then
                        If afterMsg.Length > 0 Then afterMsg &= vbCrLf
                        afterMsg &= afterText
                    End If
                    ' A picture needs a positive number, and the last passing row with a picture
                    ' or sound wins.
                    If picText.Length > 0 AndAlso CInt(Val(picText)) > 0 Then logicPicNr = CInt(Val(picText))
                    If soundText.Length > 1 Then logicSound = soundText
                End If
            End If
        Next
        ' A picture or sound from the logic rows replaces the one chosen from the card type.
        If logicPicNr > -1 Then eventPicNr = logicPicNr
        If logicSound.Length > 1 Then soundName = logicSound
        ' The parts are joined in a fixed order: logic text, weather, flak, recon, deploy, supply
        ' or location, structural, bridge, traffic, destroyed units, then trailing text.
        If logicMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= logicMsg
        End If
        If weatherMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= weatherMsg
        End If
        If flakMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= flakMsg
        End If
        If reconMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= reconMsg
        End If
        If deployMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= deployMsg
        End If
        If supplyMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= supplyMsg
        End If
        If structuralMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= structuralMsg
        End If
        If bridgeMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= bridgeMsg
        End If
        If trafficMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= trafficMsg
        End If
        ' Destroyed types are joined with commas and " and " before the last, as in "A, B and C".
        ' This part always starts a new line, even when nothing precedes it.
        If Not IsNothing(destroyedList) AndAlso destroyedList.Counter > -1 Then
            msgText &= vbCrLf
            msgText &= "Destroyed: "
            For i = 0 To destroyedList.Counter
                If i > 0 And Not (destroyedList.Counter = i) Then msgText &= ", "
                If i > 0 And destroyedList.Counter = i Then msgText &= " and "
                ' The count shown is kills times the type's Ratio; for example, 3 kills with Ratio
                ' 10 show as "30x" and the name.
                msgText = msgText & (destroyedList.Weight(i) * game.Data.SFTypeObj(destroyedList.Id(i)).Ratio).ToString() & "x " & game.Data.SFTypeObj(destroyedList.Id(i)).Name
            Next
            msgText &= "."
        End If
        If afterMsg.Length > 0 Then
            If msgText.Length > 0 Then msgText &= vbCrLf
            msgText &= afterMsg
        End If
        ' The sound file is read from the sound folder under AppPath and plays only when sound is
        ' switched on.
        If game.EditObj.SoundOn And soundName.Length > 1 Then SoundMod.PlayAWave(game.AppPath & "sound/" & soundName, game.EditObj, False, 0)
        ExecSetMessageNameAndGroup("", 0, 1, 0, "")
        ' The combined message goes to the current regime with the chosen picture.
        GenericAddMessage(game.Data.Turn, -1, -1, eventPicNr, msgText, False)
    End Sub
End Class
