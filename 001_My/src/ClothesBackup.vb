' Captures a ped's clothing so it can be put back later. getClothesInfo reads the drawable and
' texture values of components 0, 1, 2, 4, 5, 7 and 9, plus prop indices 0 to 8, into instance
' state. reloadClothesInfo writes that state back onto a ped. Both methods share the fields and
' the prop pointers, so getClothesInfo must run first; otherwise the component fields are still
' zero. Components 3, 6 and 8 are never stored, so they are left at the game's default after a
' reload.
Imports GTA
Imports GTA.Native

Public Class ClothesBackup
    ''' <summary>
    ''' pl_mvar fields hold drawable values and pl_tvar fields hold texture values, each ending in
    ''' its component number; the native Int32 results are narrowed into Short on assignment.
    ''' </summary>
    Private pl_mvar0 As Short
    Private pl_mvar1 As Short
    Private pl_mvar2 As Short
    Private pl_mvar4 As Short
    Private pl_mvar5 As Short
    Private pl_mvar7 As Short
    Private pl_mvar9 As Short
    Private pl_tvar0 As Short
    Private pl_tvar1 As Short
    Private pl_tvar2 As Short
    Private pl_tvar4 As Short
    Private pl_tvar5 As Short
    Private pl_tvar7 As Short
    Private pl_tvar9 As Short
    Private prop(9) As Pointer

    ''' <summary>
    ''' Each prop slot gets a native Int32 pointer for GET_CHAR_PROP_INDEX to write into.
    ''' reloadClothesInfo passes the values they hold back.
    ''' </summary>
    Sub New()
        For i As Short = 0 To 8 Step 1
            prop(i) = New Pointer(GetType(Int32))
        Next
    End Sub

    Sub getClothesInfo(ByVal p As Ped)
        pl_mvar0 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 0)
        pl_mvar1 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 1)
        pl_mvar2 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 2)
        pl_mvar4 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 4)
        pl_mvar5 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 5)
        pl_mvar7 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 7)
        pl_mvar9 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 9)

        pl_tvar0 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 0)
        pl_tvar1 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 1)
        pl_tvar2 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 2)
        pl_tvar4 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 4)
        pl_tvar5 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 5)
        pl_tvar7 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 7)
        pl_tvar9 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 9)

        ' Each prop index is written through its pointer rather than returned, so prop(i).Value
        ' keeps it until the next capture.
        For i As Short = 0 To 8 Step 1
            [Function].Call("GET_CHAR_PROP_INDEX", p, i, prop(i))
        Next
    End Sub

    Sub reloadClothesInfo(ByRef p As Ped)
        ' Resetting to defaults first gives every component without a stored pair a known state
        ' before the saved pairs are laid over it.
        [Function].Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", p)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 0, pl_mvar0, pl_tvar0)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 1, pl_mvar1, pl_tvar1)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 2, pl_mvar2, pl_tvar2)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 4, pl_mvar4, pl_tvar4)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 5, pl_mvar5, pl_tvar5)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 7, pl_mvar7, pl_tvar7)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 9, pl_mvar9, pl_tvar9)
        ' Props are cleared before being reapplied so that none from the current outfit stay
        ' alongside the restored indices.
        [Function].Call("CLEAR_ALL_CHAR_PROPS", p)
        For i As Short = 0 To 8 Step 1
            [Function].Call("SET_CHAR_PROP_INDEX", p, i, CInt(prop(i).Value))
        Next
    End Sub
End Class
