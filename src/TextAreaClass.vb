''' <summary>
''' The older text area: a TextAreaClass2 in one colour, with theader (when given) as a heading
''' above the text. tNoScroll leaves out the scroll bar, tCenter centres the lines.
''' </summary>
Public Class TextAreaClass
    Inherits TextAreaClass2

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal theader As String, ByVal tHeaderCenter As Boolean, ByVal ttext As String, ByVal tcolor As Color, ByVal i9 As Integer, ByVal tlineheight As Integer, ByRef tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, Optional ByVal tShade As Boolean = False, Optional ByVal tNoScroll As Boolean = False, Optional ByVal tTopLine As Integer = 0, Optional ByVal tCenter As Boolean = False)
        MyBase.New(tgame, twidth, tlines, tfont, If(theader = "", ttext, "[tab]" & theader & "," & ttext & "[/tab]"), tlineheight, tbackbitmap, bbx, bby, True, tNoScroll, tTopLine, tCenter, tcolor.R, tcolor.G, tcolor.B, tcolor.A, tShade, theader <> "")
    End Sub
End Class
