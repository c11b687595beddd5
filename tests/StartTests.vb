' Checks the files the script writes on its first start, and that the default suit it creates is
' listed in the menu.
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub StartWritesSettingsAndDefaultSuitAndListsIt()
        Using g As New Game()
            Assert.Equal("Crysis Nanosuit script", g.Text("Scripts/App.qualanix"))
            Assert.Contains("hkShowMenu=N", g.Text("Scripts/FenvoVia.ini"))
            Assert.Contains("hkShowMenuKeyTwo=LControlKey", g.Text("Scripts/FenvoVia.ini"))
            Dim settings = g.Text("Scripts/App.ini")
            Assert.Contains("[screenFix]", settings)
            Assert.Contains("bEnabled=1", settings)
            Assert.Contains("btShowPowersSelectorSuitV1=51", settings)
            ' The default suit keeps the player model and has no hotkey. Its name, Default_1, is
            ' what the menu shows.
            Dim suit = g.Text("Scripts/Crysis files/Suits/suit_0default.ini")
            Assert.Contains("name=Default_1", suit)
            Assert.Contains("model=player", suit)
            Assert.Contains("hotkey=None", suit)
            Assert.Contains("text ""Equip suit Default_1""", g.Run("menu", "wait 1100", "hud"))
        End Using
    End Sub
End Class
