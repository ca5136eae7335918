' Reacts to popup answers and to mouse hover for this window. PopUpRefresh clears the hand card
' and drops a card selection the selected unit's historical can no longer hold. It then applies a
' pending combat-mode or march-mode switch to the selected unit, its transports and, on answer 3,
' its related units, and always ends with DoRefresh. HandleToolTip asks sub-parts first, then
' falls back to the window's own mouse rectangles. HandleMouseMove keeps cardhover on the card
' region under the cursor and calls dostuff and sets the return flag only when that value changes.
' The goToCombatMove and goToMarchMove flags are set elsewhere and are used up here once each.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Sub PopUpRefresh()
        Dim c As Integer

        game.EditObj.HandCard = -1

        If game.EditObj.UnitSelected > -1 Then
            If cardsel >= 5000 And cardsel < 7000 Then
                ' A cardsel in 5000–6999 stands for card index cardsel - 5000. For example,
                ' cardsel 5003 with HandCardCounter 2 gives 2 < 3, so the index is past the last
                ' card and the selection is dropped.
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCardCounter < (cardsel - 5000) Then
                    cardsel = -1 'make it so you can never select this card and go back to auto mode
                End If
            End If
        End If

        Dim unitj As Integer
        Dim i2 As Integer
        Dim b As Integer

        ' The flag is cleared before anything else, so one answer is applied only once. Answer 2
        ' sets nothing in this method.
        If goToCombatMove = True Then
            goToCombatMove = False
            'AnswerChosen 1 = yes finish one step
            'AnswerChosen 2 = finish all steps for one unit
            'AnswerChosen 3 = finish all steps for all units
            If game.EditObj.AnswerChosen = 1 Or game.EditObj.AnswerChosen = 3 Then
                game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0
                'Now go through the transports
                For b = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).TransportCounter
                    c = game.Data.UnitObj(game.EditObj.UnitSelected).TransportList(b)
                    game.Data.UnitObj(c).moveMode = 0
                Next

                'if answerchosen = 3 then you want to do this for all units
                If game.EditObj.AnswerChosen = 3 Then
                    ' Which units count as related depends on the selected unit. For an HQ, they
                    ' are units whose HQ is the selected one. Otherwise, when its historical has
                    ' more than one sub-unit, they are units sharing that historical. Either way
                    ' only units with PreDef -1 that belong to the regime whose turn it is are
                    ' changed.
                    For unitj = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            If game.Data.UnitObj(unitj).HQ = game.EditObj.UnitSelected And unitj <> game.EditObj.UnitSelected Then
                                If game.Data.UnitObj(unitj).PreDef = -1 And game.Data.UnitObj(unitj).Regime = game.Data.Turn Then
                                    game.Data.UnitObj(unitj).moveMode = 0
                                    For b = 0 To game.Data.UnitObj(unitj).TransportCounter
                                        c = game.Data.UnitObj(unitj).TransportList(b)
                                        game.Data.UnitObj(c).moveMode = 0
                                    Next
                                End If
                            End If
                        ElseIf game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                            If game.Data.UnitObj(unitj).Historical > -1 AndAlso game.Data.UnitObj(unitj).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And unitj <> game.EditObj.UnitSelected Then
                                If game.Data.UnitObj(unitj).PreDef = -1 And game.Data.UnitObj(unitj).Regime = game.Data.Turn Then
                                    game.Data.UnitObj(unitj).moveMode = 0
                                    For b = 0 To game.Data.UnitObj(unitj).TransportCounter
                                        c = game.Data.UnitObj(unitj).TransportList(b)
                                        game.Data.UnitObj(c).moveMode = 0
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
                ' This runs only when moveMode values were actually changed.
                timerRefreshMap = True
            End If
        End If

        If goToMarchMove = True Then
            goToMarchMove = False
            'AnswerChosen 1 = yes finish one step
            'AnswerChosen 2 = finish all steps for one unit
            'AnswerChosen 3 = finish all steps for all units
            If game.EditObj.AnswerChosen = 1 Or game.EditObj.AnswerChosen = 3 Then
                ' The selected unit goes through GoToMarchMode, while its transports only get
                ' moveMode 1 written directly.
                game.ProcessingObj.GoToMarchMode(game.EditObj.UnitSelected)
                'Now go through the transports
                For b = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).TransportCounter
                    c = game.Data.UnitObj(game.EditObj.UnitSelected).TransportList(b)
                    game.Data.UnitObj(c).moveMode = 1
                Next

                'if answerchosen = 3 then you want to do this for all units
                If game.EditObj.AnswerChosen = 3 Then
                    For i2 = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            ' Unlike the historical branch, the HQ branch also skips units whose
                            ' moveMode is not already 0.
                            If game.Data.UnitObj(i2).HQ = game.EditObj.UnitSelected And game.Data.UnitObj(i2).moveMode = 0 Then
                                If game.Data.UnitObj(i2).PreDef = -1 And game.Data.UnitObj(i2).Regime = game.Data.Turn And i2 <> game.EditObj.UnitSelected Then
                                    ' Units whose lowest AP is under 25 are left as they are. For
                                    ' example, a lowest AP of 24 keeps the unit's current mode.
                                    If game.HandyFunctionsObj.GetLowestAp(i2, False) >= 25 Then
                                        game.ProcessingObj.GoToMarchMode(i2)
                                        For b = 0 To game.Data.UnitObj(i2).TransportCounter
                                            c = game.Data.UnitObj(i2).TransportList(b)
                                            game.Data.UnitObj(c).moveMode = 1
                                        Next
                                    End If
                                End If
                            End If
                        ElseIf game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                            If game.Data.UnitObj(i2).Historical > -1 AndAlso game.Data.UnitObj(i2).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And i2 <> game.EditObj.UnitSelected Then
                                If game.Data.UnitObj(i2).PreDef = -1 And game.Data.UnitObj(i2).Regime = game.Data.Turn Then
                                    If game.HandyFunctionsObj.GetLowestAp(i2, False) >= 25 Then
                                        game.ProcessingObj.GoToMarchMode(i2)
                                        For b = 0 To game.Data.UnitObj(i2).TransportCounter
                                            c = game.Data.UnitObj(i2).TransportList(b)
                                            game.Data.UnitObj(c).moveMode = 1
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                timerRefreshMap = True
            End If

        End If

        ' This runs whether or not any flag was pending.
        DoRefresh()

    End Sub

    ''' <summary>
    ''' Because of the strict comparisons, a point exactly on a rectangle's edge counts as outside
    ''' it.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim b As Integer
        Dim a As Integer

        If SubPartCounter > -1 Then
            For b = 0 To SubPartCounter
                If x > SubPartX(b) And x < SubPartX(b) + SubPartW(b) And y > SubPartY(b) And y < SubPartY(b) + SubPartH(b) Then
                    ' TipButton is reset before delegating, so a True value afterward means the
                    ' sub-part supplied its own tip.
                    game.EditObj.TipButton = False
                    SubPartList(b).HandleToolTip(x - SubPartX(b), y - SubPartY(b))
                    If game.EditObj.TipButton = True Then
                        Exit Sub
                    ElseIf game.EditObj.TipButton = False And SubPartList(b).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(b).Descript
                        Exit Sub
                    End If
                End If
            Next
        End If

        ' The first matching rectangle by index wins. Title and text are copied even when
        ' MouseData is 0, but TipButton is set only for entries with positive data.
        For a = 0 To MouseCounter
            If x > MouseRect(a).X And x < MouseRect(a).X + MouseRect(a).Width Then
                If y > MouseRect(a).Y And y < MouseRect(a).Y + MouseRect(a).Height Then
                    If MouseData(a) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(a)
                    game.EditObj.TipText = MouseText(a)
                    Exit For
                End If
            End If
        Next
    End Sub

    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim a As Integer

        Dim returnResult As New WindowReturnClass
        ' The base class result is kept and this method only adds to its flag.
        returnResult = MyBase.HandleMouseMove(x, y)


        'handle mouse moves which go to the mouse event routines
        Dim okay As Boolean = False
        ' The scan runs from the highest index down with no early exit. When card regions overlap,
        ' every match is handled and the lowest index ends up in cardhover.
        For a = MouseCounter To 0 Step -1
            If MouseData(a) > 0 Then
                If x > MouseRect(a).X And x < MouseRect(a).X + MouseRect(a).Width Then
                    If y > MouseRect(a).Y And y < MouseRect(a).Y + MouseRect(a).Height Then
                        ' Both card ranges are handled the same way. For example, moving from 7001
                        ' to 7002 sets cardhover to 7002, calls dostuff and flags the result,
                        ' while moving within 7002 changes nothing.
                        If MouseData(a) >= 7000 And MouseData(a) < 9000 Then
                            'is a card
                            If cardhover = MouseData(a) Then
                            Else
                                cardhover = MouseData(a)
                                dostuff()
                                returnResult.SetFlag(True)
                            End If
                            okay = True
                        ElseIf MouseData(a) >= 5000 And MouseData(a) < 7000 Then
                            'is a card
                            If cardhover = MouseData(a) Then
                            Else
                                cardhover = MouseData(a)
                                dostuff()
                                returnResult.SetFlag(True)
                            End If
                            okay = True
                        End If
                    End If
                End If
            End If
        Next
        ' When the cursor is over no card region, cardhover goes back to -1. This triggers dostuff
        ' and the flag once, not on every move.
        If okay = False Then
            If cardhover > -1 Then
                cardhover = -1
                dostuff()
                returnResult.SetFlag(True)
            End If
        End If

        ' The flag is set only when cardhover changed during this move.
        Return returnResult

    End Function

End Class
