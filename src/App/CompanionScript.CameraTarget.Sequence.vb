' Runs a per-tick state machine, keyed on `_stage`, that builds, readies and then drives a carried
' prop scene around a primary entity. Stages 0–6 each add one anchor point. Stage 7 spawns the
' primary entity, the prop and, depending on `Phase`, a vehicle. Stage 8 waits until those
' entities and every bearer ped exist, then moves to the idle stage 101. Stage 201 runs the scene
' itself, placing the primary entity at a bearer-derived carry position on every call.
' `ReleaseEntities` deletes everything the sequence created.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Audio

Namespace App
    Partial Public Class CompanionScript
        Inherits Script

        Partial Private Class CameraTarget

            Public Sub RunSequence()
                Dim currentTime As Date
                Dim point As AnchorPoint
                Dim rotation As Vector3
                Dim vehicleModel As Model
                Dim allReady As Boolean
                Dim carryPosition As Vector3
                Dim armPosition As Vector3
                Dim frontPosition As Vector3
                Dim direction As Vector3
                Dim roll As Double
                Dim elapsed As TimeSpan
                Dim guardDistance As Double

                ' Stages below 101 are guarded by a 2-second limit measured from `_lastCheck`,
                ' which this method never updates. If that limit is exceeded, a subtitle is shown
                ' and `_stage` goes back to 0, but `_anchorPoints` is not cleared.
                If _stage < 101 Then
                    currentTime = Now
                    elapsed = currentTime.Subtract(_lastCheck)
                    If elapsed.TotalMilliseconds > 2000 Then
                        ShowSubtitle(HashOf(28652))
                        _stage = 0
                        Return
                    End If
                End If

                ' Adds one anchor point per call, and only once the secondary model has loaded.
                ' Starting from 0, this yields seven points before stage 7.
                If _stage < 7 Then
                    If _carModelSecondary.IsLoaded Then
                        point = New AnchorPoint(_carModelSecondary, Me)
                        _pendingLevel += 1S
                        ' `_pendingLevel` cycles -1, 0, 1, and `_levelIndex` flips sign each time
                        ' the cycle wraps. For example, from 0 and 1 the next point gets offset
                        ' (0.4, -0.98, 0.2). The point after that wraps to -1 and -1, giving
                        ' (-0.4, 0.98, 0.2).
                        If _pendingLevel > 1 Then
                            _pendingLevel = -1
                            _levelIndex *= -1S
                        End If
                        point.Offset = New Vector3(CSng(_levelIndex * 0.4), CSng(_pendingLevel * -0.98), 0.2F)
                        _anchorPoints.Add(point)
                        _stage += CByte(1)
                    End If
                ElseIf _stage = 7 Then
                    ' `_stage` becomes 8 as soon as the primary model is loaded. Each entity below
                    ' is therefore created at most once per pass, and only if it is not already
                    ' valid.
                    If Not _carModelPrimary.IsLoaded Then Return
                    _stage = 8
                    If Not IsNativeEntityValid(PrimaryEntity) Then
                        PrimaryEntity = CreateProp(_carModelPrimary, NativeBridge.SnapPointToGround(AddVector(Origin, GetWorldUp())), False, False)
                    End If
                    If Not IsNativeEntityValid(Prop) Then
                        Prop = World.CreateProp(CType(DirectCast(NativeBridge._eventTarget, String), Model), NativeBridge.GetRandomSpawnPoint(50, 15, True), False, False)
                    End If
                    If Not IsNativeEntityValid(Vehicle) Then
                        ' `OnFoot` has no case here, so no vehicle is spawned and `_isFrozen`
                        ' keeps whatever value it already had.
                        Select Case Phase
                            Case CarrierMode.Car, CarrierMode.Invisible
                                Vehicle = CreateVehicle(_trailerModel, NativeBridge.GetRandomSpawnPoint(150, 15, True))
                                _isFrozen = True
                            Case CarrierMode.Motorcycle
                                Vehicle = CreateVehicle(_barrierModel, NativeBridge.GetRandomSpawnPoint(150, 15, True))
                                _isFrozen = True
                            Case CarrierMode.Aircraft
                                Vehicle = CreateVehicle(_coneModel, NativeBridge.GetRandomSpawnPoint(150, 15, True))
                                _isFrozen = True
                            Case CarrierMode.Boat
                                Vehicle = World.CreateVehicle(_boatModel, NativeBridge.GetRandomSpawnPoint(150, 15, True))
                                _isFrozen = True
                            Case CarrierMode.Truck
                                Vehicle = CreateVehicle(_rampModel, NativeBridge.GetRandomSpawnPoint(150, 15, True))
                                _isFrozen = True
                        End Select
                    End If
                ElseIf _stage = 8 Then
                    ' Stage 8 returns early until the primary entity and prop exist, plus the
                    ' vehicle when `_isFrozen` is set. Every step below then repeats on each call
                    ' until all bearers are valid.
                    If Not IsNativeEntityValid(PrimaryEntity) Then Return
                    If Not IsNativeEntityValid(Prop) Then Return
                    If _isFrozen Then
                        If Not IsNativeEntityValid(Vehicle) Then Return
                    End If
                    allReady = True
                    SetFreezePosition(PrimaryEntity, True)
                    NativeBridge.SetEntityVisibility(PrimaryEntity, False, True)
                    ' The heading starts from the primary entity and is replaced by the vehicle's
                    ' heading when a vehicle exists. Stage 201 reuses it in `OnFoot` mode.
                    _heading = CType(PrimaryEntity, Entity).Heading
                    If IsNativeEntityValid(Vehicle) Then
                        SetFreezePosition(Vehicle, True)
                        NativeBridge.SetEntityVisibility(Vehicle, False, True)
                        _heading = GetHeading(Vehicle)
                        If Not IsNativeEntityValid(Pedestrian) Then
                            Pedestrian = NativeBridge.CreatePedModelInVehicleSeat(CType(&H9B810FA2UI, PedHash), Vehicle, NativeBridge.PedAttribute.Mission, VehicleSeat.Driver)
                        End If
                        NativeBridge.SetEntityFlags(Vehicle, False, False, True, False, False, False, False, False)
                        AttachProp()
                    End If
                    ' A single missing bearer ped keeps the sequence in stage 8. With an empty
                    ' list, `allReady` stays True.
                    For Each bearer As AnchorPoint In _anchorPoints
                        If Not NativeBridge.IsEntityValid(bearer.Ped) Then
                            allReady = False
                            Exit For
                        End If
                    Next
                    If allReady Then
                        _stage = 101
                    End If
                ElseIf _stage = 101 Then
                    ' Idle stage: the sequence only follows `Origin` after an abort and keeps the
                    ' driver waiting.
                    If _isAborted Then
                        UpdatePosition(Origin)
                    End If
                    If IsNativeEntityValid(Pedestrian) Then
                        CType(Pedestrian, Ped).Task.Wait(1000)
                    End If
                ElseIf _stage = 201 Then
                    ' The prop is reattached and re-hidden on every tick of the running stage.
                    AttachProp()
                    CallNative(CType(13037318497635138437UL, Hash), New InputArgument() {})
                    currentTime = GetNow()
                    elapsed = currentTime.Subtract(_checkTime)
                    ' For the first 8 seconds after `_checkTime`, the time scale is forced to 0.05
                    ' on every tick. After that, it is restored to 1.0 once, because `_isArmed` is
                    ' cleared at the same time.
                    If elapsed.TotalSeconds >= 8 Then
                        If _isArmed Then
                            _isArmed = False
                            SetTimeScale(1.0F)
                        End If
                    Else
                        SetTimeScale(0.05F)
                    End If
                    If IsNativeEntityValid(Pedestrian) Then
                        WaitTasks(GetPedTask(Pedestrian), 1000)
                    End If
                    If IsNativeEntityValid(Vehicle) Then
                        ' Aircraft are frozen, with pitch and roll zeroed and yaw kept, so they
                        ' hold a level attitude.
                        If Phase = CarrierMode.Aircraft Then
                            SetFreezePosition(Vehicle, True)
                            rotation = GetEntityRotation(Vehicle)
                            rotation.X = 0F
                            rotation.Y = 0F
                            SetEntityRotation(Vehicle, rotation)
                        End If
                        If Phase = CarrierMode.Invisible Then
                            If IsVisible(Vehicle) Then
                                SetVisible(Vehicle, False)
                            End If
                        Else
                            CType(Vehicle, GTA.Vehicle).EngineRunning = True
                            vehicleModel = CType(Vehicle, Entity).Model
                            If vehicleModel.IsPlane Then
                                CallNative(CType(11635127903352186381UL, Hash), New InputArgument() {CType(WrapVehicleArg(Vehicle), InputArgument), 1})
                            End If
                        End If
                    End If

                    carryPosition = New Vector3()
                    guardDistance = -1
                    ' Each guard gets the primary entity. The distance read from the first anchor
                    ' (index 0), if it is not negative, is applied to every later anchor's ped. If
                    ' the first distance is negative, the later anchors are left unchanged.
                    For Each guard As AnchorPoint In _anchorPoints
                        ' Exceptions are swallowed per anchor, so one failing ped does not stop
                        ' the others from being handled.
                        Try
                            SetGuardProp(guard, PrimaryEntity)
                            If _anchorPoints.IndexOf(guard) = 0 Then
                                If Not (GetGuardDistance(guard) < 0) Then
                                    guardDistance = GetGuardDistance(guard)
                                End If
                            ElseIf Not (guardDistance < 0) Then
                                NativeBridge.SetPedStat(guard.Ped, Localization.StringTable.GetString(28716), Localization.StringTable.GetString(28752), guardDistance)
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    For Each bearer As AnchorPoint In _anchorPoints
                        Try
                            ' Only the first bearer whose bone lookups succeed defines
                            ' `carryPosition`. Every later bearer is skipped because the vector is
                            ' no longer zero. If all of them throw, the primary entity is placed
                            ' at the zero vector.
                            If VectorEquals(carryPosition, New Vector3()) Then
                                armPosition = GetBoneCoord2(bearer.Ped, Bone.SKEL_L_UpperArm)
                                Dim rootPosition As Vector3 = GetBoneCoord2(bearer.Ped, Bone.SKEL_ROOT)
                                ' `forward` is the unit vector from the bearer's position to a
                                ' point offset by the relative top plus 0.35 of the relative left.
                                ' The carry point lies 1.185 units along it from the root bone,
                                ' raised to 0.35 above the left upper arm.
                                Dim forward As Vector3 = NormalizeVector(SubtractVector(GetOffsetInWorld(bearer.Ped, AddVector(GetRelativeTop(), ScaleVector(GetRelativeLeft(), 0.35F))), GetPosition(bearer.Ped)))
                                carryPosition = rootPosition + ScaleVector(forward, 1.185F)
                                carryPosition.Z = CSng(armPosition.Z + 0.35)
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' Outside `OnFoot`, the orientation comes from the direction between anchor 0
                    ' and anchor 5. This requires at least six anchor points; that indexing is not
                    ' inside a `Try`.
                    If Phase <> CarrierMode.OnFoot Then
                        NativeBridge.SetLocation(PrimaryEntity, carryPosition, False)
                        frontPosition = GetOffsetInWorld(_anchorPoints(0).Ped, GetZeroVector())
                        direction = NormalizeVector(GetOffsetInWorld(_anchorPoints(5).Ped, GetZeroVector()) - frontPosition)
                        roll = 0
                        ' `roll` is -2 for motorcycles and 0 otherwise, and the entity's rotation
                        ' is the result of `ScaleByDouble` applied to the direction and `roll`.
                        If Phase = CarrierMode.Motorcycle Then
                            roll = -2
                        End If
                        SetEntityRotation(PrimaryEntity, ScaleByDouble(direction, roll))
                    Else
                        ' On foot, the primary entity keeps the heading captured in stage 8
                        ' instead of following the bearers.
                        NativeBridge.SetLocation(PrimaryEntity, carryPosition, False)
                        SetHeading(PrimaryEntity, CSng(_heading))
                    End If
                    ' The primary entity was hidden in stage 8 and becomes visible only here, once
                    ' it has been placed.
                    If Not IsVisible(PrimaryEntity) Then
                        CType(PrimaryEntity, Entity).IsVisible = True
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Fixes the prop to the vehicle at a per-mode offset, with `Car` and `Invisible`
            ''' sharing one offset. No attachment happens without a valid vehicle or in `OnFoot`
            ''' mode. In every case the prop is hidden afterwards.
            ''' </summary>
            Private Sub AttachProp()
                If NativeBridge.IsEntityValid(Vehicle) Then
                    If Phase = CarrierMode.Motorcycle Then
                        CType(Prop, Entity).AttachTo(CType(Vehicle, Entity), 0, New Vector3(0F, 1.02F, 2.04F), New Vector3(0F, 0F, 90.0F))
                    ElseIf Phase = CarrierMode.Car Then
                        AttachEntity(Prop, Vehicle, 0, New Vector3(0F, 2.765F, 1.36F), New Vector3(0F, 0F, 0F))
                    ElseIf Phase = CarrierMode.Invisible Then
                        AttachEntity(Prop, Vehicle, 0, New Vector3(0F, 2.765F, 1.36F), New Vector3(0F, 0F, 0F))
                    ElseIf Phase = CarrierMode.Aircraft Then
                        AttachEntity(Prop, Vehicle, 0, New Vector3(0F, 2.765F, 14.07F), New Vector3(0F, 0F, 0F))
                    ElseIf Phase = CarrierMode.Boat Then
                        CType(Prop, Entity).AttachTo(CType(Vehicle, Entity), 0, New Vector3(0F, 0F, 1.835F), New Vector3(0F, 0F, 0F))
                    ElseIf Phase = CarrierMode.Truck Then
                        CType(Prop, Entity).AttachTo(CType(Vehicle, Entity), 0, New Vector3(0F, 0F, 1.3555F), New Vector3(0F, 0F, 0F))
                    End If
                End If
                ' This visibility check runs whether or not the attachment above happened.
                If CType(Prop, Entity).IsVisible Then
                    SetVisible(Prop, False)
                End If
            End Sub

            ''' <summary>
            ''' Stops any sound player stored in `_pickupTarget` and deletes each valid entity the
            ''' sequence owns. The `_anchorPoints` list is left with its entries.
            ''' </summary>
            Public Sub ReleaseEntities()
                If _pickupTarget IsNot Nothing Then
                    CType(_pickupTarget, System.Media.SoundPlayer).Stop()
                End If
                _pickupTarget = Nothing
                If NativeBridge.IsEntityValid(PrimaryEntity) Then
                    CType(PrimaryEntity, Entity).Delete()
                End If
                For Each bearer As AnchorPoint In _anchorPoints
                    If IsNativeEntityValid(bearer.Ped) Then
                        DeleteEntity(bearer.Ped)
                    End If
                Next
                If IsNativeEntityValid(Prop) Then
                    DeleteEntity(Prop)
                End If
                If IsNativeEntityValid(Pedestrian) Then
                    DeleteEntity(Pedestrian)
                End If
                If IsNativeEntityValid(Vehicle) Then
                    DeleteEntity(Vehicle)
                End If
            End Sub

        End Class

    End Class
End Namespace
