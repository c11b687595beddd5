' Stand-in for the game's script host (nothing is rendered; it records): native calls. The natives
' whose results a script reads back keep state, those the player would see are recorded, the others
' return the default.
Imports System.Drawing
Imports System.Globalization
Imports GTA.Math

Namespace GTA.Native

    ''' <summary>Natives by name. The values are the stand-in's own; raw numbers cast to Hash return the default.</summary>
    Public Enum Hash As ULong
        _START_SCREEN_EFFECT = 1
        _STOP_SCREEN_EFFECT = 2
        GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS = 3
        SET_VEHICLE_DAMAGE = 5
        SET_PED_MOVE_RATE_OVERRIDE = 6
        SET_PED_CAN_RAGDOLL = 7
        SET_PED_SEEING_RANGE = 8
        SET_PED_HEARING_RANGE = 9
        FORCE_PED_AI_AND_ANIMATION_UPDATE = 10
        REQUEST_WEAPON_ASSET = 11
        HAS_WEAPON_ASSET_LOADED = 12
        HIDE_HUD_COMPONENT_THIS_FRAME = 13
        SET_ENTITY_MAX_SPEED = 14
        GET_FOLLOW_PED_CAM_VIEW_MODE = 15
        GET_PED_LAST_DAMAGE_BONE = 16
        HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY = 17
        CLEAR_ENTITY_LAST_DAMAGE_ENTITY = 18
        CLEAR_PED_LAST_DAMAGE_BONE = 19
        IS_PED_COMPONENT_VARIATION_VALID = 20
        SET_PED_COMPONENT_VARIATION = 21
        SET_PED_DEFAULT_COMPONENT_VARIATION = 22
        SET_PLAYER_MODEL = 23
        IS_DISABLED_CONTROL_PRESSED = 27
        IS_DISABLED_CONTROL_JUST_PRESSED = 28
        IS_DISABLED_CONTROL_JUST_RELEASED = 29
        DISABLE_CONTROL_ACTION = 30
        ENABLE_CONTROL_ACTION = 31
        GET_DISABLED_CONTROL_NORMAL = 33
        _IS_INPUT_DISABLED = 34
        REQUEST_ANIM_DICT = 35
        HAS_ANIM_DICT_LOADED = 36
        REQUEST_ANIM_SET = 37
        HAS_ANIM_SET_LOADED = 38
        TASK_PLAY_ANIM = 39
        IS_ENTITY_PLAYING_ANIM = 40
        GET_ENTITY_ANIM_CURRENT_TIME = 41
        SET_ENTITY_ANIM_CURRENT_TIME = 42
        SET_ENTITY_ANIM_SPEED = 43
        STOP_ANIM_TASK = 44
        GET_HASH_KEY = 48
        APPLY_DAMAGE_TO_PED = 49
        ADD_EXPLOSION = 51
        ADD_OWNED_EXPLOSION = 52
        IS_EXPLOSION_IN_SPHERE = 53
        SET_PED_TO_RAGDOLL = 54
        GET_PED_DRAWABLE_VARIATION = 55
        GET_PED_TEXTURE_VARIATION = 56
        GET_PED_PALETTE_VARIATION = 57
        GET_PED_PROP_INDEX = 58
        GET_PED_PROP_TEXTURE_INDEX = 59
        SET_PED_PROP_INDEX = 60
        CLEAR_PED_PROP = 61
        GET_PED_BONE_INDEX = 62
        PLAY_SOUND_FROM_ENTITY = 63
        PLAY_PAIN = 65
        SET_TEXT_FONT = 67
        SET_TEXT_SCALE = 68
        SET_TEXT_COLOUR = 69
        SET_TEXT_CENTRE = 70
        SET_TEXT_OUTLINE = 72
        _SET_TEXT_ENTRY = 73
        ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME = 74
        _DRAW_TEXT = 75
        DRAW_RECT = 76
        DRAW_MARKER = 77
        ATTACH_ENTITY_TO_ENTITY = 78
        ATTACH_ENTITY_TO_ENTITY_PHYSICALLY = 79
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS = 80
        SET_ENTITY_PROOFS = 81
        REQUEST_NAMED_PTFX_ASSET = 82
        USE_PARTICLE_FX_ASSET = 83
        SET_PARTICLE_FX_NON_LOOPED_ALPHA = 84
        START_PARTICLE_FX_NON_LOOPED_ON_ENTITY = 85
        START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE = 86
        ADD_DECAL = 87
        SET_PED_MOVEMENT_CLIPSET = 88
        RESET_PED_MOVEMENT_CLIPSET = 89
        SET_PLAYER_LOCKON = 90
    End Enum

    Public Class InputArgument
        Friend ReadOnly Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As Integer) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Single) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Double) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Boolean) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As String) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Entity) As InputArgument
            Return New InputArgument(value)
        End Operator
        Public Shared Widening Operator CType(value As Player) As InputArgument
            Return New InputArgument(value)
        End Operator
    End Class

    Public Class OutputArgument
        Inherits InputArgument

        Friend Result As Object

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Function GetResult(Of T)() As T
            Return NativeTable.Convert(Of T)(Result)
        End Function
    End Class

    Public NotInheritable Class [Function]
        Private Sub New()
        End Sub

        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            NativeTable.Invoke(hash, arguments)
        End Sub

        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Return NativeTable.Convert(Of T)(NativeTable.Invoke(hash, arguments))
        End Function
    End Class

    Friend NotInheritable Class NativeTable
        Private Sub New()
        End Sub

        ' text being assembled for _DRAW_TEXT
        Private Shared textScale As Single
        Private Shared textColour As Color
        Private Shared textCentre As Boolean
        Private Shared textString As String

        Friend Shared Sub ResetText()
            textScale = 1
            textColour = Color.White
            textCentre = False
            textString = ""
        End Sub

        Friend Shared Function Convert(Of T)(value As Object) As T
            If value Is Nothing Then Return Nothing
            If TypeOf value Is T Then Return DirectCast(value, T)
            Dim target = GetType(T)
            If target.IsEnum Then Return DirectCast([Enum].ToObject(target, value), T)
            Return DirectCast(System.Convert.ChangeType(value, target, CultureInfo.InvariantCulture), T)
        End Function

        Friend Shared Function Invoke(hash As Hash, args As InputArgument()) As Object
            If args Is Nothing Then args = New InputArgument() {}
            Dim r As New Args(args)
            Select Case hash
                ' controls
                Case Hash.IS_DISABLED_CONTROL_PRESSED : Return Engine.Held.Contains(r.I(1))
                Case Hash.IS_DISABLED_CONTROL_JUST_PRESSED : Return Engine.JustPressed.Contains(r.I(1))
                Case Hash.IS_DISABLED_CONTROL_JUST_RELEASED : Return Engine.JustReleased.Contains(r.I(1))
                Case Hash.DISABLE_CONTROL_ACTION : Engine.Disabled.Add(r.I(1))
                Case Hash.ENABLE_CONTROL_ACTION : Engine.Disabled.Remove(r.I(1))
                Case Hash.GET_DISABLED_CONTROL_NORMAL : Return AxisOf(r.I(1))
                Case Hash._IS_INPUT_DISABLED : Return Not Engine.Gamepad

                ' animations
                Case Hash.REQUEST_ANIM_DICT : Engine.LoadedAnimDicts.Add(r.S(0))
                ' Requests take effect at once in this stub, so each HAS_..._LOADED check is true
                ' right after its request, while the game loads the asset over several frames.
                Case Hash.HAS_ANIM_DICT_LOADED : Return Engine.LoadedAnimDicts.Contains(r.S(0))
                Case Hash.REQUEST_ANIM_SET : Engine.LoadedAnimSets.Add(r.S(0))
                Case Hash.HAS_ANIM_SET_LOADED : Return Engine.LoadedAnimSets.Contains(r.S(0))
                Case Hash.TASK_PLAY_ANIM
                    Dim e = r.E(0)
                    ' Only the dictionary, the name and the flag argument are kept; duration,
                    ' blend speeds and playback rate are ignored here, unlike the game.
                    If e IsNot Nothing Then e.Anims(AnimKey(r)) = New AnimState With {.Dict = r.S(1), .Name = r.S(2), .Flags = r.I(6)}
                Case Hash.IS_ENTITY_PLAYING_ANIM
                    Return Anim(r) IsNot Nothing
                Case Hash.GET_ENTITY_ANIM_CURRENT_TIME
                    Dim a = Anim(r)
                    Return If(a Is Nothing, 0.0F, a.Time)
                Case Hash.SET_ENTITY_ANIM_CURRENT_TIME
                    Dim a = Anim(r)
                    If a IsNot Nothing Then a.Time = r.F(3)
                Case Hash.SET_ENTITY_ANIM_SPEED
                    Dim a = Anim(r)
                    If a IsNot Nothing Then a.Speed = r.F(3)
                Case Hash.STOP_ANIM_TASK
                    Dim e = r.E(0)
                    If e IsNot Nothing Then e.Anims.Remove(AnimKey(r))

                ' models
                Case Hash.SET_PLAYER_MODEL : Return Engine.ThePlayer.ChangeModel(New Model(r.I(1)))
                Case Hash.GET_HASH_KEY : Return Engine.ToInt32(CLng(Engine.Joaat(r.S(0))))

                ' damage
                Case Hash.GET_PED_LAST_DAMAGE_BONE
                    Dim p = r.P(0)
                    If p Is Nothing OrElse Not p.LastDamageBone.HasValue Then Return False
                    Dim o = TryCast(r.A(1), OutputArgument)
                    If o IsNot Nothing Then o.Result = p.LastDamageBone.Value
                    Return True
                Case Hash.HAS_ENTITY_BEEN_DAMAGED_BY_ENTITY
                    Dim p = r.P(0), by = r.E(1)
                    Return p IsNot Nothing AndAlso by IsNot Nothing AndAlso p.LastAttacker Is by
                Case Hash.CLEAR_ENTITY_LAST_DAMAGE_ENTITY
                    Dim p = r.P(0)
                    If p IsNot Nothing Then p.LastAttacker = Nothing
                Case Hash.CLEAR_PED_LAST_DAMAGE_BONE
                    Dim p = r.P(0)
                    If p IsNot Nothing Then p.LastDamageBone = Nothing
                Case Hash.APPLY_DAMAGE_TO_PED
                    Dim p = r.P(0)
                    If p IsNot Nothing Then Damage(p, r.I(1), r.B(2))
                Case Hash.SET_PED_TO_RAGDOLL
                    Dim p = r.P(0)
                    ' Only the first time argument is used; the second time and the ragdoll type
                    ' are ignored in this stub.
                    If p IsNot Nothing Then p.RagdollUntil = DateTime.Now.AddMilliseconds(r.I(1))

                ' explosions
                Case Hash.ADD_EXPLOSION : Engine.AddExplosion(r.V(0))
                ' Explosions here are only recorded and kept for a second; type, damage scale and
                ' camera shake are ignored and nothing nearby is hurt, unlike the game.
                Case Hash.ADD_OWNED_EXPLOSION : Engine.AddExplosion(r.V(1))
                Case Hash.IS_EXPLOSION_IN_SPHERE
                    Dim c = r.V(1), rad = r.F(4)
                    ' The explosion type argument is ignored, so any explosion from the last
                    ' second within the radius counts.
                    Return Engine.Explosions.Any(Function(x) x.Position.DistanceTo(c) <= rad AndAlso (DateTime.Now - x.Born).TotalSeconds < 1)

                ' clothes
                Case Hash.GET_PED_DRAWABLE_VARIATION : Return Cloth(r, Function(p, c) p.Drawable(c))
                Case Hash.GET_PED_TEXTURE_VARIATION : Return Cloth(r, Function(p, c) p.Texture(c))
                Case Hash.GET_PED_PALETTE_VARIATION : Return Cloth(r, Function(p, c) p.Palette(c))
                Case Hash.SET_PED_COMPONENT_VARIATION
                    Dim p = r.P(0), c = r.I(1)
                    If p IsNot Nothing AndAlso c >= 0 AndAlso c <= 11 Then
                        p.Drawable(c) = r.I(2) : p.Texture(c) = r.I(3) : p.Palette(c) = r.I(4)
                    End If
                Case Hash.IS_PED_COMPONENT_VARIATION_VALID
                    Dim c = r.I(1), d = r.I(2), t = r.I(3)
                    ' Any component 0 to 11 with drawable and texture 0 to 31 counts as valid
                    ' here, whatever the model, while the game checks the model's real variations.
                    Return c >= 0 AndAlso c <= 11 AndAlso d >= 0 AndAlso d <= 31 AndAlso t >= 0 AndAlso t <= 31
                Case Hash.SET_PED_DEFAULT_COMPONENT_VARIATION
                    Dim p = r.P(0)
                    If p IsNot Nothing Then
                        For c = 0 To 11
                            p.Drawable(c) = 0 : p.Texture(c) = 0 : p.Palette(c) = 0
                        Next
                    End If
                Case Hash.GET_PED_PROP_INDEX, Hash.GET_PED_PROP_TEXTURE_INDEX
                    Dim p = r.P(0), v As Integer() = Nothing
                    If p Is Nothing OrElse Not p.Props.TryGetValue(r.I(1), v) Then Return -1
                    Return If(hash = Hash.GET_PED_PROP_INDEX, v(0), v(1))
                Case Hash.SET_PED_PROP_INDEX
                    Dim p = r.P(0)
                    If p IsNot Nothing Then p.Props(r.I(1)) = New Integer() {r.I(2), r.I(3)}
                Case Hash.CLEAR_PED_PROP
                    Dim p = r.P(0)
                    If p IsNot Nothing Then p.Props.Remove(r.I(1))

                ' geometry and camera
                Case Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS
                    Dim e = r.E(0)
                    Return If(e Is Nothing, Vector3.Zero, e.GetOffsetFromWorldCoords(r.V(1)))
                Case Hash.GET_FOLLOW_PED_CAM_VIEW_MODE : Return Engine.ViewMode
                ' Returns the bone id unchanged in this stub, while the game returns the bone's
                ' index in the ped's skeleton.
                Case Hash.GET_PED_BONE_INDEX : Return r.I(1)
                Case Hash.ATTACH_ENTITY_TO_ENTITY : If r.E(0) IsNot Nothing Then r.E(0).AttachTo(r.E(1), r.I(2), r.V(3), r.V(6))
                ' Only the first offset and the rotation are read; the second offset and the break
                ' force are ignored, so the link behaves as a rigid attachment that never breaks.
                Case Hash.ATTACH_ENTITY_TO_ENTITY_PHYSICALLY : If r.E(0) IsNot Nothing Then r.E(0).AttachTo(r.E(1), r.I(3), r.V(4), r.V(10))

                ' effects and sounds
                Case Hash._START_SCREEN_EFFECT : Recorder.Print("effect on " & r.S(0))
                Case Hash._STOP_SCREEN_EFFECT : Recorder.Print("effect off " & r.S(0))
                Case Hash.PLAY_SOUND_FROM_ENTITY : Recorder.Print("sound " & r.S(1))
                Case Hash.PLAY_PAIN : Recorder.Print("sound pain " & r.I(1))
                ' The bullet is only recorded in this stub and damages nothing, unlike the game.
                Case Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS : Recorder.Print("bullet " & r.V(0).ToString() & " to " & r.V(3).ToString() & " weapon " & r.I(8))
                Case Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY, Hash.START_PARTICLE_FX_NON_LOOPED_ON_PED_BONE : Recorder.Print("particles " & r.S(0))
                Case Hash.SET_PED_SEEING_RANGE : If r.P(0) IsNot Nothing Then r.P(0).SeeingRange = r.F(1)
                Case Hash.SET_PED_HEARING_RANGE : If r.P(0) IsNot Nothing Then r.P(0).HearingRange = r.F(1)

                ' drawing
                Case Hash.SET_TEXT_SCALE : textScale = If(args.Length > 1, r.F(1), r.F(0))
                Case Hash.SET_TEXT_COLOUR : textColour = Color.FromArgb(Byte255(r.I(3)), Byte255(r.I(0)), Byte255(r.I(1)), Byte255(r.I(2)))
                Case Hash.SET_TEXT_CENTRE : textCentre = r.B(0)
                Case Hash._SET_TEXT_ENTRY : textString = ""
                Case Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME : textString &= r.S(0)
                Case Hash._DRAW_TEXT
                    Recorder.Draw(New DrawItem With {.Kind = "text", .Text = textString, .X = r.F(0), .Y = r.F(1), .Scale = textScale, .Color = textColour, .Centred = textCentre})
                    ResetText()
                Case Hash.DRAW_RECT
                    Recorder.Draw(New DrawItem With {.Kind = "rect", .X = r.F(0), .Y = r.F(1), .Width = r.F(2), .Height = r.F(3),
                                  .Color = Color.FromArgb(Byte255(r.I(7)), Byte255(r.I(4)), Byte255(r.I(5)), Byte255(r.I(6)))})
                Case Hash.DRAW_MARKER
                    Recorder.Draw(New DrawItem With {.Kind = "marker", .MarkerType = r.I(0), .Position = r.V(1),
                                  .Color = Color.FromArgb(Byte255(r.I(16)), Byte255(r.I(13)), Byte255(r.I(14)), Byte255(r.I(15)))})
            End Select
            ' Natives not handled above do nothing here and return the default, so
            ' HAS_WEAPON_ASSET_LOADED always reads False and calls such as SET_PED_CAN_RAGDOLL or
            ' SET_ENTITY_PROOFS have no effect, unlike the game.
            Return Nothing
        End Function

        Private Shared Function AxisOf(id As Integer) As Single
            Dim v As Single
            If Engine.Axis.TryGetValue(id, v) Then Return v
            Return 0
        End Function

        Private Shared Function AnimKey(r As Args) As String
            Return r.S(1) & "|" & r.S(2)
        End Function

        Private Shared Function Anim(r As Args) As AnimState
            Dim e = r.E(0), a As AnimState = Nothing
            If e IsNot Nothing AndAlso e.Anims.TryGetValue(AnimKey(r), a) Then Return a
            Return Nothing
        End Function

        Private Shared Function Cloth(r As Args, pick As Func(Of Ped, Integer, Integer)) As Integer
            Dim p = r.P(0), c = r.I(1)
            If p Is Nothing OrElse c < 0 OrElse c > 11 Then Return 0
            Return pick(p, c)
        End Function

        Friend Shared Sub Damage(p As Ped, amount As Integer, armorFirst As Boolean)
            If armorFirst Then
                Dim a = System.Math.Min(p.Armor, amount)
                p.Armor -= a
                amount -= a
            End If
            p.Health = System.Math.Max(0, p.Health - amount)
        End Sub

        Private Shared Function Byte255(v As Integer) As Integer
            Return System.Math.Max(0, System.Math.Min(255, v))
        End Function

        ''' <summary>Reads arguments by position; a missing one reads as the default.</summary>
        Private Class Args
            Private ReadOnly mArgs As InputArgument()

            Sub New(args As InputArgument())
                mArgs = args
            End Sub

            Function A(k As Integer) As InputArgument
                If k < mArgs.Length Then Return mArgs(k)
                Return Nothing
            End Function

            Function O(k As Integer) As Object
                Dim x = A(k)
                Return If(x Is Nothing, Nothing, x.Value)
            End Function

            Function I(k As Integer) As Integer
                Return Engine.ToInt32(O(k))
            End Function

            Function F(k As Integer) As Single
                Dim v = O(k)
                If v Is Nothing Then Return 0
                Return System.Convert.ToSingle(v, CultureInfo.InvariantCulture)
            End Function

            Function B(k As Integer) As Boolean
                Dim v = O(k)
                If v Is Nothing Then Return False
                Return System.Convert.ToBoolean(v, CultureInfo.InvariantCulture)
            End Function

            Function S(k As Integer) As String
                Dim v = O(k)
                If v Is Nothing Then Return ""
                Return System.Convert.ToString(v, CultureInfo.InvariantCulture)
            End Function

            Function V(k As Integer) As Vector3
                Return New Vector3(F(k), F(k + 1), F(k + 2))
            End Function

            ''' <summary>An entity given as an Entity, as the Player (its character) or as a handle.</summary>
            Function E(k As Integer) As Entity
                Dim v = O(k)
                If v Is Nothing Then Return Nothing
                If TypeOf v Is Entity Then Return DirectCast(v, Entity)
                If TypeOf v Is Player Then Return DirectCast(v, Player).Character
                If TypeOf v Is String Then Return Nothing
                Return Engine.ByHandle(Engine.ToInt32(v))
            End Function

            Function P(k As Integer) As Ped
                Return TryCast(E(k), Ped)
            End Function
        End Class
    End Class

End Namespace
