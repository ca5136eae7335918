Imports System.Runtime.Serialization

Partial Public Class DataClass
    Implements ISerializable

    ''' <summary>
    ''' Resets every rule slot from 0 to RuleCounter, then writes the description, the group and,
    ''' unless namesonly is True, the starting value of each rule. With namesonly True, RuleVar
    ''' keeps whatever values the scenario already holds, so the call can refresh descriptions on
    ''' loaded data without changing any setting. RuleGroup is still written for every rule named
    ''' below in that mode, so any grouping the data already had for those slots is replaced.
    ''' </summary>
    Public Sub SetDefaultRules(Optional namesonly As Boolean = False)
        ' lop is used only as the counter of the clearing loop. Nothing after the loop reads it,
        ' and each later write uses a literal slot number.
        Dim lop As Integer
        ' The bounds are inclusive, so RuleString, RuleVar and RuleGroup each need at least
        ' RuleCounter + 1 entries. Every literal index below must also fit those arrays, or the
        ' write throws IndexOutOfRangeException. A slot above RuleCounter but inside the arrays is
        ' never cleared here, so it would keep its old text unless a later line names it.
        ' RuleGroup2 is not cleared in this loop at all: a secondary group set before the call
        ' survives the reset, and only slots 265, 335 and 890 get it written below.
        For lop = 0 To RuleCounter
            ' In namesonly mode the value and the group are left alone and only the text is
            ' blanked. A slot that no later line names then ends up with an empty description but
            ' keeps its previous value.
            If namesonly = False Then RuleVar(lop) = 0
            ' The text is cleared before anything is written, so the literals below alone decide
            ' every description from 0 to RuleCounter. Two calls in a row with the same
            ' AllowHeightMap setting leave the same texts as a single call.
            RuleString(lop) = ""
            ' With namesonly False, group 0 becomes the result for any slot that no later line
            ' names. Such slots then sit in the same group as the OBSOLETE and NOT USED entries
            ' that are given group 0 explicitly.
            If namesonly = False Then RuleGroup(lop) = 0
        Next
        ' Slots are written in source order and the last write wins. Slot 2 is marked OBSOLETE
        ' here with value 6 and group 0, but the rail transfer entry further down writes slot 2
        ' again. The effective defaults are therefore value 2, group 1 and the rail text. Moving
        ' either block, or deleting the later one, changes what slot 2 holds.
        RuleString(2) = "OBSOLETE"
        ' In namesonly mode neither this value write nor the later rail write happens. Slot 2 then
        ' keeps its stored number, while its text and group still end up as the rail entry's,
        ' because those writes are unguarded.
        If namesonly = False Then RuleVar(2) = 6
        RuleGroup(2) = 0
        ' The OBSOLETE slots in this opening block still receive nonzero starting values (0.25, 5,
        ' 50, 0.5, 1 and 0.2). The OBSOLETE and NOT USED slots further down are written with 0.
        RuleString(34) = "OBSOLETE"
        ' Fractional defaults such as 0.25 here, and many below, rely on RuleVar holding
        ' non-integer values.
        If namesonly = False Then RuleVar(34) = 0.25
        RuleGroup(34) = 0
        RuleString(39) = "OBSOLETE"
        If namesonly = False Then RuleVar(39) = 5
        RuleGroup(39) = 0
        RuleString(45) = "OBSOLETE"
        If namesonly = False Then RuleVar(45) = 0.25
        RuleGroup(45) = 0
        RuleString(62) = "OBSOLETE"
        If namesonly = False Then RuleVar(62) = 50
        RuleGroup(62) = 0
        RuleString(71) = "OBSOLETE"
        If namesonly = False Then RuleVar(71) = 0.5
        RuleGroup(71) = 0

        RuleString(72) = "OBSOLETE"
        If namesonly = False Then RuleVar(72) = 1
        RuleGroup(72) = 0

        ' Slot 76 gets an empty description yet still a value of 100. An empty text does not mean
        ' the slot carries no value.
        RuleString(76) = ""
        If namesonly = False Then RuleVar(76) = 100
        RuleGroup(76) = 0

        ' Slot 6 is written out of numeric order, after 76. Order only changes the outcome where a
        ' slot is written twice, and slot 6 is written here alone.
        RuleString(6) = "OBSOLETE"
        If namesonly = False Then RuleVar(6) = 0.2
        RuleGroup(6) = 0

        RuleString(43) = "OBSOLETE"
        If namesonly = False Then RuleVar(43) = 1
        ' Slots 51, 52 and 53 are rising AP thresholds of 100, 150 and 200, all inside slot 3's
        ' 250 AP supply range. By their descriptions, a unit 160 AP from its source is past the
        ' 50% step but short of the 25% step. The defaults are in ascending order, and each one
        ' lies below slot 3.
        RuleGroup(43) = 0

        ' Slots 0, 1 and 2 hold movement type numbers, not costs. Land and rail both end up with
        ' type 2 and sea with type 8, so land and rail transfers share one movement type unless a
        ' scenario separates them.
        RuleString(0) = "Land Transfer Movement Type Nr used"
        If namesonly = False Then RuleVar(0) = 2
        RuleGroup(0) = 1
        RuleString(1) = "Sea Tranfer Movement Type Nr used"
        If namesonly = False Then RuleVar(1) = 8
        RuleGroup(1) = 1
        ' Overwrites the OBSOLETE entry written for slot 2 at the top of the method. These are the
        ' defaults slot 2 actually ends up with.
        RuleString(2) = "Rail Transfer Movement Type Nr used"
        If namesonly = False Then RuleVar(2) = 2
        RuleGroup(2) = 1
        ' Supply reaches 250 AP by default, while strategic transfer (slot 78) reaches 1000 AP.
        ' The supply falloff steps in 51 to 53 all lie inside the 250.
        RuleString(3) = "Supply Action Point Range"
        If namesonly = False Then RuleVar(3) = 250
        RuleGroup(3) = 1
        ' Its text names no off value, so the default 0 stands as a landscape type number rather
        ' than a disabled setting.
        RuleString(38) = "Use which landscapetype for unit movementtype logo prediction"
        If namesonly = False Then RuleVar(38) = 0
        RuleGroup(38) = 1
        RuleString(78) = "Transfer Action Point Range"
        If namesonly = False Then RuleVar(78) = 1000
        RuleGroup(78) = 1

        ' Supply gets its own movement type number, 9, distinct from the transfer types 2 and 8
        ' held in slots 0 to 2.
        RuleString(99) = "Supply Movement Type Nr used"
        If namesonly = False Then RuleVar(99) = 9
        RuleGroup(99) = 1

        ' Both map thresholds compare against "=>x vp" by their text. With the defaults 5 and 1, a
        ' hex worth 3 VP meets the small threshold but not the big one, and a hex worth 5 meets
        ' both.
        RuleString(148) = "Show Big VPs on Mini & Strategic Map (=>x vp)"
        If namesonly = False Then RuleVar(148) = 5
        RuleGroup(148) = 14
        RuleString(149) = "Show small VPs on Mini & Strategic Map (=>x vp)"
        If namesonly = False Then RuleVar(149) = 1
        RuleGroup(149) = 14


        ' Only 0 and 1 are described, picking a white or a black highlight.
        RuleString(302) = "Highlighted hex color white (0) - black(1)"
        If namesonly = False Then RuleVar(302) = 0
        RuleGroup(302) = 14
        ' The value is an alpha fraction. Per its text, the default 0.3 gives a light tint and
        ' higher values add more color.
        RuleString(306) = "Highlighted hex color alpha value (default 0.3 put higher for more color)"
        If namesonly = False Then RuleVar(306) = 0.3
        RuleGroup(306) = 14

        ' Air supply reuses movement type 9, the same default as the supply movement type written
        ' in slot 99. Its range in slot 858 is also 9 AP.
        RuleString(857) = "Airsupply Supply MovementType"
        If namesonly = False Then RuleVar(857) = 9
        RuleGroup(857) = 1
        RuleString(858) = "Airsupply Supply Range in AP"
        If namesonly = False Then RuleVar(858) = 9
        RuleGroup(858) = 1

        ' The rule reads 16 consecutive regime variables, x to x+15. With a value of 20 it would
        ' use regimevars 20 to 35. The default 0 leaves the prediction off.
        RuleString(335) = "Which regimevar #(x to x+15) gives prediction of supply points (0=disabl)"
        If namesonly = False Then RuleVar(335) = 0
        RuleGroup(335) = 1
        ' RuleGroup2 gives this rule a second group, 19 (the DC2 AI group), on top of its primary
        ' group 1. It is written even in namesonly mode, and the clearing loop never resets it.
        RuleGroup2(335) = 19

        ' The easy strategic transfer mode is off by default. Slot 351 below adds a startup charge
        ' in AP, and with its default 0 a strategic transfer within slot 78's 1000 AP range pays
        ' nothing extra up front.
        RuleString(350) = "Use easy Strategic Transfer Mode? (0=no, 1=yes)"
        If namesonly = False Then RuleVar(350) = 0
        RuleGroup(350) = 1
        RuleString(351) = "Startupcost for Strategic Transfer in AP"
        If namesonly = False Then RuleVar(351) = 0
        RuleGroup(351) = 1
        ' Each capacity type uses a pair of slots. The first (851, 853, 855) names the regimevar,
        ' and the one after it (852, 854, 856) gives the quantity charged per 1000 CAP points. All
        ' six default to 0.
        RuleString(851) = "LandCap use costs Regimevar #"
        If namesonly = False Then RuleVar(851) = 0
        RuleGroup(851) = 1
        RuleString(852) = "LandCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then RuleVar(852) = 0
        RuleGroup(852) = 1

        RuleString(853) = "NavyCap use costs Regimevar #"
        If namesonly = False Then RuleVar(853) = 0
        RuleGroup(853) = 1
        RuleString(854) = "NavyCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then RuleVar(854) = 0
        RuleGroup(854) = 1

        RuleString(855) = "RailCap use costs Regimevar #"
        If namesonly = False Then RuleVar(855) = 0
        RuleGroup(855) = 1
        RuleString(856) = "RailCap 1000 CAP pts use costs Regimevar Qty"
        If namesonly = False Then RuleVar(856) = 0
        RuleGroup(856) = 1

        ' The default 0 keeps the fuel cost on own power transfers. It takes 1 to waive it.
        RuleString(886) = "No fuel cost for own power transfer. 0=no, 1=yes"
        If namesonly = False Then RuleVar(886) = 0
        RuleGroup(886) = 1


        ' By its text this slot serves two purposes: the recon threshold below which nothing is
        ' seen, and the free recon points an owned hex gets. Both are 2, so an owned hex reaches
        ' the threshold by itself.
        RuleString(8) = "Minimum Recon Pts needed to see anything / Free recon points for owned hex"
        If namesonly = False Then RuleVar(8) = 2
        RuleGroup(8) = 2
        ' With these defaults, 3 ZOC points are enough for a neutral hex but not for an enemy hex,
        ' which needs 4.
        RuleString(9) = "Minimum Zoc Pts needed to capture an enemy hex"
        If namesonly = False Then RuleVar(9) = 4
        RuleGroup(9) = 2
        RuleString(10) = "Minimum Zoc Pts needed to capture a neutral hex"
        If namesonly = False Then RuleVar(10) = 1
        RuleGroup(10) = 2
        ' Recon modifiers fall steeply with distance: 1, 0.25, 0.05 and 0.01 for distances 1 to 4.
        ' A source worth 100 recon points therefore gives 25 at distance 2 and 1 at distance 4.
        RuleString(11) = "Recon Dist 1 Modifier"
        If namesonly = False Then RuleVar(11) = 1
        RuleGroup(11) = 2
        RuleString(12) = "Recon Dist 2 Modifier"
        If namesonly = False Then RuleVar(12) = 0.25
        RuleGroup(12) = 2
        RuleString(13) = "Recon Dist 3 Modifier"
        If namesonly = False Then RuleVar(13) = 0.05
        RuleGroup(13) = 2
        RuleString(14) = "Recon Dist 4 Modifier"
        If namesonly = False Then RuleVar(14) = 0.01
        RuleGroup(14) = 2
        ' The ZOC modifiers default to 1 at distance 1 and 0 beyond. With these defaults, only
        ' distance 1 contributes ZOC points.
        RuleString(21) = "Zoc Dist 1 Modifier"
        If namesonly = False Then RuleVar(21) = 1
        RuleGroup(21) = 2
        RuleString(22) = "Zoc Dist 2 Modifier"
        If namesonly = False Then RuleVar(22) = 0
        RuleGroup(22) = 2
        RuleString(23) = "Zoc Dist 3 Modifier"
        If namesonly = False Then RuleVar(23) = 0
        RuleGroup(23) = 2
        RuleString(24) = "Zoc Dist 4 Modifier"
        If namesonly = False Then RuleVar(24) = 0
        RuleGroup(24) = 2
        ' Slot 40 is a ratio, not a count. With the default 4, a hex held by 3 enemy ZOC points
        ' needs 12 own points by its description, and the absolute minimums in slots 9 and 10
        ' still apply.
        RuleString(40) = "X times more ZOC points needed than enemy ZOC pts to capture a hex"
        If namesonly = False Then RuleVar(40) = 4
        RuleGroup(40) = 2
        ' Partial unit info needs 30 recon points and full info 250. The partial threshold is kept
        ' below the full one.
        RuleString(55) = "Minimal Recon Pts needed for partial Info on Unit"
        If namesonly = False Then RuleVar(55) = 30
        RuleGroup(55) = 2
        RuleString(56) = "Recon Pts needed for full Info on Unit"
        If namesonly = False Then RuleVar(56) = 250
        RuleGroup(56) = 2
        ' One of the few switches here that start enabled: neutral hexes are conquered at the
        ' start of the turn by default.
        RuleString(79) = "Auto Conquer neutral hex start of turn (1=yes)"
        If namesonly = False Then RuleVar(79) = 1
        RuleGroup(79) = 2

        ' This minimum is counted in power points, a separate measure from the ZOC points in slots
        ' 9, 10 and 40. By its text it covers enemy hexes. No power point minimum for neutral
        ' hexes is written here.
        RuleString(307) = "Minimum Power Points needed to capture enemy hex"
        If namesonly = False Then RuleVar(307) = 10
        RuleGroup(307) = 2

        ' With the default 1, entering enemy ZOC costs 1 extra AP, and crossing a river into it
        ' costs 2 by the doubling in the text.
        RuleString(323) = "AP Penalty for entering enemy ZOC. Double value for crossing river into enemy ZOC."
        If namesonly = False Then RuleVar(323) = 1
        RuleGroup(323) = 2

        ' The text names no off value. The default 0 is written as a movement type number, like
        ' slots 0 to 2.
        RuleString(945) = "Ferry effectivity only for movement type #X"
        If namesonly = False Then RuleVar(945) = 0
        RuleGroup(945) = 2

        ' Defaults to 1, so original ownership is tracked unless a scenario turns it off.
        RuleString(840) = "Keep original owner for correct ally ownership returning with reconquest. 0=no 1=yes."
        If namesonly = False Then RuleVar(840) = 1
        RuleGroup(840) = 2

        ' The value doubles as the event number. The default 1 both enables the call and selects
        ' event 1, so 0 is the only value that turns it off.
        RuleString(843) = "Call event# after move,production or battle. 0=no. 1=event #."
        If namesonly = False Then RuleVar(843) = 1
        RuleGroup(843) = 2

        ' Defaults to 1, so ZOC capture of locations is off. The value 2 also stops road capture.
        RuleString(901) = "No ZOC capture of ANY locations. 0=off. 1=on. 2=also no roads capture"
        If namesonly = False Then RuleVar(901) = 1
        RuleGroup(901) = 2
        ' Defaults to 1, so engineers cannot repair locations unless a scenario sets this to 0.
        RuleString(902) = "Disable that engineers can repair locations. 0=normal. 1=disabled."
        If namesonly = False Then RuleVar(902) = 1
        RuleGroup(902) = 2

        ' Defaults to 1, hiding labels and location names on shrouded hexes.
        RuleString(874) = "Hide labels + loc.names on shrowded hexes with peek-info? 0=no. 1=yes."
        If namesonly = False Then RuleVar(874) = 1
        RuleGroup(874) = 2
        ' From here the entries carry group 3. Groups are written slot by slot, so an entry placed
        ' inside a run can still belong to another group, as slot 452 does further down.
        RuleString(33) = "Supply Weight"
        If namesonly = False Then RuleVar(33) = 0.1
        RuleGroup(33) = 3
        ' The default 0 is again a movement type number, the same kind of value as slots 0, 1, 2
        ' and 99.
        RuleString(41) = "Excess Supply at HQ uses MovementType Nr"
        If namesonly = False Then RuleVar(41) = 0
        RuleGroup(41) = 3
        ' Read with slots 52 and 53, these texts give full supply below 100 AP from the source. A
        ' unit 120 AP away gets 75%.
        RuleString(51) = "only 75% supply at Action Point distance"
        If namesonly = False Then RuleVar(51) = 100
        RuleGroup(51) = 3
        RuleString(52) = "only 50% supply at Action Point distance"
        If namesonly = False Then RuleVar(52) = 150
        RuleGroup(52) = 3
        RuleString(53) = "only 25% supply at Action Point distance"
        If namesonly = False Then RuleVar(53) = 200
        RuleGroup(53) = 3
        ' With the default 3, an upgrade that needs 20 supply points is counted as 60 production
        ' points by this text.
        RuleString(77) = "1 Supply Point Costs X Production Points (for calculation of upgrade cost)"
        If namesonly = False Then RuleVar(77) = 3
        RuleGroup(77) = 3
        ' A landing from sea without a port costs 100 AP extra by default. That is ten times the
        ' enemy territory entry cost of 10 held in slot 4.
        RuleString(82) = "ActionPoint penalty for  from sea to land without port"
        If namesonly = False Then RuleVar(82) = 100
        RuleGroup(82) = 3
        ' This is a multiplier. The default 20 scales anti supply points twentyfold on a sea hex
        ' next to an enemy port, while 1 would leave them as they are.
        RuleString(303) = "Anti Supply Point Multiplier if on sea hex next to enemy port."
        If namesonly = False Then RuleVar(303) = 20
        RuleGroup(303) = 3
        ' The word "too" in the text means the transfer losses from anti supply already apply to
        ' other transfers. The value 1 extends them to land transfers.
        RuleString(309) = "Enable transfer losses for Anti Supply on land transfers too (0=no, 1=yes)"
        If namesonly = False Then RuleVar(309) = 0
        RuleGroup(309) = 3
        ' The 250 AP in the text matches the default supply range in slot 3.
        RuleString(324) = "Enable Hardcore Supply rules, only 250ap from High Hq (1=yes, 0=no)"
        If namesonly = False Then RuleVar(324) = 0
        RuleGroup(324) = 3
        ' Slot 336 packs several modes into one number. The values 1 and 2 choose whether removal
        ' happens after or before supply is given. Any value above 100 enables removal after
        ' supply and also acts as the threshold: 150 removes only supply above 150 at the high
        ' command.
        RuleString(336) = "Remove excess supply HQs.(1=yes after give sup, 2=yes before give sup, >100 = yes after but remove only sup >x at highC, 0=no)"
        If namesonly = False Then RuleVar(336) = 0
        RuleGroup(336) = 3

        ' When set to 1, a transfer has to respect models by its text. The default 0 leaves that
        ' off.
        RuleString(801) = "Enforce Models when attempting to transfer (1=yes, 0=no)"
        If namesonly = False Then RuleVar(801) = 0
        RuleGroup(801) = 3

        RuleString(883) = "Maximum auto-reinf percentage (at 100% supply level)"
        If namesonly = False Then RuleVar(883) = 0
        RuleGroup(883) = 3

        ' This is the easy counterpart of slot 324's hardcore supply rule, with only the high HQ
        ' and the others instead of a full HQ chain. Both default to 0.
        RuleString(887) = "Enable High HQ Supply/AutoReinf EASY rules which means no HARDCORE chain of HQs just high and the others (1=yes, 0=no)"
        If namesonly = False Then RuleVar(887) = 0
        RuleGroup(887) = 3


        ' Group 4 gathers movement and engineering entries. Slots 4 and 44 are written after 32,
        ' which changes nothing, since each of them is written once.
        RuleString(7) = "Bridge Structural Pts"
        If namesonly = False Then RuleVar(7) = 500
        RuleGroup(7) = 4
        ' The value -1 turns road and bridge building off. The default 0 is a road type number, so
        ' engineers can build road type 0 by default.
        RuleString(32) = "RoadType your engineers can build. (-1 = no bridge/no road building)"
        If namesonly = False Then RuleVar(32) = 0
        RuleGroup(32) = 4
        RuleString(4) = "Enemy Territory entry extra AP cost"
        If namesonly = False Then RuleVar(4) = 10
        RuleGroup(4) = 4
        RuleString(44) = "Minimum Action Points for navy left if out of supply."
        ' By its text this covers navy out of supply only. Such a ship keeps at least 30 AP.
        If namesonly = False Then RuleVar(44) = 30
        RuleGroup(44) = 4

        ' The text refers to slot 505 ("Disable Blow Bridge") for the engineer case. That slot is
        ' written further down, in group 12.
        RuleString(305) = "Bridges cannot be destroyed by combat (see 505 for engineers). 0=no , 1=yes"
        If namesonly = False Then RuleVar(305) = 0
        RuleGroup(305) = 4
        RuleString(308) = "Dont show broken bridges sprites. 0=no show them , 1=yes hide broken bridge"
        If namesonly = False Then RuleVar(308) = 0
        RuleGroup(308) = 4
        RuleString(320) = "Only allow bridge building if road is already on both sides. 0=no , 1=yes"
        If namesonly = False Then RuleVar(320) = 0
        RuleGroup(320) = 4
        ' Written among the group 4 bridge rules but filed in group 14, so anything that lists
        ' group 4 does not show it.
        RuleString(452) = "Road over river acts as bridge (1=yes, 0=no)"
        If namesonly = False Then RuleVar(452) = 0
        RuleGroup(452) = 14
        ' The default 0 means movement does not cost EP.
        RuleString(321) = "Lose EP on movement. 0=no , 1=yes"
        If namesonly = False Then RuleVar(321) = 0
        RuleGroup(321) = 4
        RuleString(322) = "Disallow supply transfer & setting reserve supply prefs for HQ. 0=no, 1=yes"
        If namesonly = False Then RuleVar(322) = 0
        RuleGroup(322) = 4
        ' Per the text, the zones come from groupnames 740 and 741. This slot only switches free
        ' movement on or off.
        RuleString(814) = "Allow Free Movement (0=no/1=yes) (can be split in zones by setting groupnames 740,741)"
        If namesonly = False Then RuleVar(814) = 0
        RuleGroup(814) = 4
        ' Readiness modifiers are multipliers. A transfer to the same HQ keeps the most (0.75), a
        ' new HQ or a strategic transfer keeps 0.5, and a transfer outside the HQ keeps 0.25.
        RuleString(48) = "Readiness modifier for assigning new HQ"
        If namesonly = False Then RuleVar(48) = 0.5
        RuleGroup(48) = 5
        RuleString(49) = "Readiness modifier for transfer to same HQ unit"
        If namesonly = False Then RuleVar(49) = 0.75
        RuleGroup(49) = 5
        RuleString(50) = "Readiness modifier for transfer outside HQ"
        If namesonly = False Then RuleVar(50) = 0.25
        RuleGroup(50) = 5
        ' Slot 59 caps the readiness rise after autodrop at 30, and slot 60 sets a floor of 10, by
        ' their texts. Slot 61 gives the autodrop as a percentage applied before supply.
        RuleString(59) = "Max Readiness increase compared to before autodrop"
        If namesonly = False Then RuleVar(59) = 30
        RuleGroup(59) = 5
        RuleString(60) = "Minimum readiness allowed"
        If namesonly = False Then RuleVar(60) = 10
        RuleGroup(60) = 5
        RuleString(61) = "Autodrop Readiness  in % , before supply"
        If namesonly = False Then RuleVar(61) = 40
        RuleGroup(61) = 5
        RuleString(131) = "Readiness modifier for strategic transfer"
        If namesonly = False Then RuleVar(131) = 0.5
        RuleGroup(131) = 5
        RuleString(36) = "staff Xp loss with transfers/ getting new troops"
        If namesonly = False Then RuleVar(36) = 0.25
        RuleGroup(36) = 6
        ' Engineer points can be saved for at most 5 turns by default.
        RuleString(42) = "Max turns Engineer Points can be saved up"
        If namesonly = False Then RuleVar(42) = 5
        RuleGroup(42) = 6
        ' By these descriptions, free XP stops at 40 and grows by at most 10 per turn, so a unit
        ' starting from 0 needs 4 turns to reach the limit. Both stay below the 100 cap in slot
        ' 81.
        RuleString(63) = "Free XP up to xp point limit"
        If namesonly = False Then RuleVar(63) = 40
        RuleGroup(63) = 6
        RuleString(64) = "Max Free XP a turn"
        If namesonly = False Then RuleVar(64) = 10
        RuleGroup(64) = 6
        ' This is a fraction of base morale. A unit with base morale 60 recovers at most 15 per
        ' turn with the default 0.25.
        RuleString(65) = "Max normal Morale recovery per turn of basemorale value"
        If namesonly = False Then RuleVar(65) = 0.25
        RuleGroup(65) = 6

        RuleString(75) = "XP modifier for staff of combat individual xp at 100% staff level"
        If namesonly = False Then RuleVar(75) = 1
        RuleGroup(75) = 6
        ' The text gives 1 and 2 as examples. The default 1.5 lies between them, so growth slows
        ' more than at 1 and less than at 2.
        RuleString(80) = "Xp growth modifier (1-4). 1=50% at 50xp/40% at 60xp. 2=25% at 50xp/16% at 60xp, etc.."
        If namesonly = False Then RuleVar(80) = 1.5
        RuleGroup(80) = 6
        RuleString(81) = "Max XP allowed "
        If namesonly = False Then RuleVar(81) = 100
        RuleGroup(81) = 6

        ' The scale runs against its numbers: 0 stands for all and 1 for none, with 0.5 for half,
        ' per its text.
        RuleString(926) = "XP Modifier for disbanding. 0=all. 0.5=half. 1=none."
        If namesonly = False Then RuleVar(926) = 0
        RuleGroup(926) = 6

        ' By default an HQ costs 3 PP and a formation 1 PP. Slot 904 below uses the same 3 as the
        ' base cost of an officerpool switch.
        RuleString(46) = "PP Cost for formation"
        If namesonly = False Then RuleVar(46) = 1
        RuleGroup(46) = 7
        RuleString(47) = "PP Cost for HQ"
        If namesonly = False Then RuleVar(47) = 3
        RuleGroup(47) = 7

        ' The default 0 leaves high command HQs mobile. With 1 they cannot move and are destroyed
        ' on retreat.
        RuleString(894) = "High Command HQs (historical type) cannot move. And will be destroyed on retreat. 0=no rule 1=rule enabled. "
        If namesonly = False Then RuleVar(894) = 0
        RuleGroup(894) = 7

        RuleString(904) = "Base PP Cost for officerpool switch. "
        If namesonly = False Then RuleVar(904) = 3
        RuleGroup(904) = 7

        ' Slot 896 keeps officerpool changes away from historical high command HQs when set to 1.
        RuleString(896) = "High Command HQs (historical) cannot get officer changed by officerpool. 0=no dont use rule, 1=yes cannot get changed "
        If namesonly = False Then RuleVar(896) = 0
        RuleGroup(896) = 7
        ' The polarity is reversed here: 0 keeps the card-loss rule active and 1 cancels it. Slot
        ' 355 covers cards when the officer changes through the officerpool.
        RuleString(897) = "HQs lose action cards when unit is assigned to them. 0=yes. 1=no cancel this losing cards rule. "
        If namesonly = False Then RuleVar(897) = 0
        RuleGroup(897) = 7
        ' The default 0 leaves the rule disabled. With 1, an HQ cannot play cards on a unit whose
        ' HQ changed this turn.
        RuleString(944) = "HQs cannot play action cards on a unit whose HQ has been changed in this turn. 0=rule disabled. 1=enable rule. "
        If namesonly = False Then RuleVar(944) = 0
        RuleGroup(944) = 7
        ' This slot holds a hisvar type number. By its text, that hisvar is diminished when a unit
        ' is assigned and cleared when it moves out of the officerpool. The value 0 leaves it
        ' unused.
        RuleString(907) = "hisvar type X to diminish when unit is assigned or to clear when moved out from officerpool. (0=dont use) hisvar Type X= "
        If namesonly = False Then RuleVar(907) = 0
        RuleGroup(907) = 7


        ' Corps level is given here as HQ type 5, the same number slot 888 uses for Corps HQs.
        RuleString(927) = "Only Corps level HQs (type=5) give combat and morale bonus. 0=no, 1=yes"
        If namesonly = False Then RuleVar(927) = 0
        RuleGroup(927) = 7


        ' Marked DISABLEd and placed in group 0, alongside the OBSOLETE slots.
        RuleString(314) = "DISABLEd"
        If namesonly = False Then RuleVar(314) = 0
        RuleGroup(314) = 0
        ' By the descriptions of 73 and 74, HQ power stays at 100% up to 2 hexes and loses 20% per
        ' further hex. At 4 hexes that is 100 - 2 x 20 = 60%. Slot 987 lets the AI use its own
        ' distance instead of this one.
        RuleString(73) = "Distance (in hex) at which hq pow mod stays 100%"
        If namesonly = False Then RuleVar(73) = 2
        RuleGroup(73) = 8
        RuleString(74) = "-X% for hq pow for every distance step beyond 100% distance "
        If namesonly = False Then RuleVar(74) = 20
        RuleGroup(74) = 8
        ' These are fractions added on: per the texts, at 100% staff level and HQ power, 0.5 is
        ' +50% combat and 0.25 is +25% morale.
        RuleString(140) = "Basic staff 100%level and hqpow combat modifier in + 0.x "
        If namesonly = False Then RuleVar(140) = 0.5
        RuleGroup(140) = 8
        RuleString(141) = "Basic staff at 100%level and hqpow morale modifier in 0.x "
        If namesonly = False Then RuleVar(141) = 0.25
        RuleGroup(141) = 8
        ' The value 0 removes the limit. The default 3 allows at most three HQs in one chain of
        ' command.
        RuleString(304) = "Max number of HQs in a chain of command. 0=no limit. >0=specified limit."
        If namesonly = False Then RuleVar(304) = 3
        RuleGroup(304) = 8


        ' Group 9 collects combat rules from here. The bridge attack river penalty modifier
        ' defaults to 0.5.
        RuleString(5) = "Bridge attack river penalty modifier"
        If namesonly = False Then RuleVar(5) = 0.5
        RuleGroup(5) = 9
        RuleString(30) = "Hex minimum StackMax"
        If namesonly = False Then RuleVar(30) = 100
        RuleGroup(30) = 9
        ' With 50 frontage points allowed per hexside, one hexside alone stays below the 100 caps
        ' that slots 833 and 834 set for air and artillery attacks on a hex.
        RuleString(31) = "AttackMax Per Hexside in FrontagePts"
        If namesonly = False Then RuleVar(31) = 50
        RuleGroup(31) = 9
        ' With the default 5, destroying 40 power points gives 8 officer XP.
        RuleString(35) = "PowerPts Destroyed gives 1 officer XP"
        If namesonly = False Then RuleVar(35) = 5
        RuleGroup(35) = 9
        ' Slots 37 and 301 work together: the capitulation test uses rulevar(301) as its readiness
        ' ceiling. Changing the default 25 in slot 301 therefore also changes when this morale
        ' test applies.
        RuleString(37) = "Equal to this morale = capitulation chance rnd()>rdn/301 IF also Rdn < rulevar(301)"
        If namesonly = False Then RuleVar(37) = 10
        RuleGroup(37) = 9
        RuleString(70) = "Panic chance if more casualties than morale can cope"
        If namesonly = False Then RuleVar(70) = 0.25
        RuleGroup(70) = 9
        ' This is another switch that starts enabled, like slot 79: air missions into shroud are
        ' allowed by default.
        RuleString(100) = "Allow Air Move/Bombing/Recon/Paradrop missions into shroud? (1=yes)"
        If namesonly = False Then RuleVar(100) = 1
        RuleGroup(100) = 9
        ' Only the land attacker's counter attack factor is reduced, to 0.5. The other three
        ' counter attack modifiers start at 1.
        RuleString(101) = "Counter Attack modifier for attacker on land"
        If namesonly = False Then RuleVar(101) = 0.5
        RuleGroup(101) = 9
        RuleString(102) = "Counter Attack modifier for defender on land"
        If namesonly = False Then RuleVar(102) = 1
        RuleGroup(102) = 9
        RuleString(103) = "Counter Attack modifier for attacker on sea/air"
        If namesonly = False Then RuleVar(103) = 1
        RuleGroup(103) = 9
        RuleString(104) = "Counter Attack modifier for defender on sea/air"
        If namesonly = False Then RuleVar(104) = 1
        RuleGroup(104) = 9
        RuleString(105) = "Flak assistance outside own hex modifier"
        If namesonly = False Then RuleVar(105) = 0.5
        RuleGroup(105) = 9
        ' Attacking costs the attacker up to 1 and the defender up to 0.5 of the readiness
        ' penalty, by these two texts.
        RuleString(106) = "Attacker max readiness penalty if attacking"
        If namesonly = False Then RuleVar(106) = 1
        RuleGroup(106) = 9
        RuleString(107) = "Defender max readiness penalty if attacking"
        If namesonly = False Then RuleVar(107) = 0.5
        RuleGroup(107) = 9
        ' Paradrops and amphibious assaults get the largest defender factor, 3. Land surprise and
        ' rebel advantage use 2.
        RuleString(108) = "Landsurprise defender modifier"
        If namesonly = False Then RuleVar(108) = 2
        RuleGroup(108) = 9
        RuleString(109) = "Paradrop defender modifier"
        If namesonly = False Then RuleVar(109) = 3
        RuleGroup(109) = 9
        RuleString(110) = "Amphibious asault defender modifier"
        If namesonly = False Then RuleVar(110) = 3
        RuleGroup(110) = 9
        RuleString(111) = "Rebel Advantage modifier"
        If namesonly = False Then RuleVar(111) = 2
        RuleGroup(111) = 9
        ' Fire on retreating attackers is cut to 0.25, and fire on panicking defenders is doubled.
        ' The other two cases start at 1.
        RuleString(112) = "Modifier if shooting at orderly retreating attacker"
        If namesonly = False Then RuleVar(112) = 0.25
        RuleGroup(112) = 9
        RuleString(113) = "Modifier if shooting at orderly retreating defender"
        If namesonly = False Then RuleVar(113) = 1
        RuleGroup(113) = 9
        RuleString(114) = "Modifier if shooting at panicking attacker"
        If namesonly = False Then RuleVar(114) = 1
        RuleGroup(114) = 9
        RuleString(115) = "Modifier if shooting at panicking defender"
        If namesonly = False Then RuleVar(115) = 2
        RuleGroup(115) = 9
        RuleString(116) = "Max readiness penalty on hitpoints for defending individual"
        If namesonly = False Then RuleVar(116) = 0.25
        RuleGroup(116) = 9
        ' The XP modifier from the power point difference is bounded between 0.1 and 3. Keep the
        ' minimum below the maximum.
        RuleString(117) = "Minimal xp modifier due to powerpoint difference"
        If namesonly = False Then RuleVar(117) = 0.1
        RuleGroup(117) = 9
        RuleString(118) = "Maximal xp modifier due to powerpoint difference"
        If namesonly = False Then RuleVar(118) = 3
        RuleGroup(118) = 9
        ' A kill scores 30 XP, a retreat 10 and a pin 0 by default, so pinning earns no XP unless
        ' a scenario raises slot 121.
        RuleString(119) = "Score Kill gives XP pts"
        If namesonly = False Then RuleVar(119) = 30
        RuleGroup(119) = 9
        RuleString(120) = "Score Retreat gives XP pts"
        If namesonly = False Then RuleVar(120) = 10
        RuleGroup(120) = 9
        RuleString(121) = "Score Pinned gives XP pts"
        If namesonly = False Then RuleVar(121) = 0
        RuleGroup(121) = 9
        ' Loss rates in 122 to 127 are whole percentages (50 means 50%). The concentric bonuses
        ' below are instead stored as fractions.
        RuleString(122) = "Score Retreat Readiness loss %"
        If namesonly = False Then RuleVar(122) = 50
        RuleGroup(122) = 9
        RuleString(123) = "Score Pinned Readiness loss %"
        If namesonly = False Then RuleVar(123) = 50
        RuleGroup(123) = 9
        RuleString(124) = "Score Retreat Morale loss %"
        If namesonly = False Then RuleVar(124) = 25
        RuleGroup(124) = 9
        RuleString(125) = "Score Pinned Morale loss %"
        If namesonly = False Then RuleVar(125) = 10
        RuleGroup(125) = 9
        ' A retreat removes all entrenchment (100%), while a pin removes half.
        RuleString(126) = "Score Retreat Entrench loss %"
        If namesonly = False Then RuleVar(126) = 100
        RuleGroup(126) = 9
        RuleString(127) = "Score Pinned Entrench loss %"
        If namesonly = False Then RuleVar(127) = 50
        RuleGroup(127) = 9

        ' Filed in group 19 with the DC2 AI rules although written among the group 9 combat
        ' entries. No RuleGroup2 entry is written for it.
        RuleString(996) = "Revised Panic Rules (always possible) (0=no, 1=yes) "
        If namesonly = False Then RuleVar(996) = 0
        RuleGroup(996) = 19

        ' By default, damage to structures from air missions that are not bombing is cut to a
        ' quarter.
        RuleString(128) = "If Air and not a bombing mission anti-struc pts damage done modifier"
        If namesonly = False Then RuleVar(128) = 0.25
        RuleGroup(128) = 9
        ' By its text, an individual that panics loses 50% of its morale with this default.
        RuleString(129) = "Morale % penalty if individual panics"
        If namesonly = False Then RuleVar(129) = 50
        RuleGroup(129) = 9
        RuleString(130) = "Max Supply Consume modifier"
        If namesonly = False Then RuleVar(130) = 0.75
        RuleGroup(130) = 9
        ' Concentric bonuses are stored as the fraction of the percentage in their text: 10% is
        ' 0.1, 150% is 1.5 and 250% is 2.5. Changing the text without the value, or the value
        ' without the text, makes the two disagree.
        RuleString(132) = "Concentric Attack Default 10% bonus"
        If namesonly = False Then RuleVar(132) = 0.1
        RuleGroup(132) = 9
        RuleString(133) = "Concentric Attack Default 25% bonus"
        If namesonly = False Then RuleVar(133) = 0.25
        RuleGroup(133) = 9
        RuleString(134) = "Concentric Attack Default 50% bonus"
        If namesonly = False Then RuleVar(134) = 0.5
        RuleGroup(134) = 9
        RuleString(135) = "Concentric Attack Default 75% bonus"
        If namesonly = False Then RuleVar(135) = 0.75
        RuleGroup(135) = 9
        RuleString(136) = "Concentric Attack Default 100% bonus"
        If namesonly = False Then RuleVar(136) = 1
        RuleGroup(136) = 9
        RuleString(137) = "Concentric Attack Default 150% bonus"
        If namesonly = False Then RuleVar(137) = 1.5
        RuleGroup(137) = 9
        RuleString(138) = "Concentric Attack Default 200% bonus"
        If namesonly = False Then RuleVar(138) = 2
        RuleGroup(138) = 9
        RuleString(139) = "Concentric Attack Default 250% bonus"
        If namesonly = False Then RuleVar(139) = 2.5
        RuleGroup(139) = 9
        ' Counter battery fire is off by default. Slot 480, in the height map block, gives revised
        ' counter-battery rules.
        RuleString(142) = "Allow artillery to fireback if artillery attack. (counter battery fire) 0=no, 1=yes"
        If namesonly = False Then RuleVar(142) = 0
        RuleGroup(142) = 9

        RuleString(925) = "Allow counter-attack when already beyond max-attacked. 0=no, 1=yes"
        If namesonly = False Then RuleVar(925) = 0
        RuleGroup(925) = 9

        ' Step 1 defaults to -1, the only negative starting value in this method. Steps 2 to 4
        ' default to 0.
        RuleString(143) = "Divisional Bonus Step 1"
        If namesonly = False Then RuleVar(143) = -1
        RuleGroup(143) = 9
        RuleString(144) = "Divisional Bonus Step 2"
        If namesonly = False Then RuleVar(144) = 0
        RuleGroup(144) = 9
        RuleString(145) = "Divisional Bonus Step 3"
        If namesonly = False Then RuleVar(145) = 0
        RuleGroup(145) = 9
        RuleString(146) = "Divisional Bonus Step 4"
        If namesonly = False Then RuleVar(146) = 0
        RuleGroup(146) = 9
        ' By default an intercept reaches half of the normal range, so a unit with range 10
        ' intercepts out to 5.
        RuleString(147) = "Intercept range as 0.x of normal range"
        If namesonly = False Then RuleVar(147) = 0.5
        RuleGroup(147) = 9
        ' Reading its description together with slot 31's
        ' frontage cap, the default 3 limits how far the attack value is divided when a hex is
        ' max-attacked.
        RuleString(300) = "Max division of attackval due to maxattacked"
        If namesonly = False Then RuleVar(300) = 3
        RuleGroup(300) = 9
        ' Read together with slot 37. The value 0 turns surrender on retreat off entirely.
        RuleString(301) = "If retreat with rdn <x chance for surrender (0=never)"
        If namesonly = False Then RuleVar(301) = 25
        RuleGroup(301) = 9
        RuleString(316) = "Non Artillery Land Attacks 1st round modifier. <1 is a penalty. 1=normal"
        If namesonly = False Then RuleVar(316) = 0
        RuleGroup(316) = 9
        RuleString(317) = "Non Artillery Land Attacks 2nd round modifier. <1 is a penalty. 1=normal"
        If namesonly = False Then RuleVar(317) = 0
        RuleGroup(317) = 9
        RuleString(318) = "Do airstrike on empty hex? 1=yes 0=no"
        If namesonly = False Then RuleVar(318) = 0
        RuleGroup(318) = 9
        RuleString(319) = "On startup lower Kill ratio to retreat hit. 1=no changes. 0.x = lower."
        If namesonly = False Then RuleVar(319) = 0
        RuleGroup(319) = 9

        ' The text counts the penalty per combat round fought with 100 stack points and caps it at
        ' 10 times the value. With the value 2, five rounds add 10 AP, and fifteen rounds stop at
        ' 20.
        RuleString(325) = "Extra AP cost to move into hex (ap combat penalty) per combat round (fought with 100 stack points). Max 10 times this value."
        If namesonly = False Then RuleVar(325) = 0
        RuleGroup(325) = 9

        RuleString(341) = "Airstrike always fights up all its action points like bombing attack (0=no 1=yes) "
        If namesonly = False Then RuleVar(341) = 0
        RuleGroup(341) = 9

        ' Here 1 disables a feature, counter attacks, while most switches nearby use 1 to enable
        ' one.
        RuleString(807) = "No counterattacks. 1=disable counter attacks. 0=keep counterattacks "
        If namesonly = False Then RuleVar(807) = 0
        RuleGroup(807) = 9

        ' Both frontage caps default to 100, while 0 would switch them off. These rules are
        ' therefore active by default.
        RuleString(833) = "AttackMax in FrontagePts for Air to Ground battle in hex. 0=not active"
        If namesonly = False Then RuleVar(833) = 100
        RuleGroup(833) = 9
        RuleString(834) = "AttackMax in FrontagePts for Artillery attack on hex. 0=not active"
        If namesonly = False Then RuleVar(834) = 100
        RuleGroup(834) = 9
        ' Slot 836 sets how much of slot 835's starting cut wears off each round. It has no effect
        ' while 835 stays at 0.
        RuleString(835) = "Airfield suprise start reduce attackpower % in combat. 0=none/rule not active"
        If namesonly = False Then RuleVar(835) = 0
        RuleGroup(835) = 9
        RuleString(836) = "Airfield suprise reducement diminishment every round."
        If namesonly = False Then RuleVar(836) = 0
        RuleGroup(836) = 9
        ' Slots 837 and 838 give the failure chance at the edge of the intercept radius and at
        ' distance 0. Either one at 0 disables the rule.
        RuleString(837) = "Intercept Chance Rule. Percentage chance of fail to intercept at edge of radius. 0=dont use rule"
        If namesonly = False Then RuleVar(837) = 0
        RuleGroup(837) = 9
        RuleString(838) = "Intercept Chance Rule. Percentage chance of fail to intercept at theoretical 0 distance. 0=dont use rule"
        If namesonly = False Then RuleVar(838) = 0
        RuleGroup(838) = 9

        ' The default 0 reports kills and losses in the round they are reported. The value 1 moves
        ' them to the round they happened.
        RuleString(841) = "Put combat kills/loss statistics in the round they happened (as opposed to round they get reported in). 1=yes."
        If namesonly = False Then RuleVar(841) = 0
        RuleGroup(841) = 9

        ' On this scale 0 keeps the full XP bonus and 100 removes it. The value 50 keeps half.
        RuleString(876) = "Dont Use only % of xp bonus on hp. 0=normal/default.. 50=50%.. max 100%=no xp bonus on hitpoints."
        If namesonly = False Then RuleVar(876) = 0
        RuleGroup(876) = 9
        RuleString(877) = "Dont Use only % of xp bonus on att points. 0=normal/default.. 50=50%.. max 100%=no xp bonus on attack points."
        If namesonly = False Then RuleVar(877) = 0
        RuleGroup(877) = 9

        ' Here 0 means no modifier is applied at all, which is not the same as 1. Per the text,
        ' 0.5 halves and 2 doubles.
        RuleString(895) = "Artillery capable equipment gets retreat kill modifier in NON-artillery attack. 0=no modifier used!. >0 is modifier use: 0.5 = half, 2=double"
        If namesonly = False Then RuleVar(895) = 0
        RuleGroup(895) = 9

        ' With 1, a location taken by another side has its structural points set to 0.
        RuleString(898) = "When location is taking from any side by another side structural points are set to 0. 0=no, 1=yes"
        If namesonly = False Then RuleVar(898) = 0
        RuleGroup(898) = 9


        ' Group 15 gathers ally and navy ambush rules. With the default 0, an ambushed navy loses
        ' 25 AP per the text instead of fighting a battle.
        RuleString(326) = "Navy movement can get ambushed. 0=no 25 ap losee. 1=yes battle."
        If namesonly = False Then RuleVar(326) = 0
        RuleGroup(326) = 15
        ' Recon sharing in slot 328 and ally support against another ally in slot 342 both start
        ' off.
        RuleString(328) = "Allies share recon. 0=no 1=yes."
        If namesonly = False Then RuleVar(328) = 0
        RuleGroup(328) = 15

        RuleString(342) = "Allies support ally vs other ally. 0=no 1=yes."
        If namesonly = False Then RuleVar(342) = 0
        RuleGroup(342) = 15


        ' Group 16 starts here. Slots 339, 340 and 910 to 912 refine auto reinforcement, which
        ' this switch leaves off by default.
        RuleString(337) = "Use Auto Reinforce (0=no, 1=yes)"
        If namesonly = False Then RuleVar(337) = 0
        RuleGroup(337) = 16

        RuleString(977) = "Forbid disbanding units by replacement% setting (0=no, 1=yes)"
        If namesonly = False Then RuleVar(977) = 0
        RuleGroup(977) = 16

        ' Three slots allow up to three movement types to be kept, and 0 in a slot leaves it
        ' empty.
        RuleString(910) = "Auto Reinforce Mobility MoveType To Keep #1 (0=none)"
        If namesonly = False Then RuleVar(910) = 0
        RuleGroup(910) = 16
        RuleString(911) = "Auto Reinforce Mobility MoveType To Keep #2 (0=none)"
        If namesonly = False Then RuleVar(911) = 0
        RuleGroup(911) = 16
        RuleString(912) = "Auto Reinforce Mobility MoveType To Keep #3 (0=none)"
        If namesonly = False Then RuleVar(912) = 0
        RuleGroup(912) = 16

        ' Slot 354 switches the unit integrity rules on. This slot chooses whether integrity is
        ' measured against start power (0) or the historical unit ideal (1).
        RuleString(884) = "Unit Integrity based on: 0=start power, 1=hist.unit ideal"
        If namesonly = False Then RuleVar(884) = 0
        RuleGroup(884) = 16


        ' Written among group 16 entries but filed in group 12. Per its text, the value X forms
        ' the hexlibvar name "oilX", so 3 looks up "oil3".
        RuleString(949) = "HexLibVar-based oil use (0=dont, >0 is the X in the hexlibvar name 'oilX' thats used for looking up regimeslot#)"
        If namesonly = False Then RuleVar(949) = 0
        RuleGroup(949) = 12

        ' Slot 885 has no description but is still placed in group 16, so that group holds one
        ' entry with empty text.
        RuleString(885) = ""
        If namesonly = False Then RuleVar(885) = 0
        RuleGroup(885) = 16

        ' This OBSOLETE slot sits between two auto reinforce rules and uses group 0, like the
        ' opening OBSOLETE block.
        RuleString(338) = "OBSOLETE"
        If namesonly = False Then RuleVar(338) = 0
        RuleGroup(338) = 0
        RuleString(339) = "Auto Reinforce Max AP range"
        If namesonly = False Then RuleVar(339) = 0
        RuleGroup(339) = 16
        ' The value -1 means free, 0 to 2 pick a single cap type, and 3 takes all, per the text.
        ' The default 0 is one of the single cap type values.
        RuleString(340) = "Auto Reinforce Use CapTypes (-1=free, 0-2=only that cap type, 3=all)"
        If namesonly = False Then RuleVar(340) = 0
        RuleGroup(340) = 16
        ' Slot 343 stays in group 16, while slot 344, written right after it, is filed in group
        ' 12.
        RuleString(343) = "Use Officerpool (1=yes)"
        If namesonly = False Then RuleVar(343) = 0
        RuleGroup(343) = 16
        RuleString(344) = "Use Historical Units (1=yes)"
        If namesonly = False Then RuleVar(344) = 0
        RuleGroup(344) = 12
        ' Both NOT USED entries get value 0 and group 0, the same as the OBSOLETE slots in the
        ' opening block.
        RuleString(346) = "NOT USED"
        If namesonly = False Then RuleVar(346) = 0
        RuleGroup(346) = 0
        RuleString(347) = "-NOT USED-"
        If namesonly = False Then RuleVar(347) = 0
        RuleGroup(347) = 0
        ' Filed in group 7 with the other HQ rules, although written in a group 16 run.
        RuleString(348) = "Enforce strict OOB rules for historical HQs (1=yes)"
        If namesonly = False Then RuleVar(348) = 0
        RuleGroup(348) = 7

        RuleString(354) = "Use unit integrity rules. 0=no. 1=yes"
        If namesonly = False Then RuleVar(354) = 0
        RuleGroup(354) = 12

        ' Slot 897 governs cards when units are assigned. This slot covers cards when the officer
        ' changes through the officerpool.
        RuleString(355) = "Keep cards if change officer through officerpool. 0=no. 1=yes"
        If namesonly = False Then RuleVar(355) = 0
        RuleGroup(355) = 16

        ' The polarity is reversed: 1 hides map looping. Slot 330 below uses 1 to show the border.
        RuleString(329) = "Dont show map looping even if it is looped 1=dont show. 0=show"
        If namesonly = False Then RuleVar(329) = 0
        RuleGroup(329) = 14
        RuleString(330) = "Show map border. 0=dont show. 1=show"
        If namesonly = False Then RuleVar(330) = 0
        RuleGroup(330) = 14
        ' The value 1 hides readiness and supply status on counters. The default 0 shows them.
        RuleString(334) = "Dont show readyness + supplystatus on counter. 0=do show. 1=hide"
        If namesonly = False Then RuleVar(334) = 0
        RuleGroup(334) = 14


        ' Both of these also read reversed: 1 hides labels in slot 352, and 1 disables shroud
        ' setting in slot 353.
        RuleString(352) = "Dont show labels in zoomed in mode. 0=do show. 1=hide"
        If namesonly = False Then RuleVar(352) = 0
        RuleGroup(352) = 14
        RuleString(353) = "Allow setting of Shrowd. 0=yes allow. 1=disable"
        If namesonly = False Then RuleVar(353) = 0
        RuleGroup(353) = 14
        RuleString(908) = "Draw river last. 0=no , 1=yes "
        If namesonly = False Then RuleVar(908) = 0
        RuleGroup(908) = 14
        ' The value 0 describes officers as text, and 1 uses hisvar stats.
        RuleString(879) = "Officer description mode. 0=text, 1=hisvar stats."
        If namesonly = False Then RuleVar(879) = 0
        RuleGroup(879) = 14

        RuleString(860) = "Show locations power point bar and HQ on map with color code. 1=yes, 0=no."
        If namesonly = False Then RuleVar(860) = 0
        RuleGroup(860) = 14

        ' By these texts, with slot 265 at 100 and slot 266 at 400, the game ends in defeat once
        ' VP fall to 100 or lower and in victory at 400 or more. The value 0 leaves either end
        ' unused.
        RuleString(265) = "NEW AI/DC2 AI: If falls below or equal this ammount of VP. It means (DEAD) end of game. 0=not used."
        If namesonly = False Then RuleVar(265) = 0
        RuleGroup(265) = 18
        ' Secondary group 19 lists this NEW AI threshold under the DC2 AI group as well as group
        ' 18.
        RuleGroup2(265) = 19
        RuleString(266) = "NEW AI/DC2 AI: If get above or equal this ammount of VP. It means VICTORY. 0=not used."
        If namesonly = False Then RuleVar(266) = 0
        RuleGroup(266) = 18
        ' This slot takes a slot number from 1 to 9, so 0 falls outside that range and marks it
        ' unused.
        RuleString(267) = "NEW AI: Areagroups are defined in slot# (1-9). 0=not used."
        If namesonly = False Then RuleVar(267) = 0
        RuleGroup(267) = 18
        ' Its text carries only a prefix, and it sits in group 0 with the unused entries instead
        ' of group 18.
        RuleString(268) = "NEW AI: "
        If namesonly = False Then RuleVar(268) = 0
        RuleGroup(268) = 0
        ' Reversed polarity: the default 0 means the AI does expect divisions, and 1 means it does
        ' not.
        RuleString(356) = "NEW AI. expect divisions / multi-united historical units. 0=do expect. 1=do not expect"
        If namesonly = False Then RuleVar(356) = 0
        RuleGroup(356) = 18
        RuleString(357) = "NEW AI. VP without locations are areacenters too. 0=no they are not 1=yes they are"
        If namesonly = False Then RuleVar(357) = 0
        RuleGroup(357) = 18
        ' The value 0 keeps the built-in behaviour. Any other value overrides it, with 20
        ' described as very aggressive and 80 as cautious.
        RuleString(358) = "NEW AI. Attack from X points. 0=default. >0 overrule=> 20=aggressive very much. 80=cautious. "
        If namesonly = False Then RuleVar(358) = 0
        RuleGroup(358) = 18
        ' For the percentage modifiers from 359 to 383, a stored 0 selects the default, which
        ' equals 100. The value 50 halves the effect and 200 doubles it. The defaults stated in
        ' some texts, such as 25% or 30%, are what 0 stands for.
        RuleString(359) = "NEW AI. Hex occupation modifier for ATTacker. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(359) = 0
        RuleGroup(359) = 18
        RuleString(360) = "NEW AI. Hex occupation modifier for DEFender. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(360) = 0
        RuleGroup(360) = 18
        ' Slots 361 and 362 give a hex distance at or below which a penalty applies. With 3, an
        ' air unit 2 hexes away is penalized and one 4 hexes away is not.
        RuleString(361) = "NEW AI. Air Penalty distance. 0=default. >0 is number of hexes equal below gives penalty. "
        If namesonly = False Then RuleVar(361) = 0
        RuleGroup(361) = 18
        RuleString(362) = "NEW AI. Normal HQ Penalty distance. 0=default. >0 is number of hexes equal below gives penalty. "
        If namesonly = False Then RuleVar(362) = 0
        RuleGroup(362) = 18
        ' Slot 363 sets the penalty points for air units and HQs. Slot 364 sets a separate amount
        ' for those in a port hex, with 0 keeping the default in both.
        RuleString(363) = "NEW AI. Penalties given to Air/HQ. 0=default. >0 is number of points. "
        If namesonly = False Then RuleVar(363) = 0
        RuleGroup(363) = 18
        RuleString(364) = "NEW AI. Penalties given to Air/HQ in Port hex. 0=default. >0 is number of points. "
        If namesonly = False Then RuleVar(364) = 0
        RuleGroup(364) = 18
        RuleString(365) = "NEW AI. Is HQ on supplyline/advancematrixline penalty mod. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(365) = 0
        RuleGroup(365) = 18
        RuleString(366) = "NEW AI. Is average HQ power below 100% penalties. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(366) = 0
        RuleGroup(366) = 18
        RuleString(367) = "NEW AI. Score modifier for Attacks for Attacker. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(367) = 0
        RuleGroup(367) = 18
        RuleString(368) = "NEW AI. Score modifier for Attacks for Defender. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(368) = 0
        RuleGroup(368) = 18
        RuleString(369) = "NEW AI. Moving in modifier for Attacker. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(369) = 0
        RuleGroup(369) = 18
        RuleString(370) = "NEW AI. Moving in modifier for Defender. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(370) = 0
        RuleGroup(370) = 18
        RuleString(371) = "NEW AI. Counterattack modifier for attacker. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(371) = 0
        RuleGroup(371) = 18
        RuleString(372) = "NEW AI. Counterattack modifier for Defender. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(372) = 0
        RuleGroup(372) = 18
        RuleString(373) = "NEW AI. Countermove modifier for attacker. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(373) = 0
        RuleGroup(373) = 18
        RuleString(374) = "NEW AI. Countermove modifier for Defender. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(374) = 0
        RuleGroup(374) = 18
        RuleString(375) = "NEW AI. Get ourselves encircled for attacker. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(375) = 0
        RuleGroup(375) = 18
        RuleString(376) = "NEW AI. Get ourselves encircled for Defender. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(376) = 0
        RuleGroup(376) = 18
        RuleString(377) = "NEW AI. Entrenchment points modifier for Attacker. 0=default (def=low). 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(377) = 0
        RuleGroup(377) = 18
        RuleString(378) = "NEW AI. Entrenchments points modifier for Defender. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(378) = 0
        RuleGroup(378) = 18
        RuleString(379) = "NEW AI. Stacking penalty modifier. 0=default. 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(379) = 0
        RuleGroup(379) = 18
        RuleString(380) = "NEW AI. Enemy encircled modifier for Attacker. 0=default (def=25%). 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(380) = 0
        RuleGroup(380) = 18
        RuleString(381) = "NEW AI. Enemy encircled modifier for Defender. 0=default (def=25%). 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(381) = 0
        RuleGroup(381) = 18
        RuleString(382) = "NEW AI. AdvanceMatrix for units for Attacker. 0=default (def=30%). 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(382) = 0
        RuleGroup(382) = 18
        RuleString(383) = "NEW AI. AdvanceMatrix for hexes for Attacker. 0=default (def=15%). 100%. 50%=half. 200%=double. "
        If namesonly = False Then RuleVar(383) = 0
        RuleGroup(383) = 18
        ' A stored 0 means the default of 80 power points, not a zero threshold.
        RuleString(384) = "NEW AI. Combat Target Size modifier Above X powpts. 0=default(def=80) >0 is X powpts"
        If namesonly = False Then RuleVar(384) = 0
        RuleGroup(384) = 18
        RuleString(385) = "NEW AI. Allow areas without road to be connected. 0=no. 1=yes"
        ' The value 1 lets areas without a road count as connected. The default 0 does not.
        If namesonly = False Then RuleVar(385) = 0
        RuleGroup(385) = 18

        ' By default the defender does not get full attacks in the strategy simulation.
        RuleString(386) = "NEW AI. Give defender full attacks in Strategy Simulation. 0=no. 1=yes"
        If namesonly = False Then RuleVar(386) = 0
        RuleGroup(386) = 18

        ' The OBSOLETE AI slots 387 to 393, 803 to 806 and 810 use group -1, while the other
        ' OBSOLETE slots use group 0. Anything that selects rules by group sees these two sets
        ' separately.
        RuleString(387) = "OBSOLETE"
        If namesonly = False Then RuleVar(387) = 0
        RuleGroup(387) = -1
        RuleString(388) = "OBSOLETE"
        If namesonly = False Then RuleVar(388) = 0
        RuleGroup(388) = -1
        RuleString(389) = "OBSOLETE"
        If namesonly = False Then RuleVar(389) = 0
        RuleGroup(389) = -1
        RuleString(390) = "OBSOLETE"
        If namesonly = False Then RuleVar(390) = 0
        RuleGroup(390) = -1
        RuleString(391) = "OBSOLETE"
        If namesonly = False Then RuleVar(391) = 0
        RuleGroup(391) = -1
        RuleString(392) = "OBSOLETE"
        If namesonly = False Then RuleVar(392) = 0
        RuleGroup(392) = -1
        ' Slot 393 is reassigned to the night-turn flag, with group 21, in the second
        ' AllowHeightMap block. Without height maps it stays OBSOLETE with group -1.
        RuleString(393) = "OBSOLETE"
        If namesonly = False Then RuleVar(393) = 0
        RuleGroup(393) = -1

        ' Per their texts, values above 1 mean fewer casualties and values below 1 mean more.
        ' Unlike slot 942, here 0 turns the modifier off instead of leaving it unchanged.
        RuleString(394) = "NEW AI. Modifier for strategy calcs for attack casualty rate. >1 less <1 more. 0=dont use"
        If namesonly = False Then RuleVar(394) = 0
        RuleGroup(394) = 18

        RuleString(395) = "NEW AI. Modifier for strategy calcs for counterattack casualty rate. >1 less <1 more. 0=dont use"
        If namesonly = False Then RuleVar(395) = 0
        RuleGroup(395) = 18

        ' Slot 399 is written again inside the second AllowHeightMap block as the vigor rule,
        ' with group 21. When height maps are allowed, that later write replaces this one.
        ' Otherwise this OBSOLETE entry with group 0 is what the slot keeps.
        RuleString(399) = "OBSOLETE"
        If namesonly = False Then RuleVar(399) = 0
        RuleGroup(399) = 0

        ' The value 1 lets the AI join units that are not kampfgruppes.
        RuleString(800) = "NEW AI. Allow joining of non kampfgruppes. 0=dont. 1=do."
        If namesonly = False Then RuleVar(800) = 0
        RuleGroup(800) = 18

        ' The value 1 gives the AI unlimited strategic transfer. The default 0 keeps it limited.
        RuleString(802) = "NEW AI. Unlimited Strategic Transfer for AI. 0=dont. 1=do."
        If namesonly = False Then RuleVar(802) = 0
        RuleGroup(802) = 18

        RuleString(803) = "OBSOLETE"
        If namesonly = False Then RuleVar(803) = 0
        RuleGroup(803) = -1
        RuleString(804) = "OBSOLETE"
        If namesonly = False Then RuleVar(804) = 0
        RuleGroup(804) = -1
        RuleString(805) = "OBSOLETE"
        If namesonly = False Then RuleVar(805) = 0
        RuleGroup(805) = -1
        RuleString(806) = "OBSOLETE"
        If namesonly = False Then RuleVar(806) = 0
        RuleGroup(806) = -1

        ' The polarity is reversed: 1 forbids bridge blowing by the AI and 0 allows it.
        RuleString(809) = "NEW AI. Forbid AI to blow bridges. 1=forbid. 0=allow."
        If namesonly = False Then RuleVar(809) = 0
        RuleGroup(809) = 18

        RuleString(810) = "OBSOLETE"
        If namesonly = False Then RuleVar(810) = 0
        RuleGroup(810) = -1

        ' The speed factor is the value plus one: 0 means none, 1 doubles and 2 triples.
        RuleString(811) = "NEW AI. Friendly Strategic Corps Movement speed-up. 0=none.. 1=double... 2=triple"
        If namesonly = False Then RuleVar(811) = 0
        RuleGroup(811) = 18

        ' This is a logging option. With 1 the AI saves screenshots of its areas.
        RuleString(812) = "NEW AI. LOG OPTION. Make screenshot of areas. 0=no. 1=yes"
        If namesonly = False Then RuleVar(812) = 0
        RuleGroup(812) = 18

        ' With the default 0, conservative behaviour is used in both the strategic and the
        ' tactical parts. The values 1 and 2 restrict it to one of them.
        RuleString(813) = "NEW AI. AI CONSERVATIVE. 0=use always. 1=strategic only. 2=tactical only"
        If namesonly = False Then RuleVar(813) = 0
        RuleGroup(813) = 18

        ' Slot 827, written next, has a third value: 2 prohibits alarm groups for the attacker
        ' only.
        RuleString(826) = "NEW AI. STRATEGIC CALCS. Prohibit enemy from moving fast. 0=no, 1=yes"
        If namesonly = False Then RuleVar(826) = 0
        RuleGroup(826) = 18

        RuleString(827) = "NEW AI. STRATEGIC CALCS. Prohibit making alarm groups + offensive detachments. 0=no, 1=yes, 2=attacker only alarm"
        If namesonly = False Then RuleVar(827) = 0
        RuleGroup(827) = 18

        ' Values above 1 act as a divisor, so 4 leaves a quarter of the enemy's transfer. The
        ' value 0 switches the limit off.
        RuleString(828) = "NEW AI. STRATEGIC CALCS. Prohibit enemy transfer+relocate. 0=no, >1 is divided by that number. the more the less transfer"
        If namesonly = False Then RuleVar(828) = 0
        RuleGroup(828) = 18

        ' Same divisor scheme as slot 828: 0 is off, and values above 1 divide the counter attack
        ' damage.
        RuleString(829) = "NEW AI. STRATEGIC CALCS. STRATEGIC. Counter attack damage modifier. 0 is no. >1 is divided by that number "
        If namesonly = False Then RuleVar(829) = 0
        RuleGroup(829) = 18

        ' Per the text, aggressive relocation is already the standard when the enemy is the
        ' attacker or in a meeting. The value 1 extends it to other cases.
        RuleString(830) = "NEW AI. STRATEGIC CALCS. Allow aggressive relocate of enemy. (is std if enemy is attacker/meeting) 0=no 1=yes   "
        If namesonly = False Then RuleVar(830) = 0
        RuleGroup(830) = 18

        ' The extra distance is virtual and slows counterattacks by about 4 hexes per round, by
        ' its text.
        RuleString(831) = "NEW AI. STRATEGIC CALCS. Extra (virtual) Hex Distance between areas to make counterattack slower. (4hex p.r)  "
        If namesonly = False Then RuleVar(831) = 0
        RuleGroup(831) = 18

        ' With 1, a change of attack plan waits one extra round.
        RuleString(832) = "NEW AI. STRATEGIC CALCS IMPLEMENTATION. Add 1 round Inertia to changing attack plans. 0=no, 1=yes.  "
        If namesonly = False Then RuleVar(832) = 0
        RuleGroup(832) = 18

        ' The value 0 keeps the AI from changing the stance. Any positive value multiplies own
        ' strength when the AI weighs the change.
        RuleString(842) = "NEW AI. Allow changing of SO Air intercept stance by AI. 0=no. >0 is the multiplication of own strenght in cosidering.  "
        If namesonly = False Then RuleVar(842) = 0
        RuleGroup(842) = 18

        ' Holds the scenario's last round number, used for predicting a losing scenario for the
        ' attacker. The value 0 leaves it unused.
        RuleString(844) = "NEW AI: Games last round. Used for predicting losing scn for attacker. 0=not used."
        If namesonly = False Then RuleVar(844) = 0
        RuleGroup(844) = 18

        ' Corps HQs are type 5 here, the same number slot 927 uses.
        RuleString(888) = "NEW AI: All Corps(5) HQs act as if they are fixed"
        If namesonly = False Then RuleVar(888) = 0
        RuleGroup(888) = 18

        ' The text limits this to scenarios with few rounds. It is off by default.
        RuleString(889) = "NEW AI: Work with Sub-Corps groups. 0=no, 1=yes [not fully developed, only use in few round scenarios]"
        If namesonly = False Then RuleVar(889) = 0
        RuleGroup(889) = 18

        RuleString(890) = "NEW AI/DC2 AI: Enemy uses different supply movetype. 0=no, >0 = movetype used by enemy."
        If namesonly = False Then RuleVar(890) = 0
        RuleGroup(890) = 18
        ' Secondary group 19 puts this rule under the DC2 AI group as well as group 18, matching
        ' the "NEW AI/DC2 AI" prefix in its text.
        RuleGroup2(890) = 19


        ' This slot takes three values: 0 disables it, 1 uses dynamic OOB and regime cards, and -1
        ' uses regime cards only.
        RuleString(913) = "DC2 AI: AI uses dynamic OOB+regime cards. 0=no, 1=yes, -1=no, but uses regime cards"
        If namesonly = False Then RuleVar(913) = 0
        RuleGroup(913) = 19

        ' The default 0 gives the AI no free units, HQ switches or officer assignments.
        RuleString(914) = "DC2 AI: AI gets free units, hq switches, officer assignments. 0=no, 1=yes"
        If namesonly = False Then RuleVar(914) = 0
        RuleGroup(914) = 19

        ' Slots 915 and 916 each name a hisvar type used to rank officers: one for any command,
        ' one for commands above the lowest HQ. The value 0 leaves each unused.
        RuleString(915) = "DC2 AI: General hisvar type best for officers in ANY command (0=dont use)"
        If namesonly = False Then RuleVar(915) = 0
        RuleGroup(915) = 19
        RuleString(916) = "DC2 AI: Officer hisvar type best for officers in NOT lowest HQ command (0=dont use)"
        If namesonly = False Then RuleVar(916) = 0
        RuleGroup(916) = 19


        ' The value 1 in slot 917 removes the full retreat stance, and 1 in slot 918 removes the
        ' normal retreat stance.
        RuleString(917) = "DC2 AI: Disable FULL RETREAT stance to avoid encirclement. 1=disable."
        If namesonly = False Then RuleVar(917) = 0
        RuleGroup(917) = 19
        RuleString(918) = "DC2 AI: Disable normal RETREAT stance to keep line always. 1=disable"
        If namesonly = False Then RuleVar(918) = 0
        RuleGroup(918) = 19


        RuleString(919) = "DC2 AI: Garrison I only hex with X vp or more. 0=dont do"
        If namesonly = False Then RuleVar(919) = 0
        RuleGroup(919) = 19
        RuleString(920) = "DC2 AI: Garrison I only hex within X distance of enemy. 0=dont do"
        If namesonly = False Then RuleVar(920) = 0
        RuleGroup(920) = 19

        ' Slot 921 garrisons ports regardless of VP. Slot 922 garrisons hexes above a VP level
        ' regardless of enemy distance.
        RuleString(921) = "DC2 AI: Always garrison port hexes irrespective of VP. 0=dont do, 1=yes do"
        If namesonly = False Then RuleVar(921) = 0
        RuleGroup(921) = 19
        RuleString(922) = "DC2 AI: Garrison hex with X vp or more always (irrespective enemy dist). 0=dont do"
        If namesonly = False Then RuleVar(922) = 0
        RuleGroup(922) = 19

        RuleString(923) = "DC2 AI: Garrison II only hex with X vp or more. 0=dont do"
        If namesonly = False Then RuleVar(923) = 0
        RuleGroup(923) = 19
        RuleString(924) = "DC2 AI: Garrison II only hex within X distance of enemy. 0=dont do"
        If namesonly = False Then RuleVar(924) = 0
        RuleGroup(924) = 19

        ' The value is a divisor: n selects 1/n of operations, so 4 gives 25%.
        RuleString(928) = "DC2 AI: Top Operations (Panzer Focus). 0=dont do. 1=100% are, 2=50% are, 3=33.3% are.."
        If namesonly = False Then RuleVar(928) = 0
        RuleGroup(928) = 19

        ' Expected reinforcement power points for the friendly side and the enemy side. Both
        ' default to 0.
        RuleString(929) = "DC2 AI: Power Points in reinforcements expected for FRIENDLY."
        If namesonly = False Then RuleVar(929) = 0
        RuleGroup(929) = 19
        RuleString(930) = "DC2 AI: Power Points in reinforcements expected for ENEMY."
        If namesonly = False Then RuleVar(930) = 0
        RuleGroup(930) = 19


        ' For 931 to 933, a stored 0 stands for the built-in default named in the text: 4
        ' iterations, depth 3 and length 12. The zero here does not mean zero.
        RuleString(931) = "DC2 AI: Max iterations into the future for strategic (0=default, 4=normal)."
        If namesonly = False Then RuleVar(931) = 0
        RuleGroup(931) = 19
        RuleString(932) = "DC2 AI: Max frontline depth  (0=default value 3)."
        If namesonly = False Then RuleVar(932) = 0
        RuleGroup(932) = 19
        RuleString(933) = "DC2 AI: Max frontline length  (0=default value 12)."
        If namesonly = False Then RuleVar(933) = 0
        RuleGroup(933) = 19

        ' The value 1 lets the AI create new HQs even when the officerpool is empty.
        RuleString(934) = "DC2 AI: Also allow creation of new HQ if not officers in officerpool. 0=no, 1=yes"
        If namesonly = False Then RuleVar(934) = 0
        RuleGroup(934) = 19
        ' For both caps, 0 means unlimited. Any positive value sets the maximum used in the new HQ
        ' calculations.
        RuleString(935) = "DC2 AI: Maximum units per corps (for new corps HQ calculations). 0=unlimited. "
        If namesonly = False Then RuleVar(935) = 0
        RuleGroup(935) = 19
        RuleString(936) = "DC2 AI: Maximum corps per army (for new army HQ calculations). 0=unlimited. "
        If namesonly = False Then RuleVar(936) = 0
        RuleGroup(936) = 19
        ' The number of subparts an armour unit needs to count as a top unit. The default 0 sets
        ' no minimum number.
        RuleString(937) = "DC2 AI: Howmany subparts must a 'armour' unit have to be considered a TOPunit. "
        If namesonly = False Then RuleVar(937) = 0
        RuleGroup(937) = 19

        ' With 1, the regime called UberRegime passes its units, except air transport and sea
        ' units, to the one called unterRegime.
        RuleString(938) = "DC2 AI: UberRegime gives all units except airTransport+Sea to unterRegime. 1=yes. "
        If namesonly = False Then RuleVar(938) = 0
        RuleGroup(938) = 19
        ' The value 0 turns fortress mode off. With 5, encircled troops holding 5 VP or more
        ' switch to it, by the text.
        RuleString(939) = "DC2 AI: Fortress Mode for encircled troops if >= then X VP. 0=never do. "
        If namesonly = False Then RuleVar(939) = 0
        RuleGroup(939) = 19
        ' This slot takes three values. The value 2 also protects VP on retreating fronts.
        RuleString(940) = "DC2 AI: Always Protect VP in frontline fronts. 0=no, 1=yes, 2=yes even if retreat front (Delay action) "
        If namesonly = False Then RuleVar(940) = 0
        RuleGroup(940) = 19
        ' The value caps the simulated enemy entrenchment. With 20, the text's own example, the
        ' enemy in that hex has at most 20 entrenchment points.
        RuleString(991) = "DC2 AI: AI Siege Artillery simulation. 0=not used. >0 is maximum entrenchment of enemy in that hex. example: 20 is max 20 entrenchment pts. "
        If namesonly = False Then RuleVar(991) = 0
        RuleGroup(991) = 19
        RuleString(992) = "DC2 AI: AI suplementary combat bonus. 0=not used. >0 = extra combat bonus. "
        If namesonly = False Then RuleVar(992) = 0
        RuleGroup(992) = 19
        ' Both are concentric attack switches for the AI. Slot 993 protects its own bonus, and
        ' slot 994 works against the enemy's.
        RuleString(993) = "DC2 AI: AI never gets it concentric bonus reduced due to using units from different HQs. Plus extra emphasis on concentric. 0=no, 1=yes "
        If namesonly = False Then RuleVar(993) = 0
        RuleGroup(993) = 19
        RuleString(994) = "DC2 AI: More emphasis on preventing enemy concentric attacks. 0=no, 1=yes "
        If namesonly = False Then RuleVar(994) = 0
        RuleGroup(994) = 19
        ' The value 2 halves the effect instead of removing it.
        RuleString(995) = "DC2 AI: AI never gets RdnLossPer100ap used. 0=no, 1=yes, 2=only half"
        If namesonly = False Then RuleVar(995) = 0
        RuleGroup(995) = 19
        ' With 1, debug screenshots and logs are written each time the AI runs, which can produce
        ' many files.
        RuleString(941) = "DC2 AI: Turn on debug screenshots and logs. 0=no, 1=yes. (can create lot of files, delete often) "
        If namesonly = False Then RuleVar(941) = 0
        RuleGroup(941) = 19
        ' Both 0 and 1 are described as no change, so a stored 0 does not remove the requirement.
        ' 0.8 asks for less offensive power and 1.2 for more.
        RuleString(942) = "DC2 AI: Modify minimum attack. 0=no mod. 1=no mod. <1 is less offensive power needed. >1 more offensive power needed."
        If namesonly = False Then RuleVar(942) = 0
        RuleGroup(942) = 19
        ' Same scale as slot 942: 0 and 1 both leave own strength unchanged.
        RuleString(943) = "DC2 AI: Modify own strength perception. 0=no mod. 1=no mod. <1 is less strong. >1 stronger."
        If namesonly = False Then RuleVar(943) = 0
        RuleGroup(943) = 19

        ' Slot 745 blocks moving an HQ to a front whose origAverageStr is above x. Slot 746 blocks
        ' taking one from an origin front below x. With 746 at 50, an origin front at 40 keeps its
        ' HQ.
        RuleString(745) = "DC2 AI: Do not assign strict front HQ to OTHER front if that front has origAverageStr > x : (0=dont use)"
        If namesonly = False Then RuleVar(745) = 0
        RuleGroup(745) = 19
        RuleString(746) = "DC2 AI: Do not assign strict front HQ from ORIGIN front if that front has origAverageStr < x : (0=dont use)"
        If namesonly = False Then RuleVar(746) = 0
        RuleGroup(746) = 19
        ' A multiplier on the distance penalty when a front HQ changes front. The value 0 leaves
        ' it unused.
        RuleString(747) = "DC2 AI: Multiplier for distance negative effect for front HQ change to another front (0=dont use)"
        If namesonly = False Then RuleVar(747) = 0
        RuleGroup(747) = 19
        ' The value 1 keeps offensive zone assignments in place when closer HQs are already
        ' assigned.
        RuleString(748) = "DC2 AI: Do not allow wiping of offensive zone assignments if other closer HQs are already assigned (0=dont use, 1=do not allow wipe)"
        If namesonly = False Then RuleVar(748) = 0
        RuleGroup(748) = 19

        ' Type 6 is the HQ of the lowest HQ, and 7 is one level above it. Values of 0 or below
        ' disable superfronts.
        RuleString(958) = "DC2 AI: Superfront use by looking at hex of HQ level at type X <=0 = disabled.  type=6=hq of lowest hq,7=hq of hq of lowest hq , etc.. "
        If namesonly = False Then RuleVar(958) = 0
        RuleGroup(958) = 19
        ' Slots 958, 959 and 960 work together: 959's event fills the areaslot named in 960 (0 to
        ' 9). The value -1 in 959 skips the event and leaves that areaslot at 0.
        RuleString(959) = "DC2 AI: if Superfront use. Uses event X to set superfront numbers to hexes. -1=do not call an event all values of 960 areaslot will be 0. "
        If namesonly = False Then RuleVar(959) = 0
        RuleGroup(959) = 19
        RuleString(960) = "DC2 AI: if Superfront use. Uses areaslot X to read superfront numbers from hexes. (0-9)"
        If namesonly = False Then RuleVar(960) = 0
        RuleGroup(960) = 19

        ' The text points it at scenarios where units cannot be reassigned to other HQs.
        RuleString(961) = "DC2 AI: Stricter HQ-Front assignments. Set to 1 to use. Usefull for scenarios where re-assigning HQs for units is not possible."
        If namesonly = False Then RuleVar(961) = 0
        RuleGroup(961) = 19

        ' The scale runs from -1 (increased) through 0 (default) and 1 (half) to 2 (none).
        RuleString(962) = "DC2 AI: Long term prognosis enemy movement (ap) capacity. -1=increased, 0=default, 1=half, 2=none"
        If namesonly = False Then RuleVar(962) = 0
        RuleGroup(962) = 19

        ' This slot chooses between offensive zones (1) and defensive zones (2). The zone numbers
        ' come from the areaslot in slot 964.
        RuleString(963) = "DC2 AI: Use offensive or defensive zones? 0=no, 1=offensive zones, 2=defensive zones"
        If namesonly = False Then RuleVar(963) = 0
        RuleGroup(963) = 19
        ' The areaslot named by 964 is shared. Slot 965 fills it with zone numbers, and 980 and
        ' 981 describe its values falling back to 100 when their events are set to -1.
        RuleString(964) = "DC2 AI: Offensive/defensive/retreat_mod zones. Use areaslot X to read zone numbers. (0-9) "
        If namesonly = False Then RuleVar(964) = 0
        RuleGroup(964) = 19
        RuleString(965) = "DC2 AI: Use event X to set offensive/defensive zone numbers to hexes. -1=do not call an event all values of 964 areaslot will be 0."
        If namesonly = False Then RuleVar(965) = 0
        RuleGroup(965) = 19

        ' A positive value in slot 967 enables subgroups in strict HQs and sets their maximum
        ' size. Slot 968 sizes the second and later subgroups separately.
        RuleString(967) = "DC2 AI: Set >0 to enable Subgroups in Strict HQs (SSHQ). >=1 = max in subgroup.  "
        If namesonly = False Then RuleVar(967) = 0
        RuleGroup(967) = 19
        RuleString(968) = "DC2 AI: Set >0 to enable different sized 2nd,3rd,etc.. groups in Strict HQs (SSHQ). >=1 = max in 2nd,3rd,etc.. subgroup. "
        If namesonly = False Then RuleVar(968) = 0
        RuleGroup(968) = 19
        ' Any positive value enables MLA and gives the range used for its average construction.
        RuleString(969) = "DC2 AI: Use MLA >0 = yes. if >0 it specifies range of MLA average construction. "
        If namesonly = False Then RuleVar(969) = 0
        RuleGroup(969) = 19

        ' The value 1 keeps HQ changes for regular units to a minimum. The text recommends it
        ' together with strict HQs.
        RuleString(970) = "DC2 AI: Minimal HQ re-assignment for regular units. (works better with StrictHQs). 0=off/1=on "
        If namesonly = False Then RuleVar(970) = 0
        RuleGroup(970) = 19

        ' A size in hexes: a classic defensive zone of this size or larger becomes a broad one.
        ' The value 0 turns that off.
        RuleString(979) = "DC2 AI: At what hex size does a classic defensive zone becomes a broad defensive zone? 0=off/>0=hexes. "
        If namesonly = False Then RuleVar(979) = 0
        RuleGroup(979) = 19

        RuleString(980) = "DC2 AI: Use event X to set retreat modifier. -1=do not call an event all values of 964 areaslot will be 100. "
        If namesonly = False Then RuleVar(980) = 0
        RuleGroup(980) = 19
        RuleString(981) = "DC2 AI: Use event X to set strength modifier. -1=do not call an event all values of 964 areaslot will be 100. "
        If namesonly = False Then RuleVar(981) = 0
        RuleGroup(981) = 19
        ' With 1, the strength modifier from slot 981 also acts as the minimum combat advantage
        ' modifier.
        RuleString(985) = "DC2 AI: Strength modifier is also minimum combat advantage modifier. 0=no. 1=yes. "
        If namesonly = False Then RuleVar(985) = 0
        RuleGroup(985) = 19

        ' This slot takes three values. The value 2 pushes offensive zones hardest.
        RuleString(986) = "DC2 AI: Offensive zones go ALL-OUT for breakthrough and terrain gain. 0=no. 1=yes. 2=extremely so. "
        If namesonly = False Then RuleVar(986) = 0
        RuleGroup(986) = 19

        ' Replaces slot 73's 100% HQ power distance for the AI only. The value 0 keeps slot 73.
        RuleString(987) = "DC2 AI: AI uses different rulevar73 hexes of 100% hq power. 0=no >0 = the value used. "
        If namesonly = False Then RuleVar(987) = 0
        RuleGroup(987) = 19

        ' By the text, a value of 10 adds 10 percentage points of strength and marks the unit as a
        ' preferred attack target.
        RuleString(982) = "DC2 AI: Favorise top-unit attacks. 0=don't. >=1 is extra strength in % point + >=1 means unit favorised as attack choice. "
        If namesonly = False Then RuleVar(982) = 0
        RuleGroup(982) = 19
        ' Slots 891, 892 and 893 share one text, so up to three HQ IDs can be named for the
        ' tactical test. A 0 in a slot leaves it unused.
        RuleString(891) = "NEW AI: Test method. 0=dont use. >0= ID of historical unit HQ who's group is only tactical test"
        If namesonly = False Then RuleVar(891) = 0
        RuleGroup(891) = 18
        RuleString(892) = "NEW AI: Test method. 0=dont use. >0= ID of historical unit HQ who's group is only tactical test"
        If namesonly = False Then RuleVar(892) = 0
        RuleGroup(892) = 18
        RuleString(893) = "NEW AI: Test method. 0=dont use. >0= ID of historical unit HQ who's group is only tactical test"
        If namesonly = False Then RuleVar(893) = 0
        RuleGroup(893) = 18

        ' A positive value allows that percentage of extra AP distance over the top result. Enemy
        ' power then decides between the choices.
        RuleString(989) = "NEW AI: Offensive Zone Distance Agnosticity. 0=dont use. >0 = % of AP distance more allowed of top result. When active uses enemyPower as deciding "
        If namesonly = False Then RuleVar(989) = 0
        RuleGroup(989) = 18

        ' The value 1 makes distance less important in strict HQ reshuffles, and 2 much less.
        RuleString(997) = "DC2 AI: Use Different Distance Importance Weights for StrictHQ reshuffles. 0=no, 1=dist less important, 2=much less  "
        If namesonly = False Then RuleVar(997) = 0
        RuleGroup(997) = 19

        ' Numbered in the 400s but filed with the DC2 AI rules in group 19. Slot 466 below is
        ' filed there too.
        RuleString(465) = "DC2 AI: AI only change HQs if no HQ left... 0=no keep to default behaviour, 1=yes limit AI HQ changing "
        If namesonly = False Then RuleVar(465) = 0
        RuleGroup(465) = 19

        ' Slots 600 to 604 and 706 to 707 sit outside the 900 range but join group 19 like the
        ' other DC2 AI rules.
        RuleString(600) = "DC2 AI: Maximum number of Battlegroups created by the AI per round."
        If namesonly = False Then RuleVar(600) = 0
        RuleGroup(600) = 19

        RuleString(601) = "DC2 AI: Prevent small low-mobility units to be seen as garrisons 0/1"
        If namesonly = False Then RuleVar(601) = 0
        RuleGroup(601) = 19

        ' A 0 or 1 switch, like slot 601.
        RuleString(602) = "DC2 AI: Block Product6 overruling of garrison rules 0/1"
        If namesonly = False Then RuleVar(602) = 0
        RuleGroup(602) = 19

        ' A city level number. With 0 the AI assumes nothing about air supply.
        RuleString(603) = "DC2 AI: Assume city level X will be able to receive air supply (0=no assumption here)"
        If namesonly = False Then RuleVar(603) = 0
        RuleGroup(603) = 19

        ' The listed values double at each step from rarely (1) to often (8).
        RuleString(604) = "DC2 AI: Play Cards that put Supply Bases on hexes (0=no, 1=yes rarely, 2=yes sometimes, 4=when needed,8=often) "
        If namesonly = False Then RuleVar(604) = 0
        RuleGroup(604) = 19

        ' Slot 706 sets the interval in rounds, and slot 707 names the stringlist slot used for
        ' meta relocations.
        RuleString(706) = "DC2 AI: U meta relocations every X rounds "
        If namesonly = False Then RuleVar(706) = 0
        RuleGroup(706) = 19

        RuleString(707) = "DC2 AI: Use meta relocations stringlist slot"
        If namesonly = False Then RuleVar(707) = 0
        RuleGroup(707) = 19

        ' Its text begins "DC4 AI", but it is filed in group 19 with the DC2 AI rules.
        RuleString(466) = "DC4 AI: Do not wait out enemy pockets... keep attacking.. 0=no/default, 1=yes hammer them out. "
        If namesonly = False Then RuleVar(466) = 0
        RuleGroup(466) = 19

        ' Group 12 collects switches that remove orders or features. For most of them 1 disables,
        ' while 525 to 529, 531 and 534 use 1 to enable.
        RuleString(502) = "Disable Action Cards (0=no 1=yes)"
        If namesonly = False Then RuleVar(502) = 0
        RuleGroup(502) = 12
        RuleString(503) = "Disable Build Infra (0=no 1=yes)"
        If namesonly = False Then RuleVar(503) = 0
        RuleGroup(503) = 12
        RuleString(505) = "Disable Blow Bridge(0=no 1=yes)"
        If namesonly = False Then RuleVar(505) = 0
        RuleGroup(505) = 12
        RuleString(507) = "Disable Load & Unload (0=no 1=yes)"
        If namesonly = False Then RuleVar(507) = 0
        RuleGroup(507) = 12
        ' Marked "Obsolete" and placed in group 0, beside slots 514 and 338.
        RuleString(508) = "Obsolete"
        If namesonly = False Then RuleVar(508) = 0
        RuleGroup(508) = 0
        RuleString(511) = "Disable Naval artillery and attacks"
        If namesonly = False Then RuleVar(511) = 0
        RuleGroup(511) = 12
        RuleString(512) = "Disable add unit"
        If namesonly = False Then RuleVar(512) = 0
        RuleGroup(512) = 12
        RuleString(514) = "OBSOLETE"
        If namesonly = False Then RuleVar(514) = 0
        RuleGroup(514) = 0

        RuleString(515) = "Disable paradrop & airlift button"
        If namesonly = False Then RuleVar(515) = 0
        RuleGroup(515) = 12
        RuleString(516) = "Disable air supply"
        If namesonly = False Then RuleVar(516) = 0
        RuleGroup(516) = 12
        RuleString(520) = "Disable strategic transfer"
        If namesonly = False Then RuleVar(520) = 0
        RuleGroup(520) = 12
        ' This slot takes three states: 0 allows HQ changes, 1 disables them, and 2 allows them
        ' only for units that have no HQ at the moment.
        RuleString(521) = "Disable change HQ (2=allow if no HQ at moment)"
        If namesonly = False Then RuleVar(521) = 0
        RuleGroup(521) = 12
        RuleString(522) = "Disable Air Recon"
        If namesonly = False Then RuleVar(522) = 0
        RuleGroup(522) = 12
        RuleString(523) = "Disable Supply Layer button"
        If namesonly = False Then RuleVar(523) = 0
        RuleGroup(523) = 12
        ' The enabling switches in 525 to 529 start at 0, so these features are off by default.
        RuleString(525) = "Enable Neutral Sea Hex Sharing"
        If namesonly = False Then RuleVar(525) = 0
        RuleGroup(525) = 12
        RuleString(526) = "New Unit through historical Units"
        If namesonly = False Then RuleVar(526) = 0
        RuleGroup(526) = 12
        RuleString(527) = "New Subunits order enabled"
        If namesonly = False Then RuleVar(527) = 0
        RuleGroup(527) = 12
        RuleString(528) = "Enable Giving of Unit to Ally"
        If namesonly = False Then RuleVar(528) = 0
        RuleGroup(528) = 12
        RuleString(529) = "Enable Giving of Hex to Ally"
        If namesonly = False Then RuleVar(529) = 0
        RuleGroup(529) = 12

        ' The value 1 stops the game from remembering battle stacks for land, air and artillery.
        RuleString(859) = "Disable battlestack remember use for land/air/art (1=disabled)"
        If namesonly = False Then RuleVar(859) = 0
        RuleGroup(859) = 12

        RuleString(531) = "Enable Changing Model of Unit (1=yes)"
        If namesonly = False Then RuleVar(531) = 0
        RuleGroup(531) = 12
        RuleString(533) = "Disable Group Orders (move/strategic) (1=yes) "
        If namesonly = False Then RuleVar(533) = 0
        RuleGroup(533) = 12

        RuleString(534) = "Enable SF Model Design (1=yes) "
        If namesonly = False Then RuleVar(534) = 0
        RuleGroup(534) = 12


        ' Unlike the other uppercase OBSOLETE entries, which use group 0 or -1, this one stays in
        ' group 12. Its text also ends with a space.
        RuleString(808) = "OBSOLETE "
        If namesonly = False Then RuleVar(808) = 0
        RuleGroup(808) = 12
        ' The value 0 allows all events. Any other value limits execution to that one event group.
        RuleString(815) = "Only allow execution of events in eventgroup X (0=all events allowed) "
        If namesonly = False Then RuleVar(815) = 0
        RuleGroup(815) = 12
        ' Filed in group 2 with the recon and capture rules, although written among group 12
        ' switches.
        RuleString(816) = "Full Hide Enemy Option "
        If namesonly = False Then RuleVar(816) = 0
        RuleGroup(816) = 2
        RuleString(817) = "Disable Getting Handcards"
        If namesonly = False Then RuleVar(817) = 0
        RuleGroup(817) = 12
        ' A percentage threshold, filed in group 14. The default 0 sets no minimum.
        RuleString(899) = "Minimum artillery % to include unit in 'ALL' button of artillery attack."
        If namesonly = False Then RuleVar(899) = 0
        RuleGroup(899) = 14

        ' Slots 845 to 849 control the sideways landscape graphics, the counter style and the
        ' pixel offsets of the people and equipment images. All of them start at 0.
        RuleString(845) = "Enable Sideways Graphics for Landscapetypes (1=yes)"
        If namesonly = False Then RuleVar(845) = 0
        RuleGroup(845) = 14
        RuleString(846) = "People Graphic offset in pixels (0=no offset)"
        If namesonly = False Then RuleVar(846) = 0
        RuleGroup(846) = 14
        RuleString(847) = "New Counter mode (0=old AT, 1=yes)"
        If namesonly = False Then RuleVar(847) = 0
        RuleGroup(847) = 14
        RuleString(849) = "Equipment offset for people after equipment draw (0=no offset)"
        If namesonly = False Then RuleVar(849) = 0
        RuleGroup(849) = 14

        ' The value 0 shows nothing. A positive value names the hisvar type shown beside the unit.
        RuleString(909) = "Show his.var number on side of unit (0=no, >0 hisvar type to show)"
        If namesonly = False Then RuleVar(909) = 0
        RuleGroup(909) = 14


        ' The "GUI:" entries in this run are all 0/1 switches except 988, which takes a stringlist
        ' ID.
        RuleString(976) = "GUI: DC3 - Custom DC3 GUI changes (1=yes,0=no) "
        If namesonly = False Then RuleVar(976) = 0
        RuleGroup(976) = 14
        RuleString(540) = "GUI: Move Arrows (1=yes,0=no) "
        If namesonly = False Then RuleVar(540) = 0
        RuleGroup(540) = 14
        RuleString(990) = "GUI: Alternate music tracks (1=yes,0=no) (Alternate version uses '_alternate' in end of filename)"
        If namesonly = False Then RuleVar(990) = 0
        RuleGroup(990) = 14
        RuleString(988) = "GUI: Help tab active? 0=no, >=1 is the ID of the stringlist used. "
        If namesonly = False Then RuleVar(988) = 0
        RuleGroup(988) = 14
        RuleString(998) = "GUI: DC3 - Hex Textures (1=yes,0=no) "
        If namesonly = False Then RuleVar(998) = 0
        RuleGroup(998) = 14
        RuleString(999) = "GUI: Big Counters Bigger Siluet (1=yes, 0=no) "
        If namesonly = False Then RuleVar(999) = 0
        RuleGroup(999) = 14

        RuleString(451) = "GUI: Recoloring allowed (>1 = stringlist ID, 0=no)"
        If namesonly = False Then RuleVar(451) = 0
        RuleGroup(451) = 14

        ' Another GUI switch, with default 0.
        RuleString(708) = "GUI: Show Victory State using DC4 Libraries like 'VR Basic Lib'"
        If namesonly = False Then RuleVar(708) = 0
        RuleGroup(708) = 14


        ' Slots 848 and 872 each name a landscape type used as the background for air and navy
        ' troop types. The value 0 leaves that off.
        RuleString(848) = "Use landscape from which LT for Air trooptype background overrule. (0=dont)"
        If namesonly = False Then RuleVar(848) = 0
        RuleGroup(848) = 14

        RuleString(872) = "Use landscape from which LT for Navy trooptype background overrule. (0=dont)"
        If namesonly = False Then RuleVar(872) = 0
        RuleGroup(872) = 14

        ' Each step doubles both sides: 0 gives 32x24, 1 gives 64x48 and 2 gives 128x96.
        RuleString(850) = "Do screenshot in zoom mode. 0=32x24, 1=64x48, 2=128x96"
        If namesonly = False Then RuleVar(850) = 0
        RuleGroup(850) = 14

        ' Auto-movement is off by default.
        RuleString(83) = "Allow Auto-movement 0=no, 1=yes"
        If namesonly = False Then RuleVar(83) = 0
        RuleGroup(83) = 14
        ' These lowercase "obsolete" entries keep group 14, unlike the uppercase OBSOLETE slots in
        ' group 0 or -1.
        RuleString(866) = "obsolete"
        If namesonly = False Then RuleVar(866) = 0
        RuleGroup(866) = 14
        RuleString(867) = "obsolete"
        If namesonly = False Then RuleVar(867) = 0
        RuleGroup(867) = 14


        ' The limit applies to width plus height. A 250 x 200 map (450) exceeds it, while 200 x
        ' 199 (399) stays under.
        RuleString(878) = "Do not enforce the width+height<400 mapsize screenshot limit protection. 0=do enforce. 1=do not enforce."
        If namesonly = False Then RuleVar(878) = 0
        RuleGroup(878) = 14

        ' Each extra statistic takes its name from the string slot 50 above it: 650 reads 700, 651
        ' reads 701 and 652 reads 702.
        RuleString(650) = "Extra Statistic 1. (see string 700 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then RuleVar(650) = 0
        RuleGroup(650) = 13
        RuleString(651) = "Extra Statistic 2. (see string 701 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then RuleVar(651) = 0
        RuleGroup(651) = 13
        RuleString(652) = "Extra Statistic 3. (see string 702 for name) 0=no, >0 = regimevar #"
        If namesonly = False Then RuleVar(652) = 0
        RuleGroup(652) = 13
        ' With 1, statistics ignore fog of war and shroud.
        RuleString(313) = "Always show all statistics no matter of FOW or Shrowd setting. 0=off, 1=rule in effect."
        If namesonly = False Then RuleVar(313) = 0
        RuleGroup(313) = 13

        ' Category names come from tempstrings. The count runs from 1 to at most 5.
        RuleString(905) = "GUI shows Category Card Category Names. 0=no, 1=1 cat, 2=2, etc.., max 5. (see tempstrings for names)"
        If namesonly = False Then RuleVar(905) = 0
        RuleGroup(905) = 13

        ' This one is filed in group 13 despite its "GUI:" prefix, while most GUI entries go to
        ' group 14.
        RuleString(906) = "GUI: Block messages at turn startup. (0=no, 1=yes) "
        If namesonly = False Then RuleVar(906) = 0
        RuleGroup(906) = 13

        ' The only entry in group 20. It gives the event ID used for writing SFTypes.
        RuleString(946) = "TroopType Intermediate Editor. Use event ID for writing SFTypes."
        If namesonly = False Then RuleVar(946) = 0
        RuleGroup(946) = 20

        ' The value 1 switches logo pictures in groupnames 1000 to 1099 to small graphics.
        RuleString(947) = "Use Small Graphics for logo pictures in groupname 1000-1099. 0=no, 1=yes"
        If namesonly = False Then RuleVar(947) = 0
        RuleGroup(947) = 13


        ' Debug entries are split across groups: 948 in group 13, and 445 and 966 in group 12.
        RuleString(948) = "DEBUG: Switch on event debugging? 0=no, 1=yes "
        If namesonly = False Then RuleVar(948) = 0
        RuleGroup(948) = 13


        ' The value 0 disables cinematics. A positive value names the stringlist.
        RuleString(971) = "GUI: Use Cinematics Stringlist (0=no, >0 = ID of stringlist) "
        If namesonly = False Then RuleVar(971) = 0
        RuleGroup(971) = 13

        ' Slots 415 to 418 are named only when the game allows height maps, and the result depends
        ' on that flag at the moment of the call. If the flag is off, these slots keep the blank
        ' text from the clearing loop. They also get value 0 and group 0, unless namesonly is
        ' True, in which case their previous value and group stay.
        If DrawMod.TGame.AllowHeightMap = True Then
            ' The land and sea height maps each take their own stringlist ID, and 0 keeps a
            ' feature off. The same scheme applies to slots 417 and 418.
            RuleString(415) = "Use LAND Height Map Feature? 0=no, >0 = stringlist ID  "
            If namesonly = False Then RuleVar(415) = 0
            RuleGroup(415) = 21

            RuleString(416) = "Use SEA Height Map Feature? 0=no, >0 = stringlist ID  "
            If namesonly = False Then RuleVar(416) = 0
            RuleGroup(416) = 21

            RuleString(417) = "Use Beach Coloring Feature? 0=no, >0 = stringlist ID "
            If namesonly = False Then RuleVar(417) = 0
            RuleGroup(417) = 21

            RuleString(418) = "Use River Canyoning? 0=no, >0 = stringlist ID  "
            If namesonly = False Then RuleVar(418) = 0
            RuleGroup(418) = 21
        End If
        ' Same condition as the block above, read a second time. This block names 419 to 423, 425
        ' to 438, 467 to 499, 439, 455, 456, 458 to 464, 393, 396 to 398, 424 and
        ' 399. Slots 467 and 468 sit in this block but are filed in group 9 with the combat
        ' rules. Without height maps they are therefore missing from that group as well.
        If DrawMod.TGame.AllowHeightMap = True Then
            ' Turning this on also enables direct fire. Slots 429 and 485 refine direct and ranged
            ' fire.
            RuleString(419) = "Use Advanced Recon Rules (LOS) System 0/1. Also enables Direct Fire. "
            If namesonly = False Then RuleVar(419) = 0
            RuleGroup(419) = 21

            ' Slots 420 and 421 hold the dividers for the first hex and for further hexes. In slot
            ' 422, 0 means no range limit.
            RuleString(420) = "Advanced Recon Rules. 1st Hex Divider"
            If namesonly = False Then RuleVar(420) = 0
            RuleGroup(420) = 21

            RuleString(421) = "Advanced Recon Rules. 2nd+ Hex Divider"
            If namesonly = False Then RuleVar(421) = 0
            RuleGroup(421) = 21

            RuleString(422) = "Advanced Recon Rules. Maximum Range. 0=no range"
            If namesonly = False Then RuleVar(422) = 0
            RuleGroup(422) = 21

            ' The XP level at which the penalty turns into a bonus on recon and hide points.
            RuleString(423) = "Advanced Recon Rules. XP Level switch point penalty and bonus on Recon/Hide Pts"
            If namesonly = False Then RuleVar(423) = 0
            RuleGroup(423) = 21

            ' The hitpoint modifiers for a defender that is lower (424) or higher (425) than the
            ' attacker.
            RuleString(424) = "Height Map Rules. Base Height Level Defending Units Hitpoint Modifier for being lower"
            If namesonly = False Then RuleVar(424) = 0
            RuleGroup(424) = 21

            RuleString(425) = "Height Map Rules. Base Height Level Defending Units Hitpoint Modifier for being higher"
            If namesonly = False Then RuleVar(425) = 0
            RuleGroup(425) = 21

            ' Height modifiers for movement off road (426) and on road (427).
            RuleString(426) = "Height Map Rules. Base Height Level Modifier for Movement without Road"
            If namesonly = False Then RuleVar(426) = 0
            RuleGroup(426) = 21

            RuleString(427) = "Height Map Rules. Base Height Level Modifier for Movement with Road"
            If namesonly = False Then RuleVar(427) = 0
            RuleGroup(427) = 21

            ' This is a round count: 2 lets intercept fire run for 2 rounds. Slot 436 sets what it
            ' costs.
            RuleString(428) = "Intercept Fire: 0=off, >=1=on, 1=1 round, 2=2 rounds, etc..."
            If namesonly = False Then RuleVar(428) = 0
            RuleGroup(428) = 21

            RuleString(429) = "Direct Fire can Target Rear-Area Troops chance. 0=no, 1=yes"
            If namesonly = False Then RuleVar(429) = 0
            RuleGroup(429) = 21

            RuleString(430) = "Indirect Ranged Fire gets bonus if LOS% on hex. 0=no, 1.0=100% bonus, 0.5=50% bonus (modified for Los%)"
            If namesonly = False Then RuleVar(430) = 0
            RuleGroup(430) = 21

            ' Slot 431 enables combat recon. Slot 432 is a multiplier on the hitpoint maximum, and
            ' 433 switches its markers.
            RuleString(431) = "Combat Recon: 0=off, 1=on"
            If namesonly = False Then RuleVar(431) = 0
            RuleGroup(431) = 21

            RuleString(432) = "Combat Recon: Hitpoint Maximum Increase Factor (*X)"
            If namesonly = False Then RuleVar(432) = 0
            RuleGroup(432) = 21

            RuleString(433) = "Combat Recon: Markers: 0=off, 1=on"
            If namesonly = False Then RuleVar(433) = 0
            RuleGroup(433) = 21

            ' Slots 437, 438 and 439 refine these simple supply rules.
            RuleString(434) = "Simple Supply Need Rules: 0=off, 1=on"
            If namesonly = False Then RuleVar(434) = 0
            RuleGroup(434) = 21

            ' Slots 488 and 489 refine this unit-based fuel rule with a fuel weight and binary
            ' deliveries.
            RuleString(435) = "Unit-based Fuel: 0=off, 1=on"
            If namesonly = False Then RuleVar(435) = 0
            RuleGroup(435) = 21

            ' The value 0 makes intercept fire free and 0.5 halves its cost, per the text. The
            ' default 0 is the free end of that scale.
            RuleString(436) = "Intercept Fire: Reduction in Consumption and Rdn loss 0.x (0=free. 0.5=half cost)"
            If namesonly = False Then RuleVar(436) = 0
            RuleGroup(436) = 21

            RuleString(437) = "Simple Supply Need Rules: Maximum Supply Consume % loss in absolute points"
            If namesonly = False Then RuleVar(437) = 0
            RuleGroup(437) = 21

            RuleString(438) = "Simple Supply Need Rules: Maximum extra Morale Hit if hit while on reduced consumption rations"
            If namesonly = False Then RuleVar(438) = 0
            RuleGroup(438) = 21

            RuleString(467) = "Morale Hit for 1st attacked per round if not received any supplies (even if enough reserves)"
            If namesonly = False Then RuleVar(467) = 0
            RuleGroup(467) = 9

            RuleString(468) = "Readiness Hit for 1st attacked per round if not received any supplies (even if enough reserves)"
            If namesonly = False Then RuleVar(468) = 0
            RuleGroup(468) = 9

            ' Unlike slots 467 and 468 just above, this morale hit stays in group 21.
            RuleString(469) = "Morale Hit at start of turn if out-of-supply (even if enough reserves)"
            If namesonly = False Then RuleVar(469) = 0
            RuleGroup(469) = 21

            ' Slot 393 marks the turn after a night turn. It is reassigned inside this same height
            ' map block.
            RuleString(470) = "Night Mode 0=no, 1=yes (graphical and some combat and movement effects)."
            If namesonly = False Then RuleVar(470) = 0
            RuleGroup(470) = 21

            ' The value 0 turns this off. A positive value names the loctype slot used.
            RuleString(471) = "Use Supply Source Rules 0=off / >0 = loctype slot used."
            If namesonly = False Then RuleVar(471) = 0
            RuleGroup(471) = 21

            ' With 472 at 10 and 473 at 30, by the texts, a unit gains 10 reserve AP per turn and
            ' stops growing after 3 turns.
            RuleString(472) = "Use AP Reserve rules 0=off / >0 = AP gained per turn"
            If namesonly = False Then RuleVar(472) = 0
            RuleGroup(472) = 21

            RuleString(473) = "Maximum AP Reserve."
            If namesonly = False Then RuleVar(473) = 0
            RuleGroup(473) = 21

            ' A positive value is the minimum percentage of transport movement type in a unit.
            RuleString(474) = "Transport Movement Mode. 0=off >0 = minimum percentage Transport Movement Type of Unit."
            If namesonly = False Then RuleVar(474) = 0
            RuleGroup(474) = 21

            ' Slot 475 switches battlegroups on. Slots 476 and 477 bound their size in power
            ' points, so keep 476 at or below 477.
            RuleString(475) = "Battelgroup and Limited Transfer rules. 0=off, 1=on. "
            If namesonly = False Then RuleVar(475) = 0
            RuleGroup(475) = 21

            RuleString(476) = "Minimum Power Points for Battlegroup."
            If namesonly = False Then RuleVar(476) = 0
            RuleGroup(476) = 21

            RuleString(477) = "Maximum Power Points for Battlegroup."
            If namesonly = False Then RuleVar(477) = 0
            RuleGroup(477) = 21

            RuleString(478) = "Battlegroup Rulevar that is unused for now."
            If namesonly = False Then RuleVar(478) = 0
            RuleGroup(478) = 21

            RuleString(479) = "Optional Stringlist ID for Battlegroup Names. 0=none, >=1 is ID. "
            If namesonly = False Then RuleVar(479) = 0
            RuleGroup(479) = 21

            ' Slot 142 enables counter battery fire. This slot adds the revised rules that make
            ' such batteries priority targets.
            RuleString(480) = "Counter-Battery Fire Revised Rules (they become priority targets) 0=no,1=yes. "
            If namesonly = False Then RuleVar(480) = 0
            RuleGroup(480) = 21

            ' Modified retreat and panic percentages (481) and the attack type option (482) are
            ' both 0/1 switches.
            RuleString(481) = "Modified Retreat/Panic percentages. 0=no,1=yes. "
            If namesonly = False Then RuleVar(481) = 0
            RuleGroup(481) = 21

            RuleString(482) = "Attack Type Option Available. 0=no,1=yes. "
            If namesonly = False Then RuleVar(482) = 0
            RuleGroup(482) = 21

            ' Slot 320 limits bridge building to hexes with road on both sides. This slot allows
            ' building with the enemy on the other side.
            RuleString(483) = "Engineers can construct bridge even if enemy on other side. 0=no,1=yes. "
            If namesonly = False Then RuleVar(483) = 0
            RuleGroup(483) = 21

            RuleString(484) = "Different Move Modes available. 0=no, 1=yes "
            If namesonly = False Then RuleVar(484) = 0
            RuleGroup(484) = 21

            RuleString(485) = "Intercept+Ranged Fire List feature. 0=no, 1=yes "
            If namesonly = False Then RuleVar(485) = 0
            RuleGroup(485) = 21

            ' The value 0 disables scrapping rules. A positive value names the stringlist for the
            ' instructions.
            RuleString(486) = "Scrapping Rules. 0=no, >=1 is the ID of the Stringlist for instructions "
            If namesonly = False Then RuleVar(486) = 0
            RuleGroup(486) = 21

            ' Both 0 and 100 are described as resetting all points. Values in between reset that
            ' share, so 5 resets only 5%.
            RuleString(487) = "New turn resets x% of Traffic Points to 0 (0=all, 5=only 5%, 50=50%, 75=75, 100=all)"
            If namesonly = False Then RuleVar(487) = 0
            RuleGroup(487) = 21

            ' A fraction, like the 0.1 supply weight in slot 33.
            RuleString(488) = "Fuel Weight 0.x... "
            If namesonly = False Then RuleVar(488) = 0
            RuleGroup(488) = 21

            RuleString(489) = "Binary Fuel deliveries.. 0=no, 1=yes "
            If namesonly = False Then RuleVar(489) = 0
            RuleGroup(489) = 21

            ' The maximum extra carry capacity is given in percent: 33 means 33%.
            RuleString(490) = "Linear Carry Capacity.. 0=no, >0 = maximum extra carry cap% (for example 33 for 33%) "
            If namesonly = False Then RuleVar(490) = 0
            RuleGroup(490) = 21

            ' Switches for the new landscape graphics system (491) and the new troop type graphics
            ' system (492).
            RuleString(491) = "New Landscape Type Graphics System 0=no, 1=yes "
            If namesonly = False Then RuleVar(491) = 0
            RuleGroup(491) = 21

            RuleString(492) = "New Trooptype Graphics System 0=no, 1=yes"
            If namesonly = False Then RuleVar(492) = 0
            RuleGroup(492) = 21

            RuleString(493) = "Allow partial-troop attacks (who can move in) 0=no, 1=yes"
            If namesonly = False Then RuleVar(493) = 0
            RuleGroup(493) = 21

            ' A stored 0 switches the modifier off, while the described default is 50. The zero
            ' here is not that default.
            RuleString(494) = "Snow entrenchment modifier  (0= dont use , 50=half, 100=norm, 200=double). default=50"
            If namesonly = False Then RuleVar(494) = 0
            RuleGroup(494) = 21

            ' As with slot 494, 0 means nothing is added, while the described default is 100.
            RuleString(495) = "Icy + slippery. For offroad and road. Increase AP cost per height lvl (0=nothing,50=50%) default=100"
            If namesonly = False Then RuleVar(495) = 0
            RuleGroup(495) = 21

            ' Slots 496 and 498 are marked NOT YET USED in their text, yet they are still filed in
            ' group 21.
            RuleString(496) = "NOT YET USED. Snowy roads not yet cleaned (0=nothing, 25=+25% , 50=+50%) default=+100 "
            If namesonly = False Then RuleVar(496) = 0
            RuleGroup(496) = 21

            ' The text gives a die of 1dX with a base of 6.
            RuleString(497) = "Extra Morale impact based on power point loss and kill ratio of Unit…. 1dX …. Base = 6"
            If namesonly = False Then RuleVar(497) = 0
            RuleGroup(497) = 21

            RuleString(498) = "NOT YET USED. If enemy opposite when constructing bridge.. how much % it fails (0=none) default=50"
            If namesonly = False Then RuleVar(498) = 0
            RuleGroup(498) = 21

            ' Names the stringlist that receives the supply log.
            RuleString(499) = "Supply Log Stringlist ID"
            If namesonly = False Then RuleVar(499) = 0
            RuleGroup(499) = 21
            ' Replaces the OBSOLETE text and group 0 given to slot 399 earlier in the method.
            ' This only happens when AllowHeightMap is True.
            RuleString(399) = "Vigor rules. 0=off , >0 is the number of points recovered for no move/no attack (15)"
            If namesonly = False Then RuleVar(399) = 0
            RuleGroup(399) = 21
            ' By their texts, 399 recovers 15 and 398 takes 5 after moving. A unit that moves
            ' every other turn nets 10 over two turns.
            RuleString(398) = "Vigor reduction in points if did move/attack (5)"
            If namesonly = False Then RuleVar(398) = 0
            RuleGroup(398) = 21
            ' The loss is counted in thousandths: a 20% casualty rate costs 20/1000 of vigor. Slot
            ' 396 caps the loss per power point.
            RuleString(397) = "Vigor rules. Loss of 1/1000th vigor per casualty % point"
            If namesonly = False Then RuleVar(397) = 0
            RuleGroup(397) = 21
            RuleString(396) = "Vigor rules. Maximum vigor loss per power point. (to avoid very small units excessive vigor loss)"
            If namesonly = False Then RuleVar(396) = 0
            RuleGroup(396) = 21
            ' Replaces the OBSOLETE text and group -1 given to slot 393 earlier. Only reached when
            ' AllowHeightMap is True.
            RuleString(393) = "The turn after the night turn? 1=yes, 0=no"
            If namesonly = False Then RuleVar(393) = 0
            RuleGroup(393) = 21
            ' This sets the floor for reduced rations. With 25, consumption never falls below 25%
            ' of full, per the text.
            RuleString(439) = "Simple Supply Need Rules: Lowest reduced consumption ration allowed in % (25=always triest at least 25% of full consumption)"
            If namesonly = False Then RuleVar(439) = 0
            RuleGroup(439) = 21
            ' Slot 456 chooses where blocked markers show: 0 nowhere, 1 on roads and bridges, 2 on
            ' all hexes.
            RuleString(455) = "Fuzzy Ownership: Hide normal Hex owner, use alternative indication for others. 0=off, 1=on"
            If namesonly = False Then RuleVar(455) = 0
            RuleGroup(455) = 21
            RuleString(456) = "Fuzzy Ownership: Are Blocked Markers visible? 0=no never, 1=on road/bridge, 2=on all hexes "
            If namesonly = False Then RuleVar(456) = 0
            RuleGroup(456) = 21
            RuleString(458) = "Wider order bar buttons. 0=no, >0 = extra width "
            If namesonly = False Then RuleVar(458) = 0
            RuleGroup(458) = 21
            ' Slot 487 controls how much of the traffic points these rules track is reset each
            ' turn.
            RuleString(459) = "Use Road Traffic Points Rules 0=no, 1=yes "
            If namesonly = False Then RuleVar(459) = 0
            RuleGroup(459) = 21
            RuleString(460) = "Use Bigger Info Window for Trooptypes 0=no, 1=yes "
            If namesonly = False Then RuleVar(460) = 0
            RuleGroup(460) = 21
            ' Slot 894 also restricts high command HQs. This rule makes high HQs static, including
            ' in the OOB.
            RuleString(461) = "High HQs are Static, also OOB-wise, 0=no, 1=yes"
            If namesonly = False Then RuleVar(461) = 0
            RuleGroup(461) = 21
            ' The capture percentage in slot 463 runs from 0 (none) to 100 (all).
            RuleString(462) = "Supply Base System Active, 0=no, 1=yes  "
            If namesonly = False Then RuleVar(462) = 0
            RuleGroup(462) = 21
            RuleString(463) = "Supply Base Supply Capture Percentage, 0=none, 50=half, 100=all "
            If namesonly = False Then RuleVar(463) = 0
            RuleGroup(463) = 21
            ' Values of 100 and above carry an offset of 100: 100 selects movement type 0, so
            ' movement type 5 is written as 105.
            RuleString(464) = "Movement Type that uses towing rules. 0=none ... >= 100 uses these rules. 100=movement type 0, 101=movtype 1, etc.."
            If namesonly = False Then RuleVar(464) = 0
            RuleGroup(464) = 21
        End If

        ' Written after both height map blocks, so it is set whatever AllowHeightMap says.
        RuleString(950) = "GUI: Run event for extra message generation when surrender is triggered for current player. (0=no, >0 event nr) "
        If namesonly = False Then RuleVar(950) = 0
        RuleGroup(950) = 14

        ' Group 22 starts here and collects the LIS, UDS, random screen and sound entries.
        RuleString(701) = "New Left/Right Click movement 0/1. "
        If namesonly = False Then RuleVar(701) = 0
        RuleGroup(701) = 22

        ' Slots 702 to 705 each name an event number for one infra step. Slot 403 switches the LIS
        ' systems themselves.
        RuleString(702) = "LIS: Infra setup. 0=no, >0=event Nr "
        If namesonly = False Then RuleVar(702) = 0
        RuleGroup(702) = 22
        RuleString(703) = "LIS: Infra feedback. 0=no, >0=event Nr "
        If namesonly = False Then RuleVar(703) = 0
        RuleGroup(703) = 22

        RuleString(704) = "LIS: Infra execute. 0=no, >0=event Nr "
        If namesonly = False Then RuleVar(704) = 0
        RuleGroup(704) = 22

        RuleString(705) = "LIS: Infra select order. 0=no, >0=event Nr "
        If namesonly = False Then RuleVar(705) = 0
        RuleGroup(705) = 22

        ' Slot 440 switches the bottom page UDS on. Slot 441 names the stringlist for its
        ' management tabs.
        RuleString(440) = "UDS: Bottom Page UDS active. 0/1. 1=it will use the extraTab system to call eventNr's and get name for tab. "
        If namesonly = False Then RuleVar(440) = 0
        RuleGroup(440) = 22
        RuleString(441) = "UDS: Management Tab pages Stringlist ID "
        If namesonly = False Then RuleVar(441) = 0
        RuleGroup(441) = 22

        ' Slot 442 names the event, 443 the tab stringlist, and 444 toggles the map tab of the
        ' random screen.
        RuleString(442) = "Random Screen Event# (0>0 means Random Screen will be activated) "
        If namesonly = False Then RuleVar(442) = 0
        RuleGroup(442) = 22

        RuleString(443) = "Randomscreen Tab pages stringlist ID# "
        If namesonly = False Then RuleVar(443) = 0
        RuleGroup(443) = 22

        RuleString(444) = "Randomscreen Map Tab (0=no map shown, 1=yes show the map)"
        If namesonly = False Then RuleVar(444) = 0
        RuleGroup(444) = 22

        ' Slots 447 to 449 name stringlists for the dynamic sound system. Values of 0 or below
        ' mean none.
        RuleString(446) = "Dynamic Sound System turned on (0=no, 1=yes)"
        If namesonly = False Then RuleVar(446) = 0
        RuleGroup(446) = 22

        RuleString(447) = "Dynamic Tracks stringlist ID (<=0 = none)"
        If namesonly = False Then RuleVar(447) = 0
        RuleGroup(447) = 22

        RuleString(448) = "Mix Points stringlist ID (<=0 = none)"
        If namesonly = False Then RuleVar(448) = 0
        RuleGroup(448) = 22

        RuleString(449) = "Highlights stringlist ID (<=0 = none)"
        If namesonly = False Then RuleVar(449) = 0
        RuleGroup(449) = 22

        RuleString(450) = "UDS: Small Right Bottom UDS window "
        If namesonly = False Then RuleVar(450) = 0
        RuleGroup(450) = 22


        ' Zone numbers also need groupnames 742 and 743 set, as the text says.
        RuleString(401) = "GUI: Show Zone Boundaries on Map. (0=no, 1=yes), (needs setting of groupname 742,743 as well to read zone numbers) "
        If namesonly = False Then RuleVar(401) = 0
        RuleGroup(401) = 22

        ' A positive value names an event that is called once per unit when units are set ready.
        RuleString(402) = "Use event# for set units ready. 0=no, >0 = event slot called by each unit "
        If namesonly = False Then RuleVar(402) = 0
        RuleGroup(402) = 22

        RuleString(403) = "Enable LIS systems 0/1. "
        If namesonly = False Then RuleVar(403) = 0
        RuleGroup(403) = 22

        ' The LIS stringlists are spread over 404 to 407 and 412, while 408 to 411 sit between
        ' them for the UDS.
        RuleString(404) = "LIS systems: Stringlist ID for items stringlist "
        If namesonly = False Then RuleVar(404) = 0
        RuleGroup(404) = 22

        RuleString(405) = "LIS systems: Stringlist ID for transport mode stringlist "
        If namesonly = False Then RuleVar(405) = 0
        RuleGroup(405) = 22
        RuleString(406) = "LIS systems: Stringlist ID for location points and free AP "
        If namesonly = False Then RuleVar(406) = 0
        RuleGroup(406) = 22

        RuleString(407) = "LIS systems: Stringlist ID for SFType requests and uses "
        If namesonly = False Then RuleVar(407) = 0
        RuleGroup(407) = 22

        ' Slot 408 names the order bar event, and slot 409 further down its stringlist.
        RuleString(408) = "UDS Order Bar Active. 0=no, >0 = event number to call "
        If namesonly = False Then RuleVar(408) = 0
        RuleGroup(408) = 22
        RuleString(412) = "LIS systems: Stringlist ID for SFType - RegimeId quality levels "
        If namesonly = False Then RuleVar(412) = 0
        RuleGroup(412) = 22


        ' Slot 413 is a 0/1 switch. Slot 414 takes a stringlist ID.
        RuleString(413) = "Regime sprites: use composite sprite system? 1=yes, 0=no "
        If namesonly = False Then RuleVar(413) = 0
        RuleGroup(413) = 22

        RuleString(414) = "SFType Illustrations: use composite SFType var sprite system? 0=no, >0 = stringlist ID "
        If namesonly = False Then RuleVar(414) = 0
        RuleGroup(414) = 22


        RuleString(409) = "UDS Order Bar Stringlist "
        If namesonly = False Then RuleVar(409) = 0
        RuleGroup(409) = 22
        ' The value 0 turns the unit tab off. A positive value names the event to call.
        RuleString(410) = "UDS Unit Tab. 0=no >0 = event number to call "
        If namesonly = False Then RuleVar(410) = 0
        RuleGroup(410) = 22
        RuleString(411) = "Stringlist ID info to be shown in top bar. Col 0 = Regime Slot, Col 1= 'name specified in  "
        If namesonly = False Then RuleVar(411) = 0
        RuleGroup(411) = 22

        'DEBUG
        RuleString(445) = "DEBUG: Turn on profiling of events, execs and checks (0=no, 1=yes) "
        If namesonly = False Then RuleVar(445) = 0
        RuleGroup(445) = 12

        ' The value 0 ends the game at the last round the player saw. The value 1 lets it
        ' continue.
        RuleString(978) = "GUI/Logic: On surrender make this the last round the player saw(0) or make the game continue (1)"
        If namesonly = False Then RuleVar(978) = 0
        RuleGroup(978) = 14

        ' Slot 983 switches on the front zones matrix that slot 984 refines.
        RuleString(983) = "GUI/Logic: FRONT ZONES : Use 'front zones' matrix. 0=no, 1=use. "
        If namesonly = False Then RuleVar(983) = 0
        RuleGroup(983) = 14
        ' Values from 5 to 9 pick the HQ type. Any value below 5 switches to groupnames 723 to 725
        ' instead.
        RuleString(984) = "GUI/Logic: FRONT ZONES : Frontzone check is done with historical unit Type HQ (5-9): (set to <5 to use groupnames 723,724 and 725) "
        If namesonly = False Then RuleVar(984) = 0
        RuleGroup(984) = 14

        RuleString(951) = "GUI: Use a stringlist ID for encyclopedia mouse over (col0=search txt,col1=title,col2=txt) (0=no) "
        If namesonly = False Then RuleVar(951) = 0
        RuleGroup(951) = 14

        ' Slots 952 and 953 are 0/1 disable switches in group 12.
        RuleString(952) = "Disable Air Attack Attack (0=no, 1=yes)"
        If namesonly = False Then RuleVar(952) = 0
        RuleGroup(952) = 12

        RuleString(953) = "Disable Artilley (0=no, 1=yes)"
        If namesonly = False Then RuleVar(953) = 0
        RuleGroup(953) = 12

        ' Group moves use the same historical unit (0) or the same hex of origin (1).
        RuleString(954) = "Group move type (0=default same his.unit, 1=same hex of origin)"
        If namesonly = False Then RuleVar(954) = 0
        RuleGroup(954) = 12

        ' Filed in group 9 with the combat rules. For both logging slots, values of 0 or below
        ' turn logging off.
        RuleString(955) = "Combat Logging. Battles stringlist ID# (<=0 not enabled) "
        If namesonly = False Then RuleVar(955) = 0
        RuleGroup(955) = 9

        RuleString(956) = "Combat Logging. Historical Units stringlist ID# (<=0 not enabled) "
        If namesonly = False Then RuleVar(956) = 0
        RuleGroup(956) = 9

        ' A stringlist ID for statistics, filed in group 13. Values of 0 or below disable it.
        RuleString(957) = "Stringlist statistics. Use stringlist ID# (<=0 not enabled) "
        If namesonly = False Then RuleVar(957) = 0
        RuleGroup(957) = 13

        ' The value 1 uses the older event-per-event debug mode. It is filed in group 12 with slot
        ' 445.
        RuleString(966) = "DEBUG: Use event-per-event debugging mode (old style) ? 0=no, 1=yes "
        If namesonly = False Then RuleVar(966) = 0
        RuleGroup(966) = 12

    End Sub
End Class
