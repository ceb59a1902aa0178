' Runs once per tick for one companion ped and steers it toward a goal. The goal is the first
' valid entity among the combat group's candidate, Leader and CachedEntity, swapped for its
' vehicle when it is in one; when there is none it falls back to a chosen SpawnPosition or a short
' back-off TargetPosition. It then takes one of two paths. With IsActive2 it tunes the PedState
' steering values Bank, Distance, Force and Destination; otherwise it issues run and turn tasks.
' On every 100th tick it also handles off-camera repositioning and takes the next Behavior from a
' shuffled queue under a random cooldown. Early returns skip everything after them, so later steps
' only see ticks that got past earlier checks.
Namespace App
    Partial Public Class CompanionScript
        Inherits GTA.Script

        Partial Private Class CargoItem
            ''' <summary>
            ''' The method returns early for a dead ped, a long ragdoll, a zero goal, an off-cycle
            ''' tick and several cooldowns, so fields set near the end are not refreshed on those
            ''' ticks.
            ''' </summary>
            Public Sub UpdateFollowState()
                Dim entity As GTA.Entity
                Dim goalPosition As GTA.Math.Vector3
                Dim recoverDelay As Short
                Dim streetPosition As GTA.Math.Vector3
                Dim sideOffset As Double
                Dim heightOffset As Double
                Dim direction As GTA.Math.Vector3
                Dim flatDirection As GTA.Math.Vector3
                Dim sideDirection As GTA.Math.Vector3
                Dim targetSpeed As Double
                Dim movePoint As GTA.Math.Vector3
                Dim goalDistance As Double
                Dim recentlyUpdated As Boolean
                Dim heightDifference As Double
                Dim flatDistance As Double
                Dim speedFactor As Double
                Dim isClose As Boolean
                Dim desiredSpeed As Double
                Dim speedSign As Short
                Dim hit As GTA.RaycastResult
                Dim behaviorIndex As Integer
                Dim nextBehavior As Short
                Dim groundHit As GTA.RaycastResult

                If Not IsEntityVisible(CType(Binding, PedState).Target) Then
                    SetEntityVisible(CType(Binding, PedState).Target, True)
                End If

                ' Counter holds the health seen on the previous tick. A reading below zero while
                ' Counter was above 500 restores health to Counter, makes a native call on the ped
                ' and clears its tasks. For example, Counter 800 with a reading of -10 sets health
                ' back to 800.
                If CompanionScript._keepHealth Then
                    If Counter <> GetHealth(CType(Binding, PedState).Target) Then
                        If GetHealth(CType(Binding, PedState).Target) < 0 AndAlso Counter > 500 Then
                            SetHealth(CType(Binding, PedState).Target, Counter)
                            CallNative(CType(&H8D8ACD8388CD99CEUL, GTA.Native.Hash), New GTA.Native.InputArgument() {CType(ToInputArgument(CType(Binding, PedState).Target), GTA.Native.InputArgument)})
                            CType(GetPedTask(CType(Binding, PedState).Target), GTA.Tasks).ClearAllImmediately()
                        End If
                        Counter = CType(CType(Binding, PedState).Target, GTA.Entity).Health
                    End If
                End If

                ' A dead ped only gets UpdatePedTask this tick and none of the follow logic.
                If IsEntityDead(CType(Binding, PedState).Target) Then
                    UpdatePedTask()
                    Return
                End If

                ' IsPaused and IsWaiting latch on once Leader or CachedEntity is the player's
                ' character and are never cleared here. While latched, an invalid reference is
                ' replaced with the current player character, so a respawned player is followed
                ' again.
                If IsSameEntity(Leader, CType(GetPlayer(), GTA.Player).Character) Then
                    IsPaused = True
                End If
                If IsSameEntity(CachedEntity, GetPlayerCharacter(GetPlayer())) Then
                    IsWaiting = True
                End If
                If IsPaused Then
                    If Not IsPedValid(Leader) Then
                        Leader = GetPlayerCharacter(GTA.Game.Player)
                    End If
                End If
                If IsWaiting Then
                    If Not IsPedValid(CachedEntity) Then
                        CachedEntity = GetPlayerCharacter(GTA.Game.Player)
                    End If
                End If
                CType(CType(Binding, PedState).Target, GTA.Ped).BlockPermanentEvents = True

                ' On every 100th tick, being within 200 units of the camera refreshes CheckTime.
                ' After more than 5000 ms out of range, a member that is not ready has its tasks
                ' cleared. It is then moved 20 units above a street point found near a random spot
                ' within 50 of the camera, but only if that point lies within 200 units of the
                ' camera in 2D.
                If CompanionScript._tickCount Mod 100 = 0 Then
                    If GetPosition(CType(Binding, PedState).Target).DistanceTo(GetCameraPosition()) < 200 Then
                        CheckTime = GetCurrentTime()
                    ElseIf GetCurrentTime().Subtract(CheckTime).TotalMilliseconds > 5000 Then
                        If Not IsMemberReady(Binding) Then
                            CheckTime = GetCurrentTime()
                            ClearAllTasks(GetPedTask(CType(Binding, PedState).Target))
                            streetPosition = GetNextStreetPosition(AddVectors(GetCameraPosition().Around(50), GetWorldUp() * 20))
                            If streetPosition.DistanceTo2D(GetCameraPosition()) < 200 Then
                                CType(CType(Binding, PedState).Target, GTA.Entity).Position = AddVectors(streetPosition, ScaleVector(GetWorldUp(), 20))
                            End If
                        End If
                    End If
                End If

                ' The candidate picked for the current ready state is the first choice of target.
                ' Leader and then CachedEntity are the fallbacks.
                CType(Target, Scripts2.ScriptHost.PedSession.CombatGroup).RefreshCandidate(IsMemberReady(Binding))
                entity = CType(CType(Target, Scripts2.ScriptHost.PedSession.CombatGroup).Candidate, GTA.Entity)
                goalPosition = GetZeroVector()
                If Not IsPedValid(entity) Then
                    entity = CType(Leader, GTA.Entity)
                End If
                If Not IsPedValid(entity) Then
                    entity = CType(CachedEntity, GTA.Entity)
                End If
                ' A target inside a vehicle is swapped for the vehicle, so the positions and
                ' velocities below come from the vehicle.
                If IsLoadedModel(entity) Then
                    If IsPedValid(GetCurrentVehicle(CType(entity, GTA.Ped))) Then
                        entity = CType(entity, GTA.Ped).CurrentVehicle
                    End If
                End If

                ' With IsDead2 set and no valid target, a SpawnPosition is picked only while it is
                ' zero, so it stays fixed until it is cleared. It is a random point within 500
                ' units of the ped, with Z set to the ground below a point 100 units up, plus 50.
                If CType(Binding, PedState).IsDead2 Then
                    If Not IsPedValid(entity) Then
                        If SpawnPosition = GetZeroVector() Then
                            SpawnPosition = GetPosition(CType(Binding, PedState).Target).Around(500)
                            SpawnPosition.Z = AddVectors(ProjectToGround(AddVectors(SpawnPosition, ScaleVector(GetWorldUp(), 100))), ScaleVector(GetWorldUp(), 50)).Z
                        End If
                    End If
                End If

                ' NextSpawnTime is stamped on every tick the followed player is dead. The 10000 ms
                ' window below therefore counts from the last tick the player was seen dead.
                If IsPedValid(entity) Then
                    If IsSameEntity(entity, GetPlayerCharacter(GetPlayer())) Then
                        If IsEntityDead(entity) Then
                            If Not IsCleanedUp Then
                                IsCleanedUp = True
                            End If
                            NextSpawnTime = GetCurrentTime()
                        End If
                    End If
                End If

                ' A live target sets the goal and clears SpawnPosition. Otherwise the goal is
                ' SpawnPosition, which may be zero, and a zero goal makes the method return at the
                ' check further down.
                If IsPedValid(entity) AndAlso Not IsCleanedUp Then
                    goalPosition = GetPosition(entity)
                    SpawnPosition = GetZeroVector()
                Else
                    If IsCleanedUp Then
                        IsCleanedUp = GetCurrentTime().Subtract(NextSpawnTime).TotalMilliseconds < 10000
                    End If
                    goalPosition = SpawnPosition
                End If

                ' A ready member that is ragdolling or dead gets ActivateMember. A dead ped is
                ' also configured and reset, and the tick ends.
                If IsPedRagdoll(CType(Binding, PedState).Target) OrElse IsEntityDead(CType(Binding, PedState).Target) Then
                    If IsMemberReady(Binding) Then
                        ActivateMember(Binding)
                    End If
                    If IsEntityDead(CType(Binding, PedState).Target) Then
                        Audio.NativeBridge.ConfigureEntity(CType(Binding, PedState).Target, 1000, 1000, CType(-666, Audio.NativeBridge.ActionMode), True, True, False)
                        ResetMember(Binding)
                        Return
                    End If
                End If

                ' While the ped is ragdolled the goal is zeroed and IsHostile is set. On the first
                ' tick after recovery Score goes up by one, and the eleventh recovery resets Score
                ' and skips that tick.
                If CType(CType(Binding, PedState).Target, GTA.Ped).IsRagdoll Then
                    goalPosition = GetZeroVector()
                    IsHostile = True
                Else
                    If IsHostile Then
                        IsHostile = False
                        Score += 1
                        If Score > 10 Then
                            Score = 0
                            Return
                        End If
                    End If
                    RespawnTime = Now
                End If

                ' RespawnTime is refreshed on every tick without ragdoll, so this check only
                ' passes after a ragdoll lasting longer than 4500 ms, or 2500 ms when following
                ' the player. Passing restamps RespawnTime and skips the tick.
                recoverDelay = 4500
                If Audio.NativeBridge.IsSameEntity(entity, GTA.Game.Player.Character) Then
                    recoverDelay = 2500
                End If
                If GetCurrentTime().Subtract(RespawnTime).TotalMilliseconds > recoverDelay Then
                    RespawnTime = GetCurrentTime()
                    Return
                End If
                ' While the ped is getting up, it is deactivated and given a back-off point 3
                ' units up and 10 units along the vector that GetGroundPosition derives from its
                ' rotation.
                If IsPedGettingUp(CType(Binding, PedState).Target) Then
                    ClearAllTasks(GetPedTask(CType(Binding, PedState).Target))
                    DeactivateMember(Binding)
                    TargetPosition = AddVectors(AddVectors(GetPosition(CType(Binding, PedState).Target), ScaleVector(GetWorldUp(), 3)), ScaleVector(GetGroundPosition(CType(CType(Binding, PedState).Target, GTA.Entity).Rotation), 10))
                    FleeStartTime = Now
                End If

                ' A nonzero TargetPosition overrides the goal and resets Offset and Bias. It is
                ' cleared after 1500 ms or once the ped is within 1 unit of it.
                If AreVectorsDifferent(TargetPosition, GetZeroVector()) Then
                    CType(Binding, PedState).Offset = OffsetVector(CType(Binding, PedState).Destination, 0)
                    CType(Binding, PedState).Offset.X = 0
                    CType(Binding, PedState).Bias = GetZeroVector()
                    CType(Binding, PedState).LastSeen = GetCurrentTime()
                    If Now.Subtract(FleeStartTime).TotalMilliseconds > 1500 Then
                        TargetPosition = GetZeroVector()
                    ElseIf GetPosition(CType(Binding, PedState).Target).DistanceTo(TargetPosition) < 1 Then
                        TargetPosition = GetZeroVector()
                    Else
                        goalPosition = TargetPosition
                    End If
                End If

                ' ShouldRetarget stays true for 5000 ms after the target moves faster than 8.
                ' After that it becomes true when the ped is more than 1 unit above or below the
                ' goal, or when a capsule cast 1 unit down from the goal hits nothing. For
                ' example, a ped at Z 10 with the goal at Z 12.5 sets it.
                If IsPedValid(entity) Then
                    If GetVelocity(entity).Length() > 8 Then
                        SpawnTime = GetCurrentTime()
                    End If
                End If
                ShouldRetarget = Now.Subtract(SpawnTime).TotalMilliseconds < 5000
                If Not ShouldRetarget Then
                    ShouldRetarget = AbsFloat(GetPosition(CType(Binding, PedState).Target).Z - goalPosition.Z) > 1
                    If Not ShouldRetarget Then
                        groundHit = CastCapsuleRay(goalPosition, goalPosition + GetWorldDown(), 0.2F, GTA.IntersectOptions.Everything, entity)
                        ShouldRetarget = Not groundHit.DitHitAnything
                    End If
                End If
                ' With no goal the tick ends here, which also skips behavior selection.
                If Not AreVectorsDifferent(goalPosition, GetZeroVector()) Then
                    Return
                End If

                ' sideOffset is how far behind the goal the ped stands. It is 4 by default and 15
                ' for a target that is neither a companion nor Leader, plus Priority; a stranger
                ' target with Priority 2 gives 17.
                sideOffset = 4
                heightOffset = 0
                If IsPedValid(entity) Then
                    If Not Audio.NativeBridge.ContainsPedHandle(Companions, GetHandle(entity)) Then
                        If Not IsSameEntity(Leader, entity) Then
                            sideOffset = 15
                        End If
                    End If
                End If
                sideOffset += Priority * 1
                direction = NormalizeVector(SubtractVectors(goalPosition, GetPosition(CType(Binding, PedState).Target)))
                ' Z is zeroed after normalizing and the vector is not normalized again, so
                ' flatDirection is shorter than 1 when the goal is at a different height. This
                ' shortens the stand-off offset applied below.
                flatDirection = GTA.Math.Vector3.Normalize(SubtractVectors(goalPosition, CType(CType(Binding, PedState).Target, GTA.Entity).Position))
                flatDirection.Z = 0
                sideDirection = CreateVectorFromDouble(GetVectorHeading(flatDirection) + 90)
                targetSpeed = 0
                ' movePoint is the goal raised by Priority, pulled back sideOffset along
                ' flatDirection and shifted 2 × Priority along sideDirection. Within 20 units in
                ' 2D, its height snaps to the goal's.
                movePoint = SubtractVectors(AddVectors(goalPosition, GTA.Math.Vector3.WorldUp * CSng(Priority)) + GetWorldUp() * CSng(heightOffset), ScaleVector(flatDirection, CSng(sideOffset))) + ScaleVector(sideDirection * CSng(Priority), 2)
                If Not (goalPosition.DistanceTo2D(CType(CType(Binding, PedState).Target, GTA.Entity).Position) >= 20) Then
                    movePoint.Z = goalPosition.Z
                End If

                ' Taking the smaller of the distances to movePoint and to the goal lets reaching
                ' either one count as arrival. Being farther than 20 refreshes SpawnTime, which
                ' keeps ShouldRetarget true.
                goalDistance = MinFloat(CType(CType(Binding, PedState).Target, GTA.Entity).Position.DistanceTo(movePoint), GetPosition(CType(Binding, PedState).Target).DistanceTo(goalPosition))
                If Not (goalDistance <= 20) Then
                    SpawnTime = GetCurrentTime()
                End If
                If Audio.NativeBridge.IsEntityValid(entity) Then
                    targetSpeed = GetVelocity(entity).Length()
                End If
                ' A fallback SpawnPosition is dropped once the ped is within 2 units of where it
                ' is heading.
                If SpawnPosition <> GetZeroVector() Then
                    If Not (goalDistance >= 2) Then
                        SpawnPosition = GTA.Math.Vector3.Zero
                    End If
                End If

                ' On the first tick after the member stops being ready, 80% of its horizontal
                ' velocity is saved in PreviousPosition, unless it is ragdolling. That saved speed
                ' caps desiredSpeed for the next 2000 ms. recentlyUpdated stays true for 1000 ms
                ' after the last ready tick.
                If IsMemberReady(Binding) Then
                    ExpireTime = Now
                    IsDriving = True
                ElseIf IsDriving Then
                    IsDriving = False
                    If Not IsPedRagdoll(CType(Binding, PedState).Target) Then
                        PreviousPosition = ScaleVector(GetVelocity(CType(Binding, PedState).Target), 0.8F)
                        PreviousPosition.Z = 0
                        LastHitTime = GetCurrentTime()
                    End If
                End If
                recentlyUpdated = GetCurrentTime().Subtract(ExpireTime).TotalMilliseconds < 1000

                If CType(Binding, PedState).IsActive2 Then
                    ' Bank eases toward twice the vertical gap to movePoint at 2.5% per tick; with
                    ' a gap of 3 and Bank 0 it rises by 0.15. Gaps of 1.5 or less decay it by 20%
                    ' instead.
                    If AbsFloat(movePoint.Z - GetPosition(CType(Binding, PedState).Target).Z) > 1.5 Then
                        CType(Binding, PedState).Bank += ((movePoint.Z - GetPosition(CType(Binding, PedState).Target).Z) * 2 - CType(Binding, PedState).Bank) * 0.025
                    Else
                        CType(Binding, PedState).Bank *= 0.8
                    End If

                    heightDifference = GetPosition(CType(Binding, PedState).Target).Z - goalPosition.Z
                    flatDistance = GetPosition(CType(Binding, PedState).Target).DistanceTo2D(goalPosition)
                    ' speedFactor widens the arrival radius used below, 2 × speedFactor, with the
                    ' ped's speed. A speed of 30 gives a factor of 3 and a radius of 6, and the
                    ' factor is never below 1.
                    speedFactor = MaxFloat(1, GetVelocity(CType(Binding, PedState).Target).Length() / 10)
                    ' LastUpdateTime counts as progress when the ped is near, within 5 units, or
                    ' has moved more than 2 units since last tick. Destination then stores this
                    ' tick's position for the next comparison.
                    If goalDistance >= 5 Then
                        If GetPosition(CType(Binding, PedState).Target).DistanceTo(Destination) > 2 Then
                            LastUpdateTime = GetCurrentTime()
                        End If
                    Else
                        LastUpdateTime = GetCurrentTime()
                    End If
                    Destination = GetPosition(CType(Binding, PedState).Target)

                    ' Within 20 units flat and more than 1 unit apart in height, Bank moves 1%
                    ' toward +20 when the ped is below the goal and toward -20 when it is above.
                    If flatDistance < 20 Then
                        If Not (AbsDouble(heightDifference) <= 1) Then
                            If heightDifference <= 0 Then
                                CType(Binding, PedState).Bank += (20 - CType(Binding, PedState).Bank) * 0.01
                            Else
                                CType(Binding, PedState).Bank += (-20 - CType(Binding, PedState).Bank) * 0.01
                            End If
                            If flatDistance < 5 Then
                                If Not (Math.Abs(heightDifference) <= 2) Then
                                    If Now.Subtract(StartTime).TotalMilliseconds > 10000 Then
                                        StartTime = GetCurrentTime()
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' isClose marks a ped nearly under or over the goal. It stops the velocity
                    ' halving in the arrival branch.
                    isClose = False
                    If flatDistance < 7 Then
                        If AbsDouble(heightDifference) > 1 Then
                            isClose = True
                        End If
                    End If

                    ' Leftover Speed is used once and then zeroed. With goalDistance 12, a target
                    ' speed of 10, Distance 0.5 and Speed 0, desiredSpeed is max(12, 15) × 0.5 =
                    ' 7.5.
                    desiredSpeed = MaxDouble(Speed, MaxDouble(goalDistance, targetSpeed + 5) * Distance)
                    Speed = 0
                    If goalDistance > 2 * speedFactor Then
                        speedSign = 1
                        ' speedSign turns negative when movePoint is nearer a point behind the ped
                        ' than the ped itself, meaning the goal lies behind it; reverse speed is
                        ' capped at 15 further down.
                        If Not (movePoint.DistanceTo(CType(CType(Binding, PedState).Target, GTA.Entity).Position) <= movePoint.DistanceTo(GetWorldOffset(CType(Binding, PedState).Target, GetRelativeBack()))) Then
                            speedSign = -1
                        End If
                        ' A capsule hit on anything other than the followed entity counts as
                        ' blocked. A second, map-only cast from 0.25 below to 2 above the ped then
                        ' pushes Bank toward -20 under a ceiling or +20 otherwise, and both speed
                        ' scales decay.
                        hit = GTA.World.RaycastCapsule(CType(CType(Binding, PedState).Target, GTA.Entity).Position, goalPosition, 0.2F, GTA.IntersectOptions.Everything, CType(CType(Binding, PedState).Target, GTA.Entity))
                        If GetCurrentTime().Subtract(LastUpdateTime).TotalMilliseconds > 2000 Then
                            If Not IsPedRagdoll(CType(Binding, PedState).Target) Then
                                LastUpdateTime = GetCurrentTime()
                            End If
                        End If

                        If hit.DitHitAnything AndAlso Not (hit.DitHitEntity AndAlso IsSameEntity(hit.HitEntity, entity)) Then
                            hit = CastCapsuleRay(AddVectors(GetPosition(CType(Binding, PedState).Target), ScaleVector(GTA.Math.Vector3.WorldDown, 0.25F)), AddVectors(GetPosition(CType(Binding, PedState).Target), ScaleVector(GTA.Math.Vector3.WorldUp, 2)), 0.2F, GTA.IntersectOptions.Map, CType(Binding, PedState).Target)
                            If hit.DitHitAnything Then
                                CType(Binding, PedState).Bank += (-20 - CType(Binding, PedState).Bank) * 0.02
                            Else
                                CType(Binding, PedState).Bank += (20 - CType(Binding, PedState).Bank) * 0.02
                            End If
                            CType(Binding, PedState).Distance *= 0.95
                            Distance *= 0.8
                        Else
                            ' With a clear path, a target faster than 50 gets Distance set at
                            ' once; otherwise Distance eases 2.5% per tick. The Distance
                            ' multiplier creeps back by 0.01 per tick after earlier decays.
                            LastUpdateTime = GetCurrentTime()
                            If Now.Subtract(LastHitTime).TotalMilliseconds < 2000 Then
                                desiredSpeed = MinDouble(desiredSpeed, PreviousPosition.Length())
                            End If
                            If speedSign < 0 Then
                                desiredSpeed = MinDouble(15, desiredSpeed)
                            End If
                            desiredSpeed *= speedSign
                            If targetSpeed > 50 Then
                                CType(Binding, PedState).Distance = desiredSpeed
                            Else
                                CType(Binding, PedState).Distance += (desiredSpeed - CType(Binding, PedState).Distance) * 0.025
                            End If
                            If Distance < 1 Then
                                Distance += 0.01
                            End If
                        End If
                    Else
                        ' Inside the arrival radius and within 1000 ms of being ready, Distance is
                        ' driven toward -20 to brake when closer than 4; otherwise both scales
                        ' decay by 20%.
                        If recentlyUpdated AndAlso Not (goalDistance >= 4) Then
                            CType(Binding, PedState).Distance += (-20 - CType(Binding, PedState).Distance) * 0.015
                        Else
                            CType(Binding, PedState).Distance *= 0.8
                            Distance *= 0.8
                        End If
                        If Not isClose Then
                            SetVelocity(CType(Binding, PedState).Target, GetVelocity(CType(CType(Binding, PedState).Target, GTA.Ped)) * 0.5F)
                        End If
                    End If

                    ' Force is only rewritten when the height gap is over 0.2, and otherwise keeps
                    ' last tick's value.
                    If Not (AbsFloat(CType(CType(Binding, PedState).Target, GTA.Entity).Position.Z - goalPosition.Z) <= 0.2) Then
                        CType(Binding, PedState).Force = ScaleVector(NormalizeVector(SubtractVectors(movePoint, GetPosition(CType(Binding, PedState).Target))), CSng(desiredSpeed))
                    End If

                    ' A positive ThreatLevel clamps Distance to ±ThreatLevel once 500 ms have
                    ' passed since the member was last ready; for example, -14 becomes -10 with a
                    ' ThreatLevel of 10.
                    If Not (ThreatLevel <= 0) Then
                        If GetCurrentTime().Subtract(ExpireTime).TotalMilliseconds > 500 Then
                            If CType(Binding, PedState).Distance > ThreatLevel Then
                                CType(Binding, PedState).Distance = ThreatLevel
                            ElseIf CType(Binding, PedState).Distance < ThreatLevel * -1 Then
                                CType(Binding, PedState).Distance = ThreatLevel * -1
                            End If
                        End If
                    End If

                    ' The vertical part of the heading scales with flat distance over 10, so at 5
                    ' units it is halved. PedState.Destination is also read when a back-off sets
                    ' Offset.
                    direction.Z *= Math.Min(1.0F, CType(CType(Binding, PedState).Target, GTA.Entity).Position.DistanceTo2D(goalPosition) / 10)
                    CType(Binding, PedState).Destination = direction
                    ' Within 10 units flat, the ped is pushed down by its height above the goal,
                    ' which becomes an upward push when it is below. Within 2 units it is pushed
                    ' back along its heading and Distance is reduced.
                    If flatDistance < 10 Then
                        ApplyForce2(CType(Binding, PedState).Target, ScaleVector(GetWorldDown(), GetPosition(CType(Binding, PedState).Target).Z - goalPosition.Z))
                        If GetPosition(CType(Binding, PedState).Target).DistanceTo(goalPosition) < 2 Then
                            ApplyForce2(CType(Binding, PedState).Target, ScaleVector(CType(Binding, PedState).Destination, -3))
                            CType(Binding, PedState).Distance *= 0.9
                        End If
                    End If
                    ' A settled goal marks the ped Grounded and deactivates the member, leaving
                    ' the task-based path to take over.
                    If Not ShouldRetarget Then
                        CType(Binding, PedState).Grounded = True
                        DeactivateMember(Binding)
                    End If
                Else
                    ' Outside the 1000 ms ready window, a far ped gets a run task to a point 2
                    ' units short of the goal, reissued at most once a second. A close ped gets a
                    ' one-shot turn and velocity nudge toward the goal, gated by IsSpawned.
                    If Not recentlyUpdated Then
                        If goalDistance > 2 Then
                            If GetCurrentTime().Subtract(LastSeenTime).TotalMilliseconds > 1000 Then
                                LastSeenTime = Now
                                SetAlwaysKeepTask(CType(Binding, PedState).Target, False)
                                movePoint = SubtractVectors(goalPosition, GTA.Math.Vector3.Normalize(SubtractVectors(goalPosition, GetPosition(CType(Binding, PedState).Target))) * 2)
                                RunToPosition(GetPedTask(CType(Binding, PedState).Target), movePoint)
                            End If
                        ElseIf IsSpawned Then
                            IsSpawned = False
                            TurnToPosition(GetPedTask(CType(Binding, PedState).Target), goalPosition)
                            SetVelocity(CType(Binding, PedState).Target, AddVectors(GetVelocity(CType(CType(Binding, PedState).Target, GTA.Ped)), SubtractVectors(goalPosition, GetPosition(CType(Binding, PedState).Target))))
                        End If
                    End If
                    If ShouldRetarget Then
                        DeactivateMember(Binding)
                    End If
                End If

                ' Behavior selection only runs on every 100th tick with no active back-off, and
                ' not while a dead player is being waited on.
                If CompanionScript._tickCount Mod 100 <> 0 Then
                    Return
                End If
                If Not AreVectorsEqual(TargetPosition, GetZeroVector()) Then
                    Return
                End If
                If IsCleanedUp AndAlso IsSameEntity(entity, GetPlayerCharacter(GTA.Game.Player)) Then
                    Return
                End If

                ' Blip is cleared, and selection stops, for the Leader, a companion, or an entity
                ' for which ScanVehicleSeats is true.
                If IsPedValid(entity) Then
                    If IsSameEntity(entity, Leader) OrElse Audio.NativeBridge.ContainsPedHandle(Companions, GetHandle(entity)) OrElse ScanVehicleSeats(entity) Then
                        entity = Nothing
                    End If
                End If
                CType(Binding, PedState).Blip = entity
                If Not IsPedValid(entity) Then
                    Return
                End If

                ' An empty queue is refilled with distinct draws from 0 to 4 until it holds five,
                ' which makes a shuffled order of all five Behavior values. A new cooldown
                ' Attempts and threshold MovementStyle are drawn at the same time.
                If GetCount(TrackedPeds) <= 0 Then
                    Do While GetCount(TrackedPeds) < 5
                        behaviorIndex = CType(CompanionScript._random, Random).Next(0, 5)
                        If Not TrackedPeds.Contains(CType(behaviorIndex, Behavior)) Then
                            TrackedPeds.Add(CType(behaviorIndex, Behavior))
                        End If
                    Loop
                    Attempts = CShort(NextRandom(CompanionScript._random, 5000, 10000))
                    MovementStyle = CByte(CType(CompanionScript._random, Random).Next(1, 6))
                End If

                ' While within Attempts milliseconds of CooldownEnd, selection waits unless
                ' CombatStyle has reached MovementStyle. CooldownEnd is restamped before the
                ' 100-unit check, so a far target still restarts the cooldown.
                If GetCurrentTime().Subtract(CooldownEnd).TotalMilliseconds <= Attempts AndAlso CombatStyle < MovementStyle Then
                    Return
                End If
                If recentlyUpdated Then
                    Return
                End If
                CooldownEnd = GetCurrentTime()
                If Not (goalDistance < 100) Then
                    Return
                End If
                ' The head of the queue becomes Stage2, and new cooldown values are drawn for the
                ' next selection.
                CombatStyle = 0
                MovementStyle = CByte(NextRandom(CompanionScript._random, 1, 6))
                Attempts = CShort(CType(CompanionScript._random, Random).Next(5000, 10000))
                nextBehavior = CShort(TrackedPeds(0))
                RemoveAtIndex(TrackedPeds, 0)
                CType(Binding, PedState).Stage2 = CType(nextBehavior, Behavior)
            End Sub
        End Class
    End Class
End Namespace
