' Draws the version-2 suit HUD each frame and handles its inputs. doV2tickPart sends control to
' powerSelectorV1 or Main_MainCode by suit version. Main_MainCode ticks the damage markers,
' updates the crosshair, scans ammo and applies the suit toggles, then draws the energy bar, the
' warnings, the ammo counts and the ammo-pickup notice, unless the HUD is hidden or the attachment
' menu is open. Blink timers, the warningAlpha pulse, the crosshair spread and the notice
' animation live in fields, so each frame continues where the last one stopped. v2AmmoReloaded
' restarts that notice, and drawText draws the zero-padded counters one character at a time.
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class CrysisNanosuit
    Inherits Script

#Region "Attributes"
    ''' <summary>
    ''' Pointer position for the attachment menu; v2GoOff sets it to Nothing, which for a Vector2
    ''' structure is the zero vector.
    ''' </summary>
    Private menuPointerPos As Vector2
    Private attachmentItems As New List(Of v2Item)
    ''' <summary>
    ''' While True, Main_MainCode still handles input but returns before drawing any HUD element.
    ''' </summary>
    Private bAttachmentMenuOn As Boolean
    ''' <summary>
    ''' Start time and on/off phase of the flash overlay on the lit energy segments, used only below
    ''' 25% energy.
    ''' </summary>
    Private timerEnergyFlash As Date
    Private bEnergyFlashOn As Boolean
    ''' <summary>
    ''' Shared pulse for the low-health and low-energy labels, kept in 0..1; warningAlphaStep is +1
    ''' or -1 and gives the direction.
    ''' </summary>
    Private warningAlpha As Double
    Private warningAlphaStep As Short = 1
    ''' <summary>
    ''' Slide offset, timers, visibility, alpha and blink count of the ammo-pickup notice;
    ''' v2AmmoReloaded resets them and Main_MainCode animates them.
    ''' </summary>
    Private ammoNoticeY As Double
    Private timerAmmoNotice As Date
    Private timerAmmoNoticeBlink As Date
    Private bAmmoNoticeOn As Boolean
    Private ammoNoticeAlpha As Double
    Private ammoNoticeBlinks As Short
    ''' <summary>
    ''' Shared across instances; the power icon blinks for 500 ms after this time even when strength
    ''' mode is off.
    ''' </summary>
    Private Shared energyRecoverTimer As Date
    Private timerPowerBlink As Date
    Private bPowerIconOn As Boolean
    ''' <summary>
    ''' Crosshair spread: the target is set fresh each frame from movement and firing, and
    ''' crosshairSpread eases toward it.
    ''' </summary>
    Private crosshairSpreadTarget As Double
    Private crosshairSpread As Double
    ''' <summary>
    ''' Zoom state; it changes only while a firearm is aimed and keeps its value after aiming stops.
    ''' </summary>
    Private bSniperZoomIn As Boolean
    Private timerLastFired As Date
    ''' <summary>
    ''' When set, the next 200-multiple scan shows no notice for newly built counters and then
    ''' clears the flag.
    ''' </summary>
    Private bSkipAmmoNotice As Boolean
    ''' <summary>
    ''' Added to every HUD position in Main_MainCode, so changing it moves the whole HUD together.
    ''' </summary>
    Private Shared v2HudOffset As Vector2
    ''' <summary>
    ''' Shared list; runSubsystemsTick ticks each entry and drops any entry whose tick throws.
    ''' </summary>
    Private Shared damageMarkers As New List(Of TAttacker)
    ''' <summary>
    ''' Shared list that manageFireCounters prunes when the weapon is gone or has no ammo, and
    ''' checks for ammo increases.
    ''' </summary>
    Private Shared ammoCounters As New List(Of counterFire)
#End Region

    ''' <summary>
    ''' Rounds with Math.Round's default midpoint-to-even rule, then left-pads with "0". For example
    ''' 7.6 gives "8", padded to precision 3 as "008", and 2.5 rounds to 2. A string already as long
    ''' as precision, such as 1234 at precision 3, is returned unchanged. A negative value gets its
    ''' zeros before the sign: -5 at precision 3 gives "0-5".
    ''' </summary>
    Private Function zeroPad(value As Double, precision As Short) As String
        value = System.Math.Round(value, 0)
        Dim result As String = CStr(value)
        Do While (result.Length < precision)
            result = "0" & result
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Each item starts at 0 and becomes 1 when a matching attachment is active. Tactical checks
    ''' the weapon hash against tacticalWeapons instead of components, and other item types stay at 0. The
    ''' component lists are filled once, on the first call, before any is read or toggled.
    ''' </summary>
    Private Sub initializeItemsValues()
        ' The weapon is read from curWeapon at call time, so it must be current before this runs.
        Dim actorToCheck As Weapon = curWeapon
        ' Only the silencer list's count is tested, because the flash and sights lists are filled
        ' only in this same branch.
        If silencerComponents.Count = 0 Then
            silencerComponents.Add(3271853210)
            silencerComponents.Add(1709866683)
            silencerComponents.Add(2205435306)
            silencerComponents.Add(2805810788)
            silencerComponents.Add(3859329886)
            flashComponents.Add(2076495324)
            flashComponents.Add(899381934)
            flashComponents.Add(3719772431)
            flashComponents.Add(3315797997)
            sightsComponents.Add(3527687644)
            sightsComponents.Add(471997210)
            sightsComponents.Add(2637152041)
            sightsComponents.Add(1019656791)
            sightsComponents.Add(3159677559)
            sightsComponents.Add(2698550338)
            sightsComponents.Add(2855028148)
            sightsComponents.Add(1006677997)
        End If
        ' Both indices are reset first, so an item whose attachment was removed falls back to 0.
        For Each currentItem In attachmentItems
            currentItem.itemIndexSelected = 0
            currentItem.itemIndex = 0
            If (currentItem.iType = TWeaponCompTtype.silencer) Then
                For Each itemTypeComp In silencerComponents
                    ' The stored numbers go through CUInt before the cast to WeaponComponent. Exit
                    ' For stops at the first active match, since one is enough to mark the item.
                    If (actorToCheck.IsComponentActive(CType(CUInt(itemTypeComp), WeaponComponent))) Then
                        currentItem.itemIndexSelected = 1
                        currentItem.itemIndex = 1
                        Exit For
                    End If
                Next
            ElseIf (currentItem.iType = TWeaponCompTtype.flash) Then
                For Each itemTypeComp In flashComponents
                    If (actorToCheck.IsComponentActive(CType(CUInt(itemTypeComp), WeaponComponent))) Then
                        currentItem.itemIndexSelected = 1
                        currentItem.itemIndex = 1
                        Exit For
                    End If
                Next
            ElseIf (currentItem.iType = TWeaponCompTtype.tactical) Then
                If tacticalWeapons.Contains(actorToCheck.Hash) Then
                    currentItem.itemIndexSelected = 1
                    currentItem.itemIndex = 1
                End If
            ElseIf (currentItem.iType = TWeaponCompTtype.sights) Then
                For Each itemTypeComp In sightsComponents
                    If (actorToCheck.IsComponentActive(CType(CUInt(itemTypeComp), WeaponComponent))) Then
                        currentItem.itemIndexSelected = 1
                        currentItem.itemIndex = 1
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub


#Region "v2Events"
    ''' <summary>
    ''' Leaving the attachment menu restores camera controls and stops the pistol aim-turn
    ''' animation. Main_MainCode draws the HUD again from the next frame.
    ''' </summary>
    Private Sub v2GoOff()
        bAttachmentMenuOn = False
        THelper.toggleCameraControls(True)
        THelper.anim_PL_stopPedAnim("combat@aim_turns@pistol", "l_0", 2.0)
        menuPointerPos = Nothing
    End Sub
    Private Sub doV2tickPart()
        ' Nothing runs while the player is dead or playerSuit is unset. playerSuitData.version values other than 1 and
        ' 2 do nothing.
        If (playerSuit IsNot Nothing AndAlso Not Game.Player.Character.IsDead) Then
            If (playerSuitData.version = 1) Then
                powerSelectorV1()
            ElseIf (playerSuitData.version = 2) Then
                Main_MainCode()
            End If
        End If
    End Sub
    ''' <summary>
    ''' With usingGamepad set, the fixed cover input is used. Otherwise version 1 reads the key in
    ''' hkActivateSuitPowers and every other version reads the key in hkActivateSuitPowersSuitV2.
    ''' </summary>
    Private Function v2PressedCover() As Boolean
        If (playerSuitData.version = 1) Then
            If (usingGamepad) Then Return THelper.isButtonJustPressed(THelper.controls.INPUT_COVER, True)
            Return THelper.isButtonJustPressed(CType(hkActivateSuitPowers, THelper.controls), True)
        End If
        If (usingGamepad) Then Return THelper.isButtonJustPressed(THelper.controls.INPUT_COVER, True)
        Return THelper.isButtonJustPressed(CType(hkActivateSuitPowersSuitV2, THelper.controls), True)
    End Function
    ''' <summary>
    ''' Same key choice as v2PressedCover, but it reports the key as held, so it is True on every
    ''' frame of the hold, not only the first.
    ''' </summary>
    Private Function v2HoldingCover() As Boolean
        If (playerSuitData.version = 1) Then
            If (usingGamepad) Then Return THelper.isButtonPressed(THelper.controls.INPUT_COVER)
            Return THelper.isButtonPressed(CType(hkActivateSuitPowers, THelper.controls))
        End If
        If (usingGamepad) Then Return THelper.isButtonPressed(THelper.controls.INPUT_COVER)
        Return THelper.isButtonPressed(CType(hkActivateSuitPowersSuitV2, THelper.controls))
    End Function
    Private Function v2PressedContext() As Boolean
        ' With usingGamepad set, INPUT_TALK replaces INPUT_CONTEXT.
        If (usingGamepad) Then Return THelper.isButtonJustPressed(THelper.controls.INPUT_TALK, False)
        Return THelper.isButtonJustPressed(THelper.controls.INPUT_CONTEXT, False)
    End Function

    ''' <summary>
    ''' Updates the sniper zoom flag and draws the three-piece v2 crosshair with a spread that
    ''' reacts to movement and firing.
    ''' </summary>
    Private Sub refreshReadyTargetCounters()
        Dim gameResolution As Vector2
        Dim aimingFirearm As Boolean

        ' A firearm counts as aimed only when the weapon group is not melee, unarmed, thrown or
        ' petrol can, and the aim control is held.
        If ((curWeapon.Group = WeaponGroup.Melee) OrElse (curWeapon.Group = WeaponGroup.Unarmed) OrElse
                (curWeapon.Group = WeaponGroup.Thrown) OrElse (curWeapon.Group = WeaponGroup.PetrolCan) OrElse
                (Not THelper.isButtonPressed(THelper.controls.INPUT_AIM))) Then
            aimingFirearm = False
        Else
            aimingFirearm = True
        End If

        If (aimingFirearm) Then
            If (THelper.isButtonJustPressed(THelper.controls.INPUT_SNIPER_ZOOM_IN_ONLY, False)) Then
                bSniperZoomIn = True
            ElseIf (THelper.isButtonJustPressed(THelper.controls.INPUT_SNIPER_ZOOM_OUT_ONLY, False)) Then
                bSniperZoomIn = False
            End If
        End If

        ' The crosshair is drawn only while bBinocularsClosed is set and VAR_curNanoPoseCamMode is 4, and it is
        ' hidden while zoomed in under the tracked-weapon case.
        If ((bBinocularsClosed) AndAlso (VAR_curNanoPoseCamMode = 4) AndAlso (Not (aimingFirearm AndAlso bSniperZoomIn))) Then
            ' The hide call lasts only for this frame, so it must run on every frame the crosshair
            ' is drawn.
            Native.Function.Call(Hash.HIDE_HUD_COMPONENT_THIS_FRAME, 14)
            ' Each frame closes 10% of the gap to the target spread. From 0 toward 10 it goes 1,
            ' 1.9, 2.71. crosshairSpreadTarget is then reset, so the spread decays unless movement or firing below
            ' sets it again.
            crosshairSpread += (crosshairSpreadTarget - crosshairSpread) * 0.1
            crosshairSpreadTarget = 0.0
            If (THelper.isButtonPressed(THelper.controls.INPUT_ATTACK) OrElse THelper.isButtonPressed(THelper.controls.INPUT_ATTACK2)) Then
                timerLastFired = Now
            End If
            Dim interval As TimeSpan = Now.Subtract(timerLastFired)
            ' Holding either attack button keeps timerLastFired fresh, so firing counts as recent for 100 ms
            ' after release.
            Dim lastFired As Boolean = interval.TotalMilliseconds < 100
            ' Fast movement (speed above 6), jumping or being in mid-air aims the spread at 10.
            ' Move keys or recent fire aim it at 2. Anything else leaves it at 0. For example,
            ' standing still and firing fails the speed test, but lastFired passes both checks, so
            ' the target becomes 2.
            If ((Game.Player.Character.Velocity.Length > 0.5) OrElse lastFired) Then
                If (playerSuit.bWasJumping OrElse playerSuit.inMidAir OrElse (Game.Player.Character.Velocity.Length > 6)) Then
                    crosshairSpreadTarget = 10
                ElseIf (THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY) OrElse
                        THelper.isButtonPressed(THelper.controls.INPUT_MOVE_DOWN_ONLY) OrElse
                        THelper.isButtonPressed(THelper.controls.INPUT_MOVE_LEFT_ONLY) OrElse
                        THelper.isButtonPressed(THelper.controls.INPUT_MOVE_RIGHT_ONLY) OrElse
                        lastFired) Then
                    crosshairSpreadTarget = 2
                End If
            End If

            ' Base point of the crosshair in screen units; each piece is offset from it.
            Dim CrosshairBasePos As Vector3 = New Vector3(0.33275F, 0.333F, 0)
            Dim CrosshairPos As Vector3
            Dim angleToLook As Double
            Dim backCrosshair As String
            angleToLook = 0
            ' Each of the three pieces is pushed out from the base point along its heading (0,
            ' 145, -145) by 0.012 times crosshairSpread, so the pieces spread apart as crosshairSpread grows.
            CrosshairPos = CrosshairBasePos - (THelper.HeadingToDirection(angleToLook) * 0.012F * CSng(crosshairSpread))
            backCrosshair = soundsPath & "hud\v2\crosshair.png"
            THelper.drawTextureAuxSpin(backCrosshair, New Vector2(CrosshairPos.X, CrosshairPos.Y), New Vector2(0.01999F, 0.03F), 0, Color.FromArgb(255, 255, 255, 255), 100, 0, 0, 1, gameResolution)
            angleToLook = 145
            CrosshairPos = CrosshairBasePos - (THelper.HeadingToDirection(angleToLook) * 0.012F * CSng(crosshairSpread))
            THelper.drawTextureAuxSpin(backCrosshair, New Vector2(CrosshairPos.X, CrosshairPos.Y), New Vector2(0.01999F, 0.03F), 136, Color.FromArgb(255, 255, 255, 255), 100, 1, 0, 1, gameResolution)
            angleToLook = -145
            CrosshairPos = CrosshairBasePos - (THelper.HeadingToDirection(angleToLook) * 0.012F * CSng(crosshairSpread))
            THelper.drawTextureAuxSpin(backCrosshair, New Vector2(CrosshairPos.X, CrosshairPos.Y), New Vector2(0.01999F, 0.03F), -136, Color.FromArgb(255, 255, 255, 255), 100, 2, 0, 1, gameResolution)
        End If
    End Sub
    ''' <summary>
    ''' Runs backwards so RemoveAt never shifts an entry that is still to be visited. A marker that
    ''' throws is removed, so it cannot stop the others.
    ''' </summary>
    Private Sub runSubsystemsTick()
        For i = damageMarkers.Count - 1 To 0 Step -1
            Try
                damageMarkers(i).tick()
            Catch ex As Exception
                damageMarkers.RemoveAt(i)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Input and state updates run before the early return, so stealth, armor, attachments and
    ''' tactical shots still work while the HUD is hidden or the menu is open.
    ''' </summary>
    Private Sub Main_MainCode()
        Dim energyPerc As Double
        Dim energyMeterValue As Short
        Dim startX As Double
        Dim startY As Double
        Dim lowHealth As Boolean
        Dim myColor As Color
        Dim criticalColor As Color
        Dim lowEnergyColor As Color
        Dim flashTime As Short
        Dim basicColor As Color
        Dim restingNVIsOn As Boolean
        Dim currentTime As Date
        Dim elapsedTime As TimeSpan
        Dim colorBar As Color
        Dim gameResolution As Vector2

        runSubsystemsTick()

        refreshReadyTargetCounters()

        manageFireCounters()

        If (v2PressedContext()) Then
            playerSuit.toggleStealth()
        End If
        updateV2ArmorToggle()
        updateAttachmentMenu()
        updateTacticalShot()
        If ((bHudHidden) OrElse (bAttachmentMenuOn)) Then
            Return
        End If

        ' Base HUD tint; the energy bar, the label sides and the warning colors all reuse its RGB.
        colorBar = Color.FromArgb(255, 227, 250, 244)

        THelper.drawTextureAux((soundsPath & "hud\v2\ammoSplitBar.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, colorBar, 100, 0, 0, 1, gameResolution)
        THelper.drawTextureAux((soundsPath & "hud\v2\SDAndPerc.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(100, 255, 255, 255), 100, 0, 0, 1, gameResolution)
        ' Stealth and armor icons use alpha 225 and 255 when active, and alpha 75 when off.
        If ((playerSuit IsNot Nothing) AndAlso (playerSuit.bStealthMode)) Then
            THelper.drawTextureAux((soundsPath & "hud\v2\stealth.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(225, 255, 255, 255), 100, 0, 0, 1, gameResolution)
        Else
            THelper.drawTextureAux((soundsPath & "hud\v2\stealth.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(75, 255, 255, 255), 100, 0, 0, 1, gameResolution)
        End If
        If ((playerSuit IsNot Nothing) AndAlso (playerSuit.v2ArmorEnabled)) Then
            THelper.drawTextureAux((soundsPath & "hud\v2\armor.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(255, 255, 255, 255), 100, 0, 0, 1, gameResolution)
        Else
            THelper.drawTextureAux((soundsPath & "hud\v2\armor.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(75, 255, 255, 255), 100, 0, 0, 1, gameResolution)
        End If
        ' The power icon blinks while strength mode is on and for 500 ms after energyRecoverTimer. It toggles
        ' every 200 ms and is not drawn at all in the off phase.
        If ((playerSuit IsNot Nothing) AndAlso ((playerSuit.mode = TNanosuitMode.strength) OrElse (Now().Subtract(energyRecoverTimer).TotalMilliseconds < 500))) Then
            ' The icon is drawn before the phase check, so a toggle made this frame shows on the
            ' next one. Each phase lasts a little over 200 ms.
            If (bPowerIconOn) Then
                THelper.drawTextureAux((soundsPath & "hud\v2\power.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(255, 255, 255, 255), 100, 0, 0, 1, gameResolution)
            End If

            currentTime = Now()
            elapsedTime = currentTime.Subtract(timerPowerBlink)
            If (elapsedTime.TotalMilliseconds > 200) Then
                timerPowerBlink = Now()
                bPowerIconOn = Not bPowerIconOn
            End If
        Else
            THelper.drawTextureAux((soundsPath & "hud\v2\power.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(75, 255, 255, 255), 100, 0, 0, 1, gameResolution)
        End If

        ' VB's "/" gives a Double even on integers. For example Health 150, Armor 0 and MaxHealth
        ' 200 gives 0.75, which is not low, while Health 140 gives 0.7, which is low.
        lowHealth = ((Game.Player.Character.Health + Game.Player.Character.Armor) / Game.Player.Character.MaxHealth) < 0.75
        If (lowHealth) Then
            ' Alpha follows warningAlpha, so the label fades in and out as the pulse moves.
            criticalColor = Color.FromArgb(255 * warningAlpha, colorBar.R, colorBar.G, colorBar.B)
            THelper.drawTextureAux((soundsPath & "hud\v2\healthCritical.png"), New Vector2(0.0F, 0.05F) + v2HudOffset, New Vector2(1, 1), 0, criticalColor, 100, 0, 0, 1, gameResolution)
            THelper.drawTextureAux((soundsPath & "hud\v2\textSides.png"), New Vector2(0.0F, 0.05F) + v2HudOffset, New Vector2(1, 1), 0, colorBar, 100, 0, 0, 1, gameResolution)

            ' warningAlpha pulses between 0 and 1 in steps of 0.055, about 19 frames each way, and is used
            ' as the warning alpha.
            warningAlpha += 0.055 * warningAlphaStep
            If (warningAlpha < 0) Then
                warningAlpha = 0
                warningAlphaStep = 1
            ElseIf (warningAlpha > 1) Then
                warningAlpha = 1
                warningAlphaStep = -1
            End If
        End If

        startX = 0
        startY = 0
        ' energyAmount is read on a 0-100 scale. Assigning to Short rounds to nearest, half to
        ' even: energy 47 gives 9.4, so 9 segments are lit, and 48 gives 9.6, so 10 are lit.
        energyPerc = playerSuit.energyAmount / 100
        energyMeterValue = 20 * energyPerc
        ' Each of the 20 segments is offset 0.006175 across and 0.00275 down from the previous
        ' one, so the bar slants.
        For i As Short = 1 To 20
            If (i > energyMeterValue) Then
                ' Unlit segments are drawn at alpha 50, red below 25% energy and in the base tint
                ' otherwise.
                If (energyPerc < 0.25) Then
                    basicColor = Color.FromArgb(50, 252, 40, 26)
                Else
                    basicColor = Color.FromArgb(50, colorBar.R, colorBar.G, colorBar.B)
                End If
                THelper.drawTextureAux((soundsPath & "hud\v2\eb1.png"), New Vector2(startX, startY) + v2HudOffset, New Vector2(1, 1), 0, basicColor, 100, i, 0, 1, gameResolution)
            Else
                ' Below 25%, lit segments are drawn dim red with an extra overlay while the flash
                ' is on. The flash is on for 200 ms and off for 300 ms. The check runs inside the
                ' loop, and the timer reset keeps later segments in the same frame in the same
                ' phase. Below 2.5% energy no segment is lit, so the flash phase does not change.
                If (energyPerc < 0.25) Then
                    basicColor = Color.FromArgb(100, 252, 40, 26)
                    THelper.drawTextureAux((soundsPath & "hud\v2\eb1.png"), New Vector2(startX, startY) + v2HudOffset, New Vector2(1, 1), 0, basicColor, 100, i, 0, 1, gameResolution)
                    flashTime = 300
                    If (bEnergyFlashOn) Then
                        flashTime = flashTime - 100
                    End If
                    currentTime = Now()
                    elapsedTime = currentTime.Subtract(timerEnergyFlash)
                    If (elapsedTime.TotalMilliseconds > flashTime) Then
                        timerEnergyFlash = Now()
                        bEnergyFlashOn = Not bEnergyFlashOn
                    End If

                    If (bEnergyFlashOn) Then
                        THelper.drawTextureAux((soundsPath & "hud\v2\eb1.png"), New Vector2(startX, startY) + v2HudOffset, New Vector2(1, 1), 0, colorBar, 100, (i + 21), 0, 1, gameResolution)
                    End If
                Else
                    THelper.drawTextureAux((soundsPath & "hud\v2\eb1.png"), New Vector2(startX, startY) + v2HudOffset, New Vector2(1, 1), 0, colorBar, 100, i, 0, 1, gameResolution)
                End If
            End If

            startX = startX + 0.006175
            startY = startY + 0.00275
        Next

        If (energyPerc < 0.25) Then
            lowEnergyColor = Color.FromArgb(255 * warningAlpha, colorBar.R, colorBar.G, colorBar.B)
            ' With both warnings up, low energy sits below the health warning and shares its
            ' pulse. warningAlpha is advanced only once per frame, so the pulse speed does not double.
            If (lowHealth) Then
                THelper.drawTextureAux((soundsPath & "hud\v2\lowEnergy.png"), New Vector2(0.0F, 0.0775F) + v2HudOffset, New Vector2(1, 1), 0, lowEnergyColor, 100, 0, 0, 1, gameResolution)
                THelper.drawTextureAux((soundsPath & "hud\v2\textSides.png"), New Vector2(0.0F, 0.0775F) + v2HudOffset, New Vector2(1, 1), 0, colorBar, 100, 1, 0, 1, gameResolution)
            Else
                THelper.drawTextureAux((soundsPath & "hud\v2\lowEnergy.png"), New Vector2(0.0F, 0.05F) + v2HudOffset, New Vector2(1, 1), 0, lowEnergyColor, 100, 0, 0, 1, gameResolution)
                THelper.drawTextureAux((soundsPath & "hud\v2\textSides.png"), New Vector2(0.0F, 0.05F) + v2HudOffset, New Vector2(1, 1), 0, colorBar, 100, 0, 0, 1, gameResolution)
                ' This branch advances the pulse only when no health warning is shown, because the
                ' health block has already advanced it this frame.
                warningAlpha += 0.055 * warningAlphaStep
                If (warningAlpha < 0) Then
                    warningAlpha = 0
                    warningAlphaStep = 1
                ElseIf (warningAlpha > 1) Then
                    warningAlpha = 1
                    warningAlphaStep = -1
                End If
            End If
        End If

        THelper.drawTextureAux((soundsPath & "hud\v2\energy.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(200, 255, 255, 255), 100, 21, 0, 1, gameResolution)

        ' The current weapon is read only here, after refreshReadyTargetCounters has already used
        ' curWeapon, so the crosshair checks in a frame see the weapon from the previous frame.
        curWeapon = Game.Player.Character.Weapons.Current

        basicColor = Color.FromArgb(75, 198, 254, 229)
        ' Energy readout: a dim "+0", then a "000" background with the padded percentage drawn
        ' over it. For example energy 47 gives "047".
        drawText("+0", (0.86135 + v2HudOffset.X), (0.81975 + v2HudOffset.Y), basicColor, True, True, 0.3, 4, -68, 100)
        basicColor = Color.FromArgb(255, 198, 254, 229)
        myColor = Color.FromArgb(myColor.A, basicColor.R, basicColor.G, basicColor.B)
        drawText("000", (0.79125 + v2HudOffset.X), (0.8475 + v2HudOffset.Y), myColor, True, True, 0.4, 4, -68, 100)
        drawText(zeroPad(energyPerc * 100, 3), (0.79125 + v2HudOffset.X), (0.8475 + v2HudOffset.Y), basicColor, True, True, 0.4, 4, -68, 100)

        ' The groups that do not count as firearms show "000" for both the clip count and the
        ' reserve count.
        If ((curWeapon.Group = WeaponGroup.Unarmed) OrElse (curWeapon.Group = WeaponGroup.Melee) OrElse (curWeapon.Group = WeaponGroup.PetrolCan) OrElse (curWeapon.Group = WeaponGroup.Thrown)) Then
            drawText("000", (0.84025 + v2HudOffset.X), (0.818 + v2HudOffset.Y), basicColor, True, True, 0.6, 4, -68, 100)
            drawText("000", (0.8765 + v2HudOffset.X), (0.83425 + v2HudOffset.Y), basicColor, True, True, 0.6, 4, -68, 100)
        Else
            THelper.drawTextureAux((soundsPath & "hud\v2\bullet.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(200, 255, 255, 255), 100, 21, 0, 1, gameResolution)
            If (Game.Player.Character.IsReloading) Then
                THelper.drawTextureAux((soundsPath & "hud\v2\block_symbol.png"), New Vector2(0.0F, 0.0F) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(200, 255, 255, 255), 100, 21, 0, 1, gameResolution)
            End If

            myColor = Color.FromArgb(myColor.A, basicColor.R, basicColor.G, basicColor.B)

            ' Clips above 999 switch to a four-digit field at a slightly shifted position. The
            ' value overlay passes transparency 0, so its leading zeros are invisible and the
            ' background zeros show through. For example a clip of 7 shows "007" with only the 7
            ' bright.
            If (curWeapon.AmmoInClip > 999) Then
                drawText("0000", (0.833 + v2HudOffset.X), (0.8157 + v2HudOffset.Y), myColor, True, True, 0.6, 4, -68, 100)
                drawText(zeroPad(curWeapon.AmmoInClip, 4), (0.833 + v2HudOffset.X), (0.8157 + v2HudOffset.Y), basicColor, True, True, 0.6, 4, -68, 0)
            Else
                ' An empty or negative clip turns both the background and the value red.
                If (curWeapon.AmmoInClip <= 0) Then
                    basicColor = Color.FromArgb(255, 252, 40, 26)
                    myColor = Color.FromArgb(myColor.A, basicColor.R, basicColor.G, basicColor.B)
                End If
                drawText("000", (0.84025 + v2HudOffset.X), (0.818 + v2HudOffset.Y), myColor, True, True, 0.6, 4, -68, 100)
                drawText(zeroPad(curWeapon.AmmoInClip, 3), (0.84025 + v2HudOffset.X), (0.818 + v2HudOffset.Y), basicColor, True, True, 0.6, 4, -68, 0)
            End If

            ' The color is reset here because the clip branch may have turned it red.
            basicColor = Color.FromArgb(255, 198, 254, 229)
            myColor = Color.FromArgb(myColor.A, basicColor.R, basicColor.G, basicColor.B)
            ' The reserve is total ammo minus the clip, shown with the same digit-field, overflow
            ' and red rules as the clip.
            If ((curWeapon.Ammo - curWeapon.AmmoInClip) > 999) Then
                drawText("0000", (0.8765 + v2HudOffset.X), (0.83425 + v2HudOffset.Y), myColor, True, True, 0.6, 4, -68, 100)
                drawText(zeroPad(curWeapon.Ammo - curWeapon.AmmoInClip, 4), (0.8765 + v2HudOffset.X), (0.83425 + v2HudOffset.Y), basicColor, True, True, 0.6, 4, -68, 0)
            Else
                If ((curWeapon.Ammo - curWeapon.AmmoInClip) <= 0) Then
                    basicColor = Color.FromArgb(255, 252, 40, 26)
                    myColor = Color.FromArgb(myColor.A, basicColor.R, basicColor.G, basicColor.B)
                End If
                drawText("000", (0.8765 + v2HudOffset.X), (0.83425 + v2HudOffset.Y), myColor, True, True, 0.6, 4, -68, 100)
                drawText(zeroPad(curWeapon.Ammo - curWeapon.AmmoInClip, 3), (0.8765 + v2HudOffset.X), (0.83425 + v2HudOffset.Y), basicColor, True, True, 0.6, 4, -68, 0)
            End If
        End If

        ' The notice slides in by 0.0025 per frame until ammoNoticeY reaches 0.03, about 12
        ' frames, with alpha rising in step. Both timers are held at Now during the slide, so the
        ' 3000 ms display and the 250 ms blinks start after it ends.
        If (bAmmoNoticeOn) Then
            restingNVIsOn = False
            If (ammoNoticeY < 0.03) Then
                restingNVIsOn = True
                ammoNoticeY = ammoNoticeY + 0.0025
                ammoNoticeAlpha = ammoNoticeY / 0.03
                timerAmmoNotice = Now()
                timerAmmoNoticeBlink = Now()
            Else
                currentTime = Now()
                elapsedTime = currentTime.Subtract(timerAmmoNotice)
                If (elapsedTime.TotalMilliseconds > 3000) Then
                    bAmmoNoticeOn = False
                Else
                    currentTime = Now()
                    elapsedTime = currentTime.Subtract(timerAmmoNoticeBlink)
                    If (elapsedTime.TotalMilliseconds > 250) Then
                        If ((ammoNoticeBlinks < 4)) Then
                            timerAmmoNoticeBlink = Now()
                            ammoNoticeBlinks = ammoNoticeBlinks + 1
                        End If
                    End If
                End If
                ' Blinks stop at 4, so the notice shows, hides, shows, hides, then stays shown,
                ' since 4 is even, until the 3000 ms run out.
                restingNVIsOn = (ammoNoticeBlinks Mod 2 = 0)
            End If

            If (restingNVIsOn) Then
                THelper.drawTextureAux((soundsPath & "hud\v2\ammoPicked.png"), New Vector2(0.0F, 0 + ammoNoticeY) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(200 * ammoNoticeAlpha, 255, 255, 255), 100, 0, 0, 1, gameResolution)
            End If
        Else
            ' After the notice ends it fades by 0.01 alpha per frame, about 100 frames from full,
            ' at its last position.
            If (ammoNoticeAlpha > 0) Then
                THelper.drawTextureAux((soundsPath & "hud\v2\ammoPicked.png"), New Vector2(0.0F, 0 + ammoNoticeY) + v2HudOffset, New Vector2(1, 1), 0, Color.FromArgb(200 * ammoNoticeAlpha, 255, 255, 255), 100, 0, 0, 1, gameResolution)
                ammoNoticeAlpha = ammoNoticeAlpha - 0.01
            End If
        End If
    End Sub

    Private Sub manageFireCounters()
        Dim current As Short

        ' The scan runs only on frames where auxTimePassed is a multiple of 200. auxTimePassed is not changed in this
        ' method.
        If (auxTimePassed Mod 200 = 0) Then
            ' Builds a counterFire for every weapon the player has with ammo. Its bAdded result
            ' can show the notice unless bSkipAmmoNotice is set.
            For Each currentWeapon As WeaponHash In THelper.getWeaponsList()
                Dim tempWeapon As Weapon = Game.Player.Character.Weapons(currentWeapon)
                If (tempWeapon IsNot Nothing) AndAlso (tempWeapon.Ammo > 0) Then
                    Dim nCounter As counterFire
                    nCounter = New counterFire(Game.Player.Character.Weapons(currentWeapon))
                    If ((Not bSkipAmmoNotice) AndAlso (nCounter.bAdded)) Then
                        v2AmmoReloaded()
                    End If
                End If
            Next

            ' Runs backwards for safe RemoveAt. A counter whose weapon is missing or empty is
            ' dropped, and any other counter whose ammoIncreased call returns True shows the
            ' notice.
            For current = ammoCounters.Count - 1 To 0 Step -1
                Dim currentWeapon As Weapon = Game.Player.Character.Weapons(ammoCounters(current).weaponHash)
                If (currentWeapon Is Nothing) OrElse (currentWeapon.Ammo <= 0) Then
                    ammoCounters.RemoveAt(current)
                Else
                    Dim increased As Boolean = ammoCounters(current).ammoIncreased(currentWeapon.Ammo)
                    If (increased) Then
                        v2AmmoReloaded()
                    End If
                End If
            Next
            ' bSkipAmmoNotice suppresses the new-weapon notice for a single pass only, since it is cleared
            ' here.
            bSkipAmmoNotice = False
        End If
    End Sub
    ''' <summary>
    ''' Restarts the notice from the top with no offset, no blinks and no alpha, even if a notice is
    ''' already on screen.
    ''' </summary>
    Private Sub v2AmmoReloaded()
        bAmmoNoticeOn = True
        ammoNoticeY = 0
        ammoNoticeBlinks = 0
        ammoNoticeAlpha = 0
    End Sub

    ''' <summary>
    ''' Draws each character through TMenu.drawText and steps the position along the heading
    ''' direction, scaled by 0.0125 times the text size. Leading "0" characters use the transparency
    ''' value as alpha until the first other character, and the rest use the color's own alpha. For
    ''' example "007" with transparency 0 hides both zeros, and "+0" keeps full alpha because "+"
    ''' comes first.
    ''' </summary>
    Private Sub drawText(text As String, posDowX As Double, posDowY As Double, outColor As Color, centered As Boolean, changeNVAcha As Boolean, tamanoTexto2 As Double, separationDigits As Short, heading As Double, Optional transparency As Short = 100)
        Dim modY As Double
        Dim modX As Double
        Dim currentAlpha As Short

        Dim aVector = THelper.HeadingToDirection(heading)
        modX = (aVector.X * 0.0125 * tamanoTexto2) 'en figo aumentar o disminuirá el tamaño y tendré que corregir el resto
        modY = (aVector.Y * 0.0125 * tamanoTexto2)
        Dim isLastLetter As Boolean = True
        currentAlpha = outColor.A
        For i As Short = 0 To (text.Length - 1)
            If (isLastLetter) Then
                If (text(i) = "0") Then
                    outColor = Color.FromArgb(transparency, outColor.R, outColor.G, outColor.B)
                Else
                    isLastLetter = False
                    outColor = Color.FromArgb(currentAlpha, outColor.R, outColor.G, outColor.B)
                End If
            Else
                outColor = Color.FromArgb(currentAlpha, outColor.R, outColor.G, outColor.B)
            End If

            TMenu.drawText(text(i), posDowX, posDowY, outColor, centered, changeNVAcha, tamanoTexto2, separationDigits)
            posDowX = posDowX + modX
            posDowY = posDowY + modY
        Next
    End Sub


#End Region
End Class
