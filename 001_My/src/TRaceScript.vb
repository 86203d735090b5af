''' <summary>
''' The start: the script hook creates this Script, which sets TRace going over the races folder.
''' </summary>
Public Class TRaceScript
    Inherits GTA.Script

    Public Const hkMenu As System.Windows.Forms.Keys = System.Windows.Forms.Keys.F8
    Public race As TRace

    Public Sub New()
        Interval = 10
        race = New TRace(".\Scripts\TRace\")
        race.addVehicle("Infernus", New GTA.Model("infernus"))
        race.addVehicle("Turismo", New GTA.Model("turismo"))
        race.addVehicle("Banshee", New GTA.Model("banshee"))
        race.addVehicle("Sultan RS", New GTA.Model("sultanrs"))
        AddHandler Tick, Sub() race.tick()
        AddHandler KeyDown, Sub(sender, e) If e.Key = hkMenu Then race.showMenu() Else race.keyDown(e.Key)
        AddHandler PerFrameDrawing, Sub(sender, e) race.graphicsEvent(e.Graphics)
    End Sub
End Class
