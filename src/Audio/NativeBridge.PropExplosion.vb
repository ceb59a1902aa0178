' Drives two effects on game entities. PropExplosion handles a prop that AttachAt arms and
' RunStateMachine then steers, keeps visible and checks for contact each time it is called.
' Detonate blows the prop up and Release deletes it. The _hasDetonated flag works as the armed
' flag: AttachAt sets it, Detonate clears it, and _armedAt is the time that both of
' RunStateMachine's timers count from. NativeWrappers.ScanForTargets is meant to be called
' repeatedly after construction. It collects entities touching a fast-moving Target, knocks back
' peds, vehicles and attached props, and records them in _affected so each is handled once.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge
        Partial Public Class PropExplosion


            Public Sub RunStateMachine()
                ' Nothing runs until AttachAt has set this flag, and nothing runs after Detonate
                ' clears it.
                If Not _hasDetonated Then
                    Exit Sub
                End If

                ' Rotation is reapplied on every call from Offset, through ScalePosition with an
                ' amount of 0, so the prop keeps a fixed orientation while it flies.
                SetRotation(_bombEntity, ScalePosition(Offset, 0))
                If CType(_bombEntity, Entity).IsAttached() Then
                    DetachEntity(_bombEntity)
                End If

                ' Velocity is Offset scaled by Radius, so Offset (0,1,0) and Radius 30 give
                ' (0,30,0). When IsAudible is set the flag is cleared, so only one push is
                ' applied; otherwise the push repeats on every call while _isActive holds.
                If _isActive Then
                    CType(_bombEntity, Entity).Velocity = ScaleVelocity(Offset, CSng(Radius))
                    If IsAudible Then
                        _isActive = False
                    End If
                End If

                ' The prop is forced visible and its alpha reset on every call, undoing any change
                ' made elsewhere.
                If Not IsEntityVisible(_bombEntity) Then
                    SetEntityVisible(_bombEntity, True)
                End If
                ResetEntityAlpha(_bombEntity)

                Dim currentTime As DateTime = GetTimestamp()
                Dim elapsed As TimeSpan = currentTime.Subtract(_armedAt)
                ' Contact is ignored for the first 200 ms after arming.
                If elapsed.TotalMilliseconds <= 200 Then
                    Exit Sub
                End If

                ' With the same start and end point, the capsule acts as a 0.2-radius sphere
                ' around the prop, and the prop itself is excluded from the test.
                Dim hit As RaycastResult = RaycastCapsule(GetPosition(_bombEntity), GetPosition(_bombEntity), 0.2F, IntersectOptions.Everything, _bombEntity)
                If hit.DitHitAnything Then
                    ' A valid hit entity detonates only if its handle is not in ExcludedHandles
                    ' and it is not attached to a valid Anchor. A hit without a valid entity
                    ' detonates at once.
                    If IsValidTarget(hit.HitEntity) Then
                        If Not ExcludedHandles.Contains(GetHandle(hit.HitEntity)) Then
                            If Not IsValidTarget(Anchor) OrElse Not hit.HitEntity.IsAttachedTo(CType(Anchor, Entity)) Then
                                Detonate()
                            End If
                        End If
                    Else
                        Detonate()
                    End If
                End If

                ' The time is read again as a fallback. Because Detonate has already cleared
                ' _hasDetonated, this fires only when no contact detonation happened and more than
                ' 2200 ms have passed since arming.
                currentTime = GetTimestamp()
                elapsed = currentTime.Subtract(_armedAt)
                If _hasDetonated AndAlso elapsed.TotalMilliseconds > 2200 Then
                    Detonate()
                End If
            End Sub


            ''' <summary>
            ''' Arms the prop only once; calls made while it is already armed are ignored.
            ''' </summary>
            Public Sub AttachAt(ByVal newOffset As Vector3)
                If _hasDetonated Then
                    Exit Sub
                End If

                _hasDetonated = True
                Offset = newOffset

                CType(_bombEntity, Entity).Detach()

                ' The audible variant gets one effect at scales 1 and 2. Otherwise, one effect at
                ' scale 0.001 and a second at scale 1 are created.
                If IsAudible Then
                    NativeBridge.CreateEffectWithRetry(_bombEntity, GetString(34208), GetString(2956), New Vector3(0F, 0F, 0F), New Vector3(0F, 0F, 0F), 1, 2, False)
                Else
                    NativeBridge.CreateEffectWithRetry(_bombEntity, GetString(34248), Global.Localization.StringTable.GetString(2956), New Vector3(0F, 0F, 0F), New Vector3(0F, 0F, 0F), 0.001, 0.001, False)
                    NativeBridge.CreateEffectWithRetry(_bombEntity, Global.Localization.StringTable.GetString(34296), GetString(34354), New Vector3(0F, 0F, 0F), New Vector3(0F, 0F, 0F), 1, 1, False)
                End If

                ' The arm time is stamped after the effects are created, so both timers in
                ' RunStateMachine count from this point.
                _armedAt = GetTimestamp()
            End Sub


            Public Sub Detonate()
                ' The flag is cleared first, so the fallback check at the end of RunStateMachine
                ' cannot call Detonate a second time.
                _hasDetonated = False
                ' The explosion is placed at the prop's current position and attributed to Owner,
                ' using Blast, Damage and Radius2.
                NativeBridge.PlayParticleEffect(GetPosition(_bombEntity), Blast, Damage, Radius2, True, True, CType(Owner, Entity))
                Release()
            End Sub


            ''' <summary>
            ''' Throws with a localized message if the prop is no longer a valid entity.
            ''' </summary>
            Public Sub Release()
                If Not IsValidTarget(_bombEntity) Then
                    Throw New Exception(DirectCast(GetString(34390), String))
                End If

                ' Particle effects are removed while the entity handle still exists; only after
                ' that is the entity deleted.
                CallNative(Hash.REMOVE_PARTICLE_FX_FROM_ENTITY, New InputArgument() {CType(ToInputArgument(_bombEntity), InputArgument)})
                DeleteEntity(_bombEntity)
            End Sub


            Friend Shared Function ScalePosition(ByVal vector As Vector3, ByVal amount As Double) As Vector3
                Return NativeBridge.WithRotation(vector, amount)
            End Function

            Friend Shared Sub SetRotation(ByVal gameEntity As Object, ByVal rotation As Vector3)
                CType(gameEntity, Entity).Rotation = rotation
            End Sub

            Friend Shared Sub DetachEntity(ByVal gameEntity As Object)
                CType(gameEntity, Entity).Detach()
            End Sub

            Friend Shared Function ScaleVelocity(ByVal vector As Vector3, ByVal factor As Single) As Vector3
                Return vector * factor
            End Function

            Friend Shared Function IsEntityVisible(ByVal gameEntity As Object) As Boolean
                Return CType(gameEntity, Entity).IsVisible
            End Function

            Friend Shared Sub SetEntityVisible(ByVal gameEntity As Object, ByVal visible As Boolean)
                CType(gameEntity, Entity).IsVisible = visible
            End Sub

            Friend Shared Sub ResetEntityAlpha(ByVal gameEntity As Object)
                CType(gameEntity, Entity).ResetAlpha()
            End Sub

            Friend Shared Function GetTimestamp() As DateTime
                Return Now
            End Function

            Friend Shared Function GetPosition(ByVal gameEntity As Object) As Vector3
                Return CType(gameEntity, Entity).Position
            End Function

            Friend Shared Function RaycastCapsule(ByVal source As Vector3, ByVal destination As Vector3, ByVal capsuleRadius As Single, ByVal options As IntersectOptions, ByVal ignoreEntity As Object) As RaycastResult
                Return World.RaycastCapsule(source, destination, capsuleRadius, options, CType(ignoreEntity, Entity))
            End Function

            Friend Shared Function IsValidTarget(ByVal gameEntity As Object) As Boolean
                Return NativeBridge.IsEntityValid(gameEntity)
            End Function

            Friend Shared Function GetHandle(ByVal gameEntity As Object) As Integer
                Return CType(gameEntity, Entity).Handle
            End Function

            Friend Shared Function GetString(ByVal id As Integer) As Object
                Return Global.Localization.StringTable.GetString(id)
            End Function

            ''' <summary>
            ''' The entity is cast to Prop before it is converted, so this fails for any entity that
            ''' is not a prop.
            ''' </summary>
            Friend Shared Function ToInputArgument(ByVal gameEntity As Object) As Object
                Return CType(CType(gameEntity, Prop), InputArgument)
            End Function

            Friend Shared Sub CallNative(ByVal nativeHash As Hash, ByVal arguments As Object)
                [Function].Call(nativeHash, CType(arguments, InputArgument()))
            End Sub

            Friend Shared Sub DeleteEntity(ByVal gameEntity As Object)
                CType(gameEntity, Entity).Delete()
            End Sub
        End Class


        Partial Public Class NativeWrappers
            ''' <summary>
            ''' Target is the moving entity whose contacts are scanned; it is also used as the
            ''' centre of the search and of the capsule test.
            ''' </summary>
            Public Target As Object

            ''' <summary>
            ''' Owner ped, who is never knocked back and is passed to HandleBonePed for each ped
            ''' that is hit.
            ''' </summary>
            Private _ownerPed As Object

            ''' <summary>
            ''' Base amount for HandleBonePed, scaled by force. A value of 0 or less skips that call
            ''' entirely.
            ''' </summary>
            Public Range As Double = 200

            ''' <summary>
            ''' Divisor that turns Target's speed into the force ratio.
            ''' </summary>
            Public ScanRadius As Double = 100.0

            ''' <summary>
            ''' Entities already handled. They are skipped in later scans, so each one is hit at
            ''' most once per instance.
            ''' </summary>
            Private _affected As New List(Of Entity)

            ''' <summary>
            ''' Search radius around Target used to gather nearby entities.
            ''' </summary>
            Public ExplosionRange As Double = 5

            ''' <summary>
            ''' Radius of the capsule test around Target.
            ''' </summary>
            Public Intensity As Double = 1


            ''' <summary>
            ''' Target must be moving faster than this before anything is scanned.
            ''' </summary>
            Public SpeedThreshold As Double = 20


            Private _lastTick As Date

            ''' <summary>
            ''' Maximum gap allowed between fast calls. _lastTick is refreshed only when the speed
            ''' check passes, so a Target that stays at or below SpeedThreshold for more than
            ''' TimeoutMs makes the next call throw.
            ''' </summary>
            Public TimeoutMs As Short = 1000

            Public Sub New(ByVal targetEntity As Entity, ByVal ownerPed As Ped)
                Target = targetEntity
                _ownerPed = ownerPed

                _lastTick = GetNow()

            End Sub

            Public Sub ScanForTargets()
                Dim currentTime As Date = Now
                Dim elapsed As TimeSpan = currentTime.Subtract(_lastTick)
                If elapsed.TotalMilliseconds > TimeoutMs Then
                    Throw New Exception(DirectCast(GetString(24492), String))
                End If

                Dim velocity As Vector3 = GetVelocity(Target)
                If Not (velocity.Length() > SpeedThreshold) Then
                    Exit Sub
                End If

                _lastTick = Now

                Dim candidates As New List(Of Entity)

                ' Nearby entities qualify only if they are valid, not yet affected, and touching
                ' Target in either direction. An exception on any single entity is swallowed, so
                ' it skips only that entity.
                Dim nearby() As Entity = CType(GetNearbyEntities(GetPosition(Target), CSng(ExplosionRange)), Entity())

                For Each nearbyEntity As Entity In nearby
                    Try
                        If IsValidTarget(nearbyEntity) Then
                            If Not NativeBridge.ContainsEntityHandle(_affected, GetEntityHandle(nearbyEntity)) Then
                                If IsTouchingEntity(nearbyEntity, Target) OrElse IsTouchingEntity(Target, nearbyEntity) Then
                                    candidates.Add(nearbyEntity)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next

                ' The capsule test adds one more contact, provided it is not the owner, not
                ' attached to the owner or to Target, and not already affected.
                Dim hit As RaycastResult = RaycastCapsule(GetPosition(Target), GetPosition(Target), CSng(Intensity), IntersectOptions.Everything, Target)
                If hit.DitHitEntity Then
                    If Not CompareEntities(hit.HitEntity, _ownerPed) AndAlso Not IsAttachedTo6(hit.HitEntity, _ownerPed) AndAlso Not hit.HitEntity.IsAttachedTo(CType(Target, Entity)) AndAlso Not NativeBridge.ContainsEntityHandle(_affected, hit.HitEntity.Handle) Then
                        candidates.Add(hit.HitEntity)
                    End If
                End If

                For Each candidate As Entity In candidates
                    Try
                        If Not CompareEntities(candidate, _ownerPed) Then
                            velocity = GetVelocity(Target)
                            ' Force is held to at least 0.05 by Math.Max. With the default
                            ' ScanRadius of 100, a speed of 40 passes a ratio of 0.4 to GetMinimum
                            ' alongside 1.
                            Dim force As Double = System.Math.Max(0.05, GetMinimum(1, velocity.Length() / ScanRadius))

                            If CheckEntityFlag(candidate) Then
                                ' When CheckEntityFlag holds, the candidate is cast to Ped, so it
                                ' must be one. It is configured and ragdolled before HandleBonePed
                                ' gets Range times force; with Range 200 and force 0.4 that amount
                                ' is 80.
                                NativeBridge.ConfigureEntity(CType(candidate, Ped), 1000, 1000, ActionMode.Unchanged, True, True, False)
                                ApplyEntityAction(CType(candidate, Ped), AnimationKind.Ragdoll)
                                If Not (Range <= 0) Then
                                    NativeBridge.HandleBonePed(CType(candidate, Ped), CInt(RoundValue(Range * force)), _ownerPed, True)
                                End If
                            ElseIf NativeBridge.IsVehicleEntity(candidate) Then
                                ' Vehicles are driven towards Target's current position rather
                                ' than damaged.
                                NativeBridge.AnimateEntityTowards(CType(candidate, Vehicle), GetPosition(Target), 200, 200, 0, 1, 0.2)
                            ElseIf NativeBridge.IsPropEntity(candidate) Then
                                If IsAttached6(candidate) Then
                                    ' For an attached prop, peds within 3 units that the prop is
                                    ' attached to get 0.7 of the ped amount; with Range 200 and
                                    ' force 0.4 that is 56. Each such ped is added to _affected.
                                    Dim peds() As Ped = CType(GetNearbyPeds(candidate.Position, 3.0F), Ped())
                                    For Each nearbyPed As Ped In peds
                                        Try
                                            If IsValidTarget(nearbyPed) AndAlso IsAttachedTo6(candidate, nearbyPed) AndAlso Not NativeBridge.ContainsEntityHandle(_affected, GetEntityHandle(nearbyPed)) AndAlso Not CompareEntities(nearbyPed, _ownerPed) Then
                                                NativeBridge.ConfigureEntity(nearbyPed, 1000, 1000, ActionMode.Unchanged, True, True, False)
                                                NativeBridge.PlayPedAnimation(nearbyPed, AnimationKind.Ragdoll)
                                                If Not (Range <= 0) Then
                                                    NativeBridge.HandleBonePed(nearbyPed, CInt(RoundValue(Range * force * 0.7)), _ownerPed, True)
                                                End If
                                                _affected.Add(nearbyPed)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                End If
                            End If

                            ' Each non-owner candidate is recorded, whatever its type, unless an
                            ' exception was thrown earlier in its handling.
                            _affected.Add(candidate)
                        End If
                    Catch ex As Exception
                    End Try
                Next

            End Sub

            Friend Shared Function GetNow() As DateTime
                Return Now
            End Function

            Friend Shared Function GetString(ByVal id As Integer) As Object
                Return Global.Localization.StringTable.GetString(id)
            End Function

            Friend Shared Function GetVelocity(ByVal gameEntity As Object) As Vector3
                Return CType(gameEntity, Entity).Velocity
            End Function

            Friend Shared Function GetPosition(ByVal gameEntity As Object) As Vector3
                Return CType(gameEntity, Entity).Position
            End Function

            ''' <summary>
            ''' Returns Object, which the caller casts to an Entity array.
            ''' </summary>
            Friend Shared Function GetNearbyEntities(ByVal position As Vector3, ByVal searchRadius As Single) As Object
                Return World.GetNearbyEntities(position, searchRadius)
            End Function

            Friend Shared Function IsValidTarget(ByVal gameEntity As Object) As Boolean
                Return NativeBridge.IsEntityValid(gameEntity)
            End Function
        End Class
    End Class
End Namespace
