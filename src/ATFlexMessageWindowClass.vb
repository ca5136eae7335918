''' <summary>
''' Shows an 800 by 200 question window whose text comes from game.EditObj.QuestionText. The text is
''' split into centred lines at periods and shown above an answer button. The chosen answer number
''' is written to game.EditObj.AnswerChosen before a WindowClose command is returned. Answer maps
''' answer numbers to sub-part ids, so HandleMouseClick can turn a clicked part back into a number.
''' Escape stores 2 and Space stores 1 without looking at the buttons.
''' </summary>
Public Class ATFlexMessageWindowClass
    Inherits WindowClass

    Dim okid, cancelid, oktextid, Pic1Id, TAid, His As Integer
    Dim Card, Unr As Integer
    ''' <summary>
    ''' Indexed by answer number starting at 1, and slot 0 is unused.
    ''' </summary>
    Dim Answer() As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 800, 200, -1, tGame.BACKGROUND2BRADATRO, True)
        ' Must be sized before View, which writes Answer(1).
        ReDim Answer(9)
        View()
    End Sub

    Public Sub View()
        ClearMouse()
        NewBackGroundAndClearAll(800, 200, DrawMod.TGame.BACKGROUND2BRADATRO)

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)

        Dim s1, S2 As String
        Dim i, j As Integer
        Dim s As System.Drawing.SizeF = New SizeF()
        s1 = game.EditObj.QuestionText
        s = g.MeasureString(s1, game.VicFont3)
        ' j counts drawn lines starting from -1, so the first line gets index 0 and is drawn at y
        ' 40.
        j = -1
        ' A break is made after a period only when another period follows. "A. B. C" therefore
        ' gives "A." and then " B. C", so the last two sentences stay together.
        Do While Len(s1) > 0
            j += 1
            i = InStr(s1, ".")
            Dim i2 As Integer = 0
            If i > 0 Then i2 = InStr(i + 1, s1, ".")
            If i > 0 And i2 > 0 Then
                S2 = Microsoft.VisualBasic.Strings.Left(s1, i)
                s1 = Mid(s1, i + 1)
            Else
                S2 = s1 : s1 = ""
            End If
            s = g.MeasureString(S2, game.VicFont3)

            ' Each line is centred on x 400, half the window width, and placed 20 pixels below the
            ' previous one; the third line (j = 2) lands at y 80.
            DrawTextVic2(g, S2, game.VicFont3, 400 - s.Width / 2, 40 + j * 20, game.VicColor2, game.VicColor2Shade)
        Loop
        g.Dispose()
        ' The 100 pixel button at x 350 is centred on 400, and its id is stored as answer 1.
        Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 350, 150, False, False, 35, 13), 350, 150, 100, 36, 1)
        ' This mouse region covers the button so its mouse-over text appears as a tooltip.
        AddMouse(New Rectangle(350, 150, 100, 35), "", game.EditObj.AnswerTextMouseOver(1))
    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Try
            If nr = 27 Then
                game.EditObj.AnswerChosen = 2
                ReturnValue.AddCommand(eCommandType.WindowClose)
                ReturnValue.SetFlag(True)
                Return ReturnValue
            End If
            If nr = 32 Then
                game.EditObj.AnswerChosen = 1
                ReturnValue.AddCommand(eCommandType.WindowClose)
                ReturnValue.SetFlag(True)
                Return ReturnValue
            End If
        Catch
        End Try
        Return ReturnValue
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, j As Integer
        Dim addakey As Boolean
        Dim addakeydata As Integer
        Dim ReturnValue As New WindowReturnClass
        Dim helpstr As String
        Dim doneName, doneForce, reorg, newfunds As Integer
        Dim ignore As Boolean
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' Looks for the answer number whose stored id equals the clicked part's id
                        ' and records that number as the answer.
                        For j = 1 To game.EditObj.AnswerCount
                            If Answer(j) = SubPartID(i) Then
                                ReturnValue.AddCommand(eCommandType.WindowClose)
                                game.EditObj.AnswerChosen = j
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                            End If
                        Next j

                    End If
                End If
            Next i
            ReturnValue.SetFlag(False)
            Return ReturnValue
        Else
            ReturnValue.SetFlag(False)
            Return ReturnValue
        End If
    End Function

End Class
