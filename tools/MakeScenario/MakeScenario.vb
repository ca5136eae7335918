''' <summary>
''' Writes the scenario "Small Front" to the file named by args(0), built with the game's own
''' routines and saved the way the game saves (DataClass.serialize, then zipped): a 20 x 15 map of
''' plains, forest and hills split between Blue (human, west) and Red (AI, east) at war, a town on
''' each side as supply source that produces infantry for the side's HQ, three units a side of
''' infantry and tanks under that HQ, and an event that gives Blue a message when it logs in to
''' round 2. The game offers it from scenarios/ in its main menu, with its simple editor.
''' Regenerate: MONO_IOMAP=all xvfb-run -a mono bin/Debug/net48/MakeScenario.exe "../../src/scenarios/Small Front.dc4"
''' </summary>
Module MakeScenario
    Sub Main(ByVal args() As String)
        Dim g As New GameClass()
        Dim d As New DataClass(19, 14, True)
        Dim x, y, i As Integer
        g.Data = d
        d.Name = "Small Front"
        d.Description = "Two small armies face each other across a line of hills. Blue (you) holds the west, Red (AI) the east. Each side has a town that supplies its troops and trains infantry for its HQ. Take the enemy town."

        ' Landscape 0 is the blank scenario's own; costs and defence are per movement type and unit group.
        d.AddLandscapeType()
        d.AddLandscapeType()
        Dim names() As String = {"Plains", "Forest", "Hills"}
        For x = 0 To 2
            d.LandscapeTypeObj(x).Name = names(x)
            For i = 0 To 99
                d.LandscapeTypeObj(x).MoveCost(i) = 10 + 10 * x
                d.LandscapeTypeObj(x).DefBonus(i) = 25 * x
            Next
        Next

        ' Troop types come before the regimes, whose statistics are sized by them.
        d.AddSFType()
        d.AddSFType()
        SetTroopType(d.SFTypeObj(0), "Infantry", 10, 40, 40)
        SetTroopType(d.SFTypeObj(1), "Tanks", 30, 120, 80)

        d.AddPeople()
        d.PeopleObj(0).Name = "Soldiers"
        d.AddRegime()
        d.AddRegime()
        For i = 0 To 1
            With d.RegimeObj(i)
                .Name = If(i = 0, "Blue", "Red")
                .Red = If(i = 0, 40, 200)
                .Green = 40
                .Blue = If(i = 0, 200, 40)
                .People = 0
                .AIConservative = 1
                .RegimeRel(1 - i) = 0
            End With
        Next
        d.RegimeObj(1).AI = True

        For x = 0 To 19
            For y = 0 To 14
                With d.MapObj(0).HexObj(x, y)
                    .Regime = If(x < 10, 0, 1)
                    .LandscapeType = If(Math.Abs(x - 10) <= 1 And y >= 5 And y <= 9, 2, If((x * 7 + y * 3) Mod 8 = 0, 1, 0))
                End With
            Next
        Next

        d.AddLocType()
        d.LocTypeObj(0).Name = "Town"
        d.LocTypeObj(0).isSupplySource = True
        d.LocTypeObj(0).MaxProd = 100
        ' The towns' first production slot makes infantry: 100 points / weight 50 = 2 a turn.
        d.AddItemType()
        d.ItemTypeObj(0).Name = "Infantry"
        d.ItemTypeObj(0).IsSFType = 0
        d.ItemTypeObj(0).ProdWeight = 50
        AddTown(d, "Westfield", 2, 7)
        AddTown(d, "Eastfield", 17, 7)

        AddUnit(g, "1st Infantry", 0, 8, 5, 0, 20, False)
        AddUnit(g, "2nd Infantry", 0, 8, 9, 0, 20, False)
        AddUnit(g, "1st Tanks", 0, 5, 7, 1, 8, False)
        AddUnit(g, "3rd Infantry", 1, 12, 5, 0, 20, False)
        AddUnit(g, "4th Infantry", 1, 12, 9, 0, 20, False)
        AddUnit(g, "2nd Tanks", 1, 14, 7, 1, 8, False)
        ' An HQ in each town (units 6 and 7) commands the side's units and receives the town's production.
        AddUnit(g, "Blue HQ", 0, 2, 7, 0, 5, True)
        AddUnit(g, "Red HQ", 1, 17, 7, 0, 5, True)
        For i = 0 To 5
            g.ProcessingObj.SetUnitHq(i, 6 + d.UnitObj(i).Regime)
        Next
        For i = 0 To 1
            g.ProcessingObj.SetProdHq(i, 6 + i)
            d.LocObj(i).Production(0) = 0
            d.LocObj(i).ProdPercent(0) = 100
        Next

        ' CHECK CheckRound() = 2 / EXEC ExecMessage(Blue, none, keep description, no picture) / ENDCHECK,
        ' run when a regime logs in (check mode 4).
        d.AddEvent()
        With d.EventObj(0)
            .Name = "Round 2 report"
            .CheckMode = 4
            .CommandCounter = 2
            ReDim .CommandList(2)
            For i = 0 To 2
                .CommandList(i) = New CommandClass(0)
            Next
            .CommandList(0).type = 1
            .CommandList(0).Data(0, 0) = "2"
            .CommandList(0).Data(0, 1) = "3"
            .CommandList(0).Data(1, 1) = "3"
            .CommandList(0).Data(2, 0) = "1"
            .CommandList(0).Data(2, 1) = "4"
            .CommandList(0).Data(2, 2) = "2"
            .CommandList(1).type = 3
            .CommandList(1).Data(0, 1) = "11"
            Dim vals() As String = {"0", "-1", "0", "-1"}
            For i = 0 To 3
                .CommandList(1).Data(0, 4 + 3 * i) = "4"
                .CommandList(1).Data(0, 5 + 3 * i) = vals(i)
            Next
            .CommandList(1).DataString = "Scouts report that Red is bringing up reserves. Take Eastfield before they arrive!"
            .CommandList(2).type = 2
        End With

        ' Units move by left/right clicks on the new-look map.
        d.RuleVar(701) = 1
        ' The main menu's SIMPLE EDITOR is open for it.
        d.SimpleEditor = True
        ' Round 0: not started yet; the editor can still change it, and START opens round 1.
        d.Round = 0
        d.Turn = 0
        d.serialize(args(0))
        g.HandyFunctionsObj.ZipFile(args(0))
    End Sub

    Sub SetTroopType(ByVal t As SFTypeClass, ByVal name As String, ByVal power As Integer, ByVal attack As Integer, ByVal hits As Integer)
        t.Name = name
        t.MoveType = 0
        t.PowerPts = power
        t.AttackPower(0) = attack
        t.AttackPowerDef(0) = attack
        t.HitPoints(0) = hits
        t.HitPointsDef(0) = hits
        t.KillPercent = 50
        t.RetreatPercent = 30
    End Sub

    Sub AddTown(ByVal d As DataClass, ByVal name As String, ByVal x As Integer, ByVal y As Integer)
        d.AddLoc(x, y, 0)
        d.LocObj(d.LocCounter).Name = name
        d.LocObj(d.LocCounter).Type = 0
        d.LocObj(d.LocCounter).People = 0
        d.MapObj(0).HexObj(x, y).Location = d.LocCounter
        d.MapObj(0).HexObj(x, y).VP = 10
    End Sub

    Sub AddUnit(ByVal g As GameClass, ByVal name As String, ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal sftype As Integer, ByVal qty As Integer, ByVal hq As Boolean)
        Dim d As DataClass = g.Data
        Dim u As Integer = g.ProcessingObj.NewUnit(x, y, 0, hq, reg, True).Data
        d.UnitObj(u).Name = name
        d.UnitObj(u).SupplyConsume = 100
        Dim sf As Integer = d.AddSF(u)
        d.SFObj(sf).Type = sftype
        d.SFObj(sf).People = 0
        d.SFObj(sf).Qty = qty
        d.SFObj(sf).Ap = 100
        ' The map window shows each unit's historical unit.
        d.AddHistoricalUnit()
        d.HistoricalUnitObj(d.HistoricalUnitCounter).Name = name
        d.HistoricalUnitObj(d.HistoricalUnitCounter).CounterString = Left(name, 5)
        d.HistoricalUnitObj(d.HistoricalUnitCounter).CommanderName = ""
        d.UnitObj(u).Historical = d.HistoricalUnitCounter
    End Sub
End Module
