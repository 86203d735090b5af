''' <summary>
''' Pressing the menu hotkey must bring up the races list with its Create Race and Back rows.
''' </summary>
Public Class ScriptTests
    Inherits RaceGame

    <Fact>
    Public Sub Hotkey_OpensRacesList()
        Press(TRaceScript.hkMenu)
        Assert.Contains("Races list", Screen())
        Assert.Contains("Create Race", Screen())
        Assert.Contains("Back", Screen())
    End Sub
End Class
