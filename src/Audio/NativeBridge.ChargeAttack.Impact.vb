' Applies a charge attack's impact to a struck ped, vehicle or prop, backed by small shared
' helpers that wrap game-library calls behind Object-typed parameters. Each handler first checks
' its own enable flag. It then takes the world position of LocalOffset on Owner minus Owner's
' world origin, which gives the offset's direction in world space, and folds that into the
' instance's Anchor vector. Anchor, scaled by Duration and HeightOffset2 or by a fixed factor,
' becomes the push, so every hit changes Anchor for the next one. The ped and vehicle handlers
' also find peds within 15 units who sit in the affected vehicle, optionally eject and ragdoll
' them, and make them cower.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class ChargeAttack

        ''' <summary>
        ''' Offset in Owner's local space. Subtracting Owner's world origin from its world position
        ''' gives a world-space direction that bends Anchor on each hit.
        ''' </summary>
        Public LocalOffset As Vector3

        ''' <summary>
        ''' Shared by every instance. IsContextEmpty and GetContext read it, and nothing in this
        ''' class assigns it.
        ''' </summary>
        Private Shared CurrentContext As Object

        ''' <summary>
        ''' Pushes a ped away from Owner unless the ped is in a valid vehicle; in that case only the
        ''' vehicle's occupants are handled.
        ''' </summary>
        Private Sub HandlePed(o As Ped)

            If Not IsEnabled Then
                Return
            End If

            NativeBridge.PlayPedAnimation(o, GetLocalizedText(32344), 1.0, 1.0)

            ' Random.Next excludes its upper bound, so the roll below lies in 0..BatchSize. A
            ' non-positive BatchSize is written back as 1, which makes the roll 0 or 1.
            If Not (BatchSize > 0) Then
                BatchSize = 1
            End If

            ' Example: BaseCount 10, roll 2 and Depth 1.5 give (10 + 2) * 1.5 = 18 before the
            ' player scaling below.
            Dim amount As Integer = CInt(RoundValue((BaseCount + CType(GetRandomSource(), Random).Next(0, BatchSize + 1)) * Depth))

            ' Handles are compared, so only the player's own character is scaled. With amount 18
            ' and MaxHealth 200, a DecayFactor of 0.5 gives 9; above 300 health, Damping is used
            ' instead.
            If GetEntityHandle(o) = GetEntityHandle(GetPlayerCharacter(GetPlayer())) Then
                If CType(GetPlayerCharacter(GetPlayer()), Ped).MaxHealth <= 300 Then
                    amount = CInt(RoundValue(amount * DecayFactor))
                Else
                    amount = CInt(RoundValue(amount * Damping))
                End If
            End If

            ' Zero or negative results skip HandleBonePed entirely.
            If amount > 0 Then
                NativeBridge.HandleBonePed(o, amount, Owner, True)
            End If

            Dim pedVehicle As Vehicle = CType(GetPedVehicle(o), Vehicle)

            ' IsEligiblePed only checks validity, so an on-foot ped (no vehicle) falls through to
            ' the push below. A ped in a vehicle returns early, and the push, task dispatch and
            ' effect never run for it.
            If IsEligiblePed(pedVehicle) Then

                Dim pedsList As Ped() = CType(GetNearbyPeds(o, 15.0F), Ped())

                For Each nearbyPed As Ped In pedsList

                    ' Each ped is wrapped separately, so an exception from one ped is swallowed
                    ' and the loop goes on to the next.
                    Try
                        If NativeBridge.IsEntityValid(nearbyPed) Then
                            If CType(GetPedVehicle(nearbyPed), Entity) = pedVehicle Then
                                ' Only with IsAttached4 set are occupants told to leave the
                                ' vehicle and ragdolled for 3000 ms. Without it they only cower in
                                ' their seats.
                                If IsAttached4 Then
                                    InvokeNative(Hash.TASK_LEAVE_VEHICLE, New InputArgument() {ToEntityArgument(nearbyPed), pedVehicle, ToIntArgument(4096)})
                                    SetCanRagdoll(nearbyPed, True)
                                    InvokeNative(Hash.SET_PED_TO_RAGDOLL, New InputArgument() {ToEntityArgument(nearbyPed), ToIntArgument(3000), ToIntArgument(3000), ToIntArgument(1), ToIntArgument(1), ToIntArgument(1), ToIntArgument(0)})
                                End If
                                ApplyPedTask(nearbyPed, AnimationKind.Cower)
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                Next

                Return
            End If

            ApplyPedTask(o, AnimationKind.Cower)

            ' Anchor stays unit length here because the sum is normalized. Example: Anchor (1,0,0)
            ' plus offset direction (0,1,0) gives (0.707,0.707,0).
            Anchor = NormalizeVector(AddVector(SubtractVector(GetOffsetInWorldCoords2(Owner, LocalOffset), GetOffsetInWorldCoords2(Owner, ZeroVector())), Anchor))

            ' A non-empty Label on a living ped clears its tasks first, so nothing queued
            ' overrides the modifier. The ped is then thrown along Anchor at 10 with a downward 2
            ' added.
            If CompareStrings(Label, "", False) <> 0 AndAlso Not IsEntityDead(o) Then
                ClearTasksImmediately(o.Task)
                NativeBridge.ApplyPedModifier(o, Destination, Label, 10.0, CollisionMode.Ragdoll, True, 1.0, 0.0, True)
                ApplyEntityForce(o, AddVector(ScaleVector(Anchor, 10.0F), ScaleVector(GetWorldDown(), 2.0F)))
            Else
                ' MaxRetries is narrowed to Short, so values outside the Short range throw an
                ' OverflowException. Example push: Anchor (1,0,0), Duration 2 and HeightOffset2
                ' 0.5 give (10,0,0) plus Direction.
                NativeBridge.ConfigureEntity(o, CShort(MaxRetries), CShort(MaxRetries), ActionMode.None, True, True, False)
                Dim effect As New TimedPush(o, AddVector(ScaleVector(ScaleVector(Anchor, CSng(Duration * 10.0)), CSng(HeightOffset2)), Direction), 500, Bone.SKEL_ROOT, "")
            End If

            ' Runs for both branches above, but only for peds not in a vehicle.
            DispatchTask(-1, Localization.StringTable.GetString(25452), o, GetLocalizedText(25484))

            NativeBridge.CreateEffectAt(o, Localization.StringTable.GetString(32386), GetLocalizedText(2956), New Vector3(), New Vector3(), 1.0, 1.0)

        End Sub

        ''' <summary>
        ''' Breaks open and shoves a struck vehicle, then handles its occupants found near Owner.
        ''' </summary>
        Private Sub HandleVehicle(o As Vehicle)

            If Not IsLocked Then
                Return
            End If

            Dim attachPos As Vector3 = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, New InputArgument() {ToEntityArgument(Owner), ToFloatArgument(LocalOffset.X), ToFloatArgument(LocalOffset.Y), LocalOffset.Z})

            ' Unlike the ped path, only the offset direction is normalized and Anchor is not. Its
            ' length grows with repeated hits: (1,0,0) plus (0,1,0) gives (1,1,0), length about
            ' 1.414.
            attachPos = NormalizeVector(attachPos - [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, New InputArgument() {ToEntityArgument(Owner), ToIntArgument(0), ToIntArgument(0), 0}))

            Anchor += attachPos

            ' Door indices 0 to 7 are cast to VehicleDoor. Each door breaks when the random double
            ' is below 0.5, so about half break on average.
            For door As Short = 0 To 7
                If Not (NextRandomDouble(GetRandomSource()) >= 0.5) Then
                    BreakVehicleDoor(o, CType(door, VehicleDoor))
                End If
            Next

            SmashVehicleWindow(o, VehicleWindow.BackLeftWindow)
            o.SmashWindow(VehicleWindow.BackRightWindow)
            SmashVehicleWindow(o, VehicleWindow.FrontLeftWindow)
            SmashVehicleWindow(o, VehicleWindow.FrontRightWindow)

            ' Here an empty Label selects the timed push and a non-empty one selects a plain force
            ' of Anchor times 3. The ped handler uses the opposite test.
            If CompareStrings(Label, "", False) = 0 Then
                Dim effect As New TimedPush(o, ScaleVector(ScaleVector(Anchor, CSng(Duration * 10.0)), CSng(HeightOffset2)) + Direction, 500, Bone.SKEL_ROOT, "")
            Else
                o.ApplyForce(ScaleVector(Anchor, 3.0F))
            End If

            NativeBridge.ApplyEffect(Owner, CInt(AttachBone), Localization.StringTable.GetString(26800), Localization.StringTable.GetString(26828), ZeroVector(), ZeroVector(), 2.5, 1.0)

            ' The search is centred on Owner rather than on the vehicle, so occupants farther than
            ' 15 units from Owner are not affected.
            Dim pedsList As Ped() = CType(GetNearbyPeds(Owner, 15.0F), Ped())

            For Each nearbyPed As Ped In pedsList

                Try
                    If IsEligiblePed(nearbyPed) Then
                        ' Only peds seated in this same vehicle are ejected or made to cower.
                        If AreEntitiesEqual(GetPedVehicle(nearbyPed), o) Then
                            If IsAttached4 Then
                                InvokeNative(Hash.TASK_LEAVE_VEHICLE, New InputArgument() {nearbyPed, VehicleAsArgument(o), ToIntArgument(4096)})
                                SetCanRagdoll(nearbyPed, True)
                                InvokeNative(Hash.SET_PED_TO_RAGDOLL, New InputArgument() {nearbyPed, ToIntArgument(3000), 3000, 1, ToIntArgument(1), ToIntArgument(1), ToIntArgument(0)})
                            End If
                            NativeBridge.PlayPedAnimation(nearbyPed, AnimationKind.Cower)
                        End If
                    End If
                Catch ex As Exception
                End Try

            Next

        End Sub

        ''' <summary>
        ''' Frees a struck prop, sets off a small owned explosion at it and launches it along
        ''' Anchor.
        ''' </summary>
        Private Sub HandleProp(o As Prop)

            If Not IsEnabled2 Then
                Return
            End If

            InvokeNative(CType(&H406137F8EF90EAF5L, Hash), New InputArgument() {PropAsArgument(o), 1})

            ' Detaching and unfreezing come before any force, because an attached or frozen prop
            ' would not move.
            DetachEntity(o)

            SetFreezePosition(o, False)

            Dim pos As Vector3 = o.Position

            ' Collision is requested around the prop's position before it is launched.
            InvokeNative(Hash.REQUEST_COLLISION_AT_COORD, New InputArgument() {ToFloatArgument(pos.X), ToFloatArgument(pos.Y), pos.Z})

            InvokeNative(Hash.REQUEST_ADDITIONAL_COLLISION_AT_COORD, New InputArgument() {ToFloatArgument(pos.X), ToFloatArgument(pos.Y), ToFloatArgument(pos.Z)})

            ' Explosion attributed to Owner with damage scale 0.3. The trailing arguments make it
            ' inaudible and invisible, with no camera shake.
            InvokeNative(Hash.ADD_OWNED_EXPLOSION, New InputArgument() {ToEntityArgument(Owner), ToFloatArgument(pos.X), pos.Y, pos.Z, ToIntArgument(10), ToDoubleArgument(0.3), ToIntArgument(0), ToIntArgument(1), ToIntArgument(0)})

            Dim attachPos As Vector3 = [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, New InputArgument() {ToEntityArgument(Owner), ToFloatArgument(LocalOffset.X), ToFloatArgument(LocalOffset.Y), ToFloatArgument(LocalOffset.Z)})

            attachPos = NormalizeVector(SubtractVector(attachPos, [Function].Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, New InputArgument() {ToEntityArgument(Owner), ToIntArgument(0), ToIntArgument(0), ToIntArgument(0)})))

            Anchor = AddVector(Anchor, attachPos)

            ' With an empty Label, the force is applied with an East plus North offset argument.
            ' Velocity is then overwritten with the same vector plus Direction, so the prop's
            ' speed right after this call is set directly.
            If CompareStrings(Label, "", False) = 0 Then
                o.ApplyForce(ScaleVector(ScaleVector(Anchor, CSng(Duration * 10.0)), CSng(HeightOffset2)), WorldEastVector() + WorldNorthVector())
                SetEntityVelocity(o, ScaleVector(ScaleVector(Anchor, CSng(Duration * 10.0)), CSng(HeightOffset2)) + Direction)
            Else
                ApplyEntityForce(o, ScaleVector(Anchor, 3.0F))
            End If

            NativeBridge.ApplyEffect(Owner, CInt(AttachBone), GetLocalizedText(26800), GetLocalizedText(26828), ZeroVector(), ZeroVector(), 2.5, 1.0)

        End Sub

        Friend Shared Sub ResetState()
            k.Engine.gbi()
        End Sub

        Friend Shared Function GetForwardVector() As Vector3
            Return Vector3.RelativeFront
        End Function

        Friend Shared Function GetLocalizedText(id As Integer) As Object
            Return Localization.StringTable.GetString(id)
        End Function

        ''' <summary>
        ''' Returns Object so the value can sit in the handlers' InputArgument arrays, where it is
        ''' converted back.
        ''' </summary>
        Friend Shared Function ToIntArgument(value As Integer) As Object
            Return CType(value, InputArgument)
        End Function

        Friend Shared Function ToBoolArgument(value As Boolean) As Object
            Return CType(value, InputArgument)
        End Function

        ''' <summary>
        ''' The argument must be an InputArgument array; anything else throws InvalidCastException
        ''' before the native runs.
        ''' </summary>
        Friend Shared Sub InvokeNative(nativeHash As Hash, arguments As Object)
            [Function].Call(nativeHash, CType(arguments, InputArgument()))
        End Sub

        Friend Shared Function IsContextEmpty() As Boolean
            Return CurrentContext Is Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing when the context is empty and throws if the context holds anything other
        ''' than a ChargeAttack.
        ''' </summary>
        Friend Shared Function GetContext() As ChargeAttack
            Return CType(CurrentContext, ChargeAttack)
        End Function

        ''' <summary>
        ''' The parameter must be a CrowdProfile; the result is whatever its Load returns.
        ''' </summary>
        Friend Shared Function CheckRequirement(profile As Object) As Boolean
            Return CType(profile, CrowdProfile).Load()
        End Function

        Friend Shared Sub ClearIdList(list As Object)
            CType(list, List(Of Integer)).Clear()
        End Sub

        Friend Shared Function GetPedTask(ped As Object) As Object
            Return CType(ped, Ped).Task
        End Function

        Friend Shared Sub ClearTasksImmediately(pedTasks As Object)
            CType(pedTasks, Tasks).ClearAllImmediately()
        End Sub

        Friend Shared Sub ResetEntity(entity As Object)
            NativeBridge.ResetPedState(entity)
        End Sub

        ''' <summary>
        ''' Accepts any object that IsEntityValid accepts. HandlePed passes a vehicle here, not a
        ''' ped.
        ''' </summary>
        Friend Shared Function IsEligiblePed(entity As Object) As Boolean
            Return NativeBridge.IsEntityValid(entity)
        End Function

        Friend Shared Function GetEntityPosition(entity As Object) As Vector3
            Return CType(entity, Entity).Position
        End Function

        Friend Shared Function SubtractVector(left As Vector3, right As Vector3) As Vector3
            Return left - right
        End Function

        Friend Shared Function ScaleVector(vector As Vector3, scale As Single) As Vector3
            Return vector * scale
        End Function

        Friend Shared Sub SetEntityVelocity(entity As Object, velocity As Vector3)
            CType(entity, Entity).Velocity = velocity
        End Sub

        ''' <summary>
        ''' Local wall-clock time, not game time.
        ''' </summary>
        Friend Shared Function GetCurrentTime() As Date
            Return Now
        End Function

        Friend Shared Function IsPedRagdoll(ped As Object) As Boolean
            Return CType(ped, Ped).IsRagdoll
        End Function

        Friend Shared Function IsPedGettingUp(ped As Object) As Boolean
            Return CType(ped, Ped).IsGettingUp
        End Function

        Friend Shared Function IsPedEnteringVehicle(ped As Object) As Boolean
            Return CType(ped, Ped).IsGettingIntoAVehicle
        End Function

        Friend Shared Function IsPedInVehicle(ped As Object) As Boolean
            Return CType(ped, Ped).IsInVehicle()
        End Function

        Friend Shared Sub ClearPedFlags(ped As Object)
            NativeBridge.UntrackPed(ped)
        End Sub

        Friend Shared Sub ResetEntityFlags(ped As Object)
            NativeBridge.SetPedDefaults(ped)
        End Sub

        Friend Shared Sub ApplyEffect(target As Object, first As Object, second As Object, scale As Double)
            NativeBridge.SetScaledValue(target, first, second, scale)
        End Sub

        Friend Shared Function ComputeRatio(target As Object, first As Object, second As Object) As Double
            Return NativeBridge.GetPedStatValue(target, first, second)
        End Function

        Friend Shared Function GetAbsolute(value As Double) As Double
            Return System.Math.Abs(value)
        End Function

        Friend Shared Function IsTaskAvailable(entity As Object) As Boolean
            Return NativeBridge.IsPedEntity(entity)
        End Function

        Friend Shared Function NormalizeVector(vector As Vector3) As Vector3
            Return Vector3.Normalize(vector)
        End Function

        Friend Shared Function GetEntityRotation(entity As Object) As Vector3
            Return CType(entity, Entity).Rotation
        End Function

        Friend Shared Function ComputeDirection(vector As Vector3) As Vector3
            Return NativeBridge.RotationToDirection(vector)
        End Function

        Friend Shared Function AddVector(left As Vector3, right As Vector3) As Vector3
            Return left + right
        End Function

        Friend Shared Function GetVectorHeading(vector As Vector3) As Double
            Return NativeBridge.GetHeading(vector)
        End Function

        Friend Shared Sub SetEntityHeading(entity As Object, heading As Single)
            CType(entity, Entity).Heading = heading
        End Sub

        Friend Shared Function GetWorldDown() As Vector3
            Return Vector3.WorldDown
        End Function

        Friend Shared Function ToFloatArgument(value As Single) As Object
            Return CType(value, InputArgument)
        End Function

        ''' <summary>
        ''' Casts to Ped, so a Vehicle or Prop passed here throws InvalidCastException. The handlers
        ''' use VehicleAsArgument and PropAsArgument for those.
        ''' </summary>
        Friend Shared Function ToEntityArgument(ped As Object) As Object
            Return CType(CType(ped, Ped), InputArgument)
        End Function

        Friend Shared Function ToDoubleArgument(value As Double) As Object
            Return CType(value, InputArgument)
        End Function

        ''' <summary>
        ''' Handle equality is how HandlePed detects the player character.
        ''' </summary>
        Friend Shared Function GetEntityHandle(entity As Object) As Integer
            Return CType(entity, Entity).Handle
        End Function

        Friend Shared Function IsValidEntity(entity As Object) As Boolean
            Return NativeBridge.IsVehicleEntity(entity)
        End Function

        Friend Shared Sub DetachEntity(entity As Object)
            CType(entity, Entity).Detach()
        End Sub

        Friend Shared Function GetPlayer() As Object
            Return Game.Player
        End Function

        Friend Shared Function GetPlayerCharacter(player As Object) As Object
            Return CType(player, Player).Character
        End Function

        Friend Shared Sub ShakeCamera(shake As CameraShake, amplitude As Single)
            GameplayCamera.Shake(shake, amplitude)
        End Sub

        ''' <summary>
        ''' Delegates to IsSameEntity; HandleVehicle uses the separate AreEntitiesEqual instead.
        ''' </summary>
        Friend Shared Function CompareObjects(first As Object, second As Object) As Boolean
            Return NativeBridge.IsSameEntity(first, second)
        End Function

        ''' <summary>
        ''' Stores the exception in the Visual Basic Err object. ClearError resets it, so the two
        ''' are meant to bracket a handled exception.
        ''' </summary>
        Friend Shared Sub RecordError(errorObject As Object)
            Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(CType(errorObject, Exception))
        End Sub

        Friend Shared Sub ClearError()
            Err.Clear()
        End Sub

        Friend Shared Function GetWorldUp() As Vector3
            Return Vector3.WorldUp
        End Function

        Friend Shared Function GetElapsedValue() As Double
            Return NativeBridge.GetSmoothedRatio()
        End Function

        ''' <summary>
        ''' Typed as Object; callers cast it to Random or pass it to NextRandomDouble.
        ''' </summary>
        Friend Shared Function GetRandomSource() As Object
            Return NativeBridge.GetRandom()
        End Function
    End Class

End Class
End Namespace
