Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable


    ''' <summary>
    ''' Fills RuleString, RuleVar and RuleGroup for the scenario rules. With namesonly True every
    ''' RuleVar is left as it was, and only names and categories are rewritten. With the default
    ''' False all three arrays are cleared first and then given the defaults listed here.
    ''' </summary>
    Sub SetDefaultRules(Optional ByVal namesonly As Boolean = False)
        'clean
        For Q1 As Integer = 0 To RuleCounter
            ' The loop runs from 0 to RuleCounter inclusive, so each array needs at least
            ' RuleCounter + 1 entries. Indices above RuleCounter are not cleared here but are
            ' still written below. Every literal index in this method, up to 999, must therefore
            ' fit the arrays, or the write throws IndexOutOfRangeException.
            If namesonly = False Then RuleVar(Q1) = 0
            ' Names are blanked in both modes. Any index up to RuleCounter that no later line
            ' names keeps this empty name. That includes everything in the AllowHeightMap blocks
            ' when that flag is False.
            RuleString(Q1) = ""
            ' Groups are reset only in full mode. In names-only mode an index that gets no
            ' RuleGroup write below keeps its earlier category while its name is blank. RuleGroup2
            ' is never reset here, so only 265, 335 and 890 get a fresh second category; every
            ' other slot keeps whatever RuleGroup2 already held.
            If namesonly = False Then RuleGroup(Q1) = 0
        Next

        'obsoletes


        RuleString(2) = "OBSOLETE" : If namesonly = False Then RuleVar(2) = 6
        ' The single-line If ends at the end of its line and covers only the RuleVar assignment.
        ' RuleGroup is set on its own line, so it runs in names-only mode too. Every rule below
        ' follows this pattern.
        RuleGroup(2) = 0
        ' In full mode, most slots in this obsolete block still get a nonzero value: 0.25, 5, 50,
        ' 0.5 and 1 for rules 34 to 72. That replaces the 0 the clearing loop just wrote. In
        ' names-only mode the stored numbers stay whatever the scenario already held, and only the
        ' name and group 0 are written.
        RuleString(34) = "OBSOLETE" : If namesonly = False Then RuleVar(34) = 0.25
        RuleGroup(34) = 0
        RuleString(39) = "OBSOLETE" : If namesonly = False Then RuleVar(39) = 5
        RuleGroup(39) = 0
        RuleString(45) = "OBSOLETE" : If namesonly = False Then RuleVar(45) = 0.25
        RuleGroup(45) = 0
        ' The default of 50 stored for this obsolete rule is the largest value in this block. In
        ' full mode it is still written into RuleVar(62), so any reader of that slot sees 50
        ' rather than 0.
        RuleString(62) = "OBSOLETE" : If namesonly = False Then RuleVar(62) = 50
        RuleGroup(62) = 0
        RuleString(71) = "OBSOLETE" : If namesonly = False Then RuleVar(71) = 0.5
        RuleGroup(71) = 0
        RuleString(72) = "OBSOLETE" : If namesonly = False Then RuleVar(72) = 1
        RuleGroup(72) = 0
        ' Rule 76 gets an empty name but, in full mode, still a value of 100 and group 0.
        RuleString(76) = "" : If namesonly = False Then RuleVar(76) = 100
        RuleGroup(76) = 0
        ' None of these obsolete entries except rule 2 is written again later, so their order
        ' within this block does not change the result.
        RuleString(6) = "OBSOLETE" : If namesonly = False Then RuleVar(6) = 0.2
        ' Rules 6 and 43 come after the empty-named rule 76, out of index order. Nothing later
        ' writes to 6 or 43, so their position in the block has no effect. In full mode they end
        ' with 0.2 and 1.
        RuleGroup(6) = 0
        RuleString(43) = "OBSOLETE" : If namesonly = False Then RuleVar(43) = 1
        RuleGroup(43) = 0

        'group1: move
        RuleString(0) = "Land Transfer Movement Type Nr used" : If namesonly = False Then RuleVar(0) = 2
        ' Land and rail transfer both default to movement type 2, and sea transfer to 8. The
        ' supply movement type (the MoveGroup2 slot) and rule 857 both default to 9.
        RuleGroup(0) = 1
        ' By its name the value is a movement type number, not a cost or a distance. So 8 selects
        ' one movement type, and 9 is not "one more" than it in any numeric sense.
        RuleString(1) = "Sea Tranfer Movement Type Nr used" : If namesonly = False Then RuleVar(1) = 8
        RuleGroup(1) = 1
        ' Rule 2 was set to OBSOLETE above. This later write replaces its name, its default (6
        ' becomes 2) and its group (0 becomes 1), so the final state comes from this line. If the
        ' obsolete block were moved after this section, rule 2 would end up OBSOLETE again.
        RuleString(2) = "Rail Transfer Movement Type Nr used" : If namesonly = False Then RuleVar(2) = 2
        RuleGroup(2) = 1
        ' The supply range of 250 AP is a quarter of rule 78's transfer range of 1000. The supply
        ' bands in rules 51 to 53 and the 250 AP in rule 324's name both sit at or under this
        ' value.
        RuleString(3) = "Supply Action Point Range" : If namesonly = False Then RuleVar(3) = 250
        ' Group 1 collects every movement and transfer entry in this section: rules 0 to 3, 38,
        ' 78, the MoveGroup2 slot, 730, 857, 858, 335, 350, 351, 851 to 856 and 886. The graphical
        ' entries set between them go to group 14 instead.
        RuleGroup(3) = 1
        ' Going by the name, the value picks a landscape type. So the default 0 names landscape
        ' type 0 and is not an off setting. Changing it to 3 would make the logo prediction use
        ' landscape type 3.
        RuleString(38) = "Use which landscapetype for unit movementtype logo prediction" : If namesonly = False Then RuleVar(38) = 0
        RuleGroup(38) = 1
        ' Rule 78 is set here as 1000, four times rule 3's 250. Rule 351 further down adds a
        ' startup cost in AP to strategic transfer; with its default of 0, nothing is taken off up
        ' front.
        RuleString(78) = "Transfer Action Point Range" : If namesonly = False Then RuleVar(78) = 1000
        RuleGroup(78) = 1
        ' The index is whatever MoveGroup2 holds, not a literal. If it ever matched another index
        ' written in this method, the later write would replace the earlier one.
        RuleString(MoveGroup2) = "Supply Movement Type Nr used" : If namesonly = False Then RuleVar(MoveGroup2) = 9
        RuleGroup(MoveGroup2) = 1
        ' This late index defaults to 9 in full mode, unlike most flags added in the 700 range,
        ' which default to 0. In names-only mode the stored value stays and only the name and
        ' group 1 change.
        RuleString(730) = "DC5: Extra AP Cost on Road Movement" : If namesonly = False Then RuleVar(730) = 9
        RuleGroup(730) = 1


        'graphical options
        RuleString(148) = "Show Big VPs on Mini & Strategic Map (=>x vp)" : If namesonly = False Then RuleVar(148) = 5
        ' Big VP markers need 5 VP and small ones 1 VP. By these names, a 3 VP hex meets the small
        ' threshold only.
        RuleGroup(148) = 14
        ' Both VP thresholds are compared as "=>x" by their names. A hex worth exactly 5 VP
        ' therefore qualifies for the big marker, and a hex worth exactly 1 VP for the small one.
        RuleString(149) = "Show small VPs on Mini & Strategic Map (=>x vp)" : If namesonly = False Then RuleVar(149) = 1
        RuleGroup(149) = 14
        ' The name gives two settings, 0 for white and 1 for black. The default of 0 picks white.
        RuleString(302) = "Highlighted hex color white (0) - black(1)" : If namesonly = False Then RuleVar(302) = 0
        RuleGroup(302) = 14
        ' The value is a fraction used as an alpha, so 0.3 is 30% opacity by the name. Raising it
        ' to 0.6 would double the colour strength the name describes.
        RuleString(306) = "Highlighted hex color alpha value (default 0.3 put higher for more color)" : If namesonly = False Then RuleVar(306) = 0.3
        RuleGroup(306) = 14

        ' Rule 857 and the MoveGroup2 entry both default to movement type 9. An air supply run
        ' therefore uses the same movement type as normal supply unless a scenario changes one of
        ' them.
        RuleString(857) = "Airsupply Supply MovementType" : If namesonly = False Then RuleVar(857) = 9
        RuleGroup(857) = 1
        ' The air supply range of 9 AP is tiny next to rule 3's 250 AP supply range. Both are
        ' measured in AP, so with the defaults air supply reaches far less distance than ground
        ' supply.
        RuleString(858) = "Airsupply Supply Range in AP" : If namesonly = False Then RuleVar(858) = 9
        RuleGroup(858) = 1

        ' By the name the value is the first of sixteen regime variables, x to x + 15. A setting
        ' of 100 would read variables 100 through 115. The default 0 switches the prediction off
        ' rather than pointing at variable 0.
        RuleString(335) = "Which regimevar #(x to x+15) gives prediction of supply points (0=disabl)" : If namesonly = False Then RuleVar(335) = 0
        ' RuleGroup2 gives rule 335 a second category, 19, alongside group 1. The clearing loop
        ' never touches RuleGroup2, so this line and the two like it are the only changes that
        ' array gets here.
        RuleGroup(335) = 1 : RuleGroup2(335) = 19

        ' The easy strategic transfer mode is off by default. Rule 520 further down disables
        ' strategic transfer as a whole, and rule 131 gives its readiness modifier.
        RuleString(350) = "Use easy Strategic Transfer Mode? (0=no, 1=yes)" : If namesonly = False Then RuleVar(350) = 0
        RuleGroup(350) = 1
        ' The startup cost is counted in AP, the same unit as rule 78's 1000 AP transfer range.
        ' The default of 0 adds nothing.
        RuleString(351) = "Startupcost for Strategic Transfer in AP" : If namesonly = False Then RuleVar(351) = 0
        RuleGroup(351) = 1
        ' Rules 851 to 856 come in pairs. The first of each pair names a regimevar number; the
        ' second gives the quantity charged per 1000 CAP points of land, navy or rail use. All six
        ' default to 0.
        RuleString(851) = "LandCap use costs Regimevar #" : If namesonly = False Then RuleVar(851) = 0
        RuleGroup(851) = 1
        RuleString(852) = "LandCap 1000 CAP pts use costs Regimevar Qty" : If namesonly = False Then RuleVar(852) = 0
        RuleGroup(852) = 1
        RuleString(853) = "NavyCap use costs Regimevar #" : If namesonly = False Then RuleVar(853) = 0
        RuleGroup(853) = 1
        RuleString(854) = "NavyCap 1000 CAP pts use costs Regimevar Qty" : If namesonly = False Then RuleVar(854) = 0
        RuleGroup(854) = 1
        RuleString(855) = "RailCap use costs Regimevar #" : If namesonly = False Then RuleVar(855) = 0
        RuleGroup(855) = 1
        RuleString(856) = "RailCap 1000 CAP pts use costs Regimevar Qty" : If namesonly = False Then RuleVar(856) = 0
        RuleGroup(856) = 1
        ' Rules 886 and 851 to 856 end the movement section, so every entry here and above it down
        ' to rule 0 is in group 1, apart from the graphical group 14 entries.
        RuleString(886) = "No fuel cost for own power transfer. 0=no, 1=yes" : If namesonly = False Then RuleVar(886) = 0
        RuleGroup(886) = 1

        'group2: combat/outcome
        RuleString(8) = "Minimum Recon Pts needed to see anything / Free recon points for owned hex" : If namesonly = False Then RuleVar(8) = 2
        RuleGroup(8) = 2
        ' Capturing an enemy hex needs 4 ZOC points by default, and a neutral hex needs only 1
        ' (rule 10). A unit exerting 2 points could therefore take a neutral hex but not an enemy
        ' one.
        RuleString(9) = "Minimum Zoc Pts needed to capture an enemy hex" : If namesonly = False Then RuleVar(9) = 4
        RuleGroup(9) = 2
        RuleString(10) = "Minimum Zoc Pts needed to capture a neutral hex" : If namesonly = False Then RuleVar(10) = 1
        RuleGroup(10) = 2
        ' The recon defaults fall with distance: 1, 0.25, 0.05 and 0.01 for distances 1 to 4, each
        ' smaller than the one before.
        RuleString(11) = "Recon Dist 1 Modifier" : If namesonly = False Then RuleVar(11) = 1
        RuleGroup(11) = 2
        RuleString(12) = "Recon Dist 2 Modifier" : If namesonly = False Then RuleVar(12) = 0.25
        RuleGroup(12) = 2
        RuleString(13) = "Recon Dist 3 Modifier" : If namesonly = False Then RuleVar(13) = 0.05
        RuleGroup(13) = 2
        RuleString(14) = "Recon Dist 4 Modifier" : If namesonly = False Then RuleVar(14) = 0.01
        RuleGroup(14) = 2
        ' Only the distance-1 ZOC modifier is nonzero by default; distances 2 to 4 are 0.
        RuleString(21) = "Zoc Dist 1 Modifier" : If namesonly = False Then RuleVar(21) = 1
        RuleGroup(21) = 2
        RuleString(22) = "Zoc Dist 2 Modifier" : If namesonly = False Then RuleVar(22) = 0
        RuleGroup(22) = 2
        RuleString(23) = "Zoc Dist 3 Modifier" : If namesonly = False Then RuleVar(23) = 0
        RuleGroup(23) = 2
        RuleString(24) = "Zoc Dist 4 Modifier" : If namesonly = False Then RuleVar(24) = 0
        RuleGroup(24) = 2

        ' The default of 4 equals rule 9's minimum ZOC points for capturing an enemy hex.
        RuleString(40) = "X times more ZOC points needed than enemy ZOC pts to capture a hex" : If namesonly = False Then RuleVar(40) = 4
        RuleGroup(40) = 2

        ' The recon thresholds ascend: 2 points to see anything (rule 8), 30 for partial info, and
        ' 250 (rule 56) for full info.
        RuleString(55) = "Minimal Recon Pts needed for partial Info on Unit" : If namesonly = False Then RuleVar(55) = 30
        RuleGroup(55) = 2
        RuleString(56) = "Recon Pts needed for full Info on Unit" : If namesonly = False Then RuleVar(56) = 250
        RuleGroup(56) = 2

        ' This and rules 840, 843, 901, 902 and 874 default to 1 rather than 0.
        RuleString(79) = "Auto Conquer neutral hex start of turn (1=yes)" : If namesonly = False Then RuleVar(79) = 1
        RuleGroup(79) = 2

        ' Power points and ZOC points are separate thresholds by their names. With the defaults,
        ' capturing an enemy hex names both 10 power points here and 4 ZOC points in rule 9.
        RuleString(307) = "Minimum Power Points needed to capture enemy hex" : If namesonly = False Then RuleVar(307) = 10
        RuleGroup(307) = 2
        ' By the name the penalty doubles when a river is crossed into enemy ZOC. The default of 1
        ' AP therefore becomes 2 AP for that move.
        RuleString(323) = "AP Penalty for entering enemy ZOC. Double value for crossing river into enemy ZOC." : If namesonly = False Then RuleVar(323) = 1
        RuleGroup(323) = 2

        ' The value names one movement type. With the default 0 it names movement type 0 and is
        ' not described as off.
        RuleString(945) = "Ferry effectivity only for movement type #X" : If namesonly = False Then RuleVar(945) = 0
        RuleGroup(945) = 2
        ' Rules 840, 843, 901, 902 and 874 all sit in group 2. The group number, not the heading,
        ' places them beside the combat outcome rules, as with rule 816 further down.
        RuleString(840) = "Keep original owner for correct ally ownership returning with reconquest. 0=no 1=yes." : If namesonly = False Then RuleVar(840) = 1
        RuleGroup(840) = 2

        RuleString(843) = "Call event# after move,production or battle. 0=no. 1=event #." : If namesonly = False Then RuleVar(843) = 1
        RuleGroup(843) = 2
        ' The default of 1 switches this rule on, as does the default of rule 902 below.
        RuleString(901) = "No ZOC capture of ANY locations. 0=off. 1=on. 2=also no roads capture" : If namesonly = False Then RuleVar(901) = 1
        RuleGroup(901) = 2
        RuleString(902) = "Disable that engineers can repair locations. 0=normal. 1=disabled." : If namesonly = False Then RuleVar(902) = 1
        RuleGroup(902) = 2
        ' Rule 874 is the last of the group 2 run begun at rule 8. The group 3 entries follow with
        ' no heading of their own.
        RuleString(874) = "Hide labels + loc.names on shrowded hexes with peek-info? 0=no. 1=yes." : If namesonly = False Then RuleVar(874) = 1
        RuleGroup(874) = 2

        ' From here to rule 887 every entry goes to group 3, although no heading marks where that
        ' group starts. The supply weight is a fraction, 0.1 by default.
        RuleString(33) = "Supply Weight" : If namesonly = False Then RuleVar(33) = 0.1
        RuleGroup(33) = 3
        ' As with the other "Movement Type Nr" rules, the value is an index. The default 0 names
        ' movement type 0.
        RuleString(41) = "Excess Supply at HQ uses MovementType Nr" : If namesonly = False Then RuleVar(41) = 0
        RuleGroup(41) = 3
        ' The defaults ascend: 100, 150, then 200 AP. All three sit inside the 250 AP supply range
        ' of rule 3. For example, a unit 160 AP away is past the 100 and 150 thresholds but not
        ' the 200 one.
        RuleString(51) = "only 75% supply at Action Point distance" : If namesonly = False Then RuleVar(51) = 100
        RuleGroup(51) = 3
        RuleString(52) = "only 50% supply at Action Point distance" : If namesonly = False Then RuleVar(52) = 150
        RuleGroup(52) = 3
        RuleString(53) = "only 25% supply at Action Point distance" : If namesonly = False Then RuleVar(53) = 200
        RuleGroup(53) = 3
        ' This ratio is used for upgrade cost by the name. With the default of 3, an upgrade
        ' needing 10 supply points would be priced at 10 × 3 = 30 production points.
        RuleString(77) = "1 Supply Point Costs X Production Points (for calculation of upgrade cost)" : If namesonly = False Then RuleVar(77) = 3
        RuleGroup(77) = 3
        ' The default penalty of 100 AP is ten times rule 4's 10 AP for entering enemy territory.
        RuleString(82) = "ActionPoint penalty for  from sea to land without port" : If namesonly = False Then RuleVar(82) = 100
        RuleGroup(82) = 3
        ' The multiplier scales anti supply points on a sea hex next to an enemy port. At the
        ' default of 20, 2 anti supply points would count as 40.
        RuleString(303) = "Anti Supply Point Multiplier if on sea hex next to enemy port." : If namesonly = False Then RuleVar(303) = 20
        RuleGroup(303) = 3
        ' This rule extends the transfer losses of rule 303's anti supply to land transfers when
        ' set to 1. The default 0 limits them as the name describes.
        RuleString(309) = "Enable transfer losses for Anti Supply on land transfers too (0=no, 1=yes)" : If namesonly = False Then RuleVar(309) = 0
        RuleGroup(309) = 3
        ' The 250 AP in this name equals the default of rule 3. If rule 3 is changed, the name no
        ' longer matches the value.
        RuleString(324) = "Enable Hardcore Supply rules, only 250ap from High Hq (1=yes, 0=no)" : If namesonly = False Then RuleVar(324) = 0
        RuleGroup(324) = 3
        ' A value above 100 is also a threshold: 150 selects removal after supply is given, but
        ' only of supply above 150 at high command.
        RuleString(336) = "Remove excess supply HQs.(1=yes after give sup, 2=yes before give sup, >100 = yes after but remove only sup >x at highC, 0=no)" : If namesonly = False Then RuleVar(336) = 0
        RuleGroup(336) = 3
        ' All the group 3 switches from rule 309 on default to 0, so in full mode the supply rules
        ' start with every optional feature off.
        RuleString(801) = "Enforce Models when attempting to transfer (1=yes, 0=no)" : If namesonly = False Then RuleVar(801) = 0
        RuleGroup(801) = 3
        ' This is a percentage at 100% supply by the name. The default of 0 allows no automatic
        ' reinforcement at all until a scenario sets it.
        RuleString(883) = "Maximum auto-reinf percentage (at 100% supply level)" : If namesonly = False Then RuleVar(883) = 0
        RuleGroup(883) = 3
        ' Rule 887 is the last group 3 entry. The next block switches to group 4 under its own
        ' heading.
        RuleString(887) = "Enable High HQ Supply/AutoReinf EASY rules which means no HARDCORE chain of HQs just high and the others (1=yes, 0=no)" : If namesonly = False Then RuleVar(887) = 0
        RuleGroup(887) = 3
        'group4: hex /landtype
        RuleString(7) = "Bridge Structural Pts" : If namesonly = False Then RuleVar(7) = 500
        RuleGroup(7) = 4
        ' Here -1 is the off value. 0 is the default and names road type 0, so 0 does not disable
        ' building.
        RuleString(32) = "RoadType your engineers can build. (-1 = no bridge/no road building)" : If namesonly = False Then RuleVar(32) = 0
        RuleGroup(32) = 4


        ' Rule 4 is set after rules 7 and 32 but sits in the same group 4. The order within a
        ' group does not matter, because each index is written only once here.
        RuleString(4) = "Enemy Territory entry extra AP cost" : If namesonly = False Then RuleVar(4) = 10
        RuleGroup(4) = 4
        ' Navy keeps at least 30 AP when out of supply, by the name.
        RuleString(44) = "Minimum Action Points for navy left if out of supply." : If namesonly = False Then RuleVar(44) = 30
        RuleGroup(44) = 4

        ' Rule 505, which the name points to, is set in the group 12 block as "Disable Blow
        ' Bridge", default 0.
        RuleString(305) = "Bridges cannot be destroyed by combat (see 505 for engineers). 0=no , 1=yes" : If namesonly = False Then RuleVar(305) = 0
        RuleGroup(305) = 4
        RuleString(308) = "Dont show broken bridges sprites. 0=no show them , 1=yes hide broken bridge" : If namesonly = False Then RuleVar(308) = 0
        RuleGroup(308) = 4
        ' Rules 305, 308 and 320 are yes/no switches that default to 0, so in full mode bridge
        ' behaviour starts with none of them active.
        RuleString(320) = "Only allow bridge building if road is already on both sides. 0=no , 1=yes" : If namesonly = False Then RuleVar(320) = 0
        RuleGroup(320) = 4
        RuleString(452) = "Road over river acts as bridge (1=yes, 0=no)" : If namesonly = False Then RuleVar(452) = 0
        ' The group number, not the heading, decides the category. This rule goes to 14 although
        ' it sits among the group 4 rules.
        RuleGroup(452) = 14
        ' Rule 321 defaults to 0, so by the name EP is not lost on movement unless a scenario sets
        ' it to 1.
        RuleString(321) = "Lose EP on movement. 0=no , 1=yes" : If namesonly = False Then RuleVar(321) = 0
        RuleGroup(321) = 4

        ' Both supply transfer and reserve preferences stay allowed by default, since 0 means no
        ' restriction here.
        RuleString(322) = "Disallow supply transfer & setting reserve supply prefs for HQ. 0=no, 1=yes" : If namesonly = False Then RuleVar(322) = 0
        RuleGroup(322) = 4
        ' The zones named here come from groupnames 740 and 741, not from any rule value set in
        ' this method.
        RuleString(814) = "Allow Free Movement (0=no/1=yes) (can be split in zones by setting groupnames 740,741)" : If namesonly = False Then RuleVar(814) = 0
        RuleGroup(814) = 4

        'group5: readyness
        RuleString(48) = "Readiness modifier for assigning new HQ" : If namesonly = False Then RuleVar(48) = 0.5
        RuleGroup(48) = 5
        RuleString(49) = "Readiness modifier for transfer to same HQ unit" : If namesonly = False Then RuleVar(49) = 0.75
        ' Readiness modifiers are fractions. Transfer within the same HQ keeps 0.75, assigning a
        ' new HQ keeps 0.5, and transfer outside the HQ keeps 0.25.
        RuleGroup(49) = 5
        RuleString(50) = "Readiness modifier for transfer outside HQ" : If namesonly = False Then RuleVar(50) = 0.25
        RuleGroup(50) = 5
        ' The cap of 30 limits how far readiness may climb compared with before the autodrop of
        ' rule 61.
        RuleString(59) = "Max Readiness increase compared to before autodrop" : If namesonly = False Then RuleVar(59) = 30
        RuleGroup(59) = 5
        ' The minimum readiness of 10 is below the 40% autodrop of rule 61.
        RuleString(60) = "Minimum readiness allowed" : If namesonly = False Then RuleVar(60) = 10
        RuleGroup(60) = 5
        ' The autodrop is a whole percentage, 40, while rules 48 to 50 and 131 use fractions. The
        ' two sets are on different scales.
        RuleString(61) = "Autodrop Readiness  in % , before supply" : If namesonly = False Then RuleVar(61) = 40
        RuleGroup(61) = 5
        ' Strategic transfer keeps 0.5 of readiness by default, the same as assigning a new HQ in
        ' rule 48. All seven readiness entries are group 5.
        RuleString(131) = "Readiness modifier for strategic transfer" : If namesonly = False Then RuleVar(131) = 0.5
        RuleGroup(131) = 5

        'group6: experience
        RuleString(36) = "staff Xp loss with transfers/ getting new troops" : If namesonly = False Then RuleVar(36) = 0.25
        RuleGroup(36) = 6
        ' Engineer points can build up for 5 turns by default before the cap in this name applies.
        RuleString(42) = "Max turns Engineer Points can be saved up" : If namesonly = False Then RuleVar(42) = 5
        RuleGroup(42) = 6
        ' The free XP cap of 40 is four times rule 64's 10 per turn and below rule 81's maximum of
        ' 100. With these defaults, free XP takes at least four turns to go from 0 to its cap.
        RuleString(63) = "Free XP up to xp point limit" : If namesonly = False Then RuleVar(63) = 40
        RuleGroup(63) = 6
        RuleString(64) = "Max Free XP a turn" : If namesonly = False Then RuleVar(64) = 10
        RuleGroup(64) = 6
        ' This is a fraction of base morale. By the name, a base morale of 60 allows at most 60 ×
        ' 0.25 = 15 morale recovered per turn.
        RuleString(65) = "Max normal Morale recovery per turn of basemorale value" : If namesonly = False Then RuleVar(65) = 0.25
        RuleGroup(65) = 6
        ' A modifier of 1 at full staff level leaves individual XP unchanged by the name.
        RuleString(75) = "XP modifier for staff of combat individual xp at 100% staff level" : If namesonly = False Then RuleVar(75) = 1
        RuleGroup(75) = 6
        ' The default of 1.5 falls between the 1 and 2 settings that the name describes.
        RuleString(80) = "Xp growth modifier (1-4). 1=50% at 50xp/40% at 60xp. 2=25% at 50xp/16% at 60xp, etc.." : If namesonly = False Then RuleVar(80) = 1.5
        RuleGroup(80) = 6
        ' Rule 81's cap of 100 bounds both the free XP limit of rule 63 and the growth steps
        ' described by rule 80.
        RuleString(81) = "Max XP allowed " : If namesonly = False Then RuleVar(81) = 100
        RuleGroup(81) = 6
        ' Here 0 stands for "all" and 1 for "none", so the default 0 is the strongest setting, not
        ' an off switch.
        RuleString(926) = "XP Modifier for disbanding. 0=all. 0.5=half. 1=none." : If namesonly = False Then RuleVar(926) = 0
        RuleGroup(926) = 6
        'HQ rules
        RuleString(46) = "PP Cost for formation" : If namesonly = False Then RuleVar(46) = 1
        RuleGroup(46) = 7
        RuleString(47) = "PP Cost for HQ" : If namesonly = False Then RuleVar(47) = 3
        RuleGroup(47) = 7

        ' This and rules 896, 897, 944 and 927 are yes/no rules in group 7 that default to 0.
        RuleString(894) = "High Command HQs (historical type) cannot move. And will be destroyed on retreat. 0=no rule 1=rule enabled. " : If namesonly = False Then RuleVar(894) = 0
        RuleGroup(894) = 7
        ' The base officer pool switch cost of 3 PP matches the HQ cost of rule 47.
        RuleString(904) = "Base PP Cost for officerpool switch. " : If namesonly = False Then RuleVar(904) = 3
        RuleGroup(904) = 7
        RuleString(896) = "High Command HQs (historical) cannot get officer changed by officerpool. 0=no dont use rule, 1=yes cannot get changed " : If namesonly = False Then RuleVar(896) = 0
        RuleGroup(896) = 7
        ' The sense is inverted: 0 keeps the card-losing rule in force and 1 cancels it. With the
        ' default 0, HQs do lose cards.
        RuleString(897) = "HQs lose action cards when unit is assigned to them. 0=yes. 1=no cancel this losing cards rule. " : If namesonly = False Then RuleVar(897) = 0
        RuleGroup(897) = 7
        ' This defaults to 0, so by the name HQs may still play cards on a unit that changed HQ
        ' this turn.
        RuleString(944) = "HQs cannot play action cards on a unit whose HQ has been changed in this turn. 0=rule disabled. 1=enable rule. " : If namesonly = False Then RuleVar(944) = 0
        RuleGroup(944) = 7

        ' By the name 0 leaves the rule unused. A nonzero value names the hisvar type to act on.
        RuleString(907) = "hisvar type X to diminish when unit is assigned or to clear when moved out from officerpool. (0=dont use) hisvar Type X= " : If namesonly = False Then RuleVar(907) = 0
        RuleGroup(907) = 7
        ' HQ type 5 is named as the corps level. With the default 0, HQs of other levels also give
        ' the bonuses.
        RuleString(927) = "Only Corps level HQs (type=5) give combat and morale bonus. 0=no, 1=yes" : If namesonly = False Then RuleVar(927) = 0
        RuleGroup(927) = 7

        'group8: supply needed/origin/convoy
        RuleString(314) = "DISABLEd" : If namesonly = False Then RuleVar(314) = 0
        RuleGroup(314) = 0
        ' Going by the names of rules 73 and 74, HQ power stays at 100% out to 2 hexes and drops
        ' 20 points per step beyond. At 4 hexes that gives 100 − 2 × 20 = 60%. Rule 987 gives the
        ' AI a separate value for this distance.
        RuleString(73) = "Distance (in hex) at which hq pow mod stays 100%" : If namesonly = False Then RuleVar(73) = 2
        RuleGroup(73) = 8
        RuleString(74) = "-X% for hq pow for every distance step beyond 100% distance " : If namesonly = False Then RuleVar(74) = 20
        RuleGroup(74) = 8
        ' Rule 140 adds 0.5 to combat and rule 141 adds 0.25 to morale at full staff level and HQ
        ' power. Both sit in group 8 with the HQ distance rules 73 and 74.
        RuleString(140) = "Basic staff 100%level and hqpow combat modifier in + 0.x " : If namesonly = False Then RuleVar(140) = 0.5
        RuleGroup(140) = 8
        RuleString(141) = "Basic staff at 100%level and hqpow morale modifier in 0.x " : If namesonly = False Then RuleVar(141) = 0.25
        RuleGroup(141) = 8
        ' By default a chain of command holds up to 3 HQs; 0 removes the limit.
        RuleString(304) = "Max number of HQs in a chain of command. 0=no limit. >0=specified limit." : If namesonly = False Then RuleVar(304) = 3
        RuleGroup(304) = 8

        'group9: Combat rules
        RuleString(5) = "Bridge attack river penalty modifier" : If namesonly = False Then RuleVar(5) = 0.5
        RuleGroup(5) = 9
        ' The minimum stack of 100 is twice rule 31's land attack limit of 50 frontage points per
        ' hexside.
        RuleString(30) = "Hex minimum StackMax" : If namesonly = False Then RuleVar(30) = 100
        RuleGroup(30) = 9
        RuleString(31) = "AttackMax Per Hexside in FrontagePts" : If namesonly = False Then RuleVar(31) = 50
        RuleGroup(31) = 9
        ' By the name, one officer XP is earned per 5 power points destroyed. Destroying 20 power
        ' points would give 4 XP.
        RuleString(35) = "PowerPts Destroyed gives 1 officer XP" : If namesonly = False Then RuleVar(35) = 5
        RuleGroup(35) = 9
        ' This name reads both this rule and rule 301. A morale of 10 here works together with the
        ' readiness limit of 25 set there.
        RuleString(37) = "Equal to this morale = capitulation chance rnd()>rdn/301 IF also Rdn < rulevar(301)" : If namesonly = False Then RuleVar(37) = 10
        RuleGroup(37) = 9
        ' The panic chance is a fraction: 0.25 is a one in four chance by the name.
        RuleString(70) = "Panic chance if more casualties than morale can cope" : If namesonly = False Then RuleVar(70) = 0.25
        RuleGroup(70) = 9
        ' The index comes from LandscapeGroup1. As with the other named indices, any later write
        ' to the same slot would replace this entry.
        RuleString(LandscapeGroup1) = "Allow Air Move/Bombing/Recon/Paradrop missions into shroud? (1=yes)" : If namesonly = False Then RuleVar(LandscapeGroup1) = 1
        RuleGroup(LandscapeGroup1) = 9
        ' Of the four counter attack modifiers in rules 101 to 104, only the land attacker's is
        ' below 1. By default a land attacker counterattacks at half strength and the other three
        ' cases at full.
        RuleString(101) = "Counter Attack modifier for attacker on land" : If namesonly = False Then RuleVar(101) = 0.5
        RuleGroup(101) = 9
        RuleString(102) = "Counter Attack modifier for defender on land" : If namesonly = False Then RuleVar(102) = 1
        RuleGroup(102) = 9
        RuleString(103) = "Counter Attack modifier for attacker on sea/air" : If namesonly = False Then RuleVar(103) = 1
        RuleGroup(103) = 9
        RuleString(104) = "Counter Attack modifier for defender on sea/air" : If namesonly = False Then RuleVar(104) = 1
        RuleGroup(104) = 9
        ' Flak outside its own hex helps at 0.5, half strength.
        RuleString(105) = "Flak assistance outside own hex modifier" : If namesonly = False Then RuleVar(105) = 0.5
        RuleGroup(105) = 9
        ' The attacker's readiness penalty cap defaults to 1 and the defender's to 0.5. The
        ' defender therefore loses at most half as much.
        RuleString(106) = "Attacker max readiness penalty if attacking" : If namesonly = False Then RuleVar(106) = 1
        RuleGroup(106) = 9
        RuleString(107) = "Defender max readiness penalty if attacking" : If namesonly = False Then RuleVar(107) = 0.5
        RuleGroup(107) = 9
        ' A surprised defender on land is scaled by 2. Paradrop and amphibious defenders in rules
        ' 109 and 110 get 3, and rebels in rule 111 get 2.
        RuleString(108) = "Landsurprise defender modifier" : If namesonly = False Then RuleVar(108) = 2
        RuleGroup(108) = 9

        RuleString(109) = "Paradrop defender modifier" : If namesonly = False Then RuleVar(109) = 3
        RuleGroup(109) = 9
        RuleString(110) = "Amphibious asault defender modifier" : If namesonly = False Then RuleVar(110) = 3
        RuleGroup(110) = 9
        RuleString(111) = "Rebel Advantage modifier" : If namesonly = False Then RuleVar(111) = 2
        RuleGroup(111) = 9
        ' The four retreat and panic modifiers in rules 112 to 115 favour the defender: fire at a
        ' retreating attacker is cut to 0.25, and fire at a panicking defender doubles to 2.
        RuleString(112) = "Modifier if shooting at orderly retreating attacker" : If namesonly = False Then RuleVar(112) = 0.25
        RuleGroup(112) = 9
        RuleString(113) = "Modifier if shooting at orderly retreating defender" : If namesonly = False Then RuleVar(113) = 1
        RuleGroup(113) = 9
        RuleString(114) = "Modifier if shooting at panicking attacker" : If namesonly = False Then RuleVar(114) = 1
        RuleGroup(114) = 9
        RuleString(115) = "Modifier if shooting at panicking defender" : If namesonly = False Then RuleVar(115) = 2
        RuleGroup(115) = 9

        ' The cap is a fraction of hitpoints: 0.25 limits the readiness penalty to a quarter.
        RuleString(116) = "Max readiness penalty on hitpoints for defending individual" : If namesonly = False Then RuleVar(116) = 0.25
        RuleGroup(116) = 9



        ' The XP modifier from the power point difference ranges from 0.1 to 3; the minimum must
        ' stay below the maximum.
        RuleString(117) = "Minimal xp modifier due to powerpoint difference" : If namesonly = False Then RuleVar(117) = 0.1
        RuleGroup(117) = 9
        RuleString(118) = "Maximal xp modifier due to powerpoint difference" : If namesonly = False Then RuleVar(118) = 3
        RuleGroup(118) = 9
        ' XP per result defaults to 30 for a kill, 10 for a retreat and 0 for a pinned result.
        RuleString(119) = "Score Kill gives XP pts" : If namesonly = False Then RuleVar(119) = 30
        RuleGroup(119) = 9
        RuleString(120) = "Score Retreat gives XP pts" : If namesonly = False Then RuleVar(120) = 10
        RuleGroup(120) = 9
        RuleString(121) = "Score Pinned gives XP pts" : If namesonly = False Then RuleVar(121) = 0
        RuleGroup(121) = 9
        ' This is a whole-number percentage: 50 means 50%. The shooting modifiers 112 to 115 are
        ' plain factors instead, where 0.25 is a quarter.
        RuleString(122) = "Score Retreat Readiness loss %" : If namesonly = False Then RuleVar(122) = 50
        RuleGroup(122) = 9
        RuleString(123) = "Score Pinned Readiness loss %" : If namesonly = False Then RuleVar(123) = 50
        RuleGroup(123) = 9
        RuleString(124) = "Score Retreat Morale loss %" : If namesonly = False Then RuleVar(124) = 25
        RuleGroup(124) = 9
        RuleString(125) = "Score Pinned Morale loss %" : If namesonly = False Then RuleVar(125) = 10
        RuleGroup(125) = 9
        ' An entrench loss of 100% wipes all entrenchment on a retreat by default. A pinned result
        ' keeps half (rule 127).
        RuleString(126) = "Score Retreat Entrench loss %" : If namesonly = False Then RuleVar(126) = 100
        RuleGroup(126) = 9
        RuleString(127) = "Score Pinned Entrench loss %" : If namesonly = False Then RuleVar(127) = 50
        RuleGroup(127) = 9
        RuleString(996) = "Revised Panic Rules (always possible) (0=no, 1=yes) " : If namesonly = False Then RuleVar(996) = 0
        ' Rule 996 is filed under group 19 although it sits among the combat rules.
        RuleGroup(996) = 19

        ' Air attacks that are not bombing missions do a quarter of their anti-structure damage by
        ' default.
        RuleString(128) = "If Air and not a bombing mission anti-struc pts damage done modifier" : If namesonly = False Then RuleVar(128) = 0.25
        RuleGroup(128) = 9
        ' A panicking individual loses 50% morale. This is a whole percentage like rules 122 to
        ' 127.
        RuleString(129) = "Morale % penalty if individual panics" : If namesonly = False Then RuleVar(129) = 50
        RuleGroup(129) = 9
        ' Stored as a fraction, unlike the whole percentages of rules 122 to 127.
        RuleString(130) = "Max Supply Consume modifier" : If namesonly = False Then RuleVar(130) = 0.75
        RuleGroup(130) = 9
        ' Concentric bonuses are stored as fractions of the percentage in each name: 10% is 0.1,
        ' 150% is 1.5, 250% is 2.5. Rules 122 to 127 and 129 use whole percentages instead, so the
        ' two sets are on different scales.
        RuleString(132) = "Concentric Attack Default 10% bonus" : If namesonly = False Then RuleVar(132) = 0.1
        RuleGroup(132) = 9
        RuleString(133) = "Concentric Attack Default 25% bonus" : If namesonly = False Then RuleVar(133) = 0.25
        RuleGroup(133) = 9
        RuleString(134) = "Concentric Attack Default 50% bonus" : If namesonly = False Then RuleVar(134) = 0.5
        RuleGroup(134) = 9
        RuleString(135) = "Concentric Attack Default 75% bonus" : If namesonly = False Then RuleVar(135) = 0.75
        RuleGroup(135) = 9
        RuleString(136) = "Concentric Attack Default 100% bonus" : If namesonly = False Then RuleVar(136) = 1
        RuleGroup(136) = 9
        RuleString(137) = "Concentric Attack Default 150% bonus" : If namesonly = False Then RuleVar(137) = 1.5
        RuleGroup(137) = 9
        RuleString(138) = "Concentric Attack Default 200% bonus" : If namesonly = False Then RuleVar(138) = 2
        RuleGroup(138) = 9
        RuleString(139) = "Concentric Attack Default 250% bonus" : If namesonly = False Then RuleVar(139) = 2.5
        RuleGroup(139) = 9
        ' Counter battery fire is off by default. Rule 480 in the special rules block revises it
        ' further.
        RuleString(142) = "Allow artillery to fireback if artillery attack. (counter battery fire) 0=no, 1=yes" : If namesonly = False Then RuleVar(142) = 0
        RuleGroup(142) = 9
        ' Rules 142, 925 and 807 are all off by default. Note that 807 is phrased in reverse: 1
        ' disables counterattacks.
        RuleString(925) = "Allow counter-attack when already beyond max-attacked. 0=no, 1=yes" : If namesonly = False Then RuleVar(925) = 0
        RuleGroup(925) = 9
        ' This is the only negative default among the four divisional bonus steps.
        RuleString(143) = "Divisional Bonus Step 1" : If namesonly = False Then RuleVar(143) = -1
        RuleGroup(143) = 9
        ' Steps 2 to 4 default to 0, so in full mode only step 1 holds a nonzero divisional bonus.
        RuleString(144) = "Divisional Bonus Step 2" : If namesonly = False Then RuleVar(144) = 0
        RuleGroup(144) = 9
        RuleString(145) = "Divisional Bonus Step 3" : If namesonly = False Then RuleVar(145) = 0
        RuleGroup(145) = 9
        RuleString(146) = "Divisional Bonus Step 4" : If namesonly = False Then RuleVar(146) = 0
        RuleGroup(146) = 9
        ' This is a fraction of normal range. By the name, a unit with range 10 intercepts out to
        ' 10 × 0.5 = 5.
        RuleString(147) = "Intercept range as 0.x of normal range" : If namesonly = False Then RuleVar(147) = 0.5
        RuleGroup(147) = 9
        ' The index comes from ItemGroup1. The same rule holds: a later write to the same slot
        ' wins.
        RuleString(ItemGroup1) = "Max division of attackval due to maxattacked" : If namesonly = False Then RuleVar(ItemGroup1) = 3
        RuleGroup(ItemGroup1) = 9
        ' The default of 25 is the readiness limit that rule 37's name refers to. Per this name, 0
        ' turns the surrender chance off.
        RuleString(301) = "If retreat with rdn <x chance for surrender (0=never)" : If namesonly = False Then RuleVar(301) = 25
        RuleGroup(301) = 9
        ' The name marks 1 as normal and values under 1 as a penalty. The stored default for rules
        ' 316 and 317 is 0.
        RuleString(316) = "Non Artillery Land Attacks 1st round modifier. <1 is a penalty. 1=normal" : If namesonly = False Then RuleVar(316) = 0
        RuleGroup(316) = 9
        RuleString(317) = "Non Artillery Land Attacks 2nd round modifier. <1 is a penalty. 1=normal" : If namesonly = False Then RuleVar(317) = 0
        RuleGroup(317) = 9
        ' Airstrikes on empty hexes are not carried out by default.
        RuleString(318) = "Do airstrike on empty hex? 1=yes 0=no" : If namesonly = False Then RuleVar(318) = 0
        RuleGroup(318) = 9
        ' As with rules 316 and 317, the name calls 1 "no changes" and lower values a reduction.
        ' The stored default is 0.
        RuleString(319) = "On startup lower Kill ratio to retreat hit. 1=no changes. 0.x = lower." : If namesonly = False Then RuleVar(319) = 0
        RuleGroup(319) = 9
        ' The cap is 10 times this value per the name, so a setting of 2 would add at most 20 AP.
        ' With the default of 0 nothing is added.
        RuleString(325) = "Extra AP cost to move into hex (ap combat penalty) per combat round (fought with 100 stack points). Max 10 times this value." : If namesonly = False Then RuleVar(325) = 0
        RuleGroup(325) = 9
        ' With the default 0, airstrikes are not forced to spend all their AP the way bombing
        ' attacks are.
        RuleString(341) = "Airstrike always fights up all its action points like bombing attack (0=no 1=yes) " : If namesonly = False Then RuleVar(341) = 0
        RuleGroup(341) = 9
        ' The sense is reversed: 1 removes counterattacks and 0 keeps them.
        RuleString(807) = "No counterattacks. 1=disable counter attacks. 0=keep counterattacks " : If namesonly = False Then RuleVar(807) = 0
        RuleGroup(807) = 9

        ' Air-to-ground and artillery attacks default to a 100 frontage point limit, twice the
        ' land limit of rule 31. For these two rules, 0 means not active rather than no attacks.
        RuleString(833) = "AttackMax in FrontagePts for Air to Ground battle in hex. 0=not active" : If namesonly = False Then RuleVar(833) = 100
        RuleGroup(833) = 9
        RuleString(834) = "AttackMax in FrontagePts for Artillery attack on hex. 0=not active" : If namesonly = False Then RuleVar(834) = 100
        RuleGroup(834) = 9

        ' A percentage reduction applies at the start of an airfield surprise. Rule 836 sets how
        ' much of it fades each round; both default to 0.
        RuleString(835) = "Airfield suprise start reduce attackpower % in combat. 0=none/rule not active" : If namesonly = False Then RuleVar(835) = 0
        RuleGroup(835) = 9
        RuleString(836) = "Airfield suprise reducement diminishment every round." : If namesonly = False Then RuleVar(836) = 0
        RuleGroup(836) = 9

        ' Rules 837 and 838 give a fail chance at the edge of the radius and at distance 0. A
        ' scenario that sets 40 and 10 would describe a fail chance rising from 10% at the centre
        ' to 40% at the edge.
        RuleString(837) = "Intercept Chance Rule. Percentage chance of fail to intercept at edge of radius. 0=dont use rule" : If namesonly = False Then RuleVar(837) = 0
        RuleGroup(837) = 9
        RuleString(838) = "Intercept Chance Rule. Percentage chance of fail to intercept at theoretical 0 distance. 0=dont use rule" : If namesonly = False Then RuleVar(838) = 0
        RuleGroup(838) = 9
        ' Rule 841 is a reporting switch with no effect on results by its name. It defaults to
        ' off.
        RuleString(841) = "Put combat kills/loss statistics in the round they happened (as opposed to round they get reported in). 1=yes." : If namesonly = False Then RuleVar(841) = 0
        RuleGroup(841) = 9
        ' This setting removes part of the XP bonus: 50 takes away half and 100 takes away all of
        ' it. Rule 877 does the same for attack points.
        RuleString(876) = "Dont Use only % of xp bonus on hp. 0=normal/default.. 50=50%.. max 100%=no xp bonus on hitpoints." : If namesonly = False Then RuleVar(876) = 0
        RuleGroup(876) = 9
        RuleString(877) = "Dont Use only % of xp bonus on att points. 0=normal/default.. 50=50%.. max 100%=no xp bonus on attack points." : If namesonly = False Then RuleVar(877) = 0
        RuleGroup(877) = 9
        ' 0 turns the modifier off; other values scale the effect, with 0.5 halving it and 2
        ' doubling it.
        RuleString(895) = "Artillery capable equipment gets retreat kill modifier in NON-artillery attack. 0=no modifier used!. >0 is modifier use: 0.5 = half, 2=double" : If namesonly = False Then RuleVar(895) = 0
        RuleGroup(895) = 9
        ' Rule 898 is the last group 9 entry in this section. Rules 467, 468, 955 and 956 also
        ' land in group 9 further down.
        RuleString(898) = "When location is taking from any side by another side structural points are set to 0. 0=no, 1=yes" : If namesonly = False Then RuleVar(898) = 0
        RuleGroup(898) = 9

        'group15:  Advanced combat system
        RuleString(326) = "Navy movement can get ambushed. 0=no 25 ap losee. 1=yes battle." : If namesonly = False Then RuleVar(326) = 0
        RuleGroup(326) = 15
        ' Rules 326, 328 and 342 are the only entries given group 15.
        RuleString(328) = "Allies share recon. 0=no 1=yes." : If namesonly = False Then RuleVar(328) = 0
        RuleGroup(328) = 15
        ' Allies do not fight for one ally against another by default.
        RuleString(342) = "Allies support ally vs other ally. 0=no 1=yes." : If namesonly = False Then RuleVar(342) = 0
        RuleGroup(342) = 15

        ' From here the entries go to group 16 with no heading of their own, except rules 949, 344
        ' and 354 (group 12), 338 (group 0), 348 (group 7) and 346 and 347 (group 0).
        RuleString(337) = "Use Auto Reinforce (0=no, 1=yes)" : If namesonly = False Then RuleVar(337) = 0
        RuleGroup(337) = 16
        ' Disbanding by replacement percentage stays allowed by default.
        RuleString(977) = "Forbid disbanding units by replacement% setting (0=no, 1=yes)" : If namesonly = False Then RuleVar(977) = 0
        RuleGroup(977) = 16
        ' The three slots in rules 910 to 912 each name a movement type to keep; 0 leaves a slot
        ' unused. Setting 910 = 2 and 911 = 8 would keep two types and leave 912 empty.
        RuleString(910) = "Auto Reinforce Mobility MoveType To Keep #1 (0=none)" : If namesonly = False Then RuleVar(910) = 0
        RuleGroup(910) = 16
        RuleString(911) = "Auto Reinforce Mobility MoveType To Keep #2 (0=none)" : If namesonly = False Then RuleVar(911) = 0
        RuleGroup(911) = 16
        RuleString(912) = "Auto Reinforce Mobility MoveType To Keep #3 (0=none)" : If namesonly = False Then RuleVar(912) = 0
        RuleGroup(912) = 16

        ' The default 0 bases integrity on start power, not on the historical ideal.
        RuleString(884) = "Unit Integrity based on: 0=start power, 1=hist.unit ideal" : If namesonly = False Then RuleVar(884) = 0
        RuleGroup(884) = 16
        ' Rule 949 is filed in group 12 although it sits among the group 16 reinforcement rules.
        RuleString(949) = "HexLibVar-based oil use (0=dont, >0 is the X in the hexlibvar name 'oilX' thats used for looking up regimeslot#)" : If namesonly = False Then RuleVar(949) = 0
        RuleGroup(949) = 12
        ' Rule 885 gets an empty name but group 16, so it is still placed in that category.
        RuleString(885) = "" : If namesonly = False Then RuleVar(885) = 0
        RuleGroup(885) = 16

        ' Rule 338 is marked OBSOLETE with group 0, in the middle of the group 16 entries.
        RuleString(338) = "OBSOLETE" : If namesonly = False Then RuleVar(338) = 0
        RuleGroup(338) = 0

        ' With the default range of 0 AP and rule 337 off, automatic reinforcement does nothing in
        ' full mode until a scenario sets these.
        RuleString(339) = "Auto Reinforce Max AP range" : If namesonly = False Then RuleVar(339) = 0
        RuleGroup(339) = 16
        ' -1 means free, 0 to 2 pick a single cap type, and 3 allows all of them.
        RuleString(340) = "Auto Reinforce Use CapTypes (-1=free, 0-2=only that cap type, 3=all)" : If namesonly = False Then RuleVar(340) = 0
        RuleGroup(340) = 16

        ' Rules 343 and 344 are 1=yes switches that default to 0. Rule 344 goes to group 12 while
        ' 343 stays in 16.
        RuleString(343) = "Use Officerpool (1=yes)" : If namesonly = False Then RuleVar(343) = 0
        RuleGroup(343) = 16
        RuleString(344) = "Use Historical Units (1=yes)" : If namesonly = False Then RuleVar(344) = 0
        RuleGroup(344) = 12
        ' Rules 346 and 347 are placeholders in group 0 with slightly different names, "NOT USED"
        ' and "-NOT USED-".
        RuleString(346) = "NOT USED" : If namesonly = False Then RuleVar(346) = 0
        RuleGroup(346) = 0
        RuleString(347) = "-NOT USED-" : If namesonly = False Then RuleVar(347) = 0
        RuleGroup(347) = 0
        ' Rule 348 joins group 7 with the HQ rules, although it is set among the reinforcement
        ' entries.
        RuleString(348) = "Enforce strict OOB rules for historical HQs (1=yes)" : If namesonly = False Then RuleVar(348) = 0
        RuleGroup(348) = 7
        ' Rule 354 is a 0/1 switch placed in group 12.
        RuleString(354) = "Use unit integrity rules. 0=no. 1=yes" : If namesonly = False Then RuleVar(354) = 0
        RuleGroup(354) = 12
        ' Keeping cards on an officer change is off by default, so by the name cards are not kept.
        RuleString(355) = "Keep cards if change officer through officerpool. 0=no. 1=yes" : If namesonly = False Then RuleVar(355) = 0
        RuleGroup(355) = 16

        'GUI options
        RuleString(329) = "Dont show map looping even if it is looped 1=dont show. 0=show" : If namesonly = False Then RuleVar(329) = 0
        RuleGroup(329) = 14
        ' The map border is hidden by default, since 0 here means "dont show".
        RuleString(330) = "Show map border. 0=dont show. 1=show" : If namesonly = False Then RuleVar(330) = 0
        RuleGroup(330) = 14
        RuleString(334) = "Dont show readyness + supplystatus on counter. 0=do show. 1=hide" : If namesonly = False Then RuleVar(334) = 0
        RuleGroup(334) = 14
        RuleString(352) = "Dont show labels in zoomed in mode. 0=do show. 1=hide" : If namesonly = False Then RuleVar(352) = 0
        RuleGroup(352) = 14
        ' The sense is reversed: 0 allows setting the shroud and 1 disables it.
        RuleString(353) = "Allow setting of Shrowd. 0=yes allow. 1=disable" : If namesonly = False Then RuleVar(353) = 0
        RuleGroup(353) = 14
        ' Rules 908, 879 and 860 are group 14 display options, each defaulting to 0.
        RuleString(908) = "Draw river last. 0=no , 1=yes " : If namesonly = False Then RuleVar(908) = 0
        RuleGroup(908) = 14
        RuleString(879) = "Officer description mode. 0=text, 1=hisvar stats." : If namesonly = False Then RuleVar(879) = 0
        RuleGroup(879) = 14
        RuleString(860) = "Show locations power point bar and HQ on map with color code. 1=yes, 0=no." : If namesonly = False Then RuleVar(860) = 0
        RuleGroup(860) = 14

        'group17: AI presets
        RuleString(265) = "NEW AI/DC2 AI: If falls below or equal this ammount of VP. It means (DEAD) end of game. 0=not used." : If namesonly = False Then RuleVar(265) = 0
        ' Rule 265 gets group 18 and second group 19, so it belongs to both the NEW AI and the DC2
        ' AI sets its name refers to.
        RuleGroup(265) = 18 : RuleGroup2(265) = 19
        ' Rules 265 and 266 bound the VP range from both sides. A scenario setting 10 and 100
        ' would end the game for a side at or below 10 VP and give victory at or above 100. Both
        ' default to 0 and are unused.
        RuleString(266) = "NEW AI/DC2 AI: If get above or equal this ammount of VP. It means VICTORY. 0=not used." : If namesonly = False Then RuleVar(266) = 0
        RuleGroup(266) = 18
        ' By the name the valid slots are 1 to 9, and 0 leaves area groups unused.
        RuleString(267) = "NEW AI: Areagroups are defined in slot# (1-9). 0=not used." : If namesonly = False Then RuleVar(267) = 0
        RuleGroup(267) = 18
        ' Rule 268 has only the prefix "NEW AI: " as its name and is put in group 0.
        RuleString(268) = "NEW AI: " : If namesonly = False Then RuleVar(268) = 0
        RuleGroup(268) = 0
        ' The sense is reversed: 0 means divisions are expected, 1 means they are not.
        RuleString(356) = "NEW AI. expect divisions / multi-united historical units. 0=do expect. 1=do not expect" : If namesonly = False Then RuleVar(356) = 0
        RuleGroup(356) = 18
        RuleString(357) = "NEW AI. VP without locations are areacenters too. 0=no they are not 1=yes they are" : If namesonly = False Then RuleVar(357) = 0
        RuleGroup(357) = 18
        ' Lower values make the AI more aggressive by the name: 20 is very aggressive, 80
        ' cautious. The default 0 leaves the built-in value.
        RuleString(358) = "NEW AI. Attack from X points. 0=default. >0 overrule=> 20=aggressive very much. 80=cautious. " : If namesonly = False Then RuleVar(358) = 0
        RuleGroup(358) = 18
        ' In rules 359 to 383, 0 keeps the default and other values are percentages. A setting of
        ' 50 halves the effect and 200 doubles it, so 100 is the same as the default.
        RuleString(359) = "NEW AI. Hex occupation modifier for ATTacker. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(359) = 0
        RuleGroup(359) = 18
        RuleString(360) = "NEW AI. Hex occupation modifier for DEFender. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(360) = 0
        RuleGroup(360) = 18
        RuleString(361) = "NEW AI. Air Penalty distance. 0=default. >0 is number of hexes equal below gives penalty. " : If namesonly = False Then RuleVar(361) = 0
        RuleGroup(361) = 18
        RuleString(362) = "NEW AI. Normal HQ Penalty distance. 0=default. >0 is number of hexes equal below gives penalty. " : If namesonly = False Then RuleVar(362) = 0
        RuleGroup(362) = 18
        RuleString(363) = "NEW AI. Penalties given to Air/HQ. 0=default. >0 is number of points. " : If namesonly = False Then RuleVar(363) = 0
        RuleGroup(363) = 18
        RuleString(364) = "NEW AI. Penalties given to Air/HQ in Port hex. 0=default. >0 is number of points. " : If namesonly = False Then RuleVar(364) = 0
        RuleGroup(364) = 18
        RuleString(365) = "NEW AI. Is HQ on supplyline/advancematrixline penalty mod. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(365) = 0
        RuleGroup(365) = 18
        RuleString(366) = "NEW AI. Is average HQ power below 100% penalties. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(366) = 0
        RuleGroup(366) = 18
        RuleString(367) = "NEW AI. Score modifier for Attacks for Attacker. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(367) = 0
        RuleGroup(367) = 18
        RuleString(368) = "NEW AI. Score modifier for Attacks for Defender. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(368) = 0
        RuleGroup(368) = 18
        RuleString(369) = "NEW AI. Moving in modifier for Attacker. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(369) = 0
        RuleGroup(369) = 18
        RuleString(370) = "NEW AI. Moving in modifier for Defender. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(370) = 0
        RuleGroup(370) = 18
        RuleString(371) = "NEW AI. Counterattack modifier for attacker. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(371) = 0
        RuleGroup(371) = 18
        RuleString(372) = "NEW AI. Counterattack modifier for Defender. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(372) = 0
        RuleGroup(372) = 18
        RuleString(373) = "NEW AI. Countermove modifier for attacker. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(373) = 0
        RuleGroup(373) = 18
        RuleString(374) = "NEW AI. Countermove modifier for Defender. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(374) = 0
        RuleGroup(374) = 18
        RuleString(375) = "NEW AI. Get ourselves encircled for attacker. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(375) = 0
        RuleGroup(375) = 18
        RuleString(376) = "NEW AI. Get ourselves encircled for Defender. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(376) = 0
        RuleGroup(376) = 18
        RuleString(377) = "NEW AI. Entrenchment points modifier for Attacker. 0=default (def=low). 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(377) = 0
        RuleGroup(377) = 18
        RuleString(378) = "NEW AI. Entrenchments points modifier for Defender. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(378) = 0
        RuleGroup(378) = 18
        RuleString(379) = "NEW AI. Stacking penalty modifier. 0=default. 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(379) = 0
        RuleGroup(379) = 18
        RuleString(380) = "NEW AI. Enemy encircled modifier for Attacker. 0=default (def=25%). 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(380) = 0
        RuleGroup(380) = 18
        RuleString(381) = "NEW AI. Enemy encircled modifier for Defender. 0=default (def=25%). 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(381) = 0
        RuleGroup(381) = 18
        RuleString(382) = "NEW AI. AdvanceMatrix for units for Attacker. 0=default (def=30%). 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(382) = 0
        RuleGroup(382) = 18
        RuleString(383) = "NEW AI. AdvanceMatrix for hexes for Attacker. 0=default (def=15%). 100%. 50%=half. 200%=double. " : If namesonly = False Then RuleVar(383) = 0
        RuleGroup(383) = 18
        ' The default 0 uses the built-in threshold of 80 power points, by the name.
        RuleString(384) = "NEW AI. Combat Target Size modifier Above X powpts. 0=default(def=80) >0 is X powpts" : If namesonly = False Then RuleVar(384) = 0
        RuleGroup(384) = 18
        RuleString(385) = "NEW AI. Allow areas without road to be connected. 0=no. 1=yes" : If namesonly = False Then RuleVar(385) = 0
        RuleGroup(385) = 18
        RuleString(386) = "NEW AI. Give defender full attacks in Strategy Simulation. 0=no. 1=yes" : If namesonly = False Then RuleVar(386) = 0
        RuleGroup(386) = 18
        ' Rules 387 to 393, 803 to 806 and 810 are marked OBSOLETE in group -1.
        RuleString(387) = "OBSOLETE" : If namesonly = False Then RuleVar(387) = 0
        ' These OBSOLETE entries use group -1, not the 0 used by the obsolete block at the top.
        RuleGroup(387) = -1
        RuleString(388) = "OBSOLETE" : If namesonly = False Then RuleVar(388) = 0
        RuleGroup(388) = -1
        RuleString(389) = "OBSOLETE" : If namesonly = False Then RuleVar(389) = 0
        RuleGroup(389) = -1
        RuleString(390) = "OBSOLETE" : If namesonly = False Then RuleVar(390) = 0
        RuleGroup(390) = -1
        RuleString(391) = "OBSOLETE" : If namesonly = False Then RuleVar(391) = 0
        RuleGroup(391) = -1
        RuleString(392) = "OBSOLETE" : If namesonly = False Then RuleVar(392) = 0
        RuleGroup(392) = -1
        RuleString(393) = "OBSOLETE" : If namesonly = False Then RuleVar(393) = 0
        RuleGroup(393) = -1
        ' Rules 394 and 395 read above 1 as fewer casualties and below 1 as more. The default 0
        ' leaves them unused.
        RuleString(394) = "NEW AI. Modifier for strategy calcs for attack casualty rate. >1 less <1 more. 0=dont use" : If namesonly = False Then RuleVar(394) = 0
        RuleGroup(394) = 18
        RuleString(395) = "NEW AI. Modifier for strategy calcs for counterattack casualty rate. >1 less <1 more. 0=dont use" : If namesonly = False Then RuleVar(395) = 0
        RuleGroup(395) = 18

        ' ItemGroup2 is written again inside the AllowHeightMap block. This OBSOLETE entry
        ' survives only when that flag is False.
        RuleString(ItemGroup2) = "OBSOLETE" : If namesonly = False Then RuleVar(ItemGroup2) = 0
        RuleGroup(ItemGroup2) = 0
        ' Rules 800 and 802 are 0/1 switches for the AI. Both default to 0.
        RuleString(800) = "NEW AI. Allow joining of non kampfgruppes. 0=dont. 1=do." : If namesonly = False Then RuleVar(800) = 0
        RuleGroup(800) = 18

        RuleString(802) = "NEW AI. Unlimited Strategic Transfer for AI. 0=dont. 1=do." : If namesonly = False Then RuleVar(802) = 0
        RuleGroup(802) = 18

        RuleString(803) = "OBSOLETE" : If namesonly = False Then RuleVar(803) = 0
        RuleGroup(803) = -1
        RuleString(804) = "OBSOLETE" : If namesonly = False Then RuleVar(804) = 0
        RuleGroup(804) = -1
        RuleString(805) = "OBSOLETE" : If namesonly = False Then RuleVar(805) = 0
        RuleGroup(805) = -1
        RuleString(806) = "OBSOLETE" : If namesonly = False Then RuleVar(806) = 0
        RuleGroup(806) = -1

        ' The sense is reversed: 1 forbids bridge blowing and 0 allows it.
        RuleString(809) = "NEW AI. Forbid AI to blow bridges. 1=forbid. 0=allow." : If namesonly = False Then RuleVar(809) = 0
        RuleGroup(809) = 18

        RuleString(810) = "OBSOLETE" : If namesonly = False Then RuleVar(810) = 0
        RuleGroup(810) = -1
        ' The speed factor is one more than the value: 1 doubles, 2 triples, so 3 would quadruple.
        RuleString(811) = "NEW AI. Friendly Strategic Corps Movement speed-up. 0=none.. 1=double... 2=triple" : If namesonly = False Then RuleVar(811) = 0
        RuleGroup(811) = 18
        ' Rule 812 is a logging option. By the name, 1 makes area screenshots.
        RuleString(812) = "NEW AI. LOG OPTION. Make screenshot of areas. 0=no. 1=yes" : If namesonly = False Then RuleVar(812) = 0
        RuleGroup(812) = 18
        ' Each value limits when the conservative setting applies: 0 means always, 1 means
        ' strategic only, 2 means tactical only.
        RuleString(813) = "NEW AI. AI CONSERVATIVE. 0=use always. 1=strategic only. 2=tactical only" : If namesonly = False Then RuleVar(813) = 0
        RuleGroup(813) = 18
        RuleString(826) = "NEW AI. STRATEGIC CALCS. Prohibit enemy from moving fast. 0=no, 1=yes" : If namesonly = False Then RuleVar(826) = 0
        RuleGroup(826) = 18
        ' Three values here: 0 off, 1 on, and 2 limits alarm groups to the attacker.
        RuleString(827) = "NEW AI. STRATEGIC CALCS. Prohibit making alarm groups + offensive detachments. 0=no, 1=yes, 2=attacker only alarm" : If namesonly = False Then RuleVar(827) = 0
        RuleGroup(827) = 18
        ' Values above 1 divide enemy transfer; by the name, 4 leaves a quarter.
        RuleString(828) = "NEW AI. STRATEGIC CALCS. Prohibit enemy transfer+relocate. 0=no, >1 is divided by that number. the more the less transfer" : If namesonly = False Then RuleVar(828) = 0
        RuleGroup(828) = 18
        ' As with rule 828, values above 1 divide: a setting of 2 halves the counter attack
        ' damage.
        RuleString(829) = "NEW AI. STRATEGIC CALCS. STRATEGIC. Counter attack damage modifier. 0 is no. >1 is divided by that number " : If namesonly = False Then RuleVar(829) = 0
        RuleGroup(829) = 18
        RuleString(830) = "NEW AI. STRATEGIC CALCS. Allow aggressive relocate of enemy. (is std if enemy is attacker/meeting) 0=no 1=yes   " : If namesonly = False Then RuleVar(830) = 0
        RuleGroup(830) = 18
        ' The name reads 4 hexes per round. Adding a value of 8 virtual hexes would slow a
        ' counterattack by about two rounds.
        RuleString(831) = "NEW AI. STRATEGIC CALCS. Extra (virtual) Hex Distance between areas to make counterattack slower. (4hex p.r)  " : If namesonly = False Then RuleVar(831) = 0
        RuleGroup(831) = 18
        RuleString(832) = "NEW AI. STRATEGIC CALCS IMPLEMENTATION. Add 1 round Inertia to changing attack plans. 0=no, 1=yes.  " : If namesonly = False Then RuleVar(832) = 0
        RuleGroup(832) = 18

        ' A value above 0 both switches the rule on and sets the strength multiplier the AI
        ' weighs.
        RuleString(842) = "NEW AI. Allow changing of SO Air intercept stance by AI. 0=no. >0 is the multiplication of own strenght in cosidering.  " : If namesonly = False Then RuleVar(842) = 0
        RuleGroup(842) = 18
        ' The last round given here lets the AI predict a losing attack. 0 leaves it unused.
        RuleString(844) = "NEW AI: Games last round. Used for predicting losing scn for attacker. 0=not used." : If namesonly = False Then RuleVar(844) = 0
        RuleGroup(844) = 18
        ' Rules 888 and 889 are group 18 entries. Rule 889's name limits it to short scenarios.
        RuleString(888) = "NEW AI: All Corps(5) HQs act as if they are fixed" : If namesonly = False Then RuleVar(888) = 0
        RuleGroup(888) = 18
        RuleString(889) = "NEW AI: Work with Sub-Corps groups. 0=no, 1=yes [not fully developed, only use in few round scenarios]" : If namesonly = False Then RuleVar(889) = 0
        RuleGroup(889) = 18
        RuleString(890) = "NEW AI/DC2 AI: Enemy uses different supply movetype. 0=no, >0 = movetype used by enemy." : If namesonly = False Then RuleVar(890) = 0
        ' Rule 890 is the third and last slot given a RuleGroup2 value, again 19.
        RuleGroup(890) = 18 : RuleGroup2(890) = 19
        ' Both 0 and -1 leave the dynamic OOB off. Only -1 still uses regime cards, and 1 turns
        ' both on.
        RuleString(913) = "DC2 AI: AI uses dynamic OOB+regime cards. 0=no, 1=yes, -1=no, but uses regime cards" : If namesonly = False Then RuleVar(913) = 0
        RuleGroup(913) = 19
        RuleString(914) = "DC2 AI: AI gets free units, hq switches, officer assignments. 0=no, 1=yes" : If namesonly = False Then RuleVar(914) = 0
        RuleGroup(914) = 19
        ' Rules 915 and 916 each name a hisvar type; 0 leaves them unused.
        RuleString(915) = "DC2 AI: General hisvar type best for officers in ANY command (0=dont use)" : If namesonly = False Then RuleVar(915) = 0
        RuleGroup(915) = 19
        RuleString(916) = "DC2 AI: Officer hisvar type best for officers in NOT lowest HQ command (0=dont use)" : If namesonly = False Then RuleVar(916) = 0
        RuleGroup(916) = 19
        ' Both rules are off by default. Setting 1 disables a retreat stance.
        RuleString(917) = "DC2 AI: Disable FULL RETREAT stance to avoid encirclement. 1=disable." : If namesonly = False Then RuleVar(917) = 0
        RuleGroup(917) = 19
        RuleString(918) = "DC2 AI: Disable normal RETREAT stance to keep line always. 1=disable" : If namesonly = False Then RuleVar(918) = 0
        RuleGroup(918) = 19
        RuleString(919) = "DC2 AI: Garrison I only hex with X vp or more. 0=dont do" : If namesonly = False Then RuleVar(919) = 0
        RuleGroup(919) = 19
        RuleString(920) = "DC2 AI: Garrison I only hex within X distance of enemy. 0=dont do" : If namesonly = False Then RuleVar(920) = 0
        RuleGroup(920) = 19
        RuleString(921) = "DC2 AI: Always garrison port hexes irrespective of VP. 0=dont do, 1=yes do" : If namesonly = False Then RuleVar(921) = 0
        RuleGroup(921) = 19
        RuleString(922) = "DC2 AI: Garrison hex with X vp or more always (irrespective enemy dist). 0=dont do" : If namesonly = False Then RuleVar(922) = 0
        RuleGroup(922) = 19
        RuleString(923) = "DC2 AI: Garrison II only hex with X vp or more. 0=dont do" : If namesonly = False Then RuleVar(923) = 0
        RuleGroup(923) = 19
        RuleString(924) = "DC2 AI: Garrison II only hex within X distance of enemy. 0=dont do" : If namesonly = False Then RuleVar(924) = 0
        RuleGroup(924) = 19
        ' The share is 100% divided by the value: 1 is 100%, 3 is 33.3%, and 4 would be 25%.
        RuleString(928) = "DC2 AI: Top Operations (Panzer Focus). 0=dont do. 1=100% are, 2=50% are, 3=33.3% are.." : If namesonly = False Then RuleVar(928) = 0
        RuleGroup(928) = 19
        ' Rules 929 and 930 hold expected reinforcements in power points for each side. Both
        ' default to 0.
        RuleString(929) = "DC2 AI: Power Points in reinforcements expected for FRIENDLY." : If namesonly = False Then RuleVar(929) = 0
        RuleGroup(929) = 19
        RuleString(930) = "DC2 AI: Power Points in reinforcements expected for ENEMY." : If namesonly = False Then RuleVar(930) = 0
        RuleGroup(930) = 19
        ' The default 0 uses the built-in depth, which the name gives as 4.
        RuleString(931) = "DC2 AI: Max iterations into the future for strategic (0=default, 4=normal)." : If namesonly = False Then RuleVar(931) = 0
        RuleGroup(931) = 19
        ' 0 picks the built-in values, 3 for depth and 12 for length by the names.
        RuleString(932) = "DC2 AI: Max frontline depth  (0=default value 3)." : If namesonly = False Then RuleVar(932) = 0
        RuleGroup(932) = 19
        RuleString(933) = "DC2 AI: Max frontline length  (0=default value 12)." : If namesonly = False Then RuleVar(933) = 0
        RuleGroup(933) = 19
        RuleString(934) = "DC2 AI: Also allow creation of new HQ if not officers in officerpool. 0=no, 1=yes" : If namesonly = False Then RuleVar(934) = 0
        RuleGroup(934) = 19
        ' For rules 935 and 936, 0 means unlimited, not zero.
        RuleString(935) = "DC2 AI: Maximum units per corps (for new corps HQ calculations). 0=unlimited. " : If namesonly = False Then RuleVar(935) = 0
        RuleGroup(935) = 19
        RuleString(936) = "DC2 AI: Maximum corps per army (for new army HQ calculations). 0=unlimited. " : If namesonly = False Then RuleVar(936) = 0
        RuleGroup(936) = 19
        RuleString(937) = "DC2 AI: Howmany subparts must a 'armour' unit have to be considered a TOPunit. " : If namesonly = False Then RuleVar(937) = 0
        RuleGroup(937) = 19
        ' This rule hands units to the other regime, but not air transport or sea units.
        RuleString(938) = "DC2 AI: UberRegime gives all units except airTransport+Sea to unterRegime. 1=yes. " : If namesonly = False Then RuleVar(938) = 0
        RuleGroup(938) = 19
        ' By the name, an encircled group turns to fortress mode when its VP is at least X. 0
        ' never does.
        RuleString(939) = "DC2 AI: Fortress Mode for encircled troops if >= then X VP. 0=never do. " : If namesonly = False Then RuleVar(939) = 0
        RuleGroup(939) = 19
        ' Three values: 0 no, 1 yes, and 2 yes even on a retreat front.
        RuleString(940) = "DC2 AI: Always Protect VP in frontline fronts. 0=no, 1=yes, 2=yes even if retreat front (Delay action) " : If namesonly = False Then RuleVar(940) = 0
        RuleGroup(940) = 19

        ' By the name, a value of 20 caps the simulated enemy entrenchment at 20 points.
        RuleString(991) = "DC2 AI: AI Siege Artillery simulation. 0=not used. >0 is maximum entrenchment of enemy in that hex. example: 20 is max 20 entrenchment pts. " : If namesonly = False Then RuleVar(991) = 0
        RuleGroup(991) = 19
        ' Rules 991 to 995 are AI bonuses or exemptions, all off at 0.
        RuleString(992) = "DC2 AI: AI suplementary combat bonus. 0=not used. >0 = extra combat bonus. " : If namesonly = False Then RuleVar(992) = 0
        RuleGroup(992) = 19
        RuleString(993) = "DC2 AI: AI never gets it concentric bonus reduced due to using units from different HQs. Plus extra emphasis on concentric. 0=no, 1=yes " : If namesonly = False Then RuleVar(993) = 0
        RuleGroup(993) = 19
        RuleString(994) = "DC2 AI: More emphasis on preventing enemy concentric attacks. 0=no, 1=yes " : If namesonly = False Then RuleVar(994) = 0
        RuleGroup(994) = 19
        ' The value 2 applies the exemption at half strength; 1 applies it fully.
        RuleString(995) = "DC2 AI: AI never gets RdnLossPer100ap used. 0=no, 1=yes, 2=only half" : If namesonly = False Then RuleVar(995) = 0
        RuleGroup(995) = 19
        ' Debug output can create many files by the name. It stays off at 0.
        RuleString(941) = "DC2 AI: Turn on debug screenshots and logs. 0=no, 1=yes. (can create lot of files, delete often) " : If namesonly = False Then RuleVar(941) = 0
        RuleGroup(941) = 19
        ' Both 0 and 1 leave the minimum attack unchanged. Only values other than these two change
        ' it.
        RuleString(942) = "DC2 AI: Modify minimum attack. 0=no mod. 1=no mod. <1 is less offensive power needed. >1 more offensive power needed." : If namesonly = False Then RuleVar(942) = 0
        RuleGroup(942) = 19
        ' As with rule 942, both 0 and 1 mean no change to perceived strength.
        RuleString(943) = "DC2 AI: Modify own strength perception. 0=no mod. 1=no mod. <1 is less strong. >1 stronger." : If namesonly = False Then RuleVar(943) = 0
        RuleGroup(943) = 19

        ' Rules 745 and 746 use opposite comparisons: one blocks moves to a front whose strength
        ' is above x, the other moves from a front below x.
        RuleString(745) = "DC2 AI: Do not assign strict front HQ to OTHER front if that front has origAverageStr > x : (0=dont use)" : If namesonly = False Then RuleVar(745) = 0
        RuleGroup(745) = 19
        RuleString(746) = "DC2 AI: Do not assign strict front HQ from ORIGIN front if that front has origAverageStr < x : (0=dont use)" : If namesonly = False Then RuleVar(746) = 0
        RuleGroup(746) = 19
        ' Rule 747 scales the distance penalty. Rule 748 uses 1 to forbid wiping of assignments.
        RuleString(747) = "DC2 AI: Multiplier for distance negative effect for front HQ change to another front (0=dont use)" : If namesonly = False Then RuleVar(747) = 0
        RuleGroup(747) = 19
        RuleString(748) = "DC2 AI: Do not allow wiping of offensive zone assignments if other closer HQs are already assigned (0=dont use, 1=do not allow wipe)" : If namesonly = False Then RuleVar(748) = 0
        RuleGroup(748) = 19

        ' A value of 0 or below disables the superfront. Otherwise 6 is the HQ of the lowest HQ
        ' and 7 is the HQ above that.
        RuleString(958) = "DC2 AI: Superfront use by looking at hex of HQ level at type X <=0 = disabled.  type=6=hq of lowest hq,7=hq of hq of lowest hq , etc.. " : If namesonly = False Then RuleVar(958) = 0
        RuleGroup(958) = 19
        ' Here -1, not 0, is the value that skips the event. The areaslot chosen by rule 960 then
        ' reads 0 everywhere.
        RuleString(959) = "DC2 AI: if Superfront use. Uses event X to set superfront numbers to hexes. -1=do not call an event all values of 960 areaslot will be 0. " : If namesonly = False Then RuleVar(959) = 0
        RuleGroup(959) = 19
        ' The areaslot must lie in 0 to 9 by the name. The default 0 names slot 0.
        RuleString(960) = "DC2 AI: if Superfront use. Uses areaslot X to read superfront numbers from hexes. (0-9)" : If namesonly = False Then RuleVar(960) = 0
        RuleGroup(960) = 19

        RuleString(961) = "DC2 AI: Stricter HQ-Front assignments. Set to 1 to use. Usefull for scenarios where re-assigning HQs for units is not possible." : If namesonly = False Then RuleVar(961) = 0
        RuleGroup(961) = 19

        ' The value runs from -1 (more enemy movement) through 0 (default) to 2 (none).
        RuleString(962) = "DC2 AI: Long term prognosis enemy movement (ap) capacity. -1=increased, 0=default, 1=half, 2=none" : If namesonly = False Then RuleVar(962) = 0
        RuleGroup(962) = 19

        ' Rule 963 has three values: 0 off, 1 offensive, 2 defensive. Rules 964 and 965 supply the
        ' slot and the event.
        RuleString(963) = "DC2 AI: Use offensive or defensive zones? 0=no, 1=offensive zones, 2=defensive zones" : If namesonly = False Then RuleVar(963) = 0
        RuleGroup(963) = 19
        ' As with rule 960, this is an areaslot index in 0 to 9, and 0 names slot 0.
        RuleString(964) = "DC2 AI: Offensive/defensive/retreat_mod zones. Use areaslot X to read zone numbers. (0-9) " : If namesonly = False Then RuleVar(964) = 0
        RuleGroup(964) = 19
        ' Like rule 959, -1 skips the event and leaves the slot values at 0.
        RuleString(965) = "DC2 AI: Use event X to set offensive/defensive zone numbers to hexes. -1=do not call an event all values of 964 areaslot will be 0." : If namesonly = False Then RuleVar(965) = 0
        RuleGroup(965) = 19

        ' Rules 967 and 968 both enable at values above 0. The value then caps the subgroup size.
        RuleString(967) = "DC2 AI: Set >0 to enable Subgroups in Strict HQs (SSHQ). >=1 = max in subgroup.  " : If namesonly = False Then RuleVar(967) = 0
        RuleGroup(967) = 19
        RuleString(968) = "DC2 AI: Set >0 to enable different sized 2nd,3rd,etc.. groups in Strict HQs (SSHQ). >=1 = max in 2nd,3rd,etc.. subgroup. " : If namesonly = False Then RuleVar(968) = 0
        RuleGroup(968) = 19
        ' A value above 0 both enables the feature and sets its range.
        RuleString(969) = "DC2 AI: Use MLA >0 = yes. if >0 it specifies range of MLA average construction. " : If namesonly = False Then RuleVar(969) = 0
        RuleGroup(969) = 19
        RuleString(970) = "DC2 AI: Minimal HQ re-assignment for regular units. (works better with StrictHQs). 0=off/1=on " : If namesonly = False Then RuleVar(970) = 0
        RuleGroup(970) = 19
        ' Rule 979 gives a hex size at which a zone changes kind. 0 turns it off.
        RuleString(979) = "DC2 AI: At what hex size does a classic defensive zone becomes a broad defensive zone? 0=off/>0=hexes. " : If namesonly = False Then RuleVar(979) = 0
        RuleGroup(979) = 19

        ' -1 skips the event, and the areaslot of rule 964 then reads 100, not 0 as with rule 959.
        RuleString(980) = "DC2 AI: Use event X to set retreat modifier. -1=do not call an event all values of 964 areaslot will be 100. " : If namesonly = False Then RuleVar(980) = 0
        RuleGroup(980) = 19
        ' Rule 981 matches rule 980: -1 skips the event and leaves the slot at 100.
        RuleString(981) = "DC2 AI: Use event X to set strength modifier. -1=do not call an event all values of 964 areaslot will be 100. " : If namesonly = False Then RuleVar(981) = 0
        RuleGroup(981) = 19
        RuleString(985) = "DC2 AI: Strength modifier is also minimum combat advantage modifier. 0=no. 1=yes. " : If namesonly = False Then RuleVar(985) = 0
        RuleGroup(985) = 19
        RuleString(986) = "DC2 AI: Offensive zones go ALL-OUT for breakthrough and terrain gain. 0=no. 1=yes. 2=extremely so. " : If namesonly = False Then RuleVar(986) = 0
        RuleGroup(986) = 19
        ' The AI's own setting replaces rule 73's 2 hexes when above 0. Setting 3 would give the
        ' AI one more hex at full HQ power than players.
        RuleString(987) = "DC2 AI: AI uses different rulevar73 hexes of 100% hq power. 0=no >0 = the value used. " : If namesonly = False Then RuleVar(987) = 0
        RuleGroup(987) = 19
        ' Values of 1 or more both add a strength bonus in percentage points and mark the unit as
        ' a favoured attack choice.
        RuleString(982) = "DC2 AI: Favorise top-unit attacks. 0=don't. >=1 is extra strength in % point + >=1 means unit favorised as attack choice. " : If namesonly = False Then RuleVar(982) = 0
        RuleGroup(982) = 19

        ' Rules 891 to 893 share the same name text and sit in group 18 among the group 19
        ' entries.
        RuleString(891) = "NEW AI: Test method. 0=dont use. >0= ID of historical unit HQ who's group is only tactical test" : If namesonly = False Then RuleVar(891) = 0
        RuleGroup(891) = 18
        RuleString(892) = "NEW AI: Test method. 0=dont use. >0= ID of historical unit HQ who's group is only tactical test" : If namesonly = False Then RuleVar(892) = 0
        RuleGroup(892) = 18
        RuleString(893) = "NEW AI: Test method. 0=dont use. >0= ID of historical unit HQ who's group is only tactical test" : If namesonly = False Then RuleVar(893) = 0
        RuleGroup(893) = 18
        ' A value above 0 is a percentage of AP distance allowed beyond the top result.
        RuleString(989) = "NEW AI: Offensive Zone Distance Agnosticity. 0=dont use. >0 = % of AP distance more allowed of top result. When active uses enemyPower as deciding " : If namesonly = False Then RuleVar(989) = 0
        RuleGroup(989) = 18

        ' Three values: 0 no change, 1 distance less important, 2 much less.
        RuleString(997) = "DC2 AI: Use Different Distance Importance Weights for StrictHQ reshuffles. 0=no, 1=dist less important, 2=much less  " : If namesonly = False Then RuleVar(997) = 0
        RuleGroup(997) = 19
        ' Rule 465 is placed by group 19, not by its index, which lies far from the other
        ' 900-range AI rules.
        RuleString(465) = "DC2 AI: AI only change HQs if no HQ left... 0=no keep to default behaviour, 1=yes limit AI HQ changing " : If namesonly = False Then RuleVar(465) = 0
        RuleGroup(465) = 19

        ' Rules 600 to 604 are AI settings in group 19, all defaulting to 0.
        RuleString(600) = "DC2 AI: Maximum number of Battlegroups created by the AI per round." : If namesonly = False Then RuleVar(600) = 0
        RuleGroup(600) = 19
        RuleString(601) = "DC2 AI: Prevent small low-mobility units to be seen as garrisons 0/1" : If namesonly = False Then RuleVar(601) = 0
        RuleGroup(601) = 19
        RuleString(602) = "DC2 AI: Block Product6 overruling of garrison rules 0/1" : If namesonly = False Then RuleVar(602) = 0
        RuleGroup(602) = 19
        RuleString(603) = "DC2 AI: Assume city level X will be able to receive air supply (0=no assumption here)" : If namesonly = False Then RuleVar(603) = 0
        RuleGroup(603) = 19
        ' The listed values 1, 2, 4 and 8 rise with how often cards are played. By the name, 8
        ' plays them often.
        RuleString(604) = "DC2 AI: Play Cards that put Supply Bases on hexes (0=no, 1=yes rarely, 2=yes sometimes, 4=when needed,8=often) " : If namesonly = False Then RuleVar(604) = 0
        RuleGroup(604) = 19

        ' Rule 706 sets a round interval and rule 707 names a stringlist slot.
        RuleString(706) = "DC2 AI: U meta relocations every X rounds " : If namesonly = False Then RuleVar(706) = 0
        RuleGroup(706) = 19
        RuleString(707) = "DC2 AI: Use meta relocations stringlist slot" : If namesonly = False Then RuleVar(707) = 0
        RuleGroup(707) = 19

        ' Rule 709 is placed in group 19 with the AI rules above.
        RuleString(709) = "Sand AI: Use the Sand AI? 0/1 (strategic upgrade of DC2 AI)" : If namesonly = False Then RuleVar(709) = 0
        RuleGroup(709) = 19

        ' Rule 466 is set to group 19 with the other AI settings.
        RuleString(466) = "DC4 AI: Do not wait out enemy pockets... keep attacking.. 0=no/default, 1=yes hammer them out. " : If namesonly = False Then RuleVar(466) = 0
        RuleGroup(466) = 19


        'group 12 Debug/Dev Rues
        RuleString(502) = "Disable Action Cards (0=no 1=yes)" : If namesonly = False Then RuleVar(502) = 0
        RuleGroup(502) = 12
        RuleString(503) = "Disable Build Infra (0=no 1=yes)" : If namesonly = False Then RuleVar(503) = 0
        RuleGroup(503) = 12
        RuleString(505) = "Disable Blow Bridge(0=no 1=yes)" : If namesonly = False Then RuleVar(505) = 0
        RuleGroup(505) = 12
        RuleString(507) = "Disable Load & Unload (0=no 1=yes)" : If namesonly = False Then RuleVar(507) = 0
        RuleGroup(507) = 12
        ' Rule 508 is written as "Obsolete" in group 0, in the middle of the group 12 entries.
        RuleString(508) = "Obsolete" : If namesonly = False Then RuleVar(508) = 0
        RuleGroup(508) = 0
        RuleString(511) = "Disable Naval artillery and attacks" : If namesonly = False Then RuleVar(511) = 0
        RuleGroup(511) = 12
        RuleString(512) = "Disable add unit" : If namesonly = False Then RuleVar(512) = 0
        RuleGroup(512) = 12

        ' Rule 514 is marked OBSOLETE with group 0.
        RuleString(514) = "OBSOLETE" : If namesonly = False Then RuleVar(514) = 0
        RuleGroup(514) = 0
        RuleString(515) = "Disable paradrop & airlift button" : If namesonly = False Then RuleVar(515) = 0
        RuleGroup(515) = 12
        RuleString(516) = "Disable air supply" : If namesonly = False Then RuleVar(516) = 0
        RuleGroup(516) = 12
        RuleString(520) = "Disable strategic transfer" : If namesonly = False Then RuleVar(520) = 0
        RuleGroup(520) = 12

        ' This rule has three values: 0 allows HQ changes, 1 disables them, and 2 allows a change
        ' only when the unit has no HQ.
        RuleString(521) = "Disable change HQ (2=allow if no HQ at moment)" : If namesonly = False Then RuleVar(521) = 0
        RuleGroup(521) = 12
        RuleString(522) = "Disable Air Recon" : If namesonly = False Then RuleVar(522) = 0
        RuleGroup(522) = 12
        RuleString(523) = "Disable Supply Layer button" : If namesonly = False Then RuleVar(523) = 0
        RuleGroup(523) = 12
        ' Rules 525 to 534 enable features rather than disable them, so their default 0 leaves
        ' those features off.
        RuleString(525) = "Enable Neutral Sea Hex Sharing" : If namesonly = False Then RuleVar(525) = 0
        RuleGroup(525) = 12
        RuleString(526) = "New Unit through historical Units" : If namesonly = False Then RuleVar(526) = 0
        RuleGroup(526) = 12
        RuleString(527) = "New Subunits order enabled" : If namesonly = False Then RuleVar(527) = 0
        RuleGroup(527) = 12
        RuleString(528) = "Enable Giving of Unit to Ally" : If namesonly = False Then RuleVar(528) = 0
        RuleGroup(528) = 12
        RuleString(529) = "Enable Giving of Hex to Ally" : If namesonly = False Then RuleVar(529) = 0
        RuleGroup(529) = 12
        ' Rule 859 is set among the group 12 switches with 1 meaning disabled.
        RuleString(859) = "Disable battlestack remember use for land/air/art (1=disabled)" : If namesonly = False Then RuleVar(859) = 0
        RuleGroup(859) = 12
        RuleString(531) = "Enable Changing Model of Unit (1=yes)" : If namesonly = False Then RuleVar(531) = 0
        RuleGroup(531) = 12
        RuleString(533) = "Disable Group Orders (move/strategic) (1=yes) " : If namesonly = False Then RuleVar(533) = 0
        RuleGroup(533) = 12
        RuleString(534) = "Enable SF Model Design (1=yes) " : If namesonly = False Then RuleVar(534) = 0
        RuleGroup(534) = 12

        ' Unlike the other obsolete entries, which use group 0 or -1, rule 808 keeps group 12 and
        ' its name ends with a space.
        RuleString(808) = "OBSOLETE " : If namesonly = False Then RuleVar(808) = 0
        RuleGroup(808) = 12

        ' With the default 0, events from every group may run.
        RuleString(815) = "Only allow execution of events in eventgroup X (0=all events allowed) " : If namesonly = False Then RuleVar(815) = 0
        RuleGroup(815) = 12

        RuleString(816) = "Full Hide Enemy Option " : If namesonly = False Then RuleVar(816) = 0
        ' Rule 816 is filed under group 2, not the group 12 of its neighbours.
        RuleGroup(816) = 2

        ' Rule 817 is the last group 12 entry before the GUI rules.
        RuleString(817) = "Disable Getting Handcards" : If namesonly = False Then RuleVar(817) = 0
        RuleGroup(817) = 12

        'group 14 GUI rules
        RuleString(899) = "Minimum artillery % to include unit in 'ALL' button of artillery attack." : If namesonly = False Then RuleVar(899) = 0
        RuleGroup(899) = 14

        RuleString(845) = "Enable Sideways Graphics for Landscapetypes (1=yes)" : If namesonly = False Then RuleVar(845) = 0
        RuleGroup(845) = 14
        ' Rules 846 and 849 are offsets in pixels, and 0 draws without offset.
        RuleString(846) = "People Graphic offset in pixels (0=no offset)" : If namesonly = False Then RuleVar(846) = 0
        RuleGroup(846) = 14
        ' By the name, 0 keeps the old counter style and 1 switches to the new one.
        RuleString(847) = "New Counter mode (0=old AT, 1=yes)" : If namesonly = False Then RuleVar(847) = 0
        RuleGroup(847) = 14
        RuleString(849) = "Equipment offset for people after equipment draw (0=no offset)" : If namesonly = False Then RuleVar(849) = 0
        RuleGroup(849) = 14

        ' A value above 0 picks the hisvar type shown beside a unit.
        RuleString(909) = "Show his.var number on side of unit (0=no, >0 hisvar type to show)" : If namesonly = False Then RuleVar(909) = 0
        RuleGroup(909) = 14
        RuleString(976) = "GUI: DC3 - Custom DC3 GUI changes (1=yes,0=no) " : If namesonly = False Then RuleVar(976) = 0
        RuleGroup(976) = 14

        RuleString(540) = "GUI: Move Arrows (1=yes,0=no) " : If namesonly = False Then RuleVar(540) = 0
        RuleGroup(540) = 14

        ' Alternate tracks are found by filename, by the name.
        RuleString(990) = "GUI: Alternate music tracks (1=yes,0=no) (Alternate version uses '_alternate' in end of filename)" : If namesonly = False Then RuleVar(990) = 0
        RuleGroup(990) = 14

        ' A value of 1 or more both enables the tab and names the stringlist.
        RuleString(988) = "GUI: Help tab active? 0=no, >=1 is the ID of the stringlist used. " : If namesonly = False Then RuleVar(988) = 0
        RuleGroup(988) = 14

        RuleString(998) = "GUI: DC3 - Hex Textures (1=yes,0=no) " : If namesonly = False Then RuleVar(998) = 0
        RuleGroup(998) = 14
        RuleString(999) = "GUI: Big Counters Bigger Siluet (1=yes, 0=no) " : If namesonly = False Then RuleVar(999) = 0
        RuleGroup(999) = 14
        ' By the name, stringlist IDs above 1 enable recoloring and 0 disables it.
        RuleString(451) = "GUI: Recoloring allowed (>1 = stringlist ID, 0=no)" : If namesonly = False Then RuleVar(451) = 0
        RuleGroup(451) = 14
        RuleString(708) = "GUI: Show Victory State using DC4 Libraries like 'VR Basic Lib'" : If namesonly = False Then RuleVar(708) = 0
        RuleGroup(708) = 14
        ' Rules 716 and 717 carry identical name text, so only the index tells them apart.
        RuleString(716) = "GUI: DC5 Map Improvements Toggle (1=on,0=0ff)" : If namesonly = False Then RuleVar(716) = 0
        RuleGroup(716) = 14
        RuleString(717) = "GUI: DC5 Map Improvements Toggle (1=on,0=0ff)" : If namesonly = False Then RuleVar(717) = 0
        RuleGroup(717) = 14


        ' Rules 848 and 872 each pick a landscape to overrule the trooptype background, for air
        ' and navy. 0 leaves them off.
        RuleString(848) = "Use landscape from which LT for Air trooptype background overrule. (0=dont)" : If namesonly = False Then RuleVar(848) = 0
        RuleGroup(848) = 14
        RuleString(872) = "Use landscape from which LT for Navy trooptype background overrule. (0=dont)" : If namesonly = False Then RuleVar(872) = 0
        RuleGroup(872) = 14

        ' The three settings double each step: 0 is 32x24, 1 is 64x48, 2 is 128x96.
        RuleString(850) = "Do screenshot in zoom mode. 0=32x24, 1=64x48, 2=128x96" : If namesonly = False Then RuleVar(850) = 0
        RuleGroup(850) = 14

        ' Rules 866 and 867 are named obsolete but keep group 14.
        RuleString(866) = "obsolete" : If namesonly = False Then RuleVar(866) = 0
        RuleGroup(866) = 14
        RuleString(867) = "obsolete" : If namesonly = False Then RuleVar(867) = 0
        RuleGroup(867) = 14
        ' The default 0 enforces the limit, so the width + height under 400 check applies.
        RuleString(878) = "Do not enforce the width+height<400 mapsize screenshot limit protection. 0=do enforce. 1=do not enforce." : If namesonly = False Then RuleVar(878) = 0
        RuleGroup(878) = 14

        'group 13: statistics

        RuleString(650) = "Extra Statistic 1. (see string 700 for name) 0=no, >0 = regimevar #" : If namesonly = False Then RuleVar(650) = 0
        RuleGroup(650) = 13
        RuleString(651) = "Extra Statistic 2. (see string 701 for name) 0=no, >0 = regimevar #" : If namesonly = False Then RuleVar(651) = 0
        RuleGroup(651) = 13
        RuleString(652) = "Extra Statistic 3. (see string 702 for name) 0=no, >0 = regimevar #" : If namesonly = False Then RuleVar(652) = 0
        RuleGroup(652) = 13

        ' Rule 313 overrides fog-of-war for statistics only when set to 1.
        RuleString(313) = "Always show all statistics no matter of FOW or Shrowd setting. 0=off, 1=rule in effect." : If namesonly = False Then RuleVar(313) = 0
        RuleGroup(313) = 13

        ' The value counts category names to show, from 1 up to the name's maximum of 5.
        RuleString(905) = "GUI shows Category Card Category Names. 0=no, 1=1 cat, 2=2, etc.., max 5. (see tempstrings for names)" : If namesonly = False Then RuleVar(905) = 0
        RuleGroup(905) = 13
        RuleString(906) = "GUI: Block messages at turn startup. (0=no, 1=yes) " : If namesonly = False Then RuleVar(906) = 0
        RuleGroup(906) = 13

        ' Rule 946 is the only entry given group 20.
        RuleString(946) = "TroopType Intermediate Editor. Use event ID for writing SFTypes." : If namesonly = False Then RuleVar(946) = 0
        RuleGroup(946) = 20
        ' This switch applies to the logo pictures in groupnames 1000 to 1099.
        RuleString(947) = "Use Small Graphics for logo pictures in groupname 1000-1099. 0=no, 1=yes" : If namesonly = False Then RuleVar(947) = 0
        RuleGroup(947) = 13
        ' Rule 948 is a debug switch, yet it is put in group 13 with the statistics entries.
        RuleString(948) = "DEBUG: Switch on event debugging? 0=no, 1=yes " : If namesonly = False Then RuleVar(948) = 0
        RuleGroup(948) = 13
        RuleString(971) = "GUI: Use Cinematics Stringlist (0=no, >0 = ID of stringlist) " : If namesonly = False Then RuleVar(971) = 0
        RuleGroup(971) = 13


        ' This block and the next one test the same flag, and nothing between them changes it, so
        ' they act as one. When the flag is False, every rule inside keeps the blank name from the
        ' clearing loop. In full mode those rules also keep value 0 and group 0; in names-only
        ' mode they keep their old value and old group.
        If TGame.AllowHeightMap = True Then

            ' Rules 415 to 418 each turn on with a stringlist ID above 0.
            RuleString(415) = "Use LAND Height Map Feature? 0=no, >0 = stringlist ID  " : If namesonly = False Then RuleVar(415) = 0
            RuleGroup(415) = 21
            RuleString(416) = "Use SEA Height Map Feature? 0=no, >0 = stringlist ID  " : If namesonly = False Then RuleVar(416) = 0
            RuleGroup(416) = 21
            RuleString(417) = "Use Beach Coloring Feature? 0=no, >0 = stringlist ID " : If namesonly = False Then RuleVar(417) = 0
            RuleGroup(417) = 21
            RuleString(418) = "Use River Canyoning? 0=no, >0 = stringlist ID  " : If namesonly = False Then RuleVar(418) = 0
            RuleGroup(418) = 21

        End If

        'group 21 SPECIALRULES
        If TGame.AllowHeightMap = True Then

            ' Every entry in this block defaults to 0, so in full mode all special rules start
            ' off.
            RuleString(710) = "Use Break Contact Fire rules 0/1. " : If namesonly = False Then RuleVar(710) = 0
            RuleGroup(710) = 21
            RuleString(711) = "Use Defensive Line Mode 0/1. " : If namesonly = False Then RuleVar(711) = 0
            RuleGroup(711) = 21
            ' Rule 712 sets a manpower requirement, and rule 713 names the provisional movement
            ' type.
            RuleString(712) = "Use Improvised River Crossing Rules 0=no >0=manpower req. " : If namesonly = False Then RuleVar(712) = 0
            RuleGroup(712) = 21

            RuleString(713) = "Use Improvised River Crossing Rules MovmTypeProv=X. " : If namesonly = False Then RuleVar(713) = 0
            RuleGroup(713) = 21

            RuleString(714) = "Use Fire Brigade Mode 0/1. " : If namesonly = False Then RuleVar(714) = 0
            RuleGroup(714) = 21

            RuleString(721) = "Use Fieldwork rules 0/1. " : If namesonly = False Then RuleVar(721) = 0
            RuleGroup(721) = 21
            ' Rule 722 is a weight limit with default 0.
            RuleString(722) = "Max Weight for Type1 Bridge. " : If namesonly = False Then RuleVar(722) = 0
            RuleGroup(722) = 21
            RuleString(723) = "Use Rail Gauge rules 0/1. " : If namesonly = False Then RuleVar(723) = 0
            RuleGroup(723) = 21

            ' Rules 724 and 725 go together: a start value, where 0 means no, and a step size.
            RuleString(724) = "Road Traffic Impact Rules Start 0=no" : If namesonly = False Then RuleVar(724) = 0
            RuleGroup(724) = 21
            RuleString(725) = "Road Traffic Impact Rules Step Size" : If namesonly = False Then RuleVar(725) = 0
            RuleGroup(725) = 21


            RuleString(726) = "Optimized Supply Source rules 0/1" : If namesonly = False Then RuleVar(726) = 0
            RuleGroup(726) = 21

            RuleString(727) = "Winter Preparedness Rules 0/1" : If namesonly = False Then RuleVar(727) = 0
            RuleGroup(727) = 21

            RuleString(728) = "Dynamic Trooptype Graphics 0/1" : If namesonly = False Then RuleVar(728) = 0
            RuleGroup(728) = 21

            RuleString(729) = "Bind Attack Option 0/1" : If namesonly = False Then RuleVar(729) = 0
            RuleGroup(729) = 21

            ' Rule 419 turns on the advanced recon system. Rules 420 to 423 then tune it.
            RuleString(419) = "Use Advanced Recon Rules (LOS) System 0/1. Also enables Direct Fire. " : If namesonly = False Then RuleVar(419) = 0
            RuleGroup(419) = 21
            RuleString(420) = "Advanced Recon Rules. 1st Hex Divider" : If namesonly = False Then RuleVar(420) = 0
            RuleGroup(420) = 21
            RuleString(421) = "Advanced Recon Rules. 2nd+ Hex Divider" : If namesonly = False Then RuleVar(421) = 0
            RuleGroup(421) = 21
            ' 0 means no maximum range here, not a range of zero.
            RuleString(422) = "Advanced Recon Rules. Maximum Range. 0=no range" : If namesonly = False Then RuleVar(422) = 0
            RuleGroup(422) = 21
            RuleString(423) = "Advanced Recon Rules. XP Level switch point penalty and bonus on Recon/Hide Pts" : If namesonly = False Then RuleVar(423) = 0
            RuleGroup(423) = 21

            ' Rules 419 to 427 use literal indices except this one, which is addressed through
            ' CONSTVERSION. Changing that value moves this rule to another slot.
            RuleString(CONSTVERSION) = "Height Map Rules. Base Height Level Defending Units Hitpoint Modifier for being lower" : If namesonly = False Then RuleVar(CONSTVERSION) = 0
            RuleGroup(CONSTVERSION) = 21
            ' This rule pairs with the CONSTVERSION slot: one sets the modifier for being higher,
            ' the other for being lower.
            RuleString(425) = "Height Map Rules. Base Height Level Defending Units Hitpoint Modifier for being higher" : If namesonly = False Then RuleVar(425) = 0
            RuleGroup(425) = 21
            ' Rules 426 and 427 split height-based movement into off-road and on-road.
            RuleString(426) = "Height Map Rules. Base Height Level Modifier for Movement without Road" : If namesonly = False Then RuleVar(426) = 0
            RuleGroup(426) = 21
            RuleString(427) = "Height Map Rules. Base Height Level Modifier for Movement with Road" : If namesonly = False Then RuleVar(427) = 0
            RuleGroup(427) = 21

            ' The value is the number of intercept rounds; 0 turns the feature off.
            RuleString(428) = "Intercept Fire: 0=off, >=1=on, 1=1 round, 2=2 rounds, etc..." : If namesonly = False Then RuleVar(428) = 0
            RuleGroup(428) = 21

            ' Rule 429 is a 0/1 switch.
            RuleString(429) = "Direct Fire can Target Rear-Area Troops chance. 0=no, 1=yes" : If namesonly = False Then RuleVar(429) = 0
            RuleGroup(429) = 21

            ' 1.0 gives a full bonus and 0.5 half, scaled by the LOS% on the hex.
            RuleString(430) = "Indirect Ranged Fire gets bonus if LOS% on hex. 0=no, 1.0=100% bonus, 0.5=50% bonus (modified for Los%)" : If namesonly = False Then RuleVar(430) = 0
            RuleGroup(430) = 21
            ' Rules 431 and 433 are switches. Rule 432 is a multiplier on the hitpoint maximum.
            RuleString(431) = "Combat Recon: 0=off, 1=on" : If namesonly = False Then RuleVar(431) = 0
            RuleGroup(431) = 21
            RuleString(432) = "Combat Recon: Hitpoint Maximum Increase Factor (*X)" : If namesonly = False Then RuleVar(432) = 0
            RuleGroup(432) = 21
            RuleString(433) = "Combat Recon: Markers: 0=off, 1=on" : If namesonly = False Then RuleVar(433) = 0
            RuleGroup(433) = 21

            ' Rules 434, 437, 438 and 439 form the simple supply need rules. Rule 434 switches
            ' them on.
            RuleString(434) = "Simple Supply Need Rules: 0=off, 1=on" : If namesonly = False Then RuleVar(434) = 0
            RuleGroup(434) = 21
            RuleString(435) = "Unit-based Fuel: 0=off, 1=on" : If namesonly = False Then RuleVar(435) = 0
            RuleGroup(435) = 21
            ' The value scales the cost down: 0 is free and 0.5 costs half.
            RuleString(436) = "Intercept Fire: Reduction in Consumption and Rdn loss 0.x (0=free. 0.5=half cost)" : If namesonly = False Then RuleVar(436) = 0
            RuleGroup(436) = 21
            ' Rule 437 caps the consumption loss in absolute points, not as a percentage.
            RuleString(437) = "Simple Supply Need Rules: Maximum Supply Consume % loss in absolute points" : If namesonly = False Then RuleVar(437) = 0
            RuleGroup(437) = 21
            RuleString(438) = "Simple Supply Need Rules: Maximum extra Morale Hit if hit while on reduced consumption rations" : If namesonly = False Then RuleVar(438) = 0
            RuleGroup(438) = 21

            RuleString(467) = "Morale Hit for 1st attacked per round if not received any supplies (even if enough reserves)" : If namesonly = False Then RuleVar(467) = 0
            ' Rules 467 and 468 go to group 9 while the rest of this block is 21. Like the rest of
            ' the block, they exist only when AllowHeightMap is True.
            RuleGroup(467) = 9
            RuleString(468) = "Readiness Hit for 1st attacked per round if not received any supplies (even if enough reserves)" : If namesonly = False Then RuleVar(468) = 0
            RuleGroup(468) = 9
            ' Rule 469 returns to group 21 after the two group 9 entries.
            RuleString(469) = "Morale Hit at start of turn if out-of-supply (even if enough reserves)" : If namesonly = False Then RuleVar(469) = 0
            RuleGroup(469) = 21

            ' Rule 470 turns on night mode. Rule 393, renamed in this block, marks the turn after
            ' it.
            RuleString(470) = "Night Mode 0=no, 1=yes (graphical and some combat and movement effects)." : If namesonly = False Then RuleVar(470) = 0
            RuleGroup(470) = 21

            ' A value above 0 both enables the rule and names the loctype slot used.
            RuleString(471) = "Use Supply Source Rules 0=off / >0 = loctype slot used." : If namesonly = False Then RuleVar(471) = 0
            RuleGroup(471) = 21

            RuleString(472) = "Use AP Reserve rules 0=off / >0 = AP gained per turn" : If namesonly = False Then RuleVar(472) = 0
            RuleGroup(472) = 21
            ' Rule 472 sets the AP gained per turn and this rule the cap. Both default to 0.
            RuleString(473) = "Maximum AP Reserve." : If namesonly = False Then RuleVar(473) = 0
            RuleGroup(473) = 21

            ' A value above 0 sets the minimum percentage for transport movement.
            RuleString(474) = "Transport Movement Mode. 0=off >0 = minimum percentage Transport Movement Type of Unit." : If namesonly = False Then RuleVar(474) = 0
            RuleGroup(474) = 21
            ' Rule 475 switches the battlegroup rules on. Rules 476, 477 and 479 tune them.
            RuleString(475) = "Battelgroup and Limited Transfer rules. 0=off, 1=on. " : If namesonly = False Then RuleVar(475) = 0
            RuleGroup(475) = 21
            RuleString(476) = "Minimum Power Points for Battlegroup." : If namesonly = False Then RuleVar(476) = 0
            RuleGroup(476) = 21
            ' The battlegroup minimum of rule 476 and this maximum both default to 0.
            RuleString(477) = "Maximum Power Points for Battlegroup." : If namesonly = False Then RuleVar(477) = 0
            RuleGroup(477) = 21
            ' Rule 478 is reserved with default 0.
            RuleString(478) = "Battlegroup Rulevar that is unused for now." : If namesonly = False Then RuleVar(478) = 0
            RuleGroup(478) = 21

            RuleString(479) = "Optional Stringlist ID for Battlegroup Names. 0=none, >=1 is ID. " : If namesonly = False Then RuleVar(479) = 0
            RuleGroup(479) = 21

            ' Rule 480 is a 0/1 switch for the revised counter battery rules.
            RuleString(480) = "Counter-Battery Fire Revised Rules (they become priority targets) 0=no,1=yes. " : If namesonly = False Then RuleVar(480) = 0
            RuleGroup(480) = 21

            RuleString(481) = "Modified Retreat/Panic percentages. 0=no,1=yes. " : If namesonly = False Then RuleVar(481) = 0
            RuleGroup(481) = 21

            RuleString(482) = "Attack Type Option Available. 0=no,1=yes. " : If namesonly = False Then RuleVar(482) = 0
            RuleGroup(482) = 21
            RuleString(483) = "Engineers can construct bridge even if enemy on other side. 0=no,1=yes. " : If namesonly = False Then RuleVar(483) = 0
            RuleGroup(483) = 21

            ' Rules 482 to 485 are 0/1 switches, all off by default.
            RuleString(484) = "Different Move Modes available. 0=no, 1=yes " : If namesonly = False Then RuleVar(484) = 0
            RuleGroup(484) = 21

            RuleString(485) = "Intercept+Ranged Fire List feature. 0=no, 1=yes " : If namesonly = False Then RuleVar(485) = 0
            RuleGroup(485) = 21

            ' Values of 1 or more both enable the rule and give the stringlist ID.
            RuleString(486) = "Scrapping Rules. 0=no, >=1 is the ID of the Stringlist for instructions " : If namesonly = False Then RuleVar(486) = 0
            RuleGroup(486) = 21

            ' Both 0 and 100 read as all in this name, so the default of 0 resets every traffic
            ' point.
            RuleString(487) = "New turn resets x% of Traffic Points to 0 (0=all, 5=only 5%, 50=50%, 75=75, 100=all)" : If namesonly = False Then RuleVar(487) = 0
            RuleGroup(487) = 21

            ' The value is a fraction, like rule 33's supply weight of 0.1.
            RuleString(488) = "Fuel Weight 0.x... " : If namesonly = False Then RuleVar(488) = 0
            RuleGroup(488) = 21

            RuleString(489) = "Binary Fuel deliveries.. 0=no, 1=yes " : If namesonly = False Then RuleVar(489) = 0
            RuleGroup(489) = 21

            ' The value is a whole percentage: 33 allows 33% extra carry capacity.
            RuleString(490) = "Linear Carry Capacity.. 0=no, >0 = maximum extra carry cap% (for example 33 for 33%) " : If namesonly = False Then RuleVar(490) = 0
            RuleGroup(490) = 21

            ' Rules 491 and 492 switch on the newer graphics systems, both off by default.
            RuleString(491) = "New Landscape Type Graphics System 0=no, 1=yes " : If namesonly = False Then RuleVar(491) = 0
            RuleGroup(491) = 21

            RuleString(492) = "New Trooptype Graphics System 0=no, 1=yes" : If namesonly = False Then RuleVar(492) = 0
            RuleGroup(492) = 21

            RuleString(493) = "Allow partial-troop attacks (who can move in) 0=no, 1=yes" : If namesonly = False Then RuleVar(493) = 0
            RuleGroup(493) = 21

            ' The name gives 50 as its default, but full mode stores 0. By the name, 0 means the
            ' rule is not used.
            RuleString(494) = "Snow entrenchment modifier  (0= dont use , 50=half, 100=norm, 200=double). default=50" : If namesonly = False Then RuleVar(494) = 0
            RuleGroup(494) = 21
            ' The name gives 100 as its default, while full mode stores 0, which by the name means
            ' nothing is added.
            RuleString(495) = "Icy + slippery. For offroad and road. Increase AP cost per height lvl (0=nothing,50=50%) default=100" : If namesonly = False Then RuleVar(495) = 0
            RuleGroup(495) = 21

            ' Rule 496 is named NOT YET USED, and its stored default is 0.
            RuleString(496) = "NOT YET USED. Snowy roads not yet cleaned (0=nothing, 25=+25% , 50=+50%) default=+100 " : If namesonly = False Then RuleVar(496) = 0
            RuleGroup(496) = 21
            ' The name gives a base of 6 for the die roll, while the stored default is 0.
            RuleString(497) = "Extra Morale impact based on power point loss and kill ratio of Unit…. 1dX …. Base = 6" : If namesonly = False Then RuleVar(497) = 0
            RuleGroup(497) = 21

            RuleString(498) = "NOT YET USED. If enemy opposite when constructing bridge.. how much % it fails (0=none) default=50" : If namesonly = False Then RuleVar(498) = 0
            RuleGroup(498) = 21

            ' Rule 499 names a stringlist ID, default 0.
            RuleString(499) = "Supply Log Stringlist ID" : If namesonly = False Then RuleVar(499) = 0
            RuleGroup(499) = 21

            ' The slot indexed by ItemGroup2 was already set to OBSOLETE with group 0 in the AI
            ' section. This write replaces it only when AllowHeightMap is True; otherwise the
            ' OBSOLETE entry stays.
            RuleString(ItemGroup2) = "Vigor rules. 0=off , >0 is the number of points recovered for no move/no attack (15)" : If namesonly = False Then RuleVar(ItemGroup2) = 0
            RuleGroup(ItemGroup2) = 21
            ' The name gives 5 as its example, while the stored default is 0.
            RuleString(398) = "Vigor reduction in points if did move/attack (5)" : If namesonly = False Then RuleVar(398) = 0
            RuleGroup(398) = 21

            ' By the name, a unit taking 10 casualty percent points would lose 10/1000 of its
            ' vigor.
            RuleString(397) = "Vigor rules. Loss of 1/1000th vigor per casualty % point" : If namesonly = False Then RuleVar(397) = 0
            RuleGroup(397) = 21
            ' The cap per power point keeps small units from losing too much vigor.
            RuleString(396) = "Vigor rules. Maximum vigor loss per power point. (to avoid very small units excessive vigor loss)" : If namesonly = False Then RuleVar(396) = 0
            RuleGroup(396) = 21

            ' Rule 393 was already set to OBSOLETE with group -1 in the AI section. Here it is
            ' renamed and moved to group 21. Its final name and category therefore depend on
            ' TGame.AllowHeightMap: OBSOLETE and -1 when the flag is False, this text and 21 when
            ' it is True.
            RuleString(393) = "The turn after the night turn? 1=yes, 0=no" : If namesonly = False Then RuleVar(393) = 0
            RuleGroup(393) = 21

            ' The value is a percentage floor: 25 keeps consumption at no less than a quarter of
            ' full.
            RuleString(439) = "Simple Supply Need Rules: Lowest reduced consumption ration allowed in % (25=always triest at least 25% of full consumption)" : If namesonly = False Then RuleVar(439) = 0
            RuleGroup(439) = 21

            'group 21 SPECIALRULES

            RuleString(455) = "Fuzzy Ownership: Hide normal Hex owner, use alternative indication for others. 0=off, 1=on" : If namesonly = False Then RuleVar(455) = 0
            RuleGroup(455) = 21
            RuleString(456) = "Fuzzy Ownership: Are Blocked Markers visible? 0=no never, 1=on road/bridge, 2=on all hexes " : If namesonly = False Then RuleVar(456) = 0
            RuleGroup(456) = 21

            ' A value above 0 adds width to the order bar buttons.
            RuleString(458) = "Wider order bar buttons. 0=no, >0 = extra width " : If namesonly = False Then RuleVar(458) = 0
            RuleGroup(458) = 21

            ' Rule 459 switches on the traffic rules that rules 724, 725 and 487 tune.
            RuleString(459) = "Use Road Traffic Points Rules 0=no, 1=yes " : If namesonly = False Then RuleVar(459) = 0
            RuleGroup(459) = 21

            RuleString(460) = "Use Bigger Info Window for Trooptypes 0=no, 1=yes " : If namesonly = False Then RuleVar(460) = 0
            RuleGroup(460) = 21

            ' Rule 461 is a 0/1 switch, off by default.
            RuleString(461) = "High HQs are Static, also OOB-wise, 0=no, 1=yes" : If namesonly = False Then RuleVar(461) = 0
            RuleGroup(461) = 21

            ' Rule 462 switches on the supply base system. Rule 463 sets the capture percentage,
            ' where 50 is half.
            RuleString(462) = "Supply Base System Active, 0=no, 1=yes  " : If namesonly = False Then RuleVar(462) = 0
            RuleGroup(462) = 21

            RuleString(463) = "Supply Base Supply Capture Percentage, 0=none, 50=half, 100=all " : If namesonly = False Then RuleVar(463) = 0
            RuleGroup(463) = 21
            ' Values of 100 or more encode a movement type as 100 plus its number, so movement
            ' type 7 is stored as 107.
            RuleString(464) = "Movement Type that uses towing rules. 0=none ... >= 100 uses these rules. 100=movement type 0, 101=movtype 1, etc.." : If namesonly = False Then RuleVar(464) = 0
            RuleGroup(464) = 21

        End If

        ' Rule 950 and everything after it are set whatever AllowHeightMap holds.
        RuleString(950) = "GUI: Run event for extra message generation when surrender is triggered for current player. (0=no, >0 event nr) " : If namesonly = False Then RuleVar(950) = 0
        RuleGroup(950) = 14


        'NEW2016
        RuleString(701) = "New Left/Right Click movement 0/1. " : If namesonly = False Then RuleVar(701) = 0
        ' All NEW2016 entries use group 22 and are set whatever AllowHeightMap holds.
        RuleGroup(701) = 22

        ' Rules 702 to 705 each name an event number, and 0 leaves that step unused.
        RuleString(702) = "LIS: Infra setup. 0=no, >0=event Nr " : If namesonly = False Then RuleVar(702) = 0
        RuleGroup(702) = 22
        RuleString(703) = "LIS: Infra feedback. 0=no, >0=event Nr " : If namesonly = False Then RuleVar(703) = 0
        RuleGroup(703) = 22
        RuleString(704) = "LIS: Infra execute. 0=no, >0=event Nr " : If namesonly = False Then RuleVar(704) = 0
        RuleGroup(704) = 22
        RuleString(705) = "LIS: Infra select order. 0=no, >0=event Nr " : If namesonly = False Then RuleVar(705) = 0
        RuleGroup(705) = 22

        ' Rule 440 switches on the UDS tab system. Rule 441 names its stringlist.
        RuleString(440) = "UDS: Bottom Page UDS active. 0/1. 1=it will use the extraTab system to call eventNr's and get name for tab. " : If namesonly = False Then RuleVar(440) = 0
        RuleGroup(440) = 22
        RuleString(441) = "UDS: Management Tab pages Stringlist ID " : If namesonly = False Then RuleVar(441) = 0
        RuleGroup(441) = 22

        ' Rule 442 names the event that activates the random screen. Rules 443 and 444 set its
        ' tabs and map.
        RuleString(442) = "Random Screen Event# (0>0 means Random Screen will be activated) " : If namesonly = False Then RuleVar(442) = 0
        RuleGroup(442) = 22
        RuleString(443) = "Randomscreen Tab pages stringlist ID# " : If namesonly = False Then RuleVar(443) = 0
        RuleGroup(443) = 22
        RuleString(444) = "Randomscreen Map Tab (0=no map shown, 1=yes show the map)" : If namesonly = False Then RuleVar(444) = 0
        RuleGroup(444) = 22

        ' For rules 447 to 449, any value at or below 0 means none.
        RuleString(446) = "Dynamic Sound System turned on (0=no, 1=yes)" : If namesonly = False Then RuleVar(446) = 0
        RuleGroup(446) = 22
        RuleString(447) = "Dynamic Tracks stringlist ID (<=0 = none)" : If namesonly = False Then RuleVar(447) = 0
        RuleGroup(447) = 22

        RuleString(448) = "Mix Points stringlist ID (<=0 = none)" : If namesonly = False Then RuleVar(448) = 0
        RuleGroup(448) = 22
        RuleString(449) = "Highlights stringlist ID (<=0 = none)" : If namesonly = False Then RuleVar(449) = 0
        RuleGroup(449) = 22

        ' Rule 450 is set with default 0 in group 22.
        RuleString(450) = "UDS: Small Right Bottom UDS window " : If namesonly = False Then RuleVar(450) = 0
        RuleGroup(450) = 22

        ' This rule also needs groupnames 742 and 743 to read zone numbers.
        RuleString(401) = "GUI: Show Zone Boundaries on Map. (0=no, 1=yes), (needs setting of groupname 742,743 as well to read zone numbers) " : If namesonly = False Then RuleVar(401) = 0
        RuleGroup(401) = 22

        ' A value above 0 names the event called for each unit.
        RuleString(402) = "Use event# for set units ready. 0=no, >0 = event slot called by each unit " : If namesonly = False Then RuleVar(402) = 0
        RuleGroup(402) = 22

        ' Rules 403 and 611 are 0/1 switches in group 22.
        RuleString(403) = "Enable LIS systems 0/1. " : If namesonly = False Then RuleVar(403) = 0
        RuleGroup(403) = 22
        RuleString(611) = "Enable LIS Midcore rules 0/1. " : If namesonly = False Then RuleVar(611) = 0
        RuleGroup(611) = 22

        ' Rules 404 to 407 each give a stringlist ID for the LIS systems.
        RuleString(404) = "LIS systems: Stringlist ID for items stringlist " : If namesonly = False Then RuleVar(404) = 0
        RuleGroup(404) = 22
        RuleString(405) = "LIS systems: Stringlist ID for transport mode stringlist " : If namesonly = False Then RuleVar(405) = 0
        RuleGroup(405) = 22
        RuleString(406) = "LIS systems: Stringlist ID for location points and free AP " : If namesonly = False Then RuleVar(406) = 0
        RuleGroup(406) = 22
        RuleString(407) = "LIS systems: Stringlist ID for SFType requests and uses " : If namesonly = False Then RuleVar(407) = 0
        RuleGroup(407) = 22

        ' A value above 0 names the event to call for the order bar.
        RuleString(408) = "UDS Order Bar Active. 0=no, >0 = event number to call " : If namesonly = False Then RuleVar(408) = 0
        RuleGroup(408) = 22
        ' Rule 412 is another stringlist ID, set out of index order.
        RuleString(412) = "LIS systems: Stringlist ID for SFType - RegimeId quality levels " : If namesonly = False Then RuleVar(412) = 0
        RuleGroup(412) = 22


        ' Rule 413 is a 0/1 switch. Rule 414 enables with a stringlist ID above 0.
        RuleString(413) = "Regime sprites: use composite sprite system? 1=yes, 0=no " : If namesonly = False Then RuleVar(413) = 0
        RuleGroup(413) = 22
        RuleString(414) = "SFType Illustrations: use composite SFType var sprite system? 0=no, >0 = stringlist ID " : If namesonly = False Then RuleVar(414) = 0
        RuleGroup(414) = 22

        ' Rule 409 names the stringlist for the rule 408 order bar.
        RuleString(409) = "UDS Order Bar Stringlist " : If namesonly = False Then RuleVar(409) = 0
        RuleGroup(409) = 22

        ' A value above 0 names the event to call for the unit tab.
        RuleString(410) = "UDS Unit Tab. 0=no >0 = event number to call " : If namesonly = False Then RuleVar(410) = 0
        RuleGroup(410) = 22
        ' Rule 411 gives a stringlist ID for the top bar.
        RuleString(411) = "Stringlist ID info to be shown in top bar. Col 0 = Regime Slot, Col 1= 'name specified in  " : If namesonly = False Then RuleVar(411) = 0
        RuleGroup(411) = 22

        ' Rule 445 is a debug switch placed in group 12 among the group 22 entries.
        RuleString(445) = "DEBUG: Turn on profiling of events, execs and checks (0=no, 1=yes) " : If namesonly = False Then RuleVar(445) = 0
        RuleGroup(445) = 12

        ' 0 ends on the last round the player saw, and 1 lets the game continue.
        RuleString(978) = "GUI/Logic: On surrender make this the last round the player saw(0) or make the game continue (1)" : If namesonly = False Then RuleVar(978) = 0
        RuleGroup(978) = 14

        ' Rule 983 switches on the front zones matrix that rule 984 configures.
        RuleString(983) = "GUI/Logic: FRONT ZONES : Use 'front zones' matrix. 0=no, 1=use. " : If namesonly = False Then RuleVar(983) = 0
        RuleGroup(983) = 14
        ' Values 5 to 9 select a historical HQ type; anything below 5 switches to groupnames 723
        ' to 725.
        RuleString(984) = "GUI/Logic: FRONT ZONES : Frontzone check is done with historical unit Type HQ (5-9): (set to <5 to use groupnames 723,724 and 725) " : If namesonly = False Then RuleVar(984) = 0
        RuleGroup(984) = 14

        ' Rule 951 enables with a stringlist ID. Column 0 holds search text, 1 the title and 2 the
        ' text.
        RuleString(951) = "GUI: Use a stringlist ID for encyclopedia mouse over (col0=search txt,col1=title,col2=txt) (0=no) " : If namesonly = False Then RuleVar(951) = 0
        RuleGroup(951) = 14

        ' Rules 952 and 953 are group 12 disable switches set apart from the others.
        RuleString(952) = "Disable Air Attack Attack (0=no, 1=yes)" : If namesonly = False Then RuleVar(952) = 0
        RuleGroup(952) = 12
        RuleString(953) = "Disable Artilley (0=no, 1=yes)" : If namesonly = False Then RuleVar(953) = 0
        RuleGroup(953) = 12

        ' The default 0 groups units by historical unit, and 1 by hex of origin.
        RuleString(954) = "Group move type (0=default same his.unit, 1=same hex of origin)" : If namesonly = False Then RuleVar(954) = 0
        RuleGroup(954) = 12

        ' Rules 955 and 956 go to group 9. For both, any value at or below 0 means not enabled.
        RuleString(955) = "Combat Logging. Battles stringlist ID# (<=0 not enabled) " : If namesonly = False Then RuleVar(955) = 0
        RuleGroup(955) = 9
        RuleString(956) = "Combat Logging. Historical Units stringlist ID# (<=0 not enabled) " : If namesonly = False Then RuleVar(956) = 0
        RuleGroup(956) = 9

        ' Rule 957 enables stringlist statistics with an ID above 0.
        RuleString(957) = "Stringlist statistics. Use stringlist ID# (<=0 not enabled) " : If namesonly = False Then RuleVar(957) = 0
        RuleGroup(957) = 13

        ' Rule 966 is the last entry written. After it the method returns, and every index not
        ' named in this method keeps the blank name from the clearing loop.
        RuleString(966) = "DEBUG: Use event-per-event debugging mode (old style) ? 0=no, 1=yes " : If namesonly = False Then RuleVar(966) = 0
        RuleGroup(966) = 12


    End Sub


End Class
