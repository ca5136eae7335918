' Builds the current regime's operational action cards from a card-type table, then sets AI hints
' on every card that carries the operational marker. The first pass walks the card-type rows and
' runs each row's logic strings to decide whether the row's cards are withdrawn, blocked or
' granted. For each granted row it clones a template card, fills it from the operational table,
' adds it to the regime and appends its title to a shared message key. The second pass reads
' weather state from an external library when that library exists and sets AI labels from each
' card's operational mode. Passing a card type ID forces that single card to be granted and skips
' every check.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' libName selects the library whose string lists supply the card-type, operational and unit
    ''' tables. giveAlwaysCardTypeId of zero or below leaves normal processing over all rows in
    ''' place; a positive value forces one row.
    ''' </summary>
    Public Sub ExecHardcodedDC_OperationalCard_Assign(ByVal libName As String, Optional ByVal giveAlwaysCardTypeId As Integer = -1)

        ' Each paraSLID value is the index of a string list, found from a library name and a
        ' library-relative list number. The card-type table read here holds mode, allowance logic,
        ' set logic, a per-turn maximum and a disable logic string in columns 0 to 4.
        Dim paraSLID_CardTypeData As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))))
        Dim paraSLID_Operational As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))))

        Dim paraSLID_Unit As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))))

        ' Both vr_logic_lib lists are handed, by their IDs, to every logic-string check and set
        ' call below.
        Dim paraSLID_LogicConst As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0))))
        Dim paraSLID_GlobalVariables As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0))))

        ' Picks how cards without their own picture get one: 0 or 1 uses the unit table's column 2
        ' type, 2 uses column 3, and any other value keeps the template's picture.
        Dim tmpEventPicCounter As Integer = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(game.Data.Turn, "vr_operational", "defaultEventPicNr", 0)))

        ' -1 means process every row. A forced ID replaces it with a row index, so only that row
        ' is handled.
        Dim paraCardTypeId As Integer = -1
        Dim paraAddSpecial As Boolean = False

        If giveAlwaysCardTypeId > 0 Then
            ' FindRow searches column 0 for the given ID and yields the row index compared against
            ' paraCounter below.
            paraCardTypeId = CInt(Val(game.Data.StringListObj(paraSLID_CardTypeData).FindRow(0, giveAlwaysCardTypeId)))
            paraAddSpecial = True
        End If

        For paraCounter As Integer = 0 To game.Data.StringListObj(paraSLID_CardTypeData).Length

            ' With no forced ID every row passes. Otherwise only the matching row is processed,
            ' and the loop still runs to its end.
            If paraCardTypeId = -1 Or paraCounter = paraCardTypeId Then

                ' Column 0 is the row's mode. It is the key into the operational table and is
                ' stamped on each card as TempVar0, so existing cards of this type can be found
                ' later.
                Dim paraMode As Integer = CInt(Val(game.Data.StringListObj(paraSLID_CardTypeData).Data(paraCounter, 0)))
                Dim tmpTitle As String = game.Data.StringListObj(paraSLID_CardTypeData).Data(paraCounter, 1)
                Dim tmpText As String = game.Data.StringListObj(paraSLID_CardTypeData).Data(paraCounter, 2)

                Dim tmpMaxPerTurn As Integer = CInt(Val(game.Data.StringListObj(paraSLID_CardTypeData).Data(paraCounter, 3)))
                Dim tmpAllowanceSetDisableLogicString As String = game.Data.StringListObj(paraSLID_CardTypeData).Data(paraCounter, 4)

                ' Stays 0 for a forced card, so the forced path always reaches the add step below.
                Dim tmpForceRemove As Integer = 0
                Dim tmpAllowance As Integer
                If paraAddSpecial = False Then
                    ' An empty disable string counts as 0, which means keep and go on to the
                    ' allowance check.
                    If tmpAllowanceSetDisableLogicString.Length > 0 Then
                        tmpForceRemove = CheckLogicStringStart(game.Data.StringListObj(paraSLID_LogicConst).ID, game.Data.StringListObj(paraSLID_GlobalVariables).ID, tmpAllowanceSetDisableLogicString, 0, Nothing)
                    Else
                        tmpForceRemove = False
                    End If
                    ' Only a result of 1 withdraws existing cards. Any nonzero result also blocks
                    ' adding a new card this call, so a disabled type is removed and not
                    ' re-granted.
                    If tmpForceRemove = 1 Then
                        Dim tmpCardCount As Integer
                        ' Walks from the highest index down, so if removal shifts later entries,
                        ' no entry still to be checked is skipped.
                        For tmpCardCount = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter To 0 Step -1
                            Dim tmpId As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(tmpCardCount)
                            If game.Data.ActionCardObj(tmpId).TempVar0 = paraMode Then
                                game.Data.RegimeObj(game.Data.Turn).RemoveActionCard(tmpCardCount)
                            End If
                        Next
                    End If
                End If
                ' Reached with 0 either from an empty or passing disable check or because the card
                ' is forced.
                If tmpForceRemove = 0 Then
                    If paraAddSpecial = False Then
                        ' Column 1 of the card-type row is a logic string, not display text. Only
                        ' a result of exactly 1 grants the card, and an empty string refuses it.
                        If tmpTitle.Length > 0 Then
                            tmpAllowance = CheckLogicStringStart(game.Data.StringListObj(paraSLID_LogicConst).ID, game.Data.StringListObj(paraSLID_GlobalVariables).ID, tmpTitle, 0, Nothing)
                        Else
                            tmpAllowance = 0
                        End If
                        ' A maximum of 0 or below means no cap. Otherwise the cards of this mode
                        ' the regime already holds are counted, for example a max of 2 with 2 such
                        ' cards held refuses a third.
                        If tmpMaxPerTurn > 0 Then
                            Dim tmpMaxReachedCount As Integer = 0
                            For tmpCardCount As Integer = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                                Dim tmpId As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(tmpCardCount)
                                If game.Data.ActionCardObj(tmpId).TempVar0 = paraMode Then
                                    tmpMaxReachedCount = tmpMaxReachedCount + 1
                                End If
                            Next tmpCardCount
                            If tmpMaxReachedCount >= tmpMaxPerTurn Then
                                ' False converts to 0 here, so the allowance fails the later test
                                ' for 1.
                                tmpAllowance = False
                            End If
                        End If
                    Else
                        If paraAddSpecial = True Then
                            ' A forced card bypasses both the logic check and the per-turn cap.
                            tmpAllowance = 1
                        End If
                    End If
                    If tmpAllowance = 1 Then
                        ' The column 2 set-logic string runs only for normally granted cards,
                        ' before the card is built. A forced grant never fires its side effects.
                        If tmpText.Length > 0 And paraAddSpecial = False Then
                            ExecSetLogic(game.Data.StringListObj(paraSLID_LogicConst).ID, game.Data.StringListObj(paraSLID_GlobalVariables).ID, tmpText, 0, "")
                        End If

                        ' A template card tagged vr_operational is cloned into the slot after the
                        ' last card. The new card's index is then read back from
                        ' ActionCardCounter, which assumes the copy appended exactly one card.
                        Dim tmpDataID As Integer = game.Data.FindActionCard(Nothing, 1, "vr_operational")
                        ExecCopyActionCard(tmpDataID, game.Data.ActionCardCounter + 1, 0, 0, "")
                        Dim tmpActionCardID As Integer = game.Data.ActionCardCounter

                        game.Data.ActionCardObj(tmpActionCardID).TempVar0 = paraMode
                        ' 999888 marks the card as built by this routine. The AI pass below acts
                        ' only on cards carrying this value.
                        game.Data.ActionCardObj(tmpActionCardID).TempVar1 = 999888


                        ' Column 1 of the operational row selects the operation kind that drives
                        ' the tooltip, unit lookups and AI labels. Columns 12 to 17 are its six
                        ' numeric parameters, read as 0 when blank or non-numeric.
                        Dim paraOperationalMode As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 1)))
                        Dim paraData1 As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 12)))
                        Dim paraData2 As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 13)))
                        Dim paraData3 As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 14)))
                        Dim paraData4 As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 15)))
                        Dim paraData5 As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 16)))
                        Dim paraData6 As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 17)))

                        ' The operation kind also indexes the unit table. Columns 2 and 3 feed the
                        ' picture fallback, and column 0 is read but not used below.
                        Dim paraUnitTypeID As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Unit).GetData(0, paraOperationalMode, 0)))
                        Dim paraUnitTypeIDArc As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Unit).GetData(0, paraOperationalMode, 2)))
                        Dim paraUnitTypeIDElint As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Unit).GetData(0, paraOperationalMode, 3)))

                        ' A positive picture number in column 6 overrides the fallback, and both
                        ' the normal and alternate pictures get the same value.
                        Dim tmpEventPic As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 6)))
                        If tmpEventPic > 0 Then
                            game.Data.ActionCardObj(tmpActionCardID).EventPicNr = tmpEventPic
                            game.Data.ActionCardObj(tmpActionCardID).AlternateEventPicNr = tmpEventPic
                        Else
                            If tmpEventPicCounter <= 1 Then
                                Dim tmpUnitTypeID As Integer = game.Data.FindEventPic(paraUnitTypeIDArc, "vr_operational")
                                game.Data.ActionCardObj(tmpActionCardID).EventPicNr = tmpUnitTypeID
                                game.Data.ActionCardObj(tmpActionCardID).AlternateEventPicNr = tmpUnitTypeID
                            ElseIf tmpEventPicCounter = 2 Then
                                Dim tmpUnitTypeID As Integer = game.Data.FindEventPic(paraUnitTypeIDElint, "vr_operational")
                                game.Data.ActionCardObj(tmpActionCardID).EventPicNr = tmpUnitTypeID
                                game.Data.ActionCardObj(tmpActionCardID).AlternateEventPicNr = tmpUnitTypeID
                            End If
                        End If


                        ' From here tmpTitle and tmpText hold the display strings from operational
                        ' columns 2 and 3, replacing the logic strings they held earlier. This
                        ' title is also the one written to the message list.
                        tmpTitle = game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 2)
                        tmpText = game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 3)

                        Dim tmpMouseOver As String = ""
                        ' An optional prefix from column 18 leads the tooltip. A blank line
                        ' separates it from the generated block only when the kind is 1 to 8 and
                        ' the prefix is non-empty.
                        If game.Data.StringListObj(paraSLID_Operational).Width >= 18 Then tmpMouseOver = tmpMouseOver & game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 18)
                        If paraOperationalMode >= 1 And paraOperationalMode <= 8 And Len(tmpMouseOver) > 0 Then
                            tmpMouseOver = tmpMouseOver & vbCrLf & vbCrLf
                        End If

                        ' Each operation kind writes a fixed heading and labels its parameters.
                        ' For example, kind 1 with parameters 3,10,5,20,50,2 lists three attacks
                        ' per aircraft, soft 10, hard 5, and so on; any other kind adds nothing
                        ' more.
                        If paraOperationalMode = 1 Then
                            tmpMouseOver = tmpMouseOver & "Air attack against any Hex:" & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Number of attacks/aircraft: " & paraData1.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Soft Attack per aircraft: " & paraData2.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Hard Attack per aircraft: " & paraData3.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Flak Points needed to half effect of 1 aircraft: " & paraData4.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Max structural damage done by 1 aircraft: " & paraData5.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Max traffic points caused by 1 aircraft: " & paraData6.ToString

                        ElseIf paraOperationalMode = 2 Then
                            tmpMouseOver = tmpMouseOver & "Supply drop on any Hex:" & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Number of transport aircraft: " & paraData1.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Supply points per aircraft: " & paraData2.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Fuel points per aircraft: " & paraData3.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Flak Points needed to half effect of 1 aircraft: " & paraData4.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Range in AP around drop point: " & paraData5.ToString

                        ElseIf paraOperationalMode = 3 Then
                            tmpMouseOver = tmpMouseOver & "Air recon on any Hex:" & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Number of recon aircraft: " & paraData1.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Real recon points per aircraft: " & paraData2.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Range in hex from target hex: " & paraData3.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Recon divider per hex distance from target hex: " & paraData4.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Flak Points needed to half effect of 1 aircraft: " & paraData5.ToString

                        ElseIf paraOperationalMode = 4 Then
                            tmpMouseOver = tmpMouseOver & "Paradrops on a Hex:" & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Number of transport aircraft: " & paraData1.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Flak Points needed to half effect of 1 aircraft: " & paraData2.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Dispersal range of paratroopers: " & paraData3.ToString & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-If bad weather chance for mission being cancelled completely (or going ahead with full unit)."

                        ElseIf paraOperationalMode = 5 Then
                            tmpMouseOver = tmpMouseOver & "Unit appears anywhere:" & vbCrLf
                            tmpMouseOver = tmpMouseOver & "Can be played on friendly or enemy hex." & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Maximum distance from a friendly unit: " & paraData1.ToString

                        ElseIf paraOperationalMode = 6 Then
                            tmpMouseOver = tmpMouseOver & "Place supply base:" & vbCrLf
                            tmpMouseOver = tmpMouseOver & "Needs to be played on a hex with assured ownership." & vbCrLf
                            tmpMouseOver = tmpMouseOver & "Needs to be played on a hex a link to a Supply Source." & vbCrLf
                            tmpMouseOver = tmpMouseOver & "Needs to be played on a hex with a road." & vbCrLf
                            tmpMouseOver = tmpMouseOver & "-Supply/fuel reserves filled up for: " & paraData1.ToString & "%" & vbCrLf
                            ' Only the values 0 and 1 print a line, so any other value leaves the
                            ' upgrade line out.
                            If paraData2 = 1 Then tmpMouseOver = tmpMouseOver & "-Allow upgrading an existing supply base: YES"
                            If paraData2 = 0 Then tmpMouseOver = tmpMouseOver & "-Allow upgrading an existing supply base: NO"

                        ElseIf paraOperationalMode = 7 Then
                            tmpMouseOver = tmpMouseOver & "Bridge construct/repair:" & vbCrLf
                            tmpMouseOver = tmpMouseOver & "Needs to be played on a hex with assured ownership." & vbCrLf
                            tmpMouseOver = tmpMouseOver & "Needs to be played on a hex a link to a Supply Source." & vbCrLf
                            ' In kind 7 the second parameter controls construct and the first
                            ' controls repair, which is the reverse of their column order.
                            If paraData2 = 0 Then tmpMouseOver = tmpMouseOver & "-Can be used for construct: NO" & vbCrLf
                            If paraData2 = 1 Then tmpMouseOver = tmpMouseOver & "-Can be used for construct: YES" & vbCrLf
                            If paraData1 = 0 Then tmpMouseOver = tmpMouseOver & "-Can be used for repair: NO"
                            If paraData1 = 1 Then tmpMouseOver = tmpMouseOver & "-Can be used for repair: YES"

                        ElseIf paraOperationalMode = 8 Then
                            tmpMouseOver = tmpMouseOver & "New unit:" & vbCrLf
                            ' 1 and 2 print different placement rules, and any other value gives
                            ' only the heading.
                            If paraData1 = 1 Then tmpMouseOver = tmpMouseOver & "Needs to be played on a hex with assured ownership." & vbCrLf
                            If paraData1 = 1 Then tmpMouseOver = tmpMouseOver & "Needs to be played on a hex that is in presumed supply of a Supply Source."
                            If paraData1 = 2 Then tmpMouseOver = tmpMouseOver & "Needs to be played on a hex with an in-supply friendly unit that is in presumed supply of a Supply Source."

                        End If

                        ' Column 4 gives the PP cost, column 5 the colour scheme and column 7 the
                        ' category.
                        Dim tmpCost As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 4)))
                        Dim tmpColorScheme As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 5)))
                        Dim tmpCategory As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, paraMode, 7)))

                        game.Data.ActionCardObj(tmpActionCardID).Title = tmpTitle
                        game.Data.ActionCardObj(tmpActionCardID).Text = tmpText
                        game.Data.ActionCardObj(tmpActionCardID).MouseOver = tmpMouseOver
                        game.Data.ActionCardObj(tmpActionCardID).PPCost = tmpCost
                        game.Data.ActionCardObj(tmpActionCardID).ColorScheme = tmpColorScheme
                        game.Data.ActionCardObj(tmpActionCardID).Category = tmpCategory
                        ' Only categories 2 to 5 are kept. For example, 0, 1 or 7 become 1, while
                        ' 3 stays 3.
                        If tmpCategory <= 1 Or tmpCategory > 5 Then
                            game.Data.ActionCardObj(tmpActionCardID).Category = 1
                        End If

                        game.Data.RegimeObj(game.Data.Turn).AddActionCard(tmpActionCardID)
                        ' The title is appended as "* title" plus a line break to the
                        ' cards_message key of vr_logic_lib, so titles build up across rows and
                        ' calls. A missing key starts the list empty.
                        Dim tmpEventRelatedLibID As Integer = CInt(Val(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
                        If tmpEventRelatedLibID > -1 Then
                            Dim tmpList As String = CheckKey(tmpEventRelatedLibID, "cards_message", 0, 0)
                            If tmpList = "KEY_NOT_FOUND" Then tmpList = ""
                            tmpList = tmpList & "* " & tmpTitle
                            tmpList = tmpList & vbCrLf
                            ExecKey(tmpEventRelatedLibID, "cards_message", tmpList, "", "")
                        End If

                    End If
                End If
            End If
        Next

        'External Weather DATA
        Dim tmpWeatherExists As Boolean = False
        ' Without the weather library, weatherType and dayType stay 0, which leads to a threshold
        ' of 0 below.
        If game.Data.FindLibrary("VR Weather Library") > -1 Then
            tmpWeatherExists = True
        End If
        Dim tmpWeatherH2H As String = ""
        Dim tmpWeatherReport As String = ""
        Dim paraWeatherType As Integer
        Dim paraDayType As Integer
        If tmpWeatherExists = True Then
            ' The day and weather lists come from list numbers 9 and 11 of that library. Column 1
            ' at the current type gives the text, and both strings are read but not used below.
            Dim paraDayStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 9, 0, 0))
            Dim paraWeatherStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 11, 0, 0))

            paraWeatherType = CInt(Val(CheckLibVarGlobal("VR Weather Library", "weatherType", 0, 0)))
            paraDayType = CInt(Val(CheckLibVarGlobal("VR Weather Library", "dayType", 0, 0)))

            tmpWeatherH2H = game.Data.StringListObj(paraWeatherStringID).GetData(0, paraWeatherType, 1)
            tmpWeatherReport = game.Data.StringListObj(paraDayStringID).GetData(0, paraDayType, 1)
        End If
        Dim paraWeatherThreshold As Integer = 100

        ' Day type 4 forces a threshold of 0. Otherwise weather types 1, 2, 3 and 5 give 100, 50,
        ' 25 and 12, and any other type gives 0.
        If paraDayType = 4 Then
            paraWeatherThreshold = 0
        Else
            If paraWeatherType = 1 Then
                paraWeatherThreshold = 100
            ElseIf paraWeatherType = 2 Then
                paraWeatherThreshold = 50
            ElseIf paraWeatherType = 3 Then
                paraWeatherThreshold = 25
            ElseIf paraWeatherType = 5 Then
                paraWeatherThreshold = 12
            Else
                paraWeatherThreshold = 0
            End If
        End If

        Dim tmpQty As Integer
        Dim tmpQty2 As Integer
        ' This runs over all of the regime's cards, including ones granted on earlier calls, and
        ' labels only those with the marker and a positive mode.
        For tmpCardCount As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter To 0 Step -1
            Dim tmpCardID As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(tmpCardCount)
            Dim tmpValue1 As Integer = game.Data.ActionCardObj(tmpCardID).TempVar0

            If game.Data.ActionCardObj(tmpCardID).TempVar1 = 999888 Then
                If tmpValue1 > 0 Then
                    ' The mode stored on the card is mapped back to its operation kind through
                    ' column 1. Kind 3, and any kind outside those listed, leaves the labels as
                    ' they are.
                    Dim tmpOperationMode As Integer = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, tmpValue1, 1)))
                    If tmpOperationMode = 1 Then
                        game.Data.ActionCardObj(tmpCardID).AILabel = 3
                        game.Data.ActionCardObj(tmpCardID).AILabel2 = 1
                        ' Air attack cards lose both labels when the threshold is under 20. For
                        ' example, weather type 5 gives 12 and clears them, while type 3 gives 25
                        ' and keeps them.
                        If paraWeatherThreshold < 20 Then
                            game.Data.ActionCardObj(tmpCardID).AILabel = 0
                            game.Data.ActionCardObj(tmpCardID).AILabel2 = 0
                        End If
                    ElseIf tmpOperationMode = 2 Then
                        game.Data.ActionCardObj(tmpCardID).AILabel = 4
                    ElseIf tmpOperationMode = 4 Then
                        game.Data.ActionCardObj(tmpCardID).AILabel = 5
                    ElseIf tmpOperationMode = 5 Then
                        game.Data.ActionCardObj(tmpCardID).AILabel = 5
                    ElseIf tmpOperationMode = 6 Then
                        game.Data.ActionCardObj(tmpCardID).AILabel = 8
                        ' Kind 6 copies the quantity in column 11 into AILabel2.
                        tmpQty = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, tmpValue1, 11)))
                        game.Data.ActionCardObj(tmpCardID).AILabel2 = tmpQty
                    ElseIf tmpOperationMode = 7 Then
                        tmpQty = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, tmpValue1, 12)))
                        tmpQty2 = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, tmpValue1, 13)))
                        ' Kind 7 gets label 6 only if column 12 or column 13 is positive, so a
                        ' bridge card with neither keeps whatever label the template had.
                        If tmpQty > 0 Then
                            game.Data.ActionCardObj(tmpCardID).AILabel = 6
                        ElseIf tmpQty2 > 0 Then
                            game.Data.ActionCardObj(tmpCardID).AILabel = 6
                        End If
                    ElseIf tmpOperationMode = 8 Then
                        game.Data.ActionCardObj(tmpCardID).AILabel = 1
                        ' Kind 8 takes its quantity from column 8 and falls back to column 9 when
                        ' column 8 is below 1.
                        tmpQty = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, tmpValue1, 8)))
                        If tmpQty < 1 Then
                            tmpQty = CInt(Val(game.Data.StringListObj(paraSLID_Operational).GetData(0, tmpValue1, 9)))
                        End If
                        game.Data.ActionCardObj(tmpCardID).AILabel2 = tmpQty
                    End If
                End If
            End If
        Next

    End Sub

End Class
