''' <summary>
''' A one-line text field. Refresh feeds it typed keys (EditObj.TextInputString): each character
''' is appended up to tMaxLength, a backspace (character 8) removes the last one; tUpper turns the
''' text to capitals. GetText returns it. The window marks the field being typed into by setting
''' Descript to "select", which draws a cursor and a light frame.
''' </summary>
Public Class InputTextClass
    Inherits SubPartClass
    Dim OwnText As String
    Dim OwnFont As Font
    Dim Upper As Boolean
    Dim MaxLength As Integer
    Dim Frame As Boolean
    Dim BackAlpha As Integer

    ''' <summary>tFrame draws a frame round the field; tBackAlpha is the darkness of its backing.</summary>
    Public Sub New(ByVal ttext As String, ByVal tfont As Font, ByVal tw As Integer, ByVal th As Integer, ByVal tUpper As Boolean, ByVal tMaxLength As Integer, ByVal tFrame As Boolean, ByVal tBackAlpha As Integer)
        MyBase.New(tw, th)
        OwnText = ""
        OwnFont = tfont
        Upper = tUpper
        MaxLength = tMaxLength
        Frame = tFrame
        BackAlpha = tBackAlpha
        Refresh(ttext)
    End Sub

    Public Overrides Sub Refresh(ByVal tText As String)
        If IsNothing(tText) Then Exit Sub
        For Each c As Char In tText
            If c = ChrW(8) Then
                If OwnText.Length > 0 Then OwnText = OwnText.Substring(0, OwnText.Length - 1)
            ElseIf OwnText.Length < MaxLength Then
                OwnText = OwnText & c
            End If
        Next
        If Upper Then OwnText = UCase(OwnText)
    End Sub

    Public Overrides Function GetText() As String
        Return OwnText
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        Dim selected As Boolean = (Descript = "select")
        g.Clear(Color.Transparent)
        DrawBlock(g, 0, 0, w, h, 0, 0, 0, BackAlpha)
        If Frame Or selected Then
            Dim c As Color = TGame.BradatroCol3
            If selected Then c = Color.White
            DrawRectangle(g, 0, 0, w - 1, h - 1, c.R, c.G, c.B, c.A, 1)
        End If
        Dim s As String = OwnText
        If selected Then s = s & "_"
        Dim sz As SizeF = g.MeasureString(s, OwnFont)
        DrawTextColouredBradatro(g, s, OwnFont, 6, CInt((h - sz.Height) / 2), Color.White, False)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
