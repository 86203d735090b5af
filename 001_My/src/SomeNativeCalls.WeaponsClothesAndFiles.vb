' Wraps game native calls for weapons, ped clothing, vehicle extras and cameras, and adds entity
' protection, file hashing and screen capture. Weapon data flows from weaponinfo XML files through
' readXML into the shared weaponsConfig list, which getPedWeaponConfig searches by the model of a
' ped's current weapon. Entity protection works as a pair: the positional protectEntities marks
' nearby vehicles and peds as mission-required and records them, and the parameterless overload
' releases the recorded ones. The clothing setters use the drawable and texture-count getters to
' check their input.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection
Imports GTA
Imports System.Drawing
Imports System.Windows.Forms.Keys
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports GTA.Native

Partial Public Class SomeNativeCalls

    Partial Public Class TMinigun
        ''' <summary>
        ''' A plain data holder with no logic of its own; veh and obj stay Nothing until a caller
        ''' assigns them.
        ''' </summary>
        Public veh As Vehicle = Nothing
        Public obj As GTA.Object = Nothing

        Public FXOffset As GTA.Vector3
        Public shootOffset As GTA.Vector3

        ''' <summary>
        ''' Default sizes, damage and range apply until a caller overrides them.
        ''' </summary>
        Public muzSize As Double = 1
        Public traceSize As Double = 1
        Public damage As Integer = 100
        Public muzFXName As String = "muz_minigun"
        Public traceFXName As String = "wpn_bullet_trace"
        Public range As Double = 200

        Public bulletsFXName As String = "weap_ejected_rifle"
        Public bulletsSize As Double = 2
        Public bulletsFXOffset As GTA.Vector3

        Public timeWaitShootAgain As Double = 0
        Dim timeWait As DateTime = Date.MinValue
        Public recoilAmount As Double = 0
    End Class

    ''' <summary>
    ''' Asks the game for the model of the ped's current weapon type through an out pointer, then
    ''' returns the first config whose model hash matches, or Nothing if none does.
    ''' </summary>
    Public Function getPedWeaponConfig(ByVal p As Ped) As TWeaponsCfg
        Dim weaponModel As Model
        Dim ptrModel As GTA.Native.Pointer = New GTA.Native.Pointer(GetType(Model))
        Call GTA.Native.Function.Call("GET_WEAPONTYPE_MODEL", p.Weapons.CurrentType, ptrModel)
        weaponModel = ptrModel.Value

        ' Because base-game entries are loaded before episode files, a model listed in several
        ' files resolves to the base entry.
        For Each weapon As TWeaponsCfg In weaponsConfig
            If (weapon.mModel.Hash = weaponModel.Hash) Then Return weapon
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first object in the list that the game reports as attached to the ped, or
    ''' Nothing when the list is Nothing or nothing matches.
    ''' </summary>
    Public Function getPedWeaponObject(ByVal p As Ped, Optional ByVal objectList() As GTA.Object = Nothing) As GTA.Object
        If (objectList Is Nothing) Then Return Nothing
        For Each obj As GTA.Object In objectList
            ' A failing native call for one object, for example on a deleted entity, is swallowed
            ' so the remaining objects are still checked.
            Try
                If ((Not (obj Is Nothing)) AndAlso (GTA.Native.Function.Call(Of Ped)("GET_PED_OBJECT_IS_ATTACHED_TO", obj) = p)) Then Return obj
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads only while the list is empty, so repeated calls do not add duplicates; the base file
    ''' is always read and the two episode files only if they exist.
    ''' </summary>
    Public Sub LoadWeaponCfg()
        If (weaponsConfig.Count = 0) Then
            readXML(".\common\data\weaponinfo.xml")
            If (File.Exists(".\tbogt\common\data\weaponinfo.xml")) Then
                readXML(".\tbogt\common\data\weaponinfo.xml")
            End If
            If (File.Exists(".\tlad\common\data\weaponinfo.xml")) Then
                readXML(".\tlad\common\data\weaponinfo.xml")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Streams the XML and gathers attributes from the child elements of each weapon into local
    ''' variables, then builds one config when the weapon's end tag arrives.
    ''' </summary>
    Private Sub readXML(ByVal sFile As String)
        Dim objTemp As TWeaponsCfg = Nothing
        Dim sModel As String = ""
        Dim timeBetweenShots As Double = -1
        Dim animGroup As String = ""
        Dim PTFXMuzzle As String = ""
        Dim PTFXShell As String = ""
        Dim name As String = ""
        Dim xmlr As XmlTextReader = Nothing
        Try
            xmlr = New XmlTextReader(sFile)
            ' With no resolver, the reader does not fetch external resources referenced by the
            ' file.
            xmlr.XmlResolver = Nothing
            Do While xmlr.Read
                ' Each node has its own Try, so a bad node is skipped and reading continues with
                ' the next one.
                Try
                    If (xmlr.NodeType = XmlNodeType.Element) Then
                        If xmlr.Name = "weapon" Then
                            If (xmlr.MoveToAttribute("type")) Then name = xmlr.Value
                        ElseIf xmlr.Name = "data" Then
                            If (xmlr.MoveToAttribute("timebetweenshots")) Then
                                ' An unparsable value resets the time to -1, which later blocks
                                ' this weapon from being added.
                                If (Not Double.TryParse(xmlr.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, timeBetweenShots)) Then timeBetweenShots = -1 : Continue Do
                                xmlr.MoveToFirstAttribute()
                            End If
                        ElseIf xmlr.Name = "assets" Then
                            If (xmlr.MoveToAttribute("model")) Then sModel = xmlr.Value
                        ElseIf xmlr.Name = "anim" Then
                            If (xmlr.MoveToAttribute("group")) Then animGroup = xmlr.Value
                        ElseIf xmlr.Name = "muzzle" Then
                            If (xmlr.MoveToAttribute("fx")) Then PTFXMuzzle = xmlr.Value
                        ElseIf xmlr.Name = "shell" Then
                            If (xmlr.MoveToAttribute("fx")) Then PTFXShell = xmlr.Value
                        End If
                    End If

                    ' The end tag is the commit point: the weapon is kept only with a non-empty
                    ' model, a time of at least 0 and a config that reports bOk.
                    If ((xmlr.NodeType = XmlNodeType.EndElement) AndAlso (xmlr.Name.ToLower = "weapon")) Then
                        If ((sModel <> "") AndAlso (timeBetweenShots >= 0)) Then
                            objTemp = New TWeaponsCfg(sModel, timeBetweenShots, animGroup)
                            objTemp.PTFXMuzzle = PTFXMuzzle
                            objTemp.PTFXShell = PTFXShell
                            objTemp.name = name
                            If (objTemp.bOk) Then weaponsConfig.Add(objTemp)
                        End If
                        ' Every field is reset after each weapon, even one that was rejected, so
                        ' values never leak into the next weapon.
                        sModel = ""
                        timeBetweenShots = -1
                        animGroup = ""
                        PTFXMuzzle = ""
                        PTFXShell = ""
                        name = ""
                    End If
                Catch
                End Try
            Loop
        Catch e As Exception
            ' Only failures outside the per-node Try, such as a missing file, reach this handler.
            debugMsg("Error while reading weapon info: " & e.Message, 5000, True, True, "")
        Finally
            If xmlr IsNot Nothing Then xmlr.Close()
        End Try
    End Sub

    Public Shared Function getCharDrawableVariation(ByVal p As Ped, ByVal component As Integer) As Integer
        Return GTA.Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, component)
    End Function

    Public Shared Function getCharTextureVar(ByVal p As Ped, ByVal component As Integer) As Integer
        Return GTA.Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, component)
    End Function

    ''' <summary>
    ''' Returns the highest valid texture index, which is the count minus 1 clamped at 0; 3 textures
    ''' give 2, and 0 textures give 0. A compVar of -1 means the ped's current drawable.
    ''' </summary>
    Public Shared Function getCharMaxTetureVar(ByVal p As Ped, ByVal component As Integer, Optional ByVal compVar As Integer = -1) As Integer
        Dim var As Integer
        If (compVar = -1) Then
            var = getCharDrawableVariation(p, component)
        Else
            var = compVar
        End If
        Dim r As Integer = GTA.Native.Function.Call(Of Integer)("GET_NUMBER_OF_CHAR_TEXTURE_VARIATIONS", p, component, var)
        r = r - 1
        If (r < 0) Then r = 0
        Return r
    End Function

    ''' <summary>
    ''' Same count-minus-one rule as for textures: 5 drawables give 4, and none give 0.
    ''' </summary>
    Public Shared Function getCharMaxDrawableVar(ByVal p As Ped, ByVal component As Integer) As Integer
        Dim r As Integer = GTA.Native.Function.Call(Of Integer)("GET_NUMBER_OF_CHAR_DRAWABLE_VARIATIONS", p, component)
        r = r - 1
        If (r < 0) Then r = 0
        Return r
    End Function

    ''' <summary>
    ''' Reads the prop index through an out pointer and clamps negative results to 0, so callers
    ''' always get a non-negative index.
    ''' </summary>
    Public Shared Function getCharPropIndex(ByVal p As Ped, ByVal component As Integer) As Integer
        Dim indexPointer As GTA.Native.Pointer = New GTA.Native.Pointer(GetType(Integer))
        GTA.Native.Function.Call("GET_CHAR_PROP_INDEX", p, component, indexPointer)
        If (indexPointer.Value < 0) Then indexPointer.SetValue(0)

        Return indexPointer.Value
    End Function

    Public Shared Function setCharPropIndex(ByVal p As Ped, ByVal component As Integer, ByVal index As Integer)
        GTA.Native.Function.Call("SET_CHAR_PROP_INDEX", p, component, index)
    End Function

    ''' <summary>
    ''' An out-of-range texture falls back to 0: with a highest index of 2, a request for 5 applies
    ''' texture 0.
    ''' </summary>
    Public Shared Function setCharDrawableVar(ByVal p As Ped, ByVal component As Integer, ByVal compVar As Integer, ByVal texVar As Integer) As Boolean
        Dim originalCompVar As Integer = getCharDrawableVariation(p, component)
        Dim maxTexVar As Integer = getCharMaxTetureVar(p, component, compVar)

        If (texVar <= maxTexVar) Then
            maxTexVar = texVar
        Else
            maxTexVar = 0
        End If
        GTA.Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, component, compVar, maxTexVar)
        ' True only when the drawable itself changed; setting the same drawable with another
        ' texture returns False.
        Return (originalCompVar <> getCharDrawableVariation(p, component))
    End Function

    Public Shared Sub drawRect(ByVal xPercent As Double, ByVal yPercent As Double, ByVal wPercent As Double, ByVal hPercent As Double, ByVal col As Color)
        ' Colour channels are passed as separate Integer arguments; the position and size values
        ' are passed on unchanged.
        GTA.Native.Function.Call("DRAW_RECT", xPercent, yPercent, wPercent, hPercent, CInt(col.R), CInt(col.G), CInt(col.B), CInt(col.A))
    End Sub

    ''' <summary>
    ''' Rebuilds the snapshot of nearby entities at most once per second, using three times the
    ''' given radius, so a round of 10 searches 30 units.
    ''' </summary>
    Public Shared Sub protectEntities(ByVal pos As GTA.Vector3, ByVal round As Double)
        If (Now.Subtract(timeReloadProtectedVehicles).TotalMilliseconds > 1000) Then
            timeReloadProtectedVehicles = Now()
            tmpCarsToProtect.Clear()
            tmpPedsToProtect.Clear()
            For Each veh As Vehicle In World.GetVehicles(pos, CSng(round * 3))
                Try
                    If (Not (veh Is Nothing)) Then tmpCarsToProtect.Add(veh)
                Catch
                End Try
            Next
            For Each p As Ped In World.GetPeds(pos, CSng(round * 3))
                Try
                    If (Not (p Is Nothing)) Then tmpPedsToProtect.Add(p)
                Catch
                End Try
            Next
        End If

        ' Only entities that are not yet mission-required are flagged and recorded, so the release
        ' overload never clears a flag it did not set; already-flagged entities are skipped on
        ' later passes, so none is recorded twice.
        For Each veh As Vehicle In tmpCarsToProtect
            Try
                If (Not (veh Is Nothing) AndAlso (Not veh.isRequiredForMission)) Then
                    veh.isRequiredForMission = True
                    tmpProtectCarList.Add(veh)
                End If
            Catch
            End Try
        Next
        For Each p As Ped In tmpPedsToProtect
            Try
                If (Not (p Is Nothing) AndAlso (Not p.isRequiredForMission)) Then
                    p.isRequiredForMission = True
                    tmpProtectPedList.Add(p)
                End If
            Catch
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Undoes the flags set by the positional overload; each list is cleared even if its loop
    ''' threw.
    ''' </summary>
    Public Shared Sub protectEntities()
        Try
            For Each veh As Vehicle In tmpProtectCarList
                Try
                    If (Not (veh Is Nothing)) Then veh.isRequiredForMission = False
                Catch
                End Try
            Next
        Catch
        End Try
        tmpProtectCarList.Clear()
        Try
            For Each p As Ped In tmpProtectPedList
                Try
                    If (Not (p Is Nothing)) Then p.isRequiredForMission = False
                Catch
                End Try
            Next
        Catch
        End Try
        tmpProtectPedList.Clear()
    End Sub

    Public Shared Function isVehExtraON(ByVal v As Vehicle, ByVal extraID As Short) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_VEHICLE_EXTRA_TURNED_ON", v, CInt(extraID))
    End Function

    ''' <summary>
    ''' Saves the four tyre states and the three health values before the extra is toggled and
    ''' restores them afterwards, so any change the toggle makes to them is undone. IDs of 0 or
    ''' below do nothing.
    ''' </summary>
    Public Shared Sub safeToggleExtraOff(ByVal v As Vehicle, ByVal extraID As Short, ByVal bOFF As Boolean)
        If (extraID <= 0) Then Exit Sub
        Dim tyre0Burst As Boolean = GTA.Native.Function.Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 0)
        Dim tyre1Burst As Boolean = GTA.Native.Function.Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 1)
        Dim tyre4Burst As Boolean = GTA.Native.Function.Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 4)
        Dim tyre5Burst As Boolean = GTA.Native.Function.Call(Of Boolean)("IS_CAR_TYRE_BURST", v, 5)

        Dim prevHealth As Double = v.Health
        Dim prevEngineHealth As Double = v.EngineHealth
        Dim prevPetrolTankHealth As Double = v.PetrolTankHealth

        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, CInt(extraID), bOFF)
        v.Health = prevHealth
        v.EngineHealth = prevEngineHealth
        v.PetrolTankHealth = prevPetrolTankHealth

        ' Tyres are only burst again, never repaired, so a tyre burst by the toggle itself stays
        ' burst.
        If (tyre0Burst) Then GTA.Native.Function.Call("BURST_CAR_TYRE", v, 0)
        If (tyre1Burst) Then GTA.Native.Function.Call("BURST_CAR_TYRE", v, 1)
        If (tyre4Burst) Then GTA.Native.Function.Call("BURST_CAR_TYRE", v, 4)
        If (tyre5Burst) Then GTA.Native.Function.Call("BURST_CAR_TYRE", v, 5)
    End Sub

    ''' <summary>
    ''' Returns the follow-vehicle camera submode, forced to 5 when a cinematic camera exists, and
    ''' -1 if any call throws.
    ''' </summary>
    Public Shared Function getCamSubMode() As Short
        Try
            Dim camMode As GTA.Native.Pointer = New GTA.Native.Pointer(GetType(Integer))
            GTA.Native.Function.Call("GET_FOLLOW_VEHICLE_CAM_SUBMODE", camMode)
            If (camMode.Value <> 5) Then
                Dim c As GTA.Native.Pointer = New GTA.Native.Pointer(GetType(Camera))
                GTA.Native.Function.Call("GET_CINEMATIC_CAM", c)
                If (Not c.Value Is Nothing) Then
                    camMode.SetValue(5)
                End If
            End If
            Return camMode.Value
        Catch
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Computes the MD5 of the file contents and appends each byte as upper-case hex.
    ''' </summary>
    Public Shared Function getFileHash(ByVal sFile As String) As String
        Dim objFS As FileStream = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
        Dim md5er As New MD5CryptoServiceProvider()
        md5er.ComputeHash(objFS)
        objFS.Close()
        objFS.Dispose()
        Dim md5byte As Byte() = md5er.Hash

        Dim sb As New StringBuilder()
        For Each i As Byte In md5byte
            sb.Append(String.Format("{0:X1}", i))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The hash is computed before the Try, so a missing dll raises an exception to the caller;
    ''' only folder and file writing errors are swallowed.
    ''' </summary>
    Public Shared Sub getMyHash()
        Dim sFile As String = Assembly.GetExecutingAssembly().GetName().Name & ".dll"
        Dim pathToExe = Directory.GetCurrentDirectory()
        Dim fullPath = pathToExe & "\scripts\" & Path.GetFileName(sFile)
        Dim sHash As String = getFileHash(fullPath)
        Try
            If (Not System.IO.Directory.Exists(".\scripts\BRIROVIA.Mods.HashList\")) Then System.IO.Directory.CreateDirectory(".\scripts\BRIROVIA.Mods.HashList\")
            ' The text file is named after the dll and holds one line of the form "name: hash".
            Dim objWriter As New System.IO.StreamWriter(".\scripts\BRIROVIA.Mods.HashList\" & sFile & "_hash.txt")
            objWriter.Write(Path.GetFileName(Assembly.GetExecutingAssembly().GetName().Name) & ": " & sHash)
            objWriter.Close()
            objWriter.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' In windowed mode the capture is trimmed to leave out the window frame: at 1280x720 the size
    ''' becomes 1206x652 and the copy starts at (70, 40) on screen.
    ''' </summary>
    Public Shared Function TakeScreenShot(ByVal bWindowed As Boolean, ByVal path As String) As Boolean
        Dim width, height As Integer
        If (bWindowed) Then
            width = GTA.Game.Resolution.Width - (GTA.Game.Resolution.Width * 0.058)
            height = GTA.Game.Resolution.Height - (GTA.Game.Resolution.Height * 0.095)
        Else
            width = GTA.Game.Resolution.Width
            height = GTA.Game.Resolution.Height
        End If

        Dim targetSize As Size = New Size(width, height)
        Dim captureImage As New Bitmap(width, height)
        Dim captureGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(captureImage)
        If (bWindowed) Then
            captureGraphics.CopyFromScreen(New Point(GTA.Game.Resolution.Width * 0.055, GTA.Game.Resolution.Height * 0.055), New Point(0, 0), targetSize)
        Else
            captureGraphics.CopyFromScreen(New Point(0, 0), New Point(0, 0), targetSize)
        End If

        Dim jpgEncoder As Imaging.ImageCodecInfo = GetEncoder(Imaging.ImageFormat.Jpeg)
        Dim myEncoder As Imaging.Encoder = Imaging.Encoder.Quality
        Dim myEncoderParameters As New Imaging.EncoderParameters(1)
        ' Quality 100 is the highest JPEG quality setting.
        Dim myEncoderParameter As New Imaging.EncoderParameter(myEncoder, 100L)
        myEncoderParameters.Param(0) = myEncoderParameter
        captureImage.Save(path, jpgEncoder, myEncoderParameters)
        captureGraphics.Dispose()
        captureImage.Dispose()

        ' Success is judged only by the file existing afterwards, so an older file at the same
        ' path also yields True.
        Return System.IO.File.Exists(path)
    End Function

    ''' <summary>
    ''' Finds the codec whose format GUID matches, or Nothing if no codec matches.
    ''' </summary>
    Public Shared Function GetEncoder(ByVal format As Imaging.ImageFormat) As Imaging.ImageCodecInfo
        Dim codecs As Imaging.ImageCodecInfo() = Imaging.ImageCodecInfo.GetImageDecoders()
        Dim codec As Imaging.ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing
    End Function
End Class
