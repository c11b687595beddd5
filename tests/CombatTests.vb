Imports Xunit
Imports M = MovementTests

Public Class CombatTests
    ''' <summary>
    ''' This is compared with the state's weapon= field, which the host prints as the unsigned hash.
    ''' </summary>
    Private Const Pistol As String = "453432689"

    <Fact>
    Public Sub PunchHurtsThePedAheadAndAChargedPunchSpendsTheEnergyLeftAndScalesWithIt()
        Using g = Game.Suited(Game.V2Suit)
            g.Run("spawn ped a_m_y_business_01 0 1.5 0", "tap MELEE_ATTACK_LIGHT", "wait 500")
            Dim ped = g.Line("ped")
            ' A fresh ped has 200 health (see the grenade test below), so the light punch took 75.
            Assert.Equal(125, M.Num(ped, "health"))
            Assert.Contains("ragdoll=True", ped)
            g.Poke("playerSuit.energyAmount", 30)
            ' Setting the recovery timer to now holds off the refill while the charge runs, so the
            ' charged punch meets exactly 30.
            g.Poke("playerSuit.timerRecoverEnergy", Date.Now)
            g.Run("hold MELEE_ATTACK_LIGHT", "wait 150", "release MELEE_ATTACK_LIGHT", "wait 500")
            ' a full charge (2) times the 30 % energy left: 150 * 0.6 = 90
            Assert.Equal(35, M.Num(g.Line("ped"), "health"))
            ' The charged punch spends all the energy that was left.
            Assert.Equal(0.0, g.Num("playerSuit.energyAmount"))
        End Using
    End Sub

    <Fact>
    Public Sub PunchedVehicleIsThrownAndPassesTheBlowOnWhileItFliesFast()
        Using g = Game.Suited(Game.V2Suit)
            ' The ped stands at (0.6, 3.2), beside the car's path, so it is moved only if the
            ' flying car passes the blow on.
            g.Run("spawn vehicle adder 0 2 0", "spawn ped a_m_y_business_01 0.6 3.2 0", "hold MELEE_ATTACK_LIGHT", "wait 150", "release MELEE_ATTACK_LIGHT", "wait 500")
            Assert.True(M.Num(g.Line("vehicle"), "pos", 1) > 8)
            Assert.True(M.Num(g.Line("ped"), "pos", 1) > 5)
        End Using
    End Sub

    <Fact>
    Public Sub GrabHoldsThePedOnTheCarrierUnarmedAndAttackThrowsItThenTheWeaponIsBack()
        Using g = Game.Suited(Game.V2Suit)
            ' Control 309 is REPLAY_TOOLS in the host's table, and here it starts the grab.
            g.Run("weapon WEAPON_PISTOL 100", "spawn ped a_m_y_business_01 0 1.5 0", "wait 50", "tap 309", "wait 800")
            Dim s = g.Run("state")
            Assert.Contains("attached=3", s)
            ' The carrier is vehicle 3, attached to the player (handle 1), and the grabbed ped is
            ' attached to it.
            Assert.Contains("vehicle handle=3 model=1131912276 pos=(0.325, 0, 0.075) attached=1", s)
            Assert.Contains("weapon=2725352035", g.Line("player"))
            g.Run("tap ATTACK", "wait 800")
            Dim ped = g.Line("ped")
            ' 200 - 165: the throw dealt 35.
            Assert.Equal(165, M.Num(ped, "health"))
            Assert.True(M.Num(ped, "pos", 1) > 5)
            Assert.Contains("weapon=" & Pistol, g.Line("player"))
        End Using
    End Sub

    <Fact>
    Public Sub StrengthThrowDeals110AndADeadHeldPedEndsTheGrab()
        Using g = Game.Suited()
            g.SelectMode("MOVE_DOWN_ONLY")
            M.Cmds(g, "spawn ped a_m_y_business_01 0 1.5 0|wait 50|tap 309|wait 800|tap ATTACK|wait 900")
            Dim ped = g.Line("ped")
            ' 200 - 90: the strength throw deals the 110 named in the test.
            Assert.Equal(90, M.Num(ped, "health"))
            Assert.InRange(M.Num(ped, "vel", 1), 59, 61)
            g.Run("spawn ped a_m_y_business_01 0 1.5 0", "wait 50", "tap 309", "wait 800")
            Assert.Contains("attached=3", g.Line("ped handle=4"))
            ' Killing the held ped resets the grab step, detaches the ped and removes the carrier
            ' vehicle.
            g.Run("kill 4", "wait 50")
            Assert.Equal(0, CInt(g.Peek("playerSuit.grabPedStep")))
            Assert.Contains("attached=-", g.Line("ped handle=4"))
            Assert.Contains("exists=False", g.Line("vehicle handle=3"))
        End Using
    End Sub

    <Fact>
    Public Sub GamepadLightMeleeGrabsAndThenThrowsOnly()
        Using g = Game.Suited(Game.V2Suit)
            g.Run("gamepad on", "spawn ped a_m_y_business_01 0 1.5 0", "wait 50", "tap MELEE_ATTACK_LIGHT", "wait 800")
            Assert.Contains("attached=3", g.Line("ped"))
            ' the next tap throws it, without grabbing it again (the grab's sound)
            Assert.DoesNotContain("Architect_Fall", g.Run("tap MELEE_ATTACK_LIGHT", "wait 800"))
            Assert.True(M.Num(g.Line("ped"), "pos", 1) > 5)
        End Using
    End Sub

    <Fact>
    Public Sub StrengthPushesAThrownWeaponIntoPedsAndAMeleeWeaponHitsInMeleeCombat()
        Using g = Game.Suited()
            g.Run("weapon WEAPON_GRENADE 5", "spawn ped a_m_y_business_01 0 6 0", "spawn prop WEAPON_GRENADE 0 1 1", "wait 300")
            ' Outside strength mode, the grenade prop has not touched the ped.
            Assert.Equal(200, M.Num(g.Line("ped"), "health"))
            g.SelectMode("MOVE_DOWN_ONLY")
            g.Run("wait 1200")
            ' Once strength mode is on, the pushed grenade deals 110, the same 200 - 90 as a
            ' throw.
            Assert.Equal(90, M.Num(g.Line("ped"), "health"))
            Assert.Equal(6, CInt(g.Peek("curWeapon._Ammo")))
            ' attach 4 fixes the bat prop to the player at the host's offset (0.3, 0, 0.1), and
            ' ped 5 is spawned within reach.
            g.Run("weapon WEAPON_BAT 1", "spawn prop WEAPON_BAT 0 0 0", "attach 4", "spawn ped a_m_y_business_01 0.5 1 0", "wait 50")
            Assert.Equal(200, M.Num(g.Line("ped handle=5"), "health"))
            g.Run("tap ATTACK", "wait 20")
            Assert.True(M.Num(g.Line("ped handle=5"), "health") < 200)
        End Using
    End Sub

    <Fact>
    Public Sub AimControlIsOffForAFirearmInTheAirAndOnAgainAfterLanding()
        Using g = Game.Suited(Game.V2Suit)
            g.Run("hold JUMP", "wait 100", "release JUMP", "wait 100")
            ' An unarmed jump disables nothing; only a firearm in the air does.
            Assert.DoesNotContain("disabled=24,25", g.Line("player"))
            g.Run("wait 1200", "weapon WEAPON_PISTOL 50", "hold JUMP", "wait 100", "release JUMP", "wait 100")
            Assert.Contains("disabled=24,25", g.Line("player"))
            g.Run("wait 200")
            ' After 200 ms more the player is still airborne, so aim and attack stay off.
            Assert.Contains("disabled=24,25", g.Line("player"))
            g.Run("wait 1200")
            Assert.DoesNotContain("disabled=24,25", g.Line("player"))
        End Using
    End Sub
End Class
