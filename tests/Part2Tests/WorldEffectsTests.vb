Imports System.Threading
Imports GTA.Native

''' <summary>
''' Checks the weapon and world effects in SomeNativeCalls: minigun, rocket, fake explosions,
''' scaring peds and protecting entities.
''' </summary>
Public Class WorldEffectsTests
    Inherits TestGame

    ''' <summary>
    ''' Reads each logged FIRE_SINGLE_BULLET call's end point from its arguments 3 to 5.
    ''' </summary>
    Private Shared Function Bullets() As List(Of Vector3)
        Return [Function].Log.Where(Function(c) c.Name = "FIRE_SINGLE_BULLET").
            Select(Function(c) New Vector3(CSng(c.Args(3)), CSng(c.Args(4)), CSng(c.Args(5)))).ToList()
    End Function

    <Fact>
    Public Sub Minigun_FiresFromItsMountTowardTheTarget_WithinItsSpread()
        Dim car As New Vehicle(New Model("apc"), Vector3.Zero)
        Dim gun As New SomeNativeCalls.TMinigun With {.veh = car, .shootOffset = New Vector3(0, 2, 1), .range = 100}
        ' The mount is the car at the origin plus (0, 2, 1), and the target lies 50 ahead of it.
        ' The bullet runs along that line out to range 100, ending at (0, 102, 1).
        Assert.True(gun.shoot(New Vector3(0, 52, 1)))
        Assert.Equal("FIRE_SINGLE_BULLET(0, 2, 1, 0, 102, 1, 100)", [Function].Log.Last(Function(c) c.Name = "FIRE_SINGLE_BULLET").ToString())
        gun.recoilAmount = 10
        For i = 1 To 5
            gun.shoot(New Vector3(0, 52, 1))
        Next
        ' The first, recoil-free shot is skipped; with recoil 10 the five ends must not all match.
        Dim ends = Bullets().Skip(1).ToList()
        Assert.True(ends.Distinct().Count() > 1)
        ' 10 around a target 50 away: at most asin(0.2) off the aim, about 20 at range 100.
        Assert.All(ends, Sub(e) Assert.InRange(e.DistanceTo(New Vector3(0, 102, 1)), 0, 20.2F))
        Assert.False(New SomeNativeCalls.TMinigun().shoot(Vector3.Zero))
    End Sub

    <Fact>
    Public Sub Minigun_KeepsItsCooldown()
        Dim o As New GTA.Object(New Model("minigun"), Vector3.Zero)
        Dim gun As New SomeNativeCalls.TMinigun With {.obj = o, .timeWaitShootAgain = 100}
        Dim target As New Vector3(0, 50, 0)
        ' The cooldown counts from creation, so the first call fails. Each 100 ms wait allows one
        ' shot, and each shot logs one bullet and one effect on the object.
        Assert.False(gun.shoot(target))
        Thread.Sleep(120)
        Assert.True(gun.shoot(target))
        Assert.False(gun.shoot(target))
        Thread.Sleep(120)
        Assert.True(gun.shoot(target))
        Assert.Equal(2, Bullets().Count)
        Assert.Equal(2, [Function].Log.Where(Function(c) c.Name = "TRIGGER_PTFX_ON_OBJ").Count)
    End Sub

    <Fact>
    Public Sub Rocket_ShootsHomesExplodesOnImpactAndIsAttachedAgain()
        Dim car As New Vehicle(New Model("apc"), Vector3.Zero)
        Dim rocket As New GTA.Object(New Model("cj_rpg_rocket"), Vector3.Zero)
        Dim r As New SomeNativeCalls.TRocket With {.Rocket = rocket, .carToAttach = car, .attachOffset = New Vector3(0, 0, 2)}
        r.attach()
        Assert.Same(car, rocket.AttachedTo)
        Assert.False(rocket.Visible)
        ' Shooting detaches and shows the rocket and succeeds only once per flight.
        Assert.True(r.shoot(New Vector3(0, 1, 0)))
        Assert.False(r.shoot(New Vector3(0, 1, 0)))
        Assert.Null(rocket.AttachedTo)
        Assert.True(rocket.Visible)
        Assert.False(r.tick())
        ' Without a target it flies along the shot direction at speed 80; a target vehicle to the
        ' east bends the velocity toward +X.
        Assert.Equal(New Vector3(0, 80, 0), rocket.Velocity)
        r.targetVeh = New Vehicle(New Model("pony"), New Vector3(40, 40, 2))
        Assert.False(r.tick())
        Assert.True(rocket.Velocity.X > 0)
        ' A hit within about 100 ms of the shot is ignored and HasCollided cleared. After 110 ms a
        ' hit explodes where the rocket stands and tick returns True.
        rocket.Position = New Vector3(5, 30, 2)
        rocket.HasCollided = True
        Assert.False(r.tick())
        Assert.False(rocket.HasCollided)
        Thread.Sleep(110)
        rocket.HasCollided = True
        Assert.True(r.tick())
        Assert.Equal({New Vector3(5, 30, 2)}, StandIn.Explosions)
        ' Another 110 ms later, tick puts the rocket back on the car, so it can be shot again.
        Thread.Sleep(110)
        Assert.False(r.tick())
        Assert.Same(car, rocket.AttachedTo)
        Assert.True(r.shoot(New Vector3(0, 1, 0)))
    End Sub

    <Fact>
    Public Sub Rocket_ExplodesAtItsTimeout()
        Dim car As New Vehicle(New Model("apc"), Vector3.Zero)
        Dim r As New SomeNativeCalls.TRocket With {.Rocket = New GTA.Object(New Model("cj_rpg_rocket"), Vector3.Zero), .carToAttach = car}
        r.attach()
        r.shoot(New Vector3(0, 1, 0))
        Assert.False(r.tick())
        ' Left alone, the rocket explodes on the first tick after about 3 seconds.
        Thread.Sleep(3050)
        Assert.True(r.tick())
        Assert.Single(StandIn.Explosions)
    End Sub

    <Fact>
    Public Sub AddFakeExplosion_PushesAndHurtsWhatLiesInItsRadius()
        Dim c As New Vector3(100, 0, 0)
        Dim near As New Ped(New Model("m_y_a"), c + New Vector3(3, 0, 0))
        Dim guarded As New Ped(New Model("m_y_b"), c + New Vector3(0, 3, 0))
        Dim far As New Ped(New Model("m_y_c"), c + New Vector3(0, 20, 0))
        Dim wreck As New Vehicle(New Model("pony"), c + New Vector3(0, -4, 0)) With {.Health = 150}
        ' Within radius 8, the ped 3 away loses 50 health, goes ragdoll and is pushed toward +X.
        ' The protected ped and the ped 20 away keep 100.
        SomeNativeCalls.AddFakeExplosion(c, 8, protectedPeds:=New List(Of Ped) From {guarded})
        Assert.Equal(50, near.Health)
        Assert.True(near.isRagdoll)
        Assert.True(near.Velocity.X > 0)
        Assert.Equal({100, 100}, {guarded.Health, far.Health})
        ' The vehicle 4 away is pushed toward -Y, falls to 0 health and gets five SMASH_CAR_WINDOW
        ' calls. With bExplodeCars False a car keeps its 150.
        Assert.True(wreck.Velocity.Y < 0)
        Assert.Equal(0, wreck.Health)
        Assert.Equal(5, [Function].Log.Where(Function(x) x.Name = "SMASH_CAR_WINDOW").Count)
        Dim kept As New Vehicle(New Model("pony"), c + New Vector3(0, -4, 0)) With {.Health = 150}
        SomeNativeCalls.AddFakeExplosion(c, 8, bExplodeCars:=False)
        Assert.Equal(150, kept.Health)
    End Sub

    ''' <summary>
    ''' A scene around (50, 0, 0), all within radius 10: a cop 2 away, a walker 3 away, a mission
    ''' ped 4 away and a driver in a car 4 south.
    ''' </summary>
    Private Class Street
        Public ReadOnly Centre As New Vector3(50, 0, 0)
        Public ReadOnly Cop As New Ped(New Model("m_y_cop"), New Vector3(52, 0, 0)) With {.PedType = PedType.Cop}
        Public ReadOnly Walker As New Ped(New Model("m_y_a"), New Vector3(50, 3, 0))
        Public ReadOnly Extra As New Ped(New Model("m_y_b"), New Vector3(50, 4, 0)) With {.isRequiredForMission = True}
        Public ReadOnly Driver As Ped = New Vehicle(New Model("pony"), New Vector3(50, -4, 0)).CreatePedOnSeat(VehicleSeat.Driver, New Model("m_y_c"))
    End Class

    <Fact>
    Public Sub ScarePeds_CopsRaiseTheWantedLevel_DriversCruiseAndWalkersRun_EachOnce()
        Dim s As New Street
        Dim calls As New SomeNativeCalls With {.timeWaitScarePedsAgain = Date.MinValue}
        ' The cop in range raises the wanted level to 2. The walker runs and the driver cruises,
        ' while the mission ped is left alone.
        calls.scarePeds(s.Centre, 10, 2)
        Assert.Equal(2, Game.LocalPlayer.WantedLevel)
        Assert.Equal({"RunTo", "CruiseWithVehicle", ""}, {s.Walker.Task.Current, s.Driver.Task.Current, s.Extra.Task.Current})
        s.Walker.Task.ClearAll() : s.Driver.Task.ClearAll()
        ' A call before the wait is reset changes nothing. Once reset, the level rises to 3, but
        ' peds already scared get no new tasks.
        calls.scarePeds(s.Centre, 10, 3)
        Assert.Equal(2, Game.LocalPlayer.WantedLevel)
        calls.timeWaitScarePedsAgain = Date.MinValue
        calls.scarePeds(s.Centre, 10, 3)
        Assert.Equal(3, Game.LocalPlayer.WantedLevel)
        Assert.Equal({"", ""}, {s.Walker.Task.Current, s.Driver.Task.Current})
    End Sub

    <Fact>
    Public Sub ScarePedsAux_WalkersFleeTheAttacker_EachOnce()
        Dim s As New Street
        Dim calls As New SomeNativeCalls With {.timeWaitScarePedsAuxAgain = Date.MinValue}
        ' With the cop as attacker, the level stays 0 and the walker flees from the cop. With the
        ' driver as attacker, the cop raises it to 1 and the walker isn't tasked again.
        calls.scarePedsAux(s.Centre, 10, 1, s.Cop)
        Assert.Equal(0, Game.LocalPlayer.WantedLevel)
        Assert.Equal({"FleeFromChar", "CruiseWithVehicle", ""}, {s.Walker.Task.Current, s.Driver.Task.Current, s.Cop.Task.Current})
        s.Walker.Task.ClearAll()
        calls.timeWaitScarePedsAuxAgain = Date.MinValue
        calls.scarePedsAux(s.Centre, 10, 1, s.Driver)
        Assert.Equal(1, Game.LocalPlayer.WantedLevel)
        Assert.Equal("", s.Walker.Task.Current)
    End Sub

    <Fact>
    Public Sub ProtectEntities_FlagsWhatIsAround_AndReleasesOnlyThose()
        Dim car As New Vehicle(New Model("pony"), New Vector3(200, 0, 0))
        Dim ped As New Ped(New Model("m_y_a"), New Vector3(200, 25, 0))
        Dim mission As New Ped(New Model("m_y_b"), New Vector3(200, 5, 0)) With {.isRequiredForMission = True}
        Dim away As New Ped(New Model("m_y_c"), New Vector3(200, 40, 0))
        Thread.Sleep(1050)
        ' The car, the ped 25 away and the mission ped end up flagged, but the ped 40 away
        ' doesn't. Releasing clears only the two it flagged.
        SomeNativeCalls.protectEntities(New Vector3(200, 0, 0), 10)
        Assert.Equal({True, True, True, False}, {car.isRequiredForMission, ped.isRequiredForMission, mission.isRequiredForMission, away.isRequiredForMission})
        SomeNativeCalls.protectEntities()
        Assert.Equal({False, False, True}, {car.isRequiredForMission, ped.isRequiredForMission, mission.isRequiredForMission})
    End Sub
End Class
