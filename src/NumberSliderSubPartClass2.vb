' A horizontal number slider 40 pixels tall: the top 20-pixel row shows prefix, value and suffix,
' and the bottom row holds a track with a thumb and two step buttons at each end. Click sends
' presses on the bottom row either to a step (ten small changes on outer buttons, one on inner
' ones) or to a direct jump on the track, which also arms dragging. MouseMove then follows the
' pointer and HandleMouseUp commits the value and clears both drag flags. Paint redraws from
' curval, optionally over a saved piece of a background bitmap.
Imports System.Drawing
Imports System.Windows.Forms
Imports WindowsApplication1.DrawMod
Imports System.Math
Public Class NumberSliderSubPartClass2
	Inherits SubPartClass
	Private OwnFont As Font
	Private Width As Integer
	Private prefix, suffix As String
	Private minval As Integer
	Private maxval As Integer
	Private curval As Integer
	Private smallchange As Integer
	Private game As GameClass
	Private bx, by As Integer
	Private backbitmap As Bitmap
	Private clickscroll As Integer
	Private Bradatro As Boolean
	Public Overrides Sub SubDispose()
		If Not IsNothing(backbitmap) Then
			backbitmap.Dispose()
			backbitmap = Nothing
		End If
	End Sub

	''' <summary>
	''' When a background is given, the region at (bbx, bby) the size of OwnBitmap is copied with
	''' SourceCopy, so its alpha is taken as is; Paint restores this copy first. The systemfont flag
	''' picks VicFont3 either way.
	''' </summary>
	Public Sub New(tgame As GameClass, tprefix As String, tsuffix As String, twidth As Integer, tminval As Integer, tmaxval As Integer, startval As Integer, Optional systemfont As Boolean = False, Optional tsmallchange As Integer = 1, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional bbx As Integer = -1, Optional bby As Integer = -1, Optional tBradatro As Boolean = False)
		MyBase.New(twidth, 40)
		Width = twidth
		prefix = tprefix
		minval = tminval
		maxval = tmaxval
		curval = startval
		suffix = tsuffix
		Bradatro = tBradatro
		If Not IsNothing(tbackbitmap) Then
			backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
			backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
			Dim g As Graphics = Graphics.FromImage(backbitmap)
			g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
			g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), _
						 New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
			g.CompositingMode = Drawing2D.CompositingMode.SourceOver
			g.Dispose()
		End If
		bx = bbx
		by = bby
		smallchange = tsmallchange
		game = tgame
		If tBradatro Then
			OwnFont = game.BradatroFont7
		Else
			If systemfont = False Then
				OwnFont = game.VicFont3
			Else
				OwnFont = game.VicFont3
			End If
		End If
	End Sub

	Public Overrides Function Paint() As Bitmap
		Dim g As Graphics
		g = Graphics.FromImage(OwnBitmap)
		If Not IsNothing(backbitmap) Then
			g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
			DrawSimple(g, backbitmap, 0, 0)
			g.CompositingMode = Drawing2D.CompositingMode.SourceOver
		End If
		Dim skip As Boolean = False
		' A positive rule value skips the translucent black band behind the label.
		If TGame.Data.RuleVar(839) > 0 Then
			skip = True
		End If
		If skip Then
		Else
			DrawBlock(g, 0, 0, Width, 20, 0, 0, 0, 128)
		End If
		If TGame.Data.Product = 7 Then
			DrawBlock(g, 0, 20, Width, 20, 65, 40, 20, 255)
		Else
			DrawBlock(g, 0, 20, Width, 20, 50, 70, 125, 255)
		End If
		Dim pos As Integer
		' Usable track length is Width minus 91. With Width 291, r is 200; curval 50 of maxval 100
		' gives pos 100, minus 11 is 89, so the thumb is drawn at x 129.
		Dim r As Integer = Width - 91
		If maxval > 0 Then
			pos = Int((curval / maxval) * r)
		Else
			pos = r
		End If
		pos -= 11
		If pos < 0 Then pos = 0
		DrawSimple(g, BitmapStore.GetBitmap(game.VSLIDER, 0), 40 + pos, 20)
		DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT, 0), 20, 20)
		DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT, 0), Width - 40, 20)
		DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT2, 0), 0, 20)
		DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT2, 0), Width - 20, 20)
		If Bradatro Then
			Dim t$ = UCase(prefix & Str(curval) & suffix)
			Dim w As SizeF = New SizeF()
			w = g.MeasureString(t, game.BradatroFont4)
			' Centres the upper-cased label horizontally.
			Dim px As Integer = (Width - w.Width) / 2
			DrawTextColouredBradatro(g, t, game.BradatroFont4, px, 2, Color.White, False)
		Else
			DrawTextVic2(g, prefix & Str(curval) & suffix, OwnFont, 2, 3, game.VicColor2, game.VicColor2Shade)
		End If
		If Not IsNothing(g) Then
			g.Dispose()
			g = Nothing
		End If
		Return OwnBitmap
	End Function

	Public Overrides Function HandleMouseUp(x As Integer, y As Integer) As Integer
		' Commits only after a track press armed dragging; any other mouse-up returns -1.
		If Scroller Or clickscroll = 1 Then
			' Inverse of the Paint mapping: with Width 291 and maxval 100, x 140 gives 50. The
			' value is then floored to a multiple of smallchange (52 becomes 50 for step 5) and
			' clamped, so x left of 40 yields minval.
			curval = Int(((x - 40) / (Width - 91)) * maxval)
			If (curval Mod smallchange) > 0 Then curval -= (curval Mod smallchange)
			If curval < minval Then curval = minval
			If curval > maxval Then curval = maxval
			Scroller = False
			clickscroll = 0
			Return curval
		Else
			Return -1
		End If
	End Function

	Public Overrides Function MouseMove(x As Integer, y As Integer) As Boolean
		If clickscroll = 1 Then
			clickscroll = 1
			' Same mapping as HandleMouseUp, applied live while dragging.
			curval = Int(((x - 40) / (Width - 91)) * maxval)
			If (curval Mod smallchange) > 0 Then curval -= (curval Mod smallchange)
			If curval < minval Then curval = minval
			If curval > maxval Then curval = maxval
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Only the left button changes the value, but any click still clamps it and cancels a drag.
	''' Clicks in the label row (y up to 20) change nothing.
	''' </summary>
	Public Overrides Function Click(x As Integer, y As Integer, Optional b As Integer = 1) As Integer
		Dim oldcheck As Integer = curval
		clickscroll = 0
		' Zones: x below 20 outer left, 20 to 39 inner left, above Width-40 up to Width-20 inner
		' right, beyond that outer right; the rest is track.
		If y > 20 Then
			If x < 20 Then
				If b = eMouseButton.Left Then
					curval -= (10 * smallchange)
				End If
				If minval > curval Then curval = minval
			ElseIf x < 40 Then
				If b = eMouseButton.Left Then
					curval -= smallchange
				End If
				If minval > curval Then curval = minval
			ElseIf x > Width - 40 And x <= Width - 20 Then
				If b = eMouseButton.Left Then
					curval += smallchange
				End If
				If curval > maxval Then curval = maxval
			ElseIf x > Width - 20 Then
				If b = eMouseButton.Left Then
					curval += (10 * smallchange)
					' Stepping ten from 1 would land on 11 (or 101 with step 10), so it snaps to
					' the round number.
					If oldcheck = 1 And curval = 11 Then
						curval = 10
					End If
					If oldcheck = 1 And curval = 101 Then
						curval = 100
					End If
				End If
				If curval > maxval Then curval = maxval
			Else
				' Arms drag mode so MouseMove and HandleMouseUp act on later events.
				clickscroll = 1
				Scroller = True
				curval = Int(((x - 40) / (Width - 91)) * maxval)
				If (curval Mod smallchange) > 0 Then curval -= (curval Mod smallchange)
			End If
		End If
		If curval < minval Then curval = minval
		If curval > maxval Then curval = maxval
		Return curval
	End Function

End Class
