''' <summary>
''' A scripted (user defined) screen part: the DynamicData page of ttext drawn as DynamicArea
''' draws it, and each option element in its box as DynamicArea draws a text element (its title,
''' its text and its cost when above 0). A click on an option element the regime whose turn it is
''' can pay (optionpp up to its ResPts) takes the cost from ResPts and returns the event that
''' option runs (0 for none, or for an option it cannot pay).
''' </summary>
Public Class UDSPartClass
    Inherits DynamicArea
    Dim game As GameClass

    ''' <summary>
    ''' talwaysBlockScrollBar, tJustCheckHeight and tUseActualWidth are DynamicArea's; the last
    ''' three flags are passed False by every caller.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tTexty As String, ByRef tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal talwaysBlockScrollBar As Boolean, ByVal tJustCheckHeight As Boolean, ByVal tUseActualWidth As Boolean, ByVal b11 As Boolean, ByVal b12 As Boolean, ByVal b13 As Boolean)
        MyBase.New(tgame, Math.Max(1, twidth), Math.Max(1, theight), tTexty, tbackbitmap, bbx, bby, talwaysBlockScrollBar, tJustCheckHeight, tUseActualWidth)
        game = tgame
    End Sub

    Public Overrides Function Paint() As Bitmap
        MyBase.Paint()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim dat As New DynamicData(texty)
        For i As Integer = 0 To dat.elementCounter
            With dat.element(i)
                If .type <> DynamicType.OptionField Then Continue For
                Dim s As String = .optiontitle & vbNewLine & .optiontext & If(.optionpp > 0, vbNewLine & .optionpp & "PP", "")
                Dim dynfont As Integer = game.AddDynFont(.fontName, .fontSize, .fontStyle)
                Dim area As New TextAreaClass2(game, .w, .h / .lineHeight, game.DynFont(dynfont), s, .lineHeight, Nothing, -1, -1, True, True, , .center, .color.R, .color.G, .color.B, .color.A, , True, , True)
                g.DrawImage(area.Paint(), .x, .y)
            End With
        Next
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>The height the page needs (DynamicArea.DoJustCheckHeight, and the lowest edge of its options); callers pass b False.</summary>
    Public Overloads Function DoJustCheckHeight(ByVal b As Boolean) As Integer
        Dim dat As New DynamicData(texty)
        Dim best As Integer = DoJustCheckHeight()
        For i As Integer = 0 To dat.elementCounter
            If dat.element(i).type = DynamicType.OptionField Then best = Math.Max(best, dat.element(i).y + dat.element(i).h)
        Next
        Return best
    End Function

    ''' <summary>The width the page needs: the furthest right edge of its elements.</summary>
    Public Function DoJustCheckWidth() As Integer
        Dim dat As New DynamicData(texty)
        Dim best As Integer = 0
        For i As Integer = 0 To dat.elementCounter
            best = Math.Max(best, dat.element(i).x + dat.element(i).w)
        Next
        Return best
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If MyBase.Click(x, y, b) = -1 Then Return -1
        Dim dat As New DynamicData(texty)
        For i As Integer = 0 To dat.elementCounter
            With dat.element(i)
                If .type = DynamicType.OptionField And x >= .x And x < .x + .w And y >= .y And y < .y + .h Then
                    If .optionpp > game.Data.RegimeObj(game.Data.Turn).ResPts Then Return 0
                    game.Data.RegimeObj(game.Data.Turn).ResPts -= .optionpp
                    Return .optionevent
                End If
            End With
        Next
        Return 0
    End Function
End Class
