' Stand-in for the game's script host (nothing is rendered; it records): the record of what the
' player would see and hear, for the console program and for tests.
Imports System.Drawing
Imports System.Globalization
Imports GTA.Math

Namespace GTA

    ''' <summary>What the stand-in host records. Events are printed lines (subtitles, notifications,
    ''' fades, model changes, camera switches, effects, sounds, explosions, errors).</summary>
    Public NotInheritable Class Recorder
        Private Sub New()
        End Sub

        Private Shared ReadOnly Gate As New Object()

        ''' <summary>Every event line printed since the host started.</summary>
        Public Shared ReadOnly Events As New List(Of String)

        ''' <summary>Raised for each event line as it happens.</summary>
        Public Shared Event Printed(line As String)

        ''' <summary>What the last finished frame drew.</summary>
        Public Shared ReadOnly Property Draws As List(Of DrawItem)
            Get
                Return lastDraws
            End Get
        End Property

        Private Shared lastDraws As New List(Of DrawItem)
        Friend Shared ReadOnly Drawing As New List(Of DrawItem)

        Public Shared Sub Print(line As String)
            SyncLock Gate
                Events.Add(line)
            End SyncLock
            RaiseEvent Printed(line)
        End Sub

        Friend Shared Sub Draw(item As DrawItem)
            SyncLock Gate
                Drawing.Add(item)
            End SyncLock
        End Sub

        Friend Shared Sub BeginFrame()
            SyncLock Gate
                Drawing.Clear()
            End SyncLock
        End Sub

        Friend Shared Sub EndFrame()
            SyncLock Gate
                lastDraws = New List(Of DrawItem)(Drawing)
            End SyncLock
        End Sub

        Friend Shared Sub Reset()
            SyncLock Gate
                Events.Clear()
                Drawing.Clear()
                lastDraws = New List(Of DrawItem)
            End SyncLock
        End Sub
    End Class

    ''' <summary>One thing drawn in a frame: Kind is "text", "sprite", "rect", "marker" or "light".</summary>
    Public Class DrawItem
        Public Kind As String
        Public Text As String
        Public File As String
        ''' <summary>Screen position (text, sprite, rect centre).</summary>
        Public X As Single
        Public Y As Single
        ''' <summary>Size (sprite, rect).</summary>
        Public Width As Single
        Public Height As Single
        Public Rotation As Single
        Public Scale As Single
        Public Centred As Boolean
        Public Color As Color
        ''' <summary>World position (marker, light).</summary>
        Public Position As Vector3
        Public MarkerType As Integer
        Public Range As Single
        Public Intensity As Single

        Public Overrides Function ToString() As String
            Dim c = CultureInfo.InvariantCulture
            Select Case Kind
                Case "text"
                    Return String.Format(c, "text ""{0}"" at ({1:0.###}, {2:0.###}) scale {3:0.###} alpha {4} centred {5}", Text, X, Y, Scale, Color.A, Centred)
                Case "sprite"
                    Return String.Format(c, "sprite {0} at ({1:0.###}, {2:0.###}) size ({3:0.###}, {4:0.###}) rotation {5:0.###} alpha {6}", File, X, Y, Width, Height, Rotation, Color.A)
                Case "rect"
                    Return String.Format(c, "rect at ({0:0.###}, {1:0.###}) size ({2:0.###}, {3:0.###}) alpha {4}", X, Y, Width, Height, Color.A)
                Case "marker"
                    Return String.Format(c, "marker {0} at {1} alpha {2}", MarkerType, Position, Color.A)
                Case "light"
                    Return String.Format(c, "light at {0} range {1:0.###} intensity {2:0.###}", Position, Range, Intensity)
            End Select
            Return Kind
        End Function
    End Class

End Namespace
