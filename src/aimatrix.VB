Public Class AIMatrix

    Public Value(,) As Integer = New Integer(0, 0) {}
    Public Width As Integer
    Public Height As Integer
    Public Left As Integer
    Public Top As Integer
    Public ai As DC2AIClass = Nothing

    Public Sub New()
        Me.Width = DrawMod.TGame.Data.MapObj(0).MapWidth
        Me.Height = DrawMod.TGame.Data.MapObj(0).MapHeight
        Me.Top = 0
        Me.Left = 0
        Me.Value = New Integer(Me.Width, Me.Height) {}
    End Sub

    Public Sub New(ByRef tai As DC2AIClass)

        Me.ai = tai
        Me.Width = tai.game.Data.MapObj(0).MapWidth
        Me.Height = tai.game.Data.MapObj(0).MapHeight
        Me.Top = 0
        Me.Left = 0
        Me.Value = New Integer(Me.Width, Me.Height) {}

    End Sub

    Public Sub New(ByRef tai As DC2AIClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal ttop As Integer, ByVal tleft As Integer)

        Me.ai = tai
        Me.Width = twidth
        Me.Height = theight
        Me.Left = tleft
        Me.Top = ttop
        Me.Value = New Integer(Me.Width, Me.Height) {}

    End Sub

    Public Function Clone() As AIMatrix
        Dim ai As New AIMatrix(Me.ai, Width, Height, Top, Left)

        For x = 0 To Width
            For y = 0 To Height
                ai.Value(x, y) = Value(x, y)
            Next
        Next

        Return ai
    End Function

    Public Sub RemoveValuesByMask(ByVal mask As AIMatrix, ByVal SetValXToZero As Integer, Optional ByVal ignoreAbove As Integer = -1)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height

                If mask.Value(x, y) = SetValXToZero AndAlso (ignoreAbove = -1 Or ignoreAbove > Me.Value(x, y)) Then Me.Value(x, y) = 0

            Next
        Next

    End Sub

    Public Sub AddValueByMask(ByVal mask As AIMatrix, ByVal SetValXToY As Integer, ByVal valueY As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height

                If mask.Value(x, y) = SetValXToY Then Me.Value(x, y) = valueY

            Next
        Next
    End Sub

    Public Sub RemoveValuesBySuperFrontRule()
        If ai.VAR_USE_SUPERFRONTS = False Then Exit Sub
        If ai.VAR_SUPERFRONT_HQLEVEL < 6 Then Exit Sub

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX, value2 As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim supafront As New SimpleList
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If ai.VAR_MATRIX_SUPERFRONT.Value(x, y) > 0 Then
                    SetValX = ai.VAR_MATRIX_SUPERFRONT.Value(x, y)
                    valueXfromY = supafront.FindNr(SetValX, -1, -1, -1, -1, -1)
                    If valueXfromY > -1 Then
                        supafront.Weight(valueXfromY) += 1
                    Else
                        supafront.Add(SetValX, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next
        Next

        Dim count1, count2 As Integer
        For i = 0 To supafront.Counter
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If ai.VAR_MATRIX_SUPERFRONT.Value(x, y) = supafront.Id(i) Then
                        SetValX = Me.Value(x, y)
                        If SetValX > 0 Then
                            count1 = 0
                            count2 = 0
                            For x2 = 0 To Me.Width
                                For y2 = 0 To Me.Height
                                    If Me.Value(x2, y2) = SetValX Then
                                        If ai.VAR_MATRIX_SUPERFRONT.Value(x2, y2) = supafront.Id(i) Then
                                            count1 += 1
                                        Else
                                            count2 += 1
                                        End If
                                    End If
                                Next
                            Next
                            If count2 >= count1 Then
                                For x2 = 0 To Me.Width
                                    For y2 = 0 To Me.Height
                                        If Me.Value(x2, y2) = SetValX Then
                                            If ai.VAR_MATRIX_SUPERFRONT.Value(x2, y2) = supafront.Id(i) Then
                                                Me.Value(x2, y2) = 0
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    End If
                Next
            Next
        Next
    End Sub
    Public Sub RemoveValuesByLandscapeAIBlock(ByVal SetToVal As Integer)
        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If ai.game.Data.LandscapeTypeObj(map.HexObj(x, y).LandscapeType).AIBlock > 0 Then
                    Me.Value(x, y) = SetToVal
                End If
            Next
        Next
    End Sub
    Public Sub RemoveValuesByDoubleMask(ByVal mask As AIMatrix, ByVal SetValXToZero As Integer, ByVal mask2 As AIMatrix, ByVal SetValXToZero2 As Integer)

        Dim x, y As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For x = 0 To Me.Width
            For y = 0 To Me.Height

                If mask.Value(x, y) = SetValXToZero AndAlso mask2.Value(x, y) = SetValXToZero2 Then Me.Value(x, y) = 0

            Next
        Next
    End Sub


    Public Function ReturnHighestValueInMatrix() As Integer
        Dim x, y As Integer
        Dim value As Integer = -99999
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > value Then
                    value = Me.Value(x, y)
                End If
            Next
        Next
        Return value
    End Function



    Public Sub RemoveValuesByNotMask(ByVal mask As AIMatrix, ByVal SetNotValXToZero As Integer)

        Dim x, y, dx, dy, mx, my, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        If map.MapLoop Then

            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    dx = Me.ai.GetRealX(x, Me.Left)
                    dy = y + Me.Top
                    mx = Me.ai.GetMatrixX(dx, mask.Left)
                    my = dy - mask.Top
                    If mask.Value(mx, my) <> SetNotValXToZero Then
                        Me.Value(x, y) = 0
                    End If

                Next
            Next

        Else
            dx = Me.Left - mask.Left
            dy = Me.Top - mask.Top

            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If mask.Value(x + dx, y + dy) <> SetNotValXToZero Then
                        Me.Value(x, y) = 0
                    End If
                Next
            Next

        End If
    End Sub

    Public Sub MultiplyAllValues(ByVal number As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                Me.Value(x, y) = Me.Value(x, y) * number
            Next
        Next

    End Sub
    Public Sub DiminishAllPositiveValues(ByVal number As Integer)
        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 Then
                    Me.Value(x, y) = Math.Max(0, Me.Value(x, y) - number)
                End If

            Next
        Next
    End Sub

    Public Sub SetAllValuesTo(ByVal number As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                Me.Value(x, y) = number
            Next
        Next

    End Sub

    Public Sub SetAllValuesToWithMask(ByVal number As Integer, ByRef mask As AIMatrix, ByVal ifMaskValue As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If mask.Value(x, y) = ifMaskValue Then
                    Me.Value(x, y) = number
                End If
            Next
        Next

    End Sub

    Public Sub SetAllValuesSubtractWith(ByVal number As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                Me.Value(x, y) -= number
            Next
        Next

    End Sub

    Public Sub SwitchValues(ByVal number1 As Integer, ByVal number2 As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) = number1 Then
                    Me.Value(x, y) = number2
                ElseIf Me.Value(x, y) = number2 Then
                    Me.Value(x, y) = number1
                End If
            Next
        Next

    End Sub

    Public Sub SetValueXToValueY(ByVal number1 As Integer, ByVal number2 As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) = number1 Then
                    Me.Value(x, y) = number2
                End If
            Next
        Next

    End Sub

    Public Sub SetAllValuesNotValueXTo(ByVal number As Integer, ByVal NotValueX As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) <> NotValueX Then
                    Me.Value(x, y) = number
                End If
            Next
        Next

    End Sub

    Public Sub RemoveUnconnectedHex(ByVal frontlines As AIMatrix)

        Dim xmax, ymax, i, scanr As Integer
        Dim maxnr As Integer = 0
        Dim x, y, x2, y2, dist As Integer
        Dim found, skip As Boolean
        Dim h, count1 As Integer
        Dim count() As Integer
        Dim countMatrix As AIMatrix
        Dim coord As Coordinate
        Dim matrix As AIMatrix

        xmax = frontlines.Width
        ymax = frontlines.Height

        For x = 0 To xmax
            For y = 0 To ymax
                If Me.Value(x, y) > 0 And frontlines.Value(x, y) > 0 Then
                    If Me.Value(x, y) > maxnr Then
                        maxnr = Me.Value(x, y)
                    End If
                End If
            Next
        Next

        countMatrix = New AIMatrix(Me.ai, xmax, ymax, 0, 0)
        count = New Integer(maxnr) {}

        For x = 0 To xmax
            For y = 0 To ymax
                If Me.Value(x, y) > 0 And frontlines.Value(x, y) > 0 AndAlso ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = False Then
                    matrix = New AIMatrix(Me.ai, xmax, ymax, 0, 0)
                    matrix.Value(x, y) = 1
                    found = True
                    i = 0
                    While found
                        found = False
                        i += 1
                        For x2 = 0 To xmax
                            For y2 = 0 To ymax
                                If matrix.Value(x2, y2) = i Then
                                    scanr = 1
                                    Do
                                        coord = Me.ai.game.HandyFunctionsObj.HexNeighbour(x2, y2, 0, scanr)
                                        If coord.onmap Then
                                            If matrix.Value(coord.x, coord.y) = 0 And ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(coord.x, coord.y).LandscapeType).IsSea = False Then
                                                If frontlines.Value(coord.x, coord.y) > 0 And Me.Value(coord.x, coord.y) = Me.Value(x, y) Then
                                                    matrix.Value(coord.x, coord.y) = i + 1
                                                    found = True
                                                End If
                                            End If
                                        End If
                                        scanr += 1
                                    Loop Until scanr > 6

                                End If
                            Next
                        Next
                    End While
                    count1 = 0
                    For x2 = 0 To xmax
                        For y2 = 0 To ymax
                            If matrix.Value(x2, y2) > 0 Then
                                count1 += 1
                            End If
                        Next
                    Next
                    countMatrix.Value(x, y) = count1
                    If count1 > count(Me.Value(x, y)) Then
                        count(Me.Value(x, y)) = count1
                    End If
                End If
            Next
        Next

        For x = 0 To xmax
            For y = 0 To ymax
                If Me.Value(x, y) > 0 And frontlines.Value(x, y) > 0 Then
                    If countMatrix.Value(x, y) < count(Me.Value(x, y)) Then
                        Me.Value(x, y) = 0
                    End If
                End If
            Next
        Next


    End Sub

    Public Sub CopyValuesFrom(ByVal mat As AIMatrix)

        Dim dx, dy, dxt, dyt, x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        If map.MapLoop Then
            Dim dx0, dy0, dxt0, dy0t As Integer
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    dx0 = Me.ai.GetRealX(x, Me.Left)
                    dy0 = y + Me.Top
                    dxt0 = Me.ai.GetMatrixX(dx0, mat.Left)
                    dy0t = dy0 - mat.Top
                    Me.Value(x, y) = mat.Value(dxt0, dy0t)
                Next
            Next
        Else
            dx = Me.Left - mat.Left
            dy = Me.Top - mat.Top
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    Me.Value(x, y) = mat.Value(x + dx, y + dy)
                Next
            Next
        End If
    End Sub

    Public Sub SetAllValuesHigherThenXTo(ByVal higherthen As Integer, ByVal number As Integer)

        Dim x, y, SetValX, SetValY, valueXfromY, valueYfromX As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > higherthen Then
                    Me.Value(x, y) = number
                End If
            Next
        Next

    End Sub

    Public Sub RemoveValueByPercentage(ByVal mult As AIMatrix, Optional ByVal maxPercentRemove As Integer = 100)
        Dim x, y As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                Me.Value(x, y) = Me.Value(x, y) - CInt(Me.Value(x, y) * Math.Min(maxPercentRemove, mult.Value(x, y)) / 100)
            Next
        Next
    End Sub

    Public Sub AddValueByPercentage(ByVal mult As AIMatrix, ByVal mult2 As AIMatrix, Optional ByVal divideBy As Integer = 10)
        Dim x, y As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                Me.Value(x, y) = Me.Value(x, y) + CInt(Me.Value(x, y) * (mult.Value(x, y) + mult2.Value(x, y)) / 100)
            Next
        Next
    End Sub

    Public Sub AddValue(ByVal addvalue As AIMatrix, ByVal multiply As Integer)
        Dim x, y As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                Me.Value(x, y) = Me.Value(x, y) + addvalue.Value(x, y) * multiply
            Next
        Next
    End Sub

    Public Sub AddValue(ByVal addvalue As Integer)
        Dim x, y As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                Me.Value(x, y) = Me.Value(x, y) + addvalue
            Next
        Next
    End Sub

    Public Sub CopyToAreaSlot(ByRef data As DataClass, ByVal slot As Integer)

        Dim x, y As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                data.MapObj(0).HexObj(x, y).AreaCode(slot) = Me.Value(x, y)
            Next
        Next

    End Sub

    Public Sub Percentify()

        Dim x, y As Integer
        Dim max As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > max Then max = Me.Value(x, y)
            Next
        Next
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 Then
                    Me.Value(x, y) = CInt(100 * Me.Value(x, y) / max)
                Else
                    Me.Value(x, y) = 0
                End If
            Next
        Next


    End Sub

    Public Sub RemoveSmallestEnclaves()

        Dim hex As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim scores As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim x, y, i, j As Integer
        Dim max2 As Integer = 0
        Dim found As Boolean
        Dim owner As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim is2 As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Regime = -1 Then
                    owner.Value(x, y) = 0
                ElseIf ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Regime = ai.GetGameDataTurn() Then
                    owner.Value(x, y) = 1
                Else
                    owner.Value(x, y) = 2
                End If
                If Me.Value(x, y) > max2 Then max2 = Me.Value(x, y)
            Next
        Next
        Dim highesthex() As Integer = New Integer(max2) {}
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If owner.Value(x, y) = 1 And Me.Value(x, y) > 0 And Me.Value(x, y) < 1000000 And hex.Value(x, y) = 0 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock = 0 Then
                    hex.Value(x, y) = 1
                    i = Me.Value(x, y)
                    is2 = 10
                    If found = False Then
                        found = True
                        is2 += 1
                    End If
                    Dim matrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
                    matrix.SetAllValuesTo(9999)
                    matrix.Value(x, y) = 0
                    matrix.ExpandAsSimplifiedSupplyRouteMatrixByID(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, i, Me)
                    For x2 = 0 To Me.Width
                        For y2 = 0 To Me.Height

                            If matrix.Value(x2, y2) < 9999 Then
                                If hex.Value(x2, y2) = 0 Then
                                    If Me.Value(x2, y2) = i Then
                                        hex.Value(x2, y2) = 1
                                        is2 += 10
                                    End If
                                End If
                            End If

                        Next
                    Next
                    If is2 > highesthex(i) Then
                        highesthex(i) = is2
                    End If
                    For x2 = 0 To Me.Width
                        For y2 = 0 To Me.Height
                            If matrix.Value(x2, y2) < 9999 Then
                                If Me.Value(x2, y2) = i Then
                                    If scores.Value(x2, y2) < is2 Then
                                        scores.Value(x2, y2) = is2
                                    End If
                                End If
                            End If
                        Next
                    Next

                    matrix = Nothing

                End If
            Next
        Next
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 And Me.Value(x, y) < 1000000 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock = 0 Then
                    i = Me.Value(x, y)
                    If highesthex(i) > scores.Value(x, y) Then
                        Me.Value(x, y) = 0
                    End If
                End If
            Next
        Next



    End Sub

    Public Sub RemoveSmallestRegularFronts()

        Dim scanr, x, y, x2, y2, nr, i, counter, count As Integer
        Dim found As Boolean
        Dim coord As Coordinate
        Dim hexlist As New SimpleList()
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 And Me.Value(x, y) < 1000000 AndAlso hexlist.FindNr(Me.Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                    counter = 0
                    For x2 = 0 To Me.Width
                        For y2 = 0 To Me.Height
                            If Me.Value(x2, y2) = Me.Value(x, y) Then
                                counter += 1
                                If Me.ai.game.Data.Product >= 6 AndAlso Me.ai.game.Data.MapObj(0).HexObj(x2, y2).VP > 0 Then
                                    Dim vp As Integer = Me.ai.game.Data.MapObj(0).HexObj(x2, y2).VP
                                    vp += Me.ai.game.Data.RegimeObj(Me.ai.game.Data.Turn).AIVP(0).Value(x2, y2)
                                    counter += CInt(Math.Sqrt(vp))
                                End If
                            End If
                        Next
                    Next
                    hexlist.Add(Me.Value(x, y), counter, 0, 0, 0, 0, 0, True, False)
                End If
            Next
        Next

        Dim myaccept As Integer = Me.ai.VAR_FRONTLINE_MAX_LENGTH * Me.ai.VAR_FRONTLINE_DEPTH / 2
        For i = 0 To hexlist.Counter
            If hexlist.Weight(i) < myaccept Then
                count = 0
                For x = 0 To Me.Width
                    For y = 0 To Me.Height
                        If Me.Value(x, y) = hexlist.Id(i) Then
                            scanr = 1
                            Do
                                coord = Me.ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, scanr)
                                If coord.onmap Then
                                    nr = Me.Value(coord.x, coord.y)
                                    If nr > 0 Then
                                        Dim value As Integer = hexlist.FindNr(nr, -1, -1, -1, -1, -1)
                                        If value > -1 And hexlist.Id(i) <> nr AndAlso hexlist.Weight(value) >= myaccept And nr < 100000 Then
                                            count += 1
                                        End If
                                    End If
                                End If
                                scanr += 1
                            Loop Until scanr > 6

                        End If
                    Next
                Next

                If count >= 1 Then
                    For x = 0 To Me.Width
                        For y = 0 To Me.Height
                            If Me.Value(x, y) = hexlist.Id(i) Then
                                Me.Value(x, y) = 0
                            End If
                        Next
                    Next
                End If

            End If
        Next

    End Sub

    Public Function RemoveSmallestRegularFrontsAroundEncircledEnemy(ByRef tOwner As AIMatrix, ByRef tEnemySupply As AIMatrix) As Boolean

        Dim x, y, x2, y2, count, scanr, value As Integer
        Dim found As Integer
        Dim start As Coordinate
        Dim value2 As Integer
        Dim hexlist As New SimpleList()
        Dim mirror As New AIMatrix(Me.ai)
        Dim codenr As Integer = 0
        Dim targethexlist As SimpleList
        Dim accept(,) As Boolean

        Dim start3 As Coordinate
        Dim matrix As New AIMatrix(Me.ai)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                matrix.Value(x, y) = 0
                If tEnemySupply.Value(x, y) >= 999 And tOwner.Value(x, y) = 2 Then
                    matrix.Value(x, y) = 1
                End If
            Next
        Next

        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If tOwner.Value(x, y) = 2 AndAlso tEnemySupply.Value(x, y) >= 999 And mirror.Value(x, y) = 0 Then
                    codenr += 1
                    mirror.Value(x, y) = codenr
                    mirror.ExpandSpecificValueForSameRegimeWithinMask(codenr, 12, matrix)
                End If
            Next
        Next

        Dim enemyhexnr, nr, nr2 As Integer
        Dim tvalues As SimpleList
        Dim idList As New SimpleList
        Dim friendhexinsideIDZone, enemyhexoutsideIDZone As Integer
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 And Me.Value(x, y) < 1000000 AndAlso hexlist.FindNr(Me.Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                    enemyhexnr = Me.Value(x, y)
                    friendhexinsideIDZone = 0
                    tvalues = New SimpleList()
                    enemyhexoutsideIDZone = 0
                    For x2 = 0 To Me.Width
                        For y2 = 0 To Me.Height
                            If Me.Value(x2, y2) = Me.Value(x, y) Then
                                scanr = 1
                                Do
                                    start = Me.ai.game.HandyFunctionsObj.HexNeighbour(x2, y2, 0, scanr)
                                    If start.onmap Then
                                        If tOwner.Value(start.x, start.y) = 2 Then
                                            If mirror.Value(start.x, start.y) > 0 Then
                                                friendhexinsideIDZone += 1
                                                tvalues.AddWeight(mirror.Value(start.x, start.y), 1, 0, 0, 0, 0, 0, True, False, False)

                                            Else
                                                enemyhexoutsideIDZone += 1
                                            End If
                                        End If
                                    End If
                                    scanr += 1
                                Loop Until scanr > 6

                            End If
                        Next
                    Next
                    If friendhexinsideIDZone > 0 And enemyhexoutsideIDZone = 0 Then

                    ElseIf friendhexinsideIDZone > 0 And enemyhexoutsideIDZone > 0 Then
                        hexlist.AddWeight(enemyhexnr, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If

                    For i = 0 To tvalues.Counter
                        If idList.FindNr(tvalues.Id(i), enemyhexnr, -1, -1, -1, -1) = -1 Then
                            idList.AddWeight(tvalues.Id(i), 1, enemyhexnr, 0, 0, 0, 0, False, False, False)
                        End If
                    Next
                End If
            Next
        Next

        'first cycle
        For i = 0 To hexlist.Counter
            nr = hexlist.Id(i)
            For i2 = 0 To idList.Counter

                nr2 = idList.Data1(i2)
                If nr = nr2 Then

                    targethexlist = New SimpleList()
                    For i3 = 0 To idList.Counter
                        If idList.Data1(i3) <> nr Then
                            value = idList.Data1(i3)
                            If hexlist.FindNr(value, -1, -1, -1, -1, -1) = -1 Then
                                targethexlist.AddWeight(value, 1, 0, 0, 0, 0, 0, True, False, False)

                            End If
                        End If
                    Next
                    If targethexlist.Counter > -1 Then
                        y = 0
                        Do

                            accept = New Boolean(Me.Width, Me.Height) {}
                            For x2 = 0 To Me.Width
                                For y2 = 0 To Me.Height
                                    accept(x2, y2) = False
                                Next
                            Next
                            count = 0
                            For x2 = 0 To Me.Width
                                For y2 = 0 To Me.Height
                                    If nr = Me.Value(x2, y2) Then
                                        found = 0
                                        scanr = 1
                                        Do
                                            start3 = Me.ai.game.HandyFunctionsObj.HexNeighbour(x2, y2, 0, scanr)
                                            If start3.onmap AndAlso tOwner.Value(start3.x, start3.y) = 2 AndAlso mirror.Value(start3.x, start3.y) > 0 Then
                                                found = 1
                                            End If
                                            scanr += 1
                                        Loop Until scanr > 6

                                        If found = 1 Then
                                            scanr = 1
                                            Do
                                                start3 = Me.ai.game.HandyFunctionsObj.HexNeighbour(x2, y2, 0, scanr)
                                                If start3.onmap AndAlso tOwner.Value(start3.x, start3.y) = 1 AndAlso Me.Value(start3.x, start3.y) > 0 And Me.Value(start3.x, start3.y) <> nr AndAlso hexlist.FindNr(Me.Value(start3.x, start3.y), -1, -1, -1, -1, -1) = -1 AndAlso idList.FindData(Me.Value(start3.x, start3.y), 1) > -1 And accept(start3.x, start3.y) = False Then
                                                    accept(x2, y2) = True
                                                    Me.Value(x2, y2) = Me.Value(start3.x, start3.y)
                                                    count = 1
                                                    RemoveSmallestRegularFrontsAroundEncircledEnemy = True
                                                End If
                                                scanr += 1
                                            Loop Until scanr > 6
                                        End If
                                    End If
                                Next
                            Next
                            If count = 0 Then y = 99

                            y += 1
                        Loop Until y > 20
                    End If
                    Exit For

                End If
            Next
        Next

        Dim hexlist3 As New SimpleList()
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 And Me.Value(x, y) < 1000000 AndAlso hexlist3.FindNr(Me.Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                    count = 0
                    Dim total As Integer = 0
                    Dim total2 As Integer = 0
                    For x2 = 0 To Me.Width
                        For y2 = 0 To Me.Height
                            If Me.Value(x2, y2) = Me.Value(x, y) Then
                                Dim tcount As Integer = 0
                                scanr = 1
                                Do
                                    start = Me.ai.game.HandyFunctionsObj.HexNeighbour(x2, y2, 0, scanr)
                                    If start.onmap Then
                                        If tOwner.Value(start.x, start.y) = 2 Then
                                            total += 1
                                            If tEnemySupply.Value(start.x, start.y) >= 999 Then
                                                total2 += 1
                                            End If

                                        End If

                                    End If
                                    scanr += 1
                                Loop Until scanr > 6
                                tcount += 1
                                If Me.ai.game.Data.Product >= 6 AndAlso Me.ai.game.Data.MapObj(0).HexObj(x2, y2).VP > 0 Then
                                    Dim vp As Integer = Me.ai.game.Data.MapObj(0).HexObj(x2, y2).VP
                                    vp += Me.ai.game.Data.RegimeObj(Me.ai.game.Data.Turn).AIVP(0).Value(x2, y2)
                                    tcount += CInt(Math.Sqrt(vp))
                                End If
                                count += tcount
                            End If
                        Next
                    Next
                    If total > 0 And total2 > 0 Then
                        count = CInt(count * 0.1 + CInt(count * 0.9 * (total - total2) / total))
                    End If

                    If total2 > total * 0.75 Then
                    Else
                        count = count * 3
                    End If

                    hexlist3.Add(Me.Value(x, y), count, 0, 0, 0, 0, 0, True, False)
                End If
            Next
        Next
        Dim myaccept2 As Integer = Me.ai.VAR_FRONTLINE_MAX_LENGTH * Me.ai.VAR_FRONTLINE_DEPTH / 2
        For i = 0 To hexlist3.Counter
            If hexlist3.Weight(i) < myaccept2 Then
                count = 0
                For x = 0 To Me.Width
                    For y = 0 To Me.Height
                        If Me.Value(x, y) = hexlist3.Id(i) Then
                            scanr = 1
                            Do
                                start = Me.ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, scanr)
                                If start.onmap Then
                                    value2 = Me.Value(start.x, start.y)
                                    If value2 > 0 Then
                                        value = hexlist3.FindNr(value2, -1, -1, -1, -1, -1)
                                        If value > -1 And hexlist3.Id(i) <> value2 AndAlso (hexlist3.Weight(value) >= hexlist3.Weight(i) And hexlist3.Weight(value) < myaccept2 And value2 < 100000) Then
                                            count += 1
                                        End If
                                    End If
                                End If
                                scanr += 1
                            Loop Until scanr > 6

                        End If
                    Next
                Next

                If count >= 1 Then
                    RemoveSmallestRegularFrontsAroundEncircledEnemy = True
                    For x = 0 To Me.Width
                        For y = 0 To Me.Height
                            If Me.Value(x, y) = hexlist3.Id(i) Then
                                Me.Value(x, y) = 0
                            End If
                        Next
                    Next
                End If
            End If
        Next

        y = 0
        Do


            accept = New Boolean(Me.Width, Me.Height) {}
            For x2 = 0 To Me.Width
                For y2 = 0 To Me.Height
                    accept(x2, y2) = False
                Next
            Next
            count = 0
            For x2 = 0 To Me.Width
                For y2 = 0 To Me.Height
                    If mirror.Value(x2, y2) > 0 Then
                        found = 0
                        scanr = 1
                        Do
                            start = Me.ai.game.HandyFunctionsObj.HexNeighbour(x2, y2, 0, scanr)
                            If start.onmap AndAlso tOwner.Value(start.x, start.y) = 1 AndAlso Me.Value(start.x, start.y) < 1 Then
                                found = 1
                                Exit Do
                            End If
                            scanr += 1
                        Loop Until scanr > 6

                        If found = 1 Then
                            scanr = 1
                            Do
                                start3 = Me.ai.game.HandyFunctionsObj.HexNeighbour(start.x, start.y, 0, scanr)
                                If start3.onmap AndAlso tOwner.Value(start3.x, start3.y) = 1 AndAlso Me.Value(start3.x, start3.y) > 0 And Me.Value(start.x, start.y) = 0 AndAlso hexlist.FindNr(Me.Value(start3.x, start3.y), -1, -1, -1, -1, -1) = -1 AndAlso idList.FindData(Me.Value(start3.x, start3.y), 1) > -1 And accept(start3.x, start3.y) = False Then
                                    accept(start.x, start.y) = True
                                    Me.Value(start.x, start.y) = Me.Value(start3.x, start3.y)
                                    count = 1
                                    RemoveSmallestRegularFrontsAroundEncircledEnemy = True
                                    Exit Do
                                End If
                                scanr += 1
                            Loop Until scanr > 6
                        End If
                    End If
                Next
            Next
            If count = 0 Then y = 99

            y += 1
        Loop Until y > 20

    End Function

    Public Sub RemoveExposedNonNeccFronts()

        Dim start As Coordinate
        Dim scanr, x, y, x2, y2, nr, i, counter, count As Integer
        Dim value As Integer
        Dim found As Boolean
        Dim hexlist As New SimpleList()
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 And Me.Value(x, y) < 1000000 AndAlso hexlist.FindNr(Me.Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                    counter = 0
                    For x2 = 0 To Me.Width
                        For y2 = 0 To Me.Height
                            If Me.Value(x2, y2) = Me.Value(x, y) Then
                                counter += 1
                            End If
                        Next
                    Next
                    hexlist.Add(Me.Value(x, y), counter, 0, 0, 0, 0, 0, True, False)
                End If
            Next
        Next

        Dim count2, closeRetreat, avgTurns, seaHex As Integer
        Dim retreatValSort As New SimpleList
        Dim targethex As Integer
        Dim myaccept As Integer = Me.ai.VAR_FRONTLINE_MAX_LENGTH
        For i = 0 To hexlist.Counter

            count = 0
            seaHex = 0
            count2 = 0
            avgTurns = 0
            closeRetreat = 9999
            retreatValSort = New SimpleList
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If Me.Value(x, y) = hexlist.Id(i) Then
                        count2 += 1
                        avgTurns += Me.ai.VAR_MATRIX_RETREAT.Value(x, y)
                        If Me.ai.VAR_MATRIX_RETREAT.Value(x, y) < closeRetreat Then
                            closeRetreat = Me.ai.VAR_MATRIX_RETREAT.Value(x, y)
                        End If
                        scanr = 1
                        Do
                            start = Me.ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, scanr)
                            If start.onmap Then
                                nr = Me.Value(start.x, start.y)
                                If nr > 0 Then
                                    count += 1
                                    If retreatValSort.FindNr(nr, -1, -1, -1, -1, -1) > -1 Then
                                        retreatValSort.Weight(retreatValSort.FindNr(nr, -1, -1, -1, -1, -1)) += 1
                                    Else
                                        retreatValSort.Add(nr, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                ElseIf nr <= 0 AndAlso ai.game.Data.MapObj(0).HexObj(start.x, start.y).Regime = Me.ai.game.Data.Turn Then
                                    seaHex += 1
                                End If
                            End If
                            scanr += 1
                        Loop Until scanr > 6
                    End If
                Next
            Next
            If count2 > 0 Then
                avgTurns = avgTurns / count2
            Else
                avgTurns = 100
            End If

            If (hexlist.Weight(i) < myaccept Or avgTurns >= 200) AndAlso count >= 1 And seaHex <= 0 AndAlso closeRetreat > 50 Then
                targethex = 0
                If retreatValSort.Counter > -1 Then
                    retreatValSort.ReverseSort()
                    targethex = retreatValSort.Id(0)
                End If
                For x = 0 To Me.Width
                    For y = 0 To Me.Height
                        If Me.Value(x, y) = hexlist.Id(i) Then

                            Me.Value(x, y) = targethex

                        End If
                    Next
                Next

            End If
        Next

    End Sub

    Public Function AverageValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal OnlyOwnerX As Integer = -1) As AIMatrix

        Dim value2 As Integer = -9999
        Dim x, y, x1, y1, cnt, value, count As Integer
        Dim regime As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim mat As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 Or OnlyHigher0Hexes = False Then
                    If OnlyOwnerX = -1 Or OnlyOwnerX = owner.Value(x, y) Then

                        value = 0
                        count = 0
                        For x1 = x - range To x + range
                            For y1 = y - range To y + range
                                If x1 <= Me.Width And x1 >= 0 AndAlso y1 <= Me.Height And y1 > 0 AndAlso owner.Value(x, y) = owner.Value(x1, y1) AndAlso (Me.Value(x1, y1) > 0 Or OnlyHigher0Hexes = False) Then
                                    count += 1
                                    value += Me.Value(x1, y1)
                                    If Me.Value(x1, y1) > value2 Then value2 = Me.Value(x1, y1)
                                End If
                            Next
                        Next
                        If count > 0 Then
                            value = CInt((value + count * 0.25) / count)
                            If value > value2 Then value = value2
                            mat.Value(x, y) = value
                        Else
                            mat.Value(x, y) = Me.Value(x, y)
                        End If
                    Else
                        mat.Value(x, y) = Me.Value(x, y)
                    End If
                End If
            Next
        Next
        Return mat
    End Function

    Public Function AverageAndDivideValuesForSameRegime_NotForVP(ByVal range As Integer, ByVal vp As AIMatrix, ByVal owner As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal OnlyOwnerX As Integer = -1, Optional ByVal dividy As Integer = 1) As AIMatrix

        Dim value2 As Integer = -9999
        Dim x, y, x1, y1, cnt, value, count As Integer
        Dim regime As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim mat As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 Or OnlyHigher0Hexes = False Then
                    If OnlyOwnerX = -1 Or OnlyOwnerX = owner.Value(x, y) Then
                        If vp.Value(x, y) < 1 Then

                            value = 0
                            count = 0
                            For x1 = x - range To x + range
                                For y1 = y - range To y + range
                                    If x1 <= Me.Width And x1 >= 0 AndAlso y1 <= Me.Height And y1 > 0 AndAlso owner.Value(x, y) = owner.Value(x1, y1) AndAlso (Me.Value(x1, y1) > 0 Or OnlyHigher0Hexes = False) Then
                                        count += 1
                                        value += Me.Value(x1, y1)
                                        If Me.Value(x1, y1) > value2 Then value2 = Me.Value(x1, y1)
                                    End If
                                Next
                            Next
                            If count > 0 Then
                                value = CInt(value / dividy)
                                If value > value2 Then value = value2

                                If value < Me.Value(x, y) Then value = Me.Value(x, y)
                                mat.Value(x, y) = value
                            Else
                                mat.Value(x, y) = Me.Value(x, y)
                            End If
                        Else
                            mat.Value(x, y) = Me.Value(x, y)
                        End If
                    Else
                        mat.Value(x, y) = Me.Value(x, y)
                    End If
                Else
                    mat.Value(x, y) = Me.Value(x, y)
                End If
            Next
        Next
        Return mat
    End Function

    Public Function AverageAndDivideValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal OnlyOwnerX As Integer = -1, Optional ByVal dividy As Integer = 1, Optional ByVal notAboveVP As Integer = -1, Optional ByVal ifRoadMultiply As Integer = -1) As AIMatrix

        Dim vallist As Integer
        Dim value2 As Integer = -9999
        Dim x, y, x1, y1, cnt, value, count As Integer
        Dim regime As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim mat As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        vallist = 3
        If ai.VAR_ZONES_TYPE = 1 Then vallist = 4


        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 Or OnlyHigher0Hexes = False Then
                    If OnlyOwnerX = -1 Or OnlyOwnerX = owner.Value(x, y) Then
                        value = 0
                        count = 0
                        If range = 1 Then
                            For cnt = 0 To 5
                                Dim start As Coordinate = ai.TempHexNeighbour(x, y, cnt)

                                If start.onmap AndAlso start.x >= 0 And start.x <= Me.Width AndAlso start.y >= 0 And start.y <= Me.Height AndAlso owner.Value(x, y) = owner.Value(start.x, start.y) AndAlso (Me.Value(start.x, start.y) > 0 Or OnlyHigher0Hexes = False) Then
                                    count += 1
                                    If ifRoadMultiply < 2 Then
                                        value += Me.Value(start.x, start.y)
                                    Else
                                        If ai.game.Data.MapObj(0).HexObj(x + Me.Left, y + Me.Top).RoadType(cnt) > -1 Then
                                            value += Me.Value(start.x, start.y) * ifRoadMultiply
                                        Else
                                            value += Me.Value(start.x, start.y)
                                        End If

                                    End If

                                    If Me.Value(start.x, start.y) > value2 Then value2 = Me.Value(start.x, start.y)
                                End If

                            Next
                        Else
                            For x1 = x - range To x + range
                                For y1 = y - range To y + range
                                    If x1 <= Me.Width And x1 >= 0 AndAlso y1 <= Me.Height And y1 > 0 AndAlso owner.Value(x, y) = owner.Value(x1, y1) AndAlso (Me.Value(x1, y1) > 0 Or OnlyHigher0Hexes = False) Then
                                        count += 1
                                        value += Me.Value(x1, y1)
                                        If Me.Value(x1, y1) > value2 Then value2 = Me.Value(x1, y1)
                                    End If
                                Next
                            Next
                        End If
                        If count > 0 Then
                            value = CInt(value / dividy)
                            If value > value2 Then value = value2

                            If value < Me.Value(x, y) Then value = Me.Value(x, y)
                            mat.Value(x, y) = value
                        Else
                            mat.Value(x, y) = Me.Value(x, y)
                        End If
                    Else
                        mat.Value(x, y) = Me.Value(x, y)
                    End If
                Else
                    mat.Value(x, y) = Me.Value(x, y)
                End If
            Next
        Next
        Return mat
    End Function

    Public Function AverageValuesForAnyRegime(ByVal range As Integer, Optional ByVal OnlyHigher0Hexes As Boolean = False) As AIMatrix

        Dim value2 As Integer = -9999
        Dim x, y, x1, y1, cnt, value, count As Integer
        Dim regime As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim mat As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim x2, y2, vhex As Integer

        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) > 0 Or OnlyHigher0Hexes = False AndAlso Me.Value(x, y) > -1 Then

                    value = 0
                    count = 0
                    For x1 = x - range To x + range
                        For y1 = y - range To y + range
                            x2 = x1
                            y2 = y1
                            If map.MapLoop Then
                                If x2 < 0 Then x2 = map.MapWidth + 1 + x2
                                If x2 > map.MapWidth Then x2 -= map.MapWidth + 1
                            End If
                            If x2 <= Me.Width And x2 >= 0 AndAlso y2 <= Me.Height And y2 >= 0 Then

                                vhex = Me.ai.game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, range)
                                If vhex <= range Then
                                    If Me.Value(x2, y2) > 0 Or OnlyHigher0Hexes = False AndAlso Me.Value(x2, y2) > -1 Then
                                        count += 1
                                        value += Me.Value(x2, y2)
                                        If Me.Value(x2, y2) > value2 Then value2 = Me.Value(x2, y2)
                                    End If
                                End If
                            End If
                        Next
                    Next
                    value = CInt((value + count * 0.25) / count)
                    If value > value2 Then value = value2
                    mat.Value(x, y) = value


                End If
            Next
        Next
        Return mat
    End Function

    Public Function AverageValuesWithWindDirection(ByVal tsteps As Integer, ByRef windDirection As AIMatrix, ByRef tgame As GameClass, ByVal allowLowering As Boolean, Optional ByVal onlycorrectdir As Boolean = False) As AIMatrix

        Dim count, value As Integer
        Dim value2 As Integer = -9999
        Dim x, y, x2, y2, i As Integer
        Dim regime, i2 As Integer
        Dim map As MapClass = tgame.Data.MapObj(0)
        Dim mat As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim test As Boolean = False
        Dim dummy As Boolean = False
        Dim coord As Coordinate
        Dim vvalue, power As Integer
        Dim temp As AIMatrix
        For cnt = 1 To tsteps
            temp = Clone()
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If temp.Value(x, y) > 0 Or test = False Then
                        vvalue = temp.Value(x, y) * 30
                        count = 30
                        power = windDirection.Value(x, y)
                        For i2 = 1 To 6
                            coord = tgame.DC2AIObj.TempHexNeighbour(x, y, i2 - 1)
                            x2 = coord.x
                            y2 = coord.y
                            If coord.onmap AndAlso (temp.Value(x2, y2) > temp.Value(x, y) Or allowLowering) Then
                                Dim power2 As Integer = 8
                                If onlycorrectdir Then power2 = 0
                                If i2 + 3 = power OrElse i2 - 3 = power Then
                                    power2 = 20
                                ElseIf i2 + 3 = power - 1 OrElse i2 - 3 = power - 1 Then
                                ElseIf i2 + 3 = power + 1 OrElse i2 - 3 = power + 1 Then

                                Else
                                    power2 = 2
                                    If onlycorrectdir Then power2 = 0
                                End If
                                If power2 > 0 Then
                                    count += power2
                                    vvalue += temp.Value(x2, y2) * power2
                                End If

                            End If
                        Next
                        vvalue = CInt(vvalue / count)
                        If allowLowering Then
                            mat.Value(x, y) = vvalue
                        Else
                            If vvalue > mat.Value(x, y) Then mat.Value(x, y) = vvalue
                        End If

                    End If
                Next
            Next
        Next
        Return mat

    End Function
    Public Function AverageUniqueValuesForSameRegime(ByVal range As Integer) As AIMatrix

        Dim x, y, value, max, x1, y1, count, x2, y2 As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim mat As New AIMatrix(Me.ai)
        Dim regarray(,) As Integer
        Dim counter, counter2 As Integer
        Dim regarray2 As Integer()
        Dim maxRegension As Integer = 100
        Dim regimeid(99), regimeuse(99) As Integer
        Dim reg As Integer
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If Me.Value(x, y) > 0 Then
                    counter = -1

                    For x2 = x - range - 1 To x + range + 1
                        For y2 = y - range - 1 To y + range + 1
                            If x2 <= Me.Width And x2 >= 0 AndAlso y2 <= Me.Height And y2 > 0 Then
                                count = Me.ai.game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, range)
                                If count <= range Then
                                    If Me.Value(x2, y2) > 0 Then
                                        reg = -1
                                        For i = 0 To counter
                                            If regimeid(i) = Me.Value(x2, y2) Then reg = i
                                        Next
                                        If reg = -1 Then
                                            counter += 1
                                            regimeid(counter) = Me.Value(x2, y2)
                                            reg = counter
                                        End If
                                        regimeuse(reg) += 1
                                    End If
                                End If
                            End If
                        Next
                    Next

                    max = -1
                    value = 0
                    For i = 0 To counter
                        If regimeuse(i) > value Then
                            max = regimeid(i)
                            value = regimeuse(i)
                        End If
                    Next
                    If max > -1 Then
                        mat.Value(x, y) = max
                    End If
                End If

            Next
        Next
        Return mat
    End Function

    Public Sub ExpandValueForSameRegime(Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1)
        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim count, i, value, value2, i2 As Integer

        ReDim skipmatrix(Me.Width, Me.Height)

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            i += 1
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix(x, y) = count And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Me.Value(x, y)) Then
                        For i2 = 0 To 5

                            If ai.TempHexNeighbour(x, y, i2).onmap And ai.TempHexNeighbour(x, y, i2).x <= Me.Width And ai.TempHexNeighbour(x, y, i2).y <= Me.Height AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 AndAlso _
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = 0 _
                                AndAlso map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y).Regime _
                                Then
                                stap += 1
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = Me.Value(x, y)
                                skipmatrix(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = count + 1

                            End If
                        Next
                    End If
                Next
            Next
            If i = maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueForAnyRegimeWithinMask(ByRef mask As AIMatrix, Optional ByVal maxy As Integer = 9999)
        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim count, i, value, value2, i2 As Integer

        ReDim skipmatrix(Me.Width, Me.Height)

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            i += 1
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And mask.Value(x, y) > 0 And skipmatrix(x, y) = count Then
                        For i2 = 0 To 5

                            If ai.TempHexNeighbour(x, y, i2).onmap And ai.TempHexNeighbour(x, y, i2).x <= Me.Width And ai.TempHexNeighbour(x, y, i2).y <= Me.Height AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 AndAlso _
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = 0 _
                                AndAlso mask.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) > 0 _
                                AndAlso map.HexObj(x, y).Regime > -1 Then
                                stap += 1
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = Me.Value(x, y)
                                skipmatrix(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = count + 1

                            End If
                        Next
                    End If
                Next
            Next
            If i = maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub AddValueForAnyRegimeWithinMask(ByRef mask As AIMatrix, Optional ByVal maxy As Integer = 9999)
        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim count, i, value, value2, i2 As Integer

        ReDim skipmatrix(Me.Width, Me.Height)

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            i += 1
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And mask.Value(x, y) > 0 And skipmatrix(x, y) = count Then
                        For i2 = 0 To 5

                            If ai.TempHexNeighbour(x, y, i2).onmap And ai.TempHexNeighbour(x, y, i2).x <= Me.Width And ai.TempHexNeighbour(x, y, i2).y <= Me.Height AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 AndAlso _
                                (Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) > Me.Value(x, y) + 1) _
                                AndAlso mask.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) > 0 _
                                AndAlso map.HexObj(x, y).Regime > -1 Then
                                stap += 1
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = Me.Value(x, y) + 1
                                skipmatrix(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = count + 1

                            End If
                        Next
                    End If
                Next
            Next
            If i = maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueForSameRegimeWithinMask(ByRef mask As AIMatrix, Optional ByVal maxy As Integer = 9999)
        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim count, i, value, value2, i2 As Integer

        ReDim skipmatrix(Me.Width, Me.Height)

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            i += 1
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And mask.Value(x, y) > 0 And skipmatrix(x, y) = count Then
                        For i2 = 0 To 5

                            If ai.TempHexNeighbour(x, y, i2).onmap And ai.TempHexNeighbour(x, y, i2).x <= Me.Width And ai.TempHexNeighbour(x, y, i2).y <= Me.Height AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 AndAlso _
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = 0 _
                                AndAlso mask.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) > 0 _
                                AndAlso map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y).Regime _
                                Then
                                stap += 1
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = Me.Value(x, y)
                                skipmatrix(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = count + 1

                            End If
                        Next
                    End If
                Next
            Next
            If i = maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueForSameRegimeWithinDoubleMask(ByRef mask As AIMatrix, ByRef maskSameValueNeeded As AIMatrix, Optional ByVal maxy As Integer = 9999)
        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim count, i, value, value2, i2 As Integer

        ReDim skipmatrix(Me.Width, Me.Height)

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            i += 1
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And mask.Value(x, y) > 0 And skipmatrix(x, y) = count Then
                        For i2 = 0 To 5

                            If ai.TempHexNeighbour(x, y, i2).onmap And ai.TempHexNeighbour(x, y, i2).x <= Me.Width And ai.TempHexNeighbour(x, y, i2).y <= Me.Height AndAlso maskSameValueNeeded.Value(x, y) = maskSameValueNeeded.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 AndAlso _
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = 0 _
                                AndAlso mask.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) > 0 _
                                AndAlso map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y).Regime _
                                Then
                                stap += 1
                                Me.Value(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = Me.Value(x, y)
                                skipmatrix(ai.TempHexNeighbour(x, y, i2).x, ai.TempHexNeighbour(x, y, i2).y) = count + 1

                            End If
                        Next
                    End If
                Next
            Next
            If i = maxy Then
                stap = 0
            End If
        Loop Until stap = 0


    End Sub

    Public Sub ExpandValueForAnyRegime(Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer

        map = ai.game.Data.MapObj(0)
        count2 = -1
        Do
            stap = 0
            i += 1
            count2 += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix.Value(x, y) = count2 And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Me.Value(x, y)) Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap And ai.TempHexNeighbour(x, y, count).x <= Me.Width And ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count).x, Me.Left), ai.TempHexNeighbour(x, y, count).y + Me.Top).Regime <> -1 _
                                        AndAlso Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 Then
                                    stap += 1
                                    skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                    Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y)
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            If i >= maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueWithoutConditions(Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer

        map = ai.game.Data.MapObj(0)
        count2 = -1
        Do
            stap = 0
            i += 1
            count2 += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix.Value(x, y) = count2 And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Me.Value(x, y)) Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap And ai.TempHexNeighbour(x, y, count).x <= Me.Width And ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 Then
                                    stap += 1
                                    skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                    Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y) + 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            If i >= maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueWithoutConditionsDimishWithOne(Optional ByVal maxy As Integer = 9999)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer

        map = ai.game.Data.MapObj(0)
        count2 = -1
        Do
            stap = 0
            i += 1
            count2 += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 1 And skipmatrix.Value(x, y) = count2 Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap And ai.TempHexNeighbour(x, y, count).x <= Me.Width And ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 Then
                                    stap += 1
                                    skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                    Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y) - 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            If i >= maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub
    Public Sub ExpandValueWithoutConditionsDimishWithOneAndOverwriteSmaller(Optional ByVal maxy As Integer = 9999)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer

        map = ai.game.Data.MapObj(0)
        count2 = -1
        Do
            stap = 0
            i += 1
            count2 += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 1 And skipmatrix.Value(x, y) = count2 Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap And ai.TempHexNeighbour(x, y, count).x <= Me.Width And ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If Me.Value(x, y) - 1 > Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) Then
                                    stap += 1
                                    skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                    Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y) - 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            If i >= maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub


    Public Function CountHexes(ByVal minVal As Integer, ByVal maxVal As Integer) As Integer
        Dim x, y, cnt As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        cnt = 0
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) >= minVal And Me.Value(x, y) <= maxVal Then
                    cnt += 1
                End If

            Next
        Next
        Return cnt

    End Function

    Public Sub ExpandValueWithoutRegimesWithMaskAndMax(ByVal onlyNumberToCopy As Integer, ByRef mask As AIMatrix, ByVal maskValueNeeded As Integer, ByVal maxHexesToBeTaken As Integer)
        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer
        Dim hexesTaken As Integer

        map = ai.game.Data.MapObj(0)
        hexesTaken = 0
        count2 = 999
        Do
            stap = 0
            i += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If (Me.Value(x, y) = onlyNumberToCopy Or onlyNumberToCopy = -1 And Me.Value(x, y) > 0) AndAlso skipmatrix.Value(x, y) = value _
                        AndAlso mask.Value(x, y) = maskValueNeeded _
                    Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap AndAlso ai.TempHexNeighbour(x, y, count).x <= Me.Width AndAlso ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 _
                                    AndAlso mask.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = maskValueNeeded _
                                Then
                                    If maxHexesToBeTaken = -1 Or hexesTaken < maxHexesToBeTaken Then
                                        stap += 1
                                        hexesTaken += 1
                                        skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = value + 1
                                        Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y)
                                    Else
                                        Return
                                    End If

                                End If
                            End If
                        Next
                    End If
                Next
            Next
            value += 1
            If i >= count2 Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueWithoutRegimesWithMaskAndMovementCost(ByVal onlyNumberToCopy As Integer, ByRef mask As AIMatrix, ByVal maskValueNeeded As Integer, ByVal maxHexesToBeTaken As Integer, ByRef moveTypeMatrix As AIMatrix, ByRef moveCostMatrix As AIMatrix, ByVal max0changes As Integer, ByVal horizMoreExpansive As Boolean)
        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer
        Dim hexesTaken As Integer

        map = ai.game.Data.MapObj(0)
        hexesTaken = 0
        count2 = 999
        Dim moveType, moveType2, cost As Integer
        Dim tChanges As Integer = 0
        Do
            stap = 0
            i += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If (Me.Value(x, y) = onlyNumberToCopy Or onlyNumberToCopy = -1 And Me.Value(x, y) > 0) AndAlso skipmatrix.Value(x, y) = value _
                        AndAlso mask.Value(x, y) = maskValueNeeded _
                    Then
                        moveType = moveTypeMatrix.Value(x, y)
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap AndAlso ai.TempHexNeighbour(x, y, count).x <= Me.Width AndAlso ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 _
                                    AndAlso mask.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = maskValueNeeded _
                                Then
                                    If maxHexesToBeTaken = -1 Or hexesTaken < maxHexesToBeTaken Then
                                        stap += 1
                                        hexesTaken += 1
                                        moveType2 = moveTypeMatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y)
                                        cost = moveCostMatrix.Value(moveType, moveType2)
                                        If ai.game.Data.MapObj(0).HexObj(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y).LandscapeType <> ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType Then
                                            cost *= 4
                                        End If
                                        If ai.game.Data.MapObj(0).HexObj(x, y).RiverType(count) > -1 Then
                                            cost *= 2
                                        End If
                                        If horizMoreExpansive AndAlso Not (count = 0 Or count = 5) Then cost = cost * 1.33

                                        skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = value + cost
                                        Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y)
                                    Else
                                        Return
                                    End If

                                End If
                            End If
                        Next
                    End If
                Next
            Next
            value += 1
            If i >= count2 Then
                stap = 0
            End If
            If stap = 0 Then
                tChanges += 1
            Else
                tChanges = 0
            End If
        Loop Until tChanges >= max0changes
    End Sub

    Public Sub ExpandValueWithoutConditionsHighest(Optional ByVal maxy As Integer = 9999, Optional ByVal percenta As Integer = 100, Optional ByVal addVal As Integer = 0)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer

        map = ai.game.Data.MapObj(0)
        count2 = -1
        Do
            stap = 0
            i += 1
            count2 += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix.Value(x, y) = count2 Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap And ai.TempHexNeighbour(x, y, count).x <= Me.Width And ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 And skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 Then
                                    stap += 1
                                    skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                    Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = CInt(Me.Value(x, y) * percenta / 100) + addVal
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            If i >= maxy Then
                stap = 0
            End If
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueForAnyRegimeOverRoadOnly(Optional ByVal moddyOfValue As Single = 1)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2 As Integer

        map = ai.game.Data.MapObj(0)
        Do
            stap = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix.Value(x, y) = count2 Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap AndAlso ai.TempHexNeighbour(x, y, count).x <= Me.Width AndAlso ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count).x, Me.Left), ai.TempHexNeighbour(x, y, count).y + Me.Top).Regime <> -1 _
                                        AndAlso ai.map.HexObj(x + Me.Left, y + Me.Top).RoadType(count) > -1 AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 _
                                        Or Not (DrawMod.TGame.Data.Product = 6) And Me.Value(x, y) > Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y)) Then
                                    stap += 1
                                    skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                    Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y) * moddyOfValue
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            count2 += 1

        Loop Until stap = 0
    End Sub
    Public Sub ExpandValueForAnyRegimeOverRoadOnly_Dc4version(ByVal moddyOfValue As Single, ByRef enemyMoveLimit As AIMatrix)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, road As Integer
        Dim enemyMoveType As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        enemyMoveType.SetAllValuesTo(-99)
        Dim newValue As Single
        Dim blockval As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)

        map = ai.game.Data.MapObj(0)
        Do
            stap = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix.Value(x, y) = count2 Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap AndAlso ai.TempHexNeighbour(x, y, count).x <= Me.Width AndAlso ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count).x, Me.Left), ai.TempHexNeighbour(x, y, count).y + Me.Top).Regime <> -1 Then
                                    road = ai.map.HexObj(x + Me.Left, y + Me.Top).RoadType(count)
                                    If road > -1 AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 Or Me.Value(x, y) > Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y)) Then
                                        i = ai.game.Data.RoadTypeObj(road).MoveCostOverrule(CInt(ai.game.Data.RuleVar(99)))
                                        If i <= 2 Or count2 <= 5 Or enemyMoveType.Value(x, y) + 6 > count2 Then
                                            'easy
                                            If blockval.Value(x, y) <= 1 Then
                                                newValue = moddyOfValue
                                            Else
                                                newValue = moddyOfValue * 0.9F
                                            End If
                                        ElseIf i <= 5 Or count2 <= 9 Or enemyMoveType.Value(x, y) + 9 > count2 Then
                                            'medium
                                            newValue = moddyOfValue * 0.8F
                                        ElseIf i <= 10 Then
                                            'hard
                                            newValue = moddyOfValue * 0.7F
                                        Else
                                            'hardest
                                            newValue = moddyOfValue * 0.6F
                                        End If
                                        If DrawMod.TGame.Data.MapObj(0).HexObj(x + Me.Left, y + Me.Top).UnitCounter > -1 And Not IsNothing(enemyMoveLimit) _
                                        AndAlso enemyMoveLimit.Value(x, y) > 0 _
                                        And Not DrawMod.TGame.Data.MapObj(0).HexObj(x + Me.Left, y + Me.Top).Regime = DrawMod.TGame.Data.Turn Then
                                            newValue -= newValue * 0.15F * enemyMoveLimit.Value(x, y) / 100.0F
                                        End If
                                        road = Math.Max(Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y), CInt(Me.Value(x, y) * newValue))
                                        If road > Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) Then
                                            stap += 1
                                            skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                            Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = road
                                            If i <= 2 Then
                                                enemyMoveType.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Math.Max(enemyMoveType.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y), count2)
                                                blockval.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = i
                                            Else
                                                enemyMoveType.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Math.Max(enemyMoveType.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y), enemyMoveType.Value(x, y) - 1)
                                                blockval.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = blockval.Value(x, y)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            count2 += 1

        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueForSpreadOut(ByRef supplyMatrix As AIMatrix, Optional ByVal moddyOfValue As Single = 1, Optional ByVal extraModdyForOffRoad As Single = 0.33,
                                       Optional ByVal moveLimit As AIMatrix = Nothing, Optional ByVal maxHex As Integer = 999)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, i2 As Integer

        map = ai.game.Data.MapObj(0)
        Dim road As Integer
        Dim value As Integer = 0
        Do
            stap = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix.Value(x, y) = count2 Then
                        For count = 0 To 5

                            If ai.TempHexNeighbour(x, y, count).onmap AndAlso ai.TempHexNeighbour(x, y, count).x <= Me.Width AndAlso ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count).x, Me.Left), ai.TempHexNeighbour(x, y, count).y + Me.Top).Regime <> -1 _
                                        AndAlso Me.Value(x, y) > Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) Then

                                    If ai.map.HexObj(x + Me.Left, y + Me.Top).RoadType(count) > -1 Then
                                        'road
                                        stap += 1
                                        value = CInt(Me.Value(x, y) * moddyOfValue)
                                        If supplyMatrix.Value(x, y) > 200 + ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            value = value * 0.5
                                        ElseIf supplyMatrix.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            value = value * 0.85
                                        End If
                                        If Not IsNothing(moveLimit) Then
                                            value = CInt(value * moveLimit.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) / 100)
                                        End If

                                        If value > Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) Then
                                            skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                            Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = value
                                        End If
                                    Else
                                        stap += 1
                                        value = CInt(Me.Value(x, y) * moddyOfValue * extraModdyForOffRoad)
                                        If supplyMatrix.Value(x, y) > 200 + ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            value = value * 0.2
                                        ElseIf supplyMatrix.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            value = value * 0.5
                                        End If
                                        If Not IsNothing(moveLimit) Then value = CInt(value * moveLimit.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) / 100)

                                        If value > Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) Then
                                            skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                            Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = value
                                        End If

                                    End If

                                End If
                            End If
                        Next
                    End If
                Next
            Next
            count2 += 1
            If count2 >= maxHex Then Exit Sub
        Loop Until stap = 0
    End Sub

    Public Sub ExpandValueToSpecificRegime(ByVal UseOwner As Integer, ByRef owner As AIMatrix)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Dim count, i, count2, value, value2 As Integer

        map = ai.game.Data.MapObj(0)
        Do
            stap = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If Me.Value(x, y) > 0 And skipmatrix.Value(x, y) = count2 Then
                        For count = 0 To 5
                            If ai.TempHexNeighbour(x, y, count).onmap AndAlso ai.TempHexNeighbour(x, y, count).x <= Me.Width AndAlso ai.TempHexNeighbour(x, y, count).y <= Me.Height Then
                                If owner.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = UseOwner _
                                        AndAlso map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count).x, Me.Left), ai.TempHexNeighbour(x, y, count).y + Me.Top).Regime <> -1 _
                                        AndAlso Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = 0 _
                                        AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 Then
                                    stap += 1
                                    skipmatrix.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = count2 + 1
                                    Me.Value(ai.TempHexNeighbour(x, y, count).x, ai.TempHexNeighbour(x, y, count).y) = Me.Value(x, y)
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            count2 += 1

        Loop Until stap = 0
    End Sub

    Public Sub ExpandAsSimplifiedSupplyMatrix(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByVal camefromMatrix As AICoordinateMatrix)

        Dim x, y, cost, cost2, count, count2, scanr, i As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim found As Boolean
        Dim skipmatrix(,) As Integer
        Dim skipsupplymatrix(,) As Integer
        Dim minCount As Integer = -1
        Dim localMoveType As Integer
        ReDim skipmatrix(Me.Width, Me.Height), skipsupplymatrix(Me.Width, Me.Height)
        Dim localSupply, RouteSupply As Integer
        Dim start As Coordinate
        Dim transport As Boolean
        Do

            count = 0
            minCount += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If skipmatrix(x, y) = minCount AndAlso Me.Value(x, y) < ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        For scanr = 0 To 5
                            If ai.TempHexNeighbour(x, y, scanr).onmap Then
                                start = ai.TempHexNeighbour(x, y, scanr)
                                If start.x <= Me.Width And start.y <= Me.Height Then
                                    found = False

                                    If ownerMatrix.Value(x, y) = ownerMatrix.Value(start.x, start.y) Then
                                        found = True
                                    ElseIf ownerMatrix.Value(x, y) = 0 And ownerMatrix.Value(start.x, start.y) = OWNER Then
                                        If ai.game.HandyFunctionsObj.IsHexPort(start.x, start.y, 0) Then
                                            found = True
                                        Else
                                            found = False
                                        End If
                                    ElseIf ownerMatrix.Value(x, y) = OWNER And ownerMatrix.Value(start.x, start.y) = 0 Then
                                        If ai.game.HandyFunctionsObj.IsHexPort(x, y, 0) Then
                                            found = True
                                        Else
                                            found = False
                                        End If
                                    End If
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).AIBlock > 0 Then
                                        found = False
                                    End If

                                    If found = True Then
                                        cost = ai.game.Data.LandscapeTypeObj(map.HexObj(start.x, start.y).LandscapeType).MoveCost(MoveType)
                                        If map.HexObj(x, y).RoadType(scanr) > -1 Then
                                            If ai.game.Data.RoadTypeObj(map.HexObj(x, y).RoadType(scanr)).MoveCostOverrule(MoveType) < cost Then
                                                cost = ai.game.Data.RoadTypeObj(map.HexObj(x, y).RoadType(scanr)).MoveCostOverrule(MoveType)
                                            End If
                                        Else
                                            cost = ai.game.Data.LandscapeTypeObj(map.HexObj(start.x, start.y).LandscapeType).MoveCost(MoveType)
                                        End If

                                        If map.HexObj(x, y).RiverType(scanr) > -1 And map.HexObj(x, y).Bridge(scanr) = False Then
                                            cost += ai.game.Data.RiverTypeObj(map.HexObj(x, y).RiverType(scanr)).MovePenalty(MoveType)
                                        End If

                                        localSupply = 0
                                        transport = False
                                        If map.HexObj(x, y).Location > -1 Then
                                            localMoveType = ai.game.Data.LocObj(map.HexObj(x, y).Location).Type
                                            localSupply = ai.game.Data.LocTypeObj(localMoveType).Logistical
                                        End If
                                        If map.HexObj(x, y).Location2 > -1 Then
                                            localMoveType = ai.game.Data.LocObj(map.HexObj(x, y).Location2).Type
                                            If ai.game.Data.LocTypeObj(localMoveType).Logistical > localSupply Then localSupply = ai.game.Data.LocTypeObj(localMoveType).Logistical
                                        End If

                                        If localSupply < skipsupplymatrix(x, y) Then
                                            localSupply = skipsupplymatrix(x, y)
                                        ElseIf skipsupplymatrix(x, y) > 0 Then
                                            transport = True
                                        End If
                                        If localSupply > cost Then
                                            localSupply -= cost
                                            cost = 0
                                        Else
                                            cost = cost - localSupply
                                            localSupply = 0
                                        End If


                                        If transport = True Then cost += 1


                                        If Me.Value(x, y) + cost - localSupply < Me.Value(start.x, start.y) - skipsupplymatrix(start.x, start.y) AndAlso Me.Value(start.x, start.y) <> 0 Then

                                            count += 1
                                            Me.Value(start.x, start.y) = Me.Value(x, y) + cost
                                            skipmatrix(start.x, start.y) = minCount + 1
                                            skipsupplymatrix(start.x, start.y) = localSupply
                                            If Not IsNothing(camefromMatrix) Then
                                                camefromMatrix.Value(start.x, start.y).x = x
                                                camefromMatrix.Value(start.x, start.y).y = y
                                                camefromMatrix.Value(start.x, start.y).onmap = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until count = 0

    End Sub

    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, Optional ByVal IgnoreOwner As Boolean = False,
                                                    Optional ByVal NoNeutral As Boolean = False, Optional ByVal useRoads As Boolean = True, Optional ByVal maxSteps As Integer = 9999)

        Dim x, y, cost, count, scanr As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim found As Boolean
        Dim skipmatrix(,) As Integer
        Dim skipSteps(,) As Integer
        Dim max As Integer
        ReDim skipmatrix(map.MapWidth, map.MapHeight)
        ReDim skipSteps(map.MapWidth, map.MapHeight)

        If DrawMod.TGame.Data.Product >= 7 Then
            max = ai.VAR_SUPPLY_MAXIMUM_RANGE
        Else
            max = ai.VAR_SUPPLY_MAXIMUM_RANGE * 2
        End If
        Dim start As Coordinate
        Dim multicheck As CoordList = New CoordList
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) < max Then multicheck.AddCoord(x, y, 0)
            Next
        Next

        Do While count <= multicheck.counter
            x = multicheck.coord(count).x
            y = multicheck.coord(count).y
            If Me.Value(x, y) < max Then
                For scanr = 0 To 5
                    If ai.TempHexNeighbour(x, y, scanr).onmap Then
                        start = ai.TempHexNeighbour(x, y, scanr)
                        If start.x <= Me.Width And start.y <= Me.Height Then
                            found = False
                            cost = 1
                            If ownerMatrix.Value(x, y) = ownerMatrix.Value(start.x, start.y) Or IgnoreOwner Then
                                If ownerMatrix.Value(start.x, start.y) <> 0 Then
                                    found = True
                                Else
                                    found = False
                                End If
                            Else
                                found = False
                            End If
                            If skipSteps(x, y) >= maxSteps Then found = False
                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).AIBlock > 0 Then
                                found = False
                            End If

                            If found = True Then
                                If map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr) > -1 And (useRoads Or ownerMatrix.Value(x, y) = 1 Or IgnoreOwner) Then
                                    cost = ai.game.Data.LandscapeTypeObj(map.HexObj(ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).MoveCost(MoveType)
                                    If ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType) < cost Then cost = ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType)
                                Else
                                    cost = ai.game.Data.LandscapeTypeObj(map.HexObj(ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).MoveCost(MoveType)
                                    If map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr) > -1 And Not map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Bridge(scanr) Then cost += ai.game.Data.RiverTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr)).MovePenalty(MoveType)
                                End If

                                If Me.Value(x, y) + cost < Me.Value(start.x, start.y) Then
                                    Me.Value(start.x, start.y) = Me.Value(x, y) + cost
                                    multicheck.AddCoord(start.x, start.y, 0)
                                    skipSteps(start.x, start.y) = skipSteps(x, y) + 1
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            count += 1
        Loop
        multicheck = Nothing
    End Sub
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, Optional ByVal IgnoreOwner As Boolean = False,
                                                    Optional ByVal NoNeutral As Boolean = False, Optional ByVal useRoads As Boolean = True, Optional ByVal extraForEnemy As Integer = 0, Optional ByVal NeverRoads As Boolean = False,
                                                    Optional ByVal nonRoadCostMod As Single = 1, Optional ByVal riverCostExtraAp As Integer = 0, Optional ByVal enemyDist As AIMatrix = Nothing)

        Dim x, y, cost, count, scanr, cost2 As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim found As Boolean
        Dim skipmatrix(,) As Integer
        Dim skipRoadAP(,) As Boolean
        Dim max As Integer
        ReDim skipmatrix(map.MapWidth, map.MapHeight)
        ReDim skipRoadAP(Me.Width, Me.Height)

        If DrawMod.TGame.Data.Product >= 7 Then
            max = ai.VAR_SUPPLY_MAXIMUM_RANGE
        Else
            max = ai.VAR_SUPPLY_MAXIMUM_RANGE * 2
        End If
        If extraForEnemy > 0 Then max *= 3
        If riverCostExtraAp > 0 Then max = 5000

        Dim start As Coordinate
        Dim multicheck As CoordList = New CoordList
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Value(x, y) < max Then multicheck.AddCoord(x, y, 0)
            Next
        Next

        Do While count <= multicheck.counter
            x = multicheck.coord(count).x
            y = multicheck.coord(count).y

            If Me.Value(x, y) < max Then
                For scanr = 0 To 5
                    If ai.TempHexNeighbour(x, y, scanr).onmap Then
                        start = ai.TempHexNeighbour(x, y, scanr)
                        If start.x <= Me.Width And start.y <= Me.Height Then
                            found = False
                            cost = 1
                            If (ownerMatrix.Value(x, y) = ownerMatrix.Value(start.x, start.y) Or IgnoreOwner) AndAlso ownerMatrix.Value(start.x, start.y) <> 0 Then
                                found = True
                            ElseIf ownerMatrix.Value(x, y) = 0 And (IgnoreOwner Or ownerMatrix.Value(start.x, start.y) = OWNER) AndAlso NoNeutral = False Then
                                If ai.game.HandyFunctionsObj.IsHexPort(Me.ai.GetRealX(start.x, Me.Left), start.y + Me.Top, 0) Then
                                    found = True
                                Else
                                    found = False
                                End If
                            ElseIf (IgnoreOwner Or ownerMatrix.Value(x, y) = OWNER) AndAlso ownerMatrix.Value(start.x, start.y) = 0 AndAlso NoNeutral = False Then
                                If ai.game.HandyFunctionsObj.IsHexPort(Me.ai.GetRealX(x, Me.Left), y + Me.Top, 0) Then
                                    found = True
                                Else
                                    found = False
                                End If
                            End If
                            If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(Me.ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).AIBlock > 0 Then found = False


                            If riverCostExtraAp > 0 AndAlso Me.Value(start.x, start.y) >= 9999 Then found = False

                            If found = True Then
                                If Not NeverRoads AndAlso map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr) > -1 AndAlso (useRoads Or (ownerMatrix.Value(x, y) = 1 AndAlso Not useRoads)) Then
                                    cost = ai.game.Data.LandscapeTypeObj(map.HexObj(Me.ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).MoveCost(MoveType)
                                    If nonRoadCostMod <> 1 Then cost = cost * nonRoadCostMod
                                    If ai.game.Data.RoadTypeObj(map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType) < cost Then cost = ai.game.Data.RoadTypeObj(map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType)
                                Else
                                    cost = ai.game.Data.LandscapeTypeObj(map.HexObj(Me.ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).MoveCost(MoveType)
                                    If nonRoadCostMod <> 1 Then cost = cost * nonRoadCostMod
                                End If

                                If map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr) > -1 And Not map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).Bridge(scanr) Then
                                    If Not NeverRoads Then
                                        cost += ai.game.Data.RiverTypeObj(map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr)).MovePenalty(MoveType)
                                    End If
                                End If
                                If riverCostExtraAp > 0 Then
                                    If map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr) > -1 Then
                                        If ai.game.Data.RiverTypeObj(map.HexObj(Me.ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr)).TempDefenseBonus > 50 Then
                                            cost += riverCostExtraAp
                                        End If
                                    End If
                                End If
                                cost2 = 0
                                If ownerMatrix.Value(start.x, start.y) <> OWNER Then
                                    cost += extraForEnemy
                                    If Not NeverRoads AndAlso map.HexObj(Me.ai.GetRealX(start.x, Me.Left), start.y + Me.Top).UnitCounter > -1 Then cost += (extraForEnemy * Math.Min(3, map.HexObj(Me.ai.GetRealX(start.x, Me.Left), start.y + Me.Top).UnitCounter + 1))
                                ElseIf Not IsNothing(enemyDist) Then
                                    If enemyDist.Value(start.x, start.y) = 1 Then
                                        cost += 40
                                    End If
                                    If enemyDist.Value(start.x, start.y) = 2 Then
                                        cost += 20
                                    End If
                                    If enemyDist.Value(start.x, start.y) = 3 Then
                                        cost += 10
                                    End If

                                End If
                                If Me.Value(x, y) + cost - cost2 < Me.Value(start.x, start.y) - skipmatrix(start.x, start.y) Then
                                    Me.Value(start.x, start.y) = Me.Value(x, y) + cost
                                    multicheck.AddCoord(start.x, start.y, 0)
                                    skipmatrix(start.x, start.y) = cost2
                                    skipRoadAP(start.x, start.y) = False


                                End If
                            End If
                        End If
                    End If
                Next
            End If
            count += 1
        Loop
        multicheck = Nothing
    End Sub

    Public Sub ExpandAsSupplyIdealRouteMatrix(ByVal MoveType As Integer, ByVal enemyMoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByVal EnemySupply As AIMatrix, ByVal troops As AIMatrix, Optional ByVal blockSea As Boolean = False)

        Dim x, y, cost, cost2, count, count2, scanr, i As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim found As Boolean
        Dim skipmatrix(,) As Integer
        Dim skipsupplymatrix(,) As Integer
        Dim minCount As Integer = -1
        ReDim skipmatrix(map.MapWidth, map.MapHeight)
        ReDim skipsupplymatrix(map.MapWidth, map.MapHeight)

        Do

            count = 0
            minCount += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If Me.Value(x, y) < ai.VAR_SUPPLY_MAXIMUM_RANGE * 2 And skipmatrix(x, y) = minCount Then
                        For scanr = 0 To 5
                            If ai.TempHexNeighbour(x, y, scanr).onmap Then
                                Dim start As Coordinate = ai.TempHexNeighbour(x, y, scanr)
                                If start.x <= Me.Width And start.y <= Me.Height Then
                                    found = True
                                    cost2 = 0
                                    If ownerMatrix.Value(x, y) = ownerMatrix.Value(start.x, start.y) Then
                                        found = True
                                        If ownerMatrix.Value(start.x, start.y) = 2 Then
                                            found = True
                                            If EnemySupply.Value(start.x, start.y) < ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                                cost2 = 25
                                                If troops.Value(start.x, start.y) > 30 Then
                                                    cost2 += 30
                                                ElseIf troops.Value(start.x, start.y) > 10 Then
                                                    cost2 += 20
                                                ElseIf troops.Value(start.x, start.y) > 0 Then
                                                    cost2 += 10
                                                End If
                                            Else
                                                cost2 = 5
                                            End If
                                        End If
                                        If ownerMatrix.Value(start.x, start.y) = 0 AndAlso blockSea = True Then
                                            found = False
                                        End If
                                    ElseIf ownerMatrix.Value(x, y) = 0 And ownerMatrix.Value(start.x, start.y) = OWNER Then
                                        If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(start.x, Me.Left), start.y + Me.Top, 0) Then
                                            found = True
                                        Else
                                            found = False
                                        End If
                                        If blockSea = False Then
                                            found = False
                                        End If
                                    ElseIf ownerMatrix.Value(x, y) = OWNER And ownerMatrix.Value(start.x, start.y) = 0 Then
                                        If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(x, Me.Left), y + Me.Top, 0) Then
                                            found = True
                                        Else
                                            found = False
                                        End If
                                        If blockSea = False Then
                                            found = False
                                        End If
                                    Else
                                        found = True
                                        If ownerMatrix.Value(start.x, start.y) = 2 Then
                                            found = True
                                            If EnemySupply.Value(start.x, start.y) < ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                                cost2 = 25
                                                If troops.Value(start.x, start.y) > 30 Then
                                                    cost2 += 30
                                                ElseIf troops.Value(start.x, start.y) > 10 Then
                                                    cost2 += 20
                                                ElseIf troops.Value(start.x, start.y) > 0 Then
                                                    cost2 += 10
                                                End If
                                            Else
                                                cost2 = 5
                                            End If
                                        ElseIf ownerMatrix.Value(start.x, start.y) = 0 AndAlso blockSea = True Then
                                            found = False
                                        End If

                                    End If

                                    If found = True Then
                                        cost = ai.game.Data.LandscapeTypeObj(map.HexObj(ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).MoveCost(MoveType)
                                        If ownerMatrix.Value(start.x, start.y) = 2 Then
                                            If map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr) > -1 AndAlso ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(enemyMoveType) < cost Then
                                                cost = ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(enemyMoveType)
                                            End If
                                        Else
                                            If map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr) > -1 AndAlso ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType) < cost Then
                                                cost = ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType)
                                            End If
                                        End If

                                        If map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr) > -1 And Not map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Bridge(scanr) Then cost += ai.game.Data.RiverTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr)).MovePenalty(MoveType)

                                        cost += cost2
                                        count2 = 0

                                        If Me.Value(x, y) + cost - count2 < Me.Value(start.x, start.y) - skipsupplymatrix(start.x, start.y) Then
                                            count += 1
                                            Me.Value(start.x, start.y) = Me.Value(x, y) + cost
                                            skipmatrix(start.x, start.y) = minCount + 1
                                            skipsupplymatrix(start.x, start.y) = count2
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until count = 0


    End Sub
    Public Sub ExpandAsSimplifiedSupplyRouteMatrixByID(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByVal MustHaveID As Integer, ByVal id As AIMatrix)

        Dim x, y, cost, count, count2, scanr, i, localmovetype As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim found As Boolean
        Dim skipmatrix(,) As Integer
        Dim localSupply(,) As Integer
        Dim minCount As Integer = -1
        ReDim skipmatrix(map.MapWidth, map.MapHeight)
        ReDim localSupply(map.MapWidth, map.MapHeight)

        Do

            count = 0
            minCount += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If id.Value(x, y) = MustHaveID AndAlso Me.Value(x, y) < 9999 AndAlso skipmatrix(x, y) = minCount Then
                        For scanr = 0 To 5
                            If ai.TempHexNeighbour(x, y, scanr).onmap Then
                                Dim start As Coordinate = ai.TempHexNeighbour(x, y, scanr)
                                If start.x <= Me.Width And start.y <= Me.Height AndAlso id.Value(start.x, start.y) = MustHaveID Then
                                    found = False
                                    If ownerMatrix.Value(x, y) = ownerMatrix.Value(start.x, start.y) Then
                                        found = True
                                    ElseIf ownerMatrix.Value(x, y) = 0 And ownerMatrix.Value(start.x, start.y) = OWNER Then
                                        If ai.game.HandyFunctionsObj.IsHexPort(Me.ai.GetRealX(start.x, Me.Left), start.y + Me.Top, 0) Then
                                            found = True
                                        Else
                                            found = False
                                        End If
                                    ElseIf ownerMatrix.Value(x, y) = OWNER And ownerMatrix.Value(start.x, start.y) = 0 Then
                                        If ai.game.HandyFunctionsObj.IsHexPort(Me.ai.GetRealX(x, Me.Left), y + Me.Top, 0) Then
                                            found = True
                                        Else
                                            found = False
                                        End If
                                    End If
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).AIBlock > 0 Then
                                        found = False
                                    End If

                                    If found = True Then
                                        If map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr) > -1 Then
                                            If ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType) < cost Then cost = ai.game.Data.RoadTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RoadType(scanr)).MoveCostOverrule(MoveType)
                                        Else
                                            cost = ai.game.Data.LandscapeTypeObj(map.HexObj(ai.GetRealX(start.x, Me.Left), start.y + Me.Top).LandscapeType).MoveCost(MoveType)
                                        End If

                                        If map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr) > -1 And Not map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Bridge(scanr) Then cost += ai.game.Data.RiverTypeObj(map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).RiverType(scanr)).MovePenalty(MoveType)

                                        count2 = 0

                                        If Me.Value(x, y) + cost - count2 < Me.Value(start.x, start.y) - skipmatrix(start.x, start.y) Then
                                            count += 1
                                            Me.Value(start.x, start.y) = Me.Value(x, y) + cost
                                            skipmatrix(start.x, start.y) = minCount + 1
                                            localSupply(start.x, start.y) = count2
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until count = 0
    End Sub

    Public Sub ExpandUniquesValuesForAnyRegime(Optional ByVal MaxSteps As Integer = 9999, Optional ByVal allowSea As Boolean = False,
                                               Optional ByVal valueMustBeBelow As Integer = -1)

        Dim x, y, count, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim found As Boolean
        ReDim skipmatrix(map.MapWidth, map.MapHeight)

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            count += 1

            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If Me.Value(x, y) > 0 And skipmatrix(x, y) = count AndAlso (valueMustBeBelow = -1 OrElse Me.Value(x, y) < valueMustBeBelow) Then
                        For i = 0 To 5
                            If ai.TempHexNeighbour(x, y, i).onmap AndAlso ai.TempHexNeighbour(x, y, i).x <= Me.Width And ai.TempHexNeighbour(x, y, i).y <= Me.Height _
                                    AndAlso ai.TempHexNeighbour(x, y, i).x >= 0 And ai.TempHexNeighbour(x, y, i).y >= 0 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 _
                                    AndAlso Me.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = 0 AndAlso (valueMustBeBelow = -1 OrElse Me.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) < valueMustBeBelow) Then
                                found = False
                                If Not ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).IsSea OrElse allowSea Then
                                    found = True
                                End If
                                If found = True Then

                                    stap += 1
                                    Me.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = Me.Value(x, y)
                                    skipmatrix(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = count + 1

                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= count

    End Sub

    Public Sub ExpandUniquesValuesForSameRegime(Optional ByVal MaxSteps As Integer = 9999, Optional ByVal areaSlotMustBeSame2 As Integer = -1,
                                               Optional ByVal valueMustBeBelow As Integer = -1)

        Dim x, y, count, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim found As Boolean
        ReDim skipmatrix(map.MapWidth, map.MapHeight)

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            count += 1

            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If Me.Value(x, y) > 0 And skipmatrix(x, y) = count AndAlso (valueMustBeBelow = -1 OrElse Me.Value(x, y) < valueMustBeBelow) Then
                        For i = 0 To 5
                            If ai.TempHexNeighbour(x, y, i).onmap AndAlso ai.TempHexNeighbour(x, y, i).x <= Me.Width And ai.TempHexNeighbour(x, y, i).y <= Me.Height _
                                    AndAlso ai.TempHexNeighbour(x, y, i).x >= 0 And ai.TempHexNeighbour(x, y, i).y >= 0 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 _
                                    AndAlso Me.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = 0 AndAlso (valueMustBeBelow = -1 OrElse Me.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) < valueMustBeBelow) _
                                    AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 Then
                                found = False
                                If areaSlotMustBeSame2 = -1 Then
                                    found = True
                                End If
                                If areaSlotMustBeSame2 > -1 AndAlso ai.VAR_MATRIX_SUPERFRONT.Value(x, y) = ai.VAR_MATRIX_SUPERFRONT.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) Then
                                    found = True
                                End If
                                If found AndAlso map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y).Regime Then
                                    stap += 1
                                    Me.Value(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = Me.Value(x, y)
                                    skipmatrix(ai.TempHexNeighbour(x, y, i).x, ai.TempHexNeighbour(x, y, i).y) = count + 1

                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= count

    End Sub


    Public Sub ExpandAllNonZeroValuesForAnyRegime(ByVal MaxSteps As Integer)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim highest, count, value, count2 As Integer
        Dim found As Boolean
        ReDim skipmatrix(Me.Width, Me.Height)
        Dim coord As Coordinate
        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth OrElse ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then ai.SetTempHexNeighbours()

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix(x, y) = count Then
                        For count2 = 0 To 5
                            coord = ai.TempHexNeighbour(x, y, count2)

                            If coord.onmap AndAlso coord.x <= Me.Width And coord.y <= Me.Height AndAlso Me.Value(coord.x, coord.y) < 1 Then
                                found = True
                                If map.HexObj(coord.x, coord.y).MaxRecon > 0 Then
                                    If map.HexObj(x, y).Regime <> map.HexObj(coord.x, coord.y).Regime Then found = False
                                Else
                                    If map.HexObj(coord.x, coord.y).LastLT(DrawMod.TGame.Data.Turn) > -1 AndAlso ai.game.Data.LandscapeTypeObj(map.HexObj(coord.x, coord.y).LastLT(DrawMod.TGame.Data.Turn)).IsSea Then found = False
                                End If

                                If found Then
                                    stap += 1
                                    Me.Value(coord.x, coord.y) = Me.Value(x, y)
                                    skipmatrix(coord.x, coord.y) = count + 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= (count + 1)
    End Sub

    Public Sub ExpandAllNonZeroValuesForAnyRegime(ByVal MaxSteps As Integer, ByVal specialMask As AIMatrix)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim highest, count, value, count2 As Integer
        Dim found As Boolean
        ReDim skipmatrix(Me.Width, Me.Height)

        map = ai.game.Data.MapObj(0)
        count = -1
        Dim coord As Coordinate
        Do
            stap = 0
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) > 0 And skipmatrix(x, y) = count Then
                        For count2 = 0 To 5
                            coord = ai.TempHexNeighbour(x, y, count2)

                            If coord.onmap AndAlso coord.x <= Me.Width And coord.y <= Me.Height AndAlso Me.Value(coord.x, coord.y) < 1 Then
                                found = True
                                If map.HexObj(coord.x, coord.y).MaxRecon > 0 Then
                                    If map.HexObj(x, y).Regime <> map.HexObj(coord.x, coord.y).Regime Then found = False
                                Else
                                    If map.HexObj(coord.x, coord.y).LastLT(DrawMod.TGame.Data.Turn) > -1 AndAlso DrawMod.TGame.Data.LandscapeTypeObj(map.HexObj(coord.x, coord.y).LastLT(DrawMod.TGame.Data.Turn)).IsSea Then found = False
                                End If
                                If specialMask.Value(coord.x, coord.y) = 0 Then
                                    found = False
                                ElseIf specialMask.Value(coord.x, coord.y) <> specialMask.Value(x, y) Then
                                    found = False
                                End If

                                If found Then
                                    stap += 1
                                    Me.Value(coord.x, coord.y) = Me.Value(x, y)
                                    skipmatrix(coord.x, coord.y) = count + 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= (count + 1)
    End Sub

    Public Sub ExpandSpecificValueForAnyRegime(ByVal specificVal As Integer, ByVal MaxSteps As Integer)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim highest, count, value, count2 As Integer
        Dim found As Boolean
        ReDim skipmatrix(Me.Width, Me.Height)
        Dim coord As Coordinate

        count = -1
        Do
            stap = 0
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) = specificVal And skipmatrix(x, y) = count Then
                        For count2 = 0 To 5
                            coord = ai.TempHexNeighbour(x, y, count2)

                            If coord.onmap AndAlso coord.x <= Me.Width And coord.y <= Me.Height AndAlso Me.Value(coord.x, coord.y) <> specificVal Then
                                If map.HexObj(Me.ai.GetRealX(coord.x, Me.Left), coord.y + Me.Top).Regime > -1 Then
                                    stap += 1
                                    Me.Value(coord.x, coord.y) = Me.Value(x, y)
                                    skipmatrix(coord.x, coord.y) = count + 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= (count + 1)
    End Sub

    Public Sub ExpandSpecificValueForAnyRegimeMasked(ByVal specificVal As Integer, ByVal MaxSteps As Integer, ByVal matrixMustBeBelow1 As AIMatrix)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim highest, count, value, count2 As Integer
        Dim found As Boolean
        ReDim skipmatrix(Me.Width, Me.Height)
        Dim coord As Coordinate

        map = ai.game.Data.MapObj(0)
        count = -1
        Do
            stap = 0
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) = specificVal And skipmatrix(x, y) = count Then
                        For count2 = 0 To 5
                            coord = ai.TempHexNeighbour(x, y, count2)

                            If coord.onmap AndAlso coord.x <= Me.Width And coord.y <= Me.Height AndAlso Me.Value(coord.x, coord.y) <> specificVal AndAlso matrixMustBeBelow1.Value(coord.x, coord.y) < 1 Then
                                If map.HexObj(Me.ai.GetRealX(coord.x, Me.Left), coord.y + Me.Top).Regime > -1 Then
                                    stap += 1
                                    Me.Value(coord.x, coord.y) = Me.Value(x, y)
                                    skipmatrix(coord.x, coord.y) = count + 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= (count + 1)
    End Sub

    Public Sub ExpandSpecificValueForSameRegime(ByVal specificVal As Integer, ByVal MaxSteps As Integer)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim highest, count, value, count2 As Integer
        Dim found As Boolean
        ReDim skipmatrix(Me.Width, Me.Height)
        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth OrElse ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then ai.SetTempHexNeighbours()
        Dim coord As Coordinate

        count = -1
        Do
            stap = 0
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) = specificVal And skipmatrix(x, y) = count Then
                        For count2 = 0 To 5
                            coord = ai.TempHexNeighbour(x, y, count2)

                            If coord.onmap AndAlso coord.x <= Me.Width And coord.y <= Me.Height AndAlso Me.Value(coord.x, coord.y) <> specificVal _
                                AndAlso ai.game.Data.MapObj(0).HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Regime = ai.game.Data.MapObj(0).HexObj(ai.GetRealX(coord.x, Me.Left), coord.y + Me.Top).Regime Then
                                If map.HexObj(Me.ai.GetRealX(coord.x, Me.Left), coord.y + Me.Top).Regime > -1 Then
                                    stap += 1
                                    Me.Value(coord.x, coord.y) = Me.Value(x, y)
                                    skipmatrix(coord.x, coord.y) = count + 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= (count + 1)

    End Sub

    Public Sub ExpandSpecificValueForSameRegimeWithinMask(ByVal specificVal As Integer, ByVal MaxSteps As Integer, ByRef mask As AIMatrix)

        Dim x, y, stap As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim skipmatrix(,) As Integer
        Dim highest, count, value, count2 As Integer
        Dim found As Boolean
        ReDim skipmatrix(Me.Width, Me.Height)
        Dim coord As Coordinate

        count = -1
        Do
            stap = 0
            count += 1
            For x = 0 To Me.Width
                For y = 0 To Me.Height

                    If Me.Value(x, y) = specificVal And skipmatrix(x, y) = count AndAlso mask.Value(x, y) > 0 Then
                        For count2 = 0 To 5
                            coord = ai.TempHexNeighbour(x, y, count2)

                            If coord.onmap AndAlso coord.x <= Me.Width And coord.y <= Me.Height AndAlso Me.Value(coord.x, coord.y) <> specificVal AndAlso mask.Value(coord.x, coord.y) > 0 _
                                AndAlso ai.game.Data.MapObj(0).HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Regime = ai.game.Data.MapObj(0).HexObj(ai.GetRealX(coord.x, Me.Left), coord.y + Me.Top).Regime Then
                                If map.HexObj(Me.ai.GetRealX(coord.x, Me.Left), coord.y + Me.Top).Regime > -1 Then
                                    stap += 1
                                    Me.Value(coord.x, coord.y) = Me.Value(x, y)
                                    skipmatrix(coord.x, coord.y) = count + 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until stap = 0 Or MaxSteps <= (count + 1)

    End Sub
    Public Sub ExpandAndAddValueForSameRegime(ByVal MaxValue As Integer)

        Dim x, y, highest As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim count, count2 As Integer
        Dim skipmatrix(,) As Integer
        Dim value, count3 As Integer
        ReDim skipmatrix(Me.Width, Me.Height)

        Do
            count3 = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If skipmatrix(x, y) = count AndAlso Me.Value(x, y) > 0 And Me.Value(x, y) < MaxValue Then

                        For count2 = 0 To 5
                            If ai.TempHexNeighbour(x, y, count2).onmap AndAlso ai.TempHexNeighbour(x, y, count2).x <= Me.Width And ai.TempHexNeighbour(x, y, count2).y <= Me.Height _
                                AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 _
                                AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) > Me.Value(x, y) + 1) _
                                AndAlso map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).Regime = map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count2).x, Me.Left), ai.TempHexNeighbour(x, y, count2).y + Me.Top).Regime Then

                                count3 += 1
                                skipmatrix(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = count + 1
                                Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = Me.Value(x, y) + 1
                            End If
                        Next
                    End If
                Next
            Next
            count += 1
        Loop Until count3 = 0 Or count >= MaxValue
    End Sub
    Public Sub ExpandAndAddValueForSameOwner_FAST(ByVal MaxValue As Integer, ByRef tOwnerMat As AIMatrix)

        Dim x, y, highest, count As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim count2 As Integer
        Dim value, count3 As Integer

        Dim multicheck As CoordList = New CoordList
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If ai.game.Data.Turn = map.HexObj(x, y).Regime And Me.Value(x, y) > 0 Then
                    multicheck.AddCoord(x, y, 0)
                End If
            Next
        Next
        Do While count <= multicheck.counter
            x = multicheck.coord(count).x
            y = multicheck.coord(count).y
            If ai.game.Data.Turn = map.HexObj(x, y).Regime AndAlso Me.Value(x, y) > 0 And Me.Value(x, y) < MaxValue Then

                For count2 = 0 To 5
                    If ai.TempHexNeighbour(x, y, count2).onmap AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 _
                                AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) > Me.Value(x, y) + 1) _
                                AndAlso tOwnerMat.Value(x, y) = tOwnerMat.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) Then

                        multicheck.AddCoord(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y, 0)

                        Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = Me.Value(x, y) + 1
                    End If
                Next
            End If
            count += 1
        Loop
        multicheck = Nothing
    End Sub

    Public Sub ExpandAndAddValueForSameOwner(ByVal MaxValue As Integer, ByRef tOwnerMat As AIMatrix)

        Dim x, y, highest As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim count, count2 As Integer
        Dim skipmatrix(,) As Integer
        Dim value, count3 As Integer
        ReDim skipmatrix(Me.Width, Me.Height)

        Do
            count3 = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If skipmatrix(x, y) = count AndAlso Me.Value(x, y) > 0 And Me.Value(x, y) < MaxValue Then

                        For count2 = 0 To 5
                            If ai.TempHexNeighbour(x, y, count2).onmap AndAlso ai.TempHexNeighbour(x, y, count2).x <= Me.Width And ai.TempHexNeighbour(x, y, count2).y <= Me.Height _
                                AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 _
                                AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) > Me.Value(x, y) + 1) _
                                AndAlso tOwnerMat.Value(x, y) = tOwnerMat.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) Then

                                count3 += 1
                                skipmatrix(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = count + 1
                                Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = Me.Value(x, y) + 1
                            End If
                        Next
                    End If
                Next
            Next
            count += 1
        Loop Until count3 = 0 Or count >= MaxValue
    End Sub
    Public Sub SetLandscapeValues(ByRef LTSL As SimpleList, ByVal multiplier As Integer)

        Dim x, y, highest As Integer
        Dim count, e As Integer
        Dim count2, value, value2, value3, realvalue() As Integer

        ReDim realvalue(ai.game.Data.LandscapeTypeCounter + 2)
        For e = 0 To ai.game.Data.LandscapeTypeCounter
            realvalue(e) = LTSL.FindNr(e, -1, -1, -1, -1, -1)
        Next

        For x = 0 To Me.Width
            For y = 0 To Me.Height
                e = ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType
                value = realvalue(e)
                If value > -1 Then Me.Value(x, y) = LTSL.Weight(value) * multiplier
            Next
        Next

    End Sub
    Public Sub ExpandAndAddValueForLandscapeTypeAndSameRegime(ByRef LTSL As SimpleList, ByVal MaxValue As Integer)

        Dim x, y, highest As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim count, count2 As Integer
        Dim skipmatrix(,) As Integer
        Dim value, value2, value3, realvalue() As Integer
        Dim steps As Integer
        ReDim realvalue(ai.game.Data.LandscapeTypeCounter)

        For steps = 0 To ai.game.Data.LandscapeTypeCounter
            value = LTSL.FindNr(steps, -1, -1, -1, -1, -1)
            If value > -1 Then
                realvalue(steps) = LTSL.Weight(value)
            Else
                realvalue(steps) = 9999
            End If
        Next

        Dim multicheck As CoordList = New CoordList
        Dim maincount As Integer = 0
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If ai.game.Data.Turn = map.HexObj(x, y).Regime Then

                    If Me.Value(x, y) > 0 Then
                        multicheck.AddCoord(x, y, 0)
                    End If
                End If
            Next
        Next

        Do While maincount <= multicheck.counter
            x = multicheck.coord(maincount).x
            y = multicheck.coord(maincount).y
            If ai.game.Data.Turn = map.HexObj(x, y).Regime AndAlso Me.Value(x, y) > 0 And Me.Value(x, y) < MaxValue Then
                For count2 = 0 To 5
                    If ai.TempHexNeighbour(x, y, count2).onmap AndAlso ai.TempHexNeighbour(x, y, count2).x <= Me.Width And ai.TempHexNeighbour(x, y, count2).y <= Me.Height _
                        AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 Then
                        steps = ai.game.Data.MapObj(0).HexObj(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y).LandscapeType
                        value = realvalue(steps)
                        If ai.game.Data.MapObj(0).HexObj(x, y).RoadType(count2) > -1 Then value = 1
                        If (Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) > Me.Value(x, y) + value) _
                            AndAlso ai.game.Data.Turn = map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count2).x, Me.Left), ai.TempHexNeighbour(x, y, count2).y + Me.Top).Regime Then
                            multicheck.AddCoord(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y, 0)
                            Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = Me.Value(x, y) + value
                        End If
                    End If
                Next
            End If
            maincount += 1
        Loop
        multicheck = Nothing
    End Sub

    Public Sub ExpandAndAddValueForAnyRegime(ByVal MaxValue As Integer, Optional ByVal blockSea As Boolean = False)

        Dim x, y, highest As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim count, count2 As Integer
        Dim skipmatrix(,) As Integer
        Dim value, count3 As Integer
        ReDim skipmatrix(Me.Width, Me.Height)

        Do
            count3 = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If skipmatrix(x, y) = count AndAlso Me.Value(x, y) > 0 And Me.Value(x, y) < MaxValue Then

                        For count2 = 0 To 5
                            If ai.TempHexNeighbour(x, y, count2).onmap AndAlso ai.TempHexNeighbour(x, y, count2).x <= Me.Width And ai.TempHexNeighbour(x, y, count2).y <= Me.Height _
                                AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 And (blockSea = False Or ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).IsSea = False) _
                                AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) > Me.Value(x, y) + 1) _
                                AndAlso map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count2).x, Me.Left), ai.TempHexNeighbour(x, y, count2).y + Me.Top).Regime > -1 Then

                                count3 += 1
                                Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = Me.Value(x, y) + 1
                                skipmatrix(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = count + 1
                            End If
                        Next
                    End If
                Next
            Next
            count += 1
        Loop Until count3 = 0 Or count >= MaxValue
    End Sub
    Public Sub ExpandAndRemoveValueForAnyRegime(ByVal MaxValue As Integer, Optional ByVal anyhex As Boolean = False)

        Dim x, y, highest As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim count, count2 As Integer
        Dim skipmatrix(,) As Integer
        Dim value, count3 As Integer
        ReDim skipmatrix(Me.Width, Me.Height)

        Do
            count3 = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If skipmatrix(x, y) = count AndAlso Me.Value(x, y) > 0 Then

                        For count2 = 0 To 5
                            If ai.TempHexNeighbour(x, y, count2).onmap AndAlso ai.TempHexNeighbour(x, y, count2).x <= Me.Width And ai.TempHexNeighbour(x, y, count2).y <= Me.Height _
                                AndAlso (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 Or anyhex) _
                                AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) < Me.Value(x, y) - 1) _
                                AndAlso (map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count2).x, Me.Left), ai.TempHexNeighbour(x, y, count2).y + Me.Top).Regime > -1 Or anyhex) Then

                                count3 += 1
                                Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = Me.Value(x, y) - 1
                                skipmatrix(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = count + 1
                            End If
                        Next
                    End If
                Next
            Next
            count += 1
        Loop Until count3 = 0 Or count >= MaxValue
    End Sub

    Public Sub ExpandAndRemovePercentageForAnyRegime(ByVal MaxValue As Integer, ByVal moddy As Single, Optional ByVal anyhex As Boolean = False)
        Dim x, y, highest As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim count, count2 As Integer
        Dim skipmatrix(,) As Integer
        Dim value, count3 As Integer
        ReDim skipmatrix(Me.Width, Me.Height)

        Do
            count3 = 0
            For x = 0 To Me.Width
                For y = 0 To Me.Height
                    If skipmatrix(x, y) = count AndAlso Me.Value(x, y) > 0 Then

                        For count2 = 0 To 5
                            If ai.TempHexNeighbour(x, y, count2).onmap AndAlso ai.TempHexNeighbour(x, y, count2).x <= Me.Width And ai.TempHexNeighbour(x, y, count2).y <= Me.Height _
                                AndAlso (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Me.Left), y + Me.Top).LandscapeType).AIBlock < 1 Or anyhex) _
                                AndAlso (Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = 0 Or Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) < Me.Value(x, y) - 1) _
                                AndAlso (map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, count2).x, Me.Left), ai.TempHexNeighbour(x, y, count2).y + Me.Top).Regime > -1 Or anyhex) Then

                                count3 += 1
                                Me.Value(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = CInt(Me.Value(x, y) * moddy)
                                skipmatrix(ai.TempHexNeighbour(x, y, count2).x, ai.TempHexNeighbour(x, y, count2).y) = count + 1
                            End If
                        Next
                    End If
                Next
            Next
            count += 1
        Loop Until count3 = 0 Or count >= MaxValue

    End Sub

    Public Function DetectAndMakeEdgeMatrix(ByVal AlsoForInaccesible As Boolean) As AIMatrix

        Dim x, y, cnt As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim matrix As New AIMatrix(Me.ai, Me.Width, Me.Height, Me.Top, Me.Left)

        For x = 0 To Me.Width
            For y = 0 To Me.Height

                If Me.Value(x, y) > 0 AndAlso ai.game.Data.LandscapeTypeObj(map.HexObj(x, y).LandscapeType).AIBlock < 1 Then
                    For cnt = 0 To 5

                        If ai.TempHexNeighbour(x, y, cnt).onmap AndAlso ai.TempHexNeighbour(x, y, cnt).x <= Me.Width And ai.TempHexNeighbour(x, y, cnt).y <= Me.Height _
                            AndAlso Me.Value(ai.TempHexNeighbour(x, y, cnt).x, ai.TempHexNeighbour(x, y, cnt).y) = 0 Then
                            'flag to make all hexes adjacent edge
                            If AlsoForInaccesible = False Then
                                If Not ai.game.Data.LandscapeTypeObj(map.HexObj(ai.TempHexNeighbour(ai.GetRealX(x, Me.Left), Me.Top + y, cnt).x, ai.TempHexNeighbour(ai.GetRealX(x, Me.Left), Me.Top + y, cnt).y).LandscapeType).IsSea _
                                    AndAlso ai.game.Data.LandscapeTypeObj(map.HexObj(ai.TempHexNeighbour(ai.GetRealX(x, Me.Left), Me.Top + y, cnt).x, ai.TempHexNeighbour(ai.GetRealX(x, Me.Left), Me.Top + y, cnt).y).LandscapeType).AIBlock < 1 Then
                                    matrix.Value(ai.TempHexNeighbour(x, y, cnt).x, ai.TempHexNeighbour(x, y, cnt).y) = 1
                                End If
                            Else
                                matrix.Value(ai.TempHexNeighbour(x, y, cnt).x, ai.TempHexNeighbour(x, y, cnt).y) = 1
                            End If
                        End If
                    Next

                End If
            Next
        Next

        Return matrix


    End Function
End Class
