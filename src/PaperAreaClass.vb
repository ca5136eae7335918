''' <summary>
''' Text written on a paper sheet the window has drawn: a TextAreaClass in the Pridania font when
''' no font is given.
''' </summary>
Public Class PaperAreaClass
    Inherits TextAreaClass

    ''' <summary>tStyle: the sheet style the window drew; the text itself does not change with it.</summary>
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal theader As String, ByVal tHeaderCenter As Boolean, ByVal ttext As String, ByVal tcolor As Color, ByVal i9 As Integer, ByVal tlineheight As Integer, ByRef tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal tShade As Boolean, ByVal tNoScroll As Boolean, ByVal tStyle As Integer)
        MyBase.New(tgame, twidth, tlines, If(tfont, tgame.PridaniaFont3), theader, tHeaderCenter, ttext, tcolor, i9, tlineheight, tbackbitmap, bbx, bby, tShade, tNoScroll)
    End Sub
End Class
