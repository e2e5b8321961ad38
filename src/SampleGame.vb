''' <summary>
''' The sample game that the start menu's New game starts: a 20x16 map with two regimes at war,
''' Westland (0, human) in the west and Eastmark (1, computer) in the east. A major river with one
''' bridge runs north-south between columns 9 and 10 in the north; the south is open ground.
''' </summary>
Public Module SampleGame
    ' Move types (TempString 0-99 and the MoveCost tables).
    Public Const MoveFoot As Integer = 0
    ''' <summary>
    ''' Each constant must equal the index of its entry in the move cost tables and the TempString
    ''' names of SetRules.
    ''' </summary>
    Public Const MoveWheeled As Integer = 1
    Public Const MoveTracked As Integer = 2
    Public Const MoveAir As Integer = 3
    Public Const MoveNaval As Integer = 4
    ' Unit groups (TempString 400+).
    Public Const GroupInfantry As Integer = 0
    Public Const GroupArtillery As Integer = 1
    Public Const GroupArmour As Integer = 2
    Public Const GroupHQ As Integer = 3
    Public Const GroupEngineer As Integer = 4
    Public Const GroupAir As Integer = 5
    Public Const GroupNaval As Integer = 6
    ' Landscape types.
    Public Const LtSea As Integer = 0
    ''' <summary>
    ''' Each constant must equal the index its type receives. SetTypes calls AddLandscape for Sea,
    ''' Plains, Forest, Hills, Mountains and Urban in this order, and each call appends at the next
    ''' index.
    ''' </summary>
    Public Const LtPlains As Integer = 1
    Public Const LtForest As Integer = 2
    Public Const LtHills As Integer = 3
    Public Const LtMountains As Integer = 4
    Public Const LtUrban As Integer = 5
    ' Sub-formation types.
    Public Const SftInfantry As Integer = 0
    ''' <summary>
    ''' These follow the order of the AddSFType calls in SetTypes: infantry 0 up to destroyer 6.
    ''' </summary>
    Public Const SftArtillery As Integer = 1
    Public Const SftTank As Integer = 2
    Public Const SftStaff As Integer = 3
    Public Const SftEngineer As Integer = 4
    Public Const SftFighterBomber As Integer = 5
    Public Const SftDestroyer As Integer = 6
    ' Location types.
    Public Const LocCity As Integer = 0
    ''' <summary>
    ''' These follow the order of the AddLocType calls: City, Town, Supply base, Airfield.
    ''' </summary>
    Public Const LocTown As Integer = 1
    Public Const LocSupplyBase As Integer = 2
    Public Const LocAirfield As Integer = 3

    ' Placeholder sprite ids of this run, by name.
    Private ReadOnly spriteIds As New Dictionary(Of String, Integer)

    ''' <summary>Builds the sample game into a new DataClass and makes it game.Data (the hex geometry of HandyFunctionsObj reads it while building).</summary>
    Public Function MakeSampleGame(ByVal game As GameClass) As DataClass
        Dim d As New DataClass(20, 16, False)
        game.Data = d
        d.Name = "Sample"
        d.Product = 6
        d.SubProduct = 1
        d.Round = 1
        d.Turn = 0
        d.StartData = New Date(1940, 6, 1)
        d.AlternateRound = 7
        ' The order matters. SetUnits reads SFTypeObj(sfType).EP, so the types must exist first.
        ' SetPictures must come last because it walks the landscape, regime, people, troop type,
        ' historical unit and small picture counters that the earlier calls fill.
        SetRules(d)
        SetTypes(d)
        SetRegimes(d)
        SetMap(game, d)
        SetCards(d)
        SetUnits(d)
        SetPictures(d)
        Return d
    End Function

    Private Sub SetRules(ByVal d As DataClass)
        d.RuleVar(3) = 200 ' supply reaches this many AP
        d.RuleVar(7) = 20 ' bridge demolition base
        d.RuleVar(30) = 40 ' stack points before a hex is overstacked
        d.RuleVar(31) = 30 ' attacking stack points per side attacked from
        d.RuleVar(32) = 1 ' road type engineers build
        d.RuleVar(40) = 2 ' ZOC ratio to capture an empty hex
        d.RuleVar(51) = 50
        d.RuleVar(52) = 100
        d.RuleVar(53) = 150
        d.RuleVar(55) = 10 ' recon below which values are hidden
        d.RuleVar(56) = 100 ' full recon
        d.RuleVar(99) = MoveWheeled ' supply move type
        d.RuleVar(140) = 0.2
        d.RuleVar(141) = 0.1
        d.RuleVar(147) = 1
        d.RuleVar(307) = 1 ' power points needed to attack
        d.RuleVar(323) = 1
        d.RuleVar(422) = 2 ' base sight range
        d.RuleVar(428) = 1 ' intercept fire
        d.RuleVar(476) = 10
        d.RuleVar(492) = 1
        d.RuleVar(540) = 1 ' path shown under the mouse
        ' The right side bar draws its DELEGATION header only when this rule is above 0.
        d.RuleVar(709) = 1 ' delegation
        d.RuleVar(721) = 10 ' EntrenchPower divisor
        d.RuleVar(822) = -1 ' building costs no regime resource
        d.RuleVar(834) = 40 ' ranged attack stack points
        d.RuleVar(839) = 1 ' battles in popup 7
        d.RuleVar(899) = 50
        d.RuleVar(905) = 2 ' card category rows
        d.RuleVar(708) = 1 ' victory slot in the top bar
        d.RuleVar(701) = 1 ' orders by left click (preview) and right click (carry out)
        d.RuleVar(461) = 1 ' supply tab of the bottom bar

        d.TempString(MoveFoot) = "Foot"
        d.TempString(MoveWheeled) = "Wheeled"
        d.TempString(MoveTracked) = "Tracked"
        d.TempString(MoveAir) = "Air"
        d.TempString(MoveNaval) = "Naval"
        d.TempString(400 + GroupInfantry) = "Infantry"
        d.TempString(400 + GroupArtillery) = "Artillery"
        d.TempString(400 + GroupArmour) = "Armour"
        d.TempString(400 + GroupHQ) = "Headquarters"
        d.TempString(400 + GroupEngineer) = "Engineers"
        d.TempString(400 + GroupAir) = "Air"
        d.TempString(400 + GroupNaval) = "Naval"
        d.TempString(705) = "Orders"
        d.TempString(706) = "Officer"

        ' The two victory regimes are given by index: Westland 0 and Eastmark 1.
        AddLibVar(d, "VictoryRegimeA", "VR Basic Lib", 0)
        AddLibVar(d, "VictoryRegimeB", "VR Basic Lib", 1)
        ' Thresholds on regime A's VP (30 in all).
        AddLibVar(d, "VictoryMajorA", "VR Basic Lib", 25)
        AddLibVar(d, "VictoryMinorA", "VR Basic Lib", 20)
        AddLibVar(d, "VictoryMinorB", "VR Basic Lib", 12)
        AddLibVar(d, "VictoryMajorB", "VR Basic Lib", 6)
        AddLibVar(d, "VictoryCasualtyDivider", "VR Basic Lib", 10)
        AddLibVar(d, "VictoryLastRound", "VR Basic Lib", 20)
        ' Value 0 is enough: the right side bar shows its FIELDWORKS button whenever this variable
        ' can be found at all.
        AddLibVar(d, "FieldWorkPoints", "VR Basic Lib", 0)
        AddLibVar(d, "Snow", "VR Weather Library", 0)
    End Sub

    Private Sub AddLibVar(ByVal d As DataClass, ByVal name As String, ByVal libName As String, ByVal value As Integer)
        ' The usual append pattern of this module: raise the counter, grow the array with Preserve
        ' so earlier entries stay, then fill the new last slot.
        d.LibVarCounter += 1
        ReDim Preserve d.LibVarObj(d.LibVarCounter)
        d.LibVarObj(d.LibVarCounter) = New LibVarClass()
        d.LibVarObj(d.LibVarCounter).Name = name
        d.LibVarObj(d.LibVarCounter).LibName = libName
        d.LibVarObj(d.LibVarCounter).value = value
    End Sub

    Private Sub SetTypes(ByVal d As DataClass)
        ' Landscapes: name, move cost foot/wheeled/tracked, defence bonus %, entrenchment bonus and its maximum.
        AddLandscape(d, "Sea", 999, 999, 999, 0, 0, 0)
        d.LandscapeTypeObj(LtSea).IsSea = True
        d.LandscapeTypeObj(LtSea).CanBuildRoad = False
        d.LandscapeTypeObj(LtSea).MoveCost(MoveNaval) = 10
        AddLandscape(d, "Plains", 20, 15, 15, 0, 0, 50)
        AddLandscape(d, "Forest", 35, 40, 35, 25, 20, 100)
        d.LandscapeTypeObj(LtForest).HidePts = 20
        AddLandscape(d, "Hills", 40, 45, 40, 25, 30, 100)
        AddLandscape(d, "Mountains", 60, 80, 70, 50, 50, 150)
        d.LandscapeTypeObj(LtMountains).RoadCostModifier = 2
        AddLandscape(d, "Urban", 20, 15, 20, 50, 40, 150)
        d.LandscapeTypeObj(LtUrban).FuzzyOwnerAssured = True
        d.LandscapeTypeObj(LtUrban).HidePts = 20

        ' Arguments: name, EP cost, traffic points, then move cost for foot, wheeled and tracked.
        ' Major road is index 0 and minor road is 1; these are the road values Link writes in
        ' SetMap. Wheeled costs 8 on a major road against 15 on plains.
        AddRoad(d, "Major road", 100, 10, 15, 8, 12)
        AddRoad(d, "Minor road", 50, 5, 18, 12, 14)

        ' Rivers: name, move penalty foot/wheeled/tracked, attack penalty, defence bonus %, bridge cost.
        AddRiver(d, "Minor river", 10, 20, 20, 0.25, 20, 1)
        AddRiver(d, "Major river", 30, 50, 50, 0.5, 50, 2)
        ' One bridge type, placed at index 0 directly rather than appended.
        d.BridgeCounter = 0
        d.BridgeObj(0) = New BridgeClass()
        d.BridgeObj(0).EPCost = 50

        ' Locations.
        AddLocType(d, "City", 500, 2)
        d.LocTypeObj(LocCity).isSupplySource = True
        d.LocTypeObj(LocCity).maxSupply = 5000
        d.LocTypeObj(LocCity).maxFuel = 2000
        d.LocTypeObj(LocCity).supplyRange = 10
        d.LocTypeObj(LocCity).MaxProd = 100
        d.LocTypeObj(LocCity).Logistical = 200
        d.LocTypeObj(LocCity).AutoRecoverPts = 20
        AddLocType(d, "Town", 200, 1)
        d.LocTypeObj(LocTown).Logistical = 50
        d.LocTypeObj(LocTown).AutoRecoverPts = 10
        AddLocType(d, "Supply base", 100, 0)
        d.LocTypeObj(LocSupplyBase).isSupplyBase = True
        d.LocTypeObj(LocSupplyBase).maxSupply = 2000
        d.LocTypeObj(LocSupplyBase).maxFuel = 1000
        d.LocTypeObj(LocSupplyBase).supplyRange = 6
        d.LocTypeObj(LocSupplyBase).maxEvacuate = 500
        d.LocTypeObj(LocSupplyBase).maxDestroy = 500
        d.LocTypeObj(LocSupplyBase).Logistical = 100
        ' Points at small picture 0, which is registered just below as supplybase.png.
        d.LocTypeObj(LocSupplyBase).SmallGraphic = 0
        AddLocType(d, "Airfield", 100, 0)
        d.LocTypeObj(LocAirfield).AutoRecoverPts = 10
        d.SmallPicCounter = 0
        d.SmallPicName(0) = "supplybase.png"
        d.TempString(1011) = "0" ' small picture of artillery troops

        ' Troops: name, group, move type, power points per item, men per item, stack points per item, weight.
        AddSFType(d, "Rifle infantry", GroupInfantry, MoveFoot, 2, 100, 1, 1)
        ' Attack values follow the group order infantry, artillery, armour, HQ, engineer, air,
        ' naval. Infantry attacks armour at 6 and every other land group at 20.
        SetCombat(d, SftInfantry, New Integer() {20, 20, 6, 20, 20, 0, 0}, 20)
        d.SFTypeObj(SftInfantry).EntrenchPower = 100
        d.SFTypeObj(SftInfantry).directRange = 1
        AddSFType(d, "Field artillery", GroupArtillery, MoveWheeled, 3, 20, 1, 3)
        SetCombat(d, SftArtillery, New Integer() {5, 5, 3, 5, 5, 0, 0}, 12)
        ' Ranged values in the same group order. Artillery hits infantry at 30 and naval at 5.
        SetArt(d, SftArtillery, New Integer() {30, 20, 10, 30, 30, 0, 5})
        d.SFTypeObj(SftArtillery).ArtRange = 3
        d.SFTypeObj(SftArtillery).SupplyForAttack = 3
        AddSFType(d, "Medium tank", GroupArmour, MoveTracked, 6, 5, 2, 10)
        SetCombat(d, SftTank, New Integer() {30, 30, 30, 30, 30, 0, 0}, 40)
        d.SFTypeObj(SftTank).FuelForAttack = 2
        d.SFTypeObj(SftTank).FuelForAttackDef = 1
        d.SFTypeObj(SftTank).FuelCarry = 20
        d.SFTypeObj(SftTank).OutOfFuelAttack = 0.25
        d.SFTypeObj(SftTank).OutOfFuelDefense = 0.5
        AddSFType(d, "Staff", GroupHQ, MoveWheeled, 1, 50, 0, 1)
        SetCombat(d, SftStaff, New Integer() {2, 2, 1, 2, 2, 0, 0}, 10)
        d.SFTypeObj(SftStaff).StaffPts = 10
        d.SFTypeObj(SftStaff).StaffCombatMod = 0.1
        d.SFTypeObj(SftStaff).CarryCap = 50
        d.SFTypeObj(SftStaff).SupplyCarry = 200
        AddSFType(d, "Combat engineers", GroupEngineer, MoveFoot, 2, 80, 1, 1)
        SetCombat(d, SftEngineer, New Integer() {15, 15, 10, 15, 15, 0, 0}, 18)
        d.SFTypeObj(SftEngineer).EP = 10
        d.SFTypeObj(SftEngineer).EntrenchPower = 200
        AddSFType(d, "Fighter-bomber", GroupAir, MoveAir, 5, 2, 0, 5)
        SetCombat(d, SftFighterBomber, New Integer() {0, 0, 0, 0, 0, 20, 0}, 15)
        SetArt(d, SftFighterBomber, New Integer() {15, 15, 10, 15, 15, 20, 10})
        d.SFTypeObj(SftFighterBomber).Theater = 2
        d.SFTypeObj(SftFighterBomber).ArtRange = 6
        d.SFTypeObj(SftFighterBomber).FuelForAttack = 5
        AddSFType(d, "Destroyer", GroupNaval, MoveNaval, 20, 200, 0, 100)
        SetCombat(d, SftDestroyer, New Integer() {0, 0, 0, 0, 0, 10, 40}, 60)
        SetArt(d, SftDestroyer, New Integer() {20, 20, 10, 20, 20, 10, 40})
        d.SFTypeObj(SftDestroyer).Theater = 1
        d.SFTypeObj(SftDestroyer).ArtRange = 2
        d.SFTypeObj(SftDestroyer).CarryCap = 500
        ' Runs after all types are added. Every type gets SupplyForAttackDef 1 and
        ' OutOfSupplyDefense 0.5. Zero values become defaults, so artillery keeps its
        ' SupplyForAttack of 3 while the others get 2, and the tank keeps its fuel factors 0.25
        ' and 0.5 while the others get 1.
        For t As Integer = 0 To d.SFTypeCounter
            With d.SFTypeObj(t)
                .SupplyForAttackDef = 1
                If .SupplyForAttack = 0 Then .SupplyForAttack = 2
                If .OutOfFuelAttack = 0 Then .OutOfFuelAttack = 1
                If .OutOfFuelDefense = 0 Then .OutOfFuelDefense = 1
                .OutOfSupplyDefense = 0.5
                ' AIRoleScore(10) copies the type's direct attack against infantry: 20 for rifle
                ' infantry, 30 for tanks, 0 for the fighter-bomber.
                .AIRoleScore(10) = .AttackPower(GroupInfantry)
            End With
        Next
        ' Terrain: tanks attack badly in forest, hills, mountains and towns; infantry defends well in towns.
        d.SFTypeObj(SftTank).CombatModAtt(LtForest) = 0.6
        d.SFTypeObj(SftTank).CombatModAtt(LtHills) = 0.8
        d.SFTypeObj(SftTank).CombatModAtt(LtMountains) = 0.5
        d.SFTypeObj(SftTank).CombatModAtt(LtUrban) = 0.6
        d.SFTypeObj(SftTank).CombatModDef(LtForest) = 0.8
        d.SFTypeObj(SftInfantry).CombatModDef(LtUrban) = 1.25
        d.SFTypeObj(SftInfantry).CombatModDef(LtForest) = 1.1
    End Sub

    Private Sub AddLandscape(ByVal d As DataClass, ByVal name As String, ByVal foot As Integer, ByVal wheeled As Integer, ByVal tracked As Integer, ByVal defence As Integer, ByVal entrench As Integer, ByVal entrenchMax As Integer)
        d.LandscapeTypeCounter += 1
        ReDim Preserve d.LandscapeTypeObj(d.LandscapeTypeCounter)
        Dim lt As New LandscapeTypeClass()
        lt.Name = name
        ' All 100 move types start at 999. Only foot, wheeled and tracked take the arguments, air
        ' gets a flat 10, and naval stays 999 unless a caller sets it afterwards, as for Sea.
        For m As Integer = 0 To 99
            lt.MoveCost(m) = 999
        Next
        lt.MoveCost(MoveFoot) = foot
        lt.MoveCost(MoveWheeled) = wheeled
        lt.MoveCost(MoveTracked) = tracked
        lt.MoveCost(MoveAir) = 10
        lt.TempDefenseBonus = defence
        ' The same entrenchment bonus and maximum apply to every one of the 100 groups.
        For g As Integer = 0 To 99
            lt.DefBonus(g) = entrench
            lt.DefBonusMax(g) = entrenchMax
        Next
        ' SetPictures sizes the sprite arrays from this counter, which gives each landscape one
        ' sprite slot.
        lt.BasicSpriteCounter = 0
        ' Stored at the new last index, which must match the Lt constant of this landscape.
        d.LandscapeTypeObj(d.LandscapeTypeCounter) = lt
    End Sub

    Private Sub AddRoad(ByVal d As DataClass, ByVal name As String, ByVal ep As Integer, ByVal traffic As Integer, ByVal foot As Integer, ByVal wheeled As Integer, ByVal tracked As Integer)
        d.RoadTypeCounter += 1
        ReDim Preserve d.RoadTypeObj(d.RoadTypeCounter)
        Dim rt As New RoadTypeClass()
        rt.Name = name
        rt.EPCost = ep
        rt.trafficPoints = traffic
        ' 999 means the road cannot be used, so only foot, wheeled and tracked units can use these
        ' roads; air and naval cannot.
        For m As Integer = 0 To 99
            rt.MoveCostOverrule(m) = 999
        Next
        rt.MoveCostOverrule(MoveFoot) = foot
        rt.MoveCostOverrule(MoveWheeled) = wheeled
        rt.MoveCostOverrule(MoveTracked) = tracked
        d.RoadTypeObj(d.RoadTypeCounter) = rt
    End Sub

    Private Sub AddRiver(ByVal d As DataClass, ByVal name As String, ByVal foot As Integer, ByVal wheeled As Integer, ByVal tracked As Integer, ByVal attackPenalty As Single, ByVal defence As Integer, ByVal bridgeCost As Single)
        d.RiverTypeCounter += 1
        ReDim Preserve d.RiverTypeObj(d.RiverTypeCounter)
        Dim rt As New RiverTypeClass()
        rt.Name = name
        ' Other move types keep the 0 from the RiverTypeClass constructor, so the river adds
        ' nothing to their movement.
        rt.MovePenalty(MoveFoot) = foot
        rt.MovePenalty(MoveWheeled) = wheeled
        rt.MovePenalty(MoveTracked) = tracked
        For g As Integer = 0 To 99
            ' Air and naval groups keep attack penalty 0; every other group gets the same
            ' fraction, for example 0.5 across the major river.
            If g <> GroupAir And g <> GroupNaval Then rt.AttackPenalty(g) = attackPenalty
        Next
        rt.TempDefenseBonus = defence
        rt.BridgeCostModifier = bridgeCost
        d.RiverTypeObj(d.RiverTypeCounter) = rt
    End Sub

    Private Sub AddLocType(ByVal d As DataClass, ByVal name As String, ByVal structural As Integer, ByVal cityLevel As Integer)
        d.LocTypeCounter += 1
        ReDim Preserve d.LocTypeObj(d.LocTypeCounter)
        d.LocTypeObj(d.LocTypeCounter) = New LocationTypeClass()
        d.LocTypeObj(d.LocTypeCounter).Name = name
        d.LocTypeObj(d.LocTypeCounter).StructuralPts = structural
        d.LocTypeObj(d.LocTypeCounter).cityLevel = cityLevel
    End Sub

    Private Sub AddSFType(ByVal d As DataClass, ByVal name As String, ByVal group As Integer, ByVal moveType As Integer, ByVal power As Integer, ByVal ratio As Integer, ByVal frontage As Integer, ByVal weight As Integer)
        d.SFTypeCounter += 1
        ReDim Preserve d.SFTypeObj(d.SFTypeCounter)
        Dim t As New SFTypeClass()
        t.Name = name
        t.UnitGroup = group
        ' Each troop type reinforces through the slot of its own group.
        t.ReinforcementType = group
        ' ReinfName and ReinfRatio are grown to the highest group seen so far, and Preserve keeps
        ' the names already set. Here the groups arrive in the order 0 to 6, so each call grows
        ' them by one.
        If group > d.ReinfCounter Then
            d.ReinfCounter = group
            ReDim Preserve d.ReinfName(group), d.ReinfRatio(group)
        End If
        ' Slots added by the Preserve resize start as Nothing, hence the test. The first type
        ' added to a group names its slot: "Rifle infantry" for group 0.
        If IsNothing(d.ReinfName(group)) OrElse d.ReinfName(group) = "" Then d.ReinfName(group) = name
        t.MoveType = moveType
        t.PowerPts = power
        t.Ratio = ratio
        t.Frontage = frontage
        t.Weight = weight
        t.Attacks = 1
        ' Each type is its own model, using its own index.
        t.ModelID = d.SFTypeCounter
        t.FigurinesList = New SimpleList
        d.SFTypeObj(d.SFTypeCounter) = t
    End Sub

    ''' <summary>Direct attack values against the groups infantry..naval, and one defence value against every group.</summary>
    Private Sub SetCombat(ByVal d As DataClass, ByVal sft As Integer, ByVal attack() As Integer, ByVal defence As Integer)
        ' Only as many groups as the array holds are set (seven here, groups 0 to 6); higher
        ' groups keep 0. Defence, by contrast, is the same against all 100 groups.
        For g As Integer = 0 To attack.GetUpperBound(0)
            d.SFTypeObj(sft).AttackPower(g) = attack(g)
        Next
        For g As Integer = 0 To 99
            d.SFTypeObj(sft).DefensePower(g) = defence
        Next
    End Sub

    Private Sub SetArt(ByVal d As DataClass, ByVal sft As Integer, ByVal attack() As Integer)
        ' Groups beyond the given array keep 0.
        For g As Integer = 0 To attack.GetUpperBound(0)
            d.SFTypeObj(sft).AttackArt(g) = attack(g)
        Next
    End Sub

    Private Sub SetRegimes(ByVal d As DataClass)
        For p As Integer = 0 To 1
            ' People 0 is Westlanders and people 1 is Eastmarkers; regime r uses people r below.
            d.PeopleCounter += 1
            ReDim Preserve d.PeopleObj(d.PeopleCounter)
            d.PeopleObj(d.PeopleCounter) = New PeopleClass()
            d.PeopleObj(d.PeopleCounter).Name = If(p = 0, "Westlanders", "Eastmarkers")
        Next
        d.AddRegime()
        d.AddRegime()
        For r As Integer = 0 To 1
            With d.RegimeObj(r)
                .Name = If(r = 0, "Westland", "Eastmark")
                .People = r
                .AI = (r = 1)
                .ResPts = 50
                .ProdBonus = 100
                .RegimeRel(r) = 2
                .RegimeRel(1 - r) = 0
                .Red = If(r = 0, 60, 160)
                .Green = If(r = 0, 90, 50)
                .Blue = If(r = 0, 160, 40)
                .Red2 = 255
                .Green2 = 255
                .Blue2 = 255
                ' The third colour is half the main one by integer division. Westland's 60, 90,
                ' 160 becomes 30, 45, 80.
                .Red3 = .Red \ 2
                .Green3 = .Green \ 2
                .Blue3 = .Blue \ 2
                .Red4 = 230
                .Green4 = 230
                .Blue4 = 230
                ' Both AI matrices are sized from map 0's dimensions, so SetRegimes needs the map
                ' that the DataClass constructor creates.
                .AIVP(0) = New MapMatrix2(d.MapObj(0).MapWidth, d.MapObj(0).MapHeight)
                ReDim .LisPoints(d.MapObj(0).MapWidth, d.MapObj(0).MapHeight, 6)
            End With
        Next
    End Sub

    Private Sub SetMap(ByVal game As GameClass, ByVal d As DataClass)
        Dim map As MapClass = d.MapObj(0)
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                Dim h As HexClass = map.HexObj(x, y)
                ' Sea covers all of row 0, row 1 where x is up to 6 or from 14 on, and row 2 where
                ' x is up to 3. These hexes get no regime here. All land with x up to 9 goes to
                ' Westland and the rest to Eastmark.
                If y = 0 Or (y = 1 And (x <= 6 Or x >= 14)) Or (y = 2 And x <= 3) Then
                    h.LandscapeType = LtSea
                Else
                    h.LandscapeType = LtPlains
                    h.Regime = If(x <= 9, 0, 1)
                End If
            Next
        Next
        ' Each pair is {x, y}. These run after the loop, so they overwrite the plains set there.
        For Each c As Integer() In {New Integer() {4, 8}, New Integer() {5, 8}, New Integer() {5, 9}, New Integer() {13, 10}, New Integer() {14, 10}, New Integer() {14, 11}}
            map.HexObj(c(0), c(1)).LandscapeType = LtForest
        Next
        For Each c As Integer() In {New Integer() {7, 12}, New Integer() {8, 12}, New Integer() {12, 3}, New Integer() {12, 4}}
            map.HexObj(c(0), c(1)).LandscapeType = LtHills
        Next
        For Each c As Integer() In {New Integer() {9, 14}, New Integer() {10, 14}, New Integer() {10, 15}}
            map.HexObj(c(0), c(1)).LandscapeType = LtMountains
        Next

        ' Towns: cities are supply sources, depots supply bases (in Location2).
        AddPlace(d, 3, 3, LocCity, "Westport", 10, False)
        AddPlace(d, 7, 9, LocTown, "Millbrook", 5, False)
        AddPlace(d, 6, 5, LocSupplyBase, "Depot West", 0, True)
        AddPlace(d, 2, 8, LocAirfield, "Westport Airfield", 0, False)
        AddPlace(d, 16, 5, LocCity, "Eastholm", 10, False)
        AddPlace(d, 12, 9, LocTown, "Redford", 5, False)
        AddPlace(d, 14, 5, LocSupplyBase, "Depot East", 0, True)
        AddPlace(d, 17, 9, LocAirfield, "Eastholm Airfield", 0, False)

        ' Roads: Westport to Eastholm along row 5, and north-south spurs to the towns.
        For y As Integer = 3 To 4
            ' Road type 0 (major) from Westport at 3,3 down to 3,5, where the row-5 road begins.
            Link(game, d, 3, y, 3, y + 1, 0, -1)
        Next
        For x As Integer = 3 To 15
            ' x runs from 3 to 15 and each link reaches x + 1, so the road covers columns 3 to 16
            ' and ends at Eastholm (16,5).
            Link(game, d, x, 5, x + 1, 5, 0, -1)
        Next
        For y As Integer = 5 To 8
            ' Road type 1 (minor) spurs from row 5 down to row 9: to Millbrook at 7,9 and Redford
            ' at 12,9.
            Link(game, d, 7, y, 7, y + 1, 1, -1)
            Link(game, d, 12, y, 12, y + 1, 1, -1)
        Next

        ' The major river between columns 9 and 10 from row 1 to row 9; a minor one between rows 11 and 12 in the west.
        For ya As Integer = 1 To 9
            For yb As Integer = 1 To 9
                ' Every pair of rows is tried, and Link does nothing unless the two hexes are
                ' neighbours. Only hexes that touch across the column 9 to 10 boundary receive
                ' river type 1; for example, 9,1 and 10,9 are skipped.
                Link(game, d, 9, ya, 10, yb, -1, 1)
            Next
        Next
        For xa As Integer = 2 To 6
            For xb As Integer = 2 To 6
                ' The same approach with river type 0 between rows 11 and 12, for columns 2 to 6.
                Link(game, d, xa, 11, xb, 12, -1, 0)
            Next
        Next
        ' The bridge carries the road over the major river.
        Dim s1 As Integer = game.HandyFunctionsObj.HexFacing(9, 5, 0, 10, 5, 0) - 1
        Dim s2 As Integer = game.HandyFunctionsObj.HexFacing(10, 5, 0, 9, 5, 0) - 1
        map.HexObj(9, 5).Bridge(s1) = True
        map.HexObj(10, 5).Bridge(s2) = True
    End Sub

    ''' <summary>Puts a road and/or river type (-1 none) on the hexside between two hexes, when they are neighbours.</summary>
    Private Sub Link(ByVal game As GameClass, ByVal d As DataClass, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal road As Integer, ByVal river As Integer)
        Dim s1 As Integer = game.HandyFunctionsObj.HexFacing(x1, y1, 0, x2, y2, 0)
        ' A facing below 1 means the hexes share no side, and nothing is set.
        If s1 < 1 Then Exit Sub
        ' The reverse facing is the same hexside seen from the second hex. Both hexes store the
        ' road or river, so either hex reads it.
        Dim s2 As Integer = game.HandyFunctionsObj.HexFacing(x2, y2, 0, x1, y1, 0)
        If road > -1 Then
            d.MapObj(0).HexObj(x1, y1).RoadType(s1 - 1) = road
            d.MapObj(0).HexObj(x2, y2).RoadType(s2 - 1) = road
        End If
        If river > -1 Then
            d.MapObj(0).HexObj(x1, y1).RiverType(s1 - 1) = river
            d.MapObj(0).HexObj(x2, y2).RiverType(s2 - 1) = river
        End If
    End Sub

    Private Sub AddPlace(ByVal d As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal locType As Integer, ByVal name As String, ByVal vp As Integer, ByVal supplyBase As Boolean)
        Dim h As HexClass = d.MapObj(0).HexObj(x, y)
        ' AddLoc's new location is read back at LocCounter right after the call.
        d.AddLoc(x, y, 0)
        With d.LocObj(d.LocCounter)
            .Type = locType
            .Name = name
            .People = h.Regime
            .StructuralPts = d.LocTypeObj(locType).StructuralPts
            .startTurnStructuralPts = .StructuralPts
            ' Half of the type's maximum supply and fuel: a city starts with 2500 supply and 1000
            ' fuel, a town with 0 of each.
            .supply = d.LocTypeObj(locType).maxSupply \ 2
            .fuel = d.LocTypeObj(locType).maxFuel \ 2
            .items = New ItemList
        End With
        If supplyBase Then
            ' Supply bases go in Location2, leaving Location and the hex name free; the SUPPLY
            ' BASE section of the right side bar reads Location2.
            h.Location2 = d.LocCounter
        Else
            h.Location = d.LocCounter
            h.Name = name
        End If
        If locType = LocCity Or locType = LocTown Then h.LandscapeType = LtUrban
        ' VP is set for every place, 0 included; only cities (10) and towns (5) carry points.
        h.VP = vp
    End Sub

    Private Sub SetCards(ByVal d As DataClass)
        ' Cards are appended as indexes 0 to 3. Regimes hold cards 0 and 1 below, and AddUnit
        ' gives HQ hands cards 2 and 3.
        AddCard(d, "Rally", "A unit regains its readiness.", 1, 10, True)
        AddCard(d, "Air reconnaissance", "Reveals the enemy around a hex.", 1, 5, False)
        AddCard(d, "Artillery barrage", "The HQ's guns fire on an enemy unit.", 2, -1, True)
        AddCard(d, "Forced march", "A unit gets extra action points.", 2, 5, True)
        For r As Integer = 0 To 1
            ' ActionCardCounter is a last index, so 1 means two cards.
            d.RegimeObj(r).ActionCardCounter = 1
            ReDim d.RegimeObj(r).ActionCard(1)
            d.RegimeObj(r).ActionCard(0) = 0
            d.RegimeObj(r).ActionCard(1) = 1
        Next
    End Sub

    Private Sub AddCard(ByVal d As DataClass, ByVal title As String, ByVal text As String, ByVal category As Integer, ByVal ppCost As Integer, ByVal unitSelect As Boolean)
        d.ActionCardCounter += 1
        ReDim Preserve d.ActionCardObj(d.ActionCardCounter)
        d.ActionCardObj(d.ActionCardCounter) = New ActionCardClass()
        With d.ActionCardObj(d.ActionCardCounter)
            .Title = title
            .Text = text
            .MouseOver = text
            .Category = category
            ' The colour scheme follows the category number.
            .ColorScheme = category
            .PPCost = ppCost
            .UnitSelect = unitSelect
        End With
    End Sub

    Private Sub SetUnits(ByVal d As DataClass)
        ' Westland: 1st Army above I Corps; air and fleet under the army.
        Dim army As Integer = AddUnit(d, 0, 4, 5, "1st Army", -1, 6, "1 Army", "Gen. Arne Halvorsen", SftStaff, 3)
        Dim corps As Integer = AddUnit(d, 0, 7, 6, "I Corps", army, 5, "I Corps", "Lt.Gen. Bram Voss", SftStaff, 2)
        AddUnit(d, 0, 9, 4, "1st Infantry Division", corps, 1, "1 Inf", "", SftInfantry, 12)
        AddUnit(d, 0, 9, 11, "2nd Infantry Division", corps, 1, "2 Inf", "", SftInfantry, 12)
        ' Two divisions share hex 9,11, so that hex shows two units in the side bar's UNITS IN HEX
        ' list.
        AddUnit(d, 0, 9, 11, "3rd Armoured Brigade", corps, 1, "3 Arm", "", SftTank, 6)
        AddUnit(d, 0, 8, 5, "1st Artillery Regiment", corps, 1, "1 Art", "", SftArtillery, 8)
        AddUnit(d, 0, 8, 6, "1st Engineer Battalion", corps, 1, "1 Eng", "", SftEngineer, 6)
        AddUnit(d, 0, 2, 8, "1st Air Group", army, 1, "1 Air", "", SftFighterBomber, 8)
        AddUnit(d, 0, 2, 1, "1st Fleet", army, 1, "1 Flt", "", SftDestroyer, 3)
        ' Eastmark: Eastern Army above Guards Corps.
        army = AddUnit(d, 1, 15, 5, "Eastern Army", -1, 6, "E Army", "Gen. Ivo Marek", SftStaff, 3)
        corps = AddUnit(d, 1, 13, 7, "Guards Corps", army, 5, "G Corps", "Lt.Gen. Oren Kral", SftStaff, 2)
        AddUnit(d, 1, 10, 4, "10th Rifle Division", corps, 1, "10 Rif", "", SftInfantry, 12)
        AddUnit(d, 1, 10, 11, "11th Rifle Division", corps, 1, "11 Rif", "", SftInfantry, 12)
        AddUnit(d, 1, 11, 12, "12th Tank Brigade", corps, 1, "12 Tk", "", SftTank, 6)
        AddUnit(d, 1, 11, 5, "10th Artillery Regiment", corps, 1, "10 Art", "", SftArtillery, 8)
        AddUnit(d, 1, 12, 6, "10th Engineer Battalion", corps, 1, "10 Eng", "", SftEngineer, 6)
        AddUnit(d, 1, 17, 9, "Eastern Air Group", army, 1, "E Air", "", SftFighterBomber, 8)
        AddUnit(d, 1, 15, 1, "Eastern Flotilla", army, 1, "E Flt", "", SftDestroyer, 3)
    End Sub

    ''' <summary>Adds a unit with one sub-formation and its historical unit (an HQ when hisType is 5 or more, with an officer and a hand of cards); returns the unit number.</summary>
    Private Function AddUnit(ByVal d As DataClass, ByVal regime As Integer, ByVal x As Integer, ByVal y As Integer, ByVal name As String, ByVal hq As Integer, ByVal hisType As Integer, ByVal counterString As String, ByVal commander As String, ByVal sfType As Integer, ByVal qty As Integer) As Integer
        d.AddHistoricalUnit()
        With d.HistoricalUnitObj(d.HistoricalUnitCounter)
            .Name = name
            .CounterString = counterString
            .Type = hisType
            .People = regime
            .TempRegime = regime
            .CommanderName = commander
            .StartSize = qty
            ' Only HQs get staff size, PP, combat modifier, a hand of cards 2 and 3, and a deck of
            ' the same two cards at chance 20 each.
            If hisType >= 5 Then
                .StaffSize = qty
                .PP = 10
                .CombatMod = 10
                ' A last index: 1 means two cards, which matches the side bar's loop from 0 to
                ' HandCardCounter.
                .HandCardCounter = 1
                ReDim .HandCard(1)
                .HandCard(0) = 2
                .HandCard(1) = 3
                .DeckCardCounter = 1
                ReDim .DeckCard(1)
                ReDim .DeckChance(1)
                .DeckCard(0) = 2
                .DeckCard(1) = 3
                .DeckChance(0) = 20
                .DeckChance(1) = 20
            End If
        End With

        d.UnitCounter += 1
        ReDim Preserve d.UnitObj(d.UnitCounter)
        Dim u As New UnitClass()
        u.X = x
        u.Y = y
        u.Map = 0
        u.Regime = regime
        u.Name = name
        u.HQ = hq
        u.IsHQ = hisType >= 5
        If u.IsHQ Then
            ' An HQ's colour marks its delegation area.
            u.Red = 80 + (d.UnitCounter * 70) Mod 176
            u.Green = 80 + (d.UnitCounter * 130) Mod 176
            u.Blue = 80 + (d.UnitCounter * 50) Mod 176
        End If
        u.Historical = d.HistoricalUnitCounter
        ' AIid is set to the unit's own index.
        u.AIid = d.UnitCounter
        u.Supply = 100
        u.Fuel = 100
        u.items = New ItemList
        d.UnitObj(d.UnitCounter) = u

        ' Each unit gets exactly one sub-formation. It is appended to the global list and attached
        ' to the unit by index.
        d.SFCounter += 1
        ReDim Preserve d.SFObj(d.SFCounter)
        Dim sf As New SFClass()
        sf.Type = sfType
        sf.Qty = qty
        sf.People = regime
        sf.Ap = 100
        sf.Rdn = 100
        sf.Xp = 20
        sf.Mor = 80
        sf.BaseMor = 80
        sf.Vigor = 100
        ' EP is copied from the type: 10 for engineers and 0 for every other type.
        sf.EP = d.SFTypeObj(sfType).EP
        d.SFObj(d.SFCounter) = sf
        u.AddSF(d.SFCounter)

        ' Registering the unit in its hex's list is what makes it appear in UNITS IN HEX.
        d.MapObj(0).HexObj(x, y).AddUnitList(d.UnitCounter)
        Return d.UnitCounter
    End Function

    ''' <summary>Gives every picture id of the data a blank placeholder sprite of this run (art is not shipped).</summary>
    Public Sub SetPictures(ByVal d As DataClass)
        For i As Integer = 0 To d.LandscapeTypeCounter
            With d.LandscapeTypeObj(i)
                ' Max(0, ...) guarantees at least one sprite slot even if the counter is -1.
                Dim n As Integer = Math.Max(0, .BasicSpriteCounter)
                ReDim .BasicSpriteID(n)
                ReDim .BasicPicID(n)
                ReDim .SidewaysSPriteID1(n)
                ReDim .SidewaysSPriteID2(n)
                ReDim .SidewaysSPriteID3(n)
                For s As Integer = 0 To n
                    ' The name includes the landscape, so each type gets its own tinted hex. Names
                    ' such as "landscapepic" or "sideways" are cached once, so all types share
                    ' those sprites.
                    .BasicSpriteID(s) = Sprite("hex_" & .Name.ToLower, 128, 96, LandColour(i))
                    .BasicPicID(s) = Sprite("landscapepic", 128, 96)
                    .SidewaysSPriteID1(s) = Sprite("sideways", 140, 80)
                    .SidewaysSPriteID2(s) = Sprite("sideways", 140, 80)
                    .SidewaysSPriteID3(s) = Sprite("sideways", 140, 80)
                Next
            End With
        Next
        For r As Integer = 0 To d.RegimeCounter
            d.RegimeObj(r).NationalIconSprite = Sprite("flag", 30, 20)
            d.RegimeObj(r).RoundelIconSprite = Sprite("roundel", 32, 32)
            d.RegimeObj(r).HQSpriteNr = Sprite("hqsymbol", 38, 38)
        Next
        For p As Integer = 0 To d.PeopleCounter
            With d.PeopleObj(p)
                .SidewaysSpriteID = Sprite("sideways", 140, 80)
                .SidewaysSpriteID2 = Sprite("sideways", 140, 80)
                .SidewaysSpriteID3 = Sprite("sideways", 140, 80)
                .SidewaysSpriteID4 = Sprite("sideways", 140, 80)
                .NationalSpriteID = Sprite("flag", 30, 20)
            End With
        Next
        For t As Integer = 0 To d.SFTypeCounter
            With d.SFTypeObj(t)
                .PicSpriteID = Sprite("troops", 140, 80)
                .SidewaysSpriteID = Sprite("sideways", 140, 80)
                .SymbolSpriteID = Sprite("symbol", 38, 38)
                .SymbolSprite2ID = Sprite("symbol", 38, 38)
                .SymbolColBigSpriteID = Sprite("symbolbig", 76, 76)
                .SymbolColBigSprite2ID = Sprite("symbolbig", 76, 76)
            End With
        Next
        For h As Integer = 0 To d.HistoricalUnitCounter
            ' Only historical units with a commander name get a portrait; here that is the two
            ' armies and the two corps.
            If d.HistoricalUnitObj(h).CommanderName <> "" Then d.HistoricalUnitObj(h).CommanderSpriteID = Sprite("portrait", 100, 120)
        Next
        For i As Integer = 0 To d.SmallPicCounter
            ' Only small picture 0 exists, given by SetTypes.
            d.SmallPicNr(i) = Sprite("smallpic", 640, 96)
        Next
    End Sub

    ''' <summary>A plain colour per landscape type, so that land and sea tell apart without art.</summary>
    Private Function LandColour(ByVal lt As Integer) As Color
        Select Case lt
            Case LtSea : Return Color.FromArgb(255, 70, 110, 170)
            Case LtForest : Return Color.FromArgb(255, 70, 120, 60)
            Case LtHills : Return Color.FromArgb(255, 160, 140, 100)
            Case LtMountains : Return Color.FromArgb(255, 130, 120, 110)
            Case LtUrban : Return Color.FromArgb(255, 150, 150, 150)
        End Select
        ' Any type without a case, Plains here, gets this default green.
        Return Color.FromArgb(255, 150, 170, 100)
    End Function

    Private Function Sprite(ByVal name As String, ByVal w As Integer, ByVal h As Integer, Optional ByVal fill As Color = Nothing) As Integer
        ' The first call with a name fixes the sprite's size and fill, and later calls with that
        ' name return the same id whatever w, h and fill they pass. The dictionary lives as long
        ' as the module, so a second sample game in the same run reuses these ids.
        If Not spriteIds.ContainsKey(name) Then spriteIds(name) = BitmapStore.AddFile("graphics/sample/" & name & ".png", w, h, False, fill)
        Return spriteIds(name)
    End Function
End Module
