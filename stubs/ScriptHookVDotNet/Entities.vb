' Stand-in for the game's scripting host API: the entities of the in-memory world.
' State only: positions, rotations, velocities, health and flags are kept as set; there is no
' physics and no AI. Tasks and weapons given to a ped are recorded as its state.

Imports GTA.Math
Imports GTA.Native

Namespace GTA

    Public MustInherit Class Entity

        Private ReadOnly _handle As Integer
        Friend _model As Model
        Private _position As Vector3
        Private _rotation As Vector3
        Private _velocity As Vector3
        Private _deleted As Boolean

        Friend Health_ As Integer = 200
        Friend MaxHealth_ As Integer = 200
        Friend Visible As Boolean = True
        Friend Frozen As Boolean
        Friend Invincible As Boolean
        Friend Persistent As Boolean = True
        Friend AlphaValue As Integer = 255
        Friend MaxSpeedValue As Single = -1.0F
        Friend AttachedTo As Entity
        Friend AttachBone As Integer
        Friend AttachOffset As Vector3
        Friend AttachRotation As Vector3

        Friend Sub New(model As Model, position As Vector3)
            _handle = StandIn.NewHandle()
            _model = model
            _position = position
            StandIn.Entities.Add(Me)
        End Sub

        Friend MustOverride ReadOnly Property Kind As String

        Public ReadOnly Property Handle As Integer
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property Model As Model
            Get
                Return _model
            End Get
        End Property

        Public Function Exists() As Boolean
            Return Not _deleted
        End Function

        Public Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetInWorldCoords(AttachOffset)
                Return _position
            End Get
            Set(value As Vector3)
                If AttachedTo IsNot Nothing Then Return
                _position = value
            End Set
        End Property

        Public Property Rotation As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.Rotation + AttachRotation
                Return _rotation
            End Get
            Set(value As Vector3)
                _rotation = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                Dim h As Single = Rotation.Z Mod 360.0F
                Return If(h < 0.0F, h + 360.0F, h)
            End Get
            Set(value As Single)
                _rotation.Z = value
            End Set
        End Property

        Public Property Velocity As Vector3
            Get
                Return _velocity
            End Get
            Set(value As Vector3)
                If Frozen Then Return
                _velocity = value
            End Set
        End Property

        Public Property Health As Integer
            Get
                Return Health_
            End Get
            Set(value As Integer)
                Health_ = value
            End Set
        End Property

        Public Property MaxHealth As Integer
            Get
                Return MaxHealth_
            End Get
            Set(value As Integer)
                MaxHealth_ = value
            End Set
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Health_ <= 0
            End Get
        End Property

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Not IsDead
            End Get
        End Property

        Public Property IsVisible As Boolean
            Get
                Return Visible
            End Get
            Set(value As Boolean)
                Visible = value
            End Set
        End Property

        Public Property FreezePosition As Boolean
            Get
                Return Frozen
            End Get
            Set(value As Boolean)
                Frozen = value
                If value Then _velocity = Vector3.Zero
            End Set
        End Property

        Public Property IsInvincible As Boolean
            Get
                Return Invincible
            End Get
            Set(value As Boolean)
                Invincible = value
            End Set
        End Property

        Public Property Alpha As Integer
            Get
                Return AlphaValue
            End Get
            Set(value As Integer)
                AlphaValue = value
            End Set
        End Property

        Public Sub ResetAlpha()
            AlphaValue = 255
        End Sub

        Public Property MaxSpeed As Single
            Get
                Return MaxSpeedValue
            End Get
            Set(value As Single)
                MaxSpeedValue = value
            End Set
        End Property

        Public ReadOnly Property IsInWater As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsInAir As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsOnFire As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>On screen: visible and in front of the camera that renders.</summary>
        Public ReadOnly Property IsOnScreen As Boolean
            Get
                If Not Visible OrElse _deleted Then Return False
                Dim camPos As Vector3 = If(StandIn.Rendering Is Nothing, GameplayCamera.Position, StandIn.Rendering.Position)
                Dim camDir As Vector3 = If(StandIn.Rendering Is Nothing, GameplayCamera.Direction, StandIn.Rendering.Direction)
                Dim d As Vector3 = Position - camPos
                Return d.X * camDir.X + d.Y * camDir.Y + d.Z * camDir.Z >= 0.0F
            End Get
        End Property

        Public Sub ApplyForce(direction As Vector3)
            ApplyForce(direction, Vector3.Zero)
        End Sub

        Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
            If Frozen Then Return
            _velocity = _velocity + direction
        End Sub

        ''' <summary>A point given relative to the entity (X right, Y front, Z up), in world coordinates.</summary>
        Public Function GetOffsetInWorldCoords(offset As Vector3) As Vector3
            Dim a As Double = Heading * System.Math.PI / 180.0
            Dim c As Single = CSng(System.Math.Cos(a))
            Dim s As Single = CSng(System.Math.Sin(a))
            Return Position + New Vector3(offset.X * c - offset.Y * s, offset.X * s + offset.Y * c, offset.Z)
        End Function

        Public Function GetOffsetFromWorldCoords(worldCoords As Vector3) As Vector3
            Dim a As Double = Heading * System.Math.PI / 180.0
            Dim c As Single = CSng(System.Math.Cos(a))
            Dim s As Single = CSng(System.Math.Sin(a))
            Dim d As Vector3 = worldCoords - Position
            Return New Vector3(d.X * c + d.Y * s, -d.X * s + d.Y * c, d.Z)
        End Function

        Public Sub AttachTo(entity As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
            If entity Is Nothing OrElse entity Is Me Then Return
            _position = Me.Position
            AttachedTo = entity
            AttachBone = boneIndex
            AttachOffset = position
            AttachRotation = rotation
        End Sub

        Public Sub Detach()
            DetachFrom()
        End Sub

        Friend Sub DetachFrom()
            If AttachedTo Is Nothing Then Return
            Dim p As Vector3 = Position
            Dim r As Vector3 = Rotation
            AttachedTo = Nothing
            _position = p
            _rotation = r
        End Sub

        Public Function IsAttached() As Boolean
            Return AttachedTo IsNot Nothing
        End Function

        Public Function IsAttachedTo(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso AttachedTo Is entity
        End Function

        ''' <summary>Touching: attached to each other, or closer than a metre.</summary>
        Public Function IsTouching(entity As Entity) As Boolean
            If entity Is Nothing OrElse entity Is Me OrElse Not entity.Exists() OrElse _deleted Then Return False
            If AttachedTo Is entity OrElse entity.AttachedTo Is Me Then Return True
            Return Position.DistanceTo(entity.Position) < 1.0F
        End Function

        ''' <summary>The stand-in has no skeletons: every bone name is the root bone, index 0.</summary>
        Public Function GetBoneIndex(boneName As String) As Integer
            Return 0
        End Function

        Public Sub Delete()
            If _deleted Then Return
            _deleted = True
            StandIn.Remove(Me)
        End Sub

        Public Sub MarkAsNoLongerNeeded()
            Persistent = False
        End Sub

        Public Function AddBlip() As Blip
            Return New Blip(Me, Position)
        End Function

        Public Shared Operator =(left As Entity, right As Entity) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return left Is right
            Return left.Handle = right.Handle
        End Operator

        Public Shared Operator <>(left As Entity, right As Entity) As Boolean
            Return Not left = right
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Entity AndAlso DirectCast(obj, Entity).Handle = Handle
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function

        Friend Overridable Function Describe() As String
            Dim flags As New List(Of String)()
            If Not Visible Then flags.Add("invisible")
            If Frozen Then flags.Add("frozen")
            If Invincible Then flags.Add("invincible")
            If Not Persistent Then flags.Add("no longer needed")
            If AlphaValue <> 255 Then flags.Add("alpha " & AlphaValue)
            If IsDead Then flags.Add("dead")
            If AttachedTo IsNot Nothing Then flags.Add("attached to #" & AttachedTo.Handle & " bone " & AttachBone & " offset " & AttachOffset.ToString())
            If _velocity <> Vector3.Zero Then flags.Add("velocity " & _velocity.ToString())
            Return String.Format("{0} #{1} model {2} at {3} heading {4:0.#} health {5}/{6}{7}", Kind, Handle, Model.ToString(), Position.ToString(), Heading, Health_, MaxHealth_, If(flags.Count = 0, "", " [" & String.Join(", ", flags) & "]"))
        End Function

        Public Overrides Function ToString() As String
            Return Kind & " #" & Handle
        End Function

    End Class

    Public Class Ped
        Inherits Entity

        Private ReadOnly _tasks As Tasks
        Private ReadOnly _weapons As WeaponCollection

        Friend InVehicle As Vehicle
        Friend Seat As VehicleSeat = VehicleSeat.None
        Friend Ragdoll As Boolean
        Friend Settings As New Dictionary(Of String, Object)()

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position)
            _tasks = New Tasks(Me)
            _weapons = New WeaponCollection(Me)
            StandIn.ModelKinds(model.Hash) = "ped"
        End Sub

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "Ped"
            End Get
        End Property

        Private Sub SetFlag(name As String, value As Object)
            Settings(name) = value
        End Sub

        Public ReadOnly Property Task As Tasks
            Get
                Return _tasks
            End Get
        End Property

        Public ReadOnly Property Weapons As WeaponCollection
            Get
                Return _weapons
            End Get
        End Property

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                If InVehicle IsNot Nothing AndAlso Not InVehicle.Exists() Then InVehicle = Nothing
                Return InVehicle
            End Get
        End Property

        Public Function IsInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Public ReadOnly Property SeatIndex As VehicleSeat
            Get
                Return If(CurrentVehicle Is Nothing, VehicleSeat.None, Seat)
            End Get
        End Property

        Public ReadOnly Property IsRagdoll As Boolean
            Get
                Return Ragdoll
            End Get
        End Property

        Public Property CanRagdoll As Boolean
            Get
                Return CBool(If(Settings.ContainsKey("can ragdoll"), Settings("can ragdoll"), True))
            End Get
            Set(value As Boolean)
                SetFlag("can ragdoll", value)
            End Set
        End Property

        Public Property BlockPermanentEvents As Boolean
            Get
                Return Settings.ContainsKey("block permanent events") AndAlso CBool(Settings("block permanent events"))
            End Get
            Set(value As Boolean)
                SetFlag("block permanent events", value)
            End Set
        End Property

        Public Property CanWrithe As Boolean
            Get
                Return CBool(If(Settings.ContainsKey("can writhe"), Settings("can writhe"), True))
            End Get
            Set(value As Boolean)
                SetFlag("can writhe", value)
            End Set
        End Property

        Public Property AlwaysKeepTask As Boolean
            Get
                Return Settings.ContainsKey("always keep task") AndAlso CBool(Settings("always keep task"))
            End Get
            Set(value As Boolean)
                SetFlag("always keep task", value)
            End Set
        End Property

        Public Property AlwaysDiesOnLowHealth As Boolean
            Get
                Return CBool(If(Settings.ContainsKey("always dies on low health"), Settings("always dies on low health"), True))
            End Get
            Set(value As Boolean)
                SetFlag("always dies on low health", value)
            End Set
        End Property

        Public Property CanSufferCriticalHits As Boolean
            Get
                Return CBool(If(Settings.ContainsKey("can suffer critical hits"), Settings("can suffer critical hits"), True))
            End Get
            Set(value As Boolean)
                SetFlag("can suffer critical hits", value)
            End Set
        End Property

        Public Property Accuracy As Integer
            Get
                Return CInt(If(Settings.ContainsKey("accuracy"), Settings("accuracy"), 50))
            End Get
            Set(value As Integer)
                SetFlag("accuracy", value)
            End Set
        End Property

        Public Property Armor As Integer
            Get
                Return CInt(If(Settings.ContainsKey("armor"), Settings("armor"), 0))
            End Get
            Set(value As Integer)
                SetFlag("armor", value)
            End Set
        End Property

        Public ReadOnly Property IsHuman As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property IsGettingUp As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsVaulting As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsClimbing As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsFalling As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsGettingIntoAVehicle As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function IsInCombatAgainst(target As Ped) As Boolean
            Return target IsNot Nothing AndAlso _tasks.FightTarget Is target
        End Function

        ''' <summary>No skeletons in the stand-in: a bone's index is its number, its position the ped's.</summary>
        Public Overloads Function GetBoneIndex(bone As Bone) As Integer
            Return CInt(bone)
        End Function

        Public Function GetBoneCoord(bone As Bone) As Vector3
            Return Position
        End Function

        Public Sub Kill()
            Health_ = 0
        End Sub

        Public Sub RemoveHelmet(instantly As Boolean)
            SetFlag("helmet", False)
        End Sub

        Public Sub ClearBloodDamage()
            SetFlag("blood damage", False)
        End Sub

        Public Sub SetDefaultClothes()
            SetFlag("clothes", "default")
        End Sub

        Friend Overrides Function Describe() As String
            Dim s As String = MyBase.Describe()
            If CurrentVehicle IsNot Nothing Then s &= " in vehicle #" & CurrentVehicle.Handle & " seat " & Seat.ToString()
            If _tasks.Current <> "" Then s &= " task " & _tasks.Current
            If _weapons.Owned.Count > 0 Then s &= " weapons " & String.Join(",", _weapons.Owned.Keys.Select(Function(w) w.ToString())) & " current " & _weapons.Current.Hash.ToString() & " (" & _weapons.Current.Ammo & " ammo)"
            If Settings.Count > 0 Then s &= " {" & String.Join(", ", Settings.Select(Function(kv) kv.Key & "=" & StandIn.Describe(kv.Value))) & "}"
            Return s
        End Function

    End Class

    Public Class Vehicle
        Inherits Entity

        Friend Settings As New Dictionary(Of String, Object)()
        Friend ReadOnly Smashed As New List(Of VehicleWindow)()
        Friend ReadOnly Broken As New List(Of VehicleDoor)()

        Friend Sub New(model As Model, position As Vector3, heading As Single)
            MyBase.New(model, position)
            Me.Heading = heading
            Health_ = 1000
            MaxHealth_ = 1000
            Settings("petrol tank health") = 1000.0F
            Settings("engine health") = 1000.0F
            StandIn.ModelKinds(model.Hash) = "vehicle"
        End Sub

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "Vehicle"
            End Get
        End Property

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            For Each e As Entity In StandIn.Entities
                Dim p As Ped = TryCast(e, Ped)
                If p IsNot Nothing AndAlso p.InVehicle Is Me AndAlso (seat = VehicleSeat.Any OrElse p.Seat = seat) Then Return p
            Next
            Return Nothing
        End Function

        Public Property PetrolTankHealth As Single
            Get
                Return CSng(Settings("petrol tank health"))
            End Get
            Set(value As Single)
                Settings("petrol tank health") = value
            End Set
        End Property

        Public Property EngineHealth As Single
            Get
                Return CSng(Settings("engine health"))
            End Get
            Set(value As Single)
                Settings("engine health") = value
            End Set
        End Property

        Public Property Livery As Integer
            Get
                Return CInt(If(Settings.ContainsKey("livery"), Settings("livery"), -1))
            End Get
            Set(value As Integer)
                Settings("livery") = value
            End Set
        End Property

        Public Property CustomPrimaryColor As System.Drawing.Color
            Get
                Return CType(If(Settings.ContainsKey("custom primary color"), Settings("custom primary color"), System.Drawing.Color.Black), System.Drawing.Color)
            End Get
            Set(value As System.Drawing.Color)
                Settings("custom primary color") = value
            End Set
        End Property

        Public Property CustomSecondaryColor As System.Drawing.Color
            Get
                Return CType(If(Settings.ContainsKey("custom secondary color"), Settings("custom secondary color"), System.Drawing.Color.Black), System.Drawing.Color)
            End Get
            Set(value As System.Drawing.Color)
                Settings("custom secondary color") = value
            End Set
        End Property

        Public Property PrimaryColor As VehicleColor
            Get
                Return CType(If(Settings.ContainsKey("primary color"), Settings("primary color"), VehicleColor.Black), VehicleColor)
            End Get
            Set(value As VehicleColor)
                Settings("primary color") = value
            End Set
        End Property

        Public Property SecondaryColor As VehicleColor
            Get
                Return CType(If(Settings.ContainsKey("secondary color"), Settings("secondary color"), VehicleColor.Black), VehicleColor)
            End Get
            Set(value As VehicleColor)
                Settings("secondary color") = value
            End Set
        End Property

        Public Property EngineRunning As Boolean
            Get
                Return Settings.ContainsKey("engine running") AndAlso CBool(Settings("engine running"))
            End Get
            Set(value As Boolean)
                Settings("engine running") = value
            End Set
        End Property

        Public Function PlaceOnGround() As Boolean
            Dim p As Vector3 = Position
            p.Z = 0.0F
            Position = p
            Return True
        End Function

        Public Function PlaceOnNextStreet() As Boolean
            Position = World.GetNextPositionOnStreet(Position)
            Return True
        End Function

        Public Sub SmashWindow(window As VehicleWindow)
            If Not Smashed.Contains(window) Then Smashed.Add(window)
        End Sub

        Public Sub BreakDoor(door As VehicleDoor)
            If Not Broken.Contains(door) Then Broken.Add(door)
        End Sub

        Friend Overrides Function Describe() As String
            Dim s As String = MyBase.Describe()
            s &= " {" & String.Join(", ", Settings.Select(Function(kv) kv.Key & "=" & StandIn.Describe(kv.Value))) & "}"
            If Smashed.Count > 0 Then s &= " smashed " & String.Join(",", Smashed)
            If Broken.Count > 0 Then s &= " broken " & String.Join(",", Broken)
            Return s
        End Function

    End Class

    Public Class Prop
        Inherits Entity

        Friend ReadOnly Dynamic As Boolean

        Friend Sub New(model As Model, position As Vector3, dynamic As Boolean)
            MyBase.New(model, position)
            Me.Dynamic = dynamic
            Health_ = 1000
            MaxHealth_ = 1000
            If Not StandIn.ModelKinds.ContainsKey(model.Hash) Then StandIn.ModelKinds(model.Hash) = "prop"
        End Sub

        Friend Overrides ReadOnly Property Kind As String
            Get
                Return "Prop"
            End Get
        End Property

    End Class

    Public NotInheritable Class Player

        Private ReadOnly _character As Ped
        Friend Wanted As Integer

        Friend Sub New(character As Ped)
            _character = character
        End Sub

        Public ReadOnly Property Character As Ped
            Get
                Return _character
            End Get
        End Property

        Public ReadOnly Property WantedLevel As Integer
            Get
                Return Wanted
            End Get
        End Property

    End Class

    ''' <summary>The tasks given to a ped, recorded as its current task.</summary>
    Public NotInheritable Class Tasks

        Private ReadOnly _ped As Ped
        Friend Current As String = ""
        Friend FightTarget As Ped

        Friend Sub New(ped As Ped)
            _ped = ped
        End Sub

        Private Sub Assign(task As String)
            Current = task
            FightTarget = Nothing
        End Sub

        Public Sub ClearAll()
            Assign("")
            StandIn.StopClips(_ped)
        End Sub

        Public Sub ClearAllImmediately()
            Assign("")
            StandIn.StopClips(_ped)
            _ped.Ragdoll = False
        End Sub

        Public Sub ClearAnimation(animDict As String, animName As String)
            If Current = "PlayAnimation " & animDict & "/" & animName Then Assign("")
            StandIn.StopClips(_ped, animDict, animName)
        End Sub

        Public Sub RunTo(position As Vector3)
            Assign("RunTo " & position.ToString())
        End Sub

        Public Sub TurnTo(position As Vector3)
            Assign("TurnTo " & position.ToString())
        End Sub

        Public Sub Wait(duration As Integer)
            Assign("Wait " & duration & " ms")
        End Sub

        Public Sub CruiseWithVehicle(vehicle As Vehicle, speed As Single, drivingStyle As Integer)
            Assign("CruiseWithVehicle #" & If(vehicle Is Nothing, "none", vehicle.Handle.ToString()) & " speed " & speed & " style " & drivingStyle)
        End Sub

        Public Sub FightAgainst(target As Ped, duration As Integer)
            Assign("FightAgainst #" & If(target Is Nothing, "none", target.Handle.ToString()) & " for " & duration & " ms")
            FightTarget = target
        End Sub

    End Class

    ''' <summary>The weapons a ped holds.</summary>
    Public NotInheritable Class WeaponCollection

        Private ReadOnly _ped As Ped
        Friend ReadOnly Owned As New Dictionary(Of WeaponHash, Weapon)()
        Private _current As Weapon

        Friend Sub New(ped As Ped)
            _ped = ped
        End Sub

        Public ReadOnly Property Current As Weapon
            Get
                If _current Is Nothing Then _current = New Weapon(WeaponHash.Unarmed, 0)
                Return _current
            End Get
        End Property

        Default Public ReadOnly Property Item(hash As WeaponHash) As Weapon
            Get
                Dim w As Weapon = Nothing
                If Owned.TryGetValue(hash, w) Then Return w
                Return Nothing
            End Get
        End Property

        Public Function Give(hash As WeaponHash, ammoCount As Integer, equipNow As Boolean, isAmmoLoaded As Boolean) As Weapon
            Dim w As Weapon = Nothing
            If Owned.TryGetValue(hash, w) Then
                w.Ammo += ammoCount
            Else
                w = New Weapon(hash, ammoCount)
                Owned(hash) = w
            End If
            If equipNow Then _current = w
            Return w
        End Function

        Public Function [Select](hash As WeaponHash) As Boolean
            Dim w As Weapon = Nothing
            If Not Owned.TryGetValue(hash, w) Then Return False
            _current = w
            Return True
        End Function

        Public Function [Select](weapon As Weapon) As Boolean
            If weapon Is Nothing Then Return False
            Return [Select](weapon.Hash)
        End Function

    End Class

    Public NotInheritable Class Weapon

        Private ReadOnly _hash As WeaponHash
        Private _ammo As Integer
        Private _ammoInClip As Integer

        Friend Sub New(hash As WeaponHash, ammo As Integer)
            _hash = hash
            _ammo = ammo
        End Sub

        Public Property Ammo As Integer
            Get
                Return _ammo
            End Get
            Set(value As Integer)
                _ammo = value
                If _ammoInClip > value Then _ammoInClip = value
            End Set
        End Property

        ''' <summary>The stand-in keeps no clip sizes: the clip holds what it is given, at most the ammunition.</summary>
        Public Property AmmoInClip As Integer
            Get
                Return _ammoInClip
            End Get
            Set(value As Integer)
                _ammoInClip = System.Math.Min(value, _ammo)
            End Set
        End Property

        Public ReadOnly Property Hash As WeaponHash
            Get
                Return _hash
            End Get
        End Property

        ''' <summary>The stand-in keeps no weapon table: every weapon's group is unknown.</summary>
        Public ReadOnly Property Group As WeaponGroup
            Get
                Return WeaponGroup.Unknown
            End Get
        End Property

        Public ReadOnly Property Model As Model
            Get
                Return New Model(BitConverter.ToInt32(BitConverter.GetBytes(CUInt(_hash)), 0))
            End Get
        End Property

    End Class

End Namespace
