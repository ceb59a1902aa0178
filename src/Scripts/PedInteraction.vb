' Drives one ped through grabbing, carrying and throwing another entity, which may be a ped, a
' vehicle or a prop. BeginInteraction picks the target and sets Stage to 0. Each RunMainLoop tick
' then runs UpdateInteraction, which moves through approach, carry animation, lift and carry
' (Stages 0 to 4); MoveTowardTarget switches to the throw path (IsReleasing, AttachState), which
' ends by launching the target and storing it in Target2 so KnockNearby can hit what it touches.
' ResetState, UpdateMode and EndMode drop a carried target through Mode 1 to 3. A hidden helper
' prop (HeldProp, spawned through PropState) anchors ped, bike and prop targets to the ped's hand.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Audio
Imports Localization

Namespace Scripts
    ''' <summary>
    ''' Each instance belongs to one ped and holds all of its interaction state in fields. Most
    ''' fields are public tuning values or flags that other scripts read or set between ticks.
    ''' </summary>
    Public Class PedInteraction
        ''' <summary>
        ''' The ped doing the interaction. For the player, RunMainLoop reloads it from
        ''' Game.Player.Character on every tick, so it follows a change of player character.
        ''' </summary>
        Public Ped As Object
        ''' <summary>
        ''' The entity being grabbed; Nothing means idle. CanInteract refuses to start a new grab
        ''' while this is still a valid entity.
        ''' </summary>
        Public Target As Object
        ''' <summary>
        ''' Set by MoveTowardTarget when a throw starts. Cleared when the launch fires or the hold
        ''' window ends. CanContinue returns True while it is set.
        ''' </summary>
        Public IsReleasing As Boolean
        ''' <summary>
        ''' Throw animation progress: 0 idle, 1 waiting for the throw animation to start, 2 playing
        ''' it until the launch point.
        ''' </summary>
        Public AttachState As Short
        ''' <summary>
        ''' Set at throw start. Once more than 100 ms have passed and the throw animation no longer
        ''' passes the Range check, it cuts the ped's velocity to a quarter and clears itself.
        ''' </summary>
        Private IsLaunching As Boolean
        Private LaunchTime As DateTime = Now
        ''' <summary>
        ''' After the launch, the target is kept for a short window (50 ms, or 100 ms for ped
        ''' targets) measured from LastSpawnTime, and is then cleared.
        ''' </summary>
        Public IsHeld As Boolean
        ''' <summary>
        ''' Unit vector from the target's position toward AimPoint, computed at the launch moment.
        ''' </summary>
        Private ThrowDirection As Vector3
        ''' <summary>
        ''' Stamped at the launch moment. The hold window and the one-second check in the Stage &gt;
        ''' 2 branch measure from it.
        ''' </summary>
        Public LastSpawnTime As DateTime = Now
        ''' <summary>
        ''' When this is a valid entity at launch, the target is moved with a TimedPush instead of a
        ''' direct velocity.
        ''' </summary>
        Private PendingObject As Object
        Private AimPoint As Vector3
        ''' <summary>
        ''' Entity to aim the throw at. If it is the target itself, the aim becomes a point 50 m in
        ''' front of the ped.
        ''' </summary>
        Private PendingEntity As Object
        ''' <summary>
        ''' Its Z is added to the ped-target attach offset in UpdateAttachments; stage 2 resets it
        ''' to zero.
        ''' </summary>
        Private VehicleOffset As Vector3
        ''' <summary>
        ''' Set at launch. One second after LaunchTime it triggers a final
        ''' ApplyEntityEffect(Target2, Ped, False) and clears.
        ''' </summary>
        Private IsDropping As Boolean
        Private CarryDict As Object
        Private CarryAnim As Object = ""
        ''' <summary>
        ''' Phase at which stage 2 ends and the lift starts; CarryPhaseEnd is where stage 3 hands
        ''' over to carrying.
        ''' </summary>
        Private CarryPhase As Double
        Private CarryPhaseEnd As Double
        ''' <summary>
        ''' Multiplied by Scale and Factor to give the carry animation speed in stage 2; for example
        ''' 2.0 × 1.0 × 1.0 plays it at 2×.
        ''' </summary>
        Private CarrySpeed As Double = 1.0
        ''' <summary>
        ''' -1 idle or throwing, 0 approaching, 1 starting the carry animation, 2 playing it up to
        ''' CarryPhase, 3 lifting up to CarryPhaseEnd, 4 carrying. IsTargetReady is true for 0 to 3.
        ''' </summary>
        Public Stage As Short = -1
        ''' <summary>
        ''' Start time for the stage timeouts: DurationMs in stage 0 and twice DurationMs in stage
        ''' 1.
        ''' </summary>
        Private StageTime As DateTime = Now
        ''' <summary>
        ''' Point 0.5 m past the target on the ped-to-target line. If the ped is nearer to this
        ''' point than to the target, it has passed the target and the approach counts as reached.
        ''' </summary>
        Private MidPoint As Vector3
        Private FinishTime As DateTime
        ''' <summary>
        ''' Props whose handles are in this list are refused by BeginInteraction.
        ''' </summary>
        Public Props As List(Of Prop) = New List(Of Prop)()
        ''' <summary>
        ''' Set to True by Fail and when BeginInteraction is handed an invisible, attached vehicle.
        ''' A successful BeginInteraction clears it.
        ''' </summary>
        Public IsDriving As Boolean
        ''' <summary>
        ''' Hidden helper prop created by UpdatePropSpawn and attached to the ped by AttachVehicle.
        ''' Ped, bike and prop targets are attached to it instead of directly to the ped.
        ''' </summary>
        Private HeldProp As Object
        ''' <summary>
        ''' Added to the helper prop's hand offset for non-ped targets. HandOffset is used for ped
        ''' targets and for the forced-carry hand attachment. BodyOffset is added when a non-ped
        ''' target is attached directly to the ped.
        ''' </summary>
        Public SeatOffset As Vector3 = Vector3.Zero
        Public HandOffset As Vector3 = Vector3.Zero
        Public BodyOffset As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Elapsed starts at MaxDuration and grows by Increment per approach tick while it is below
        ''' MaxDistance. With the defaults it goes 10.0, 10.2, … and stops at about 15 after 25
        ''' ticks. The approach speed is Elapsed × Strength.
        ''' </summary>
        Public MaxDuration As Double = 10.0
        Public MaxDistance As Double = 15.0
        Public Elapsed As Double
        Public Increment As Double = 0.2
        ''' <summary>
        ''' Speed toward the target during stage 2, multiplied by Strength; the defaults give 4 m/s.
        ''' </summary>
        Public Multiplier As Double = 4.0
        Private IsPlayer As Boolean
        Public Scale As Double = 1.0
        ''' <summary>
        ''' Scales the 1 m reach and the distance beyond which MidPoint is recomputed during the
        ''' approach.
        ''' </summary>
        Public Ratio As Double = 1.0
        ''' <summary>
        ''' When set, BeginInteraction skips its underwater check and the stage 0 approach counts as
        ''' reached at once. It is cleared on begin and on reaching the target.
        ''' </summary>
        Public IsLocked As Boolean
        ''' <summary>
        ''' Cancels the carry animation: stage 1 jumps to stage 3, stage 2 ends at once, and stage 3
        ''' goes straight to attaching the target.
        ''' </summary>
        Public IsCancelled As Boolean
        ''' <summary>
        ''' Pose animation held during stage 4. It is frozen at phase Blend by setting a speed of
        ''' 0.001 and calling SetPedStat with Blend; a Blend of -1.0 skips the freeze.
        ''' </summary>
        Public Dict As Object = StringTable.GetString(26162)
        Public Anim As Object = StringTable.GetString(26198)
        Public Blend As Double = 0.524
        ''' <summary>
        ''' Extra attach offset chosen by ConfigureForTarget. It is non-zero only for small vehicles
        ''' and props.
        ''' </summary>
        Private CarryOffset As Vector3
        ''' <summary>
        ''' Target category flags set by ConfigureForTarget: UseSkeleton for peds, IsSeated for
        ''' bikes, bicycles and quads, HasDoor for props. IsTranslucent marks a small non-bike
        ''' vehicle or prop.
        ''' </summary>
        Public UseSkeleton As Boolean
        Public IsSeated As Boolean
        Public HasDoor As Boolean
        Private IsTranslucent As Boolean
        ''' <summary>
        ''' Bone on a ped target, passed through GetPedFlag, at which that ped is attached to the
        ''' helper prop.
        ''' </summary>
        Public Bone As GTA.Bone = GTA.Bone.SKEL_Neck_1
        ''' <summary>
        ''' Bone name looked up on vehicle targets to place them on the helper prop.
        ''' </summary>
        Public Weapon As Object = StringTable.GetString(26214)
        ''' <summary>
        ''' Alpha applied to the target during stage 4, and only when it differs from 255. It is 175
        ''' for non-bike vehicles and props carried by the player; in every other case it is 255.
        ''' </summary>
        Private TargetAlpha As Byte = 255
        ''' <summary>
        ''' Ped speed captured when the throw starts. It is added to the base launch power of 50.
        ''' </summary>
        Private StartSpeed As Double
        Public Weight As Double = 1.0
        Public Radius As Double = 1.0
        Public Friction As Double = 1.0
        ''' <summary>
        ''' Set at launch; cleared by BeginInteraction.
        ''' </summary>
        Public IsFrozen As Boolean
        Public IsRotating As Boolean
        Private PropModel As Model
        ''' <summary>
        ''' Mirrors Stage = 4 and is refreshed on every UpdateInteraction call.
        ''' </summary>
        Public IsRagdoll As Boolean
        ''' <summary>
        ''' While a carried target is attached in stage 4, this makes the loop call
        ''' SetEntityVisibility on it every tick.
        ''' </summary>
        Public IsClimbing As Boolean
        ''' <summary>
        ''' Shared model name for the helper prop. The shared constructor loads it from the string
        ''' table.
        ''' </summary>
        Public Shared ModelName As Object
        ''' <summary>
        ''' When False, the launch power of non-ped targets is also multiplied by
        ''' GetEntityScreenScale of the target.
        ''' </summary>
        Public IsEntered As Boolean = True
        ''' <summary>
        ''' When False, a target that is not attached after the lift (stage 3) or during carrying
        ''' (stage 4) makes the interaction Fail. When True, stage 4 reattaches it instead.
        ''' </summary>
        Public IsFalling As Boolean = True
        Public IsAirborne As Boolean
        ''' <summary>
        ''' Lets the stage 4 pose block run for ped targets. Non-ped targets run it regardless of
        ''' this flag.
        ''' </summary>
        Public IsLanded As Boolean
        ''' <summary>
        ''' Stamped by PlayEnterSequence. The stage 4 pose animations are held off for 200 ms after
        ''' it.
        ''' </summary>
        Private EnterTime As DateTime
        ''' <summary>
        ''' Set when a stage 4 pose animation is applied. PlayEnterSequence consumes it and plays
        ''' the Dict/Anim pair once.
        ''' </summary>
        Private PendingEnter As Boolean
        ''' <summary>
        ''' Set only when the stage 0 approach times out; cleared on begin.
        ''' </summary>
        Public IsSliding As Boolean
        ''' <summary>
        ''' BeginInteraction runs its underwater rejection only when more than 200 ms have passed
        ''' since this time.
        ''' </summary>
        Private LastBeginTime As DateTime
        ''' <summary>
        ''' Copied from keepTasks. It makes ped targets hang from the ped's right hand and keeps a
        ''' pose animation playing on them.
        ''' </summary>
        Private ForceCarry As Boolean
        ''' <summary>
        ''' When False, every non-bike vehicle or prop gets the large-object setup, whatever its
        ''' size.
        ''' </summary>
        Public IsSwimming As Boolean = True
        Private ResetDelay As Double = 5.0
        Private IsSwinging As Boolean
        ''' <summary>
        ''' Animation name pairs for the animated drop: A/B for peds, C/D for bikes and props, E/F
        ''' for other vehicles. An empty first label skips the animation for that category.
        ''' </summary>
        Public LabelA As Object = StringTable.GetString(26238)
        Public LabelB As Object = StringTable.GetString(26284)
        Public LabelC As Object = StringTable.GetString(26238)
        Public LabelD As Object = StringTable.GetString(26284)
        Public LabelE As Object = StringTable.GetString(26334)
        Public LabelF As Object = StringTable.GetString(26378)
        ''' <summary>
        ''' Pair chosen by ResetState. It is passed to NativeBridge in the order TextB, TextA.
        ''' </summary>
        Public TextA As Object = ""
        Public TextB As Object = ""
        ''' <summary>
        ''' Drop animation phases: DurationA is where the animation starts, DurationB is where the
        ''' target is released and pushed, DurationC is where the drop ends.
        ''' </summary>
        Public DurationA As Double
        Public DurationB As Double
        Public DurationC As Double
        ''' <summary>
        ''' Ped-local points that set the direction of the drop push. PositionD holds the one
        ''' ResetState picked; PositionC, for example, points 2 m right and 1 m up.
        ''' </summary>
        Public PositionA As Vector3 = Vector3.RelativeLeft + Vector3.RelativeFront
        Public PositionB As Vector3 = Vector3.RelativeLeft + Vector3.RelativeFront
        Public PositionC As Vector3 = Vector3.RelativeRight * 2.0F + Vector3.RelativeTop
        Public PositionD As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Push strength scales paired with PositionA to PositionC; ScaleD holds the chosen one.
        ''' </summary>
        Public ScaleA As Double = 3.0
        Public ScaleB As Double = 3.0
        Public ScaleC As Double = 1.0
        Public ScaleD As Double = 1.0
        ''' <summary>
        ''' Drop sequence: 0 none, 1 starting the drop animation, 2 waiting to release, 3 waiting
        ''' for the end.
        ''' </summary>
        Public Mode As Byte
        ''' <summary>
        ''' Stage 4 plays the slow pose animation only within 200 ms of this time. StartTimeC,
        ''' within 200 ms, counts the ped as moving.
        ''' </summary>
        Public StartTimeB As DateTime
        Private IsPosing As Boolean
        Public StartTimeC As DateTime
        ''' <summary>
        ''' During the approach, this plays the secondary animation and steers by velocity even when
        ''' the ped is within 5 m.
        ''' </summary>
        Public UseCache As Boolean
        ''' <summary>
        ''' Low-pass of the vertical approach velocity. Each tick moves it 10% toward the new value:
        ''' a constant target of 1.0 from 0 gives 0.1, 0.19, 0.271, and so on.
        ''' </summary>
        Private SmoothedHeight As Double
        Public Strength As Double = 1.0
        ''' <summary>
        ''' Stage 0 times out after this many milliseconds and stage 1 after twice as many.
        ''' </summary>
        Public DurationMs As Integer = 2000
        ''' <summary>
        ''' Speed multiplier applied to the drop, carry, pose and secondary animations.
        ''' </summary>
        Public Factor As Double = 1.0
        ''' <summary>
        ''' Throw animation. OffsetY is its start phase, Force is its speed while it plays, and
        ''' Impulse is its speed during the hold window.
        ''' </summary>
        Public DictName As Object = StringTable.GetString(26436)
        Public AnimName As Object = StringTable.GetString(26558)
        Public OffsetY As Double
        ''' <summary>
        ''' While the throw animation passes this phase check, the swing logic runs. The first tick
        ''' it fails, the launch fires.
        ''' </summary>
        Public Distance As Double = 0.134247496724129
        Public Angle As Double = 0.088
        ''' <summary>
        ''' Phase check on the throw animation that ends IsLaunching.
        ''' </summary>
        Public Range As Double = 0.386247605085373
        Public Force As Double = 0.9
        Public Impulse As Double = 2.0
        Private LaunchVelocity As Vector3
        Private IsMoving As Boolean
        ''' <summary>
        ''' Secondary animation played during the approach when UseCache is set.
        ''' </summary>
        Public Dict2 As Object = StringTable.GetString(26594)
        Public Anim2 As Object = StringTable.GetString(26610)
        ''' <summary>
        ''' The last thrown entity. KnockNearby tracks it until 5 s after LastPing.
        ''' </summary>
        Public Target2 As Object
        Public LastPing As DateTime
        ''' <summary>
        ''' Handles of peds and vehicles already hit by the current throw, so each one is hit only
        ''' once. Cleared when tracking of Target2 ends.
        ''' </summary>
        Public HandleList As List(Of Integer) = New List(Of Integer)()
        ''' <summary>
        ''' Scales the damage KnockNearby deals; reset to 1.0 when tracking ends.
        ''' </summary>
        Public Multiplier2 As Double = 1.0
        ''' <summary>
        ''' Helper prop spawn steps: 0 idle, 1 create, 2 wait until valid (giving up after 200 ms),
        ''' 3 settle for 10 ms.
        ''' </summary>
        Private PropState As Byte
        Private PropStateTime As DateTime

        ''' <summary>
        ''' Runs once before the class is first used, so ModelName is set before any constructor or
        ''' DeleteNearbyProps reads it.
        ''' </summary>
        Shared Sub New()
            k.Bootstrap.Initialize()
            ModelName = StringTable.GetString(4306)
        End Sub

        ''' <summary>
        ''' If the owner is not a valid entity, it returns early, leaving IsPlayer False and
        ''' PropModel unset.
        ''' </summary>
        Public Sub New(owner As GTA.Ped)
            Ped = owner
            If Not NativeBridge.IsEntityValid(Ped) Then
                Return
            End If
            IsPlayer = NativeBridge.IsSameEntity(Ped, Game.Player.Character)
            PropModel = New Model(CStr(ModelName))
            PropModel.Request()
            ' Helper props of the same model within 10 m that are attached to this ped are
            ' deleted, so only the one UpdatePropSpawn creates stays.
            Dim nearbyProps As Prop() = World.GetNearbyProps(CType(Ped, Entity).Position, 10.0F, PropModel)
            For Each nearbyProp As Prop In nearbyProps
                ' Each prop is handled in its own Try, so one failing prop does not stop the
                ' others from being checked.
                Try
                    If NativeBridge.IsEntityValid(nearbyProp) Then
                        Dim foundModel As Model = CType(nearbyProp, Entity).Model
                        If foundModel.Hash = PropModel.Hash AndAlso CType(nearbyProp, Entity).IsAttachedTo(CType(Ped, Entity)) Then
                            CType(nearbyProp, Entity).Delete()
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' The reset and the release are guarded together, so the helper prop is deleted even if
        ''' either of them throws.
        ''' </summary>
        Public Sub CleanupVehicle()
            Try
                ResetState(True)
                ReleaseTarget()
            Catch ex As Exception
            End Try
            If NativeBridge.IsEntityValid(HeldProp) Then
                CType(HeldProp, Entity).Delete()
            End If
        End Sub

        ''' <summary>
        ''' The stamp starts the 200 ms delay on stage 4 poses. The pose pair is played only once
        ''' after an apply has flagged PendingEnter.
        ''' </summary>
        Public Sub PlayEnterSequence()
            EnterTime = Now
            If PendingEnter Then
                PendingEnter = False
                NativeBridge.PlayEntityAnimation(Ped, Dict, Anim, 2.0)
            End If
        End Sub

        Public Sub PlayExitSequence()
            NativeBridge.PlayEntityAnimation(Ped, CarryDict, CarryAnim, 2.0)
            NativeBridge.PlayEntityAnimation(Ped, Dict, Anim, 2.0)
        End Sub

        ''' <summary>
        ''' Call once per script tick. The order matters: the spawn steps run first, and
        ''' TryPrepareVehicle blocks everything else until the helper prop exists and PropState is
        ''' back at 0.
        ''' </summary>
        Public Sub RunMainLoop()
            Try
                UpdatePropSpawn()
                ' Trace from no helper prop: the first call sets PropState to 1 and returns False.
                ' The next tick creates the prop (state 2), the one after hides and attaches it
                ' (state 3), and after 10 ms it returns to 0, so this gate passes.
                If Not TryPrepareVehicle(False) Then
                    Return
                End If
                If IsPlayer Then
                    Ped = Game.Player.Character
                End If
                ' A dead ped drops and releases its target, but the loop continues so the drop
                ' mode and knock tracking keep updating.
                If CType(Ped, Entity).IsDead Then
                    ResetState(True)
                    ReleaseTarget()
                End If
                UpdateInteraction()
                KnockNearby()
                UpdateMode()
                ' ResetState acts only when no drop is running and the target is valid, so calling
                ' it on every ragdoll tick starts the drop just once.
                If CType(Ped, GTA.Ped).IsRagdoll Then
                    ResetState(True)
                End If
                ' Keeps the helper prop invisible every tick, since the attach calls do not hide
                ' it.
                If NativeBridge.IsEntityValid(HeldProp) AndAlso CType(HeldProp, Entity).IsVisible Then
                    CType(HeldProp, Entity).IsVisible = False
                    CType(HeldProp, Entity).Alpha = 0
                End If
                If NativeBridge.IsEntityValid(Target) AndAlso Not CType(Target, Entity).IsVisible Then
                    CType(Target, Entity).IsVisible = True
                End If
                If NativeBridge.IsEntityValid(Target2) AndAlso Not CType(Target2, Entity).IsVisible Then
                    CType(Target2, Entity).IsVisible = True
                End If
            Catch ex As Exception
                Try
                    ReleaseTarget()
                Catch releaseError As Exception
                End Try
                Try
                    ResetState(True)
                Catch resetError As Exception
                End Try
                Target = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' False while a valid target is held or while a drop sequence is still running.
        ''' </summary>
        Public Function CanInteract() As Boolean
            If NativeBridge.IsEntityValid(Target) Then
                Return False
            End If
            Return Mode = 0
        End Function

        ''' <summary>
        ''' The checks run in this order, and any one of them refusing leaves the current state
        ''' untouched. On success it resets the per-grab flags and enters stage 0.
        ''' </summary>
        Public Sub BeginInteraction(candidate As Entity, Optional keepTasks As Boolean = False, Optional skipLedgeCheck As Boolean = False)
            Dim currentTime As DateTime
            Dim span As TimeSpan
            If Not NativeBridge.IsEntityValid(candidate) Then
                Return
            End If
            ' An invisible vehicle that is attached to something is not taken; only IsDriving is
            ' set.
            If NativeBridge.IsVehicleEntity(candidate) Then
                If Not candidate.IsVisible Then
                    If candidate.IsAttached() Then
                        IsDriving = True
                        Return
                    End If
                End If
            End If
            If Not skipLedgeCheck Then
                ' When IsLedgeReachable is true for the candidate, only a ped that is not
                ' ragdolling is refused; vehicles, props and ragdolled peds pass.
                If NativeBridge.IsLedgeReachable(candidate, 1.0, IntersectOptions.Everything, 0.5) Then
                    If NativeBridge.IsPedEntity(candidate) AndAlso Not CType(candidate, GTA.Ped).IsRagdoll Then
                        Return
                    End If
                End If
            End If
            If Not CanInteract() Then
                Return
            End If
            If NativeBridge.IsPedEntity(candidate) Then
                If candidate.IsDead Then
                    Return
                End If
            End If
            If NativeBridge.IsPropEntity(candidate) Then
                If NativeBridge.ContainsPropHandle(Props, candidate.Handle) Then
                    Return
                End If
            End If
            ' The underwater rejection is skipped when IsLocked is set or within 200 ms of
            ' LastBeginTime.
            If Not IsLocked Then
                currentTime = Now
                span = currentTime.Subtract(LastBeginTime)
                If span.TotalMilliseconds > 200.0 Then
                    If NativeBridge.IsUnderwaterClear(candidate) Then
                        Return
                    End If
                End If
            End If
            IsAirborne = False
            IsLocked = False
            IsCancelled = False
            ForceCarry = keepTasks
            ResetDelay = 5.0
            Target = candidate
            Stage = 0
            IsDriving = False
            ' Example: ped at (0,0,0) and target at (4,0,0) give MidPoint (4.5,0,0).
            MidPoint = CType(Target, Entity).Position + Vector3.Normalize(CType(Target, Entity).Position - CType(Ped, Entity).Position) * 0.5F
            IsFrozen = False
            IsRotating = False
            ConfigureForTarget()
            ' The approach speed starts at MaxDuration and ramps up from there in
            ' UpdateInteraction.
            Elapsed = MaxDuration
            IsSliding = False
            StageTime = Now
        End Sub

        ''' <summary>
        ''' Picks the pose animation, freeze phase, attach offset, alpha and category flags from the
        ''' target's type and size. It is also called again in stage 4 to restore the defaults when
        ''' the ped stops moving.
        ''' </summary>
        Private Sub ConfigureForTarget()
            Dim targetModel As Model
            Dim dimensions As Vector3
            UseSkeleton = False
            IsSeated = False
            IsTranslucent = False
            HasDoor = False
            If NativeBridge.IsPedEntity(Target) Then
                Dict = StringTable.GetString(26162)
                Anim = StringTable.GetString(26198)
                Blend = 0.1233
                CarryOffset = New Vector3()
                UseSkeleton = True
                TargetAlpha = 255
            Else
                If NativeBridge.IsPropEntity(Target) Then
                    HasDoor = True
                End If
                targetModel = CType(Target, Entity).Model
                ' This branch leaves Dict empty, so the stage 4 pose block, which requires a
                ' non-empty Dict, skips bikes while it stays empty.
                If targetModel.IsBicycle OrElse CType(Target, Entity).Model.IsBike OrElse CType(Target, Entity).Model.IsQuadbike Then
                    Dict = StringTable.GetString(26162)
                    Anim = StringTable.GetString(26198)
                    Blend = 0.129
                    Dict = ""
                    CarryOffset = New Vector3()
                    IsSeated = True
                    TargetAlpha = 255
                Else
                    targetModel = CType(Target, Entity).Model
                    dimensions = targetModel.GetDimensions()
                    ' Size is the length of the model's dimension vector. For example, (2,5,1.5)
                    ' has length √31.25 ≈ 5.59, which gets the large setup; (1,2,1) has length ≈
                    ' 2.45, which gets the small offset and translucency.
                    If dimensions.Length() >= 5.3 OrElse Not IsSwimming Then
                        Dict = StringTable.GetString(26162)
                        Anim = StringTable.GetString(26198)
                        Blend = 0.524
                        CarryOffset = New Vector3()
                        TargetAlpha = 175
                    Else
                        Dict = StringTable.GetString(26162)
                        Anim = StringTable.GetString(26198)
                        Blend = 0.164
                        CarryOffset = Vector3.RelativeRight * 0.5F + Vector3.RelativeBottom + Vector3.RelativeFront * 0.9F
                        TargetAlpha = 175
                        IsTranslucent = True
                    End If
                End If
            End If
            ' Only the player sees the 175 alpha; carries by other peds stay opaque.
            If Not NativeBridge.IsSameEntity(Ped, Game.Player.Character) Then
                TargetAlpha = 255
            End If
        End Sub

        ''' <summary>
        ''' True during the approach, carry animation and lift (Stages 0 to 3) with a valid target.
        ''' False once carrying (4) or when idle.
        ''' </summary>
        Public Function IsTargetReady() As Boolean
            If Stage <= -1 Then
                Return False
            End If
            If Stage >= 4 Then
                Return False
            End If
            Return NativeBridge.IsEntityValid(Target)
        End Function

        Public Function CanContinue() As Boolean
            If IsReleasing Then
                Return True
            End If
            If Not IsHeld Then
                Return False
            End If
            Return NativeBridge.IsEntityValid(Target)
        End Function

        ''' <summary>
        ''' Stores the entity and aims at where it is now. At launch, UpdateInteraction re-reads the
        ''' entity's position if it is still valid.
        ''' </summary>
        Public Sub SetPendingEntity(candidate As Entity, launchWeight As Double)
            PendingEntity = candidate
            MoveTowardTarget(CType(PendingEntity, Entity).Position, launchWeight)
        End Sub

        ''' <summary>
        ''' Starts a throw only from Stage 2 or later with a valid target, and only when no throw or
        ''' hold is already running. In Stage 0 it returns without clearing anything; in Stage -1 or
        ''' 1 it clears the pending aim.
        ''' </summary>
        Public Sub MoveTowardTarget(targetPoint As Vector3, launchWeight As Double)
            If Stage = 0 Then
                Return
            End If
            If IsReleasing Then
                Return
            End If
            If IsHeld Then
                Return
            End If
            If Not NativeBridge.IsEntityValid(Target) OrElse Stage < 2 Then
                PendingObject = Nothing
                AimPoint = Vector3.Zero
                PendingEntity = Nothing
                Return
            End If
            StartSpeed = CType(Ped, Entity).Velocity.Length()
            CType(Ped, GTA.Ped).Task.ClearAllImmediately()
            AimPoint = targetPoint
            IsReleasing = True
            ' Setting Stage to -1 stops the carry branches. From here the IsReleasing block in
            ' UpdateInteraction runs the throw while the target stays attached.
            Stage = -1
            AttachState = 1
            LaunchTime = Now
            IsLaunching = True
            Weight = launchWeight
            [Function].Call(CType(15865156897723921451UL, Hash), CType(Target, Entity), 10.0)
            ' Turns the ped to face the aim point along the ped-to-aim direction.
            CType(Ped, Entity).Heading = CSng(NativeBridge.GetHeading(Vector3.Normalize(targetPoint - CType(Ped, Entity).Position)))
        End Sub

        ''' <summary>
        ''' Starts dropping the target unless a drop is already running. When immediate is set, or
        ''' the category's label is empty, Mode is 2 with no animation, and UpdateMode ends the drop
        ''' through EndMode as soon as IsPedModelAttached reports that pair absent.
        ''' </summary>
        Public Sub ResetState(Optional immediate As Boolean = False)
            If Mode <> 0 Then
                Return
            End If
            If Not NativeBridge.IsEntityValid(Target) Then
                Return
            End If
            IsAirborne = False
            CType(Target, Entity).IsVisible = True
            CType(Target, Entity).ResetAlpha()
            Mode = 2
            TextA = ""
            TextB = ""
            If Not immediate Then
                ' The category flags select the animation pair, the release phases, and the push
                ' direction and scale that UpdateMode uses.
                If UseSkeleton Then
                    If CStr(LabelA) <> "" Then
                        Mode = 1
                        TextA = LabelA
                        TextB = LabelB
                        DurationA = 0.0
                        DurationB = 0.108
                        DurationC = 0.223
                        PositionD = PositionA
                        ScaleD = ScaleA
                    End If
                ElseIf IsSeated OrElse HasDoor Then
                    If CStr(LabelC) <> "" Then
                        Mode = 1
                        TextA = LabelC
                        TextB = LabelD
                        DurationA = 0.0
                        DurationB = 0.108
                        DurationC = 0.223
                        PositionD = PositionB
                        ScaleD = ScaleB
                    End If
                Else
                    If CStr(LabelE) <> "" Then
                        Mode = 1
                        TextA = LabelE
                        TextB = LabelF
                        DurationA = 0.101
                        DurationB = 0.136
                        DurationC = 0.184
                        PositionD = PositionC
                        ScaleD = ScaleC
                    End If
                End If
            End If
            ' Stops the carry and pose animations so the drop animation can play.
            NativeBridge.PlayEntityAnimation(Ped, CarryDict, CarryAnim, 2.0)
            NativeBridge.PlayEntityAnimation(Ped, Dict, Anim, 2.0)
        End Sub

        ''' <summary>
        ''' Advances the drop sequence once per tick. At any stage above 1, losing the drop
        ''' animation ends the sequence through EndMode.
        ''' </summary>
        Private Sub UpdateMode()
            Dim pushScale As Double
            Dim pushVelocity As Vector3
            If Mode <= 0 Then
                Return
            End If
            If Mode > 1 Then
                If Not NativeBridge.IsPedModelAttached(Ped, TextB, TextA, 1.0) Then
                    EndMode()
                    Return
                End If
            End If
            ' Mode 1 applies the drop animation from phase DurationA until it is attached, then
            ' sets its speed to Factor and moves to Mode 2.
            If Mode = 1 Then
                If NativeBridge.IsPedModelAttached(Ped, TextB, TextA, 1.0) Then
                    If Factor <> 1.0 Then
                        NativeBridge.SetScaledValue(Ped, TextB, TextA, Factor)
                    End If
                    Mode = 2
                Else
                    NativeBridge.ApplyPedModifier(Ped, TextB, TextA, 8.0, CType(0, NativeBridge.CollisionMode), False, 1.0, DurationA, True)
                End If
            ElseIf Mode = 2 Then
                ' Stays in Mode 2 while the animation passes the DurationB check. The first tick
                ' it fails, the target is detached, restored and pushed.
                If NativeBridge.IsPedModelAttached(Ped, TextB, TextA, DurationB) Then
                    Return
                End If
                Mode = 3
                If Not NativeBridge.IsEntityValid(Target) Then
                    Return
                End If
                CType(Target, Entity).Detach()
                If NativeBridge.IsPedEntity(Target) Then
                    CType(Target, GTA.Ped).Task.ClearAllImmediately()
                End If
                CType(Target, Entity).ResetAlpha()
                CType(Target, Entity).IsVisible = True
                pushScale = 1.0
                If UseSkeleton OrElse IsSeated OrElse HasDoor Then
                    pushScale = 0.7
                End If
                ' Push = unit direction from the ped to PositionD in world space × 3 × pushScale ×
                ' ScaleD. Example: a ped target with ScaleA 3 and pushScale 0.7 gets 6.3 m/s; a
                ' vehicle with PositionC and ScaleC 1 gets 3 m/s.
                pushVelocity = Vector3.Normalize(CType(Ped, Entity).GetOffsetInWorldCoords(PositionD) - CType(Ped, Entity).GetOffsetInWorldCoords(Vector3.Zero)) * 3.0F * CSng(pushScale) * CSng(ScaleD)
                NativeBridge.ApplyEntityEffect(Target, Ped, False)
                If NativeBridge.IsPedEntity(Target) Then
                    NativeBridge.ConfigureEntity(CType(Target, GTA.Ped), 1000, 1000, CType(-666, NativeBridge.ActionMode), True, True, False)
                End If
                CType(Target, Entity).Velocity = pushVelocity
                CType(Target, Entity).ApplyForce(pushVelocity)
                ' Bike and prop targets also get a downward force of 5 on top of the push.
                If IsSeated OrElse HasDoor Then
                    If Not NativeBridge.IsPedEntity(Target) Then
                        CType(Target, Entity).ApplyForce(Vector3.WorldDown * 5.0F)
                    End If
                End If
            ElseIf Mode = 3 Then
                If Not NativeBridge.IsPedModelAttached(Ped, TextB, TextA, DurationC) Then
                    EndMode()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Mode is set to 0 before the release, so a second call in the same tick does nothing.
        ''' </summary>
        Private Sub EndMode()
            If Mode <= 0 Then
                Return
            End If
            Mode = 0
            ' Stops the drop animation using the same TextB, TextA order as UpdateMode.
            NativeBridge.PlayEntityAnimation(Ped, TextB, TextA, 2.0)
            ReleaseTarget()
        End Sub

        ''' <summary>
        ''' Restores the ped's animations and, if the target is still valid, detaches it, makes it
        ''' visible and resets its alpha. Ends with Target cleared even when it was already invalid.
        ''' </summary>
        Public Sub ReleaseTarget()
            Stage = -1
            If NativeBridge.IsEntityValid(Ped) Then
                NativeBridge.PlayEntityAnimation(Ped, CarryDict, CarryAnim, 2.0)
                NativeBridge.PlayEntityAnimation(Ped, Dict, Anim, 2.0)
            End If
            If NativeBridge.IsEntityValid(Target) Then
                CType(Target, Entity).Detach()
                If Not CType(Target, Entity).IsVisible Then
                    CType(Target, Entity).IsVisible = True
                End If
                CType(Target, Entity).ResetAlpha()
                If NativeBridge.IsPedEntity(Target) Then
                    NativeBridge.ConfigureEntity(CType(Target, GTA.Ped), 1000, 1000, CType(-666, NativeBridge.ActionMode), True, True, False)
                End If
            End If
            Target = Nothing
        End Sub

        Public Function IsEffectActive() As Boolean
            Return Mode > 0
        End Function

        ''' <summary>
        ''' Drops and releases the target, then sets IsDriving. Used for every timeout and
        ''' lost-attachment failure in UpdateInteraction.
        ''' </summary>
        Private Sub Fail()
            ResetState(True)
            ReleaseTarget()
            IsDriving = True
        End Sub

        ''' <summary>
        ''' Runs one tick of the carry state machine, then the throw block, the hold window and the
        ''' timers. Any exception clears the throw state and drops the target.
        ''' </summary>
        Private Sub UpdateInteraction()
            Dim direction As Vector3
            Dim reach As Double
            Dim targetDistance As Double
            Dim span As TimeSpan
            Dim motion As Vector3
            Dim ground As RaycastResult
            Dim vehicles As Vehicle()
            Dim rotation As Vector3
            Dim recent As Boolean
            Dim poseDict As String
            Dim poseAnim As String
            Dim poseFlag As NativeBridge.CollisionMode
            Dim newDict As String
            Dim newAnim As String
            Dim oldDict As String
            Dim oldAnim As String
            Dim poseSpeed As Double
            Dim poseStart As Double
            Dim power As Double
            Dim holdDelay As Double
            Dim reached As Boolean
            Dim currentTime As DateTime
            Dim position As Vector3
            Dim dimensions As Vector3
            Dim pedVelocity As Vector3
            Dim hit As RaycastResult
            Dim targetModel As Model
            Dim pushPoint As Vector3
            Try
                IsRagdoll = (Stage = 4)
                If NativeBridge.IsEntityValid(Target) Then
                    direction = Vector3.Normalize(CType(Target, Entity).Position - CType(Ped, Entity).Position)
                    ' Stage 0 approach: the ped is steered toward the target until it is close
                    ' enough, passes MidPoint, touches the target or a capsule cast hits it.
                    If Stage = 0 Then
                        currentTime = Now
                        span = currentTime.Subtract(StageTime)
                        ' Times out after DurationMs (2000 ms by default) and fails with IsSliding
                        ' set.
                        If Not (span.TotalMilliseconds <= DurationMs) Then
                            IsSliding = True
                            Fail()
                            Return
                        End If
                        reach = 1.0 * Ratio
                        If NativeBridge.IsVehicleEntity(Target) Then
                            targetModel = CType(Target, Entity).Model
                            dimensions = targetModel.GetDimensions()
                            ' For vehicles the reach scales with size; dimensions of length 5 give
                            ' a reach of 1.5 m.
                            reach = dimensions.Length() * 0.3
                        End If
                        position = CType(Target, Entity).Position
                        targetDistance = position.DistanceTo(CType(Ped, Entity).Position)
                        ' MidPoint is recomputed only while the ped is farther than 1 × Ratio, so
                        ' it stays fixed during the final step.
                        If targetDistance > 1.0 * Ratio Then
                            MidPoint = CType(Target, Entity).Position + Vector3.Normalize(CType(Target, Entity).Position - CType(Ped, Entity).Position) * 0.5F
                        End If
                        If IsLocked OrElse targetDistance < reach OrElse MidPoint.DistanceTo(CType(Ped, Entity).Position) < targetDistance OrElse CType(Ped, Entity).IsTouching(CType(Target, Entity)) Then
                            reached = True
                        Else
                            reached = CType(Target, Entity).IsTouching(CType(Ped, Entity))
                        End If
                        If Not reached Then
                            ' Capsule of radius 0.3 cast 2 m from the ped toward the target,
                            ' ignoring the ped itself.
                            hit = World.RaycastCapsule(CType(Ped, Entity).Position, CType(Ped, Entity).Position + Vector3.Normalize(CType(Target, Entity).Position - CType(Ped, Entity).Position) * 2.0F, 0.3F, IntersectOptions.Everything, CType(Ped, Entity))
                            If hit.DitHitEntity Then
                                If NativeBridge.IsSameEntity(hit.HitEntity, Target) Then
                                    reached = True
                                End If
                            End If
                        End If
                        If Not reached Then
                            If NativeBridge.IsPedEntity(Target) Then
                                ' A ped target is kept from ragdolling while it is being
                                ' approached.
                                CType(Target, GTA.Ped).CanRagdoll = False
                            End If
                            If Not (Elapsed >= MaxDistance) Then
                                Elapsed += 1.0 * Increment
                            End If
                            If UseCache Then
                                PlaySecondaryAnimation()
                            End If
                            position = CType(Ped, Entity).Position
                            ' Beyond 5 m, or with UseCache, the ped is driven by velocity; nearer
                            ' than that it is only turned to face the target.
                            If position.DistanceTo(CType(Target, Entity).Position) > 5.0F OrElse UseCache Then
                                motion = direction
                                ground = World.Raycast(CType(Ped, Entity).Position, CType(Ped, Entity).GetOffsetInWorldCoords(Vector3.RelativeFront * 2.0F) + Vector3.WorldDown * 3.0F, IntersectOptions.Map)
                                If ground.DitHitAnything AndAlso Not CType(Ped, GTA.Ped).IsRagdoll Then
                                    ' Vertical speed follows the ground 2 m ahead: ped Z 10 and
                                    ' ground 9.5 give -(10 - 0.9 - 9.5) = 0.4, so the ped rises;
                                    ' higher ground gives a larger value.
                                    motion.Z = CSng((CType(Ped, Entity).Position.Z - 0.9 - ground.HitCoords.Z) * -1.0)
                                End If
                                SmoothedHeight += (motion.Z - SmoothedHeight) * 0.1
                                motion.Z = CSng(SmoothedHeight)
                                CType(Ped, Entity).Velocity = motion * CSng(Elapsed) * CSng(Strength)
                            End If
                            CType(Ped, Entity).Rotation = NativeBridge.WithRotation(direction, 0.0)
                            Return
                        End If
                        IsLocked = False
                        ' On reaching the target, the ped matches its velocity if
                        ' IsUnderwaterClear says so; otherwise both are stopped.
                        If NativeBridge.IsUnderwaterClear(Target) Then
                            CType(Ped, Entity).Velocity = CType(Target, Entity).Velocity
                        Else
                            CType(Ped, Entity).Velocity = Vector3.Zero
                            CType(Target, Entity).Velocity = Vector3.Zero
                        End If
                        CType(Ped, GTA.Ped).Task.ClearAllImmediately()
                        ' Peds, props and two-wheelers or quads use the first carry animation
                        ' pair, and larger vehicles the second. Each pair has its own phase
                        ' window.
                        If NativeBridge.IsPedEntity(Target) OrElse NativeBridge.IsPropEntity(Target) OrElse CType(Target, Entity).Model.IsBike OrElse CType(Target, Entity).Model.IsBicycle OrElse CType(Target, Entity).Model.IsQuadbike Then
                            CarryDict = StringTable.GetString(26648)
                            CarryAnim = StringTable.GetString(26690)
                            CarryPhase = 0.174
                            CarryPhaseEnd = 0.598
                            CarrySpeed = 2.0
                        Else
                            CarryDict = StringTable.GetString(26726)
                            CarryAnim = StringTable.GetString(26784)
                            CarryPhase = 0.617
                            CarryPhaseEnd = 0.94
                            CarrySpeed = 2.0
                        End If
                        StageTime = Now
                        StopSecondaryAnimation()
                        Stage = 1
                        ' A cancelled grab skips the carry animation and goes straight to the
                        ' lift.
                        If IsCancelled Then
                            Stage = 3
                        End If
                    ElseIf Stage = 1 Then
                        currentTime = Now
                        span = currentTime.Subtract(StageTime)
                        ' Stage 1 waits up to twice DurationMs (4000 ms by default) for the carry
                        ' animation to attach.
                        If span.TotalMilliseconds > DurationMs * 2 Then
                            Fail()
                            Return
                        End If
                        If Not IsCancelled AndAlso NativeBridge.IsPedModelAttached(Ped, CarryDict, CarryAnim, 1.0) Then
                            Stage = 2
                        Else
                            NativeBridge.ApplyPedModifier(Ped, CarryDict, CarryAnim, 8.0, CType(8, NativeBridge.CollisionMode), False, 1.0, 0.0, True)
                        End If
                    ElseIf Stage = 2 Then
                        ' Stage 2 plays the carry animation while pushing the ped toward the
                        ' target at Multiplier × Strength, 4 m/s with the defaults.
                        NativeBridge.SetScaledValue(Ped, CarryDict, CarryAnim, CarrySpeed * Scale * Factor)
                        CType(Ped, Entity).Velocity = direction * CSng(Multiplier) * CSng(Strength)
                        CType(Ped, Entity).Rotation = NativeBridge.WithRotation(direction, 0.0)
                        ' When the animation fails the CarryPhase check, or the grab is cancelled,
                        ' the target gets its animation task and effects and the lift starts.
                        If IsCancelled OrElse Not NativeBridge.IsPedModelAttached(Ped, CarryDict, CarryAnim, CarryPhase) Then
                            If NativeBridge.IsVehicleEntity(Target) OrElse NativeBridge.IsPropEntity(Target) Then
                                NativeBridge.StartAnimationTask(-1, StringTable.GetString(25378), Target, "")
                                NativeBridge.ApplyEffect(Ped, 57005, StringTable.GetString(26800), StringTable.GetString(26828), New Vector3(), New Vector3(), 1.0, 1.0)
                                If NativeBridge.IsVehicleEntity(Target) Then
                                    NativeBridge.ApplyEffect(Ped, 18905, StringTable.GetString(26800), StringTable.GetString(26828), New Vector3(), New Vector3(), 1.0, 1.0)
                                End If
                            Else
                                NativeBridge.StartAnimationTask(-1, StringTable.GetString(25452), Target, StringTable.GetString(25484))
                                NativeBridge.ApplyEffect(Target, 39317, StringTable.GetString(26850), StringTable.GetString(26900), Vector3.Zero, Vector3.Zero, 1.0, 1.0)
                            End If
                            targetModel = CType(Target, Entity).Model
                            If targetModel.IsBicycle OrElse CType(Target, Entity).Model.IsBike Then
                                ' For bikes and bicycles, every occupant of every vehicle within
                                ' 20 m of the camera gets the native call and then
                                ' ConfigureEntity. Script.Wait(0) yields once per occupant.
                                vehicles = World.GetNearbyVehicles(GameplayCamera.Position, 20.0F)
                                For Each nearbyVehicle As Vehicle In vehicles
                                    Try
                                        If NativeBridge.IsEntityValid(nearbyVehicle) Then
                                            For Each occupant As GTA.Ped In NativeBridge.GetPedsInVehicle(nearbyVehicle)
                                                Try
                                                    If NativeBridge.IsEntityValid(occupant) Then
                                                        [Function].Call(CType(15266022280670526978UL, Hash), occupant, nearbyVehicle, 16)
                                                        Script.Wait(0)
                                                        NativeBridge.ConfigureEntity(occupant, 1000, 1000, CType(-666, NativeBridge.ActionMode), True, True, False)
                                                    End If
                                                Catch occupantError As Exception
                                                End Try
                                            Next
                                        End If
                                    Catch vehicleError As Exception
                                    End Try
                                Next
                            End If
                            VehicleOffset = Vector3.Zero
                            CType(Target, Entity).ApplyForce(Vector3.WorldUp)
                            StageTime = Now
                            Stage = 3
                        End If
                    ElseIf Stage = 3 Then
                        ' Stage 3 pulls the target toward a point 1.9 m along the ped's facing and
                        ' 2.2 m above its right hand. The gap itself is used as the velocity, so a
                        ' 3 m gap means 3 m/s.
                        If Not IsCancelled AndAlso NativeBridge.IsPedModelAttached(Ped, CarryDict, CarryAnim, CarryPhaseEnd) Then
                            If NativeBridge.IsEntityValid(Target) Then
                                rotation = NativeBridge.RotationToDirection(CType(Ped, Entity).Rotation)
                                CType(Target, Entity).Velocity = CType(Ped, GTA.Ped).GetBoneCoord(GTA.Bone.SKEL_R_Hand) + rotation * 1.9F + Vector3.WorldUp * 2.2F - CType(Target, Entity).Position
                            End If
                        Else
                            ' Once the lift phase ends, the target is attached through
                            ' UpdateAttachments. If it is not attached and IsFalling is off, the
                            ' interaction fails.
                            IsCancelled = False
                            CType(Ped, GTA.Ped).Task.ClearAnimation(CStr(CarryDict), CStr(CarryAnim))
                            If NativeBridge.IsPedEntity(Target) Then
                                CType(Target, GTA.Ped).Task.ClearAllImmediately()
                            End If
                            CType(Target, Entity).Detach()
                            CType(Target, Entity).ResetAlpha()
                            UpdateAttachments()
                            IsAirborne = True
                            NativeBridge.ApplyEntityEffect(Target, Ped, True)
                            If Not CType(Target, Entity).IsAttached() AndAlso Not IsFalling Then
                                Fail()
                                Return
                            End If
                            CType(Ped, Entity).Velocity = Vector3.WorldDown
                            Stage = 4
                            FinishTime = Now
                        End If
                    ElseIf Stage = 4 Then
                        ' Stage 4 carrying: each tick it reapplies alpha and visibility, picks the
                        ' moving or standing pose, refreshes the pose animations and checks the
                        ' attachment.
                        If TargetAlpha <> 255 Then
                            CType(Target, Entity).Alpha = TargetAlpha
                        End If
                        If Not CType(Target, Entity).IsVisible Then
                            CType(Target, Entity).IsVisible = True
                        End If
                        currentTime = Now
                        span = currentTime.Subtract(StartTimeC)
                        recent = span.TotalMilliseconds < 200.0
                        pedVelocity = CType(Ped, Entity).Velocity
                        ' Moving means faster than 4 m/s while carrying a non-bike, non-prop
                        ' target, or within 200 ms of StartTimeC.
                        IsMoving = (pedVelocity.Length() > 4.0F AndAlso Not IsSeated AndAlso Not HasDoor) OrElse recent
                        If IsMoving OrElse recent Then
                            newDict = StringTable.GetString(26926)
                            newAnim = StringTable.GetString(26954)
                            ' Ped targets, and bikes or props in the recent window, use an empty
                            ' moving pair, so no pose is held for them.
                            If NativeBridge.IsPedEntity(Target) OrElse (recent AndAlso (IsSeated OrElse HasDoor)) Then
                                newDict = ""
                                newAnim = ""
                            End If
                            ' When the pair changes, the old pose is stopped and the target
                            ' reattached. UpdateAttachments reads IsMoving to leave out
                            ' CarryOffset.
                            If CStr(Anim) <> newAnim OrElse CStr(Dict) <> newDict Then
                                NativeBridge.PlayEntityAnimation(Ped, Dict, Anim, 2.0)
                                IsAirborne = True
                                UpdateAttachments()
                            End If
                            Dict = newDict
                            Anim = newAnim
                        Else
                            oldDict = CStr(Dict)
                            oldAnim = CStr(Anim)
                            ' Standing restores the defaults from ConfigureForTarget and
                            ' reattaches only if the pair differs from the one that was playing.
                            ConfigureForTarget()
                            If CStr(Anim) <> oldAnim OrElse CStr(Dict) <> oldDict Then
                                NativeBridge.PlayEntityAnimation(Ped, oldDict, oldAnim, 2.0)
                                IsAirborne = True
                                UpdateAttachments()
                            End If
                        End If
                        ' With ForceCarry, a ped target is kept in its carried pose animation, but
                        ' only while no drop is running.
                        If ForceCarry AndAlso NativeBridge.IsPedEntity(Target) AndAlso Mode = 0 Then
                            If Not NativeBridge.IsPedModelAttached(Target, StringTable.GetString(26982), StringTable.GetString(27004), 1.0) Then
                                NativeBridge.ApplyPedModifier(CType(Target, GTA.Ped), StringTable.GetString(26982), StringTable.GetString(27004), 8.0, CType(9, NativeBridge.CollisionMode), False, 1.0, 0.0, True)
                            End If
                        End If
                        poseDict = StringTable.GetString(26982)
                        poseAnim = StringTable.GetString(27026)
                        poseFlag = CType(9, NativeBridge.CollisionMode)
                        currentTime = Now
                        span = currentTime.Subtract(StartTimeB)
                        ' Within 200 ms of StartTimeB, the ped plays a slow pose (speed 0.05 ×
                        ' Factor, starting at phase 0.899), unless within 200 ms of EnterTime.
                        ' Outside the window the pose is stopped once.
                        If span.TotalMilliseconds < 200.0 Then
                            poseSpeed = 0.05
                            poseStart = 0.899
                            currentTime = Now
                            span = currentTime.Subtract(EnterTime)
                            If Not (span.TotalMilliseconds <= 200.0) Then
                                If NativeBridge.IsPedModelAttached(Ped, poseDict, poseAnim, 1.0) Then
                                    If poseSpeed <> 1.0 Then
                                        NativeBridge.SetScaledValue(Ped, poseDict, poseAnim, poseSpeed * Factor)
                                    End If
                                Else
                                    NativeBridge.ApplyPedModifier(Ped, poseDict, poseAnim, 3.0, poseFlag, False, 1.0, poseStart, True)
                                    IsPosing = True
                                    PendingEnter = True
                                End If
                            End If
                        ElseIf IsPosing Then
                            IsPosing = False
                            NativeBridge.PlayEntityAnimation(Ped, poseDict, poseAnim, 2.0)
                        End If
                        ' The carry pose is applied and then frozen at Blend. It runs for non-ped
                        ' targets, or for peds only once IsLanded is set.
                        If IsLanded OrElse Not NativeBridge.IsPedEntity(Target) Then
                            currentTime = Now
                            span = currentTime.Subtract(EnterTime)
                            If Not (span.TotalMilliseconds <= 200.0) Then
                                If CStr(Dict) <> "" AndAlso Mode = 0 Then
                                    If NativeBridge.IsPedModelAttached(Ped, Dict, Anim, 1.0) Then
                                        If Blend <> -1.0 Then
                                            NativeBridge.SetScaledValue(Ped, Dict, Anim, 0.001)
                                            NativeBridge.SetPedStat(Ped, Dict, Anim, Blend)
                                        End If
                                    Else
                                        NativeBridge.ApplyPedModifier(Ped, Dict, Anim, 8.0, CType(57, NativeBridge.CollisionMode), False, 1.0, 0.0, True)
                                        PendingEnter = True
                                    End If
                                End If
                            End If
                        End If
                        ' A target that is still attached is left alone; a detached one is
                        ' reattached while IsFalling is on, and otherwise the interaction fails.
                        If CType(Target, Entity).IsAttached() Then
                            If IsClimbing Then
                                NativeBridge.SetEntityVisibility(Target, True, True)
                            End If
                        ElseIf IsFalling Then
                            If Mode = 0 Then
                                IsAirborne = True
                                UpdateAttachments()
                            End If
                        Else
                            Fail()
                            Return
                        End If
                    End If
                    ' Called every tick while the target is valid, whatever the stage, including
                    ' during the throw.
                    NativeBridge.ApplyEntityEffect(Target, Ped, True)
                    If IsReleasing Then
                        If AttachState = 1 Then
                            ' AttachState 1 applies the throw animation from phase OffsetY, but
                            ' only while IsHandleLoadHigh holds for the ped's handle.
                            If NativeBridge.IsPedModelAttached(Ped, DictName, AnimName, 1.0) Then
                                AttachState = 2
                            ElseIf NativeBridge.IsHandleLoadHigh(CType(Ped, Entity).Handle, 1.0) Then
                                NativeBridge.ApplyPedModifier(Ped, DictName, AnimName, 8.0, CType(8, NativeBridge.CollisionMode), False, 1.0, OffsetY, True)
                            End If
                        ElseIf AttachState = 2 Then
                            NativeBridge.SetScaledValue(Ped, DictName, AnimName, Force)
                            If NativeBridge.IsPedModelAttached(Ped, DictName, AnimName, Distance) Then
                                ' Near the swing point (a stat value within 0.012 of 0.07) the
                                ' animation slows to 0.35, and a ragdolled ped target is pushed
                                ' toward a point behind, right of and below the ped.
                                If System.Math.Abs(NativeBridge.GetPedStatValue(Ped, DictName, CStr(Angle)) - 0.07) < 0.012 Then
                                    IsSwinging = True
                                    NativeBridge.SetScaledValue(Ped, DictName, AnimName, 0.35)
                                    If NativeBridge.IsPedEntity(Target) AndAlso CType(Target, GTA.Ped).IsRagdoll Then
                                        pushPoint = CType(Ped, Entity).GetOffsetInWorldCoords(Vector3.RelativeBack * 2.0F + Vector3.RelativeRight * 2.0F + Vector3.RelativeTop * -0.5F)
                                        CType(Target, Entity).ApplyForce(Vector3.Normalize(pushPoint - CType(Ped, Entity).Position) * 10.0F)
                                    End If
                                    IsRotating = True
                                Else
                                    NativeBridge.SetScaledValue(Ped, DictName, AnimName, Force)
                                    If IsSwinging Then
                                        IsSwinging = False
                                    End If
                                End If
                            Else
                                ' Launch: the throw and hold flags switch, the target is detached
                                ' and stopped, and it is aimed at PendingEntity if valid or at
                                ' AimPoint otherwise.
                                IsReleasing = False
                                AttachState = 0
                                IsHeld = True
                                LastSpawnTime = Now
                                IsDropping = True
                                If NativeBridge.IsEntityValid(Target) Then
                                    CType(Target, Entity).Detach()
                                    CType(Target, Entity).Velocity = Vector3.Zero
                                    CType(Target, Entity).ResetAlpha()
                                    If Not CType(Target, Entity).IsVisible Then
                                        CType(Target, Entity).IsVisible = True
                                    End If
                                    If NativeBridge.IsEntityValid(PendingEntity) Then
                                        If NativeBridge.IsSameEntity(PendingEntity, Target) Then
                                            AimPoint = CType(Ped, Entity).GetOffsetInWorldCoords(Vector3.RelativeFront * 50.0F)
                                        Else
                                            AimPoint = CType(PendingEntity, Entity).Position
                                        End If
                                    End If
                                    ThrowDirection = Vector3.Normalize(AimPoint - CType(Target, Entity).GetOffsetInWorldCoords(Vector3.Zero))
                                    IsFrozen = True
                                    If NativeBridge.IsPedEntity(Target) Then
                                        NativeBridge.StartAnimationTask(-1, StringTable.GetString(25452), Target, StringTable.GetString(25484))
                                    Else
                                        NativeBridge.StartAnimationTask(-1, StringTable.GetString(25378), Target, "")
                                    End If
                                    Target2 = Target
                                    ' Power = (50 + StartSpeed) × Radius for peds or × Friction
                                    ' for others, then × Weight. Example: StartSpeed 6 with
                                    ' multipliers of 1 gives 56; the native receives max(200, 56)
                                    ' = 200, while the launch velocity is ThrowDirection × 56.
                                    power = 50.0
                                    If NativeBridge.IsPedEntity(Target) Then
                                        power = (50.0 + StartSpeed) * Radius
                                        NativeBridge.ConfigureEntity(CType(Target, GTA.Ped), 1000, 1000, CType(-666, NativeBridge.ActionMode), True, True, False)
                                    Else
                                        power = (50.0 + StartSpeed) * Friction
                                        If Not IsEntered Then
                                            power *= NativeBridge.GetEntityScreenScale(Target)
                                        End If
                                    End If
                                    power *= Weight
                                    [Function].Call(CType(1028689870813569457UL, Hash), CType(Target, Entity), System.Math.Max(200.0, power))
                                    LaunchVelocity = ThrowDirection * CSng(power)
                                    ' Ped targets, or any throw with a valid PendingObject, are
                                    ' moved by a following TimedPush lasting 500 at the root bone;
                                    ' others get the velocity directly plus a tenth of it as
                                    ' force.
                                    If NativeBridge.IsPedEntity(Target) OrElse NativeBridge.IsEntityValid(PendingObject) Then
                                        With New NativeBridge.TimedPush(CType(Target, Entity), LaunchVelocity, 500, GTA.Bone.SKEL_ROOT, "")
                                            .IsFollowing = True
                                        End With
                                    Else
                                        CType(Target, Entity).Velocity = LaunchVelocity
                                        CType(Target, Entity).ApplyForce(LaunchVelocity * 0.1F)
                                    End If
                                    ' Starts the 5 s knock tracking window for Target2 in
                                    ' KnockNearby.
                                    LastPing = Now
                                End If
                            End If
                        End If
                    ElseIf IsHeld Then
                        ' During the hold window the target stays visible and stays in Target2.
                        ' After 50 ms (100 ms for peds) from the launch, the target and the aim
                        ' are cleared.
                        NativeBridge.SetScaledValue(Ped, DictName, AnimName, Impulse)
                        If NativeBridge.IsEntityValid(Target) Then
                            holdDelay = 50.0
                            If NativeBridge.IsPedEntity(Target) Then
                                holdDelay = 100.0
                            End If
                            currentTime = Now
                            span = currentTime.Subtract(LastSpawnTime)
                            If span.TotalMilliseconds >= holdDelay Then
                                Target = Nothing
                                AimPoint = Vector3.Zero
                                PendingEntity = Nothing
                                IsHeld = False
                                IsReleasing = False
                            Else
                                CType(Target, Entity).IsVisible = True
                                Target2 = Target
                            End If
                        Else
                            Target = Nothing
                            AimPoint = Vector3.Zero
                            PendingEntity = Nothing
                            IsHeld = False
                            IsReleasing = False
                        End If
                    ElseIf Stage > 2 Then
                        currentTime = Now
                        span = currentTime.Subtract(LastSpawnTime)
                        If Not (span.TotalMilliseconds <= 1000.0) Then
                            If NativeBridge.IsPedEntity(Target) Then
                                NativeBridge.ConfigureEntity(CType(Target, GTA.Ped), -1, -1, CType(-666, NativeBridge.ActionMode), True, True, False)
                            End If
                        End If
                    End If
                End If
                If IsDropping Then
                    currentTime = Now
                    ' LaunchTime is stamped when the throw starts, so this fires 1 s after
                    ' MoveTowardTarget, not 1 s after the launch.
                    span = currentTime.Subtract(LaunchTime)
                    If span.TotalMilliseconds > 1000.0 Then
                        IsDropping = False
                        If NativeBridge.IsEntityValid(Target2) Then
                            NativeBridge.ApplyEntityEffect(Target2, Ped, False)
                        End If
                    End If
                End If
                If IsLaunching Then
                    currentTime = Now
                    span = currentTime.Subtract(LaunchTime)
                    ' After 100 ms, once the throw animation fails the Range check, the animation
                    ' is cleared and the ped is slowed to a quarter of its speed.
                    If span.TotalMilliseconds > 100.0 Then
                        If Not NativeBridge.IsPedModelAttached(Ped, DictName, AnimName, Range) Then
                            IsLaunching = False
                            CType(Ped, GTA.Ped).Task.ClearAnimation(CStr(DictName), CStr(AnimName))
                            CType(Ped, Entity).Velocity = CType(Ped, GTA.Ped).Velocity * 0.25F
                        End If
                    End If
                End If
            Catch ex As Exception
                Stage = -1
                IsReleasing = False
                IsHeld = False
                Try
                    If NativeBridge.IsEntityValid(Target) Then
                        CType(Target, Entity).Detach()
                        CType(Target, Entity).ResetAlpha()
                    End If
                Catch detachError As Exception
                End Try
                Target = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Attaches the target according to its category: ped, bike and prop targets go on the
        ''' helper prop when it is valid, and the rest, or ped targets without the prop, go to the
        ''' ped's bone from GetPedFlag(Ped, 24818).
        ''' </summary>
        Public Sub UpdateAttachments()
            Dim dimensions As Vector3
            Dim heightOffset As Double
            Dim boneOffset As Vector3
            ' Fallback dimensions if reading the model fails, giving a half-height offset of 0 for
            ' peds.
            dimensions = New Vector3(0.5F, 0.0F, 0.0F)
            Try
                Dim targetModel As Model = CType(Target, Entity).Model
                dimensions = targetModel.GetDimensions()
            Catch ex As Exception
            End Try
            If UseSkeleton Then
                ' For ped targets, an unready helper prop aborts the attach, and TryPrepareVehicle
                ' arms a spawn if none is pending.
                If Not TryPrepareVehicle(False) Then
                    Return
                End If
                AttachVehicle()
            End If
            If UseSkeleton OrElse IsSeated OrElse HasDoor Then
                If NativeBridge.IsEntityValid(HeldProp) Then
                    If NativeBridge.IsPedEntity(Target) Then
                        ' A normal ped target is reconfigured, given 10 ms, then attached to the
                        ' helper prop at the bone from Bone.
                        If Not ForceCarry Then
                            NativeBridge.ConfigureEntity(CType(Target, GTA.Ped), -1, -1, CType(-666, NativeBridge.ActionMode), True, True, False)
                            Script.Wait(10)
                            NativeBridge.AttachEntityAtOffset(Target, HeldProp, NativeBridge.GetPedFlag(CType(Target, GTA.Ped), CInt(Bone)), 0, Vector3.Zero, Vector3.Zero, Vector3.Zero, False, 0.0, False, False, False, 0)
                        Else
                            ' ForceCarry hangs the ped from the right hand at HandOffset, rotated
                            ' (90, 0, 170).
                            NativeBridge.AttachEntityToEntity(Target, Ped, 0, CType(Ped, GTA.Ped).GetBoneIndex(GTA.Bone.PH_R_Hand), HandOffset, New Vector3(90.0F, 0.0F, 170.0F), False, False, False, True, True)
                            NativeBridge.PlayPedAnimation(CType(Target, GTA.Ped), CType(8, NativeBridge.AnimationKind))
                        End If
                    Else
                        boneOffset = Vector3.Zero
                        If NativeBridge.IsVehicleEntity(Target) Then
                            ' A vehicle is placed on the helper prop at the offset of its Weapon
                            ' bone, lowered 0.2 and tilted 45 degrees.
                            boneOffset = CType(Target, Entity).GetOffsetFromWorldCoords(NativeBridge.GetEntityOffset(Target, NativeBridge.GetEntityBoneIndex(Target, Weapon)))
                            NativeBridge.AttachEntityToEntity(Target, HeldProp, 0, 0, boneOffset + New Vector3(0.0F, 0.0F, -0.2F), New Vector3(45.0F, 0.0F, 0.0F), False, False, False, False, True)
                        Else
                            NativeBridge.AttachEntityAtOffset(Target, HeldProp, 0, 0, boneOffset, Vector3.Zero, Vector3.Zero, False, 0.0, False, False, False, 0)
                        End If
                    End If
                    Return
                End If
            End If
            If NativeBridge.IsPedEntity(Target) Then
                ' Without the helper prop, a ped target sits along the bone's X axis at
                ' VehicleOffset.Z plus half the model height; a height of 1.8 gives 0.9.
                NativeBridge.AttachEntityToEntity(Target, Ped, 0, NativeBridge.GetPedFlag(Ped, 24818), New Vector3(CSng(VehicleOffset.Z + dimensions.Z * 0.5), 0.0F, 0.0F) + CarryOffset, New Vector3(0.0F, 90.0F, 0.0F), False, False, False, False, True)
                Return
            End If
            CType(Target, Entity).Rotation = Vector3.Zero
            heightOffset = 0.0
            If NativeBridge.IsVehicleEntity(Target) Then
                ' For vehicles, heightOffset is the absolute Z difference between the positions
                ' the same native returns for index 0 and for the index looked up by name.
                heightOffset = System.Math.Abs([Function].Call(Of Vector3)(CType(4947482061849130808UL, Hash), CType(Target, Entity), 0).Z - [Function].Call(Of Vector3)(CType(4947482061849130808UL, Hash), CType(Target, Entity), [Function].Call(Of Integer)(CType(18118288114022001850UL, Hash), CType(Target, Entity), CStr(StringTable.GetString(25748)))).Z)
            End If
            ' The X offset is 0.95 + heightOffset, so 0.4 gives 1.35. The moving pose leaves out
            ' CarryOffset and keeps BodyOffset.
            If IsMoving Then
                NativeBridge.AttachEntityToEntity(Target, Ped, 0, NativeBridge.GetPedFlag(Ped, 24818), New Vector3(CSng(0.95 + heightOffset), 0.0F, 0.0F) + BodyOffset, New Vector3(0.0F, 90.0F, 0.0F), False, False, False, False, True)
            Else
                NativeBridge.AttachEntityToEntity(Target, Ped, 0, NativeBridge.GetPedFlag(Ped, 24818), New Vector3(CSng(0.95 + heightOffset), 0.0F, 0.0F) + CarryOffset + BodyOffset, New Vector3(0.0F, 90.0F, 0.0F), False, False, False, False, True)
            End If
        End Sub

        ''' <summary>
        ''' Applies the secondary pair only when it is not already attached. Its speed is set to
        ''' Factor only on that first apply.
        ''' </summary>
        Private Sub PlaySecondaryAnimation()
            If Not NativeBridge.IsPedModelAttached(Ped, Anim2, Dict2, 1.0) Then
                NativeBridge.ApplyPedModifier(Ped, Anim2, Dict2, 8.0, CType(0, NativeBridge.CollisionMode), False, 1.0, 0.0, True)
                If Factor <> 1.0 Then
                    NativeBridge.SetScaledValue(Ped, Anim2, Dict2, Factor)
                End If
            End If
        End Sub

        Private Sub StopSecondaryAnimation()
            NativeBridge.PlayEntityAnimation(Ped, Anim2, Dict2, 2.0)
        End Sub

        ''' <summary>
        ''' Runs only while the thrown Target2 is valid, detached and faster than 10 m/s. Peds and
        ''' vehicles it touches are hit once each and recorded in HandleList.
        ''' </summary>
        Private Sub KnockNearby()
            Dim thrownVelocity As Vector3
            Dim peds As GTA.Ped()
            Dim hit As Boolean
            Dim capsuleRadius As Double
            Dim result As RaycastResult
            Dim offset As Vector3
            Dim currentTime As DateTime
            Dim span As TimeSpan
            Dim vehicles As Vehicle()
            If Not NativeBridge.IsEntityValid(Target2) Then
                Return
            End If
            If CType(Target2, Entity).IsAttached() Then
                Return
            End If
            thrownVelocity = CType(Target2, Entity).Velocity
            If Not (thrownVelocity.Length() > 10.0F) Then
                Return
            End If
            peds = World.GetNearbyPeds(CType(Target2, Entity).Position, 15.0F)
            For Each nearbyPed As GTA.Ped In peds
                If NativeBridge.IsEntityValid(nearbyPed) Then
                    If Not HandleList.Contains(CType(nearbyPed, Entity).Handle) Then
                        If nearbyPed.Handle <> CType(Ped, Entity).Handle Then
                            If Not nearbyPed.IsInVehicle() Then
                                ' A ped counts as hit if either entity reports touching the other,
                                ' or if a capsule cast centred on the ped hits Target2.
                                If nearbyPed.IsTouching(CType(Target2, Entity)) OrElse CType(Target2, Entity).IsTouching(nearbyPed) Then
                                    hit = Not nearbyPed.IsInVehicle()
                                Else
                                    hit = False
                                End If
                                If Not hit Then
                                    ' The capsule radius is 0.75 m, or 1.5 m when IsLedgeReachable
                                    ' is true for the ped.
                                    capsuleRadius = 0.75
                                    If NativeBridge.IsLedgeReachable(nearbyPed, 1.5, IntersectOptions.Everything, 0.5) Then
                                        capsuleRadius = 1.5
                                    End If
                                    result = World.RaycastCapsule(nearbyPed.Position, nearbyPed.Position, CSng(capsuleRadius), IntersectOptions.Everything, nearbyPed)
                                    If result.DitHitEntity Then
                                        If NativeBridge.IsSameEntity(result.HitEntity, Target2) Then
                                            hit = True
                                        End If
                                    End If
                                End If
                                If hit Then
                                    HandleList.Add(nearbyPed.Handle)
                                    If nearbyPed.IsAttached() Then
                                        nearbyPed.Detach()
                                    End If
                                    ' Random.Next(10, 50) gives 10 to 49. That roll is multiplied
                                    ' by TrackEntity of the ped and by Multiplier2.
                                    NativeBridge.HandleBonePed(nearbyPed, CInt(CType(NativeBridge.GetRandom(), Random).Next(10, 50) * NativeBridge.TrackEntity(nearbyPed) * Multiplier2), Ped, True)
                                    ' CanRagdoll is switched off and then on in the same tick.
                                    nearbyPed.CanRagdoll = False
                                    nearbyPed.CanRagdoll = True
                                    NativeBridge.ConfigureEntity(nearbyPed, 2000, 2000, CType(-666, NativeBridge.ActionMode), True, True, False)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            vehicles = World.GetNearbyVehicles(CType(Target2, Entity).Position, 15.0F)
            For Each nearbyVehicle As Vehicle In vehicles
                If NativeBridge.IsEntityValid(nearbyVehicle) Then
                    If Not HandleList.Contains(CType(nearbyVehicle, Entity).Handle) Then
                        If nearbyVehicle.IsTouching(CType(Target2, Entity)) OrElse CType(Target2, Entity).IsTouching(nearbyVehicle) Then
                            HandleList.Add(CType(nearbyVehicle, Entity).Handle)
                            ' A touched vehicle gets the native call at the impact point, taken as
                            ' Target2's position in the vehicle's local space.
                            offset = nearbyVehicle.GetOffsetFromWorldCoords(CType(Target2, Entity).Position)
                            [Function].Call(CType(11663533030030266153UL, Hash), nearbyVehicle, offset.X, offset.Y, offset.Z, 1000.0, 1000.0, 1)
                        End If
                    End If
                End If
            Next
            currentTime = Now
            span = currentTime.Subtract(LastPing)
            ' Tracking ends 5 s after LastPing. This check runs only while the early-return checks
            ' pass, so a slow or attached Target2 is kept until it moves fast again.
            If span.TotalMilliseconds > 5000.0 Then
                Target2 = Nothing
                Multiplier2 = 1.0
                HandleList.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Deletes invisible entities with the helper prop's model within 5 m of the given point.
        ''' Each entity is handled in its own Try, so one failure does not stop the rest.
        ''' </summary>
        Public Shared Sub DeleteNearbyProps(position As Vector3)
            Dim searchModel As New Model(CStr(ModelName))
            searchModel.Request()
            Try
                Dim entities As Entity() = World.GetNearbyEntities(position, 5.0F)
                For Each nearby As Entity In entities
                    Try
                        If NativeBridge.IsEntityValid(nearby) Then
                            Dim nearbyModel As Model = nearby.Model
                            If nearbyModel.Hash = searchModel.Hash AndAlso Not nearby.IsVisible Then
                                nearby.Delete()
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Runs the helper prop spawn steps, one per tick. TryPrepareVehicle starts them by setting
        ''' PropState to 1.
        ''' </summary>
        Private Sub UpdatePropSpawn()
            Dim currentTime As DateTime
            Dim span As TimeSpan
            If PropState <= 0 Then
                Return
            End If
            If PropState = 1 Then
                PropModel.Request()
                ' Created at a point from GetRandomSpawnPoint(15, 15, True), as a non-dynamic prop
                ' that is not placed on the ground.
                HeldProp = World.CreateProp(PropModel, NativeBridge.GetRandomSpawnPoint(15.0, 15.0, True), False, False)
                PropState = 2
                PropStateTime = Now
            ElseIf PropState = 2 Then
                If NativeBridge.IsEntityValid(HeldProp) Then
                    PropState = 3
                    CType(HeldProp, Entity).IsVisible = False
                    CType(HeldProp, Entity).Alpha = 0
                    AttachVehicle()
                    PropStateTime = Now
                Else
                    currentTime = Now
                    span = currentTime.Subtract(PropStateTime)
                    ' If the prop is still invalid after 200 ms, it gives up. The next
                    ' TryPrepareVehicle call sees no valid prop and arms a new spawn.
                    If Not (span.TotalMilliseconds <= 200.0) Then
                        PropState = 0
                    End If
                End If
            ElseIf PropState = 3 Then
                currentTime = Now
                span = currentTime.Subtract(PropStateTime)
                If Not (span.TotalMilliseconds <= 10.0) Then
                    PropState = 0
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the helper prop is valid and no spawn is in progress. With
        ''' hideProp it also rehides the prop, shows the target and re-anchors the prop.
        ''' </summary>
        Public Function TryPrepareVehicle(hideProp As Boolean) As Boolean
            If NativeBridge.IsEntityValid(HeldProp) Then
                If PropState = 0 Then
                    If hideProp Then
                        CType(HeldProp, Entity).IsVisible = False
                        CType(HeldProp, Entity).Alpha = 0
                        If NativeBridge.IsEntityValid(Target) Then
                            CType(Target, Entity).IsVisible = True
                        End If
                        AttachVehicle()
                    End If
                    Return True
                End If
                Return False
            End If
            ' With no valid prop and nothing pending, arms a spawn; the caller gets False until
            ' the steps finish.
            If PropState = 0 Then
                PropState = 1
            End If
            Return False
        End Function

        ''' <summary>
        ''' Anchors the helper prop to the ped's bone from GetPedFlag(Ped, 57005) at (0.09, 0,
        ''' 0.17), plus HandOffset for ped targets or SeatOffset for others.
        ''' </summary>
        Public Sub AttachVehicle()
            If Not NativeBridge.IsEntityValid(HeldProp) Then
                Return
            End If
            If NativeBridge.IsPedEntity(Target) Then
                CType(HeldProp, Entity).AttachTo(CType(Ped, Entity), NativeBridge.GetPedFlag(Ped, 57005), New Vector3(0.09F, 0.0F, 0.17F) + HandOffset, Vector3.Zero)
            Else
                CType(HeldProp, Entity).AttachTo(CType(Ped, Entity), NativeBridge.GetPedFlag(Ped, 57005), New Vector3(0.09F, 0.0F, 0.17F) + SeatOffset, Vector3.Zero)
            End If
        End Sub
    End Class
End Namespace
