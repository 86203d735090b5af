Imports System.IO

Public Class NativeCallsTests
    Inherits TestGame

    <Fact>
    Public Sub StringToVector3_ReadsBackAVectorsText()
        Dim v As New Vector3(1.5F, -2, 3)
        ' StringToVector3 parses the "X:... Y:... Z:..." text that Vector3.ToString writes, which
        ' is also how the race files store their points.
        Assert.Equal(v, SomeNativeCalls.StringToVector3(v.ToString(), Vector3.Zero))
        Assert.Equal(New Vector3(7, 2, 3), SomeNativeCalls.StringToVector3("Y:2 Z:3", New Vector3(7, 8, 9))) ' no x: its default stays
    End Sub

    ''' <summary>
    ''' Names are compared upper-cased, so pass the name in upper case; a call logged in lower case,
    ''' such as set_car_collision, still matches.
    ''' </summary>
    Private Function Calls(name As String) As List(Of Native.NativeCall)
        Return Native.Function.Log.FindAll(Function(c) c.Name.ToUpperInvariant() = name)
    End Function

    <Fact>
    Public Sub Minigun_FiresAtTarget_AndKeepsItsCooldown()
        ' The gun sits at (10, 0, 0) and waits 300 ms between shots.
        Dim gun As New SomeNativeCalls.TMinigun With {.obj = World.CreateObject("minigun", New Vector3(10, 0, 0)), .timeWaitShootAgain = 300}
        Assert.True(gun.shoot(New Vector3(10, 50, 0)))
        Dim bullet = Calls("FIRE_SINGLE_BULLET").Single().Args
        ' The bullet runs from the gun towards the target and on to 200 m from the gun: target
        ' (10, 50, 0) gives the end point (10, 200, 0), with 100 as the last argument.
        Assert.Equal({10.0F, 0.0F, 0.0F, 10.0F, 200.0F, 0.0F, 100}, bullet)
        ' A second shot within the 300 ms is refused and fires nothing; after 350 ms the gun fires
        ' again, making two bullets in all.
        Assert.False(gun.shoot(New Vector3(10, 50, 0)))
        Threading.Thread.Sleep(350)
        Assert.True(gun.shoot(New Vector3(10, 50, 0)))
        Assert.Equal(2, Calls("FIRE_SINGLE_BULLET").Count)
    End Sub

    <Fact>
    Public Sub TRocket_ShootsTicksExplodesAndReattaches()
        Dim car = World.CreateVehicle("dukes", New Vector3(50, 0, 0))
        Dim r As New SomeNativeCalls.TRocket With {.carToAttach = car, .Rocket = World.CreateObject("cj_rpg_rocket", car.Position)}
        ' While attached to its car the rocket is hidden, and only the first shoot succeeds while
        ' it flies.
        r.attach()
        Assert.Equal(car, r.Rocket.AttachedTo)
        Assert.False(r.Rocket.Visible)
        Assert.True(r.shoot(Vector3.WorldNorth))
        Assert.False(r.shoot(Vector3.WorldNorth))
        Assert.Null(r.Rocket.AttachedTo)
        Assert.True(r.Rocket.Visible)
        Assert.False(r.tick()) ' touching its car within the grace time: flies on
        ' Moved 20 m from the car, the rocket no longer touches it, and the tick keeps it flying
        ' north, with Velocity.Y above 0.
        r.Rocket.Position = New Vector3(50, 20, 5)
        Assert.False(r.tick())
        Assert.True(r.Rocket.Velocity.Y > 0)
        ' A ped placed 1 m ahead of the rocket gives it something to hit.
        World.CreatePed(New Vector3(50, 21, 5))
        Assert.False(r.tick()) ' within its 100 ms after launch a collision is dropped
        Threading.Thread.Sleep(120)
        ' Once the 100 ms have passed, the same contact explodes the rocket at its own position,
        ' (50, 20, 5).
        Assert.True(r.tick())
        Assert.Equal(New Vector3(50, 20, 5), StandIn.Explosions.Single())
        Threading.Thread.Sleep(110)
        ' 110 ms after the explosion, a tick puts the rocket back on its car, ready to shoot
        ' again.
        Assert.False(r.tick())
        Assert.Equal(car, r.Rocket.AttachedTo)
        Assert.True(r.shoot(Vector3.WorldNorth))
    End Sub

    Private Sub WriteWeaponInfo()
        ' Writes common/data/weaponinfo.xml under the current folder: GLOCK with every field,
        ' UNARMED with an empty model, and AK47 with only a model and a shot time.
        Directory.CreateDirectory(Path.Combine("common", "data"))
        File.WriteAllText(Path.Combine("common", "data", "weaponinfo.xml"),
            "<weaponinfo>" &
            "<weapon type=""GLOCK""><data timebetweenshots=""133""/><assets model=""w_glock""/><anim group=""gun@glock""/><muzzle fx=""muz_pistol""/></weapon>" &
            "<weapon type=""UNARMED""><data timebetweenshots=""0""/><assets model=""""/></weapon>" &
            "<weapon type=""AK47""><data timebetweenshots=""100""/><assets model=""w_ak47""/></weapon>" &
            "</weaponinfo>")
    End Sub

    <Fact>
    Public Sub LoadWeaponCfg_ReadsWeaponInfo_LeavingOutEntriesWithoutModel()
        WriteWeaponInfo()
        Dim snc As New SomeNativeCalls()
        snc.LoadWeaponCfg()
        ' UNARMED is left out because its model is empty; the other entries keep the file's order.
        Assert.Equal({"GLOCK", "AK47"}, snc.weaponsConfig.Select(Function(w) w.name))
        Dim p = Game.LocalPlayer.Character
        p.Weapons(Weapon.Handgun_Glock).Select()
        ' The ped's selected Glock finds the GLOCK entry, whose timebetweenshots, anim group and
        ' muzzle fx come back as timeShots, animSet and PTFXMuzzle.
        Dim cfg = snc.getPedWeaponConfig(p)
        Assert.Equal(133.0, cfg.timeShots)
        Assert.Equal("gun@glock", cfg.animSet)
        Assert.Equal("muz_pistol", cfg.PTFXMuzzle)
        p.Weapons(Weapon.Rifle_M4).Select()
        ' The M4 has no entry in the file, so no config is found.
        Assert.Null(snc.getPedWeaponConfig(p))
    End Sub

    <Fact>
    Public Sub GetPedWeaponObject_FindsTheObjectAttachedToThePed()
        Dim p = Game.LocalPlayer.Character
        Dim other = World.CreateObject("w_ak47", Vector3.Zero)
        Dim gun = World.CreateObject("w_glock", Vector3.Zero)
        gun.AttachedTo = p
        Dim snc As New SomeNativeCalls()
        ' Among the candidates, the one attached to the ped is returned; a Nothing entry is passed
        ' over, and when no candidate is attached the result is Nothing.
        Assert.Equal(gun, snc.getPedWeaponObject(p, {other, Nothing, gun}))
        Assert.Null(snc.getPedWeaponObject(p, {other}))
    End Sub

    <Fact>
    Public Sub DisplayMsg_DrawsItsMessageForItsTime()
        Dim msg As New SomeNativeCalls.TDisplayMsg()
        Dim e As New GraphicsEventArgs(New GTA.Graphics())
        ' The message is drawn as "Hello" plus four spaces; with 40 as its time it shows on two
        ' frames and is gone on the third.
        msg.Display("Hello", 40)
        For i = 1 To 2
            StandIn.NewFrame()
            msg.Tick(e)
            Assert.Contains("Hello    ", StandIn.Screen())
        Next
        StandIn.NewFrame()
        msg.Tick(e)
        Assert.Empty(StandIn.Screen())
    End Sub

    <Fact>
    Public Sub DebugMsg_GoesToScreenConsoleAndLogFile()
        Dim log = Path.Combine(gameFolder, "debug.log")
        ' Its two flags send the first message to the screen and the console; the second message,
        ' with both flags False, reaches only the log file, and each line there ends with a
        ' newline.
        SomeNativeCalls.debugMsg("first", 1000, True, True, log)
        SomeNativeCalls.debugMsg("second", 1000, False, False, log)
        Assert.Equal({"first"}, StandIn.Screen())
        Assert.Equal({"first"}, StandIn.ConsoleLines)
        ' Opened with FileShare.ReadWrite so that the read does not fail if debugMsg still holds
        ' the log open.
        Using r As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Equal("first" & Environment.NewLine & "second" & Environment.NewLine, r.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub GameKeys_MapToPadButtonsAndSticks_OrToKeys()
        Dim snc As New SomeNativeCalls()
        ' A held keyboard game key counts only while no controller is in use.
        StandIn.GameKeysHeld.Add(GameKey.Attack)
        Assert.True(snc.isGameKeyDown(GameKey.Attack))
        StandIn.UsingController = True
        Assert.False(snc.isGameKeyDown(GameKey.Attack))
        StandIn.PadButtons.Add(7) ' right trigger
        Assert.True(snc.isGameKeyDown(GameKey.Attack))
        Assert.False(snc.isGameKeyDown(GameKey.MoveForward))
        ' Sticks holds the left stick's X and Y, then the right stick's: X -100 and Y -90 count as
        ' both forward and left, but not as right.
        StandIn.Sticks = {-100, -90, 0, 0}
        Assert.True(snc.isGameKeyDown(GameKey.MoveForward))
        Assert.True(snc.isGameKeyDown(GameKey.MoveLeft))
        Assert.False(snc.isGameKeyDown(GameKey.MoveRight))
    End Sub

    <Fact>
    Public Sub MouseMovement_ScalesByTheIniSensitivities_AndPadByTenth()
        ' Written before SomeNativeCalls is constructed; note that the two keys differ in case
        ' (mouse_X_Sensib, mouse_y_Sensib).
        File.WriteAllText(Path.Combine("Scripts", "TRace.ini"), "[hotkeys]" & vbCrLf & "mouse_X_Sensib=2" & vbCrLf & "mouse_y_Sensib=0.5" & vbCrLf)
        Dim snc As New SomeNativeCalls()
        StandIn.MouseMovement = New Vector2(10, 4)
        ' Mouse movement (10, 4) times the sensitivities 2 and 0.5 gives (20, 2).
        Assert.Equal(New Vector2(20, 2), SomeNativeCalls.getMouseMovementPixel(True))
        StandIn.UsingController = True
        StandIn.Sticks = {0, 0, 50, -20}
        ' On a controller, with True, the right stick's (50, -20) is divided by ten to give (5,
        ' -2); without the argument the mouse's (20, 2) comes back even on a controller.
        Assert.Equal(New Vector2(5, -2), SomeNativeCalls.getMouseMovementPixel(True))
        Assert.Equal(New Vector2(20, 2), SomeNativeCalls.getMouseMovementPixel())
    End Sub

    <Fact>
    Public Sub MouseWheel_GivesItsDirection()
        Dim snc As New SomeNativeCalls()
        ' Only the sign of the wheel value counts: -3 scrolls down, 2 scrolls up and 0 does
        ' neither.
        For Each c In {(-3, SomeNativeCalls.TMouseWheelState.scrollDown), (2, SomeNativeCalls.TMouseWheelState.scrollUp), (0, SomeNativeCalls.TMouseWheelState.none)}
            StandIn.MouseWheel = c.Item1
            snc.updateMouseWheel()
            Assert.Equal(c.Item2, snc.mouseWheelState)
        Next
    End Sub

    <Fact>
    Public Sub FakeExplosion_PushesAndDamagesWhatLiesWithinItsRadius()
        Dim center As New Vector3(100, 0, 0)
        Dim nearPed = World.CreatePed(New Vector3(104, 0, 0))
        Dim farPed = World.CreatePed(New Vector3(120, 0, 0))
        Dim car = World.CreateVehicle(New Vector3(100, 6, 0))
        ' At (100, 0, 0) with 10 as the radius, the ped 4 m away loses 60 of its 100 health,
        ' ragdolls and is pushed along +X, away from the centre. The ped 20 m away is untouched.
        ' The car 6 m away is pushed along +Y, gets one DAMAGE_CAR call and has five windows
        ' smashed.
        SomeNativeCalls.AddFakeExplosion(center, 10)
        Assert.Equal(40, nearPed.Health)
        Assert.True(nearPed.isRagdoll AndAlso nearPed.Velocity.X > 0)
        Assert.Equal(100, farPed.Health)
        Assert.Equal(Vector3.Zero, farPed.Velocity)
        Assert.True(car.Velocity.Y > 0)
        Assert.Equal(car, Calls("DAMAGE_CAR").Single().Args(0))
        Assert.Equal(5, Calls("SMASH_CAR_WINDOW").Count)
    End Sub

    <Fact>
    Public Sub ProtectEntities_MarksNearbyOnes_AndReleasesOnlyThose()
        Dim near = World.CreateVehicle(New Vector3(30, 0, 0))
        Dim far = World.CreateVehicle(New Vector3(300, 0, 0))
        Dim ped = World.CreatePed(New Vector3(0, 30, 0))
        Threading.Thread.Sleep(1100)
        ' With 20 as the second argument, the vehicle and the ped 30 m from the origin are marked
        ' as required for mission, and the vehicle 300 m away is not.
        SomeNativeCalls.protectEntities(Vector3.Zero, 20)
        Assert.True(near.isRequiredForMission AndAlso ped.isRequiredForMission)
        Assert.False(far.isRequiredForMission)
        ' Without arguments the call clears the flags set above, while the player's character
        ' keeps its flag set.
        SomeNativeCalls.protectEntities()
        Assert.False(near.isRequiredForMission OrElse ped.isRequiredForMission)
        Assert.True(Game.LocalPlayer.Character.isRequiredForMission)
    End Sub

    <Fact>
    Public Sub TakeScreenShot_WritesAJpegOfTheScreen()
        ' The file lands in gameFolder as a JPEG at the screen size, 1680 x 1050.
        Assert.True(SomeNativeCalls.TakeScreenShot(False, "shot.jpg"))
        Using img = System.Drawing.Image.FromFile(Path.Combine(gameFolder, "shot.jpg"))
            Assert.Equal(System.Drawing.Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
            Assert.Equal(New System.Drawing.Size(1680, 1050), img.Size)
        End Using
    End Sub

    <Fact>
    Public Sub Hashes_AreTheFilesMD5()
        File.WriteAllText("a.txt", "")
        Assert.Equal("D41D8CD98F0B24E980998ECF8427E", SomeNativeCalls.getFileHash("a.txt")) ' each byte in hex without its leading zero, as the mod writes it
        Directory.CreateDirectory("scripts") ' the game's own folder name, which getMyHash uses
        ' getMyHash hashes scripts/TRace.net.dll, so the test's own assembly is copied there; the
        ' copy has the same bytes, and the text file written holds "TRace.net: " followed by that
        ' hash.
        File.Copy(GetType(SomeNativeCalls).Assembly.Location, Path.Combine("scripts", "TRace.net.dll"))
        SomeNativeCalls.getMyHash()
        Assert.Equal("TRace.net: " & SomeNativeCalls.getFileHash(GetType(SomeNativeCalls).Assembly.Location), File.ReadAllText(Path.Combine("scripts", "BRIROVIA.Mods.HashList", "TRace.net.dll_hash.txt")))
    End Sub

    <Fact>
    Public Sub WarpCharToVeh_SeatsThePedAsDriver()
        Dim car = World.CreateVehicle(New Vector3(10, 0, 0))
        Dim p = World.CreatePed(Vector3.Zero)
        ' The ped at the origin is warped into the car 10 m away, with 10 as the last argument,
        ' and lands on the driver's seat.
        Assert.True(SomeNativeCalls.warpCharToVeh(p, car, 10))
        Assert.Equal(p, car.GetPedOnSeat(VehicleSeat.Driver))
    End Sub

    <Fact>
    Public Sub ThinHelpers_ReachTheGameWithTheirArguments()
        Dim snc As New SomeNativeCalls()
        Dim p = Game.LocalPlayer.Character
        Dim car = World.CreateVehicle(New Vector3(5, 5, 0))
        ' Cleared so that the log holds just the four calls below, in order.
        Native.Function.Log.Clear()
        SomeNativeCalls.playSoundFromPos("boom", New Vector3(1, 2, 3), 7)
        SomeNativeCalls.startPTFXOnPedBone("fx", p, Bone.Head, New Vector3(1, 2, 3), New Vector3(4, 5, 6), 2)
        snc.setAnimSpeed(Nothing, "set", "anim", 0.5)
        snc.setCarCollision(car, False)
        ' The sound id comes first, Bone.Head reaches the game as 1205 after both vectors, a
        ' Nothing ped in setAnimSpeed acts on the player's character, and set_car_collision is
        ' logged in lower case.
        Assert.Equal({"PLAY_SOUND_FROM_POSITION(7, boom, 1, 2, 3)", "START_PTFX_ON_PED_BONE(fx, " & p.ToString() & ", 1, 2, 3, 4, 5, 6, 1205, 2)",
                      "SET_CHAR_ANIM_SPEED(" & p.ToString() & ", set, anim, 0.5)", "set_car_collision(" & car.ToString() & ", False)"}, Native.Function.Log.Select(Function(c) c.ToString()))

        snc.changeWantedLevel(5)
        Assert.Equal(5, snc.getWantedLevel())
        ' getGroundPos keeps X and Y and puts Z on the ground, here at 0.
        Assert.Equal(New Vector3(1, 2, 0), SomeNativeCalls.getGroundPos(New Vector3(1, 2, 30)))
        Assert.Equal(New Vector3(7, 8, 9), snc.attachBlipToCoord(New Vector3(7, 8, 9)).Position)
        Assert.Equal(ColorIndex.TaxiYellow, snc.strToCarColor("TaxiYellow", ColorIndex.Black))
        ' strToCarColor matches the colour name case-sensitively and otherwise falls back to its
        ' default.
        Assert.Equal(ColorIndex.Black, snc.strToCarColor("taxiyellow", ColorIndex.Black))
        Assert.True(SomeNativeCalls.setCharDrawableVar(p, 1, 1, 1)) ' a texture that only the new drawable has
        Assert.Equal({1, 1}, {SomeNativeCalls.getCharDrawableVariation(p, 1), SomeNativeCalls.getCharTextureVar(p, 1)})
        ' Drawable 2 with texture 5 is accepted, yet the texture reads back as 0.
        Assert.True(SomeNativeCalls.setCharDrawableVar(p, 1, 2, 5))
        Assert.Equal({2, 0}, {SomeNativeCalls.getCharDrawableVariation(p, 1), SomeNativeCalls.getCharTextureVar(p, 1)})
        car.Health = 600
        ' Toggling extra 2 off with False as the third argument leaves the extra on and the health
        ' at 600.
        SomeNativeCalls.safeToggleExtraOff(car, 2, False)
        Assert.True(SomeNativeCalls.isVehExtraON(car, 2) AndAlso car.Health = 600)
        StandIn.CameraSubmode = 2
        Assert.Equal(2S, SomeNativeCalls.getCamSubMode())
        ' A point 100 m north and 2 m up lands at (840, 525), the middle of the 1680 x 1050
        ' screen; the same point 100 m south is not visible.
        Assert.Equal(New Vector2(840, 525), snc.CoordToScreen(New Vector3(0, 100, 2)))
        Assert.True(snc.isCoordVisible(New Vector3(0, 100, 2)))
        Assert.False(snc.isCoordVisible(New Vector3(0, -100, 2)))
    End Sub
End Class
