' Deletes vehicles around a ped and respawns each one as a fresh copy of the same model at the
' same position and heading. Each copy gets back its livery, colours, occupants and a shared
' velocity. Nearby vehicles that pass a native model check are handled first, then the target
' itself, with the same capture, hide, delete, create and restore steps. _indexHistory records
' every original and new handle so the target is not processed twice, and CreatedVehicles collects
' every copy. Errors are swallowed at the level of each ped, each vehicle and the whole method.
Imports System.Drawing

Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge

        Partial Public Class CallSiteCache

            ''' <summary>
            ''' Returns the respawned copy of target, or target unchanged when it is skipped. done
            ''' is copied into IsDone of each Placement built for a copy.
            ''' </summary>
            Private Function ReplaceVehicle(ByVal target As Vehicle,
                                            ByVal source As Ped,
                                            Optional ByVal done As Boolean = False) As Vehicle

                ' These hold the state captured from one vehicle just before it is deleted, and
                ' each pass of the loop overwrites them. velocity is the exception, since after it
                ' is first set it carries over to every later copy.
                Dim spawnHeading As Double
                Dim velocity As Vector3
                Dim livery As Integer
                Dim secondaryColor As VehicleColor
                Dim peds As List(Of Ped)
                Dim seats As List(Of VehicleSeat)
                Dim replacement As Vehicle
                Dim nearbyPlacement As Placement
                Dim primaryColor As VehicleColor
                Dim spawnPosition As Vector3
                Dim customSecondary As Color
                Dim vehicleModel As Model
                Dim targetPlacement As Placement
                Dim customPrimary As Color

                Try

                    ' The native test runs on the model hash, and a false result makes the whole
                    ' method a no-op.
                    If Not [Function].Call(Of Boolean)(CType(&HAB935175B22E822BUL, Hash), ToInputArgumentFromInt(GetModel(target).Hash)) Then
                        Return target
                    End If

                    ' A target whose handle is already recorded, original or copy, is returned
                    ' without any change.
                    If _indexHistory.Contains(target.Handle) Then
                        Return target
                    End If

                    ' The handle is recorded before any work starts, so a later call on this same
                    ' target stops at the check above.
                    _indexHistory.Add(GetHandle(target))

                    ' These three string-table-driven calls act on the original target before it
                    ' is replaced, and the same calls are repeated on the copies further down.
                    NativeBridge.StartAnimationTask(-1, ResolveString(34148), target, "")
                    CallNativeWithArgs(-1, ResolveString(25378), target, "")
                    NativeBridge.StartAnimationTask(-1, ResolveString(25408), target, ResolveString(25422))

                    ' A zero vector here means that no velocity has been sampled yet.
                    velocity = GetZeroVector()
                    peds = New List(Of Ped)()
                    seats = New List(Of VehicleSeat)()

                    ' Only vehicles within 100 units of source are considered. The inner Try means
                    ' a failure skips just that vehicle and the loop goes on.
                    For Each nearby As Vehicle In World.GetNearbyVehicles(GetPosition(source), 100.0F)
                        Try
                            If IsEntityAlive(nearby) Then
                                ' Eligible vehicles are alive, pass the same model test as the
                                ' target, are visible and are not the target. The target has its
                                ' own pass after the loop.
                                If [Function].Call(Of Boolean)(CType(&HAB935175B22E822BUL, Hash), ToInputArgumentFromInt(GetModel(nearby).Hash)) AndAlso
                                   GetHandle(nearby) <> target.Handle AndAlso
                                   IsVisible(nearby) Then

                                    spawnPosition = nearby.Position
                                    spawnHeading = GetHeading(nearby)
                                    vehicleModel = GetModel(nearby)

                                    ' Only the first non-zero velocity is kept. For example, if
                                    ' the first eligible vehicle is parked, velocity stays zero.
                                    ' If the next one moves at (10,0,0), velocity becomes (9,0,0),
                                    ' and every later copy, the target's included, gets (9,0,0).
                                    If AreVectorsEqual(velocity, GetZeroVector()) Then
                                        velocity = GetVelocity(nearby) * 0.9F
                                    End If

                                    livery = nearby.Livery
                                    primaryColor = nearby.PrimaryColor
                                    secondaryColor = GetSecondaryColor(nearby)
                                    customPrimary = GetCustomPrimaryColor(nearby)
                                    customSecondary = GetCustomSecondaryColor(nearby)

                                    ' seats and peds are parallel lists, with entry i of seats
                                    ' holding the seat of entry i of peds. Both are emptied for
                                    ' each vehicle.
                                    ClearPedList(peds)
                                    ClearSeatList(seats)

                                    For Each occupant As Ped In CType(FindNearbyPedsOf(source, 100.0F), Ped())
                                        Try
                                            If IsEntityAlive(occupant) Then
                                                ' A ped counts as an occupant when its current
                                                ' vehicle's handle equals this vehicle's handle.
                                                If NativeBridge.IsEntityValid(GetCurrentVehicle(occupant)) AndAlso
                                                   GetHandle(GetCurrentVehicle(occupant)) = nearby.Handle Then
                                                    seats.Add(GetVehicleSeat(occupant))
                                                    peds.Add(occupant)
                                                    ' Each occupant has its tasks cleared, is frozen,
                                                    ' made invisible and moved 5 units along world down.
                                                    ' It stays that way until it is seated in the copy.
                                                    CType(GetTask(occupant), Tasks).ClearAllImmediately()
                                                    occupant.FreezePosition = True
                                                    occupant.IsVisible = False
                                                    occupant.Position = AddVectors(GetPosition(occupant), ScaleVector(GetWorldDown(), 5.0F))
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next

                                    ' The vehicle is detached and then deleted, and the copy is
                                    ' spawned from the captured model, position and heading.
                                    Detach3(nearby)
                                    DeleteEntity(nearby)

                                    replacement = CType(CreateVehicle(vehicleModel, spawnPosition, CSng(spawnHeading)), Vehicle)
                                    ' This yields one game tick before the new entity is checked
                                    ' for validity.
                                    Script.Wait(0)

                                    ' If the copy is not valid, the hidden occupants stay frozen
                                    ' and invisible.
                                    If NativeBridge.IsEntityValid(replacement) Then
                                        CreatedVehicles.Add(replacement)

                                        SetLivery(replacement, livery)
                                        SetPrimaryColor(replacement, primaryColor)
                                        replacement.SecondaryColor = secondaryColor
                                        SetCustomPrimaryColor(replacement, customPrimary)
                                        SetCustomSecondaryColor(replacement, customSecondary)

                                        For Each passenger As Ped In peds
                                            Try
                                                If IsEntityAlive(passenger) Then
                                                    passenger.FreezePosition = False
                                                    SetVisible(passenger, True)
                                                    ' The native gets the ped, the copy and the seat
                                                    ' found through the ped's index in peds.
                                                    CallNative(CType(&HF75B0D629E1C063DUL, Hash), New InputArgument() {ToInputArgumentFromPed(passenger), replacement, ToInputArgumentFromInt(CInt(seats(peds.IndexOf(passenger))))})
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        Next

                                        ' The copy gets a downward force, a native call with 200.0
                                        ' and the shared velocity.
                                        replacement.ApplyForce(Vector3.WorldDown)
                                        [Function].Call(CType(1028689870813569457L, Hash), ToInputArgumentFromVehicle(replacement), 200.0)
                                        SetVelocity(replacement, velocity)

                                        NativeBridge.StartAnimationTask(-1, Localization.StringTable.GetString(34094), replacement, ResolveString(34118))
                                        CallNativeWithArgs(-1, ResolveString(25378), replacement, "")
                                        CallNativeWithArgs(-1, ResolveString(25408), replacement, ResolveString(25422))

                                        ' The copy's handle is recorded as well, so the copy is
                                        ' also skipped if it is later passed in as a target.
                                        _indexHistory.Add(GetHandle(replacement))

                                        ' IsDone of the Placement takes the caller's done flag.
                                        nearbyPlacement = New Placement(replacement, velocity)
                                        If nearbyPlacement IsNot Nothing Then
                                            nearbyPlacement.IsDone = done
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' The same capture runs for the target, after all nearby vehicles have been
                    ' handled.
                    vehicleModel = GetModel(target)
                    spawnPosition = GetPosition(target)
                    spawnHeading = GetHeading(target)

                    ' The target's own velocity times 0.9 is used only when no nearby vehicle gave
                    ' a non-zero one.
                    If AreVectorsEqual(velocity, Vector3.Zero) Then
                        velocity = GetVelocity(target) * 0.9F
                    End If

                    livery = GetLivery(target)
                    livery = target.Livery
                    primaryColor = target.PrimaryColor
                    secondaryColor = GetSecondaryColor(target)
                    customPrimary = target.CustomPrimaryColor
                    customSecondary = GetCustomSecondaryColor(target)

                    ClearPedList(peds)
                    ClearSeatList(seats)

                    ' This gathers occupants from peds within 100 units of source's position,
                    ' matched by handle against the target.
                    For Each nearbyPed As Ped In CType(FindNearbyPedsAt(GetPosition(source), 100.0F), Ped())
                        Try
                            If IsEntityAlive(nearbyPed) AndAlso
                               IsEntityAlive(GetCurrentVehicle(nearbyPed)) AndAlso
                               GetHandle(nearbyPed.CurrentVehicle) = GetHandle(target) Then
                                seats.Add(GetVehicleSeat(nearbyPed))
                                peds.Add(nearbyPed)
                                CType(GetTask(nearbyPed), Tasks).ClearAllImmediately()
                                SetFreezePosition(nearbyPed, True)
                                SetVisible(nearbyPed, False)
                                nearbyPed.Position = AddVectors(GetPosition(nearbyPed), ScaleVector(GetWorldDown(), 5.0F))
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' After this point the original target no longer exists, and its hidden
                    ' occupants wait for the copy.
                    target.Detach()
                    target.Delete()

                    ' This parameterless native runs between deleting the target and creating its
                    ' copy.
                    CallNative(CType(8316584479950085245L, Hash), New InputArgument() {})

                    ' target now refers to the copy, so every later step and the return value use
                    ' the new vehicle.
                    target = CType(CreateVehicle(vehicleModel, spawnPosition, CSng(spawnHeading)), Vehicle)
                    Wait(0)

                    ' Restoring colours, occupants and motion happens only when the copy is valid.
                    If NativeBridge.IsEntityValid(target) Then
                        CreatedVehicles.Add(target)

                        target.Livery = livery
                        SetPrimaryColor(target, primaryColor)
                        SetSecondaryColor(target, secondaryColor)
                        target.CustomPrimaryColor = customPrimary
                        target.CustomSecondaryColor = customSecondary

                        For Each passenger As Ped In peds
                            Try
                                If IsEntityAlive(passenger) Then
                                    SetFreezePosition(passenger, False)
                                    SetVisible(passenger, True)
                                    ' Each passenger is seated in the copy at the seat index
                                    ' matched through peds.
                                    CallNative(CType(&HF75B0D629E1C063DUL, Hash), New InputArgument() {ToInputArgumentFromPed(passenger), ToInputArgumentFromVehicle(target), ToInputArgumentFromInt(CInt(seats(peds.IndexOf(passenger))))})
                                End If
                            Catch ex As Exception
                            End Try
                        Next

                        ApplyForce6(target, Vector3.WorldDown)
                        CallNative(CType(1028689870813569457L, Hash), New InputArgument() {ToInputArgumentFromVehicle(target), 200.0})
                        SetVelocity(target, velocity)

                        ' Recording the copy's handle stops it from being replaced again by a
                        ' later call.
                        _indexHistory.Add(GetHandle(target))

                        targetPlacement = New Placement(target, velocity)
                        If targetPlacement IsNot Nothing Then
                            targetPlacement.IsDone = done
                        End If
                    End If

                    ' This native flag is switched off, one tick passes, and then it is switched
                    ' back on.
                    [Function].Call(CType(&H80D9F74197EA47D9UL, Hash), ToInputArgumentFromBool(False))
                    Wait(0)
                    [Function].Call(CType(&H80D9F74197EA47D9UL, Hash), ToInputArgumentFromBool(True))

                Catch ex As Exception
                End Try

                ' The original is returned if an early check fails or an error happens before the
                ' respawn. Otherwise the copy is returned.
                Return target
            End Function

        End Class

    End Class
End Namespace
