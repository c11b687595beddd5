' Stand-in for the game's script host (nothing is rendered; it records): the world's state behind
' the API (entities, controls, keys, loaded models and animations, explosions, camera) and the frame step.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports GTA.Math

<Assembly: InternalsVisibleTo("Host")>

Namespace GTA

    Friend Class Explosion
        Public Position As Vector3
        Public Born As DateTime
    End Class

    Friend NotInheritable Class Engine
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Entities As New List(Of Entity)
        Friend Shared NextHandle As Integer
        Friend Shared ThePlayer As Player

        ' controls by id
        Friend Shared ReadOnly Held As New HashSet(Of Integer)
        Friend Shared ReadOnly JustPressed As New HashSet(Of Integer)
        Friend Shared ReadOnly JustReleased As New HashSet(Of Integer)
        Friend Shared ReadOnly Disabled As New HashSet(Of Integer)
        Friend Shared ReadOnly Tapped As New HashSet(Of Integer)
        Friend Shared ReadOnly Axis As New Dictionary(Of Integer, Single)
        Friend Shared Gamepad As Boolean
        Friend Shared ReadOnly KeysHeld As New HashSet(Of Keys)

        Friend Shared ViewMode As Integer = 1
        Friend Shared ReadOnly LoadedModels As New HashSet(Of Integer)
        Friend Shared ReadOnly LoadedAnimDicts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Friend Shared ReadOnly LoadedAnimSets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Friend Shared ReadOnly Explosions As New List(Of Explosion)

        Friend Shared AimPoint As Vector3?
        Friend Shared RelativeHeading As Single
        Friend Shared RelativePitch As Single
        Friend Shared RenderingCamera As Camera
        Friend Shared NotifyId As Integer

        ''' <summary>A fresh world with the player ped at the origin.</summary>
        Friend Shared Sub NewWorld()
            Entities.Clear()
            NextHandle = 0
            Held.Clear() : JustPressed.Clear() : JustReleased.Clear() : Disabled.Clear() : Tapped.Clear()
            Axis.Clear() : KeysHeld.Clear()
            Gamepad = False
            ViewMode = 1
            LoadedModels.Clear() : LoadedAnimDicts.Clear() : LoadedAnimSets.Clear()
            Explosions.Clear()
            AimPoint = Nothing
            RelativeHeading = 0 : RelativePitch = 0
            RenderingCamera = Nothing
            NotifyId = 0
            GTA.Native.NativeTable.ResetText()
            ThePlayer = New Player(New Ped(New Model("player"), Vector3.Zero))
        End Sub

        Friend Shared Function Register(e As Entity) As Integer
            NextHandle += 1
            Entities.Add(e)
            Return NextHandle
        End Function

        Friend Shared Function ByHandle(handle As Integer) As Entity
            For Each e In Entities
                If e.Handle = handle Then Return e
            Next
            Return Nothing
        End Function

        Friend Shared Function ControlDisabled(id As Integer) As Boolean
            Return Disabled.Contains(id)
        End Function

        ''' <summary>Start of a frame: clear the per-frame records and disabled controls, move the world by dt seconds.</summary>
        Friend Shared Sub BeginFrame(dt As Single)
            Recorder.BeginFrame()
            Disabled.Clear()
            For Each e In Entities.ToArray()
                If Not e.Exists() OrElse e.AttachedTo IsNot Nothing OrElse e.FreezePosition Then Continue For
                Dim p = e.Position + e.Velocity * dt
                Dim v = e.Velocity
                If p.Z > 0.05F OrElse v.Z > 0 Then v.Z -= 9.81F * dt
                ' the player on the ground walks forward at 3 m/s while the forward move is held (runs at
                ' 7 m/s with sprint), kept on the ground unless it rises at 2 m/s or more
                Dim walking = e Is ThePlayer.Character AndAlso Held.Contains(32) AndAlso e.Position.Z <= 0
                If walking AndAlso v.Z < 2 Then p.Z = 0
                If p.Z <= 0 Then
                    p.Z = 0
                    v = Vector3.Zero
                    If walking Then v = (e.GetOffsetInWorldCoords(Vector3.RelativeFront) - e.Position) * If(Held.Contains(21), 7.0F, 3.0F)
                End If
                e.Position = p
                e.Velocity = v
            Next
            For Each e In Entities.ToArray()
                If e.Exists() AndAlso e.AttachedTo IsNot Nothing Then e.Follow()
                e.StepAnims(dt)
            Next
            Explosions.RemoveAll(Function(x) (DateTime.Now - x.Born).TotalSeconds >= 1)
        End Sub

        ''' <summary>End of a frame: keep its draw list; just-pressed/released states last one frame; tapped controls are released.</summary>
        Friend Shared Sub EndFrame()
            Recorder.EndFrame()
            JustPressed.Clear()
            JustReleased.Clear()
            For Each id In Tapped
                Held.Remove(id)
                JustReleased.Add(id)
            Next
            Tapped.Clear()
        End Sub

        Friend Shared Sub AddExplosion(pos As Vector3)
            Explosions.Add(New Explosion With {.Position = pos, .Born = DateTime.Now})
            Recorder.Print(String.Format(CultureInfo.InvariantCulture, "explosion {0:0.###} {1:0.###} {2:0.###}", pos.X, pos.Y, pos.Z))
        End Sub

        ''' <summary>The game's string hash (Jenkins one-at-a-time of the lower-cased string).</summary>
        Friend Shared Function Joaat(s As String) As UInteger
            Dim h As ULong = 0
            For Each ch In s.ToLowerInvariant()
                h = (h + CULng(AscW(ch) And &HFF)) And &HFFFFFFFFUL
                h = (h + (h << 10)) And &HFFFFFFFFUL
                h = h Xor (h >> 6)
            Next
            h = (h + (h << 3)) And &HFFFFFFFFUL
            h = h Xor (h >> 11)
            h = (h + (h << 15)) And &HFFFFFFFFUL
            Return CUInt(h)
        End Function

        ''' <summary>A 32-bit hash as the signed Integer the API uses.</summary>
        Friend Shared Function ToInt32(u As Long) As Integer
            u = u And &HFFFFFFFFL
            If u > Integer.MaxValue Then u -= &H100000000L
            Return CInt(u)
        End Function

        Friend Shared Function ToInt32(o As Object) As Integer
            If o Is Nothing Then Return 0
            If TypeOf o Is ULong Then Return ToInt32(CLng(CULng(o) And &HFFFFFFFFUL))
            If TypeOf o Is Single OrElse TypeOf o Is Double Then Return CInt(o)
            If TypeOf o Is String Then Return ToInt32(CLng(Joaat(CStr(o))))
            Return ToInt32(Convert.ToInt64(o))
        End Function
    End Class

End Namespace
