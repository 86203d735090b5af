' Stand-in for the script hook's Game and World: the local player, screen size, cameras, keys, the
' console, the map waypoint, and creating and finding entities in the stand-in's in-memory world.
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class Game
        Public Shared ReadOnly Property LocalPlayer As Player
            Get
                Return StandIn.Player
            End Get
        End Property
        Public Shared ReadOnly Property Resolution As System.Drawing.Size
            Get
                Return StandIn.Resolution
            End Get
        End Property
        ''' <summary>The active script camera, else the game's own camera.</summary>
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(StandIn.ActiveCamera, StandIn.GameCamera)
            End Get
        End Property
        Public Shared ReadOnly Console As New GameConsole
        Public Shared ReadOnly Mouse As New MouseState
        Public Shared Property LoadAllPathNodes As Boolean
        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return StandIn.KeysHeld.Contains(key)
        End Function
        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return StandIn.GameKeysHeld.Contains(key)
        End Function
        Public Shared Sub DisplayText(text As String)
            DisplayText(text, 2500)
        End Sub
        Public Shared Sub DisplayText(text As String, duration As Integer)
            StandIn.ShowMessage(text, duration)
        End Sub
        ''' <summary>The script hook lets the game run meanwhile; the stand-in just sleeps.</summary>
        Public Shared Sub WaitInCurrentScript(ms As Integer)
            System.Threading.Thread.Sleep(System.Math.Max(0, ms))
        End Sub
        Public Shared Function GetWaypoint() As Blip
            Return StandIn.Waypoint
        End Function
        ''' <summary>
        ''' Both fades do nothing and return at once, even when wait is true. The game fades the
        ''' screen and, with wait, holds the script until the fade ends.
        ''' </summary>
        Public Shared Sub FadeScreenOut(ms As Integer, wait As Boolean)
        End Sub
        Public Shared Sub FadeScreenIn(ms As Integer, wait As Boolean)
        End Sub
    End Class

    Public Class GameConsole
        Public Sub Print(text As String)
            StandIn.ConsoleLines.Add(text)
            System.Console.Error.WriteLine("[console] " & text)
        End Sub
    End Class

    Public Class MouseState
        ''' <summary>How far the mouse moved since the last frame, in pixels.</summary>
        Public ReadOnly Property MovementPixel As Vector2
            Get
                Return StandIn.MouseMovement
            End Get
        End Property
    End Class

    Public NotInheritable Class World
        Public Shared Function CreateVehicle(m As Model, pos As Vector3) As Vehicle
            Return New Vehicle(m, pos)
        End Function
        Public Shared Function CreateVehicle(pos As Vector3) As Vehicle
            Return New Vehicle(New Model("admiral"), pos)
        End Function
        Public Shared Function CreatePed(m As Model, pos As Vector3) As Ped
            Return New Ped(m, pos)
        End Function
        Public Shared Function CreatePed(pos As Vector3) As Ped
            Return New Ped(New Model("m_y_gtri_lo_01"), pos)
        End Function
        Public Shared Function CreateObject(m As Model, pos As Vector3) As [Object]
            Return New [Object](m, pos)
        End Function
        Private Shared Function All(Of T As Entity)() As List(Of T)
            Dim l As New List(Of T)
            For Each e In StandIn.Entities.ToArray()
                If TypeOf e Is T AndAlso e.Exists() Then l.Add(DirectCast(e, T))
            Next
            Return l
        End Function
        Public Shared Function GetPeds(pos As Vector3, radius As Single) As Ped()
            Return All(Of Ped)().FindAll(Function(p) p.Position.DistanceTo(pos) <= radius).ToArray()
        End Function
        Public Shared Function GetVehicles(pos As Vector3, radius As Single) As Vehicle()
            Return All(Of Vehicle)().FindAll(Function(v) v.Position.DistanceTo(pos) <= radius).ToArray()
        End Function
        Public Shared Function GetVehicles(pos As Vector3, radius As Single, m As Model) As Vehicle()
            Return Array.FindAll(GetVehicles(pos, radius), Function(v) v.Model = m)
        End Function
        Public Shared Function GetAllVehicles() As Vehicle()
            Return All(Of Vehicle)().ToArray()
        End Function
        Public Shared Function GetAllVehicles(m As Model) As Vehicle()
            Return All(Of Vehicle)().FindAll(Function(v) v.Model = m).ToArray()
        End Function
        Public Shared Function GetAllObjects() As [Object]()
            Return All(Of [Object])().ToArray()
        End Function
        Public Shared Function GetAllObjects(m As Model) As [Object]()
            Return All(Of [Object])().FindAll(Function(o) o.Model = m).ToArray()
        End Function
        ''' <summary>The stand-in's streets and pavements lie everywhere on the ground.</summary>
        Public Shared Function GetNextPositionOnStreet(pos As Vector3) As Vector3
            Return pos.ToGround()
        End Function
        Public Shared Function GetNextPositionOnPavement(pos As Vector3) As Vector3
            Return pos.ToGround()
        End Function
        Public Shared Function GetGroundPosition(pos As Vector3, type As GroundType) As Vector3
            Return pos.ToGround()
        End Function
        Public Shared Sub AddExplosion(pos As Vector3, type As ExplosionType, power As Single)
            AddExplosion(pos, type, power, True, False, 1)
        End Sub
        Public Shared Sub AddExplosion(pos As Vector3, type As ExplosionType, power As Single, playSound As Boolean, noVisual As Boolean, cameraShake As Single)
            ' Only the position is recorded. Type, power, sound, visuals and shake are ignored,
            ' and no entity's health changes, unlike a real game explosion.
            StandIn.Explosions.Add(pos)
        End Sub
        Public Shared Sub TriggerCollisionsAt(pos As Vector3)
        End Sub
    End Class

End Namespace
