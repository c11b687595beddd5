' Drives the script's menu with the host's key, tap and gamepad commands, then checks what the HUD
' drew, the ini files and the script's fields. Each test builds its own Game, so the script starts
' fresh. Every menu command here is followed by a wait of 1100 ms before rows are read. The key
' counts rely on the main menu's row order: Enabled, Equip suit, Remove suit/powers, Options,
' Close.
Imports System.IO
Imports Xunit

Public Class MenuTests
    ''' <summary>The text of the row drawn highlighted in the last frame.</summary>
    Private Shared Function Selected(hud As String) As String
        ' Finds the first rect drawn with alpha 220, the highlight behind the chosen row, and
        ' returns the line after it. This relies on the row's text being drawn right after its
        ' rect. With no such rect it returns an empty string.
        Dim lines = hud.Split(ControlChars.Lf)
        Dim i = Array.FindIndex(lines, Function(l) l.StartsWith("rect") AndAlso l.Contains("alpha 220"))
        Return If(i < 0, "", lines(i + 1))
    End Function

    <Fact>
    Public Sub MenuOpensOnItsOwnRequestAndTheGamepadDrivesIt()
        Using g As New Game()
            ' A menu request in the ini that names OtherScript must neither open this menu nor be
            ' consumed by this script.
            Dim ini = Path.Combine(g.Dir, "Scripts", "FenvoVia.ini")
            File.AppendAllText(ini, "[display]" & vbLf & "menu=OtherScript" & vbLf)
            Assert.DoesNotContain("Crysis Nanosuit script", g.Run("wait 1100", "hud"))
            Assert.Contains("menu=OtherScript", g.Text("Scripts/FenvoVia.ini"))

            ' The host's menu command opens it. Afterwards the menu= entry is left empty; the
            ' regex allows a CR before the line end.
            Dim hud = g.Run("menu", "wait 1100", "hud")
            Assert.Matches("(?m)^menu=\r?$", g.Text("Scripts/FenvoVia.ini"))
            For Each item In {"Crysis Nanosuit script v1.1", "Enabled: True", "Equip suit Default_1", "Remove suit/powers", "Options", "Close"}
                Assert.Contains("text """ & item & """", hud)
            Next
            ' The highlight starts on Enabled, the first row after the title.
            Assert.Contains("Enabled: True", Selected(hud))

            ' the gamepad's select acts as Enter, its show-menu control closes the menus
            Assert.Contains("Options", Selected(g.Run("key Up", "key Up", "wait 30", "hud")))
            ' Two Ups from Enabled wrap to Close and then Options, so accepting here opens that
            ' submenu. A tapped control is held for one frame and released by Engine.EndFrame.
            Assert.Contains("script - Options", g.Run("gamepad on", "tap FRONTEND_ACCEPT", "wait 30", "hud"))
            ' From the submenu, cancel closes every menu at once.
            Assert.Equal("hud: nothing drawn", g.Run("tap FRONTEND_CANCEL", "wait 30", "hud"))
        End Using
    End Sub

    <Fact>
    Public Sub KeysMoveTheSelectionAndCloseTheMenus()
        Using g As New Game()
            g.Run("menu", "wait 1100")
            ' Down from Enabled lands on the default suit that the start writes.
            Assert.Contains("Equip suit Default_1", Selected(g.Run("key Down", "wait 30", "hud")))
            ' Backspace leaves the main menu open; in the options menu it goes back to the main menu
            Assert.Contains("script v1.1", g.Run("key Back", "wait 30", "hud"))
            ' From Equip suit, two Downs pass Remove suit/powers to reach Options, and Return
            ' opens it.
            Assert.Contains("script - Options", g.Run("key Down", "key Down", "key Return", "wait 30", "hud"))
            Assert.Contains("script v1.1", g.Run("key Back", "wait 30", "hud"))
            ' N alone does nothing; Close (below Options) closes, and so does N with left Ctrl held
            Assert.Contains("script v1.1", g.Run("key N", "wait 30", "hud"))
            ' After Back the selection is still on Options, so one Down reaches Close.
            Assert.Equal("hud: nothing drawn", g.Run("key Down", "key Return", "wait 30", "hud"))
            g.Run("menu", "wait 1100")
            ' These keys match hkShowMenu=N and hkShowMenuKeyTwo=LControlKey, which the start
            ' writes. Ctrl is held with keydown around the N press.
            Assert.Equal("hud: nothing drawn", g.Run("keydown LControlKey", "key N", "keyup LControlKey", "wait 30", "hud"))
        End Using
    End Sub

    <Fact>
    Public Sub EnabledStopsTheSuitIsSavedAndReadBack()
        ' The settings are read before the Using ends, because disposing the game deletes its
        ' folder.
        Dim settings As String
        Using g As New Game()
            g.Run("menu", "wait 1100", "key Down", "key Return", "wait 900")
            Assert.Contains("Energy 100", g.Run("wait 30", "hud"))
            ' Up returns to Enabled and Return turns it off. That removes the suit's HUD, clears
            ' bEnabled and writes bEnabled=0 at once.
            Dim hud = g.Run("key Up", "key Return", "wait 50", "hud")
            Assert.Contains("Enabled: False", hud)
            Assert.DoesNotContain("Energy", hud)
            Assert.False(CBool(g.Peek("bEnabled")))
            settings = g.Text("Scripts/App.ini")
            Assert.Contains("bEnabled=0", settings)
        End Using

        ' App.ini must be in place before the script loads, but Game starts the script inside its
        ' constructor. So this part builds the folder and the application domain itself.
        Dim dir = Path.Combine(Path.GetTempPath(), "nanosuit-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Scripts"))
        File.WriteAllText(Path.Combine(dir, "Scripts", "App.ini"), settings)
        Dim domain = AppDomain.CreateDomain("again", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        Try
            Dim r = CType(domain.CreateInstanceAndUnwrap(GetType(Runner).Assembly.FullName, GetType(Runner).FullName), Runner)
            r.Start(dir, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.dll"))
            Assert.Contains("Enabled: False", r.Run({"menu", "wait 1100", "hud"}))
        Finally
            AppDomain.Unload(domain)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub OptionsFlipThePowerSelectionControls()
        Using g As New Game()
            ' Two Ups wrap to Options. Return opens it with its first row highlighted.
            g.Run("menu", "wait 1100", "key Up", "key Up", "key Return")
            ' Each Return on a flip row toggles it, sets the matching field and saves it to
            ' App.ini. For suits v1, False gives 19 and True gives 51, the value the start writes
            ' by default.
            Dim hud = g.Run("key Return", "wait 30", "hud")
            Assert.Contains("(suits v1): False", hud)
            Assert.Equal(19, CInt(g.Peek("hkActivateSuitPowers")))
            Assert.Contains("btShowPowersSelectorSuitV1=19", g.Text("Scripts/App.ini"))
            Assert.Contains("(suits v1): True", g.Run("key Return", "wait 30", "hud"))
            Assert.Equal(51, CInt(g.Peek("hkActivateSuitPowers")))
            Assert.Contains("btShowPowersSelectorSuitV1=51", g.Text("Scripts/App.ini"))

            ' For suits v2 the pair is 19 for False and 186 for True.
            Assert.Contains("(suits v2): False", g.Run("key Down", "key Return", "wait 30", "hud"))
            Assert.Equal(19, CInt(g.Peek("hkActivateSuitPowersSuitV2")))
            Assert.Contains("btShowPowersSelectorV2=19", g.Text("Scripts/App.ini"))
            Assert.Contains("(suits v2): True", g.Run("key Return", "wait 30", "hud"))
            Assert.Equal(186, CInt(g.Peek("hkActivateSuitPowersSuitV2")))

            ' its Close goes back to the main menu
            Assert.Contains("script v1.1", g.Run("key Down", "key Return", "wait 30", "hud"))
        End Using
    End Sub
End Class
