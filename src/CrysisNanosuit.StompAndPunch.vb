' Runs a suit user's armour-mode combat moves: a staged airborne stomp, a charged heavy punch, the
' armour-mode toggle and armoured footstep sounds. The stomp and the punch are per-tick state
' machines keyed by airStompPhase and meleePhase, where 0 means idle; each tick checks animation
' playback or a timer and either waits or moves to the next phase. meleeAttack only arms the punch
' by setting phase 1, and v2ProcessMeleeAttack must then be called on later ticks to play it,
' resolve the hit and reset it through v2ProcessPunch. A charged punch drains energyAmount, and
' the entities it strikes are kept in meleeHitObjects so they can knock other things over until
' the punch ends.
Imports GTA
Imports GTA.Math
Imports GTA.Native


Public Partial Class CrysisNanosuit
    Inherits Script

    Partial Private Class TNanosuit



        ''' <summary>
        ''' Last mode seen by checkModeChange; comparing it with mode lets a change be acted on
        ''' once, on the first tick it differs.
        ''' </summary>
        Private curMode As TNanosuitMode 'internal use


        ''' <summary>
        ''' Stopped and dropped whenever the armour mode is toggled; Nothing means no sound is held.
        ''' </summary>
        Private runSpeedHowl As Media.SoundPlayer


        'V2 Airborn stomp vars:
        Private airStompPhase As Int16 'airborn stomp phase; 0 = is not landing
        ''' <summary>
        ''' Restarted when phases 2, 3 and 5 begin; their 500 ms, 2000 ms and 500 ms windows are
        ''' measured from it.
        ''' </summary>
        Private airStompTime As DateTime 'airborn stomp timer
        ''' <summary>
        ''' May be Nothing or may stop existing mid-punch, so every use checks THelper.Exists first.
        ''' </summary>
        Private meleeVictim As Entity 'melee attack victim
        Private meleePhase As Int16 'melee attack phase; 0 = not attacking
        ''' <summary>
        ''' Set by meleeAttack to 0.5 up to just under 1.0, or to exactly 2.0 for a charged punch;
        ''' it scales knockback and damage. Example: pPower 0.3 gives 0.5, pPower 1.2 gives 2.0.
        ''' </summary>
        Private meleePowerCharge As Double
        ''' <summary>
        ''' Becomes True once the punch actually strikes the victim, which stops the lunge toward it
        ''' in phases 2 and 3.
        ''' </summary>
        Private meleeVictimInToss As Boolean
        ''' <summary>
        ''' Entities struck by the current punch; cleared by v2ProcessPunch when the punch ends.
        ''' </summary>
        Private meleeHitObjects As New List(Of Entity)
        ''' <summary>
        ''' Armed while the foot is off the ground and cleared when its step sound plays, so each
        ''' touchdown sounds once.
        ''' </summary>
        Private footStepRight As Boolean
        Private footStepLeft As Boolean
        ''' <summary>
        ''' When True, modesManageFS returns at once and no armour steps are heard.
        ''' </summary>
        Private footStepsMuted As Boolean




#Region "V2 Armor Functions"



        'mode 2
        Private Sub v2ProcessAirStomp()

            ' Phase 1: get the fall loop playing, then layer the stomp wind-up over it.
            If Me.airStompPhase = 1 Then

                If Not (THelper.anim_isPlayingPedAnim(Me.user, "move_fall", "fall_med", 1.0)) Then
                    ' If the ped cannot take the animation yet, nothing happens and the next tick
                    ' retries.
                    If (THelper.canTaskPlayAnim(Me.user, 1.0)) Then 'needs to start the loop animation?
                        THelper.anim_playPedAnimSecure(Me.user, "move_fall", "fall_med", 10, THelper.animFlags.unk2_air, False)
                    End If

                Else 'fall_med animation has completed, start the actual airborn stomp animation...

                    'but first, set fall animation to permanent state
                    THelper.anim_setAnimSpeed(Me.user, "move_fall", "fall_med", 0.1)
                    ' Speed 0.1 with time reset to 0 keeps the fall pose almost still at its first
                    ' frame while the stomp plays on top.
                    THelper.anim_setAnimTime(Me.user, "move_fall", "fall_med", 0)

                    'start the second phase
                    If Not (THelper.anim_isPlayingPedAnim(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 1.0)) Then

                        ' Once this animation is seen playing on a later tick, the else branch
                        ' moves to phase 2.
                        THelper.anim_playPedAnim(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 100, THelper.animFlags.endFrame Or THelper.animFlags.unk1_air Or THelper.animFlags.unk2_air, False, 1.0, 0.0)
                    Else

                        'mix timer begin
                        Me.airStompPhase = 2

                        'freeze the animation time
                        THelper.anim_setAnimSpeed(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0)
                        ' Frame 0.19 is held frozen at speed 0 for the whole phase 2 hover.
                        THelper.anim_setAnimTime(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.19)


                        THelper.play3DSound(soundsPath & "v2AirStompStart.wav", Me.user, False, 1.0, 150.0, False)

                        'start the timer
                        Me.airStompTime = Now

                        ' The screen effect is shown only when the suit user is the player.
                        If IsPlayer() Then
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "SwitchHUDMichaelOut", 500, False)
                        End If
                    End If
                End If

            ElseIf Me.airStompPhase = 2 Then

                'mix timer
                If ((Now.Subtract(Me.airStompTime).TotalMilliseconds > 500)) Then
                    ' After a 500 ms hover the user is driven downward; the timer restarts so the
                    ' 2000 ms landing timeout counts from here.
                    Me.airStompPhase = 3
                    Me.airStompTime = Now
                End If

            ElseIf Me.airStompPhase = 3 Then

                'landing phase
                Me.user.Velocity = Me.user.Velocity + Vector3.WorldDown * 1.2

                'check if user is near ground
                Dim r As RaycastResult = World.Raycast(Me.user.Position + Vector3.WorldUp, Me.user.Position + Vector3.WorldDown * 2, IntersectOptions.Everything, Me.user)

                ' The ray runs from 1 m above to 2 m below the user's position and ignores the
                ' user, so any hit means a surface within reach below.
                If r.DitHitAnything Then

                    'YES, begin the hit!
                    Me.airStompPhase = 4
                    ' Clearing tasks drops the fall and stomp animations, so phase 4 starts the
                    ' landing animation fresh.
                    Me.user.Task.ClearAllImmediately()


                Else
                    'NO, check the timer. If fall isn't completed in x seconds, stop.
                    If ((Now.Subtract(Me.airStompTime).TotalMilliseconds > 2000)) Then
                        ' No surface found within 2 s of diving, so the stomp ends without an
                        ' impact.
                        airStompStopLanding()
                    End If
                End If

            ElseIf Me.airStompPhase = 4 Then

                ' Phase 4 layers the landing crouch and the stomp; each tick starts whichever is
                ' missing, and once both run the impact happens.
                If Not (THelper.anim_isPlayingPedAnim(Me.user, "move_fall", "high_land_stand", 1.0)) Then

                    'start land stand animation..
                    THelper.anim_playPedAnim(Me.user, "move_fall", "high_land_stand", 100.0, THelper.animFlags.unk2_air, False, 1.0, 0.0)

                Else

                    ' Before 0.23 the landing plays at double speed to reach the crouch quickly;
                    ' past it the pose is held almost frozen.
                    If (THelper.anim_getAnimTime(Me.user, "move_fall", "high_land_stand") > 0.23) Then
                        THelper.anim_setAnimSpeed(Me.user, "move_fall", "high_land_stand", 0.0001) 'simply make it slow..
                    Else
                        THelper.anim_setAnimSpeed(Me.user, "move_fall", "high_land_stand", 2.0) 'back to normal
                    End If

                    'return to the stomp 
                    If Not (THelper.anim_isPlayingPedAnim(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 1.0)) Then

                        THelper.anim_playPedAnim(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 100, THelper.animFlags.endFrame Or THelper.animFlags.unk1_air Or THelper.animFlags.unk2_air, False, 1.0, 0.0)
                    Else

                        'mix timer begin
                        Me.airStompPhase = 5

                        'freeze the animation time
                        THelper.anim_setAnimTime(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.31)
                        ' The stomp jumps to 0.31, the impact frame, and phase 5 keeps it pinned
                        ' there.
                        THelper.anim_setAnimSpeed(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 2.0)

                        THelper.play3DSound(soundsPath & "v2AirStompHit.wav", Me.user, False, 1.0, 150.0, False)

                        ' Waits 25 ms between the hit sound and the blast; Script.Wait pauses this
                        ' whole script, not only this suit.
                        Script.Wait(25)
                        THelper.addExplosion(Me.user.Position, THelper.TExplosionType.Car, 0.2, 0.5, False, True, Me.user)


                        ' decals
                        Me.createRoundDecals(3)

                        'nearby entities
                        For Each nearbyEnt In World.GetNearbyEntities(Me.user.Position, 15.0F)

                            ' Errors are swallowed per entity, so one failing entity does not stop
                            ' the others in range.
                            Try
                                ' Skips the user and anything attached to the user.
                                If THelper.Exists(nearbyEnt) AndAlso nearbyEnt.Handle <> Me.user.Handle AndAlso Not (nearbyEnt.IsAttachedTo(Me.user)) Then

                                    ' powerF falls with distance but never below 0.2: 1.0 at 0 m,
                                    ' 0.5 at 7.5 m, and 0.2 from 12 m out to the 15 m search
                                    ' radius, because the ratio is capped at 0.8.
                                    Dim powerF = 1.0 - System.Math.Min(0.8, nearbyEnt.Position.DistanceTo(Me.user.Position) / 15.0F)


                                    THelper.fakeBulletHit(nearbyEnt, Me.user, False)

                                    If THelper.isPed(nearbyEnt) Then
                                        THelper.setPedToRagdoll(nearbyEnt, 1000, 1000, 0, True, True, False)
                                        ' Each ped takes between 100 and 200 damage at random.
                                        THelper.damagePed(nearbyEnt, 100 + (100 * rnd.NextDouble()), 1)
                                    ElseIf THelper.isVehicle(nearbyEnt) Then

                                        ' Vehicles are dented only if this ray reaches them first
                                        ' or they lie within 2.5 m.
                                        Dim r As RaycastResult = World.Raycast(Me.user.Position, nearbyEnt.Position, IntersectOptions.Everything, Me.user)
                                        Dim hitPos As Vector3 = Me.user.Position


                                        ' AndAlso binds tighter than OrElse, so this reads as (ray
                                        ' hit this vehicle) OrElse (closer than 2.5 m).
                                        If r.DitHitEntity AndAlso r.HitEntity.Handle = nearbyEnt.Handle OrElse ((nearbyEnt.Position.DistanceTo(Me.user.Position) < 2.5)) Then
                                            ' Five damage points at heights -0.5, -0.25, 0, 0.25
                                            ' and 0.5 spread the dent vertically.
                                            For plusZ As Double = -0.5 To 0.5 Step 0.25
                                                If r.DitHitEntity AndAlso r.HitEntity.Handle = nearbyEnt.Handle Then
                                                    hitPos = r.HitEntity.Position
                                                End If

                                                ' Aims at a point 2 m from hitPos toward the user,
                                                ' on the side facing the stomp.
                                                Dim newPos As Vector3 = hitPos + Vector3.Normalize(Me.user.Position - hitPos) * 2.0

                                                ' SET_VEHICLE_DAMAGE takes an offset relative to the
                                                ' vehicle, so the world point, raised by plusZ, is
                                                ' converted to local coordinates first.
                                                newPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, nearbyEnt, newPos.X, newPos.Y, _
                                                    newPos.Z + plusZ)

                                                ' Damage and radius are both 300 times powerF: 300
                                                ' at point blank and 60 at the far edge.
                                                Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, nearbyEnt, newPos.X, newPos.Y, newPos.Z, _
                                                        200 * powerF * 1.5, 200 * powerF * 1.5, 1)

                                            Next
                                        End If

                                    End If

                                    ' The launch direction points from the user to 1 m above the
                                    ' entity, which adds lift; speed is 15 times powerF, so from
                                    ' 15 up close down to 3 far away.
                                    nearbyEnt.Velocity = Vector3.Normalize(nearbyEnt.Position + Vector3.WorldUp - Me.user.Position) * 15.0 * powerF
                                    ' The same push is also applied as a force at an offset
                                    ' north-east of the entity's centre.
                                    nearbyEnt.ApplyForce(Vector3.Normalize(nearbyEnt.Position + Vector3.WorldUp - Me.user.Position) * 15.0 * powerF, Vector3.WorldNorth + Vector3.WorldEast)
                                End If
                            Catch

                            End Try

                        Next

                        'particles
                        THelper.ptfx_triggerOnEntity(Me.user, "ent_sht_dust", "core", Vector3.RelativeBottom, Vector3.Zero, 3, 1.0)
                        ' Dust and impact particles are triggered at the user's feet.
                        THelper.ptfx_triggerOnEntity(Me.user, "scr_reconstruct_pipe_impact", "scr_reconstructionaccident", Vector3.RelativeBottom * 0.5, Vector3.Zero, 1, 1.0)


                        'start the timer
                        Me.airStompTime = Now

                        If IsPlayer() Then
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "SwitchHUDMichaelOut", 500, False)
                        End If

                    End If

                End If


            ElseIf Me.airStompPhase = 5 Then

                ' Phase 5: whenever the stomp drifts past 0.31, it is pinned back and slowed to
                ' 0.01 so the impact pose holds.
                If (THelper.anim_getAnimTime(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot") > 0.31) Then
                    THelper.anim_setAnimTime(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.31)
                    THelper.anim_setAnimSpeed(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 0.01) 'simply make it slow..
                End If

                ' The landing crouch is held the same way for the rest of this phase.
                If (THelper.anim_getAnimTime(Me.user, "move_fall", "high_land_stand") > 0.23) Then
                    THelper.anim_setAnimSpeed(Me.user, "move_fall", "high_land_stand", 0.0001) 'simply make it slow..
                End If

                'Check the timer and restart from the beginning
                If ((Now.Subtract(Me.airStompTime).TotalMilliseconds > 500)) Then
                    ' 500 ms after impact the stomp ends and returns to phase 0.
                    airStompStopLanding()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Places decals around a point 0.95 m below the user's position. basicMult scales the
        ''' scatter radius, up to 0.5 times basicMult, and the size, basicMult plus a random 0 to 1.
        ''' Example: basicMult 3 gives a radius up to 1.5 m and sizes from 3 to 4.
        ''' </summary>
        Private Sub createRoundDecals(Optional ByVal basicMult As Double = 1)
            Dim decals As New List(Of THelper.TDecalTypes)
            ' Drawn once per call, so every decal from one call has the same size.
            Dim mult As Double = rnd.NextDouble()


            Dim pos = Me.user.Position + Vector3.WorldDown * 0.95


            decals.Add(THelper.TDecalTypes.bang_concrete_bang)
            decals.Add(THelper.TDecalTypes.bang_concrete_bang2)
            decals.Add(THelper.TDecalTypes.bang_glass)
            decals.Add(THelper.TDecalTypes.bang_glass2)
            ' Five passes of three decals each, at the centre height and 0.1 m below and above it,
            ' for 15 decals in total; each type is picked at random from the four listed.
            For i As Int16 = 1 To 5

                'main decals
                THelper.addDecal(pos.Around(basicMult * rnd.NextDouble * 0.5), decals(rnd.Next(0, decals.Count)), basicMult + mult, basicMult + mult, 20.0, 1.0, 0.1, 0.1, 0.1)
                THelper.addDecal(pos.Around(basicMult * rnd.NextDouble * 0.5) + Vector3.WorldDown * 0.1, decals(rnd.Next(0, decals.Count)), basicMult + mult, basicMult + mult, 20.0, 1.0, 0.1, 0.1, 0.1)
                THelper.addDecal(pos.Around(basicMult * rnd.NextDouble * 0.5) + Vector3.WorldUp * 0.1, decals(rnd.Next(0, decals.Count)), basicMult + mult, basicMult + mult, 20.0, 1.0, 0.1, 0.1, 0.1)
            Next

        End Sub

        ''' <summary>
        ''' Resets the stomp to idle and stops all three animations it may have started; the guard
        ''' makes calls while already idle do nothing.
        ''' </summary>
        Private Sub airStompStopLanding()
            If (Me.airStompPhase > 0) Then
                Me.airStompPhase = 0

                THelper.anim_stopPedAnim(Me.user, "move_fall", "fall_med", 2)
                THelper.anim_stopPedAnim(Me.user, "melee@small_wpn@streamed_core", "ground_attack_on_spot", 2)
                THelper.anim_stopPedAnim(Me.user, "move_fall", "high_land_stand", 2)
            End If
        End Sub


        ''' <summary>
        ''' Only arms a punch; the animation, hit and damage follow in v2ProcessMeleeAttack on later
        ''' ticks. It is ignored while in a vehicle, during a punch, while grabbedEnt exists, or
        ''' without enough energy.
        ''' </summary>
        Public Sub meleeAttack(ByVal victim As Entity, ByVal pPower As Double)

            If Not THelper.Exists(Me.user.CurrentVehicle) Then
                If Me.meleePhase = 0 Then  'don't break a grabbing...



                    If THelper.Exists(Me.grabbedEnt) Then Return

                    If hasEnergyForMeleeAttack() Then

                        Me.meleePhase = 1
                        Me.meleeVictim = victim
                        ' Weak requests are raised to at least 0.5, and any request of 1.0 or more
                        ' becomes a full 2.0 charge.
                        Me.meleePowerCharge = System.Math.Max(0.5, pPower)


                        If Me.meleePowerCharge >= 1.0 Then
                            Me.meleePowerCharge = 2.0
                        End If

                        Me.meleeVictimInToss = False

                        Me.user.Task.ClearAllImmediately()


                        ' With under 10 energy, a charged punch is downgraded to the weakest 0.5.
                        If (Me.energyAmount < 10 AndAlso Me.meleePowerCharge > 1.0) Then
                            Me.meleePowerCharge = 0.5
                        End If

                        If IsPlayer() AndAlso (Me.suitVersion > 1) Then
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "SwitchHUDMichaelOut", 500, False)
                        End If

                        If THelper.Exists(victim) Then
                            ' Casts 2 m straight ahead; if the ray already meets the victim the
                            ' heading is kept, otherwise the user turns to face it.
                            Dim r As RaycastResult = World.Raycast(Me.user.Position, Me.user.GetOffsetInWorldCoords(Vector3.RelativeFront * 2), IntersectOptions.Everything, Me.user)
                            If Not ((r.DitHitEntity AndAlso (r.HitEntity.Handle = victim.Handle))) Then
                                Me.user.Heading = THelper.directionToHeading(Vector3.Normalize(victim.Position - Me.user.Position))

                            End If

                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Per-tick driver of the punch. It first lets struck objects push what they touch, then
        ''' moves meleePhase from 1 to 2 to 3 and back to 0, using the playback time of
        ''' heavy_punch_a.
        ''' </summary>
        Private Sub v2ProcessMeleeAttack()
            ' Any struck entity still moving faster than 4 pushes every entity within 1 m that it
            ' touches along the user's facing at 7 times the charge, which gives chain knockback.
            For Each thing As Entity In Me.meleeHitObjects
                Try
                    If THelper.Exists(thing) AndAlso (thing.Velocity.Length > 4) Then
                        For Each thing2 As Entity In World.GetNearbyEntities(thing.Position, 1.0F)
                            Try
                                If THelper.Exists(thing2) AndAlso thing2.Handle <> thing.Handle AndAlso thing2.Handle <> Me.user.Handle AndAlso (thing2.IsTouching(thing) OrElse thing.IsTouching(thing2)) Then

                                    thing2.Velocity = THelper.RotationToDirection(Me.user.Rotation) * Me.meleePowerCharge * 7.0
                                    thing2.ApplyForce(THelper.RotationToDirection(Me.user.Rotation) * Me.meleePowerCharge * 7.0, Vector3.WorldNorth)

                                End If
                            Catch

                            End Try
                        Next
                    End If
                Catch

                End Try
            Next

            If Me.meleePhase > 0 Then

                If Me.meleePhase > 1 Then
                    ' In phases 2 and 3 the punch animation must still be playing; if it has
                    ' stopped, the punch ends at once.
                    If Not (Me.meleePhase > 1) OrElse Not THelper.anim_isPlayingPedAnim(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a", 1.0) Then

                        v2ProcessPunch()
                        Return
                    End If
                End If

                If Me.meleePhase = 1 Then

                    If Not THelper.anim_isPlayingPedAnim(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a", 1.0) Then

                        ' Phase 1 starts the punch; once it is seen playing, the else branch moves
                        ' on.
                        THelper.anim_playPedAnim(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a", 8.0, THelper.animFlags.unk2_air, False, 1.0, 0.0)
                    Else
                        Me.meleePhase = 2
                        THelper.anim_setAnimSpeed(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a", 1.1)
                        ' Skips the wind-up to 0.223 and plays slightly fast at 1.1.
                        THelper.anim_setAnimTime(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a", 0.223)
                    End If
                ElseIf Me.meleePhase = 2 Then

                    ' Lunge: until the victim is struck, its velocity shrinks by 10% each tick
                    ' while the user is drawn toward it.
                    If THelper.Exists(Me.meleeVictim) AndAlso Not Me.meleeVictimInToss Then
                        Me.meleeVictim.Velocity *= 0.9

                        If THelper.isPed(Me.meleeVictim) Then
                            ' Speed grows with distance: a victim 1.5 m away pulls the user at 15.
                            Me.user.Velocity = (Me.meleeVictim.Position - Me.user.Position) * 10.0
                            Me.user.Heading = THelper.directionToHeading(Vector3.Normalize(Me.meleeVictim.Position - Me.user.Position))
                        Else
                            Me.user.Velocity = THelper.RotationToDirection(Me.user.Rotation) * 10.0
                        End If

                    End If

                    ' Past 0.343, the strike frame, the hit is resolved exactly once and phase 3
                    ' begins.
                    If (THelper.anim_getAnimTime(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a") > 0.343) Then
                        Me.meleePhase = 3

                        If Me.meleePowerCharge < 1.0 Then
                            ' Uncharged punches cost no energy here and play v2Melee1, 2 or 3,
                            ' since rnd.Next(1, 4) returns 1 to 3.
                            THelper.play3DSound(soundsPath & "v2Melee" & rnd.Next(1, 4) & ".wav", Me.user, False, 0.45, 150.0, False)
                        Else
                            ' A charged punch spends all energy and is scaled by it: a charge of
                            ' 2.0 at 60 energy becomes 1.2. Both recovery timers then restart.
                            Me.meleePowerCharge = Me.meleePowerCharge * (Me.energyAmount / 100)
                            Me.energyAmount = 0.0

                            Me.timerRecoverEnergy = Now
                            CrysisNanosuit.energyRecoverTimer = Now
                        End If

                        ' Capsule of radius 0.2 from 0.55 m below the user's position to the right
                        ' hand; if it hits nothing, a wider 0.35 capsule from 0.3 m below is
                        ' tried.
                        Dim r As RaycastResult = World.RaycastCapsule(Me.user.Position + Vector3.WorldDown * 0.55, Me.user.GetBoneCoord(Bone.SKEL_R_Hand), 0.2, IntersectOptions.Everything, Me.user)

                        If Not (r.DitHitAnything) Then r = World.RaycastCapsule(Me.user.Position + Vector3.WorldDown * 0.3, Me.user.GetBoneCoord(Bone.SKEL_R_Hand), 0.35, IntersectOptions.Everything, Me.user)


                        If r.DitHitEntity Then

                            ' Kept so the struck entity can knock others over on later ticks until
                            ' the punch ends.
                            Me.meleeHitObjects.Add(r.HitEntity)

                            If THelper.Exists(Me.meleeVictim) AndAlso r.HitEntity.Handle = Me.meleeVictim.Handle Then Me.meleeVictimInToss = True

                            THelper.fakeBulletHit(r.HitEntity, Me.user, False)

                            If THelper.isPed(r.HitEntity) Then
                                THelper.setPedToRagdoll(r.HitEntity, 1000, 1000, 0, True, True, False)
                                THelper.playPainSound(r.HitEntity, THelper.TPainType.pain_punch_1)
                                ' Damage is 150 times the charge, with a floor of 0.5: 75 for the
                                ' weakest punch and 300 at full charge.
                                THelper.damagePed(r.HitEntity, 150 * System.Math.Max(0.5, Me.meleePowerCharge), 1)
                                THelper.playSoundFromEntity(-1, "Architect_Fall", r.HitEntity, "FBI_HEIST_SOUNDSET")


                                r.HitEntity.Velocity = THelper.RotationToDirection(Me.user.Rotation) * Me.meleePowerCharge * 7.0
                                r.HitEntity.ApplyForce(THelper.RotationToDirection(Me.user.Rotation) * Me.meleePowerCharge * 7.0, Vector3.WorldNorth)

                            ElseIf THelper.isVehicle(r.HitEntity) Then
                                ' Five dent points, as in the stomp, 2 m from the vehicle's centre
                                ' toward the user; damage is capped at 200 because the charge is
                                ' clamped to 1.
                                For plusZ As Double = -0.5 To 0.5 Step 0.25
                                    Dim newPos = r.HitEntity.Position
                                    newPos = newPos + Vector3.Normalize(Me.user.Position - r.HitEntity.Position) * 2.0

                                    newPos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, r.HitEntity, newPos.X, newPos.Y, _
                                        newPos.Z + plusZ)

                                    Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, r.HitEntity, newPos.X, newPos.Y, newPos.Z, _
                                            200 * System.Math.Min(1.0, Me.meleePowerCharge), 200 * System.Math.Min(1.0, Me.meleePowerCharge), 1)

                                Next

                                If Me.meleePowerCharge > 1.0 Then
                                    'will break vehicle's doors
                                    Dim veh As Vehicle = r.HitEntity
                                    ' On a charged punch, each door index from 0 to 7 breaks with
                                    ' a 35% chance.
                                    For door As Int16 = 0 To 7 'On GTA V they are 8
                                        If rnd.NextDouble < 0.35 Then veh.BreakDoor(door)
                                    Next
                                End If

                                r.HitEntity.Velocity = THelper.RotationToDirection(Me.user.Rotation) * Me.meleePowerCharge * 7.0
                                ' The force, unlike the velocity, gets an extra quarter upward,
                                ' which lifts the vehicle a little.
                                r.HitEntity.ApplyForce((THelper.RotationToDirection(Me.user.Rotation) + Vector3.WorldUp * 0.25) * Me.meleePowerCharge * 7.0, Vector3.WorldNorth)

                            Else
                                ' Entities that are neither peds nor vehicles get a small blast
                                ' and a stronger push, 12 instead of 7 times the charge.
                                THelper.addExplosion(r.HitEntity.Position, THelper.TExplosionType.Car, 0.1, 0.0, False, False, Nothing)
                                r.HitEntity.Velocity = THelper.RotationToDirection(Me.user.Rotation) * Me.meleePowerCharge * 12.0
                                r.HitEntity.ApplyForce(THelper.RotationToDirection(Me.user.Rotation) * Me.meleePowerCharge * 12.0, Vector3.WorldNorth)
                            End If
                        End If


                    End If
                ElseIf Me.meleePhase = 3 Then
                    If THelper.Exists(Me.meleeVictim) AndAlso Not Me.meleeVictimInToss Then
                        Me.meleeVictim.Velocity *= 0.9

                        If THelper.isPed(Me.meleeVictim) Then
                            Me.user.Velocity = (Me.meleeVictim.Position - Me.user.Position) * 10.0
                            Me.user.Heading = THelper.directionToHeading(Vector3.Normalize(Me.meleeVictim.Position - Me.user.Position))
                        Else
                            Me.user.Velocity = THelper.RotationToDirection(Me.user.Rotation) * 10.0
                        End If

                    End If

                    ' Past 0.588 the follow-through is done and the punch ends.
                    If (THelper.anim_getAnimTime(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a") > 0.588) Then
                        v2ProcessPunch()
                    End If

                End If
            End If

        End Sub

        ''' <summary>
        ''' Ends the punch: it resets the phase, forgets struck objects and stops the punch
        ''' animation. The guard makes repeated calls harmless.
        ''' </summary>
        Private Sub v2ProcessPunch()
            If Me.meleePhase > 0 Then

                Me.meleePhase = 0
                Me.meleeHitObjects.Clear()

                THelper.anim_stopPedAnim(Me.user, "melee@unarmed@streamed_core", "heavy_punch_a", 2)
            End If
        End Sub
#End Region


        ''' <summary>
        ''' Suit version 1 has no armour mode. Turning armour on needs at least 10 energy, otherwise
        ''' the flip is undone silently. Each real toggle stops and drops runSpeedHowl.
        ''' </summary>
        Public Sub toggleV2ArmorMode()
            If Me.suitVersion = 1 Then Return

            Me.v2ArmorEnabled = Not Me.v2ArmorEnabled

            If Me.v2ArmorEnabled AndAlso Me.energyAmount < 10 Then
                Me.v2ArmorEnabled = False
            Else

                If Me.runSpeedHowl IsNot Nothing Then
                    Me.runSpeedHowl.Stop()
                End If

                Me.runSpeedHowl = Nothing

                If Me.v2ArmorEnabled Then
                    THelper.play3DSound(soundsPath & "V2ArmorOn.wav", Me.user, False, 0.75, 150.0, False)

                    If IsPlayer() Then
                        Native.Function.Call(Hash._START_SCREEN_EFFECT, "SwitchHUDMichaelOut", 300, False)
                    End If
                Else

                    THelper.play3DSound(soundsPath & "V2ArmorOff.wav", Me.user, False, 0.75, 150.0, False)
                End If


            End If

        End Sub

        ''' <summary>
        ''' Polls mode each call; bModeChanged is raised and ManageAttachments runs only on the
        ''' first call after mode changes.
        ''' </summary>
        Private Sub checkModeChange()
            If Not (Me.curMode = Me.mode) Then

                Me.curMode = Me.mode
                Me.bModeChanged = True

                ManageAttachments()

            End If
        End Sub

        ''' <summary>
        ''' Plays armoured footsteps only with armour on and speed above 1. Each foot casts from 0.2
        ''' m above to 0.1 m below its bone; contact plays a step once, and lifting the foot rearms
        ''' it.
        ''' </summary>
        Private Sub modesManageFS()
            If footStepsMuted Then Return

            If Me.v2ArmorEnabled AndAlso Me.user.Velocity.Length > 1 Then

                Dim r As RaycastResult
                Dim pos As Vector3
                Dim tmode As String

                pos = Me.user.GetBoneCoord(Bone.SKEL_L_Foot)
                r = World.Raycast(pos + Vector3.WorldUp * 0.2, pos + Vector3.WorldDown * 0.1, IntersectOptions.Everything, Me.user)
                ' tmode is always "walk" here, so the file played is v2walkArmorStep.wav.
                tmode = "walk"

                If r.DitHitAnything Then
                    If Me.footStepLeft Then
                        Me.footStepLeft = False
                        THelper.play3DSound(soundsPath & "v2" & tmode & "ArmorStep.wav", Me.user, False, 0.35, 150.0, False)
                    End If
                Else
                    Me.footStepLeft = True
                End If

                pos = Me.user.GetBoneCoord(Bone.SKEL_R_Foot)
                r = World.Raycast(pos + Vector3.WorldUp * 0.2, pos + Vector3.WorldDown * 0.1, IntersectOptions.Everything, Me.user)

                If r.DitHitAnything Then
                    If Me.footStepRight Then
                        Me.footStepRight = False
                        THelper.play3DSound(soundsPath & "v2" & tmode & "ArmorStep.wav", Me.user, False, 0.35, 150.0, False)
                    End If
                Else
                    Me.footStepRight = True
                End If
            End If
        End Sub

    End Class

End Class
