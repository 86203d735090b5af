' Stand-in for the script hook's Script base class: the hook (here stubs/Host) creates each subclass,
' raises Tick every Interval, KeyDown on a key press and PerFrameDrawing each frame.
Namespace GTA

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As System.Windows.Forms.Keys
        Public Sub New(key As System.Windows.Forms.Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Public Sub New(g As Graphics)
            Graphics = g
        End Sub
    End Class

    Public Class Script
        Public Interval As Integer = 0
        Public Event Tick As EventHandler
        Public Event KeyDown As EventHandler(Of KeyEventArgs)
        Public Event PerFrameDrawing As EventHandler(Of GraphicsEventArgs)
        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Public Sub RaiseKeyDown(key As System.Windows.Forms.Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub
        Public Sub RaisePerFrameDrawing(g As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(g))
        End Sub
    End Class

End Namespace
