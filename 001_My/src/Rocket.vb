' Drives a guided projectile built from one game object, reusable across shots. The constructor
' creates the object and parks it hidden; a setTarget_* call picks a position, ped or vehicle;
' shoot releases the object and starts flight. Tick must then be called repeatedly, each call
' standing for interval milliseconds: it pushes and steers the object, arms it, and on collision
' or timeout explodes at its position, then parks it again so shoot is accepted once more. The
' flags readyToLaunch, launched and readyToBlow carry this cycle between calls.
Imports GTA
Imports GTA.Native

Public Class Rocket

    Public r As [Object] = Nothing
    Public OH As ObjectsHandler = Nothing

    Public flight_direction As Vector3
    ''' <summary>
    ''' Flight lifetime in the same units as interval; with the defaults 1000 / 10 the rocket
    ''' explodes after 100 Tick calls at most.
    ''' </summary>
    Public timeOut As Double = 1000
    Private timeOutCounter As Double = 0
    Public interval As Short = 10

    ''' <summary>
    ''' Launch point; arming and the end of homing are measured against it.
    ''' </summary>
    Public safePos As Vector3
    Public safeDist As Double = 2
    Public blowDist As Double = 6

    ''' <summary>
    ''' While True, Tick re-aims at the target each call; cleared once the rocket has passed the
    ''' midpoint.
    ''' </summary>
    Private fixDirection As Boolean = True
    Public explosion_size As Double = 1
    Public explosion_force As Double = 1
    Public PTFXShoot As String = "muz_smg"
    Public PTFXFlight As String = "weap_rocket_player"
    Public PTFXExplosion As String = "exp_ship_destroy"
    Private PTFXFlight_ID As Integer = 0
    ''' <summary>
    ''' Set by the constructor to minus half the model's Y size, e.g. a 2.0 long model gives -1.0,
    ''' offsetting the flight effect along Y.
    ''' </summary>
    Public PTFX_Y_Off As Double = 0
    Public PTFXFlight_Size As Double = 1

    Public shootSound As String = ""
    Public flightSound As String = "GENERAL_WEAPONS_ROCKET_LOOP"
    Public explosionSound As String = ""
    Private sndFlight_ID As Integer = 0

    ''' <summary>
    ''' Vector3.Zero doubles as "no position target"; only one of the three targets is kept at a
    ''' time.
    ''' </summary>
    Private locked_vector3 As Vector3 = Vector3.Zero
    Private locked_ped As Ped = Nothing
    Private locked_vehicle As Vehicle = Nothing
    Public speed As Double = 50
    ''' <summary>
    ''' Current thrust when incrementalSpeed is on; starts at initial_Speed on each shot.
    ''' </summary>
    Public speedAux As Double
    Public initial_Speed As Double = 25
    Public avoidGroundCollision As Boolean = False
    Public incrementalSpeed As Boolean = False
    Private readyToBlow As Boolean = False
    Private readyToLaunch As Boolean = True
    Public launched As Boolean = False

    Public visibleWhenFlying As Boolean = True
    Public visibleWhenIdle As Boolean = False

    ''' <summary>
    ''' When set, the rocket is reattached here after exploding instead of being hidden.
    ''' </summary>
    Public vehicleToAttach As Vehicle = Nothing
    Public vehicleAttach_vector As Vector3
    Public vehicleAttachRotation_vector As Vector3

    Public Sub setTarget_Vector(vec As Vector3)
        locked_ped = Nothing
        locked_vehicle = Nothing
        locked_vector3 = vec
    End Sub

    Public Sub setTarget_Ped(p As Ped)
        locked_ped = p
        locked_vehicle = Nothing
        locked_vector3 = Vector3.Zero
    End Sub

    Public Sub setTarget_Vehicle(veh As Vehicle)
        locked_ped = Nothing
        locked_vehicle = veh
        locked_vector3 = Vector3.Zero
    End Sub

    Public Function getLockedVec() As Vector3
        Return locked_vector3
    End Function

    Public Function getLockedVehicle() As Vehicle
        Return locked_vehicle
    End Function

    Public Function getLockedPed() As Ped
        Return locked_ped
    End Function

    Public Sub New(rocket_model As String, create_timeout As Short, pos As Vector3)
        ' Retries every 100 ms until an object exists; a negative create_timeout retries forever.
        ' For example 350 allows four attempts (250, 150, 50, then -50 stops), and 0 allows one.
        While r Is Nothing
            r = World.CreateObject(rocket_model, pos)
            Game.WaitInCurrentScript(100)

            If create_timeout > -1 Then
                create_timeout -= 100
                If create_timeout <= 0 Then Exit While
            End If
        End While

        If r Is Nothing = False Then
            PTFX_Y_Off = r.Model.GetDimensions.Y * -0.5

            If (OH Is Nothing = False) Then
                OH.hideObject(r, False)
            Else
                r.FreezePosition = True
                r.Visible = False
                r.Collision = False
            End If
        End If
    End Sub

    Public Sub shoot(safePosition As Vector3)

        ' A second shoot while in flight, or one with no rocket object, is ignored.
        If launched = True OrElse readyToLaunch = False OrElse r Is Nothing Then Return

        speedAux = initial_Speed

        ' If several targets are set, a ped wins over a vehicle and a vehicle over a position;
        ' clearing the rest makes Tick, which checks the position first, follow the same target.
        If locked_ped Is Nothing = False Then
            locked_vector3 = Vector3.Zero
            locked_vehicle = Nothing
        ElseIf locked_vehicle Is Nothing = False Then
            locked_vector3 = Vector3.Zero
            locked_ped = Nothing
        ElseIf locked_vector3 <> Vector3.Zero Then
            locked_ped = Nothing
            locked_vehicle = Nothing
        End If

        readyToBlow = False
        readyToLaunch = False
        launched = True
        timeOutCounter = 0
        If OH Is Nothing = False Then OH.releaseObject(r, True, visibleWhenFlying)
        r.FreezePosition = False
        r.Detach()
        r.Visible = visibleWhenFlying
        r.Collision = True
        ' Collisions are not recorded yet, so touching things near the launch point cannot trigger
        ' the explosion before Tick arms the rocket.
        [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", r, False)

        If PTFXFlight <> "" Then
            PTFXFlight_ID = [Function].Call(Of Integer)("START_PTFX_ON_OBJ", PTFXFlight, r, 0, PTFX_Y_Off, 0, 0, 0, 0, PTFXFlight_Size)
        End If

        If flightSound <> "" Then
            ' One sound id is obtained on the first shot and reused by later shots.
            If sndFlight_ID <= 0 Then sndFlight_ID = [Function].Call(Of Integer)("get_sound_id")

            If sndFlight_ID > 0 Then
                [Function].Call("play_sound_from_object", sndFlight_ID, flightSound, r)
            End If
        End If

        safePos = safePosition

        ' Homing restarts on every shot.
        fixDirection = True
    End Sub

    Public Sub Tick()
        If launched = True Then
            ' The counter stops at timeOut, which the detonation test below treats as expiry.
            If timeOutCounter < timeOut Then timeOutCounter += interval

            If incrementalSpeed = True Then
                ' Above 80 the velocity is set directly each call; otherwise force is applied only
                ' while the actual speed is below the target.
                If speed > 80 Then
                    r.Velocity = flight_direction * speedAux
                ElseIf r.Velocity.Length < speed Then
                    r.ApplyForce(flight_direction * speedAux)
                End If

                ' Ramps by 0.5 per call, e.g. from 25 to 50 takes 50 calls.
                If speedAux < speed Then speedAux += 0.5
            Else
                If speed > 80 Then
                    r.Velocity = flight_direction * speed
                ElseIf r.Velocity.Length < speed Then
                    r.ApplyForce(flight_direction * speed)
                End If
            End If

            ' The object is turned to face its travel direction every call.
            r.Rotation = Helper.DirectionToRotation(flight_direction, 0)

            If avoidGroundCollision = True Then
                Dim ground = r.Position.ToGround
                ' A small upward push whenever the rocket is within 1 unit of the ground below it.
                If r.Position.DistanceTo(ground) < 1 Then r.ApplyForce(Vector3.WorldUp * 2)
            End If

            If fixDirection = True Then
                ' Same priority as in shoot's clean-up: position, then ped, then vehicle.
                If locked_vector3 <> Vector3.Zero Then
                    flight_direction = Vector3.Normalize(locked_vector3 - r.Position)
                    ' Homing ends once the rocket is nearer the target than the launch point, e.g.
                    ' with the target 100 units away it locks its heading after about 50 units and
                    ' flies straight on.
                    If r.Position.DistanceTo(safePos) > r.Position.DistanceTo(locked_vector3) Then fixDirection = False
                ElseIf locked_ped Is Nothing = False Then
                    flight_direction = Vector3.Normalize(locked_ped.Position - r.Position)
                    If r.Position.DistanceTo(safePos) > r.Position.DistanceTo(locked_ped.Position) Then fixDirection = False
                ElseIf locked_vehicle Is Nothing = False Then
                    flight_direction = Vector3.Normalize(locked_vehicle.Position - r.Position)
                    If r.Position.DistanceTo(safePos) > r.Position.DistanceTo(locked_vehicle.Position) Then fixDirection = False
                End If
            End If

            If readyToBlow = False Then
                ' With no target at all the rocket is armed at once.
                If locked_vector3 = Vector3.Zero AndAlso locked_ped Is Nothing AndAlso locked_vehicle Is Nothing Then
                    readyToBlow = True
                    [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", r, True)
                Else
                    Dim pos As Vector3
                    If locked_vector3 <> Vector3.Zero Then
                        pos = locked_vector3
                    ElseIf locked_ped Is Nothing = False Then
                        pos = locked_ped.Position
                    ElseIf locked_vehicle Is Nothing = False Then
                        pos = locked_vehicle.Position
                    End If

                    ' Armed within blowDist of the target or beyond safeDist of the launch point,
                    ' whichever comes first; with defaults that is 6 and 2 units. Arming turns on
                    ' collision recording.
                    readyToBlow = (r.Position.DistanceTo(pos) < blowDist OrElse r.Position.DistanceTo(safePos) > safeDist)

                    If readyToBlow = True Then [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", r, True)
                End If
            End If

            ' Explodes on timeout even when unarmed; a collision counts only once armed.
            If timeOutCounter >= timeOut OrElse (readyToBlow = True AndAlso [Function].Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", r)) Then
                ' The position is captured before reattaching or hiding moves the object.
                Dim rPos = r.Position

                launched = False
                readyToBlow = False
                ' Resetting these makes the next shoot call valid.
                readyToLaunch = True
                timeOutCounter = 0
                [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", r, False)
                If PTFXFlight_ID > 0 Then [Function].Call("stop_ptfx", PTFXFlight_ID)
                If vehicleToAttach Is Nothing = False Then
                    r.AttachToVehicle(vehicleToAttach, vehicleAttach_vector, vehicleAttachRotation_vector)
                ElseIf OH Is Nothing = False Then
                    OH.hideObject(r)
                Else
                    r.FreezePosition = True
                    r.Visible = False
                    r.Collision = False
                End If
                If sndFlight_ID > 0 Then [Function].Call("stop_sound", sndFlight_ID)

                If explosion_size > 0 And PTFXExplosion <> "" Then
                    [Function].Call("trigger_PTFX", PTFXExplosion, rPos.X, rPos.Y, rPos.Z, 0, 0, 0, explosion_size)
                End If

                If explosionSound <> "" Then
                    [Function].Call("PLAY_SOUND_FROM_position", -1, explosionSound, rPos.X, rPos.Y, rPos.Z)
                End If

                If explosion_force <> 0 Then
                    ' The fourth argument is True only when no custom explosionSound is set, and
                    ' the fifth only when explosion_size is positive.
                    World.AddExplosion(rPos, ExplosionType.Rocket, CSng(explosion_force * 10), explosionSound = "", explosion_size > 0, CSng(explosion_force))

                    ' Push radius scales with force, e.g. force 1 gives 5 units.
                    Dim radius = 5 * explosion_force
                    Dim peds = World.GetPeds(rPos, CSng(radius))
                    For Each p As Ped In peds
                        If p Is Nothing = False Then
                            ' Peds in range get a balance reaction lasting 3000 ms per unit of
                            ' force, then are pushed directly away from the blast with a strength
                            ' equal to the radius.
                            p.Euphoria.BodyBalance.Start(3000 * explosion_force)
                            p.ApplyForce(Vector3.Normalize(p.Position - rPos) * radius, Vector3.WorldNorth * explosion_force)
                        End If
                    Next

                    Dim vehs = World.GetVehicles(rPos, CSng(radius))
                    For Each v As Vehicle In vehs
                        If v Is Nothing = False Then
                            ' Vehicles are pushed away the same way as peds.
                            v.ApplyForce(Vector3.Normalize(v.Position - rPos) * radius, Vector3.WorldNorth * explosion_force)
                        End If
                    Next
                End If

            End If
        Else
            ' While idle the counter is kept at zero so the next flight starts from a full
            ' timeout.
            timeOutCounter = 0
        End If
    End Sub

End Class
