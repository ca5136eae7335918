''' <summary>
''' A part of a window (button, list, text area, map...). It draws itself into OwnBitmap, which
''' the window copies to the part's place. The Overridable members do nothing here; each kind of
''' part overrides the ones it answers to.
''' </summary>
Public Class SubPartClass
    Inherits MouseRegionsClass
    Public OwnBitmap As Bitmap
    ''' <summary>Tooltip text of the part; DescriptInfo may set it for the point under the mouse.</summary>
    Public Descript As String = ""
    ''' <summary>The part wants mouse moves (MouseMove) while the mouse is over it.</summary>
    Public MouseOver As Boolean
    ''' <summary>A scroll drag is in progress; the window keeps sending moves until mouse up.</summary>
    Public Scroller As Boolean
    ''' <summary>The window background under the part (SaveBack), painted again by RestoreBack.</summary>
    Dim SavedBack As Bitmap

    Public Sub New(ByVal tw As Integer, ByVal th As Integer)
        Resize(tw, th)
    End Sub

    Public Sub Resize(ByVal tw As Integer, ByVal th As Integer)
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose()
        OwnBitmap = New Bitmap(Math.Max(1, tw), Math.Max(1, th), Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
    End Sub

    Public Sub Clear()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Keeps a copy of the part-sized area at bbx, bby of the window bitmap the part sits on, so
    ''' RestoreBack can put the background back on every paint. Nothing is kept without a bitmap.
    ''' </summary>
    Protected Sub SaveBack(ByVal tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer)
        If IsNothing(tbackbitmap) Then Exit Sub
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        SavedBack = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        SavedBack.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics = Graphics.FromImage(SavedBack)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        g.DrawImage(tbackbitmap, New Rectangle(0, 0, w, h), New Rectangle(bbx, bby, w, h), GraphicsUnit.Pixel)
        g.Dispose()
    End Sub

    ''' <summary>Puts the saved background back, or clears to transparent without one.</summary>
    Protected Sub RestoreBack(ByVal g As Graphics)
        If IsNothing(SavedBack) Then
            g.Clear(Color.Transparent)
        Else
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, SavedBack, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
    End Sub

    Public Sub Dispose()
        SubDispose()
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose() : OwnBitmap = Nothing
        If Not IsNothing(SavedBack) Then SavedBack.Dispose() : SavedBack = Nothing
    End Sub

    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    ''' <summary>The highlighted look, shown while the mouse is over a part added with overlay.</summary>
    Public Overridable Function PaintOverlay() As Bitmap
        Return Paint()
    End Function

    Public Overridable Sub SubDispose()
    End Sub

    ''' <summary>Returns -1 when the click changed nothing, else a value the window reads.</summary>
    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return -1
    End Function

    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        Return -1
    End Function

    ''' <summary>True when the move changed the part, so it must be repainted.</summary>
    Public Overridable Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return False
    End Function

    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return MouseMove(x, y)
    End Function

    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub

    Public Overridable Sub DescriptInfo(ByVal ix As Integer, ByVal iy As Integer)
    End Sub

    ''' <summary>Wheel turns waiting in EditObj.MouseWheel; True when the part used them.</summary>
    Public Overridable Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer, ByRef tWindow As WindowClass) As Boolean
        Return False
    End Function

    Public Overridable Function GetSelect() As Integer
        Return -1
    End Function

    Public Overridable Function GetText() As String
        Return ""
    End Function

    Public Overridable Sub Refresh(ByVal tListObj As ATListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    End Sub

    Public Overridable Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    End Sub

    Public Overridable Sub Refresh(ByVal tText As String)
    End Sub

    Public Overridable Sub Refresh(ByVal tListObj As StringListClass, ByVal tSelRow As Integer, ByVal tSelCol As Integer)
    End Sub

    Public Overridable Function HeightUsed() As Integer
        Return 0
    End Function

    Public Overridable Sub ShiftUp()
    End Sub

    Public Overridable Sub ShiftDown()
    End Sub

    Public Overridable Sub ShiftLeft()
    End Sub

    Public Overridable Sub ShiftRight()
    End Sub

    ''' <summary>The hex under the point, for map parts.</summary>
    Public Overridable Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Return New Coordinate
    End Function

    ''' <summary>Repaints one hex of a map part.</summary>
    Public Overridable Sub PaintCoordinate(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal alpha As Integer, Optional ByVal tbmp As Bitmap = Nothing)
    End Sub
End Class
