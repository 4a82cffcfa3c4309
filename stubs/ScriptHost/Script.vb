' Stand-in for the script host's GTA.Script: the base class of a script, raised each frame (Tick)
' and on key presses (KeyDown, KeyUp) by ScriptHost.Host, which plays the host's part.
Namespace GTA

    Public Partial Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler

        ' Milliseconds between two Ticks; 0 ticks every frame.
        Public Property Interval As Integer

        ' Runs frames until ms have passed; the script that waits is not ticked meanwhile.
        Public Shared Sub Wait(ms As Integer)
            ScriptHost.Host.Wait(ms)
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub
        Friend Sub RaiseKeyUp(e As KeyEventArgs)
            RaiseEvent KeyUp(Me, e)
        End Sub
    End Class

End Namespace
