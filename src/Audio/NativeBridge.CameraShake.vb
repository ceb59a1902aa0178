' Wraps native game calls for camera shaking, tuning a debug offset, playing effects at entities
' and testing whether two entities are hostile. The shake routines use the scripted rendering
' camera when one is set and active, and otherwise fall back to the gameplay camera.
' AdjustOffsetFromInput is meant to run every frame: it reads the shared OffsetX, OffsetY, OffsetZ
' and OffsetStep fields, draws guides at the resulting point and changes those fields from key
' input. ToggleEntityState and PlayEffectAtEntity repeat the same guarded pair of native calls;
' PlayEffectAtEntity runs it on a cached AttachedHandle.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio

Partial Public Class NativeBridge

#Region "Camera"

    ''' <summary>
    ''' Rendering is switched off the camera before the camera is destroyed, and the field is
    ''' cleared afterwards so a second call stops at the guard.
    ''' </summary>
    Public Shared Sub ReleasePendingObject()
        If ActiveCamera Is Nothing Then Return
        SetRenderingCamera(Nothing)
        DestroyCamera(ActiveCamera)
        ActiveCamera = Nothing
        CallNative(CType(6507594667565250308UL, Hash), New InputArgument() {ToIntArg(EntityHandle)})
    End Sub

    Public Shared Sub ShakeCameraByDistance(shake As Integer, speed As Double, pos As Vector3)
        Dim factor As Double
        If GetRenderingCamera() IsNot Nothing AndAlso IsSet(GetRenderingCamera()) AndAlso IsCameraActive(World.RenderingCamera) Then
            ' Intensity falls off linearly to zero over 20 units: at distance 5 the factor is 1 -
            ' 5/20 = 0.75, so a speed of 2 becomes 1.5. At 20 units or more the factor clamps to 0
            ' and nothing shakes.
            factor = MaxFloat(0.0F, MinFloat(1.0F, 1.0F - pos.DistanceTo(GetCameraRotation()) / 20.0F))
            If factor <= 0 Then Return
            ShakeCamera(World.RenderingCamera, CType(shake, CameraShake), CSng(speed * factor))
        Else
            ' Same clamped falloff as above, applied to the gameplay camera.
            factor = MaxFloat(0.0F, MinFloat(1.0F, 1.0F - pos.DistanceTo(GetCameraRotation()) / 20.0F))
            If factor <= 0 Then Return
            GameplayCamera.Shake(CType(shake, CameraShake), CSng(speed * factor))
        End If
    End Sub

    ''' <summary>
    ''' Unlike ShakeCameraByDistance, the speed is passed through with no distance falloff.
    ''' </summary>
    Public Shared Sub ShakeRenderingCamera(shake As Integer, speed As Double)
        If World.RenderingCamera IsNot Nothing AndAlso IsSet(GetRenderingCamera()) AndAlso IsCameraActive(GetRenderingCamera()) Then
            ShakeCamera(GetRenderingCamera(), CType(shake, CameraShake), CSng(speed))
        Else
            ShakeGameplayCamera(CType(shake, CameraShake), CSng(speed))
        End If
    End Sub

    ''' <summary>
    ''' Uses the same active-camera test as the shake methods, so it stops whichever camera they
    ''' would have shaken.
    ''' </summary>
    Public Shared Sub StopCameraShake()
        If GetRenderingCamera() IsNot Nothing AndAlso IsSet(GetRenderingCamera()) AndAlso IsCameraActive(GetRenderingCamera()) Then
            CType(GetRenderingCamera(), Camera).StopShaking()
        Else
            StopGameplayShaking()
        End If
    End Sub
#End Region
    Public Shared Function IsEntityValid2(o As Object) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)(CType(12081242549857203470UL, Hash), CameraToInputArgument(o))
    End Function

    Public Shared Sub AdjustOffsetFromInput(o As Object)

        ' The offset is in the entity's local space; GetEntityOffsetInWorld converts it to a world
        ' point relative to o.
        Dim offset As New Vector3(CSng(OffsetX), CSng(OffsetY), CSng(OffsetZ))
        Dim position As Vector3 = GetEntityOffsetInWorld(o, offset)
        Dim direction As Vector3 = DirectionFromRotation(GetEntityRotation(o))

        DrawLightWithRange(position, GetAquaColor(), 1.0F, 10.0F)

        DrawMarker(Localization.StringTable.GetString(24054), position, New Vector2(0, 0), New Color(), True, True, 0.3, 0, True)

        ' The white segment points along the entity's facing direction and the red one points the
        ' opposite way, which makes the orientation visible.
        DrawSegment(position, AddVectors(position, direction), Color.FromArgb(150, 255, 255, 255))
        DrawLineWithColor(position, SubtractVectors(position, direction), Color.FromArgb(150, 255, 0, 0))

        ' Each frame a key is held, its axis moves by 0.005 × OffsetStep. With a step of 1 that is
        ' 0.005 per frame, and a negative step makes it decrease.
        If IsKeyDown(Keys.X) Then
            OffsetX += 0.005 * OffsetStep
        End If
        If IsKeyPressed(Keys.Y) Then
            OffsetY += 0.005 * OffsetStep
        End If
        If IsKeyDown(Keys.Z) Then
            OffsetZ += 0.005 * OffsetStep
        End If
        If ShowOverlay(CType(22, ControlId), False) Then
            ' Only the sign flips; the size of the step stays the same, so the same keys now move
            ' the offset the other way.
            OffsetStep = CShort(OffsetStep * -1)
        End If
        ' Ctrl+S writes the three offsets to the log, separated by a text entry, then shows a
        ' confirmation and waits.
        If IsKeyDown(Keys.S) Then
            If IsKeyDown(Keys.ControlKey) Then
                WriteLog(OffsetX & Localization.StringTable.GetString(24820) & OffsetY & GetText(24820) & FormatDouble(OffsetZ), True, True, True, "", 0)
                ShowSubtitleText(GetText(24828))
                WaitFrames(2000)
            End If
        End If

        ShowSubtitleText(FormatDouble(OffsetX) & GetText(3134) & FormatDouble(OffsetY) & GetText(3134) & FormatDouble(OffsetZ) & GetText(3134) & IntToText(OffsetStep))

    End Sub

    Public Shared Sub ToggleEntityState(o As Integer)
        ' If the native query returns true, nothing is done. Otherwise the same native is called
        ' twice, with 31 and then 0, and with 31 and then 1.
        If GTA.Native.Function.Call(Of Boolean)(CType(3955096325251305710UL, Hash), ToIntArg(o)) Then Return
        CallNative(CType(6071771004139350467UL, Hash), New InputArgument() {ToIntArg(o), 31, ToIntArg(0)})
        CallNative(CType(6071771004139350467UL, Hash), New InputArgument() {ToIntArg(o), 31, ToIntArg(1)})
    End Sub

    Public Shared Function FindWeaponProp(o As Object) As Prop

        Dim found As Prop

        If DoesEntityExist(o) Then

            ' o is cast to Ped, so it must be a ped. The search covers props within 1.5 units that
            ' match the model of its current weapon.
            Dim props As Prop() = CType(GetNearbyProps(GetEntityPosition(o), 1.5F, GetWeaponModel(GetCurrentWeapon(CType(o, Ped).Weapons))), Prop())

            For Each candidate As Prop In props

                Try

                    If DoesEntityExist(candidate) Then
                        ' The first match wins: a prop attached to o, or any existing prop when
                        ' the current weapon group equals this constant. Exceptions are swallowed
                        ' per candidate, so the loop moves on to the next prop.
                        If IsEntityAttachedTo(candidate, o) OrElse CInt(GetWeaponGroup(CType(GetPedWeapons(o), WeaponCollection).Current)) = 1548507267 Then
                            found = candidate
                            Return found
                        End If
                    End If

                Catch ex As Exception
                    ResetProjectError()
                End Try

            Next

        End If

        ' Reached when o doesn't exist or no candidate matched.
        found = Nothing
        Return found

    End Function

    Public Shared Sub PlayEffectAtEntity(o As Object, p As Object, Optional q As Boolean = False)

        Dim origin As Vector3

        Try

            ' -1 marks the handle as unresolved. It is parsed from a text entry once and then
            ' cached in the shared field.
            If AttachedHandle = -1 Then
                AttachedHandle = ToInt(GetText(4102))
            End If

            ' Same guard-and-pair sequence as ToggleEntityState, applied to the cached handle.
            If Not GTA.Native.Function.Call(Of Boolean)(CType(3955096325251305710UL, Hash), ToIntArg(AttachedHandle)) Then
                CallNative(CType(6071771004139350467UL, Hash), New InputArgument() {ToIntArg(AttachedHandle), ToIntArg(31), ToIntArg(0)})
                GTA.Native.Function.Call(CType(6071771004139350467UL, Hash), AttachedHandle, ToIntArg(31), 1)
            End If

            ' When q is set and p is the player's character, Nothing goes in p's place in the
            ' marker call; otherwise p is passed through.
            If q AndAlso GetEntityHandle(p) = GetEntityHandle(CType(GetPlayer(), Player).Character) Then
                origin = CType(o, Entity).Position
                DrawMarker(origin.Around(0.5F), GetEntityOffsetInWorld(o, GetZeroVector()), Nothing, 1, 1000.0, AttachedHandle, True, True, True, True)
            Else
                origin = GetEntityPosition(o)
                DrawMarker(origin.Around(0.5F), CType(o, Entity).GetOffsetInWorldCoords(GetZeroVector()), p, 1, 1000.0, AttachedHandle, True, True, True, True)
            End If

        Catch ex As Exception
            ResetProjectError()
        End Try

    End Sub

    Public Shared Function CheckEntityPair(o As Object, p As Object, Optional q As Integer = 1) As Boolean

        Dim result As Boolean
        ' Returns False without calling the native unless both entities exist.
        If DoesEntityExist(o) AndAlso DoesEntityExist(p) Then
            result = GTA.Native.Function.Call(Of Boolean)(CType(14442313745284758776UL, Hash), ToEntityArg(o), ToEntityArg(p), ToIntArg(q))
        Else
            result = False
        End If
        Return result

    End Function

    Public Shared Function IsHostileTo(o As Object, p As Object) As Boolean
        ' Combat or the native pair check only counts for two different objects. The wanted-level
        ' rule below applies to the player character on its own.
        If Not ObjectsEqual(o, p) Then
            If IsEntityAPed(p) AndAlso IsEntityAPed(o) AndAlso CType(p, Ped).IsInCombatAgainst(CType(o, Ped)) Then Return True
            If CheckEntityPair(o, p, 1) Then Return True
        End If
        If ObjectsEqual(o, GetPlayerCharacter(Game.Player)) Then
            If GetWantedLevel(GetPlayer()) > 0 AndAlso IsEntityAPed(p) AndAlso IsActiveHandle(p) Then Return True
        End If
        Return False
    End Function

    Public Shared Sub ClearEntityEffect(o As Object)

        ' The native is only called for entities that pass IsEntityValid.
        If IsEntityValid(o) Then
            CallNative(CType(12046242566872886458UL, Hash), New InputArgument() {CType(o, Entity)})
        End If

    End Sub

    Public Shared Sub StartEffect(o As Object, Optional p As Boolean = False, Optional q As Double = 0.3, Optional r As Short = 0)
        ' DirectCast requires o to already be a String and throws otherwise.
        Dim effect As New EffectDescriptor(DirectCast(o, String), p, q, r)
    End Sub

End Class

End Namespace
