' Runs the per-call work of the suit's strength, stealth and speed modes, keeping state in fields
' between calls. Strength mode finds the current weapon's prop near the player, stores it in
' latestWeaponProp and thrownWeaponDir, and on later calls pushes a thrown prop or sweeps a melee
' prop, applying damage and impulses to whatever it touches. Stealth mode drains energyAmount,
' fades the user and held weapon, and uses refreshNearbyPeds to fill blindedPeds, whose senses it
' cuts. When energy runs low, stealth falls back to armor and stopStealthFx restores everything.
' Speed mode drains energy while boosting velocity and steering, and stopSprint and
' stopSpeedSounds undo it.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class CrysisNanosuit
    Inherits Script

    Partial Private Class TNanosuit
        ''' <summary>
        ''' Booleans start False, so no version 1 warning sound plays until stopLowEnergyEffect has
        ''' seen energy above 70 at least once.
        ''' </summary>
        Private bEnergyWarningArmed As Boolean
        ''' <summary>
        ''' Gamepad steering ramps, each kept between 0 and 1 in steps of 0.05, so 20 calls reach
        ''' full strength, which turns the heading by 25 degrees per call.
        ''' </summary>
        Private steerLeft, steerRight As Double
        ''' <summary>
        ''' Version 1 loop sound; Nothing means no loop is playing.
        ''' </summary>
        Private speedLoopSound As THelper.T3DSoundPlayer
        ''' <summary>
        ''' Version 2 and later loop sound; Nothing means no loop is playing.
        ''' </summary>
        Private sprintLoopSound As System.Media.SoundPlayer
        ''' <summary>
        ''' A value above zero makes tickStealthMode treat the user as stationary, and any nonzero
        ''' value blocks sprinting in tickSpeedMode.
        ''' </summary>
        Private fx As Short
        ''' <summary>
        ''' Camera direction taken when the thrown prop is found, so every later push follows that
        ''' same line even if the camera turns.
        ''' </summary>
        Private thrownWeaponDir As Vector3
        ''' <summary>
        ''' Set on every stealth tick with enough energy, so stopStealthFx knows the user and weapon
        ''' alpha need restoring.
        ''' </summary>
        Private bStealthFxOn As Boolean
        Private stealthWeaponProp As Prop
        ''' <summary>
        ''' A Date starts at its minimum value, so the first stationary stealth call is already past
        ''' 2000 ms and drains at once.
        ''' </summary>
        Private timerStealthDrain As Date
        ''' <summary>
        ''' Peds whose sight and hearing stealth has cut, kept so stopStealthFx can restore each of
        ''' them.
        ''' </summary>
        Private blindedPeds As New List(Of Ped)
        Private bSprinting As Boolean
        Private bSprintExhausted As Boolean

        ''' <summary>
        ''' Acts only with a thrown or melee weapon. It first applies the effects of an already
        ''' found prop, then searches for one if none exists, so a prop cleared by a thrown hit is
        ''' searched for again in the same call.
        ''' </summary>
        Private Sub tickStrengthMode()
            If curWeapon.Group = WeaponGroup.Thrown OrElse curWeapon.Group = WeaponGroup.Melee Then
                If Exists(latestWeaponProp) Then
                    If curWeapon.Group = WeaponGroup.Thrown Then ' thrown weapons
                        If latestWeaponProp.IsAttached = False Then

                            ' This raises the speed cap so the repeated push along thrownWeaponDir is not
                            ' clipped.
                            Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, latestWeaponProp, 1000.0)
                            ' Applied on every call while the prop is detached, so the push adds
                            ' up over frames.
                            latestWeaponProp.ApplyForce(thrownWeaponDir * 5)
                            ' Start and end are the same point, so the capsule acts as a 0.5 m
                            ' sphere around the prop, ignoring the player character.
                            Dim hit As RaycastResult = World.RaycastCapsule(latestWeaponProp.Position, latestWeaponProp.Position, 0.5, IntersectOptions.Everything, Game.Player.Character)
                            If hit.DitHitEntity Then
                                ' A thrown hit refunds one round to both the clip and the total
                                ' ammo.
                                curWeapon.AmmoInClip += 1
                                curWeapon.Ammo += 1

                                THelper.fakeBulletHit(hit.HitEntity, user, False)

                                If isVehicle(hit.HitEntity) Then
                                    ' up steps through -0.5, -0.25, 0, 0.25 and 0.5, so five
                                    ' damage points are set 2 m from the vehicle's centre towards
                                    ' the prop, stacked vertically.
                                    Dim testPos As Vector3, up As Double = -0.5
                                    Do
                                        testPos = hit.HitEntity.Position + Vector3.Normalize(latestWeaponProp.Position - hit.HitEntity.Position) * 2
                                        ' SET_VEHICLE_DAMAGE takes an offset local to the vehicle,
                                        ' so the world point is converted first.
                                        testPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, hit.HitEntity, testPos.X, testPos.Y, testPos.Z + up)
                                        Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, hit.HitEntity, testPos.X, testPos.Y, testPos.Z, 150.0, 50.0, 1)
                                        up += 0.25
                                    Loop While up <= 0.5

                                    ' Velocity equals the prop-to-vehicle vector, so a vehicle 3 m
                                    ' from the prop moves away at 3 m/s.
                                    hit.HitEntity.Velocity = hit.HitEntity.Position - latestWeaponProp.Position
                                    hit.HitEntity.ApplyForce((hit.HitEntity.Position - latestWeaponProp.Position) * 2)

                                ElseIf isPed(hit.HitEntity) Then
                                    playPainSound(hit.HitEntity, TPainType.pain_small_fall)
                                    setPedToRagdoll(hit.HitEntity, 1000, 1000, 0, True, True, False)
                                    damagePed(hit.HitEntity, 110, 1)

                                    ' Peds get 15 times the separation, so a ped 1 m from the prop
                                    ' is thrown at 15 m/s.
                                    hit.HitEntity.Velocity = (hit.HitEntity.Position - latestWeaponProp.Position) * 15
                                    hit.HitEntity.ApplyForce((hit.HitEntity.Position - latestWeaponProp.Position) * 15)

                                    ptfx_triggerOnPedBone(hit.HitEntity, Bone.SKEL_Head, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1, 1)
                                Else
                                    hit.HitEntity.Velocity = (hit.HitEntity.Position - latestWeaponProp.Position) * 5
                                    hit.HitEntity.ApplyForce((hit.HitEntity.Position - latestWeaponProp.Position) * 10)
                                End If
                                ' Clearing the prop applies a thrown hit once, and lets the search
                                ' below pick up a new prop.
                                latestWeaponProp = Nothing
                            End If
                        End If
                    Else ' melee
                        ' The melee sweep runs only while the user is in melee combat.
                        ' latestWeaponProp is kept, so the same held prop can hit again on later
                        ' calls.
                        If curWeapon.Group = WeaponGroup.Melee AndAlso user.IsInMeleeCombat Then
                            ' The capsule runs from the prop's origin to 0.7 m along its local up
                            ' axis with a 0.35 m radius, covering the length of the held weapon.
                            Dim base As Vector3 = latestWeaponProp.GetOffsetInWorldCoords(Vector3.RelativeTop * 0.7F)
                            Dim hit As RaycastResult = World.RaycastCapsule(latestWeaponProp.Position, base, 0.35, IntersectOptions.Everything, Game.Player.Character)

                            If hit.DitHitEntity Then
                                THelper.fakeBulletHit(hit.HitEntity, user, False)

                                If isVehicle(hit.HitEntity) Then
                                    Dim testPos As Vector3, up As Double = -0.5
                                    Do
                                        testPos = hit.HitEntity.Position + Vector3.Normalize(latestWeaponProp.Position - hit.HitEntity.Position) * 2
                                        testPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, hit.HitEntity, testPos.X, testPos.Y, testPos.Z + up)
                                        Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, hit.HitEntity, testPos.X, testPos.Y, testPos.Z, 150.0, 150.0, 1)
                                        up += 0.25
                                    Loop While up <= 0.5

                                    ' The added WorldDown * 2 presses the struck vehicle towards
                                    ' the ground as it is pushed away.
                                    hit.HitEntity.Velocity = hit.HitEntity.Position - latestWeaponProp.Position + Vector3.WorldDown * 2
                                    hit.HitEntity.ApplyForce((hit.HitEntity.Position - latestWeaponProp.Position) * 2)

                                ElseIf isPed(hit.HitEntity) Then
                                    playPainSound(hit.HitEntity, TPainType.pain_small_fall)
                                    setPedToRagdoll(hit.HitEntity, 1000, 1000, 0, True, True, False)
                                    damagePed(hit.HitEntity, 110, 1)

                                    hit.HitEntity.Velocity = (hit.HitEntity.Position - latestWeaponProp.Position) * 5
                                    hit.HitEntity.ApplyForce((hit.HitEntity.Position - latestWeaponProp.Position) * 5)

                                    ptfx_triggerOnPedBone(hit.HitEntity, Bone.SKEL_Head, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1, 1)
                                Else
                                    hit.HitEntity.Velocity = (hit.HitEntity.Position - latestWeaponProp.Position) * 5
                                    hit.HitEntity.ApplyForce((hit.HitEntity.Position - latestWeaponProp.Position) * 10)
                                End If
                            End If
                        End If
                    End If
                End If

                If Not Exists(latestWeaponProp) Then
                    ' Only props of the current weapon's model within 1.5 m of the player are
                    ' considered. Melee needs the prop attached to the player, while thrown
                    ' accepts any match, because the thrown prop is already free.
                    Dim props As Prop() = World.GetNearbyProps(Game.Player.Character.Position, 1.5, curWeapon.Model)
                    Dim i As Integer
                    For i = 0 To props.Length - 1
                        Dim thisProp As Prop = props(i)
                        ' A prop that fails while being read is skipped and the search goes on
                        ' with the next one.
                        Try
                            If Exists(thisProp) AndAlso (thisProp.IsAttachedTo(Game.Player.Character) OrElse curWeapon.Group = WeaponGroup.Thrown) Then
                                latestWeaponProp = thisProp
                                thrownWeaponDir = GameplayCamera.Direction
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each call drains energy by movement, then either keeps the stealth effects going or, at
        ''' 10 energy or less, switches to armor and undoes them.
        ''' </summary>
        Private Sub tickStealthMode()
            Dim drainScale As Double = 1
            If suitVersion > 1 Then drainScale = 0.55

            Dim vel As Double = user.Velocity.Length
            ' Airborne, jumping or fx states count as zero speed, so they fall through to the slow
            ' stationary drain.
            If inMidAir OrElse bWasJumping OrElse fx > 0 Then vel = 0

            If vel > 6 Then
                ' Drain per call is 0.3 above 6 m/s and 0.2 above 1 m/s, scaled by drainScale (0.55 for
                ' later versions, so 0.165 and 0.11). When standing still the drain is a flat 1
                ' every 2 s.
                energyAmount -= 0.3 * drainScale
                ' timerRecoverEnergy is stamped on every drain, so each drain restarts the wait
                ' that timer measures.
                timerRecoverEnergy = Now
            ElseIf vel > 1 Then
                energyAmount -= 0.2 * drainScale
                timerRecoverEnergy = Now
            Else
                If Now.Subtract(timerStealthDrain).TotalMilliseconds > 2000 Then
                    timerStealthDrain = Now
                    energyAmount -= 1
                    timerRecoverEnergy = Now
                End If
            End If

            ' At 10 energy or less, stealth breaks: the mode falls back to armor, stopStealthFx restores
            ' visibility and nearby peds, and the stealth flag is cleared.
            If energyAmount > 10 Then ' ok
                bStealthFxOn = True
                ' Applied on every call, with stopStealthFx later resetting it, so any other alpha
                ' change is overwritten while stealth lasts.
                user.Alpha = 75

                ' The same three native calls with 1.0 in stopStealthFx undo these.
                If isPlayer() Then
                    Native.Function.Call(CType(15819438297272679657UL, Hash), Game.Player, 0.0)
                    Native.Function.Call(CType(12880755172382995580UL, Hash), Game.Player, 0.0)
                    Native.Function.Call(CType(5661061848659480698UL, Hash), Game.Player, 0.0)
                End If

                ' When unarmed, no search runs and stealthWeaponProp keeps whatever it last held.
                If user.Weapons.Current.Hash <> WeaponHash.Unarmed Then
                    Dim invisWeapon As Boolean = True
                    ' The held weapon prop is cached in stealthWeaponProp. A search is made only when the cached
                    ' model does not match the current weapon.
                    If Exists(stealthWeaponProp) Then
                        ' The cache is valid when the prop's model hash equals the weapon hash;
                        ' otherwise a new search runs.
                        If stealthWeaponProp.Model.Hash = user.Weapons.Current.Hash Then invisWeapon = False
                    End If
                    If invisWeapon Then
                        Dim props As Prop() = World.GetNearbyProps(user.Position, 1.5, user.Weapons.Current.Model)
                        Dim i As Integer
                        For i = 0 To props.Length - 1
                            Dim thisProp As Prop = props(i)
                            Try
                                If Exists(thisProp) AndAlso thisProp.IsAttachedTo(user) Then
                                    stealthWeaponProp = thisProp
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End If
                If Exists(stealthWeaponProp) Then stealthWeaponProp.Alpha = 75

                ' Ped handling runs only when auxTimePassed is a multiple of 100. The list refresh is also
                ' limited to once per 200 ms.
                If auxTimePassed Mod 100 = 0 Then
                    refreshNearbyPeds(200)

                    For Each t As Ped In blindedPeds
                        Try
                            ' Peds farther than 1 m lose sight and hearing and ignore events, and
                            ' any ped fighting the user has its tasks cleared. Peds within 1 m get
                            ' full 100 m senses back.
                            If t.Position.DistanceTo(user.Position) > 1 Then
                                Native.Function.Call(Hash.SET_PED_SEEING_RANGE, t, 0.0)
                                Native.Function.Call(Hash.SET_PED_HEARING_RANGE, t, 0.0)
                                Native.Function.Call(CType(7202820943940500141UL, Hash), user, False)

                                t.BlockPermanentEvents = True
                                If t.IsInCombatAgainst(user) Then t.Task.ClearAll()

                            Else
                                Native.Function.Call(Hash.SET_PED_SEEING_RANGE, t, 100.0)
                                Native.Function.Call(Hash.SET_PED_HEARING_RANGE, t, 100.0)
                                Native.Function.Call(CType(7202820943940500141UL, Hash), user, True)

                                t.BlockPermanentEvents = False
                            End If
                        Catch
                        End Try
                    Next
                End If

            Else ' break
                ' bEnergyWarningArmed is set by stopLowEnergyEffect above 70 energy and cleared by startLowEnergyEffect. The version 1 armor sound
                ' therefore plays at most once per recharge.
                If suitVersion = 1 AndAlso bEnergyWarningArmed AndAlso isPlayer() Then play3DSound(soundsPath & "armorOn.wav", user, False, 1, 150, False)
                ' Setting mode to armor and bModeChanged makes this the single exit from stealth
                ' when energy fails.
                mode = TNanosuitMode.armor
                stopStealthFx()

                ' toggleStealth is called only if the stealth flag is still set, so it is not
                ' toggled back on.
                If bStealthMode Then toggleStealth()

                bModeChanged = True
            End If
        End Sub

        ''' <summary>
        ''' interval is in milliseconds and timerNearbyPeds gates it. With 200, calls closer than
        ''' 200 ms apart leave both lists unchanged.
        ''' </summary>
        Private Sub refreshNearbyPeds(ByVal interval As Short)
            If Now.Subtract(timerNearbyPeds).TotalMilliseconds > interval Then
                timerNearbyPeds = Now
                nearbyPeds.Clear()
                ' nearbyPeds is rebuilt from living peds within 50 m each time. blindedPeds only grows, with no
                ' duplicate handles, until stopStealthFx clears it. That way peds who walked out of range are
                ' still restored.
                Dim i As Integer, thisPeds As Ped() = World.GetNearbyPeds(user.Position, 50)
                For i = 0 To thisPeds.Length - 1
                    Dim thisPed As Ped = thisPeds(i)
                    Try
                        ' The user and dead peds are excluded. The Exists check and Try/Catch skip
                        ' peds that fail while being read.
                        If Exists(thisPed) AndAlso thisPed.Handle <> user.Handle AndAlso thisPed.IsAlive Then
                            nearbyPeds.Add(thisPed)
                            ' The match is by handle, so a ped seen on many refreshes is stored
                            ' once.
                            If pedListContains(blindedPeds, thisPed.Handle) = False Then
                                blindedPeds.Add(thisPed)
                            End If
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Can be called when stealth is already off. The ped restore below does not depend on
        ''' bStealthFxOn and runs whenever blindedPeds is not empty.
        ''' </summary>
        Private Sub stopStealthFx()
            ' bStealthFxOn makes the player and weapon restore run once per stealth session.
            If bStealthFxOn Then
                bStealthFxOn = False

                If isPlayer() Then
                    Native.Function.Call(CType(15819438297272679657UL, Hash), Game.Player, 1.0)
                    Native.Function.Call(CType(12880755172382995580UL, Hash), Game.Player, 1.0)
                    Native.Function.Call(CType(5661061848659480698UL, Hash), Game.Player, 1.0)
                End If
                If Exists(stealthWeaponProp) Then stealthWeaponProp.ResetAlpha()
                user.ResetAlpha()
            End If

            If blindedPeds.Count > 0 Then
                For Each t As Ped In blindedPeds
                    Try
                        ' Peds may no longer exist, so each is checked before its senses are reset
                        ' to 100 m.
                        If Exists(t) Then
                            Native.Function.Call(Hash.SET_PED_SEEING_RANGE, t, 100.0)
                            Native.Function.Call(Hash.SET_PED_HEARING_RANGE, t, 100.0)
                            Native.Function.Call(CType(7202820943940500141UL, Hash), user, True)

                            t.BlockPermanentEvents = False
                        End If
                    Catch
                    End Try
                Next
                ' Emptying the list after restoring makes a second call do no ped work.
                blindedPeds.Clear()
            End If
        End Sub

        Private Sub startLowEnergyEffect()
            ' The critical-energy warning plays once for version 1, until stopLowEnergyEffect rearms it above 70
            ' energy.
            If suitVersion = 1 AndAlso bEnergyWarningArmed Then
                ' The flag is cleared even for a non-player user, so the warning is used up
                ' without a sound.
                bEnergyWarningArmed = False
                If isPlayer() Then
                    play3DSound(soundsPath & "criticalEnergy.wav", Game.Player.Character, False, 1, 150, False)
                    timerCriticalEnergy = Now
                End If
            End If
        End Sub

        Private Sub stopLowEnergyEffect()
            ' For example, energy 71 rearms the warning, while 70 leaves it cleared.
            If energyAmount > 70 AndAlso Not bEnergyWarningArmed Then bEnergyWarningArmed = True
        End Sub

        Private Sub stopSprint()
            If bSprinting Then
                bSprinting = False
                If isPlayer() AndAlso suitVersion > 1 Then Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "SwitchHUDMichaelOut")
                anim_stopPedAnim(user, "move_m@generic", "sprint", 2)
                ' Speed is capped at 7 m/s with the direction kept, so 25 m/s becomes 7 m/s along
                ' the same line.
                user.Velocity = Vector3.Normalize(user.Velocity) * System.Math.Min(7, user.Velocity.Length)
            End If
            ' Runs whether or not a sprint was active, so loop sounds stop on every exit path.
            stopSpeedSounds()
        End Sub

        ''' <summary>
        ''' Sprinting needs both timerSprinting and timerMoveFwd stamped within the last 200 ms, fx
        ''' zero, no jump and no vehicle. When any of these fails, the last branch stops the sprint
        ''' and clears bSprintExhausted.
        ''' </summary>
        Private Sub tickSpeedMode()
            If Now.Subtract(timerSprinting).TotalMilliseconds < 200 AndAlso Now.Subtract(timerMoveFwd).TotalMilliseconds < 200 AndAlso fx = 0 AndAlso Not bWasJumping AndAlso Not Exists(user.CurrentVehicle) Then
                ' For later versions bSprintExhausted latches after energy runs out. Sprint stays blocked until
                ' the sprint conditions lapse, which clears bSprintExhausted.
                If bSprintExhausted Then Exit Sub

                ' Version 1 needs more than 20 energy to sprint, later versions just more than 0.
                Dim minEnergy As Byte = 20
                If suitVersion > 1 Then minEnergy = 0

                If energyAmount > minEnergy Then
                    If user.IsRagdoll = False AndAlso user.IsGettingUp = False AndAlso Not user.IsInAir Then
                        If bSprinting = False Then
                            bSprinting = True
                            If isPlayer() AndAlso suitVersion > 1 Then Native.Function.Call(Hash._START_SCREEN_EFFECT, "SwitchHUDMichaelOut", 500, False)
                        End If
                        ' The move rate is 1.5 while sprinting, 1.25 after running out of energy,
                        ' and 1.1 once the sprint conditions lapse.
                        Native.Function.Call(Hash.SET_PED_MOVE_RATE_OVERRIDE, user, 1.5)

                        ' find direction
                        Dim dir As Vector3 = HeadingToDirection(user.Heading)
                        ' The ray drops from 2 m above a point 1 m ahead down to 10 m below it,
                        ' hitting only the map, to find the ground ahead.
                        Dim result As RaycastResult = World.Raycast(user.Position + dir + Vector3.WorldUp * 2, user.Position + dir + Vector3.WorldDown * 10, IntersectOptions.Map, user)
                        If result.DitHitAnything Then
                            ' Tilts the push to follow the ground. Ground 0.5 m below the user
                            ' gives (1 - 0.5) * 0.5 = 0.25, 1 m below gives 0, 3 m below gives -1,
                            ' and higher ground is capped at 1.
                            dir.Z = CSng(System.Math.Min(1, (1 - (user.Position.Z - result.HitCoords.Z)) * 0.5))

                            Dim bUsingSpeed As Boolean = False
                            Dim speedUsage As Double = 1
                            If suitVersion > 1 Then speedUsage = 0.6
                            Dim decr As Double = 1
                            If suitVersion > 1 Then decr = 0.5
                            ' The cap is 20 m/s for version 1 and 10 m/s later. Between 1 m/s and
                            ' the cap, each call adds 1.5 along dir and drains 0.2 or 0.12. Above
                            ' the cap, speed is set to 30 or 15 m/s and drains 0.4 or 0.24. Below
                            ' 1 m/s there is no boost.
                            If user.Velocity.Length > 1 AndAlso user.Velocity.Length < 20 * decr Then
                                user.Velocity += dir * 1.5F
                                energyAmount -= 0.2 * speedUsage
                                energyRecoverTimer = Now
                                bUsingSpeed = True

                            ElseIf user.Velocity.Length > 4 Then
                                user.Velocity = (dir * 30) * CSng(decr)
                                energyAmount -= 0.4 * speedUsage
                                energyRecoverTimer = Now
                                bUsingSpeed = True
                            End If

                            ' The sprint animation starts if it is not playing; on later calls it
                            ' is sped up to 1.25.
                            If anim_isPlayingPedAnim(user, "move_m@generic", "sprint", 1) = False Then
                                anim_playPedAnim(user, "move_m@generic", "sprint", 8, animFlags.repeat, False, 1, 0)
                            Else
                                anim_setAnimSpeed(user, "move_m@generic", "sprint", 1.25)
                            End If

                            If bUsingSpeed Then
                                If isPlayer() Then
                                    If suitVersion = 1 Then
                                        ' Each sound is made once and reused while sprinting. stopSpeedSounds
                                        ' stops it and sets it to Nothing. Version 2 picks its
                                        ' loop by armor state only when the loop starts.
                                        If speedLoopSound Is Nothing Then speedLoopSound = THelper.play3DSound(soundsPath & "speedLoop.wav", user, True, 0.5, 150, False)
                                    Else
                                        If sprintLoopSound Is Nothing Then
                                            If v2ArmorEnabled Then
                                                sprintLoopSound = playWaveFile(soundsPath & "v2RunArmor.wav", False)
                                            Else
                                                sprintLoopSound = playWaveFile(soundsPath & "v2sprintSound.wav", False)
                                            End If
                                            sprintLoopSound.PlayLooping()
                                        End If
                                    End If
                                End If
                                timerRecoverEnergy = Now
                            End If

                            If isPlayer() Then
                                ' The heading snaps to the camera first, and the gamepad steering
                                ' below adds its offset on top.
                                user.Heading = directionToHeading(GameplayCamera.Direction)
                                If usingGamepad Then
                                    ' The offset is applied before the ramp grows, so the first
                                    ' press turns 0 degrees and steerLeft 0.5 turns 12.5 degrees.
                                    ' On release it decays 0.05 per call, still turning by the
                                    ' rest.
                                    If isButtonPressed(controls.INPUT_MOVE_LEFT_ONLY) Then
                                        user.Heading += 25 * steerLeft
                                        steerLeft += 0.05
                                        If steerLeft > 1 Then steerLeft = 1
                                        ' Steering stamps timerMoveFwd, which keeps the sprint
                                        ' condition alive without forward input.
                                        timerMoveFwd = Now
                                    Else
                                        steerLeft -= 0.05
                                        If steerLeft < 0 Then
                                            steerLeft = 0
                                        Else
                                            user.Heading += 25 * steerLeft
                                        End If
                                    End If

                                    If isButtonPressed(controls.INPUT_MOVE_RIGHT_ONLY) Then
                                        user.Heading -= 25 * steerRight
                                        steerRight += 0.05
                                        If steerRight > 1 Then steerRight = 1
                                        timerMoveFwd = Now
                                    Else
                                        steerRight -= 0.05
                                        If steerRight < 0 Then
                                            steerRight = 0
                                        Else
                                            user.Heading -= 25 * steerRight
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else ' break in speed
                        ' Ragdolling, getting up or being airborne ends the sprint. A ground ray
                        ' that hits nothing does no boost but does not end it.
                        stopSprint()
                    End If
                Else ' break in speed
                    stopSprint()

                    Native.Function.Call(Hash.SET_PED_MOVE_RATE_OVERRIDE, user, 1.25)
                    ' Later versions latch exhaustion, so the sprint does not restart when energy
                    ' recovers above 0 mid-run.
                    If suitVersion > 1 Then bSprintExhausted = True
                End If
                ' Stamped on every call while the sprint conditions hold, including after energy
                ' has run out.
                timerRecoverEnergy = Now
            Else ' break in speed
                stopSprint()

                Native.Function.Call(Hash.SET_PED_MOVE_RATE_OVERRIDE, user, 1.1)
                bSprintExhausted = False
            End If
        End Sub

        Private Sub stopSpeedSounds()
            ' Both sounds are stopped and set to Nothing, so the next boost starts a fresh loop.
            ' The version 1 stop sound plays only when a loop was active.
            If speedLoopSound IsNot Nothing OrElse sprintLoopSound IsNot Nothing Then
                If speedLoopSound IsNot Nothing Then speedLoopSound.stopPlay(False)
                If sprintLoopSound IsNot Nothing Then sprintLoopSound.Stop()
                speedLoopSound = Nothing
                sprintLoopSound = Nothing

                If isPlayer() AndAlso suitVersion = 1 Then play3DSound(soundsPath & "speedStop.wav", user, False, 0.5, 150, False)
            End If
        End Sub

        Public Sub tempToggleStealthMode()
            ' This does nothing when stealth is already off. Otherwise it stamps timerPendingStealth
            ' and sets bPendingStealth, so stealth comes back 1000 ms later.
            If bStealthMode Then
                toggleStealth()
                timerPendingStealth = Now
                bPendingStealth = True
            End If
        End Sub
    End Class
End Class
