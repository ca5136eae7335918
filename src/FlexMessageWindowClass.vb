' A 600x200 question window that draws a framed background, writes the question text from
' game.EditObj as centred lines, and adds one to three answer buttons. The player's pick is stored
' in game.EditObj.AnswerChosen as a 1-based answer number, by clicking a button or by pressing
' Escape or Space. Each pick returns command 6 with argument 0 and the flag set. The Answer array
' links each answer number to the sub-part id of its button, which the click handler matches
' against.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Public Class FlexMessageWindowClass
    Inherits WindowClass


    Private okid As Integer
    Private cancelid As Integer
    Private oktextid As Integer
    Private Pic1Id As Integer
    Private TAid As Integer
    Private His As Integer
    Private Card As Integer
    Private Unr As Integer
    ''' <summary>
    ''' Slot n holds the id AddSubPart returned for answer n's button; slot 0 is never filled, and
    ''' only slots 1 to AnswerCount are set by View.
    ''' </summary>
    Dim Answer(9) As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 200, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        View()
    End Sub
    Public Sub View()

        Dim a As SizeF
        Dim b As String
        Dim i, o As Integer

        ClearMouse()
        NewBackGroundAndClearAll(600, 200, -1)


        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, 600, 200, -1)
        ' The copy is taken after the frame is drawn but before the text and buttons, so
        ' BackBitmap holds the bare frame.
        BackBitmap = OwnBitmap.Clone


        a = New System.Drawing.SizeF
        b = game.EditObj.QuestionText
        a = g.MeasureString(b, game.BradatroFont4)

        i = -1

        Dim PosKomma, PosKommaRes As Integer
        Dim rest As String
        ' The text is cut at its first period only when a second period follows, so the last
        ' sentence keeps any trailing text. For "Go. Now. Ok", the first pass draws "Go." at y=40
        ' and the second draws " Now. Ok" at y=60. Each line is centred on x=300 using its own
        ' measured width.
        Do Until Len(b) <= 0
            i = i + 1
            PosKomma = InStr(b, ".")
            PosKommaRes = 0
            If PosKomma > 0 Then PosKommaRes = InStr(PosKomma + 1, b, ".")
            If PosKomma > 0 And PosKommaRes > 0 Then
                rest = Left(b, PosKomma)
                b = Mid(b, PosKomma + 1)
            Else
                rest = b
                b = ""
            End If
            a = g.MeasureString(rest, game.BradatroFont4)
            DrawMod.DrawTextColouredBradatro(g, rest, game.BradatroFont4, CInt(300 - a.Width / 2), 40 + i * 20, Color.White, False)
        Loop
        g.Dispose()

        ' Any answer count other than 1, 2 or 3 adds no buttons. A single 100-wide button is
        ' centred at x=250, two sit at 175 and 325, and three 166-wide buttons start at 25, 216
        ' and 407 with 25-pixel gaps.
        If game.EditObj.AnswerCount = 1 Then
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 250, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 250, 100, 100, 36, 1)
            AddMouse(New Rectangle(250, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)

        ElseIf game.EditObj.AnswerCount = 2 Then


            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 175, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 175, 100, 100, 36, 1)
            AddMouse(New Rectangle(175, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)
            Answer(2) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(2), 100, "", OwnBitmap, 325, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 325, 100, 100, 36, 1)
            AddMouse(New Rectangle(325, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(2), -1, -1)
        ElseIf game.EditObj.AnswerCount = 3 Then
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 166, "", OwnBitmap, 25, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 25, 100, 166, 36, 1)
            AddMouse(New Rectangle(25, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)

            Answer(2) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(2), 166, "", OwnBitmap, 216, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 216, 100, 166, 36, 1)
            AddMouse(New Rectangle(216, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(2), -1, -1)
            Answer(3) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(3), 166, "", OwnBitmap, 407, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 407, 100, 166, 36, 1)
            AddMouse(New Rectangle(407, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(3), -1, -1)
        End If

    End Sub
    ''' <summary>
    ''' Escape (27) picks answer 2 and Space (32) picks answer 1, even when fewer answers exist. Any
    ''' other key, or an exception, returns a result with no command and no flag set.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass

        Dim cReturn As New WindowReturnClass

        Try
            If nr = 27 Then
                game.EditObj.AnswerChosen = 2
                cReturn.AddCommand(6, 0)
                cReturn.SetFlag(True)
                Return cReturn

            End If
            If nr = 32 Then
                game.EditObj.AnswerChosen = 1
                cReturn.AddCommand(6, 0)
                cReturn.SetFlag(True)
                Return cReturn

            End If
        Catch ex As Exception
        End Try
        Return cReturn

    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i, ii As Integer
        Dim retBl As Boolean
        Dim Retval As Integer
        Dim cReturn As New WindowReturnClass

        If SubPartCounter > -1 Then

            For i = 0 To SubPartCounter


                ' The strict comparisons leave a button's edge pixels outside its hit area. A hit
                ' counts only when the sub-part's id matches one of the recorded answer ids.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then


                    For ii = 1 To game.EditObj.AnswerCount
                        If Answer(ii) = SubPartID(i) Then
                            cReturn.AddCommand(6, 0)
                            game.EditObj.AnswerChosen = ii
                            cReturn.SetFlag(True)
                            Return cReturn
                        End If
                    Next
                End If
            Next
            ' A click that hits no answer button returns the flag false with no command, so the
            ' window stays open.
            cReturn.SetFlag(False)
            Return cReturn
        Else
            cReturn.SetFlag(False)
            Return cReturn
        End If


    End Function


End Class
