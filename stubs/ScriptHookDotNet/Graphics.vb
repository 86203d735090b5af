' Stand-in for the script hook's per-frame drawing: text drawn through Graphics goes on the stand-in's
' screen for the current frame; rectangles and sprites are only counted.
Imports System.Drawing

Namespace GTA

    Public Class Font
        Public Height As Single
        Public Scaling As FontScaling
        Public Color As Color = Color.White
        Public Effect As FontEffect
        Public EffectColor As Color = Color.Black
        Public EffectSize As Integer = 1
        Public Sub New(height As Single, scaling As FontScaling)
            Me.Height = height : Me.Scaling = scaling
        End Sub
    End Class

    Public Class Texture
        Public ReadOnly Data As Byte()
        Public Sub New(data As Byte())
            Me.Data = data
        End Sub
    End Class

    Public Class Graphics
        ''' <summary>The stand-in's screen records what is drawn this frame.</summary>
        Public Sub DrawText(text As String, x As Single, y As Single)
            ' Every DrawText overload ignores the position, colour, font and alignment and keeps
            ' only the text, where the real hook draws the text at the given place.
            StandIn.DrawText(text)
        End Sub
        Public Sub DrawText(text As String, x As Single, y As Single, color As Color, font As Font)
            StandIn.DrawText(text)
        End Sub
        Public Sub DrawText(text As String, x As Single, y As Single, font As Font)
            StandIn.DrawText(text)
        End Sub
        Public Sub DrawText(text As String, rect As RectangleF, alignment As TextAlignment, color As Color, font As Font)
            StandIn.DrawText(text)
        End Sub
        Public Sub DrawRectangle(centerX As Single, centerY As Single, width As Single, height As Single, color As Color)
            StandIn.RectanglesDrawn += 1
        End Sub
        Public Sub DrawSprite(texture As Texture, centerX As Single, centerY As Single, width As Single, height As Single, rotation As Single)
            StandIn.SpritesDrawn.Add(texture)
        End Sub
        Public Sub DrawSprite(texture As Texture, centerX As Single, centerY As Single, width As Single, height As Single, rotation As Single, color As Color)
            StandIn.SpritesDrawn.Add(texture)
        End Sub
    End Class

End Namespace
