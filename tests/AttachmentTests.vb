Imports Xunit

''' <summary>The weapon attachment menu (cover / gamepad detonate) and the tactical shot.</summary>
Public Class AttachmentTests
    ''' <summary>
    ''' The component hash is kept as a decimal string because the weapon command's ParseHash reads
    ''' plain numbers; a leading "+" both lists the component as supported and fits it.
    ''' </summary>
    Const Suppressor = "3271853210"
    ' Item k's rows: x from 0.25k + 0.072 (0.17 wide); row 0 at y 0.35 to 0.387, row 1 from 0.387 to 0.437.
    Const Sights = 0, Tactical = 1, Silencer = 3

    ''' <summary>Moves the pointer with the look input onto row 0 (off) or 1 (on) of item k and presses attack.</summary>
    Private Shared Function Pick(g As Game, item As Integer, row As Integer) As String
        ' The x target sits inside item k's 0.17-wide column, for example Silencer (k = 3) gives
        ' 0.90, inside 0.822 to 0.992; 0.365 and 0.42 fall inside row 0 and row 1.
        Dim target() As Single = {0.25F * item + 0.15F, If(row = 0, 0.365F, 0.42F)}
        For axis = 1 To 2
            Dim field = If(axis = 1, "menuPointerPos.X", "menuPointerPos.Y")
            ' Axis 1 and 2 are the host's LOOK_LR and LOOK_UD; if the pointer already sits on the
            ' target, sign is 0, so the axis stays at 0 and the loop below is skipped.
            Dim sign = Math.Sign(target(axis - 1) - CSng(g.Peek(field)))
            g.Run("axis " & axis & " " & (sign * 0.01).ToString(Globalization.CultureInfo.InvariantCulture))
            ' The loop waits in 5 ms steps until the pointer reaches or passes the target; the
            ' small step keeps any overshoot inside the row.
            While sign * (target(axis - 1) - CSng(g.Peek(field))) > 0
                g.Run("wait 5")
            End While
            ' Zeroing the axis stops the pointer before the other axis is moved.
            g.Run("axis " & axis & " 0")
        Next
        ' Control 24 is ATTACK in the host's table, and the text printed by these commands is
        ' returned so callers can check subtitles or bullets.
        Return g.Run("tap 24", "wait 30")
    End Function

    Private Shared Function SelectedRow(g As Game, item As Integer) As Integer
        Dim hud = g.Run("hud")
        ' These are the layout fractions above scaled to a 1280 x 720 screen: 0.25 * 1280 = 320
        ' and 0.072 * 1280 = 92.16; row 0 starts at 0.35 * 720 = 252 and row 1 at 0.387 * 720 =
        ' 278.64.
        Dim x = (320 * item + 92.16).ToString(Globalization.CultureInfo.InvariantCulture)
        If hud.Contains("itemSelBar.png at (" & x & ", 252)") Then Return 0
        If hud.Contains("itemSelBar.png at (" & x & ", 278.64)") Then Return 1
        ' -1 means no selection bar is drawn at this item, for example when the menu is closed.
        Return -1
    End Function

    <Fact>
    Public Sub CoverOpensOneItemPerTypeShowingTheWeaponsStateAndClosesGivingBackTheCamera()
        Using g = Game.Suited()
            ' Without a weapon, the cover tap draws no component items.
            Assert.DoesNotContain("weapon_comp", g.Run("tap 44", "wait 30", "hud"))
            g.Run("weapon Pistol 100 +" & Suppressor, "tap 44", "wait 50")
            Dim hud = g.Run("hud")
            For Each id In {"1", "2", "3", "4"}
                Assert.Contains("text """ & id & """", hud)
            Next
            Assert.Equal(0, SelectedRow(g, Sights))
            Assert.Equal(1, SelectedRow(g, Silencer))
            ' While the menu is open, the look axes (1, 2), attack (24) and aim (25) are disabled.
            Assert.Matches("disabled=1,2,24,25,", g.Run("state"))
            Assert.EndsWith("disabled=", g.Run("tap 44", "wait 30", "state"))
            Assert.Equal(-1, SelectedRow(g, 0))
            ' on a gamepad cover is the power selector; detonate opens the menu
            g.Run("gamepad on", "tap 44", "wait 30")
            Assert.Equal(-1, SelectedRow(g, 0))
            g.Run("tap 47", "wait 30")
            Assert.Equal(0, SelectedRow(g, 0))
        End Using
    End Sub

    <Fact>
    Public Sub PickingTogglesTheComponentOrRollsBackWhenTheWeaponHasNone()
        Using g = Game.Suited()
            g.Run("weapon Pistol 100 +" & Suppressor, "tap 44", "wait 30")
            Pick(g, Silencer, 0)
            Assert.Equal(0, SelectedRow(g, Silencer))
            ' Closing and reopening the menu keeps the choice made before.
            g.Run("tap 44", "wait 30", "tap 44", "wait 30")
            Assert.Equal(0, SelectedRow(g, Silencer))

            g.Run("tap 44", "weapon SMG 100", "wait 30", "tap 44", "wait 30")
            Assert.Contains("subtitle: This weapon don't have this component", Pick(g, Silencer, 1))
            Assert.Equal(0, SelectedRow(g, Silencer))
        End Using
    End Sub

    <Fact>
    Public Sub TacticalWeaponFiresOneStunShotEvery10sInsteadOfItsAttack()
        Using g = Game.Suited()
            g.Run("spawn ped a_m_y_1 0 20 0", "aim 0 20 0", "weapon Pistol 100", "tap 44", "wait 30")
            Assert.DoesNotContain("bullet", Pick(g, Tactical, 1))
            Dim shots = g.Run("tap 44", "wait 30", "state", "tap 24", "wait 30", "tap 24", "wait 30")
            Assert.Contains("disabled=24,", shots)
            ' Only one bullet line appears, because the second attack tap falls inside the 10 s
            ' wait.
            Assert.Single(shots.Split(ControlChars.Lf), Function(l) l = "bullet (0, 18.25, 1) to (0, 21.25, 1) weapon 911657153")
            ' Moving the timer 11 s into the past lets the next tap pass the 10 s wait.
            g.Poke("timerTacticalShot", Date.Now.AddSeconds(-11))
            Assert.Contains("bullet", g.Run("tap 24", "wait 30"))

            ' The timer is reset here too, so the missing bullet below comes from switching the
            ' shot off and not from the wait.
            g.Poke("timerTacticalShot", Date.Now.AddSeconds(-11))
            g.Run("tap 44", "wait 30")
            Pick(g, Tactical, 0)
            Dim plain = g.Run("tap 44", "wait 30", "tap 24", "wait 30", "state")
            Assert.DoesNotContain("bullet", plain)
            Assert.DoesNotContain("disabled=24", plain)
        End Using
    End Sub
End Class
