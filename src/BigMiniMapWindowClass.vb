''' <summary>
''' Shows a mini-map sized to the screen minus tminwidth across and tminheight down; with the
''' defaults, a 1920 by 1080 screen gives 1720 by 1080. A single MiniMapPartClass sub-part covers
''' the whole window. DoRefresh repaints it, and HandleMouseClick forwards clicks to it. The click
''' also rebuilds the part with a flag chosen by the mouse button and returns commands (4,39) and
''' (4,53) to the caller.
''' </summary>
Public Class BigMiniMapWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' minheight and minwidth are kept so a rebuilt map part gets the same size as the one made in
    ''' the constructor. MapId always holds the id of the current part.
    ''' </summary>
    Private MapId, minheight, minwidth As Integer
    Private hidden As Boolean

    Public Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200)
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False)
        minheight = tminheight
        minwidth = tminwidth
        hidden = False
        MapId = AddSubPart(New MiniMapPartClass(tGame, True, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, True, True), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, 0)
    End Sub

    Public Overrides Sub DoRefresh()
        ' SubpartNr turns the stored id into a list index. The part is painted first and then
        ' PaintCurrentBitmap is called with the same id.
        SubPartList(SubpartNr(MapId)).Paint()
        PaintCurrentBitmap(MapId)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim addakey As Boolean
        Dim addakeydata As Integer
        Dim newpos As Coordinate
        Dim ReturnValue As New WindowReturnClass
        Dim myplace As New OrderResult
        Dim pos As Coordinate
        Dim helpstr As String
        Dim doneName, doneForce, reorg, newfunds As Integer
        Dim ignore As Boolean
        Dim xold, yold, xnew, ynew, j As Integer
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case MapId
                                xold = game.SelectX : yold = game.SelectY
                                ' The map receives the click in window-local coordinates, which
                                ' equal the part's coordinates because the part sits at (0,0).
                                addakeydata = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                ' Both commands are queued on every map click, whichever button
                                ' was pressed.
                                ReturnValue.AddCommand(4, 39)
                                ReturnValue.AddCommand(4, 53)
                                ' A right click rebuilds the part with the flag False, a left
                                ' click rebuilds it with True, and any other button leaves the
                                ' existing part in place.
                                If b = eMouseButton.Right Then
                                    hidden = False
                                    If MapId > 0 Then RemoveSubPart(MapId)
                                    MapId = AddSubPart(New MiniMapPartClass(DrawMod.TGame, hidden, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight, True, True), 0, 0, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight, 0)
                                End If
                                If b = eMouseButton.Left Then
                                    If hidden = False Then hidden = True
                                    ' The old part is removed before the new one is added, so
                                    ' DoRefresh only ever deals with the one part that MapId
                                    ' names.
                                    If MapId > 0 Then RemoveSubPart(MapId)
                                    MapId = AddSubPart(New MiniMapPartClass(DrawMod.TGame, hidden, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight, True, True), 0, 0, DrawMod.TGame.ScreenWidth - minwidth, DrawMod.TGame.ScreenHeight - minheight, 0)
                                End If
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                        End Select
                    End If
                End If
            Next i
            ReturnValue.SetFlag(False)
            Return ReturnValue
        Else
            ReturnValue.SetFlag(False)
            Return ReturnValue
        End If
    End Function


End Class
