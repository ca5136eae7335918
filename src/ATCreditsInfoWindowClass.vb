''' <summary>
''' Shows a fixed 880 by 680 credits screen made of two text columns and an OK button, and closes on
''' OK, Escape or Space. The constructor creates the base window and then calls View. View repaints
''' the background and draws the title and two splash images straight onto the window bitmap. It
''' then registers the text areas and the button as sub-parts and keeps their ids in fields.
''' HandleMouseClick and HandleToolTip hit-test the sub-parts by their stored rectangles. Text-area
''' clicks are forwarded to the area, and the button returns a WindowClose command.
''' </summary>
Public Class ATCreditsInfoWindowClass
    Inherits WindowClass


    ''' <summary>
    ''' cancelid, TAid and Ta2id hold the ids that AddSubPart returned, and View treats zero as no
    ''' part to remove.
    ''' </summary>
    Dim okid, cancelid, oktextid, Pic1Id, TAid, Ta2id, His As Integer
    Dim Card, Unr As Integer


    Public Sub New(ByRef tGame As GameClass)
        ' The base window is created at the same 880 by 680 size that View repaints, and View must
        ' come after it because it draws into OwnBitmap.
        MyBase.New(tGame, 880, 680, -1, tGame.BACKGROUND2BRADATRO, True)
        View()
    End Sub

    ''' <summary>
    ''' Sub-parts take precedence over plain mouse regions, and the first sub-part that reports a
    ''' non-empty description ends the search. Hit tests use strict comparisons, so a part at X 350
    ''' with width 150 only matches x from 351 to 499.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)
        Dim i, j As Integer
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' The part receives the point relative to its own top-left corner and
                        ' fills Descript from it.
                        SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                        ' A non-empty description is used as the tip; an empty one lets the scan
                        ' go on to later parts and then to the mouse regions.
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next i
        End If
        ' Reached only when no sub-part supplied text, and the first mouse rectangle that contains
        ' the point wins.
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    ' The tip title and text are always copied, but TipButton is set only when the
                    ' region's data value is positive.
                    If MouseData(i) > 0 Then game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit For
                End If
            End If
        Next i

    End Sub

    Public Sub View()
        ' Old parts are removed before the background is cleared, so calling View again does not
        ' stack duplicate parts.
        If cancelid > 0 Then RemoveSubPart(cancelid) : cancelid = 0
        If TAid > 0 Then RemoveSubPart(TAid)
        If Ta2id > 0 Then RemoveSubPart(Ta2id)
        ClearMouse()
        NewBackGroundAndClearAll(880, 680, game.BACKGROUND2BRADATRO)

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim bmp As Bitmap
        ' BackBitmap is cloned before the title and images are drawn, so it holds only the plain
        ' background that the text areas are given as their backdrop.
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        ' The title is drawn twice: first 5 pixels lower in half-transparent black, then in white
        ' on top, which gives a drop shadow.
        DrawTextVic2(g, "CREDITS", New Font("Arial", 54, FontStyle.Underline, GraphicsUnit.Pixel), 300, 65, Color.FromArgb(128, 0, 0, 0), Color.FromArgb(128, 0, 0, 0))
        DrawTextVic2(g, "CREDITS", New Font("Arial", 54, FontStyle.Underline, GraphicsUnit.Pixel), 300, 60, Color.White, Color.FromArgb(128, 0, 0, 0))

        Dim s1, S2 As String
        Dim i As Integer
        bmp = BitmapStore.GetBitmap(game.VRSPLASH)
        ' The splash image is scaled into a 110 by 110 box above the left column.
        DrawScaled(g, bmp, 168, 30, 110, 110)
        ' S2 starts as Nothing, and VB concatenation treats that as empty. Each entry is a heading
        ' line, a names line and a blank line, and the leading line break leaves the first line
        ' empty.
        S2 &= vbCrLf & "GAME DESIGN, PROGRAMMING" & vbCrLf & "Alan Brook" & vbCrLf & vbCrLf
        S2 &= "HEX ART GRAPHICS" & vbCrLf & "Pierre Lamont" & vbCrLf & vbCrLf
        S2 &= "TROOPTYPE & LANDSCAPE ILLUSTRATIONS" & vbCrLf & "Gary Mills" & vbCrLf & vbCrLf
        S2 &= "COMMANDER PORTRAITS & ILLUSTRATIONS" & vbCrLf & "Tom Harlow" & vbCrLf & vbCrLf
        S2 &= "SCENARIO DESIGN" & vbCrLf & "Alan Brook, Neil Parker" & vbCrLf & vbCrLf
        S2 &= "EXTRA SCENARIO GRAPHICS" & vbCrLf & "Owen Calder" & vbCrLf & vbCrLf
        S2 &= "MANUAL, TUTORIAL AND WIKI WRITING" & vbCrLf & "Alan Brook, Dean Foster, Colin Wade" & vbCrLf & vbCrLf
        S2 &= "INTERNAL STUDIO TESTING" & vbCrLf & "'Stargazer', Klaus Berger, Neil Parker, Henry Lowell, Wayne Tolbert, Lars Eklund, Dean Foster, Colin Wade, Phil Carver, Dieter Lang" & vbCrLf & vbCrLf

        ' The left column sits at (45,156) and is 380 by 432. The right one at x 455 ends at 835,
        ' which leaves a 30 pixel gap between the columns and a 45 pixel margin on each side of
        ' the 880 wide window. Both end at y 588, above the button at 620.
        TAid = AddSubPart(New TextAreaClass(game, 380, 26, game.VicFont3, "", False, S2, DrawMod.TGame.VicColor2, 0, 16, BackBitmap, 45, 156, True, False), 45, 156, 380, 432, 0)

        bmp = BitmapStore.GetBitmap(game.MGSPLASH)
        ' The second splash sits above the right column.
        DrawScaled(g, bmp, 590, 30, 110, 110)

        ' s1 is built in the same heading, names and blank-line pattern, but its final entry has
        ' no trailing line breaks.
        s1 &= vbCrLf & "EXECUTIVE PRODUCER " & vbCrLf & "Paul Granger " & vbCrLf & vbCrLf
        s1 &= "ASSOCIATE PRODUCER " & vbCrLf & "Mark Ellis " & vbCrLf & vbCrLf
        s1 &= "BOX DESIGN " & vbCrLf & "Ralf Kessler " & vbCrLf & vbCrLf
        s1 &= "MANUAL EDITING AND CONTENT" & vbCrLf & "Keith Norman, Jamie " & vbCrLf & vbCrLf
        s1 &= "PUBLISHER TESTERS" & vbCrLf & "Frank Moreau, Peter Holt, Simon Crane, Uwe Brandt, Chris Dalton, Ray Hobbs, Julien Marchand, Glen Morrison" & vbCrLf & vbCrLf
        s1 &= "MANUAL DESIGN AND LAYOUT" & vbCrLf & "Ralf Kessler " & vbCrLf & vbCrLf
        s1 &= "PUBLIC RELATIONS & MARKETING " & vbCrLf & "Brian Casey " & vbCrLf & vbCrLf
        s1 &= "PRODUCTION ASSISTANT " & vbCrLf & "Lewis Ashby " & vbCrLf & vbCrLf
        s1 &= "DIRECTOR OF OPERATIONS AND ACQUISITIONS" & vbCrLf & "Paul Granger " & vbCrLf & vbCrLf
        s1 &= "MANAGER OF DEALER RELATIONS & BUSINESS DEVELOPMENT" & vbCrLf & "Anton Ellis" & vbCrLf & vbCrLf
        s1 &= "PRODUCTION ASSISTANT " & vbCrLf & "Lewis Ashby " & vbCrLf & vbCrLf
        s1 &= "LEAD ADMINISTRATION  " & vbCrLf & "Jane Porter " & vbCrLf & vbCrLf
        s1 &= "DISTRIBUTOR SALES MANAGER " & vbCrLf & "Gordon Price " & vbCrLf & vbCrLf
        s1 &= "SERIOUS GAMES PROJECT MANAGER " & vbCrLf & "Keith Norman, Paul Granger " & vbCrLf & vbCrLf
        s1 &= "CUSTOMER SUPPORT STAFF " & vbCrLf & "Luke Granger, Tim Becker " & vbCrLf & vbCrLf
        s1 &= "FORUM ADMINISTRATION " & vbCrLf & "Tim Becker, Ralf Kessler, Mark Ellis , Paul Granger" & vbCrLf & vbCrLf
        s1 &= "WEB-DATABASE DESIGN & DEVELOPMENT " & vbCrLf & "Tim Becker " & vbCrLf & vbCrLf
        s1 &= "NETWORK AND SYSTEM ADMINISTRATOR " & vbCrLf & "Tim Becker, Paul Granger" & vbCrLf & vbCrLf
        s1 &= "SOCIAL MEDIA MANAGER" & vbCrLf & "Dennis Shaw" & vbCrLf & vbCrLf
        s1 &= "PC SUPPORT AND NETWORK ADMINISTRATOR" & vbCrLf & "Greg Porter " & vbCrLf & vbCrLf
        s1 &= "QUALITY ASSURANCE LEAD " & vbCrLf & "Mark Ellis " & vbCrLf & vbCrLf
        s1 &= "VERY SPECIAL THANKS " & vbCrLf & "To our new colleagues at Examplesoft Ltd.: DJ Harper, Rob Harper, Luca Bellini, Hugh Bennett, Giulia Ferri, Martin Hughes, Paolo Greco." & vbCrLf & vbCrLf
        s1 &= "PUBLISHER NEXGEN " & vbCrLf & "Sam Ellis, Adam Granger, Nathan Granger, Kyle Granger, Max Porter, Leo Porter, Ben Porter, Anna Becker, Ryan Becker, Walter Finch" & vbCrLf & vbCrLf
        s1 &= "OUR STRENGTH " & vbCrLf & "We thank God for giving us the ability and strength to complete this project and follow our dream. "
        s1 &= "We would also like to thank our families and friends for giving us their non-stop love and support during this project."

        Ta2id = AddSubPart(New TextAreaClass(game, 380, 26, game.VicFont3, "", False, s1, DrawMod.TGame.VicColor2, 0, 16, BackBitmap, 455, 156, True, False), 455, 156, 380, 432, 0)

        ' The button is drawn into OwnBitmap, so it must be added before the Graphics object is
        ' released.
        cancelid = AddSubPart(New TextButtonPartClass("OK", 150, "Click to return to main screen. [ESC]", OwnBitmap, 350, 620, False, False, 40, 13), 350, 620, 150, 40, 1)
        ' The Graphics object is released only after all direct drawing on OwnBitmap is done.
        If IsNothing(g) = False Then g.Dispose() : g = Nothing

    End Sub

    ''' <summary>
    ''' Escape (27) and Space (32) both close the window. Any other key, or any exception swallowed
    ''' by the empty Catch, returns an empty, unflagged result.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Try
            If nr = 27 Or nr = 32 Then
                ReturnValue.AddCommand(eCommandType.WindowClose)
                ReturnValue.SetFlag(True)
                Return ReturnValue
            End If
        Catch
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Finds the first sub-part whose rectangle strictly contains the point and compares its id
    ''' with the stored ids. A hit on a part with no matching id lets the loop go on to later parts.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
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
                        Select Case SubPartID(i)
                            Case TAid
                                ' The text area always receives button 1 with local coordinates,
                                ' whatever button was pressed, and its SubPartFlag is set.
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                            Case Ta2id
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                            Case cancelid
                                ReturnValue.AddCommand(eCommandType.WindowClose)
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                        End Select
                    End If
                End If
            Next i
            ' No matching part was hit, so the unflagged result tells the caller nothing was
            ' handled.
            ReturnValue.SetFlag(False)
            Return ReturnValue
        Else
            ReturnValue.SetFlag(False)
            Return ReturnValue
        End If
    End Function


End Class
