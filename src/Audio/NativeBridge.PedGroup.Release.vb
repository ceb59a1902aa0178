' Turns a spawned ped group back over to the game and supplies two timed helpers around it, with
' thin static wrappers that cast Object arguments to GTA entity, blip, task and weapon types.
' PedGroup.Run removes the group's blip, then picks a last task from a numeric code: a helicopter
' mission or street cruise for codes 2 and 3, a weapon hand-off for 1 and 4. After that it
' releases the vehicle, the driver and every member. PedWatcher registers itself in
' NativeBridge._doorRecords, and once its delay has passed a Tick re-arms and redirects its ped,
' then unregisters it. RagdollHold registers in NativeBridge._cameraRecords with its start time
' already pushed back by its timeout.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class PedGroup

        ''' <summary>
        ''' Shared by every PedGroup; HasNoActiveInstance and GetActiveInstance read it, and the
        ''' class's shown members never assign it.
        ''' </summary>
        Private Shared ActiveInstance As Object

        ''' <summary>
        ''' The code in o is parsed with CDbl, so "2" and "2.0" both select the same case. A string
        ''' that is not numeric raises an exception here, because only the blip and release steps
        ''' are wrapped in Try. Codes other than 1 to 4 skip straight to the release step.
        ''' </summary>
        Public Sub Run(o As String)
            ' Exceptions from the blip check or removal are swallowed, so a stale or Nothing blip
            ' never stops the task and release steps below.
            Try
                If [Function].Call(Of Boolean)(Hash.DOES_BLIP_EXIST, New InputArgument() {ToBlipArg(Blip)}) Then
                    RemoveBlip(Blip)
                End If
            Catch ex As Exception
            End Try

            Select Case CDbl(o)
                ' The ped is checked before the vehicle, so an invalid driver gets no task even
                ' when the vehicle still exists.
                Case 2, 3
                    If NativeBridge.IsEntityValid(Pedestrian) Then
                        If IsEntityValid(Vehicle) Then
                            Dim vehicleModel As Model = GetModel(Vehicle)
                            If vehicleModel.IsHelicopter Then
                                Dim je As Vector3 = GetPosition(Pedestrian)
                                ' Vector3.Around moves the point 200 units in a random horizontal
                                ' direction, giving the helicopter a target away from the ped's
                                ' current spot.
                                Dim ki As Vector3 = je.Around(200.0F)
                                ' The target coordinates go in as ki.X, ki.Y and ki.Z. The other
                                ' arguments are fixed and are mixed between raw literals and the
                                ' To*Arg wrappers.
                                CallNative(Hash.TASK_HELI_MISSION, New InputArgument() {ToPedArg(Pedestrian), ToVehicleArg(Vehicle), 0, ToIntArg(0), ki.X, ki.Y, ToFloatArg(ki.Z), 4, ToDoubleArg(1.0), -1.0, -1.0, ToIntArg(10), ToIntArg(10), 5.0, ToIntArg(0)})
                            Else
                                ' The cruise runs through the ped's task object at speed 80 with a
                                ' fixed driving-style value.
                                StartCruise(GetTask(Pedestrian), Vehicle, 80.0F, 1074528293)
                            End If
                        End If
                    End If
                Case 1, 4
                    ' This case is chosen for any code that parses to 1 or 4. For example "4"
                    ' gives 4.0, which matches here, and nothing here checks whether Vehicle or
                    ' Gunner is valid.
                    GiveWeaponToPed(Vehicle, Gunner, WeaponHash.AdvancedRifle)
            End Select

            ' If releasing Vehicle or Pedestrian throws, the outer Catch skips every release after
            ' it. Each member has its own Try, so one failing member does not stop the others.
            Try
                ReleaseEntity(Vehicle)
                ReleaseEntity(Pedestrian)
                For Each member As GTA.Ped In Members
                    Try
                        ReleaseEntity(member)
                    Catch memberError As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End Sub

        Friend Shared Sub Initialize()
            k.Engine.Initialize()
        End Sub

        Friend Shared Function GetNow() As DateTime
            Return Now
        End Function

        ''' <summary>
        ''' The vehicle comes back typed as Object, so callers pass it through the other wrappers,
        ''' which cast it back.
        ''' </summary>
        Friend Shared Function SpawnVehicle(vehicleModel As Model, position As Vector3) As Object
            Return World.CreateVehicle(vehicleModel, position)
        End Function

        ''' <summary>
        ''' Script.Wait yields the running script for the given milliseconds before it resumes.
        ''' </summary>
        Friend Shared Sub Pause6(milliseconds As Integer)
            Script.Wait(milliseconds)
        End Sub

        Friend Shared Function IsEntityValid(o As Object) As Boolean
            Return NativeBridge.IsEntityValid(o)
        End Function

        ''' <summary>
        ''' Multiplies every component by factor; for example (1, 2, 3) with factor 2 gives (2, 4,
        ''' 6).
        ''' </summary>
        Friend Shared Function ScaleVector(o As Vector3, factor As Single) As Vector3
            Return o * factor
        End Function

        Friend Shared Function AddVectors(o As Vector3, other As Vector3) As Vector3
            Return o + other
        End Function

        Friend Shared Function GetVectorCopy(o As Vector3) As Vector3
            Return NativeBridge.CopyVector(o)
        End Function

        Friend Shared Function GetWorldUp() As Vector3
            Return Vector3.WorldUp
        End Function

        ''' <summary>
        ''' The To*Arg wrappers return Object so that their results can sit inside New
        ''' InputArgument() array initializers alongside raw literals.
        ''' </summary>
        Friend Shared Function ToVehicleArg(o As Object) As Object
            Return CType(CType(o, GTA.Vehicle), InputArgument)
        End Function

        ''' <summary>
        ''' args must really be an InputArgument array; any other array type fails the CType cast
        ''' before the native runs.
        ''' </summary>
        Friend Shared Sub CallNative(nativeHash As Hash, args As Object)
            [Function].Call(nativeHash, CType(args, InputArgument()))
        End Sub

        ''' <summary>
        ''' Looks the integer up in Localization.StringTable and returns that entry.
        ''' </summary>
        Friend Shared Function GetHandleEntity(o As Integer) As Object
            Return Localization.StringTable.GetString(o)
        End Function

        Friend Shared Function GetPosition(o As Object) As Vector3
            Return CType(o, Entity).Position
        End Function

        Friend Shared Sub SetPosition(o As Object, position As Vector3)
            CType(o, Entity).Position = position
        End Sub

        Friend Shared Function GetEntityIndex(o As Object) As Integer
            Return NativeBridge.GetEntityValue(o)
        End Function

        Friend Shared Function ToIntArg(o As Integer) As Object
            Return CType(o, InputArgument)
        End Function

        Friend Shared Function ToBoolArg(o As Boolean) As Object
            Return CType(o, InputArgument)
        End Function

        Friend Shared Sub PlaceOnStreet(o As Object)
            Call CType(o, GTA.Vehicle).PlaceOnNextStreet()
        End Sub

        Friend Shared Function ToStringArg(o As Object) As Object
            Return CType(DirectCast(o, String), InputArgument)
        End Function

        Friend Shared Function ToPedArg(o As Object) As Object
            Return CType(CType(o, GTA.Ped), InputArgument)
        End Function

        Friend Shared Sub SetMaxHealth(o As Object, value As Integer)
            CType(o, GTA.Ped).MaxHealth = value
        End Sub

        Friend Shared Sub SetArmor(o As Object, value As Integer)
            CType(o, GTA.Ped).Armor = value
        End Sub

        Friend Shared Sub SetBlockPermanentEvents(o As Object, value As Boolean)
            CType(o, GTA.Ped).BlockPermanentEvents = value
        End Sub

        Friend Shared Function GetRandomInt() As Integer
            Return NativeBridge.GetPlayerHandle()
        End Function

        Friend Shared Function GetWeapons(o As Object) As Object
            Return CType(o, GTA.Ped).Weapons
        End Function

        Friend Shared Sub SetHealth(o As Object, value As Integer)
            CType(o, Entity).Health = value
        End Sub

        Friend Shared Function GiveWeapon(o As Object, weapon As WeaponHash, ammo As Integer, equipNow As Boolean, isAmmoLoaded As Boolean) As Object
            Return CType(o, WeaponCollection).Give(weapon, ammo, equipNow, isAmmoLoaded)
        End Function

        Friend Shared Function CreateBlip(o As Object) As Object
            Return CType(o, Entity).AddBlip()
        End Function

        Friend Shared Function ToBlipArg(o As Object) As Object
            Return CType(CType(o, GTA.Blip), InputArgument)
        End Function

        Friend Shared Sub SetBlipSprite(o As Object, sprite As BlipSprite)
            CType(o, GTA.Blip).Sprite = sprite
        End Sub

        Friend Shared Sub SetBlipScale(o As Object, scale As Single)
            CType(o, GTA.Blip).Scale = scale
        End Sub

        Friend Shared Sub SetBlipColor(o As Object, color As BlipColor)
            CType(o, GTA.Blip).Color = color
        End Sub

        Friend Shared Function HasNoActiveInstance() As Boolean
            Return ActiveInstance Is Nothing
        End Function

        Friend Shared Function GetActiveInstance() As PedGroup
            Return CType(ActiveInstance, PedGroup)
        End Function

        Friend Shared Function GetPetrolTankHealth(o As Object) As Single
            Return CType(o, GTA.Vehicle).PetrolTankHealth
        End Function

        Friend Shared Function GetHealth(o As Object) As Integer
            Return CType(o, Entity).Health
        End Function

        ''' <summary>
        ''' CStr turns 42 into "42".
        ''' </summary>
        Friend Shared Function ToText(o As Integer) As Object
            Return CStr(o)
        End Function

        Friend Shared Function IsEntityDead(o As Object) As Boolean
            Return CType(o, Entity).IsDead
        End Function

        Friend Shared Function IsEntityAlive(o As Object) As Boolean
            Return CType(o, Entity).IsAlive
        End Function

        Friend Shared Function GetModel(o As Object) As Model
            Return CType(o, Entity).Model
        End Function

        Friend Shared Sub SetAlwaysKeepTask(o As Object, value As Boolean)
            CType(o, GTA.Ped).AlwaysKeepTask = value
        End Sub

        Friend Shared Function ToDoubleArg(o As Double) As Object
            Return CType(o, InputArgument)
        End Function

        Friend Shared Function ToEntityArg(o As Object) As Object
            Return CType(CType(o, Entity), InputArgument)
        End Function

        Friend Shared Function SubtractVectors(o As Vector3, other As Vector3) As Vector3
            Return o - other
        End Function

        Friend Shared Function ToFloatArg(o As Single) As Object
            Return CType(o, InputArgument)
        End Function

        ''' <summary>
        ''' For example (3, 0, 4) has length 5, so it becomes (0.6, 0, 0.8).
        ''' </summary>
        Friend Shared Function NormalizeVector(o As Vector3) As Vector3
            Return Vector3.Normalize(o)
        End Function

        Friend Shared Function GetForwardVector(o As Vector3) As Vector3
            Return NativeBridge.RotationToDirection(o)
        End Function

        Friend Shared Sub RemoveBlip(o As Object)
            Call CType(o, GTA.Blip).Remove()
        End Sub

        Friend Shared Function GetTask(o As Object) As Object
            Return CType(o, GTA.Ped).Task
        End Function

        Friend Shared Sub StartCruise(o As Object, vehicleObj As Object, speed As Single, drivingStyle As Integer)
            Call CType(o, Tasks).CruiseWithVehicle(CType(vehicleObj, GTA.Vehicle), speed, drivingStyle)
        End Sub

        ''' <summary>
        ''' DirectCast needs o to already be a String; CDbl then parses it, so "2.5" becomes 2.5.
        ''' </summary>
        Friend Shared Function ToDoubleValue(o As Object) As Double
            Return CDbl(DirectCast(o, String))
        End Function

        Friend Shared Sub GiveWeaponToPed(o As Object, target As Object, weapon As WeaponHash)
            NativeBridge.RunCrowdTasks(o, target, weapon)
        End Sub

        ''' <summary>
        ''' MarkAsNoLongerNeeded hands the entity back to the game, which may then clean it up; the
        ''' entity is not deleted here.
        ''' </summary>
        Friend Shared Sub ReleaseEntity(o As Object)
            Call CType(o, Entity).MarkAsNoLongerNeeded()
        End Sub
    End Class

    ''' <summary>
    ''' Waits DelayMs after construction, then on the next Tick equips, stops and redirects its ped
    ''' once, and removes itself from NativeBridge._doorRecords.
    ''' </summary>
    Public Class PedWatcher
        Public Ped As Object = Nothing
        Public DelayMs As Integer = 1000

        ''' <summary>
        ''' The field initializer sets a first start time; the constructor resets it after the
        ''' weapon call when the ped is valid.
        ''' </summary>
        Private StartTime As DateTime = GetNow()
        Public Destination As Vector3

        Private Shared ActiveInstance As Object

        ''' <summary>
        ''' Only a watcher with a valid ped gets the weapon call and is added to
        ''' NativeBridge._doorRecords; any other watcher is built but never registered.
        ''' </summary>
        Public Sub New(targetPed As GTA.Ped, targetPosition As Vector3)
            Initialize()
            Ped = targetPed
            Destination = targetPosition
            If IsEntityValid(Ped) Then
                CallNative(Hash.GIVE_WEAPON_TO_PED, New InputArgument() {CType(Ped, GTA.Ped), ToIntArg(NativeBridge.GetPlayerHandle()), ToIntArg(1), ToIntArg(100), ToIntArg(100)})
                StartTime = GetNow()
                NativeBridge._doorRecords.Add(Me)
            End If
        End Sub

        ''' <summary>
        ''' The check is strictly greater than. With the default 1000 ms, a Tick exactly 1000 ms
        ''' after the start does nothing, and one at 1016 ms runs the body.
        ''' </summary>
        Public Sub Tick()
            Dim current As DateTime = GetNow()
            Dim ers As TimeSpan = current.Subtract(StartTime)
            If ers.TotalMilliseconds > DelayMs Then
                If IsEntityValid(Ped) Then
                    If IsEntityAlive(Ped) Then
                        ' The value from GetRandomInt is converted with CUInt before it becomes a
                        ' WeaponHash, so a negative value raises an OverflowException.
                        Call CType(Ped, GTA.Ped).Weapons.Select(CType(GetWeapon(GetWeapons(Ped), CType(CUInt(GetRandomInt()), WeaponHash)), Weapon))
                        ClearAllTasks(GetTask(Ped))
                        ' Ragdoll stays off only across the immediate task clear and the native
                        ' call below, and is turned back on right after them.
                        SetCanRagdoll(Ped, False)
                        ' The native gets the ped plus Destination's X, Y and Z, with the Y value
                        ' passed as a raw literal among the wrapped arguments.
                        CallNative(CType(&HB33E291AFA6BD03AUL, Hash), New InputArgument() {ToPedArg(Ped), ToCoordinateArg(Destination.X), Destination.Y, ToCoordinateArg(Destination.Z)})
                        CType(Ped, GTA.Ped).CanRagdoll = True
                    End If
                End If
                ' Removal happens whether the ped was valid, alive or neither, so the body runs at
                ' most once per registered watcher.
                NativeBridge._doorRecords.Remove(Me)
            End If
        End Sub

        Friend Shared Sub Initialize()
            k.Engine.Initialize()
        End Sub

        Friend Shared Function GetNow() As DateTime
            Return Now
        End Function

        Friend Shared Function IsEntityValid(o As Object) As Boolean
            Return NativeBridge.IsEntityValid(o)
        End Function

        Friend Shared Function ToIntArg(o As Integer) As Object
            Return CType(o, InputArgument)
        End Function

        Friend Shared Sub CallNative(nativeHash As Hash, args As Object)
            [Function].Call(nativeHash, CType(args, InputArgument()))
        End Sub

        Friend Shared Function HasNoActiveInstance() As Boolean
            Return ActiveInstance Is Nothing
        End Function

        Friend Shared Function GetActiveInstance() As PedWatcher
            Return CType(ActiveInstance, PedWatcher)
        End Function

        Friend Shared Function IsEntityAlive(o As Object) As Boolean
            Return CType(o, Entity).IsAlive
        End Function

        Friend Shared Function GetWeapons(o As Object) As Object
            Return CType(o, GTA.Ped).Weapons
        End Function

        Friend Shared Function GetRandomInt() As Integer
            Return NativeBridge.GetPlayerHandle()
        End Function

        ''' <summary>
        ''' Indexes the weapon collection by hash and returns the matching Weapon as Object.
        ''' </summary>
        Friend Shared Function GetWeapon(o As Object, weapon As WeaponHash) As Object
            Return CType(o, WeaponCollection)(weapon)
        End Function

        Friend Shared Function GetTask(o As Object) As Object
            Return CType(o, GTA.Ped).Task
        End Function

        Friend Shared Sub ClearAllTasks(o As Object)
            Call CType(o, Tasks).ClearAllImmediately()
        End Sub

        Friend Shared Sub SetCanRagdoll(o As Object, value As Boolean)
            CType(o, GTA.Ped).CanRagdoll = value
        End Sub

        Friend Shared Function ToPedArg(o As Object) As Object
            Return CType(CType(o, GTA.Ped), InputArgument)
        End Function

        Friend Shared Function ToCoordinateArg(o As Single) As Object
            Return CType(o, InputArgument)
        End Function
    End Class

    Partial Public Class RagdollHold
        ''' <summary>
        ''' These fields are set by initializers before the constructor body runs, so TimeoutMs
        ''' already holds 5000 when it is used below.
        ''' </summary>
        Public LastSeen As DateTime
        Public Expired As Boolean
        Public TimeoutMs As Integer = 5000
        Private KeepAlive As Boolean = False
        ''' <summary>
        ''' Starts as True and Expired starts as False; nothing in this constructor changes either
        ''' of them.
        ''' </summary>
        Public Completed As Boolean = True

        Private Shared ActiveInstance As Object

        ''' <summary>
        ''' keep defaults to False and is stored in the private KeepAlive flag.
        ''' </summary>
        Public Sub New(targetPed As GTA.Ped, Optional keep As Boolean = False)
            Initialize()
            Ped = targetPed
            ' StartTime is pushed back by TimeoutMs, so a hold created at t = 10 s starts at t = 5
            ' s and its elapsed time already equals the 5000 ms timeout.
            StartTime = GetNow().Subtract(New TimeSpan(0, 0, 0, 0, TimeoutMs))
            KeepAlive = keep
            ' Only a hold with a valid ped is added to NativeBridge._cameraRecords.
            If NativeBridge.IsEntityValid(Ped) Then
                NativeBridge._cameraRecords.Add(Me)
            End If
        End Sub
    End Class

End Class
End Namespace
