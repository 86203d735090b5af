' Stand-in for the script hook's enumerations, with the members the parts name.
Namespace GTA
    Public Enum GameKey
        MoveForward = 1090 ' the game's numbers
        MoveBackward = 1091
        MoveLeft = 1092
        MoveRight = 1093
        Sprint
        Crouch
        Aim
        Attack
        EnterCar
        Jump
    End Enum
    Public Enum VehicleSeat
        None = -3
        AnyPassengerSeat = -2
        Driver = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum
    Public Enum BlipIcon
        Misc_Destination = 8
        Misc_Waypoint = 8
    End Enum
    Public Enum BlipColor
        White = 0
        Red = 1
        Green = 2
        Blue = 3
        Free = 9
    End Enum
    Public Enum BlipDisplay
        Hidden = 0
        MapOnly = 1
        ArrowOnly = 2
        ArrowAndMap = 3
    End Enum
    Public Enum ExplosionType
        [Default] = 0
        Molotov = 1
        Rocket = 2
    End Enum
    Public Enum TextAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum
    Public Enum FontScaling
        Pixel = 0
        FontSize = 1
        ScreenUnits = 2
    End Enum
    Public Enum FontEffect
        None = 0
        Shadow = 1
        Edge = 2
    End Enum
    Public Enum AnimationFlags
        None = 0
        Unknown01 = 1
        Unknown05 = 16
    End Enum
    Public Enum PedType
        Player1 = 0
        PlayerNetwork = 1
        CivMale = 4
        CivFemale = 5
        Cop = 6
    End Enum
    Public Enum Bone
        Root = 0
        Head = 1205
        RightHand = 1232
        LeftHand = 1219
    End Enum
    Public Enum GroundType
        Closest = 0
        Highest = 1
        Lowest = 2
    End Enum
    Public Enum Weapon
        Unarmed = 0
        Melee_BaseballBat = 1
        Thrown_Grenade = 4
        Handgun_Glock = 7
        Handgun_DesertEagle = 9
        Shotgun_Basic = 10
        SMG_Uzi = 12
        Rifle_AK47 = 14
        Rifle_M4 = 15
        Heavy_RocketLauncher = 18
        Heavy_Minigun = 20
    End Enum
    ''' <summary>Car colours by name (the stand-in numbers them in alphabetical order).</summary>
    Public Enum ColorIndex
        AgateGreen = 0
        AlabasterSolid = 1
        AntelopeBeige = 2
        AnthraciteGrayPoly = 3
        ArcticPearl = 4
        ArcticWhite = 5
        AscotGray = 6
        BisqueFrostPoly = 7
        BistonBrownPoly = 8
        Black = 9
        BlackPoly = 10
        BlazeRed = 11
        Blue = 12
        BrightBluePoly = 13
        BrightBluePoly2 = 14
        BrightBluePoly3 = 15
        BrightRed = 16
        BrightRed2 = 17
        BrilliantRedPoly = 18
        BrilliantRedPoly2 = 19
        CabernetRedPoly = 20
        CherryRed = 21
        ClassicRed = 22
        ClearCrystalBlueFrostPoly = 23
        ConcordBluePoly = 24
        CopperBeige = 25
        CrystalBluePoly = 26
        CurrantBluePoly = 27
        CurrantRedPoly = 28
        CurrantRedSolid = 29
        DarkBeechwoodPoly = 30
        DarkGreenPoly = 31
        DarkSablePoly = 32
        DarkSapphireBluePoly = 33
        DarkTitaniumPoly = 34
        DeepJewelGreen = 35
        DesertRed = 36
        DesertRed2 = 37
        DesertTaupePoly = 38
        DiamondBluePoly = 39
        ElectricCurrantRedPoly = 40
        Flax = 41
        FormulaRed = 42
        FrostWhite = 43
        GarnetRedPoly = 44
        GracefulRedMica = 45
        GrayPoly = 46
        Green = 47
        Green2 = 48
        GunMetalPoly = 49
        HarborBluePoly = 50
        HoneyBeigePoly = 51
        Hoods = 52
        JasperGreenPoly = 53
        LammyOrange = 54
        LammyYellow = 55
        LightBeechwoodPoly = 56
        LightBlueGrey = 57
        LightChampagnePoly = 58
        LightCrystalBluePoly = 59
        LightDriftwoodPoly = 60
        LightIvory = 61
        LightSapphireBluePoly = 62
        LightSapphireBluePoly2 = 63
        LightTitaniumPoly = 64
        MalachitePoly = 65
        MarinerBlue = 66
        MediumBeechwoodPoly = 67
        MediumCabernetSolid = 68
        MediumFlax = 69
        MediumGarnetRedPoly = 70
        MediumGrayPoly = 71
        MediumGrayPoly2 = 72
        MediumMauiBluePoly = 73
        MediumRedSolid = 74
        MediumSandalwoodPoly = 75
        MediumSapphireBlueFiremist = 76
        MediumSapphireBluePoly = 77
        MellowBurgundy = 78
        MidnightBlue = 79
        NassauBluePoly = 80
        NauticalBluePoly = 81
        OxfordWhiteSolid = 82
        PastelAlabaster = 83
        PastelAlabasterSolid = 84
        PetrolBlueGreenPoly = 85
        PewterGrayPoly = 86
        PoliceCarBlue = 87
        PoliceWhite = 88
        PorcelainSilverPoly = 89
        PuebloBeige = 90
        RaceYellowSolid = 91
        RioRed = 92
        SandalwoodFrostPoly = 93
        SaxonyBluePoly = 94
        SeafoamPoly = 95
        SeafoamPoly2 = 96
        SecuricorDarkGreen = 97
        SecuricorDarkGreen2 = 98
        SecuricorLightGray = 99
        ShadowSilverPoly = 100
        SilverPoly = 101
        SilverStonePoly = 102
        SilverStonePoly2 = 103
        SlateGray = 104
        SmokeSilverPoly = 105
        SpinnakerBlueSolid = 106
        SteelBluePoly = 107
        SteelGrayPoly = 108
        SteelGrayPoly2 = 109
        StrikingBlue = 110
        SurfBlue = 111
        TaxiYellow = 112
        TaxiYellow2 = 113
        TempleCurtainPurple = 114
        TitaniumFrostPoly = 115
        TorchRed = 117
        TorinoRedPearl = 118
        TurismoRed = 119
        TwilightBluePoly = 120
        TwilightBluePoly2 = 121
        UltraBluePoly = 122
        VermilionSolid = 123
        VeryRed = 124
        VeryWhite = 125
    End Enum
End Namespace
