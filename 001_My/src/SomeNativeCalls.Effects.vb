' Wraps game native calls for sounds, particle effects, animations, drawing, collision and the
' player's wanted level, plus small parsing and number helpers. Most methods pass their arguments
' straight to one native, splitting vectors into X, Y, Z in the order the native expects. Shared
' handles link the calls: startPTFX methods return an effect handle for updatePTFX and stopPTFX,
' and the sound ID is what stopSound takes. game_camera and CoordToScreen cache native results in
' instance fields on first use, so later calls reuse them.
Imports GTA
Imports GTA.Native

Partial Public Class SomeNativeCalls

    ''' <summary>
    ''' Returns iDefault for null, empty or non-numeric text and for values outside the Int32 range;
    ''' parsing follows the current culture.
    ''' </summary>
    Public Shared Function stringToInt32(ByVal s As String, ByVal iDefault As Integer) As Integer
        Dim i As Integer
        If (Int32.TryParse(s, i)) Then
            Return i
        Else
            Return iDefault
        End If
    End Function


    ''' <summary>
    ''' Parses with the current culture, so the decimal and group separators depend on the machine;
    ''' any text that fails to parse yields dDefault.
    ''' </summary>
    Public Shared Function stringToDouble(ByVal s As String, ByVal dDefault As Double) As Double
        Dim d As Double
        If (Double.TryParse(s, d)) Then
            Return d
        Else
            Return dDefault
        End If
    End Function

    ''' <summary>
    ''' Asks the game for its camera only while the cached gameCam is still Nothing, so after one
    ''' success every call returns the same object. If the conversion gives Nothing, the next call
    ''' tries again and this call falls back to Game.CurrentCamera.
    ''' </summary>
    Public Function game_camera() As GTA.Camera
        If gameCam Is Nothing Then
            Dim gameCamPtr As New GTA.Native.Pointer(GetType(GTA.Camera))
            GTA.Native.Function.Call("GET_GAME_CAM", gameCamPtr)
            gameCam = CType(gameCamPtr, GTA.Camera)
        End If
        If Not gameCam Is Nothing Then Return gameCam

        Return GTA.Game.CurrentCamera
    End Function

    Public Shared Function getSoundID()
        Return GTA.Native.Function.Call(Of Integer)("get_sound_id")
    End Function

    ''' <summary>
    ''' The default ID of -1 is forwarded unchanged; pass an ID from getSoundID to have a value that
    ''' stopSound can later use for this sound.
    ''' </summary>
    Public Shared Sub playSound(ByVal SoundName As String, Optional ByVal ID As Integer = -1)
        GTA.Native.Function.Call("PLAY_SOUND", ID, SoundName)
    End Sub

    Public Shared Sub playSoundFromPos(ByVal SoundName As String, ByVal pos As GTA.Vector3, Optional ByVal ID As Integer = -1)
        GTA.Native.Function.Call("PLAY_SOUND_FROM_POSITION", ID, SoundName, pos.X, pos.Y, pos.Z)
    End Sub

    Public Shared Sub playSoundFromObject(ByVal SoundName As String, ByVal obj As GTA.Object, Optional ByVal ID As Integer = -1)
        GTA.Native.Function.Call("PLAY_SOUND_FROM_OBJECT", ID, SoundName, obj)
    End Sub

    Public Shared Sub playSoundFromPed(ByVal SoundName As String, ByVal ped As GTA.Ped, Optional ByVal ID As Integer = -1)
        GTA.Native.Function.Call("PLAY_SOUND_FROM_PED", ID, SoundName, ped)
    End Sub

    Public Shared Sub playSoundFromVehicle(ByVal SoundName As String, ByVal veh As GTA.Vehicle, Optional ByVal ID As Integer = -1)
        GTA.Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", ID, SoundName, veh)
    End Sub

    Public Shared Sub stopSound(ByVal ID As Integer)
        GTA.Native.Function.Call("STOP_SOUND", ID)
    End Sub

    Public Shared Sub stopPTFX(ByVal ID As Integer)
        GTA.Native.Function.Call("stop_ptfx", ID)
    End Sub

    ''' <summary>
    ''' Returns the integer handle from the native; keep it for updatePTFX and stopPTFX, since no
    ''' other shown method can reach a looping effect once it is started.
    ''' </summary>
    Public Shared Function startPTFX(ByVal ptfx As String, ByVal pos As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    Public Shared Function startPTFXOnPed(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    Public Shared Function startPTFXOnPedBone(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal bone As GTA.Bone, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        ' The bone enum is passed as an integer after the rotation and before the size, matching
        ' this native's argument order.
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CInt(bone), size)
    End Function

    Public Shared Function startPTFXOnObject(ByVal ptfx As String, ByVal obj As GTA.Object, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    Public Shared Function startPTFXOnVehicle(ByVal ptfx As String, ByVal veh As GTA.Vehicle, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    ''' <summary>
    ''' The trigger variants return nothing, so their effects cannot be moved or stopped afterwards
    ''' through this class.
    ''' </summary>
    Public Shared Sub triggerPTFX(ByVal ptfx As String, ByVal pos As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    Public Shared Sub triggerPTFXOnPed(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    Public Shared Sub triggerPTFXOnPedBone(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal bone As GTA.Bone, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CInt(bone), size)
    End Sub

    Public Shared Sub triggerPTFXOnObject(ByVal ptfx As String, ByVal obj As GTA.Object, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    Public Shared Sub triggerPTFXOnVehicle(ByVal ptfx As String, ByVal veh As GTA.Vehicle, ByVal offset As GTA.Vector3, ByVal rot As GTA.Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    ''' <summary>
    ''' Takes a handle returned by one of the startPTFX methods and replaces the stored offset and
    ''' rotation.
    ''' </summary>
    Public Shared Sub updatePTFX(ByVal ID As Integer, ByVal newPos As GTA.Vector3, ByVal newRot As GTA.Vector3)
        GTA.Native.Function.Call("UPDATE_PTFX_OFFSETS", ID, newPos.X, newPos.Y, newPos.Z, newRot.X, newRot.Y, newRot.Z)
    End Sub

    Public Sub setAnimPercent(ByVal p As GTA.Ped, ByVal animSetName As String, ByVal animName As String, ByVal percent As Double)
        ' A null ped means the local player's character; the other animation helpers apply the
        ' same rule.
        If (p Is Nothing) Then p = GTA.Game.LocalPlayer.Character
        GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", p, animSetName, animName, percent)
    End Sub

    Public Sub setAnimSpeed(ByVal p As GTA.Ped, ByVal animSetName As String, ByVal animName As String, ByVal speed As Double)
        If (p Is Nothing) Then p = GTA.Game.LocalPlayer.Character
        GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", p, animSetName, animName, speed)
    End Sub

    Public Sub setAllAnimsSpeed(ByVal p As GTA.Ped, ByVal speed As Double)
        If (p Is Nothing) Then p = GTA.Game.LocalPlayer.Character
        GTA.Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", p, speed)
    End Sub

    ''' <summary>
    ''' Starts the animation, then polls isPlaying for it. Each pass subtracts 10 from a budget of
    ''' 100 and waits 10 ms, so there are at most 10 waits. The result is True only while budget
    ''' remains; if the animation starts on the tenth pass, the count is already 0 and False is
    ''' returned.
    ''' </summary>
    Public Function securePlayAnim(ByVal p As GTA.Ped, ByVal animset As GTA.AnimationSet, ByVal animName As String, ByVal speed As Double, Optional ByVal animFlag As GTA.AnimationFlags = GTA.AnimationFlags.None) As Boolean
        If (p Is Nothing) Then p = GTA.Game.LocalPlayer.Character

        'play animation
        p.Animation.Play(animset, animName, CSng(speed), animFlag)

        Dim timeOutCount As Double = 100
        Dim waitTime As Double = 10

        While (timeOutCount > 0 AndAlso Not p.Animation.isPlaying(animset, animName))
            timeOutCount -= waitTime
            GTA.Game.WaitInCurrentScript(CInt(waitTime))
        End While

        Return timeOutCount > 0
    End Function

    ''' <summary>
    ''' Returns True only when the native reports the animation playing and its current time, read
    ''' through a Single pointer, is below timeToIgnore. With the default 2, a current time of 0.5
    ''' gives True.
    ''' </summary>
    Public Function isPlayingAnim(ByVal p As GTA.Ped, ByVal animSet As String, ByVal animName As String, Optional timeToIgnore As Double = 2) As Boolean
        If (p Is Nothing) Then p = GTA.Game.LocalPlayer.Character
        isPlayingAnim = GTA.Native.Function.Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", p, animSet, animName)
        If isPlayingAnim Then
            Dim timePtr = New GTA.Native.Pointer(GetType(Single))
            GTA.Native.Function.Call("GET_CHAR_ANIM_CURRENT_TIME", p, animSet, animName, timePtr)
            isPlayingAnim = timePtr.Value < timeToIgnore
        End If
    End Function

    ''' <summary>
    ''' Requests the set, then polls HAVE_ANIMS_LOADED every 10 ms. With the default 1000 that is at
    ''' most 100 waits. The counters are Int16, so iTimeout is limited to 32767. Returns False when
    ''' the wait ran out.
    ''' </summary>
    Public Function loadAnimSet(ByVal sAnimSet As String, Optional ByVal iTimeout As Int16 = 1000) As Boolean
        Dim iWaited As Int16 = 0

        GTA.Native.Function.Call("request_anims", sAnimSet)

        While (iWaited < iTimeout AndAlso Not GTA.Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", sAnimSet))
            iWaited += 10
            GTA.Game.WaitInCurrentScript(10)
        End While

        Return (iWaited < iTimeout)
    End Function

    ''' <summary>
    ''' Inclusive tolerance test: closeTo(10.5, 10, 0.5) is True, closeTo(10.6, 10, 0.5) is False.
    ''' </summary>
    Public Shared Function closeTo(ByVal iNumber As Double, ByVal iDesiredNumber As Double, ByVal iMaxVar As Double) As Boolean
        Return (Math.Abs(iNumber - iDesiredNumber) <= iMaxVar)
    End Function

    Public Sub drawCorona(ByVal pos As GTA.Vector3, ByVal diameter As Double, ByVal red As Int16, ByVal green As Int16, ByVal blue As Int16)
        ' The two fixed zeros between the diameter and the colour are always sent; the Int16
        ' colour parts are widened to Integer for the native.
        GTA.Native.Function.Call("draw_corona", pos.X, pos.Y, pos.Z, diameter, 0, 0, CInt(red), CInt(green), CInt(blue))
    End Sub

    Public Shared Sub drawCheckpoint(ByVal pos As GTA.Vector3, ByVal diameter As Double, ByVal red As Int16, ByVal green As Int16, ByVal blue As Int16, ByVal alpha As Int16)
        GTA.Native.Function.Call("DRAW_CHECKPOINT_WITH_ALPHA", pos.X, pos.Y, pos.Z, diameter, CInt(red), CInt(green), CInt(blue), CInt(alpha))
    End Sub

    Public Sub setCarCollision(ByVal car As GTA.Vehicle, ByVal bCollision As Boolean)
        GTA.Native.Function.Call("set_car_collision", car, bCollision)
    End Sub

    Public Sub setPedCollision(ByVal ped As GTA.Ped, ByVal bCollision As Boolean)
        GTA.Native.Function.Call("SET_CHAR_COLLISION", ped, bCollision)
    End Sub

    Public Function getWantedLevel() As Integer
        Dim retval As Integer
        'check if wantd 6
        If GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 5) Then
            retval = 6
        ElseIf GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 4) Then
            retval = 5
        ElseIf GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 3) Then
            retval = 4
        ElseIf GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 2) Then
            retval = 3
        ElseIf GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 1) Then
            retval = 2
        ElseIf GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 0) Then
            retval = 1
        Else
            retval = 0
        End If
        Return retval
    End Function

    Public Function CoordToScreen(posOn3D As GTA.Vector3) As GTA.Vector2
        Try
            ' The viewport ID is fetched only while bGetGameViewPortID is set, then reused by
            ' every later call.
            If (bGetGameViewPortID) Then
                Dim vpp As New GTA.Native.Pointer(GetType(Integer))
                GTA.Native.Function.Call("GET_GAME_VIEWPORT_ID", vpp)
                gameViewPortID = CInt(vpp.Value)
                bGetGameViewPortID = False
            End If

            ' http://gtaforums.com/topic/705667-draw-icon-at-coordinates/page__view__findpost__p__1147304281
            GTA.Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", posOn3D.X, posOn3D.Y, posOn3D.Z, gameViewPortID, X_3dTo2d_Pointer, Y_3dTo2d_Pointer)
            Return New GTA.Vector2(X_3dTo2d_Pointer.Value, Y_3dTo2d_Pointer.Value)
        Catch
            ' Any exception gives (0, 0), which callers cannot tell apart from a real point at
            ' that screen position.
            Return New GTA.Vector2(0.0F, 0.0F)
        End Try
    End Function

    Public Function isCoordVisible(ByVal WorldCoord As GTA.Vector3, Optional ByVal AreaSize As Double = 1, Optional ByVal bSphereMode As Boolean = True) As Boolean
        Try
            Dim Visible As Boolean = False
            ' In sphere mode the camera native is asked first. If it reports not visible, or
            ' sphere mode is off, the direction check below is used.
            If (bSphereMode) Then Visible = GTA.Native.Function.Call(Of Boolean)("CAM_IS_SPHERE_VISIBLE", Game.CurrentCamera, WorldCoord.X, WorldCoord.Y, WorldCoord.Z, AreaSize)
            If (Not (Visible)) Then
                Dim CamCoord As Vector3 = Game.CurrentCamera.Position
                Dim Distance As Double = CamCoord.DistanceTo(WorldCoord)
                ' Projects a point along the camera direction at the same distance as the target.
                ' The target counts as visible when it lies closer to that point than the camera
                ' does. If Direction has length one, this accepts targets within 60 degrees of the
                ' view axis.
                Dim CheckCoord As Vector3 = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * CSng(Distance))
                Visible = (CheckCoord.DistanceTo(WorldCoord) < Distance)
            End If
            Return Visible
        Catch
            Return False
        End Try
    End Function

    Public Sub changeWantedLevel(ByVal stars As Int16, Optional ByVal bNoDrop As Boolean = True)
        ' Raises the maximum wanted level if it is below the requested stars; any error while
        ' doing so is ignored and the change still proceeds.
        Try
            'check if wanted > maxWanted
            Dim maxWanted As New GTA.Native.Pointer(GetType(Integer))
            GTA.Native.Function.Call("GET_MAX_WANTED_LEVEL", maxWanted)
            If maxWanted.Value < stars Then GTA.Native.Function.Call("SET_MAX_WANTED_LEVEL", CInt(stars))
        Catch : End Try

        ' Above four stars the maximum is set to 6 regardless. For example, stars = 5 with a
        ' maximum of 4 first sets 5, then 6.
        If stars > 4 Then GTA.Native.Function.Call("SET_MAX_WANTED_LEVEL", 6)
        If bNoDrop = True Then
            GTA.Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Game.LocalPlayer, CInt(stars))
        Else
            GTA.Native.Function.Call("ALTER_WANTED_LEVEL", Game.LocalPlayer, CInt(stars))
        End If

        ' Forces the altered level to take effect at once rather than waiting for the game to
        ' apply it.
        GTA.Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
    End Sub
End Class
