' Builds a table of weapon settings from weaponinfo XML files and looks entries up by a ped's
' current weapon model. LoadWeaponCfg fills weaponsConfig once, reading the base file and then two
' optional extra files when they exist. readXML streams each file, collects attributes from the
' child elements of each weapon, and commits a TWeaponsCfg when the weapon element closes.
' getPedWeaponConfig maps the ped's weapon type to its model through a native and returns the
' first entry with the same model hash.
Imports GTA
Imports GTA.Native
Imports System.Xml

Partial Public Class SomeNativeCalls
    ''' <summary>
    ''' Aliases registered by the sound player class in MCI mode; a duplicate alias makes that
    ''' player's constructor fail.
    ''' </summary>
    Private Shared BRIROVIASoundAliasList As New List(Of String)

    Partial Public Class TWeaponsCfg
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
            ' Creating the Model and asking for its dimensions is the validity test: any exception
            ' leaves bOk False, and readXML stores only entries with bOk True.
            Try
                mModel = New Model(modelName)
                gunDimension = mModel.GetDimensions()
                bOk = True
            Catch
                bOk = False
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Filled once by LoadWeaponCfg. Entries from later files are appended, so the same model can
    ''' appear more than once, and lookups return the first match, which comes from the base file.
    ''' </summary>
    Public weaponsConfig As New List(Of TWeaponsCfg)

    Public Sub LoadWeaponCfg()
        ' The empty check makes repeated calls do nothing, and once any weapon has been added the
        ' list is never reloaded. The base file is read without an existence check, so a missing
        ' one is reported through readXML's error message.
        If weaponsConfig.Count = 0 Then
            readXML(".\common\data\weaponinfo.xml")
            If IO.File.Exists(".\tbogt\common\data\weaponinfo.xml") Then
                readXML(".\tbogt\common\data\weaponinfo.xml")
            End If
            If IO.File.Exists(".\tlad\common\data\weaponinfo.xml") Then
                readXML(".\tlad\common\data\weaponinfo.xml")
            End If
        End If
    End Sub
    Private Sub readXML(ByVal sFile As String)
        ' Accumulators for the weapon being parsed. They are reset whenever a weapon element
        ' closes, so values never carry over into the next weapon.
        Dim tmpWeapon As TWeaponsCfg = Nothing
        Dim dTimeShot As Double = -1
        Dim sModel As String = ""
        Dim sAnimSet As String = ""
        Dim sPTFXMuzzle As String = ""
        Dim sPTFXShell As String = ""
        Dim sName As String = ""
        Dim xmlRead As XmlTextReader = Nothing

        Try
            xmlRead = New XmlTextReader(sFile)
            ' Clearing the resolver stops the reader from fetching external DTDs or entities.
            xmlRead.XmlResolver = Nothing

            Do While xmlRead.Read
                ' Errors in one node are swallowed, so a malformed element does not stop the rest
                ' of the file.
                Try
                    If xmlRead.NodeType = XmlNodeType.Element Then
                        If xmlRead.Name = "weapon" Then
                            If xmlRead.MoveToAttribute("type") Then
                                sName = xmlRead.Value
                            End If

                        ElseIf xmlRead.Name = "data" Then
                            If xmlRead.MoveToAttribute("timebetweenshots") Then
                                ' An unparsable timebetweenshots sets -1 and skips the rest of
                                ' this node; the weapon is then dropped when it closes, because a
                                ' commit needs a time of 0 or more. Parsing uses the invariant
                                ' culture, so '0.5' reads the same under every system locale.
                                If Not Double.TryParse(xmlRead.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dTimeShot) Then dTimeShot = -1 : Continue Do

                                xmlRead.MoveToFirstAttribute()

                            End If
                        ElseIf xmlRead.Name = "assets" Then
                            If xmlRead.MoveToAttribute("model") Then
                                sModel = xmlRead.Value
                            End If
                        ElseIf xmlRead.Name = "anim" Then
                            If xmlRead.MoveToAttribute("group") Then
                                sAnimSet = xmlRead.Value
                            End If
                        ElseIf xmlRead.Name = "muzzle" Then
                            If xmlRead.MoveToAttribute("fx") Then
                                sPTFXMuzzle = xmlRead.Value
                            End If
                        ElseIf xmlRead.Name = "shell" Then
                            If xmlRead.MoveToAttribute("fx") Then
                                sPTFXShell = xmlRead.Value
                            End If
                        End If
                    End If

                    If xmlRead.NodeType = XmlNodeType.EndElement Then
                        ' Start tags are matched case-sensitively, but the closing weapon tag is
                        ' compared in lower case.
                        If xmlRead.Name.ToLower = "weapon" Then
                            ' A weapon is kept only with a model name, a non-negative shot
                            ' interval and a model that resolves (bOk).
                            If sModel <> "" AndAlso dTimeShot >= 0 Then
                                tmpWeapon = New TWeaponsCfg(sModel, dTimeShot, sAnimSet)
                                tmpWeapon.PTFXMuzzle = sPTFXMuzzle
                                tmpWeapon.PTFXShell = sPTFXShell
                                tmpWeapon.name = sName
                                If tmpWeapon.bOk Then
                                    weaponsConfig.Add(tmpWeapon)
                                End If
                            End If
                            sModel = ""
                            dTimeShot = -1
                            sAnimSet = ""
                            sPTFXMuzzle = ""
                            sPTFXShell = ""
                            sName = ""
                        End If
                    End If
                Catch
                End Try
            Loop

        Catch ex As Exception
            ' Errors outside a single node, such as a missing file, stop reading that file and are
            ' reported on screen and on the console; weapons already committed stay in the list.
            debugMsg("Error while reading weapon info: " & ex.Message)
        Finally
            If xmlRead IsNot Nothing Then xmlRead.Close()
        End Try



    End Sub

    Public Function getPedWeaponConfig(ByVal p As Ped) As TWeaponsCfg
        Dim ptrModel As New Native.Pointer(GetType(Model))
        ' The native writes the model of the ped's current weapon type into the pointer, which is
        ' then compared with each entry's model hash. Returns Nothing when no entry matches.
        [Function].Call("GET_WEAPONTYPE_MODEL", p.Weapons.CurrentType, ptrModel)
        Dim weaponModel As Model = ptrModel.Value
        For Each x As TWeaponsCfg In weaponsConfig
            If x.mModel.Hash = weaponModel.Hash Then
                Return x
            End If
        Next

        Return Nothing

    End Function

    Public Function getPedWeaponObject(ByVal p As Ped, Optional ByVal objectList() As GTA.Object = Nothing) As GTA.Object
        ' Returns the first object in the supplied list that the native reports as attached to p.
        ' With no list, or no match, the result is Nothing, and objects that throw during the
        ' check are skipped.
        If objectList IsNot Nothing Then
            For Each o As GTA.Object In objectList
                Try
                    If o IsNot Nothing AndAlso _
                    [Function].Call(Of Ped)("GET_PED_OBJECT_IS_ATTACHED_TO", o) = p Then
                        Return o
                    End If
                Catch
                End Try
            Next
        End If

        Return Nothing

    End Function
End Class
