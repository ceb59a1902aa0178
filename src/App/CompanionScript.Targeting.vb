' Runs the companion's targeting for each tick. It reads held controls into time stamps on the
' current companion's PedState, picks a target along the crosshair ray, drives the behaviour
' selection wheel, and draws a spinning crosshair plus a marker over the chosen entity. When
' DrawMarker is not skipped, it stores the crosshair's world point in _aimPoint. ScanNearbyTargets
' and GetAimDirection both aim at that stored point, so targeting follows the last drawn
' crosshair. ScanNearbyTargets, called from RefreshPlayerState, limits its ray query to one per
' 100 ms. The shared helpers at the end wrap late-bound casts, vector arithmetic and string
' lookups.
Option Strict Off

Imports System.Drawing
Imports Audio
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Localization
Imports Scripts
Imports Scripts2

Namespace App
    Partial Public Class CompanionScript
        Inherits Script

        ''' <summary>
        ''' While this binding is held, DrawMarker puts the crosshair on the selected entity instead
        ''' of the computed aim point.
        ''' </summary>
        Private _ownerMarker As Object
        ''' <summary>
        ''' The selection wheel's parent menu; RefreshPlayerState also polls its two ready checks.
        ''' </summary>
        Private _playerRef As Object
        ''' <summary>
        ''' When IsSecondaryBindingReady reports this binding, RefreshPlayerState resets the rig
        ''' state.
        ''' </summary>
        Private _stateFlagA As Object
        ''' <summary>
        ''' Stamps LastSeenTime while held; the ElseIf means _stateFlagC, which stamps DespawnTime,
        ''' is read only when this binding is not held.
        ''' </summary>
        Private _stateFlagB As Object
        Private _stateFlagC As Object
        ''' <summary>
        ''' These four bindings come in If/ElseIf pairs (_spawnKey before _weaponKey, _pedKey before
        ''' _vehicleKey), so holding both keys of a pair stamps only the first one's time field.
        ''' </summary>
        Private _spawnKey As Object
        Private _weaponKey As Object
        Private _pedKey As Object
        Private _vehicleKey As Object
        Private _routeRef As Object
        ''' <summary>
        ''' Crosshair rotation in degrees, kept in [0, 360] by DrawMarker.
        ''' </summary>
        Private _spinAngle As Double
        ''' <summary>
        ''' Sets how fast the crosshair spins. It rises while a target exists and decays otherwise,
        ''' and spinning stops at 0.1 or below.
        ''' </summary>
        Private _pulsePhase As Double
        ''' <summary>
        ''' The world point under the crosshair as last drawn; ScanNearbyTargets and GetAimDirection
        ''' aim at it.
        ''' </summary>
        Private _aimPoint As Vector3
        ''' <summary>
        ''' Smoothed screen position of the crosshair; the default value means not yet placed.
        ''' </summary>
        Private _markerOffset As Vector2
        Private _markerColor As Color
        ''' <summary>
        ''' A one-frame tint override: any value other than white is used for a single draw and then
        ''' reset to white.
        ''' </summary>
        Private _baseColor As Color
        ''' <summary>
        ''' Shifts the aim point sideways (times 2) and up (times 5) from the straight-ahead point
        ''' at 100 units.
        ''' </summary>
        Private _offsetX As Double
        Private _offsetY As Double
        ''' <summary>
        ''' Time of the last ray query, used for the 100 ms limit in ScanNearbyTargets.
        ''' </summary>
        Private _lastCheck As DateTime
        Friend Shared _instance As Object

        Private Sub UpdateTargets(forceUpdate As Boolean)
            Try
                ' Walks the marker list from the last index to 0. The inner Try lets one failing
                ' entry skip only itself, and the outer Try covers the count call. Only entries
                ' whose IsPaused2 is false are handled here; CullDeadTargets handles the rest.
                For index As Integer = CountCargo(_markers) - 1 To 0 Step -1
                    If Not DirectCast(_markers(index).Binding, PedState).IsPaused2 Then
                        Try
                            ' -666 is passed through as the action mode unchanged.
                            NativeBridge.ConfigureEntity(DirectCast(_markers(index).Binding, PedState).Target, 1000, 1000, CType(-666, NativeBridge.ActionMode), True, True, False)
                            KillPed(DirectCast(_markers(index).Binding, PedState).Target)
                            _markers(index).UpdatePedTask()
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        Private Sub CullDeadTargets(forceUpdate As Boolean)
            Try
                ' Does the same as UpdateTargets but for entries whose IsPaused2 is true. The
                ' Target is cast to Ped here, so a non-ped target throws and that entry is skipped
                ' by the inner Catch.
                For index As Integer = CountCargo(_markers) - 1 To 0 Step -1
                    Try
                        If DirectCast(_markers(index).Binding, PedState).IsPaused2 Then
                            NativeBridge.ConfigureEntity(DirectCast(_markers(index).Binding, PedState).Target, 1000, 1000, CType(-666, NativeBridge.ActionMode), True, True, False)
                            DirectCast(DirectCast(_markers(index).Binding, PedState).Target, Ped).Kill()
                            _markers(index).UpdatePedTask()
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End Sub

        Private Sub RefreshPlayerState()
            If _currentCcompanion Is Nothing Then Return

            ' Unlocks the attack and melee controls on every call before the scan and weapon
            ' switch.
            SetLocked(NativeBridge.ControlId.Attack, False)
            SetLocked(NativeBridge.ControlId.Attack2, False)
            SetLocked(NativeBridge.ControlId.MeleeAttackAlternate, False)
            NativeBridge.SetOverlayKind(NativeBridge.ControlId.MeleeAttackHeavy, False)
            SetLocked(NativeBridge.ControlId.MeleeAttackLight, False)
            SetLocked(NativeBridge.ControlId.MeleeAttack1, False)
            NativeBridge.SetOverlayKind(NativeBridge.ControlId.MeleeAttack2, False)
            ScanNearbyTargets()

            If DirectCast(GetCurrentWeapon(GetWeapons(GetCharacter(Game.Player))), Weapon).Hash <> WeaponHash.Unarmed Then
                SelectWeapon(DirectCast(GetPlayer(), Player).Character.Weapons, WeaponHash.Unarmed)
            End If

            ' The destination is set only when the rig is not ready. With a valid selected entity
            ' and a retreating companion, it becomes the unit direction from the companion's
            ' Target to that entity; otherwise it takes the camera value.
            SetRigOffset(_currentCcompanion, NativeBridge.GetCameraPosition(False))

            If Not IsRigReady(_currentCcompanion) Then
                If NativeBridge.IsEntityValid(DirectCast(_currentCcompanion, PedState).Blip) AndAlso DirectCast(_currentCcompanion, PedState).IsRetreating Then
                    DirectCast(_currentCcompanion, PedState).Destination = NormalizeVector(SubtractVec3(GetPosition(DirectCast(_currentCcompanion, PedState).Blip), GetPosition(DirectCast(_currentCcompanion, PedState).Target)))
                Else
                    DirectCast(_currentCcompanion, PedState).Destination = NativeBridge.GetCameraPosition(False)
                End If
            End If

            ' The time stamps use Now, either directly or through GetCurrentTime, which also
            ' returns Now.
            If IsItemActive(_stateFlagB) Then
                DirectCast(_currentCcompanion, PedState).LastSeenTime = Now
            ElseIf IsItemActive(_stateFlagC) Then
                DirectCast(_currentCcompanion, PedState).DespawnTime = GetCurrentTime()
            End If

            If IsItemActive(_spawnKey) Then
                DirectCast(_currentCcompanion, PedState).LastHitTime = GetCurrentTime()
            ElseIf IsItemActive(_weaponKey) Then
                DirectCast(_currentCcompanion, PedState).LastBounceTime = GetCurrentTime()
            End If

            If IsItemActive(_pedKey) Then
                DirectCast(_currentCcompanion, PedState).LastRollTime = GetCurrentTime()
            ElseIf IsItemActive(_vehicleKey) Then
                DirectCast(_currentCcompanion, PedState).CooldownEnd = Now
            End If

            SetLocked(NativeBridge.ControlId.MeleeAttackLight, False)

            If IsRouteActive(_routeRef) Then
                DirectCast(_currentCcompanion, PedState).TickFrame()
            End If

            If DirectCast(_playerRef, NativeBridge.ReportDocument.ReportItem).CheckAnyReady() Then
            End If
            If DirectCast(_playerRef, NativeBridge.ReportDocument.ReportItem).CheckSecondaryReady() Then
            End If

            If IsSecondaryBindingReady(_stateFlagA) Then
                ResetRigState(_currentCcompanion)
            End If

            ' With no selected entity, the rig is steered along the crosshair direction.
            If Not EntityExists(DirectCast(_currentCcompanion, PedState).Blip) Then
                ApplyRigOffset(_currentCcompanion, GetAimDirection())
            End If

            ' _condition and _conditionData are each checked twice: once through CheckAnyReady
            ' (held) and once through IsSecondaryBindingReady. Both branches of a pair can run in
            ' the same tick.
            If DirectCast(_condition, NativeBridge.ReportDocument.ReportItem).CheckAnyReady() Then
                ClearRigSlot(_currentCcompanion)
            End If

            If IsSecondaryBindingReady(_condition) Then
                IsSlotFree(_currentCcompanion)
            End If

            If DirectCast(_conditionData, NativeBridge.ReportDocument.ReportItem).CheckAnyReady() Then
                ClearRigLinks(_currentCcompanion)
            End If

            If IsSecondaryBindingReady(_conditionData) Then
                IsRigInvalid(_currentCcompanion)
            End If
        End Sub

        Private Sub RefreshTargetLink()
            If _currentCcompanion IsNot Nothing Then
                ' Does nothing until a companion exists, so BindTargetLink can assume
                ' _currentCcompanion is set.
                BindTargetLink()
            End If
        End Sub

        Private Sub BindTargetLink()
            RunFormationWheel(_companionTask)
            If TakeWheelRefresh(_companionTask) Then
                ' The wheel's current cell Id is the Behavior value BuildWheel stored, so the cast
                ' back to Behavior is direct.
                DirectCast(_currentCcompanion, PedState).Stage2 = CType(DirectCast(DirectCast(_companionTask, NativeBridge.FormationGroup).CurrentCell, NativeBridge.FormationGroup.MenuCell).Id, Behavior)
            End If
        End Sub

        ''' <summary>
        ''' The selection wheel's cells: one row per Behavior, whose one cell has the behaviour as its
        ''' Id, as HandleTarget and BindTargetLink read it. The wheel answers _playerRef, whose hold
        ''' and release RefreshPlayerState leaves to it; Initialize reads back the saved choice.
        ''' </summary>
        Private Sub BuildWheel()
            Dim wheel As NativeBridge.FormationGroup = DirectCast(_companionTask, NativeBridge.FormationGroup)
            ' Enum.GetValues returns values in ascending numeric order, so the wheel pages follow
            ' that order, one page and one cell per Behavior.
            For Each kind As Behavior In [Enum].GetValues(GetType(Behavior))
                wheel.AddPage(kind.ToString())
                DirectCast(wheel.CurrentPage, NativeBridge.FormationGroup.MarkerGroup)._nodes.Add(New NativeBridge.FormationGroup.MenuCell(kind, "", kind.ToString(), False, False))
            Next
            wheel.ParentMenu = _playerRef
            wheel.Initialize()
        End Sub

        Private Sub DrawMarker()
            ' Draws nothing while the wheel is selected or while the 200 timeout is active. In
            ' those frames _aimPoint keeps its older value.
            If DirectCast(_companionTask, NativeBridge.FormationGroup).IsSelected Then Return
            If NativeBridge.IsWithinTimeout(200) Then Return

            Dim side As Vector3 = HeadingToDirection(MeasureDistance(NativeBridge.GetCameraPosition(False)) - 90.0)
            Dim forward As Vector3 = NativeBridge.GetCameraPosition(False)
            ' aimPoint = origin + forward·100 + (side·2)·_offsetX + (up·5)·_offsetY. With both
            ' offsets at 0 it is the point 100 units along forward.
            Dim aimPoint As Vector3 = AddVec3(AddVec3(GetOrigin(), ScaleVec3(forward, 100.0F)), ScaleVec3(side * 2.0F, CSng(_offsetX))) + ScaleVec3(ScaleVec3(GetUpVector(), 5.0F), CSng(_offsetY))
            Dim idle As Boolean = True
            _aimPoint = aimPoint

            If EntityExists(DirectCast(_currentCcompanion, PedState).Blip) Then
                If IsItemActive(_ownerMarker) Then
                    aimPoint = DirectCast(DirectCast(_currentCcompanion, PedState).Blip, Entity).Position
                End If
                ' Per frame the phase rises by 0.085 up to at most 1.02 (0.935 + 0.085) while an
                ' entity is selected. Otherwise it falls by 0.025 until it is at or below 0.1.
                If _pulsePhase < 1 Then
                    _pulsePhase += 0.085
                End If
                idle = False
            Else
                If _pulsePhase > 0.1 Then
                    _pulsePhase -= 0.025
                End If
            End If

            If _pulsePhase > 0.1 Then
                ' At phase 1 the crosshair turns 1.7 degrees per frame, a full turn in about 212
                ' frames. Mod keeps the angle in range once it passes 360.
                _spinAngle += 1.7 * _pulsePhase
                If _spinAngle > 360 Then
                    _spinAngle = _spinAngle Mod 360
                End If
            End If

            ' On first use, the unset offset is placed at screen centre (0.5, 0.5) so the
            ' smoothing below has a start point.
            If AreEqualVec2(_markerOffset, Nothing) Then
                _markerOffset = New Vector2(0.5F, 0.5F)
            End If

            Dim screenPoint As Vector2 = ToPlanarVec2(aimPoint)
            ' Moves 70% of the remaining gap each frame. From 0.5 toward 0.9, the x value goes
            ' 0.78, then 0.864.
            _markerOffset = AddVec2(_markerOffset, SubtractVec2(screenPoint, _markerOffset) * 0.7F)
            ' Scale is 1 − distance/25, clamped to [0.25, 1]. At 10 units it is 0.6; from 18.75
            ' units on it is 0.25.
            Dim scale As Double = MaxDouble(0.25, MinFloat(1.0F, 1.0F - aimPoint.DistanceTo(GetOrigin()) / 25.0F))
            Dim size As Vector2 = ScaleVec2(New Vector2(0.0979F, 0.0979F), CSng(scale))

            ' Near-white when idle and red while an entity is selected, both at alpha 200.
            Dim tint As Color = MakeColor(200, 255, 255, 255)
            If Not idle Then
                tint = MakeColor(200, 255, 50, 35)
            End If

            ' A non-white _baseColor replaces the tint for this frame only and is then cleared to
            ' white.
            If ColorsDiffer(_baseColor, GetDefaultColor()) Then
                tint = _baseColor
                _baseColor = Color.White
            End If

            NativeBridge.BlendColor(tint, _markerColor, 0.05)
            NativeBridge.TryDrawHudElement(CombinePath(GetTextureRoot(), StringTable.GetString(4224)), _markerOffset, ScaleVec2(size, 1.3F), _spinAngle, _markerColor, 100, 0, 0, 1.0, Nothing)

            If EntityExists(DirectCast(_currentCcompanion, PedState).Blip) Then
                ' The marker sits 0.5 up from the entity's position, or on the head bone when the
                ' entity is a ped.
                Dim markerPos As Vector3 = GetPosition(DirectCast(_currentCcompanion, PedState).Blip) + ScaleVec3(GetUpVector(), 0.5F)
                If NativeBridge.IsPedEntity(DirectCast(_currentCcompanion, PedState).Blip) Then
                    markerPos = DirectCast(DirectCast(_currentCcompanion, PedState).Blip, Ped).GetBoneCoord(Bone.IK_Head)
                End If
                ' The scale uses the distance from the player's character: 1 − distance/50,
                ' clamped to [0.3, 1]. At 20 units it is 0.6, giving a size of 0.0979 × scale ×
                ' 0.6 × 2.
                Dim distanceScale As Double = MaxDouble(0.3, MinFloat(1.0F, 1.0F - DirectCast(DirectCast(_currentCcompanion, PedState).Blip, Entity).Position.DistanceTo(DirectCast(GetPlayer(), Player).Character.Position) / 50.0F))
                NativeBridge.TryDrawHudElement(CombinePath(GetTextureRoot(), StringTable.GetString(4268)), NativeBridge.ProjectToGroundPosition(markerPos), ScaleVec2(size, CSng(distanceScale)) * 2.0F, 0.0, Color.FromArgb(200, 255, 0, 0), 100, 0, 0, 1.0, Nothing)
            End If
        End Sub

        Private Sub ScanNearbyTargets()
            ' Nearby entities are collected on every call; only the ray query below is limited by
            ' time.
            NativeBridge.CollectNearbyEntities(DirectCast(GetPlayer(), Player).Character, 100.0, True, False, 100, -1.0)
            Dim currentTime As DateTime = GetCurrentTime()
            Dim elapsed As TimeSpan = currentTime.Subtract(_lastCheck)
            If elapsed.TotalMilliseconds > 100 Then
                ' _lastCheck is reset before the early returns, so a blocked scan still waits
                ' another 100 ms.
                _lastCheck = GetCurrentTime()
                If IsRigReady(_currentCcompanion) Then Return
                If DirectCast(_currentCcompanion, PedState).IsRetreating Then Return
                If DirectCast(_currentCcompanion, PedState).IsExhausted Then Return

                ' Entity handles the query must skip. When the companion cannot interact with
                ' Target2, its target is skipped. If that target passes IsInvalidTarget, its
                ' current vehicle is skipped too; if it is a vehicle target, its occupants are
                ' skipped too.
                Dim ignored As New List(Of Integer)
                If Not CanPedInteract(DirectCast(_currentCcompanion, PedState).Target2) Then
                    ignored.Add(GetEntityHandle(DirectCast(DirectCast(_currentCcompanion, PedState).Target2, PedInteraction).Target))
                    If IsInvalidTarget(DirectCast(DirectCast(_currentCcompanion, PedState).Target2, PedInteraction).Target) Then
                        Dim vehicle As Vehicle = DirectCast(GetCurrentVehicle(DirectCast(DirectCast(DirectCast(_currentCcompanion, PedState).Target2, PedInteraction).Target, Ped)), Vehicle)
                        If EntityExists(vehicle) Then
                            ignored.Add(GetEntityHandle(vehicle))
                        End If
                    ElseIf IsVehicleTarget(DirectCast(DirectCast(_currentCcompanion, PedState).Target2, PedInteraction).Target) Then
                        For Each occupant As Ped In NativeBridge.GetPedsInVehicle(DirectCast(DirectCast(DirectCast(_currentCcompanion, PedState).Target2, PedInteraction).Target, Vehicle))
                            ignored.Add(GetEntityHandle(occupant))
                        Next
                    End If
                End If

                ' This is the same camera-to-crosshair direction that GetAimDirection returns.
                Dim direction As Vector3 = Vector3.Normalize(SubtractVec3(_aimPoint, GetOrigin()))
                Dim found As Entity = NativeBridge.FindClosestEntity(Nothing, 2.0, True, True, True, ignored, True, NativeBridge.GetCameraRotation(), direction, True, True, True, 200.0)
                ' Whatever the query returns replaces the current selection.
                DirectCast(_currentCcompanion, PedState).Blip = found
            End If
        End Sub

        Private Function GetAimDirection() As Vector3
            ' The unit direction from the camera position to the last drawn crosshair point.
            Return NormalizeVector(_aimPoint - NativeBridge.GetCameraRotation())
        End Function

        Private Function HasTarget() As Boolean
            ' Checks only that a current companion exists.
            Return _currentCcompanion IsNot Nothing
        End Function

        Private Function ShouldSkip() As Boolean
            Return False
        End Function

        Friend Shared Function LookupHandle(index As Integer) As Object
            Return StringTable.GetString(index)
        End Function

        Friend Shared Function IsNotRunning() As Boolean
            ' True until _instance is set.
            Return _instance Is Nothing
        End Function

        Friend Shared Function GetInstance() As CompanionScript
            Return DirectCast(_instance, CompanionScript)
        End Function

        Friend Shared Function GetCurrentTime() As DateTime
            Return Now
        End Function

        Friend Shared Function GetSessionHandle() As Object
            Return NativeBridge.GetScriptName()
        End Function

        Friend Shared Function CompareStrings(first As Object, second As Object, textCompare As Boolean) As Integer
            ' StrComp returns -1, 0 or 1. Text mode compares without regard to case, and binary
            ' mode compares character codes.
            Return StrComp(DirectCast(first, String), DirectCast(second, String), If(textCompare, CompareMethod.Text, CompareMethod.Binary))
        End Function

        Friend Shared Function ReadHandleName(controller As Object) As Object
            Return DirectCast(controller, ScriptHost.BindingController).GetSettings()
        End Function

        Friend Shared Sub StopChannel(menu As Object)
            ' Saves the menu's selection; ResumeChannel restores it.
            DirectCast(menu, Overlay.Menu).SaveSelection()
        End Sub

        Friend Shared Sub ResumeChannel(menu As Object)
            DirectCast(menu, Overlay.Menu).RestoreSelection()
        End Sub

        Friend Shared Function ToLowerText(text As Object) As Object
            Return DirectCast(text, String).ToLower()
        End Function

        ''' <summary>
        ''' True while the bound control is held.
        ''' </summary>
        Friend Shared Function IsItemActive(binding As Object) As Boolean
            Return CBool(DirectCast(binding, NativeBridge.ReportDocument.ReportItem).CheckAnyReady())
        End Function

        Friend Shared Function IsRouteActive(binding As Object) As Boolean
            ' Converts the binding's target flag to Boolean.
            Return CBool(GetTargetFlag(binding))
        End Function

        Friend Shared Function GetCurrentVehicle(ped As Object) As Object
            Return DirectCast(ped, Ped).CurrentVehicle
        End Function

        Friend Shared Function SubtractVec3(first As Vector3, second As Vector3) As Vector3
            Return SubtractVector(first, second)
        End Function

        Friend Shared Function AddVec3(first As Vector3, second As Vector3) As Vector3
            Return AddVector(first, second)
        End Function

        Friend Shared Function ScaleVec3(vector As Vector3, factor As Single) As Vector3
            Return ScaleVector(vector, factor)
        End Function

        Friend Shared Function HeadingToDirection(heading As Double) As Vector3
            Return NativeBridge.FromHeading(heading)
        End Function

        ''' <summary>
        ''' The camera position (GetCameraRotation answers the position).
        ''' </summary>
        Friend Shared Function GetOrigin() As Vector3
            Return NativeBridge.GetCameraRotation()
        End Function

        Friend Shared Function GetUpVector() As Vector3
            Return GetWorldUp()
        End Function

        Friend Shared Function GetTextureRoot() As Object
            Return NativeBridge.BuildStatusText()
        End Function

        Friend Shared Function CombinePath(first As Object, second As Object) As String
            ' CStr turns Nothing into an empty string before the paths are joined.
            Return IO.Path.Combine(CStr(first), CStr(second))
        End Function

        Friend Shared Function GetDefaultColor() As Color
            ' DrawMarker uses white as the "no override" value of _baseColor.
            Return Color.White
        End Function

    End Class
End Namespace
