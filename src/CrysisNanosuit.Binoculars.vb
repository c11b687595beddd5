' Runs the suit's binocular visor each frame. binocularsTick first refreshes markers over tagged
' peds. While the toggle is held or latched, it opens the visor through binocularsV1 or
' binocularsV2, depending on playerSuitData.version; otherwise it runs a one-time close sequence
' that restores the player and the camera. binocularsV1 draws a layered overlay, a pitch ladder,
' and range and coordinate readouts, and it tags a living ped after half a second of steady aim,
' adding it to taggedPeds with a blip; binocularsV2 draws a simpler overlay. bBinocularsClosed is
' the shared flag that makes the opening steps and the closing steps each run once per open or
' close. The rest holds helpers for per-weapon shoot modes, firing along the camera, blocking
' attack input, and a cooldown-gated tactical stun shot.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class CrysisNanosuit
    Inherits Script

#Region "Variables"
    ''' <summary>
    ''' Peds tagged in binocularsV1; binocularsTick draws a red marker on each one every frame and
    ''' drops any that no longer exists or has died.
    ''' </summary>
    Private taggedPeds As New List(Of Ped)
    ''' <summary>
    ''' Moment aimedPed became the current aim target; binocularsV1 compares it with Now for the 500
    ''' ms dwell.
    ''' </summary>
    Private timerAimedPed As DateTime
    Private aimedPed As Ped
    ''' <summary>
    ''' Starts true, so the first open after load runs the opening steps (sound and native call).
    ''' </summary>
    Private bBinocularsClosed As Boolean = True
    ''' <summary>
    ''' Opening progress from 0 to 1, reset on each V1 open; it scales the side bars and the
    ''' ladder's visible windows.
    ''' </summary>
    Private binocularsOpening As Double
    ''' <summary>
    ''' Keeps the visor open without holding the button. It is cleared by B on gamepad in
    ''' binocularsTick, by a fresh toggle press in binocularsV2, or by bHudHidden.
    ''' </summary>
    Private bBinocularsLatched As Boolean
    ''' <summary>
    ''' preloadTextures checks and clears it, so the preload draws happen on the first call after it
    ''' is set.
    ''' </summary>
    Private bPreloadTextures As Boolean
    ''' <summary>
    ''' Per-weapon shoot modes, filled on demand by getShootMode.
    ''' </summary>
    Private weaponShootModes As New List(Of CrysisNanosuit.TWeaponShootMode)
    Private bAttackHeld As Boolean
    ''' <summary>
    ''' Time of the last tactical shot. At its default DateTime value the difference to Now is far
    ''' above 10000 ms, so the first shot is allowed at once.
    ''' </summary>
    Private timerTacticalShot As DateTime
    ''' <summary>
    ''' Set true whenever a tactical shot fires.
    ''' </summary>
    Private bTacticalShotFired As Boolean
    ''' <summary>
    ''' Weapons whose normal attack is replaced by tacticalShot.
    ''' </summary>
    Private tacticalWeapons As New List(Of WeaponHash)
    ''' <summary>
    ''' While set, binocularsV2 draws nothing and releases the latch.
    ''' </summary>
    Private bHudHidden As Boolean
#End Region

    Private Sub binocularsTick()
        ' Walks backwards so RemoveAt(i) cannot shift entries that have not been visited yet.
        For i As Short = CShort(taggedPeds.Count - 1) To 0 Step -1
            ' Any failure while touching a ped, including the deliberate throw below, removes that
            ' entry in the Catch.
            Try
                If THelper.Exists(taggedPeds(i)) AndAlso taggedPeds(i).IsAlive Then
                    ' Peds in a vehicle stay tagged but get no marker this frame.
                    If Not THelper.Exists(taggedPeds(i).CurrentVehicle) Then
                        ' The lights are pushed 0.5 units toward the camera so they sit in front
                        ' of the ped. Three of them are stacked at -0.5, 0 and +0.5 vertically.
                        Dim toCamera As Vector3 = Vector3.Normalize(GameplayCamera.Position - taggedPeds(i).Position) * 0.5F
                        World.DrawLightWithRange(taggedPeds(i).Position + toCamera, Color.Red, 0.5F, 10.0F)
                        World.DrawLightWithRange(taggedPeds(i).Position + toCamera + Vector3.WorldUp * 0.5F, Color.Red, 0.5F, 10.0F)
                        World.DrawLightWithRange(taggedPeds(i).Position + toCamera + Vector3.WorldDown * 0.5F, Color.Red, 0.5F, 10.0F)
                        ' Red cone marker 1.1 units above the ped's position, the same offset
                        ' binocularsV1 uses for its white marker.
                        Dim indicatorPos As Vector3 = taggedPeds(i).Position + Vector3.WorldUp * 1.1F
                        Dim indicatorSize As Vector3 = New Vector3(0.25F, 0.25F, 0.25F)
                        THelper.drawTargetIndicatorV2(indicatorPos, indicatorSize, MarkerType.UpsideDownCone, 200, 0, 0, 150)
                    End If
                Else
                    ' Sends missing or dead peds into the Catch, so removal happens in one place.
                    Throw New Exception("tagged ped gone")
                End If
            Catch ex As Exception
                taggedPeds.RemoveAt(i)
            End Try
        Next

        ' The visor stays open while the toggle button is held (only when usingGamepad is false) or while bBinocularsLatched
        ' keeps it latched. Anything else runs the close branch.
        If playerSuit IsNot Nothing AndAlso Not THelper.Exists(Game.Player.Character.CurrentVehicle) AndAlso Game.Player.Character.IsAlive AndAlso ((Not usingGamepad AndAlso THelper.isButtonPressed(THelper.controls.INPUT_REPLAY_STARTPOINT)) OrElse bBinocularsLatched) Then
            ' Only version 1 gets the full V1 overlay; any other version value uses V2.
            If playerSuitData.version = 1 Then
                binocularsV1()
            Else
                binocularsV2()
            End If
            ' On gamepad the hold path is ignored, so the visor can only be open through the
            ' latch; a cancel hint and the light-melee button are offered to release it.
            If bBinocularsLatched AndAlso usingGamepad Then
                THelper.drawTextWithRect("B: Cancel ", 0.95, 0.95, 0.8, 0)
                If THelper.isButtonJustPressed(THelper.controls.INPUT_MELEE_ATTACK_LIGHT, False) Then bBinocularsLatched = False
            End If
        Else
            ' bBinocularsClosed is true while the visor is closed. The close steps run once per close, and binocularsV1 and
            ' binocularsV2 clear bBinocularsClosed again when the visor opens.
            If Not bBinocularsClosed Then
                ' Set first, so the rest of this block runs only once until the visor reopens.
                bBinocularsClosed = True
                If playerSuitData.version = 1 Then
                    THelper.play3DSound(soundsPath & "binocular_deselect.wav", GameplayCamera.Position, False, 0.5, 150, False)
                Else
                    THelper.play3DSound(soundsPath & "v2BinOff.wav", GameplayCamera.Position, False, 0.5, 150, False)
                End If
                ' Passes the same effect name that binocularsV1 and binocularsV2 pass to a
                ' different native when the visor opens.
                [Function].Call(CType(472459433978216675UL, Hash), "DeathFailNeutralIn")
                ' Undoes the hiding that binocularsV1 applies on every open frame.
                Game.Player.Character.IsVisible = True
                Game.Player.Character.ResetAlpha()
                ' Heading is reset only on foot, but pitch is restored from
                ' VAR_enterNanoPose_CamPitch either way.
                If Not THelper.Exists(Game.Player.Character.CurrentVehicle) Then GameplayCamera.RelativeHeading = 0
                GameplayCamera.RelativePitch = CSng(VAR_enterNanoPose_CamPitch)
                ' Rendering is switched back to the gameplay camera before VAR_enterNanoPose_GameplayCam is destroyed.
                If VAR_enterNanoPose_GameplayCam IsNot Nothing Then
                    World.RenderingCamera = Nothing
                    VAR_enterNanoPose_GameplayCam.Destroy()
                    VAR_enterNanoPose_GameplayCam = Nothing
                End If
            End If
        End If
    End Sub

    Private Sub binocularsV1()
        Dim shade As Short
        Dim hudColor As Color
        Dim distance As Double
        Dim aimPoint As Vector3
        Dim layer As Short
        Dim latitude, longitude, pitchOffset As Double
        Dim hit As RaycastResult
        Dim latText, lonText As String
        Dim barY, angleOffset As Double
        Dim alreadyTagged As Boolean
        Dim taggedBlip As Blip
        Dim noOffset As Vector2

        ' First frame after a close: the opening restarts from zero, the select sound plays, and a
        ' native is called with the effect name, 1000 and True.
        If bBinocularsClosed Then
            bBinocularsClosed = False
            binocularsOpening = 0
            [Function].Call(CType(2451857716230485796UL, Hash), "DeathFailNeutralIn", 1000, True)
            THelper.play3DSound(soundsPath & "binocular_select.wav", GameplayCamera.Position, False, 0.5, 150, False)
        End If
        ' binocularsOpening is the opening amount. It rises by 0.05 per call, so the overlay is fully open after
        ' 20 frames, and it is clamped at 1.
        If binocularsOpening < 1 Then
            binocularsOpening += 0.05
            If binocularsOpening > 1 Then binocularsOpening = 1
        End If
        updateBinoculars()

        ' shade darkens each RGB channel by 80, so 232,255,231 becomes 152,175,151. Later layers
        ' raise the alpha from 120 to 150 and then use the undarkened colour at 200.
        shade = -80
        hudColor = Color.FromArgb(120, 232 + shade, 255 + shade, 231 + shade)
        THelper.drawTextureAux(soundsPath & "HUD\bin_bg.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
        THelper.drawTextureAux(soundsPath & "HUD\bin_crosshair.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
        THelper.drawTextureAux(soundsPath & "HUD\bin_topTrans.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
        ' Side bars grow from the screen centre. With binocularsOpening = 0.5 they start at y = 0.25 and are 0.5
        ' high.
        THelper.drawTextureAux(soundsPath & "HUD\bin_sideBars.png", New Vector2(0, CSng(0.5 - 0.5 * binocularsOpening)), New Vector2(1, CSng(1 * binocularsOpening)), 0, hudColor, 100, 0, 0, 1, noOffset)
        hudColor = Color.FromArgb(150, 232 + shade, 255 + shade, 231 + shade)
        THelper.drawTextureAux(soundsPath & "HUD\bin_top.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
        hudColor = Color.FromArgb(200, 232, 255, 231)
        ' The texture name is built from VAR_enterNanoPose_GameplayCam_Mode, so 2 loads
        ' "bin_zoom02x.png". Only single-digit values fit the "0" prefix.
        THelper.drawTextureAux(soundsPath & "HUD\bin_zoom0" & CStr(CInt(VAR_enterNanoPose_GameplayCam_Mode)) & "x.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
        THelper.drawTextureAux(soundsPath & "HUD\bin_VIS.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
        THelper.drawTextureAux(soundsPath & "HUD\bin_zoomAndMode.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)

        angleOffset = 0
        layer = 0
        ' The ladder uses alpha 215 and keeps the undarkened RGB set just above.
        hudColor = Color.FromArgb(215, hudColor.R, hudColor.G, hudColor.B)
        ' Pitch ladder with a bar every 2 degrees. With VAR_enterNanoPose_CamPitch = 0 the 0 bar
        ' sits at y = 0.481 and the 10 bar at 0.481 + 0.0244 - 0.1 = 0.4055. Bars are drawn only
        ' inside 0.5 ± 0.22*binocularsOpening, so they appear as the visor opens.
        For barAngle As Double = -270 To 270 Step 2
            pitchOffset = (VAR_enterNanoPose_CamPitch * 0.5 - barAngle) * 0.01
            angleOffset = barAngle / 90 * 0.22
            barY = 0.481 + angleOffset + pitchOffset
            If barY > 0.5 - 0.22 * binocularsOpening AndAlso barY < 0.5 + 0.22 * binocularsOpening Then
                ' Each bar is drawn twice, at x = 0.309 and x = 0.688. layer counts up from 0, so
                ' every drawn bar gets the next layer index.
                THelper.drawTextureAux(soundsPath & "HUD\bar.png", New Vector2(0.309F, CSng(barY)), New Vector2(0.006F, 0.0027F), 0, hudColor, 100, layer, 0, 1, noOffset)
                layer += 1S
                THelper.drawTextureAux(soundsPath & "HUD\bar.png", New Vector2(0.688F, CSng(barY)), New Vector2(0.006F, 0.0027F), 0, hudColor, 100, layer, 0, 1, noOffset)
                layer += 1S
            End If
        Next

        ' Labels every 10 degrees use a 45-degree scale and a narrower window (±0.2*binocularsOpening) than the
        ' bars.
        For labelAngle As Double = -270 To 270 Step 10
            ' Labels use labelAngle/45, twice the bars' scale. With pitch 0, label 10 sits at
            ' 0.481 + 0.0489 - 0.1 = 0.4299, inside the 0.3 to 0.7 window once fully open.
            pitchOffset = (VAR_enterNanoPose_CamPitch * 0.5 - labelAngle) * 0.01
            angleOffset = labelAngle / 45 * 0.22
            barY = 0.481 + angleOffset + pitchOffset
            If barY > 0.5 - 0.2 * binocularsOpening AndAlso barY < 0.5 + 0.2 * binocularsOpening Then
                ' Negative angles get a leading minus in each column; the number itself is always
                ' drawn as its absolute value.
                If labelAngle < 0 Then
                    TMenu.drawText("-", 0.3155, barY, hudColor, False, False, 0.3, 0)
                    TMenu.drawText("-", 0.6705, barY, hudColor, False, False, 0.3, 0)
                End If
                TMenu.drawText(CStr(System.Math.Abs(labelAngle)), 0.3185, barY, hudColor, False, True, 0.3, 0)
                TMenu.drawText(CStr(System.Math.Abs(labelAngle)), 0.6735, barY, hudColor, False, True, 0.3, 0)
                ' Two dashes per side, 0.0025 apart, are drawn next to each label.
                TMenu.drawText("-", 0.333, barY, hudColor, False, False, 0.3, 0)
                TMenu.drawText("-", 0.3355, barY, hudColor, False, False, 0.3, 0)
                TMenu.drawText("-", 0.663, barY, hudColor, False, False, 0.3, 0)
                TMenu.drawText("-", 0.6655, barY, hudColor, False, False, 0.3, 0)
            End If
        Next

        ' VAR_enterNanoPose_GameplayCam must already exist here. The default aim point lies 250 units out, but the ray only
        ' reaches 210. A miss therefore always gives a range above 200, and the backdrop replaces
        ' the number.
        aimPoint = VAR_enterNanoPose_GameplayCam.Position + VAR_enterNanoPose_GameplayCam.Direction * 250.0F
        ' The ray starts at the visor camera and skips the player character.
        hit = World.Raycast(VAR_enterNanoPose_GameplayCam.Position, VAR_enterNanoPose_GameplayCam.Position + VAR_enterNanoPose_GameplayCam.Direction * 210.0F, IntersectOptions.Everything, Game.Player.Character)
        ' On a hit the aim point moves to the hit coordinates, so the range below measures to what
        ' was hit.
        If hit.DitHitAnything Then
            aimPoint = hit.HitCoords
            If hit.DitHitEntity Then
                ' A hit on something other than a living ped goes to the Else branch and resets
                ' aimedPed.
                If THelper.isPed(hit.HitEntity) AndAlso hit.HitEntity.IsAlive Then
                    ' Already-tagged peds get no white marker and leave aimedPed unchanged while
                    ' they are under the crosshair.
                    alreadyTagged = THelper.pedListContains(taggedPeds, hit.HitEntity.Handle)
                    If Not alreadyTagged Then
                        Dim targetPed As Ped = CType(hit.HitEntity, Ped)
                        ' Untagged peds under aim get white lights and a white marker, while
                        ' tagged ones are drawn red in binocularsTick.
                        World.DrawLightWithRange(hit.HitCoords + Vector3.Normalize(VAR_enterNanoPose_GameplayCam.Position - targetPed.Position) * 0.5F, Color.White, 0.5F, 10.0F)
                        World.DrawLightWithRange(hit.HitCoords + Vector3.Normalize(VAR_enterNanoPose_GameplayCam.Position - targetPed.Position) * 0.5F + Vector3.WorldUp * 0.5F, Color.White, 0.5F, 10.0F)
                        World.DrawLightWithRange(hit.HitCoords + Vector3.Normalize(VAR_enterNanoPose_GameplayCam.Position - targetPed.Position) * 0.5F + Vector3.WorldDown * 0.5F, Color.White, 0.5F, 10.0F)
                        THelper.drawTargetIndicatorV2(hit.HitEntity.Position + Vector3.WorldUp * 1.1F, New Vector3(0.25F, 0.25F, 0.25F), MarkerType.UpsideDownCone, 255, 255, 255, 150)
                        ' aimedPed and timerAimedPed track how long the same living ped has stayed under the
                        ' crosshair. The timer restarts whenever the target changes.
                        If Not (THelper.Exists(aimedPed) AndAlso aimedPed.Handle = hit.HitEntity.Handle) Then
                            aimedPed = CType(hit.HitEntity, Ped)
                            timerAimedPed = Now
                        End If
                        ' A ped is tagged after 500 ms of steady aim. It is in taggedPeds from then on, so
                        ' alreadyTagged blocks a second add and a second blip.
                        If Now.Subtract(timerAimedPed).TotalMilliseconds > 500 Then
                            THelper.play3DSound(soundsPath & "binocular_tagged.wav", GameplayCamera.Position, False, 0.5, 150, False)
                            taggedPeds.Add(CType(hit.HitEntity, Ped))
                            taggedBlip = hit.HitEntity.AddBlip()
                            ' Sprite, scale, colour and name are applied only when the blip
                            ' exists; the ped is added to taggedPeds regardless.
                            If THelper.blipExists(taggedBlip) Then
                                taggedBlip.Sprite = CType(84, BlipSprite)
                                taggedBlip.Scale = 0.65F
                                taggedBlip.Color = CType(66, BlipColor)
                                taggedBlip.Name = "Tagged ped"
                            End If
                        End If
                    End If
                Else
                    ' Looking away from a living ped clears aimedPed, so the dwell time has to start
                    ' over.
                    aimedPed = Nothing
                End If
            Else
                ' A hit on a non-entity, or a miss, also clears aimedPed.
                aimedPed = Nothing
            End If
        Else
            aimedPed = Nothing
        End If

        ' Range is measured from the player, not from VAR_enterNanoPose_GameplayCam.
        distance = Game.Player.Character.Position.DistanceTo(aimPoint)
        If distance <= 200 Then
            ' Range is shown rounded to 2 decimals with " M"; for example, 57.456 shows as "57.46
            ' M".
            TMenu.drawText(CStr(System.Math.Round(distance, 2)) & " M", 0.5, 0.7225, Color.FromArgb(215, 232, 255, 231), True, True, 0.45, 4)
        Else
            ' Above 200 the number is replaced by a texture drawn at offset (-0.449, -0.105) on
            ' layer 2.
            THelper.drawTextureAux(soundsPath & "HUD\hud_backg_melee.png", New Vector2(-0.449F, -0.105F), New Vector2(1, 1), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
        End If

        ' Position maps linearly to the readout: X is scaled by 0.000011 and Y by 0.000009 onto
        ' fixed bases. For example, Y = 1000 gives 34.0522 + 0.009 = 34.0612.
        longitude = Game.Player.Character.Position.X * 0.000011 + 118.2437
        latitude = Game.Player.Character.Position.Y * 0.000009 + 34.0522
        latText = formatDegrees(latitude) & "N"
        lonText = formatDegrees(longitude) & "W"
        TMenu.drawText(latText & "      " & lonText, 0.5, 0.2475, Color.FromArgb(215, 232, 255, 231), True, True, 0.45, 4)

        ' The gameplay camera is pinned, the player is turned toward VAR_enterNanoPose_GameplayCam's direction and the player
        ' is hidden every frame while the visor is open.
        GameplayCamera.RelativeHeading = 0
        GameplayCamera.RelativePitch = CSng(VAR_enterNanoPose_CamPitch)
        ' Heading is set only when the visor camera exists, but the pitch pin and hiding run
        ' regardless.
        If VAR_enterNanoPose_GameplayCam IsNot Nothing Then Game.Player.Character.Heading = CSng(THelper.directionToHeading(VAR_enterNanoPose_GameplayCam.Direction))
        Game.Player.Character.IsVisible = False
        Game.Player.Character.Alpha = 0
    End Sub

    Private Sub binocularsV2()
        Dim shade As Short
        Dim hudColor As Color
        Dim noOffset As Vector2

        ' While bHudHidden is set, the latched mode is released and nothing is drawn.
        If bHudHidden Then
            ' The opening step is skipped too, so bBinocularsClosed keeps its current value.
            bBinocularsLatched = False
        Else
            ' Opening step for V2: the on sound plays and the same native is called as in V1, with
            ' no binocularsOpening reset.
            If bBinocularsClosed Then
                bBinocularsClosed = False
                THelper.play3DSound(soundsPath & "v2BinOn.wav", GameplayCamera.Position, False, 0.5, 150, False)
                [Function].Call(CType(2451857716230485796UL, Hash), "DeathFailNeutralIn", 1000, True)
            End If
            ' In latched mode a fresh toggle press releases the latch and skips drawing this
            ' frame. binocularsTick's close branch runs on a later frame once neither hold nor
            ' latch keeps the visor open.
            If bBinocularsLatched AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_REPLAY_STARTPOINT, True) Then
                bBinocularsLatched = False
            Else
                ' shade -40 gives RGB 192,215,191 at alpha 245.
                shade = -40
                hudColor = Color.FromArgb(245, 232 + shade, 255 + shade, 231 + shade)
                THelper.drawTextureAux(soundsPath & "HUD\v2\bin_bg.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
                ' Only VAR_enterNanoPose_GameplayCam_Mode values 2 and 4 have a label and an arrow
                ' position. Any other value draws neither.
                If VAR_enterNanoPose_GameplayCam_Mode = 2 Then
                    TMenu.drawText("1x", 0.33, 0.553, hudColor, False, True, 0.3, 0)
                    THelper.drawTextureAux(soundsPath & "HUD\v2\bin_arrow.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
                ElseIf VAR_enterNanoPose_GameplayCam_Mode = 4 Then
                    TMenu.drawText("3x", 0.33, 0.48, hudColor, False, True, 0.3, 0)
                    ' The 3x arrow is the same texture shifted up by 0.073.
                    THelper.drawTextureAux(soundsPath & "HUD\v2\bin_arrow.png", New Vector2(0, -0.073F), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
                End If
                ' The sides texture uses alpha 180 with the same darkened RGB.
                hudColor = Color.FromArgb(180, hudColor.R, hudColor.G, hudColor.B)
                THelper.drawTextureAux(soundsPath & "HUD\v2\bin_sides.png", New Vector2(0, 0), New Vector2(1, 1), 0, hudColor, 100, 0, 0, 1, noOffset)
                ' Unlike binocularsV1, updateBinoculars runs after the overlay is drawn, and it is
                ' skipped on the frame the latch is released.
                updateBinoculars()
            End If
        End If
    End Sub

    Private Function formatDegrees(ByVal value As Double) As String
        ' Floor also applies to negatives: -1.5 gives degrees -2 and a remainder of 0.5, so 30
        ' minutes. Values outside the Short range make CShort throw an OverflowException.
        Dim degrees As Short = CShort(System.Math.Floor(value))
        Dim minutes As Double
        Dim remainder As Double = (value - degrees) * 60
        ' Worked case: 34.0612 gives degrees 34, then 0.0612*60 = 3.672, so 3 minutes, then
        ' 0.672*60 = 40.32 seconds.
        minutes = System.Math.Floor(remainder)
        remainder -= minutes
        Dim wholeSeconds As Short
        Dim seconds As Double = remainder * 60
        wholeSeconds = CShort(System.Math.Floor(seconds))
        ' The result is the degrees followed by a double-quote character, the minutes followed by
        ' an apostrophe, and the seconds with up to 2 decimals, for example 34"3'40.32.
        Return CStr(CInt(degrees)) & """" & CStr(System.Math.Round(minutes, 0)) & "'" & CStr(System.Math.Round(seconds, 2))
    End Function

    ''' <summary>
    ''' Draws each overlay texture once at tiny size and low alpha so it is already loaded before
    ''' the first real frame. Clearing bPreloadTextures makes this a one-time pass.
    ''' </summary>
    Private Sub preloadTextures()
        Dim shade As Short
        Dim hudColor As Color
        Dim noOffset As Vector2

        If bPreloadTextures Then
            bPreloadTextures = False
            shade = -80
            hudColor = Color.FromArgb(10, 255, 255, 255)
            ' Each texture is drawn at 0.001 by 0.001 with alpha 10.
            THelper.drawTextureAux(soundsPath & "HUD\bin_bg.png", New Vector2(0, 0), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\bin_crosshair.png", New Vector2(0, 0), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\bin_topTrans.png", New Vector2(0, 0), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\bin_sideBars.png", New Vector2(0, CSng(0.5 - 0.5 * binocularsOpening)), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\bin_top.png", New Vector2(0, 0), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            ' The zoom texture name comes from the current mode, so only that mode's zoom image is
            ' preloaded.
            THelper.drawTextureAux(soundsPath & "HUD\bin_zoom0" & CStr(CInt(VAR_enterNanoPose_GameplayCam_Mode)) & "x.png", New Vector2(0, 0), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\bin_VIS.png", New Vector2(0, 0), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\bin_zoomAndMode.png", New Vector2(0, 0), New Vector2(0.001F, 0.001F), 0, hudColor, 100, 0, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\hud_backg_melee.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\ammoPicked.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\block_symbol.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\crouchedIcon.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\damageIndicator.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\healthCritical.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\lowEnergy.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\standingIcon.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\textSides.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
            THelper.drawTextureAux(soundsPath & "HUD\v2\weapon_details.png", New Vector2(-0.449F, -0.105F), New Vector2(0.001F, 0.001F), 0, Color.FromArgb(215, 232, 255, 231), 100, 2, 0, 1, noOffset)
        End If
    End Sub

    Private Function findShootMode(ByVal weapon As WeaponHash) As CrysisNanosuit.TWeaponShootMode
        ' Linear search where the first match wins; it returns Nothing when the weapon has no
        ' entry.
        For Each entry As CrysisNanosuit.TWeaponShootMode In weaponShootModes
            If entry.weaponHash = weapon Then Return entry
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Get-or-create. When entries are added only here, weaponShootModes holds at most one entry per weapon.
    ''' </summary>
    Private Function getShootMode(ByVal weapon As WeaponHash) As CrysisNanosuit.TWeaponShootMode
        Dim entry As CrysisNanosuit.TWeaponShootMode = findShootMode(weapon)
        If entry Is Nothing Then
            ' The Is Nothing test means the type is a reference type, so callers receive the
            ' stored instance and changes to it persist in weaponShootModes.
            entry = New CrysisNanosuit.TWeaponShootMode(weapon)
            weaponShootModes.Add(entry)
        End If
        Return entry
    End Function

    Private Sub shootAlongCamera()
        ' Runs first, so the attack inputs are disabled whenever bAttackHeld is set and firing is
        ' left to the native call below.
        blockAttackWhileShooting()
        If THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK, False) Then
            ' The aim point is 100 units along the camera direction; its coordinates and 0 are
            ' passed with the player character to a native.
            Dim target As Vector3 = GameplayCamera.Position + GameplayCamera.Direction * 100.0F
            [Function].Call(CType(10853778798363652538UL, Hash), Game.Player.Character, target.X, target.Y, target.Z, 0)
        End If
    End Sub

    ''' <summary>
    ''' After this runs, bAttackHeld is true exactly while the player is shooting or holding attack, and the
    ''' attack inputs stay disabled for that time.
    ''' </summary>
    Private Sub blockAttackWhileShooting()
        If Game.Player.Character.IsShooting OrElse THelper.isButtonPressed(THelper.controls.INPUT_ATTACK) Then
            bAttackHeld = True
        ElseIf bAttackHeld AndAlso Not THelper.isButtonPressed(THelper.controls.INPUT_ATTACK) Then
            bAttackHeld = False
        End If
        If bAttackHeld Then
            THelper.toggleControl(THelper.controls.INPUT_ATTACK, False)
            THelper.toggleControl(THelper.controls.INPUT_ATTACK2, False)
        End If
    End Sub

    Private Sub tacticalShot()
        Dim target As Vector3
        Dim hit As RaycastResult

        ' Acts only when the suit is neither grabbing nor throwing, that is, when both step
        ' counters are at or below zero.
        If playerSuit.grabPedStep <= 0 AndAlso playerSuit.throwEntStep <= 0 Then
            ' For weapons in tacticalWeapons the normal attack is always disabled, even during the cooldown.
            If tacticalWeapons.Contains(curWeapon.Hash) Then
                THelper.toggleControl(THelper.controls.INPUT_ATTACK, False)
                THelper.toggleControl(THelper.controls.INPUT_ATTACK2, False)
                If THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK, False) Then
                    ' Cooldown of 10 seconds between tactical shots, measured from timerTacticalShot.
                    If Now.Subtract(timerTacticalShot).TotalMilliseconds > 10000 Then
                        timerTacticalShot = Now
                        bTacticalShotFired = True
                        ' When the first native returns False for stunGunHash, a second native is
                        ' called twice for it, with 31 and 0, then with 31 and 1.
                        If Not [Function].Call(Of Boolean)(CType(3955096325251305710UL, Hash), stunGunHash) Then
                            [Function].Call(CType(6071771004139350467UL, Hash), stunGunHash, 31, 0)
                            [Function].Call(CType(6071771004139350467UL, Hash), stunGunHash, 31, 1)
                        End If
                        target = GameplayCamera.Position + GameplayCamera.Direction * 100.0F
                        ' The capsule has radius 0.25 and starts 1 unit in front of the camera; on
                        ' a miss the target stays 100 units out.
                        hit = World.RaycastCapsule(GameplayCamera.Position + GameplayCamera.Direction, GameplayCamera.Position + GameplayCamera.Direction * 100.0F, 0.25F, IntersectOptions.Everything, Game.Player.Character)
                        If hit.DitHitAnything Then target = hit.HitCoords
                        ' The bullet runs from 1 unit before the target to 2 units past it, along
                        ' the view direction, using stunGunHash and the arguments 100 and 100.
                        THelper.fireSingleBullet(target - GameplayCamera.Direction, target + GameplayCamera.Direction * 2.0F, Nothing, 100, 100, stunGunHash, True, True, True, True)
                        THelper.playWaveFile(soundsPath & "tacticalShoot.wav", False)
                    End If
                End If
            End If
        End If
    End Sub

End Class
