' Adds nanosuit behaviour to a GTA V script. The outer class's helpers turn gun aiming on or off,
' choose gamepad or keyboard controls for actions, and steer two cameras: one while airborne with
' follow view mode 4, and a zooming binocular view. TNanosuit holds one wearer's armor, energy,
' mode, jump, grab and throw state, and its tick method applies explosions, hits, energy drain and
' regeneration each frame before it copies armor onto the ped and refreshes the HUD. playerSuit,
' curWeapon, usingGamepad and soundsPath are read without null checks, so they must be set before
' these helpers run.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class CrysisNanosuit
    Inherits Script

#Region "Vars"
    Dim VAR_aimControlTarget As Vector2
    Dim VAR_bTargetingEntity As Boolean
    Dim VAR_aimControlWeapon As WeaponHash
    ''' <summary>
    ''' Current weapon of the player, shared so updateAimControl can check its hash and group.
    ''' </summary>
    Private Shared curWeapon As Weapon

    Dim VAR_canDoNanoPose As Boolean
    ''' <summary>
    ''' -500 means no yaw has been captured; updateFirstPersonJumpCam seeds the yaw from the ped
    ''' heading when it sees this value and writes it back on exit.
    ''' </summary>
    Dim VAR_curNanoPoseYaw As Double = -500
    Dim VAR_doingNanoPose As Boolean
    Dim VAR_curNanoPoseCamMode As Short
    Dim VAR_enterNanoPose_GameplayCam As Camera
    ''' <summary>
    ''' Binocular zoom step: 2, 4 or 6. Larger steps mean lower sensitivity and a narrower field of
    ''' view.
    ''' </summary>
    Dim VAR_enterNanoPose_GameplayCam_Mode As Short = 2
    Dim VAR_enterNanoPose_CamYaw As Double
    Dim VAR_enterNanoPose_CamPitch As Double
    ''' <summary>
    ''' Time of the last accepted version 1 zoom step, used as a 200 ms debounce.
    ''' </summary>
    Dim VAR_nanopose_timerEnterExit As Date
    ''' <summary>
    ''' Shared so playModeSound plays at most one mode sound every 2000 ms.
    ''' </summary>
    Private Shared timerLastModeSound As Date
    ''' <summary>
    ''' Kept so the previous armor sound can be stopped before a new one starts.
    ''' </summary>
    Dim VAR_armorModeSound As THelper.T3DSoundPlayer
    Private Shared soundsPath As String
    ''' <summary>
    ''' Chooses which control each is...Pressed helper reads.
    ''' </summary>
    Private Shared usingGamepad As Boolean
    Private Shared playerSuit As TNanosuit
    Private Shared playerSuitData As TSuitData
#End Region

    ''' <summary>
    ''' Acts only for guns, not for unarmed, melee or thrown weapons. While the wearer is not
    ''' grabbing, throwing or airborne, it re-enables aim control on every call and records the
    ''' weapon with a cleared target. Otherwise it calls disableAimControl only if targeting was on.
    ''' </summary>
    Private Sub updateAimControl()
        If curWeapon.Hash <> WeaponHash.Unarmed AndAlso curWeapon.Group <> WeaponGroup.Melee AndAlso curWeapon.Group <> WeaponGroup.Thrown Then
            If playerSuit.grabPedStep = 0 AndAlso playerSuit.throwEntStep = 0 AndAlso Not playerSuit.inMidAir Then
                VAR_bTargetingEntity = True
                enableAimControl()
                VAR_aimControlWeapon = curWeapon.Hash
                VAR_aimControlTarget = Nothing
            ElseIf VAR_bTargetingEntity Then
                disableAimControl()
            End If
        End If
    End Sub

    Private Sub startJump()
        VAR_canDoNanoPose = False
        ' Any strength below 0.95 becomes 0.5, so only a charged jump keeps its value: 0.7 becomes
        ' 0.5, while 0.95 stays 0.95.
        If playerSuit.jumpStrength < 0.95 Then playerSuit.jumpStrength = 0.5
        ' bJump is the request flag the suit's jump logic picks up.
        playerSuit.bJump = True
    End Sub

    ''' <summary>
    ''' Gamepads use the light melee button, because the keyboard attack control maps elsewhere on a
    ''' pad.
    ''' </summary>
    Private Function isAttackJustPressed() As Boolean
        If usingGamepad Then
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)
        Else
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK, False)
        End If
    End Function

    ''' <summary>
    ''' Cover is read from the detonate control on gamepads.
    ''' </summary>
    Private Function isCoverJustPressed() As Boolean
        If usingGamepad Then
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_DETONATE, False)
        Else
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_COVER, False)
        End If
    End Function

    ''' <summary>
    ''' Held-state version of the action button. The keyboard uses the replay tools control.
    ''' </summary>
    Private Function isActionButtonPressed() As Boolean
        If usingGamepad Then
            Return THelper.isButtonPressed(THelper.controls.INPUT_MELEE_ATTACK_LIGHT)
        Else
            Return THelper.isButtonPressed(THelper.controls.INPUT_REPLAY_TOOLS)
        End If
    End Function

    ''' <summary>
    ''' Edge-triggered twin of isActionButtonPressed, with the same control mapping.
    ''' </summary>
    Private Function isActionButtonJustPressed() As Boolean
        If usingGamepad Then
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)
        Else
            Return THelper.isButtonJustPressed(THelper.controls.INPUT_REPLAY_TOOLS, False)
        End If
    End Function

    Private Sub updateFirstPersonJumpCam()
        ' Reads the view mode on every call, so switching view in mid-air leaves the pose on the
        ' next call.
        VAR_curNanoPoseCamMode = CShort([Function].Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE))
        If playerSuit.inMidAir AndAlso VAR_curNanoPoseCamMode = 4 Then
            ' The first airborne frame takes the ped heading as the yaw. Later frames steer the
            ' yaw with the mouse.
            If VAR_curNanoPoseYaw = -500 Then VAR_curNanoPoseYaw = Game.Player.Character.Heading
            THelper.camDistCoef = 0
            THelper.camRightOff = 0
            ' Neck bone position in ped-local coordinates, so the camera sits at the head as the
            ' ped turns.
            THelper.camAttachOffset = Game.Player.Character.GetOffsetFromWorldCoords(Game.Player.Character.GetBoneCoord(Bone.SKEL_Neck_1))
            THelper.camAttachChangeCoef = 0
            Dim dir As Vector3 = THelper.HeadingToDirection(VAR_curNanoPoseYaw)
            ' Horizontal aim comes from the stored yaw, but the vertical part comes from the
            ' gameplay camera, so looking up and down still works.
            dir.Z = GameplayCamera.Direction.Z
            THelper.camForcedDir = dir
            ' Mouse X is scaled by -0.3: a change of 10 turns the yaw by -3 degrees. The ped
            ' heading is then matched so the body faces the view.
            VAR_curNanoPoseYaw += THelper.getMouseChange_X(usingGamepad) * -0.3
            Game.Player.Character.Heading = CSng(VAR_curNanoPoseYaw)
            ' Cleared every frame in the pose, so no stored jump direction is applied while
            ' looking around.
            playerSuit.jumpDir = Vector3.Zero
            VAR_doingNanoPose = True
        ElseIf VAR_doingNanoPose Then
            VAR_doingNanoPose = False
            VAR_curNanoPoseYaw = -500
            THelper.deactivateCam()
        End If
    End Sub

    Private Sub updateBinoculars()
        Dim fovReduction As Double
        ' The first call only creates the camera and captures the current yaw and pitch. Rendering
        ' through it starts on the next call.
        If VAR_enterNanoPose_GameplayCam Is Nothing Then
            VAR_enterNanoPose_GameplayCam = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, 50)
            VAR_enterNanoPose_CamYaw = THelper.directionToHeading(GameplayCamera.Direction)
            VAR_enterNanoPose_CamPitch = GameplayCamera.Rotation.X
        Else
            ' Look sensitivity is 4, 2 or 0.5 for zoom steps 2, 4 and 6, then times 0.8 on a
            ' gamepad. Example: step 4 on a pad gives 1.6, so a mouse change of 50 turns the yaw
            ' by -0.8.
            Dim sensitivity As Double = 4
            If VAR_enterNanoPose_GameplayCam_Mode = 4 Then
                sensitivity = 2
            ElseIf VAR_enterNanoPose_GameplayCam_Mode = 6 Then
                sensitivity = 0.5
            End If
            If usingGamepad Then sensitivity *= 0.8
            VAR_enterNanoPose_CamYaw += THelper.getMouseChange_X(usingGamepad) * -0.01 * sensitivity
            VAR_enterNanoPose_CamPitch += THelper.getMouseChange_Y(usingGamepad) * -0.01 * sensitivity
            ' The ped's heading follows the view only on foot, not in a vehicle.
            If Not THelper.Exists(Game.Player.Character.CurrentVehicle) Then Game.Player.Character.Heading = CSng(VAR_enterNanoPose_CamYaw)
            ' Pitch is clamped to -90..90 so the view cannot flip over the top.
            VAR_enterNanoPose_CamPitch = System.Math.Max(-90, System.Math.Min(90, VAR_enterNanoPose_CamPitch))
            Dim camDir As Vector3 = THelper.RotationToDirection(New Vector3(CSng(VAR_enterNanoPose_CamPitch), 0, CSng(VAR_enterNanoPose_CamYaw)))
            ' The field of view is 40 minus the reduction: step 2 gives 15, step 4 gives 5 and
            ' step 6 gives 0.
            If VAR_enterNanoPose_GameplayCam_Mode = 2 Then
                fovReduction = 25
            ElseIf VAR_enterNanoPose_GameplayCam_Mode = 4 Then
                fovReduction = 35
            ElseIf VAR_enterNanoPose_GameplayCam_Mode = 6 Then
                fovReduction = 40
            End If
            VAR_enterNanoPose_GameplayCam.FieldOfView = CSng(40 - fovReduction)
            ' Weapon switching, attacks and aim are disabled on every call while looking through,
            ' so scroll and aim input serve only the zoom.
            THelper.toggleControl(THelper.controls.INPUT_NEXT_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_SELECT_NEXT_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_VEH_FLY_SELECT_NEXT_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_VEH_SELECT_NEXT_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_PREV_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_SELECT_PREV_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_VEH_FLY_SELECT_PREV_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_VEH_SELECT_PREV_WEAPON, False)
            THelper.toggleControl(THelper.controls.INPUT_WEAPON_WHEEL_NEXT, False)
            THelper.toggleControl(THelper.controls.INPUT_WEAPON_WHEEL_PREV, False)
            THelper.toggleControl(THelper.controls.INPUT_ATTACK, False)
            THelper.toggleControl(THelper.controls.INPUT_ATTACK2, False)
            THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_HEAVY, False)
            THelper.toggleControl(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False)
            THelper.toggleControl(THelper.controls.INPUT_AIM, False)
            Dim isV1 As Boolean = playerSuitData.version = 1
            ' Outside version 1, the aim control sets step 4 or step 2, depending on which
            ' just-pressed variant fires.
            If Not isV1 Then
                If THelper.isButtonJustPressed(THelper.controls.INPUT_AIM, False) Then
                    VAR_enterNanoPose_GameplayCam_Mode = 4
                ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_AIM, True) Then
                    VAR_enterNanoPose_GameplayCam_Mode = 2
                End If
            End If
            ' Version 1 zoom changes are accepted only 200 ms after the last accepted change.
            If isV1 AndAlso Now.Subtract(VAR_nanopose_timerEnterExit).TotalMilliseconds > 200 Then
                If Not usingGamepad Then
                    ' Keyboard: wheel-prev zooms in one step, up to 6, and wheel-next zooms out,
                    ' down to 2. At a limit the step is clamped with no sound and no timer reset.
                    If THelper.isButtonJustPressed(THelper.controls.INPUT_WEAPON_WHEEL_PREV, False) Then
                        VAR_enterNanoPose_GameplayCam_Mode += 2
                        If VAR_enterNanoPose_GameplayCam_Mode > 6 Then
                            VAR_enterNanoPose_GameplayCam_Mode = 6
                        Else
                            THelper.playWaveFile(soundsPath & "binocular_zoom_in.wav", False)
                            VAR_nanopose_timerEnterExit = Now
                        End If
                    ElseIf THelper.isButtonJustPressed(THelper.controls.INPUT_WEAPON_WHEEL_NEXT, False) Then
                        VAR_enterNanoPose_GameplayCam_Mode -= 2
                        If VAR_enterNanoPose_GameplayCam_Mode < 2 Then
                            VAR_enterNanoPose_GameplayCam_Mode = 2
                        Else
                            THelper.playWaveFile(soundsPath & "binocular_zoom_out.wav", False)
                            VAR_nanopose_timerEnterExit = Now
                        End If
                    End If
                Else
                    ' Gamepad: aim cycles 2, 4, 6, then back to 2. The wrap plays the zoom-out
                    ' sound but does not reset the debounce timer.
                    If THelper.isButtonJustPressed(THelper.controls.INPUT_AIM, False) Then
                        VAR_enterNanoPose_GameplayCam_Mode += 2
                        If VAR_enterNanoPose_GameplayCam_Mode > 6 Then
                            VAR_enterNanoPose_GameplayCam_Mode = 2
                            THelper.playWaveFile(soundsPath & "binocular_zoom_out.wav", False)
                        Else
                            THelper.playWaveFile(soundsPath & "binocular_zoom_in.wav", False)
                            VAR_nanopose_timerEnterExit = Now
                        End If
                    End If
                End If
            End If
            VAR_enterNanoPose_GameplayCam.Direction = camDir
            ' Attached about 0.4 above the ped plus 0.5 along the gameplay camera direction, in
            ' ped-local terms, so the lens sits just ahead of the head.
            VAR_enterNanoPose_GameplayCam.AttachTo(Game.Player.Character, Vector3.RelativeTop * 0.4F + Game.Player.Character.GetOffsetFromWorldCoords(Game.Player.Character.Position + Vector3.WorldUp * 0.4F + GameplayCamera.Direction * 0.5F))
            ' Set on every call. Releasing the camera is left to other code.
            World.RenderingCamera = VAR_enterNanoPose_GameplayCam
        End If
    End Sub

    Private Sub playModeSound()
        ' Throttled by time only, so a mode change within 2000 ms of the last sound plays nothing.
        If Now.Subtract(timerLastModeSound).TotalMilliseconds < 2000 Then Return
        timerLastModeSound = Now
        If playerSuit.mode = TNanosuitMode.armor Then
            ' Only the armor sound is tracked, so repeated armor engagements do not stack. The
            ' other sounds are not tracked.
            If VAR_armorModeSound IsNot Nothing Then VAR_armorModeSound.stopPlay(False)
            VAR_armorModeSound = THelper.play3DSound(soundsPath & "maxiArmor.wav", Game.Player.Character, False, 1, 150, False)
        ElseIf playerSuit.mode = TNanosuitMode.speed Then
            THelper.play3DSound(soundsPath & "maxiSpeed.wav", Game.Player.Character, False, 1, 150, False)
        ElseIf playerSuit.mode = TNanosuitMode.stealth Then
            THelper.play3DSound(soundsPath & "cloakEngaged.wav", Game.Player.Character, False, 1, 150, False)
        ElseIf playerSuit.mode = TNanosuitMode.strength Then
            THelper.play3DSound(soundsPath & "maxiStrength.wav", Game.Player.Character, False, 1, 150, False)
        End If
    End Sub

#Region "v1 vars & methods"
    ''' <summary>
    ''' Pairs a suit with a version number. Each instance adds itself to mNanosuits when
    ''' constructed, and the constructor overwrites the default version.
    ''' </summary>
    Private Class TSuitData

        Public Sub New(pSuit As TSuitClass.TSuit, pVersion As Short)
            suit = pSuit
            version = pVersion
            mNanosuits.Add(Me)
        End Sub
        Public suit As TSuitClass.TSuit
        Public version As Short = 1
    End Class

#End Region

    Partial Private Class TNanosuit
        Public mode As TNanosuitMode = TNanosuitMode.armor 'current suit mode
        Public bModeChanged As Boolean = False 'is mode changed in the last cycle?
        Public armorAmount As Double = 100
        Public maxArmor As Integer = 100
        Public energyAmount As Double = 100 'variable quantity, up to 0 <= x <= 100
        Public ammoInClip As Integer = 0
        Public ammoLeft As Integer = 0
        Public grenadesAmount As Integer = 0
        Public timerSprinting As Date
        Private prevMode As TNanosuitMode = TNanosuitMode.none
        Private bModeSounds As Boolean = False
        Private timerLastDamage As Date
        Private loopSound As THelper.T3DSoundPlayer = Nothing
        Private soundPlayer As System.Media.SoundPlayer = Nothing
        Public bStealthMode As Boolean = False
        Public bPowerMode As Boolean = False
        Public suitVersion As Byte = 1 'should be 1 or 2
        Private timerExplosion As Date
        Private auxStep As Short = 0
        Private airStompStep As Short = 0
        Private timerAirStomp As Date
        Private targetEnt As Entity = Nothing
        Private targetStep As Short = 0
        Private chargeAmount As Double = 0
        Private bCharging As Boolean = False
        Private hitEntities As New List(Of Entity)
        Private bEnergyAvailable As Boolean = True
        Public v2ArmorEnabled As Boolean = False 'is body armor enabled
        Private bCanSprint As Boolean = True
        Private bCanJump As Boolean = True
        Private bCrouching As Boolean = False
        Private bSliding As Boolean = False
        Private slideSpeed As Double = 0
        Private bSlideStarted As Boolean = False
        Public bJump As Boolean = False
        Private jumpStep As Short = 0
        Public inMidAir As Boolean = False
        Private jumpGravity As Double = 0.1752
        Private jumpPhase As Short = 1
        Public bWasJumping As Boolean = False
        Private bJumpPeak As Boolean = False
        Public jumpFwdCoef As Double = 0
        Private jumpStartPos As Vector3
        Private jumpHeight As Double = 0
        Public jumpStrength As Double = 0.5
        Public latestWeaponProp As Prop = Nothing
        Private lastPos As Vector3
        Private bWeaponDropped As Boolean = False
        Private droppedWeaponProp As Prop = Nothing
        Private timerWeaponDrop As Date
        Private hitPeds As New List(Of Ped)
        Private nearbyPeds As New List(Of Ped)
        Private timerNearbyPeds As Date
        Private bAttacking As Boolean = False
        Private bAttackHit As Boolean = False
        Private attackYaw As Double = 0
        Private attackPitch As Double = 0
        Public attackDir As Vector3 'in-game set which direction user is attacking/firing at
        Private timerPendingStealth As Date
        Private bPendingStealth As Boolean = False
        Private previousWeapon As Weapon = Nothing
        Public grabPedStep As Short = 0
        Public grabbedEnt As Entity = Nothing
        Public entToGrab As Entity = Nothing
        Public grabPedEntAux As Vehicle = Nothing
        Public throwEntStep As Short = 0
        Private thrownEnt As Entity = Nothing
        ''' <summary>
        ''' Shared across all suits, so each suit's tick advances every effect, not only its own.
        ''' </summary>
        Private Shared effectList As New List(Of TEffect)

        Public Sub New(pUser As Ped, pSuitData As TSuitData)
            user = pUser
            suitVersion = CByte(pSuitData.version)
            ' Starting armor is at least 100: a ped with 150 armor starts at 150, and that value
            ' also becomes maxArmor, which caps regeneration.
            armorAmount = System.Math.Max(100, user.Armor)
            If armorAmount <= 0 Then armorAmount = System.Math.Max(100, user.Health)
            maxArmor = CInt(armorAmount)
            energyAmount = 100
            THelper.setPedMovementClipset(user, "move_action@generic@core", 1)
            ' Registered in suitList here; remove takes it out again.
            suitList.Add(Me)
            user.FreezePosition = False
            wearSuit(pSuitData.suit)
        End Sub

        ''' <summary>
        ''' Undoes the constructor: the clipset is restored if the ped still exists, crouch is left
        ''' and its animations stopped, effects are reset, suit parts are removed and the suit is
        ''' unregistered.
        ''' </summary>
        Public Sub remove()
            If THelper.Exists(user) Then THelper.resetPedMovementClipset(user, 1)
            If crouchEnabled Then
                toggleCrouch()
                THelper.anim_stopPedAnim(user, "move_crouch_proto", "idle", 2)
                THelper.anim_stopPedAnim(user, "move_crouch_proto", "run", 2)
                THelper.anim_stopPedAnim(user, "move_crouch_proto", "sprint", 2)
            End If
            resetEffects()
            If suit IsNot Nothing Then suit.removeSuitParts()
            suitList.Remove(Me)
        End Sub

        Private Sub resetEffects()
            ' Exceptions are swallowed so that a vanished ped does not stop remove from
            ' unregistering the suit.
            Try
                If Not bStealthMode Then stopStealthFx()
                [Function].Call(Hash.SET_PED_MOVE_RATE_OVERRIDE, user, 1.25)
                user.ResetAlpha()
                THelper.setEntityProofs(user, False, False, False, False, False, False, False, False)
                stopModeEffects()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing for version 1 suits. For later versions it flips stealth but refuses to
        ''' enable it at 15 energy or less: at 12 energy the flag is set and immediately cleared.
        ''' Sounds and the screen effect play only for the player.
        ''' </summary>
        Public Sub toggleStealth()
            If suitVersion = 1 Then
            Else
                bStealthMode = Not bStealthMode
                If bStealthMode AndAlso energyAmount <= 15 Then
                    bStealthMode = False
                Else
                    If isPlayer() Then
                        If Not bStealthMode Then
                            THelper.play3DSound(soundsPath & "v2CloakOff.wav", Game.Player.Character, False, 1, 150, False)
                        Else
                            THelper.play3DSound(soundsPath & "v2CloakOn.wav", Game.Player.Character, False, 1, 150, False)
                            If isPlayer() Then
                                [Function].Call(Hash._START_SCREEN_EFFECT, "SwitchHUDMichaelOut", 500, False)
                            End If
                        End If
                    End If
                    resetEffects()
                End If
            End If
        End Sub

        Private Function isPlayer() As Boolean
            ' Compares handles, so it holds only while the ped is the current player character.
            Return user.Handle = Game.Player.Character.Handle
        End Function

        ''' <summary>
        ''' Runs once per frame per suit, in this order: shared effects, explosion check, controls
        ''' and actions, pending stealth, version tick, hit detection, armor loss and regeneration,
        ''' v2 armor drain, mode ticks, armor copied to the ped, energy limits and recovery, energy
        ''' sounds, HUD.
        ''' </summary>
        Public Sub tick()
            Dim hitBone As Bone
            Dim armorDamageCoef As Double
            Dim wasHit As Boolean
            Dim boneArg As OutputArgument
            Dim isV2 As Boolean
            Dim i As Integer
            Dim curPed As Ped
            Dim attacker As TAttacker
            Dim recoverDelay As Short
            [Function].Call(CType(1028689870813569457UL, Hash), user, 200.0)
            ' Runs backwards so indices stay valid if an effect removes itself from the list.
            For i = effectList.Count - 1 To 0 Step -1
                effectList(i).tick()
            Next
            ' A nearby explosion, within 5 units, counts at most once every 2000 ms. It costs 10
            ' armor only when armor protection is off. With no armor left it deals 20 damage to
            ' the ped instead.
            If Now.Subtract(timerExplosion).TotalMilliseconds > 2000 Then
                If THelper.realExplosionInArea(user.Position, 5) Then
                    timerExplosion = Now
                    If armorAmount > 0 Then
                        If (suitVersion > 1 AndAlso Not v2ArmorEnabled) OrElse (suitVersion = 1 AndAlso mode <> TNanosuitMode.armor) Then
                            armorAmount -= 10
                            If armorAmount < 0 Then
                                armorAmount = 0
                            End If
                        End If
                    Else
                        THelper.damagePed(user, 20, 1)
                        onArmorDepleted()
                    End If
                End If
            End If
            updateControls()
            updateCrouch()
            doGrab()
            doThrowEntity()
            updateMelee()
            updateFallDamage()
            If bPendingStealth Then
                ' The pending flag clears 1000 ms after timerPendingStealth. toggleStealth then
                ' runs, and bStealthMode is set to True afterwards.
                bPendingStealth = Now.Subtract(timerPendingStealth).TotalMilliseconds < 1000
                If Not bPendingStealth Then
                    toggleStealth()
                    bStealthMode = True
                End If
            End If
            armorDamageCoef = 1
            isV2 = False
            ' Version 2 suits halve the armor cost of hits: a 10-point loss becomes 5.
            If suitVersion = 1 Then
                tickV1()
            Else
                tickV2()
                armorDamageCoef = 0.5
                isV2 = True
            End If
            user.CanSufferCriticalHits = False
            user.BlockPermanentEvents = True
            boneArg = New OutputArgument()
            wasHit = False
            ' A recorded last-damage bone counts as a hit this frame. Peds within 500 are checked
            ' for having damaged the wearer.
            If [Function].Call(Of Boolean)(Hash.GET_PED_LAST_DAMAGE_BONE, user, boneArg) Then
                hitBone = CType(boneArg.GetResult(Of Integer)(), Bone)
                wasHit = True
                refreshNearbyPeds(500)
                For Each curPed In nearbyPeds
                    Try
                        If THelper.Exists(curPed) AndAlso curPed.Handle <> user.Handle AndAlso [Function].Call(Of Boolean)(Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY, user, curPed, 1) Then
                            attacker = New TAttacker(curPed)
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' Clearing the damage records keeps the same hit from being counted again next
                ' tick.
                [Function].Call(Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY, user)
                [Function].Call(Hash.CLEAR_PED_LAST_DAMAGE_BONE, user)
            End If
            If wasHit Then
                timerLastDamage = Now
                ' Picks a hit effect from 1 to 3, because the upper bound of Next is exclusive.
                If isPlayer() Then Dim hitFx As New TEffect(CShort(rnd.Next(1, 4)))
            End If
            ' Version 1 outside armor mode, or with no energy, loses 10 armor per hit, or 5 after
            ' the version coefficient.
            If suitVersion = 1 AndAlso (mode <> TNanosuitMode.armor OrElse energyAmount <= 0) Then
                If wasHit Then
                    armorAmount -= 10 * armorDamageCoef
                    If armorAmount < 0 Then
                        armorAmount = 0
                    End If
                    timerLastDamage = Now
                End If
            End If
            If (wasHit AndAlso ((suitVersion = 1 AndAlso mode <> TNanosuitMode.armor) OrElse (suitVersion > 1 AndAlso Not v2ArmorEnabled))) OrElse energyAmount <= 0 Then
                onArmorDepleted()
            End If
            ' After 2000 ms without damage, armor regains 0.3 per tick up to maxArmor: from 97 to
            ' 100 takes 10 ticks.
            If armorAmount <> maxArmor Then
                If Now.Subtract(timerLastDamage).TotalMilliseconds > 2000 Then
                    armorAmount += 0.3
                    If armorAmount > maxArmor Then
                        armorAmount = maxArmor
                    End If
                End If
            End If
            ' With armor protection on, a hit spawns debris and sparks at the hit bone. Without v2
            ' body armor it costs 2 armor and 10 energy. With v2 body armor it costs only 3
            ' energy.
            If mode = TNanosuitMode.armor OrElse (isV2 AndAlso v2ArmorEnabled) Then
                If wasHit Then
                    [Function].Call(CType(13330284274827555877UL, Hash), user)
                    If rnd.NextDouble() < 0.5 Then
                        THelper.ptfx_triggerOnEntity(user, "ent_dst_concrete_large", "core", Vector3.Zero, Vector3.Zero, 0.0001, 1)
                    Else
                        THelper.ptfx_triggerOnEntity(user, "ent_brk_concrete", "core", Vector3.Zero, Vector3.Zero, 0.0001, 1)
                    End If
                    THelper.ptfx_triggerOnPedBone(user, hitBone, "cs_trev1_lighter_sparks", "cut_jh_trev", Vector3.Zero, New Vector3(rnd.Next(0, 90), 0, rnd.Next(0, 90)), 1.5 + rnd.NextDouble() * 0.5, 1)
                    If Not v2ArmorEnabled Then
                        armorAmount -= 2 * armorDamageCoef
                        If armorAmount < 0 Then
                            armorAmount = 0
                        End If
                        timerLastDamage = Now
                        energyAmount -= 10
                    Else
                        energyAmount -= 3
                    End If
                    ' Energy recovery restarts its delay unless v2 body armor absorbed the hit.
                    If suitVersion = 1 OrElse Not v2ArmorEnabled Then
                        timerRecoverEnergy = Now
                    End If
                    ' Running out of energy here adds a further 10 armor loss. Example: v1 in
                    ' armor mode with 8 energy takes 2 armor, energy falls to -2 and is clamped to
                    ' 0, then 10 more armor: 12 in all.
                    If energyAmount <= 0 Then
                        energyAmount = 0
                        armorAmount -= 10 * armorDamageCoef
                        If armorAmount < 0 Then
                            armorAmount = 0
                        End If
                        timerLastDamage = Now
                    End If
                End If
            End If
            If v2ArmorEnabled Then
                ' Body armor drains 2 energy whenever auxTimePassed is a multiple of 500, and
                ' switches itself off at 0 energy.
                If auxTimePassed Mod 500 = 0 Then
                    energyAmount -= 2
                    If energyAmount <= 0 Then
                        energyAmount = 0
                        toggleV2ArmorMode()
                    End If
                    timerRecoverEnergy = Now
                End If
            End If
            ' Version 2 always runs speed logic. The other modes tick only when selected, and
            ' stealth also ticks from the v2 flag.
            If mode = TNanosuitMode.speed OrElse isV2 Then
                tickSpeedMode()
            End If
            If mode = TNanosuitMode.strength Then
                tickStrengthMode()
            End If
            If mode = TNanosuitMode.stealth OrElse bStealthMode Then
                tickStealthMode()
            End If
            ' Armor is copied onto the ped truncated to an integer: 57.9 becomes 57.
            user.Armor = CInt(armorAmount)
            ' Empty energy forces the suit out of stealth into armor mode and sets bModeChanged.
            ' At 20 or less the low-energy effect runs. Above 20 it stops.
            If energyAmount <= 0 Then
                energyAmount = 0
                If mode = TNanosuitMode.stealth OrElse bStealthMode Then
                    mode = TNanosuitMode.armor
                    stopModeEffects()
                    If bStealthMode Then
                        toggleStealth()
                    End If
                    If suitVersion = 1 AndAlso bModeSounds AndAlso isPlayer() Then
                        THelper.play3DSound(soundsPath & "armorOn.wav", user, False, 1, 150, False)
                    End If
                    bModeChanged = True
                End If
            ElseIf energyAmount <= 20 Then
                startLowEnergyEffect()
            Else
                stopLowEnergyEffect()
            End If
            ' Energy recovers only outside stealth, after 1000 ms on version 1 or 2000 ms on later
            ' versions. The gain per tick is 0.45, or 0.70 on version 2, so version 2 goes from 50
            ' to 100 in about 72 ticks.
            If energyAmount < 100 Then
                recoverDelay = 1000
                If suitVersion > 1 Then
                    recoverDelay = 2000
                End If
                If mode <> TNanosuitMode.stealth AndAlso Not bStealthMode AndAlso Now.Subtract(timerRecoverEnergy).TotalMilliseconds > recoverDelay Then
                    energyAmount += 0.45
                    If isV2 Then
                        energyAmount += 0.25
                    End If
                    If energyAmount > 100 Then
                        energyAmount = 100
                    End If
                End If
            End If
            If isPlayer() Then
                If energyAmount <= 0 Then
                    ' Hysteresis: the energy-gone sound plays at 0, and the energy-back sound only
                    ' after energy rises above 10. Hovering near zero therefore does not repeat
                    ' either sound.
                    If bEnergyAvailable Then
                        bEnergyAvailable = False
                        THelper.play3DSound(soundsPath & "v2EnergyGone.wav", user, False, 0.5, 150, False)
                    End If
                ElseIf energyAmount > 10 Then
                    If Not bEnergyAvailable Then
                        bEnergyAvailable = True
                        THelper.play3DSound(soundsPath & "v2EnergyBack.wav", user, False, 0.5, 150, False)
                    End If
                End If
            End If
            updateHud()
        End Sub

        Private Sub onArmorDepleted()
        End Sub

        Private Function canDoActions() As Boolean
            ' True only on foot, upright and grounded.
            Return Not user.IsRagdoll AndAlso Not user.IsGettingUp AndAlso Not THelper.Exists(user.CurrentVehicle) AndAlso Not inMidAir
        End Function

        Public Function canAirStomp() As Object
            ' The ray runs from 1 above the ped to 10 below it, ignoring the ped, so ground more
            ' than about 10 below counts as open air.
            Dim ray As RaycastResult = World.Raycast(user.Position + Vector3.WorldUp, user.Position + Vector3.WorldDown * 10.0F, IntersectOptions.Everything, user)
            ' Requires a version 2 suit, no stomp in progress and being airborne, while either
            ' still rising or with nothing under the ray.
            Return suitVersion > 1 AndAlso airStompPhase = 0 AndAlso inMidAir AndAlso (user.Velocity.Z > 0 OrElse Not ray.DitHitAnything)
        End Function

        ''' <summary>
        ''' Starts stomp phase 1 and clears the ped's tasks at once. bWasJumping is cleared so the
        ''' jump logic treats the jump as ended.
        ''' </summary>
        Public Sub airStomp()
            If canAirStomp() Then
                airStompPhase = 1
                user.Task.ClearAllImmediately()
                bWasJumping = False
            End If
        End Sub
    End Class
End Class
