' Shades the edges of a land hex where it borders sea, using the sea neighbour's height level to
' pick a tint and opacity. DrawHeightMapLate first returns early for a disabled height map, a sea
' hex or a blacked-out hex. It then builds a ten-entry colour and alpha table, from defaults or a
' rule-selected string list. Finally it checks the six neighbours and draws one tinted shadow
' sprite for each qualifying sea neighbour.
Partial Public Class CustomBitmapClass
    Private game As GameClass
    Private g2 As Drawing.Graphics
    Private g3 As Drawing.Graphics
    Private tmpbmp2 As Bitmap
    Private tmpbmp2b As Bitmap
    Private tmpbmp3 As Bitmap
    Public stdFont1 As Font
    Public stdFont2 As Font
    Public Stdfont3 As Font
    Public Stdfont4 As Font
    Public stdFont1b As Font
    Public tempHex As Bitmap
    Public tempHexSmall As Bitmap
    Public tempHexMed As Bitmap
    Public tempHexBig As Bitmap


#Region ""

    Public Sub DrawHeightMapLate(ByRef useg As System.Drawing.Graphics, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer)


        ' Returns before any lookup, so nothing is drawn when the game disables height maps.
        If game.AllowHeightMap = False Then Exit Sub

        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim lastcolor As Integer
        Dim thiscolor As Integer
        Dim thiscode As Integer
        Dim m As Integer
        Dim n As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tx2 As Integer
        Dim ty2 As Integer

        Dim xsprite1 As Integer
        Dim ysprite1 As Integer
        Dim xsprite2 As Integer
        Dim ysprite2 As Integer
        Dim ha As Integer
        Dim ht As Integer
        Dim u As Integer
        Dim xpos(9) As Single
        Dim ypos(9) As Single
        Dim npos As Integer
        Dim xpos2(9) As Single
        Dim ypos2(9) As Single
        Dim npos2 As Integer
        Dim v As Integer
        Dim w As Integer
        Dim wstring As Integer

        ' Only land hexes get shading, because the shadows come from neighbouring sea hexes.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
            Exit Sub
        End If

        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).BlackedOut = True Then
            Exit Sub
        End If


        Dim bluevals(9) As Single
        Dim greenvals(9) As Single
        Dim redvals(9) As Single
        Dim alphavalue(9) As Integer
        Dim numbervals As Integer

        numbervals = 0
        ' Default ramp: alpha falls by 10 per index, while colours stay 0 (black) unless a string
        ' list overrides them.
        alphavalue(0) = 90
        alphavalue(1) = 80
        alphavalue(2) = 70
        alphavalue(3) = 60

        alphavalue(4) = 50
        alphavalue(5) = 40
        alphavalue(6) = 30
        alphavalue(7) = 20
        alphavalue(8) = 10
        alphavalue(9) = 0
        lastcolor = 0
        thiscolor = 9
        thiscode = -1

        ' A positive RuleVar(416) names a string list whose rows replace the default colours and
        ' alphas.
        If game.Data.RuleVar(416) > 0 Then
            thiscode = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(416)))
        End If


        If thiscode > -1 Then

            ' Row i is stored at index 9 - i, and the neighbour index below is 9 - HeightLevel, so
            ' row i tints sea at height level i.
            For i = 0 To (game.Data.StringListObj(thiscode).Length)
                h = i
                h = 9 - i
                redvals(h) = (Val(game.Data.StringListObj(thiscode).Data(i, 0)) / 255)
                greenvals(h) = (Val(game.Data.StringListObj(thiscode).Data(i, 1)) / 255)
                bluevals(h) = (Val(game.Data.StringListObj(thiscode).Data(i, 2)) / 255)
                alphavalue(h) = CInt(Val(game.Data.StringListObj(thiscode).Data(i, 3)))
            Next

        End If

        ' Sprite cell size follows zoom: 0 gives 64x48, -1 gives 32x24, and any other value gives
        ' 128x96.
        If Zoom = 0 Then
            ha = 64
            ht = 48
        ElseIf Zoom = -1 Then
            ha = 32
            ht = 24
        Else
            ha = 128
            ht = 96

        End If


           ' Each direction 1 to 6 uses column i - 1 of sprite row 11, so each neighbour gets its
           ' own shadow piece.
           For i = 1 To 6

                Dim p As Coordinate

                p = game.HandyFunctionsObj.HexNeighbour(cx, cy, OrientationLayout.Pointy, i)

                If p.onmap = True Then
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(p.x, p.y).LandscapeType).IsSea = True Then

                        ' Example: HeightLevel 2 gives x = 7, whose default alpha is 20, so the
                        ' shadow is drawn at 20/255 opacity, about 8 percent.
                        x = 9 - game.Data.MapObj(0).HexObj(p.x, p.y).HeightLevel

                        If alphavalue(x) > 0 Then

                            xsprite1 = i - 1
                            ysprite1 = 11


                        ' Alpha is converted from 0–255 to a 0–1 fraction, and each piece is drawn
                        ' at the same target cell (tx, ty).
                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(xsprite1 * ha, ysprite1 * ht, ha, ht), _
                                                  New Rectangle(tx, ty, ha, ht), redvals(x), greenvals(x), bluevals(x), (alphavalue(x) / 255), Nothing)

                        End If
                    End If
                End If


           Next


    End Sub

#End Region

End Class
