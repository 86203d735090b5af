' Stand-in for the script hook's loader and loop (what ScriptHookDotNet does inside the game). Run in a
' game folder, it loads every Scripts\*.net.dll, creates each GTA.Script subclass, and runs the frames
' (about every 30 ms): Tick on each script whose Interval has elapsed, then PerFrameDrawing. Commands on
' stdin, one a line, are carried out between frames: key K, down K, up K, gamekey G ms, mouse dx dy,
' wait ms, waypoint x y z, goto x y z, car MODEL, screen, quit (see the README).
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA

Module Host
    Private ReadOnly scripts As New List(Of Script)
    Private ReadOnly lastTick As New Dictionary(Of Script, Date)
    Private ReadOnly gameKeysUntil As New Dictionary(Of GameKey, Date)
    Private ReadOnly g As New GTA.Graphics
    Private mouse As Vector2?

    Sub Main()
        For Each f In Directory.GetFiles("Scripts", "*.net.dll")
            Try
                For Each t In Assembly.LoadFrom(f).GetTypes()
                    If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then
                        Safely(Sub() scripts.Add(CType(Activator.CreateInstance(t), Script)))
                    End If
                Next
            Catch ex As Exception
                Console.Error.WriteLine(f & ": " & ex.ToString())
            End Try
        Next
        For Each s In scripts
            lastTick(s) = Date.MinValue
        Next
        ' The stand-in world is not thread-safe: stdin is read here, the commands run on the loop's thread.
        Dim commands As New BlockingCollection(Of String)
        Dim reader As New Threading.Thread(
            Sub()
                Dim line = Console.ReadLine()
                Do While line IsNot Nothing
                    commands.Add(line)
                    line = Console.ReadLine()
                Loop
                commands.Add("quit")
            End Sub) With {.IsBackground = True}
        reader.Start()
        Dim waitUntil = Date.MinValue
        Do
            Dim pressed As Keys? = Nothing
            Dim line As String = Nothing
            If Now >= waitUntil AndAlso commands.TryTake(line) Then
                Dim a = line.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If a.Length > 0 AndAlso a(0).ToLowerInvariant() = "quit" Then Exit Do
                Try
                    If a.Length > 0 Then pressed = Run(a, waitUntil)
                Catch ex As Exception
                    Console.Error.WriteLine(line & ": " & ex.Message)
                End Try
            End If
            Frame()
            If pressed.HasValue Then StandIn.KeysHeld.Remove(pressed.Value)
            Threading.Thread.Sleep(30)
        Loop
    End Sub

    ''' <summary>Carries out one command; returns a key pressed only for this frame.</summary>
    Private Function Run(a As String(), ByRef waitUntil As Date) As Keys?
        Dim ch = Game.LocalPlayer.Character
        Select Case a(0).ToLowerInvariant()
            Case "key"
                Dim k = ParseKey(a(1))
                Dim added = StandIn.KeysHeld.Add(k)
                For Each s In scripts
                    Safely(Sub() s.RaiseKeyDown(k))
                Next
                If added Then Return k
            Case "down"
                StandIn.KeysHeld.Add(ParseKey(a(1)))
            Case "up"
                StandIn.KeysHeld.Remove(ParseKey(a(1)))
            Case "gamekey"
                Dim gk = CType([Enum].Parse(GetType(GameKey), a(1), True), GameKey)
                StandIn.GameKeysHeld.Add(gk)
                gameKeysUntil(gk) = Now.AddMilliseconds(Integer.Parse(a(2)))
            Case "mouse"
                mouse = New Vector2(Num(a(1)), Num(a(2)))
            Case "wait"
                waitUntil = Now.AddMilliseconds(Integer.Parse(a(1)))
            Case "waypoint"
                StandIn.SetWaypoint(New Vector3(Num(a(1)), Num(a(2)), Num(a(3))))
            Case "goto"
                Dim p As New Vector3(Num(a(1)), Num(a(2)), Num(a(3)))
                If ch.CurrentVehicle IsNot Nothing Then ch.CurrentVehicle.Position = p Else ch.Position = p
            Case "car"
                ch.WarpIntoVehicle(World.CreateVehicle(New Model(a(1)), ch.Position + New Vector3(3, 0, 0)), VehicleSeat.Driver)
            Case "screen"
                For Each l In StandIn.Screen()
                    Console.WriteLine(l)
                Next
                Console.WriteLine("--")
            Case Else
                Console.Error.WriteLine("unknown command: " & a(0))
        End Select
        Return Nothing
    End Function

    Private Sub Frame()
        StandIn.NewFrame()
        If mouse.HasValue Then StandIn.MouseMovement = mouse.Value
        mouse = Nothing
        For Each s In scripts
            If (Now - lastTick(s)).TotalMilliseconds >= s.Interval Then
                lastTick(s) = Now
                Safely(AddressOf s.RaiseTick)
            End If
        Next
        For Each s In scripts
            Safely(Sub() s.RaisePerFrameDrawing(g))
        Next
        For Each gk In gameKeysUntil.Keys.ToList()
            If Now >= gameKeysUntil(gk) Then StandIn.GameKeysHeld.Remove(gk) : gameKeysUntil.Remove(gk)
        Next
    End Sub

    Private Function ParseKey(s As String) As Keys
        Return CType([Enum].Parse(GetType(Keys), s, True), Keys)
    End Function

    Private Function Num(s As String) As Single
        Return Single.Parse(s, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>An exception from a script is printed to stderr and the game goes on.</summary>
    Private Sub Safely(a As Action)
        Try
            a()
        Catch ex As Exception
            Console.Error.WriteLine(If(ex.InnerException, ex).ToString())
        End Try
    End Sub
End Module
