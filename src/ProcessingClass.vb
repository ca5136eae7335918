' Moves units automatically toward a chosen destination hex and creates special-forces type
' "models" with their linked item types. For auto-move, AutoMoveChange writes or clears
' autoMoveX/autoMoveY on a unit and optionally its HQ group, then calls AutoMoveExecute.
' AutoMoveExecute groups units by destination and builds a long-range score matrix for each
' destination. It reads the path data that MakeMovePrediction leaves in the shared EditObj temp
' matrices, then calls ExecuteMovement; those matrices are snapshotted first and restored at the
' end. The model routines each append a clone of an SF type, and of its item type when it has one,
' run the configured events, rename the result and, except for initial models, charge the regime.
' AttachUnit and DetachUnit keep the transport link that auto-move checks through attachedTo.
Partial Public Class ProcessingClass
    Dim game As GameClass
    Dim cacheLIShistory(1, 1, 1) As Integer
    Dim cacheLISpoints(1, 1, 1) As Integer
    Dim cacheLIStotalHistory(1, 1, 1) As Integer
    Dim cacheLISorganic(1, 1, 1) As Integer
    Dim cacheLISorganicPercentage(1, 1, 1) As Integer
    Dim cacheLISpull(1, 1, 1) As Integer
    Dim tempLISwithoutLogExt(1, 1, 1) As Integer
    Public plogcounter As Integer
    Public plog(0) As String
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        ' Set to -1 here because the constructor is the only code shown that sets it.
        plogcounter = -1
    End Sub
    ''' <summary>
    ''' Sets or clears the auto-move destination for unit unr and, when subordinates is True, for
    ''' its HQ group. Returns a report that, when enabling, also includes AutoMoveExecute's move
    ''' results.
    ''' </summary>
    Public Function AutoMoveChange(ByVal unr As Integer, ByVal setAutoMove As Boolean, ByVal subordinates As Boolean, ByVal targetX As Integer, ByVal targetY As Integer) As String
        Dim headid As Integer = -1
        ' If unr is an HQ, the group is the units it commands. Otherwise the group is its siblings
        ' under the same HQ, and that HQ unit itself is not selected, because its own HQ field
        ' points elsewhere.
        If unr > -1 Then If game.Data.UnitObj(unr).IsHQ = True Then headid = unr Else headid = game.Data.UnitObj(unr).HQ
        Dim suplInGroup As Integer = 0
        For i As Integer = 0 To game.Data.UnitCounter
            If i = unr Or (headid > -1 And game.Data.UnitObj(i).HQ = headid And subordinates = True) Then
                ' PreDef = -1 and X > -1 restrict the change to units that are actually placed on
                ' the map.
                If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then
                    If setAutoMove = True Then
                        If game.Data.UnitObj(i).X <> targetX Or game.Data.UnitObj(i).Y <> targetY Then
                            'in cases where the unit (usually the overarching HQ) is already on the chosen target, we do not set a destionation
                            game.Data.UnitObj(i).autoMoveX = targetX
                            game.Data.UnitObj(i).autoMoveY = targetY
                            ' Only units that actually receive a destination are counted. A unit
                            ' already standing on the target is reset but left out of the count.
                            suplInGroup += 1
                        Else
                            'well, to be safe, reset movement anyway
                            game.Data.UnitObj(i).autoMoveX = -1
                            game.Data.UnitObj(i).autoMoveY = -1
                        End If
                    Else
                        game.Data.UnitObj(i).autoMoveX = -1
                        game.Data.UnitObj(i).autoMoveY = -1
                        ' When clearing, every selected on-map unit is counted.
                        suplInGroup += 1
                    End If
                End If
            End If
        Next
        Dim tresult As String = "We changed auto-move setting of " & game.Data.UnitObj(unr).Name
        If suplInGroup > 1 Then
            ' The count includes unr itself, hence the minus one. For example, 4 counted units
            ' give "and 3 other subordinate unit(s)".
            tresult = tresult & " and " & (suplInGroup - 1).ToString & " other subordinate unit(s)." & vbCrLf
        ElseIf suplInGroup = 0 Then
            tresult = tresult & ". No units where affected."
        Else
            tresult = tresult & "." & vbCrLf
        End If
        ' The new orders are carried out at once, with calledFromStartTurn False, so the player
        ' sees the first leg in the same report.
        If setAutoMove = True Then tresult = tresult & AutoMoveExecute(unr, subordinates, False)

        Return tresult
    End Function
    ''' <summary>
    ''' Advances every qualifying unit one step along its auto-move route and returns a text report.
    ''' With unr = -1 it handles all on-map units of the regime whose turn it is; otherwise it
    ''' handles unr and, optionally, its HQ group.
    ''' </summary>
    Public Function AutoMoveExecute(ByVal unr As Integer, ByVal alsoSubordinates As Boolean, Optional ByVal calledFromStartTurn As Boolean = False) As String

        'preserve a few global variable that we will change temporarily
        If IsNothing(game.EditObj.TempValue(0)) = True Then game.HandyFunctionsObj.RedimTempValue(9999)
        If IsNothing(game.EditObj.TempValueSpecial(0)) = True Then game.HandyFunctionsObj.RedimTempValueSpecial(0)
        If IsNothing(game.EditObj.TempValueSpecial2(0)) = True Then game.HandyFunctionsObj.RedimTempValueSpecial2(0)
        If IsNothing(game.EditObj.TempValue2(0)) = True Then game.HandyFunctionsObj.RedimTempValue2(9999)
        If IsNothing(game.EditObj.TempCameFrom(0)) = True Then game.HandyFunctionsObj.RedimTempCameFrom()
        If IsNothing(game.EditObj.TempAttack(0)) = True Then game.HandyFunctionsObj.RedimTempAttack(True)

        ' MakeMovePrediction overwrites these shared matrices for every unit moved. Copies are
        ' kept here and written back at the end so the caller's pathing state survives.
        Dim tempval As MapMatrix2 = game.EditObj.TempValue(0).Clone
        Dim tempcamefrom As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
        Dim tempspecial As MapMatrix2 = game.EditObj.TempValueSpecial(0).Clone
        Dim tempspecial2 As MapMatrix2 = game.EditObj.TempValueSpecial2(0).Clone
        Dim tempval2 As MapMatrix2 = game.EditObj.TempValue2(0).Clone
        Dim tempAttack As MapMatrix2Plus6 = game.EditObj.TempAttack(0).Clone

        Dim tresult As String = ""

        'first gather all units in this list
        Dim remotelyupkeptList As New SimpleList
        Dim ulist As New SimpleList

        Dim headid As Integer = -1
        If unr > -1 Then If game.Data.UnitObj(unr).IsHQ = True Then headid = unr Else headid = game.Data.UnitObj(unr).HQ
        For i As Integer = 0 To game.Data.UnitCounter
            If unr = -1 Or i = unr Or (headid > -1 And game.Data.UnitObj(i).HQ = headid And alsoSubordinates = True) Then
                ' Only units of the current turn's regime are moved, even when unr = -1.
                If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(i).autoMoveX > -1 Then
                        If game.Data.UnitObj(i).Historical > -1 Then
                            ' A destination beyond the map bounds cancels that unit's order
                            ' instead of building a matrix for it.
                            If game.Data.UnitObj(i).autoMoveX > game.Data.MapObj(0).MapWidth Or game.Data.UnitObj(i).autoMoveY > game.Data.MapObj(0).MapHeight Then
                                tresult = tresult & game.Data.UnitObj(i).Name & " auto-move cancelled because impossible destination." & vbCrLf
                                game.Data.UnitObj(i).autoMoveX = -1
                                game.Data.UnitObj(i).autoMoveY = -1
                            Else
                                ' Units are remembered by historical unit ID plus subpart rather
                                ' than by index. Each pass below turns these back into a unit
                                ' index with GetHistoricalUnitByID and GetUnitByHistorical.
                                remotelyupkeptList.Add(game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).ID, 1, game.Data.UnitObj(i).HistoricalSubPart, game.Data.UnitObj(i).autoMoveX, game.Data.UnitObj(i).autoMoveY, 0, 0, False, False)
                                ' The weight packs the destination as x*1000+y, so hex (12,7)
                                ' becomes 12007. The outer loop below walks these entries and
                                ' builds one matrix for each.
                                ulist.AddWeight(game.Data.UnitObj(i).autoMoveX * 1000 + game.Data.UnitObj(i).autoMoveY, 1, game.Data.UnitObj(i).autoMoveX, game.Data.UnitObj(i).autoMoveY, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Dim xtar, ytar, regField, selectedunit As Integer
        Dim tmap As AIMatrix
        Dim targetX As Integer
        Dim targetY As Integer
        Dim tx, ty, searchAP As Integer
        For i As Integer = 0 To ulist.Counter
            'first find all units with matching autoMoveX
            xtar = ulist.Data1(i)
            ytar = ulist.Data2(i)
            'create Conservative AI matrix based on target map
            tmap = game.HandyFunctionsObj.AutoMoveLongRangeMatrix(xtar, ytar, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
            For j As Integer = 0 To remotelyupkeptList.Counter
                regField = game.HandyFunctionsObj.GetHistoricalUnitByID(remotelyupkeptList.Id(j))
                selectedunit = game.HandyFunctionsObj.GetUnitByHistorical(regField, remotelyupkeptList.Data1(j))
                If selectedunit > -1 Then
                    ' Units riding on a transport are skipped. Only the carrier is moved, and its
                    ' cargo goes with it.
                    If game.Data.UnitObj(selectedunit).attachedTo = -1 Then 'we do each transported unit separately - see if FreeMove comes around
                        targetX = game.Data.UnitObj(selectedunit).autoMoveX
                        targetY = game.Data.UnitObj(selectedunit).autoMoveY
                        ' A unit is handled only when its own destination matches this entry and
                        ' it is not already standing on it.
                        If targetX = xtar And targetY = ytar And (targetX <> game.Data.UnitObj(selectedunit).X Or targetY <> game.Data.UnitObj(selectedunit).Y) Then
                            'if the unit is already on the chosen target, we skip; 
                            '-> This will happen mostly with units that are subordinated to a HQ attacking another hex
                            'target matches so we preprocess the tempval matrix for pathfinding
                            game.HandyFunctionsObj.MakeMovePrediction(selectedunit, game.Data.UnitObj(selectedunit).X, game.Data.UnitObj(selectedunit).Y, game.Data.UnitObj(selectedunit).Map, True, False, False, False, False, Math.Max(100 - game.HandyFunctionsObj.GetLowestAp(selectedunit, False), 0), False, True, False, False, False, False, False, -1, False, False)
                            tx = -1
                            ty = -1
                            Dim tempIsNull As Boolean = False
                            searchAP = game.HandyFunctionsObj.GetLowestAp(selectedunit, False)
                            ' 99999 acts as a "nothing chosen yet" score, so any positive matrix
                            ' value beats it.
                            Dim tvalue As Integer = 99999
                            For tx2 As Integer = 0 To game.Data.MapObj(0).MapWidth
                                For ty2 As Integer = 0 To game.Data.MapObj(0).MapHeight
                                    ' This picks the hex with the smallest positive score that the
                                    ' unit can reach with its current AP and that holds fewer than
                                    ' 15 units.
                                    If tmap.Value(tx2, ty2) > 0 Then
                                        If tmap.Value(tx2, ty2) < tvalue Then
                                            If game.EditObj.TempValue(0).Value(tx2, ty2) <= searchAP Then
                                                If game.Data.MapObj(0).HexObj(tx2, ty2).UnitCounter < 15 Then
                                                    'make sure the place has room
                                                    tvalue = tmap.Value(tx2, ty2)
                                                    tx = tx2
                                                    ty = ty2
                                                End If
                                            Else
                                                'we found an AI destination that is actually too far for this unit
                                                tempIsNull = True
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                            If tx > -1 Then
                                'execute move or report if none available
                                '-> Test if the current hex = optimal; 
                                If tx > -1 And game.EditObj.TempValue(0).Value(tx, ty) < 9999 And game.EditObj.TempCameFrom(0).Value(tx, ty).onmap = True Then
                                    Dim success As Boolean = False
                                    Dim tx3 As Coordinate
                                    tx3.x = tx
                                    tx3.y = ty
                                    tx3.onmap = True
                                    success = False
                                    Dim infloop As Integer = 0
                                    ' The chosen hex already passed the AP test, so normally the
                                    ' first pass stops here with tx3 on that hex. The step back
                                    ' through TempCameFrom is only taken if that test fails, and
                                    ' infloop caps the walk at 10000 steps.
                                    Do While tx3.onmap = True
                                        infloop += 1
                                        If searchAP >= game.EditObj.TempValue(0).Value(tx3.x, tx3.y) Then
                                            tx3.onmap = False
                                            success = True
                                        Else
                                            tx3 = game.EditObj.TempCameFrom(0).Value(tx3.x, tx3.y)
                                        End If
                                        If infloop > 9999 Then
                                            Exit Do
                                        End If
                                    Loop
                                    If success = True Then
                                        ' If the best reachable hex is the unit's own hex, no
                                        ' movement order is issued.
                                        If tx3.x <> game.Data.UnitObj(selectedunit).X Or tx3.y <> game.Data.UnitObj(selectedunit).Y Then
                                            Dim omr As OrderResult = ExecuteMovement(selectedunit, game.Data.UnitObj(selectedunit).X, game.Data.UnitObj(selectedunit).Y, 0, tx3.x, tx3.y, 0, True, calledFromStartTurn)
                                            ' An intercept is reported ahead of an ambush. A move
                                            ' counts as clean only when neither BattleIntercept
                                            ' nor BattleUnit is set.
                                            If omr.BattleIntercept = True Then
                                                tresult = tresult & "Tried moving " & game.Data.UnitObj(selectedunit).Name & " to " & tx3.x.ToString & "," & tx3.y.ToString & " but suffered intercept fire on " & omr.BattleX.ToString & "," & omr.BattleY.ToString & "." & vbCrLf
                                            ElseIf omr.BattleUnit > -1 Then
                                                tresult = tresult & "Tried moving " & game.Data.UnitObj(selectedunit).Name & " to " & tx3.x.ToString & "," & tx3.y.ToString & " but ran into an ambush on " & omr.BattleX.ToString & "," & omr.BattleY.ToString & "." & vbCrLf
                                            Else
                                                tresult = tresult & "Moved " & game.Data.UnitObj(selectedunit).Name & " to " & tx3.x.ToString & "," & tx3.y.ToString & "." & vbCrLf
                                            End If
                                        End If
                                    End If
                                    ' This check runs whether or not a move happened. Being within
                                    ' distance 2 of the destination counts as arrival and clears
                                    ' the order.
                                    If game.HandyFunctionsObj.Distance(game.Data.UnitObj(selectedunit).X, game.Data.UnitObj(selectedunit).Y, 0, targetX, targetY, 0, 2) <= 2 Then
                                        tresult = tresult & game.Data.UnitObj(selectedunit).Name & " arrived at (or close to) destination." & vbCrLf
                                        game.Data.UnitObj(selectedunit).autoMoveX = -1
                                        game.Data.UnitObj(selectedunit).autoMoveY = -1
                                    End If
                                End If
                            ElseIf tempIsNull = False Then
                                If game.Data.UnitObj(selectedunit).attachedTo = -1 Then
                                    'in case the unit cannot reach the list, set movement to -1 ("not on map") as a caution
                                    tresult = tresult & game.Data.UnitObj(selectedunit).Name & " did not see a movement path to " & targetX.ToString & "," & targetY.ToString & " and dropped out of auto-move." & vbCrLf
                                    game.Data.UnitObj(selectedunit).autoMoveX = -1
                                    game.Data.UnitObj(selectedunit).autoMoveY = -1
                                End If
                            Else
                                'simply did not have enough ap this turn; just ignore for now
                                tresult = tresult & game.Data.UnitObj(selectedunit).Name & " did not have the AP to advance at this moment." & vbCrLf
                            End If

                        End If
                    End If
                End If
            Next
        Next
        'reset global variables back now
        game.EditObj.TempValue(0) = tempval
        game.EditObj.TempCameFrom(0) = tempcamefrom
        game.EditObj.TempValueSpecial(0) = tempspecial
        game.EditObj.TempValueSpecial2(0) = tempspecial2
        game.EditObj.TempValue2(0) = tempval2
        game.EditObj.TempAttack(0) = tempAttack

        Return tresult
    End Function
    ''' <summary>
    ''' Appends a new named model cloned from SF type sftypenr for the current regime and gives it a
    ''' fresh model ID. It then charges TempNewCost either to research points or to a regime slot.
    ''' </summary>
    Public Sub MakeNewSFTypeModel(ByVal sftypenr As Integer)
        'this function is called, instead of Resolve result, when a base type is to be improved

        'first determine a new name for the model, preferrably one that is not yet used
        Dim tstringlist As Integer = game.Data.SFTypeObj(sftypenr).ModelNameList
        ' The stored value is a string list ID, which is converted to an index here. If no list
        ' matches, nothing is created and nothing is charged.
        tstringlist = game.HandyFunctionsObj.GetStringListByID(tstringlist)
        If tstringlist = -1 Then Exit Sub
        Dim testcounter As Integer = 0
        Dim modelname As String
        Dim jc1, ta As Integer
        ' Random names are drawn until one is not used as ModelName by any SF type. After 999
        ' draws the last name is used even if it is taken.
        Do While testcounter = 0 And ta < 999
            jc1 = GetRandomFromStringList(tstringlist, 0)
            ta += 1
            modelname = game.Data.StringListObj(tstringlist).Data(jc1, 1)
            Dim idfound As Integer = -1
            For i As Integer = 0 To game.Data.SFTypeCounter
                If game.Data.SFTypeObj(i).ModelName = modelname Then
                    idfound = i
                    Exit For
                End If
            Next
            If idfound = -1 Then testcounter = 1
        Loop

        ' then make the actual copy
        game.Data.AddSFType(False)
        ' AddSFType makes room at SFTypeCounter, and that new slot is then replaced by a clone of
        ' the source type.
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        'add an itemtype for the new SF type
        Dim itemtype As Integer = -1
        ' The new model gets its own item type only if the source has one. The clone is tied to
        ' the current regime and cross-linked both ways through IsSFType and ModelItemType.
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            itemtype = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(itemtype).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            itemtype = game.Data.ItemTypeCounter
        End If
        'first process any effects that can alter the event
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, 0, 0, 0, 0, game.Data.SFTypeCounter, game.Data.SFTypeObj(sftypenr).TempNewLevels, 1, itemtype, False)

        'then immediately check whether we need to give the new model any extra tech
        For i4 As Integer = 0 To game.Data.ResearchCounter
            ' ModelLastState(i4) = 0 means research field i4's improvement event has not yet been
            ' applied to this model. It is applied only if the regime already holds that research
            ' and is then marked 1, so it is never applied twice.
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i4) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i4) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(i4) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i4), 0, 0, 0, 0, game.Data.SFTypeCounter, 0, 0, itemtype, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i4) = 1
                End If
            End If
        Next

        'then adjust the array to the new version
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = modelname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = modelname

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelBaseModel = sftypenr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel = game.Data.SFTypeObj(sftypenr).TempNewLevels
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = 1 'since it is not a copy to be upgraded
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1 'since it is the first makeover of its kind
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        ' The global counter is bumped so this model gets an ID no earlier model has. Later
        ' improvements of it reuse this ID.
        game.Data.SFModelIDCounter += 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFModelIDCounter
        'adjust new itemtype as required
        If itemtype > -1 Then
            game.Data.ItemTypeObj(itemtype).Name = modelname
        End If

        'then finally some stuff we do not want to be copied
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        ' A ModelCostType of -1 charges research points. Any other value is an index into the
        ' regime's RegimeSlot values.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.SFTypeObj(sftypenr).TempNewCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) -= game.Data.SFTypeObj(sftypenr).TempNewCost
        End If

    End Sub

    ''' <summary>
    ''' Loads attachUnr onto transportUnr. The passenger takes the carrier's moveMode and loses any
    ''' pending free-combat hex, and AutoMoveExecute will then skip it because attachedTo is set.
    ''' </summary>
    Public Sub AttachUnit(ByVal attachUnr As Integer, ByVal transportUnr As Integer)
        game.Data.UnitObj(transportUnr).AddTransport(attachUnr)
        game.Data.UnitObj(attachUnr).moveMode = game.Data.UnitObj(transportUnr).moveMode
        game.Data.UnitObj(attachUnr).attachedTo = transportUnr
        game.Data.UnitObj(attachUnr).FreeCombatX = -1
        game.Data.UnitObj(attachUnr).FreeCombatY = -1
    End Sub
    ''' <summary>
    ''' Removes the transport link. moveMode is left as it was set while attached.
    ''' </summary>
    Public Sub DetachUnit(ByVal detachUnr As Integer, ByVal transportUnr As Integer)
        game.Data.UnitObj(transportUnr).RemoveTransport(detachUnr)
        game.Data.UnitObj(detachUnr).attachedTo = -1
    End Sub
    ''' <summary>
    ''' For every SF type flagged ModelInitialForAll, creates one model for each regime from 0 to
    ''' RegimeCounter. The base is then marked with ModelRegime -2.
    ''' </summary>
    Public Sub MakeInitialModels()
        'this function runs when DoUnitEvents on the very first turn (and ofc. in editor), and calls make initial sftype models for sf classes that have this setting
        For i1 As Integer = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i1).ModelInitialForAll = True Then
                For i2 As Integer = 0 To game.Data.RegimeCounter
                    MakeInitialSFTypeModel(i1, i2)
                Next
                game.Data.SFTypeObj(i1).ModelRegime = -2
            End If
        Next
    End Sub
    ''' <summary>
    ''' Appends a cloned model of sftypenr owned by regime regnr, with a linked item type when the
    ''' base has one. It applies the initial event and any research improvements regnr already
    ''' holds, then switches that regime's SF of the base type over to the new model. Nothing is
    ''' charged.
    ''' </summary>
    Public Sub MakeInitialSFTypeModel(ByVal sftypenr As Integer, ByVal regnr As Integer)
        'this function is called at very beginning, and creates a "Model" version for every regime
        'there's no cost, but we add an itemtype for it too

        ' first make the actual copy
        game.Data.AddSFType(False)
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone

        'add an itemtype for the new SF type
        Dim itemtype As Integer = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            itemtype = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(itemtype).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = regnr
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            itemtype = game.Data.ItemTypeCounter
        End If
        'immediately process any effects that can alter the event
        If game.Data.SFTypeObj(sftypenr).ModelInitialEvent > -1 Then game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelInitialEvent, 0, 0, 0, 0, game.Data.SFTypeCounter, 0, 0, itemtype, False)

        'then immediately give the new model any extra prerequisite tech
        For i4 As Integer = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i4) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i4) > 0 Then
                ' Research is checked against regnr, not the current turn's regime, because models
                ' are built for every regime in turn.
                If game.Data.RegimeObj(regnr).ResField(i4) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i4), 0, 0, 0, 0, game.Data.SFTypeCounter, 0, 0, itemtype, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i4) = 1
                End If
            End If
        Next

        'then adjust the array to the new version
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = regnr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False

        'then finally some stuff we do not want to be copied
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        'lastly, assign all SF of this class this Model name
        For i1 As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i1).PreDef = -1 And game.Data.UnitObj(i1).Regime = regnr Then
                For i2 As Integer = 0 To game.Data.UnitObj(i1).SFCount
                    Dim tsfnr As Integer = game.Data.UnitObj(i1).SFList(i2)
                    Dim tsftype As Integer = game.Data.SFObj(tsfnr).Type
                    If tsftype = sftypenr Then
                        game.Data.SFObj(tsfnr).Type = game.Data.SFTypeCounter
                    End If
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Appends the next version of model sftypenr, keeping its name, ModelID and mark. It sets how
    ''' the old version upgrades to it, renames all versions of the same mark, and charges
    ''' TempImproveCost.
    ''' </summary>
    Public Sub MakeSFTypeModelImprovement(ByVal sftypenr As Integer)
        'this function is called, instead of Resolve result, when a base type is to be improved
        'in this case we generate a successor model of the same type, with an increased model version (but same model ID)

        'first preserve the name of the new basemodel for later generated models
        Dim basemodelname As String = game.Data.SFTypeObj(sftypenr).ModelName

        ' then make the actual copy
        game.Data.AddSFType(False)
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        'add an itemtype for the new SF type
        Dim itemtype As Integer = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            itemtype = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(itemtype).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            ' The new item type records the previous model's item type in Blocks.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            itemtype = game.Data.ItemTypeCounter
        End If

        'then immediately check whether we need to give the new year model an extra tech
        Dim totalcost As Integer = 0
        ' totalcost adds up UpgradeCost over the research improvements newly applied to this
        ' version, and any single -1 keeps it at -1. For example, costs 20 and 30 give 50, but 20
        ' and -1 give -1.
        For i4 As Integer = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i4) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i4) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(i4) = True Then
                    If game.Data.ResearchObj(i4).UpgradeCost = -1 Then
                        totalcost = -1
                    ElseIf totalcost > -1 Then
                        totalcost += game.Data.ResearchObj(i4).UpgradeCost
                    End If
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i4), 0, 0, 0, 0, game.Data.SFTypeCounter, 0, 0, itemtype, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i4) = 1
                End If
            End If
        Next

        'cost
        If totalcost > -1 Then
            game.Data.SFTypeObj(sftypenr).UpgradeToo = game.Data.SFTypeCounter
            game.Data.SFTypeObj(sftypenr).UpgradeCost = totalcost * game.Data.SFTypeObj(sftypenr).ModelSFTypeUpgrade
        Else
            'upgrade is not possible, hence we set upgradetoo to -1 and cost to 0
            game.Data.SFTypeObj(sftypenr).UpgradeToo = -1
            game.Data.SFTypeObj(sftypenr).UpgradeCost = 0
        End If

        'then adjust the array to the new version
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = basemodelname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = basemodelname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' The version number rises while ModelID stays shared, which is what groups all versions
        ' for the renaming below.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = game.Data.SFTypeObj(sftypenr).ModelVersion + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID

        If itemtype > -1 Then
            game.Data.ItemTypeObj(itemtype).Name = basemodelname
        End If

        'search highest mark# for this ID
        Dim higestmark As Integer = 1
        For i2 As Integer = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i2).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(i2).ModelMark > higestmark Then higestmark = game.Data.SFTypeObj(i2).ModelMark
            End If
        Next

        'adjust names for all SFtypes with same marknr
        Dim strmark As String
        ' Every type with the same ModelID and mark is renamed, including the source and the new
        ' one, and its item type follows. If any mark above 1 exists, the suffix is the Roman
        ' numeral of the mark plus a lowercase version letter; otherwise it is the uppercase
        ' version letter alone.
        For i2 As Integer = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i2).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID AndAlso game.Data.SFTypeObj(i2).ModelMark = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark Then
                If higestmark > 1 Then
                    strmark = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(i2).ModelMark)
                    strmark += LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i2).ModelVersion))
                Else
                    strmark = ""
                    strmark += UCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i2).ModelVersion))
                End If
                game.Data.SFTypeObj(i2).Name = basemodelname & " " & strmark
                If game.Data.SFTypeObj(i2).ModelItemType > -1 Then
                    game.Data.ItemTypeObj(game.Data.SFTypeObj(i2).ModelItemType).Name = game.Data.SFTypeObj(i2).Name
                End If
            End If
        Next
        'then finally some stuff we do not want to be copied
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()

        ' This follows the same cost rule as a new model, but charges TempImproveCost.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.SFTypeObj(sftypenr).TempImproveCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) -= game.Data.SFTypeObj(sftypenr).TempImproveCost
        End If

    End Sub
End Class
