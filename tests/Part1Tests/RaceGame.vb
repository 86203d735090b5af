Imports System.Windows.Forms

''' <summary>
''' A game with part 1's Script running, driven the way the script hook drives it: frames (Tick then
''' PerFrameDrawing) and key presses.
''' </summary>
Public MustInherit Class RaceGame
    Inherits TestGame

    Protected ReadOnly script As TRaceScript
    Private ReadOnly g As New GTA.Graphics

    Protected Sub New()
        ' TRace keeps the race under way in a Shared field: each test starts with none, as a new game does.
        GetType(TRace).GetField("RE_editRace", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        script = CType(Activator.CreateInstance(GetType(TRaceScript)), TRaceScript)
        Frame()
    End Sub

    Protected Sub Frame(Optional n As Integer = 1)
        For i = 1 To n
            StandIn.NewFrame()
            script.RaiseTick()
            script.RaisePerFrameDrawing(g)
        Next
    End Sub

    Protected Sub Press(ParamArray keys As Keys())
        For Each k In keys
            script.RaiseKeyDown(k)
            Frame()
        Next
    End Sub

    ''' <summary>Holds a key down for ms milliseconds, frame after frame.</summary>
    Protected Sub Hold(key As Keys, ms As Integer)
        StandIn.KeysHeld.Add(key)
        Dim until = Now.AddMilliseconds(ms)
        Do While Now < until
            Frame()
            Threading.Thread.Sleep(10)
        Loop
        StandIn.KeysHeld.Remove(key)
        Frame()
    End Sub

    Protected Function Screen() As String
        Return String.Join(vbLf, StandIn.Screen())
    End Function
End Class
