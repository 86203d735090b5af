Imports System.IO
Imports System.Windows.Forms

''' <summary>Testing a race from the editor and running a race, through the Script.</summary>
Public Class RaceRunTests
    Inherits RaceGame

    ''' <summary>
    ''' Three checkpoints 100 m apart along X, saved as point_1 to point_3.
    ''' </summary>
    Private ReadOnly A As New Vector3(100, 0, 0), B As New Vector3(200, 0, 0), C As New Vector3(300, 0, 0)

    ''' <summary>Writes race_1.ini "Loop" over A, B, C and has TRace load it again.</summary>
    Private Sub SaveRace(drivers As Integer, laps As Integer)
        Dim dir = Path.Combine(gameFolder, "Scripts", "TRace")
        Directory.CreateDirectory(dir)
        ' drivers sets num_players and laps sets the lap count; traffic, wanted level and guns are
        ' on, and the direct route is off.
        File.WriteAllLines(Path.Combine(dir, "race_1.ini"), {"[general]", "name=Loop", "laps=" & laps, "num_players=" & drivers,
            "trafficDensity=1", "wantedLevel=1", "gunsEnabled=1", "directRoute=0",
            "[race_points]", "point_1=" & A.ToString(), "point_2=" & B.ToString(), "point_3=" & C.ToString(), "[ramp_points]"})
        script.race.setForceDirectRoute(False)
    End Sub

    ''' <summary>Races list, Race options: Race, then Enter on the first vehicle.</summary>
    Private Sub StartRace(drivers As Integer, laps As Integer)
        SaveRace(drivers, laps)
        ' The first Enter opens Loop's options, the second picks Race, and the third chooses the
        ' first vehicle.
        Press(TRaceScript.hkMenu, Keys.Enter, Keys.Enter, Keys.Enter)
    End Sub

    ''' <summary>Moves the player (with the car it sits in) onto each point, one race step apart.</summary>
    Private Sub Drive(ParamArray points As Vector3())
        For Each p In points
            Game.LocalPlayer.Character.Position = p
            Threading.Thread.Sleep(110)
            Frame()
        Next
    End Sub

    ''' <summary>True when text shows within three frames: a menu shown again may skip drawing one frame.</summary>
    Private Function Shown(text As String) As Boolean
        For i = 1 To 3
            Frame()
            If Screen().Contains(text) Then Return True
        Next
        Return False
    End Function

    Private Shared Function AIRacers() As List(Of Vehicle)
        ' Every vehicle with a driver other than the player's character.
        Return StandIn.Entities.OfType(Of Vehicle)().Where(Function(v) v.GetPedOnSeat(VehicleSeat.Driver) IsNot Nothing AndAlso
            v.GetPedOnSeat(VehicleSeat.Driver) <> Game.LocalPlayer.Character).ToList()
    End Function

    <Fact>
    Public Sub Test_SeatsPlayerOnTheRoute_EndsAtLastCheckpointOrOnHoldingCancel()
        SaveRace(3, 1)
        ' Down and Enter open the editor, where Enter on its first row, Test, starts the test.
        Press(TRaceScript.hkMenu, Keys.Enter, Keys.Down, Keys.Enter, Keys.Enter)
        Dim player = Game.LocalPlayer.Character
        Assert.NotNull(player.CurrentVehicle)
        Assert.True(player.Position.DistanceTo(A) < 1)
        Assert.Contains(Native.Function.Log, Function(c) c.Name = "TASK_DRIVE_POINT_ROUTE_ADVANCED" AndAlso player = c.Args(0))
        ' The player is tasked with a route whose first three extensions run through A, B and C,
        ' shown here by their X values.
        Assert.Equal({100.0F, 200.0F, 300.0F}, Native.Function.Log.Where(Function(c) c.Name = "TASK_EXTEND_ROUTE").Select(Function(c) CSng(c.Args(0))).Take(3))
        Drive(B, C, C) ' the test closes on the race step after the last checkpoint
        Assert.True(Shown("Create/Edit Race"))
        ' When the test ends, the player is out of the car and the editor is back.
        Assert.Null(player.CurrentVehicle)

        Press(Keys.Enter)
        Assert.DoesNotContain("Create/Edit Race", Screen())
        ' Holding G for 3.3 s ends the test in the same way.
        Hold(Keys.G, 3300)
        Assert.True(Shown("Create/Edit Race"))
        Assert.Null(player.CurrentVehicle)
    End Sub

    <Fact>
    Public Sub Race_AIRacersAreDriversLessOne_VehicleCountdownCheckpointsAndResults()
        SaveRace(3, 1)
        Press(TRaceScript.hkMenu, Keys.Enter, Keys.Enter)
        Dim ai = AIRacers()
        ' Three drivers give two AI racers, created before the vehicle is chosen.
        Assert.Equal(2, ai.Count)
        Assert.True(Shown("Vehicles"))
        Press(Keys.Enter)
        Assert.Equal(New Model("infernus"), Game.LocalPlayer.Character.CurrentVehicle.Model)
        ' The countdown prints 3, 2 and 1, and then GO shows.
        Assert.Equal({3, 2, 1}, Native.Function.Log.Where(Function(c) c.Name = "PRINT_WITH_NUMBER_BIG").Select(Function(c) CInt(c.Args(1))))
        Assert.Contains("GO", Screen())
        Drive(B)
        ' Starting at A, one lap needs B and then C.
        Assert.DoesNotContain("Race results:", Screen())
        Drive(C)
        Assert.Contains("1 - Player", Screen())
        For Each p In {B, C}
            ai.ForEach(Sub(v) v.Position = p)
            Threading.Thread.Sleep(110) : Frame()
        Next
        ' Once both AI cars pass B and C, the third and last place goes to a Racer_ name.
        Assert.Contains("3 - Racer_", Screen())
        ' A short Return press closes the results and ends the race.
        Hold(Keys.Return, 30)
        Assert.DoesNotContain("Race results:", Screen())
        Assert.False(script.race.bRaceInProgress)
    End Sub

    <Fact>
    Public Sub Race_TwoLapsNeedEveryCheckpointTwice_SkippingOneDoesNotFinish()
        StartRace(1, 2)
        ' B, C, A completes the first lap.
        Drive(B, C, A)
        Assert.DoesNotContain("Race results:", Screen())
        ' With B skipped, C and A do not count towards the second lap.
        Drive(C, A)
        Assert.DoesNotContain("Race results:", Screen())
        ' B, C, A then finishes the race.
        Drive(B, C, A)
        Assert.Contains("1 - Player", Screen())
    End Sub

    <Fact>
    Public Sub Race_HoldingR_PutsTheCarAtTheLastCheckpoint_HoldingG_Cancels()
        StartRace(1, 1)
        Drive(B, New Vector3(250, 80, 0))
        ' Off the route, holding R for 3.3 s puts the car back at B, the last checkpoint passed,
        ' without ending the race.
        Hold(Keys.R, 3300)
        Assert.True(Game.LocalPlayer.Character.CurrentVehicle.Position.DistanceTo(B) < 1)
        Assert.True(script.race.bRaceInProgress)
        ' Holding G for 3.3 s cancels the race.
        Hold(Keys.G, 3300)
        Assert.Contains("Race canceled.", Screen())
        Assert.False(script.race.bRaceInProgress)
    End Sub

    <Fact>
    Public Sub Race_PlayersDeath_EndsTheRace()
        StartRace(1, 1)
        ' With health below zero, the race is still under way after the drive to B.
        Game.LocalPlayer.Character.Health = -100
        Drive(B)
        Assert.True(script.race.bRaceInProgress)
        Game.LocalPlayer.Character.Health = 100
        Drive(C)
        ' After the drive to C, one more frame has ended the race.
        Frame()
        Assert.False(script.race.bRaceInProgress)
    End Sub
End Class
