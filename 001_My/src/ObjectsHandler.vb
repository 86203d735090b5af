' Pools game objects, vehicles and peds by hiding them instead of deleting them. A hide method
' adds the entity to its list and either freezes it with collision off or attaches it to
' attachMaster, an invisible frozen vehicle with no collision made by createObjects. The matching
' release method undoes this and removes the entity from the list. Each list holds only entities
' currently hidden: hiding an entity already listed and releasing one not listed both do nothing.
' Attaching to attachMaster relies on createObjects having run first.
Imports GTA
Imports GTA.Native

Public Class ObjectsHandler

    ''' <summary>
    ''' Hidden anchor vehicle that pooled entities are attached to while parked.
    ''' </summary>
    Public attachMaster As Vehicle = Nothing

    ''' <summary>
    ''' Entities currently hidden by this handler, one list per kind.
    ''' </summary>
    Public objects As New List(Of [Object])
    Public peds As New List(Of Ped)
    Public vehicles As New List(Of Vehicle)

    Public Function createObjects() As Boolean
        Try

            ' The anchor is created only once, near the world origin via Around(1000), then
            ' frozen, made non-colliding and invisible.
            If (attachMaster Is Nothing) Then attachMaster = createVehicle("dukes", Vector3.Zero.Around(1000))
            If (attachMaster Is Nothing = False) Then
                attachMaster.FreezePosition = True
                [Function].Call("SET_CAR_COLLISION", attachMaster, False)
                attachMaster.Visible = False
            End If

        Catch

        End Try

        ' Exceptions above are swallowed; True means an anchor exists, including one created by an
        ' earlier call.
        Return (attachMaster Is Nothing = False)
    End Function

    Public Function createObject(modelName As String, position As Vector3) As [Object]
        Return World.CreateObject(modelName, position)
    End Function

    Public Sub releaseObject(o As [Object], bCollision As Boolean, bVisible As Boolean)
        ' Restores movement and the requested collision and visibility, then forgets the object so
        ' it can be hidden again.
        If objects.Contains(o) = False Then Return

        o.Detach()
        o.Collision = bCollision
        o.Visible = bVisible
        o.FreezePosition = False

        objects.Remove(o)
    End Sub

    Public Sub hideObject(o As [Object], Optional bOnlyFreeze As Boolean = False)
        ' An object already in the list is treated as already hidden and left alone.
        If (o Is Nothing) OrElse (objects.Contains(o)) Then
            Return
        End If


        [Function].Call("DETACH_OBJECT", o)
        If bOnlyFreeze = True Then
            o.FreezePosition = True
            o.Collision = False
        Else
            ' Zero offsets and rotation put the object at the anchor's origin.
            [Function].Call("ATTACH_OBJECT_TO_CAR", o, attachMaster, False, 0, 0, 0, 0, 0, 0)
        End If
        o.Visible = False

        objects.Add(o)
    End Sub

#Region "Vehicles"

    Public Function createVehicle(modelName As String, position As Vector3) As Vehicle
        ' With an empty model name the position-only overload of World.CreateVehicle is used
        ' instead.
        If (modelName <> "") Then
            Return World.CreateVehicle(modelName, position)
        Else
            Return World.CreateVehicle(position)
        End If

    End Function

    Public Sub releaseVehicle(v As Vehicle, bCollision As Boolean, bVisible As Boolean)
        If vehicles.Contains(v) = False Then Return

        ' Vehicles use the native collision call rather than a property, unlike objects.
        [Function].Call("DETACH_CAR", v)
        [Function].Call("SET_CAR_COLLISION", v, bCollision)
        v.Visible = bVisible
        v.FreezePosition = False

        vehicles.Remove(v)
    End Sub

    Public Sub hideVehicle(v As Vehicle, Optional bOnlyFreeze As Boolean = False)
        If (v Is Nothing) OrElse (vehicles.Contains(v)) Then
            Return
        End If


        [Function].Call("DETACH_CAR", v)
        If bOnlyFreeze = True Then
            v.FreezePosition = True
            [Function].Call("SET_CAR_COLLISION", v, False)
        Else
            ' Same zero-offset attachment to the anchor as hideObject.
            [Function].Call("ATTACH_CAR_TO_CAR", v, attachMaster, False, 0, 0, 0, 0, 0, 0)
        End If
        v.Visible = False

        vehicles.Add(v)
    End Sub

#End Region

#Region "Peds"

    Public Function createPed(modelName As String, position As Vector3) As Ped
        If (modelName <> "") Then
            ' Same empty-name rule as createVehicle.
            Return World.CreatePed(modelName, position)
        Else
            Return World.CreatePed(position)
        End If

    End Function

    Public Sub releasePed(p As Ped, bCollision As Boolean, bVisible As Boolean)
        If peds.Contains(p) = False Then Return

        p.Detach()
        [Function].Call("SET_CHAR_COLLISION", p, bCollision)
        p.Visible = bVisible
        p.FreezePosition = False

        peds.Remove(p)
    End Sub

    Public Sub hidePed(p As Ped, Optional bOnlyFreeze As Boolean = False)
        If (p Is Nothing) OrElse (peds.Contains(p)) Then
            Return
        End If


        p.Detach()
        If bOnlyFreeze = True Then
            p.FreezePosition = True
            [Function].Call("SET_CHAR_COLLISION", p, False)
        Else
            ' Zero offsets as for objects and vehicles, with two extra False flags this native
            ' takes for peds.
            [Function].Call("ATTACH_PED_TO_CAR", p, attachMaster, False, 0, 0, 0, 0, 0, False, False)
        End If
        p.Visible = False

        peds.Add(p)
    End Sub

#End Region

End Class
