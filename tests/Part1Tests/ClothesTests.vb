''' <summary>
''' Checks that a ClothesBackup taken with getClothesInfo brings back, through reloadClothesInfo,
''' the ped's drawable and texture for components 1 and 9 and its slot 0 prop, all of which are
''' changed after the backup.
''' </summary>
Public Class ClothesTests
    Inherits TestGame

    Private Sub Wear(p As Ped, component As Integer, drawable As Integer, texture As Integer)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, component, drawable, texture)
    End Sub

    <Fact>
    Public Sub Reload_PutsTheSavedVariationsAndPropsBack()
        Dim p = Game.LocalPlayer.Character
        Wear(p, 1, 2, 1)
        Wear(p, 9, 1, 2)
        SomeNativeCalls.setCharPropIndex(p, 0, 3)
        Dim backup As New ClothesBackup()
        backup.getClothesInfo(p)
        Wear(p, 1, 0, 0)
        Wear(p, 9, 0, 0)
        SomeNativeCalls.setCharPropIndex(p, 0, 1)
        SomeNativeCalls.setCharPropIndex(p, 2, 4)
        backup.reloadClothesInfo(p)
        Assert.Equal({2, 1, 1, 2}, {SomeNativeCalls.getCharDrawableVariation(p, 1), SomeNativeCalls.getCharTextureVar(p, 1), SomeNativeCalls.getCharDrawableVariation(p, 9), SomeNativeCalls.getCharTextureVar(p, 9)})
        Dim slot2 As New Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_CHAR_PROP_INDEX", p, 2, slot2)
        Assert.Equal({3, -1}, {SomeNativeCalls.getCharPropIndex(p, 0), CInt(slot2.Value)})
    End Sub
End Class
