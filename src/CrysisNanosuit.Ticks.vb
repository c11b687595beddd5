Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class CrysisNanosuit
    Inherits Script

    Private Shared armorFxGrowth As Vector2
    Private Shared menuLayer As Short
    Private Shared bMenuClick As Boolean
    Private powerSelector As New List(Of TPowerSelectorItem)

    Private Class TSuitTarget
    End Class

    Private Class TSuitAction
    End Class

    Private Class TSuitEffect
    End Class

    Private Class TFxFromSuit
    End Class

    Private Class THookedPed
    End Class

    Private Sub tickPrepare()
        soundsPath = scriptHelperFolder
        curWeapon = Game.Player.Character.Weapons.Current
    End Sub

    ''' <summary>
    ''' The visor keeps running after the suit comes off, so an open visor still closes.
    ''' </summary>
    Private Sub fxStuff_tick()
        If playerSuitData IsNot Nothing Then binocularsTick()
    End Sub

    ''' <summary>
    ''' The player's suit: the version's own part, then the inputs that start powers. Attack and
    ''' action are left to the attachment menu while it is open. A jump starts when the jump
    ''' control is released (a held full charge starts it from updateControls).
    ''' </summary>
    Private Sub suitTick()
        If playerSuit Is Nothing Then Return
        doV2tickPart()
        If playerSuit.bModeChanged Then
            playerSuit.bModeChanged = False
            If playerSuitData.version = 1 Then playModeSound()
        End If
        updateAimControl()
        updateFirstPersonJumpCam()
        If Not bAttachmentMenuOn Then
            Dim grabStepBefore = playerSuit.grabPedStep
            If isAttackJustPressed() Then playerSuit.attack()
            If isActionButtonJustPressed() AndAlso playerSuit.grabPedStep = grabStepBefore Then
                If playerSuit.grabPedStep = 0 Then
                    playerSuit.grabEnt(playerSuit.entToGrab)
                Else
                    playerSuit.cancelGrab()
                End If
            End If
        End If
        If THelper.isButtonJustPressed(THelper.controls.INPUT_JUMP, True) Then startJump()
    End Sub

    Private Sub powers_setAllOfNone()
        If bAttachmentMenuOn Then v2GoOff()
        If playerSuit IsNot Nothing Then playerSuit.cancelGrab()
    End Sub

    ''' <summary>
    ''' Version 1: while the power control is held the selector shows the four modes and the move
    ''' input picks one (up armor, right speed, down strength, left cloak); releasing the control
    ''' switches to the pick.
    ''' </summary>
    Private Sub powerSelectorV1()
        Dim picks() As THelper.controls = {THelper.controls.INPUT_MOVE_UP_ONLY, THelper.controls.INPUT_MOVE_RIGHT_ONLY, THelper.controls.INPUT_MOVE_DOWN_ONLY, THelper.controls.INPUT_MOVE_LEFT_ONLY}
        Dim offsets() As Vector2 = {New Vector2(0, -0.1F), New Vector2(0.1F, 0), New Vector2(0, 0.1F), New Vector2(-0.1F, 0)}

        If powerSelector.Count = 0 Then
            For iMode As Short = 1 To 4
                powerSelector.Add(New TPowerSelectorItem(iMode))
            Next
        End If

        If v2HoldingCover() Then
            For Each entry As TPowerSelectorItem In powerSelector
                If THelper.isButtonPressed(picks(entry.iIndex - 1)) Then
                    For Each other As TPowerSelectorItem In powerSelector
                        other.bSelected = other Is entry
                    Next
                End If
            Next
            For Each entry As TPowerSelectorItem In powerSelector
                entry.pos = New Vector2(0.5F, 0.5F) + offsets(entry.iIndex - 1)
                If entry.bSelected Then
                    TMenu.drawText(getModeStr(CType(entry.iIndex, TNanosuitMode)), entry.pos.X, entry.pos.Y, Color.White, True, True, 0.6, 4)
                Else
                    TMenu.drawText(getModeStr(CType(entry.iIndex, TNanosuitMode)), entry.pos.X, entry.pos.Y, Color.FromArgb(150, 200, 200, 200), True, True, 0.5, 4)
                End If
            Next
        ElseIf v2PressedCover() Then
            For Each entry As TPowerSelectorItem In powerSelector
                If entry.bSelected Then playerSuit.mode = CType(entry.iIndex, TNanosuitMode)
                entry.bSelected = False
            Next
        End If

        TMenu.drawText(getModeStr(playerSuit.mode), hudPos.X + 0.9, hudPos.Y + 0.82, Color.FromArgb(215, 232, 255, 231), True, True, 0.45, 4)
        updateAttachmentMenu()
        updateTacticalShot()
    End Sub

    Private Sub updateV2ArmorToggle()
        If v2PressedCover() Then playerSuit.toggleV2ArmorMode()
    End Sub

    ''' <summary>
    ''' The weapon attachment menu: the cover control opens it for an armed player and closes it.
    ''' While open, the look input moves the pointer and attack picks the row under it.
    ''' </summary>
    Private Sub updateAttachmentMenu()
        If isCoverJustPressed() Then
            If bAttachmentMenuOn Then
                v2GoOff()
            ElseIf curWeapon.Hash <> WeaponHash.Unarmed Then
                If attachmentItems.Count = 0 Then
                    For Each compType As TWeaponCompTtype In {TWeaponCompTtype.sights, TWeaponCompTtype.tactical, TWeaponCompTtype.flash, TWeaponCompTtype.silencer}
                        Dim item As New v2Item(New Vector2(0.25F * attachmentItems.Count, 0.3F), New Vector2(0.08F, 0.2F), New Vector2(-0.03F, -0.03F))
                        item.iType = compType
                        item.id = CShort(attachmentItems.Count + 1)
                        item.sTitleImg = "_" & compType.ToString()
                        item.itens.Add("weapon_comp_off")
                        item.itens.Add("weapon_comp_on")
                        attachmentItems.Add(item)
                    Next
                End If
                initializeItemsValues()
                bAttachmentMenuOn = True
                menuPointerPos = New Vector2(0.5F, 0.5F)
                THelper.toggleCameraControls(False)
                THelper.anim_playPedAnim(Game.Player.Character, "combat@aim_turns@pistol", "l_0", 8, THelper.animFlags.repeat, False, 1, 0)
            End If
        End If

        If bAttachmentMenuOn Then
            menuPointerPos += New Vector2(CSng(THelper.getMouseChange_X(usingGamepad) * 0.01), CSng(THelper.getMouseChange_Y(usingGamepad) * 0.01))
            bMenuClick = THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK, False)
            THelper.toggleControl(THelper.controls.INPUT_ATTACK, False)
            THelper.toggleControl(THelper.controls.INPUT_ATTACK2, False)
            menuLayer = 0
            For Each item As v2Item In attachmentItems
                item.tick(menuPointerPos)
                If item.bItemChanged Then
                    item.bItemChanged = False
                    If item.iType = TWeaponCompTtype.tactical Then
                        If item.itemIndexSelected = 1 Then
                            tacticalWeapons.Add(curWeapon.Hash)
                        Else
                            tacticalWeapons.Remove(curWeapon.Hash)
                        End If
                    ElseIf item.iType = TWeaponCompTtype.silencer Then
                        If Not toggleWeaponComponent(silencerComponents) Then item.rollbackChange()
                    ElseIf item.iType = TWeaponCompTtype.flash Then
                        If Not toggleWeaponComponent(flashComponents) Then item.rollbackChange()
                    ElseIf Not toggleWeaponComponent(sightsComponents) Then
                        item.rollbackChange()
                    End If
                End If
            Next
            TMenu.drawText("+", menuPointerPos.X, menuPointerPos.Y, Color.White, True, True, 0.5, 0)
        End If
    End Sub

    ''' <summary>
    ''' The tactical shot; while the attachment menu is open, attack picks its rows instead.
    ''' </summary>
    Private Sub updateTacticalShot()
        If Not bAttachmentMenuOn Then tacticalShot()
    End Sub

    ''' <summary>
    ''' Aim control is the player's lock-on with the firearm. Aim and attack are not enabled here:
    ''' a disable lasts one frame, so they come back by themselves, and enabling them would undo
    ''' the visor's, the attachment menu's and the tactical shot's disables.
    ''' </summary>
    Private Sub enableAimControl()
        [Function].Call(Hash.SET_PLAYER_LOCKON, Game.Player, True)
    End Sub

    Private Sub disableAimControl()
        [Function].Call(Hash.SET_PLAYER_LOCKON, Game.Player, False)
        THelper.toggleControl(THelper.controls.INPUT_AIM, False)
        THelper.toggleControl(THelper.controls.INPUT_ATTACK, False)
    End Sub

    Partial Private Class TNanosuit
        Private suit As TSuitClass.TSuit
        Private lastJumpTime As Date
        Private timerCriticalEnergy As Date

        ''' <summary>
        ''' Puts the suit's parts on the user at their bones and sets its component variations.
        ''' </summary>
        Private Sub wearSuit(pSuit As TSuitClass.TSuit)
            suit = pSuit
            If suit Is Nothing Then Return
            suit.user = user
            suit.setCompVar()
            For Each sp As TSuitClass.TSuit.TSuitPart In suit.suitParts
                sp.mModel = New Model(sp.sModel)
                sp.mModel.Request()
                sp.objPart = World.CreateProp(sp.mModel, user.Position, False, False)
                If Exists(sp.objPart) Then sp.attach(user)
            Next
        End Sub

        ''' <summary>
        ''' Only the player's input drives a suit. Holding jump charges the jump and holding melee
        ''' charges the punch, which lands on release at whatever is 2 m ahead when actions are
        ''' possible. Crouch in mid-air is the air stomp.
        ''' </summary>
        Private Sub updateControls()
            If Not isPlayer() Then Return
            If isButtonPressed(controls.INPUT_MOVE_UP_ONLY) Then timerMoveFwd = Now
            If isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY) Then timerMoveBwd = Now
            If isButtonPressed(controls.INPUT_SPRINT) Then
                timerSprint = Now
                timerSprinting = Now
            End If
            attackDir = GameplayCamera.Direction

            If isButtonPressed(controls.INPUT_JUMP) Then
                timerJumping = Now
                If jumpStep = 0 AndAlso Not inMidAir AndAlso Not bWasJumping Then
                    jumpStrength = System.Math.Min(1, jumpStrength + 0.05)
                    If jumpStrength >= 0.95 Then bJump = True
                End If
            End If

            If isButtonPressed(controls.INPUT_MELEE_ATTACK_LIGHT) Then
                bCharging = True
                chargeAmount = System.Math.Min(1, chargeAmount + 0.05)
            ElseIf bCharging Then
                bCharging = False
                Dim r As RaycastResult = World.RaycastCapsule(user.Position, user.GetOffsetInWorldCoords(Vector3.RelativeFront * 2), 0.5, IntersectOptions.Everything, user)
                targetEnt = Nothing
                If r.DitHitEntity Then targetEnt = r.HitEntity
                If canDoActions() Then meleeAttack(targetEnt, chargeAmount)
                chargeAmount = 0
            End If

            If isButtonJustPressed(controls.INPUT_DUCK, False) Then
                If inMidAir Then
                    airStomp()
                Else
                    toggleCrouch()
                End If
            End If
        End Sub

        Private Sub updateMelee()
            v2ProcessMeleeAttack()
        End Sub

        ''' <summary>
        ''' Jumps, flight and landing, with the landing's damage, are all handled by processJump.
        ''' </summary>
        Private Sub updateFallDamage()
            processJump()
        End Sub

        Private Sub tickV1()
            checkModeChange()
            drawSuitLights()
        End Sub

        Private Sub tickV2()
            v2ProcessAirStomp()
            modesManageFS()
            drawSuitLights()
        End Sub

        ''' <summary>
        ''' Keeps the suit's parts shown; a version 1 player also gets the energy and armor bars.
        ''' </summary>
        Private Sub updateHud()
            If suit IsNot Nothing Then suit.keepPartsVisible()
            If suitVersion <> 1 OrElse Not isPlayer() Then Return
            Dim barColor As Color = Color.FromArgb(215, 232, 255, 231)
            drawTextureAux(soundsPath & "HUD\energyBar.png", energyBarPos + New Vector2(0.8F, 0.9F), New Vector2(CSng(0.15 * energyAmount / 100), 0.01F), 0, barColor, 100, 0, 0, 1, Nothing)
            drawTextureAux(soundsPath & "HUD\armorBar.png", armorBarPos + New Vector2(0.8F, 0.93F), New Vector2(CSng(0.15 * armorAmount / maxArmor), 0.01F), 0, barColor, 100, 1, 0, 1, Nothing)
            TMenu.drawText("Energy " & CInt(energyAmount), hudPos.X + 0.78, hudPos.Y + 0.885, barColor, False, True, 0.35, 4)
            TMenu.drawText("Armor " & CInt(armorAmount), hudPos.X + 0.78, hudPos.Y + 0.915, barColor, False, True, 0.35, 4)
        End Sub

        Private Sub stopModeEffects()
            stopSprint()
        End Sub

        ''' <summary>
        ''' With no energy left, the powers that drain it are switched off.
        ''' </summary>
        Private Sub energyDepleted()
            If v2ArmorEnabled Then toggleV2ArmorMode()
            If bStealthMode Then toggleStealth()
        End Sub

        Private Function hasEnergyForMeleeAttack() As Boolean
            Return energyAmount > 0
        End Function

        ''' <summary>
        ''' A new mode searches again for the held or thrown weapon prop that strength mode pushes.
        ''' </summary>
        Private Sub ManageAttachments()
            latestWeaponProp = Nothing
        End Sub
    End Class
End Class
