' Expands bracketed tags in an event message text by looking values up in game.Data, then appends
' the finished text as a new message entry for one regime, two regimes or every regime. Four
' rewrite loops run in a fixed order: temp strings first, then temp variables, then names,
' variables, portraits and hex names, and dates last. A tag's number is read with Val, so text
' that does not parse becomes index 0. Besides the text, each new entry takes its sound, style,
' notes, group, name and hide flags from game.EditObj, and TempEventWav is emptied at the end.
Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' regnr1 = -1 sends the message to every regime; otherwise regnr1 must lie in
    ''' 0..RegimeCounter, and regnr2 is used only when it is above -1. overwritescndesc &gt; 0 also
    ''' copies the expanded text into game.Data.Description. eventpicnr becomes each entry's front
    ''' picture unless a portrait tag replaces it, and useStyle3 forces style 3 in place of
    ''' EditObj.MessageStyle.
    ''' </summary>
    Sub GenericAddMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal overwritescndesc As Integer, ByVal eventpicnr As Integer, ByVal datastring As String, Optional ByVal useStyle3 As Boolean = False)
        Dim a1, a2, a3 As Integer
        Dim b1 As Integer = 1
        Dim b, c, d, e, f, g As String
        Dim h, i, j, k, l, m, n As Integer

        ' Each pass replaces only the first [tempstring] pair and repeats while a replacement was
        ' made. If the first closing tag is missing or comes before the first opening tag, b1
        ' stays 0 and the loop ends with the text left as it is. Because this loop runs first,
        ' tags inside an inserted temp string are expanded by the later loops.
        Do While b1 = 1
            b1 = 0
            h = InStr(datastring, "[tempstring]")
            If h > 0 Then
                i = InStr(datastring, "[/tempstring]")
                If i > h And i > 0 Then
                    ' Takes the text between the tags. For "A[tempstring]3[/tempstring]B", h = 2
                    ' and i = 15, so the number starts at 2 + 12 = 14 with length 15 - 14 = 1,
                    ' giving "3"; the rebuilt text is "A" & RealTempString(3) & "B".
                    f = Mid(datastring, h + Len("[tempstring]"), i - (h + Len("[tempstring]")))
                    m = CInt(Val(f))
                    g = game.Data.RealTempString(m)

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/tempstring]"))
                    datastring = c
                    b1 = 1
                End If
            End If
        Loop

        ' Reset because the loop above always leaves b1 at 0.
        b1 = 1
        Do While b1 = 1
            b1 = 0
            h = InStr(datastring, "[tempvar]")
            If h > 0 Then
                i = InStr(datastring, "[/tempvar]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[tempvar]"), i - (h + Len("[tempvar]")))
                    m = CInt(Val(f))
                    ' Str puts a leading space before non-negative numbers, and Trim removes it so
                    ' the value joins the text directly.
                    g = Trim(Str(game.Data.TempVar(m)))

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/tempvar]"))
                    datastring = c
                    b1 = 1
                End If
            End If
        Loop

        ' One pass tries every tag kind below once, each on its first occurrence, and the loop
        ' repeats while any of them made a replacement. A malformed tag of one kind therefore does
        ' not stop tags of other kinds from being expanded on the same pass.
        b1 = 1
        Do While b1 = 1
            b1 = 0
            h = InStr(datastring, "[gamevar]")
            If h > 0 Then
                i = InStr(datastring, "[/gamevar]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[gamevar]"), i - (h + Len("[gamevar]")))
                    m = CInt(Val(f))
                    ' The number is a direct index into GameSlot, and the numeric value is
                    ' inserted as trimmed text.
                    g = Trim(Str(game.Data.GameSlot(m)))

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/gamevar]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[regimename]")
            If h > 0 Then
                i = InStr(datastring, "[/regimename]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[regimename]"), i - (h + Len("[regimename]")))
                    m = CInt(Val(f))
                    ' The tag number is used directly as the regime index.
                    g = game.Data.RegimeObj(m).Name

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/regimename]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[unitname]")
            If h > 0 Then
                i = InStr(datastring, "[/unitname]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[unitname]"), i - (h + Len("[unitname]")))
                    m = CInt(Val(f))
                    ' The tag number is used directly as the unit index, not as an ID.
                    g = game.Data.UnitObj(m).Name

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/unitname]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[hisname]")
            If h > 0 Then
                i = InStr(datastring, "[/hisname]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[hisname]"), i - (h + Len("[hisname]")))
                    m = CInt(Val(f))
                    ' A unit linked to a historical unit (Historical above -1) shows that
                    ' historical unit's name; any other unit shows its own name.
                    If game.Data.UnitObj(m).Historical > -1 Then
                        m = game.Data.UnitObj(m).Historical
                        g = game.Data.HistoricalUnitObj(m).Name
                    Else
                        g = game.Data.UnitObj(m).Name
                    End If

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/hisname]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[realhisname]")
            If h > 0 Then
                i = InStr(datastring, "[/realhisname]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[realhisname]"), i - (h + Len("[realhisname]")))
                    m = CInt(Val(f))
                    ' Here the number is a historical unit ID that GetHistoricalUnitByID turns
                    ' into an index. A negative ID, or an ID that returns -1, inserts empty text,
                    ' so the tag still disappears.
                    If m > -1 Then
                        m = game.HandyFunctionsObj.GetHistoricalUnitByID(m)
                        If m > -1 Then
                            g = game.Data.HistoricalUnitObj(m).Name
                        Else
                            g = ""
                        End If
                    Else
                        g = ""
                    End If

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/realhisname]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[commander]")
            If h > 0 Then
                i = InStr(datastring, "[/commander]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[commander]"), i - (h + Len("[commander]")))
                    m = CInt(Val(f))
                    ' Uses the linked historical unit's CommanderName; a unit without a historical
                    ' link falls back to its own unit name, not a commander name.
                    If game.Data.UnitObj(m).Historical > -1 Then
                        m = game.Data.UnitObj(m).Historical
                        g = game.Data.HistoricalUnitObj(m).CommanderName
                    Else
                        g = game.Data.UnitObj(m).Name
                    End If

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/commander]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[realcommander]")
            If h > 0 Then
                i = InStr(datastring, "[/realcommander]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[realcommander]"), i - (h + Len("[realcommander]")))
                    m = CInt(Val(f))
                    ' Same ID lookup as realhisname, but it inserts the commander name. Both a
                    ' negative ID and an unmatched ID give empty text.
                    If m > -1 Then
                        m = game.HandyFunctionsObj.GetHistoricalUnitByID(m)
                        g = ""
                        If m > -1 Then
                            g = game.Data.HistoricalUnitObj(m).CommanderName
                        End If
                    Else
                        g = ""
                    End If

                    c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/realcommander]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            ' Portrait tags insert no text and are simply cut out. A unit with a historical link
            ' changes eventpicnr to 10000 plus the historical index, so index 7 gives 10007; a
            ' unit without one leaves eventpicnr unchanged. When several portrait tags appear, the
            ' last one processed decides the picture.
            h = InStr(datastring, "[portrait]")
            If h > 0 Then
                i = InStr(datastring, "[/portrait]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[portrait]"), i - (h + Len("[portrait]")))
                    m = CInt(Val(f))
                    If game.Data.UnitObj(m).Historical > -1 Then
                        m = game.Data.UnitObj(m).Historical
                        eventpicnr = 10000 + m
                    End If

                    c = Left(datastring, h - 1) & Mid(datastring, i + Len("[/portrait]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[realportrait]")
            If h > 0 Then
                i = InStr(datastring, "[/realportrait]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[realportrait]"), i - (h + Len("[realportrait]")))
                    m = CInt(Val(f))
                    If m > -1 Then
                        ' The ID is resolved to a historical index first; a negative or unmatched
                        ' ID leaves eventpicnr as it was, and the tag is still removed.
                        m = game.HandyFunctionsObj.GetHistoricalUnitByID(m)
                        If m > -1 Then
                            eventpicnr = 10000 + m
                        End If
                    End If

                    c = Left(datastring, h - 1) & Mid(datastring, i + Len("[/realportrait]"))
                    datastring = c
                    b1 = 1
                End If
            End If
            h = InStr(datastring, "[regimevar]")
            If h > 0 Then
                i = InStr(datastring, "[/regimevar]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[regimevar]"), i - (h + Len("[regimevar]")))
                    ' The content must be "regime,slot", split at the first comma, so "2,5"
                    ' inserts RegimeObj(2).RegimeSlot(5). Without a comma nothing is replaced and
                    ' the tag stays in the text.
                    j = InStr(f, ",")
                    If j > 0 Then
                        g = Left(f, j - 1)
                        m = CInt(Val(g))
                        g = Mid(f, j + 1)
                        n = CInt(Val(g))
                        g = Trim(Str(game.Data.RegimeObj(m).RegimeSlot(n)))

                        c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/regimevar]"))
                        datastring = c
                        b1 = 1
                    End If
                End If
            End If
            h = InStr(datastring, "[hexname]")
            If h > 0 Then
                i = InStr(datastring, "[/hexname]")
                If i > h And i > 0 Then
                    f = Mid(datastring, h + Len("[hexname]"), i - (h + Len("[hexname]")))
                    ' The content is two coordinates split at the first comma, for example
                    ' "12,30". They are passed with the EventMap to GetHexName to produce the
                    ' inserted text, and without a comma the tag is left in place.
                    j = InStr(f, ",")
                    If j > 0 Then
                        g = Left(f, j - 1)
                        m = CInt(Val(g))
                        g = Mid(f, j + 1)
                        n = CInt(Val(g))
                        g = game.HandyFunctionsObj.GetHexName(m, n, game.EditObj.EventMap, False)

                        c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/hexname]"))
                        datastring = c
                        b1 = 1
                    End If
                End If
            End If

        Loop

        b1 = 1
        ' Date tags expand only when AlternateRound or AlternateRound2 is above 0, and
        ' AlternateRound is checked first. When both are 0, no replacement happens and the loop
        ' ends after one pass with the tags left in the text.
        Do While b1 = 1
            b1 = 0
            h = InStr(datastring, "[date]")
            If h > 0 Then
                i = InStr(datastring, "[/date]")
                If i > h And i > 0 Then
                    If game.Data.AlternateRound > 0 Then
                        f = Mid(datastring, h + Len("[date]"), i - (h + Len("[date]")))
                        m = CInt(Val(f))
                        ' A new Date starts at 1 January of year 1, so adding Year-1 years,
                        ' Month-1 months and Day-1 days rebuilds StartData's calendar date. A
                        ' start of 22 June 1941 adds 1940 years, 5 months and 21 days.
                        Dim tmpDate As New Date
                        tmpDate = tmpDate.AddYears(game.Data.StartData.Year - 1)
                        tmpDate = tmpDate.AddMonths(game.Data.StartData.Month - 1)
                        tmpDate = tmpDate.AddDays(game.Data.StartData.Day - 1)

                        ' The tag number is a round, and round 1 is the start date. An
                        ' AlternateRound of 31 advances one calendar month per round; any other
                        ' value is taken as days per round, so with 7 days, round 3 lands 14 days
                        ' after the start.
                        If game.Data.AlternateRound = 31 Then
                            tmpDate = tmpDate.AddMonths((m - 1) * 1)
                        Else
                            Dim tempSpan As New TimeSpan((m - 1) * game.Data.AlternateRound, 0, 0, 0)
                            tmpDate = tmpDate.Add(tempSpan)
                        End If
                        ' Text is GetMonth's text for the month, a space and the day. The year is
                        ' appended only when a round spans more than 2 days, and 31 counts here,
                        ' so monthly rounds show it.
                        g = game.HandyFunctionsObj.GetMonth(tmpDate.Month) + " " + Trim(Str(tmpDate.Day))
                        If game.Data.AlternateRound > 2 Then
                            g = g + ", " + Trim(Str(tmpDate.Year))
                        End If


                        c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/date]"))
                        datastring = c
                        b1 = 1
                    ElseIf game.Data.AlternateRound2 > 0 Then
                        ' Hour-based rounds: AlternateRound2 is hours per round, counted from
                        ' StartData's hour. With 6 hours per round, round 5 is 24 hours after the
                        ' start, and the text ends with the hour followed by ":00".
                        f = Mid(datastring, h + Len("[date]"), i - (h + Len("[date]")))
                        m = CInt(Val(f))
                        Dim tmpDate As New Date
                        tmpDate = tmpDate.AddYears(game.Data.StartData.Year - 1)
                        tmpDate = tmpDate.AddMonths(game.Data.StartData.Month - 1)
                        tmpDate = tmpDate.AddDays(game.Data.StartData.Day - 1)
                        tmpDate = tmpDate.AddHours(game.Data.StartData.Hour)

                        ' The four-argument TimeSpan takes days, hours, minutes and seconds, so
                        ' this span is in hours, while the one for AlternateRound above is in
                        ' days.
                        Dim tempSpan As New TimeSpan(0, (m - 1) * game.Data.AlternateRound2, 0, 0)
                        tmpDate = tmpDate.Add(tempSpan)

                        g = game.HandyFunctionsObj.GetMonth(tmpDate.Month) + " " + Trim(Str(tmpDate.Day))
                        If game.Data.AlternateRound2 > 2 Then
                            g = g + ", " + Trim(Str(tmpDate.Year))
                        End If
                        g = g + " " + Trim(Str(tmpDate.Hour)) + ":00"

                        c = Left(datastring, h - 1) & g & Mid(datastring, i + Len("[/date]"))
                        datastring = c
                        b1 = 1
                    End If
                End If
            End If
        Loop

        ' -1 means every regime from 0 through RegimeCounter inclusive receives its own copy of
        ' the entry.
        If regnr1 = -1 Then
            For a1 = 0 To game.Data.RegimeCounter
                ' MessCounter is raised first and then used as the new top index. All twelve
                ' message arrays are grown to that index with ReDim Preserve, which keeps the
                ' earlier entries, so every array stays aligned entry by entry.
                game.Data.RegimeObj(a1).MessCounter += 1
                a2 = game.Data.RegimeObj(a1).MessCounter
                ReDim Preserve game.Data.RegimeObj(a1).MessString(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MessBackPic(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MessFrontPic(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MessWav(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesStyle(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesNote(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesNote2(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesGroup(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesName(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesChosen(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesHideFromStart(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesHideFromTab(a2)
                game.Data.RegimeObj(a1).MessString(a2) = datastring
                ' The back picture is always -2, and the front picture is eventpicnr after any
                ' portrait tag has changed it.
                game.Data.RegimeObj(a1).MessBackPic(a2) = -2
                game.Data.RegimeObj(a1).MessFrontPic(a2) = eventpicnr
                game.Data.RegimeObj(a1).MessWav(a2) = game.EditObj.TempEventWav
                game.Data.RegimeObj(a1).MesStyle(a2) = game.EditObj.MessageStyle
                ' useStyle3 overrides the editor's message style for this entry only.
                If useStyle3 = True Then
                    game.Data.RegimeObj(a1).MesStyle(a2) = 3
                End If
                game.Data.RegimeObj(a1).MesNote(a2) = game.EditObj.MessageNote
                game.Data.RegimeObj(a1).MesNote2(a2) = game.EditObj.MessageNote2
                game.Data.RegimeObj(a1).MesGroup(a2) = game.EditObj.MessageGroup
                game.Data.RegimeObj(a1).MesName(a2) = game.EditObj.MessageName
                ' A new entry always starts unchosen.
                game.Data.RegimeObj(a1).MesChosen(a2) = 0
                game.Data.RegimeObj(a1).MesHideFromStart(a2) = game.EditObj.MessageHideFromStart
                game.Data.RegimeObj(a1).MesHideFromTab(a2) = game.EditObj.MessageHideFromTab
            Next a1
        Else
            a1 = regnr1
            ' Any regnr1 other than -1 outside 0..RegimeCounter adds nothing to any regime, and
            ' regnr2 is then ignored as well.
            If regnr1 > -1 And regnr1 <= game.Data.RegimeCounter Then
                game.Data.RegimeObj(a1).MessCounter += 1
                a2 = game.Data.RegimeObj(a1).MessCounter
                ReDim Preserve game.Data.RegimeObj(a1).MessString(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MessBackPic(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MessFrontPic(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MessWav(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesStyle(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesNote(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesNote2(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesGroup(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesName(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesChosen(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesHideFromStart(a2)
                ReDim Preserve game.Data.RegimeObj(a1).MesHideFromTab(a2)
                game.Data.RegimeObj(a1).MessString(a2) = datastring
                game.Data.RegimeObj(a1).MessBackPic(a2) = -2
                game.Data.RegimeObj(a1).MessFrontPic(a2) = eventpicnr
                game.Data.RegimeObj(a1).MessWav(a2) = game.EditObj.TempEventWav
                game.Data.RegimeObj(a1).MesStyle(a2) = game.EditObj.MessageStyle
                If useStyle3 = True Then
                    game.Data.RegimeObj(a1).MesStyle(a2) = 3
                End If
                game.Data.RegimeObj(a1).MesNote(a2) = game.EditObj.MessageNote
                game.Data.RegimeObj(a1).MesNote2(a2) = game.EditObj.MessageNote2
                game.Data.RegimeObj(a1).MesGroup(a2) = game.EditObj.MessageGroup
                game.Data.RegimeObj(a1).MesName(a2) = game.EditObj.MessageName
                game.Data.RegimeObj(a1).MesChosen(a2) = 0
                game.Data.RegimeObj(a1).MesHideFromStart(a2) = game.EditObj.MessageHideFromStart
                game.Data.RegimeObj(a1).MesHideFromTab(a2) = game.EditObj.MessageHideFromTab
                ' The second regime gets an identical entry only on this path, so regnr1 must be
                ' valid. Passing the same number for both gives that regime two entries.
                If regnr2 > -1 Then
                    a1 = regnr2
                    game.Data.RegimeObj(a1).MessCounter += 1
                    a2 = game.Data.RegimeObj(a1).MessCounter
                    ReDim Preserve game.Data.RegimeObj(a1).MessString(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MessBackPic(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MessFrontPic(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MessWav(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesStyle(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesNote(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesNote2(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesGroup(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesName(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesChosen(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesHideFromStart(a2)
                    ReDim Preserve game.Data.RegimeObj(a1).MesHideFromTab(a2)
                    game.Data.RegimeObj(a1).MessString(a2) = datastring
                    game.Data.RegimeObj(a1).MessBackPic(a2) = -2
                    game.Data.RegimeObj(a1).MessFrontPic(a2) = eventpicnr
                    game.Data.RegimeObj(a1).MessWav(a2) = game.EditObj.TempEventWav
                    game.Data.RegimeObj(a1).MesStyle(a2) = game.EditObj.MessageStyle
                    If useStyle3 = True Then
                        game.Data.RegimeObj(a1).MesStyle(a2) = 3
                    End If
                    game.Data.RegimeObj(a1).MesNote(a2) = game.EditObj.MessageNote
                    game.Data.RegimeObj(a1).MesNote2(a2) = game.EditObj.MessageNote2
                    game.Data.RegimeObj(a1).MesGroup(a2) = game.EditObj.MessageGroup
                    game.Data.RegimeObj(a1).MesName(a2) = game.EditObj.MessageName
                    game.Data.RegimeObj(a1).MesChosen(a2) = 0
                    game.Data.RegimeObj(a1).MesHideFromStart(a2) = game.EditObj.MessageHideFromStart
                    game.Data.RegimeObj(a1).MesHideFromTab(a2) = game.EditObj.MessageHideFromTab
                End If
            End If
        End If

        ' The description receives the fully expanded text, not the raw string passed in.
        If overwritescndesc > 0 Then
            game.Data.Description = datastring
        End If

        ' Each stored entry has already copied TempEventWav above, so emptying it here means the
        ' next call stores an empty sound unless something sets it again.
        game.EditObj.TempEventWav = ""
    End Sub

End Class
