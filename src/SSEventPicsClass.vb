''' <summary>
''' The event pictures panel of the SS editor screen (window 122): the scenario's event pictures
''' with a preview, one added from the graphics folder (DataClass.AddEventPic), its file replaced
''' (EventPicReplaceprite) or removed (RemoveEventPic). SSSmallGfxClass shows the small graphics
''' the same way.
''' </summary>
Public Class SSEventPicsClass
    Inherits SimpleEditListWindowClass
    Protected Small As Boolean

    Public Sub New(ByRef tGame As GameClass)
        Me.New(tGame, False)
    End Sub

    Protected Sub New(ByRef tGame As GameClass, ByVal tSmall As Boolean)
        MyBase.New(tGame, If(tSmall, "Small graphics", "Event pictures"), tGame.ScreenWidth, tGame.ScreenHeight - 50, False)
        Small = tSmall
        DoRefresh()
    End Sub

    Function Names() As String()
        Return If(Small, game.Data.SmallPicName, game.Data.EventPicName)
    End Function

    Protected Overrides Function LastItem() As Integer
        Return If(Small, game.Data.SmallPicCounter, game.Data.EventPicCounter)
    End Function

    Protected Overrides Function Details(ByVal nr As Integer) As String
        Return "graphics/" & Names()(nr)
    End Function

    ''' <summary>The name is the picture's file (under graphics/): a new name loads that file.</summary>
    Protected Overrides Property ItemName(ByVal nr As Integer) As String
        Get
            Return Names()(nr)
        End Get
        Set(ByVal value As String)
            If Small Then game.Data.SmallPicReplaceprite(nr, value) Else game.Data.EventPicReplaceprite(nr, value)
        End Set
    End Property

    ''' <summary>A picture file under the graphics folder, as a path relative to it; "" when cancelled.</summary>
    Function PickFile() As String
        Using d As New OpenFileDialog
            d.Filter = "Pictures (*.png;*.jpg;*.bmp)|*.png;*.jpg;*.bmp"
            d.InitialDirectory = game.AppPath & "graphics"
            If d.ShowDialog() <> DialogResult.OK Then Return ""
            Return d.FileName.Replace("\", "/").Replace((game.AppPath & "graphics/").Replace("\", "/"), "")
        End Using
    End Function

    Protected Overrides Function AddItem() As Integer
        Dim f As String = PickFile()
        If f = "" Then Return Sel
        If Small Then game.Data.AddSmallPic(f) Else game.Data.AddEventPic(f)
        Return LastItem()
    End Function

    Protected Overrides Sub RemoveItem(ByVal nr As Integer)
        If Small Then game.Data.RemoveSmallPic(nr) Else game.Data.RemoveEventPic(nr)
    End Sub

    Public Overrides Sub DoRefresh()
        MyBase.DoRefresh()
        If Sel = -1 Then Exit Sub
        Dim bmp As Bitmap = BitmapStore.GetBitmap(If(Small, game.Data.SmallPicNr(Sel), game.Data.EventPicNr(Sel)))
        Dim f As Double = Math.Min(1, Math.Min((OwnBitmap.Width - 650) / bmp.Width, 400 / bmp.Height))
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawScaled(g, bmp, 640, 80, CInt(bmp.Width * f), CInt(bmp.Height * f))
        g.Dispose()
    End Sub
End Class
