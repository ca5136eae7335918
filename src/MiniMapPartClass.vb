''' <summary>
''' The whole map small (made once by CustomBitmapClass.MakeMiniMap) with a frame round the part
''' the map view shows. A click centres the view (game.CornerX, CornerY) on the hex clicked and
''' returns 1.
''' </summary>
Public Class MiniMapPartClass
    Inherits SubPartClass
    Dim game As GameClass
    Dim mini As Bitmap
    Dim ViewW As Integer
    Dim ViewH As Integer

    ''' <summary>
    ''' tShowUnits, tShowFog and tShowOwner are passed on to MakeMiniMap; tViewW by tViewH is the
    ''' size of the map view in pixels (-1: the screen). The later arguments are taken as the
    ''' history screen passes them.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal tShowOwner As Boolean, ByVal tw As Integer, ByVal th As Integer, ByVal tShowUnits As Boolean, ByVal tShowFog As Boolean, Optional ByVal tViewW As Integer = -1, Optional ByVal tViewH As Integer = -1, Optional ByVal i9 As Integer = 0, Optional ByVal tRegime As Integer = -1, Optional ByVal b11 As Boolean = False, Optional ByVal i12 As Integer = -1, Optional ByVal b13 As Boolean = False, Optional ByVal b14 As Boolean = False)
        MyBase.New(tw, th)
        game = tgame
        ViewW = If(tViewW = -1, game.ScreenWidth, tViewW)
        ViewH = If(tViewH = -1, game.ScreenHeight, tViewH)
        mini = New Bitmap(tw, th, Imaging.PixelFormat.Format32bppPArgb)
        mini.SetResolution(DPIx, DPIy)
        game.CustomBitmapObj.MakeMiniMap(mini, tw, th, tShowUnits, tShowFog, tShowOwner)
    End Sub

    Public Overrides Sub SubDispose()
        If Not IsNothing(mini) Then mini.Dispose()
        mini = Nothing
    End Sub

    ''' <summary>Hex columns and rows the map view shows at the current zoom.</summary>
    Function ViewCols() As Integer
        Return CInt(ViewW / (53 * 2 ^ game.EditObj.Zoom))
    End Function

    Function ViewRows() As Integer
        Return CInt(ViewH / (48 * 2 ^ game.EditObj.Zoom))
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim mp As MapClass = game.Data.MapObj(game.EditObj.MapSelected)
        ' Hex columns and rows in pixels, as MakeMiniMap lays them out.
        Dim fx As Single = OwnBitmap.Width / (mp.MapWidth + 1)
        Dim fy As Single = CSng(OwnBitmap.Height / (mp.MapHeight + 1.5))
        g.Clear(Color.Black)
        DrawSimple(g, mini, 0, 0)
        DrawRectangle(g, CInt(game.CornerX * fx), CInt(game.CornerY * fy), CInt(ViewCols() * fx), CInt(ViewRows() * fy), 255, 255, 255, 255, 1)
        g.Dispose()
        Return OwnBitmap
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim mp As MapClass = game.Data.MapObj(game.EditObj.MapSelected)
        game.CornerX = Math.Max(0, CInt(Int(x * (mp.MapWidth + 1) / OwnBitmap.Width)) - ViewCols() \ 2)
        game.CornerY = Math.Max(0, CInt(Int(y * (mp.MapHeight + 1.5) / OwnBitmap.Height)) - ViewRows() \ 2)
        Return 1
    End Function
End Class
