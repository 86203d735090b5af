' The stand-in's in-memory world: what the script hook and the game would hold. The host example
' (stubs/Host) and the tests drive it (keys, pad, mouse, waypoint, frames); Native.Function.Call asks
' it for the answers of the natives whose results the parts read, and gives defaults for the rest.
Imports System.Windows.Forms
Imports GTA.Native

Namespace GTA

    Public NotInheritable Class StandIn
        Public Shared Random As New Random(1)
        Public Shared GroundZ As Single = 0
        Public Shared Resolution As New System.Drawing.Size(1680, 1050)
        Public Shared Entities As New List(Of Entity)
        Public Shared Blips As New List(Of Blip)
        Public Shared Player As Player
        Public Shared GameCamera As Camera
        Public Shared ActiveCamera As Camera
        Public Shared Waypoint As Blip
        Public Shared KeysHeld As New HashSet(Of Keys)
        Public Shared GameKeysHeld As New HashSet(Of GameKey)
        Public Shared MouseMovement As Vector2
        Public Shared MouseWheel As Integer
        Public Shared UsingController As Boolean
        Public Shared PadButtons As New HashSet(Of Integer)
        Public Shared PadJustPressed As New HashSet(Of Integer)
        ''' <summary>Left X, left Y, right X, right Y, each -128..127.</summary>
        Public Shared Sticks As Integer() = {0, 0, 0, 0}
        Public Shared MaxWantedLevel As Integer = 6
        Public Shared CameraSubmode As Integer
        Public Shared RunningScripts As New List(Of String)
        Public Shared ConsoleLines As New List(Of String)
        Public Shared Explosions As New List(Of Vector3)
        Public Shared FrameText As New List(Of String)
        Public Shared RectanglesDrawn As Integer
        Public Shared SpritesDrawn As New List(Of Texture)
        Private Shared messages As New List(Of KeyValuePair(Of String, Date))
        Private Shared clothes As New Dictionary(Of String, Integer)
        Private Shared blipCursor As Integer

        Shared Sub New()
            Reset()
        End Sub

        ''' <summary>A new world: the player on foot at the origin, the game camera behind it.</summary>
        Public Shared Sub Reset()
            Entities.Clear() : Blips.Clear() : KeysHeld.Clear() : GameKeysHeld.Clear()
            PadButtons.Clear() : PadJustPressed.Clear() : RunningScripts.Clear() : ConsoleLines.Clear()
            Explosions.Clear() : FrameText.Clear() : SpritesDrawn.Clear() : messages.Clear() : clothes.Clear()
            Sticks = New Integer() {0, 0, 0, 0}
            MouseMovement = New Vector2(0, 0) : MouseWheel = 0 : UsingController = False
            Waypoint = Nothing : ActiveCamera = Nothing : RectanglesDrawn = 0 : MaxWantedLevel = 6
            Player = New Player(New Ped(New Model("player"), Vector3.Zero))
            Player.Character.PedType = PedType.Player1
            Player.Character.isRequiredForMission = True
            GameCamera = New Camera With {.Position = New Vector3(0, -5, 2)}
            RunningScripts.AddRange({"spcellphone", "spcellphonemain"})
            [Function].Log.Clear()
        End Sub

        ''' <summary>Starts a frame: what was drawn and the mouse's movement belong to the last one.</summary>
        Public Shared Sub NewFrame()
            FrameText.Clear() : SpritesDrawn.Clear() : RectanglesDrawn = 0
            MouseMovement = New Vector2(0, 0) : MouseWheel = 0 : PadJustPressed.Clear()
            If [Function].Log.Count > 100000 Then [Function].Log.RemoveRange(0, 50000)
        End Sub

        Public Shared Sub DrawText(text As String)
            FrameText.Add(text)
        End Sub

        Public Shared Sub ShowMessage(text As String, ms As Integer)
            messages.Add(New KeyValuePair(Of String, Date)(text, Now.AddMilliseconds(ms)))
        End Sub

        ''' <summary>The text on screen now: this frame's drawn text, then the messages still shown.</summary>
        Public Shared Function Screen() As List(Of String)
            messages.RemoveAll(Function(m) m.Value < Now)
            Dim l As New List(Of String)(FrameText)
            For Each m In messages
                l.Add(m.Key)
            Next
            Return l
        End Function

        ''' <summary>Places a map waypoint (Nothing clears it).</summary>
        Public Shared Sub SetWaypoint(pos As Vector3?)
            If Waypoint IsNot Nothing Then Waypoint.Delete()
            Waypoint = Nothing
            If pos.HasValue Then Waypoint = New Blip(pos.Value) With {.Icon = BlipIcon.Misc_Waypoint}
        End Sub

        Private Shared Sub SetPointer(p As Parameter, value As Object)
            Dim ptr = TryCast(p, Pointer)
            If ptr Is Nothing Then Return
            If value IsNot Nothing AndAlso ptr.Type IsNot Nothing AndAlso Not ptr.Type.IsInstanceOfType(value) Then
                If ptr.Type Is GetType(Model) Then
                    value = New Model(CInt(value))
                ElseIf TypeOf value Is IConvertible AndAlso GetType(IConvertible).IsAssignableFrom(ptr.Type) Then
                    value = Convert.ChangeType(value, ptr.Type)
                End If
            End If
            ptr.Value = value
        End Sub

        Private Shared Function Key(p As Object, kind As String, component As Object) As String
            Return DirectCast(p, Base.HandleObject).Handle & "/" & kind & "/" & CInt(component)
        End Function

        ''' <summary>The model the game gives a weapon type: "w_" and the type's name after its class.</summary>
        Public Shared Function WeaponModel(w As Weapon) As Model
            Dim n = w.ToString()
            Return New Model("w_" & n.Substring(n.IndexOf("_"c) + 1).ToLowerInvariant())
        End Function

        ''' <summary>Screen pixel of a world point seen through the current camera; False when behind it.</summary>
        Public Shared Function Project(pos As Vector3, ByRef x As Single, ByRef y As Single) As Boolean
            Dim cam = Game.CurrentCamera
            Dim fwd = Vector3.Normalize(cam.Direction)
            ' The right vector is kept level and up is derived from it, so the camera's roll is
            ' ignored, unlike the game's view.
            Dim right = Vector3.Normalize(New Vector3(fwd.Y, -fwd.X, 0))
            If right.Length = 0 Then right = New Vector3(1, 0, 0)
            Dim up = New Vector3(right.Y * fwd.Z - right.Z * fwd.Y, right.Z * fwd.X - right.X * fwd.Z, right.X * fwd.Y - right.Y * fwd.X)
            Dim d = pos - cam.Position
            Dim depth = d.X * fwd.X + d.Y * fwd.Y + d.Z * fwd.Z
            If depth <= 0.01 Then Return False
            Dim f = 1 / System.Math.Tan(Helper.DegreeToRadian(cam.FOV) / 2)
            Dim aspect = Resolution.Width / Resolution.Height
            Dim sx = (d.X * right.X + d.Y * right.Y + d.Z * right.Z) / depth * f / aspect
            Dim sy = (d.X * up.X + d.Y * up.Y + d.Z * up.Z) / depth * f
            x = CSng((sx + 1) / 2 * Resolution.Width)
            y = CSng((1 - sy) / 2 * Resolution.Height)
            Return System.Math.Abs(sx) <= 1 AndAlso System.Math.Abs(sy) <= 1
        End Function

        Friend Shared Function AnswerNative(name As String, a As Parameter()) As Object
            ' A Pointer passed where a native reads a value is an address, not the value it holds.
            Dim v = Function(i As Integer) If(TypeOf a(i) Is Pointer, a(i), a(i).Value)
            Select Case name.ToUpperInvariant()
                ' These checks answer True at once, so a wait-until-loaded loop ends on its first
                ' pass, where the game answers True only once the request has finished loading.
                Case "HAS_MODEL_LOADED", "HAS_SCRIPT_LOADED", "HAVE_ANIMS_LOADED", "USING_STANDARD_CONTROLS"
                    Return True
                Case "IS_LOOK_INVERTED", "IS_CAR_IN_WATER"
                    Return False
                Case "IS_VEH_DRIVEABLE"
                    Return DirectCast(v(0), Vehicle).Exists() AndAlso DirectCast(v(0), Vehicle).Health > 0
                Case "IS_USING_CONTROLLER"
                    Return UsingController
                Case "IS_BUTTON_PRESSED"
                    Return PadButtons.Contains(CInt(v(1)))
                Case "IS_BUTTON_JUST_PRESSED"
                    Return PadJustPressed.Contains(CInt(v(1)))
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    For i = 0 To 3
                        SetPointer(a(i + 1), Sticks(i))
                    Next
                Case "GET_MOUSE_INPUT"
                    SetPointer(a(0), CInt(MouseMovement.X)) : SetPointer(a(1), CInt(MouseMovement.Y))
                Case "GET_MOUSE_WHEEL"
                    SetPointer(a(0), MouseWheel)
                Case "GET_GROUND_Z_FOR_3D_COORD"
                    ' Every coordinate gets the same GroundZ, where the game gives the height of
                    ' the ground under that point.
                    SetPointer(a(3), GroundZ)
                Case "ADD_BLIP_FOR_COORD"
                    SetPointer(a(3), New Blip(New Vector3(CSng(v(0)), CSng(v(1)), CSng(v(2)))))
                Case "GET_FIRST_BLIP_INFO_ID", "GET_NEXT_BLIP_INFO_ID"
                    If name.ToUpperInvariant().StartsWith("GET_FIRST") Then blipCursor = 0
                    Do While blipCursor < Blips.Count
                        blipCursor += 1
                        If CInt(Blips(blipCursor - 1).Icon) = CInt(v(0)) Then Return Blips(blipCursor - 1)
                    Loop
                    Return Nothing
                Case "GET_GAME_CAM"
                    SetPointer(a(0), GameCamera)
                Case "GET_GAME_VIEWPORT_ID"
                    SetPointer(a(0), 1)
                Case "GET_RADAR_VIEWPORT_ID"
                    SetPointer(a(0), 2)
                Case "GET_VIEWPORT_POS_AND_SIZE"
                    ' The viewport id in a(0) is ignored: every viewport gets the same fixed
                    ' position and size, where the game reports each viewport's own.
                    SetPointer(a(1), 0.03F) : SetPointer(a(2), 0.76F) : SetPointer(a(3), 0.18F) : SetPointer(a(4), 0.2F)
                Case "GET_VIEWPORT_POSITION_OF_COORD"
                    Dim x, y As Single
                    Project(New Vector3(CSng(v(0)), CSng(v(1)), CSng(v(2))), x, y)
                    ' The viewport id in a(3) is ignored, and the point is projected through
                    ' Game.CurrentCamera onto the whole Resolution.
                    SetPointer(a(4), x) : SetPointer(a(5), y)
                Case "CAM_IS_SPHERE_VISIBLE"
                    Dim x, y As Single
                    ' The camera in a(0) and the radius in a(4) are ignored: only the sphere's
                    ' centre is tested against Game.CurrentCamera, where the game tests the whole
                    ' sphere against the given camera.
                    Return Project(New Vector3(CSng(v(1)), CSng(v(2)), CSng(v(3))), x, y)
                Case "GET_FOLLOW_VEHICLE_CAM_SUBMODE"
                    SetPointer(a(0), CameraSubmode)
                Case "IS_WANTED_LEVEL_GREATER"
                    Return DirectCast(v(0), Player).WantedLevel > CInt(v(1))
                Case "ALTER_WANTED_LEVEL"
                    DirectCast(v(0), Player).WantedLevel = System.Math.Min(CInt(v(1)), MaxWantedLevel)
                Case "ALTER_WANTED_LEVEL_NO_DROP"
                    Dim p = DirectCast(v(0), Player)
                    p.WantedLevel = System.Math.Min(System.Math.Max(p.WantedLevel, CInt(v(1))), MaxWantedLevel)
                Case "GET_MAX_WANTED_LEVEL"
                    SetPointer(a(0), MaxWantedLevel)
                Case "SET_MAX_WANTED_LEVEL"
                    MaxWantedLevel = CInt(v(0))
                Case "GET_CHAR_DRAWABLE_VARIATION", "GET_CHAR_TEXTURE_VARIATION"
                    Dim r As Integer = 0
                    clothes.TryGetValue(Key(v(0), If(name.Contains("DRAWABLE"), "m", "t"), v(1)), r)
                    Return r
                Case "GET_NUMBER_OF_CHAR_DRAWABLE_VARIATIONS"
                    ' Every ped and component reports 3 drawables, and the texture counts below
                    ' are the same for every ped, where the game takes these counts from the ped's
                    ' model.
                    Return 3
                Case "GET_NUMBER_OF_CHAR_TEXTURE_VARIATIONS" ' drawable d has d + 1 textures
                    Return CInt(v(2)) + 1
                Case "SET_CHAR_COMPONENT_VARIATION"
                    clothes(Key(v(0), "m", v(1))) = CInt(v(2))
                    clothes(Key(v(0), "t", v(1))) = CInt(v(3))
                Case "GET_CHAR_PROP_INDEX"
                    Dim r As Integer
                    If Not clothes.TryGetValue(Key(v(0), "p", v(1)), r) Then r = -1
                    SetPointer(a(2), r)
                Case "CLEAR_ALL_CHAR_PROPS"
                    For Each k In clothes.Keys.Where(Function(c) c.StartsWith(DirectCast(v(0), Base.HandleObject).Handle & "/p/")).ToList()
                        clothes.Remove(k)
                    Next
                Case "SET_CHAR_PROP_INDEX"
                    clothes(Key(v(0), "p", v(1))) = CInt(v(2))
                Case "IS_VEHICLE_EXTRA_TURNED_ON"
                    Return clothes.ContainsKey(Key(v(0), "x", v(1)))
                Case "TURN_OFF_VEHICLE_EXTRA"
                    If CBool(v(2)) Then clothes.Remove(Key(v(0), "x", v(1))) Else clothes(Key(v(0), "x", v(1))) = 1
                Case "IS_CAR_TYRE_BURST"
                    Return clothes.ContainsKey(Key(v(0), "b", v(1)))
                Case "BURST_CAR_TYRE"
                    clothes(Key(v(0), "b", v(1))) = 1
                Case "GET_WEAPONTYPE_MODEL"
                    SetPointer(a(1), WeaponModel(CType(CInt(v(0)), Weapon)).Hash)
                Case "GET_PED_OBJECT_IS_ATTACHED_TO"
                    Return TryCast(DirectCast(v(0), Entity).AttachedTo, Ped)
                Case "IS_CHAR_PLAYING_ANIM"
                    Return DirectCast(v(0), Ped).Animation.isPlaying(CStr(v(1)), CStr(v(2)))
                Case "GET_CHAR_ANIM_CURRENT_TIME"
                    ' The animation time is always 0 here, however long the animation has played.
                    SetPointer(a(3), 0.0F)
                Case "WARP_CHAR_INTO_CAR"
                    DirectCast(v(0), Ped).WarpIntoVehicle(DirectCast(v(1), Vehicle), VehicleSeat.Driver)
                Case "DAMAGE_CHAR"
                    DirectCast(v(0), Ped).Health -= CInt(v(1))
                Case "SET_CHAR_COLLISION"
                    DirectCast(v(0), Ped).Collision = CBool(v(1))
                Case "SET_OBJECT_INITIAL_VELOCITY"
                    DirectCast(v(0), Entity).Velocity = New Vector3(CSng(v(1)), CSng(v(2)), CSng(v(3)))
                Case "GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT"
                    Return RunningScripts.FindAll(Function(s) s = CStr(v(0)).ToLowerInvariant()).Count
                Case "START_NEW_SCRIPT"
                    RunningScripts.Add(CStr(v(0)).ToLowerInvariant())
                Case "TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME"
                    RunningScripts.RemoveAll(Function(s) s = CStr(v(0)).ToLowerInvariant())
                Case "LOAD_TXD", "GET_TXD", "GET_TEXTURE", "GET_TEXTURE_FROM_STREAMED_TXD"
                    ' Each texture dictionary and texture answers 1 here, whatever its name, and
                    ' nothing is loaded.
                    Return 1
                Case "START_PTFX", "START_PTFX_ON_OBJ", "START_PTFX_ON_PED", "START_PTFX_ON_PED_BONE", "START_PTFX_ON_VEH"
                    ' No effect is started: the returned id is just the log's length after this
                    ' call, not a handle the game made.
                    Return [Function].Log.Count
                Case "DISPLAY_TEXT_WITH_LITERAL_STRING"
                    DrawText(CStr(v(3)))
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW", "PRINT_STRING_WITH_LITERAL_STRING"
                    ShowMessage(CStr(v(1)), CInt(v(2)))
                Case "PRINT_BIG", "PRINT_NOW"
                    ShowMessage(CStr(v(0)), CInt(v(1)))
                Case "PRINT_WITH_NUMBER_BIG", "PRINT_WITH_NUMBER_NOW"
                    ShowMessage(CStr(v(1)), CInt(v(2)))
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Dim o = DirectCast(v(0), Entity)
                    ' Coming within 2 units of another entity whose collision is on counts as a
                    ' hit, a distance test in place of the game's physical contact.
                    Return o.RecordsCollisions AndAlso (o.HasCollided OrElse Entities.Exists(Function(e) e IsNot o AndAlso e.Collision AndAlso e.Position.DistanceTo(o.Position) < 2))
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    DirectCast(v(0), Entity).RecordsCollisions = CBool(v(1))
                    If Not CBool(v(1)) Then DirectCast(v(0), Entity).HasCollided = False
                Case "SET_CAR_COLLISION"
                    DirectCast(v(0), Entity).Collision = CBool(v(1))
                Case "ATTACH_OBJECT_TO_CAR", "ATTACH_CAR_TO_CAR", "ATTACH_PED_TO_CAR"
                    DirectCast(v(0), Entity).AttachToVehicle(DirectCast(v(1), Vehicle), New Vector3(CSng(v(3)), CSng(v(4)), CSng(v(5))), Vector3.Zero)
                Case "DETACH_OBJECT", "DETACH_CAR"
                    DirectCast(v(0), Entity).Detach()
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
