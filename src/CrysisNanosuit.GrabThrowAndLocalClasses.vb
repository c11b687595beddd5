' Drives a nanosuit user's melee grab and throw of other entities as step counters advanced over
' repeated calls, and defines small HUD and menu helper classes. attack() takes the suit out of
' stealth, charges strength energy and, when something is held, hands it to throwEnt. grabEnt arms
' grabPedStep at 1, doGrab advances it through steps 1 to 4 by checking animation times, and
' cancelGrab resets it to 0. throwEnt arms throwEntStep at 1, doThrowEntity advances it to 3, and
' endThrow resets both counters. TEffect and TAttacker add themselves to the shared effectList and
' damageMarkers lists and remove themselves once their opacity runs out.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class CrysisNanosuit
    Inherits Script

#Region "Local classes"

    Partial Private Class v2Item
        Private coordOfs As Vector2
        Private sro As Vector2
        Private sph As Vector2
        ''' <summary>
        ''' Field initializers run before this body, so startSpin already holds its random start
        ''' angle, a whole number from 0 to 360, when spinAngle copies it.
        ''' </summary>
        Public Sub New(ByVal pPos As Vector2, ByVal pSize As Vector2, ByVal pSpinOffset As Vector2)
            pos = pPos
            size = pSize
            spinOffset = pSpinOffset
            spinAngle = startSpin
        End Sub
        Public itens As New List(Of String)
        Public itemIndex As Short = 0
        Public itemIndexSelected As Short = 0
        Private startSpin As Double = rnd.Next(0, 361)
        Public id As Short = 1
        Private changeSpinDir As Short = -1
        ''' <summary>
        ''' rollbackChange copies this value into itemIndexSelected, so a rollback with no value
        ''' stored here leaves the selection at -1.
        ''' </summary>
        Private rotoItemIndex As Short = -1
        Private timerCenteringSpin As Double = 0.0
        Public iType As TWeaponCompTtype = TWeaponCompTtype.sights
        Public bItemChanged As Boolean = False
        Public sTitleImg As String = ""
        ''' <summary>
        ''' Restores the selection to rotoItemIndex.
        ''' </summary>
        Public Sub rollbackChange()
            itemIndexSelected = rotoItemIndex
        End Sub
    End Class

    Partial Private Class TNanosuit

        ''' <summary>
        ''' Does nothing while the user is in a vehicle. Leaving stealth by attacking either reverts
        ''' the temporary stealth toggle or, in plain stealth mode, empties energy. Then the
        ''' strength cost is charged, and a held entity is thrown.
        ''' </summary>
        Public Sub attack()
            If Exists(user.CurrentVehicle) Then Exit Sub
            If mode = TNanosuitMode.stealth OrElse bStealthMode Then
                mode = TNanosuitMode.armor
                stopStealthFx()
                If (bStealthMode) Then
                    tempToggleStealthMode()
                Else
                    ' Attacking out of plain stealth drops energy to 0 and restarts the recovery
                    ' timer at once. The armor sound and the low-energy effect are added only when
                    ' bEnergyWarningArmed is set.
                    energyAmount = 0
                    timerRecoverEnergy = Now
                    If bEnergyWarningArmed Then
                        If isPlayer() AndAlso suitVersion = 1 Then
                            play3DSound(soundsPath & "armorOn.wav", user, False, 1, 150, False)
                        End If
                        startLowEnergyEffect()
                    End If
                End If
            End If

            ' Each strength-mode attack costs 10 energy and stamps both energyRecoverTimer and the recovery
            ' timer with the current time.
            If mode = TNanosuitMode.strength Then
                energyAmount -= 10
                energyRecoverTimer = Now
                timerRecoverEnergy = Now
            End If

            ' Holding an entity turns the attack into a throw. throwEnt ignores the request while
            ' a throw is already running, that is, while throwEntStep is not 0.
            If Exists(grabbedEnt) Then
                throwEnt()
            End If
            If (bStealthMode = False AndAlso mode = TNanosuitMode.stealth) Then
                If bEnergyWarningArmed AndAlso isPlayer() AndAlso suitVersion = 1 Then
                    play3DSound(CrysisNanosuit.soundsPath & "armorOn.wav", user, False, 1, 150, False)
                End If
                mode = TNanosuitMode.armor
                stopStealthFx()
                If (bStealthMode) Then
                    toggleStealth()
                End If
                bModeChanged = True
            End If
        End Sub

        ''' <summary>
        ''' A grab starts only from idle (grabPedStep 0) with an existing target. A second call
        ''' during a grab is ignored, and calls from inside a vehicle are always ignored.
        ''' </summary>
        Public Sub grabEnt(ByVal eEnt As Entity)
            If Exists(user.CurrentVehicle) Then Exit Sub
            If grabPedStep = 0 AndAlso Exists(eEnt) Then
                grabPedStep = 1
                grabbedEnt = eEnt
                ' Clears the user's tasks at once, before doGrab starts the punch animation at
                ' step 1.
                user.Task.ClearAllImmediately()
            End If
        End Sub

        ''' <summary>
        ''' Weapon held when the grab began. It is Nothing when no weapon is waiting to be selected
        ''' again.
        ''' </summary>
        Private weaponBeforeGrab As Weapon
        ''' <summary>
        ''' Step 0 scans for a ped to grab and selects the stored weapon again. Step 1 creates the
        ''' carrier and starts the punch. Step 2 attaches the ped at punch time 0.419. Steps 3 and 4
        ''' hold the user's carrying pose. A step advances only on a later call, once an animation
        ''' is reported playing.
        ''' </summary>
        Private Sub doGrab()
            ' The carrier is hidden on every call. Once it is no longer attached to the user it is
            ' deleted and cleared, so step 1 creates a fresh one.
            If Exists(grabPedEntAux) Then
                grabPedEntAux.IsVisible = False
                If grabPedEntAux.IsAttachedTo(user) = False Then
                    grabPedEntAux.Delete()
                    grabPedEntAux = Nothing
                End If
            End If
            If grabPedStep > 0 Then
                ' A grabbed entity that no longer exists ends the grab through cancelGrab, which
                ' resets the step to 0.
                If Not Exists(grabbedEnt) Then
                    cancelGrab()
                Else
                    ' The carrier stays hidden while the grabbed entity is kept visible.
                    If Exists(grabPedEntAux) Then
                        grabPedEntAux.IsVisible = False
                        grabbedEnt.IsVisible = True
                    End If
                End If

                ' While a grab runs, the current weapon is stored in weaponBeforeGrab and the user is forced
                ' unarmed. The Else branch selects it again once the grab has ended.
                If user.Weapons.Current.Hash <> WeaponHash.Unarmed Then
                    weaponBeforeGrab = user.Weapons.Current
                    user.Weapons.Select(WeaponHash.Unarmed)
                End If
            Else
                ' The target point is one metre ahead of the user, or one unit along the camera
                ' direction when isPlayer() is true.
                Dim p As Vector3 = user.GetOffsetInWorldCoords(Vector3.RelativeFront)
                If isPlayer() Then p = user.Position + GameplayCamera.Direction
                ' A capsule of radius 0.5 is cast from half a metre ahead of the user to p, with
                ' every intersection flag set by -1 and the user excluded. Only a ped that is hit
                ' becomes entToGrab, and any other hit clears it.
                Dim r = World.RaycastCapsule(user.GetOffsetInWorldCoords(Vector3.RelativeFront * 0.5F), p, 0.5F, CType(-1, IntersectOptions), user)
                If r.DitHitEntity AndAlso isPed(r.HitEntity) Then
                    entToGrab = r.HitEntity
                Else
                    entToGrab = Nothing
                End If
                If Exists(entToGrab) Then
                    ' The grab hint is drawn only on suit version 1, and only while a grabbable
                    ' ped is in front.
                    If suitVersion = 1 Then drawTextureAux(CrysisNanosuit.soundsPath & "HUD\grabEnemy.png", New Vector2(0.0!, 0.0!), New Vector2(1.0!, 1.0!), 0.0, Color.FromArgb(225, 211, 254, 175), 100, 0, 0, 1.0, Nothing)
                End If

                ' The stored weapon is selected once and the field is then cleared. If the current
                ' weapon already matches, the field stays set and the check repeats on later
                ' calls.
                If weaponBeforeGrab IsNot Nothing AndAlso user.Weapons.Current.Hash <> weaponBeforeGrab.Hash Then
                    user.Weapons.Select(weaponBeforeGrab.Hash)
                    weaponBeforeGrab = Nothing
                End If
            End If

            If grabPedStep = 1 Then
                If Not Exists(grabPedEntAux) Then
                    ' An invisible bike attached to the right forearm is the carrier the grabbed ped is
                    ' physically attached to.
                    Dim carrierModel As New Model("bmx")
                    carrierModel.Request()
                    ' Each Wait(0) yields the script for a frame: between requesting the model and
                    ' creating the vehicle, and again before it is attached.
                    Script.Wait(0)
                    grabPedEntAux = World.CreateVehicle(carrierModel, getCreationPos(15, 15))
                    Script.Wait(0)
                    If Exists(grabPedEntAux) Then
                        grabPedEntAux.IsVisible = False
                        ' The carrier is attached to the right forearm bone at this offset, so
                        ' anything attached to the carrier follows the user's hand.
                        grabPedEntAux.AttachTo(user, getPedBoneIndex(user, Bone.SKEL_R_Forearm), New Vector3(0.325F, 0.0F, 0.075F), Vector3.Zero)
                        grabPedEntAux.IsVisible = False
                    Else
                        ' If the carrier could not be created, the grab is abandoned rather than
                        ' left at step 1.
                        cancelGrab()
                        Exit Sub
                    End If
                End If
                ' The punch is started on one call. Once it is reported playing, a later call
                ' jumps it to time 0.374 and moves to step 2.
                If Not anim_isPlayingPedAnim(user, "melee@unarmed@streamed_core", "short_0_punch", 1) Then
                    anim_playPedAnim(user, "melee@unarmed@streamed_core", "short_0_punch", 8, animFlags.normal, False, 1, 0)
                Else
                    anim_setAnimTime(user, "melee@unarmed@streamed_core", "short_0_punch", 0.374)
                    grabPedStep = 2
                End If
            ElseIf grabPedStep = 2 Then
                ' A punch that stops before reaching 0.419, for example when it is interrupted,
                ' cancels the grab.
                If Not anim_isPlayingPedAnim(user, "melee@unarmed@streamed_core", "short_0_punch", 1) Then
                    cancelGrab()
                    Exit Sub
                End If
                ' From time 0.374 the step waits until the punch passes 0.419, a short window, and
                ' only then stops the punch and takes hold of the entity.
                If anim_getAnimTime(user, "melee@unarmed@streamed_core", "short_0_punch") > 0.419 Then
                    anim_stopPedAnim(user, "melee@unarmed@streamed_core", "short_0_punch", 2)

                    ' The entity is detached and stopped before it is attached to the carrier.
                    grabbedEnt.Detach()
                    grabbedEnt.Velocity = Vector3.Zero

                    If isPed(grabbedEnt) Then
                        Dim grabbedPed As Ped = grabbedEnt
                        grabbedPed.Task.ClearAllImmediately()
                        ' Turns the ped to face the user, 180 degrees from the user's heading.
                        grabbedPed.Heading = user.Heading + 180.0F
                        grabbedPed.BlockPermanentEvents = True
                        [Function].Call(CType(&HA53ED5520C07654AUL, Hash), grabbedPed, user, False)
                        setPedToRagdoll(grabbedPed, -1, -1, 1, True, True, False)
                        Script.Wait(10)
                        ' The ped's neck bone is attached to the carrier with this offset and a 90
                        ' degree turn, so the ped hangs from the user's forearm. A non-ped entity
                        ' skips this block and reaches step 3 unattached.
                        attachEntToEntPhysically(grabbedPed, grabPedEntAux, getPedBoneIndex(grabbedPed, Bone.SKEL_Neck_1), 0, New Vector3(0.035F, 0.01F, -0.05F), New Vector3(0.0F, 0.0F, 90.0F), Vector3.Zero, True, 0, False, False, False, 0)
                        grabbedPed.Velocity = Vector3.Zero
                        playSoundFromEntity(-1, "Architect_Fall", grabbedPed, "FBI_HEIST_SOUNDSET")
                        playPainSound(grabbedPed, TPainType.pain_small_fall)
                    End If
                    ' Both peds and other entities move to step 3 here.
                    grabPedStep = 3
                End If
            ElseIf grabPedStep = 3 Then
                ' A grabbed ped that dies during the hold ends the grab.
                If isPed(grabbedEnt) Then
                    If grabbedEnt.IsDead Then
                        cancelGrab()
                        Exit Sub
                    End If
                    If Not anim_isPlayingPedAnim(grabbedEnt, "mp_common_heist", "grab_kill_drop", 1) Then
                        anim_playPedAnim(grabbedEnt, "mp_common_heist", "grab_kill_drop", 8, animFlags.normal, False, 1, 0)
                    Else
                        anim_setAnimSpeed(grabbedEnt, "mp_common_heist", "grab_kill_drop", 0.001)
                        anim_setAnimSpeed(grabbedEnt, "mp_common_heist", "grab_kill_drop", 0.07)
                    End If
                End If

                ' The user's carrying pose is started, then slowed to 0.01 and set to time 0.528
                ' once it plays, and the machine moves to step 4.
                If Not anim_isPlayingPedAnim(user, "oddjobs@suicide", "bystander_pointmid", 1) Then
                    anim_playPedAnim(user, "oddjobs@suicide", "bystander_pointmid", 8, animFlags.a16 Or animFlags.repeat, False, 1, 0)
                Else
                    anim_setAnimSpeed(user, "oddjobs@suicide", "bystander_pointmid", 0.01)
                    anim_setAnimTime(user, "oddjobs@suicide", "bystander_pointmid", 0.528)
                    grabPedStep = 4
                End If
            ElseIf grabPedStep = 4 Then
                ' Step 4 sets the pose again on every call, so the user holds it. Only cancelGrab
                ' or throwEnt, which reset grabPedStep, leave this step.
                anim_setAnimSpeed(user, "oddjobs@suicide", "bystander_pointmid", 0.01)
                anim_setAnimTime(user, "oddjobs@suicide", "bystander_pointmid", 0.528)

                If isPed(grabbedEnt) Then
                    If grabbedEnt.IsDead Then
                        cancelGrab()
                        Exit Sub
                    End If
                    If Not anim_isPlayingPedAnim(grabbedEnt, "mp_common_heist", "grab_kill_drop", 1) Then
                        anim_playPedAnim(grabbedEnt, "mp_common_heist", "grab_kill_drop", 8, animFlags.normal, False, 1, 0)
                    Else
                        anim_setAnimSpeed(grabbedEnt, "mp_common_heist", "grab_kill_drop", 0.001)
                        anim_setAnimSpeed(grabbedEnt, "mp_common_heist", "grab_kill_drop", 0.07)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stops both of the user's grab animations, the punch and the carrying pose.
        ''' </summary>
        Private Sub stopGrabUser()
            anim_stopPedAnim(user, "melee@unarmed@streamed_core", "short_0_punch", 4)
            anim_stopPedAnim(user, "oddjobs@suicide", "bystander_pointmid", 4)
        End Sub

        ''' <summary>
        ''' Can be called with nothing held: then it only stops the animations, clears the fields
        ''' and resets the step. A held ped is detached, cleared of tasks and sent into ragdoll with
        ''' a pain sound. The carrier is deleted.
        ''' </summary>
        Public Sub cancelGrab()
            stopGrabUser()
            If Exists(grabbedEnt) Then
                grabbedEnt.Detach()
                If isPed(grabbedEnt) Then
                    Dim grabbedPed As Ped = grabbedEnt
                    grabbedPed.Task.ClearAllImmediately()
                    playPainSound(grabbedPed, TPainType.pain_punch_1)
                    setPedToRagdoll(grabbedPed, 1500, 1500, 0, True, True, False)
                End If
                [Function].Call(CType(&HA53ED5520C07654AUL, Hash), grabbedEnt, user, True)
            End If
            grabbedEnt = Nothing
            If Exists(grabPedEntAux) Then
                grabPedEntAux.Delete()
                grabPedEntAux = Nothing
            End If
            grabPedStep = 0
        End Sub


#Region "Throw"
        ''' <summary>
        ''' Even without a held entity, this resets grabPedStep to 0 and, on suit versions above 1,
        ''' toggles stealth mode temporarily. throwEntStep stays 0 in that case.
        ''' </summary>
        Public Sub throwEnt()
            ' A throw only starts from idle, and it first ends the grab's animations and step. thrownEnt
            ' keeps the entity visible after grabbedEnt is cleared on release.
            If throwEntStep = 0 Then
                stopGrabUser()
                grabPedStep = 0
                If Exists(grabbedEnt) Then
                    ' The user is turned to the heading of attackDir, the same direction along
                    ' which the entity is later launched.
                    user.Heading = directionToHeading(attackDir)
                    throwEntStep = 1
                    grabbedEnt.IsVisible = True
                    thrownEnt = grabbedEnt
                End If
                If suitVersion > 1 Then
                    tempToggleStealthMode()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Step 1 starts the throw animation. Step 2 plays it at speed 0.8 and releases the entity
        ''' past time 0.169. Step 3 stops the animation past 0.45. If the animation stops early at
        ''' step 2 or 3, endThrow runs.
        ''' </summary>
        Private Sub doThrowEntity()
            If Exists(thrownEnt) Then
                thrownEnt.IsVisible = True
            End If
            If throwEntStep = 1 Then
                If Not anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward", 1) Then
                    anim_playPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward", 10, animFlags.normal, False, 1, 0)
                Else
                    [Function].Call(CType(&HA53ED5520C07654AUL, Hash), grabbedEnt, user, False)
                    throwEntStep = 2
                End If
            ElseIf throwEntStep = 2 Then
                If Not anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward", 1) Then
                    endThrow()
                    Exit Sub
                End If
                anim_setAnimSpeed(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward", 0.8)
                ' Until the animation passes 0.169, the entity stays held. Release happens on the
                ' first call after that point.
                If anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward") > 0.169 Then
                    grabbedEnt.Detach()
                    grabbedEnt.IsVisible = True
                    ' throwCoef is 3 only in strength mode with more than 20 energy, otherwise 1. For
                    ' example, a ped gets 10 × 3 = 30 along attackDir and other entities get 20 ×
                    ' 3 = 60.
                    Dim throwCoef As Double = 1.0
                    If energyAmount > 20 AndAlso mode = TNanosuitMode.strength Then
                        throwCoef = 3.0
                    End If
                    fakeBulletHit(grabbedEnt, user, False)
                    If isPed(grabbedEnt) Then
                        Dim grabbedPed As Ped = grabbedEnt
                        grabbedPed.Task.ClearAllImmediately()
                        playPainSound(grabbedPed, TPainType.pain_long)
                        setPedToRagdoll(grabbedPed, 1000, 1000, 0, True, True, False)
                        ' Damage depends on the mode alone, while throwCoef also needs more than
                        ' 20 energy. In strength mode with 15 energy, a ped takes 110 damage but
                        ' is launched at only 10 along attackDir.
                        If mode = TNanosuitMode.strength Then
                            damagePed(grabbedPed, 110, 1)
                        Else
                            damagePed(grabbedPed, 35, 1)
                        End If
                    End If
                    If isPed(grabbedEnt) Then
                        grabbedEnt.Velocity = attackDir * 10.0F * CSng(throwCoef)
                        grabbedEnt.ApplyForce(attackDir * 10.0F * CSng(throwCoef))
                    Else
                        grabbedEnt.Velocity = attackDir * 20.0F * CSng(throwCoef)
                        ' Non-peds also get an extra second vector, 15 east plus 10 up, in the
                        ' ApplyForce call.
                        grabbedEnt.ApplyForce(attackDir * 20.0F * CSng(throwCoef), Vector3.WorldEast * 15.0! + Vector3.WorldUp * 10.0!)
                    End If
                    ' grabbedEnt is cleared here, while thrownEnt still refers to the entity, so
                    ' doThrowEntity keeps making it visible.
                    grabbedEnt = Nothing
                    throwEntStep = 3
                End If
            ElseIf throwEntStep = 3 Then
                ' Step 3 ends either when the animation stops by itself or once it passes time
                ' 0.45.
                If Not anim_isPlayingPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward", 1) Then
                    endThrow()
                    Exit Sub
                End If
                If anim_getAnimTime(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward") > 0.45 Then
                    anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward", 2)
                    endThrow()
                End If
            End If
        End Sub
        ''' <summary>
        ''' If the throw animation stopped before the release at step 2, the entity is still held
        ''' and is detached here. Resetting both counters to 0 lets a new grab or throw begin.
        ''' </summary>
        Private Sub endThrow()
            If Exists(grabbedEnt) Then
                grabbedEnt.Detach()
                [Function].Call(CType(&HA53ED5520C07654AUL, Hash), grabbedEnt, user, True)
            End If
            grabbedEnt = Nothing
            anim_stopPedAnim(user, "weapons@first_person@aim_rng@generic@projectile@grenade_str", "throw_m_fb_forward", 2)
            throwEntStep = 0
            grabPedStep = 0
        End Sub
#End Region

        ''' <summary>
        ''' Fading HUD overlay. It adds itself to effectList on creation and removes itself once faded.
        ''' </summary>
        Private Class TEffect
            ''' <summary>
            ''' Time of creation. Fading starts once timerDisp milliseconds have passed since then.
            ''' </summary>
            Private lastTimeDisplayed As Date
            Private opacity As Double = 1.0
            Private peakAlpha As Double = 255.0
            Private iId As Short = 3
            Private timerDisp As Short = 0
            Public Sub New(ByVal pId As Short)
                iId = pId
                ' peakAlpha ranges from 100 to 200. A random value of 0.3 is raised to 0.5 and
                ' gives 100, and 0.9 gives 180.
                peakAlpha = 200 * System.Math.Max(0.5, rnd.NextDouble())
                lastTimeDisplayed = Now
                ' Holds the overlay for 3750 to 5000 ms before fading. For example, a random value
                ' of 0.6 is raised to 0.75 and gives 3750.
                timerDisp = CShort(5000 * System.Math.Max(0.75, rnd.NextDouble()))
                effectList.Add(Me)
            End Sub
            Public Sub tick()
                ' After the hold, each call lowers opacity by 0.05, so the fade takes about 20
                ' calls. The overlay leaves effectList on the call where opacity drops below 0.
                If Now.Subtract(lastTimeDisplayed).TotalMilliseconds > timerDisp Then
                    If opacity > 0 Then
                        opacity -= 0.05
                        If (opacity < 0) Then
                            opacity = 0
                            effectList.Remove(Me)
                            Exit Sub
                        End If
                    End If
                End If
                ' Alpha is peakAlpha scaled by opacity. For example, a peak of 150 at opacity 0.5
                ' draws at 75. The image file is chosen by iId.
                drawTextureAux(soundsPath & "hud\" & "b" & iId & ".png", New Vector2(0.0!, 0.0!), New Vector2(1.0!, 1.0!), 0, Color.FromArgb(CInt(peakAlpha * opacity), 200, 200, 200), 100, 0, 0, 1, Nothing)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Pairs a weapon hash with a shoot mode, which starts as normal until it is changed.
    ''' </summary>
    Private Class TWeaponShootMode
        Public weaponHash As WeaponHash
        Public mode As TShootMode = TShootMode.normal
        Public Sub New(ByVal pHash As WeaponHash)
            weaponHash = pHash
        End Sub
    End Class

    ''' <summary>
    ''' Damage direction marker pointing from the camera toward the attacker. It adds itself to damageMarkers
    ''' and removes itself once faded.
    ''' </summary>
    Private Class TAttacker
        Private attacker As Ped = Nothing
        Private tickCreated As DateTime
        Private opacity As Double = 1.0
        Private damageImage As Short = 0
        Private alphaScale As Double = 1.0

        Public Sub New(ByVal pAttacker As Ped)
            attacker = pAttacker
            tickCreated = Now
            ' damageImage picks one of the armorFX_dam1 to 3 images. alphaScale, from 0.5 to 1, scales
            ' that image's alpha.
            damageImage = CShort(rnd.Next(1, 4))
            alphaScale = System.Math.Max(0.5, rnd.NextDouble())

            damageMarkers.Add(Me)
        End Sub

        Public Sub tick()
            Try
                Dim elapsed As TimeSpan = Now.Subtract(tickCreated)
                ' The marker stays fully opaque for 200 ms, then loses 0.05 opacity on each call
                ' and is removed after about 20 more calls.
                If elapsed.TotalMilliseconds > 200 Then opacity -= 0.05
                If opacity > 0 Then
                    ' The camera's heading is subtracted from the heading of the direction from
                    ' the camera to the attacker, giving the attacker's angle relative to the
                    ' view.
                    Dim dir As Double = directionToHeading(Vector3.Normalize(attacker.Position - GameplayCamera.Position))
                    dir -= directionToHeading(GameplayCamera.Direction)
                    ' The heading difference is wrapped into ±180.
                    If dir > 180 Then
                        dir -= 360
                    ElseIf dir < -180 Then
                        dir += 360
                    End If
                    ' Rotation is damped near the front. With dir 0, rot is 0. With dir 90, damping
                    ' is 0.75 and rot is 90 / 270 × -60 = -20. With dir 180, rot is -30.
                    Dim damping As Double = System.Math.Min(1, (System.Math.Abs(dir) + 45) / 180)
                    Dim rot As Double = dir / (360 * damping) * -60
                    Dim size As Double = 0.8

                    ' The indicator is drawn at 0.8 of its base size, turned by rot, and faded
                    ' with opacity from a peak alpha of 225.
                    drawTextureAuxSpin(soundsPath & "hud\v2\" & "damageIndicator.png", New Vector2(0.335!, 0.31!), New Vector2(0.801!, 0.378!) * CSng(size), rot, Color.FromArgb(CInt(225 * opacity), 200, 200, 200), 100, CShort(damageMarkers.Count), 0, 1, Nothing)
                    If playerSuit.v2ArmorEnabled Then
                        ' While the suit's v2 armor is enabled, the chosen damage image is also
                        ' drawn, shifted by v2HudOffset and enlarged by armorFxGrowth.
                        drawTextureAux(soundsPath & "hud\v2\" & "armorFX_dam" & damageImage & ".png", New Vector2(0.0!, 0.0!) + v2HudOffset * 0.75F - armorFxGrowth * 0.5F + New Vector2(-0.075!, -0.075!), New Vector2(1.15!, 1.15!) + armorFxGrowth, 0, Color.FromArgb(CInt(255 * alphaScale * opacity), 255, 255, 255), 100, 0, 0, 1, Nothing)
                    End If
                Else
                    ' Throwing here reaches the Catch. Any failure during drawing also removes the
                    ' marker from damageMarkers that way.
                    Throw New Exception("done")
                End If
            Catch
                damageMarkers.Remove(Me)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Menu entry data for the power selector. Only the index is set at construction, and the other
    ''' fields keep their defaults until changed.
    ''' </summary>
    Private Class TPowerSelectorItem
        Public iIndex As Short = 0
        Private startSpin As Double = 0.0
        Private lightOff As Double = 0.0
        Private scale As Double = 1.0
        Private lightE As Double = 0.0
        Public bSelected As Boolean = False
        Private extra As Double = 0.0
        Private alpha As Short = 0
        Public pos As Vector2
        Public bDisabled As Boolean = False
        Public Sub New(ByVal pIndex As Short)
            iIndex = pIndex
        End Sub
    End Class
#End Region

End Class
