' Stand-in for the game's script host (nothing is rendered; it records): the world, cameras,
' the player, the game and the on-screen messages.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Math

Namespace GTA

    Public Structure RaycastResult
        Friend Sub New(hitEntity As Entity, hitCoords As Vector3)
            Me.DitHitAnything = True
            Me.DitHitEntity = hitEntity IsNot Nothing
            Me.HitEntity = hitEntity
            Me.HitCoords = hitCoords
        End Sub

        Public ReadOnly Property DitHitAnything As Boolean
        Public ReadOnly Property DitHitEntity As Boolean
        Public ReadOnly Property HitCoords As Vector3
        Public ReadOnly Property HitEntity As Entity
    End Structure

    Public NotInheritable Class World
        Private Sub New()
        End Sub

        Private Shared Function Alive() As IEnumerable(Of Entity)
            Return Engine.Entities.Where(Function(e) e.Exists()).ToArray()
        End Function

        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return Alive().Where(Function(e) e.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return GetNearbyEntities(position, radius).OfType(Of Ped)().ToArray()
        End Function

        Public Shared Function GetNearbyProps(position As Vector3, radius As Single, model As Model) As Prop()
            Return GetNearbyEntities(position, radius).OfType(Of Prop)().Where(Function(p) p.Model.Hash = model.Hash).ToArray()
        End Function

        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, ignoreEntity As Entity) As RaycastResult
            Return Cast(source, target, 0, options, ignoreEntity)
        End Function

        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignoreEntity As Entity) As RaycastResult
            Return Cast(source, target, radius, options, ignoreEntity)
        End Function

        ''' <summary>The nearest hit along source..target of the ground (z = 0) and of each entity as a
        ''' sphere of radius 1 + radius. Map casts hit only the ground.</summary>
        Private Shared Function Cast(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, ignoreEntity As Entity) As RaycastResult
            Dim d = target - source
            Dim best As Double = Double.MaxValue
            Dim bestEntity As Entity = Nothing
            If source.Z >= 0 AndAlso d.Z < 0 Then
                Dim t = source.Z / -d.Z
                If t <= 1 Then best = t
            End If
            If options <> IntersectOptions.Map Then
                Dim dd As Double = d.X * d.X + d.Y * d.Y + d.Z * d.Z
                For Each e In Alive()
                    If ignoreEntity IsNot Nothing AndAlso (e Is ignoreEntity OrElse e.IsAttachedTo(ignoreEntity)) Then Continue For
                    ' a cast from an entity's own position does not hit that entity
                    If e.Position = source Then Continue For
                    Dim r As Double = 1 + radius
                    Dim m = source - e.Position
                    Dim c As Double = m.X * m.X + m.Y * m.Y + m.Z * m.Z - r * r
                    Dim t As Double
                    If c <= 0 Then
                        t = 0
                    ElseIf dd = 0 Then
                        Continue For
                    Else
                        Dim b As Double = m.X * d.X + m.Y * d.Y + m.Z * d.Z
                        Dim disc = b * b - dd * c
                        If disc < 0 Then Continue For
                        t = (-b - System.Math.Sqrt(disc)) / dd
                        If t < 0 OrElse t > 1 Then Continue For
                    End If
                    ' an entity the cast starts in wins over the ground met at the same point
                    If t < best OrElse (t = best AndAlso bestEntity Is Nothing) Then
                        best = t
                        bestEntity = e
                    End If
                Next
            End If
            If best = Double.MaxValue Then Return New RaycastResult()
            Return New RaycastResult(bestEntity, source + d * CSng(best))
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Return New Vehicle(model, position)
        End Function

        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            ' Z = 0 stands for the ground here, while the real call puts the prop on the ground
            ' height at that spot; dynamic is ignored, though the real call uses it.
            If placeOnGround Then position.Z = 0
            Return New Prop(model, position)
        End Function

        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            Return New Ped(model, position)
        End Function

        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fieldOfView As Single) As Camera
            Return New Camera(position, rotation, fieldOfView)
        End Function

        Public Shared Property RenderingCamera As Camera
            Get
                Return Engine.RenderingCamera
            End Get
            Set(value As Camera)
                Engine.RenderingCamera = value
                Recorder.Print(If(value Is Nothing, "camera: gameplay", "camera: script"))
            End Set
        End Property

        Public Shared Sub DrawLightWithRange(position As Vector3, color As Color, range As Single, intensity As Single)
            Recorder.Draw(New DrawItem With {.Kind = "light", .Position = position, .Color = color, .Range = range, .Intensity = intensity})
        End Sub

        Public Shared ReadOnly Property CurrentDayTime As TimeSpan
            Get
                ' This gives the computer's clock time, not the in-game time of day that the real
                ' property returns.
                Return DateTime.Now.TimeOfDay
            End Get
        End Property
    End Class

    Public Class Camera
        Private mPosition As Vector3
        Private mAttached As Entity
        Private mOffset As Vector3

        Friend Sub New(position As Vector3, rotation As Vector3, fieldOfView As Single)
            mPosition = position
            Dim p = rotation.X * System.Math.PI / 180, h = rotation.Z * System.Math.PI / 180
            Direction = New Vector3(CSng(-System.Math.Sin(h) * System.Math.Cos(p)), CSng(System.Math.Cos(h) * System.Math.Cos(p)), CSng(System.Math.Sin(p)))
            Me.FieldOfView = fieldOfView
        End Sub

        Public ReadOnly Property Position As Vector3
            Get
                If mAttached IsNot Nothing Then Return mAttached.Position + mOffset
                Return mPosition
            End Get
        End Property

        Public Property Direction As Vector3
        Public Property FieldOfView As Single

        Public Sub AttachTo(entity As Entity, offset As Vector3)
            mAttached = entity
            mOffset = offset
        End Sub

        ''' <summary>
        ''' The body is empty, so nothing is removed, unlike the real call, which deletes the camera
        ''' in the game.
        ''' </summary>
        Public Sub Destroy()
        End Sub
    End Class

    Public NotInheritable Class GameplayCamera
        Private Sub New()
        End Sub

        ''' <summary>Toward the point of the last `aim` from the player; else the player's facing.</summary>
        Public Shared ReadOnly Property Direction As Vector3
            Get
                Dim ped = Game.Player.Character
                If Engine.AimPoint.HasValue Then
                    Dim d = Engine.AimPoint.Value - ped.Position
                    If d.Length() > 0 Then Return Vector3.Normalize(d)
                End If
                Return Vector3.Normalize(ped.GetOffsetInWorldCoords(New Vector3(0, 1, 0)) - ped.Position)
            End Get
        End Property

        Public Shared ReadOnly Property Position As Vector3
            Get
                Return Game.Player.Character.Position - Direction * 3 + Vector3.WorldUp
            End Get
        End Property

        ''' <summary>X = pitch, Z = heading, in degrees, from Direction.</summary>
        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Dim d = Direction
                Dim pitch = System.Math.Asin(System.Math.Max(-1, System.Math.Min(1, d.Z))) * 180 / System.Math.PI
                Dim heading = System.Math.Atan2(-d.X, d.Y) * 180 / System.Math.PI
                Return New Vector3(CSng(pitch), 0, CSng(heading))
            End Get
        End Property

        Public Shared Property RelativeHeading As Single
            Get
                Return Engine.RelativeHeading
            End Get
            Set(value As Single)
                Engine.RelativeHeading = value
            End Set
        End Property

        Public Shared Property RelativePitch As Single
            Get
                Return Engine.RelativePitch
            End Get
            Set(value As Single)
                Engine.RelativePitch = value
            End Set
        End Property
    End Class

    Public Class Player
        Friend Sub New(character As Ped)
            Me.Character = character
        End Sub

        Public Property Character As Ped

        ''' <summary>The character becomes a new ped of that model at the same place, with full health, no armor, no weapons.</summary>
        Public Function ChangeModel(model As Model) As Boolean
            Dim old = Character
            Dim p As New Ped(model, old.Position)
            p.Heading = old.Heading
            old.Delete()
            Character = p
            Recorder.Print("model: " & model.Hash)
            ' This always returns True and makes a new Ped instead of changing the same one, while
            ' the real call returns False when the model cannot be loaded.
            Return True
        End Function
    End Class

    Public NotInheritable Class Game
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Player As Player
            Get
                Return Engine.ThePlayer
            End Get
        End Property

        ''' <summary>
        ''' The time is ignored and nothing fades: only a line is recorded, while the real call
        ''' fades the screen over that many milliseconds.
        ''' </summary>
        Public Shared Sub FadeScreenOut(time As Integer)
            Recorder.Print("fade out")
        End Sub

        Public Shared Sub FadeScreenIn(time As Integer)
            Recorder.Print("fade in")
        End Sub

        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return Engine.KeysHeld.Contains(key)
        End Function
    End Class

    Public NotInheritable Class UI
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The duration is ignored; only the message is recorded.
        ''' </summary>
        Public Shared Sub ShowSubtitle(message As String, Optional duration As Integer = 2500)
            Recorder.Print("subtitle: " & message)
        End Sub

        Public Shared Function Notify(message As String) As Integer
            Recorder.Print("notify: " & message)
            Engine.NotifyId += 1
            Return Engine.NotifyId
        End Function

        ''' <summary>
        ''' Index, level, time and centre are ignored, while the real call shows the texture for
        ''' time milliseconds and turns it about centre.
        ''' </summary>
        Public Shared Sub DrawTexture(filename As String, index As Integer, level As Integer, time As Integer, pos As PointF, size As SizeF, rotation As Single, color As Color, centre As PointF)
            Recorder.Draw(New DrawItem With {.Kind = "sprite", .File = filename, .X = pos.X, .Y = pos.Y, .Width = size.Width, .Height = size.Height, .Rotation = rotation, .Color = color})
        End Sub
    End Class

End Namespace
