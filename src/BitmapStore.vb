Imports System.IO

''' <summary>
''' The game's bitmaps by id (0..Counter). System art is named relative to GameClass.AppPath
''' ("systemgraphics/..."), scenario art relative to AppPath &amp; "graphics/". A file that is
''' missing or unreadable gives a blank 32 x 32 placeholder. "Big" bitmaps (hex sheets) also come
''' at zoom 1 (double size) and zoom -1 (half size), made from the file on first use.
''' </summary>
Public Module BitmapStore
    Public Counter As Integer = -1
    Public tmpFileName() As String = New String(0) {}
    Public tmpIsSystem() As Boolean = New Boolean(0) {}
    Public tmpIsBig() As Boolean = New Boolean(0) {}
    Public simpleByteCacheObj() As SimpleByteCache = New SimpleByteCache(0) {}
    Public simpleByteCacheSet() As Boolean = New Boolean(0) {}
    Dim Bmp() As Bitmap = New Bitmap(0) {}
    Dim BmpZoomIn() As Bitmap = New Bitmap(0) {}
    Dim BmpZoomOut() As Bitmap = New Bitmap(0) {}
    Dim DeleteFlag() As Boolean = New Boolean(0) {}
    Dim Placeholder As Bitmap

    ''' <summary>Registers a file and returns its id; a file already held is shared, not loaded twice.</summary>
    Public Function AddFile(ByVal filename As String, ByVal isSystem As Boolean, ByVal isBig As Boolean, ByVal b4 As Boolean) As Integer
        For i As Integer = 0 To Counter
            If Not IsNothing(Bmp(i)) AndAlso tmpFileName(i) = filename AndAlso tmpIsSystem(i) = isSystem AndAlso tmpIsBig(i) = isBig Then
                DeleteFlag(i) = False
                Return i
            End If
        Next
        Dim nr As Integer = -1
        For i As Integer = 0 To Counter
            If IsNothing(Bmp(i)) Then nr = i : Exit For
        Next
        If nr = -1 Then
            Counter += 1
            nr = Counter
            ReDim Preserve tmpFileName(Counter)
            ReDim Preserve tmpIsSystem(Counter)
            ReDim Preserve tmpIsBig(Counter)
            ReDim Preserve simpleByteCacheObj(Counter)
            ReDim Preserve simpleByteCacheSet(Counter)
            ReDim Preserve Bmp(Counter)
            ReDim Preserve BmpZoomIn(Counter)
            ReDim Preserve BmpZoomOut(Counter)
            ReDim Preserve DeleteFlag(Counter)
        End If
        Store(nr, filename, isSystem, isBig)
        Return nr
    End Function

    ''' <summary>Loads another file into slot nr (or a new slot when nr is not in use) and returns the id to keep.</summary>
    Public Function ReloadFile(ByVal nr As Integer, ByVal filename As String, ByVal isSystem As Boolean, ByVal isBig As Boolean, ByVal b5 As Boolean, ByVal b6 As Boolean) As Integer
        If nr < 0 Or nr > Counter OrElse IsNothing(Bmp(nr)) Then Return AddFile(filename, isSystem, isBig, False)
        DropBitmaps(nr)
        Store(nr, filename, isSystem, isBig)
        Return nr
    End Function

    Sub Store(ByVal nr As Integer, ByVal filename As String, ByVal isSystem As Boolean, ByVal isBig As Boolean)
        tmpFileName(nr) = filename
        tmpIsSystem(nr) = isSystem
        tmpIsBig(nr) = isBig
        DeleteFlag(nr) = False
        simpleByteCacheObj(nr) = Nothing
        simpleByteCacheSet(nr) = False
        Dim path As String = (filename & "").Replace("\", "/")
        If Not isSystem Then path = "graphics/" & path
        Bmp(nr) = LoadBitmap(DrawMod.TGame.AppPath & path)
    End Sub

    Sub DropBitmaps(ByVal nr As Integer)
        If Not IsNothing(Bmp(nr)) Then Bmp(nr).Dispose() : Bmp(nr) = Nothing
        If Not IsNothing(BmpZoomIn(nr)) Then BmpZoomIn(nr).Dispose() : BmpZoomIn(nr) = Nothing
        If Not IsNothing(BmpZoomOut(nr)) Then BmpZoomOut(nr).Dispose() : BmpZoomOut(nr) = Nothing
    End Sub

    ''' <summary>Frees slot nr; its id may be given to the next new file.</summary>
    Public Sub RemoveBitmapNr(ByVal nr As Integer)
        If nr < 0 Or nr > Counter Then Exit Sub
        DropBitmaps(nr)
        tmpFileName(nr) = ""
        simpleByteCacheObj(nr) = Nothing
        simpleByteCacheSet(nr) = False
    End Sub

    ''' <summary>Marks all scenario art; what is not registered again before DeleteFlaggedBitmaps is freed.</summary>
    Public Sub FlagForDelete()
        For i As Integer = 0 To Counter
            DeleteFlag(i) = Not tmpIsSystem(i)
        Next
    End Sub

    Public Sub DeleteFlaggedBitmaps()
        For i As Integer = 0 To Counter
            If DeleteFlag(i) Then RemoveBitmapNr(i) : DeleteFlag(i) = False
        Next
    End Sub

    ''' <summary>A 32bpp copy of the image file (the file is not kept open), or a blank placeholder.</summary>
    Public Function LoadBitmap(ByVal path As String) As Bitmap
        Try
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                Using img As Image = Image.FromStream(fs)
                    Dim b As New Bitmap(img.Width, img.Height, Imaging.PixelFormat.Format32bppPArgb)
                    b.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                    Dim g As Graphics = Graphics.FromImage(b)
                    g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height))
                    g.Dispose()
                    Return b
                End Using
            End Using
        Catch
            Return NewBlank(32, 32)
        End Try
    End Function

    Function NewBlank(ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim b As New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        b.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Return b
    End Function

    ''' <summary>The bitmap of id nr at zoom 0, 1 (double) or -1 (half); the placeholder for an unknown id.</summary>
    Public Function GetBitmap(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Bitmap
        If nr < 0 Or nr > Counter OrElse IsNothing(Bmp(nr)) Then
            If IsNothing(Placeholder) Then Placeholder = NewBlank(32, 32)
            Return Placeholder
        End If
        If zoom = 0 Or Not tmpIsBig(nr) Then Return Bmp(nr)
        If zoom > 0 Then
            If IsNothing(BmpZoomIn(nr)) Then BmpZoomIn(nr) = Zoomed(Bmp(nr), 2)
            Return BmpZoomIn(nr)
        End If
        If IsNothing(BmpZoomOut(nr)) Then BmpZoomOut(nr) = Zoomed(Bmp(nr), 0.5)
        Return BmpZoomOut(nr)
    End Function

    Function Zoomed(ByVal src As Bitmap, ByVal factor As Single) As Bitmap
        Dim b As Bitmap = NewBlank(Math.Max(1, CInt(src.Width * factor)), Math.Max(1, CInt(src.Height * factor)))
        Dim g As Graphics = Graphics.FromImage(b)
        DrawMod.DrawScaled(g, src, 0, 0, b.Width, b.Height, True)
        g.Dispose()
        Return b
    End Function

    Public Function GetWidth(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Integer
        Return GetBitmap(nr, zoom).Width
    End Function

    Public Function Getheight(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Integer
        Return GetBitmap(nr, zoom).Height
    End Function
End Module
