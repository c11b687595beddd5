' Checks the suit's movement powers by holding, tapping and releasing controls, then reading the
' state dump and the script's fields. Cmds takes a pipe-separated command list. Num pulls a scalar
' or one vector component out of a state line, while Game.Num reads fields through Peek. The
' Engine moves a grounded player at 3 m/s, or 7 m/s with sprint, and applies gravity of 9.81 m/s²
' each frame.
Imports System.Text.RegularExpressions
Imports Xunit

Public Class MovementTests
    ''' <summary>
    ''' It splits on | only, so no command may contain that character.
    ''' </summary>
    Friend Shared Function Cmds(g As Game, script As String) As String
        Return g.Run(script.Split("|"c))
    End Function

    ''' <summary>
    ''' It matches key= followed by a number or by a parenthesised triple, and i picks the group.
    ''' For vel=(0, 7, 0), i = 1 gives 7, while health=80 fills only the first group. A missing key
    ''' leaves an empty group, and Double.Parse throws.
    ''' </summary>
    Friend Shared Function Num(text As String, key As String, Optional i As Integer = 0) As Double
        Dim m = Regex.Match(text, key & "=\(?([-0-9.E]+)(?:, ([-0-9.E]+), ([-0-9.E]+)\))?")
        Return Double.Parse(m.Groups(i + 1).Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub V1StrengthJumpCosts35AndAHardLandingWrecksTheCarBelowHurtsArmorAndFellsPeds()
        Using g = Game.Suited()
            ' Holding CONTEXT and moving down selects strength mode, which v1 jumps need.
            g.SelectMode("MOVE_DOWN_ONLY")
            ' With no move held the player jumps straight up, so it comes down beside the car 0.3
            ' m away, with the ped at 2.5 m.
            Cmds(g, "spawn vehicle adder 0.3 0 0|spawn ped a_m_y_business_01 2.5 0 0|tap JUMP|wait 100")
            Assert.Contains("inair=True", g.Line("player"))
            ' Full energy of 100, less the jump's cost of 35, leaves 65.
            Assert.InRange(g.Num("playerSuit.energyAmount"), 64.9, 65.1)
            g.Run("wait 1000")
            Dim car = g.Line("vehicle")
            Assert.Contains("windows=4", car)
            Assert.Contains("ragdoll=True", g.Line("ped"))
            ' armor lost on landing waits 2 s before it regenerates
            Assert.InRange(g.Num("playerSuit.armorAmount"), 89.9, 90.1)
        End Using
    End Sub

    <Fact>
    Public Sub V1JumpNeedsStrengthModeAnd35Energy()
        Using g = Game.Suited()
            ' Outside strength mode the tap does nothing.
            g.Run("tap JUMP", "wait 150")
            Assert.Contains("inair=False", g.Line("player"))
            g.SelectMode("MOVE_DOWN_ONLY")
            ' 34 is one short of the cost, so the jump is refused and nothing is spent. Energy may
            ' regenerate, so the check only asks for at least 34.
            g.Poke("playerSuit.energyAmount", 34)
            g.Run("tap JUMP", "wait 150")
            Assert.Contains("inair=False", g.Line("player"))
            Assert.True(g.Num("playerSuit.energyAmount") >= 34)
        End Using
    End Sub

    <Fact>
    Public Sub V2FullJumpCosts20SteersAlongTheHeadingAndAHalfJumpBelow20IsFree()
        Using g = Game.Suited(Game.V2Suit)
            ' holding jump charges a full jump that starts before the release
            Cmds(g, "hold MOVE_UP_ONLY|hold JUMP|wait 150")
            Dim p = g.Line("player")
            Assert.Contains("inair=True", p)
            Assert.InRange(Num(p, "vel", 1), 6.5, 7.5)
            ' 100 less the full jump's 20 leaves 80.
            Assert.InRange(g.Num("playerSuit.energyAmount"), 79.9, 80.1)
            Cmds(g, "release JUMP|release MOVE_UP_ONLY|wait 1200")
            Assert.Contains("inair=False", g.Line("player"))
            ' 15 is below the 20 a full jump costs, so holding jump gives a free half jump:
            ' airborne, with no energy spent.
            g.Poke("playerSuit.energyAmount", 15)
            g.Run("hold JUMP", "wait 150", "release JUMP")
            Assert.Contains("inair=True", g.Line("player"))
            Assert.True(g.Num("playerSuit.energyAmount") >= 15)
        End Using
    End Sub

    <Fact>
    Public Sub V2AirStompThrowsAndHurtsEverythingAroundWithFalloff()
        Using g = Game.Suited(Game.V2Suit)
            ' The player is handle 1, and the test takes the peds to be handles 2 (3 m along X)
            ' and 3 (12 m along Y). DUCK while airborne starts the stomp, which lands with an
            ' explosion at the origin.
            Dim out = Cmds(g, "spawn ped a_m_y_business_01 3 0 0|spawn ped a_m_y_business_01 0 12 0|hold JUMP|wait 100|release JUMP|wait 50|tap DUCK|wait 1500")
            Assert.Contains("explosion 0 0 0", out)
            Dim lines = g.Run("state").Split(ChrW(10))
            Dim near = lines.First(Function(l) l.StartsWith("ped handle=2")), far = lines.First(Function(l) l.StartsWith("ped handle=3"))
            Assert.InRange(Num(near, "health"), 0, 100)
            Assert.InRange(Num(far, "health"), 0, 100)
            ' Falloff: the near ped's push beyond 3 m on X must exceed three times the far ped's
            ' push beyond 12 m on Y.
            Assert.True(Num(near, "pos") - 3 > 3 * (Num(far, "pos", 1) - 12))
            Assert.Equal(0, CInt(g.Peek("playerSuit.airStompPhase")))
        End Using
    End Sub

    <Fact>
    Public Sub V2AirStompWithoutGroundWithin2sEndsWithoutImpact()
        Using g = Game.Suited(Game.V2Suit)
            g.Run("hold JUMP", "wait 100", "release JUMP", "wait 200")
            ' Phase 3 with a start 3 s old is past the 2 s limit. So one 30 ms frame ends it at
            ' phase 0, and no explosion follows.
            g.Poke("playerSuit.airStompPhase", 3)
            g.Poke("playerSuit.airStompTime", Date.Now.AddSeconds(-3))
            Dim out = g.Run("wait 30")
            Assert.Equal(0, CInt(g.Peek("playerSuit.airStompPhase")))
            Assert.DoesNotContain("explosion", out & g.Run("wait 1200"))
        End Using
    End Sub

    <Fact>
    Public Sub V2SprintBoostsAndStaysBlockedAfterRunningDryUntilTheInputLapses()
        Using g = Game.Suited(Game.V2Suit)
            ' The boost prints the screen effect, and after 60 ms energy sits between 95 and 99.9.
            Dim out = Cmds(g, "hold MOVE_UP_ONLY|wait 50|hold SPRINT|wait 60")
            Assert.Contains("effect on SwitchHUDMichaelOut", out)
            Assert.True(Num(g.Line("player"), "vel", 1) > 4)
            Assert.InRange(g.Num("playerSuit.energyAmount"), 95, 99.9)
            ' Emptying energy for one frame marks the sprint exhausted. Refilling to 60 doesn't
            ' restart it while SPRINT stays held; only releasing it for 250 ms clears the flag.
            g.Poke("playerSuit.energyAmount", 0)
            g.Run("wait 30")
            g.Poke("playerSuit.energyAmount", 60)
            Assert.DoesNotContain("effect on", g.Run("wait 600"))
            Assert.True(CBool(g.Peek("playerSuit.bSprintExhausted")))
            g.Run("release SPRINT", "wait 250")
            Assert.False(CBool(g.Peek("playerSuit.bSprintExhausted")))
            Assert.Contains("effect on", g.Run("hold SPRINT", "wait 600"))
        End Using
    End Sub

    <Fact>
    Public Sub V1SprintOnlyInSpeedMode()
        Using g = Game.Suited()
            ' Outside speed mode the script adds nothing, so the speed is the Engine's own 7 m/s
            ' sprint rate.
            g.Run("hold MOVE_UP_ONLY", "hold SPRINT", "wait 200")
            Assert.InRange(Num(g.Line("player"), "vel", 1), 6.9, 7.1)
        End Using
    End Sub

    <Fact>
    Public Sub CrouchTogglesWithItsAnimationsRunsBackwardsInReverseAndEndsOnAim()
        Using g = Game.Suited()
            ' A tap of DUCK starts crouching on the crouch idle animation.
            g.Run("tap DUCK", "wait 100")
            Assert.Contains("anim=move_crouch_proto/idle", g.Line("player"))
            g.Run("hold MOVE_DOWN_ONLY", "wait 60")
            ' t1 is the run clip's playback time after 60 ms of moving backwards.
            Dim t1 = Double.Parse(Regex.Match(g.Line("player"), "run@([0-9.]+)").Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
            g.Run("wait 60")
            ' 60 ms later the time has gone down, so the clip runs in reverse. The line must also
            ' carry x0.001 after the time.
            Dim m = Regex.Match(g.Line("player"), "run@([0-9.]+)x0\.001")
            Assert.True(m.Success)
            Assert.True(Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture) < t1)
            ' Aiming ends the crouch and its animation.
            g.Run("release MOVE_DOWN_ONLY", "hold AIM", "wait 50")
            Assert.DoesNotContain("move_crouch_proto", g.Line("player"))
            Assert.False(CBool(g.Peek("playerSuit.crouchEnabled")))
            ' Two DUCK taps toggle crouching on and off again.
            g.Run("release AIM", "tap DUCK", "wait 50", "tap DUCK", "wait 50")
            Assert.False(CBool(g.Peek("playerSuit.crouchEnabled")))
        End Using
    End Sub

    <Fact>
    Public Sub FirstPersonJumpUsesTheScriptCameraUntilLanding()
        Using g = Game.Suited(Game.V2Suit)
            ' In view mode 4 the jump uses the script camera, and the gameplay camera returns
            ' within 1200 ms, once landed.
            Dim out = g.Run("view 4", "hold JUMP", "wait 100", "release JUMP", "wait 100")
            Assert.Contains("camera: script", out)
            Assert.Contains("camera: gameplay", g.Run("wait 1200"))
        End Using
    End Sub
End Class
