''' <summary>
''' The plain popup for the play screen's orders that have no window of their own (the popup
''' values MessagePopUpScreenClass hands it): a title, lines of text and one button per choice. A
''' choice carries out its order through ProcessingClass and either closes the popup or shows
''' what came of it. Where the order needs a hex, a map on the left picks it (game.SelectX/Y,
''' put back on closing). Close and Esc leave without an order; the combat detail (8) goes back to
''' the combat window (7) instead, so the battle is not fought again, and the choice of attackers
''' (30) back to the attack (22).
''' </summary>
Public Class PopupOrderWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The popup's fixed size sets its layout: with a map, the text column starts at x 480, row
    ''' buttons stop once y passes H - 100, and Close sits 170 from the right edge and 55 from the
    ''' bottom.
    ''' </summary>
    Public Const W As Integer = 900
    Public Const H As Integer = 640
    ''' <summary>
    ''' The popup value picked in Fill: 8, 26, 31, 35, 32, 33, 2, 3, 4, 6, 14, 30 or 5; any other
    ''' value leaves only the fallback line.
    ''' </summary>
    Dim Kind As Integer
    ''' <summary>
    ''' Taken from EditObj.UnitSelected once, at construction, and kept even when PlayOnUnit changes
    ''' the selection.
    ''' </summary>
    Dim Unr As Integer
    ''' <summary>
    ''' Only transport (26), auto-move (35) and the choice of attackers (30) get the map, and only
    ''' with a unit selected.
    ''' </summary>
    Dim UsesMap As Boolean
    ''' <summary>
    ''' Sub-part ids of the map and Close button; View treats 0 as none.
    ''' </summary>
    Dim MapId, CloseId As Integer
    Dim Title As String
    Dim Lines As New List(Of String)
    ''' <summary>
    ''' RowText and RowAction are parallel lists by index; Fill fills both through AddRow.
    ''' </summary>
    Dim RowText As New List(Of String)
    Dim RowAction As New List(Of Func(Of String))
    ''' <summary>
    ''' Ids of the row buttons actually drawn, in row order, so RowId index k matches RowAction(k)
    ''' even when View cuts off the last rows.
    ''' </summary>
    Dim RowId As New List(Of Integer)
    ''' <summary>What the chosen order answered; once set, only it and Close are shown.</summary>
    Dim Outcome As String
    ''' <summary>
    ''' Selection and map corner from before the popup; put back on closing and after each chosen
    ''' order when the map is used.
    ''' </summary>
    Dim tSelectX, tSelectY, tCornerX, tCornerY As Integer
    ''' <summary>The popup the chosen order goes on to (-1: none, the popup closes).</summary>
    Dim NextPopup As Integer = -1
    ''' <summary>
    ''' Set only by the card popup (2) and drawn on the right at 267 x 400.
    ''' </summary>
    Dim Picture As Bitmap

    ''' <summary>
    ''' The constructor saves the selection before moving the corner, so closing can restore both.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tKind As Integer)
        MyBase.New(tGame, W, H, 8)
        Kind = tKind
        Unr = game.EditObj.UnitSelected
        tSelectX = game.SelectX : tSelectY = game.SelectY
        tCornerX = game.CornerX : tCornerY = game.CornerY
        UsesMap = (Kind = 26 Or Kind = 35 Or Kind = 30) And Unr > -1
        If UsesMap Then
            ' Starts the map four hexes up and left of the unit, clamped at 0; a unit at 2,10
            ' gives corner 0,6.
            game.CornerX = Math.Max(0, game.Data.UnitObj(Unr).X - 4)
            game.CornerY = Math.Max(0, game.Data.UnitObj(Unr).Y - 4)
        End If
        ' Outcome is still Nothing here, so View builds the content through Fill.
        View()
    End Sub

    ''' <summary>Adds a choice: its button shows text, and action carries it out (answering Nothing: close; "": stay).</summary>
    Sub AddRow(ByVal text As String, ByVal action As Func(Of String))
        ' Only text and action are stored; View adds the button ids when it draws the rows.
        RowText.Add(text)
        RowAction.Add(action)
    End Sub

    ''' <summary>The lines and choices of this popup for the current state.</summary>
    Sub Fill()
        ' Each call rebuilds the content from the current game state; Title is set again by each
        ' case.
        Lines.Clear() : RowText.Clear() : RowAction.Clear()
        Dim d As DataClass = game.Data
        Select Case Kind
            Case 8
                Title = "Combat detail"
                Dim c As CombatClass = game.TempCombat
                If IsNothing(c) Then Exit Select
                ' Counts down so the attacker's lines come first; the side is compared with
                ' Uattacker and IAttacker as 1 or 0.
                For side As Integer = 1 To 0 Step -1
                    Lines.Add(If(side = 1, "Attacker", "Defender"))
                    For i As Integer = 0 To c.UCounter
                        If c.UList(i).Uattacker <> side Then Continue For
                        Dim s As String = "  " & d.UnitObj(c.UList(i).UNr).Name
                        If c.UList(i).URetreat > 0 Then s &= "  (left the fight in round " & c.UList(i).URetreat & ")"
                        Lines.Add(s)
                    Next
                    ' Collects each troop type of this side once, in order of first appearance.
                    Dim types As New List(Of Integer)
                    For i As Integer = 0 To c.ICounter
                        If c.IList(i).IAttacker = side And Not types.Contains(c.IList(i).ISFType) Then types.Add(c.IList(i).ISFType)
                    Next
                    For Each t As Integer In types
                        Dim n As Integer = 0, killed As Integer = 0, retreated As Integer = 0
                        ' For one type, counts its entries, those with IKilled above 0 and those
                        ' with IRetreat above 0; three entries of a type with one killed give "3x
                        ' name: 1 killed, 0 retreated".
                        For i As Integer = 0 To c.ICounter
                            If c.IList(i).IAttacker <> side Or c.IList(i).ISFType <> t Then Continue For
                            n += 1
                            If c.IList(i).IKilled > 0 Then killed += 1
                            If c.IList(i).IRetreat > 0 Then retreated += 1
                        Next
                        Lines.Add("    " & n & "x " & d.SFTypeObj(t).Name & ": " & killed & " killed, " & retreated & " retreated")
                    Next
                Next
            Case 26
                Title = "Transport with " & d.UnitObj(Unr).Name
                Dim u As UnitClass = d.UnitObj(Unr)
                Dim h As HexClass = d.MapObj(u.Map).HexObj(u.X, u.Y)
                For i As Integer = 0 To h.UnitCounter
                    ' p is declared inside the loop body, so each lambda keeps its own passenger.
                    Dim p As Integer = h.UnitList(i)
                    If p = Unr Or d.UnitObj(p).Regime <> d.Turn Then Continue For
                    Dim wgt As Integer = game.HandyFunctionsObj.GetUnitWeight(p, False, False)
                    ' Loading is offered if the weight fits either carry capacity (1 or 2).
                    If wgt <= game.HandyFunctionsObj.GetUnitCarryCap(Unr, 1, True) Or wgt <= game.HandyFunctionsObj.GetUnitCarryCap(Unr, 2, True) Then
                        AddRow("Load " & d.UnitObj(p).Name, Function() Result(game.ProcessingObj.LoadUnit(p, Unr), d.UnitObj(p).Name & " is loaded."))
                    End If
                    ' A paradrop needs the weight to fit capacity 2 and a hex picked on the map;
                    ' it reads SelectX/Y when clicked, which View has rebuilt to match.
                    If wgt <= game.HandyFunctionsObj.GetUnitCarryCap(Unr, 2, True) And game.SelectX > -1 Then
                        AddRow("Paradrop " & d.UnitObj(p).Name & " on " & game.SelectX & "," & game.SelectY, Function()
                                                                                                                    game.EditObj.OrderMap = game.EditObj.MapSelected
                                                                                                                    Return Result(game.ProcessingObj.paradropUnit(p, Unr, game.SelectX, game.SelectY, game.EditObj.MapSelected), d.UnitObj(p).Name & " is dropped.")
                                                                                                                End Function)
                    End If
                Next
                ' Unloading is offered only on the transport's hex or a hex next to it; AndAlso
                ' skips Distance while no hex is picked.
                If game.SelectX > -1 AndAlso game.HandyFunctionsObj.Distance(u.X, u.Y, u.Map, game.SelectX, game.SelectY, game.EditObj.MapSelected) <= 1 Then
                    For i As Integer = 0 To u.PassengerCounter
                        Dim p As Integer = u.PassengerList(i)
                        AddRow("Unload " & d.UnitObj(p).Name & " on " & game.SelectX & "," & game.SelectY, Function() Result(game.ProcessingObj.unLoadUnit(p, Unr, game.SelectX, game.SelectY, game.EditObj.MapSelected), d.UnitObj(p).Name & " is unloaded."))
                    Next
                End If
                Lines.Add("Pick a hex on the map to unload on (this hex or next to it) or to drop on.")
            Case 31
                Title = "Change the HQ of " & d.UnitObj(Unr).Name
                For i As Integer = 0 To d.UnitCounter
                    ' Candidates are own HQs other than the unit and its present HQ, with PreDef
                    ' of -1.
                    If i = Unr Or Not d.UnitObj(i).IsHQ Or d.UnitObj(i).Regime <> d.Turn Or d.UnitObj(i).PreDef > -1 Or i = d.UnitObj(Unr).HQ Then Continue For
                    ' A candidate is also skipped where IsUnitInHQChain(i, Unr) holds.
                    If game.HandyFunctionsObj.IsUnitInHQChain(i, Unr) Then Continue For
                    ' Copied so each lambda keeps its own HQ rather than the loop variable.
                    Dim hq As Integer = i
                    AddRow(d.UnitObj(hq).Name, Function() Result(game.ProcessingObj.SetUnitHq(Unr, hq), d.UnitObj(Unr).Name & " is now under " & d.UnitObj(hq).Name & "."))
                Next
                If d.UnitObj(Unr).HQ > -1 Then Lines.Add("Now under " & d.UnitObj(d.UnitObj(Unr).HQ).Name & ".")
            Case 35
                Title = "Auto-move " & d.UnitObj(Unr).Name
                If d.UnitObj(Unr).autoMoveX > -1 Then Lines.Add("Now moving to " & d.UnitObj(Unr).autoMoveX & "," & d.UnitObj(Unr).autoMoveY & ".")
                Lines.Add("Pick the destination on the map.")
                ' The target is read at Fill time and kept in the lambdas.
                Dim tx As Integer = game.SelectX, ty As Integer = game.SelectY
                If tx > -1 Then
                    ' AutoMoveChange's text goes straight to Outcome: Nothing closes, "" stays,
                    ' any other text is shown.
                    AddRow("Move to " & tx & "," & ty, Function() game.ProcessingObj.AutoMoveChange(Unr, True, False, tx, ty))
                    If d.UnitObj(Unr).IsHQ Then AddRow("Move with subordinates to " & tx & "," & ty, Function() game.ProcessingObj.AutoMoveChange(Unr, True, True, tx, ty))
                End If
                If d.UnitObj(Unr).autoMoveX > -1 Then AddRow("Stop auto-move", Function() game.ProcessingObj.AutoMoveChange(Unr, False, d.UnitObj(Unr).IsHQ, -1, -1))
            Case 32
                Title = "Blow a bridge with " & d.UnitObj(Unr).Name
                ' No map here, so the hex is the one picked before the popup opened.
                Dim x As Integer = game.SelectX, y As Integer = game.SelectY, map As Integer = game.EditObj.MapSelected
                For side As Integer = 1 To 6
                    Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, map, side)
                    ' Side s (1 to 6) is read from Bridge(s - 1); only neighbours on the map with
                    ' a bridge on that side get a row.
                    If n.onmap AndAlso d.MapObj(map).HexObj(x, y).Bridge(side - 1) Then AddRow("The bridge to " & n.x & "," & n.y, Function() Confirm(35, x, y, map, n))
                Next
            Case 33
                Title = "Build a road or bridge with " & d.UnitObj(Unr).Name
                Dim u As UnitClass = d.UnitObj(Unr)
                ' Fills EditObj.TempValue for the unit's map; a neighbour whose value is 0 gets a
                ' row.
                game.HandyFunctionsObj.InfraHexHighlight(u.X, u.Y, u.Map, Unr)
                For side As Integer = 1 To 6
                    Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(u.X, u.Y, u.Map, side)
                    If n.onmap AndAlso game.EditObj.TempValue(u.Map).Value(n.x, n.y) = 0 Then AddRow("Toward " & n.x & "," & n.y, Function() Confirm(36, u.X, u.Y, u.Map, n))
                Next
                ' Runs after the values are read, so the rows keep only the neighbour coordinates.
                game.HandyFunctionsObj.RedimTempValue(9999)
            Case 2
                Dim card As Integer = game.EditObj.HandCard
                Title = d.ActionCardObj(card).Title
                Picture = game.CustomBitmapObj.DrawActionCard(card)
                Lines.Add("Cost: " & d.ActionCardObj(card).PPCost & " PP (you have " & d.RegimeObj(d.Turn).ResPts & ")")
                ' The play row appears only when the regime's ResPts cover the card's PPCost.
                If d.RegimeObj(d.Turn).ResPts >= d.ActionCardObj(card).PPCost Then AddRow("Play the card", AddressOf PlayHandCard)
            Case 3
                Title = "Pick the unit the card is played on"
                For i As Integer = 0 To d.UnitCounter
                    Dim target As Integer = i
                    ' Lists every unit flagged TempUnitSelectable that is on the map (X > -1).
                    If d.UnitObj(i).TempUnitSelectable And d.UnitObj(i).X > -1 Then AddRow(d.UnitObj(i).Name & " at " & d.UnitObj(i).X & "," & d.UnitObj(i).Y, Function() PlayOnUnit(target))
                Next
            Case 4
                Dim his As Integer = d.UnitObj(Unr).Historical
                Title = d.UnitObj(Unr).Name
                If his > -1 Then
                    With d.HistoricalUnitObj(his)
                        If .CommanderName <> "" Then Lines.Add("Commander: " & .CommanderName)
                        Lines.Add("Experience " & .Xp & ", combat " & .CombatMod & ", morale " & .MoraleMod & ", staff " & .StaffSize)
                        For i As Integer = 0 To .HandCardCounter
                            Dim card As Integer = .HandCard(i)
                            ' Choosing a card returns Nothing after setting NextPopup 2, so
                            ' CloseReturn opens that card's popup.
                            AddRow(d.ActionCardObj(card).Title, Function()
                                                                     game.EditObj.HandCard = card
                                                                     NextPopup = 2
                                                                     Return Nothing
                                                                 End Function)
                        Next
                    End With
                End If
            Case 6
                ' SFSelected of -1 is clamped to 0, showing the unit's first troop.
                Dim t As SFTypeClass = d.SFTypeObj(d.SFObj(d.UnitObj(Unr).SFList(Math.Max(0, game.EditObj.SFSelected))).Type)
                Title = t.Name
                ' Wraps the description to W - 40; its wrapped lines are copied into Lines.
                Dim area As New TextAreaClass2(game, W - 40, 1, game.BradatroFont5, t.Description, 18, Nothing, -1, -1, True, True)
                For i As Integer = 0 To area.ListObj(0).ListCount
                    Lines.Add(area.ListObj(0).ListName(i))
                Next
            Case 14
                Title = "Research"
                Lines.Add("Back to research.")
            Case 30
                Title = "Pick the units that attack"
                Lines.Add("Click a unit, or its hex on the map.")
                For i As Integer = 0 To d.UnitCounter
                    Dim a As Integer = i
                    ' The label flips with membership in TempUnitList; ToggleAttacker answers "",
                    ' so the popup stays and redraws with the new label.
                    If d.UnitObj(i).TempUnitSelectable Then AddRow(If(game.EditObj.TempUnitList.CheckIfPresent(a), "Leave out ", "Attack with ") & d.UnitObj(a).Name, Function() ToggleAttacker(a))
                Next
            Case 5
                Title = "Result"
                Dim win As WindowClass = game.EditObj.form3windowClass
                ' The build mode (36) gives "The road is built." when the feedback text is empty;
                ' otherwise the feedback text is shown.
                If Not IsNothing(win) AndAlso win.form3_data1 = 36 AndAlso game.EditObj.FeedBackString = "" Then Lines.Add("The road is built.") Else Lines.Add(game.EditObj.FeedBackString)
        End Select
        ' Shows a line whenever Fill produced neither lines nor choices, so the popup is never
        ' blank.
        If RowText.Count = 0 And Lines.Count = 0 Then Lines.Add("Nothing can be done here.")
    End Sub

    ''' <summary>The answer of an order: its error, or the text for success.</summary>
    Function Result(ByVal r As OrderResult, ByVal ok As String) As String
        If r.OK Then Return ok
        ' An empty ErrorString still gives a message.
        Return If(r.ErrorString = "", "Not possible.", r.ErrorString)
    End Function

    ''' <summary>
    ''' Plays the officer's card (EditObj.HandCard) of Unr: a card for a hex or a unit first runs
    ''' its pre-event and goes on to the hex (1) or unit (3) choice; any other is played at once.
    ''' </summary>
    Function PlayHandCard() As String
        Dim card As Integer = game.EditObj.HandCard
        Dim c As ActionCardClass = game.Data.ActionCardObj(card)
        ' AreaSlot is tested first, so a card that also has UnitSelect goes to the hex choice.
        If c.AreaSlot > -1 Then
            game.ProcessingObj.PlayCardPreEvent(card)
            game.EditObj.AreaSlot = c.AreaSlot
            game.EditObj.AreaValue = c.AreaValue
            NextPopup = 1
        ElseIf c.UnitSelect Then
            game.ProcessingObj.PlayCardPreEvent(card)
            NextPopup = 3
        Else
            ' The message count is taken before playing so MessagesPopup can see what the card
            ' added.
            Dim mess As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
            game.ProcessingObj.PlayCardByUnit(Unr, card)
            game.EditObj.HandCard = -1
            MessagesPopup(mess)
        End If
        ' Nothing closes the popup, or opens NextPopup if one was set.
        Return Nothing
    End Function

    ''' <summary>
    ''' Plays the card waiting for a unit on target: an officer's card (HandCard) through
    ''' PlayCardByUnit, else the card of DoCardSlot as MapSelectWindowClass plays it.
    ''' </summary>
    Function PlayOnUnit(ByVal target As Integer) As String
        Dim mess As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
        ' The card is played with the target as the selected unit.
        game.EditObj.UnitSelected = target
        If game.EditObj.HandCard > -1 Then
            game.ProcessingObj.PlayCardByUnit(Unr, game.EditObj.HandCard)
        ElseIf game.EditObj.OrderType = 23 Or game.EditObj.AreaMap = -1 Then
            game.ProcessingObj.PlayCard(game.Data.Turn, game.EditObj.DoCardSlot, False)
        Else
            game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
        End If
        ' Both pending cards are cleared so neither is played again.
        game.EditObj.HandCard = -1
        game.EditObj.DoCardSlot = -1
        MessagesPopup(mess)
        Return Nothing
    End Function

    ''' <summary>Messages the card added (beyond count mess) are shown next (popup 0).</summary>
    Sub MessagesPopup(ByVal mess As Integer)
        ' Without new messages NextPopup is unchanged and the popup just closes.
        If game.Data.RegimeObj(game.Data.Turn).MessCounter > mess Then
            ' A card that adds two messages to a count of 5 sets FromMessage to 7.
            game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
            NextPopup = 0
        End If
    End Sub

    ''' <summary>Puts unit a in the attack (EditObj.TempUnitList) or takes it out.</summary>
    Function ToggleAttacker(ByVal a As Integer) As String
        If game.EditObj.TempUnitList.CheckIfPresent(a) Then game.EditObj.TempUnitList.remove(a) Else game.EditObj.TempUnitList.add(a)
        ' "" keeps the popup open and rebuilds it.
        Return ""
    End Function

    ''' <summary>
    ''' Hands order mode (35 blow the bridge, 36 build) across the side of x,y facing n to the
    ''' confirm dialog; its outcome reaches the side bar, which opens the result (popup 5).
    ''' </summary>
    Function Confirm(ByVal mode As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal n As Coordinate) As String
        game.EditObj.OrderUnit = Unr
        game.EditObj.OrderX = x : game.EditObj.OrderY = y : game.EditObj.OrderMap = map
        ' Initialize gets the neighbour as the selected hex; right after, the selection goes back
        ' to x,y.
        game.SelectX = n.x : game.SelectY = n.y
        Dim f As New Form3(game.FormRef)
        f.Initialize(game.Data, mode, 0, 0, game)
        game.SelectX = x : game.SelectY = y
        ' Nothing closes this popup; the confirm dialog carries on from there.
        Return Nothing
    End Function

    ''' <summary>
    ''' Redraws the whole popup: removes the old buttons and map, then rebuilds from Fill or, once
    ''' an order has answered, from Outcome.
    ''' </summary>
    Sub View()
        For Each id As Integer In RowId
            RemoveSubPart(id)
        Next
        RowId.Clear()
        If MapId > 0 Then RemoveSubPart(MapId) : MapId = 0
        If CloseId > 0 Then RemoveSubPart(CloseId)
        ' An outcome is split on CRLF or LF with empty lines dropped, and shows no choices.
        If IsNothing(Outcome) Then Fill() Else RowText.Clear() : Lines.Clear() : Lines.AddRange(Outcome.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        NewBackGroundAndClearAll(W, H)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, W, H)
        ' Cloned after the frame but before any text, so sub-parts redraw over the bare frame.
        BackBitmap = CType(OwnBitmap.Clone, Bitmap)
        DrawMod.DrawTextColouredBradatro(g, Title, game.BradatroFont3, 20, 15, Color.White, False)
        Dim x As Integer = If(UsesMap, 480, 20)
        Dim y As Integer = 50
        For Each s As String In Lines
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, y, Color.LightGray, False)
            y += 18
        Next
        If Not IsNothing(Picture) Then DrawMod.DrawScaled(g, Picture, W - 300, 50, 267, 400)
        g.Dispose()
        y += 10
        For i As Integer = 0 To RowText.Count - 1
            ' With five lines the rows start at y 150 and step by 34, so 12 fit (the last at 524);
            ' later rows get no button.
            If y > H - 100 Then Exit For
            RowId.Add(AddSubPart(New TextButtonPartClass(RowText(i), 400, "", OwnBitmap, x, y, False, False, 30, 13), x, y, 400, 30, 1))
            y += 34
        Next
        ' The map is shown only until an order has answered.
        If UsesMap And IsNothing(Outcome) Then MapId = AddSubPart(New MapPartClass(440, 560, game), 20, 50, 440, 560)
        ' The combat detail and the choice of attackers lead back to another popup, hence "Back".
        CloseId = AddSubPart(New TextButtonPartClass(If(Kind = 8 Or Kind = 30, "Back", "Close"), 150, "", OwnBitmap, W - 170, H - 55, False, False, 35, 13), W - 170, H - 55, 150, 35, 1)
    End Sub

    ''' <summary>Closes the popup (the combat detail goes back to the combat window), the selection put back.</summary>
    Function CloseReturn() As WindowReturnClass
        Dim r As New WindowReturnClass
        ' Only the map popups moved the selection and corner, so only they put them back.
        If UsesMap Then
            game.SelectX = tSelectX : game.SelectY = tSelectY
            game.CornerX = tCornerX : game.CornerY = tCornerY
        End If
        ' These override any NextPopup a choice set.
        If Kind = 8 Then NextPopup = 7
        If Kind = 30 Then NextPopup = 22
        If NextPopup > -1 Then
            game.EditObj.PopupValue = NextPopup
            ' Command 5,14 with PopupValue opens the next popup; 6,0 just closes.
            r.AddCommand(5, 14)
        Else
            r.AddCommand(6, 0)
        End If
        r.SetFlag(True)
        Return r
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim r As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            ' Strict comparisons, so a click on a part's edge hits nothing.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = CloseId Then Return CloseReturn()
                If SubPartID(i) = MapId Then
                    Dim c As Coordinate = SubPartList(i).ClickMap(x - SubPartX(i), y - SubPartY(i))
                    ' Clicks off the map leave the selection unchanged.
                    If c.onmap Then game.SelectX = c.x : game.SelectY = c.y
                    If c.onmap And Kind = 30 Then
                        Dim h As HexClass = game.Data.MapObj(c.map).HexObj(c.x, c.y)
                        ' On the attackers' choice a hex click toggles every selectable unit on
                        ' it.
                        For u As Integer = 0 To h.UnitCounter
                            If game.Data.UnitObj(h.UnitList(u)).TempUnitSelectable Then ToggleAttacker(h.UnitList(u))
                        Next
                    End If
                    ' Rebuilds so the rows that depend on the picked hex (unload, paradrop,
                    ' auto-move) follow the click.
                    View()
                    r.SetFlag(True)
                    Return r
                End If
                Dim k As Integer = RowId.IndexOf(SubPartID(i))
                If k > -1 Then
                    ' Nothing closes; "" keeps the choices (Outcome reset to Nothing so Fill runs
                    ' again); other text replaces the choices.
                    Outcome = RowAction(k)()
                    If IsNothing(Outcome) Then Return CloseReturn()
                    If Outcome = "" Then Outcome = Nothing
                    ' Puts the pre-popup hex back after each order, so the picked hex is dropped.
                    If UsesMap Then game.SelectX = tSelectX : game.SelectY = tSelectY
                    View()
                    r.SetFlag(True)
                    Return r
                End If
            End If
        Next
        Return r
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        ' Esc (27) behaves like Close, including the way back to popups 7 and 22.
        If nr = 27 Then Return CloseReturn()
        Return New WindowReturnClass
    End Function
End Class
