' Stand-in for the game's script host (nothing is rendered; it records): a ped's weapons.

Namespace GTA.Native
    Public Enum WeaponHash As UInteger
        Unarmed = &HA2719263UI
    End Enum
End Namespace

Namespace GTA
    Public Class Weapon
        Friend Owned As Boolean
        Friend ReadOnly Supported As New HashSet(Of UInteger)
        Private ReadOnly mActive As New HashSet(Of UInteger)

        Friend Sub New(hash As GTA.Native.WeaponHash)
            Me.Hash = hash
        End Sub

        Public ReadOnly Property Hash As GTA.Native.WeaponHash

        Public ReadOnly Property Group As WeaponGroup
            Get
                Return GroupOf(Hash)
            End Get
        End Property

        Public ReadOnly Property Model As Model
            Get
                Return New Model(Engine.ToInt32(CLng(CUInt(Hash))))
            End Get
        End Property

        Public Property Ammo As Integer
        Public Property AmmoInClip As Integer

        Public Function IsComponentActive(component As WeaponComponent) As Boolean
            Return mActive.Contains(CUInt(component))
        End Function

        ''' <summary>Only a component the weapon supports can be put on.</summary>
        Public Sub SetComponent(component As WeaponComponent, active As Boolean)
            Dim c = CUInt(component)
            If Not Supported.Contains(c) Then Return
            If active Then mActive.Add(c) Else mActive.Remove(c)
        End Sub

        Private Shared ReadOnly Groups As Dictionary(Of UInteger, WeaponGroup) = MakeGroups()

        Private Shared Function MakeGroups() As Dictionary(Of UInteger, WeaponGroup)
            Dim d As New Dictionary(Of UInteger, WeaponGroup)
            d(Engine.Joaat("WEAPON_UNARMED")) = WeaponGroup.Unarmed
            For Each n In {"KNIFE", "NIGHTSTICK", "HAMMER", "BAT", "CROWBAR", "GOLFCLUB", "BOTTLE", "DAGGER", "HATCHET",
                           "KNUCKLE", "MACHETE", "SWITCHBLADE", "WRENCH", "BATTLEAXE", "POOLCUE", "FLASHLIGHT"}
                d(Engine.Joaat("WEAPON_" & n)) = WeaponGroup.Melee
            Next
            For Each n In {"GRENADE", "STICKYBOMB", "MOLOTOV", "BALL", "SMOKEGRENADE", "BZGAS", "FLARE", "SNOWBALL",
                           "PROXMINE", "PIPEBOMB"}
                d(Engine.Joaat("WEAPON_" & n)) = WeaponGroup.Thrown
            Next
            d(Engine.Joaat("WEAPON_PETROLCAN")) = WeaponGroup.PetrolCan
            Return d
        End Function

        Friend Shared Function GroupOf(hash As GTA.Native.WeaponHash) As WeaponGroup
            Dim g As WeaponGroup
            If Groups.TryGetValue(CUInt(hash), g) Then Return g
            ' Any hash missing from the table counts as a pistol in this stub, whereas the real
            ' property reads the weapon's group from the game.
            Return WeaponGroup.Pistol
        End Function
    End Class

    Public Class WeaponCollection
        Private ReadOnly mWeapons As New Dictionary(Of GTA.Native.WeaponHash, Weapon)
        Private mCurrent As Weapon

        Friend Sub New()
            RemoveAll()
        End Sub

        Public ReadOnly Property Current As Weapon
            Get
                Return mCurrent
            End Get
        End Property

        ''' <summary>The ped's weapon of that hash (an unowned one with no ammo if the ped has none).</summary>
        Default Public ReadOnly Property Item(hash As GTA.Native.WeaponHash) As Weapon
            Get
                Dim w As Weapon = Nothing
                If Not mWeapons.TryGetValue(hash, w) Then
                    w = New Weapon(hash)
                    mWeapons(hash) = w
                End If
                Return w
            End Get
        End Property

        Public Function HasWeapon(hash As GTA.Native.WeaponHash) As Boolean
            Dim w As Weapon = Nothing
            Return mWeapons.TryGetValue(hash, w) AndAlso w.Owned
        End Function

        Public Function [Select](hash As GTA.Native.WeaponHash) As Boolean
            If Not HasWeapon(hash) Then Return False
            mCurrent = mWeapons(hash)
            Return True
        End Function

        Public Function Give(hash As GTA.Native.WeaponHash, ammo As Integer, equipNow As Boolean, isAmmoLoaded As Boolean) As Weapon
            Dim w = Item(hash)
            w.Owned = True
            w.Ammo += ammo
            If isAmmoLoaded Then w.AmmoInClip = w.Ammo
            If equipNow Then mCurrent = w
            Return w
        End Function

        Public Sub RemoveAll()
            mWeapons.Clear()
            mCurrent = Item(GTA.Native.WeaponHash.Unarmed)
            mCurrent.Owned = True
        End Sub
    End Class
End Namespace
