Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Version 2 suits: the armor and cloak toggles, their HUD, damage markers and the ammo notice.</summary>
Public Class V2Tests
    ''' <summary>
    ''' Counts regex matches rather than literal text, so callers must escape dots and parentheses
    ''' themselves, as the eb1\.png patterns do.
    ''' </summary>
    Private Shared Function Count(hud As String, pattern As String) As Integer
        Return Regex.Matches(hud, pattern).Count
    End Function

    ''' <summary>The HUD's digits of one size drawn in full (leading zeros are dimmed).</summary>
    Private Shared Function Digits(hud As String, scale As String) As String
        ' Joins the captured digit of each single-digit text drawn at the given scale with alpha
        ' 255, in HUD order. So a dump drawing "0" dimmed, then "4" and "7" at full alpha, yields
        ' "47". The scale goes into the pattern unescaped, so its dot matches any character.
        Return String.Concat(Regex.Matches(hud, "text ""(\d)"" at \([^)]*\) scale " & scale & " alpha 255 ").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    <Fact>
    Public Sub ArmorToggleNeedsEnergyAbsorbsHitsDrainsAndGoesOffAtZero()
        ' Energy 9 is refused and 100 is accepted, which brackets the switch-on threshold without
        ' pinning it down. Setting the recovery timer to now keeps energy from coming back during
        ' the short waits, since the last block shows version 2 energy returns only 2 s after that
        ' time.
        Using g = Game.SuitedByHotkey(Game.V2Suit, "V2ArmorOn.wav", "V2ArmorOff.wav")
            g.Poke("playerSuit.energyAmount", 9)
            g.Poke("playerSuit.timerRecoverEnergy", Date.Now)
            g.Run("tap 186", "wait 30")
            Assert.False(CBool(g.Peek("playerSuit.v2ArmorEnabled")))
            ' The empty sound list shows that a refused toggle plays nothing.
            Assert.Equal("", g.Sounds())
            g.Poke("playerSuit.energyAmount", 100)
            Dim out = g.Run("tap 186", "wait 30", "hud")
            Assert.True(CBool(g.Peek("playerSuit.v2ArmorEnabled")))
            Assert.Equal("V2ArmorOn.wav", g.Sounds())
            Assert.Contains("armor.png at (0, 0) size (1280, 720) rotation 0 alpha 255", out)
            Assert.Contains("light at", out)
            ' a hit costs 3 energy and no armor; the armor drains 2 a time and energy does not come back
            Dim e = g.Num("playerSuit.energyAmount")
            out = g.Run("hit SKEL_Head", "wait 20", "hud")
            ' The window from e-5.1 to e-3 allows the 3 for the hit plus at most one armor drain
            ' of 2 during the 20 ms wait, with 0.1 to spare.
            Assert.InRange(g.Num("playerSuit.energyAmount"), e - 5.1, e - 3)
            Assert.Equal(100, g.Num("playerSuit.armorAmount"), 0)
            Assert.Contains("armorFX_dam", out)
            e = g.Num("playerSuit.energyAmount")
            g.Run("wait 2500")
            ' Losing 4 to 20 energy over 2.5 s means between two and ten drains of 2.
            Assert.InRange(g.Num("playerSuit.energyAmount"), e - 20, e - 4)
            ' it goes off on the drain that brings energy to zero (the next one is at tick count 500)
            g.Poke("auxTimePassed", 5)
            ' With 2 left, the next drain lands exactly on zero. The loop polls in 20 ms steps and
            ' stops after 101 polls, so a drain that never comes ends in failed asserts rather
            ' than a hang.
            g.Poke("playerSuit.energyAmount", 2)
            Dim polls = 0
            Do
                g.Run("wait 20")
                polls += 1
            Loop Until g.Num("playerSuit.energyAmount") = 0 OrElse polls > 100
            Assert.False(CBool(g.Peek("playerSuit.v2ArmorEnabled")))
            Assert.Contains("V2ArmorOff.wav", g.Sounds())
            ' version 2 energy comes back after 2 s
            g.Poke("playerSuit.energyAmount", 50)
            ' Resetting the recovery timer starts the 2 s delay: at 1.5 s energy must still be
            ' exactly 50, and by 2.5 s it must have reached at least 51.
            g.Poke("playerSuit.timerRecoverEnergy", Date.Now)
            g.Run("wait 1500")
            Assert.Equal(50, g.Num("playerSuit.energyAmount"), 0)
            g.Run("wait 1000")
            Assert.InRange(g.Num("playerSuit.energyAmount"), 51, 100)
        End Using
    End Sub

    <Fact>
    Public Sub CloakToggleNeedsEnergyHidesDrainsAndLeavesOnAttackOrAtZero()
        Using g = Game.SuitedByHotkey(Game.V2Suit)
            ' Energy 15 is refused and 100 accepted. The state dump shows the player's alpha (255
            ' visible, 75 cloaked) and sight and hearing, which drop to 0 while cloaked.
            g.Poke("playerSuit.energyAmount", 15)
            g.Poke("playerSuit.timerRecoverEnergy", Date.Now)
            Dim out = g.Run("tap CONTEXT", "wait 30", "state")
            Assert.Contains("alpha=255 ", out)
            g.Poke("playerSuit.energyAmount", 100)
            out = g.Run("tap CONTEXT", "wait 150", "state", "hud")
            Assert.Contains("alpha=75 ", out)
            Assert.Contains("sight=0 hearing=0", out)
            Assert.Contains("stealth.png at (0, 0) size (1280, 720) rotation 0 alpha 225", out)
            Dim e = g.Num("playerSuit.energyAmount")
            g.Run("wait 2100")
            ' Over 2.1 s the cloak costs only 0.5 to 2 energy, well below the armor's drain.
            Assert.InRange(g.Num("playerSuit.energyAmount"), e - 2, e - 0.5)
            ' attacking leaves cloak, which comes back a second later
            out = g.Run("tap ATTACK", "wait 30", "state")
            Assert.Contains("alpha=255 ", out)
            Assert.Contains("sight=100 hearing=100", out)
            ' Alpha is back at 75 within 1.1 s of the attack, so the cloak returned without
            ' another tap.
            Assert.Contains("alpha=75 ", g.Run("wait 1100", "state"))
            ' Zero energy must drop the cloak within 30 ms and clear bStealthMode.
            g.Poke("playerSuit.energyAmount", 0)
            out = g.Run("wait 30", "state")
            Assert.False(CBool(g.Peek("playerSuit.bStealthMode")))
            Assert.Contains("alpha=255 ", out)
        End Using
    End Sub

    <Fact>
    Public Sub HudShowsEnergySegmentsIconsAmmoWarningsAndCrosshair()
        Using g = Game.SuitedByHotkey(Game.V2Suit)
            g.Poke("playerSuit.energyAmount", 47)
            g.Poke("playerSuit.timerRecoverEnergy", Date.Now)
            Dim out = g.Run("weapon WEAPON_PISTOL 57", "wait 30", "hud")
            ' Both energy readings fit one lit segment per 5 energy out of 20. At 47, 9.4 rounds
            ' down to 9 lit and 11 dim; at 20 below, 4 segments are drawn at alpha 100 and 16 dim.
            Assert.Equal(9, Count(out, "eb1\.png .* alpha 255"))
            Assert.Equal(11, Count(out, "eb1\.png .* alpha 50"))
            ' Energy digits are drawn at scale 0.4 and ammo digits at 0.6.
            Assert.Equal("47", Digits(out, "0.4"))
            Assert.Equal("57", Digits(out, "0.6"))
            Assert.Contains("power.png at (0, 0) size (1280, 720) rotation 0 alpha 75", out)
            Assert.DoesNotContain("healthCritical.png", out)
            Assert.DoesNotContain("lowEnergy.png", out)
            Assert.DoesNotContain("crosshair.png", out)
            ' low energy and low health warnings
            g.Run("hit SKEL_Head 160", "wait 20")
            g.Poke("playerSuit.energyAmount", 20)
            g.Poke("playerSuit.armorAmount", 0)
            g.Poke("playerSuit.timerLastDamage", Date.Now)
            out = g.Run("wait 200", "hud")
            ' The pattern "alpha [1-9]" needs a nonzero first digit, so the warnings must actually
            ' be visible.
            Assert.Matches("lowEnergy\.png .* alpha [1-9]", out)
            Assert.Matches("healthCritical\.png .* alpha [1-9]", out)
            Assert.Equal(4, Count(out, "eb1\.png .* alpha 100"))
            Assert.Equal(16, Count(out, "eb1\.png .* alpha 50"))
            ' first person: the crosshair, spreading while walking
            out = g.Run("view 4", "wait 30", "hud")
            ' The crosshair is made of three draws. Walking for 300 ms must move the first one
            ' away from its resting position.
            Dim still = Regex.Matches(out, "crosshair\.png at \(([^)]*)\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
            Assert.Equal(3, still.Length)
            out = g.Run("hold MOVE_UP_ONLY", "wait 300", "hud")
            Dim moving = Regex.Matches(out, "crosshair\.png at \(([^)]*)\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
            Assert.Equal(3, moving.Length)
            Assert.NotEqual(still(0), moving(0))
            ' unarmed: placeholder zeros instead of the ammo
            out = g.Run("weapon WEAPON_UNARMED 0", "wait 30", "hud")
            Assert.DoesNotContain("bullet.png", out)
            ' With no weapon the bullet icon goes, and six scale-0.6 draws remain as placeholders.
            Assert.Equal(6, Count(out, "scale 0\.6 "))
        End Using
    End Sub

    <Fact>
    Public Sub DamageMarkerPointsToTheAttackerAndFades()
        Using g = Game.SuitedByHotkey(Game.V2Suit)
            ' The rotation comes from the marker drawn at alpha 225. If no marker is drawn, the
            ' group is empty and the equality fails.
            Dim rot = Regex.Match(g.Run("hit SKEL_Head", "wait 30", "hud"), "damageIndicator\.png .* rotation (\S+) alpha 225").Groups(1).Value
            ' the ped ahead on the right (heading 315 from the camera, which faces 0) is 45 degrees off
            Assert.Equal("15", rot)
            ' After 600 ms the marker has faded out completely.
            Assert.DoesNotContain("damageIndicator", g.Run("wait 600", "hud"))
        End Using
    End Sub

    <Fact>
    Public Sub AmmoNoticeForNewWeaponAndAmmoRiseSlidesBlinksAndFades()
        Using g = Game.SuitedByHotkey(Game.V2Suit)
            g.Run("weapon WEAPON_PISTOL 10", "wait 250")
            Dim shown = 0, hidden = 0
            ' Twelve 80 ms samples cover about a second. A sample counts as shown only at (0,
            ' 23.4), so frames where the notice is elsewhere mid-slide or blinked off count as
            ' hidden.
            For k = 1 To 12
                If g.Run("wait 80", "hud").Contains("ammoPicked.png at (0, 23.4)") Then shown += 1 Else hidden += 1
            Next
            Assert.True(shown > 3 AndAlso hidden > 1, shown & " shown, " & hidden & " hidden")
            ' then it fades out and goes
            Dim alphas As New List(Of String)
            Do
                ' Samples every 60 ms until no ammoPicked draw is found, when the capture is "",
                ' or 81 samples are taken. The notice must end hidden after passing through an
                ' alpha below 150.
                alphas.Add(Regex.Match(g.Run("wait 60", "hud"), "ammoPicked\.png .* alpha (\d+)").Groups(1).Value)
            Loop Until alphas.Last() = "" OrElse alphas.Count > 80
            Assert.Equal("", alphas.Last())
            Assert.Contains(alphas, Function(a) a <> "" AndAlso CInt(a) < 150)
            ' the same weapon with more ammo
            Assert.Contains("ammoPicked", g.Run("weapon WEAPON_PISTOL 10", "wait 300", "hud"))
        End Using
    End Sub
End Class
