Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The races menu, creating, editing and deleting a race, and TRace's calls for its caller,
''' driven through part 1's Script with the stand-in's keys and world.
''' </summary>
Public Class RaceEditTests
    Inherits RaceGame

    ''' <summary>
    ''' Relative to the current folder and written with forward slashes, whereas Reload passes
    ''' ".\Scripts\TRace\"; both name the same races folder.
    ''' </summary>
    Private Const folder As String = "Scripts/TRace/"
    ' The editor's rows, top to bottom.
    Private Const rTest = 0, rSave = 1, rName = 2, rLaps = 3, rDrivers = 4, rTraffic = 5, rCops = 6, rGuns = 7, rDirect = 8, rDone = 14
    ''' <summary>
    ''' The editor row the test believes is selected: GoRow counts its own presses and never reads
    ''' the menu, so this value must match the menu each time the editor opens.
    ''' </summary>
    Private row As Integer

    ''' <summary>F8, Create Race (second to last row), then the mouse turns the camera to look straight down.</summary>
    Private Sub OpenEditor()
        ' Up from the list's first row wraps to Back, the last row, and a second Up reaches Create
        ' Race just above it.
        Press(TRaceScript.hkMenu, Keys.Up, Keys.Up, Keys.Return)
        row = rTest
        ' Lets the editor show before the mouse movement is fed in for one tick.
        Frame(2)
        StandIn.NewFrame() : StandIn.MouseMovement = New Vector2(0, 900) : script.RaiseTick()
        Frame()
    End Sub

    Private Sub GoRow(n As Integer)
        ' Presses once per row in the direction of n, with no wrapping, so going to rDone also
        ' passes every row between rDirect and rDone.
        Do While row <> n
            Press(If(row < n, Keys.Down, Keys.Up))
            row += If(row < n, 1, -1)
        Loop
    End Sub

    ''' <summary>A map waypoint at (x, y): the editor's camera jumps within 7 m of it.</summary>
    Private Sub Place(x As Single, y As Single)
        StandIn.SetWaypoint(New Vector3(x, y, 0))
        Frame()
    End Sub

    Private Sub Ctrl(key As Keys)
        ' Ctrl is held for this one press only, so Ctrl+S saves without Ctrl staying down
        ' afterwards.
        StandIn.KeysHeld.Add(Keys.ControlKey)
        Press(key)
        StandIn.KeysHeld.Remove(Keys.ControlKey)
    End Sub

    Private Sub HoldDown(key As Keys, frames As Integer)
        ' Counts frames, whereas RaceGame.Hold counts milliseconds; editor values such as a ramp's
        ' rotation change while the key is held.
        StandIn.KeysHeld.Add(key)
        Frame(frames)
        StandIn.KeysHeld.Remove(key)
    End Sub

    Private Function Ini(fileName As String, section As String, key As String) As String
        ' A missing key reads as an empty string.
        Return New CustomIniFile(Path.GetFullPath(folder & fileName)).ReadINI(key, section, "")
    End Function

    Private Sub WriteRace(fileName As String, name As String, Optional general As String = "")
        ' Writes two checkpoints, (0, 0, 0) and (50, 0, 0), with lines separated by vbLf; general
        ' adds lines such as num_players=1 to [general].
        File.WriteAllText(folder & fileName, "[general]" & vbLf & "name=" & name & vbLf & general & vbLf &
                          "[race_points]" & vbLf & "point_1=X:0 Y:0 Z:0" & vbLf & "point_2=X:50 Y:0 Z:0" & vbLf)
    End Sub

    ''' <summary>A new TRace over the races folder, as when the game starts with these files in it.</summary>
    Private Function Reload() As TRace
        ' A new TRace replaces the running one and reads the folder's files again.
        script.race = New TRace(".\Scripts\TRace\")
        Frame()
        Return script.race
    End Function

    <Fact>
    Public Sub RacesMenu_ListsEveryRaceFile_ThenCreateAndBack_AndBackCloses()
        WriteRace("race_1.ini", "Alpha")
        WriteRace("race_7.ini", "Beta")
        WriteRace("notes.ini", "Gamma")
        Reload()
        Press(TRaceScript.hkMenu)
        Dim rows = StandIn.Screen()
        Assert.Contains("Races list", rows)
        ' notes.ini uses the same format but is not listed, while race_1 and race_7 are; both sit
        ' above Create Race, which sits above the last Back.
        Assert.DoesNotContain("Gamma", rows)
        Assert.True(rows.IndexOf("Alpha") < rows.IndexOf("Create Race") AndAlso rows.IndexOf("Beta") < rows.IndexOf("Create Race"))
        Assert.True(rows.IndexOf("Create Race") < rows.LastIndexOf("Back"))

        Press(Keys.Back)
        Assert.DoesNotContain("Races list", Screen())
        ' Return on the first race opens its options; Up wraps to their last row, whose Return
        ' goes back to the list.
        Press(TRaceScript.hkMenu, Keys.Return)
        Assert.Contains("Race options", Screen())
        Press(Keys.Up, Keys.Return)
        Assert.Contains("Races list", Screen())
        ' Up from the list's first row wraps to Back, which closes the list.
        Press(Keys.Up, Keys.Return)
        Assert.DoesNotContain("Races list", Screen())
        OpenEditor()
        ' Back in the editor returns to the list.
        Press(Keys.Back)
        Assert.DoesNotContain("Create/Edit Race", Screen())
        Assert.Contains("Races list", Screen())
    End Sub

    <Fact>
    Public Sub Create_CameraCheckpointsRampAndSave_ThenDoneListsTheRace()
        OpenEditor()
        Dim cam = Game.CurrentCamera
        ' OpenEditor's mouse movement has turned the camera to look almost straight down.
        Assert.True(cam.Direction.Z < -0.99)
        Place(200, 0)
        Assert.InRange(cam.Position.DistanceTo2D(New Vector3(200, 0, 0)), 0, 7.01F)

        ' C adds a checkpoint at the camera's spot, here one near (200, 0).
        Press(Keys.C)
        Place(300, 0)
        ' After C at (300, 0) and then X, the last blip's position is kept; Delete then removes a
        ' checkpoint, and the save below holds only two points, the second at that kept position.
        Press(Keys.C, Keys.X)
        Dim copy = StandIn.Blips.Last().Position
        Press(Keys.Delete)
        Assert.Contains("Checkpoint removed...", Screen())

        Place(400, 0)
        ' R places a ramp, held Left and Prior turn it, and a move with the left mouse button held
        ' carries it to (500, 0).
        Press(Keys.R)
        HoldDown(Keys.Left, 4)
        HoldDown(Keys.Prior, 2)
        StandIn.KeysHeld.Add(Keys.LButton)
        Place(500, 0)
        StandIn.KeysHeld.Remove(Keys.LButton)
        Dim ramp = World.GetAllObjects(New Model("cj_boat_ramp")).Single()
        ' Left held for four frames and Prior for two give the rotation (1, 0, 2).
        Assert.Equal(New Vector3(1, 0, 2), ramp.Rotation)
        Assert.InRange(ramp.Position.DistanceTo2D(New Vector3(500, 0, 0)), 0, 7.01F)

        Ctrl(Keys.S)
        Assert.InRange(SomeNativeCalls.StringToVector3(Ini("race_1.ini", "race_points", "point_1"), Vector3.Zero).DistanceTo(New Vector3(200, 0, 0)), 0, 7.01F)
        Assert.InRange(copy.DistanceTo(SomeNativeCalls.StringToVector3(Ini("race_1.ini", "race_points", "point_2"), Vector3.Zero)), 0, 0.01F)
        Assert.Equal("", Ini("race_1.ini", "race_points", "point_3"))
        ' The ramp's Z rotation is saved as point_1_w and its X rotation as point_1_p.
        Assert.Equal("2", Ini("race_1.ini", "ramp_points", "point_1_w"))
        Assert.Equal("1", Ini("race_1.ini", "ramp_points", "point_1_p"))
        Assert.InRange(ramp.Position.DistanceTo(SomeNativeCalls.StringToVector3(Ini("race_1.ini", "ramp_points", "point_1"), Vector3.Zero)), 0, 0.01F)

        ' A later Save rewrites the same file.
        Place(600, 0)
        Press(Keys.C)
        GoRow(rSave)
        ' Enter on the Save row saves just as Ctrl+S does, and the folder still holds a single
        ' file.
        Press(Keys.Return)
        Assert.NotEqual("", Ini("race_1.ini", "race_points", "point_3"))
        Assert.Single(Directory.GetFiles(folder))
        ' R on the selected ramp adds no second entry, so one Del removes it.
        Place(800, 0)
        Press(Keys.R, Keys.R, Keys.Delete)
        Ctrl(Keys.S)
        Assert.Equal("", Ini("race_1.ini", "ramp_points", "point_2"))

        GoRow(rDone)
        ' Done closes the editor and returns to the list, where the race, saved with no name
        ' typed, shows as Race 1.
        Press(Keys.Return)
        Assert.Contains("Races list", Screen())
        Assert.Contains("Race 1", Screen())
        Assert.DoesNotContain("Create/Edit Race", Screen())
    End Sub

    <Fact>
    Public Sub Edit_BringsBackEveryTypedField_AndSaveRewritesItsOwnFile()
        OpenEditor()
        GoRow(rName)
        StandIn.KeysHeld.Add(Keys.ShiftKey)
        ' Shift gives "T!", then P is typed and removed by Back, so the name ends as "T!o 2".
        Press(Keys.T, Keys.D1)
        StandIn.KeysHeld.Remove(Keys.ShiftKey)
        Press(Keys.O, Keys.P, Keys.Back, Keys.Space, Keys.D2)
        GoRow(rLaps)
        ' After Back, A and the minus sign are not kept, so the laps read 3.
        Press(Keys.Back, Keys.A, Keys.OemMinus, Keys.D3)
        GoRow(rDrivers)
        Press(Keys.Back, Keys.D6)
        GoRow(rTraffic)
        ' Traffic density accepts the period, giving 0.5.
        Press(Keys.Back, Keys.D0, Keys.OemPeriod, Keys.D5)
        ' Return on each toggle row flips it: cops and guns become False and the direct route
        ' becomes True.
        For Each r In {rCops, rGuns, rDirect}
            GoRow(r)
            Press(Keys.Return)
        Next
        Place(100, 100)
        Press(Keys.C)
        Place(200, 100)
        Press(Keys.C)
        Place(300, 100)
        Press(Keys.R)
        ' Right held for three frames and Next for two turn the ramp, which reads (359.5, 0, 359)
        ' after the reload.
        HoldDown(Keys.Right, 3)
        HoldDown(Keys.Next, 2)
        GoRow(rSave)
        Press(Keys.Return)
        Dim saved = File.ReadAllText(folder & "race_1.ini")

        Reload()
        ' Return on the only race opens its options, and Down and Return then open the editor with
        ' the saved values.
        Press(TRaceScript.hkMenu, Keys.Return, Keys.Down, Keys.Return)
        Dim rows = StandIn.Screen()
        For Each s In {"Name: T!o 2", "Laps: 3", "Num. drivers: 6", "Traffic density: 0.5", "Wanted level: False", "Guns enabled: False", "Use direct route for AI: True"}
            Assert.Contains(s, rows)
        Next
        Assert.Equal(New Vector3(359.5F, 0, 359), World.GetAllObjects(New Model("cj_boat_ramp")).Last().Rotation)
        ' The editor opens again on its first row.
        row = rTest
        GoRow(rLaps)
        Press(Keys.Back, Keys.D4)
        GoRow(rSave)
        Press(Keys.Return)
        ' Only the laps line differs, and no second file appears.
        Assert.Equal(saved.Replace("laps=3", "laps=4"), File.ReadAllText(folder & "race_1.ini"))
        Assert.Single(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub Save_RefusedWithFewerThanTwoCheckpoints_OrANameInUse()
        WriteRace("race_1.ini", "Taken")
        Reload()
        OpenEditor()
        Place(100, 0)
        Press(Keys.C)
        Ctrl(Keys.S)
        ' With a single checkpoint the save is refused and no file is added.
        Assert.Contains("You need to add at least two checkpoints.", Screen())
        Assert.Single(Directory.GetFiles(folder))

        Place(200, 0)
        Press(Keys.C)
        GoRow(rName)
        StandIn.KeysHeld.Add(Keys.ShiftKey)
        Press(Keys.T)
        StandIn.KeysHeld.Remove(Keys.ShiftKey)
        ' The name typed is "Taken", which race_1.ini already uses, so Save is refused.
        Press(Keys.A, Keys.K, Keys.E, Keys.N)
        GoRow(rSave)
        Press(Keys.Return)
        Assert.Contains("This race name already exists, choose another one.", Screen())
        Assert.Single(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub Checkpoint_RefusedNearAnother_OrWhileATextRowIsSelected()
        OpenEditor()
        Place(100, 0)
        Press(Keys.C)
        Dim cam = Game.CurrentCamera.Position
        StandIn.GameKeysHeld.Add(GameKey.MoveLeft)
        Frame(8)
        ' Eight frames of MoveLeft move the camera 4 m, to two decimal places, and a new
        ' checkpoint 4 m from another is refused.
        Assert.Equal(4, cam.DistanceTo(Game.CurrentCamera.Position), 2)
        Press(Keys.C)
        Assert.Contains("You can't add a checkpoint here, too much close from another checkpoint.", Screen())
        ' Eight more frames move the camera further away before the Name row is selected.
        Frame(8)
        StandIn.GameKeysHeld.Remove(GameKey.MoveLeft)
        GoRow(rName)
        ' On the Name row, C types into the name instead, as "Name: c" shows.
        Press(Keys.C)
        Assert.Contains("Can't add checkpoint while editing Name, Laps or Num. Drivers.", Screen())
        Assert.Contains("Name: c", Screen())
        GoRow(rSave)
        Press(Keys.Return)
        Assert.Contains("You need to add at least two checkpoints.", Screen())
        ' On the Save row, C adds the second checkpoint and Return saves exactly two.
        Press(Keys.C, Keys.Return)
        Assert.Equal("", Ini("race_1.ini", "race_points", "point_3"))
        Assert.NotEqual("", Ini("race_1.ini", "race_points", "point_2"))
    End Sub

    <Fact>
    Public Sub Delete_EnterTwiceRemovesItsFileAndRow()
        WriteRace("race_1.ini", "Alpha")
        WriteRace("race_2.ini", "Beta")
        Reload()
        Press(TRaceScript.hkMenu)
        Dim rows = StandIn.Screen()
        ' The row below the first: whichever file the folder listed second.
        Dim second = If(rows.IndexOf("Alpha") < rows.IndexOf("Beta"), "Beta", "Alpha")
        Dim raceFile = folder & If(second = "Beta", "race_2.ini", "race_1.ini")
        ' Down selects the second race and Return opens its options; two Downs reach Delete, where
        ' the first Return only asks and the second deletes.
        Press(Keys.Down, Keys.Return, Keys.Down, Keys.Down, Keys.Return)
        Assert.Contains("Are you sure?", Screen())
        Assert.True(IO.File.Exists(raceFile))
        Press(Keys.Return)
        Assert.False(IO.File.Exists(raceFile))
        Assert.Single(Directory.GetFiles(folder))
        Assert.Contains("Races list", Screen())
        ' The list is rebuilt without the deleted race.
        Assert.DoesNotContain(second, Screen())
        Assert.Contains(If(second = "Beta", "Alpha", "Beta"), Screen())
    End Sub

    <Fact>
    Public Sub ShowMenu_OpensTheList_HideMenuClosesEveryMenu()
        Press(TRaceScript.hkMenu)
        ' hideMenu closes the list that the hotkey opened.
        script.race.hideMenu()
        Frame()
        Assert.DoesNotContain("Races list", Screen())
        OpenEditor()
        ' From the editor, showMenu swaps the editor for the list.
        script.race.showMenu()
        Frame()
        Assert.Contains("Races list", Screen())
        Assert.DoesNotContain("Create/Edit Race", Screen())
        ' With no races in the folder, the list's first row is Create Race.
        Press(Keys.Return)
        Assert.Contains("Create/Edit Race", Screen())
        script.race.hideMenu()
        Frame()
        Assert.DoesNotContain("Create/Edit Race", Screen())
        Assert.DoesNotContain("Races list", Screen())
        ' Opening the list again after editing leaves the player where it stands.
        Dim here As New Vector3(300, 0, 0)
        Game.LocalPlayer.Character.Position = here
        script.race.showMenu()
        Assert.Equal(here, Game.LocalPlayer.Character.Position)
    End Sub

    <Fact>
    Public Sub Vehicles_AddRemoveAndClear_ChangeTheVehiclesMenu()
        WriteRace("race_1.ini", "Solo", "num_players=1")
        Dim race = Reload()
        ' removeVehicle takes the model's hash, leaving only Kart.
        race.addVehicle("Infernus", New Model("infernus"))
        race.addVehicle("Kart", New Model("kart"))
        race.removeVehicle(New Model("infernus").Hash)
        ' The first Return opens the race's options, and the second picks Race, which opens the
        ' Vehicles menu.
        Press(TRaceScript.hkMenu, Keys.Return, Keys.Return)
        Frame() ' Menuz skips drawing on its first frame 1.5 s after a Hide (here addVehicle's).
        Assert.Contains("Vehicles", Screen())
        Assert.Contains("Kart", Screen())
        Assert.DoesNotContain("Infernus", Screen())
        ' Back from Vehicles returns to the list.
        Press(Keys.Back)
        Assert.DoesNotContain("Vehicles", Screen())
        Assert.Contains("Races list", Screen())

        race.clearVehicles()
        OpenEditor()
        Press(Keys.Return)
        ' With every vehicle cleared, Return on the Test row is refused.
        Assert.Contains("You need at least one car configured to run a test.", Screen())
    End Sub

    <Fact>
    Public Sub SetForceDirectRoute_ForcesItOnEveryLoadedRace()
        WriteRace("race_1.ini", "Alpha", "directRoute=0")
        WriteRace("race_2.ini", "Beta", "directRoute=0")
        Dim race = Reload()
        Try
            ' While the direct route is forced, each race below is opened in the editor and saved
            ' with Return on the Save row.
            race.setForceDirectRoute(True)
            For i = 0 To 1
                Press(TRaceScript.hkMenu)
                If i = 1 Then Press(Keys.Down)
                ' Return opens the options, Down and Return open the editor, and Down and Return
                ' save.
                Press(Keys.Return, Keys.Down, Keys.Return, Keys.Down, Keys.Return)
            Next
        Finally
            ' Reset in Finally so that a failing step still turns the force off.
            race.setForceDirectRoute(False)
        End Try
        ' The forced value is saved as True, replacing the 0 written in the file.
        Assert.Equal("True", Ini("race_1.ini", "general", "directRoute"))
        Assert.Equal("True", Ini("race_2.ini", "general", "directRoute"))
    End Sub
End Class
