' Renders the large version of a unit counter with GDI+, either onto a caller's Graphics at (tx,
' ty) or onto the class's own tmpbmp2b bitmap through the shared g2 field. DrawUnitBig draws its
' layers in a fixed order: tinted background, HQ colour strip, cards and national icon, a unit
' symbol picked by a two-pass weighted vote over the unit's subformations, the designation and
' strength text, then status bars and selection frames. Later layers overdraw earlier ones. It
' reads unit, regime, people and historical data from game.Data and selection and order state from
' game.EditObj, and builds each regime's cached big counter on first use. Numbered rule variables
' and the Product level switch between layout variants, and one combination hands the whole job to
' DrawUnit_DC4.
Partial Public Class CustomBitmapClass

  ''' <summary>
  ''' nr indexes game.Data.UnitObj. When toG is Nothing, the counter is painted at (tx, ty) on the
  ''' class bitmap tmpbmp2b, which is cleared first and then returned. Otherwise drawing goes onto
  ''' toG, and on this path no Return is reached, so the caller gets Nothing back. OverruleHis
  ''' together with OverruleRegime draws a counter from a historical entry, and every section
  ''' guarded by OverruleHis = -1 is skipped. OverrulePower replaces the computed strength figure,
  ''' and FullRecon is only passed on to GetPower.
  ''' </summary>
  Public Function DrawUnitBig(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As System.Drawing.Bitmap

    ' When rule variable 492 is positive and Product is 6 or higher, the whole drawing is handed
    ' to DrawUnit_DC4 with 1 as its second argument and -1 and False as the last two, and its
    ' result is returned unchanged. Nothing below runs on that path.
    If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
      Return DrawUnit_DC4(nr, 1, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
    End If
    Dim textSize As System.Drawing.SizeF
    Dim recon As Coordinate = New Coordinate
    ' sftypelist is a scratch tally reused by both symbol passes: first indexed by symbol group,
    ' then by subformation type. It holds 101 slots (0..100) or SFTypeCounter + 1, whichever is
    ' larger.
    Dim sftypelist(0) As Integer
    If game.Data.SFTypeCounter < 101 Then
      ReDim sftypelist(100)
    Else
      ReDim sftypelist(game.Data.SFTypeCounter)
    End If
    Dim isAttacker As Boolean
    Dim isHighlighted As Boolean
    Dim canMove As Boolean
    Dim hqNr As Integer
    Dim people As Integer
    Dim regime As Integer
    Dim colRegime As Integer
    Dim colR As Single
    Dim colG As Single
    Dim colB As Single
    Dim shadeR As Single
    Dim shadeG As Single
    Dim shadeB As Single
    Dim hisRed As Integer
    Dim hisGreen As Integer
    Dim hisBlue As Integer
    Dim maxCards As Integer
    Dim cardCount As Integer
    Dim cardNr As Integer
    Dim hisNr As Integer
    Dim varIndex As Integer
    Dim varText As String
    Dim sfIndex As Integer
    Dim sfNr As Integer
    Dim sftype As Integer
    Dim sfqty As Integer
    Dim symbolgr As Integer
    Dim symbolpts As Integer
    Dim bestSymbol As Integer
    Dim bestWeight As Integer
    Dim firstGroup As Integer
    Dim extraIndex As Integer
    Dim symbolID As Integer
    Dim col2 As Integer
    Dim symLeft As Integer
    Dim symTop As Integer
    Dim symWidth As Integer
    Dim symHeight As Integer
    Dim baseColorType As Integer
    Dim symbolX As Integer
    Dim symbolY As Integer
    Dim power As Integer
    Dim textX As Integer
    Dim counterText As String
    Dim suffix As String
    Dim unitNumber As Integer
    Dim textWidth As Integer
    Dim offby As Integer
    Dim tagg As Integer
    Dim smallIcon As Integer
    Dim startPower As Integer
    Dim barOffset As Integer
    Dim barPercent As Integer
    Dim readiness As Integer
    Dim offensiveMod As Integer
    Dim barRect As System.Drawing.Rectangle
    Dim stock As Integer
    Dim maxStock As Integer
    Dim percent As Integer
    Dim highlightAlpha As Integer

    ' With rule 344 at zero, the shared EditObj.HideUnit mode 2 is demoted to 1 here. This writes
    ' editor state rather than a local copy, so every later test of HideUnit = 2 is false in this
    ' call and in later ones.
    If game.Data.RuleVar(344) = 0 Then If game.EditObj.HideUnit = 2 Then game.EditObj.HideUnit = 1

    ' g2 is a class-level Graphics. With no target it is bound to tmpbmp2b, cleared to fully
    ' transparent and disposed at the end. With a target, the caller keeps ownership and g2 is
    ' left undisposed.
    If Not IsNothing(toG) Then
      g2 = toG
    Else
      g2 = Graphics.FromImage(tmpbmp2b)
      g2.Clear(Color.FromArgb(0, 0, 0, 0))
    End If

    ' This block draws the background from the live unit. The ElseIf further down handles the
    ' overrule case, and it only runs when both OverruleHis and OverruleRegime are set; any other
    ' combination draws no background at all.
    If OverruleHis = -1 Then

      ' recon.x = 3 is used for the viewer's own units, for rounds before 1 and when fog of war is
      ' off. Otherwise GetReconMinusHide fills both x and y. Later steps show the HQ strip and
      ' symbol only when x > 1, pass y to GetPower only when x = 2, draw the status bars only when
      ' x >= 3, and draw "?" when x <= 1.
      If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or Not game.Data.FOWOn Then
        recon.x = 3
      Else
        recon = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
      End If
      ' hqNr is the unit itself for an HQ and its HQ index otherwise, which can be -1. The colour
      ' strip below is skipped for -1.
      If game.Data.UnitObj(nr).IsHQ Then
        hqNr = nr
      Else
        hqNr = game.Data.UnitObj(nr).HQ
      End If
      ' canMove is only worked out for the current player's units during play. Enemy units and
      ' units in round 0 count as able to move. Own units with X = -1 count as unable, so their
      ' symbol and text are drawn dimmed.
      If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
        If game.Data.UnitObj(nr).X > -1 Then
          canMove = game.HandyFunctionsObj.CanUnitMove2(nr)
        Else
          canMove = False
        End If
      Else
        canMove = True
      End If

      isHighlighted = False

      ' TempUnitList is created on demand because the order-type checks below call CheckIfPresent
      ' on it.
      If IsNothing(game.EditObj.TempUnitList) Then
        game.EditObj.TempUnitList = New UnitList
      End If

      ' For order types 2, 11, 12, 13, 14 and 15, a unit in TempUnitList gets the flag that later
      ' adds a white-and-black outline, provided the matching optional argument is True. Clearing
      ' isHighlighted here does not stop the forcehighlight or supply-layer checks further down
      ' from setting it again.
      If game.EditObj.OrderType = 2 Then
        If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
          isHighlighted = False
          isAttacker = True
        End If
      End If
      If game.EditObj.OrderType = 12 Then
        If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
          isHighlighted = False
          isAttacker = True
        End If
      End If
      If game.EditObj.OrderType = 11 Then
        If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
          isHighlighted = False
          isAttacker = True
        End If
      End If
      If game.EditObj.OrderType = 13 Then
        If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
          isHighlighted = False
          isAttacker = True
        End If
      End If
      If game.EditObj.OrderType = 14 Then
        If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
          isHighlighted = False
          isAttacker = True
        End If
      End If
      If game.EditObj.OrderType = 15 Then
        If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
          isHighlighted = False
          isAttacker = True
        End If
      End If

      ' Order types 9 and 19 highlight both OrderUnit and OrderTarget, while types 3 and 33
      ' highlight only OrderUnit. A highlighted unit gets the TempCounterBigHigh background or the
      ' alternative tint formula below.
      If game.EditObj.OrderType = 9 Then
        If game.EditObj.OrderUnit = nr Then
          isHighlighted = True
        End If
        If game.EditObj.OrderTarget = nr Then
          isHighlighted = True
        End If
      End If
      If game.EditObj.OrderType = 3 Then
        If game.EditObj.OrderUnit = nr Then isHighlighted = True
      End If

      If game.EditObj.OrderType = 19 Then
        If game.EditObj.OrderUnit = nr Then
          isHighlighted = True
        End If
        If game.EditObj.OrderTarget = nr Then
          isHighlighted = True
        End If
      End If
      If game.EditObj.OrderType = 33 Then
        If game.EditObj.OrderUnit = nr Then
          isHighlighted = True
        End If
      End If

      ' forcehighlight alone highlights nothing; it only lets the unit currently selected in
      ' EditObj be highlighted.
      If forcehighlight = True Then
        If game.EditObj.UnitSelected = nr Then isHighlighted = True
      End If

      ' With the supply layer on, every unit whose HQ field equals LayerSupplyHQ is highlighted.
      ' The HQ itself matches only if its own HQ field points at that value.
      If game.EditObj.LayerSupplyOn Then
        If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
          isHighlighted = True
        End If
      End If

      ' The counter colour comes from the people's RegCol regime when it is set, and from the
      ' unit's own regime otherwise. For example, a regime-2 unit whose people have RegCol 5 uses
      ' regime 5's cached counters, national icon and text colour.
      regime = game.Data.UnitObj(nr).Regime
      people = game.HandyFunctionsObj.GetUnitPeople(nr)
      colRegime = regime
      If game.Data.PeopleObj(people).RegCol > -1 Then
        colRegime = game.Data.PeopleObj(people).RegCol
      End If

      ' TempCounterBig is built lazily and cached on the regime object. It is prepared for
      ' colRegime, and for OverruleRegime when one is given, before any DrawSimple reads it.
      If IsNothing(game.Data.RegimeObj(colRegime).TempCounterBig) Then
        game.Data.RegimeObj(colRegime).DoTempCounterBig()
      End If
      If OverruleRegime > -1 Then
        If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
          game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
        End If
      End If

      ' A unit with regime -1 gets the plain DEFAULTCOUNTER sprite, with no tint and no outline.
      If game.Data.UnitObj(nr).Regime = -1 Then
        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
      Else
        ' The historical tint only applies when rule 344 is 1; otherwise hisRed, hisGreen and
        ' hisBlue keep their default of 0.
        If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
          hisRed = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
          hisGreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
          hisBlue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
        End If

        ' The background has three modes. If the people have their own Red of 0 or more,
        ' DEFAULTCOUNTERBIG is tinted by the people colour plus the historical tint. Otherwise,
        ' any non-zero historical tint is added to the regime colour. Otherwise, the cached regime
        ' counter is drawn as it is.
        If game.Data.PeopleObj(people).Red > -1 Then
          If isHighlighted = False Then
            ' Each channel is (base + historical) / 256, clamped to 0..1, and passed as -1 +
            ' channel. For example, Red 200 with hisRed 40 gives 240/256 = 0.9375, passed as
            ' -0.0625. Red 255 with hisRed 100 clamps to 1, passed as 0.
            colR = CSng(((game.Data.PeopleObj(people).Red + hisRed) / 256))
            colG = CSng(((game.Data.PeopleObj(people).Green + hisGreen) / 256))
            colB = CSng(((game.Data.PeopleObj(people).Blue + hisBlue) / 256))
            If colR > 1 Then colR = 1
            If colG > 1 Then colG = 1
            If colB > 1 Then colB = 1
            If 0 > colR Then colR = 0
            If 0 > colG Then colG = 0
            If 0 > colB Then colB = 0
            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + colR, -1 + colG, -1 + colB, 1)
            ' Two nested one-pixel frames are drawn: white at 74x74, then black at 72x72 inset by
            ' one pixel. They outline a unit flagged by the order-type checks when the caller
            ' asked for the outline.
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
          Else
            ' The highlighted variant adds 0.4 before dividing. For Red 200 with no historical
            ' tint this gives 200.4/256 ≈ 0.7828, against 0.78125 unhighlighted.
            colR = CSng(((0.4 + game.Data.PeopleObj(people).Red + hisRed) / 256))
            colG = CSng(((0.4 + game.Data.PeopleObj(people).Green + hisGreen) / 256))
            colB = CSng(((0.4 + game.Data.PeopleObj(people).Blue + hisBlue) / 256))
            If colR > 1 Then colR = 1
            If colG > 1 Then colG = 1
            If colB > 1 Then colB = 1
            If 0 > colR Then colR = 0
            If 0 > colG Then colG = 0
            If 0 > colB Then colB = 0
            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + colR, -1 + colG, -1 + colB, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
          End If
        ElseIf hisRed <> 0 Or hisGreen <> 0 Or hisBlue <> 0 Then
          If isHighlighted = False Then
            ' In this mode the people have no colour of their own (Red = -1). The colour of the
            ' unit's real regime, not colRegime, is mixed with the historical tint.
            colR = CSng(((game.Data.RegimeObj(regime).Red + hisRed) / 256))
            colG = CSng(((game.Data.RegimeObj(regime).Green + hisGreen) / 256))
            colB = CSng(((game.Data.RegimeObj(regime).Blue + hisBlue) / 256))
            If colR > 1 Then colR = 1
            If colG > 1 Then colG = 1
            If colB > 1 Then colB = 1
            If 0 > colR Then colR = 0
            If 0 > colG Then colG = 0
            If 0 > colB Then colB = 0
            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + colR, -1 + colG, -1 + colB, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
          Else
            colR = CSng(((0.4 + game.Data.RegimeObj(regime).Red + hisRed) / 256))
            colG = CSng(((0.4 + game.Data.RegimeObj(regime).Green + hisGreen) / 256))
            colB = CSng(((0.4 + game.Data.RegimeObj(regime).Blue + hisBlue) / 256))
            If colR > 1 Then colR = 1
            If colG > 1 Then colG = 1
            If colB > 1 Then colB = 1
            If 0 > colR Then colR = 0
            If 0 > colG Then colG = 0
            If 0 > colB Then colB = 0
            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + colR, -1 + colG, -1 + colB, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
          End If
        Else
          If isHighlighted = False Then
            ' With no tint involved, the cached counter of colRegime is copied as it is, or its
            ' TempCounterBigHigh variant when the unit is highlighted.
            DrawMod.DrawSimple(g2, game.Data.RegimeObj(colRegime).TempCounterBig, tx, ty)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
          Else
            DrawMod.DrawSimple(g2, game.Data.RegimeObj(colRegime).TempCounterBigHigh, tx, ty)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
            If isAttacker And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
          End If
        End If
      End If
    ElseIf OverruleHis > -1 And OverruleRegime > -1 Then
      ' In overrule mode, OverruleRegime's cached counter is drawn with no tint, highlight or
      ' outline.
      If OverruleRegime > -1 Then
        If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
          game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
        End If
      End If
      DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)
    End If


    If OverruleHis = -1 Then
      symbolX = 0
      ' The HQ's own colour fills a strip along the left edge as a gradient to a shade 66 lower
      ' per channel, floored at 0. For example, (100, 40, 200) fades to (34, 0, 134). The
      ' minimalist preference instead fills the whole 72x72 inside at alpha 100 for own units or
      ' round 0, and 20 otherwise.
      If recon.x > 1 And hqNr > -1 Then
        colR = game.Data.UnitObj(hqNr).Red
        colG = game.Data.UnitObj(hqNr).Green
        colB = game.Data.UnitObj(hqNr).Blue
        shadeR = colR - 66
        shadeG = colG - 66
        shadeB = colB - 66
        If 0 > shadeR Then shadeR = 0
        If 0 > shadeG Then shadeG = 0
        If 0 > shadeB Then shadeB = 0
        If game.EditObj.PrefMinimalistCounter = True Then
          If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hqNr).Regime Then
            DrawMod.DrawBlock(g2, tx + 1, ty + 1, 72, 72, CInt(colR), CInt(colG), CInt(colB), 100)
          Else
            DrawMod.DrawBlock(g2, tx + 1, ty + 1, 72, 72, CInt(colR), CInt(colG), CInt(colB), 20)
          End If
        Else
          If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(hqNr).Regime Then
            ' Rule 847 widens the strip from 14 to 18 px and uses alpha 170 for every owner.
            ' Without it, own units and round 0 get alpha 255 and all others 128.
            If game.Data.RuleVar(847) = 1 Then
              DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, CInt(colR), CInt(colG), CInt(colB)), Color.FromArgb(170, CInt(shadeR), CInt(shadeG), CInt(shadeB)))
            Else
              DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(255, CInt(colR), CInt(colG), CInt(colB)), Color.FromArgb(255, CInt(shadeR), CInt(shadeG), CInt(shadeB)))
            End If
          Else
            If game.Data.RuleVar(847) = 1 Then
              DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, CInt(colR), CInt(colG), CInt(colB)), Color.FromArgb(170, CInt(shadeR), CInt(shadeG), CInt(shadeB)))
            Else
              DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(128, CInt(colR), CInt(colG), CInt(colB)), Color.FromArgb(128, CInt(shadeR), CInt(shadeG), CInt(shadeB)))
            End If
          End If
        End If
      End If


      If Not game.EditObj.PrefMinimalistCounter Then
        ' One mini card sprite is stacked 6 px apart per hand card of an own or allied HQ's
        ' historical entry, starting at ty+31, up to five. HandCardCounter is treated as a last
        ' index, so 3 gives four cards at ty+31, 37, 43 and 49. Rule 909 cuts the stack to one
        ' card.
        maxCards = 5
        If game.Data.RuleVar(909) > 0 Then maxCards = 1
        If game.Data.UnitObj(nr).IsHQ = True AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
          cardCount = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1
          If cardCount > 0 Then
            For cardNr = 1 To System.Math.Min(cardCount, maxCards)
              DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARDBIG, 0), tx + 2, ty + 25 + (6 * cardNr))
            Next
          End If
        End If
        ' With rule 909 set, each historical variable whose type equals that rule's value is
        ' written vertically down the left edge, centred on ty+62 using its measured width. If
        ' several variables match, they are drawn at the same place.
        If game.Data.UnitObj(nr).IsHQ = True And game.Data.RuleVar(909) > 0 Then
          If game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
            hisNr = game.Data.UnitObj(nr).Historical
            For varIndex = 0 To game.Data.HistoricalUnitObj(hisNr).HisVarCount
              If game.Data.HistoricalUnitObj(hisNr).HisVarType(varIndex) = game.Data.RuleVar(909) Then
                varText = Trim(Str(game.Data.HistoricalUnitObj(hisNr).HisVarValue(varIndex)))
                textSize = g2.MeasureString(varText, game.BradatroFont16)
                DrawMod.DrawTextVertEasier(g2, varText, game.BradatroFont16, tx - 1, CInt(ty + 62 - textSize.Width / 2))
              End If
            Next
          End If
        End If
        ' The national icon comes from colRegime: frame 1 at x+2 under rule 847, and frame 0 at
        ' x+4 otherwise.
        If game.Data.RuleVar(847) = 1 Then
          DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(colRegime).NationalIconSprite, 1), tx + 2, ty + 1)
        Else
          DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(colRegime).NationalIconSprite, 0), tx + 4, ty + 1)
        End If
      End If

      ' The first symbol pass sums SymbolWeight times Qty per symbol group and keeps the group
      ' with the largest total; on a tie, the group that reached it first wins. For example, 10 of
      ' weight 2 in group 0 (20) against 3 of weight 5 in group 1 (15) picks group 0. Starting
      ' bestWeight at -1 lets a zero-weight group still win.
      bestWeight = -1
      bestSymbol = -1
      If recon.x > 1 Then
        If game.Data.UnitObj(nr).IsHQ = False Then
          For sfIndex = 0 To game.Data.UnitObj(nr).SFCount
            sfNr = game.Data.UnitObj(nr).SFList(sfIndex)
            sftype = game.Data.SFObj(sfNr).Type
            sfqty = game.Data.SFObj(sfNr).Qty
            If game.Data.UnitObj(nr).X > -1 Then
              If sftype > -1 Then
                ' Not binds only to the comparison, so this reads (Theater <> 1) And IsSea. On a
                ' sea hex of the map selected in EditObj, such subformations do not vote. Units
                ' off the map skip this check.
                If Not game.Data.SFTypeObj(sftype).Theater = 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                  sftype = -1
                End If
              End If
            End If
            If sftype > -1 Then
              symbolgr = game.Data.SFTypeObj(sftype).SymbolGroup
              symbolpts = game.Data.SFTypeObj(sftype).SymbolWeight
              If symbolgr > -1 Then
                sftypelist(symbolgr) += symbolpts * sfqty
                If sftypelist(symbolgr) > bestWeight Then
                  bestWeight = sftypelist(symbolgr)
                  bestSymbol = symbolgr
                End If
              End If
            End If
          Next
          ' The second pass runs when a group won, or for a historical unit in HideUnit mode 2.
          ' And binds before Or, so it also runs whenever rule 344 is 0.
          If bestSymbol > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
            'Second layer symbol check
            firstGroup = bestSymbol
            bestSymbol = -1
            bestWeight = 0
            For sfIndex = 0 To game.Data.SFTypeCounter
              sftypelist(sfIndex) = 0
            Next
            For sfIndex = 0 To game.Data.UnitObj(nr).SFCount
              sfNr = game.Data.UnitObj(nr).SFList(sfIndex)
              sftype = game.Data.SFObj(sfNr).Type
              sfqty = game.Data.SFObj(sfNr).Qty

              symbolgr = game.Data.SFTypeObj(sftype).SymbolGroup
              symbolpts = game.Data.SFTypeObj(sftype).SymbolWeight

              ' When no group won, firstGroup is -1, so nothing is tallied and bestSymbol stays
              ' -1. Only a historical picture can then supply a symbol.
              If symbolgr = firstGroup And firstGroup > -1 Then
                sftypelist(sftype) += symbolpts * sfqty
                If sftypelist(sftype) > bestWeight Then
                  bestWeight = sftypelist(sftype)
                  bestSymbol = sftype
                End If
              End If
            Next

            If bestSymbol > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then
              symbolID = -1
              col2 = -1
              ' Rule 871 selects the coloured big symbol art, which needs a symbol type. The plain
              ' symbol path further down runs when the rule is off, or when neither coloured layer
              ' resolved to a sprite.
              If game.Data.RuleVar(871) > 0 And bestSymbol > -1 Then

                ' For mirrored regimes the whole of g2 is flipped horizontally. GDI+ prepends the
                ' translation, so x maps to 90 - x on the private bitmap and to 2*tx + 90 - x on a
                ' caller's surface. For example, with tx = 100, a point at 100 lands at 190 and
                ' one at 174 lands at 116.
                If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                  Dim mtx As New Drawing2D.Matrix()
                  mtx.Scale(-1.0F, 1.0F)
                  If IsNothing(toG) Then
                    mtx.Translate(-90, 0)
                  Else
                    mtx.Translate(-(2 * tx + 90), 0)
                  End If
                  g2.Transform = mtx
                End If

                symbolID = -1
                ' A sprite whose file name is systemgraphics/trans.bmp counts as absent (-1). The
                ' regime's ExtraGraphicUse takes precedence over the people's, and the last
                ' ExtraCode entry equal to that code supplies the sprite.
                If bestSymbol > -1 Then symbolID = game.Data.SFTypeObj(bestSymbol).SymbolColBigSpriteID
                If game.Data.SFTypeObj(bestSymbol).SymbolColBigFileName = "systemgraphics/trans.bmp" Then symbolID = -1

                If regime > -1 And bestSymbol > -1 Then
                  If game.Data.RegimeObj(regime).ExtraGraphicUse > -1 Then
                    For extraIndex = 0 To game.Data.SFTypeObj(bestSymbol).ExtraCounter
                      If game.Data.SFTypeObj(bestSymbol).ExtraCode(extraIndex) = game.Data.RegimeObj(regime).ExtraGraphicUse Then
                        symbolID = game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigSpriteID(extraIndex)
                        If game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigFileName(extraIndex) = "systemgraphics/trans.bmp" Then symbolID = -1
                      End If
                    Next
                  ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                    For extraIndex = 0 To game.Data.SFTypeObj(bestSymbol).ExtraCounter
                      If game.Data.SFTypeObj(bestSymbol).ExtraCode(extraIndex) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                        symbolID = game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigSpriteID(extraIndex)
                        If game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigFileName(extraIndex) = "systemgraphics/trans.bmp" Then symbolID = -1
                      End If
                    Next
                  End If
                End If


                ' Sprites narrower than 70 px are right-aligned within the 74 px counter and moved
                ' down 4; wider ones start at the corner. For example, a 50 px sprite is drawn at
                ' tx+24, ty+4.
                If symbolID > -1 Then

                  symLeft = 0
                  symTop = 0
                  symWidth = BitmapStore.GetWidth(symbolID, 0)
                  symHeight = BitmapStore.Getheight(symbolID, 0)
                  If symWidth < 70 Then
                    symLeft = (74 - symWidth)
                    symTop = 4
                  End If

                  ' BaseColor picks the tint. Value 0 means none, and 1 to 4 use the regime's
                  ' first to fourth colour set over 256. Value 5 squeezes the first colour into
                  ' about 0.38..0.63 via (c + 392) / 1024, so 128 gives 0.51. Value 6 adds 80, 200
                  ' and 80 before dividing by 512, so black becomes about (0.16, 0.39, 0.16). Any
                  ' other value draws no first layer.
                  baseColorType = game.Data.SFTypeObj(bestSymbol).BaseColor

                  colR = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red
                  colG = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green
                  colB = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue

                  If baseColorType = 0 Then
                    DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(symbolID, 0), tx + symLeft, ty + symTop, symWidth, symHeight, False)
                  ElseIf baseColorType = 1 Then
                    DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(symbolID, 0), tx + symLeft, ty + symTop, symWidth, symHeight, symWidth, symHeight, colR / 256, colG / 256, colB / 256, 1)
                  ElseIf baseColorType = 2 Then
                    colR = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red2
                    colG = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green2
                    colB = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue2
                    DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(symbolID, 0), tx + symLeft, ty + symTop, symWidth, symHeight, symWidth, symHeight, colR / 256, colG / 256, colB / 256, 1)
                  ElseIf baseColorType = 3 Then
                    colR = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red3
                    colG = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green3
                    colB = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue3
                    DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(symbolID, 0), tx + symLeft, ty + symTop, symWidth, symHeight, symWidth, symHeight, colR / 256, colG / 256, colB / 256, 1)
                  ElseIf baseColorType = 4 Then
                    colR = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red4
                    colG = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green4
                    colB = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue4
                    DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(symbolID, 0), tx + symLeft, ty + symTop, symWidth, symHeight, symWidth, symHeight, colR / 256, colG / 256, colB / 256, 1)
                  ElseIf baseColorType = 5 Then
                    DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(symbolID, 0), tx + symLeft, ty + symTop, symWidth, symHeight, symWidth, symHeight, (colR + 392) / 1024, (colG + 392) / 1024, (colB + 392) / 1024, 1)
                  ElseIf baseColorType = 6 Then
                    DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(symbolID, 0), tx + symLeft, ty + symTop, symWidth, symHeight, symWidth, symHeight, (colR + 80) / 512, (colG + 200) / 512, (colB + 80) / 512, 1)
                  End If
                End If

                ' The second coloured layer is resolved with the same trans.bmp and extra-code
                ' rules. It is drawn untinted at the same alignment, over the first layer.
                col2 = -1
                If bestSymbol > -1 Then col2 = game.Data.SFTypeObj(bestSymbol).SymbolColBigSprite2ID
                If game.Data.SFTypeObj(bestSymbol).SymbolColBigFileName2 = "systemgraphics/trans.bmp" Then col2 = -1

                If regime > -1 And bestSymbol > -1 Then
                  If game.Data.RegimeObj(regime).ExtraGraphicUse > -1 Then
                    For extraIndex = 0 To game.Data.SFTypeObj(bestSymbol).ExtraCounter
                      If game.Data.SFTypeObj(bestSymbol).ExtraCode(extraIndex) = game.Data.RegimeObj(regime).ExtraGraphicUse Then
                        col2 = game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigSprite2ID(extraIndex)
                        If game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigFileName2(extraIndex) = "systemgraphics/trans.bmp" Then col2 = -1
                      End If
                    Next
                  ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                    For extraIndex = 0 To game.Data.SFTypeObj(bestSymbol).ExtraCounter
                      If game.Data.SFTypeObj(bestSymbol).ExtraCode(extraIndex) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                        col2 = game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigSprite2ID(extraIndex)
                        If game.Data.SFTypeObj(bestSymbol).ExtraSymbolColBigFileName2(extraIndex) = "systemgraphics/trans.bmp" Then col2 = -1
                      End If
                    Next
                  End If
                End If


                If col2 > -1 Then
                  symLeft = 0
                  symTop = 0
                  If BitmapStore.GetWidth(col2, 0) < 70 Then
                    symLeft = (74 - BitmapStore.GetWidth(col2, 0))
                    symTop = 4
                  End If
                  DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(col2, 0), tx + symLeft, ty + symTop)
                End If
                ' The mirror transform is dropped here, before any text is drawn; without this the
                ' designation and figures would come out flipped too.
                g2.ResetTransform()

              End If
              If game.Data.RuleVar(871) <= 0 Or (col2 = -1 And symbolID = -1) Then
                ' The plain path starts symbolID from SymbolSpriteID and replaces it with the
                ' matching extra-code sprite when the regime or people have one. col2 is reset so
                ' that no coloured second layer carries over.
                If bestSymbol > -1 Then symbolID = game.Data.SFTypeObj(bestSymbol).SymbolSpriteID
                col2 = -1
                If regime > -1 And bestSymbol > -1 Then
                  If game.Data.RegimeObj(regime).ExtraGraphicUse > -1 Then
                    For extraIndex = 0 To game.Data.SFTypeObj(bestSymbol).ExtraCounter
                      If game.Data.SFTypeObj(bestSymbol).ExtraCode(extraIndex) = game.Data.RegimeObj(regime).ExtraGraphicUse Then symbolID = game.Data.SFTypeObj(bestSymbol).ExtraSymbolSpriteID(extraIndex)
                    Next
                  ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                    For extraIndex = 0 To game.Data.SFTypeObj(bestSymbol).ExtraCounter
                      If game.Data.SFTypeObj(bestSymbol).ExtraCode(extraIndex) = game.Data.PeopleObj(people).ExtraGraphicUse Then symbolID = game.Data.SFTypeObj(bestSymbol).ExtraSymbolSpriteID(extraIndex)
                    Next
                  End If
                End If

                'HISTORICAL SECOND LAYER
                If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                  ' In historical view, the symbol becomes the historical entry's small picture,
                  ' or, failing that, its NATO counter sprite when Counter lies inside the NATO
                  ' table. A sub-part's designation picture, with the small one tried first,
                  ' becomes the second layer.
                  If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                    symbolID = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                  Else
                    symbolID = -1
                  End If
                  If symbolID = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                    symbolID = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                  End If

                  ' The symbol sits 12 px down by default. Minimalist counters before Product 6
                  ' move it 7 px left. Rule 847 moves it up 6 in historical view and down 5 in
                  ' normal view.
                  symbolY = 12
                  If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                      col2 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                    ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                      col2 = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                    End If
                  End If

                End If
                regime = game.Data.UnitObj(nr).Regime

                If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then symbolX -= 7
                If game.EditObj.PrefMinimalistCounter = True And game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False AndAlso game.Data.Product < 6 Then symbolY += 6
                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 Then symbolY -= 6
                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 1 Then symbolY += 5

                If regime > -1 And bestSymbol > -1 Then
                  If game.Data.SFTypeObj(bestSymbol).SymbolOverrule = True Then
                    colR = 1
                    colG = 1
                    colB = 1
                  Else
                    colR = 1
                    colG = 1
                    colB = 1
                  End If

                  ' Historical pictures in HideUnit mode 2 are never mirrored. Mirrored minimalist
                  ' counters before Product 6 use symbolX = 9 in place of the earlier -7.
                  If game.Data.RegimeObj(regime).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                    Dim mtx As New Drawing2D.Matrix()
                    mtx.Scale(-1.0F, 1.0F)
                    If IsNothing(toG) Then
                      mtx.Translate(-90, 0)
                    Else
                      mtx.Translate(-(2 * tx + 90), 0)
                    End If
                    g2.Transform = mtx
                    If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then symbolX = 9
                  End If

                  ' Symbols of own units that moved or fought this turn have their channels
                  ' divided by 1.2, so 1 becomes about 0.83 and is passed as -0.17. Units that
                  ' cannot move get halved channels and 0.5 as the last argument. The transform is
                  ' reset between the two layers, so only the first layer is ever mirrored.
                  If canMove = True Or game.EditObj.PrefMinimalistCounter Then
                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                    (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                      If symbolID > 0 Then
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY, (-1 + (colR / 1.2)), (-1 + (colG / 1.2)), (-1 + (colB / 1.2)), 1)
                      End If
                      g2.ResetTransform()
                      If col2 > 0 Then
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(col2, 1), symbolX + tx, ty + symbolY, (-1 + (colR / 1.2)), (-1 + (colG / 1.2)), (-1 + (colB / 1.2)), 1)
                      End If
                    Else
                      ' With every channel at 1, as set just above, the layers are copied
                      ' unchanged through DrawSimple.
                      If colR = 1 And colG = 1 And colB = 1 Then
                        If symbolID > 0 Then
                          DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY)
                        End If
                        g2.ResetTransform()
                        If col2 > 0 Then
                          DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(col2, 1), symbolX + tx, ty + symbolY)
                        End If
                      Else
                        If symbolID > 0 Then
                          DrawMod.Draw(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY, (-1 + colR), (-1 + colG), (-1 + colB), 1)
                        End If
                        g2.ResetTransform()
                        If col2 > 0 Then
                          DrawMod.Draw(g2, BitmapStore.GetBitmap(col2, 1), symbolX + tx, ty + symbolY, (-1 + colR), (-1 + colG), (-1 + colB), 1)
                        End If
                      End If
                    End If
                  Else
                    If symbolID > 0 Then
                      DrawMod.Draw(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY, (-1 + (colR / 2)), (-1 + (colG / 2)), (-1 + (colB / 2)), 0.5)
                    End If
                    g2.ResetTransform()
                    If col2 > 0 Then
                      DrawMod.Draw(g2, BitmapStore.GetBitmap(col2, 1), symbolX + tx, ty + symbolY, (-1 + (colR / 2)), (-1 + (colG / 2)), (-1 + (colB / 2)), 0.5)
                    End If
                  End If

                Else
                  ' With no regime or no symbol type, both layers are drawn unchanged, and the
                  ' mirror is not applied.
                  If symbolID > 0 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY)
                  End If
                  g2.ResetTransform()
                  If col2 > 0 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(col2, 1), symbolX + tx, ty + symbolY)
                  End If
                End If
              End If

            End If

          End If
        Else
          'HQ symbol
          If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then symbolY = 8
          If game.Data.UnitObj(nr).IsHQ Then symbolY = 0
          regime = game.Data.UnitObj(nr).Regime

          ' An HQ always uses symbolY 0. The symbol starts as colRegime's HQSpriteNr; the
          ' historical small picture replaces it, and the NATO counter is used only when there is
          ' no small picture and Counter > 0.
          If regime > -1 Then
            symbolID = game.Data.RegimeObj(colRegime).HQSpriteNr
            If game.Data.UnitObj(nr).Historical > -1 Then
              If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                symbolID = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
              ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                symbolID = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
              End If
            End If

            ' Unless HQSpriteOverrule is set, the HQ symbol is tinted with colRegime's second
            ' colour over 256; with it set, the channels are 1 and the sprite keeps its colours.
            If Not game.Data.RegimeObj(colRegime).HQSpriteOverrule Then
              colR = CSng((game.Data.RegimeObj(colRegime).Red2 / 256)) : colG = CSng((game.Data.RegimeObj(colRegime).Green2 / 256)) : colB = CSng((game.Data.RegimeObj(colRegime).Blue2 / 256))
            Else
              colR = 1
              colG = 1
              colB = 1
            End If
            If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then symbolX -= 9
            ' HQ symbols follow the same dimming as unit symbols: divided by 1.2 after DidMove or
            ' DidAttack on the owner's turn, and 0.5 as the last argument when the unit cannot
            ' move.
            If canMove = True Or game.EditObj.PrefMinimalistCounter Then
              If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or _
              game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                DrawMod.Draw(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY, (-1 + (colR / 1.2)), (-1 + (colG / 1.2)), (-1 + (colB / 1.2)), 1)
              Else
                DrawMod.Draw(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY, (-1 + colR), (-1 + colG), (-1 + colB), 1)
              End If
            Else
              DrawMod.Draw(g2, BitmapStore.GetBitmap(symbolID, 1), symbolX + tx, ty + symbolY, (-1 + colR), (-1 + colG), (-1 + colB), 0.5)
            End If
          End If
        End If
      End If
    End If


    If OverruleHis = -1 Then
      ' Text colour defaults to colRegime's second colour. The status bars further down overwrite
      ' colR, colG and colB with their own band colours.
      colR = game.Data.RegimeObj(colRegime).Red2 : colG = game.Data.RegimeObj(colRegime).Green2 : colB = game.Data.RegimeObj(colRegime).Blue2

      If recon.x = 2 Then
        If game.Data.RuleVar(847) = 1 Then
          ' recon.y reaches GetPower only at recon level 2; otherwise -1 and FullRecon are passed.
          ' The last argument follows rule 847. The figure is capped at 999.
          power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, recon.y, False, True)
        Else
          power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, recon.y, False, False)
        End If
      Else
        If game.Data.RuleVar(847) = 1 Then
          power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
        Else
          power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
        End If
      End If
    End If
    If power > 999 Then power = 999

    ' An OverrulePower of 0 or more replaces the figure. -9999 is kept and suppresses the
    ' historical designation below. Other negative values leave the computed power in place.
    If OverrulePower > -1 Then
      power = OverrulePower
    ElseIf OverrulePower = -9999 Then
      power = -9999
    End If

    ' In overrule mode, the text colour comes from OverruleRegime's second colour.
    If OverruleHis > -1 Then
      colR = game.Data.RegimeObj(OverruleRegime).Red2
      colG = game.Data.RegimeObj(OverruleRegime).Green2
      colB = game.Data.RegimeObj(OverruleRegime).Blue2
    End If

    textX = 16
    ' Designation text appears only when recon.x > 1 or in overrule mode. It also needs either the
    ' historical view with a historical entry, or rule 847, which shows it in every view.
    If recon.x > 1 Or OverruleHis > -1 Then
      If OverruleHis = -1 Then
        hisNr = game.Data.UnitObj(nr).Historical
      Else
        hisNr = OverruleHis
      End If
      If (game.EditObj.HideUnit = 2 And hisNr > -1) Or game.Data.RuleVar(847) = 1 Then
        If hisNr > -1 And power <> -9999 Then
          ' The first letter is upper-cased. A designation counts as a bare number when it equals
          ' Str(Val(...)) after trimming. "7" qualifies; "7th Army" does not, because Val reads 7
          ' but " 7" differs.
          counterText = game.Data.HistoricalUnitObj(hisNr).CounterString
          counterText = UCase(Left(counterText, 1)) & Mid(counterText, 2)
          suffix = Str(Val(counterText))
          offby = 0
          ' offby moves unit designations 4 px down on minimalist counters before Product 6, under
          ' rule 999, in normal view.
          If game.EditObj.PrefMinimalistCounter = True And game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False AndAlso game.Data.Product < 6 Then
            offby = 0 + 4
          End If
          If Trim(counterText) = Trim(suffix) Then
            counterText = Trim(counterText)
            unitNumber = CInt(Val(counterText))

            suffix = ""
            ' The ordinal suffix comes from the last digit, with 11, 12 and 13 in the last two
            ' digits excluded. So 1 gives st, 22 gives nd, 113 gives th and 111 gives th. Adding
            ' 10 or 100 before Mod keeps the remainder non-negative for numbers down to -10.
            If (unitNumber + 10) Mod 10 = 1 And Not ((unitNumber + 100) Mod 100 = 11) Then
              suffix = suffix & "st"
            ElseIf (unitNumber + 10) Mod 10 = 2 And Not ((unitNumber + 100) Mod 100 = 12) Then
              suffix = suffix & "nd"
            ElseIf (unitNumber + 10) Mod 10 = 3 And Not ((unitNumber + 100) Mod 100 = 13) Then
              suffix = suffix & "rd"
            Else
              suffix = suffix & "th"
            End If
            ' The number and its suffix are measured in their own fonts, and their combined width
            ' is centred within the 58 px to the right of x = 16. For example, 30 px in total
            ' gives textX = 16 + 14 = 30. Minimalist counters before Product 6 centre across the
            ' full 74 px instead.
            textSize = g2.MeasureString(suffix, stdFont2)
            textWidth = CInt(textSize.Width)
            textSize = g2.MeasureString(counterText, stdFont1)
            textWidth = CInt(textWidth + textSize.Width)
            textX += CInt((58 - textWidth) / 2)
            If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textX = CInt((74 - textWidth) / 2)
            tagg = 0
            ' tagg = 1 marks a live non-HQ unit, whose number is drawn at the top. HQs and
            ' overrule counters use the lower placement. The suffix starts 2 px before the end of
            ' the number, using the number's width still held in textSize.
            If OverruleHis > -1 Then
            ElseIf game.Data.UnitObj(nr).IsHQ = False Then
              tagg = 1
            End If
            If tagg = 1 Then
              If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                Else
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
              End If
              textX = CInt(textX + (textSize.Width - 2))
              If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(suffix), stdFont2, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                Else
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(suffix), stdFont2, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(suffix), stdFont2, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
              End If
            Else
              ' An HQ's designation is drawn 28 px lower. ty is moved back once it is drawn, so
              ' later text, frames and bars keep the counter's origin.
              If game.Data.UnitObj(nr).IsHQ Then ty += 28
              If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, ty + 22, System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                Else
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, ty + 22, System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                DrawMod.DrawTextColoured(g2, Trim(counterText), stdFont1, tx + textX, ty + 22, System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))))
              End If
              textX = CInt(textX + (textSize.Width - 2))
              If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(suffix), stdFont2, tx + textX, ty + 22, System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                Else
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(suffix), stdFont2, tx + textX, ty + 22, System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(suffix), stdFont2, tx + textX, ty + 22, System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
              End If
              If game.Data.UnitObj(nr).IsHQ Then ty -= 28
            End If

          Else

            ' For named designations, a non-HQ unit gets a single line in stdFont1 at the top. It
            ' is centred over 56 px from x = 16, or over 64 px from x = 12 when the text is 60 px
            ' or wider.
            tagg = 0
            If OverruleHis > -1 Then
            ElseIf game.Data.UnitObj(nr).IsHQ = False Then
              tagg = 1
            End If
            If tagg = 1 Then

              textSize = g2.MeasureString(counterText, stdFont1)
              textWidth = CInt(textSize.Width)
              textX = 16 + CInt((56 - textWidth) / 2)
              If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textX = CInt((74 - textWidth) / 2) + 2
              If textWidth < 60 Then
                If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                  If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                  (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                  Else
                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                  End If
                Else
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2 + offby), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                textSize = g2.MeasureString(counterText, stdFont1)
                textWidth = CInt(textSize.Width)
                textX = 12 + CInt((64 - textWidth) / 2)
                If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textX = CInt((74 - textWidth) / 2)
                If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                  If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                  (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                  Else
                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                  End If
                Else
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + textX, (ty + 2), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              End If
            ElseIf game.Data.RuleVar(847) = 1 Then
              counterText = Left(counterText, Len(counterText))
              textSize = g2.MeasureString(counterText, game.BradatroFont3)
              textWidth = CInt(textSize.Width)
              ' Trailing characters are dropped until the text measures 60 px or less, and it is
              ' then centred over 64 px from x = 16. For example, a name 40 px wide starts at x =
              ' 28.
              While textWidth > 60
                counterText = Left(counterText, Len(counterText) - 1)
                textSize = g2.MeasureString(counterText, game.BradatroFont3)
                textWidth = CInt(textSize.Width)
              End While
              textX += CInt((64 - textWidth) / 2)
              If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textX = CInt((74 - textWidth) / 2)
              If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                  DrawMod.DrawTextColouredBradatro(g2, Trim(counterText), game.BradatroFont3, tx + textX, (ty + 48 - 4), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                Else
                  DrawMod.DrawTextColouredBradatro(g2, Trim(counterText), game.BradatroFont3, tx + textX, (ty + 48 - 4), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                DrawMod.DrawTextColouredBradatro(g2, Trim(counterText), game.BradatroFont3, tx + textX, (ty + 48 - 4), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
              End If
            Else
              counterText = Left(counterText, Len(counterText))
              textSize = g2.MeasureString(counterText, game.BradatroFont4)
              textWidth = CInt(textSize.Width)
              ' Without rule 847, HQ names may be up to 99 px wide in BradatroFont4. They are
              ' centred over 56 px from x = 16, so a 70 px name starts at x = 9.
              While textWidth > 99
                counterText = Left(counterText, Len(counterText) - 1)
                textSize = g2.MeasureString(counterText, game.BradatroFont4)
                textWidth = CInt(textSize.Width)
              End While
              textX += CInt((56 - textWidth) / 2)
              If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textX = CInt((74 - textWidth) / 2)
              If canMove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter Then
                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), game.BradatroFont4, tx + textX, (ty + 48), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                Else
                  DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), game.BradatroFont4, tx + textX, (ty + 48), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), game.BradatroFont4, tx + textX, (ty + 48), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
              End If
            End If
          End If
        End If

        If OverruleHis = -1 Then
          If game.Data.UnitObj(nr).IsHQ = False Then
            ' Under rule 847, with rule 999 in normal view, the power is right-aligned to x = 70
            ' at ty+60, beside the historical small icon. Otherwise, own units with
            ' TransportCounter > -1 show a white box holding TransportCounter + 1, and all other
            ' units show the power centred on x = 44 at ty+42.
            If game.Data.RuleVar(847) = 1 Then
              If game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False Then
                If game.EditObj.PrefMinimalistCounter = False Then
                  counterText = Trim(Str(power))
                  textSize = g2.MeasureString(counterText, stdFont1)
                  textX = CInt(70 - textSize.Width)

                  smallIcon = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)

                  If canMove = True Or game.EditObj.PrefMinimalistCounter Then
                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                   (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                      DrawMod.DrawTextColouredBradatro(g2, counterText, stdFont1, tx + textX, (ty + 60), System.Drawing.Color.FromArgb(205, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                      DrawMod.DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(smallIcon, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), colR / 305, colG / 255, colB / 305, 1)
                    Else
                      DrawMod.DrawTextColouredBradatro(g2, counterText, stdFont1, tx + textX, (ty + 60), System.Drawing.Color.FromArgb(205, CInt((colR)), CInt((colG)), CInt((colB))), False)
                      DrawMod.DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(smallIcon, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), colR / 255, colG / 255, colB / 255, 1)
                    End If
                  Else
                    DrawMod.DrawTextColouredBradatro(g2, counterText, stdFont1, tx + textX, (ty + 60), System.Drawing.Color.FromArgb(150, CInt((colR)), CInt((colG)), CInt((colB))), False)
                    DrawMod.DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(smallIcon, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), colR / 255, colG / 255, colB / 255, 1)
                  End If

                End If
              ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 Then
                DrawMod.DrawBlock(g2, tx + 25, ty + 49, 40, 20, 255, 255, 255, 100)
                counterText = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                textSize = g2.MeasureString(counterText, game.BradatroFont3)
                textX = CInt(14 + (30 - (textSize.Width / 2)))
                DrawMod.DrawTextColouredBradatro(g2, counterText, game.BradatroFont3, tx + textX, (ty + 48), System.Drawing.Color.White, False)
              Else
                textSize = g2.MeasureString(Trim(Str(power)), game.BradatroFont1)
                textX = CInt(14 + (30 - (textSize.Width / 2)))
                If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textX = CInt((74 - textSize.Width) / 2) + 2
                If canMove = True Or game.EditObj.PrefMinimalistCounter Then
                  If game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                  (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(power)), game.BradatroFont1, tx + textX, (ty + 42), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                  Else
                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(power)), game.BradatroFont1, tx + textX, (ty + 42), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                  End If
                Else
                  DrawMod.DrawTextColouredBradatro(g2, Trim(Str(power)), game.BradatroFont1, tx + textX, (ty + 42), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              End If
            Else
              ' Without rule 847, the power is centred on x = 44 in Stdfont4 at ty+52. Minimalist
              ' counters before Product 6 centre it on x = 39.
              textSize = g2.MeasureString(Trim(Str(power)), Stdfont4)
              textX = CInt(14 + (30 - (textSize.Width / 2)))
              If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textX = CInt((74 - textSize.Width) / 2) + 2
              If canMove = True Or game.EditObj.PrefMinimalistCounter Then
                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                  DrawMod.DrawTextColouredBradatro(g2, Trim(Str(power)), Stdfont4, tx + textX, (ty + 52), System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), False)
                Else
                  DrawMod.DrawTextColouredBradatro(g2, Trim(Str(power)), Stdfont4, tx + textX, (ty + 52), System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), False)
                End If
              Else
                DrawMod.DrawTextColouredBradatro(g2, Trim(Str(power)), Stdfont4, tx + textX, (ty + 52), System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), False)
              End If
            End If
          Else
            ' HQs show their power in Stdfont3, centred on x = 43 at ty+48, with a dark second
            ' colour. It is left out when rule 331 is on and the HQ either has no subformations or
            ' its first subformation's type is Unique.
            tagg = 1
            If game.Data.RuleVar(331) = 1 Then
              If game.Data.UnitObj(nr).SFCount > -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique Then tagg = 0
              Else
                tagg = 0
              End If
            End If
            If tagg = 1 Then
              textSize = g2.MeasureString(Trim(Str(power)), Stdfont3)
              textX = CInt(13 + (30 - (textSize.Width / 2)))
              If canMove = True Then
                If game.Data.Turn = game.Data.UnitObj(nr).Regime And _
                  (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And _
                  game.EditObj.PrefMinimalistCounter = False Then
                  DrawMod.DrawTextVic3(g2, Trim(Str(power)), Stdfont3, tx + textX, ty + 32 + 16, System.Drawing.Color.FromArgb(255, CInt((colR / 1.2)), CInt((colG / 1.2)), CInt((colB / 1.2))), Color.FromArgb(196, 0, 0, 0))
                Else
                  DrawMod.DrawTextVic3(g2, Trim(Str(power)), Stdfont3, tx + textX, ty + 32 + 16, System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), Color.FromArgb(196, 0, 0, 0))
                End If
              Else
                DrawMod.DrawTextVic3(g2, Trim(Str(power)), Stdfont3, tx + textX, ty + 32 + 16, System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), Color.FromArgb(196, 0, 0, 0))
              End If
            End If
          End If
        End If
      End If
    Else
      ' Units with too little recon (recon.x <= 1, outside overrule mode) show "?" centred on x =
      ' 38, with the same rule-331 exception as HQs.
      tagg = 1
      If game.Data.RuleVar(331) = 1 Then
        If game.Data.UnitObj(nr).SFCount > -1 Then
          If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique Then tagg = 0
        Else
          tagg = 0
        End If
      End If
      If tagg = 1 Then
        textSize = g2.MeasureString("?", Stdfont3)
        textX = CInt(38 - (textSize.Width / 2))

        If canMove = True Then
          DrawMod.DrawTextVic3(g2, "?", Stdfont3, tx + textX, ty + 32 + 16, System.Drawing.Color.FromArgb(255, CInt((colR)), CInt((colG)), CInt((colB))), Color.FromArgb(196, 0, 0, 0))
        Else
          DrawMod.DrawTextVic3(g2, "?", Stdfont3, tx + textX, ty + 32 + 16, System.Drawing.Color.FromArgb(128, CInt((colR)), CInt((colG)), CInt((colB))), Color.FromArgb(196, 0, 0, 0))
        End If
      End If
    End If

    If game.EditObj.PrefMinimalistCounter = False Then

      ' Full counters under rule 434 and Product 6 or higher get two 5x35 vertical bars. They
      ' appear on non-HQ units with rule 847 at recon level 3 or more. The left bar fills from the
      ' bottom by power over start power and is coloured by average readiness in bands at 90, 70,
      ' 50 and 30.
      If game.Data.RuleVar(434) And game.Data.Product >= 6 Then
        If game.Data.RuleVar(847) = 1 And OverruleHis = -1 And game.Data.UnitObj(nr).IsHQ = False And recon.x >= 3 Then
          startPower = game.HandyFunctionsObj.GetStartPower(nr)
          If startPower = 0 Then startPower = power

          ' barOffset is the empty top part: 34 - Int(34 * power / startPower). For example, power
          ' 30 of 40 gives 34 - 25 = 9, so colour fills the lower 26 of 35 px. Power above start
          ' power gives a negative offset, floored at 0, and a start power of 0 is replaced by the
          ' current power.
          barOffset = CInt(34 - (Int(power / startPower * 34)))
          readiness = game.HandyFunctionsObj.GetAverageRdn(nr)

          If barOffset < 0 Then barOffset = 0
          If power > 0 Then

            ' Antialiasing is turned off on g2 before the bars are drawn, and it stays off for
            ' everything drawn later in this call.
            g2.SmoothingMode = Drawing2D.SmoothingMode.None
            barRect.X = tx + 3 + 1 : barRect.Y = ty + 6 + 22 + 6 : barRect.Width = 5 : barRect.Height = 35
            DrawMod.DrawBlock(g2, barRect.X, barRect.Y, barRect.Width, barRect.Height, 0, 0, 0, 158)

            If readiness >= 90 Then
              DrawMod.DrawBlock(g2, barRect.X, barRect.Y + barOffset, barRect.Width, barRect.Height - barOffset, 0, 255, 0, 175)
            ElseIf readiness >= 70 Then
              DrawMod.DrawBlock(g2, barRect.X, barRect.Y + barOffset, barRect.Width, barRect.Height - barOffset, 200, 255, 0, 175)
            ElseIf readiness >= 50 Then
              DrawMod.DrawBlock(g2, barRect.X, barRect.Y + barOffset, barRect.Width, barRect.Height - barOffset, 255, 255, 0, 175)
            ElseIf readiness >= 30 Then
              DrawMod.DrawBlock(g2, barRect.X, barRect.Y + barOffset, barRect.Width, barRect.Height - barOffset, 0, 155, 255, 175)
            Else
              DrawMod.DrawBlock(g2, barRect.X, barRect.Y + barOffset, barRect.Width, barRect.Height - barOffset, 235, 0, 0, 175)
            End If

            DrawMod.DrawRectangle(g2, barRect.X, barRect.Y, barRect.Width, barRect.Height, 0, 0, 0, 205, 1)
          End If

          offensiveMod = game.HandyFunctionsObj.GetAverageOffensiveMod(nr)

          ' The offensive modifier is clamped to -100..0 and shifted to 0..100. For example, -40
          ' becomes 60: the bar is filled from offset 34 - Int(20.4) = 14, and the white fill gets
          ' alpha 60 + 50 = 110. A modifier of 0 or more gives a full bar at alpha 150.
          If offensiveMod < -100 Then offensiveMod = -100
          If offensiveMod > 0 Then offensiveMod = 0
          offensiveMod = offensiveMod + 100
          startPower = 100

          barPercent = CInt(Int((offensiveMod / startPower) * 100))

          barOffset = CInt(34 - (Int(offensiveMod / startPower * 34)))

          barRect.X = tx + 3 + 1 + 7 : barRect.Y = ty + 6 + 22 + 6 : barRect.Width = 5 : barRect.Height = 35
          DrawMod.DrawBlock(g2, barRect.X, barRect.Y, barRect.Width, barRect.Height, 0, 0, 0, 158)

          DrawMod.DrawBlock(g2, barRect.X, barRect.Y + barOffset, barRect.Width, barRect.Height - barOffset, 255, 255, 255, CInt(100 * barPercent / 100) + 50)

          DrawMod.DrawRectangle(g2, barRect.X, barRect.Y, barRect.Width, barRect.Height, 0, 0, 0, 205, 1)
        End If
      End If

      ' Supply indicators are drawn only for the current player's units when rule 334 is 0. Under
      ' rule 434 with Product 6 or higher, the stockpile strip is skipped.
      If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
        If game.Data.RuleVar(434) And game.Data.Product >= 6 Then
        ElseIf game.HandyFunctionsObj.GetStockpileUsePerRound(nr) > 0 AndAlso game.HandyFunctionsObj.GetArtPercent(nr, True) >= game.Data.RuleVar(899) Then
          stock = game.Data.UnitObj(nr).StockpileCurrent
          maxStock = game.HandyFunctionsObj.GetMaxStockpile(nr)
          percent = CInt(Int((stock * 100) / maxStock))
          If percent >= 75 Then
            colR = 0 : colG = 255 : colB = 0
          ElseIf percent >= 50 Then
            colR = 255 : colG = 255 : colB = 0
          ElseIf percent >= 25 Then
            colR = 0 : colG = 170 : colB = 255
          Else
            colR = 255 : colG = 0 : colB = 0
          End If
          DrawMod.DrawBlock(g2, tx + 29, ty + 70, 32, 4, 0, 0, 0, 148)
          DrawMod.DrawBlock(g2, tx + 29, ty + 70, CInt(32 * (percent / 100)), 4, CInt(colR), CInt(colG), CInt(colB), 200)
          DrawMod.DrawRectangle(g2, tx + 29, ty + 70, 32, 4, 0, 0, 0, 200, 1)
        End If

        ' The 6x6 supply square compares supply plus fuel received against supply plus fuel
        ' requested, banded like the stockpile strip. For example, 45 of 60 gives 75%, shown
        ' green. A total request of 0, or a unit with no HQ, shows green; only a negative request
        ' under an HQ shows black.
        If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
          If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
            percent = CInt(Int((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100 / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested)))
            If percent >= 75 Then
              colR = 0 : colG = 255 : colB = 0
            ElseIf percent >= 50 Then
              colR = 255 : colG = 255 : colB = 0
            ElseIf percent >= 25 Then
              colR = 0 : colG = 170 : colB = 255
            Else
              colR = 255 : colG = 0 : colB = 0
            End If
          ElseIf game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested = 0 Then
            colR = 0 : colG = 255 : colB = 0
          Else
            colR = 0 : colG = 0 : colB = 0
          End If
          ' The square sits at the top-left under rule 847 and at the bottom-left otherwise.
          If game.Data.RuleVar(847) = 1 Then
            DrawMod.DrawBlock(g2, tx + 7, ty + 20, 6, 6, CInt(colR), CInt(colG), CInt(colB), 255)
            DrawMod.DrawRectangle(g2, tx + 7, ty + 20, 6, 6, 0, 0, 0, 200, 1)
          Else
            DrawMod.DrawBlock(g2, tx + 5, ty + 63, 6, 6, CInt(colR), CInt(colG), CInt(colB), 255)
            DrawMod.DrawRectangle(g2, tx + 5, ty + 63, 6, 6, 0, 0, 0, 200, 1)
          End If
        End If
      End If

    End If

    ' ShowSameHistorical frames related historical units with a 4 px white border at alpha 172.
    ' Under rule 976, these are units sharing the selected non-HQ unit's HQ, plus that HQ itself.
    ' Otherwise they are units of the selected unit's historical entry, but only when that entry
    ' has more than one sub unit.
    highlightAlpha = 172
    If game.EditObj.ShowSameHistorical = True Then
      If game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 Then
        If game.Data.RuleVar(976) = 1 Then
          If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False AndAlso (game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr) Then
            DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, highlightAlpha, 4)
          End If
        Else
          If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
            If game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
              If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, highlightAlpha, 4)
              End If
            End If
          End If
        End If
      End If
    End If

    If OverruleHis = -1 Then

      ' Products below 4 draw a readiness gauge for the current player's non-HQ full counters, and
      ' only under rule 847. It is a 7x22 bar on the right that fills from the bottom; for
      ' example, readiness 60 fills Int(13.2) = 13 px in yellow. The historical view shows a 5x10
      ' square in the band colour instead.
      If game.Data.Product < 4 And game.Data.Turn = game.Data.UnitObj(nr).Regime And Not game.EditObj.PrefMinimalistCounter AndAlso Not game.Data.UnitObj(nr).IsHQ Then
        percent = game.HandyFunctionsObj.GetAverageRdn(nr)
        If percent >= 75 Then
          colR = 0 : colG = 255 : colB = 0
        ElseIf percent >= 50 Then
          colR = 255 : colG = 255 : colB = 0
        ElseIf percent >= 25 Then
          colR = 0 : colG = 170 : colB = 255
        Else
          colR = 255 : colG = 0 : colB = 0
        End If
        If game.Data.RuleVar(847) = 1 Then
          If game.EditObj.HideUnit <> 2 Then
            DrawMod.DrawBlock(g2, 64 + tx, ty + 20, 7, Int(22), 0, 0, 0, 150)
            DrawMod.DrawBlock(g2, 64 + tx, CInt(ty + 20 + (22 - Int(22 * (percent / 100)))), 7, CInt(Int(22 * (percent / 100))), CInt(colR), CInt(colG), CInt(colB), 190)
            DrawMod.DrawRectangle(g2, 64 + tx, ty + 20, 7, Int(22), 0, 0, 0, 150, 1)
          Else
            DrawMod.DrawBlock(g2, 67 + tx, ty + 6, 5, 10, CInt(colR), CInt(colG), CInt(colB), 255)
            DrawMod.DrawRectangle(g2, 67 + tx, ty + 6, 5, 10, 0, 0, 0, 255, 1)
          End If
        End If
      End If

      If game.Data.Turn = game.Data.UnitObj(nr).Regime Then

        ' ShowUnderHQ frames in white every own unit whose HQ is the currently selected HQ.
        If game.EditObj.ShowUnderHQ = True AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
          colR = 255 : colG = 255 : colB = 255
          DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, CInt(colR), CInt(colG), CInt(colB), 172, 4)
        End If

        ' With rule 983 on, an own unit outside its correct front zone gets a red 2 px frame, 77
        ' px square. The zone is judged by CheckIfInCorrectFrontzone at the unit's real position.
        If game.Data.RuleVar(983) > 0 Then
          If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = False Then
            DrawMod.DrawRectangle(g2, tx, ty, 77, 77, 255, 0, 0, 172, 2)
          End If
        End If
      End If
    End If

    ' Only the private-bitmap path disposes g2 and returns tmpbmp2b. The result is the shared
    ' field, so the next call of this method without a target clears it and draws over it.
    If IsNothing(toG) Then
      g2.Dispose()
      Return tmpbmp2b
    End If

  End Function

End Class
