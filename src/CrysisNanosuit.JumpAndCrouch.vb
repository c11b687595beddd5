' Runs a suit wearer's crouch walk, suit-powered jumps, mid-air steering, heavy landings and the
' coloured suit lights. A jump request in bJump is consumed by processJump. It checks energy, mode
' and grounding, then moves jumpStep from 1 to 2 to launch and sets bWasJumping. While airborne it
' steers, adds growing gravity and loops a frozen fall pose until a capsule cast finds ground.
' Landing scales damage to peds, vehicles and the suit's armor by the last downward speed, and
' plays a landing animation that updateCrouch waits for. Timers such as timerMoveFwd count as a
' held input when set less than 100 ms ago.
Imports System
Imports System.Math
Imports System.Drawing
Imports System.Xml.Linq

Imports GTA
Imports GTA.Native
Imports GTA.Math


Partial Public Class CrysisNanosuit
    Inherits Script


    Partial Private Class TNanosuit

        Public user As Ped  'script user, note that there may be more users that have a suit, don't assume he is the player.

        ''' <summary>
        ''' processJump resets this to Now on every accepted jump, including half-strength jumps
        ''' that cost no energy.
        ''' </summary>
        Public timerRecoverEnergy As Date 'last time energy usage has ended

        ''' <summary>
        ''' Nonzero blocks jump start, air steering, the fall handling and the landing animation and
        ''' effects.
        ''' </summary>
        Private specialMoveStep As Short
        ''' <summary>
        ''' Nonzero keeps the crouch animation from playing.
        ''' </summary>
        Private attackStep As Short
        ''' <summary>
        ''' Flipped by toggleCrouch and cleared by stopCrouch; it only requests crouching, and
        ''' updateCrouch decides whether the animation runs.
        ''' </summary>
        Private crouchEnabled As Boolean
        ''' <summary>
        ''' Treated as "moving backwards" while it is less than 100 ms old.
        ''' </summary>
        Public timerMoveBwd As Date
        Private crouchBackwards As Boolean
        ''' <summary>
        ''' Manual playback position used to run the crouch run animation in reverse.
        ''' </summary>
        Private crouchAnimTime As Double
        ''' <summary>
        ''' Set only after a crouch animation is confirmed playing, and stopCrouch stops the
        ''' animations only while it is set.
        ''' </summary>
        Private crouchAnimActive As Boolean

        ''' <summary>
        ''' fallAnimTime and fallAnimDirection ping-pong the fall pose between 0.1552 and about
        ''' 0.1952. Both start at zero, so the first airborne update sets the direction to 1 and the
        ''' time climbs from 0 into that band.
        ''' </summary>
        Private fallAnimTime As Double
        Private fallAnimDirection As Short
        ''' <summary>
        ''' True while the landing animation plays after touchdown; it blocks crouching.
        ''' </summary>
        Private landingAnimActive As Boolean
        Public timerMoveFwd As Date
        Public timerSprint As Date
        ''' <summary>
        ''' A jump press within the last 100 ms, during the first 500 ms of a jump, adds lift
        ''' instead of extra gravity.
        ''' </summary>
        Public timerJumping As Date
        Public timerSinceJumpStart As Date
        ''' <summary>
        ''' Heading captured at jump start; the ped is turned back to it each update while the suit
        ''' jump lasts.
        ''' </summary>
        Public jumpDir As Vector3
        ''' <summary>
        ''' Velocity from the last airborne update; its downward Z sets how hard the landing hits.
        ''' </summary>
        Private lastAirVelocity As Vector3
        ''' <summary>
        ''' Extra downward speed added per airborne update. It resets to 0 on leaving the ground and
        ''' grows by 0.02 each update.
        ''' </summary>
        Private fallAcceleration As Double


        ''' <summary>
        ''' Draws two lights 0.2 in front of and behind a bone along the ped's heading. Colour comes
        ''' from the mode, and intensity is 0.5 × dayCoef × lightCoef; for example, stealth at hour
        ''' 12 gives 0.5 × 15 × 2 = 15. A missing offset is the zero vector.
        ''' </summary>
        Private Sub drawSuitLight(ByVal bone As Bone, Optional ByVal offset As Vector3 = Nothing, Optional ByVal rad As Double = 0.35)
            Dim c As Color = Color.Red
            Dim lightCoef As Double = 1.0
            ' Armor mode shows no lights unless stealth or v2 armor is on.
            If mode = TNanosuitMode.armor AndAlso Not bStealthMode AndAlso Not v2ArmorEnabled Then Exit Sub
            ' Speed mode or v2 armor is tested first, so it gives white even while stealth is on.
            If mode = TNanosuitMode.speed OrElse v2ArmorEnabled Then
                c = Color.White
            ElseIf mode = TNanosuitMode.stealth OrElse bStealthMode Then
                c = Color.FromArgb(255, 100, 100, 255)
                lightCoef = 2
            ElseIf mode = TNanosuitMode.strength Then
                c = Color.Red
            End If

            Dim dir As Vector3 = THelper.HeadingToDirection(user.Heading)
            Dim dayCoef As Double = 1

            ' Brightness follows the game hour, peaking at 15 from 10 to 16 and dropping to 1 from
            ' 21 through 5.
            Select Case World.CurrentDayTime.Hours
                Case 6, 7
                    dayCoef = 4
                Case 8, 9
                    dayCoef = 10
                Case 10, 11, 12, 13, 14, 15, 16
                    dayCoef = 15
                Case 17, 18, 19
                    dayCoef = 5
                Case 20
                    dayCoef = 2
                Case Else
                    dayCoef = 1
            End Select

            dayCoef *= lightCoef

            Dim drawPos As Vector3

            drawPos = user.GetBoneCoord(bone) + offset + dir * 0.2

            World.DrawLightWithRange(drawPos, c, rad, 0.5 * dayCoef)

            drawPos = user.GetBoneCoord(bone) + offset - dir * 0.2

            World.DrawLightWithRange(drawPos, c, rad, 0.5 * dayCoef)

        End Sub


        Private Sub drawSuitLights()
            ' A 0.1-long vector toward the ped's right, from the difference of two world offsets;
            ' left limbs use it negated so their lights sit on the outer side.
            Dim sideOffset As Vector3 = Vector3.Normalize(user.GetOffsetInWorldCoords(Vector3.RelativeRight) - user.GetOffsetInWorldCoords(Vector3.Zero)) * 0.1

            drawSuitLight(Bone.SKEL_Spine0)
            drawSuitLight(Bone.SKEL_Spine3)
            drawSuitLight(Bone.SKEL_Neck_1)
            drawSuitLight(Bone.SKEL_R_UpperArm, sideOffset)
            drawSuitLight(Bone.SKEL_L_UpperArm, sideOffset * -1)
            drawSuitLight(Bone.SKEL_R_Forearm, sideOffset)
            drawSuitLight(Bone.SKEL_L_Forearm, sideOffset * -1)
            drawSuitLight(Bone.SKEL_R_Hand)
            drawSuitLight(Bone.SKEL_L_Hand)

            drawSuitLight(Bone.MH_R_Knee, sideOffset)
            drawSuitLight(Bone.MH_L_Knee, sideOffset * -1)
            ' Each knee gets a second light 0.2 higher, and the feet use a smaller 0.2 radius.
            drawSuitLight(Bone.MH_R_Knee, Vector3.WorldUp * 0.2 + sideOffset)
            drawSuitLight(Bone.MH_L_Knee, Vector3.WorldUp * 0.2 + sideOffset * -1)
            drawSuitLight(Bone.SKEL_R_Foot, Vector3.WorldUp * 0.2 + sideOffset, 0.2)
            drawSuitLight(Bone.SKEL_L_Foot, Vector3.WorldUp * 0.2 + sideOffset * -1, 0.2)

        End Sub


        ''' <summary>
        ''' In a vehicle crouch can only be switched off, with its animations stopped; on foot the
        ''' flag simply flips.
        ''' </summary>
        Public Sub toggleCrouch()
            If Exists(user.CurrentVehicle) Then
                If crouchEnabled Then stopCrouch()
            Else
                crouchEnabled = Not crouchEnabled
            End If
        End Sub


        Private Sub stopCrouch()
            crouchEnabled = False

            If crouchAnimActive Then
                crouchAnimActive = False

                anim_stopPedAnim(user, "move_crouch_proto", "idle", 2)
                anim_stopPedAnim(user, "move_crouch_proto", "run", 2)
                anim_stopPedAnim(user, "move_crouch_proto", "sprint", 2)
            End If
        End Sub


        ''' <summary>
        ''' Crouch animations play only when on foot, crouch is requested and no aiming, attacking,
        ''' jumping, throwing, falling or landing is under way. Otherwise any running crouch
        ''' animation is stopped.
        ''' </summary>
        Private Sub updateCrouch()

            If Not Exists(user.CurrentVehicle) AndAlso Not user.IsGettingIntoAVehicle Then

                Dim isOnFoot As Boolean = Not isButtonPressed(controls.INPUT_AIM) AndAlso
                                    Not isButtonPressed(controls.INPUT_ATTACK) AndAlso
                                    Not isButtonPressed(controls.INPUT_JUMP) AndAlso
                                    jumpStep = 0 AndAlso throwEntStep = 0 AndAlso
                                    Not inMidAir AndAlso Not bWasJumping AndAlso
                                    attackStep = 0 AndAlso Not landingAnimActive

                If crouchEnabled AndAlso isOnFoot Then

                    Dim animName As String = "idle"
                    Dim runMult As Double = 1.1

                    ' Forward input picks the run clip and turns the ped to the camera direction;
                    ' backward input picks the same clip played in reverse.
                    If (Now.Subtract(timerMoveFwd).TotalMilliseconds < 100) Then
                        animName = "run"
                        crouchBackwards = False
                        user.Heading = directionToHeading(GameplayCamera.Direction)

                    ElseIf (Now.Subtract(timerMoveBwd).TotalMilliseconds < 100) Then
                        animName = "run"
                        crouchBackwards = True
                    End If

                    ' Sprint raises the forward crouch speed from 1.1 to 1.8.
                    If isButtonPressed(controls.INPUT_SPRINT) Then
                        runMult = 1.8
                    End If

                    ' The first update only starts the clip; crouchAnimActive is set on a later
                    ' update, once the clip is seen playing.
                    If Not anim_isPlayingPedAnim(user, "move_crouch_proto", animName, 1) Then
                        anim_playPedAnim(user, "move_crouch_proto", animName, 16, animFlags.FullAnimDecompose Or animFlags.PlayInstantly, False, 1, 0)

                    Else
                        crouchAnimActive = True

                        ' Backwards, the clip is nearly frozen and scrubbed down by 0.01 per
                        ' update, wrapping below 0 to 0.99; for example, 0.005 becomes -0.005 and
                        ' is reset to 0.99.
                        If crouchBackwards Then
                            anim_setAnimSpeed(user, "move_crouch_proto", animName, 0.001)
                            anim_setAnimTime(user, "move_crouch_proto", animName, crouchAnimTime)

                            crouchAnimTime -= 0.01

                            If crouchAnimTime < 0 Then crouchAnimTime = 0.99
                        Else
                            anim_setAnimSpeed(user, "move_crouch_proto", animName, runMult)
                        End If

                    End If


                ElseIf crouchAnimActive Then
                    stopCrouch()
                End If

            ElseIf crouchEnabled Then
                stopCrouch()
            End If

        End Sub


        ''' <summary>
        ''' Handles the whole jump cycle in one call: start request, two-step launch, air control,
        ''' gravity and fall pose, then landing impact and landing animation cleanup.
        ''' </summary>
        Private Sub processJump()
            setEntityProofs(user, False, True, True, True, False, False, False, False)
            avoidRagdoll(user, 5000, False, True)

            Dim rc As RaycastResult
            ' Ground test: a 0.3-radius capsule cast 1.5 down from the ped that ignores the ped
            ' itself.
            rc = World.RaycastCapsule(user.Position, user.Position + Vector3.WorldDown * 1.5, 0.3, IntersectOptions.Everything, user)

            If bJump Then
                ' The request is cleared before the checks, so a rejected jump is not retried.
                bJump = False
                If Exists(user.CurrentVehicle) OrElse specialMoveStep > 0 Then Exit Sub
                ' Version 1 needs at least 35 energy and strength mode.
                If suitVersion = 1 AndAlso energyAmount - 35 < 0 Then Exit Sub
                If jumpStep <> 0 OrElse bWasJumping OrElse user.IsClimbing OrElse user.IsVaulting OrElse (mode <> TNanosuitMode.strength AndAlso suitVersion = 1) Then Exit Sub

                ' Rejects only when not grounded, not in water and falling faster than 2, so a
                ' jump can start from water or a slow drop.
                If Not (Not user.IsInAir AndAlso rc.DitHitAnything AndAlso user.Velocity.Z <= 0) AndAlso Not user.IsInWater AndAlso user.Velocity.Z < -2 Then Exit Sub

                ' Version 1 always jumps at full strength; other versions use jumpStrength as set
                ' elsewhere.
                If suitVersion = 1 Then jumpStrength = 1

                jumpDir = THelper.HeadingToDirection(user.Heading)

                Dim groundVel As Vector3 = user.Velocity
                groundVel.Z = 0
                jumpFwdCoef = groundVel.Length()

                ' Forward input makes the forward speed at least 7, or 12 while sprinting, else
                ' double the ground speed. Sprinting at ground speed 5 gives max(12, 10) = 12; at
                ' 8 it gives 16.
                If Now.Subtract(timerMoveFwd).TotalMilliseconds < 100 Then
                    If Now.Subtract(timerSprint).TotalMilliseconds < 100 Then
                        jumpFwdCoef = Max(12, jumpFwdCoef * 2)
                    Else
                        jumpFwdCoef = Max(7, jumpFwdCoef * 2)
                    End If
                End If

                timerSinceJumpStart = Now

                ' Tasks are cleared and horizontal speed doubled for the wind-up; Z is dropped.
                user.Task.ClearAllImmediately()
                user.Velocity = groundVel * 2

                ' Below 20 energy a version 2 or later jump drops to half strength. Half-strength
                ' jumps cost nothing, while version 1 always pays 35.
                If suitVersion > 1 AndAlso energyAmount - 20 < 0 Then jumpStrength = 0.5

                If suitVersion = 1 Then
                    energyAmount -= 35
                ElseIf jumpStrength > 0.5 Then
                    energyAmount -= 20
                End If

                lastJumpTime = Now
                timerRecoverEnergy = Now

                If energyAmount <= 0 Then
                    energyAmount = 0
                    energyDepleted()
                End If

                ' Launch runs over the next updates: step 1 waits for the wind-up clip, and step 2
                ' releases the jump.
                jumpStep = 1

            End If


            ' Step 1 starts the landing clip as a crouch wind-up. Once it is playing, the clip is
            ' rewound to 0 and the step advances.
            If jumpStep = 1 Then
                If Not anim_isPlayingPedAnim(user, "move_fall", "high_land_stand", 1) Then
                    anim_playPedAnim(user, "move_fall", "high_land_stand", 8, animFlags.Secondary Or animFlags.FullAnimDecompose, False, 1, 0)
                Else
                    anim_setAnimTime(user, "move_fall", "high_land_stand", 0)
                    If suitVersion = 1 Then play3DSound(soundsPath & "jump.wav", user, False, 1, 150, False)
                    jumpStep = 2
                End If
            ElseIf jumpStep = 2 Then
                ' Step 2 plays the clip at double speed. The ped launches when the clip passes
                ' 0.115 on version 1, 0.1 otherwise, or when it stops.
                Dim stopAt As Double = 0.115
                If suitVersion > 1 Then stopAt = 0.1

                anim_setAnimSpeed(user, "move_fall", "high_land_stand", 2)

                If anim_getAnimTime(user, "move_fall", "high_land_stand") > stopAt OrElse Not anim_isPlayingPedAnim(user, "move_fall", "high_land_stand", 1) Then
                    anim_stopPedAnim(user, "move_fall", "high_land_stand", 2)
                    jumpStep = 0
                    ' Launch sets 12 × jumpStrength upward plus jumpFwdCoef along the heading;
                    ' strength 1 with coefficient 12 gives 12 up and 12 forward.
                    user.Velocity = Vector3.WorldUp * 12 * jumpStrength + THelper.HeadingToDirection(user.Heading) * jumpFwdCoef
                    user.ApplyForce(Vector3.WorldUp * 12 * jumpStrength)

                    If suitVersion > 1 Then
                        If jumpStrength > 0.5 Then
                            play3DSound(soundsPath & "v2BigJump" & rnd.Next(1, 4) & ".wav", user, False, 0.75, 150, False)

                            If isPlayer() Then
                                Native.Function.Call(Hash._START_SCREEN_EFFECT, "SwitchHUDMichaelOut", 500, False)
                            End If
                        Else
                            play3DSound(soundsPath & "v2JumpStart" & rnd.Next(1, 4) & ".wav", user, False, 0.5, 150, False)
                        End If
                    End If

                    ' Resets after each launch, so the next jump is half strength unless raised
                    ' again.
                    jumpStrength = 0.5

                    Native.Function.Call(Hash.FORCE_PED_AI_AND_ANIMATION_UPDATE, user)
                    Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL, user, True)

                    bWasJumping = True
                End If
            End If


            ' Air control: below jumpFwdCoef horizontal speed a forward force of 3 is added; at or
            ' above it, horizontal speed is clamped to exactly that value along the heading,
            ' keeping vertical speed.
            If (bWasJumping OrElse inMidAir) AndAlso specialMoveStep = 0 Then
                toggleControl(controls.INPUT_LOOK_BEHIND, False)

                If jumpStep > 0 AndAlso jumpDir <> Vector3.Zero Then
                    user.Heading = directionToHeading(jumpDir)
                End If

                Dim fwdVel As Vector3 = user.Velocity
                fwdVel.Z = 0

                If fwdVel.Length() < jumpFwdCoef Then
                    user.ApplyForce(THelper.HeadingToDirection(user.Heading) * 3)

                Else
                    fwdVel = THelper.HeadingToDirection(user.Heading) * jumpFwdCoef
                    fwdVel.Z = user.Velocity.Z
                    user.Velocity = fwdVel
                End If
            End If


            ' Airborne when not grounded and not in water, and either falling faster than 2 or
            ' after a suit jump.
            If specialMoveStep = 0 AndAlso Not (Not user.IsInAir AndAlso rc.DitHitAnything AndAlso user.Velocity.Z <= 0) AndAlso Not user.IsInWater AndAlso (user.Velocity.Z < -2 OrElse bWasJumping) Then

                If Not inMidAir Then
                    inMidAir = True

                    ' For a plain fall, steering uses the current horizontal speed rather than the
                    ' last jump's value.
                    If Not bWasJumping Then
                        Dim vWithoutZ As Vector3 = user.Velocity
                        vWithoutZ.Z = 0
                        jumpFwdCoef = vWithoutZ.Length()
                    End If

                    fallAcceleration = 0
                End If

                Dim v2WasApplied As Boolean = False

                If bWasJumping AndAlso Now.Subtract(timerJumping).TotalMilliseconds < 100 AndAlso Now.Subtract(timerSinceJumpStart).TotalMilliseconds < 500 Then
                    user.ApplyForce(Vector3.WorldUp)
                    v2WasApplied = True
                End If

                If jumpDir <> Vector3.Zero AndAlso bWasJumping Then
                    user.Heading = directionToHeading(jumpDir)
                End If

                ' Gravity grows each update: 0.5, then 0.52, 0.54 and so on, skipped while
                ' jump-held lift is applied.
                If Not v2WasApplied Then
                    user.Velocity += Vector3.WorldDown * (0.5 + fallAcceleration)
                    fallAcceleration += 0.02
                End If

                ' The fall clip is almost frozen and scrubbed 0.001 per update within its band.
                If Not anim_isPlayingPedAnim(user, "move_fall", "fall_med", 1) Then
                    anim_playPedAnim(user, "move_fall", "fall_med", 12, animFlags.Secondary Or animFlags.FullAnimDecompose, False, 1, 0)
                Else

                    anim_setAnimSpeed(user, "move_fall", "fall_med", 0.0015)
                    anim_setAnimTime(user, "move_fall", "fall_med", fallAnimTime)
                    fallAnimTime = fallAnimTime + fallAnimDirection * 0.001
                    If fallAnimTime > 0.19519999999999998 Then
                        fallAnimDirection = -1
                    ElseIf fallAnimTime < 0.1552 Then
                        fallAnimDirection = 1
                    End If
                End If

                Native.Function.Call(Hash.FORCE_PED_AI_AND_ANIMATION_UPDATE, user)
                Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL, user, True)

                lastAirVelocity = user.Velocity

            Else
                ' Touchdown: the multiplier is min(-Z, 25) / 25, so a landing at -20 gives 0.8,
                ' and zero or upward speed gives 0 or less.
                If inMidAir Then
                    inMidAir = False
                    bWasJumping = False

                    Dim dmgMultiplier As Double = Min(lastAirVelocity.Z * -1, 25) / 25

                    If specialMoveStep = 0 Then
                        anim_stopPedAnim(user, "move_fall", "fall_med", 2)
                        user.Task.ClearAllImmediately()
                        anim_playPedAnim(user, "move_fall", "high_land_stand", 8, animFlags.Secondary Or animFlags.FullAnimDecompose, False, 1, 0)
                        landingAnimActive = True


                        ' Armor is lost only above 0.75, that is falling faster than 18.75; at 0.8
                        ' that is 8 armor.
                        If dmgMultiplier > 0.75 Then
                            armorAmount -= 10 * dmgMultiplier
                            timerLastDamage = Now
                            If armorAmount <= 0 Then
                                armorAmount = 0
                                onArmorDepleted()
                            End If
                        End If
                    End If

                    Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL, user, False)

                    ' Probes capsules 1.5 below the ped at offsets from -0.5 to 0.5 in steps of
                    ' 0.1 on the front-left diagonal, stopping at the first entity hit.
                    Dim i As Double = -0.5

                    Do
                        rc = World.RaycastCapsule(user.Position, user.GetOffsetInWorldCoords(Vector3.RelativeBottom * 1.5 + Vector3.RelativeFront * i + Vector3.RelativeLeft * i), 0.15, IntersectOptions.Everything, user)

                        If rc.DitHitEntity Then Exit Do

                        i += 0.1
                    Loop Until i > 0.5

                    If rc.DitHitEntity Then
                        fakeBulletHit(rc.HitEntity, user, False)

                        If isPed(rc.HitEntity) Then
                            playPainSound(rc.HitEntity, TPainType.pain_small_fall)
                            setPedToRagdoll(rc.HitEntity, 1000, 1000, 0, True, True, False)
                            ' A landed-on ped takes 110 × multiplier damage, for example 88 at
                            ' 0.8, and is pushed away and down by 10 × multiplier.
                            damagePed(rc.HitEntity, CInt(110 * dmgMultiplier), 1)
                            rc.HitEntity.Velocity = (rc.HitEntity.Position - user.Position + Vector3.WorldDown) * dmgMultiplier * 10
                            rc.HitEntity.ApplyForce((rc.HitEntity.Position - user.Position + Vector3.WorldDown) * dmgMultiplier * 10)

                            ptfx_triggerOnPedBone(rc.HitEntity, Bone.SKEL_Head, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 1, 1)

                        ElseIf isVehicle(rc.HitEntity) Then
                            rc.HitEntity.Velocity = Vector3.WorldDown * dmgMultiplier * 20
                            rc.HitEntity.ApplyForce(Vector3.WorldDown * dmgMultiplier * 20)

                            Dim pos As Vector3

                            ' Five dents at heights -0.5 to 0.5, each placed 2 units from the
                            ' vehicle toward the user's feet and converted to the vehicle's local
                            ' coordinates.
                            For x As Double = -0.5 To 0.5 Step 0.25
                                pos = rc.HitEntity.Position + Vector3.Normalize(user.Position + Vector3.WorldDown * 0.65 - rc.HitEntity.Position) * 2

                                pos = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, rc.HitEntity, pos.X, pos.Y, pos.Z + x)

                                Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, rc.HitEntity, pos.X, pos.Y, pos.Z, 300 * dmgMultiplier, 300 * dmgMultiplier, 1)
                            Next

                            Dim vehicle As Vehicle = rc.HitEntity

                            ' Above 0.75, each of doors 0 to 7 breaks with a 50% chance.
                            If dmgMultiplier > 0.75 Then
                                For i = 0 To 7
                                    If rnd.NextDouble < 0.5 Then
                                        vehicle.BreakDoor(CType(i, VehicleDoor))
                                    End If
                                Next

                                ptfx_triggerOnPedBone(user, Bone.SKEL_R_Foot, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5, 1)
                                ptfx_triggerOnPedBone(user, Bone.SKEL_L_Foot, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5, 1)
                            End If

                            If dmgMultiplier > 0.5 Then
                                vehicle.SmashWindow(VehicleWindow.BackLeftWindow)
                                vehicle.SmashWindow(VehicleWindow.BackRightWindow)
                                vehicle.SmashWindow(VehicleWindow.FrontLeftWindow)
                                vehicle.SmashWindow(VehicleWindow.FrontRightWindow)
                            End If

                        Else
                            If dmgMultiplier > 0.5 Then
                                ptfx_triggerOnPedBone(user, Bone.SKEL_R_Foot, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5, 1)
                                ptfx_triggerOnPedBone(user, Bone.SKEL_L_Foot, "bul_carmetal", "scr_fbi5a", Vector3.Zero, Vector3.Zero, 2.5, 1)
                                addExplosion(rc.HitEntity.Position, TExplosionType.Bike, 0.1, 0, False, False, Nothing)
                                user.Velocity = Vector3.Zero
                            End If

                        End If
                    End If

                    ' Above 0.5, peds within 3 units are ragdolled and pushed 2 away. Errors are
                    ' swallowed per ped so the loop continues.
                    If dmgMultiplier > 0.5 Then
                        Dim peds As Ped() = World.GetNearbyPeds(user.Position, 3)
                        Dim tPed As Ped

                        For x As Integer = 0 To peds.Length - 1
                            tPed = peds(x)
                            Try
                                If Exists(tPed) AndAlso tPed.Handle <> user.Handle Then
                                    setPedToRagdoll(tPed, 1000, 1000, 0, True, True, False)
                                    tPed.Velocity = Vector3.Normalize(tPed.Position - user.Position) * 2
                                    tPed.ApplyForce(Vector3.Normalize(tPed.Position - user.Position) * 2, Vector3.WorldNorth + Vector3.WorldEast)
                                End If
                            Catch
                            End Try
                        Next

                    End If

                    ' Sound plays only on version 2 or later, and the rock effect scales with the
                    ' multiplier.
                    If specialMoveStep = 0 Then
                        If suitVersion > 1 Then play3DSound(soundsPath & "v2JumpEnd" & rnd.Next(1, 4) & ".wav", user, False, 0.5, 150, False)
                        ptfx_triggerOnEntity(user, "ent_dst_rocks", "core", Vector3.RelativeBottom * 0.75, Vector3.Zero, 1.2 * dmgMultiplier, 1)
                    End If

                    jumpStrength = 0.5
                Else
                    ' On the ground, the landing clip is cut at 0.2, or at 0.1 while moving
                    ' forward, which clears the block on crouching.
                    Dim t As Double = 0.2

                    If Now.Subtract(timerMoveFwd).TotalMilliseconds < 100 Then t = 0.1

                    If specialMoveStep = 0 AndAlso anim_getAnimTime(user, "move_fall", "high_land_stand") > t Then
                        anim_stopPedAnim(user, "move_fall", "high_land_stand", 2)
                        landingAnimActive = False
                    End If

                    ' Clears the flag if the clip ended some other way, so crouching is not left
                    ' blocked.
                    If landingAnimActive AndAlso Not anim_isPlayingPedAnim(user, "move_fall", "high_land_stand", 1) Then
                        landingAnimActive = False
                    End If
                End If
            End If

        End Sub

    End Class

End Class
