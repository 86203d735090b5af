' Builds an on-screen list menu for a game script: it draws a title, rows of items, an optional
' preview image and extra description lines, and moves a selection index in response to keyboard
' keys, controller buttons and a virtual mouse cursor. The hosting script must call startUp before
' Show. While the menu is on, it must call main_tick each frame to draw and poll the controller,
' Tick with its Graphics object to draw the preview sprite, and keydown for key presses. Show
' stops the three cellphone scripts. Hide, the constructor and the delayed restart in main_tick
' load and start them again, with each load wait capped at 500 ms. Items are TMenuItem objects,
' and the update and getKeyInput methods edit them either by name or at the current index.
Imports GTA
Imports Color = System.Drawing.Color

Public Class Menuz
    'Lo utilizamos para controla el cursor en pantalla.
    Public fakeMousePos As Vector3

    'Si el cursor esta habilitado.
    Public mouseEnabled As Boolean = False

    'Descripcion fija en el menu
    Public description_fixed As New List(Of String)

    ''' <summary>
    ''' Chooses where drawMenu places the current item's description_full lines and the
    ''' description_fixed lines: to the right under the preview image, or below the last menu row.
    ''' </summary>
    Enum descrPosition
        right
        bottom
    End Enum

    ''' <summary>
    ''' One menu row. The text drawn for the row is description followed by descriptionAdd, with
    ''' descriptionAdd2 drawn aligned in a separate box; description_full lines appear only while
    ''' the row is selected.
    ''' </summary>
    Class TMenuItem
        Public description As String
        Public descriptionAdd, descriptionAdd2 As String
        Public imgPreview As String
        Public texturePreview As GTA.Texture
        Public bDrawTexture As Boolean = False
        Public name As String
        Public imageScale As Double = 1
        'Alumbre de variables. Para pasar descripciones extendidas.
        Public description_full As New List(Of String)
        Public oVariable As Object = Nothing
        Public bTextImput As Boolean = False

        ''' <summary>
        ''' Loads the preview texture only if sImg names an existing file. Any read or texture
        ''' failure is swallowed and leaves bDrawTexture False, so Tick simply skips the sprite. An
        ''' empty path fails File.Exists, so no load is tried.
        ''' </summary>
        Public Sub New(ByVal sDescr As String, ByVal sImg As String)
            description = sDescr
            imgPreview = sImg
            If IO.File.Exists(sImg) Then
                Try
                    texturePreview = New GTA.Texture(IO.File.ReadAllBytes(imgPreview))
                    bDrawTexture = True
                Catch

                End Try
            End If
            ' bInitMouse is Shared, so creating any item in any menu re-arms the camera-control
            ' shutoff that main_tick performs the next time the mouse is enabled.
            bInitMouse = True
        End Sub
    End Class

    ''' <summary>
    ''' Base preview size in reference units. Tick multiplies it by height_Coef and the item's
    ''' imageScale; the right-hand description layout adds textureHeight without imageScale.
    ''' </summary>
    Private Shared textureWidth As Short = 200
    Private Shared textureHeight As Short = 200
    Private Shared bInitMouse As Boolean = False

    ''' <summary>
    ''' Set only by Show, so Hide reloads the phone scripts only after a matching Show.
    ''' </summary>
    Private shoudlRestorePhoneScripts As Boolean = False
    ''' <summary>
    ''' Start of the 1500 ms delay that main_tick waits before its own phone-script restart, armed
    ''' while bRestartPhoneScripts is True.
    ''' </summary>
    Private timerRestartPhoneScripts As Date = Now
    Private bRestartPhoneScripts As Boolean = True
    Public bMenuON As Boolean = False

    ''' <summary>
    ''' Current selection. remove sets it to -1 when the list empties; addItem puts it back to 0.
    ''' </summary>
    Public index As Short = 0
    Public items As List(Of TMenuItem) = New List(Of TMenuItem)

    Private tmpItem As TMenuItem
    ''' <summary>
    ''' Zero until startUp supplies the screen coefficients; Show uses a zero value as the sign that
    ''' startUp was never called.
    ''' </summary>
    Private width_Coef As Double = 0
    Private height_Coef As Double = 0

    Public textColor As Color = Color.White, textShadowColor As Color = Color.Black, textBorderColor As Color = Color.Black
    Private bUseBorderInsteadOfShadow As Boolean = False
    Public borderSize As Double = 1
    Public textBackColor As Color = Color.FromArgb(100, 0, 0, 0), textSelColor As Color = Color.FromArgb(255, 185, 185, 185), textSelBackColor As Color = Color.FromArgb(255, 255, 255, 255)
    Public lineHeight As Short = 25
    Public menuTitle As String = ""
    Public textureLeft As Short = 500, textureTop As Short = 100
    Public player As GTA.Player

    'Si el estilo de seleccion sera con linea. De lo contrario, color de fundo.
    Public lineSelectionStyle As Boolean = True
    Public spaceAfterTitle As Short = 40
    Public YOffset As Short = 0
    Public descrAdd2Aligment As TextAlignment = CType(4, TextAlignment)
    Public textAddWidth As Short = 400, backGroundWidth As Short = 400

    'Si el indice se resetea o no al hacer el Show()
    Public bResetIndexOnShow As Boolean = False

    'Mostrar descripcion extendida sobre la derecha o abajo
    Public full_descriptionPos As descrPosition = descrPosition.bottom

    Private bMouseOver As Boolean = False

    ''' <summary>
    ''' These fonts are placeholders. useBorderInsteadOfShadow, run by startUp, replaces both, and
    ''' it sizes fontFullDescr from height_Coef.
    ''' </summary>
    Private fontAux As New Font(22, FontScaling.ScreenUnits)
    Private fontFullDescr As New Font(22, FontScaling.ScreenUnits)

    ''' <summary>
    ''' -1 means the cursor textures are not loaded yet; main_tick keeps trying each tick until the
    ''' texture dictionary lookup returns a positive handle.
    ''' </summary>
    Private cursorIcon As Integer = -1, cursorLinkIcon As Integer = 0
    Private bFinishMouse As Boolean = False

    ''' <summary>
    ''' Cursor position as a 0..1 fraction of the screen, the form DRAW_SPRITE is given here.
    ''' </summary>
    Private mouseXPercent, mouseYPercent As Double

    ''' <summary>
    ''' Button ids passed to IS_BUTTON_JUST_PRESSED in main_tick.
    ''' </summary>
    Private BUTTON_A As Short = 16
    Private BUTTON_B As Short = 17
    Private BUTTON_DPAD_UP As Short = 8
    Private BUTTON_DPAD_DOWN As Short = 9
    Private BUTTON_DPAD_LEFT As Short = 10
    Private BUTTON_DPAD_RIGHT As Short = 11
    ''' <summary>
    ''' Set to True by main_tick when the controller A button is pressed.
    ''' </summary>
    Public bEnterPressed As Boolean = False
    Public bBBackPressed As Boolean = False

    ''' <summary>
    ''' Stores the title and player, then does a full stop, load and start of the three cellphone
    ''' scripts, and finally arms the delayed restart that main_tick performs.
    ''' </summary>
    Sub New(ByVal sTitle As String)
        'Load configs
        menuTitle = sTitle
        player = Game.LocalPlayer

        width_Coef = 0
        height_Coef = 0

        Dim loadCFG As New CustomIniFile("")
        Dim phoneState As Integer = -1

        ' phoneState is set to -1 just above, so the phone scripts are always terminated, reloaded
        ' and restarted when a menu is constructed.
        If Not phoneState = 0 Then
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")

            ' Waits 100 ms between terminating and requesting, giving the terminations a frame to
            ' take effect before the same scripts are loaded again.
            Game.WaitInCurrentScript(100)

            Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneNetwork")

            Dim startTime As Date = Now
            Dim loadState As Integer = 0
            ' Polls every 5 ms until all three phone scripts report loaded. If 500 ms pass first,
            ' loadState becomes -1 and none of the three are started.
            While Not (Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") AndAlso Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain")) OrElse Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneNetwork")
                Game.WaitInCurrentScript(5)
                If Now.Subtract(startTime).TotalMilliseconds > 500 Then 'Wait max 500ms
                    loadState = -1
                    Exit While
                End If
            End While

            If Not loadState = -1 Then
                ' The three scripts are started only when all three loaded within the time limit;
                ' a partial load starts none of them.
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneNetwork", 16888)
            End If
        End If

        ' After 1500 ms, main_tick will kill and restart whichever phone scripts are running then,
        ' unless the menu is on at that moment.
        bRestartPhoneScripts = True
        timerRestartPhoneScripts = Now
    End Sub

    ''' <summary>
    ''' Refuses to open until startUp has run, showing a hint instead. Otherwise it turns the menu
    ''' on and removes the phone and its scripts, so they cannot run while the menu has input.
    ''' </summary>
    Sub Show()

        If width_Coef = 0 Then
            Game.DisplayText(menuTitle + "  -  You forgot to startup the menu :)")
            Exit Sub
        End If

        bMenuON = True

        'Required to enable some animations when using this mod with others that use cellphone
        Native.Function.Call("DESTROY_MOBILE_PHONE")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")
        ' Records that the scripts were stopped here, so that only a Hide following this Show
        ' reloads them.
        shoudlRestorePhoneScripts = True

        If bResetIndexOnShow Then index = 0

    End Sub

    ''' <summary>
    ''' Turns the menu off and, if Show stopped the phone scripts, reloads and starts them with the
    ''' same 500 ms all-or-nothing wait as the constructor. It then arms main_tick's delayed
    ''' restart.
    ''' </summary>
    Sub Hide()
        bMenuON = False

        ' Any exception from the native calls is swallowed, so the menu still ends up hidden and
        ' the restart timer still gets armed below.
        Try
            If shoudlRestorePhoneScripts Then
                shoudlRestorePhoneScripts = False

                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
                Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneNetwork")

                Dim startTime As Date = Now
                Dim loadState As Integer = 0
                While Not (Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") AndAlso Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain")) OrElse Not Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneNetwork")
                    Game.WaitInCurrentScript(5)
                    If Now.Subtract(startTime).TotalMilliseconds > 500 Then 'Wait max 500ms
                        loadState = -1
                        Exit While
                    End If
                End While

                If Not loadState = -1 Then
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
                    Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneNetwork", 16888)
                End If

            End If
        Catch

        End Try

        bRestartPhoneScripts = True
        timerRestartPhoneScripts = Now

    End Sub

    'Llamar a esta funcion cada vez que se modifiquen valores como textSelBackColor, textColor, etc
    Sub useBorderInsteadOfShadow(ByVal bUseBorder As Boolean)
        ' Rebuilds both fonts from scratch, reading textBorderColor and borderSize at call time.
        ' Without the border, the fonts carry no effect and drawTextAuxEffect instead paints an
        ' offset shadow copy in textShadowColor.
        bUseBorderInsteadOfShadow = bUseBorder

        fontAux = New Font(20, FontScaling.ScreenUnits)
        ' The description font follows the vertical coefficient: hCoef 0.75 gives Round(15) = 15,
        ' and hCoef 0 gives size 0. This is why startUp must run before the menu is drawn.
        fontFullDescr = New Font(Math.Round(20 * height_Coef, 0), FontScaling.ScreenUnits)
        If bUseBorderInsteadOfShadow Then
            fontAux.Effect = FontEffect.Edge
            fontAux.EffectColor = textBorderColor
            fontAux.EffectSize = borderSize
            fontFullDescr.Effect = FontEffect.Edge
            fontFullDescr.EffectColor = textBorderColor
            fontFullDescr.EffectSize = borderSize
        End If
    End Sub

    ''' <summary>
    ''' Stores the resolution coefficients that every drawing position is multiplied by, then
    ''' rebuilds the fonts with the new height coefficient while keeping the current border choice.
    ''' </summary>
    Sub startUp(ByVal wCoef As Double, ByVal hCoef As Double)
        width_Coef = wCoef
        height_Coef = hCoef

        useBorderInsteadOfShadow(bUseBorderInsteadOfShadow)
    End Sub

    ''' <summary>
    ''' Creates the item, which may load its preview image, fills in the remaining texts and the
    ''' attached value, and appends it at the end, so its row is the last one.
    ''' </summary>
    Function addItem(ByVal sName As String, ByVal sDescr As String, ByVal sDescrAdd As String, ByVal sDescrAdd2 As String, Optional ByVal sImg As String = "", Optional ByVal sVariable As Object = Nothing) As TMenuItem
        tmpItem = New TMenuItem(sDescr, sImg)
        tmpItem.name = sName
        tmpItem.descriptionAdd = sDescrAdd
        tmpItem.descriptionAdd2 = sDescrAdd2
        tmpItem.oVariable = sVariable

        items.Add(tmpItem)
        ' Restores a valid selection after remove emptied the list and left index at -1.
        If index = -1 Then index = 0

        Return tmpItem
    End Function

    ''' <summary>
    ''' Removes the first item whose name matches, or the current item when no name is given. A name
    ''' that matches nothing leaves the list unchanged.
    ''' </summary>
    Sub remove(Optional ByVal sName As String = "")
        If Not sName = "" Then
            For Each tmpItem As TMenuItem In items
                If tmpItem.name = sName Then
                    items.Remove(tmpItem)
                    Exit For
                End If
            Next
        Else
            ' With no name, the current item is removed. RemoveAt throws on an empty list.
            items.RemoveAt(index)
        End If
        ' Clamps the selection after the list shrinks; for example, removing the last of three
        ' while index is 2 moves index to 1, and emptying the list gives -1.
        If index >= items.Count Then index = items.Count - 1
    End Sub

    Function count()
        Return items.Count
    End Function

    ''' <summary>
    ''' With a name, updates only the first matching item and silently ignores unknown names. With
    ''' an empty name, updates the current item, which requires a valid index.
    ''' </summary>
    Sub updateDescription(ByVal sName As String, ByVal sNewDescr As String)
        If Not sName = "" Then
            For Each tmpItem As TMenuItem In items
                If tmpItem.name = sName Then
                    tmpItem.description = sNewDescr
                    Exit For
                End If
            Next
        Else
            items(index).description = sNewDescr
        End If
    End Sub

    Sub updateAdditionalDescription(ByVal sName As String, ByVal sNewDescr As String)
        If Not sName = "" Then
            For Each tmpItem As TMenuItem In items
                If tmpItem.name = sName Then
                    tmpItem.descriptionAdd = sNewDescr
                    Exit For
                End If
            Next
        Else
            items(index).descriptionAdd = sNewDescr
        End If
    End Sub

    Sub updateAdditionalDescription2(ByVal sName As String, ByVal sNewDescr As String)
        If Not sName = "" Then
            For Each tmpItem As TMenuItem In items
                If tmpItem.name = sName Then
                    tmpItem.descriptionAdd2 = sNewDescr
                    Exit For
                End If
            Next
        Else
            items(index).descriptionAdd2 = sNewDescr
        End If
    End Sub

    ''' <summary>
    ''' Throws on an empty menu and falls back to the first item while index is -1, so callers
    ''' always get an item or an exception.
    ''' </summary>
    Public Function actualItem() As TMenuItem
        If items.Count = 0 Then Throw New Exception("No items found on menu...")
        If index > -1 Then
            Return items(index)
        Else
            Return items(0)
        End If
    End Function

    ''' <summary>
    ''' Linear search returning the first item with that exact name, or Nothing.
    ''' </summary>
    Public Function findItem(sName As String) As TMenuItem
        For Each tmpItem As TMenuItem In items
            If tmpItem.name = sName Then
                Return tmpItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Draws only the current item's preview sprite; the rows themselves are drawn by main_tick
    ''' through drawMenu. The sprite moves down one lineHeight per index, so it stays level with the
    ''' selected row.
    ''' </summary>
    Sub Tick(ByVal e As Graphics)
        If items.Count = 0 Then Exit Sub
        If bMenuON Then
            If index > -1 Then
                'Construimos la imagen si tiene este elemento
                Try
                    ' Example: index 2, lineHeight 25, textureTop 100 puts the sprite at y = (50 +
                    ' 100) * height_Coef, with size 200 * height_Coef * imageScale on each side.
                    ' Drawing errors are swallowed.
                    If items(index).bDrawTexture Then e.DrawSprite(items(index).texturePreview, textureLeft * width_Coef, ((lineHeight * index) + textureTop) * height_Coef, textureWidth * height_Coef * items(index).imageScale, textureHeight * height_Coef * items(index).imageScale, 0)
                Catch

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for Enter while the menu is on; Up and Down move the selection and return
    ''' False. Any key that reaches here while the menu is on first stops whichever phone scripts
    ''' are running and removes the phone.
    ''' </summary>
    Function keydown(key As System.Windows.Forms.Keys) As Boolean
        If Not bMenuON Then Return False
        If Native.Function.Call(Of Int32)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphone") > 0 Then
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphone")
            Native.Function.Call("DESTROY_MOBILE_PHONE")
        End If
        If Native.Function.Call(Of Int32)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphoneMain") > 0 Then
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneMain")
            Native.Function.Call("DESTROY_MOBILE_PHONE")
        End If
        If Native.Function.Call(Of Int32)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", "SPcellphoneNetwork") > 0 Then
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "SPcellphoneNetwork")
            Native.Function.Call("DESTROY_MOBILE_PHONE")
        End If
        If key = System.Windows.Forms.Keys.Up Then
            index -= 1
            SomeNativeCalls.playSound("radio_click", -1)
        ElseIf key = System.Windows.Forms.Keys.Down Then
            index += 1
            SomeNativeCalls.playSound("radio_click", -1)
        ElseIf key = System.Windows.Forms.Keys.Enter Then
            SomeNativeCalls.playSound("radio_click", -1)
            Return True
        End If

        ' Wraps the selection at both ends: with 3 items, Up from 0 gives -1, which becomes 2, and
        ' Down from 2 gives 3, which becomes 0.
        If index > items.Count - 1 Then index = 0
        If index < 0 Then index = items.Count - 1

        Return False
    End Function

    ''' <summary>
    ''' Native-call version of the row painter. In fill style, the selected row uses the selection
    ''' colours with no shadow. In line style, every row looks the same and drawMenu draws the
    ''' underline separately. textAdd2 is not drawn by this version.
    ''' </summary>
    Private Sub drawTextAuxEffect(ByVal text As String, ByVal textAdd2 As String, ByVal x As Double, ByVal y As Double, ByVal bSelected As Boolean, ByVal pFont As Font)
        If Not lineSelectionStyle Then
            'Efectocascada mode
            If bSelected Then
                ' The background box sits at x + 148, so with x = 20 it lands at 168, the same x
                ' that drawMenu uses for its separator strips.
                drawRect((x + 148) * width_Coef, (y + pFont.Height * 0.4) * height_Coef, backGroundWidth * width_Coef, pFont.Height + 7 * height_Coef, textSelBackColor)
                drawText(text, x * width_Coef, y * height_Coef + YOffset, textSelColor, pFont)
            Else
                drawRect((x + 148) * width_Coef, (y + pFont.Height * 0.4) * height_Coef, backGroundWidth * width_Coef, pFont.Height + 7 * height_Coef, textBackColor)
                drawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)
            End If
            Return
        End If

        drawRect((x + 148) * width_Coef, (y + pFont.Height * 0.4) * height_Coef, backGroundWidth * width_Coef, pFont.Height + 7 * height_Coef, textBackColor)
        ' Shadow copy drawn 2 units right and down before the main text, so the main text covers
        ' it; it is skipped when the font has an edge effect instead.
        If Not bUseBorderInsteadOfShadow Then drawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef + YOffset, textShadowColor, pFont)
        drawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)
    End Sub

    ''' <summary>
    ''' Graphics-object version of the same layout. It also draws textAdd2 inside a textAddWidth by
    ''' lineHeight box aligned by descrAdd2Aligment, so it can sit at the right end of the row.
    ''' </summary>
    Private Sub drawTextAuxEffect(e As Graphics, ByVal text As String, ByVal textAdd2 As String, ByVal x As Double, ByVal y As Double, ByVal bSelected As Boolean, ByVal pFont As Font)
        If Not lineSelectionStyle Then
            'Efectocascada mode
            If bSelected Then
                e.DrawRectangle((x + 148) * width_Coef, (y + pFont.Height * 0.4) * height_Coef, backGroundWidth * width_Coef, pFont.Height + 7 * height_Coef, textSelBackColor)
                e.DrawText(text, x * width_Coef, y * height_Coef + YOffset, textSelColor, pFont)
                If Not textAdd2 = "" Then e.DrawText(textAdd2, New System.Drawing.RectangleF(x * width_Coef, y * height_Coef + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textSelColor, pFont)
            Else
                e.DrawRectangle((x + 148) * width_Coef, (y + pFont.Height * 0.4) * height_Coef, backGroundWidth * width_Coef, pFont.Height + 7 * height_Coef, textBackColor)
                e.DrawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)
                If Not textAdd2 = "" Then e.DrawText(textAdd2, New System.Drawing.RectangleF(x * width_Coef, y * height_Coef + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textColor, pFont)
            End If
            Return
        End If

        e.DrawRectangle((x + 148) * width_Coef, (y + pFont.Height * 0.4) * height_Coef, backGroundWidth * width_Coef, pFont.Height + 7 * height_Coef, textBackColor)
        If Not bUseBorderInsteadOfShadow Then e.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef + YOffset, textShadowColor, pFont)
        e.DrawText(text, x * width_Coef, y * height_Coef + YOffset, textColor, pFont)
        If Not textAdd2 = "" Then
            ' The aligned extra text also gets its own shadow, offset by the same 2 units as the
            ' main text.
            If Not bUseBorderInsteadOfShadow Then e.DrawText(textAdd2, New System.Drawing.RectangleF((x + 2) * width_Coef, (y + 2) * height_Coef + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textShadowColor, pFont)
            e.DrawText(textAdd2, New System.Drawing.RectangleF(x * width_Coef, y * height_Coef + YOffset, textAddWidth, lineHeight), descrAdd2Aligment, textColor, pFont)
        End If
    End Sub

    ''' <summary>
    ''' Turns one key press into text and appends it to the ByRef string. Enter, Windows keys and
    ''' modifier or lock keys add nothing, and Backspace removes one character if there is one.
    ''' Other keys are mapped from their Keys name to a character.
    ''' </summary>
    Private Sub getInputAux(ByVal key As System.Windows.Forms.Keys, ByRef text As String)
        If key = System.Windows.Forms.Keys.Enter OrElse key = System.Windows.Forms.Keys.RWin OrElse key = System.Windows.Forms.Keys.LWin Then
            Exit Sub
        ElseIf key = System.Windows.Forms.Keys.Delete OrElse key = System.Windows.Forms.Keys.Alt OrElse key = System.Windows.Forms.Keys.Control OrElse key = System.Windows.Forms.Keys.ControlKey OrElse key = System.Windows.Forms.Keys.LControlKey OrElse key = System.Windows.Forms.Keys.RControlKey OrElse key = System.Windows.Forms.Keys.LMenu OrElse key = System.Windows.Forms.Keys.RMenu OrElse key = System.Windows.Forms.Keys.CapsLock OrElse key = System.Windows.Forms.Keys.Tab OrElse key = System.Windows.Forms.Keys.Menu Then
            Exit Sub
        ElseIf key = System.Windows.Forms.Keys.Back Then
            If text.Length > 0 Then text = text.Substring(0, text.Length - 1)
            Exit Sub
        End If

        ' The key's enum name, lower-cased, is the starting text; for example, Keys.A gives "a".
        Dim aux As String = CType(key, System.Windows.Forms.Keys).ToString.ToLower
        If key = System.Windows.Forms.Keys.OemPeriod OrElse key = System.Windows.Forms.Keys.Decimal OrElse key = System.Windows.Forms.Keys.Oemtilde Then aux = "."
        If key = System.Windows.Forms.Keys.ShiftKey OrElse key = System.Windows.Forms.Keys.RShiftKey OrElse key = System.Windows.Forms.Keys.LShiftKey OrElse key = System.Windows.Forms.Keys.ControlKey OrElse key = System.Windows.Forms.Keys.RControlKey OrElse key = System.Windows.Forms.Keys.LControlKey Then
            aux = ""
        ElseIf aux = "space" Then
            aux = " "
        ElseIf aux = "oemminus" OrElse aux = "subtract" Then
            aux = "-"
        ElseIf aux = "oemplus" Then
            aux = "+"
        ElseIf aux.Length = 2 AndAlso aux.Substring(0, 1) = "d" Then
            aux = aux.Substring(1, 1)
        ElseIf aux.Length = 7 AndAlso aux.Substring(0, 6) = "numpad" Then
            aux = aux.Substring(6, 1)
        ElseIf aux = "up" OrElse aux = "down" OrElse aux = "left" OrElse aux = "right" Then
            aux = ""
        End If

        If Not aux = "" Then
            ' Shift is read from the live keyboard state at the moment of the call. Shifted digits
            ' map to their symbols where listed, minus becomes underscore, and anything else is
            ' upper-cased, such as "a" to "A".
            If GTA.Game.isKeyPressed(System.Windows.Forms.Keys.ShiftKey) Then
                If aux = "-" Then
                    aux = "_"
                ElseIf key = System.Windows.Forms.Keys.D1 Then
                    aux = "!"
                ElseIf key = System.Windows.Forms.Keys.D2 Then
                    aux = "@"
                ElseIf key = System.Windows.Forms.Keys.D3 Then
                    aux = "#"
                ElseIf key = System.Windows.Forms.Keys.D4 Then
                    aux = "$"
                ElseIf key = System.Windows.Forms.Keys.D5 Then
                    aux = "%"
                ElseIf key = System.Windows.Forms.Keys.D7 Then
                    aux = "&"
                ElseIf key = System.Windows.Forms.Keys.D8 Then
                    aux = "*"
                ElseIf key = System.Windows.Forms.Keys.D9 Then
                    aux = "("
                ElseIf key = System.Windows.Forms.Keys.D0 Then
                    aux = ")"
                Else
                    aux = aux.ToUpper
                End If
            End If
            text += aux
        End If
    End Sub

    ''' <summary>
    ''' Edits the current item's descriptionAdd as a number field. The key is first converted into a
    ''' scratch string, and it is applied for real only if that result is numeric or the key is
    ''' Backspace, a decimal-point key or a minus key.
    ''' </summary>
    Public Function getKeyInputDouble(ByVal key As System.Windows.Forms.Keys) As String
        '===descriptionAdd
        Dim s As String = ""
        getInputAux(key, s)
        ' The explicit key checks are needed because Backspace yields an empty string and "."
        ' alone is not numeric, so IsNumeric would reject both.
        If IsNumeric(s) OrElse key = System.Windows.Forms.Keys.Back OrElse key = System.Windows.Forms.Keys.OemPeriod OrElse key = System.Windows.Forms.Keys.Decimal OrElse key = System.Windows.Forms.Keys.Oemtilde OrElse key = System.Windows.Forms.Keys.OemMinus OrElse key = System.Windows.Forms.Keys.Subtract Then getInputAux(key, items(index).descriptionAdd)

        Return items(index).descriptionAdd
    End Function

    ''' <summary>
    ''' Same scratch-string test as getKeyInputDouble, but no decimal keys are allowed, and minus is
    ''' accepted only when bNonNegative is False.
    ''' </summary>
    Public Function getKeyInputInteger(ByVal key As System.Windows.Forms.Keys, Optional ByVal bNonNegative As Boolean = False) As String
        '===descriptionAdd
        Dim s As String = ""
        getInputAux(key, s)
        If IsNumeric(s) OrElse key = System.Windows.Forms.Keys.Back OrElse (Not bNonNegative AndAlso (key = System.Windows.Forms.Keys.OemMinus OrElse key = System.Windows.Forms.Keys.Subtract)) Then getInputAux(key, items(index).descriptionAdd)

        Return items(index).descriptionAdd
    End Function

    ''' <summary>
    ''' Applies any key to the current item's descriptionAdd with no filtering and returns the
    ''' updated text.
    ''' </summary>
    Public Function getKeyInput(ByVal key As System.Windows.Forms.Keys) As String
        '===descriptionAdd
        getInputAux(key, items(index).descriptionAdd)

        Return items(index).descriptionAdd
    End Function

    ''' <summary>
    ''' Draws text with native calls. The text scale grows with the font height relative to 20:
    ''' height 20 keeps 0.19 by 0.3, and height 30 gives 0.285 by 0.45. y arrives as a Short, so a
    ''' fractional pixel position is rounded.
    ''' </summary>
    Private Sub drawText(ByVal s As String, ByVal x As Double, ByVal y As Short, ByVal col As Color, Optional ByVal pFont As Font = Nothing)
        Dim scaling As Double = 1
        If Not pFont Is Nothing Then scaling = pFont.Height / 20
        Native.Function.Call("SET_TEXT_SCALE", 0.19 * scaling, 0.3 * scaling)
        Native.Function.Call("SET_TEXT_DROPSHADOW", False)
        ' An edge-effect font adds an outline in its effect colour; the drop shadow is always
        ' switched off here.
        If Not pFont Is Nothing AndAlso pFont.Effect = FontEffect.Edge Then Native.Function.Call("SET_TEXT_EDGE", 1, CInt(pFont.EffectColor.R), CInt(pFont.EffectColor.G), CInt(pFont.EffectColor.B), CInt(pFont.EffectColor.A))
        Native.Function.Call("SET_TEXT_COLOUR", CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A))
        ' The native text call takes screen fractions, so pixel positions are divided by the
        ' current resolution.
        Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", x / Game.Resolution.Width, y / Game.Resolution.Height, "STRING", s)
    End Sub

    ''' <summary>
    ''' Converts a pixel rectangle to screen fractions for the native draw_rect call.
    ''' </summary>
    Private Sub drawRect(ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal col As Color)
        Native.Function.Call("draw_rect", x / Game.Resolution.Width, y / Game.Resolution.Height, w / Game.Resolution.Width, h / Game.Resolution.Height, CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A))
    End Sub

    ''' <summary>
    ''' Draws a horizontal bar by moving x to the midpoint of x and xF. For example, x 20 and xF 270
    ''' give w 250 and x 145. y only changes if yF differs from y.
    ''' </summary>
    Private Sub drawLine(ByVal x As Double, ByVal y As Double, ByVal xF As Double, ByVal yF As Double, ByVal h As Double, ByVal col As Color)
        Dim w As Double = Math.Abs(xF - x)
        x += w * 0.5
        y += Math.Abs(yF - y)
        Native.Function.Call("draw_rect", x / Game.Resolution.Width, y / Game.Resolution.Height, w / Game.Resolution.Width, h / Game.Resolution.Height, CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A))
    End Sub

    ''' <summary>
    ''' Paints the title, every row and, for the selected row, the underline and description blocks.
    ''' It also works out bMouseOver, which main_tick uses to pick the cursor image after this call.
    ''' </summary>
    Private Sub drawMenu()
        If bMenuON Then
            If items.Count = 0 Then
                ' An empty menu gets a placeholder item and nothing is drawn this frame; the
                ' placeholder shows on the next call.
                items.Add(New TMenuItem("no items", ""))
                Exit Sub
            End If

            'Drawing title
            drawTextAuxEffect(menuTitle, "", 20, lineHeight, False, fontAux)

            Dim yPos As Short
            ' Reset every frame, so the link cursor shows only while the pointer is over some row
            ' during this frame.
            bMouseOver = False
            For Each riga As TMenuItem In items
                ' Rows start below the title gap. With lineHeight 25 and spaceAfterTitle 40, row 0
                ' is at 65 and row 2 at 115. After the loop, yPos keeps the last row's position,
                ' which the bottom description block relies on.
                yPos = (lineHeight + spaceAfterTitle) + lineHeight * items.IndexOf(riga)
                drawTextAuxEffect(riga.description + riga.descriptionAdd, riga.descriptionAdd2, 20, yPos, index = items.IndexOf(riga), fontAux)

                ' Hover counts when the pointer is between x 20 and 250 and within 5 units of a
                ' row's unscaled y; the row test does not use the coefficients.
                If fakeMousePos.X > 20 AndAlso fakeMousePos.X < 250 AndAlso Math.Abs(fakeMousePos.Y - ((lineHeight + spaceAfterTitle) + lineHeight * items.IndexOf(riga))) < 5 Then
                    bMouseOver = True
                End If
            Next

            If index > -1 Then
                If lineSelectionStyle Then
                    ' Underline under the selected row, drawn as a 3-unit bar from x 20 to 270.
                    ' The shadow bar sits 2 units below the main bar. For index 1: (25 + 40 + 23)
                    ' + 25 = 113, times height_Coef.
                    If Not bUseBorderInsteadOfShadow Then drawLine(20 * width_Coef, ((lineHeight + spaceAfterTitle) + 25) * height_Coef + (lineHeight * index) * height_Coef, 270 * width_Coef, ((lineHeight + spaceAfterTitle) + 25) * height_Coef + (lineHeight * index) * height_Coef, 3 * height_Coef, textShadowColor)
                    drawLine(20 * width_Coef, ((lineHeight + spaceAfterTitle) + 23) * height_Coef + (lineHeight * index) * height_Coef, 270 * width_Coef, ((lineHeight + spaceAfterTitle) + 23) * height_Coef + (lineHeight * index) * height_Coef, 3 * height_Coef, textColor)
                End If

                'Drawing item picture
                Try
                    If items(index).bDrawTexture Then
                    End If
                Catch

                End Try

                '++Drawing fulldescription
                If full_descriptionPos = descrPosition.right Then
                    ' Right-hand placement starts just below the preview sprite drawn by Tick.
                    ' With index 0 and the defaults, that is 0 + 100 + 200 + 10 = 310, at x =
                    ' backGroundWidth + 20. Lines are 16 apart, and an extra 16 gap separates the
                    ' fixed lines.
                    Dim yPos2 As Short = (lineHeight * index) + textureTop + textureHeight + 10
                    For Each s As String In items(index).description_full
                        drawTextAuxEffect(s, "", backGroundWidth + 20, yPos2, False, fontFullDescr)
                        yPos2 += 16
                    Next


                    If description_fixed.Count > 0 Then
                        yPos2 += 16
                        For Each s As String In description_fixed
                            drawTextAuxEffect(s, "", backGroundWidth + 20, yPos2, False, fontFullDescr)
                            yPos2 += 16
                        Next
                    End If
                Else
                    If items(index).description_full.Count > 0 Then
                        ' Bottom placement continues from the last row. With three rows, yPos is
                        ' 115, the separator is at 142, and the first description line is at 120 +
                        ' 25 = 145; each further line is 20 lower.
                        Dim linePos As Short = yPos + lineHeight + 2
                        yPos += 5
                        For Each s As String In items(index).description_full
                            drawTextAuxEffect(s, "", 20, yPos + lineHeight, False, fontFullDescr)
                            yPos += 20
                        Next

                        ' White separator from the left edge to 80% of backGroundWidth, plus a
                        ' 2-pixel strip in the selection background colour at x 168.
                        drawLine(0, linePos * height_Coef, (backGroundWidth - (backGroundWidth * 0.2)) * width_Coef, linePos * height_Coef, 3 * height_Coef, Color.White)
                        drawRect(168 * width_Coef, linePos * height_Coef, backGroundWidth * width_Coef, 2, textSelBackColor)
                    End If

                    If description_fixed.Count > 0 Then
                        ' The fixed block continues from wherever the full description left yPos,
                        ' so it stacks beneath it rather than overlapping.
                        Dim linePos As Short = yPos + lineHeight + 2
                        yPos += 5

                        For Each s As String In description_fixed
                            drawTextAuxEffect(s, "", 20, yPos + lineHeight, False, fontFullDescr)
                            yPos += 20
                        Next

                        drawRect(168 * width_Coef, linePos * height_Coef, backGroundWidth * width_Coef, 2, textSelBackColor)
                    End If


                End If

                '--Drawing fulldescription
            End If
        End If
    End Sub

    ''' <summary>
    ''' Terminates the named script only if an instance is running, and reports whether it did, so
    ''' main_tick restarts just the scripts it actually stopped.
    ''' </summary>
    Private Function killScript(ByVal sScript As String) As Boolean
        If Native.Function.Call(Of Int32)("GET_NUMBER_OF_INSTANCES_OF_STREAMED_SCRIPT", sScript) > 0 Then
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", sScript)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs each frame. It first performs any pending delayed phone-script restart, then draws the
    ''' menu, moves and draws the mouse cursor, and handles controller input. It returns True only
    ''' on the frame the controller A button is pressed.
    ''' </summary>
    Function main_tick() As Boolean

        ' The restart is attempted once per arming, 1500 ms after the constructor or Hide. If the
        ' menu is on at that moment, the restart is dropped and this frame returns without
        ' drawing.
        If bRestartPhoneScripts AndAlso Now.Subtract(timerRestartPhoneScripts).TotalMilliseconds > 1500 Then
            bRestartPhoneScripts = False

            If bMenuON Then Return False

            Dim varList As List(Of String) = New List(Of String)

            If killScript("SPcellphoneMain") Then varList.Add("SPcellphoneMain")
            If killScript("SPcellphone") Then varList.Add("SPcellphone")
            If killScript("SPcellphoneNetwork") Then varList.Add("SPcellphoneNetwork")


            For Each s As String In varList
                Native.Function.Call("REQUEST_SCRIPT", s)
            Next

            Dim startTime As Date = Now
            Dim loadState As Integer = 0
            ' Waits at least 5 ms, then polls until every restarted script has loaded, giving up
            ' after 500 ms. If none were running, varList is empty, 0 equals 0 on the first pass,
            ' and nothing is started.
            While True
                GTA.Game.WaitInCurrentScript(5)
                If Now.Subtract(startTime).TotalMilliseconds > 500 Then 'Wait max 500ms
                    loadState = -1
                    Exit While
                End If

                Dim loadedCells As Short = 0
                For Each s As String In varList
                    If Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", s) Then loadedCells += 1
                Next
                If loadedCells = varList.Count Then Exit While
            End While

            ' Starts the scripts only if all of them loaded in time; on a timeout none are
            ' started.
            If Not loadState = -1 Then
                For Each s As String In varList
                    Native.Function.Call("START_NEW_SCRIPT", s, 16888)
                Next
            End If
        End If

        If Not bMenuON Then
            Return False
        End If

        drawMenu()

        ' While the mouse is enabled, camera controls are turned off once per arming, and the
        ' arming comes from bInitMouse. Disabling the mouse turns them back on and re-arms the
        ' shutoff.
        If mouseEnabled Then
            If bInitMouse Then
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 0)

                bInitMouse = False
                bFinishMouse = True
            End If

            ' The cursor textures are looked up by name in the "computer" texture dictionary; the
            ' lookup is retried each frame until the dictionary handle is positive.
            If cursorIcon = -1 Then
                Dim found_cursor As Integer = Native.Function.Call(Of Integer)("load_txd", "computer")
                If found_cursor > 0 Then
                    cursorIcon = Native.Function.Call(Of Integer)("GET_TEXTURE", found_cursor, "mousepointer")
                    cursorLinkIcon = Native.Function.Call(Of Integer)("GET_TEXTURE", found_cursor, "mouselink")
                End If
            End If


            ' Mouse movement is doubled, then clamped to the screen, so the cursor cannot leave
            ' the visible area.
            fakeMousePos.X += GTA.Game.Mouse.MovementPixel.X * 2
            fakeMousePos.Y += GTA.Game.Mouse.MovementPixel.Y * 2

            If fakeMousePos.X < 0 Then fakeMousePos.X = 0
            If fakeMousePos.Y < 0 Then fakeMousePos.Y = 0

            If fakeMousePos.X > GTA.Game.Resolution.Width Then fakeMousePos.X = GTA.Game.Resolution.Width
            If fakeMousePos.Y > GTA.Game.Resolution.Height Then fakeMousePos.Y = GTA.Game.Resolution.Height

            ' The *100 and /100 cancel out, leaving a plain fraction: X 960 on a 1920-wide screen
            ' gives 0.5.
            mouseXPercent = ((fakeMousePos.X * 100) / GTA.Game.Resolution.Width) / 100
            mouseYPercent = ((fakeMousePos.Y * 100) / GTA.Game.Resolution.Height) / 100


            ' The link-style pointer is shown while drawMenu found the cursor over a row this
            ' frame.
            If Not bMouseOver Then
                Native.Function.Call("DRAW_SPRITE", cursorIcon, mouseXPercent, mouseYPercent, 0.04, 0.056, 0, 255, 255, 255, 255)
            Else
                Native.Function.Call("DRAW_SPRITE", cursorLinkIcon, mouseXPercent, mouseYPercent, 0.04, 0.056, 0, 255, 255, 255, 255)
            End If
        Else
            If bFinishMouse Then
                bInitMouse = True
                bFinishMouse = False
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 1)
            End If
        End If

        ' On a controller, D-pad left moves the selection up and right moves it down, both through
        ' keydown, so they wrap and stop the phone scripts the same way keys do. A is reported
        ' both through bEnterPressed and the True return value.
        If Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER") Then
            If Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, CInt(BUTTON_DPAD_LEFT)) Then
                keydown(System.Windows.Forms.Keys.Up)
                Return False
            ElseIf Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, CInt(BUTTON_DPAD_RIGHT)) Then
                keydown(System.Windows.Forms.Keys.Down)
                Return False
            ElseIf Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", 0, CInt(BUTTON_A)) Then
                bEnterPressed = True
                Return True
            End If

            Return False
        End If

        Return False
    End Function

End Class
