' Nested helper classes for SomeNativeCalls. A minigun fires single bullets with particle effects
' from its host vehicle or object. A rocket sits attached to a vehicle, is launched, steered on
' every tick, and explodes on collision or timeout. A sound player drives either MCI command
' strings or an NAudioPlayer, and a pair of these players alternate to loop a track. A message
' timer draws text through the shared text drawer, and a record holds weapon model data. Shoot and
' play calls only set state, so the matching tick or loopTick methods must be called every frame
' to move each object through its cycle.
Imports GTA
Imports GTA.Native
Imports System.IO
Imports System.Media
Imports Microsoft.VisualBasic.FileIO

Partial Public Class SomeNativeCalls

    Partial Public Class TMinigun

        ''' <summary>
        ''' Returns True only when a bullet was fired, and False when throttled, when there is no
        ''' host entity, or on an exception. The throttle is active only when timeWaitShootAgain is
        ''' above zero: a shot passes once that many milliseconds have gone by since timeWait, and
        ''' timeWait is reset only on a passing shot.
        ''' </summary>
        Public Function shoot(ByVal targetPos As Vector3) As Boolean
            Dim bulletsFXPos As Vector3
            Try
                If timeWaitShootAgain > 0 Then
                    If Now.Subtract(timeWait).TotalMilliseconds >= timeWaitShootAgain Then
                        timeWait = Now
                    Else
                        Return False
                    End If
                End If

                Dim muzWorldPosition As Vector3
                Dim particleWorldPos As Vector3
                ' A vehicle host takes precedence over an object host. All three offsets are
                ' converted to world positions relative to that host.
                If Not veh Is Nothing Then
                    muzWorldPosition = veh.GetOffsetPosition(shootOffset)
                    particleWorldPos = veh.GetOffsetPosition(FXOffset)
                    bulletsFXPos = veh.GetOffsetPosition(bulletsFXOffset)
                ElseIf Not obj Is Nothing Then
                    muzWorldPosition = obj.GetOffsetPosition(shootOffset)
                    particleWorldPos = obj.GetOffsetPosition(FXOffset)
                    bulletsFXPos = obj.GetOffsetPosition(bulletsFXOffset)
                Else
                    Return False
                End If


                Dim originalTargetPos As Vector3 = targetPos
                Dim shootDir = Vector3.Normalize(targetPos - muzWorldPosition)
                Dim targetPosAdjusted As Vector3 = muzWorldPosition + shootDir * range

                ' Around(recoilAmount) scatters the aim point, and the direction from the muzzle
                ' is rebuilt from it. The bullet end point is then placed exactly range units
                ' along that direction, whatever the target's distance. For example, with the
                ' muzzle at the origin, the target at (0,10,0), range 100 and no recoil, the end
                ' point is (0,100,0).
                shootDir = Vector3.Normalize(originalTargetPos.Around(recoilAmount) - muzWorldPosition)
                Dim adjustedRotation As Vector3 = Helper.DirectionToRotation(shootDir, 0)

                targetPosAdjusted = muzWorldPosition + shootDir * range

                ' Both the trace and muzzle effects spawn at particleWorldPos with the rotation of
                ' the shot direction, and the trace is pitched a further -90. The bullets effect
                ' is attached to obj, so it only plays for an object host.
                If traceFXName <> "" Then GTA.Native.Function.Call("TRIGGER_PTFX", traceFXName, particleWorldPos.X, particleWorldPos.Y, particleWorldPos.Z, -90.0 + adjustedRotation.X, 0, adjustedRotation.Z, traceSize)
                If muzFXName <> "" Then GTA.Native.Function.Call("TRIGGER_PTFX", muzFXName, particleWorldPos.X, particleWorldPos.Y, particleWorldPos.Z, adjustedRotation.X, 0, adjustedRotation.Z, muzSize)
                If bulletsFXName <> "" AndAlso Not obj Is Nothing Then GTA.Native.Function.Call("TRIGGER_PTFX_ON_OBJ", bulletsFXName, obj, bulletsFXPos.X, bulletsFXPos.Y, bulletsFXPos.Z, 0, 90.0, 0, bulletsSize)


                GTA.Native.Function.Call("FIRE_SINGLE_BULLET", muzWorldPosition.X, muzWorldPosition.Y, muzWorldPosition.Z, targetPosAdjusted.X, targetPosAdjusted.Y, targetPosAdjusted.Z, damage)

                Return True
            Catch ex As Exception
                ' Errors are printed to the game console and the shot counts as not fired.
                Game.Console.Print("Error shooting minigun: " & ex.Message)
            End Try
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A rocket cycles through three states. While attached, ready is True. In flight, released is
    ''' True. After exploding, both are False until tick reattaches it. Launch is done by shoot;
    ''' guidance, detonation and reattachment all happen in tick.
    ''' </summary>
    Public Class TRocket

        Public sRocketModel As String = "cj_rpg_rocket"
        Public explosionForce As Double = 100
        Public carToAttach As Vehicle = Nothing
        Public Rocket As GTA.Object = Nothing
        Public attachOffset, attachRot As Vector3
        Public visibleWhenIdle As Boolean = False
        Public visibleWhenFlying As Boolean = True
        Public ptfxLaunch As String = ""
        Public ptfxForFlight As String = "weap_rocket_player"
        Public shootSound As String = "general_explosions_lows_grenade_explosion_r"
        Public shootSound2 As String = "slo_mo_rocket_launch_grenade_2"
        Public flightSound As String = "GENERAL_WEAPONS_ROCKET_LOOP"
        ''' <summary>
        ''' A value of -1 means no sound or effect is held; stopFX only stops IDs above zero.
        ''' </summary>
        Public flightSoundID As Integer = -1
        Public ptfxIDFlight As Integer = -1

        Public soundExplosion As String = ""
        Public camShakeExplosion As Double = 1
        Public explosionVisible As Boolean = True
        Public PTFXExplosion As String = ""

        Public flightSpeed As Double = 80
        Public PTFXExplosionSize As Double = 1
        Public released As Boolean = False
        Public shootDir As Vector3
        Public targetVeh As Vehicle = Nothing
        Public targetPed As Ped = Nothing

        Public timeWaitAfterShootValue As Integer = 100
        Dim timeWaitAfterShoot As Date = Now

        Dim timeOut As Date = Now
        ''' <summary>
        ''' Flight timeout in milliseconds; the rocket explodes where it is once this elapses.
        ''' </summary>
        Dim timeOutValue As Short = 3000
        ''' <summary>
        ''' Blend weight from 0 to 1 that tick moves from the car's facing direction toward
        ''' shootDir, and that also scales the homing term.
        ''' </summary>
        Public coefTarget As Double = 0

        Dim timeWaitReattach As Date = Now

        Dim ready As Boolean = True

        Public explosionPos As Vector3
        Public fakeExplosionRadius As Double = 0
        Public protectedPedsList As New List(Of Ped)

        Public Sub stopFX()
            If ptfxIDFlight > 0 Then Call SomeNativeCalls.stopPTFX(ptfxIDFlight)
            If flightSoundID > 0 Then Call SomeNativeCalls.stopSound(flightSoundID)
        End Sub

        ''' <summary>
        ''' Requires Rocket and carToAttach to be set. Restores the ready, not-released state, stops
        ''' flight effects and hides or shows the rocket according to visibleWhenIdle.
        ''' </summary>
        Public Sub attach()
            ready = True
            released = False
            Call stopFX()
            Rocket.AttachToVehicle(carToAttach, attachOffset, attachRot)
            Rocket.Visible = visibleWhenIdle
        End Sub

        ''' <summary>
        ''' Returns False, without changing state, when there is no rocket or it is already in
        ''' flight or waiting to reattach. That check throws into its own catch.
        ''' </summary>
        Public Function shoot(ByVal dir As Vector3) As Boolean
            'launch on sound and ptfx, released
            Try
                If Rocket Is Nothing OrElse Not ready Then Throw New Exception("error")
                shootDir = dir

                ' Collision recording is switched off and on again before detaching, the same
                ' reset tick uses to ignore early collisions.
                SomeNativeCalls.object_setRecordCollisions(Rocket, False)
                SomeNativeCalls.object_setRecordCollisions(Rocket, True)
                Rocket.Detach()
                Rocket.Visible = visibleWhenFlying

                If ptfxForFlight <> "" Then
                    ptfxIDFlight = SomeNativeCalls.startPTFXOnObject(ptfxForFlight, Rocket, Vector3.Zero, Vector3.Zero, 1)
                End If

                timeWaitAfterShoot = Now
                timeOut = Now
                coefTarget = 0

                Rocket.ApplyForce(shootDir * flightSpeed)


                If flightSound <> "" Then
                    ' A sound ID is obtained once and reused across later launches.
                    If flightSoundID <= 0 Then flightSoundID = SomeNativeCalls.getSoundID()
                    If flightSoundID > 0 Then SomeNativeCalls.playSoundFromObject(flightSound, Rocket, flightSoundID)
                End If

                If shootSound <> "" Then playSoundFromVehicle(shootSound, carToAttach, -1)
                If shootSound2 <> "" Then playSoundFromVehicle(shootSound2, carToAttach, -1)

                ' Setting released and clearing ready hands control to tick and blocks another
                ' shoot until attach runs.
                released = True
                ready = False
                Return True
            Catch
            End Try
            Return False
        End Function



        ''' <summary>
        ''' Returns True only on the tick the rocket explodes; every other path, including errors,
        ''' returns False.
        ''' </summary>
        Public Function tick()
            Try

                Dim target As Vector3
                If released Then
                    'check explosion or timeout
                    If (timeOutValue > 0 AndAlso Now.Subtract(timeOut).TotalMilliseconds > timeOutValue) OrElse SomeNativeCalls.object_hasCollided(Rocket) Then
                        If SomeNativeCalls.object_hasCollided(Rocket) Then
                            ' A collision within timeWaitAfterShootValue milliseconds (100 by
                            ' default) of launch is discarded by resetting collision recording.
                            ' Because the method then returns early, steering is also skipped for
                            ' that tick.
                            If timeWaitAfterShootValue > 0 Then
                                If Now.Subtract(timeWaitAfterShoot).TotalMilliseconds <= timeWaitAfterShootValue Then
                                    Call SomeNativeCalls.object_setRecordCollisions(Rocket, False)
                                    Call SomeNativeCalls.object_setRecordCollisions(Rocket, True)
                                    Return False
                                End If
                            End If
                        End If

                        explosionPos = Rocket.Position

                        Call stopFX()

                        ' The comparison soundExplosion = "" passes True as the sound flag only
                        ' when no custom explosion sound is set. Not explosionVisible is passed as
                        ' the no-visuals flag.
                        If explosionForce > 0 Then World.AddExplosion(explosionPos, ExplosionType.Rocket, explosionForce, soundExplosion = "", Not explosionVisible, camShakeExplosion)
                        If fakeExplosionRadius > 0 Then SomeNativeCalls.AddFakeExplosion(explosionPos, fakeExplosionRadius, 1, PTFXExplosion, soundExplosion, Me.protectedPedsList, Me.carToAttach.Position, 1, True)
                        released = False
                        ' Starts the reattach delay that the Not ready branch below waits on.
                        timeWaitReattach = Now
                        Return True
                    End If

                    target = Rocket.Position
                    Dim pGround As Vector3 = target.ToGround


                    ' When the rocket is less than 0.5 above the ground, the shortfall is added to
                    ' the Z component of its rotation and shootDir is rebuilt from it. For
                    ' example, at 0.2 above ground, 0.3 is added.
                    If target.Z - pGround.Z < 0.5 Then
                        Dim adjustedRotation As Vector3 = Helper.DirectionToRotation(shootDir, 0)
                        adjustedRotation.Z += (0.5 - (target.Z - pGround.Z))
                        shootDir = Helper.RotationToDirection(adjustedRotation)
                    End If


                    ' Here target is a direction, not a position. It blends the car's launch
                    ' facing, weighted 1 - coefTarget, with shootDir, weighted coefTarget. For
                    ' example, at coefTarget 0.3 it is 0.7 times the car direction plus 0.3 times
                    ' shootDir.
                    target = Helper.RotationToDirection(attachRot + carToAttach.Rotation) * CSng(1 - coefTarget)
                    target += shootDir * CSng(coefTarget)

                    ' coefTarget rises by 0.1 per tick and is clamped at 1, so after about ten
                    ' ticks the car's facing no longer contributes.
                    If coefTarget < 1 Then
                        coefTarget += 0.1
                        If coefTarget > 1 Then coefTarget = 1
                    End If

                    ' The homing pull toward a target vehicle is used in preference to a target
                    ' ped, weighted by coefTarget. The sum is not normalised, so the speed set
                    ' below can exceed flightSpeed when homing is active.
                    If Not Me.targetVeh Is Nothing Then
                        target += Vector3.Normalize(Me.targetVeh.Position - Rocket.Position) * coefTarget
                    ElseIf Not Me.targetPed Is Nothing Then
                        target += Vector3.Normalize(Me.targetPed.Position - Rocket.Position) * coefTarget
                    End If

                    Rocket.Rotation = Helper.DirectionToRotation(target, 0)
                    ' Velocity is set again on every tick rather than applying force, so the
                    ' rocket follows target at once.
                    GTA.Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", Rocket, target.X * flightSpeed, target.Y * flightSpeed, target.Z * flightSpeed)

                ElseIf Not ready Then
                    ' After an explosion, neither released nor ready is set, and the rocket
                    ' reattaches 100 ms later.
                    If Now.Subtract(timeWaitReattach).TotalMilliseconds > 100 Then
                        Call attach()
                    End If
                End If
            Catch
            End Try
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Plays one audio file through one of two backends, chosen by the bUseNaudio2 ini key: MCI
    ''' commands addressed by alias, or an NAudioPlayer. If setup fails, bWorking stays False and
    ''' every member becomes a no-op or returns 0.
    ''' </summary>
    Public Class BRIROVIASoundPlayer

        Public sAlias As String
        Private bWorking As Boolean = False
        Private loopSound As Boolean = False
        Private loopingSound As Boolean = False
        ''' <summary>
        ''' Length is cached once in the constructor and used by loopTick and TSmoothSoundChange.
        ''' </summary>
        Public lenght As Integer

        Private nPlayer As NAudioPlayer

        Private bUseNaudio2 As Boolean = True

        ''' <summary>
        ''' Only the MCI backend closes its alias and frees it from the shared alias list. For
        ''' NAudio, only the loop flags are cleared.
        ''' </summary>
        Public Sub delete()
            If Not bWorking Then Exit Sub
            If Not bUseNaudio2 Then
                mciSendString("close " & sAlias, 0, 0, 0)
                BRIROVIASoundAliasList.Remove(Me.sAlias)
            End If
            Me.loopingSound = False
            Me.loopSound = False
        End Sub


        Public Sub New(ByVal sFile As String, ByVal pAlias As String)
            ' This check sits outside the Try block, so a missing file propagates to the caller,
            ' while every later failure is swallowed.
            If Not File.Exists(sFile) Then Throw New Exception("File not found: " & sFile)

            Try
                'check for config file
                Dim sIniFileName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                sIniFileName = Path.GetFileName(sIniFileName)
                sIniFileName = sIniFileName.Substring(0, sIniFileName.Length - 4) & ".ini"
                Dim CustomIni As CustomIniFile = New CustomIniFile(".\Scripts\" & sIniFileName)
                ' On first run, the missing key is written as "0" on either OS branch. The MCI
                ' backend is therefore the default, and the "1" default on the next read applies
                ' only if that write did not take.
                If CustomIni.ReadINI("bUseNaudio2", "general", "") = "" Then
                    Dim major As Integer = System.Environment.OSVersion.Version.Major
                    Dim minor As Integer = System.Environment.OSVersion.Version.Minor
                    If major < 6 OrElse minor < 1 Then

                        CustomIni.WriteINI("bUseNaudio2", "general", "0")
                    Else
                        CustomIni.WriteINI("bUseNaudio2", "general", "0")
                    End If
                End If

                bUseNaudio2 = CustomIni.ReadINI("bUseNaudio2", "general", "1") = "1"


                ' The volume defaults to 1.5, and an unparsable value is reset to 1.5 in the file
                ' as well.
                If CustomIni.ReadINI("NAudioVolume", "general", "") = "" Then CustomIni.WriteINI("NAudioVolume", "general", "1.5")
                Dim NAudioVolume As Double
                If Not Double.TryParse(CustomIni.ReadINI("NAudioVolume", "general", "1.5"), NAudioVolume) Then
                    NAudioVolume = 1.5
                    CustomIni.WriteINI("NAudioVolume", "general", "1.5")
                End If


                If Not bUseNaudio2 Then
                    ' MCI aliases must be unique in the shared list. A duplicate throws into the
                    ' outer catch and leaves the player unusable.
                    If BRIROVIASoundAliasList.Contains(pAlias) Then Throw New Exception("Alias already exists: " & pAlias)
                    sAlias = pAlias
                    ' The file path is quoted so that paths with spaces open correctly.
                    mciSendString("Open """ & sFile & """ alias " & pAlias, 0, 0, 0)
                    bWorking = True
                Else
                    Try
                        nPlayer = New NAudioPlayer(sFile)
                        nPlayer.setVolume(NAudioVolume)
                        bWorking = True
                    Catch
                        Game.Console.Print("Error loading NAudio player")
                    End Try
                End If


                BRIROVIASoundAliasList.Add(Me.sAlias)
                Me.lenght = Me.getLength()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Clears both loop flags, so loopTick will not restart a sound started this way.
        ''' bFromBeginning rewinds it first.
        ''' </summary>
        Public Sub play(Optional ByVal bFromBeginning As Boolean = True)
            If Not bWorking Then Exit Sub
            If bUseNaudio2 Then
                nPlayer.play(bFromBeginning)
            Else
                If bFromBeginning Then mciSendString("seek " & sAlias & " to start", 0, 0, 0)
                mciSendString("play " & sAlias, 0, 0, 0)
            End If

            loopSound = False

            loopingSound = False
        End Sub

        ''' <summary>
        ''' Sets both loop flags, so loopTick restarts the sound once it nears its end.
        ''' </summary>
        Public Sub playLooping(Optional ByVal bFromBeginning As Boolean = True)
            If Not bWorking Then Exit Sub
            If bUseNaudio2 Then
                nPlayer.play(bFromBeginning)
            Else
                If bFromBeginning Then mciSendString("seek " & sAlias & " to start", 0, 0, 0)
                mciSendString("play " & sAlias, 0, 0, 0)
            End If

            loopSound = True

            loopingSound = True
        End Sub

        Public Function getLength() As Integer
            If Not bWorking Then Return 0
            If bUseNaudio2 Then Return nPlayer.length
            Try
                Dim retValue As String = Space(128)
                ' The MCI status reply is written into a padded string buffer and trimmed before
                ' parsing; a reply that does not parse gives 0.
                Call mciSendString("status " & sAlias & " length", retValue, 255, 0)
                Return Integer.Parse(retValue.Trim)
            Catch
                Return 0
            End Try

        End Function

        Private position As String
        Public Function getPosition() As Integer
            If Not bWorking Then Return 0
            If bUseNaudio2 Then Return nPlayer.getPosition()
            Try
                position = Space(128)
                ' The time format is set to milliseconds before every position query, so the reply
                ' is always in milliseconds.
                Call mciSendString("set " & sAlias & " time format milliseconds", 0, 0, 0)
                Call mciSendString("status " & sAlias & " position", position, 128, 0)
                Return [Integer].Parse(position.Trim())
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Must be called every frame while looping. It restarts once the position is within 15 of
        ''' the cached length. For example, with length 5000 and position 4990, -10 is greater than
        ''' -15, so playback restarts.
        ''' </summary>
        Public Sub loopTick()
            If Not bWorking Then Exit Sub
            If loopingSound Then
                If Me.getPosition - Me.lenght > -15 Then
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

        ''' <summary>
        ''' Only loopingSound is cleared; loopSound is kept so that resumeSound can restore looping.
        ''' </summary>
        Public Sub pauseSound()
            If Not bWorking Then Exit Sub
            If bUseNaudio2 Then
                nPlayer.pausePlay()
            Else
                mciSendString("pause " & sAlias, 0, 0, 0)
            End If
            loopingSound = False

        End Sub

        Public Sub resumeSound()
            If Not bWorking Then Exit Sub
            If bUseNaudio2 Then
                nPlayer.play(False)
            Else
                mciSendString("resume " & sAlias, 0, 0, 0)
            End If
            loopingSound = Me.loopSound
        End Sub

        Public Sub seek(ByVal iPosition As Integer)
            If Not bWorking Then Exit Sub
            If bUseNaudio2 Then
                Call nPlayer.seek(iPosition)
            Else
                mciSendString("seek " & sAlias & " to " & iPosition, 0, 0, 0)
            End If
        End Sub


    End Class
    ''' <summary>
    ''' Loops a track with two players. When the current one nears its end, the other starts from
    ''' the beginning while the first plays out its last milliseconds, which avoids a gap at the
    ''' restart.
    ''' </summary>
    Public Class TSmoothSoundChange
        Private playerOne As BRIROVIASoundPlayer
        Private playerTwo As BRIROVIASoundPlayer


        Public actualPlayer As BRIROVIASoundPlayer
        Public oldPlayer As BRIROVIASoundPlayer

        Private bUsingPlayerOne As Boolean = True

        Public looping As Boolean = False

        ''' <summary>
        ''' With the default timeChange of 15, once position exceeds length minus 15, the players
        ''' swap and the new current one plays from the start. The old one is not stopped here.
        ''' </summary>
        Public Sub loopTick(Optional ByVal timeChange As Short = 15)
            If looping Then
                If Me.actualPlayer.getPosition > Me.actualPlayer.lenght - timeChange Then
                    Call switchPlayer()
                    actualPlayer.play()
                End If
            End If
        End Sub

        ''' <summary>
        ''' play(False) is used so that playback keeps the seek position set just before it.
        ''' </summary>
        Public Sub playLooping(Optional ByVal seekPos As Short = 0)
            actualPlayer.seek(seekPos)
            actualPlayer.play(False)
            looping = True
        End Sub

        ''' <summary>
        ''' Both players are rewound and stopped, and looping is cleared so loopTick does nothing
        ''' further.
        ''' </summary>
        Public Sub stopAll()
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
        ''' <summary>
        ''' An empty second file reuses the first file, but the aliases must still differ for MCI.
        ''' Clearing bUsingPlayerOne before switchPlayer makes playerOne the first current player
        ''' and playerTwo the old one.
        ''' </summary>
        Public Sub New(ByVal sFile1 As String, ByVal sFile2 As String, ByVal sAlias1 As String, ByVal sAlias2 As String)
            If sFile2 = "" Then sFile2 = sFile1

            playerOne = New BRIROVIASoundPlayer(sFile1, sAlias1)
            playerTwo = New BRIROVIASoundPlayer(sFile2, sAlias2)

            bUsingPlayerOne = False
            switchPlayer()

        End Sub

    End Class

    ''' <summary>
    ''' Display sets a message and resets its timer. Tick, called from a graphics event each frame,
    ''' draws it until the time budget runs out.
    ''' </summary>
    Public Class TDisplayMsg

        Private sMsg As String = ""
        Private time As Double = 3000
        Private timeCount As Double = 0
        Private bDisplay As Boolean = False
        Private x As Short
        Public bCenter As Boolean = True
        Public YPos As Double = 950

        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            ' Four spaces are appended, but visibility is based on the trimmed text, so empty or
            ' whitespace-only messages are not shown.
            sMsg = sMessage & "    "
            bDisplay = sMsg.Trim.Length > 0
            ' The left edge assumes about 10 units per character centred on 840. For example, 20
            ' trimmed characters give 840 - 100 = 740.
            x = 840 - sMsg.Trim.Length / 2 * 10
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If bDisplay AndAlso sMsg.Length > 0 AndAlso timeCount < time Then
                ' Time is counted as 20 per drawn frame, not by the clock. The default 3000
                ' therefore lasts 150 drawn frames.
                timeCount += 20
                If bCenter Then
                    SomeNativeCalls.drawTextWithEffect.drawCentered(e.Graphics, sMsg, YPos)
                Else
                    SomeNativeCalls.drawTextWithEffect.draw(e.Graphics, sMsg, x, YPos)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Draws a message over a translucent band with a shadowed font. w is read from the game
    ''' resolution once, when the instance is created.
    ''' </summary>
    Private Class TDrawTextWithEffect
        Public backGroundColor As System.Drawing.Color = System.Drawing.Color.FromArgb(100, 0, 0, 0)
        Public textShadowColor As System.Drawing.Color = System.Drawing.Color.Black
        Public textColor As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 200, 200, 200)
        Dim w As Double = Game.Resolution.Width

        Dim font As New GTA.Font(20, FontScaling.Pixel)

        Public Sub New()

        End Sub

        Public Sub drawCentered(ByVal g As GTA.Graphics, ByVal text As String, ByVal y As Double)
            ' The band uses w * 0.5 as its x and is 3000 wide, and the text box spans the full
            ' width w, so centring does not depend on text length.
            g.DrawRectangle(w * 0.5, (y + 11) * height_Coef, 3000, 29 * height_Coef, backGroundColor)

            font.Effect = FontEffect.Shadow
            font.EffectColor = textShadowColor
            g.DrawText(text, (New System.Drawing.RectangleF(0, y * height_Coef, w, 30)), TextAlignment.Center, textColor, font)
        End Sub

        Public Sub draw(ByVal g As GTA.Graphics, ByVal text As String, ByVal x As Double, ByVal y As Double)
            ' Uses an 840 and 1680 layout scaled by width_Coef, with y scaled by height_Coef, as
            ' drawCentered does.
            g.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, backGroundColor)

            font.Effect = FontEffect.Shadow
            font.EffectColor = textShadowColor
            g.DrawText(text, x * width_Coef, y * height_Coef, textColor, font)
        End Sub

    End Class



    ''' <summary>
    ''' Holds a weapon model with its shot interval and animation group. The constructor fills only
    ''' the model, timing and animation fields.
    ''' </summary>
    Public Class TWeaponsCfg
        Public name As String
        Public sModel As String
        Public mModel As Model
        Public timeShots As Double
        Public animSet As String
        Public PTFXMuzzle As String
        Public PTFXShell As String
        Public bOk As Boolean
        Public gunDimension As Vector3

        ''' <summary>
        ''' bOk stays False when the model name cannot be resolved to a model with dimensions.
        ''' </summary>
        Public Sub New(ByVal modelName As String, ByVal timeBetweenShots As Double, ByVal animGroup As String)
            sModel = modelName
            timeShots = timeBetweenShots
            animSet = animGroup
            ' Any failure to build the model or read its dimensions is caught and leaves bOk False
            ' instead of propagating.
            Try
                mModel = New Model(modelName)
                gunDimension = mModel.GetDimensions()
                bOk = True
            Catch
                bOk = False
            End Try
        End Sub
    End Class

End Class
