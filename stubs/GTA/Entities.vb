' Stand-in for the game's script host (nothing is rendered; it records): entities (peds, vehicles,
' props) with the plain state the script reads back.
Imports GTA.Math
Imports GTA.Native

Namespace GTA

    Friend Class AnimState
        Public Dict As String
        Public Name As String
        Public Time As Single
        Public Speed As Single = 1
        Public Flags As Integer
    End Class

    Public MustInherit Class Entity
        Private ReadOnly mHandle As Integer
        Private mPosition As Vector3
        Private mHeading As Single
        Private mDeleted As Boolean

        Friend AttachedTo As Entity
        Friend AttachOffset As Vector3
        Friend AttachRotation As Vector3
        Friend ReadOnly Anims As New Dictionary(Of String, AnimState)(StringComparer.OrdinalIgnoreCase)

        Protected Sub New(model As Model, position As Vector3)
            Me.Model = model
            mPosition = position
            mHandle = Engine.Register(Me)
        End Sub

        Public ReadOnly Property Handle As Integer
            Get
                Return mHandle
            End Get
        End Property

        Public ReadOnly Property Model As Model

        Public Property Position As Vector3
            Get
                Return mPosition
            End Get
            Set(value As Vector3)
                mPosition = value
            End Set
        End Property

        Public Property Velocity As Vector3

        ''' <summary>Degrees in [0, 360); 0 faces +Y (north), growing counter-clockwise.</summary>
        Public Property Heading As Single
            Get
                Return mHeading
            End Get
            Set(value As Single)
                Dim h = value Mod 360.0F
                If h < 0 Then h += 360.0F
                mHeading = h
            End Set
        End Property

        ''' <summary>
        ''' Pitch and roll always read 0 in this stub, where the game reports the entity's full
        ''' rotation.
        ''' </summary>
        Public ReadOnly Property Rotation As Vector3
            Get
                Return New Vector3(0, 0, mHeading)
            End Get
        End Property

        Public Property Health As Integer = 100
        Public Property MaxHealth As Integer = 100
        Public Property IsVisible As Boolean = True
        Public Property Alpha As Integer = 255
        Public Property FreezePosition As Boolean

        Public Sub ResetAlpha()
            Alpha = 255
        End Sub

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Not IsAlive
            End Get
        End Property

        Public ReadOnly Property IsInAir As Boolean
            Get
                Return mPosition.Z > 0.05F AndAlso AttachedTo Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Always False in this stub; the game reports whether the entity is actually in water.
        ''' </summary>
        Public ReadOnly Property IsInWater As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function Exists() As Boolean
            Return Not mDeleted
        End Function

        Public Sub Delete()
            mDeleted = True
            AttachedTo = Nothing
        End Sub

        ''' <summary>
        ''' The bone index and the X and Y rotation are ignored in this stub, which pins the entity
        ''' to its parent's position plus the offset, unlike the game, which attaches to the given
        ''' bone.
        ''' </summary>
        Public Sub AttachTo(entity As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
            AttachedTo = entity
            AttachOffset = position
            AttachRotation = rotation
            Velocity = Vector3.Zero
            Follow()
        End Sub

        Public Sub Detach()
            AttachedTo = Nothing
        End Sub

        Public Function IsAttached() As Boolean
            Return AttachedTo IsNot Nothing
        End Function

        Public Function IsAttachedTo(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso AttachedTo Is entity
        End Function

        ''' <summary>An attached entity sits at its parent's position plus the offset.</summary>
        Friend Sub Follow()
            If AttachedTo Is Nothing Then Return
            If AttachedTo.AttachedTo IsNot Nothing AndAlso AttachedTo.AttachedTo IsNot Me Then AttachedTo.Follow()
            mPosition = AttachedTo.Position + AttachOffset
            Heading = AttachedTo.Heading + AttachRotation.Z
        End Sub

        Public Sub ApplyForce(direction As Vector3)
            Velocity += direction
        End Sub

        ''' <summary>
        ''' The rotation is ignored here; the force only adds to the velocity.
        ''' </summary>
        Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
            Velocity += direction
        End Sub

        Private Function RightVector() As Vector3
            Dim r = mHeading * System.Math.PI / 180
            Return New Vector3(CSng(System.Math.Cos(r)), CSng(System.Math.Sin(r)), 0)
        End Function

        Private Function ForwardVector() As Vector3
            Dim r = mHeading * System.Math.PI / 180
            Return New Vector3(CSng(-System.Math.Sin(r)), CSng(System.Math.Cos(r)), 0)
        End Function

        ''' <summary>Offset (X right, Y forward, Z up) turned by the heading, from the position.</summary>
        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            Return mPosition + RightVector() * offset.X + ForwardVector() * offset.Y + New Vector3(0, 0, offset.Z)
        End Function

        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Dim d = worldCoords - mPosition
            Dim r = RightVector(), f = ForwardVector()
            Return New Vector3(d.X * r.X + d.Y * r.Y, d.X * f.X + d.Y * f.Y, d.Z)
        End Function

        Public Function AddBlip() As Blip
            Return New Blip(Me)
        End Function

        Public Function IsTouching(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso entity IsNot Me AndAlso mPosition.DistanceTo(entity.Position) < 1.5F
        End Function

        ''' <summary>
        ''' Anim time is a 0-to-1 phase that grows by dt times speed, so here every clip at speed 1
        ''' runs one second, while in the game the rate depends on the clip's length.
        ''' </summary>
        Friend Sub StepAnims(dt As Single)
            For Each a In Anims.Values.ToArray()
                a.Time += dt * a.Speed
                If a.Time >= 1 Then
                    If (a.Flags And 1) <> 0 Then
                        a.Time -= CSng(System.Math.Floor(a.Time))
                    ElseIf (a.Flags And 2) <> 0 Then
                        a.Time = 1
                    Else
                        Anims.Remove(a.Dict & "|" & a.Name)
                    End If
                End If
            Next
        End Sub

        Friend MustOverride ReadOnly Property Kind As String
    End Class

    Public Class Ped
        Inherits Entity

        Friend LastDamageBone As Integer?
        Friend LastAttacker As Entity
        Friend RagdollUntil As DateTime
        Friend SeeingRange As Single = 100
        Friend HearingRange As Single = 100
        Friend ReadOnly Drawable(11) As Integer
        Friend ReadOnly Texture(11) As Integer
        Friend ReadOnly Palette(11) As Integer
        ''' <summary>Prop anchor -> (drawable, texture).</summary>
        Friend ReadOnly Props As New Dictionary(Of Integer, Integer())

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
            Health = 200
            MaxHealth = 200
            Weapons = New WeaponCollection()
            Task = New Tasks(Me)
        End Sub

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "ped"
            End Get
        End Property

        Public Property CurrentVehicle As Vehicle
        Public ReadOnly Property Weapons As WeaponCollection
        Public ReadOnly Property Task As Tasks
        Public Property Armor As Integer

        Public ReadOnly Property IsShooting As Boolean
            Get
                Return Engine.Held.Contains(24) AndAlso Not Engine.ControlDisabled(24) AndAlso Weapons.Current.Hash <> WeaponHash.Unarmed
            End Get
        End Property

        ''' <summary>
        ''' This and the four flags below are fixed False in this stub, where the game reports the
        ''' ped's actual state.
        ''' </summary>
        Public ReadOnly Property IsReloading As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsGettingIntoAVehicle As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsClimbing As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsVaulting As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsGettingUp As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>The player while the attack control is held.</summary>
        Public ReadOnly Property IsInMeleeCombat As Boolean
            Get
                Return Me Is Engine.ThePlayer.Character AndAlso Engine.Held.Contains(24)
            End Get
        End Property

        Public ReadOnly Property IsRagdoll As Boolean
            Get
                Return DateTime.Now < RagdollUntil
            End Get
        End Property

        Public Property BlockPermanentEvents As Boolean
        Public Property CanSufferCriticalHits As Boolean = True

        ''' <summary>
        ''' Fixed False in this stub, unlike the game, which checks the ped's combat target.
        ''' </summary>
        Public Function IsInCombatAgainst(ped As Ped) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Bones are fixed offsets from the ped here, and any other bone gives the position itself;
        ''' the game returns the bone's real place in the skeleton.
        ''' </summary>
        Public Function GetBoneCoord(bone As Bone) As Vector3
            Select Case bone
                Case Bone.SKEL_Head, Bone.SKEL_Neck_1 : Return GetOffsetInWorldCoords(New Vector3(0, 0, 0.6F))
                Case Bone.SKEL_Spine0, Bone.SKEL_Spine3 : Return GetOffsetInWorldCoords(New Vector3(0, 0, 0.2F))
                Case Bone.SKEL_R_Hand, Bone.SKEL_R_Forearm, Bone.SKEL_R_UpperArm : Return GetOffsetInWorldCoords(New Vector3(0.3F, 0, 0.1F))
                Case Bone.SKEL_L_Hand, Bone.SKEL_L_Forearm, Bone.SKEL_L_UpperArm : Return GetOffsetInWorldCoords(New Vector3(-0.3F, 0, 0.1F))
                Case Bone.SKEL_R_Foot : Return GetOffsetInWorldCoords(New Vector3(0.1F, 0, -0.9F))
                Case Bone.SKEL_L_Foot : Return GetOffsetInWorldCoords(New Vector3(-0.1F, 0, -0.9F))
                Case Bone.MH_R_Knee : Return GetOffsetInWorldCoords(New Vector3(0.1F, 0, -0.5F))
                Case Bone.MH_L_Knee : Return GetOffsetInWorldCoords(New Vector3(-0.1F, 0, -0.5F))
            End Select
            Return Position
        End Function
    End Class

    Public Class Vehicle
        Inherits Entity

        Friend ReadOnly BrokenDoors As New List(Of VehicleDoor)
        Friend ReadOnly SmashedWindows As New List(Of VehicleWindow)

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
            Health = 1000
            MaxHealth = 1000
        End Sub

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "vehicle"
            End Get
        End Property

        Public Sub BreakDoor(door As VehicleDoor)
            BrokenDoors.Add(door)
        End Sub

        Public Sub SmashWindow(window As VehicleWindow)
            SmashedWindows.Add(window)
        End Sub
    End Class

    Public Class Prop
        Inherits Entity

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
        End Sub

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "prop"
            End Get
        End Property
    End Class

    Public Class Tasks
        Private ReadOnly mPed As Ped

        Friend Sub New(ped As Ped)
            mPed = ped
        End Sub

        Public Sub ClearAllImmediately()
            mPed.Anims.Clear()
        End Sub

        Public Sub ClearAll()
            mPed.Anims.Clear()
        End Sub
    End Class

    Public Class Blip
        Friend ReadOnly Owner As Entity

        Friend Sub New(owner As Entity)
            Me.Owner = owner
        End Sub

        Public Property Sprite As BlipSprite
        Public Property Color As BlipColor
        Public Property Scale As Single = 1
        Private mName As String

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
                Recorder.Print("blip """ & value & """ on " & Owner.Handle)
            End Set
        End Property

        Public Function Exists() As Boolean
            Return Owner.Exists()
        End Function
    End Class

    Public Structure Model
        Private ReadOnly mHash As Integer

        Public Sub New(name As String)
            mHash = Engine.ToInt32(CLng(Engine.Joaat(name)))
        End Sub

        Public Sub New(hash As Integer)
            mHash = hash
        End Sub

        Public ReadOnly Property Hash As Integer
            Get
                Return mHash
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return Engine.LoadedModels.Contains(mHash)
            End Get
        End Property

        ''' <summary>
        ''' Loads at once in this stub, so IsLoaded is true right after Request, while the game
        ''' streams the model in over several frames.
        ''' </summary>
        Public Sub Request()
            Engine.LoadedModels.Add(mHash)
        End Sub

        Public Overrides Function ToString() As String
            Return mHash.ToString()
        End Function
    End Structure

End Namespace
