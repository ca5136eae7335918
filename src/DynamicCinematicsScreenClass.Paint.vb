Partial Public Class DynamicCinematicsScreenClass
    ''' <summary>
    ''' Draws the page: its background (type 1 row) and overlays (type 2 rows) fitted to the screen,
    ''' and its popup. A type 3 row of the page is a UDS popup: column 2 its text, column 1 the
    ''' milliseconds after which it closes by itself (0 = until clicked). The popup window is made on
    ''' the page's first render and centred on the screen.
    ''' </summary>
    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)
        Dim dest As New Rectangle(0, 0, Game.ScreenWidth, Game.ScreenHeight)
        If Not IsNothing(fullBmp) Then DrawMod.DrawSimplePart2(g, fullBmp, New Rectangle(0, 0, fullBmp.Width, fullBmp.Height), dest)
        For dc As Integer = 0 To 19
            If Not IsNothing(bmp(dc)) Then DrawMod.DrawSimplePart2(g, bmp(dc), New Rectangle(0, 0, bmp(dc).Width, bmp(dc).Height), dest)
        Next
        If Game.Data.Product >= 7 And Not firstRenderDone Then
            firstRenderDone = True
            Dim sl As StringListClass = Game.Data.StringListObj(Game.HandyFunctionsObj.GetStringListByID(Game.Data.RuleVar(971)))
            For dc As Integer = 0 To sl.Length
                If Val(sl.Data(dc, 0)) = pagenr And Val(sl.Data(dc, 3)) = 3 Then
                    udsW = 0
                    UdsWindow = MessagePopUpScreenClass.NewUdsWindow(Game, sl.Data(dc, 2), udsW, udsH)
                    udsX = (Game.ScreenWidth - udsW) \ 2
                    udsY = (Game.ScreenHeight - udsH) \ 2
                    UdsId = dc + 1
                    udsTv0 = pagenr
                    udsActive = True
                    udsContainsButton = MessagePopUpScreenClass.HasOption(sl.Data(dc, 2))
                    timerMs = CInt(Val(sl.Data(dc, 1)))
                    timerActive = timerMs > 0
                    timerStart = Now
                End If
            Next
        End If
        If udsActive And Not IsNothing(UdsWindow) Then DrawMod.DrawSimple(g, UdsWindow.Paint(), udsX, udsY)
        g.Dispose()
        Return OwnBackground
    End Function
End Class
