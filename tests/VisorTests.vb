Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The binoculars (visor): held with INPUT_REPLAY_STARTPOINT (305) while a suit is on.</summary>
Public Class VisorTests
    Private Shared Function Suited(ParamArray suits As String()) As Game
        ' Builds a suited game and registers the five visor sounds through Wav. With no arguments,
        ' the suits array is empty.
        Dim g = Game.Suited(suits)
        g.Wav("binocular_select.wav", "binocular_deselect.wav", "binocular_tagged.wav", "v2BinOn.wav", "v2BinOff.wav")
        Return g
    End Function

    Private Shared Function Count(text As String, part As String) As Integer
        ' Escaping makes this a literal count, so text with dots, quotes or parentheses matches as
        ' written.
        Return Regex.Matches(text, Regex.Escape(part)).Count
    End Function

    <Fact>
    Public Sub V1OpensOverTheViewWithRangeAndCoordinatesAndClosesOnce()
        Using g = Suited()
            g.Run("spawn ped a_m_y_1 30 30 0", "aim 30 30 0", "hold 305", "wait 20")
            Dim opening = g.Run("hud")
            Assert.Contains("binocular_select.wav", g.Sounds())
            Dim shown = g.Run("wait 250", "state", "hud")
            ' Mid-opening, the side bars have some y offset and a height starting with 1 to 6. By
            ' 250 ms they fill the whole 1280x720 frame.
            Assert.Matches("bin_sideBars.png at \(0, \d+(\.\d+)?\) size \(1280, [1-6]", opening)
            Assert.Contains("bin_sideBars.png at (0, 0) size (1280, 720)", shown)
            Assert.Contains("bin_zoom02x.png", shown)
            Assert.Contains("heading=315 ", shown)
            Assert.Contains("visible=False", shown)
            Assert.Contains("camera: script", shown)
            Assert.Contains("41.95 M", shown)
            Assert.Contains("34""3'7.92N      118""14'37.32W", shown)

            shown = g.Run("pos 1000 -2000 0", "wait 30", "hud")
            Assert.Contains("34""2'3.12N      118""15'16.92W", shown)
            Assert.Contains("hud_backg_melee.png", shown)
            ' Moved away from the ped, the readout shows new coordinates and no range text.
            Assert.DoesNotContain(" M""", shown)

            Dim closed = g.Run("release 305", "wait 100", "state")
            ' Closing returns to the gameplay camera exactly once, shows the player again and
            ' clears the saved camera variable.
            Assert.Equal(1, Count(closed, "camera: gameplay"))
            Assert.Contains("visible=True", closed)
            Assert.Contains("binocular_deselect.wav", g.Sounds())
            Assert.Null(g.Peek("VAR_enterNanoPose_GameplayCam"))
            Assert.DoesNotContain("bin_bg.png", g.Run("hud"))
        End Using
    End Sub

    <Fact>
    Public Sub V1ZoomStepsWithTheWheelAtMostEvery200Ms()
        Using g = Suited()
            ' The two taps 30 ms apart step only one level, from 02x to 04x, with a field of view
            ' of 5.
            g.Run("hold 305", "wait 50", "tap 15", "wait 30", "tap 15", "wait 30")
            Assert.Contains("bin_zoom04x.png", g.Run("hud"))
            Assert.Equal(5.0F, CSng(g.Peek("VAR_enterNanoPose_GameplayCam._FieldOfView")))
            g.Run("wait 200", "tap 15", "wait 250", "tap 15", "wait 30")
            Assert.Contains("bin_zoom06x.png", g.Run("hud"))
            g.Run("wait 200", "tap 14", "wait 30")
            Assert.Contains("bin_zoom04x.png", g.Run("hud"))
        End Using
    End Sub

    <Fact>
    Public Sub V2SwitchesBetween1xAnd3xWithAim()
        Using g = Suited(Game.V2Suit)
            Assert.Contains("text ""1x""", g.Run("hold 305", "wait 50", "hud"))
            Assert.Contains("v2BinOn.wav", g.Sounds())
            ' Holding 25 switches to 3x, and releasing it goes back to 1x.
            Assert.Contains("text ""3x""", g.Run("hold 25", "wait 30", "hud"))
            Assert.Contains("text ""1x""", g.Run("release 25", "wait 30", "hud"))
            Assert.Equal(1, Count(g.Run("release 305", "wait 50"), "camera: gameplay"))
            Assert.Contains("v2BinOff.wav", g.Sounds())
        End Using
    End Sub

    <Fact>
    Public Sub AimingAtALivingPedOver500MsTagsItOnceUntilItDies()
        Using g = Suited()
            g.Run("spawn ped a_m_y_1 0 30 0", "aim 0 30 0", "hold 305")
            ' looking away restarts the dwell time
            Dim shown = g.Run("wait 300", "pos 5 0 0", "wait 300", "pos 0 0 0", "wait 300")
            Assert.DoesNotContain("blip", shown)
            shown = g.Run("wait 1000")
            Assert.Equal(1, Count(shown, "blip ""Tagged ped"" on 2"))
            Assert.Contains("binocular_tagged.wav", g.Sounds())
            ' tagged peds keep their red lights after the visor closes, while alive
            Assert.Contains("intensity 10" & Environment.NewLine, g.Run("release 305", "wait 50", "hud") & Environment.NewLine)
            g.Run("kill 2", "wait 50")
            Assert.DoesNotContain("marker", g.Run("hud"))
            ' a dead ped is not tagged
            Assert.DoesNotContain("blip", g.Run("hold 305", "wait 800"))
        End Using
    End Sub
End Class
