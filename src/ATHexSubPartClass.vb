' Draws a 200 by 82 panel for one map hex, showing its landscape and location art and the units in
' it that the current turn can see. Under one of six order types, unless IgnoreAttack is set, the
' target hex units fill the top row and the units from TempUnitList fill the bottom row. Paint
' records each unit it draws in the mzx/mzy/mznr arrays. Click and DescriptInfo only hit-test that
' record, so their answers always reflect the most recent Paint. A shrouded hex empties the
' record, so nothing there can be clicked or described.
Imports System.Drawing
Public Class ATHexSubPartClass
    Inherits SubPartClass
    Dim OwnBitmapNr As Object
    Dim x As Integer, y As Integer, game As GameClass
    ''' <summary>
    ''' Passing -1 for either coordinate makes Paint and DescriptInfo return at once; the base size
    ''' matches the 200 by 82 area every drawing call fills.
    ''' </summary>
    Sub New(ByVal tx As Integer, ByVal ty As Integer, ByVal tgame As GameClass, Optional ByVal tIgnoreAttack As Boolean = False)
        MyBase.New(200, 82)


        x = tx

        y = ty

        game = tgame
        prod = 0
        IgnoreAttack = tIgnoreAttack
    End Sub
    ''' <summary>
    ''' Hit-tests a 31-pixel box per recorded unit, smaller than the 37-pixel box Click uses. The
    ''' loop never breaks, so where boxes overlap the last matching entry sets the text.
    ''' </summary>
    Public Overrides Sub DescriptInfo(ByVal ix As Integer, ByVal iy As Integer)


        Dim a As Integer, HexLoc As New Coordinate


        If x = -1 Or y = -1 Then Exit Sub
        If game.Data.Round = 0 Then Exit Sub
        Descript = ""
        If mzcount > -1 Then
            For a = 0 To mzcount
                If ix > mzx(a) And iy > mzy(a) And ix < mzx(a) + 31 And iy < mzy(a) + 31 Then
                    ' The current player's own units count as a recon result of 3. Others use the
                    ' x part of GetReconMinusHide, and only a value of 2 or more reveals the real
                    ' name.
                    If game.Data.UnitObj(mznr(a)).Regime = game.Data.Turn Or game.Data.Round = 0 Then
                        HexLoc.x = 3
                    Else


                        HexLoc = game.HandyFunctionsObj.GetReconMinusHide(mznr(a), game.Data.Turn, False)
                    End If
                    If HexLoc.x >= 2 Then
                        Descript = game.Data.UnitObj(mznr(a)).Name
                    Else
                        Descript = "Unknown Unit"
                    End If

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Hit record filled by Paint: mzcount is the last used index, with -1 meaning empty, and the
    ''' arrays hold up to 401 entries.
    ''' </summary>
    Dim mzx(400) As Integer, mzy(400) As Integer, mznr(400) As Integer, mzcount As Integer
    ''' <summary>
    ''' When IgnoreAttack is true, attack orders neither redirect the panel to the target hex nor
    ''' switch to the two-row attack layout.
    ''' </summary>
    Dim prod As Integer, IgnoreAttack As Boolean
    Public Overrides Function Paint() As Bitmap
        Dim tempbitmap As Bitmap, loadbitmap As Integer
        Dim attackYes As Boolean
        ' Any of these six order types turns on attack mode for this paint.
        If game.EditObj.OrderType = 14 Then attackYes = True
        If game.EditObj.OrderType = 15 Then attackYes = True
        If game.EditObj.OrderType = 2 Then attackYes = True
        If game.EditObj.OrderType = 12 Then attackYes = True
        If game.EditObj.OrderType = 11 Then attackYes = True
        If game.EditObj.OrderType = 13 Then attackYes = True
        ' This overwrites the stored hex fields, not locals, so DescriptInfo and later paints keep
        ' using the target hex.
        If attackYes = True And IgnoreAttack = False Then
            x = game.EditObj.TargetX
            y = game.EditObj.TargetY
        End If

        If x = -1 Or y = -1 Then Exit Function
        If game.SelectX = -1 Or game.SelectY = -1 Then Exit Function

        'setup
        Dim f1 As Graphics
        Dim cou As Integer
        Dim v As Integer
        Dim a As Integer, b As Integer
        Dim hr As Integer, zi As Integer
        f1 = Graphics.FromImage(Me.OwnBitmap)

        Dim landscape As Integer, X1 As Integer, sv1 As Integer, j As String, xi As Integer
        landscape = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).LandscapeType
        sv1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).SpriteNr
        Dim swi As Boolean

        ' Shroud applies only after round 0, with the shroud rule on and a fog value below 1 for
        ' the current turn.
        If game.Data.Round > 0 AndAlso game.Data.ShrowdOn = True And game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).FogObj(game.Data.Turn) < 1 Then
            'Shrouded spaces
            DrawBlock(f1, 0, 0, 200, 82, 0, 0, 0, 255)
            Dim shroudFont As New Font("Times New Roman", 12, FontStyle.Bold, GraphicsUnit.Pixel)
            DrawText(f1, j & "Shrouded (" & Str(x) & "," & Str(y) & ")", shroudFont, 10, 35)
            shroudFont.Dispose()
            f1.Dispose()
            ' Empty the hit record so clicks and descriptions on a hidden hex return nothing.
            mzcount = -1


            Return OwnBitmap
        End If

        Dim tempbitmap2 As Bitmap

        'background
        If landscape > -1 And sv1 > -1 Then
            ' RuleVar(869) selects the art style. 0 or 3 draws the basic picture and 1 draws
            ' sideways sprite 1. 2 stacks sideways sprites 2 and 3, and any other value draws no
            ' background.
            If game.Data.RuleVar(869) = 0 Or game.Data.RuleVar(869) = 3 Then

                loadbitmap = game.Data.LandscapeTypeObj(landscape).BasicPicID(sv1)

                tempbitmap = BitmapStore.GetBitmap(loadbitmap, 0)
                DrawScaled(f1, tempbitmap, 0, 0, 200, 82, False)

            ElseIf game.Data.RuleVar(869) = 1 Then
                loadbitmap = game.Data.LandscapeTypeObj(landscape).SidewaysSPriteID1(sv1)

                tempbitmap = BitmapStore.GetBitmap(loadbitmap, 0)

                DrawScaled(f1, tempbitmap, 0, 0, 200, 82, False)
            End If


            If game.Data.RuleVar(869) = 2 Then
                loadbitmap = game.Data.LandscapeTypeObj(landscape).SidewaysSPriteID2(sv1)
                tempbitmap = BitmapStore.GetBitmap(loadbitmap, 0)
                DrawScaled(f1, tempbitmap, 0, 0, 200, 82, False)

                loadbitmap = game.Data.LandscapeTypeObj(landscape).SidewaysSPriteID3(sv1)
                tempbitmap = BitmapStore.GetBitmap(loadbitmap, 0)
                DrawScaled(f1, tempbitmap, 0, 0, 200, 82, False)
            End If
            ' A location's picture is drawn over the terrain in the same style, using the
            ' landscape and sprite its location type names. It is skipped when PictureLT is -1.
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureLT > -1 Then
                    If game.Data.RuleVar(869) = 0 Or game.Data.RuleVar(869) = 3 Then

                        loadbitmap = game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureLT).BasicPicID(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureSprite)
                        tempbitmap2 = BitmapStore.GetBitmap(loadbitmap, 0)
                        DrawScaled(f1, tempbitmap2, 0, 0, 200, 82, False)

                    ElseIf game.Data.RuleVar(869) = 1 Then
                        loadbitmap = game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureLT).SidewaysSPriteID1(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureSprite)
                        tempbitmap2 = BitmapStore.GetBitmap(loadbitmap, 0)
                        DrawScaled(f1, tempbitmap2, 0, 0, 200, 82, False)

                    End If


                    If game.Data.RuleVar(869) = 2 Then
                        loadbitmap = game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureLT).SidewaysSPriteID2(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureSprite)
                        tempbitmap2 = BitmapStore.GetBitmap(loadbitmap, 0)
                        DrawScaled(f1, tempbitmap2, 0, 0, 200, 82, False)

                        loadbitmap = game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureLT).SidewaysSPriteID3(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).Location).Type).PictureSprite)
                        tempbitmap2 = BitmapStore.GetBitmap(loadbitmap, 0)
                        DrawScaled(f1, tempbitmap2, 0, 0, 200, 82, False)
                    End If


                End If
            End If


        End If
        ' One-pixel frame in VicColor3 drawn over the art.
        DrawRectangle(f1, 0, 0, 199, 81, game.VicColor3.R, game.VicColor3.G, game.VicColor3.B, game.VicColor3.A, 1)

        'draw one1 or more units
        mzcount = -1

        ' Normal layout; with IgnoreAttack it is also used in attack mode, but only if the hex
        ' holds units.
        If attackYes = False Or (IgnoreAttack = True And game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter > -1) Then
            Dim gr As Integer
            Dim counteri As Integer
            'draw units
            gr = -1
            cou = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter
            ' First pass counts visible units, so counteri ends as the visible count minus one.
            For v = 0 To cou

                hr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(v)

                If game.HandyFunctionsObj.CanWeSeeUnit(hr, game.Data.Turn) > 0 Then
                    gr += 1
                End If
            Next
            counteri = gr
            ' Walking the list from the top down, gr drops by one per visible unit. When all units
            ' are visible, gr equals v, e.g. 3 units give gr 2, 1, 0.
            gr = cou + 1
            For v = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter To 0 Step -1
                hr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(v)
                If game.HandyFunctionsObj.CanWeSeeUnit(hr, game.Data.Turn) > 0 Then
                    gr -= 1

                    ' Spacing shrinks as units grow, capped at 37. For example, counteri 4 gives
                    ' 170/3 = 56, capped to 37, while counteri 9 gives 170/5 = 34.
                    zi = Int(170 / (Int(counteri / 2) + 1))

                    If zi > 37 Then
                        zi = 37
                    End If

                    ' The For bound was already evaluated, so changing cou here does not alter the
                    ' loop. b works out to 4, so list indexes 0 to 3 go on the top row at y=2 and
                    ' the rest on the row at y=41. For example, v=5, gr=5 and zi=37 put X1 at
                    ' 2+1*37 = 39.
                    cou = 4
                    b = Int((cou) / 2)
                    If b < 4 Then
                        b = 4
                    End If

                    If v < b Then
                        a = 2
                        X1 = 2 + (gr * zi)
                    Else
                        a = 41
                        X1 = 2 + ((gr - b) * zi)
                    End If
                    swi = False
                    ' Only the selected unit is drawn with the highlight flag.
                    If game.EditObj.UnitSelected = hr Then
                        swi = True
                    End If
                    game.CustomBitmapObj.DrawUnit(hr, swi, f1, X1, a, True, -1, -1, -1, False, -1)

                    ' Units are recorded in drawing order. Click scans backwards, so the
                    ' last-drawn unit wins where boxes overlap.
                    mzcount += 1
                    mzx(mzcount) = X1
                    mzy(mzcount) = a
                    mznr(mzcount) = hr
                End If
            Next
        End If
        ' Attack layout: target hex units go on the top row and attackers on the bottom row. The x
        ' position comes from the list index v, so hidden units leave gaps.
        If attackYes = True And IgnoreAttack = False Then


            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter > -1 Then
                cou = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter
                'draw one1 units
                For v = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitCounter To 0 Step -1
                    hr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x, y).UnitList(v)
                    If game.HandyFunctionsObj.CanWeSeeUnit(hr, game.Data.Turn) > 0 Then

                        a = 2


                        ' Spacing here is capped at 39; for example cou 4 gives 170/5 = 34,
                        ' placing v=3 at X1 = 2+3*34 = 104.
                        zi = Int(170 / (cou + 1))
                        If zi > 39 Then
                            zi = 39
                        End If
                        X1 = 2 + (v * zi)
                        game.CustomBitmapObj.DrawUnit(hr, True, f1, X1, a, False, -1, -1, -1, False, -1)

                        mzcount += 1
                        mzx(mzcount) = X1
                        mzy(mzcount) = a
                        mznr(mzcount) = hr
                    End If
                Next
            End If

            ' Attacking units come from TempUnitList at y=41, spaced the same way but capped at
            ' 37.
            If game.EditObj.TempUnitList.counter > -1 Then
                cou = game.EditObj.TempUnitList.counter
                'draw attack units
                For v = game.EditObj.TempUnitList.counter To 0 Step -1
                    hr = game.EditObj.TempUnitList.unr(v)
                    If game.HandyFunctionsObj.CanWeSeeUnit(hr, game.Data.Turn) > 0 Then
                        a = 41


                        zi = Int(170 / (cou + 1))
                        If zi > 37 Then
                            zi = 37
                        End If
                        X1 = 2 + (v * zi)
                        game.CustomBitmapObj.DrawUnit(hr, True, f1, X1, a, False, -1, -1, -1, False, -1)

                        mzcount += 1
                        mzx(mzcount) = X1
                        mzy(mzcount) = a
                        mznr(mzcount) = hr
                    End If
                Next
            End If
        End If

        If Not IsNothing(f1) Then
            f1.Dispose()
            f1 = Nothing
        End If

        Return OwnBitmap


    End Function


    ''' <summary>
    ''' Returns the unit number of the last-recorded unit whose 37-pixel box holds the point, or -1.
    ''' These x and y parameters hide the hex coordinate fields.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim a As Integer


        If mzcount > -1 Then
            For a = mzcount To 0 Step -1
                If x > mzx(a) And y > mzy(a) And x < mzx(a) + 37 And y < mzy(a) + 37 Then
                    Return mznr(a)
                End If
            Next
            Return -1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Draws a bitmap from BitmapStore onto OwnBitmap through DrawMod.Draw, passing 0.3 for the
    ''' first three factors and 1 for the last.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim f1 As Graphics
        f1 = Graphics.FromImage(Me.OwnBitmap)

        Dim tempbitmap As Bitmap
        tempbitmap = BitmapStore.GetBitmap(CInt(OwnBitmapNr), 0)
        DrawMod.Draw(f1, tempbitmap, 0, 0, 0.3, 0.3, 0.3, 1)
        f1.Dispose()

        Return OwnBitmap

    End Function
End Class
