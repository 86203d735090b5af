' Runs checkpoint races for the game through the GTA scripting API: race definitions are read from
' race_*.ini files in a folder, listed in menus, edited with a free camera, test-driven by the
' player's character on an AI route, or raced against spawned AI drivers. The host calls tick
' every frame, keyDown for each key and graphicsEvent for drawing, and these three routes reach
' every other method. RE_editRace holds the race currently being edited, tested or run; its InRace
' and bTesting flags decide which tick paths are active. DRCarsList holds every wrapped car,
' raceDrivers the racers still running and raceRank the finishing order. A race starts in
' startupRace and continues in enterPressed once the player picks a vehicle.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms

Public Class TRace
    ''' <summary>
    ''' One race definition: its name, ordered checkpoints, ramps and settings, together with
    ''' runtime flags and blips used while the race is edited, tested or run. loadRaces builds these
    ''' objects from INI files and SaveRace writes them back.
    ''' </summary>
    Private Class TRaceData
        ''' <summary>
        ''' One checkpoint. pos2D, distance and bDrawNumber are not saved: createEditRaceModeTick
        ''' refreshes them each frame while editing, and graphicsEvent reads them to draw number and
        ''' distance labels.
        ''' </summary>
        Public Class TRacePoint
            Public pos As Vector3
            Public id As Short
            Public blipPos As Blip
            Public bDrawNumber As Boolean = False
            Public pos2D As Vector2
            Public distance As Double = 0
        End Class
        ''' <summary>
        ''' One ramp placement. pos and rotation are saved, with rotation.Z as the "_w" key and
        ''' rotation.X as the "_p" key, while ramp is the live world object that createRamp spawns
        ''' or reuses when needed.
        ''' </summary>
        Public Class TRamp
            Public pos As Vector3
            Public rotation As Vector3
            Public ramp As GTA.Object = Nothing
        End Class
        Public name As String
        Public LoadedRacePoints As New List(Of TRacePoint)
        Public ramps As New List(Of TRamp)
        ''' <summary>
        ''' Includes the player: startupRace spawns AI racers for slots 2 up to this value, so the
        ''' default of 4 gives three AI cars. tick also ends the race once raceRank holds this many
        ''' entries.
        ''' </summary>
        Public num_players As Short = 4
        Public fileName As String
        Public bTesting As Boolean = False  'testando
        ''' <summary>
        ''' SaveRace uses this flag to reject duplicate names and to choose a fresh race_N.ini;
        ''' after a successful save it is set to False, so later saves overwrite the same file.
        ''' </summary>
        Public bNewRace As Boolean = True   'nova corrida
        Public InRace As Boolean = False    'em andamento
        Public laps As Short = 1
        ''' <summary>
        ''' Blips for the player's next checkpoint and the one after it; raceTick deletes and
        ''' recreates both each time the player crosses a checkpoint.
        ''' </summary>
        Public trackBlip As Blip = Nothing
        Public trackBlip2 As Blip = Nothing
        ''' <summary>
        ''' Passed directly to the three density multiplier natives at race start; values below 0
        ''' are clamped to 0 both on load and on edit, and 0 also turns on the reduced vehicle model
        ''' budget.
        ''' </summary>
        Public trafficDensity As Double = 1
        Public wantedLevel As Boolean = True
        Public gunsEnabled As Boolean = True
        ''' <summary>
        ''' When true, AI racers are steered each tick toward a point ahead of the next checkpoint
        ''' instead of following a pre-built route sequence. bForceDirectRoute overrides it to True.
        ''' </summary>
        Public directRoute As Boolean = False

        ''' <summary>
        ''' Appends a checkpoint whose id is its 1-based position at the moment it is added; ids are
        ''' not renumbered when points are later inserted or removed.
        ''' </summary>
        Public Sub addRacePoint(pos As Vector3)
            Dim rp As New TRacePoint
            rp.pos = pos
            rp.id = LoadedRacePoints.Count + 1
            LoadedRacePoints.Add(rp)
        End Sub

    End Class
    ''' <summary>
    ''' Wraps one racing car and its driver, which may be an AI ped or the player. It holds the
    ''' copied config, the list of checkpoints still ahead, and the state for AI tasking and for
    ''' recovering stuck cars. Instances stored in carTypes act only as model templates that other
    ''' instances copy through CopyCfg.
    ''' </summary>
    Private Class DR_Vehicle
        ''' <summary>
        ''' Per-model settings. CopyCfg copies them into each racer, and createItens applies
        ''' healthAmount to body, engine and petrol tank health.
        ''' </summary>
        Public Class TCarConfig
            Public healthAmount As Integer = 15000
            Public bUseSteeringHelpForAIDrivers As Boolean = False
            Public name As String
            Public mModel As GTA.Model
            Public Sub New(sName As String, carModel As GTA.Model)
                name = sName
                mModel = carModel
            End Sub
        End Class
        Public bResetRaceTasks As Boolean = False
        ''' <summary>
        ''' Set by raceTick after each checkpoint to half the distance to the next one, with a floor
        ''' of 20. The direct-route logic uses it as a speed threshold and as a native argument.
        ''' </summary>
        Public DistToNextPoint As Double
        ''' <summary>
        ''' Field initializer reads the shared bForceDirectRoute when the instance is created;
        ''' startupRace overwrites it for each AI racer from the race settings.
        ''' </summary>
        Public bDirectRoute As Boolean = bForceDirectRoute
        Public customConfig As Boolean = False
        ''' <summary>
        ''' Next checkpoint position for direct-route driving; raceTick updates it for AI racers,
        ''' and reloadRoute does nothing in direct mode while it is still zero.
        ''' </summary>
        Public raceNextPointPos As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Checkpoints this racer still has to reach, with the next target at index 0. raceTick
        ''' removes the head when it is reached, and an empty list means the racer has finished.
        ''' </summary>
        Public actualRacePoints As New List(Of TRaceData.TRacePoint)
        ''' <summary>
        ''' Reset to Now on every steeringHelper call in which the car is not on all wheels, so Now
        ''' minus this value is the time since the car was last airborne or tipped.
        ''' </summary>
        Public timeOnAllWheels As DateTime = Now
        Public raceRankName As String
        Public actualLap As Short = 1
        ''' <summary>
        ''' -666 is the sentinel for no previous sample, which makes steeringHelper skip its first
        ''' call.
        ''' </summary>
        Private lastHeading As Double = -666
        Private lastCarPos As Vector3 = Vector3.Zero
        Public Car As Vehicle = Nothing
        Public Config As TCarConfig
        Public driver As Ped = Nothing
        ''' <summary>
        ''' Cleared by TRace.tick once the player is seated in this car.
        ''' </summary>
        Public Initialize As Boolean = True
        Public bPlayerCar As Boolean = False
        Private targetPed As Ped = Nothing
        Public resetTaskTargetPed As Boolean = True
        ''' <summary>
        ''' Drive-to target handled by taskTick outside races; it is reset to zero once the car gets
        ''' within 20 units (2D) of it.
        ''' </summary>
        Public targetCoord As Vector3 = Vector3.Zero
        Public targetPedSecondary As Ped = Nothing
        Private lastTargetCoord As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Limits taskTick re-tasking to at most once per second.
        ''' </summary>
        Private timeReTask As DateTime = Now
        ''' <summary>
        ''' -1 means no task sequence is open. addRoute opens one and sets this to 0, and startRoute
        ''' passes the value to the close, perform and clear sequence natives.
        ''' </summary>
        Private routeTaskID As Integer = -1
        ''' <summary>
        ''' Last checkpoint this racer passed. Stuck recovery and the player reset key respawn the
        ''' car 3 units above it; addRoutePoint clears it while routes are rebuilt.
        ''' </summary>
        Public lastRacePoint As TRaceData.TRacePoint = Nothing
        Public driverBlip As Blip = Nothing
        ''' <summary>
        ''' checkCarStuck pushes this forward whenever the car is not stuck, and recovers only once
        ''' more than 2000 ms have passed since it, so the wait starts when the car stops.
        ''' enterPressed sets it 2 s ahead at the start as a grace period.
        ''' </summary>
        Public timeStuck As DateTime = Now
        ''' <summary>
        ''' Running average updated on each checkCarStuck call as (old + speed) / 2. For example,
        ''' speeds 10, 0 and 0 give 5, 2.5 and 1.25, so a stopped car falls below the threshold of 2
        ''' within a few calls.
        ''' </summary>
        Private avgSpeed As Double = 0
        Private lastCheckpoint As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Set after a stuck recovery warps the driver back into the car; isWarpingToCar polls it
        ''' until the driver is seated or 2000 ms have passed since timeWaitWarpToCar.
        ''' </summary>
        Private bWarpingToCar As Boolean = False
        Private timeWaitWarpToCar As DateTime = Now

        ''' <summary>
        ''' Model used to match templates to cars by hash in isDRModel, createDRCar and
        ''' removeVehicle.
        ''' </summary>
        Public moModel As GTA.Model

        ''' <summary>
        ''' Rebuilds an AI racer's driving task after a checkpoint, a finished warp or righting a
        ''' flipped car. In route mode it clears tasks, queues every remaining checkpoint as a route
        ''' point and starts the sequence. In direct mode it sends the driver to raceNextPointPos,
        ''' with DistToNextPoint in the argument slot where taskTick passes 80.0. Player cars are
        ''' left alone.
        ''' </summary>
        Public Sub reloadRoute()
            If bPlayerCar Then Exit Sub
            If bDirectRoute = False Then
                resetRoute()
                For Each rp As TRaceData.TRacePoint In actualRacePoints
                    addRoute(rp.pos)
                Next
                startRoute()
            Else
                If raceNextPointPos <> Vector3.Zero Then
                    Call Native.Function.Call("TASK_CAR_MISSION_COORS_TARGET", _
                        driver, Car, raceNextPointPos.X, raceNextPointPos.Y, raceNextPointPos.Z, 4, DistToNextPoint, 2, 0, 9999999)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Optional assist for AI cars that nudges the car sideways by an amount that grows with
        ''' the heading change since the previous call. Any exception, such as from a car that no
        ''' longer exists, is swallowed so the race tick continues.
        ''' </summary>
        Public Sub steeringHelper()
            Try
                If Not Config.bUseSteeringHelpForAIDrivers Then Exit Sub
                Dim bWheels As Boolean = Car.isOnAllWheels
                If bWheels = False Then timeOnAllWheels = Now
                ' Needs a speed above 5 and a previous sample. The distance test checks that a
                ' point 0.1 ahead of the car is farther from the last position than the car
                ' itself, which means the car is moving forward rather than reversing. The car
                ' must also have stayed on all wheels for more than 500 ms.
                If Car.Speed > 5 AndAlso lastHeading <> -666 AndAlso lastCarPos <> Vector3.Zero Then
                    If Car.Position.DistanceTo2D(lastCarPos) < Car.GetOffsetPosition(Vector3.RelativeFront * 0.1).DistanceTo2D(lastCarPos) AndAlso Now.Subtract(timeOnAllWheels).TotalMilliseconds > 500 Then
                        Dim actualHeading As Double = Car.Heading
                        Dim diffHeading As Double = SomeNativeCalls.headingDiff(lastHeading, actualHeading)
                        ' Only moderate heading changes between 0.25 and 1.5 are corrected, so
                        ' sharp corners and spins are left alone. For example, a change of 1.0
                        ' applies RelativeRight times 0.25 as a relative force, and the sign of
                        ' the change sets the direction.
                        If Math.Abs(diffHeading) > 0.25 AndAlso Math.Abs(diffHeading) < 1.5 Then
                            Car.ApplyForceRelative(Vector3.RelativeRight * CType(diffHeading, Single) * 0.25)
                        End If
                    End If
                End If
                ' Samples are refreshed on every call, including calls that apply no force, so
                ' each comparison covers a single tick.
                lastCarPos = Car.Position
                lastHeading = Car.Heading
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Builds a new TCarConfig from the template so racers never share the template's config
        ''' object. Only the name, model and steering flag are copied, so healthAmount keeps its
        ''' default of 15000.
        ''' </summary>
        Public Sub CopyCfg(cfg As DR_Vehicle)
            Config = New TCarConfig(cfg.Config.name, cfg.Config.mModel)
            Config.bUseSteeringHelpForAIDrivers = cfg.Config.bUseSteeringHelpForAIDrivers
        End Sub
        ''' <summary>
        ''' Marks the sequence as closed so the next addRoute opens a fresh one, and clears the AI
        ''' driver's tasks. The player's character is never cleared here.
        ''' </summary>
        Public Sub resetRoute()
            routeTaskID = -1
            If bPlayerCar = False Then Call driver.Task.ClearAll()
        End Sub
        ''' <summary>
        ''' The first call after resetRoute opens a task sequence and flushes the route. Every call
        ''' then appends one point, and the points pile up until startRoute closes and runs the
        ''' sequence.
        ''' </summary>
        Public Sub addRoute(pos As Vector3)
            If routeTaskID = -1 Then
                Dim p As New Native.Pointer(GetType(Integer))
                Native.Function.Call("OPEN_SEQUENCE_TASK", p)
                routeTaskID = 0
                Native.Function.Call("TASK_FLUSH_ROUTE")
            End If
            Call Native.Function.Call("TASK_EXTEND_ROUTE", pos.X, pos.Y, pos.Z)
        End Sub
        ''' <summary>
        ''' Copies the checkpoint into this racer's own list, with an id equal to its new 1-based
        ''' position, and extends the AI route with it. lastRacePoint is cleared, so recovery falls
        ''' back to the ground position until a checkpoint is passed.
        ''' </summary>
        Public Sub addRoutePoint(point As TRaceData.TRacePoint)
            Dim nPoint As New TRaceData.TRacePoint
            nPoint.pos = point.pos
            nPoint.id = actualRacePoints.Count + 1
            actualRacePoints.Add(nPoint)
            lastRacePoint = Nothing
            If bPlayerCar Then
                Return
            Else
                addRoute(nPoint.pos)
            End If
        End Sub
        ''' <summary>
        ''' Adds the drive-along-route task, using the car model's hash, then closes the sequence,
        ''' runs it on the driver and releases the sequence handle. It must follow resetRoute and
        ''' the addRoute calls, because it uses the sequence those calls opened.
        ''' </summary>
        Public Sub startRoute()
            If bPlayerCar Then Exit Sub
            Native.Function.Call("TASK_DRIVE_POINT_ROUTE_ADVANCED", driver, Car, 80.0, 0, Car.Model.Hash, 2)
            Native.Function.Call("CLOSE_SEQUENCE_TASK", routeTaskID)
            Native.Function.Call("TASK_PERFORM_SEQUENCE", driver, routeTaskID)
            Native.Function.Call("CLEAR_SEQUENCE_TASK", routeTaskID)
        End Sub
        ''' <summary>
        ''' Detects a stuck AI car and puts it back in the race. A car counts as stuck when it is
        ''' not already warping and it is upside down at an average speed of 5 or less, or has an
        ''' average speed of 2 or less, or is in water. Recovery runs only after more than 2000 ms
        ''' have passed since timeStuck. It repairs the car, lifts it, respawns it, restores its
        ''' heading and warps the driver back in.
        ''' </summary>
        Public Sub checkCarStuck()
            Try
                avgSpeed = (avgSpeed + Car.Speed) / 2
                ' While a ped or coordinate target is set and the car is still close to it, checks
                ' are suspended for 15 s after timeStuck, so a car slowing near its goal is not
                ' mistaken for a stuck one.
                If targetPed Is Nothing = False Then
                    If Now.Subtract(timeStuck).TotalMilliseconds < 15000 AndAlso targetPed.Position.DistanceTo(Car.Position) < 100 Then Exit Sub
                End If
                If Not targetCoord = Vector3.Zero Then
                    If Now.Subtract(timeStuck).TotalMilliseconds < 15000 AndAlso targetCoord.DistanceTo(Car.Position) < 20 Then Exit Sub
                End If
                If Not bWarpingToCar AndAlso (((Car.isUpsideDown AndAlso avgSpeed <= 5) OrElse avgSpeed <= 2) OrElse Native.Function.Call(Of Boolean)("IS_CAR_IN_WATER", Car)) Then
                    If Now.Subtract(timeStuck).TotalMilliseconds > 2000 Then
                        Dim actualHeading As Double = Car.Heading
                        Car.Repair()
                        Car.Position += Vector3.WorldUp
                        Car.PlaceOnGroundProperly()
                        ' During a race the car respawns 3 units above the last checkpoint it
                        ' passed. Otherwise it respawns 3 units above the ground below its current
                        ' spot.
                        If RE_editRace IsNot Nothing AndAlso RE_editRace.InRace AndAlso lastRacePoint IsNot Nothing Then
                            Car.Position = lastRacePoint.pos + Vector3.WorldUp * 3
                        Else
                            Car.Position = SomeNativeCalls.getGroundPos(Car.Position, False) + Vector3.WorldUp * 3
                        End If
                        ' The heading was read before the repair and moves and is restored here,
                        ' so the car keeps facing its old direction.
                        Car.Heading = CType(actualHeading, Single)
                        Car.Speed = 1
                        driver.isRagdoll = False
                        driver.Task.ClearSecondary()
                        driver.Task.ClearAllImmediately()
                        ' The warp is only issued as a task; isWarpingToCar completes it over the
                        ' following ticks, and raceTick skips this racer in the meantime.
                        driver.Task.WarpIntoVehicle(Car, VehicleSeat.Driver)
                        bWarpingToCar = True
                        timeWaitWarpToCar = Now
                        timeStuck = Now.Add(New TimeSpan(3000))
                    End If
                Else
                    timeStuck = Now.Add(New TimeSpan(3000))
                End If
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Returns True while a recovery warp is pending. The warp ends when the driver is in the
        ''' car or after 2000 ms; any unseated driver is then warped in directly, and reloadRoute
        ''' gives the AI its race task back. Until then the warp task is issued again on each call
        ''' while the driver is not seated.
        ''' </summary>
        Public Function isWarpingToCar()
            If bWarpingToCar Then
                If Now.Subtract(timeWaitWarpToCar).TotalMilliseconds > 2000 OrElse driver.CurrentVehicle = Car Then
                    bWarpingToCar = False
                    Try
                        If driver.CurrentVehicle <> Car OrElse driver.isSittingInVehicle() = False Then
                            driver.WarpIntoVehicle(Car, VehicleSeat.Driver)
                        End If
                    Catch ex As Exception

                    End Try
                    reloadRoute()
                Else
                    If driver.isSittingInVehicle() = False Then
                        driver.isRagdoll = False
                        driver.Task.ClearAllImmediately()
                        driver.Task.WarpIntoVehicle(Car, VehicleSeat.Driver)
                    End If
                End If
            End If
            Return bWarpingToCar
        End Function
        ''' <summary>
        ''' Releases this racer's entities: it removes the driver from the protected peds, hands the
        ''' car and driver to NoLongerNeededSafely and deletes the blip. It does not remove the
        ''' entry from DRCarsList; callers such as finishRaceForDriver do that.
        ''' </summary>
        Public Sub free()
            Try
                If driver Is Nothing = False AndAlso protectedPedsList.Contains(driver) Then protectedPedsList.Remove(driver)
            Catch ex As Exception

            End Try
            myNative.NoLongerNeededSafely(Car)
            myNative.NoLongerNeededSafely(driver)

            If driverBlip Is Nothing = False Then driverBlip.Delete()
        End Sub
        ''' <summary>
        ''' Handles the drive-to-coordinate target outside race checkpoint logic. It needs a car, a
        ''' driver and someone in the driver seat. Stuck and steering help run only while a target
        ''' is set.
        ''' </summary>
        Public Sub taskTick()
            If Car Is Nothing OrElse driver Is Nothing OrElse (Car.GetPedOnSeat(VehicleSeat.Driver) Is Nothing OrElse _
               driver.Health < 0) Then Exit Sub
            Dim targetDistance As Double
            Try
                If targetCoord <> Vector3.Zero Then targetDistance = targetCoord.DistanceTo(Car.Position)
                If targetPed Is Nothing = False OrElse targetCoord <> Vector3.Zero Then
                    If Not bPlayerCar Then
                        checkCarStuck()
                        steeringHelper()
                    End If
                End If
                ' Once per second, the drive task is issued again only if the target moved more
                ' than 2 units since the last order, which avoids restarting the task every
                ' second. Within 20 units (2D) the target is dropped and the driver gets a
                ' temporary car action instead.
                If Now.Subtract(timeReTask).TotalMilliseconds > 1000 Then
                    timeReTask = Now
                    If targetCoord <> Vector3.Zero Then 'veio apenas goto
                        If Car.Position.DistanceTo2D(targetCoord) > 20 Then
                            If targetCoord.DistanceTo2D(lastTargetCoord) > 2 Then
                                lastTargetCoord = targetCoord
                                Native.Function.Call("TASK_CAR_MISSION_COORS_TARGET", driver, Car, targetCoord.X, targetCoord.Y, targetCoord.Z, 4, 80.0, 3, 0, 9999999)
                            End If
                        Else
                            lastTargetCoord = Vector3.Zero
                            targetCoord = Vector3.Zero
                            driver.Task.ClearAll()
                            Native.Function.Call("TASK_CAR_TEMP_ACTION", driver, Car, 6, 5000)
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' With a ped supplied, as TestRace does with the player's character, that ped is adopted
        ''' and True is returned at once, with no blip or protection. Otherwise a model is chosen,
        ''' the first eligible ped within 100 units of the player is taken over, or a new ped is
        ''' spawned, and the driver gets a blip, is marked as required for mission and is added to
        ''' protectedPedsList.
        ''' </summary>
        Public Function createDriver(Optional bUseThisPed As Ped = Nothing) As Boolean
            If bUseThisPed Is Nothing = False Then
                driver = bUseThisPed
                Return True
            End If
            If driver Is Nothing Then
                Dim dModel As Model
                ' driverModels is filled by TRace.tick from nearby peds; when it is still empty
                ' the hard-coded model is used.
                If TRace.driverModels.Count = 0 Then
                    dModel = New Model("m_y_prison")
                Else
                    dModel = TRace.driverModels(TRace.TRandom.Next(0, TRace.driverModels.Count))
                End If


                Dim pedAround = World.GetPeds(Game.LocalPlayer.Character.Position, 100)
                For pn = 0 To pedAround.Length - 1
                    ' An eligible ped is alive, not controlled by any player, not already required
                    ' for mission, not a network player and not the local character. Marking it as
                    ' required for mission below also hides it from the next racer's scan.
                    If pedAround(pn) Is Nothing = False AndAlso pedAround(pn).Health > 0 AndAlso pedAround(pn).GetControllingPlayer() Is Nothing AndAlso _
                        pedAround(pn).isRequiredForMission = False AndAlso pedAround(pn).PedType <> PedType.PlayerNetwork AndAlso pedAround(pn) <> Game.LocalPlayer.Character Then
                        pedAround(pn).isRequiredForMission = True
                        pedAround(pn).Task.ClearAllImmediately()
                        driver = pedAround(pn)
                        dModel = pedAround(pn).Model
                        Exit For
                    End If
                Next

                If driver Is Nothing Then
                    driver = World.CreatePed(dModel, SomeNativeCalls.getCreationPos(15))
                    SomeNativeCalls.waitEx(200)
                End If
            End If
            If driver Is Nothing = False Then
                driver.isRequiredForMission = True
                driverBlip = driver.AttachBlip()
                If driverBlip Is Nothing = False Then
                    driverBlip.Name = "Enemy"
                    driverBlip.Color = BlipColor.Free
                    driverBlip.Scale = 0.85
                    driverBlip.Display = BlipDisplay.ArrowAndMap
                End If

                Native.Function.Call("SET_CHAR_SUFFERS_CRITICAL_HITS", driver, False)

                ' createItens uses this list to avoid taking a car that another racer or the
                ' player is driving.
                If Not protectedPedsList.Contains(driver) Then protectedPedsList.Add(driver)
            End If

            Return driver Is Nothing = False
        End Function
        ''' <summary>
        ''' Makes sure the racer has a car of Config.mModel. It reuses the first driveable one that
        ''' is not already a racer's car, otherwise spawns one, then hardens it and sets its health
        ''' values to healthAmount. The result is True only when both the driver and the car exist,
        ''' so createDriver must run first for AI racers.
        ''' </summary>
        Public Function createItens() As Boolean
            If Car Is Nothing Then
                Dim carList = GTA.World.GetAllVehicles(Config.mModel)
                For cn = 0 To carList.Length - 1
                    Try
                        If Not carList(cn) Is Nothing AndAlso Not findDRCar(carList(cn)) AndAlso Native.Function.Call(Of Boolean)("is_veh_driveable", carList(cn)) Then
                            Dim d = carList(cn).GetPedOnSeat(VehicleSeat.Driver)
                            ' A random driver is cleared out of the car, while a car driven by a
                            ' protected ped (another racer or the player) is skipped.
                            If Not d Is Nothing AndAlso Not protectedPedsList.Contains(d) Then
                                d.Task.ClearAllImmediately()
                            ElseIf Not d Is Nothing Then
                                Continue For
                            End If
                            carList(cn).isRequiredForMission = True
                            Car = carList(cn)
                            Car.Repair()
                            Car.EngineHealth = 1000
                            Car.PetrolTankHealth = 1000
                            Car.Health = 1000
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

            If Car Is Nothing Then
                Car = World.CreateVehicle(Config.mModel, SomeNativeCalls.getCreationPos(15))
                SomeNativeCalls.waitEx(200)
            End If

            If Car Is Nothing = False Then
                Car.isRequiredForMission = True
                Car.Visible = True
                myNative.setCarCollision(Car, True)
                If Not protectedCarsList.Contains(Car) Then protectedCarsList.Add(Car)

                Car.PlaceOnGroundProperly()
                Car.CanTiresBurst = False
                Native.Function.Call("SET_CAR_ONLY_DAMAGED_BY_RELATIONSHIP_GROUP", Car, 0)
                Native.Function.Call("SET_CAR_STRONG", Car, 1)
                Native.Function.Call("SET_VEH_HAS_STRONG_AXLES", Car, 1)

                ' healthAmount, 15000 by default, is set after the 1000 used for the repair, so
                ' race cars take much more damage than ordinary ones.
                Car.Health = Config.healthAmount
                Car.PetrolTankHealth = Config.healthAmount
                Car.EngineHealth = Config.healthAmount
            End If

            Return driver IsNot Nothing AndAlso Car IsNot Nothing
        End Function
        ''' <summary>
        ''' Same reuse-or-create pattern for objects of a given model. Objects already in
        ''' protectedObjects or attached to something are skipped, and the one returned is always
        ''' added to protectedObjects when it exists.
        ''' </summary>
        Public Shared Function createObject(sModel As String) As GTA.Object
            Dim tempObj As GTA.Object = Nothing
            Dim objectList = World.GetAllObjects(sModel)
            For o = 0 To objectList.Length - 1
                Try
                    If Not objectList(o) Is Nothing AndAlso Not findObject(objectList(o)) AndAlso objectList(o).isAttachedSomewhere = False Then
                        objectList(o).Detach()
                        objectList(o).FreezePosition = False
                        objectList(o).Collision = True
                        objectList(o).Visible = True
                        tempObj = objectList(o)
                        Exit For
                    End If
                Catch ex As Exception

                End Try
            Next

            If tempObj Is Nothing Then
                tempObj = World.CreateObject(sModel, SomeNativeCalls.getCreationPos(15))
            End If
            If tempObj Is Nothing = False Then protectedObjects.Add(tempObj)
            Return tempObj
        End Function
        ''' <summary>
        ''' Deletes the blip when the driver is dead or missing or the car is missing or
        ''' undriveable, then runs taskTick, which checks these same conditions itself.
        ''' </summary>
        Public Sub tick()
            If driver Is Nothing OrElse driver.Health < 0 OrElse Car Is Nothing OrElse Not Native.Function.Call(Of Boolean)("is_veh_driveable", Car) Then
                If driverBlip Is Nothing = False Then driverBlip.Delete()
            End If
            taskTick()
        End Sub
    End Class
    ''' <summary>
    ''' Shared pool of ped models seen near the player, used by createDriver. tick refreshes it
    ''' every 3 s and drops the oldest entry once when it holds more than 20.
    ''' </summary>
    Private Shared driverModels As New List(Of Model)
    ''' <summary>
    ''' Templates registered by addVehicle. Both the AI car picks and the matching of the player's
    ''' current car read from this list.
    ''' </summary>
    Private carTypes As New List(Of DR_Vehicle)
    Private Shared myNative As New SomeNativeCalls
    Public Shared Sub log(sMsg As String)
    End Sub
    'HotkeysZ'
    Public hkCancelRace As System.Windows.Forms.Keys = Keys.G
    Public hkResetCar As Keys = Keys.R
    Private timeCancelDown As DateTime = Now
    Private timeResetCarDown As DateTime = Now
    Private timeScarePeds As DateTime = Now
    'menus'
    Private mEditRace As Menuz
    Private mRaces As Menuz
    Private mRaceOptions As Menuz
    Private mCarsList As Menuz = Nothing

    Public bStartingRace As Boolean = False
    ''' <summary>
    ''' Shared so the field initializer in DR_Vehicle can read it. When set, it overrides every
    ''' race's directRoute on load, in the edit menu and at race start.
    ''' </summary>
    Private Shared bForceDirectRoute As Boolean = False
    'other'
    Public sRacesFolder As String = ""
    Private timeWaitShowEditMsg As DateTime = Now
    ''' <summary>
    ''' Last map waypoint handled; RE_CheckWaypoint reacts only when the waypoint position differs
    ''' from this.
    ''' </summary>
    Private RE_LastWaypoint As Vector3 = Vector3.Zero      'ultimo waypoint
    Private actualCar As Vehicle = Nothing
    Private lastCar As Vehicle = Nothing
    ''' <summary>
    ''' Together with playerHealth, this detects a respawn in tick: health was below 0 on the
    ''' previous frame and is above 0 now.
    ''' </summary>
    Private bWasAlive As Boolean = True
    Private playerHealth As Short = 100
    Public bRaceInProgress As Boolean = False
    Public bTesting As Boolean = False

    Private timerReloadDriverModels As DateTime = Now
    ''' <summary>
    ''' Reloads the races, because loadRaces applies the flag to each race's directRoute.
    ''' </summary>
    Public Sub setForceDirectRoute(bForce As Boolean)
        bForceDirectRoute = bForce
        loadRaces()
    End Sub
    ''' <summary>
    ''' Needs a non-empty folder. It clears the race blips, seeds TRandom from the current
    ''' millisecond, loads the races and builds the four menus. Edit items are looked up by their
    ''' names ("test", "save" and so on) in enterPressed and createEditRaceKeyDown, while race
    ''' options are handled by index.
    ''' </summary>
    Public Sub New(sFolder As String)
        If sFolder = "" Then
            Throw New Exception(myNative.getScriptName() & " - TRace: You must set the races folder...")
        End If
        clearRaceBlips()
        TRandom = New Random(Now.Millisecond)
        sRacesFolder = sFolder

        mRaces = New Menuz("Races list")
        mRaces.startUp(myNative.getWidthCoef(), myNative.getHeightCoef())
        loadRaces()

        mRaceOptions = New Menuz("Race options")
        ' Order matters: enterPressed maps index 0 to Race, 1 to Edit, 2 to Delete and 3 to Back.
        mRaceOptions.addItem("1", "Race", "", "", "", Nothing)
        mRaceOptions.addItem("2", "Edit", "", "", "", Nothing)
        mRaceOptions.addItem("3", "Delete", "", "", "", Nothing)
        mRaceOptions.addItem("4", "Back", "", "", "", Nothing)
        mRaceOptions.startUp(myNative.getWidthCoef(), myNative.getHeightCoef())
        mRaceOptions.bResetIndexOnShow = True
        mRaceOptions.findItem("1").description_full.Add("3, 2, 1... GO!")
        mRaceOptions.findItem("2").description_full.Add("Edit this race.")
        mRaceOptions.findItem("3").description_full.Add("Delete this race.")
        mRaceOptions.findItem("4").description_full.Add("Return to previous menu.")

        mEditRace = New Menuz("Create/Edit Race")
        mEditRace.addItem("test", "Test", "", "", "", Nothing)
        mEditRace.addItem("save", "Save", "", "", "", Nothing)
        ' Items flagged bTextImput take typed keys in createEditRaceKeyDown. While one is
        ' highlighted, camera movement is off and checkpoints and ramps cannot be added.
        mEditRace.addItem("name", "Name: ", "", "", "", Nothing).bTextImput = True
        mEditRace.addItem("laps", "Laps: ", "", "", "", Nothing).bTextImput = True
        mEditRace.addItem("drivers", "Num. drivers: ", "", "", "", Nothing).bTextImput = True
        mEditRace.addItem("traffic", "Traffic density: ", "", "", "", Nothing).bTextImput = True
        mEditRace.addItem("cops", "Wanted level: ", "", "", "", Nothing)
        mEditRace.addItem("guns", "Guns enabled: ", "", "", "", Nothing)
        mEditRace.addItem("directroute", "Use direct route for AI: ", "", "", "", Nothing)
        mEditRace.addItem("checkpoint", "C: Add Checkpoint", "", "", "", Nothing)
        mEditRace.addItem("ramp", "R: Add Ramp/Big ramp", "", "", "", Nothing)
        mEditRace.addItem("del", "Del: Delete selected item", "", "", "", Nothing)
        ' Both help lines share the name "n" and only display key hints; enterPressed has no
        ' branch for them.
        mEditRace.addItem("n", "ASDW: Move camera, hold Shift to move faster", "", "", "", Nothing)
        mEditRace.addItem("n", "or hold control to move slower", "", "", "", Nothing)
        mEditRace.addItem("done", "Done!", "", "", "", Nothing)
        mEditRace.startUp(myNative.getWidthCoef(), myNative.getHeightCoef())
        mEditRace.bResetIndexOnShow = True
        mEditRace.findItem("done").description_full.Add("Finish the race creation/edit.")
        mEditRace.findItem("directroute").description_full.Add("Set if AI drivers will drive direct to")
        mEditRace.findItem("directroute").description_full.Add("the checkpoints, enable this for custom maps")
        mEditRace.findItem("directroute").description_full.Add("or when the drivers don't follow the desired path.")

        mCarsList = New Menuz("Vehicles")
        mCarsList.startUp(myNative.getWidthCoef(), myNative.getHeightCoef())


        clearRaceBlips()
    End Sub
    ''' <summary>
    ''' Registers a model as a race vehicle template. The menu item carries the template as
    ''' oVariable, which createDRCar reads through mCarsList.index when the player chooses a
    ''' vehicle.
    ''' </summary>
    Public Sub addVehicle(displayName As String, vModel As Model)
        mCarsList.Hide()

        Dim tVeh As New DR_Vehicle
        With tVeh
            .moModel = vModel
            .raceRankName = displayName
            .Config = New DR_Vehicle.TCarConfig(.raceRankName, vModel)
        End With
        mCarsList.addItem("", displayName, "", "", "", tVeh)
        carTypes.Add(tVeh)

    End Sub
    ''' <summary>
    ''' Walks the menu backwards so RemoveAt does not shift items not yet visited. Only menu entries
    ''' are removed; carTypes is unchanged, so AI racers can still be given that model.
    ''' </summary>
    Public Sub removeVehicle(vModelHash As Integer)
        mCarsList.Hide()
        For n = mCarsList.items.Count - 1 To 0 Step -1
            Try
                If CType(mCarsList.items(n).oVariable, DR_Vehicle).moModel.Hash = vModelHash Then mCarsList.items.RemoveAt(n)
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Empties only the vehicle menu; carTypes keeps its templates.
    ''' </summary>
    Public Sub clearVehicles()
        mCarsList.Hide()
        mCarsList.items.Clear()
    End Sub
    ''' <summary>
    ''' Refuses while a race is starting or running. Otherwise it ends any edit or test session with
    ''' RE_FinishTest and RE_FinishRace, then shows the races list alone.
    ''' </summary>
    Public Sub showMenu()
        If bStartingRace OrElse bRaceInProgress Then
            SomeNativeCalls.debugMsg("Race in progress, cancel actual race to see the races menu (Hold " & hkCancelRace.ToString() & ").", 5000, True, True, "")
        Else
            If Not RE_editRace Is Nothing Then
                RE_FinishTest()
                RE_FinishRace()
            End If
            mEditRace.Hide()
            mRaceOptions.Hide()
            mCarsList.Hide()
            mRaces.Show()
        End If
    End Sub
    Public Sub hideMenu()
        mEditRace.Hide()
        mRaceOptions.Hide()
        mCarsList.Hide()
        mRaces.Hide()
    End Sub
    ''' <summary>
    ''' Returns False only for an empty path; a failure to create the folder is ignored and True is
    ''' still returned.
    ''' </summary>
    Private Function checkRacesFolder() As Boolean
        If sRacesFolder = "" Then Return False
        Try
            If Not System.IO.Directory.Exists(sRacesFolder) Then System.IO.Directory.CreateDirectory(sRacesFolder)
        Catch ex As Exception

        End Try
        Return True
    End Function
    Private races As New List(Of TRaceData)
    ''' <summary>
    ''' Rebuilds races and the races menu from disk. A file is skipped when its name value matches a
    ''' race already loaded, so the first file enumerated wins. Settings fall back to defaults, laps
    ''' are clamped to at least 1 and traffic density to at least 0, and points and ramps are read
    ''' until the first missing key.
    ''' </summary>
    Private Sub loadRaces()
        races.Clear()
        If Not checkRacesFolder() Then
            SomeNativeCalls.debugMsg(myNative.getScriptName() & " - TRaces: Set the race folder", 5000, True, True, "")
            Exit Sub
        End If
        If Not System.IO.Directory.Exists(sRacesFolder) Then System.IO.Directory.CreateDirectory(sRacesFolder)
        Dim di As New System.IO.DirectoryInfo(sRacesFolder)
        Dim raceFiles = di.GetFiles("race_*.ini")
        Dim bCanAdd As Boolean

        bCanAdd = True
        For Each fi As System.IO.FileInfo In raceFiles
            If fi.Name.Substring(0, 5) = "race_" Then
                Dim iniF As New CustomIniFile(fi.FullName)
                bCanAdd = True
                For Each race As TRaceData In races
                    If race.name = iniF.ReadINI("name", "general", "") Then
                        bCanAdd = False
                        Exit For
                    End If
                Next
                If bCanAdd Then
                    Dim race As New TRaceData
                    race.fileName = fi.FullName
                    race.name = iniF.ReadINI("name", "general", "")
                    race.num_players = CShort(iniF.settingsGetString("num_players", "general", "4", True))
                    race.laps = CShort(iniF.settingsGetString("laps", "general", "1", True))
                    race.trafficDensity = CDbl(iniF.settingsGetString("trafficDensity", "general", "1", True))
                    ' wantedLevel is true only for the exact text "1", while gunsEnabled and
                    ' directRoute go through Helper.StringToBoolean with defaults of true and
                    ' false.
                    race.wantedLevel = (iniF.settingsGetString("wantedLevel", "general", "1", True) = "1")
                    race.gunsEnabled = Helper.StringToBoolean(iniF.settingsGetString("gunsEnabled", "general", "1", True), True)
                    race.directRoute = If(bForceDirectRoute OrElse Helper.StringToBoolean(iniF.settingsGetString("directRoute", "general", "0", True), False), True, False)

                    If race.laps < 1 Then race.laps = 1
                    If race.trafficDensity < 0 Then race.trafficDensity = 0
                    Dim ap As Short = 1

                    Dim raceBlipP As Vector3
                    ' Keys are read in order from point_1 on, and a gap ends the list: with
                    ' point_1, point_2 and point_4 present, only two checkpoints load.
                    While iniF.ReadINI("point_" & ap, "race_points", "") <> ""
                        raceBlipP = SomeNativeCalls.StringToVector3(iniF.ReadINI("point_" & ap, "race_points", ""), Vector3.Zero)
                        race.addRacePoint(New Vector3(raceBlipP.X, raceBlipP.Y, raceBlipP.Z))
                        ap += 1
                    End While

                    ap = 1
                    ' Ramp entries use point_N for position, point_N_w for the Z rotation and
                    ' point_N_p for the X rotation.
                    While iniF.ReadINI("point_" & ap, "ramp_points", "") <> ""
                        raceBlipP = SomeNativeCalls.StringToVector3(iniF.ReadINI("point_" & ap, "ramp_points", ""), Vector3.Zero)
                        Dim rampO As New TRaceData.TRamp
                        rampO.pos = raceBlipP
                        rampO.rotation.Z = CSng(iniF.ReadINI("point_" & ap & "_w", "ramp_points", "0"))
                        rampO.rotation.X = CSng(iniF.ReadINI("point_" & ap & "_p", "ramp_points", "0"))
                        race.ramps.Add(rampO)
                        ap += 1
                    End While
                    races.Add(race)
                End If
            End If
        Next
        ' Menu layout is the races first, then "create" and "back" as the last two items;
        ' enterPressed finds those two by position, not by name.
        mRaces.items.Clear()
        mRaces.index = -1
        For Each tr As TRaceData In races
            mRaces.addItem("", tr.name, "", "", "", tr)
        Next
        mRaces.addItem("create", "Create Race", "", "", "", Nothing)
        mRaces.addItem("back", "Back", "", "", "", Nothing)

        mRaces.findItem("create").description_full.Add("Create a new race.")
        mRaces.findItem("back").description_full.Add("Return to previous menu.")

    End Sub
    ''' <summary>
    ''' Saves RE_editRace. A new race needs a name not already loaded, and every race needs at least
    ''' two checkpoints. The file is deleted and rewritten in full, then loadRaces refreshes the
    ''' list from disk. Errors are reported both on screen and in the console.
    ''' </summary>
    Private Sub SaveRace()
        Try
            If Not checkRacesFolder() Then
                SomeNativeCalls.debugMsg(myNative.getScriptName() & " - TRaces: Set the race folder", 5000, True, True, "")
                Exit Sub
            End If
            With RE_editRace
                If .bNewRace Then
                    For Each tr As TRaceData In races
                        If tr.name = .name Then
                            SomeNativeCalls.debugMsg("This race name already exists, choose another one.", 5000, True, True, "")
                            timeWaitShowEditMsg = Now
                            Exit Sub
                        End If
                    Next
                End If
                ' Two points are the minimum because race start faces the grid from checkpoint 1
                ' toward checkpoint 2.
                If .LoadedRacePoints.Count < 2 Then
                    SomeNativeCalls.debugMsg("You need to add at least two checkpoints.", 5000, True, True, "")
                    timeWaitShowEditMsg = Now
                    Exit Sub
                End If
                ' New races take the first free number from races.Count + 1 upward: with 3 races
                ' loaded and race_4.ini present, race_5.ini is used.
                Dim fileNumber As Integer = races.Count + 1
                Dim fileName As String = sRacesFolder & "\" & "race_" & fileNumber & ".ini"
                While .bNewRace AndAlso System.IO.File.Exists(fileName)
                    fileNumber += 1
                    fileName = sRacesFolder & "\" & "race_" & fileNumber & ".ini"
                End While
                With RE_editRace
                    If .name = "" Then
                        If .bNewRace Then
                            ' An empty name becomes "Race N", where N is the race count plus one
                            ' for a new race or the race's 1-based list position for an existing
                            ' one.
                            .name = "Race " & races.Count + 1
                        Else
                            .name = "Race " & races.IndexOf(RE_editRace) + 1
                        End If
                    End If
                    ' An existing race overwrites the file it was loaded from, not the numbered
                    ' name found above.
                    If Not RE_editRace.bNewRace AndAlso .fileName <> "" Then fileName = .fileName

                    ' The old file is removed first, so point_N keys from a longer earlier version
                    ' cannot remain and be read back as extra checkpoints.
                    If System.IO.File.Exists(fileName) Then System.IO.File.Delete(fileName)

                    Dim raceIni As New CustomIniFile(fileName)
                    raceIni.WriteINI("name", "general", .name)
                    raceIni.WriteINI("laps", "general", .laps)
                    raceIni.WriteINI("gunsEnabled", "general", .gunsEnabled)
                    raceIni.WriteINI("directRoute", "general", .directRoute)
                    raceIni.WriteINI("trafficDensity", "general", .trafficDensity)
                    If .wantedLevel Then
                        raceIni.WriteINI("wantedLevel", "general", 1)
                    Else
                        raceIni.WriteINI("wantedLevel", "general", 0)
                    End If
                    For Each ra As TRaceData.TRacePoint In .LoadedRacePoints
                        ' Keys are 1-based and consecutive, matching the loop in loadRaces that
                        ' stops at the first gap.
                        raceIni.WriteINI("point_" & .LoadedRacePoints.IndexOf(ra) + 1, "race_points", ra.pos.ToString)
                    Next

                    For Each ra As TRaceData.TRamp In .ramps
                        raceIni.WriteINI("point_" & .ramps.IndexOf(ra) + 1, "ramp_points", ra.pos.ToString)
                        raceIni.WriteINI("point_" & .ramps.IndexOf(ra) + 1 & "_w", "ramp_points", ra.rotation.Z.ToString())
                        raceIni.WriteINI("point_" & .ramps.IndexOf(ra) + 1 & "_p", "ramp_points", ra.rotation.X.ToString())
                    Next

                    raceIni.WriteINI("num_players", "general", .num_players)

                    ' Reloading makes the saved file appear in mRaces. The edited object is then
                    ' marked as saved and remembers its file, so later saves overwrite that same
                    ' file.
                    loadRaces()
                    .bNewRace = False
                    .fileName = fileName
                    SomeNativeCalls.debugMsg("Race saved!", 5000, True, True, "")
                    timeWaitShowEditMsg = Now
                    SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position, -1)
                End With
            End With
        Catch ex As Exception
            SomeNativeCalls.debugMsg("Error when saving: " & ex.Message, 15000, True, True, "")
            Game.Console.Print("Error when saving: " & ex.Message)
            timeWaitShowEditMsg = Now
        End Try
    End Sub

    Private modelUnavailableList As New List(Of Model)

    ''' <summary>
    ''' Starting grid cursor: raceStartPosLeft is the sideways offset, stepping from -3 toward 3,
    ''' and raceStartPosBack is the rear offset of the current row. startupRace resets both.
    ''' </summary>
    Private raceStartPos As Vector3
    Private raceStartPosLeft As Double = -3
    Private raceStartPosBack As Double = 0
    '===============================================================================
    Public Sub tick()
        ' Every 3 s, records the models of peds within 50 units of the player for createDriver.
        ' The steps after this run in a fixed order each frame: race logic, edit mode, end-of-race
        ' check, menus, respawn handling, car tracking and the racer ticks.
        With Now.Subtract(timerReloadDriverModels)
            If (.TotalMilliseconds > 3000) Then
                timerReloadDriverModels = Now
                If driverModels.Count > 20 Then driverModels.RemoveAt(0)
                Dim pedAround = World.GetPeds(Game.LocalPlayer.Character.Position, 50)
                For pn = 0 To pedAround.Length - 1
                    Try
                        If Not pedAround(pn) Is Nothing AndAlso pedAround(pn) <> Game.LocalPlayer.Character Then
                            If Not driverModels.Contains(pedAround(pn).Model) Then driverModels.Add(pedAround(pn).Model)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        End With
        raceTick()
        createEditRaceModeTick()
        If Not RE_editRace Is Nothing AndAlso RE_editRace.InRace Then
            ' The race is over when no racers remain or every slot has a rank entry. A test closes
            ' straight away, while a real race keeps the results on screen until Enter is pressed.
            If raceDrivers.Count = 0 OrElse raceRank.Count = RE_editRace.num_players Then
                If RE_editRace.bTesting Then
                    raceRank.Clear()
                    RE_FinishTest()
                    Exit Sub
                Else
                    SomeNativeCalls.debugMsg("Press Enter to close rank.", 100, True, True, "")
                    If Game.isKeyPressed(Keys.Return) Then RE_FinishRace()
                End If
            End If

        End If

        ' confirmCount is reset when the highlighted option changes or the menu closes, so Delete
        ' needs two Enters in a row on the same item.
        If mRaceOptions.bMenuON Then
            If mRaceOptions.index <> lastRaceOptionsIndex Then
                lastRaceOptionsIndex = mRaceOptions.index
                confirmCount = 0
            End If
        Else
            confirmCount = 0
        End If

        ' A True from main_tick is handled as a selection. Because OrElse stops at the first True,
        ' the menus after it do not get main_tick on that frame.
        If mRaces.main_tick() OrElse mRaceOptions.main_tick() OrElse mEditRace.main_tick() OrElse mCarsList.main_tick() Then
            enterPressed()
        End If

        playerHealth = Game.LocalPlayer.Character.Health
        ' Respawn after death: any race or test is ended, every wrapped car is freed and all race
        ' state is reset.
        If Not bWasAlive AndAlso playerHealth > 0 Then
            Try
                If Not RE_editRace Is Nothing AndAlso RE_editRace.InRace Then
                    If RE_editRace.bTesting Then
                        RE_FinishTest()
                    Else
                        RE_FinishRace()
                    End If
                End If
                For cn = DRCarsList.Count - 1 To 0 Step -1
                    DRCarsList(cn).free()
                Next
            Catch ex As Exception
            End Try
            DRCarsList.Clear()
            playerDRCar = Nothing
            RE_editRace = Nothing
            raceDrivers.Clear()
            raceRank.Clear()
            Game.LocalPlayer.Character.Task.ClearAllImmediately()
        End If
        bWasAlive = playerHealth >= 0

        Dim bIsInCar As Boolean = Game.LocalPlayer.Character.isSittingInVehicle()
        Dim bReturnHitFromPed As Boolean = Game.isGameKeyPressed(GameKey.Attack)
        If RE_editRace IsNot Nothing AndAlso RE_editRace.InRace AndAlso Not RE_editRace.gunsEnabled Then
            bReturnHitFromPed = False
        End If

        actualCar = Game.LocalPlayer.Character.CurrentVehicle
        ' When the player gets into a car whose model matches a template, and it is not already
        ' the player's racer car, it is wrapped as playerDRCar, unless that template has
        ' customConfig set.
        If lastCar <> actualCar Then
            If actualCar IsNot Nothing AndAlso (playerDRCar Is Nothing OrElse playerDRCar.Car <> actualCar) AndAlso isDRModel(actualCar.Model.Hash) Then
                Dim createThisCar As Boolean = True
                For Each dr As DR_Vehicle In carTypes
                    If dr.moModel.Hash = actualCar.Model.Hash AndAlso dr.customConfig Then
                        createThisCar = False
                        Exit For
                    End If
                Next
                clearActualDRCar()
                If createThisCar Then createDRCar(actualCar, False)
            End If
            ' lastCar is updated only once the player is seated in the wrapped car, or when moving
            ' from one car to another, so the check above runs again until one of these happens.
            If Not playerDRCar Is Nothing AndAlso playerDRCar.Car Is Nothing = False Then
                If playerDRCar.Car = actualCar AndAlso bIsInCar Then
                    If playerDRCar.Initialize Then playerDRCar.Initialize = False
                    lastCar = actualCar
                Else
                    If lastCar IsNot Nothing AndAlso actualCar IsNot Nothing Then lastCar = actualCar
                End If
            Else
                lastCar = actualCar
            End If
        End If

        'tick DRV'
        For cn = DRCarsList.Count - 1 To 0 Step -1
            Try
                ' Entries with a dead or missing driver, or a missing or undriveable car, are
                ' dropped. The loop runs backwards so RemoveAt does not skip the next entry.
                If DRCarsList(cn).driver Is Nothing OrElse DRCarsList(cn).Car Is Nothing OrElse DRCarsList(cn).driver.Health < 0 OrElse Not Native.Function.Call(Of Boolean)("is_veh_driveable", DRCarsList(cn).Car) Then
                    DRCarsList.RemoveAt(cn)
                    Continue For
                End If
                DRCarsList(cn).tick()
            Catch ex As Exception
            End Try
        Next

    End Sub
    Private Function isDRModel(iHash As Integer) As Boolean
        For Each dr As DR_Vehicle In carTypes
            If dr.moModel.Hash = iHash Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Scripted camera used for editing; createEditRaceModeTick creates it, and leaving the edit
    ''' menu deactivates it.
    ''' </summary>
    Private RE_camEdit As Camera
    Private RE_camRotation As Vector3
    ''' <summary>
    ''' Shared so DR_Vehicle.checkCarStuck can see whether a race is running. Every menu action,
    ''' race and test works on this one object.
    ''' </summary>
    Private Shared RE_editRace As TRaceData
    ''' <summary>
    ''' Ground point under the camera's aim; checkpoints and ramps are added there, and dragged
    ''' items follow it.
    ''' </summary>
    Private RE_IndicatorPos As Vector3
    Private RE_IndicatorRotation As Vector3
    ''' <summary>
    ''' Position of the hovered checkpoint, not a reference; Vector3.Zero means none. Lookups match
    ''' checkpoints by exact position equality.
    ''' </summary>
    Private RE_currentCheckpoint As Vector3 = Vector3.Zero
    Private RE_currentRamp As TRaceData.TRamp = Nothing
    ''' <summary>
    ''' Rotation of the last ramp edited; RE_addRamp gives it to every ramp it places.
    ''' </summary>
    Private RE_lastRampRotation As Vector3
    ''' <summary>
    ''' Where the edit camera reopens; hovering a checkpoint or ramp updates it, and during a test
    ''' it follows the game camera.
    ''' </summary>
    Private RE_LastCamPos As Vector3
    '==== EDIT MODE'
    Private Sub createEditRaceModeTick()
        ' Runs edit mode while the edit menu is visible. The first frame only creates the camera.
        ' Later frames label checkpoints, aim the indicator, handle hovering and dragging,
        ' activate the camera and move it. When the menu is hidden, the camera is turned off and
        ' the player restored.
        If mEditRace.bMenuON Then
            If RE_editRace Is Nothing Then RE_editRace = mRaces.items(mRaces.index).oVariable
            If Game.LocalPlayer.Character.Health < 0 Then
                RE_FinishTest()
                Exit Sub
            End If

            Dim checkPointDistFromPlayer As Double = 0
            ' Checkpoints within 150 units (2D) of the camera that are visible get a rounded
            ' distance and a screen position, which graphicsEvent draws as labels.
            For Each r In RE_editRace.LoadedRacePoints
                Dim rp As Vector3 = r.pos + (Vector3.WorldUp * 5)
                checkPointDistFromPlayer = rp.DistanceTo2D(Game.CurrentCamera.Position)
                If checkPointDistFromPlayer < 150 AndAlso myNative.isCoordVisible(rp, 1, True) Then
                    r.distance = Math.Round(checkPointDistFromPlayer, 0)
                    checkPointDistFromPlayer = 155 - checkPointDistFromPlayer
                    If checkPointDistFromPlayer > 50 Then checkPointDistFromPlayer = 50
                    r.pos2D = myNative.CoordToScreen(rp)
                    r.bDrawNumber = True
                Else
                    r.bDrawNumber = False
                End If
            Next

            If RE_camEdit Is Nothing Then
                RE_camEdit = New Camera()
                If Not RE_camEdit Is Nothing Then
                    RE_camEdit.FOV = 50
                    RE_camEdit.Position = myNative.game_camera().Position
                    RE_camEdit.Direction = myNative.game_camera().Direction
                End If
            Else
                If myNative.getWantedLevel() > 0 Then myNative.changeWantedLevel(0, False)
                ' Editing pauses during a test run, but the wanted level is still cleared.
                If RE_editRace.InRace Then Exit Sub
                RE_CheckWaypoint(False)
                Dim camPos As Vector3 = RE_camEdit.Position

                Dim tdPos = camPos

                ' Marches along the view ray in 0.5-unit steps for up to 100 units, and stops once
                ' the sample is less than 1 unit above the ground below it. For example, a camera
                ' 20 units above flat ground looking 45 degrees down drops about 0.35 per step and
                ' stops after about 54 steps, 27 units out.
                While tdPos.DistanceTo(RE_camEdit.Position) < 100
                    tdPos += (RE_camEdit.Direction * 0.5)
                    camPos = SomeNativeCalls.getGroundPos(tdPos, False)
                    If (tdPos.Z - camPos.Z) < 1 Then Exit While
                End While

                If camPos.Z < 0 Then camPos.Z = 0
                RE_IndicatorPos = camPos

                SomeNativeCalls.drawCheckpoint(RE_IndicatorPos, 5, 255, 235, 0, 100)

                For Each rp In RE_editRace.LoadedRacePoints
                    If rp.pos.DistanceTo2D(Game.CurrentCamera.Position) < 150 AndAlso _
                       myNative.isCoordVisible(rp.pos, 1, False) Then SomeNativeCalls.drawCheckpoint(rp.pos, 5, 255, 255, 255, 100)
                Next

                Dim bMouseClick As Boolean = Game.isKeyPressed(Keys.LButton)

                ' Hover is searched again only while the mouse button is up, so a dragged
                ' checkpoint stays selected even when the indicator moves off it. A ramp selected
                ' on the previous frame blocks the checkpoint search.
                If Not bMouseClick Then
                    RE_currentCheckpoint = Vector3.Zero
                    If RE_currentRamp Is Nothing Then
                        For Each rp In RE_editRace.LoadedRacePoints
                            If rp.pos.DistanceTo(RE_IndicatorPos) <= 5 Then
                                RE_currentCheckpoint = rp.pos
                                RE_LastCamPos = rp.pos
                                Exit For
                            End If
                        Next
                    End If
                End If
                If RE_currentCheckpoint <> Vector3.Zero Then
                    SomeNativeCalls.drawCheckpoint(RE_currentCheckpoint, 5, 255, 0, 0, 100)
                    ' Dragging moves the checkpoint to the indicator every frame and sets
                    ' RE_currentCheckpoint to the new position, so the next frame's equality
                    ' search finds it again. The blip is recreated at the new place.
                    If bMouseClick Then
                        Dim cIndex As Short
                        For Each rp In RE_editRace.LoadedRacePoints
                            If rp.pos = RE_currentCheckpoint Then
                                cIndex = RE_editRace.LoadedRacePoints.IndexOf(rp)
                                Exit For
                            End If
                        Next
                        If cIndex > -1 Then
                            RE_currentCheckpoint = RE_IndicatorPos
                            RE_editRace.LoadedRacePoints(cIndex).pos = RE_currentCheckpoint
                            If Not RE_editRace.LoadedRacePoints(cIndex).blipPos Is Nothing Then RE_editRace.LoadedRacePoints(cIndex).blipPos.Delete()
                            RE_editRace.LoadedRacePoints(cIndex).blipPos = myNative.attachBlipToCoord(RE_editRace.LoadedRacePoints(cIndex).pos)
                            RE_editRace.LoadedRacePoints(cIndex).blipPos.Icon = BlipIcon.Misc_Destination
                        End If
                    Else
                        If Now.Subtract(timeWaitShowEditMsg).TotalMilliseconds > 2000 Then SomeNativeCalls.debugMsg("Click and drag to move checkpoint, press X to duplicate this checkpoint...", 100, True, True, "")
                    End If
                End If

                If bMouseClick = False Then
                    RE_currentRamp = Nothing
                    If RE_currentCheckpoint = Vector3.Zero Then
                        For Each rm In RE_editRace.ramps
                            ' Ramps are picked by a point 2 units behind the object, not by the
                            ' object's origin, and only when no checkpoint is hovered.
                            If rm.ramp IsNot Nothing AndAlso rm.ramp.GetOffsetPosition(Vector3.RelativeBack * 2).DistanceTo(RE_IndicatorPos) < 5 Then
                                RE_currentRamp = rm
                                RE_LastCamPos = rm.pos
                                Exit For
                            End If
                        Next
                    End If
                End If
                If RE_currentRamp IsNot Nothing Then
                    SomeNativeCalls.drawCheckpoint(RE_currentRamp.ramp.GetOffsetPosition(Vector3.RelativeBack * 2), 6, 255, 0, 0, 100)
                    Dim cIndex As Short = RE_editRace.ramps.IndexOf(RE_currentRamp)
                    If cIndex > -1 Then
                        ' Rotation speed is 0.5 degrees per frame times the multiplier: 1.0
                        ' normally, 2.0 with Sprint and 0.5 with Crouch.
                        Dim speedMult As Double = 1.0
                        If Game.isGameKeyPressed(GameKey.Sprint) Then
                            speedMult += 1
                        ElseIf Game.isGameKeyPressed(GameKey.Crouch) Then
                            speedMult -= 0.5
                        End If

                        If bMouseClick Then RE_currentRamp.pos = RE_IndicatorPos

                        If Game.isKeyPressed(Keys.Left) Then
                            RE_currentRamp.rotation.Z += 0.5 * speedMult
                            ' Angles wrap around: Z above 360 becomes 0 and Z at 0 or below
                            ' becomes 360; X wraps the same way, except that it wraps when below
                            ' 0.
                            If RE_currentRamp.rotation.Z > 360 Then RE_currentRamp.rotation.Z = 0
                        ElseIf Game.isKeyPressed(Keys.Right) Then
                            RE_currentRamp.rotation.Z -= 0.5 * speedMult
                            If RE_currentRamp.rotation.Z <= 0 Then RE_currentRamp.rotation.Z = 360
                        ElseIf Game.isKeyPressed(Keys.Prior) Then
                            RE_currentRamp.rotation.X += 0.5 * speedMult
                            If RE_currentRamp.rotation.X > 360 Then RE_currentRamp.rotation.X = 0
                        ElseIf Game.isKeyPressed(Keys.Next) Then
                            RE_currentRamp.rotation.X -= 0.5 * speedMult
                            If RE_currentRamp.rotation.X < 0 Then RE_currentRamp.rotation.X = 360
                        End If
                        ' Remembered so that the next ramp added starts with this rotation.
                        RE_lastRampRotation = RE_currentRamp.rotation
                        RE_editRace.ramps(cIndex) = RE_currentRamp
                        RE_currentRamp.ramp.Position = RE_currentRamp.pos
                        RE_currentRamp.ramp.Rotation = RE_currentRamp.rotation
                        ' While editing, ramps are frozen without collision; collision is turned
                        ' on only for tests and races.
                        RE_currentRamp.ramp.FreezePosition = True
                        RE_currentRamp.ramp.Collision = False
                    End If

                    If Now.Subtract(timeWaitShowEditMsg).TotalMilliseconds > 2000 Then SomeNativeCalls.debugMsg("Click and drag to move ramp, press Left/Right/Pg Up/Pg Down to rotate...", 100, True, True, "")
                End If

                ' Runs whenever the camera is inactive, such as on entering the editor. An
                ' existing race opens 10 units around and 10 units above RE_LastCamPos (the first
                ' checkpoint when that is zero), looking at it; a new race copies the game camera.
                ' The player is then hidden, frozen and made non-colliding.
                If RE_camEdit.isActive = False Then
                    RE_camEdit.Position = myNative.game_camera().Position
                    RE_camRotation = myNative.game_camera().Rotation
                    If Not RE_editRace.bNewRace Then
                        If RE_LastCamPos = Vector3.Zero Then
                            RE_LastCamPos = RE_editRace.LoadedRacePoints(0).pos
                        End If
                        RE_camEdit.Position = RE_LastCamPos.Around(10) + (Vector3.WorldUp * 10)
                        RE_camRotation = GTA.Helper.DirectionToRotation(Vector3.Normalize(RE_LastCamPos - RE_camEdit.Position), 0)
                    End If
                    RE_camEdit.Rotation = RE_camRotation
                    RE_camEdit.Activate()

                    Game.LocalPlayer.Character.Task.ClearAllImmediately()
                    Game.LocalPlayer.Character.Visible = False
                    Game.LocalPlayer.Character.FreezePosition = True
                    myNative.setPedCollision(Game.LocalPlayer.Character, False)
                End If

                ' Mouse look turns 0.1 degree per pixel, with inverted axes.
                RE_camRotation.Z += Game.Mouse.MovementPixel.X * -0.1
                RE_camRotation.X += Game.Mouse.MovementPixel.Y * -0.1
                RE_camEdit.Rotation = RE_camRotation
                ' The player is kept under the camera with the same heading, so the left and right
                ' moves below can take a sideways vector from the player's offsets.
                Game.LocalPlayer.Character.Position = RE_camEdit.Position.ToGround()
                Game.LocalPlayer.Character.Heading = RE_camEdit.Heading

                If mEditRace.actualItem().bTextImput = False Then
                    ' Movement per frame is 0.5 units, 1.5 with Sprint and 0.2 with Crouch.
                    Dim speedMult As Double = 0.5
                    If Game.isGameKeyPressed(GameKey.Sprint) Then
                        speedMult += 1
                    ElseIf Game.isGameKeyPressed(GameKey.Crouch) Then
                        speedMult -= 0.3
                    End If
                    If Game.isGameKeyPressed(GameKey.MoveForward) Then
                        RE_camEdit.Position += RE_camEdit.Direction * speedMult
                    ElseIf Game.isGameKeyPressed(GameKey.MoveBackward) Then
                        RE_camEdit.Position -= RE_camEdit.Direction * speedMult
                    End If
                    If Game.isGameKeyPressed(GameKey.MoveLeft) Then
                        RE_camEdit.Position += Vector3.Normalize(Game.LocalPlayer.Character.GetOffsetPosition(Vector3.RelativeLeft) - Game.LocalPlayer.Character.Position) * speedMult
                    ElseIf Game.isGameKeyPressed(GameKey.MoveRight) Then
                        RE_camEdit.Position += Vector3.Normalize(Game.LocalPlayer.Character.GetOffsetPosition(Vector3.RelativeRight) - Game.LocalPlayer.Character.Position) * speedMult
                    End If
                End If
            End If
        Else
            ' Leaving the editor puts the player on the ground and makes them visible, colliding
            ' and movable again.
            If RE_camEdit Is Nothing = False AndAlso RE_camEdit.isActive Then
                RE_camEdit.Deactivate()
                Game.LocalPlayer.Character.Position = Game.LocalPlayer.Character.Position.ToGround()
                Game.LocalPlayer.Character.Visible = True
                myNative.setPedCollision(Game.LocalPlayer.Character, True)
                Game.LocalPlayer.Character.FreezePosition = False

            End If
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when the ramp already has an object. Otherwise it reuses a cj_boat_ramp that no
    ''' race has claimed, or spawns one at ra.pos after triggering collisions there. The object is
    ''' then claimed in protectedObjects, frozen without collision and placed with the saved
    ''' rotation.
    ''' </summary>
    Private Sub createRamp(ByRef ra As TRaceData.TRamp)
        If ra.ramp Is Nothing Then
            Dim objectList = World.GetAllObjects("cj_boat_ramp")
            For o = 0 To objectList.Length - 1
                If Not objectList(o) Is Nothing AndAlso Not protectedObjects.Contains(objectList(o)) Then
                    ra.ramp = objectList(o)
                    Exit For
                End If
            Next

            If ra.ramp Is Nothing Then
                SomeNativeCalls.debugMsg("Creating ramp object...", 5000, True, True, "")
                World.TriggerCollisionsAt(ra.pos)
                ra.ramp = World.CreateObject("cj_boat_ramp", ra.pos)
            End If
            If Not protectedObjects.Contains(ra.ramp) Then protectedObjects.Add(ra.ramp)
            If ra.ramp Is Nothing = False Then
                ra.ramp.FreezePosition = True
                ra.ramp.Collision = False
                ra.ramp.Rotation = ra.rotation
                ra.ramp.Position = ra.pos
            End If

        End If
    End Sub
    ''' <summary>
    ''' Prepares a race or test. It applies the traffic settings and, for a real race, hides the
    ''' player above the first checkpoint, places the ramps with collision and spawns the AI racers
    ''' on a grid. A test hands the player's wrapped car an AI route at once, while a race waits for
    ''' the vehicle menu, which enterPressed handles.
    ''' </summary>
    Private Sub startupRace(r As TRaceData)
        bStartingRace = True
        raceStartPosLeft = -3
        raceStartPosBack = 0
        SomeNativeCalls.debugMsg("Initializing...", 3000, True, True, "")
        Game.LoadAllPathNodes = True
        Dim startPos = RE_editRace.LoadedRacePoints(0).pos
        Native.Function.Call("SET_CAR_DENSITY_MULTIPLIER", RE_editRace.trafficDensity)
        Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", RE_editRace.trafficDensity)
        Native.Function.Call("SET_RANDOM_CAR_DENSITY_MULTIPLIER", RE_editRace.trafficDensity)
        Native.Function.Call("SET_REDUCE_VEHICLE_MODEL_BUDGET", (RE_editRace.trafficDensity <= 0))

        If Not RE_editRace.bTesting Then
            Try
                Game.LocalPlayer.Character.FreezePosition = True
                Game.LocalPlayer.Character.Task.ClearAllImmediately()
                Game.LocalPlayer.Character.Visible = False
                myNative.setPedCollision(Game.LocalPlayer.Character, False)
                ' The player is placed 6 units above checkpoint 1 and turned toward checkpoint 2;
                ' the AI grid offsets below are measured from this position and heading.
                Game.LocalPlayer.Character.Position = RE_editRace.LoadedRacePoints(0).pos + (Vector3.WorldUp * 6)
                Game.LocalPlayer.Character.Heading = GTA.Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                SomeNativeCalls.waitEx(2000)
                SomeNativeCalls.debugMsg("Creating ramps...", 3000, True, True, "")
                For Each ra As TRaceData.TRamp In RE_editRace.ramps
                    createRamp(ra)
                    If ra.ramp Is Nothing = False Then ra.ramp.Collision = True
                Next

                '==='
                SomeNativeCalls.debugMsg("Clearing area...", 3000, True, True, "")
                raceDrivers.Clear()
                raceRank.Clear()
                modelUnavailableList.Clear()
                Dim carTypesList As New List(Of DR_Vehicle)
                Dim carIndex As Short = -1
                carTypesList.AddRange(carTypes)
                ' Slot 1 is the player, so num_players of 4 runs this loop for slots 2, 3 and 4,
                ' giving three AI racers.
                For driverNumber = 2 To RE_editRace.num_players
                    SomeNativeCalls.debugMsg("Creating racer number: " & driverNumber - 1, 3000, True, True, "")
                    Dim tmpDriver As DR_Vehicle = Nothing
                    tmpDriver = New DR_Vehicle()
                    tmpDriver.raceRankName = "Racer_" & raceDrivers.Count + 1
                    Dim carList = GTA.World.GetVehicles(Game.LocalPlayer.Character.Position, 50)
                    For cn = 0 To carList.Length - 1
                        Try
                            ' Vehicles near the start are moved to the world origin to clear the
                            ' grid; mission-required vehicles and racer cars are left in place.
                            If Not carList(cn) Is Nothing AndAlso Not carList(cn).isRequiredForMission AndAlso Not findDRCar(carList(cn)) Then carList(cn).Position = Vector3.Zero
                        Catch ex As Exception
                        End Try
                    Next

                    If tmpDriver.createDriver() Then
                        TRandom.Next()
                        TRandom.Next()
                        carIndex = TRandom.Next(0, carTypesList.Count)
                        tmpDriver.CopyCfg(carTypesList(carIndex))

                        If tmpDriver.createItens() Then
                            tmpDriver.driver.Task.ClearSecondary()
                            tmpDriver.driver.Task.ClearAllImmediately()
                            If Not SomeNativeCalls.warpCharToVeh(tmpDriver.driver, tmpDriver.Car, 100) Then
                                SomeNativeCalls.debugMsg("Error creating driver.", 3000, True, True, "")
                                Game.Console.Print("Error creating driver.")
                                Try
                                    tmpDriver.Car.Position = Vector3.Zero.Around(10)
                                    myNative.NoLongerNeededSafely(tmpDriver.Car)
                                Catch ex As Exception
                                End Try
                                tmpDriver.free()
                                SomeNativeCalls.waitEx(500)
                            Else
                                Game.LocalPlayer.Character.Heading = GTA.Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                                ' Grid slots are measured from the player's position and heading:
                                ' right by raceStartPosLeft, back by raceStartPosBack. With cars 2
                                ' units wide (width rounded up to 3), the first three cars sit at
                                ' -3, 0 and 3. After the third, left passes 3, so it goes back to
                                ' -3 and the row moves back by the car length plus 2 (at least 5).
                                ' The player then takes the next free slot in enterPressed.
                                raceStartPos = Game.LocalPlayer.Character.GetOffsetPosition(Vector3.RelativeRight * CType(raceStartPosLeft, Single) + Vector3.RelativeBack * CType(raceStartPosBack, Single))
                                ' Z comes from the first checkpoint, so the grid sits at its
                                ' height and not at the player's hover height.
                                raceStartPos.Z = RE_editRace.LoadedRacePoints(0).pos.Z
                                Try
                                    Dim carWidth As Double = tmpDriver.Car.Model.GetDimensions().X + 1
                                    If carWidth < 3 Then carWidth = 3
                                    raceStartPosLeft += carWidth
                                Catch ex As Exception
                                    raceStartPosLeft += 3
                                End Try
                                If raceStartPosLeft > 3 Then
                                    raceStartPosLeft = -3

                                    Try
                                        Dim carLong As Double = tmpDriver.Car.Model.GetDimensions().Y + 2
                                        If carLong < 5 Then carLong = 5
                                        raceStartPosBack += carLong
                                    Catch ex As Exception
                                        raceStartPosBack += 5
                                    End Try

                                End If
                                tmpDriver.Car.Position = raceStartPos
                                ' Cars stay frozen through the vehicle choice and countdown;
                                ' enterPressed unfreezes them before starting their routes.
                                tmpDriver.Car.FreezePosition = True
                                tmpDriver.Car.ApplyForce(GTA.Vector3.WorldUp)
                                tmpDriver.Car.Heading = GTA.Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                                DRCarsList.Add(tmpDriver)
                                tmpDriver.bDirectRoute = If(bForceDirectRoute OrElse RE_editRace.directRoute, True, False)
                                raceDrivers.Add(tmpDriver)
                            End If
                        Else
                            SomeNativeCalls.debugMsg("Error creating driver vehicle.", 3000, True, True, "")
                            ' When a car cannot be created, that template is dropped from this
                            ' race's candidates, as long as at least one other remains.
                            If carTypesList.Count > 1 AndAlso carIndex > -1 Then carTypesList.RemoveAt(carIndex)
                            tmpDriver.free()
                        End If
                    Else
                        SomeNativeCalls.debugMsg("Error creating driver.", 3000, True, True, "")
                        tmpDriver.free()
                    End If

                Next
            Catch ex As Exception
                SomeNativeCalls.debugMsg("Error creating race :(", 3000, True, True, "")
                Game.Console.Print(ex.Message)
                Game.LocalPlayer.Character.Visible = True
                myNative.setPedCollision(Game.LocalPlayer.Character, True)
                Game.LocalPlayer.Character.Position = Game.LocalPlayer.Character.Position.ToGround() + Vector3.WorldUp
                Game.LocalPlayer.Character.FreezePosition = False
                bStartingRace = False
                Exit Sub
            End Try
        Else
            myNative.setPedCollision(Game.LocalPlayer.Character, True)
            Game.LocalPlayer.Character.FreezePosition = False
            Game.LocalPlayer.Character.Position = Game.LocalPlayer.Character.Position.ToGround() + (Vector3.WorldUp * 0.5)
            Game.LocalPlayer.Character.Visible = True
        End If
        ' In a test, raceDrivers(0) is the player's entry from TestRace. Setting bPlayerCar to
        ' False lets the route sequence drive the player's character. The route repeats the
        ' checkpoints for each lap and adds checkpoint 1 again when laps is above 1: 3 points and
        ' 2 laps give 7 route points.
        If RE_editRace.bTesting Then
            RE_camEdit.Deactivate()
            raceDrivers(0).Car.Position = RE_editRace.LoadedRacePoints(0).pos
            raceDrivers(0).Car.Heading = GTA.Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
            raceDrivers(0).Car.FreezePosition = False
            raceDrivers(0).resetRoute()
            raceDrivers(0).actualRacePoints.Clear()
            raceDrivers(0).bPlayerCar = False
            For al = 1 To RE_editRace.laps
                For Each rp In RE_editRace.LoadedRacePoints
                    raceDrivers(0).addRoutePoint(rp)
                Next
            Next
            If RE_editRace.laps > 1 Then
                raceDrivers(0).addRoutePoint(RE_editRace.LoadedRacePoints(0))
            End If
            raceDrivers(0).startRoute()
            RE_editRace.InRace = True

        Else
            mCarsList.Show()
            SomeNativeCalls.debugMsg("Choose your vehicle...", 5000, True, True, "")
        End If
    End Sub
    ''' <summary>
    ''' True when the object is in protectedObjects, meaning a race or the editor has claimed it.
    ''' </summary>
    Public Shared Function findObject(o As GTA.Object) As Boolean
        If protectedObjects.Contains(o) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Blocking 3-2-1-GO countdown with about 1 s between steps; the engine is switched on again at
    ''' each step so the car is ready at GO.
    ''' </summary>
    Private Sub raceStartFX()
        Dim pCar = GTA.Game.LocalPlayer.Character.CurrentVehicle
        Native.Function.Call("PRINT_WITH_NUMBER_BIG", "NUMBER", 3, 1100, 1)
        Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_321")
        If Not pCar Is Nothing Then pCar.EngineRunning = True
        SomeNativeCalls.waitEx(1000)
        Native.Function.Call("PRINT_WITH_NUMBER_BIG", "NUMBER", 2, 1100, 1)
        Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_321")
        If Not pCar Is Nothing Then pCar.EngineRunning = True
        SomeNativeCalls.waitEx(1000)
        Native.Function.Call("PRINT_WITH_NUMBER_BIG", "NUMBER", 1, 1100, 1)
        Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_321")
        If Not pCar Is Nothing Then pCar.EngineRunning = True
        SomeNativeCalls.waitEx(1000)
        Native.Function.Call("PRINT_BIG", "GO", 1500, 1)
    End Sub
    '===============================================================================
    Public Sub keyDown(key As System.Windows.Forms.Keys)
        ' Editor keys are handled first, then the menus. A menu key that returns True counts as a
        ' selection unless a race is running. Back moves up a level: from options to the races
        ' list, from the races list to closed, and from the editor to the races list, unless a
        ' text field is highlighted. From the vehicle list, Back aborts the pending race start.
        createEditRaceKeyDown(key)
        If mRaces.bMenuON OrElse mRaceOptions.bMenuON OrElse mEditRace.bMenuON OrElse mCarsList.bMenuON Then
            If mRaces.keydown(key) OrElse mRaceOptions.keydown(key) OrElse mEditRace.keydown(key) OrElse mCarsList.keydown(key) Then
                If RE_editRace Is Nothing OrElse RE_editRace.InRace = False Then enterPressed()
            ElseIf key = Keys.Back Then
                If mRaceOptions.bMenuON Then
                    mRaceOptions.Hide()
                    mRaces.Show()
                ElseIf mRaces.bMenuON Then
                    mRaces.Hide()
                ElseIf mEditRace.bMenuON Then
                    If mEditRace.actualItem().bTextImput = False Then
                        If RE_editRace Is Nothing = False Then
                            For Each tr In RE_editRace.LoadedRacePoints
                                If tr.blipPos Is Nothing = False Then tr.blipPos.Delete()
                            Next
                            For Each rm As TRaceData.TRamp In RE_editRace.ramps
                                Try
                                    ' Ramps are moved to a random spot near the world origin
                                    ' before release, so they disappear from the edited area.
                                    rm.ramp.Position = Vector3.Zero.Around(50)
                                    myNative.NoLongerNeededSafely(rm.ramp)
                                Catch ex As Exception

                                End Try
                            Next
                        End If
                        mEditRace.Hide()
                        mRaces.Show()
                    End If
                ElseIf mCarsList.bMenuON Then
                    If RE_editRace Is Nothing = False Then
                        ' Backing out of the vehicle choice undoes the hidden and frozen player
                        ' state from startupRace before finishing the race or test.
                        GTA.Game.LocalPlayer.Character.Visible = True
                        myNative.setPedCollision(GTA.Game.LocalPlayer.Character, True)

                        GTA.Game.LocalPlayer.Character.Position = GTA.Game.LocalPlayer.Character.Position.ToGround() + GTA.Vector3.WorldUp
                        GTA.Game.LocalPlayer.Character.FreezePosition = False
                        If Not RE_editRace.bTesting Then RE_FinishRace() Else RE_FinishTest()
                    End If
                    mCarsList.Hide()
                    mRaces.Show()
                End If
            End If
        End If
    End Sub
    Private Sub createEditRaceKeyDown(key As System.Windows.Forms.Keys)
        If mEditRace.bMenuON Then
            ' Ctrl+S saves; X duplicates the hovered checkpoint at a point near it from Around(5)
            ' and inserts the copy right after the original, so the order along the track is kept.
            If key = Keys.S AndAlso Game.isKeyPressed(Keys.ControlKey) Then SaveRace()
            If key = Keys.X Then
                Dim rpOld As TRaceData.TRacePoint = Nothing
                For Each rp In RE_editRace.LoadedRacePoints
                    If rp.pos = RE_currentCheckpoint Then rpOld = rp : Exit For
                Next
                If Not rpOld Is Nothing Then
                    Dim rppos As Vector3 = rpOld.pos.Around(5)
                    Dim rp_index As Short = RE_editRace.LoadedRacePoints.IndexOf(rpOld)
                    rpOld = New TRaceData.TRacePoint
                    rpOld.pos = rppos
                    rpOld.blipPos = myNative.attachBlipToCoord(rpOld.pos)
                    rpOld.blipPos.Icon = BlipIcon.Misc_Destination
                    RE_editRace.LoadedRacePoints.Insert(rp_index + 1, rpOld)
                End If

            End If
            ' The highlighted text item takes the key and its text is parsed right away;
            ' unparsable laps fall back to 1, drivers to 0 and traffic to 0, and traffic is then
            ' clamped to at least 0.
            If mEditRace.actualItem().name = "name" Then
                mEditRace.getKeyInput(key)
                RE_editRace.name = mEditRace.items(mEditRace.index).descriptionAdd
            ElseIf mEditRace.actualItem().name = "laps" Then
                mEditRace.getKeyInputInteger(key, True)
                RE_editRace.laps = SomeNativeCalls.stringToInt32(mEditRace.items(mEditRace.index).descriptionAdd, 1)
            ElseIf mEditRace.actualItem().name = "drivers" Then
                mEditRace.getKeyInputInteger(key, True)
                RE_editRace.num_players = SomeNativeCalls.stringToInt32(mEditRace.items(mEditRace.index).descriptionAdd, 0)
            ElseIf mEditRace.actualItem().name = "traffic" Then
                mEditRace.getKeyInputDouble(key)
                RE_editRace.trafficDensity = SomeNativeCalls.stringToDouble(mEditRace.items(mEditRace.index).descriptionAdd, 0)
                If RE_editRace.trafficDensity < 0 Then RE_editRace.trafficDensity = 0
            End If
            ' Delete, C and R are checked after text input, so they still act, or are refused by
            ' their own guards, while a text item is highlighted.
            If key = Keys.Delete Then RE_removeActualItem()
            If key = Keys.C Then RE_addCheckpoint()
            If key = Keys.R Then RE_addRamp()
        End If

    End Sub

    ''' <summary>
    ''' raceDrivers holds racers still running; reachFinalPoint moves racers from it to raceRank,
    ''' whose order is the finishing order shown by graphicsEvent.
    ''' </summary>
    Private raceDrivers As New List(Of DR_Vehicle)
    Private raceRank As New List(Of DR_Vehicle)
    Private confirmCount As Short = 0
    ''' <summary>
    ''' Resets the lap and deletes the blip. An AI racer is also set to cruise, released and removed
    ''' from DRCarsList, while the player's entry stays. Errors are swallowed so one broken racer
    ''' does not stop the rest.
    ''' </summary>
    Private Sub finishRaceForDriver(r As DR_Vehicle)
        Try
            r.actualLap = 1

            If Not r.driverBlip Is Nothing Then r.driverBlip.Delete()
            If Not r.bPlayerCar Then
                Try
                    r.driver.Task.ClearAll()
                    r.driver.Task.CruiseWithVehicle(r.Car, 80, False)
                Catch ex As Exception
                End Try

                myNative.NoLongerNeededSafely(r.Car)
                myNative.NoLongerNeededSafely(r.driver)
                If DRCarsList.Contains(r) Then DRCarsList.Remove(r)
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Ends a race or test: traffic density goes back to 1.0, the track and blips are cleared,
    ''' every running and ranked racer is finished, and ramps are moved away and released. A test
    ''' continues in RE_FinishTest, which keeps RE_editRace and reopens the editor; otherwise
    ''' RE_editRace and the rank are cleared.
    ''' </summary>
    Public Sub RE_FinishRace()
        bStartingRace = False
        Native.Function.Call("SET_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_RANDOM_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_REDUCE_VEHICLE_MODEL_BUDGET", 0)

        Native.Function.Call("RENDER_RACE_TRACK", 0)
        clearRaceBlips()
        If Not RE_editRace.trackBlip Is Nothing Then RE_editRace.trackBlip.Delete()
        If Not RE_editRace.trackBlip2 Is Nothing Then RE_editRace.trackBlip2.Delete()
        For Each r As DR_Vehicle In raceDrivers
            finishRaceForDriver(r)
        Next
        For Each r As DR_Vehicle In raceRank
            Try
                If Not r.driver Is Nothing Then finishRaceForDriver(r)
            Catch ex As Exception

            End Try
        Next
        If Not RE_editRace Is Nothing Then
            For Each ra In RE_editRace.ramps
                Try
                    ra.ramp.Position = Vector3.Zero.Around(50)
                    myNative.NoLongerNeededSafely(ra.ramp)
                Catch ex As Exception

                End Try
            Next
            RE_editRace.InRace = False
            If RE_editRace.bTesting Then
                RE_FinishTest()
                Exit Sub
            End If
        End If
        RE_editRace = Nothing
        raceRank.Clear()
    End Sub

    Public Sub RE_FinishTest()
        ' Does nothing when a race is selected but is not a test. It ends the test state, removes
        ' ramp collision and resets traffic, returns the player to testStartPos with entities
        ' protected around that point, recreates the checkpoint blips and reopens the editor.
        ' testStartPos is assigned only here, while still zero, so the first position captured is
        ' reused by later calls.
        If Not RE_editRace Is Nothing Then
            If Not RE_editRace.bTesting Then Exit Sub
            RE_editRace.bTesting = False
            If Not RE_editRace.trackBlip Is Nothing Then RE_editRace.trackBlip.Delete()
            If Not RE_editRace.trackBlip2 Is Nothing Then RE_editRace.trackBlip2.Delete()
            RE_editRace.InRace = False
            For Each ra In RE_editRace.ramps
                If Not ra.ramp Is Nothing Then ra.ramp.Collision = False
            Next
        End If
        Native.Function.Call("SET_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_RANDOM_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_REDUCE_VEHICLE_MODEL_BUDGET", 0)

        mEditRace.updateDescription("test", "Test")
        Game.LocalPlayer.Character.Task.ClearAllImmediately()
        Game.LocalPlayer.Character.Detach()
        If testStartPos = Vector3.Zero Then testStartPos = Game.LocalPlayer.Character.Position
        SomeNativeCalls.protectEntities(testStartPos, 5)
        Game.LocalPlayer.Character.Position = testStartPos
        SomeNativeCalls.protectEntities()
        Game.LocalPlayer.Character.Visible = True
        Native.Function.Call("RENDER_RACE_TRACK", 0)
        createRaceBlips()
        mEditRace.Show()
    End Sub
    ''' <summary>
    ''' Deletes blips one after another using the native first/next blip iteration; errors are
    ''' swallowed so a failed delete only ends the loop.
    ''' </summary>
    Private Sub clearRaceBlips()
        Try
            Dim blip As Blip = Native.Function.Call(Of Blip)("GET_FIRST_BLIP_INFO_ID", 0)
            While Not blip Is Nothing
                blip.Delete()
                blip = Native.Function.Call(Of Blip)("GET_NEXT_BLIP_INFO_ID", 0)
            End While
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Clears the old blips first, then gives each checkpoint a destination blip; a checkpoint
    ''' whose blip cannot be created keeps Nothing.
    ''' </summary>
    Private Sub createRaceBlips()
        clearRaceBlips()

        If Not RE_editRace Is Nothing Then
            For Each r In RE_editRace.LoadedRacePoints
                Try
                    r.blipPos = myNative.attachBlipToCoord(r.pos)
                    If Not r.blipPos Is Nothing Then r.blipPos.Icon = BlipIcon.Misc_Destination
                Catch ex As Exception
                    r.blipPos = Nothing
                End Try
            Next
        End If
    End Sub
    Private testStartPos As Vector3
    ''' <summary>
    ''' Toggle: during a test it ends the test. Otherwise it needs at least one vehicle menu item,
    ''' wraps the player's character as the single racer with a random template car, warps the
    ''' player in, draws the track and calls startupRace in test mode.
    ''' </summary>
    Private Sub TestRace()
        If RE_editRace.bTesting Then
            RE_FinishTest()
            Exit Sub
        End If
        If mCarsList.items.Count = 0 Then
            SomeNativeCalls.debugMsg("You need at least one car configured to run a test.", 5000, True, True, "")
            Exit Sub
        End If
        mEditRace.Hide()

        If Not RE_editRace Is Nothing Then
            For Each r In RE_editRace.LoadedRacePoints
                If Not r.blipPos Is Nothing Then r.blipPos.Delete()
            Next
        End If
        SomeNativeCalls.debugMsg("Test race...", 3000, True, True, "")

        For Each ra In RE_editRace.ramps
            If Not ra.ramp Is Nothing Then
                ra.ramp.Collision = True
            End If
        Next
        For Each r As DR_Vehicle In raceDrivers
            finishRaceForDriver(r)
        Next
        raceDrivers.Clear()
        If raceDrivers.Count = 0 Then
            Dim tmpDriver As DR_Vehicle = Nothing
            tmpDriver = New DR_Vehicle()
            If tmpDriver.createDriver(GTA.Game.LocalPlayer.Character) Then
                tmpDriver.CopyCfg(carTypes(TRandom.Next(0, carTypes.Count)))
                If tmpDriver.createItens() Then
                    If Not SomeNativeCalls.warpCharToVeh(tmpDriver.driver, tmpDriver.Car, 100) Then
                        SomeNativeCalls.debugMsg("Error creating driver.", 3000, True, True, "")
                        tmpDriver.free()
                        RE_editRace.bTesting = False
                        Exit Sub
                    End If
                    ' The car is moved to a street point near the player; startupRace later moves
                    ' it to checkpoint 1.
                    tmpDriver.Car.Position = World.GetNextPositionOnStreet(Game.LocalPlayer.Character.Position.Around(10))
                    DRCarsList.Add(tmpDriver)
                    SomeNativeCalls.debugMsg("Driver created.", 3000, True, True, "")
                Else
                    SomeNativeCalls.debugMsg("Error creating driver.", 3000, True, True, "")
                    tmpDriver.free()
                    Exit Sub
                End If
            End If
            raceDrivers.Add(tmpDriver)
        End If
        If raceDrivers.Count > 0 Then
            raceDrivers(0).driver.Health = 100
            SomeNativeCalls.warpCharToVeh(raceDrivers(0).driver, raceDrivers(0).Car, 100)
            createRaceTrackOnMap()
            SomeNativeCalls.waitEx(1000)
            RE_editRace.bTesting = True
            startupRace(RE_editRace)
        End If
    End Sub
    ''' <summary>
    ''' Shows the checkpoints as a GPS race track. Rendering is off while points are added and
    ''' turned on at the end, and a single pointer is reused for each point.
    ''' </summary>
    Private Sub createRaceTrackOnMap()
        Native.Function.Call("START_GPS_RACE_TRACK", 10)
        Native.Function.Call("RENDER_RACE_TRACK", 0)
        Dim rpV As Native.Pointer = New Native.Pointer(GetType(Vector3))
        For Each rp In RE_editRace.LoadedRacePoints
            rpV.SetValue(rp.pos)
            Native.Function.Call("ADD_POINT_TO_GPS_RACE_TRACK", rpV)
        Next
        Native.Function.Call("RENDER_RACE_TRACK", 1)
    End Sub

    ''' <summary>
    ''' Refused while a text item is highlighted. A new checkpoint must be at least 6 units (3D)
    ''' from every existing one, so a spot 5.9 units from a checkpoint is rejected. Accepted points
    ''' are appended at the end with a blip.
    ''' </summary>
    Private Sub RE_addCheckpoint()
        If mEditRace.actualItem().bTextImput Then
            SomeNativeCalls.debugMsg("Can't add checkpoint while editing Name, Laps or Num. Drivers.", 2000, True, True, "")
            Exit Sub
        End If
        Dim bCanAdd As Boolean = True
        For Each tr In RE_editRace.LoadedRacePoints
            If tr.pos.DistanceTo(RE_IndicatorPos) < 6 Then bCanAdd = False : Exit For
        Next
        If Not bCanAdd Then
            SomeNativeCalls.debugMsg("You can't add a checkpoint here, too much close from another checkpoint.", 3000, True, True, "")
        Else
            RE_editRace.addRacePoint(RE_IndicatorPos)
            RE_editRace.LoadedRacePoints(RE_editRace.LoadedRacePoints.Count - 1).blipPos = myNative.attachBlipToCoord(RE_IndicatorPos)
            SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position, -1)
            SomeNativeCalls.debugMsg("Checkpoint added...", 3000, True, True, "")
        End If
    End Sub
    ''' <summary>
    ''' Removes the hovered checkpoint, found by position, and the hovered ramp, found by object.
    ''' Each loop exits right after Remove, because changing a list while For Each is still walking
    ''' it would throw.
    ''' </summary>
    Private Sub RE_removeActualItem()
        Dim removeMSG As Boolean = False
        If RE_currentCheckpoint <> Vector3.Zero Then
            For Each rp In RE_editRace.LoadedRacePoints
                If rp.pos = RE_currentCheckpoint Then
                    If Not rp.blipPos Is Nothing Then rp.blipPos.Delete()
                    RE_editRace.LoadedRacePoints.Remove(rp)
                    SomeNativeCalls.debugMsg("Checkpoint removed...", 3000, True, True, "")
                    removeMSG = True
                    Exit For
                End If
            Next
        End If
        If Not RE_currentRamp Is Nothing Then
            For Each ra In RE_editRace.ramps
                If ra.ramp = RE_currentRamp.ramp Then
                    ra.ramp.Position = Vector3.Zero.Around(50)
                    myNative.NoLongerNeededSafely(ra.ramp)
                    RE_editRace.ramps.Remove(ra)
                    SomeNativeCalls.debugMsg("Ramp removed...", 3000, True, True, "")
                    removeMSG = True
                    Exit For
                End If
            Next
        End If
        If removeMSG Then
            timeWaitShowEditMsg = Now
            SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position, -1)
        ElseIf Not removeMSG Then
            SomeNativeCalls.debugMsg("Nothing to remove here...", 3000, True, True, "")
        End If
    End Sub
    ''' <summary>
    ''' Refused while a text item is highlighted. A hovered ramp is reused and only re-oriented;
    ''' otherwise a new ramp is created at the indicator. Either way it takes RE_lastRampRotation
    ''' and stays frozen without collision until a test or race.
    ''' </summary>
    Private Sub RE_addRamp()
        If mEditRace.actualItem().bTextImput Then
            SomeNativeCalls.debugMsg("Can't add ramp while editing Name, Laps or Num. Drivers.", 2000, True, True, "")
            timeWaitShowEditMsg = Now
            Exit Sub
        End If

        Dim ra As New TRaceData.TRamp
        ra.pos = RE_IndicatorPos
        If Not RE_currentRamp Is Nothing AndAlso RE_currentRamp.ramp Is Nothing = False Then
            ra = RE_currentRamp
        Else
            createRamp(ra)
        End If
        SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position, -1)
        If ra.ramp Is Nothing Then
            SomeNativeCalls.debugMsg("Error creating ramp object.", 3000, True, True, "")
            timeWaitShowEditMsg = Now
            Exit Sub
        End If
        ra.rotation = RE_lastRampRotation
        ra.ramp.Position = ra.pos
        ra.ramp.Rotation = RE_lastRampRotation
        ra.ramp.FreezePosition = True
        ra.ramp.Collision = False

        If Not RE_editRace.ramps.Contains(ra) Then RE_editRace.ramps.Add(ra)
        SomeNativeCalls.debugMsg("Ramp created.", 3000, True, True, "")
        timeWaitShowEditMsg = Now
    End Sub
    '==========================================
    Private Sub RE_CheckWaypoint(Optional bIgnore As Boolean = False)
        ' Jumps the camera 7 units around and above the ground at a newly set map waypoint. With
        ' bIgnore the waypoint is only recorded, so an old waypoint does not move the camera when
        ' an edit session opens.
        If Not GTA.Game.GetWaypoint() Is Nothing AndAlso GTA.Game.GetWaypoint().Position <> RE_LastWaypoint Then
            RE_LastWaypoint = GTA.Game.GetWaypoint().Position
            If Not bIgnore Then RE_camEdit.Position = World.GetGroundPosition(RE_LastWaypoint, GroundType.Closest).Around(7) + (Vector3.WorldUp * 7)
        End If
    End Sub
    Private lastRaceOptionsIndex As Short = 0
    ''' <summary>
    ''' Dispatches a selection from whichever menu is visible, checked in this order: editor, race
    ''' options, races list, vehicle list.
    ''' </summary>
    Private Sub enterPressed()
        If mEditRace.bMenuON Then
            If mEditRace.actualItem().name = "test" Then
                TestRace()
            ElseIf mEditRace.actualItem().name = "save" Then
                SaveRace()
            ElseIf mEditRace.actualItem().name = "cops" Then
                RE_editRace.wantedLevel = Not RE_editRace.wantedLevel
                mEditRace.updateAdditionalDescription("", RE_editRace.wantedLevel)
            ElseIf mEditRace.actualItem().name = "checkpoint" Then
                RE_addCheckpoint()
            ElseIf mEditRace.actualItem().name = "ramp" Then
                RE_addRamp()
            ElseIf mEditRace.actualItem().name = "del" Then
                RE_removeActualItem()
            ElseIf mEditRace.actualItem().name = "done" Then
                If Not RE_editRace Is Nothing Then
                    For Each tr In RE_editRace.LoadedRacePoints
                        If tr.blipPos Is Nothing = False Then tr.blipPos.Delete()
                    Next
                    For Each rm As TRaceData.TRamp In RE_editRace.ramps
                        Try
                            rm.ramp.Position = Vector3.Zero.Around(50)
                            myNative.NoLongerNeededSafely(rm.ramp)
                        Catch ex As Exception

                        End Try
                    Next
                End If
                mEditRace.Hide()
                mRaces.Show()
            ElseIf mEditRace.actualItem().name = "guns" Then
                RE_editRace.gunsEnabled = Not RE_editRace.gunsEnabled
                mEditRace.updateAdditionalDescription("", RE_editRace.gunsEnabled)
            ElseIf mEditRace.actualItem().name = "directroute" Then
                ' With direct route forced, the option stays on and a notice is shown, followed by
                ' a 2 s blocking wait.
                If bForceDirectRoute Then
                    RE_editRace.directRoute = True
                    SomeNativeCalls.debugMsg("You can't change this option in this mod.", 3000, True, True, "")
                    SomeNativeCalls.waitEx(2000)
                Else
                    RE_editRace.directRoute = Not RE_editRace.directRoute
                    mEditRace.updateAdditionalDescription("", RE_editRace.directRoute)
                End If
            End If
        ElseIf mRaceOptions.bMenuON Then
            ' Race: starts the highlighted race as a real race; startupRace ends by showing the
            ' vehicle menu.
            If mRaceOptions.index = 0 Then
                RE_editRace = mRaces.items(mRaces.index).oVariable
                RE_editRace.bTesting = False
                startupRace(RE_editRace)
                mRaceOptions.Hide()
            ElseIf mRaceOptions.index = 1 Then
                ' Edit: RE_LastCamPos is reset so the camera opens at checkpoint 1. The fields are
                ' filled from the race, its ramps are spawned and its blips drawn, and the current
                ' waypoint is recorded without moving the camera.
                RE_LastCamPos = Vector3.Zero
                RE_editRace = mRaces.items(mRaces.index).oVariable
                RE_editRace.bNewRace = False
                mEditRace.findItem("name").descriptionAdd = RE_editRace.name
                mEditRace.findItem("laps").descriptionAdd = RE_editRace.laps
                mEditRace.findItem("drivers").descriptionAdd = RE_editRace.num_players
                mEditRace.findItem("traffic").descriptionAdd = RE_editRace.trafficDensity
                mEditRace.findItem("cops").descriptionAdd = RE_editRace.wantedLevel
                mEditRace.findItem("guns").descriptionAdd = RE_editRace.gunsEnabled
                mEditRace.findItem("directroute").descriptionAdd = If(bForceDirectRoute OrElse RE_editRace.directRoute, True, False)
                For Each ra In RE_editRace.ramps
                    createRamp(ra)
                Next
                createRaceBlips()
                mRaceOptions.Hide()
                mEditRace.Show()
                RE_CheckWaypoint(True)
            ElseIf mRaceOptions.index = 2 Then
                ' Delete runs only on the second consecutive Enter: it removes the file, reloads
                ' the list and selects its first entry again.
                If confirmCount = 1 Then
                    RE_editRace = mRaces.items(mRaces.index).oVariable
                    confirmCount = 0
                    races.Remove(RE_editRace)
                    System.IO.File.Delete(RE_editRace.fileName)
                    SomeNativeCalls.debugMsg("Race deleted.", 5000, True, True, "")
                    RE_editRace = Nothing
                    mRaceOptions.Hide()
                    mRaces.remove("")
                    mRaces.index = mRaces.count() - 1
                    loadRaces()
                    If mRaces.count() > 0 Then RE_editRace = mRaces.items(0).oVariable
                    mRaces.Show()
                Else
                    confirmCount += 1
                    SomeNativeCalls.debugMsg("Are you sure?", 15000, True, True, "")
                End If

            ElseIf mRaceOptions.index = 3 Then
                mRaceOptions.Hide()
                mRaces.Show()
            End If
        ElseIf mRaces.bMenuON Then
            ' Index is clamped, then the last two positions are matched against the "Create Race"
            ' and "Back" items that loadRaces puts at the end of the list.
            If mRaces.index < 0 Then mRaces.index = 0
            If mRaces.index > mRaces.items.Count Then mRaces.index = 0
            If mRaces.index = mRaces.items.Count - 2 Then
                ' A new race starts with the TRaceData defaults: 1 lap, 4 players, traffic 1,
                ' wanted level and guns on.
                RE_editRace = New TRaceData

                mEditRace.findItem("name").descriptionAdd = ""
                mEditRace.findItem("laps").descriptionAdd = RE_editRace.laps
                mEditRace.findItem("drivers").descriptionAdd = RE_editRace.num_players
                mEditRace.findItem("traffic").descriptionAdd = RE_editRace.trafficDensity
                mEditRace.findItem("cops").descriptionAdd = RE_editRace.wantedLevel
                mEditRace.findItem("guns").descriptionAdd = RE_editRace.gunsEnabled
                mEditRace.findItem("directroute").descriptionAdd = If(bForceDirectRoute OrElse RE_editRace.directRoute, True, False)
                mRaces.Hide()
                mEditRace.Show()
            ElseIf mRaces.index = mRaces.items.Count - 1 Then
                RE_editRace = Nothing
                mRaces.Hide()
            Else
                RE_editRace = mRaces.items(mRaces.index).oVariable
                mRaces.Hide()
                mRaceOptions.Show()
            End If
        ElseIf mCarsList.bMenuON Then
            ' Completes the race start after the vehicle pick: it creates the player's racer car
            ' (with one retry), puts it in the next grid slot, clears nearby traffic and seats the
            ' player. Then it runs the countdown, builds every racer's route and sets InRace. Any
            ' failure restores the player and ends the race.
            mCarsList.Hide()
            Try
                bStartingRace = False
                SomeNativeCalls.debugMsg("Creating your Race vehicle...", 3000, True, True, "")

                clearActualDRCar()
                playerDRCar = Nothing
                createDRCar(Game.LocalPlayer.Character.CurrentVehicle, True)
                SomeNativeCalls.waitEx(200)
                If playerDRCar Is Nothing OrElse RE_editRace Is Nothing Then
                    SomeNativeCalls.debugMsg("Error creating player vehicle, trying again...", 3000, True, True, "")
                    SomeNativeCalls.waitEx(1000)
                    createDRCar(Game.LocalPlayer.Character.CurrentVehicle, True)
                    SomeNativeCalls.waitEx(500)
                End If

                If playerDRCar Is Nothing = False AndAlso RE_editRace Is Nothing = False Then
                    SomeNativeCalls.debugMsg("Starting race...", 3000, True, True, "")
                    playerDRCar.bPlayerCar = True
                    Try
                        Game.LocalPlayer.Character.Heading = GTA.Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                        raceStartPos = Game.LocalPlayer.Character.GetOffsetPosition(Vector3.RelativeRight * CType(raceStartPosLeft, Single) + Vector3.RelativeBack * CType(raceStartPosBack, Single))
                        raceStartPos.Z = RE_editRace.LoadedRacePoints(0).pos.Z
                        Try
                            Dim carWidth As Double = playerDRCar.Car.Model.GetDimensions().X + 1
                            If carWidth < 3 Then carWidth = 3
                            raceStartPosLeft += carWidth
                        Catch ex As Exception
                            raceStartPosLeft += 3
                        End Try
                        If raceStartPosLeft > 3 Then
                            raceStartPosLeft = -3
                            Try
                                Dim carLong As Double = playerDRCar.Car.Model.GetDimensions().Y + 2
                                If carLong < 5 Then carLong = 5
                                raceStartPosBack += carLong
                            Catch ex As Exception
                                raceStartPosBack += 5
                            End Try

                        End If
                        playerDRCar.Car.Position = raceStartPos
                        playerDRCar.Car.PlaceOnGroundProperly()
                        playerDRCar.Car.ApplyForce(GTA.Vector3.WorldUp)

                        playerDRCar.Car.Speed = 0
                        playerDRCar.Car.Heading = GTA.Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))

                        ' Vehicles within 45 units of the start that are not racers are moved to a
                        ' street point about 55 units away.
                        Dim carList = GTA.World.GetVehicles(RE_editRace.LoadedRacePoints(0).pos, 45)
                        For cn = 0 To carList.Length - 1
                            Try
                                If Not carList(cn) Is Nothing AndAlso Not findDRCar(carList(cn)) Then carList(cn).Position = World.GetNextPositionOnStreet(carList(cn).Position.Around(55))
                            Catch ex As Exception
                            End Try
                        Next

                        If Not DRCarsList.Contains(playerDRCar) Then DRCarsList.Add(playerDRCar)
                        If Not raceDrivers.Contains(playerDRCar) Then raceDrivers.Add(playerDRCar)
                        Game.LocalPlayer.Character.Visible = True
                        myNative.setPedCollision(Game.LocalPlayer.Character, True)
                        Game.LocalPlayer.Character.Position = Game.LocalPlayer.Character.Position.ToGround() + GTA.Vector3.WorldUp
                        Game.LocalPlayer.Character.FreezePosition = False

                        If Game.LocalPlayer.Character.CurrentVehicle <> playerDRCar.Car Then
                            Game.LocalPlayer.Character.Task.ClearAllImmediately()
                            Game.LocalPlayer.Character.Task.WarpIntoVehicle(playerDRCar.Car, VehicleSeat.Driver)
                        End If

                        playerDRCar.Car.EngineRunning = True
                        SomeNativeCalls.waitEx(1000)
                        playerDRCar.Car.EngineRunning = True
                        playerDRCar.Car.FreezePosition = True
                    Catch ex As Exception
                        SomeNativeCalls.debugMsg("Error starting race...", 5000, True, True, "")
                        Game.LocalPlayer.Character.Visible = True
                        myNative.setPedCollision(Game.LocalPlayer.Character, True)
                        Game.LocalPlayer.Character.Position = Game.LocalPlayer.Character.Position.ToGround() + GTA.Vector3.WorldUp
                        Game.LocalPlayer.Character.FreezePosition = False
                        Try
                            RE_FinishRace()
                        Catch exni As Exception
                        End Try
                        Exit Sub
                    End Try


                    createRaceTrackOnMap()


                    raceStartFX()
                    playerDRCar.Car.FreezePosition = False
                    Dim lastPos As Vector3 = Vector3.Zero
                    For Each tr As DR_Vehicle In raceDrivers
                        tr.Car.isRequiredForMission = True
                        tr.driver.isRequiredForMission = True
                        tr.resetRoute()
                        tr.actualRacePoints.Clear()
                        For lap = 1 To RE_editRace.laps
                            For Each rp In RE_editRace.LoadedRacePoints
                                ' The player's route drops checkpoints within 50 units of the
                                ' previous kept one, except the last of each lap, so bunched
                                ' points need not all be driven through. For points at 0, 30 and
                                ' 80 along a line, the one at 30 is skipped. AI racers keep every
                                ' point.
                                If Not tr.bPlayerCar OrElse (tr.bPlayerCar AndAlso (rp.pos.DistanceTo(lastPos) > 50 OrElse RE_editRace.LoadedRacePoints.IndexOf(rp) = RE_editRace.LoadedRacePoints.Count - 1)) Then
                                    If tr.bPlayerCar Then lastPos = rp.pos
                                    tr.addRoutePoint(rp)
                                End If
                            Next
                        Next
                        ' With more than one lap the route ends back at checkpoint 1, matching the
                        ' test route in startupRace.
                        If RE_editRace.laps > 1 Then tr.addRoutePoint(RE_editRace.LoadedRacePoints(0))
                        tr.Car.FreezePosition = False
                        tr.startRoute()
                        ' Gives each racer 2 s before checkCarStuck may treat the standing start
                        ' as stuck.
                        tr.timeStuck = Now.Add(New TimeSpan(0, 0, 2))
                    Next

                    playerDRCar.raceRankName = "Player"
                    For Each tr As DR_Vehicle In raceDrivers
                        tr.actualLap = 1
                    Next
                    RE_editRace.InRace = True
                    Game.LocalPlayer.Character.Visible = True
                    myNative.setPedCollision(Game.LocalPlayer.Character, True)
                    Game.LocalPlayer.Character.FreezePosition = False
                End If
            Catch ex As Exception
                SomeNativeCalls.debugMsg("Error (2) creating race :(", 3000, True, True, "")
                Game.Console.Print("Error (2) creating race: " & ex.Message)
                Game.LocalPlayer.Character.Visible = True
                myNative.setPedCollision(Game.LocalPlayer.Character, True)
                Game.LocalPlayer.Character.Position = Game.LocalPlayer.Character.Position.ToGround() + GTA.Vector3.WorldUp
                Game.LocalPlayer.Character.FreezePosition = False
                RE_FinishRace()
            End Try
        End If
    End Sub
    Private playerDRCar As DR_Vehicle
    ''' <summary>
    ''' Only drops the reference; the wrapped car stays in DRCarsList.
    ''' </summary>
    Private Sub clearActualDRCar()
        If Not playerDRCar Is Nothing Then playerDRCar = Nothing
    End Sub
    ''' <summary>
    ''' Builds playerDRCar. From the menu, the current car is kept only when its model matches both
    ''' a template and the chosen item; otherwise useThisCar is cleared so createItens reuses or
    ''' spawns the chosen model. Without the menu, the config comes from the template matching the
    ''' car. Returns True when a car results.
    ''' </summary>
    Private Function createDRCar(useThisCar As Vehicle, bMenuOn As Boolean) As Boolean
        playerDRCar = New DR_Vehicle
        If bMenuOn Then
            If Not useThisCar Is Nothing Then
                Dim foundConfig As DR_Vehicle = Nothing
                Dim rconfigCar = CType(mCarsList.items(mCarsList.index).oVariable, DR_Vehicle)
                For Each dr In carTypes
                    If dr.moModel.Hash = useThisCar.Model.Hash AndAlso rconfigCar.moModel.Hash = useThisCar.Model.Hash Then foundConfig = dr : Exit For
                Next
                If foundConfig Is Nothing Then
                    playerDRCar.CopyCfg(CType(mCarsList.items(mCarsList.index).oVariable, DR_Vehicle))
                    useThisCar = Nothing
                Else
                    playerDRCar.CopyCfg(foundConfig)
                End If

            Else
                playerDRCar.CopyCfg(CType(mCarsList.items(mCarsList.index).oVariable, DR_Vehicle))
            End If
        Else
            If Not useThisCar Is Nothing Then
                For Each dr In carTypes
                    If dr.moModel.Hash = useThisCar.Model.Hash Then
                        playerDRCar.CopyCfg(dr)
                        Exit For
                    End If
                Next
            End If
        End If
        playerDRCar.bPlayerCar = True
        playerDRCar.driver = Game.LocalPlayer.Character
        playerDRCar.Car = useThisCar
        playerDRCar.createItens()
        If Not protectedPedsList.Contains(Game.LocalPlayer.Character) Then protectedPedsList.Add(Game.LocalPlayer.Character)
        ' A car that was not already in use is placed 35 units behind the camera direction during
        ' a race set-up, behind a screen fade, or 3 units ahead otherwise; if placing fails during
        ' set-up, the player is warped in.
        If Not playerDRCar.Car Is Nothing Then
            If useThisCar Is Nothing Then
                If Not RE_editRace Is Nothing Then SomeNativeCalls.fadeScreenToBlack(500)
                Try
                    If Not RE_editRace Is Nothing Then
                        playerDRCar.Car.Position = (Game.LocalPlayer.Character.Position - (Game.CurrentCamera.Direction * 35)).ToGround()
                    Else
                        playerDRCar.Car.Position = (Game.LocalPlayer.Character.Position + (Game.CurrentCamera.Direction * 3)).ToGround()
                    End If
                Catch ex As Exception
                    If Not RE_editRace Is Nothing Then
                        SomeNativeCalls.debugMsg("Error positioning car, warping to vehicle...", 5000, True, True, "")
                        Try
                            Game.LocalPlayer.Character.Task.WarpIntoVehicle(playerDRCar.Car, VehicleSeat.Driver)
                        Catch ex2 As Exception
                        End Try
                    End If
                End Try
                If Not RE_editRace Is Nothing Then SomeNativeCalls.fadeScreenBackToNormal(500)
            End If
            ' An older DRCarsList entry for the same car is removed first, so each car has only
            ' one entry.
            If Not DRCarsList.Contains(playerDRCar) AndAlso findDRCar(playerDRCar.Car) Then
                'get old player from list'
                For Each dc As DR_Vehicle In DRCarsList
                    If dc.Car = playerDRCar.Car Then
                        DRCarsList.Remove(dc)
                        Exit For
                    End If
                Next
            End If
            If Not findDRCar(playerDRCar.Car) Then DRCarsList.Add(playerDRCar)
            If useThisCar Is Nothing Then SomeNativeCalls.debugMsg("Race vehicle created.", 3000, True, True, "")
            Return True
        Else
            SomeNativeCalls.debugMsg("Error creating car.", 3000, True, True, "")
            Return False
        End If
    End Function
    ''' <summary>
    ''' Shared so DR_Vehicle code can check whether a vehicle already belongs to a racer; it
    ''' compares entries with the Vehicle equality operator.
    ''' </summary>
    Public Shared Function findDRCar(v As Vehicle) As Boolean
        For Each dc As DR_Vehicle In DRCarsList
            If dc.Car = v Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Every wrapped car, AI and player; tick drives and trims this list, and findDRCar reads it.
    ''' </summary>
    Private Shared DRCarsList As New List(Of DR_Vehicle)
    ''' <summary>
    ''' Next-checkpoint marker drawn on every frame by raceTick before its 100 ms throttle: RGB
    ''' 255,255,255 for the final checkpoint and RGB 255,200,0 otherwise, alpha 100.
    ''' </summary>
    Private tmpNextCheckPointPos As Vector3
    Private tmpNextCheckPointColor As Color
    Private Sub raceTick()
        ' Outside a race it only resets the progress flags and the marker. During a race it draws
        ' the marker every frame. Everything else runs at most every 100 ms: cancel and reset
        ' holds, dropping finished or broken racers, clearing the wanted level, checkpoint
        ' progress and AI help.
        Try
            If RE_editRace Is Nothing OrElse Not RE_editRace.InRace Then
                bRaceInProgress = False
                bTesting = False
                tmpNextCheckPointPos = Vector3.Zero
                tmpNextCheckPointColor = Color.FromArgb(100, 255, 200, 0)
                Exit Sub
            End If

            If tmpNextCheckPointPos <> Vector3.Zero Then
                SomeNativeCalls.drawCheckpoint(tmpNextCheckPointPos, 5, tmpNextCheckPointColor.R, tmpNextCheckPointColor.G, tmpNextCheckPointColor.B, tmpNextCheckPointColor.A)
            End If


            If Now.Subtract(timeWaitTickAgain).TotalMilliseconds < 100 Then Exit Sub
            timeWaitTickAgain = Now

            bRaceInProgress = True
            If RE_editRace.bTesting Then
                RE_LastCamPos = Game.CurrentCamera.Position
                bTesting = True
            End If
            If Game.isKeyPressed(hkCancelRace) Then
                If Now.Subtract(timeCancelDown).TotalMilliseconds > 3000 Then
                    RE_FinishRace()
                    SomeNativeCalls.debugMsg("Race canceled.", 3000, True, True, "")
                    Exit Sub
                Else
                    ' Countdown while held: after 1.2 s, Math.Round(1.8) shows "Canceling race in
                    ' 2...".
                    SomeNativeCalls.debugMsg("Canceling race in " & Math.Round(3 - (Now.Subtract(timeCancelDown).TotalMilliseconds / 1000)) & "...", 100, True, True, "")
                End If

            Else
                timeCancelDown = Now
                If RE_editRace.bTesting Then SomeNativeCalls.debugMsg("Hold " & hkCancelRace.ToString() & " to cancel the test", 100, True, True, "")
            End If

            If Game.isKeyPressed(hkResetCar) Then
                ' After 3 s held, the player's car is repaired and moved 3 units above the last
                ' checkpoint passed, or to the nearest street when none has been passed yet.
                If playerDRCar IsNot Nothing AndAlso playerDRCar.Car IsNot Nothing AndAlso Now.Subtract(timeResetCarDown).TotalMilliseconds > 3000 Then
                    SomeNativeCalls.debugMsg("Reseting car...", 1000, True, True, "")
                    playerDRCar.Car.Repair()
                    If playerDRCar.lastRacePoint IsNot Nothing Then
                        playerDRCar.Car.Position = playerDRCar.lastRacePoint.pos + GTA.Vector3.WorldUp * 3
                    Else
                        playerDRCar.Car.Position = World.GetNextPositionOnStreet(playerDRCar.Car.Position) + GTA.Vector3.WorldUp * 3
                    End If
                    playerDRCar.Car.PlaceOnGroundProperly()
                    If Game.LocalPlayer.Character.CurrentVehicle <> playerDRCar.Car Then
                        Game.LocalPlayer.Character.Task.WarpIntoVehicle(playerDRCar.Car, VehicleSeat.Driver)
                    End If
                    timeResetCarDown = Now
                Else
                    SomeNativeCalls.debugMsg("Reseting car in " & Math.Round(3 - (Now.Subtract(timeResetCarDown).TotalMilliseconds / 1000)) & "...", 100, True, True, "")
                End If

            Else
                timeResetCarDown = Now
            End If

            For pcn = raceDrivers.Count - 1 To 0 Step -1
                Try
                    ' First pass: racers still warping are skipped, racers with no checkpoints
                    ' left are ranked, and broken racers are removed. The loop runs backwards
                    ' because racers are removed during it.
                    If raceDrivers(pcn).isWarpingToCar() Then Continue For
                    If raceDrivers(pcn).actualRacePoints.Count = 0 Then
                        reachFinalPoint(raceDrivers(pcn))
                        Continue For
                    End If

                    If raceDrivers(pcn).driver Is Nothing OrElse raceDrivers(pcn).driver.Health < 0 OrElse _
                       raceDrivers(pcn).Car Is Nothing OrElse Not Native.Function.Call(Of Boolean)("is_veh_driveable", raceDrivers(pcn).Car) Then
                        If Not raceDrivers(pcn).driverBlip Is Nothing Then raceDrivers(pcn).driverBlip.Delete()
                        raceDrivers.RemoveAt(pcn)
                        Continue For
                    End If


                Catch ex As Exception

                End Try

            Next

            If Now.Subtract(timeScarePeds).TotalMilliseconds > 1000 Then
                timeScarePeds = Now
                If RE_editRace.wantedLevel = False AndAlso myNative.getWantedLevel() > 0 Then myNative.changeWantedLevel(0, False)
            End If

            ' Every racer uses the same 10-unit 2D radius to reach a checkpoint.
            Dim checkPointDist As Double = 10
            For pc = raceDrivers.Count - 1 To 0 Step -1
                Try
                    If raceDrivers(pc).isWarpingToCar() Then Continue For
                    Dim nextCheck As TRaceData.TRacePoint
                    If raceDrivers(pc).actualRacePoints.Count > 0 Then
                        nextCheck = raceDrivers(pc).actualRacePoints(0)
                        ' The marker follows the next checkpoint of the player, or of the test
                        ' driver in a test.
                        If raceDrivers(pc).bPlayerCar OrElse RE_editRace.bTesting Then
                            tmpNextCheckPointPos = nextCheck.pos
                            If raceDrivers(pc).actualRacePoints.Count = 1 Then
                                tmpNextCheckPointColor = Color.FromArgb(100, 255, 255, 255)
                            Else
                                tmpNextCheckPointColor = Color.FromArgb(100, 255, 200, 0)
                            End If
                        End If
                    Else
                        raceDrivers.RemoveAt(pc)
                        Continue For
                    End If

                    If raceDrivers(pc).bPlayerCar Then
                        checkPointDist = 10
                    Else
                        raceDrivers(pc).checkCarStuck()
                        raceDrivers(pc).steeringHelper()
                    End If
                    If raceDrivers(pc).Car.Position.DistanceTo2D(nextCheck.pos) < checkPointDist Then

                        raceDrivers(pc).actualRacePoints.Remove(nextCheck)
                        If raceDrivers(pc).actualRacePoints.Count = 0 Then

                            reachFinalPoint(raceDrivers(pc))
                            Continue For
                        Else
                            raceDrivers(pc).lastRacePoint = nextCheck
                            raceDrivers(pc).reloadRoute()
                            If raceDrivers(pc).actualRacePoints.Count > 0 Then
                                ' DistToNextPoint is half the distance to the new next checkpoint,
                                ' with a floor of 20: 60 units away gives 30, and 30 away gives
                                ' 15, which is raised to 20.
                                raceDrivers(pc).DistToNextPoint = raceDrivers(pc).Car.Position.DistanceTo(raceDrivers(pc).actualRacePoints(0).pos) * 0.5
                            Else
                                raceDrivers(pc).DistToNextPoint = 100
                            End If
                            If raceDrivers(pc).DistToNextPoint < 20 Then raceDrivers(pc).DistToNextPoint = 20

                            ' For the player or test driver, the blips are moved to the next
                            ' checkpoint and, smaller, the one after it, and a sound plays.
                            If raceDrivers(pc).bPlayerCar OrElse RE_editRace.bTesting Then
                                If Not RE_editRace.trackBlip Is Nothing Then RE_editRace.trackBlip.Delete()
                                If Not RE_editRace.trackBlip2 Is Nothing Then RE_editRace.trackBlip2.Delete()
                                If raceDrivers(pc).actualRacePoints.Count > 0 Then
                                    RE_editRace.trackBlip = myNative.attachBlipToCoord(raceDrivers(pc).actualRacePoints(0).pos)
                                    RE_editRace.trackBlip.Icon = BlipIcon.Misc_Destination
                                End If
                                If raceDrivers(pc).actualRacePoints.Count > 1 Then
                                    RE_editRace.trackBlip2 = myNative.attachBlipToCoord(raceDrivers(pc).actualRacePoints(1).pos)
                                    RE_editRace.trackBlip2.Icon = BlipIcon.Misc_Destination
                                    RE_editRace.trackBlip2.Scale = 0.65
                                End If

                                Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_GO")
                            End If

                        End If

                    Else

                        ' Boost for AI cars far from the next checkpoint: on all wheels, more than
                        ' 65 units away, slower than 40 and heading within 5 degrees of it, a
                        ' forward force of 0.2 is applied on each throttled tick.
                        If Not raceDrivers(pc).bPlayerCar AndAlso raceDrivers(pc).Car.isOnAllWheels AndAlso raceDrivers(pc).Car.Position.DistanceTo(raceDrivers(pc).actualRacePoints(0).pos) > 65 AndAlso raceDrivers(pc).Car.Speed < 40 Then
                            Dim needHeading As Double = Helper.DirectionToHeading(Vector3.Normalize(raceDrivers(pc).actualRacePoints(0).pos - raceDrivers(pc).Car.Position))
                            If Math.Abs(SomeNativeCalls.headingDiff(raceDrivers(pc).Car.Heading, needHeading)) < 5 Then
                                raceDrivers(pc).Car.ApplyForce(raceDrivers(pc).Car.Direction * 0.2)
                            End If
                        End If

                        If Not raceDrivers(pc).bPlayerCar Then
                            raceDrivers(pc).raceNextPointPos = raceDrivers(pc).actualRacePoints(0).pos
                            ' Rotation X above 50 with Y below 5 is treated as flipped: tasks are
                            ' cleared, a temporary action is run and the car is pushed. Once it
                            ' rights itself, bResetRaceTasks makes the next tick call reloadRoute
                            ' once.
                            If Math.Abs(raceDrivers(pc).Car.Rotation.X) > 50 AndAlso Math.Abs(raceDrivers(pc).Car.Rotation.Y) < 5 Then
                                If Not raceDrivers(pc).bResetRaceTasks Then raceDrivers(pc).driver.Task.ClearAll()
                                raceDrivers(pc).bResetRaceTasks = True
                                raceDrivers(pc).driver.Task.ClearAll()
                                Native.Function.Call("TASK_CAR_TEMP_ACTION", raceDrivers(pc).driver, raceDrivers(pc).Car, 9, 2000)

                                If raceDrivers(pc).Car.isOnAllWheels Then raceDrivers(pc).Car.ApplyForce(raceDrivers(pc).Car.Direction)
                            ElseIf raceDrivers(pc).bResetRaceTasks Then
                                raceDrivers(pc).bResetRaceTasks = False
                                raceDrivers(pc).reloadRoute()
                            Else
                                ' Direct-route steering aims at a point 15 units toward the next
                                ' checkpoint. Above DistToNextPoint speed a temporary action is
                                ' issued instead; otherwise the car drives to the point with
                                ' DistToNextPoint times 3 in the argument where taskTick passes
                                ' 80.0. For example, with DistToNextPoint at 20, any speed above
                                ' 20 triggers the temporary action.
                                If RE_editRace.directRoute Then
                                    Dim NextDir As Vector3
                                    If raceDrivers(pc).actualRacePoints.Count > 0 Then
                                        NextDir = Vector3.Normalize(raceDrivers(pc).actualRacePoints(0).pos - raceDrivers(pc).Car.Position)
                                    Else
                                        NextDir = raceDrivers(pc).Car.Direction
                                    End If
                                    Dim NextPos As Vector3 = raceDrivers(pc).Car.Position + (NextDir * 15)
                                    If raceDrivers(pc).Car.Speed > raceDrivers(pc).DistToNextPoint Then
                                        Native.Function.Call("TASK_CAR_TEMP_ACTION", raceDrivers(pc).driver, raceDrivers(pc).Car, 6, 3000)
                                    Else
                                        Native.Function.Call("TASK_CAR_MISSION_COORS_TARGET", raceDrivers(pc).driver, raceDrivers(pc).Car, NextPos.X, NextPos.Y, NextPos.Z, 4, raceDrivers(pc).DistToNextPoint * 3, 2, 0, 9999999)
                                    End If
                                End If
                            End If
                        End If

                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Ranks a racer that has finished. An AI racer is finished and released, while for the player
    ''' the marker, track and blips are removed and a sound plays. The racer is added to raceRank
    ''' once, then its route is reset and it leaves raceDrivers.
    ''' </summary>
    Private Sub reachFinalPoint(d As DR_Vehicle)
        If Not d.bPlayerCar Then
            finishRaceForDriver(d)
            If DRCarsList.Contains(d) Then DRCarsList.Remove(d)
        Else
            tmpNextCheckPointPos = Vector3.Zero
            tmpNextCheckPointColor = Color.FromArgb(100, 255, 200, 0)
            Native.Function.Call("RENDER_RACE_TRACK", 0)
            If Not RE_editRace.trackBlip Is Nothing Then RE_editRace.trackBlip.Delete()
            If Not RE_editRace.trackBlip2 Is Nothing Then RE_editRace.trackBlip2.Delete()
            Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_GO")
        End If
        If Not raceRank.Contains(d) Then raceRank.Add(d)
        d.resetRoute()
        If raceDrivers.Contains(d) Then raceDrivers.Remove(d)
    End Sub
    ''' <summary>
    ''' Draws all menus, then the results list during a race (starting at y 25, a 35-pixel gap after
    ''' the header and 25 pixels per line), and checkpoint numbers with distances while editing.
    ''' Each part has its own handler, so a drawing error in one does not stop the other.
    ''' </summary>
    Public Sub graphicsEvent(g As GTA.Graphics)
        Try
            If Not mCarsList Is Nothing Then mCarsList.Tick(g)
            mRaceOptions.Tick(g)
            mRaces.Tick(g)
            mEditRace.Tick(g)

            If Not RE_editRace Is Nothing AndAlso RE_editRace.InRace Then
                If raceRank.Count > 0 Then
                    Dim cBase As Integer = 25
                    g.DrawText("Race results:", 10, cBase)
                    cBase += 35
                    For Each r In raceRank
                        g.DrawText(raceRank.IndexOf(r) + 1 & " - " & r.raceRankName, 10, cBase)
                        cBase += 25
                    Next
                End If
            End If

        Catch ex As Exception

        End Try

        Try
            If Not RE_editRace Is Nothing AndAlso mEditRace.bMenuON Then
                For cN = 0 To RE_editRace.LoadedRacePoints.Count - 1
                    If RE_editRace.LoadedRacePoints(cN).bDrawNumber Then
                        ' Labels use 1-based list positions rather than TRacePoint.id, so they
                        ' stay in order after insertions and deletions.
                        g.DrawText(cN + 1, RE_editRace.LoadedRacePoints(cN).pos2D.X, RE_editRace.LoadedRacePoints(cN).pos2D.Y)
                        g.DrawText("(" & RE_editRace.LoadedRacePoints(cN).distance & "d)", RE_editRace.LoadedRacePoints(cN).pos2D.X, RE_editRace.LoadedRacePoints(cN).pos2D.Y + 25, fontAux)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private fontAux As New GTA.Font(16, FontScaling.Pixel)
    ''' <summary>
    ''' Shared claim lists checked by the DR_Vehicle helpers and createRamp, so entities already
    ''' owned by a race are not reused for another racer or ramp.
    ''' </summary>
    Private Shared protectedObjects As New List(Of GTA.Object)
    Private Shared protectedCarsList As New List(Of Vehicle)
    Private Shared protectedPedsList As New List(Of Ped)
    ''' <summary>
    ''' Marks the last full raceTick pass and drives its 100 ms throttle.
    ''' </summary>
    Private timeWaitTickAgain As DateTime = Now
    ''' <summary>
    ''' Shared so the nested DR_Vehicle code can draw from it; the constructor seeds it from the
    ''' current millisecond.
    ''' </summary>
    Private Shared TRandom As Random
End Class
