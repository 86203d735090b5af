''' <summary>
''' Checks how SomeNativeCalls.createObject and createVehicle reuse entities before making new ones,
''' and how hideObject hands an object back for reuse. Objects come first from idle hidden ones of
''' the model, then from unprotected ones already in the world, and only then are created.
''' </summary>
Public Class PoolsTests
    Inherits TestGame

    <Fact>
    Public Sub CreateObject_TakesAnIdleOneFirst_ThenAnUnprotectedOneInTheWorld_ThenANewOne()
        Dim placed As New GTA.Object(New Model("pool_cone"), New Vector3(5, 0, 0)) With {.Visible = False}
        Dim a, b, c, d As GTA.Object
        SomeNativeCalls.createObject(a, "pool_cone", New Vector3(1, 1, 1))
        Assert.Same(placed, a)
        Assert.True(a.Visible)
        SomeNativeCalls.createObject(b, "pool_cone", New Vector3(1, 1, 1))
        Assert.NotSame(a, b)
        Assert.Equal(New Vector3(1, 1, 1), b.Position)
        Dim other As New GTA.Object(New Model("pool_cone"), New Vector3(9, 0, 0))
        ' Hiding with False leaves b invisible, without collision and frozen; the next create
        ' gives it back visible, solid and free.
        SomeNativeCalls.hideObject(b, False)
        Assert.Equal({False, False, True}, {b.Visible, b.Collision, b.FreezePosition})
        SomeNativeCalls.createObject(c, "pool_cone", Vector3.Zero)
        Assert.Same(b, c)
        Assert.Equal({True, True, False}, {c.Visible, c.Collision, c.FreezePosition})
        ' With nothing idle, the visible unprotected object of the model is taken, and taken again
        ' on the next call.
        SomeNativeCalls.createObject(d, "pool_cone", Vector3.Zero)
        Assert.Same(other, d)
        SomeNativeCalls.createObject(d, "pool_cone", Vector3.Zero)
        Assert.Same(other, d)
    End Sub

    <Fact>
    Public Sub HideObject_NoLongerNeeded_ReleasesItForOthers()
        Dim a, b As GTA.Object
        SomeNativeCalls.createObject(a, "pool_barrel", New Vector3(1, 1, 1))
        Dim kept = a
        ' Hiding with True clears the variable and moves the object 10 units from the origin, and
        ' the next create picks it up again.
        SomeNativeCalls.hideObject(a, True)
        Assert.Null(a)
        Assert.Equal(10, kept.Position.Length, 3)
        SomeNativeCalls.createObject(b, "pool_barrel", New Vector3(1, 1, 1))
        Assert.Same(kept, b)
    End Sub

    <Fact>
    Public Sub CreateVehicle_TakesAnUnprotectedOneInTheWorld_NeverAProtectedOne()
        Dim parked As New Vehicle(New Model("pool_pony"), New Vector3(9, 0, 0))
        Dim a, b, c, d As Vehicle
        ' Passing True takes the parked vehicle once; later calls get other vehicles. False places
        ' a new one at the given position.
        SomeNativeCalls.createVehicle(a, "pool_pony", New Vector3(1, 0, 0), True)
        Assert.Same(parked, a)
        SomeNativeCalls.createVehicle(d, "pool_pony", New Vector3(1, 0, 0), True)
        Assert.NotSame(parked, d)
        SomeNativeCalls.createVehicle(b, "pool_pony", New Vector3(1, 0, 0), False)
        Assert.NotSame(parked, b)
        Assert.Equal(New Vector3(1, 0, 0), b.Position)
        parked.Delete()
        SomeNativeCalls.createVehicle(c, "pool_pony", New Vector3(2, 0, 0), True)
        Assert.NotSame(b, c)
        Assert.Equal(New Vector3(2, 0, 0), c.Position)
    End Sub
End Class
