' Declares the suit's enums and two nested helpers. v2Item.tick runs once per frame. It advances a
' spinner angle and draws the menu chrome for the suit version in playerSuitData. It then lays out
' one row per entry in itens, hit-tests the mouse against each row, and leaves the hover and click
' results in itemIndex, itemIndexSelected, rotoItemIndex and bItemChanged for other code to read.
' Drawing order comes from menuLayer, which tick advances as it draws, while counterFire keeps at
' most one ammo snapshot per weapon hash in ammoCounters so callers can tell when a weapon's ammo
' went up.
Imports System.Drawing
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class CrysisNanosuit
    Inherits Script


    Enum TWeaponCompTtype
        none
        sights
        tactical
        flash
        silencer
    End Enum

    Enum TNanosuitMode
        none
        armor
        speed
        strength
        stealth
    End Enum

    Enum TShootMode
        normal
        singleShot
        burstShot
        tactical
    End Enum


    Partial Private Class v2Item
        ''' <summary>
        ''' pMousePos must be in the same screen units as pos and size, because the hit test
        ''' subtracts them directly.
        ''' </summary>
        Public Sub tick(pMousePos As Vector2)
            Dim txtPos As Vector2
            ' The angle grows by 0.1 per tick and wraps by Mod once it passes 360, so 360.05
            ' becomes 0.05.
            spinAngle += 0.1
            If spinAngle > 360 Then
                spinAngle = spinAngle Mod 360
            End If


            ' This is both the row hit box and the row texture size: with size (0.2, 0.4) a row is
            ' 0.426 wide and 0.1 high.
            Dim itmSize As New Vector2(size.X * 2.13, size.Y * 0.25)
            Dim sTitleNamImg As String = "weapon_comp"
            ' Versions above 1 use v2 art: two title layers, the second named with sTitleImg, and
            ' an icon chosen by id whose vertical offset grows with the item count.
            If playerSuitData.version > 1 Then
                sTitleNamImg = "v2\wc"

                ' titulo imagem
                THelper.drawTextureAux(soundsPath + "hud\" & sTitleNamImg & "_title.png", pos + New Vector2(0.072, 0.005), itmSize, 0, Color.FromArgb(195, 82, 101, 82), 100, menuLayer, 0, 1, txtPos)

                THelper.drawTextureAux(soundsPath + "hud\" & sTitleNamImg & sTitleImg & "_title.png", pos + New Vector2(0.072, 0.005), itmSize, 0, Color.FromArgb(255, 180, 240, 209), 100, menuLayer, 0, 1, txtPos)

                'icone
                THelper.drawTextureAux(soundsPath + "hud\v2\wc_n" & id & ".png", pos + New Vector2(0.154, 0.01 * itens.Count * 0.5), itmSize + New Vector2(0.05399, 0.03), 0, Color.FromArgb(255, 180, 240, 209), 100, menuLayer, 0, 1, txtPos)

                menuLayer += 1

            Else 'ver 1
                'fundo
                THelper.drawTextureAux(soundsPath & "hud\" & sTitleNamImg & "_backg.png", pos, size, 0, Color.FromArgb(150, 182, 242, 230), 100, menuLayer, 0, 1, txtPos)

                menuLayer += 1

                'Spin loading
                THelper.drawTextureAuxSpin(soundsPath & "hud\weapon_comp_spin.png", pos - spinOffset, New Vector2(0.054, 0.054), spinAngle, Color.FromArgb(200, 151, 198, 204), 100, menuLayer, 0, 1, txtPos)
                menuLayer += 1


            End If


            ' The divisor is clamped to at least 2, so an empty or one-item list cannot divide by
            ' zero. With size.Y = 0.4 and 5 items this gives 0.04; with 1 item it gives 0.1.
            Dim firstRowY As Double = size.Y / Max(2, itens.Count) * 0.5
            Dim fHead As Double = 0
            ' -1 means no row is under the mouse this tick; only a hovered row overwrites it.
            itemIndex = -1
            For iItem As Short = 0 To itens.Count - 1
                Dim itemPos As Vector2 = pos

                If playerSuitData.version = 1 Then
                    ' Rows step 0.037 apart in version 1 and 0.03 otherwise, starting firstRowY
                    ' below pos and shifted 0.072 right.
                    itemPos += New Vector2(0.072, iItem * 0.037 + firstRowY)
                Else
                    itemPos += New Vector2(0.072, iItem * 0.03 + firstRowY)
                End If

                Dim mouseDelta As Vector2 = pMousePos - itemPos
                ' The bounds are strict, so a mouse exactly on a row edge hits nothing.
                If mouseDelta.X > 0 AndAlso mouseDelta.X < itmSize.X AndAlso mouseDelta.Y > 0 AndAlso mouseDelta.Y < itmSize.Y Then
                    ' hoverIndex is not reset when the mouse leaves, so returning to the same row
                    ' does not flash again; only moving to a different row restarts the flash.
                    If hoverIndex <> iItem Then
                        hoverIndex = iItem
                        hoverFlash = 1
                    End If

                    itemIndex = iItem
                    ' A selection needs bMenuClick as well as hover. bItemChanged is never cleared here,
                    ' so whoever reads it must reset it.
                    If bMenuClick Then
                        If itemIndexSelected <> iItem Then
                            ' rotoItemIndex keeps the previous selection, so readers of
                            ' bItemChanged can see what was replaced.
                            rotoItemIndex = itemIndexSelected
                            itemIndexSelected = iItem
                            bItemChanged = True
                        End If
                    End If
                End If

                ' Version 2 replaces this colour further down, so only version 1 draws with it and
                ' with its flash.
                Dim rowColor As System.Drawing.Color = Color.FromArgb(100, 99, 130, 133)
                If itemIndex = iItem Then
                    rowColor = Color.FromArgb(100, 145, 141, 116)
                    ' The flash blends the hovered colour toward white and fades by 0.045 per
                    ' tick. After the first tick hoverFlash is 0.955, so red becomes 145 + 110 *
                    ' 0.955 ≈ 250, and the blend stops after about 23 ticks.
                    If hoverFlash > 0 Then
                        hoverFlash -= 0.045
                        rowColor = Color.FromArgb(100, rowColor.R + (255 - rowColor.R) * hoverFlash, rowColor.G + (255 - rowColor.G) * hoverFlash, rowColor.B + (255 - rowColor.B) * hoverFlash)
                    End If
                End If

                'barra + bg

                If playerSuitData.version = 1 Then
                    THelper.drawTextureAux(soundsPath & "hud\weapon_comp_item.png", itemPos, itmSize, 0, rowColor, 100, menuLayer, 0, 1, txtPos)
                    menuLayer += 1
                End If

                If playerSuitData.version = 1 Then

                    If itemIndexSelected = iItem Then
                        ' bg item selecionado
                        THelper.drawTextureAux(soundsPath & "hud\weapon_comp_itemSelBar.png", itemPos, itmSize, 0, Color.FromArgb(150, 252, 254, 144), 100, menuLayer, 0, 1, txtPos)
                        menuLayer += 1

                        Dim rowPoint As New Vector3(itemPos.X, itemPos.Y, 0)
                        Dim originPoint As New Vector3(pos.X, pos.Y, 0)
                        ' The indicator angle comes from the direction from pos to the selected
                        ' row. fHead stays 0 when no row is selected, and it is only computed in
                        ' version 1.
                        fHead = (THelper.directionToHeading(Vector3.Normalize(rowPoint - originPoint)) + 52) / 3

                    End If

                    'imagem (icone)

                    THelper.drawTextureAux(soundsPath + "hud\" & itens(iItem) & ".png", itemPos, itmSize, 0, Color.FromArgb(255, 255, 255, 255), 100, menuLayer, 0, 1, txtPos)
                Else

                    ' Version 2 has three row shades, where selected beats hovered and hovered
                    ' beats plain.
                    If itemIndexSelected = iItem Then
                        rowColor = Color.FromArgb(190, 118, 164, 138)
                    ElseIf itemIndex = iItem Then
                        rowColor = Color.FromArgb(190, 69, 112, 92)
                    Else
                        rowColor = Color.FromArgb(190, 20, 35, 28)
                    End If

                    THelper.drawTextureAux(soundsPath + "hud\v2\wc_item.png", itemPos, itmSize, 0, rowColor, 100, menuLayer, 0, 1, txtPos)
                    menuLayer += 1
                    THelper.drawTextureAux(soundsPath + "hud\v2\" & itens(iItem) & ".png", itemPos, itmSize, 0, Color.FromArgb(255, 180, 240, 209), 100, menuLayer, 0, 1, txtPos)
                End If

                ' menuLayer is advanced after every draw, so no two textures in a tick share a value.
                menuLayer += 1
            Next

            ' Version 1 ends by drawing the indicator rotated by fHead at the spinner's position,
            ' then the id text centred in the menu area.
            If playerSuitData.version = 1 Then
                THelper.drawTextureAuxSpin(soundsPath & "hud\weapon_comp_indicator.png", pos - spinOffset, New Vector2(0.054, 0.054), fHead, Color.FromArgb(200, 202, 253, 246), 100, menuLayer, 0, 1, txtPos)
                menuLayer += 1
                TMenu.drawText(id, pos.X + size.X * 0.5 - 0.004, pos.Y + size.Y * 0.5 - 0.02, Color.White, False, True, 0.6, 4)
            End If

        End Sub

        ''' <summary>
        ''' pos is the origin for every row, spinOffset is subtracted from it to place the spinner
        ''' and indicator, and size drives row size and spacing.
        ''' </summary>
        Private pos, spinOffset, size As Vector2


        Private spinAngle As Double

        Private hoverIndex As Short
        Private hoverFlash As Double


    End Class


    ''' <summary>
    ''' Each instance is one ammo snapshot per weapon hash, kept in ammoCounters until remove is
    ''' called.
    ''' </summary>
    Private Class counterFire
        Public weaponHash As Native.WeaponHash
        Public totalAmmo As Integer
        Public bAdded As Boolean = False

        ''' <summary>
        ''' If ammoCounters already has an entry for this weapon's hash, this object is never added and
        ''' that entry keeps its ammo for ammoIncreased to compare, so bAdded stays False and callers
        ''' should check it before using this object.
        ''' </summary>
        Public Sub New(pWeapon As Weapon)
            ' The match is by hash alone, so a second Weapon object for the same weapon type is
            ' not tracked twice.
            For Each oItem As counterFire In ammoCounters
                If oItem.weaponHash = pWeapon.Hash Then
                    Exit Sub
                End If
            Next

            weaponHash = pWeapon.Hash
            totalAmmo = pWeapon.Ammo
            ammoCounters.Add(Me)
            bAdded = True
        End Sub

        ''' <summary>
        ''' pAmmo is always stored, so a drop lowers the baseline: with 30 stored, 20 returns False
        ''' and a later 30 returns True.
        ''' </summary>
        Public Function ammoIncreased(pAmmo As Integer) As Boolean
            If totalAmmo < pAmmo Then
                totalAmmo = pAmmo
                Return True
            Else
                totalAmmo = pAmmo
                Return False
            End If
        End Function

        ''' <summary>
        ''' This only changes the list; an object whose constructor left bAdded False was never
        ''' added to it.
        ''' </summary>
        Public Sub remove()
            ammoCounters.Remove(Me)
        End Sub

    End Class

End Class
