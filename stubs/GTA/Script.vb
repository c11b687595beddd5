' Stand-in for the game's script host (nothing is rendered; it records): the base class of a script.
Imports System.Windows.Forms

Namespace GTA

    ''' <summary>The host creates each subclass, raises Tick every Interval ms and KeyDown on each key.</summary>
    Public MustInherit Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler

        Public Property Interval As Integer

        Public Shared Sub Wait(ms As Integer)
            If ms > 0 Then System.Threading.Thread.Sleep(ms)
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub
    End Class

End Namespace
