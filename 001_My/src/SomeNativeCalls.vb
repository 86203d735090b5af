' Wraps game native calls for input, positions, entities, effects and logging, for use by the rest
' of the script. The constructor must run first: it finds the ini named after the assembly, reads
' resolution and mouse settings from it, and creates the controller reader that isGameKeyDown and
' getMouseMovementPixel depend on. The screen-scale coefficients against a 1680x1050 reference are
' Shared, so the constructor and tick of any instance overwrite them for all instances. Many
' helpers block the script through waitEx, which yields to the game in 5 ms steps until the time
' has passed.
Imports GTA

Partial Public Class SomeNativeCalls
    Public Enum TMouseWheelState
        none
        scrollUp
        scrollDown
    End Enum
    Dim targetHUDRotation As Double = 0
    ''' <summary>
    ''' Assigned only in the constructor and Shared, so the instance built last supplies the
    ''' controller reader for every caller.
    ''' </summary>
    Private Shared myXBoxControl As XControls

    ''' <summary>
    ''' isGameKeyDown refreshes playerInVehicle and usingStandardControls at most once every 100 ms
    ''' against this timestamp, so most key checks reuse the cached values.
    ''' </summary>
    Dim timeCheckPlayerVehicle As Date = Now
    Dim playerInVehicle As Boolean = False
    Dim usingStandardControls As Boolean = True
    Dim timeWaitTickAgain As Date = Now

    ''' <summary>
    ''' Set to -1 in the constructor when the game reports inverted look; it stays 1 otherwise.
    ''' </summary>
    Public mouseYCoef As Short = 1
    Dim tmpMouseWheelPointer As New GTA.Native.Pointer(GetType(Integer))
    Public mouseWheelState As TMouseWheelState

    Public radarPos As Vector3
    Public radarSize As Vector2

    Dim gameCam As GTA.Camera = Nothing
    Dim gameViewPortID As Integer = 0
    Dim bGetGameViewPortID As Boolean = True
    Dim X_3dTo2d_Pointer As New GTA.Native.Pointer(GetType(Single))
    Dim Y_3dTo2d_Pointer As New GTA.Native.Pointer(GetType(Single))

    Public scaredPedsList As New List(Of Ped)
    Public timeWaitScarePedsAgain As Date = Now
    Public scaredPedsAuxList As New List(Of Ped)
    Public timeWaitScarePedsAuxAgain As Date = Now

    Public mainSettings As CustomIniFile = Nothing

    Public bUseCustomRes As Boolean = False
    Public custom_height As Short
    Public custom_width As Short
    ''' <summary>
    ''' Scale of the current screen against a 1680x1050 layout: at 1920x1080 width_Coef is
    ''' 1920/1680, about 1.143, and height_Coef is 1080/1050, about 1.029.
    ''' </summary>
    Private Shared width_Coef As Double
    Private Shared height_Coef As Double

    Public enPasW As String = ""
    Public enSalW As String = ""

    Public weaponsConfig As New List(Of TWeaponsCfg)

    Public Const clothes_head As Short = 0
    Public Const clothes_hair As Short = 7
    Public Const clothes_teeth As Short = 9
    Public Const clothes_upper As Short = 1
    Public Const clothes_hands As Short = 4
    Public Const clothes_suse As Short = 3
    Public Const clothes_sus2 As Short = 8
    Public Const clothes_lower As Short = 2
    Public Const clothes_feet As Short = 5

    ''' <summary>
    ''' Windows Multimedia MCI command-string function, declared with ANSI marshaling; it returns
    ''' the MCI error code, with 0 meaning success.
    ''' </summary>
    Public Declare Ansi Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

    ''' <summary>
    ''' One writer is shared by all debugMsg calls, and lastLogFile holds the path it currently has
    ''' open.
    ''' </summary>
    Private Shared tmpLogFile As IO.StreamWriter = Nothing
    Private Shared lastLogFile As String = ""

    ''' <summary>
    ''' Out-parameters that GET_MOUSE_INPUT writes into; every call reuses them.
    ''' </summary>
    Private Shared tmpMouseXPointer As New GTA.Native.Pointer(GetType(Integer))
    Private Shared tmpMouseYPointer As New GTA.Native.Pointer(GetType(Integer))
    ''' <summary>
    ''' Multipliers read from the hotkeys section; they scale only raw mouse input, never the
    ''' controller stick.
    ''' </summary>
    Private Shared mouse_X_Sensib As Double = 1
    Private Shared mouse_Y_Sensib As Double = 1

    Private Shared BRIROVIASoundAliasList As New List(Of String)
    ''' <summary>
    ''' Out-parameter shared by every getGroundPos call for the ground Z value.
    ''' </summary>
    Private Shared groundPointer As New GTA.Native.Pointer(GetType(Single))
    Private Shared sMainIniFile As String = ""
    Private Shared scriptName As String = ""
    Private Shared drawTextWithEffect As New TDrawTextWithEffect

    Private Shared idleObjects As New List(Of GTA.[Object])
    Private Shared protectedObjects As New List(Of GTA.[Object])
    Private Shared idleCars As New List(Of Vehicle)
    Private Shared protectedCars As New List(Of Vehicle)
    Private Shared tmpProtectCarList As New List(Of Vehicle)
    Private Shared tmpProtectPedList As New List(Of Ped)
    Private Shared tmpCarsToProtect As New List(Of Vehicle)
    Private Shared tmpPedsToProtect As New List(Of Ped)
    Private Shared timeReloadProtectedVehicles As Date = Now

    Public Sub New()
        width_Coef = Game.Resolution.Width / 1680
        height_Coef = Game.Resolution.Height / 1050

        ' Must run before the CustomIniFile is built, because it is what sets sMainIniFile.
        getMainIniFile()
        mainSettings = New CustomIniFile(sMainIniFile)

        ' Only the exact value "1" enables the custom size. Without it, the custom size is
        ' overwritten with the real resolution, so custom_width and custom_height always hold the
        ' size the coefficients were computed from.
        bUseCustomRes = mainSettings.settingsGetString("bUseCustomResolution", "general", "0", True) = "1"
        custom_height = CShort(mainSettings.settingsGetInt32("custom_height", "general", Game.Resolution.Height, True))
        custom_width = CShort(mainSettings.settingsGetInt32("custom_width", "general", Game.Resolution.Width, True))
        If Not bUseCustomRes Then
            custom_width = CShort(Game.Resolution.Width)
            custom_height = CShort(Game.Resolution.Height)
        End If
        If bUseCustomRes Then
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050
        End If

        If GTA.Native.Function.Call(Of Boolean)("IS_LOOK_INVERTED") Then mouseYCoef = -1

        mouse_X_Sensib = mainSettings.settingsGetDouble("mouse_X_Sensib", "hotkeys", mouse_X_Sensib, True)
        mouse_Y_Sensib = mainSettings.settingsGetDouble("mouse_y_Sensib", "hotkeys", mouse_Y_Sensib, True)

        myXBoxControl = New XControls()
    End Sub

    ''' <summary>
    ''' Without a controller, the game's own key state is returned. With one, each GameKey is mapped
    ''' to a pad-0 button or stick direction, and the mapping depends on whether the player is in a
    ''' vehicle and whether standard controls are active. Unmapped keys return False.
    ''' </summary>
    Public Function isGameKeyDown(key As GTA.GameKey)
        If Not myXBoxControl.usingController() Then
            Return GTA.Game.isGameKeyPressed(key)
        End If

        'rotine to keep update LocalPlayer vehicle status.
        If Now.Subtract(timeCheckPlayerVehicle).TotalMilliseconds > 100 Then
            timeCheckPlayerVehicle = Now

            ' The cached status can be up to 100 ms stale, so a key read just after entering or
            ' leaving a vehicle may still use the old layout.
            playerInVehicle = If(GTA.Game.LocalPlayer.Character.CurrentVehicle Is Nothing, False, True)

            usingStandardControls = GTA.Native.Function.Call(Of Boolean)("USING_STANDARD_CONTROLS")
        End If

        Select Case key

            Case GTA.GameKey.Aim
                If playerInVehicle Then
                    ' In a vehicle, Aim and Attack both read the left bumper, so they cannot be
                    ' told apart there.
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_LEFT, 0) 'XInput.BUTTON_LEFT_SHOULDER
                ElseIf usingStandardControls Then
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_LEFT, 0)
                Else
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_RIGHT, 0) 'XInput.BUTTON_RIGHT_SHOULDER
                End If
            Case GTA.GameKey.Attack
                If playerInVehicle Then
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_LEFT, 0) 'XInput.BUTTON_LEFT_SHOULDER
                ElseIf usingStandardControls Then
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_RIGHT, 0)
                Else
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_BUMPER_LEFT, 0) OrElse myXBoxControl.isButtonDown(myXBoxControl.BUTTON_B, 0)
                End If
            Case GTA.GameKey.MoveBackward
                If playerInVehicle Then
                    If usingStandardControls Then
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_LEFT, 0)
                    Else
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_X, 0)
                    End If
                Else
                    ' Stick data must be refreshed before leftSitck is read. Positive Y counts as
                    ' backward and negative Y as forward; MoveForward below uses the same sign
                    ' convention.
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    Return myXBoxControl.leftSitck.Y > 0
                End If
            Case GTA.GameKey.MoveForward
                If playerInVehicle Then
                    If usingStandardControls Then
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_TRIGGER_RIGHT, 0)
                    Else
                        Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_A, 0)
                    End If
                Else
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    Return myXBoxControl.leftSitck.Y < 0
                End If
            Case GTA.GameKey.MoveLeft
                myXBoxControl.UpdateAnalogueSticksData(0)
                Return myXBoxControl.leftSitck.X < 0
            Case GTA.GameKey.MoveRight
                myXBoxControl.UpdateAnalogueSticksData(0)
                Return myXBoxControl.leftSitck.X > 0
            ' In a vehicle, Sprint and Crouch follow the stick (forward and back) rather than
            ' buttons.
            Case GTA.GameKey.Sprint
                If playerInVehicle Then
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    Return myXBoxControl.leftSitck.Y < 0
                Else
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_A, 0)
                End If
            Case GTA.GameKey.Crouch
                If playerInVehicle Then
                    myXBoxControl.UpdateAnalogueSticksData(0)
                    Return myXBoxControl.leftSitck.Y > 0
                Else
                    Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_STICK_LEFT, 0)
                End If
            Case GTA.GameKey.EnterCar
                Return myXBoxControl.isButtonDown(myXBoxControl.BUTTON_Y, 0)

            Case Else
                Return False

        End Select

    End Function


    ''' <summary>
    ''' Call this regularly. At most every 2000 ms it recomputes the Shared coefficients, so a
    ''' change of game resolution is picked up within about two seconds unless a custom size is
    ''' configured.
    ''' </summary>
    Public Sub tick()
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


    ''' <summary>
    ''' Sets the ammo of gun, then reselects the weapon held before the call, so the ped ends up
    ''' holding the same weapon it started with.
    ''' </summary>
    Public Sub addGunAmmoButDontChange(p As GTA.Ped, gun As Weapon, ammo As Integer)
        Dim myCurrentGun As Weapon = p.Weapons.Current
        p.Weapons(gun).Ammo = ammo
        If myCurrentGun = Weapon.Unarmed Then
            ' When the ped was unarmed, unarmed is given to it with 0 ammo before selecting it.
            GTA.Native.Function.Call("GIVE_DELAYED_WEAPON_TO_CHAR", p, CInt(myCurrentGun), 0, 1)
            p.Weapons(myCurrentGun).Select()
        Else
            p.Weapons(myCurrentGun).Select()
        End If

    End Sub

    ''' <summary>
    ''' Uses the nearest street node only if it lies within maxDist. Otherwise it returns the ground
    ''' below a point one unit above pos. With the default 50, a node 80 units away is rejected.
    ''' </summary>
    Public Shared Function getStreetPos(pos As Vector3, Optional maxDist As Double = 50) As Vector3
        getStreetPos = World.GetNextPositionOnStreet(pos)
        If getStreetPos.DistanceTo(pos) > maxDist Then
            getStreetPos = getGroundPos(pos + Vector3.WorldUp, False)
        End If

    End Function

    Public Shared Function getPavementPos(pos As Vector3, Optional maxDist As Double = 50) As Vector3

        getPavementPos = World.GetNextPositionOnPavement(pos)
        If getPavementPos.DistanceTo(pos) > maxDist Then
            getPavementPos = getGroundPos(pos + Vector3.WorldUp, False)
        End If
    End Function

    ''' <summary>
    ''' Blocks the calling script but yields every 5 ms. A time of 0 or less returns at once, and
    ''' Short limits a wait to 32767 ms.
    ''' </summary>
    Public Shared Sub waitEx(time As Short)
        Dim myTime As Date = Now
        While Now.Subtract(myTime).TotalMilliseconds < time
            GTA.Game.WaitInCurrentScript(5)
        End While
    End Sub

    Public Function attachBlipToCoord(pos As Vector3) As Blip
        Dim blipPointer As New GTA.Native.Pointer(GetType(Blip))
        ' The native writes the new blip handle into the pointer, which is then converted to a
        ' Blip.
        GTA.Native.Function.Call("ADD_BLIP_FOR_COORD", pos.X, pos.Y, pos.Z, blipPointer)
        Return CType(blipPointer, Blip)
    End Function

    ''' <summary>
    ''' Reads "x:", "y:" and "z:" tokens in any case and in any order. Any missing token keeps the
    ''' matching vDefault component. For "X:10 y:20", X becomes 10, Y becomes 20, and Z comes from
    ''' vDefault.
    ''' </summary>
    Public Shared Function StringToVector3(s As String, vDefault As Vector3) As Vector3
        ' The trailing space gives the last token a terminator. For "x:10 " the start index is 0
        ' and the end index is 4, so Substring(2, 3) gives "10 ", which is trimmed to "10".
        s = s.ToLower() & " "
        Dim iStart, iEnd As Short
        Dim result As Vector3 = vDefault

        iStart = CShort(s.IndexOf("x:"))
        iEnd = CShort(s.IndexOf(" ", iStart + 1))
        If iStart > -1 AndAlso iStart < iEnd Then result.X = CSng(s.Substring(iStart + 2, iEnd - iStart - 1).Trim())

        iStart = CShort(s.IndexOf("y:"))
        iEnd = CShort(s.IndexOf(" ", iStart + 1))
        If iStart > -1 AndAlso iStart < iEnd Then result.Y = CSng(s.Substring(iStart + 2, iEnd - iStart - 1).Trim())

        iStart = CShort(s.IndexOf("z:"))
        iEnd = CShort(s.IndexOf(" ", iStart + 1))
        If iStart > -1 AndAlso iStart < iEnd Then result.Z = CSng(s.Substring(iStart + 2, iEnd - iStart - 1).Trim())

        Return result
    End Function

    ''' <summary>
    ''' Returns True at once if p is already seated in v. Otherwise it tries the task warp into the
    ''' driver seat and then the native warp, waiting timeOut ms after each. Any exception yields
    ''' False.
    ''' </summary>
    Public Shared Function warpCharToVeh(p As Ped, v As Vehicle, Optional timeOut As Short = 100) As Boolean
        Try
            If p.Health < 0 Then Return False
            If p.CurrentVehicle = v AndAlso p.isSittingInVehicle() Then Return True

            ' Clearing tasks first keeps an ongoing task from overriding the warp.
            p.Task.ClearAllImmediately()
            p.Task.WarpIntoVehicle(v, VehicleSeat.Driver)
            waitEx(timeOut)

            If p.CurrentVehicle <> v OrElse Not p.isSittingInVehicle() Then
                GTA.Native.Function.Call("WARP_CHAR_INTO_CAR", p, v)
                waitEx(timeOut)
            End If

            Return p.CurrentVehicle = v AndAlso p.isSittingInVehicle()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function getCreationPos(Optional dist As Double = 15) As Vector3
        ' Subtracting the camera direction places the point dist units behind the camera, dropped
        ' to the ground. Loading collisions there keeps anything spawned at that spot from falling
        ' through the world.
        Dim creationPos As Vector3 = getGroundPos(Game.CurrentCamera.Position - Game.CurrentCamera.Direction * CSng(dist), False)
        World.TriggerCollisionsAt(creationPos)
        Return creationPos
    End Function

    ''' <summary>
    ''' Each output can be switched off on its own. Passing a log path different from the last one
    ''' closes the old writer and opens the new path without append, so a file reopened after
    ''' switching starts empty again.
    ''' </summary>
    Public Shared Sub debugMsg(sMsg As String, Optional iDisplayTime As Short = 5000, Optional bScreenMsg As Boolean = True, Optional bConsoleMsg As Boolean = True, Optional sLogFile As String = "")
        If bScreenMsg Then
            GTA.Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, CInt(iDisplayTime), 1)
        End If
        If bConsoleMsg Then Game.Console.Print(sMsg)
        If sLogFile <> "" Then
            If sLogFile <> lastLogFile Then
                If tmpLogFile IsNot Nothing Then tmpLogFile.Close()
                tmpLogFile = New IO.StreamWriter(sLogFile)
                tmpLogFile.AutoFlush = True
                lastLogFile = sLogFile
            End If
            If tmpLogFile IsNot Nothing Then tmpLogFile.WriteLine(sMsg)
        End If
    End Sub

    ''' <summary>
    ''' Simulates an explosion with effect, sound, pushes and damage; a radius of 0 or less does
    ''' nothing. The effect call is followed by a 200 ms wait, so the forces land after the visual.
    ''' Each entity is handled inside its own Try, so a failure on one does not stop the rest.
    ''' </summary>
    Public Shared Sub AddFakeExplosion(pos As Vector3, radius As Double, Optional fxSizeMulti As Double = 1, Optional ptfx As String = "exp_fireball", Optional sound As String = "explosions_mids", Optional protectedPeds As List(Of Ped) = Nothing, Optional protectedPos As Vector3 = Nothing, Optional damageMulti As Double = 1, Optional bExplodeCars As Boolean = True)
        If radius > 0 Then
            Dim force As Double
            Dim direction As Vector3
            Dim damage As Integer

            If protectedPeds Is Nothing Then protectedPeds = New List(Of Ped)
            If protectedPos = Nothing Then protectedPos = Vector3.Zero

            If ptfx <> "" Then
                triggerPTFX(ptfx, pos, Vector3.Zero, radius * 0.1 * fxSizeMulti)
                waitEx(200)
            End If
            If sound <> "" Then playSoundFromPos(sound, pos, -1)

            ' Vehicles are searched in twice the radius so that long ones count. A car is hit if
            ' its centre, or a point 2 units ahead of or behind it, lies within radius.
            For Each v As Vehicle In World.GetVehicles(pos, CSng(radius * 2))
                Try
                    If v IsNot Nothing AndAlso (v.Position.DistanceTo(pos) <= radius OrElse v.GetOffsetPosition(Vector3.RelativeFront * 2).DistanceTo(pos) <= radius OrElse v.GetOffsetPosition(Vector3.RelativeBack * 2).DistanceTo(pos) <= radius) Then
                        ' With radius 10 and a car 4 away, force is 6, so damage_car receives 300
                        ' and 600 times damageMulti. Force is clamped at 0 for cars hit only by
                        ' their front or back point.
                        force = Math.Max(0, radius - v.Position.DistanceTo(pos))
                        direction = Vector3.Normalize(v.Position + Vector3.WorldUp - pos)
                        v.ApplyForce(direction * CSng(force), direction * 0.5F)
                        For windowIndex As Short = 0 To 4
                            GTA.Native.Function.Call("SMASH_CAR_WINDOW", v, CInt(windowIndex))
                        Next
                        GTA.Native.Function.Call("damage_car", v, pos.X, pos.Y, pos.Z, 50 * force, force * 100 * damageMulti)
                        ' A car explodes only when its health has dropped below 200 and it is more
                        ' than 10 units from protectedPos, which defaults to the world origin.
                        If bExplodeCars AndAlso v.Health < 200 AndAlso v.Position.DistanceTo(protectedPos) > 10 Then v.Explode()
                    End If
                Catch ex As Exception
                End Try
            Next

            For Each p As Ped In World.GetPeds(pos, CSng(radius))
                Try
                    If p IsNot Nothing AndAlso Not protectedPeds.Contains(p) Then
                        ' With radius 10 and a ped 3 away, force is 7. A ped on foot is ragdolled
                        ' for 7000 ms, pushed with strength 7 (never less than 2.5) and damaged by
                        ' 70.
                        force = radius - p.Position.DistanceTo(pos)
                        damage = CInt(force)
                        If Not p.isSittingInVehicle() Then
                            direction = Vector3.Normalize(p.Position + Vector3.WorldUp - pos)
                            p.PreventRagdoll = False
                            p.ForceRagdoll(CInt(force * 1000), True)
                            If force < 2.5 Then
                                p.ApplyForce(direction * 2.5F, direction * 0.5F)
                            Else
                                p.ApplyForce(direction * CSng(force), direction * 0.5F)
                            End If
                            GTA.Native.Function.Call("DAMAGE_CHAR", p, damage * 10, 2)
                        Else
                            ' Peds inside vehicles get the unscaled damage, and are killed
                            ' outright when that damage reaches their health.
                            If damage < p.Health Then
                                GTA.Native.Function.Call("DAMAGE_CHAR", p, damage, 2)
                            Else
                                p.Die()
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the sign of the wheel value is kept. Call it once per frame before reading
    ''' mouseWheelState.
    ''' </summary>
    Public Sub updateMouseWheel()
        GTA.Native.Function.Call("GET_MOUSE_WHEEL", tmpMouseWheelPointer)
        If tmpMouseWheelPointer.Value < 0 Then
            mouseWheelState = TMouseWheelState.scrollDown
        ElseIf tmpMouseWheelPointer.Value > 0 Then
            mouseWheelState = TMouseWheelState.scrollUp
        Else
            mouseWheelState = TMouseWheelState.none
        End If
    End Sub

    ''' <summary>
    ''' With a controller and bConsiderXBoxControl set, returns the right stick scaled by 0.1;
    ''' otherwise returns the mouse delta times the ini sensitivity. Any exception yields a zero
    ''' vector.
    ''' </summary>
    Public Shared Function getMouseMovementPixel(Optional bConsiderXBoxControl As Boolean = False) As Vector2
        Dim movement As Vector2
        Try
            If bConsiderXBoxControl AndAlso myXBoxControl.usingController() Then
                myXBoxControl.UpdateAnalogueSticksData(0)
                movement.X = CSng(myXBoxControl.rightStick.X * 0.1)
                movement.Y = CSng(myXBoxControl.rightStick.Y * 0.1)
            Else
                GTA.Native.Function.Call("GET_MOUSE_INPUT", tmpMouseXPointer, tmpMouseYPointer)
                movement.X = CSng(tmpMouseXPointer.Value * mouse_X_Sensib)
                movement.Y = CSng(tmpMouseYPointer.Value * mouse_Y_Sensib)
            End If
        Catch ex As Exception
        End Try
        Return movement
    End Function

    ''' <summary>
    ''' The fade itself takes 10 ms; the wait of time ms holds the script until the screen has
    ''' settled.
    ''' </summary>
    Public Shared Sub fadeScreenToBlack(Optional time As Short = 500)
        Game.FadeScreenOut(10, True)
        waitEx(time)
    End Sub

    Public Shared Sub fadeScreenBackToNormal(Optional time As Short = 500)
        Game.FadeScreenIn(10, True)
        waitEx(time)
    End Sub

    Public Shared Function convertVec3DegreeToRadian(vec As Vector3) As Vector3
        vec.X = GTA.Helper.DegreeToRadian(vec.X)
        vec.Y = GTA.Helper.DegreeToRadian(vec.Y)
        vec.Z = GTA.Helper.DegreeToRadian(vec.Z)
        Return vec
    End Function

    Public Shared Function convertVec3RadianToDegree(vec As Vector3) As Vector3
        vec.X = GTA.Helper.RadianToDegree(vec.X)
        vec.Y = GTA.Helper.RadianToDegree(vec.Y)
        vec.Z = GTA.Helper.RadianToDegree(vec.Z)
        Return vec
    End Function

    Public Shared Sub object_setRecordCollisions(o As GTA.[Object], bRecord As Boolean)
        GTA.Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", o, bRecord)
    End Sub

    Public Shared Function object_hasCollided(o As GTA.[Object]) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("has_object_collided_with_anything", o)
    End Function

    ''' <summary>
    ''' Returns True without requesting if the model is already loaded. Otherwise it re-requests
    ''' every 10 ms and returns False once timeOut ms have passed, 500 ms by default.
    ''' </summary>
    Public Function requestModel(iModel As Integer, Optional timeOut As Short = 500)
        Dim startTime As Date = Now
        While Not GTA.Native.Function.Call(Of Boolean)("HAS_MODEL_LOADED", iModel)
            GTA.Native.Function.Call("REQUEST_MODEL", iModel)
            Game.WaitInCurrentScript(10)
            If Now.Subtract(startTime).TotalMilliseconds > timeOut Then Return False
        End While
        Return True
    End Function

    ''' <summary>
    ''' Seats are checked in order Driver, LeftRear, RightFront, RightRear. A ped inside a vehicle
    ''' but not found on those seats is reported as Driver, and a ped outside any vehicle as None.
    ''' </summary>
    Public Function getPedSeat(p As Ped) As VehicleSeat
        If p.CurrentVehicle IsNot Nothing Then
            If p.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) = p Then
                Return VehicleSeat.Driver
            ElseIf p.CurrentVehicle.GetPedOnSeat(VehicleSeat.LeftRear) = p Then
                Return VehicleSeat.LeftRear
            ElseIf p.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront) = p Then
                Return VehicleSeat.RightFront
            ElseIf p.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightRear) = p Then
                Return VehicleSeat.RightRear
            Else
                Return VehicleSeat.Driver
            End If
        Else
            Return VehicleSeat.None
        End If
    End Function

    ''' <summary>
    ''' The ini is named after the assembly less its last four characters: "TRace.net" gives
    ''' ".\Scripts\TRace.ini".
    ''' </summary>
    Public Shared Sub getMainIniFile()
        scriptName = IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
        Dim sFileIni As String = scriptName
        sFileIni = sFileIni.Substring(0, sFileIni.Length - 4) & ".ini"
        sMainIniFile = ".\Scripts\" & sFileIni
    End Sub

    Public Shared Function getGroundPos(pos As Vector3, Optional bThrowException As Boolean = False) As Vector3
        Try
            GTA.Native.Function.Call("GET_GROUND_Z_FOR_3D_COORD", pos.X, pos.Y, pos.Z, groundPointer)
            ' Only Z is replaced; X and Y are passed through unchanged.
            Return New Vector3(pos.X, pos.Y, CSng(groundPointer.Value))
        Catch ex As Exception
            ' On failure the input position comes back unchanged, unless bThrowException asks for
            ' the error to be raised.
            getGroundPos = pos
            If bThrowException Then
                Throw New Exception("Error detecting ground pos: " & ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Maps both headings from 0..360 degrees into -180..180 and returns their signed difference,
    ''' wrapped into that range. For 170 and 190, 190 becomes -170 and the raw difference is 340, so
    ''' the result is -20; for 190 and 170 it is 20.
    ''' </summary>
    Public Shared Function headingDiff(heading_1 As Double, heading_2 As Double) As Double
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
        ' Empty until getMainIniFile has run, which the constructor does.
        Return scriptName
    End Function

    ''' <summary>
    ''' Values are Shared, so they reflect the last constructor or tick to run on any instance.
    ''' </summary>
    Public Function getWidthCoef() As Double
        Return width_Coef
    End Function

    Public Function getHeightCoef() As Double
        Return height_Coef
    End Function

    ''' <summary>
    ''' obj is late-bound, so any entity with NoLongerNeeded works. The caller's variable is
    ''' cleared even when that call fails.
    ''' </summary>
    Public Sub NoLongerNeededSafely(ByRef obj As Object)
        Try
            obj.NoLongerNeeded()
        Catch ex As Exception
        End Try
        obj = Nothing
    End Sub

End Class
