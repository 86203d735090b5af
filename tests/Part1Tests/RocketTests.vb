''' <summary>
''' Flies a Rocket through whole shots in a TestGame world and checks what it leaves behind: its
''' velocity, the explosions StandIn records and where it is hidden afterwards. Every flight keeps
''' the same order of calls: set a target, shoot from a launch point, then Tick once per frame.
''' After a blast or a time-out the rocket is hidden again, in an ObjectsHandler or on its vehicle,
''' so one object serves flight after flight.
''' </summary>
Public Class RocketTests
    Inherits TestGame

    <Fact>
    Public Sub Tick_SteersTowardAPointAPedOrAVehicle()
        Dim launch As New Vector3(100, 0, 5)
        Dim ped = World.CreatePed(New Vector3(100, 50, 5))
        Dim car = World.CreateVehicle(New Vector3(150, 0, 5))
        ' Each aim pairs a way to set a target with the unit direction expected from the launch at
        ' (100, 0, 5). The point lies 50 up, the ped 50 north and the car 50 east, so the
        ' normalized differences are up, north and (1, 0, 0).
        Dim aims As New Dictionary(Of Action(Of Rocket), Vector3) From {
            {Sub(r) r.setTarget_Vector(New Vector3(100, 0, 55)), Vector3.WorldUp},
            {Sub(r) r.setTarget_Ped(ped), Vector3.WorldNorth},
            {Sub(r) r.setTarget_Vehicle(car), New Vector3(1, 0, 0)}}
        For Each aim In aims
            Dim r As New Rocket("cj_rpg_rocket", 500, launch)
            Assert.Equal(New Model("cj_rpg_rocket"), r.r.Model)
            Assert.True(r.r.FreezePosition AndAlso Not r.r.Visible) ' idle until shot
            aim.Key.Invoke(r)
            r.shoot(launch)
            r.Tick()
            r.Tick()
            Assert.Equal(aim.Value, r.flight_direction)
            Assert.Equal(aim.Value, Vector3.Normalize(r.r.Velocity))
        Next
        Assert.Empty(StandIn.Explosions)
        Dim flame = Native.Function.Log.Last(Function(c) c.Name = "START_PTFX_ON_OBJ").Args
        Assert.Equal(New Object() {0, -2.5F, 0}, flame.Skip(2).Take(3).ToArray()) ' at the tail: half the model's length back
    End Sub

    <Fact>
    Public Sub Explodes_OnACollisionOnlyOnceArmed_ThenHidesInTheHandler_FlightAfterFlight()
        Dim oh As New ObjectsHandler()
        oh.createObjects()
        Dim launch As New Vector3(100, 0, 5)
        Dim r As New Rocket("cj_rpg_rocket", 500, launch) With {.OH = oh}
        World.CreateVehicle(New Vector3(100, 0.5, 5)) ' the launcher, touching the rocket
        Dim car = World.CreateVehicle(New Vector3(100, 31, 5))
        Dim ped = World.CreatePed(New Vector3(102, 30, 5))
        ' The same rocket flies twice, so each pass expects one more explosion than the last,
        ' proving it can be shot again after being hidden.
        For flight = 1 To 2
            r.setTarget_Vector(New Vector3(100, 100, 5))
            r.shoot(launch)
            r.r.Position = launch
            r.Tick()
            Assert.Equal(flight - 1, StandIn.Explosions.Count) ' not armed within safeDist of the launch
            r.shoot(Vector3.Zero) ' ignored in flight
            Assert.Equal(launch, r.safePos)
            r.r.Position = New Vector3(100, 30, 5) ' armed, and touching the car
            r.Tick()
            Assert.Equal(New Vector3(100, 30, 5), StandIn.Explosions(flight - 1))
            Assert.True(oh.objects.Contains(r.r) AndAlso Not r.r.Visible AndAlso r.r.AttachedTo = oh.attachMaster)
        Next
        ' After both blasts at (100, 30, 5), the car at y 31 has been pushed north and the ped at
        ' x 102 east, each away from the blast point.
        Assert.True(car.Velocity.Y > 0 AndAlso ped.Velocity.X > 0)
        r.setTarget_Vector(Vector3.Zero) ' no target: armed at once
        r.shoot(launch)
        r.r.Position = New Vector3(100, 30, 5)
        r.Tick()
        Assert.Equal(3, StandIn.Explosions.Count)
    End Sub

    <Fact>
    Public Sub TimesOut_AndGoesBackOnItsVehicle()
        Dim car = World.CreateVehicle(New Vector3(200, 0, 0))
        Dim r As New Rocket("cj_rpg_rocket", 500, New Vector3(300, 0, 50)) With {.timeOut = 30, .vehicleToAttach = car}
        r.setTarget_Vector(New Vector3(300, 500, 50))
        r.shoot(r.r.Position)
        r.Tick()
        r.Tick()
        Assert.Empty(StandIn.Explosions)
        ' With timeOut 30 the first two ticks stay quiet. The third explodes at the untouched
        ' start point (300, 0, 50) and puts the rocket back on vehicleToAttach.
        r.Tick()
        Assert.Equal(New Vector3(300, 0, 50), StandIn.Explosions.Single())
        Assert.Equal(car, r.r.AttachedTo)
        Assert.False(r.launched)
    End Sub

    <Fact>
    Public Sub ObjectsHandler_HidesOnItsFrozenHiddenCar_OnceEach_AndReleases()
        Dim oh As New ObjectsHandler()
        Assert.True(oh.createObjects())
        Dim master = oh.attachMaster
        Assert.True(master.FreezePosition AndAlso Not master.Visible AndAlso Not master.Collision)
        Dim o = oh.createObject("cj_box", New Vector3(1, 2, 3))
        Dim p = oh.createPed("", New Vector3(1, 2, 3))
        Dim v = oh.createVehicle("", New Vector3(1, 2, 3))
        ' Each entity is hidden twice, yet every list must hold it only once.
        For i = 1 To 2
            oh.hideObject(o)
            oh.hidePed(p)
            oh.hideVehicle(v)
        Next
        Assert.Equal({1, 1, 1}, {oh.objects.Count, oh.peds.Count, oh.vehicles.Count})
        For Each e As Entity In {o, p, v}
            Assert.True(e.AttachedTo = master AndAlso Not e.Visible)
        Next
        ' Releasing with both flags True takes each entity out of its list, detaches it and leaves
        ' it visible, solid and free to move.
        oh.releaseObject(o, True, True)
        oh.releasePed(p, True, True)
        oh.releaseVehicle(v, True, True)
        Assert.Equal({0, 0, 0}, {oh.objects.Count, oh.peds.Count, oh.vehicles.Count})
        For Each e As Entity In {o, p, v}
            Assert.True(e.AttachedTo Is Nothing AndAlso e.Visible AndAlso e.Collision AndAlso Not e.FreezePosition)
        Next
        ' Hiding with True afterwards freezes the vehicle, drops its collision and hides it, but
        ' leaves it unattached.
        oh.hideVehicle(v, True)
        Assert.True(v.FreezePosition AndAlso Not v.Collision AndAlso v.AttachedTo Is Nothing AndAlso Not v.Visible)
    End Sub
End Class
