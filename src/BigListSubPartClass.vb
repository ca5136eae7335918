''' <summary>
''' A ListSubPartClass with 32-pixel rows for the message options. An item reads
''' "title#text#cost": the title with the text under it and the cost at the right.
''' </summary>
Public Class BigListSubPartClass
    Inherits ListSubPartClass

    Public Sub New(ByVal tListobj As ListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        ' All arguments pass through unchanged except the last three, which this class fixes.
        MyBase.New(tListobj, tlistsize, twidth, tlistselect, tgame, systemfont, tHeader, tHeaderCenter, tHighlight, tTop, tShowPair, tValueWidth, tdotopandbottom, tbackbitmap, bbx, bby, True, tgame.BradatroFont4, 32)
    End Sub

    Protected Overrides Sub DrawItem(ByVal g As Graphics, ByVal n As Integer, ByVal y As Integer, ByVal w As Integer)
        ' An item "Attack#Hits one unit#5" draws "Attack" at y+1, "Hits one unit" in smaller grey
        ' at y+17 and "5" at the right. A name without "#" draws only the title. Parts after the
        ' third are ignored.
        Dim p() As String = Split(ListObj.ListName(n), "#")
        DrawTextColouredBradatro(g, p(0), OwnFont, 6, y + 1, TextColor, False)
        If p.Length > 1 Then DrawTextColouredBradatro(g, p(1), game.BradatroFont8, 6, y + 17, Color.LightGray, False)
        ' The cost's x is w - 6 minus its measured width, so the text ends 6 pixels from the right
        ' edge, matching the left margin. For example, w 300 and width 20 give x 274.
        If p.Length > 2 Then DrawTextColouredBradatro(g, p(2), OwnFont, w - 6 - CInt(g.MeasureString(p(2), OwnFont).Width), y + 1, TextColor, False)
    End Sub
End Class
