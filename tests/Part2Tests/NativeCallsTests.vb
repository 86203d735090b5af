Imports System.IO
Imports GTA.Native

''' <summary>
''' Checks the SomeNativeCalls helpers one by one in the TestGame world, mostly through the native
''' calls they log, the files they write and the state of StandIn.
''' </summary>
Public Class NativeCallsTests
    Inherits TestGame

    ''' <summary>
    ''' Binds the C library's symlink call, which returns 0 when the link is made; the test ignores
    ''' the result.
    ''' </summary>
    Private Declare Function symlink Lib "libc" (target As String, link As String) As Integer

    ''' <summary>
    ''' Gives every logged native call with this name, as text, in the order the calls were made.
    ''' </summary>
    Private Shared Function Logged(name As String) As List(Of String)
        Return [Function].Log.Where(Function(c) c.Name = name).Select(Function(c) c.ToString()).ToList()
    End Function

    <Fact>
    Public Sub StringToVector3_ReadsBackAVectorsText()
        Dim v As New Vector3(1.5F, -2, 3)
        Assert.Equal(v, SomeNativeCalls.StringToVector3(v.ToString(), Vector3.Zero))
        ' Values are picked up by axis label, so a vector's own ToString text reads back whole and
        ' (7, 8, 9) becomes (7, 2, 3).
        Assert.Equal(New Vector3(7, 2, 3), SomeNativeCalls.StringToVector3("Y:2 Z:3", New Vector3(7, 8, 9))) ' no x: its default stays
    End Sub

    <Fact>
    Public Sub LoadWeaponCfg_KeepsEntriesWithAModel_AndGetPedWeaponConfigFindsTheCurrentWeapons()
        Directory.CreateDirectory(Path.Combine("common", "data"))
        File.WriteAllText("common\data\weaponinfo.xml",
            "<weaponinfo><weapon type=""PISTOL""><data timebetweenshots=""150""/><assets model=""w_glock""/>" &
            "<anim group=""gun@handgun""/><particles><muzzle fx=""muz_pistol""/><shell fx=""shell_pistol""/></particles></weapon>" &
            "<weapon type=""UNARMED""><data timebetweenshots=""0""/></weapon>" &
            "<weapon type=""M4""><data timebetweenshots=""100""/><assets model=""w_m4""/></weapon></weaponinfo>")
        Dim calls As New SomeNativeCalls
        calls.LoadWeaponCfg()
        ' UNARMED has no assets model, so only PISTOL and M4 are kept, in file order.
        Assert.Equal({"PISTOL", "M4"}, calls.weaponsConfig.Select(Function(w) w.name))
        Dim ped = Game.LocalPlayer.Character
        ' The ped's current weapon picks the entry. Handgun_Glock gives PISTOL with its shot time,
        ' anim group and muzzle and shell effects, Rifle_M4 gives M4, and Unarmed gives nothing.
        ped.Weapons.CurrentType = Weapon.Handgun_Glock
        Dim cfg = calls.getPedWeaponConfig(ped)
        Assert.Equal({"150", "gun@handgun", "muz_pistol", "shell_pistol"}, {CStr(cfg.timeShots), cfg.animSet, cfg.PTFXMuzzle, cfg.PTFXShell})
        ped.Weapons.CurrentType = Weapon.Rifle_M4
        Assert.Equal("M4", calls.getPedWeaponConfig(ped).name)
        ped.Weapons.CurrentType = Weapon.Unarmed
        Assert.Null(calls.getPedWeaponConfig(ped))
    End Sub

    <Fact>
    Public Sub GetPedWeaponObject_FindsTheObjectOnThePed()
        Dim ped = Game.LocalPlayer.Character
        Dim loose As New GTA.Object(New Model("w_glock"), Vector3.Zero)
        Dim held As New GTA.Object(New Model("w_glock"), Vector3.Zero) With {.AttachedTo = ped}
        Dim calls As New SomeNativeCalls
        ' Both objects share the model, so being attached to the ped decides; with no attached
        ' object the result is Nothing.
        Assert.Same(held, calls.getPedWeaponObject(ped, {loose, held}))
        Assert.Null(calls.getPedWeaponObject(ped, {loose}))
    End Sub

    <Fact>
    Public Sub TDisplayMsg_DrawsItsMessageForItsTime()
        Dim msg As New SomeNativeCalls.TDisplayMsg
        Dim e As New GTA.GraphicsEventArgs(New GTA.Graphics)
        ' A display time of 40 lasts two ticks: the text shows on the first two and is gone on the
        ' third. It is compared trimmed.
        msg.Display("Lap 2", 40)
        For Each shown In {True, True, False}
            StandIn.NewFrame()
            msg.Tick(e)
            Assert.Equal(shown, StandIn.Screen().Any(Function(s) s.Trim() = "Lap 2"))
        Next
    End Sub

    <Fact>
    Public Sub DebugMsg_ShowsPrintsAndWritesItsLogFile()
        ' The two flags choose screen and console, so "second" only reaches the log. Writing to
        ' another file and back starts debug.log anew, leaving only "fourth".
        SomeNativeCalls.debugMsg("first", 1000, True, True, "debug.log")
        SomeNativeCalls.debugMsg("second", 1000, False, False, "debug.log")
        Assert.Equal({"first"}, StandIn.Screen())
        Assert.Equal({"first"}, StandIn.ConsoleLines)
        ' ReadWrite sharing lets the test read the log even while it is still held open for
        ' writing.
        Using r As New StreamReader(New FileStream("debug.log", FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Equal("first" & Environment.NewLine & "second" & Environment.NewLine, r.ReadToEnd())
        End Using
        SomeNativeCalls.debugMsg("third", 1000, False, False, "other.log")
        SomeNativeCalls.debugMsg("fourth", 1000, False, False, "debug.log")
        Using r As New StreamReader(New FileStream("debug.log", FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Equal("fourth" & Environment.NewLine, r.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub IsGameKeyDown_ReadsKeysWithoutAPad_AndButtonsAndSticksWithOne()
        Dim calls As New SomeNativeCalls
        StandIn.GameKeysHeld.Add(GameKey.Attack)
        Assert.True(calls.isGameKeyDown(GameKey.Attack))
        Assert.False(calls.isGameKeyDown(GameKey.Aim))
        StandIn.UsingController = True
        ' With a controller, held game keys no longer count. Button 7 gives Attack, and the
        ' negative first two stick values read as forward and left, not backward or right.
        Assert.False(calls.isGameKeyDown(GameKey.Attack))
        StandIn.PadButtons.Add(7)
        StandIn.Sticks = {-90, -100, 0, 0}
        Assert.Equal({True, True, False, True, False},
                     {calls.isGameKeyDown(GameKey.Attack), calls.isGameKeyDown(GameKey.MoveForward), calls.isGameKeyDown(GameKey.MoveBackward),
                      calls.isGameKeyDown(GameKey.MoveLeft), calls.isGameKeyDown(GameKey.MoveRight)})
    End Sub

    <Fact>
    Public Sub GetMouseMovementPixel_ScalesTheMouseByTheIni_OrTakesTheRightStick()
        File.WriteAllText("Scripts\Part.ini", "[hotkeys]" & vbCrLf & "mouse_X_Sensib=2" & vbCrLf & "mouse_y_Sensib=0.5" & vbCrLf)
        Dim calls As New SomeNativeCalls
        StandIn.MouseMovement = New Vector2(10, -4)
        ' The ini scales the mouse by X 2 and Y 0.5, so (10, -4) gives (20, -2). With a controller
        ' and True, the right stick (50, -30) is divided by 10 instead. The default argument still
        ' reads the mouse.
        Assert.Equal(New Vector2(20, -2), SomeNativeCalls.getMouseMovementPixel(True))
        StandIn.UsingController = True
        StandIn.Sticks = {0, 0, 50, -30}
        Assert.Equal(New Vector2(5, -3), SomeNativeCalls.getMouseMovementPixel(True))
        Assert.Equal(New Vector2(20, -2), SomeNativeCalls.getMouseMovementPixel())
    End Sub

    <Fact>
    Public Sub UpdateMouseWheel_KeepsTheWheelsDirection()
        Dim calls As New SomeNativeCalls
        ' Only the sign of the wheel value counts: -3 scrolls down, 1 scrolls up and 0 is none.
        For Each c In {(-3, SomeNativeCalls.TMouseWheelState.scrollDown), (1, SomeNativeCalls.TMouseWheelState.scrollUp), (0, SomeNativeCalls.TMouseWheelState.none)}
            StandIn.MouseWheel = c.Item1
            calls.updateMouseWheel()
            Assert.Equal(c.Item2, calls.mouseWheelState)
        Next
    End Sub

    <Fact>
    Public Sub TakeScreenShot_WritesAJpegOfTheScreen()
        ' The resolution is changed so the JPEG's size can be checked, and restored in Finally so
        ' later tests see the old one.
        Dim old = StandIn.Resolution
        StandIn.Resolution = New System.Drawing.Size(320, 240)
        Try
            Assert.True(SomeNativeCalls.TakeScreenShot(False, "shot.jpg"))
            Using img = System.Drawing.Image.FromFile(Path.GetFullPath("shot.jpg"))
                Assert.Equal(System.Drawing.Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
                Assert.Equal(New System.Drawing.Size(320, 240), img.Size)
            End Using
        Finally
            StandIn.Resolution = old
        End Try
    End Sub

    <Fact>
    Public Sub GetFileHash_GivesTheMd5_AndGetMyHashWritesTheModsOwn()
        File.WriteAllText("abc.txt", "abc")
        ' MD5("abc") = 90 01 50 98 3c ..., each byte in hex without padding.
        Assert.Equal("90150983CD24FB0D6963F7D28E17F72", SomeNativeCalls.getFileHash("abc.txt"))
        ' getMyHash hashes the copied dll and writes "Part.net: " plus that hash to a file named
        ' after the dll in the hash-list folder.
        File.Copy(GetType(SomeNativeCalls).Assembly.Location, "Scripts\Part.net.dll")
        symlink("Scripts", "scripts") ' the code names the folder "scripts"; Windows ignores the case
        SomeNativeCalls.getMyHash()
        Assert.Equal("Part.net: " & SomeNativeCalls.getFileHash("Scripts\Part.net.dll"),
                     File.ReadAllText("Scripts\BRIROVIA.Mods.HashList\Part.net.dll_hash.txt"))
    End Sub

    <Fact>
    Public Sub EncryptDecrypt_ComeBackWithTheInisPairOnly()
        ' The ini's enPasW and enSalW pair keys the cipher, and text comes back unchanged. Input
        ' that isn't a cipher decrypts to "0". An instance made after enPasW changes can't read
        ' the old cipher.
        File.WriteAllText("Scripts\Part.ini", "[general]" & vbCrLf & "enPasW=1234" & vbCrLf & "enSalW=5678" & vbCrLf)
        Dim calls As New SomeNativeCalls
        Dim cipher = calls.Encrypt("best lap 1:02")
        Assert.NotEqual("best lap 1:02", cipher)
        Assert.Equal("best lap 1:02", calls.Decrypt(cipher))
        Assert.Equal("0", calls.Decrypt("no cipher"))
        File.WriteAllText("Scripts\Part.ini", "[general]" & vbCrLf & "enPasW=999" & vbCrLf & "enSalW=5678" & vbCrLf)
        Assert.NotEqual("best lap 1:02", New SomeNativeCalls().Decrypt(cipher))
    End Sub

    <Fact>
    Public Sub ScreenPositions_RadarCoordToScreenAndVisibility()
        Dim calls As New SomeNativeCalls
        Dim radar = calls.getRadarPos()
        Assert.Equal(201.6, radar.X, 2)
        Assert.Equal(903, radar.Y, 2)
        ' The game camera stands at (0, -5, 2) looking north.
        Dim centre = calls.CoordToScreen(New Vector3(0, 40, 2))
        ' (0, 40, 2) lies straight ahead of the camera, so it lands at the screen centre. A point
        ' 5 east lands right of it, and a point behind the camera isn't visible.
        Assert.Equal(840, centre.X, 2)
        Assert.Equal(525, centre.Y, 2)
        Assert.True(calls.CoordToScreen(New Vector3(5, 40, 2)).X > 840)
        Assert.True(calls.isCoordVisible(New Vector3(3, 40, 2)))
        Assert.False(calls.isCoordVisible(New Vector3(0, -40, 2)))
    End Sub

    <Fact>
    Public Sub WantedLevel_ChangesAndReadsBack()
        Dim calls As New SomeNativeCalls
        StandIn.MaxWantedLevel = 4
        calls.changeWantedLevel(5)
        ' By default changeWantedLevel only raises the level, so 2 after 5 leaves 5; passing False
        ' lets it fall to 2.
        Assert.Equal({5, 5}, {Game.LocalPlayer.WantedLevel, calls.getWantedLevel()})
        calls.changeWantedLevel(2)
        Assert.Equal(5, calls.getWantedLevel())
        calls.changeWantedLevel(2, False)
        Assert.Equal(2, calls.getWantedLevel())
    End Sub

    <Fact>
    Public Sub ThinHelpers_ReachTheGameWithTheirArguments()
        ' Each thin wrapper must reach its native with the arguments in the native's order, such
        ' as sound id 7 before the sound name and position.
        Dim calls As New SomeNativeCalls
        Dim ped = Game.LocalPlayer.Character
        Dim car As New Vehicle(New Model("pony"), New Vector3(1, 2, 3))
        Dim p As New Vector3(1, 2, 3)
        SomeNativeCalls.playSoundFromPos("boom", p, 7)
        SomeNativeCalls.triggerPTFX("fx", p, New Vector3(0, 0, 90), 2)
        SomeNativeCalls.stopPTFX(SomeNativeCalls.startPTFXOnVehicle("smoke", car, p, Vector3.Zero))
        SomeNativeCalls.drawCheckpoint(p, 3, 10, 20, 30, 40)
        ' A Nothing ped means the player character, as the logged SET_CHAR_ANIM_SPEED call shows.
        calls.setAnimSpeed(Nothing, "amb", "idle", 0.5)
        Assert.Equal({"PLAY_SOUND_FROM_POSITION(7, boom, 1, 2, 3)"}, Logged("PLAY_SOUND_FROM_POSITION"))
        Assert.Equal({"TRIGGER_PTFX(fx, 1, 2, 3, 0, 0, 90, 2)"}, Logged("TRIGGER_PTFX"))
        Assert.Equal({"START_PTFX_ON_VEH(smoke, " & car.ToString() & ", 1, 2, 3, 0, 0, 0, 1)"}, Logged("START_PTFX_ON_VEH"))
        Assert.Single(Logged("stop_ptfx"))
        Assert.Equal({"DRAW_CHECKPOINT_WITH_ALPHA(1, 2, 3, 3, 10, 20, 30, 40)"}, Logged("DRAW_CHECKPOINT_WITH_ALPHA"))
        Assert.Equal({"SET_CHAR_ANIM_SPEED(" & ped.ToString() & ", amb, idle, 0.5)"}, Logged("SET_CHAR_ANIM_SPEED"))
        Assert.True(SomeNativeCalls.setCharDrawableVar(ped, SomeNativeCalls.clothes_upper, 2, 1))
        Assert.Equal({2, 1}, {SomeNativeCalls.getCharDrawableVariation(ped, 1), SomeNativeCalls.getCharTextureVar(ped, 1)})
        SomeNativeCalls.setCharPropIndex(ped, 0, 3)
        Assert.Equal(3, SomeNativeCalls.getCharPropIndex(ped, 0))
        ' Toggling with False leaves extra 1 on.
        SomeNativeCalls.safeToggleExtraOff(car, 1, False)
        Assert.True(SomeNativeCalls.isVehExtraON(car, 1))
        StandIn.CameraSubmode = 2
        Assert.Equal(2S, SomeNativeCalls.getCamSubMode())
        Assert.Equal(ColorIndex.TaxiYellow, calls.strToCarColor("TaxiYellow", ColorIndex.Black))
        ' The ground under (1, 2, 30) is at height 0 in this world.
        Assert.Equal(New Vector3(1, 2, 0), SomeNativeCalls.getGroundPos(New Vector3(1, 2, 30)))
        Assert.Equal(p, calls.attachBlipToCoord(p).Position)
        Assert.True(calls.securePlayAnim(ped, "amb", "idle", 1))
        Assert.True(calls.isPlayingAnim(ped, "amb", "idle"))
        Assert.Same(StandIn.GameCamera, calls.game_camera())
        ped.Weapons.CurrentType = Weapon.Handgun_Glock
        ' The M4 gets its ammo while the Glock stays the current weapon.
        calls.addGunAmmoButDontChange(ped, Weapon.Rifle_M4, 50)
        Assert.Equal(50, ped.Weapons(Weapon.Rifle_M4).Ammo)
        Assert.Equal(Weapon.Handgun_Glock, ped.Weapons.CurrentType)
    End Sub
End Class
