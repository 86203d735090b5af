Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Checks Menuz from outside: finding and editing items, key and pad navigation, typed input and
''' what each tick draws.
''' </summary>
Public Class MenuzTests
    Inherits TestGame

    ''' <summary>
    ''' Uses each name as both key and shown text, then shows the menu, so every test starts with
    ''' the first row selected.
    ''' </summary>
    Private Function ShownMenu(ParamArray names As String()) As Menuz
        Dim m As New Menuz("Title")
        m.startUp(1, 1)
        For Each n In names
            m.addItem(n, n, "", "")
        Next
        m.Show()
        Return m
    End Function

    <Fact>
    Public Sub Items_AreFoundUpdatedAndRemoved()
        Dim m = ShownMenu("a", "b", "c")
        m.updateDescription("b", "B") : m.updateAdditionalDescription("b", "+") : m.updateAdditionalDescription2("b", "2")
        Dim b = m.findItem("b")
        Assert.Equal({"B", "+", "2"}, {b.description, b.descriptionAdd, b.descriptionAdd2})
        Assert.Null(m.findItem("x"))
        m.remove("a")
        ' After "a" is removed, "b" sits at index 0 and "c" at 1, so remove without a name drops
        ' the selected "c".
        m.index = 1
        m.remove()
        Assert.Same(b, m.items.Single())
        Assert.Same(b, m.actualItem())
    End Sub

    <Fact>
    Public Sub Keydown_MovesWrapsAroundAndEnterReturnsTrue()
        Dim m = ShownMenu("a", "b", "c")
        ' Down returns False and moves 0 to 1. Two more presses pass 2 and wrap to 0, and Up from
        ' 0 wraps to the last row, 2. Once the menu is hidden, keys move nothing.
        Assert.False(m.keydown(Keys.Down))
        Assert.Equal(1S, m.index)
        m.keydown(Keys.Down) : m.keydown(Keys.Down)
        Assert.Equal(0S, m.index)
        m.keydown(Keys.Up)
        Assert.Equal(2S, m.index)
        Assert.True(m.keydown(Keys.Return))
        Assert.Equal(2S, m.index)
        m.Hide()
        Assert.False(m.keydown(Keys.Down))
        Assert.Equal(2S, m.index)
    End Sub

    <Fact>
    Public Sub MainTick_PadMovesEntersAndBacksOut()
        Dim m = ShownMenu("a", "b")
        StandIn.UsingController = True
        ' With a controller, pad code 11 moves down, 16 makes main_tick return True, and 17 sets
        ' bBBackPressed and switches the menu off.
        StandIn.PadJustPressed.Add(11)
        Assert.False(m.main_tick())
        Assert.Equal(1S, m.index)
        StandIn.NewFrame() : StandIn.PadJustPressed.Add(16)
        Assert.True(m.main_tick())
        StandIn.NewFrame() : StandIn.PadJustPressed.Add(17)
        m.main_tick()
        Assert.True(m.bBBackPressed)
        Assert.False(m.bMenuON)
    End Sub

    <Fact>
    Public Sub KeyInput_TypesLettersShiftSymbolsAndBack()
        Dim m = ShownMenu("name")
        ' Plain keys type "a", "1", a space and "-". With Shift held, B gives "B" and D1 gives
        ' "!". Shift, Up and Back add nothing, and Back drops the last character.
        For Each k In {Keys.A, Keys.D1, Keys.Space, Keys.OemMinus}
            m.getKeyInput(k)
        Next
        StandIn.KeysHeld.Add(Keys.ShiftKey)
        m.getKeyInput(Keys.B) : m.getKeyInput(Keys.D1) : m.getKeyInput(Keys.ShiftKey)
        StandIn.KeysHeld.Clear()
        Assert.Equal("a1 -B!", m.getKeyInput(Keys.Up))
        Assert.Equal("a1 -B", m.getKeyInput(Keys.Back))
    End Sub

    <Fact>
    Public Sub NumberInput_TakesOnlyWhatTheNumberAllows()
        Dim m = ShownMenu("laps")
        ' With the flag True, the minus, the letter and the period are dropped while NumPad5
        ' counts, giving "15". Without it, Subtract starts "-3". The double version keeps both
        ' minus and period: "-2.5".
        For Each k In {Keys.OemMinus, Keys.D1, Keys.A, Keys.OemPeriod, Keys.NumPad5}
            m.getKeyInputInteger(k, True)
        Next
        Assert.Equal("15", m.actualItem().descriptionAdd)
        Assert.Equal("1", m.getKeyInputInteger(Keys.Back))
        m.actualItem().descriptionAdd = ""
        m.getKeyInputInteger(Keys.Subtract)
        Assert.Equal("-3", m.getKeyInputInteger(Keys.D3))
        m.actualItem().descriptionAdd = ""
        For Each k In {Keys.OemMinus, Keys.D2, Keys.A, Keys.OemPeriod, Keys.D5}
            m.getKeyInputDouble(k)
        Next
        Assert.Equal("-2.5", m.actualItem().descriptionAdd)
    End Sub

    <Fact>
    Public Sub MainTick_DrawsTitleAndRowsOnlyWhileShown()
        Dim m = ShownMenu("First", "Second")
        m.updateAdditionalDescription("Second", ": 3")
        StandIn.NewFrame()
        m.main_tick()
        ' Each row's additional description is appended to its text, which gives "Second: 3".
        Assert.Equal({"Title", "First", "Second: 3"}, StandIn.Screen().Distinct())
        m.textBorderColor = Drawing.Color.Red
        m.useBorderInsteadOfShadow(True)
        m.main_tick()
        Assert.Contains(Native.Function.Log, Function(c) c.Name = "SET_TEXT_EDGE" AndAlso c.Args.SequenceEqual({1, 255, 0, 0, 255}))
        m.Hide()
        StandIn.NewFrame()
        m.main_tick()
        Assert.Empty(StandIn.Screen())
    End Sub

    <Fact>
    Public Sub Tick_DrawsTheSelectedRowsPicture()
        File.WriteAllBytes("car.png", {1, 2, 3})
        Dim m = ShownMenu("plain")
        m.addItem("pic", "pic", "", "", "car.png")
        Dim g As New GTA.Graphics
        ' The plain row is selected first, so no sprite appears until Down selects the picture
        ' row, whose file bytes are then drawn.
        m.Tick(g)
        Assert.Empty(StandIn.SpritesDrawn)
        m.keydown(Keys.Down)
        m.Tick(g)
        Assert.Equal({1, 2, 3}, StandIn.SpritesDrawn.Single().Data)
    End Sub

    <Fact>
    Public Sub PhoneScripts_StopOnShowAndRestartAfterHide()
        Dim m = ShownMenu("a")
        Assert.DoesNotContain("spcellphone", StandIn.RunningScripts)
        m.Hide()
        m.main_tick()
        Assert.DoesNotContain("spcellphone", StandIn.RunningScripts)
        ' Hiding alone doesn't restart the phone scripts; only a tick after more than two seconds
        ' brings both back.
        Threading.Thread.Sleep(2100)
        m.main_tick()
        Assert.Contains("spcellphone", StandIn.RunningScripts)
        Assert.Contains("spcellphonemain", StandIn.RunningScripts)
    End Sub
End Class
