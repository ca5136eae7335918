Imports System.Runtime.InteropServices

Public Class ATTextPartClass
    Inherits SubPartClass
    Dim OwnFont As Font
    Dim OwnText As String
    Dim CenterIt As Boolean
    Dim OColor As Integer
    Dim BlackBack As Boolean
    Dim Outline As Boolean
    Dim progress As Integer
    Dim Bradatro As Boolean

    ''' <summary>
    ''' A tProgress of -1 or lower means no progress bar is drawn, since Paint only draws one when
    ''' progress is above -1.
    ''' </summary>
    Sub New(ByVal txt As String, ByVal f As Font, ByVal w As Integer, ByVal h As Integer, ByVal tcenterit As Boolean, Optional ByVal tcolor As Integer = -1, Optional ByVal tDescript As String = "", Optional ByVal tBlackBack As Boolean = False, Optional ByVal toutline As Boolean = False, Optional ByVal tProgress As Integer = -1, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(w, h)
        OwnFont = f
        Bradatro = tBradatro
        CenterIt = tcenterit
        OwnText = txt
        OColor = tcolor
        Descript = tDescript
        BlackBack = tBlackBack
        Outline = toutline
        progress = tProgress
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim s As New SizeF

        g = Graphics.FromImage(OwnBitmap)
        s = g.MeasureString(OwnText, OwnFont)

        Dim x As Integer
        Dim y As Integer

        ' Text wider than the bitmap keeps x and y at 0, so it is drawn from the top-left corner.
        If s.Width > OwnBitmap.Width Then
        Else
            ' Without CenterIt, x stays 0 but y is still centred vertically; for example, a
            ' 200-wide bitmap and 120-wide text give x = 40.
            If CenterIt = True Then
                x = Int((OwnBitmap.Width - s.Width) / 2)
            End If
            y = Int((OwnBitmap.Height - s.Height) / 2)
        End If

        s = New SizeF

        If BlackBack Then
            ' The bar's width scales with progress as a percentage, so progress 25 on a 200-wide
            ' bitmap fills 50 pixels with translucent red.
            If Bradatro = False Then
                DrawBlock(g, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1, TGame.VicColor4.R, TGame.VicColor4.G, TGame.VicColor4.B, TGame.VicColor4.A)
                If progress > -1 Then
                    DrawBlock(g, 0, 0, OwnBitmap.Width * (progress / 100), OwnBitmap.Height - 1, 255, 0, 0, 105)
                End If
            Else
                ' Here the bar is inset 5 pixels on each side, so progress 50 on a 200-wide bitmap
                ' gives (200 - 10) * 0.5 = 95 pixels, and the frame is drawn after it.
                If progress > -1 Then
                    DrawBlock(g, 5, 5, (OwnBitmap.Width - 10) * (progress / 100), OwnBitmap.Height - 10 - 1, 255, 0, 0, 105)
                End If
                DrawFrame(OwnBitmap, OwnBitmap, g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, -1, -1)
            End If
        End If
        ' The text is drawn last so it sits above any background and bar.
        DrawTextVic2(g, OwnText, OwnFont, x, y, TGame.VicColor2, TGame.VicColor2Shade)

        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function
End Class
