' Stand-in for the game's script host (nothing is rendered; it records): the host's enums.

Namespace GTA

    Public Enum IntersectOptions As Integer
        Everything = -1
        Map = 1
    End Enum

    Public Enum MarkerType As Integer
        UpsideDownCone = 0
    End Enum

    Public Enum Bone As Integer
        SKEL_R_Hand = 57005
        SKEL_L_Hand = 18905
        SKEL_L_Foot = 14201
        SKEL_R_Foot = 52301
        SKEL_Neck_1 = 39317
        MH_R_Knee = 16335
        MH_L_Knee = 46078
        SKEL_Spine0 = 11816
        SKEL_Spine3 = 24818
        SKEL_R_UpperArm = 40269
        SKEL_L_UpperArm = 45509
        SKEL_R_Forearm = 28252
        SKEL_L_Forearm = 61163
        SKEL_Head = 31086
    End Enum

    Public Enum VehicleWindow As Integer
        FrontLeftWindow = 0
        FrontRightWindow = 1
        BackLeftWindow = 2
        BackRightWindow = 3
    End Enum

    ''' <summary>
    ''' Only the front left door is listed here, while the host's enum names every door.
    ''' </summary>
    Public Enum VehicleDoor As Integer
        FrontLeftDoor = 0
    End Enum

    Public Enum WeaponGroup As Integer
        Unarmed = &HA00FC1E4
        Melee = &HD49321D4
        Thrown = &H5C4C5883
        PetrolCan = &H5F1BE07C
        Pistol = &H18D5FA97
    End Enum

    ''' <summary>Weapon attachment ids; the script casts raw numbers to it.</summary>
    Public Enum WeaponComponent As UInteger
        Invalid = &HFFFFFFFFUI
    End Enum

    Public Enum BlipSprite As Integer
        Standard = 1
    End Enum

    Public Enum BlipColor As Integer
        White = 0
    End Enum

End Namespace
