' Loads wearable suits from INI files in a folder and applies or removes them on a ped.
' TSuitClass.loadsuits reads each matching file into a TSuit, with its attachable parts, component
' variations and flags, and appends it to suitList in file order; getSuitForHotkey then looks
' suits up by key. Each TSuit keeps a back-reference to its TSuitClass and a user ped that its
' apply and remove methods act on, so user has to be set before they run. The player's model is
' recorded once in a shared field when the first suit is built, and removeSuitParts switches back
' to it. saveCfg writes a suit back in the same general/parts_N section layout that loadsuits
' reads.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class TSuitClass
    ''' <summary>
    ''' Filled by loadsuits in the order GetFiles returns the files; a suit's id and fakeHash equal
    ''' its 1-based position here.
    ''' </summary>
    Public suitList As New List(Of TSuit)

    ''' <summary>
    ''' Linear search that returns the first suit in list order whose hotkey equals pKey, or Nothing
    ''' when none does. Suits without a hotkey have Keys.None, so passing Keys.None returns the
    ''' first such suit.
    ''' </summary>
    Public Function getSuitForHotkey(pKey As Keys) As TSuit
        For Each suit As TSuit In suitList
            If suit.hotkey = pKey Then
                Return suit
            End If
        Next

        Return Nothing
    End Function

    Private Shared storedModel1 As Model
    Private Shared storedModel2 As Model
    Private Shared storedModel3 As Model
    ''' <summary>
    ''' Shared by every TSuitClass and TSuit. Nothing leaves it as a Model whose Hash is 0, which
    ''' the TSuit constructor uses as its "not yet recorded" test.
    ''' </summary>
    Private Shared defaultPlayerModel As Model = Nothing

    ''' <summary>
    ''' Errors for a single file are reported and that file is skipped, while errors outside the
    ''' per-file loop, such as failing to create the folder, end the whole load. Suits are appended
    ''' to suitList without clearing it first.
    ''' </summary>
    Public Sub loadsuits(sFolder As String, sFileNamePattern As String)
        Try
            'check for missing suit directory
            If Not IO.Directory.Exists(sFolder) Then
                IO.Directory.CreateDirectory(sFolder)
            End If

            'check for default suit file
            Dim di As New IO.DirectoryInfo(sFolder)

            ' When no file matches, one default suit file is written so the loop below always has
            ' something to read.
            If di.GetFiles(sFileNamePattern).Count = 0 Then
                ' The pattern's "*" is replaced and the result is appended directly to sFolder, so
                ' sFolder needs a trailing separator. For example, "suits\" with "*.ini" gives
                ' "suits\0default.ini".
                Dim sFilename As String = sFolder & sFileNamePattern.Replace("*", "0default")
                Dim sWriter As New IO.StreamWriter(sFilename)
                sWriter.Write("[general]")
                sWriter.Close()
                sWriter.Dispose()
                Dim default_config = New CustomIniFile(sFilename)
                default_config.settingsGetString("name", "general", "Default_1", True)
                default_config.settingsGetString("model", "general", "player", True)
                default_config.settingsGetString("hotkey", "general", "None", True)
            End If

            'load suits
            For Each finfo As IO.FileInfo In di.GetFiles(sFileNamePattern)
                Try
                    Dim suit_config = New CustomIniFile(finfo.FullName)
                    Dim suitModel = suit_config.settingsGetString("model", "general", "", True)
                    ' "player" and an empty value both mean the suit keeps the player's own model.
                    If suitModel = "player" Then suitModel = ""
                    ' Count + 1 is taken before the Add below, so the first suit loaded gets id 1,
                    ' fakeHash 1 and, if unnamed, "Unnamed suit 1".
                    Dim newsuit As New TSuit(suitModel, suit_config.settingsGetString("name", "general", "Unnamed suit " & (suitList.Count + 1), True), suitList.Count + 1)
                    newsuit.suitClass = Me
                    newsuit.fakeHash = suitList.Count + 1
                    ' The suit is added before its remaining settings are read, so an exception
                    ' further down leaves a partly filled suit in suitList.
                    suitList.Add(newsuit)
                    newsuit.fileName = finfo.FullName
                    newsuit.bDisableFirstPerson = (suit_config.settingsGetString("bDisableFirstPerson", "general", "1", True) = "1")
                    newsuit.bSetDefaultComponentVariation = (suit_config.settingsGetString("bSetDefaultComponentVariation", "general", "0", True) = "1")
                    ' The current hotkey, Keys.None from the constructor, is passed as the
                    ' default.
                    newsuit.hotkey = suit_config.settingsGetKey("hotkey", "general", newsuit.hotkey, True)

                    Dim iCounter As Int16 = 1
                    ' Reads parts_1, parts_2 and so on, and stops at the first section whose model
                    ' is empty, so any parts after a gap in the numbering are not loaded.
                    While suit_config.settingsGetString("model", "parts_" & iCounter, "", True) <> ""
                        newsuit.addSuitPart(suit_config.settingsGetString("model", "parts_" & iCounter, "", True), suit_config.settingsGetInt32("boneID", "parts_" & iCounter, 0, True), New Vector3(suit_config.settingsGetDouble("pos_offset_x", "parts_" & iCounter, 0, True), suit_config.settingsGetDouble("pos_offset_y", "parts_" & iCounter, 0, True), suit_config.settingsGetDouble("pos_offset_z", "parts_" & iCounter, 0, True)), New Vector3(suit_config.settingsGetDouble("rot_offset_x", "parts_" & iCounter, 0, True), suit_config.settingsGetDouble("rot_offset_y", "parts_" & iCounter, 0, True), suit_config.settingsGetDouble("rot_offset_z", "parts_" & iCounter, 0, True)))
                        ' addSuitPart has just appended the part, so Count - 1 is the part being
                        ' read.
                        newsuit.suitParts(newsuit.suitParts.Count - 1).bHideInFirstPerson = (suit_config.settingsGetString("bHideInFirstPerson", "parts_" & iCounter, "0", True) = "1")
                        newsuit.suitParts(newsuit.suitParts.Count - 1).sName = suit_config.settingsGetString("name", "parts_" & iCounter, "", True)
                        iCounter += 1
                    End While

                    ' True only when the file has no parts_1 model. Each parts_1 key is then read
                    ' once with its default and the results are thrown away.
                    If iCounter = 1 AndAlso suit_config.settingsGetString("model", "parts_" & iCounter, "", True) = "" Then
                        suit_config.settingsGetString("model", "parts_" & iCounter, "", True)
                        suit_config.settingsGetInt32("boneID", "parts_" & iCounter, 0, True)
                        suit_config.settingsGetDouble("pos_offset_x", "parts_" & iCounter, 0, True)
                        suit_config.settingsGetDouble("pos_offset_y", "parts_" & iCounter, 0, True)
                        suit_config.settingsGetDouble("pos_offset_z", "parts_" & iCounter, 0, True)
                        suit_config.settingsGetDouble("rot_offset_x", "parts_" & iCounter, 0, True)
                        suit_config.settingsGetDouble("rot_offset_y", "parts_" & iCounter, 0, True)
                        suit_config.settingsGetDouble("rot_offset_z", "parts_" & iCounter, 0, True)
                        suit_config.settingsGetString("bHideInFirstPerson", "parts_" & iCounter, "0", True)
                        suit_config.settingsGetString("name", "parts_" & iCounter, "", True)
                    End If

                    newsuit.bHidePlayerChar = (suit_config.settingsGetString("bHidePlayerChar", "general", "0", True) = "1")

                    iCounter = 1
                    Dim newcompvar As TSuit.TComponentVariation
                    ' Component variations use the same numbering as parts: compvar_1 upward until
                    ' the first empty component.
                    While suit_config.settingsGetString("component", "compvar_" & iCounter, "", True) <> ""
                        newcompvar = New TSuit.TComponentVariation(suit_config.settingsGetInt32("component", "compvar_" & iCounter, 0, True), suit_config.settingsGetInt32("variation", "compvar_" & iCounter, 0, True), suit_config.settingsGetInt32("textureIndex", "compvar_" & iCounter, 0, True))
                        newsuit.compVarList.Add(newcompvar)
                        iCounter += 1
                    End While

                    ' Same as the parts case: runs only when there is no compvar_1, and the
                    ' returned values are unused.
                    If iCounter = 1 AndAlso suit_config.settingsGetString("component", "compvar_" & iCounter, "", True) = "" Then
                        suit_config.settingsGetInt32("component", "compvar_" & iCounter, 0, True)
                        suit_config.settingsGetInt32("variation", "compvar_" & iCounter, 0, True)
                        suit_config.settingsGetInt32("textureIndex", "compvar_" & iCounter, 0, True)
                    End If
                Catch ex As Exception
                    UI.Notify("Error loading suits: " & ex.Message)
                    UI.ShowSubtitle("Error loading suits: " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            UI.Notify("Error loading suits: " & ex.Message)
            UI.ShowSubtitle("Error loading suits: " & ex.Message)
        End Try
    End Sub

    Partial Public Class TSuit
        Public mModel As Model
        Public sModel As String
        Public fakeHash As Integer
        Public displayName As String
        Public bResetCompVariation As Boolean
        Public compVarList As New List(Of TComponentVariation)
        Public user As Ped
        Public bDisableFirstPerson As Boolean
        Public hotkey As Keys
        Public bSetDefaultComponentVariation As Boolean
        Public suitClass As TSuitClass
        Public suitParts As New List(Of TSuitPart)
        Public bHidePlayerChar As Boolean
        Public id As Integer
        Public fileName As String

        ''' <summary>
        ''' An empty model keeps the player's own. The first suit made also records the player's
        ''' model at load time, which removeSuitParts switches back to.
        ''' </summary>
        Public Sub New(pModel As String, pDisplayName As String, pId As Integer)
            sModel = pModel
            If sModel <> "" Then mModel = New Model(sModel)
            displayName = pDisplayName
            id = pId
            hotkey = Keys.None
            If defaultPlayerModel.Hash = 0 Then defaultPlayerModel = Game.Player.Character.Model
        End Sub

        ''' <summary>
        ''' Does nothing when no variations are listed. Otherwise it first applies the optional
        ''' default variation and then sets each entry that the game reports as valid. Invalid
        ''' entries are logged with their 1-based position, so the rest still get applied.
        ''' </summary>
        Public Sub setCompVar()
            If compVarList.Count > 0 Then
                resetCompVar()

                For Each cv As TComponentVariation In compVarList
                    If [Function].Call(Of Boolean)(Hash.IS_PED_COMPONENT_VARIATION_VALID, user, cv.component, cv.variation, cv.textureIndex) Then
                        [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, user, cv.component, cv.variation, cv.textureIndex, 0)
                    Else
                        THelper.logMsg("Comp. var. " & compVarList.IndexOf(cv) + 1 & " invalid: " & cv.component & "  " & cv.variation & "  " & cv.textureIndex, True, True, False, "", 0)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' user is only touched when bSetDefaultComponentVariation is set.
        ''' </summary>
        Public Sub resetCompVar()
            If bSetDefaultComponentVariation Then
                [Function].Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, user)
            End If
        End Sub

        Public Function haveSuitParts() As Boolean
            Return suitParts.Count > 0
        End Function

        Public Sub addSuitPart(pModel As String, idBone As Integer, pOffset As Vector3, rOffset As Vector3)
            Dim newPart = New TSuitPart()
            newPart.sModel = pModel
            newPart.destBoneId = idBone
            newPart.posOffset = pOffset
            newPart.rotOffset = rOffset
            suitParts.Add(newPart)
        End Sub

        ''' <summary>
        ''' The optional fades wrap the model switch and part deletion, with fixed waits around each
        ''' fade.
        ''' </summary>
        Public Sub removeSuitParts(Optional bFadeScreenToBlack As Boolean = False, Optional bFadeScreenFromBlack As Boolean = False)
            If bFadeScreenToBlack Then
                Game.FadeScreenOut(100)
                Script.Wait(200)
            End If

            ' The model is only switched back when the suit's user is the current player character
            ' and is still wearing this suit's model. For a suit with no model, getModelHash
            ' returns fakeHash, and MustChangeModel is False anyway.
            If user.Handle = Game.Player.Character.Handle AndAlso user.Model.Hash = getModelHash() Then
                If MustChangeModel() Then
                    [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, defaultPlayerModel.Hash)
                    ' The wait comes before the clothes and weapons restore, which is keyed on the
                    ' hash of the model just set.
                    Script.Wait(500)
                    THelper.restoreUserClothes(Game.Player.Character, Game.Player.Character.Model.Hash)
                    THelper.restorePedWeapons(Game.Player.Character, Game.Player.Character.Model.Hash)
                End If
            End If

            Try
                For Each sp As TSuitPart In suitParts
                    ' A part that fails to detach or delete is skipped so the remaining parts are
                    ' still removed.
                    Try
                        If THelper.Exists(sp.objPart) Then
                            sp.objPart.Detach()
                            sp.objPart.IsVisible = False
                            sp.objPart.Delete()
                        End If
                    Catch
                        Continue For 'its okay to fail here; just try to continue
                    End Try
                Next
            Catch ex As Exception
                UI.ShowSubtitle("Error removing suit parts: " & ex.Message, 10000)
            End Try

            ' Undoes the hiding that keepPartsVisible applies when bHidePlayerChar is set.
            user.IsVisible = True
            user.ResetAlpha()

            If bFadeScreenFromBlack Then
                Script.Wait(200)
                Game.FadeScreenIn(100)
                Script.Wait(200)
            End If
        End Sub

        ''' <summary>
        ''' Suits without a model return fakeHash so they still get a distinct value. For example,
        ''' the third suit loaded with model "player" returns 3.
        ''' </summary>
        Public Function getModelHash() As Integer
            If sModel = "" Then
                Return fakeHash
            Else
                Return mModel.Hash
            End If
        End Function

        ''' <summary>
        ''' True when there is no model to load, or when the named model is loaded.
        ''' </summary>
        Public Function isModelLoaded() As Boolean
            Return Not (sModel <> "" AndAlso Not mModel.IsLoaded)
        End Function

        Public Function MustChangeModel() As Boolean
            Return (sModel <> "")
        End Function

        ''' <summary>
        ''' Hides the user only when bHidePlayerChar is set, then re-shows every part prop that
        ''' exists. Per-part errors are ignored.
        ''' </summary>
        Public Sub keepPartsVisible()
            If bHidePlayerChar Then
                user.IsVisible = False
                user.Alpha = 0
            End If

            For Each sp As TSuitPart In suitParts
                Try
                    If THelper.Exists(sp.objPart) Then
                        sp.objPart.IsVisible = True
                        [Function].Call(CType(&H295D82A8559F9150, Hash), sp.objPart, False)
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Reads one setting from this suit's own file, opening it fresh on every call. sDefault is
        ''' converted to the requested type, so a non-numeric default for tpInteger or tpFloat
        ''' throws. The value is returned as a string, and for tpKey that string is the key's
        ''' integer value.
        ''' </summary>
        Public Function loadCustomCFG(cfgName As String, cfgCategory As String, sDefault As String, cfgType As TConfigType) As String
            If fileName = "" Then
                Throw New Exception("Error reading custom config: ""fileName"" empty...")
            End If

            Dim custom_config = New CustomIniFile(fileName)

            If cfgType = TConfigType.tpInteger Then
                Return custom_config.settingsGetInt32(cfgName, cfgCategory, CType(sDefault, Integer), True).ToString
            ElseIf cfgType = TConfigType.tpFloat Then
                Return CStr(custom_config.settingsGetDouble(cfgName, cfgCategory, CType(sDefault, Double), True))
            ElseIf cfgType = TConfigType.tpKey Then
                Return CStr(CInt(custom_config.settingsGetKey(cfgName, cfgCategory, CType(sDefault, Keys), True)))
            Else
                Return custom_config.settingsGetString(cfgName, cfgCategory, sDefault, True)
            End If
        End Function

        ''' <summary>
        ''' Parts are written as parts_1 upward in list order, matching what loadsuits expects. A
        ''' suit without a model writes an empty model, which loadsuits reads the same way as
        ''' "player".
        ''' </summary>
        Public Sub saveCfg()
            If fileName = "" Then
                Throw New Exception("Error saving: ""fileName"" empty...")
            End If

            Dim custom_ini = New CustomIniFile(fileName)
            custom_ini.WriteINI("model", "general", sModel)
            custom_ini.WriteINI("name", "general", displayName)
            custom_ini.WriteINIBool("bDisableFirstPerson", "general", bDisableFirstPerson)
            custom_ini.WriteINIBool("bSetDefaultComponentVariation", "general", bSetDefaultComponentVariation)
            For Each suitPart In suitParts
                custom_ini.WriteINI("name", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.sName)
                custom_ini.WriteINI("model", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.sModel)
                custom_ini.WriteINI("boneID", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.destBoneId)
                custom_ini.WriteINIBool("bHideInFirstPerson", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.bHideInFirstPerson)
                custom_ini.WriteINI("pos_offset_x", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.posOffset.X)
                custom_ini.WriteINI("pos_offset_y", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.posOffset.Y)
                custom_ini.WriteINI("pos_offset_z", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.posOffset.Z)
                custom_ini.WriteINI("rot_offset_x", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.rotOffset.X)
                custom_ini.WriteINI("rot_offset_y", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.rotOffset.Y)
                custom_ini.WriteINI("rot_offset_z", "parts_" & suitParts.IndexOf(suitPart) + 1, suitPart.rotOffset.Z)
            Next
            custom_ini.WriteINIBool("bHidePlayerChar", "general", bHidePlayerChar)
        End Sub
#Region "inner classes"
        ''' <summary>
        ''' One component/variation/texture triple, passed as-is to the component-variation natives
        ''' in setCompVar.
        ''' </summary>
        Public Class TComponentVariation
            Public component As Integer
            Public variation As Integer
            Public textureIndex As Integer

            Public Sub New(pComp As Integer, pVar As Integer, pTexture As Integer)
                component = pComp
                variation = pVar
                textureIndex = pTexture
            End Sub
        End Class

        ''' <summary>
        ''' objPart is not created by addSuitPart or loadsuits, so it has to exist before attach is
        ''' called.
        ''' </summary>
        Public Class TSuitPart
            Public sName As String = ""
            Public sModel As String
            Public mModel As Model
            Public objPart As Prop = Nothing
            Public posOffset As Vector3
            Public rotOffset As Vector3
            Public destBoneId As Integer
            Public user As Ped = Nothing
            Public bHideInFirstPerson As Boolean = False

            ''' <summary>
            ''' destBoneId is turned into the ped's bone index before attaching, and the offsets are
            ''' passed as new copies of the stored vectors.
            ''' </summary>
            Public Sub attach(pUser As Ped)
                user = pUser
                THelper.attachEntToEnt(objPart, user, 0, THelper.getPedBoneIndex(user, destBoneId), New Vector3(posOffset.X, posOffset.Y, posOffset.Z), New Vector3(rotOffset.X, rotOffset.Y, rotOffset.Z), False, False, False, False, True)
                [Function].Call(CType(&H295D82A8559F9150, Hash), objPart, False)
            End Sub
        End Class

        ''' <summary>
        ''' Chooses the conversion in loadCustomCFG. tpString and any other value fall through to a
        ''' plain string read.
        ''' </summary>
        Public Enum TConfigType
            tpInteger = 1
            tpFloat = 2
            tpString = 3
            tpKey = 4
        End Enum
#End Region
    End Class
End Class
