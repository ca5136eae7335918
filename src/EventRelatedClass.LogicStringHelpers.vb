' Turns game logic strings into integer results: a string is a bare number, a blank that counts as
' true unless game.Data.Product is 7, or semicolon-separated segments that are either run as
' assignments or evaluated as conditions. CheckLogicStringStart sends dth( comparisons to
' CheckLogicString2 before any other segment, then walks the remaining segments in order, passing
' assignments to ExecSetLogic2. CintVal backs the bare-number test, Helper_ChangeStringBrackets
' rewrites name(...) into name[...], and the other helpers return a super-admin flag or a scaled
' ceiling.
Partial Public Class EventRelatedClass

    Function CheckSuperAdmin(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        If (game.SuperAdminRights = True) Then
            Return 1
        End If
        Return 0
    End Function

    Function Helper_ChangeStringBrackets(ByVal logicString As String, ByVal starty As String) As String
        Dim startName As String
        Dim number4, number5, number6, number7 As Integer
        Dim NEWSTARTSUCH, LOOPENDEORTAG As Boolean
        Dim ANDMAN, ENDMAN As Integer

        ' Dropping the last character of starty gives the bare name, so dth( becomes dth; the
        ' slice offsets of 4 below fit a four-character starty like that.
        startName = Strings.Left(starty, starty.Length - 1)
        NEWSTARTSUCH = True
        Do While NEWSTARTSUCH = True
            NEWSTARTSUCH = False
            number4 = InStr(logicString, starty)
            If number4 > 0 Then
                LOOPENDEORTAG = True
                number6 = number4 + 1
                number7 = 0
                Do While LOOPENDEORTAG = True
                    ENDMAN = InStr(number6, logicString, ")")
                    ANDMAN = InStr(number6, logicString, "(")
                    ' Scanning starts at number4+1, so the first ( found is starty's own bracket
                    ' and raises number7 to 1; each later ( seen before the next ) adds one, each
                    ' ) removes one, and reaching 0 leaves ENDMAN on the matching bracket.
                    If ANDMAN < ENDMAN And ANDMAN > 0 Then
                        'ANDERES KLAMMER EROFFNET
                        number7 = number7 + 1
                        number6 = ANDMAN + 1
                        LOOPENDEORTAG = True
                    Else
                        number7 = number7 - 1
                        If number7 <= 0 Then
                            LOOPENDEORTAG = False
                        Else
                            LOOPENDEORTAG = True
                            number6 = ENDMAN + 1
                        End If
                    End If
                Loop
                ' A rewrite makes the outer loop search again, because the rewritten occurrence no
                ' longer matches starty.
                If ENDMAN > number4 Then
                    NEWSTARTSUCH = True
                    ' For dth(a(b))>1 with number4 1 and ENDMAN 9, this keeps the 4 characters
                    ' from position 5 and gives dth[a(b)]>1.
                    logicString = Strings.Left(logicString, number4 - 1) & startName & "[" & Strings.Mid(logicString, number4 + 4, ENDMAN - number4 - 4) & "]" & Strings.Mid(logicString, ENDMAN + 1)
                End If
            End If
        Loop
        Return logicString
    End Function

    Function CheckLogicStringStart(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal logicString As String, ByVal nestedCall As Integer, Optional ByRef tempRA As Random = Nothing) As Integer
        Dim cc As Integer

        If IsNothing(logicString) = False Then
            ' Only text that survives the round trip counts as a plain value: 7 returns 7, but 007
            ' or " 5" fall through.
            If CintVal(logicString).ToString = logicString Then
                'value only
                Return CintVal(logicString)
            End If
            If game.Data.Product <> 7 Then
                If Strings.Trim(logicString).Length < 1 Then
                    'NO LOGIC - SO TRUE
                    Return 1
                End If
            End If
        End If

        Dim i, NmbOfStrings As Integer
        Dim tmpstring(), stringlist() As String

        ReDim stringlist(0)
        stringlist(0) = ";"
        NmbOfStrings = 1

        If InStr(logicString, ";") > 0 Then
            tmpstring = logicString.Split(stringlist, System.StringSplitOptions.None)

            ' dth( comparisons are checked first and then blanked, so the second pass skips them
            ' and they run before any assignment.
            For i = 0 To tmpstring.GetUpperBound(0)
                If tmpstring(i).Length > 0 Then
                    If InStr(tmpstring(i), "dth(") > 0 And (InStr(tmpstring(i), ">") > 0 Or InStr(tmpstring(i), "<") > 0) Then
                        cc = CheckLogicString2(dat1, dat2, tmpstring(i), 0, tempRA)
                        If cc = 0 Then
                            Return 0
                        Else
                            NmbOfStrings = cc
                        End If
                        tmpstring(i) = ""
                    End If
                End If
            Next

            For i = 0 To tmpstring.GetUpperBound(0)
                If Strings.Trim(tmpstring(i)).Length > 0 Then
                    ' A single = with no ==, <, > or ! marks an assignment; assignments that come
                    ' before a failing condition have already run.
                    If InStr(tmpstring(i), "==") < 1 And InStr(tmpstring(i), "<") < 1 And InStr(tmpstring(i), ">") < 1 And InStr(tmpstring(i), "!") < 1 And InStr(tmpstring(i), "=") > 0 Then
                        ExecSetLogic2(dat1, dat2, tmpstring(i), tempRA)
                    Else
                        cc = CheckLogicString2(dat1, dat2, tmpstring(i), 0, tempRA)
                        If cc = 0 Then
                            Return 0
                        Else
                            NmbOfStrings = cc
                        End If
                    End If
                End If
            Next
        Else
            NmbOfStrings = CheckLogicString2(dat1, dat2, logicString, 0, tempRA)
        End If
        ' Holds the last nonzero condition result, or 1 if every segment was an assignment or
        ' blank.
        Return NmbOfStrings
    End Function

  
    Function GetInversePercentage(ByVal currentScore As Integer, ByVal percent As Integer, Optional ByVal maxScoreToBeUsed As Integer = 100) As Integer
        If currentScore > maxScoreToBeUsed Then
            Return 0
        End If

        Dim difference As Integer = maxScoreToBeUsed - currentScore
        ' With currentScore 41, percent 25 and the default 100, 59*25/100 is 14.75, which rounds
        ' up to 15.
        Dim ratio As Double = difference * percent / 100
        Return Math.Ceiling(ratio)
    End Function

    Function CintVal(ByVal s As String) As Integer
        Dim result As Integer
        ' Nothing also equals "" in this comparison, so it returns 0 as well.
        If s = "" Then
            Return 0
        End If

        If Integer.TryParse(s, result) Then
            Return result
        End If

        ' Val reads the leading numeric part, so 12abc gives 12, and 2.5 becomes 2 when converted
        ' to Integer by banker's rounding.
        Return Val(s)
    End Function
End Class
