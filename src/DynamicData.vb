''' <summary>One element of a dynamic message: a text block, a picture, a choice or a page break, with its place and look.</summary>
Public Class DynamicElement
    Public type As DynamicType
    Public x As Integer
    Public y As Integer
    Public w As Integer
    Public h As Integer
    Public center As Boolean
    Public texty As String = ""
    Public fontName As String = ""
    Public fontSize As Single = 12
    Public fontStyle As FontStyle = FontStyle.Regular
    Public lineHeight As Integer = 16
    Public color As Color = Color.Black
    Public eventPicture As Integer = -1
    Public image As String = ""
    Public historicalUnitPortrait As Integer = -1
    Public optiontitle As String = ""
    Public optiontext As String = ""
    Public optionpp As Integer
    Public optionevent As Integer = -1
    ''' <summary>
    ''' Holds 11 values, indices 0 to 10; AddElement fills them from the [optiontempvar] list, drops
    ''' any numbers past the eleventh and leaves missing ones at 0.
    ''' </summary>
    Public optiontempvar(10) As Integer
End Class

''' <summary>
''' A message or page written as tagged elements, parsed on creation:
''' [element][type]text|picture|option|pagebreak[/type][pos]x,y,w,h,center[/pos][fontname]..[/fontname]
''' [fontsize]..[/fontsize][fontstyle]..[/fontstyle][text]..[/text][lineheight]..[/lineheight][color]r,g,b,a[/color]
''' [eventpicture]..[/eventpicture][image]..[/image][portrait]..[/portrait][optiontitle]..[/optiontitle]
''' [optiontext]..[/optiontext][optionpp]..[/optionpp][optionevent]..[/optionevent][optiontempvar]v0,..,v10[/optiontempvar][/element].
''' Text without elements gives none (elementCounter -1).
''' </summary>
Public Class DynamicData
    ''' <summary>
    ''' Index of the last parsed element, so the count is elementCounter + 1.
    ''' </summary>
    Public elementCounter As Integer = -1
    ''' <summary>
    ''' Starts with one empty slot so the array is never Nothing; AddElement overwrites index 0
    ''' first and then grows the array one slot per element.
    ''' </summary>
    Public element() As DynamicElement = New DynamicElement(0) {}

    Public Sub New(ByVal texty As String)
        If IsNothing(texty) Then Exit Sub
        ' InStr is 1-based and gives 0 when not found, which is what ends the loop.
        Dim pos As Integer = InStr(texty, "[element]")
        Do While pos > 0
            ' An element with no closing tag runs to the end of the text; with stopp = Len + 1,
            ' the Mid below takes everything after "[element]".
            Dim stopp As Integer = InStr(pos, texty, "[/element]")
            If stopp = 0 Then stopp = Len(texty) + 1
            ' "[element]" is 9 characters, so the body starts at pos + 9; for pos 1 and stopp 30
            ' it is characters 10 to 29.
            AddElement(Mid(texty, pos + 9, stopp - pos - 9))
            ' The search restarts at the closing tag, so an "[element]" inside a body is not
            ' parsed as a new element.
            pos = InStr(stopp, texty, "[element]")
        Loop
    End Sub

    ''' <summary>The text between [tag] and [/tag], Nothing when the tag is absent.</summary>
    Private Shared Function GetTag(ByVal s As String, ByVal tag As String) As String
        ' CompareMethod.Text makes tags case-insensitive, and only the first occurrence counts.
        Dim a As Integer = InStr(s, "[" & tag & "]", CompareMethod.Text)
        If a = 0 Then Return Nothing
        ' Skips the tag and its two brackets: "[pos]" found at 1 makes a = 6, the first character
        ' of the content.
        a += Len(tag) + 2
        Dim b As Integer = InStr(a, s, "[/" & tag & "]", CompareMethod.Text)
        If b = 0 Then b = Len(s) + 1
        Return Mid(s, a, b - a)
    End Function

    Private Shared Function Numbers(ByVal s As String) As Integer()
        Dim parts() As String = Split(s, ",")
        Dim n(parts.GetUpperBound(0)) As Integer
        For i As Integer = 0 To parts.GetUpperBound(0)
            ' Val reads each part's leading number, so "12px" gives 12 and a blank part gives 0.
            n(i) = CInt(Val(parts(i)))
        Next
        Return n
    End Function

    Private Sub AddElement(ByVal s As String)
        Dim e As New DynamicElement
        Dim t As String
        ' Appending "" turns a missing tag into an empty string, so no type or an unknown word
        ' gives a text field.
        Select Case LCase(Trim(GetTag(s, "type") & ""))
            Case "picture" : e.type = DynamicType.PictureField
            Case "option" : e.type = DynamicType.OptionField
            Case "pagebreak" : e.type = DynamicType.PageBreak
            Case Else : e.type = DynamicType.TextField
        End Select
        t = GetTag(s, "pos")
        If Not IsNothing(t) Then
            Dim n() As Integer = Numbers(t)
            ' Pads to five numbers with zeros and drops any extra: "10,20" gives x 10, y 20, w and
            ' h 0, not centred; centring needs a fifth value of exactly 1.
            ReDim Preserve n(4)
            e.x = n(0) : e.y = n(1) : e.w = n(2) : e.h = n(3) : e.center = n(4) = 1
        End If
        t = GetTag(s, "fontname") : If Not IsNothing(t) Then e.fontName = t
        t = GetTag(s, "fontsize") : If Not IsNothing(t) Then e.fontSize = CSng(Val(t))
        t = GetTag(s, "fontstyle") : If Not IsNothing(t) Then e.fontStyle = CType(CInt(Val(t)), FontStyle)
        t = GetTag(s, "text") : If Not IsNothing(t) Then e.texty = t
        t = GetTag(s, "lineheight") : If Not IsNothing(t) Then e.lineHeight = Math.Max(1, CInt(Val(t)))
        t = GetTag(s, "color")
        If Not IsNothing(t) Then
            Dim n() As Integer = Numbers(t)
            ' Counted before padding, so "r,g,b" becomes opaque while an explicit alpha, even 0,
            ' is kept; each channel is clamped, e.g. "300,-5,10" gives 255, 0, 10 at alpha 255.
            Dim cnt As Integer = n.Length
            ReDim Preserve n(3)
            If cnt < 4 Then n(3) = 255
            e.color = Color.FromArgb(Math.Min(255, Math.Max(0, n(3))), Math.Min(255, Math.Max(0, n(0))), Math.Min(255, Math.Max(0, n(1))), Math.Min(255, Math.Max(0, n(2))))
        End If
        t = GetTag(s, "eventpicture") : If Not IsNothing(t) Then e.eventPicture = CInt(Val(t))
        t = GetTag(s, "image") : If Not IsNothing(t) Then e.image = t
        t = GetTag(s, "portrait") : If Not IsNothing(t) Then e.historicalUnitPortrait = CInt(Val(t))
        t = GetTag(s, "optiontitle") : If Not IsNothing(t) Then e.optiontitle = t
        t = GetTag(s, "optiontext") : If Not IsNothing(t) Then e.optiontext = t
        t = GetTag(s, "optionpp") : If Not IsNothing(t) Then e.optionpp = CInt(Val(t))
        t = GetTag(s, "optionevent") : If Not IsNothing(t) Then e.optionevent = CInt(Val(t))
        t = GetTag(s, "optiontempvar")
        If Not IsNothing(t) Then
            Dim n() As Integer = Numbers(t)
            For i As Integer = 0 To Math.Min(10, n.GetUpperBound(0))
                e.optiontempvar(i) = n(i)
            Next
        End If
        elementCounter += 1
        ReDim Preserve element(elementCounter)
        element(elementCounter) = e
    End Sub
End Class
