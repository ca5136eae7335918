' Runs a per-round weather model for map 0. Its inputs are string lists and library variables from
' a weather library. Each hex's snow, remaining snow, water and version values are copied into
' four grids. On the first round or in mode 1 the grids are reset and seeded by height. In mode 2
' they are advanced by day-type cycles, seeded dice rolls, scheduled days and forced daily
' changes, then reclassified into a version per hex. The version then rewrites landscape and road
' types, rule variables take weather modifiers, and grids and types are written back; mode 2 also
' forecasts six rounds, messages human regimes, picks landscape graphics and refreshes recon.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Mode 3 is also handled: it zeroes the grids and sets every hex version to 10, and skips all
    ''' rolls and the weather map pass. It still runs the terrain, road and modifier passes, writes
    ''' the grids back and clears rule variable 470. It does not store the type library variables.
    ''' </summary>
    Public Sub ExecHardcodedDC_VRWeatherLibrary(ByVal libName As String, ByVal mode As Integer)
        ' mode = 1 : Setup Hardcoded version, initial temperature and weather type settings etc.
        ' mode = 2 : Startup and update temperature and weather type etc.

        Dim i As Integer
        Dim d As Integer

        Dim temp1 As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim temp4 As Integer
        Dim temp5 As Integer
        Dim temp6 As Integer
        Dim temp7 As Integer
        Dim temp8 As Integer
        Dim temp9 As Integer

        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim stemp As Integer
        Dim stemp1 As Integer
        Dim stemp2 As Integer
        Dim stemp3 As Integer
        Dim heightLevel As Integer
        Dim hexTemperature As Integer
        Dim hexTemperature2 As Integer
        Dim temptemp As Integer

        Dim arraySize As Integer
        Dim arrayday As Integer
        Dim arrayz() As Integer
        Dim arrayd() As Integer
        Dim arraytemp() As Integer

        Dim tempArray1(,) As Integer
        Dim tempArray2(,) As Integer
        Dim tempArray3(,) As Integer
        Dim tempArray4(,) As Integer

        Dim onRailsChance As Integer
        Dim onRailsChanceIncreasePerRound As Integer
        Dim checkNonOnRailsChanceArray As Boolean
        Dim foundMatch As Boolean
        Dim nonOnRailsCounter As Integer
        Dim onRailsCounter As Integer
        Dim backupSeed As System.Random
        Dim daySeed As System.Random
        Dim backupSeed2 As System.Random
        Dim logicRandom As System.Random

        Dim snowLibVar As Integer
        Dim snowRemainLibVar As Integer
        Dim waterLibVar As Integer
        Dim versionLibVar As Integer
        Dim recentSnow As Integer
        Dim debstr As String
        Dim tempstr1 As String
        Dim tempstr2 As String
        Dim tempstr3 As String
        Dim logicStr1 As String
        Dim logicStr2 As String

        Dim available As Integer
        Dim gfxAvailable As Integer
        Dim gfxMatch As Integer

        Dim weatherModifier1 As Single
        Dim weatherModifier2 As Single
        Dim weatherModifier3 As Single

        Dim newGfxArray As Integer
        Dim newGfxX As Integer
        Dim newGfxY As Integer

        Dim logicList1 As Integer
        Dim logicList2 As Integer

        Dim initialTemperatureArray As Integer
        Dim startDayTypeArray As Integer
        Dim startTemperatureArray As Integer
        Dim startWeatherArray As Integer
        Dim specificDayArray As Integer
        Dim dailyForcedArray As Integer
        Dim hardcodedWeatherMapArray As Integer
        Dim terrainTransitionArray As Integer
        Dim roadTransitionArray As Integer
        Dim dayTypeDescriptionArray As Integer
        Dim temperatureTypeDescriptionArray As Integer
        Dim weatherTypeDescriptionArray As Integer
        Dim modifierArray As Integer

        Dim levelsForTemperatureShift As Integer
        Dim levelOffset As Integer
        Dim initialTemperatureType As Integer
        Dim initialWeatherType As Integer
        Dim initialDayType As Integer

        Dim temperatureType As Integer
        Dim weatherType As Integer
        Dim dayType As Integer

        ' Getting variables and arrays 
        initialTemperatureArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 1, 0, 0))
        ' Each list is fetched by its position in the named library through CheckStringlistID and
        ' held as an index into game.Data.StringListObj. Every later read goes through these
        ' indices, so the positions must match the library layout.
        startDayTypeArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 2, 0, 0))
        startTemperatureArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 3, 0, 0))
        startWeatherArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 4, 0, 0))
        specificDayArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 5, 0, 0))
        dailyForcedArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 6, 0, 0))
        hardcodedWeatherMapArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))
        terrainTransitionArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 15, 0, 0))
        roadTransitionArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 8, 0, 0))
        dayTypeDescriptionArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))
        temperatureTypeDescriptionArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))
        weatherTypeDescriptionArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 11, 0, 0))
        modifierArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 14, 0, 0))

        ' The two logic lists always come from vr_logic_lib whatever libName is. They are only
        ' used to evaluate the optional logic strings on scheduled-day rows.
        logicList1 = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0))))
        logicList2 = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0))))

        ' These hex library variable indices name the per-hex values that the four grids mirror:
        ' snow, remaining snow, water and version.
        snowLibVar = game.Data.FindLibVar("Snow", libName)
        snowRemainLibVar = game.Data.FindLibVar("SnowRemain", libName)
        waterLibVar = game.Data.FindLibVar("Water", libName)
        versionLibVar = game.Data.FindLibVar("Version", libName)
        recentSnow = game.Data.FindLibVar("RecentSnow", libName)

        ' Values are read as text and converted with Val, so a non-numeric value becomes 0.
        initialTemperatureType = CInt(Val(CheckLibVarGlobal(libName, "initialTemperatureType", 0, 0)))
        initialWeatherType = CInt(Val(CheckLibVarGlobal(libName, "initialWeatherType", 0, 0)))
        levelsForTemperatureShift = CInt(Val(CheckLibVarGlobal(libName, "levelsForTemperatureShift", 0, 0)))
        levelOffset = CInt(Val(CheckLibVarGlobal(libName, "levelOffset", 0, 0)))
        temperatureType = CInt(Val(CheckLibVarGlobal(libName, "temperatureType", 0, 0)))
        weatherType = CInt(Val(CheckLibVarGlobal(libName, "weatherType", 0, 0)))
        dayType = CInt(Val(CheckLibVarGlobal(libName, "dayType", 0, 0)))
        initialDayType = CInt(Val(CheckLibVarGlobal(libName, "initialDayType", 0, 0)))

        ' This is the divisor in the hex temperature formula, so zero or negative settings fall
        ' back to 2.
        If levelsForTemperatureShift < 1 Then levelsForTemperatureShift = 2

        ' VB array bounds are inclusive, so each grid holds MapWidth+1 by MapHeight+1 cells,
        ' matching the 0-to-MapWidth and 0-to-MapHeight loops used throughout. The first index is
        ' the x column.
        ReDim tempArray1(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tempArray2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tempArray3(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tempArray4(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' The seed comes only from game id, round and turn, so calling this again in the same
        ' round and turn replays the same rolls. The forecast builds its day seeds with the same
        ' formula for later rounds.
        backupSeed = New System.Random(game.Data.GameID * (game.Data.Round + 1) + 6700 + game.Data.Turn * 1119)

        ' Rule variable 491 is cleared and then set to 1 only when a library matching VR Weather
        ' Library in lower case is loaded at version 9 or higher. It gates the landscape graphics
        ' pass at the end.
        game.Data.RuleVar(491) = 0
        stemp = game.Data.FindLibraryLowCase("VR Weather Library".ToLower)
        If stemp > -1 Then
            If game.Data.LibraryObj(stemp).version >= 9 Then
                game.Data.RuleVar(491) = 1
            End If
        End If

        ' All weather changes happen on these working copies and are written back to the hexes in
        ' one pass near the end, so no hex is read half-updated.
        For y = 0 To game.Data.MapObj(0).MapWidth
            For z = 0 To game.Data.MapObj(0).MapHeight
                tempArray1(y, z) = game.Data.MapObj(0).HexObj(y, z).GetHexLibVarValue(snowLibVar)
                tempArray2(y, z) = game.Data.MapObj(0).HexObj(y, z).GetHexLibVarValue(snowRemainLibVar)
                tempArray3(y, z) = game.Data.MapObj(0).HexObj(y, z).GetHexLibVarValue(waterLibVar)
                tempArray4(y, z) = game.Data.MapObj(0).HexObj(y, z).GetHexLibVarValue(versionLibVar)
            Next z
        Next y

        ' Mode 3 discards stored values and marks every hex as version 10. Because the weather map
        ' pass is skipped in mode 3, that version survives into the terrain and road passes.
        If mode = 3 Then
            For y = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    tempArray1(y, z) = 0
                    tempArray2(y, z) = 0
                    tempArray3(y, z) = 0
                    tempArray4(y, z) = 10
                Next z
            Next y
        End If

        ' Setting everything pretty etc at the start of the game (initial temperature and such)
        If mode <> 3 And (game.Data.Round = 1 Or mode = 1) Then
            ' Seeding runs in mode 1 and on round 1 in mode 2, never in mode 3. Grids are zeroed
            ' first, so stored values are discarded, and the current types restart from the
            ' initial library variables.
            For y = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    tempArray1(y, z) = 0
                    tempArray2(y, z) = 0
                    tempArray3(y, z) = 0
                    tempArray4(y, z) = 0
                Next z
            Next y

            temperatureType = initialTemperatureType
            weatherType = initialWeatherType

            ' Each row adds its amounts to every hex whose height level lies in its inclusive
            ' range, and overlapping rows add up. A hex at level 3 covered by rows 0-3 and 2-5
            ' receives both rows' snow. The version grid stays 0 here and is set later by the
            ' weather map pass.
            For x = 0 To game.Data.StringListObj(initialTemperatureArray).Length
                temp1 = CInt(Val(game.Data.StringListObj(initialTemperatureArray).Data(x, 0))) 'minHeight
                temp2 = CInt(Val(game.Data.StringListObj(initialTemperatureArray).Data(x, 1))) 'maxHeight
                temp3 = CInt(Val(game.Data.StringListObj(initialTemperatureArray).Data(x, 2))) ' snow
                temp4 = CInt(Val(game.Data.StringListObj(initialTemperatureArray).Data(x, 3))) ' remaining snow
                temp5 = CInt(Val(game.Data.StringListObj(initialTemperatureArray).Data(x, 4))) ' water

                For y = 0 To game.Data.MapObj(0).MapWidth
                    For z = 0 To game.Data.MapObj(0).MapHeight
                        heightLevel = game.Data.MapObj(0).HexObj(y, z).HeightLevel

                        If heightLevel >= temp1 And heightLevel <= temp2 Then
                            tempArray1(y, z) += temp3
                            tempArray2(y, z) += temp4
                            tempArray3(y, z) += temp5
                        End If
                    Next z
                Next y
            Next x
        End If

        If mode = 2 Then
            ' A row is (cycle length, phase, day type) and matches when (Round + length +
            ' initialDayType) Mod length equals the phase; the first match wins. With length 4,
            ' phase 1 and initialDayType 0 in round 5, (5+4+0) Mod 4 = 1, so that row applies.
            ' Adding the length leaves the remainder unchanged for non-negative sums.
            For x = 0 To game.Data.StringListObj(startDayTypeArray).Length 'Yes I know it should be  '.Length - 1' but for one weird reason that doesn't work here.
                temp1 = CInt(Val(game.Data.StringListObj(startDayTypeArray).Data(x, 0)))
                temp2 = CInt(Val(game.Data.StringListObj(startDayTypeArray).Data(x, 1)))
                temp3 = CInt(Val(game.Data.StringListObj(startDayTypeArray).Data(x, 2)))

                ' If no row matches, dayType keeps the value read from the library variable.
                If (game.Data.Round + temp1 + initialDayType) Mod temp1 = temp2 Then
                    dayType = temp3
                    Exit For
                End If
            Next x
        End If

        If mode = 2 Then
            ' Rows are (day type, current temperature type, percent, new type). Each row matching
            ' both draws Next(0, 101), a value from 0 to 100, and fires when percent is at least
            ' the draw. So 30 fires on 31 of 101 values, 100 always fires and a negative never
            ' does. The first firing row wins, but rows that match and fail still consume a draw.
            For x = 0 To game.Data.StringListObj(startTemperatureArray).Length
                temp1 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 0)))
                temp2 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 1)))
                temp3 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 2)))
                temp4 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 3)))

                If temp1 = dayType And temp2 = temperatureType Then
                    If temp3 >= backupSeed.Next(0, 101) Then
                        temperatureType = temp4
                        Exit For
                    End If
                End If
            Next x
        End If

        If mode = 2 Then
            ' Weather uses the same scheme and draws from backupSeed after the temperature rolls.
            ' Changing the temperature rows therefore also changes the numbers the weather rows
            ' see.
            For x = 0 To game.Data.StringListObj(startWeatherArray).Length
                temp1 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 0)))
                temp2 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 1)))
                temp3 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 2)))
                temp4 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 3)))

                If temp1 = dayType And temp2 = weatherType Then
                    If temp3 >= backupSeed.Next(0, 101) Then
                        weatherType = temp4
                        Exit For
                    End If
                End If
            Next x
        End If

        checkNonOnRailsChanceArray = False

        ' onRailsChance + day * onRailsChanceIncreasePerRound is the percent chance that a
        ' forecast day uses a different seed from the real roll. With 0 and 10 it grows from about
        ' 10 percent on day 1 to about 60 percent on day 6. The report prints the same two
        ' numbers.
        arraySize = 6
        onRailsChance = 0
        onRailsChanceIncreasePerRound = 10

        ReDim arrayz(99)
        ReDim arrayd(99)
        ReDim arraytemp(99)

        ' Index 0 of the three forecast arrays holds this round's values and indexes 1 to
        ' arraySize hold the next six rounds; only indexes 0 to 6 are used. The chain starts from
        ' this round's rolled types, before the scheduled-day pass further down changes them.
        arrayz(0) = weatherType
        arrayd(0) = dayType
        arraytemp(0) = temperatureType
        onRailsCounter = 0
        nonOnRailsCounter = 0
        arrayday = 0

        If mode = 2 Then
            Do While arrayday < arraySize
                arrayday = arrayday + 1

                ' daySeed uses the backupSeed formula with the round advanced by arrayday. That is
                ' the seed backupSeed will get when that round is reached in the same turn, so an
                ' undisturbed forecast replays that round's draws.
                daySeed = New System.Random(game.Data.GameID * (game.Data.Round + 1 + arrayday) + 6700 + game.Data.Turn * 1119)

                ' backupSeed2 uses a differently scaled formula, and its first draw decides
                ' whether it replaces daySeed. If it does, the same generator, already advanced by
                ' one draw, supplies the day's rolls. With the defaults, day 3 swaps when that
                ' draw is under 30.
                backupSeed2 = New System.Random(CInt(game.Data.GameID / 40 * (game.Data.Round + 1 + arrayday) + 123700 + game.Data.Turn * 12119))
                If backupSeed2.Next(0, 101) < onRailsChance + arrayday * onRailsChanceIncreasePerRound Then daySeed = backupSeed2

                For x = 0 To game.Data.StringListObj(startDayTypeArray).Length
                    temp1 = CInt(Val(game.Data.StringListObj(startDayTypeArray).Data(x, 0)))
                    temp2 = CInt(Val(game.Data.StringListObj(startDayTypeArray).Data(x, 1)))
                    temp3 = CInt(Val(game.Data.StringListObj(startDayTypeArray).Data(x, 2)))

                    ' This is the same cycle test as for the current round with arrayday added, so
                    ' day k is tested as round Round + k. If no row matches, arrayd keeps the 0 it
                    ' got from the ReDim.
                    If (game.Data.Round + arrayday + temp1 + initialDayType) Mod temp1 = temp2 Then
                        arrayd(arrayday) = temp3
                        Exit For
                    End If
                Next x

                For x = 0 To game.Data.StringListObj(startTemperatureArray).Length
                    temp1 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 0))) 'dayType
                    temp2 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 1))) ' arrayList to find
                    temp3 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 2))) ' percentage to trigger
                    temp4 = CInt(Val(game.Data.StringListObj(startTemperatureArray).Data(x, 3))) ' changeTo

                    ' This is reset for each row so that, if no row fires, the day keeps the
                    ' previous day's type. Matching reads the previous day's type, so a day
                    ' changes the type at most once.
                    arraytemp(arrayday) = arraytemp(arrayday - 1)

                    If temp1 = arrayd(arrayday) AndAlso temp2 = arraytemp(arrayday - 1) Then
                        temptemp = daySeed.Next(0, 101)

                        If temp3 >= temptemp Then
                            arraytemp(arrayday) = temp4
                            Exit For
                        End If
                    End If
                Next x

                For x = 0 To game.Data.StringListObj(startWeatherArray).Length
                    temp1 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 0)))
                    temp2 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 1)))
                    temp3 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 2)))
                    temp4 = CInt(Val(game.Data.StringListObj(startWeatherArray).Data(x, 3)))

                    ' Weather is chained the same way, drawing from the same daySeed after the
                    ' temperature draws, in the same order as the real rolls.
                    arrayz(arrayday) = arrayz(arrayday - 1)

                    If temp1 = arrayd(arrayday) AndAlso temp2 = arrayz(arrayday - 1) Then
                        If temp3 >= daySeed.Next(0, 101) Then
                            arrayz(arrayday) = temp4
                            Exit For
                        End If
                    End If
                Next x

                foundMatch = False

                ' Scheduled days: a row is (slot, slot value, round, weather, temperature,
                ' optional logic string) and can override the forecast for the forecast day
                ' falling in that round. A logic string longer than one character must evaluate
                ' above 0 when vr_logic_lib is loaded; it is ignored when that library is absent.
                For x = 0 To game.Data.StringListObj(specificDayArray).Length
                    temp1 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 0)))
                    temp2 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 1)))
                    temp3 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 2)))
                    temp4 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 3)))
                    temp5 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 4)))
                    logicStr1 = ""
                    If game.Data.StringListObj(specificDayArray).Width >= 5 Then logicStr1 = game.Data.StringListObj(specificDayArray).Data(x, 5)

                    available = 1
                    ' Only slot numbers from 1 to 498 are checked, against game slot temp1 holding
                    ' temp2. Zero, negative or larger numbers leave the row independent of slots.
                    If temp1 > 0 And temp1 < 499 Then
                        available = 0
                        If game.Data.GameSlot(temp1) = temp2 Then available = 1
                    End If
                    If logicStr1.Length > 1 Then
                        stemp = game.Data.FindLibrary("vr_logic_lib")
                        If stemp > -1 Then
                            game.Data.RealTempString(901) = logicStr1
                            logicRandom = Nothing
                            stemp1 = CheckLogicStringStart(game.Data.StringListObj(logicList1).ID, game.Data.StringListObj(logicList2).ID, logicStr1, 0, logicRandom)
                            If stemp1 <= 0 Then
                                available = 0
                            End If
                        End If
                    End If
                    If available = 1 Then
                        ' Only the first available row for that round applies; its weather and
                        ' temperature replace the rolled values while the cycle's day type stays.
                        If temp3 = game.Data.Round + arrayday Then
                            foundMatch = True
                            arrayz(arrayday) = temp4
                            arraytemp(arrayday) = temp5

                            Exit For
                        End If
                    End If
                Next x
                ' A day fixed by a scheduled row counts as on rails. The two counts decide whether
                ' the report claims the forecast cannot be wrong.
                If foundMatch = True Then
                    onRailsCounter = onRailsCounter + 1
                Else
                    nonOnRailsCounter = nonOnRailsCounter + 1
                End If
            Loop
        End If

        ' This needs strictly more fixed days than free ones: over six days, 4 fixed and 2 free
        ' sets it, while 3 and 3 does not.
        If onRailsCounter > nonOnRailsCounter Then checkNonOnRailsChanceArray = True Else checkNonOnRailsChanceArray = False

        If mode = 2 Then
            ' The scheduled rows are applied to the current round after the cycle and dice
            ' results, so a matching row overrides both types but not the day type. Unlike the
            ' forecast pass, a logic string with vr_logic_lib absent shows a message box and
            ' leaves the row available.
            For x = 0 To game.Data.StringListObj(specificDayArray).Length
                temp1 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 0)))
                temp2 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 1)))
                temp3 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 2)))
                temp4 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 3)))
                temp5 = CInt(Val(game.Data.StringListObj(specificDayArray).Data(x, 4)))
                logicStr2 = ""
                If game.Data.StringListObj(specificDayArray).Width >= 5 Then logicStr2 = game.Data.StringListObj(specificDayArray).Data(x, 5)

                available = 1
                If temp1 > 0 And temp1 < 499 Then
                    available = 0
                    If game.Data.GameSlot(temp1) = temp2 Then available = 1
                End If
                If logicStr2.Length > 1 Then
                    stemp = game.Data.FindLibrary("vr_logic_lib")
                    If stemp > -1 Then
                        game.Data.RealTempString(901) = logicStr2
                        logicRandom = Nothing
                        stemp1 = CheckLogicStringStart(game.Data.StringListObj(logicList1).ID, game.Data.StringListObj(logicList2).ID, logicStr2, 0, logicRandom)
                        If stemp1 <= 0 Then
                            available = 0
                        End If
                    Else
                        MsgBox("vr_logic_lib is not present.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End If
                End If
                If available = 1 Then
                    If temp3 = game.Data.Round Then
                        If onRailsCounter > nonOnRailsCounter Then checkNonOnRailsChanceArray = True
                        weatherType = temp4
                        temperatureType = temp5

                        Exit For
                    End If
                End If
            Next x
        End If

        If mode = 2 Then
            ' A row applies when the weather type lies in columns 0-1 and a hex's temperature lies
            ' in columns 2-3. Column 4 adds that percent of the snow to remaining snow without
            ' reducing snow. Negative columns 5 and 6 then move up to that much snow and remaining
            ' snow into water, capped at what the hex has. A negative column 7 removes water down
            ' to 0, and positive values are added last; every matching row applies in list order,
            ' so effects stack.
            For x = 0 To game.Data.StringListObj(dailyForcedArray).Length
                temp1 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 0)))
                temp2 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 1)))
                temp3 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 2)))
                temp4 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 3)))
                temp5 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 4)))
                temp6 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 5)))
                temp7 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 6)))
                temp8 = CInt(Val(game.Data.StringListObj(dailyForcedArray).Data(x, 7)))

                If weatherType >= temp1 And weatherType <= temp2 Then
                    For y = 0 To game.Data.MapObj(0).MapWidth
                        For z = 0 To game.Data.MapObj(0).MapHeight
                            ' Hex temperature is the current temperature type plus one step per
                            ' levelsForTemperatureShift levels above levelOffset, floored, with
                            ' levels below the offset counting as 0. It is capped at the highest
                            ' value in column 0 of the temperature description list. Type 2,
                            ' height 5, offset 1 and shift 2 give 2 + Floor(4/2) = 4.
                            stemp = game.Data.MapObj(0).HexObj(y, z).HeightLevel - levelOffset
                            If stemp < 0 Then stemp = 0
                            hexTemperature = temperatureType + CInt(Math.Floor(stemp / levelsForTemperatureShift))
                            If hexTemperature > game.Data.StringListObj(temperatureTypeDescriptionArray).GetHighestValue(0, False) Then hexTemperature = game.Data.StringListObj(temperatureTypeDescriptionArray).GetHighestValue(0, False)

                            If hexTemperature >= temp3 And hexTemperature <= temp4 Then
                                ' Snow 10 with column 4 at 50 adds 5 to remaining snow; column 5
                                ' at -4 then leaves snow 6 and adds 4 to water. CInt rounds halves
                                ' to even, so 50 percent of 5 adds 2.
                                stemp = CInt(tempArray1(y, z) * temp5 / 100)
                                tempArray2(y, z) += stemp
                                stemp1 = 0
                                stemp2 = 0
                                If temp6 < 0 Then
                                    stemp1 = Math.Abs(temp6)
                                    If stemp1 > tempArray1(y, z) Then stemp1 = tempArray1(y, z)
                                    tempArray1(y, z) -= stemp1
                                    If tempArray1(y, z) < 0 Then tempArray1(y, z) = 0
                                    tempArray3(y, z) += stemp1
                                End If
                                If temp7 < 0 Then
                                    stemp2 = Math.Abs(temp7)
                                    If stemp2 > tempArray2(y, z) Then stemp2 = tempArray2(y, z)
                                    tempArray2(y, z) -= stemp2
                                    If tempArray2(y, z) < 0 Then tempArray2(y, z) = 0
                                    tempArray3(y, z) += stemp2
                                End If
                                If temp8 < 0 Then
                                    stemp3 = Math.Abs(temp8)
                                    tempArray3(y, z) -= stemp3
                                    If 0 > tempArray3(y, z) Then tempArray3(y, z) = 0
                                End If
                                If temp6 > 0 Then tempArray1(y, z) += temp6
                                If temp7 > 0 Then tempArray2(y, z) += temp7
                                If temp8 > 0 Then
                                    tempArray3(y, z) += temp8
                                End If
                            End If
                        Next z
                    Next y
                End If
            Next x
        End If

        ' Central part of weather computation. Each level has specifics arguments for Weather and effects.

        If mode = 1 Or mode = 2 Then
            ' This runs only in modes 1 and 2. A row (temperature, snow, remaining snow and water
            ' ranges, then a version) sets the version of every hex whose computed temperature and
            ' three grid values all fall inside the inclusive ranges. Later rows overwrite earlier
            ' ones, and a hex that matches no row keeps its current version.
            For x = 0 To game.Data.StringListObj(hardcodedWeatherMapArray).Length
                temp1 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 0)))
                temp2 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 1)))
                temp3 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 2)))
                temp4 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 3)))
                temp5 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 4)))
                temp6 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 5)))
                temp7 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 6)))
                temp8 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 7)))
                temp9 = CInt(Val(game.Data.StringListObj(hardcodedWeatherMapArray).Data(x, 8)))

                For y = 0 To game.Data.MapObj(0).MapWidth
                    For z = 0 To game.Data.MapObj(0).MapHeight
                        stemp = game.Data.MapObj(0).HexObj(y, z).HeightLevel - levelOffset
                        If stemp < 0 Then stemp = 0
                        hexTemperature2 = temperatureType + CInt(Math.Floor(stemp / levelsForTemperatureShift))
                        ' This is the same formula as in the forced-change pass; the cap keeps
                        ' high hexes within the temperature types the description list defines.
                        If hexTemperature2 > game.Data.StringListObj(temperatureTypeDescriptionArray).GetHighestValue(0, False) Then hexTemperature2 = game.Data.StringListObj(temperatureTypeDescriptionArray).GetHighestValue(0, False)

                        If hexTemperature2 >= temp1 And hexTemperature2 <= temp2 Then
                            If tempArray1(y, z) >= temp3 And tempArray1(y, z) <= temp4 Then
                                If tempArray2(y, z) >= temp5 And tempArray2(y, z) <= temp6 Then
                                    If tempArray3(y, z) >= temp7 And tempArray3(y, z) <= temp8 Then
                                        tempArray4(y, z) = temp9
                                    End If
                                End If
                            End If
                        End If
                    Next z
                Next y
            Next x
        End If

        ' Applies a new terrain to the map depending on Version !
        For y = 0 To game.Data.MapObj(0).MapWidth
            ' The terrain list is a table: row 0, columns 1 to Width, holds version values, and
            ' rows 1 to Length hold a landscape type in column 0 with its replacement under each
            ' version column. For each column whose header equals the hex's version, the row for
            ' the current landscape type is looked up and its cell substituted. No matching row,
            ' or a cell below 0, leaves the landscape unchanged; this pass runs in every mode.
            For z = 0 To game.Data.MapObj(0).MapHeight
                For d = 1 To game.Data.StringListObj(terrainTransitionArray).Width
                    stemp = CInt(Val(game.Data.StringListObj(terrainTransitionArray).Data(0, d)))
                    If stemp = tempArray4(y, z) Then
                        stemp1 = -1
                        For i = 1 To game.Data.StringListObj(terrainTransitionArray).Length
                            stemp2 = CInt(Val(game.Data.StringListObj(terrainTransitionArray).Data(i, 0)))
                            If stemp2 = game.Data.MapObj(0).HexObj(y, z).LandscapeType Then
                                stemp1 = CInt(Val(game.Data.StringListObj(terrainTransitionArray).Data(i, d)))
                                Exit For
                            End If
                        Next i
                        If stemp1 > -1 Then
                            game.Data.MapObj(0).HexObj(y, z).LandscapeType = stemp1
                        End If
                    End If
                Next d
            Next z
        Next y


        ' Changes road types following the Version value
        For x = 0 To game.Data.StringListObj(roadTransitionArray).Length
            ' Rows are (from road type, version, to road type) and apply to all six road
            ' directions of hexes with that version. Rows run in list order over the whole map, so
            ' rows 1 to 2 and 2 to 3 for the same version turn a type-1 road into type 3 in one
            ' call.
            temp1 = CInt(Val(game.Data.StringListObj(roadTransitionArray).Data(x, 0)))
            temp2 = CInt(Val(game.Data.StringListObj(roadTransitionArray).Data(x, 1)))
            temp3 = CInt(Val(game.Data.StringListObj(roadTransitionArray).Data(x, 2)))

            For y = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    For d = 0 To 5
                        stemp = game.Data.MapObj(0).HexObj(y, z).RoadType(d)
                        If stemp = temp1 AndAlso tempArray4(y, z) = temp2 Then game.Data.MapObj(0).HexObj(y, z).RoadType(d) = temp3
                    Next d
                Next z
            Next y
        Next x

        ' Rule variables 420 to 422 take the three modifiers of a row whose column 0 equals the
        ' weather type and whose inclusive day range covers dayType. The last matching row wins,
        ' and with no match the variables keep their previous values.
        For x = 0 To game.Data.StringListObj(modifierArray).Length
            temp1 = CInt(Val(game.Data.StringListObj(modifierArray).Data(x, 0)))
            temp2 = CInt(Val(game.Data.StringListObj(modifierArray).Data(x, 1)))
            temp3 = CInt(Val(game.Data.StringListObj(modifierArray).Data(x, 2)))
            weatherModifier1 = CSng(Val(game.Data.StringListObj(modifierArray).Data(x, 3)))
            weatherModifier2 = CSng(Val(game.Data.StringListObj(modifierArray).Data(x, 4)))
            weatherModifier3 = CSng(Val(game.Data.StringListObj(modifierArray).Data(x, 5)))

            If temp1 = weatherType Then
                If dayType >= temp2 And dayType <= temp3 Then
                    game.Data.RuleVar(420) = weatherModifier1
                    game.Data.RuleVar(421) = weatherModifier2
                    game.Data.RuleVar(422) = weatherModifier3
                End If
            End If
        Next x

        If mode = 1 Or mode = 2 Then
            ' The types are stored only in modes 1 and 2, so the next call reads them as its
            ' starting types. Mode 3 leaves them as they were.
            ExecSetLibvar(libName, "temperatureType", temperatureType.ToString, 0, "")
            ExecSetLibvar(libName, "weatherType", weatherType.ToString, 0, "")
            ExecSetLibvar(libName, "dayType", dayType.ToString, 0, "")
        End If

        ' Every mode writes all four grids back, including the version 10 set in mode 3.
        For y = 0 To game.Data.MapObj(0).MapWidth
            For z = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(y, z).SetHexLibVarValue(snowLibVar, tempArray1(y, z))
                game.Data.MapObj(0).HexObj(y, z).SetHexLibVarValue(snowRemainLibVar, tempArray2(y, z))
                game.Data.MapObj(0).HexObj(y, z).SetHexLibVarValue(waterLibVar, tempArray3(y, z))
                game.Data.MapObj(0).HexObj(y, z).SetHexLibVarValue(versionLibVar, tempArray4(y, z))
            Next z
        Next y

        If mode <= 2 Then
            ' Rule variable 393 receives the value 470 had before this call, and then 470 is
            ' recomputed from column 2 of the day type description entry for dayType. A value of 1
            ' or more gives 1, anything else 0, and a list narrower than that leaves 470
            ' unchanged.
            game.Data.RuleVar(393) = 0
            If game.Data.RuleVar(470) = 1 Then game.Data.RuleVar(393) = 1

            If game.Data.StringListObj(dayTypeDescriptionArray).Width >= 2 Then
                temp1 = CInt(Val(game.Data.StringListObj(dayTypeDescriptionArray).GetData(0, dayType, 2)))
                If temp1 >= 1 Then game.Data.RuleVar(470) = 1 Else game.Data.RuleVar(470) = 0
            End If
        ElseIf mode = 3 Then
            game.Data.RuleVar(470) = 0
        End If

        ' mode 2 : Create a small report.
        If mode = 2 Then
            ' The report gives this round's day, weather and temperature names, one line per
            ' forecast round from Round+1 to Round+6, and a closing line on the forecast's
            ' reliability.
            debstr = game.Data.Round.ToString
            tempstr1 = "Round " + debstr + " Conditions" + vbCrLf + vbCrLf

            debstr = game.Data.StringListObj(dayTypeDescriptionArray).GetData(0, dayType, 1)
            tempstr1 += "Day Type: " + debstr + vbCrLf
            debstr = game.Data.StringListObj(weatherTypeDescriptionArray).GetData(0, weatherType, 1)
            tempstr1 += "Weather Type: " + debstr + vbCrLf
            debstr = game.Data.StringListObj(temperatureTypeDescriptionArray).GetData(0, temperatureType, 1)
            tempstr1 += "Temperature Type: " + debstr + vbCrLf

            tempstr1 += vbCrLf
            tempstr1 += "Weather predictions" + vbCrLf + vbCrLf

            For x = 1 To arraySize
                ' Forecast day x is labelled Round + x and shows the chained values at index x,
                ' which may be 0 where the cycle matched no row.
                tempstr1 += "Round " + (x + game.Data.Round).ToString + ": "
                tempstr1 += game.Data.StringListObj(dayTypeDescriptionArray).GetData(0, arrayd(x), 1)
                tempstr1 += ", "
                tempstr1 += game.Data.StringListObj(weatherTypeDescriptionArray).GetData(0, arrayz(x), 1)
                tempstr1 += ", "
                tempstr1 += game.Data.StringListObj(temperatureTypeDescriptionArray).GetData(0, arraytemp(x), 1)
                tempstr1 += vbCrLf
            Next x

            ' When scheduled days outnumber free ones in the forecast, the text claims no chance
            ' of error. Otherwise it prints the chance formula built from onRailsChance and
            ' onRailsChanceIncreasePerRound.
            If checkNonOnRailsChanceArray = False Then
                tempstr1 += vbCrLf
                tempstr1 = tempstr1 + "Chance for mistaken prediction is at most " + onRailsChance.ToString + "% + (rounds * " + onRailsChanceIncreasePerRound.ToString + "%), but in practice it will be even a bit lower."
            Else
                tempstr1 += vbCrLf
                tempstr1 += "This scenario does not use random weather thus there is 0% chance the predictions are mistaken."
            End If

            ' The report goes to each regime from 0 to RegimeCounter whose AI flag is false.
            For x = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(x).AI = False Then
                    ExecMessage2(x, -1, 0, -1, tempstr1)
                End If
            Next x

            ' These slots are cleared first so that, when the event picture is not found, slots
            ' 750 to 760 keep no values from an earlier call.
            For x = 750 To 760
                game.Data.TempString(x) = ""
            Next x

            stemp = game.Data.FindEventPic(0, "VR Weather Library")
            If stemp > -1 Then
                tempstr3 = game.Data.StringListObj(weatherTypeDescriptionArray).GetData(0, weatherType, 2)
                debstr = game.Data.StringListObj(weatherTypeDescriptionArray).GetData(0, weatherType, 1)
                tempstr2 = "This turn the Weather Type is '" + debstr + "'."
                ' The slots are filled in groups of four: picture index, picture number,
                ' description text and a sentence, for weather (750-753), temperature (754-757)
                ' and day type (758-761). The picture numbers are weather + 3 (weather + 4 for
                ' weather type 6), temperature + 10 and day type - 1.
                game.Data.TempString(750) = stemp.ToString
                game.Data.TempString(751) = (3 + weatherType).ToString
                If weatherType = 6 Then game.Data.TempString(751) = (4 + weatherType).ToString
                game.Data.TempString(752) = tempstr3
                game.Data.TempString(753) = tempstr2

                tempstr3 = game.Data.StringListObj(temperatureTypeDescriptionArray).GetData(0, temperatureType, 2)
                debstr = game.Data.StringListObj(temperatureTypeDescriptionArray).GetData(0, temperatureType, 1)
                tempstr2 = "This turn the Temperature Type is '" + debstr + "'."
                game.Data.TempString(754) = stemp.ToString
                game.Data.TempString(755) = (10 + temperatureType).ToString
                game.Data.TempString(756) = tempstr3
                game.Data.TempString(757) = tempstr2


                tempstr3 = game.Data.StringListObj(dayTypeDescriptionArray).GetData(0, dayType, 3)
                debstr = game.Data.StringListObj(dayTypeDescriptionArray).GetData(0, dayType, 1)
                tempstr2 = "This turn the Day Type is '" + debstr + "'."
                game.Data.TempString(758) = stemp.ToString
                game.Data.TempString(759) = (dayType - 1).ToString
                game.Data.TempString(760) = tempstr3
                game.Data.TempString(761) = tempstr2
            End If
        End If

        ' Apply the landscape graphics that match the current conditions.

        If mode = 2 And game.Data.RuleVar(491) > 0 Then

            ' The graphics list comes from position 16 in VR Weather Library itself, not from
            ' libName, and an index of 0 is treated as absent. For each landscape type all five
            ' layers are reset to -1. Then every row whose column 0 names a layer is checked, and
            ' the last matching row sets that layer's picture and X and Y offsets.
            newGfxArray = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 16, 0, 0))))
            If newGfxArray > 0 Then
                For x = 0 To game.Data.LandscapeTypeCounter
                    stemp = -1
                    game.Data.LandscapeTypeObj(x).NewGfxSkyEventPic = stemp
                    game.Data.LandscapeTypeObj(x).NewGfxBackgroundEventPic = stemp
                    game.Data.LandscapeTypeObj(x).NewGfxWeatherBackgroundEventPic = stemp
                    game.Data.LandscapeTypeObj(x).NewGfxForegroundEventPic = stemp
                    game.Data.LandscapeTypeObj(x).NewGfxWeatherForegroundEventPic = stemp
                    ' Layers 1 to 5 set the sky, background, weather background, foreground and
                    ' weather foreground fields in that order.
                    For d = 1 To 5
                        For i = 0 To game.Data.StringListObj(newGfxArray).Length
                            temp1 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 0)))
                            If temp1 = d Then
                                gfxAvailable = 0
                                ' Background and foreground rows apply only to the landscape type
                                ' whose index is in column 1; the other three layers apply to
                                ' every landscape type.
                                If d = 2 Or d = 4 Then
                                    temp2 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 1)))
                                    If temp2 = x Then gfxAvailable = 1
                                Else
                                    gfxAvailable = 1
                                End If
                                If gfxAvailable = 1 Then
                                    temp3 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 2)))
                                    temp4 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 3)))
                                    temp5 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 4)))
                                    temp6 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 5)))
                                    temp7 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 6)))
                                    temp8 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 7)))
                                    gfxMatch = 0
                                    ' All three ranges are inclusive, and all must hold for the
                                    ' row to set the layer.
                                    If dayType >= temp3 AndAlso dayType <= temp4 AndAlso weatherType >= temp5 AndAlso weatherType <= temp6 AndAlso temperatureType >= temp7 AndAlso temperatureType <= temp8 Then gfxMatch = 1
                                    If gfxMatch = 1 Then
                                        temp9 = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 8)))
                                        newGfxX = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 9)))
                                        newGfxY = CInt(Val(game.Data.StringListObj(newGfxArray).Data(i, 10)))

                                        ' Column 8 is reduced by one before FindEventPic looks up
                                        ' the picture in VR Weather Library.
                                        stemp = game.Data.FindEventPic(temp9 - 1, "VR Weather Library")

                                        If d = 1 Then
                                            game.Data.LandscapeTypeObj(x).NewGfxSkyEventPic = stemp
                                            game.Data.LandscapeTypeObj(x).NewGfxSkyX = newGfxX
                                            game.Data.LandscapeTypeObj(x).NewGfxSkyY = newGfxY
                                        End If
                                        If d = 2 Then
                                            game.Data.LandscapeTypeObj(x).NewGfxBackgroundEventPic = stemp
                                            game.Data.LandscapeTypeObj(x).NewGfxBackgroundX = newGfxX
                                            game.Data.LandscapeTypeObj(x).NewGfxBackgroundY = newGfxY
                                        End If
                                        If d = 3 Then
                                            game.Data.LandscapeTypeObj(x).NewGfxWeatherBackgroundEventPic = stemp
                                            game.Data.LandscapeTypeObj(x).NewGfxWeatherBackgroundX = newGfxX
                                            game.Data.LandscapeTypeObj(x).NewGfxWeatherBackgroundY = newGfxY
                                        End If
                                        If d = 4 Then
                                            game.Data.LandscapeTypeObj(x).NewGfxForegroundEventPic = stemp
                                            game.Data.LandscapeTypeObj(x).NewGfxForegroundX = newGfxX
                                            game.Data.LandscapeTypeObj(x).NewGfxForegroundY = newGfxY
                                        End If
                                        If d = 5 Then
                                            game.Data.LandscapeTypeObj(x).NewGfxWeatherForegroundEventPic = stemp
                                            game.Data.LandscapeTypeObj(x).NewGfxWeatherForegroundX = newGfxX
                                            game.Data.LandscapeTypeObj(x).NewGfxWeatherForegroundY = newGfxY
                                        End If
                                    End If
                                End If
                            End If
                        Next i
                    Next d
                Next x
            End If
        End If

        ' Refresh recon and ZOC for every regime except the one whose turn it is.
        If mode = 2 Then
            ' This runs after the landscape and road passes, so it works on the updated map.
            For x = 0 To game.Data.RegimeCounter
                If game.Data.Turn <> x Then game.ProcessingObj.SetInitialReconAndZOC(x)
            Next
        End If
    End Sub

End Class
