''' <summary>
''' The script's helpers: controls, math, entities, animations, effects, drawing, sounds, the
''' script camera and the saved clothes and weapons of the player.
''' </summary>
Public Module THelper

#Region "Enums"
    ''' <summary>The game's control ids.</summary>
    Public Enum controls
        ''' <summary>
        ''' Each member's value is passed with CInt as the control id to the control natives; most
        ''' helpers below read group 0, and the menu helpers read group 2.
        ''' </summary>
        INPUT_LOOK_LR = 1
        INPUT_LOOK_UD = 2
        INPUT_WEAPON_WHEEL_NEXT = 14
        INPUT_WEAPON_WHEEL_PREV = 15
        INPUT_SELECT_NEXT_WEAPON = 16
        INPUT_SELECT_PREV_WEAPON = 17
        INPUT_SPRINT = 21
        INPUT_JUMP = 22
        INPUT_ATTACK = 24
        INPUT_AIM = 25
        INPUT_LOOK_BEHIND = 26
        INPUT_MOVE_UP_ONLY = 32
        INPUT_MOVE_DOWN_ONLY = 33
        INPUT_MOVE_LEFT_ONLY = 34
        INPUT_MOVE_RIGHT_ONLY = 35
        INPUT_DUCK = 36
        INPUT_SNIPER_ZOOM_IN_ONLY = 40
        INPUT_SNIPER_ZOOM_OUT_ONLY = 41
        INPUT_COVER = 44
        INPUT_TALK = 46
        INPUT_DETONATE = 47
        INPUT_CONTEXT = 51
        INPUT_VEH_SELECT_NEXT_WEAPON = 99
        INPUT_VEH_SELECT_PREV_WEAPON = 100
        INPUT_VEH_FLY_SELECT_NEXT_WEAPON = 115
        INPUT_VEH_FLY_SELECT_PREV_WEAPON = 116
        INPUT_MELEE_ATTACK_LIGHT = 140
        INPUT_MELEE_ATTACK_HEAVY = 141
        INPUT_FRONTEND_ACCEPT = 201
        INPUT_FRONTEND_CANCEL = 202
        INPUT_ATTACK2 = 257
        INPUT_PREV_WEAPON = 261
        INPUT_NEXT_WEAPON = 262
        INPUT_REPLAY_STARTPOINT = 305
        INPUT_REPLAY_TOOLS = 309
    End Enum

    ''' <summary>Flags of an animation task; combined with Or.</summary>
    <Flags>
    Public Enum animFlags
        ''' <summary>
        ''' Members are bit values meant to be combined; for example, [repeat] Or Secondary gives
        ''' 33. anim_playPedAnim passes the combined value with CInt.
        ''' </summary>
        normal = 0
        [repeat] = 1
        endFrame = 2
        unk1_air = 4
        unk2_air = 8
        a16 = 16
        Secondary = 32
        FullAnimDecompose = 64
        PlayInstantly = 128
    End Enum

    ''' <summary>
    ''' Converted with CInt for the explosion-type argument of addExplosion.
    ''' </summary>
    Public Enum TExplosionType
        Car = 7
        Bike = 10
    End Enum

    ''' <summary>
    ''' Passed with CInt as the first argument of ADD_DECAL in addDecal.
    ''' </summary>
    Public Enum TDecalTypes
        bang_concrete_bang = 10000
        bang_concrete_bang2 = 10001
        bang_glass = 10006
        bang_glass2 = 10007
    End Enum

    ''' <summary>
    ''' Passed with CInt to PLAY_PAIN by playPainSound.
    ''' </summary>
    Public Enum TPainType
        pain_punch_1 = 1
        pain_long = 2
        pain_small_fall = 3
    End Enum
#End Region

#Region "Controls"
    ''' <summary>
    ''' Shared with helper_tick: while this is False, that tick disables looking and aiming again
    ''' each frame. toggleCameraControls is the only writer.
    ''' </summary>
    Private cameraControlsEnabled As Boolean = True

    ''' <summary>Held, read even while the control is disabled.</summary>
    Public Function isButtonPressed(c As controls) As Boolean
        ' Uses group 0 and the disabled-control variant, so a control switched off by
        ' toggleControl or helper_tick still reports its state.
        Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, 0, CInt(c))
    End Function

    ''' <summary>Pressed this frame, or released this frame when bReleased is set.</summary>
    Public Function isButtonJustPressed(c As controls, Optional bReleased As Boolean = False) As Boolean
        ' Only one of the two checks runs; with bReleased set, the press edge is not reported.
        If bReleased Then Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_RELEASED, 0, CInt(c))
        Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 0, CInt(c))
    End Function

    ''' <summary>A disable lasts one frame, so it has to be repeated every frame.</summary>
    Public Sub toggleControl(c As controls, enable As Boolean)
        ' A disable must be sent again each frame (helper_tick does this for the camera controls);
        ' an enable takes effect at once.
        If enable Then
            [Function].Call(Hash.ENABLE_CONTROL_ACTION, 0, CInt(c), True)
        Else
            [Function].Call(Hash.DISABLE_CONTROL_ACTION, 0, CInt(c), True)
        End If
    End Sub

    Public Function usingController() As Boolean
        ' Returns the negation of the native's answer for input group 2; no other state is
        ' consulted.
        Return Not [Function].Call(Of Boolean)(Hash._IS_INPUT_DISABLED, 2)
    End Function

    Public Function control_showMenuPressed() As Boolean
        ' Uses group 2 and the disabled variant, so the menu key is seen even while the frontend
        ' controls are disabled.
        Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 2, CInt(controls.INPUT_FRONTEND_CANCEL))
    End Function

    Public Function control_selectMenuItemPressed() As Boolean
        Return [Function].Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, 2, CInt(controls.INPUT_FRONTEND_ACCEPT))
    End Function

    ''' <summary>While off, helper_tick disables looking and aiming every frame.</summary>
    Public Sub toggleCameraControls(enable As Boolean)
        ' The flag is stored first so the next helper_tick sees it. Disabling sends nothing here
        ' and relies on helper_tick, while enabling switches the three controls back on
        ' immediately.
        cameraControlsEnabled = enable
        If enable Then
            toggleControl(controls.INPUT_LOOK_LR, True)
            toggleControl(controls.INPUT_LOOK_UD, True)
            toggleControl(controls.INPUT_AIM, True)
        End If
    End Sub

    Public Function getMouseChange_X(Optional usingGamepad As Boolean = False) As Double
        ' The native's normalised value is scaled by lookScale; for example, 0.05 becomes 0.5 with
        ' a mouse and 1.0 with usingGamepad.
        Return [Function].Call(Of Single)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, CInt(controls.INPUT_LOOK_LR)) * lookScale(usingGamepad)
    End Function

    Public Function getMouseChange_Y(Optional usingGamepad As Boolean = False) As Double
        Return [Function].Call(Of Single)(Hash.GET_DISABLED_CONTROL_NORMAL, 0, CInt(controls.INPUT_LOOK_UD)) * lookScale(usingGamepad)
    End Function

    ''' <summary>
    ''' Gamepad input gets twice the mouse factor: 20 against 10.
    ''' </summary>
    Private Function lookScale(usingGamepad As Boolean) As Double
        If usingGamepad Then Return 20.0
        Return 10.0
    End Function

    Public Function _iskeyPressed(key As Keys) As Boolean
        ' Reads the keyboard key directly, independent of control mapping and of any disabled
        ' control.
        Return Game.IsKeyPressed(key)
    End Function
#End Region

#Region "Math"
    ''' <summary>Heading 0 faces +Y and grows counter-clockwise.</summary>
    Public Function HeadingToDirection(heading As Double) As Vector3
        ' Example: heading 90 gives h = π/2, so the direction is (-1, 0, 0); heading 0 gives (0,
        ' 1, 0).
        Dim h As Double = heading * System.Math.PI / 180.0
        Return New Vector3(CSng(-System.Math.Sin(h)), CSng(System.Math.Cos(h)), 0)
    End Function

    ''' <summary>Degrees in [0, 360).</summary>
    Public Function directionToHeading(dir As Vector3) As Double
        ' Inverse of HeadingToDirection, ignoring Z: (1, 0, 0) gives Atan2(-1, 0) = -90, which is
        ' lifted to 270. The second check catches a sum that rounds up to exactly 360.
        Dim h As Double = System.Math.Atan2(-dir.X, dir.Y) * 180.0 / System.Math.PI
        If h < 0 Then h += 360.0
        If h >= 360.0 Then h -= 360.0
        Return h
    End Function

    ''' <summary>X = pitch and Z = heading, in degrees.</summary>
    Public Function RotationToDirection(rot As Vector3) As Vector3
        Dim z As Double = rot.Z * System.Math.PI / 180.0
        Dim x As Double = rot.X * System.Math.PI / 180.0
        ' Pitch shortens the horizontal part: rot (30, 0, 90) gives c = 0.866 and the direction
        ' (-0.866, 0, 0.5). The result has length 1 for any input.
        Dim c As Double = System.Math.Abs(System.Math.Cos(x))
        Return New Vector3(CSng(-System.Math.Sin(z) * c), CSng(System.Math.Cos(z) * c), CSng(System.Math.Sin(x)))
    End Function
#End Region

#Region "Entities"
    ''' <summary>
    ''' One entry per ped whose ragdolling avoidRagdoll has switched off. endTime is when
    ''' avoidRagdollTick ends the entry, and bRestore says whether ragdolling is switched back on
    ''' then.
    ''' </summary>
    Private Class TNoRagdoll
        Public ped As Ped
        Public endTime As DateTime
        Public bRestore As Boolean
    End Class

    ''' <summary>
    ''' Filled by avoidRagdoll and emptied by avoidRagdollTick; entries are matched by object
    ''' reference, not by handle.
    ''' </summary>
    Private noRagdollList As New List(Of TNoRagdoll)

    ''' <summary>
    ''' A record of an explosion made through addExplosion, with its position and creation time.
    ''' </summary>
    Private Class TOwnExplosion
        Public pos As Vector3
        Public time As DateTime
    End Class

    ''' <summary>
    ''' Entries live about one second: realExplosionInArea prunes older ones before each check.
    ''' </summary>
    Private ownExplosions As New List(Of TOwnExplosion)

    Public Function Exists(e As Entity) As Boolean
        ' Any exception from Exists counts as not existing, so callers can pass Nothing or gone
        ' entities without a guard.
        Try
            Return e IsNot Nothing AndAlso e.Exists()
        Catch
            Return False
        End Try
    End Function

    Public Function isPed(e As Entity) As Boolean
        Return TypeOf e Is Ped
    End Function

    Public Function isVehicle(e As Entity) As Boolean
        Return TypeOf e Is Vehicle
    End Function

    ''' <summary>
    ''' Compares handles, not references, so a different Ped object for the same game entity still
    ''' matches. Nothing entries are skipped, and a Nothing list gives False.
    ''' </summary>
    Public Function pedListContains(list As List(Of Ped), handle As Integer) As Boolean
        If list Is Nothing Then Return False
        For Each p As Ped In list
            If p IsNot Nothing AndAlso p.Handle = handle Then Return True
        Next
        Return False
    End Function

    Public Function blipExists(b As Blip) As Boolean
        Try
            Return b IsNot Nothing AndAlso b.Exists()
        Catch
            Return False
        End Try
    End Function

    Public Function getPedBoneIndex(ped As Ped, boneId As Integer) As Integer
        Return [Function].Call(Of Integer)(Hash.GET_PED_BONE_INDEX, ped, boneId)
    End Function

    ''' <summary>ent1 is attached to the bone boneIndex of ent2.</summary>
    Public Sub attachEntToEnt(ent1 As Entity, ent2 As Entity, vertexIndex As Integer, boneIndex As Integer, pos As Vector3, rot As Vector3,
                              Optional p9 As Boolean = False, Optional useSoftPinning As Boolean = False, Optional collision As Boolean = False,
                              Optional bIsPed As Boolean = False, Optional fixedRot As Boolean = True)
        Try
            If Not Exists(ent1) OrElse Not Exists(ent2) Then Return
            ' The native's argument order differs from this method's: boneIndex comes third, and
            ' vertexIndex goes after bIsPed. Exceptions are swallowed, so a failed attach does
            ' nothing.
            [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY, ent1, ent2, boneIndex, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z,
                            p9, useSoftPinning, collision, bIsPed, vertexIndex, fixedRot)
        Catch
        End Try
    End Sub

    ''' <summary>ent1 (at its bone boneIndex1, offset pos2) hangs from ent2 (bone boneIndex2, offset pos1).</summary>
    Public Sub attachEntToEntPhysically(ent1 As Entity, ent2 As Entity, boneIndex1 As Integer, boneIndex2 As Integer, pos1 As Vector3, pos2 As Vector3, rot As Vector3,
                                        Optional fixedRot As Boolean = True, Optional breakForce As Double = 0, Optional p15 As Boolean = False,
                                        Optional collision As Boolean = False, Optional teleport As Boolean = False, Optional rotOrder As Integer = 0)
        Try
            If Not Exists(ent1) OrElse Not Exists(ent2) Then Return
            ' breakForce is narrowed to Single and the arguments go to the native in this order;
            ' any exception is swallowed.
            [Function].Call(Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY, ent1, ent2, boneIndex1, boneIndex2, pos1.X, pos1.Y, pos1.Z, pos2.X, pos2.Y, pos2.Z,
                            rot.X, rot.Y, rot.Z, CSng(breakForce), fixedRot, p15, collision, teleport, rotOrder)
        Catch
        End Try
    End Sub

    ''' <summary>A spot behind the camera, dist metres away and height metres up, out of the player's sight.</summary>
    Public Function getCreationPos(dist As Integer, height As Integer) As Vector3
        Dim p As Ped = Game.Player.Character
        ' The camera's look direction is flattened to the ground, so height comes only from the
        ' height argument. Example: camera direction (0, 1, 0.3), dist 10, height 2 and the player
        ' at the origin give (0, -10, 2).
        Dim back As Vector3 = GameplayCamera.Direction
        back.Z = 0
        ' A camera looking straight down or up leaves no horizontal part, so the player's heading
        ' is used instead and Normalize never gets a zero vector.
        If back.Length() = 0 Then back = HeadingToDirection(p.Heading)
        back = Vector3.Normalize(back)
        Return p.Position - back * CSng(dist) + Vector3.WorldUp * CSng(height)
    End Function

    Public Sub setEntityProofs(ent As Entity, bulletProof As Boolean, fireProof As Boolean, explosionProof As Boolean, collisionProof As Boolean,
                               meleeProof As Boolean, steamProof As Boolean, p7 As Boolean, drownProof As Boolean)
        If Not Exists(ent) Then Return
        ' Every flag is forwarded as given, so a False here clears that proof; entities that don't
        ' exist are ignored.
        [Function].Call(Hash.SET_ENTITY_PROOFS, ent, bulletProof, fireProof, explosionProof, collisionProof, meleeProof, steamProof, p7, drownProof)
    End Sub

    ''' <summary>
    ''' The ped cannot ragdoll for ms from now (bExtendOnly keeps a later end already set).
    ''' avoidRagdollTick gives it back when the time is over, unless bRestore is off.
    ''' </summary>
    Public Sub avoidRagdoll(ped As Ped, ms As Integer, Optional bExtendOnly As Boolean = False, Optional bRestore As Boolean = True)
        If Not Exists(ped) Then Return
        ' Example: an entry ending in 3000 ms and a call with ms 1000 keep the 3000 ms end when
        ' bExtendOnly is True, but shorten it to 1000 ms when it is False. bRestore always takes
        ' the latest call's value.
        Dim endTime As DateTime = Now.AddMilliseconds(ms)
        Dim item As TNoRagdoll = Nothing
        For Each nr As TNoRagdoll In noRagdollList
            If nr.ped Is ped Then
                item = nr
                Exit For
            End If
        Next
        If item Is Nothing Then
            item = New TNoRagdoll With {.ped = ped, .endTime = endTime}
            noRagdollList.Add(item)
        ElseIf Not bExtendOnly OrElse endTime > item.endTime Then
            item.endTime = endTime
        End If
        item.bRestore = bRestore
        ' Sent on every call, even when only the end time changed, so the ped stays unable to
        ' ragdoll.
        [Function].Call(Hash.SET_PED_CAN_RAGDOLL, ped, False)
    End Sub

    Public Sub avoidRagdollTick()
        ' Walks backwards so RemoveAt does not shift entries still to be visited. It must run
        ' regularly; otherwise peds keep ragdolling disabled past their end time.
        For i As Integer = noRagdollList.Count - 1 To 0 Step -1
            Dim nr As TNoRagdoll = noRagdollList(i)
            Try
                ' A ped that no longer exists is dropped without restoring anything.
                If Not Exists(nr.ped) Then
                    noRagdollList.RemoveAt(i)
                ElseIf Now >= nr.endTime Then
                    If nr.bRestore Then [Function].Call(Hash.SET_PED_CAN_RAGDOLL, nr.ped, True)
                    noRagdollList.RemoveAt(i)
                End If
            Catch
                ' Any failure drops the entry, so one bad ped cannot stop the rest of the list
                ' from being processed.
                noRagdollList.RemoveAt(i)
            End Try
        Next
    End Sub

    Public Sub setPedToRagdoll(ped As Entity, time1 As Integer, time2 As Integer, ragdollType As Integer, p4 As Boolean, p5 As Boolean, p6 As Boolean)
        ' Accepts an Entity so callers need no cast; anything that is not an existing Ped is
        ' ignored.
        If Not isPed(ped) OrElse Not Exists(ped) Then Return
        [Function].Call(Hash.SET_PED_TO_RAGDOLL, ped, time1, time2, ragdollType, p4, p5, p6)
    End Sub

    ''' <summary>iArmorFirst other than 0: the armor takes the damage first.</summary>
    Public Sub damagePed(ped As Entity, amount As Double, Optional iArmorFirst As Integer = 1)
        If Not isPed(ped) OrElse Not Exists(ped) Then Return
        ' CInt rounds half to even, so an amount of 2.5 applies 2 and 3.5 applies 4; the integer
        ' flag becomes a Boolean.
        [Function].Call(Hash.APPLY_DAMAGE_TO_PED, ped, CInt(amount), iArmorFirst <> 0)
    End Sub

    ''' <summary>A bullet without damage from the ped into the entity, so the game counts the hit.</summary>
    Public Sub fakeBulletHit(ent As Entity, ped As Ped, Optional bAudible As Boolean = False)
        Try
            If Not Exists(ent) OrElse Not Exists(ped) Then Return
            ' The shot runs along the ped-to-entity line, from 0.75 m before the entity's centre
            ' to 0.25 m past it. Example: ped at (0,0,0) and entity at (0,4,0) give a bullet from
            ' (0,3.25,0) to (0,4.25,0), with no damage, invisible, using the pistol.
            Dim dir As Vector3 = Vector3.Normalize(ent.Position - ped.Position)
            If dir.Length() = 0 Then dir = Vector3.WorldDown
            fireSingleBullet(ent.Position - dir * 0.75F, ent.Position + dir * 0.25F, ped, 0, -1, getHashKey("WEAPON_PISTOL"), True, bAudible, True, False)
        Catch
        End Try
    End Sub

    ''' <summary>The shooter (may be Nothing) owns the bullet, which does not hit it.</summary>
    Public Sub fireSingleBullet(pFrom As Vector3, pTo As Vector3, shooter As Entity, damage As Integer, speed As Integer, weaponHash As Integer,
                                Optional pureAccuracy As Boolean = True, Optional isAudible As Boolean = True, Optional isInvisible As Boolean = False,
                                Optional bRequestAsset As Boolean = False)
        ' The asset is only requested, never awaited; the bullet is fired in this same call
        ' whether or not the asset has loaded.
        If bRequestAsset AndAlso Not [Function].Call(Of Boolean)(Hash.HAS_WEAPON_ASSET_LOADED, weaponHash) Then
            [Function].Call(Hash.REQUEST_WEAPON_ASSET, weaponHash, 31, 0)
        End If
        Dim owner As Ped = Nothing
        ' A shooter that is a vehicle, missing or Nothing gives owner 0, so the bullet has no
        ' owner.
        If isPed(shooter) AndAlso Exists(shooter) Then owner = shooter
        [Function].Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, pFrom.X, pFrom.Y, pFrom.Z, pTo.X, pTo.Y, pTo.Z, damage, pureAccuracy, weaponHash,
                        If(owner Is Nothing, CType(0, InputArgument), CType(owner, InputArgument)), isAudible, isInvisible, CSng(speed))
    End Sub

    Public Sub playPainSound(ped As Entity, painType As TPainType)
        If Not isPed(ped) OrElse Not Exists(ped) Then Return
        [Function].Call(Hash.PLAY_PAIN, ped, CInt(painType), 0, 0)
    End Sub

    Public Sub playSoundFromEntity(soundId As Integer, soundName As String, ent As Entity, soundSet As String)
        If Not Exists(ent) Then Return
        [Function].Call(Hash.PLAY_SOUND_FROM_ENTITY, soundId, soundName, ent, soundSet, 0, 0)
    End Sub

    Public Sub ptfx_requestAsset(asset As String)
        [Function].Call(Hash.REQUEST_NAMED_PTFX_ASSET, asset)
    End Sub

    ''' <summary>
    ''' Nothing here requests the asset; ptfx_requestAsset is the helper for that. Alpha is set only
    ''' below 1, so the default leaves it untouched.
    ''' </summary>
    Public Sub ptfx_triggerOnEntity(ent As Entity, fxName As String, asset As String, offset As Vector3, rot As Vector3, Optional scale As Double = 1, Optional alpha As Double = 1)
        If Not Exists(ent) Then Return
        [Function].Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        If alpha < 1 Then [Function].Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, CSng(alpha))
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, fxName, ent, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale), False, False, False)
    End Sub

    Public Sub ptfx_triggerOnPedBone(ped As Entity, boneId As Integer, fxName As String, asset As String, offset As Vector3, rot As Vector3, Optional scale As Double = 1, Optional alpha As Double = 1)
        ' Same steps as ptfx_triggerOnEntity, except that the bone id is turned into a bone index
        ' with getPedBoneIndex for the call.
        If Not isPed(ped) OrElse Not Exists(ped) Then Return
        [Function].Call(Hash.USE_PARTICLE_FX_ASSET, asset)
        If alpha < 1 Then [Function].Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, CSng(alpha))
        [Function].Call(Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE, fxName, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z,
                        getPedBoneIndex(ped, boneId), CSng(scale), False, False, False)
    End Sub

    ''' <summary>The owner's explosion when an owner is given; remembered so realExplosionInArea leaves it out.</summary>
    Public Sub addExplosion(pos As Vector3, expType As TExplosionType, damageScale As Double, cameraShake As Double,
                            Optional isAudible As Boolean = True, Optional isInvisible As Boolean = False, Optional owner As Ped = Nothing)
        ' The owned variant is used only when the owner exists; either way the explosion is
        ' recorded below.
        If Exists(owner) Then
            [Function].Call(Hash.ADD_OWNED_EXPLOSION, owner, pos.X, pos.Y, pos.Z, CInt(expType), CSng(damageScale), isAudible, isInvisible, CSng(cameraShake))
        Else
            [Function].Call(Hash.ADD_EXPLOSION, pos.X, pos.Y, pos.Z, CInt(expType), CSng(damageScale), isAudible, isInvisible, CSng(cameraShake))
        End If
        ' Recorded in both branches, stamped with Now, so realExplosionInArea ignores it for one
        ' second.
        ownExplosions.Add(New TOwnExplosion With {.pos = pos, .time = Now})
    End Sub

    ''' <summary>An explosion within radius of pos that the script itself did not make in the last second.</summary>
    Public Function realExplosionInArea(pos As Vector3, radius As Double) As Boolean
        ' Pruning runs first, so an own explosion older than 1000 ms no longer hides anything.
        ' Example: one made 400 ms ago, 3 m from pos, with radius 5 gives False; checked after a
        ' full second, the result is True if the game still reports an explosion there.
        ownExplosions.RemoveAll(Function(x) Now.Subtract(x.time).TotalMilliseconds > 1000)
        If Not [Function].Call(Of Boolean)(Hash.IS_EXPLOSION_IN_SPHERE, -1, pos.X, pos.Y, pos.Z, CSng(radius)) Then Return False
        For Each x As TOwnExplosion In ownExplosions
            ' A recent own explosion within radius also hides any other explosion in the same
            ' sphere.
            If x.pos.DistanceTo(pos) <= radius Then Return False
        Next
        Return True
    End Function

    Public Sub addDecal(pos As Vector3, decalType As TDecalTypes, width As Double, height As Double, timeout As Double, opacity As Double,
                        rCoef As Double, gCoef As Double, bCoef As Double)
        ' Sizes, colour coefficients, opacity and timeout are narrowed to Single. The two
        ' orientation vectors are constant, so all decals share one orientation.
        [Function].Call(Hash.ADD_DECAL, CInt(decalType), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, -1.0F, 0.0F, 1.0F, 0.0F, CSng(width), CSng(height),
                        CSng(rCoef), CSng(gCoef), CSng(bCoef), CSng(opacity), CSng(timeout), False, False, False)
    End Sub

    Public Sub setPedMovementClipset(ped As Ped, clipSet As String, Optional blend As Double = 1)
        If Not Exists(ped) Then Return
        ' The set is requested when missing, but it is applied in the same call without waiting
        ' for the load.
        If Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_SET_LOADED, clipSet) Then [Function].Call(Hash.REQUEST_ANIM_SET, clipSet)
        [Function].Call(Hash.SET_PED_MOVEMENT_CLIPSET, ped, clipSet, CSng(blend))
    End Sub

    Public Sub resetPedMovementClipset(ped As Ped, Optional blend As Double = 1)
        If Not Exists(ped) Then Return
        [Function].Call(Hash.RESET_PED_MOVEMENT_CLIPSET, ped, CSng(blend))
    End Sub

    Public Function getHashKey(s As String) As Integer
        ' Returns a signed Integer; getWeaponsList masks it to unsigned before casting to
        ' WeaponHash.
        Return [Function].Call(Of Integer)(Hash.GET_HASH_KEY, s)
    End Function
#End Region

#Region "Animations"
    ''' <summary>An animation dictionary, or a movement clip set when bAnimSet is on.</summary>
    Public Sub anim_requestDict(dict As String, Optional bAnimDict As Boolean = True, Optional bAnimSet As Boolean = False)
        ' Outcomes: the defaults request the dictionary only; bAnimSet with bAnimDict requests
        ' both; bAnimSet alone requests the set; with both False, the dictionary is still
        ' requested.
        If bAnimSet Then [Function].Call(Hash.REQUEST_ANIM_SET, dict)
        If bAnimDict OrElse Not bAnimSet Then [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
    End Sub

    ''' <summary>Requests the dictionary when it is not loaded, then plays; startPhase 0..1.</summary>
    Public Sub anim_playPedAnim(ped As Entity, dict As String, anim As String, Optional blend As Double = 8, Optional flags As animFlags = animFlags.normal,
                                Optional bLockPos As Boolean = False, Optional speed As Double = 1, Optional startPhase As Double = 0)
        Try
            If Not Exists(ped) Then Return
            If Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, dict) Then [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
            ' Blend-out is the negated blend-in, duration is -1, and bLockPos fills all three lock
            ' arguments. startPhase goes to the task and is also set again below. Speed is touched
            ' only when it is not 1.
            [Function].Call(Hash.TASK_PLAY_ANIM, ped, dict, anim, CSng(blend), CSng(-blend), -1, CInt(flags), CSng(startPhase), bLockPos, bLockPos, bLockPos)
            If startPhase > 0 Then anim_setAnimTime(ped, dict, anim, startPhase)
            If speed <> 1 Then anim_setAnimSpeed(ped, dict, anim, speed)
        Catch
        End Try
    End Sub

    ''' <summary>Plays only once the dictionary is loaded; until then it is requested.</summary>
    Public Sub anim_playPedAnimSecure(ped As Ped, dict As String, anim As String, Optional blend As Double = 8, Optional flags As animFlags = animFlags.normal,
                                      Optional bLockPos As Boolean = False)
        ' The first call for an unloaded dictionary plays nothing, so the call has to be repeated,
        ' for example each frame, until the animation starts.
        If Not [Function].Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, dict) Then
            [Function].Call(Hash.REQUEST_ANIM_DICT, dict)
            Return
        End If
        anim_playPedAnim(ped, dict, anim, blend, flags, bLockPos, 1, 0)
    End Sub

    Public Function anim_isPlayingPedAnim(ped As Entity, dict As String, anim As String, Optional unused As Double = 1) As Boolean
        If Not Exists(ped) Then Return False
        Return [Function].Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, ped, dict, anim, 3)
    End Function

    Public Function anim_getAnimTime(ped As Entity, dict As String, anim As String) As Double
        ' The 0 returned for a missing ped looks the same as an animation at its start.
        If Not Exists(ped) Then Return 0
        Return [Function].Call(Of Single)(Hash.GET_ENTITY_ANIM_CURRENT_TIME, ped, dict, anim)
    End Function

    Public Sub anim_setAnimTime(ped As Entity, dict As String, anim As String, time As Double)
        If Not Exists(ped) Then Return
        [Function].Call(Hash.SET_ENTITY_ANIM_CURRENT_TIME, ped, dict, anim, CSng(time))
    End Sub

    Public Sub anim_setAnimSpeed(ped As Entity, dict As String, anim As String, speed As Double)
        If Not Exists(ped) Then Return
        [Function].Call(Hash.SET_ENTITY_ANIM_SPEED, ped, dict, anim, CSng(speed))
    End Sub

    Public Sub anim_stopPedAnim(ped As Entity, dict As String, anim As String, Optional blendOut As Double = 2)
        If Not Exists(ped) Then Return
        [Function].Call(Hash.STOP_ANIM_TASK, ped, dict, anim, CSng(blendOut))
    End Sub

    Public Sub anim_PL_stopPedAnim(dict As String, anim As String, Optional blendOut As Double = 2)
        anim_stopPedAnim(Game.Player.Character, dict, anim, blendOut)
    End Sub

    ''' <summary>Alive (health at least minHealth), not ragdolled and not getting up.</summary>
    Public Function canTaskPlayAnim(ped As Ped, Optional minHealth As Double = 1) As Boolean
        Try
            If Not Exists(ped) Then Return False
            ' Health is compared to minHealth as a Double, so with the default of 1 a ped at 0
            ' health fails. Any exception gives False.
            Return ped.IsAlive AndAlso ped.Health >= minHealth AndAlso Not ped.IsRagdoll AndAlso Not ped.IsGettingUp
        Catch
            Return False
        End Try
    End Function
#End Region

#Region "Drawing"
    ''' <summary>
    ''' Multipliers on the 1280x720 units; drawTexture reads them only while bUseCustomScreenCoef is
    ''' True.
    ''' </summary>
    Private screenHeightCoef As Double = 1
    Private screenWidthCoef As Double = 1
    Private bUseCustomScreenCoef As Boolean = False

    Public Sub setScreenHeightCoef(coef As Double)
        screenHeightCoef = coef
    End Sub

    Public Function getScreenHeightCoef() As Double
        Return screenHeightCoef
    End Function

    Public Sub setScreenWidthCoef(coef As Double)
        screenWidthCoef = coef
    End Sub

    Public Function getScreenwidthCoef() As Double
        Return screenWidthCoef
    End Function

    Public Sub setbUseCustomScreenCoef(bUse As Boolean)
        bUseCustomScreenCoef = bUse
    End Sub

    ''' <summary>
    ''' pos and size are fractions of the screen (pos is the top left corner); offset is added to
    ''' pos. Drawn in the host's 1280x720 units.
    ''' </summary>
    Public Sub drawTextureAux(file As String, pos As Vector2, size As Vector2, rot As Double, color As Color, time As Integer, layer As Integer,
                              Optional index As Integer = 0, Optional scale As Double = 1, Optional offset As Vector2 = Nothing)
        drawTexture(file, pos, size, rot, color, time, layer, index, scale, offset, False)
    End Sub

    ''' <summary>The same as drawTextureAux, turning about the texture's centre.</summary>
    Public Sub drawTextureAuxSpin(file As String, pos As Vector2, size As Vector2, rot As Double, color As Color, time As Integer, layer As Integer,
                                  Optional index As Integer = 0, Optional scale As Double = 1, Optional offset As Vector2 = Nothing)
        drawTexture(file, pos, size, rot, color, time, layer, index, scale, offset, True)
    End Sub

    Private Sub drawTexture(file As String, pos As Vector2, size As Vector2, rot As Double, color As Color, time As Integer, layer As Integer,
                            index As Integer, scale As Double, offset As Vector2, bSpin As Boolean)
        Try
            ' Example: pos (0.5, 0.5), size (0.1, 0.2) and scale 1 give the point (640, 360) and
            ' the size (128, 144). With screenWidthCoef 1.5 in use, wc is 1920 and x becomes 960.
            Dim wc As Double = 1280.0
            Dim hc As Double = 720.0
            If bUseCustomScreenCoef Then
                wc *= screenWidthCoef
                hc *= screenHeightCoef
            End If
            Dim w As Double = size.X * scale
            Dim h As Double = size.Y * scale
            Dim x As Double = pos.X + offset.X
            Dim y As Double = pos.Y + offset.Y
            Dim centre As New PointF(0, 0)
            ' Spinning turns about the centre, so the point moves by half the size to keep the
            ' same on-screen box: the example above becomes (704, 432) with centre (0.5, 0.5).
            If bSpin Then
                x += w / 2
                y += h / 2
                centre = New PointF(0.5F, 0.5F)
            End If
            UI.DrawTexture(file, index, layer, time, New PointF(CSng(x * wc), CSng(y * hc)), New SizeF(CSng(w * wc), CSng(h * hc)), CSng(rot), color, centre)
        Catch
        End Try
    End Sub

    ''' <summary>Text of the given scale (font iFont) centred at x, top at y, on a dark backdrop.</summary>
    Public Sub drawTextWithRect(text As String, x As Double, y As Double, scale As Double, Optional iFont As Integer = 0)
        ' Width is estimated from the character count: "Hello" at scale 0.5 gives 0.02 × 0.5 × 5 +
        ' 0.01 = 0.06 wide and 0.045 × 0.5 + 0.01 = 0.0325 high.
        Dim w As Double = 0.02 * scale * text.Length + 0.01
        Dim h As Double = 0.045 * scale + 0.01
        ' The rectangle's centre is h/2 below y, so its top edge sits at y; it is drawn black at
        ' alpha 150.
        [Function].Call(Hash.DRAW_RECT, CSng(x), CSng(y + h / 2), CSng(w), CSng(h), 0, 0, 0, 150)
        ' The text settings and the text component are all issued before _DRAW_TEXT, which draws
        ' with them; the text starts 0.005 below the box top.
        [Function].Call(Hash.SET_TEXT_FONT, iFont)
        [Function].Call(Hash.SET_TEXT_SCALE, CSng(scale), CSng(scale))
        [Function].Call(Hash.SET_TEXT_COLOUR, 255, 255, 255, 255)
        [Function].Call(Hash.SET_TEXT_CENTRE, True)
        [Function].Call(Hash.SET_TEXT_OUTLINE)
        [Function].Call(Hash._SET_TEXT_ENTRY, "STRING")
        [Function].Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, text)
        [Function].Call(Hash._DRAW_TEXT, CSng(x), CSng(y + 0.005))
    End Sub

    Public Sub drawTargetIndicatorV2(pos As Vector3, size As Vector3, markerType As MarkerType, r As Integer, g As Integer, b As Integer, a As Integer)
        ' Direction and rotation are zero, so only position, size and colour vary between calls.
        [Function].Call(Hash.DRAW_MARKER, CInt(markerType), pos.X, pos.Y, pos.Z, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, size.X, size.Y, size.Z,
                        r, g, b, a, False, False, 2, False, 0, 0, False)
    End Sub
#End Region

#Region "Camera"
    ''' <summary>
    ''' Read by updateScriptCam every frame and changed by callers directly; a non-zero camForcedDir
    ''' is what turns the script camera on.
    ''' </summary>
    Public camDistCoef As Double = 0
    Public camRightOff As Double = 0
    Public camAttachChangeCoef As Double = 0
    Public camAttachOffset As Vector3 = Vector3.Zero
    Public camForcedDir As Vector3 = Vector3.Zero

    ''' <summary>
    ''' Created by updateScriptCam on first use and destroyed by deactivateCam; scriptCamOffset is
    ''' its current, smoothed offset in the player's axes.
    ''' </summary>
    Private scriptCam As Camera = Nothing
    Private scriptCamOffset As Vector3

    ''' <summary>Once per frame: the look controls while they are off, and the script camera.</summary>
    Public Sub helper_tick()
        ' Must run once per frame: control disables last one frame, and the camera follows the
        ' player only through these calls.
        If Not cameraControlsEnabled Then
            toggleControl(controls.INPUT_LOOK_LR, False)
            toggleControl(controls.INPUT_LOOK_UD, False)
            toggleControl(controls.INPUT_AIM, False)
        End If
        ' Setting camForcedDir to zero by hand stops the updates but leaves the camera rendering;
        ' deactivateCam is what removes it.
        If camForcedDir <> Vector3.Zero Then updateScriptCam()
    End Sub

    ''' <summary>
    ''' The camera sits on the player at camAttachOffset (player's axes) moved camRightOff to the
    ''' right and camDistCoef back along camForcedDir, and looks along camForcedDir.
    ''' camAttachChangeCoef (0..1) slows its move to a new offset; 0 = at once.
    ''' </summary>
    Private Sub updateScriptCam()
        Try
            Dim p As Ped = Game.Player.Character
            If Not Exists(p) Then Return
            Dim dir As Vector3 = Vector3.Normalize(camForcedDir)
            ' Turns the world direction into the player's local axes by offsetting from the
            ' player's position, so the back-off turns with the player.
            Dim localDir As Vector3 = p.GetOffsetFromWorldCoords(p.Position + dir)
            Dim target As Vector3 = camAttachOffset + New Vector3(CSng(camRightOff), 0, 0) - localDir * CSng(camDistCoef)
            If scriptCam Is Nothing Then
                ' Pitch comes from the Z part, clamped against rounding, so dir.Z 0.5 gives 30
                ' degrees; heading comes from directionToHeading, and the field of view is 50.
                Dim pitch As Double = System.Math.Asin(System.Math.Max(-1.0, System.Math.Min(1.0, dir.Z))) * 180.0 / System.Math.PI
                scriptCam = World.CreateCamera(p.GetOffsetInWorldCoords(target), New Vector3(CSng(pitch), 0, CSng(directionToHeading(dir))), 50)
                scriptCamOffset = target
            Else
                ' k is the share of the remaining way the offset moves each frame. Coef 0.75 gives
                ' k 0.25, so an offset at (0, -4, 1) aiming for (0, -6, 1) goes to (0, -4.5, 1),
                ' then (0, -4.875, 1). Coef 1 gives k 0, and the offset stays put.
                Dim k As Double = 1.0 - System.Math.Max(0.0, System.Math.Min(1.0, camAttachChangeCoef))
                scriptCamOffset = scriptCamOffset + (target - scriptCamOffset) * CSng(k)
            End If
            ' Re-attached each frame with the smoothed offset; the rendering camera is switched
            ' only when it is not already this one.
            scriptCam.AttachTo(p, scriptCamOffset)
            scriptCam.Direction = dir
            If World.RenderingCamera IsNot scriptCam Then World.RenderingCamera = scriptCam
        Catch
        End Try
    End Sub

    Public Sub deactivateCam()
        Try
            If scriptCam IsNot Nothing Then
                ' Rendering is handed back before the camera is destroyed.
                World.RenderingCamera = Nothing
                scriptCam.Destroy()
            End If
        Catch
        End Try
        ' Reset even when the calls above failed, so helper_tick stops and the next activation
        ' creates a fresh camera.
        scriptCam = Nothing
        camForcedDir = Vector3.Zero
    End Sub
#End Region

#Region "Sounds"
    ''' <summary>
    ''' Holds every player made by play3DSound; update3DSoundPos updates and prunes it. Players from
    ''' playWaveFile are not kept here.
    ''' </summary>
    Private sounds As New List(Of T3DSoundPlayer)

    ''' <summary>
    ''' A wave file heard from a position or from an entity it follows. The volume falls with the
    ''' distance from the gameplay camera, to 0 at the hearing distance.
    ''' </summary>
    Public Class T3DSoundPlayer
        Private Const FadeMs As Double = 500
        Private player As System.Media.SoundPlayer
        Private bLoaded As Boolean
        Private ent As Entity
        Private pos As Vector3
        Private bLoop As Boolean
        Private baseVolume As Double
        Private hearDistance As Double
        Private startTime As DateTime
        Private duration As Double
        Private bPlaying As Boolean
        Private bStopped As Boolean
        Private bFading As Boolean
        Private fadeStart As DateTime
        ''' <summary>
        ''' Computed by updateVolume; in this class it only decides whether a sound starts and when
        ''' a looping one starts or halts.
        ''' </summary>
        Public volume As Double

        Friend Sub New(file As String, pPos As Vector3, pEnt As Entity, pLoop As Boolean, pVolume As Double, pDistance As Double, bSync As Boolean)
            ent = pEnt
            pos = pPos
            ' An existing entity's position takes precedence over pPos.
            If Exists(ent) Then pos = ent.Position
            bLoop = pLoop
            baseVolume = pVolume
            hearDistance = pDistance
            duration = waveDuration(file)
            bLoaded = loadSoundPlayer(file, player)
            startTime = Now
            updateVolume()
            ' The sound starts only if it is in hearing range now. A non-looping sound created out
            ' of range is never started later, since update restarts only looping ones.
            If volume > 0 Then start(bSync)
        End Sub

        Private Sub start(bSync As Boolean)
            If Not bLoaded Then Return
            Try
                If bLoop Then
                    player.PlayLooping()
                ElseIf bSync Then
                    ' PlaySync blocks the calling thread until the file has played.
                    player.PlaySync()
                Else
                    player.Play()
                End If
                bPlaying = True
            Catch
            End Try
        End Sub

        Private Sub halt()
            Try
                If bPlaying Then player.Stop()
            Catch
            End Try
            bPlaying = False
        End Sub

        Private Sub updateVolume()
            Dim v As Double = baseVolume
            If hearDistance > 0 Then
                Dim d As Double = pos.DistanceTo(GameplayCamera.Position)
                ' Linear falloff: baseVolume 1, hearDistance 150 and the camera 75 m away give
                ' 0.5. Beyond 150 m the value turns negative and is clamped to 0; a hearDistance
                ' of 0 or less means no falloff.
                v = baseVolume * (1.0 - d / hearDistance)
            End If
            ' Fading scales linearly over FadeMs: 250 ms into a fade the value is halved, so 0.5
            ' becomes 0.25.
            If bFading Then v *= 1.0 - Now.Subtract(fadeStart).TotalMilliseconds / FadeMs
            volume = System.Math.Max(0.0, v)
        End Sub

        ''' <summary>Follows the entity and updates the volume; a looping sound is silent out of hearing.</summary>
        Friend Sub update()
            If bStopped Then Return
            If Exists(ent) Then pos = ent.Position
            updateVolume()
            ' Once the fade time is up, the sound halts and counts as stopped, so isFinished lets
            ' update3DSoundPos drop it.
            If bFading AndAlso Now.Subtract(fadeStart).TotalMilliseconds >= FadeMs Then
                halt()
                bStopped = True
                Return
            End If
            If bLoop Then
                ' PlayLooping starts the file from the beginning each time a looping sound comes
                ' back into range.
                If volume > 0 AndAlso Not bPlaying Then start(False)
                If volume <= 0 AndAlso bPlaying Then halt()
            End If
        End Sub

        Friend Function isFinished() As Boolean
            If bStopped Then Return True
            ' Non-looping sounds finish by elapsed time against the header duration, so a sound
            ' whose file was missing (duration 0) is finished at the next check.
            Return Not bLoop AndAlso Now.Subtract(startTime).TotalMilliseconds >= duration
        End Function

        ''' <summary>With bFade the volume goes down to 0 over half a second first.</summary>
        Public Sub stopPlay(Optional bFade As Boolean = False)
            If bStopped Then Return
            If bFade Then
                ' A second fading call keeps the first fade's start time.
                If Not bFading Then
                    bFading = True
                    fadeStart = Now
                End If
            Else
                halt()
                bStopped = True
            End If
        End Sub
    End Class

    Public Function play3DSound(file As String, pos As Vector3, Optional bLoop As Boolean = False, Optional vol As Double = 1, Optional dist As Double = 150,
                                Optional bSync As Boolean = False) As T3DSoundPlayer
        ' Added to the tracked list so update3DSoundPos updates and removes it; the returned
        ' object can stop it early.
        Dim s As New T3DSoundPlayer(file, pos, Nothing, bLoop, vol, dist, bSync)
        sounds.Add(s)
        Return s
    End Function

    Public Function play3DSound(file As String, ent As Entity, Optional bLoop As Boolean = False, Optional vol As Double = 1, Optional dist As Double = 150,
                                Optional bSync As Boolean = False) As T3DSoundPlayer
        Dim pos As Vector3 = Vector3.Zero
        ' Without an existing entity the sound sits at the origin; with one, the constructor and
        ' update follow the entity.
        If Exists(ent) Then pos = ent.Position
        Dim s As New T3DSoundPlayer(file, pos, ent, bLoop, vol, dist, bSync)
        sounds.Add(s)
        Return s
    End Function

    ''' <summary>Once per frame: moves, updates and drops the 3D sounds.</summary>
    Public Sub update3DSoundPos()
        ' Walks backwards so removals do not skip the next entry; an exception from one sound
        ' removes that sound instead of ending the loop.
        For i As Integer = sounds.Count - 1 To 0 Step -1
            Try
                If sounds(i).isFinished() Then
                    sounds.RemoveAt(i)
                Else
                    sounds(i).update()
                End If
            Catch
                sounds.RemoveAt(i)
            End Try
        Next
    End Sub

    ''' <summary>Plays the file (a missing one plays nothing) and returns its player.</summary>
    Public Function playWaveFile(file As String, Optional bLoop As Boolean = False) As System.Media.SoundPlayer
        Dim sp As System.Media.SoundPlayer = Nothing
        If loadSoundPlayer(file, sp) Then
            Try
                ' Not tracked anywhere, so a looping sound plays until the caller stops the
                ' returned player.
                If bLoop Then sp.PlayLooping() Else sp.Play()
            Catch
            End Try
        End If
        Return sp
    End Function

    ''' <summary>
    ''' A player loaded at once: played with the load still to do, a background thread loads it and
    ''' a failure there ends the process. A missing or unreadable file gives a player of an empty
    ''' wave and False.
    ''' </summary>
    Private Function loadSoundPlayer(file As String, ByRef sp As System.Media.SoundPlayer) As Boolean
        Try
            ' A zero duration, which includes a readable file whose data chunk is empty, counts as
            ' unusable here.
            If waveDuration(file) > 0 Then
                sp = New System.Media.SoundPlayer(file)
                sp.Load()
                Return True
            End If
        Catch
        End Try
        ' Falls back to an in-memory empty wave, so sp is never Nothing on return and callers may
        ' call Play or Stop on it.
        sp = New System.Media.SoundPlayer(New IO.MemoryStream(emptyWave()))
        Try
            sp.Load()
        Catch
        End Try
        Return False
    End Function

    Private Function emptyWave() As Byte()
        Using ms As New IO.MemoryStream(), bw As New IO.BinaryWriter(ms)
            ' Builds a RIFF/WAVE header with a 16-byte fmt chunk and a data chunk of size 0; 36 is
            ' the byte count after the first eight bytes, and the result holds no samples.
            bw.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
            bw.Write(36)
            bw.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            bw.Write(16)
            bw.Write(CShort(1))
            bw.Write(CShort(1))
            bw.Write(8000)
            bw.Write(8000)
            bw.Write(CShort(1))
            bw.Write(CShort(8))
            bw.Write(System.Text.Encoding.ASCII.GetBytes("data"))
            bw.Write(0)
            bw.Flush()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Milliseconds, from the wave file's header; 0 when missing or unreadable.</summary>
    Private Function waveDuration(file As String) As Double
        Try
            If Not IO.File.Exists(file) Then Return 0
            Using fs As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), br As New IO.BinaryReader(fs)
                ' A file shorter than the two ids and the size field, 12 bytes in all, cannot be a
                ' wave.
                If fs.Length < 12 Then Return 0
                If System.Text.Encoding.ASCII.GetString(br.ReadBytes(4)) <> "RIFF" Then Return 0
                br.ReadInt32()
                If System.Text.Encoding.ASCII.GetString(br.ReadBytes(4)) <> "WAVE" Then Return 0
                Dim byteRate As Integer = 0
                ' Walks chunk headers, each a 4-byte id and a 4-byte size. The fmt chunk must come
                ' before data; otherwise byteRate is still 0 and the result is 0.
                While fs.Position + 8 <= fs.Length
                    Dim id As String = System.Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                    Dim size As Long = br.ReadUInt32()
                    If id = "data" Then
                        If byteRate <= 0 Then Return 0
                        ' Example: byteRate 176400 and a data size of 352800 give 2000 ms; a size
                        ' larger than the bytes left is capped to them.
                        Return System.Math.Min(size, fs.Length - fs.Position) / byteRate * 1000.0
                    End If
                    If id = "fmt " AndAlso size >= 12 Then
                        Dim fmt As Byte() = br.ReadBytes(CInt(size))
                        ' The byte rate sits at offset 8 of the fmt chunk body, after format,
                        ' channels and sample rate.
                        byteRate = BitConverter.ToInt32(fmt, 8)
                    Else
                        fs.Seek(size, IO.SeekOrigin.Current)
                    End If
                    ' A RIFF chunk with an odd size is followed by one pad byte.
                    If (size And 1) = 1 Then fs.Seek(1, IO.SeekOrigin.Current)
                End While
            End Using
        Catch
        End Try
        Return 0
    End Function
#End Region

#Region "Clothes and weapons"
    ''' <summary>
    ''' VB array bounds are upper bounds: 12 component slots (0 to 11) and 8 prop slots (0 to 7).
    ''' </summary>
    Private Class TSavedClothes
        Public drawable(11) As Integer
        Public texture(11) As Integer
        Public palette(11) As Integer
        Public propIndex(7) As Integer
        Public propTexture(7) As Integer
    End Class

    Private Class TSavedWeapon
        Public hash As WeaponHash
        Public ammo As Integer
    End Class

    ''' <summary>
    ''' Both are keyed by the modelHash the caller passes; a new save for the same key replaces the
    ''' old one.
    ''' </summary>
    Private savedClothes As New Dictionary(Of Integer, TSavedClothes)
    Private savedWeapons As New Dictionary(Of Integer, List(Of TSavedWeapon))
    ''' <summary>
    ''' Built once by getWeaponsList and reused after that.
    ''' </summary>
    Private weaponsList As List(Of WeaponHash) = Nothing

    ''' <summary>
    ''' The only weapons saveUserWeapons looks for; their order here is the order in which they are
    ''' given back.
    ''' </summary>
    Private ReadOnly weaponNames As String() = {
        "WEAPON_UNARMED", "WEAPON_KNIFE", "WEAPON_NIGHTSTICK", "WEAPON_HAMMER", "WEAPON_BAT", "WEAPON_GOLFCLUB", "WEAPON_CROWBAR",
        "WEAPON_BOTTLE", "WEAPON_DAGGER", "WEAPON_HATCHET", "WEAPON_KNUCKLE", "WEAPON_MACHETE", "WEAPON_SWITCHBLADE", "WEAPON_FLASHLIGHT",
        "WEAPON_PISTOL", "WEAPON_COMBATPISTOL", "WEAPON_APPISTOL", "WEAPON_PISTOL50", "WEAPON_SNSPISTOL", "WEAPON_HEAVYPISTOL",
        "WEAPON_VINTAGEPISTOL", "WEAPON_MARKSMANPISTOL", "WEAPON_REVOLVER", "WEAPON_FLAREGUN", "WEAPON_STUNGUN",
        "WEAPON_MICROSMG", "WEAPON_SMG", "WEAPON_ASSAULTSMG", "WEAPON_COMBATPDW", "WEAPON_MACHINEPISTOL", "WEAPON_MINISMG",
        "WEAPON_MG", "WEAPON_COMBATMG", "WEAPON_GUSENBERG",
        "WEAPON_ASSAULTRIFLE", "WEAPON_CARBINERIFLE", "WEAPON_ADVANCEDRIFLE", "WEAPON_SPECIALCARBINE", "WEAPON_BULLPUPRIFLE", "WEAPON_COMPACTRIFLE",
        "WEAPON_PUMPSHOTGUN", "WEAPON_SAWNOFFSHOTGUN", "WEAPON_ASSAULTSHOTGUN", "WEAPON_BULLPUPSHOTGUN", "WEAPON_HEAVYSHOTGUN",
        "WEAPON_MUSKET", "WEAPON_DBSHOTGUN", "WEAPON_AUTOSHOTGUN",
        "WEAPON_SNIPERRIFLE", "WEAPON_HEAVYSNIPER", "WEAPON_MARKSMANRIFLE",
        "WEAPON_RPG", "WEAPON_GRENADELAUNCHER", "WEAPON_GRENADELAUNCHER_SMOKE", "WEAPON_MINIGUN", "WEAPON_FIREWORK", "WEAPON_RAILGUN",
        "WEAPON_HOMINGLAUNCHER", "WEAPON_COMPACTLAUNCHER",
        "WEAPON_GRENADE", "WEAPON_STICKYBOMB", "WEAPON_PROXMINE", "WEAPON_PIPEBOMB", "WEAPON_SMOKEGRENADE", "WEAPON_BZGAS", "WEAPON_MOLOTOV",
        "WEAPON_FIREEXTINGUISHER", "WEAPON_PETROLCAN", "WEAPON_FLARE", "WEAPON_BALL", "WEAPON_SNOWBALL"}

    Public Function getWeaponsList() As List(Of WeaponHash)
        If weaponsList Is Nothing Then
            Dim list As New List(Of WeaponHash)
            For Each wName As String In weaponNames
                ' The signed hash is widened and masked to unsigned before the cast, so -1 becomes
                ' &HFFFFFFFF.
                list.Add(CType(CUInt(CLng(getHashKey(wName)) And &HFFFFFFFFL), WeaponHash))
            Next
            weaponsList = list
        End If
        Return weaponsList
    End Function

    Public Sub saveUserClothes(ped As Ped, modelHash As Integer)
        Try
            If Not Exists(ped) Then Return
            Dim c As New TSavedClothes
            For i As Integer = 0 To 11
                ' Reads drawable, texture and palette for each component slot; restoreUserClothes
                ' sets the same slots back.
                c.drawable(i) = [Function].Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, ped, i)
                c.texture(i) = [Function].Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, ped, i)
                c.palette(i) = [Function].Call(Of Integer)(Hash.GET_PED_PALETTE_VARIATION, ped, i)
            Next
            For i As Integer = 0 To 7
                c.propIndex(i) = [Function].Call(Of Integer)(Hash.GET_PED_PROP_INDEX, ped, i)
                c.propTexture(i) = [Function].Call(Of Integer)(Hash.GET_PED_PROP_TEXTURE_INDEX, ped, i)
            Next
            savedClothes(modelHash) = c
        Catch
        End Try
    End Sub

    Public Sub restoreUserClothes(ped As Ped, modelHash As Integer)
        Try
            ' A model with no saved outfit leaves the ped unchanged.
            If Not Exists(ped) OrElse Not savedClothes.ContainsKey(modelHash) Then Return
            Dim c As TSavedClothes = savedClothes(modelHash)
            For i As Integer = 0 To 11
                [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, ped, i, c.drawable(i), c.texture(i), c.palette(i))
            Next
            For i As Integer = 0 To 7
                ' A negative saved prop index means no prop was worn in that slot, so the slot is
                ' cleared rather than set.
                If c.propIndex(i) >= 0 Then
                    [Function].Call(Hash.SET_PED_PROP_INDEX, ped, i, c.propIndex(i), c.propTexture(i), True)
                Else
                    [Function].Call(Hash.CLEAR_PED_PROP, ped, i)
                End If
            Next
        Catch
        End Try
    End Sub

    Public Sub saveUserWeapons(ped As Ped, modelHash As Integer)
        Try
            If Not Exists(ped) Then Return
            Dim list As New List(Of TSavedWeapon)
            For Each h As WeaponHash In getWeaponsList()
                ' Weapons absent from the name list are not saved.
                If ped.Weapons.HasWeapon(h) Then list.Add(New TSavedWeapon With {.hash = h, .ammo = ped.Weapons(h).Ammo})
            Next
            savedWeapons(modelHash) = list
        Catch
        End Try
    End Sub

    Public Sub restorePedWeapons(ped As Ped, modelHash As Integer)
        Try
            If Not Exists(ped) OrElse Not savedWeapons.ContainsKey(modelHash) Then Return
            ' Everything is removed first, so after a restore the ped carries only listed weapons,
            ' with their saved ammo.
            ped.Weapons.RemoveAll()
            For Each w As TSavedWeapon In savedWeapons(modelHash)
                ped.Weapons.Give(w.hash, w.ammo, False, True)
            Next
        Catch
        End Try
    End Sub
#End Region

#Region "Script"
    ''' <summary>The file name of the script's assembly without extension.</summary>
    Public Function getScriptname() As String
        Dim asm As Reflection.Assembly = GetType(THelper).Assembly
        Dim s As String = ""
        Try
            ' Location can be empty for an assembly loaded from bytes; the assembly name is then
            ' used.
            s = IO.Path.GetFileNameWithoutExtension(asm.Location)
        Catch
        End Try
        If s = "" Then s = asm.GetName().Name
        Return s
    End Function

    ''' <summary>Writes msg (indented by iLevel) as a line of its own to sFileName, by default .\Scripts\scriptname.log; bBlankLine adds an empty line after it.</summary>
    Public Sub logMsg(msg As String, Optional bAppend As Boolean = True, Optional bTimestamp As Boolean = True, Optional bBlankLine As Boolean = False,
                      Optional sFileName As String = "", Optional iLevel As Integer = 0)
        Try
            If sFileName = "" Then sFileName = ".\Scripts\" & getScriptname() & ".log"
            ' Adds two spaces per level and treats negatives as 0, so iLevel 2 adds four spaces;
            ' the timestamp goes in front of the indent.
            Dim line As String = New String(" "c, System.Math.Max(0, iLevel) * 2) & msg
            If bTimestamp Then line = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & line
            ' With bAppend False the file is replaced. A relative path resolves against the
            ' current directory, and any error is swallowed, so the message is lost.
            Using sw As New IO.StreamWriter(sFileName, bAppend)
                sw.WriteLine(line)
                If bBlankLine Then sw.WriteLine()
            End Using
        Catch
        End Try
    End Sub
#End Region

End Module
