' Stand-in for the game API's enums: the members the scripts, the menus and the host use.
Namespace GTA
    Public Enum BlipSprite
        PersonalVehicleCar = 225
        Boat = 427
    End Enum
    Public Enum BlipColor
        White = 0
        Red = 1
        Yellow = 5
        Purple = 7
    End Enum
    Public Enum VehicleColor
        MetallicBlack = 0
    End Enum
    Public Enum VehicleLockStatus
        None = 0
        Unlocked = 1
        Locked = 2
        CannotBeTriedToEnter = 10
    End Enum
    Public Enum VehicleDoor
        FrontLeftDoor
        FrontRightDoor
        BackLeftDoor
        BackRightDoor
        Hood
        Trunk
    End Enum
    Public Enum VehicleRoofState
        Closed
        Opening
        Opened
        Closing
    End Enum
    Public Enum VehicleMod
        Engine = 11
        Brakes = 12
        Transmission = 13
        Suspension = 15
        Armor = 16
    End Enum
    Public Enum VehicleToggleMod
        Turbo = 18
        XenonHeadlights = 22
    End Enum
    Public Enum VehicleClass
        Compacts
        Sedans
        SUVs
        Coupes
        Muscle
        SportsClassics
        Sports
        Super
        Motorcycles
        OffRoad
        Industrial
        Utility
        Vans
        Cycles
        Boats
    End Enum
    Public Enum CameraShake
        Hand
    End Enum
    Public Enum MarkerType
        VerticalCylinder = 1
    End Enum
    ''' <summary>
    ''' Members here are numbered 0 to 10 in declaration order, which does not follow the game's
    ''' control indices; only the names carry over.
    ''' </summary>
    Public Enum Control
        NextCamera
        Context
        SelectWeaponUnarmed
        SelectWeaponMelee
        VehicleRoof
        ParachuteBrakeLeft
        ParachuteBrakeRight
        FrontendUp
        FrontendDown
        FrontendAccept
        FrontendCancel
    End Enum
    Public Enum Language
        American
        French
        German
        Italian
        Spanish
        Portuguese
        Polish
        Russian
        Korean
        Chinese
        Japanese
        Mexican
    End Enum
End Namespace
