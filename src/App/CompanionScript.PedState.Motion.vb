' Runs a per-ped effect as a phase state machine and moves the ped one step at a time.
' PushNearbyEntities moves Phase from 1 to 2 to 3, and StopEffect returns it to 0. UpdateMotion
' ramps three blend factors and integrates momentum, tilt and bank from the ped's flags. It then
' builds a velocity from GroundVelocity, applies it and turns the smoothed heading and sway into
' the ped's rotation. Both methods read and write shared PedState fields such as Phase, StartTime,
' Distance, Bank, GroundVelocity and WindDirection.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports Audio
Imports Localization

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    Partial Private Class PedState


        Private Sub PushNearbyEntities()
            ' A Phase of 0 or below means no effect is running; StopEffect uses the same guard, so
            ' a second stop does nothing.
            If Phase <= 0 Then
                Return
            End If

            ' Failure in any phase ends the effect, and Phase 0 makes later calls return early.
            If HasFailed() Then
                StopEffect()
                Return
            End If

            ' The effect only continues while the ped is active or grounded.
            If Not IsActive AndAlso Not Grounded Then
                StopEffect()
                Return
            End If

            If Phase = 1 Then
                ' An Altitude above -25 ends the effect at once. At -30, the effect ends if more
                ' than 1500 ms have passed since StartTime and keeps trying at 800 ms.
                If Altitude <= -25.0 Then
                    Dim current As DateTime = Now
                    Dim elapsed As TimeSpan = current.Subtract(StartTime)
                    If elapsed.TotalMilliseconds > 1500.0 Then
                        StopEffect()
                        Return
                    End If

                    ' Until the check on string-table entries 29172 and 29234 succeeds, the
                    ' modifier is reapplied on every call; phase 2 starts on the next call after
                    ' success.
                    If NativeBridge.IsPedModelAttached(Target, StringTable.GetString(29172), GetString(29234), 1.0) Then
                        Phase = 2
                    Else
                        NativeBridge.ApplyPedModifier(Target, GetString(29172), GetString(29234), 8.0, CType(8, NativeBridge.CollisionMode), False, 1.0, 0.27, True)
                    End If
                Else
                    StopEffect()
                End If
            ElseIf Phase = 2 Then
                ' Casts a 0.2-radius capsule from the ped straight down by RayLength, skipping the
                ' ped itself.
                Dim hit As RaycastResult = CapsuleCastExcludingEntity(GetPosition(Target), AddVector(CType(Target, Entity).Position, ScaleVector(Vector3.WorldDown, CSng(RayLength))), 0.2F, CType(-1, IntersectOptions), Target)
                Dim position As Vector3 = CType(Target, Entity).Position
                ' The spawn point is a random spot within 0.3 of the ped, raised 2 units and then
                ' snapped to the ground.
                Dim spawnPoint As Vector3 = NativeBridge.SnapToGround(position.Around(0.3F) + Vector3.WorldUp * 2.0F)

                Dim canSpawn As Boolean
                ' If the cast lands on an entity, spawning needs the snapped point within 0.7 of
                ' the ped; with no hit, or a non-entity hit, spawning is allowed.
                If hit.DitHitAnything AndAlso hit.DitHitEntity Then
                    canSpawn = spawnPoint.DistanceTo(GetPosition(Target)) < 0.7
                Else
                    canSpawn = True
                End If

                ' Starts with the hit entity, then adds valid entities within 10 × Radius (20 for
                ' Radius 2). The ped, anything attached to it and the hit entity are left out, so
                ' the hit entity is listed once.
                Dim ignored As New List(Of Entity)()
                If hit.DitHitEntity Then
                    ignored.Add(hit.HitEntity)
                End If

                Dim nearby As Entity() = World.GetNearbyEntities(GetPosition(Target), CSng(10.0 * Radius))
                For index As Integer = 0 To nearby.Length - 1
                    Dim candidate As Entity = nearby(index)
                    ' An exception while checking one candidate skips only that candidate.
                    Try
                        If NativeBridge.IsEntityValid(candidate) AndAlso Not AreSame(candidate, Target) AndAlso Not IsEntityAttached(candidate, Target) AndAlso Not AreSame(candidate, hit.HitEntity) Then
                            ignored.Add(candidate)
                        End If
                    Catch ex As Exception
                    End Try
                Next

                For Each item As Entity In ignored
                Next

                If canSpawn Then
                    ' size is 3 × Radius plus three times a random draw, and effectScale is Radius
                    ' plus one draw; with Radius 1 and draws of 0.5, these give 4.5 and 1.5.
                    Dim size As Double = Radius * 3.0 + NextDouble2(CompanionScript._random) * 3.0
                    Dim effectScale As Double = Radius + NextDouble2(CompanionScript._random)
                    Dim items As New List(Of NativeBridge.DecalType)()
                    items.Add(CType(5000, NativeBridge.DecalType))
                    items.Add(CType(5001, NativeBridge.DecalType))
                    ' One of the two decal types is picked by a random index bounded by the list
                    ' count, and size is passed for both dimensions.
                    NativeBridge.SpawnProjectile(spawnPoint, items(RandomNext(CompanionScript._random, 0, GetTrackedCount(items))), size, size, 20.0, 1.0, 0.1, 0.1, 0.1)
                    ' Both bone effects use the same names and scale; the first converts the bone
                    ' position with GetOffsetFromWorldCoords, the second with GetLocalOffset.
                    NativeBridge.CreateEffectAt(Target, GetString(29280), GetString(2956), CType(Target, Entity).GetOffsetFromWorldCoords(GetBonePosition(Target, CType(65245, Bone))), ZeroVector(), effectScale, 1.0)
                    NativeBridge.CreateEffectAt(Target, StringTable.GetString(29280), GetString(2956), GetLocalOffset(Target, GetBonePosition(Target, CType(35502, Bone))), ZeroVector(), effectScale, 1.0)
                    ' Only the active ped shakes the camera.
                    If IsActive Then
                        ShakeCamera(CType(2, CameraShake), 0.05F)
                    End If
                End If

                ' Phase 3 follows whether or not anything spawned, so this block runs once per
                ' effect.
                Phase = 3
            ElseIf Phase = 3 Then
                ' These calls repeat on every call until more than DelayMs has passed since the
                ' same StartTime that phase 1 measured.
                InvokeTimedAction(Target, GetString(29172), GetString(29234), 0.01)
                RunScheduledAction(Target, GetString(29172), StringTable.GetString(29234), 0.289)
                Dim current As DateTime = Now
                Dim elapsed As TimeSpan = current.Subtract(StartTime)
                If elapsed.TotalMilliseconds > DelayMs Then
                    StopEffect()
                End If
            End If
        End Sub

        Private Sub StopEffect()
            If Phase <= 0 Then
                Return
            End If

            Phase = 0
            Grounded = False
            ' The entity animation uses the same string-table pair as the phase 1 modifier.
            NativeBridge.PlayEntityAnimation(Target, GetString(29172), GetString(29234), 2.0)
        End Sub

        ''' <summary>
        ''' Advances the ped's motion by one call: ramps factors, integrates momentum, tilt and
        ''' bank, applies velocity, then sets rotation.
        ''' </summary>
        Private Sub UpdateMotion()
            If IsActive Then
                CallNative(CType(7856627101237848957L, Hash), New InputArgument() {ToNativeFloat(0.0)})
            End If

            ' Blend rises by 0.01 per call to at most 1 while HasPrevious or Braking holds, so 100
            ' calls from 0 reach 1; it drops straight to 0 otherwise. Boost and Scale follow the
            ' same pattern at 0.05.
            If HasPrevious OrElse Braking Then
                If Blend < 1.0 Then
                    Blend += 0.01
                    If Blend > 1.0 Then
                        Blend = 1.0
                    End If
                End If
            Else
                Blend = 0.0
            End If

            If IsPaused OrElse IsLocked Then
                If Boost < 1.0 Then
                    Boost += 0.05
                    If Boost > 1.0 Then
                        Boost = 1.0
                    End If
                End If
            Else
                Boost = 0.0
            End If

            If Airborne OrElse IsRecovering Then
                If Scale < 1.0 Then
                    Scale += 0.05
                    If Scale > 1.0 Then
                        Scale = 1.0
                    End If
                End If
            Else
                Scale = 0.0
            End If

            If HasPrevious Then
                ' Forward momentum grows by Blend up to MaxMomentum, and a leftover negative value
                ' also shrinks by 2% per call. When braking with Distance 5 and Blend 1, it
                ' becomes 4 and then 3.6, with a floor of MinMomentum.
                Distance += 1.0 * Blend
                If Distance < 0.0 Then
                    Distance *= 0.98
                End If
                If Distance > MaxMomentum Then
                    Distance = MaxMomentum
                End If
            ElseIf Braking Then
                Distance -= 1.0 * Blend
                If Distance > 0.0 Then
                    Distance *= 0.9
                End If
                If Distance < MinMomentum Then
                    Distance = MinMomentum
                End If
            End If

            ' Height tilts by 2 × Boost toward plus or minus MaxTilt; with neither flag set it
            ' decays by 5% per call, so 10 becomes 9.5.
            If IsPaused Then
                Height += 2.0 * Boost
                If Height > MaxTilt Then
                    Height = MaxTilt
                End If
            ElseIf IsLocked Then
                Height -= 2.0 * Boost
                If Height < MaxTilt * -1.0 Then
                    Height = MaxTilt * -1.0
                End If
            Else
                Height *= 0.95
            End If

            ' Bank follows the same rule as Height, using Scale and MaxBank.
            If Airborne Then
                Bank += 2.0 * Scale
                If Bank > MaxBank Then
                    Bank = MaxBank
                End If
            ElseIf IsRecovering Then
                Bank -= 2.0 * Scale
                If Bank < MaxBank * -1.0 Then
                    Bank = MaxBank * -1.0
                End If
            Else
                Bank *= 0.95
            End If

            ' Speed is negative when the point position + velocity lies closer to the ped than to
            ' the point one forward unit ahead.
            Dim forward As Vector3 = NormalizeOffset(GetRotation(Target))
            Dim ahead As Vector3 = AddVector(GetPosition(Target), CType(Target, Entity).Velocity)
            If ahead.DistanceTo(GetPosition(Target)) < ahead.DistanceTo(GetPosition(Target) + forward) Then
                Speed = GetVelocity(Target).Length() * -1.0F
            Else
                Speed = GetVelocity(Target).Length()
            End If

            ' A ragdolled ped keeps its updated Speed but skips the rest of the step.
            If IsRagdoll(Target) Then
                Return
            End If

            ' side is the unit vector from the ped's origin to its left offset in world space.
            Dim side As Vector3 = Vector3.Normalize(SubtractVectors(GetWorldOffset(Target, GetLeftVector()), CType(Target, Entity).GetOffsetInWorldCoords(ZeroVector())))

            ' A pending LastPosition overrides Destination once, is cleared and becomes
            ' GroundVelocity.
            Dim course As Vector3 = Destination
            If VectorsDiffer(LastPosition, ZeroVector()) Then
                course = LastPosition
                LastPosition = ZeroVector()
                GroundVelocity = course
            End If

            ' GroundVelocity keeps its value only for the active ped within the 200 timeout;
            ' otherwise course replaces it.
            If Not IsActive OrElse Not NativeBridge.IsWithinTimeout(200) Then
                GroundVelocity = course
            End If

            ' A nonzero Drift replaces Distance for this one step and is then consumed.
            Dim momentum As Double = Distance
            If Drift <> 0.0 Then
                momentum = Drift
                Drift = 0.0
            End If

            Dim groundHit As RaycastResult = CapsuleCast(GetPosition(Target), AddVector(GetPosition(Target), GetWorldDown()), 0.2F, CType(1, IntersectOptions))
            ' On ground contact, the vertical part of GroundVelocity is clamped in the direction
            ' allowed by IsFacingTarget, and negative Bank is cleared.
            If groundHit.DitHitAnything Then
                If NativeBridge.IsFacingTarget(Target, New Vector3()) Then
                    If GroundVelocity.Z < 0.0F Then
                        GroundVelocity.Z = 0.0F
                    End If
                Else
                    If GroundVelocity.Z > 0.0F Then
                        GroundVelocity.Z = 0.0F
                    End If
                End If

                If Bank < 0.0 Then
                    Bank = 0.0
                End If
            End If

            ' With momentum 10, Bank 5 and Height 0, velocity is 10 × GroundVelocity plus 0.5
            ' upward.
            Dim velocity As Vector3 = AddVector(ScaleVector(GroundVelocity, CSng(momentum)) + ScaleVector(GetWorldUp(), CSng(Bank)) * 0.1F, ScaleVector(side, CSng(Height)) * 0.1F)
            ' Passes the larger of 200 and the velocity's length.
            [Function].Call(CType(1028689870813569457L, Hash), New InputArgument() {ToNativePed(Target), BoxInputArgument(System.Math.Max(200.0F, velocity.Length()))})

            If Force <> ZeroVector() Then
                ' Force pulls velocity by 15% of its gap from the current velocity, decays by 5%
                ' per call and is zeroed below 0.01; the native then gets the new length.
                velocity = AddVector(velocity, ScaleVector(SubtractVectors(Force, GetVelocity(Target)), 0.15F))
                Force *= 0.95F
                If Force.Length() < 0.01 Then
                    Force = ZeroVector()
                End If
                CallNative(CType(1028689870813569457L, Hash), New InputArgument() {ToNativePed(Target), BoxInputArgument(System.Math.Max(200.0F, velocity.Length()))})
            End If

            ' Paused skips applying velocity for exactly one step.
            If Paused Then
                Paused = False
            Else
                CType(Target, Entity).Velocity = velocity
            End If

            ' While set, Offset overrides GroundVelocity with its direction, and it is cleared
            ' once 100 ms have passed since LastSeen.
            If VectorsDiffer(Offset, ZeroVector()) Then
                GroundVelocity = NativeBridge.RotationToDirection(Offset)
                Dim current As DateTime = Now
                Dim elapsed As TimeSpan = current.Subtract(LastSeen)
                If elapsed.TotalMilliseconds > 100.0 Then
                    Offset = Vector3.Zero
                End If
            End If

            ' Sway moves halfway toward Anchor3, which is then consumed: Anchor3 4 gives Sway 2,
            ' then 1 on the next step.
            Sway = AddVector(Sway, ScaleVector(SubtractVectors(Anchor3, Sway), 0.5F))
            Anchor3 = ZeroVector()

            Dim rotation As Vector3 = ScaleVector(GroundVelocity, 0.0)
            Dim yaw As Double = GetVectorHeading(GroundVelocity)
            ' factor reaches 1 at Speed 50 and is negative for reverse speed; the active ped
            ' within the timeout gets 0.
            Dim factor As Double = System.Math.Min(1.0, Speed / 50.0)
            If IsActive AndAlso NativeBridge.IsWithinTimeout(200) Then
                factor = 0.0
            End If

            ' With a heading change of 5 and Speed 25, turn is 20 × 0.5 = 10, and Smoothed moves
            ' 10% toward it on each step.
            Dim turn As Double = Maximum(-45.0, System.Math.Min(45.0, (PreviousHeading - yaw) * 4.0)) * factor
            Smoothed += (turn - Smoothed) * 0.1
            rotation.Y = CSng(Smoothed)
            PreviousHeading = yaw

            Lean = AddVector(rotation, Sway)
            ' Bias is added to Lean once and then cleared.
            If VectorsDiffer(Bias, Vector3.Zero) Then
                Lean = AddVector(Lean, Bias)
                Bias = Vector3.Zero
            End If

            Dim facing As Vector3 = NormalizeOffset(Lean)
            ' WindDirection moves 20% toward the normalized Lean on each step; other peds lose its
            ' Z before the rotation is set with Lean.Y.
            WindDirection = AddVector(WindDirection, SubtractVectors(facing, WindDirection) * 0.2F)

            Dim direction As Vector3 = WindDirection
            If Not IsActive Then
                direction.Z = 0.0F
            End If

            NativeBridge.SetEntityRotation(Target, NativeBridge.WithRotation(direction, Lean.Y), 0, True)
        End Sub

    End Class

End Class
End Namespace
