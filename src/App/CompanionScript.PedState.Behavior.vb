' Handles the per-tick upkeep of one companion ped. UpdateSpeed is the per-tick entry point: it
' refreshes timers, re-applies native flags every 100th tick and records a signed speed, then runs
' behaviour, state machine, timer, timeout, impact and push steps in a fixed order. UpdateBehavior
' periodically tops up health, runs a timed player-side sequence once the phase interval has
' elapsed, and turns reported damage bones into effects. UpdateMovement flips IsActive2 and
' rebuilds the movement fields from the ped's velocity; ConfigurePed calls it before it resets
' health caps and entity flags.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Audio
Imports Localization

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    Partial Private Class CameraTarget
        Partial Friend Class AnchorPoint

            ''' <summary>
            ''' Casts both objects to Entity before attaching, so any argument that is not an Entity
            ''' throws InvalidCastException, and a Nothing entity fails on the AttachTo call.
            ''' </summary>
            Friend Shared Sub AttachEntity(entity As Object, parent As Object, boneIndex As Integer, position As Vector3, rotation As Vector3)
                CType(entity, Entity).AttachTo(CType(parent, Entity), boneIndex, position, rotation)
            End Sub

            ''' <summary>
            ''' Passes the untyped object straight to NativeBridge.IsEntityValid.
            ''' </summary>
            Friend Shared Function IsValidEntity(entity As Object) As Boolean
                Return NativeBridge.IsEntityValid(entity)
            End Function

            ''' <summary>
            ''' Returns whatever NativeBridge.GetPedStatValue yields for the three arguments,
            ''' widened to Double; no distance is computed in this method.
            ''' </summary>
            Friend Shared Function GetDistance(source As Object, destination As Object, mode As Object) As Double
                Return NativeBridge.GetPedStatValue(source, destination, mode)
            End Function

        End Class
    End Class

    ''' <summary>
    ''' A companion's behaviour, taken from a formation menu cell id or queued at random; only
    ''' the values 0 to 4 occur.
    ''' </summary>
    Private Enum Behavior
        Behavior0 = 0
        Behavior1 = 1
        Behavior2 = 2
        Behavior3 = 3
        Behavior4 = 4
    End Enum

    Partial Private Class PedState

        Public Config As Object
        Public Stage2 As Behavior
        Public Target2 As Object
        Private Anchor2 As Object
        ''' <summary>
        ''' Entities registered through TrackEntity, each held at most once.
        ''' </summary>
        Private Entities As List(Of Entity)

        Public IsPaused2 As Boolean
        Public IsRagdolled As Boolean
        Public IsDead2 As Boolean

        Private _mode As Integer
        ''' <summary>
        ''' Signed speed magnitude written every tick by UpdateSpeed, and zeroed by UpdateMovement
        ''' on its non-failure branch.
        ''' </summary>
        Public Speed As Double
        ''' <summary>
        ''' Ticks counted by UpdateBehavior's player-side sequence; the nearby-entity sweep starts
        ''' only once it passes 750.
        ''' </summary>
        Private _frameCount As Integer
        ''' <summary>
        ''' Refreshed only while the config is active, so the elapsed-time check keeps passing on
        ''' every later tick once it goes inactive.
        ''' </summary>
        Private _lastCheck As Date
        ''' <summary>
        ''' Interval in whole seconds (0 to 255) that must elapse since _lastCheck before the
        ''' player-side sequence is evaluated.
        ''' </summary>
        Private _phase As Byte
        ''' <summary>
        ''' Last stored camera direction; it is reused for velocity and heading whenever the 200
        ''' timeout window blocks a refresh.
        ''' </summary>
        Private _heading As Vector3
        ''' <summary>
        ''' Prop handle; a new prop is created only while this is not a valid entity.
        ''' </summary>
        Private _pendingHandle As Object
        Private _previousPosition As Vector3
        ''' <summary>
        ''' Flattened direction stored by SetPreviousPosition; _previousPosition keeps the last
        ''' value written on its non-early path.
        ''' </summary>
        Private SavedDirection As Vector3
        Public Destination As Vector3

        Public LastPosition As Vector3
        Private GroundVelocity As Vector3
        Private PendingReset As Boolean


        Public Distance As Double
        Private Drift As Double
        Public Height As Double
        Public Bank As Double
        Public Offset As Vector3
        Private Anchor3 As Vector3
        Public Bias As Vector3
        Public LastSeen As Date


        Private Sway As Vector3
        Private Lean As Vector3
        Public Force As Vector3
        Private Paused As Boolean
        Private MaxMomentum As Double
        Private MinMomentum As Double
        Private MaxTilt As Double
        Private MaxBank As Double
        Private Blend As Double
        Private Boost As Double
        Private Scale As Double
        Private WindDirection As Vector3
        Private PreviousHeading As Double
        Private Smoothed As Double
        Private _lastJump As Date
        Private Direction As Short

        Private FadeStep As Double
        Private Tolerance As Double
        Private Margin As Double
        Private StartLabel As Object
        Private EndLabel As Object

        Private Spread As Double
        Private Duration As Double
        Private Radius2 As Double


        Private SecondaryText As Object
        Private PrimaryText As Object
        Private Phase2 As Short
        Private Intensity As Double
        Private Stage As Byte
        Private _followTarget As Object
        Private _spawnPoint As Object
        Private EntityHandle As Integer
        Private HasPendingStart As Boolean
        Private IsFinished As Boolean
        Private StartTime2 As Date
        Private IsDirty As Boolean


        Private SpeedLimit As Double
        Public Blip As Object
        Public IsRetreating As Boolean
        Public RetreatTime As Date
        Private ElapsedSeconds As Double
        Public IsExhausted As Boolean
        Public RestUntil As Date
        Private WaitSeconds As Double
        Public AimPoint As Vector3

        Private PhaseState As Byte
        Private StateStart As Date
        Private RetryCount As Integer
        Private _resetRequested As Boolean

        Private Timer As Double


        Private FrameCounter As Byte
        Private PreviousIntensity As Byte
        ''' <summary>
        ''' Read by UpdateMovement before ResetPhysics runs; when True it forces the failure-style
        ''' branch that keeps horizontal speed.
        ''' </summary>
        Private IsHolding As Boolean

        Private SmoothedHeight As Double

        Private Bone As Object
        Private Anchor As Object
        Private HeightOffset As Double

        Private TargetOffset As Double
        Private Phase3 As Byte


        Private StartTime3 As Date

        Private BlendAmount As Double

        Private WaitState As Byte
        Private Shared Instance As Object

        ''' <summary>
        ''' List.Contains uses equality, so adding the same entity twice leaves a single entry.
        ''' </summary>
        Public Sub TrackEntity(entity As Entity)
            If Not Entities.Contains(entity) Then
                Entities.Add(entity)
            End If
        End Sub

        Public Sub ConfigurePed()
            ' When IsActive2 is already True, UpdateMovement flips it back to False, unless one of
            ' its early exits returns first.
            If IsActive2 Then
                UpdateMovement()
            End If
            ResetBehaviour(Target2)
            If Not IsEntityValid(Target) Then
                Exit Sub
            End If
            ' Max health is capped at 100 first; current health is clamped down to 100 only while
            ' the ped is alive.
            SetMaxHealth(Target, 100)
            If IsAlive(Target) Then
                If GetHealth(Target) > 100 Then
                    SetHealth(Target, 100)
                End If
            End If
            NativeBridge.SetEntityFlags(Target, False, False, False, False, False, False, False, False)
            CType(Target, Ped).CanRagdoll = True
            ' Dead peds get a further ConfigureEntity call with the 1000/1000 values and default
            ' action mode.
            If IsDead(Target) Then
                NativeBridge.ConfigureEntity(Target, 1000, 1000, NativeBridge.ActionMode.Default, True, True, False)
            End If
        End Sub

        Public Sub UpdateSpeed()
            UpdateTimers()
            If _resetRequested Then
                _resetRequested = False
            End If

            ' These flag and critical-hit settings are re-applied every 100th tick, so any other
            ' code that changes them is overridden periodically.
            If CompanionScript._tickCount Mod 100 = 0 Then
                NativeBridge.SetEntityFlags(Target, False, True, True, True, True, False, False, False)
                SetCanSufferCriticalHits(Target, False)
                SetCanWrithe(Target, False)
            End If

            ' Speed is signed: for a velocity of (3, 4, 0) the length is 5, and it becomes -5 when
            ' IsFacingTarget reports False.
            Speed = GetVelocity(Target).Length()
            If Not NativeBridge.IsFacingTarget(Target, New Vector3()) Then
                Speed *= -1
            End If
            ' Exponential smoothing with factor 0.1: starting from 0 at a steady speed of 5, it
            ' reads 0.5, then 0.95, then about 1.36.
            _fallDistance += (GetVelocity(Target).Length() - _fallDistance) * 0.1

            ' The order matters: release and tracking come first, and the steps from
            ' UpdateBehavior on run in sequence, each seeing the state left by the one before it.
            ReleaseEntity(Target)
            NativeBridge.TrackPed(Target, 5000, False, True)
            UpdateBehavior()
            RunStateMachine()
            UpdateTimerFlags()
            CheckTimeout()
            ProcessImpact()
            PushNearbyEntities()
        End Sub

        Public Sub ClearState()

        End Sub

        Private Sub UpdateBehavior()

            If Not IsAlive(Target) Then
                Exit Sub
            End If

            ' Health top-up every 100th tick: threshold and amount come from the active config
            ' fields, or from RetryDelayMs and 0.8 × Intensity when inactive. For example, with
            ' threshold 200 and amount 1.5, health 150 is below 180 and is raised to 165.
            If CompanionScript._tickCount Mod 100 = 0 Then
                Dim threshold As Integer = CType(Config, PedConfig).MaxPeds
                Dim amount As Double = CType(Config, PedConfig).SearchRadius
                If Not IsActive Then
                    threshold = CType(Config, PedConfig).RetryDelayMs
                    amount = CType(Config, PedConfig).Intensity * 0.8
                End If
                If Not (GetHealth(Target) >= threshold * 0.9) Then
                    SetHealth(Target, CInt(RoundValue(GetHealth(CType(Target, Ped)) + 10 * amount)))
                End If
            End If

            Dim currentTime As Date = GetNow()
            Dim elapsed As TimeSpan = currentTime.Subtract(_lastCheck)
            ' Once the interval has passed, an active config only resets the clock; an inactive
            ' one runs the player-side sequence on every tick from then on.
            If elapsed.TotalSeconds > _phase Then
                If IsConfigActive(CompanionScript.Context) Then
                    _lastCheck = GetNow()
                Else
                    If IsAttached2(CType(GetPlayer(), Player).Character) Then
                        DetachEntity(GetPlayerPed(GetPlayer()))
                    End If
                    ReleaseEntity(GetPlayerPed(Game.Player))
                    If Not NativeBridge.IsPedModelAttached(GetPlayerPed(GetPlayer()), GetString(28918), GetString(28950), 1) Then
                        NativeBridge.ApplyPedModifier(GetPlayerPed(GetPlayer()), GetString(28918), GetString(28950), 8, NativeBridge.CollisionMode.Looped, False, 1, 0, True)
                    End If
                    SetFreezePosition(Game.Player.Character, False)
                    ' The heading is refreshed from the gameplay camera only outside the 200
                    ' timeout window; otherwise the stored direction is reused.
                    If Not NativeBridge.IsWithinTimeout(200) Then
                        _heading = GameplayCamera.Direction
                    End If
                    ' Player velocity becomes the stored direction scaled by 80, and the player's
                    ' heading is turned to match that same direction.
                    SetVelocity(GetPlayerPed(GetPlayer()), ScaleVector(_heading, 80.0F))
                    SetHeading(CType(GetPlayer(), Player).Character, CSng(GetVectorHeading(_heading)))

                    ' Effect, flags and prop setup run only on every 200th tick.
                    If CompanionScript._tickCount Mod 200 = 0 Then
                        NativeBridge.ApplyEffect(GetPlayerPed(GetPlayer()), 23553, GetString(28974), StringTable.GetString(2956), New Vector3(-0.15F, -0.05F, 0.0F), New Vector3(90.0F, 0.0F, -45.0F), 1, 1)
                        SetScriptFlags(Game.Player.Character, NativeBridge.AnimationKind.Carrying)
                        If Not IsEntityValid(_pendingHandle) Then
                            Dim propModel As New Model(-949234773)
                            propModel.Request()
                            _pendingHandle = CreateProp(propModel, NativeBridge.GetRandomSpawnPoint(15, 15, True), False, False)
                            ' Yields one frame so the new prop can register before its validity is
                            ' checked and it is attached.
                            WaitFrames(0)
                            If IsEntityValid(_pendingHandle) Then
                                AttachTo2(_pendingHandle, GetPlayerPed(GetPlayer()), 0, New Vector3(-0.03F, 0.0F, -0.06000001F), New Vector3(-175.0F, 0.0F, -150.0F))
                                CallNativeWithArgs(-1, GetString(25452), GetPlayerPed(GetPlayer()), GetString(25484))
                            End If
                        End If
                    End If

                    ClearEntityRef(GetPlayerPed(GetPlayer()))
                    LastUpdate = GetNow()

                    ' Until 750 qualifying ticks have been counted, only the counter advances;
                    ' after that, every tick sweeps entities within 10000 units of the camera.
                    If _frameCount > 750 Then
                        Dim nearby As Entity() = World.GetNearbyEntities(GameplayCamera.Position, 10000.0F)
                        For i As Integer = 0 To nearby.Length - 1
                            Dim ent As Entity = nearby(i)
                            ' Exceptions from a single entity are swallowed, so one failure does
                            ' not stop the loop over the rest.
                            Try
                                If IsEntityValid(ent) Then
                                    If Not IsInWater(ent) Then
                                        If Not AreSame(ent, GetPlayerPed(GetPlayer())) Then
                                            Dim entityModel As Model = ent.Model
                                            ' Non-plane entities that are valid, out of water and
                                            ' not the player are attached at a fixed offset, set
                                            ' to alpha 20 and hidden.
                                            If Not entityModel.IsPlane Then
                                                AttachTo2(ent, GetPlayerPed(GetPlayer()), 0, New Vector3(15.0F, -20.0F, 150.0F), ZeroVector())
                                                ent.Alpha = 20
                                                SetVisible(ent, False)
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Else
                        _frameCount += 1
                    End If
                End If
            End If

            ClearBloodDamage2(Target)
            Dim boneArg As New OutputArgument()
            ' The native returns True only when a damage bone was recorded, and it writes that
            ' bone into boneArg.
            If [Function].Call(Of Boolean)(Hash.GET_PED_LAST_DAMAGE_BONE, ToNativePed(Target), boneArg) Then
                CallNative(CType(&HB8FEAEEB9077AA25UL, Hash), New InputArgument() {ToNativePed(Target)})
                Dim damagedBone As GTA.Bone = CType(boneArg.GetResult(Of Integer)(), GTA.Bone)
                ' A 50/50 draw picks which of the two effect names is created on the ped.
                If NextDouble2(CompanionScript._random) < 0.5 Then
                    NativeBridge.CreateEffectAt(Target, GetString(29004), StringTable.GetString(2956), Vector3.Zero, ZeroVector(), 0.0001, 1)
                Else
                    NativeBridge.CreateEffectAt(Target, GetString(29052), GetString(2956), Vector3.Zero, Vector3.Zero, 0.0001, 1)
                End If
                ' The effect goes on the damaged bone with X and Z rotations from RandomNext(0,
                ' 90) and a scale of 1 plus up to 0.5.
                NativeBridge.ApplyEffect(Target, CInt(damagedBone), GetString(26800), GetString(29088), ZeroVector(), New Vector3(CSng(RandomNext(CompanionScript._random, 0, 90)), 0.0F, CSng(RandomNext(CompanionScript._random, 0, 90))), 1 + NextDouble2(CompanionScript._random) * 0.5, 1)
                ' Clearing the recorded bone stops the same hit from producing effects again on
                ' the next tick.
                CallNative(Hash.CLEAR_PED_LAST_DAMAGE_BONE, New InputArgument() {ToNativePed(Target)})
            End If
        End Sub

        ''' <summary>
        ''' While active and inside the 200 timeout window, the previous flattened value is kept;
        ''' otherwise Z is zeroed, so (3, 4, 7) is stored as (3, 4, 0).
        ''' </summary>
        Public Sub SetPreviousPosition(position As Vector3)

            If IsActive Then
                If NativeBridge.IsWithinTimeout(200) Then
                    SavedDirection = _previousPosition
                    Exit Sub
                End If
            End If
            SavedDirection = position
            SavedDirection.Z = 0.0F
            _previousPosition = SavedDirection
        End Sub

        Public Sub UpdateMovement()
            Dim velocity As Vector3
            Dim holding As Boolean
            If IsActive2 Then
                ' When active, nothing happens until Target2 reports ready.
                If Not IsReady(Target2) Then
                    Exit Sub
                End If
            End If

            SetFreezePosition(Target, False)
            DetachEntity(Target)
            NativeBridge.SetEntityVisibility(Target, True, True)

            If IsActive2 Then
                If HasFailed() Then
                    Exit Sub
                End If
            End If

            ' Each call flips IsActive2, and activation is cancelled straight away when
            ' CheckTargetVisible returns True.
            IsActive2 = Not IsActive2
            If IsActive2 Then
                If CheckTargetVisible() Then
                    IsActive2 = False
                End If
            End If

            If IsActive2 Then
                If IsGettingUp(Target) OrElse IsClimbing(Target) OrElse IsVaulting(Target) Then
                    ClearTasks(GetTask(Target))
                End If
            End If

            PendingReset = False
            IsFinished = False
            If HasPendingStart Then
                HasPendingStart = False
                ClearCache(EntityHandle)
            End If

            ' Velocity and IsHolding are captured before ResetPhysics, so the branches below use
            ' the values from before the reset.
            velocity = GetVelocity(Target)
            holding = IsHolding
            ResetPhysics()

            ' On deactivation, line of sight is set from the ragdoll state and labels are applied
            ' before returning.
            If Not IsActive2 Then
                _hasLineOfSight = Not IsRagdoll(Target)
                ApplyLabels()
                Exit Sub
            End If

            ' This branch keeps only horizontal speed: for a velocity of (3, 4, -2), Distance
            ' becomes 5 and Bank takes the entity's vertical velocity.
            If HasFailed() OrElse holding Then
                velocity.Z = 0.0F
                Distance = velocity.Length()
                Height = 0
                Bank = CType(Target, Entity).Velocity.Z
                Direction = 1
            Else
                UpdateFade()
                Distance = 0
                Height = 0
                Bank = 0
                Direction = 1
                Speed = 0
            End If

            If HasPrevious Then
                NativeBridge.GetOrAddSound(ConcatStrings(GetSessionId(), StringTable.GetString(29122)), Target, False, 0.5, 50, False, False, 0)
            End If

            ' A ragdolling ped has all of its tasks cleared immediately, after the movement fields
            ' have been set.
            If IsRagdoll(Target) Then
                CType(GetTask(Target), Tasks).ClearAllImmediately()
            End If
        End Sub

    End Class

End Class
End Namespace
