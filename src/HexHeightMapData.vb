''' <summary>
''' Height data of one hex and its six neighbours (index 1..6) for drawing the height map:
''' its height, the contour lines it shows (lineHeightLevel 1..maxLines, -999 = none) and on which
''' sides a river lowers the ground (riverHeightApplied, HexRiverHeight).
''' </summary>
Public Class HexHeightMapData
    Public cHeight As Integer
    Public seaHex As Boolean
    Public maxLines As Integer
    Public lineHeightLevel() As Integer = {0, -999, -999, -999}
    Public neighbourCoord(6) As Coordinate
    Public neighbourHeight(6) As Integer
    Public riverHeightApplied(6) As Integer
    Public HexRiverHeight(9) As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal forInteriorSea As Boolean)
        ' DrawHeightMap builds one for every neighbour, also those off the map edge: those stay flat with no lines.
        If x < 0 Or y < 0 Or x > tgame.Data.MapObj(map).MapWidth Or y > tgame.Data.MapObj(map).MapHeight Then Exit Sub
        Dim hex As HexClass = tgame.Data.MapObj(map).HexObj(x, y)
        seaHex = tgame.Data.LandscapeTypeObj(hex.LandscapeType).IsSea
        If seaHex And forInteriorSea Then
            If tgame.Data.LandscapeTypeObj(hex.LandscapeType).Interior Then seaHex = False
        End If
        cHeight = hex.HeightLevel
        Dim lowest As Integer = cHeight
        For c As Integer = 1 To 6
            neighbourCoord(c) = tgame.HandyFunctionsObj.HexNeighbour(x, y, map, c)
            neighbourHeight(c) = cHeight
            If neighbourCoord(c).onmap Then neighbourHeight(c) = tgame.Data.MapObj(neighbourCoord(c).map).HexObj(neighbourCoord(c).x, neighbourCoord(c).y).HeightLevel
            If hex.RiverType(c - 1) > -1 Then
                HexRiverHeight(c) = tgame.Data.RiverTypeObj(hex.RiverType(c - 1)).GetRiverHeight(tgame, x, y, c - 1)
                If HexRiverHeight(c) > 0 Then riverHeightApplied(c) = 1
            End If
            lowest = Math.Min(lowest, neighbourHeight(c))
        Next
        ' One contour line per level the ground drops to the lowest neighbour, at most three.
        maxLines = Math.Min(3, cHeight - lowest)
        For h As Integer = 1 To 3
            If h <= maxLines Then lineHeightLevel(h) = cHeight - h
        Next
    End Sub
End Class
