' Runs one tick of a charge attack for the Owner ped, tracked through a shared state object
' (_flags, _baseWeight, _isMoving, _isArmed, _boneIndices). It first decides whether the attack
' must stop: it stops when the owner ragdolls, gets up or uses a vehicle, when the
' IsPedModelAttached check times out or fails, or when an exception is thrown. Every stop runs the
' same sequence: set IsFrozen, clear Enabled, empty _boneIndices, call PlayEntityAnimation,
' ResetEntityFlags, Depth = 1. While active, it steers _baseWeight from the ratio returned by
' ComputeRatio and moves and turns the owner toward _lastPosition. Once the ratio reaches
' MinHeight, it strikes Context, peds in front and probed vehicles, recording each handle in
' _boneIndices so nothing is hit twice.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge
        Partial Public Class ChargeAttack
            Public Sub UpdateCrowdState(Optional factor As Double = 1)
                Dim isAttached As Boolean
                Dim elapsedMs As Double
                Dim currentTime As DateTime
                Dim ratio As Double
                Dim recentCheck As Boolean
                Dim offset As Vector3
                Dim targetDirection As Vector3
                Dim shotStart As Vector3, shotEnd As Vector3, frontPoint As Vector3
                Dim origin As Vector3, forward As Vector3, probeEnd As Vector3
                Dim hitEntity As Entity
                Dim pedPosition As Vector3, desiredDirection As Vector3, currentDirection As Vector3
                Dim nearbyPeds As Ped()
                Dim heightStep As Double
                Dim hitVehicle As Vehicle
                Dim minWeight As Double
                Dim heading As Vector3
                Dim span As TimeSpan

                Try
                    ' When disabled, a pending private _isDirty is moved to the public IsDirty
                    ' once; later disabled ticks return without doing anything.
                    If Not Enabled Then
                        If _isDirty Then
                            _isDirty = False
                            IsDirty = True
                        End If
                        Return
                    End If

                    ' Interrupting owner states end the attack. The Not IsFrozen guard keeps the
                    ' stop sequence from running again on later ticks, but ClearPedFlags still
                    ' runs on each tick while IsReady.
                    If IsPedRagdoll(Owner) OrElse IsPedGettingUp(Owner) OrElse IsPedEnteringVehicle(Owner) OrElse IsPedInVehicle(Owner) Then
                        If IsReady Then ClearPedFlags(Owner)
                        If Not IsFrozen Then
                            IsFrozen = True
                            Enabled = False
                            _boneIndices.Clear()
                            NativeBridge.PlayEntityAnimation(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, DampingFactor)
                            ResetEntityFlags(Owner)
                            Depth = 1
                        End If
                        Return
                    End If

                    isAttached = NativeBridge.IsPedModelAttached(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, 1)
                    currentTime = GetCurrentTime()
                    span = currentTime.Subtract(CreatedAt)
                    elapsedMs = span.TotalMilliseconds

                    If Not isAttached Then
                        ' This times out at whichever limit is smaller. With Magnitude 2 and
                        ' IntervalMs 300 the thresholds are 1000 and 600 ms, so the attack stops
                        ' after 600 ms if the check never succeeds.
                        If elapsedMs > 500 * Magnitude OrElse elapsedMs > IntervalMs * Magnitude Then
                            Enabled = False
                            IsFrozen = True
                            ClearIdList(_boneIndices)
                            NativeBridge.PlayEntityAnimation(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, DampingFactor)
                            ResetEntityFlags(Owner)
                            Depth = 1
                            Return
                        End If
                    End If

                    If isAttached Then
                        ' CanSpawn is set only on the first tick the check succeeds, because
                        ' _isInitialized latches.
                        If Not _isInitialized Then
                            _isInitialized = True
                            CanSpawn = True
                        End If
                    Else
                        ' Until the check succeeds or times out, ApplyPedModifier is called again
                        ' on every tick.
                        NativeBridge.ApplyPedModifier(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, DampingFactor * Friction, CType(Priority, CollisionMode), False, 1, 0, True)
                    End If

                    ' Nothing below runs during the first 100 ms, or before the check succeeds.
                    If elapsedMs < 100 OrElse Not isAttached Then Return

                    ' This is a second check with Weight instead of 1. If it fails, the attack is
                    ' stopped the same way as an interruption.
                    If Not NativeBridge.IsPedModelAttached(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, Weight) Then
                        If IsReady Then ClearPedFlags(Owner)
                        If Not IsFrozen Then
                            IsFrozen = True
                            Enabled = False
                            ClearIdList(_boneIndices)
                            NativeBridge.PlayEntityAnimation(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, DampingFactor)
                            ResetEntityFlags(Owner)
                            Depth = 1
                        End If
                        Return
                    End If

                    NativeBridge.TrackPed(Owner, 5000, False, True)
                    ' The return value is discarded here; only the later calls use it.
                    IsEligiblePed(Context)
                    ' Of these five factors, _baseWeight is the only one this method changes, so
                    ' it sets the result. With the other factors at 1, a _baseWeight of 0.5 passes
                    ' 0.5.
                    ApplyEffect(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, Scale * _baseWeight * BlendTime * _peakSpeed * Height)
                    ratio = ComputeRatio(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target)

                    ' A MaxSpeed of -1 or less disables the speed branch. A _flags value of 1 then
                    ' jumps straight to 3 and sets IsBlocked.
                    If MaxSpeed <= -1 Then
                        If _flags = 1 Then
                            _flags = 3
                            IsBlocked = True
                        End If
                    Else
                        currentTime = GetCurrentTime()
                        span = currentTime.Subtract(LastCheck)
                        recentCheck = span.TotalMilliseconds < 50
                        ' If _flags is 2 and LastCheck is under 50 ms old, the weight drops to
                        ' 0.01 and is applied at once. _isFinished then keeps the next branch from
                        ' running again.
                        If _flags = 2 AndAlso recentCheck Then
                            _baseWeight = 0.01
                            ApplyEffect(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, Scale * _baseWeight * BlendTime * _peakSpeed * Height)
                            _isFinished = True
                        ElseIf Not _isFinished AndAlso GetAbsolute(ratio - MaxSpeed) < 0.017 Then
                            minWeight = 0.05
                            If _baseWeight <= minWeight Then
                                _baseWeight = minWeight
                            Else
                                _baseWeight -= 0.1
                            End If
                            If _flags = 1 Then _flags = 2
                        Else
                            ' The weight rises by 0.1 per tick and is clamped only afterwards. For
                            ' example, 0.95 becomes 1.05 on one tick and is set to 1 on the next.
                            If _baseWeight >= 1 Then
                                _baseWeight = 1
                            Else
                                _baseWeight += 0.1
                            End If

                            ' The owner is pulled only while it is farther from _lastPosition than
                            ' half of Duration2. The velocity is the horizontal offset times 5,
                            ' factor, _baseHeight and Radius. For example, a 2-unit offset with
                            ' the other factors at 1 gives 10 units per second.
                            If _isMoving AndAlso IsEligiblePed(Context) AndAlso Not (_lastPosition.DistanceTo(DirectCast(Owner, Entity).Position) <= Duration2 * 0.5) Then
                                offset = _lastPosition - DirectCast(Owner, Entity).Position
                                offset.Z = 0F
                                SetEntityVelocity(Owner, ScaleVector(ScaleVector(ScaleVector(ScaleVector(offset, 5F), CSng(factor)), CSng(_baseHeight)), CSng(Radius)))
                                If IsTaskAvailable(Context) Then
                                    DirectCast(Context, Entity).Velocity = ScaleVector(DirectCast(Context, Entity).Velocity, 0.5F)
                                End If
                            Else
                                ' Otherwise the owner's velocity decays by 10% per tick.
                                SetEntityVelocity(Owner, ScaleVector(DirectCast(Owner, Ped).Velocity, 0.9F))
                            End If

                            ' _flags moves from 2 to 3 only after a tick in this branch, that is,
                            ' once the ratio has left the MaxSpeed window.
                            If _flags = 2 Then
                                _flags = 3
                                IsBlocked = True
                            End If
                        End If
                    End If

                    ' Below MinHeight, the facing turns a quarter of the way toward _lastPosition
                    ' on each tick instead of snapping to it.
                    If IsHidden AndAlso Not (ratio >= MinHeight) AndAlso NativeBridge.IsEntityValid(Context) Then
                        targetDirection = NormalizeVector(SubtractVector(_lastPosition, GetEntityPosition(Owner)))
                        heading = ComputeDirection(GetEntityRotation(Owner))
                        heading = AddVector(heading, (targetDirection - heading) * 0.25F)
                        SetEntityHeading(Owner, CSng(GetVectorHeading(heading)))
                    End If

                    ' This runs until arming, and a HeightOffset of -1 or less skips it. A ratio
                    ' at least AngleStep away from HeightOffset raises the weight and arms it.
                    ' Otherwise the weight decays by ProbeSpread down to a floor of SearchRadius.
                    If Not _isArmed AndAlso Not (HeightOffset <= -1) Then
                        If GetAbsolute(ratio - HeightOffset) >= AngleStep Then
                            If _baseWeight >= 1 Then
                                _baseWeight = 1
                            Else
                                _baseWeight += 0.1
                            End If
                            _isArmed = True
                        ElseIf _baseWeight > SearchRadius Then
                            _baseWeight -= ProbeSpread
                        Else
                            _baseWeight = SearchRadius
                        End If
                    End If

                    ' The strike phase runs once, when the ratio comes within 0.05 of MinHeight,
                    ' because _isMoving is cleared right after.
                    If Not _isMoving OrElse Not (GetAbsolute(ratio - MinHeight) < 0.05) Then Return

                    _isMoving = False
                    ' AllowRagdoll is swapped for AllowFall, and _flags is then forced to 3 if it
                    ' is not 3 already.
                    If AllowRagdoll Then
                        AllowRagdoll = False
                        AllowFall = True
                    End If
                    If AllowFall AndAlso _flags <> 3 Then
                        _flags = 3
                        IsBlocked = True
                    End If

                    ' The bullet path runs from 5 to 10 units along GetWorldDown from the owner
                    ' and carries _boneId and Owner as arguments.
                    shotStart = AddVector(GetEntityPosition(Owner), ScaleVector(GetWorldDown(), 5F))
                    shotEnd = AddVector(GetEntityPosition(Owner), ScaleVector(GetWorldDown(), 10F))
                    InvokeNative(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, New InputArgument() {ToFloatArgument(shotStart.X), ToFloatArgument(shotStart.Y), shotStart.Z, ToFloatArgument(shotEnd.X), ToFloatArgument(shotEnd.Y), shotEnd.Z, ToIntArgument(1), ToIntArgument(1), ToIntArgument(_boneId), ToEntityArgument(Owner), 1, 1, ToDoubleArgument(100)})

                    If IsEligiblePed(Context) Then
                        ' inRange stays True unless IsTaskAvailable holds; only then is Context
                        ' required to lie within 1.5 times Duration2.
                        Dim inRange As Boolean = True
                        If IsTaskAvailable(Context) Then
                            pedPosition = GetEntityPosition(Context)
                            inRange = pedPosition.DistanceTo(DirectCast(Owner, Entity).Position) < Duration2 * 1.5
                        End If

                        If inRange Then
                            ' The _boneIndices check means Context is handled at most once per
                            ' attack. The branch order picks the vehicle, ped or prop handler;
                            ' props are detached first.
                            If Not _boneIndices.Contains(GetEntityHandle(Context)) Then
                                _boneIndices.Add(DirectCast(Context, Entity).Handle)
                                If IsValidEntity(Context) Then
                                    HandleVehicle(DirectCast(Context, Vehicle))
                                ElseIf NativeBridge.IsPedEntity(Context) Then
                                    HandlePed(DirectCast(Context, Ped))
                                Else
                                    DetachEntity(Context)
                                    HandleProp(DirectCast(Context, Prop))
                                End If
                            End If

                            ' The camera shakes only when the owner is the player's character.
                            If GetEntityHandle(Owner) = GetEntityHandle(GetPlayerCharacter(GetPlayer())) Then
                                ShakeCamera(CameraShake.LargeExplosion, 0.02F)
                            End If

                            If IsHidden Then
                                desiredDirection = Vector3.Normalize(SubtractVector(_lastPosition, GetEntityPosition(Owner)))
                                currentDirection = ComputeDirection(GetEntityRotation(Owner))
                                currentDirection = AddVector(currentDirection, ScaleVector(desiredDirection - currentDirection, 0.25F))
                                SetEntityHeading(Owner, CSng(GetVectorHeading(currentDirection)))
                            End If
                        End If
                    End If

                    ' This point lies 1 unit along the owner's local Y axis, in front of it;
                    ' nearby peds are hit only within 1 unit of it.
                    frontPoint = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, ToEntityArgument(Owner), ToIntArgument(0), ToIntArgument(1), 0)
                    nearbyPeds = World.GetNearbyPeds(DirectCast(Owner, Ped), CSng(Duration2))

                    For Each nearbyPed As Ped In nearbyPeds
                        ' Each ped has its own Try, so an error on one ped is recorded and cleared
                        ' without stopping the rest of the loop.
                        Try
                            If IsEligiblePed(nearbyPed) AndAlso Not CompareObjects(nearbyPed, Owner) AndAlso Not _boneIndices.Contains(GetEntityHandle(nearbyPed)) Then
                                pedPosition = GetEntityPosition(nearbyPed)
                                If Not (pedPosition.DistanceTo(frontPoint) >= 1.0F) Then
                                    _boneIndices.Add(nearbyPed.Handle)
                                    HandlePed(nearbyPed)
                                    If DirectCast(Owner, Entity).Handle = DirectCast(GetPlayer(), Player).Character.Handle Then
                                        GameplayCamera.Shake(CameraShake.LargeExplosion, 0.02F)
                                    End If
                                End If
                            End If
                        Catch pedError As Exception
                            RecordError(pedError)
                            ClearError()
                        End Try
                    Next

                    origin = GetEntityPosition(Owner)
                    forward = ComputeDirection(GetEntityRotation(Owner))
                    probeEnd = AddVector(origin, ScaleVector(forward, 1.5F))

                    ' The probe starts 0.2 units behind the owner and one world-up unit higher. It
                    ' ends 1.5 units ahead, with its end height swept from -0.3 toward 0.4 in
                    ' steps of 0.1.
                    For heightStep = -0.3 To 0.4 Step 0.1
                        hitEntity = NativeBridge.ProbeEntity(SubtractVector(origin, ScaleVector(forward, 0.2F)) + GetWorldUp(), AddVector(probeEnd, GetWorldUp() * CSng(heightStep)), 2.5, DirectCast(Owner, Entity), 0.2)
                        If IsEligiblePed(hitEntity) AndAlso IsValidEntity(hitEntity) Then
                            hitVehicle = DirectCast(hitEntity, Vehicle)
                            If NativeBridge.IsEntityValid(hitVehicle) AndAlso Not _boneIndices.Contains(hitVehicle.Handle) Then
                                _boneIndices.Add(GetEntityHandle(hitVehicle))
                                HandleVehicle(hitVehicle)
                                If GetEntityHandle(Owner) = DirectCast(GetPlayerCharacter(GetPlayer()), Entity).Handle Then
                                    ShakeCamera(CameraShake.LargeExplosion, 0.02F)
                                End If
                            End If
                            ' The loop ends at the first eligible valid hit, even if that vehicle
                            ' was already in _boneIndices.
                            Exit For
                        End If
                    Next

                    ' A Delay of 0 drives the owner downward at 5 units. Otherwise a force along
                    ' the facing is scaled by Delay and GetElapsedValue.
                    If Delay = 0 Then
                        SetEntityVelocity(Owner, ScaleVector(GetWorldDown(), 5F))
                    Else
                        DirectCast(Owner, Entity).ApplyForce(ScaleVector(ScaleVector(ComputeDirection(GetEntityRotation(Owner)), CSng(Delay)), CSng(GetElapsedValue())))
                    End If
                Catch ex As Exception
                    ' Any exception untracks the owner (when IsReady) and ends the attack with the
                    ' shared stop sequence, guarded so it runs only once.
                    If IsReady Then NativeBridge.UntrackPed(Owner)
                    If Not IsFrozen Then
                        IsFrozen = True
                        Enabled = False
                        ClearIdList(_boneIndices)
                        NativeBridge.PlayEntityAnimation(Owner, DirectCast(_cachedTarget, CrowdProfile).ScriptName, Target, DampingFactor)
                        ResetEntityFlags(Owner)
                        Depth = 1
                    End If
                End Try
            End Sub
        End Class
    End Class
End Namespace
