' Provides the check functions that event scripts evaluate, plus a few string-writing and exec
' commands. The functions turn game flags into 1 or 0, look up move origins and action cards, do
' integer arithmetic, handle "@"-separated lists and operator expressions, and scan the map's area
' slots. Every Check function takes four arguments, ignores the ones it does not need, and returns
' an Integer or String; -1, 0 or "" mean not found or out of range. State is read from game.Data
' and game.EditObj, and the two Exec subs write back into game.Data.RealTempString. ExecuteExec
' collects a command line's arguments for DoExec and can record its run time in profileExec.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    '-----------------------------------------PopupCheck_Functions------------------------------------------
    Function CheckPopupSkipped(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Returns SkippedPreSelectPopup as 1 when set and 0 otherwise; all four arguments are
        ' ignored.
        If game.EditObj.SkippedPreSelectPopup = True Then
            CheckPopupSkipped = 1
        Else
            CheckPopupSkipped = 0
        End If
    End Function

    ''' <summary>
    ''' Turns the fog-of-war switch into 1 or 0 for script use; the arguments are ignored.
    ''' </summary>
    Function CheckFow(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.FOWOn = True Then
            CheckFow = 1
        Else
            CheckFow = 0
        End If
    End Function

    ''' <summary>
    ''' Reads the origin stored in TempCameFrom(0) for hex (dat1, dat2) and returns its x, or -1
    ''' when that entry is not on the map. CheckMoveOriginY does the same for y, so a script needs
    ''' both calls to get the whole coordinate.
    ''' </summary>
    Function CheckMoveOriginX(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim tcf As Coordinate

        tcf = game.EditObj.TempCameFrom(0).Value(dat1, dat2)
        If tcf.onmap = True Then
            CheckMoveOriginX = tcf.x
        Else
            CheckMoveOriginX = -1
        End If
    End Function

    Function CheckMoveOriginY(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim tcf As Coordinate

        tcf = game.EditObj.TempCameFrom(0).Value(dat1, dat2)
        If tcf.onmap = True Then
            CheckMoveOriginY = tcf.y
        Else
            CheckMoveOriginY = -1
        End If
    End Function

    ''' <summary>
    ''' Valid card numbers run from 0 to ActionCardCounter inclusive. Anything outside gives -1,
    ''' which cannot be told apart from a card whose PPCost is itself -1.
    ''' </summary>
    Function CheckActionCardPPCost(ByVal t1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If t1 < 0 Then
            CheckActionCardPPCost = -1
        Else
            If t1 > game.Data.ActionCardCounter Then
                CheckActionCardPPCost = -1
            Else
                CheckActionCardPPCost = game.Data.ActionCardObj(t1).PPCost
            End If
        End If

    End Function

    Function CheckActionCardTempVar(ByVal t1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer

        If t1 < 0 Then
            CheckActionCardTempVar = -1
        Else
            If t1 > game.Data.ActionCardCounter Then
                CheckActionCardTempVar = -1
            Else
                ' Any dat2 other than 0 selects TempVar1, so 1, 2 and -5 all read the second
                ' variable.
                If dat2 = 0 Then
                    CheckActionCardTempVar = game.Data.ActionCardObj(t1).TempVar0
                Else
                    CheckActionCardTempVar = game.Data.ActionCardObj(t1).TempVar1
                End If
            End If
        End If

    End Function

    Function CheckModulo(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim Val2 As Integer
        ' Adding t2 first lifts small negatives into range before Mod, whose sign follows the
        ' dividend. With t2 5, a t1 of -3 gives 2 Mod 5 = 2, and a t1 of 7 gives 12 Mod 5 = 2,
        ' which is unchanged. Values below -t2 still come out negative.
        t1 += t2

        ' A divisor of 0 or less returns 0 instead of raising a division error.
        If t2 <= 0 Then
            CheckModulo = 0
            Exit Function
        End If
        Val2 = t1 Mod t2
        CheckModulo = Val2
    End Function

    Function CheckSqrt(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Math.Sqrt returns a Double, and with Option Strict Off the assignment to Integer rounds
        ' it to the nearest whole number, ties to even. So 10 gives 3.162 and then 3, and 20 gives
        ' 4.47 and then 4.
        t1 = Math.Sqrt(t1)
        CheckSqrt = t1
    End Function

    Function CheckMultiplyByVerySmallNumber(ByVal st1 As String, ByVal t2 As Integer, ByVal t3 As Integer, ByVal y2 As Integer) As Integer
        Dim f As Single
        Dim lg As Long

        ' st1 is converted implicitly to Long, so a number too large for Integer can be passed as
        ' text. A t3 from 1 to 10 divides t2 by that power of ten; any other t3 leaves t2
        ' unscaled.
        lg = st1
        f = t2
        If t3 > 0 Then
            If t3 = 1 Then f /= 10
            If t3 = 2 Then f /= 100
            If t3 = 3 Then f /= 1000
            If t3 = 4 Then f /= 10000
            If t3 = 5 Then f /= 100000
            If t3 = 6 Then f /= 1000000
            If t3 = 7 Then f /= 10000000
            If t3 = 8 Then f /= 100000000
            If t3 = 9 Then f /= 1000000000
            If t3 = 10 Then f /= 10000000000.0F

        End If
        ' The product is computed as Single and rounded back to Long, then to the Integer result:
        ' st1 "250000", t2 3, t3 2 gives 0.03 and then 7500. Single keeps only about seven
        ' significant digits of a large st1.
        lg = lg * f
        CheckMultiplyByVerySmallNumber = lg

    End Function

    Function CheckSqrt2(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal y2 As Integer) As Integer
        Dim f As Single
        Dim i As Integer
        f = t1
        ' Takes t2 successive square roots, then scales by t3 and rounds: 16, 2, 10 gives 4, then
        ' 2, then 20. A t2 of 0 or less skips the loop and returns t1 times t3.
        For i = 1 To t2
            f = Math.Sqrt(f)
        Next i
        t1 = f * t3
        CheckSqrt2 = t1
    End Function

    Function CheckSqrt3(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal t4 As Integer) As Integer
        Dim f As Single
        Dim i As Integer
        ' A t2 of 0 is treated as 1, as SET TEMPVAR /= does, since the infinite or NaN quotient
        ' would throw when converted. Example: 1, 16, 1, 100 gives 0.0625, then 0.25, then 25.
        f = t1 / If(t2 = 0, 1, t2)
        For i = 1 To t3
            f = Math.Sqrt(f)
        Next i
        t1 = f * t4
        CheckSqrt3 = t1
    End Function

    Function CheckPowerLong(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal t4 As Integer) As String
        Dim l As Long
        ' Both factors are widened to Long before multiplying, so the square cannot overflow
        ' Integer: 100000 gives "10000000000". Only t1 is used, and the result is text because it
        ' may not fit an Integer.
        l = CLng(t1) * CLng(t1)
        CheckPowerLong = l.ToString
    End Function

    Function CheckDecimal(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal y2 As Integer) As String
        Dim f As Single
        Dim d As Double
        Dim i As Integer
        Dim st1 As String
        ' t1 / t2 is computed in Single and then rounded to t3 decimals: 10, 3, 2 gives 3.333 and
        ' then "3.33". The text comes from Double.ToString, so its decimal separator follows the
        ' current culture.
        f = t1 / t2
        d = Math.Round(f, t3)
        st1 = d.ToString
        CheckDecimal = st1
    End Function


    Function CheckRandomNumber(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' An empty or reversed range returns t1 without drawing, so both 5, 5 and 8, 2 give their
        ' t1.
        If t1 >= t2 Then
            CheckRandomNumber = t1
            Exit Function
        End If
        ' The bound t2 + 1 lets t2 itself be drawn when the upper bound is exclusive, so 3, 6
        ' yields 3, 4, 5 or 6.
        CheckRandomNumber = Int(RandyNumber.Next(t1, t2 + 1))
    End Function

    Function CheckFirstActionCardWith(ByVal regnr As Integer, ByVal t0 As Integer, ByVal t1 As Integer, ByVal libname As String) As Integer
        Dim i As Integer
        Dim j As Integer

        ' A regnr of -1 scans every action card in index order; any other value scans only that
        ' regime's card list, in its order, and returns the global card number. A t0 or t1 of -1
        ' matches any value, and libname "" matches any card. A named library needs the card's
        ' library slot to hold a library of that name. The first match wins, and no match gives
        ' -1.
        If regnr = -1 Then
            For i = 0 To game.Data.ActionCardCounter
                If game.Data.ActionCardObj(i).TempVar0 = t0 Or t0 = -1 Then
                    If game.Data.ActionCardObj(i).TempVar1 = t1 Or t1 = -1 Then
                        If libname = "" Then
                            CheckFirstActionCardWith = i
                            Exit Function
                        End If
                        ' Cards without a library slot cannot match a named library, and skipping
                        ' them also keeps LibraryObj from being indexed with -1.
                        If game.Data.ActionCardObj(i).LibId.libSlot = -1 Then
                            Continue For
                        End If
                        If game.Data.LibraryObj(game.Data.ActionCardObj(i).LibId.libSlot).name = libname Then
                            CheckFirstActionCardWith = i
                            Exit Function
                        End If
                    End If
                End If
            Next
        Else
            For j = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
                i = game.Data.RegimeObj(regnr).ActionCard(j)
                If game.Data.ActionCardObj(i).TempVar0 = t0 Or t0 = -1 Then
                    If game.Data.ActionCardObj(i).TempVar1 = t1 Or t1 = -1 Then
                        If libname = "" Then
                            CheckFirstActionCardWith = i
                            Exit Function
                        End If
                        If game.Data.ActionCardObj(i).LibId.libSlot = -1 Then
                            Continue For
                        End If
                        If game.Data.LibraryObj(game.Data.ActionCardObj(i).LibId.libSlot).name = libname Then
                            CheckFirstActionCardWith = i
                            Exit Function
                        End If
                    End If
                End If
            Next
        End If
        CheckFirstActionCardWith = -1
    End Function

    Function CheckAbs(ByVal t1 As Integer, ByVal t2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        t1 = Math.Abs(t1)
        CheckAbs = t1
    End Function

    ''' <summary>
    ''' pos is 1-based and len counts characters: "abcdef", 2, 3 gives "bcd". Substring throws
    ''' ArgumentOutOfRangeException when pos is below 1 or the span runs past the end of s1.
    ''' </summary>
    Function CheckSubString(ByVal s1 As String, ByVal pos As Integer, ByVal len As Integer, ByVal y2 As Integer) As String
        Dim r As String
        'Pos is starting from 1 not 0 so decrease by 1
        r = s1.Substring(pos - 1, len)
        CheckSubString = r

    End Function

    Function CheckCapitalize(ByVal s1$, ByVal modey%, ByVal dat3%, ByVal dat4%) As String
        Dim r As String
        Dim more$
        Dim i As Integer
        ' Mode 0 upper-cases the first character, mode 1 also each character after a space, and
        ' modes 2 and 3 change the whole string to upper or lower case. Any other mode leaves r
        ' unassigned and returns Nothing. An empty s1 makes Substring(0, 1) throw in modes 0 and
        ' 1.
        If modey = 0 Then
            'Just capitalize first.
            r = s1.Substring(0, 1)
            r = r.ToUpper
            r = r & s1.Substring(1)
        ElseIf modey = 1 Then
            r = s1.Substring(0, 1)
            r = r.ToUpper
            r = r & s1.Substring(1)
            i = 1
            ' The loop ends when InStr finds no more spaces (0) or a space is the last character,
            ' since then no character follows it.
            Do Until i >= r.Length Or i <= 0
                ' InStr is 1-based, so a space at position i puts the next character at zero-based
                ' index i and 1-based position i + 1, which CheckAppendString mode 1 overwrites.
                ' For "big red dog" it finds spaces at 4 and 8 and upper-cases "r" and "d".
                i = InStr(i + 1, r, " ")

                If i > 0 And i < r.Length Then
                    more = r.Substring(i, 1)
                    more = more.ToUpper
                    r = CheckAppendString(r, i + 1, more, 1)
                End If
            Loop
        ElseIf modey = 2 Then
            r = s1.ToUpper
        ElseIf modey = 3 Then
            r = s1.ToLower
        End If
        CheckCapitalize = r
    End Function

    Function CheckStringPart(ByVal tempstr As String, ByVal party As Integer, ByVal dat3 As Integer, ByVal modey As Integer) As String
        Dim r As String
        Dim StrSplit() As String


        Dim st As String

        r = tempstr

        ' Empty text has no parts, so every party gives "".
        If r = "" Then
            CheckStringPart = ""
            Exit Function
        End If

        ' Parts are separated by "@" and numbered from 1, and empty parts between adjacent
        ' separators count: in "a@@c" part 2 is "" and part 3 is "c". A party past the last part,
        ' or below 1, returns "".
        StrSplit = r.Split("@")

        If StrSplit.GetUpperBound(0) < 0 Then
            CheckStringPart = ""
            Exit Function
        ElseIf party - 1 > StrSplit.GetUpperBound(0) Then
            CheckStringPart = ""
            Exit Function
        End If
        If party < 1 Then
            CheckStringPart = ""
            Exit Function
        End If


        st = StrSplit(party - 1)

        CheckStringPart = st
    End Function

    Function CheckLogicPart(ByVal tempstr As String, ByVal party As Integer, ByVal dat3 As Integer, ByVal modey As Integer) As String
        Dim r As String
        Dim StrSplit() As String
        Dim splitstr As String
        Dim st As String

        r = tempstr

        If r = "" Then
            CheckLogicPart = ""
            Exit Function
        End If
        splitstr = "="
        ' Each later test overrides the earlier ones. When several operators occur, the priority
        ' is + over - over / over * over > over < over the default =. Only an operator after the
        ' first character counts, so a leading sign as in "-5" is not taken as the split point.
        If r.IndexOf("<") > 0 Then
            splitstr = "<"
        End If
        If r.IndexOf(">") > 0 Then
            splitstr = ">"
        End If
        If r.IndexOf("*") > 0 Then
            splitstr = "*"
        End If
        If r.IndexOf("/") > 0 Then
            splitstr = "/"
        End If
        If r.IndexOf("-") > 0 Then
            splitstr = "-"
        End If
        If r.IndexOf("+") > 0 Then
            splitstr = "+"
        End If


        ' Splits on the single chosen character. Fewer than two pieces returns "", as when "=" is
        ' the default but absent.
        StrSplit = r.Split(splitstr)


        If StrSplit.GetUpperBound(0) < 0 Then
            CheckLogicPart = ""
            Exit Function
        ElseIf 1 > StrSplit.GetUpperBound(0) Then
            CheckLogicPart = ""
            Exit Function
        End If
        ' Party 1 gives the left operand, 2 the operator, and any other number the second piece
        ' only. So "x+3" gives "x", "+" and "3", while "a<=b" splits on "<" and gives "=b" as the
        ' right piece.
        If party = 1 Then

            st = StrSplit(0)
        ElseIf party = 2 Then
            st = splitstr
        Else
            st = StrSplit(1)
        End If

        CheckLogicPart = st
    End Function
    Function CheckStringPartCounter(ByVal tempstr As String, ByVal party As Integer, ByVal dat3 As Integer, ByVal modey As Integer) As Integer
        Dim r As String
        Dim StrSplit() As String

        Dim st As String

        r = tempstr


        ' Counts "@"-separated parts, empty ones included: "" gives 0, "a" gives 1 and "a@@b"
        ' gives 3. The count matches the highest party CheckStringPart accepts.
        If r = "" Then
            CheckStringPartCounter = 0
            Exit Function
        End If

        StrSplit = r.Split("@")

        CheckStringPartCounter = StrSplit.GetUpperBound(0) + 1
    End Function

    ''' <summary>
    ''' tempstr is an index into game.Data.RealTempString, not the text itself; only party and dat3
    ''' are used.
    ''' </summary>
    Sub ExecSetStringPart(ByVal tempstr As Integer, ByVal party As Integer, ByVal dat3 As String, ByVal modey As Integer, ByVal datastring As String)
        Dim r As String
        Dim StrSplit() As String

        Dim i As Integer


        r = game.Data.RealTempString(tempstr)

        ' An empty stored string becomes dat3 whatever party is, so writing part 3 of "" yields
        ' dat3 as part 1.
        If r = "" Then
            game.Data.RealTempString(tempstr) = dat3
            Exit Sub
        End If

        StrSplit = r.Split("@")

        ' A party past the last part grows the array with ReDim Preserve. The new slots in between
        ' are Nothing and are joined as empty parts, so "a@b" with party 4 and "x" gives "a@b@@x".
        If StrSplit.GetUpperBound(0) < party - 1 Then
            ReDim Preserve StrSplit(party - 1)
            StrSplit(party - 1) = dat3
        Else
            StrSplit(party - 1) = dat3
        End If

        ' Rejoins the parts with "@" between them and none after the last, then stores the result
        ' back into the same slot.
        r = ""
        For i = 0 To StrSplit.GetUpperBound(0)
            If IsNothing(StrSplit(i)) = True Then StrSplit(i) = ""
            r = r & StrSplit(i)
            If i < StrSplit.GetUpperBound(0) Then r = r & "@"
        Next i
        game.Data.RealTempString(tempstr) = r

    End Sub


    Sub ExecStringPartAdd(ByVal tempstr As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal modey As Integer, ByVal datastring As String)
        Dim r As String
        Dim StrSplit() As String


        Dim i As Integer


        r = game.Data.RealTempString(tempstr)

        ' An empty slot takes dat2 alone, so the list does not start with an empty part. Otherwise
        ' dat2 is added as a new last part: "a@b" plus "c" gives "a@b@c".
        If r = "" Then
            game.Data.RealTempString(tempstr) = dat2
            Exit Sub
        End If

        game.Data.RealTempString(tempstr) += "@" & dat2


    End Sub

    ''' <summary>
    ''' pos is 1-based. Mode 1 overwrites: the first pos - 1 characters of s1, then s2, then
    ''' whatever of s1 lies beyond the new length. So "abcdef", 3, "XY" gives "abXYef", and the
    ''' length is kept unless s2 runs past the end. Mode 0 inserts instead, giving "abXYcdef". Other
    ''' modes return Nothing.
    ''' </summary>
    Function CheckAppendString(ByVal s1$, ByVal pos%, ByVal s2$, ByVal modey%) As String

        If modey = 1 Then
            If pos > 1 Then
                CheckAppendString = s1.Substring(0, pos - 1)
            Else
                CheckAppendString = ""
            End If
            CheckAppendString &= s2


            Dim lens1 As Integer
            Dim lens2 As Integer
            lens2 = CheckAppendString.Length
            lens1 = s1.Length
            If lens1 > lens2 Then CheckAppendString &= s1.Substring(lens2, lens1 - lens2)
            Exit Function
        End If
        If modey = 0 Then
            If pos > 1 Then
                CheckAppendString = s1.Substring(0, pos - 1)
            Else
                CheckAppendString = ""
            End If
            CheckAppendString &= s2


            If pos > 1 Then
                CheckAppendString &= s1.Substring(pos - 1)
            Else
                CheckAppendString &= s1
            End If
            Exit Function
        End If


    End Function

    Function CheckSlotOwnerPercentage(ByVal slotnr As Integer, ByVal startval As Integer, ByVal endval As Integer, ByVal owner As Integer) As Integer
        Dim i As Integer
        Dim c1 As Integer
        Dim c2 As Integer
        Dim j As Integer
        Dim c3 As Integer
        Dim percentage As Single

        Dim result As Integer
        ' owner is passed through GetRegime before it is compared with hex regimes.
        owner = game.HandyFunctionsObj.GetRegime(owner)
        ' MapWidth and MapHeight are inclusive upper indices. c3 counts hexes whose slot value
        ' lies in startval..endval, and c1 counts those of them held by owner.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i, j).AreaCode(slotnr) >= startval And game.Data.MapObj(0).HexObj(i, j).AreaCode(slotnr) <= endval Then
                    c3 += 1
                    If game.Data.MapObj(0).HexObj(i, j).Regime = owner Then
                        c1 += 1
                    End If
                End If
            Next j
        Next i

        If c3 > 0 Then
            ' The share is a Single fraction scaled to percent and rounded to Integer, ties to
            ' even: 3 of 8 hexes gives 0.375, then 37.5, then 38. No matching hexes gives 0
            ' instead of a division by zero.
            percentage = c1 / c3
            result = percentage * 100
            Return result
        Else
            Return 0
        End If
    End Function

    Function CheckSlotFirstXY(ByVal slotnr As Integer, ByVal vally As Integer, ByVal mode As Integer, ByVal t4 As Integer) As Integer
        Dim i As Integer
        Dim j As Integer
        ' Slot values below 1 are not searched and give -1.
        If vally < 1 Then
            CheckSlotFirstXY = -1
            Exit Function
        End If
        ' Scans x outer and y inner, so the first match has the lowest x and, within it, the
        ' lowest y. Mode 1 returns x, 2 returns y and 3 the hex's regime. Any other mode never
        ' returns early and ends with -1, as does a value found nowhere.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i, j).AreaCode(slotnr) = vally Then
                    If mode = 1 Then
                        CheckSlotFirstXY = i
                        Exit Function
                    End If
                    If mode = 2 Then
                        CheckSlotFirstXY = j
                        Exit Function
                    End If
                    If mode = 3 Then
                        CheckSlotFirstXY = game.Data.MapObj(0).HexObj(i, j).Regime
                        Exit Function
                    End If

                End If
            Next j
        Next i

        CheckSlotFirstXY = -1
    End Function

    Function CheckSlotNotInAIList(ByVal slotnr As Integer, ByVal startval As Integer, ByVal endval As Integer, ByVal maxDist As Integer) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim c3 As Integer
        Dim percentage As Single
        Dim tx As Integer
        Dim ty As Integer
        Dim id As Integer
        Dim distance As Integer
        Dim arrayfield As Integer
        Dim PathFindSpecialList As SimpleList
        Dim reg As Integer
        Dim k As Integer
        Dim q As Integer
        Dim Unr As Integer
        Dim found As Boolean
        Dim result As Integer
        ' Distances are measured from game.EditObj.AreaX/AreaY, for the regime whose turn it is.
        tx = game.EditObj.AreaX
        ty = game.EditObj.AreaY
        PathFindSpecialList = New SimpleList
        reg = game.HandyFunctionsObj.GetRegime(game.Data.Turn)
        ' The loop below reads game.EditObj.TempValue(0) for each hex and treats a value up to
        ' RuleVar(3) as reachable, so this prediction must run first.
        game.HandyFunctionsObj.MakeMovePrediction2(reg, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), tx, ty, game.EditObj.EventMap, True, True, True, _
                True, True, True, False, False, False, False, True, 0, False, False, False, False, -1, _
                -1, -1, -1, 0, maxDist, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)


        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ' Qualifying hexes are owned by reg, reachable, and have a slot value in
                ' startval..endval. They are grouped by that value: Weight sums their distances
                ' from the start and Data1 counts them.
                If game.Data.MapObj(0).HexObj(i, j).AreaCode(slotnr) >= startval And game.Data.MapObj(0).HexObj(i, j).AreaCode(slotnr) <= endval Then
                    If game.Data.MapObj(0).HexObj(i, j).Regime = reg Then
                        If game.EditObj.TempValue(0).Value(i, j) <= game.Data.RuleVar(3) Then 'OK, we can reach this field.

                            id = game.Data.MapObj(0).HexObj(i, j).AreaCode(slotnr)
                            distance = game.HandyFunctionsObj.Distance(tx, ty, 0, i, j, 0, 9999)
                            arrayfield = PathFindSpecialList.FindNr(id, -1, -1, -1, -1, -1)
                            If arrayfield = -1 Then
                                PathFindSpecialList.Add(id, distance, 1, 0, 0, 0, 0, True, False)
                            Else
                                PathFindSpecialList.Weight(arrayfield) += distance
                                PathFindSpecialList.Data1(arrayfield) += 1
                            End If
                        End If
                    End If
                End If
            Next j
        Next i

        If PathFindSpecialList.Counter < 0 Then
            CheckSlotNotInAIList = -1
            Exit Function
        End If
        ' Turns each sum into an average: an area with hexes at 2, 4 and 6 gets 12 / 3 = 4. Every
        ' entry has Data1 of at least 1, because Add starts it at 1.
        For k = 0 To PathFindSpecialList.Counter
            PathFindSpecialList.Weight(k) = PathFindSpecialList.Weight(k) / PathFindSpecialList.Data1(k)
        Next k
        ' Areas are then tried in the order Sort leaves them, and the first acceptable one is
        ' returned.
        PathFindSpecialList.Sort()


        For k = 0 To PathFindSpecialList.Counter
            ' An area is acceptable when its average distance is at most maxDist and no HQ unit of
            ' reg with PreDef -1 belongs to a historical unit whose AIlist is that area.
            ' Historical entries without a unit (Unr -1) are ignored.
            If PathFindSpecialList.Weight(k) <= maxDist Then
                found = True

                'OK, check if this area is used by an AI to put a HQ in
                For q = 0 To game.Data.HistoricalUnitCounter
                    Unr = game.HandyFunctionsObj.GetUnitByHistorical(q)
                    If Unr > -1 Then
                        If game.Data.UnitObj(Unr).PreDef = -1 And game.Data.UnitObj(Unr).Regime = reg And game.Data.UnitObj(Unr).IsHQ = True Then
                            If game.Data.HistoricalUnitObj(q).AIlist = PathFindSpecialList.Id(k) Then
                                found = False
                            End If
                        End If
                    End If
                Next
                'NO,Then found a good area to aim for.
                If found = True Then
                    CheckSlotNotInAIList = PathFindSpecialList.Id(k)
                    Exit Function
                End If
            End If
        Next k

        CheckSlotNotInAIList = -1

    End Function
    Function CheckUnitVisibleToPlayer(ByVal unitNr As Integer, ByVal playerNr As Integer, ByVal prop As Integer, ByVal y2 As Integer) As Integer
        Dim tx1 As Integer
        Dim ty1 As Integer

        ' A unit with X -1 that is carried by another takes its carrier's position. If X is still
        ' -1 after that, the unit is off the map and the result is 0.
        tx1 = game.Data.UnitObj(unitNr).X
        ty1 = game.Data.UnitObj(unitNr).Y
        If tx1 = -1 And game.Data.UnitObj(unitNr).OnBoard > -1 Then
            tx1 = game.Data.UnitObj(game.Data.UnitObj(unitNr).OnBoard).X
            ty1 = game.Data.UnitObj(game.Data.UnitObj(unitNr).OnBoard).Y
        End If
        If tx1 > -1 Then

            ' Units of playerNr's own regime, any unit before round 1, and every unit when fog of
            ' war is off count as visible with value 1.
            If game.Data.UnitObj(unitNr).Regime = playerNr Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                Return 1
            End If

            ' Otherwise a seen unit returns the x part of GetReconMinusHide, so the result is
            ' whatever that call gives rather than 1. An unseen unit gives 0.
            If game.HandyFunctionsObj.CanWeSeeUnit(unitNr, playerNr) > 0 Then
                Return game.HandyFunctionsObj.GetReconMinusHide(unitNr, playerNr, False).x
            End If
        End If
        Return 0

    End Function

    Sub ExecuteExec(ByVal enr As Integer, ByVal linenr As Integer)
        Dim datastring As String
        Dim t As Boolean
        Dim ts As Long
        Dim ts2 As Long
        Dim SendInVal As String

        Dim SendInVal2 As String
        Dim SendInVal3 As String
        Dim SendInVal4 As String
        Dim execfunction As Integer
        Dim a As Integer

        SendInVal = "0"
        SendInVal2 = "0"
        SendInVal3 = "0"
        SendInVal4 = "0"
        ' A missing data string is replaced by "" before it is passed to DoExec.
        datastring = game.Data.EventObj(enr).CommandList(linenr).DataString
        If IsNothing(datastring) = True Then datastring = ""

        With game.Data.EventObj(enr).CommandList(linenr)


            ' When RuleVar(445) is 1 the call is timed in ticks. The timer starts before the
            ' exec-type check, so a line of type 0 leaves without recording anything.
            If game.Data.RuleVar(445) = 1 Then
                ts = DateTime.Now.Ticks
                t = True
            End If

            If CInt(Val(.Data(0, 1))) = 0 Then Exit Sub

            ' ExecTypeVarCount gives how many arguments the exec type takes. They are read through
            ' GetVarValue from columns 3, 6, 9 and 12 of row 0, and unread ones stay "0".
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 0 Then SendInVal = GetVarValue(enr, linenr, 0, 3)
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 1 Then SendInVal2 = GetVarValue(enr, linenr, 0, 6)
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 2 Then SendInVal3 = GetVarValue(enr, linenr, 0, 9)
            If game.Data.ExecTypeVarCount(Val(.Data(0, 1))) > 3 Then SendInVal4 = GetVarValue(enr, linenr, 0, 12)
            AddLog("EXECFUNCTION: " & game.Data.ExecTypeNames(.Data(0, 1)) & " ( " & SendInVal & "," & SendInVal2 & "," & SendInVal3 & "," & SendInVal4 & ")")
            execfunction = .Data(0, 1)
            DoExec(enr, execfunction, SendInVal, SendInVal2, SendInVal3, SendInVal4, datastring)



            If game.Data.RuleVar(445) = 1 And t = True Then
                t = False
                execfunction = .Data(0, 1)
                ' The profile key combines exec type and event number: exec type 37 in event 12
                ' gives 120037. Weight accumulates the elapsed ticks and Data1 the number of
                ' calls, so their quotient is the average cost.
                execfunction += 10000 * enr
                ts = DateTime.Now.Ticks - ts
                a = profileExec.FindNr(execfunction, -1, -1, -1, -1, -1)
                If a > -1 Then
                    profileExec.Weight(a) += CInt(ts)
                    profileExec.Data1(a) += 1
                Else
                    profileExec.Add(execfunction, ts, 1, 0, 0, 0, 0, True, False)
                End If
            End If
        End With
        SendInVal = SendInVal
    End Sub
End Class
