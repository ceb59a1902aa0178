' Drives a scripted camera in place of the gameplay camera, in two variants that share the class's
' camera state. Each method creates the camera on its first call and returns. Later calls turn
' input into a running heading and pitch, cycle zoom and toggle look-behind. They then ease the
' camera's offset toward an orbit point and make it the rendering camera. UpdateCamera attaches
' the camera straight to the target and steers its direction itself, while SetupPlayerCamera rides
' a hidden prop fixed to the player and rotates that prop from input. UnsetFlag and CounterValue
' are one-frame overrides that are reset to -666 after use.
Namespace Audio
Partial Public Class NativeBridge

    ''' <summary>
    ''' Called once per frame with the entity to follow. The sensitivity value only scales gamepad
    ''' vertical input.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Sub UpdateCamera(ByVal target As Object, Optional ByVal sensitivity As Double = 1)
        ' A Nothing camera triggers setup: the camera is built from the gameplay camera and the
        ' method returns without moving it. A non-zero AimVector or CameraOrigin set beforehand is
        ' used instead of the gameplay value.
        If ActiveCamera Is Nothing Then
            If AreVectorsEqual(AimVector, New GTA.Math.Vector3()) Then
                AimVector = GetCameraDirection()
            End If

            If AreVectorsEqual(CameraOrigin, New GTA.Math.Vector3()) Then
                CameraOrigin = GetCameraRotation()
            End If

            ActiveCamera = CreateCamera(CameraOrigin, GTA.GameplayCamera.Rotation, GetGameplayFieldOfView())
            CameraPosition = GetEntityOffsetFromWorld(target, CameraOrigin)
            CameraPitch = BasePitch
            ' Heading comes from the reversed aim vector, so the orbit starts on the side opposite
            ' the aim.
            CameraHeading = GetDirectionHeading(AimVector * -1.0F)
            EntityHandle = GTA.Native.Function.Call(Of Integer)(GTA.Native.Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
            ' Progress 1 makes the first easing step jump straight onto the orbit point.
            TransitionProgress = 1
            ' Clearing these makes the next setup read them again.
            AimVector = New GTA.Math.Vector3()
            CameraOrigin = New GTA.Math.Vector3()
            Return
        End If

        ' Smoothing and Multiplier scale input for one frame only and are reset to 1 once used.
        Dim horizontalInput As Double = CalculateBrightness(IsInputEnabled()) * Smoothing
        Smoothing = 1

        If IsInputEnabled() Then
            If IsAiming AndAlso horizontalInput = 0 Then
                ' Only when aiming and no other horizontal input arrived. Subtracting 127 centres
                ' the raw control value around zero.
                horizontalInput = (GTA.Native.Function.Call(Of Integer)(GTA.Native.Hash.GET_CONTROL_VALUE, ToIntArg(0), 218) - 127) * LookSensitivityX * 0.5
            End If

            horizontalInput *= 0.75
        End If

        ' An input of 10 turns the heading by -1 degree. Only values above 360 are wrapped;
        ' negative headings are left as they are.
        CameraHeading += horizontalInput * -0.1

        If CameraHeading > 360 Then
            CameraHeading = CameraHeading Mod 360
        End If

        ' SideSign reverses vertical input while looking behind.
        Dim verticalInput As Double = CalculateContrast(IsInputEnabled()) * SideSign * Multiplier
        Multiplier = 1

        If IsUsingGamepad() Then
            If IsAiming AndAlso verticalInput = 0 Then
                verticalInput = (GTA.Native.Function.Call(Of Integer)(GTA.Native.Hash.GET_CONTROL_VALUE, 0, 219) - 127) * LookSensitivityY * 0.5
            End If

            ' On gamepad, the value is scaled by 0.95 times sensitivity and inverted while
            ' IsLocked is set.
            verticalInput *= 0.95 * sensitivity

            If IsLocked Then
                verticalInput *= -1
            End If
        End If

        CameraPitch += verticalInput * 0.1

        ' Pitch is held in [-300, 300] and later divided by this limit to give a tilt factor.
        Dim pitchLimit As Short = 300

        If CameraPitch > pitchLimit Then
            CameraPitch = pitchLimit
        ElseIf CameraPitch < pitchLimit * -1 Then
            CameraPitch = pitchLimit * -1
        End If

        ' ZoomDistance cycles 2, 5, 8, then back to 2 because 11 exceeds 8.
        If IsEnabled AndAlso ShowOverlay(ControlId.NextCamera, False) Then
            ZoomDistance += 3

            If ZoomDistance > 8 Then
                ZoomDistance = 2
            End If
        End If

        ' The first branch saves the camera direction and lift and zeroes the lift. It sets the
        ' heading to the player's heading plus 180, so 90 becomes 270.
        If ShowOverlay(ControlId.LookBehind, False) Then
            SideSign = -1
            SavedCameraPosition = GetCameraDirection(ActiveCamera)
            SavedDistance = TargetLift
            TargetLift = 0
            CameraHeading = GetEntityHeading(GetPlayerCharacter(GetPlayer())) + 180.0F
            CameraPitch = BasePitch * -1
        ElseIf ShowOverlay(ControlId.LookBehind, True) Then
            SideSign = 1
            CameraHeading = GetDirectionHeading(ScaleVector(SavedCameraPosition, -1.0F))
            TargetLift = SavedDistance
            CameraPitch = DefaultPitch
        End If

        Dim sideOffset As Double = TargetLift

        ' -666 means no override. An override applies to this frame only and is cleared once read.
        If UnsetFlag <> -666 Then
            sideOffset = UnsetFlag
            UnsetFlag = -666
        End If

        Dim heightOffset As Double = DefaultLift

        If CounterValue <> -666 Then
            heightOffset = CounterValue
            CounterValue = -666
        End If

        Dim zoom As Double = ZoomDistance * ZoomStep
        ' The orbit shrinks as the camera tilts: pitch 0 gives 1.75, ±150 gives 1.25, and ±300
        ' gives 0.75.
        Dim pitchScale As Double = 1.75 - AbsoluteValue(CameraPitch) / pitchLimit
        ' The heading direction gets a vertical part of pitch*2/300, up to ±2. The sum is scaled
        ' by zoom and pitchScale, then negated by SideSign when looking behind.
        Dim orbitOffset As GTA.Math.Vector3 = ScaleVector(ScaleVector(AddVectors(DirectionFromHeading(CameraHeading), New GTA.Math.Vector3(0, 0, CSng(CameraPitch * 2 / pitchLimit))), CSng(zoom)) * CSng(pitchScale), SideSign)

        ' Closes TransitionProgress of the remaining gap. With progress 0.5, position 0 and target
        ' 10, the result is 5.
        CameraPosition = AddVectors(CameraPosition, SubtractVectors(orbitOffset, CameraPosition) * CSng(TransitionProgress))

        ' Progress drops by 0.01 per call and stops at TransitionTarget, so later frames close a
        ' smaller share of the gap.
        If TransitionProgress > TransitionTarget Then
            TransitionProgress -= 0.01

            If TransitionProgress < TransitionTarget Then
                TransitionProgress = TransitionTarget
            End If
        End If

        CallNative(GTA.Native.Hash.ATTACH_CAM_TO_ENTITY, New GTA.Native.InputArgument() {CameraToInputArgument(ActiveCamera), CType(target, GTA.Entity), CameraPosition.X, CameraPosition.Y, CameraPosition.Z, ToBoolArg(False)})

        ' A zero AimDirection means no fixed look direction, so the camera is aimed near the
        ' target.
        If AreVectorsEqual(AimDirection, GetZeroVector()) Then
            If IsSwitching Then
                ' The side direction is 90 degrees off the camera-to-target line. The aim point is
                ' raised by heightOffset and shifted sideways by sideOffset.
                Dim sideDirection As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(SubtractVectors(GetEntityPosition(target), GetCameraPosition(ActiveCamera)))
                sideDirection = DirectionFromHeading(GetDirectionHeading(sideDirection) - 90)

                Dim pointTarget As GTA.Math.Vector3 = GetEntityOffsetFromWorld(target, AddVectors(AddVectors(CType(target, GTA.Entity).Position, ScaleVector(GTA.Math.Vector3.WorldUp, CSng(heightOffset))), ScaleVector(sideDirection, CSng(sideOffset))))
                PointCameraAt(ActiveCamera, target, pointTarget)
            Else
                ' The direction is blended by hand toward a point past the target, shifted by 0.65
                ' of the side and height offsets.
                Dim toTarget As GTA.Math.Vector3 = NormalizeVector(GetEntityPosition(target) - CType(ActiveCamera, GTA.Camera).Position)
                Dim rightVector As GTA.Math.Vector3 = ScaleVector(FromHeading(GetDirectionHeading(toTarget) + 90), -1.0F)
                Dim desiredDirection As GTA.Math.Vector3 = GTA.Math.Vector3.Normalize(AddVectors(AddVectors(AddVectors(GetCameraPosition(ActiveCamera), ScaleVector(toTarget, CSng(ZoomDistance))), ScaleVector(rightVector, CSng(sideOffset)) * 0.65F), ScaleVector(ScaleVector(GTA.Math.Vector3.WorldUp, CSng(heightOffset)), 0.65F)) - GetCameraPosition(ActiveCamera))

                Dim scratch As GTA.Math.Vector3 = desiredDirection - GetCameraDirection(ActiveCamera)
                Dim angleDelta As Double = scratch.Length()

                scratch = CType(target, GTA.Entity).Velocity
                ' Turning slows as the target speeds up: the rate is 30 at rest, 15 at speed 30,
                ' and the floor of 0.6 from speed 58.8 upward.
                Dim turnRate As Double = 30 * MaxDouble(0.02, 1.0F - scratch.Length() / 60.0F)

                ' Blends by min(1, angleDelta*turnRate). At rest a difference of 0.02 moves 0.6 of
                ' the way, and 1/30 or more snaps fully.
                CType(ActiveCamera, GTA.Camera).Direction = GetCameraDirection(ActiveCamera) + ScaleVector(SubtractVectors(desiredDirection, GetCameraDirection(ActiveCamera)), CSng(MinDouble(1, angleDelta * turnRate)))
            End If
        Else
            ' A set AimDirection replaces pointing and is applied directly.
            StopCameraPointing(ActiveCamera)
            CType(ActiveCamera, GTA.Camera).Direction = AimDirection
        End If

        ' Passes the player heading minus the camera heading, so 90 and 30 give 60.
        SetRelativeHeading(CSng(GetEntityHeading(GetPlayerCharacter(GetPlayer())) - GetDirectionHeading(GetCameraDirection(ActiveCamera))))

        GTA.World.RenderingCamera = CType(ActiveCamera, GTA.Camera)
    End Sub

    ''' <summary>
    ''' This variant hangs the camera on a hidden prop attached to the player. The prop's rotation
    ''' carries the look direction.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Shared Sub SetupPlayerCamera(ByVal target As Object, Optional ByVal sensitivity As Double = 1)
        ' Setup matches UpdateCamera, but it also lowers the aim's Z by 0.2 and stores the result
        ' as SavedPosition and LookOffset. IsPointing forces a camera attach on a later call.
        If ActiveCamera Is Nothing Then
            If AreVectorsEqual(AimVector, New GTA.Math.Vector3()) Then
                AimVector = GTA.GameplayCamera.Direction
            End If

            If AreVectorsEqual(CameraOrigin, New GTA.Math.Vector3()) Then
                CameraOrigin = GetCameraRotation()
            End If

            ActiveCamera = GTA.World.CreateCamera(CameraOrigin, GetCameraRotation2(), GetGameplayFieldOfView())
            CameraPosition = GetEntityOffsetFromWorld(target, CameraOrigin)
            CameraPitch = BasePitch
            CameraHeading = GetDirectionHeading(ScaleVector(AimVector, -1.0F))
            EntityHandle = GTA.Native.Function.Call(Of Integer)(GTA.Native.Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
            TransitionProgress = 1
            AimVector.Z = CSng(AimVector.Z - 0.2)
            SavedPosition = WithRotation(ScaleVector(AimVector, -1.0F), 0.0)
            LookOffset = SavedPosition
            AimVector = New GTA.Math.Vector3()
            CameraOrigin = New GTA.Math.Vector3()
            IsPointing = True
            Return
        End If

        ' Creates the prop when it is missing and returns, so attaching starts on a later call.
        If Not IsEntityValid(PropEntity) Then
            Dim propModel As New GTA.Model(DirectCast(GetText(24776), String))
            propModel.Request()
            PropEntity = GTA.World.CreateProp(propModel, GetRandomSpawnPoint(15, 15, True), False, False)
            WaitFrames(0)
            Return
        End If

        ' Runs after the prop is created and again whenever it is no longer attached to the
        ' player.
        If Not IsEntityAttachedTo(PropEntity, GetPlayerCharacter(GetPlayer())) Then
            AttachEntityTo(PropEntity, GetPlayerCharacter(GTA.Game.Player), PedBoneIndex(GetPlayerCharacter(GetPlayer()), GTA.Bone.SKEL_Head), GetZeroVector(), New GTA.Math.Vector3(0, 0, 0))
            WaitFrames(10)
            DetachEntity(PropEntity)
            SetEntityVisibility(PropEntity, False, True)
            AttachEntityAtOffset(PropEntity, GetPlayerCharacter(GTA.Game.Player), 0, 0, GetZeroVector(), GetZeroVector(), GetZeroVector(), False, 0, False, False, False, 0)
        End If

        If IsEntityVisible2(PropEntity) Then
            CType(PropEntity, GTA.Entity).IsVisible = False
        End If

        ' The gamepad check goes to the input helpers here, and there is no fallback to raw
        ' control values while aiming.
        Dim lookX As Double = CalculateBrightness(IsUsingGamepad()) * Smoothing
        Smoothing = 1

        If IsUsingGamepad() Then
            lookX *= 0.75
        End If

        CameraHeading += lookX * -0.1

        If CameraHeading > 360 Then
            CameraHeading = CameraHeading Mod 360
        End If

        Dim lookY As Double = CalculateContrast(IsUsingGamepad()) * SideSign * Multiplier
        Multiplier = 1

        If IsUsingGamepad() Then
            lookY *= 0.95 * sensitivity
        End If

        CameraPitch += lookY * 0.1

        Dim pitchLimit As Short = 300

        If CameraPitch > pitchLimit Then
            CameraPitch = pitchLimit
        ElseIf CameraPitch < pitchLimit * -1 Then
            CameraPitch = pitchLimit * -1
        End If

        If IsEnabled AndAlso ShowOverlay(ControlId.NextCamera, False) Then
            ZoomDistance += 3

            If ZoomDistance > 8 Then
                ZoomDistance = 2
            End If
        End If

        If ShowOverlay(ControlId.LookBehind, False) Then
            SideSign = -1
            SavedCameraPosition = GetCameraDirection(ActiveCamera)
            SavedDistance = TargetLift
            TargetLift = 0
            CameraHeading = GetEntityHeading(CType(GetPlayer(), GTA.Player).Character) + 180.0F
            CameraPitch = BasePitch * -1
        ElseIf ShowOverlay(ControlId.LookBehind, True) Then
            SideSign = 1
            CameraHeading = GetDirectionHeading(ScaleVector(SavedCameraPosition, -1.0F))
            TargetLift = SavedDistance
            CameraPitch = DefaultPitch
        End If

        Dim sideOffset As Double = TargetLift

        If UnsetFlag <> -666 Then
            ' Here the one-frame side override is negated before use.
            sideOffset = UnsetFlag * -1
            UnsetFlag = -666
        End If

        Dim heightOffset As Double = DefaultLift

        If CounterValue <> -666 Then
            heightOffset = CounterValue
            CounterValue = -666
        End If

        Dim zoom As Double = ZoomDistance * ZoomStep
        Dim pitchScale As Double = 1.75 - Math.Abs(CameraPitch) / pitchLimit

        NormalizeVector(FromHeading(CameraHeading) + New GTA.Math.Vector3(0, 0, CSng(CameraPitch * 2 / pitchLimit)))

        ' X is the negated lift and Y is zoom*pitchScale*SideSign, so looking behind moves the
        ' point to the other side.
        Dim orbitTarget As New GTA.Math.Vector3(CSng(TargetLift * -1), CSng(zoom * pitchScale * SideSign), 0)
        CameraPosition += ScaleVector(SubtractVectors(orbitTarget, CameraPosition), CSng(TransitionProgress))

        ' Easing floors at a fixed 0.2, which takes 80 calls to reach from 1.
        If TransitionProgress > 0.2 Then
            TransitionProgress -= 0.01

            If TransitionProgress < 0.2 Then
                TransitionProgress = 0.2
            End If
        End If

        ' The same input also rotates SavedPosition. X is clamped to [-50, 90], and Z is wrapped
        ' by Mod, which keeps the sign: 370 gives 10 and -370 gives -10.
        Dim rotation As GTA.Math.Vector3 = SavedPosition
        rotation.X = CSng(rotation.X + lookY * 0.1)
        rotation.Z = CSng(rotation.Z + lookX * -0.1)

        If rotation.X > 90 Then
            rotation.X = 90
        ElseIf rotation.X < -50 Then
            rotation.X = -50
        End If

        If rotation.Z > 360 Then
            rotation.Z = rotation.Z Mod 360.0F
        ElseIf rotation.Z < -360 Then
            rotation.Z = rotation.Z Mod -360.0F
        End If

        SavedPosition = rotation

        ' LookOffset is rebuilt from the direction of SavedPosition and applied as the prop's
        ' rotation.
        Dim targetRotation As GTA.Math.Vector3 = DirectionFromRotation(SavedPosition)
        Dim currentRotation As GTA.Math.Vector3 = RotationToDirection(LookOffset)
        currentRotation = AddVectors(currentRotation, ScaleVector(SubtractVectors(targetRotation, currentRotation), 1.0F))
        LookOffset = WithRotation(currentRotation, 0.0)

        SetEntityRotation(PropEntity, LookOffset)

        ' Re-attaches only on the first call after setup or when the offset changed, which skips
        ' the attach when nothing moved.
        If IsPointing OrElse PreviousCameraPosition <> CameraPosition Then
            IsPointing = False
            PreviousCameraPosition = CameraPosition
            AttachCameraTo(ActiveCamera, PropEntity, CameraPosition)
        End If

        If AreVectorsEqual(AimDirection, GetZeroVector()) Then
            ' Aims at a point relative to the prop, raised by heightOffset and shifted sideways by
            ' sideOffset.
            PointCameraAt(ActiveCamera, PropEntity, AddVectors(GTA.Math.Vector3.RelativeTop * CSng(heightOffset), ScaleVector(GetRelativeRightVector(), CSng(sideOffset))))
        Else
            CType(ActiveCamera, GTA.Camera).StopPointing()
            SetCameraDirection(ActiveCamera, AimDirection)
        End If

        SetRenderingCamera(ActiveCamera)
    End Sub

End Class
End Namespace
