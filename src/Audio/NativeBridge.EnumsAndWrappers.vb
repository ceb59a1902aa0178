Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge

    ''' <summary>
    ''' The game's control ids, as the control natives take them. The numbers are the ones
    ''' GetNameForKind (NativeBridge.EntityTracking.vb) labels and the raw ids the code passes (21, 22, 0..338).
    ''' </summary>
    Public Enum ControlId
        NextCamera = 0
        LookLeftRight = 1
        LookUpDown = 2
        LookUpOnly = 3
        LookDownOnly = 4
        LookLeftOnly = 5
        LookRightOnly = 6
        CinematicSlowMo = 7
        WeaponWheelNext = 14
        WeaponWheelPrev = 15
        SelectNextWeapon = 16
        SelectPrevWeapon = 17
        CharacterWheel = 19
        Sprint = 21
        Jump = 22
        Enter = 23
        Attack = 24
        Aim = 25
        LookBehind = 26
        Phone = 27
        MoveUpOnly = 32
        MoveDownOnly = 33
        MoveLeftOnly = 34
        MoveRightOnly = 35
        Duck = 36
        SelectWeapon = 37
        Pickup = 38
        Cover = 44
        Reload = 45
        Talk = 46
        Detonate = 47
        Context = 51
        WeaponSpecial2 = 54
        ThrowGrenade = 58
        VehicleHeadlight = 74
        VehicleExit = 75
        VehicleLookBehind = 79
        VehicleCinCam = 80
        VehicleNextRadio = 81
        VehiclePrevRadio = 82
        VehicleRadioWheel = 85
        MeleeAttackLight = 140
        MeleeAttackHeavy = 141
        MeleeAttackAlternate = 142
        ParachuteDeploy = 144
        ParachuteDetach = 145
        SelectWeaponUnarmed = 157
        SelectWeaponMelee = 158
        SelectWeaponHandgun = 159
        SelectWeaponShotgun = 160
        SelectWeaponSmg = 161
        SelectWeaponAutoRifle = 162
        SelectWeaponSniper = 163
        SelectWeaponHeavy = 164
        SelectWeaponSpecial = 165
        SpecialAbilityPC = 171
        PhoneUp = 172
        PhoneDown = 173
        PhoneLeft = 174
        PhoneRight = 175
        PhoneSelect = 176
        PhoneCancel = 177
        PhoneScrollForward = 180
        PhoneScrollBackward = 181
        PhoneCameraSelfie = 184
        FrontendDown = 187
        FrontendUp = 188
        FrontendLeft = 189
        FrontendRight = 190
        FrontendPause = 199
        FrontendPauseAlternate = 200
        FrontendAccept = 201
        FrontendCancel = 202
        FrontendDelete = 214
        InteractionMenu = 244
        Attack2 = 257
        MeleeAttack1 = 263
        MeleeAttack2 = 264
        ReplayTools = 309
        ReplayShowhotkey = 311
    End Enum

    ''' <summary>
    ''' The same control ids as ControlId (the code casts freely between the two).
    ''' </summary>
    Public Enum EntityKind
        Attack = 24
        Aim = 25
        SelectWeapon = 37
        Cover = 44
        Context = 51
        MeleeAttackLight = 140
        MeleeAttackHeavy = 141
        MeleeAttackAlternate = 142
        Attack2 = 257
        MeleeAttack1 = 263
        MeleeAttack2 = 264
    End Enum

    ''' <summary>
    ''' The sound back-end. Each back-end has one value; the other names the files use for it are
    ''' aliases: MediaPlayer (WPF player, ActorRecord.Player), the ScriptHost/DirectShow source
    ''' (ActorRecord.Entity) and the NAudio AudioClip (ActorRecord.Queue). CycleState steps
    ''' MediaPlayer, WaveOut, DirectShow in that order.
    ''' </summary>
    Public Enum PlaybackState
        None = 0
        MediaPlayer = 1
        Native = 1
        Stopped = 1
        WaveOut = 2
        ScriptHost = 2
        External = 2
        Scripted = 2
        Detached = 2
        Playing = 2
        DirectShow = 3
        NAudio = 3
        AudioClip = 3
        Clip = 3
    End Enum

    ''' <summary>
    ''' The flags handed to the play-anim native. AudioIdName is the default ("any" in FindRecord).
    ''' Values of 16 and more are tracked by ApplyPedModifier.
    ''' </summary>
    Public Enum CollisionMode
        None = 0
        AudioIdName = 0
        Normal = 0
        Ragdoll = 0
        Looped = 1
        Disabled = 2
    End Enum

    ''' <summary>
    ''' The ragdoll type of ConfigureEntity; -666 means "not given" and is replaced by CurrentMode.
    ''' </summary>
    Public Enum ActionMode
        Unchanged = -666
        [Default] = 0
        None = 0
    End Enum

    ''' <summary>
    ''' The pain id handed to PlayPedAnimation. PedInteraction passes 8 where NativeBridge.53 passes
    ''' Ragdoll, after the same ConfigureEntity call.
    ''' </summary>
    Public Enum AnimationKind
        Carrying = 1
        Cower = 6
        Ragdoll = 8
    End Enum

    ''' <summary>
    ''' The explosion type of PlayParticleEffect (callers pass a GTA.ExplosionType).
    ''' </summary>
    Public Enum EffectKind
        Grenade = 0
    End Enum

    ''' <summary>
    ''' The vehicle kind and the waiting behaviour of a PedGroup.
    ''' </summary>
    Public Enum SpawnMode
        NONE = 0
        Helicopter = 1
        Car = 2
        Truck = 3
        Plane = 4
        Airship = 5
        esperando_o_player_entrar_no_veiculo = 6
        esperando_o_player_entrar_na_area_para_defender = 7
        esperando_o_player_entrar_a_distancia_para_atirar = 8
    End Enum

    ''' <summary>
    ''' A ped component slot (the first argument after the ped of the component-variation native).
    ''' </summary>
    Public Enum SpeedMode
        Torso = 3
        Legs = 4
        Hands = 5
        Feet = 6
        Accessories = 8
        Jacket = 11
    End Enum

    ''' <summary>
    ''' The ped type the ped-type native answers; Unknown when the call fails.
    ''' </summary>
    Public Enum PedAttribute
        Unknown = -1
        Cop = 6
        Mission = 26
        Swat = 27
        Army = 29
    End Enum

    ''' <summary>
    ''' A decal type for SpawnProjectile; the callers cast the numbers (5000, 5001, 4310).
    ''' </summary>
    Public Enum DecalType
        None = 0
    End Enum

    ''' <summary>
    ''' The node flag of GetGroundPosition's road-node search; 1 is the default.
    ''' </summary>
    Public Enum GroundProbeMode
        [Default] = 1
    End Enum

    ''' <summary>
    ''' Creates the shared lists and gives the flags, sentinels and defaults the values their
    ''' readers expect: the run-once flags start set, -1 and -666 mark "not set yet", and the
    ''' scales start at 1.
    ''' </summary>
    Shared Sub New()
        _entryList = New List(Of PedRecord)()
        _particleEffects = New List(Of ActionStep)()
        _audioCues = New List(Of VisibilityHold)()
        _blipRecords = New List(Of TimedPush)()
        PendingEntries = New List(Of FollowerGroup)()
        _nearbyPeds = New List(Of Ped)()
        _nearbyEntities = New List(Of Entity)()
        _pedRecords = New List(Of PedCommand)()
        _soundRecords = New List(Of SoundRecord)()
        _blockedNames = New List(Of String)()
        _settings = New List(Of PedRecoveryTask)()
        _textNames = New List(Of String)()
        _menuItems = New List(Of MenuItem)()
        _propRegistry = New List(Of PropRecord)()
        _weaponHashes = New List(Of WeaponHash)()
        _projectileKinds = New List(Of DecalType)()
        _scenarioNames = New List(Of String)()
        _handleList = New List(Of Integer)()
        _routeNames = New List(Of String)()
        _allowedModels = New List(Of String)()
        _animNames = New List(Of String)()
        _crowdPeds = New List(Of Ped)()
        _pickupRecords = New List(Of PedGroup)()
        _doorRecords = New List(Of PedWatcher)()
        _doorNames = New List(Of String)()
        _doorLabels = New List(Of String)()
        ActiveSounds = New List(Of ActorRecord)()
        PendingSounds = New List(Of ActorRecord)()
        _cameraRecords = New List(Of RagdollHold)()
        _blockRecords = New List(Of AnimRecord)()
        _groupRecords = New List(Of DamageTier)()
        _checkRecords = New List(Of CacheEntry)()
        _activeMaterials = New List(Of Overlay.Menu)()
        _taskRecords = New List(Of EntityCleanup)()
        _lights = New List(Of ChargeAttack)()
        EventQueue = New List(Of EffectDescriptor)()
        TrackedEntries = New List(Of FadeController)()
        ToggleStates = New List(Of Boolean)()
        _observerNames = New List(Of String)()
        _blockRecordList = New List(Of ActiveEntry)()
        _entities = New List(Of Scripts2.ScriptHost)()
        _checkRecordList = New List(Of CheckRecord)()
        _itemRecords = New List(Of RagdollBlock)()
        _pedEntries = New List(Of PedEntry)()
        _pooledHandles = New List(Of Integer)()
        _brItems = New List(Of ImpactPush)()
        api = New List(Of MenuItem)()
        _damageRecords = New List(Of DamageRecord)()
        BrItems = _brItems
        _outputX = New OutputArgument()
        _hoverItem = New OutputArgument()
        CurrentState = PlaybackState.ScriptHost
        IsRunning = True
        VolumeScale = 1.0
        IsScanning = True
        _actorBusy = True
        _checkPassed = True
        _checkEnabled = True
        _isMenuOpen = True
        _isCursorVisible = True
        _isAltScale = True
        _multiplier = 1.0
        EffectScale = 1.0
        SpeedScale = 1.0
        LookSensitivityX = -1
        AttachedHandle = -1
        _modelIndex = -1
        UnsetFlag = -666
        CounterValue = -666
        OffsetStep = 1
        _checkIdShort = 1
        SideSign = 1
        ZoomDistance = 2
        ' The carrier job's prop, made 50 m away and carried on the vehicle: a coffin (the project's choice).
        _eventTarget = "prop_coffin_01"
    End Sub

    Public Shared Function ContainsEntityHandle(ByVal list As IEnumerable(Of Entity), ByVal handle As Integer) As Boolean
        For Each item As Entity In list
            If item.Handle = handle Then Return True
        Next
        Return False
    End Function

    Public Shared Function ContainsPedHandle(ByVal list As List(Of Ped), ByVal handle As Integer) As Boolean
        Return ContainsEntityHandle(list, handle)
    End Function

    Public Shared Function ContainsPropHandle(ByVal list As List(Of Prop), ByVal handle As Integer) As Boolean
        Return ContainsEntityHandle(list, handle)
    End Function

    Public Shared Function CopyVector(ByVal vector As Vector3) As Vector3
        Return New Vector3(vector.X, vector.Y, vector.Z)
    End Function

    Public Shared Function CreatePedModelInVehicleSeat(ByVal model As PedHash, ByVal vehicle As Object, ByVal pedType As PedAttribute, ByVal seat As VehicleSeat) As Ped
        Return [Function].Call(Of Ped)(Hash.CREATE_PED_INSIDE_VEHICLE, New InputArgument() {ToEntityArg(vehicle), ToIntArg(CInt(pedType)), ToIntArg(BitConverter.ToInt32(BitConverter.GetBytes(CUInt(model)), 0)), ToIntArg(CInt(seat)), ToBoolArg(False), ToBoolArg(True)})
    End Function

    Public Shared Function GetEntityBoneIndex(ByVal target As Object, ByVal boneName As Object) As Integer
        Return DirectCast(target, Entity).GetBoneIndex(CStr(boneName))
    End Function

    ''' <summary>
    ''' The world position of the entity's bone with this index (GET_WORLD_POSITION_OF_ENTITY_BONE,
    ''' as PedInteraction reads a vehicle's bone; GetPedPosition takes a ped's bone id instead).
    ''' </summary>
    Public Shared Function GetEntityOffset(ByVal target As Object, ByVal boneIndex As Integer) As Vector3
        Return [Function].Call(Of Vector3)(CType(4947482061849130808UL, Hash), ToEntityArg(target), boneIndex)
    End Function

    ''' <summary>
    ''' The entity a capsule of the given radius hits within maxDistance (ProbeEntity).
    ''' </summary>
    Friend Shared Function RaycastEntity(ByVal source As Vector3, ByVal target As Vector3, ByVal maxDistance As Double, ByVal ignore As Entity, ByVal radius As Double) As Entity
        Return ProbeEntity(source, target, maxDistance, ignore, radius)
    End Function

    Public Shared Sub ShowDebugText(ByVal text As Object, ByVal duration As Integer)
        ShowSubtitle(text, duration)
    End Sub

    ''' <summary>
    ''' The point moved to the ground height below it; unchanged where no ground is found
    ''' (GetGroundHeight answers -666).
    ''' </summary>
    Public Shared Function SnapToGround(ByVal position As Vector3) As Vector3
        Dim height As Double = GetGroundHeight(position)
        If height = -666.0 Then Return position
        Return New Vector3(position.X, position.Y, CSng(height))
    End Function

    Public Shared Function SnapPointToGround(ByVal position As Vector3) As Vector3
        Return SnapToGround(position)
    End Function

    Friend Shared Function DropToGround(ByVal position As Vector3) As Vector3
        Return SnapToGround(position)
    End Function

    ''' <summary>
    ''' A text label at a world point: the point is projected to the screen, moved by offset and
    ''' drawn with Menu.DrawText.
    ''' </summary>
    Public Shared Sub DrawMarker(ByVal text As String, ByVal position As Vector3, ByVal offset As Vector2, ByVal color As Color, ByVal centered As Boolean, ByVal shadow As Boolean, ByVal scale As Double, ByVal font As Short, ByVal wrap As Boolean)
        Dim screenPoint As Vector2 = ProjectToVector2(position)
        Overlay.Menu.DrawText(text, screenPoint.X + offset.X, screenPoint.Y + offset.Y, color, centered, shadow, scale, font, wrap, 80)
    End Sub


    ' Helpers the NativeBridge files call; most forward to the member that does the job here or
    ' to the game API.

    Friend Shared Function DoubleToInputArgument(ByVal value As Double) As InputArgument
        Return CType(value, InputArgument)
    End Function

    Friend Shared Function StringToInputArgument(ByVal value As Object) As InputArgument
        Return CType(CStr(value), InputArgument)
    End Function

    Friend Shared Function ByteToInputArgument(ByVal value As Byte) As InputArgument
        Return CType(value, InputArgument)
    End Function

    Friend Shared Function DoesEntityExist(ByVal target As Object) As Boolean
        Return IsEntityValid(target)
    End Function

    Friend Shared Function IsEntityAPed(ByVal target As Object) As Boolean
        Return IsPedEntity(target)
    End Function

    Friend Shared Function IsEntityAVehicle(ByVal target As Object) As Boolean
        Return IsVehicleEntity(target)
    End Function

    Friend Shared Function ObjectsEqual(ByVal first As Object, ByVal second As Object) As Boolean
        Return AreSameEntity(first, second)
    End Function

    Friend Shared Function IsAnimDictLoaded(ByVal dictionary As Object) As Boolean
        Return IsEntityDead(dictionary)
    End Function

    Friend Shared Function IsClipSetLoaded(ByVal clipSet As Object) As Boolean
        Return IsEntityAlive(clipSet)
    End Function

    Friend Shared Function IsEffectAssetLoaded(ByVal name As Object) As Boolean
        Return HasLoadedName(name)
    End Function

    Friend Shared Sub RequestEffectAsset(ByVal name As Object)
        TrackName(name)
    End Sub

    Friend Shared Sub SetEffectAlpha(ByVal handle As Integer, ByVal value As Double)
        FadeHandleValue(handle, value)
    End Sub

    Friend Shared Sub SetEntityAnimSpeed(ByVal target As Object, ByVal dictionary As Object, ByVal name As Object, ByVal value As Double)
        SetEntityValue(target, dictionary, name, value)
    End Sub

    Friend Shared Sub SetEntityAnimTime(ByVal target As Object, ByVal dictionary As Object, ByVal name As Object, ByVal value As Double)
        SetEntityText(target, dictionary, name, value)
    End Sub

    Friend Shared Function GetEntityAnimTime(ByVal target As Object, ByVal dictionary As Object, ByVal name As Object) As Double
        Return GetEntityFloat(target, dictionary, name)
    End Function

    Friend Shared Function FindRecoveryTask(ByVal target As Object, ByVal dictionary As Object, ByVal name As Object) As PedRecoveryTask
        Return FindSetting(target, dictionary, name)
    End Function

    Friend Shared Sub ApplyRecoveryTask(ByVal task As Object)
        CType(task, PedRecoveryTask).Apply()
    End Sub

    Friend Shared Sub InvokeAtStep(ByVal [step] As Object)
        CType([step], ActionStep).Detach2()
    End Sub

    Friend Shared Function FindVisibilityHold(ByVal target As Object) As Object
        Return FindRecord(target)
    End Function

    Friend Shared Function GetBoneIndexByName(ByVal target As Object, ByVal boneName As Object) As Integer
        Return GetEntityBoneIndex(target, boneName)
    End Function

    Friend Shared Function IsControlPressed(ByVal control As ControlId) As Boolean
        Return HasOverlayOfKind(control)
    End Function

    Friend Shared Function IsDisabledControlPressed(ByVal control As ControlId) As Boolean
        Return IsOverlayLoaded(control)
    End Function

    Friend Shared Sub SetControlEnabled(ByVal control As ControlId, ByVal flag As Boolean)
        SetOverlayKind(control, flag)
    End Sub

    Friend Shared Function IsUsingGamepad() As Boolean
        Return IsInputEnabled()
    End Function

    Friend Shared Function GetControlName(ByVal id As Integer) As String
        Return CType(id, ControlId).ToString()
    End Function

    Friend Shared Function GetControlIdName(ByVal id As Integer) As String
        Return GetControlName(id)
    End Function

    Friend Shared Function GetElapsedSinceLastAnim() As Double
        Return GetElapsedMilliseconds()
    End Function

    Friend Shared Function GetElapsedSinceEntityAnim(ByVal handle As Integer) As Double
        Return GetTimerElapsed(handle)
    End Function

    Friend Shared Function GetGameFps() As Single
        Return Game.FPS
    End Function

    Friend Shared Function GetSharedRandom() As Random
        Return GetRandom()
    End Function

    Friend Shared Function NextRandomInt(ByVal random As Object, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Return CType(random, Random).Next(minValue, maxValue)
    End Function

    Friend Shared Function NextRandomDouble(ByVal random As Object) As Double
        Return CType(random, Random).NextDouble()
    End Function

    Friend Shared Function GetPedType(ByVal ped As Object) As PedAttribute
        Return GetPedStatus(ped)
    End Function

    Friend Shared Function ToRadians(ByVal degrees As Double) As Double
        Return DegreesToRadians(degrees)
    End Function

    Friend Shared Function ToDegrees(ByVal radians As Double) As Double
        Return RadiansToDegrees(radians)
    End Function

    Friend Shared Function Atan2Angle(ByVal y As Double, ByVal x As Double) As Double
        Return System.Math.Atan2(y, x)
    End Function

    Friend Shared Function Sine(ByVal angle As Double) As Double
        Return System.Math.Sin(angle)
    End Function

    Friend Shared Function Cosine(ByVal angle As Double) As Double
        Return System.Math.Cos(angle)
    End Function

    Friend Shared Function AbsoluteValue(ByVal value As Double) As Double
        Return System.Math.Abs(value)
    End Function

    Friend Shared Function RoundValue(ByVal value As Double) As Double
        Return System.Math.Round(value)
    End Function

    Friend Shared Function DirectionFromHeading(ByVal heading As Double) As Vector3
        Return FromHeading(heading)
    End Function

    Friend Shared Function DirectionFromRotation(ByVal rotation As Vector3) As Vector3
        Return RotationToDirection(rotation)
    End Function

    Friend Shared Function GetCameraRotation2() As Vector3
        Return GameplayCamera.Rotation
    End Function

    Friend Shared Function VectorsNotEqual(ByVal first As Vector3, ByVal second As Vector3) As Boolean
        Return first <> second
    End Function

    Friend Shared Function Vector2sEqual(ByVal first As Vector2, ByVal second As Vector2) As Boolean
        Return first = second
    End Function

    Friend Shared Function ColorsEqual(ByVal first As Color, ByVal second As Color) As Boolean
        Return first = second
    End Function

    Friend Shared Function AddVectors(ByVal first As Vector3, ByVal second As Vector3) As Vector3
        Return first + second
    End Function

    Friend Shared Function SubtractVectors(ByVal first As Vector3, ByVal second As Vector3) As Vector3
        Return first - second
    End Function

    Friend Shared Function NormalizeVector(ByVal vector As Vector3) As Vector3
        Return Vector3.Normalize(vector)
    End Function

    Friend Shared Function GetWorldUp() As Vector3
        Return Vector3.WorldUp
    End Function

    Friend Shared Function GetNearbyPedsAt(ByVal position As Vector3, ByVal radius As Single) As Ped()
        Return World.GetNearbyPeds(position, radius)
    End Function

    Friend Shared Function GetNearbyPedsOfPed(ByVal ped As Object, ByVal radius As Single) As Ped()
        Return World.GetNearbyPeds(CType(ped, Ped), radius)
    End Function

    Friend Shared Function GetNearbyVehiclesOfPed(ByVal ped As Object, ByVal radius As Single) As Vehicle()
        Return World.GetNearbyVehicles(CType(ped, Ped).Position, radius)
    End Function

    Friend Shared Function GetAllPropsOfModel(ByVal model As Model) As Prop()
        Return World.GetAllProps(model)
    End Function

    Friend Shared Function GetPlayerCharacter(ByVal player As Object) As Ped
        Return CType(player, Player).Character
    End Function

    Friend Shared Function GetEntityPosition(ByVal target As Object) As Vector3
        Return CType(target, Entity).Position
    End Function

    Friend Shared Function GetEntityHandle(ByVal target As Object) As Integer
        Return CType(target, Entity).Handle
    End Function

    Friend Shared Function GetEntityModel(ByVal target As Object) As Model
        Return CType(target, Entity).Model
    End Function

    Friend Shared Function GetEntityHealth(ByVal target As Object) As Integer
        Return CType(target, Entity).Health
    End Function

    Friend Shared Function GetEntityVelocity(ByVal target As Object) As Vector3
        Return CType(target, Entity).Velocity
    End Function

    Friend Shared Sub SetEntityVelocity(ByVal target As Object, ByVal velocity As Vector3)
        CType(target, Entity).Velocity = velocity
    End Sub

    Friend Shared Sub SetEntityPosition(ByVal target As Object, ByVal position As Vector3)
        CType(target, Entity).Position = position
    End Sub

    Friend Shared Sub SetEntityFrozen2(ByVal target As Object, ByVal frozen As Boolean)
        CType(target, Entity).FreezePosition = frozen
    End Sub

    Friend Shared Sub MarkEntityNoLongerNeeded(ByVal target As Object)
        CType(target, Entity).MarkAsNoLongerNeeded()
    End Sub

    Friend Shared Function IsEntityAttached(ByVal target As Object) As Boolean
        Return CType(target, Entity).IsAttached()
    End Function

    Friend Shared Function IsEntityAttachedTo(ByVal target As Object, ByVal other As Object) As Boolean
        Return CType(target, Entity).IsAttachedTo(CType(other, Entity))
    End Function

    Friend Shared Sub DetachEntity(ByVal target As Object)
        CType(target, Entity).Detach()
    End Sub

    Friend Shared Function GetPedCurrentVehicle(ByVal ped As Object) As Vehicle
        Return CType(ped, Ped).CurrentVehicle
    End Function

    Friend Shared Function GetPedMaxHealth(ByVal ped As Object) As Integer
        Return CType(ped, Ped).MaxHealth
    End Function

    Friend Shared Sub SetPedCanWrithe(ByVal ped As Object, ByVal value As Boolean)
        CType(ped, Ped).CanWrithe = value
    End Sub

    Friend Shared Sub SetPedAlwaysKeepTask(ByVal ped As Object, ByVal value As Boolean)
        CType(ped, Ped).AlwaysKeepTask = value
    End Sub

    Friend Shared Function GetPedTask(ByVal ped As Object) As Tasks
        Return CType(ped, Ped).Task
    End Function

    Friend Shared Sub ClearAllTasksImmediately(ByVal tasks As Object)
        CType(tasks, Tasks).ClearAllImmediately()
    End Sub

    Friend Shared Function IsPedRagdoll(ByVal ped As Object) As Boolean
        Return CType(ped, Ped).IsRagdoll
    End Function

    Friend Shared Function IsPedGettingUp(ByVal ped As Object) As Boolean
        Return CType(ped, Ped).IsGettingUp
    End Function

    Friend Shared Function RaycastIgnoringEntity(ByVal source As Vector3, ByVal target As Vector3, ByVal options As IntersectOptions, ByVal ignore As Object) As RaycastResult
        Return World.Raycast(source, target, options, CType(ignore, Entity))
    End Function

    ''' <summary>
    ''' The point a ray between the two points hits; the zero vector when it hits nothing.
    ''' </summary>
    Friend Shared Function GetRaycastHit(ByVal source As Vector3, ByVal target As Vector3, ByVal options As IntersectOptions) As Vector3
        Return World.Raycast(source, target, options).HitCoords
    End Function

    ''' <summary>
    ''' The point the ground probe starts from: the position itself.
    ''' </summary>
    Friend Shared Function GetProbePoint(ByVal position As Vector3) As Vector3
        Return position
    End Function

    Friend Shared Function GetPedWeapons(ByVal ped As Object) As WeaponCollection
        Return CType(ped, Ped).Weapons
    End Function

    Friend Shared Function GetWeaponByHash(ByVal weapons As Object, ByVal hash As WeaponHash) As Weapon
        Return CType(weapons, WeaponCollection)(hash)
    End Function

    Friend Shared Function GetWeaponAmmo(ByVal weapon As Object) As Integer
        Return CType(weapon, Weapon).Ammo
    End Function

    Friend Shared Function GetWeaponAmmoInClip(ByVal weapon As Object) As Integer
        Return CType(weapon, Weapon).AmmoInClip
    End Function

    Friend Shared Sub SetWeaponAmmo(ByVal weapon As Object, ByVal ammo As Integer)
        CType(weapon, Weapon).Ammo = ammo
    End Sub

    Friend Shared Sub SetWeaponAmmoInClip(ByVal weapon As Object, ByVal ammo As Integer)
        CType(weapon, Weapon).AmmoInClip = ammo
    End Sub

    Friend Shared Function GiveWeapon(ByVal weapons As Object, ByVal hash As WeaponHash, ByVal ammo As Integer, ByVal equipNow As Boolean, ByVal isAmmoLoaded As Boolean) As Weapon
        Return CType(weapons, WeaponCollection).Give(hash, ammo, equipNow, isAmmoLoaded)
    End Function

    Friend Shared Function SelectWeapon(ByVal weapons As Object, ByVal weapon As Object) As Boolean
        Return CType(weapons, WeaponCollection).Select(CType(weapon, Weapon))
    End Function

    Friend Shared Sub SetGameTimeScale(ByVal scale As Single)
        Game.TimeScale = scale
    End Sub

    ''' <summary>
    ''' Applies the time scale given (ApplyPending passes 1).
    ''' </summary>
    Friend Shared Sub ApplyTimeScale(ByVal scale As Double)
        SetGameTimeScale(CSng(scale))
    End Sub

    Friend Shared Sub SetTimecycleStrength(ByVal amount As Double)
        ApplyMultiplier(amount)
    End Sub

    Friend Shared Sub RenderOverlay(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double, ByVal color As Color)
        Overlay.Menu.DrawRectangle(x, y, width, height, color)
    End Sub

    Friend Shared Sub DrawTextureAt(ByVal texture As Object, ByVal index As Integer, ByVal level As Integer, ByVal time As Integer, ByVal position As Point, ByVal center As PointF, ByVal size As Size, ByVal rotation As Single, ByVal color As Color, ByVal aspectRatio As Single)
        UI.DrawTexture(CStr(texture), index, level, time, position, center, size, rotation, color, aspectRatio)
    End Sub

    Friend Shared Function CachedFileExists(ByVal path As Object) As Boolean
        Return CheckModelAllowed(path)
    End Function

    Friend Shared Sub ResetDebugLogger(ByVal title As Object)
        _debugLogger = New Overlay.Menu(CStr(title), False, False)
    End Sub

    Friend Shared Function GetScreenResolution() As Size
        Return Game.ScreenResolution
    End Function

    Friend Shared Function GetWhiteColor() As Color
        Return Color.White
    End Function

    Friend Shared Sub ShowSubtitleText(ByVal text As Object)
        UI.ShowSubtitle(CStr(text))
    End Sub

    Friend Shared Sub WaitFrames(ByVal milliseconds As Integer)
        Script.Wait(milliseconds)
    End Sub

    Friend Shared Function CountVisibilityHolds(ByVal list As Object) As Integer
        Return CType(list, List(Of VisibilityHold)).Count
    End Function

    Friend Shared Function CountTimedPushes(ByVal list As Object) As Integer
        Return CType(list, List(Of TimedPush)).Count
    End Function

    Friend Shared Function CountFollowerGroups(ByVal list As Object) As Integer
        Return CType(list, List(Of FollowerGroup)).Count
    End Function

    Friend Shared Function CountDecalTypes(ByVal list As Object) As Integer
        Return CType(list, List(Of DecalType)).Count
    End Function

    Friend Shared Function EntityListCount(ByVal list As Object) As Integer
        Return CType(list, List(Of Entity)).Count
    End Function

    Friend Shared Function PedListCount(ByVal list As Object) As Integer
        Return CType(list, List(Of Ped)).Count
    End Function

    Friend Shared Function StringListCount(ByVal list As Object) As Integer
        Return CType(list, List(Of String)).Count
    End Function

    Friend Shared Sub ClearPedList(ByVal list As Object)
        CType(list, List(Of Ped)).Clear()
    End Sub

    Friend Shared Sub ClearEntityList(ByVal list As Object)
        CType(list, List(Of Entity)).Clear()
    End Sub

    Friend Shared Sub ClearSavedWeapons(ByVal list As Object)
        CType(list, List(Of SavedWeapon)).Clear()
    End Sub

    Friend Shared Sub ClearDecalTypes(ByVal list As Object)
        CType(list, List(Of DecalType)).Clear()
    End Sub

    Friend Shared Sub ClearStringList(ByVal list As Object)
        CType(list, List(Of String)).Clear()
    End Sub

    Friend Shared Sub RemoveAtItem(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of ActionStep)).RemoveAt(index)
    End Sub

    Friend Shared Sub RemoveVisibilityHoldAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of VisibilityHold)).RemoveAt(index)
    End Sub

    Friend Shared Sub RemoveTimedPushAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of TimedPush)).RemoveAt(index)
    End Sub

    Friend Shared Function GetStringLength(ByVal text As Object) As Integer
        Return CStr(text).Length
    End Function

    Friend Shared Function SubstringOf(ByVal text As Object, ByVal start As Integer, ByVal length As Integer) As Object
        Return CStr(text).Substring(start, length)
    End Function

    Friend Shared Function StringEndsWith(ByVal text As Object, ByVal suffix As Object) As Boolean
        Return CStr(text).EndsWith(CStr(suffix))
    End Function

    Friend Shared Function ConcatStrings(ByVal first As Object, ByVal second As Object) As Object
        Return CStr(first) & CStr(second)
    End Function

    Friend Shared Function ConcatStringArray(ByVal parts As String()) As String
        Return String.Concat(parts)
    End Function

    Friend Shared Function IntToText(ByVal value As Integer) As Object
        Return CStr(value)
    End Function

    Friend Shared Function ReplaceText(ByVal text As Object, ByVal oldValue As Object, ByVal newValue As Object) As Object
        Return CStr(text).Replace(CStr(oldValue), CStr(newValue))
    End Function

    Friend Shared Function ToUpperText(ByVal text As Object) As Object
        Return CStr(text).ToUpper()
    End Function

    Friend Shared Function ToLowerText(ByVal text As Object) As Object
        Return CStr(text).ToLower()
    End Function

    Friend Shared Function FileExists(ByVal path As Object) As Boolean
        Return IO.File.Exists(CStr(path))
    End Function

    Friend Shared Sub WriteTextLine(ByVal writer As Object, ByVal text As Object)
        CType(writer, IO.TextWriter).WriteLine(CStr(text))
    End Sub

    Friend Shared Sub CloseStreamWriter(ByVal writer As Object)
        CType(writer, IO.StreamWriter).Close()
    End Sub

    Friend Shared Sub DisposeTextWriter(ByVal writer As Object)
        CType(writer, IO.TextWriter).Dispose()
    End Sub

    Friend Shared Function GetDirectoryNameOf(ByVal path As Object) As Object
        Return IO.Path.GetDirectoryName(CStr(path))
    End Function

    Friend Shared Function GetFileNameOf(ByVal path As Object) As Object
        Return IO.Path.GetFileName(CStr(path))
    End Function

    Friend Shared Function GetExecutingAssemblyObject() As Object
        Return System.Reflection.Assembly.GetExecutingAssembly()
    End Function

    Friend Shared Function GetAssemblyName(ByVal assembly As Object) As Object
        Return CType(assembly, System.Reflection.Assembly).GetName()
    End Function

    Friend Shared Function CreateMd5() As Object
        Return System.Security.Cryptography.MD5.Create()
    End Function

    Friend Shared Sub AppendText(ByVal builder As Object, ByVal text As Object)
        CType(builder, System.Text.StringBuilder).Append(CStr(text))
    End Sub

    Friend Shared Function BuilderToText(ByVal builder As Object) As Object
        Return CType(builder, System.Text.StringBuilder).ToString()
    End Function

End Class
End Namespace
