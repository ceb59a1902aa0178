' Drives one ped's held movement frame by frame and groups the small typed wrappers the other
' PedState parts call. RunStateMachine runs each frame. It first lets ApplyEffects advance a
' follow-up animation phase. It then holds the ped: it turns the ped's heading, drives its
' velocity along a ground-following direction, and keeps an animation attached. Any failed
' precondition sends it to ResetPhysics instead. ResetPhysics ends a hold only once, stores the
' frame count in PreviousIntensity, and sets Phase3 to 1. ApplyEffects then plays and watches a
' second animation until ClearPhase sets the phase back to 0. IsHolding is the shared switch:
' while it is True, ApplyEffects does nothing.
Imports Microsoft.VisualBasic.CompilerServices

Namespace App
    Partial Public Class CompanionScript
        Inherits GTA.Script

        Partial Private Class PedState

            ''' <summary>
            ''' The order of checks matters. A hold stops through ResetPhysics when FrameCounter is
            ''' at most 1, when none of the four input flags is set, or when the ped is ragdolled or
            ''' settling. Vaulting or climbing returns without resetting, so the hold stays open and
            ''' resumes when that ends.
            ''' </summary>
            Private Sub RunStateMachine()
                Dim direction As GTA.Math.Vector3
                Dim offsetDirection As GTA.Math.Vector3
                Dim ground As GTA.RaycastResult
                Dim offset As Double
                Dim sideDirection As GTA.Math.Vector3

                ' This runs before any early return, so the Phase3 sequence keeps moving on frames
                ' where no hold happens.
                ApplyEffects()
                If FrameCounter <= 1 Then
                    ResetPhysics()
                    Return
                End If
                If Not (HasPrevious OrElse Braking OrElse IsPaused OrElse IsLocked) Then
                    ResetPhysics()
                    Return
                End If
                If IsActive2 OrElse DirectCast(Target, GTA.Ped).IsRagdoll OrElse IsSettling() Then
                    ResetPhysics()
                    Return
                End If
                ' Clearing all tasks at once stops a get-up animation from fighting the velocity
                ' set below.
                If IsGettingUp(Target) Then
                    ClearTasks(GetTask(Target))
                End If
                If DirectCast(Target, GTA.Ped).IsVaulting Then Return
                If IsClimbing(Target) Then Return

                ' This is set before the ground and attachment checks, so their ResetPhysics calls
                ' really end the hold and do not return early.
                IsHolding = True
                direction = SavedDirection
                offsetDirection = GetFrontVector()
                ' Braking with no previous state reverses the hold. The ground probe looks behind
                ' the ped, and the travel direction turns 180 degrees from the saved heading.
                If Not HasPrevious AndAlso Braking Then
                    offsetDirection = GTA.Math.Vector3.RelativeBack
                    direction = GetDirectionFromHeading(GetVectorHeading(SavedDirection) + 180.0)
                End If

                ' Map-only ray from the ped's position to a point 2 units along the probe
                ' direction in its local frame, then 3 units down. With no ground there, the hold
                ' ends.
                ground = RaycastWorld(GetPosition(Target), AddVector(GetWorldOffset(Target, offsetDirection * 2.0F), ScaleVector(GTA.Math.Vector3.WorldDown, 3.0F)), GTA.IntersectOptions.Map)
                If Not ground.DitHitAnything Then
                    ResetPhysics()
                    Return
                End If

                ' This gives ground height plus 0.9 minus the ped's Z, so it is negative when the
                ' ped is above that level. Example: ped Z 10 and ground Z 8.5 give -(10 - 0.9 -
                ' 8.5) = -0.6.
                direction.Z = CSng((DirectCast(Target, GTA.Entity).Position.Z - 0.9 - ground.HitCoords.Z) * -1.0)
                ' Exponential smoothing that closes 10% of the gap each frame. From 0 toward -0.6,
                ' the first frame gives -0.06, then -0.114, so small changes in the ground do not
                ' jerk the vertical speed.
                SmoothedHeight += (direction.Z - SmoothedHeight) * 0.1
                direction.Z = CSng(SmoothedHeight)

                ' While the looped animation is not yet attached, it is requested and the frame
                ' ends with no velocity change. Movement starts on a later frame, once the check
                ' passes.
                If Not Audio.NativeBridge.IsPedModelAttached(Target, Anchor, Bone, 1.0) Then
                    Audio.NativeBridge.ApplyPedModifier(Target, Anchor, Bone, 8.0, Audio.NativeBridge.CollisionMode.Looped, False, 1.0, 0.0, True)
                    Return
                End If

                ' IsPaused takes priority over IsLocked, giving +35 or -35 degrees, or 0 when
                ' neither is set.
                offset = 0.0
                If IsPaused Then
                    offset = 35.0
                ElseIf IsLocked Then
                    offset = -35.0
                End If
                ' Braking flips the sign. With neither HasPrevious nor Braking set, only a pause
                ' or lock is active, and the turn grows to ±66.5. Example: IsLocked with Braking
                ' gives -35 × -1 = 35.
                If HasPrevious OrElse Braking Then
                    If Braking Then offset *= -1.0
                Else
                    offset *= 1.9
                End If
                TargetOffset = offset
                ' HeightOffset is used as an angle added to headings. It eases 10% per frame
                ' toward TargetOffset, so the turn builds in over several frames.
                HeightOffset += (TargetOffset - HeightOffset) * 0.1

                sideDirection = GetDirectionFromHeading(GetHeading(Target) + HeightOffset)
                ' The timing argument grows with the frame count. FrameCounter 3 gives 1.1 + 2 ×
                ' 0.2 = 1.5.
                InvokeTimedAction(Target, Anchor, Bone, 1.1 + (FrameCounter - 1) * 0.2)
                ' GetVectorHeading returns Double, and CSng narrows it for the Single heading
                ' setter.
                SetHeading(Target, CSng(GetVectorHeading(direction) + HeightOffset))
                ' Adding the side vector bends the travel direction toward the offset heading
                ' before it is normalised back to unit length.
                direction = NormalizeVector(AddVector(direction, sideDirection))
                ' Speed grows in steps as FrameCounter rises. At FrameCounter 3 the unit direction
                ' is scaled by 20 × 2, giving magnitude 40.
                SetVelocity(Target, ScaleVector(ScaleVector(direction, 20.0F), FrameCounter - 1))
            End Sub

            ''' <summary>
            ''' Ends a hold once. The IsHolding guard makes repeated calls from the checks above do
            ''' nothing until another hold begins.
            ''' </summary>
            Private Sub ResetPhysics()
                If Not IsHolding Then Return

                IsHolding = False
                ' Keeps the last frame count in PreviousIntensity before the counter goes back to
                ' zero.
                PreviousIntensity = FrameCounter
                FrameCounter = 0
                Audio.NativeBridge.PlayEntityAnimation(Target, Anchor, Bone, 2.0)
                If Not IsActive2 Then
                    ' A 4.0 speed cap over one yielded frame bleeds off the large velocity from
                    ' the hold. The cap is then raised to 1000 so it no longer limits the ped.
                    DirectCast(Target, GTA.Entity).MaxSpeed = 4.0F
                    WaitFrames(0)
                    SetMaxSpeed(Target, 1000.0F)
                End If
                ' The Phase3 sequence starts only when the ped is not in IsActive2, ragdoll or
                ' get-up state.
                If IsActive2 Then Return
                If IsRagdoll(Target) Then Return
                If IsGettingUp(Target) Then Return
                Phase3 = 1
            End Sub

            ''' <summary>
            ''' Only runs between holds, with Phase3 at 1 or 2. IsRecovering cuts the sequence short
            ''' through ClearPhase.
            ''' </summary>
            Private Sub ApplyEffects()
                If IsHolding Then Return
                If Phase3 <= 0 Then Return
                If IsRecovering Then
                    ClearPhase()
                    Return
                End If
                ' Phase 1 asks for the animation again each frame until the attachment check at
                ' 1.0 passes. Phase 2 then waits until the check at 0.25 fails, and ends the
                ' sequence at that point.
                If Phase3 = 1 Then
                    If Audio.NativeBridge.IsPedModelAttached(Target, GetString(29668), GetString(29720), 1.0) Then
                        Phase3 = 2
                    Else
                        Audio.NativeBridge.ApplyPedModifier(Target, GetString(29668), Localization.StringTable.GetText(29720), 8.0, Audio.NativeBridge.CollisionMode.Normal, False, 1.0, 0.0, True)
                    End If
                ElseIf Phase3 = 2 Then
                    If Not Audio.NativeBridge.IsPedModelAttached(Target, GetString(29668), GetString(29720), 0.25) Then
                        ClearPhase()
                    End If
                End If
            End Sub

            ''' <summary>
            ''' The guard stops the stop-animation call from running twice when ApplyEffects and
            ''' other callers both clear the phase.
            ''' </summary>
            Private Sub ClearPhase()
                If Phase3 <= 0 Then Return
                Phase3 = 0
                Audio.NativeBridge.PlayEntityAnimation(Target, GetString(29668), GetString(29720), 1.0)
            End Sub

            ''' <summary>
            ''' Only the first call after WaitState returns to 0 stamps StartTime3. Later calls keep
            ''' the first time until ResetWaitState sets it back to 0.
            ''' </summary>
            Public Sub RecordStartTime()
                If WaitState = 0 Then
                    WaitState = 1
                    StartTime3 = GetNow()
                End If
            End Sub

            ''' <summary>
            ''' Elapsed seconds since StartTime3 are divided by 2000 and capped at 1.0 by Math.Min.
            ''' Maximum then combines that with 0.1. Example: 500 s gives 0.25.
            ''' </summary>
            Public Sub UpdateBlend()
                Dim elapsed As TimeSpan = Now.Subtract(StartTime3)
                Me.BlendAmount = Maximum(0.1, Math.Min(1.0, elapsed.TotalSeconds / 2000.0))
            End Sub

            Private Sub CheckTimeout()
                Dim current As DateTime = GetNow()
                Dim elapsed As TimeSpan = current.Subtract(LastUpdate)
                If elapsed.TotalMilliseconds >= 200.0 Then
                    Dim state As Byte = WaitState
                End If
            End Sub

            Private Sub ResetWaitState()
                If WaitState > 0 Then
                    WaitState = 0
                End If
            End Sub

            ''' <summary>
            ''' Instance is held as Object. GetInstance casts it with DirectCast, which returns
            ''' Nothing when Instance is Nothing.
            ''' </summary>
            Friend Shared Function HasNoInstance() As Boolean
                Return Instance Is Nothing
            End Function

            Friend Shared Function GetInstance() As PedState
                Return DirectCast(Instance, PedState)
            End Function

            ''' <summary>
            ''' The helpers below take Object and cast it to the concrete game type. Passing any
            ''' other type throws InvalidCastException at the cast.
            ''' </summary>
            Friend Shared Function ZeroVector() As GTA.Math.Vector3
                Return GTA.Math.Vector3.Zero
            End Function

            ''' <summary>
            ''' Returns the text from the localization table as Object. Callers use it for animation
            ''' names and cast it where they need a String.
            ''' </summary>
            Friend Shared Function GetString(id As Integer) As Object
                Return Localization.StringTable.GetText(id)
            End Function

            Friend Shared Function GetPlayerPed(player As Object) As Object
                Return DirectCast(player, GTA.Player).Character
            End Function

            Friend Shared Function AreSame(first As Object, second As Object) As Boolean
                Return Audio.NativeBridge.IsSameEntity(first, second)
            End Function

            Friend Shared Function GetNow() As DateTime
                Return Now
            End Function

            Friend Shared Function RandomNext(generator As Object, minValue As Integer, maxValue As Integer) As Integer
                Return DirectCast(generator, Random).Next(minValue, maxValue)
            End Function

            Friend Shared Sub SetMaxHealth(ped As Object, value As Integer)
                DirectCast(ped, GTA.Ped).MaxHealth = value
            End Sub

            ''' <summary>
            ''' Converts the ped through the scripting library's implicit InputArgument conversion,
            ''' so it can be placed in a native-call argument array.
            ''' </summary>
            Friend Shared Function ToNativePed(ped As Object) As Object
                Return CType(DirectCast(ped, GTA.Ped), GTA.Native.InputArgument)
            End Function

            Friend Shared Function ToNativeFloat(value As Double) As Object
                Return CType(value, GTA.Native.InputArgument)
            End Function

            ''' <summary>
            ''' The arguments must already be an InputArgument array, as built with ToNativePed and
            ''' ToNativeFloat. DirectCast does not convert any other array type.
            ''' </summary>
            Friend Shared Sub CallNative(hash As GTA.Native.Hash, arguments As Object)
                GTA.Native.Function.Call(hash, DirectCast(arguments, GTA.Native.InputArgument()))
            End Sub

            Friend Shared Function GetMaxHealth(ped As Object) As Integer
                Return DirectCast(ped, GTA.Ped).MaxHealth
            End Function

            Friend Shared Sub SetHealth(entity As Object, value As Integer)
                DirectCast(entity, GTA.Entity).Health = value
            End Sub

            Friend Shared Sub ResetBehaviour(interaction As Object)
                DirectCast(interaction, Scripts.PedInteraction).CleanupVehicle()
            End Sub

            Friend Shared Function IsEntityValid(entity As Object) As Boolean
                Return Audio.NativeBridge.IsEntityValid(entity)
            End Function

            Friend Shared Function IsAlive(entity As Object) As Boolean
                Return DirectCast(entity, GTA.Entity).IsAlive
            End Function

            Friend Shared Function GetHealth(entity As Object) As Integer
                Return DirectCast(entity, GTA.Entity).Health
            End Function

            Friend Shared Function IsDead(entity As Object) As Boolean
                Return DirectCast(entity, GTA.Entity).IsDead
            End Function

            Friend Shared Sub SetCanSufferCriticalHits(ped As Object, value As Boolean)
                DirectCast(ped, GTA.Ped).CanSufferCriticalHits = value
            End Sub

            Friend Shared Sub SetCanWrithe(ped As Object, value As Boolean)
                DirectCast(ped, GTA.Ped).CanWrithe = value
            End Sub

            Friend Shared Function GetVelocity(entity As Object) As GTA.Math.Vector3
                Return DirectCast(entity, GTA.Entity).Velocity
            End Function

            Friend Shared Sub ReleaseEntity(entity As Object)
                Audio.NativeBridge.SetEntityBlipFlash(entity)
            End Sub

            ''' <summary>
            ''' Math.Round with no mode rounds halves to the even neighbour, so 2.5 gives 2 and 3.5
            ''' gives 4.
            ''' </summary>
            Friend Shared Function RoundValue(value As Double) As Double
                Return Math.Round(value)
            End Function

            Friend Shared Function IsConfigActive(menu As Object) As Boolean
                Return DirectCast(menu, Overlay.Menu).HasMatchingItem()
            End Function

            Friend Shared Function GetPlayer() As Object
                Return GTA.Game.Player
            End Function

            Friend Shared Function IsAttached2(entity As Object) As Boolean
                Return DirectCast(entity, GTA.Entity).IsAttached()
            End Function

            Friend Shared Sub DetachEntity(entity As Object)
                DirectCast(entity, GTA.Entity).Detach()
            End Sub

            Friend Shared Sub SetFreezePosition(entity As Object, value As Boolean)
                DirectCast(entity, GTA.Entity).FreezePosition = value
            End Sub

            ''' <summary>
            ''' The factor is Single. A Double passed in needs narrowing, as RunStateMachine does
            ''' with its frame-based multiplier.
            ''' </summary>
            Friend Shared Function ScaleVector(vector As GTA.Math.Vector3, factor As Single) As GTA.Math.Vector3
                Return vector * factor
            End Function

            Friend Shared Sub SetVelocity(entity As Object, velocity As GTA.Math.Vector3)
                DirectCast(entity, GTA.Entity).Velocity = velocity
            End Sub

            ''' <summary>
            ''' Returns Double, while SetHeading takes Single, so callers convert the value between
            ''' these two helpers.
            ''' </summary>
            Friend Shared Function GetVectorHeading(vector As GTA.Math.Vector3) As Double
                Return Audio.NativeBridge.GetHeading(vector)
            End Function

            Friend Shared Sub SetHeading(entity As Object, heading As Single)
                DirectCast(entity, GTA.Entity).Heading = heading
            End Sub

            Friend Shared Sub SetScriptFlags(ped As Object, kind As Audio.NativeBridge.AnimationKind)
                Audio.NativeBridge.PlayPedAnimation(ped, kind)
            End Sub

            Friend Shared Function CreateProp(model As GTA.Model, position As GTA.Math.Vector3, dynamic As Boolean, placeOnGround As Boolean) As Object
                Return GTA.World.CreateProp(model, position, dynamic, placeOnGround)
            End Function

            ''' <summary>
            ''' In the scripting library, Script.Wait(0) gives control back to the game for one
            ''' tick. ResetPhysics relies on this so the temporary speed cap lasts at least one
            ''' frame.
            ''' </summary>
            Friend Shared Sub WaitFrames(milliseconds As Integer)
                GTA.Script.Wait(milliseconds)
            End Sub

            Friend Shared Sub AttachTo2(entity As Object, parent As Object, boneIndex As Integer, position As GTA.Math.Vector3, rotation As GTA.Math.Vector3)
                DirectCast(entity, GTA.Entity).AttachTo(DirectCast(parent, GTA.Entity), boneIndex, position, rotation)
            End Sub

            Friend Shared Sub CallNativeWithArgs(handle As Integer, first As Object, second As Object, third As Object)
                Audio.NativeBridge.StartAnimationTask(handle, first, second, third)
            End Sub

            Friend Shared Sub ClearEntityRef(ped As Object)
                Audio.NativeBridge.UntrackPed(ped)
            End Sub

            Friend Shared Function IsInWater(entity As Object) As Boolean
                Return DirectCast(entity, GTA.Entity).IsInWater
            End Function

            Friend Shared Sub SetVisible(entity As Object, value As Boolean)
                DirectCast(entity, GTA.Entity).IsVisible = value
            End Sub

            ''' <summary>
            ''' Sets the Visual Basic Err object from the exception, the same way a VB Catch block
            ''' does.
            ''' </summary>
            Friend Shared Sub SetProjectError(ex As Object)
                ProjectData.SetProjectError(DirectCast(ex, Exception))
            End Sub

            Friend Shared Sub ClearBloodDamage2(ped As Object)
                DirectCast(ped, GTA.Ped).ClearBloodDamage()
            End Sub

            Friend Shared Function NextDouble2(generator As Object) As Double
                Return DirectCast(generator, Random).NextDouble()
            End Function

            Friend Shared Function IsReady(interaction As Object) As Boolean
                Return DirectCast(interaction, Scripts.PedInteraction).CanInteract()
            End Function

            Friend Shared Function IsGettingUp(ped As Object) As Boolean
                Return DirectCast(ped, GTA.Ped).IsGettingUp
            End Function

            Friend Shared Function IsClimbing(ped As Object) As Boolean
                Return DirectCast(ped, GTA.Ped).IsClimbing
            End Function

            Friend Shared Function IsVaulting(ped As Object) As Boolean
                Return DirectCast(ped, GTA.Ped).IsVaulting
            End Function

            Friend Shared Function GetTask(ped As Object) As Object
                Return DirectCast(ped, GTA.Ped).Task
            End Function

            Friend Shared Sub ClearTasks(tasks As Object)
                DirectCast(tasks, GTA.Tasks).ClearAllImmediately()
            End Sub

            Friend Shared Sub ClearCache(handle As Integer)
                Audio.NativeBridge.DeleteEntity(handle)
            End Sub

            Friend Shared Function IsRagdoll(ped As Object) As Boolean
                Return DirectCast(ped, GTA.Ped).IsRagdoll
            End Function

            Friend Shared Function GetSessionId() As Object
                Return Audio.NativeBridge.BuildStatusText()
            End Function

            ''' <summary>
            ''' VB string concatenation treats Nothing as an empty string, so a missing part does
            ''' not throw.
            ''' </summary>
            Friend Shared Function ConcatStrings(first As Object, second As Object) As Object
                Return DirectCast(first, String) & DirectCast(second, String)
            End Function

            Friend Shared Function GetPosition(entity As Object) As GTA.Math.Vector3
                Return DirectCast(entity, GTA.Entity).Position
            End Function

            Friend Shared Function GetWorldDown() As GTA.Math.Vector3
                Return GTA.Math.Vector3.WorldDown
            End Function

            Friend Shared Function AddVector(first As GTA.Math.Vector3, second As GTA.Math.Vector3) As GTA.Math.Vector3
                Return first + second
            End Function

            ''' <summary>
            ''' The ignored entity may be Nothing, because DirectCast passes Nothing through and the
            ''' ray then skips no entity.
            ''' </summary>
            Friend Shared Function Raycast(source As GTA.Math.Vector3, destination As GTA.Math.Vector3, options As GTA.IntersectOptions, ignoreEntity As Object) As GTA.RaycastResult
                Return GTA.World.Raycast(source, destination, options, DirectCast(ignoreEntity, GTA.Entity))
            End Function

            Friend Shared Function IsInAir(entity As Object) As Boolean
                Return DirectCast(entity, GTA.Entity).IsInAir
            End Function

            Friend Shared Function IsFalling(ped As Object) As Boolean
                Return DirectCast(ped, GTA.Ped).IsFalling
            End Function

            Friend Shared Function GetConfigValue(page As Object, name As Object) As Object
                Return DirectCast(page, Overlay.Menu.MenuPage).FindChildByName(DirectCast(name, String))
            End Function

            Friend Shared Function GetCameraPosition() As GTA.Math.Vector3
                Return GTA.GameplayCamera.Position
            End Function

            Friend Shared Function GetNearbyEntities(position As GTA.Math.Vector3, radius As Single) As Object
                Return GTA.World.GetNearbyEntities(position, radius)
            End Function

            ''' <summary>
            ''' Returns 0 when the strings are equal. With textCompare True the comparison ignores
            ''' case, and VB treats Nothing and an empty string as equal.
            ''' </summary>
            Friend Shared Function CompareStrings(first As Object, second As Object, textCompare As Boolean) As Integer
                Return Operators.CompareString(DirectCast(first, String), DirectCast(second, String), textCompare)
            End Function

            Friend Shared Function MeasureValue(ped As Object, first As Object, second As Object) As Double
                Return Audio.NativeBridge.GetPedStatValue(ped, first, second)
            End Function
        End Class

    End Class
End Namespace
