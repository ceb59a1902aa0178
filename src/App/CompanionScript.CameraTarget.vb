' Gives the rest of CompanionScript thin shared helpers that take loosely typed arguments, cast
' them to game wrapper types such as Entity, Ped, Vehicle, PedState and AnchorPoint, and forward a
' single call. A wrong runtime type therefore fails with an InvalidCastException inside the
' helper. The NativeBridge entity checks are the exception: they pass the raw object through
' without a cast. The nested CameraTarget holds one carrier: a primary entity, an optional vehicle
' and prop, and a list of AnchorPoint bearers. Its _stage field moves between two states:
' UpdatePosition takes a parked carrier from 101 to 201 by placing everything and loading a sound,
' ReleaseCarrier takes it back from 201 to 101, and CheckReady reports the state.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    ''' <summary>
    ''' Attaches instance to target at the given bone index, with position and rotation as offsets
    ''' from that bone. Both arguments must be Entity instances, or the cast throws.
    ''' </summary>
    Friend Shared Sub AttachEntity(ByVal instance As Object, ByVal target As Object, ByVal boneIndex As Integer, ByVal position As Vector3, ByVal rotation As Vector3)
        DirectCast(instance, Entity).AttachTo(DirectCast(target, Entity), boneIndex, position, rotation)
    End Sub

    Friend Shared Sub ResetRig(ByVal instance As Object)
        DirectCast(instance, CargoItem).UpdateFollowState()
    End Sub

    Friend Shared Sub RunDelayedTask(ByVal instance As Object)
        DirectCast(instance, Audio.NativeBridge.CallSiteCache).ProcessWaypointsInReverse()
    End Sub

    ''' <summary>
    ''' The argument must really be a List(Of CargoItem), because DirectCast does not convert other
    ''' collection types.
    ''' </summary>
    Friend Shared Function CountCargo(ByVal instance As Object) As Integer
        Return DirectCast(instance, List(Of CargoItem)).Count
    End Function

    Friend Shared Sub KillPed(ByVal instance As Object)
        DirectCast(instance, Ped).Kill()
    End Sub

    ''' <summary>
    ''' Forwards the control and flag to NativeBridge.SetOverlayKind without changing either.
    ''' </summary>
    Friend Shared Sub SetLocked(ByVal control As Audio.NativeBridge.ControlId, ByVal value As Boolean)
        Audio.NativeBridge.SetOverlayKind(control, value)
    End Sub

    Friend Shared Function SelectWeapon(ByVal instance As Object, ByVal weapon As WeaponHash) As Boolean
        Return DirectCast(instance, WeaponCollection).Select(weapon)
    End Function

    Friend Shared Sub SetRigOffset(ByVal instance As Object, ByVal position As Vector3)
        DirectCast(instance, PedState).SetPreviousPosition(position)
    End Sub

    ''' <summary>
    ''' Returns the PedState's HasFailed result unchanged.
    ''' </summary>
    Friend Shared Function IsRigReady(ByVal instance As Object) As Boolean
        Return DirectCast(instance, PedState).HasFailed()
    End Function

    Friend Shared Function IsSecondaryBindingReady(ByVal instance As Object) As Object
        Return DirectCast(instance, Audio.NativeBridge.ReportDocument.ReportItem).CheckSecondaryReady()
    End Function

    Friend Shared Sub ResetRigState(ByVal instance As Object)
        DirectCast(instance, PedState).UpdateMovement()
    End Sub

    Friend Shared Sub ApplyRigOffset(ByVal instance As Object, ByVal position As Vector3)
        DirectCast(instance, PedState).SetTargetPosition(position)
    End Sub

    ''' <summary>
    ''' ClearRigSlot and IsSlotFree map to StartTimer and StopTimer on the same PedState, and
    ''' StopTimer's result is returned as is.
    ''' </summary>
    Friend Shared Sub ClearRigSlot(ByVal instance As Object)
        DirectCast(instance, PedState).StartTimer()
    End Sub

    Friend Shared Function IsSlotFree(ByVal instance As Object) As Boolean
        Return DirectCast(instance, PedState).StopTimer()
    End Function

    ''' <summary>
    ''' ClearRigLinks and IsRigInvalid map to BeginWait and EndWait on the PedState, in the same
    ''' paired way as the timer helpers above.
    ''' </summary>
    Friend Shared Sub ClearRigLinks(ByVal instance As Object)
        DirectCast(instance, PedState).BeginWait()
    End Sub

    Friend Shared Function IsRigInvalid(ByVal instance As Object) As Boolean
        Return DirectCast(instance, PedState).EndWait()
    End Function

    Friend Shared Sub RunFormationWheel(ByVal instance As Object)
        DirectCast(instance, Audio.NativeBridge.FormationGroup).RunFrame()
    End Sub

    Friend Shared Function TakeWheelRefresh(ByVal instance As Object) As Boolean
        Return DirectCast(instance, Audio.NativeBridge.FormationGroup).TakeRefreshFlag()
    End Function

    ''' <summary>
    ''' Returns NativeBridge.GetHeading for this one position, widened to Double, so the result
    ''' depends on that position alone.
    ''' </summary>
    Friend Shared Function MeasureDistance(ByVal position As Vector3) As Double
        Return Audio.NativeBridge.GetHeading(position)
    End Function

    ''' <summary>
    ''' Uses the Vector2 equality operator, which compares components exactly, so values that differ
    ''' only by rounding count as unequal.
    ''' </summary>
    Friend Shared Function AreEqualVec2(ByVal first As Vector2, ByVal second As Vector2) As Boolean
        Return first = second
    End Function

    Friend Shared Function ToPlanarVec2(ByVal position As Vector3) As Vector2
        Return Audio.NativeBridge.ProjectToGroundPosition(position)
    End Function

    Friend Shared Function SubtractVec2(ByVal first As Vector2, ByVal second As Vector2) As Vector2
        Return first - second
    End Function

    Friend Shared Function AddVec2(ByVal first As Vector2, ByVal second As Vector2) As Vector2
        Return first + second
    End Function

    Friend Shared Function MinFloat(ByVal first As Single, ByVal second As Single) As Single
        Return System.Math.Min(first, second)
    End Function

    Friend Shared Function MaxDouble(ByVal first As Double, ByVal second As Double) As Double
        Return System.Math.Max(first, second)
    End Function

    Friend Shared Function ScaleVec2(ByVal vector As Vector2, ByVal factor As Single) As Vector2
        Return vector * factor
    End Function

    ''' <summary>
    ''' Color.FromArgb throws ArgumentException when any of the four components is outside 0 to 255,
    ''' so callers must clamp first.
    ''' </summary>
    Friend Shared Function MakeColor(ByVal alpha As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(alpha, red, green, blue)
    End Function

    Friend Shared Function ColorsDiffer(ByVal first As System.Drawing.Color, ByVal second As System.Drawing.Color) As Boolean
        Return first <> second
    End Function

    Friend Shared Function CanPedInteract(ByVal instance As Object) As Boolean
        Return DirectCast(instance, Scripts.PedInteraction).CanInteract()
    End Function

    Friend Shared Function GetEntityHandle(ByVal instance As Object) As Integer
        Return DirectCast(instance, Entity).Handle
    End Function

    Friend Shared Function IsInvalidTarget(ByVal instance As Object) As Boolean
        ' Returns IsPedEntity for the raw object, so True here means the object is a ped as
        ' NativeBridge judges it. No cast happens, so any object can be passed.
        Return Audio.NativeBridge.IsPedEntity(instance)
    End Function

    Friend Shared Function IsVehicleTarget(ByVal instance As Object) As Boolean
        Return Audio.NativeBridge.IsVehicleEntity(instance)
    End Function

    Friend Shared Function IsNativeEntityValid(ByVal entity As Object) As Boolean
        Return Audio.NativeBridge.IsEntityValid(entity)
    End Function

    Friend Shared Function GetPlayerCharacter(ByVal player As Object) As Object
        Return DirectCast(player, Player).Character
    End Function

    Friend Shared Function IsEntityInWater(ByVal entity As Object) As Boolean
        Return DirectCast(entity, Entity).IsInWater
    End Function

    Friend Shared Function AddVector(ByVal first As Vector3, ByVal second As Vector3) As Vector3
        Return first + second
    End Function

    Friend Shared Function SubtractVector(ByVal first As Vector3, ByVal second As Vector3) As Vector3
        Return first - second
    End Function

    Friend Shared Function ScaleVector(ByVal vector As Vector3, ByVal factor As Single) As Vector3
        Return vector * factor
    End Function

    Friend Shared Function NormalizeVector(ByVal vector As Vector3) As Vector3
        Return Vector3.Normalize(vector)
    End Function

    Friend Shared Function GetWorldDown() As Vector3
        Return Vector3.WorldDown
    End Function

    Friend Shared Function GetWorldUp() As Vector3
        Return Vector3.WorldUp
    End Function

    Friend Shared Function GetZeroVector() As Vector3
        Return Vector3.Zero
    End Function

    Friend Shared Function GetRelativeTop() As Vector3
        Return Vector3.RelativeTop
    End Function

    Friend Shared Function GetRelativeLeft() As Vector3
        Return Vector3.RelativeLeft
    End Function

    ''' <summary>
    ''' Rotation in degrees to the unit direction it faces.
    ''' </summary>
    Friend Shared Function ConvertVector(ByVal rotation As Vector3) As Vector3
        Return Audio.NativeBridge.RotationToDirection(rotation)
    End Function

    Friend Shared Function VectorEquals(ByVal first As Vector3, ByVal second As Vector3) As Boolean
        Return first = second
    End Function

    ''' <summary>
    ''' Hands the direction and the Double to NativeBridge.WithRotation and does no scaling of its
    ''' own.
    ''' </summary>
    Friend Shared Function ScaleByDouble(ByVal direction As Vector3, ByVal roll As Double) As Vector3
        Return Audio.NativeBridge.WithRotation(direction, roll)
    End Function

    Friend Shared Function GetPosition(ByVal entity As Object) As Vector3
        Return DirectCast(entity, Entity).Position
    End Function

    Friend Shared Function GetEntityRotation(ByVal entity As Object) As Vector3
        Return DirectCast(entity, Entity).Rotation
    End Function

    Friend Shared Sub SetEntityRotation(ByVal entity As Object, ByVal rotation As Vector3)
        DirectCast(entity, Entity).Rotation = rotation
    End Sub

    Friend Shared Function GetEntityModel(ByVal entity As Object) As Model
        Return DirectCast(entity, Entity).Model
    End Function

    Friend Shared Function GetOffsetInWorld(ByVal entity As Object, ByVal offset As Vector3) As Vector3
        Return DirectCast(entity, Entity).GetOffsetInWorldCoords(offset)
    End Function

    Friend Shared Sub SetFreezePosition(ByVal entity As Object, ByVal value As Boolean)
        DirectCast(entity, Entity).FreezePosition = value
    End Sub

    Friend Shared Sub SetVelocity(ByVal entity As Object, ByVal velocity As Vector3)
        DirectCast(entity, Entity).Velocity = velocity
    End Sub

    Friend Shared Sub DetachEntity(ByVal entity As Object)
        DirectCast(entity, Entity).Detach()
    End Sub

    Friend Shared Sub DeleteEntity(ByVal entity As Object)
        DirectCast(entity, Entity).Delete()
    End Sub

    Friend Shared Sub SetHeading(ByVal entity As Object, ByVal heading As Single)
        DirectCast(entity, Entity).Heading = heading
    End Sub

    Friend Shared Function GetHeading(ByVal entity As Object) As Single
        Return DirectCast(entity, Entity).Heading
    End Function

    Friend Shared Function IsVisible(ByVal entity As Object) As Boolean
        Return DirectCast(entity, Entity).IsVisible
    End Function

    Friend Shared Sub SetVisible(ByVal entity As Object, ByVal value As Boolean)
        DirectCast(entity, Entity).IsVisible = value
    End Sub

    ''' <summary>
    ''' Delegates to GetBonePosition, which is defined elsewhere in CompanionScript.
    ''' </summary>
    Friend Shared Function GetBoneCoord2(ByVal ped As Object, ByVal bone As Bone) As Vector3
        Return GetBonePosition(ped, bone)
    End Function

    ''' <summary>
    ''' Random.Next treats maxValue as exclusive, so RandomNext(r, -10, 11) yields -10 through 10. A
    ''' minValue greater than maxValue throws ArgumentOutOfRangeException.
    ''' </summary>
    Friend Shared Function RandomNext(ByVal generator As Object, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Return DirectCast(generator, Random).Next(minValue, maxValue)
    End Function

    ''' <summary>
    ''' The arguments must already be an InputArgument array. A plain Object() array fails the
    ''' DirectCast even when its items are InputArguments.
    ''' </summary>
    Friend Shared Sub CallNative(ByVal hash As Hash, ByVal arguments As Object)
        [Function].Call(hash, DirectCast(arguments, InputArgument()))
    End Sub

    ''' <summary>
    ''' Converts through InputArgument's operator for Vehicle, so the result can go into the
    ''' InputArgument arrays that UpdatePosition builds for native calls.
    ''' </summary>
    Friend Shared Function WrapVehicleArg(ByVal vehicle As Object) As Object
        Return CType(DirectCast(vehicle, Vehicle), InputArgument)
    End Function

    Friend Shared Function WrapBoolArg(ByVal value As Boolean) As Object
        Return CType(value, InputArgument)
    End Function

    Friend Shared Function CreateProp(ByVal model As Model, ByVal position As Vector3, ByVal dynamic As Boolean, ByVal placeOnGround As Boolean) As Object
        Return World.CreateProp(model, position, dynamic, placeOnGround)
    End Function

    Friend Shared Function CreateVehicle(ByVal model As Model, ByVal position As Vector3) As Object
        Return World.CreateVehicle(model, position)
    End Function

    Friend Shared Function GetPedTask(ByVal ped As Object) As Object
        Return DirectCast(ped, Ped).Task
    End Function

    Friend Shared Sub WaitTasks(ByVal tasks As Object, ByVal milliseconds As Integer)
        DirectCast(tasks, Tasks).Wait(milliseconds)
    End Sub

    ''' <summary>
    ''' The settings folder, where the script keeps its sound and texture files.
    ''' </summary>
    Friend Shared Function GetNativeHandle() As Object
        Return Audio.NativeBridge.BuildStatusText()
    End Function

    Friend Shared Function ConcatStrings(ByVal first As Object, ByVal second As Object) As Object
        ' CStr turns each side into a String before joining them. UpdatePosition uses this to
        ' build the path it passes to LoadPlayer.
        Return CStr(first) & CStr(second)
    End Function

    Friend Shared Function GetNow() As DateTime
        Return GetCurrentTime()
    End Function

    ''' <summary>
    ''' The object must be a System.Media.SoundPlayer. ReleaseCarrier stops the object that
    ''' UpdatePosition stored in _pickupTarget through this helper.
    ''' </summary>
    Friend Shared Sub StopSound(ByVal player As Object)
        DirectCast(player, System.Media.SoundPlayer).Stop()
    End Sub

    Friend Shared Sub ShowSubtitle(ByVal message As Object)
        UI.ShowSubtitle(CStr(message))
    End Sub

    ''' <summary>
    ''' Returns the localized StringTable entry for id, the same lookup UpdatePosition makes with
    ''' 28628. No hashing happens here.
    ''' </summary>
    Friend Shared Function HashOf(ByVal id As Integer) As Object
        Return Localization.StringTable.GetString(id)
    End Function

    Friend Shared Sub SetTimeScale(ByVal scale As Single)
        Game.TimeScale = scale
    End Sub

    ''' <summary>
    ''' UpdatePosition calls this once per anchor after the vehicle, primary entity and prop have
    ''' been placed, so each bearer ticks against the new positions.
    ''' </summary>
    Friend Shared Sub UpdateGuard(ByVal anchor As Object)
        DirectCast(anchor, CameraTarget.AnchorPoint).Tick()
    End Sub

    ''' <summary>
    ''' ReleaseCarrier calls this once per anchor before moving the primary entity, vehicle and prop
    ''' away, so each AnchorPoint releases its ped first.
    ''' </summary>
    Friend Shared Sub DetachGuard(ByVal anchor As Object)
        DirectCast(anchor, CameraTarget.AnchorPoint).ReleasePed()
    End Sub

    Friend Shared Sub SetGuardProp(ByVal anchor As Object, ByVal target As Object)
        DirectCast(anchor, CameraTarget.AnchorPoint).AttachToProp(DirectCast(target, Prop))
    End Sub

    Friend Shared Function GetGuardDistance(ByVal anchor As Object) As Double
        Return DirectCast(anchor, CameraTarget.AnchorPoint).MeasureHeight()
    End Function

    Partial Private Class CameraTarget
        ''' <summary>
        ''' The carrier's mode: the vehicle the bearers ride, or on foot. The code names the same
        ''' modes in five word sets (status texts, vehicle kinds, bearer poses, camera distances
        ''' and the placement stages); names for the same mode share one value.
        ''' </summary>
        Public Enum CarrierMode
            None = 0
            ''' <summary>
            ''' Because names share values, a test such as Phase = CarrierMode.Aguardando is also
            ''' true for Idle, Standby, OnFoot and Walking. UpdatePosition's phase checks rely on
            ''' this.
            ''' </summary>
            Idle = 1
            Standby = 1
            OnFoot = 1
            Walking = 1
            Aguardando = 1
            ''' <summary>
            ''' Value 2 is the mode whose vehicle UpdatePosition settles onto the ground instead of
            ''' launching or freezing it.
            ''' </summary>
            Car = 2
            Carrying = 2
            Driving = 2
            iniciandoReabastecimento = 2
            ''' <summary>
            ''' Values 3 and 5 are the modes whose vehicle UpdatePosition launches forward and
            ''' upward.
            ''' </summary>
            Motorcycle = 3
            Riding = 3
            Lifting = 3
            carregando = 3
            Invisible = 4
            Marching = 4
            Approaching = 4
            Running = 4
            Aircraft = 5
            Dancing = 5
            Flying = 5
            indoDescarrgaar = 5
            ''' <summary>
            ''' Value 6 is the only mode whose vehicle spawn height depends on whether the player
            ''' character is in water.
            ''' </summary>
            Boat = 6
            Lowering = 6
            enchendo = 6
            Truck = 7
            Finished = 7
        End Enum

        ''' <summary>
        ''' The constructor stamps _lastCheck with Now. _checkTime is stamped by UpdatePosition each
        ''' time a carrier goes active.
        ''' </summary>
        Private _lastCheck As DateTime
        Private _checkTime As DateTime
        ''' <summary>
        ''' Public, and reset to Now on each activation in UpdatePosition.
        ''' </summary>
        Public _lastUpdate As DateTime
        ''' <summary>
        ''' ReleaseCarrier casts PrimaryEntity to Entity without a check, so it must be a live
        ''' entity at release. Vehicle and Prop are tested with IsNativeEntityValid first and may be
        ''' absent.
        ''' </summary>
        Public PrimaryEntity As Object
        Private _heading As Double
        Public Vehicle As Object
        Public Prop As Object
        Public Pedestrian As Object
        Private _isFrozen As Boolean
        ''' <summary>
        ''' The constructor requests only _carModelPrimary and _carModelSecondary.
        ''' </summary>
        Private _carModelPrimary As Model
        Private _carModelSecondary As Model
        Private _trailerModel As Model
        Private _bikeModel As Model
        Private _barrierModel As Model
        Private _coneModel As Model
        Private _boatModel As Model
        Private _rampModel As Model
        ''' <summary>
        ''' The bearers for this carrier. GetFirstAnchorPosition reads index 0, and UpdatePosition
        ''' and ReleaseCarrier walk the whole list in order.
        ''' </summary>
        Private _anchorPoints As List(Of AnchorPoint)
        ''' <summary>
        ''' Holds the sound player from LoadPlayer after an activation. It stays Nothing until the
        ''' first one, and ReleaseCarrier checks for that before stopping it.
        ''' </summary>
        Private _pickupTarget As Object
        ''' <summary>
        ''' Values used here: 0 after construction, 101 when parked and ready to place, 201 while
        ''' active, and at most 7 after a non-activating UpdatePosition.
        ''' </summary>
        Private _stage As Byte
        Private _levelIndex As Short
        Private _pendingLevel As Short
        Public Origin As Vector3
        ''' <summary>
        ''' Set when UpdatePosition runs outside stage 101, and cleared by activation and by
        ''' ReleaseCarrier. CheckReady returns it in non-strict mode.
        ''' </summary>
        Private _isAborted As Boolean
        Private _isArmed As Boolean
        Public Phase As CarrierMode

        ''' <summary>
        ''' A new carrier in the given mode at position. The bearers, prop and vehicle are made
        ''' by RunSequence, which must finish setup within 2 s of this, so the two models it
        ''' waits on are requested here. Nothing in this build names the models, so they are the
        ''' project's choice: the coffin, the bearers, and each phase's vehicle.
        ''' </summary>
        Public Sub New(ByVal mode As CarrierMode, ByVal position As Vector3)
            ' _stage keeps its default of 0 here, so UpdatePosition will not activate this carrier
            ' until _stage has been set to 101.
            Phase = mode
            Origin = position
            _anchorPoints = New List(Of AnchorPoint)
            _carModelPrimary = New Model("prop_coffin_01")
            _carModelSecondary = New Model("s_m_m_highsec_01")
            _trailerModel = New Model("romero")
            _barrierModel = New Model("bati")
            _coneModel = New Model("cargoplane")
            _boatModel = New Model("tug")
            _rampModel = New Model("flatbed")
            ' Request only starts loading, so the two models may not be ready when the constructor
            ' returns.
            _carModelPrimary.Request()
            _carModelSecondary.Request()
            _pendingLevel = 0
            _levelIndex = 1
            _lastCheck = Now
        End Sub

        Public Function GetFirstAnchorPosition() As Vector3
            ' An offset of zero from the ped gives its world position. The list must not be empty,
            ' or indexing throws ArgumentOutOfRangeException.
            Return GetOffsetInWorld(_anchorPoints(0).Ped, Vector3.Zero)
        End Function

        Public Sub UpdatePosition(ByVal position As Vector3)
            ' Only a parked carrier at stage 101 is placed. The method switches it to 201 and
            ' returns early.
            If _stage = 101 Then
                _stage = 201
                _isAborted = False
                Origin = position
                ' Value 1 modes have no vehicle to place, so the primary entity goes straight to
                ' the target position.
                If Phase = CarrierMode.Aguardando Then
                    Audio.NativeBridge.SetLocation(PrimaryEntity, position, False)
                ElseIf Audio.NativeBridge.IsEntityValid(Vehicle) Then
                    If Phase = CarrierMode.enchendo Then
                        ' In water the vehicle sits 2.6 m below the target, so (10, 20, 0) becomes
                        ' (10, 20, -2.6). On land the point is raised 20 m, passed through
                        ' SnapToGround, then lowered 1.6 m.
                        If IsEntityInWater(GetPlayerCharacter(Game.Player)) Then
                            position = AddVector(position, ScaleVector(Vector3.WorldDown, 2.6F))
                        Else
                            position = Audio.NativeBridge.SnapToGround(AddVector(position, ScaleVector(Vector3.WorldUp, 20.0F)))
                            position = AddVector(position, ScaleVector(GetWorldDown(), 1.6F))
                        End If
                    End If
                    Audio.NativeBridge.SetLocation(Vehicle, position, False)
                    ' The rotation is read after the move, and its X is zeroed for every vehicle
                    ' model.
                    Dim rotation As Vector3 = GetEntityRotation(Vehicle)
                    rotation.X = 0.0F
                    Dim vehicleModel As Model = GetEntityModel(Vehicle)
                    ' Planes get a random Y from -10 to 10 and an X of -3.
                    If vehicleModel.IsPlane Then
                        rotation.Y = RandomNext(_random, -10, 11)
                        rotation.X = -3.0F
                        ' Both native calls on planes take the vehicle and False. CallNative and
                        ' Function.Call reach the same native call path, since both take an
                        ' InputArgument array.
                        CallNative(CType(5352284360007020277UL, Hash), New InputArgument() {WrapVehicleArg(Vehicle), WrapBoolArg(False)})
                        GTA.Native.Function.Call(CType(9939806898937026522UL, Hash), New InputArgument() {WrapVehicleArg(Vehicle), WrapBoolArg(False)})
                    End If
                    SetEntityRotation(Vehicle, rotation)
                    ' Puts the primary entity at a fixed point in the vehicle's local frame,
                    ' 2.9349 m along its forward axis and 7.665 m down, using the position and
                    ' rotation just set.
                    Audio.NativeBridge.SetLocation(PrimaryEntity, GetOffsetInWorld(Vehicle, New Vector3(0.0F, 2.9349F, -7.665F)), False)
                    ' The vehicle is unfrozen and made visible before its phase decides whether it
                    ' moves or is frozen again.
                    SetFreezePosition(Vehicle, False)
                    Audio.NativeBridge.SetEntityVisibility(Vehicle, True, True)
                    ' Value 2 gets a 0.1 m/s downward push and is placed on the ground. Values 3
                    ' and 5 are launched. All other vehicle modes, including 6, are frozen in
                    ' place.
                    If Phase = CarrierMode.iniciandoReabastecimento Then
                        SetVelocity(Vehicle, GetWorldDown() * 0.1F)
                        DirectCast(Vehicle, GTA.Vehicle).PlaceOnGround()
                    ElseIf Phase = CarrierMode.carregando OrElse Phase = CarrierMode.indoDescarrgaar Then
                        ' The velocity is the facing direction times 5 plus 2 upward, so a vehicle
                        ' facing (0, 1, 0) gets (0, 5, 2) m/s.
                        SetVelocity(Vehicle, AddVector(ScaleVector(ConvertVector(GetEntityRotation(Vehicle)), 5.0F), GetWorldUp() * 2.0F))
                    Else
                        SetFreezePosition(Vehicle, True)
                    End If
                End If
                ' The prop is unfrozen but not moved here. ReleaseCarrier leaves it detached and
                ' frozen.
                If IsNativeEntityValid(Prop) Then
                    DirectCast(Prop, Entity).FreezePosition = False
                End If
                For Each anchor As AnchorPoint In _anchorPoints
                    UpdateGuard(anchor)
                Next
                ' Yields one frame so the placements and anchor ticks happen before the sound is
                ' loaded and the timestamps are taken.
                Script.Wait(0)
                _pickupTarget = Audio.NativeBridge.LoadPlayer(ConcatStrings(GetNativeHandle(), Localization.StringTable.GetString(28628)), False)
                _checkTime = GetNow()
                _isArmed = True
                _lastUpdate = Now
                Return
            End If
            ' When the carrier is not parked, an active carrier at 201 drops to 7 and is marked
            ' aborted with the new origin. Stages 0 to 7 keep their value.
            If _stage > 7 Then
                _stage = 7
            End If
            _isAborted = True
            Origin = position
        End Sub

        Public Sub ReleaseCarrier()
            ' Time scale and Phase are reset on every call, even when the carrier is not active.
            ' The rest runs only from stage 201.
            Game.TimeScale = 1.0F
            _isAborted = False
            Phase = CarrierMode.Aguardando
            If _stage <> 201 Then
                Return
            End If
            ' Going back to 101 lets the next UpdatePosition place the carrier again.
            _stage = 101
            If _pickupTarget IsNot Nothing Then
                StopSound(_pickupTarget)
            End If
            For Each anchor As AnchorPoint In _anchorPoints
                DetachGuard(anchor)
            Next
            ' These parking points are absolute, not relative: WorldDown * 35 is (0, 0, -35). The
            ' primary entity, vehicle and prop end 35, 40 and 45 m below the world origin, apart
            ' from each other.
            Audio.NativeBridge.SetLocation(PrimaryEntity, ScaleVector(GetWorldDown(), 35.0F), False)
            DirectCast(PrimaryEntity, Entity).FreezePosition = True
            If IsNativeEntityValid(Vehicle) Then
                Audio.NativeBridge.SetLocation(Vehicle, ScaleVector(GetWorldDown(), 40.0F), False)
                SetFreezePosition(Vehicle, True)
            End If
            If IsNativeEntityValid(Prop) Then
                ' Detaching before freezing and moving lets the prop leave whatever it was
                ' attached to.
                DetachEntity(Prop)
                DirectCast(Prop, Entity).FreezePosition = True
                Audio.NativeBridge.SetLocation(Prop, Vector3.WorldDown * 45.0F, False)
            End If
        End Sub

        ''' <summary>
        ''' With strict, only stage 201 counts. Without strict, an aborted placement also counts:
        ''' UpdatePosition at stage 201 followed by CheckReady(False) returns True, while
        ''' CheckReady(True) returns False.
        ''' </summary>
        Public Function CheckReady(ByVal strict As Boolean) As Boolean
            If _stage = 201 Then
                Return True
            End If
            If Not strict Then
                Return _isAborted
            End If
            Return False
        End Function
    End Class
End Class
End Namespace
