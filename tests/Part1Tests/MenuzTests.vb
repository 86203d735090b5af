Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Drives one Menuz instance through its public calls and checks the results on the StandIn screen,
''' in the native call log, in the running scripts and in the sprites drawn. ShowWith adds one row
''' per name, with the name plus ": " as the row's description, and then calls startUp and Show.
''' Every test that uses it therefore starts with the menu shown and the first row selected. Rows
''' added before ShowWith come ahead of its rows. Enter and main_tick act differently once Hide has
''' been called.
''' </summary>
Public Class MenuzTests
    Inherits TestGame

    Private ReadOnly menu As New Menuz("Title")

    Private Sub ShowWith(ParamArray names As String())
        For Each n In names
            menu.addItem(n, n & ": ", "", "")
        Next
        menu.startUp(1, 1)
        menu.Show()
    End Sub

    <Fact>
    Public Sub Items_AreAddedFoundUpdatedAndRemoved()
        ShowWith("a", "b", "c")
        Assert.Equal(3, menu.count())
        menu.updateDescription("b", "B: ")
        menu.updateAdditionalDescription("b", "x")
        ' An empty name updates the selected row, here a, which actualItem then returns.
        menu.updateAdditionalDescription2("", "first")
        Assert.Equal({"B: ", "x"}, {menu.findItem("b").description, menu.findItem("b").descriptionAdd})
        Assert.Equal("first", menu.actualItem().descriptionAdd2)
        menu.remove("b")
        Assert.Null(menu.findItem("b"))
        ' With no name, remove drops the selected row: from a and c it removes a.
        menu.remove()
        Assert.Equal({"c"}, menu.items.Select(Function(i) i.name))
        menu.addItem("d", "d: ", "", "")
        menu.index = 1
        ' Removing d, the last and selected row of c and d, moves the selection back onto c.
        menu.remove()
        Assert.Equal("c", menu.actualItem().name)
    End Sub

    <Fact>
    Public Sub Keydown_UpAndDownMoveAndWrap_EnterReturnsTrue()
        ShowWith("a", "b", "c")
        ' Up from the first of three rows returns False and wraps to index 2; Down from 2 wraps
        ' back to 0.
        Assert.False(menu.keydown(Keys.Up))
        Assert.Equal(2S, menu.index)
        menu.keydown(Keys.Down)
        Assert.Equal(0S, menu.index)
        menu.keydown(Keys.Down)
        Assert.Equal(1S, menu.index)
        Assert.True(menu.keydown(Keys.Enter))
        menu.Hide()
        Assert.False(menu.keydown(Keys.Enter))
    End Sub

    <Fact>
    Public Sub KeyInput_EditsTheSelectedRowsText()
        ShowWith("name", "laps", "speed")
        ' Up types nothing, so this loop leaves the text as "a1 -".
        For Each k In {Keys.A, Keys.D1, Keys.Space, Keys.Up, Keys.OemMinus}
            menu.getKeyInput(k)
        Next
        ' With Shift held, B types "B" and D1 types "!"; OemMinus types a third character, which
        ' Back then removes, giving "a1 -B!".
        StandIn.KeysHeld.Add(Keys.ShiftKey)
        For Each k In {Keys.B, Keys.D1, Keys.OemMinus}
            menu.getKeyInput(k)
        Next
        StandIn.KeysHeld.Clear()
        Assert.Equal("a1 -B!", menu.getKeyInput(Keys.Back))
        menu.keydown(Keys.Down)
        ' On the integer row A is ignored and NumPad keys type digits, so once Back drops the 7
        ' the text is "-42".
        For Each k In {Keys.OemMinus, Keys.D4, Keys.A, Keys.NumPad2, Keys.D7, Keys.Back}
            menu.getKeyInputInteger(k)
        Next
        Assert.Equal("-42", menu.actualItem().descriptionAdd)
        ' With True as its second argument, Subtract leaves the text unchanged and the call
        ' returns it.
        Assert.Equal("-42", menu.getKeyInputInteger(Keys.Subtract, True))
        menu.keydown(Keys.Down)
        ' The double row accepts Subtract and OemPeriod but not X, so the text becomes "-1.5".
        For Each k In {Keys.Subtract, Keys.D1, Keys.OemPeriod, Keys.D5, Keys.X}
            menu.getKeyInputDouble(k)
        Next
        Assert.Equal("-1.5", menu.actualItem().descriptionAdd)
    End Sub

    <Fact>
    Public Sub MainTick_DrawsTheTitleAndTheRows()
        ShowWith("a", "b")
        menu.updateAdditionalDescription("b", "42")
        StandIn.NewFrame()
        menu.main_tick()
        Assert.Contains("Title", StandIn.Screen())
        Assert.Contains("a: ", StandIn.Screen())
        Assert.Contains("b: 42", StandIn.Screen())
        menu.textBorderColor = Drawing.Color.Red
        menu.useBorderInsteadOfShadow(True)
        menu.main_tick()
        ' With a border, the edge call carries 1 and then red's R, G, B and A values: 255, 0, 0,
        ' 255.
        Assert.Contains(Native.Function.Log, Function(c) c.Name = "SET_TEXT_EDGE" AndAlso c.Args.SequenceEqual({1, 255, 0, 0, 255}))
        menu.Hide()
        StandIn.NewFrame()
        menu.main_tick()
        Assert.Empty(StandIn.Screen())
    End Sub

    <Fact>
    Public Sub PhoneScripts_StopWhileShown_AndRunAgainAfterHide()
        ShowWith("a")
        Assert.Empty(StandIn.RunningScripts)
        menu.Hide()
        Dim phones = {"spcellphone", "spcellphonemain", "spcellphonenetwork"}
        Assert.Equal(phones, StandIn.RunningScripts.OrderBy(Function(s) s))
        ' Clearing the log makes the count below see only the starts made after Hide.
        Native.Function.Log.Clear()
        Threading.Thread.Sleep(1600)
        menu.main_tick() ' 1500 ms after Hide it restarts those running
        ' There is one start per phone script, and each name still appears only once.
        Assert.Equal(3, Native.Function.Log.FindAll(Function(c) c.Name = "START_NEW_SCRIPT").Count)
        Assert.Equal(phones, StandIn.RunningScripts.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub Tick_DrawsTheSelectedRowsPicture()
        File.WriteAllBytes("pic.png", {1, 2, 3})
        ' Added before ShowWith, a is the first row and so the selected one; Tick draws the three
        ' bytes written above for it, and row b, which has no picture, draws nothing.
        menu.addItem("a", "a", "", "", "pic.png")
        ShowWith("b")
        menu.Tick(New GTA.Graphics())
        Assert.Equal(New Byte() {1, 2, 3}, StandIn.SpritesDrawn.Single().Data)
        menu.keydown(Keys.Down)
        StandIn.NewFrame()
        menu.Tick(New GTA.Graphics())
        Assert.Empty(StandIn.SpritesDrawn)
    End Sub
End Class
