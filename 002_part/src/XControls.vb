''' <summary>
''' Reads a game pad through the game's natives. Button numbers follow the game's pad numbering
''' (the same one Menuz uses: DPAD_UP 8, A 16, B 17). Stick axes run from -128 to 127; Y is
''' negative when a stick is pushed forward.
''' </summary>
Public Class XControls
    Public ReadOnly BUTTON_BUMPER_LEFT As Integer = 4
    Public ReadOnly BUTTON_TRIGGER_LEFT As Integer = 5
    Public ReadOnly BUTTON_BUMPER_RIGHT As Integer = 6
    Public ReadOnly BUTTON_TRIGGER_RIGHT As Integer = 7
    Public ReadOnly BUTTON_LEFT_SHOULDER As Integer = 4
    Public ReadOnly BUTTON_RIGHT_SHOULDER As Integer = 6
    Public ReadOnly BUTTON_X As Integer = 14
    Public ReadOnly BUTTON_Y As Integer = 15
    Public ReadOnly BUTTON_A As Integer = 16
    Public ReadOnly BUTTON_B As Integer = 17
    Public ReadOnly BUTTON_STICK_LEFT As Integer = 18
    Public ReadOnly BUTTON_STICK_RIGHT As Integer = 19

    ''' <summary>
    ''' Stick positions read by the last UpdateAnalogueSticksData call.
    ''' </summary>
    Public leftSitck As System.Drawing.Point
    Public rightStick As System.Drawing.Point

    Public Function usingController() As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function

    Public Function isButtonDown(ByVal button As Integer, ByVal pad As Integer) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", pad, button)
    End Function

    Public Sub UpdateAnalogueSticksData(ByVal pad As Integer)
        Dim lx As New GTA.Native.Pointer(GetType(Integer))
        Dim ly As New GTA.Native.Pointer(GetType(Integer))
        Dim rx As New GTA.Native.Pointer(GetType(Integer))
        Dim ry As New GTA.Native.Pointer(GetType(Integer))
        GTA.Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", pad, lx, ly, rx, ry)
        leftSitck = New System.Drawing.Point(lx.Value, ly.Value)
        rightStick = New System.Drawing.Point(rx.Value, ry.Value)
    End Sub
End Class
