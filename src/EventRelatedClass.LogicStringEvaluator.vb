' Reduces a text expression to one integer by substituting names from two string lists, then
' evaluating function calls and infix operators in stages. A top-level call first normalises the
' text. The method then calls itself on the innermost parenthesised and bracketed sub-expressions
' and splices each integer result back in as text. Remaining names are replaced by values looked
' up in the lists, unresolved names become 0, and the rnd, min, inv, abs, max, dth, chk and exe
' calls are reduced, with chk and exe going through DoCheck and DoExec. A final series of
' per-operator passes reduces the flat string left to right, one operator kind at a time.
Imports System.Web
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' dat1 and dat2 identify the two string lists. A nestedCall below 1 marks a top-level call;
    ''' recursive calls pass 1, so the list mapping and the text normalisation are not repeated. The
    ''' optional tempRA is read only by the dth pass, and recursive calls do not pass it on, so a
    ''' dth inside parentheses or brackets draws from localRA.
    ''' </summary>
    Function CheckLogicString2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal logicString As String, ByVal nestedCall As Integer, Optional ByRef tempRA As Random = Nothing) As Integer
        ' When CintVal gives back an integer whose text equals the input, that integer is returned
        ' at once. Text such as "007" or "+3" falls through, because no Integer.ToString has
        ' leading zeros or a plus sign.
        If IsNothing(logicString) = False Then
            If CintVal(logicString).ToString = logicString Then
                Return CintVal(logicString)
            End If
        End If
        Dim valCondition As Integer = 0
        ' "che(" is accepted as an alias of "chk(". This runs before lowercasing, so only these
        ' two spellings are mapped.
        logicString = logicString.Replace("che(", "chk(")
        logicString = logicString.Replace("CHE(", "chk(")
        Dim i As Integer
        Dim j As Integer
        Dim l As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n As Integer
        Dim strVar As String
        Dim strVar2 As String
        Dim valData3 As Integer
        Dim valData4 As Integer
        Dim valData1 As Integer
        Dim valData2 As Integer
        Dim valData5 As Integer
        Dim bool1 As Boolean = False
        Dim bool2 As Boolean
        Dim valTrue As Boolean
        Dim array1() As String
        Dim valData6 As Integer
        Dim ignoredRng() As String
        Dim strVar3 As String
        Dim strVar4 As String
        Dim strVar5 As String
        Dim strVar6 As String
        Dim strVar7 As String
        Dim workingstring As String
        Dim split1() As String
        Dim valData7 As Integer
        Dim valInner As Integer
        If nestedCall < 1 Then
            ' At top level both arguments are passed through GetStringListByID, and the results
            ' are used below as indexes into game.Data.StringListObj.
            dat1 = game.HandyFunctionsObj.GetStringListByID(dat1)
            dat2 = game.HandyFunctionsObj.GetStringListByID(dat2)
            ' Lowercasing lets the name matching below compare against lowercased column-0
            ' entries. Removing spaces keeps operator pairs such as "*-" contiguous.
            logicString = logicString.ToLowerInvariant
            logicString = logicString.Replace(" ", "")
            bool2 = True
            ' Each function name found is handed to Helper_ChangeStringBrackets in this fixed
            ' order. The passes below look for these names followed by "[" and, once the arguments
            ' are evaluated, by "{".
            If InStr(logicString, "(") > 0 Then
                valData7 = InStr(logicString, "rnd(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "rnd(")
                valData7 = InStr(logicString, "min(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "min(")
                valData7 = InStr(logicString, "inv(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "inv(")
                valData7 = InStr(logicString, "max(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "max(")
                valData7 = InStr(logicString, "abs(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "abs(")
                valData7 = InStr(logicString, "dth(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "dth(")
                valData7 = InStr(logicString, "chk(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "chk(")
                valData7 = InStr(logicString, "exe(")
                If valData7 > 0 Then logicString = Helper_ChangeStringBrackets(logicString, "exe(")
            End If
        End If
        ' The outer loop repeats while the parenthesis pass or the two-argument bracket pass
        ' rewrote something. For example, "(max[2,3])" is not reducible while its comma sits in
        ' brackets, but it is once the bracket pass has turned it into "(max{2,3})".
        valTrue = True
        bool2 = True
        While valTrue
            valTrue = False
            bool2 = True
            While bool2
                bool2 = False
                ' The last "(" has no "(" after it, so the text up to its first ")" holds no
                ' nested parentheses.
                valData7 = InStrRev(logicString, "(")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, ")")
                    valData1 = InStr(valData7, logicString, ",")
                    valInner = InStr(valData7, logicString, "{")
                    Dim valOuter As Integer = InStr(valData7, logicString, "}")
                    ' The parenthesis is reduced only when it holds no comma, when its first comma
                    ' comes after the ")", or when that comma sits inside an evaluated {...} group
                    ' that closes before the ")", as in "(max{6,4})". Otherwise bool2 stays False
                    ' and the pass ends with that parenthesis unreduced.
                    If valData6 > 0 And (valData1 = 0 Or valData1 > valData6 Or (valInner < valData1 And valOuter > valData1 And valOuter < valData6 And valInner < valData6)) Then
                        ' Because valData7 is the last "(" in the whole string, searching back
                        ' from the ")" finds that same position.
                        valData2 = InStrRev(logicString, "(", valData6)
                        If valData2 > 0 Then
                            bool2 = True
                            valTrue = True
                            ' Substring is zero-based, so starting at valData2 skips the "("
                            ' itself. For "2*(3+4)" the "(" is at 3 and the ")" at 7, giving
                            ' Substring(3, 3) = "3+4". The recursive call returns 7, and the
                            ' splice yields "2*7".
                            strVar = logicString.Substring(valData2, valData6 - valData2 - 1)
                            valData7 = CheckLogicString2(dat1, dat2, strVar, 1)
                            strVar = Left(logicString, valData2 - 1) & valData7.ToString & Mid(logicString, valData6 + 1)
                            logicString = strVar
                        End If
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                ' Square brackets hold function arguments. The last "[" has no later "[", so its
                ' arguments contain no nested brackets.
                valData7 = InStrRev(logicString, "[")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "]")
                    ' valData2 keeps the "]" position, because valData6 may be moved to the comma
                    ' below.
                    valData2 = valData6
                    valData1 = InStr(valData7, logicString, ",")
                    valInner = InStr(valData7, logicString, "{")
                    ' This branch handles three or more arguments. A second comma must lie before
                    ' the "]", and no "{" may come before that second comma (InStr from the "["
                    ' returns 0 when there is none). Each argument is evaluated separately and the
                    ' group becomes "{a,b,c}", so "chk[1,x,2]" turns into "chk{1,<value of x>,2}".
                    If InStr(valData1 + 1, logicString, ",") > 0 And InStr(valData1 + 1, logicString, ",") < valData6 And (valInner < valData7 Or valInner > InStr(valData1 + 1, logicString, ",")) Then
                        strVar2 = ""
                        strVar = Mid(logicString, valData7 + 1, valData6 - valData7 - 1)
                        Dim array2() As String = {","}
                        ' RemoveEmptyEntries drops empty arguments, so "chk[1,,2]" yields two
                        ' values and the group shrinks to "{1,2}".
                        Dim array3() As String = strVar.Split(array2, StringSplitOptions.RemoveEmptyEntries)
                        i = 0
                        For i = 0 To array3.GetUpperBound(0)
                            strVar4 = array3(i)
                            valData3 = CheckLogicString2(dat1, dat2, strVar4, 1)
                            strVar2 &= valData3.ToString
                            If i < array3.GetUpperBound(0) Then
                                strVar2 &= ","
                            End If
                        Next
                        strVar2 = strVar2
                        ' Only bool2 is set here, not valTrue, so this rewrite alone does not
                        ' start another round of the outer loop.
                        strVar3 = Left(logicString, valData7 - 1) & "{"
                        strVar3 &= strVar2
                        strVar3 &= "}" & Mid(logicString, valData2 + 1)
                        bool2 = True
                        logicString = strVar3
                    Else
                        ' With exactly two arguments valData6 moves to the comma. When no comma
                        ' follows the "[", valData1 is 0, so valData6 becomes 0, nothing is
                        ' rewritten, and this pass ends.
                        If valData1 < valData6 Then
                            valData6 = valData1
                        End If
                        If valData6 > 0 Then
                            ' For "max[2*3,4]" the "[" is at 4, the comma at 8 and the "]" at 10.
                            ' The first Mid gives "2*3", evaluated to 6, and the second gives "4",
                            ' so the text becomes "max{6,4}".
                            strVar2 = Mid(logicString, valData7 + 1, valData6 - valData7 - 1)
                            valData1 = CheckLogicString2(dat1, dat2, strVar2, 1)
                            strVar2 = Mid(logicString, valData6 + 1, valData2 - valData6 - 1)
                            valData3 = CheckLogicString2(dat1, dat2, strVar2, 1)
                            strVar = Left(logicString, valData7 - 1) & "{" & valData1.ToString & "," & valData3.ToString & "}" & Mid(logicString, valData2 + 1)
                            strVar = strVar
                            bool2 = True
                            valTrue = True
                            logicString = strVar
                        End If
                    End If
                End If
            End While
        End While
        ' Splitting on operators, parentheses, braces and the bracketed function prefixes leaves
        ' the operand tokens: names, dotted names and numbers. Bare function names such as "rnd"
        ' from "rnd{" also survive the split, and the zeroing test further down leaves them alone.
        ignoredRng = {"abs[", "inv[", "chk[", "exe[", "dth[", "rnd[", "max[", "min[",
                      "]", ",", "*", "/", "+", "-", "+-", "*-", "&", "|",
                      "<=", ">=", ">", "<", "==", "!=", "(", "((", ")", "))", "{", "}"}
        array1 = {"."}
        Dim valData4Str As Integer = 0
        Dim valNewRowCount As Integer = 0
        split1 = logicString.Split(ignoredRng, StringSplitOptions.RemoveEmptyEntries)
        i = 0
        ' The nested loops bubble-sort the tokens longest first. Substitution uses String.Replace
        ' on the whole expression, so a short name must not be replaced before a longer name that
        ' contains it: with hp = 10, replacing "hp" first would turn "hpmax" into "10max".
        For i = 0 To split1.GetUpperBound(0)
            j = 0
            For j = 0 To split1.GetUpperBound(0) - 1
                If split1(j).Length < split1(j + 1).Length Then
                    workingstring = split1(j)
                    split1(j) = split1(j + 1)
                    split1(j + 1) = workingstring
                End If
            Next
        Next
        j = 0
        Dim ignoreeleft As Boolean
        For j = 0 To split1.GetUpperBound(0)
            ignoreeleft = False
            ' A dot splits a token into a row name (strVar3) and a selector (strVar4). A token
            ' without a dot is a plain name or a number.
            Dim array4() As String = split1(j).Split(array1, StringSplitOptions.None)
            If array4.GetUpperBound(0) > 0 Then
                strVar3 = array4(0)
                strVar4 = array4(1)
            Else
                strVar3 = split1(j)
                strVar4 = ""
                ignoreeleft = True
            End If
            bool1 = False
            If ignoreeleft = True Then
                ' Numbers are left as they are. Val followed by ToString recognises plain numeric
                ' text such as "12", but not "012".
                Dim NumCheck As Double = Val(strVar3)
                If NumCheck.ToString = strVar3 Then
                    bool1 = False
                Else
                    ' A plain name is looked up first in column 0 of the dat2 list, and its value
                    ' is taken from column 1 of the matching row.
                    k = 0
                    For k = 0 To game.Data.StringListObj(dat2).Length
                        If strVar3 = game.Data.StringListObj(dat2).Data(k, 0).ToLowerInvariant Then
                            bool1 = True
                            valData1 = CInt(Val(game.Data.StringListObj(dat2).Data(k, 1)))
                            Exit For
                        End If
                    Next
                    ' Every occurrence of the token text is replaced in one step, which is why the
                    ' tokens were sorted by length.
                    If bool1 = True Then
                        logicString = logicString.Replace(split1(j), valData1.ToString)
                    End If
                    ' Unless the product is EMC, a name missing from dat2 is then looked up the
                    ' same way in dat1.
                    If game.Data.Product <> OBC_Product.EMC Then
                        If bool1 = False Then
                            k = 0
                            For k = 0 To game.Data.StringListObj(dat1).Length
                                If strVar3 = game.Data.StringListObj(dat1).Data(k, 0).ToLowerInvariant Then
                                    bool1 = True
                                    valData1 = CintVal(game.Data.StringListObj(dat1).Data(k, 1))
                                    Exit For
                                End If
                            Next
                            If bool1 = True Then
                                logicString = logicString.Replace(split1(j), valData1.ToString)
                            End If
                        End If
                    End If
                End If
            End If
            ' Dotted tokens, and plain names not resolved above, are treated as queries described
            ' by a dat1 row whose column 0 equals the name. Column 1 gives the target list,
            ' columns 2 and 3 a filter column and its value, columns 4 and 5 a second filter,
            ' column 6 the column compared with the selector, and column 7 the column whose value
            ' is returned. A column of -1 switches that part off.
            If ignoreeleft = False Or bool1 = False Then
                k = 0
                For k = 0 To game.Data.StringListObj(dat1).Length
                    bool1 = False
                    If strVar3 = game.Data.StringListObj(dat1).Data(k, 0).ToLowerInvariant Then
                        valData4Str = game.HandyFunctionsObj.GetStringListByID(CintVal(game.Data.StringListObj(dat1).Data(k, 1)))
                        valData1 = CintVal(game.Data.StringListObj(dat1).Data(k, 2))
                        valData2 = CintVal(game.Data.StringListObj(dat1).Data(k, 4))
                        valData3 = CintVal(game.Data.StringListObj(dat1).Data(k, 6))
                        valData4 = CintVal(game.Data.StringListObj(dat1).Data(k, 7))
                        strVar5 = game.Data.StringListObj(dat1).Data(k, 3)
                        strVar6 = game.Data.StringListObj(dat1).Data(k, 5)
                        ' A filter value that is not plain integer text is resolved through
                        ' GetData on the dat2 list; otherwise the number itself is used.
                        If valData1 > -1 Then
                            If CintVal(strVar5).ToString <> Trim(strVar5) Then
                                valData5 = CintVal(game.Data.StringListObj(dat2).GetData(0, strVar5, 1))
                            Else
                                valData5 = CintVal(strVar5)
                            End If
                        End If
                        If valData2 > -1 Then
                            If CintVal(strVar6).ToString <> Trim(strVar6) Then
                                valData6 = CintVal(game.Data.StringListObj(dat2).GetData(0, strVar6, 1))
                            Else
                                valData6 = CintVal(strVar6)
                            End If
                        End If
                        ' Example: for "units.3" and a dat1 row ("units", list, -1, _, -1, _, 2,
                        ' 5), target rows whose column 2 holds 3 are matched. If two rows match
                        ' with 4 and 9 in column 5, the token becomes "9".
                        valNewRowCount = 0
                        Dim builtboth As Boolean = False
                        ' Every target row that passes all enabled filters contributes its result
                        ' column, and the largest contribution wins. valNewRowCount starts at 0,
                        ' so matches whose values are all negative still yield 0.
                        For l = 0 To game.Data.StringListObj(valData4Str).Length
                            bool1 = True
                            If valData1 > -1 AndAlso CintVal(game.Data.StringListObj(valData4Str).Data(l, valData1)) <> valData5 Then
                                bool1 = False
                            End If
                            If valData2 > -1 AndAlso CintVal(game.Data.StringListObj(valData4Str).Data(l, valData2)) <> valData6 Then
                                bool1 = False
                            End If
                            If valData3 > -1 Then
                                ' A selector that is not integer text is compared as lowercase
                                ' text with the cell; an integer selector is compared numerically.
                                If CintVal(strVar4).ToString <> strVar4 Then
                                    If game.Data.StringListObj(valData4Str).Data(l, valData3).ToLowerInvariant <> strVar4 Then
                                        bool1 = False
                                    End If
                                Else
                                    If CintVal(game.Data.StringListObj(valData4Str).Data(l, valData3)) <> CintVal(strVar4) Then
                                        bool1 = False
                                    End If
                                End If
                            End If
                            If bool1 = True Then
                                ' When the result column is -1, the selector itself names the
                                ' result column, as long as CintVal of the selector is not
                                ' negative.
                                If valData4 = -1 And CintVal(strVar4) >= 0 Then
                                    valData7 = CintVal(game.Data.StringListObj(valData4Str).Data(l, CintVal(strVar4)))
                                Else
                                    valData7 = CintVal(game.Data.StringListObj(valData4Str).Data(l, valData4))
                                End If
                                If valData7 > valNewRowCount Then
                                    valNewRowCount = valData7
                                End If
                                builtboth = True
                            End If
                        Next
                        ' builtboth records that at least one target row matched; bool1 alone
                        ' reflects only the last row tested.
                        If builtboth Then
                            bool1 = True
                            valData7 = valNewRowCount
                        End If
                        ' The first dat1 row whose query matches ends the search. A dat1 row with
                        ' that name but no matching target row lets the search go on to later dat1
                        ' rows.
                        If bool1 Then
                            Exit For
                        End If
                    End If
                Next
                If bool1 Then
                    logicString = logicString.Replace(split1(j), valData7.ToString)
                Else
                    ' A token still unresolved becomes "0" unless it is integer text, contains a
                    ' parenthesis or brace, or is one of the eight bare function names left behind
                    ' by the split.
                    If Not CintVal(Trim(split1(j))).ToString = Trim(split1(j)) And InStr(split1(j), "(") < 1 And InStr(split1(j), ")") < 1 And InStr(split1(j), "{") < 1 And InStr(split1(j), "}") < 1 And split1(j) <> "dth" And split1(j) <> "rnd" And split1(j) <> "min" And split1(j) <> "max" And split1(j) <> "inv" And split1(j) <> "chk" And split1(j) <> "exe" And split1(j) <> "abs" Then
                        logicString = logicString.Replace(split1(j), "0")
                    End If
                End If
            End If
        Next
        ' The function passes run in a fixed order (rnd, min, inv, abs, max, dth, chk, exe). Each
        ' pass rewrites the first "name{...}" and repeats until none is left. Calls rewritten by
        ' the bracket passes hold integer text, so the first "}" after the name closes that call.
        bool2 = True
        Dim array5() As String = {","}
        If InStr(logicString, "{") > 0 Then
            While bool2
                bool2 = False
                valData7 = InStr(logicString, "rnd{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        ' valData7 + 4 skips the four characters of "rnd{", so Mid takes the text
                        ' up to the "}".
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        split1 = strVar.Split(array5, StringSplitOptions.None)
                        valData1 = CintVal(split1(0))
                        valData2 = CintVal(split1(1))
                        ' Random.Next excludes its upper bound, so adding 1 makes rnd{1,6} return
                        ' 1 to 6 inclusive. A first argument greater than the second plus 1 makes
                        ' Next throw ArgumentOutOfRangeException.
                        Dim ia As Integer = DrawMod.RandyNumber.Next(valData1, valData2 + 1)
                        logicString = Left(logicString, valData7 - 1) & ia.ToString & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                ' min, inv and max read split1(1) directly, so a call with a single argument
                ' throws IndexOutOfRangeException.
                valData7 = InStr(logicString, "min{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        split1 = strVar.Split(array5, StringSplitOptions.None)
                        valData1 = CintVal(split1(0))
                        valData2 = CintVal(split1(1))
                        Dim ia As Integer = Math.Min(valData1, valData2)
                        logicString = Left(logicString, valData7 - 1) & ia.ToString & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                valData7 = InStr(logicString, "inv{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        split1 = strVar.Split(array5, StringSplitOptions.None)
                        valData1 = CintVal(split1(0))
                        valData2 = CintVal(split1(1))
                        ' inv passes both arguments and 100 to GetInversePercentage and splices in
                        ' whatever it returns.
                        Dim ia As Integer = GetInversePercentage(valData1, valData2, 100)
                        logicString = Left(logicString, valData7 - 1) & ia.ToString & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                ' abs takes the whole brace content as one number, so abs{-5} gives 5.
                valData7 = InStr(logicString, "abs{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        Dim ia As Integer = CintVal(strVar)
                        ia = Math.Abs(ia)
                        logicString = Left(logicString, valData7 - 1) & ia.ToString & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                valData7 = InStr(logicString, "max{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        split1 = strVar.Split(array5, StringSplitOptions.None)
                        valData1 = CintVal(split1(0))
                        valData2 = CintVal(split1(1))
                        Dim ia As Integer = Math.Max(valData1, valData2)
                        logicString = Left(logicString, valData7 - 1) & ia.ToString & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                ' dth{a,b} sums a rolls, each from 1 to b, so dth{2,6} gives 2 to 12. A count of 0
                ' or less gives 0, because the loop body never runs.
                valData7 = InStr(logicString, "dth{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        split1 = strVar.Split(array5, StringSplitOptions.None)
                        valData1 = CintVal(split1(0))
                        valData2 = CintVal(split1(1))
                        Dim ia As Integer = 0
                        ' The Random supplied by the caller is used when present; otherwise
                        ' localRA is used.
                        If IsNothing(tempRA) = False Then
                            For i = 1 To valData1
                                ia += tempRA.Next(1, valData2 + 1)
                            Next
                        Else
                            For i = 1 To valData1
                                ia += localRA.Next(1, valData2 + 1)
                            Next
                        End If
                        logicString = Left(logicString, valData7 - 1) & ia.ToString & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                ' chk takes up to five arguments, with missing ones defaulting to 0 or "0". The
                ' string DoCheck returns replaces the call.
                valData7 = InStr(logicString, "chk{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        split1 = strVar.Split(array5, StringSplitOptions.None)
                        valData1 = 0
                        strVar3 = "0"
                        strVar4 = "0"
                        strVar5 = "0"
                        strVar6 = "0"
                        If split1.GetUpperBound(0) >= 0 Then valData1 = CintVal(split1(0))
                        If split1.GetUpperBound(0) >= 1 Then strVar3 = split1(1)
                        If split1.GetUpperBound(0) >= 2 Then strVar4 = split1(2)
                        If split1.GetUpperBound(0) >= 3 Then strVar5 = split1(3)
                        If split1.GetUpperBound(0) >= 4 Then strVar6 = split1(4)
                        strVar7 = DoCheck(valData1, strVar3, strVar4, strVar5, strVar6, -1)
                        logicString = Left(logicString, valData7 - 1) & strVar7 & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
            bool2 = True
            While bool2
                bool2 = False
                ' exe runs DoExec for its side effect and removes the call by splicing in an empty
                ' string. Each exe{...} still in the text is run whatever operators surround it;
                ' for example, "0&exe{...}" does not skip it. In this stage every chk is reduced
                ' before any exe runs.
                valData7 = InStr(logicString, "exe{")
                If valData7 > 0 Then
                    valData6 = InStr(valData7, logicString, "}")
                    If valData6 > 0 And valData6 > valData7 Then
                        bool2 = True
                        strVar = Mid(logicString, valData7 + 4, valData6 - (valData7 + 4))
                        split1 = strVar.Split(array5, StringSplitOptions.None)
                        valData1 = 0
                        strVar3 = "0"
                        strVar4 = "0"
                        strVar5 = "0"
                        strVar6 = "0"
                        strVar7 = ""
                        If split1.GetUpperBound(0) >= 0 Then valData1 = CintVal(split1(0))
                        If split1.GetUpperBound(0) >= 1 Then strVar3 = split1(1)
                        If split1.GetUpperBound(0) >= 2 Then strVar4 = split1(2)
                        If split1.GetUpperBound(0) >= 3 Then strVar5 = split1(3)
                        If split1.GetUpperBound(0) >= 4 Then strVar6 = split1(4)
                        If split1.GetUpperBound(0) >= 5 Then strVar7 = split1(5)
                        DoExec(-1, valData1, strVar3, strVar4, strVar5, strVar6, strVar7)
                        strVar7 = ""
                        logicString = Left(logicString, valData7 - 1) & strVar7 & Mid(logicString, valData6 + 1)
                    End If
                End If
            End While
        End If
        k = 0
        ' A doubled minus becomes a plus, so 5--3 evaluates as 5+3. Right after another operator
        ' that plus is only a sign and is dropped, so 2*--3 evaluates as 2*3.
        logicString = logicString.Replace("--", "+")
        For Each op As String In {"*", "/", "+", "<", ">", "=", "&", "|"}
            logicString = logicString.Replace(op & "+", op)
        Next
        ' Parentheses the reduction loop could not reduce are removed here, so their contents join
        ' the flat expression.
        logicString = logicString.Replace("(", "")
        logicString = logicString.Replace(")", "")
        Dim valNegative As Boolean = False
        ' A leading minus is held in valNegative rather than in the text, because the passes below
        ' would read it as subtraction with an empty left operand. It is reapplied to the first
        ' left operand read from the start of the string, or at the end.
        If logicString.Length > 1 AndAlso Left(logicString, 1) = "-" Then
            logicString = Mid(logicString, 2)
            valNegative = True
        End If
        ' k selects one operator per pass: -1 "*-" (masked as %%), 0 "*", 1 "/", 2 "+-" (masked as
        ' ~~), 3 "-", 4 "+", 5 ">=", 6 "<=", 7 "!=", 8 "==", 9 ">", 10 "<", 11 "|", 12 "&", 13
        ' "<-" (masked as ££). Each pass finishes before the next starts, so 8/2*2 gives 8/4 = 2
        ' and 1&0|1 gives 1&1 = 1. At k 14 operator1 is still "££", which that pass masks, so
        ' nothing is found.
        k = -1
        Dim operator1 As String
        Dim strSwapped As String
        Do
            bool2 = True
            While bool2
                ' strSwapped is a mask of logicString with the same length. Every operator other
                ' than the one for this pass is replaced by the same number of "$" characters, so
                ' positions found in the mask index the real text.
                strSwapped = logicString
                ' "*-", "+-" and "<-" get two-character markers first, so the minus stays attached
                ' to its operator and is not taken as subtraction.
                strSwapped = strSwapped.Replace("*-", "%%")
                strSwapped = strSwapped.Replace("+-", "~~")
                strSwapped = strSwapped.Replace("<-", "££")
                If k <> -1 Then
                    strSwapped = strSwapped.Replace("%%", "$$")
                End If
                If k <> 0 Then
                    strSwapped = strSwapped.Replace("*", "$")
                End If
                If k <> 1 Then
                    strSwapped = strSwapped.Replace("/", "$")
                End If
                If k <> 2 Then
                    strSwapped = strSwapped.Replace("~~", "$$")
                End If
                If k <> 4 Then
                    strSwapped = strSwapped.Replace("+", "$")
                End If
                If k <> 13 Then
                    strSwapped = strSwapped.Replace("££", "$$")
                End If
                ' By the comparison passes all subtraction is done, so a remaining minus is a sign
                ' and must stay inside the right operand.
                If k <> 3 And k <> 10 And k <> 9 And k <> 5 And k <> 6 And k <> 7 And k <> 8 Then
                    strSwapped = strSwapped.Replace("-", "$")
                End If
                If k <> 5 Then
                    strSwapped = strSwapped.Replace(">=", "$$")
                End If
                If k <> 6 Then
                    strSwapped = strSwapped.Replace("<=", "$$")
                End If
                If k <> 7 Then
                    strSwapped = strSwapped.Replace("!=", "$$")
                End If
                If k <> 8 Then
                    strSwapped = strSwapped.Replace("==", "$$")
                End If
                If k <> 9 And k <> 5 Then
                    strSwapped = strSwapped.Replace(">", "$")
                End If
                If k <> 10 And k <> 6 Then
                    strSwapped = strSwapped.Replace("<", "$")
                End If
                If k <> 11 Then
                    strSwapped = strSwapped.Replace("|", "$")
                End If
                If k <> 12 Then
                    strSwapped = strSwapped.Replace("&", "$")
                End If
                If k = -1 Then
                    operator1 = "%%"
                End If
                If k = 0 Then
                    operator1 = "*"
                End If
                If k = 1 Then
                    operator1 = "/"
                End If
                If k = 4 Then
                    operator1 = "+"
                End If
                If k = 2 Then
                    operator1 = "~~"
                End If
                If k = 3 Then
                    operator1 = "-"
                End If
                If k = 5 Then
                    operator1 = ">="
                End If
                If k = 6 Then
                    operator1 = "<="
                End If
                If k = 7 Then
                    operator1 = "!="
                End If
                If k = 8 Then
                    operator1 = "=="
                End If
                If k = 9 Then
                    operator1 = ">"
                End If
                If k = 10 Then
                    operator1 = "<"
                End If
                If k = 11 Then
                    operator1 = "|"
                End If
                If k = 12 Then
                    operator1 = "&"
                End If
                If k = 13 Then
                    operator1 = "££"
                End If
                bool2 = False
                ' valData1 finds this operator directly after another operator. While such a pair
                ' exists, this pass reduces nothing.
                valData7 = InStr(strSwapped, operator1)
                valData1 = InStr(strSwapped, "$" & operator1)
                ' For a one-character operator, occurrences after the first are masked too, so the
                ' right operand ends at the next same operator and repeats reduce left to right.
                ' For "10-3-2" the mask is "10-3$2", so 10-3 gives "7-2" and the next loop gives
                ' 5.
                If valData1 < 1 And valData7 > 0 And operator1.Length = 1 Then
                    m = InStr(valData7 + 1, strSwapped, operator1)
                    If m > valData7 + 1 Then
                        strSwapped = Left(strSwapped, m - 1) & Mid(strSwapped, m).Replace(operator1, "$")
                    End If
                End If
                If valData7 > 1 And valData1 < 1 Then
                    ' The left operand starts after the nearest "$" before the operator, or at the
                    ' start of the string, where a pending leading minus is applied.
                    valData6 = InStrRev(strSwapped, "$", valData7)
                    If valData6 > 0 And valData6 < valData7 Then
                        strVar = Mid(logicString, valData6 + 1, valData7 - valData6 - 1)
                        valData2 = CintVal(strVar)
                    Else
                        strVar = Left(logicString, valData7 - 1)
                        valData2 = CintVal(strVar)
                        If valNegative Then
                            valData2 = -valData2
                            valNegative = False
                        End If
                    End If
                    ' The right operand runs to the next "$" or to the end of the string.
                    ' operator1.Length skips two-character operators such as ">=".
                    valData3 = InStr(valData7 + 1, strSwapped, "$")
                    If valData3 > 0 And valData3 > valData7 Then
                        strVar2 = Mid(logicString, valData7 + operator1.Length, valData3 - (valData7 + operator1.Length))
                        valData4 = CintVal(strVar2)
                    Else
                        strVar2 = Mid(logicString, valData7 + operator1.Length)
                        valData4 = CintVal(strVar2)
                    End If
                    bool2 = True
                    ' The right operand is read without its minus, so "*-" negates it: 2*-3 gives
                    ' -6. Likewise "+-" at k 2 becomes a subtraction.
                    If k = -1 Then
                        valData5 = valData2 * (valData4 * -1)
                    End If
                    If k = 0 Then
                        valData5 = valData2 * valData4
                    End If
                    If k = 1 Then
                        ' Rounds toward negative infinity, so -7/2 gives -4. A zero divisor is
                        ' treated as 1, as SET TEMPVAR /= does, so 10/0 gives 10.
                        valData5 = CInt(Math.Floor(valData2 / If(valData4 = 0, 1, valData4)))
                    End If
                    If k = 4 Then
                        valData5 = valData2 + valData4
                    End If
                    If k = 2 Then
                        valData5 = valData2 - valData4
                    End If
                    If k = 3 Then
                        valData5 = valData2 - valData4
                    End If
                    ' Comparison passes produce 1 for true and 0 for false.
                    If k = 5 Then
                        If valData2 >= valData4 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    If k = 6 Then
                        If valData2 <= valData4 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    If k = 7 Then
                        If valData2 <> valData4 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    If k = 8 Then
                        If valData2 = valData4 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    If k = 9 Then
                        If valData2 > valData4 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    If k = 10 Then
                        If valData2 < valData4 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    ' & and | treat only 1 as true, so 2&1 gives 0.
                    If k = 12 Then
                        If valData2 = 1 And valData4 = 1 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    ' "<-" is masked during the "<" pass and compared here with the right operand
                    ' negated, so 3<-5 gives 0.
                    If k = 13 Then
                        If valData2 < -valData4 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    If k = 11 Then
                        If valData2 = 1 Or valData4 = 1 Then
                            valData5 = 1
                        Else
                            valData5 = 0
                        End If
                    End If
                    ' The splice keeps everything up to the last character of the preceding masked
                    ' operator. It then skips the operator plus as many characters as the right
                    ' operand's integer text, which matches the source when that operand is
                    ' written as plain integer text.
                    logicString = Left(logicString, valData6) & valData5.ToString & Mid(logicString, valData7 + valData4.ToString.Length + operator1.Length)
                    ' A negative result at the start of a longer string goes back into
                    ' valNegative. For "2-5+1" the "-" pass gives "-3+1", which becomes "3+1" with
                    ' valNegative set; the "+" pass then reads -3 and returns "-2".
                    If logicString.Length > 1 AndAlso Left(logicString, 1) = "-" Then
                        If CintVal(logicString).ToString <> logicString Then
                            logicString = Mid(logicString, 2)
                            valNegative = True
                        End If
                    End If
                    If k = 4 And valData2 = 0 And valData7 = 1 And logicString = valData5.ToString Then
                        k = 13
                        bool2 = False
                    End If
                End If
            End While
            k = k + 1
        Loop Until k > 14
        ' A minus still pending is put back before the final conversion, as happens for "-(3)",
        ' which leaves no operator to carry it.
        If valNegative Then
            If Left(logicString, 1) <> "-" Then
                logicString = "-" & logicString
            End If
        End If
        valCondition = CintVal(logicString)
        Return valCondition
    End Function

End Class
