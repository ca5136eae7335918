' Event-script handlers over the loaded game data. The Exec subs write values into sub-formation
' type records or show a message, and the Check functions read or compute one integer from
' regimes, units, hexes or the game calendar. Every hex scan and hex lookup uses
' game.EditObj.EventMap as the map index, so that field must be set before any of these run. Check
' functions take four arguments and Exec subs five, and many ignore the trailing ones; true/false
' answers come back as 1/0. Option Strict Off lets Double results such as dat3 / 100 or Int(...)
' be narrowed implicitly to the target field or Integer return type.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Sets a sub-formation type's attack and defence combat modifiers for one landscape type, or
    ''' for all of them when dat2 is negative. dat1 is the SF type index, and dat3 and dat4 are
    ''' percentages: VB's "/" divides as floating point, so dat3 = 150 stores 1.5 and dat3 = 75
    ''' stores 0.75.
    ''' </summary>
    Public Sub ExecSFTypeLandscapeMod(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).CombatModAtt(dat2) = dat3 / 100
            game.Data.SFTypeObj(dat1).CombatModDef(dat2) = dat4 / 100

        Else
            ' LandscapeTypeCounter is used as the last valid index, so the loop includes it.
            For a = 0 To game.Data.LandscapeTypeCounter
                game.Data.SFTypeObj(dat1).CombatModAtt(a) = dat3 / 100
                game.Data.SFTypeObj(dat1).CombatModDef(a) = dat4 / 100
            Next a
        End If
    End Sub

    ''' <summary>
    ''' Reads back one modifier as a percentage: dat3 = 1 gives attack, 2 gives defence, and
    ''' anything else gives 0. A stored 1.5 returns 150. Unlike ExecSFTypeLandscapeMod, dat2 must be
    ''' a real landscape index here, because there is no negative "all" case.
    ''' </summary>
    Public Function checkSFTypeLandscapeMod(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer

        If dat3 = 1 Then
            Return game.Data.SFTypeObj(dat1).CombatModAtt(dat2) * 100
        ElseIf dat3 = 2 Then
            Return game.Data.SFTypeObj(dat1).CombatModDef(dat2) * 100
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the SF type's artillery attack value against target class tar; dat and y2 are
    ''' ignored.
    ''' </summary>
    Public Function CheckSFTypeArtPower(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.SFTypeObj(nr).AttackArt(tar)
    End Function


    ''' <summary>
    ''' Returns one numeric property of SF type dat1, chosen by the code in dat2. Codes 1 to 41
    ''' match the ones ExecSFTypeStat writes. Boolean properties (3 and 17) come back as 1 or 0, and
    ''' any code without a branch returns 0.
    ''' </summary>
    Public Function CheckSFTypeStat(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim a As Integer

        If dat2 = 1 Then 'Weight
            Return game.Data.SFTypeObj(dat1).Weight
        ElseIf dat2 = 2 Then 'Carry cap
            Return game.Data.SFTypeObj(dat1).CarryCap
        ElseIf dat2 = 3 Then 'Can Paratroop
            If game.Data.SFTypeObj(dat1).CanDoParadrop = True Then Return 1 Else Return 0
        ElseIf dat2 = 4 Then 'EP cost
            Return game.Data.SFTypeObj(dat1).EP
        ElseIf dat2 = 5 Then 'BB Points
            Return game.Data.SFTypeObj(dat1).BlowBridgePts
        ElseIf dat2 = 6 Then 'Supply Need
            Return game.Data.SFTypeObj(dat1).BasicSupplyNeed
        ElseIf dat2 = 7 Then 'Supply Carry
            Return game.Data.SFTypeObj(dat1).SupplyCarry
        ElseIf dat2 = 8 Then 'Recon Pts
            Return game.Data.SFTypeObj(dat1).ReconPts
        ElseIf dat2 = 9 Then 'Hide Pts
            Return game.Data.SFTypeObj(dat1).HidePts
        ElseIf dat2 = 10 Then 'AntiSupply
            Return game.Data.SFTypeObj(dat1).AntiSupply
        ElseIf dat2 = 11 Then 'AntiSupplyR
            Return game.Data.SFTypeObj(dat1).AntiSupplyRange
        ElseIf dat2 = 12 Then 'AntiSupplySea
            Return game.Data.SFTypeObj(dat1).AntiSupplySea
        ElseIf dat2 = 13 Then 'Initiative
            Return game.Data.SFTypeObj(dat1).Initiative
        ElseIf dat2 = 14 Then 'InitiativeDef
            Return game.Data.SFTypeObj(dat1).InitiativeDef
        ElseIf dat2 = 15 Then 'Atts
            Return game.Data.SFTypeObj(dat1).Attacks
        ElseIf dat2 = 16 Then 'Frontage
            Return game.Data.SFTypeObj(dat1).Frontage
        ElseIf dat2 = 17 Then 'Backbench
            If game.Data.SFTypeObj(dat1).BackBench = True Then Return 1 Else Return 0
        ElseIf dat2 = 18 Then 'ArtRange
            Return game.Data.SFTypeObj(dat1).ArtRange
        ElseIf dat2 = 19 Then 'Fav Target Tries
            Return game.Data.SFTypeObj(dat1).FavTargetTries

        ElseIf dat2 = 20 Then 'AA Range
            Return game.Data.SFTypeObj(dat1).AARange
        ElseIf dat2 = 21 Then 'Kill Percent
            Return game.Data.SFTypeObj(dat1).KillPercent
        ElseIf dat2 = 22 Then 'Retreat Percent
            Return game.Data.SFTypeObj(dat1).RetreatPercent
        ElseIf dat2 = 23 Then 'Art SFType
            Return game.Data.SFTypeObj(dat1).ArtSFType
        ElseIf dat2 = 24 Then 'MaxAttacked
            Return game.Data.SFTypeObj(dat1).MaxAttacked
        ElseIf dat2 = 25 Then 'MoveRedux
            Return game.Data.SFTypeObj(dat1).MoveRedux
        ElseIf dat2 = 26 Then 'Hitpoint Rule
            Return game.Data.SFTypeObj(dat1).DepletingHitpointRule

        ElseIf dat2 = 27 Then 'MaxPreventPointsUsed
            Return game.Data.SFTypeObj(dat1).MaxPreventPointsUsed
        ElseIf dat2 = 28 Then 'Prevent Chance
            ' Code 28 reports the highest PreventChance over indices 0 to PreventCounter. The
            ' maximum starts at 0, so an empty or all-negative list yields 0. For example, chances
            ' 20, 35 and 10 return 35.
            Dim pc As Integer = 0
            Dim pc2 As Integer = 0
            For a = 0 To game.Data.SFTypeObj(dat1).PreventCounter
                If game.Data.SFTypeObj(dat1).PreventChance(a) > pc Then pc = game.Data.SFTypeObj(dat1).PreventChance(a)
            Next
            Return pc
        ElseIf dat2 = 29 Then 'start combat round
            Return game.Data.SFTypeObj(dat1).StartCombatRound
        ElseIf dat2 = 30 Then 'end combat round
            Return game.Data.SFTypeObj(dat1).EndCombatRound
        ElseIf dat2 = 31 Then 'move type
            Return game.Data.SFTypeObj(dat1).MoveType
        ElseIf dat2 = 32 Then
            Return game.Data.SFTypeObj(dat1).UnitGroup
        ElseIf dat2 = 33 Then
            Return game.Data.SFTypeObj(dat1).Ratio
        ElseIf dat2 = 34 Then
            Return game.Data.SFTypeObj(dat1).AntiStrucPts
        ElseIf dat2 = 35 Then
            Return game.Data.SFTypeObj(dat1).directRange
        ElseIf dat2 = 36 Then
            Return game.Data.SFTypeObj(dat1).directModFirstHex
        ElseIf dat2 = 37 Then
            Return game.Data.SFTypeObj(dat1).directModPerHex
        ElseIf dat2 = 38 Then
            Return game.Data.SFTypeObj(dat1).heightLevelDiff

        ElseIf dat2 = 39 Then
            Return game.Data.SFTypeObj(dat1).targettedByRangedChance

        ElseIf dat2 = 40 Then
            Return game.Data.SFTypeObj(dat1).scrapable
        ElseIf dat2 = 41 Then
            Return game.Data.SFTypeObj(dat1).SupplyMaxIn

        Else

            Return 0
        End If

    End Function


    ''' <summary>
    ''' Writes dat3 into the property of SF type dat1 selected by dat2, using the same codes as
    ''' CheckSFTypeStat, plus 50 to 59 for artCode slots. dat4 and datastring are not used, and
    ''' codes with no branch change nothing.
    ''' </summary>
    Public Sub ExecSFTypeStat(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer

        If dat2 = 1 Then 'weight
            game.Data.SFTypeObj(dat1).Weight = dat3
        ElseIf dat2 = 2 Then 'carrycap
            game.Data.SFTypeObj(dat1).CarryCap = dat3
        ElseIf dat2 = 3 Then 'can paratroop
            ' Code 3 changes the paradrop flag only for 1 or 0; any other value leaves it as it
            ' was.
            If dat3 = 1 Then game.Data.SFTypeObj(dat1).CanDoParadrop = True
            If dat3 = 0 Then game.Data.SFTypeObj(dat1).CanDoParadrop = False
        ElseIf dat2 = 4 Then 'EP cost
            game.Data.SFTypeObj(dat1).EP = dat3
        ElseIf dat2 = 5 Then 'Blow Bridge pts
            game.Data.SFTypeObj(dat1).BlowBridgePts = dat3
        ElseIf dat2 = 6 Then 'Supply Need
            game.Data.SFTypeObj(dat1).BasicSupplyNeed = dat3
        ElseIf dat2 = 7 Then 'Supply Carry
            game.Data.SFTypeObj(dat1).SupplyCarry = dat3
        ElseIf dat2 = 8 Then 'ReconPoints
            game.Data.SFTypeObj(dat1).ReconPts = dat3
        ElseIf dat2 = 9 Then 'HidePoints
            game.Data.SFTypeObj(dat1).HidePts = dat3
        ElseIf dat2 = 10 Then 'antisupply
            game.Data.SFTypeObj(dat1).AntiSupply = dat3
        ElseIf dat2 = 11 Then 'antisupplyRange
            game.Data.SFTypeObj(dat1).AntiSupplyRange = dat3
        ElseIf dat2 = 12 Then 'AntiSupplySea
            game.Data.SFTypeObj(dat1).AntiSupplySea = dat3
        ElseIf dat2 = 13 Then 'Initiative
            game.Data.SFTypeObj(dat1).Initiative = dat3
        ElseIf dat2 = 14 Then 'InitiativeDef
            game.Data.SFTypeObj(dat1).InitiativeDef = dat3
        ElseIf dat2 = 15 Then ' Attacks
            game.Data.SFTypeObj(dat1).Attacks = dat3
        ElseIf dat2 = 16 Then 'Frontage
            game.Data.SFTypeObj(dat1).Frontage = dat3
        ElseIf dat2 = 17 Then 'BAckbench
            ' Code 17 works differently from code 3: any value other than 1 clears BackBench.
            If dat3 = 1 Then game.Data.SFTypeObj(dat1).BackBench = True Else game.Data.SFTypeObj(dat1).BackBench = False
        ElseIf dat2 = 18 Then 'Artrange
            game.Data.SFTypeObj(dat1).ArtRange = dat3
        ElseIf dat2 = 19 Then 'favtarget
            game.Data.SFTypeObj(dat1).FavTargetTries = dat3
        ElseIf dat2 = 20 Then 'aarange
            game.Data.SFTypeObj(dat1).AARange = dat3
        ElseIf dat2 = 21 Then 'kill percent
            game.Data.SFTypeObj(dat1).KillPercent = dat3
        ElseIf dat2 = 22 Then 'retreat percent
            game.Data.SFTypeObj(dat1).RetreatPercent = dat3
        ElseIf dat2 = 23 Then 'Art SFTYPE
            game.Data.SFTypeObj(dat1).ArtSFType = dat3

        ElseIf dat2 = 24 Then 'MAxAttacked
            game.Data.SFTypeObj(dat1).MaxAttacked = dat3
        ElseIf dat2 = 25 Then 'moveredux
            game.Data.SFTypeObj(dat1).MoveRedux = dat3
        ElseIf dat2 = 26 Then 'DepletingHitpointRule
            game.Data.SFTypeObj(dat1).DepletingHitpointRule = dat3

        ElseIf dat2 = 27 Then 'MaxPreventPointsUsed
            game.Data.SFTypeObj(dat1).MaxPreventPointsUsed = dat3
        ElseIf dat2 = 28 Then 'Prevent Chance

            ' Code 28 gives every prevent slot the same chance, so a later CheckSFTypeStat code 28
            ' returns that value (or 0 if it is negative).
            For a = 0 To game.Data.SFTypeObj(dat1).PreventCounter
                game.Data.SFTypeObj(dat1).PreventChance(a) = dat3
            Next
        ElseIf dat2 = 29 Then 'start combat round
            game.Data.SFTypeObj(dat1).StartCombatRound = dat3
        ElseIf dat2 = 30 Then 'end combat round
            game.Data.SFTypeObj(dat1).EndCombatRound = dat3
        ElseIf dat2 = 31 Then 'move type
            game.Data.SFTypeObj(dat1).MoveType = dat3
        ElseIf dat2 = 32 Then
            game.Data.SFTypeObj(dat1).UnitGroup = dat3
        ElseIf dat2 = 33 Then
            game.Data.SFTypeObj(dat1).Ratio = dat3
        ElseIf dat2 = 34 Then
            game.Data.SFTypeObj(dat1).AntiStrucPts = dat3
        ElseIf dat2 = 35 Then
            game.Data.SFTypeObj(dat1).directRange = dat3
        ElseIf dat2 = 36 Then
            game.Data.SFTypeObj(dat1).directModFirstHex = dat3
        ElseIf dat2 = 37 Then
            game.Data.SFTypeObj(dat1).directModPerHex = dat3
        ElseIf dat2 = 38 Then
            game.Data.SFTypeObj(dat1).heightLevelDiff = dat3
        ElseIf dat2 = 39 Then
            game.Data.SFTypeObj(dat1).targettedByRangedChance = dat3
        ElseIf dat2 = 40 Then
            game.Data.SFTypeObj(dat1).scrapable = dat3
        ElseIf dat2 = 41 Then
            game.Data.SFTypeObj(dat1).SupplyMaxIn = dat3
        ElseIf dat2 >= 50 And dat2 <= 59 Then
            game.Data.SFTypeObj(dat1).artCode(dat2 - 50) = dat3

        End If

    End Sub


    ''' <summary>
    ''' Only dat1 (SF type) and dat2 (new reinforcement type) are used.
    ''' </summary>
    Public Sub ExecSFTypReinforcement(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        game.Data.SFTypeObj(dat1).ReinforcementType = dat2

    End Sub


    ''' <summary>
    ''' Sums the production points of locations on the regime's hexes in the event map for which
    ''' CanLocProduce(location, regnr) is false. Each location's MaxProd is scaled by its remaining
    ''' structure. CheckRegimeProducingPP is the counterpart for locations that can produce.
    ''' </summary>
    Public Function CheckOtherPeoplePP(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Dim x As Integer
        Dim y As Integer
        Dim pp As Integer
        Dim e As Integer
        Dim loctype As Integer
        Dim t As Integer

        t = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                    e = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                    loctype = game.Data.LocObj(e).Type
                    pp = game.Data.LocTypeObj(loctype).MaxProd

                    ' VB's And does not short-circuit, so CanLocProduce is called for every owned
                    ' location, even when MaxProd is 0.
                    If pp > 0 And Not game.HandyFunctionsObj.CanLocProduce(e, regnr) Then

                        ' The scale is current structural points over the type's full structural
                        ' points, and Int truncates it. MaxProd 100 with 30 of 60 points left
                        ' gives Int(100 * 0.5) = 50; with 25 of 60 left it gives Int(41.67) = 41.
                        pp = Int(pp * (game.Data.LocObj(e).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts))

                        t = t + pp

                    End If
                End If

            Next y
        Next x

        Return t

    End Function
    ''' <summary>
    ''' Same scan and damage scaling as CheckOtherPeoplePP, but it counts only locations for which
    ''' CanLocProduce is true. For a given regime, the two totals therefore split its
    ''' positive-MaxProd locations between them.
    ''' </summary>
    Public Function CheckRegimeProducingPP(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Dim x As Integer
        Dim y As Integer
        Dim pp As Integer
        Dim e As Integer
        Dim loctype As Integer
        Dim t As Integer

        t = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                    e = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                    loctype = game.Data.LocObj(e).Type
                    pp = game.Data.LocTypeObj(loctype).MaxProd

                    If pp > 0 And game.HandyFunctionsObj.CanLocProduce(e, regnr) Then

                        pp = Int(pp * (game.Data.LocObj(e).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts))

                        t = t + pp

                    End If
                End If

            Next y
        Next x

        Return t

    End Function


    ''' <summary>
    ''' Compares two strings. With modus 2 both sides are trimmed first, and modus below 3 tests for
    ''' equality with "=". With modus 3 or more it tests whether s2 occurs anywhere in s1, ignoring
    ''' case through CompareMethod.Text. The result is 1 for a match and 0 otherwise.
    ''' </summary>
    Public Function CheckCompareString(ByVal s1 As String, ByVal s2 As String, ByVal modus As Integer, ByVal data4 As Integer) As Integer
        If modus = 2 Then s1 = Trim(s1)
        If modus = 2 Then s2 = Trim(s2)
        If modus < 3 Then
            If s1 = s2 Then Return 1 Else Return 0
        Else
            If InStr(s1, s2, CompareMethod.Text) > 0 Then Return 1 Else Return 0
        End If

    End Function

    ''' <summary>
    ''' Only the first two arguments take part in the comparison.
    ''' </summary>
    Public Function CheckMin(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return Math.Min(data1, data2)

    End Function

    Public Function CheckMax(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return Math.Max(data1, data2)

    End Function
    ''' <summary>
    ''' Adds 1 to a draw from the shared DrawMod.RandyNumber generator. If Next has System.Random's
    ''' exclusive upper bound, the result runs from 1 to 100.
    ''' </summary>
    Public Function CheckRandomPercent(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return Int(DrawMod.RandyNumber.Next(0, 100) + 1)

    End Function


    ''' <summary>
    ''' Returns the landscape type index of hex (data1, data2) on the event map.
    ''' </summary>
    Public Function CheckLT(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).LandscapeType


    End Function

    ''' <summary>
    ''' Returns the sprite number of hex (data1, data2) on the event map.
    ''' </summary>
    Public Function CheckSprite(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).SpriteNr


    End Function


    ''' <summary>
    ''' Returns the area code stored in slot data3 of hex (data1, data2).
    ''' </summary>
    Public Function CheckSlot(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(data1, data2).AreaCode(data3)


    End Function


    ''' <summary>
    ''' This is the last x index rather than a count: the hex scans in this class loop 0 To MapWidth
    ''' inclusive.
    ''' </summary>
    Public Function CheckMapWidth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.MapObj(game.EditObj.EventMap).MapWidth


    End Function


    ''' <summary>
    ''' Likewise the last y index, used as the inclusive bound of the y loops.
    ''' </summary>
    Public Function CheckMapHeight(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.MapObj(game.EditObj.EventMap).MapHeight


    End Function


    ''' <summary>
    ''' Rebuilds the current game date and returns its year. With AlternateRound = -1, each round
    ''' lasts AlternateRound2 hours counted from the start hour, and the result is 0 if
    ''' AlternateRound2 is not positive. AlternateRound = 31 means one calendar month per round. Any
    ''' other value is a number of days per round.
    ''' </summary>
    Public Function CheckYear(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim d1 As Date
        Dim d2 As TimeSpan
        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                ' New Date is 1 January of year 1, so adding Year-1, Month-1 and Day-1 lands on
                ' the scenario start date.
                d1 = New Date
                d1 = d1.AddYears(game.Data.StartData.Year - 1)
                d1 = d1.AddMonths(game.Data.StartData.Month - 1)
                d1 = d1.AddDays(game.Data.StartData.Day - 1)
                d1 = d1.AddHours(game.Data.StartData.Hour)
                ' TimeSpan(days, hours, minutes, seconds), so this adds (Round-1) *
                ' AlternateRound2 hours. Round 1 is the start itself; with 6-hour rounds, round 5
                ' is 24 hours later.
                d2 = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                d1 = d1.Add(d2)
                Return d1.Year
            Else
                Return 0
            End If
        Else
            d1 = New Date
            d1 = d1.AddYears(game.Data.StartData.Year - 1)
            d1 = d1.AddMonths(game.Data.StartData.Month - 1)
            d1 = d1.AddDays(game.Data.StartData.Day - 1)
            If game.Data.AlternateRound = 31 Then
                ' Adding whole months lets rounds follow the calendar. From a 31 January start,
                ' round 2 becomes 28 or 29 February, because AddMonths clamps to the month's last
                ' day.
                d1 = d1.AddMonths((game.Data.Round - 1) * 1)
            Else
                ' Day-length rounds: a start of 22 June 1941 with AlternateRound 7 is 6 July 1941
                ' in round 3 (14 days on). This branch ignores StartData.Hour.
                d2 = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                d1 = d1.Add(d2)
            End If

            Return d1.Year
        End If

    End Function

    ''' <summary>
    ''' The same date reconstruction as CheckYear, but returning the month (1 to 12), or 0 when
    ''' hour-based rounds have no positive AlternateRound2.
    ''' </summary>
    Public Function CheckMonth(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Dim d1 As Date
        Dim d2 As TimeSpan

        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                d1 = New Date
                d1 = d1.AddYears(game.Data.StartData.Year - 1)
                d1 = d1.AddMonths(game.Data.StartData.Month - 1)
                d1 = d1.AddDays(game.Data.StartData.Day - 1)
                d1 = d1.AddHours(game.Data.StartData.Hour)
                d2 = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                d1 = d1.Add(d2)
                Return d1.Month
            Else
                Return 0
            End If
        Else
            d1 = New Date
            d1 = d1.AddYears(game.Data.StartData.Year - 1)
            d1 = d1.AddMonths(game.Data.StartData.Month - 1)
            d1 = d1.AddDays(game.Data.StartData.Day - 1)
            If game.Data.AlternateRound = 31 Then
                d1 = d1.AddMonths((game.Data.Round - 1) * 1)
            Else
                d2 = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                d1 = d1.Add(d2)
            End If
            Return d1.Month
        End If

    End Function

    ''' <summary>
    ''' The same date reconstruction again, returning the day of the month, or 0 under the same
    ''' hour-mode condition.
    ''' </summary>
    Public Function CheckDay(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim d1 As Date
        Dim d2 As TimeSpan
        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                d1 = New Date
                d1 = d1.AddYears(game.Data.StartData.Year - 1)
                d1 = d1.AddMonths(game.Data.StartData.Month - 1)
                d1 = d1.AddDays(game.Data.StartData.Day - 1)
                d1 = d1.AddHours(game.Data.StartData.Hour)
                d2 = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                d1 = d1.Add(d2)
                Return d1.Day
            Else
                Return 0
            End If
        Else
            d1 = New Date
            d1 = d1.AddYears(game.Data.StartData.Year - 1)
            d1 = d1.AddMonths(game.Data.StartData.Month - 1)
            d1 = d1.AddDays(game.Data.StartData.Day - 1)
            If game.Data.AlternateRound = 31 Then
                d1 = d1.AddMonths((game.Data.Round - 1) * 1)
            Else
                d2 = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)

                d1 = d1.Add(d2)
            End If


            Return d1.Day
        End If

    End Function

    ''' <summary>
    ''' Returns 1 when the regime is flagged as AI-controlled and 0 otherwise.
    ''' </summary>
    Public Function CheckifAI(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(reg).AI = True Then Return 1 Else Return 0

    End Function


    ''' <summary>
    ''' Returns the regime's ResPts value as it stands.
    ''' </summary>
    Public Function CheckPolPts(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.Data.RegimeObj(reg).ResPts

    End Function

    Public Function CheckVP(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Return game.HandyFunctionsObj.GetRegimeVP(reg)

    End Function

    ''' <summary>
    ''' Returns the whole days from the given date (yr, mh, dy) to the current game date, computed
    ''' the same way as CheckYear. The result is positive when the game date is later and negative
    ''' when the given date is still ahead.
    ''' </summary>
    Public Function CheckDiffDate(ByVal yr As Integer, ByVal mh As Integer, ByVal dy As Integer, ByVal data4 As Integer) As Integer
        Dim d1 As Date
        Dim d2 As Date
        Dim d3 As TimeSpan
        Dim t As Integer


        'days between   does not do months etc.

        If game.Data.AlternateRound = -1 Then
            If game.Data.AlternateRound2 > 0 Then
                d1 = New Date
                d1 = d1.AddYears(game.Data.StartData.Year - 1)
                d1 = d1.AddMonths(game.Data.StartData.Month - 1)
                d1 = d1.AddDays(game.Data.StartData.Day - 1)
                d1 = d1.AddHours(game.Data.StartData.Hour)

                d2 = New Date
                d2 = d2.AddYears(yr - 1)
                d2 = d2.AddMonths(mh - 1)
                d2 = d2.AddDays(dy - 1)
                d3 = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                d1 = d1.Add(d3)
                ' In hour mode the difference can include hours. TotalDays is narrowed to Integer,
                ' and then any positive difference adds one. Current 22 June 06:00 against 20 June
                ' gives 2.25 days, which narrows to 2 and then becomes 3; an exact 2.0 also
                ' becomes 3.
                d3 = d1.Subtract(d2)
                t = d3.TotalDays
                If d3.TotalHours > 0 Then t = t + 1
                Return t

            Else
                Return 0
            End If
        Else

            d1 = New Date
            d1 = d1.AddYears(game.Data.StartData.Year - 1)
            d1 = d1.AddMonths(game.Data.StartData.Month - 1)
            d1 = d1.AddDays(game.Data.StartData.Day - 1)
            d2 = New Date
            d2 = d2.AddYears(yr - 1)
            d2 = d2.AddMonths(mh - 1)
            d2 = d2.AddDays(dy - 1)

            If game.Data.AlternateRound = 31 Then
                d1 = d1.AddMonths((game.Data.Round - 1) * 1)

            Else
                d3 = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                d1 = d1.Add(d3)
            End If

            ' In day and month modes neither date has a time part, so TotalDays is already whole.
            ' A game date of 6 July against 1 July returns 5.
            d3 = d1.Subtract(d2)

            Return d3.TotalDays

        End If

    End Function


    ''' <summary>
    ''' Adds up UnitSupplyNeed(c, True, True) for the regime's units that have PreDef = -1 and are
    ''' on the map. Units standing on sea landscape are skipped.
    ''' </summary>
    Public Function CheckSupplyNeeded(ByVal reg As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim c As Integer
        Dim t As Integer
        t = 0

        For c = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c).PreDef = -1 And game.Data.UnitObj(c).X > -1 Then
                ' The nested If keeps this hex lookup away from units with X = -1, since And would
                ' evaluate both sides. The hex is read from the event map at the unit's X and Y.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y).LandscapeType).IsSea = False Then
                    If game.Data.UnitObj(c).Regime = reg Then

                        t = t + game.HandyFunctionsObj.UnitSupplyNeed(c, True, True)
                    End If
                End If
            End If
        Next c
        Return t
    End Function


    ''' <summary>
    ''' Returns 1 if the owner of hex (x, y) has an HQ whose hex is reached by a move prediction run
    ''' from (x, y), and 0 otherwise. Unowned hexes return 0 before any prediction runs.
    ''' </summary>
    Public Function CheckHQFor(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim c As Integer
        Dim hex As SimpleList
        hex = New SimpleList
        Dim a As Integer

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then
            Return 0
        End If
        ' The loop below reads the TempValue grid right after this call, so the two must stay in
        ' this order. An HQ counts as reached when its grid value is below 9999, the same limit
        ' passed here.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, False, True, False,
                                         False, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0,
                                         1, 0, 0, False, 0)


        For c = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c).X > -1 Then
                If game.Data.UnitObj(c).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                    If game.Data.UnitObj(c).IsHQ = True Then
                        ' The grid is indexed by the unit's own map, then its X and Y. The first
                        ' reached HQ ends the search.
                        If game.EditObj.TempValue(game.Data.UnitObj(c).Map).Value(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y) < 9999 Then Return 1
                    End If
                End If
            End If
        Next c

        Return 0

    End Function


    ''' <summary>
    ''' Sums damage-scaled MaxProd for the regime's locations whose People equals ppl; ppl = -1
    ''' takes every owned location. Unlike the two PP checks above, it does not consult
    ''' CanLocProduce or require MaxProd &gt; 0.
    ''' </summary>
    Public Function CheckSpecificPPLprod(ByVal regnr As Integer, ByVal ppl As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer

        Dim x As Integer
        Dim y As Integer
        Dim pp As Integer
        Dim e As Integer
        Dim loctype As Integer
        Dim t As Integer

        t = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                    e = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                    loctype = game.Data.LocObj(e).Type
                    pp = game.Data.LocTypeObj(loctype).MaxProd

                    If game.Data.LocObj(e).People = ppl Or ppl = -1 Then

                        pp = Int(pp * (game.Data.LocObj(e).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts))

                        t = t + pp

                    End If
                End If

            Next y
        Next x

        Return t

    End Function

    ''' <summary>
    ''' Counts or values locations on hexes owned by regnr (-1 for any owner) whose type is loctype
    ''' (-1 for any type). When data4 is 1 or more, only types with MaxProd &gt; 0 qualify.
    ''' </summary>
    Public Function CheckLocType(ByVal regnr As Integer, ByVal loctype As Integer, ByVal worth As Integer, ByVal data4 As Integer) As Integer

        Dim x As Integer
        Dim y As Integer
        Dim pp As Single
        Dim e As Integer
        Dim lt As Integer
        Dim t As Integer

        t = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then
                        e = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        lt = game.Data.LocObj(e).Type

                        If lt = loctype Or loctype = -1 Then
                            If data4 < 1 Or game.Data.LocTypeObj(lt).MaxProd > 0 Then
                                ' With worth = -1 each location counts as 1. Otherwise it adds
                                ' worth scaled by remaining structure and rounded with CInt: worth
                                ' 10 with 45 of 60 points gives 7.5, which rounds to 8 because
                                ' ties go to the even number.
                                If worth = -1 Then
                                    t = t + 1
                                Else
                                    pp = game.Data.LocObj(e).StructuralPts / game.Data.LocTypeObj(lt).StructuralPts
                                    t = t + CInt(pp * worth)
                                End If
                            End If

                        End If
                    End If
                End If

            Next y
        Next x

        Return t

    End Function

    ''' <summary>
    ''' Linear search of the regime's held action cards over indices 0 to ActionCardCounter. It
    ''' returns 1 at the first match and 0 if none matches.
    ''' </summary>
    Public Function CheckHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim c As Integer
        Dim a As Integer
        a = 0

        For c = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(c) = cardnr Then
                Return 1
            End If
        Next c

        Return 0

    End Function

    ''' <summary>
    ''' Reports the regime's DipBlock flag as 1 or 0; cardnr is not used.
    ''' </summary>
    Public Function CheckDiplomaticBlock(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim a As Integer
        a = 0

        If game.Data.RegimeObj(regnr).DipBlock = True Then
            Return 1
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Reports the regime's Sleep flag as 1 or 0.
    ''' </summary>
    Public Function CheckSleep(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer


        If game.Data.RegimeObj(regnr).Sleep = True Then
            Return 1
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Same search as CheckHasActionCard, but over the regime's played-card history instead of the
    ''' cards in hand.
    ''' </summary>
    Public Function CheckHistoryHasActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Dim c As Integer
        Dim a As Integer
        a = 0

        For c = 0 To game.Data.RegimeObj(regnr).ActionCardHistoryCounter
            If game.Data.RegimeObj(regnr).ActionCardHistory(c) = cardnr Then
                Return 1
            End If
        Next c

        Return 0

    End Function

    ''' <summary>
    ''' Passes both texts to the main form's SuperImposeMessage; the numeric arguments and
    ''' datastring are ignored.
    ''' </summary>
    Public Sub ExecSuperImposeMessage(ByVal text1 As String, ByVal text2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        game.FormRef.SuperImposeMessage(text1, text2)

    End Sub

    ''' <summary>
    ''' Sums the Qty of sub-formations of type sftype in units on matching hexes, where regime = -1
    ''' counts every regime. There is no wildcard for sftype here, unlike Checksftypeinxy.
    ''' </summary>
    Public Function Checksftypeinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim t As Integer
        Dim sf As Integer
        Dim u As Integer
        ' A slot below 1 turns the filter off and counts the whole map, so area slot 0 cannot be
        ' filtered by code.
        If areaslot < 1 Then
            areaslot = 0
            areacode = -1
        End If
        t = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Or areacode = -1 Then
                    For c = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                        u = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)
                        If game.Data.UnitObj(u).Regime = regime Or regime = -1 Then
                            For sf = game.Data.UnitObj(u).SFCount To 0 Step -1
                                If game.Data.SFObj(game.Data.UnitObj(u).SFList(sf)).Type = sftype Then t = t + game.Data.SFObj(game.Data.UnitObj(u).SFList(sf)).Qty
                            Next sf

                        End If

                    Next c
                End If
            Next y
        Next x
        Return t
    End Function


    ''' <summary>
    ''' Sums GetPowerPtsAbsolute over units on hexes in area code areacode of slot areaslot, or on
    ''' every hex when areaslot = -1. A unit qualifies if its regime, or its regime's UberRegime,
    ''' equals regime, and regime = -1 takes all units. A positive val4 passes True as the second
    ''' argument.
    ''' </summary>
    Public Function Checkpowerpointsinarea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regime As Integer, ByVal val4 As Integer) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim t As Integer
        Dim u As Integer
        t = 0
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If areaslot = -1 Then

                    For c = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                        u = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)
                        ' Or does not short-circuit, so the unit's regime record is read even when
                        ' regime = -1.
                        If game.Data.UnitObj(u).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(u).Regime).UberRegime = regime Or regime = -1 Then
                            If val4 > 0 Then
                                t = t + game.HandyFunctionsObj.GetPowerPtsAbsolute(u, True, True)
                            Else
                                t = t + game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                            End If

                        End If

                    Next c

                Else

                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                        For c = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                            u = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)
                            If game.Data.UnitObj(u).Regime = regime Or game.Data.RegimeObj(game.Data.UnitObj(u).Regime).UberRegime = regime Or regime = -1 Then
                                If val4 > 0 Then
                                    t = t + game.HandyFunctionsObj.GetPowerPtsAbsolute(u, True, True)
                                Else
                                    t = t + game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                                End If

                            End If

                        Next c
                    End If
                End If

            Next y
        Next x
        Return t
    End Function
    ''' <summary>
    ''' Scans the whole map but only acts on the hex equal to (x, y), so coordinates off the map
    ''' return 0 instead of failing. It sums sub-formation Qty of type sftype (-1 for all types) for
    ''' the regime, with -1 meaning any regime.
    ''' </summary>
    Public Function Checksftypeinxy(ByVal x As Integer, ByVal y As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer

        Dim c As Integer
        Dim t As Integer
        Dim sf As Integer
        Dim u As Integer
        Dim xx As Integer
        Dim yy As Integer
        t = 0
        For xx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For yy = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If xx = x And yy = y Then
                    For c = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitCounter
                        u = game.Data.MapObj(game.EditObj.EventMap).HexObj(xx, yy).UnitList(c)
                        If game.Data.UnitObj(u).Regime = regime Or regime = -1 Then
                            For sf = game.Data.UnitObj(u).SFCount To 0 Step -1
                                If game.Data.SFObj(game.Data.UnitObj(u).SFList(sf)).Type = sftype Or sftype = -1 Then t = t + game.Data.SFObj(game.Data.UnitObj(u).SFList(sf)).Qty
                            Next sf

                        End If

                    Next c
                End If
            Next yy
        Next xx
        Return t
    End Function


    ''' <summary>
    ''' Returns rule variable nr, optionally multiplied by 100, and Int floors the result. With m100
    ''' = 1, a value of 1.5 gives 150; without it, 2.75 gives 2 and -2.5 gives -3.
    ''' </summary>
    Public Function Checkrulevar(ByVal nr As Integer, ByVal m100 As Integer, ByVal sftype As Integer, ByVal regime As Integer) As Integer

        If m100 = 1 Then
            Return Int(game.Data.RuleVar(nr) * 100)
        Else
            Return Int(game.Data.RuleVar(nr))
        End If
    End Function

    ''' <summary>
    ''' Totals the regime's kills from SKills(sfType, round) for rounds 1 up to the current round.
    ''' type selects all SF types (-1), one SF type (its index), or a unit group (1000 plus the
    ''' group, so 1003 means UnitGroup 3). round = -1 takes every round, and a round beyond the
    ''' current one yields 0. Report values other than 0 or 1 also yield 0.
    ''' </summary>
    Public Function CheckRegimeKills(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        'report 0= number, report 1= powerpoints
        Dim t As Integer
        Dim s As Integer
        Dim r As Integer
        t = 0
        For r = 1 To game.Data.Round
            For s = 0 To game.Data.SFTypeCounter

                If type = -1 Or type = s Or (type >= 1000 And (type - 1000) = game.Data.SFTypeObj(s).UnitGroup) Then
                    If round = -1 Or r = round Then
                        If report = 0 Then
                            t = t + game.Data.RegimeObj(regnr).SKills(s, r)
                        ElseIf report = 1 Then
                            ' For power points, each kill is weighted by the SF type's PowerPts: 4
                            ' kills of a type worth 12 add 48.
                            t = t + (game.Data.RegimeObj(regnr).SKills(s, r) * game.Data.SFTypeObj(s).PowerPts)
                        End If


                    End If
                End If

            Next s
        Next r

        Return t

    End Function

    ''' <summary>
    ''' Mirrors CheckRegimeKills over the regime's SLoss table, with the same type, round and report
    ''' rules.
    ''' </summary>
    Public Function CheckRegimeLosses(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        'report 0= number, report 1= powerpoints
        Dim t As Integer
        Dim s As Integer
        Dim r As Integer
        t = 0
        For r = 1 To game.Data.Round
            For s = 0 To game.Data.SFTypeCounter

                If type = -1 Or type = s Or (type >= 1000 And (type - 1000) = game.Data.SFTypeObj(s).UnitGroup) Then
                    If round = -1 Or r = round Then
                        If report = 0 Then
                            t = t + game.Data.RegimeObj(regnr).SLoss(s, r)
                        ElseIf report = 1 Then
                            ' Losses weighted by PowerPts, in the same way as the kill total.
                            t = t + (game.Data.RegimeObj(regnr).SLoss(s, r) * game.Data.SFTypeObj(s).PowerPts)
                        End If


                    End If
                End If

            Next s
        Next r

        Return t

    End Function


End Class
