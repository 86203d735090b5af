' Draws a scrollable text menu on the game screen and handles navigation from the keyboard, a
' controller and a simulated mouse cursor. Rows are TMenuItem objects kept in items, and index
' marks the selected row. addItem, remove and the update and find methods edit that list; keydown
' and main_tick move index; the getKeyInput functions append typed characters to the selected
' row's descriptionAdd. startUp must run before Show, because it sets the width and height factors
' that every drawing call multiplies by, and it builds the fonts. main_tick is meant to run every
' frame: it restarts the game's cellphone scripts two seconds after construction or Hide, then
' draws the menu and reads mouse and controller input.
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports System.IO

Public Class Menuz
    ''' <summary>
    ''' Simulated cursor position in screen pixels. main_tick adds twice the mouse movement to it
    ''' each frame and clamps it to the resolution. drawMenu tests it against the row positions to
    ''' set bMouseOver.
    ''' </summary>
    Public fakeMousePos As Vector3
    Public mouseEnabled As Boolean = False
    ''' <summary>
    ''' Lines shown after the selected item's full description, whichever item is selected.
    ''' </summary>
    Public description_fixed As New List(Of String)
    ''' <summary>
    ''' When True, Hide reloads and restarts the phone scripts at once, waiting for them to load.
    ''' </summary>
    Private shoudlRestorePhoneScripts As Boolean = False
    ''' <summary>
    ''' Start time of the 2000 ms delay that main_tick waits before restarting the phone scripts.
    ''' </summary>
    Private timerRestartPhoneScripts As Date = Now()
    ''' <summary>
    ''' Pending restart flag, set by the constructor and by Hide, and cleared by main_tick once it
    ''' performs the restart.
    ''' </summary>
    Private bRestartPhoneScripts As Boolean = True

    ''' <summary>
    ''' One menu row. The row text is description followed by descriptionAdd. descriptionAdd2 is
    ''' drawn in a separate aligned box. description_full holds the extra lines shown while the row
    ''' is selected. oVariable carries any caller value with the row.
    ''' </summary>
    Public Class TMenuItem
        Public description, descriptionAdd, descriptionAdd2, imgPreview As String
        Public texturePreview As Texture
        Public bDrawTexture As Boolean = False
        Public name As String
        Public imageScale As Double = 1
        Public description_full As New List(Of String)

        Public oVariable As Object = Nothing
        Public bTextImput As Boolean = False

        Public Sub New(ByVal sDescr As String, ByVal sImg As String)
            description = sDescr
            imgPreview = sImg
            ' The preview loads only from an existing file, so an empty path skips it. A read or
            ' decode failure is swallowed and leaves bDrawTexture False, so Tick draws nothing for
            ' this item.
            If System.IO.File.Exists(sImg) Then
                Try
                    texturePreview = New Texture(File.ReadAllBytes(imgPreview))
                    bDrawTexture = True
                Catch
                End Try

            End If
            ' Runs for every new item, whether or not a texture loaded. The flag is Shared, so the
            ' next main_tick of any menu with the mouse enabled turns the camera controls off
            ' again.
            bInitMouse = True 'found a new texture... lets init the mouse again
        End Sub
    End Class

    Public bMenuON As Boolean = False
    ''' <summary>
    ''' Selected row. It is -1 when nothing can be selected: remove sets it there when the list
    ''' empties, and addItem raises it back to 0.
    ''' </summary>
    Public index As Short = 0
    Public items As New List(Of TMenuItem)
    Private tmpItem As TMenuItem
    ''' <summary>
    ''' Screen scale factors. They stay zero until startUp, and Show treats a zero width_Coef as
    ''' "not started".
    ''' </summary>
    Private width_Coef As Double = 0
    Private height_Coef As Double = 0
    ''' <summary>
    ''' Base preview size. Both sides scale by height_Coef, so the preview stays square whatever the
    ''' screen's width ratio.
    ''' </summary>
    Private Shared textureWidth As Short = 200
    Private Shared textureHeight As Short = 200
    Public textColor As Color = Color.White
    Public textShadowColor As Color = Color.Black
    Public textBorderColor As Color = Color.Black
    Private bUseBorderInsteadOfShadow As Boolean = False
    Public borderSize As Double = 1
    ''' <summary>
    ''' Alpha 100 of 255 gives a semi-transparent black row background.
    ''' </summary>
    Public textBackColor As Color = Color.FromArgb(100, 0, 0, 0)
    Public textSelColor As Color = Color.FromArgb(255, 185, 185, 185)
    Public textSelBackColor As Color = Color.FromArgb(255, 255, 255, 255)
    ''' <summary>
    ''' Unscaled vertical step between rows. It is also the height of the descriptionAdd2 box.
    ''' </summary>
    Public lineHeight As Short = 25
    Public menuTitle As String = ""
    ''' <summary>
    ''' Unscaled preview position. Tick moves the top down by lineHeight per index, so the preview
    ''' follows the selected row.
    ''' </summary>
    Public textureLeft As Short = 500
    Public textureTop As Short = 100
    Public player As GTA.Player
    ''' <summary>
    ''' True draws every row with the same background and marks the selection with the underline bar
    ''' in drawMenu. False gives the selected row textSelBackColor and textSelColor instead.
    ''' </summary>
    Public lineSelectionStyle As Boolean = True
    Public spaceAfterTitle As Short = 40
    ''' <summary>
    ''' Added after scaling, so it is in screen pixels.
    ''' </summary>
    Public YOffset As Short = 0
    Public descrAdd2Aligment As GTA.TextAlignment = CType(4, GTA.TextAlignment)
    ''' <summary>
    ''' Width of the descriptionAdd2 box. It is not scaled by width_Coef.
    ''' </summary>
    Public textAddWidth As Short = 400 'default configuration buy vehicle
    ''' <summary>
    ''' Scaled width of each row's background. Right-side descriptions also start at this value plus
    ''' 20.
    ''' </summary>
    Public backGroundWidth As Short = 400 'default configuration buy vehicle
    Public bResetIndexOnShow As Boolean = False
    Public Enum descrPosition
        right
        bottom
    End Enum
    Public full_descriptionPos As descrPosition = descrPosition.bottom


    ''' <summary>
    ''' Throws on an empty list. An index of -1 falls back to the first item.
    ''' </summary>
    Public Function actualItem() As TMenuItem
        If items.Count = 0 Then
            Throw New Exception("No items found on menu...")
        End If
        If index > -1 Then
            actualItem = items(index)
        Else
            actualItem = items(0)
        End If

    End Function

    ''' <summary>
    ''' Blocks the calling script for at least 100 ms, and up to about 600 ms, while the phone
    ''' scripts are stopped, reloaded and started.
    ''' </summary>
    Public Sub New(ByVal sTitle As String)
        menuTitle = sTitle
        player = Game.LocalPlayer
        width_Coef = 0
        height_Coef = 0

        Dim phoneState As Integer
        Dim loadCFG As New CustomIniFile("")
        ' phoneState is -1 at this point, so the terminate-and-restart block below runs on every
        ' construction.
        phoneState = -1

        ' fechar os phones scripts - mesmo no double click
        If phoneState <> 0 Then
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")
            ' Pause between terminating the phone scripts and requesting them again.
            Game.WaitInCurrentScript(100)
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneNetwork")
            Dim startTime As Date = Now()
            Dim loadState As Integer = 0
            ' Polls every 5 ms until all three scripts report loaded.
            Do While Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") = False OrElse Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") = False OrElse Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneNetwork") = False
                Game.WaitInCurrentScript(5)
                ' If any script is still not loaded after 500 ms, loadState becomes -1 and the
                ' jump below skips starting the scripts.
                If Now.Subtract(startTime).TotalMilliseconds > 500 Then
                    loadState = -1
                    GoTo finaly
                End If
            Loop
finaly:
            If loadState > -1 Then
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneNetwork", 16888)
            End If
        End If


        ' Schedules one more full restart, which main_tick performs 2000 ms later.
        bRestartPhoneScripts = True
        timerRestartPhoneScripts = Now()

    End Sub

    ''' <summary>
    ''' Opens the menu and closes the phone. The phone scripts are not restarted here; keydown keeps
    ''' stopping them while the menu is open.
    ''' </summary>
    Public Sub Show()
        ' width_Coef stays 0 until startUp is called with a nonzero value. Until then the menu
        ' shows a reminder and stays closed.
        If width_Coef = 0 Then
            Game.DisplayText(menuTitle & "  -  You forgot to startup the menu :)")
            Exit Sub
        End If

        bMenuON = True

        ' fechar os phones scripts - mesmo no double click
        Native.Function.Call("DESTROY_MOBILE_PHONE")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")
        If bResetIndexOnShow Then
            index = 0
        End If
    End Sub

    Public Sub Hide()
        bMenuON = False

        ' Any failure in the native calls is swallowed, so the menu is already marked hidden even
        ' if the restart fails.
        Try
            If shoudlRestorePhoneScripts Then
                shoudlRestorePhoneScripts = False
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneNetwork")

                Dim startTime As Date = Now()
                Dim loadState As Integer = 0
                Do While Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") = False OrElse Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") = False OrElse Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneNetwork") = False
                    Game.WaitInCurrentScript(5)
                    If Now.Subtract(startTime).TotalMilliseconds > 500 Then
                        loadState = -1
                        GoTo finaly
                    End If
                Loop
finaly:
                If loadState > -1 Then
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneNetwork", 16888)
                End If
            End If
        Catch
        End Try

        ' Always schedules the delayed restart in main_tick, whatever happened above.
        bRestartPhoneScripts = True
        timerRestartPhoneScripts = Now()
    End Sub

    ''' <summary>
    ''' Rebuilds both fonts from scratch, so textBorderColor and borderSize only take effect when
    ''' this runs. fontAux is always size 20. fontFullDescr follows height_Coef: 0.75 gives
    ''' Math.Round(15) = 15, and before startUp it gives size 0. drawText later turns the font
    ''' height divided by 20 into the text scale.
    ''' </summary>
    Public Sub useBorderInsteadOfShadow(ByVal bUseBorder As Boolean)
        bUseBorderInsteadOfShadow = bUseBorder
        fontAux = New GTA.Font(20, GTA.FontScaling.ScreenUnits)
        fontFullDescr = New GTA.Font(Math.Round(20 * height_Coef, 0), GTA.FontScaling.ScreenUnits)
        If bUseBorderInsteadOfShadow Then
            fontAux.Effect = GTA.FontEffect.Edge
            fontAux.EffectColor = textBorderColor
            fontAux.EffectSize = borderSize

            fontFullDescr.Effect = GTA.FontEffect.Edge
            fontFullDescr.EffectColor = textBorderColor
            fontFullDescr.EffectSize = borderSize
        End If
    End Sub
    ''' <summary>
    ''' Stores the scale factors and rebuilds the fonts with the current border setting. Call it
    ''' again after a resolution change.
    ''' </summary>
    Public Sub startUp(ByVal wCoef As Double, ByVal hCoef As Double)
        width_Coef = wCoef
        height_Coef = hCoef

        useBorderInsteadOfShadow(bUseBorderInsteadOfShadow)

    End Sub
    ''' <summary>
    ''' Duplicate names are allowed; the name-based methods act on the first match. The item is
    ''' returned so callers can fill description_full or imageScale.
    ''' </summary>
    Public Function addItem(ByVal sName As String, ByVal sDescr As String, ByVal sDescrAdd As String, sDescrAdd2 As String, Optional ByVal sImg As String = "", Optional ByVal sVariable As Object = Nothing) As Menuz.TMenuItem
        tmpItem = New TMenuItem(sDescr, sImg)
        tmpItem.name = sName
        tmpItem.descriptionAdd = sDescrAdd
        tmpItem.descriptionAdd2 = sDescrAdd2
        tmpItem.oVariable = sVariable

        items.Add(tmpItem)

        If index = -1 Then index = 0

        Return tmpItem
    End Function
    ''' <summary>
    ''' With an empty name it removes the selected row, which throws when index is -1. An unknown
    ''' name removes nothing.
    ''' </summary>
    Public Sub remove(Optional ByVal sName As String = "")
        If sName <> "" Then
            For Each itemaux In items
                If itemaux.name = sName Then
                    ' Exit For is required because changing the list inside For Each would throw
                    ' on the next iteration.
                    items.Remove(itemaux)
                    Exit For
                End If
            Next

        Else
            items.RemoveAt(index)

        End If
        ' Clamps the selection to the new count. For example, with 3 items and index 2, removing
        ' the selected row leaves index 1; removing the only item leaves -1.
        If index >= items.Count Then index = items.Count - 1

    End Sub
    ''' <summary>
    ''' Declared without a return type, so it returns Object holding the item count.
    ''' </summary>
    Public Function count()
        Return items.Count
    End Function
    ''' <summary>
    ''' Updates the first item with that name. An empty name targets the selected row, which needs a
    ''' valid index.
    ''' </summary>
    Public Sub updateDescription(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each itemaux In items
                If itemaux.name = sName Then
                    itemaux.description = sNewDescr
                    Exit For
                End If
            Next

        Else
            items(index).description = sNewDescr

        End If
    End Sub
    ''' <summary>
    ''' Same lookup rule, but writes descriptionAdd, the text appended to description and also the
    ''' buffer that the getKeyInput functions edit.
    ''' </summary>
    Public Sub updateAdditionalDescription(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each itemaux In items
                If itemaux.name = sName Then
                    itemaux.descriptionAdd = sNewDescr
                    Exit For
                End If
            Next

        Else
            items(index).descriptionAdd = sNewDescr

        End If
    End Sub
    ''' <summary>
    ''' Same lookup rule, writing descriptionAdd2, which is drawn in its own aligned box.
    ''' </summary>
    Public Sub updateAdditionalDescription2(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each itemaux In items
                If itemaux.name = sName Then
                    itemaux.descriptionAdd2 = sNewDescr
                    Exit For
                End If
            Next

        Else
            items(index).descriptionAdd2 = sNewDescr

        End If
    End Sub
    ''' <summary>
    ''' Returns the first item whose name matches, or Nothing if none does.
    ''' </summary>
    Public Function findItem(ByVal sName As String) As TMenuItem
        For Each itemaux In items
            If itemaux.name = sName Then
                Return itemaux
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws the selected item's preview through the Graphics object. For example, with index 2,
    ''' lineHeight 25, textureTop 100 and height_Coef 0.8, the top is (50+100)×0.8 = 120 and each
    ''' side is 200×0.8×imageScale. Drawing errors are swallowed.
    ''' </summary>
    Public Sub Tick(ByVal e As GTA.Graphics)
        If items.Count = 0 Then Exit Sub

        If bMenuON Then
            If index > -1 Then
                Try
                    If items(index).bDrawTexture Then
                        e.DrawSprite(items(index).texturePreview, textureLeft * width_Coef, (lineHeight * index + textureTop) * height_Coef, textureWidth * height_Coef * items(index).imageScale, textureHeight * height_Coef * items(index).imageScale, 0)
                    End If
                Catch
                End Try


            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns True only for Return while the menu is open. Up and Down wrap around: with 4 items,
    ''' Up from 0 goes to -1 and then to 3, and Down from 3 goes to 4 and then to 0. Any key also
    ''' stops phone scripts that are running again.
    ''' </summary>
    Public Function keydown(ByVal key As Keys) As Boolean

        If bMenuON Then
            If Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphone") > 0 Then
                Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
                Native.Function.Call("DESTROY_MOBILE_PHONE")
            End If
            If Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphoneMain") > 0 Then
                Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
                Native.Function.Call("DESTROY_MOBILE_PHONE")
            End If
            If Native.Function.Call(Of Integer)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphoneNetwork") > 0 Then
                Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")
                Native.Function.Call("DESTROY_MOBILE_PHONE")
            End If
            If key = Keys.Up Then
                index -= 1
                ' The sound is played through SomeNativeCalls.playSound with the name
                ' "radio_click" and -1.
                SomeNativeCalls.playSound("radio_click", -1)
            ElseIf key = Keys.Down Then
                index += 1
                SomeNativeCalls.playSound("radio_click", -1)
            ElseIf key = Keys.Return Then
                SomeNativeCalls.playSound("radio_click", -1)
                Return True
            End If

            If index > items.Count - 1 Then index = 0
            If index < 0 Then index = items.Count - 1
        End If

        Return False
    End Function

    ''' <summary>
    ''' Takes unscaled coordinates and draws through natives, so it works inside main_tick. Because
    ''' drawLine shifts x by half the width, draw_rect positions by the centre; here the background
    ''' is centred 148 units right of the text x and 0.4 font heights below y.
    ''' </summary>
    Private Sub drawTextAuxEffect(ByVal text As String, textAdd2 As String, ByVal x As Double, ByVal y As Double, ByVal bSelected As Boolean, ByVal pFont As GTA.Font)
        If Not lineSelectionStyle Then
            If bSelected Then
                drawRect((x + 148) * width_Coef, (y + (pFont.Height * 0.4)) * height_Coef, backGroundWidth * width_Coef, (pFont.Height + (7 * height_Coef)), textSelBackColor)
                drawText(text, x * width_Coef, y * height_Coef + YOffset, textSelColor, pFont)
                'selected colors
            Else
                drawRect((x + 148) * width_Coef, (y + (pFont.Height * 0.4)) * height_Coef, backGroundWidth * width_Coef, (pFont.Height + (7 * height_Coef)), textBackColor)
                drawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)

            End If
        Else
            drawRect((x + 148) * width_Coef, (y + (pFont.Height * 0.4)) * height_Coef, backGroundWidth * width_Coef, (pFont.Height + (7 * height_Coef)), textBackColor)
            'sombra
            If Not bUseBorderInsteadOfShadow Then
                ' Manual shadow drawn 2 units right and down before the main text. It only appears
                ' when border mode is off, since drawText turns off the native drop shadow.
                drawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef + YOffset, textShadowColor, pFont)
            End If
            'texto
            drawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)
        End If


    End Sub

    ''' <summary>
    ''' Same layout as the native overload but drawn through a Graphics object. It also draws
    ''' textAdd2 in a textAddWidth by lineHeight box at the text position, aligned by
    ''' descrAdd2Aligment.
    ''' </summary>
    Private Sub drawTextAuxEffect(ByVal e As GTA.Graphics, ByVal text As String, textAdd2 As String, ByVal x As Double, ByVal y As Double, ByVal bSelected As Boolean, ByVal pFont As GTA.Font)
        If Not lineSelectionStyle Then
            If bSelected Then
                e.DrawRectangle((x + 148) * width_Coef, (y + (pFont.Height * 0.4)) * height_Coef, backGroundWidth * width_Coef, (pFont.Height + (7 * height_Coef)), textSelBackColor)
                e.DrawText(text, x * width_Coef, y * height_Coef + YOffset, textSelColor, pFont)
                'selected colors
                If textAdd2 <> "" Then e.DrawText(textAdd2, New System.Drawing.RectangleF(x * width_Coef, (y * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textSelColor, pFont)


            Else
                e.DrawRectangle((x + 148) * width_Coef, (y + (pFont.Height * 0.4)) * height_Coef, backGroundWidth * width_Coef, (pFont.Height + (7 * height_Coef)), textBackColor)
                e.DrawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)
                If textAdd2 <> "" Then e.DrawText(textAdd2, New System.Drawing.RectangleF(x * width_Coef, (y * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textColor, pFont)

            End If
        Else
            e.DrawRectangle((x + 148) * width_Coef, (y + (pFont.Height * 0.4)) * height_Coef, backGroundWidth * width_Coef, (pFont.Height + (7 * height_Coef)), textBackColor)
            'sombra
            If Not bUseBorderInsteadOfShadow Then
                e.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef + YOffset, textShadowColor, pFont)
            End If
            'texto
            e.DrawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)
            If textAdd2 <> "" Then
                If Not bUseBorderInsteadOfShadow Then
                    e.DrawText(textAdd2, New System.Drawing.RectangleF((x + 2) * width_Coef, ((y + 2) * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textShadowColor, pFont)
                End If
                e.DrawText(textAdd2, New System.Drawing.RectangleF(x * width_Coef, (y * height_Coef) + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textColor, pFont)
            End If

        End If


    End Sub
    ''' <summary>
    ''' Applies one key press to text. Modifier, Windows, Tab, Delete and Return keys change
    ''' nothing, Back removes the last character, and other keys append the character derived from
    ''' the key's enum name.
    ''' </summary>
    Private Sub getInputAux(ByVal key As Keys, ByRef text As String)

        If key = Keys.Return Then
        ElseIf key = Keys.RWin Then
        ElseIf key = Keys.LWin Then
        ElseIf key = Keys.Delete Then
        ElseIf key = Keys.Alt Then
        ElseIf key = Keys.Control Then
        ElseIf key = Keys.ControlKey Then
        ElseIf key = Keys.LControlKey Then
        ElseIf key = Keys.RControlKey Then
        ElseIf key = Keys.LMenu Then
        ElseIf key = Keys.RMenu Then
        ElseIf key = Keys.Capital Then
        ElseIf key = Keys.Tab Then
        ElseIf key = Keys.Menu Then
        ElseIf key = Keys.Back Then
            If text.Length > 0 Then
                text = text.Substring(0, text.Length - 1)
            End If
        Else
            ' Lowercased enum name; for example Keys.A gives "a" and Keys.NumPad3 gives "numpad3".
            Dim s As String = key.ToString.ToLower


            ' Decimal, OemPeriod and Oemtilde all produce a period.
            If key = Keys.Decimal Or key = Keys.OemPeriod Or key = Keys.Oemtilde Then
                s = "."
            End If


            If key = Keys.ControlKey OrElse key = Keys.LControlKey OrElse key = Keys.RControlKey OrElse key = Keys.ShiftKey OrElse key = Keys.LShiftKey OrElse key = Keys.RShiftKey Then
                s = ""
            ElseIf s = "space" Then
                s = " "
            ElseIf s = "oemminus" OrElse s = "subtract" Then
                s = "-"
            ElseIf s = "oemplus" Then
                s = "+"
            ElseIf s.Length = 2 AndAlso s.Substring(0, 1) = "d" Then
                s = s.Substring(1, 1)
            ElseIf s.Length = 7 AndAlso s.Substring(0, 6) = "numpad" Then
                s = s.Substring(6, 1)

            ElseIf s = "up" OrElse s = "down" OrElse s = "left" OrElse s = "right" Then
                s = ""
            End If

            If s <> "" Then
                ' Shift is read at the time of the call. Digits 1–5 and 7–0 map to symbols, so
                ' Shift+D5 gives "%". Keys without a mapping are uppercased, which leaves "6"
                ' unchanged.
                If Game.isKeyPressed(Keys.ShiftKey) Then
                    If s = "-" Then
                        s = "_"
                    ElseIf key = Keys.D1 Then
                        s = "!"
                    ElseIf key = Keys.D2 Then
                        s = "@"
                    ElseIf key = Keys.D3 Then
                        s = "#"
                    ElseIf key = Keys.D4 Then
                        s = "$"
                    ElseIf key = Keys.D5 Then
                        s = "%"
                    ElseIf key = Keys.D7 Then
                        s = "&"
                    ElseIf key = Keys.D8 Then
                        s = "*"
                    ElseIf key = Keys.D9 Then
                        s = "("
                    ElseIf key = Keys.D0 Then
                        s = ")"
                    Else
                        s = s.ToUpper
                    End If
                End If
                text = text & s

            End If


        End If

    End Sub
    ''' <summary>
    ''' Runs the key into a scratch string first and edits the selected item's descriptionAdd only
    ''' if the result is numeric or the key is backspace, a period key or a minus key. For example,
    ''' "12" plus Keys.Decimal gives "12.", while Keys.A or Shift+D1 is rejected. Needs a valid
    ''' index.
    ''' </summary>
    Public Function getKeyInputDouble(ByVal key As Keys) As String
        Dim s As String = ""
        getInputAux(key, s)
        If IsNumeric(s) OrElse key = Keys.Back OrElse key = Keys.Decimal Or key = Keys.OemPeriod Or key = Keys.Oemtilde OrElse key = Keys.OemMinus OrElse key = Keys.Subtract Then
            getInputAux(key, items(index).descriptionAdd)
        End If

        Return items(index).descriptionAdd

    End Function
    ''' <summary>
    ''' Like getKeyInputDouble but without period keys. Minus keys are accepted only when
    ''' bNonNegative is False.
    ''' </summary>
    Public Function getKeyInputInteger(ByVal key As Keys, Optional ByVal bNonNegative As Boolean = False) As String
        Dim s As String = ""
        getInputAux(key, s)
        If IsNumeric(s) OrElse key = Keys.Back OrElse (Not bNonNegative AndAlso (key = Keys.OemMinus OrElse key = Keys.Subtract)) Then
            getInputAux(key, items(index).descriptionAdd)
        End If

        Return items(index).descriptionAdd

    End Function
    ''' <summary>
    ''' Appends any key that getInputAux maps to the selected item's descriptionAdd, with no
    ''' filtering.
    ''' </summary>
    Public Function getKeyInput(ByVal key As Keys) As String
        getInputAux(key, items(index).descriptionAdd)
        Return items(index).descriptionAdd
    End Function
    ''' <summary>
    ''' Text scale follows the font height divided by 20: height 20 gives 0.19 by 0.3, and height 15
    ''' gives 0.1425 by 0.225. Pixel positions are divided by the resolution because the native
    ''' works in screen fractions. y is a Short, so callers' Double values are rounded.
    ''' </summary>
    Private Sub drawText(ByVal s As String, ByVal x As Double, ByVal y As Short, ByVal col As System.Drawing.Color, Optional pFont As GTA.Font = Nothing)
        Dim multip As Double = 1
        If pFont IsNot Nothing Then
            multip = pFont.Height / 20
        End If


        Native.Function.Call("SET_TEXT_SCALE", 0.19 * multip, 0.3 * multip)
        ' The native drop shadow stays off; drawTextAuxEffect draws its own offset shadow instead.
        Native.Function.Call("SET_TEXT_DROPSHADOW", False)
        If pFont IsNot Nothing AndAlso pFont.Effect = FontEffect.Edge Then
            Native.Function.Call("SET_TEXT_EDGE", 1, pFont.EffectColor.R, pFont.EffectColor.G, pFont.EffectColor.B, pFont.EffectColor.A)
        End If
        Native.Function.Call("SET_TEXT_COLOUR", col.R, col.G, col.B, col.A)

        Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", x / Game.Resolution.Width, y / Game.Resolution.Height, "STRING", s)
    End Sub
    ''' <summary>
    ''' Converts a pixel rectangle into screen fractions for the draw_rect native.
    ''' </summary>
    Private Sub drawRect(ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal col As System.Drawing.Color)
        Native.Function.Call("draw_rect", x / Game.Resolution.Width, _
                                   y / Game.Resolution.Height, _
                                   w / Game.Resolution.Width, _
                                   h / Game.Resolution.Height, _
                                   col.R, col.G, col.B, col.A)
    End Sub


    ''' <summary>
    ''' Draws a horizontal bar of thickness h. It moves x to the centre, for example from 20 to 270
    ''' gives width 250 and centre 145. y grows by the vertical distance, which is 0 for the level
    ''' lines drawMenu passes.
    ''' </summary>
    Private Sub drawLine(ByVal x As Double, ByVal y As Double, ByVal xF As Double, ByVal yF As Double, ByVal h As Double, ByVal col As System.Drawing.Color)

        Dim w As Double = Math.Abs(xF - x)
        x += w * 0.5
        y += Math.Abs(yF - y)

        Native.Function.Call("draw_rect", x / Game.Resolution.Width, _
                                   y / Game.Resolution.Height, _
                                   w / Game.Resolution.Width, _
                                   h / Game.Resolution.Height, _
                                   col.R, col.G, col.B, col.A)

    End Sub
    ''' <summary>
    ''' Draws the menu through natives each frame from main_tick. Row i sits at an unscaled y of
    ''' (lineHeight+spaceAfterTitle)+lineHeight×i; with the defaults the third row is at 25+40+50 =
    ''' 115.
    ''' </summary>
    Private Sub drawMenu()
        If bMenuON Then
            If items.Count = 0 Then
                'tentar add item
                items.Add(New TMenuItem("no items", ""))
                Exit Sub
            End If
            drawTextAuxEffect(menuTitle, "", 20, lineHeight, False, fontAux)

            Dim descriptionPoint As Short
            bMouseOver = False
            For Each itemaux In items

                descriptionPoint = (lineHeight + spaceAfterTitle) + lineHeight * items.IndexOf(itemaux)


                drawTextAuxEffect(itemaux.description & itemaux.descriptionAdd, itemaux.descriptionAdd2, 20, descriptionPoint, index = items.IndexOf(itemaux), fontAux)

                ' The hovered row must be within x 20–250 and within 5 pixels of the row's
                ' unscaled y. Hovering switches main_tick to the link cursor.
                If fakeMousePos.X > 20 AndAlso fakeMousePos.X < 250 AndAlso Math.Abs(fakeMousePos.Y - ((lineHeight + spaceAfterTitle) + lineHeight * items.IndexOf(itemaux))) < 5 Then
                    bMouseOver = True
                End If
            Next

            If index > -1 Then
                If lineSelectionStyle Then
                    'Barrinha
                    If Not bUseBorderInsteadOfShadow Then
                        ' Underline below the selected row, from x 20 to 270 and 3 units thick.
                        ' The shadow copy is 2 units lower than the text-colour copy. With the
                        ' defaults, height_Coef 1 and index 1, the text-colour bar sits at
                        ' 65+23+25 = 113.
                        drawLine(20 * width_Coef, ((lineHeight + spaceAfterTitle) + 25) * height_Coef + lineHeight * index * height_Coef, 270 * width_Coef, ((lineHeight + spaceAfterTitle) + 25) * height_Coef + lineHeight * index * height_Coef, 3 * height_Coef, Me.textShadowColor)
                    End If
                    drawLine(20 * width_Coef, ((lineHeight + spaceAfterTitle) + 23) * height_Coef + lineHeight * index * height_Coef, 270 * width_Coef, ((lineHeight + spaceAfterTitle) + 23) * height_Coef + lineHeight * index * height_Coef, 3 * height_Coef, textColor)
                End If
                Try
                    If items(index).bDrawTexture Then

                    End If
                Catch
                End Try

                ' Right layout: lines start at backGroundWidth+20, below the preview at
                ' lineHeight×index+textureTop+textureHeight+10 (310 for index 0 with the
                ' defaults), 16 units apart, with a 16-unit gap before the fixed lines.
                If full_descriptionPos = descrPosition.right Then
                    'draw item full description
                    descriptionPoint = (lineHeight * index + textureTop) + textureHeight + 10

                    For Each s In items(index).description_full
                        drawTextAuxEffect(s, "", backGroundWidth + 20, descriptionPoint, False, fontFullDescr)
                        descriptionPoint += 16
                    Next

                    If description_fixed.Count > 0 Then
                        descriptionPoint += 16
                        For Each s In description_fixed
                            drawTextAuxEffect(s, "", backGroundWidth + 20, descriptionPoint, False, fontFullDescr)
                            descriptionPoint += 16
                        Next

                    End If
                Else
                    ' Bottom layout: descriptionPoint still holds the last row's y from the loop.
                    ' With 3 rows and the defaults that is 115, so the separator is at 142 and the
                    ' first line at 115+5+25 = 145, with 20 units per line.
                    If items(index).description_full.Count > 0 Then
                        Dim y As Short = (descriptionPoint + lineHeight) + 2

                        descriptionPoint += 5
                        For Each s In items(index).description_full
                            drawTextAuxEffect(s, "", 20, descriptionPoint + lineHeight, False, fontFullDescr)
                            descriptionPoint += 20
                        Next
                        ' White line from the left edge to 80% of backGroundWidth, plus a 2-pixel
                        ' strip centred at x 168.
                        drawLine(0, y * height_Coef, (backGroundWidth - (backGroundWidth * 0.2)) * width_Coef, y * height_Coef, 3 * height_Coef, Color.White)
                        drawRect(168 * width_Coef, y * height_Coef, backGroundWidth * width_Coef, 2, textSelBackColor)
                    End If

                    ' The fixed lines continue below the full description, which moved
                    ' descriptionPoint, and get their own separator strip.
                    If description_fixed.Count > 0 Then
                        Dim y As Short = (descriptionPoint + lineHeight) + 2

                        descriptionPoint += 5
                        For Each s In description_fixed
                            drawTextAuxEffect(s, "", 20, descriptionPoint + lineHeight, False, fontFullDescr)
                            descriptionPoint += 20
                        Next

                        drawRect(168 * width_Coef, y * height_Coef, backGroundWidth * width_Coef, 2, textSelBackColor)
                    End If
                End If


            End If


        End If

    End Sub
    ''' <summary>
    ''' Shared by every menu. When True, the next main_tick with the mouse enabled turns the camera
    ''' controls off. It starts False and becomes True when any item is created or the mouse is
    ''' turned off.
    ''' </summary>
    Private Shared bInitMouse As Boolean = False
    Private bMouseOver As Boolean = False
    Private fontAux As New GTA.Font(22, GTA.FontScaling.ScreenUnits)
    Private fontFullDescr As New GTA.Font(22, GTA.FontScaling.ScreenUnits)
    ''' <summary>
    ''' -1 means the cursor textures are not loaded yet; loading is retried each frame until
    ''' load_txd returns a positive value.
    ''' </summary>
    Private cursorIcon As Integer = -1
    Private cursorLinkIcon As Integer = 0
    Private bFinishMouse As Boolean = False
    Private mouseXPercent As Double
    Private mouseYPercent As Double
    ''' <summary>
    ''' Controller button ids passed to IS_BUTTON_JUST_PRESSED for pad 0 in main_tick.
    ''' </summary>
    Private BUTTON_A As Short = 16   'enter
    Private BUTTON_B As Short = 17
    Private BUTTON_DPAD_UP As Short = 8
    Private BUTTON_DPAD_DOWN As Short = 9
    Private BUTTON_DPAD_LEFT As Short = 10
    Private BUTTON_DPAD_RIGHT As Short = 11

    ''' <summary>
    ''' Set by main_tick and never cleared in this class; the caller resets them after reacting.
    ''' </summary>
    Public bEnterPressed As Boolean = False
    Public bBBackPressed As Boolean = False

    ''' <summary>
    ''' Per-frame entry point. It returns True only when the controller A button is pressed while
    ''' the menu is open. The delayed phone restart runs even while the menu is closed, before the
    ''' early exit.
    ''' </summary>
    Public Function main_tick() As Boolean

        If bRestartPhoneScripts Then
            ' Fires once per scheduling, 2000 ms after the constructor or Hide, and blocks for up
            ' to about 500 ms while the scripts load.
            If Now.Subtract(timerRestartPhoneScripts).TotalMilliseconds > 2000 Then
                bRestartPhoneScripts = False
                ' fechar os phones scripts - mesmo no double click
                Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
                Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
                Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")

                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneNetwork")

                Dim startTime As Date = Now()
                Dim loadState As Integer = 0
                Do While Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") = False OrElse Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") = False OrElse Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneNetwork") = False
                    Game.WaitInCurrentScript(5)
                    If Now.Subtract(startTime).TotalMilliseconds > 500 Then
                        loadState = -1
                        GoTo finaly
                    End If
                Loop
finaly:
                If loadState > -1 Then
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneNetwork", 16888)
                End If

            End If
        End If
        If Not bMenuON Then Exit Function
        Me.drawMenu()

        If Me.mouseEnabled Then
            ' bFinishMouse records that the camera controls were turned off, so the else branch
            ' turns them back on once mouseEnabled is cleared.
            If bInitMouse Then
                'initialize mouse
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 0)

                bInitMouse = False
                bFinishMouse = True

            End If
            If cursorIcon = -1 Then
                Dim computerTXD As Integer = Native.Function.Call(Of Integer)("load_txd", "computer")
                If computerTXD > 0 Then
                    cursorIcon = Native.Function.Call(Of Integer)("GET_TEXTURE", computerTXD, "mousepointer")
                    cursorLinkIcon = Native.Function.Call(Of Integer)("GET_TEXTURE", computerTXD, "mouselink")
                End If
            End If

            ' Movement is doubled, then clamped to the screen.
            fakeMousePos.X += (Game.Mouse.MovementPixel.X * 2)
            fakeMousePos.Y += Game.Mouse.MovementPixel.Y * 2
            If fakeMousePos.X < 0 Then fakeMousePos.X = 0
            If fakeMousePos.Y < 0 Then fakeMousePos.Y = 0

            If fakeMousePos.X > Game.Resolution.Width Then fakeMousePos.X = Game.Resolution.Width
            If fakeMousePos.Y > Game.Resolution.Height Then fakeMousePos.Y = Game.Resolution.Height

            ' Equals x divided by the width; for example 640 on a 1280-wide screen gives 0.5, the
            ' fraction DRAW_SPRITE expects.
            mouseXPercent = fakeMousePos.X * 100 / Game.Resolution.Width / 100
            mouseYPercent = fakeMousePos.Y * 100 / Game.Resolution.Height / 100
            ' The cursor sprite is 0.04 by 0.056 of the screen. The link icon is drawn when
            ' drawMenu found a hovered row this frame.
            If Not bMouseOver Then
                Native.Function.Call("DRAW_SPRITE", cursorIcon, mouseXPercent, mouseYPercent, 0.04, 0.056, 0, 255, 255, 255, 255)
            Else
                Native.Function.Call("DRAW_SPRITE", cursorLinkIcon, mouseXPercent, mouseYPercent, 0.04, 0.056, 0, 255, 255, 255, 255)
            End If

        Else
            ' Re-arms initialisation so that turning the mouse on again disables the camera
            ' controls again.
            If bFinishMouse Then
                bInitMouse = True
                bFinishMouse = False
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 1)
            End If

        End If

        ' At most one button acts per frame. D-pad left and right act as Up and Down and wrap like
        ' keys. A flags Enter and returns True. B hides the menu, so the next tick stops after the
        ' phone restart check.
        If Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER") Then
            If Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_DPAD_LEFT) Then
                Me.keydown(Keys.Up)
            ElseIf Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_DPAD_RIGHT) Then
                Me.keydown(Keys.Down)
            ElseIf Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_A) Then
                bEnterPressed = True
                Return True
            ElseIf Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, BUTTON_B) Then
                Me.Hide()
                bBBackPressed = True
            End If
        End If
        Return False
    End Function


End Class
