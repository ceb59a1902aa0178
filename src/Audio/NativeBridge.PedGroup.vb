' Builds an armed, hostile vehicle crew for the requested SpawnMode. The constructor spawns a
' vehicle near a random point, lifts the aircraft modes into the air and then seats peds that all
' join one relationship group. The model references, the relationship group handle and the list of
' live groups are fields on NativeBridge reached through the class name, so later instances reuse
' the group that the first one created. A group is registered and given a blip only when both its
' vehicle and at least one member exist, and IsActive turns True only as the last step.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class PedGroup

        ''' <summary>
        ''' Records when the constructor ran; it is set once and never read in this class.
        ''' </summary>
        Private SpawnTime As DateTime

        ''' <summary>
        ''' Runs the whole spawn sequence synchronously with short waits in between. Every early
        ''' Return leaves IsActive False and the object unregistered in _pickupRecords.
        ''' </summary>
        Public Sub New(shooter As Entity, target As Entity, requestedMode As SpawnMode)
            Initialize()
            Gunner = Nothing
            TargetEntity = Nothing
            Vehicle = Nothing
            MaxAttempts = 10
            Pedestrian = Nothing
            Members = New List(Of Ped)()
            MemberFlags = New List(Of Boolean)()
            Blip = Nothing
            ' These are default values set after Initialize. MinWaitMs and Chance are assigned
            ' again below, and the Truck and Airship branches override them a third time with 5000
            ' and 0.4.
            LastCheck = GetNow()
            MinWaitMs = 40
            Chance = 0.5
            LastIndex = -1
            Duration = 5000
            ActionStartTime = Now
            SpawnTime = GetNow()
            DeadlineTime = GetNow()
            IsActive = False
            Phase = 0
            FormationSlot = 0
            Intensity = 100
            Gunner = shooter
            TargetEntity = target
            Mode = requestedMode
            MinWaitMs = 200
            Chance = 0.5
            FormationSlot = 0

            Select Case Mode
                Case SpawnMode.Helicopter
                    ' The model goes into a shared NativeBridge field, so each new Helicopter
                    ' group replaces the reference used by earlier ones.
                    NativeBridge._primaryModel = New Model(Localization.StringTable.GetString(32102))
                    NativeBridge._primaryModel.Request()
                    Vehicle = SpawnVehicle(NativeBridge._primaryModel, NativeBridge.GetRandomSpawnPoint(150.0, 15.0, True))
                    Pause6(10)
                    If IsEntityValid(Vehicle) Then
                        ' Raises the spawned helicopter 100 units along Vector3.WorldUp and then a
                        ' further 50 along the vector from GetWorldUp, so it starts well above the
                        ' spawn point and already airborne.
                        CType(Vehicle, Entity).Position = AddVectors(GetVectorCopy(AddVectors(CType(Vehicle, Entity).Position, ScaleVector(Vector3.WorldUp, 100.0F))), ScaleVector(GetWorldUp(), 50.0F))
                        ' Starts the rotors at full speed so the raised aircraft does not drop
                        ' while they spin up.
                        CallNative(Hash.SET_HELI_BLADES_FULL_SPEED, New InputArgument() {ToVehicleArg(Vehicle)})
                    End If
                Case SpawnMode.Car
                    NativeBridge._secondaryModel = New Model(CStr(GetHandleEntity(23452)))
                    NativeBridge._secondaryModel.Request()
                    GTA.Script.Wait(10)
                    ' The spawn happens after the 10 ms wait, which gives the requested model a
                    ' moment to load.
                    Vehicle = SpawnVehicle(NativeBridge._secondaryModel, NativeBridge.GetRandomSpawnPoint(150.0, 15.0, True))
                Case SpawnMode.Truck
                    Dim truckModel As New Model(CStr(GetHandleEntity(32122)))
                    truckModel.Request()
                    Vehicle = SpawnVehicle(truckModel, NativeBridge.GetRandomSpawnPoint(150.0, 15.0, True))
                    Pause6(10)
                    ' Truck groups use a longer wait and a lower chance than the 200 ms and 0.5
                    ' defaults. The Airship branch does the same.
                    MinWaitMs = 5000
                    Chance = 0.4
                Case SpawnMode.Plane
                    Dim planeModel As New Model(CStr(GetHandleEntity(32136)))
                    planeModel.Request()
                    Vehicle = SpawnVehicle(planeModel, NativeBridge.GetRandomSpawnPoint(150.0, 15.0, True))
                    GTA.Script.Wait(10)
                    If IsEntityValid(Vehicle) Then
                        ' Uses the same 100 plus 50 lift as the helicopter branch, this time
                        ' through the SetPosition and GetPosition helpers.
                        SetPosition(Vehicle, AddVectors(NativeBridge.CopyVector(AddVectors(GetPosition(Vehicle), ScaleVector(GetWorldUp(), 100.0F))), ScaleVector(GetWorldUp(), 50.0F)))
                        CallNative(Hash.SET_HELI_BLADES_FULL_SPEED, New InputArgument() {ToVehicleArg(Vehicle)})
                    End If
                Case SpawnMode.Airship
                    Dim airshipModel As New Model(Localization.StringTable.GetString(32152))
                    airshipModel.Request()
                    ' Unlike the other branches, this one calls World.CreateVehicle directly
                    ' instead of SpawnVehicle.
                    Vehicle = GTA.World.CreateVehicle(airshipModel, NativeBridge.GetRandomSpawnPoint(150.0, 15.0, True))
                    Pause6(10)
                    If IsEntityValid(Vehicle) Then
                        SetPosition(Vehicle, AddVectors(GetVectorCopy(AddVectors(GetPosition(Vehicle), ScaleVector(GetWorldUp(), 100.0F))), ScaleVector(GetWorldUp(), 50.0F)))
                        CallNative(Hash.SET_HELI_BLADES_FULL_SPEED, New InputArgument() {CType(Vehicle, GTA.Vehicle)})
                    End If
                    MinWaitMs = 5000
                    Chance = 0.4
                    ' Stores the result in FormationSlot, and the next line passes it as the first
                    ' native argument.
                    FormationSlot = GetEntityIndex(GetHandleEntity(32170))
                    GTA.Native.Function.Call(CType(6071771004139350467L, Hash), New InputArgument() {ToIntArg(FormationSlot), ToIntArg(31), ToBoolArg(False)})
            End Select

            ' When no vehicle exists, the object is abandoned before any ped is created.
            If Not NativeBridge.IsEntityValid(Vehicle) Then
                Return
            End If

            If Mode = SpawnMode.Car OrElse Mode = SpawnMode.Truck Then
                PlaceOnStreet(Vehicle)
            End If

            ' The model stored in _vehicleModel is the ped model; its hash is passed to every
            ' CREATE_PED_INSIDE_VEHICLE call below.
            NativeBridge._vehicleModel = New Model(Localization.StringTable.GetString(32228))
            NativeBridge._vehicleModel.Request()
            ' The value -1 means no relationship group exists yet. The first group creates it, and
            ' every later instance reuses the stored handle.
            If NativeBridge._modelIndex = -1 Then
                Dim groupHash As New OutputArgument()
                CallNative(Hash.ADD_RELATIONSHIP_GROUP, New InputArgument() {CStr(GetHandleEntity(32262)), groupHash})
                NativeBridge._modelIndex = groupHash.GetResult(Of Integer)()
            End If

            ' Creates the driver. If it fails, the constructor returns, so no crew is ever created
            ' without a driver.
            Pedestrian = GTA.Native.Function.Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, New InputArgument() {ToVehicleArg(Vehicle), ToIntArg(PedAttribute.Mission), ToIntArg(NativeBridge._vehicleModel.Hash), ToIntArg(VehicleSeat.Driver), ToBoolArg(False), ToBoolArg(True)})
            GTA.Script.Wait(10)
            If Not IsEntityValid(Pedestrian) Then
                Return
            End If

            CallNative(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, New InputArgument() {ToPedArg(Pedestrian), ToIntArg(NativeBridge._modelIndex)})
            SetMaxHealth(Pedestrian, 200)
            CType(Pedestrian, Entity).Health = 200
            SetArmor(Pedestrian, 100)
            SetBlockPermanentEvents(Pedestrian, True)
            ' The driver receives a weapon through the native, then an AdvancedRifle with 1000
            ' rounds that is equipped at once.
            CallNative(Hash.GIVE_WEAPON_TO_PED, New InputArgument() {ToPedArg(Pedestrian), ToIntArg(GetRandomInt()), ToIntArg(1), ToIntArg(100), 100})
            CType(GetWeapons(Pedestrian), WeaponCollection).Give(WeaponHash.AdvancedRifle, 1000, True, True)

            Dim member As Ped = Nothing
            ' Seat filling depends on the mode. Helicopter adds one passenger here and creates a
            ' second one below. Car creates one passenger. The other modes reuse the driver as the
            ' only member.
            If Mode = SpawnMode.Helicopter Then
                member = GTA.Native.Function.Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, New InputArgument() {ToVehicleArg(Vehicle), ToIntArg(26), ToIntArg(NativeBridge._vehicleModel.Hash), ToIntArg(2), ToBoolArg(False), True})
                GTA.Script.Wait(10)
                If IsEntityValid(member) Then
                    Members.Add(member)
                    MemberFlags.Add(True)
                    member.MaxHealth = 200
                    SetHealth(member, 200)
                    SetArmor(member, 100)
                    CallNative(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, New InputArgument() {member, NativeBridge._modelIndex})
                    SetBlockPermanentEvents(member, True)
                    GiveWeapon(GetWeapons(member), WeaponHash.AdvancedRifle, 1000, True, True)
                    GTA.Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, New InputArgument() {ToPedArg(member), ToIntArg(NativeBridge.GetPlayerHandle()), ToIntArg(1), ToIntArg(100), 100})
                End If
                ' This second helicopter passenger is not added here; the shared block after the
                ' If statement adds it and sets it up.
                member = GTA.Native.Function.Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, New InputArgument() {ToVehicleArg(Vehicle), 26, ToIntArg(NativeBridge._vehicleModel.Hash), ToIntArg(1), ToBoolArg(False), ToBoolArg(True)})
            ElseIf Mode = SpawnMode.Car Then
                member = GTA.Native.Function.Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, New InputArgument() {ToVehicleArg(Vehicle), 26, ToIntArg(NativeBridge._vehicleModel.Hash), ToIntArg(7), False, ToBoolArg(True)})
            ElseIf Mode = SpawnMode.Truck OrElse Mode = SpawnMode.Plane OrElse Mode = SpawnMode.Airship Then
                ' In these modes the driver itself becomes the single entry in Members and goes
                ' through the same health, armor and weapon setup again.
                member = CType(Pedestrian, Ped)
            End If

            GTA.Script.Wait(10)
            ' Members and MemberFlags are appended together, which keeps their indexes aligned. A
            ' Helicopter group can therefore hold two entries and every other mode one.
            If NativeBridge.IsEntityValid(member) Then
                Members.Add(member)
                MemberFlags.Add(True)
                SetMaxHealth(member, 200)
                SetHealth(member, 200)
                SetArmor(member, 100)
                GTA.Native.Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, New InputArgument() {ToPedArg(member), NativeBridge._modelIndex})
                SetBlockPermanentEvents(member, True)
                CType(GetWeapons(member), WeaponCollection).Give(WeaponHash.AdvancedRifle, 1000, True, True)
                GTA.Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, New InputArgument() {ToPedArg(member), GetRandomInt(), 1, ToIntArg(100), ToIntArg(100)})
            End If

            ' A group with no valid member is never registered, even when its vehicle and driver
            ' exist.
            If Members.Count <= 0 Then
                Return
            End If

            ' Registration happens before the blip is made, so a group stays in the list even if
            ' the blip fails to appear.
            NativeBridge._pickupRecords.Add(Me)
            Blip = CreateBlip(Vehicle)
            If GTA.Native.Function.Call(Of Boolean)(Hash.DOES_BLIP_EXIST, New InputArgument() {ToBlipArg(Blip)}) Then
                ' The blip sprite follows the mode: the three aircraft modes share one sprite,
                ' while Car and Truck each use a fixed sprite value.
                If Mode = SpawnMode.Helicopter OrElse Mode = SpawnMode.Airship OrElse Mode = SpawnMode.Plane Then
                    SetBlipSprite(Blip, BlipSprite.PoliceHelicopterAnimated)
                ElseIf Mode = SpawnMode.Car Then
                    SetBlipSprite(Blip, CType(426, BlipSprite))
                ElseIf Mode = SpawnMode.Truck Then
                    SetBlipSprite(Blip, CType(421, BlipSprite))
                End If
                ' Only Airship and Helicopter blips are rescaled; the other modes keep the default
                ' size. Every blip is colored red.
                If Mode = SpawnMode.Airship Then
                    SetBlipScale(Blip, 0.7F)
                ElseIf Mode = SpawnMode.Helicopter Then
                    SetBlipScale(Blip, 0.85F)
                End If
                SetBlipColor(Blip, BlipColor.Red)
            End If
            ' Car and Truck vehicles were already placed by PlaceOnStreet, and this call moves
            ' them onto the next street.
            If Mode = SpawnMode.Car OrElse Mode = SpawnMode.Truck Then CType(Vehicle, GTA.Vehicle).PlaceOnNextStreet()
            ' Setting IsActive only after every step succeeds marks a group as fully spawned.
            IsActive = True
        End Sub

    End Class

End Class
End Namespace
