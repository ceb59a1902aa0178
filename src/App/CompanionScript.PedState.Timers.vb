' Per-ped behaviour for the companion that runs off timestamps and per-call state: aiming and
' position updates, throttled recovery while falling or ragdolled, per-frame animation and
' modifier blending, retreat and wait timers, a timed revive sequence and an idle frame counter.
' All members act on Target and the shared fields of PedState, so calls in this file read values
' that other calls in it left behind. UpdateBehaviour drives most of the work: it calls
' StartTracking, may call ShowLabel, and leaves IsDirty set for a later ShowLabel. StartTimer must
' run before StopTimer, and BeginWait before EndWait, because they share the IsRetreating and
' IsExhausted flags.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace App
    Partial Public Class CompanionScript
        Inherits Script

        Partial Private Class PedState

            ''' <summary>
            ''' Set to True in UpdateTimers at the moment the revive native is called on Target.
            ''' </summary>
            Private WasRevived As Boolean

            ''' <summary>
            ''' When inactive, Z is always zeroed and the result goes to SetEntityRotation; when
            ''' active, force alone decides whether Z is zeroed before the vector is stored in
            ''' LastPosition.
            ''' </summary>
            Private Sub UpdatePosition(position As Vector3, Optional force As Boolean = False)
                If force OrElse Not IsActive2 Then
                    position.Z = 0F
                End If
                If IsActive2 Then
                    LastPosition = position
                Else
                    Audio.NativeBridge.SetEntityRotation(Target, ScaleVector(position, 0.0), 0, True)
                End If
            End Sub

            ''' <summary>
            ''' Stores in LastPosition a unit direction from Target toward destination, and sets
            ''' Drift to 50 plus the speed of other, so other moving at 4 gives Drift 54.
            ''' </summary>
            Public Sub AimAtTarget(destination As Vector3, other As Entity)
                If Not IsActive2 Then
                    UpdateMovement()
                    Return
                End If
                Dim current As Vector3 = GetPosition(Target)
                ' Within 1 unit the aim is dropped: Distance is cleared and LastPosition and Drift
                ' keep their old values.
                If Not (current.DistanceTo(destination) > 1.0F) Then
                    Distance = 0.0
                    Return
                End If
                Dim lookAt As Vector3 = destination
                Dim hit As RaycastResult = RaycastWorld(GetPosition(Target), lookAt, IntersectOptions.Map)
                ' If map geometry lies between Target and destination and the hit point is more
                ' than 2 units short, the aim is lifted 3 units above the hit point so it passes
                ' over the obstacle.
                If hit.DitHitAnything Then
                    current = hit.HitCoords
                    If Not (current.DistanceTo(destination) <= 2.0F) Then
                        lookAt = AddVector(hit.HitCoords, GetWorldUp() * 3.0F)
                    End If
                End If
                LastPosition = NormalizeVector(lookAt - CType(Target, Entity).Position)
                Dim otherSpeed As Double = 0.0
                If Audio.NativeBridge.IsEntityValid(other) Then
                    Dim velocity As Vector3 = GetVelocity(other)
                    otherSpeed = velocity.Length()
                End If
                Drift = 50.0 + otherSpeed
            End Sub

            ''' <summary>
            ''' Backdates LastSeenTime by one second and stops Target in place.
            ''' </summary>
            Public Sub ResetTimer()
                LastSeenTime = GetNow().Subtract(New TimeSpan(0, 0, 1))
                SetVelocity(Target, ZeroVector())
                Distance = 0.0
            End Sub

            ''' <summary>
            ''' Acts only while Target is falling or ragdolled, and at most once every 500 ms,
            ''' measured against StartTime2.
            ''' </summary>
            Private Sub StartTracking()
                If Not (IsFalling(Target) OrElse CType(Target, Ped).IsRagdoll) Then
                    Return
                End If
                Dim current As Date = Now
                If current.Subtract(StartTime2).TotalMilliseconds <= 500.0 Then
                    Return
                End If
                StartTime2 = GetNow()
                Dim velocity As Vector3 = GetVelocity(Target)
                ' Turning ragdoll off and back on pulls the ped out of its current ragdoll before
                ' the velocity is written back.
                If IsRagdoll(Target) Then
                    SetCanRagdoll(Target, False)
                    SetCanRagdoll(Target, True)
                End If
                ' Only the horizontal part of the velocity is kept, so clearing tasks does not
                ' halt horizontal motion.
                velocity.Z = 0F
                ClearTasks(GetTask(Target))
                SetVelocity(Target, velocity)
            End Sub

            ''' <summary>
            ''' Runs only after something set IsDirty, and clears the flag so each change plays the
            ''' animations once.
            ''' </summary>
            Private Sub ShowLabel(Optional duration As Double = 2.0)
                If Not IsDirty Then
                    Return
                End If
                IsDirty = False
                Audio.NativeBridge.PlayEntityAnimation(Target, Localization.StringTable.GetString(28886), GetString(28874), duration)
                Audio.NativeBridge.PlayEntityAnimation(Target, PrimaryText, SecondaryText, duration)
            End Sub

            ''' <summary>
            ''' Picks one of two label sets from Speed against SpeedLimit, applies the modifier if
            ''' it is missing, then nudges BlendAmount back and forth between Duration minus Margin
            ''' and Duration plus Tolerance.
            ''' </summary>
            Private Sub UpdateBehaviour()
                Dim stageValue As Short
                If IsRagdoll(Target) Then
                    Return
                End If
                StartTracking()
                IsFinished = False
                ' A pending reset uses up this call: the labels are replayed and no blending is
                ' done.
                If PendingReset Then
                    PendingReset = False
                    ShowLabel(2.0)
                    Return
                End If
                Radius2 = 8.0
                Duration = 0.369
                Tolerance = 0.2
                Margin = 0.2
                FadeStep = 0.00035
                stageValue = 0
                If EntityHandle = -1 Then
                    Audio.NativeBridge.NextPooledHandle(EntityHandle)
                End If
                ' Above the limit the set is stage 3 with Duration 0.369 and a margin of 0.2
                ' either side; otherwise it is stage 0 with Duration 0.454 and a margin of 0.01.
                If Speed > SpeedLimit Then
                    StartLabel = GetString(29310)
                    EndLabel = GetString(29334)
                    stageValue = 3
                    SecondaryText = Localization.StringTable.GetString(29398)
                    PrimaryText = Localization.StringTable.GetString(29424)
                    Intensity = 0.519
                Else
                    StartLabel = GetString(28788)
                    EndLabel = GetString(28828)
                    Duration = 0.454
                    Tolerance = 0.01
                    Margin = 0.01
                    SecondaryText = GetString(28874)
                    PrimaryText = GetString(28886)
                    Intensity = 0.237
                End If
                If HasPendingStart Then
                    HasPendingStart = False
                    ClearCache(EntityHandle)
                End If
                ' A stage change restarts the blend at the new Duration; tasks are cleared only
                ' when leaving stage 0.
                If Stage <> stageValue Then
                    BlendAmount = Duration
                    If Stage = 0 Then
                        ClearTasks(GetTask(Target))
                    End If
                End If
                Stage = CByte(stageValue)
                If CompareStrings(SecondaryText, "", False) <> 0 Then
                    ' A modifier that is not yet attached is applied and the call ends, so the
                    ' timed actions start on a later call.
                    If Not Audio.NativeBridge.IsPedModelAttached(Target, PrimaryText, SecondaryText, 1.0) Then
                        Audio.NativeBridge.ApplyPedModifier(Target, PrimaryText, SecondaryText, 8.0, CType(49, Audio.NativeBridge.CollisionMode), False, 1.0, Intensity, True)
                        IsDirty = True
                        Return
                    End If
                End If
                If CompareStrings(SecondaryText, "", False) <> 0 Then
                    InvokeTimedAction(Target, PrimaryText, SecondaryText, 0.01)
                    RunScheduledAction(Target, PrimaryText, SecondaryText, Intensity)
                    IsDirty = True
                    ' Intensity is reassigned to 0.519 or 0.237 above on every call, so here 0.237
                    ' plus or minus 0.0001 is still above 0.2 and Phase2 becomes -1.
                    Intensity += Phase2 * 0.0001
                    If Intensity > 0.2 Then
                        Phase2 = -1
                    ElseIf Not (Intensity >= 0.0) Then
                        Intensity = 0.0
                        Phase2 = 1
                    End If
                End If
                If Audio.NativeBridge.IsPedModelAttached(Target, EndLabel, StartLabel, 1.0) Then
                    InvokeTimedAction(Target, EndLabel, StartLabel, 0.01)
                    Audio.NativeBridge.SetPedStat(Target, EndLabel, StartLabel, BlendAmount)
                    If Tolerance <= 0.0 Then
                        Return
                    End If
                    ' With stage 0 numbers the blend runs between 0.444 and 0.464 in steps of
                    ' 0.00035, about 57 calls per sweep.
                    BlendAmount += Direction * FadeStep
                    If Not (BlendAmount <= Duration + Tolerance) Then
                        Direction = -1
                    ElseIf Not (BlendAmount >= Duration - Margin) Then
                        Direction = 1
                    End If
                Else
                    ' Reapplies the modifier when it is detached, never passing a negative blend.
                    Audio.NativeBridge.ApplyPedModifier(Target, EndLabel, StartLabel, Radius2, CType(9, Audio.NativeBridge.CollisionMode), True, 1.0, Maximum(0.0, BlendAmount), True)
                End If
            End Sub

            ''' <summary>
            ''' Plays both label sets, a third pair and the current pair for 10 each, then the
            ''' ShowLabel pair if IsDirty is set.
            ''' </summary>
            Private Sub ApplyLabels()
                Audio.NativeBridge.PlayEntityAnimation(Target, GetString(29334), GetString(29310), 10.0)
                Audio.NativeBridge.PlayEntityAnimation(Target, Localization.StringTable.GetString(28828), Localization.StringTable.GetString(28788), 10.0)
                Audio.NativeBridge.PlayEntityAnimation(Target, GetString(29478), GetString(29500), 10.0)
                Audio.NativeBridge.PlayEntityAnimation(Target, EndLabel, StartLabel, 10.0)
                ShowLabel(2.0)
            End Sub

            ''' <summary>
            ''' Returns False in every case, so StopTimer and EndWait always return False.
            ''' </summary>
            Public Function HasFailed() As Boolean
                Return False
            End Function

            Public Sub SetTargetPosition(position As Vector3)
                AimPoint = position
            End Sub

            ''' <summary>
            ''' Seconds since RetreatTime, capped at 1.0: 0.4 s gives 0.4 and 2.5 s gives 1.0.
            ''' </summary>
            Public Function GetElapsedSeconds() As Double
                Return Minimum(1.0, GetNow().Subtract(RetreatTime).TotalMilliseconds / 1000.0)
            End Function

            Public Sub StartTimer()
                ' RetreatTime is set only on the first call of a run, so repeated calls show a
                ' growing value.
                If Not IsRetreating Then
                    IsRetreating = True
                    RetreatTime = GetNow()
                End If
                ShowSubtitleForDuration(ConcatStrings(Localization.StringTable.GetString(29532), ToText(GetElapsedSeconds())), 20)
            End Sub

            ''' <summary>
            ''' Saves the capped elapsed time, turns on the overlay in the settings object and shows
            ''' it; nothing changes if no retreat is running.
            ''' </summary>
            Public Function StopTimer() As Boolean
                If Not IsRetreating Then
                    Return HasFailed()
                End If
                IsRetreating = False
                ElapsedSeconds = GetElapsedSeconds()
                CType(Anchor2, Scripts2.ScriptHost.ActionSettings).ShowOverlay = True
                ShowSubtitleMessage(ConcatStrings(GetString(29566), CStr(ElapsedSeconds)))
                Return HasFailed()
            End Function

            ''' <summary>
            ''' Same cap as GetElapsedSeconds, counted from RestUntil.
            ''' </summary>
            Public Function GetWaitProgress() As Double
                Return System.Math.Min(1.0, GetNow().Subtract(RestUntil).TotalMilliseconds / 1000.0)
            End Function

            Public Sub BeginWait()
                If Not IsExhausted Then
                    IsExhausted = True
                    RestUntil = GetNow()
                End If
                ShowSubtitleForDuration(ConcatStrings(GetString(29584), ToText(GetWaitProgress())), 20)
            End Sub

            Public Function EndWait() As Boolean
                If IsExhausted Then
                    IsExhausted = False
                    WaitSeconds = GetWaitProgress()
                    CType(Anchor2, Scripts2.ScriptHost.ActionSettings).ShowOverlay = True
                    ShowSubtitleMessage(Localization.StringTable.GetString(29634) & DirectCast(ToText(WaitSeconds), String))
                End If
                Return HasFailed()
            End Function

            ''' <summary>
            ''' Scales amount by MinDistance while active, else by MaxDistance; CInt rounds half to
            ''' even, so 10 times 1.25 gives 12.
            ''' </summary>
            Private Sub ApplyVolume(ped As Ped, amount As Integer)
                Dim factor As Double = CType(Config, PedConfig).MinDistance
                If Not IsActive Then
                    factor = CType(Config, PedConfig).MaxDistance
                End If
                Audio.NativeBridge.HandleBonePed(ped, CInt(amount * factor), Target, True)
            End Sub

            ''' <summary>
            ''' A revive state machine: 0 is idle, 1 waits more than 1000 ms before the revive, 2
            ''' waits more than 500 ms before clearing ragdoll. More than 3000 ms in any phase drops
            ''' it back to 0.
            ''' </summary>
            Private Sub UpdateTimers()
                Dim current As Date
                Dim elapsed As TimeSpan
                If PhaseState > 0 Then
                    current = GetNow()
                    elapsed = current.Subtract(StateStart)
                    If Not (elapsed.TotalMilliseconds <= 3000.0) Then
                        PhaseState = 0
                        Return
                    End If
                    If PhaseState = 1 Then
                        current = GetNow()
                        elapsed = current.Subtract(StateStart)
                        If Not (elapsed.TotalMilliseconds > 1000.0) Then
                            Return
                        End If
                        PhaseState = 2
                        ClearTasks(CType(Target, Ped).Task)
                        CallNative(Hash.REVIVE_INJURED_PED, New InputArgument() {CType(Target, Ped)})
                        Audio.NativeBridge.ConfigureEntity(Target, 1000, 1000, CType(-666, Audio.NativeBridge.ActionMode), True, True, False)
                        Audio.NativeBridge.SetEntityVisibility(Target, True, True)
                        WasRevived = True
                        RetryCount += 1
                        ' Restarting StateStart makes the 3000 ms limit count per phase rather
                        ' than from the first phase.
                        StateStart = GetNow()
                    ElseIf PhaseState = 2 Then
                        current = GetNow()
                        elapsed = current.Subtract(StateStart)
                        If Not (elapsed.TotalMilliseconds > 500.0) Then
                            Return
                        End If
                        PhaseState = 0
                        Audio.NativeBridge.SetEntityVisibility(Target, True, True)
                        SetCanRagdoll(Target, False)
                        SetCanRagdoll(Target, True)
                    End If
                ElseIf GetHealth(Target) < 0 Then
                    If Not (Timer <= 500.0) Then
                        SetHealth(Target, CInt(Timer))
                        Audio.NativeBridge.ConfigureEntity(Target, 1000, 1000, CType(-666, Audio.NativeBridge.ActionMode), True, True, False)
                        PhaseState = 1
                        StateStart = GetNow()
                    End If
                End If
            End Sub

            ''' <summary>
            ''' True only when Target is dead and Timer is at most 500; a dead ped with a higher
            ''' Timer gets its health set to the rounded Timer and the method returns False.
            ''' </summary>
            Private Function CanContinue() As Boolean
                If CType(Target, Entity).IsAlive Then
                    Return False
                End If
                If Timer <= 500.0 Then
                    Return True
                End If
                SetHealth(Target, CInt(RoundValue(Timer)))
                Return False
            End Function

            ''' <summary>
            ''' Counts calls while inactive and not ragdolled, stopping at 255; any other call
            ''' resets the count to zero.
            ''' </summary>
            Public Sub TickFrame()
                If Not IsActive2 AndAlso Not IsRagdoll(Target) Then
                    If FrameCounter < Byte.MaxValue Then
                        FrameCounter = CByte(FrameCounter + 1)
                    End If
                Else
                    FrameCounter = 0
                End If
            End Sub
        End Class
    End Class
End Namespace
