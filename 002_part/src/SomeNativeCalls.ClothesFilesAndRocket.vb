' Reads and changes a character's clothing components and props through game natives. It also
' draws rectangles, marks nearby vehicles and peds as mission entities for a while, toggles
' vehicle extras without other side effects, reads the vehicle camera submode, hashes the script's
' own DLL and saves JPEG screenshots. The nested TRocket class is a small state machine: attach()
' parks a rocket object on a vehicle, shoot() detaches and launches it, and tick(), called every
' frame, steers it, decides when it explodes and reattaches it 100 ms later. The two
' protectEntities overloads share four lists, so the scanning overload must be paired with the
' parameterless one to clear the flags again.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class SomeNativeCalls
    ''' <summary>
    ''' Component indexes passed as the component argument of the char variation and prop natives
    ''' below; callers choose a body slot with these constants.
    ''' </summary>
    Public Const clothes_head As Short = 0
    Public Const clothes_hair As Short = 7
    Public Const clothes_teeth As Short = 9
    Public Const clothes_upper As Short = 1
    Public Const clothes_hands As Short = 4
    Public Const clothes_suse As Short = 3
    Public Const clothes_sus2 As Short = 8
    Public Const clothes_lower As Short = 2
    Public Const clothes_feet As Short = 5

    Public Shared Function getCharDrawableVariation(ByVal p As Ped, ByVal component As Integer) As Integer
        Return [Function].Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, component)
    End Function
    Public Shared Function getCharTextureVar(ByVal p As Ped, ByVal component As Integer) As Integer
        Return [Function].Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, component)
    End Function
    ''' <summary>
    ''' Returns the highest usable texture index, not the count: the native count minus one, clamped
    ''' to 0 so a drawable with no textures still gives a valid index. With compVar left at -1 the
    ''' character's current drawable is used. Example: 3 textures gives 2, and 0 textures gives 0.
    ''' </summary>
    Public Shared Function getCharMaxTetureVar(ByVal p As Ped, ByVal component As Integer, Optional ByVal compVar As Integer = -1) As Integer
        Dim compVar2 As Integer
        If compVar = -1 Then
            compVar2 = getCharDrawableVariation(p, component)
        Else
            compVar2 = compVar
        End If

        Dim returnValue As Integer = [Function].Call(Of Integer)("GET_NUMBER_OF_CHAR_TEXTURE_VARIATIONS", p, component, compVar2) - 1
        If returnValue < 0 Then returnValue = 0

        Return returnValue
    End Function
    Public Shared Function getCharMaxDrawableVar(ByVal p As Ped, ByVal component As Integer) As Integer
        ' Uses the same count-minus-one clamp as the texture variant: 5 drawables gives a top
        ' index of 4, and an empty slot gives 0.
        Dim returnValue As Integer = [Function].Call(Of Integer)("GET_NUMBER_OF_CHAR_DRAWABLE_VARIATIONS", p, component) - 1
        If returnValue < 0 Then returnValue = 0
        Return returnValue
    End Function
    Public Shared Function getCharPropIndex(ByVal p As Ped, ByVal component As Integer) As Integer
        Dim tmpPointer As New Native.Pointer(GetType(Integer))
        [Function].Call("GET_CHAR_PROP_INDEX", p, component, tmpPointer)
        ' A negative result from the native is reported as 0, so callers cannot tell an empty prop
        ' slot from prop index 0.
        If tmpPointer.Value < 0 Then
            tmpPointer.SetValue(0)
        End If
        Return tmpPointer.Value
    End Function

    Public Shared Function setCharPropIndex(ByVal p As Ped, ByVal component As Integer, ByVal index As Integer)
        [Function].Call("SET_CHAR_PROP_INDEX", p, component, index)
    End Function

    Public Shared Function setCharDrawableVar(ByVal p As Ped, ByVal component As Integer, ByVal compVar As Integer, ByVal texVar As Integer) As Boolean
        ' The drawable is read before the change so the return value can report whether the native
        ' actually switched it.
        Dim currCompVar As Integer = getCharDrawableVariation(p, component)
        ' The texture limit is taken for the requested drawable, not the current one, because each
        ' drawable has its own texture count.
        Dim limite As Integer = getCharMaxTetureVar(p, component, compVar)
        ' An out-of-range texture falls back to 0 rather than being clamped to the maximum: with a
        ' limit of 2, texVar 5 is applied as 0 while texVar 2 is kept.
        If texVar <= limite Then
            limite = texVar
        Else
            limite = 0
        End If
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, component, compVar, limite)

        ' True only when the drawable index differs afterwards; applying the current drawable
        ' again with a new texture returns False even though the texture changed.
        Return (Not currCompVar = getCharDrawableVariation(p, component))
    End Function
    Public Shared Sub drawRect(ByVal xPercent As Double, ByVal yPercent As Double, ByVal wPercent As Double, ByVal hPercent As Double, ByVal col As System.Drawing.Color)
        ' Passes the four position and size values unchanged and splits the colour into its R, G,
        ' B and A bytes, in the argument order DRAW_RECT receives here.
        [Function].Call("DRAW_RECT", xPercent, yPercent, wPercent, hPercent, col.R, col.G, col.B, col.A)
    End Sub

    ''' <summary>
    ''' Entities that protectEntities flagged as required for mission; the parameterless overload
    ''' walks these lists to clear the flag and then empties them.
    ''' </summary>
    Private Shared tmpProtectCarList As New List(Of Vehicle)
    Private Shared tmpProtectPedList As New List(Of Ped)

    ''' <summary>
    ''' Candidates from the last world scan, refreshed at most once per second so that a per-frame
    ''' call does not query the world every time.
    ''' </summary>
    Private Shared tmpCarsToProtect As New List(Of Vehicle)
    Private Shared tmpPedsToProtect As New List(Of Ped)
    Private Shared timeReloadProtectedVehicles As DateTime = Now
    Public Shared Sub protectEntities(ByVal pos As Vector3, ByVal round As Double)
        ' Rescans only after more than 1000 ms; between rescans the cached candidate lists are
        ' reused.
        If Now.Subtract(timeReloadProtectedVehicles).TotalMilliseconds > 1000 Then
            timeReloadProtectedVehicles = Now

            tmpCarsToProtect.Clear()
            tmpPedsToProtect.Clear()

            ' The scan radius is three times round, so a round of 10 collects entities within 30
            ' units.
            For Each x As Vehicle In World.GetVehicles(pos, round * 3)
                Try
                    If x IsNot Nothing Then tmpCarsToProtect.Add(x)
                Catch
                End Try
            Next
            For Each x As Ped In World.GetPeds(pos, round * 3)
                Try
                    If x IsNot Nothing Then tmpPedsToProtect.Add(x)
                Catch
                End Try
            Next
        End If

        For Each x As Vehicle In tmpCarsToProtect
            Try
                ' Only entities not already required for mission are flagged and recorded, so the
                ' release overload never clears a flag that other code set.
                If x IsNot Nothing AndAlso Not x.isRequiredForMission Then
                    x.isRequiredForMission = True
                    tmpProtectCarList.Add(x)
                End If
            Catch
            End Try
        Next

        For Each x As Ped In tmpPedsToProtect
            Try
                If x IsNot Nothing AndAlso Not x.isRequiredForMission Then
                    x.isRequiredForMission = True
                    tmpProtectPedList.Add(x)
                End If
            Catch
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Despite its name, this overload undoes the other one: it clears isRequiredForMission on
    ''' every entity recorded in the two lists and then empties them. Each entity has its own Try,
    ''' so a deleted entity does not stop the rest.
    ''' </summary>
    Public Shared Sub protectEntities()
        Try
            For Each x As Vehicle In tmpProtectCarList
                Try
                    If x IsNot Nothing Then x.isRequiredForMission = False
                Catch
                End Try
            Next
        Catch
        End Try

        tmpProtectCarList.Clear()

        Try
            For Each x As Ped In tmpProtectPedList
                Try
                    If x IsNot Nothing Then x.isRequiredForMission = False
                Catch
                End Try
            Next
        Catch
        End Try

        tmpProtectPedList.Clear()
    End Sub
    Public Shared Function isVehExtraON(ByVal v As GTA.Vehicle, ByVal extraID As Short) As Boolean
        Return [Function].Call(Of Boolean)("IS_VEHICLE_EXTRA_TURNED_ON", v, extraID)
    End Function
    Public Shared Sub safeToggleExtraOff(ByVal v As Vehicle, ByVal extraID As Short, ByVal bOFF As Boolean)
        ' Extra IDs of 0 or below are ignored.
        If extraID <= 0 Then Exit Sub

        ' Tyre states for wheels 0, 1, 4 and 5 and the three health values are captured before the
        ' toggle. Afterwards they are written back and the recorded tyres are burst again, so
        ' whatever the toggle did to them is undone. Other wheels are not tracked.
        Dim tyre0Burst As Boolean = [Function].Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 0)
        Dim tyre1Burst As Boolean = [Function].Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 1)
        Dim tyre4Burst As Boolean = [Function].Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 4)
        Dim tyre5Burst As Boolean = [Function].Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 5)

        Dim tmpHealth As Double = v.Health
        Dim tmpEngine As Double = v.EngineHealth
        Dim tmpPetrolTank As Double = v.PetrolTankHealth
        [Function].Call("TURN_OFF_VEHICLE_EXTRA", v, extraID, bOFF)
        v.Health = tmpHealth
        v.EngineHealth = tmpEngine
        v.PetrolTankHealth = tmpPetrolTank
        If tyre0Burst Then
            [Function].Call("BURST_CAR_TYRE", v, 0)
        End If
        If tyre1Burst Then
            [Function].Call("BURST_CAR_TYRE", v, 1)
        End If
        If tyre4Burst Then
            [Function].Call("BURST_CAR_TYRE", v, 4)
        End If
        If tyre5Burst Then
            [Function].Call("BURST_CAR_TYRE", v, 5)
        End If

    End Sub

    Public Shared Function getCamSubMode() As Short
        Try
            ' Reads the follow-vehicle camera submode. If it is not 5 but a cinematic camera
            ' exists, 5 is reported instead, so callers see one value for both cases. Any
            ' exception returns -1.
            Dim currentCameraSubMode As New Native.Pointer(GetType(Integer))
            [Function].Call("GET_FOLLOW_VEHICLE_CAM_SUBMODE", currentCameraSubMode)
            If currentCameraSubMode.Value <> 5 Then
                'curr camera is not the one I want
                Dim tmpPointer As New Native.Pointer(GetType(Camera))
                [Function].Call("GET_CINEMATIC_CAM", tmpPointer)
                If tmpPointer.Value IsNot Nothing Then
                    currentCameraSubMode.SetValue(5)
                End If
            End If
            Return currentCameraSubMode.Value
        Catch
        End Try
        Return -1
    End Function
    Public Shared Function getFileHash(ByVal sFile As String) As String
        ' The file is opened read-only with read sharing, so it can be read while other readers
        ' hold it open. Any IO error propagates to the caller.
        Dim stream As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
        Dim md5ser As New MD5CryptoServiceProvider()
        md5ser.ComputeHash(stream)
        stream.Close()
        stream.Dispose()

        Dim hash() As Byte = md5ser.Hash
        Dim builder As New StringBuilder

        ' Each MD5 byte is appended as uppercase hexadecimal, with no separators.
        For Each b As Byte In hash
            builder.Append(String.Format("{0:X1}", b))
        Next
        'Return the hexadecimal string. 
        Return builder.ToString
    End Function
    Public Shared Sub getMyHash()
        ' The assembly name gets .dll appended and is looked up in the scripts folder under the
        ' current directory. The hash line goes to a per-script text file in a hash-list folder
        ' there. The hash is computed outside the Try, so a missing DLL throws to the caller,
        ' while failures creating the folder or writing the file are swallowed.
        Dim sFile As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".dll"
        Dim currDir As String = IO.Directory.GetCurrentDirectory
        currDir &= "\scripts\"  'sometimes it returns menyoo dir. I force this path
        Dim destFile As String = currDir & Path.GetFileName(sFile)
        Dim myHash As String = getFileHash(destFile)
        Try
            If Not IO.Directory.Exists(".\scripts\BRIROVIA.Mods.HashList\") Then
                IO.Directory.CreateDirectory(".\scripts\BRIROVIA.Mods.HashList\")
            End If
            ' A StreamWriter opened on a path overwrites the file, so the file holds only the
            ' latest line, in the form 'name: hash'.
            Dim myStream As New StreamWriter(".\scripts\BRIROVIA.Mods.HashList\" & sFile & "_hash.txt")
            myStream.Write(Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name) & ": " & myHash)
            myStream.Close()
            myStream.Dispose()
        Catch

        End Try
    End Sub
    Public Shared Function TakeScreenShot(ByVal bWindowed As Boolean, ByVal path As String) As Boolean
        Dim imageHeight As Integer
        Dim imageWidth As Integer

        ' Windowed mode trims the capture for the window frame. At 1680x1050 the image is 1583x950
        ' (width minus 5.8 percent, height minus 9.5 percent), and the copy starts at screen point
        ' (92, 58), 5.5 percent in from the left and top edges.
        If bWindowed Then
            imageWidth = Game.Resolution.Width - (Game.Resolution.Width * 0.058)
            imageHeight = Game.Resolution.Height - (Game.Resolution.Height * 0.095)
        Else
            imageWidth = Game.Resolution.Width
            imageHeight = Game.Resolution.Height
        End If

        Dim screenSize As Size = New Size(imageWidth, imageHeight)
        Dim myImage As Bitmap = New Bitmap(imageWidth, imageHeight)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(myImage)

        If bWindowed Then
            g.CopyFromScreen(New Point(Game.Resolution.Width * 0.055, Game.Resolution.Height * 0.055), New Point(0, 0), screenSize)
        Else
            g.CopyFromScreen(New Point(0, 0), New Point(0, 0), screenSize)
        End If

        Dim qualityEncoder As System.Drawing.Imaging.Encoder
        Dim EncoderParams As EncoderParameters
        Dim iEncoderComp As EncoderParameter

        ' A single Quality parameter of 100, the top of the JPEG quality range, is passed to the
        ' encoder.
        qualityEncoder = System.Drawing.Imaging.Encoder.Quality
        EncoderParams = New EncoderParameters(1)
        iEncoderComp = New EncoderParameter(qualityEncoder, CLng(100))
        EncoderParams.Param(0) = iEncoderComp


        myImage.Save(path, GetEncoder(ImageFormat.Jpeg), EncoderParams)
        g.Dispose()
        myImage.Dispose()

        ' Success is judged only by whether a file exists at path after the save.
        Return IO.File.Exists(path)

    End Function
    Public Shared Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo

        ' Searches the installed codecs for the one whose FormatID equals the format's GUID;
        ' returns Nothing if none matches.
        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageDecoders()

        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing

    End Function
    ''' <summary>
    ''' A rocket launched from a vehicle-mounted object. Rocket must be set to an object and
    ''' carToAttach to a vehicle. attach() parks it, shoot() launches it, and tick() must run every
    ''' frame to steer, explode and reattach it. ready blocks a second shot until the rocket is
    ''' reattached, and released marks the flight phase.
    ''' </summary>
    Public Class TRocket
        Public sRocketModel As String = "cj_rpg_rocket"
        Public explosionForce As Double = 100
        Public carToAttach As GTA.Vehicle = Nothing
        Public attachOffset As Vector3
        Public attachRot As Vector3
        Public visibleWhenIdle As Boolean = False
        Public visibleWhenFlying As Boolean = True
        Public ptfxLaunch As String = ""
        Public ptfxForFlight As String = "weap_rocket_player"
        Public shootSound As String = "general_explosions_lows_grenade_explosion_r"
        Public shootSound2 As String = "slo_mo_rocket_launch_grenade_2"
        Public flightSound As String = "GENERAL_WEAPONS_ROCKET_LOOP"

        ''' <summary>
        ''' Sound and particle handles from the game; -1 means none, and stopFX stops only handles
        ''' above 0.
        ''' </summary>
        Public flightSoundID As Integer = -1
        Public ptfxIDFlight As Integer = -1

        Public soundExplosion As String = ""
        Public camShakeExplosion As Double = 1
        Public explosionVisible As Boolean = True
        Public PTFXExplosion As String = ""
        Public flightSpeed As Double = 80
        Public PTFXExplosionSize As Double = 1
        Public released As Boolean = False
        Public shootDir As Vector3
        Public targetVeh As GTA.Vehicle = Nothing
        Public targetPed As GTA.Ped = Nothing
        ''' <summary>
        ''' Milliseconds after launch during which collisions are discarded, so the rocket does not
        ''' explode on its own launcher; 0 turns the window off.
        ''' </summary>
        Public timeWaitAfterShootValue As Integer = 100
        Dim timeWaitAfterShoot As DateTime = Now
        Dim timeOut As DateTime = Now
        ''' <summary>
        ''' Flight time limit in milliseconds, after which tick forces the explosion even without a
        ''' collision; 0 or less turns it off.
        ''' </summary>
        Dim timeOutValue As Short = 3000
        ''' <summary>
        ''' Blend factor in tick between the vehicle's facing and shootDir. It is reset to 0 on each
        ''' shot and raised by 0.1 per tick up to 1.
        ''' </summary>
        Public coefTarget As Double = 0
        Dim timeWaitReattach As DateTime = Now
        Dim ready As Boolean = True

        Public Sub stopFX()
            If ptfxIDFlight > 0 Then
                stopPTFX(ptfxIDFlight)
            End If
            If flightSoundID > 0 Then
                stopSound(flightSoundID)
            End If
        End Sub
        Public Sub attach()
            ' Returns the rocket to the idle state: the flags allow a new shot, flight effects and
            ' the loop sound are stopped, and visibility follows visibleWhenIdle.
            ready = True
            released = False
            stopFX()
            Rocket.AttachToVehicle(carToAttach, attachOffset, attachRot)
            Rocket.Visible = visibleWhenIdle
        End Sub

        Public Rocket As GTA.Object = Nothing
        Public explosionPos As Vector3

        Public Function shoot(ByVal dir As Vector3) As Boolean
            Try
                ' A missing rocket, or one not yet reattached, throws into the local Catch, so the
                ' method returns False without launching.
                If Rocket Is Nothing OrElse Not ready Then Throw New Exception("error")

                shootDir = dir
                ' Collision recording is switched off and on again before detaching; tick uses the
                ' same pair to discard collisions inside the grace window.
                object_setRecordCollisions(Rocket, False)
                object_setRecordCollisions(Rocket, True)
                Rocket.Detach()
                Rocket.Visible = visibleWhenFlying
                If ptfxForFlight <> "" Then
                    ptfxIDFlight = startPTFXOnObject(ptfxForFlight, Rocket, Vector3.Zero, Vector3.Zero, 1)
                End If

                ' Both timers restart here: timeWaitAfterShoot drives the collision grace window
                ' and timeOut drives the forced explosion.
                timeWaitAfterShoot = Now
                timeOut = Now
                coefTarget = 0
                Rocket.ApplyForce(shootDir * flightSpeed)

                If flightSound <> "" Then
                    ' A sound ID is fetched once and kept across shots; the loop sound plays only
                    ' while the ID is positive.
                    If flightSoundID <= 0 Then
                        flightSoundID = getSoundID()
                    End If

                    If flightSoundID > 0 Then
                        playSoundFromObject(flightSound, Rocket, flightSoundID)
                    End If
                End If

                If shootSound <> "" Then
                    playSoundFromVehicle(shootSound, carToAttach)
                End If
                If shootSound2 <> "" Then
                    playSoundFromVehicle(shootSound2, carToAttach)
                End If

                ' These flags are set last, so an exception in any step above leaves the rocket
                ' ready and the method returns False.
                released = True
                ready = False

                Return True

            Catch
            End Try

            Return False
        End Function

        Public fakeExplosionRadius As Double = 0
        Public protectedPedsList As New List(Of GTA.Ped)

        ''' <summary>
        ''' Per-frame driver. While released it either explodes, returning True once, or steers the
        ''' rocket. While idle it reattaches the rocket 100 ms after the last explosion. Every other
        ''' path, including exceptions, returns False.
        ''' </summary>
        Public Function tick()
            Try
                If released Then
                    If timeOutValue > 0 Then
                        ' Once the flight has lasted longer than timeOutValue, the explosion code
                        ' runs even without a collision.
                        If Now.Subtract(timeOut).TotalMilliseconds > timeOutValue Then GoTo explo
                    End If

                    If Not object_hasCollided(Rocket) Then
                        GoTo noExplo
                    End If

explo:
                    ' A collision inside the grace window is discarded by resetting collision
                    ' recording, and the tick ends with False. After the window, or on a timeout
                    ' with no collision, the explosion goes ahead.
                    If object_hasCollided(Rocket) Then
                        If timeWaitAfterShootValue > 0 Then
                            If Now.Subtract(timeWaitAfterShoot).TotalMilliseconds <= timeWaitAfterShootValue Then
                                object_setRecordCollisions(Rocket, False)
                                object_setRecordCollisions(Rocket, True)
                                Return False
                            End If
                        End If
                    End If


                    explosionPos = Rocket.Position
                    stopFX()

                    If explosionForce > 0 Then
                        ' The fourth argument is True exactly when soundExplosion is empty, and
                        ' the fifth is the inverse of explosionVisible; explosionForce and
                        ' camShakeExplosion are passed as given.
                        World.AddExplosion(explosionPos, ExplosionType.Rocket, explosionForce, soundExplosion = "", Not explosionVisible, camShakeExplosion)
                    End If
                    ' The optional extra blast passes the launching vehicle's position as
                    ' protectedPos, so AddFakeExplosion does not blow up cars within 10 units of
                    ' the launcher; peds in protectedPedsList are spared.
                    If fakeExplosionRadius > 0 Then
                        'fix distribulçao
                        AddFakeExplosion(explosionPos, fakeExplosionRadius, 1, PTFXExplosion, soundExplosion, protectedPedsList, carToAttach.Position)
                    End If

                    ' With released False and ready still False, the idle branch reattaches the
                    ' rocket after 100 ms.
                    released = False
                    timeWaitReattach = Now
                    Return True

noExplo:
                    Dim TargetPos As Vector3
                    Dim groundPos As Vector3
                    Dim heading As Vector3
                    ' Ground avoidance: when the rocket is less than 0.5 units above ground, the
                    ' shortfall is added to the Z component of the shot's rotation, which is then
                    ' turned back into shootDir. At 0.2 units high, 0.3 is added.
                    groundPos = Rocket.Position.ToGround

                    If Rocket.Position.Z - groundPos.Z < 0.5 Then
                        heading = Helper.DirectionToRotation(shootDir, 0)
                        heading.Z += 0.5 - (Rocket.Position.Z - groundPos.Z)
                        shootDir = Helper.RotationToDirection(heading)
                    End If

                    ' The steering direction blends the vehicle's facing (attachRot plus the car's
                    ' rotation) with shootDir by coefTarget. The first tick uses the vehicle's
                    ' facing alone, the next uses 0.9 and 0.1, and after about ten ticks only
                    ' shootDir remains.
                    TargetPos = Helper.RotationToDirection(attachRot + carToAttach.Rotation) * (1 - coefTarget)
                    TargetPos += shootDir * coefTarget
                    If coefTarget < 1 Then
                        coefTarget += 0.1
                        If coefTarget > 1 Then coefTarget = 1
                    End If
                    ' With a target, a unit vector toward it, weighted by coefTarget, is added, so
                    ' homing grows as the blend shifts; a vehicle target takes precedence over a
                    ' ped.
                    If targetVeh IsNot Nothing Then
                        TargetPos += Vector3.Normalize(targetVeh.Position - Rocket.Position) * CSng(coefTarget)
                    ElseIf targetPed IsNot Nothing Then
                        TargetPos += Vector3.Normalize(targetPed.Position - Rocket.Position) * CSng(coefTarget)
                    End If

                    Rocket.Rotation = Helper.DirectionToRotation(TargetPos, 0)

                    ' TargetPos is not normalised, so its length scales the speed. With a unit
                    ' shootDir and a homing term pointing the same way, the velocity can reach
                    ' twice flightSpeed.
                    [Function].Call("SET_OBJECT_INITIAL_VELOCITY", Rocket, TargetPos.X * flightSpeed, TargetPos.Y * flightSpeed, TargetPos.Z * flightSpeed)
                Else
                    If Not ready Then
                        ' Reattachment waits 100 ms after the explosion.
                        If Now.Subtract(timeWaitReattach).TotalMilliseconds > 100 Then
                            attach()
                        End If
                    End If
                End If
            Catch
            End Try

            Return False
        End Function

    End Class

End Class
