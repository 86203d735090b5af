' Collects the script's shared helpers: native wrappers for sounds, particle effects, animations,
' cameras and wanted level, and self-contained pieces such as a mounted minigun, an audio player
' with MCI and NAudio back ends, a two-player looper, on-screen message drawing and string
' encryption. The constructor loads the main INI file, sets screen scale factors against a
' 1680x1050 reference and creates the controller reader. tick refreshes those factors every two
' seconds, and the text drawing reads them. createObject, hideObject and createVehicle share idle
' and protected pools, so a hidden object is reused by the next request for its model and
' handed-out entities are not taken again.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class SomeNativeCalls
    ''' <summary>
    ''' Values written to mouseWheelState by updateMouseWheel.
    ''' </summary>
    Public Enum TMouseWheelState
        scrollUp = 0
        scrollDown = 1
        none = 2
    End Enum

    ''' <summary>
    ''' Hitscan gun fired from an offset on veh or obj, with veh taking precedence when both are
    ''' set. Each shot plays trace, muzzle and casing effects and fires one bullet toward the
    ''' target. The shot can be spread by recoilAmount and rate-limited by timeWaitShootAgain
    ''' milliseconds.
    ''' </summary>
    Public Class TMinigun
        Public veh As Vehicle = Nothing
        Public obj As GTA.Object = Nothing
        Public FXOffset As Vector3
        Public shootOffset As Vector3
        Public muzSize As Double = 1
        Public traceSize As Double = 1
        Public damage As Integer = 100
        Public muzFXName As String = "muz_minigun"
        Public traceFXName As String = "wpn_bullet_trace"
        Public range As Double = 200
        Public bulletsFXName As String = "weap_ejected_rifle"
        Public bulletsSize As Double = 2
        Public bulletsFXOffset As Vector3
        Public timeWaitShootAgain As Double = 0

        Dim timeWait As DateTime = Now

        Public recoilAmount As Double = 0
        Public Function shoot(ByVal targetPos As Vector3) As Boolean
            Try
                ' With a positive wait, a shot is refused with False until that many milliseconds
                ' have passed since the last accepted shot; 0 turns the limit off.
                If timeWaitShootAgain > 0 Then
                    If Now.Subtract(timeWait).TotalMilliseconds >= timeWaitShootAgain Then
                        timeWait = Now
                    Else
                        Return False
                    End If
                End If

                Dim throwDir As Vector3
                Dim fxPos As Vector3
                Dim bulletsFXPos As Vector3
                Dim realPos As Vector3
                Dim targetWithRecoil As Vector3
                Dim heading As Vector3
                Dim destPos As Vector3

                ' Muzzle, effect and casing positions are offsets in the carrier's local space;
                ' with no carrier nothing is fired.
                If veh IsNot Nothing Then
                    realPos = veh.GetOffsetPosition(shootOffset)
                    fxPos = veh.GetOffsetPosition(FXOffset)
                    bulletsFXPos = veh.GetOffsetPosition(bulletsFXOffset)
                ElseIf obj IsNot Nothing Then
                    realPos = obj.GetOffsetPosition(shootOffset)
                    fxPos = obj.GetOffsetPosition(FXOffset)
                    bulletsFXPos = obj.GetOffsetPosition(bulletsFXOffset)
                Else
                    Return False
                End If

                targetWithRecoil = targetPos

                throwDir = Vector3.Normalize(targetPos - realPos)
                destPos = realPos + throwDir * range

                ' Recoil moves the aim point to a random spot within recoilAmount of the target
                ' before the direction is taken. The bullet's end point lies range units along
                ' that direction, so with range 200 the bullet travels 200 units whatever the
                ' target's distance.
                throwDir = Vector3.Normalize(targetWithRecoil.Around(recoilAmount) - realPos)
                heading = Helper.DirectionToRotation(throwDir, 0)
                destPos = realPos + throwDir * range

                ' The trace effect uses the muzzle heading with -90 added to its X rotation; both
                ' effects spawn at fxPos.
                If traceFXName <> "" Then
                    'start bullet trace fx
                    [Function].Call("TRIGGER_PTFX", traceFXName, fxPos.X, fxPos.Y, fxPos.Z, -90.0 + heading.X, 0, heading.Z, traceSize)
                End If

                If muzFXName <> "" Then
                    'start muzzle fx
                    [Function].Call("TRIGGER_PTFX", muzFXName, fxPos.X, fxPos.Y, fxPos.Z, heading.X, 0, heading.Z, muzSize)
                End If

                ' The casing effect is attached only when the gun is mounted on an object;
                ' vehicle-mounted guns skip it.
                If bulletsFXName <> "" Then
                    'start bullets fx
                    If obj IsNot Nothing Then
                        [Function].Call("TRIGGER_PTFX_ON_OBJ", bulletsFXName, obj, bulletsFXPos.X, bulletsFXPos.Y, bulletsFXPos.Z, 0, 90.0, 0, bulletsSize)
                    End If
                End If

                'shoot
                [Function].Call("FIRE_SINGLE_BULLET", realPos.X, realPos.Y, realPos.Z, destPos.X, destPos.Y, destPos.Z, damage)

                Return True
            Catch ex As Exception
                ' Any exception is printed to the console and reported as no shot.
                Game.Console.Print("Error shooting minigun: " & ex.Message)
            End Try

            Return False
        End Function

    End Class
    ''' <summary>
    ''' Plays one audio file either through Windows MCI commands on a named alias or through an
    ''' NAudio player, chosen by the bUseNaudio2 setting in the script's INI file. Every method does
    ''' nothing until the constructor sets bWorking, so a failed load leaves a silent but usable
    ''' instance. Looping is polled: loopTick must be called regularly to restart the sound near its
    ''' end.
    ''' </summary>
    Public Class BRIROVIASoundPlayer
        Public sAlias As String
        Private bWorking As Boolean = False
        Private loopSound As Boolean = False
        Private loopingSound As Boolean = False
        ''' <summary>
        ''' Length reported by the active back end at load time, cached for loopTick.
        ''' </summary>
        Public lenght As Integer
        Private nPlayer As NAudioPlayer
        Private bUseNaudio2 As Boolean = True

        Public Sub New(ByVal sFile As String, ByVal pAlias As String)
            ' A missing file throws out of the constructor; later failures are swallowed and only
            ' leave bWorking False.
            If Not File.Exists(sFile) Then Throw New Exception("File not found: " & sFile)

            Try
                Dim sFileIni As String = Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
                ' The INI name is the assembly name with its last four characters replaced by
                ' .ini, so a name such as Example.net becomes Example.ini, in .\Scripts.
                sFileIni = sFileIni.Substring(0, sFileIni.Length - 4) & ".ini"
                Dim dVolMulti As Double
                Dim iniFile As New CustomIniFile(".\Scripts\" & sFileIni)

                ' When the key is missing, 0 is written on both OS branches, so the MCI back end
                ' is the default.
                If iniFile.ReadINI("bUseNaudio2", "general", "") = "" Then
                    Dim osVersion As Version = Environment.OSVersion.Version
                    If osVersion.Major >= 6 AndAlso osVersion.Minor >= 1 Then
                        iniFile.WriteINI("bUseNaudio2", "general", "0")
                    Else
                        iniFile.WriteINI("bUseNaudio2", "general", "0")
                    End If
                End If

                ' Only the exact text 1 selects NAudio.
                bUseNaudio2 = iniFile.ReadINI("bUseNaudio2", "general", "1") = "1"

                If iniFile.ReadINI("NAudioVolume", "general", "") = "" Then
                    iniFile.WriteINI("NAudioVolume", "general", "1.5")
                End If
                ' The volume multiplier defaults to 1.5, and an unparsable value is reset to 1.5
                ' in the file; parsing follows the current culture.
                If Double.TryParse(iniFile.ReadINI("NAudioVolume", "general", "1.5"), dVolMulti) = False Then
                    dVolMulti = 1.5
                    iniFile.WriteINI("NAudioVolume", "general", "1.5")
                End If

                If Not bUseNaudio2 Then
                    ' MCI aliases must be unique across all players; a duplicate throws into the
                    ' outer Catch and leaves this player inactive.
                    If BRIROVIASoundAliasList.Contains(pAlias) Then Throw New Exception("Alias already exists: " & pAlias)

                    sAlias = pAlias
                    ' The path is quoted so that file names with spaces open as one argument.
                    mciSendString("Open """ & sFile & """ alias " & pAlias, 0, 0, 0)
                    bWorking = True
                Else
                    Try
                        nPlayer = New NAudioPlayer(sFile)
                        nPlayer.setVolume(dVolMulti)
                        bWorking = True
                    Catch
                        Game.Console.Print("Error loading NAudio player")
                    End Try
                End If

                BRIROVIASoundAliasList.Add(sAlias)
                ' lenght is read after bWorking is set, because getLength returns 0 for an
                ' inactive player.
                lenght = getLength()
            Catch
            End Try
        End Sub
        Public Sub play(Optional ByVal bFromBeginning As Boolean = True)
            ' Plays once: both loop flags are cleared so loopTick will not restart the sound. With
            ' bFromBeginning the MCI alias is rewound first.
            If Not bWorking Then Exit Sub

            If bUseNaudio2 Then
                nPlayer.play(bFromBeginning)
            Else
                If bFromBeginning Then
                    mciSendString("seek " & sAlias & " to start", 0, 0, 0)
                End If

                mciSendString("play " & sAlias, 0, 0, 0)
            End If

            loopSound = False
            loopingSound = False
        End Sub
        Public Sub playLooping(Optional ByVal bFromBeginning As Boolean = True)
            If Not bWorking Then Exit Sub

            If bUseNaudio2 Then
                nPlayer.play(bFromBeginning)
            Else
                If bFromBeginning Then
                    mciSendString("seek " & sAlias & " to start", 0, 0, 0)
                End If

                mciSendString("play " & sAlias, 0, 0, 0)
            End If

            ' loopSound keeps the request to loop across pause and resume; loopingSound is the
            ' flag that loopTick checks.
            loopSound = True
            loopingSound = True
        End Sub
        Public Function getLength() As Integer
            If Not bWorking Then Return 0

            If bUseNaudio2 Then
                Return nPlayer.length
            End If

            Try
                Dim retValue As String
                retValue = Space(128)
                ' Queries the length through MCI and parses the padded reply; any failure,
                ' including a non-numeric reply, gives 0.
                mciSendString("status " & sAlias & " length", retValue, 255, 0)
                Return Integer.Parse(retValue.Trim)
            Catch
                Return 0
            End Try
        End Function
        Private retMsg As String
        Public Function getPosition() As Integer
            If Not bWorking Then Return 0

            If bUseNaudio2 Then
                Return nPlayer.getPosition()
            End If

            Try
                retMsg = Space(128)
                ' The time format is set to milliseconds before each position query, so the result
                ' can be compared with lenght.
                mciSendString("set " & sAlias & " time format milliseconds", 0, 0, 0)
                mciSendString("status " & sAlias & " position", retMsg, 128, 0)

                Return Integer.Parse(retMsg.Trim)
            Catch
                Return 0
            End Try
        End Function

        Public Sub loopTick()
            If Not bWorking Then Exit Sub

            If loopingSound Then
                ' Restarts from the beginning once the position is within 15 ms of the end. With
                ' lenght 4000 and position 3990 the difference is -10, above -15, so the sound
                ' restarts.
                If getPosition() - lenght > -15 Then
                    playLooping()
                End If
            End If
        End Sub
        Public Sub stopSound()
            If Not bWorking Then Exit Sub

            loopSound = False
            loopingSound = False

            If bUseNaudio2 Then
                nPlayer.stopPlay()
            Else
                mciSendString("stop " & sAlias, 0, 0, 0)
            End If
        End Sub

        Public Sub pauseSound()
            If Not bWorking Then Exit Sub

            If bUseNaudio2 Then
                nPlayer.pausePlay()
            Else
                mciSendString("pause " & sAlias, 0, 0, 0)
            End If

            ' Pausing stops loopTick from restarting the sound but keeps loopSound, so resumeSound
            ' can restore looping.
            loopingSound = False
        End Sub
        Public Sub resumeSound()
            If Not bWorking Then Exit Sub

            If bUseNaudio2 Then
                nPlayer.play(False)
            Else
                mciSendString("resume " & sAlias, 0, 0, 0)
            End If

            ' Looping resumes only if playLooping had requested it before the pause.
            loopingSound = loopSound
        End Sub
        Public Sub seek(ByVal iPosition As Integer)
            If Not bWorking Then Exit Sub

            If bUseNaudio2 Then
                nPlayer.seek(iPosition)
            Else
                mciSendString("seek " & sAlias & " to " & iPosition, 0, 0, 0)
            End If
        End Sub
        Public Sub delete()
            If Not bWorking Then Exit Sub

            ' Only the MCI back end has an alias to close and release; in NAudio mode only the
            ' loop flags are cleared.
            If Not bUseNaudio2 Then
                mciSendString("close " & sAlias, 0, 0, 0)
                BRIROVIASoundAliasList.Remove(sAlias)
            End If
            loopingSound = False
            loopSound = False
        End Sub
    End Class


    ''' <summary>
    ''' Loops a sound without a gap by alternating two players. When the active one is within
    ''' timeChange ms of its end, the other starts from the beginning while the first plays out, so
    ''' the two overlap briefly. loopTick must be called regularly while looping.
    ''' </summary>
    Public Class TSmoothSoundChange
        Private playerOne As BRIROVIASoundPlayer
        Private playerTwo As BRIROVIASoundPlayer
        Public actualPlayer As BRIROVIASoundPlayer
        Public oldPlayer As BRIROVIASoundPlayer
        Private bUsingPlayerOne As Boolean = True
        Public looping As Boolean = False
        Public Sub loopTick(Optional ByVal timeChange As Short = 15)
            'check if any player is looping
            If looping Then
                ' With the default of 15 and a 4000 ms sound, the switch happens once the position
                ' passes 3985.
                If actualPlayer.getPosition() > actualPlayer.lenght - timeChange Then
                    'switch
                    switchPlayer()
                    actualPlayer.play(True)
                End If
            End If
        End Sub
        Public Sub playLooping(Optional ByVal seekPos As Short = 0)
            ' Only the active player starts here; the other joins at the first switch.
            actualPlayer.seek(seekPos)
            actualPlayer.play(False)
            looping = True
        End Sub
        Public Sub stopAll()
            ' Both players are rewound and stopped, and looping ends, so loopTick does nothing
            ' more.
            actualPlayer.seek(0)
            actualPlayer.stopSound()
            oldPlayer.seek(0)
            oldPlayer.stopSound()
            looping = False
        End Sub
        Public Sub switchPlayer()
            If bUsingPlayerOne Then
                actualPlayer = playerTwo
                oldPlayer = playerOne
            Else
                actualPlayer = playerOne
                oldPlayer = playerTwo
            End If
            bUsingPlayerOne = Not bUsingPlayerOne
        End Sub
        Public Sub New(ByVal sFile1 As String, ByVal sFile2 As String, ByVal sAlias1 As String, ByVal sAlias2 As String)
            ' An empty second file reuses the first, so both players hold the same sound; in MCI
            ' mode the two aliases must still differ.
            If sFile2 = "" Then sFile2 = sFile1
            playerOne = New BRIROVIASoundPlayer(sFile1, sAlias1)
            playerTwo = New BRIROVIASoundPlayer(sFile2, sAlias2)
            ' Setting the flag to False before switching makes playerOne the active player and
            ' playerTwo the old one.
            bUsingPlayerOne = False
            switchPlayer()
        End Sub
    End Class
    ''' <summary>
    ''' Draws shadowed text over a semi-transparent band. The y values and the left-aligned x are in
    ''' 1680x1050 reference units and are scaled by the shared width and height factors.
    ''' </summary>
    Private Class TDrawTextWithEffect
        Public backGroundColor As Color = Color.FromArgb(100, 0, 0, 0)
        Public textShadowColor As Color = Color.Black
        Public textColor As Color = Color.FromArgb(255, 200, 200, 200)

        ''' <summary>
        ''' The width is read once when the instance is created, so the centred variant keeps the
        ''' resolution of that moment.
        ''' </summary>
        Dim w As Double = Game.Resolution.Width
        Dim textFont As New GTA.Font(20, FontScaling.FontSize)
        Public Sub drawCentered(ByVal g As GTA.Graphics, ByVal text As String, ByVal y As Double)
            ' The band is drawn before the text so the text appears on top; it is 29 reference
            ' units tall, placed at y + 11, and 3000 wide.
            g.DrawRectangle(w * 0.5, (y + 11) * height_Coef, 3000, 29 * height_Coef, backGroundColor)
            textFont.Effect = FontEffect.Shadow
            textFont.EffectColor = textShadowColor

            g.DrawText(text, New RectangleF(0, y * height_Coef, w, 30), TextAlignment.Center, textColor, textFont)
        End Sub
        Public Sub draw(ByVal g As GTA.Graphics, ByVal text As String, ByVal x As Double, ByVal y As Double)
            ' The band uses x 840 and width 1680 in reference units, scaled like the text, and is
            ' drawn before it.
            g.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, backGroundColor)
            textFont.Effect = FontEffect.Shadow
            textFont.EffectColor = textShadowColor
            g.DrawText(text, x * width_Coef, y * height_Coef, textColor, textFont)
        End Sub
    End Class
    Private Shared drawTextWithEffect As New TDrawTextWithEffect

    ''' <summary>
    ''' Timed message, shown by calling Display once and Tick on every graphics frame. Each Tick
    ''' adds 20 toward the display time, so the default of 3000 keeps the text for 150 Tick calls.
    ''' </summary>
    Public Class TDisplayMsg
        Dim sMsg As String = ""
        Dim time As Double = 3000
        Dim timeCount As Double = 0
        Dim bDisplay As Boolean = False
        Dim x As Short
        Public bCenter As Boolean = True
        Public YPos As Double = 950
        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            ' Four trailing spaces are appended, and a blank message turns display off.
            sMsg = sMessage & "    "
            bDisplay = sMsg.Trim.Length > 0
            ' Estimated left x in reference units, assuming about 10 units per character: a
            ' 20-character message starts at 840 - 100 = 740.
            x = (840 - ((sMsg.Trim.Length / 2) * 10))
        End Sub
        Public Sub Tick(ByVal e As GTA.GraphicsEventArgs)
            ' Drawing stops once timeCount reaches time; calling Display again restarts the count.
            If bDisplay AndAlso sMsg.Length > 0 AndAlso timeCount < time Then
                timeCount += 20
                If bCenter Then
                    drawTextWithEffect.drawCentered(e.Graphics, sMsg, YPos)
                Else
                    drawTextWithEffect.draw(e.Graphics, sMsg, x, YPos)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' ANSI entry point of the Windows MCI string command API, used by the sound player's MCI back
    ''' end.
    ''' </summary>
    Public Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" ( _
        ByVal lpstrCommand As String, _
        ByVal lpstrReturnString As String, _
        ByVal uReturnLength As Integer, _
        ByVal hwndCallback As Integer _
    ) As Integer

    ''' <summary>
    ''' Pointers reused by getMouseMovementPixel to receive the mouse delta.
    ''' </summary>
    Private Shared tmpMouseXPointer As New Native.Pointer(GetType(Integer))
    Private Shared tmpMouseYPointer As New Native.Pointer(GetType(Integer))
    ''' <summary>
    ''' Mouse sensitivity factors, loaded in the constructor; the raw mouse delta is multiplied by
    ''' them.
    ''' </summary>
    Private Shared mouse_X_Sensib As Double = 1
    Private Shared mouse_Y_Sensib As Double = 1

    Private targetHUDRotation As Double = 0
    ''' <summary>
    ''' Controller reader created by the constructor and shared by all instances. isGameKeyDown and
    ''' getMouseMovementPixel depend on it, and each new instance replaces it.
    ''' </summary>
    Private Shared myXBoxControl As XControls

    ''' <summary>
    ''' Vehicle and control-scheme state cached for isGameKeyDown, refreshed at most every 100 ms.
    ''' </summary>
    Dim timeCheckPlayerVehicle As DateTime = Now
    Dim playerInVehicle As Boolean = False
    Dim usingStandardControls As Boolean = True
    Dim timeWaitTickAgain As DateTime = Now
    Public mouseYCoef As Short = 1
    Dim radarPosition As Vector3 = Vector3.Zero

    ''' <summary>
    ''' Main INI wrapper opened by the constructor; Encrypt and Decrypt read their key material from
    ''' it.
    ''' </summary>
    Public mainSettings As CustomIniFile = Nothing
    ''' <summary>
    ''' Key material suffixes for Encrypt and Decrypt, loaded on first use.
    ''' </summary>
    Public enPasW As String = ""
    Public enSalW As String = ""

    ''' <summary>
    ''' Reuse pools. The idle lists hold entities parked for reuse by model, and the protected lists
    ''' hold entities already handed out, which the world searches in createObject and createVehicle
    ''' skip.
    ''' </summary>
    Private Shared idleObjects As New List(Of GTA.Object)
    Private Shared protectedObjects As New List(Of GTA.Object)
    Private Shared idleCars As New List(Of Vehicle)
    Private Shared protectedCars As New List(Of Vehicle)

    Public Function isGameKeyDown(ByVal key As GameKey)
        ' Without a controller, the game's own key state is returned. With one, each game key maps
        ' to a controller button or left-stick direction, depending on whether the player is in a
        ' vehicle and which control scheme is active.
        If Not myXBoxControl.usingController() Then
            Return Game.isGameKeyPressed(key)
        Else
            'XBox relevant control
            If Now.Subtract(timeCheckPlayerVehicle).TotalMilliseconds > 100 Then
                timeCheckPlayerVehicle = Now
                playerInVehicle = Game.LocalPlayer.Character.CurrentVehicle IsNot Nothing
                usingStandardControls = [Function].Call(Of Boolean)("USING_STANDARD_CONTROLS")
            End If

            ' In a vehicle, aim and attack both use the left bumper. On foot they use the left and
            ' right triggers with standard controls; otherwise aim uses the right bumper and
            ' attack the left bumper or B.
            If key = GameKey.Aim Then
                If playerInVehicle = True Then
                    'Rx
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_LEFT, 0)
                Else
                    If usingStandardControls Then
                        'Rx
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_LEFT, 0)
                    Else
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_RIGHT, 0)
                    End If
                End If
            ElseIf key = GameKey.Attack Then
                If playerInVehicle = True Then
                    'Rx
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_LEFT, 0)
                Else
                    If usingStandardControls Then
                        'Rx
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_RIGHT, 0)
                    Else
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_LEFT, 0) OrElse myXBoxControl.isButtonDown(myXBoxControl.BUTTON_B, 0)
                    End If
                End If
            ElseIf key = GameKey.MoveBackward Then
                'BACKWARD
                If playerInVehicle = True Then
                    'Rx
                    If usingStandardControls Then
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_LEFT, 0)
                    Else
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_X, 0)
                    End If
                Else
                    'ml
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    ' On foot, backward is a positive left-stick Y and forward a negative one; the
                    ' stick data is refreshed before each read.
                    Return myXBoxControl.leftSitck.Y > 0
                End If
            ElseIf key = GameKey.MoveForward Then
                'forward
                If playerInVehicle = True Then
                    'Rx
                    If usingStandardControls Then
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_RIGHT, 0)
                    Else
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_A, 0)
                    End If
                Else
                    'ml
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    Return myXBoxControl.leftSitck.Y < 0
                End If
            ElseIf key = GameKey.MoveLeft Then
                'LEFT
                myXBoxControl.UpdateAnalogueSticksData(0)
                Return myXBoxControl.leftSitck.X < 0

            ElseIf key = GameKey.MoveRight Then
                'RIGHT
                myXBoxControl.UpdateAnalogueSticksData(0)
                Return myXBoxControl.leftSitck.X > 0

            ElseIf key = GameKey.Sprint Then
                ' In a vehicle, Sprint and Crouch are read from the left stick instead of buttons:
                ' Sprint on negative Y, Crouch on positive Y.
                If playerInVehicle = True Then
                    'LOOK BEHIND
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    Return myXBoxControl.leftSitck.Y < 0
                Else
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_A, 0)
                End If
            ElseIf key = GameKey.Crouch Then
                If playerInVehicle = True Then
                    'horn
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    Return myXBoxControl.leftSitck.Y > 0
                Else
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_STICK_LEFT, 0)
                End If
            ElseIf key = GameKey.EnterCar Then
                Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_Y, 0)
            End If


            ' Game keys without a controller mapping always read as not pressed.
            Return False
        End If
    End Function

    Public Sub tick()
        ' Refreshes the scale factors at most every 2000 ms so resolution changes are picked up; a
        ' custom resolution, when enabled, overrides the real one. Example: 1920x1080 gives
        ' factors of about 1.143 and 1.029.
        If Now.Subtract(timeWaitTickAgain).TotalMilliseconds > 2000 Then
            timeWaitTickAgain = Now

            width_Coef = Game.Resolution.Width / 1680
            height_Coef = Game.Resolution.Height / 1050
            If Not bUseCustomRes Then
                custom_width = Game.Resolution.Width
                custom_height = Game.Resolution.Height
            End If
            If bUseCustomRes Then
                width_Coef = custom_width / 1680
                height_Coef = custom_height / 1050
            End If
        End If
    End Sub
    Public Sub addGunAmmoButDontChange(ByVal p As Ped, ByVal gun As Weapon, ByVal ammo As Integer)
        ' The current weapon is saved so it can be selected again after ammo is set on gun, which
        ' keeps the player's selection.
        Dim gunCurrent As Integer = p.Weapons.Current

        p.Weapons(gun).Ammo = ammo

        If gunCurrent = Weapon.Unarmed Then
            ' When the current weapon is Unarmed, it is first handed back through
            ' GIVE_DELAYED_WEAPON_TO_CHAR with 0 ammo and then selected.
            [Function].Call("GIVE_DELAYED_WEAPON_TO_CHAR", p, gunCurrent, 0, 1)   'delayed equip
            p.Weapons(gunCurrent).Select()
        Else
            p.Weapons(gunCurrent).Select()
        End If
    End Sub
    Public Sub New()
        ' The scale factors start from the real resolution. getMainIniFile must run before the
        ' settings file is opened, because it fills sMainIniFile.
        width_Coef = Game.Resolution.Width / 1680
        height_Coef = Game.Resolution.Height / 1050
        getMainIniFile()
        mainSettings = New CustomIniFile(sMainIniFile)
        ' A custom resolution is enabled only by the value 1.
        bUseCustomRes = (mainSettings.settingsGetString("bUseCustomResolution", "general", "0", True) = "1")
        custom_height = mainSettings.settingsGetInt32("custom_height", "general", Game.Resolution.Height, True)
        custom_width = mainSettings.settingsGetInt32("custom_width", "general", Game.Resolution.Width, True)


        If Not bUseCustomRes Then
            custom_width = Game.Resolution.Width
            custom_height = Game.Resolution.Height
        End If
        If bUseCustomRes Then
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050
        End If
        ' An inverted look setting sets mouseYCoef to -1, for callers that apply it to vertical
        ' input.
        If [Function].Call(Of Boolean)("IS_LOOK_INVERTED") Then
            mouseYCoef = -1
        End If

        ' The sensitivities come from the hotkeys section, with the current values of 1 as
        ' defaults.
        mouse_X_Sensib = mainSettings.settingsGetDouble("mouse_X_Sensib", "hotkeys", mouse_X_Sensib, True)
        mouse_Y_Sensib = mainSettings.settingsGetDouble("mouse_y_Sensib", "hotkeys", mouse_Y_Sensib, True)

        ' Created last and shared, replacing any controller reader from an earlier instance.
        myXBoxControl = New XControls
    End Sub

    Private Shared tmpLogFile As StreamWriter = Nothing
    Private Shared lastLogFile As String = ""
    ''' <summary>
    ''' Reports a message on screen, on the console and optionally into a log file. The log writer
    ''' stays open between calls. A new file name closes the previous writer and opens the new file,
    ''' overwriting it, and AutoFlush writes each line at once.
    ''' </summary>
    Public Shared Sub debugMsg(ByVal sMsg As String, Optional ByVal iDisplayTime As Short = 5000, Optional ByVal bScreenMsg As Boolean = True, Optional ByVal bConsoleMsg As Boolean = True, Optional ByVal sLogFile As String = "")
        If bScreenMsg Then
            [Function].Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, iDisplayTime, 1)
        End If
        If bConsoleMsg Then Game.Console.Print(sMsg)

        If sLogFile <> "" Then
            If sLogFile <> lastLogFile Then
                If tmpLogFile IsNot Nothing Then tmpLogFile.Close()
                tmpLogFile = New StreamWriter(sLogFile)
                tmpLogFile.AutoFlush = True
                lastLogFile = sLogFile
            End If
            If tmpLogFile IsNot Nothing Then
                tmpLogFile.WriteLine(sMsg)
            End If
        End If
    End Sub

    Private Shared groundPointer As New Native.Pointer(GetType(Single))
    ''' <summary>
    ''' Blocks the current script for about time milliseconds, yielding to the game in 5 ms steps;
    ''' because time is a Short, the wait is limited to 32767 ms.
    ''' </summary>
    Public Shared Sub waitEx(ByVal time As Short)
        Dim timeBegin As DateTime = Now
        Do While Now.Subtract(timeBegin).TotalMilliseconds < time
            Game.WaitInCurrentScript(5)
        Loop
    End Sub
    Public Function attachBlipToCoord(ByVal pos As Vector3) As Blip
        Dim tmpBlipPointer As New Native.Pointer(GetType(Blip))
        ' The native writes the new blip into the pointer, which is converted to Blip on return.
        [Function].Call("ADD_BLIP_FOR_COORD", pos.X, pos.Y, pos.Z, tmpBlipPointer)
        Return tmpBlipPointer
    End Function

    ''' <summary>
    ''' Pointer reused on each updateMouseWheel call; mouseWheelState keeps the last reading until
    ''' the next call.
    ''' </summary>
    Dim tmpMouseWheelPointer As New Native.Pointer(GetType(Integer))
    Public mouseWheelState As TMouseWheelState
    Public Shared Function StringToVector3(ByVal s As String, ByVal vDefault As Vector3) As Vector3
        ' Parses text such as 'X:1.5 Y:2 Z:3'. The text is lower-cased and a space appended so the
        ' last value is terminated. Each value runs from its colon to the next space and must
        ' follow the colon directly. Components missing from the text keep vDefault, and a
        ' non-numeric value throws.
        s = s.ToLower & " "
        Dim tmpPos As Short = 0
        Dim tmpPos2 As Short = 0
        Dim returnValue As Vector3 = vDefault

        tmpPos = s.IndexOf("x:")
        tmpPos2 = s.IndexOf(" ", tmpPos + 1)
        If tmpPos > -1 AndAlso tmpPos < tmpPos2 Then
            ' Trace for 'x:1.5 y:2 z:3 ': x is at 0 and the next space at 5, so Substring(2, 4)
            ' gives '1.5 ', which is trimmed to 1.5.
            returnValue.X = s.Substring(tmpPos + 2, tmpPos2 - tmpPos - 1).Trim
        End If
        tmpPos = s.IndexOf("y:")
        tmpPos2 = s.IndexOf(" ", tmpPos + 1)
        If tmpPos > -1 AndAlso tmpPos < tmpPos2 Then
            returnValue.Y = s.Substring(tmpPos + 2, tmpPos2 - tmpPos - 1).Trim
        End If
        tmpPos = s.IndexOf("z:")
        tmpPos2 = s.IndexOf(" ", tmpPos + 1)
        If tmpPos > -1 AndAlso tmpPos < tmpPos2 Then
            returnValue.Z = s.Substring(tmpPos + 2, tmpPos2 - tmpPos - 1).Trim
        End If

        Return returnValue

    End Function
    Public Shared Function getCreationPos(Optional ByVal dist As Double = 15) As Vector3
        ' The point lies dist units behind the camera (position minus direction) at ground height,
        ' and collisions are triggered there before it is returned.
        Dim groundPos As Vector3 = getGroundPos(Game.CurrentCamera.Position - Game.CurrentCamera.Direction * dist)
        World.TriggerCollisionsAt(groundPos)
        Return groundPos
    End Function

    Public Shared Sub getMainIniFile()
        ' Fills scriptName and sMainIniFile, which the constructor needs before it opens the
        ' settings. The INI name is the assembly name minus its last four characters plus .ini, in
        ' .\Scripts.
        scriptName = Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
        Dim sFileIni As String = scriptName
        sFileIni = sFileIni.Substring(0, sFileIni.Length - 4) & ".ini"
        sMainIniFile = ".\Scripts\" & sFileIni
    End Sub
    ''' <summary>
    ''' Screen scale factors relative to a 1680x1050 reference, set by the constructor and refreshed
    ''' by tick; the text drawing classes read them.
    ''' </summary>
    Private Shared width_Coef As Double
    Private Shared height_Coef As Double
    Public bUseCustomRes As Boolean = False
    Public custom_height As Short
    Public custom_width As Short

    Private Shared sMainIniFile As String = ""
    Private Shared scriptName As String = ""

    Public Shared Function getStreetPos(ByVal pos As Vector3, Optional ByVal maxDist As Double = 50) As Vector3
        ' Falls back to the ground below pos, probing from one unit above it, when the nearest
        ' street point is farther away than maxDist.
        Dim tmpPos As Vector3 = World.GetNextPositionOnStreet(pos)
        If tmpPos.DistanceTo(pos) > maxDist Then
            tmpPos = getGroundPos(pos + Vector3.WorldUp)
        End If
        Return tmpPos
    End Function
    Public Shared Function getPavementPos(ByVal pos As Vector3, Optional ByVal maxDist As Double = 50) As Vector3
        ' Same fallback as getStreetPos, using the nearest pavement point.
        Dim tmpPos As Vector3 = World.GetNextPositionOnPavement(pos)
        If tmpPos.DistanceTo(pos) > maxDist Then
            tmpPos = getGroundPos(pos + Vector3.WorldUp)
        End If
        Return tmpPos
    End Function
    Public Shared Sub AddFakeExplosion(ByVal pos As Vector3, ByVal radius As Double, _
    Optional ByVal fxSizeMulti As Double = 1, Optional ByVal ptfx As String = "exp_fireball", Optional ByVal sound As String = "explosions_mids", Optional ByVal protectedPeds As List(Of Ped) = Nothing, _
    Optional ByVal protectedPos As Vector3 = Nothing, Optional ByVal damageMulti As Double = 1, Optional ByVal bExplodeCars As Boolean = True)
        ' Simulates an explosion in code. It plays an optional particle effect and sound, then
        ' pushes, smashes and damages vehicles and knocks down and damages peds, with strength
        ' falling off linearly with distance. The 200 ms wait after the effect blocks the calling
        ' script before forces are applied. A radius of 0 or less does nothing.
        If radius <= 0 Then Exit Sub

        If protectedPeds Is Nothing Then protectedPeds = New List(Of Ped)
        ' An omitted or zero protectedPos stays at the origin.
        If protectedPos = Nothing Then protectedPos = Vector3.Zero
        If ptfx <> "" Then
            ' The effect size scales with radius: radius 10 with multiplier 1 gives size 1.
            triggerPTFX(ptfx, pos, Vector3.Zero, radius * 0.1 * fxSizeMulti)
            waitEx(200)
        End If

        If sound <> "" Then playSoundFromPos(sound, pos)

        Dim dForce As Double
        Dim dirForce As Vector3
        ' Vehicles are collected within twice the radius, then skipped unless the centre or a
        ' point 2 units ahead or behind lies within the radius, so a long vehicle is caught by
        ' either end.
        For Each x As GTA.Vehicle In World.GetVehicles(pos, radius * 2)
            Try
                If x Is Nothing Then GoTo fim
                If x.Position.DistanceTo(pos) > radius AndAlso _
                    x.GetOffsetPosition(Vector3.RelativeFront * 2).DistanceTo(pos) > radius AndAlso _
                    x.GetOffsetPosition(Vector3.RelativeBack * 2).DistanceTo(pos) > radius Then GoTo fim

                ' The force falls off linearly and is never negative. With radius 10 and the car's
                ' centre 4 away it is 6, pushing away from the blast and one unit upward, and
                ' damage_car then receives 300 and 600 times damageMulti.
                dForce = Math.Max(0, radius - x.Position.DistanceTo(pos))
                dirForce = Vector3.Normalize(x.Position + Vector3.WorldUp - pos)
                x.ApplyForce(dirForce * dForce, dirForce * 0.5)

                For i As Short = 0 To 4
                    [Function].Call("SMASH_CAR_WINDOW", x, i)
                Next

                [Function].Call("damage_car", x, pos.X, pos.Y, pos.Z, dForce * 50, dForce * 100 * damageMulti)

                ' Cars below 200 health are blown up unless they are within 10 units of
                ' protectedPos, which keeps the caller's own vehicle intact when its position is
                ' passed.
                If bExplodeCars AndAlso x.Health < 200 Then
                    If x.Position.DistanceTo(protectedPos) > 10 Then
                        x.Explode()
                    End If

                End If

fim:
            Catch
            End Try
        Next

        Dim damage As Integer
        ' Peds are searched within the radius only, and those in protectedPeds are spared.
        For Each x As Ped In World.GetPeds(pos, radius)
            Try
                If x Is Nothing OrElse protectedPeds.Contains(x) Then Continue For

                ' Example with radius 10 and a ped 3 away: the force is 7. A ped on foot ragdolls
                ' for 7000 and takes 70 damage, while a seated ped takes 7 damage, or dies if 7 is
                ' at least its health.
                dForce = radius - x.Position.DistanceTo(pos)
                damage = dForce
                If Not x.isSittingInVehicle Then
                    dirForce = Vector3.Normalize(x.Position + Vector3.WorldUp - pos)
                    x.PreventRagdoll = False
                    x.ForceRagdoll(dForce * 1000, True)
                    ' Pushes on foot have a minimum strength of 2.5, so peds near the edge still
                    ' move.
                    If dForce < 2.5 Then
                        x.ApplyForce(dirForce * 2.5, dirForce * 0.5)
                    Else
                        x.ApplyForce(dirForce * dForce, dirForce * 0.5)

                    End If
                    [Function].Call("DAMAGE_CHAR", x, damage * 10, 2)
                ElseIf damage < x.Health Then
                    [Function].Call("DAMAGE_CHAR", x, damage, 2)
                Else
                    x.Die()
                End If

            Catch
            End Try
        Next
    End Sub

    Public Shared Function convertVec3DegreeToRadian(ByVal vec As Vector3) As Vector3
        vec.X = Helper.DegreeToRadian(vec.X)
        vec.Y = Helper.DegreeToRadian(vec.Y)
        vec.Z = Helper.DegreeToRadian(vec.Z)
        Return vec
    End Function
    Public Shared Function convertVec3RadianToDegree(ByVal vec As Vector3) As Vector3
        vec.X = Helper.RadianToDegree(vec.X)
        vec.Y = Helper.RadianToDegree(vec.Y)
        vec.Z = Helper.RadianToDegree(vec.Z)
        Return vec
    End Function

    'NATIVIES
    Public Shared Sub object_setRecordCollisions(ByVal o As GTA.Object, ByVal bRecord As Boolean)
        ' TRocket calls this with False and then True to discard collisions during its grace
        ' window.
        [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", o, bRecord)
    End Sub
    Public Shared Function object_hasCollided(ByVal o As GTA.Object) As Boolean
        Return [Function].Call(Of Boolean)("has_object_collided_with_anything", o)
    End Function
    Public Function getRadarPos() As Vector3
        ' Computed once and cached, with a zero cache triggering the query. The code treats the
        ' viewport values as fractions of the screen: position plus half the size gives the
        ' centre, which is scaled to pixels. A viewport at x 0.05 with width 0.1 has its centre at
        ' 0.1, which is 168 px on a 1680-wide screen.
        If radarPosition = Vector3.Zero Then
            Dim radarHeight As Single
            Dim sViewportID As String
            Dim heightPointer, viewportIDPointer, widthPointer As Native.Pointer
            Dim xPointer As New Native.Pointer(GetType(Single))
            Dim yPointer As New Native.Pointer(GetType(Single))
            widthPointer = New Native.Pointer(GetType(Single))
            heightPointer = New Native.Pointer(GetType(Single))
            viewportIDPointer = New Native.Pointer(GetType(Integer))
            Dim radarWidth, radarX, radarY As Single

            [Function].Call("GET_RADAR_VIEWPORT_ID", viewportIDPointer)
            sViewportID = viewportIDPointer.Value.ToString
            ' The viewport values come back through pointers and are converted via their text
            ' form.
            [Function].Call("GET_VIEWPORT_POS_AND_SIZE", Short.Parse(sViewportID), xPointer, yPointer, widthPointer, heightPointer)
            radarX = Single.Parse(xPointer.Value.ToString)
            radarY = Single.Parse(yPointer.Value.ToString)
            radarWidth = Single.Parse(widthPointer.Value.ToString)
            radarHeight = Single.Parse(heightPointer.Value.ToString)
            radarX = radarX + radarWidth * 0.5
            radarY = radarY + radarHeight * 0.5
            radarPosition.X = radarX * Game.Resolution.Width
            radarPosition.Y = radarY * Game.Resolution.Height
        End If
        Return radarPosition
    End Function
    Public Sub updateMouseWheel()
        [Function].Call("GET_MOUSE_WHEEL", tmpMouseWheelPointer)
        ' Only the sign matters: negative gives scrollDown, positive gives scrollUp and zero gives
        ' none.
        If tmpMouseWheelPointer.Value < 0 Then
            mouseWheelState = TMouseWheelState.scrollDown
        ElseIf tmpMouseWheelPointer.Value > 0 Then
            mouseWheelState = TMouseWheelState.scrollUp
        Else
            mouseWheelState = TMouseWheelState.none
        End If
    End Sub

    Public Shared Function getMouseMovementPixel(Optional ByVal bConsiderXBoxControl As Boolean = False) As Vector2
        Dim returnValue As Vector2
        Try
            ' With a controller in use, the right-stick values are scaled by 0.1; otherwise the
            ' mouse delta is multiplied by the loaded sensitivities. Errors return a zero vector.
            If bConsiderXBoxControl AndAlso myXBoxControl.usingController() Then
                myXBoxControl.UpdateAnalogueSticksData(0)
                returnValue.X = myXBoxControl.rightStick.X * 0.1
                returnValue.Y = myXBoxControl.rightStick.Y * 0.1
            Else
                [Function].Call("GET_MOUSE_INPUT", tmpMouseXPointer, tmpMouseYPointer)
                returnValue.X = tmpMouseXPointer.Value * mouse_X_Sensib
                returnValue.Y = tmpMouseYPointer.Value * mouse_Y_Sensib
            End If
        Catch
        End Try
        Return returnValue
    End Function
    Public Shared Sub fadeScreenToBlack(Optional ByVal time As Short = 500)
        ' Starts the fade with 10 as its duration argument, then blocks for time ms so the caller
        ' continues after the fade.
        Game.FadeScreenOut(10, True)
        waitEx(time)
    End Sub
    Public Shared Sub fadeScreenBackToNormal(Optional ByVal time As Short = 500)
        Game.FadeScreenIn(10, True)
        waitEx(time)
    End Sub
    ''' <summary>
    ''' Requests again every 10 milliseconds and returns False after timeOut milliseconds without
    ''' the model loading.
    ''' </summary>
    Public Function requestModel(ByVal iModel As Integer, Optional ByVal timeOut As Short = 500)
        ' The load check runs before each request, so an already loaded model returns True without
        ' waiting.
        Dim tmpTime As DateTime = Now
        Do Until [Function].Call(Of Boolean)("HAS_MODEL_LOADED", iModel)
            [Function].Call("REQUEST_MODEL", iModel)
            Game.WaitInCurrentScript(10)
            If Now.Subtract(tmpTime).TotalMilliseconds > timeOut Then Return False
        Loop
        Return True
    End Function

    Public Function getPedSeat(ByVal p As Ped) As VehicleSeat
        If p.CurrentVehicle IsNot Nothing Then
            ' Seats are checked in the order driver, left rear, right front, right rear; an
            ' occupant found in none of them is reported as the driver.
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) = p Then Return VehicleSeat.Driver
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.LeftRear) = p Then Return VehicleSeat.LeftRear
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront) = p Then Return VehicleSeat.RightFront
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightRear) = p Then Return VehicleSeat.RightRear
            Return VehicleSeat.Driver
        Else
            Return VehicleSeat.None
        End If
    End Function
    Public Function strToCarColor(ByVal sString As String, ByVal cDefault As ColorIndex) As ColorIndex

        ' Compares the text exactly and case-sensitively with each ColorIndex name; an unknown
        ' string returns cDefault.
        If sString = ColorIndex.AgateGreen.ToString Then Return ColorIndex.AgateGreen
        If sString = ColorIndex.AlabasterSolid.ToString Then Return ColorIndex.AlabasterSolid
        If sString = ColorIndex.AntelopeBeige.ToString Then Return ColorIndex.AntelopeBeige
        If sString = ColorIndex.AnthraciteGrayPoly.ToString Then Return ColorIndex.AnthraciteGrayPoly
        If sString = ColorIndex.ArcticPearl.ToString Then Return ColorIndex.ArcticPearl
        If sString = ColorIndex.ArcticWhite.ToString Then Return ColorIndex.ArcticWhite
        If sString = ColorIndex.AscotGray.ToString Then Return ColorIndex.AscotGray
        If sString = ColorIndex.BisqueFrostPoly.ToString Then Return ColorIndex.BisqueFrostPoly
        If sString = ColorIndex.BistonBrownPoly.ToString Then Return ColorIndex.BistonBrownPoly
        If sString = ColorIndex.Black.ToString Then Return ColorIndex.Black
        If sString = ColorIndex.BlackPoly.ToString Then Return ColorIndex.BlackPoly
        If sString = ColorIndex.BlazeRed.ToString Then Return ColorIndex.BlazeRed
        If sString = ColorIndex.Blue.ToString Then Return ColorIndex.Blue
        If sString = ColorIndex.BrightBluePoly.ToString Then Return ColorIndex.BrightBluePoly
        If sString = ColorIndex.BrightBluePoly2.ToString Then Return ColorIndex.BrightBluePoly2
        If sString = ColorIndex.BrightBluePoly3.ToString Then Return ColorIndex.BrightBluePoly3
        If sString = ColorIndex.BrightRed.ToString Then Return ColorIndex.BrightRed
        If sString = ColorIndex.BrightRed2.ToString Then Return ColorIndex.BrightRed2
        If sString = ColorIndex.BrilliantRedPoly.ToString Then Return ColorIndex.BrilliantRedPoly
        If sString = ColorIndex.BrilliantRedPoly2.ToString Then Return ColorIndex.BrilliantRedPoly2
        If sString = ColorIndex.CabernetRedPoly.ToString Then Return ColorIndex.CabernetRedPoly
        If sString = ColorIndex.CherryRed.ToString Then Return ColorIndex.CherryRed
        If sString = ColorIndex.ClassicRed.ToString Then Return ColorIndex.ClassicRed
        If sString = ColorIndex.ClearCrystalBlueFrostPoly.ToString Then Return ColorIndex.ClearCrystalBlueFrostPoly
        If sString = ColorIndex.ConcordBluePoly.ToString Then Return ColorIndex.ConcordBluePoly
        If sString = ColorIndex.CopperBeige.ToString Then Return ColorIndex.CopperBeige
        If sString = ColorIndex.CrystalBluePoly.ToString Then Return ColorIndex.CrystalBluePoly
        If sString = ColorIndex.CurrantBluePoly.ToString Then Return ColorIndex.CurrantBluePoly
        If sString = ColorIndex.CurrantRedPoly.ToString Then Return ColorIndex.CurrantRedPoly
        If sString = ColorIndex.CurrantRedSolid.ToString Then Return ColorIndex.CurrantRedSolid
        If sString = ColorIndex.DarkBeechwoodPoly.ToString Then Return ColorIndex.DarkBeechwoodPoly
        If sString = ColorIndex.DarkGreenPoly.ToString Then Return ColorIndex.DarkGreenPoly
        If sString = ColorIndex.DarkSablePoly.ToString Then Return ColorIndex.DarkSablePoly
        If sString = ColorIndex.DarkSapphireBluePoly.ToString Then Return ColorIndex.DarkSapphireBluePoly
        If sString = ColorIndex.DarkTitaniumPoly.ToString Then Return ColorIndex.DarkTitaniumPoly
        If sString = ColorIndex.DeepJewelGreen.ToString Then Return ColorIndex.DeepJewelGreen
        If sString = ColorIndex.DesertRed.ToString Then Return ColorIndex.DesertRed
        If sString = ColorIndex.DesertRed2.ToString Then Return ColorIndex.DesertRed2
        If sString = ColorIndex.DesertTaupePoly.ToString Then Return ColorIndex.DesertTaupePoly
        If sString = ColorIndex.DiamondBluePoly.ToString Then Return ColorIndex.DiamondBluePoly
        If sString = ColorIndex.ElectricCurrantRedPoly.ToString Then Return ColorIndex.ElectricCurrantRedPoly
        If sString = ColorIndex.Flax.ToString Then Return ColorIndex.Flax
        If sString = ColorIndex.FormulaRed.ToString Then Return ColorIndex.FormulaRed
        If sString = ColorIndex.FrostWhite.ToString Then Return ColorIndex.FrostWhite
        If sString = ColorIndex.GarnetRedPoly.ToString Then Return ColorIndex.GarnetRedPoly
        If sString = ColorIndex.GracefulRedMica.ToString Then Return ColorIndex.GracefulRedMica
        If sString = ColorIndex.GrayPoly.ToString Then Return ColorIndex.GrayPoly
        If sString = ColorIndex.Green.ToString Then Return ColorIndex.Green
        If sString = ColorIndex.Green2.ToString Then Return ColorIndex.Green2
        If sString = ColorIndex.GunMetalPoly.ToString Then Return ColorIndex.GunMetalPoly
        If sString = ColorIndex.HarborBluePoly.ToString Then Return ColorIndex.HarborBluePoly
        If sString = ColorIndex.HoneyBeigePoly.ToString Then Return ColorIndex.HoneyBeigePoly
        If sString = ColorIndex.Hoods.ToString Then Return ColorIndex.Hoods
        If sString = ColorIndex.JasperGreenPoly.ToString Then Return ColorIndex.JasperGreenPoly
        If sString = ColorIndex.LammyOrange.ToString Then Return ColorIndex.LammyOrange
        If sString = ColorIndex.LammyYellow.ToString Then Return ColorIndex.LammyYellow
        If sString = ColorIndex.LightBeechwoodPoly.ToString Then Return ColorIndex.LightBeechwoodPoly
        If sString = ColorIndex.LightBlueGrey.ToString Then Return ColorIndex.LightBlueGrey
        If sString = ColorIndex.LightChampagnePoly.ToString Then Return ColorIndex.LightChampagnePoly
        If sString = ColorIndex.LightCrystalBluePoly.ToString Then Return ColorIndex.LightCrystalBluePoly
        If sString = ColorIndex.LightCrystalBluePoly.ToString Then Return ColorIndex.LightCrystalBluePoly
        If sString = ColorIndex.LightDriftwoodPoly.ToString Then Return ColorIndex.LightDriftwoodPoly
        If sString = ColorIndex.LightDriftwoodPoly.ToString Then Return ColorIndex.LightDriftwoodPoly
        If sString = ColorIndex.LightIvory.ToString Then Return ColorIndex.LightIvory
        If sString = ColorIndex.LightSapphireBluePoly.ToString Then Return ColorIndex.LightSapphireBluePoly
        If sString = ColorIndex.LightSapphireBluePoly2.ToString Then Return ColorIndex.LightSapphireBluePoly2
        If sString = ColorIndex.LightTitaniumPoly.ToString Then Return ColorIndex.LightTitaniumPoly
        If sString = ColorIndex.MalachitePoly.ToString Then Return ColorIndex.MalachitePoly
        If sString = ColorIndex.MarinerBlue.ToString Then Return ColorIndex.MarinerBlue
        If sString = ColorIndex.MediumBeechwoodPoly.ToString Then Return ColorIndex.MediumBeechwoodPoly
        If sString = ColorIndex.MediumCabernetSolid.ToString Then Return ColorIndex.MediumCabernetSolid
        If sString = ColorIndex.MediumFlax.ToString Then Return ColorIndex.MediumFlax
        If sString = ColorIndex.MediumGarnetRedPoly.ToString Then Return ColorIndex.MediumGarnetRedPoly
        If sString = ColorIndex.MediumGrayPoly.ToString Then Return ColorIndex.MediumGrayPoly
        If sString = ColorIndex.MediumGrayPoly2.ToString Then Return ColorIndex.MediumGrayPoly2
        If sString = ColorIndex.MediumMauiBluePoly.ToString Then Return ColorIndex.MediumMauiBluePoly
        If sString = ColorIndex.MediumRedSolid.ToString Then Return ColorIndex.MediumRedSolid
        If sString = ColorIndex.MediumSandalwoodPoly.ToString Then Return ColorIndex.MediumSandalwoodPoly
        If sString = ColorIndex.MediumSapphireBlueFiremist.ToString Then Return ColorIndex.MediumSapphireBlueFiremist
        If sString = ColorIndex.MediumSapphireBluePoly.ToString Then Return ColorIndex.MediumSapphireBluePoly
        If sString = ColorIndex.MellowBurgundy.ToString Then Return ColorIndex.MellowBurgundy
        If sString = ColorIndex.MidnightBlue.ToString Then Return ColorIndex.MidnightBlue
        If sString = ColorIndex.NassauBluePoly.ToString Then Return ColorIndex.NassauBluePoly
        If sString = ColorIndex.NauticalBluePoly.ToString Then Return ColorIndex.NauticalBluePoly
        If sString = ColorIndex.OxfordWhiteSolid.ToString Then Return ColorIndex.OxfordWhiteSolid
        If sString = ColorIndex.PastelAlabaster.ToString Then Return ColorIndex.PastelAlabaster
        If sString = ColorIndex.PastelAlabasterSolid.ToString Then Return ColorIndex.PastelAlabasterSolid
        If sString = ColorIndex.PetrolBlueGreenPoly.ToString Then Return ColorIndex.PetrolBlueGreenPoly
        If sString = ColorIndex.PewterGrayPoly.ToString Then Return ColorIndex.PewterGrayPoly
        If sString = ColorIndex.PoliceCarBlue.ToString Then Return ColorIndex.PoliceCarBlue
        If sString = ColorIndex.PoliceWhite.ToString Then Return ColorIndex.PoliceWhite
        If sString = ColorIndex.PorcelainSilverPoly.ToString Then Return ColorIndex.PorcelainSilverPoly
        If sString = ColorIndex.PuebloBeige.ToString Then Return ColorIndex.PuebloBeige
        If sString = ColorIndex.RaceYellowSolid.ToString Then Return ColorIndex.RaceYellowSolid
        If sString = ColorIndex.RioRed.ToString Then Return ColorIndex.RioRed
        If sString = ColorIndex.SandalwoodFrostPoly.ToString Then Return ColorIndex.SandalwoodFrostPoly
        If sString = ColorIndex.SaxonyBluePoly.ToString Then Return ColorIndex.SaxonyBluePoly
        If sString = ColorIndex.SeafoamPoly.ToString Then Return ColorIndex.SeafoamPoly
        If sString = ColorIndex.SeafoamPoly2.ToString Then Return ColorIndex.SeafoamPoly2
        If sString = ColorIndex.SecuricorDarkGreen.ToString Then Return ColorIndex.SecuricorDarkGreen
        If sString = ColorIndex.SecuricorDarkGreen2.ToString Then Return ColorIndex.SecuricorDarkGreen2
        If sString = ColorIndex.SecuricorLightGray.ToString Then Return ColorIndex.SecuricorLightGray
        If sString = ColorIndex.ShadowSilverPoly.ToString Then Return ColorIndex.ShadowSilverPoly
        If sString = ColorIndex.SilverPoly.ToString Then Return ColorIndex.SilverPoly
        If sString = ColorIndex.SilverStonePoly.ToString Then Return ColorIndex.SilverStonePoly
        If sString = ColorIndex.SilverStonePoly2.ToString Then Return ColorIndex.SilverStonePoly2
        If sString = ColorIndex.SlateGray.ToString Then Return ColorIndex.SlateGray
        If sString = ColorIndex.SmokeSilverPoly.ToString Then Return ColorIndex.SmokeSilverPoly
        If sString = ColorIndex.SpinnakerBlueSolid.ToString Then Return ColorIndex.SpinnakerBlueSolid
        If sString = ColorIndex.SteelBluePoly.ToString Then Return ColorIndex.SteelBluePoly
        If sString = ColorIndex.SteelGrayPoly.ToString Then Return ColorIndex.SteelGrayPoly
        If sString = ColorIndex.SteelGrayPoly2.ToString Then Return ColorIndex.SteelGrayPoly2
        If sString = ColorIndex.StrikingBlue.ToString Then Return ColorIndex.StrikingBlue
        If sString = ColorIndex.SurfBlue.ToString Then Return ColorIndex.SurfBlue
        If sString = ColorIndex.TaxiYellow.ToString Then Return ColorIndex.TaxiYellow
        If sString = ColorIndex.TaxiYellow2.ToString Then Return ColorIndex.TaxiYellow2
        If sString = ColorIndex.TempleCurtainPurple.ToString Then Return ColorIndex.TempleCurtainPurple
        If sString = ColorIndex.TitaniumFrostPoly.ToString Then Return ColorIndex.TitaniumFrostPoly
        If sString = ColorIndex.TorchRed.ToString Then Return ColorIndex.TorchRed
        If sString = ColorIndex.TorinoRedPearl.ToString Then Return ColorIndex.TorinoRedPearl
        If sString = ColorIndex.TurismoRed.ToString Then Return ColorIndex.TurismoRed
        If sString = ColorIndex.TwilightBluePoly.ToString Then Return ColorIndex.TwilightBluePoly
        If sString = ColorIndex.TwilightBluePoly2.ToString Then Return ColorIndex.TwilightBluePoly2
        If sString = ColorIndex.UltraBluePoly.ToString Then Return ColorIndex.UltraBluePoly
        If sString = ColorIndex.VermilionSolid.ToString Then Return ColorIndex.VermilionSolid
        If sString = ColorIndex.VeryRed.ToString Then Return ColorIndex.VeryRed
        If sString = ColorIndex.VeryWhite.ToString Then Return ColorIndex.VeryWhite

        Return cDefault
    End Function
    Public Shared Function stringToInt32(ByVal s As String, ByVal iDefault As Integer) As Integer
        Dim tmpInteger As Integer
        ' Both converters return the default on any parse failure, including empty text, and parse
        ' according to the current culture.
        If Integer.TryParse(s, tmpInteger) Then
            Return tmpInteger
        Else
            Return iDefault
        End If
    End Function
    Public Shared Function stringToDouble(ByVal s As String, ByVal dDefault As Double) As Double
        Dim dValue As Double

        If Double.TryParse(s, dValue) Then
            Return dValue
        Else
            Return dDefault
        End If
    End Function
    Private gameCam As Camera = Nothing
    Public Function game_camera() As Camera
        ' The game camera is fetched once and cached. If the native returns no camera, the current
        ' camera is returned instead and the query is tried again on the next call.
        If gameCam Is Nothing Then
            Dim pt As New Native.Pointer(GetType(Camera))
            [Function].Call("GET_GAME_CAM", pt)
            gameCam = pt
        End If
        If gameCam IsNot Nothing Then
            Return gameCam
        Else
            Return Game.CurrentCamera
        End If
    End Function

    ''' <summary>
    ''' Gets a new sound ID for the play calls below; when they are called without an ID they pass
    ''' -1.
    ''' </summary>
    Public Shared Function getSoundID()
        Return [Function].Call(Of Integer)("get_sound_id")
    End Function
    Public Shared Sub playSound(ByVal SoundName As String, Optional ByVal ID As Integer = -1)
        [Function].Call("PLAY_SOUND", ID, SoundName)
    End Sub
    Public Shared Sub playSoundFromPos(ByVal SoundName As String, ByVal pos As Vector3, Optional ByVal ID As Integer = -1)
        [Function].Call("PLAY_SOUND_FROM_POSITION", ID, SoundName, pos.X, pos.Y, pos.Z)
    End Sub
    Public Shared Sub playSoundFromObject(ByVal SoundName As String, ByVal obj As GTA.Object, Optional ByVal ID As Integer = -1)
        [Function].Call("PLAY_SOUND_FROM_OBJECT", ID, SoundName, obj)
    End Sub
    Public Shared Sub playSoundFromPed(ByVal SoundName As String, ByVal ped As Ped, Optional ByVal ID As Integer = -1)
        [Function].Call("PLAY_SOUND_FROM_PED", ID, SoundName, ped)
    End Sub
    Public Shared Sub playSoundFromVehicle(ByVal SoundName As String, ByVal veh As Vehicle, Optional ByVal ID As Integer = -1)
        [Function].Call("PLAY_SOUND_FROM_VEHICLE", ID, SoundName, veh)
    End Sub
    Public Shared Sub stopSound(ByVal ID As Integer)
        [Function].Call("STOP_SOUND", ID)
    End Sub
    Public Shared Sub stopPTFX(ByVal ID As Integer)
        [Function].Call("stop_ptfx", ID)
    End Sub
    ''' <summary>
    ''' The start functions return an effect ID for stopPTFX and updatePTFX; the trigger functions
    ''' below return nothing.
    ''' </summary>
    Public Shared Function startPTFX(ByVal ptfx As String, ByVal pos As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return [Function].Call(Of Integer)("START_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    Public Shared Function startPTFXOnPed(ByVal ptfx As String, ByVal ped As Ped, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return [Function].Call(Of Integer)("START_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    Public Shared Function startPTFXOnPedBone(ByVal ptfx As String, ByVal ped As Ped, ByVal bone As Bone, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return [Function].Call(Of Integer)("START_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, bone, size)
    End Function
    Public Shared Function startPTFXOnObject(ByVal ptfx As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return [Function].Call(Of Integer)("START_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    Public Shared Function startPTFXOnVehicle(ByVal ptfx As String, ByVal veh As Vehicle, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return [Function].Call(Of Integer)("START_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function
    'Non looped Effect (Not stored, can't be stopped, can't be updated)
    Public Shared Sub triggerPTFX(ByVal ptfx As String, ByVal pos As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        [Function].Call("TRIGGER_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Sub
    'non looped effect attached to ped
    Public Shared Sub triggerPTFXOnPed(ByVal ptfx As String, ByVal ped As Ped, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        [Function].Call("TRIGGER_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub
    'non looped effect attached to ped bone
    Public Shared Sub triggerPTFXOnPedBone(ByVal ptfx As String, ByVal ped As Ped, ByVal bone As Bone, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        [Function].Call("TRIGGER_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, bone, size)
    End Sub
    'non looped effect attached to objt
    Public Shared Sub triggerPTFXOnObject(ByVal ptfx As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        [Function].Call("TRIGGER_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub
    'non looped effect attached to vehicle
    Public Shared Sub triggerPTFXOnVehicle(ByVal ptfx As String, ByVal veh As Vehicle, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        [Function].Call("TRIGGER_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    ''' <summary>
    ''' Moves a started effect by its ID; triggered effects have no ID and cannot be moved.
    ''' </summary>
    Public Shared Sub updatePTFX(ByVal ID As Integer, ByVal newPos As Vector3, ByVal newRot As Vector3)
        [Function].Call("UPDATE_PTFX_OFFSETS", ID, newPos.X, newPos.Y, newPos.Z, newRot.X, newRot.Y, newRot.Z)
    End Sub

    Public Sub setAnimPercent(ByVal p As Ped, ByVal animSetName As String, ByVal animName As String, ByVal percent As Double)
        ' In each animation helper, a Nothing ped means the local player's character.
        If p Is Nothing Then p = Game.LocalPlayer.Character
        [Function].Call("SET_CHAR_ANIM_CURRENT_TIME", p, animSetName, animName, percent)
    End Sub
    Public Sub setAnimSpeed(ByVal p As Ped, ByVal animSetName As String, ByVal animName As String, ByVal speed As Double)
        If p Is Nothing Then p = Game.LocalPlayer.Character
        [Function].Call("SET_CHAR_ANIM_SPEED", p, animSetName, animName, speed)
    End Sub
    Public Sub setAllAnimsSpeed(ByVal p As Ped, ByVal speed As Double)
        If p Is Nothing Then p = Game.LocalPlayer.Character
        [Function].Call("SET_CHAR_ALL_ANIMS_SPEED", p, speed)
    End Sub
    Public Function securePlayAnim(ByVal p As Ped, ByVal animset As AnimationSet, ByVal animName As String, ByVal speed As Double, Optional ByVal animFlag As AnimationFlags = Nothing) As Boolean
        If p Is Nothing Then p = Game.LocalPlayer.Character
        ' Polls for up to 100 ms in 10 ms steps for the animation to begin; True means it was seen
        ' playing before that time ran out.
        p.Animation.Play(animset, animName, speed, animFlag)
        Dim timeOutCount As Double = 100
        Dim waitTime As Double = 10
        Do Until timeOutCount <= 0 OrElse p.Animation.isPlaying(animset, animName)
            timeOutCount -= waitTime
            Game.WaitInCurrentScript(waitTime)
        Loop

        Return timeOutCount > 0   'if playing returns true
    End Function
    Public Function isPlayingAnim(ByVal p As Ped, ByVal animSet As String, ByVal animName As String, Optional ByVal timeToIgnore As Double = 2) As Boolean
        Dim returnValue As Boolean
        Dim animTimePointer As Native.Pointer
        If p Is Nothing Then p = Game.LocalPlayer.Character

        ' True only while the animation is playing and its current time is still below
        ' timeToIgnore.
        returnValue = [Function].Call(Of Boolean)("IS_CHAR_PLAYING_ANIM", p, animSet, animName)

        If returnValue Then
            animTimePointer = New Native.Pointer(GetType(Single))
            [Function].Call("GET_CHAR_ANIM_CURRENT_TIME", p, animSet, animName, animTimePointer)
            returnValue = animTimePointer.Value < timeToIgnore
        End If

        Return returnValue
    End Function
    Public Function loadAnimSet(ByVal sAnimSet As String, Optional ByVal iTimeout As Short = 1000) As Boolean
        Dim timer As Short = 0
        [Function].Call("request_anims", sAnimSet)

        ' Waits in 10 ms steps; True when the set loads before iTimeout ms.
        Do Until (timer >= iTimeout) OrElse [Function].Call(Of Boolean)("HAVE_ANIMS_LOADED", sAnimSet)
            timer += 10
            Game.WaitInCurrentScript(10)
        Loop

        Return timer < iTimeout
    End Function

    Public Shared Function closeTo(ByVal iNumber As Double, ByVal iDesiredNumber As Double, ByVal iMaxVar As Double) As Boolean
        ' The check is inclusive: closeTo(10, 12, 2) is True.
        Return (Math.Abs(iNumber - iDesiredNumber) <= iMaxVar)
    End Function
    Public Sub drawCorona(ByVal pos As Vector3, ByVal diameter As Double, ByVal red As Short, ByVal green As Short, ByVal blue As Short)
        [Function].Call("draw_corona", pos.X, pos.Y, pos.Z, diameter, 0, 0, red, green, blue)
    End Sub
    Public Shared Sub drawCheckpoint(ByVal pos As Vector3, ByVal diameter As Double, ByVal red As Short, ByVal green As Short, ByVal blue As Short, ByVal alpha As Short)
        [Function].Call("DRAW_CHECKPOINT_WITH_ALPHA", pos.X, pos.Y, pos.Z, diameter, red, green, blue, alpha)
    End Sub

    Public Sub setCarCollision(ByVal car As Vehicle, ByVal bCollision As Boolean)
        [Function].Call("set_car_collision", car, bCollision)
    End Sub
    Public Sub setPedCollision(ByVal ped As Ped, ByVal bCollision As Boolean)
        [Function].Call("SET_CHAR_COLLISION", ped, bCollision)
    End Sub

    Public Function getWantedLevel() As Integer
        Dim tmpPlayer As Player = Game.LocalPlayer

        ' Finds the level by testing 'greater than' from 5 down: the first test that passes at n
        ' gives n + 1, and a level of 0 passes none.
        If [Function].Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", tmpPlayer, 5) Then
            'the User shouldn't see this
            getWantedLevel = 6
        ElseIf [Function].Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", tmpPlayer, 4) Then
            getWantedLevel = 5
        ElseIf [Function].Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", tmpPlayer, 3) Then
            getWantedLevel = 4
        ElseIf [Function].Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", tmpPlayer, 2) Then
            getWantedLevel = 3
        ElseIf [Function].Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", tmpPlayer, 1) Then
            getWantedLevel = 2
        ElseIf [Function].Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", tmpPlayer, 0) Then
            getWantedLevel = 1
        Else
            getWantedLevel = 0
        End If

    End Function
    Private bGetGameViewPortID As Boolean = True
    Private gameViewPortID As Integer = 0
    Private X_3dTo2d_Pointer As New Native.Pointer(GetType(Single))
    Private Y_3dTo2d_Pointer As New Native.Pointer(GetType(Single))
    Public Function CoordToScreen(ByVal posOn3D As Vector3) As Vector2
        '3D TO 2D
        Try
            ' The viewport ID is fetched on first use only, and later calls reuse it. Errors
            ' return (0, 0).
            If bGetGameViewPortID Then
                bGetGameViewPortID = False
                Dim pointer As New Native.Pointer(GetType(Integer))
                [Function].Call("GET_GAME_VIEWPORT_ID", pointer)
                gameViewPortID = pointer.Value
            End If

            [Function].Call("GET_VIEWPORT_POSITION_OF_COORD", posOn3D.X, posOn3D.Y, posOn3D.Z, gameViewPortID, X_3dTo2d_Pointer, Y_3dTo2d_Pointer)

            Return New Vector2(CSng(X_3dTo2d_Pointer.Value), CSng(Y_3dTo2d_Pointer.Value))

        Catch
            Return New Vector2(0, 0)
        End Try
    End Function

    Public Function isCoordVisible(ByVal WorldCoord As Vector3, Optional ByVal AreaSize As Double = 1, _
    Optional ByVal bSphereMode As Boolean = True) As Boolean
        Try
            Dim visible As Boolean = False
            If bSphereMode Then
                ' When enabled, the sphere test is tried first; otherwise, or when it fails, the
                ' geometric fallback below is used.
                visible = [Function].Call(Of Boolean)("CAM_IS_SPHERE_VISIBLE", Game.CurrentCamera, WorldCoord.X, WorldCoord.Y, WorldCoord.Z, AreaSize)
            End If
            If Not visible Then
                Dim distToTarget As Double = Game.CurrentCamera.Position.DistanceTo(WorldCoord)
                ' Fallback: take the point at the same distance straight along the camera's view;
                ' the coordinate counts as visible when that point is closer to it than the camera
                ' is, which holds for angles under 60 degrees off the view axis. For a coordinate
                ' 10 away and 30 degrees off axis, the points are about 5.2 apart, so it is
                ' visible.
                Dim posPointInView As Vector3 = Game.CurrentCamera.Position + (Game.CurrentCamera.Direction * distToTarget)
                Return (posPointInView.DistanceTo(WorldCoord) < distToTarget)
            Else
                Return visible
            End If
        Catch
            Return False
        End Try
    End Function
    Public Sub changeWantedLevel(ByVal stars As Short, Optional ByVal bNoDrop As Boolean = True)
        Try
            Dim currMax As New Native.Pointer(GetType(Integer))
            [Function].Call("GET_MAX_WANTED_LEVEL", currMax)
            ' The maximum is raised when it is below the requested stars, and for more than 4
            ' stars it is set to 6.
            If currMax.Value < stars Then
                [Function].Call("SET_MAX_WANTED_LEVEL", stars)
            End If
        Catch
        End Try
        If stars > 4 Then [Function].Call("SET_MAX_WANTED_LEVEL", 6)

        If bNoDrop Then
            [Function].Call("ALTER_WANTED_LEVEL_NO_DROP", Game.LocalPlayer, stars)
        Else
            [Function].Call("ALTER_WANTED_LEVEL", Game.LocalPlayer, stars)
        End If

        [Function].Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
    End Sub
    Public timeWaitScarePedsAgain As DateTime = Now
    Public scaredPedsList As New List(Of Ped)
    Public Sub scarePeds(ByVal pos As Vector3, ByVal round As Double, ByVal increaseWanted As Short, Optional ByVal excludePeds As List(Of Ped) = Nothing)
        ' Runs at most once per second. Each ped is affected once while it is in scaredPedsList,
        ' and the list drops its oldest entry, one per call, when it holds more than 50.
        If Now.Subtract(timeWaitScarePedsAgain).TotalMilliseconds < 1000 Then Exit Sub
        timeWaitScarePedsAgain = Now
        Try
            If scaredPedsList.Count > 50 Then scaredPedsList.RemoveAt(0)
            For Each a As Ped In World.GetPeds(pos, round)
                ' Dead peds, the player, mission peds and excluded peds are skipped.
                If a Is Nothing OrElse a.Health <= 0 OrElse a = Game.LocalPlayer.Character OrElse a.isRequiredForMission Then Continue For

                If excludePeds IsNot Nothing AndAlso excludePeds.Contains(a) Then Continue For

                ' Each cop in range applies increaseWanted immediately. Drivers cruise away at 80,
                ' and pedestrians run to a random point within 100 units of the player and scream.
                If a.PedType = PedType.Cop Then            'cop
                    If increaseWanted > 0 Then
                        [Function].Call("ALTER_WANTED_LEVEL_NO_DROP", Game.LocalPlayer, increaseWanted)
                        [Function].Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
                    End If
                ElseIf a.CurrentVehicle IsNot Nothing AndAlso _
                a.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) = a Then
                    If Not scaredPedsList.Contains(a) Then
                        scaredPedsList.Add(a)
                        ' AlwaysKeepTask is cleared and set again before the new task is assigned.
                        a.Task.AlwaysKeepTask = False
                        a.Task.AlwaysKeepTask = True
                        a.Task.CruiseWithVehicle(a.CurrentVehicle, 80, False)
                    End If
                ElseIf a.CurrentVehicle Is Nothing AndAlso _
               Not scaredPedsList.Contains(a) Then
                    scaredPedsList.Add(a)
                    a.Task.AlwaysKeepTask = False
                    a.Task.AlwaysKeepTask = True
                    Dim destination As Vector3 = Game.LocalPlayer.Character.Position.Around(100)
                    a.Task.RunTo(destination)
                    [Function].Call("HIGH_FALL_SCREAM", a)
                End If
            Next
        Catch
        End Try
    End Sub
    Public timeWaitScarePedsAuxAgain As DateTime = Now
    Public scaredPedsAuxList As New List(Of Ped)
    Public Sub scarePedsAux(ByVal pos As Vector3, ByVal round As Double, ByVal increaseWanted As Short, ByVal attacker As Ped)
        If Now.Subtract(timeWaitScarePedsAuxAgain).TotalMilliseconds < 1000 Then Exit Sub
        timeWaitScarePedsAuxAgain = Now
        Try
            If scaredPedsAuxList.Count > 50 Then scaredPedsAuxList.RemoveAt(0)
            For Each a As Ped In World.GetPeds(pos, round)
                ' Works like scarePeds but also skips the attacker and any ped controlled by a
                ' player, and pedestrians flee from the attacker instead of running off.
                If a Is Nothing OrElse a.Health <= 0 OrElse a = Game.LocalPlayer.Character OrElse a = attacker OrElse a.isRequiredForMission Then Continue For
                Try
                    If a.GetControllingPlayer IsNot Nothing Then Continue For
                Catch
                End Try
                If a.PedType = PedType.Cop Then            'cop
                    If increaseWanted > 0 Then
                        [Function].Call("ALTER_WANTED_LEVEL_NO_DROP", Game.LocalPlayer, increaseWanted)
                        [Function].Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
                    End If
                ElseIf a.CurrentVehicle IsNot Nothing AndAlso _
                a.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) = a Then
                    If Not scaredPedsAuxList.Contains(a) Then
                        scaredPedsAuxList.Add(a)
                        a.Task.CruiseWithVehicle(a.CurrentVehicle, 80, False)
                    End If
                ElseIf a.CurrentVehicle Is Nothing AndAlso _
               Not scaredPedsAuxList.Contains(a) Then
                    scaredPedsAuxList.Add(a)
                    a.Task.FleeFromChar(attacker)
                End If
            Next
        Catch
        End Try
    End Sub
    Public Shared Function getGroundPos(ByVal pos As Vector3, Optional ByVal bThrowException As Boolean = False) As Vector3
        Try
            ' Only Z is replaced by the ground height, and X and Y are kept. On failure pos is
            ' returned unchanged, or, with bThrowException, an exception carrying the message is
            ' thrown.
            [Function].Call("GET_GROUND_Z_FOR_3D_COORD", pos.X, pos.Y, pos.Z, groundPointer)
            Return New Vector3(pos.X, pos.Y, CSng(groundPointer.Value))
        Catch ex As Exception
            getGroundPos = pos
            If bThrowException Then
                Throw New Exception("Error detecting ground pos: " & ex.Message)
            End If
        End Try
    End Function

    Public Shared Function headingDiff(ByVal heading_1 As Double, ByVal heading_2 As Double) As Double
        ' Headings above 180 become negative angles, and the difference is wrapped into -180..180.
        ' Examples: 10 and 350 give 20, 170 and 190 give -20, and 190 and 170 give 20.
        If heading_1 > 180 Then heading_1 -= 360
        If heading_2 > 180 Then heading_2 -= 360

        Dim diff As Double = heading_1 - heading_2
        If diff < -180 Then
            diff = 360 + diff
        ElseIf diff > 180 Then
            diff = 360 - diff
            If diff > 0 Then diff *= -1
        End If

        Return diff
    End Function
    Public Function getScriptName() As String
        Return scriptName
    End Function
    Public Function getWidthCoef() As Double
        Return width_Coef
    End Function
    Public Function getHeightCoef() As Double
        Return height_Coef
    End Function
    ''' <summary>
    ''' Late-bound call on any object; errors are ignored, and the caller's reference is cleared
    ''' either way.
    ''' </summary>
    Public Sub NoLongerNeededSafely(ByRef obj As Object)
        Try
            obj.NoLongerNeeded()
        Catch ex As Exception
        End Try
        obj = Nothing
    End Sub

    Public Function Encrypt(ByVal plainText As String) As String
        ' Key material is loaded on first use from the main settings. Its defaults are built from
        ' the digits of the current time, parsed as a number and multiplied by 2 or 3. Encrypt and
        ' Decrypt share it, so the stored settings are what let earlier ciphertext be read again.
        If enPasW = "" Then
            enPasW = mainSettings.settingsGetString("enPasW", "general", CStr(CDbl(Now.Month & Now.Year & Now.Day & Now.Hour & Now.Minute & Now.Millisecond) * 2), True)
            enSalW = mainSettings.settingsGetString("enSalW", "general", CStr(CDbl(Now.Day & Now.Month & Now.Hour & Now.Year & Now.Minute & Now.Millisecond) * 3), True)
        End If

        Try
            Dim passPhrase As String = "PASSPHRASE_PLACEHOLDER" & enPasW
            Dim saltValue As String = "SALT_PLACEHOLDER" & enSalW
            Dim hashAlgorithm As String = "SHA1"
            Dim passwordIterations As Integer = 2
            Dim initVector As String = "IV_PLACEHOLDER16"
            Dim keySize As Integer = 256

            Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
            Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)

            ' Derives a 32-byte (256-bit) Rijndael key from the passphrase and salt with SHA1 and
            ' 2 iterations. Decrypt repeats the same derivation, so changing any of these
            ' parameters makes stored ciphertext unreadable.
            Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
            Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC

            Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
            Dim memoryStream As New MemoryStream()
            Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
            ' FlushFinalBlock writes the CBC padding block before the buffer is read, and the
            ' output is Base64 text. Errors return an empty string.
            cryptoStream.FlushFinalBlock()

            Dim cipherTextBytes As Byte() = memoryStream.ToArray()
            memoryStream.Close()
            cryptoStream.Close()

            Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
            Return cipherText
        Catch
            Game.Console.Print("Error encrypting data")
            Return ""
        End Try
    End Function
    Public Function Decrypt(ByVal cipherText As String) As String
        If enPasW = "" Then
            enPasW = mainSettings.settingsGetString("enPasW", "general", CStr(CDbl(Now.Month & Now.Year & Now.Day & Now.Hour & Now.Minute & Now.Millisecond) * 2), True)
            enSalW = mainSettings.settingsGetString("enSalW", "general", CStr(CDbl(Now.Day & Now.Month & Now.Hour & Now.Year & Now.Minute & Now.Millisecond) * 3), True)
        End If

        Try
            Dim passPhrase As String = "PASSPHRASE_PLACEHOLDER" & enPasW
            Dim saltValue As String = "SALT_PLACEHOLDER" & enSalW
            Dim hashAlgorithm As String = "SHA1"
            Dim passwordIterations As Integer = 2
            Dim initVector As String = "IV_PLACEHOLDER16"
            Dim keySize As Integer = 256

            Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
            Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

            Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
            Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC

            Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
            Dim memoryStream As New MemoryStream(cipherTextBytes)
            Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

            ' The buffer is sized to the ciphertext length, which is never smaller than the padded
            ' plaintext, and only the bytes actually read are decoded. Errors, including malformed
            ' Base64, return '0'.
            Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
            Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)

            memoryStream.Close()
            cryptoStream.Close()

            Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
            Return plainText
        Catch
            Game.Console.Print("Error decrypting data")
            Return "0"
        End Try
    End Function

    Public Shared Function createObject(ByRef obj As GTA.Object, ByVal sModel As String, ByVal pos As Vector3)
        ' Acts only when obj is Nothing; otherwise obj is returned unchanged. A zero pos means a
        ' point 25 units behind the camera on the closest ground, raised by one unit.
        If obj Is Nothing Then
            If pos = Vector3.Zero Then
                pos = World.GetGroundPosition(Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 25, GroundType.Closest) + Vector3.WorldUp
            End If

            Dim objModel As New Model(sModel)
            [Function].Call("REQUEST_MODEL", objModel.Hash)
            ' Waits with no time limit until the model has loaded.
            Do Until [Function].Call(Of Boolean)("HAS_MODEL_LOADED", objModel.Hash)
                [Function].Call("request_model", objModel.Hash)
                Game.WaitInCurrentScript(10)
            Loop

            ' Reuse order: an idle object of the same model, then any world object of that model
            ' not already protected, then a new object. The loop exits right after removing the
            ' object from idleObjects, so enumeration does not continue over the changed list.
            For Each o As GTA.Object In idleObjects
                Try
                    If o IsNot Nothing AndAlso o.Model.Hash = objModel.Hash Then
                        idleObjects.Remove(o)
                        obj = o
                        Exit For
                    End If
                Catch
                End Try
            Next

            Try
                If obj Is Nothing Then
                    For Each o As GTA.Object In World.GetAllObjects(objModel)
                        Try
                            If o IsNot Nothing AndAlso Not protectedObjects.Contains(o) Then
                                obj = o
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                End If
            Catch
            End Try

            If obj Is Nothing Then
                obj = World.CreateObject(objModel, pos)
            End If

            ' Whatever its source, the object is placed in the player's room, made visible,
            ' unfrozen and collidable, and recorded as protected.
            If obj IsNot Nothing Then
                [Function].Call("REQUEST_COLLISION_AT_POSN", obj.Position.X, obj.Position.Y, obj.Position.Z)
                obj.CurrentRoom = Game.LocalPlayer.Character.CurrentRoom
                obj.Visible = True
                obj.FreezePosition = False
                obj.Collision = True
                If Not protectedObjects.Contains(obj) Then
                    protectedObjects.Add(obj)
                End If
            End If

            ' The model request is released whichever path supplied the object.
            [Function].Call("MARK_MODEL_AS_NO_LONGER_NEEDED", objModel.Hash)
        End If

        Return obj
    End Function
    Public Shared Sub hideObject(ByRef o As GTA.Object, ByVal bNoLongerNeeded As Boolean, Optional ByVal bVisible As Boolean = False, Optional ByVal bDetach As Boolean = True, Optional ByVal bCollision As Boolean = False, Optional ByVal bFreezePosition As Boolean = True)
        ' Applies the visibility, collision, freeze and detach flags. With bNoLongerNeeded the
        ' object leaves the protected list, is moved near the origin and released, and the
        ' caller's reference is cleared. Otherwise it is parked in idleObjects for createObject to
        ' reuse. Errors are swallowed.
        Try
            o.Visible = bVisible
            o.Collision = bCollision
            o.FreezePosition = bFreezePosition
            If bDetach Then
                o.Detach()
            End If

            If bNoLongerNeeded Then
                If protectedObjects.Contains(o) Then
                    protectedObjects.Remove(o)
                End If
                o.Position = Vector3.Zero.Around(10)
                o.NoLongerNeeded()
                o = Nothing
                Exit Sub
            End If

            If Not idleObjects.Contains(o) Then
                idleObjects.Add(o)
            End If
        Catch
        End Try
    End Sub
    Public Shared Function createVehicle(ByRef veh As Vehicle, ByVal sModel As String, ByVal pos As Vector3, ByVal bReuse As Boolean) As Vehicle
        If veh Is Nothing Then
            Dim vehModel As New Model(sModel)

            ' With bReuse, an idle car of the same model is taken first, then any world vehicle of
            ' that model not yet protected. When neither is found, or without bReuse, a new
            ' vehicle is created at pos after a blocking model load.
            If bReuse AndAlso veh Is Nothing Then
                For Each v As Vehicle In idleCars
                    If v IsNot Nothing AndAlso v.Model.Hash = vehModel.Hash Then
                        veh = v
                        idleCars.Remove(v)
                        Exit For
                    End If
                Next

                If veh Is Nothing Then
                    For Each v As Vehicle In World.GetAllVehicles(sModel)
                        Try
                            If v IsNot Nothing AndAlso Not protectedCars.Contains(v) Then
                                veh = v
                                protectedCars.Add(v)
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                End If
            End If

            If veh Is Nothing Then
                [Function].Call("REQUEST_MODEL", vehModel.Hash)
                Do Until [Function].Call(Of Boolean)("HAS_MODEL_LOADED", vehModel.Hash)
                    [Function].Call("request_model", vehModel.Hash)
                    Game.WaitInCurrentScript(10)
                Loop

                veh = World.CreateVehicle(sModel, pos)
                ' New vehicles are placed in the player's room, shown, unfrozen and marked as
                ' protected so that later reuse searches skip them.
                If veh IsNot Nothing Then
                    [Function].Call("REQUEST_COLLISION_AT_POSN", veh.Position.X, veh.Position.Y, veh.Position.Z)
                    veh.CurrentRoom = Game.LocalPlayer.Character.CurrentRoom
                    veh.Visible = True
                    veh.FreezePosition = False
                    If Not protectedCars.Contains(veh) Then
                        protectedCars.Add(veh)
                    End If
                End If

                [Function].Call("MARK_MODEL_AS_NO_LONGER_NEEDED", vehModel.Hash)
            End If
        End If

        Return veh
    End Function

End Class
