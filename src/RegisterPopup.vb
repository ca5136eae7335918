''' <summary>
''' Shows a fixed 600 by 480 popup where the player enters a username, password, serial code and
''' email for the PBEM++ server, prefilled from game.EditObj. Clicking an input box makes it the
''' selected one, and handleTimer then passes the text gathered in game.EditObj.TextInputString to
''' that box on each tick. The Register button copies all four boxes back into EditObj, sets
''' ServerCommand to Register, saves EditObj to editobj.txt and returns a window command. The other
''' button and the Escape key only save and return a different command. The sub-part ids used by
''' every handler are issued by AddSubPart in View, which the constructor runs before any handler
''' can be called.
''' </summary>
Public Class RegisterPopup
    Inherits WindowClass
    ''' <summary>
    ''' Ids returned by AddSubPart in View; SubpartNr maps each one to its index in the sub-part
    ''' arrays before it is used.
    ''' </summary>
    Dim okid As Integer
    Dim cancelid As Integer
    Dim userid As Integer
    Dim passid As Integer
    Dim serialid As Integer
    Dim emailid As Integer
    ''' <summary>
    ''' Id of the most recently clicked box; handleTimer writes typed text only when this equals
    ''' userid, passid or emailid.
    ''' </summary>
    Dim selectedid As Integer

    ''' <summary>
    ''' Builds the window at its fixed size and lays out all sub-parts at once, so the id fields are
    ''' set before the object is returned.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 480, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        View()
    End Sub

    ''' <summary>
    ''' Tests every sub-part with strict bounds, so a point exactly on an edge matches none. Only
    ''' the four input boxes set a tip, and where parts overlap the last match in the loop wins.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim i As Integer
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    Select Case SubPartID(i)
                        Case userid
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "USERNAME"
                            game.EditObj.TipText = "Enter a username of choice here."
                        Case passid
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "PASSWORD"
                            game.EditObj.TipText = "Enter a password of choice here."
                        Case serialid
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "SERIAL CODE"
                            game.EditObj.TipText = "Your serial code. You cannot change this field."
                        Case emailid
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "EMAIL"
                            game.EditObj.TipText = "Enter your email adress. This will probably be of use to notify you of new PBEM turns."
                    End Select
                End If
            End If
        Next
    End Sub

    Public Sub View()
        ClearMouse()
        NewBackGroundAndClearAll(600, 480, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, 600, 480, -1)
        ' The frame is drawn and cloned into BackBitmap before any title or label is drawn, so
        ' BackBitmap holds the bare frame without text.
        BackBitmap = OwnBitmap.Clone
        DrawMod.DrawTextColouredBradatro(g, "REGISTER WITH PBEM++ SERVER", game.BradatroFont1, 98, 27, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "Username:", game.BradatroFont4, 80, 75, Color.White, False)
        ' Each input box sits 25 pixels below its label at x 80. The labels step 80 pixels apart,
        ' from y 75 down to y 315.
        userid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, False, 20, True, 50), 80, 100, 440, 36, 0)
        DrawMod.DrawTextColouredBradatro(g, "Password:", game.BradatroFont4, 80, 155, Color.White, False)
        passid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, False, 20, True, 50), 80, 180, 440, 36, 0)
        DrawMod.DrawTextColouredBradatro(g, "Serial code:", game.BradatroFont4, 80, 235, Color.White, False)
        serialid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, True, 19, True, 50), 80, 260, 440, 36, 0)
        DrawMod.DrawTextColouredBradatro(g, "Email:", game.BradatroFont4, 80, 315, Color.White, False)
        emailid = AddSubPart(New InputTextClass("", game.BradatroFont4, 440, 36, False, 40, True, 50), 80, 340, 440, 36, 0)
        ' Missing EditObj values are replaced by empty strings, so the Refresh calls below always
        ' receive a string.
        If IsNothing(game.EditObj.PbemEmail) Then
            game.EditObj.PbemEmail = ""
        End If
        If IsNothing(game.EditObj.PbemPassword) Then
            game.EditObj.PbemPassword = ""
        End If
        If IsNothing(game.EditObj.PbemUserName) Then
            game.EditObj.PbemUserName = ""
        End If
        If IsNothing(game.EditObj.PbemSerial) Then
            game.EditObj.PbemSerial = ""
        End If
        ' Prefills the boxes from EditObj, so reopening the popup shows whatever was last stored
        ' there.
        SubPartList(SubpartNr(userid)).Refresh(game.EditObj.PbemUserName)
        SubPartList(SubpartNr(passid)).Refresh(game.EditObj.PbemPassword)
        SubPartList(SubpartNr(serialid)).Refresh(game.EditObj.PbemSerial)
        SubPartList(SubpartNr(emailid)).Refresh(game.EditObj.PbemEmail)


        ' The button ids are kept in cancelid and okid, which HandleMouseClick matches on and
        ' HandleKeyPress uses to locate the cancel button.
        cancelid = AddSubPart(New TextButtonPartClass("Already Registered user", 200, "Click to go directly to PBEM++ screen for login with an existing account.", OwnBitmap, 80, 410, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 80, 410, 200, 36, 1)
        okid = AddSubPart(New TextButtonPartClass("Register User", 200, "Register with the PBEM++ server if you do not have an existing user account yet.", OwnBitmap, 320, 410, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 320, 410, 200, 36, 1)
        g.Dispose()
    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Try
            ' Key code 27 is Escape. It becomes a click one pixel inside the top-left corner of
            ' the cancel button, which passes the strict bounds test and takes the same
            ' save-and-return path.
            If nr = 27 Then

                ret = HandleMouseClick(SubPartX(SubpartNr(cancelid)) + 1, SubPartY(SubpartNr(cancelid)) + 1, 1)
                ret.SetFlag(True)
                Return ret
            End If
        Catch
        End Try
        Return ret
    End Function

    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ret As New WindowReturnClass
        ' Text typed since the last tick arrives in EditObj.TextInputString. It is passed to the
        ' selected box's Refresh, and that box is flagged so it is redrawn.
        If Not IsNothing(game.EditObj.TextInputString) AndAlso game.EditObj.TextInputString.Length > 0 Then

            ' The serial box has no branch here. It can be selected, but typed text never reaches
            ' it.
            If selectedid = userid Then

                SubPartList(SubpartNr(selectedid)).Refresh(game.EditObj.TextInputString)
                SubPartFlag(SubpartNr(selectedid)) = True
            ElseIf selectedid = passid Then

                SubPartList(SubpartNr(passid)).Refresh(game.EditObj.TextInputString)
                SubPartFlag(SubpartNr(passid)) = True
            ElseIf selectedid = emailid Then

                SubPartList(SubpartNr(emailid)).Refresh(game.EditObj.TextInputString)
                SubPartFlag(SubpartNr(emailid)) = True

            End If
            ret.SetFlag(True)

        End If
        ' The buffer is cleared on every tick whether or not a box took it. Text typed while no
        ' box, or the serial box, is selected is therefore dropped.
        game.EditObj.TextInputString = ""

        Return ret
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim ret As New WindowReturnClass
        Dim Text As String
        Dim xx As Integer
        Dim yy As Integer
        Dim ww As Integer
        Dim hh As Integer
        Dim NewSel As Boolean


        ' With no sub-parts the click is ignored.
        If SubPartCounter > -1 Then

            For i = 0 To SubPartCounter

                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        ' As in HandleToolTip, hit testing uses strict bounds, and the first
                        ' matching handled sub-part in the loop returns.
                        Select Case SubPartID(i)

                            Case cancelid
                                ' Saves EditObj without copying the boxes back, so edits made in
                                ' this popup are not written by this path.
                                game.EditObj.Save("editobj.txt")
                                ret.AddCommand(6, 0)

                                ret.SetFlag(True)
                                Return ret

                            Case okid
                                ' GetText reads each box as currently shown, including the serial
                                ' box. These values and ServerCommand are then written by the save
                                ' below, before the command is returned.
                                game.EditObj.PbemUserName = SubPartList(SubpartNr(userid)).GetText
                                game.EditObj.PbemPassword = SubPartList(SubpartNr(passid)).GetText
                                game.EditObj.PbemSerial = SubPartList(SubpartNr(serialid)).GetText
                                game.EditObj.PbemEmail = SubPartList(SubpartNr(emailid)).GetText
                                game.EditObj.ServerCommand = ServerCommandType.Register
                                game.EditObj.Save("editobj.txt")

                                game.EditObj.PopupValue = 15
                                ret.AddCommand(5, 14)

                                ret.SetFlag(True)
                                Return ret

                            Case userid
                                ' Selecting a box gives only that box the Descript "select" and
                                ' clears it on the other three. All four are then flagged for
                                ' redraw so the previous highlight disappears. Email, serial and
                                ' password repeat this pattern.
                                selectedid = userid
                                SubPartList(SubpartNr(userid)).Descript = "select"
                                SubPartList(SubpartNr(serialid)).Descript = ""
                                SubPartList(SubpartNr(passid)).Descript = ""
                                SubPartList(SubpartNr(emailid)).Descript = ""
                                SubPartFlag(SubpartNr(userid)) = True
                                SubPartFlag(SubpartNr(serialid)) = True
                                SubPartFlag(SubpartNr(passid)) = True
                                SubPartFlag(SubpartNr(emailid)) = True
                                ret.SetFlag(True)
                                Return ret

                            Case emailid
                                selectedid = emailid
                                SubPartList(SubpartNr(emailid)).Descript = "select"
                                SubPartList(SubpartNr(userid)).Descript = ""
                                SubPartList(SubpartNr(serialid)).Descript = ""
                                SubPartList(SubpartNr(passid)).Descript = ""
                                SubPartFlag(SubpartNr(userid)) = True
                                SubPartFlag(SubpartNr(serialid)) = True
                                SubPartFlag(SubpartNr(passid)) = True
                                SubPartFlag(SubpartNr(emailid)) = True
                                ret.SetFlag(True)
                                Return ret

                            Case serialid
                                ' The serial box can be selected like the others, though
                                ' handleTimer never writes typed text into it.
                                selectedid = serialid
                                SubPartList(SubpartNr(emailid)).Descript = ""
                                SubPartList(SubpartNr(userid)).Descript = ""
                                SubPartList(SubpartNr(serialid)).Descript = "select"
                                SubPartList(SubpartNr(passid)).Descript = ""
                                SubPartFlag(SubpartNr(userid)) = True
                                SubPartFlag(SubpartNr(serialid)) = True
                                SubPartFlag(SubpartNr(passid)) = True
                                SubPartFlag(SubpartNr(emailid)) = True
                                ret.SetFlag(True)
                                Return ret

                            Case passid
                                selectedid = passid
                                SubPartList(SubpartNr(passid)).Descript = "select"
                                SubPartList(SubpartNr(serialid)).Descript = ""
                                SubPartList(SubpartNr(userid)).Descript = ""
                                SubPartList(SubpartNr(emailid)).Descript = ""
                                SubPartFlag(SubpartNr(userid)) = True
                                SubPartFlag(SubpartNr(serialid)) = True
                                SubPartFlag(SubpartNr(passid)) = True
                                SubPartFlag(SubpartNr(emailid)) = True
                                ret.SetFlag(True)
                                Return ret

                        End Select


                    End If
                End If
            Next
            ' A click that lands on no handled part returns with the flag off.
            ret.SetFlag(False)
            Return ret


        Else
            ret.SetFlag(False)
            Return ret

        End If



    End Function


End Class
