' Stand-in for the script hook's world entities: peds, vehicles, objects, blips and cameras kept in the
' stand-in's in-memory world, with position, rotation/heading, velocity, health, visibility, frozen,
' collision and attachment. Nothing is simulated beyond what is set on them.
Namespace GTA.Base
    Public MustInherit Class HandleObject
        Private Shared nextHandle As Integer = 1
        Public ReadOnly Handle As Integer
        Protected deleted As Boolean
        Protected Sub New()
            Handle = nextHandle
            nextHandle += 1
        End Sub
        Public Overridable Function Exists() As Boolean
            Return Not deleted
        End Function
        Public Overridable Sub Delete()
            deleted = True
        End Sub
        Public Shared Operator =(a As HandleObject, b As HandleObject) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Handle = b.Handle
        End Operator
        Public Shared Operator <>(a As HandleObject, b As HandleObject) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is HandleObject AndAlso DirectCast(obj, HandleObject).Handle = Handle
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
        Public Overrides Function ToString() As String
            Return Me.GetType().Name & "#" & Handle
        End Function
    End Class
End Namespace

Namespace GTA
    Public Structure Room
        Public Id As Integer
    End Structure

    ''' <summary>What peds, vehicles and objects share.</summary>
    Public MustInherit Class Entity
        Inherits Base.HandleObject
        Public Model As Model
        Public Velocity As Vector3
        Public Rotation As Vector3
        Public Health As Integer = 1000
        Public Visible As Boolean = True
        Public FreezePosition As Boolean
        Public Collision As Boolean = True
        Public isRequiredForMission As Boolean
        Public CurrentRoom As Room
        ''' <summary>The entity this one is attached to, and the offset from it.</summary>
        Public AttachedTo As Entity
        Public AttachOffset As Vector3
        Public AttachRotation As Vector3
        Private pos As Vector3

        Protected Sub New(m As Model, p As Vector3)
            Model = m
            pos = p
            StandIn.Entities.Add(Me)
        End Sub
        Public Overrides Sub Delete()
            MyBase.Delete()
            StandIn.Entities.Remove(Me)
        End Sub
        Public Overridable Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetPosition(AttachOffset)
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property
        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(value As Single)
                Rotation = New Vector3(Rotation.X, Rotation.Y, ((value Mod 360) + 360) Mod 360)
            End Set
        End Property
        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(value As Vector3)
                Rotation = Helper.DirectionToRotation(value, 0)
            End Set
        End Property
        Public Property Speed As Single
            Get
                Return Velocity.Length
            End Get
            Set(value As Single)
                Velocity = Direction * value
            End Set
        End Property
        ''' <summary>A point given in the entity's own axes (X right, Y front, Z up) in the world.</summary>
        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Dim h = Helper.DegreeToRadian(Heading)
            Dim c = CSng(System.Math.Cos(h)), s = CSng(System.Math.Sin(h))
            Return Position + New Vector3(offset.X * c - offset.Y * s, offset.X * s + offset.Y * c, offset.Z)
        End Function
        Public Sub ApplyForce(direction As Vector3)
            ApplyForce(direction, Vector3.Zero)
        End Sub
        Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
            If Not FreezePosition Then Velocity += direction
        End Sub
        Public Sub ApplyForceRelative(direction As Vector3)
            ApplyForce(GetOffsetPosition(direction) - Position)
        End Sub
        Public Sub Detach()
            If AttachedTo IsNot Nothing Then pos = Position
            AttachedTo = Nothing
        End Sub
        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return AttachedTo IsNot Nothing
            End Get
        End Property
        Public Sub AttachToVehicle(v As Vehicle, offset As Vector3, rotation As Vector3)
            AttachedTo = v : AttachOffset = offset : AttachRotation = rotation
        End Sub
        Public Sub NoLongerNeeded()
            isRequiredForMission = False
        End Sub
        ''' <summary>A collision recorded since SET_OBJECT_RECORDS_COLLISIONS last turned recording off.</summary>
        Public HasCollided As Boolean
        ''' <summary>Set by SET_OBJECT_RECORDS_COLLISIONS: HAS_OBJECT_COLLIDED_WITH_ANYTHING answers only while on.</summary>
        Public RecordsCollisions As Boolean
    End Class

    Public Class Ped
        Inherits Entity
        Public PedType As PedType = PedType.CivMale
        Public ReadOnly Task As PedTasks
        Public ReadOnly Weapons As WeaponCollection
        Public ReadOnly Animation As PedAnimation
        Public ReadOnly Euphoria As New Euphoria
        Public isRagdoll As Boolean
        Public PreventRagdoll As Boolean
        Public Sub ForceRagdoll(duration As Integer, tumble As Boolean)
            ' Duration and tumble are ignored here, and isRagdoll stays true until something sets
            ' it back. The game ragdolls the ped only for the given time.
            isRagdoll = True
        End Sub
        Public Sub New(m As Model, p As Vector3)
            MyBase.New(m, p)
            Health = 100
            Task = New PedTasks(Me)
            Weapons = New WeaponCollection()
            Animation = New PedAnimation()
        End Sub
        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                For Each e In StandIn.Entities
                    Dim v = TryCast(e, Vehicle)
                    If v IsNot Nothing AndAlso v.Seats.ContainsValue(Me) Then Return v
                Next
                Return Nothing
            End Get
        End Property
        Public Overrides Property Position As Vector3
            Get
                Dim v = CurrentVehicle
                If v IsNot Nothing Then Return v.Position
                Return MyBase.Position
            End Get
            Set(value As Vector3)
                Dim v = CurrentVehicle
                If v IsNot Nothing Then v.Position = value : Return ' as the game does: the car it sits in moves
                MyBase.Position = value
            End Set
        End Property
        Public Function isSittingInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
        Public Function isSittingInVehicle(v As Vehicle) As Boolean
            Return v IsNot Nothing AndAlso CurrentVehicle = v
        End Function
        Public Sub WarpIntoVehicle(v As Vehicle, seat As VehicleSeat)
            Dim old = CurrentVehicle
            If old IsNot Nothing Then old.Seats.Remove(old.SeatOf(Me))
            v.Seats(seat) = Me
        End Sub
        Public ReadOnly Property isWarpingToCar As Boolean
            Get
                Return False
            End Get
        End Property
        Public Function GetControllingPlayer() As Player
            If Me = Game.LocalPlayer.Character Then Return Game.LocalPlayer
            Return Nothing
        End Function
        Public Function AttachBlip() As Blip
            ' The blip's Position is fixed at where the ped stands now. In the game, a blip
            ' attached to a ped follows it.
            Dim b As New Blip(Position)
            b.Entity = Me
            Return b
        End Function
        Public Sub Die()
            Health = 0
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity
        Friend ReadOnly Seats As New Dictionary(Of VehicleSeat, Ped)
        Public EngineRunning As Boolean
        Public CanTiresBurst As Boolean = True
        Public EngineHealth As Single = 1000
        Public PetrolTankHealth As Single = 1000
        Public Name As String
        Public Sub New(m As Model, p As Vector3)
            MyBase.New(m, p)
            Name = m.ToString()
        End Sub
        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim p As Ped = Nothing
            If Seats.TryGetValue(seat, p) AndAlso p.Exists() Then Return p
            Return Nothing
        End Function
        Friend Function SeatOf(p As Ped) As VehicleSeat
            For Each kv In Seats
                If kv.Value = p Then Return kv.Key
            Next
            Return VehicleSeat.None
        End Function
        Public Function CreatePedOnSeat(seat As VehicleSeat, m As Model) As Ped
            Dim p As New Ped(m, Position)
            Seats(seat) = p
            Return p
        End Function
        Public ReadOnly Property isOnAllWheels As Boolean
            Get
                Return Position.Z - StandIn.GroundZ < 1.5
            End Get
        End Property
        Public ReadOnly Property isUpsideDown As Boolean
            Get
                Return System.Math.Abs(Rotation.Y) > 90
            End Get
        End Property
        Public Sub PlaceOnGroundProperly()
            Position = Position.ToGround()
            Rotation = New Vector3(0, 0, Rotation.Z)
        End Sub
        Public Sub Repair()
            Health = 1000 : EngineHealth = 1000 : PetrolTankHealth = 1000
        End Sub
        Public Sub Explode()
            ' Only the health values change here: nothing is added to StandIn.Explosions and
            ' nothing nearby is touched. The game actually blows the vehicle up.
            Health = 0 : EngineHealth = -1000
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity
        Public Sub New(m As Model, p As Vector3)
            MyBase.New(m, p)
        End Sub
    End Class

    Public Class Blip
        Inherits Base.HandleObject
        Public Position As Vector3
        Public Entity As Entity
        Public Icon As BlipIcon
        Public Color As BlipColor
        Public Display As BlipDisplay = BlipDisplay.ArrowAndMap
        Public Name As String
        Public Scale As Single = 1
        Public Sub New(p As Vector3)
            Position = p
            StandIn.Blips.Add(Me)
        End Sub
        Public Overrides Sub Delete()
            MyBase.Delete()
            StandIn.Blips.Remove(Me)
        End Sub
    End Class

    Public Class Camera
        Inherits Base.HandleObject
        Public Position As Vector3
        Public Rotation As Vector3
        Public FOV As Single = 45
        Public Sub New()
        End Sub
        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(value As Vector3)
                Rotation = Helper.DirectionToRotation(value, 0)
            End Set
        End Property
        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(value As Single)
                Rotation = New Vector3(Rotation.X, Rotation.Y, value)
            End Set
        End Property
        Public ReadOnly Property isActive As Boolean
            Get
                Return StandIn.ActiveCamera Is Me
            End Get
        End Property
        Public Sub Activate()
            StandIn.ActiveCamera = Me
        End Sub
        Public Sub Deactivate()
            If StandIn.ActiveCamera Is Me Then StandIn.ActiveCamera = Nothing
        End Sub
        Public Overrides Sub Delete()
            Deactivate()
            MyBase.Delete()
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Character As Ped
        Public WantedLevel As Integer
        Public Sub New(character As Ped)
            Me.Character = character
        End Sub
    End Class

    ''' <summary>A model, by hash; the stand-in hashes a name the way the game does (Jenkins one-at-a-time, lower case).</summary>
    Public Structure Model
        Public Hash As Integer
        Private name As String
        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub
        Public Sub New(name As String)
            Me.name = name
            Hash = HashName(name)
        End Sub
        Public Shared Function HashName(s As String) As Integer
            Dim h As UInteger = 0
            For Each c In s.ToLowerInvariant()
                h = CUInt((CULng(h) + CULng(AscW(c))) And &HFFFFFFFFUL)
                h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                h = h Xor (h >> 6)
            Next
            h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
            h = h Xor (h >> 11)
            h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
            Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
        End Function
        ''' <summary>Size of the model's box: the stand-in gives every model a car's 2 x 5 x 1.5.</summary>
        Public Function GetDimensions() As Vector3
            Return New Vector3(2, 5, 1.5F)
        End Function
        Public Shared Widening Operator CType(s As String) As Model
            Return New Model(s)
        End Operator
        Public Shared Widening Operator CType(h As Integer) As Model
            Return New Model(h)
        End Operator
        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return a.Hash = b.Hash
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return a.Hash <> b.Hash
        End Operator
        Public Overrides Function ToString() As String
            Return If(name, Hash.ToString())
        End Function
    End Structure

    Public Class PedTasks
        Private ReadOnly ped As Ped
        Public AlwaysKeepTask As Boolean
        ''' <summary>The task last given, as text (the stand-in does not carry tasks out).</summary>
        Public Current As String = ""
        Public Sub New(p As Ped)
            ped = p
        End Sub
        Public Sub ClearAll()
            Current = ""
        End Sub
        Public Sub ClearAllImmediately()
            Dim v = ped.CurrentVehicle
            If v IsNot Nothing Then
                Dim p = v.Position
                v.Seats.Remove(v.SeatOf(ped))
                ped.Position = p
            End If
            Current = ""
        End Sub
        Public Sub ClearSecondary()
        End Sub
        Public Sub WarpIntoVehicle(v As Vehicle, seat As VehicleSeat)
            ped.WarpIntoVehicle(v, seat)
        End Sub
        Public Sub CruiseWithVehicle(v As Vehicle, speed As Single, obeyTrafficLaws As Boolean)
            Current = "CruiseWithVehicle"
        End Sub
        Public Sub RunTo(p As Vector3)
            Current = "RunTo"
        End Sub
        Public Sub FleeFromChar(p As Ped)
            Current = "FleeFromChar"
        End Sub
    End Class

    Public Class PedAnimation
        Private playing As New HashSet(Of String)
        Public Sub Play(animSet As AnimationSet, name As String, speed As Single, flags As AnimationFlags)
            playing.Add(animSet.Name & "/" & name)
        End Sub
        Public Sub Play(animSet As AnimationSet, name As String, speed As Single)
            Play(animSet, name, speed, AnimationFlags.None)
        End Sub
        Public Function isPlaying(animSet As AnimationSet, name As String) As Boolean
            Return playing.Contains(animSet.Name & "/" & name)
        End Function
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Shared Widening Operator CType(s As String) As AnimationSet
            Return New AnimationSet(s)
        End Operator
    End Class

    Public Class Euphoria
        Public ReadOnly BodyBalance As New EuphoriaMessage
    End Class
    Public Class EuphoriaMessage
        ''' <summary>
        ''' Empty here. The script hook sends this balance behaviour to the ped for the given
        ''' duration.
        ''' </summary>
        Public Sub Start(duration As Integer)
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly slots As New Dictionary(Of Weapon, value.Weapon)
        Public CurrentType As Weapon = Weapon.Unarmed
        Default Public ReadOnly Property Item(w As Weapon) As value.Weapon
            Get
                If Not slots.ContainsKey(w) Then slots(w) = New value.Weapon(Me, w)
                Return slots(w)
            End Get
        End Property
        Public ReadOnly Property Current As value.Weapon
            Get
                Return Item(CurrentType)
            End Get
        End Property
    End Class
End Namespace

Namespace GTA.value
    Public Class Weapon
        Private ReadOnly owner As WeaponCollection
        Public ReadOnly Type As GTA.Weapon
        Public Ammo As Integer
        Public Sub New(o As WeaponCollection, t As GTA.Weapon)
            owner = o : Type = t
        End Sub
        Public Sub [Select]()
            owner.CurrentType = Type
        End Sub
        Public Shared Widening Operator CType(w As Weapon) As GTA.Weapon
            Return w.Type
        End Operator
        Public Shared Widening Operator CType(w As Weapon) As Integer
            Return w.Type
        End Operator
    End Class
End Namespace
