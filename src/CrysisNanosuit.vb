' Runs a nanosuit mod script on the game's Tick and KeyDown events. For the first 200 ms after
' construction ScriptSetup holds ticks back; it then reads hotkeys and settings from ini files,
' builds a main menu and an options menu from the suit files found, and requests particle,
' animation and weapon assets. Each later tick handles menu-open requests that arrive through the
' shared ini, gamepad input and menu drawing, and, while enabled, runs the helper ticks and every
' suit's tick. Key presses go through onKeyDownForMenu to menu actions or suit hotkeys. changeSuit
' swaps the player's model, clothes and weapons, keeping the pre-suit model in myMultiPlayerModel
' so that removing a suit can restore it.
Imports GTA
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA.Math
Imports GTA.Native
Imports System.Runtime.InteropServices
Imports System.Media
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class CrysisNanosuit
    Inherits Script

    ''' <summary>
    ''' Joined with scriptVersion to form the main menu title, and written alone into the .qualanix
    ''' file during setup.
    ''' </summary>
    Dim scriptFullName As String = "Crysis Nanosuit script"
    Dim scriptVersion As String = " v1.1"
    Dim Bimodtype As String = ""
    Dim slotType As String = ""
    ''' <summary>
    ''' Seeded once in ScriptSetup from the current millisecond, so the seed is always between 0 and
    ''' 999.
    ''' </summary>
    Shared rnd As Random
    Public mMenu As TMenu = Nothing
    Public mOptMenu As TMenu = Nothing
    ''' <summary>
    ''' Opened on FenvoVia.ini. It supplies the menu hotkeys and the "menu/display" entry that
    ''' handleMenu polls.
    ''' </summary>
    Dim iniManager As CustomIniFile
    Dim lastTimeChecked As DateTime = Now
    ''' <summary>
    ''' hkShowMenu and hkShowMenuKeyTwo form a key pair. If the second key is Keys.None, the first
    ''' key alone is enough.
    ''' </summary>
    Dim hkShowMenu As Keys = Keys.N
    Dim hkShowMenuKeyTwo As Keys = Keys.LControlKey
    ''' <summary>
    ''' Created in ScriptSetup. It holds the general, screenFix and power-selector settings that the
    ''' menus read and write back.
    ''' </summary>
    Dim iniFile As CustomIniFile
    ''' <summary>
    ''' Tick interval in milliseconds. It is also the amount added to auxTimePassed on each tick.
    ''' </summary>
    Dim iInterval As Short = 5
    ''' <summary>
    ''' True means setup is still pending. The constructor sets it, and ScriptSetup clears it once
    ''' it has run.
    ''' </summary>
    Dim initialized As Boolean = True
    Dim scriptStartTime As DateTime
    Shared previousModel As Model
    ''' <summary>
    ''' The model the player had before a suit was equipped. changeSuit switches back to it when a
    ''' suit is removed and uses its hash as the key for saved weapons.
    ''' </summary>
    Shared myMultiPlayerModel As Model
    Dim mSuits As TSuitClass = Nothing
    ''' <summary>
    ''' Component hashes are stored as Double and converted with CUInt when used. A negative value
    ''' or one above the UInteger range throws OverflowException there.
    ''' </summary>
    Dim silencerComponents As New List(Of Double)
    Dim flashComponents As New List(Of Double)
    Dim sightsComponents As New List(Of Double)
    Dim suitObjs As New List(Of Ped)
    Dim lastTimeChecked2 As DateTime
    Dim targetPed As Ped = Nothing
    Dim allowPowers As Boolean = True
    Dim powerLevel As Double
    Dim isPowerActive As Boolean = False
    Dim firstTick As Boolean = True
    Dim suitTargets As New List(Of TSuitTarget)
    Dim currentTarget As TSuitTarget = Nothing
    Dim isAiming As Boolean = False
    Dim lastPowerChange As DateTime
    Dim isSprinting As Boolean = False
    Dim stunGunHash As Integer
    ''' <summary>
    ''' Holds the player's death state from the previous tick, so the tick can detect the change
    ''' from dead to alive.
    ''' </summary>
    Dim hasPlayerDied As Boolean = False
    Dim moveH As Double = 0
    Dim boostValue As Double = 0
    Dim moveV As Vector2 = New Vector2
    Dim isBoosting As Boolean = False
    Dim suitAction1 As TSuitAction = Nothing
    Dim suitAction2 As TSuitAction = Nothing
    Dim suitAction3 As TSuitAction = Nothing
    Dim suitAction4 As TSuitAction = Nothing
    Dim suitAction5 As TSuitAction = Nothing
    Dim bGameHasFocus As Boolean = True
    Dim suitEffects As New List(Of TSuitEffect)
    Dim savedWeapons As New List(Of WeaponHash)
    Dim weaponSwitched As Boolean = False
    Dim lastWeapon As WeaponHash = Nothing
    Dim bMenuLoadedKeysOnce As Boolean = True
    ''' <summary>
    ''' Power-selector control ids. The options menu toggles the first between 19 and 51, and the
    ''' second between 19 and 186.
    ''' </summary>
    Dim hkActivateSuitPowers As Integer = 51
    Dim hkActivateSuitPowersSuitV2 As Integer = 186
    Dim lastTimeSprint As DateTime
    Dim isFalling As Boolean = False
    Dim fallHeight As Double = 0
    Dim jumpCount As Short = 1
    Dim jumpHeight As Double = 0
    Dim lastJumpTime As DateTime
    Dim lastLandingTime As DateTime
    Dim doingPartialRoll As Boolean = False
    Dim rollAngle As Double = 0
    Dim rollStep As Short = 0
    Shared lastFallingBlockCheck As DateTime
    Dim lastTimeCheckedHook As DateTime
    Dim isHooked As Boolean = False
    Dim hookScreenPos As Vector2 = New Vector2
    Dim screenPosA As Vector2
    Dim screenPosB As Vector2
    Dim hookStep As Short = 0
    Dim hookTargetScreenPos As Vector2
    Dim dropPFXPointer As Short = -1
    Dim hookDistance As Double = 0
    Dim lastHookUpdate As DateTime
    Dim vExhaustFumePos As Vector3 = New Vector3
    Dim stealthJumpSpecialTries As Short = 0
    Dim isCloaked As Boolean = False
    Dim cloakScreenPos As Vector2 = New Vector2
    Dim canUseSpecial As Boolean = True
    Dim bhoppingSoundFx_volume As Double = 0
    Dim bhoppingSoundFx_pitch As Double = 0
    Dim cryNT_end As Boolean = False
    Dim cryNT_lastTimeBeginEnd As DateTime
    Dim myVehIsInVehCam_initialized As Boolean = True
    Shared currentWeapon As Weapon
    Dim aimTargetPos As Vector3
    Dim currentWeaponHash As WeaponHash = Nothing
    Dim grabbedEntity As Entity = Nothing
    Dim isGrabbing As Boolean = False
    Dim isThrowing As Boolean = False
    Dim lastHitEntity As Entity = Nothing
    Dim underground As Boolean = False
    Dim lastUnderSurfaceCheck As DateTime
    Dim isUsingThermalVision As Boolean = False
    Dim hudX As Double = -500
    Dim healthUpdate As Boolean = False
    Dim powerUpFlash As Short = 0
    Dim thermalVisionCamera As Camera = Nothing
    Dim hudMode As Short = 2
    Dim hudAlpha As Double
    Dim hudOffset As Double
    Dim lastHudUpdate As DateTime
    Shared lastFovUpdate As DateTime
    Dim suitSoundPlayer As THelper.T3DSoundPlayer = Nothing

    ''' <summary>
    ''' Relative folder. Suits are loaded from its Suits\ subfolder, from files that match
    ''' suit_*.ini.
    ''' </summary>
    Private Shared scriptHelperFolder As String = ".\Scripts\Crysis files\"
    ''' <summary>
    ''' Shared switch. When False, the tick stops right after drawing the menus and suit hotkeys are
    ''' ignored. toggleenabled saves it.
    ''' </summary>
    Shared bEnabled As Boolean = True
    ''' <summary>
    ''' changeSuit searches this list for the entry whose suit is the same object as the chosen menu
    ''' suit.
    ''' </summary>
    Shared mNanosuits As New List(Of TSuitData)
    ''' <summary>
    ''' Adds iInterval on each tick and returns to 0 once it passes 1000. With an interval of 5,
    ''' that happens on the 201st tick, at 1005.
    ''' </summary>
    Shared auxTimePassed As Short = 0
    ''' <summary>
    ''' Walked backwards on each tick. A suit whose tick throws is removed from the list.
    ''' </summary>
    Shared suitList As New List(Of TNanosuit)
    ''' <summary>
    ''' stpos, stop_, DULockx and DULocky are nudged by testScreenCoords. DULockx and DULocky start
    ''' at 0.256 and 0.08.
    ''' </summary>
    Shared stpos As Double = 0
    Shared stop_ As Double = 0
    Shared DULockx As Double = 0.256
    Shared DULocky As Double = 0.08
    Shared isPlayerInsideUFO As Boolean = False
    Shared sFootmat As Short = 0
    Shared hudPos As Vector2 = New Vector2
    Shared energyBarPos As Vector2 = New Vector2
    Shared armorBarPos As Vector2 = New Vector2
    Shared sparklesFx As List(Of TFxFromSuit) = New List(Of TFxFromSuit)
    Shared DoHookedToPed_charges As New List(Of THookedPed)
    Shared lastWeaponObj As Weapon = Nothing
    Shared suitSound As SoundPlayer = Nothing


#Region "helper methods"

    ''' <summary>
    ''' Polls at most once per second. When the ini's menu/display entry holds this script's name,
    ''' the entry is cleared first so the request is handled only once. The options menu is then
    ''' closed and the main menu is reopened by calling closeMenu and then showMenu.
    ''' </summary>
    Private Sub handleMenu()
        Dim ts As TimeSpan = Now.Subtract(lastTimeChecked)
        If ts.TotalMilliseconds > 1000 Then
            lastTimeChecked = Now
            If (iniManager.settingsGetString("menu", "display", "", True) = THelper.getScriptname()) Then
                iniManager.WriteINI("menu", "display", "")

                If mOptMenu IsNot Nothing Then
                    mOptMenu.closeMenu()
                End If

                If mMenu IsNot Nothing Then
                    mMenu.closeMenu()
                    mMenu.showMenu()
                End If
            End If
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Only sets the tick interval and the start time. The real setup waits for ScriptSetup on the
    ''' first ticks.
    ''' </summary>
    Public Sub New()
        Me.Interval = iInterval
        initialized = True
        scriptStartTime = Now
    End Sub


    '========== init stuff =============
    Private Function ScriptSetup() As Boolean
        ' Returns False for the first 200 ms after construction, so Tick skips all of its work.
        ' After that the block runs once, and every later call returns True at once.
        If initialized = True Then
            Dim ts As TimeSpan = Now.Subtract(scriptStartTime)
            If ts.TotalMilliseconds < 200 Then
                Return False
            End If

            ' Cleared before any loading takes place, so an exception thrown later in this block
            ' does not cause setup to run again on the next tick.
            initialized = False

            rnd = New Random(Now.Millisecond)
            iniManager = New CustomIniFile(".\scripts\FenvoVia.ini")
            hkShowMenu = iniManager.settingsGetKey("hkShowMenu", "hotkeys", hkShowMenu, True)
            hkShowMenuKeyTwo = iniManager.settingsGetKey("hkShowMenuKeyTwo", "hotkeys", hkShowMenuKeyTwo, True)

            'write .qualanix
            Dim swN As New IO.StreamWriter(".\Scripts\" + THelper.getScriptname() + ".qualanix")
            ' The file is named after the script, with a .qualanix extension, and holds only
            ' scriptFullName. An existing file with that name is overwritten.
            swN.Write(scriptFullName)
            swN.Close()
            swN.Dispose()

            iniFile = New CustomIniFile("")
            ' The return value is thrown away, so the only effect of this read is the call on the
            ' ini.
            iniFile.settingsGetString("help", "hotkeys", "http://modscripts.example/how-to-customize-keyboard-controls.html", True)
            ' Each screen coefficient is read with the helper's current value as its default, so a
            ' missing key leaves that value unchanged.
            THelper.setScreenHeightCoef(iniFile.settingsGetDouble("screenHeightCoef", "screenFix", THelper.getScreenHeightCoef(), True))
            THelper.setScreenWidthCoef(iniFile.settingsGetDouble("screenWidthCoef", "screenFix", THelper.getScreenwidthCoef(), True))
            THelper.setbUseCustomScreenCoef(iniFile.settingsGetString("bUseCustomScreenCoef", "screenFix", "0", True) = "1")
            ' Enabled only when the value is exactly "1". Any other text turns the script off.
            bEnabled = (iniFile.settingsGetString("bEnabled", "general", "1", True) = "1")

            mSuits = New TSuitClass()
            mSuits.loadsuits(scriptHelperFolder + "Suits\", "suit_*.ini")
            ' For each suit file, reads its version (default 1) and builds a TSuitData. An
            ' exception is shown as a notification, and the loop moves on to the next suit.
            For Each suit As TSuitClass.TSuit In mSuits.suitList
                Dim suitIni As CustomIniFile = New CustomIniFile(suit.fileName)
                Try
                    Dim nanosuit As TSuitData = New TSuitData(suit, CShort(suitIni.settingsGetInt32("version", "general", 1, True)))
                Catch ex As Exception
                    UI.Notify("Error loading suits: " & ex.Message)
                End Try
            Next

            mMenu = New TMenu(scriptFullName + scriptVersion)
            mMenu.addItem("bEnabled", "Enabled: ", CStr(bEnabled), -1)
            For Each suit As TSuitClass.TSuit In mSuits.suitList
                ' The item name is "suit_" plus the suit's index, and obj holds the suit itself.
                ' menuKeyPressedAction passes that object to changeSuit.
                mMenu.addItem("suit_" + CStr(mSuits.suitList.IndexOf(suit)), "Equip suit " + suit.displayName, "", -1).obj = suit
            Next
            mMenu.addItem("noSuit", "Remove suit/powers", "", -1)
            mMenu.addItem("options", "Options", "", -1)
            mMenu.addItem("close", "Close", "", -1)

            ' Both ids are read with their current values as defaults.
            hkActivateSuitPowers = iniFile.settingsGetInt32("btShowPowersSelectorSuitV1", "general", hkActivateSuitPowers, True)
            hkActivateSuitPowersSuitV2 = iniFile.settingsGetInt32("btShowPowersSelectorV2", "general", hkActivateSuitPowersSuitV2, True)

            mOptMenu = New TMenu(scriptFullName + " - Options")
            ' The displayed value is "True" only while the id equals its default, 51 here and 186
            ' in the next item.
            mOptMenu.addItem("btShowPowersSelector", "Use E instead of middle mouse button for power selection (suits v1): ", CStr(hkActivateSuitPowers = 51), -1)
            mOptMenu.addItem("btShowPowersSelectorV2", "Use X instead of middle mouse button for power selection (suits v2): ", CStr(hkActivateSuitPowersSuitV2 = 186), -1)
            mOptMenu.addItem("close", "Close", "", -1)
            mOptMenu.width = 0.3

            requestPtfxAssets()
            requestAnimDicts()

            stunGunHash = THelper.getHashKey("WEAPON_STUNGUN")
            ' The stun gun weapon asset is requested only if it is not loaded yet. It is requested
            ' twice, with the last argument 0 and then 1.
            If Not [Function].Call(Of Boolean)(Hash.HAS_WEAPON_ASSET_LOADED, stunGunHash) Then
                [Function].Call(Hash.REQUEST_WEAPON_ASSET, stunGunHash, 31, 0)
                [Function].Call(Hash.REQUEST_WEAPON_ASSET, stunGunHash, 31, 1)
            End If
        End If

        Return True
    End Function

    Private Sub requestPtfxAssets()
        THelper.ptfx_requestAsset("core")
        THelper.ptfx_requestAsset("cut_jh_trev")
    End Sub

    Private Sub requestAnimDicts()
        THelper.anim_requestDict("weapons@first_person@aim_rng@generic@projectile@grenade_str", True, False)
        THelper.anim_requestDict("melee@unarmed@streamed_core", True, False)
        THelper.anim_requestDict("mp_common_heist", True, False)
        THelper.anim_requestDict("oddjobs@suicide", True, False)
        THelper.anim_requestDict("move_fall", True, False)
        THelper.anim_requestDict("move_jump", True, False)
        THelper.anim_requestDict("move_m@generic", True, False)
        THelper.anim_requestDict("melee@unarmed@streamed_core", True, False)
        THelper.anim_requestDict("move_action@generic@core", False, True)
        THelper.anim_requestDict("combat@aim_turns@pistol", True, False)
        THelper.anim_requestDict("MOVE_P_M_ONE_BRIEFCASE", False, True)
        THelper.anim_requestDict("move_crouch_proto", True, False)
        THelper.anim_requestDict("swimming@swim", True, False)
        THelper.anim_requestDict("melee@small_wpn@streamed_core", True, False)
    End Sub

    ''' <summary>
    ''' The order of the steps matters. The hotkey pair closes both menus even while text input is
    ''' in progress. After that, keys are ignored during text input, so typed characters are not
    ''' treated as navigation. Back leaves the options menu for the main menu. The options menu gets
    ''' the key only when the main menu's keyDown did not return selectItem.
    ''' </summary>
    Private Sub menuKeyPressedAction(key As Keys)
        If (key = hkShowMenu) Then
            ' If no second key is set, the first key alone calls closeAllMenus.
            If (hkShowMenuKeyTwo = Keys.None OrElse THelper._iskeyPressed(hkShowMenuKeyTwo)) Then
                closeAllMenus()
                Return
            End If
        End If

        If (mMenu.userInputInProgress() OrElse mOptMenu.userInputInProgress()) Then
            Return
        End If

        If (key = Keys.Back) Then
            If (mOptMenu.bMenuOn) Then
                mOptMenu.closeMenu()
                mMenu.showMenu()
                Return
            End If
        End If


        If (mMenu.keyDown(key) = TMenu.menuResult.selectItem) Then
            If mMenu.selectedItem().name = "close" Then
                mMenu.closeMenu()
                Return
            End If

            If mMenu.selectedItem().name.StartsWith("suit_") Then
                changeSuit(CType(mMenu.selectedItem().obj, TSuitClass.TSuit), False)
                Return
            End If

            ' Acts only while a suit is worn. Passing Nothing with forceRemove False makes
            ' changeSuit take its removal branch.
            If mMenu.selectedItem().name.StartsWith("noSuit") Then
                If (Not playerSuit Is Nothing) Then
                    changeSuit(Nothing, False)
                Else
                    GTA.UI.ShowSubtitle("No suit equipped", 3000)
                End If
                Return
            End If

            ' Flips bEnabled, saves it, and refreshes the item's displayed value.
            If mMenu.selectedItem().name = "bEnabled" Then
                toggleenabled()
                mMenu.selectedItem().value = CStr(bEnabled)
                Return
            End If

            If mMenu.selectedItem().name = "options" Then
                mMenu.closeMenu()
                mOptMenu.showMenu()
                Return
            End If
        ElseIf mOptMenu.keyDown(key) = TMenu.menuResult.selectItem Then
            If mOptMenu.selectedItem().name = "close" Then
                mOptMenu.closeMenu()
                mMenu.showMenu()
                Return
            End If

            ' Toggles between 19 and 51 and saves the new id. For example, 51 becomes 19, "19" is
            ' written to the ini, and the item shows "False".
            If mOptMenu.selectedItem().name = "btShowPowersSelector" Then
                If hkActivateSuitPowers = 19 Then
                    hkActivateSuitPowers = 51
                Else
                    hkActivateSuitPowers = 19
                End If
                iniFile.WriteINI("btShowPowersSelectorSuitV1", "general", CStr(hkActivateSuitPowers))

                mOptMenu.selectedItem().value = CStr(hkActivateSuitPowers = 51)
                Return
            End If

            If mOptMenu.selectedItem().name = "btShowPowersSelectorV2" Then
                If hkActivateSuitPowersSuitV2 = 19 Then
                    hkActivateSuitPowersSuitV2 = 186
                Else
                    hkActivateSuitPowersSuitV2 = 19
                End If
                iniFile.WriteINI("btShowPowersSelectorV2", "general", CStr(hkActivateSuitPowersSuitV2))

                mOptMenu.selectedItem().value = CStr(hkActivateSuitPowersSuitV2 = 186)
                Return
            End If
        End If
    End Sub
    Private Sub closeAllMenus()
        mOptMenu.closeMenu()
        mMenu.closeMenu()
    End Sub

    ''' <summary>
    ''' Keys.None is ignored. The menu always sees the key first. A key that is also a suit hotkey
    ''' is then still used to equip that suit, but only while the script is enabled.
    ''' </summary>
    Private Sub onKeyDownForMenu(key As Keys)
        If (key = Keys.None) Then
            Return
        End If

        menuKeyPressedAction(key)


        If Not bEnabled Then
            Return
        End If

        Dim hotkeySuit As TSuitClass.TSuit = mSuits.getSuitForHotkey(key)
        If hotkeySuit IsNot Nothing Then changeSuit(hotkeySuit, False)
    End Sub

    ''' <summary>
    ''' The screen fades out for 100 ms, followed by a 200 ms wait. Per-suit state is then cleared.
    ''' If a suit is worn and either a new suit is given or forceRemove is set, the suit is removed,
    ''' the old model, weapons and clothes are restored, and the equip branch below then runs. If no
    ''' suit is worn, the equip branch runs directly. If a suit is worn and newSuit is Nothing
    ''' without forceRemove, the Else branch only removes it.
    ''' </summary>
    Private Sub changeSuit(newSuit As TSuitClass.TSuit, Optional forceRemove As Boolean = False)
        Const Fade1s As Integer = 100
        GTA.Game.FadeScreenOut(Fade1s)
        Wait(Fade1s * 2)
        'try to limit the ammount of crashes

        Try
            suitEffects.Clear()
            suitAction1 = Nothing
            suitAction3 = Nothing
            suitAction5 = Nothing
            suitAction4 = Nothing
            suitAction2 = Nothing
            savedWeapons.Clear()
            suitObjs.Clear()

            powers_setAllOfNone()

            If (Not playerSuit Is Nothing) AndAlso ((Not newSuit Is Nothing) OrElse forceRemove) Then
                playerSuit.remove()
                playerSuit = Nothing

                ' The model is changed only when it differs. The 500 ms pause comes after the
                ' model change and before weapons and clothes are restored for the model now in
                ' use.
                If GTA.Game.Player.Character.Model.Hash <> myMultiPlayerModel.Hash Then GTA.Game.Player.ChangeModel(myMultiPlayerModel)
                Wait(500)
                THelper.restorePedWeapons(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)
                THelper.restoreUserClothes(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)
            End If

            If (playerSuit Is Nothing) Then
                GTA.UI.ShowSubtitle("", 100)

                ' With a new suit, its TSuitData must be found in mNanosuits. With Nothing, for
                ' example when forceRemove is set without a new suit, an empty TSuitData of
                ' version 1 is used instead.
                If (Not newSuit Is Nothing) Then
                    playerSuitData = Nothing
                    For Each crNt As TSuitData In mNanosuits
                        If (crNt.suit Is newSuit) Then
                            playerSuitData = crNt
                            Exit For
                        End If
                    Next

                    If (playerSuitData Is Nothing) Then
                        GTA.UI.ShowSubtitle("Error locating the suit config :(", 5000)
                        ' Leaves the Try block with no suit created. The fade-in below still runs.
                        Exit Try
                    End If
                Else
                    playerSuitData = New TSuitData(Nothing, 1)
                End If



                ' Captured after any earlier restore, so it is the player's non-suit model.
                ' Clothes and weapons are saved under its hash.
                myMultiPlayerModel = GTA.Game.Player.Character.Model
                THelper.saveUserClothes(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)
                THelper.saveUserWeapons(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)

                ' The model is changed only when the suit names a non-blank model. Otherwise the
                ' suit is applied to the current model.
                If (Not newSuit Is Nothing) AndAlso newSuit.sModel.Trim() <> "" Then
                    GTA.Game.Player.ChangeModel(newSuit.mModel)
                End If

                playerSuit = New TNanosuit(GTA.Game.Player.Character, playerSuitData)
                Wait(500)

                ' Weapons are restored from the entry saved under the pre-suit model's hash, so
                ' they carry over to the suit model.
                THelper.restorePedWeapons(GTA.Game.Player.Character, myMultiPlayerModel.Hash)
            Else
                playerSuit.remove()
                playerSuit = Nothing


                If GTA.Game.Player.Character.Model.Hash <> myMultiPlayerModel.Hash Then GTA.Game.Player.ChangeModel(myMultiPlayerModel)
                Wait(500)
                THelper.restorePedWeapons(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)
                THelper.restoreUserClothes(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)
            End If
        Catch e As Exception
            GTA.UI.ShowSubtitle("Error changing suit: " + e.Message, 10000)
        End Try

        GTA.Game.FadeScreenIn(Fade1s)

    End Sub


    ''' <summary>
    ''' Flips the shared flag and saves it at once, so the setting persists.
    ''' </summary>
    Private Sub toggleenabled()
        bEnabled = Not bEnabled

        iniFile.WriteINIBool("bEnabled", "general", bEnabled)
    End Sub

    ''' <summary>
    ''' Flips the components in the list one by one and stops at the first whose state really
    ''' changed. It returns False only if none changed, meaning the current weapon has none of them.
    ''' </summary>
    Private Function toggleWeaponComponent(compList As List(Of Double)) As Boolean
        Dim p As Ped = GTA.Game.Player.Character

        Dim changed As Boolean = False
        For Each compHash As Double In compList
            ' The state is captured before SetComponent. A component the weapon cannot take leaves
            ' its state unchanged, so the loop moves on to the next hash. For example, with the
            ' list [a, b], if a is unsupported and b toggles, the function stops at b.
            Dim wasActive As Boolean = p.Weapons.Current.IsComponentActive(CType(CUInt(compHash), WeaponComponent))
            p.Weapons.Current.SetComponent(CType(CUInt(compHash), WeaponComponent), Not p.Weapons.Current.IsComponentActive(CType(CUInt(compHash), WeaponComponent)))

            If (wasActive <> p.Weapons.Current.IsComponentActive(CType(CUInt(compHash), WeaponComponent))) Then
                changed = True
                Exit For
            End If
        Next

        If Not changed Then
            UI.ShowSubtitle("This weapon don't have this component")
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' Forwards every form key press to the menu and hotkey handling.
    ''' </summary>
    Private Sub Crysis_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        onKeyDownForMenu(e.KeyCode)
    End Sub

    ''' <summary>
    ''' Stealth is shown as "Cloak". Any mode not listed returns Nothing.
    ''' </summary>
    Public Shared Function getModeStr(pMode As TNanosuitMode) As String
        If (pMode = TNanosuitMode.none) Then
            Return "None"
        End If
        If (pMode = TNanosuitMode.armor) Then
            Return "Armor"
        End If
        If (pMode = TNanosuitMode.speed) Then
            Return "Speed"
        End If
        If (pMode = TNanosuitMode.strength) Then
            Return "Strength"
        End If
        If (pMode = TNanosuitMode.stealth) Then
            Return "Cloak"
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' A calibration helper. Holding X, Y, W or H nudges stpos, stop_, DULockx or DULocky by one
    ''' step per tick. The step is 0.001, or 0.00025 with Control (checked first, so it wins over
    ''' Space), or 0.002 with Space. Shift subtracts instead of adding. For example, holding W for
    ''' 10 ticks moves DULockx from 0.256 to 0.266.
    ''' </summary>
    Private Sub testScreenCoords()
        Dim factor As Double = 0.001
        Dim textColor As Color

        If (THelper._iskeyPressed(Keys.ControlKey)) Then
            factor = 0.00025
        ElseIf (THelper._iskeyPressed(Keys.Space)) Then
            factor = 0.002
        End If

        If (THelper._iskeyPressed(Keys.X)) Then
            If (THelper._iskeyPressed(Keys.ShiftKey)) Then
                stpos = stpos - factor
            Else
                stpos = stpos + factor
            End If
        End If

        If (THelper._iskeyPressed(Keys.Y)) Then
            If (THelper._iskeyPressed(Keys.ShiftKey)) Then
                stop_ = stop_ - factor
            Else
                stop_ = stop_ + factor
            End If
        End If
        If (THelper._iskeyPressed(Keys.W)) Then
            If (THelper._iskeyPressed(Keys.ShiftKey)) Then
                DULockx = DULockx - factor
            Else
                DULockx = DULockx + factor
            End If
        End If
        If (THelper._iskeyPressed(Keys.H)) Then
            If (THelper._iskeyPressed(Keys.ShiftKey)) Then
                DULocky = DULocky - factor
            Else
                DULocky = DULocky + factor
            End If
        End If

        ' Logs the four values, then waits one second so that holding C does not log on every
        ' tick.
        If (THelper._iskeyPressed(Keys.C)) Then
            THelper.logMsg(vbCrLf & "X " & stpos & vbCrLf & "Y " & stop_ & vbCrLf & "W " & DULockx & vbCrLf & "H " & DULocky & vbCrLf & "fim", True, True, True, "", 0)
            Wait(1000)
        End If

        TMenu.drawText("X " & stpos & vbCrLf & "Y " & stop_ & vbCrLf & "W " & DULockx & vbCrLf & "H " & DULocky & vbCrLf & "X, Y, W, H, Contrl = Slow, Shift = Reduce, Space = Fast", 0.2, 0.5, textColor, False, True, 0.3, 0)
    End Sub

    ''' <summary>
    ''' Nothing runs until ScriptSetup returns True. The menus are processed and drawn even when the
    ''' script is disabled. Only the helper ticks, suit ticks and effects depend on bEnabled.
    ''' </summary>
    Private Sub Crysis_Tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If Not ScriptSetup() Then Return

        tickPrepare()
        handleMenu()

        usingGamepad = THelper.usingController()
        ' On a controller, the show-menu button closes the menus. Otherwise, the select button is
        ' sent through onKeyDownForMenu as an Enter key.
        If usingGamepad Then
            If THelper.control_showMenuPressed() Then
                closeAllMenus()
            Else
                If THelper.control_selectMenuItemPressed() Then
                    onKeyDownForMenu(Keys.Enter)
                End If
            End If
        End If

        mMenu.menuTick()
        mOptMenu.menuTick()
        If Not bEnabled Then Return
        THelper.update3DSoundPos()
        THelper.helper_tick()
        THelper.avoidRagdollTick()

        auxTimePassed = auxTimePassed + iInterval
        ' Wraps the counter once a second, as the existing note says, which keeps the Short
        ' counter far from its limit.
        If auxTimePassed > 1000 Then auxTimePassed = 0 'reset once a sec


        Dim c As Integer = suitList.Count - 1
        ' The list is walked from the end, so RemoveAt on a failing suit does not shift items that
        ' have not been visited yet.
        While (c >= 0)
            Try
                suitList(c).tick()
            Catch ex As Exception
                suitList.RemoveAt(c)
            End Try
            c = c - 1
        End While

        fxStuff_tick()
        suitTick()

        ' Detects a respawn: the player was dead on the previous tick and is alive now. Any worn
        ' suit is removed and camera controls are turned back on.
        If hasPlayerDied AndAlso Not GTA.Game.Player.Character.IsDead Then
            If Not playerSuit Is Nothing Then
                changeSuit(Nothing, False)

                THelper.toggleCameraControls(True)
            End If
        End If
        ' Updated after the check so that the next tick compares against this tick's state.
        hasPlayerDied = GTA.Game.Player.Character.IsDead

    End Sub


End Class
