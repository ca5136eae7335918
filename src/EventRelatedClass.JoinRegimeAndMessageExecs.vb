' Event actions that change game state directly: merging one regime into another, setting a people
' group's production modifier, and queuing messages through GenericAddMessage. ExecJoinRegime
' works in a fixed order on the event map. It resets production at the old regime's locations,
' then hands its hexes to the new owner. It then moves or deletes the old regime's units, adds the
' old regime's statistics to the new owner's, and finally strips production that the new owner
' cannot make. All members read and write the shared game.Data and game.EditObj.
Partial Public Class EventRelatedClass
    Inherits Object

    Public Sub ExecJoinRegime(ByVal regnr As Integer, ByVal toregnr As Integer, ByVal unitstoo As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim hx As Integer
        Dim hy As Integer
        Dim locnr As Integer
        Dim ucnr1, ucnr2 As Integer
        Dim k As Integer
        Dim stri As String

        '******Locations******
        If unitstoo < 1 Then
            ' This pass must run before the hex loop because it finds locations by their hex still
            ' belonging to regnr. It only runs when units are not being transferred (unitstoo
            ' below 1).
            For locnr = 0 To game.Data.LocCounter
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime = regnr Then
                    For k = 0 To 3
                        game.Data.LocObj(locnr).Production(k) = -1
                        game.Data.LocObj(locnr).ProdPercent(k) = 0
                        game.Data.LocObj(locnr).ProdPointRemainder(k) = 0
                        ' Each pass of k re-applies the location type's automatic production to
                        ' slot 0, so after the loop only slot 0 produces, at 100 percent.
                        If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).AutoProd > -1 Then
                            game.Data.LocObj(locnr).ProdPercent(0) = 100
                            game.Data.LocObj(locnr).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).AutoProd
                        End If
                    Next k
                End If
            Next locnr
        End If

        '******Hexes******
        For hx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For hy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).Regime = regnr Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).Regime = toregnr
                    locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).Location
                    ' The location reset and HQ clearing depend on unitstoo too. With unitstoo =
                    ' 2, units are deleted below but production here is left alone.
                    If locnr > -1 And unitstoo < 1 Then
                        For k = 0 To 3
                            game.Data.LocObj(locnr).ProdPercent(k) = 0
                            game.Data.LocObj(locnr).ProdPointRemainder(k) = 0
                            game.Data.LocObj(locnr).ProdPercent(k) = 0
                            game.Data.LocObj(locnr).Production(k) = -1
                        Next k
                        If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).AutoProd > -1 Then
                            game.Data.LocObj(locnr).ProdPercent(0) = 100
                            game.Data.LocObj(locnr).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).AutoProd
                        End If
                        game.Data.LocObj(locnr).HQ = -1
                    End If
                    ' The new owner gets full recon points on every taken hex. MaxRecon is raised
                    ' only when the new owner is the regime whose turn it currently is. A toregnr
                    ' of -1 leaves the hexes ownerless and skips this.
                    If toregnr > -1 Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).ReconPts(toregnr) = 999
                        If game.Data.Turn = toregnr And toregnr <> -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(hx, hy).MaxRecon = 999
                        End If
                    End If
                End If
            Next hy
        Next hx

        '******Units******
        For ucnr1 = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(ucnr1).Regime = regnr Then
                ' Only a value of exactly 1 transfers units. Any other value deletes every unit of
                ' regnr.
                If unitstoo = 1 Then 'unit change regimes
                    game.Data.UnitObj(ucnr1).Regime = toregnr
                    ' The transferred unit loses its old AI plan and gets an event-action goal.
                    game.Data.UnitObj(ucnr1).AIPlanRef = Nothing
                    game.Data.UnitObj(ucnr1).AIUnitGoal = AIUnitGoalType.DoEventAction
                Else
                    ' The selection is cleared before removal so the editor does not keep pointing
                    ' at a deleted index.
                    If game.EditObj.UnitSelected = ucnr1 Then
                        game.EditObj.UnitSelected = -1
                    End If
                    game.Data.RemoveUnit(ucnr1, game, False)
                End If
            End If
        Next ucnr1

        '******Statistics******
        For k = 0 To game.Data.SFTypeCounter
            ' Losses, kills and presence for every round so far are added onto the receiving
            ' regime. The old regime's figures are not cleared. The guard skips this when either
            ' regime is -1.
            For ucnr2 = 0 To game.Data.Round
                If regnr > -1 And toregnr > -1 Then
                    game.Data.RegimeObj(toregnr).SLoss(k, ucnr2) += game.Data.RegimeObj(regnr).SLoss(k, ucnr2)
                    game.Data.RegimeObj(toregnr).SKills(k, ucnr2) += game.Data.RegimeObj(regnr).SKills(k, ucnr2)
                    game.Data.RegimeObj(toregnr).SPresent(k, ucnr2) += game.Data.RegimeObj(regnr).SPresent(k, ucnr2)
                End If
            Next ucnr2
        Next k
        If regnr > -1 And toregnr > -1 Then
            For k = 0 To game.Data.ItemTypeCounter
                For ucnr2 = 0 To game.Data.Round
                    game.Data.RegimeObj(toregnr).SProd(k, ucnr2) += game.Data.RegimeObj(regnr).SProd(k, ucnr2)
                Next ucnr2
            Next k
        End If

        '*******kill all production capability if can't produce anymore ****************
        For locnr = 0 To game.Data.LocCounter
            ' This checks every location the new owner now holds, including ones it held before
            ' the merge. Any production slot that CanProduceItem rejects for toregnr is emptied.
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime = toregnr Then
                For k = 0 To 3
                    If game.Data.LocObj(locnr).Production(k) > -1 Then
                        If Not game.HandyFunctionsObj.CanProduceItem(locnr, toregnr, game.Data.LocObj(locnr).Production(k), -1, False, True).result Then
                            game.Data.LocObj(locnr).ProdPercent(k) = 0
                            game.Data.LocObj(locnr).ProdPointRemainder(k) = 0
                            game.Data.LocObj(locnr).ProdPercent(k) = 0
                            game.Data.LocObj(locnr).Production(k) = -1
                        End If
                    End If
                Next k
            End If
        Next locnr

    End Sub

    Public Sub ExecChangeProdMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim stri As String

        ' In Visual Basic, / is floating division, so a newpercent of 150 becomes 1.5 and 100
        ' becomes 1.
        game.Data.PeopleObj(pplnr).ProdMod(pplgroup) = newpercent / 100

    End Sub


    Public Sub ExecMessage2(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal overwritescndesc As Integer, ByVal eventpicnr As Integer, ByVal datastring As String)

        ' datastring is passed as the message text, and the overwrite flag comes from the caller.
        ' The final argument is False.
        GenericAddMessage(regnr1, regnr2, overwritescndesc, eventpicnr, datastring, False)

    End Sub

    Public Sub ExecSetDynamicMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal texty As String, ByVal eventpicnr As Integer, ByVal datastring As String)

        ' Unlike ExecMessage2, the text comes from texty, the overwrite flag is fixed at 0 and the
        ' final argument is True. datastring is not passed on.
        GenericAddMessage(regnr1, regnr2, 0, eventpicnr, texty, True)

    End Sub


End Class
