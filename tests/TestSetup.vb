' The game keeps shared state (DrawMod.TGame, BitmapStore): its tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The small scenarios the tests play on.</summary>
Public Module TestGame
    ''' <summary>
    ''' A width x height map without graphics: one people, one troop type (40 attack and hit points,
    ''' one attack, 50% kill, 30% retreat), every move type costing 10 on the landscape, and two
    ''' regimes of that people at war; columns left of border are regime 0's, the rest regime 1's.
    ''' Round 1, regime 0 to move.
    ''' </summary>
    Public Function NewGame(Optional ByVal width As Integer = 8, Optional ByVal height As Integer = 8, Optional ByVal border As Integer = 4) As GameClass
        Dim g As New GameClass()
        g.Data = New DataClass(width, height, True)
        g.Data.AddPeople()
        g.Data.AddSFType()
        With g.Data.SFTypeObj(0)
            .AttackPower(0) = 40
            .AttackPowerDef(0) = 40
            .HitPoints(0) = 40
            .HitPointsDef(0) = 40
            .Attacks = 1
            .KillPercent = 50
            .RetreatPercent = 30
        End With
        For mt As Integer = 0 To g.Data.LandscapeTypeObj(0).MoveCost.GetUpperBound(0)
            g.Data.LandscapeTypeObj(0).MoveCost(mt) = 10
        Next
        For r As Integer = 0 To 1
            g.Data.AddRegime()
            g.Data.RegimeObj(r).People = 0
        Next
        g.Data.RegimeObj(0).RegimeRel(1) = 0
        g.Data.RegimeObj(1).RegimeRel(0) = 0
        For x As Integer = 0 To width
            For y As Integer = 0 To height
                g.Data.MapObj(0).HexObj(x, y).Regime = If(x < border, 0, 1)
            Next
        Next
        g.Data.Round = 1
        g.Data.Turn = 0
        Return g
    End Function

    ''' <summary>A unit of the regime at x, y with one fresh, rested company of qty troops of type 0; returns its number.</summary>
    Public Function AddTroops(ByVal g As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal qty As Integer) As Integer
        Dim u As Integer = g.Data.AddUnit(x, y, 0)
        g.Data.UnitObj(u).Regime = reg
        g.Data.UnitObj(u).Name = "Unit " & u
        g.Data.UnitObj(u).SupplyConsume = 100
        Dim sf As Integer = g.Data.AddSF(u)
        g.Data.SFObj(sf).Type = 0
        g.Data.SFObj(sf).People = 0
        g.Data.SFObj(sf).MoveType = -1
        g.Data.SFObj(sf).Qty = qty
        g.Data.SFObj(sf).Rdn = 100
        g.Data.SFObj(sf).Mor = 100
        g.Data.SFObj(sf).Ap = 100
        Return u
    End Function
End Module
