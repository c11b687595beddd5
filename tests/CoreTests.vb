Imports Xunit

''' <summary>The suit core through a version 1 suit: energy and armor, hits, explosions, power
''' selection, the four modes, low energy and the HUD.</summary>
Public Class CoreTests
    <Fact>
    Public Sub HitCostsArmorAndEnergyByModeWithEffectsAndBothComeBack()
        Using g = Game.SuitedByHotkey(Game.V1Suit)
            ' hit defaults to 10 damage and names the nearest other ped as the attacker.
            Dim out = g.Run("hit SKEL_Head", "wait 30", "state", "hud")
            ' In armor mode the hit costs 2 armor and 10 energy, taking energy from 100 to 90.
            Assert.Equal(98, g.Num("playerSuit.armorAmount"), 0)
            Assert.InRange(g.Num("playerSuit.energyAmount"), 89.9, 90.1)
            Assert.Contains("armor=98 ", out)
            Assert.Contains("particles cs_trev1_lighter_sparks", out)
            Assert.Matches("particles ent_(dst|brk)_concrete", out)
            ' VB strings do not escape backslashes, so the regex gets \\ and matches one literal
            ' backslash, as in a path like hud\b2.png.
            Assert.Matches("hud\\b[123]\.png", out)
            Assert.Contains("text ""Energy 90""", out)
            Assert.Contains("text ""Armor 98""", out)
            Assert.Contains("text ""Armor"" at (0.9, 0.82)", out)
            ' energy waits 1 s, armor 2 s; the hit overlay fades within about 5 s
            g.Run("wait 700")
            Assert.InRange(g.Num("playerSuit.energyAmount"), 89.9, 90.1)
            g.Run("wait 1000")
            ' By 1.73 s energy is back to 100, but armor still waits out its 2 s.
            Assert.Equal(100, g.Num("playerSuit.energyAmount"), 0)
            Assert.Equal(98, g.Num("playerSuit.armorAmount"), 0)
            out = g.Run("wait 3800", "state", "hud")
            ' By about 5.5 s armor is full and the overlay is gone.
            Assert.Equal(100, g.Num("playerSuit.armorAmount"), 0)
            Assert.DoesNotMatch("hud\\b[123]\.png", out)

            ' outside armor mode a hit costs 10 armor and no energy, without sparks
            g.SelectMode("MOVE_RIGHT_ONLY")
            out = g.Run("hit SKEL_Head", "wait 30")
            Assert.Equal(90, g.Num("playerSuit.armorAmount"), 0)
            Assert.Equal(100, g.Num("playerSuit.energyAmount"), 0)
            Assert.DoesNotContain("particles", out)
        End Using
    End Sub

    <Fact>
    Public Sub ExplosionNearbyCostsArmorOutsideArmorModeThenHealth()
        Using g = Game.SuitedByHotkey(Game.V1Suit)
            ' An explosion 3 units away in armor mode costs no armor, because any loss would still
            ' show before armor's 2 s wait ends.
            g.Run("explode 3 0 0", "wait 1100")
            Assert.Equal(100, g.Num("playerSuit.armorAmount"), 0)
            g.SelectMode("MOVE_RIGHT_ONLY")
            ' Clearing the explosion timer lets the next explosion count.
            g.Poke("playerSuit.timerExplosion", Date.MinValue)
            ' An explosion 30 units away costs nothing.
            g.Run("explode 30 0 0", "wait 30")
            Assert.Equal(100, g.Num("playerSuit.armorAmount"), 0)
            g.Run("explode 3 0 0", "wait 20")
            ' At 3 units it costs about 8 to 10 armor outside armor mode.
            Assert.InRange(g.Num("playerSuit.armorAmount"), 90, 92)
            ' with armor gone (the player's Armor following) the player takes the damage
            g.Run("wait 1000")
            g.Poke("playerSuit.armorAmount", 0)
            ' Marking damage as just taken keeps armor from refilling before the state check.
            g.Poke("playerSuit.timerLastDamage", Date.Now)
            Assert.Contains("armor=0 ", g.Run("wait 20", "state"))
            g.Poke("playerSuit.timerExplosion", Date.MinValue)
            Dim out = g.Run("explode 3 0 0", "wait 20", "state")
            ' With no armor left, the explosion takes 20 of the player's 200 health.
            Assert.Contains("health=180/200", out)
        End Using
    End Sub

    <Fact>
    Public Sub PowerSelectorSwitchesModeShowsItPlaysItsSoundOnceAndLights()
        Using g = Game.SuitedByHotkey(Game.V1Suit, "maxiSpeed.wav", "cloakEngaged.wav")
            ' the armor sound of putting the suit on keeps others off for 2 s
            Dim out = g.Run("wait 2000", "hold CONTEXT", "wait 30", "hold MOVE_RIGHT_ONLY", "wait 30", "hud")
            Assert.Contains("text ""Speed"" at (0.6, 0.5) scale 0.6 alpha 255", out)
            Assert.Contains("text ""Cloak"" at (0.4, 0.5) scale 0.5 alpha 150", out)
            Assert.DoesNotContain("light at", out)
            out = g.Run("release MOVE_RIGHT_ONLY", "release CONTEXT", "wait 100", "hud")
            ' After release the highlighted Speed becomes mode 2, and its sound plays once.
            Assert.Equal(2, Convert.ToInt32(g.Peek("playerSuit.mode")))
            Assert.Contains("text ""Speed"" at (0.9, 0.82)", out)
            Assert.Contains("light at", out)
            Assert.Equal("maxiSpeed.wav", g.Sounds())
            ' with a gamepad the cover control selects
            g.Run("gamepad on", "wait 30")
            ' With the gamepad on, COVER is the selector control, and MOVE_LEFT_ONLY picks Cloak,
            ' mode 4.
            out = g.SelectMode("MOVE_LEFT_ONLY", "COVER")
            Assert.Equal(4, Convert.ToInt32(g.Peek("playerSuit.mode")))
            Assert.Contains("text ""Cloak"" at (0.9, 0.82)", out)
            ' within 2 s of the last mode sound no other plays
            Assert.DoesNotContain("cloakEngaged.wav", g.Sounds())
        End Using
    End Sub

    <Fact>
    Public Sub SpeedModeBoostsSprintDrainsEnergyAndStopsAt20()
        Using g = Game.SuitedByHotkey(Game.V1Suit)
            g.SelectMode("MOVE_RIGHT_ONLY")
            g.Run("hold MOVE_UP_ONLY", "wait 200")
            ' Walking in speed mode drains no energy; only sprinting does.
            Assert.Equal(100, g.Num("playerSuit.energyAmount"), 0)
            Dim out = g.Run("hold SPRINT", "wait 300", "state")
            ' A boosted sprint moves at 8.5; at 20 energy the boost ends and the speed falls to 7.
            Assert.Contains("vel=(0, 8.5,", out)
            Assert.InRange(g.Num("playerSuit.energyAmount"), 21, 99)
            g.Poke("playerSuit.energyAmount", 21)
            out = g.Run("wait 300", "state")
            Assert.Contains("vel=(0, 7, 0)", out)
            ' Starting from 21, energy stops near 20 rather than draining further.
            Assert.InRange(g.Num("playerSuit.energyAmount"), 19.5, 20.1)
        End Using
    End Sub

    <Fact>
    Public Sub CloakHidesThePlayerBlindsPedsDrainsAndBreaksAt10()
        Using g = Game.SuitedByHotkey(Game.V1Suit)
            Dim out = g.SelectMode("MOVE_LEFT_ONLY") & g.Run("hold MOVE_UP_ONLY", "wait 200", "state")
            Assert.Contains("alpha=75 ", out)
            Assert.Contains("sight=0 hearing=0", out)
            Dim e = g.Num("playerSuit.energyAmount")
            Assert.InRange(e, 50, 99)
            g.Run("release MOVE_UP_ONLY", "wait 1300")
            ' Standing still in cloak drains at most 1.1 energy over 1.3 s.
            Assert.InRange(g.Num("playerSuit.energyAmount"), e - 1.1, e)
            ' Moving from 11 energy drops below 10, which breaks the cloak back to armor mode
            ' (mode 1) at full alpha.
            g.Poke("playerSuit.energyAmount", 11)
            out = g.Run("hold MOVE_UP_ONLY", "wait 100", "state", "hud")
            Assert.Equal(1, Convert.ToInt32(g.Peek("playerSuit.mode")))
            Assert.Contains("alpha=255 ", out)
            Assert.Contains("sight=100 hearing=100", out)
            Assert.Contains("text ""Armor"" at (0.9, 0.82)", out)
        End Using
    End Sub

    <Fact>
    Public Sub LowEnergyWarnsOnceUntilAbove70AndEnergyGoneAndBackSounds()
        Using g = Game.SuitedByHotkey(Game.V1Suit, "criticalEnergy.wav", "v2EnergyGone.wav", "v2EnergyBack.wav")
            g.Poke("playerSuit.energyAmount", 20)
            g.Run("wait 30")
            Assert.Equal("criticalEnergy.wav", g.Sounds())
            g.Poke("playerSuit.energyAmount", 15)
            g.Run("wait 30")
            ' Dropping further, to 15, does not repeat the warning.
            Assert.Equal("criticalEnergy.wav", g.Sounds())
            ' energy comes back by itself from 0, past 10 and then past 70, which rearms the warning
            g.Poke("playerSuit.energyAmount", 0)
            g.Poke("playerSuit.timerRecoverEnergy", Date.Now)
            g.Run("wait 30")
            Assert.Contains("v2EnergyGone.wav", g.Sounds())
            g.Run("wait 1500")
            Assert.Contains("v2EnergyBack.wav", g.Sounds())
            g.Run("wait 1000")
            ' Energy is above 70 by now, which rearms the warning, so 20 warns again.
            Assert.InRange(g.Num("playerSuit.energyAmount"), 71, 100)
            g.Poke("playerSuit.energyAmount", 20)
            g.Run("wait 30")
            Assert.Equal("criticalEnergy.wav", g.Sounds())
        End Using
    End Sub
End Class
