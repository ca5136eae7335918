' Computes which map hexes the operational card in a given slot may target, writing 1 or 0 into
' each hex's AreaCode(0), and fills the card-select feedback fields on game.EditObj. The card's
' row is read from a string list resolved through the library name, and a full-map scan runs for
' the card's type, each with its own hex tests. Card types 6, 7 and 8 read a supply layer. That
' layer is built once and kept in the dc4_cardTab fields outside this method, guarded by
' game.EditObj.Dc4_temp_cardtab_cache, and the editor's previous supply matrices are put back
' before the method ends. Card types 1 to 4 are further limited by weather globals, and a last
' pass clears every blacked-out hex whatever the card type.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ' cache for changed matrixes during cardtab which need to be reverted after
    ''' <summary>
    ''' Marks the hexes an operational card may target by setting AreaCode(0) to 1, and fills the
    ''' card-select feedback text, colour and short label. The card type comes from column 1 of the
    ''' slot's row. Types outside 1-8 leave AreaCode(0) as it was, apart from the blacked-out pass
    ''' at the end.
    ''' </summary>
    Public Sub ExecHardcodedDC_OperationalCard_PreEvent(ByVal libName As String, _
           ByVal cardSlot As Integer)

        Dim slot As Integer = cardSlot
        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        Dim u As Integer
        Dim v As Integer
        Dim x As Integer
        Dim z As Integer
        Dim a As Integer
        Dim w As Integer
        Dim b As Integer
        Dim strlistid_ops_func As Integer
        Dim strlistid_ops_temp As Integer
        Dim strlistid_ops_accept_unitmp As Integer
        Dim cardType As Integer
        Dim result As Integer
        Dim strlistid_cards_usecard As Integer

        Dim strlistid_weather_lib_weather As Integer
        Dim strlistid_weather_lib_days As Integer
        Dim weatherType As Integer
        Dim dayType As Integer
        Dim result4 As Boolean
        Dim weatherResult As String
        Dim dayString As String
        Dim aimat As AIMatrix
        Dim maxrange As Integer
        Dim OKArea As Integer
        Dim aarange As Integer
        Dim tempCoord As Coordinate
        Dim templeader As Integer
        Dim control As Integer
        Dim blocklead As Integer
        Dim baselead As Integer
        Dim OKControl As Integer
        Dim eNr As Integer
        Dim tempCoord2 As Coordinate
        Dim found As Integer
        Dim found2 As Integer
        Dim foundCrossing As Boolean
        Dim found3 As Integer
        Dim OKRange As Integer

        'DC 2.1: store temp-sup and came-from matrices to avoid them beeing changed
        Dim dc2_1_TempSupTemp As MapMatrix2
        Dim dc2_1_TempSupCameFromTemp As MapMatrix2Coordinate

        ' Each id is read as text from the library's string-list reference and turned into an
        ' integer with Val, so a non-numeric entry becomes 0.
        strlistid_ops_func = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))))
        strlistid_ops_temp = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))))
        strlistid_ops_accept_unitmp = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))))


        ' These weather ids are replaced below when the card type is 1 to 4 and the VR Weather
        ' Library exists.
        strlistid_weather_lib_weather = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0))))
        strlistid_weather_lib_days = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0))))

        ' Row slot of the ops_temp list holds the card: column 1 is the type, and columns 11, 12
        ' and 13 carry type-specific parameters read below. A non-numeric type becomes 0 and
        ' matches no branch.
        cardType = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 1)))

        ' Feedback is reset on every call, so the transparent colour (alpha 0) and empty texts
        ' remain for every card type except 1 to 4.
        game.EditObj.Dc4_Card_Select_Feedback = ""
        game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(0, 0, 0, 0)
        game.EditObj.dc4_card_select_feedback_short = ""

        ' The AI object is created on demand because type 5 builds an AIMatrix on it and calls its
        ' SetTempHexNeighbours.
        If IsNothing(game.DC2AIObj) Then
            game.DC2AIObj = New DC2AIClass(game)
        End If

        'DC 2.1: store temp-sup and came-from matrices to avoid them beeing changed
        If cardType = 6 Or cardType = 7 Or cardType = 8 Then
            
            ' Types 6 and 7 always need the supply layer. Type 8 needs it only when column 12 is
            ' positive, which matches the baselead > 0 guard on its TempSup read further down.
            If cardType = 8 Then
                baselead = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 12)))
            Else
                baselead = 1
            End If
            If baselead > 0 Then
                
                ' Clones of the current supply matrices are kept in locals so the restore block
                ' near the end can put them back after the card-tab layer is swapped in. If
                ' TempSup(0) is Nothing, no snapshot is taken and the card-tab layer stays in
                ' place afterwards.
                If Not IsNothing(game.EditObj.TempSup(0)) Then
                    dc2_1_TempSupTemp = game.EditObj.TempSup(0).Clone()
                    If Not IsNothing(game.EditObj.TempSupCameFrom(0)) Then
                        dc2_1_TempSupCameFromTemp = game.EditObj.TempSupCameFrom(0).Clone()
                    End If
                End If
                

                ' While the cache flag is false, MakeSupplyLayer3 builds the layer, clones go into
                ' the dc4_cardTab fields and the flag is set. Later calls skip the rebuild and
                ' assign the cached matrices to TempSup(0) instead.
                If Not game.EditObj.Dc4_temp_cardtab_cache Then
                    game.HandyFunctionsObj.MakeSupplyLayer3(-1, -1, 0, False, True)
                    dc4_cardTab_TempSup = game.EditObj.TempSup(0).Clone()
                    If Not IsNothing(game.EditObj.TempSupCameFrom(0)) Then
                        dc4_cardTab_TempSupCameFrom = game.EditObj.TempSupCameFrom(0).Clone()
                    End If
                    game.EditObj.Dc4_temp_cardtab_cache = True
                Else
                    ' copy cache back to sup layer
                    game.EditObj.TempSup(0) = dc4_cardTab_TempSup
                    ' The came-from cache is Nothing when no came-from matrix existed when the
                    ' cache was built; the current came-from matrix is then left as it is.
                    If Not IsNothing(dc4_cardTab_TempSupCameFrom) Then
                        game.EditObj.TempSupCameFrom(0) = dc4_cardTab_TempSupCameFrom
                    End If
                    
                End If
            End If
        End If
        ' Type 1 marks hexes held by other sides: hexes with visible enemy units, enemy-held VP
        ' hexes and enemy-held FuzzyOwnerAssured landscape. It also marks the player's own
        ' supply-base or supply-source locations. Each test can only raise found to 1, so any
        ' single match is enough.
        If cardType = 1 Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    ' Every branch zeroes AreaCode(0) for a hex before testing it, so marks left
                    ' by an earlier card do not carry over.
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                    found = 0
                    If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, z, 0, game.Data.Turn, False, False, False) Then found = 1
                    If game.Data.MapObj(0).HexObj(x, z).VP > 0 And game.Data.MapObj(0).HexObj(x, z).Regime <> game.Data.Turn Then found = 1
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, z).LandscapeType).FuzzyOwnerAssured And _
                        game.Data.MapObj(0).HexObj(x, z).Regime <> game.Data.Turn Then found = 1


                    ' Location2 above -1 is an index into LocObj. Only hexes the player holds are
                    ' checked for supply locations.
                    If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplyBase Then found = 1
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplySource Then found = 1
                    End If


                    If found = 1 Then game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 1
                Next z
            Next x
        End If

        ' Type 2 runs the same scan for the player's own side: own units, own VP hexes, own
        ' FuzzyOwnerAssured hexes and own supply bases or sources.
        If cardType = 2 Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                    found = 0
                    ' UnitCounter is the index of the last unit, so -1 means an empty hex. Only
                    ' the first unit, UnitList(0), decides the owner.
                    If (game.Data.MapObj(0).HexObj(x, z).UnitCounter > -1) Then
                        If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x, z).UnitList(0)).Regime = game.Data.Turn Then found = 1
                    End If
                    If game.Data.MapObj(0).HexObj(x, z).VP > 0 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, z).LandscapeType).FuzzyOwnerAssured And _
                        game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1


                    If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then

                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplyBase Then found = 1
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplySource Then found = 1
                    End If

                    If found = 1 Then game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 1
                Next z
            Next x
        End If

        ' Types 3 and 4 start with the whole map open. The weather check below may then clear it.
        If cardType = 3 Or cardType = 4 Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 1

                Next z
            Next x
        End If

        ' For types 1 to 4, the weather sets a percentage, OKRange. That value decides whether the
        ' marks are cleared or kept, and it sets the feedback text, colour and short label.
        If cardType >= 1 And cardType <= 4 Then
            game.EditObj.Dc4_Card_Select_Feedback = ""

            result4 = False
            ' Without the VR Weather Library, weatherType and dayType keep their default of 0, so
            ' OKRange ends at 0. Every mark is then cleared and the card shows CANCELLED.
            If game.Data.FindLibrary("VR Weather Library") > -1 Then result4 = True
            dayString = ""
            weatherResult = ""
            If result4 Then
                strlistid_weather_lib_weather = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 9, 0, 0))
                strlistid_weather_lib_days = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 11, 0, 0))
                ' Both globals are read as text and converted with Val. They alone drive the
                ' OKRange choice below.
                weatherType = CInt(Val(CheckLibVarGlobal("VR Weather Library", "weatherType", 0, 0)))
                dayType = CInt(Val(CheckLibVarGlobal("VR Weather Library", "dayType", 0, 0)))

                dayString = game.Data.StringListObj(strlistid_weather_lib_days).GetData(0, weatherType, 1)
                weatherResult = game.Data.StringListObj(strlistid_weather_lib_weather).GetData(0, dayType, 1)
            End If


            ' dayType 4 gives 0 whatever the weather. Otherwise weatherType 1 gives 100, 2 gives
            ' 50, 3 gives 25, 5 gives 12, and any other value, 4 included, gives 0. For example,
            ' weatherType 3 with dayType 1 yields 25.
            OKRange = 100

            If dayType = 4 Then
                OKRange = 0
            Else
                If weatherType = 1 Then
                    OKRange = 100
                Else
                    If weatherType = 2 Then
                        OKRange = 50
                    Else
                        If weatherType = 3 Then
                            OKRange = 25
                        Else
                            If weatherType = 5 Then
                                OKRange = 12
                            Else
                                OKRange = 0
                            End If
                        End If
                    End If
                End If
            End If

            ' An OKRange below 1 clears every hex marked above. Values from 1 to 99 keep the marks
            ' and only add a warning with the percentage, such as "probably only 25%".
            If OKRange < 1 Then
                game.EditObj.Dc4_Card_Select_Feedback = "Due to the weather conditions NO air missions are possible."
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For z = 0 To game.Data.MapObj(0).MapHeight
                        game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                    Next z
                Next x

            Else
                If OKRange < 100 Then
                    game.EditObj.Dc4_Card_Select_Feedback = "Due to weather conditions probably only " & OKRange.ToString() & "% of aircraft will be able to join."
                End If
            End If
            ' Label bands: 0 or less is red CANCELLED, and 1 to 25 is orange REDUCED, so 12 and 25
            ' land here. 26 to 50 is yellow REDUCED. Anything above 50, which here can only be
            ' 100, keeps the transparent colour and empty label set at the start.
            If OKRange <= 0 Then
                game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(172, 255, 0, 0)
                game.EditObj.dc4_card_select_feedback_short = "CANCELLED"
            Else
                If OKRange <= 25 Then
                    game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(172, 245, 132, 0)
                    game.EditObj.dc4_card_select_feedback_short = "REDUCED"
                Else
                    If OKRange <= 50 Then
                        game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(172, 255, 255, 0)
                        game.EditObj.dc4_card_select_feedback_short = "REDUCED"
                    End If
                End If
            End If
        End If

        ' Type 5 seeds an AIMatrix with 1 on the player's own unit, VP, FuzzyOwnerAssured and
        ' supply-base hexes. It passes column 12 to the expansion call, then marks every hex that
        ' ends with a positive value.
        If cardType = 5 Then

            eNr = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 12)))

            aimat = New AIMatrix(game.DC2AIObj)
            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                    aimat.Value(x, z) = 0
                    found = 0
                    If (game.Data.MapObj(0).HexObj(x, z).UnitCounter > -1) Then
                        If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x, z).UnitList(0)).Regime = game.Data.Turn Then found = 1
                    End If
                    If game.Data.MapObj(0).HexObj(x, z).VP > 0 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, z).LandscapeType).FuzzyOwnerAssured And _
                            game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1


                    If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplyBase Then found = 1
                        ' Unlike types 1, 2 and 7, a supply source resets found to 0. This also
                        ' drops a hex that matched through a unit, VP or base test on the same
                        ' hex.
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplySource Then found = 0
                    End If

                    If found = 1 Then aimat.Value(x, z) = 1


                Next z
            Next x
            ' SetTempHexNeighbours runs on every call, before the expansion. With eNr of 0 or less
            ' the expansion is skipped, and only the seeded hexes are marked.
            game.DC2AIObj.SetTempHexNeighbours()
            If eNr > 0 Then
                aimat.ExpandAndAddValueForAnyRegime(eNr, True)
            End If
            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    If aimat.Value(x, z) > 0 Then
                        game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 1
                    End If

                Next z
            Next x

        End If

        ' Type 6 checks each hex for a new location of the type given in column 11. Column 13
        ' decides whether a hex that already has a location may be used.
        If cardType = 6 Then

            control = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 11)))
            ' blocklead keeps the column-11 value because control is reused below as the neighbour
            ' direction counter.
            blocklead = control

            OKArea = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 12)))
            OKControl = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 13)))

            found3 = 0

            b = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 11)))
            ' found3 is the city level that the new location type needs. It stays 0 when column 11
            ' is 0 or less.
            If b > 0 Then
                found3 = game.Data.LocTypeObj(b).needsCityLevel
            End If
            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                    found = 0

                    ' A negative column 11 skips every test, so no hex is marked for this card.
                    If blocklead > -1 Then
                        If (game.Data.MapObj(0).HexObj(x, z).UnitCounter > -1) Then
                            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x, z).UnitList(0)).Regime = game.Data.Turn Then found = 1
                        End If
                        If game.Data.MapObj(0).HexObj(x, z).VP > 0 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, z).LandscapeType).FuzzyOwnerAssured And _
                            game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1


                        If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplyBase Then found = 1
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplySource Then found = 0
                        End If

                        ' Hexes whose supply-layer value exceeds RuleVar(3) are dropped. This
                        ' reads the card-tab layer placed in TempSup(0) above.
                        If game.EditObj.TempSup(0).Value(x, z) > game.Data.RuleVar(3) Then found = 0

                        found2 = 0

                        ' found2 becomes the highest cityLevel among the Location on this hex and
                        ' on its six neighbours; HexNeighbour takes directions 1 to 6 here. For
                        ' example, with found3 at 2, a hex with no location of its own passes if
                        ' one neighbour has cityLevel 3.
                        If game.Data.MapObj(0).HexObj(x, z).Location > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location).Type).cityLevel > found2 Then
                                found2 = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location).Type).cityLevel
                            End If
                        End If

                        For control = 1 To 6
                            tempCoord2 = game.HandyFunctionsObj.HexNeighbour(x, z, 0, control)
                            If tempCoord2.onmap Then
                                If game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).Location > -1 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).Location).Type).cityLevel > found2 Then
                                        found2 = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).Location).Type).cityLevel
                                    End If
                                End If
                            End If
                        Next control

                        If found3 > found2 Then found = 0

                        ' With column 13 below 1, any hex that already has a Location2 is
                        ' rejected. Otherwise an existing location is allowed only if it is a
                        ' supply base that the new type exceeds in maxFuel or maxSupply. New
                        ' maxFuel 100 and maxSupply 200 against a base of 150 and 150 keeps the
                        ' hex, since 200 > 150. A base of 150 and 250 rejects it.
                        If OKControl < 1 Then
                            If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 Then
                                found = 0
                            End If
                        Else
                            If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 Then
                                templeader = game.Data.MapObj(0).HexObj(x, z).Location2
                                ' baselead is reused here to hold the existing location's type,
                                ' which is why the restore block recomputes it.
                                baselead = game.Data.LocObj(templeader).Type
                                If game.Data.LocTypeObj(baselead).isSupplyBase Then
                                    If game.Data.LocTypeObj(blocklead).maxFuel <= game.Data.LocTypeObj(baselead).maxFuel AndAlso game.Data.LocTypeObj(blocklead).maxSupply <= game.Data.LocTypeObj(baselead).maxSupply Then
                                        found = 0
                                    End If
                                Else
                                    found = 0
                                End If
                            End If
                        End If

                        ' Every candidate must also have a road in the hex.
                        If game.HandyFunctionsObj.HasHexRoad(x, z, 0) = False Then found = 0

                        

                        If found = 1 Then game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 1
                    End If
                Next z
            Next x

        End If

        ' Type 7 marks the player's own unit, VP, FuzzyOwnerAssured and supply hexes within the
        ' supply limit, but only where they have an unbridged river side. Columns 12 and 13 enable
        ' two ways of finding that side.
        If cardType = 7 Then
            OKArea = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 12)))
            OKControl = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 13)))
            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                    found = 0
                    If (game.Data.MapObj(0).HexObj(x, z).UnitCounter > -1) Then
                        If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x, z).UnitList(0)).Regime = game.Data.Turn Then found = 1
                    End If
                    If game.Data.MapObj(0).HexObj(x, z).VP > 0 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, z).LandscapeType).FuzzyOwnerAssured And _
                            game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1


                    If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplyBase Then found = 1
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplySource Then found = 1
                    End If

                    If game.EditObj.TempSup(0).Value(x, z) > game.Data.RuleVar(3) Then found = 0

                    foundCrossing = False
                    If found = 1 Then
                        If OKArea > 0 Then
                            ' Side i of this hex faces neighbour direction i + 1. control is the
                            ' opposite side as seen from that neighbour, (i + 3) mod 6; for i = 4,
                            ' control is 1.
                            For i = 0 To 5
                                control = i + 3
                                If control > 5 Then control = control - 6
                                tempCoord2 = game.HandyFunctionsObj.HexNeighbour(x, z, 0, i + 1)
                                If tempCoord2.onmap Then

                                    ' The neighbour must belong to the player, unless the current
                                    ' regime is AI, in which case any neighbour counts.
                                    If (game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).Regime = game.Data.Turn) Or game.Data.RegimeObj(game.Data.Turn).AI Then
                                        ' With column 12 positive, a crossing needs a road leaving
                                        ' this hex on side i, a road on the neighbour's opposite
                                        ' side, and a river on side i without a bridge.
                                        If game.Data.MapObj(0).HexObj(x, z).RoadType(i) > -1 Then
                                            If game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).RoadType(control) > -1 Then
                                                If game.Data.MapObj(0).HexObj(x, z).RiverType(i) > -1 Then
                                                    If Not game.Data.MapObj(0).HexObj(x, z).Bridge(i) Then
                                                        foundCrossing = True
                                                    End If

                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            Next i
                        End If
                        ' With column 13 positive, an unbridged river on side i is enough and no
                        ' road is needed. Either loop can set foundCrossing. If both columns are 0
                        ' or less, no hex is marked.
                        If OKControl > 0 Then
                            For i = 0 To 5
                                control = i + 3
                                If control > 5 Then control = control - 6
                                tempCoord2 = game.HandyFunctionsObj.HexNeighbour(x, z, 0, i + 1)
                                If tempCoord2.onmap Then
                                    If (game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).Regime = game.Data.Turn) Or game.Data.RegimeObj(game.Data.Turn).AI Then
                                        If game.Data.MapObj(0).HexObj(x, z).RiverType(i) > -1 Then
                                            If Not game.Data.MapObj(0).HexObj(x, z).Bridge(i) Then
                                                foundCrossing = True
                                            End If
                                        End If
                                    End If
                                End If

                            Next i
                        End If

                        If Not foundCrossing Then
                            found = 0
                        End If

                        If found = 1 Then
                            game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 1
                        End If
                    End If
                Next z
            Next x

        End If
        ' Type 8 reads baselead from column 12. When it is 2, a hex also needs a unit that has
        ' received supply or fuel, or needs no supply. Any other value sets found2 up front.
        If cardType = 8 Then
            baselead = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 12)))

            For x = 0 To game.Data.MapObj(0).MapWidth
                For z = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                    found = 0
                    found2 = 0
                    If baselead <> 2 Then
                        found2 = 1
                    End If
                    If (game.Data.MapObj(0).HexObj(x, z).UnitCounter > -1) Then
                        If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x, z).UnitList(0)).Regime = game.Data.Turn Then found = 1
                        If baselead = 2 Then
                            ' Every unit in the stack is checked, not only the first. Hexes
                            ' without units never set found2, so with baselead 2 the VP and
                            ' supply-location hexes that have no units are not marked.
                            For i = 0 To game.Data.MapObj(0).HexObj(x, z).UnitCounter

                                u = game.Data.MapObj(0).HexObj(x, z).UnitList(i)

                                If game.Data.UnitObj(u).SupplyIn > 0 Or game.Data.UnitObj(u).FuelReceived > 0 Then
                                    found2 = 1
                                Else
                                    If game.Data.UnitObj(u).SupplyInReq = 0 Then
                                        found2 = 1
                                    End If
                                End If
                            Next i

                        End If
                    End If
                    If game.Data.MapObj(0).HexObj(x, z).VP > 0 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, z).LandscapeType).FuzzyOwnerAssured And _
                            game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then found = 1

                    If game.Data.MapObj(0).HexObj(x, z).Location2 > -1 And game.Data.MapObj(0).HexObj(x, z).Regime = game.Data.Turn Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplyBase Then found = 1
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, z).Location2).Type).isSupplySource Then found = 1
                    End If
                    ' The supply-layer test applies only when baselead is positive, which is the
                    ' same case in which the layer was prepared above. A value of 9999 or more
                    ' drops the hex.
                    If baselead > 0 AndAlso game.EditObj.TempSup(0).Value(x, z) >= 9999 Then found = 0
                    If (found = 1 And found2 = 1) Then
                        game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 1
                    End If

                Next z
            Next x

        End If
        ' Puts back the matrices saved at the start. baselead is recomputed because type 6
        ' overwrote it with a location type index, so this guard again matches the one that took
        ' the snapshot.
        If cardType = 6 Or cardType = 7 Or cardType = 8 Then

            If cardType = 8 Then
                baselead = CInt(Val(game.Data.StringListObj(strlistid_ops_temp).GetData(0, slot, 12)))
            Else
                baselead = 1
            End If
            If baselead > 0 Then

                If baselead > 0 Then
                    If Not IsNothing(dc2_1_TempSupTemp) Then
                        game.EditObj.TempSup(0) = dc2_1_TempSupTemp
                        If Not IsNothing(dc2_1_TempSupCameFromTemp) Then
                            game.EditObj.TempSupCameFrom(0) = dc2_1_TempSupCameFromTemp
                        End If
                    End If
                End If
            End If
        End If

        ' This pass runs after every branch, unknown card types included, so a hex whose landscape
        ' is BlackedOut never stays marked.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For z = 0 To game.Data.MapObj(0).MapHeight
                If (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, z).LandscapeType).BlackedOut) Then
                    game.Data.MapObj(0).HexObj(x, z).AreaCode(0) = 0
                End If
            Next z
        Next x

    End Sub

End Class
